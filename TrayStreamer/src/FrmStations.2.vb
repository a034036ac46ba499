' Shows the station catalogue as a tree and drives the station actions from it. The Favorites
' branch sits at root index 0 and Last Played at index 1, followed by one branch per group read
' from dbdata. Station nodes carry a numeric Tag: the StationId, or the negated link id for
' favorites. Branch nodes have no Tag, and the handlers use IsNumeric on Tag to tell them apart.
' Selecting a node caches its row in CurrentSelectedStation, which the context-menu handlers reuse
' to play, report, edit, favorite or restart it. Font and icon sizes are restored on load and
' saved on closing with the window geometry.
Imports System.ComponentModel

Public Class FrmStations
    ''' <summary>
    ''' FrmStations_Closing reads this to decide whether FrmStationSearch must be closed as well.
    ''' </summary>
    Public SearchShowed As Boolean = False ' Switch to check if search form is open, no need to show it again if it has focus.
    Private LastPlayedShowed As Boolean = False 'Last played screen is not shown
    ''' <summary>
    ''' Rows come from GetAllStationData for the selected node, and every handler reads only
    ''' Rows(0). Handlers that open dialogs able to change station data set it back to Nothing, so
    ''' the next use reads it again.
    ''' </summary>
    Private CurrentSelectedStation As DataTable
    ''' <summary>
    ''' LoadImagesWithSize fills this at the chosen icon size, and its image width is saved as
    ''' StationsIcoSize on closing.
    ''' </summary>
    Private ImgLst As New ImageList
    ''' <summary>
    ''' TvStations_AfterSelect reads and clears this flag. While it is set, reselecting the same
    ''' node reloads its row instead of taking the early exit.
    ''' </summary>
    Private NeedsUpdate As Boolean = False 'Flag that the station has been added/removed from favorites and needs and refresh, checked in TvStations_NodeMouseClick
    ''' <summary>
    ''' BtnFind_Click resets this to zero before each search, and FindRecursive adds one for every
    ''' matching node.
    ''' </summary>
    Private iFinder As Integer = 0 ' For counting the number of finds 
    ''' <summary>
    ''' Tag of the node last loaded by TvStations_AfterSelect. Together with the cached row and
    ''' NeedsUpdate, it lets a reselection of the same node skip the database read.
    ''' </summary>
    Private LastNodeTag As Integer

    ''' <summary>
    ''' Every window message passes through DarkMode.WndProc with the user theme before the base
    ''' form handles it.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, GetUserTheme)
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree and keeps reload and find disabled while it runs. At the end it
    ''' turns reload, find and update back on, including mnuStationsUpdate, which the callers
    ''' disable before calling here. The two fixed roots must be added before RefreshFavorites and
    ''' LoadLastPlayed run, because those write into Nodes(0) and Nodes(1).
    ''' </summary>
    Private Sub LoadLists()
        mnuStationsReload.Enabled = False
        mnuEditFind.Enabled = False
        gbFind.Enabled = False
        Try
            ' Clearing first keeps the root indexes fixed: Favorites at 0, Last Played at 1, and
            ' groups from 2 onward.
            tvStations.Nodes.Clear()
            tvStations.Nodes.Add(New TreeNode("Favorites"))
            SetNodeIcon(tvStations.Nodes.Item(0), StationStreamType.playlist, 1)
            RefreshFavorites()
            tvStations.Nodes.Add(New TreeNode("Last Played"))
            SetNodeIcon(tvStations.Nodes.Item(1), StationStreamType.playlist, 1)
            LoadLastPlayed()

            Dim GroupIndex As Integer = tvStations.Nodes.Count - 1

            Try
                ' Groups come back sorted by name, so their branches follow the two fixed roots
                ' alphabetically.
                Using dtGroups As DataTable = dbdata.GetData("select GroupName, GroupId FROM tblGroups ORDER BY GroupName ASC")
                    If dtGroups.Rows.Count = 0 Then
                        ' With no groups the tree keeps only the two fixed roots. Leaving the
                        ' Using block by GoTo still disposes the table.
                        GoTo skiploop
                    End If

                    For LoopGroup As Integer = 0 To dtGroups.Rows.Count - 1
                        Dim CurrentGroupId As Integer = dtGroups.Rows(LoopGroup)("GroupId")
                        With tvStations
                            .Nodes.Add(New TreeNode(dtGroups.Rows(LoopGroup)("GroupName")))
                            ' Each new group node is the last root, so Count - 1 is its index. For
                            ' example, the first group lands at 2 and the second at 3.
                            GroupIndex = .Nodes.Count - 1
                            SetNodeIcon(.Nodes.Item(GroupIndex), StationStreamType.playlist, 1)
                            ' Stations of the current group are joined through tblGroupStation and
                            ' sorted by name.
                            Using dtStations As DataTable = dbdata.GetData("SELECT s.* FROM tblGroupStation AS gs INNER JOIN tblStations AS s ON s.StationId=gs.StationId WHERE gs.GroupId=" & dtGroups.Rows(LoopGroup).Item("GroupId") & " ORDER BY s.StationName ASC")
                                For LoopStation As Integer = 0 To dtStations.Rows.Count - 1
                                    .Nodes.Item(GroupIndex).Nodes.Add(New TreeNode(dtStations.Rows(LoopStation)("StationName")))
                                    ' The station just added is the last child, so Count - 1
                                    ' addresses it. Its Tag becomes StationId, which later
                                    ' handlers test with IsNumeric to tell stations from branch
                                    ' nodes.
                                    .Nodes.Item(GroupIndex).Nodes.Item(.Nodes.Item(GroupIndex).Nodes.Count - 1).Tag = dtStations.Rows(LoopStation)("StationId")
                                    ' The icon is picked from the row's stream type and state,
                                    ' while branch nodes always use the playlist icon with state
                                    ' 1.
                                    SetNodeIcon(.Nodes.Item(GroupIndex).Nodes.Item(.Nodes.Item(GroupIndex).Nodes.Count - 1),
                                        dtStations.Rows(LoopStation)("StationType"), dtStations.Rows(LoopStation)("StationState"))
                                Next
                            End Using
                        End With
                    Next
                    dtGroups.Dispose()
                End Using
            Catch ex As Exception
                MessageBox.Show("Loading the stations and groups gave me an error" & Environment.NewLine & ex.Message,
                                "Stations loading Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Logging.WriteLine("LoadLists(): " & ex.ToString)
            End Try
' This label is reached both when there are no groups and after the group loop finishes.
skiploop:
            tvStations.Nodes.Item(0).Expand()

        Catch ex As Exception
            MessageBox.Show("Loading the stations and groups gave me an error" & Environment.NewLine & ex.Message,
                            "Stations loading Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Logging.WriteLine("LoadLists(): " & ex.ToString)
        End Try

        ' The menus are turned back on whether or not loading failed, since neither catch block
        ' leaves the method.
        mnuEditFind.Enabled = True
        gbFind.Enabled = True
        mnuStationsReload.Enabled = True
        mnuStationsUpdate.Enabled = True
    End Sub
    ''' <summary>
    ''' Walks every group, calling StationListbyGroup with pbStations as its progress bar, then
    ''' calls UpdateStations and rebuilds the tree. If anything throws, the tree is still rebuilt,
    ''' and LoadLists re-enables the menus that MnuStationsUpdate_Click turned off.
    ''' </summary>
    Public Sub LoadNewGroups()
        lblGroup.Text = "Getting an update from the server, this can take a while!"
        gbUpdateInfo.Visible = True
        ' The work runs on the UI thread, so the panel is repainted explicitly before the long
        ' loop starts.
        gbUpdateInfo.Refresh()
        lblGroup.Refresh()
        Try

            Using dtGroups As DataTable = dbdata.GetData("SELECT GroupId,GroupName FROM tblGroups")
                If dtGroups.Rows.Count > 0 Then
                    ' The bar runs from 0 to the group count, and its value is the loop index.
                    ' With 5 groups it shows 0 to 4, so it never reaches its maximum.
                    pbGroups.Maximum = dtGroups.Rows.Count
                    pbGroups.Minimum = 0
                    pbGroups.Value = 0
                    For LoopGroups As Integer = 0 To dtGroups.Rows.Count - 1
                        lblGroup.Text = "Updating group: " & dtGroups.Rows(LoopGroups).Item("GroupName")
                        lblGroup.Refresh()
                        pbGroups.Value = LoopGroups
                        pbGroups.Refresh()
                        ' DoEvents lets the form repaint and handle input between groups while the
                        ' loop blocks the UI thread.
                        Application.DoEvents()
                        StationListbyGroup(dtGroups.Rows(LoopGroups).Item("GroupId"), pbStations)
                    Next
                End If
            End Using
            ' This runs only after every group has gone through StationListbyGroup, and before the
            ' tree is rebuilt.
            UpdateStations(Nothing)
            LoadLists()
        Catch ex As Exception
            Logging.WriteLine("Load new groups error: " & Environment.NewLine & ex.Message)
            MessageBox.Show("Getting the update from the server gave me an error" & Environment.NewLine & ex.Message,
                            "Update stations and groups", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Rebuilding here also re-enables reload and update, which would otherwise stay off
            ' after a failed update.
            LoadLists()
        End Try
        gbUpdateInfo.Visible = False
    End Sub
    ''' <summary>
    ''' Rebuilds only the Favorites branch, so it needs the root node at index 0 to exist already.
    ''' Each node's Tag is the favorite link id negated: link id 7 becomes Tag -7, and
    ''' CmsFavoRem_Click and CmsRestartStation_Click negate it back to find the link row.
    ''' </summary>
    Public Sub RefreshFavorites()
        tvStations.Nodes.Item(0).Nodes.Clear()
        Try
            Using dvFavorites As New DataView(GetFavorites(dbuser))
                ' With no favorites the branch is left empty after the clear, and Exit Sub still
                ' disposes the view.
                If dvFavorites.Count = 0 Then
                    Exit Sub
                End If
                dvFavorites.Sort = "StationName ASC"
                For loopfav As Integer = 0 To dvFavorites.Count - 1
                    Try
                        ' ToString turns a DBNull name into an empty string, so rows without a
                        ' name are skipped rather than added as blank nodes.
                        If String.IsNullOrEmpty(dvFavorites.Item(loopfav)("StationName").ToString) Then
                            Continue For
                        End If
                        With tvStations
                            .Nodes.Item(0).Nodes.Add(New TreeNode(dvFavorites.Item(loopfav)("StationName")))
                            .Nodes.Item(0).Nodes.Item(.Nodes.Item(0).Nodes.Count - 1).Tag = dvFavorites.Item(loopfav)("id") * -1
                            SetNodeIcon(.Nodes.Item(0).Nodes.Item(.Nodes.Item(0).Nodes.Count - 1),
                                        dvFavorites.Item(loopfav)("StationType"), dvFavorites.Item(loopfav)("StationState"))
                        End With
                    Catch ex As Exception
                        Continue For
                    End Try
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show("Refreshing the favorites gave an error: " & ex.Message,
                            "Favorites refresh", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logging.WriteLine("RefreshFavorites: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the Last Played branch at root index 1, newest first. Each row's StationId is
    ''' resolved through GetAllStationData, and the node takes the StationId that lookup returns as
    ''' its Tag.
    ''' </summary>
    Private Sub LoadLastPlayed()

        Try
            tvStations.Nodes.Item(1).Nodes.Clear()
            Using dtLstPlayed As DataTable = dbuser.GetData("SELECT * FROM tblLastPlayed ORDER BY LastPlayTime DESC ")
                If dtLstPlayed.Rows.Count = 0 Then
                    Exit Sub
                End If
                For loopStation As Integer = 0 To dtLstPlayed.Rows.Count - 1
                    Try
                        Dim drCurStation As DataTable = GetAllStationData(dtLstPlayed.Rows(loopStation)("StationId"))
                        ' A station that no longer resolves, or has no name, is left out. An empty
                        ' result table makes Rows(0) throw, so that case lands in the catch below.
                        If drCurStation Is Nothing OrElse String.IsNullOrEmpty(drCurStation.Rows(0).Item("StationName").ToString) Then
                            Continue For
                        End If
                        With tvStations
                            .Nodes.Item(1).Nodes.Add(New TreeNode(drCurStation.Rows(0).Item("StationName")))
                            .Nodes.Item(1).Nodes.Item(.Nodes.Item(1).Nodes.Count - 1).Tag = drCurStation.Rows(0).Item("StationId")
                            SetNodeIcon(.Nodes.Item(1).Nodes.Item(.Nodes.Item(1).Nodes.Count - 1),
                                        drCurStation.Rows(0)("StationType"), drCurStation.Rows(0)("StationState"))
                        End With
                    Catch ex As Exception
                        Logging.WriteLine("LoadLastPlayed Error:" & ex.ToString)
                        ' Only rows whose StationId is 0 are deleted from tblLastPlayed after a
                        ' failure. Other failing rows are logged and kept for the next load.
                        If dtLstPlayed.Rows(loopStation).Item("StationId") = 0 Then
                            dbuser.Delete("tblLastPlayed", "StationId=" & dtLstPlayed.Rows(loopStation)("StationId"))
                            Logging.WriteLine("Deleted #" & dtLstPlayed.Rows(loopStation).Item("StationId") & " from tblLastPlayed")
                        End If
                        Continue For
                    End Try
                Next
                dtLstPlayed.Dispose()
            End Using

        Catch ex As Exception
            MessageBox.Show("Loading the stations and groups gave me an error" & Environment.NewLine & ex.Message,
                            "Stations loading Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Logging.WriteLine("LoadLastPlayed: " & ex.ToString)
        End Try
    End Sub

    Private Sub BtnFindClose_Click(sender As Object, e As EventArgs) Handles btnFindClose.Click
        gbFind.Hide()
    End Sub

    ''' <summary>
    ''' Restores window geometry, font size and icon size by calling the same menu handlers the user
    ''' would click, then loads the tree and offers to import older files.
    ''' </summary>
    Private Sub FrmStations_Load(sender As Object, e As EventArgs) Handles Me.Load
        SetWindowSize(UserSettings.GetValue("StationsWnd"), Me, True)
        ' Only 10, 12, 14 and 16 are recognised. Any other stored value, for example 11, falls
        ' back to 8.
        Select Case CType(UserSettings.GetValue("StationsFntSize"), Integer)
            Case 10
                MnuSettingsFontSize10_Click(Me, e)
            Case 12
                MnuSettingsFontSize12_Click(Me, e)
            Case 14
                MnuSettingsFontSize14_Click(Me, e)
            Case 16
                MnuSettingsFontSize16_Click(Me, e)
            Case Else
                MnuSettingsFontSize8_Click(Me, e)
        End Select
        ' Only 32 and 48 are recognised, and anything else gives 16. Each icon handler calls
        ' LoadLists, so the tree is built here and then again by MnuStationsReload_Click below.
        Select Case CInt(UserSettings.GetValue("StationsIcoSize"))
            Case 32
                MnuSettingsIconSize32_Click(Me, e)
            Case 48
                MnuSettingsIconSize48_Click(Me, e)
            Case Else
                MnuSettingsIconSize16_Click(Me, e)
        End Select
        Me.Icon = FrmMain.Icon ' Set an icon through onto station screen for aestwetic reasons
        PaneInfo.BoldHeaders = True
        ' (Re)Load the stations
        MnuStationsReload_Click(Me, e)
        ' Next you should check if there are any files that are still in an older format

        ' Did the user have groups from a previous version? We will help him to add them here so he don't need to recreate them all manually.
        Dim files As List(Of String) = CheckFiles()
        ' When old group files are found, the user can import them through FirstRunFoundOldFiles,
        ' which opens FrmGroups with the list.
        If files.Count > 0 Then
            If MessageBox.Show("Old group file(s) found, you want to try to add them manualy", "Old group files.",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                FirstRunFoundOldFiles(files)
            End If
        End If
        files.Clear()

        'Did the user have a favourites file? Will want to try to import them as it did not exist anymore.
        If IO.File.Exists(IO.Path.Combine(Application.StartupPath(), "favourites.xml")) Then
            ' A favourites.xml file in the startup folder opens frmOldFavorites without waiting
            ' for it to close.
            If MessageBox.Show("Found favourites file, try to import?", "Favourites file found",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                frmOldFavorites.Show()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Running the resize logic once the form is shown lays out the controls with the final client
    ''' size.
    ''' </summary>
    Private Sub FrmStations_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        FrmStations_Resize(Me, e)
    End Sub

    ''' <summary>
    ''' Docks the find box at the top right of the tree and centres the update panel horizontally
    ''' over it, both just below the menu. The info pane gets a third of the width and the tree the
    ''' rest.
    ''' </summary>
    Private Sub FrmStations_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        gbFind.Top = MenuStrip1.Height
        gbFind.Left = tvStations.Size.Width - gbFind.Width - 5
        gbUpdateInfo.Top = MenuStrip1.Height
        gbUpdateInfo.Left = tvStations.Size.Width / 2 - gbUpdateInfo.Width / 2
        ' The Double result is converted to Integer. For example, a client width of 905 gives a
        ' pane width of (905 - 5) / 3 = 300 and a tree width of 905 - 300 - 5 = 600.
        PaneInfo.Size = New Size((ClientRectangle.Width - 5) / 3, ClientSize.Height)
        tvStations.Size = New Size(ClientRectangle.Width - PaneInfo.Width - 5, ClientSize.Height)
    End Sub

    ''' <summary>
    ''' Saves the window geometry, font size and icon size for the next session, then has FrmMain
    ''' reload its station menus and turns mnuStations and mnuLastPlayed back on.
    ''' </summary>
    Private Sub FrmStations_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Clean up
        If SearchShowed Then FrmStationSearch.Close()
        'On excit we want to save them, so they can be restored for next session
        UserSettings.SetValue("StationsWnd", String.Join(",", CStr(Me.Location.X), CStr(Me.Location.Y), CStr(Me.Size.Width), CStr(Me.Size.Height), CStr(Me.WindowState)))
        ' On load this value picks the matching font-size handler, so a size outside the menu's
        ' choices comes back as 8.
        UserSettings.SetValue("StationsFntSize", tvStations.Font.Size)
        UserSettings.SetValue("StationsIcoSize", CType(ImgLst.ImageSize.Width, Integer))
        FrmMain.LoadStationMenus() 'Reload everything on menuStations because we migth have refreshed en got new stations
        FrmMain.mnuStations.Enabled = True
        FrmMain.mnuLastPlayed.Enabled = True
    End Sub

    ''' <summary>
    ''' The find button is enabled only with at least 4 characters, so typing "roc" leaves it
    ''' disabled. Enter starts a search only while the button is enabled, and Escape hides the find
    ''' box.
    ''' </summary>
    Private Sub TxtFind_KeyUp(sender As Object, e As KeyEventArgs) Handles txtFind.KeyUp
        If txtFind.TextLength < 4 Then
            btnFind.Enabled = False
        Else
            btnFind.Enabled = True
        End If
        If (btnFind.Enabled And e.KeyCode = Keys.Enter) Then
            BtnFind_Click(Me, e)
        ElseIf e.KeyCode = Keys.Escape Then
            gbFind.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Lowercasing the search text makes the match case-insensitive, because FindRecursive
    ''' lowercases each node's text before comparing. BeginUpdate holds repaints while the old
    ''' highlighting is cleared and the new matches are coloured.
    ''' </summary>
    Private Sub BtnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        If txtFind.TextLength < 4 Then Return
        txtFind.Text = txtFind.Text.ToLower
        If CbxSearchOnline.Checked Then
            FrmStationSearch.Show()
            FrmStationSearch.FindStationOnCDPC(txtFind.Text)
        End If
        tvStations.BeginUpdate()
        For Each node As TreeNode In tvStations.Nodes
            ClearRecursive(node)
        Next
        iFinder = 0
        FindByText()
        ' With no hits the label shows zero results.
        If iFinder > 0 Then
            ' One match gives "Found 1 result" and three give "Found 3 results".
            lblResults.Text = "Found " & iFinder & " result" & If(iFinder = 1, "", "s")
        Else
            lblResults.Text = "Results: 0"
        End If
        tvStations.EndUpdate()
        tvStations.Refresh()

    End Sub

    ''' <summary>
    ''' Only the children of each root are tested, so root labels such as Favorites or a group name
    ''' never count as matches.
    ''' </summary>
    Private Sub FindByText()
        For Each tNode As TreeNode In tvStations.Nodes
            FindRecursive(tNode)
        Next
    End Sub

    Private Sub FindRecursive(tNode As TreeNode)
        ' An empty search text whitens the tree and stops without counting anything. BtnFind_Click
        ' requires at least 4 characters before calling here.
        If txtFind.Text = "" Then
            tvStations.BackColor = Color.White
            Return
        End If
        For Each treeNode As TreeNode In tNode.Nodes
            ' EnsureVisible expands the parent branches so each highlighted match can be seen.
            If treeNode.Text.ToLower.Contains(txtFind.Text) Then
                iFinder += 1
                treeNode.BackColor = Color.RosyBrown
                treeNode.EnsureVisible()
            End If
            ' The recursion walks every depth and counts each node on its own. A station listed
            ' under both Favorites and a group therefore counts as two results.
            FindRecursive(treeNode)
        Next
    End Sub
    ''' <summary>
    ''' Resets the background of every descendant of the given node, but not the node itself,
    ''' matching what FindRecursive colours.
    ''' </summary>
    Private Sub ClearRecursive(treeNode As TreeNode)
        For Each tn As TreeNode In treeNode.Nodes
            tn.BackColor = Color.White
            ClearRecursive(tn)
        Next
    End Sub

    Private Sub MnuStationsExit_Click(sender As Object, e As EventArgs) Handles mnuStationsExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Disables reload and update before rebuilding the tree, and LoadLists turns them back on when
    ''' it finishes.
    ''' </summary>
    Public Sub MnuStationsReload_Click(sender As Object, e As EventArgs) Handles mnuStationsReload.Click
        mnuStationsReload.Enabled = False
        mnuStationsUpdate.Enabled = False
        LoadLists()
    End Sub

    ''' <summary>
    ''' Runs the server update only after the user confirms, and disables the same menus as a reload
    ''' while it runs.
    ''' </summary>
    Private Sub MnuStationsUpdate_Click(sender As Object, e As EventArgs) Handles mnuStationsUpdate.Click
        If MessageBox.Show("This will update all the stations and groups from the server, this can take a while. Will you like to wait?",
                           "Update stations and groups",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub
        mnuStationsReload.Enabled = False
        mnuStationsUpdate.Enabled = False
        LoadNewGroups()
    End Sub

    ''' <summary>
    ''' The default FrmGroups instance is disposed after the dialog, so the next use starts with a
    ''' fresh form. The cached station is dropped because the dialog may change station data.
    ''' </summary>
    Private Sub MnuStationsARlists_Click(sender As Object, e As EventArgs) Handles mnuStationsARlists.Click
        FrmGroups.ShowDialog()
        FrmGroups.Dispose()
        CurrentSelectedStation = Nothing
    End Sub

    Private Sub MnuStationsTru_Click(sender As Object, e As EventArgs) Handles mnuStationsTru.Click
        tvStations.CollapseAll()
    End Sub

    ''' <summary>
    ''' Disposing the default instance after the modal dialog makes the next add start with empty
    ''' fields.
    ''' </summary>
    Private Sub MnuStationAdd_Click(sender As Object, e As EventArgs) Handles mnuStationAdd.Click
        FrmStationAdd.ShowDialog()
        FrmStationAdd.Dispose()
    End Sub

    ''' <summary>
    ''' Toggles the find box. Showing it resets the results label and moves focus to the text box.
    ''' </summary>
    Private Sub MnuEditFind_Click(sender As Object, e As EventArgs) Handles mnuEditFind.Click
        If gbFind.Visible Then
            gbFind.Hide()
            Return
        End If
        lblResults.Text = "Results: 0"
        gbFind.Show()
        txtFind.Focus()
    End Sub

    Private Sub MnuStationsEx_Click(sender As Object, e As EventArgs) Handles mnuStationsEx.Click
        tvStations.ExpandAll()
    End Sub

    Private Sub CmsPlayStation_Click(sender As Object, e As EventArgs) Handles cmsPlayStation.Click
        ' For safety
        If Not (IsNumeric(tvStations.SelectedNode.Tag)) Then Exit Sub ' The user did not select a proper node, so it was a group name.
        Try
            ' The stream type decides whether playback starts. An empty value or -1 stops here,
            ' and any other value passes the node's Tag to FrmMain.StreamStart.
            Dim ChkIfStationIsActive As String = GetStationData(tvStations.SelectedNode.Tag, StationDataWhat.Type)
            If ChkIfStationIsActive IsNot String.Empty AndAlso CInt(ChkIfStationIsActive) <> -1 Then
                FrmMain.StreamStart(tvStations.SelectedNode.Tag)
            End If
        Catch ex As Exception
            Logging.WriteLine("cmsPlayStation: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The report goes through RapportStation with the station id.
    ''' </summary>
    Private Sub CmsDeathStation_Click(sender As Object, e As EventArgs) Handles cmsDeathStation.Click
        If Not (IsNumeric(tvStations.SelectedNode.Tag)) Then Exit Sub                       'Safety
        ' Only live stations, with a non-negative id, can be reported. CurrentSelectedStation
        ' comes from the last AfterSelect, or is read again if it was cleared.
        If CurrentSelectedStation Is Nothing Then CurrentSelectedStation = GetAllStationData(tvStations.SelectedNode.Tag)
        If CurrentSelectedStation Is Nothing Then Exit Sub
        If CurrentSelectedStation.Rows(0)("StationId") >= 0 Then RapportStation(CInt(CurrentSelectedStation.Rows(0)("StationId")))
    End Sub

    ''' <summary>
    ''' Adds the selected station as a favorite unless IsFavorite already reports it as one, then
    ''' rebuilds the Favorites branch.
    ''' </summary>
    Private Sub CmsFavoAdd_Click(sender As Object, e As EventArgs) Handles cmsFavoAdd.Click
        Try
            If Not (IsNumeric(tvStations.SelectedNode.Tag)) Then Exit Sub
            If (IsFavorite(tvStations.SelectedNode.Tag)) Then               'Sanity check, playing safe
                Exit Sub
            End If
            ' The link row stores the node's StationId and the current UTC time as a Unix value
            ' from ToUnix.
            dbuser.Execute("INSERT INTO tblFavoritesLink ('StationId','InsertTime') VALUES(" & CInt(tvStations.SelectedNode.Tag) & "," & ToUnix(Date.UtcNow) & ");")
            ' Setting the flag makes the next AfterSelect reload the row, so the favorite-related
            ' menu items reflect the new link.
            NeedsUpdate = True
            RefreshFavorites()
        Catch ex As Exception
            Logging.WriteLine("Add to favorites error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a favorite together with its linked ShoutCast or favorite-station row, its link row
    ''' and any Last Played entry.
    ''' </summary>
    Private Sub CmsFavoRem_Click(sender As Object, e As EventArgs) Handles cmsFavoRem.Click
        If Not (IsNumeric(tvStations.SelectedNode.Tag)) Then Exit Sub
        ' FullPath starts with the root's text, so nodes under the Favorites branch pass this
        ' check. The removal also needs the user's confirmation.
        If (tvStations.SelectedNode.FullPath.IndexOf("Favorites") < 0 OrElse MessageBox.Show("Remove station'" & tvStations.SelectedNode.Text & "' from your favorites?", "",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No) Then Exit Sub
        Try
            ' The Tag is negated back to the link id, so Tag -7 looks up id 7.
            With dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE id=" & tvStations.SelectedNode.Tag * -1 & " LIMIT 1")
                If .Rows.Count = 0 Then Exit Sub
                ' IsNumeric is false for a null column, so only the key that is filled in is used,
                ' and ShoutId is checked first.
                If IsNumeric(.Rows(0)("ShoutId")) Then
                    dbuser.Execute("DELETE FROM tblShoutCast WHERE ShoutId=" & .Rows(0)("ShoutId"), True)
                ElseIf IsNumeric(.Rows(0)("FavId")) Then
                    dbuser.Execute("DELETE FROM tblFavoriteStations WHERE FavId=" & .Rows(0)("FavId"), True)
                End If
                dbuser.Execute("DELETE FROM tblFavoritesLink WHERE id=" & .Rows(0).Item("id"), True)
                ' Last Played stores favorites under the negated link id, so link id 7 removes the
                ' Last Played row with StationId -7.
                dbuser.Execute("DELETE FROM tblLastPlayed WHERE StationId=" & .Rows(0)("id") * -1, True) ' Just incase it was the last played, no need to keep it!
                NeedsUpdate = True
                ' The node is removed directly instead of rebuilding the Favorites branch.
                tvStations.Nodes.Remove(tvStations.SelectedNode)
                tvStations.Refresh()
            End With
        Catch ex As Exception
            Logging.WriteLine("Favorites remove error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A double-click goes through the same checks as the Play menu item.
    ''' </summary>
    Private Sub TvStations_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvStations.NodeMouseDoubleClick
        CmsPlayStation_Click(Me, e)
    End Sub

    ''' <summary>
    ''' Each dropped file is loaded as a playlist, and every entry opens a modal add dialog
    ''' prefilled with its name and stream path, one dialog after another. Any failure shows the
    ''' exception and writes a dump through Logging.
    ''' </summary>
    Private Sub TvStations_DragDrop(sender As Object, e As DragEventArgs) Handles tvStations.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then ' Check to see if a file was dragged to the panel
            Try
                Dim oPlaylist As New ClsPlaylist
                For Each FileLoc As String In CType(e.Data.GetData(DataFormats.FileDrop), String())
                    oPlaylist.LoadPlaylist(FileLoc)
                    For x As Integer = 0 To oPlaylist.playlist.Count - 1
                        ' The name is Artist followed directly by Title with no separator, and an
                        ' empty Title adds nothing.
                        FrmStationAdd.txtName.Text = oPlaylist.playlist(x).Artist & If(oPlaylist.playlist(x).Title = "", "", oPlaylist.playlist(x).Title)
                        FrmStationAdd.txtStream.Text = oPlaylist.playlist(x).Filepath
                        FrmStationAdd.ShowDialog()
                        FrmStationAdd.Dispose()
                    Next
                Next
            Catch ex As Exception
                MessageBox.Show("Made a booboo while drag and dropping:" & Environment.NewLine & ex.ToString,
                                "DragDrop files", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Logging.DumpStringTofile(ex, "TvStations_DragDrop", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only file drops are accepted. For anything else Effect stays at its default, and the drop is
    ''' refused.
    ''' </summary>
    Private Sub TvStations_DragEnter(sender As Object, e As DragEventArgs) Handles tvStations.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Each font handler builds a new font in the current family at its own size and checks only
    ''' its own menu item. FrmStations_Load calls them to restore the saved size.
    ''' </summary>
    Private Sub MnuSettingsFontSize8_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize8.Click
        tvStations.Font = New Font(tvStations.Font.Name, 8)
        mnuSettingsFontSize8.Checked = True
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = False
    End Sub

    Private Sub MnuSettingsFontSize10_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize10.Click
        tvStations.Font = New Font(tvStations.Font.Name, 10)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = True
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = False
    End Sub

    Private Sub MnuSettingsFontSize12_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize12.Click
        tvStations.Font = New Font(tvStations.Font.Name, 12)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = True
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = False
    End Sub

    Private Sub MnuSettingsFontSize14_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize14.Click
        tvStations.Font = New Font(tvStations.Font.Name, 14)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = True
        mnuSettingsFontSize16.Checked = False
    End Sub

    Private Sub MnuSettingsFontSize16_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize16.Click
        tvStations.Font = New Font(tvStations.Font.Name, 16)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = True
    End Sub

    ''' <summary>
    ''' The form is shown first so the groups dialog opens over it, and the file list is handed to
    ''' FrmGroups through FirstStartFiles.
    ''' </summary>
    Public Sub FirstRunFoundOldFiles(ByRef FileNames As List(Of String))
        Me.Show()
        FrmGroups.FirstStartFiles = FileNames
        FrmGroups.ShowDialog()
        FrmGroups.Dispose()
    End Sub

    ''' <summary>
    ''' Editing is only for stations whose StationId is negative. For a live station, or when no row
    ''' can be read, the menu item is disabled instead.
    ''' </summary>
    Private Sub CmsEditStation_Click(sender As Object, e As EventArgs) Handles cmsEditStation.Click
        If CurrentSelectedStation Is Nothing AndAlso IsNumeric(tvStations.SelectedNode.Tag) Then CurrentSelectedStation = GetAllStationData(tvStations.SelectedNode.Tag)
        ' The cached row is cleared after the dialog, so the next handler reads the edited data
        ' again.
        If Not IsNumeric(tvStations.SelectedNode.Tag) OrElse CurrentSelectedStation Is Nothing OrElse CurrentSelectedStation.Rows(0)("StationId") >= 0 Then
            cmsEditStation.Enabled = False
        Else
            FrmStationAdd.GetFavorite(CurrentSelectedStation.Rows(0))
            FrmStationAdd.ShowDialog()
            FrmStationAdd.Dispose()
            CurrentSelectedStation = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each icon handler rebuilds ImgLst from ImageList128 at its size and reloads the tree, so
    ''' every node picks up images of the new size.
    ''' </summary>
    Private Sub MnuSettingsIconSize16_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize16.Click
        mnuSettingsIconSize16.Checked = True
        mnuSettingsIconSize32.Checked = False
        mnuSettingsIconSize48.Checked = False
        LoadImagesWithSize(New Size(16, 16), ImageList128, ImgLst, tvStations)
        LoadLists()
    End Sub

    Private Sub MnuSettingsIconSize32_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize32.Click
        mnuSettingsIconSize16.Checked = False
        mnuSettingsIconSize32.Checked = True
        mnuSettingsIconSize48.Checked = False
        LoadImagesWithSize(New Size(32, 32), ImageList128, ImgLst, tvStations)
        LoadLists()
    End Sub

    Private Sub MnuSettingsIconSize48_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize48.Click
        mnuSettingsIconSize16.Checked = False
        mnuSettingsIconSize32.Checked = False
        mnuSettingsIconSize48.Checked = True
        LoadImagesWithSize(New Size(48, 48), ImageList128, ImgLst, tvStations)
        LoadLists()
    End Sub

    Private Sub MnuStationsFindAdv_Click(sender As Object, e As EventArgs) Handles MnuStationsFindAdv.Click
        FrmStationSearch.Show()
    End Sub

    ''' <summary>
    ''' Rebuilds only the Last Played branch and leaves the rest of the tree as it is.
    ''' </summary>
    Public Sub Updatelist()
        LoadLastPlayed()
    End Sub

    ''' <summary>
    ''' Removes the selected entry from Last Played after confirmation, then rebuilds that branch.
    ''' </summary>
    Private Sub CmsRemoveStation_Click(sender As Object, e As EventArgs) Handles CmsRemoveStation.Click
        Try
            If Not (IsNumeric(tvStations.SelectedNode.Tag)) Then Exit Sub ' The user did not select a proper node, so it was a group name.
            ' Only nodes directly under the Last Played root are handled, even though the same
            ' station may also appear in a group or in Favorites.
            If tvStations.SelectedNode.Parent.Text <> "Last Played" Then Exit Sub 'Safety check
            Dim StationState As String = GetStationData(tvStations.SelectedNode.Tag, StationDataWhat.Type)
            ' The same stream-type test as playing is used here, so an empty value or -1 stops the
            ' removal.
            If StationState = String.Empty OrElse CInt(StationState) = -1 Then Exit Sub
            If MessageBox.Show("Would you like to remove '" & tvStations.SelectedNode.Text & "' from the last played list?", "Remove station from last played list",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub
            dbuser.Delete("tblLastPlayed", "StationId=" & tvStations.SelectedNode.Tag)
            LoadLastPlayed()
        Catch ex As Exception
            Logging.WriteLine("CmsRemoveStation: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Branch nodes disable all station actions and return early. For a station node, its row is
    ''' loaded unless it is already cached, then the context menu items and the info pane are set
    ''' from that row.
    ''' </summary>
    Private Sub TvStations_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvStations.AfterSelect
        Try
            ' A branch node has no numeric Tag. CmsRestartStation is not in this list, so it keeps
            ' the state from the last station selected.
            If Not (IsNumeric(e.Node.Tag)) Then
                cmsDeathStation.Enabled = False
                cmsPlayStation.Enabled = False
                cmsFavoAdd.Enabled = False
                cmsFavoRem.Enabled = False
                CmsRemoveStation.Enabled = False
                cmsEditStation.Enabled = False
                Exit Sub
            End If
            ' Selecting the node also keeps SelectedNode in step with the node being reported,
            ' which the context-menu handlers read.
            If Not (e.Node.IsSelected) Then tvStations.SelectedNode = e.Node
            ' If we did not change the selected station then exit.
            If CurrentSelectedStation IsNot Nothing AndAlso LastNodeTag = e.Node.Tag AndAlso Not (NeedsUpdate) Then Exit Sub
            ' The flag is cleared and the tag stored before the read. If GetAllStationData returns
            ' Nothing, the cache stays empty, so the same node is read again on its next
            ' selection.
            NeedsUpdate = False
            LastNodeTag = CInt(e.Node.Tag)
            'Get the station data and add the info tto the labels.
            CurrentSelectedStation = GetAllStationData(e.Node.Tag)
            If CurrentSelectedStation Is Nothing Then Exit Sub

            ' Play is enabled only when StationState is exactly 1.
            If CurrentSelectedStation.Rows(0).Item("StationState") = 1 Then                 'Can't play if it is "Dead". (It is not online. We will try every 12 hours.
                cmsPlayStation.Enabled = True
            Else
                cmsPlayStation.Enabled = False
            End If
            'If the key value is positive it is a "LiveStream Station". and if negative it is a favorite.
            If CurrentSelectedStation.Rows(0).Item("StationId") > 0 Then      'Live stations
                ' A positive StationId allows reporting but not editing. Zero and negative ids
                ' take the other branch and allow editing.
                cmsEditStation.Enabled = False
                cmsDeathStation.Enabled = True
            Else
                cmsEditStation.Enabled = True
                cmsDeathStation.Enabled = False
            End If
            ' The Restart column sets the restart item's check mark for favorites. For any other
            ' station the item is disabled and unchecked.
            If IsFavorite(CurrentSelectedStation.Rows(0).Item("StationId")) Then
                cmsFavoAdd.Enabled = False
                cmsFavoRem.Enabled = True
                CmsRestartStation.Enabled = True
                CmsRestartStation.Checked = CBool(CurrentSelectedStation.Rows(0)("Restart"))
            Else
                cmsFavoAdd.Enabled = True
                cmsFavoRem.Enabled = False
                CmsRestartStation.Enabled = False
                CmsRestartStation.Checked = False
            End If
            ' Station nodes always sit under a root node here, so Parent is set.
            If e.Node.Parent.Text = "Last Played" Then
                CmsRemoveStation.Enabled = True
            Else
                CmsRemoveStation.Enabled = False
            End If
            ' StationLocation is set last, after the other fields have been filled in.
            With PaneInfo
                .StationLocation = ""        'trick the refresh method so it will index for the next control.
                .Stationname = CurrentSelectedStation.Rows(0).Item("StationName").ToString
                .Website = CurrentSelectedStation.Rows(0).Item("wUrl").ToString
                ' The stored PlayTime is converted to Long and formatted by Clock before it is
                ' shown.
                .Playtime = Clock(CType(CurrentSelectedStation.Rows(0).Item("PlayTime"), Long), True, True, False, False)
                .Stationtype = ConvertStreamType(CurrentSelectedStation.Rows(0).Item("StationType")).ToString
                .StationLocation = CurrentSelectedStation.Rows(0).Item("Location").ToString
            End With

        Catch ex As Exception
            Logging.WriteLine("TvStations_NodeMouseClick: " & ex.ToString)
        End Try
    End Sub


    Private Sub TvStations_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tvStations.KeyPress
        ' Enter pressed in the tree tries to play the selected node.
        If e.KeyChar = ControlChars.Cr Then CmsPlayStation_Click(Me, e)
    End Sub

    ''' <summary>
    ''' Selecting the node on any mouse click makes a right-click open the context menu for the node
    ''' under the pointer. It also raises AfterSelect, which updates the menu items.
    ''' </summary>
    Private Sub TvStations_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvStations.NodeMouseClick
        If Not (e.Node.IsSelected) Then tvStations.SelectedNode = e.Node
    End Sub

    ''' <summary>
    ''' Writes the restart item's check state to AutoRestart on the favorite's link row, and does
    ''' nothing for stations that are not favorites.
    ''' </summary>
    Private Sub CmsRestartStation_Click(sender As Object, e As EventArgs) Handles CmsRestartStation.Click
        If CurrentSelectedStation Is Nothing Then CurrentSelectedStation = GetAllStationData(tvStations.SelectedNode.Tag)
        If CurrentSelectedStation Is Nothing Then Exit Sub
        If IsFavorite(CurrentSelectedStation.Rows(0).Item("StationId")) Then
            ' The check state becomes 0 or 1, and the row is found by negating the Tag. For
            ' example, Tag -7 with the item checked sets AutoRestart to 1 WHERE id=7.
            dbuser.Execute("UPDATE tblFavoritesLink SET 'AutoRestart'=" & Convert.ToInt32(CmsRestartStation.Checked) & " WHERE id=" & CInt(tvStations.SelectedNode.Tag) * -1 & ";")
        End If
    End Sub

End Class
