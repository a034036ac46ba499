' Shows the user's radio stations as a tree and handles everything done to them from one window.
' LoadLists builds the tree in a fixed order: the Favorites root, then the Last Played root, then
' one root per server group with its stations. Favorite nodes carry a negated favourites-link id
' as their Tag, while group and last-played nodes carry a positive station id, so the sign of the
' Tag decides which actions are allowed. Selecting a node loads that station's row into
' CurrentSelectedStation, sets the context menu items and fills the info pane; the menu handlers
' then change the database and refresh only the affected branch. NeedsUpdate and LastNodeTag
' together decide whether a later selection must re-read the database.
Imports ManagedBass
Imports System.IO
Imports TrayStreamerStationInfoPane

Public Class FrmStations

    ''' <summary>
    ''' These indexes follow the order LoadLists adds the root nodes: Favorites first, then Last
    ''' Played.
    ''' </summary>
    Private Const NodeFavorites = 0, NodeLastPlayed = 1
    ''' <summary>
    ''' Read once when the form is created; the window procedure, the colour pass and the icon
    ''' loader all use this same value.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()

    ' Owns its own ImageList, resized from the 128px source on each ApplyIconSize().
    Private ReadOnly ImgLst As New ImageList
    Public SearchShowed As Boolean = False
    ''' <summary>
    ''' The single station row of the last selected node; this form owns it and disposes it when it
    ''' is replaced, reset or the form closes.
    ''' </summary>
    Private CurrentSelectedStation As DataTable
    ''' <summary>
    ''' Set after any database change to the current station so the next AfterSelect reloads it even
    ''' when the same node is selected again.
    ''' </summary>
    Private NeedsUpdate As Boolean = False
    ''' <summary>
    ''' Tag of the node whose data is held in CurrentSelectedStation; resetting it to
    ''' Integer.MinValue forces the next selection to reload.
    ''' </summary>
    Private LastNodeTag As Integer = Integer.MinValue
    ''' <summary>
    ''' Kept as a field so the recursive search can add to one running total across all root nodes.
    ''' </summary>
    Private FindMatchCount As Integer = 0
    ''' <summary>
    ''' Re-entry guard for LoadLists; the icon-size handler also checks it before it asks for a
    ''' rebuild.
    ''' </summary>
    Private Loading As Boolean = False

    ''' <summary>
    ''' DarkMode sees each message before the base class, so it can act on theme-related messages
    ''' before default handling runs.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmStations_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' #### The visual part of handling the treeview-items
        SetWindowSize(UserSettings.GetString("StationsWnd", ""), Me, True)
        ' The stored values go through ApplyFontSize and ApplyIconSize, which replace unsupported
        ' sizes with their defaults.
        ApplyFontSize(UserSettings.GetInteger("StationsFntSize", 8))
        ApplyIconSize(UserSettings.GetInteger("StationsIcoSize", 16))
        Me.Icon = FrmMain.Icon
        Me.PaneInfo.BoldHeaders = True


        ' #### Fill the tree with treenodes
        LoadLists()

        ' Apply themed colours to the top-level form and all danglers.
        ' Must run after LoadLists() because DarkMode's sub-control walker
        ' only reaches controls that exist at call time.
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
        ' The WinForms renderer doesn't follow ProfessionalColorTable on borderless
        ' menus, so paint the menu bar explicitly here.
        DarkMode.ThemeMenuText(MenuStrip1, DarkMode.IsDarkFor(FormTheme))
    End Sub

    ' I did this OnShown because it needs the resize event sequence to happen. #JustFormThings.
    Private Sub FrmStations_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Runs the layout once with the final client size, after the form is actually on screen.
        FrmStations_Resize(Me, e)
    End Sub

    ' Try to keep the layout to Nothing except what it was built in the designer.
    Private Sub FrmStations_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Below 100 pixels in either direction the layout is left untouched; this guards against
        ' minimised or tiny windows producing negative sizes.
        If Me.ClientSize.Width < 100 OrElse Me.ClientSize.Height < 100 Then
        Else
            ' Both overlay group boxes sit just under the menu bar: the find box is right-aligned
            ' inside the tree with a 5px margin, and the update box is centred over it.
            gbFind.Top = MenuStrip1.Height
            gbFind.Left = Math.Max(0, tvStations.Width - gbFind.Width - 5)
            gbUpdateInfo.Top = MenuStrip1.Height
            gbUpdateInfo.Left = Math.Max(0, CInt((tvStations.Width / 2) - (gbUpdateInfo.Width / 2)))
            ' The info pane takes a third of the width after a 5px gap and the tree takes the
            ' rest, e.g. a 905px client gives a 300px pane and a 905-300-5 = 600px tree.
            PaneInfo.Size = New Size(CInt((Me.ClientRectangle.Width - 5) / 3), Me.ClientSize.Height)
            tvStations.Size = New Size(Me.ClientRectangle.Width - PaneInfo.Width - 5, Me.ClientSize.Height)
        End If
    End Sub

    Private Sub FrmStations_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Close the searchbrowser when closing the station screen.
        If SearchShowed Then
            ' Only closed when this form has recorded that it showed the search window.
            FrmStationSearch.Close()
        End If

        ' Keep settings until the program closes.
        UserSettings.SetValue("StationsWnd", String.Join(",", New Integer() {Location.X, Location.Y, Size.Width, Size.Height, CInt(WindowState)}))
        UserSettings.SetValue("StationsFntSize", CInt(tvStations.Font.Size))
        UserSettings.SetValue("StationsIcoSize", ImgLst.ImageSize.Width)

        ' We need this here so when we open an other instance of this window we have are it's 
        ' node availible. Also prevents multiple instances even when we disable the menu item.
        FrmMain.LoadStationMenus()
        FrmMain.mnuStations.Enabled = True
        FrmMain.mnuLastPlayed.Enabled = True
    End Sub

    Private Sub FrmStations_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Releases the cached station row and the image list this form created for itself.
        If CurrentSelectedStation IsNot Nothing Then CurrentSelectedStation.Dispose()
        ImgLst.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from both databases. Favorites and Last Played must be added first
    ''' so their indexes match NodeFavorites and NodeLastPlayed, and each refresh call must come
    ''' after its root exists because the refresh methods check the root count.
    ''' </summary>
    Private Sub LoadLists()
        ' While a load is running, a second call returns at once; the menus that could start
        ' another load are also disabled for that time.
        If Loading Then Exit Sub
        Loading = True
        mnuStationsReload.Enabled = False
        mnuStationsUpdate.Enabled = False
        mnuEditFind.Enabled = False
        gbFind.Enabled = False
        Try
            ' BeginUpdate stops the tree from repainting for every node added; the Finally block
            ' always calls EndUpdate, including on the early exit when there are no groups.
            tvStations.BeginUpdate()
            tvStations.Nodes.Clear()
            tvStations.Nodes.Add(New TreeNode(T("Favorites")))
            SetNodeIcon(tvStations.Nodes(NodeFavorites), StationStreamType.playlist, 1)
            RefreshFavorites()
            tvStations.Nodes.Add(New TreeNode(T("Last Played")))
            SetNodeIcon(tvStations.Nodes(NodeLastPlayed), StationStreamType.playlist, 1)
            LoadLastPlayed()

            ' 1. Fist get a list of groups from the database
            Using dtgroups As DataTable = dbdata.GetData("select GroupName, GroupId FROM tblGroups ORDER BY GroupName ASC")
                ' With no groups, this exits before Nodes(NodeFavorites).Expand(), so Favorites stays
                ' collapsed. EndUpdate still runs in Finally.
                If dtgroups Is Nothing OrElse dtgroups.Rows.Count = 0 Then Exit Sub
                ' Each group becomes a root node with its stations as children, sorted by name by
                ' the query; the station id is stored as a positive Tag.
                For x As Integer = 0 To dtgroups.Rows.Count - 1
                    Dim gid = ColumnInt(dtgroups.Rows(x), "GroupId")
                    Dim node As New TreeNode(SafeStr(dtgroups.Rows(x)("GroupName")))
                    tvStations.Nodes.Add(node)
                    SetNodeIcon(node, StationStreamType.playlist, 1)

                    ' 2. Get the stations in the group.
                    Using StationsInTheGroup As DataTable = dbdata.GetData("SELECT s.* FROM tblGroupStation AS gs INNER JOIN tblStations AS s ON s.StationId=gs.StationId WHERE gs.GroupId=" & gid & " ORDER BY s.StationName ASC")
                        If StationsInTheGroup IsNot Nothing Then

                            For d As Integer = 0 To StationsInTheGroup.Rows.Count - 1
                                Dim dr As DataRow = StationsInTheGroup.Rows(d)
                                Dim node2 As New TreeNode(SafeStr(dr("StationName"))) With {.Tag = ColumnInt(dr, "StationId")}
                                node.Nodes.Add(node2)
                                ' The icon reflects both the stream type and the station state
                                ' read from the row.
                                SetNodeIcon(node2, ColumnInt(dr, "StationType"), ColumnInt(dr, "StationState"))
                            Next

                        End If
                    End Using
                Next
            End Using

            ' Only reached when at least one group exists.
            tvStations.Nodes(NodeFavorites).Expand()
        Catch ex As Exception
            ' Any failure shows one warning and logs the full exception; the Finally block still
            ' restores the menus and clears Loading.
            Dim StrError As String = "Loading the stations and groups gave me an error" & Environment.NewLine & ex.Message
            LangBox.Show(StrError, "Stations loading Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, System.Windows.Forms.MessageBoxDefaultButton.Button1)
            Logging.WriteLine("LoadLists(): " & ex.ToString)
        Finally
            tvStations.EndUpdate()
            Loading = False
            mnuEditFind.Enabled = True
            gbFind.Enabled = True
            mnuStationsReload.Enabled = True
            mnuStationsUpdate.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds only the Favorites branch, sorted by station name; does nothing if the tree has no
    ''' roots yet.
    ''' </summary>
    Public Sub RefreshFavorites()
        If tvStations.Nodes.Count > 0 Then
            ' Clear the treenode "MyFavorites"
            tvStations.Nodes(NodeFavorites).Nodes.Clear()
            Try
                ' Use the ORDER BY clause to get the data in order
                Using dtt As DataTable = GetFavorites(dbuser)
                    ' An empty result leaves the Favorites branch empty after it was cleared
                    ' above.
                    If dtt Is Nothing OrElse dtt.Rows.Count = 0 Then Exit Sub
                    Using dvt As New DataView(dtt)
                        ' Sorting happens in a DataView here, so the order does not depend on how
                        ' GetFavorites orders its rows.
                        dvt.Sort = "StationName ASC"
                        For jb As Integer = 0 To dvt.Count - 1
                            ' Use the named column to get the code it works a lot faster then using
                            ' the colum number. Also added the expression check to make the code work in case 
                            ' the tabel is not in the right order or missing items. Also check for null.
                            Dim StationName = SafeStr(dvt(jb)("StationName"))
                            ' Rows without a name or with a link id of 0 are skipped, since 0 is
                            ' the "no station" value elsewhere in this form.
                            If StationName.Length = 0 Then Continue For
                            Dim id As Integer = ColumnInt(dvt(jb).Row, "id")
                            If id = 0 Then Continue For
                            ' The link id is stored negated, e.g. link 7 gets Tag -7; a negative
                            ' Tag marks a favorite for AfterSelect, the edit and remove handlers.
                            Dim node As New TreeNode(StationName) With {.Tag = id * -1}
                            tvStations.Nodes(NodeFavorites).Nodes.Add(node)
                            SetNodeIcon(node, ColumnInt(dvt(jb).Row, "StationType"), ColumnInt(dvt(jb).Row, "StationState"))
                        Next
                    End Using
                End Using
            Catch ex As Exception
                Dim strError As String = "Refreshing the favorites gave an error: " & ex.Message
                LangBox.Show(strError, "Favorites refresh", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                Logging.WriteLine("RefreshFavorites: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds only the Last Played branch, newest first; needs both fixed roots to exist.
    ''' </summary>
    Private Sub LoadLastPlayed()
        If tvStations.Nodes.Count > 1 Then
            ' Clear the treenode "Last Played"
            tvStations.Nodes(NodeLastPlayed).Nodes.Clear()
            Try
                ' Use the ORDER BY clause to get the data in order
                Using dtt As DataTable = dbuser.GetData("SELECT * FROM tblLastPlayed ORDER BY LastPlayTime DESC")
                    If dtt Is Nothing OrElse dtt.Rows.Count = 0 Then Exit Sub
                    ' Each played entry is looked up one at a time; a failing or missing station
                    ' is logged or skipped and does not stop the remaining entries.
                    For jb As Integer = 0 To dtt.Rows.Count - 1
                        Dim lastStationId As Integer = ColumnInt(dtt.Rows(jb), "StationId")
                        Dim dtStation As DataTable = Nothing
                        Try
                            dtStation = GetAllStationData(lastStationId, Nothing)
                            ' Continue For still runs the Finally block, so the looked-up table is
                            ' disposed on every path.
                            If dtStation Is Nothing OrElse dtStation.Rows.Count = 0 Then Continue For
                            Dim StationName = SafeStr(dtStation.Rows(0)("StationName"))
                            If StationName.Length = 0 Then Continue For
                            ' Make sure we add the right color to the node.
                            Dim node As New TreeNode(StationName) With {.Tag = ColumnInt(dtStation.Rows(0), "StationId")}
                            tvStations.Nodes(NodeLastPlayed).Nodes.Add(node)
                            SetNodeIcon(node, ColumnInt(dtStation.Rows(0), "StationType"), ColumnInt(dtStation.Rows(0), "StationState"))
                        Catch ex As Exception
                            Logging.WriteLine("LoadLastPlayed Error:" & ex.ToString)
                        Finally
                            If dtStation IsNot Nothing Then dtStation.Dispose()
                        End Try
                    Next
                End Using
            Catch ex As Exception
                Dim StrError As String = "Loading the stations and groups gave me an error" & Environment.NewLine & ex.Message
                LangBox.Show(StrError, "Stations loading Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                Logging.WriteLine("LoadLastPlayed: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Downloads every group's station list from the server while showing progress, then refreshes
    ''' station data and rebuilds the tree. The caller disables the reload and update menus;
    ''' LoadLists re-enables them on success and the Catch block does so on failure.
    ''' </summary>
    Public Sub LoadNewGroups()
        lblGroup.Text = T("Getting an update from the server, this can take a while!")
        gbUpdateInfo.Visible = True
        ' Refresh forces the overlay to paint now, since the work below runs on the UI thread.
        gbUpdateInfo.Refresh()
        Try
            Using dt As DataTable = dbdata.GetData("SELECT GroupId,GroupName FROM tblGroups")
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    pbGroups.Minimum = 0
                    ' Maximum is the group count and Value the zero-based index, so the bar shows
                    ' the groups already finished, e.g. 2 of 5 while the third group loads.
                    pbGroups.Maximum = dt.Rows.Count
                    pbGroups.Value = 0
                    For x As Integer = 0 To dt.Rows.Count - 1
                        lblGroup.Text = T("Updating group: ") & SafeStr(dt.Rows(x)("GroupName"))
                        lblGroup.Refresh()
                        pbGroups.Value = x
                        pbGroups.Refresh()
                        ' So we won't freeze the screen while loading
                        Application.DoEvents()
                        ' pbStations is passed in so the per-group download can show its own
                        ' progress.
                        StationListbyGroup(ColumnInt(dt.Rows(x), "GroupId"), pbStations)
                    Next
                End If
            End Using
            UpdateStations(Nothing)
            LoadLists()

        Catch ex As Exception
            Logging.WriteLine("Load new groups error: " & Environment.NewLine & ex.ToString)
            mnuStationsReload.Enabled = True
            mnuStationsUpdate.Enabled = True
            LangBox.Show("Updating the stations and groups gave me an error" & Environment.NewLine & ex.Message, "Update stations and groups", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, System.Windows.Forms.MessageBoxDefaultButton.Button1)
        Finally
            ' The overlay is hidden whether the update succeeded or failed.
            gbUpdateInfo.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes just the Last Played branch and leaves favorites and groups as they are.
    ''' </summary>
    Public Sub Updatelist()
        LoadLastPlayed()
    End Sub

    Private Sub TvStations_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvStations.NodeMouseClick
        ' Right clicking when already selected does not change the selection , at least not till another node is actually selected.
        If Not e.Node.IsSelected Then tvStations.SelectedNode = e.Node
    End Sub

    ''' <summary>
    ''' Loads the selected station and sets each context item and the info pane from its row. Root
    ''' and group nodes have no numeric Tag and disable every station action.
    ''' </summary>
    Private Sub TvStations_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvStations.AfterSelect
        Try
            If e.Node Is Nothing OrElse Not IsNumeric(e.Node.Tag) Then
                DisableStationMenus()
                Exit Sub
            End If

            Dim sId As Integer = CInt(e.Node.Tag)

            ' Same station, nothing visible has changed. Don't re-fire Dim/Visible churn
            ' or re-read the DataRow columns (which are all-station-level, not per-node).
            If CurrentSelectedStation IsNot Nothing AndAlso LastNodeTag = sId AndAlso Not NeedsUpdate Then Exit Sub

            NeedsUpdate = False
            LastNodeTag = sId

            If CurrentSelectedStation IsNot Nothing Then CurrentSelectedStation.Dispose()

            ' The previous table was disposed above; this call takes its place.
            CurrentSelectedStation = GetAllStationData(sId, Nothing)
            If CurrentSelectedStation Is Nothing OrElse CurrentSelectedStation.Rows.Count = 0 Then
                DisableStationMenus()
                Exit Sub
            End If

            ' Single row read, named columns.
            Dim row As DataRow = CurrentSelectedStation.Rows(0)
            Dim StationId As Integer = ColumnInt(row, "StationId")

            ' Only enable the menus where the action is possible.
            cmsPlayStation.Enabled = (ColumnInt(row, "StationState") = 1)
            ' A negative id is a favorite, which can be edited here; a positive id is a server
            ' station, which can be reported instead.
            cmsEditStation.Enabled = StationId < 0
            cmsDeathStation.Enabled = StationId > 0

            ' Remove only enabled if station is a favorite; restart flag mirrors what's stored.
            If IsFavorite(StationId) Then
                cmsFavoAdd.Enabled = False
                cmsFavoRem.Enabled = True
                CmsRestartStation.Enabled = True
                ' Checked only when the stored text equals "True", ignoring case.
                CmsRestartStation.Checked = SafeStr(row("Restart")).Equals("True", StringComparison.OrdinalIgnoreCase)
            Else
                cmsFavoAdd.Enabled = True
                cmsFavoRem.Enabled = False
                CmsRestartStation.Enabled = False
                CmsRestartStation.Checked = False
            End If

            ' Only needed to check if we need to remove the last played entry.
            CmsRemoveStation.Enabled = (e.Node.Parent IsNot Nothing AndAlso e.Node.Parent Is tvStations.Nodes(NodeLastPlayed))

            ' Create the details screen.
            With Me.PaneInfo
                .StationLocation = ""
                .Stationname = SafeStr(row("StationName"))
                .Website = SafeStr(row("wUrl"))
                .Playtime = Clock(ColumnInt(row, "PlayTime"), True, True, False, False)
                ' The enum value's name in upper case, e.g. StationStreamType.playlist shows as
                ' "PLAYLIST".
                .Stationtype = CType(ColumnInt(row, "StationType"), StationStreamType).ToString.ToUpperInvariant
                .StationLocation = SafeStr(row("Location"))
            End With

        Catch ex As Exception
            Logging.WriteLine("TvStations_AfterSelect: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Used for nodes that are not stations and when a station's data cannot be read.
    ''' </summary>
    Private Sub DisableStationMenus()
        cmsDeathStation.Enabled = False
        cmsPlayStation.Enabled = False
        cmsFavoAdd.Enabled = False
        cmsFavoRem.Enabled = False
        CmsRemoveStation.Enabled = False
        cmsEditStation.Enabled = False
        CmsRestartStation.Enabled = False
    End Sub

    ' Helper function to ensure that the tag contains the station id.
    Private Function SelectedStationId() As Integer
        If tvStations.SelectedNode Is Nothing Then Return 0
        If Not IsNumeric(tvStations.SelectedNode.Tag) Then Return 0
        Return CInt(tvStations.SelectedNode.Tag)
    End Function

    Private Sub TvStations_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvStations.NodeMouseDoubleClick
        PlaySelected()
    End Sub

    Private Sub TvStations_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tvStations.KeyPress
        ' Enter plays the station, and marking the key as handled keeps the TreeView from
        ' processing it further.
        If e.KeyChar = ChrW(Keys.Return) Then
            e.Handled = True
            PlaySelected()
        End If
    End Sub

    Private Sub CmsPlayStation_Click(sender As Object, e As EventArgs) Handles cmsPlayStation.Click
        PlaySelected()
    End Sub

    ''' <summary>
    ''' Starts the player with the raw Tag, so both positive station ids and negative favorite ids
    ''' are passed on.
    ''' </summary>
    Private Sub PlaySelected()
        Dim StationId As Integer = SelectedStationId()
        If StationId = 0 Then Exit Sub
        FrmMain.Player.Start(StationId)
    End Sub

    ''' <summary>
    ''' Uses the cached row, not the node, and only reports stations with a positive id.
    ''' </summary>
    Private Sub CmsDeathStation_Click(sender As Object, e As EventArgs) Handles cmsDeathStation.Click
        If CurrentSelectedStation Is Nothing OrElse CurrentSelectedStation.Rows.Count = 0 Then Exit Sub
        Dim StationId As Integer = ColumnInt(CurrentSelectedStation.Rows(0), "StationId")
        If StationId <= 0 Then Exit Sub
        RapportStation(StationId)
    End Sub

    Private Sub CmsEditStation_Click(sender As Object, e As EventArgs) Handles cmsEditStation.Click
        If CurrentSelectedStation Is Nothing OrElse CurrentSelectedStation.Rows.Count = 0 Then Exit Sub
        ' Get the id out of the datarow.
        Dim StationId As Integer = ColumnInt(CurrentSelectedStation.Rows(0), "StationId")
        ' Non-favorites cannot be edited, so the item is disabled for this selection.
        If StationId >= 0 Then
            cmsEditStation.Enabled = False
            Exit Sub
        End If
        FrmStationAdd.GetFavorite(CurrentSelectedStation.Rows(0))
        FrmStationAdd.ShowDialog()
        ' Disposing the form's default instance means the next use gets a fresh form with empty
        ' fields.
        FrmStationAdd.Dispose()
        ' NeedsUpdate makes the next selection of this node re-read the edited row.
        NeedsUpdate = True
        RefreshFavorites()
    End Sub

    Private Sub CmsFavoAdd_Click(sender As Object, e As EventArgs) Handles cmsFavoAdd.Click
        Try
            ' Get the ID of the right clicked item.
            Dim StationId As Integer = SelectedStationId()
            ' Only positive server station ids can become favorites; favorites themselves and "no
            ' selection" stop here.
            If StationId <= 0 Then Exit Sub
            If IsFavorite(StationId) Then Exit Sub
            ' If we didn't exit then we can do the favorite insert.
            dbuser.Insert("tblFavoritesLink", "'StationId','InsertTime'", New Dictionary(Of Integer, List(Of String)) From {
                          {0, New List(Of String) From {
                           StationId.ToString,
                           ToUnix(Date.UtcNow).ToString
                       }}}, Nothing)
            NeedsUpdate = True
            RefreshFavorites()
        Catch ex As Exception
            Logging.WriteLine("Add to favorites error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a favorite after confirmation. The negated Tag gives the link id; the station row
    ''' that link points to is deleted from whichever of the three source tables it refers to, then
    ''' the link and its history entries are removed.
    ''' </summary>
    Private Sub CmsFavoRem_Click(sender As Object, e As EventArgs) Handles cmsFavoRem.Click
        ' Get the block of the right clicked item.
        Dim selectedNode As TreeNode = tvStations.SelectedNode
        ' Stops on no selection, a non-numeric Tag, a node outside the Favorites root, or a No
        ' answer; the dialog is only reached when the other checks pass.
        If selectedNode Is Nothing OrElse Not IsNumeric(selectedNode.Tag) _
           OrElse selectedNode.Parent Is Nothing OrElse selectedNode.Parent IsNot tvStations.Nodes(NodeFavorites) _
           OrElse LangBox.Show(TF("Remove station '{0}' from your favorites?", selectedNode.Text), "", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.No Then
            Exit Sub
        End If
        Try
            Dim LinkId = CInt(selectedNode.Tag) * -1
            Using dbt As DataTable = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE id=" & LinkId & " LIMIT 1")
                ' First check if there is one
                If dbt Is Nothing OrElse dbt.Rows.Count = 0 Then Exit Sub
                Dim ShoutId As Integer = ColumnInt(dbt.Rows(0), "ShoutId")
                Dim dbFavId As Integer = ColumnInt(dbt.Rows(0), "FavId")
                Dim RadiobId As Integer = ColumnInt(dbt.Rows(0), "RadiobId")
                ' The checks run in order ShoutId, FavId, RadiobId, so only the first positive id
                ' has its row deleted.
                If ShoutId > 0 Then
                    dbuser.Execute("DELETE FROM tblShoutCast WHERE ShoutId=" & ShoutId)
                Else
                    If dbFavId > 0 Then
                        dbuser.Execute("DELETE FROM tblFavoritesStations WHERE FavId=" & dbFavId)
                    Else
                        If RadiobId > 0 Then
                            dbuser.Execute("DELETE FROM tblRadioBrowser WHERE Id=" & RadiobId)
                        End If
                    End If
                End If

                ' Then remove  it
                dbuser.Execute("DELETE FROM tblFavoritesLink WHERE id=" & LinkId)
                ' LinkId * -1 is the node's own negative Tag, so history entries are deleted under
                ' the favorite's tagged id.
                dbuser.Execute("DELETE FROM tblLastPlayed WHERE StationId=" & (LinkId * -1))
            End Using
            NeedsUpdate = True
            ' Only the node is removed, which avoids rebuilding the whole Favorites branch.
            selectedNode.Remove()
            tvStations.Refresh()
        Catch ex As Exception
            Logging.WriteLine("Favorites remove error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every history row for the selected station id after confirmation, then rebuilds the
    ''' Last Played branch.
    ''' </summary>
    Private Sub CmsRemoveStation_Click(sender As Object, e As EventArgs) Handles CmsRemoveStation.Click
        Try
            Dim selectedNode As TreeNode = tvStations.SelectedNode
            If selectedNode Is Nothing OrElse Not IsNumeric(selectedNode.Tag) _
               OrElse selectedNode.Parent Is Nothing OrElse selectedNode.Parent IsNot tvStations.Nodes(NodeLastPlayed) _
               OrElse LangBox.Show(TF("Would you like to remove '{0}' from the last played list?", selectedNode.Text), "Remove station from last played list", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
            dbuser.Delete("tblLastPlayed", "StationId=" & CInt(selectedNode.Tag))
            LoadLastPlayed()
        Catch ex As Exception
            Logging.WriteLine("CmsRemoveStation: " & ex.ToString)
        End Try
    End Sub

    Private Sub CmsRestartStation_Click(sender As Object, e As EventArgs) Handles CmsRestartStation.Click
        Dim StationId As Integer = SelectedStationId()
        ' The restart flag lives on tblFavoritesLink, so only favourites can have it. The link is
        ' found the way IsFavorite finds it.
        If StationId = 0 OrElse Not IsFavorite(StationId) Then Exit Sub
        Try
            ' Writes the menu item's current checked state as 1 or 0 to the link row matched by
            ' FavoriteLinkWhere.
            dbuser.Update("tblFavoritesLink", New Dictionary(Of String, Object) From {
                                           {"AutoRestart", If(CmsRestartStation.Checked, 1, 0)}
                                           }, FavoriteLinkWhere(StationId), Nothing)
            NeedsUpdate = True
        Catch ex As Exception
            Logging.WriteLine("CmsRestartStation: " & ex.ToString)
            Exit Sub
        End Try
    End Sub

    Private Sub TvStations_DragEnter(sender As Object, e As DragEventArgs) Handles tvStations.DragEnter
        ' Only file drops are accepted; other data keeps the default no-drop effect.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.All
    End Sub

    ''' <summary>
    ''' Collects playlist entries from every dropped file that ClsPlaylist can load, then opens the
    ''' add-station dialog once per entry, prefilled with its title and stream.
    ''' </summary>
    Private Sub TvStations_DragDrop(sender As Object, e As DragEventArgs) Handles tvStations.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Try
                Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
                Dim pList As New List(Of ClsPlaylist.PlaylistClass)
                For Each file In files
                    Dim ClSpl As New ClsPlaylist
                    If ClSpl.Load(file) Then pList.AddRange(ClSpl.Playlist)
                Next

                If pList.Count = 0 Then
                    LangBox.Show("No usable stations in the dropped file(s).", "DragDrop files", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                    Exit Sub
                End If

                ' More than five entries needs confirmation, because each one opens its own
                ' dialog.
                If pList.Count > 5 AndAlso LangBox.Show(TF("That is {0} stations, you will get a dialog for each one.", pList.Count) & Environment.NewLine & "Continue?", "DragDrop files", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If

                For Each pl In pList
                    FrmStationAdd.txtName.Text = pl.DisplayTitle
                    FrmStationAdd.txtStream.Text = pl.Filepath
                    ' Cancel on any dialog stops the remaining entries; the entries already
                    ' accepted stay.
                    If FrmStationAdd.ShowDialog = System.Windows.Forms.DialogResult.Cancel Then
                        FrmStationAdd.Dispose()
                        Exit For
                    End If
                    ' Disposed after each dialog so the next entry gets a fresh form instead of
                    ' the previous one's state.
                    FrmStationAdd.Dispose()
                Next
                RefreshFavorites()
            Catch ex As Exception
                LangBox.Show("Made a booboo while drag and dropping:" & Environment.NewLine & ex.ToString, "DragDrop files", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                Logging.DumpStringTofile(ex, "TvStations_DragDrop", "")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Toggles the find box; opening it resets the result label and puts focus in the search text.
    ''' </summary>
    Private Sub MnuEditFind_Click(sender As Object, e As EventArgs) Handles mnuEditFind.Click
        If gbFind.Visible Then
            gbFind.Hide()
            Exit Sub
        End If
        lblResults.Text = T("Results: ") & "0"
        gbFind.Show()
        txtFind.Focus()
    End Sub

    Private Sub BtnFindClose_Click(sender As Object, e As EventArgs) Handles btnFindClose.Click
        gbFind.Hide()
    End Sub

    Private Sub TxtFind_KeyUp(sender As Object, e As KeyEventArgs) Handles txtFind.KeyUp
        ' Searching needs at least four characters, so short text disables the button and ignores
        ' Enter.
        btnFind.Enabled = (txtFind.TextLength >= 4)
        If btnFind.Enabled AndAlso e.KeyCode = Keys.Enter Then
            BtnFind_Click(Me, e)
        Else
            If e.KeyCode = Keys.Escape Then gbFind.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Highlights every matching node in the tree and can also start an online search. Old
    ''' highlights are cleared before counting, so each search shows only its own matches.
    ''' </summary>
    Private Sub BtnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        If txtFind.TextLength < 4 Then Exit Sub
        Dim WantedTerm As String = txtFind.Text.Trim
        If CbxSearchOnline.Checked Then
            FrmStationSearch.Show()
            FrmStationSearch.FindStationOnZENDEDOR(WantedTerm)
        End If
        tvStations.BeginUpdate()
        Try
            ' Only child nodes are compared, never the root nodes themselves; a station in both
            ' Favorites and a group counts twice.
            For Each Treen As TreeNode In tvStations.Nodes
                ClearRecursive(Treen)
            Next
            FindMatchCount = 0
            For Each Treen As TreeNode In tvStations.Nodes
                FindRecursive(Treen, WantedTerm)
            Next
            ' 0 shows "No results", 1 the singular text, anything more the count, e.g. "Found 3
            ' results".
            lblResults.Text = If(FindMatchCount > 0, If(FindMatchCount = 1, T("Found 1 result"), TF("Found {0} results", FindMatchCount)), T("No results"))
        Finally
            tvStations.EndUpdate()
        End Try
    End Sub

    Private Sub FindRecursive(ByVal tNode As TreeNode, ByVal Wanted As String)
        For Each t As TreeNode In tNode.Nodes
            ' Case-insensitive substring match; EnsureVisible expands the parents so every match
            ' can be seen.
            If t.Text.Contains(Wanted, StringComparison.OrdinalIgnoreCase) Then
                FindMatchCount += 1
                t.BackColor = Color.RosyBrown
                t.EnsureVisible()
            End If
            FindRecursive(t, Wanted)
        Next
    End Sub

    ''' <summary>
    ''' Resets the highlight on all descendants of the given node, leaving the node itself
    ''' unchanged.
    ''' </summary>
    Private Sub ClearRecursive(ByVal treeNode As TreeNode)
        For Each t As TreeNode In treeNode.Nodes
            t.BackColor = Color.Empty ' Return BackColor to default
            ClearRecursive(t) ' Call itself to remove recursively
        Next
    End Sub

    Private Sub MnuStationsExit_Click(sender As Object, e As EventArgs) Handles mnuStationsExit.Click
        Close()
    End Sub

    Public Sub MnuStationsReload_Click(sender As Object, e As EventArgs) Handles mnuStationsReload.Click
        LoadLists()
    End Sub

    Private Sub MnuStationsUpdate_Click(sender As Object, e As EventArgs) Handles mnuStationsUpdate.Click
        ' The update can take a while, so the user must confirm first; the two menus stay disabled
        ' until LoadNewGroups finishes.
        If LangBox.Show("This will update all the stations and groups from the server, this can take a while. Will you like to wait?", "Update stations and groups", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.No Then Exit Sub
        mnuStationsReload.Enabled = False
        mnuStationsUpdate.Enabled = False
        LoadNewGroups()
    End Sub


    ''' <summary>
    ''' Editing groups can change the selected station's data, so the cache is dropped and the next
    ''' selection reloads; the tree itself is not rebuilt here.
    ''' </summary>
    Private Sub MnuStationsARlists_Click(sender As Object, e As EventArgs) Handles mnuStationsARlists.Click
        FrmGroups.ShowDialog()
        FrmGroups.Dispose()
        If CurrentSelectedStation IsNot Nothing Then
            CurrentSelectedStation.Dispose()
            CurrentSelectedStation = Nothing
        End If
        LastNodeTag = Integer.MinValue
    End Sub

    Private Sub MnuStationAdd_Click(sender As Object, e As EventArgs) Handles mnuStationAdd.Click
        FrmStationAdd.ShowDialog()
        FrmStationAdd.Dispose()
        RefreshFavorites()
    End Sub

    Private Sub MnuStationsTru_Click(sender As Object, e As EventArgs) Handles mnuStationsTru.Click
        tvStations.CollapseAll()
    End Sub

    Private Sub MnuStationsEx_Click(sender As Object, e As EventArgs) Handles mnuStationsEx.Click
        tvStations.ExpandAll()
    End Sub

    Private Sub MnuStationsFindAdv_Click(sender As Object, e As EventArgs) Handles MnuStationsFindAdv.Click
        FrmStationSearch.Show()
    End Sub

    ''' <summary>
    ''' Maps the clicked menu item to its size; the 8pt item falls through to the default.
    ''' </summary>
    Private Sub MnuSettingsFontSize_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize10.Click, mnuSettingsFontSize12.Click, mnuSettingsFontSize14.Click, mnuSettingsFontSize16.Click, mnuSettingsFontSize8.Click
        Dim size As Integer = 8
        If sender Is mnuSettingsFontSize10 Then
            size = 10
        ElseIf sender Is mnuSettingsFontSize12 Then
            size = 12
        ElseIf sender Is mnuSettingsFontSize14 Then
            size = 14
        ElseIf sender Is mnuSettingsFontSize16 Then
            size = 16
        End If
        ApplyFontSize(size)
    End Sub

    ''' <summary>
    ''' Sizes other than 8, 10, 12, 14 and 16 become 8, e.g. a stored 11 becomes 8pt.
    ''' </summary>
    Private Sub ApplyFontSize(ByVal Size As Integer)
        Select Case Size
            Case 10, 12, 14, 16
            Case Else
                Size = 8
        End Select
        ' Font is an IDisposable the treeview holds a private reference to the previous assigned font.
        ' The source form (this) owns the initial object, so remember it before reassigning.
        Dim oldFont As Font = tvStations.Font
        ' A font the tree shares with its parent still belongs to the parent, so only a font
        ' created here is disposed.
        Dim OldFontIsShared As Boolean = tvStations.Parent IsNot Nothing AndAlso oldFont Is tvStations.Parent.Font
        tvStations.Font = New Font(oldFont.Name, Size)
        If oldFont IsNot Nothing AndAlso Not OldFontIsShared Then oldFont.Dispose()
        ' Exactly one font item ends up checked, matching the size applied.
        mnuSettingsFontSize8.Checked = (Size = 8)
        mnuSettingsFontSize10.Checked = (Size = 10)
        mnuSettingsFontSize12.Checked = (Size = 12)
        mnuSettingsFontSize14.Checked = (Size = 14)
        mnuSettingsFontSize16.Checked = (Size = 16)
    End Sub

    ''' <summary>
    ''' After the image list is refilled the tree is rebuilt, unless a build is already in progress.
    ''' </summary>
    Private Sub MnuSettingsIconSize_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize16.Click, mnuSettingsIconSize32.Click, mnuSettingsIconSize48.Click
        Dim size As Integer = 16
        If sender Is mnuSettingsIconSize32 Then
            size = 32
        ElseIf sender Is mnuSettingsIconSize48 Then
            size = 48
        End If
        ApplyIconSize(size)
        If Not Loading Then LoadLists()
    End Sub

    ' TreeView.ImageList is not IDisposable. The TreeView accesses it by reference only, which
    ' means the TreeView does not own it. 
    ' If you destroy (Dispose) an ImageList that's still used, most of the time you don't get a problem.
    ' This is where the .NET Framework is a bit forgiving and does some magic behind the scene's 
    ' When images (via ImageKey)get requested and the handle of the imagelist is destroyed, then it will 
    ' try to create a new handle instead.

    Private Sub ApplyIconSize(ByVal Size As Integer)
        ' Only 16, 32 and 48 are supported; any other value becomes 16, e.g. a stored 24 becomes
        ' 16.
        Select Case Size
            Case 32, 48
            Case Else
                Size = 16
        End Select
        mnuSettingsIconSize16.Checked = (Size = 16)
        mnuSettingsIconSize32.Checked = (Size = 32)
        mnuSettingsIconSize48.Checked = (Size = 48)
        ' Refills this form's own image list from the 128px source at the chosen size, passing the
        ' dark-theme flag to the loader.
        LoadImagesWithSize(New Size(Size, Size), ImageList128, ImgLst, tvStations, DarkMode.IsDarkFor(FormTheme))
    End Sub


End Class
