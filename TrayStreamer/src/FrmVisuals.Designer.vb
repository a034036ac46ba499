<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmVisuals
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ContextMenuStrip1 = New ContextMenuStrip(components)
        TsFullscreen = New ToolStripMenuItem()
        VisualisationToolStripMenuItem = New ToolStripMenuItem()
        VisBars = New ToolStripMenuItem()
        VisWave = New ToolStripMenuItem()
        VisEllipse = New ToolStripMenuItem()
        VisBean = New ToolStripMenuItem()
        VisDot = New ToolStripMenuItem()
        MnuFps = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        TsExit = New ToolStripMenuItem()
        BgwVisuals = New System.ComponentModel.BackgroundWorker()
        Timer1 = New Timer(components)
        MnuMirror = New ToolStripMenuItem()
        MnuStereo = New ToolStripMenuItem()
        ContextMenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' ContextMenuStrip1
        ' 
        ContextMenuStrip1.ImageScalingSize = New Size(20, 20)
        ContextMenuStrip1.Items.AddRange(New ToolStripItem() {TsFullscreen, VisualisationToolStripMenuItem, MnuMirror, MnuStereo, MnuFps, ToolStripMenuItem1, TsExit})
        ContextMenuStrip1.Name = "ContextMenuStrip1"
        ContextMenuStrip1.Size = New Size(211, 158)
        ' 
        ' TsFullscreen
        ' 
        TsFullscreen.Name = "TsFullscreen"
        TsFullscreen.ShortcutKeys = Keys.Control Or Keys.F
        TsFullscreen.Size = New Size(210, 24)
        TsFullscreen.Text = "&Fullscreen"
        ' 
        ' VisualisationToolStripMenuItem
        ' 
        VisualisationToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {VisBars, VisWave, VisEllipse, VisBean, VisDot})
        VisualisationToolStripMenuItem.Name = "VisualisationToolStripMenuItem"
        VisualisationToolStripMenuItem.Size = New Size(210, 24)
        VisualisationToolStripMenuItem.Text = "&Visualisation"
        ' 
        ' VisBars
        ' 
        VisBars.Checked = True
        VisBars.CheckOnClick = True
        VisBars.CheckState = CheckState.Checked
        VisBars.Name = "VisBars"
        VisBars.Size = New Size(224, 26)
        VisBars.Text = "Bars"
        ' 
        ' VisWave
        ' 
        VisWave.CheckOnClick = True
        VisWave.Name = "VisWave"
        VisWave.Size = New Size(224, 26)
        VisWave.Text = "Wave"
        ' 
        ' VisEllipse
        ' 
        VisEllipse.CheckOnClick = True
        VisEllipse.Name = "VisEllipse"
        VisEllipse.Size = New Size(224, 26)
        VisEllipse.Text = "Ellipse"
        ' 
        ' VisBean
        ' 
        VisBean.CheckOnClick = True
        VisBean.Name = "VisBean"
        VisBean.Size = New Size(224, 26)
        VisBean.Text = "Bean"
        ' 
        ' VisDot
        ' 
        VisDot.CheckOnClick = True
        VisDot.Name = "VisDot"
        VisDot.Size = New Size(224, 26)
        VisDot.Text = "Dot"
        ' 
        ' MnuFps
        ' 
        MnuFps.Name = "MnuFps"
        MnuFps.Size = New Size(210, 24)
        MnuFps.Text = "FPS"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(207, 6)
        ' 
        ' TsExit
        ' 
        TsExit.Name = "TsExit"
        TsExit.ShortcutKeys = Keys.Control Or Keys.F4
        TsExit.Size = New Size(210, 24)
        TsExit.Text = "Exit"
        ' 
        ' BgwVisuals
        ' 
        BgwVisuals.WorkerSupportsCancellation = True
        ' 
        ' Timer1
        ' 
        Timer1.Enabled = True
        Timer1.Interval = 5000
        ' 
        ' MnuMirror
        ' 
        MnuMirror.CheckOnClick = True
        MnuMirror.Name = "MnuMirror"
        MnuMirror.Size = New Size(210, 24)
        MnuMirror.Text = "&Mirror mode"
        ' 
        ' MnuStereo
        ' 
        MnuStereo.CheckOnClick = True
        MnuStereo.Name = "MnuStereo"
        MnuStereo.Size = New Size(210, 24)
        MnuStereo.Text = "&Stereo mode"
        ' 
        ' FrmVisuals
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 562)
        ContextMenuStrip = ContextMenuStrip1
        DoubleBuffered = True
        Margin = New Padding(3, 4, 3, 4)
        Name = "FrmVisuals"
        Text = "Visuals"
        ContextMenuStrip1.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents TsFullscreen As ToolStripMenuItem
    Friend WithEvents TsExit As ToolStripMenuItem
    Friend WithEvents BgwVisuals As System.ComponentModel.BackgroundWorker
    Friend WithEvents Timer1 As Timer
    Friend WithEvents VisualisationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents VisBars As ToolStripMenuItem
    Friend WithEvents VisWave As ToolStripMenuItem
    Friend WithEvents VisEllipse As ToolStripMenuItem
    Friend WithEvents VisBean As ToolStripMenuItem
    Friend WithEvents VisDot As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents MnuFps As ToolStripMenuItem
    Friend WithEvents MnuMirror As ToolStripMenuItem
    Friend WithEvents MnuStereo As ToolStripMenuItem
End Class
