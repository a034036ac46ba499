Imports System.IO.MemoryMappedFiles
Imports System.Reflection
Imports ManagedBass.Visuals
Imports Tray_Streamer

Public Class VisualsTests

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

    ' The rows of the canvas above its lowest two lit nowhere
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
        Dim Dll As String = IO.Path.Combine(ClsWinampVis.PluginFolder, "vis_test" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".dll")
        IO.Directory.CreateDirectory(ClsWinampVis.PluginFolder)
        IO.File.WriteAllBytes(Dll, {AscW("M"c), AscW("Z"c), 0, 0})
        Return Dll
    End Function

    ' Opens the Winamp plugins menu and picks the module of Dll
    Private Shared Function PickPlugin(Frm As FrmVisuals, Dll As String) As ToolStripMenuItem
        Dim Menu = Field(Of ToolStripMenuItem)(Frm, "MnuWinamp")
        Dim Item As ToolStripMenuItem = Nothing
        Frm.ContextMenuStrip1.Show(Frm, New Point(10, 10))
        Menu.ShowDropDown()
        Assert.True(WaitFor(Function()
                                Item = Menu.DropDownItems.OfType(Of ToolStripMenuItem).FirstOrDefault(Function(M) TypeOf M.Tag Is ClsWinampVis.VisModule AndAlso DirectCast(M.Tag, ClsWinampVis.VisModule).DllPath = Dll)
                                Return Item IsNot Nothing
                            End Function))
        Return Item
    End Function

    <Fact>
    Public Sub CtrlKOpensTheVisualsWithTheTitle()
        Dim Main = Tray_Streamer.My.MyProject.Forms.FrmMain
        Main.lblTitle.Text = "Radio Test - Song"

        GetType(FrmMain).GetMethod("KeyPressings", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {New KeyPressEventArgs(ChrW(11))})
        Dim Frm = Tray_Streamer.My.MyProject.Forms.FrmVisuals
        Try
            Assert.True(Frm.Visible)
            Assert.True(Main.VisualsShown)
            Assert.True(WaitFor(Function() CStr(Canvas(Frm).GetType.GetProperty("PlayTitle").GetValue(Canvas(Frm))) = "Radio Test - Song"))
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
                Assert.True(Item.Checked)
                Assert.Equal(1, Frm.VisualisationToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem).Count(Function(M) M.Checked))
                Application.DoEvents()
                Assert.True(RestsAtZero(Frm), Renderer.Style.ToString)
            Next
            Assert.Equal(SpectrumStyle.Bars, Renderer.Style)
        End Using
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

            Dim F As New KeyPressEventArgs("f"c)
            GetType(FrmVisuals).GetMethod("FrmVisuals_KeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Frm, {Frm, F})
            Assert.True(Frm.MnuFps.Checked)
            Assert.True(WaitFor(Function() CStr(Canvas(Frm).GetType.GetProperty("Stats").GetValue(Canvas(Frm))).Contains("fps")))

            Frm.TsFullscreen.PerformClick()
            Assert.Equal(FormBorderStyle.None, Frm.FormBorderStyle)
            Dim Esc As New KeyPressEventArgs(ChrW(Keys.Escape))
            GetType(FrmVisuals).GetMethod("FrmVisuals_KeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Frm, {Frm, Esc})
            Assert.Equal(FormBorderStyle.Sizable, Frm.FormBorderStyle)
        End Using
    End Sub

    <Fact>
    Public Sub PluginRunsInTheHostFedFromTheProgramAndBuiltInReturns()
        Dim Dll As String = PlacePlugin()
        Try
            Using Frm As New FrmVisuals
                Frm.Show()
                Dim Winamp = Field(Of ClsWinampVis)(Frm, "_Winamp")
                Dim RenderTimer = Field(Of Timer)(Frm, "_RenderTimer")
                Streaminfo.Title = "Visuals test title"

                PickPlugin(Frm, Dll).PerformClick()
                Assert.True(Winamp.IsRunning)
                Assert.Equal(Dll, Winamp.Current.DllPath)
                Assert.False(RenderTimer.Enabled)

                ' The host reads the title from the shared memory the program feeds
                Dim Memory = Field(Of MemoryMappedViewAccessor)(Winamp, "View")
                Assert.True(WaitFor(Function() Memory.ReadInt32(2336) = "Visuals test title".Length))
                Dim Chars(17) As Char
                Memory.ReadArray(2340, Chars, 0, 18)
                Assert.Equal("Visuals test title", New String(Chars))
                Dim Sequence As Integer = Memory.ReadInt32(8)
                Assert.True(WaitFor(Function() Memory.ReadInt32(8) > Sequence))

                ' "Built-in visuals"; the quit flag ends the host before Stop would kill it
                Dim Menu = Field(Of ToolStripMenuItem)(Frm, "MnuWinamp")
                Dim Watch = Stopwatch.StartNew
                Menu.DropDownItems.OfType(Of ToolStripMenuItem).First().PerformClick()
                Assert.True(Watch.ElapsedMilliseconds < 1400)
                Assert.False(Winamp.IsRunning)
                Assert.True(RenderTimer.Enabled)
            End Using
        Finally
            IO.File.Delete(Dll)
        End Try
    End Sub

    <Fact>
    Public Sub AHostThatExitsFallsBackToTheBuiltInVisuals()
        Dim Dll As String = PlacePlugin()
        Try
            Using Frm As New FrmVisuals
                Frm.Show()
                Dim Winamp = Field(Of ClsWinampVis)(Frm, "_Winamp")
                Dim Stopped As Integer = -1
                AddHandler Winamp.HostStopped, Sub(Vis, ExitCode) Stopped = ExitCode

                PickPlugin(Frm, Dll).PerformClick()
                Assert.True(Winamp.IsRunning)
                Field(Of Process)(Winamp, "Host").Kill()

                Assert.True(WaitFor(Function() Stopped <> -1))
                Assert.False(Winamp.IsRunning)
                Assert.True(Field(Of Timer)(Frm, "_RenderTimer").Enabled)
            End Using
        Finally
            IO.File.Delete(Dll)
        End Try
    End Sub

End Class
