' Searches an online station directory for a typed name and shows the matches so the user can add
' stations to the local station table. FindStation validates and cleans the text, posts the query,
' checks the JSON reply and hands the station array to FillList. FillList fills two parallel
' stores, the Results table and the LbFind list. The double-click and selection handlers look up
' Results rows by list index, so the two stores must stay in the same order. The Searching flag
' stops a second search from starting while one is still running.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class FrmFind
    ''' <summary>
    ''' Holds one row per listed station, at the same index as its LbFind item, so that the Name,
    ''' Stream and other fields can be read back when the user picks an item.
    ''' </summary>
    Private ReadOnly Results As New DataTable()
    Private Searching As Boolean = False
    ''' <summary>
    ''' Read once when the form is created, so WndProc, which can run before Load, has a theme to
    ''' use.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Lets DarkMode see each message first, then runs the normal window handling.
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmFind_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = FrmMain.Icon
        Me.MinimumSize = New Size(320, 240)

        ' The column order matters: FillList adds rows by position, so its values must follow this
        ' same order.
        Results.Columns.Add("Id", GetType(Integer))
        Results.Columns.Add("Name", GetType(String))
        Results.Columns.Add("Location", GetType(String))
        Results.Columns.Add("Stream", GetType(String))
        Results.Columns.Add("Website", GetType(String))
        Results.Columns.Add("Type", GetType(Integer))
        Results.Columns.Add("Description", GetType(String))
        Results.Columns.Add("State", GetType(Integer))
        Results.Columns.Add("LastUpdate", GetType(Integer))
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
    End Sub

    Public Sub FindStation(StationName As String)
        ' check to see if we are already searching
        If Searching Then Return

        ' The length check uses the trimmed text before any characters are removed, so a name such
        ' as "!!!" passes this check and is then stripped to an empty query.
        Dim SearchText As String = If(StationName, "").Trim()
        If SearchText.Length < 3 Then
            LangBox.Show("Station to find has not enough letters please add more, this window will close", "Find station online error", , MessageBoxIcon.Exclamation)
            Me.Close()
            Return
        End If

        Searching = True
        Me.Text = "Find station: " & SearchText
        LbFind.Items.Clear()
        Results.Rows.Clear()

        Me.Cursor = Cursors.WaitCursor

        Dim RawResponse As String = ""
        Try
            ' Keeps only letters, digits, hyphen, space and slash, and the result is then
            ' URL-escaped. For example, "Radio 1!" becomes "Radio 1" and is sent as "Radio%201".
            Dim SafeSearch As String = Regex.Replace(SearchText, "[^A-Za-z0-9\-\ /]", "")

            Dim Para As String = "p=" & Tray_Streamer.Program_id & "&ty=find&v=" & VersionX(True) & "&v2=v2&FindStation=" & Uri.EscapeDataString(SafeSearch)
            RawResponse = Http_Request("https://www.station-directory.example/ts.php", Para, False, "")

            If String.IsNullOrWhiteSpace(RawResponse) Then
                LangBox.Show("The server did not answer, please try again later", "Find Station", , MessageBoxIcon.Exclamation)
                Return
            End If

            Dim JsonObject As JObject = JsonConvert.DeserializeObject(Of JObject)(RawResponse)
            If JsonObject Is Nothing Then
                LangBox.Show("The server sent something that is not usable", "Find Station", , MessageBoxIcon.Exclamation)
                Return
            End If

            ' Converted to lowercase so the comparisons below ignore case; a missing "response"
            ' value becomes "" and leads to the unexpected-answer message.
            Dim Response As String = TokenString(JsonObject("response")).ToLowerInvariant()

            ' A server-reported error closes the window; the other failure paths leave it open for
            ' another try.
            If Response = "error" Then
                LangBox.Show(TokenString(JsonObject("message")), "Find Station: " & TokenString(JsonObject("title")), , MessageBoxIcon.Information)
                Me.Close()
                Return
            End If

            If Response <> "succesfull" Then
                LangBox.Show("Unexpected answer from the server", "Find Station", , MessageBoxIcon.Exclamation)
                Return
            End If

            Dim Stations As JToken = JsonObject("stations")
            If Stations Is Nothing OrElse Stations.Count = 0 Then
                Me.Text = "Find station: no results for '" & SearchText & "'"
                Return
            End If

            FillList(Stations)

            Me.Text = "Find station: " & Results.Rows.Count & " found, double click to add"

        Catch jex As JsonReaderException
            Logging.DumpStringTofile(jex, RawResponse, "")
            LangBox.Show("Something is fishy with the returned data: " & Environment.NewLine & jex.Message, "Find Station", , MessageBoxIcon.Error)
            Me.Close()
        Catch ex As Exception
            Logging.DumpStringTofile(ex, RawResponse, "")
            LangBox.Show("Something went wrong while searching: " & Environment.NewLine & ex.Message, "Find Station", , MessageBoxIcon.Error)
        Finally
            ' Runs after every early Return as well, so the cursor and the Searching flag are
            ' always reset.
            Me.Cursor = Cursors.Default
            Searching = False
        End Try
    End Sub

    ''' <summary>
    ''' Each station is handled on its own, so one bad entry is logged and skipped without losing
    ''' the rest. An entry with no positive id or no name adds neither a row nor a list item, which
    ''' keeps both stores aligned.
    ''' </summary>
    Private Sub FillList(Stations As JToken)
        Dim Current As String = ""

        LbFind.BeginUpdate()
        Try
            For n As Integer = 0 To Stations.Count - 1
                Try
                    Dim S As JToken = Stations(n)
                    ' Saved before parsing so the catch below can log the exact entry that failed.
                    Current = S.ToString()

                    Dim StationId As Integer = TokenInt(S("id"))
                    Dim StationName As String = TokenString(S("name"))
                    If StationId <= 0 OrElse StationName.Length = 0 Then Continue For

                    Results.Rows.Add(
                        StationId,
                        StationName,
                        TokenString(S("location")),
                        TokenString(S("stream")),
                        TokenString(S("www")),
                        TokenInt(S("type")),
                        TokenString(S("description")),
                        TokenInt(S("state")),
                        TokenInt(S("lastupdate"))
                    )

                    Dim LocationText As String = TokenString(S("location"))
                    Dim Display As String = StationName
                    If LocationText.Length > 0 Then Display &= "  (" & LocationText & ")"
                    ' Only changes the text shown; the row is still added so that list and table
                    ' indexes keep matching.
                    If IsInStations(StationId) Then Display &= "  [already added]"
                    LbFind.Items.Add(Display)

                Catch ex As Exception
                    Logging.DumpStringTofile(ex, Current, "")
                End Try
            Next
        Finally
            LbFind.EndUpdate()
        End Try

    End Sub

    ' raised when a station has been added
    Public Event StationChosen(StationId As Integer)

    Private Sub LbFind_DoubleClick(sender As Object, e As EventArgs) Handles LbFind.DoubleClick
        AddSelected()
    End Sub

    Private Sub AddSelected()
        Dim RowIndex As Integer = LbFind.SelectedIndex
        ' The list index is used directly as the Results row index, which relies on FillList
        ' keeping them aligned.
        If RowIndex < 0 OrElse RowIndex >= Results.Rows.Count Then Return

        Dim Row As DataRow = Results.Rows(RowIndex)

        Dim StationId As Integer = ColumnInt(Row, "Id")
        If StationId <= 0 Then Return

        Try

            ' A station that is already stored is not written again, but the list item is still
            ' marked and the event is still raised.
            If Not IsInStations(StationId) Then
                ' add to database
                Dim Data2Insert As New Dictionary(Of Integer, List(Of String)) From {{
                    0, New List(Of String) From {
                      StationId.ToString,
                      SafeStr(Row("Name")),
                      SafeStr(Row("Location")),
                      SafeStr(Row("Website")),
                      SafeStr(Row("Stream")),
                      ColumnInt(Row, "Type").ToString(),
                      SafeStr(Row("Description")),
                      ColumnInt(Row, "State").ToString(),
                      ColumnInt(Row, "LastUpdate").ToString()}
               }}
                ' Values are passed by position, so the list above must follow this column order;
                ' Website goes to wUrl and Stream goes to sUrl.
                dbdata.InsertOrReplace("tblStations", "'StationId','StationName','location','wUrl','sUrl','StationType','StationDes','StationState','StationLastUpdate'", Data2Insert, Nothing)
            End If

            ' Mark in list, keep dialog open
            LbFind.Items(RowIndex) = SafeStr(Row("Name")) & "  [added]"

            RaiseEvent StationChosen(StationId)
        Catch ex As Exception
            Logging.WriteLine("FrmFind::AddSelected: " & ex.ToString())
            LangBox.Show("Could not add the station: " & Environment.NewLine & ex.Message, "Find Station", , MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub LbFind_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LbFind.SelectedIndexChanged
        Dim Index As Integer = LbFind.SelectedIndex
        If Index < 0 OrElse Index >= Results.Rows.Count Then Return

        Dim Desc As String = SafeStr(Results.Rows(Index)("Description"))
        ' Left unchanged when the description is empty, so the previous station's text stays in
        ' place.
        If Desc.Length > 0 Then LbFind.AccessibleDescription = Desc
    End Sub

    Private Sub FrmFind_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Dim W As Integer = Me.ClientSize.Width - LbFind.Location.X
        Dim H As Integer = Me.ClientSize.Height - LbFind.Location.Y
        ' Stretches the list from its top-left corner to the bottom-right of the client area, and
        ' skips sizes below 40 pixels.
        If W >= 40 AndAlso H >= 40 Then LbFind.Size = New Size(W, H)
    End Sub

    Private Shared Function TokenString(Token As JToken) As String
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return ""
        Return Token.ToString()
    End Function

    ''' <summary>
    ''' Missing or null values give 0, as does text that is not a whole number: " 42 " gives 42, but
    ''' "4.5" gives 0. FillList relies on this 0 to skip entries without an id.
    ''' </summary>
    Private Shared Function TokenInt(Token As JToken) As Integer
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return 0
        Dim I As Integer
        If Integer.TryParse(Token.ToString().Trim(), I) Then Return I
        Return 0
    End Function

End Class
