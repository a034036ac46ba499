<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmProfileStations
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmProfileStations))
        Me.cmsStation = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmsPlayStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsFavoAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsFavoRem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList128 = New System.Windows.Forms.ImageList(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TvStationsCurrentUser = New System.Windows.Forms.TreeView()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.PaneInfo = New TrayStreamerStationInfoPane.UcInfoPane()
        Me.TvStationsProfile = New System.Windows.Forms.TreeView()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.StationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuStationsInfoPane = New System.Windows.Forms.ToolStripMenuItem()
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
        Me.BgwGetStations = New System.ComponentModel.BackgroundWorker()
        Me.cmsStation.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmsStation
        '
        Me.cmsStation.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsStation.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmsPlayStation, Me.ToolStripMenuItem2, Me.cmsFavoAdd, Me.cmsFavoRem})
        Me.cmsStation.Name = "ContextMenuStrip1"
        Me.cmsStation.Size = New System.Drawing.Size(314, 82)
        '
        'cmsPlayStation
        '
        Me.cmsPlayStation.Name = "cmsPlayStation"
        Me.cmsPlayStation.Size = New System.Drawing.Size(313, 24)
        Me.cmsPlayStation.Text = "&Play station"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(310, 6)
        '
        'cmsFavoAdd
        '
        Me.cmsFavoAdd.Name = "cmsFavoAdd"
        Me.cmsFavoAdd.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.cmsFavoAdd.Size = New System.Drawing.Size(313, 24)
        Me.cmsFavoAdd.Text = "&Add to your favorites"
        '
        'cmsFavoRem
        '
        Me.cmsFavoRem.Name = "cmsFavoRem"
        Me.cmsFavoRem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.cmsFavoRem.Size = New System.Drawing.Size(313, 24)
        Me.cmsFavoRem.Text = "&Remove from your favorites"
        '
        'ImageList128
        '
        Me.ImageList128.ImageStream = CType(resources.GetObject("ImageList128.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList128.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList128.Images.SetKeyName(0, "playlist-512.png")
        Me.ImageList128.Images.SetKeyName(1, "Mp3.svg.png")
        Me.ImageList128.Images.SetKeyName(2, "aacplus_by_elfaceitoso_512x512.png")
        Me.ImageList128.Images.SetKeyName(3, "132px-XiphophorusLogoSVG.svg.png")
        Me.ImageList128.Images.SetKeyName(4, "FLAC-black-icon 128.png")
        Me.ImageList128.Images.SetKeyName(5, "Opus_logo_trans_128.png")
        Me.ImageList128.Images.SetKeyName(6, "x_512.png")
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 72)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TvStationsCurrentUser)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(2222, 1126)
        Me.SplitContainer1.SplitterDistance = 543
        Me.SplitContainer1.SplitterWidth = 10
        Me.SplitContainer1.TabIndex = 2
        '
        'TvStationsCurrentUser
        '
        Me.TvStationsCurrentUser.ContextMenuStrip = Me.cmsStation
        Me.TvStationsCurrentUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TvStationsCurrentUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TvStationsCurrentUser.Indent = 10
        Me.TvStationsCurrentUser.Location = New System.Drawing.Point(0, 0)
        Me.TvStationsCurrentUser.Margin = New System.Windows.Forms.Padding(4)
        Me.TvStationsCurrentUser.Name = "TvStationsCurrentUser"
        Me.TvStationsCurrentUser.SelectedImageKey = "Mp3_16x16.png"
        Me.TvStationsCurrentUser.Size = New System.Drawing.Size(543, 1126)
        Me.TvStationsCurrentUser.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.TvStationsCurrentUser, "Your favorites")
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.PaneInfo)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.TvStationsProfile)
        Me.SplitContainer2.Size = New System.Drawing.Size(1669, 1126)
        Me.SplitContainer2.SplitterDistance = 556
        Me.SplitContainer2.TabIndex = 3
        '
        'PaneInfo
        '
        Me.PaneInfo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PaneInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PaneInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PaneInfo.Location = New System.Drawing.Point(0, 0)
        Me.PaneInfo.Name = "PaneInfo"
        Me.PaneInfo.Size = New System.Drawing.Size(556, 1126)
        Me.PaneInfo.TabIndex = 2
        '
        'TvStationsProfile
        '
        Me.TvStationsProfile.ContextMenuStrip = Me.cmsStation
        Me.TvStationsProfile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TvStationsProfile.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TvStationsProfile.Indent = 10
        Me.TvStationsProfile.Location = New System.Drawing.Point(0, 0)
        Me.TvStationsProfile.Margin = New System.Windows.Forms.Padding(4)
        Me.TvStationsProfile.Name = "TvStationsProfile"
        Me.TvStationsProfile.SelectedImageKey = "Mp3_16x16.png"
        Me.TvStationsProfile.Size = New System.Drawing.Size(1109, 1126)
        Me.TvStationsProfile.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.TvStationsProfile, "Selected profile favorites")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StationsToolStripMenuItem, Me.SettingsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(2387, 28)
        Me.MenuStrip1.TabIndex = 6
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'StationsToolStripMenuItem
        '
        Me.StationsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuStationsInfoPane, Me.ToolStripMenuItem4, Me.mnuStationsExit})
        Me.StationsToolStripMenuItem.Name = "StationsToolStripMenuItem"
        Me.StationsToolStripMenuItem.Size = New System.Drawing.Size(76, 24)
        Me.StationsToolStripMenuItem.Text = "Stations"
        '
        'MnuStationsInfoPane
        '
        Me.MnuStationsInfoPane.Checked = True
        Me.MnuStationsInfoPane.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MnuStationsInfoPane.Name = "MnuStationsInfoPane"
        Me.MnuStationsInfoPane.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.MnuStationsInfoPane.Size = New System.Drawing.Size(224, 26)
        Me.MnuStationsInfoPane.Text = "Info Pane"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(221, 6)
        '
        'mnuStationsExit
        '
        Me.mnuStationsExit.Name = "mnuStationsExit"
        Me.mnuStationsExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuStationsExit.Size = New System.Drawing.Size(224, 26)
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
        Me.FontSizeToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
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
        Me.IconSizeToolStripMenuItem.Size = New System.Drawing.Size(224, 26)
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
        'BgwGetStations
        '
        Me.BgwGetStations.WorkerSupportsCancellation = True
        '
        'FrmProfileStations
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(2387, 1240)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "FrmProfileStations"
        Me.Text = "Profile manager"
        Me.cmsStation.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
