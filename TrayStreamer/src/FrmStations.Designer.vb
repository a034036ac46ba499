<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmStations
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmStations))
        tvStations = New TreeView()
        cmsStation = New ContextMenuStrip(components)
        cmsGroupRem = New ToolStripMenuItem()
        cmsPlayStation = New ToolStripMenuItem()
        CmsRemoveStation = New ToolStripMenuItem()
        ToolStripMenuItem2 = New ToolStripSeparator()
        cmsDeathStation = New ToolStripMenuItem()
        cmsEditStation = New ToolStripMenuItem()
        CmsRestartStation = New ToolStripMenuItem()
        ToolStripMenuItem3 = New ToolStripSeparator()
        cmsFavoAdd = New ToolStripMenuItem()
        cmsFavoRem = New ToolStripMenuItem()
        ImageList128 = New ImageList(components)
        MenuStrip1 = New MenuStrip()
        StationsToolStripMenuItem = New ToolStripMenuItem()
        mnuEditFind = New ToolStripMenuItem()
        MnuStationsFindAdv = New ToolStripMenuItem()
        mnuStationAdd = New ToolStripMenuItem()
        mnuStationsARlists = New ToolStripMenuItem()
        mnuStationsReload = New ToolStripMenuItem()
        mnuStationsUpdate = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        mnuStationsEx = New ToolStripMenuItem()
        mnuStationsTru = New ToolStripMenuItem()
        ToolStripMenuItem4 = New ToolStripSeparator()
        mnuStationsExit = New ToolStripMenuItem()
        SettingsToolStripMenuItem = New ToolStripMenuItem()
        FontSizeToolStripMenuItem = New ToolStripMenuItem()
        mnuSettingsFontSize8 = New ToolStripMenuItem()
        mnuSettingsFontSize10 = New ToolStripMenuItem()
        mnuSettingsFontSize12 = New ToolStripMenuItem()
        mnuSettingsFontSize14 = New ToolStripMenuItem()
        mnuSettingsFontSize16 = New ToolStripMenuItem()
        IconSizeToolStripMenuItem = New ToolStripMenuItem()
        mnuSettingsIconSize16 = New ToolStripMenuItem()
        mnuSettingsIconSize32 = New ToolStripMenuItem()
        mnuSettingsIconSize48 = New ToolStripMenuItem()
        gbFind = New GroupBox()
        CbxSearchOnline = New CheckBox()
        lblResults = New Label()
        btnFind = New Button()
        txtFind = New TextBox()
        btnFindClose = New Button()
        ToolTip1 = New ToolTip(components)
        gbUpdateInfo = New GroupBox()
        pbStations = New ProgressBar()
        pbGroups = New ProgressBar()
        lblGroup = New Label()
        EventLog1 = New EventLog()
        PaneInfo = New TrayStreamerStationInfoPane.UcInfoPane()
        cmsStation.SuspendLayout()
        MenuStrip1.SuspendLayout()
        gbFind.SuspendLayout()
        gbUpdateInfo.SuspendLayout()
        CType(EventLog1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' tvStations
        ' 
        tvStations.AllowDrop = True
        tvStations.ContextMenuStrip = cmsStation
        tvStations.Dock = DockStyle.Left
        tvStations.Font = New Font("Microsoft Sans Serif", 20F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tvStations.Indent = 20
        tvStations.Location = New Point(0, 28)
        tvStations.Margin = New Padding(4, 5, 4, 5)
        tvStations.Name = "tvStations"
        tvStations.SelectedImageKey = "Mp3_16x16.png"
        tvStations.Size = New Size(599, 710)
        tvStations.TabIndex = 0
        ' 
        ' cmsStation
        ' 
        cmsStation.ImageScalingSize = New Size(24, 24)
        cmsStation.Items.AddRange(New ToolStripItem() {cmsGroupRem, cmsPlayStation, CmsRemoveStation, ToolStripMenuItem2, cmsDeathStation, cmsEditStation, CmsRestartStation, ToolStripMenuItem3, cmsFavoAdd, cmsFavoRem})
        cmsStation.Name = "ContextMenuStrip1"
        cmsStation.Size = New Size(281, 208)
        ' 
        ' cmsGroupRem
        ' 
        cmsGroupRem.Enabled = False
        cmsGroupRem.Name = "cmsGroupRem"
        cmsGroupRem.Size = New Size(280, 24)
        cmsGroupRem.Text = "Remove &group"
        ' 
        ' cmsPlayStation
        ' 
        cmsPlayStation.Name = "cmsPlayStation"
        cmsPlayStation.Size = New Size(280, 24)
        cmsPlayStation.Text = "&Play station"
        ' 
        ' CmsRemoveStation
        ' 
        CmsRemoveStation.Enabled = False
        CmsRemoveStation.Name = "CmsRemoveStation"
        CmsRemoveStation.Size = New Size(280, 24)
        CmsRemoveStation.Text = "Remove station"
        ' 
        ' ToolStripMenuItem2
        ' 
        ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        ToolStripMenuItem2.Size = New Size(277, 6)
        ' 
        ' cmsDeathStation
        ' 
        cmsDeathStation.Name = "cmsDeathStation"
        cmsDeathStation.Size = New Size(280, 24)
        cmsDeathStation.Text = "Rapport &station"
        ' 
        ' cmsEditStation
        ' 
        cmsEditStation.Name = "cmsEditStation"
        cmsEditStation.Size = New Size(280, 24)
        cmsEditStation.Text = "&Edit station"
        ' 
        ' CmsRestartStation
        ' 
        CmsRestartStation.CheckOnClick = True
        CmsRestartStation.Name = "CmsRestartStation"
        CmsRestartStation.Size = New Size(280, 24)
        CmsRestartStation.Text = "Restart after 12h playing"
        CmsRestartStation.ToolTipText = "IF this is checked then the stream will restart every 12h of playing."
        ' 
        ' ToolStripMenuItem3
        ' 
        ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        ToolStripMenuItem3.Size = New Size(277, 6)
        ' 
        ' cmsFavoAdd
        ' 
        cmsFavoAdd.Name = "cmsFavoAdd"
        cmsFavoAdd.ShortcutKeys = Keys.Control Or Keys.A
        cmsFavoAdd.Size = New Size(280, 24)
        cmsFavoAdd.Text = "&Add to favorites"
        ' 
        ' cmsFavoRem
        ' 
        cmsFavoRem.Name = "cmsFavoRem"
        cmsFavoRem.ShortcutKeys = Keys.Control Or Keys.R
        cmsFavoRem.Size = New Size(280, 24)
        cmsFavoRem.Text = "&Remove from favorites"
        ' 
        ' ImageList128
        ' 
        ImageList128.ColorDepth = ColorDepth.Depth32Bit
        ImageList128.ImageStream = CType(resources.GetObject("ImageList128.ImageStream"), ImageListStreamer)
        ImageList128.TransparentColor = Color.Transparent
        ImageList128.Images.SetKeyName(0, "playlist-512.png")
        ImageList128.Images.SetKeyName(1, "Mp3.svg.png")
        ImageList128.Images.SetKeyName(2, "aacplus_by_artist_512x512.png")
        ImageList128.Images.SetKeyName(3, "132px-XiphophorusLogoSVG.svg.png")
        ImageList128.Images.SetKeyName(4, "FLAC-black-icon 128.png")
        ImageList128.Images.SetKeyName(5, "Opus_logo_trans_128.png")
        ImageList128.Images.SetKeyName(6, "x_512.png")
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.ImageScalingSize = New Size(24, 24)
        MenuStrip1.Items.AddRange(New ToolStripItem() {StationsToolStripMenuItem, SettingsToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(779, 28)
        MenuStrip1.TabIndex = 1
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' StationsToolStripMenuItem
        ' 
        StationsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {mnuEditFind, MnuStationsFindAdv, mnuStationAdd, mnuStationsARlists, mnuStationsReload, mnuStationsUpdate, ToolStripMenuItem1, mnuStationsEx, mnuStationsTru, ToolStripMenuItem4, mnuStationsExit})
        StationsToolStripMenuItem.Name = "StationsToolStripMenuItem"
        StationsToolStripMenuItem.Size = New Size(76, 24)
        StationsToolStripMenuItem.Text = "Stations"
        ' 
        ' mnuEditFind
        ' 
        mnuEditFind.Name = "mnuEditFind"
        mnuEditFind.ShortcutKeys = Keys.Control Or Keys.F
        mnuEditFind.Size = New Size(278, 26)
        mnuEditFind.Text = "&Find"
        ' 
        ' MnuStationsFindAdv
        ' 
        MnuStationsFindAdv.Name = "MnuStationsFindAdv"
        MnuStationsFindAdv.ShortcutKeys = Keys.Control Or Keys.Shift Or Keys.F
        MnuStationsFindAdv.Size = New Size(278, 26)
        MnuStationsFindAdv.Text = "Advanced find"
        ' 
        ' mnuStationAdd
        ' 
        mnuStationAdd.Name = "mnuStationAdd"
        mnuStationAdd.ShortcutKeys = Keys.Control Or Keys.N
        mnuStationAdd.Size = New Size(278, 26)
        mnuStationAdd.Text = "Add custom statio&n"
        ' 
        ' mnuStationsARlists
        ' 
        mnuStationsARlists.Name = "mnuStationsARlists"
        mnuStationsARlists.ShortcutKeys = Keys.Control Or Keys.G
        mnuStationsARlists.Size = New Size(278, 26)
        mnuStationsARlists.Text = "&Add/remove groups"
        ' 
        ' mnuStationsReload
        ' 
        mnuStationsReload.Name = "mnuStationsReload"
        mnuStationsReload.ShortcutKeys = Keys.F5
        mnuStationsReload.Size = New Size(278, 26)
        mnuStationsReload.Text = "&Reload stations"
        ' 
        ' mnuStationsUpdate
        ' 
        mnuStationsUpdate.Name = "mnuStationsUpdate"
        mnuStationsUpdate.ShortcutKeys = Keys.Control Or Keys.F5
        mnuStationsUpdate.Size = New Size(278, 26)
        mnuStationsUpdate.Text = "&Update stations"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(275, 6)
        ' 
        ' mnuStationsEx
        ' 
        mnuStationsEx.Name = "mnuStationsEx"
        mnuStationsEx.Size = New Size(278, 26)
        mnuStationsEx.Text = "E&xpand all"
        ' 
        ' mnuStationsTru
        ' 
        mnuStationsTru.Name = "mnuStationsTru"
        mnuStationsTru.Size = New Size(278, 26)
        mnuStationsTru.Text = "&Truncate all"
        ' 
        ' ToolStripMenuItem4
        ' 
        ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        ToolStripMenuItem4.Size = New Size(275, 6)
        ' 
        ' mnuStationsExit
        ' 
        mnuStationsExit.Name = "mnuStationsExit"
        mnuStationsExit.ShortcutKeys = Keys.Alt Or Keys.F4
        mnuStationsExit.Size = New Size(278, 26)
        mnuStationsExit.Text = "&Exit"
        ' 
        ' SettingsToolStripMenuItem
        ' 
        SettingsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {FontSizeToolStripMenuItem, IconSizeToolStripMenuItem})
        SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        SettingsToolStripMenuItem.Size = New Size(76, 24)
        SettingsToolStripMenuItem.Text = "S&ettings"
        ' 
        ' FontSizeToolStripMenuItem
        ' 
        FontSizeToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {mnuSettingsFontSize8, mnuSettingsFontSize10, mnuSettingsFontSize12, mnuSettingsFontSize14, mnuSettingsFontSize16})
        FontSizeToolStripMenuItem.Name = "FontSizeToolStripMenuItem"
        FontSizeToolStripMenuItem.Size = New Size(152, 26)
        FontSizeToolStripMenuItem.Text = "&Font Size"
        ' 
        ' mnuSettingsFontSize8
        ' 
        mnuSettingsFontSize8.Name = "mnuSettingsFontSize8"
        mnuSettingsFontSize8.Size = New Size(126, 26)
        mnuSettingsFontSize8.Text = "8 pt"
        ' 
        ' mnuSettingsFontSize10
        ' 
        mnuSettingsFontSize10.Name = "mnuSettingsFontSize10"
        mnuSettingsFontSize10.Size = New Size(126, 26)
        mnuSettingsFontSize10.Text = "10 pt"
        ' 
        ' mnuSettingsFontSize12
        ' 
        mnuSettingsFontSize12.Name = "mnuSettingsFontSize12"
        mnuSettingsFontSize12.Size = New Size(126, 26)
        mnuSettingsFontSize12.Text = "12 pt"
        ' 
        ' mnuSettingsFontSize14
        ' 
        mnuSettingsFontSize14.Name = "mnuSettingsFontSize14"
        mnuSettingsFontSize14.Size = New Size(126, 26)
        mnuSettingsFontSize14.Text = "14 pt"
        ' 
        ' mnuSettingsFontSize16
        ' 
        mnuSettingsFontSize16.Name = "mnuSettingsFontSize16"
        mnuSettingsFontSize16.Size = New Size(126, 26)
        mnuSettingsFontSize16.Text = "16 pt"
        ' 
        ' IconSizeToolStripMenuItem
        ' 
        IconSizeToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {mnuSettingsIconSize16, mnuSettingsIconSize32, mnuSettingsIconSize48})
        IconSizeToolStripMenuItem.Name = "IconSizeToolStripMenuItem"
        IconSizeToolStripMenuItem.Size = New Size(152, 26)
        IconSizeToolStripMenuItem.Text = "&Icon Size"
        ' 
        ' mnuSettingsIconSize16
        ' 
        mnuSettingsIconSize16.Name = "mnuSettingsIconSize16"
        mnuSettingsIconSize16.Size = New Size(147, 26)
        mnuSettingsIconSize16.Text = "16x16px"
        ' 
        ' mnuSettingsIconSize32
        ' 
        mnuSettingsIconSize32.Name = "mnuSettingsIconSize32"
        mnuSettingsIconSize32.Size = New Size(147, 26)
        mnuSettingsIconSize32.Text = "32x32px"
        ' 
        ' mnuSettingsIconSize48
        ' 
        mnuSettingsIconSize48.Name = "mnuSettingsIconSize48"
        mnuSettingsIconSize48.Size = New Size(147, 26)
        mnuSettingsIconSize48.Text = "48x48px"
        ' 
        ' gbFind
        ' 
        gbFind.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        gbFind.Controls.Add(CbxSearchOnline)
        gbFind.Controls.Add(lblResults)
        gbFind.Controls.Add(btnFind)
        gbFind.Controls.Add(txtFind)
        gbFind.Controls.Add(btnFindClose)
        gbFind.Location = New Point(208, 42)
        gbFind.Margin = New Padding(4, 5, 4, 5)
        gbFind.Name = "gbFind"
        gbFind.Padding = New Padding(4, 5, 4, 5)
        gbFind.Size = New Size(267, 92)
        gbFind.TabIndex = 2
        gbFind.TabStop = False
        gbFind.Text = "Find"
        gbFind.Visible = False
        ' 
        ' CbxSearchOnline
        ' 
        CbxSearchOnline.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        CbxSearchOnline.AutoSize = True
        CbxSearchOnline.CheckAlign = ContentAlignment.MiddleRight
        CbxSearchOnline.Location = New Point(184, 61)
        CbxSearchOnline.Margin = New Padding(3, 4, 3, 4)
        CbxSearchOnline.Name = "CbxSearchOnline"
        CbxSearchOnline.Size = New Size(74, 24)
        CbxSearchOnline.TabIndex = 4
        CbxSearchOnline.Text = "Online"
        CbxSearchOnline.TextAlign = ContentAlignment.MiddleRight
        CbxSearchOnline.UseVisualStyleBackColor = True
        ' 
        ' lblResults
        ' 
        lblResults.AutoSize = True
        lblResults.Location = New Point(12, 62)
        lblResults.Margin = New Padding(4, 0, 4, 0)
        lblResults.Name = "lblResults"
        lblResults.Size = New Size(70, 20)
        lblResults.TabIndex = 3
        lblResults.Text = "Results: 0"
        ' 
        ' btnFind
        ' 
        btnFind.Enabled = False
        btnFind.Location = New Point(214, 21)
        btnFind.Margin = New Padding(4, 5, 4, 5)
        btnFind.Name = "btnFind"
        btnFind.Size = New Size(25, 29)
        btnFind.TabIndex = 2
        btnFind.Text = ">"
        btnFind.UseVisualStyleBackColor = True
        ' 
        ' txtFind
        ' 
        txtFind.CharacterCasing = CharacterCasing.Lower
        txtFind.Location = New Point(8, 22)
        txtFind.Margin = New Padding(4, 5, 4, 5)
        txtFind.MaxLength = 128
        txtFind.Name = "txtFind"
        txtFind.Size = New Size(198, 27)
        txtFind.TabIndex = 1
        ' 
        ' btnFindClose
        ' 
        btnFindClose.Location = New Point(242, 21)
        btnFindClose.Margin = New Padding(4, 5, 4, 5)
        btnFindClose.Name = "btnFindClose"
        btnFindClose.Size = New Size(25, 29)
        btnFindClose.TabIndex = 0
        btnFindClose.Text = "X"
        btnFindClose.UseVisualStyleBackColor = True
        ' 
        ' ToolTip1
        ' 
        ToolTip1.IsBalloon = True
        ToolTip1.ToolTipIcon = ToolTipIcon.Info
        ToolTip1.UseAnimation = False
        ' 
        ' gbUpdateInfo
        ' 
        gbUpdateInfo.Controls.Add(pbStations)
        gbUpdateInfo.Controls.Add(pbGroups)
        gbUpdateInfo.Controls.Add(lblGroup)
        gbUpdateInfo.Location = New Point(208, 482)
        gbUpdateInfo.Margin = New Padding(4, 5, 4, 5)
        gbUpdateInfo.Name = "gbUpdateInfo"
        gbUpdateInfo.Padding = New Padding(4, 5, 4, 5)
        gbUpdateInfo.Size = New Size(267, 155)
        gbUpdateInfo.TabIndex = 4
        gbUpdateInfo.TabStop = False
        gbUpdateInfo.Text = "Update info"
        gbUpdateInfo.Visible = False
        ' 
        ' pbStations
        ' 
        pbStations.Location = New Point(7, 110)
        pbStations.Margin = New Padding(3, 4, 3, 4)
        pbStations.Name = "pbStations"
        pbStations.Size = New Size(251, 29)
        pbStations.TabIndex = 2
        ' 
        ' pbGroups
        ' 
        pbGroups.Location = New Point(7, 74)
        pbGroups.Margin = New Padding(3, 4, 3, 4)
        pbGroups.Name = "pbGroups"
        pbGroups.Size = New Size(251, 29)
        pbGroups.TabIndex = 1
        ' 
        ' lblGroup
        ' 
        lblGroup.Location = New Point(12, 28)
        lblGroup.Margin = New Padding(4, 0, 4, 0)
        lblGroup.Name = "lblGroup"
        lblGroup.Size = New Size(247, 31)
        lblGroup.TabIndex = 0
        ' 
        ' EventLog1
        ' 
        EventLog1.SynchronizingObject = Me
        ' 
        ' PaneInfo
        ' 
        PaneInfo.AutoSizeMode = AutoSizeMode.GrowAndShrink
        PaneInfo.BorderStyle = BorderStyle.FixedSingle
        PaneInfo.Dock = DockStyle.Right
        PaneInfo.Location = New Point(526, 28)
        PaneInfo.Margin = New Padding(3, 5, 3, 5)
        PaneInfo.Name = "PaneInfo"
        PaneInfo.Size = New Size(253, 710)
        PaneInfo.TabIndex = 5
        ' 
        ' FrmStations
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(779, 738)
        Controls.Add(PaneInfo)
        Controls.Add(gbUpdateInfo)
        Controls.Add(gbFind)
        Controls.Add(tvStations)
        Controls.Add(MenuStrip1)
        MainMenuStrip = MenuStrip1
        Margin = New Padding(4, 5, 4, 5)
        Name = "FrmStations"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Stations"
        cmsStation.ResumeLayout(False)
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        gbFind.ResumeLayout(False)
        gbFind.PerformLayout()
        gbUpdateInfo.ResumeLayout(False)
        CType(EventLog1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents tvStations As TreeView
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents StationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuEditFind As ToolStripMenuItem
    Friend WithEvents gbFind As GroupBox
    Friend WithEvents btnFindClose As Button
    Friend WithEvents txtFind As TextBox
    Friend WithEvents btnFind As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents cmsStation As ContextMenuStrip
    Friend WithEvents cmsPlayStation As ToolStripMenuItem
    Friend WithEvents mnuStationsReload As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents mnuStationsExit As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
    Friend WithEvents cmsDeathStation As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As ToolStripSeparator
    Friend WithEvents cmsFavoAdd As ToolStripMenuItem
    Friend WithEvents cmsFavoRem As ToolStripMenuItem
    Friend WithEvents mnuStationsARlists As ToolStripMenuItem
    Friend WithEvents mnuStationsEx As ToolStripMenuItem
    Friend WithEvents mnuStationsTru As ToolStripMenuItem
    Friend WithEvents lblResults As Label
    Friend WithEvents cmsGroupRem As ToolStripMenuItem
    Friend WithEvents mnuStationAdd As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As ToolStripSeparator
    Friend WithEvents ImageList128 As ImageList
    Friend WithEvents gbUpdateInfo As GroupBox
    Friend WithEvents pbGroups As ProgressBar
    Friend WithEvents lblGroup As Label
    Friend WithEvents pbStations As ProgressBar
    Friend WithEvents cmsEditStation As ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FontSizeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuSettingsFontSize8 As ToolStripMenuItem
    Friend WithEvents mnuSettingsFontSize10 As ToolStripMenuItem
    Friend WithEvents mnuSettingsFontSize12 As ToolStripMenuItem
    Friend WithEvents mnuSettingsFontSize14 As ToolStripMenuItem
    Friend WithEvents mnuSettingsFontSize16 As ToolStripMenuItem
    Friend WithEvents mnuStationsUpdate As ToolStripMenuItem
    Friend WithEvents IconSizeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuSettingsIconSize16 As ToolStripMenuItem
    Friend WithEvents mnuSettingsIconSize32 As ToolStripMenuItem
    Friend WithEvents mnuSettingsIconSize48 As ToolStripMenuItem
    Friend WithEvents CbxSearchOnline As CheckBox
    Friend WithEvents MnuStationsFindAdv As ToolStripMenuItem
    Friend WithEvents EventLog1 As EventLog
    Friend WithEvents PaneInfo As TrayStreamerStationInfoPane.UcInfoPane
    Friend WithEvents CmsRemoveStation As ToolStripMenuItem
    Friend WithEvents CmsRestartStation As ToolStripMenuItem

End Class
