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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmStations))
        Me.tvStations = New System.Windows.Forms.TreeView()
        Me.cmsStation = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmsGroupRem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsPlayStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.CmsRemoveStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsDeathStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEditStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.CmsRestartStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsFavoAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsFavoRem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList128 = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.StationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditFind = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuStationsFindAdv = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStationAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStationsARlists = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStationsReload = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStationsUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStationsEx = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStationsTru = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStationsExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FontSizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsFontSize8 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsFontSize10 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsFontSize12 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsFontSize14 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsFontSize16 = New System.Windows.Forms.ToolStripMenuItem()
        Me.IconSizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsIconSize16 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsIconSize32 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsIconSize48 = New System.Windows.Forms.ToolStripMenuItem()
        Me.gbFind = New System.Windows.Forms.GroupBox()
        Me.CbxSearchOnline = New System.Windows.Forms.CheckBox()
        Me.lblResults = New System.Windows.Forms.Label()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.txtFind = New System.Windows.Forms.TextBox()
        Me.btnFindClose = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbUpdateInfo = New System.Windows.Forms.GroupBox()
        Me.pbStations = New System.Windows.Forms.ProgressBar()
        Me.pbGroups = New System.Windows.Forms.ProgressBar()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.EventLog1 = New System.Diagnostics.EventLog()
        Me.PaneInfo = New TrayStreamerStationInfoPane.UcInfoPane()
        Me.cmsStation.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.gbFind.SuspendLayout()
        Me.gbUpdateInfo.SuspendLayout()
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tvStations
        '
        Me.tvStations.AllowDrop = True
        Me.tvStations.ContextMenuStrip = Me.cmsStation
        Me.tvStations.Dock = System.Windows.Forms.DockStyle.Left
        Me.tvStations.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvStations.Indent = 20
        Me.tvStations.Location = New System.Drawing.Point(0, 28)
        Me.tvStations.Margin = New System.Windows.Forms.Padding(4)
        Me.tvStations.Name = "tvStations"
        Me.tvStations.SelectedImageKey = "Mp3_16x16.png"
        Me.tvStations.Size = New System.Drawing.Size(599, 562)
        Me.tvStations.TabIndex = 0
        '
        'cmsStation
        '
        Me.cmsStation.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsStation.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmsGroupRem, Me.cmsPlayStation, Me.CmsRemoveStation, Me.ToolStripMenuItem2, Me.cmsDeathStation, Me.cmsEditStation, Me.CmsRestartStation, Me.ToolStripMenuItem3, Me.cmsFavoAdd, Me.cmsFavoRem})
        Me.cmsStation.Name = "ContextMenuStrip1"
        Me.cmsStation.Size = New System.Drawing.Size(281, 236)
        '
        'cmsGroupRem
        '
        Me.cmsGroupRem.Enabled = False
        Me.cmsGroupRem.Name = "cmsGroupRem"
        Me.cmsGroupRem.Size = New System.Drawing.Size(280, 24)
        Me.cmsGroupRem.Text = "Remove &group"
        '
        'cmsPlayStation
        '
        Me.cmsPlayStation.Name = "cmsPlayStation"
        Me.cmsPlayStation.Size = New System.Drawing.Size(280, 24)
        Me.cmsPlayStation.Text = "&Play station"
        '
        'CmsRemoveStation
        '
        Me.CmsRemoveStation.Enabled = False
        Me.CmsRemoveStation.Name = "CmsRemoveStation"
        Me.CmsRemoveStation.Size = New System.Drawing.Size(280, 24)
        Me.CmsRemoveStation.Text = "Remove station"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(277, 6)
        '
        'cmsDeathStation
        '
        Me.cmsDeathStation.Name = "cmsDeathStation"
        Me.cmsDeathStation.Size = New System.Drawing.Size(280, 24)
        Me.cmsDeathStation.Text = "Rapport &station"
        '
        'cmsEditStation
        '
        Me.cmsEditStation.Name = "cmsEditStation"
        Me.cmsEditStation.Size = New System.Drawing.Size(280, 24)
        Me.cmsEditStation.Text = "&Edit station"
        '
        'CmsRestartStation
        '
        Me.CmsRestartStation.CheckOnClick = True
        Me.CmsRestartStation.Name = "CmsRestartStation"
        Me.CmsRestartStation.Size = New System.Drawing.Size(280, 24)
        Me.CmsRestartStation.Text = "Restart after 12h playing"
        Me.CmsRestartStation.ToolTipText = "IF this is checked then the stream will restart every 12h of playing."
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(277, 6)
        '
        'cmsFavoAdd
        '
        Me.cmsFavoAdd.Name = "cmsFavoAdd"
        Me.cmsFavoAdd.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.cmsFavoAdd.Size = New System.Drawing.Size(280, 24)
        Me.cmsFavoAdd.Text = "&Add to favorites"
        '
        'cmsFavoRem
        '
        Me.cmsFavoRem.Name = "cmsFavoRem"
        Me.cmsFavoRem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.cmsFavoRem.Size = New System.Drawing.Size(280, 24)
        Me.cmsFavoRem.Text = "&Remove from favorites"
        '
        'ImageList128
        '
        Me.ImageList128.ImageStream = CType(resources.GetObject("ImageList128.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList128.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList128.Images.SetKeyName(0, "playlist-512.png")
        Me.ImageList128.Images.SetKeyName(1, "Mp3.svg.png")
        Me.ImageList128.Images.SetKeyName(2, "aacplus_by_iconartist_512x512.png")
        Me.ImageList128.Images.SetKeyName(3, "132px-XiphophorusLogoSVG.svg.png")
        Me.ImageList128.Images.SetKeyName(4, "FLAC-black-icon 128.png")
        Me.ImageList128.Images.SetKeyName(5, "Opus_logo_trans_128.png")
        Me.ImageList128.Images.SetKeyName(6, "x_512.png")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StationsToolStripMenuItem, Me.SettingsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(779, 28)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'StationsToolStripMenuItem
        '
        Me.StationsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditFind, Me.MnuStationsFindAdv, Me.mnuStationAdd, Me.mnuStationsARlists, Me.mnuStationsReload, Me.mnuStationsUpdate, Me.ToolStripMenuItem1, Me.mnuStationsEx, Me.mnuStationsTru, Me.ToolStripMenuItem4, Me.mnuStationsExit})
        Me.StationsToolStripMenuItem.Name = "StationsToolStripMenuItem"
        Me.StationsToolStripMenuItem.Size = New System.Drawing.Size(76, 24)
        Me.StationsToolStripMenuItem.Text = "Stations"
        '
        'mnuEditFind
        '
        Me.mnuEditFind.Name = "mnuEditFind"
        Me.mnuEditFind.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuEditFind.Size = New System.Drawing.Size(278, 26)
        Me.mnuEditFind.Text = "&Find"
        '
        'MnuStationsFindAdv
        '
        Me.MnuStationsFindAdv.Name = "MnuStationsFindAdv"
        Me.MnuStationsFindAdv.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Alt) _
            Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.MnuStationsFindAdv.Size = New System.Drawing.Size(278, 26)
        Me.MnuStationsFindAdv.Text = "Advanced find"
        '
        'mnuStationAdd
        '
        Me.mnuStationAdd.Name = "mnuStationAdd"
        Me.mnuStationAdd.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuStationAdd.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationAdd.Text = "Add custom statio&n"
        '
        'mnuStationsARlists
        '
        Me.mnuStationsARlists.Name = "mnuStationsARlists"
        Me.mnuStationsARlists.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.mnuStationsARlists.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationsARlists.Text = "&Add/remove groups"
        '
        'mnuStationsReload
        '
        Me.mnuStationsReload.Name = "mnuStationsReload"
        Me.mnuStationsReload.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.mnuStationsReload.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationsReload.Text = "&Reload stations"
        '
        'mnuStationsUpdate
        '
        Me.mnuStationsUpdate.Name = "mnuStationsUpdate"
        Me.mnuStationsUpdate.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F5), System.Windows.Forms.Keys)
        Me.mnuStationsUpdate.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationsUpdate.Text = "&Update stations"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(275, 6)
        '
        'mnuStationsEx
        '
        Me.mnuStationsEx.Name = "mnuStationsEx"
        Me.mnuStationsEx.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationsEx.Text = "E&xpand all"
        '
        'mnuStationsTru
        '
        Me.mnuStationsTru.Name = "mnuStationsTru"
        Me.mnuStationsTru.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationsTru.Text = "&Truncate all"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(275, 6)
        '
        'mnuStationsExit
        '
        Me.mnuStationsExit.Name = "mnuStationsExit"
        Me.mnuStationsExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuStationsExit.Size = New System.Drawing.Size(278, 26)
        Me.mnuStationsExit.Text = "&Exit"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FontSizeToolStripMenuItem, Me.IconSizeToolStripMenuItem})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(76, 24)
        Me.SettingsToolStripMenuItem.Text = "S&ettings"
        '
        'FontSizeToolStripMenuItem
        '
        Me.FontSizeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettingsFontSize8, Me.mnuSettingsFontSize10, Me.mnuSettingsFontSize12, Me.mnuSettingsFontSize14, Me.mnuSettingsFontSize16})
        Me.FontSizeToolStripMenuItem.Name = "FontSizeToolStripMenuItem"
        Me.FontSizeToolStripMenuItem.Size = New System.Drawing.Size(152, 26)
        Me.FontSizeToolStripMenuItem.Text = "&Font Size"
        '
        'mnuSettingsFontSize8
        '
        Me.mnuSettingsFontSize8.Name = "mnuSettingsFontSize8"
        Me.mnuSettingsFontSize8.Size = New System.Drawing.Size(126, 26)
        Me.mnuSettingsFontSize8.Text = "8 pt"
        '
        'mnuSettingsFontSize10
        '
        Me.mnuSettingsFontSize10.Name = "mnuSettingsFontSize10"
        Me.mnuSettingsFontSize10.Size = New System.Drawing.Size(126, 26)
        Me.mnuSettingsFontSize10.Text = "10 pt"
        '
        'mnuSettingsFontSize12
        '
        Me.mnuSettingsFontSize12.Name = "mnuSettingsFontSize12"
        Me.mnuSettingsFontSize12.Size = New System.Drawing.Size(126, 26)
        Me.mnuSettingsFontSize12.Text = "12 pt"
        '
        'mnuSettingsFontSize14
        '
        Me.mnuSettingsFontSize14.Name = "mnuSettingsFontSize14"
        Me.mnuSettingsFontSize14.Size = New System.Drawing.Size(126, 26)
        Me.mnuSettingsFontSize14.Text = "14 pt"
        '
        'mnuSettingsFontSize16
        '
        Me.mnuSettingsFontSize16.Name = "mnuSettingsFontSize16"
        Me.mnuSettingsFontSize16.Size = New System.Drawing.Size(126, 26)
        Me.mnuSettingsFontSize16.Text = "16 pt"
        '
        'IconSizeToolStripMenuItem
        '
        Me.IconSizeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettingsIconSize16, Me.mnuSettingsIconSize32, Me.mnuSettingsIconSize48})
        Me.IconSizeToolStripMenuItem.Name = "IconSizeToolStripMenuItem"
        Me.IconSizeToolStripMenuItem.Size = New System.Drawing.Size(152, 26)
        Me.IconSizeToolStripMenuItem.Text = "&Icon Size"
        '
        'mnuSettingsIconSize16
        '
        Me.mnuSettingsIconSize16.Name = "mnuSettingsIconSize16"
        Me.mnuSettingsIconSize16.Size = New System.Drawing.Size(147, 26)
        Me.mnuSettingsIconSize16.Text = "16x16px"
        '
        'mnuSettingsIconSize32
        '
        Me.mnuSettingsIconSize32.Name = "mnuSettingsIconSize32"
        Me.mnuSettingsIconSize32.Size = New System.Drawing.Size(147, 26)
        Me.mnuSettingsIconSize32.Text = "32x32px"
        '
        'mnuSettingsIconSize48
        '
        Me.mnuSettingsIconSize48.Name = "mnuSettingsIconSize48"
        Me.mnuSettingsIconSize48.Size = New System.Drawing.Size(147, 26)
        Me.mnuSettingsIconSize48.Text = "48x48px"
        '
        'gbFind
        '
        Me.gbFind.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbFind.Controls.Add(Me.CbxSearchOnline)
        Me.gbFind.Controls.Add(Me.lblResults)
        Me.gbFind.Controls.Add(Me.btnFind)
        Me.gbFind.Controls.Add(Me.txtFind)
        Me.gbFind.Controls.Add(Me.btnFindClose)
        Me.gbFind.Location = New System.Drawing.Point(208, 34)
        Me.gbFind.Margin = New System.Windows.Forms.Padding(4)
        Me.gbFind.Name = "gbFind"
        Me.gbFind.Padding = New System.Windows.Forms.Padding(4)
        Me.gbFind.Size = New System.Drawing.Size(267, 74)
        Me.gbFind.TabIndex = 2
        Me.gbFind.TabStop = False
        Me.gbFind.Text = "Find"
        Me.gbFind.Visible = False
        '
        'CbxSearchOnline
        '
        Me.CbxSearchOnline.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CbxSearchOnline.AutoSize = True
        Me.CbxSearchOnline.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CbxSearchOnline.Location = New System.Drawing.Point(191, 49)
        Me.CbxSearchOnline.Name = "CbxSearchOnline"
        Me.CbxSearchOnline.Size = New System.Drawing.Size(67, 20)
        Me.CbxSearchOnline.TabIndex = 4
        Me.CbxSearchOnline.Text = "Online"
        Me.CbxSearchOnline.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CbxSearchOnline.UseVisualStyleBackColor = True
        '
        'lblResults
        '
        Me.lblResults.AutoSize = True
        Me.lblResults.Location = New System.Drawing.Point(12, 50)
        Me.lblResults.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblResults.Name = "lblResults"
        Me.lblResults.Size = New System.Drawing.Size(65, 16)
        Me.lblResults.TabIndex = 3
        Me.lblResults.Text = "Results: 0"
        '
        'btnFind
        '
        Me.btnFind.Enabled = False
        Me.btnFind.Location = New System.Drawing.Point(214, 17)
        Me.btnFind.Margin = New System.Windows.Forms.Padding(4)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(25, 23)
        Me.btnFind.TabIndex = 2
        Me.btnFind.Text = ">"
        Me.btnFind.UseVisualStyleBackColor = True
        '
        'txtFind
        '
        Me.txtFind.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        Me.txtFind.Location = New System.Drawing.Point(8, 18)
        Me.txtFind.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFind.MaxLength = 128
        Me.txtFind.Name = "txtFind"
        Me.txtFind.Size = New System.Drawing.Size(198, 22)
        Me.txtFind.TabIndex = 1
        '
        'btnFindClose
        '
        Me.btnFindClose.Location = New System.Drawing.Point(242, 17)
        Me.btnFindClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnFindClose.Name = "btnFindClose"
        Me.btnFindClose.Size = New System.Drawing.Size(25, 23)
        Me.btnFindClose.TabIndex = 0
        Me.btnFindClose.Text = "X"
        Me.btnFindClose.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.UseAnimation = False
        '
        'gbUpdateInfo
        '
        Me.gbUpdateInfo.Controls.Add(Me.pbStations)
        Me.gbUpdateInfo.Controls.Add(Me.pbGroups)
        Me.gbUpdateInfo.Controls.Add(Me.lblGroup)
        Me.gbUpdateInfo.Location = New System.Drawing.Point(208, 386)
        Me.gbUpdateInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.gbUpdateInfo.Name = "gbUpdateInfo"
        Me.gbUpdateInfo.Padding = New System.Windows.Forms.Padding(4)
        Me.gbUpdateInfo.Size = New System.Drawing.Size(267, 124)
        Me.gbUpdateInfo.TabIndex = 4
        Me.gbUpdateInfo.TabStop = False
        Me.gbUpdateInfo.Text = "Update info"
        Me.gbUpdateInfo.Visible = False
        '
        'pbStations
        '
        Me.pbStations.Location = New System.Drawing.Point(7, 88)
        Me.pbStations.Name = "pbStations"
        Me.pbStations.Size = New System.Drawing.Size(251, 23)
        Me.pbStations.TabIndex = 2
        '
        'pbGroups
        '
        Me.pbGroups.Location = New System.Drawing.Point(7, 59)
        Me.pbGroups.Name = "pbGroups"
        Me.pbGroups.Size = New System.Drawing.Size(251, 23)
        Me.pbGroups.TabIndex = 1
        '
        'lblGroup
        '
        Me.lblGroup.Location = New System.Drawing.Point(12, 22)
        Me.lblGroup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.Size = New System.Drawing.Size(247, 25)
        Me.lblGroup.TabIndex = 0
        '
        'EventLog1
        '
        Me.EventLog1.SynchronizingObject = Me
        '
        'PaneInfo
        '
        Me.PaneInfo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PaneInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PaneInfo.Dock = System.Windows.Forms.DockStyle.Right
        Me.PaneInfo.Location = New System.Drawing.Point(526, 28)
        Me.PaneInfo.Name = "PaneInfo"
        Me.PaneInfo.Size = New System.Drawing.Size(253, 562)
        Me.PaneInfo.TabIndex = 5
        '
        'FrmStations
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(779, 590)
        Me.Controls.Add(Me.PaneInfo)
        Me.Controls.Add(Me.gbUpdateInfo)
        Me.Controls.Add(Me.gbFind)
        Me.Controls.Add(Me.tvStations)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FrmStations"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Stations"
        Me.cmsStation.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.gbFind.ResumeLayout(False)
        Me.gbFind.PerformLayout()
        Me.gbUpdateInfo.ResumeLayout(False)
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
