' Compares the current user's favorite stations with those stored in another profile's SQLite
' file, showing each set in its own tree view. LoadUserProfile opens the profile database, starts
' a background worker that copies that profile's station ids into the shared station table, and
' fills both trees; the worker's completion fills them again. Selecting a node loads that
' station's full data, updates the info pane and records LastTreeView, which the play and
' add-to-favorites actions read. If the profile cannot be loaded, BUnload is set and the form
' closes itself once it is shown.
Imports TrayStreamerStationInfoPane

Public Class FrmProfileStations

    ''' <summary>
    ''' Read once when the form is built, then used both for window messages and for the form and
    ''' menu colors.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = modTS.GetUserTheme()
    Private ReadOnly ImgLst As New ImageList
    ''' <summary>
    ''' Owned by the form: the previous table is disposed whenever a new selection replaces it, and
    ''' again in FormClosed.
    ''' </summary>
    Private CurrentSelectedStation As DataTable ' the current selected station
    ''' <summary>
    ''' Full path of the profile's database file, built in LoadUserProfile.
    ''' </summary>
    Private UserProfile As String = ""
    ''' <summary>
    ''' Set when the profile file is missing or fails to open; the Shown handler closes the form, so
    ''' the close is put off until the form has been shown.
    ''' </summary>
    Private BUnload As Boolean = False
    ''' <summary>
    ''' Opened only the first time LoadUserProfile succeeds; while it is not Nothing, later calls
    ''' neither reopen it nor restart the worker.
    ''' </summary>
    Private dbUserProfile As Sqlite_in
    ''' <summary>
    ''' Tree that play and add-to-favorites act on; it is set by selection, double-click and the
    ''' Enter key.
    ''' </summary>
    Private LastTreeView As TreeView ' the last treeview something was selected on

