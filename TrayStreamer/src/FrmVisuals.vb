Imports System.ComponentModel
Imports ManagedBass
Imports ManagedBass.Visuals

Public Class FrmVisuals

    Private Enum VisualMode
        Bars
        Wave
        Ellipse
        Bean
        Dot
    End Enum

    Private Const TargetFps = 100
    Private Const PixelsPerBand = 2
    Private Const MinBandCount = 32
    Private Const MaxBandCount = 512

    '-----------------------------------------------------------------------
    ' ManagedBass.Visuals (built-in renderer)
    '-----------------------------------------------------------------------
    Private Analyzer As New SpectrumAnalyzer(MinBandCount, DataFlags.FFT2048, False)
    Private ReadOnly Renderer As New SpectrumRenderer
    Private WithEvents RenderTimer As New Timer

    ' Render target definition
    Private Canvas As RenderCanvas
    Private Stream As Integer
    Private Mode As VisualMode = VisualMode.Bars
    Private bClosing As Boolean = False
    Private Rendering As Boolean = False

    '-----------------------------------------------------------------------
    ' Timing instruments
    '-----------------------------------------------------------------------
    Private ReadOnly FrameWatch As New Stopwatch
    Private ReadOnly FpsWatch As New Stopwatch
    Private FramesThisSecond As Integer = 0
    Private DisplayedFps As Integer = 0

    Private AverageFrameMs As Double = 0
    Private SkippedFrames As Integer = 0

    Private ShowCounter As Boolean = False

    Private ReadOnly ColPeak As Color = Color.White
    Private ReadOnly ColLow As Color = Color.LightGreen
    Private ReadOnly ColHigh As Color = Color.OrangeRed
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property SetPlayText As String
        Set(value As String)
            ' Drawn on the canvas from the next rendered frame; an empty string hides the title.
            TextToShown = value
        End Set
    End Property
    Private TextToShown As String = ""
    Private WithEvents Winamp As New ClsWinampVis
    Private MnuWinamp As ToolStripMenuItem
    Private WinampModules As List(Of ClsWinampVis.VisModule) = Nothing
    Private WinampScanning As Boolean = False
    Private RestartInCanvas As ClsWinampVis.VisModule = Nothing
    Private Shared ReadOnly NoTranslate As New Object
    Private Shared MenuHintShown As Boolean = False

    Private Sub FrmVisuals_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' set an indication that the visuals are shown (used to keep track of changes)
        FrmMain.VisualsShown = True

        Me.Icon = FrmMain.Icon

        '---------------------------------------------------------------------------------
        Stream = FrmMain.Player.StreamHandle

        '---------------------------------------------------------------------------------
        ' setup visuals
        Me.BackColor = Color.Black
        Me.KeyPreview = True

        '---------------------------------------------------------------------------------
        With Renderer
            .LowColor = ColLow
            .HighColor = ColHigh
            .PeakColor = ColPeak
        End With

        '---------------------------------------------------------------------------------
        Canvas = New RenderCanvas With {.Dock = DockStyle.Fill,
                                            .Analyzer = Analyzer,
                                            .Renderer = Renderer,
                                            .ContextMenuStrip = ContextMenuStrip}

        AddHandler Canvas.HandleDestroyed, AddressOf Canvas_HandleDestroyed
        ' Double-clicking the spectrum toggles full screen.
        AddHandler Canvas.DoubleClick, Sub() TsFullscreen_Click(Me, EventArgs.Empty)
        AddHandler Canvas.HandleCreated, AddressOf Canvas_HandleCreated
        Controls.Add(Canvas)
        Canvas.SendToBack()

        RebuildAnalyzer()
        SyncMenuChecks()
        AddWinampMenu()

        '---------------------------------------------------------------------------------
        ' render timer - periodic update
        ' It simply tries to fire refresh events as often as possible.
        ' If a paint event doesn't complete before the next tick.
        ' then a cosmetic event is lost.
        RenderTimer.Interval = 10
        ' Started in Shown, so no frame is rendered before the window is visible.
        RenderTimer.Enabled = False

        FpsWatch.Start()
    End Sub

    Private Sub FrmVisuals_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        RenderTimer.Enabled = True   ' always start the renderer so the analyzer keeps running
        StartWinampScan()            ' after the form is visible, not during the Load stage
    End Sub

    Private Sub Visuals_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Cleanup before this instance of the form is freed
        bClosing = True
        ' bClosing is already set at this point, so stopping the host here neither queues a
        ' restart in Canvas_HandleDestroyed nor shows the failure balloon in Winamp_HostStopped.
        Winamp.Dispose()
        Timer1.Enabled = False
        RenderTimer.Enabled = False
        RenderTimer.Dispose()
        FpsWatch.Stop()
        Stream = Nothing

        '--------------------------------------------------
        ' set an indication that the visuals are shown (used to keep track of changes)
        FrmMain.VisualsShown = False

        '--------------------------------------------------
        ' clean up windows controls
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub FrmVisuals_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Lowercased so both "f" and "F" toggle the counter.
        Select Case Char.ToLowerInvariant(e.KeyChar)
            Case ChrW(Keys.Escape)
                ' Escape only leaves full screen; in a normal window it does nothing.
                If Me.FormBorderStyle = FormBorderStyle.None Then TsFullscreen_Click(Me, e)

            Case "f"c
                ToggleCounter()
        End Select
    End Sub

    Private Sub RenderTimer_Tick(sender As Object, e As EventArgs) Handles RenderTimer.Tick
        ' Minimized or hidden windows do no decoding or painting.
        If Not bClosing AndAlso (Canvas IsNot Nothing) AndAlso Not Canvas.IsDisposed AndAlso Me.WindowState <> FormWindowState.Minimized AndAlso Me.Visible Then
            If Rendering Then
                ' A tick that arrives while a frame is still in progress is counted and dropped
                ' rather than started on top of it.
                SkippedFrames += 1
            Else
                Rendering = True
                Try
                    FrameWatch.Restart()

                    ' always decode from the current stream (nothing runs when the player dies)
                    If Stream = Nothing Then
                        Analyzer.Reset()
                    Else
                        Analyzer.Update(Stream)
                    End If

                    ' now the canvas painter will call the render method
                    Canvas.Invalidate()
                    ' Update paints synchronously, so FrameWatch measures decoding plus painting,
                    ' which is what the overlay reports as "update+paint".
                    Canvas.Update()

                    '-----------------------------------------------------------------------------------------------------------------------------------
                    UpdateTiming(FrameWatch.Elapsed.TotalMilliseconds)
                Catch ex As Exception
                    ' never let a render error take the message pump down.
                Finally
                    Rendering = False
                End Try
            End If
        End If
    End Sub

    Private Sub UpdateTiming(ElapsedMs As Double)
        ' Zero means no sample yet, so the first frame seeds the average; after that it is a
        ' moving average weighting the new frame by 0.2, e.g. 10 ms average and a 20 ms frame give
        ' 12 ms.
        AverageFrameMs = If(AverageFrameMs = Nothing, ElapsedMs, AverageFrameMs * 0.8 + ElapsedMs * 0.2)
        FramesThisSecond += 1

        If FpsWatch.ElapsedMilliseconds >= 1000 Then
            ' Scaled by the real elapsed time, not a fixed second: 95 frames over 1050 ms show as
            ' 90 fps.
            DisplayedFps = CInt(FramesThisSecond * 1000.0 / FpsWatch.ElapsedMilliseconds)
            FramesThisSecond = 0
            FpsWatch.Restart()
        End If

        If Canvas IsNot Nothing Then
            If ShowCounter Then
                Canvas.Stats = $"{DisplayedFps} fps{vbCrLf}update+paint {AverageFrameMs.ToString("0.0")} ms{vbCrLf}window {Me.ClientSize.Width}x{Me.ClientSize.Height}{vbCrLf}bands {Analyzer.BandCount}{vbCrLf}skipped {SkippedFrames}"
            End If

            Canvas.PlayTitle = TextToShown
        End If
    End Sub

    Private Sub ToggleCounter()
        ShowCounter = Not ShowCounter
        ' The skipped count starts again from zero every time the counter is toggled.
        SkippedFrames = 0
        If MnuFps IsNot Nothing Then MnuFps.Checked = ShowCounter
        ' The overlay text is only cleared when hiding; showing fills it on the next frame.
        If (Canvas IsNot Nothing) AndAlso Not ShowCounter Then Canvas.Stats = ""
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' track the player forever, but never treat a missing stream as a fatal error.
        If Stream <> FrmMain.Player.StreamHandle Then
            Stream = FrmMain.Player.StreamHandle
            Analyzer.Reset()
        End If
    End Sub

    Private Sub TsFullscreen_Click(sender As Object, e As EventArgs) Handles TsFullscreen.Click
        ' toggle full screen
        If Me.FormBorderStyle = FormBorderStyle.None Then
            ' backing off from full screen
            Me.TopMost = False
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.WindowState = FormWindowState.Normal
            TsFullscreen.Checked = False
        Else
            ' going full screen
            Me.TopMost = True
            ' Going to Normal first makes the later Maximized take effect again; setting Maximized
            ' on a window that already is maximized does nothing, and the border change has to
            ' come before it.
            Me.WindowState = FormWindowState.Normal
            Me.FormBorderStyle = FormBorderStyle.None
            Me.WindowState = FormWindowState.Maximized
            TsFullscreen.Checked = True
        End If

        ' The canvas width changed, so the band count is recomputed for it.
        RebuildAnalyzer()
    End Sub

    Private Sub RebuildAnalyzer()
        ' 2 pixels are assigned per band
        '-------------------------------------------------------------------------------
        Dim TargetWidth As Integer = If(Canvas IsNot Nothing, Canvas.ClientSize.Width, Me.ClientSize.Width)
        ' Two pixels per band, clamped to 32..512: 800 px wide gives 400 bands, 1920 px gives 960
        ' and is clamped to 512, 50 px gives 25 and is raised to 32.
        Dim TargetBands As Integer = Math.Max(MinBandCount, Math.Min(MaxBandCount, TargetWidth \ PixelsPerBand))
        '-------------------------------------------------------------------------------
        Analyzer = New SpectrumAnalyzer(TargetBands, DataFlags.FFT2048, MnuStereo.Checked)
        ' The canvas keeps its own reference, so it has to be pointed at the new analyzer or it
        ' keeps drawing the old one.
        If Canvas IsNot Nothing Then Canvas.Analyzer = Analyzer
    End Sub

    Private Sub TsExit_Click(sender As Object, e As EventArgs) Handles TsExit.Click
        Me.Close()
    End Sub

    Private Sub VisMode_Click(sender As Object, e As EventArgs) Handles VisBars.Click, VisWave.Click, VisEllipse.Click, VisBean.Click, VisDot.Click
        If sender Is VisWave Then
            Mode = VisualMode.Wave
            Renderer.Style = SpectrumStyle.Wave

        ElseIf sender Is VisEllipse Then
            Mode = VisualMode.Ellipse
            Renderer.Style = SpectrumStyle.Ellipse

        ElseIf sender Is VisBean Then
            Mode = VisualMode.Bean
            Renderer.Style = SpectrumStyle.Bean

        ElseIf sender Is VisDot Then
            Mode = VisualMode.Dot
            Renderer.Style = SpectrumStyle.Dots

        Else
            Mode = VisualMode.Bars
            Renderer.Style = SpectrumStyle.Bars
        End If

        ' CheckOnClick would leave several items checked or uncheck the current one; this keeps
        ' exactly one checked, matching Mode.
        SyncMenuChecks()
    End Sub

    Private Sub SyncMenuChecks()
        VisBars.Checked = (Mode = VisualMode.Bars)
        VisWave.Checked = (Mode = VisualMode.Wave)
        VisEllipse.Checked = (Mode = VisualMode.Ellipse)
        VisBean.Checked = (Mode = VisualMode.Bean)
        VisDot.Checked = (Mode = VisualMode.Dot)
    End Sub

    Private Sub MnuFps_Click(sender As Object, e As EventArgs) Handles MnuFps.Click
        ToggleCounter()
    End Sub

    ' band count is derived from the canvas width. when that width changes
    ' (a resize, or going full screen), rebuild the analyzer with the band
    ' count intended for the new window size.
    Private Sub FrmVisuals_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        RebuildAnalyzer()
    End Sub

    ' Maximize and restore do not raise ResizeEnd, so a change of window state rebuilds here.
    Private LastWindowState As FormWindowState = FormWindowState.Normal
    Private Sub FrmVisuals_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Canvas Is Nothing OrElse Me.WindowState = LastWindowState Then Exit Sub
        LastWindowState = Me.WindowState
        RebuildAnalyzer()
    End Sub

    Private Sub MnuMirror_Click(sender As Object, e As EventArgs) Handles MnuMirror.Click
        ' CheckOnClick has already flipped Checked, so it holds the new state here.
        Renderer.Mirror = MnuMirror.Checked

        ' Mirror and stereo exclude each other; turning one on turns the other off.
        If MnuMirror.Checked AndAlso MnuStereo.Checked Then
            MnuStereo.Checked = False
            Renderer.Stereo = False

            ' stereo feeds the renderer with two channels instead of replacing it.
            ' turning it off means rebuilding the analyzer so the data matches again.
            RebuildAnalyzer()
        End If
    End Sub

    Private Sub MnuStereo_Click(sender As Object, e As EventArgs) Handles MnuStereo.Click
        Renderer.Stereo = MnuStereo.Checked

        If MnuStereo.Checked AndAlso MnuMirror.Checked Then
            MnuMirror.Checked = False
            Renderer.Mirror = False
        End If

        ' always rebuild: going stereo needs the extra channel, going mono frees it again.
        RebuildAnalyzer()
    End Sub

    '-----------------------------------------------------------------------
    ' Winamp plugins: one submenu listing every plugin (built-in or a
    ' Winamp .dll). Picking one launches it in the host process; choosing
    ' "Built-in visuals" falls back to the analyzer above.
    '-----------------------------------------------------------------------
    Private Sub AddWinampMenu()
        MnuWinamp = New ToolStripMenuItem("Winamp plugins") With {.Name = "MnuWinamp"}
        ' Placeholder until the first opening builds the real list; items tagged NoTranslate carry
        ' text that has already passed through T.
        MnuWinamp.DropDownItems.Add(New ToolStripMenuItem(T("Loading...")) With {.Enabled = False, .Tag = NoTranslate})
        AddHandler MnuWinamp.DropDownOpening, AddressOf MnuWinamp_DropDownOpening

        ' plugins come before the separator above "Exit" in the menu
        Dim idx As Integer = ContextMenuStrip1.Items.IndexOf(ToolStripMenuItem1)
        If idx < 0 Then idx = ContextMenuStrip1.Items.Count
        ContextMenuStrip1.Items.Insert(idx, MnuWinamp)
    End Sub

    Private Sub MnuWinamp_DropDownOpening(sender As Object, e As EventArgs)
        ' The menu is built at once from the cached list (or "Loading..."), then a rescan runs and
        ' rebuilds it only if the plugin set changed while it is still open.
        BuildWinampMenu()
        StartWinampScan()
    End Sub

    ' the list is refreshed when the menu opens. before installing it,
    ' compare the new plugin set against the current WinampModules.
    ' this prevents rebuilding the submenu just to alter the check state.
    Private Shared Function SameModules(A As List(Of ClsWinampVis.VisModule), B As List(Of ClsWinampVis.VisModule)) As Boolean
        ' Order counts: the same modules in a different order are treated as a change.
        If A.Count <> B.Count Then Return False

        For I As Integer = 0 To A.Count - 1
            If Not A(I).SameAs(B(I)) Then Return False
        Next

        Return True
    End Function

    Private Async Sub StartWinampScan()
        ' Only one scan at a time, and none when the host executable is missing.
        If WinampScanning OrElse Not ClsWinampVis.HostAvailable Then Exit Sub
        WinampScanning = True

        Try
            Dim Found As List(Of ClsWinampVis.VisModule) = Await ClsWinampVis.GetModulesAsync()
            ' After the await the form may already be closed.
            If bClosing OrElse IsDisposed Then Exit Sub

            ' The first scan always counts as a change.
            Dim Changed As Boolean = WinampModules Is Nothing OrElse Not SameModules(WinampModules, Found)
            WinampModules = Found

            ' When the menu is closed, the new list is picked up on its next opening.
            If Changed AndAlso MnuWinamp IsNot Nothing AndAlso MnuWinamp.DropDown.Visible Then
                BuildWinampMenu()
            End If
        Catch Ex As Exception
            Logging.WriteLine("FrmVisuals::StartWinampScan: " & Ex.Message)
        Finally
            WinampScanning = False
        End Try
    End Sub

    Private Sub BuildWinampMenu()
        Try
            MnuWinamp.DropDown.SuspendLayout()

            ' A snapshot list is needed because items are removed from the collection being
            ' iterated.
            For Each Item In MnuWinamp.DropDownItems.Cast(Of ToolStripItem).ToList()
                MnuWinamp.DropDownItems.Remove(Item)
                ' Every rebuild creates new items, so the removed ones are disposed along with
                ' their handlers.
                Item.Dispose()
            Next

            Dim MnuBuiltin As ToolStripMenuItem
            ' Checked exactly when no plugin is running.
            MnuBuiltin = New ToolStripMenuItem(T("Built-in visuals")) With {.Checked = Not Winamp.IsRunning, .Tag = NoTranslate}
            AddHandler MnuBuiltin.Click, Sub()
                                             Winamp.Stop()
                                             PauseBuiltIn(False)
                                         End Sub
            MnuWinamp.DropDownItems.Add(MnuBuiltin)
            MnuWinamp.DropDownItems.Add(New ToolStripSeparator)

            If Not ClsWinampVis.HostAvailable Then
                MnuWinamp.DropDownItems.Add(New ToolStripMenuItem(T("The plugin host (TsVisHost.exe) was not found next to the program.")) With {.Enabled = False, .Tag = NoTranslate})
            ElseIf WinampModules Is Nothing Then
                MnuWinamp.DropDownItems.Add(New ToolStripMenuItem(T("Loading...")) With {.Enabled = False, .Tag = NoTranslate})
            Else
                If WinampModules.Count = 0 Then
                    MnuWinamp.DropDownItems.Add(New ToolStripMenuItem(T("No plugins found")) With {.Enabled = False, .Tag = NoTranslate})
                End If

                For Each Vis As ClsWinampVis.VisModule In WinampModules
                    Dim Mnu As New ToolStripMenuItem(Vis.DisplayName) With {.Tag = Vis, .Checked = (Winamp.IsRunning AndAlso Vis.SameAs(Winamp.Current)), .ToolTipText = (If(Vis.FromWinamp, "Winamp: ", "")) & Vis.DllPath}
                    AddHandler Mnu.Click, AddressOf WinampModule_Click
                    MnuWinamp.DropDownItems.Add(Mnu)
                Next
            End If

            MnuWinamp.DropDownItems.Add(New ToolStripSeparator)

            Dim MnuConfig As ToolStripMenuItem
            ' Only usable while a plugin is running.
            MnuConfig = New ToolStripMenuItem(T("Configure plugin...")) With {.Enabled = Winamp.IsRunning, .Tag = NoTranslate}
            AddHandler MnuConfig.Click, Sub() Winamp.ShowConfig()
            MnuWinamp.DropDownItems.Add(MnuConfig)

            Dim MnuFolder As ToolStripMenuItem
            MnuFolder = New ToolStripMenuItem(T("Open plugins folder")) With {.Tag = NoTranslate}
            AddHandler MnuFolder.Click, AddressOf OpenPluginFolder
            MnuWinamp.DropDownItems.Add(MnuFolder)

            DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(GetUserTheme()))

        Catch Ex As Exception
            Logging.WriteLine("FrmVisuals::WinampMenu: " & Ex.Message)
        Finally
            ' In Finally, so a failed build never leaves the drop-down with layout suspended.
            MnuWinamp.DropDown.ResumeLayout()
        End Try
    End Sub

    ' clicks on any plugin share the same handler. the VisModule schema is
    ' stored on the ToolStripItem Tag property.
    ' this function always executes from the UI thread.
    Private Sub WinampModule_Click(sender As Object, e As EventArgs)
        ' Items whose Tag is not a VisModule are ignored.
        Dim Vis As ClsWinampVis.VisModule = TryCast(DirectCast(sender, ToolStripItem).Tag, ClsWinampVis.VisModule)
        If Vis Is Nothing Then Exit Sub

        ' The plugin draws into the canvas window; the built-in renderer is paused only when the
        ' start succeeds, otherwise it is resumed.
        If Winamp.Start(Vis, Canvas.Handle) Then
            PauseBuiltIn(True)

            ' if the visualiser does not work in full screen, this would help to know that the menu is accessible from the plugin itself too.
            If Not MenuHintShown Then
                MenuHintShown = True
                FrmMain.NotifyIcon1.ShowBalloonTip(5000, "Tray Streamer", T("Ctrl + right-click (or a middle click) on the plugin opens the Tray Streamer menu."), ToolTipIcon.Info)
            End If
        Else
            PauseBuiltIn(False)
            FrmMain.NotifyIcon1.ShowBalloonTip(3000, "Tray Streamer", T("The Winamp plugin stopped working, back to the built-in visuals."), ToolTipIcon.Warning)
        End If
    End Sub

    ' going full screen changes the border style, which recreates the window handles.
    ' the render window is destroyed and a new one is created. not ideal.
    ' what we can do is remember the running plugin, and restart it in the new window.
    Private Sub Canvas_HandleDestroyed(sender As Object, e As EventArgs)
        ' Nothing is remembered while the form is closing, so no restart follows.
        If Not bClosing AndAlso Winamp.IsRunning Then
            RestartInCanvas = Winamp.Current
            Winamp.Stop()
        End If
    End Sub

    Private Sub Canvas_HandleCreated(sender As Object, e As EventArgs)
        ' relaunch the plugin that was just stopped.
        ' defer it until the handle creation has completed.
        Dim [Resume] As ClsWinampVis.VisModule = RestartInCanvas
        RestartInCanvas = Nothing

        If [Resume] IsNot Nothing AndAlso Not bClosing Then
            ' Deferred so the plugin starts only once the new handle has been fully created.
            BeginInvoke(Sub()
                            ' Skipped when the form is closing by then, or when another plugin was
                            ' started in the meantime.
                            If bClosing OrElse Winamp.IsRunning Then Exit Sub
                            If Winamp.Start([Resume], Canvas.Handle) Then
                                PauseBuiltIn(True)
                            Else
                                PauseBuiltIn(False)
                            End If
                        End Sub)
        End If
    End Sub

    Private Sub PauseBuiltIn(Pause As Boolean)
        If bClosing Then Exit Sub

        ' the render timer (calling the spectrum) and the canvas painter (using the current spectrum)
        ' both step aside while a winamp plugin draws in the same window.
        ' when the plugin is gone, the timer starts the painting again
        RenderTimer.Enabled = Not Pause
        If (Canvas IsNot Nothing) AndAlso Not Canvas.IsDisposed Then
            If Pause Then Analyzer.Reset()
            Canvas.Invalidate()
        End If
    End Sub

    Private Sub OpenPluginFolder(sender As Object, e As EventArgs)
        ' create missing folder
        Try
            Dim Folder As String = ClsWinampVis.PreferredPluginFolder
            ' Does nothing if the folder already exists.
            IO.Directory.CreateDirectory(Folder)
            ShellOpen(Folder)
        Catch Ex As Exception
            Logging.WriteLine("FrmVisuals::OpenPluginFolder: " & Ex.Message)
        End Try
    End Sub

    Private Sub Winamp_HostStopped(Vis As ClsWinampVis.VisModule, ExitCode As Integer) Handles Winamp.HostStopped
        ' The built-in visuals resume on any exit; only a nonzero code, outside closing, shows the
        ' warning.
        PauseBuiltIn(False)

        ' exit code 0 means that the plugin was successfully closed by the user.
        ' a nonzero exit code means the plugin failed to complete.
        If ExitCode <> 0 AndAlso Not bClosing Then
            ' A failing balloon tip is ignored so it cannot break the resume above.
            Try
                FrmMain.NotifyIcon1.ShowBalloonTip(4000, "Tray Streamer", T("The Winamp plugin stopped working, back to the built-in visuals.") & If(Vis Is Nothing, "", Environment.NewLine & Vis.DisplayName), ToolTipIcon.Warning)
            Catch
            End Try
        End If
    End Sub

    '-----------------------------------------------------------------------
    ' Render surface: paints the spectrum and the overlays
    '-----------------------------------------------------------------------
    Private Class RenderCanvas
        Inherits Control

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property Analyzer As SpectrumAnalyzer

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property Renderer As SpectrumRenderer

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property Stats As String = ""

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property PlayTitle As String = ""

        Private ReadOnly OverlayFont As New Font("Consolas", 9.0F, FontStyle.Bold)
        Private ReadOnly OverlayBack As New SolidBrush(Color.FromArgb(160, 0, 0, 0))
        Private ReadOnly OverlayText As New SolidBrush(Color.Lime)
        Private ReadOnly TitleFont As New Font("Consolas", 20.0F, FontStyle.Bold)

        Public Sub New()
            ' With Opaque and AllPaintingInWmPaint there is no background erase; OnPaint clears
            ' the whole surface each frame, which avoids flicker.
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.Opaque, True)
            UpdateStyles()
            BackColor = Color.Black
        End Sub

        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim Cp As CreateParams = MyBase.CreateParams
                ' Painting the canvas leaves the area of any child window inside it untouched.
                Cp.Style = Cp.Style Or &H2000000 ' WS_CLIPCHILDREN
                Return Cp
            End Get
        End Property

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(BackColor)
            Dim Sz As SizeF

            If (Analyzer IsNot Nothing) AndAlso (Renderer IsNot Nothing) Then
                Try
                    Renderer.Draw(e.Graphics, ClientRectangle, Analyzer)
                Catch ex As Exception
                End Try
            End If

            If Stats.Length <> 0 Then
                Sz = e.Graphics.MeasureString(Stats, OverlayFont)
                e.Graphics.FillRectangle(OverlayBack, Width - Sz.Width - 12.0F, 4.0F, Sz.Width + 8.0F, Sz.Height + 4.0F)
                e.Graphics.DrawString(Stats, OverlayFont, OverlayText, Width - Sz.Width - 8.0F, 6.0F)
            End If

            If PlayTitle.Length <> 0 Then
                Sz = e.Graphics.MeasureString(PlayTitle, TitleFont)
                e.Graphics.FillRectangle(OverlayBack, (Width - Sz.Width) / 2.0F, Sz.Height - 4.0F, Sz.Width + 8.0F, Sz.Height - 4.0F)
                e.Graphics.DrawString(PlayTitle, TitleFont, OverlayText, (Width - Sz.Width) / 2.0F, Sz.Height - 4.0F)
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                OverlayFont.Dispose()
                OverlayBack.Dispose()
                OverlayText.Dispose()
                TitleFont.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Class
