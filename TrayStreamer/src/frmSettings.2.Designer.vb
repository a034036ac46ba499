<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSettings))
        Me.btnSave = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkGenUpdLst = New System.Windows.Forms.CheckBox()
        Me.tbGen = New System.Windows.Forms.TabPage()
        Me.cbGenLogin = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbGenUpd = New System.Windows.Forms.ComboBox()
        Me.chkAutoPlay = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtGenProxy = New System.Windows.Forms.TextBox()
        Me.tbVis = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnPopupTest = New System.Windows.Forms.Button()
        Me.chkIbShadow = New System.Windows.Forms.CheckBox()
        Me.chkIbFilter = New System.Windows.Forms.CheckBox()
        Me.chkInfobar = New System.Windows.Forms.CheckBox()
        Me.pbIbExample = New System.Windows.Forms.PictureBox()
        Me.btnIbShadow = New System.Windows.Forms.Button()
        Me.btnIbText = New System.Windows.Forms.Button()
        Me.lblPopupSettings = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cbIconColor = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbGenSongTicker = New System.Windows.Forms.ComboBox()
        Me.chkGenPopup = New System.Windows.Forms.CheckBox()
        Me.tbHot = New System.Windows.Forms.TabPage()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbSound = New System.Windows.Forms.TabPage()
        Me.cbSoundOverride = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbSoundDevice = New System.Windows.Forms.ComboBox()
        Me.lblStreamPB = New System.Windows.Forms.Label()
        Me.tbPreBuff = New System.Windows.Forms.TrackBar()
        Me.btnDbClean = New System.Windows.Forms.Button()
        Me.btnDbClear = New System.Windows.Forms.Button()
        Me.BtnServerStats = New System.Windows.Forms.Button()
        Me.cbStationStatus = New System.Windows.Forms.CheckBox()
        Me.tbLPMI = New System.Windows.Forms.TrackBar()
        Me.btnRecFldrRecords = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CbRecCueSheet = New System.Windows.Forms.ComboBox()
        Me.ChkRecCut = New System.Windows.Forms.CheckBox()
        Me.BtnProfileRefresh = New System.Windows.Forms.Button()
        Me.CbDarkMode = New System.Windows.Forms.ComboBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tbVis2 = New System.Windows.Forms.TabPage()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.LblLPMI = New System.Windows.Forms.Label()
        Me.tbRecord = New System.Windows.Forms.TabPage()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtGenRecord = New System.Windows.Forms.TextBox()
        Me.tbProfiles = New System.Windows.Forms.TabPage()
        Me.LbProfiles = New System.Windows.Forms.ListBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tbDb = New System.Windows.Forms.TabPage()
        Me.lblDbInfo = New System.Windows.Forms.Label()
        Me.fbd1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.CbIbNotOnTop = New System.Windows.Forms.CheckBox()
        Me.tbGen.SuspendLayout()
        Me.tbVis.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.pbIbExample, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbHot.SuspendLayout()
        Me.tbSound.SuspendLayout()
        CType(Me.tbPreBuff, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbLPMI, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.tbVis2.SuspendLayout()
        Me.tbRecord.SuspendLayout()
        Me.tbProfiles.SuspendLayout()
        Me.tbDb.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Enabled = False
        Me.btnSave.Location = New System.Drawing.Point(256, 289)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(91, 28)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        Me.ToolTip1.SetToolTip(Me.btnSave, "Save the changes you made")
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(355, 289)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(115, 28)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "&Cancel"
        Me.ToolTip1.SetToolTip(Me.btnCancel, "Closes the Configuration screen")
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkGenUpdLst
        '
        Me.chkGenUpdLst.AutoSize = True
        Me.chkGenUpdLst.Checked = True
        Me.chkGenUpdLst.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGenUpdLst.Location = New System.Drawing.Point(8, 34)
        Me.chkGenUpdLst.Margin = New System.Windows.Forms.Padding(4)
        Me.chkGenUpdLst.Name = "chkGenUpdLst"
        Me.chkGenUpdLst.Size = New System.Drawing.Size(184, 20)
        Me.chkGenUpdLst.TabIndex = 2
        Me.chkGenUpdLst.Text = "Automatic stream updates"
        Me.ToolTip1.SetToolTip(Me.chkGenUpdLst, "Keep the station list up to date")
        Me.chkGenUpdLst.UseVisualStyleBackColor = True
        '
        'tbGen
        '
        Me.tbGen.BackColor = System.Drawing.SystemColors.Control
        Me.tbGen.Controls.Add(Me.cbGenLogin)
        Me.tbGen.Controls.Add(Me.Label4)
        Me.tbGen.Controls.Add(Me.cbGenUpd)
        Me.tbGen.Controls.Add(Me.chkAutoPlay)
        Me.tbGen.Controls.Add(Me.chkGenUpdLst)
        Me.tbGen.Controls.Add(Me.Label1)
        Me.tbGen.Controls.Add(Me.txtGenProxy)
        Me.tbGen.Location = New System.Drawing.Point(4, 25)
        Me.tbGen.Margin = New System.Windows.Forms.Padding(4)
        Me.tbGen.Name = "tbGen"
        Me.tbGen.Padding = New System.Windows.Forms.Padding(4)
        Me.tbGen.Size = New System.Drawing.Size(450, 239)
        Me.tbGen.TabIndex = 0
        Me.tbGen.Text = "General"
        Me.ToolTip1.SetToolTip(Me.tbGen, "General settings")
        '
        'cbGenLogin
        '
        Me.cbGenLogin.AutoSize = True
        Me.cbGenLogin.Checked = True
        Me.cbGenLogin.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbGenLogin.Location = New System.Drawing.Point(8, 91)
        Me.cbGenLogin.Margin = New System.Windows.Forms.Padding(4)
        Me.cbGenLogin.Name = "cbGenLogin"
        Me.cbGenLogin.Size = New System.Drawing.Size(214, 20)
        Me.cbGenLogin.TabIndex = 17
        Me.cbGenLogin.Text = "Startup after login into Windows"
        Me.ToolTip1.SetToolTip(Me.cbGenLogin, "Start the program after you logeedin into Windows")
        Me.cbGenLogin.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 7)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(118, 16)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Check for updates:"
        '
        'cbGenUpd
        '
        Me.cbGenUpd.FormattingEnabled = True
        Me.cbGenUpd.Items.AddRange(New Object() {"Manual", "Daily", "Weekly", "Monthly"})
        Me.cbGenUpd.Location = New System.Drawing.Point(195, 7)
        Me.cbGenUpd.Margin = New System.Windows.Forms.Padding(4)
        Me.cbGenUpd.Name = "cbGenUpd"
        Me.cbGenUpd.Size = New System.Drawing.Size(247, 24)
        Me.cbGenUpd.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.cbGenUpd, "Select how long between update checks")
        '
        'chkAutoPlay
        '
        Me.chkAutoPlay.AutoSize = True
        Me.chkAutoPlay.Location = New System.Drawing.Point(8, 63)
        Me.chkAutoPlay.Margin = New System.Windows.Forms.Padding(4)
        Me.chkAutoPlay.Name = "chkAutoPlay"
        Me.chkAutoPlay.Size = New System.Drawing.Size(286, 20)
        Me.chkAutoPlay.TabIndex = 3
        Me.chkAutoPlay.Text = "On startup play last selected favorite station"
        Me.ToolTip1.SetToolTip(Me.chkAutoPlay, "Play the last selected favourites station")
        Me.chkAutoPlay.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 133)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Proxy server:"
        '
        'txtGenProxy
        '
        Me.txtGenProxy.Location = New System.Drawing.Point(128, 129)
        Me.txtGenProxy.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGenProxy.Name = "txtGenProxy"
        Me.txtGenProxy.Size = New System.Drawing.Size(314, 22)
        Me.txtGenProxy.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.txtGenProxy, "Full proxy adress with port")
        '
        'tbVis
        '
        Me.tbVis.BackColor = System.Drawing.SystemColors.Control
        Me.tbVis.Controls.Add(Me.GroupBox1)
        Me.tbVis.Controls.Add(Me.lblPopupSettings)
        Me.tbVis.Controls.Add(Me.Label5)
        Me.tbVis.Controls.Add(Me.cbIconColor)
        Me.tbVis.Controls.Add(Me.Label3)
        Me.tbVis.Controls.Add(Me.cbGenSongTicker)
        Me.tbVis.Controls.Add(Me.chkGenPopup)
        Me.tbVis.Location = New System.Drawing.Point(4, 25)
        Me.tbVis.Margin = New System.Windows.Forms.Padding(4)
        Me.tbVis.Name = "tbVis"
        Me.tbVis.Padding = New System.Windows.Forms.Padding(4)
        Me.tbVis.Size = New System.Drawing.Size(450, 239)
        Me.tbVis.TabIndex = 1
        Me.tbVis.Text = "Visuals"
        Me.ToolTip1.SetToolTip(Me.tbVis, "Settings of the deskbar")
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
        Me.GroupBox1.Location = New System.Drawing.Point(8, 99)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(435, 133)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Popup and playtime"
        '
        'BtnPopupTest
        '
        Me.BtnPopupTest.Location = New System.Drawing.Point(139, 22)
        Me.BtnPopupTest.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnPopupTest.Name = "BtnPopupTest"
        Me.BtnPopupTest.Size = New System.Drawing.Size(59, 28)
        Me.BtnPopupTest.TabIndex = 17
        Me.BtnPopupTest.Text = "Test"
        Me.BtnPopupTest.UseVisualStyleBackColor = True
        '
        'chkIbShadow
        '
        Me.chkIbShadow.AutoSize = True
        Me.chkIbShadow.Checked = True
        Me.chkIbShadow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIbShadow.Location = New System.Drawing.Point(7, 51)
        Me.chkIbShadow.Margin = New System.Windows.Forms.Padding(4)
        Me.chkIbShadow.Name = "chkIbShadow"
        Me.chkIbShadow.Size = New System.Drawing.Size(78, 20)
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
        Me.chkIbFilter.Location = New System.Drawing.Point(7, 80)
        Me.chkIbFilter.Margin = New System.Windows.Forms.Padding(4)
        Me.chkIbFilter.Name = "chkIbFilter"
        Me.chkIbFilter.Size = New System.Drawing.Size(85, 20)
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
        Me.chkInfobar.Location = New System.Drawing.Point(7, 22)
        Me.chkInfobar.Margin = New System.Windows.Forms.Padding(4)
        Me.chkInfobar.Name = "chkInfobar"
        Me.chkInfobar.Size = New System.Drawing.Size(72, 20)
        Me.chkInfobar.TabIndex = 11
        Me.chkInfobar.Text = "Enable"
        Me.ToolTip1.SetToolTip(Me.chkInfobar, "Show the track title on the taskbar")
        Me.chkInfobar.UseVisualStyleBackColor = True
        '
        'pbIbExample
        '
        Me.pbIbExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbIbExample.Location = New System.Drawing.Point(139, 71)
        Me.pbIbExample.Margin = New System.Windows.Forms.Padding(4)
        Me.pbIbExample.Name = "pbIbExample"
        Me.pbIbExample.Size = New System.Drawing.Size(275, 30)
        Me.pbIbExample.TabIndex = 13
        Me.pbIbExample.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbIbExample, "Preview of the colors")
        '
        'btnIbShadow
        '
        Me.btnIbShadow.Location = New System.Drawing.Point(314, 22)
        Me.btnIbShadow.Margin = New System.Windows.Forms.Padding(4)
        Me.btnIbShadow.Name = "btnIbShadow"
        Me.btnIbShadow.Size = New System.Drawing.Size(100, 28)
        Me.btnIbShadow.TabIndex = 16
        Me.btnIbShadow.Text = "Shadow color"
        Me.ToolTip1.SetToolTip(Me.btnIbShadow, "Set your shadow color")
        Me.btnIbShadow.UseVisualStyleBackColor = True
        '
        'btnIbText
        '
        Me.btnIbText.Location = New System.Drawing.Point(206, 22)
        Me.btnIbText.Margin = New System.Windows.Forms.Padding(4)
        Me.btnIbText.Name = "btnIbText"
        Me.btnIbText.Size = New System.Drawing.Size(100, 28)
        Me.btnIbText.TabIndex = 15
        Me.btnIbText.Text = "Text color"
        Me.ToolTip1.SetToolTip(Me.btnIbText, "Set your text color")
        Me.btnIbText.UseVisualStyleBackColor = True
        '
        'lblPopupSettings
        '
        Me.lblPopupSettings.AutoSize = True
        Me.lblPopupSettings.Location = New System.Drawing.Point(129, 8)
        Me.lblPopupSettings.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPopupSettings.Name = "lblPopupSettings"
        Me.lblPopupSettings.Size = New System.Drawing.Size(14, 16)
        Me.lblPopupSettings.TabIndex = 1
        Me.lblPopupSettings.Text = "?"
        Me.ToolTip1.SetToolTip(Me.lblPopupSettings, "No notification on windows 10, goto Notification settings and enable it")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(5, 75)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(116, 16)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Systray icon color:"
        '
        'cbIconColor
        '
        Me.cbIconColor.FormattingEnabled = True
        Me.cbIconColor.Items.AddRange(New Object() {"Blue (default)", "Orange"})
        Me.cbIconColor.Location = New System.Drawing.Point(149, 68)
        Me.cbIconColor.Margin = New System.Windows.Forms.Padding(4)
        Me.cbIconColor.Name = "cbIconColor"
        Me.cbIconColor.Size = New System.Drawing.Size(293, 24)
        Me.cbIconColor.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.cbIconColor, "Select a other color for the systray icon")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 42)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 16)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Songticker:"
        '
        'cbGenSongTicker
        '
        Me.cbGenSongTicker.FormattingEnabled = True
        Me.cbGenSongTicker.Items.AddRange(New Object() {"No scrolling text", "Scroll to left", "Bounce left/right", "Scroll to right"})
        Me.cbGenSongTicker.Location = New System.Drawing.Point(149, 39)
        Me.cbGenSongTicker.Margin = New System.Windows.Forms.Padding(4)
        Me.cbGenSongTicker.Name = "cbGenSongTicker"
        Me.cbGenSongTicker.Size = New System.Drawing.Size(294, 24)
        Me.cbGenSongTicker.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.cbGenSongTicker, "Direction of the song ticker on the main window")
        '
        'chkGenPopup
        '
        Me.chkGenPopup.AutoSize = True
        Me.chkGenPopup.Checked = True
        Me.chkGenPopup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGenPopup.Location = New System.Drawing.Point(8, 7)
        Me.chkGenPopup.Margin = New System.Windows.Forms.Padding(4)
        Me.chkGenPopup.Name = "chkGenPopup"
        Me.chkGenPopup.Size = New System.Drawing.Size(95, 20)
        Me.chkGenPopup.TabIndex = 0
        Me.chkGenPopup.Text = "Notification"
        Me.ToolTip1.SetToolTip(Me.chkGenPopup, "Show a popup balloon/notification if the track title changes")
        Me.chkGenPopup.UseVisualStyleBackColor = True
        '
        'tbHot
        '
        Me.tbHot.BackColor = System.Drawing.SystemColors.Control
        Me.tbHot.Controls.Add(Me.Label8)
        Me.tbHot.Location = New System.Drawing.Point(4, 25)
        Me.tbHot.Margin = New System.Windows.Forms.Padding(4)
        Me.tbHot.Name = "tbHot"
        Me.tbHot.Padding = New System.Windows.Forms.Padding(4)
        Me.tbHot.Size = New System.Drawing.Size(450, 239)
        Me.tbHot.TabIndex = 2
        Me.tbHot.Text = "Hotkeys"
        Me.ToolTip1.SetToolTip(Me.tbHot, "Hotkeys")
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(7, 4)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(265, 224)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = resources.GetString("Label8.Text")
        '
        'tbSound
        '
        Me.tbSound.BackColor = System.Drawing.SystemColors.Control
        Me.tbSound.Controls.Add(Me.cbSoundOverride)
        Me.tbSound.Controls.Add(Me.Label7)
        Me.tbSound.Controls.Add(Me.cmbSoundDevice)
        Me.tbSound.Controls.Add(Me.lblStreamPB)
        Me.tbSound.Controls.Add(Me.tbPreBuff)
        Me.tbSound.Location = New System.Drawing.Point(4, 25)
        Me.tbSound.Margin = New System.Windows.Forms.Padding(4)
        Me.tbSound.Name = "tbSound"
        Me.tbSound.Size = New System.Drawing.Size(450, 239)
        Me.tbSound.TabIndex = 3
        Me.tbSound.Text = "Soundcard"
        Me.ToolTip1.SetToolTip(Me.tbSound, "Soundcard settings")
        '
        'cbSoundOverride
        '
        Me.cbSoundOverride.AutoSize = True
        Me.cbSoundOverride.Location = New System.Drawing.Point(7, 39)
        Me.cbSoundOverride.Name = "cbSoundOverride"
        Me.cbSoundOverride.Size = New System.Drawing.Size(208, 20)
        Me.cbSoundOverride.TabIndex = 22
        Me.cbSoundOverride.Text = "Override buffer i.e. small buffer"
        Me.cbSoundOverride.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(4, 63)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(53, 16)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Device:"
        '
        'cmbSoundDevice
        '
        Me.cmbSoundDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSoundDevice.FormattingEnabled = True
        Me.cmbSoundDevice.Location = New System.Drawing.Point(7, 82)
        Me.cmbSoundDevice.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.cmbSoundDevice.Name = "cmbSoundDevice"
        Me.cmbSoundDevice.Size = New System.Drawing.Size(439, 24)
        Me.cmbSoundDevice.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.cmbSoundDevice, "Select your audio device, default is what is setted in Windows")
        '
        'lblStreamPB
        '
        Me.lblStreamPB.AutoSize = True
        Me.lblStreamPB.Location = New System.Drawing.Point(4, 4)
        Me.lblStreamPB.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStreamPB.Name = "lblStreamPB"
        Me.lblStreamPB.Size = New System.Drawing.Size(113, 16)
        Me.lblStreamPB.TabIndex = 19
        Me.lblStreamPB.Text = "Stream pre-buffer:"
        '
        'tbPreBuff
        '
        Me.tbPreBuff.BackColor = System.Drawing.SystemColors.Control
        Me.tbPreBuff.Location = New System.Drawing.Point(164, 4)
        Me.tbPreBuff.Margin = New System.Windows.Forms.Padding(4)
        Me.tbPreBuff.Minimum = 5
        Me.tbPreBuff.Name = "tbPreBuff"
        Me.tbPreBuff.Size = New System.Drawing.Size(282, 56)
        Me.tbPreBuff.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.tbPreBuff, "Stream pre buffer 5 till 10s, default is 5s")
        Me.tbPreBuff.Value = 5
        '
        'btnDbClean
        '
        Me.btnDbClean.Location = New System.Drawing.Point(6, 6)
        Me.btnDbClean.Name = "btnDbClean"
        Me.btnDbClean.Size = New System.Drawing.Size(156, 40)
        Me.btnDbClean.TabIndex = 0
        Me.btnDbClean.Text = "Clean up database"
        Me.ToolTip1.SetToolTip(Me.btnDbClean, "Cleans the favorites and last played tables")
        Me.btnDbClean.UseVisualStyleBackColor = True
        '
        'btnDbClear
        '
        Me.btnDbClear.Location = New System.Drawing.Point(6, 52)
        Me.btnDbClear.Name = "btnDbClear"
        Me.btnDbClear.Size = New System.Drawing.Size(156, 40)
        Me.btnDbClear.TabIndex = 1
        Me.btnDbClear.Text = "Clear database"
        Me.ToolTip1.SetToolTip(Me.btnDbClear, "Clears the db")
        Me.btnDbClear.UseVisualStyleBackColor = True
        '
        'BtnServerStats
        '
        Me.BtnServerStats.Location = New System.Drawing.Point(6, 98)
        Me.BtnServerStats.Name = "BtnServerStats"
        Me.BtnServerStats.Size = New System.Drawing.Size(156, 40)
        Me.BtnServerStats.TabIndex = 3
        Me.BtnServerStats.Text = "Server information"
        Me.ToolTip1.SetToolTip(Me.BtnServerStats, "Updates the statistics with server data")
        Me.BtnServerStats.UseVisualStyleBackColor = True
        '
        'cbStationStatus
        '
        Me.cbStationStatus.AutoSize = True
        Me.cbStationStatus.Checked = True
        Me.cbStationStatus.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbStationStatus.Location = New System.Drawing.Point(7, 7)
        Me.cbStationStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.cbStationStatus.Name = "cbStationStatus"
        Me.cbStationStatus.Size = New System.Drawing.Size(287, 20)
        Me.cbStationStatus.TabIndex = 1
        Me.cbStationStatus.Text = "If checked, offline stations will be grayed out"
        Me.ToolTip1.SetToolTip(Me.cbStationStatus, "Show a popup balloon/notification if the track title changes")
        Me.cbStationStatus.UseVisualStyleBackColor = True
        '
        'tbLPMI
        '
        Me.tbLPMI.BackColor = System.Drawing.SystemColors.Control
        Me.tbLPMI.LargeChange = 10
        Me.tbLPMI.Location = New System.Drawing.Point(10, 53)
        Me.tbLPMI.Margin = New System.Windows.Forms.Padding(4)
        Me.tbLPMI.Maximum = 100
        Me.tbLPMI.Minimum = 10
        Me.tbLPMI.Name = "tbLPMI"
        Me.tbLPMI.Size = New System.Drawing.Size(433, 56)
        Me.tbLPMI.SmallChange = 5
        Me.tbLPMI.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.tbLPMI, "Show x amount of last played station items, min 10 max 100. (Default 50)")
        Me.tbLPMI.Value = 10
        '
        'btnRecFldrRecords
        '
        Me.btnRecFldrRecords.Location = New System.Drawing.Point(347, 27)
        Me.btnRecFldrRecords.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRecFldrRecords.Name = "btnRecFldrRecords"
        Me.btnRecFldrRecords.Size = New System.Drawing.Size(99, 28)
        Me.btnRecFldrRecords.TabIndex = 15
        Me.btnRecFldrRecords.Text = "Browse..."
        Me.ToolTip1.SetToolTip(Me.btnRecFldrRecords, "Browse for a folder where your records will be saved")
        Me.btnRecFldrRecords.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 10)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(99, 16)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Records folder:"
        Me.ToolTip1.SetToolTip(Me.Label2, "Path to where the recordings will be saved")
        '
        'CbRecCueSheet
        '
        Me.CbRecCueSheet.FormattingEnabled = True
        Me.CbRecCueSheet.Items.AddRange(New Object() {"Ask", "Yes", "No"})
        Me.CbRecCueSheet.Location = New System.Drawing.Point(159, 56)
        Me.CbRecCueSheet.Margin = New System.Windows.Forms.Padding(4)
        Me.CbRecCueSheet.Name = "CbRecCueSheet"
        Me.CbRecCueSheet.Size = New System.Drawing.Size(108, 24)
        Me.CbRecCueSheet.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.CbRecCueSheet, "Select if the cue sheet will always be made or ask before every recording or just" &
        " NO!")
        '
        'ChkRecCut
        '
        Me.ChkRecCut.AutoSize = True
        Me.ChkRecCut.Location = New System.Drawing.Point(10, 87)
        Me.ChkRecCut.Name = "ChkRecCut"
        Me.ChkRecCut.Size = New System.Drawing.Size(181, 20)
        Me.ChkRecCut.TabIndex = 20
        Me.ChkRecCut.Text = "Cut recording every hour?"
        Me.ToolTip1.SetToolTip(Me.ChkRecCut, "To keep the total filesize low, the program can cut the file every hour")
        Me.ChkRecCut.UseVisualStyleBackColor = True
        '
        'BtnProfileRefresh
        '
        Me.BtnProfileRefresh.Location = New System.Drawing.Point(369, 210)
        Me.BtnProfileRefresh.Name = "BtnProfileRefresh"
        Me.BtnProfileRefresh.Size = New System.Drawing.Size(75, 23)
        Me.BtnProfileRefresh.TabIndex = 3
        Me.BtnProfileRefresh.Text = "Refresh profiles"
        Me.ToolTip1.SetToolTip(Me.BtnProfileRefresh, "This will refresh the list")
        Me.BtnProfileRefresh.UseVisualStyleBackColor = True
        '
        'CbDarkMode
        '
        Me.CbDarkMode.FormattingEnabled = True
        Me.CbDarkMode.Items.AddRange(New Object() {"No", "Yes", "Auto"})
        Me.CbDarkMode.Location = New System.Drawing.Point(194, 93)
        Me.CbDarkMode.Margin = New System.Windows.Forms.Padding(4)
        Me.CbDarkMode.Name = "CbDarkMode"
        Me.CbDarkMode.Size = New System.Drawing.Size(247, 24)
        Me.CbDarkMode.TabIndex = 24
        Me.ToolTip1.SetToolTip(Me.CbDarkMode, "Select how long between update checks")
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tbGen)
        Me.TabControl1.Controls.Add(Me.tbVis)
        Me.TabControl1.Controls.Add(Me.tbVis2)
        Me.TabControl1.Controls.Add(Me.tbRecord)
        Me.TabControl1.Controls.Add(Me.tbSound)
        Me.TabControl1.Controls.Add(Me.tbHot)
        Me.TabControl1.Controls.Add(Me.tbProfiles)
        Me.TabControl1.Controls.Add(Me.tbDb)
        Me.TabControl1.Location = New System.Drawing.Point(16, 13)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(458, 268)
        Me.TabControl1.TabIndex = 2
        '
        'tbVis2
        '
        Me.tbVis2.BackColor = System.Drawing.SystemColors.Control
        Me.tbVis2.Controls.Add(Me.Label10)
        Me.tbVis2.Controls.Add(Me.CbDarkMode)
        Me.tbVis2.Controls.Add(Me.LblLPMI)
        Me.tbVis2.Controls.Add(Me.tbLPMI)
        Me.tbVis2.Controls.Add(Me.cbStationStatus)
        Me.tbVis2.Location = New System.Drawing.Point(4, 25)
        Me.tbVis2.Name = "tbVis2"
        Me.tbVis2.Padding = New System.Windows.Forms.Padding(3)
        Me.tbVis2.Size = New System.Drawing.Size(450, 239)
        Me.tbVis2.TabIndex = 5
        Me.tbVis2.Text = "Visuals 2"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(7, 93)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(71, 16)
        Me.Label10.TabIndex = 25
        Me.Label10.Text = "Darkmode"
        '
        'LblLPMI
        '
        Me.LblLPMI.AutoSize = True
        Me.LblLPMI.Location = New System.Drawing.Point(7, 32)
        Me.LblLPMI.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblLPMI.Name = "LblLPMI"
        Me.LblLPMI.Size = New System.Drawing.Size(148, 16)
        Me.LblLPMI.TabIndex = 23
        Me.LblLPMI.Text = "Last played menu items"
        '
        'tbRecord
        '
        Me.tbRecord.BackColor = System.Drawing.SystemColors.Control
        Me.tbRecord.Controls.Add(Me.ChkRecCut)
        Me.tbRecord.Controls.Add(Me.CbRecCueSheet)
        Me.tbRecord.Controls.Add(Me.Label6)
        Me.tbRecord.Controls.Add(Me.btnRecFldrRecords)
        Me.tbRecord.Controls.Add(Me.Label2)
        Me.tbRecord.Controls.Add(Me.txtGenRecord)
        Me.tbRecord.Location = New System.Drawing.Point(4, 25)
        Me.tbRecord.Name = "tbRecord"
        Me.tbRecord.Padding = New System.Windows.Forms.Padding(3)
        Me.tbRecord.Size = New System.Drawing.Size(450, 239)
        Me.tbRecord.TabIndex = 6
        Me.tbRecord.Text = "Recording"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 59)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(122, 16)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Create CUE-sheets"
        '
        'txtGenRecord
        '
        Me.txtGenRecord.Enabled = False
        Me.txtGenRecord.Location = New System.Drawing.Point(8, 30)
        Me.txtGenRecord.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGenRecord.Name = "txtGenRecord"
        Me.txtGenRecord.Size = New System.Drawing.Size(331, 22)
        Me.txtGenRecord.TabIndex = 16
        '
        'tbProfiles
        '
        Me.tbProfiles.BackColor = System.Drawing.SystemColors.Control
        Me.tbProfiles.Controls.Add(Me.BtnProfileRefresh)
        Me.tbProfiles.Controls.Add(Me.LbProfiles)
        Me.tbProfiles.Controls.Add(Me.Label9)
        Me.tbProfiles.Location = New System.Drawing.Point(4, 25)
        Me.tbProfiles.Name = "tbProfiles"
        Me.tbProfiles.Padding = New System.Windows.Forms.Padding(3)
        Me.tbProfiles.Size = New System.Drawing.Size(450, 239)
        Me.tbProfiles.TabIndex = 7
        Me.tbProfiles.Text = "Profiles"
        '
        'LbProfiles
        '
        Me.LbProfiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LbProfiles.FormattingEnabled = True
        Me.LbProfiles.ItemHeight = 18
        Me.LbProfiles.Location = New System.Drawing.Point(13, 71)
        Me.LbProfiles.Name = "LbProfiles"
        Me.LbProfiles.Size = New System.Drawing.Size(350, 148)
        Me.LbProfiles.TabIndex = 1
        '
        'Label9
        '
        Me.Label9.AutoEllipsis = True
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(3, 3)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(444, 65)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Here you can see all the profiles that has been made."
        '
        'tbDb
        '
        Me.tbDb.BackColor = System.Drawing.SystemColors.Control
        Me.tbDb.Controls.Add(Me.BtnServerStats)
        Me.tbDb.Controls.Add(Me.lblDbInfo)
        Me.tbDb.Controls.Add(Me.btnDbClear)
        Me.tbDb.Controls.Add(Me.btnDbClean)
        Me.tbDb.Location = New System.Drawing.Point(4, 25)
        Me.tbDb.Name = "tbDb"
        Me.tbDb.Padding = New System.Windows.Forms.Padding(3)
        Me.tbDb.Size = New System.Drawing.Size(450, 239)
        Me.tbDb.TabIndex = 4
        Me.tbDb.Text = "Database"
        '
        'lblDbInfo
        '
        Me.lblDbInfo.Location = New System.Drawing.Point(168, 18)
        Me.lblDbInfo.Name = "lblDbInfo"
        Me.lblDbInfo.Size = New System.Drawing.Size(276, 218)
        Me.lblDbInfo.TabIndex = 2
        Me.lblDbInfo.Text = "Label10"
        '
        'ColorDialog1
        '
        Me.ColorDialog1.AnyColor = True
        Me.ColorDialog1.FullOpen = True
        '
        'CbIbNotOnTop
        '
        Me.CbIbNotOnTop.AutoSize = True
        Me.CbIbNotOnTop.Location = New System.Drawing.Point(7, 106)
        Me.CbIbNotOnTop.Margin = New System.Windows.Forms.Padding(4)
        Me.CbIbNotOnTop.Name = "CbIbNotOnTop"
        Me.CbIbNotOnTop.Size = New System.Drawing.Size(142, 20)
        Me.CbIbNotOnTop.TabIndex = 18
        Me.CbIbNotOnTop.Text = "Not always on top?"
        Me.ToolTip1.SetToolTip(Me.CbIbNotOnTop, "Doesn't let the popup set the OnTop function")
        Me.CbIbNotOnTop.UseVisualStyleBackColor = True
        '
        'FrmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(487, 325)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "FrmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuration"
        Me.tbGen.ResumeLayout(False)
        Me.tbGen.PerformLayout()
        Me.tbVis.ResumeLayout(False)
        Me.tbVis.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.pbIbExample, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbHot.ResumeLayout(False)
        Me.tbHot.PerformLayout()
        Me.tbSound.ResumeLayout(False)
        Me.tbSound.PerformLayout()
        CType(Me.tbPreBuff, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbLPMI, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.tbVis2.ResumeLayout(False)
        Me.tbVis2.PerformLayout()
        Me.tbRecord.ResumeLayout(False)
        Me.tbRecord.PerformLayout()
        Me.tbProfiles.ResumeLayout(False)
        Me.tbDb.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tbGen As TabPage
    Friend WithEvents tbVis As TabPage
    Friend WithEvents tbHot As TabPage
    Friend WithEvents tbSound As TabPage
    Friend WithEvents tbDb As TabPage
    Friend WithEvents tbVis2 As TabPage
    Friend WithEvents tbRecord As TabPage
    Friend WithEvents tbProfiles As TabPage
End Class
