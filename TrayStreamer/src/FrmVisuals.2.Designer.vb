<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmVisuals
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TsFullscreen = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisualisationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisBars = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisWave = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisEllipse = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisBean = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisDot = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.TsExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.BgwVisuals = New System.ComponentModel.BackgroundWorker()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TsFullscreen, Me.VisualisationToolStripMenuItem, Me.ToolStripMenuItem1, Me.TsExit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(189, 82)
        '
        'TsFullscreen
        '
        Me.TsFullscreen.Name = "TsFullscreen"
        Me.TsFullscreen.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.TsFullscreen.Size = New System.Drawing.Size(188, 24)
        Me.TsFullscreen.Text = "Fullscreen"
        '
        'VisualisationToolStripMenuItem
        '
        Me.VisualisationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VisBars, Me.VisWave, Me.VisEllipse, Me.VisBean, Me.VisDot})
        Me.VisualisationToolStripMenuItem.Name = "VisualisationToolStripMenuItem"
        Me.VisualisationToolStripMenuItem.Size = New System.Drawing.Size(188, 24)
        Me.VisualisationToolStripMenuItem.Text = "Visualisation"
        '
        'VisBars
        '
        Me.VisBars.Checked = True
        Me.VisBars.CheckOnClick = True
        Me.VisBars.CheckState = System.Windows.Forms.CheckState.Checked
        Me.VisBars.Name = "VisBars"
        Me.VisBars.Size = New System.Drawing.Size(224, 26)
        Me.VisBars.Text = "Bars"
        '
        'VisWave
        '
        Me.VisWave.CheckOnClick = True
        Me.VisWave.Name = "VisWave"
        Me.VisWave.Size = New System.Drawing.Size(224, 26)
        Me.VisWave.Text = "Wave"
        '
        'VisEllipse
        '
        Me.VisEllipse.CheckOnClick = True
        Me.VisEllipse.Name = "VisEllipse"
        Me.VisEllipse.Size = New System.Drawing.Size(224, 26)
        Me.VisEllipse.Text = "Ellipse"
        '
        'VisBean
        '
        Me.VisBean.CheckOnClick = True
        Me.VisBean.Name = "VisBean"
        Me.VisBean.Size = New System.Drawing.Size(224, 26)
        Me.VisBean.Text = "Bean"
        '
        'VisDot
        '
        Me.VisDot.CheckOnClick = True
        Me.VisDot.Name = "VisDot"
        Me.VisDot.Size = New System.Drawing.Size(224, 26)
        Me.VisDot.Text = "Dot"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(185, 6)
        '
        'TsExit
        '
        Me.TsExit.Name = "TsExit"
        Me.TsExit.Size = New System.Drawing.Size(188, 24)
        Me.TsExit.Text = "Exit"
        '
        'BgwVisuals
        '
        Me.BgwVisuals.WorkerSupportsCancellation = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 5000
        '
        'FrmVisuals
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.ContextMenuStrip = Me.ContextMenuStrip1
        Me.DoubleBuffered = True
        Me.Name = "FrmVisuals"
        Me.Text = "Visuals"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
