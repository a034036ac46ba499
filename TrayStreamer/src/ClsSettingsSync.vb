Imports System.Data.SQLite
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Backs up this machine's user settings and favourites as one snapshot file per machine
''' (ts_sync_MACHINE.json) in a folder that a cloud provider keeps in sync. Snapshots of other
''' machines in that folder are noticed by Poll and their favourites can be merged by Import.
''' </summary>
Public Class ClsSettingsSync

    Private Const FilePrefix As String = "ts_sync_"
    Private Const FileExtension As String = ".json"
    Private Const FormatName As String = "ts_sync"
    Private Const FormatVersion As Integer = 1
    ' ExportIfDue writes at most once in this many minutes.
    Private Const ExportIntervalMinutes As Integer = 10

    Public Event RemoteChangeDetected(Snapshot As SnapshotInfo)
    Public Event SyncError(Message As String, Ex As Exception)

    Public Enum MergeMode
        FavoritesOnly
    End Enum

    Public Class SnapshotInfo
        Public Property Machine As String = ""
        Public Property FilePath As String = ""
        Public Property Written As Date
        ''' <summary>False for a file that could not be read as a snapshot.</summary>
        Public Property IsReadable As Boolean

        Public Overrides Function ToString() As String
            Return Machine & " (" & Written.ToLocalTime.ToString("g") & ")"
        End Function
    End Class

    Public Class CloudFolder
        Public Property Provider As String = ""
        Public Property Path As String = ""
    End Class

    Public Class MergeResult
        Public Property Failed As Boolean
        Public Property Message As String = ""
        Public Property FavoritesAdded As Integer
        Public Property FavoritesSkipped As Integer
    End Class

    Private LastExportUtc As Date = Date.MinValue
    ' Per machine the snapshot time already reported, so each change is reported once.
    Private ReadOnly Reported As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)

    Public Property Folder As String = ""
    Public Property Enabled As Boolean

    Public ReadOnly Property IsReady As Boolean
        Get
            Return Enabled AndAlso Not String.IsNullOrWhiteSpace(Folder) AndAlso Directory.Exists(Folder)
        End Get
    End Property

    Private ReadOnly Property OwnFile As String
        Get
            Return Path.Combine(Folder, FilePrefix & Environment.MachineName & FileExtension)
        End Get
    End Property

