' Shared back end for a tray radio streamer. It holds the two SQLite database wrappers and their
' settings objects, creates and migrates both databases at startup, and pulls group and station
' lists from a remote web service as JSON. It also resolves a station id across several source
' tables, and it formats stream titles, maps stream types to tree icons and converts Unix
' timestamps. A positive id names a row of tblStations in the program database. A negative id
' names the tblFavoritesLink row with the absolute value as Id, and that link row points on to
' tblStations, tblShoutCast, tblRadioBrowser or tblFavoritesStations. CheckDbOnStartup must run
' first, because it fills dbdata, dbuser, ProgSettings and UserSettings.
Imports System.Data.SQLite

Module modTS

    Public bShowGroups As Boolean = False

    ''' <summary>
    ''' Shared logger that every function here reports errors through, with WriteLine for short
    ''' lines and DumpStringTofile for an exception plus the raw data being processed.
    ''' </summary>
    Public Logging As New DebugWriter("")

    ''' <summary>
    ''' Module-wide holder for the station chosen for playback, in the StationDataSmall shape
    ''' declared at the end of this module.
    ''' </summary>
    Public Station As StationDataSmall
    Public Streaminfo As StreamInfoData
    ''' <summary>
    ''' dbdata opens ts_data.db in the startup folder and dbuser opens the file for the current
    ''' Windows user. Both stay Nothing until CheckDbOnStartup assigns them, and the functions below
    ''' use them without a null check.
    ''' </summary>
    Public dbdata, dbuser As Sqlite_in
    ''' <summary>
    ''' ProgSettings is backed by the program database file and UserSettings by the user database
    ''' file, so per-user preferences travel with the user database.
    ''' </summary>
    Public ProgSettings, UserSettings As ClsMySettings

    ''' <summary>
    ''' Set True by CheckDbOnStartup only when it had to create the database file in this run.
    ''' IsDbDataNew combines both flags, and the V5 to V6 migration reads DbUserNew.
    ''' </summary>
    Private DbDataNew As Boolean = False
    Private DbUserNew As Boolean = False

#Region "Updatelist group"

    'Lijstverversing
    Public Function GetGroupsUpdate() As Boolean
        ' Only the inner Catch clears this flag. That failure path still stamps UpdLstTime at the
        ' end, while every early Return False leaves the timestamp untouched.
        Dim bGetUpdatedList As Boolean = True
        ' The request body is form-encoded: program id, request type GG and the version text. The
        ' only encoding applied is the Replace below, which turns every space in the body into
        ' %20.
        Dim dJsonResults As String = $"p={Program_id}&ty=GG&v={VersionX(True)}&v2=v2"
        dJsonResults = Http_Request("https://www.radiolist.example/ts.php", dJsonResults.Replace(" ", "%20"), False, "")
        ' The reply is first checked as plain text. A case-insensitive "timed out" anywhere in it
        ' is logged and ends the call with False, before any JSON parsing.
        If dJsonResults.ToLower.IndexOf("timed out") >= 0 Then
            Logging.WriteLine($"Time out: {dJsonResults}")
            Return False
        End If

        ' This check runs on the whole reply, JSON or not, so any reply containing "err" in any
        ' case, including inside a group name or description, ends the call with False.
        If dJsonResults.ToLower.IndexOf("err") >= 0 Then
            Return False
        End If
        Try
            Dim Jdoc As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(dJsonResults)
            ' The response field must equal this exact spelling after lowercasing. Anything else,
            ' including a missing field, returns False, and a missing field throws into the outer
            ' Catch, which also returns False.
            If Jdoc("response").ToString.ToLower <> "succesfull" Then
                Return False
            Else
                Try
                    Dim GroupId As Integer
                    Dim ImportRowsInt As New Dictionary(Of Integer, List(Of String))
                    ' Changed groups are queued in ImportRowsInt, keyed by their index in the JSON
                    ' array, and written in batches.
                    For i As Integer = 0 To Jdoc.Item("groups").Count - 1
                        ' The four-argument GetValue looks up the row of tblGroups whose GroupId
                        ' equals the JSON id and returns its GroupLastUpdate. Despite the variable
                        ' name, the value held is a timestamp.
                        GroupId = dbdata.GetValue("tblGroups", "GroupId", Jdoc.Item("groups").Item(i).Item("id"), "GroupLastUpdate")
                        ' Only groups already stored with a stamp above zero are considered.
                        ' Example: stored 1567763669 against JSON 1567800000 queues the group,
                        ' equal stamps skip it, and a group that is not stored yields 0 and is
                        ' never queued here.
                        If GroupId > 0 Then
                            If GroupId <> CInt(Jdoc.Item("groups").Item(i).Item("lastupdate")) Then
                                'Updaten
                                ImportRowsInt.Add(i, New List(Of String) From {Jdoc.Item("groups").Item(i).Item("id").ToString, Jdoc.Item("groups").Item(i).Item("name").ToString, Jdoc.Item("groups").Item(i).Item("description").ToString, Jdoc.Item("groups").Item(i).Item("lastupdate")})
                            End If
                        End If
                        'Wegschrijven naar DB
                        If (ImportRowsInt.Count > 0) And ((ImportRowsInt.Count >= 240) Or (i = Jdoc.Item("groups").Count - 1)) Then
                            ' Flushes when 240 rows are waiting or on the last array element.
                            ' Example: 500 changed groups are written at i=239, i=479 and, with
                            ' the remaining 20, at i=499. Each list holds id, name, description
                            ' and lastupdate in the order of the column list, so the two must
                            ' change together.
                            dbdata.Replace("tblGroups", "'GroupId','GroupName','GroupDesc', 'GroupLastUpdate'", ImportRowsInt, Nothing)
                            ImportRowsInt.Clear()
                        End If
                    Next
                Catch ex As Exception
                    ' A failure while walking the groups dumps the raw reply to file and shows the
                    ' message. The function still falls through to stamp UpdLstTime and returns
                    ' False.
                    Logging.DumpStringTofile(ex, dJsonResults, "")
                    MessageBox.Show($"There has been a problem with getting the groups: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", "Groups: get list", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    bGetUpdatedList = False
                End Try
            End If
        Catch ex As Newtonsoft.Json.JsonReaderException
            ' The reply passed the text checks but is not valid JSON. It is dumped with the
            ' exception and shown to the user.
            Logging.DumpStringTofile(ex, dJsonResults, "")
            MessageBox.Show($"JSON data isn't JSON data: {dJsonResults}", "Error: GetGroupList", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            Logging.DumpStringTofile(ex, dJsonResults, "")
            MessageBox.Show(ex.ToString, "Error: GetGroupList", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
        ' The stamp is written in UTC. The default registered in CheckDbOnStartup is based on
        ' local Now, so compare these values with that difference in mind.
        ProgSettings.SetValue("UpdLstTime", DateTime.UtcNow)
        Return bGetUpdatedList
    End Function

#End Region

#Region "General Station functions"

    ''' <summary>
    ''' For a negative id, looks up the link row directly: -7 becomes "id= 7". For zero or a
    ''' positive id, it asks whether any link row references that tblStations id: 42 becomes
    ''' "StationId=42". The result is True only when the query yields a value above zero. Any
    ''' exception is logged and gives False.
    ''' </summary>
    Public Function IsFavorite(StationId As Integer) As Boolean
        Dim bResults As Boolean = False
        Try
            Dim Str As String
            If StationId < 0 Then
                Str = "id= " & StationId * -1
            Else
                Str = "StationId=" & StationId
            End If

            If dbuser.GetValue("SELECT id FROM tblFavoritesLink WHERE " & Str & " LIMIT 1", Nothing) > 0 Then bResults = True
        Catch ex As Exception
            Logging.WriteLine($"IsFavorite Err: {ex.ToString()}")
        End Try
        Return bResults
    End Function

    ''' <summary>
    ''' Checks the program database only. Negative ids are never there and return False before
    ''' querying, while zero is still queried.
    ''' </summary>
    Public Function IsInStations(StationId As Integer) As Boolean
        Dim bResults As Boolean = False
        Try
            If StationId < 0 Then Return False
            If dbdata.GetValue($"SELECT StationId FROM tblStations WHERE StationId={StationId} LIMIT 1", Nothing) > 0 Then bResults = True
        Catch ex As Exception
            Logging.WriteLine($"IsInStations Err: {ex.ToString()}")
        End Try
        Return bResults
    End Function

    ''' <summary>
    ''' This is kinda big {modTS.StationDataWhat}
    ''' </summary>
    ''' <param name="StationId"></param>
    ''' <param name="What"></param>
    ''' <returns></returns>
    Public Function GetStationData(StationId As Integer, Optional What As StationDataWhat = StationDataWhat.Name) As String
        ' Maps What to a column name, then reads it from tblStations for a positive id or through
        ' the link row for a negative id. The result is always a string: "*ERR*" when What is
        ' outside the enum or when a query throws (for example, a column the chosen table lacks),
        ' and "" when the link row is missing.
        Dim sReturn As String = ""
        Try
            Dim sPart As String = ""
            Select Case What
                Case StationDataWhat.Name
                    sPart = "StationName"
                Case StationDataWhat.StreamUrl
                    sPart = "sUrl"
                Case StationDataWhat.Website
                    sPart = "wUrl"
                Case StationDataWhat.Location
                    sPart = "location"
                Case StationDataWhat.Type
                    sPart = "StationType"
                Case StationDataWhat.Description
                    sPart = "StationDes"
                Case StationDataWhat.State
                    sPart = "StationState"
                Case StationDataWhat.LastUpdate
                    sPart = "StationLastUpdate"
                Case StationDataWhat.PlayTime
                    sPart = "PlayTime"
                Case StationDataWhat.FeedbackId
                    sPart = "stationuuid"
                ' Reached only for a StationDataWhat value outside the defined members, such as
                ' CType(42, StationDataWhat).
                Case Else
                    Return "*ERR*"
            End Select

            If StationId > 0 Then
                ' tblStations has no stationuuid column in the schema created below, so a
                ' FeedbackId request for a list station returns "" instead of querying.
                If What = StationDataWhat.FeedbackId Then Return ""
                ' Exit Try skips the link lookup but still runs the URL and PlayTime checks after
                ' End Try.
                sReturn = dbdata.GetValue($"SELECT {sPart} FROM tblStations WHERE StationId={StationId} LIMIT 1;", Nothing).ToString()
                Exit Try
            End If

            ' The negative id is turned back into the link row's Id: -12 queries Id=12. A
            ' StationId of zero also ends up here, with Id=0.
            Using dtLink As DataTable = dbuser.GetData($"SELECT * FROM tblFavoritesLink WHERE Id={StationId * -1} LIMIT 1")
                With dtLink
                    If .Rows.Count = 0 Then Return ""
                    ' A link that points to a list station is read from the program database, the
                    ' same as a positive id.
                    If IsNumeric(.Rows(0)("StationId")) AndAlso CInt(.Rows(0)("StationId")) > 0 Then
                        If What = StationDataWhat.FeedbackId Then Return ""
                        'station=database
                        sReturn = dbdata.GetValue($"SELECT {sPart} FROM tblStations WHERE StationId=" & .Rows(0)("StationId") & " LIMIT 1;").ToString()
                        Exit Try
                    ElseIf What = StationDataWhat.Location Then
                        Return ""
                    ElseIf What = StationDataWhat.State Then
                        ' The integer 1 is converted to the string "1" by the String return type.
                        Return 1
                    End If
                    'ShoutCast
                    If IsNumeric(.Rows(0)("ShoutId")) AndAlso CInt(.Rows(0)("ShoutId")) > 0 Then
                        sReturn = dbuser.GetValue($"SELECT {sPart} FROM tblShoutCast WHERE ShoutId=" & .Rows(0)("ShoutId") & " LIMIT 1").ToString()
                    End If
                    'Favorites streams
                    If IsNumeric(.Rows(0)("FavId")) AndAlso CInt(.Rows(0)("FavId")) > 0 Then
                        sReturn = dbuser.GetValue($"SELECT {sPart}  FROM tblFavoritesStations WHERE FavId=" & .Rows(0)("FavId") & " LIMIT 1").ToString()
                    End If
                    'Radiobrowser
                    If IsNumeric(.Rows(0)("RadiobId")) AndAlso CInt(.Rows(0)("RadiobId")) > 0 Then
                        sReturn = dbuser.GetValue($"SELECT {sPart}  FROM tblRadioBrowser WHERE Id=" & .Rows(0)("RadiobId") & " LIMIT 1").ToString()
                    End If
                End With
            End Using
        Catch ex As Exception
            ' Any failure, including a requested column missing from the source table, collapses
            ' to the "*ERR*" marker. This skips the URL and PlayTime post-processing.
            sReturn = "*ERR*"
            Return sReturn
        End Try

        ' Stream and website values must be absolute http or https URLs, otherwise "" is returned.
        ' A non-numeric PlayTime, such as "" from NULL, becomes "0", so callers can convert it
        ' directly.
        If What = StationDataWhat.StreamUrl Or What = StationDataWhat.Website Then
            If Not IsRealUrl(sReturn) Then sReturn = ""
        ElseIf What = StationDataWhat.PlayTime Then
            If Not IsNumeric(sReturn) Then sReturn = 0
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Giving all the data used in playing, so sort off a separator
    ''' </summary>
    ''' <param name="StationId"></param>
    ''' <returns>Datatable</returns>
    Public Function GetAllStationData(StationId As Integer, Optional UsedDB As Sqlite_in = Nothing) As DataTable
        ' Returns one row with a common shape for every source: source columns plus StationId,
        ' StationState, Location, FeedbackId, id and Restart where missing. Returns Nothing for a
        ' zero id or on failure. Columns added without a type are string columns, so Restart reads
        ' back as "True" or "False".
        Dim dtReturn As DataTable = Nothing
        If StationId = 0 Then
            Logging.WriteLine("GetAllStationData: StationId is zero")
            Return dtReturn
        End If

        ' The link table comes from UsedDB, which defaults to the user database. tblStations is
        ' always read from dbdata.
        If UsedDB Is Nothing Then UsedDB = dbuser
        Try
            If StationId > 0 Then
                ' Rows(0) throws when the id is not in tblStations. The exception lands in the
                ' Catch, which deletes nothing for positive ids and returns Nothing.
                Dim dtBack As DataTable = dbdata.GetData($"SELECT * FROM tblStations WHERE StationId={StationId} LIMIT 1;")
                dtBack.Columns.Add("Restart")
                ' List stations carry no AutoRestart setting, so Restart is fixed to False for
                ' positive ids.
                dtBack.Rows(0)("Restart") = False
                Return dtBack
            End If

            Using dtLink As DataTable = UsedDB.GetData($"SELECT * FROM tblFavoritesLink WHERE Id={StationId * -1} LIMIT 1")
                With dtLink
                    Dim dtHulp As DataTable = Nothing
                    ' Sources are tried in the order ShoutCast, RadioBrowser, favorite stream,
                    ' then list station. This differs from GetStationData, where later sources
                    ' overwrite earlier ones.
                    If IsNumeric(.Rows(0)("ShoutId")) AndAlso CInt(.Rows(0)("ShoutId")) > 0 Then
                        'ShoutCast
                        dtHulp = UsedDB.GetData("SELECT * FROM tblShoutCast WHERE ShoutId=" & .Rows(0)("ShoutId") & " LIMIT 1")
                        dtHulp.Columns.Add("StationId")
                        dtHulp.Columns.Add("StationState")
                        dtHulp.Columns.Add("Location")
                        dtHulp.Columns.Add("FeedbackId")
                        ' Columns that tblShoutCast lacks are filled with fixed values. The state
                        ' is 1, the feedback id is empty, the location is "Internet" and StationId
                        ' is the negative link id, so playback code sees the same fields for every
                        ' source.
                        dtHulp.Rows(0)("StationState") = 1
                        dtHulp.Rows(0)("FeedbackId") = ""
                        dtHulp.Rows(0)("StationId") = .Rows(0)("Id") * -1
                        dtHulp.Rows(0)("Location") = "Internet"
                    ElseIf IsNumeric(.Rows(0)("RadiobId")) AndAlso CInt(.Rows(0)("RadiobId")) > 0 Then
                        'Radiobrowser
                        dtHulp = UsedDB.GetData("SELECT * FROM tblRadioBrowser WHERE Id=" & .Rows(0)("RadiobId") & " LIMIT 1")
                        dtHulp.Columns.Add("StationId")
                        dtHulp.Columns.Add("Location")
                        dtHulp.Columns.Add("FeedbackId")
                        ' RadioBrowser rows have their own StationState column, so only the
                        ' feedback id is derived, copied from stationuuid.
                        dtHulp.Rows(0)("FeedbackId") = dtHulp.Rows(0)("stationuuid")
                        dtHulp.Rows(0)("StationId") = .Rows(0)("Id") * -1
                        dtHulp.Rows(0)("Location") = "Internet"
                    ElseIf IsNumeric(.Rows(0)("FavId")) AndAlso CInt(.Rows(0)("FavId")) > 0 Then
                        'Favorite Stations
                        dtHulp = UsedDB.GetData("SELECT * FROM tblFavoritesStations WHERE FavId=" & .Rows(0)("FavId") & " LIMIT 1")
                        dtHulp.Columns.Add("StationId")
                        dtHulp.Columns.Add("StationState")
                        dtHulp.Columns.Add("FeedbackId")
                        ' tblFavoritesStations already has a location column, so only the state,
                        ' the feedback id and the negative StationId are filled.
                        dtHulp.Rows(0)("StationState") = 1
                        dtHulp.Rows(0)("FeedbackId") = ""
                        dtHulp.Rows(0)("StationId") = .Rows(0)("Id") * -1
                    Else
                        ' Fallback for a link to a list station. StationId stays the positive
                        ' tblStations id here, while the id column added below holds the link id.
                        dtHulp = dbdata.GetData($"SELECT * FROM tblStations WHERE StationId={.Rows(0)("StationId")} LIMIT 1;")
                        dtHulp.Columns.Add("FeedbackId")
                        dtHulp.Rows(0)("FeedbackId") = ""
                    End If
                    If dtHulp IsNot Nothing AndAlso dtHulp.Rows.Count > 0 Then
                        dtHulp.Columns.Add("id")
                        dtHulp.Columns.Add("Restart")
                        dtHulp.Rows(0)("id") = .Rows(0)("id")
                        ' AutoRestart is stored as 0 or 1. CInt then Convert.ToBoolean turns 1
                        ' into True, which is stored as the string "True" in the untyped column.
                        dtHulp.Rows(0)("Restart") = Convert.ToBoolean(CInt(.Rows(0)("AutoRestart")))
                        Return dtHulp
                    End If
                End With
            End Using
        Catch ex As Exception
            Logging.WriteLine("GetAllStationData: " & ex.ToString)
            Logging.WriteLine("GetAllStationData: StationId: " & StationId)
            ' For negative ids, any failure while resolving, such as a missing link row or a
            ' missing source row that makes Rows(0) throw, removes that link and its last-played
            ' entry. A stale negative id cleans itself up on first use.
            If StationId < 0 Then
                UsedDB.Delete("tblFavoritesLink", "Id=" & StationId * -1 & " LIMIT 1")
                UsedDB.Delete("tblLastPlayed", "StationId=" & StationId & " LIMIT 1")
                Logging.WriteLine("GetAllStationData: Autodelete StationId: " & StationId & " not found")
            End If
        End Try
        Return dtReturn
    End Function

    ''' <summary>
    ''' Returns the whole tblFavoritesLink table of dbused, with display columns filled from each
    ''' link's source. If no link rows exist or the outer read fails, it returns an empty new
    ''' DataTable.
    ''' </summary>
    Public Function GetFavorites(dbused As Sqlite_in) As DataTable
        Dim dtReturn As New DataTable
        Try
            Using dtLink As DataTable = dbused.GetData("Select * FROM tblFavoritesLink")
                With dtLink
                    .Columns.Add("StationName")
                    .Columns.Add("StationType")
                    .Columns.Add("StationState")
                    .Columns.Add("sUrl")
                    .Columns.Add("PlayTime")
                    .Columns.Add("FeedbackId")
                    ' Integer-to-Boolean conversion: any non-zero row count enters the loop.
                    If .Rows.Count Then
                        Dim dtHulpData As DataTable = Nothing
                        For i As Integer = 0 To .Rows.Count - 1
                            Try
                                ' IsNumeric is False for DBNull, so a NULL id column falls through
                                ' to the next source check. The comparison with zero is late-bound
                                ' on the cell value.
                                If IsNumeric(.Rows(i)("StationId")) AndAlso .Rows(i)("StationId") > 0 Then
                                    'Station
                                    dtHulpData = dbdata.GetData("Select StationName, StationState, StationType, sUrl, PlayTime FROM tblStations WHERE StationId=" & .Rows(i)("StationId") & " LIMIT 1")
                                    dtHulpData.Columns.Add("stationuuid")
                                    dtHulpData.Rows(0)("stationuuid") = ""
                                ElseIf IsNumeric(.Rows(i)("RadiobId")) AndAlso .Rows(i)("RadiobId") > 0 Then
                                    'Radiobrowser
                                    dtHulpData = dbused.GetData("Select StationName, StationType, sUrl, PlayTime, stationuuid FROM tblRadioBrowser WHERE Id=" & .Rows(i)("RadiobId") & " LIMIT 1")
                                    dtHulpData.Columns.Add("StationState")
                                    dtHulpData.Rows(0)("StationState") = 1
                                ElseIf IsNumeric(.Rows(i)("ShoutId")) AndAlso CInt(.Rows(i)("ShoutId")) > 0 Then
                                    'shoutcast
                                    dtHulpData = dbused.GetData("Select StationName, StationType, sUrl, PlayTime, stationuuid FROM tblShoutCast WHERE ShoutId=" & .Rows(i)("ShoutId") & " LIMIT 1")
                                    dtHulpData.Columns.Add("StationState")
                                    dtHulpData.Rows(0)("StationState") = 1
                                ElseIf IsNumeric(.Rows(i)("FavId")) AndAlso CInt(.Rows(i)("FavId")) > 0 Then
                                    'Favorite
                                    dtHulpData = dbused.GetData("Select StationName, StationType, sUrl, PlayTime, stationuuid FROM tblFavoritesStations WHERE FavId=" & .Rows(i)("FavId") & " LIMIT 1")
                                    dtHulpData.Columns.Add("StationState")
                                    dtHulpData.Rows(0)("StationState") = 1
                                End If

                                'Vullen:
                                If dtHulpData IsNot Nothing AndAlso dtHulpData.Rows.Count > 0 Then
                                    ' A list-station link whose tblStations row has no name is
                                    ' treated as dead. The link is deleted from dbused and the
                                    ' station from dbdata, and the row is left unfilled.
                                    If String.IsNullOrEmpty(dtHulpData.Rows(0)("StationName")) AndAlso .Rows(i)("StationId") > 0 Then
                                        dbused.Delete("tblFavoritesLink", "StationId=" & .Rows(i)("StationId"))
                                        dbdata.Delete("tblStations", "StationId=" & .Rows(i)("StationId"))
                                        Continue For
                                    Else
                                        .Rows(i)("StationName") = dtHulpData.Rows(0)("StationName")
                                        .Rows(i)("StationState") = dtHulpData.Rows(0)("StationState")
                                        .Rows(i)("StationType") = dtHulpData.Rows(0)("StationType")
                                        .Rows(i)("PlayTime") = dtHulpData.Rows(0)("PlayTime")
                                        .Rows(i)("sUrl") = dtHulpData.Rows(0)("sUrl")
                                        .Rows(i)("FeedbackId") = dtHulpData.Rows(0)("stationuuid")
                                        ' Clearing the shared helper table means that a following
                                        ' link matching none of the four sources sees zero rows
                                        ' and stays unfilled, instead of copying the previous
                                        ' station's values.
                                        dtHulpData.Clear()
                                    End If
                                End If
                                dtReturn = dtLink
                            Catch ex As Exception
                                ' A failure on one link deletes only that link row. The loop then
                                ' continues with the next favorite.
                                dbused.Delete("tblFavoritesLink", "Id=" & .Rows(i)("Id"))
                            End Try
                        Next
                        dtHulpData.Dispose()
                    End If
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            Logging.WriteLine($"GetFavorites:  {ex.ToString()}")
        End Try
        Return dtReturn
    End Function

    ''' <summary>
    ''' Returns the most recently played list stations, newest first, with names looked up in
    ''' tblStations. StationId&gt;0 excludes user-added and external entries. Limit is placed
    ''' directly into the SQL text, so it must be a whole number. Returns an empty table when
    ''' nothing qualifies or on error.
    ''' </summary>
    Public Function GetLastPlayed(Limit As Integer) As DataTable
        Dim dtReturn As New DataTable
        Try
            Using dtLast As DataTable = dbuser.GetData("SELECT StationId FROM tblLastPlayed WHERE StationId>0 ORDER BY LastPlayTime DESC LIMIT " & Limit)
                With dtLast
                    .Columns.Add("StationName")
                    If .Rows.Count = 0 Then Return dtReturn
                    Dim dtHulpData As DataTable = Nothing
                    For i As Integer = 0 To .Rows.Count - 1
                        ' One tblStations query per last-played id. A station no longer in the
                        ' list gives zero rows and keeps an empty StationName.
                        dtHulpData = dbdata.GetData("SELECT StationName FROM tblStations WHERE StationId=" & .Rows(i)("StationId") & " LIMIT 1")
                        If dtHulpData IsNot Nothing AndAlso dtHulpData.Rows.Count > 0 Then
                            .Rows(i)("StationName") = dtHulpData.Rows(0)("StationName")
                            dtHulpData.Clear()
                        End If
                        dtReturn = dtLast
                    Next
                    dtHulpData.Dispose()
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            Logging.WriteLine($"GetLastPlayed: {ex.ToString()}")
        End Try
        Return dtReturn
    End Function

    Public Function IsRealUrl(url As String) As Boolean
        If String.IsNullOrEmpty(url) Then Return False
        Dim uriResult As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, uriResult) Then Return False
        Return (uriResult.Scheme = Uri.UriSchemeHttp Or uriResult.Scheme = Uri.UriSchemeHttps)
    End Function

    ''' <summary>
    ''' Performs a loose, case-sensitive format check only. The address needs at least one character
    ''' before the first '@', exactly one '@', a local part that starts with a lowercase letter,
    ''' digit, '_' or '-', and a domain ending in 2 to 63 lowercase letters.
    ''' </summary>
    Public Function IsValidEmailFormat(ByVal Email As String) As Boolean
        Dim bEmailOk As Boolean = False

        'From:
        'http://www.codeproject.com/Articles/22777/Email-Address-Validation
        If Email.IndexOf("@") < 1 Then
            bEmailOk = False
            Exit Function
        End If

        Try
            Dim ValidEmail() As String = Email.Split("@")
            If ValidEmail.Length <> 2 Then
                bEmailOk = False
                Exit Function
            End If

            'Part 1 check
            Dim bPart1 As Boolean = False
            If ValidEmail(0).Length < 3 Then
                'Only one Alphabet/Number (using a in a test might look odd, but otherwise it complains somehow)
                bPart1 = Text.RegularExpressions.Regex.IsMatch(ValidEmail(0), "^[_a-z0-9-]")
            Else
                bPart1 = Text.RegularExpressions.Regex.IsMatch(ValidEmail(0), "^[_a-z0-9-]+(.[a-z0-9-]+)")
            End If

            'Part 2 check
            Dim bPart2 As Boolean = False
            ' Anchored only at the end, so the domain must finish with 2 to 63 lowercase letters.
            ' "mail.example.com" matches on "com", while "mail.example.COM" fails.
            bPart2 = Text.RegularExpressions.Regex.IsMatch(ValidEmail(1), "[a-z0-9-]+(.[a-z0-9-]+)*(.[a-z]{2,63})$")
            If bPart1 Then
                If bPart2 Then
                    bEmailOk = True
                End If
            End If

        Catch ex As Exception
            Logging.DumpStringTofile(ex, "IsValidEmailFormat", "")
        End Try

        Return bEmailOk
    End Function

    ''' <summary>
    ''' Builds display text from ICY metadata lines. The StreamTitle value is extracted, the station
    ''' name is prepended unless TitleOnly is set, and both are shortened to fit about 110
    ''' characters. Null or empty input returns the station name alone.
    ''' </summary>
    Public Function GiveStreamTitle(StreamInfo As StreamInfoData, StreamTitle() As String, Optional TitleOnly As Boolean = False) As String
        Dim sReturn As String = " "
        If StreamTitle Is Nothing OrElse StreamTitle.Count = 0 Then
            sReturn = StreamInfo.Station
            Return sReturn
        End If
        'This time we have to go over the full streamtitle, as there can be extra info
        'ALL parts of streamtitle separated with 'newline'
        'fromat is key='value' so we're looking for StreamTitle
        Dim sWork As String = ""
        Try
            ' When the first element already ends with a quote, it is used alone. Otherwise all
            ' elements are joined and tabs and line breaks are removed, because '.' in the regex
            ' below does not match a newline.
            If StreamTitle(0).LastIndexOf("'") = StreamTitle(0).Length - 1 Then
                sWork = StreamTitle(0)
            Else
                sWork = Text.RegularExpressions.Regex.Replace(String.Join(" ", StreamTitle), "[\t\n\r]", "")
            End If
        Catch ex As Exception
            Logging.WriteLine("GiveStreamTitle::Regex: " & ex.ToString)
            Logging.WriteLine("GiveStreamTitle String: " & String.Join(" ", StreamTitle))
        End Try

        Try
            'Method OLD;
            Dim mtch = Text.RegularExpressions.Regex.Match(sWork, "StreamTitle='(.*)'")
            If mtch.Success Then
                sReturn = mtch.Groups(1).ToString
                Exit Try
            End If

            'Method NEW:
            If sWork.Contains("StreamTitle='") Then
                ' 13 is the length of "StreamTitle='", so StartPos points at the first character
                ' of the value. The substring runs to the next quote and is trimmed.
                Dim StartPos As Integer = sWork.IndexOf("StreamTitle='") + 13
                sReturn = sWork.Substring(StartPos, sWork.IndexOf("'", StartPos) - StartPos).Trim
            Else
                ' Without a StreamTitle key, the title is empty. The station name alone is then
                ' used below.
                sReturn = ""
            End If
        Catch ex As Exception
            Logging.WriteLine("GiveStreamTitle::GetStreamTitle: " & ex.ToString)
            Logging.WriteLine("GiveStreamTitle Input String: " & String.Join(" ", StreamTitle))
            Logging.WriteLine("GiveStreamTitle Work String: " & sWork)

        End Try

        Try
            If Not TitleOnly Then
                'Here we either have a empty string or a stream title
                Dim sback As String = StreamInfo.Station
                If sback.Contains(" - ") Then
                    ' Only the part of the station name before the first " - " is kept. Example:
                    ' "Radio X - The Best Hits" becomes "Radio X".
                    sback = sback.Substring(0, sback.IndexOf(" - "))
                End If

                ' Each pass cuts a station name longer than 30 characters to 27 plus "...", then
                ' swaps the title's last 3 characters for "...". From the second pass on, the
                ' title shrinks by 3. Example: a 40-character station and a 100-character title
                ' end at 30 + 79 = 109 after eight passes.
                While (sback.Length + sReturn.Length) > 110
                    'Both fairly big, so:
                    If sback.Length > 30 Then sback = sback.Substring(0, 27) & "..."
                    sReturn = sReturn.Replace("...", "")
                    sReturn = sReturn.Substring(0, sReturn.Length - 3) & "..."
                End While
                ' An empty title leaves just the shortened station name. Otherwise the result is
                ' "Station: Title".
                sReturn = sback & If(sReturn.Count > 0, ": " & sReturn, "")
            Else
                ' With TitleOnly set, the stream title is returned as is and falls back to the
                ' station name only when empty.
                If sReturn.Length = 0 Then sReturn = StreamInfo.Station
            End If
        Catch ex As Exception
            Logging.WriteLine("GiveStreamTitle::Station: " & ex.ToString)
            Logging.WriteLine("GiveStreamTitle Main String: " & String.Join(" ", StreamTitle))
            Logging.WriteLine("GiveStreamTitle Sub String: " & sReturn)
            Logging.WriteLine("GiveStreamTitle String Station: " & StreamInfo.Station)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Uses the shared flags bUpdating and bManual to block a second update while one is running,
    ''' then runs ThreadUpdate on a background thread so the UI stays responsive. Here the flag is
    ''' reset only when starting the thread fails.
    ''' </summary>
    Public Sub ProgramUpdate(Optional Manual As Boolean = False)
        Try
            If bUpdating Then
                MessageBox.Show($"{My.Application.Info.Title} is already in update mode")
                Exit Sub
            End If
            bUpdating = True
            bManual = Manual

            Dim NewThread As New System.Threading.Thread(AddressOf ThreadUpdate) With {
                .IsBackground = True
            }
            NewThread.Start()
        Catch ex As SystemException
            MessageBox.Show($"UPD_ERR::SYSEX: {ex.Message}", "Program update error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            bUpdating = False
        Catch ex As Exception
            MessageBox.Show($"UPD_ERR: {ex.Message}", "Program update error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Diagnostics.Process.Start($"https://www.radiolist.example/prg_update.php?p={Program_id}&v={VersionX(True).Replace(" ", "%20")}", "open")
            bUpdating = False
        End Try
    End Sub

#End Region

#Region "Return desired item"

    ''' <summary>
    ''' The numeric values are the codes stored in the StationType columns and accepted by
    ''' ConvertStreamType. SetNodeIcon shows each type with image index value + 1 and playlist (-1)
    ''' with index 0.
    ''' </summary>
    Public Enum StationStreamType
        playlist = -1
        mp3 = 0
        aac = 1
        ogg = 2
        flac = 3
        opus = 4
    End Enum

    ''' <summary>
    ''' Accepts either the format name or its numeric code, case-insensitively. Example: "MP3" and
    ''' "0" both give mp3, while "5" or "wma" falls back to playlist.
    ''' </summary>
    Public Function ConvertStreamType(StreamInput As String) As StationStreamType
        Select Case StreamInput.ToLower
            Case "mp3", "0"
                Return StationStreamType.mp3
            Case "aac", "1"
                Return StationStreamType.aac
            Case "ogg", "2"
                Return StationStreamType.ogg
            Case "flac", "3"
                Return StationStreamType.flac
            Case "opus", "4"
                Return StationStreamType.opus
            Case Else
                Return StationStreamType.playlist
        End Select
    End Function

    ''' <summary>
    ''' Maps a stream's content type to a StationStreamType. Only these exact types are recognised.
    ''' For example, "audio/aac" without the trailing p and "audio/x-mpegurl" both give playlist.
    ''' </summary>
    Public Function ConvertMediaTypeToStreamType(MediaType As String) As StationStreamType
        Select Case MediaType.ToLower
            Case "audio/aacp"
                Return StationStreamType.aac
            Case "audio/mpeg"
                Return StationStreamType.mp3
            Case "audio/ogg"
                Return StationStreamType.ogg
            Case "audio/flac"
                Return StationStreamType.flac
            Case "audio/opus"
                Return StationStreamType.opus
            Case Else
                Return StationStreamType.playlist
        End Select
    End Function

    ''' <summary>
    ''' Downloads the station list of one group and rebuilds that group's membership. Stations newer
    ''' on the server are updated and unknown ones inserted into tblStations, with the optional
    ''' progress bar advanced per station. Returns True once every station has been processed. -1 is
    ''' rejected up front.
    ''' </summary>
    Public Function StationListbyGroup(GroupId As Integer, Optional ByRef pbOut As ProgressBar = Nothing) As Boolean
        If GroupId = -1 Then Return False
        Dim dPOST As String = $"p={Program_id}&ty=SLG&v={VersionX(True)}&v2=v2&id={GroupId}"
        Dim JsonIn As String = ""
        ' Request type SLG with the group id. The reply handling below mirrors UpdateStations.
        dPOST = Http_Request("https://www.radiolist.example/ts.php", dPOST.Replace(" ", "%20"), False, "")
        'Deze komt terug als:
        '{"response":"succesfull","groups":[{"id":1,"name":"Jazz","description":"Jazz","lastupdate":1567763669}]}
        'Of:
        '{"response":"error","title":"Error: StationList()","message":"Found here: Dim Jdoc As Object = JsonConvert.DeserializeObject(Of Object)(dJsonResults)\r\nWith message:No group found for group-id: 85"}

        If dPOST.ToLower.IndexOf("timed out") > 0 Then
            Logging.WriteLine($"Time out: {dPOST}")
            Return False
        End If

        ' A plain-text reply containing "err", in any case, counts as failure before parsing.
        If Not dPOST.TrimStart.StartsWith("{") AndAlso dPOST.ToLower.IndexOf("err") >= 0 Then
            Return False
        End If
        Try
            Dim Jdoc As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(dPOST)
            ' A JSON error reply shows the server's message under the server's title and stops.
            If Jdoc("response").ToString.ToLower = "error" Then
                MsgBox(Jdoc("message").ToString, MsgBoxStyle.Exclamation, "StationListbyGroup: " & Jdoc("title").ToString)
                Return False
            End If
            If Jdoc("response").ToString.ToLower = "succesfull" Then
                ' A successful reply with an empty station array returns False. Any other response
                ' value goes on to processing.
                If Jdoc.Item("stations").Count <= 0 Then
                    Return False
                End If
            End If

            Try
                Dim ImportRowsInt As New Dictionary(Of Integer, List(Of String))
                Dim wijzigen As New Dictionary(Of String, Object)
                Dim toevoegen As New Dictionary(Of Integer, List(Of String))
                ' The bar's range is the station count. Each iteration sets Value to the current
                ' index.
                If pbOut IsNot Nothing Then
                    pbOut.Maximum = Jdoc.Item("stations").Count
                    pbOut.Minimum = 0
                    pbOut.Value = 0
                    pbOut.Refresh()
                End If
                ' Membership is deleted before re-inserting, so the group then mirrors the reply
                ' exactly. If a later step throws, the group keeps only the rows inserted before
                ' the failure.
                dbdata.Execute("DELETE FROM tblGroupStation WHERE GroupId=" & GroupId)
                Dim TestStr As String
                For i As Integer = 0 To Jdoc.Item("stations").Count - 1
                    ' Each membership row is group id plus station id, flushed every 455 rows or
                    ' at the last station. No empty check is needed because a row was just added.
                    ImportRowsInt.Add(i, New List(Of String) From {GroupId, Jdoc.Item("stations").Item(i).Item("id")})
                    'Wegschrijven naar DB
                    If (ImportRowsInt.Count >= 455) Or (i = Jdoc.Item("stations").Count - 1) Then
                        dbdata.Insert("tblGroupStation", "'GroupId','StationId'", ImportRowsInt, Nothing)
                        ImportRowsInt.Clear()
                    End If
                    'Idem voor tblStations
                    TestStr = dbdata.GetValue("SELECT StationId FROM tblStations WHERE StationId=" & CInt(Jdoc.Item("stations").Item(i).Item("id").ToString), Nothing)
                    JsonIn = Jdoc.Item("stations").Item(i).ToString
                    'If we have already a valid number in stationId AND lastupdateid<lastupedatedb we update else we insert
                    If IsNumeric(TestStr) AndAlso (TestStr = Jdoc.Item("stations").Item(i).Item("id")) Then
                        TestStr = dbdata.GetValue("SELECT StationLastUpdate FROM tblStations WHERE StationId=" & CInt(TestStr), Nothing)
                        ' Late-bound comparison of the server stamp with the stored one. Example:
                        ' 1567763669 against a stored 1567700000 updates the row, and equal stamps
                        ' leave it alone.
                        If CInt(Jdoc.Item("stations").Item(i).Item("lastupdate")) > TestStr Then
                            wijzigen.Add("StationName", Jdoc.Item("stations").Item(i).Item("name").ToString)
                            wijzigen.Add("location", Jdoc.Item("stations").Item(i).Item("location").ToString)
                            wijzigen.Add("wUrl", Jdoc.Item("stations").Item(i).Item("www").ToString)
                            wijzigen.Add("sUrl", Jdoc.Item("stations").Item(i).Item("stream").ToString)
                            wijzigen.Add("StationType", CInt(Jdoc.Item("stations").Item(i).Item("type")))
                            wijzigen.Add("StationDes", Jdoc.Item("stations").Item(i).Item("description").ToString)
                            wijzigen.Add("StationState", CInt(Jdoc.Item("stations").Item(i).Item("state")))
                            wijzigen.Add("StationLastUpdate", CInt(Jdoc.Item("stations").Item(i).Item("lastupdate")))
                            ' Overwrites every server-provided column, including the new
                            ' StationLastUpdate, so the same reply does not trigger the update
                            ' again.
                            dbdata.Update("tblStations", wijzigen, "StationId= " & CInt(Jdoc.Item("stations").Item(i).Item("id").ToString), Nothing)
                            wijzigen.Clear()
                        End If
                    Else
                        ' The values must stay in the same order as the column list of the Insert
                        ' below.
                        toevoegen.Add(i, New List(Of String) From {
                          Jdoc.Item("stations").Item(i).Item("id").ToString,
                          Jdoc.Item("stations").Item(i).Item("name").ToString,
                          Jdoc.Item("stations").Item(i).Item("location").ToString,
                          Jdoc.Item("stations").Item(i).Item("www").ToString,
                          Jdoc.Item("stations").Item(i).Item("stream").ToString,
                          Jdoc.Item("stations").Item(i).Item("type"),
                          Jdoc.Item("stations").Item(i).Item("description").ToString,
                          Jdoc.Item("stations").Item(i).Item("state"),
                          Jdoc.Item("stations").Item(i).Item("lastupdate")
                        })
                    End If

                    ' New stations are inserted in batches of 110 rows or on the last element. The
                    ' Count check avoids an empty insert on the last iteration when nothing is
                    ' pending.
                    If (toevoegen.Count > 0) And ((toevoegen.Count >= 110) Or (i = Jdoc.Item("stations").Count - 1)) Then
                        dbdata.Insert("tblStations", "'StationId','StationName','location', 'wUrl', 'sUrl', 'StationType', 'StationDes', 'StationState', 'StationLastUpdate'", toevoegen, Nothing)
                        toevoegen.Clear()
                    End If
                    If pbOut IsNot Nothing Then
                        pbOut.Value = i
                        pbOut.Refresh()
                    End If
                Next
                Return True
            Catch ex As Exception
                ' Processing failures dump both the full reply and the JSON of the station being
                ' handled.
                Logging.DumpStringTofile(ex, dPOST, JsonIn)
                MessageBox.Show($"Error when updating database with groups: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", "StationListbyGroup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End Try
        Catch ex As Newtonsoft.Json.JsonReaderException
            MessageBox.Show($"JSON data isn't JSON data: {dPOST}", "StationListbyGroup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            Logging.DumpStringTofile(ex, dPOST, "")
            MessageBox.Show($"Something is fishy with the returned data: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", "StationListbyGroup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes two fixed leftover files from the startup folder. It then returns the lowercase base
    ''' names of top-level .XML files there that match none of the listed name fragments. Contains
    ''' is case-sensitive, so "newtonsoft.json.xml" is not matched by "Json" and is returned.
    ''' </summary>
    Public Function CheckFiles() As List(Of String)
        Dim bDelete As New List(Of String)
        Try
            If (IO.File.Exists(IO.Path.Combine(Application.StartupPath, "ts_cronlst.txt"))) Then
                IO.File.Delete(IO.Path.Combine(Application.StartupPath, "ts_cronlst.txt"))
            End If
            If (IO.File.Exists(IO.Path.Combine(Application.StartupPath, "last_played.xml"))) Then
                IO.File.Delete(IO.Path.Combine(Application.StartupPath, "last_played.xml"))
            End If
            ' Only file names are kept, not full paths. An empty result returns the empty list.
            Dim DelXml = From nm As String In IO.Directory.GetFiles(Application.StartupPath, "*.XML", IO.SearchOption.TopDirectoryOnly) Select IO.Path.GetFileName(nm)
            If DelXml.Count = 0 Then Return bDelete

            For Each nm As String In DelXml
                Dim rmnm() As String = {"Bass.Net", "EntityFramework", "Json", "SharpShell", "Flurl", "System.", "TrayStreamer"}
                Dim k As Integer = 0
                ' If the loop finishes without Exit For, k ends at rmnm.Count (7), so k above 6
                ' means no fragment matched. Example: "Foo.XML" is returned as "foo".
                For k = 0 To rmnm.Count - 1
                    If nm.Contains(rmnm(k)) Then Exit For
                Next
                If k > rmnm.Count - 1 Then
                    bDelete.Add(nm.ToLower.Replace(".xml", ""))
                End If
            Next
        Catch ex As Exception
            Logging.WriteLine($"CheckFiles() had an error: {ex.ToString()}")
        End Try

        Return bDelete
    End Function

    ''' <summary>
    ''' True only when the program database was created in this run while the user database already
    ''' existed.
    ''' </summary>
    Public ReadOnly Property IsDbDataNew As Boolean
        Get
            Return DbDataNew And Not DbUserNew
        End Get
    End Property

#End Region

#Region "Database"
    ''' <summary>
    ''' Startup sequence: create missing database files, open both wrappers, load settings and
    ''' register defaults, refuse databases newer than this code, run migrations, then make sure the
    ''' current tables exist. A False return tells the caller to shut down. A second call reuses the
    ''' existing wrappers and settings objects.
    ''' </summary>
    Public Function CheckDbOnStartup() As Boolean
        Dim Returncheck As Boolean = True
        'Check if the databases are around
        Dim DbFile As String = IO.Path.Combine(Application.StartupPath, "ts_data.db")
        ' The user database name includes the Windows user name, so each account keeps its own
        ' favorites and history while sharing the station database.
        Dim UsrFile As String = IO.Path.Combine(Application.StartupPath, "ts_user_" & Environment.UserName & ".db")

        If Not IO.File.Exists(DbFile) Then
            ' CreateFile makes an empty file. The tables are created further down.
            SQLite.SQLiteConnection.CreateFile(DbFile)
            DbDataNew = True
        End If
        If Not IO.File.Exists(UsrFile) Then
            SQLite.SQLiteConnection.CreateFile(UsrFile)
            DbUserNew = True
        End If

        If dbdata Is Nothing Then dbdata = New Sqlite_in(DbFile, False)
        If dbuser Is Nothing Then dbuser = New Sqlite_in(UsrFile, False)

        'MySettings
        If ProgSettings Is Nothing Then
            ProgSettings = New ClsMySettings(DbFile, False)
            If Not ProgSettings.LoadedCorrectly Then
                MessageBox.Show($"Program settings aren't loaded correctly.{Environment.NewLine}Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
        End If
        If UserSettings Is Nothing Then
            UserSettings = New ClsMySettings(UsrFile, False)
            If Not UserSettings.LoadedCorrectly Then
                MessageBox.Show($"User settings aren't loaded correctly.{Environment.NewLine}Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
        End If

        ' With these defaults, a fresh program database reports version 6 and a fresh user
        ' database version 2. The migration steps then do nothing, and the CREATE TABLE IF NOT
        ' EXISTS blocks build the current schema.
        With ProgSettings
            .Add("Use", 1, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdProg", 2, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdProgTime", Now.AddDays(-2), ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdLst", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdLstTime", Now.AddDays(-2), ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastDbVersion", 6, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastShoutUpdate", Now.AddDays(-2), ClsMySettings.SettingType.AUTOMATIC, True)
        End With

        'UserSettings
        With UserSettings
            .Add("Volume", 50, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Infobar", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("IbFilter", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("IbShadow", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Popup", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Proxy", "", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("RecordDir", "", ClsMySettings.SettingType.AUTOMATIC, False)
            ' Colours are stored as ARGB integers.
            .Add("IbShCol", -16777216, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("IbTxtCol", -32704, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("SongTicker", 2, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Icon", 0, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastFavo", -1, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("PlayLast", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("PreBuff", 5, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Startlogin", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("DeviceName", "", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationsWnd", "0,0", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationsFntSize", 8, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationsIcoSize", 16, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastPlayedList", 50, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastDbVersion", 2, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("PreBuffOverride", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("RecordCut", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("RecordCueSheet", 0, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("DarkMode", 0, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("NotOnTop", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationState", False, ClsMySettings.SettingType.AUTOMATIC, True)
        End With

        ' 6 and 2 are the highest schema versions the migrations below know. A higher stored
        ' version means a newer program wrote the file, so startup stops.
        If ProgSettings.GetValue("LastDbVersion") > 6 Then
            MessageBox.Show($"The version of the program database is higher then supported, please use a newer version of Tray Streamer.{Environment.NewLine}Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        If UserSettings.GetValue("LastDbVersion") > 2 Then
            MessageBox.Show($"The version of the user database is higher then supported, please use a newer version of Tray Streamer.{Environment.NewLine}Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        'Now check the databases if they're up to date
        If Not UpdateProgTables() Then Return False
        If Not UpdateUserTables() Then Return False

        'On NEW installs, this is NOT done, so we have to create it
        Try
            ' Current program schema: groups, stations and the group-to-station membership table,
            ' with unique indexes on the group and station ids.
            dbdata.Execute("		CREATE TABLE IF NOT EXISTS tblGroups(GroupId INTEGER PRIMARY KEY, GroupName VARCHAR(128), GroupLastUpdate INTEGER, GroupDesc VARCHAR(255));
            CREATE TABLE IF NOT EXISTS tblStations(StationId INTEGER PRIMARY KEY, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, StationState INTEGER, StationLastUpdate INTEGER, PlayTime INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblGroupStation(GroupId INTEGER, StationId INTEGER);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_groups_id ON tblGroups (GroupId);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_stations_id ON tblStations (StationId);
		    ")
        Catch ex As Exception
            MessageBox.Show($"There has been a problem with creating the program tables: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        'On NEW installs, this is NOT done, so we have to create it with the updated changes
        Try
            ' Current user schema: history, favorite links with RadiobId and AutoRestart, own
            ' favorite streams, ShoutCast and RadioBrowser entries, all with their latest columns.
            dbuser.Execute("CREATE TABLE IF NOT EXISTS tblLastPlayed(StationId INTEGER PRIMARY KEY , InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER);
            CREATE TABLE IF NOT EXISTS tblFavoritesLink(Id INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, FavId INTEGER, StationId INTEGER, ShoutId INTEGER, RadiobId INTEGER, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP,AutoRestart	INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128));
            CREATE TABLE IF NOT EXISTS tblShoutCast(ShoutId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128));
            CREATE TABLE IF NOT EXISTS tblRadioBrowser(Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),location VARCHAR(128),StationState	INTEGER DEFAULT 0);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_lastplay_id ON tblLastPlayed (StationId);")
        Catch ex As Exception
            MessageBox.Show($"There has been a problem with creating the user tables: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return Returncheck
    End Function

    ''' <summary>
    ''' Chained If blocks, each raising DBversion after its step, so one call can take a database
    ''' from version 1 to 6. A step that fails returns False and stops startup, except where noted
    ''' in the V4 step.
    ''' </summary>
    Private Function UpdateProgTables() As Boolean
        Dim DBversion As Object = ProgSettings.GetValue("LastDbVersion")
        If DBversion = 1 Then
            'Changes from V1 to V2;
            'tblProg tblFavorites Add Column PlayTime
            'tblProg tblStations Add Column PlayTime
            '---------------------------------------------------------------------------------------------------
            Try
                ' From version 1, adds PlayTime to the old favorites table and to tblStations.
                dbdata.Execute("ALTER TABLE tblFavorites ADD COLUMN PlayTime INTEGER DEFAULT 0; ALTER TABLE tblStations ADD COLUMN PlayTime INTEGER DEFAULT 0;")
                ProgSettings.SetValue("LastDbVersion", 2)
                DBversion = 2
                ProgSettings.Save()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V2", "")
                MessageBox.Show($"There has been a problem with updating the Prog tables to V2: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If
        If DBversion = 2 Then
            'Changes from V2 to V3
            'tblProg tblFavorites Add columns ShoutId
            '---------------------------------------------------------------------------------------------------
            Try
                ' From version 2, adds ShoutId to the old favorites table.
                dbdata.Execute("ALTER TABLE tblFavorites ADD COLUMN ShoutId INTEGER DEFAULT 0;")
                ProgSettings.SetValue("LastDbVersion", 3)
                DBversion = 3
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V3", "")
                MessageBox.Show($"There has been a problem with updating the Prog tables to V3: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If
        If DBversion = 3 Then
            'Changes from V3 to V4
            'tblProg tblFavorites disabled
            'tblProg tblFavoritesLink added
            'tblProg TblFavoritesStations added
            '---------------------------------------------------------------------------------------------------
            Try
                ' From version 3, favorites split into a link table and a table of own streams,
                ' both created in the program database here. The V6 step later moves them to the
                ' user database.
                dbdata.Execute("CREATE TABLE IF NOT EXISTS tblFavoritesLink (	Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	FavId	INTEGER,	StationId	INTEGER,	ShoutId	INTEGER, InsertTime INTEGER  DEFAULT CURRENT_TIMESTAMP);
                CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);")
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the tables to V4 step 1", "")
                MessageBox.Show($"There has been a problem with updating the tables to V4 Step 1: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            Dim dr As DataRow = Nothing
            Try
                With dbdata.GetData("SELECT * FROM tblFavorites")
                    Dim bMis As Boolean = False
                    Dim favid As String = ""
                    ' With an empty old favorites table, the version is raised and the table
                    ' dropped at once.
                    If .Rows.Count = 0 Then
                        ProgSettings.SetValue("LastDbVersion", 4)
                        DBversion = 4
                        ProgSettings.Save()
                        dbdata.Execute("DROP TABLE IF EXISTS tblFavorites;")
                        Exit Try
                    End If
                    For i As Integer = 0 To .Rows.Count - 1
                        dr = .Rows(i)
                        ' NULL InsertTime is replaced by the current Unix time, and NULL PlayTime
                        ' and LastPlayTime by 0, so the values placed into the SQL text below are
                        ' numbers.
                        If IsNumeric(dr("InsertTime")) = False Then dr("InsertTime") = ToUnix(DateTime.UtcNow)
                        If IsNumeric(dr("PlayTime")) = False Then dr("PlayTime") = 0
                        If IsNumeric(dr("LastPlayTime")) = False Then dr("LastPlayTime") = 0
                        ' A favorite for a list station becomes a link row with that StationId.
                        ' Any other favorite is copied into tblFavoritesStations and linked
                        ' through the new FavId that Insert returns.
                        If IsNumeric(dr("StationId")) AndAlso dr("StationId") > 0 Then
                            dbdata.Execute("INSERT INTO tblFavoritesLink (StationId,InsertTime) VALUES (" & CInt(dr("StationId")) & "," & dr("InsertTime") & ")")
                        Else
                            'Alleen dan toevoegen;
                            Try
                                Dim HulpInt As Integer = dbdata.Insert("tblFavoritesStations", "LastPlayTime,StationName,location,wUrl,sUrl,StationType,StationDes,PlayTime", New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {dr("LastPlayTime"), dr("StationName"), dr("location"), dr("wUrl"), dr("sUrl"), dr("StationType"), dr("StationDes"), dr("PlayTime")}}}, Nothing)
                                If HulpInt > 0 Then dbdata.Execute("INSERT INTO tblFavoritesLink (FavId) VALUES (" & HulpInt & ")")
                                ' Collects the ids of rows moved successfully, so that a partial
                                ' failure can delete just those rows from the old table.
                                favid &= If((favid.Length > 0), ", ", "") & dr("favId")
                            Catch ex As Exception
                                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V4 step 2::Loop", dr.ToString)
                                bMis = True
                            End Try
                        End If
                    Next
                    Try
                        ' Only a clean run raises the version and drops the old table. After a
                        ' partial failure, DBversion stays 3, the later steps are skipped, the
                        ' function still returns True, and the V4 step runs again on the next
                        ' start.
                        If Not bMis Then
                            ProgSettings.SetValue("LastDbVersion", 4)
                            DBversion = 4
                            ProgSettings.Save()
                            dbdata.Execute("DROP TABLE IF EXISTS tblFavorites;")
                        Else
                            dbdata.Execute("DELETE FROM tblFavorites WHERE favId IN (" & favid & ");")
                            MessageBox.Show($"There has been a problem with updating the tables to V4 Step 2: {Environment.NewLine}Only the stations that are succesfully are set over to the new structure{Environment.NewLine}Please contact me thru the right channels ;) Thanks in advantage", $"{My.Application.Info.Title}: Program startup :: DB update", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Catch ex As Exception
                        Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V4 step 2::Delete", favid)
                    End Try
                End With
            Catch ex As SQLiteException When ex.Message.Contains("no such table")
                'Als tblFavorites niet bestaat;
                ProgSettings.SetValue("LastDbVersion", 4)
                ProgSettings.Save()
                DBversion = 4
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V4 step 2", If(dr IsNot Nothing, dr.ToString, "dr datarow is nothing"))
                MessageBox.Show($"There has been a problem with updating the Prog tables to V4 Step 2: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup :: DB Update", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If
        If DBversion = 4 Then
            'Changes from V4 to V5
            'tblProg tblStations set playtime to 0 when null
            'tblProg tblFavoritesStations set playtime to 0 when null
            'tblProg TblShoutCast set playtime to 0 when null
            '---------------------------------------------------------------------------------------------------
            Try
                ' From version 4, NULL play times become 0 in all three tables.
                dbdata.Execute("UPDATE tblStations SET PlayTime=0 WHERE PlayTime IS NULL")
                dbdata.Execute("UPDATE tblFavoritesStations SET PlayTime=0 WHERE PlayTime IS NULL")
                dbdata.Execute("UPDATE tblShoutCast SET PlayTime=0 WHERE PlayTime IS NULL")
                ProgSettings.SetValue("LastDbVersion", 5)
                ProgSettings.Save()
                DBversion = 5
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V5", "")
                MessageBox.Show($"There has been a problem with updating Prog the tables to V5: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If
        If DBversion = 5 Then
            'Changes from V5 to V6
            'tblProg move tblSettings holding the uservariables to user tblSettings
            'tblUser new tblSettings
            'Copy tblLastPlayed from Prog to User
            'Copy tblFavoritesLink from Prog to User
            'Copy tblFavoritesStations from Prog to User
            'Copy tblShoutCast from Prog to User
            'Delete the above 4 from ProgDb
            '---------------------------------------------------------------------------------------------------
            Try
                ' From version 5, a copy of the program database is saved beside it first. A
                ' failed copy only warns, and the migration continues.
                Dim DbBackupJustTo As String = IO.Path.Combine(Application.StartupPath, "ts_data.db_v5")
                Try
                    IO.File.Copy(IO.Path.Combine(Application.StartupPath, "ts_data.db"), DbBackupJustTo)
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Problem with making a copy of the db (v5-v6)", "")
                    MessageBox.Show("Couldn't make a copy of the database", "DB conversion v6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
                Try
                    Dim dtSettings As New DataTable
                    dtSettings.Columns.Add("SettingName")
                    dtSettings.Columns.Add("SettingValue")
                    ' Reads all stored settings. GetSettingValue throws when a listed name is
                    ' missing, which aborts the whole settings move into the log-only Catch below.
                    dtSettings = dbdata.GetData("SELECT SettingName, SettingValue FROM tblSettings")
                    With UserSettings
                        .SetValue("Volume", GetSettingValue(dtSettings, "Volume"))
                        .SetValue("Infobar", GetSettingValue(dtSettings, "Infobar"))
                        .SetValue("IbFilter", GetSettingValue(dtSettings, "IbFilter"))
                        .SetValue("IbShadow", GetSettingValue(dtSettings, "IbShadow"))
                        .SetValue("Popup", GetSettingValue(dtSettings, "Popup"))
                        .SetValue("Proxy", GetSettingValue(dtSettings, "Proxy"))
                        .SetValue("RecordDir", GetSettingValue(dtSettings, "RecordDir"))
                        .SetValue("IbShCol", GetSettingValue(dtSettings, "IbShCol"))
                        .SetValue("IbTxtCol", GetSettingValue(dtSettings, "IbTxtCol"))
                        .SetValue("SongTicker", GetSettingValue(dtSettings, "SongTicker"))
                        .SetValue("Icon", GetSettingValue(dtSettings, "Icon"))
                        .SetValue("LastFavo", GetSettingValue(dtSettings, "LastFavo"))
                        .SetValue("PlayLast", GetSettingValue(dtSettings, "PlayLast"))
                        .SetValue("PreBuff", GetSettingValue(dtSettings, "PreBuff"))
                        .SetValue("StartLogin", GetSettingValue(dtSettings, "StartLogin"))
                        .SetValue("DeviceName", GetSettingValue(dtSettings, "DeviceName"))
                        .SetValue("StationsWnd", GetSettingValue(dtSettings, "StationsWnd"))
                        .SetValue("StationsFntSize", GetSettingValue(dtSettings, "StationsFntSize"))
                        .SetValue("StationsIcoSize", GetSettingValue(dtSettings, "StationsIcoSize"))
                        .SetValue("LastPlayedList", GetSettingValue(dtSettings, "LastPlayedList"))
                        .SetValue("LastShoutUpdate", GetSettingValue(dtSettings, "LastShoutUpdate"))
                        .SetValue("PreBuffOverride", GetSettingValue(dtSettings, "PreBuffOverride"))
                        .SetValue("RecordCut", GetSettingValue(dtSettings, "RecordCut"))
                        .SetValue("RecordCueSheet", GetSettingValue(dtSettings, "RecordCueSheet"))
                        .SetValue("StationState", GetSettingValue(dtSettings, "StationState"))
                        ' Saves and reloads the user settings before deleting the names from the
                        ' program table, so the values exist in the user database first.
                        .Save()
                        .Reload()
                    End With
                    dtSettings.Dispose()
                    With dbdata
                        .Delete("tblSettings", "SettingName='Volume'")
                        .Delete("tblSettings", "SettingName='Infobar'")
                        .Delete("tblSettings", "SettingName='IbFilter'")
                        .Delete("tblSettings", "SettingName='IbShadow'")
                        .Delete("tblSettings", "SettingName='Popup'")
                        .Delete("tblSettings", "SettingName='Proxy'")
                        .Delete("tblSettings", "SettingName='RecordDir'")
                        .Delete("tblSettings", "SettingName='IbShCol'")
                        .Delete("tblSettings", "SettingName='IbTxtCol'")
                        .Delete("tblSettings", "SettingName='SongTicker'")
                        .Delete("tblSettings", "SettingName='Icon'")
                        .Delete("tblSettings", "SettingName='LastFavo'")
                        .Delete("tblSettings", "SettingName='PlayLast'")
                        .Delete("tblSettings", "SettingName='PreBuff'")
                        .Delete("tblSettings", "SettingName='StartLogin'")
                        .Delete("tblSettings", "SettingName='DeviceName'")
                        .Delete("tblSettings", "SettingName='CntCtr'")
                        .Delete("tblSettings", "SettingName='StationsWnd'")
                        .Delete("tblSettings", "SettingName='StationsFntSize'")
                        .Delete("tblSettings", "SettingName='StationsIcoSize'")
                        .Delete("tblSettings", "SettingName='LastPlayedList'")
                        .Delete("tblSettings", "SettingName='PreBuffOverride'")
                        .Delete("tblSettings", "SettingName='RecordCut'")
                        .Delete("tblSettings", "SettingName='RecordCueSheet'")
                        .Delete("tblSettings", "SettingName='StationState'")
                    End With
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move mysettings to usersettings", "")
                End Try
                Try
                    ' Tables are created in their older user-schema shape so that the copies below
                    ' line up. A user database created in this run is marked version 1, so
                    ' UpdateUserTables then adds the newer columns and tables.
                    dbuser.Execute("CREATE TABLE IF NOT EXISTS tblLastPlayed(StationId INTEGER PRIMARY KEY , InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER);
            CREATE TABLE IF NOT EXISTS tblFavoritesLink(Id INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, FavId INTEGER, StationId INTEGER, ShoutId INTEGER, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP);
            CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblShoutCast(ShoutId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_lastplay_id ON tblLastPlayed (StationId);")
                    If DbUserNew Then UserSettings.SetValue("LastDbVersion", 1)
                Catch ex As Exception
                    MessageBox.Show($"There has been a problem with creating the user tables: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
                Try
                    ' Each table is copied with InsertOrIgnore and the returned result is logged.
                    ' The program copy is dropped only if the copy did not throw, so a failed move
                    ' leaves the old table in place.
                    Logging.WriteLine($"LastPlayed:{dbuser.InsertOrIgnore("tblLastPlayed", dbdata.GetData("SELECT * FROM tblLastPlayed"), Nothing)}")
                    dbdata.Execute("DROP TABLE IF EXISTS tblLastPlayed ;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblLastPlayed 2 dbuser", "")
                End Try
                Try
                    Logging.WriteLine($"Favorites link:{dbuser.InsertOrIgnore("tblFavoritesLink", dbdata.GetData("SELECT * FROM tblFavoritesLink"), Nothing)}")
                    dbdata.Execute("DROP TABLE IF EXISTS tblFavoritesLink;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblFavoritesLink 2 dbuser", "")
                End Try
                Try
                    Logging.WriteLine($"Favorites Stations:{dbuser.InsertOrIgnore("tblFavoritesStations", dbdata.GetData("SELECT * FROM tblFavoritesStations"), Nothing)}")
                    dbdata.Execute("DROP TABLE IF EXISTS tblFavoritesStations;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblFavoritesStations 2 dbuser", "")
                End Try
                Try
                    Logging.WriteLine($"ShoutCast:{dbuser.InsertOrIgnore("tblShoutCast", dbdata.GetData("SELECT * FROM tblShoutCast"), Nothing)}")
                    dbdata.Execute("DROP TABLE IF EXISTS tblShoutCast;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblShoutCast 2 dbuser", "")
                End Try
                ' Version 6 is set even when one of the moves above failed, because those failures
                ' are only logged.
                ProgSettings.SetValue("LastDbVersion", 6)
                ProgSettings.Save()
                DBversion = 6
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V6", "")
                MessageBox.Show($"There has been a problem with updating Prog the tables to V6: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns SettingValue of the first row with that name. The name is placed in the filter in
    ''' single quotes, and a missing name throws IndexOutOfRangeException.
    ''' </summary>
    Private Function GetSettingValue(DTX As DataTable, SettingName As String) As String
        Return DTX.Select("SettingName='" & SettingName & "'")(0)("SettingValue")
    End Function

    ''' <summary>
    ''' Single step from user version 1 to 2: creates tblRadioBrowser and adds the RadiobId,
    ''' AutoRestart and stationuuid columns. Any other version is left alone and returns True.
    ''' </summary>
    Private Function UpdateUserTables() As Boolean
        If UserSettings.GetValue("LastDbVersion") = 1 Then
            'Changes from V1 to V2
            'tblUser New Table -> tblRadioBrowser
            'tblUser tblFavoritesLink Add Column RadiobId
            'tlbUser tblFavoritesLink Add Column AutoRestart
            'tblUser+ tblShoutCast Add Column stationuuid
            'tblUser+ tblFavoritesStations Add Column stationuuid
            Try
                dbuser.Execute("CREATE TABLE IF NOT EXISTS tblRadioBrowser(Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),location VARCHAR(128), StationState	INTEGER DEFAULT 0);
		        ALTER TABLE tblFavoritesLink ADD COLUMN RadiobId INTEGER DEFAULT 0;
                ALTER TABLE tblFavoritesLink ADD COLUMN AutoRestart	INTEGER DEFAULT 0;
		        ALTER TABLE tblShoutCast ADD COLUMN stationuuid VARCHAR(128);
                ALTER TABLE tblFavoritesStations ADD COLUMN stationuuid VARCHAR(128);")
                UserSettings.SetValue("LastDbVersion", 2)
                UserSettings.Save()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the User tables to V2", "")

                MessageBox.Show($"There has been a problem with updating the user tables to V2: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", $"{My.Application.Info.Title}: Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If

        Return True
    End Function

#End Region

#Region "Convert Timestamp"
    'Timestamps
    Public ReadOnly Property Epoch As DateTime
        Get
            ' Unix epoch in UTC, the base for both conversions below.
            Return New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        End Get
    End Property

    ''' <summary>
    ''' Seconds are added to the UTC epoch. Example: 90 gives 00:01:30 UTC on the epoch day. With
    ''' local set, the result is converted to the machine's time zone.
    ''' </summary>
    Public Function FromUnix(seconds As Integer, Optional local As Boolean = False) As DateTime
        Dim result As DateTime = Epoch.AddSeconds(seconds)
        If (local) Then result = result.ToLocalTime()
        Return result
    End Function

    ''' <summary>
    ''' Local times are converted to UTC first. Unspecified kinds are treated as UTC as they stand.
    ''' CInt rounds fractional seconds and throws OverflowException beyond Int32.MaxValue seconds.
    ''' </summary>
    Public Function ToUnix(dt As DateTime) As Integer
        If (dt.Kind = DateTimeKind.Local) Then dt = dt.ToUniversalTime()
        Return CInt((dt - Epoch).TotalSeconds)
    End Function
#End Region

#Region "Rapport"

    ''' <summary>
    ''' Sends a problem report for a list station to the web service after the user confirms.
    ''' Negative ids (own or external entries) and zero are refused with a message.
    ''' </summary>
    Public Sub RapportStation(StationId As Integer)
        If StationId < 0 Then
            MessageBox.Show("You can't rapport this station, because you added it yourself or it's from TuneIn/ShoutCast/RadioBrowser", "Rapport station", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If StationId = 0 Then
            MessageBox.Show("Station ID is zero", "Rapport station", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Dim StationName As String = GetStationData(StationId)
            If MessageBox.Show($"You want to report {StationName} as problematic?", "Report station", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub

            ' Request type SC carries the station id and the stream URL. The URL is
            ' percent-escaped first, so the later space replacement does not touch it.
            Dim tmp As String = $"p={Program_id}&ty=SC&v2=v&v={VersionX(True)}&id={StationId}&surl={Uri.EscapeDataString(GetStationData(StationId, StationDataWhat.StreamUrl))}"
            tmp = Http_Request("https://www.radiolist.example/ts.php", tmp.Replace(" ", "%20"), False, "")
            ' Success is judged by the substring "succesfull" anywhere in the reply. Any other
            ' reply is shown to the user in full.
            If tmp.ToLower.IndexOf("succesfull") > -1 Then
                MessageBox.Show($"Thank you.{Environment.NewLine}Succesfull added '{StationName}' to the que", "Report problematic station", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show($"There has been a problem with adding your report about the station '{StationName}' to the que:{Environment.NewLine}{Environment.NewLine}{tmp}", "Report problematic station", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            tmp = Nothing
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "", "")
            Logging.WriteLine("RapportStation " & ex.Message)
        End Try
    End Sub

#End Region

#Region "UpdateStations"

    ''' <summary>
    ''' Refreshes stations that belong to no group by sending their ids to the service and applying
    ''' the reply the same way as StationListbyGroup, without touching group membership. Returns
    ''' True when there is nothing to refresh.
    ''' </summary>
    Public Function UpdateStations(Optional ByRef pbOut As ProgressBar = Nothing) As Boolean
        Dim dss As DataTable = dbdata.GetData("SELECT StationId FROM tblStations WHERE StationId NOT IN(Select StationId FROM tblGroupStation)")
        If dss.Rows.Count = 0 Then Return True
        Dim StationIds As String = ""
        For i As Integer = 0 To dss.Rows.Count - 1
            'If we run this we split over multiple lines, so first add a ", "
            StationIds &= If(StationIds.Length > 0, ", ", "") & dss.Rows(i)("StationId")
        Next

        Dim dPOST As String = $"p={Program_id}&ty=SLI&v={VersionX(True)}&v2=v2&ids={StationIds}"
        Dim JsonIn As String = ""
        dPOST = Http_Request("https://www.radiolist.example/ts.php", dPOST.Replace(" ", "%20"), False, "")
        ' IndexOf must exceed 0, so "timed out" at the very start of the reply is not caught here.
        If dPOST.ToLower.IndexOf("timed out") > 0 Then
            Logging.WriteLine($"Time out: {dPOST}")
            Return False
        End If

        ' Plain-text replies containing "err" fail early. JSON replies go to the parser and are
        ' judged by their response field.
        If Not dPOST.TrimStart.StartsWith("{") AndAlso dPOST.ToLower.IndexOf("err") >= 0 Then
            Return False
        End If
        Try
            Dim Jdoc As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(dPOST)
            If Jdoc("response").ToString.ToLower = "error" Then
                Logging.WriteLine("Updatestations()::Response Error: " & Jdoc("message").ToString)
                MessageBox.Show(Jdoc("message").ToString(), "UpdateStations: " & Jdoc("title").ToString(), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            If Jdoc("response").ToString.ToLower = "succesfull" Then
                If Jdoc.Item("stations").Count <= 0 Then
                    Return False
                End If
            End If

            Try
                Dim wijzigen As New Dictionary(Of String, Object)
                Dim toevoegen As New Dictionary(Of Integer, List(Of String))
                If pbOut IsNot Nothing Then
                    pbOut.Maximum = Jdoc.Item("stations").Count
                    pbOut.Minimum = 0
                    pbOut.Value = 0
                    pbOut.Refresh()
                End If
                Dim TestStr As String
                For i As Integer = 0 To Jdoc.Item("stations").Count - 1
                    TestStr = dbdata.GetValue("SELECT StationId FROM tblStations WHERE StationId=" & CInt(Jdoc.Item("stations").Item(i).Item("id").ToString), Nothing).ToString
                    JsonIn = Jdoc.Item("stations").Item(i).ToString
                    If IsNumeric(TestStr) AndAlso (TestStr = Jdoc.Item("stations").Item(i).Item("id")) Then
                        TestStr = dbdata.GetValue("SELECT StationLastUpdate FROM tblStations WHERE StationId=" & CInt(TestStr), Nothing).ToString
                        ' A missing stored stamp counts as 0, so any positive server stamp updates
                        ' the row.
                        If String.IsNullOrEmpty(TestStr) Then TestStr = 0
                        If CInt(Jdoc.Item("stations").Item(i).Item("lastupdate")) > TestStr Then
                            wijzigen.Add("StationName", Jdoc.Item("stations").Item(i).Item("name").ToString)
                            wijzigen.Add("location", Jdoc.Item("stations").Item(i).Item("location").ToString)
                            wijzigen.Add("wUrl", Jdoc.Item("stations").Item(i).Item("www").ToString)
                            wijzigen.Add("sUrl", Jdoc.Item("stations").Item(i).Item("stream").ToString)
                            wijzigen.Add("StationType", CInt(Jdoc.Item("stations").Item(i).Item("type")))
                            wijzigen.Add("StationDes", Jdoc.Item("stations").Item(i).Item("description").ToString)
                            wijzigen.Add("StationState", CInt(Jdoc.Item("stations").Item(i).Item("state")))
                            wijzigen.Add("StationLastUpdate", CInt(Jdoc.Item("stations").Item(i).Item("lastupdate")))
                            dbdata.Update("tblStations", wijzigen, "StationId= " & CInt(Jdoc.Item("stations").Item(i).Item("id").ToString), Nothing)
                            wijzigen.Clear()
                        End If
                    Else
                        toevoegen.Add(i, New List(Of String) From {
                          Jdoc.Item("stations").Item(i).Item("id").ToString,
                          Jdoc.Item("stations").Item(i).Item("name").ToString,
                          Jdoc.Item("stations").Item(i).Item("location").ToString,
                          Jdoc.Item("stations").Item(i).Item("www").ToString,
                          Jdoc.Item("stations").Item(i).Item("stream").ToString,
                          Jdoc.Item("stations").Item(i).Item("type"),
                          Jdoc.Item("stations").Item(i).Item("description").ToString,
                          Jdoc.Item("stations").Item(i).Item("state"),
                          Jdoc.Item("stations").Item(i).Item("lastupdate")
                        })
                    End If

                    ' New stations are inserted in batches of 110 rows or on the last element,
                    ' with the same column order as in StationListbyGroup.
                    If (toevoegen.Count > 0) And ((toevoegen.Count >= 110) Or (i = Jdoc.Item("stations").Count - 1)) Then
                        dbdata.Insert("tblStations", "'StationId','StationName','location', 'wUrl', 'sUrl', 'StationType', 'StationDes', 'StationState', 'StationLastUpdate'", toevoegen, Nothing)
                        toevoegen.Clear()
                    End If
                    If pbOut IsNot Nothing Then
                        pbOut.Value = i
                        pbOut.Refresh()
                    End If
                Next
            Catch ex As Exception
                Logging.DumpStringTofile(ex, dPOST, JsonIn)
                MessageBox.Show($"Error when updating database with stations: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", "UpdateStations", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
        Catch ex As Newtonsoft.Json.JsonReaderException
            MessageBox.Show($"JSON data isn't JSON data: {dPOST}", "StationListbyGroup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            Logging.DumpStringTofile(ex, dPOST, "")
            MessageBox.Show($"Something is fishy with the returned data: {Environment.NewLine}{If(ex.Message <> "", ex.Message, ex.ToString)}", "UpdateStations", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "Nodes"
    ''' <summary>
    ''' Picks one image index for all three node image properties, so the icon stays the same when
    ''' the node is selected. Indexes 1 to 5 follow the stream type, 0 means playlist or unknown,
    ''' and 6 marks an inactive station.
    ''' </summary>
    Public Sub SetNodeIcon(Node As TreeNode, StationType As StationStreamType, StationState As Integer)
        Try
            ' The non-short-circuit And requires both: state not 1 and type not mp3. Example:
            ' state 0 with aac gives icon 6, but state 0 with mp3 still gets the mp3 icon 1.
            If StationState <> 1 And CInt(StationType) <> 0 Then
                Node.ImageIndex = 6
                Node.SelectedImageIndex = 6
                Node.StateImageIndex = 6
                Exit Sub
            End If
            Select Case StationType
                Case StationStreamType.mp3
                    Node.ImageIndex = 1
                    Node.SelectedImageIndex = 1
                    Node.StateImageIndex = 1
                Case StationStreamType.aac
                    Node.ImageIndex = 2
                    Node.SelectedImageIndex = 2
                    Node.StateImageIndex = 2
                Case StationStreamType.ogg
                    Node.ImageIndex = 3
                    Node.SelectedImageIndex = 3
                    Node.StateImageIndex = 3
                Case StationStreamType.flac
                    Node.ImageIndex = 4
                    Node.SelectedImageIndex = 4
                    Node.StateImageIndex = 4
                Case StationStreamType.opus
                    Node.ImageIndex = 5
                    Node.SelectedImageIndex = 5
                    Node.StateImageIndex = 5
                Case Else
                    Node.ImageIndex = 0
                    Node.SelectedImageIndex = 0
                    Node.StateImageIndex = 0
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, NameOf(SetNodeIcon), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Logging.WriteLine($"SetNodeIcon(): {ex.ToString()}")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds ImgList at the new size by copying every image from the source list in order, so
    ''' the indexes used by SetNodeIcon keep pointing at the same pictures. The list is then
    ''' attached to the tree.
    ''' </summary>
    Public Sub LoadImagesWithSize(sz As Size, ByRef Imagelist128 As ImageList, ByRef ImgList As ImageList, ByRef tv As TreeView)
        ImgList.ImageSize = sz
        ImgList.Images.Clear()
        For i As Integer = 0 To Imagelist128.Images.Count - 1
            ImgList.Images.Add(Imagelist128.Images(i))
        Next
        tv.ImageList = ImgList
    End Sub

#End Region

#Region "Handig"

    ''' <summary>
    ''' Concatenates two arrays, Source1 first. Example: {"a"} and {"b","c"} give {"a","b","c"}. A
    ''' single Nothing array returns the other one, and two Nothing arrays return Nothing.
    ''' </summary>
    Public Function StringMerge(Source1 As String(), Source2 As String()) As String()
        If Source1 Is Nothing Or Source2 Is Nothing Then
            'We have a nulled array, kick it out and take the other
            If Source1 Is Nothing AndAlso Source2 IsNot Nothing Then Return Source2
            If Source1 IsNot Nothing AndAlso Source2 Is Nothing Then Return Source1
            Return Nothing
        Else
            Try
                Dim Sources(Source1.Length() + Source2.Length() - 1) As String
                Source1.CopyTo(Sources, 0)
                Source2.CopyTo(Sources, Source1.Length)
                Return Sources
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds four quarter arcs clockwise from the top-left corner, and CloseFigure draws the
    ''' straight edges between them. Radius is passed as the arc's width and height, so the rounding
    ''' is Radius/2 measured from each corner. Example: Radius 20 gives corners of radius 10.
    ''' </summary>
    Public Function RoundedRectangle(rect As RectangleF, Radius As Single) As System.Drawing.Drawing2D.GraphicsPath
        Dim path As New System.Drawing.Drawing2D.GraphicsPath
        path.AddArc(rect.Left, rect.Top, Radius, Radius, 180, 90)
        path.AddArc(rect.Right - Radius, rect.Top, Radius, Radius, 270, 90)
        path.AddArc(rect.Right - Radius, rect.Bottom - Radius, Radius, Radius, 0, 90)
        path.AddArc(rect.Left, rect.Bottom - Radius, Radius, Radius, 90, 90)
        path.CloseFigure()
        Return path
    End Function

#End Region

    Public Function GetUserTheme() As DarkMode.Theme
        ' Before startup has loaded the settings, the system theme is used.
        If UserSettings Is Nothing Then Return DarkMode.Theme.SYSTEM
        Select Case UserSettings.GetValue("DarkMode")
            Case DarkMode.Theme.DARK
                Return DarkMode.Theme.DARK
            Case DarkMode.Theme.SYSTEM
                Return DarkMode.Theme.SYSTEM
            Case Else
                'Default = 0 = LIGHT
                Return DarkMode.Theme.LIGHT
        End Select
    End Function

    'All station data directly from database
    Public Class StationData
        Property Id As Integer
        Property Name As String
        Property Location As String
        Property Www As String
        Property Stream As String
        Property Type As StationStreamType
        Property Description As String
        Property State As Integer
        Property Lastupdate As Integer
        Property PlayTime As ULong
        Property FeedbackId As String
    End Class

    ''' <summary>
    ''' Selects which column GetStationData reads. FeedbackId maps to stationuuid, which only the
    ''' external source tables have.
    ''' </summary>
    Public Enum StationDataWhat
        Name = 0
        StreamUrl = 1
        Website = 2
        Location = 3
        Type = 4
        Description = 5
        State = 6
        LastUpdate = 7
        PlayTime = 8
        FeedbackId = 9
    End Enum

    'All station data for playing from database
    Public Structure StationDataSmall
        Property StationId As Integer
        Property Name As String
        Property StreamUrl As String
        Property Type As StationStreamType
        Property PlayTime As ULong
        Property FeedbackId As String
        Property InFavorites As Boolean
        Property Restart As Boolean
    End Structure

    'Station playing info
    Public Structure StreamInfoData
        ''' <summary>
        ''' GiveStreamTitle uses Station as its fallback text and as the prefix of the display
        ''' title.
        ''' </summary>
        Property Station As String
        Property Title As String
        ''' <summary>
        ''' Url van de stream, niet van de website
        ''' </summary>
        ''' <returns></returns>
        Property StreamUrl As String
        Property BitRate As Integer
        Property ICY_Metaint As Integer
        Property ICY_Server As String
        Property ICY_ContentType As String
        Property ICY_Genre As String
        Property ICY_Description As String
        Property ICY_Website As String
        ''' <summary>
        ''' All the bytes received from stream
        ''' </summary>
        ''' <returns></returns>
        Property ReceivedBytes As Long
        ''' <summary>
        ''' Only the bytes from the shoutcast data
        ''' </summary>
        ''' <returns></returns>
        Property MetaBytes As Long
    End Structure

End Module
