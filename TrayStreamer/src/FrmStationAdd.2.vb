' Lets the user add a new favorite station or edit an existing one, and optionally submit it to an
' online station list. For editing, GetFavorite must run before the form loads, because it sets
' StationId, StationType and the shoutcast flag that Load and BtnAdd_Click read. BtnAdd_Click
' checks the input, rejects stream urls already in the station database, and then inserts or
' updates rows in the user database. If send-in is checked, the Psend panel replaces closing the
' form, and BtnSend_Click or BtnCancel_Click then clears the fields, refreshes the favorites list
' and closes.
Imports Newtonsoft.Json


Public Class FrmStationAdd
    ''' <summary>
    ''' Id of the station being edited, 0 for a new station
    ''' </summary>
    Dim StationId As Integer = 0

    ''' <summary>
    ''' Station type
    ''' </summary>
    Dim StationType As Integer = 0

    ''' <summary>
    ''' Flag the thing we got is a shoutcast entry
    ''' </summary>
    Dim StationIsShoutcast As Boolean = False

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' DarkMode sees each message with the current user theme before the base form handles it.
        DarkMode.WndProc(Me, m, GetUserTheme())
        MyBase.WndProc(m)
    End Sub 'WndProc

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If IsRealUrl(txtStream.Text) = False Then
            MessageBox.Show("Stream url is not a real url, please fix this", "Add a station: stream url check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtStream.BackColor = Color.Pink
            Exit Sub
        Else
            txtStream.BackColor = Color.LightGreen
        End If
        ' The website is optional. Empty text passes, 1 to 10 characters is rejected as too short,
        ' and anything longer must pass IsRealUrl. For example, "abc.nl" (6 chars) stops here with
        ' the too-short message.
        If txtWebsite.TextLength > 10 Then
            If IsRealUrl(txtWebsite.Text) = False Then
                MessageBox.Show("Website url is not a real url, please fix this", "Add a station: website url check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtWebsite.BackColor = Color.Pink
                Exit Sub
            Else
                txtWebsite.BackColor = Color.LimeGreen
            End If
        ElseIf txtWebsite.TextLength > 0 Then
            MessageBox.Show("Website url is to short", "Add a station: website url check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The description needs at least 11 characters. Unlike the url checks, this check does not
        ' color the box.
        If (txtDescription.TextLength < 11) Then
            MessageBox.Show("Description is to short, please make it longer", "Add a station: description length check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim i As Integer
        Try
            ' The duplicate check looks up the stream url in the station database (dbData), not in
            ' the user's favorites, and it runs for both add and update. The names of all matches
            ' are joined with ", " into the message. If the lookup throws, the error is logged and
            ' saving goes on.
            Dim dt As DataTable = dbData.GetValue("tblStations", "sUrl", txtStream.Text, "StationName")
            If dt.Rows.Count > 0 Then
                Dim Stations As String = ""
                For i = 0 To dt.Rows.Count - 1
                    Stations &= If(Stations.Length > 0, ", ", "") & dt.Rows(i).Item("StationName")
                Next
                MessageBox.Show("A station with that given stream url allready exist in the local db" + Environment.NewLine + "Search for " + Stations, "Add Station", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "StationAdd::BtnAdd_click: Check station exsists?", "")
        End Try
        Try
            ' StationId stays 0 unless GetFavorite set it, so 0 means insert and any other value
            ' means update.
            If StationId = 0 Then
                'Add
                Dim i2insert As New Dictionary(Of Integer, List(Of String)) From {
                         {
                             0, New List(Of String) From {txtName.Text, txtWebsite.Text, txtStream.Text, txtLocation.Text, ConvertStreamType(cbTypes.SelectedItem.ToString()), txtDescription.Text, 0}
                         }
                    }
                ' The first insert's return value is stored as FavId in the new tblFavoritesLink
                ' row. The link insert's own return value is then kept in i for the check below.
                i = dbUser.Insert("tblFavoritesStations", "'StationName','wurl','surl','location','StationType','StationDes','PlayTime'", i2insert, Nothing)
                i = dbUser.Insert("tblFavoritesLink", "'FavId','InsertTime'", New Dictionary(Of Integer, List(Of String)) From {
                         {
                             0, New List(Of String) From {i, ToUnix(DateTime.UtcNow)}
                         }
                    }, Nothing)
            Else
                'Update
                If StationIsShoutcast Then
                    Dim updateVal As New Dictionary(Of String, Object) From {
                             {"StationName", txtName.Text},
                             {"wurl", txtWebsite.Text},
                             {"surl", txtStream.Text},
                             {"StationType", ConvertStreamType(cbTypes.SelectedItem.ToString())},
                             {"StationDes", txtDescription.Text}
                        }
                    dbUser.Update("tblShoutCast", updateVal, "ShoutId=" + StationId.ToString(), Nothing)
                Else
                    Dim update2Val As New Dictionary(Of String, Object) From {
                             {"StationName", txtName.Text},
                             {"wurl", txtWebsite.Text},
                             {"surl", txtStream.Text},
                             {"location", txtLocation.Text},
                             {"StationType", ConvertStreamType(cbTypes.SelectedItem.ToString())},
                             {"StationDes", txtDescription.Text}
                        }
                    dbUser.Update("tblFavoritesStations", update2Val, "FavId=" + StationId.ToString(), Nothing)
                End If
                ' On update, i takes the edited id so that the i <= 0 failure check below also
                ' applies to updates.
                i = StationId
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "StationAdd::BtnAdd_click:add 2 favorites", "")
            MessageBox.Show("Something went wrong when inserting the new station. The message it gives: " + ex.Message, "Add Station error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' A non-positive i means the insert or update did not yield a usable id. The form stays
        ' open so the user can retry.
        If i <= 0 Then
            MessageBox.Show("Something went wrong when inserting your station into favorites" + Environment.NewLine() + "Id#" + i.ToString(), "New station input", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' chkSendIn is disabled for shoutcast entries, so only user stations can reach the send
        ' panel. Showing Psend leaves the form open, and the send or cancel buttons finish the
        ' job.
        If chkSendIn.Enabled = True AndAlso chkSendIn.Checked = True Then
            'Send it to us as well?
            Psend.Visible = True
        Else
            txtLocation.Text = ""
            txtName.Text = ""
            txtWebsite.Text = ""
            txtStream.Text = ""
            FrmStations.RefreshFavorites()
            Me.Close()
        End If
    End Sub

    Private Sub FrmStationAdd_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = FrmMain.Icon
        ' Every stream type enum value except "playlist" (matched case-insensitively) becomes an
        ' uppercase combo item. ConvertStreamType turns the selected text back into a type when
        ' saving or sending.
        Dim strams As Array = [Enum].GetValues(GetType(StationStreamType))
        Dim i As Integer
        For i = 0 To strams.Length() - 1
            If strams(i).ToString().ToLower() <> "playlist" Then cbTypes.Items.Add(strams(i).ToString().ToUpper())
        Next
        If StationId = 0 Then
            cbTypes.SelectedIndex = 0
        Else
            ' StationType from GetFavorite is used directly as the combo index, so it must already
            ' be set when Load runs.
            cbTypes.SelectedIndex = StationType
        End If
        Psend.Location = New Point(16, 7)
        ' Psend starts at (16,7) and stretches to the client area's right and bottom edges,
        ' covering the edit controls while it is shown.
        Psend.Size = New Size(ClientSize.Width - Psend.Location.X, ClientSize.Height - Psend.Location.Y)
        Psend.Visible = False
    End Sub

    Private Sub CheckTxt()
        ' The stream check runs last and enables btnAdd only when the name is also long enough.
        If txtName.TextLength < 5 Then
            btnAdd.Enabled = False
            txtName.BackColor = Color.Pink
        Else
            btnAdd.Enabled = True
            txtName.BackColor = Color.LightGreen
        End If
        ' The stream url needs at least 20 characters. For example, a 4-char name with a 25-char
        ' stream leaves btnAdd disabled, and a 5-char name with a 19-char stream does too.
        If txtStream.TextLength < 20 Then
            btnAdd.Enabled = False
            txtStream.BackColor = Color.Pink
        Else
            btnAdd.Enabled = txtName.TextLength >= 5
            txtStream.BackColor = Color.LightGreen
        End If
    End Sub

    Private Sub TxtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        CheckTxt()
    End Sub

    Private Sub TxtStream_TextChanged(sender As Object, e As EventArgs) Handles txtStream.TextChanged
        CheckTxt()
    End Sub

    Public Sub GetFavorite(Row As DataRow)
        Try
            ' The row's StationId is negated to find the link row. For example, a StationId of -7
            ' selects tblFavoritesLink id 7.
            Dim dTable As DataTable = dbUser.GetData("SELECT ShoutId,FavId FROM tblFavoritesLink WHERE id=" & (Row("StationId") * -1))
            If dTable.Rows.Count() > 0 Then
                ' A numeric ShoutId marks the link as a shoutcast entry. Otherwise the FavId is
                ' the id to edit, and the location is taken from the row.
                If IsNumeric(dTable.Rows(0).Item("ShoutId")) Then
                    StationId = dTable.Rows(0).Item("ShoutId")
                    StationIsShoutcast = True
                    chkSendIn.Enabled = False
                    chkSendIn.Checked = False
                    txtLocation.Enabled = False
                Else
                    StationId = dTable.Rows(0).Item("FavId")
                    StationIsShoutcast = False
                    txtLocation.Text = Row("location").ToString()
                End If
            Else
                MessageBox.Show("Something went wrong when loading the favorite station", "StationAdd::GetFavorite Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Close()
            End If
            ' Field loading runs whether or not the link row was found. Any exception here is only
            ' logged, and the button text is still changed to the update wording.
            StationType = CInt(Row("StationType"))
            txtName.Text = Row("StationName")
            txtStream.Text = Row("surl").ToString()
            txtWebsite.Text = Row("wurl").ToString()
            txtDescription.Text = Row("StationDes").ToString()
        Catch ex As Exception
            Logging.WriteLine("FrmStationAdd::GetFavorite: " & ex.ToString())
        End Try
        btnAdd.Text = "Update favorites"
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        If IsValidEmailFormat(TbEmail.Text) = False Then
            MessageBox.Show("This email adres isn't a valid email format, please check and try again", "Add a station: email check", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Free-text fields are escaped with Uri.EscapeDataString. The program id, version and
        ' converted type are appended as they are.
        Dim strParam As String = "p=" & Program_id & "&ty=NS&v=" & VersionX(True) & "&v2=v2&StationTitle=" & Uri.EscapeDataString(txtName.Text) &
            "&StreamUrl=" & Uri.EscapeDataString(txtStream.Text) & "&Description=" & Uri.EscapeDataString(txtDescription.Text) & "&email=" & Uri.EscapeDataString(TbEmail.Text) & "&WebUrl=" & Uri.EscapeDataString(txtWebsite.Text) & "&Type=" & ConvertStreamType(cbTypes.SelectedItem.ToString()) &
            "&Location=" & Uri.EscapeDataString(txtLocation.Text)
        ' Any spaces left in the unescaped parts are replaced with %20 before the request is sent.
        Dim strResult As String = Http_Request("https://www.streams.example/ts.php", strParam.Replace(" ", "%20"), False, "")
        ' Each response check is case-insensitive. A timeout or any occurrence of "err" keeps the
        ' form open so the user can try again.
        If strResult.ToLower().IndexOf("timed out") > 0 Then
            Logging.WriteLine("Time out: " & strResult)
            MessageBox.Show("There has been an timeout, please try again later", "Send a station", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If strResult.ToLower().IndexOf("err") >= 0 Then
            MessageBox.Show("There has been an error, please try again later", "Send a station", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Try
            ' A successful reply is expected to be a JSON object whose "message" field is shown to
            ' the user.
            MessageBox.Show(JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(strResult)("message").ToString(), "Send a station", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex1 As JsonReaderException
            MessageBox.Show("JSON data isn't JSON data: " + strResult, "StationAdd::BtnSend Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, strResult, "")
            MessageBox.Show("Something went wrong when sending the station. The message it gives: " + ex.Message, "Send Station error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The station is already saved locally at this point. So once the reply has been parsed,
        ' whether or not the parse succeeded, the form clears its fields, refreshes the favorites
        ' list and closes.
        txtLocation.Text = ""
        txtName.Text = ""
        txtWebsite.Text = ""
        txtStream.Text = ""
        FrmStations.RefreshFavorites()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancelling the send panel skips the submission only. The station was already stored, so
    ''' favorites are still refreshed before closing.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        txtLocation.Text = ""
        txtName.Text = ""
        txtWebsite.Text = ""
        txtStream.Text = ""
        FrmStations.RefreshFavorites()
        Me.Close()
    End Sub
End Class
