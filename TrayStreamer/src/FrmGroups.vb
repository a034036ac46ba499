' Shows two lists, the groups stored locally in tblGroups and the groups offered by a remote
' server, so the user can download remote groups into the local table or delete local ones. A
' refresh always loads the local list before the remote one, because each remote row's Local flag
' comes from the local names. The remote rows are cached in RemoteGroups for an hour, and only the
' rows not yet local are shown, through the RemoteRowIndex mapping. On close, legacy group files
' named in FirstStartFiles are deleted once a local group of that name exists, and the stations
' form is reloaded.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class FrmGroups
    ''' <summary>
    ''' Survives refreshes, so within the cache hour the remote list is rebuilt from these rows
    ''' instead of being fetched again.
    ''' </summary>
    Private ReadOnly RemoteGroups As New DataTable
    ''' <summary>
    ''' Rows come back in the same order as lbLocale items, so a list index is also a row index
    ''' here.
    ''' </summary>
    Private LocalGroups As DataTable

    ''' <summary>
    ''' MinValue means no successful fetch yet, so the next LoadRemote always asks the server.
    ''' </summary>
    Private LastUpdateDate As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Decides on close whether to load only the new groups or reload the whole stations list.
    ''' </summary>
    Private NewGroupInserted As Boolean = False

    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()

    ''' <summary>
    ''' Names without extension, matched case-insensitively against remote names to preselect them,
    ''' and exactly against local GroupName values on close to delete "&lt;name&gt;.xml".
    ''' </summary>
    Public FirstStartFiles As New List(Of String)
    ''' <summary>
    ''' Entry k holds the RemoteGroups row index of lbRemote item k; for example, if row 0 is local
    ''' and rows 1 and 2 are not, this holds [1, 2].
    ''' </summary>
    Private ReadOnly RemoteRowIndex As New List(Of Integer)

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Each message goes to DarkMode first and then to the base form.
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmGroups_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The columns must exist before the first refresh, and their order matches the argument
        ' order of Rows.Add in LoadRemote.
        RemoteGroups.Columns.Add("Id", GetType(Integer))
        RemoteGroups.Columns.Add("Name", GetType(String))
        RemoteGroups.Columns.Add("Description", GetType(String))
        RemoteGroups.Columns.Add("Lastupdate", GetType(Long))
        RemoteGroups.Columns.Add("Local", GetType(Boolean))

        bShowGroups = True

        Icon = FrmMain.Icon
        BtnRefresh_Click(Me, e)

        ' Shown after the refresh, so the matching remote entries are already selected.
        If FirstStartFiles.Count > 0 Then
            LangBox.Show(
                "The groupfiles that have been found are selected in the remote list, just click download and close this window to get them in the Group/Station manager",
                "Old groups found information", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
    End Sub

    Private Sub FrmGroups_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        bShowGroups = False
        For Each StartFile In FirstStartFiles
            Try
                Dim filePath = Path.Combine(Application.StartupPath, StartFile & ".xml")
                ' A legacy file is removed only when a local group of the same name exists, so
                ' nothing is deleted before it has been downloaded.
                If Not File.Exists(filePath) OrElse LocalGroups Is Nothing OrElse
                   LocalGroups.Select("GroupName=" & Quote(StartFile)).Length = 0 Then
                    Continue For
                End If

                File.Delete(filePath)
            Catch ex As Exception
                Logging.WriteLine("FrmGroups::Closing::delete " & StartFile & ": " & ex.Message)
            End Try
        Next

        Try
            ' Runs after the file cleanup; a failure here is only logged, so the form still
            ' closes.
            If NewGroupInserted Then
                FrmStations.LoadNewGroups()
            Else
                FrmStations.MnuStationsReload_Click(Me, e)
            End If
        Catch ex As Exception
            Logging.WriteLine("FrmGroups::Closing::reload: " & ex.ToString)
        End Try
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' Disabling the button blocks a second refresh while this one runs, and Finally re-enables
        ' it even if loading throws.
        btnRefresh.Enabled = False
        Cursor = Cursors.WaitCursor
        Try
            LoadLocale()
            LoadRemote()
        Finally
            Cursor = Cursors.Default
            btnRefresh.Enabled = True
        End Try
    End Sub

    Private Sub LoadLocale()
        Try
            lbLocale.Items.Clear()
            btnDelete.Enabled = False

            LocalGroups = dbdata.GetData("SELECT * FROM tblGroups ORDER by GroupName ASC")
            ' With no rows the list stays empty and the delete button stays disabled.
            If LocalGroups Is Nothing OrElse LocalGroups.Rows.Count = 0 Then Exit Sub

            lbLocale.BeginUpdate()
            Try
                For i1 As Integer = 0 To LocalGroups.Rows.Count - 1
                    lbLocale.Items.Add(SafeStr(LocalGroups.Rows(i1)("GroupName")))
                Next
            Finally
                lbLocale.EndUpdate()
            End Try
        Catch ex As Exception
            LangBox.Show("There has been a problem loading the local groups: " & Environment.NewLine & ex.Message,
                         "Groups: local list", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Logging.WriteLine("Groups::LoadLocale:" & ex.ToString)
        End Try
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim index As Integer = lbLocale.SelectedIndex
        If index < 0 OrElse LocalGroups Is Nothing OrElse index >= LocalGroups.Rows.Count Then Exit Sub

        Try
            Dim GroupId As Integer = ColumnInt(LocalGroups.Rows(index), "GroupId")
            ' A zero id is treated as no valid group and nothing is deleted.
            If GroupId = 0 Then Exit Sub

            If LangBox.Show("Would you like to delete '" & lbLocale.SelectedItem.ToString & "' from your pc?", "", MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then Exit Sub

            ' Removes the group and its station links in one statement.
            dbdata.Execute("DELETE FROM tblGroups WHERE GroupId=" & GroupId & "; DELETE FROM tblGroupStation WHERE GroupId=" & GroupId)

            ' Clears the flag on the cached remote row, so the group reappears in the remote list
            ' even when the list is served from the cache.
            Dim Rows As DataRow() = RemoteGroups.Select("Id=" & GroupId)
            For Each row As DataRow In Rows
                row("Local") = False
            Next

            BtnRefresh_Click(Me, e)
        Catch ex As Exception
            LangBox.Show("There has been a problem deleting the local group: " & Environment.NewLine & ex.Message,
                         "Groups: delete local", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Logging.WriteLine("Groups::DeleteGroup:" & ex.ToString)
        End Try
    End Sub

    Private Sub LbLocale_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles lbLocale.SelectedIndexChanged
        Dim index As Integer = lbLocale.SelectedIndex
        btnDelete.Enabled = False
        If index < 0 OrElse LocalGroups Is Nothing OrElse index >= LocalGroups.Rows.Count Then Exit Sub

        With LocalGroups.Rows(index)
            ToolTip1.ToolTipTitle = SafeStr(.Item("GroupName"))
            ' The last-update time is converted from a Unix value before formatting.
            gbGroupInfo.Text = ToolTip1.ToolTipTitle & " (Last update on " & FromUnix(ColumnInt(LocalGroups.Rows(index), "GroupLastUpdate"), False).ToString("HH:mm:ss dd/MM/yyyy") & ")"

            lblRemoteDescription.Text = SafeStr(.Item("GroupDesc"))
        End With
        btnDelete.Enabled = True
    End Sub

    Private Sub LoadRemote()
        lbRemote.Items.Clear()
        btnDownload.Enabled = False

        ' Within an hour of the last successful fetch, the list is rebuilt from the cached rows,
        ' whose Local flags are kept current by delete and download.
        If LastUpdateDate <> DateTime.MinValue AndAlso (DateTime.Now.Subtract(LastUpdateDate).TotalHours < 1) Then
            LoadRemoteList()
            Exit Sub
        End If

        Dim JSon As String = ""
        Try
            ' Only spaces are percent-encoded in the form data.
            Dim Data As String = "p=" & Program_id & "&ty=GG&v=" & VersionX(True) & "&v2=v2"
            JSon = Http_Request("https://groups.example/ts.php", Data.Replace(" ", "%20"), False, "")
            If String.IsNullOrWhiteSpace(JSon) Then
                LangBox.Show("The server did not answer, please try again later", "GetDbInfo Error", MessageBoxButtons.OK,
                             MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            ' Any answer that does not start with "{" counts as an error, and text containing
            ' "timed out" gets its own message.
            Dim bodyTrimmed = JSon.TrimStart()
            If Not bodyTrimmed.StartsWith("{") Then
                If bodyTrimmed.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) > -1 Then
                    Logging.WriteLine("Time out: " & JSon)
                    LangBox.Show("There has been an timeout, please try again later", "GetDbInfo Error", MessageBoxButtons.OK,
                                 MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    Exit Sub
                End If

                Logging.WriteLine("GetDbInfo non JSON answer: " & JSon)
                LangBox.Show("There has been an error, please try again later", "GetDbInfo Error", MessageBoxButtons.OK,
                             MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            Dim Parsed = JObject.Parse(JSon)

            ' The response field is compared case-insensitively; any other value shows a generic
            ' error.
            If TokenString(Parsed("response")).ToLowerInvariant = "succesfull" Then
                Dim Groups = Parsed("groups")
                ' An empty group array leaves the cached rows untouched and the timestamp unset,
                ' so the next refresh fetches again.
                If Groups Is Nothing OrElse Groups.Count() = 0 Then Exit Sub

                ' The old rows are cleared only after a valid answer with at least one group.
                RemoteGroups.Rows.Clear()
                For i1 As Integer = 0 To Groups.Count() - 1
                    Dim Name As String = TokenString(Groups(i1)("name"))
                    ' Entries without a name are skipped.
                    If Name.Length = 0 Then Continue For

                    Dim IsLocal As Boolean = False
                    ' Matching is by name, not by id.
                    If LocalGroups IsNot Nothing Then IsLocal = LocalGroups.Select("GroupName=" & Quote(Name)).Length > 0
                    RemoteGroups.Rows.Add(TokenInt(Groups(i1)("id")),
                                          Name,
                                          TokenString(Groups(i1)("description")),
                                          TokenLong(Groups(i1)("lastupdate")),
                                          IsLocal)
                Next
                LoadRemoteList()
                ' Set only after the list is built, so an exception earlier leaves the cache
                ' invalid and the next refresh retries.
                LastUpdateDate = DateTime.Now
            Else
                LangBox.Show("There has been an error, please try again later", "GetDbInfo Error", MessageBoxButtons.OK,
                             MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            End If
        Catch ex As Exception
            ' The raw answer is dumped together with the exception.
            Logging.DumpStringTofile(ex, JSon, "")
            LangBox.Show("There has been a problem with getting the groups: " & Environment.NewLine & ex.Message,
                         "Groups: get list", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Logging.WriteLine("Groups::LoadRemote:" & ex.ToString)
        End Try
    End Sub

    Private Sub LoadRemoteList()
        lbRemote.Items.Clear()
        RemoteRowIndex.Clear()

        If RemoteGroups.Rows.Count = 0 Then Exit Sub

        lbRemote.BeginUpdate()
        Try
            For i1 As Integer = 0 To RemoteGroups.Rows.Count - 1
                Dim row = RemoteGroups.Rows(i1)
                ' A DBNull flag counts as not local, so the row is shown.
                If row("Local") Is DBNull.Value OrElse Not CBool(row("Local")) Then
                    Dim Name As String = SafeStr(row("Name"))
                    lbRemote.Items.Add(Name)
                    RemoteRowIndex.Add(i1)
                    For Each FirstStartFile In FirstStartFiles
                        If String.Equals(Name, FirstStartFile, StringComparison.OrdinalIgnoreCase) Then
                            ' Selects every remote entry that matches a legacy file name, relying
                            ' on the list's multi-selection.
                            lbRemote.SetSelected(lbRemote.Items.Count - 1, True)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Logging.WriteLine("LoadRemoteList()" & ex.ToString)
        Finally
            lbRemote.EndUpdate()
        End Try
    End Sub

    Private Sub LbRemote_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbRemote.SelectedIndexChanged
        Dim index As Integer = lbRemote.SelectedIndex
        btnDownload.Enabled = False
        ' Guards against an index that has no mapping, for example while the list is being
        ' cleared.
        If index < 0 OrElse index >= RemoteRowIndex.Count Then Exit Sub

        With RemoteGroups.Rows(RemoteRowIndex(index))
            ToolTip1.ToolTipTitle = SafeStr(.Item("Name"))
            gbGroupInfo.Text = ToolTip1.ToolTipTitle & " (Last update on " & FromUnix(CLng(.Item("Lastupdate")), False).ToString("HH:mm:ss dd/MM/yyyy") & ")"
            lblRemoteDescription.Text = SafeStr(.Item("Description"))
        End With
        btnDownload.Enabled = True
    End Sub

    Private Sub BtnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        InsertGroups()
        BtnRefresh_Click(Me, e)
    End Sub

    Private Sub InsertGroups()
        If lbRemote.SelectedIndices.Count = 0 Then Exit Sub

        ' Keys are 0, 1, 2, … in selection order, since each key is the count before the add.
        Dim NewRows As New Dictionary(Of Integer, List(Of String))
        Try
            For Each selectedIndex As Integer In lbRemote.SelectedIndices
                ' Skips any selected index that has no entry in the mapping.
                If selectedIndex < 0 OrElse selectedIndex >= RemoteRowIndex.Count Then Continue For

                Dim row = RemoteGroups.Rows(RemoteRowIndex(selectedIndex))
                NewRows.Add(
                    NewRows.Count,
                    New List(Of String) From {
                        ColumnInt(row, "Id").ToString(),
                        SafeStr(row("Name")),
                        SafeStr(row("Description")),
                        CLng(row("Lastupdate")).ToString()
                    })
                ' Marking the row local hides it from the remote list on the refresh that follows
                ' the download.
                row("Local") = True
                NewGroupInserted = True
            Next

            ' Nothing is written when no selection mapped to a row.
            If NewRows.Count = 0 Then Exit Sub

            dbdata.Replace("tblGroups", "'GroupId','GroupName','GroupDesc','GroupLastUpdate'", NewRows, Nothing)
        Catch ex As Exception
            LangBox.Show("There has been a problem with inserting the group: " & Environment.NewLine & ex.Message,
                         "Groups: insert", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Logging.WriteLine("Groups::InsertGroups():" & ex.ToString)
        End Try
    End Sub

    Private Shared Function Quote(Value As String) As String
        ' Doubles apostrophes for a DataTable filter literal, and Nothing becomes ''; for example
        ' O'Neil becomes 'O''Neil'.
        Return "'" & If(Value, "").Replace("'", "''") & "'"
    End Function

    Private Shared Function TokenString(Token As JToken) As String
        ' Missing and JSON null tokens both give an empty string.
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return ""
        Return Token.ToString()
    End Function

    Private Shared Function TokenInt(Token As JToken) As Integer
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return 0
        Dim Value As Integer
        ' Parses the token's text, so a string "12" and a number 12 both give 12, while anything
        ' unparsable gives 0.
        If Integer.TryParse(Token.ToString().Trim(), Value) Then Return Value
        Return 0
    End Function

    Private Shared Function TokenLong(Token As JToken) As Long
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return 0
        Dim Value As Long
        ' Same rule as TokenInt but 64-bit, used for the Unix last-update values.
        If Long.TryParse(Token.ToString().Trim(), Value) Then Return Value
        Return 0
    End Function
End Class
