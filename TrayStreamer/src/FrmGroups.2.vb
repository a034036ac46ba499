Option Explicit On
Option Infer Off

Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class FrmGroups

    ''' <summary>
    ''' Filled by LoadRemote from the server reply. The Local column is True when a group of the
    ''' same name already exists in LocalGroups, and only rows with Local False are shown in
    ''' lbRemote.
    ''' </summary>
    Private ReadOnly RemoteGroups As New DataTable 'Holds remote groups
    ''' <summary>
    ''' Reloaded from tblGroups on each refresh. Its row order matches the positions in lbLocale
    ''' because LoadLocale fills the list from it row by row, so an index into lbLocale indexes this
    ''' table.
    ''' </summary>
    Private LocalGroups As New DataTable 'Holds local groups
    ''' <summary>
    ''' Left as Nothing, which is Date.MinValue, its hour difference to Now is very large, so the
    ''' first LoadRemote always sends a request.
    ''' </summary>
    Private LastUpdateDate As Date = Nothing 'Last update datetime
    ''' <summary>
    ''' Set by InsertGroups; on closing it chooses between loading only the new groups and a full
    ''' station reload.
    ''' </summary>
    Private NewGroupInserted As Boolean = False
    ''' <summary>
    ''' LoadRemoteList preselects remote groups whose lowercased name equals an entry. Closing
    ''' deletes an entry's .xml file once a local group of that name exists.
    ''' </summary>
    Public FirstStartFiles As New List(Of String) 'Ability to load old groups for first use (only old app owners)

    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, GetUserTheme())
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' The columns must be added before the first refresh below fills RemoteGroups.
    ''' </summary>
    Private Sub FrmGroups_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        RemoteGroups.Columns.Add("Id", GetType(Integer))
        RemoteGroups.Columns.Add("Name", GetType(String))
        RemoteGroups.Columns.Add("Description", GetType(String))
        RemoteGroups.Columns.Add("Lastupdate", GetType(Long))
        RemoteGroups.Columns.Add("Local", GetType(Boolean))

        bShowGroups = True
        Me.Icon = My.Forms.FrmMain.Icon
        ' Loads the local list first and then the remote list, so the remote Local flags can be
        ' computed.
        Call BtnRefresh_Click(Me, e)

        If FirstStartFiles.Count > 0 Then
            MessageBox.Show("The groupfiles that have been found are selected in the remote list, just click download and close this window to get them in the Group/Station manager", "Old groups found information", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        ' The selected position is used directly as a LocalGroups row index, which holds because
        ' the list was filled from that table in the same order.
        If Me.lbLocale.SelectedIndex > -1 Then

            Try
                If MessageBox.Show("Would you like to delete '" & Me.lbLocale.SelectedItem.ToString() & "' from your pc?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' Removes the group row and its station links in one call to Execute.
                    DBdata.Execute("DELETE FROM tblGroups WHERE GroupId=" & LocalGroups.Rows(Me.lbLocale.SelectedIndex)("GroupId") & "; DELETE FROM tblGroupStation WHERE GroupId=" & LocalGroups.Rows(Me.lbLocale.SelectedIndex)("GroupId"))

                    ' Within the cached hour LoadRemote does not recompute the Local flags, so
                    ' they are reset here to make the deleted group reappear in the remote list
                    ' after the refresh.
                    Dim row As DataRow() = RemoteGroups.Select("Id=" & LocalGroups.Rows(Me.lbLocale.SelectedIndex)("GroupId"))
                    For Each dr As DataRow In row
                        RemoteGroups.Rows(dr.Table.Rows.IndexOf(dr))("Local") = False
                    Next

                    Call BtnRefresh_Click(Me, e)

                End If

            Catch ex As Exception
                MessageBox.Show("There has been a problem deleting the local group: " & Environment.NewLine & ex.Message, "Groups: delete local", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Logging.WriteLine("Groups::DeleteGroup:" & ex.ToString)
            End Try

        End If

    End Sub

    Private Sub BtnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        Call InsertGroups()
        Call BtnRefresh_Click(Me, e)
    End Sub

    Private Sub LoadLocale()

        Try

            lbLocale.Items.Clear()

            ' Sorted by name, so list positions follow the same order as the table rows.
            LocalGroups = DBdata.GetData("SELECT * FROM tblGroups ORDER by GroupName ASC")

            If LocalGroups.Rows.Count > 0 Then
                Dim Counter As Integer
                For Counter = 0 To LocalGroups.Rows.Count - 1
                    Me.lbLocale.Items.Add(LocalGroups.Rows(Counter).Item("GroupName"))
                Next Counter
            End If

        Catch ex As Exception
            MessageBox.Show("There has been a problem loading the local groups: " & Environment.NewLine & ex.Message, "Groups: local list", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Logging.WriteLine("Groups::LoadLocale:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Within one hour of the last successful load, the list is rebuilt from RemoteGroups without a
    ''' request. Otherwise the groups are fetched from the server and parsed as JSON.
    ''' </summary>
    Private Sub LoadRemote()

        lbRemote.Items.Clear()
        btnDownload.Enabled = False

        If DateDiff(DateInterval.Hour, LastUpdateDate, Now) < 1 Then
            Call LoadRemoteList()
        Else

            ' Only spaces are encoded before posting; the other characters are sent as they are.
            Dim post As String = "p=" & Program_id & "&ty=GG&v=" & VersionX(True) & "&v2=v2"
            Dim Result As String = Http_Request("https://updates.example/ts.php", post.Replace(" ", "%20"), False, "")

            'If result timed out then exit
            If Result.ToLower.IndexOf("timed out") > 0 Then
                Logging.WriteLine("Time out: " & Result)
                MessageBox.Show("There has been an timeout, please try again later", "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' A reply that neither starts with "{" nor contains "err" is passed on to
            ' JObject.Parse, and a parse failure lands in the outer Catch with its own message.
            If Not Result.TrimStart.StartsWith("{") AndAlso Result.ToLower.IndexOf("err") >= 0 Then
                MessageBox.Show("There has been an error, please try again later", "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            'Ok answer.
            Try

                Dim Parser As JObject = JObject.Parse(Result)

                ' Any other response value shows no message and leaves RemoteGroups as it was.
                If Parser("response").ToString.ToLower = "succesfull" Then

                    Try

                        Dim LocalRows As DataRow()

                        ' Rows are cleared only after a success reply, so a timeout or error keeps
                        ' the rows from the previous load.
                        RemoteGroups.Rows.Clear()

                        'Load list
                        For counter As Integer = 0 To Parser("groups").Count - 1

                            'Bug fix: Inserted groupname earlier is renamed in the remote db
                            LocalRows = LocalGroups.Select("GroupName='" & Parser("groups")(counter)("name").ToString.Replace("'", "''") & "'")

                            ' The Local flag is matched by name, not by id. For example, a remote
                            ' group "Jazz" counts as local when tblGroups holds a row named
                            ' "Jazz", whatever its GroupId.
                            RemoteGroups.Rows.Add(
                                Parser("groups")(counter)("id"),
                                Parser("groups")(counter)("name"),
                                Parser("groups")(counter)("description"),
                                Parser("groups")(counter)("lastupdate"),
                                (LocalRows.Length > 0))

                        Next

                        Call LoadRemoteList()

                        LocalRows = Nothing

                        ' Stamped only after the list is built, so a parse failure causes a fresh
                        ' request on the next refresh.
                        LastUpdateDate = Now

                    Catch ex As Exception
                        MessageBox.Show("There has been a problem with parsing the groups: " & Environment.NewLine & ex.Message, "Groups: parse list", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Logging.WriteLine("Groups::LoadRemote::Parselist: " & ex.ToString)
                    End Try

                End If

                Parser = Nothing

            Catch ex As Exception
                MessageBox.Show("There has been a problem with getting the groups: " & Environment.NewLine & ex.Message, "Groups: get list", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Logging.WriteLine("Groups::LoadRemote:" & ex.ToString)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Adds only rows whose Local flag is False, so list positions do not line up with RemoteGroups
    ''' rows. The selection handlers therefore look rows up by name.
    ''' </summary>
    Private Sub LoadRemoteList()

        If RemoteGroups.Rows.Count <> 0 Then

            Try

                Dim Counter As Integer
                For Counter = 0 To RemoteGroups.Rows.Count - 1

                    If Not RemoteGroups.Rows(Counter).Item("Local") Then
                        lbRemote.Items.Add(RemoteGroups.Rows(Counter).Item("name"))

                        If FirstStartFiles.Count > 0 Then
                            For counter2 As Integer = 0 To FirstStartFiles.Count - 1
                                ' Only the list item is lowercased, so a FirstStartFiles entry
                                ' containing capitals never matches.
                                If lbRemote.Items(lbRemote.Items.Count - 1).ToString.ToLower = FirstStartFiles(counter2) Then
                                    lbRemote.SetSelected(lbRemote.Items.Count - 1, True)
                                End If
                            Next
                        End If
                    End If

                Next Counter

            Catch ex As Exception
                Logging.WriteLine("LoadRemoteList()" & ex.ToString)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' For each selected name the matching RemoteGroups row is found and written with REPLACE INTO.
    ''' A group already stored under the same GroupId is overwritten rather than duplicated.
    ''' </summary>
    Private Sub InsertGroups()

        If lbRemote.SelectedItems.Count > 0 And lbRemote.Items.Count > 0 Then

            Try

                Dim iDs As Integer = 0

                For counter As Integer = 0 To lbRemote.SelectedItems.Count - 1

                    iDs = 0

                    ' When several rows share the name, the loop keeps the index of the last one.
                    Dim row As DataRow() = RemoteGroups.Select("Name='" & lbRemote.SelectedItems(counter).ToString & "'")
                    For Each dr As DataRow In row
                        iDs = dr.Table.Rows.IndexOf(dr)
                    Next

                    'Load list
                    DBdata.Execute("REPLACE INTO tblGroups ('GroupId','GroupName','GroupDesc','GroupLastUpdate') values(" & CInt(RemoteGroups.Rows(iDs)("Id")) & ", '" & RemoteGroups.Rows(iDs)("Name").ToString.Replace("'", "''") & "', '" & RemoteGroups.Rows(iDs)("Description").ToString.Replace("'", "''") & "', " & RemoteGroups.Rows(iDs)("LastUpdate") & ");")
                    ' Marks the row local so it drops out of the remote list on the refresh that
                    ' follows, even when that refresh is served from the cache.
                    RemoteGroups.Rows(iDs)("Local") = True
                    NewGroupInserted = True

                Next

            Catch ex As Exception
                MessageBox.Show("There has been a problem with inserting the group: " & Environment.NewLine & ex.Message, "Groups: insert", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Logging.WriteLine("Groups::InsertGroups():" & ex.ToString)
            End Try

        End If

    End Sub

    Private Sub FrmGroups_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles MyBase.Closing

        bShowGroups = False

        ' An old group file is deleted only after a local group with its name exists, that is,
        ' once it has been imported. Otherwise the file is kept for a later start.
        If FirstStartFiles.Count > 0 Then

            Dim xfile As String
            Dim row As DataRow()
            For counter As Integer = 0 To FirstStartFiles.Count - 1
                xfile = Path.Combine(Application.StartupPath, FirstStartFiles(counter) & ".xml")
                row = LocalGroups.Select("GroupName='" & FirstStartFiles(counter) & "'")
                If File.Exists(xfile) Then
                    If row.Length > 0 Then
                        File.Delete(xfile)
                    End If
                End If
            Next

        End If

        ' After a download only the new groups are loaded into the stations window; otherwise a
        ' full reload runs.
        If NewGroupInserted Then
            FrmStations.LoadNewGroups()
        Else
            FrmStations.MnuStationsReload_Click(Me, e)
        End If

    End Sub

    Private Sub LbLocale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbLocale.SelectedIndexChanged

        If lbLocale.SelectedIndex > -1 And lbLocale.Items.Count > 0 Then

            ToolTip1.ToolTipTitle = lbLocale.SelectedItem.ToString

            ' Single quotes in the name are doubled for the DataTable filter, so a name such as
            ' Rock 'n' Roll still finds its row. Index 0 is the first row of that name.
            Dim row As DataRow = LocalGroups.Select("GroupName='" & lbLocale.SelectedItem.ToString.Replace("'", "''") & "'")(0)

            ToolTip1.ToolTipTitle = row("GroupName")
            ' GroupLastUpdate is converted with FromUnix and shown as a 24-hour time followed by
            ' the date.
            gbGroupInfo.Text = ToolTip1.ToolTipTitle & " (Last update on " & FromUnix(CInt(row("GroupLastUpdate")), False).ToString("HH:mm:ss dd/MM/yyyy") & ")"
            lblRemoteDescription.Text = row("GroupDesc")
            row = Nothing
            btnDelete.Enabled = True
        End If

    End Sub

    Private Sub LRemote_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbRemote.SelectedIndexChanged

        If lbRemote.SelectedIndex > -1 And lbRemote.Items.Count > 0 Then

            ' The row is found by the displayed name, because lbRemote leaves out the local rows
            ' and its positions differ from RemoteGroups rows.
            Dim row As DataRow = RemoteGroups.Select("Name='" & lbRemote.SelectedItem.ToString & "'")(0)

            ToolTip1.ToolTipTitle = row("Name")
            gbGroupInfo.Text = ToolTip1.ToolTipTitle & " (Last update on " & FromUnix(CInt(row("LastUpdate")), False).ToString("hh:mm:ss dd/MM/yyyy") & ")"
            lblRemoteDescription.Text = row("Description")
            btnDownload.Enabled = True
            row = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The button is disabled while both lists load. LoadLocale runs first because LoadRemote reads
    ''' LocalGroups to set the Local flags.
    ''' </summary>
    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        btnRefresh.Enabled = False
        Call LoadLocale()
        Call LoadRemote()
        btnRefresh.Enabled = True
    End Sub

End Class