#Region "Loading and unloading"

    ''' <summary>
    ''' DarkMode sees each message before the base window procedure handles it.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, Me.FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmProfileStations_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' same icon
        Icon = FrmMain.Icon

        ' font size
        ApplyFontSize(modTS.UserSettings.GetInteger("StationsFntSize", 8))
        ' Stored sizes fall back to 8 and 16; ApplyFontSize and ApplyIconSize also force any
        ' unsupported value back to those defaults.
        ApplyIconSize(modTS.UserSettings.GetInteger("StationsIcoSize", 16))

        ' initialize
        Me.TvStationsCurrentUser.Dock = DockStyle.Fill
        Me.TvStationsProfile.Dock = DockStyle.Fill
        ' The split container starts below the menu; the Resize handler then gives it the
        ' remaining client area.
        Me.SplitContainer1.Top = Me.MenuStrip1.Height

        ' info panel
        With Me.PaneInfo
            ' Pane visibility follows the menu check state, so the two stay in step from the
            ' start.
            .Visible = Me.MnuStationsInfoPane.Checked
            .Top = Me.MenuStrip1.Height
            .ClearLabels()
            .BoldHeaders = True
        End With

        ' go
        FrmProfileStations_Resize(Me, e)

        ' theme colors for the form and the menu
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(Me.FormTheme))
        DarkMode.ThemeMenuText(Me.MenuStrip1, DarkMode.IsDarkFor(Me.FormTheme))

    End Sub

    Private Sub FrmProfileStations_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Closing here rather than during loading lets LoadUserProfile flag failure early and
        ' leave the close until after Shown.
        If Me.BUnload Then
            Me.Close()
        End If
    End Sub

    Private Sub FrmProfileStations_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Not Me.CurrentSelectedStation Is Nothing Then Me.CurrentSelectedStation.Dispose()
        Me.ImgLst.Dispose()
    End Sub

    Private Sub FrmProfileStations_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' When the client area is no taller than the menu (a minimized window reports height 0),
        ' the split container would get a zero or negative height, so resizing is skipped.
        If Me.ClientSize.Height > Me.MenuStrip1.Height Then
            Me.SplitContainer1.Height = Me.ClientSize.Height - Me.MenuStrip1.Height
            Me.SplitContainer1.Width = Me.ClientSize.Width
        End If
    End Sub

    Public Sub LoadUserProfile(ProfileName As String)
        ' For example, profile name "work" gives StartupPath\ts_user_work.db.
        Me.UserProfile = IO.Path.Combine(Application.StartupPath, "ts_user_" & ProfileName & ".db")
        If Not IO.File.Exists(Me.UserProfile) Then
            LangBox.Show(ModLanguage.TF("Userprofile '{0}' doesn't exits. This window will be closed", ProfileName),
                "Profile file not found", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            ' No database is opened and the trees are not refreshed, so the form closes empty when
            ' shown.
            Me.BUnload = True
        Else

            ' open database
            Try
                If Me.dbUserProfile Is Nothing Then
                    ' The worker is started only together with the first open, and never while it
                    ' is already running.
                    Me.dbUserProfile = New Sqlite_in(Me.UserProfile, False)
                    Me.Text = ModLanguage.T("Profile manager: loaded profile ") & ProfileName
                    ' sync station table if not yet doing so
                    If Not Me.BgwGetStations.IsBusy Then Me.BgwGetStations.RunWorkerAsync()
                End If
            Catch ex As Exception
                modTS.Logging.WriteLine("Profile manager::LoadUserProfile" & Environment.NewLine & ex.ToString)
                Me.Text = ModLanguage.T("Profile manager: PROFILE ERROR")
                LangBox.Show("Something went wrong when trying to load the selected profile!", "",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Me.BUnload = True
                ' Leaving here skips RefreshFavorites, because the profile database could not be
                ' used.
                Exit Sub
            End Try

            ' refresh favourites from userprofile
            Me.RefreshFavorites()

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds both trees; it is called after loading a profile, after adding a favorite and when
    ''' the station sync finishes.
    ''' </summary>
    Public Sub RefreshFavorites()
        ' current user's favorites from dbuser
        ' selected profile's favorites from dbUserProfile
        Me.RefreshFavoritesView(Me.TvStationsCurrentUser, modTS.dbuser)
        Me.RefreshFavoritesView(Me.TvStationsProfile, Me.dbUserProfile)

    End Sub

    Private Sub RefreshFavoritesView(UseTreeview As TreeView, dbProfile As Sqlite_in)
        If UseTreeview Is Nothing Then Exit Sub
        ' get the favs
        UseTreeview.Nodes.Clear()
        If dbProfile Is Nothing Then
            Exit Sub
        End If

        Try
            UseTreeview.BeginUpdate()

            Using dt As DataTable = modTS.GetFavorites(dbProfile)
                ' Exiting here still disposes the table through Using and still runs EndUpdate
                ' through Finally.
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

                Using dv As New DataView(dt)
                    dv.Sort = "StationName ASC"
                    For i As Integer = 0 To dv.Count - 1
                        Dim Id As Integer = modTS.ColumnInt(dv.Item(i).Row, "id")
                        ' Rows with id 0 get no node.
                        If Id <> 0 Then
                            ' The tag is the StationId when positive, otherwise the negated row
                            ' id; for example StationId 0 with id 7 gives tag -7, so tags are
                            ' never 0.
                            Dim nd As New TreeNode(modTS.SafeStr(dv.Item(i)!StationName)) With {
                            .Tag = If(modTS.ColumnInt(dv.Item(i).Row, "StationId") > 0, modTS.ColumnInt(dv.Item(i).Row, "StationId"), Id * (-1))
                        }
                            UseTreeview.Nodes.Add(nd)
                            ' The icon is set after the node has been added to the tree.
                            modTS.SetNodeIcon(nd,
                                                 CType(modTS.ColumnInt(dv.Item(i).Row, "StationType"), StationStreamType),
                                                 modTS.ColumnInt(dv.Item(i).Row, "StationState"))
                        End If
                    Next
                End Using
            End Using

            UseTreeview.ExpandAll()
        Catch ex As Exception
            LangBox.Show("Refreshing your favorites gave an error: " & ex.Message, "Favorites refresh",
                                MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            modTS.Logging.DumpStringTofile(ex, "RefreshFavoritesView", "")
        Finally
            ' Pairs with BeginUpdate on every path, including the early exit and the error path.
            UseTreeview.EndUpdate()
        End Try
    End Sub

#End Region

#Region "Treeviews & Show infopane"

    Private Sub TvStationsCurrentUser_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TvStationsCurrentUser.AfterSelect
        Me.SelectNode(Me.TvStationsCurrentUser, e.Node, dbuser, False)
    End Sub

    Private Sub TvStationsProfile_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TvStationsProfile.AfterSelect
        Me.SelectNode(Me.TvStationsProfile, e.Node, Me.dbUserProfile, True)
    End Sub

    ''' <summary>
    ''' Db decides which database the station data is read from; IsProfileSide sets which context
    ''' menu actions are available.
    ''' </summary>
    Private Sub SelectNode(Tree As TreeView, Node As TreeNode, Db As Sqlite_in, IsProfileSide As Boolean)

        Me.LastTreeView = Tree

        ' safe
        Try
            ' Exiting inside the Try leaves the whole method, so the info pane keeps showing the
            ' previous station.
            If Node Is Nothing OrElse Not IsNumeric(Node.Tag) Then Exit Sub
            ' load
            If Not Me.CurrentSelectedStation Is Nothing Then
                Me.CurrentSelectedStation.Dispose()
            End If
            ' The previous table is disposed before it is replaced; the tag, which may be
            ' negative, is passed unchanged.
            Me.CurrentSelectedStation = modTS.GetAllStationData(CInt(Node.Tag), Db)
            ' Adding is offered only for profile nodes and removing only for the current user's
            ' nodes.
            Me.cmsFavoAdd.Enabled = IsProfileSide
            Me.cmsFavoRem.Enabled = Not IsProfileSide

        Catch ex As Exception
            ' Errors are only logged; InfoPane below still runs.
            modTS.Logging.WriteLine("ProfileStations::SelectNode: " & ex.ToString)
        End Try

        'show infopane
        Me.InfoPane()

    End Sub

    Private Sub TvStationsCurrentUser_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TvStationsCurrentUser.NodeMouseDoubleClick
        Me.LastTreeView = Me.TvStationsCurrentUser
        Me.PlaySelected()
    End Sub

    Private Sub TvStationsProfile_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TvStationsProfile.NodeMouseDoubleClick
        Me.LastTreeView = Me.TvStationsProfile
        Me.PlaySelected()
    End Sub

    Private Sub TvStations_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TvStationsCurrentUser.KeyPress, TvStationsProfile.KeyPress
        ' Enter plays the selected station in whichever tree raised the key press.
        If e.KeyChar = ChrW(Keys.Enter) Then
            ' Marking the key as handled suppresses the control's default handling of Enter.
            e.Handled = True
            Me.LastTreeView = TryCast(sender, TreeView)
            Me.PlaySelected()
        End If
    End Sub

#End Region

#Region "Context menu stuff"

    Private Sub CmsPlayStation_Click(sender As Object, e As EventArgs) Handles cmsPlayStation.Click
        Me.PlaySelected()
    End Sub

    Private Sub PlaySelected()
        ' Player stuff
        Try
            ' Needs a tree and a selected node with a numeric tag; otherwise nothing happens.
            If Me.LastTreeView Is Nothing OrElse Me.LastTreeView.SelectedNode Is Nothing Then Exit Sub
            If Not IsNumeric(Me.LastTreeView.SelectedNode.Tag) Then Exit Sub
            Dim id As Integer = CInt(Me.LastTreeView.SelectedNode.Tag)
            ' Only positive ids are checked against the local station list. Negative tags go
            ' straight to the player from the user's own tree only.
            If (id > 0 AndAlso Not modTS.IsInStations(id)) OrElse (id < 0 AndAlso Me.LastTreeView Is Me.TvStationsProfile) Then
                LangBox.Show("This station is not in your own list yet, add it to your favorites first.", "Play station",
                    MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If
            FrmMain.Player.Start(id)
        Catch ex As Exception
            modTS.Logging.WriteLine("cmsPlayStation: " & ex.ToString)
        End Try
    End Sub

    Private Sub CmsFavoAdd_Click(sender As Object, e As EventArgs) Handles cmsFavoAdd.Click
        Try
            If Me.LastTreeView Is Nothing OrElse Me.LastTreeView.SelectedNode Is Nothing Then Exit Sub
            If Not IsNumeric(Me.LastTreeView.SelectedNode.Tag) Then Exit Sub
            Dim id As Integer = CInt(Me.LastTreeView.SelectedNode.Tag)
            ' The favorites check runs before the sign check, so an id already present always gets
            ' this message first.
            If modTS.IsFavorite(id) Then
                LangBox.Show("That station is already in your favorites.", "Add to favorites",
                    MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If
            ' Only positive ids are copied; they are inserted as one row of StationId plus the
            ' current UTC Unix time into the current user's database, never into the profile's.
            If id <= 0 Then
                LangBox.Show("Only stations from the shared station list can be copied over for now.", "Add to favorites",
                    MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If
            ' insert into userprofile
            modTS.dbuser.Insert("tblFavoritesLink", "'StationId','InsertTime'", New Dictionary(Of Integer, List(Of String)) From {
                                           {0, New List(Of String) From {id.ToString, modTS.ToUnix(DateTime.UtcNow).ToString}}}, Nothing)
            ' and refresh favorites
            Me.RefreshFavorites()

        Catch ex As Exception
            ' Failures are logged only, and the trees are not refreshed.
            modTS.Logging.WriteLine("Add to favorites error: " & ex.ToString)
        End Try

    End Sub

#End Region

#Region "Info pane"

    Private Sub InfoPane()

        ' With no selection or an empty result, every pane field is blanked instead of keeping the
        ' previous station.
        If Me.CurrentSelectedStation Is Nothing OrElse Me.CurrentSelectedStation.Rows.Count = 0 Then
            With Me.PaneInfo
                .Stationname = ""
                .Stationtype = ""
                .Playtime = ""
                .Website = ""
                .StationLocation = ""
            End With
            Exit Sub
        End If

        Try
            ' Only the first row of the station data is shown.
            Dim dr As DataRow = Me.CurrentSelectedStation.Rows(0)
            With Me.PaneInfo
                .Stationname = modTS.SafeStr(dr.Item("StationName"))
                ' The numeric type is shown as its StationStreamType name in upper case.
                .Stationtype = (CType(modTS.ColumnInt(dr, "StationType"), StationStreamType)).ToString.ToUpperInvariant
                .Playtime = modInfo.Clock(modTS.ColumnInt(dr, "PlayTime"), True, True, False, False)
                .Website = modTS.SafeStr(dr.Item("wUrl"))
                .StationLocation = modTS.SafeStr(dr.Item("Location"))
            End With
        Catch ex As Exception
            modTS.Logging.WriteLine("ProfileStations::InfoPane: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and reads only the profile database plus the shared station data.
    ''' </summary>
    Private Sub BgwGetStations_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgwGetStations.DoWork

        If Not Me.dbUserProfile Is Nothing Then
            ' The filter keeps only positive, non-empty StationId values from the profile's last
            ' played list.
            Using dt As DataTable = Me.dbUserProfile.GetData("Select StationId from tblLastPlayed where StationId >0 and StationId<>''")
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    dbdata.InsertOrIgnore("tblStations", dt, Nothing)
                End If
            End Using
            ' The same copy is made for the profile's favorites, so stations it has only favorited
            ' are synced too.
            Using dt As DataTable = Me.dbUserProfile.GetData("Select StationId from tblFavoritesLink where StationId >0 and StationId<>''")
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    dbdata.InsertOrIgnore("tblStations", dt, Nothing)
                End If
            End Using
            ' The station list is updated once, after both copies.
            modTS.UpdateStations(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the thread that started it, so the trees can be rebuilt
    ''' directly here.
    ''' </summary>
    Private Sub BgwGetStations_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgwGetStations.RunWorkerCompleted
        If Not e.Error Is Nothing Then
            modTS.Logging.WriteLine("ProfileStations::BgwGetStations: " & e.Error.ToString)
            Me.Text = ModLanguage.T("Profile manager: could not sync the station list")
        End If
        ' Refreshing runs even after an error, so the trees always show whatever data is now
        ' available.
        Me.RefreshFavorites()
    End Sub

#End Region

#Region "Settings"

    Private Sub MnuSettingsFontSize_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize8.Click,
        mnuSettingsFontSize10.Click, mnuSettingsFontSize12.Click, mnuSettingsFontSize14.Click, mnuSettingsFontSize16.Click
        ' Starts at 8, which covers the 8-point menu item without a separate check.
        Dim Size As Integer = 8
        If sender Is Me.mnuSettingsFontSize10 Then Size = 10
        If sender Is Me.mnuSettingsFontSize12 Then Size = 12
        If sender Is Me.mnuSettingsFontSize14 Then Size = 14
        If sender Is Me.mnuSettingsFontSize16 Then Size = 16
        Me.ApplyFontSize(Size)
    End Sub

    Private Sub ApplyFontSize(Size As Integer)
        ' Any size other than 10, 12, 14 or 16 is forced to 8, whether it comes from settings or
        ' the menu.
        Select Case Size
            Case 10, 12, 14, 16 'just do these
            Case Else : Size = 8
        End Select

        Dim currentUserFont = Me.TvStationsCurrentUser.Font
        Dim currentProfileFont = Me.TvStationsProfile.Font

        ' A font that is the parent's ambient font is shared, so it must not be disposed here.
        Dim currentUserFontIsShared As Boolean =
            (Not Me.TvStationsCurrentUser.Parent Is Nothing AndAlso currentUserFont Is Me.TvStationsCurrentUser.Parent.Font)
        Dim currentProfileFontIsShared As Boolean =
            (Not Me.TvStationsProfile.Parent Is Nothing AndAlso currentProfileFont Is Me.TvStationsProfile.Parent.Font)

        ' New fonts are assigned before the old ones are disposed, so a tree never keeps a
        ' disposed font.
        Me.TvStationsCurrentUser.Font = New Font(currentUserFont.Name, Size)
        Me.TvStationsProfile.Font = New Font(currentProfileFont.Name, Size)

        If Not currentUserFont Is Nothing AndAlso Not currentUserFontIsShared Then
            currentUserFont.Dispose()
        End If
        ' If both trees held the same font object, it is disposed only once.
        If Not currentProfileFont Is Nothing AndAlso Not currentProfileFontIsShared AndAlso
                Not currentProfileFont Is currentUserFont Then
            currentProfileFont.Dispose()
        End If
        ' update checks
        Me.mnuSettingsFontSize8.Checked = (Size = 8)
        Me.mnuSettingsFontSize10.Checked = (Size = 10)
        Me.mnuSettingsFontSize12.Checked = (Size = 12)
        Me.mnuSettingsFontSize14.Checked = (Size = 14)
        Me.mnuSettingsFontSize16.Checked = (Size = 16)
    End Sub

    Private Sub MnuSettingsIconSize_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize16.Click,
        mnuSettingsIconSize32.Click, mnuSettingsIconSize48.Click
        ' Starts at 16, which covers the 16-pixel menu item.
        Dim Size As Integer = 16
        If sender Is Me.mnuSettingsIconSize32 Then Size = 32
        If sender Is Me.mnuSettingsIconSize48 Then Size = 48
        Me.ApplyIconSize(Size)
    End Sub

    Private Sub ApplyIconSize(Size As Integer)
        ' Any size other than 32 or 48 is forced to 16.
        Select Case Size
            Case 32, 48
            Case Else : Size = 16
        End Select
        ' icon size
        Me.mnuSettingsIconSize16.Checked = (Size = 16)
        Me.mnuSettingsIconSize32.Checked = (Size = 32)
        Me.mnuSettingsIconSize48.Checked = (Size = 48)
        ' Both trees are loaded at the same size from ImageList128 into the shared ImgLst,
        ' matching the current light or dark theme.
        LoadImagesWithSize(New Size(Size, Size), Me.ImageList128, Me.ImgLst, Me.TvStationsCurrentUser,
                           DarkMode.IsDarkFor(Me.FormTheme))
        LoadImagesWithSize(New Size(Size, Size), Me.ImageList128, Me.ImgLst, Me.TvStationsProfile,
                           DarkMode.IsDarkFor(Me.FormTheme))
    End Sub

    Private Sub MnuStationsInfoPane_Click(sender As Object, e As EventArgs) Handles MnuStationsInfoPane.Click
        Me.MnuStationsInfoPane.Checked = Not Me.MnuStationsInfoPane.Checked
        Me.PaneInfo.Visible = Me.MnuStationsInfoPane.Checked
        ' The pane's panel is collapsed when it is hidden, and the resize call then lays out the
        ' split container again.
        SplitContainer2.Panel1Collapsed = Not Me.MnuStationsInfoPane.Checked
        FrmProfileStations_Resize(Me, e)
    End Sub

#End Region


End Class
