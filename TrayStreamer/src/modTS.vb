Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SQLite
Imports System.Data.Common
Imports System.Net.Mail

Module modTS

    ''' <summary>
    ''' Backoff period: after a failed groups request, GetGroupsUpdate will not call the server
    ''' again for this many hours.
    ''' </summary>
    Private Const GroupsRetryHours As Integer = 6

    ''' <summary>
    ''' Date.MinValue means there is no backoff, because Date.UtcNow is always later.
    ''' GetGroupsUpdate sets this on failure and resets it after any parsed answer.
    ''' </summary>
    Private GroupsRetryAfterUtc As Date = Date.MinValue

    ''' <summary>
    ''' Column order for new tblStations rows; it must match the order of the nine values
    ''' UpsertStation appends to a batch.
    ''' </summary>
    Private ReadOnly StationColumns As String = "'StationId','StationName','location','wUrl','sUrl','StationType','StationDes','StationState','StationLastUpdate'"

    ''' <summary>
    '''   Image indexes that are inverted when dark mode is used.
    ''' </summary>
    Private ReadOnly DarkInvertIcons As Integer() = {0, 1, 5}

    Public Station As New StationDataSmall
    Public Streaminfo As New StreamInfoData
    Public bShowGroups As Boolean = False
    Public Logging As New DebugWriter("")
    ''' <summary>
    ''' Combined with DbUserNew in IsDbDataNew.
    ''' </summary>
    Public DbDataNew As Boolean = False
    Public DbUserNew As Boolean = False
    ''' <summary>
    ''' Catalogue database: tblStations, tblGroups and tblGroupStation are read and written through
    ''' this.
    ''' </summary>
    Public dbdata As Sqlite_in
    ''' <summary>
    ''' User database: tblFavoritesLink, tblLastPlayed and the ShoutCast, RadioBrowser and
    ''' own-favorite station tables.
    ''' </summary>
    Public dbuser As Sqlite_in
    Public ProgSettings As ClsMySettings
    Public UserSettings As ClsMySettings

    Public ReadOnly Property IsDbDataNew() As Boolean

        Get
            ' True only when the catalogue DB was just created and the user DB was not; when both
            ' are new this is False.
            Return DbDataNew AndAlso Not DbUserNew
        End Get

    End Property

