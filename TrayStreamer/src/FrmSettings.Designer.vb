<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSettings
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSettings))
        Me.btnSave = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnDbClean = New System.Windows.Forms.Button()
        Me.btnDbClear = New System.Windows.Forms.Button()
        Me.BtnServerStats = New System.Windows.Forms.Button()
        Me.BtnClearCache = New System.Windows.Forms.Button()
        Me.BtnProfileRefresh = New System.Windows.Forms.Button()
        Me.cmbSoundDevice = New System.Windows.Forms.ComboBox()
        Me.tbPreBuff = New System.Windows.Forms.TrackBar()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnRecFldrRecords = New System.Windows.Forms.Button()
        Me.CbRecCueSheet = New System.Windows.Forms.ComboBox()
        Me.ChkRecCut = New System.Windows.Forms.CheckBox()
        Me.cbStationStatus = New System.Windows.Forms.CheckBox()
        Me.tbLPMI = New System.Windows.Forms.TrackBar()
        Me.CbDarkMode = New System.Windows.Forms.ComboBox()
        Me.CbIbNotOnTop = New System.Windows.Forms.CheckBox()
        Me.chkIbShadow = New System.Windows.Forms.CheckBox()
        Me.chkIbFilter = New System.Windows.Forms.CheckBox()
        Me.chkInfobar = New System.Windows.Forms.CheckBox()
        Me.pbIbExample = New System.Windows.Forms.PictureBox()
        Me.btnIbShadow = New System.Windows.Forms.Button()
        Me.btnIbText = New System.Windows.Forms.Button()
        Me.lblPopupSettings = New System.Windows.Forms.Label()
        Me.cbIconColor = New System.Windows.Forms.ComboBox()
        Me.cbGenSongTicker = New System.Windows.Forms.ComboBox()
        Me.chkGenPopup = New System.Windows.Forms.CheckBox()
        Me.cbGenLogin = New System.Windows.Forms.CheckBox()
        Me.cbGenUpd = New System.Windows.Forms.ComboBox()
        Me.chkAutoPlay = New System.Windows.Forms.CheckBox()
        Me.chkGenUpdLst = New System.Windows.Forms.CheckBox()
        Me.txtGenProxy = New System.Windows.Forms.TextBox()
        Me.LbBackupProvider = New System.Windows.Forms.ListBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.BtnBackupBrowse = New System.Windows.Forms.Button()
        Me.LbBackupsFound = New System.Windows.Forms.ListBox()
        Me.BtnBackupRetrieve = New System.Windows.Forms.Button()
        Me.CbMediaControls = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cbSoundOverride = New System.Windows.Forms.CheckBox()
        Me.BtnStreamTest = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblStreamPB = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnPopupTest = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.fbd1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.lblDbInfo = New System.Windows.Forms.Label()
        Me.LbProfiles = New System.Windows.Forms.ListBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtGenRecord = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.LblLPMI = New System.Windows.Forms.Label()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.PnlGeneral = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PnlVisuals = New System.Windows.Forms.Panel()
        Me.PnlVisualsExt = New System.Windows.Forms.Panel()
        Me.PnlRecording = New System.Windows.Forms.Panel()
        Me.PnlSoundcard = New System.Windows.Forms.Panel()
        Me.PnlHotkeys = New System.Windows.Forms.Panel()
        Me.PnlProfiles = New System.Windows.Forms.Panel()
        Me.PnlDb = New System.Windows.Forms.Panel()
        Me.PnlBackup = New System.Windows.Forms.Panel()
        Me.CbBackupCreate = New System.Windows.Forms.CheckBox()
        Me.TbBackupLocation = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.CbLanguage = New System.Windows.Forms.ComboBox()
        CType(Me.tbPreBuff, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbLPMI, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbIbExample, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.PnlGeneral.SuspendLayout()
        Me.PnlVisuals.SuspendLayout()
        Me.PnlVisualsExt.SuspendLayout()
        Me.PnlRecording.SuspendLayout()
        Me.PnlSoundcard.SuspendLayout()
        Me.PnlHotkeys.SuspendLayout()
        Me.PnlProfiles.SuspendLayout()
        Me.PnlDb.SuspendLayout()
        Me.PnlBackup.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Enabled = False
        Me.btnSave.Location = New System.Drawing.Point(398, 361)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(91, 35)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        Me.ToolTip1.SetToolTip(Me.btnSave, "Save the changes you made")
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(497, 361)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(115, 35)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "&Cancel"
        Me.ToolTip1.SetToolTip(Me.btnCancel, "Closes the Configuration screen")
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnDbClean
        '
        Me.btnDbClean.Location = New System.Drawing.Point(12, 11)
        Me.btnDbClean.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnDbClean.Name = "btnDbClean"
        Me.btnDbClean.Size = New System.Drawing.Size(156, 50)
        Me.btnDbClean.TabIndex = 0
        Me.btnDbClean.Text = "Clean up database"
        Me.ToolTip1.SetToolTip(Me.btnDbClean, "Cleans the favorites and last played tables")
        Me.btnDbClean.UseVisualStyleBackColor = True
        '
        'btnDbClear
        '
        Me.btnDbClear.Location = New System.Drawing.Point(12, 68)
        Me.btnDbClear.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnDbClear.Name = "btnDbClear"
        Me.btnDbClear.Size = New System.Drawing.Size(156, 50)
        Me.btnDbClear.TabIndex = 1
        Me.btnDbClear.Text = "Clear database"
        Me.ToolTip1.SetToolTip(Me.btnDbClear, "Clears the db")
        Me.btnDbClear.UseVisualStyleBackColor = True
        '
        'BtnServerStats
        '
        Me.BtnServerStats.Location = New System.Drawing.Point(12, 125)
        Me.BtnServerStats.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.BtnServerStats.Name = "BtnServerStats"
        Me.BtnServerStats.Size = New System.Drawing.Size(156, 50)
        Me.BtnServerStats.TabIndex = 3
        Me.BtnServerStats.Text = "Server information"
        Me.ToolTip1.SetToolTip(Me.BtnServerStats, "Updates the statistics with server data")
        Me.BtnServerStats.UseVisualStyleBackColor = True
        '
        'BtnClearCache
        '
        Me.BtnClearCache.Location = New System.Drawing.Point(12, 183)
        Me.BtnClearCache.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.BtnClearCache.Name = "BtnClearCache"
        Me.BtnClearCache.Size = New System.Drawing.Size(156, 50)
        Me.BtnClearCache.TabIndex = 4
        Me.BtnClearCache.Text = "Clear cache"
        Me.ToolTip1.SetToolTip(Me.BtnClearCache, "Clears the cache directory")
        Me.BtnClearCache.UseVisualStyleBackColor = True
        '
        'BtnProfileRefresh
        '
        Me.BtnProfileRefresh.Location = New System.Drawing.Point(372, 284)
        Me.BtnProfileRefresh.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.BtnProfileRefresh.Name = "BtnProfileRefresh"
        Me.BtnProfileRefresh.Size = New System.Drawing.Size(75, 29)
        Me.BtnProfileRefresh.TabIndex = 3
        Me.BtnProfileRefresh.Text = "Refresh profiles"
        Me.ToolTip1.SetToolTip(Me.BtnProfileRefresh, "This will refresh the list")
        Me.BtnProfileRefresh.UseVisualStyleBackColor = True
        '
        'cmbSoundDevice
        '
        Me.cmbSoundDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSoundDevice.FormattingEnabled = True
        Me.cmbSoundDevice.Location = New System.Drawing.Point(12, 106)
        Me.cmbSoundDevice.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.cmbSoundDevice.Name = "cmbSoundDevice"
        Me.cmbSoundDevice.Size = New System.Drawing.Size(439, 28)
        Me.cmbSoundDevice.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.cmbSoundDevice, "Select your audio device, default is what is setted in Windows")
        '
        'tbPreBuff
        '
        Me.tbPreBuff.BackColor = System.Drawing.SystemColors.Control
        Me.tbPreBuff.Location = New System.Drawing.Point(169, 9)
        Me.tbPreBuff.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbPreBuff.Minimum = 5
        Me.tbPreBuff.Name = "tbPreBuff"
        Me.tbPreBuff.Size = New System.Drawing.Size(282, 56)
        Me.tbPreBuff.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.tbPreBuff, "Stream pre buffer 5 till 10s, default is 5s")
        Me.tbPreBuff.Value = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 12)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(109, 20)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Records folder:"
        Me.ToolTip1.SetToolTip(Me.Label2, "Path to where the recordings will be saved")
        '
        'btnRecFldrRecords
        '
        Me.btnRecFldrRecords.Location = New System.Drawing.Point(352, 34)
        Me.btnRecFldrRecords.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRecFldrRecords.Name = "btnRecFldrRecords"
        Me.btnRecFldrRecords.Size = New System.Drawing.Size(99, 35)
        Me.btnRecFldrRecords.TabIndex = 15
        Me.btnRecFldrRecords.Text = "Browse..."
        Me.ToolTip1.SetToolTip(Me.btnRecFldrRecords, "Browse for a folder where your records will be saved")
        Me.btnRecFldrRecords.UseVisualStyleBackColor = True
        '
        'CbRecCueSheet
        '
        Me.CbRecCueSheet.FormattingEnabled = True
        Me.CbRecCueSheet.Items.AddRange(New Object() {"Ask", "Yes", "No"})
        Me.CbRecCueSheet.Location = New System.Drawing.Point(164, 70)
        Me.CbRecCueSheet.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CbRecCueSheet.Name = "CbRecCueSheet"
        Me.CbRecCueSheet.Size = New System.Drawing.Size(108, 28)
        Me.CbRecCueSheet.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.CbRecCueSheet, "Select if the cue sheet will always be made or ask before every recording or just" &
        " NO!")
        '
        'ChkRecCut
        '
        Me.ChkRecCut.AutoSize = True
        Me.ChkRecCut.Location = New System.Drawing.Point(15, 109)
        Me.ChkRecCut.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ChkRecCut.Name = "ChkRecCut"
        Me.ChkRecCut.Size = New System.Drawing.Size(201, 24)
        Me.ChkRecCut.TabIndex = 20
        Me.ChkRecCut.Text = "Cut recording every hour?"
        Me.ToolTip1.SetToolTip(Me.ChkRecCut, "To keep the total filesize low, the program can cut the file every hour")
        Me.ChkRecCut.UseVisualStyleBackColor = True
        '
        'cbStationStatus
        '
        Me.cbStationStatus.AutoSize = True
        Me.cbStationStatus.Checked = True
        Me.cbStationStatus.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbStationStatus.Location = New System.Drawing.Point(6, 11)
        Me.cbStationStatus.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbStationStatus.Name = "cbStationStatus"
        Me.cbStationStatus.Size = New System.Drawing.Size(327, 24)
        Me.cbStationStatus.TabIndex = 1
        Me.cbStationStatus.Text = "If checked, offline stations will be grayed out"
        Me.ToolTip1.SetToolTip(Me.cbStationStatus, "Show a popup balloon/notification if the track title changes")
        Me.cbStationStatus.UseVisualStyleBackColor = True
        '
        'tbLPMI
        '
        Me.tbLPMI.BackColor = System.Drawing.SystemColors.Control
        Me.tbLPMI.LargeChange = 10
        Me.tbLPMI.Location = New System.Drawing.Point(9, 68)
        Me.tbLPMI.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbLPMI.Maximum = 100
        Me.tbLPMI.Minimum = 10
        Me.tbLPMI.Name = "tbLPMI"
        Me.tbLPMI.Size = New System.Drawing.Size(433, 56)
        Me.tbLPMI.SmallChange = 5
        Me.tbLPMI.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.tbLPMI, "Show x amount of last played station items, min 10 max 100. (Default 50)")
        Me.tbLPMI.Value = 10
        '
        'CbDarkMode
        '
        Me.CbDarkMode.FormattingEnabled = True
        Me.CbDarkMode.Items.AddRange(New Object() {"No", "Yes", "Auto"})
        Me.CbDarkMode.Location = New System.Drawing.Point(193, 118)
        Me.CbDarkMode.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CbDarkMode.Name = "CbDarkMode"
        Me.CbDarkMode.Size = New System.Drawing.Size(247, 28)
        Me.CbDarkMode.TabIndex = 24
        Me.ToolTip1.SetToolTip(Me.CbDarkMode, "Select the color theme of the program")
        '
        'CbIbNotOnTop
        '
        Me.CbIbNotOnTop.AutoSize = True
        Me.CbIbNotOnTop.Location = New System.Drawing.Point(7, 132)
        Me.CbIbNotOnTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CbIbNotOnTop.Name = "CbIbNotOnTop"
        Me.CbIbNotOnTop.Size = New System.Drawing.Size(159, 24)
        Me.CbIbNotOnTop.TabIndex = 18
        Me.CbIbNotOnTop.Text = "Not always on top?"
        Me.ToolTip1.SetToolTip(Me.CbIbNotOnTop, "Doesn't let the popup set the OnTop function")
        Me.CbIbNotOnTop.UseVisualStyleBackColor = True
        '
        'chkIbShadow
        '
        Me.chkIbShadow.AutoSize = True
        Me.chkIbShadow.Checked = True
        Me.chkIbShadow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIbShadow.Location = New System.Drawing.Point(7, 64)
        Me.chkIbShadow.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkIbShadow.Name = "chkIbShadow"
        Me.chkIbShadow.Size = New System.Drawing.Size(84, 24)
        Me.chkIbShadow.TabIndex = 12
        Me.chkIbShadow.Text = "Shadow"
        Me.ToolTip1.SetToolTip(Me.chkIbShadow, "Add text shadow")
        Me.chkIbShadow.UseVisualStyleBackColor = True
        '
        'chkIbFilter
        '
        Me.chkIbFilter.AutoSize = True
        Me.chkIbFilter.Checked = True
        Me.chkIbFilter.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIbFilter.Enabled = False
        Me.chkIbFilter.Location = New System.Drawing.Point(7, 100)
        Me.chkIbFilter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkIbFilter.Name = "chkIbFilter"
        Me.chkIbFilter.Size = New System.Drawing.Size(97, 24)
        Me.chkIbFilter.TabIndex = 14
        Me.chkIbFilter.Text = "Text filter "
        Me.ToolTip1.SetToolTip(Me.chkIbFilter, "Add a filter to the text")
        Me.chkIbFilter.UseVisualStyleBackColor = True
        '
        'chkInfobar
        '
        Me.chkInfobar.AutoSize = True
        Me.chkInfobar.Checked = True
        Me.chkInfobar.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkInfobar.Location = New System.Drawing.Point(7, 28)
        Me.chkInfobar.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkInfobar.Name = "chkInfobar"
        Me.chkInfobar.Size = New System.Drawing.Size(76, 24)
        Me.chkInfobar.TabIndex = 11
        Me.chkInfobar.Text = "Enable"
        Me.ToolTip1.SetToolTip(Me.chkInfobar, "Show the track title on the taskbar")
        Me.chkInfobar.UseVisualStyleBackColor = True
        '
        'pbIbExample
        '
        Me.pbIbExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbIbExample.Location = New System.Drawing.Point(139, 89)
        Me.pbIbExample.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pbIbExample.Name = "pbIbExample"
        Me.pbIbExample.Size = New System.Drawing.Size(275, 37)
        Me.pbIbExample.TabIndex = 13
        Me.pbIbExample.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbIbExample, "Preview of the colors")
        '
        'btnIbShadow
        '
        Me.btnIbShadow.Location = New System.Drawing.Point(314, 28)
        Me.btnIbShadow.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnIbShadow.Name = "btnIbShadow"
        Me.btnIbShadow.Size = New System.Drawing.Size(100, 35)
        Me.btnIbShadow.TabIndex = 16
        Me.btnIbShadow.Text = "Shadow color"
        Me.ToolTip1.SetToolTip(Me.btnIbShadow, "Set your shadow color")
        Me.btnIbShadow.UseVisualStyleBackColor = True
        '
        'btnIbText
        '
        Me.btnIbText.Location = New System.Drawing.Point(206, 28)
        Me.btnIbText.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnIbText.Name = "btnIbText"
        Me.btnIbText.Size = New System.Drawing.Size(100, 35)
        Me.btnIbText.TabIndex = 15
        Me.btnIbText.Text = "Text color"
        Me.ToolTip1.SetToolTip(Me.btnIbText, "Set your text color")
        Me.btnIbText.UseVisualStyleBackColor = True
        '
        'lblPopupSettings
        '
        Me.lblPopupSettings.AutoSize = True
        Me.lblPopupSettings.Location = New System.Drawing.Point(130, 19)
        Me.lblPopupSettings.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPopupSettings.Name = "lblPopupSettings"
        Me.lblPopupSettings.Size = New System.Drawing.Size(16, 20)
        Me.lblPopupSettings.TabIndex = 1
        Me.lblPopupSettings.Text = "?"
        Me.ToolTip1.SetToolTip(Me.lblPopupSettings, "No notification on windows 10, goto Notification settings and enable it")
        '
        'cbIconColor
        '
        Me.cbIconColor.FormattingEnabled = True
        Me.cbIconColor.Items.AddRange(New Object() {"Blue (default)", "Orange"})
        Me.cbIconColor.Location = New System.Drawing.Point(150, 94)
        Me.cbIconColor.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbIconColor.Name = "cbIconColor"
        Me.cbIconColor.Size = New System.Drawing.Size(293, 28)
        Me.cbIconColor.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.cbIconColor, "Select a other color for the systray icon")
        '
        'cbGenSongTicker
        '
        Me.cbGenSongTicker.FormattingEnabled = True
        Me.cbGenSongTicker.Items.AddRange(New Object() {"No scrolling text", "Scroll to left", "Bounce left/right", "Scroll to right"})
        Me.cbGenSongTicker.Location = New System.Drawing.Point(150, 58)
        Me.cbGenSongTicker.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbGenSongTicker.Name = "cbGenSongTicker"
        Me.cbGenSongTicker.Size = New System.Drawing.Size(294, 28)
        Me.cbGenSongTicker.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.cbGenSongTicker, "Direction of the song ticker on the main window")
        '
        'chkGenPopup
        '
        Me.chkGenPopup.AutoSize = True
        Me.chkGenPopup.Checked = True
        Me.chkGenPopup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGenPopup.Location = New System.Drawing.Point(9, 18)
        Me.chkGenPopup.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkGenPopup.Name = "chkGenPopup"
        Me.chkGenPopup.Size = New System.Drawing.Size(110, 24)
        Me.chkGenPopup.TabIndex = 0
        Me.chkGenPopup.Text = "Notification"
        Me.ToolTip1.SetToolTip(Me.chkGenPopup, "Show a popup balloon/notification if the track title changes")
        Me.chkGenPopup.UseVisualStyleBackColor = True
        '
        'cbGenLogin
        '
        Me.cbGenLogin.AutoSize = True
        Me.cbGenLogin.Checked = True
        Me.cbGenLogin.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbGenLogin.Location = New System.Drawing.Point(14, 117)
        Me.cbGenLogin.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbGenLogin.Name = "cbGenLogin"
        Me.cbGenLogin.Size = New System.Drawing.Size(247, 24)
        Me.cbGenLogin.TabIndex = 24
        Me.cbGenLogin.Text = "Startup after login into Windows"
        Me.ToolTip1.SetToolTip(Me.cbGenLogin, "Start the program after you logeedin into Windows")
        Me.cbGenLogin.UseVisualStyleBackColor = True
        '
        'cbGenUpd
        '
        Me.cbGenUpd.FormattingEnabled = True
        Me.cbGenUpd.Items.AddRange(New Object() {"Manual", "Daily", "Weekly", "Monthly"})
        Me.cbGenUpd.Location = New System.Drawing.Point(201, 12)
        Me.cbGenUpd.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbGenUpd.Name = "cbGenUpd"
        Me.cbGenUpd.Size = New System.Drawing.Size(247, 28)
        Me.cbGenUpd.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.cbGenUpd, "Select how long between update checks")
        '
        'chkAutoPlay
        '
        Me.chkAutoPlay.AutoSize = True
        Me.chkAutoPlay.Location = New System.Drawing.Point(14, 82)
        Me.chkAutoPlay.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkAutoPlay.Name = "chkAutoPlay"
        Me.chkAutoPlay.Size = New System.Drawing.Size(322, 24)
        Me.chkAutoPlay.TabIndex = 19
        Me.chkAutoPlay.Text = "On startup play last selected favorite station"
        Me.ToolTip1.SetToolTip(Me.chkAutoPlay, "Play the last selected favourites station")
        Me.chkAutoPlay.UseVisualStyleBackColor = True
        '
        'chkGenUpdLst
        '
        Me.chkGenUpdLst.AutoSize = True
        Me.chkGenUpdLst.Checked = True
        Me.chkGenUpdLst.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGenUpdLst.Location = New System.Drawing.Point(14, 45)
        Me.chkGenUpdLst.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkGenUpdLst.Name = "chkGenUpdLst"
        Me.chkGenUpdLst.Size = New System.Drawing.Size(206, 24)
        Me.chkGenUpdLst.TabIndex = 18
        Me.chkGenUpdLst.Text = "Automatic stream updates"
        Me.ToolTip1.SetToolTip(Me.chkGenUpdLst, "Keep the station list up to date")
        Me.chkGenUpdLst.UseVisualStyleBackColor = True
        '
        'txtGenProxy
        '
        Me.txtGenProxy.Location = New System.Drawing.Point(134, 164)
        Me.txtGenProxy.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtGenProxy.Name = "txtGenProxy"
        Me.txtGenProxy.Size = New System.Drawing.Size(314, 27)
        Me.txtGenProxy.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.txtGenProxy, "Full proxy adress with port")
        '
        'LbBackupProvider
        '
        Me.LbBackupProvider.FormattingEnabled = True
        Me.LbBackupProvider.Location = New System.Drawing.Point(16, 11)
        Me.LbBackupProvider.Name = "LbBackupProvider"
        Me.LbBackupProvider.Size = New System.Drawing.Size(150, 104)
        Me.LbBackupProvider.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.LbBackupProvider, "Found backup providers on this account")
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(173, 11)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(104, 20)
        Me.Label11.TabIndex = 20
        Me.Label11.Text = "Backup folder:"
        Me.ToolTip1.SetToolTip(Me.Label11, "Path to where the recordings will be saved")
        '
        'BtnBackupBrowse
        '
        Me.BtnBackupBrowse.Location = New System.Drawing.Point(173, 80)
        Me.BtnBackupBrowse.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.BtnBackupBrowse.Name = "BtnBackupBrowse"
        Me.BtnBackupBrowse.Size = New System.Drawing.Size(288, 35)
        Me.BtnBackupBrowse.TabIndex = 18
        Me.BtnBackupBrowse.Text = "Browse..."
        Me.ToolTip1.SetToolTip(Me.BtnBackupBrowse, "Browse for a folder where your backups will be saved")
        Me.BtnBackupBrowse.UseVisualStyleBackColor = True
        '
        'LbBackupsFound
        '
        Me.LbBackupsFound.FormattingEnabled = True
        Me.LbBackupsFound.Location = New System.Drawing.Point(16, 129)
        Me.LbBackupsFound.MultiColumn = True
        Me.LbBackupsFound.Name = "LbBackupsFound"
        Me.LbBackupsFound.Size = New System.Drawing.Size(302, 144)
        Me.LbBackupsFound.Sorted = True
        Me.LbBackupsFound.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.LbBackupsFound, "These are all the backups that are found on the backup location")
        '
        'BtnBackupRetrieve
        '
        Me.BtnBackupRetrieve.Location = New System.Drawing.Point(325, 129)
        Me.BtnBackupRetrieve.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.BtnBackupRetrieve.Name = "BtnBackupRetrieve"
        Me.BtnBackupRetrieve.Size = New System.Drawing.Size(136, 69)
        Me.BtnBackupRetrieve.TabIndex = 22
        Me.BtnBackupRetrieve.Text = "Retrieve selected backup"
        Me.ToolTip1.SetToolTip(Me.BtnBackupRetrieve, "This wil lretrieve the selected backup and load the data in that backup")
        Me.BtnBackupRetrieve.UseVisualStyleBackColor = True
        '
        'CbMediaControls
        '
        Me.CbMediaControls.AutoSize = True
        Me.CbMediaControls.Location = New System.Drawing.Point(9, 156)
        Me.CbMediaControls.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CbMediaControls.Name = "CbMediaControls"
        Me.CbMediaControls.Size = New System.Drawing.Size(273, 24)
        Me.CbMediaControls.TabIndex = 26
        Me.CbMediaControls.Text = "Use Windows Global Media Controls"
        Me.ToolTip1.SetToolTip(Me.CbMediaControls, "Show the station in the Windows media panel, with play, stop, next and previous")
        Me.CbMediaControls.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(14, 12)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(304, 252)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = resources.GetString("Label8.Text")
        '
        'cbSoundOverride
        '
        Me.cbSoundOverride.AutoSize = True
        Me.cbSoundOverride.Location = New System.Drawing.Point(12, 53)
        Me.cbSoundOverride.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cbSoundOverride.Name = "cbSoundOverride"
        Me.cbSoundOverride.Size = New System.Drawing.Size(237, 24)
        Me.cbSoundOverride.TabIndex = 22
        Me.cbSoundOverride.Text = "Override buffer i.e. small buffer"
        Me.cbSoundOverride.UseVisualStyleBackColor = True
        '
        'BtnStreamTest
        '
        Me.BtnStreamTest.Location = New System.Drawing.Point(12, 152)
        Me.BtnStreamTest.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.BtnStreamTest.Name = "BtnStreamTest"
        Me.BtnStreamTest.Size = New System.Drawing.Size(220, 35)
        Me.BtnStreamTest.TabIndex = 23
        Me.BtnStreamTest.Text = "Test stream devices"
        Me.ToolTip1.SetToolTip(Me.BtnStreamTest, "Searches the network for UPnP / Sonos speakers and shows in detail what answers a" &
        "nd what goes wrong")
        Me.BtnStreamTest.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 83)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(57, 20)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Device:"
        '
        'lblStreamPB
        '
        Me.lblStreamPB.AutoSize = True
        Me.lblStreamPB.Location = New System.Drawing.Point(9, 9)
        Me.lblStreamPB.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStreamPB.Name = "lblStreamPB"
        Me.lblStreamPB.Size = New System.Drawing.Size(131, 20)
        Me.lblStreamPB.TabIndex = 19
        Me.lblStreamPB.Text = "Stream pre-buffer:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CbIbNotOnTop)
        Me.GroupBox1.Controls.Add(Me.BtnPopupTest)
        Me.GroupBox1.Controls.Add(Me.chkIbShadow)
        Me.GroupBox1.Controls.Add(Me.chkIbFilter)
        Me.GroupBox1.Controls.Add(Me.chkInfobar)
        Me.GroupBox1.Controls.Add(Me.pbIbExample)
        Me.GroupBox1.Controls.Add(Me.btnIbShadow)
        Me.GroupBox1.Controls.Add(Me.btnIbText)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 133)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.GroupBox1.Size = New System.Drawing.Size(435, 166)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Popup and playtime"
        '
        'BtnPopupTest
        '
        Me.BtnPopupTest.Location = New System.Drawing.Point(139, 28)
        Me.BtnPopupTest.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.BtnPopupTest.Name = "BtnPopupTest"
        Me.BtnPopupTest.Size = New System.Drawing.Size(59, 35)
        Me.BtnPopupTest.TabIndex = 17
        Me.BtnPopupTest.Text = "Test"
        Me.BtnPopupTest.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 97)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(128, 20)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Systray icon color:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 61)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(82, 20)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Songticker:"
        '
        'ColorDialog1
        '
        Me.ColorDialog1.AnyColor = True
        Me.ColorDialog1.FullOpen = True
        '
        'lblDbInfo
        '
        Me.lblDbInfo.Location = New System.Drawing.Point(174, 25)
        Me.lblDbInfo.Name = "lblDbInfo"
        Me.lblDbInfo.Size = New System.Drawing.Size(276, 272)
        Me.lblDbInfo.TabIndex = 2
        Me.lblDbInfo.Text = "Label10"
        '
        'LbProfiles
        '
        Me.LbProfiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LbProfiles.FormattingEnabled = True
        Me.LbProfiles.Location = New System.Drawing.Point(16, 115)
        Me.LbProfiles.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LbProfiles.Name = "LbProfiles"
        Me.LbProfiles.Size = New System.Drawing.Size(350, 202)
        Me.LbProfiles.TabIndex = 1
        '
        'Label9
        '
        Me.Label9.AutoEllipsis = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(16, 16)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(431, 81)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Here you can see all the profiles that are on disk."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 74)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(130, 20)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Create CUE-sheets"
        '
        'txtGenRecord
        '
        Me.txtGenRecord.Enabled = False
        Me.txtGenRecord.Location = New System.Drawing.Point(13, 38)
        Me.txtGenRecord.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtGenRecord.Name = "txtGenRecord"
        Me.txtGenRecord.Size = New System.Drawing.Size(331, 27)
        Me.txtGenRecord.TabIndex = 16
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 118)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(79, 20)
        Me.Label10.TabIndex = 25
        Me.Label10.Text = "Darkmode"
        '
        'LblLPMI
        '
        Me.LblLPMI.AutoSize = True
        Me.LblLPMI.Location = New System.Drawing.Point(6, 42)
        Me.LblLPMI.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblLPMI.Name = "LblLPMI"
        Me.LblLPMI.Size = New System.Drawing.Size(165, 20)
        Me.LblLPMI.TabIndex = 23
        Me.LblLPMI.Text = "Last played menu items"
        '
        'ListBox1
        '
        Me.ListBox1.Dock = System.Windows.Forms.DockStyle.Left
        Me.ListBox1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Items.AddRange(New Object() {"General", "Visuals", "Visuals 2", "Recording", "Soundcard", "Hotkeys", "Profiles", "Backup", "Database"})
        Me.ListBox1.Location = New System.Drawing.Point(0, 0)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(141, 1094)
        Me.ListBox1.TabIndex = 3
        '
        'PnlGeneral
        '
        Me.PnlGeneral.Controls.Add(Me.CbLanguage)
        Me.PnlGeneral.Controls.Add(Me.Label13)
        Me.PnlGeneral.Controls.Add(Me.cbGenLogin)
        Me.PnlGeneral.Controls.Add(Me.Label4)
        Me.PnlGeneral.Controls.Add(Me.cbGenUpd)
        Me.PnlGeneral.Controls.Add(Me.chkAutoPlay)
        Me.PnlGeneral.Controls.Add(Me.chkGenUpdLst)
        Me.PnlGeneral.Controls.Add(Me.Label1)
        Me.PnlGeneral.Controls.Add(Me.txtGenProxy)
        Me.PnlGeneral.Location = New System.Drawing.Point(147, 12)
        Me.PnlGeneral.Name = "PnlGeneral"
        Me.PnlGeneral.Size = New System.Drawing.Size(465, 341)
        Me.PnlGeneral.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 12)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(131, 20)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "Check for updates:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 169)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 20)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Proxy server:"
        '
        'PnlVisuals
        '
        Me.PnlVisuals.Controls.Add(Me.Label5)
        Me.PnlVisuals.Controls.Add(Me.GroupBox1)
        Me.PnlVisuals.Controls.Add(Me.Label3)
        Me.PnlVisuals.Controls.Add(Me.lblPopupSettings)
        Me.PnlVisuals.Controls.Add(Me.chkGenPopup)
        Me.PnlVisuals.Controls.Add(Me.cbGenSongTicker)
        Me.PnlVisuals.Controls.Add(Me.cbIconColor)
        Me.PnlVisuals.Location = New System.Drawing.Point(147, 439)
        Me.PnlVisuals.Name = "PnlVisuals"
        Me.PnlVisuals.Size = New System.Drawing.Size(465, 321)
        Me.PnlVisuals.TabIndex = 5
        Me.PnlVisuals.Visible = False
        '
        'PnlVisualsExt
        '
        Me.PnlVisualsExt.Controls.Add(Me.CbMediaControls)
        Me.PnlVisualsExt.Controls.Add(Me.CbDarkMode)
        Me.PnlVisualsExt.Controls.Add(Me.Label10)
        Me.PnlVisualsExt.Controls.Add(Me.tbLPMI)
        Me.PnlVisualsExt.Controls.Add(Me.cbStationStatus)
        Me.PnlVisualsExt.Controls.Add(Me.LblLPMI)
        Me.PnlVisualsExt.Location = New System.Drawing.Point(147, 766)
        Me.PnlVisualsExt.Name = "PnlVisualsExt"
        Me.PnlVisualsExt.Size = New System.Drawing.Size(465, 313)
        Me.PnlVisualsExt.TabIndex = 6
        Me.PnlVisualsExt.Visible = False
        '
        'PnlRecording
        '
        Me.PnlRecording.Controls.Add(Me.ChkRecCut)
        Me.PnlRecording.Controls.Add(Me.txtGenRecord)
        Me.PnlRecording.Controls.Add(Me.CbRecCueSheet)
        Me.PnlRecording.Controls.Add(Me.Label2)
        Me.PnlRecording.Controls.Add(Me.Label6)
        Me.PnlRecording.Controls.Add(Me.btnRecFldrRecords)
        Me.PnlRecording.Location = New System.Drawing.Point(641, 439)
        Me.PnlRecording.Name = "PnlRecording"
        Me.PnlRecording.Size = New System.Drawing.Size(465, 321)
        Me.PnlRecording.TabIndex = 7
        Me.PnlRecording.Visible = False
        '
        'PnlSoundcard
        '
        Me.PnlSoundcard.Controls.Add(Me.cbSoundOverride)
        Me.PnlSoundcard.Controls.Add(Me.Label7)
        Me.PnlSoundcard.Controls.Add(Me.tbPreBuff)
        Me.PnlSoundcard.Controls.Add(Me.cmbSoundDevice)
        Me.PnlSoundcard.Controls.Add(Me.lblStreamPB)
        Me.PnlSoundcard.Controls.Add(Me.BtnStreamTest)
        Me.PnlSoundcard.Location = New System.Drawing.Point(641, 766)
        Me.PnlSoundcard.Name = "PnlSoundcard"
        Me.PnlSoundcard.Size = New System.Drawing.Size(465, 313)
        Me.PnlSoundcard.TabIndex = 8
        Me.PnlSoundcard.Visible = False
        '
        'PnlHotkeys
        '
        Me.PnlHotkeys.Controls.Add(Me.Label8)
        Me.PnlHotkeys.Location = New System.Drawing.Point(1172, 439)
        Me.PnlHotkeys.Name = "PnlHotkeys"
        Me.PnlHotkeys.Size = New System.Drawing.Size(465, 321)
        Me.PnlHotkeys.TabIndex = 9
        Me.PnlHotkeys.Visible = False
        '
        'PnlProfiles
        '
        Me.PnlProfiles.Controls.Add(Me.Label9)
        Me.PnlProfiles.Controls.Add(Me.BtnProfileRefresh)
        Me.PnlProfiles.Controls.Add(Me.LbProfiles)
        Me.PnlProfiles.Location = New System.Drawing.Point(1172, 766)
        Me.PnlProfiles.Name = "PnlProfiles"
        Me.PnlProfiles.Size = New System.Drawing.Size(465, 321)
        Me.PnlProfiles.TabIndex = 10
        '
        'PnlDb
        '
        Me.PnlDb.Controls.Add(Me.BtnClearCache)
        Me.PnlDb.Controls.Add(Me.BtnServerStats)
        Me.PnlDb.Controls.Add(Me.btnDbClean)
        Me.PnlDb.Controls.Add(Me.lblDbInfo)
        Me.PnlDb.Controls.Add(Me.btnDbClear)
        Me.PnlDb.Location = New System.Drawing.Point(641, 12)
        Me.PnlDb.Name = "PnlDb"
        Me.PnlDb.Size = New System.Drawing.Size(465, 331)
        Me.PnlDb.TabIndex = 11
        '
        'PnlBackup
        '
        Me.PnlBackup.Controls.Add(Me.CbBackupCreate)
        Me.PnlBackup.Controls.Add(Me.BtnBackupRetrieve)
        Me.PnlBackup.Controls.Add(Me.LbBackupsFound)
        Me.PnlBackup.Controls.Add(Me.TbBackupLocation)
        Me.PnlBackup.Controls.Add(Me.Label11)
        Me.PnlBackup.Controls.Add(Me.BtnBackupBrowse)
        Me.PnlBackup.Controls.Add(Me.LbBackupProvider)
        Me.PnlBackup.Location = New System.Drawing.Point(1172, 12)
        Me.PnlBackup.Name = "PnlBackup"
        Me.PnlBackup.Size = New System.Drawing.Size(465, 331)
        Me.PnlBackup.TabIndex = 12
        '
        'CbBackupCreate
        '
        Me.CbBackupCreate.AutoSize = True
        Me.CbBackupCreate.Location = New System.Drawing.Point(16, 291)
        Me.CbBackupCreate.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CbBackupCreate.Name = "CbBackupCreate"
        Me.CbBackupCreate.Size = New System.Drawing.Size(217, 24)
        Me.CbBackupCreate.TabIndex = 25
        Me.CbBackupCreate.Text = "Store and check for backups"
        Me.CbBackupCreate.UseVisualStyleBackColor = True
        '
        'TbBackupLocation
        '
        Me.TbBackupLocation.Location = New System.Drawing.Point(173, 34)
        Me.TbBackupLocation.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TbBackupLocation.Name = "TbBackupLocation"
        Me.TbBackupLocation.Size = New System.Drawing.Size(288, 27)
        Me.TbBackupLocation.TabIndex = 19
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(9, 201)
        Me.Label13.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(77, 20)
        Me.Label13.TabIndex = 26
        Me.Label13.Text = "Language:"
        '
        'CbLanguage
        '
        Me.CbLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbLanguage.FormattingEnabled = True
        Me.CbLanguage.Location = New System.Drawing.Point(201, 198)
        Me.CbLanguage.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CbLanguage.Name = "CbLanguage"
        Me.CbLanguage.Size = New System.Drawing.Size(247, 28)
        Me.CbLanguage.TabIndex = 27
        Me.ToolTip1.SetToolTip(Me.CbLanguage, "Language of the program, the files are in the Languages folder")
        '
        'FrmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1661, 1094)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.PnlBackup)
        Me.Controls.Add(Me.PnlDb)
        Me.Controls.Add(Me.PnlProfiles)
        Me.Controls.Add(Me.PnlHotkeys)
        Me.Controls.Add(Me.PnlSoundcard)
        Me.Controls.Add(Me.PnlRecording)
        Me.Controls.Add(Me.PnlVisualsExt)
        Me.Controls.Add(Me.PnlVisuals)
        Me.Controls.Add(Me.PnlGeneral)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.Name = "FrmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuration"
        CType(Me.tbPreBuff, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbLPMI, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbIbExample, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.PnlGeneral.ResumeLayout(False)
        Me.PnlGeneral.PerformLayout()
        Me.PnlVisuals.ResumeLayout(False)
        Me.PnlVisuals.PerformLayout()
        Me.PnlVisualsExt.ResumeLayout(False)
        Me.PnlVisualsExt.PerformLayout()
        Me.PnlRecording.ResumeLayout(False)
        Me.PnlRecording.PerformLayout()
        Me.PnlSoundcard.ResumeLayout(False)
        Me.PnlSoundcard.PerformLayout()
        Me.PnlHotkeys.ResumeLayout(False)
        Me.PnlHotkeys.PerformLayout()
        Me.PnlProfiles.ResumeLayout(False)
        Me.PnlDb.ResumeLayout(False)
        Me.PnlBackup.ResumeLayout(False)
        Me.PnlBackup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnSave As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnCancel As Button
    Friend WithEvents fbd1 As FolderBrowserDialog
    Friend WithEvents ColorDialog1 As ColorDialog
    Friend WithEvents BtnClearCache As Button
    Friend WithEvents BtnServerStats As Button
    Friend WithEvents lblDbInfo As Label
    Friend WithEvents btnDbClear As Button
    Friend WithEvents btnDbClean As Button
    Friend WithEvents BtnProfileRefresh As Button
    Friend WithEvents LbProfiles As ListBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents cbSoundOverride As CheckBox
    Friend WithEvents Label7 As Label
    Friend WithEvents cmbSoundDevice As ComboBox
    Friend WithEvents lblStreamPB As Label
    Friend WithEvents tbPreBuff As TrackBar
    Friend WithEvents ChkRecCut As CheckBox
    Friend WithEvents CbRecCueSheet As ComboBox
    Friend WithEvents Label6 As Label
    Friend WithEvents btnRecFldrRecords As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents txtGenRecord As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents CbDarkMode As ComboBox
    Friend WithEvents LblLPMI As Label
    Friend WithEvents tbLPMI As TrackBar
    Friend WithEvents cbStationStatus As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents CbIbNotOnTop As CheckBox
    Friend WithEvents BtnPopupTest As Button
    Friend WithEvents chkIbShadow As CheckBox
    Friend WithEvents chkIbFilter As CheckBox
    Friend WithEvents chkInfobar As CheckBox
    Friend WithEvents pbIbExample As PictureBox
    Friend WithEvents btnIbShadow As Button
    Friend WithEvents btnIbText As Button
    Friend WithEvents lblPopupSettings As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents cbIconColor As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cbGenSongTicker As ComboBox
    Friend WithEvents chkGenPopup As CheckBox
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents PnlGeneral As Panel
    Friend WithEvents cbGenLogin As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents cbGenUpd As ComboBox
    Friend WithEvents chkAutoPlay As CheckBox
    Friend WithEvents chkGenUpdLst As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtGenProxy As TextBox
    Friend WithEvents PnlVisuals As Panel
    Friend WithEvents PnlVisualsExt As Panel
    Friend WithEvents PnlRecording As Panel
    Friend WithEvents PnlSoundcard As Panel
    Friend WithEvents PnlHotkeys As Panel
    Friend WithEvents PnlProfiles As Panel
    Friend WithEvents PnlDb As Panel
    Friend WithEvents PnlBackup As Panel
    Friend WithEvents BtnBackupRetrieve As Button
    Friend WithEvents LbBackupsFound As ListBox
    Friend WithEvents TbBackupLocation As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents BtnBackupBrowse As Button
    Friend WithEvents LbBackupProvider As ListBox
    Friend WithEvents CbBackupCreate As CheckBox
    Friend WithEvents CbMediaControls As CheckBox
    Friend WithEvents CbLanguage As ComboBox
    Friend WithEvents Label13 As Label
    Friend WithEvents BtnStreamTest As Button
End Class
