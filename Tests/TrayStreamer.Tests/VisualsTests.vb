Imports System.IO.MemoryMappedFiles
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ManagedBass.Visuals
Imports Tray_Streamer

''' <summary>
''' FrmVisuals and ClsWinampVis in a program folder of their own that holds the VisHost stand-in
''' as the program's build does. Under Mono Application.StartupPath is the folder of the first
''' command-line argument, so each test points that argument at a temporary folder.
''' </summary>
<Collection("Program")>
Public Class VisualsTests
    Implements IDisposable

    <DllImport("__Internal", CharSet:=CharSet.Ansi)>
    Private Shared Function mono_runtime_set_main_args(Argc As Integer, Argv As String()) As Integer
    End Function

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ts_vis_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly OldArgs As String() = Environment.GetCommandLineArgs()

    Public Sub New()
        ' The log file stays where the runner keeps it.
        modTS.Logging.WriteLine("VisualsTests")
        Dim Built As String = Path.Combine(Path.GetDirectoryName(GetType(VisualsTests).Assembly.Location), "VisHost")
        Directory.CreateDirectory(Path.Combine(Folder, "VisHost"))
        For Each Name As String In Directory.GetFiles(Built)
            File.Copy(Name, Path.Combine(Folder, "VisHost", Path.GetFileName(Name)))
        Next
        Dim Args As String() = CType(OldArgs.Clone(), String())
        Args(0) = Path.Combine(Folder, "TrayStreamer.exe")
        mono_runtime_set_main_args(Args.Length, Args)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mono_runtime_set_main_args(OldArgs.Length, OldArgs)
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

    Private Shared Function Field(Of T)(Owner As Object, Name As String) As T
        Return DirectCast(Owner.GetType().GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Owner), T)
    End Function

    ' Runs the message loop until Done or the time is up
    Private Shared Function WaitFor(Done As Func(Of Boolean), Optional Ms As Integer = 8000) As Boolean
        Dim Watch = Stopwatch.StartNew
        While Not Done() AndAlso Watch.ElapsedMilliseconds < Ms
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return Done()
    End Function

    Private Shared Function Canvas(Frm As FrmVisuals) As Control
        Return Field(Of Control)(Frm, "Canvas")
    End Function

    Private Shared Function CanvasText(Frm As FrmVisuals, Name As String) As String
        Return CStr(Canvas(Frm).GetType.GetProperty(Name).GetValue(Canvas(Frm)))
    End Function

    Private Shared Sub KeyPress(Frm As FrmVisuals, Key As Char)
        GetType(FrmVisuals).GetMethod("FrmVisuals_KeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Frm, {Frm, New KeyPressEventArgs(Key)})
    End Sub

    ' Nothing lit above the lowest two rows of the canvas
    Private Shared Function RestsAtZero(Frm As FrmVisuals) As Boolean
        Dim Surface = Canvas(Frm)
        Using Picture As New Bitmap(Surface.Width, Surface.Height)
            Surface.DrawToBitmap(Picture, New Rectangle(0, 0, Surface.Width, Surface.Height))
            For Y As Integer = 0 To Picture.Height - 3 Step 3
                For X As Integer = 0 To Picture.Width - 1 Step 3
                    If Picture.GetPixel(X, Y).GetBrightness > 0.2 Then Return False
                Next
            Next
        End Using
        Return True
    End Function

    ' A vis_*.dll in the plugin folder: the stand-in host takes any Windows DLL ("MZ")
    Private Shared Function PlacePlugin() As String
        Dim Dll As String = Path.Combine(ClsWinampVis.PluginFolder, "vis_test.dll")
        Directory.CreateDirectory(ClsWinampVis.PluginFolder)
        File.WriteAllBytes(Dll, {AscW("M"c), AscW("Z"c), 0, 0})
        Return Dll
    End Function

    ' Opens the Winamp plugins menu and picks the module of Dll once the scan has listed it
    Private Shared Sub StartPlugin(Frm As FrmVisuals, Dll As String)
        Dim Menu = Field(Of ToolStripMenuItem)(Frm, "MnuWinamp")
        Dim Item As ToolStripMenuItem = Nothing
        Frm.ContextMenuStrip1.Show(Frm, New Point(10, 10))
        Menu.ShowDropDown()
        Assert.True(WaitFor(Function()
                                Item = Menu.DropDownItems.OfType(Of ToolStripMenuItem).FirstOrDefault(
                                    Function(M) TypeOf M.Tag Is ClsWinampVis.VisModule AndAlso DirectCast(M.Tag, ClsWinampVis.VisModule).DllPath = Dll)
                                Return Item IsNot Nothing
                            End Function))
        Assert.Equal("vis_test", Item.Text)
        Item.PerformClick()
        Frm.ContextMenuStrip1.Close()
    End Sub

    <Fact>
    Public Sub CtrlKOpensTheVisualsWithTheTitle()
        Dim Main = Tray_Streamer.My.MyProject.Forms.FrmMain
        Main.lblTitle.Text = "Radio Test - Song"

        GetType(FrmMain).GetMethod("KeyPressings", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {New KeyPressEventArgs(ChrW(11))})
        Dim Frm = Tray_Streamer.My.MyProject.Forms.FrmVisuals
        Try
            Assert.True(Frm.Visible)
            Assert.True(Main.VisualsShown)
            Assert.True(WaitFor(Function() CanvasText(Frm, "PlayTitle") = "Radio Test - Song"))
        Finally
            Frm.Close()
        End Try
        Assert.False(Main.VisualsShown)
    End Sub

    <Fact>
    Public Sub EveryStyleRestsAtZeroWithoutAStream()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Renderer = Field(Of SpectrumRenderer)(Frm, "Renderer")
            For Each Item In {Frm.VisWave, Frm.VisEllipse, Frm.VisBean, Frm.VisDot, Frm.VisBars}
                Item.PerformClick()
                Assert.Equal({Item}, Frm.VisualisationToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem).Where(Function(M) M.Checked))
                Application.DoEvents()
                Assert.True(RestsAtZero(Frm), Renderer.Style.ToString)
            Next
            Assert.Equal(SpectrumStyle.Bars, Renderer.Style)
        End Using
    End Sub

    <Fact>
    Public Sub EveryStyleMovesWithTheMusicAndRestsWhenStopped()
        Dim OldContext = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim Main = Tray_Streamer.My.MyProject.Forms.FrmMain
        Try
            Using Server As New TestStreamServer
                ' A favourite of a fresh user database, played from the main window
                modTS.dbdata = Nothing
                modTS.dbuser = Nothing
                modTS.ProgSettings = Nothing
                modTS.UserSettings = Nothing
                Assert.True(ts_db.CheckDbOnStartup())
                Dim FavId = modTS.dbuser.Insert("tblFavoritesStations", "'StationName','sUrl','StationType','PlayTime'",
                                                 New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {"Vis Test", Server.Url(), "0", "0"}}}, Nothing)
                Dim LinkId = modTS.dbuser.Insert("tblFavoritesLink", "'FavId','InsertTime'",
                                                 New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {FavId.ToString, "1"}}}, Nothing)
                modTS.Station = New StationDataSmall With {.StationId = -LinkId}
                Main.Player.EnsureDevice("", 100, 5000, False, "")
                GetType(FrmMain).GetMethod("BtnPlay_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {Main.btnPlay, EventArgs.Empty})
                Assert.True(WaitFor(Function() Main.Player.IsPlaying))

                Using Frm As New FrmVisuals
                    Frm.Show()
                    For Each Item In {Frm.VisBars, Frm.VisWave, Frm.VisEllipse, Frm.VisBean, Frm.VisDot}
                        Item.PerformClick()
                        Assert.True(WaitFor(Function() Not RestsAtZero(Frm)), Item.Text)
                    Next

                    Main.Player.Stop()
                    Assert.True(WaitFor(Function() RestsAtZero(Frm)))
                End Using
            End Using
        Finally
            Main.Player.Stop()
            Threading.SynchronizationContext.SetSynchronizationContext(OldContext)
            ' The databases of this program folder are not left to later tests
            modTS.dbdata = Nothing
            modTS.dbuser = Nothing
            modTS.ProgSettings = Nothing
            modTS.UserSettings = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub MirrorStereoCounterAndFullScreenToggle()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Renderer = Field(Of SpectrumRenderer)(Frm, "Renderer")

            Frm.MnuMirror.PerformClick()
            Assert.True(Renderer.Mirror)
            ' Stereo turns mirror off and rebuilds the analyzer for two channels
            Frm.MnuStereo.PerformClick()
            Assert.True(Renderer.Stereo)
            Assert.False(Renderer.Mirror)
            Assert.True(Field(Of SpectrumAnalyzer)(Frm, "Analyzer").Stereo)

            KeyPress(Frm, "F"c)
            Assert.True(Frm.MnuFps.Checked)
            Assert.True(WaitFor(Function() CanvasText(Frm, "Stats").Contains("fps")))

            Frm.TsFullscreen.PerformClick()
            Assert.Equal(FormBorderStyle.None, Frm.FormBorderStyle)
            KeyPress(Frm, ChrW(Keys.Escape))
            Assert.Equal(FormBorderStyle.Sizable, Frm.FormBorderStyle)
        End Using
    End Sub

    <Fact>
    Public Sub PluginRunsInTheHostFedByTheProgramAndBuiltInReturns()
        Dim Dll As String = PlacePlugin()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Winamp = Field(Of ClsWinampVis)(Frm, "_Winamp")
            Dim RenderTimer = Field(Of Timer)(Frm, "_RenderTimer")
            Streaminfo.Title = "Visuals test title"

            StartPlugin(Frm, Dll)
            Assert.True(Winamp.IsRunning)
            Assert.Equal(Dll, Winamp.Current.DllPath)
            Assert.False(RenderTimer.Enabled)

            ' The title and a new sequence number in the shared memory the host reads
            Dim Memory = Field(Of MemoryMappedViewAccessor)(Winamp, "View")
            Assert.True(WaitFor(Function() Memory.ReadInt32(2336) = "Visuals test title".Length))
            Dim Chars(17) As Char
            Memory.ReadArray(2340, Chars, 0, 18)
            Assert.Equal("Visuals test title", New String(Chars))
            Dim Sequence As Integer = Memory.ReadInt32(8)
            Assert.True(WaitFor(Function() Memory.ReadInt32(8) > Sequence))
            Threading.Thread.Sleep(500)
            Assert.True(Winamp.IsRunning)

            ' "Built-in visuals": the quit flag ends the host before Stop would kill it
            Dim Watch = Stopwatch.StartNew
            Field(Of ToolStripMenuItem)(Frm, "MnuWinamp").DropDownItems.OfType(Of ToolStripMenuItem).First().PerformClick()
            Assert.True(Watch.ElapsedMilliseconds < 1400)
            Assert.False(Winamp.IsRunning)
            Assert.True(RenderTimer.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AHostThatExitsFallsBackToTheBuiltInVisuals()
        Dim Dll As String = PlacePlugin()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Winamp = Field(Of ClsWinampVis)(Frm, "_Winamp")
            Dim Stopped As Integer = -1
            AddHandler Winamp.HostStopped, Sub(Vis, ExitCode) Stopped = ExitCode

            StartPlugin(Frm, Dll)
            Assert.True(Winamp.IsRunning)
            Field(Of Process)(Winamp, "Host").Kill()

            Assert.True(WaitFor(Function() Stopped <> -1))
            Assert.NotEqual(0, Stopped)
            Assert.False(Winamp.IsRunning)
            Assert.True(Field(Of Timer)(Frm, "_RenderTimer").Enabled)
        End Using
    End Sub

End Class