#Region "Communication with program update server."

    ''' <summary>
    ''' Sends one request and returns the parsed answer only when its "response" field reads
    ''' "succesfull"; every other outcome is logged and gives Nothing. RawAnswer is ByRef so callers
    ''' can dump or show the server text even when Nothing is returned. Extra must start with
    ''' "&amp;": for RequestType "SLG" and Extra "&amp;id=7" the body ends in "&amp;v2=v2&amp;id=7".
    ''' </summary>
    Private Function ApiRequest(ByVal RequestType As String, Optional ByVal Extra As String = "", Optional ByRef RawAnswer As String = "") As JObject

        ' Cleared first so a caller never sees text from an earlier call if Http_Request throws.
        RawAnswer = ""

        Try

            Dim Request As String = "p=" & Program_id & "&" &
                        "ty=" & RequestType & "&" &
                        "v=" & VersionX(True) & "&" &
                        "v2=v2" &
                        Extra

            ' Only spaces are escaped here, so any other special characters in Extra must already
            ' be escaped by the caller, as RapportStation does for the stream URL.
            RawAnswer = Http_Request("https://www.zendedor.be/ts.php", Request.Replace(" ", "%20"), False, "")

            If String.IsNullOrWhiteSpace(RawAnswer) Then
                Logging.WriteLine($"ApiRequest({RequestType}): empty answer")
                Return Nothing
            End If

            ' The trimmed copy is used only for the checks below; the untrimmed RawAnswer is what
            ' gets parsed.
            Dim check As String = RawAnswer.TrimStart()

            If check.StartsWith("err", StringComparison.OrdinalIgnoreCase) Then
                Logging.WriteLine($"ApiRequest({RequestType}) error answer: {RawAnswer}")
                Return Nothing
            End If

            ' The time-out text is treated as a failure only when the answer is not JSON, so a
            ' JSON reply whose message mentions a time-out is still parsed.
            If check.Contains("timed out", StringComparison.OrdinalIgnoreCase) AndAlso
               Not check.StartsWith("{"c) Then
                Logging.WriteLine($"Time out: {RawAnswer}")
                Return Nothing
            End If

            If Not check.StartsWith("{"c) Then
                Logging.WriteLine($"ApiRequest({RequestType}) non JSON answer: {RawAnswer}")
                Return Nothing
            End If

            Dim ApiAnswer As JObject = JsonConvert.DeserializeObject(Of JObject)(RawAnswer)
            If ApiAnswer Is Nothing Then
                Return Nothing
            End If

            ' TokenString gives "" for a missing field, so an answer without "response" falls to
            ' Case Else.
            Dim Response As String = TokenString(ApiAnswer("response")).ToLowerInvariant

            Select Case Response
                Case "error"
                    Logging.WriteLine($"ApiRequest({RequestType}) response error: {TokenString(ApiAnswer("message"))}")
                    Return Nothing
                ' Matched literally, lowercased, against the server's wording; any other spelling
                ' is treated as unexpected.
                Case "succesfull"
                    Return ApiAnswer
                Case Else
                    Logging.WriteLine($"ApiRequest({RequestType}) unexpected response: {Response}")
                    Return Nothing
            End Select

        Catch ex As JsonReaderException
            ' Parse errors and all other exceptions both dump the raw answer and fall through to
            ' Return Nothing.
            Logging.DumpStringTofile(ex, RawAnswer, "")
        Catch ex As Exception
            Logging.DumpStringTofile(ex, RawAnswer, "")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Refreshes name, description and timestamp of groups already in tblGroups whose server
    ''' lastupdate differs from the stored one; groups not yet in the table are skipped. Returns
    ''' True only when a non-empty list was processed. Example: stored 100 and server 120 means the
    ''' group is rewritten, while server 100 means it is skipped.
    ''' </summary>
    Public Function GetGroupsUpdate() As Boolean

        ' Still inside the backoff window set by an earlier failure, so the server is not
        ' contacted.
        If Date.UtcNow < GroupsRetryAfterUtc Then
            Return False
        End If

        Dim RawAnswer As String = ""
        Dim ApiAnswer As JObject = ApiRequest("GG", RawAnswer:=RawAnswer)

        If ApiAnswer Is Nothing Then
            'API/network/parsing problem — stick with existing groups in DB
            GroupsRetryAfterUtc = Date.UtcNow.AddHours(GroupsRetryHours)
            Logging.WriteLine($"GetGroupsUpdate: server not available, next try after {GroupsRetryAfterUtc.ToLocalTime():HH:mm}")
            Return False
        End If

        ' Any parsed answer ends the backoff, even if writing the groups fails afterwards.
        GroupsRetryAfterUtc = Date.MinValue

        'Groups fetched — update them in the DB
        Try

            Dim Groups As JArray = TryCast(ApiAnswer("groups"), JArray)

            'If JArray is empty or missing, then no changes in groups
            If Groups Is Nothing OrElse Groups.Count = 0 Then
                ' The check time is stored, in UTC, even when nothing changed, so the last contact
                ' is recorded.
                ProgSettings.SetValue("UpdLstTime", Date.UtcNow)
                ProgSettings.Save()
                Return False
            End If

            'Create a list with only changed groups
            Dim AddBatch As New Dictionary(Of Integer, List(Of String))

            For i As Integer = 0 To Groups.Count - 1

                Dim GroupId As Integer = TokenInt(Groups(i)("id"))
                Dim GroupLastUpdate As Integer = TokenInt(Groups(i)("lastupdate"))

                'Check existing group to update it.
                Dim CurrentLastUpdate As Integer = 0

                Try
                    ' A missing row or a value that cannot convert to Integer ends up as 0, which
                    ' the test below treats as "not in table".
                    CurrentLastUpdate = dbdata.GetValue("tblGroups", "GroupId", GroupId, "GroupLastUpdate")
                Catch ex As Exception
                    CurrentLastUpdate = 0
                End Try

                If CurrentLastUpdate = 0 OrElse GroupLastUpdate = CurrentLastUpdate Then
                    'Not in table or not changed
                    Continue For
                End If

                'Groups that need an update (CurrentLastUpdate <> GroupLastUpdate)
                AddBatch.Add(AddBatch.Count,
                    New List(Of String) From {
                        GroupId.ToString,
                        TokenString(Groups(i)("name")),
                        TokenString(Groups(i)("description")),
                        GroupLastUpdate.ToString
                    }
                )

                'Write the changed groups.

                If AddBatch.Count >= 240 Then
                    ' Flushed every 240 rows: 240 rows of 4 values is 960 values per call. The
                    ' other batch sizes in this module (455 × 2 = 910, 110 × 9 = 990) also stay
                    ' under 1000 values per call.
                    dbdata.Replace("tblGroups", "'GroupId','GroupName','GroupDesc','GroupLastUpdate'", AddBatch, Nothing)
                    ' Clearing matters because the batch keys come from AddBatch.Count, so they
                    ' restart at 0 for the next batch.
                    AddBatch.Clear()
                End If

            Next

            ' Writes the last partial batch.
            If AddBatch.Count > 0 Then
                dbdata.Replace("tblGroups", "'GroupId','GroupName','GroupDesc','GroupLastUpdate'", AddBatch, Nothing)
                AddBatch.Clear()
            End If

            ' Stored only on this success path, so a failed write leaves the previous timestamp.
            ProgSettings.SetValue("UpdLstTime", Date.UtcNow)
            ProgSettings.Save()
            Return True

        Catch ex As Exception
            ' Any failure while writing is logged with the raw server answer; rows written by
            ' earlier flushes stay in the DB.
            Logging.DumpStringTofile(ex, RawAnswer, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the station links of one group from the server list and adds or refreshes the
    ''' stations themselves. A GroupId of -1 is rejected before any request. An empty or missing
    ''' list returns False before the DELETE, so the existing links are kept.
    ''' </summary>
    Public Function StationListbyGroup(ByVal GroupId As Integer, Optional ByVal pbOut As ProgressBar = Nothing) As Boolean

        Dim RawAnswer As String = ""
        Dim StationString As String = ""

        If GroupId = -1 Then Return False

        Dim ApiAnswer As JObject = ApiRequest("SLG", "&id=" & GroupId, RawAnswer)
        If ApiAnswer Is Nothing Then Return False

        Try

            Dim Stations As JArray = TryCast(ApiAnswer("stations"), JArray)

            'If JArray is empty or missing, then no changes in stations
            If Stations Is Nothing OrElse Stations.Count = 0 Then
                Return False
            End If

            ' The bar is sized to the server list; SetProgressMax handles a missing bar and calls
            ' from other threads.
            SetProgressMax(pbOut, Stations.Count)

            'Remove all relations for this group to
            'the stations. After, create them again.
            'This is because we don't know what has changed.
            dbdata.Execute("DELETE FROM tblGroupStation WHERE GroupId=" & GroupId)

            Dim AddBatch As New Dictionary(Of Integer, List(Of String))
            Dim StationsBatch As New Dictionary(Of Integer, List(Of String))

            For i As Integer = 0 To Stations.Count - 1

                ' This local variable shadows the module-level Station field inside the loop.
                Dim Station As JToken = Stations(i)
                ' Kept so the catch block can dump the station entry being processed.
                StationString = Station.ToString
                Dim StationId As Integer = TokenInt(Station("id"))

                ' Only positive ids are catalogue stations; zero, a missing id or a non-numeric id
                ' gives 0 from TokenInt and is skipped.
                If StationId <= 0 Then
                    Continue For
                End If

                'Insert the new relation for group to station.
                AddBatch.Add(AddBatch.Count,
                    New List(Of String) From {
                        GroupId.ToString,
                        StationId.ToString
                    }
                )

                ' Link batch flushed at 455 rows of 2 values each.
                If AddBatch.Count >= 455 Then
                    dbdata.Insert("tblGroupStation", "'GroupId','StationId'", AddBatch, Nothing)
                    AddBatch.Clear()
                End If

                ' Existing stations are updated at once inside UpsertStation; only new ones land
                ' in StationsBatch.
                UpsertStation(Station, StationId, StationsBatch)

                ' Station batch flushed at 110 rows of 9 values each.
                If StationsBatch.Count >= 110 Then
                    dbdata.Insert("tblStations", StationColumns, StationsBatch, Nothing)
                    StationsBatch.Clear()
                End If

                SetProgressValue(pbOut, i)

            Next

            ' Writes the remaining links; a batch of 455 or more was already flushed in the loop.
            If AddBatch.Count > 0 Then
                dbdata.Insert("tblGroupStation", "'GroupId','StationId'", AddBatch, Nothing)
            End If

            If StationsBatch.Count > 0 Then
                dbdata.Insert("tblStations", StationColumns, StationsBatch, Nothing)
            End If

            Return True

        Catch ex As Exception
            ' Both the raw answer and the failing station entry are written for diagnosis. Links
            ' deleted above and not yet reinserted stay deleted.
            Logging.DumpStringTofile(ex, RawAnswer, StationString)
            Logging.WriteLine("StationListbyGroup: " & ex.Message)
            Return False
        End Try

    End Function

    ''' Fetch info about the stations in our DB that are in no group
    Public Function UpdateStations(Optional ByVal pbOut As ProgressBar = Nothing) As Boolean

        'Get list of stations to update
        Dim StationIds As String = ""

        ' Collects catalogue stations that belong to no group into a comma list; rows 3, 8 and 15
        ' give "3,8,15".
        Try

            Using dt As DataTable = dbdata.GetData("SELECT StationId FROM tblStations WHERE StationId NOT IN (SELECT StationId FROM tblGroupStation)")

                ' Having no ungrouped stations counts as success, and no request is sent.
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Return True
                End If

                Dim sb As New Text.StringBuilder()

                For i As Integer = 0 To dt.Rows.Count - 1
                    If sb.Length > 0 Then sb.Append(","c)
                    sb.Append(CInt(dt.Rows(i)("StationId")))
                Next

                StationIds = sb.ToString()

            End Using

        Catch ex As Exception
            Logging.WriteLine("UpdateStations: building the id list failed: " & ex.ToString())
            Return False
        End Try

        ' Extra guard: if the loop produced nothing, no request is sent.
        If StationIds.Length = 0 Then
            Return True
        End If

        'Get station data
        Dim RawAnswer As String = ""
        Dim StationData As String = ""

        ' All ids go in one request.
        Dim ApiAnswer As JObject = ApiRequest("SLI", "&ids=" & StationIds, RawAnswer)
        If ApiAnswer Is Nothing Then Return False

        Try

            Dim Stations As JArray = TryCast(ApiAnswer("stations"), JArray)

            'If JArray is empty or missing, then no data returned
            If Stations Is Nothing OrElse Stations.Count = 0 Then
                ' Unlike an empty id list, an empty server answer counts as failure here.
                Return False
            End If

            SetProgressMax(pbOut, Stations.Count)

            Dim StationsBatch As New Dictionary(Of Integer, List(Of String))

            For i As Integer = 0 To Stations.Count - 1

                Dim Station As JToken = Stations(i)
                StationData = Station.ToString()
                Dim StationId As Integer = TokenInt(Station("id"))

                If StationId <= 0 Then
                    Continue For
                End If

                ' Ids that are already stored are updated only when the server copy is newer;
                ' unknown ids are queued for insert.
                UpsertStation(Station, StationId, StationsBatch)

                If StationsBatch.Count >= 110 Then
                    dbdata.Insert("tblStations", StationColumns, StationsBatch, Nothing)
                    StationsBatch.Clear()
                End If

                SetProgressValue(pbOut, i)

            Next

            ' Flushes the last partial batch.
            If StationsBatch.Count > 0 Then
                dbdata.Insert("tblStations", StationColumns, StationsBatch, Nothing)
            End If

            Return True

        Catch ex As Exception
            Logging.DumpStringTofile(ex, RawAnswer, StationData)
            Logging.WriteLine("UpdateStations: " & ex.Message)
            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Updates an existing tblStations row at once, but only when the server lastupdate is strictly
    ''' greater than the stored one. For an unknown station it only appends a row to AddBatch; the
    ''' caller must flush the batch. Example: stored 500 and server 520 means the row is updated,
    ''' while server 500 means nothing happens.
    ''' </summary>
    Private Sub UpsertStation(ByVal St As JToken, ByVal StationId As Integer,
                              ByVal AddBatch As Dictionary(Of Integer, List(Of String)))

        Dim LastUpdate As Integer = TokenInt(St("lastupdate"))
        Dim CheckId As Integer

        Try
            ' A missing row or a failing lookup leaves CheckId at 0, which never equals a positive
            ' StationId, so the station is treated as new.
            CheckId = dbdata.GetValue("SELECT StationId FROM tblStations WHERE StationId=" & StationId & " LIMIT 1", Nothing)
        Catch
            CheckId = 0
        End Try

        If CheckId = StationId Then

            'Update existing station.

            Dim StationLastUpdate As Integer

            Try
                ' An unreadable stored timestamp counts as 0, so any positive server timestamp
                ' triggers an update.
                StationLastUpdate = dbdata.GetValue("SELECT StationLastUpdate FROM tblStations WHERE StationId=" & StationId & " LIMIT 1", Nothing)
            Catch
                StationLastUpdate = 0
            End Try

            If LastUpdate > StationLastUpdate Then

                Dim Vals As New Dictionary(Of String, Object) From {
                    {"StationName", TokenString(St("name"))},
                    {"location", TokenString(St("location"))},
                    {"wUrl", TokenString(St("www"))},
                    {"sUrl", TokenString(St("stream"))},
                    {"StationType", TokenInt(St("type"))},
                    {"StationDes", TokenString(St("description"))},
                    {"StationState", TokenInt(St("state"))},
                    {"StationLastUpdate", LastUpdate}
                }

                ' Writes all eight fields at once; StationId itself is never changed.
                dbdata.Update("tblStations", Vals, "StationId=" & StationId, Nothing)

            End If

        Else

            'New station.

            AddBatch.Add(AddBatch.Count,
                New List(Of String) From {
                    StationId.ToString,
                    TokenString(St("name")),
                    TokenString(St("location")),
                    TokenString(St("www")),
                    TokenString(St("stream")),
                    TokenInt(St("type")).ToString,
                    TokenString(St("description")),
                    TokenInt(St("state")).ToString,
                    LastUpdate.ToString
                }
            )

        End If

    End Sub

#Region "Station reporting."

    ''' <summary>
    ''' Reports a catalogue station to the server after the user confirms. Negative ids are refused
    ''' because they are the user's own or directory-sourced favorites, and zero is refused as
    ''' invalid.
    ''' </summary>
    Public Sub RapportStation(ByVal StationId As Integer)

        If StationId < 0 Then
            LangBox.Show("You can't report this station, because you added it yourself or it's from TuneIn/ShoutCast/RadioBrowser", "Report station", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        If StationId = 0 Then
            LangBox.Show("Station ID is zero", "Report station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        Try

            ' The name is read once and used in every message below.
            Dim Station As String = GetStationData(StationId, StationDataWhat.Name)

            Dim Res As DialogResult = LangBox.Show("You want to report " & Station & " as problematic?", "Report station", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If Res <> DialogResult.Yes Then Exit Sub

            Dim RawAnswer As String = ""
            ' The stream URL is fully escaped here because ApiRequest only escapes spaces.
            Dim xExtra As String = "&id=" & StationId &
                "&surl=" & System.Uri.EscapeDataString(GetStationData(StationId, StationDataWhat.StreamUrl))

            Dim ApiAnswer As JObject = ApiRequest("SC", xExtra, RawAnswer)

            ' Success is also accepted when the JSON checks failed but the raw text still contains
            ' the server's success word.
            If ApiAnswer IsNot Nothing OrElse RawAnswer.IndexOf("succesfull", StringComparison.OrdinalIgnoreCase) > -1 Then
                LangBox.Show("Thank you." & Environment.NewLine &
                             "Successfully added '" & Station & "' to the queue", "Report problematic station", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Else
                LangBox.Show("There has been a problem with adding your report about" &
                             " the station '" & Station & "' to the queue:" & Environment.NewLine & Environment.NewLine & RawAnswer, "Report problematic station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End If

        Catch ex As Exception
            ' Errors are logged only; the user gets no message here.
            Logging.DumpStringTofile(ex, "RapportStation", "")
            Logging.WriteLine("RapportStation " & ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Starts ThreadUpdate on a background thread and returns at once. bUpdating blocks a second
    ''' start and is reset here only when starting the thread fails.
    ''' </summary>
    Public Sub ProgramUpdate(Optional ByVal Manual As Boolean = False)

        'First start an update of the database.

        Try

            If bUpdating Then
                LangBox.Show(My.Application.Info.Title & " is already in update mode", "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            bUpdating = True
            bManual = Manual

            Dim t As New Thread(AddressOf ThreadUpdate)
            ' A background thread does not keep the process alive when the UI closes.
            t.IsBackground = True
            t.Start()

            Exit Sub

        Catch ex As Exception
            ' If the thread could not be started, the error is shown and the update page is opened
            ' in the browser with the program id and version.
            LangBox.Show("UPD_ERR: " & ex.Message, "Program update error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Try
                Process.Start(New ProcessStartInfo("https://www.zendedor.be/prg_update.php" & "?p=" & Program_id & "&v=" & VersionX(True).Replace(" ", "%20")) With {.UseShellExecute = True})
            Catch oex As Exception
                Logging.WriteLine("ProgramUpdate::Process.Start: " & oex.Message)
            End Try
            ' Cleared only here, so the next call is allowed to try again.
            bUpdating = False
        End Try

    End Sub

    ''' <summary>
    ''' The tblFavoritesLink condition for a station id. A negative id is negated to find the link,
    ''' so -12 becomes "id=12"; a positive id finds the link of that catalogue station.
    ''' </summary>
    Public Function FavoriteLinkWhere(ByVal StationId As Integer) As String
        ' Zero takes the positive branch and gives "StationId=0".
        Return If(StationId < 0, "id=" & StationId * -1, "StationId=" & StationId)
    End Function

    ''' <summary>
    ''' True when a tblFavoritesLink row matches; a negative id is matched on the link Id, a
    ''' positive id on its StationId.
    ''' </summary>
    Public Function IsFavorite(ByVal StationId As Integer) As Boolean

        '0 = no id                               (in tblFavoritesLink.id)
        '< 0 = not in StationList but in Favorites (in tblFavoritesLink.id)
        '> 0 = in StationList                    (in tblStations.StastionId)

        Try

            ' The condition text is built by FavoriteLinkWhere, so both cases share the same id
            ' rule.
            Dim Fld As String = FavoriteLinkWhere(StationId)

            'The link is a good check to know if it's in our favorites
            Return CInt(dbuser.GetValue("SELECT id FROM tblFavoritesLink WHERE " & Fld & " LIMIT 1", Nothing)) > 0

        Catch ex As Exception
            Logging.WriteLine("IsFavorite Err: " & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when the id exists in tblStations; negative ids are favorites and return False without
    ''' a query.
    ''' </summary>
    Public Function IsInStations(ByVal StationId As Integer) As Boolean

        '0 = no id                               (in tblFavoritesLink.id)
        '< 0 = not in StationList but in Favorites (in tblFavoritesLink.id)
        '> 0 = in StationList                    (in tblStations.StastionId)

        If StationId < 0 Then Return False

        Try
            ' A result that converts to 0, or that fails to convert, gives False.
            Return CInt(dbdata.GetValue("SELECT StationId FROM tblStations WHERE StationId=" & StationId & " LIMIT 1", Nothing)) > 0
        Catch ex As Exception
            Logging.WriteLine("IsInStations Err: " & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns one field as text. "*ERR*" means an unknown What or an exception, and "" means no
    ''' link row or no matching source row. For links that are not catalogue stations, the column
    ''' name from ColumnForWhat is read from the favorite's own table, so those tables must have the
    ''' same column names.
    ''' </summary>
    Public Function GetStationData(ByVal StationId As Integer, Optional ByVal What As StationDataWhat = StationDataWhat.Name) As String

        '0 = no id                               (in tblFavoritesLink.id)
        '< 0 = not in StationList but in Favorites (in tblFavoritesLink.id)
        '> 0 = in StationList                    (in tblStations.StastionId)

        Dim v As String = ""
        ' An unmapped What stops here, before any query.
        Dim Fld As String = ColumnForWhat(What)
        If Fld.Length = 0 Then Return "*ERR*"

        Try

            If StationId > 0 Then

                ' Catalogue stations have no FeedbackId column, so they always give "".
                If What = StationDataWhat.FeedbackId Then Return ""

                ' The column name is put straight into the SQL, which is why only names from
                ' ColumnForWhat are used.
                v = SafeStr(dbdata.GetValue("SELECT " & Fld & " FROM tblStations WHERE StationId=" & StationId & " LIMIT 1;", Nothing))
                Return PostProcess(v, What)

            Else

                'Get link first

                Using dt As DataTable = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE Id=" & StationId * -1 & " LIMIT 1")

                    If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                        Return ""
                    End If

                    Dim dr As DataRow = dt.Rows(0)

                    ' A link that points at a catalogue station is answered from tblStations, the
                    ' same as a positive id.
                    If ColumnInt(dr, "StationId") > 0 Then

                        If What = StationDataWhat.FeedbackId Then Return ""

                        v = SafeStr(dbdata.GetValue("SELECT " & Fld & " FROM tblStations WHERE StationId=" & ColumnInt(dr, "StationId") & " LIMIT 1;", Nothing))
                        Return PostProcess(v, What)

                    ElseIf What = StationDataWhat.Location Then

                        ' Favorite sources have no location, so it is always empty.
                        Return ""

                    ElseIf What = StationDataWhat.State Then

                        ' Favorites are always reported as active (state 1).
                        Return "1"

                    Else

                        ' Checked in the order ShoutId, FavId, RadiobId, and the first positive
                        ' one wins. If none is positive, v stays "" and goes through PostProcess
                        ' below.
                        If ColumnInt(dr, "ShoutId") > 0 Then

                            v = SafeStr(dbuser.GetValue("SELECT " & Fld & " FROM tblShoutCast WHERE ShoutId=" & ColumnInt(dr, "ShoutId") & " LIMIT 1", Nothing))

                        ElseIf ColumnInt(dr, "FavId") > 0 Then

                            v = SafeStr(dbuser.GetValue("SELECT " & Fld & " FROM tblFavoritesStations WHERE FavId=" & ColumnInt(dr, "FavId") & " LIMIT 1", Nothing))

                        ElseIf ColumnInt(dr, "RadiobId") > 0 Then

                            v = SafeStr(dbuser.GetValue("SELECT " & Fld & " FROM tblRadioBrowser WHERE Id=" & ColumnInt(dr, "RadiobId") & " LIMIT 1", Nothing))

                        End If
                    End If
                End Using

            End If

        Catch ex As Exception
            Logging.WriteLine("GetStationData(" & StationId & "," & What.ToString & "): " & ex.Message)
            Return "*ERR*"
        End Try

        ' Reached only from the favorite branches that read v; v may still be "" here.
        Return PostProcess(v, What)

    End Function

    ''' <summary>
    '''   Get tblStations column name for StationDataWhat
    ''' </summary>
    ''' <param name="What">Which StationData field?</param>

    Private Function ColumnForWhat(ByVal What As StationDataWhat) As String

        ' The same names are used for tblStations and the favorite tables; PlayTime and
        ' stationuuid are read from the favorite tables.
        Select Case What
            Case StationDataWhat.Name : Return "StationName"
            Case StationDataWhat.StreamUrl : Return "sUrl"
            Case StationDataWhat.Website : Return "wUrl"
            Case StationDataWhat.Location : Return "location"
            Case StationDataWhat.Type : Return "StationType"
            Case StationDataWhat.Description : Return "StationDes"
            Case StationDataWhat.State : Return "StationState"
            Case StationDataWhat.LastUpdate : Return "StationLastUpdate"
            Case StationDataWhat.PlayTime : Return "PlayTime"
            Case StationDataWhat.FeedbackId : Return "stationuuid"
            Case Else : Return ""
        End Select

    End Function

    Private Function PostProcess(ByVal Value As String, ByVal What As StationDataWhat) As String

        Select Case What

            Case StationDataWhat.StreamUrl, StationDataWhat.Website
                If Not IsRealUrl(Value) Then Return ""

            Case StationDataWhat.PlayTime
                If Not IsNumeric(Value) Then Return "0"

        End Select

        Return Value

    End Function

    ''' <summary>
    ''' Returns a one-row DataTable with a common set of extra columns (Restart, FeedbackId,
    ''' Logo_Base64, and for favorites also id and a negative StationId), whichever table the data
    ''' came from. UsedDB selects which user DB holds the favorites; catalogue rows always come from
    ''' dbdata. The returned table is not disposed here, so the caller owns it.
    ''' </summary>
    Public Function GetAllStationData(ByVal StationId As Integer, Optional ByVal UsedDB As Sqlite_in = Nothing) As DataTable

        '0 = no id                               (in tblFavoritesLink.id)
        '< 0 = not in StationList but in Favorites (in tblFavoritesLink.id)
        '> 0 = in StationList                    (in tblStations.StastionId)

        If StationId = 0 Then
            Logging.WriteLine("GetAllStationData: StationId is zero")
            Return Nothing
        End If

        ' Defaults to the main user DB when no DB is given.
        If UsedDB Is Nothing Then UsedDB = dbuser

        Try

            If StationId > 0 Then

                'Make sure we get everything
                Dim dt As DataTable = dbdata.GetData("SELECT * FROM tblStations WHERE StationId=" & StationId & " LIMIT 1;")

                ' An unknown catalogue id gives Nothing, not an empty table.
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Return Nothing
                End If

                ' Columns added this way are string-typed, so False and "" are stored as text.
                AddColumnIfMissing(dt, "Restart")
                dt.Rows(0).Item("Restart") = False

                'But must we make sure our columns are there
                AddColumnIfMissing(dt, "Logo_Base64")
                dt.Rows(0).Item("Logo_Base64") = ""

                AddColumnIfMissing(dt, "FeedbackId")
                dt.Rows(0).Item("FeedbackId") = ""

                Return dt

            Else

                'Get link first

                Using linkDt As DataTable = UsedDB.GetData("SELECT * FROM tblFavoritesLink WHERE Id=" & StationId * -1 & " LIMIT 1")

                    If linkDt Is Nothing OrElse linkDt.Rows.Count = 0 Then
                        Logging.WriteLine("GetAllStationData: favorite " & StationId & " not found")
                        Return Nothing
                    End If

                    Dim dr As DataRow = linkDt.Rows(0)
                    Dim dt As DataTable = Nothing

                    ' Checked in the order ShoutId, RadiobId, FavId, and catalogue last;
                    ' GetStationData checks FavId before RadiobId.
                    If ColumnInt(dr, "ShoutId") > 0 Then

                        dt = UsedDB.GetData("SELECT * FROM tblShoutCast WHERE ShoutId=" & ColumnInt(dr, "ShoutId") & " LIMIT 1")

                        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                            Return Nothing
                        End If

                        AddColumnIfMissing(dt, "StationId")
                        AddColumnIfMissing(dt, "StationState")
                        AddColumnIfMissing(dt, "Location")
                        AddColumnIfMissing(dt, "FeedbackId")
                        AddColumnIfMissing(dt, "Logo_Base64")
                        dt.Rows(0).Item("StationState") = 1
                        dt.Rows(0).Item("FeedbackId") = ""
                        ' Link Id 12 gives StationId -12, the same negative id the caller passed
                        ' in.
                        dt.Rows(0).Item("StationId") = ColumnInt(dr, "Id") * -1
                        ' ShoutCast and RadioBrowser rows get the fixed location "Internet"; own
                        ' favorites keep whatever their table holds.
                        dt.Rows(0).Item("Location") = "Internet"

                    ElseIf ColumnInt(dr, "RadiobId") > 0 Then

                        dt = UsedDB.GetData("SELECT * FROM tblRadioBrowser WHERE Id=" & ColumnInt(dr, "RadiobId") & " LIMIT 1")

                        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                            Return Nothing
                        End If

                        AddColumnIfMissing(dt, "StationId")
                        AddColumnIfMissing(dt, "Location")
                        AddColumnIfMissing(dt, "FeedbackId")
                        AddColumnIfMissing(dt, "Logo_Base64")
                        ' RadioBrowser rows keep their stationuuid as FeedbackId; the other
                        ' sources use "".
                        dt.Rows(0).Item("FeedbackId") = SafeStr(dt.Rows(0).Item("stationuuid"))
                        dt.Rows(0).Item("StationId") = ColumnInt(dr, "Id") * -1
                        dt.Rows(0).Item("Location") = "Internet"

                    ElseIf ColumnInt(dr, "FavId") > 0 Then

                        dt = UsedDB.GetData("SELECT * FROM tblFavoritesStations WHERE FavId=" & ColumnInt(dr, "FavId") & " LIMIT 1")

                        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                            Return Nothing
                        End If

                        AddColumnIfMissing(dt, "StationId")
                        AddColumnIfMissing(dt, "StationState")
                        AddColumnIfMissing(dt, "FeedbackId")
                        AddColumnIfMissing(dt, "Logo_Base64")
                        dt.Rows(0).Item("StationState") = 1
                        dt.Rows(0).Item("FeedbackId") = ""
                        dt.Rows(0).Item("StationId") = ColumnInt(dr, "Id") * -1

                    Else

                        ' A link with no source id of its own is read as a catalogue station; a
                        ' StationId of 0 finds no row, so Nothing is returned.
                        dt = dbdata.GetData("SELECT * FROM tblStations WHERE StationId=" & ColumnInt(dr, "StationId") & " LIMIT 1;")

                        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                            Return Nothing
                        End If

                        AddColumnIfMissing(dt, "FeedbackId")
                        AddColumnIfMissing(dt, "Logo_Base64")
                        dt.Rows(0).Item("FeedbackId") = ""

                    End If

                    ' Added after the branches so every favorite row has both columns, whatever
                    ' its source table.
                    AddColumnIfMissing(dt, "id")
                    AddColumnIfMissing(dt, "Restart")

                    ' id comes from the link row, and Restart is True for any non-zero
                    ' AutoRestart.
                    dt.Rows(0).Item("id") = dr.Item("id")
                    dt.Rows(0).Item("Restart") = ColumnInt(dr, "AutoRestart") <> 0

                    Return dt

                End Using

            End If

        Catch ex As Exception
            Logging.WriteLine("GetAllStationData: " & ex.ToString)
            Logging.WriteLine("GetAllStationData: StationId: " & StationId)
        End Try

        ' Reached only after an exception, which has already been logged.
        Return Nothing

    End Function

    ''' <summary>
    '''   Wipe the stored Logo_Base64 of a favorite whose image cannot be
    '''   decoded, so the logo can be downloaded again later.
    '''   Favorites only (StationId &lt; 0); a station's logo lives in
    '''   the global DB.
    ''' </summary>

    Public Sub ClearBadStationLogo(ByVal StationId As Integer)

        ' Catalogue stations (positive ids) and zero are ignored.
        If StationId >= 0 Then Exit Sub

        Try

            Using dt As DataTable = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE Id=" & StationId * -1 & " LIMIT 1")

                If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

                Dim dr As DataRow = dt.Rows(0)

                ' Clears only the logo of the first positive source id, in the order ShoutId,
                ' RadiobId, FavId. A catalogue link has none of these, so nothing changes.
                If ColumnInt(dr, "ShoutId") > 0 Then
                    ' NULL reads back as "" through SafeStr, which RefreshRadioBrowserFavorites
                    ' treats as "no logo" and downloads again.
                    dbuser.Execute("UPDATE tblShoutCast SET Logo_Base64=NULL WHERE ShoutId=" & ColumnInt(dr, "ShoutId"))
                ElseIf ColumnInt(dr, "RadiobId") > 0 Then
                    dbuser.Execute("UPDATE tblRadioBrowser SET Logo_Base64=NULL WHERE Id=" & ColumnInt(dr, "RadiobId"))
                ElseIf ColumnInt(dr, "FavId") > 0 Then
                    dbuser.Execute("UPDATE tblFavoritesStations SET Logo_Base64=NULL WHERE FavId=" & ColumnInt(dr, "FavId"))
                End If

            End Using

        Catch ex As Exception
            Logging.WriteLine("ClearBadStationLogo(" & StationId & "): " & ex.Message)
        End Try

    End Sub

    ''' Fetch info about favorites according to link (that holds StationId, ShoutId etc)

    Public Function GetFavorites(ByVal dbused As Sqlite_in) As DataTable

        ' Starts from every link row and adds display columns, then fills them from the matching
        ' source row. Each row has its own Try, so one failing row keeps empty fields and the loop
        ' goes on.
        Dim dt As DataTable = Nothing

        Try

            'Get first link list
            dt = dbused.GetData("Select * FROM tblFavoritesLink")

            ' Callers always get a table, never Nothing.
            If dt Is Nothing Then Return New DataTable

            AddColumnIfMissing(dt, "StationName")
            AddColumnIfMissing(dt, "StationType")
            AddColumnIfMissing(dt, "StationState")
            AddColumnIfMissing(dt, "sUrl")
            AddColumnIfMissing(dt, "PlayTime")
            AddColumnIfMissing(dt, "FeedbackId")

            ' The display columns are added even when there are no links, so callers can bind to
            ' them.
            If dt.Rows.Count = 0 Then Return dt

            'Then get extra data per link
            For i As Integer = 0 To dt.Rows.Count - 1

                Dim Rw As DataRow = dt.Rows(i)
                Dim rdt As DataTable = Nothing

                Try

                    ' Catalogue links are read from dbdata, whichever user DB was passed in.
                    If ColumnInt(Rw, "StationId") > 0 Then

                        rdt = dbdata.GetData("Select StationName, StationState, StationType, sUrl, PlayTime FROM tblStations WHERE StationId=" & ColumnInt(Rw, "StationId") & " LIMIT 1")
                        ' tblStations has no stationuuid column; adding an empty one lets the copy
                        ' below set FeedbackId to "".
                        AddColumnIfMissing(rdt, "stationuuid")

                    Else

                        If ColumnInt(Rw, "RadiobId") > 0 Then

                            rdt = dbused.GetData("Select StationName, StationType, sUrl, PlayTime, stationuuid FROM tblRadioBrowser WHERE Id=" & ColumnInt(Rw, "RadiobId") & " LIMIT 1")
                            AddColumnIfMissing(rdt, "StationState")
                            If rdt.Rows.Count > 0 Then
                                ' Favorite sources are always shown as active.
                                rdt.Rows(0).Item("StationState") = 1
                            End If

                        Else

                            If ColumnInt(Rw, "ShoutId") > 0 Then

                                rdt = dbused.GetData("Select StationName, StationType, sUrl, PlayTime, stationuuid FROM tblShoutCast WHERE ShoutId=" & ColumnInt(Rw, "ShoutId") & " LIMIT 1")
                                AddColumnIfMissing(rdt, "StationState")
                                If rdt.Rows.Count > 0 Then
                                    rdt.Rows(0).Item("StationState") = 1
                                End If

                            ElseIf ColumnInt(Rw, "FavId") > 0 Then

                                rdt = dbused.GetData("Select StationName, StationType, sUrl, PlayTime, stationuuid FROM tblFavoritesStations WHERE FavId=" & ColumnInt(Rw, "FavId") & " LIMIT 1")
                                AddColumnIfMissing(rdt, "StationState")
                                If rdt.Rows.Count > 0 Then
                                    rdt.Rows(0).Item("StationState") = 1
                                End If

                            End If
                        End If
                    End If

                    'Fields available when using Station_info pane
                    If rdt IsNot Nothing AndAlso rdt.Rows.Count > 0 Then
                        ' The values are copied as text, so StationState and PlayTime are strings
                        ' in the result.
                        Rw.Item("StationName") = SafeStr(rdt.Rows(0).Item("StationName"))
                        Rw.Item("StationState") = SafeStr(rdt.Rows(0).Item("StationState"))
                        Rw.Item("StationType") = SafeStr(rdt.Rows(0).Item("StationType"))
                        Rw.Item("PlayTime") = SafeStr(rdt.Rows(0).Item("PlayTime"))
                        Rw.Item("sUrl") = SafeStr(rdt.Rows(0).Item("sUrl"))
                        Rw.Item("FeedbackId") = SafeStr(rdt.Rows(0).Item("stationuuid"))
                    End If

                Catch rowEx As Exception
                    Logging.WriteLine("GetFavorites: row " & i & " failed: " & rowEx.Message)
                Finally
                    ' Each source table is disposed right after its values are copied.
                    If rdt IsNot Nothing Then rdt.Dispose()
                End Try

            Next

            Return dt

        Catch ex As Exception
            Logging.WriteLine("GetFavorites: " & ex.ToString)
            ' After a failure part-way, the rows filled so far are still returned.
            If dt IsNot Nothing Then Return dt
            Return New DataTable
        End Try

    End Function

    ''' <summary>
    '''   Fetch info about recently played stations (based on what played)
    ''' </summary>
    ''' <param name="Limit">The amount we retreive (most recent first)</param>

    Public Function GetLastPlayed(ByVal Limit As Integer) As DataTable

        ' Zero or a negative value falls back to 50 rows.
        If Limit < 1 Then Limit = 50

        Dim dt As DataTable = Nothing

        Try

            'Get recently played stations
            dt = dbuser.GetData("SELECT StationId FROM tblLastPlayed WHERE StationId>0 ORDER BY LastPlayTime DESC LIMIT " & Limit)

            If dt Is Nothing Then Return New DataTable

            AddColumnIfMissing(dt, "StationName")

            If dt.Rows.Count = 0 Then Return dt

            'Then get extra data per link
            For i As Integer = 0 To dt.Rows.Count - 1

                Dim rdt As DataTable = Nothing

                Try

                    ' Only positive ids are selected above, so each name comes from the catalogue;
                    ' favorites never appear in this list.
                    rdt = dbdata.GetData("SELECT StationName FROM tblStations WHERE StationId=" & ColumnInt(dt.Rows(i), "StationId") & " LIMIT 1")

                    If rdt IsNot Nothing AndAlso rdt.Rows.Count > 0 Then
                        ' A station that is no longer in tblStations keeps an empty name.
                        dt.Rows(i).Item("StationName") = SafeStr(rdt.Rows(0).Item("StationName"))
                    End If

                Catch rowEx As Exception
                    Logging.WriteLine("GetLastPlayed: row " & i & ": " & rowEx.Message)
                Finally
                    If rdt IsNot Nothing Then rdt.Dispose()
                End Try

            Next

            ' Rows stay most recent first, as ordered by the query.
            Return dt

        Catch ex As Exception
            Logging.WriteLine("GetLastPlayed: " & ex.ToString)
            If dt IsNot Nothing Then Return dt
            Return New DataTable
        End Try

    End Function

