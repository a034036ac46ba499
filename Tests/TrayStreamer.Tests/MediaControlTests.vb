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

    Private ReadOnly OldContext As SynchronizationContext = SynchronizationContext.Current
    Private ReadOnly Program As ProgramFolder
    Private ReadOnly Server As New TestStreamServer

    Public Sub New()
        ' Presses on the controls are posted to the program's UI thread; here that is the test thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Program = New ProgramFolder("ts_media_", CreateDatabases:=True)
        modTS.Station = New StationDataSmall
        ' The walk list of another test's database must not carry over.
        GetNavigator().Invalidate()
        modTS.UserSettings.SetValue("MediaControls", True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Main.Player.Stop()
        ' Leaves FrmMain without media controls for the next test.
        modTS.UserSettings.SetValue("MediaControls", False)
        CallPrivate(Main, "UpdateMediaControl")
        Server.Dispose()
        Program.Dispose()
        SynchronizationContext.SetSynchronizationContext(OldContext)
    End Sub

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
        Return PrivateField(Of ClsNavigator.ClsStationNavigator)(Main, "Navigator")
    End Function

    ' Plays a station with the Play button and waits for its first title on the controls
    Private Shared Sub Play(Id As Integer)
        Main.Player.EnsureDevice("", 100, 5000, False, "")
        modTS.Station.StationId = Id
        CallPrivate(Main, "BtnPlay_Click", Main.btnPlay, EventArgs.Empty)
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

        CallPrivate(Main, "BtnStop_Click", Main.btnStop, EventArgs.Empty)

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
        CallPrivate(Main, "MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)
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
