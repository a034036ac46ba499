Imports System.IO.MemoryMappedFiles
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

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so each test gets its
    ''' own temporary program folder.
    ''' </summary>
    Private ReadOnly Program As ProgramFolder

    Public Sub New()
        ' The log file stays where the runner keeps it.
        modTS.Logging.WriteLine("VisualsTests")
        Program = New ProgramFolder("ts_vis_")
        ' Only the top-level files of the built VisHost folder are copied, into a VisHost
        ' subfolder of the temporary folder.
        Dim Built As String = Path.Combine(Path.GetDirectoryName(GetType(VisualsTests).Assembly.Location), "VisHost")
        Directory.CreateDirectory(Path.Combine(Program.Folder, "VisHost"))
        For Each Name As String In Directory.GetFiles(Built)
            File.Copy(Name, Path.Combine(Program.Folder, "VisHost", Path.GetFileName(Name)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Dispose()
    End Sub

    Private Shared Function Canvas(Frm As FrmVisuals) As Control
        Return PrivateField(Of Control)(Frm, "Canvas")
    End Function

    Private Shared Function CanvasText(Frm As FrmVisuals, Name As String) As String
        ' The property is read by name through reflection, so the canvas type does not need to be
        ' known here.
        Return CStr(Canvas(Frm).GetType.GetProperty(Name).GetValue(Canvas(Frm)))
    End Function

    ' A key typed on the spectrum, as the window system hands it to the canvas
    Private Shared Sub KeyPress(Frm As FrmVisuals, Key As Char)
        ' &H102 is the Windows WM_CHAR message, and wParam holds the character code. Invoking
        ' Control's protected WndProc through reflection runs the canvas's own override, just as a
        ' real key press would.
        Dim CharMessage = Message.Create(Canvas(Frm).Handle, &H102, New IntPtr(AscW(Key)), IntPtr.Zero)
        GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Canvas(Frm), New Object() {CharMessage})
    End Sub

    ' Nothing lit above the lowest two rows of the canvas
    Private Shared Function RestsAtZero(Frm As FrmVisuals) As Boolean
        ' Samples every third pixel in each direction. Rows go up to Height − 3, so with Height
        ' 100 the last row checked is 96 and the bottom rows are never sampled. Any sampled pixel
        ' with brightness above 0.2 counts as lit.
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
        ' The file name becomes the menu text "vis_test" that StartPlugin checks.
        Dim Dll As String = Path.Combine(ClsWinampVis.PluginFolder, "vis_test.dll")
        Directory.CreateDirectory(ClsWinampVis.PluginFolder)
        File.WriteAllBytes(Dll, {AscW("M"c), AscW("Z"c), 0, 0})
        Return Dll
    End Function

    ' Opens the Winamp plugins menu and picks the module of Dll once the scan has listed it
    Private Shared Sub StartPlugin(Frm As FrmVisuals, Dll As String)
        ' The context menu and its submenu are shown so the plugin scan fills the submenu. Item is
        ' set inside the polled lambda once an entry whose Tag is a VisModule for this DLL
        ' appears.
        Dim Menu = PrivateField(Of ToolStripMenuItem)(Frm, "MnuWinamp")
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
        Main.lblTitle.Text = "Radio Test - Song"

        ' Character 11 is what Ctrl+K produces in KeyPress. The title is set first so the canvas
        ' can show it.
        CallPrivate(Main, "KeyPressings", New KeyPressEventArgs(ChrW(11)))
        ' This is the default instance from My.Forms, the one Main opens.
        Dim Frm = Tray_Streamer.My.MyProject.Forms.FrmVisuals
        Try
            Assert.True(Frm.Visible)
            Assert.True(Main.VisualsShown)
            Assert.True(WaitFor(Function() CanvasText(Frm, "PlayTitle") = "Radio Test - Song"))
        Finally
            Frm.Close()
        End Try
        ' Closing the form must clear Main.VisualsShown again.
        Assert.False(Main.VisualsShown)
    End Sub

    <Fact>
    Public Sub EveryStyleRestsAtZeroWithoutAStream()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Renderer = PrivateField(Of SpectrumRenderer)(Frm, "Renderer")
            ' Bars comes last, so the style left at the end must be Bars. Each click must leave
            ' exactly one checked entry in the menu. DoEvents lets the canvas paint before it is
            ' sampled.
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
        ' The previous context is restored in Finally, so later tests on this thread keep the one
        ' they had.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            Using Server As New TestStreamServer
                ' A favourite of a fresh user database, played from the main window
                Assert.True(ts_db.CheckDbOnStartup())
                modTS.Station = New StationDataSmall With {.StationId = AddFavorite("Vis Test", Server.Url())}
                Main.Player.EnsureDevice("", 100, 5000, False, "")
                CallPrivate(Main, "BtnPlay_Click", Main.btnPlay, EventArgs.Empty)
                Assert.True(WaitFor(Function() Main.Player.IsPlaying))

                Using Frm As New FrmVisuals
                    Frm.Show()
                    For Each Item In {Frm.VisBars, Frm.VisWave, Frm.VisEllipse, Frm.VisBean, Frm.VisDot}
                        Item.PerformClick()
                        ' Each style must light something above the bottom rows while the stream
                        ' plays.
                        Assert.True(WaitFor(Function() Not RestsAtZero(Frm)), Item.Text)
                    Next

                    Main.Player.Stop()
                    ' After Stop, the canvas must fall back to rest.
                    Assert.True(WaitFor(Function() RestsAtZero(Frm)))
                End Using
            End Using
        Finally
            ' Stop runs again in Finally so that a failed assertion does not leave the player
            ' running.
            Main.Player.Stop()
            Threading.SynchronizationContext.SetSynchronizationContext(OldContext)
        End Try
    End Sub

    <Fact>
    Public Sub MirrorStereoCounterAndFullScreenToggle()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Renderer = PrivateField(Of SpectrumRenderer)(Frm, "Renderer")

            ' Mirror is turned on first so the test can show that Stereo turns it off.
            Frm.MnuMirror.PerformClick()
            Assert.True(Renderer.Mirror)
            ' Stereo turns mirror off and rebuilds the analyzer for two channels
            Frm.MnuStereo.PerformClick()
            Assert.True(Renderer.Stereo)
            Assert.False(Renderer.Mirror)
            Assert.True(PrivateField(Of SpectrumAnalyzer)(Frm, "Analyzer").Stereo)

            ' The key goes through the canvas's message handling, not the menu, and it must still
            ' check MnuFps.
            KeyPress(Frm, "F"c)
            Assert.True(Frm.MnuFps.Checked)
            Assert.True(WaitFor(Function() CanvasText(Frm, "Stats").Contains("fps")))

            Frm.TsFullscreen.PerformClick()
            Assert.Equal(FormBorderStyle.None, Frm.FormBorderStyle)
            ' Escape must leave full screen and bring back the sizable border.
            KeyPress(Frm, ChrW(Keys.Escape))
            Assert.Equal(FormBorderStyle.Sizable, Frm.FormBorderStyle)
        End Using
    End Sub

    <Fact>
    Public Sub PluginRunsInTheHostFedByTheProgramAndBuiltInReturns()
        Dim Dll As String = PlacePlugin()
        Using Frm As New FrmVisuals
            Frm.Show()
            Dim Winamp = PrivateField(Of ClsWinampVis)(Frm, "_Winamp")
            ' The built-in render timer must be off while a plugin runs and on again when the
            ' built-in visuals return.
            Dim RenderTimer = PrivateField(Of Timer)(Frm, "_RenderTimer")
            Streaminfo.Title = "Visuals test title"

            StartPlugin(Frm, Dll)
            Assert.True(Winamp.IsRunning)
            Assert.Equal(Dll, Winamp.Current.DllPath)
            Assert.False(RenderTimer.Enabled)
            Using Opener As New DesktopOpener()
                PrivateField(Of ToolStripMenuItem)(Frm, "MnuWinamp").DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(M) M.Text = "Open plugins folder").PerformClick()
                Assert.True(WaitFor(Function() Opener.Opened.Length > 0))
                ' The opener must get PreferredPluginFolder.
                Assert.Equal({ClsWinampVis.PreferredPluginFolder}, Opener.Opened)
            End Using

            ' The title and a new sequence number in the shared memory the host reads
            Dim Memory = PrivateField(Of MemoryMappedViewAccessor)(Winamp, "View")
            ' The title length is an Int32 at offset 2336, and the text follows 4 bytes later at
            ' 2340. The title has 18 characters, which fills Chars(17).
            Assert.True(WaitFor(Function() Memory.ReadInt32(2336) = "Visuals test title".Length))
            Dim Chars(17) As Char
            Memory.ReadArray(2340, Chars, 0, 18)
            Assert.Equal("Visuals test title", New String(Chars))
            ' A sequence number at offset 8 that keeps rising shows that the program keeps writing
            ' to the shared memory.
            Dim Sequence As Integer = Memory.ReadInt32(8)
            Assert.True(WaitFor(Function() Memory.ReadInt32(8) > Sequence))
            ' After half a second the host must still be running.
            Threading.Thread.Sleep(500)
            Assert.True(Winamp.IsRunning)

            ' "Built-in visuals": the quit flag ends the host before Stop would kill it
            Dim Watch = Stopwatch.StartNew
            ' The first entry in the plugins submenu is the built-in visuals. Switching must
            ' finish within 1400 ms, and the plugin must stop while the render timer starts again.
            PrivateField(Of ToolStripMenuItem)(Frm, "MnuWinamp").DropDownItems.OfType(Of ToolStripMenuItem).First().PerformClick()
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
            Dim Winamp = PrivateField(Of ClsWinampVis)(Frm, "_Winamp")
            ' −1 means HostStopped has not fired yet. The handler stores the exit code it
            ' receives.
            Dim Stopped As Integer = -1
            AddHandler Winamp.HostStopped, Sub(Vis, ExitCode) Stopped = ExitCode

            StartPlugin(Frm, Dll)
            Assert.True(Winamp.IsRunning)
            ' Killing the host process from outside must raise HostStopped with a nonzero exit
            ' code and turn the render timer back on.
            PrivateField(Of Process)(Winamp, "Host").Kill()

            Assert.True(WaitFor(Function() Stopped <> -1))
            Assert.NotEqual(0, Stopped)
            Assert.False(Winamp.IsRunning)
            Assert.True(PrivateField(Of Timer)(Frm, "_RenderTimer").Enabled)
        End Using
    End Sub

End Class