#Region "OGG"

    ''' Find stream title in special OGG stream title message.

    Public Function GiveStreamTitle(ByVal StreamInfo As StreamInfoData, ByVal StreamTitle As String(),
                            Optional ByVal TitleOnly As Boolean = False) As String

        ' A single space is returned when there is no stream info at all, unlike the empty title
        ' case.
        If StreamInfo Is Nothing Then Return " "
        ' With no metadata lines, the station name is used as the title.
        If StreamTitle Is Nothing OrElse StreamTitle.Length = 0 Then Return SafeStr(StreamInfo.Station)

        Dim CleanedTitle As String

        Try

            ' The lines are joined with spaces and tabs and line breaks are removed, so a title
            ' split over lines still matches.
            CleanedTitle = Regex.Replace(String.Join(" ", StreamTitle), "[\t\n\r]", "")

        Catch ex As Exception
            Logging.WriteLine("GiveStreamTitle::Regex: " & ex.Message)
            CleanedTitle = String.Join(" ", StreamTitle)
        End Try

        Dim Title As String = ""

        Try

            ' The lazy match stops at the first "';": "StreamTitle='Artist - Song';StreamUrl='';"
            ' gives "Artist - Song".
            Dim TitleMatch As Match = Regex.Match(CleanedTitle, "StreamTitle='(.*?)';")

            If Not TitleMatch.Success Then
                ' Used when no "';" exists; the greedy match runs to the last quote, so
                ' "StreamTitle='It's Me'" gives "It's Me".
                TitleMatch = Regex.Match(CleanedTitle, "StreamTitle='(.*)'")
            End If

            If TitleMatch.Success Then
                Title = TitleMatch.Groups(1).Value.Trim()
            Else

                'Fallback: manually extract between StreamTitle=' and first ' or end
                Dim StreamTitleIndex As Integer = CleanedTitle.IndexOf("StreamTitle='", StringComparison.Ordinal)

                If StreamTitleIndex >= 0 Then
                    ' 13 is the length of "StreamTitle='", so PosStartTitle is the first character
                    ' of the title.
                    Dim PosStartTitle As Integer = StreamTitleIndex + 13
                    Dim PosEndTitle As Integer = CleanedTitle.IndexOf("'"c, PosStartTitle)

                    If PosEndTitle > PosStartTitle Then
                        Title = CleanedTitle.Substring(PosStartTitle, PosEndTitle - PosStartTitle).Trim()
                    Else
                        Title = CleanedTitle.Substring(PosStartTitle).Trim()
                    End If
                End If
            End If

        Catch ex As Exception
            Logging.WriteLine("GiveStreamTitle::GetStreamTitle: " & ex.Message)
            Logging.WriteLine("GiveStreamTitle work string: " & CleanedTitle)
        End Try

        If TitleOnly Then
            ' In title-only mode the station name is used when the title is empty.
            Return If(Title.Length > 0, Title, SafeStr(StreamInfo.Station))
        End If

        Dim Sta As String

        Try

            Sta = SafeStr(StreamInfo.Station)

            'Remove subtype after - if exists
            Dim dPos As Integer = Sta.IndexOf(" - ", StringComparison.Ordinal)
            ' Only the text before the first " - " is kept, and only when it is not at position 0:
            ' "Radio X - Rock" becomes "Radio X".
            If dPos > 0 Then Sta = Sta.Substring(0, dPos)

            'Limit lengths so we have at mosts max 110 characters
            Sta = Shorten(Sta, 30)
            ' The title gets whatever is left of 110 after the station part; a 7-character station
            ' leaves 103 characters for the title.
            Title = Shorten(Title, 110 - Sta.Length)

            Return Sta & If(Title.Length > 0, ": " & Title, "")

        Catch ex As Exception

            Logging.WriteLine("GiveStreamTitle::Station: " & ex.Message)

            ' If shortening fails, the bare title or the station name is returned.
            Return If(Title.Length > 0, Title, SafeStr(StreamInfo.Station))

        End Try

    End Function

    ''' Shorten input string. Add three dots to indicate that it is shortened

    Private Function Shorten(ByVal Value As String, ByVal MaxLength As Integer) As String

        ' Returns "" when there is not room for at least one character plus "...". Example: "Hello
        ' World" with 8 keeps 5 characters and gives "Hello...". Trailing spaces are trimmed
        ' before the dots.
        If Value Is Nothing Then Return ""
        If MaxLength < 4 Then Return ""

        If Value.Length <= MaxLength Then Return Value

        Return Value.Substring(0, MaxLength - 3).TrimEnd & "..."

    End Function

