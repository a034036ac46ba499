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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmStationSearch))
        Me.LvStations = New System.Windows.Forms.ListView()
        Me.Station = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Genre = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Listen = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Rate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Type = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Loc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SsSearch = New System.Windows.Forms.StatusStrip()
        Me.TsLblStations = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsLblListeners = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsLblCaching = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsPbDownloadLogos = New System.Windows.Forms.ToolStripProgressBar()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.RbSearchRadioBrowser = New System.Windows.Forms.RadioButton()
        Me.PbLogo = New System.Windows.Forms.PictureBox()
        Me.RbSearchTuneIn = New System.Windows.Forms.RadioButton()
        Me.GbShoutCast = New System.Windows.Forms.GroupBox()
        Me.CbListeners = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CbMediaType = New System.Windows.Forms.ComboBox()
        Me.TbBitrate = New System.Windows.Forms.TextBox()
        Me.CbUseBitrate = New System.Windows.Forms.CheckBox()
        Me.CbUseGenre = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CbGenreSec = New System.Windows.Forms.ComboBox()
        Me.CbGenrePrim = New System.Windows.Forms.ComboBox()
        Me.RbSearchShoutCast = New System.Windows.Forms.RadioButton()
        Me.RbSearchZendedor = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtFind = New System.Windows.Forms.TextBox()
        Me.BtnSearch = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuStationShoutCastEnable = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuStationDownloadLogos = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuStationExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.BgwScGenre = New System.ComponentModel.BackgroundWorker()
        Me.BgwLogos = New System.ComponentModel.BackgroundWorker()
        Me.SsSearch.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GbShoutCast.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LvStations
        '
        Me.LvStations.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Station, Me.Genre, Me.Listen, Me.Rate, Me.Type, Me.Loc})
        Me.LvStations.Enabled = False
        Me.LvStations.FullRowSelect = True
        Me.LvStations.HideSelection = False
        Me.LvStations.Location = New System.Drawing.Point(13, 312)
        Me.LvStations.Margin = New System.Windows.Forms.Padding(4)
        Me.LvStations.Name = "LvStations"
        Me.LvStations.ShowItemToolTips = True
        Me.LvStations.Size = New System.Drawing.Size(1424, 225)
        Me.LvStations.TabIndex = 1
        Me.LvStations.UseCompatibleStateImageBehavior = False
        Me.LvStations.View = System.Windows.Forms.View.Details
        '
        'Station
        '
        Me.Station.Text = "Station"
        Me.Station.Width = 200
        '
        'Genre
        '
        Me.Genre.Text = "Genre(s)"
        Me.Genre.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Genre.Width = 120
        '
        'Listen
        '
        Me.Listen.Text = "Listeners"
        Me.Listen.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Listen.Width = 120
        '
        'Rate
        '
        Me.Rate.Text = "Bitrate"
        Me.Rate.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Type
        '
        Me.Type.Text = "Type"
        Me.Type.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Loc
        '
        Me.Loc.Text = "Location"
        '
        'SsSearch
        '
        Me.SsSearch.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.SsSearch.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TsLblStations, Me.TsLblListeners, Me.ToolStripStatusLabel1, Me.TsLblCaching, Me.TsPbDownloadLogos})
        Me.SsSearch.Location = New System.Drawing.Point(0, 1393)
        Me.SsSearch.Name = "SsSearch"
        Me.SsSearch.Size = New System.Drawing.Size(1449, 26)
        Me.SsSearch.TabIndex = 3
        '
        'TsLblStations
        '
        Me.TsLblStations.Name = "TsLblStations"
        Me.TsLblStations.Size = New System.Drawing.Size(77, 20)
        Me.TsLblStations.Text = "Stations: 0"
        '
        'TsLblListeners
        '
        Me.TsLblListeners.Name = "TsLblListeners"
        Me.TsLblListeners.Size = New System.Drawing.Size(81, 20)
        Me.TsLblListeners.Text = "Listeners: 0"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 20)
        '
        'TsLblCaching
        '
        Me.TsLblCaching.Name = "TsLblCaching"
        Me.TsLblCaching.Size = New System.Drawing.Size(153, 20)
        Me.TsLblCaching.Text = "ToolStripStatusLabel2"
        '
        'TsPbDownloadLogos
        '
        Me.TsPbDownloadLogos.AutoSize = False
        Me.TsPbDownloadLogos.AutoToolTip = True
        Me.TsPbDownloadLogos.Name = "TsPbDownloadLogos"
        Me.TsPbDownloadLogos.Overflow = System.Windows.Forms.ToolStripItemOverflow.Always
        Me.TsPbDownloadLogos.Size = New System.Drawing.Size(500, 18)
        Me.TsPbDownloadLogos.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.TsPbDownloadLogos.Value = 100
        Me.TsPbDownloadLogos.Visible = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.RbSearchRadioBrowser)
        Me.Panel1.Controls.Add(Me.PbLogo)
        Me.Panel1.Controls.Add(Me.RbSearchTuneIn)
        Me.Panel1.Controls.Add(Me.GbShoutCast)
        Me.Panel1.Controls.Add(Me.RbSearchShoutCast)
        Me.Panel1.Controls.Add(Me.RbSearchZendedor)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.txtFind)
        Me.Panel1.Controls.Add(Me.BtnSearch)
        Me.Panel1.Location = New System.Drawing.Point(13, 31)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1425, 196)
        Me.Panel1.TabIndex = 5
        '
        'RbSearchRadioBrowser
        '
        Me.RbSearchRadioBrowser.AutoSize = True
        Me.RbSearchRadioBrowser.Location = New System.Drawing.Point(13, 125)
        Me.RbSearchRadioBrowser.Name = "RbSearchRadioBrowser"
        Me.RbSearchRadioBrowser.Size = New System.Drawing.Size(178, 20)
        Me.RbSearchRadioBrowser.TabIndex = 16
        Me.RbSearchRadioBrowser.Text = "Search on RadioBrowser"
        Me.RbSearchRadioBrowser.UseVisualStyleBackColor = True
        '
        'PbLogo
        '
        Me.PbLogo.Location = New System.Drawing.Point(606, 3)
        Me.PbLogo.Name = "PbLogo"
        Me.PbLogo.Size = New System.Drawing.Size(158, 150)
        Me.PbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PbLogo.TabIndex = 15
        Me.PbLogo.TabStop = False
        '
        'RbSearchTuneIn
        '
        Me.RbSearchTuneIn.AutoSize = True
        Me.RbSearchTuneIn.Location = New System.Drawing.Point(13, 99)
        Me.RbSearchTuneIn.Name = "RbSearchTuneIn"
        Me.RbSearchTuneIn.Size = New System.Drawing.Size(133, 20)
        Me.RbSearchTuneIn.TabIndex = 3
        Me.RbSearchTuneIn.Text = "Search on TuneIn"
        Me.RbSearchTuneIn.UseVisualStyleBackColor = True
        '
        'GbShoutCast
        '
        Me.GbShoutCast.Controls.Add(Me.CbListeners)
        Me.GbShoutCast.Controls.Add(Me.Label4)
        Me.GbShoutCast.Controls.Add(Me.CbMediaType)
        Me.GbShoutCast.Controls.Add(Me.TbBitrate)
        Me.GbShoutCast.Controls.Add(Me.CbUseBitrate)
        Me.GbShoutCast.Controls.Add(Me.CbUseGenre)
        Me.GbShoutCast.Controls.Add(Me.Label2)
        Me.GbShoutCast.Controls.Add(Me.Label1)
        Me.GbShoutCast.Controls.Add(Me.CbGenreSec)
        Me.GbShoutCast.Controls.Add(Me.CbGenrePrim)
        Me.GbShoutCast.Enabled = False
        Me.GbShoutCast.Location = New System.Drawing.Point(209, 3)
        Me.GbShoutCast.Name = "GbShoutCast"
        Me.GbShoutCast.Size = New System.Drawing.Size(391, 150)
        Me.GbShoutCast.TabIndex = 14
        Me.GbShoutCast.TabStop = False
        Me.GbShoutCast.Text = "ShoutCast options"
        '
        'CbListeners
        '
        Me.CbListeners.AutoSize = True
        Me.CbListeners.Location = New System.Drawing.Point(141, 102)
        Me.CbListeners.Name = "CbListeners"
        Me.CbListeners.Size = New System.Drawing.Size(143, 20)
        Me.CbListeners.TabIndex = 11
        Me.CbListeners.Text = "Must have listeners"
        Me.CbListeners.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(331, 74)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(37, 16)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "kbps"
        '
        'CbMediaType
        '
        Me.CbMediaType.FormattingEnabled = True
        Me.CbMediaType.Items.AddRange(New Object() {"All", "MP3", "AAC"})
        Me.CbMediaType.Location = New System.Drawing.Point(9, 99)
        Me.CbMediaType.Name = "CbMediaType"
        Me.CbMediaType.Size = New System.Drawing.Size(127, 24)
        Me.CbMediaType.TabIndex = 10
        '
        'TbBitrate
        '
        Me.TbBitrate.Location = New System.Drawing.Point(246, 72)
        Me.TbBitrate.MaxLength = 3
        Me.TbBitrate.Name = "TbBitrate"
        Me.TbBitrate.Size = New System.Drawing.Size(79, 22)
        Me.TbBitrate.TabIndex = 9
        '
        'CbUseBitrate
        '
        Me.CbUseBitrate.AutoSize = True
        Me.CbUseBitrate.Location = New System.Drawing.Point(141, 73)
        Me.CbUseBitrate.Name = "CbUseBitrate"
        Me.CbUseBitrate.Size = New System.Drawing.Size(94, 20)
        Me.CbUseBitrate.TabIndex = 8
        Me.CbUseBitrate.Text = "Use bitrate"
        Me.CbUseBitrate.UseVisualStyleBackColor = True
        '
        'CbUseGenre
        '
        Me.CbUseGenre.AutoSize = True
        Me.CbUseGenre.Location = New System.Drawing.Point(9, 72)
        Me.CbUseGenre.Name = "CbUseGenre"
        Me.CbUseGenre.Size = New System.Drawing.Size(92, 20)
        Me.CbUseGenre.TabIndex = 7
        Me.CbUseGenre.Text = "Use genre"
        Me.CbUseGenre.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(200, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Sub genre"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Genre"
        '
        'CbGenreSec
        '
        Me.CbGenreSec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbGenreSec.Enabled = False
        Me.CbGenreSec.FormattingEnabled = True
        Me.CbGenreSec.Location = New System.Drawing.Point(200, 42)
        Me.CbGenreSec.Name = "CbGenreSec"
        Me.CbGenreSec.Size = New System.Drawing.Size(185, 24)
        Me.CbGenreSec.TabIndex = 6
        '
        'CbGenrePrim
        '
        Me.CbGenrePrim.Enabled = False
        Me.CbGenrePrim.FormattingEnabled = True
        Me.CbGenrePrim.Location = New System.Drawing.Point(9, 42)
        Me.CbGenrePrim.Name = "CbGenrePrim"
        Me.CbGenrePrim.Size = New System.Drawing.Size(185, 24)
        Me.CbGenrePrim.TabIndex = 5
        '
        'RbSearchShoutCast
        '
        Me.RbSearchShoutCast.AutoSize = True
        Me.RbSearchShoutCast.Enabled = False
        Me.RbSearchShoutCast.Location = New System.Drawing.Point(13, 73)
        Me.RbSearchShoutCast.Name = "RbSearchShoutCast"
        Me.RbSearchShoutCast.Size = New System.Drawing.Size(153, 20)
        Me.RbSearchShoutCast.TabIndex = 2
        Me.RbSearchShoutCast.Text = "Search on ShoutCast"
        Me.RbSearchShoutCast.UseVisualStyleBackColor = True
        '
        'RbSearchZendedor
        '
        Me.RbSearchZendedor.AutoSize = True
        Me.RbSearchZendedor.Checked = True
        Me.RbSearchZendedor.Location = New System.Drawing.Point(13, 51)
        Me.RbSearchZendedor.Name = "RbSearchZendedor"
        Me.RbSearchZendedor.Size = New System.Drawing.Size(133, 20)
        Me.RbSearchZendedor.TabIndex = 12
        Me.RbSearchZendedor.TabStop = True
        Me.RbSearchZendedor.Text = "Search on ZENDEDOR"
        Me.RbSearchZendedor.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(132, 16)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Station name search:"
        '
        'txtFind
        '
        Me.txtFind.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        Me.txtFind.Location = New System.Drawing.Point(4, 22)
        Me.txtFind.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFind.MaxLength = 128
        Me.txtFind.Name = "txtFind"
        Me.txtFind.Size = New System.Drawing.Size(198, 22)
        Me.txtFind.TabIndex = 1
        '
        'BtnSearch
        '
        Me.BtnSearch.Location = New System.Drawing.Point(4, 157)
        Me.BtnSearch.Name = "BtnSearch"
        Me.BtnSearch.Size = New System.Drawing.Size(198, 36)
        Me.BtnSearch.TabIndex = 4
        Me.BtnSearch.Text = "&Search"
        Me.BtnSearch.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1449, 28)
        Me.MenuStrip1.TabIndex = 6
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuStationShoutCastEnable, Me.MnuStationDownloadLogos, Me.ToolStripMenuItem1, Me.MnuStationExit})
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(70, 24)
        Me.TestToolStripMenuItem.Text = "Station"
        '
        'MnuStationShoutCastEnable
        '
        Me.MnuStationShoutCastEnable.Name = "MnuStationShoutCastEnable"
        Me.MnuStationShoutCastEnable.Size = New System.Drawing.Size(268, 26)
        Me.MnuStationShoutCastEnable.Text = "Check ShoutCast search"
        '
        'MnuStationDownloadLogos
        '
        Me.MnuStationDownloadLogos.Checked = True
        Me.MnuStationDownloadLogos.CheckOnClick = True
        Me.MnuStationDownloadLogos.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MnuStationDownloadLogos.Name = "MnuStationDownloadLogos"
        Me.MnuStationDownloadLogos.Size = New System.Drawing.Size(268, 26)
        Me.MnuStationDownloadLogos.Text = "Download station logo's"
        Me.MnuStationDownloadLogos.ToolTipText = "Download the station logo's when searching"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(265, 6)
        '
        'MnuStationExit
        '
        Me.MnuStationExit.Name = "MnuStationExit"
        Me.MnuStationExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.MnuStationExit.Size = New System.Drawing.Size(268, 26)
        Me.MnuStationExit.Text = "Exit Station Search"
        '
        'BgwScGenre
        '
        Me.BgwScGenre.WorkerSupportsCancellation = True
        '
        'BgwLogos
        '
        Me.BgwLogos.WorkerReportsProgress = True
        Me.BgwLogos.WorkerSupportsCancellation = True
        '
        'FrmStationSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1449, 1419)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.SsSearch)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.LvStations)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FrmStationSearch"
        Me.Text = "Station Search"
        Me.SsSearch.ResumeLayout(False)
        Me.SsSearch.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PbLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GbShoutCast.ResumeLayout(False)
        Me.GbShoutCast.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
