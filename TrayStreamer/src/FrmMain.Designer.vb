Partial Class FrmMain
	Inherits System.Windows.Forms.Form

	'LET OP: voor de Windows Vorm-ontwerper is het nodig om de volgende procedure te gebruiken
	'Deze kan worden aangepast in de Windows Vorm-ontwerper.  
	'Pas deze niet aan in de editor voor codewijzigingen.
	<System.Diagnostics.DebuggerStepThrough()>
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
		Me.MnuConfigStreamtoRefresh = New System.Windows.Forms.ToolStripMenuItem()
		Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuHelpBug = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuHelpUpdate = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuHelpHistory = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuHelpLogfiles = New System.Windows.Forms.ToolStripMenuItem()
		Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
		Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
		Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.btnPrev = New System.Windows.Forms.Button()
		Me.btnRecord = New System.Windows.Forms.CheckBox()
		Me.btnNext = New System.Windows.Forms.Button()
		Me.btnStop = New System.Windows.Forms.Button()
		Me.btnPlay = New System.Windows.Forms.Button()
		Me.PbStationLogo = New System.Windows.Forms.PictureBox()
		Me.BgwStreamStart = New System.ComponentModel.BackgroundWorker()
		Me.BgwGroupUpdate = New System.ComponentModel.BackgroundWorker()
		Me.TmrSetLabels = New System.Windows.Forms.Timer(Me.components)
		Me.BgwCacheCleaner = New System.ComponentModel.BackgroundWorker()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.lblTitle = New System.Windows.Forms.Label()
		Me.PbIbTime = New System.Windows.Forms.PictureBox()
		Me.lblTime = New System.Windows.Forms.Label()
		Me.tbVolume = New System.Windows.Forms.TrackBar()
		Me.ContextMenuStrip1.SuspendLayout()
		CType(Me.PbStationLogo, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.Panel1.SuspendLayout()
		CType(Me.PbIbTime, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).BeginInit()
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
		Me.ContextMenuStrip1.Size = New System.Drawing.Size(219, 196)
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
		Me.mnuStationsAddRem.Size = New System.Drawing.Size(146, 26)
		Me.mnuStationsAddRem.Tag = "0"
		Me.mnuStationsAddRem.Text = "Manage"
		'
		'ToolStripMenuItem3
		'
		Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
		Me.ToolStripMenuItem3.Size = New System.Drawing.Size(143, 6)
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
		Me.mnuConfig.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuConfigStreamtoRefresh, Me.ToolStripMenuItem4})
		Me.mnuConfig.Image = CType(resources.GetObject("mnuConfig.Image"), System.Drawing.Image)
		Me.mnuConfig.Name = "mnuConfig"
		Me.mnuConfig.Size = New System.Drawing.Size(218, 30)
		Me.mnuConfig.Text = "&Configuration"
		Me.mnuConfig.ToolTipText = "Open configuration"
		'
		'MnuConfigStreamtoRefresh
		'
		Me.MnuConfigStreamtoRefresh.Name = "MnuConfigStreamtoRefresh"
		Me.MnuConfigStreamtoRefresh.Size = New System.Drawing.Size(266, 26)
		Me.MnuConfigStreamtoRefresh.Text = "Refresh Streaming devices"
		'
		'ToolStripMenuItem4
		'
		Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
		Me.ToolStripMenuItem4.Size = New System.Drawing.Size(263, 6)
		'
		'mnuHelp
		'
		Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpBug, Me.mnuHelpUpdate, Me.mnuHelpHistory, Me.mnuHelpLogfiles, Me.ToolStripSeparator1, Me.mnuHelpAbout})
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
		'mnuHelpLogfiles
		'
		Me.mnuHelpLogfiles.Name = "mnuHelpLogfiles"
		Me.mnuHelpLogfiles.Size = New System.Drawing.Size(218, 26)
		Me.mnuHelpLogfiles.Text = "Log files"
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
		Me.btnPrev.Location = New System.Drawing.Point(4, 100)
		Me.btnPrev.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.btnPrev.Name = "btnPrev"
		Me.btnPrev.Size = New System.Drawing.Size(40, 40)
		Me.btnPrev.TabIndex = 17
		Me.ToolTip1.SetToolTip(Me.btnPrev, "Previous station")
		Me.btnPrev.UseVisualStyleBackColor = False
		'
		'btnRecord
		'
		Me.btnRecord.Appearance = System.Windows.Forms.Appearance.Button
		Me.btnRecord.BackColor = System.Drawing.Color.Transparent
		Me.btnRecord.BackgroundImage = Global.Tray_Streamer.My.Resources.Resources.record_black_symbol
		Me.btnRecord.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me.btnRecord.Enabled = False
		Me.btnRecord.FlatAppearance.BorderSize = 0
		Me.btnRecord.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnRecord.Location = New System.Drawing.Point(180, 100)
		Me.btnRecord.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.btnRecord.Name = "btnRecord"
		Me.btnRecord.Size = New System.Drawing.Size(40, 40)
		Me.btnRecord.TabIndex = 18
		Me.ToolTip1.SetToolTip(Me.btnRecord, "Start/stop recording")
		Me.btnRecord.UseVisualStyleBackColor = False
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
		Me.btnNext.Location = New System.Drawing.Point(136, 100)
		Me.btnNext.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.btnNext.Name = "btnNext"
		Me.btnNext.Size = New System.Drawing.Size(40, 40)
		Me.btnNext.TabIndex = 16
		Me.ToolTip1.SetToolTip(Me.btnNext, "Next station")
		Me.btnNext.UseVisualStyleBackColor = False
		'
		'btnStop
		'
		Me.btnStop.BackColor = System.Drawing.Color.Transparent
		Me.btnStop.BackgroundImage = CType(resources.GetObject("btnStop.BackgroundImage"), System.Drawing.Image)
		Me.btnStop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me.btnStop.Enabled = False
		Me.btnStop.FlatAppearance.BorderSize = 0
		Me.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnStop.Location = New System.Drawing.Point(92, 100)
		Me.btnStop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.btnStop.Name = "btnStop"
		Me.btnStop.Size = New System.Drawing.Size(40, 40)
		Me.btnStop.TabIndex = 15
		Me.ToolTip1.SetToolTip(Me.btnStop, "Stop playing")
		Me.btnStop.UseVisualStyleBackColor = False
		'
		'btnPlay
		'
		Me.btnPlay.BackColor = System.Drawing.Color.Transparent
		Me.btnPlay.BackgroundImage = CType(resources.GetObject("btnPlay.BackgroundImage"), System.Drawing.Image)
		Me.btnPlay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me.btnPlay.FlatAppearance.BorderSize = 0
		Me.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnPlay.Location = New System.Drawing.Point(48, 100)
		Me.btnPlay.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.btnPlay.Name = "btnPlay"
		Me.btnPlay.Size = New System.Drawing.Size(40, 40)
		Me.btnPlay.TabIndex = 14
		Me.ToolTip1.SetToolTip(Me.btnPlay, "Play selected station")
		Me.btnPlay.UseVisualStyleBackColor = False
		'
		'PbStationLogo
		'
		Me.PbStationLogo.Location = New System.Drawing.Point(11, 10)
		Me.PbStationLogo.Name = "PbStationLogo"
		Me.PbStationLogo.Size = New System.Drawing.Size(150, 150)
		Me.PbStationLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.PbStationLogo.TabIndex = 13
		Me.PbStationLogo.TabStop = False
		Me.ToolTip1.SetToolTip(Me.PbStationLogo, "The stations logo")
		'
		'BgwStreamStart
		'
		Me.BgwStreamStart.WorkerSupportsCancellation = True
		'
		'TmrSetLabels
		'
		Me.TmrSetLabels.Interval = 900
		'
		'BgwCacheCleaner
		'
		Me.BgwCacheCleaner.WorkerSupportsCancellation = True
		'
		'Panel1
		'
		Me.Panel1.Controls.Add(Me.lblTitle)
		Me.Panel1.Controls.Add(Me.PbIbTime)
		Me.Panel1.Controls.Add(Me.lblTime)
		Me.Panel1.Controls.Add(Me.btnPrev)
		Me.Panel1.Controls.Add(Me.btnRecord)
		Me.Panel1.Controls.Add(Me.tbVolume)
		Me.Panel1.Controls.Add(Me.btnNext)
		Me.Panel1.Controls.Add(Me.btnStop)
		Me.Panel1.Controls.Add(Me.btnPlay)
		Me.Panel1.Location = New System.Drawing.Point(167, 12)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(336, 150)
		Me.Panel1.TabIndex = 14
		'
		'lblTitle
		'
		Me.lblTitle.AutoSize = True
		Me.lblTitle.Font = New System.Drawing.Font("Liberation Sans", 16.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTitle.Location = New System.Drawing.Point(4, 57)
		Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.lblTitle.Name = "lblTitle"
		Me.lblTitle.Size = New System.Drawing.Size(138, 31)
		Me.lblTitle.TabIndex = 5
		Me.lblTitle.Text = "Loading..."
		Me.lblTitle.UseMnemonic = False
		'
		'PbIbTime
		'
		Me.PbIbTime.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.PbIbTime.Location = New System.Drawing.Point(79, 0)
		Me.PbIbTime.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.PbIbTime.Name = "PbIbTime"
		Me.PbIbTime.Size = New System.Drawing.Size(147, 59)
		Me.PbIbTime.TabIndex = 21
		Me.PbIbTime.TabStop = False
		'
		'lblTime
		'
		Me.lblTime.AutoSize = True
		Me.lblTime.BackColor = System.Drawing.Color.Transparent
		Me.lblTime.Font = New System.Drawing.Font("Liberation Sans", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTime.Location = New System.Drawing.Point(2, -7)
		Me.lblTime.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.lblTime.Name = "lblTime"
		Me.lblTime.Size = New System.Drawing.Size(170, 49)
		Me.lblTime.TabIndex = 13
		Me.lblTime.Text = "0:00:00"
		Me.lblTime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'tbVolume
		'
		Me.tbVolume.LargeChange = 10
		Me.tbVolume.Location = New System.Drawing.Point(224, 100)
		Me.tbVolume.Margin = New System.Windows.Forms.Padding(0, 5, 0, 5)
		Me.tbVolume.Maximum = 100
		Me.tbVolume.Name = "tbVolume"
		Me.tbVolume.Size = New System.Drawing.Size(105, 56)
		Me.tbVolume.SmallChange = 2
		Me.tbVolume.TabIndex = 19
		Me.tbVolume.TickFrequency = 10
		Me.tbVolume.TickStyle = System.Windows.Forms.TickStyle.TopLeft
		Me.tbVolume.Value = 50
		'
		'FrmMain
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.ActiveBorder
		Me.ClientSize = New System.Drawing.Size(513, 172)
		Me.ContextMenuStrip = Me.ContextMenuStrip1
		Me.ControlBox = False
		Me.Controls.Add(Me.PbStationLogo)
		Me.Controls.Add(Me.Panel1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.KeyPreview = True
		Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.Name = "FrmMain"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.Text = "Player"
		Me.TopMost = True
		Me.ContextMenuStrip1.ResumeLayout(False)
		CType(Me.PbStationLogo, System.ComponentModel.ISupportInitialize).EndInit()
		Me.Panel1.ResumeLayout(False)
		Me.Panel1.PerformLayout()
		CType(Me.PbIbTime, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents NotifyIcon1 As NotifyIcon
	Friend WithEvents tmrUpdate As System.Windows.Forms.Timer
	Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
	Friend WithEvents mnuExit As ToolStripMenuItem
	Friend WithEvents mnuHelp As ToolStripMenuItem
	Friend WithEvents mnuHelpBug As ToolStripMenuItem
End Class