#End Region

    ''' Get StationStreamType enum value from string input (string as stream extension)

    Public Function ConvertStreamType(ByVal StreamInput As String) As StationStreamType

        ' Accepts either a file extension or the numeric form of the type; anything unknown,
        ' including Nothing, is treated as a playlist.
        If StreamInput Is Nothing Then Return StationStreamType.playlist

        ' Trimmed and lowercased, so " MP3 " matches "mp3".
        Select Case StreamInput.Trim.ToLowerInvariant
            Case "mp3", "0" : Return StationStreamType.mp3
            Case "aac", "1" : Return StationStreamType.aac
            Case "ogg", "2" : Return StationStreamType.ogg
            Case "flac", "3" : Return StationStreamType.flac
            Case "opus", "4" : Return StationStreamType.opus
            Case Else : Return StationStreamType.playlist
        End Select

    End Function

    ''' Radiobrowser.info typen naar StationStreamType
    ''' Algemeen, om te gebruiken waar je contact hebt met radiobrowser
    ''' in eender welke functie.

    Public Function ConvertMediaTypeToStreamType(ByVal MediaType As RadioMediaType) As StationStreamType

        ' Maps a radio-browser media type to the program's stream type; any other media type
        ' becomes playlist.
        Select Case MediaType
            Case RadioMediaType.MP3 : Return StationStreamType.mp3
            Case RadioMediaType.AAC : Return StationStreamType.aac
            Case RadioMediaType.OGG : Return StationStreamType.ogg
            Case RadioMediaType.FLAC : Return StationStreamType.flac
            Case RadioMediaType.OPUS : Return StationStreamType.opus
            Case Else : Return StationStreamType.playlist
        End Select

    End Function

