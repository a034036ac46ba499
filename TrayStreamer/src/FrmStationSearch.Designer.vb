<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmStationSearch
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmStationSearch))
        LvStations = New ListView()
        Station = New ColumnHeader()
        Genre = New ColumnHeader()
        Listen = New ColumnHeader()
        Rate = New ColumnHeader()
        Type = New ColumnHeader()
        Loc = New ColumnHeader()
        SsSearch = New StatusStrip()
        TsLblStations = New ToolStripStatusLabel()
        TsLblListeners = New ToolStripStatusLabel()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        TsLblCaching = New ToolStripStatusLabel()
        TsPbDownloadLogos = New ToolStripProgressBar()
        Panel1 = New Panel()
        RbSearchRadioBrowser = New RadioButton()
        PbLogo = New PictureBox()
        RbSearchTuneIn = New RadioButton()
        GbShoutCast = New GroupBox()
        CbListeners = New CheckBox()
        Label4 = New Label()
        CbMediaType = New ComboBox()
        TbBitrate = New TextBox()
        CbUseBitrate = New CheckBox()
        CbUseGenre = New CheckBox()
        Label2 = New Label()
        Label1 = New Label()
        CbGenreSec = New ComboBox()
        CbGenrePrim = New ComboBox()
        RbSearchShoutCast = New RadioButton()
        RbSearchZendedor = New RadioButton()
        Label3 = New Label()
        txtFind = New TextBox()
        BtnSearch = New Button()
        MenuStrip1 = New MenuStrip()
        TestToolStripMenuItem = New ToolStripMenuItem()
        MnuStationShoutCastEnable = New ToolStripMenuItem()
        MnuStationDownloadLogos = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        MnuStationExit = New ToolStripMenuItem()
        BgwScGenre = New System.ComponentModel.BackgroundWorker()
        BgwLogos = New System.ComponentModel.BackgroundWorker()
        SsSearch.SuspendLayout()
        Panel1.SuspendLayout()
        CType(PbLogo, ComponentModel.ISupportInitialize).BeginInit()
        GbShoutCast.SuspendLayout()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' LvStations
        ' 
        LvStations.Columns.AddRange(New ColumnHeader() {Station, Genre, Listen, Rate, Type, Loc})
        LvStations.Enabled = False
        LvStations.FullRowSelect = True
        LvStations.Location = New Point(13, 390)
        LvStations.Margin = New Padding(4, 5, 4, 5)
        LvStations.Name = "LvStations"
        LvStations.ShowItemToolTips = True
        LvStations.Size = New Size(1424, 280)
        LvStations.TabIndex = 1
        LvStations.UseCompatibleStateImageBehavior = False
        LvStations.View = View.Details
        ' 
        ' Station
        ' 
        Station.Text = "Station"
        Station.Width = 200
        ' 
        ' Genre
        ' 
        Genre.Text = "Genre(s)"
        Genre.TextAlign = HorizontalAlignment.Center
        Genre.Width = 120
        ' 
        ' Listen
        ' 
        Listen.Text = "Listeners"
        Listen.TextAlign = HorizontalAlignment.Center
        Listen.Width = 120
        ' 
        ' Rate
        ' 
        Rate.Text = "Bitrate"
        Rate.TextAlign = HorizontalAlignment.Center
        ' 
        ' Type
        ' 
        Type.Text = "Type"
        Type.TextAlign = HorizontalAlignment.Center
        ' 
        ' Loc
        ' 
        Loc.Text = "Location"
        ' 
        ' SsSearch
        ' 
        SsSearch.ImageScalingSize = New Size(20, 20)
        SsSearch.Items.AddRange(New ToolStripItem() {TsLblStations, TsLblListeners, ToolStripStatusLabel1, TsLblCaching, TsPbDownloadLogos})
        SsSearch.Location = New Point(0, 1748)
        SsSearch.Name = "SsSearch"
        SsSearch.Size = New Size(1449, 26)
        SsSearch.TabIndex = 3
        ' 
        ' TsLblStations
        ' 
        TsLblStations.Name = "TsLblStations"
        TsLblStations.Size = New Size(77, 20)
        TsLblStations.Text = "Stations: 0"
        ' 
        ' TsLblListeners
        ' 
        TsLblListeners.Name = "TsLblListeners"
        TsLblListeners.Size = New Size(81, 20)
        TsLblListeners.Text = "Listeners: 0"
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(0, 20)
        ' 
        ' TsLblCaching
        ' 
        TsLblCaching.Name = "TsLblCaching"
        TsLblCaching.Size = New Size(153, 20)
        TsLblCaching.Text = "ToolStripStatusLabel2"
        ' 
        ' TsPbDownloadLogos
        ' 
        TsPbDownloadLogos.AutoSize = False
        TsPbDownloadLogos.AutoToolTip = True
        TsPbDownloadLogos.Name = "TsPbDownloadLogos"
        TsPbDownloadLogos.Overflow = ToolStripItemOverflow.Always
        TsPbDownloadLogos.Size = New Size(500, 18)
        TsPbDownloadLogos.Style = ProgressBarStyle.Continuous
        TsPbDownloadLogos.Value = 100
        TsPbDownloadLogos.Visible = False
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(RbSearchRadioBrowser)
        Panel1.Controls.Add(PbLogo)
        Panel1.Controls.Add(RbSearchTuneIn)
        Panel1.Controls.Add(GbShoutCast)
        Panel1.Controls.Add(RbSearchShoutCast)
        Panel1.Controls.Add(RbSearchZendedor)
        Panel1.Controls.Add(Label3)
        Panel1.Controls.Add(txtFind)
        Panel1.Controls.Add(BtnSearch)
        Panel1.Location = New Point(13, 39)
        Panel1.Margin = New Padding(3, 4, 3, 4)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(1425, 245)
        Panel1.TabIndex = 5
        ' 
        ' RbSearchRadioBrowser
        ' 
        RbSearchRadioBrowser.AutoSize = True
        RbSearchRadioBrowser.Location = New Point(13, 156)
        RbSearchRadioBrowser.Margin = New Padding(3, 4, 3, 4)
        RbSearchRadioBrowser.Name = "RbSearchRadioBrowser"
        RbSearchRadioBrowser.Size = New Size(191, 24)
        RbSearchRadioBrowser.TabIndex = 16
        RbSearchRadioBrowser.Text = "Search on RadioBrowser"
        RbSearchRadioBrowser.UseVisualStyleBackColor = True
        ' 
        ' PbLogo
        ' 
        PbLogo.Location = New Point(606, 4)
        PbLogo.Margin = New Padding(3, 4, 3, 4)
        PbLogo.Name = "PbLogo"
        PbLogo.Size = New Size(158, 188)
        PbLogo.SizeMode = PictureBoxSizeMode.StretchImage
        PbLogo.TabIndex = 15
        PbLogo.TabStop = False
        ' 
        ' RbSearchTuneIn
        ' 
        RbSearchTuneIn.AutoSize = True
        RbSearchTuneIn.Location = New Point(13, 124)
        RbSearchTuneIn.Margin = New Padding(3, 4, 3, 4)
        RbSearchTuneIn.Name = "RbSearchTuneIn"
        RbSearchTuneIn.Size = New Size(143, 24)
        RbSearchTuneIn.TabIndex = 3
        RbSearchTuneIn.Text = "Search on TuneIn"
        RbSearchTuneIn.UseVisualStyleBackColor = True
        ' 
        ' GbShoutCast
        ' 
        GbShoutCast.Controls.Add(CbListeners)
        GbShoutCast.Controls.Add(Label4)
        GbShoutCast.Controls.Add(CbMediaType)
        GbShoutCast.Controls.Add(TbBitrate)
        GbShoutCast.Controls.Add(CbUseBitrate)
        GbShoutCast.Controls.Add(CbUseGenre)
        GbShoutCast.Controls.Add(Label2)
        GbShoutCast.Controls.Add(Label1)
        GbShoutCast.Controls.Add(CbGenreSec)
        GbShoutCast.Controls.Add(CbGenrePrim)
        GbShoutCast.Enabled = False
        GbShoutCast.Location = New Point(209, 4)
        GbShoutCast.Margin = New Padding(3, 4, 3, 4)
        GbShoutCast.Name = "GbShoutCast"
        GbShoutCast.Padding = New Padding(3, 4, 3, 4)
        GbShoutCast.Size = New Size(391, 188)
        GbShoutCast.TabIndex = 14
        GbShoutCast.TabStop = False
        GbShoutCast.Text = "ShoutCast options"
        ' 
        ' CbListeners
        ' 
        CbListeners.AutoSize = True
        CbListeners.Location = New Point(141, 128)
        CbListeners.Margin = New Padding(3, 4, 3, 4)
        CbListeners.Name = "CbListeners"
        CbListeners.Size = New Size(156, 24)
        CbListeners.TabIndex = 11
        CbListeners.Text = "Must have listeners"
        CbListeners.UseVisualStyleBackColor = True
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(331, 92)
        Label4.Name = "Label4"
        Label4.Size = New Size(40, 20)
        Label4.TabIndex = 8
        Label4.Text = "kbps"
        ' 
        ' CbMediaType
        ' 
        CbMediaType.FormattingEnabled = True
        CbMediaType.Items.AddRange(New Object() {"All", "MP3", "AAC"})
        CbMediaType.Location = New Point(9, 124)
        CbMediaType.Margin = New Padding(3, 4, 3, 4)
        CbMediaType.Name = "CbMediaType"
        CbMediaType.Size = New Size(127, 28)
        CbMediaType.TabIndex = 10
        ' 
        ' TbBitrate
        ' 
        TbBitrate.Location = New Point(246, 90)
        TbBitrate.Margin = New Padding(3, 4, 3, 4)
        TbBitrate.MaxLength = 3
        TbBitrate.Name = "TbBitrate"
        TbBitrate.Size = New Size(79, 27)
        TbBitrate.TabIndex = 9
        ' 
        ' CbUseBitrate
        ' 
        CbUseBitrate.AutoSize = True
        CbUseBitrate.Location = New Point(141, 91)
        CbUseBitrate.Margin = New Padding(3, 4, 3, 4)
        CbUseBitrate.Name = "CbUseBitrate"
        CbUseBitrate.Size = New Size(103, 24)
        CbUseBitrate.TabIndex = 8
        CbUseBitrate.Text = "Use bitrate"
        CbUseBitrate.UseVisualStyleBackColor = True
        ' 
        ' CbUseGenre
        ' 
        CbUseGenre.AutoSize = True
        CbUseGenre.Location = New Point(9, 90)
        CbUseGenre.Margin = New Padding(3, 4, 3, 4)
        CbUseGenre.Name = "CbUseGenre"
        CbUseGenre.Size = New Size(97, 24)
        CbUseGenre.TabIndex = 7
        CbUseGenre.Text = "Use genre"
        CbUseGenre.UseVisualStyleBackColor = True
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(200, 28)
        Label2.Name = "Label2"
        Label2.Size = New Size(76, 20)
        Label2.TabIndex = 3
        Label2.Text = "Sub genre"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(6, 28)
        Label1.Name = "Label1"
        Label1.Size = New Size(48, 20)
        Label1.TabIndex = 2
        Label1.Text = "Genre"
        ' 
        ' CbGenreSec
        ' 
        CbGenreSec.DropDownStyle = ComboBoxStyle.DropDownList
        CbGenreSec.Enabled = False
        CbGenreSec.FormattingEnabled = True
        CbGenreSec.Location = New Point(200, 52)
        CbGenreSec.Margin = New Padding(3, 4, 3, 4)
        CbGenreSec.Name = "CbGenreSec"
        CbGenreSec.Size = New Size(185, 28)
        CbGenreSec.TabIndex = 6
        ' 
        ' CbGenrePrim
        ' 
        CbGenrePrim.Enabled = False
        CbGenrePrim.FormattingEnabled = True
        CbGenrePrim.Location = New Point(9, 52)
        CbGenrePrim.Margin = New Padding(3, 4, 3, 4)
        CbGenrePrim.Name = "CbGenrePrim"
        CbGenrePrim.Size = New Size(185, 28)
        CbGenrePrim.TabIndex = 5
        ' 
        ' RbSearchShoutCast
        ' 
        RbSearchShoutCast.AutoSize = True
        RbSearchShoutCast.Enabled = False
        RbSearchShoutCast.Location = New Point(13, 91)
        RbSearchShoutCast.Margin = New Padding(3, 4, 3, 4)
        RbSearchShoutCast.Name = "RbSearchShoutCast"
        RbSearchShoutCast.Size = New Size(165, 24)
        RbSearchShoutCast.TabIndex = 2
        RbSearchShoutCast.Text = "Search on ShoutCast"
        RbSearchShoutCast.UseVisualStyleBackColor = True
        ' 
        ' RbSearchZendedor
        ' 
        RbSearchZendedor.AutoSize = True
        RbSearchZendedor.Checked = True
        RbSearchZendedor.Location = New Point(13, 64)
        RbSearchZendedor.Margin = New Padding(3, 4, 3, 4)
        RbSearchZendedor.Name = "RbSearchZendedor"
        RbSearchZendedor.Size = New Size(142, 24)
        RbSearchZendedor.TabIndex = 12
        RbSearchZendedor.TabStop = True
        RbSearchZendedor.Text = "Search on ZENDEDOR"
        RbSearchZendedor.UseVisualStyleBackColor = True
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(3, 4)
        Label3.Name = "Label3"
        Label3.Size = New Size(146, 20)
        Label3.TabIndex = 11
        Label3.Text = "Station name search:"
        ' 
        ' txtFind
        ' 
        txtFind.CharacterCasing = CharacterCasing.Lower
        txtFind.Location = New Point(4, 28)
        txtFind.Margin = New Padding(4, 5, 4, 5)
        txtFind.MaxLength = 128
        txtFind.Name = "txtFind"
        txtFind.Size = New Size(198, 27)
        txtFind.TabIndex = 1
        ' 
        ' BtnSearch
        ' 
        BtnSearch.Location = New Point(4, 196)
        BtnSearch.Margin = New Padding(3, 4, 3, 4)
        BtnSearch.Name = "BtnSearch"
        BtnSearch.Size = New Size(198, 45)
        BtnSearch.TabIndex = 4
        BtnSearch.Text = "&Search"
        BtnSearch.UseVisualStyleBackColor = True
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.ImageScalingSize = New Size(20, 20)
        MenuStrip1.Items.AddRange(New ToolStripItem() {TestToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(1449, 28)
        MenuStrip1.TabIndex = 6
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' TestToolStripMenuItem
        ' 
        TestToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {MnuStationShoutCastEnable, MnuStationDownloadLogos, ToolStripMenuItem1, MnuStationExit})
        TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        TestToolStripMenuItem.Size = New Size(70, 24)
        TestToolStripMenuItem.Text = "Station"
        ' 
        ' MnuStationShoutCastEnable
        ' 
        MnuStationShoutCastEnable.Name = "MnuStationShoutCastEnable"
        MnuStationShoutCastEnable.Size = New Size(268, 26)
        MnuStationShoutCastEnable.Text = "Check ShoutCast search"
        ' 
        ' MnuStationDownloadLogos
        ' 
        MnuStationDownloadLogos.Checked = True
        MnuStationDownloadLogos.CheckOnClick = True
        MnuStationDownloadLogos.CheckState = CheckState.Checked
        MnuStationDownloadLogos.Name = "MnuStationDownloadLogos"
        MnuStationDownloadLogos.Size = New Size(268, 26)
        MnuStationDownloadLogos.Text = "Download station logo's"
        MnuStationDownloadLogos.ToolTipText = "Download the station logo's when searching"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(265, 6)
        ' 
        ' MnuStationExit
        ' 
        MnuStationExit.Name = "MnuStationExit"
        MnuStationExit.ShortcutKeys = CType((Keys.Alt Or Keys.F4), Keys)
        MnuStationExit.Size = New Size(268, 26)
        MnuStationExit.Text = "Exit Station Search"
        ' 
        ' BgwScGenre
        ' 
        BgwScGenre.WorkerSupportsCancellation = True
        ' 
        ' BgwLogos
        ' 
        BgwLogos.WorkerReportsProgress = True
        BgwLogos.WorkerSupportsCancellation = True
        ' 
        ' FrmStationSearch
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1449, 1774)
        Controls.Add(Panel1)
        Controls.Add(SsSearch)
        Controls.Add(MenuStrip1)
        Controls.Add(LvStations)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = MenuStrip1
        Margin = New Padding(4, 5, 4, 5)
        Name = "FrmStationSearch"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Station Search"
        SsSearch.ResumeLayout(False)
        SsSearch.PerformLayout()
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(PbLogo, ComponentModel.ISupportInitialize).EndInit()
        GbShoutCast.ResumeLayout(False)
        GbShoutCast.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents LvStations As ListView
    Friend WithEvents Station As ColumnHeader
    Friend WithEvents Genre As ColumnHeader
    Friend WithEvents Listen As ColumnHeader
    Friend WithEvents Rate As ColumnHeader
    Friend WithEvents Type As ColumnHeader
    Friend WithEvents Loc As ColumnHeader
    Friend WithEvents SsSearch As StatusStrip
    Friend WithEvents Panel1 As Panel
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents TestToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnSearch As Button
    Friend WithEvents BgwScGenre As System.ComponentModel.BackgroundWorker
    Friend WithEvents txtFind As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents GbShoutCast As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents CbGenreSec As ComboBox
    Friend WithEvents CbGenrePrim As ComboBox
    Friend WithEvents RbSearchShoutCast As RadioButton
    Friend WithEvents RbSearchZendedor As RadioButton
    Friend WithEvents MnuStationShoutCastEnable As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents MnuStationExit As ToolStripMenuItem
    Friend WithEvents TsLblStations As ToolStripStatusLabel
    Friend WithEvents TsLblListeners As ToolStripStatusLabel
    Friend WithEvents TbBitrate As TextBox
    Friend WithEvents CbUseBitrate As CheckBox
    Friend WithEvents CbUseGenre As CheckBox
    Friend WithEvents CbMediaType As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents CbListeners As CheckBox
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents TsLblCaching As ToolStripStatusLabel
    Friend WithEvents RbSearchTuneIn As RadioButton
    Friend WithEvents PbLogo As PictureBox
    Friend WithEvents BgwLogos As System.ComponentModel.BackgroundWorker
    Friend WithEvents MnuStationDownloadLogos As ToolStripMenuItem
    Friend WithEvents TsPbDownloadLogos As ToolStripProgressBar
    Friend WithEvents RbSearchRadioBrowser As RadioButton
End Class