#Region "Export"

    ''' <summary>
    ''' Writes this machine's snapshot. Without Force it only writes when the last export is
    ''' older than the interval. A snapshot whose settings and favourites equal the file is not
    ''' written again, so other machines see no change.
    ''' </summary>
    Public Sub Export(Force As Boolean)
        If Not IsReady Then Exit Sub
        If Not Force AndAlso Date.UtcNow.Subtract(LastExportUtc).TotalMinutes < ExportIntervalMinutes Then Exit Sub
        Try
            Dim Snapshot As JObject = BuildSnapshot()
            LastExportUtc = Date.UtcNow

            Dim Current As JObject = ReadSnapshot(OwnFile)
            If Current IsNot Nothing AndAlso
                JToken.DeepEquals(Current("Settings"), Snapshot("Settings")) AndAlso
                JToken.DeepEquals(Current("Favorites"), Snapshot("Favorites")) Then Exit Sub

            ' Written beside the target first, so the provider never syncs a half file.
            Dim TempFile As String = OwnFile & ".tmp"
            File.WriteAllText(TempFile, Snapshot.ToString(Formatting.Indented), Text.Encoding.UTF8)
            If File.Exists(OwnFile) Then File.Delete(OwnFile)
            File.Move(TempFile, OwnFile)
        Catch ex As Exception
            RaiseEvent SyncError("Export to " & Folder & " failed", ex)
        End Try
    End Sub

    Public Sub ExportIfDue()
        Export(False)
    End Sub

    Private Function BuildSnapshot() As JObject
        Dim Settings As New JObject
        If UserSettings IsNot Nothing Then
            For Each Name As String In UserSettings.SettingNames.OrderBy(Function(N) N, StringComparer.OrdinalIgnoreCase)
                Settings(Name) = UserSettings.GetString(Name, "")
            Next
        End If

        Dim Favorites As New JArray
        Using dt As DataTable = GetFavorites(dbuser)
            For Each Rw As DataRow In dt.Rows
                Dim Fav As JObject = FavoriteToJson(Rw)
                If Fav IsNot Nothing Then Favorites.Add(Fav)
            Next
        End Using

        Return New JObject From {
            {"Format", FormatName},
            {"Version", FormatVersion},
            {"Machine", Environment.MachineName},
            {"User", Environment.UserName},
            {"Written", Date.UtcNow.ToString("o")},
            {"Settings", Settings},
            {"Favorites", Favorites}}
    End Function

    ' The kind follows the order GetFavorites reads a link row in: catalogue station first, then
    ' RadioBrowser, ShoutCast and own stations.
    Private Function FavoriteToJson(Link As DataRow) As JObject
        Dim Kind As String
        Dim Source As DataRow
        If ColumnInt(Link, "StationId") > 0 Then
            Kind = "Station"
            Source = SelectRow(dbdata, "SELECT * FROM tblStations WHERE StationId=@Id LIMIT 1", ColumnInt(Link, "StationId"))
        ElseIf ColumnInt(Link, "RadiobId") > 0 Then
            Kind = "RadioBrowser"
            Source = SelectRow(dbuser, "SELECT * FROM tblRadioBrowser WHERE Id=@Id LIMIT 1", ColumnInt(Link, "RadiobId"))
        ElseIf ColumnInt(Link, "ShoutId") > 0 Then
            Kind = "ShoutCast"
            Source = SelectRow(dbuser, "SELECT * FROM tblShoutCast WHERE ShoutId=@Id LIMIT 1", ColumnInt(Link, "ShoutId"))
        ElseIf ColumnInt(Link, "FavId") > 0 Then
            Kind = "Favorite"
            Source = SelectRow(dbuser, "SELECT * FROM tblFavoritesStations WHERE FavId=@Id LIMIT 1", ColumnInt(Link, "FavId"))
        Else
            Return Nothing
        End If

        Dim Fav As New JObject From {
            {"Kind", Kind},
            {"StationId", ColumnInt(Link, "StationId")},
            {"StationName", SafeStr(Link("StationName"))},
            {"sUrl", SafeStr(Link("sUrl"))}}
        If Source IsNot Nothing Then
            For Each Column As String In {"wUrl", "location", "genre", "StationType", "StationDes", "stationuuid", "SourceType"}
                If Source.Table.Columns.Contains(Column) Then Fav(Column) = SafeStr(Source(Column))
            Next
        End If
        Return Fav
    End Function

    Private Shared Function SelectRow(Db As Sqlite_in, Sql As String, Id As Integer) As DataRow
        Using Scom As New SQLiteCommand(Sql)
            Scom.Parameters.AddWithValue("@Id", Id)
            Dim dt As DataTable = Db.GetData(Scom)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Using
    End Function

#End Region

#Region "Poll and list"

    ''' <summary>
    ''' Raises RemoteChangeDetected for the newest snapshot of another machine that was written
    ''' after this machine's own snapshot and was not reported yet. It runs on the caller's
    ''' thread (FrmMain's timer), so handlers may touch the UI.
    ''' </summary>
    Public Sub Poll()
        If Not IsReady Then Exit Sub
        Try
            Dim Own As Date = Date.MinValue
            Dim Newest As SnapshotInfo = Nothing
            For Each Snapshot In ListSnapshots()
                If String.Equals(Snapshot.Machine, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                    Own = Snapshot.Written
                ElseIf Not Snapshot.IsReadable Then
                    Continue For
                ElseIf Newest Is Nothing OrElse Snapshot.Written > Newest.Written Then
                    Newest = Snapshot
                End If
            Next
            If Newest Is Nothing OrElse Newest.Written <= Own Then Exit Sub

            Dim Seen As Date
            If Reported.TryGetValue(Newest.Machine, Seen) AndAlso Seen >= Newest.Written Then Exit Sub
            Reported(Newest.Machine) = Newest.Written
            RaiseEvent RemoteChangeDetected(Newest)
        Catch ex As Exception
            RaiseEvent SyncError("Poll of " & Folder & " failed", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every snapshot file in the folder, newest first. The time is the one written in the
    ''' snapshot, or the file time when the file cannot be read; Import reports such a file.
    ''' </summary>
    Public Function ListSnapshots() As IEnumerable(Of SnapshotInfo)
        Dim Result As New List(Of SnapshotInfo)
        If Not IsReady Then Return Result
        For Each FilePath As String In Directory.GetFiles(Folder, FilePrefix & "*" & FileExtension)
            Dim Name As String = Path.GetFileNameWithoutExtension(FilePath).Substring(FilePrefix.Length)
            Dim Written As Date = File.GetLastWriteTimeUtc(FilePath)
            Dim Snapshot As JObject = ReadSnapshot(FilePath)
            If Snapshot IsNot Nothing Then Written = Snapshot.Value(Of Date)("Written").ToUniversalTime()
            Result.Add(New SnapshotInfo With {.Machine = Name, .FilePath = FilePath, .Written = Written, .IsReadable = Snapshot IsNot Nothing})
        Next
        Return Result.OrderByDescending(Function(S) S.Written).ToList()
    End Function

    ' Nothing for a file that cannot be read or is not a snapshot.
    Private Shared Function ReadSnapshot(FilePath As String) As JObject
        Try
            If Not File.Exists(FilePath) Then Return Nothing
            Dim Snapshot As JObject = JObject.Parse(File.ReadAllText(FilePath))
            Return If(IsSnapshot(Snapshot), Snapshot, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function IsSnapshot(Snapshot As JObject) As Boolean
        Try
            Return Snapshot.Value(Of String)("Format") = FormatName AndAlso
                TypeOf Snapshot("Favorites") Is JArray AndAlso
                Snapshot.Value(Of Date)("Written") > Date.MinValue
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Import"

    ''' <summary>
    ''' Adds the favourites of a snapshot that this user lacks. A favourite is already there when
    ''' its catalogue StationId or its stream url is among the favourites.
    ''' </summary>
    Public Function Import(FilePath As String, Mode As MergeMode) As MergeResult
        Dim Result As New MergeResult
        Dim Snapshot As JObject
        Try
            Snapshot = JObject.Parse(File.ReadAllText(FilePath))
        Catch ex As Exception
            Return New MergeResult With {.Failed = True, .Message = "The backup could not be read: " & ex.Message}
        End Try
        If Not IsSnapshot(Snapshot) Then
            Return New MergeResult With {.Failed = True, .Message = "The file is not a settings backup: " & Path.GetFileName(FilePath)}
        End If

        Try
            Dim KnownIds As New HashSet(Of Integer)
            Dim KnownUrls As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using dt As DataTable = GetFavorites(dbuser)
                For Each Rw As DataRow In dt.Rows
                    If ColumnInt(Rw, "StationId") > 0 Then KnownIds.Add(ColumnInt(Rw, "StationId"))
                    If SafeStr(Rw("sUrl")).Length > 0 Then KnownUrls.Add(SafeStr(Rw("sUrl")))
                Next
            End Using

            For Each Fav As JObject In CType(Snapshot("Favorites"), JArray).OfType(Of JObject)()
                Dim StationId As Integer = Fav.Value(Of Integer)("StationId")
                Dim Url As String = If(Fav.Value(Of String)("sUrl"), "")
                If KnownIds.Contains(StationId) OrElse (Url.Length > 0 AndAlso KnownUrls.Contains(Url)) Then
                    Result.FavoritesSkipped += 1
                    Continue For
                End If
                If AddFavorite(Fav) Then
                    Result.FavoritesAdded += 1
                    If StationId > 0 Then KnownIds.Add(StationId)
                    If Url.Length > 0 Then KnownUrls.Add(Url)
                End If
            Next
        Catch ex As Exception
            Result.Failed = True
            Result.Message = "Retrieving the favourites failed: " & ex.Message
        End Try
        Return Result
    End Function

    ' A catalogue station that this machine's catalogue lacks is added as an own station.
    Private Function AddFavorite(Fav As JObject) As Boolean
        Dim Stamp As String = ToUnix(Date.UtcNow).ToString()
        Dim Kind As String = Fav.Value(Of String)("Kind")
        Dim StationId As Integer = Fav.Value(Of Integer)("StationId")
        If Kind = "Station" AndAlso StationId > 0 AndAlso SelectRow(dbdata, "SELECT StationId FROM tblStations WHERE StationId=@Id LIMIT 1", StationId) IsNot Nothing Then
            Return InsertRow("tblFavoritesLink", {"StationId", "InsertTime"}, {StationId.ToString(), Stamp}) > 0
        End If
        If String.IsNullOrEmpty(Fav.Value(Of String)("sUrl")) Then Return False

        Dim Table As String
        Dim LinkColumn As String
        Dim Columns As String()
        Select Case Kind
            Case "RadioBrowser"
                Table = "tblRadioBrowser"
                LinkColumn = "RadiobId"
                Columns = {"StationName", "sUrl", "wUrl", "location", "genre", "StationType", "StationDes", "stationuuid"}
            Case "ShoutCast"
                Table = "tblShoutCast"
                LinkColumn = "ShoutId"
                Columns = {"StationName", "sUrl", "wUrl", "genre", "StationType", "StationDes", "stationuuid", "SourceType"}
            Case Else
                Table = "tblFavoritesStations"
                LinkColumn = "FavId"
                Columns = {"StationName", "sUrl", "wUrl", "location", "StationType", "StationDes", "stationuuid"}
        End Select
        Dim Values As String() = Columns.Select(Function(C) If(Fav.Value(Of String)(C), "")).ToArray()
        Dim NewId As Integer = InsertRow(Table, Columns.Concat({"PlayTime"}).ToArray(), Values.Concat({"0"}).ToArray())
        If NewId <= 0 Then Return False
        Return InsertRow("tblFavoritesLink", {LinkColumn, "InsertTime"}, {NewId.ToString(), Stamp}) > 0
    End Function

    Private Shared Function InsertRow(Table As String, Columns As String(), Values As String()) As Integer
        Dim Fields As String = String.Join(",", Columns.Select(Function(C) "'" & C & "'"))
        Return dbuser.Insert(Table, Fields, New Dictionary(Of Integer, List(Of String)) From {{0, Values.ToList()}}, Nothing)
    End Function

#End Region

#Region "Provider folders"

    ''' <summary>
    ''' The sync folders of the common providers that exist in the user's home folder. Business
    ''' and team folders ("OneDrive - Name", "Dropbox (Name)") are listed under their own name.
    ''' </summary>
    Public Shared Function DetectFolders() As IEnumerable(Of CloudFolder)
        Dim Result As New List(Of CloudFolder)
        ' USERPROFILE on Windows, HOME elsewhere; the folder API is the last resort.
        Dim Home As String = Environment.GetEnvironmentVariable("USERPROFILE")
        If String.IsNullOrEmpty(Home) Then Home = Environment.GetEnvironmentVariable("HOME")
        If String.IsNullOrEmpty(Home) Then Home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        If String.IsNullOrEmpty(Home) OrElse Not Directory.Exists(Home) Then Return Result

        Dim Known As String(,) = {
            {"OneDrive", "OneDrive"},
            {"Dropbox", "Dropbox"},
            {"Google Drive", "Google Drive"},
            {"Google Drive", "GoogleDrive"},
            {"iCloud Drive", "iCloudDrive"},
            {"iCloud Drive", Path.Combine("Library", "Mobile Documents", "com~apple~CloudDocs")},
            {"Box", "Box"},
            {"MEGA", "MEGA"},
            {"Nextcloud", "Nextcloud"},
            {"ownCloud", "ownCloud"},
            {"pCloud", "pCloudDrive"},
            {"Sync.com", "Sync"}}
        For i As Integer = 0 To Known.GetUpperBound(0)
            AddFolder(Result, Known(i, 0), Path.Combine(Home, Known(i, 1)))
        Next
        For Each SubDir As String In Directory.GetDirectories(Home)
            Dim Name As String = Path.GetFileName(SubDir)
            If Name.StartsWith("OneDrive - ", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("Dropbox (", StringComparison.OrdinalIgnoreCase) Then AddFolder(Result, Name, SubDir)
        Next
        Return Result
    End Function

    Private Shared Sub AddFolder(Result As List(Of CloudFolder), Provider As String, FolderPath As String)
        If Not Directory.Exists(FolderPath) Then Exit Sub
        If Result.Any(Function(F) String.Equals(F.Path, FolderPath, StringComparison.OrdinalIgnoreCase)) Then Exit Sub
        Result.Add(New CloudFolder With {.Provider = Provider, .Path = FolderPath})
    End Sub

#End Region

End Class