#Region "Unix time"

    ''' <summary>
    '''   Unix epoch (1970-01-01T00:00:00Z)
    ''' </summary>

    Public ReadOnly Property Epoch As Date
        Get
            ' Marked as UTC, so subtracting it in ToUnix gives seconds since the epoch in UTC.
            Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        End Get
    End Property

    ''' <summary>
    '''   Convert Unix timestamp to DateTime
    ''' </summary>
    ''' <param name="seconds">When local, convert from unix to local time (like DB string from start of program)</param>

    Public Function FromUnix(ByVal seconds As Long, Optional ByVal local As Boolean = False) As DateTime

        ' 86400 gives 1970-01-02 00:00 UTC; with local True the result is shifted to the machine's
        ' time zone.
        Dim dt As DateTime = Epoch.AddSeconds(seconds)
        Return If(local, dt.ToLocalTime(), dt)

    End Function

    ''' <summary>
    '''   Convert DateTime to Unix timestamp
    ''' </summary>
    ''' <param name="dt">Allow local too</param>

    Public Function ToUnix(ByVal dt As DateTime) As Long

        ' Only Local values are converted; Unspecified values are taken as UTC as they are.
        If dt.Kind = DateTimeKind.Local Then
            dt = dt.ToUniversalTime()
        End If

        ' CLng rounds fractional seconds to the nearest whole second (ties to even) instead of
        ' cutting them off.
        Return CLng((dt - Epoch).TotalSeconds)

    End Function

#End Region

    Public Function IsRealUrl(ByVal url As String) As Boolean

        If String.IsNullOrWhiteSpace(url) Then Return False

        Dim uriResult As Uri = Nothing

        If Not Uri.TryCreate(url.Trim(), UriKind.Absolute, uriResult) Then
            Return False
        End If

        ' Only http and https count; other absolute schemes such as file or ftp give False.
        Return uriResult.Scheme = Uri.UriSchemeHttp OrElse
               uriResult.Scheme = Uri.UriSchemeHttps

    End Function

    ''' <summary>
    '''   Email input validation (no check if exists)
    ''' </summary>

    Public Function IsValidEmailFormat(ByVal Email As String) As Boolean

        If String.IsNullOrWhiteSpace(Email) Then Return False

        Dim input As String = Email.Trim()

        'Quick structural sanity-check before handing to MailAddress:
        'exactly one @, a dotted domain, and nothing trailing after the TLD
        If input.IndexOf("@"c) < 1 Then Return False

        Dim parts = input.Split("@"c)

        ' More than one "@" gives more than two parts and is rejected.
        If parts.Length <> 2 Then Return False

        Try

            ' MailAddress throws FormatException for text it cannot parse; that is caught below as
            ' "invalid".
            Dim addr As New MailAddress(input)

            'Catches trailing garbage like "user@domain.com," or "user@domain.com x"
            If Not String.Equals(addr.Address, input, StringComparison.OrdinalIgnoreCase) Then Return False

            'Host must be a dotted domain, not "user@domain"
            Return addr.Host.IndexOf("."c) > 0 AndAlso Not addr.Host.EndsWith("."c)

        Catch ex As FormatException
            Return False
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "IsValidEmailFormat", "")
            Return False
        End Try

    End Function

