Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Tray_Streamer
Imports Windows.Media

''' <summary>
''' The Windows media controls as FrmMain joins them (setting "Use Windows Global Media Controls"),
''' against the local test stream: what the program publishes on the controls of its window, and
''' what a press on them does. Each test has a program folder of its own with fresh databases.
''' </summary>
<Collection("Program")>
Public Class MediaControlTests
    Implements IDisposable

    <DllImport("__Internal", CharSet:=CharSet.Ansi)>
    Private Shared Function mono_runtime_set_main_args(Argc As Integer, Argv As String()) As Integer
    End Function

    Private ReadOnly Folder As String
    Private ReadOnly OldArgs As String()
    Private ReadOnly OldContext As SynchronizationContext
    Private ReadOnly Server As New TestStreamServer

    Public Sub New()
        OldContext = SynchronizationContext.Current
        ' Presses on the controls are posted to the program's UI thread; here that is the test thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        OldArgs = Environment.GetCommandLineArgs()
        Folder = Path.Combine(Path.GetTempPath(), "ts_media_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim Args As String() = CType(OldArgs.Clone(), String())
        Args(0) = Path.Combine(Folder, "TrayStreamer.exe")
        mono_runtime_set_main_args(Args.Length, Args)
        modTS.dbdata = Nothing
        modTS.dbuser = Nothing
        modTS.ProgSettings = Nothing
        modTS.UserSettings = Nothing
        Assert.True(ts_db.CheckDbOnStartup())
        modTS.Station = New StationDataSmall
        ' The walk list of another test's database must not carry over.
        GetNavigator().Invalidate()
        modTS.UserSettings.SetValue("MediaControls", True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Main.Player.Stop()
        ' Leaves FrmMain without media controls for the next test.
        modTS.UserSettings.SetValue("MediaControls", False)
        Invoke("UpdateMediaControl")
        Server.Dispose()
        mono_runtime_set_main_args(OldArgs.Length, OldArgs)
        SynchronizationContext.SetSynchronizationContext(OldContext)
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

    Private Shared ReadOnly Property Main As FrmMain
        Get
            Return Tray_Streamer.My.MyProject.Forms.FrmMain
        End Get
    End Property

    ' The media controls of FrmMain's window, as Windows hands them out
    Private Shared ReadOnly Property Controls As SystemMediaTransportControls
        Get
            Return SystemMediaTransportControlsInterop.GetForWindow(Main.Handle)
        End Get
    End Property

    Private Shared ReadOnly Property Shown As MusicDisplayProperties
        Get
            Return Controls.DisplayUpdater.DisplayedMusicProperties
        End Get
    End Property

    Private Shared Function GetNavigator() As ClsNavigator.ClsStationNavigator
        Return CType(GetType(FrmMain).GetField("Navigator", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Main), ClsNavigator.ClsStationNavigator)
    End Function

    ''' <summary>A favourite of the user database; returns its station id (minus the link id).</summary>
    Private Shared Function AddFavorite(Name As String, Url As String) As Integer
        Dim FavId = modTS.dbuser.Insert("tblFavoritesStations", "'StationName','sUrl','StationType','PlayTime'",
                                         New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {Name, Url, "0", "0"}}}, Nothing)
        Dim LinkId = modTS.dbuser.Insert("tblFavoritesLink", "'FavId','InsertTime'",
                                         New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {FavId.ToString, "1"}}}, Nothing)
        Return -LinkId
    End Function

    ' Runs the message loop until Done or the time is up
    Private Shared Function WaitFor(Done As Func(Of Boolean), Optional Ms As Integer = 10000) As Boolean
        Dim Watch = Stopwatch.StartNew
        While Not Done() AndAlso Watch.ElapsedMilliseconds < Ms
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return Done()
    End Function

    Private Shared Sub Invoke(Name As String, ParamArray Args As Object())
        GetType(FrmMain).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).Invoke(Main, Args)
    End Sub

    ' Plays a station with the Play button and waits for its first title on the controls
    Private Shared Sub Play(Id As Integer)
        Main.Player.EnsureDevice("", 100, 5000, False, "")
        modTS.Station.StationId = Id
        Invoke("BtnPlay_Click", Main.btnPlay, EventArgs.Empty)
        Assert.True(WaitFor(Function() Main.Player.IsPlaying AndAlso Shown.Title.StartsWith("Song")))
    End Sub

    ' A press on the controls, as a media key or the Windows overlay gives it
    Private Shared Sub Press(Button As SystemMediaTransportControlsButton)
        Assert.True(Controls.PressButton(Button))
    End Sub

    <Fact>
    Public Sub PlayingPublishesPlayingWithStationAndTitleAndFollowsTheTitle()
        Play(AddFavorite("Media Test", Server.Url()))

        Assert.True(Controls.IsEnabled)
        Assert.Equal(MediaPlaybackStatus.Playing, Controls.PlaybackStatus)
        Assert.Equal(MediaPlaybackType.Music, Controls.DisplayUpdater.DisplayedType)
        Dim First As String = Shown.Title
        Assert.Equal("Test Artist", Shown.Artist)
        Assert.EndsWith("Test Artist - " & First, Main.lblTitle.Text)
        Assert.Equal(modTS.Streaminfo.Station, Shown.AlbumArtist)
        Assert.NotEqual("", Shown.AlbumArtist)

        Assert.True(WaitFor(Function() Shown.Title <> First AndAlso Shown.Title.StartsWith("Song")))
        Assert.EndsWith("Test Artist - " & Shown.Title, Main.lblTitle.Text)
        Assert.Equal(MediaPlaybackStatus.Playing, Controls.PlaybackStatus)
    End Sub

    <Fact>
    Public Sub StopPublishesStopped()
        Play(AddFavorite("Media Test", Server.Url()))

        Invoke("BtnStop_Click", Main.btnStop, EventArgs.Empty)

        Assert.True(WaitFor(Function() Controls.PlaybackStatus = MediaPlaybackStatus.Stopped))
        Assert.False(Main.Player.IsPlaying)
        Assert.True(Controls.IsEnabled)
    End Sub

    <Fact>
    Public Sub NextAndPreviousPressesPlayTheNeighbouringFavourites()
        Dim Alpha = AddFavorite("Alpha Radio", Server.Url())
        Dim Charlie = AddFavorite("Charlie FM", Server.Url())
        Dim Bravo = AddFavorite("Bravo Jazz", Server.Url())
        Play(Bravo)

        Press(SystemMediaTransportControlsButton.Next)
        Assert.True(WaitFor(Function() modTS.Station.StationId = Charlie AndAlso Main.Player.IsPlaying))

        Press(SystemMediaTransportControlsButton.Previous)
        Assert.True(WaitFor(Function() modTS.Station.StationId = Bravo AndAlso Main.Player.IsPlaying))
        Press(SystemMediaTransportControlsButton.Previous)
        Assert.True(WaitFor(Function() modTS.Station.StationId = Alpha AndAlso Main.Player.IsPlaying))
    End Sub

    ' A live stream cannot pause, so Pause stops it as Stop does.
    <Fact>
    Public Sub PauseAndStopPressesStopPlaying()
        Dim Id = AddFavorite("Media Test", Server.Url())
        Play(Id)

        Press(SystemMediaTransportControlsButton.Pause)
        Assert.True(WaitFor(Function() Not Main.Player.IsPlaying AndAlso Controls.PlaybackStatus = MediaPlaybackStatus.Stopped))

        Play(Id)
        Press(SystemMediaTransportControlsButton.Stop)
        Assert.True(WaitFor(Function() Not Main.Player.IsPlaying AndAlso Controls.PlaybackStatus = MediaPlaybackStatus.Stopped))
    End Sub

    ' The setting is turned off in the settings dialog; FrmMain re-applies it when the dialog closes.
    <Fact>
    Public Sub TurningTheSettingOffReleasesTheControls()
        ' Without the controls a title change would show a tray balloon, which Xvfb does not need.
        modTS.UserSettings.SetValue("Popup", False)
        Play(AddFavorite("Media Test", Server.Url()))
        Assert.True(Controls.HasButtonPressedHandler)

        Dim Dialog As FrmSettings = Nothing
        Dim Clicker As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler Clicker.Tick, Sub()
                                     Dialog = Application.OpenForms.OfType(Of FrmSettings).FirstOrDefault()
                                     If Dialog Is Nothing OrElse Not Dialog.Visible Then Return
                                     Clicker.Stop()
                                     Dialog.CbMediaControls.Checked = False
                                     Dialog.btnSave.PerformClick()
                                     Dialog.Close()
                                 End Sub
        Clicker.Start()
        Invoke("MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)
        Clicker.Dispose()

        Assert.NotNull(Dialog)
        Assert.False(modTS.UserSettings.GetBoolean("MediaControls", True))
        Assert.False(Controls.IsEnabled)
        Assert.Equal(MediaPlaybackStatus.Closed, Controls.PlaybackStatus)
        Assert.False(Controls.HasButtonPressedHandler)
        Assert.Equal("", Shown.Title)
        Assert.False(Controls.PressButton(SystemMediaTransportControlsButton.Stop))
        Assert.True(WaitFor(Function() Main.Player.IsPlaying))
    End Sub

    ' Every form whose designer reads resources builds from them: the .resx files hold each name.
    <Fact>
    Public Sub EveryFormWithResourcesIsBuiltFromThem()
        Assert.NotNull(Main.btnPlay.BackgroundImage)
        Assert.NotNull(Main.mnuStations.Image)
        Assert.NotNull(Tray_Streamer.My.Resources.Resources.stop_black)
        Assert.NotNull(Tray_Streamer.My.Resources.Resources.record_gray_symbol)
        Assert.NotNull(Tray_Streamer.My.Resources.Resources.radio_o32)
        Using F As New FrmBugRapport, S As New FrmSettings, Search As New FrmStationSearch
            Assert.NotNull(F.Icon)
            Assert.NotNull(S.Icon)
            Assert.NotNull(Search.Icon)
        End Using
        Using Stations As New FrmStations, Profiles As New FrmProfileStations
            Assert.Equal(7, Stations.ImageList128.Images.Count)
            Assert.Equal("x_512.png", Stations.ImageList128.Images.Keys(6))
            Assert.Equal(New Size(128, 128), Profiles.ImageList128.ImageSize)
            Assert.Equal("Opus_logo_trans_128.png", Profiles.ImageList128.Images.Keys(5))
        End Using
    End Sub

End Class
