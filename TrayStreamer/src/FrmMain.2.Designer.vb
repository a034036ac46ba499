<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuStations = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStationsAddRem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLastPlayed = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStreamInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpBug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnPrev = New System.Windows.Forms.Button()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnRecord = New System.Windows.Forms.CheckBox()
        Me.PbIbTime = New System.Windows.Forms.PictureBox()
        Me.tbVolume = New System.Windows.Forms.TrackBar()
        Me.pST = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.BgwStreamStart = New System.ComponentModel.BackgroundWorker()
        Me.BgwGroupUpdate = New System.ComponentModel.BackgroundWorker()
        Me.TmrSetLabels = New System.Windows.Forms.Timer(Me.components)
        Me.BgwCacheCleaner = New System.ComponentModel.BackgroundWorker()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.PbIbTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pST.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStations, Me.mnuLastPlayed, Me.ToolStripMenuItem2, Me.mnuStreamInfo, Me.mnuConfig, Me.mnuHelp, Me.ToolStripMenuItem1, Me.mnuExit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(219, 224)
        '
        'mnuStations
        '
        Me.mnuStations.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStationsAddRem, Me.ToolStripMenuItem3})
        Me.mnuStations.Image = CType(resources.GetObject("mnuStations.Image"), System.Drawing.Image)
        Me.mnuStations.Name = "mnuStations"
        Me.mnuStations.Size = New System.Drawing.Size(218, 30)
        Me.mnuStations.Tag = "0"
        Me.mnuStations.Text = "&Stations"
        Me.mnuStations.ToolTipText = "Show all stations"
        '
        'mnuStationsAddRem
        '
        Me.mnuStationsAddRem.Enabled = False
        Me.mnuStationsAddRem.Name = "mnuStationsAddRem"
        Me.mnuStationsAddRem.Size = New System.Drawing.Size(224, 26)
        Me.mnuStationsAddRem.Tag = "0"
        Me.mnuStationsAddRem.Text = "Manage"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(221, 6)
        Me.ToolStripMenuItem3.Tag = "-1"
        '
        'mnuLastPlayed
        '
        Me.mnuLastPlayed.Image = CType(resources.GetObject("mnuLastPlayed.Image"), System.Drawing.Image)
        Me.mnuLastPlayed.Name = "mnuLastPlayed"
        Me.mnuLastPlayed.Size = New System.Drawing.Size(218, 30)
        Me.mnuLastPlayed.Text = "&Last played"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(215, 6)
        '
        'mnuStreamInfo
        '
        Me.mnuStreamInfo.Name = "mnuStreamInfo"
        Me.mnuStreamInfo.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.D3), System.Windows.Forms.Keys)
        Me.mnuStreamInfo.Size = New System.Drawing.Size(218, 30)
        Me.mnuStreamInfo.Text = "Stream info..."
        Me.mnuStreamInfo.ToolTipText = "Show current stream info"
        '
        'mnuConfig
        '
        Me.mnuConfig.Image = CType(resources.GetObject("mnuConfig.Image"), System.Drawing.Image)
        Me.mnuConfig.Name = "mnuConfig"
        Me.mnuConfig.Size = New System.Drawing.Size(218, 30)
        Me.mnuConfig.Text = "&Configuration"
        Me.mnuConfig.ToolTipText = "Open configuration"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpBug, Me.mnuHelpUpdate, Me.mnuHelpHistory, Me.ToolStripSeparator1, Me.mnuHelpAbout})
        Me.mnuHelp.Image = CType(resources.GetObject("mnuHelp.Image"), System.Drawing.Image)
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(218, 30)
        Me.mnuHelp.Text = "&Help"
        '
        'mnuHelpBug
        '
        Me.mnuHelpBug.Name = "mnuHelpBug"
        Me.mnuHelpBug.Size = New System.Drawing.Size(218, 26)
        Me.mnuHelpBug.Text = "Send &bug rappport"
        Me.mnuHelpBug.ToolTipText = "Create a bug rapport and send it to us"
        '
        'mnuHelpUpdate
        '
        Me.mnuHelpUpdate.Enabled = False
        Me.mnuHelpUpdate.Name = "mnuHelpUpdate"
        Me.mnuHelpUpdate.Size = New System.Drawing.Size(218, 26)
        Me.mnuHelpUpdate.Text = "Check for &updates"
        Me.mnuHelpUpdate.ToolTipText = "Check for newx updates of the program"
        '
        'mnuHelpHistory
        '
        Me.mnuHelpHistory.Name = "mnuHelpHistory"
        Me.mnuHelpHistory.Size = New System.Drawing.Size(218, 26)
        Me.mnuHelpHistory.Text = "&History"
        Me.mnuHelpHistory.ToolTipText = "Show the history of the program"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(215, 6)
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Size = New System.Drawing.Size(218, 26)
        Me.mnuHelpAbout.Text = "&About..."
        Me.mnuHelpAbout.ToolTipText = "Shows the about screen"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(215, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(218, 30)
        Me.mnuExit.Text = "&Exit"
        '
        'tmrUpdate
        '
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        '
        'btnPrev
        '
        Me.btnPrev.BackColor = System.Drawing.Color.Transparent
        Me.btnPrev.BackgroundImage = CType(resources.GetObject("btnPrev.BackgroundImage"), System.Drawing.Image)
        Me.btnPrev.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnPrev.Enabled = False
        Me.btnPrev.FlatAppearance.BorderSize = 0
        Me.btnPrev.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPrev.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrev.Location = New System.Drawing.Point(14, 80)
        Me.btnPrev.Name = "btnPrev"
        Me.btnPrev.Size = New System.Drawing.Size(24, 26)
        Me.btnPrev.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.btnPrev, "Previous station")
        Me.btnPrev.UseVisualStyleBackColor = False
        '
        'btnPlay
        '
        Me.btnPlay.BackColor = System.Drawing.Color.Transparent
        Me.btnPlay.BackgroundImage = CType(resources.GetObject("btnPlay.BackgroundImage"), System.Drawing.Image)
        Me.btnPlay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnPlay.FlatAppearance.BorderSize = 0
        Me.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPlay.Location = New System.Drawing.Point(41, 80)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(24, 26)
        Me.btnPlay.TabIndex = 1
        Me.btnPlay.Text = ">"
        Me.ToolTip1.SetToolTip(Me.btnPlay, "Play selected station")
        Me.btnPlay.UseVisualStyleBackColor = False
        '
        'btnStop
        '
        Me.btnStop.BackColor = System.Drawing.Color.Transparent
        Me.btnStop.BackgroundImage = CType(resources.GetObject("btnStop.BackgroundImage"), System.Drawing.Image)
        Me.btnStop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnStop.Enabled = False
        Me.btnStop.FlatAppearance.BorderSize = 0
        Me.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStop.Location = New System.Drawing.Point(70, 80)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(24, 26)
        Me.btnStop.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.btnStop, "Stop playing")
        Me.btnStop.UseVisualStyleBackColor = False
        '
        'btnNext
        '
        Me.btnNext.BackColor = System.Drawing.Color.Transparent
        Me.btnNext.BackgroundImage = CType(resources.GetObject("btnNext.BackgroundImage"), System.Drawing.Image)
        Me.btnNext.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnNext.Enabled = False
        Me.btnNext.FlatAppearance.BorderSize = 0
        Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNext.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNext.Location = New System.Drawing.Point(99, 80)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(24, 26)
        Me.btnNext.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.btnNext, "Next station")
        Me.btnNext.UseVisualStyleBackColor = False
        '
        'btnRecord
        '
        Me.btnRecord.Appearance = System.Windows.Forms.Appearance.Button
        Me.btnRecord.BackColor = System.Drawing.Color.Transparent
        Me.btnRecord.BackgroundImage = My.Resources.Resources.record_black_symbol
        Me.btnRecord.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnRecord.Enabled = False
        Me.btnRecord.FlatAppearance.BorderSize = 0
        Me.btnRecord.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRecord.Location = New System.Drawing.Point(130, 80)
        Me.btnRecord.Name = "btnRecord"
        Me.btnRecord.Size = New System.Drawing.Size(24, 26)
        Me.btnRecord.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.btnRecord, "Start/stop recording")
        Me.btnRecord.UseVisualStyleBackColor = False
        '
        'PbIbTime
        '
        Me.PbIbTime.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.PbIbTime.Location = New System.Drawing.Point(62, 9)
        Me.PbIbTime.Name = "PbIbTime"
        Me.PbIbTime.Size = New System.Drawing.Size(110, 38)
        Me.PbIbTime.TabIndex = 12
        Me.PbIbTime.TabStop = False
        '
        'tbVolume
        '
        Me.tbVolume.LargeChange = 10
        Me.tbVolume.Location = New System.Drawing.Point(158, 80)
        Me.tbVolume.Maximum = 100
        Me.tbVolume.Name = "tbVolume"
        Me.tbVolume.Size = New System.Drawing.Size(79, 56)
        Me.tbVolume.SmallChange = 2
        Me.tbVolume.TabIndex = 6
        Me.tbVolume.TickFrequency = 10
        Me.tbVolume.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        Me.tbVolume.Value = 50
        '
        'pST
        '
        Me.pST.Controls.Add(Me.lblTitle)
        Me.pST.Location = New System.Drawing.Point(14, 58)
        Me.pST.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pST.Name = "pST"
        Me.pST.Size = New System.Drawing.Size(207, 18)
        Me.pST.TabIndex = 11
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Liberation Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(97, 22)
        Me.lblTitle.TabIndex = 5
        Me.lblTitle.Text = "Loading..."
        Me.lblTitle.UseMnemonic = False
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.BackColor = System.Drawing.Color.Transparent
        Me.lblTime.Font = New System.Drawing.Font("Liberation Sans", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTime.Location = New System.Drawing.Point(12, 9)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(170, 49)
        Me.lblTime.TabIndex = 1
        Me.lblTime.Text = "0:00:00"
        Me.lblTime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BgwStreamStart
        '
        Me.BgwStreamStart.WorkerSupportsCancellation = True
        '
        'BgwGroupUpdate
        '
        '
        'TmrSetLabels
        '
        Me.TmrSetLabels.Interval = 900
        '
        'BgwCacheCleaner
        '
        Me.BgwCacheCleaner.WorkerSupportsCancellation = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.ClientSize = New System.Drawing.Size(234, 112)
        Me.ContextMenuStrip = Me.ContextMenuStrip1
        Me.ControlBox = False
        Me.Controls.Add(Me.btnPrev)
        Me.Controls.Add(Me.PbIbTime)
        Me.Controls.Add(Me.pST)
        Me.Controls.Add(Me.btnRecord)
        Me.Controls.Add(Me.tbVolume)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnPlay)
        Me.Controls.Add(Me.lblTime)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FrmMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Player"
        Me.TopMost = True
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.PbIbTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pST.ResumeLayout(False)
        Me.pST.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pST As System.Windows.Forms.Panel
End Class