#Region "Icons"

    ''' <summary>
    ''' Chooses one image index for all three node image slots: 6 for any state other than 1,
    ''' otherwise by stream type, with 0 for playlist and unknown types. These numbers are positions
    ''' in the list built by LoadImagesWithSize.
    ''' </summary>
    Public Sub SetNodeIcon(ByVal Node As TreeNode, ByVal StationType As StationStreamType, ByVal StationState As Integer)

        If Node Is Nothing Then Exit Sub

        Try

            Dim IconNr As Integer

            If StationState <> 1 Then
                IconNr = 6
            Else
                Select Case StationType
                    Case StationStreamType.mp3 : IconNr = 1
                    Case StationStreamType.aac : IconNr = 2
                    Case StationStreamType.ogg : IconNr = 3
                    Case StationStreamType.flac : IconNr = 4
                    Case StationStreamType.opus : IconNr = 5
                    Case Else : IconNr = 0
                End Select
            End If

            Node.ImageIndex = IconNr
            Node.SelectedImageIndex = IconNr
            Node.StateImageIndex = IconNr

        Catch ex As Exception
            Logging.WriteLine("SetNodeIcon(): " & ex.ToString)
        End Try

    End Sub

    Public Sub LoadImagesWithSize(ByVal sz As Size, ByVal Imagelist128 As ImageList, ByVal ImgList As ImageList,
                                  ByVal tv As TreeView, Optional ByVal Dark As Boolean = False)

        If Imagelist128 Is Nothing OrElse ImgList Is Nothing Then Exit Sub

        Try

            ' Color depth and size are set before the images are added, so every copy is stored at
            ' sz.
            ImgList.ColorDepth = ColorDepth.Depth32Bit
            ImgList.ImageSize = sz
            ImgList.Images.Clear()

            ' Images are copied in the same order, so the icon numbers used by SetNodeIcon still
            ' point to the same pictures.
            For i As Integer = 0 To Imagelist128.Images.Count - 1
                Dim img As System.Drawing.Image = Imagelist128.Images(i)
                ' In dark mode only the positions listed in DarkInvertIcons are inverted;
                ' InvertBitmap returns a new image and leaves the source untouched.
                If Dark AndAlso Array.IndexOf(DarkInvertIcons, i) >= 0 Then img = InvertBitmap(img)
                ImgList.Images.Add(img)
            Next

            If tv IsNot Nothing Then
                ' Assigning the list updates the tree view to the new size.
                tv.ImageList = ImgList
            End If

        Catch ex As Exception
            Logging.WriteLine("LoadImagesWithSize(): " & ex.ToString)
        End Try

    End Sub

#End Region

    '''<summary>
    ''' Combine two string arrays into one.
    ''' If one of them is nothing, the other one is returned.
    '''</summary>

    Public Function StringMerge(ByVal Source1 As String(), ByVal Source2 As String()) As String()

        ' When one array is Nothing, the other is returned as the same instance, not as a copy.
        If Source1 Is Nothing AndAlso Source2 Is Nothing Then Return Nothing
        If Source1 Is Nothing Then Return Source2
        If Source2 Is Nothing Then Return Source1

        Try

            'Total length
            Dim res(Source1.Length + Source2.Length - 1) As String
            'Combine all
            Source1.CopyTo(res, 0)
            ' Source2 starts right after Source1: {"a"} and {"b","c"} give {"a","b","c"}. Two
            ' empty arrays give an empty array.
            Source2.CopyTo(res, Source1.Length)
            Return res

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a closed rounded outline; the caller must dispose the returned path.
    ''' </summary>
    Public Function RoundedRectangle(rect As RectangleF, Radius As Single) As GraphicsPath

        Dim path As New GraphicsPath

        If Radius <= 0 Then
            'No radius, return normal
            path.AddRectangle(rect)
            Return path
        End If

        ' The diameter is capped at the shorter side so the corner arcs fit: a 100 × 20 rectangle
        ' with Radius 15 uses a diameter of 20, not 30.
        Dim diameter As Single = Math.Min(Radius * 2, Math.Min(rect.Width, rect.Height))

        ' The corners are added clockwise from the top-left, each a 90-degree sweep, and
        ' CloseFigure joins the last arc back to the first.
        path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()

        Return path

    End Function

