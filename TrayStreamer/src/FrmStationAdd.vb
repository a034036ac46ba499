' Lets the user add a station to their local favorites, or edit an existing favorite or
' tblShoutCast entry, and optionally submit a new station to an online service. A caller editing
' an entry calls GetFavorite with a row before the form loads; that sets StationId,
' StationIsShoutcast and StationType, which Load then reads to preselect the stream type. A
' StationId of zero means a new station. Text changes run CheckTxt to color the fields and gate
' the save button, while saving runs ValidateForSave, a duplicate lookup for new stations, then an
' insert or update. After a save with send-in checked the hidden send panel is shown and BtnSend
' posts the fields; otherwise ClearAndClose refreshes the favorites list and returns OK.
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class FrmStationAdd
    ''' <summary>
    ''' The theme is read once when the form is created and reused by WndProc, Load and
    ''' ValidationColor, so every color on this form follows that single value.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()

    ' --------------------------------------------------------------------
    ' Set or change values or get default
    ' --------------------------------------------------------------------
    Private StationId As Integer = 0
    ''' <summary>
    ''' StationId above is zero for a new station; otherwise GetFavorite sets it to a ShoutId or a
    ''' FavId. StationType is only read by Load to pick the combo index, and it is ignored for new
    ''' stations.
    ''' </summary>
    Private StationType As Integer = 0
    ''' <summary>
    ''' Chooses the target of an update: True writes tblShoutCast by ShoutId without location, False
    ''' writes tblFavoritesStations by FavId with location.
    ''' </summary>
    Private StationIsShoutcast As Boolean = False

    ' --------------------------------------------------------------------
    ' Enable darkmode or not
    ' --------------------------------------------------------------------
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The dark-mode handler sees each message before the default processing, using the form's
        ' fixed theme.
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    ' --------------------------------------------------------------------
    ' On startup set values
    ' --------------------------------------------------------------------
    Private Sub FrmStationAdd_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' --------------------------------------------------------------------
        ' Get icon
        ' --------------------------------------------------------------------
        Icon = FrmMain.Icon

        ' --------------------------------------------------------------------
        ' Fill combo
        ' --------------------------------------------------------------------
        For Each Value As StationStreamType In [Enum].GetValues(GetType(StationStreamType))
            ' Playlist is left out of the choices, so the combo holds one entry fewer than the
            ' enum. The items are upper-case names that ConvertStreamType turns back into a type
            ' id when saving or sending.
            If Value <> StationStreamType.playlist Then
                cbTypes.Items.Add(Value.ToString.ToUpperInvariant)
            End If
        Next

        ' --------------------------------------------------------------------
        ' Set type index
        ' --------------------------------------------------------------------
        Dim Index As Integer = If(StationId = 0, 0, StationType)

        ' A new station gets the first entry. When editing, the stored StationType is used
        ' directly as the index, and any value outside the list, such as a negative number or one
        ' past the last item, falls back to 0.
        If Index < 0 OrElse Index >= cbTypes.Items.Count Then
            Index = 0
        End If

        cbTypes.SelectedIndex = Index

        ' --------------------------------------------------------------------
        ' Set size
        ' -------------------------------------------------------------------- 
        Psend.Location = New Point(16, 7)
        ' The send panel is placed at (16, 7) and stretched to the bottom-right of the client
        ' area, so when it is shown it covers the entry fields. For example, a 400 by 300 client
        ' area gives a 384 by 293 panel.
        Psend.Size = New Size(ClientSize.Width - Psend.Location.X, ClientSize.Height - Psend.Location.Y)
        ' It stays hidden until BtnAdd_Click saves with send-in checked.
        Psend.Visible = False

        ' --------------------------------------------------------------------
        ' Set dark theme if needed
        ' --------------------------------------------------------------------
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
        ' Run once so that fields filled by GetFavorite get their colors and the save button its
        ' state before the user types anything.
        CheckTxt()
    End Sub

    ' --------------------------------------------------------------------
    ' Close screen
    ' --------------------------------------------------------------------
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Closes without setting DialogResult and without refreshing the favorites list, unlike
        ' the cancel button.
        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Cancel still goes through ClearAndClose, so the favorites list is refreshed and the
        ' dialog result is OK even when nothing was saved.
        ClearAndClose()
    End Sub

    ' --------------------------------------------------------------------
    ' Clear screen
    ' --------------------------------------------------------------------
    Private Sub ClearAndClose()
        ' --------------------------------------------------------------------
        ' Clear elements
        ' --------------------------------------------------------------------
        txtLocation.Text = ""
        ' Location, name, website and stream are emptied here; the description box and the type
        ' combo keep their values.
        txtName.Text = ""
        txtWebsite.Text = ""
        txtStream.Text = ""

        ' --------------------------------------------------------------------
        ' Refresh
        ' --------------------------------------------------------------------
        Try
            ' The refresh runs before the result is set. A failure is only logged, so the form
            ' still sets DialogResult to OK, which closes it when it is shown modally.
            FrmStations.RefreshFavorites()
        Catch Ex As Exception
            Logging.WriteLine("FrmStationAdd::RefreshFavorites: " & Ex.Message)
        End Try

        ' --------------------------------------------------------------------
        ' Close screen
        ' --------------------------------------------------------------------
        DialogResult = DialogResult.OK
    End Sub

    ' --------------------------------------------------------------------
    ' Return the approprite backgroud color for a field. Empty obviously
    ' implies Valid so we only need the combination
    '   Empty  Valid  Color
    '   True   False  SystemColors.Window
    '   False  True   Color.LightGreen
    '   False  False  Color.Pink
    ' In dark mode we use darker tints of the same hues so the user
    ' feedback (red = bad, green = good) is preserved without blasting
    ' the eye on an already-dark form.
    ' --------------------------------------------------------------------
    Private Function ValidationColor(ByVal Empty As Boolean, ByVal Valid As Boolean) As Color
        Dim Dark As Boolean = DarkMode.IsDarkFor(FormTheme)

        ' Empty wins over Valid, so an empty box gets the neutral color whatever Valid says.
        If Empty Then
            Return If(Dark, DarkMode.COL_DARK_SCROLL_BG, SystemColors.Window)
        ElseIf Valid Then
            ' A dark green tint (40, 80, 40) replaces LightGreen on a dark form.
            Return If(Dark, Color.FromArgb(40, 80, 40), Color.LightGreen)
        Else
            ' A dark red tint (90, 40, 40) replaces Pink on a dark form.
            Return If(Dark, Color.FromArgb(90, 40, 40), Color.Pink)
        End If
    End Function

    ' --------------------------------------------------------------------
    ' Check if information is ok to save and to enable save button
    ' --------------------------------------------------------------------
    Private Sub CheckTxt()
        ' --------------------------------------------------------------------
        ' Check length of needed textboxes and set the appropriate backgroud
        ' colors (respecting the current theme)
        ' --------------------------------------------------------------------
        Dim OkName As Boolean = txtName.Text.Trim.Length >= 5
        Dim OkStream As Boolean = txtStream.Text.Trim.Length >= 20

        ' Emptiness uses the raw TextLength, so a box holding only spaces is not empty and shows
        ' the invalid color. In the name box, "ab" is pink, an empty box is neutral and "Radio
        ' One" (9 characters) is green. The save button below is enabled only when both name and
        ' stream pass.
        txtName.BackColor = ValidationColor(txtName.TextLength = 0, OkName)
        txtStream.BackColor = ValidationColor(txtStream.TextLength = 0, OkStream)

        ' --------------------------------------------------------------------
        ' Enable or disable save button
        ' --------------------------------------------------------------------
        btnAdd.Enabled = If(OkName = False, False, OkStream)
    End Sub

    ' --------------------------------------------------------------------
    ' Text was changed so clear color,...
    ' --------------------------------------------------------------------
    Private Sub TxtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        ' Only name and stream drive the live check; website and description are checked only in
        ' ValidateForSave.
        CheckTxt()
    End Sub

    Private Sub TxtStream_TextChanged(sender As Object, e As EventArgs) Handles txtStream.TextChanged
        CheckTxt()
    End Sub

    ' --------------------------------------------------------------------
    ' Check if information is ok to save or not and give warning message
    ' when not
    ' --------------------------------------------------------------------
    Private Function ValidateForSave() As Boolean

        ' --------------------------------------------------------------------
        ' Check if stream is a real url
        ' --------------------------------------------------------------------
        If IsRealUrl(txtStream.Text) = False Then
            ' The checks run in order and stop at the first failure, so each save attempt shows at
            ' most one warning, and the failing box is colored invalid.
            LangBox.Show("Stream url is not a real url, please fix this", "Add a station: stream url check", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            txtStream.BackColor = ValidationColor(False, False)
            Return False
        End If
        ' A passing stream is recolored valid here, replacing any pink left by an earlier failed
        ' save.
        txtStream.BackColor = ValidationColor(False, True)

        ' --------------------------------------------------------------------
        ' If fieled, check that website is a real url
        ' --------------------------------------------------------------------
        If txtWebsite.Text.Trim.Length > 0 Then
            ' The website is optional: an empty or blank box skips the URL check and keeps its
            ' color.
            If IsRealUrl(txtWebsite.Text) = False Then
                LangBox.Show("Website url is not a real url, please fix this", "Add a station: website url check", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                txtWebsite.BackColor = ValidationColor(False, False)
                Return False
            End If
            txtWebsite.BackColor = ValidationColor(False, True)
        End If

        ' --------------------------------------------------------------------
        ' Check if description is long enought
        ' --------------------------------------------------------------------
        If txtDescription.Text.Trim.Length < 11 Then
            ' The description needs at least 11 trimmed characters; for example "Jazz music" has
            ' 10 and is rejected. No color is set on this box.
            LangBox.Show("Description is to short, please make it longer", "Add a station: description length check", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return False
        End If

        Return True
    End Function

    ' --------------------------------------------------------------------
    ' Look up the local SQLite db and check if the given is already there
    ' If yes return the name(s) that belog to it. An empty string is
    ' given if there is no station that has the actuall stream
    ' --------------------------------------------------------------------
    Private Function FindExisting(ByVal StreamUrl As String) As String
        ' Any failure while querying is logged and treated as no match, so a failed lookup lets
        ' the add go ahead instead of blocking it.
        Try
            ' Searches tblStations through dbdata, not the dbuser store that holds favorites,
            ' passing the URL as a parameter.
            Using Scom As New SQLiteCommand("SELECT StationName FROM tblStations WHERE sUrl=@url")
                ' The URL is trimmed to match how BtnAdd_Click stores it. Matching is exact, so a
                ' URL that differs only by a trailing slash is not found.
                Scom.Parameters.AddWithValue("@url", StreamUrl.Trim)
                Using Data As DataTable = dbdata.GetData(Scom)
                    ' No table or no rows gives an empty string, which BtnAdd_Click reads as not
                    ' present.
                    If Data Is Nothing OrElse Data.Rows.Count = 0 Then Return ""

                    Dim Names As New List(Of String)
                    For i As Integer = 0 To Data.Rows.Count - 1
                        ' Blank names are dropped, so rows holding only empty names also yield an
                        ' empty string. Names "A" and "B" give "A, B".
                        Dim Name As String = SafeStr(Data.Rows(i)("StationName"))
                        If Name.Length > 0 Then Names.Add(Name)
                    Next

                    Return String.Join(", ", Names)
                End Using
            End Using
        Catch Ex As Exception
            Logging.DumpStringTofile(Ex, "StationAdd::FindExisting", "")
            Return ""
        End Try
    End Function

    ' --------------------------------------------------------------------
    ' Add station to local database
    ' --------------------------------------------------------------------
    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' --------------------------------------------------------------------
        ' We just added a new station, so check validity of information
        ' --------------------------------------------------------------------
        If ValidateForSave() = False Then Exit Sub

        ' --------------------------------------------------------------------
        ' Only when this is a new station : Check if the stream url isn't
        ' already in the local db before adding
        ' --------------------------------------------------------------------
        If StationId = 0 Then
            ' The duplicate check runs only for new stations, so an edit may change the stream to
            ' one that already exists. When there are matches, their names are shown and the save
            ' is abandoned.
            Dim Existing As String = FindExisting(txtStream.Text)
            If Existing.Length > 0 Then
                LangBox.Show("A station with that given stream url allready exist in the local db" & Environment.NewLine & T("Search for ") & Existing, "Add Station", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If
        End If

        ' --------------------------------------------------------------------
        ' Add new station
        ' --------------------------------------------------------------------
        Dim RowIdAdded As Integer
        ' Any exception from type conversion, insert or update is logged and shown, and the
        ' handler stops. RowIdAdded is checked after this block.
        Try
            ' --------------------------------------------------------------------
            ' Set type
            ' --------------------------------------------------------------------
            Dim StationTypeId As Integer = ConvertStreamType(cbTypes.SelectedItem.ToString)

            ' --------------------------------------------------------------------
            ' Do the insert 
            ' --------------------------------------------------------------------
            If StationId = 0 Then
                ' --------------------------------------------------------------------
                ' Prepare dictionary
                ' --------------------------------------------------------------------
                Dim Data As New Dictionary(Of Integer, List(Of String)) From {
                        {0, New List(Of String) From {txtName.Text.Trim, txtWebsite.Text.Trim, txtStream.Text.Trim, txtLocation.Text.Trim, StationTypeId.ToString, txtDescription.Text.Trim, "0"}}
                    }

                ' --------------------------------------------------------------------
                ' Insert
                ' --------------------------------------------------------------------
                Dim InsertedStationId As Integer = dbuser.Insert("tblFavoritesStations", "'StationName','wurl','surl','location','StationType','StationDes','PlayTime'", Data, Nothing)

                ' --------------------------------------------------------------------
                ' On error
                ' --------------------------------------------------------------------
                If InsertedStationId <= 0 Then
                    ' A non-positive id from the station insert stops the save before any link row
                    ' is written. The seven values above line up in order with the seven quoted
                    ' columns, and PlayTime starts at 0. Next, a link row ties the new FavId to
                    ' the current UTC time in Unix seconds, and its returned id becomes
                    ' RowIdAdded.
                    LangBox.Show("Something went wrong when inserting your station into favorites" & Environment.NewLine & "Id#" & InsertedStationId, "New station input", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Exit Sub
                End If

                ' --------------------------------------------------------------------
                ' Add link information
                ' --------------------------------------------------------------------
                RowIdAdded = dbuser.Insert("tblFavoritesLink", "'FavId','InsertTime'", New Dictionary(Of Integer, List(Of String)) From {
                    {0,
                     New List(Of String) From {
                     InsertedStationId.ToString,
                     ToUnix(Date.UtcNow).ToString
                     }
                    }
                    }, Nothing)
            Else
                ' --------------------------------------------------------------------
                ' Prepare dictionary
                ' --------------------------------------------------------------------
                Dim Data As New Dictionary(Of String, Object) From {
                        {"StationName", txtName.Text.Trim},
                        {"wurl", txtWebsite.Text.Trim},
                        {"surl", txtStream.Text.Trim},
                        {"StationType", StationTypeId},
                        {"StationDes", txtDescription.Text.Trim}
                    }

                ' --------------------------------------------------------------------
                ' Update
                ' --------------------------------------------------------------------
                If StationIsShoutcast Then
                    ' Entries with a ShoutId are updated by that id and never get a location,
                    ' which matches GetFavorite disabling that box for them.
                    dbuser.Update("tblShoutCast", Data, "ShoutId=" & StationId, Nothing)
                Else
                    ' Location is added only for favorites, giving six columns instead of five.
                    Data.Add("location", txtLocation.Text.Trim)
                    dbuser.Update("tblFavoritesStations", Data, "FavId=" & StationId, Nothing)
                End If

                ' --------------------------------------------------------------------
                ' When edit work with existing favorite linking
                ' --------------------------------------------------------------------
                RowIdAdded = StationId
            End If
        Catch Ex As Exception
            ' Logged with a fixed context tag, then shown to the user together with the exception
            ' message.
            Logging.DumpStringTofile(Ex, "StationAdd::BtnAdd_click:add 2 favorites", "")
            LangBox.Show("Something went wrong when inserting the new station. The message it gives: " & Ex.Message, "Add Station error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Exit Sub
        End Try

        ' --------------------------------------------------------------------
        ' On error
        ' --------------------------------------------------------------------
        If RowIdAdded <= 0 Then
            ' For an edit, RowIdAdded equals StationId, so any positive id passes. For a new
            ' station it holds the id returned by the link insert.
            LangBox.Show("Something went wrong when inserting your station into favorites" & Environment.NewLine & "Id#" & RowIdAdded, "New station input", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        ' --------------------------------------------------------------------
        ' Only for stations to send off: open section 2
        ' For shoutcast and favorites that were added out of it. I clear
        ' the screen and close it (always add screen)
        ' --------------------------------------------------------------------
        If chkSendIn.Enabled AndAlso chkSendIn.Checked Then
            ' GetFavorite disables chkSendIn for ShoutId entries, so only favorites and new
            ' stations reach the send panel. The form stays open with the panel covering the
            ' fields, and BtnSend closes it later.
            Psend.Visible = True
            Exit Sub
        End If

        ' Without a send, the form closes with OK and the favorites list is refreshed.
        ClearAndClose()
    End Sub

    ' --------------------------------------------------------------------
    ' Get favorite information to fill in
    ' --------------------------------------------------------------------
    Public Sub GetFavorite(ByVal Row As DataRow)
        ' --------------------------------------------------------------------
        ' On error
        ' --------------------------------------------------------------------
        If Row Is Nothing Then Exit Sub

        ' --------------------------------------------------------------------
        ' Get data
        ' --------------------------------------------------------------------
        Try
            ' --------------------------------------------------------------------
            ' Get short info. We don't give all data because
            ' then we have to update everything. We only give FavId
            ' For ShoutId they are always lower than 0 in this app
            ' I use this here to tel them apart
            ' --------------------------------------------------------------------
            Dim LinkId As Integer = ColumnInt(Row, "StationId") * -1
            ' The row's StationId is negated to get the link id; for example, a StationId of -12
            ' looks up link row 12.
            Using Dt As DataTable = dbuser.GetData("SELECT ShoutId,FavId FROM tblFavoritesLink WHERE id=" & LinkId)
                ' A missing link row shows a warning and closes the form. Exit Sub leaves before
                ' the button text below is changed.
                If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then
                    LangBox.Show("Something went wrong when loading the favorite station", "StationAdd::GetFavorite Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Close()
                    Exit Sub
                End If

                Dim ShoutId As Integer = ColumnInt(Dt.Rows(0), "ShoutId")
                ' A positive ShoutId marks a tblShoutCast entry, so send-in and location are
                ' switched off because that update writes neither. Otherwise the FavId is used,
                ' and location is filled from the row.
                If ShoutId > 0 Then
                    StationId = ShoutId
                    StationIsShoutcast = True
                    chkSendIn.Enabled = False
                    chkSendIn.Checked = False
                    txtLocation.Enabled = False
                Else
                    StationId = ColumnInt(Dt.Rows(0), "FavId")
                    StationIsShoutcast = False

                    ' --------------------------------------------------------------------
                    ' Fill Location
                    ' --------------------------------------------------------------------
                    txtLocation.Text = SafeStr(Row("location"))
                End If
            End Using

            ' Read here so Load can preselect the type; this takes effect only when GetFavorite
            ' runs before the form loads.
            StationType = ColumnInt(Row, "StationType")

            ' --------------------------------------------------------------------
            ' Fill values
            ' --------------------------------------------------------------------
            txtName.Text = SafeStr(Row("StationName"))
            txtStream.Text = SafeStr(Row("surl"))
            txtWebsite.Text = SafeStr(Row("wurl"))
            txtDescription.Text = SafeStr(Row("StationDes"))
        Catch Ex As Exception
            ' Errors while reading columns are only logged. Fields already filled keep their
            ' values, and the button text below is still changed.
            Logging.WriteLine("FrmStationAdd::GetFavorite: " & Ex.ToString)
        End Try

        ' --------------------------------------------------------------------
        ' Change button text
        ' --------------------------------------------------------------------
        btnAdd.Text = T("Update favorites")
    End Sub

    ' --------------------------------------------------------------------
    ' Send station in if wanted
    ' --------------------------------------------------------------------
    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        ' --------------------------------------------------------------------
        ' Check mail address
        ' --------------------------------------------------------------------
        If IsValidEmailFormat(TbEmail.Text) = False Then
            ' A bad email is refused before the button is disabled, so the user can correct it and
            ' try again.
            LangBox.Show("This email adres isn't a valid email format, please check and try again", "Add a station: email check", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        ' --------------------------------------------------------------------
        ' Prevent double clicking of button, that's not wanted
        ' --------------------------------------------------------------------
        BtnSend.Enabled = False

        ' --------------------------------------------------------------------
        ' Send off information
        ' --------------------------------------------------------------------
        Dim Answer As String = ""
        Try
            ' --------------------------------------------------------------------
            ' Send information
            ' --------------------------------------------------------------------
            Dim post As String = "p=" & EscapeDataString(Program_id.ToString) &
                "&ty=NS" &
                "&v=" & EscapeDataString(VersionX(True)) &
                "&v2=v2" &
                "&StationTitle=" & EscapeDataString(txtName.Text.Trim) &
                "&StreamUrl=" & EscapeDataString(txtStream.Text.Trim) &
                "&Description=" & EscapeDataString(txtDescription.Text.Trim) &
                "&email=" & EscapeDataString(TbEmail.Text.Trim) &
                "&WebUrl=" & EscapeDataString(txtWebsite.Text.Trim) &
                "&Type=" & CInt(ConvertStreamType(cbTypes.SelectedItem.ToString)) &
                "&Location=" & EscapeDataString(txtLocation.Text.Trim)

            ' Each text value is URL-escaped into a form body, the type is sent as its plain
            ' number, and the body is posted. An empty or whitespace reply is treated as no
            ' answer.
            Answer = Http_Request("https://www.stations-submit.example/ts.php", post, False, "")

            ' --------------------------------------------------------------------
            ' No answer
            ' --------------------------------------------------------------------
            If String.IsNullOrWhiteSpace(Answer) Then
                LangBox.Show("There has been no answer, please try again later", "Send a station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            ' --------------------------------------------------------------------
            ' Deserialize answer. Except when answer not JSON
            ' --------------------------------------------------------------------
            Dim TrimmedAnswer As String = Answer.TrimStart
            ' Replies that do not start with "{" after leading whitespace are not parsed. If such
            ' a reply contains "timed out" in any letter case, the user gets a timeout message;
            ' any other reply gets a generic error. Both cases are logged.
            If Not TrimmedAnswer.StartsWith("{") Then
                ' Check if response timed out
                If TrimmedAnswer.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) > -1 Then
                    Logging.WriteLine("Time out: " & Answer)
                    LangBox.Show("There has been an timeout, please try again later", "Send a station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Else
                    Logging.WriteLine("Send a station, non JSON answer: " & Answer)
                    LangBox.Show("There has been an error, please try again later", "Send a station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End If
                Exit Sub
            End If

            ' --------------------------------------------------------------------
            ' Deserialize answer
            ' --------------------------------------------------------------------
            Dim Obj As JObject = JsonConvert.DeserializeObject(Of JObject)(Answer)
            ' The message field is shown when present; otherwise the raw reply is shown.
            Dim Message As String = If(Obj Is Nothing OrElse Obj("message") Is Nothing, Answer, Obj("message").ToString)
            ' Success needs a response field whose lower-cased text equals the exact expected
            ' word. Any other value shows the message with a warning icon and keeps the form open.
            Dim Success As Boolean = Obj IsNot Nothing AndAlso Obj("response") IsNot Nothing AndAlso Obj("response").ToString.ToLowerInvariant = "succesfull"

            LangBox.Show(Message, "Send a station", MessageBoxButtons.OK, If(Success, MessageBoxIcon.Information, MessageBoxIcon.Warning), MessageBoxDefaultButton.Button1)
            If Success = False Then Exit Sub
        Catch Ex As JsonReaderException
            ' Reached when the reply starts with "{" but is not valid JSON; the raw reply is
            ' shown.
            LangBox.Show("JSON data isn't JSON data: " & Answer, "StationAdd::BtnSend Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Exit Sub
        Catch Ex As Exception
            ' For any other failure, the raw reply is passed in as the log context.
            Logging.DumpStringTofile(Ex, Answer, "")

            LangBox.Show("Something went wrong when sending the station. The message it gives: " & Ex.Message, "Send Station error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Exit Sub
        Finally
            ' Runs on every exit from the Try, including each Exit Sub, so the send button is
            ' enabled again after success or failure. Only a successful reply reaches
            ' ClearAndClose below.
            BtnSend.Enabled = True
        End Try

        ' --------------------------------------------------------------------
        ' Clear everything
        ' --------------------------------------------------------------------
        ClearAndClose()
    End Sub
End Class
