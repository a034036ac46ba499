''' <summary>
''' A form that shows two favorites lists side by side: the current user's, read through dbuser, and
''' another profile's, read from that profile's own SQLite file. From either list the user can play
''' a station, and a station from the profile list can be added to the current user's favorites.
''' LoadUserProfile opens the profile database and fills both trees. It also starts a background
''' worker that copies the profile's station ids into the shared station table, and the trees are
''' filled again when that worker finishes. Selecting a node records its tree in LastTreeView and
''' loads its station row for the info pane, and the play and add actions act on that tree's
''' selected node.
''' </summary>
Public Class FrmProfileStations
    ''' <summary>
    ''' DarkMode gets every window message, together with the user's theme, before the base form
    ''' processes it.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, GetUserTheme())
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Holds the station row loaded when a node is selected in either tree. InfoPane reads only row
    ''' 0 and treats Nothing as no selection.
    ''' </summary>
    Private CurrentSelectedStation As DataTable
    ''' <summary>
    ''' Rebuilt by LoadImagesWithSize from ImageList128 each time an icon size is chosen, for both
    ''' trees.
    ''' </summary>
    Private ImgLst As New ImageList
    ''' <summary>
    ''' The full path of the profile database file, set by LoadUserProfile.
    ''' </summary>
    Private UserProfile As String = ""
    ''' <summary>
    ''' Set when the profile file is missing, so that the Shown handler closes the form once it has
    ''' appeared.
    ''' </summary>
    Private BUnload As Boolean = False
    ''' <summary>
    ''' The profile connection is created on the first successful LoadUserProfile call and reused by
    ''' later calls.
    ''' </summary>
    Dim dbUserProfile As Sqlite_in
    ''' <summary>
    ''' The tree that last raised AfterSelect. It stays Nothing until a node is selected, and until
    ''' then the play and add handlers end in their catch blocks.
    ''' </summary>
    Dim LastTreeView As TreeView

    ''' <summary>
    ''' The current user's tree uses dbuser and the profile tree uses dbUserProfile, so the same
    ''' fill routine serves both.
    ''' </summary>
    Public Sub RefreshFavorites()
        RefreshFavoritesView(TvStationsCurrentUser, dbuser)
        RefreshFavoritesView(TvStationsProfile, dbUserProfile)
    End Sub
    ''' <summary>
    ''' Clears the tree, then adds one root node per favorite, sorted by station name. An empty list
    ''' leaves the tree empty and skips ExpandAll. Errors are shown in a message box and dumped to a
    ''' file instead of being thrown.
    ''' </summary>
    Private Sub RefreshFavoritesView(ByVal UseTreeview As TreeView, dbProfile As Sqlite_in)
        UseTreeview.Nodes.Clear()
        Try
            Using FavList As New DataView(GetFavorites(dbProfile))
                FavList.Sort = "StationName ASC"
                If FavList.Count = 0 Then Exit Sub
                For i As Integer = 0 To FavList.Count - 1
                    With UseTreeview
                        .Nodes.Add(New TreeNode(CStr(FavList(i)("StationName"))))
                        ' The Tag stores the negated id, so a row with id 7 gets Tag -7. The Tag >
                        ' 0 check in the play handler is therefore false for these nodes.
                        .Nodes(.Nodes.Count - 1).Tag = FavList(i)("id") * -1
                        ' The node icon is chosen from the row's stream type and station state
                        ' columns.
                        SetNodeIcon(.Nodes(.Nodes.Count - 1), CType(FavList(i)("StationType"), StationStreamType), FavList(i)("StationState"))
                    End With
                Next i
            End Using
            UseTreeview.ExpandAll()
        Catch ex As Exception
            MessageBox.Show("Refreshing your favorites gave an error: " & ex.Message, "Favorites refresh", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logging.DumpStringTofile(ex, "RefreshFavoritesView", "")
        End Try
    End Sub

    Private Sub FrmProfileStations_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The saved font size picks the matching menu handler. Any other value, such as 9, falls
        ' back to size 8.
        Select Case CInt(UserSettings.GetValue("StationsFntSize"))
            Case 10 : MnuSettingsFontSize10_Click(Me, e)
            Case 12 : MnuSettingsFontSize12_Click(Me, e)
            Case 14 : MnuSettingsFontSize14_Click(Me, e)
            Case 16 : MnuSettingsFontSize16_Click(Me, e)
            Case Else : MnuSettingsFontSize8_Click(Me, e)
        End Select
        ' Saved icon sizes other than 32 or 48 fall back to 16.
        Select Case CInt(UserSettings.GetValue("StationsIcoSize"))
            Case 32 : MnuSettingsIconSize32_Click(Me, e)
            Case 48 : MnuSettingsIconSize48_Click(Me, e)
            Case Else : MnuSettingsIconSize16_Click(Me, e)
        End Select
        Me.Icon = FrmMain.Icon
        TvStationsCurrentUser.Dock = DockStyle.Fill
        TvStationsProfile.Dock = DockStyle.Fill
        ' The split container and the info pane start below the menu strip, and Resize gives the
        ' split container the rest of the client area.
        SplitContainer1.Top = MenuStrip1.Height
        With PaneInfo
            .Visible = MnuStationsInfoPane.Checked
            .Top = MenuStrip1.Height
            .ClearLabels()
            .BoldHeaders = True
        End With
        ' Called directly so the first layout is applied without waiting for a resize event.
        FrmProfileStations_Resize(Me, e)
    End Sub
    ''' <summary>
    ''' Builds the file path in the startup folder, so the name "work" gives ts_user_work.db. If
    ''' that file is missing, the method warns, sets BUnload and returns without filling the trees.
    ''' The connection is opened only when none exists yet, and the worker is started only if it is
    ''' idle.
    ''' </summary>
    Public Sub LoadUserProfile(ByVal ProfileName As String)
        UserProfile = IO.Path.Combine(Application.StartupPath, "ts_user_" & ProfileName & ".db")
        If Not IO.File.Exists(UserProfile) Then
            MessageBox.Show("Userprofile '" & ProfileName & "' doesn't exits. This window will be closed", "Profile file not found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            BUnload = True
            Exit Sub
        End If
        Try
            If dbUserProfile Is Nothing Then
                dbUserProfile = New Sqlite_in(UserProfile, False)
                Me.Text = "Profile manager: loaded profile " & ProfileName
                'Get all missing favorites new from the profile
                If Not BgwGetStations.IsBusy Then BgwGetStations.RunWorkerAsync()
            End If
        Catch ex As Exception
            Logging.WriteLine("Profile manager::LoadUserProfile" & Environment.NewLine & ex.ToString)
            Me.Text = "Profile manager: PROFILE ERROR"
            MessageBox.Show("Something went wrong when trying to load the selected profile!", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Fills both trees at once. The worker's completion handler fills them again after station
        ' data has been updated.
        RefreshFavorites()
    End Sub
    Private Sub FrmProfileStations_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Closing here, after the form is shown, is how a missing profile file takes effect.
        If BUnload Then Me.Close()
    End Sub
    Private Sub TvStationsProfile_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TvStationsProfile.NodeMouseDoubleClick
        CmsPlayStation_Click(TvStationsProfile, e)
    End Sub
    ''' <summary>
    ''' The station comes from the selected node of LastTreeView, not from sender. Playback requires
    ''' a numeric Tag and a stream type that is neither empty nor -1.
    ''' </summary>
    Private Sub CmsPlayStation_Click(sender As Object, e As EventArgs) Handles cmsPlayStation.Click
        Try
            If Not IsNumeric(LastTreeView.SelectedNode.Tag) Then Exit Sub
            Dim StreamType As String = GetStationData(LastTreeView.SelectedNode.Tag, StationDataWhat.Type)
            If String.IsNullOrEmpty(StreamType) OrElse CInt(StreamType) = -1 Then 'Only start a stream when we think it's a valid station
                Exit Sub
            End If
            Try
                'add the played station to the database (favorites need to exists in the tblStation too)
                If Not IsFavorite(LastTreeView.SelectedNode.Tag) AndAlso CInt(LastTreeView.SelectedNode.Tag) > 0 Then
                    IsInStations(LastTreeView.SelectedNode.Tag)
                End If
            Catch
            End Try
            FrmMain.StreamStart(LastTreeView.SelectedNode.Tag)
        Catch ex As Exception
            Logging.WriteLine("cmsPlayStation: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Nodes with a non-numeric Tag and stations that are already favorites are skipped. Otherwise
    ''' the Tag is inserted into tblFavoritesLink with the current UTC time as a Unix timestamp, and
    ''' both trees are refreshed.
    ''' </summary>
    Private Sub CmsFavoAdd_Click(sender As Object, e As EventArgs) Handles cmsFavoAdd.Click
        Try
            If Not IsNumeric(LastTreeView.SelectedNode.Tag) OrElse IsFavorite(CInt(LastTreeView.SelectedNode.Tag)) Then Exit Sub
            dbuser.Execute("INSERT INTO tblFavoritesLink ('StationId','InsertTime') VALUES(" & CInt(LastTreeView.SelectedNode.Tag) & "," & ToUnix(Date.UtcNow) & ");")
            RefreshFavorites()
        Catch ex As Exception
            Logging.WriteLine("Add to favorites error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each font handler keeps each tree's font name, applies its own size to both trees and checks
    ''' only its own menu item, so the five items act as a radio group.
    ''' </summary>
    Private Sub MnuSettingsFontSize8_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize8.Click
        TvStationsCurrentUser.Font = New Font(TvStationsCurrentUser.Font.Name, 8)
        TvStationsProfile.Font = New Font(TvStationsProfile.Font.Name, 8)
        mnuSettingsFontSize8.Checked = True
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = False
    End Sub
    Private Sub MnuSettingsFontSize10_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize10.Click
        TvStationsCurrentUser.Font = New Font(TvStationsCurrentUser.Font.Name, 10)
        TvStationsProfile.Font = New Font(TvStationsProfile.Font.Name, 10)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = True
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = False
    End Sub
    Private Sub MnuSettingsFontSize12_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize12.Click
        TvStationsCurrentUser.Font = New Font(TvStationsCurrentUser.Font.Name, 12)
        TvStationsProfile.Font = New Font(TvStationsProfile.Font.Name, 12)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = True
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = False
    End Sub
    Private Sub MnuSettingsFontSize14_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize14.Click
        TvStationsCurrentUser.Font = New Font(TvStationsCurrentUser.Font.Name, 14)
        TvStationsProfile.Font = New Font(TvStationsProfile.Font.Name, 14)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = True
        mnuSettingsFontSize16.Checked = False
    End Sub
    Private Sub MnuSettingsFontSize16_Click(sender As Object, e As EventArgs) Handles mnuSettingsFontSize16.Click
        TvStationsCurrentUser.Font = New Font(TvStationsCurrentUser.Font.Name, 16)
        TvStationsProfile.Font = New Font(TvStationsProfile.Font.Name, 16)
        mnuSettingsFontSize8.Checked = False
        mnuSettingsFontSize10.Checked = False
        mnuSettingsFontSize12.Checked = False
        mnuSettingsFontSize14.Checked = False
        mnuSettingsFontSize16.Checked = True
    End Sub
    ''' <summary>
    ''' Each icon handler checks only its own item and rebuilds ImgLst at the chosen square size for
    ''' both trees.
    ''' </summary>
    Private Sub MnuSettingsIconSize16_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize16.Click
        mnuSettingsIconSize16.Checked = True
        mnuSettingsIconSize32.Checked = False
        mnuSettingsIconSize48.Checked = False
        LoadImagesWithSize(New Size(16, 16), ImageList128, ImgLst, TvStationsCurrentUser)
        LoadImagesWithSize(New Size(16, 16), ImageList128, ImgLst, TvStationsProfile)
    End Sub
    Private Sub MnuSettingsIconSize32_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize32.Click
        mnuSettingsIconSize16.Checked = False
        mnuSettingsIconSize32.Checked = True
        mnuSettingsIconSize48.Checked = False
        LoadImagesWithSize(New Size(32, 32), ImageList128, ImgLst, TvStationsCurrentUser)
        LoadImagesWithSize(New Size(32, 32), ImageList128, ImgLst, TvStationsProfile)
    End Sub
    Private Sub MnuSettingsIconSize48_Click(sender As Object, e As EventArgs) Handles mnuSettingsIconSize48.Click
        mnuSettingsIconSize16.Checked = False
        mnuSettingsIconSize32.Checked = False
        mnuSettingsIconSize48.Checked = True
        LoadImagesWithSize(New Size(48, 48), ImageList128, ImgLst, TvStationsCurrentUser)
        LoadImagesWithSize(New Size(48, 48), ImageList128, ImgLst, TvStationsProfile)
    End Sub

    ''' <summary>
    ''' Keeps the split container filling the client area below the menu strip.
    ''' </summary>
    Private Sub FrmProfileStations_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        SplitContainer1.Height = ClientSize.Height - MenuStrip1.Height
        SplitContainer1.Width = ClientSize.Width
    End Sub

    ''' <summary>
    ''' The pane's visibility and the collapsed state of SplitContainer2's first panel follow the
    ''' toggled check, and then the layout is applied again.
    ''' </summary>
    Private Sub MnuStationsInfoPane_Click(sender As Object, e As EventArgs) Handles MnuStationsInfoPane.Click
        MnuStationsInfoPane.Checked = Not MnuStationsInfoPane.Checked
        PaneInfo.Visible = MnuStationsInfoPane.Checked
        SplitContainer2.Panel1Collapsed = Not MnuStationsInfoPane.Checked
        Me.FrmProfileStations_Resize(Me, e)
    End Sub
    Private Sub TvStationsCurrentUser_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TvStationsCurrentUser.NodeMouseDoubleClick
        CmsPlayStation_Click(TvStationsCurrentUser, e)
    End Sub
    ''' <summary>
    ''' Fills the pane from row 0 of the selected station, or blanks every field when nothing is
    ''' selected. Play time is formatted by Clock. If a read fails, the error is logged and the
    ''' fields already set keep their new values.
    ''' </summary>
    Private Sub InfoPane()
        If IsNothing(CurrentSelectedStation) Then
            With PaneInfo
                .Stationname = ""
                .Stationtype = ""
                .Playtime = ""
                .Website = ""
                .StationLocation = ""
            End With
            Exit Sub
        End If
        Try
            With PaneInfo
                .Stationname = CurrentSelectedStation.Rows(0).Item("StationName")
                .Stationtype = ConvertStreamType(CurrentSelectedStation.Rows(0).Item("StationType")).ToString
                .Playtime = Clock(CurrentSelectedStation.Rows(0).Item("PlayTime"), True, True, False, False)
                .Website = CurrentSelectedStation.Rows(0).Item("wUrl").ToString
                .StationLocation = CurrentSelectedStation.Rows(0).Item("Location").ToString
            End With
        Catch ex As Exception
            Logging.WriteLine("ProfileStations::InfoPane: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Station ids above 0 from the profile's last-played and favorites
    ''' tables are inserted into tblStations, ignoring rows that already exist, and then
    ''' UpdateStations runs. Exceptions reach the completion handler through e.Error.
    ''' </summary>
    Private Sub BgwGetStations_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgwGetStations.DoWork
        dbdata.InsertOrIgnore("tblStations", dbUserProfile.GetData("Select StationId from tblLastPlayed where StationId >0 and StationId<>''"), Nothing)
        dbdata.InsertOrIgnore("tblStations", dbUserProfile.GetData("Select StationId from tblFavoritesLink where StationId >0 and StationId<>''"), Nothing)
        UpdateStations(Nothing)
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. It logs any worker error and refreshes both trees either way.
    ''' </summary>
    Private Sub BgwGetStations_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgwGetStations.RunWorkerCompleted
        If e.Error IsNot Nothing Then Logging.WriteLine("ProfileStations::BgwGetStations: " & e.Error.ToString)
        RefreshFavorites()
    End Sub

    ''' <summary>
    ''' LastTreeView is set before the numeric check, so even a node with a non-numeric Tag makes
    ''' this tree the target. Its station data is read with a Nothing database argument. Only
    ''' removal is enabled because these nodes are already favorites.
    ''' </summary>
    Private Sub TvStationsCurrentUser_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TvStationsCurrentUser.AfterSelect
        LastTreeView = TvStationsCurrentUser
        Try
            If Not IsNumeric(e.Node.Tag) Then Exit Sub
            CurrentSelectedStation = GetAllStationData(e.Node.Tag, Nothing)
            cmsFavoAdd.Enabled = False
            cmsFavoRem.Enabled = True
        Catch ex As Exception
            Logging.WriteLine("Add to favorites error: " & ex.ToString)
        End Try
        ' Runs even when the Tag is not numeric, and then it shows whatever station was selected
        ' before.
        InfoPane()
    End Sub
    ''' <summary>
    ''' Station data for this tree is read from the profile database. Adding is enabled and removal
    ''' is disabled, which is the reverse of the current user's tree.
    ''' </summary>
    Private Sub TvStationsProfile_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TvStationsProfile.AfterSelect
        LastTreeView = TvStationsProfile
        Try
            If Not IsNumeric(e.Node.Tag) Then Exit Sub
            CurrentSelectedStation = GetAllStationData(e.Node.Tag, dbUserProfile)
            cmsFavoAdd.Enabled = True
            cmsFavoRem.Enabled = False
        Catch ex As Exception
            Logging.WriteLine("Add to favorites error: " & ex.ToString)
        End Try
        InfoPane()
    End Sub

    ''' <summary>
    ''' Any key press in either tree tries to play the selected station of LastTreeView.
    ''' </summary>
    Private Sub TvStationsProfile_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TvStationsProfile.KeyPress
        CmsPlayStation_Click(TvStationsProfile, e)
    End Sub
    Private Sub TvStationsCurrentUser_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TvStationsCurrentUser.KeyPress
        CmsPlayStation_Click(TvStationsCurrentUser, e)
    End Sub
End Class