#Region "Dark mode"

    Public Function GetUserTheme() As DarkMode.Theme

        If UserSettings Is Nothing Then Return DarkMode.Theme.SYSTEM

        ' The setting is stored as an integer with a default of 0; any value that matches neither
        ' DARK nor SYSTEM falls back to LIGHT.
        Select Case UserSettings.GetInteger("DarkMode", 0)
            Case DarkMode.Theme.DARK : Return DarkMode.Theme.DARK
            Case DarkMode.Theme.SYSTEM : Return DarkMode.Theme.SYSTEM
            Case Else : Return DarkMode.Theme.LIGHT
        End Select

    End Function

#End Region

    ''' <summary>
    ''' Safe to call with Nothing or a disposed bar, and from any thread.
    ''' </summary>
    Private Sub SetProgressMax(ByVal pb As ProgressBar, ByVal Maximum As Integer)

        If pb Is Nothing OrElse pb.IsDisposed Then Return

        Try

            ' Off the UI thread the call is re-run through Invoke, which waits until the UI thread
            ' has applied it.
            If pb.InvokeRequired Then
                pb.Invoke(Sub() SetProgressMax(pb, Maximum))
                Return
            End If

            pb.Minimum = 0
            ' The maximum is at least 1 even for an empty list.
            pb.Maximum = Math.Max(1, Maximum)
            pb.Value = 0

        Catch ex As Exception
            'Ignore...
        End Try

    End Sub

    ''' <summary>
    ''' Same threading and Nothing rules as SetProgressMax.
    ''' </summary>
    Private Sub SetProgressValue(ByVal pb As ProgressBar, ByVal Value As Integer)

        If pb Is Nothing OrElse pb.IsDisposed Then Return

        Try

            If pb.InvokeRequired Then
                pb.Invoke(Sub() SetProgressValue(pb, Value))
                Return
            End If

            ' The value is clamped because ProgressBar.Value throws when it is outside Minimum and
            ' Maximum.
            If Value < pb.Minimum Then Value = pb.Minimum
            If Value > pb.Maximum Then Value = pb.Maximum

            pb.Value = Value

        Catch ex As Exception
            'Ignore...
        End Try

    End Sub

    ''' <summary>
    ''' Opens a file, folder or URL with its associated program. UseShellExecute must be True for
    ''' that; on .NET it defaults to False. Mono's shell open never reaches the desktop opener, so
    ''' on Unix xdg-open is started itself.
    ''' </summary>
    Public Sub ShellOpen(ByVal Target As String)
        ' On Unix the target is wrapped in quotes so a path with spaces reaches xdg-open as one
        ' argument.
        Process.Start(If(Environment.OSVersion.Platform = PlatformID.Unix, New ProcessStartInfo("xdg-open", """" & Target & """"), New ProcessStartInfo(Target) With {.UseShellExecute = True}))
    End Sub

#Region "Type-safe DB access"

    ''' <summary>
    '''   Null-safe string conversion (DBNull-proof)
    ''' </summary>

    Public Function SafeStr(ByVal Value As Object) As String
        ' Nothing and DBNull both become "", so callers can check Length without a null test.
        If Value Is Nothing OrElse Value Is DBNull.Value Then Return ""
        Return Value.ToString()
    End Function

    ''' <summary>
    '''   Null/DBNull-proof int read from row column
    ''' </summary>

    Public Function ColumnInt(ByVal Row As DataRow, ByVal ColumnName As String) As Integer

        Try

            If Row Is Nothing Then Return 0
            ' A missing column, DBNull, or text that is not an integer all give 0: " 7 " gives 7,
            ' while "12.5" gives 0.
            If Not Row.Table.Columns.Contains(ColumnName) Then Return 0

            Dim v As Object = Row(ColumnName)

            If v Is Nothing OrElse v Is DBNull.Value Then Return 0

            Dim i As Integer
            If Integer.TryParse(v.ToString().Trim(), i) Then Return i

            Return 0

        Catch ex As Exception
            Return 0
        End Try

    End Function

#End Region

    ''' <summary>
    ''' New columns get the default string type, so values assigned to them later are stored as
    ''' text. A Nothing table is ignored.
    ''' </summary>
    Private Sub AddColumnIfMissing(ByVal Table As DataTable, ByVal ColumnName As String)
        If Table IsNot Nothing AndAlso Not Table.Columns.Contains(ColumnName) Then
            Table.Columns.Add(ColumnName)
        End If
    End Sub

#Region "Favorite logos"

    ''' <summary>
    '''   Local favorite logo files are stored as a base64-encoded string in
    '''   the user DB (all *_Base64 columns). Turn the decoded bytes into an
    '''   Image copied from the stream, so caller owns the result. A real .ico
    '''   is rendered through Icon, everything else is tried as a generic
    '''   image. Returns Nothing for empty or undecodable input, so a bad
    '''   logo stays blank and never crashes the UI.
    ''' </summary>

    Public Function DecodeImageBytes(ByVal Bytes As Byte()) As Image

        ' Fewer than 4 bytes cannot hold the signature checked below, so Nothing is returned.
        If Bytes Is Nothing OrElse Bytes.Length < 4 Then Return Nothing

        Try

            ' Input that starts with this 4-byte signature goes through Icon; all other input is
            ' tried as a general image.
            If Bytes(0) = 0 AndAlso Bytes(1) = 0 AndAlso Bytes(2) = 1 AndAlso Bytes(3) = 0 Then
                Using ms As New IO.MemoryStream(Bytes)
                    Using ic As New Icon(ms)
                        Return ic.ToBitmap()
                    End Using
                End Using
            Else
                Using ms As New IO.MemoryStream(Bytes)
                    Using src As Image = Image.FromStream(ms)
                        ' A new Bitmap is built from the decoded image so it no longer depends on
                        ' the stream, which is closed when the Using block ends.
                        Return New Bitmap(src)
                    End Using
                End Using
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    '''   Download a logo over HTTP/S and return it as a base64 string, so it
    '''   can be stored as the favorite's Logo_Base64 in the user DB. Returns
    '''   an empty string if LogoUrl is empty/bad, the fetch fails, the
    '''   download is larger than 2 MB or is not a decodable image.
    ''' </summary>

    Public Function DownloadLogoAsBase64(ByVal LogoUrl As String) As String

        If String.IsNullOrWhiteSpace(LogoUrl) Then Return ""

        Try

            ' The one 10-second token covers both sending the request and reading the body.
            Using timeout As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(10))
                ' Runs synchronously on the calling thread through the shared GeneralClient.
                Using resp As Net.Http.HttpResponseMessage = GeneralClient.Send(New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, LogoUrl), Net.Http.HttpCompletionOption.ResponseContentRead, timeout.Token)

                    If Not resp.IsSuccessStatusCode Then Return ""

                    Using stream = resp.Content.ReadAsStream(timeout.Token)
                        Using ms As New IO.MemoryStream()
                            stream.CopyTo(ms)
                            Dim bytes() As Byte = ms.ToArray()
                            ' The limit is 2 × 1024 × 1024 = 2,097,152 bytes; an empty body is
                            ' rejected as well.
                            If bytes.Length = 0 OrElse bytes.Length > 2 * 1024 * 1024 Then Return ""
                            ' Decoding only checks that the bytes form an image; the decoded image
                            ' is disposed at once.
                            Using decoded As Image = DecodeImageBytes(bytes)
                                If decoded Is Nothing Then Return ""
                            End Using
                            ' The original downloaded bytes are stored, not a re-encoded copy.
                            Return Convert.ToBase64String(bytes)
                        End Using
                    End Using

                End Using
            End Using

        Catch ex As Exception
            Return ""
        End Try

    End Function

#End Region

#Region "Radio-browser.info favorites refresh"

    ''' <summary>
    '''   Update all EXISTING radio-browser.info favorites in the
    '''   user DB from the radiobrowser directory. Never inserts new
    '''   favorites. Rows are matched on stationuuid.
    ''' </summary>

    Public Sub RefreshRadioBrowserFavorites()

        ' For each stored RadioBrowser favorite with a stationuuid, looks the station up in the
        ' directory and writes only the fields that changed.
        Try

            Using dt As DataTable = dbuser.GetData("SELECT Id, sUrl, StationName, Genre, StationDes, Logo_Base64, stationuuid FROM tblRadioBrowser")

                If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

                ' One directory object is used for every lookup in this pass.
                Dim directory As New RadioBrowserDirectory()

                For Each dr As DataRow In dt.Rows

                    Dim uuid As String = SafeStr(dr("stationuuid"))
                    If uuid.Length = 0 Then Continue For

                    Dim Station As RadioStation = directory.GetStationByUuid(uuid, False)
                    If Station Is Nothing Then Continue For

                    Dim Id As Integer = ColumnInt(dr, "Id")
                    Dim Vals As New Dictionary(Of String, Object)

                    ' Only non-empty server values that differ from the stored ones are written,
                    ' so an empty directory field never blanks stored data.
                    If Station.Stream.Length > 0 AndAlso
                       Not String.Equals(Station.Stream, SafeStr(dr("sUrl")), StringComparison.Ordinal) Then
                        Vals("sUrl") = Station.Stream
                    End If

                    If Station.Name.Length > 0 AndAlso
                       Not String.Equals(Station.Name, SafeStr(dr("StationName")), StringComparison.Ordinal) Then
                        Vals("StationName") = Station.Name
                    End If

                    ' The genres are joined with ", " and, when they changed, written to both
                    ' Genre and StationDes.
                    Dim Genres As String = String.Join(", ", Station.Genres)

                    If Genres.Length > 0 AndAlso
                       Not String.Equals(Genres, SafeStr(dr("Genre")), StringComparison.Ordinal) Then
                        Vals("Genre") = Genres
                        Vals("StationDes") = Genres
                    End If

                    ' A logo is downloaded only when none is stored, for example after
                    ' ClearBadStationLogo cleared it.
                    If Station.Logo_Url.Length > 0 AndAlso SafeStr(dr("Logo_Base64")).Length = 0 Then
                        Dim Logo As String = DownloadLogoAsBase64(Station.Logo_Url)
                        If Logo.Length > 0 Then
                            Vals("Logo_Base64") = Logo
                        End If
                    End If

                    ' Rows with no changes are not written.
                    If Vals.Count > 0 Then
                        dbuser.Update("tblRadioBrowser", Vals, "Id=" & Id, Nothing)
                    End If

                    ' The 300 ms pause per station blocks the caller: 20 favorites take at least 6
                    ' seconds.
                    Threading.Thread.Sleep(300)

                Next
            End Using

        Catch ex As Exception
            Logging.WriteLine("RefreshRadioBrowserFavorites: " & ex.ToString)
        End Try

    End Sub

#End Region

#Region "JSON Token utilities"

    ''' <summary>
    '''   Null/JSON null-safe string conversion of JToken
    ''' </summary>

    Private Function TokenString(ByVal Token As JToken) As String

        ' A missing token or a JSON null becomes "". A string value comes back without quotes,
        ' while an object or array comes back as JSON text.
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return ""

        Return Token.ToString

    End Function

    ''' <summary>
    '''   Null/JSON null-safe int conversion of JToken.
    '''   Includes numeric strings.
    ''' </summary>

    Private Function TokenInt(ByVal Token As JToken) As Integer

        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return 0

        Dim i As Integer
        ' Both 42 and "42" give 42, while 4.5, "abc" and true all give 0.
        If Integer.TryParse(Token.ToString().Trim(), i) Then
            Return i
        End If

        Return 0

    End Function

#End Region

#Region "Invert bitmap"

    ''' <summary>
    ''' Invert bitmap
    ''' </summary>
    ''' <param name="bitmap">image to invert</param>

    Public Function InvertBitmap(ByVal bitmap As Image) As Image

        If bitmap Is Nothing Then Return Nothing

        ' A new bitmap of the same size is returned; the caller owns it and the source image is
        ' not disposed.
        Dim invertedBitmap As New Bitmap(bitmap.Width, bitmap.Height)
        ' Each color channel c becomes 1 - c and alpha is kept: a red value of 200 becomes 55, and
        ' transparent pixels stay transparent.
        Dim matrix As New Imaging.ColorMatrix(New Single()() _
            {New Single() {-1, 0, 0, 0, 0},
             New Single() {0, -1, 0, 0, 0},
             New Single() {0, 0, -1, 0, 0},
             New Single() {0, 0, 0, 1, 0},
             New Single() {1, 1, 1, 0, 1}})

        Using gfx As Graphics = Graphics.FromImage(invertedBitmap)
            Using attributes As New Imaging.ImageAttributes()
                attributes.SetColorMatrix(matrix)
                ' The whole source image is drawn through the matrix onto the new bitmap at the
                ' same size.
                gfx.DrawImage(bitmap, New Rectangle(0, 0, bitmap.Width, bitmap.Height),
                                   0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using

        Return invertedBitmap

    End Function

#End Region

End Module
