Imports System.Threading
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Xml

''' <summary>
''' Shared base class for all IRadioDirectory implementations
''' Handles caching, result management, and common parsing helpers
''' </summary>
Public MustInherit Class RadioDirectoryBase
    Implements IRadioDirectory

    ' Shared cache common to all directory implementations.
    ' Each concrete class uses its own key prefix so providers don't clash.
    Protected Shared ReadOnly ObjectCache As New JsonFileCache(IO.Path.Combine(Application.StartupPath, "FileCache"))

    ' Cache method version
    Protected Const CacheVersion As String = "v2"

    ' Current state
    Protected ReadOnly Response As New DirectoryResponse()
    Protected ReadOnly RadioStations As New List(Of RadioStation)
    Protected ReadOnly RadioGenres As New List(Of RadioGenre)
    ''' <summary>
    ''' Set only by TryLoadFromCache and SaveToCache; it keeps its default value until one of
    ''' them runs.
    ''' </summary>
    Protected LastCacheExpireTimeUTC As DateTimeOffset
    ' IRadioDirectory — subclasses must declare their own Source + DisplayName
    ' and override IsAvailable / Capabilities as needed

    Public MustOverride ReadOnly Property Source As RadioSource Implements IRadioDirectory.Source
    Public MustOverride ReadOnly Property DisplayName As String Implements IRadioDirectory.DisplayName
    Public MustOverride ReadOnly Property Capabilities As DirectoryCapabilities Implements IRadioDirectory.Capabilities


    ''' <summary>
    ''' Defaults to True; override to report a directory as unavailable.
    ''' </summary>
    Public Overridable ReadOnly Property IsAvailable As Boolean Implements IRadioDirectory.IsAvailable
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property GetLastResponse As DirectoryResponse Implements IRadioDirectory.GetLastResponse
        Get
            Return Response
        End Get
    End Property
    Public ReadOnly Property LastCacheExpire As DateTimeOffset Implements IRadioDirectory.LastCacheExpire
        Get
            Return LastCacheExpireTimeUTC
        End Get
    End Property
    ' ── Virtual method defaults ───────────────────────────────────────────────
    ' IRadioDirectory is an Interface; Default Implementations for Directories that 
    ' do not implement a Feature Call set Return NotSupported() and any User Interface
    ' elements should be tied to the Capabilities Flags

    Public Overridable Function GetStationsByKeyword(Keyword As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation) Implements IRadioDirectory.GetStationsByKeyword
        Return NotSupported(NameOf(GetStationsByKeyword))
    End Function

    Public Overridable Function GetStationsByGenre(Genre As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation) Implements IRadioDirectory.GetStationsByGenre
        Return NotSupported(NameOf(GetStationsByGenre))
    End Function

    Public Overridable Function GetStationsByNowPlaying(NowPlaying As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation) Implements IRadioDirectory.GetStationsByNowPlaying
        Return NotSupported(NameOf(GetStationsByNowPlaying))
    End Function

    Public Overridable Function GetTopStations(Optional Limit As Integer = 100, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation) Implements IRadioDirectory.GetTopStations
        Return NotSupported(NameOf(GetTopStations))
    End Function

    Public Overridable Function GetRandomStations(Optional Limit As Integer = 5, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation) Implements IRadioDirectory.GetRandomStations
        Return NotSupported(NameOf(GetRandomStations))
    End Function

    Public Overridable Function GetGenres() As List(Of RadioGenre) Implements IRadioDirectory.GetGenres
        ' Not all directories support genres — return empty list
        RadioGenres.Clear()
        Response.SetError(Me.DisplayName & " does not support GetGenres", "", -2)
        Return RadioGenres
    End Function

    ''' <summary>
    ''' Returns the shared RadioStations instance itself, so a caller holding an earlier result
    ''' sees it emptied. -2 is the code used for unsupported calls.
    ''' </summary>
    Protected Function NotSupported(FunctionName As String) As List(Of RadioStation)
        RadioStations.Clear()
        Response.SetError(Me.DisplayName & " does not support " & FunctionName, "", -2)
        Return RadioStations
    End Function

    ' ── Cache helpers ─────────────────────────────────────────────────────────
    Public Overridable Sub FlushCache() Implements IRadioDirectory.FlushCache
        Try
            ' The cache is shared, so this deletes every provider's cached files, not just
            ' this directory's.
            ObjectCache.Clear()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns a file-safe cache key by appending CacheVersion, Source, and all Parts,
    ''' then stripping any invalid file characters.
    ''' Collision across sources is not possible.
    ''' </summary>
    Protected Function CacheKey(ParamArray Parts As Object()) As String
        Dim sb As New Text.StringBuilder()
        ' Example: Parts ("rock/metal", 128, Nothing) give "v2_<Source>_rock_metal_128_" once
        ' '/' is replaced, and a Nothing part still adds an empty segment. Changing
        ' CacheVersion alters every key, so older files are never read again and stay until
        ' FlushCache.
        sb.Append(CacheVersion).Append("_").Append(Me.Source.ToString())
        For Each p In Parts
            sb.Append("_").Append(If(p Is Nothing, "", p.ToString()))
        Next
        Dim key = sb.ToString()
        For Each c In IO.Path.GetInvalidFileNameChars()
            key = key.Replace(c, "_"c)
        Next
        Return key
    End Function
    ''' <summary>If a non-expired cached list exists for Key, load it into
    ''' RadioStations, do not raise an event, Call Response.SetOk,
    ''' and Return True.</summary>
    Protected Function TryLoadFromCache(Key As String) As Boolean
        Try
            ' TryCast turns an entry stored under this key with a different type into a miss.
            ' An empty list also counts as a miss.
            Dim cached = TryCast(ObjectCache.GetValue(Key), List(Of RadioStation))
            If cached Is Nothing OrElse cached.Count = 0 Then Return False
            RadioStations.Clear()
            RadioStations.AddRange(cached)
            ' GetExpiration reads the file a second time and returns MinValue if it vanished
            ' between the two reads.
            LastCacheExpireTimeUTC = ObjectCache.GetExpiration(Key)
            Response.SetOk("From cache")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>Stores Key/RadioStations in ObjectCache with a 24-hour
    ''' expiry, do not raise the DirectoryLoaded event.</summary>
    Protected Sub SaveToCache(Key As String)
        Try
            ' Empty results are never cached, so a search that returns nothing is fetched
            ' again on the next call.
            If RadioStations.Count = 0 Then Return
            ' Expiry is one day from now; an entry saved at 09:30 reads as a miss from 09:30
            ' the next day.
            LastCacheExpireTimeUTC = DateTimeOffset.Now.AddDays(1)
            ObjectCache.Add(Key, New List(Of RadioStation)(RadioStations), LastCacheExpireTimeUTC)
        Catch ex As Exception
        End Try
    End Sub

    ' ── Genre cache helpers ────────────────────────────────────────────────────
    ''' <summary>
    ''' If a non-expired cached RadioGenre list exists for Key, load it into
    ''' RadioGenres and return True
    ''' </summary>
    Protected Function TryLoadGenresFromCache(Key As String) As Boolean
        Try
            ' Unlike the station version, this leaves Response and LastCacheExpireTimeUTC
            ' unchanged.
            Dim cached = TryCast(ObjectCache.GetValue(Key), List(Of RadioGenre))
            If cached Is Nothing OrElse cached.Count = 0 Then Return False
            RadioGenres.Clear()
            RadioGenres.AddRange(cached)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub SaveGenresToCache(Key As String)
        Try
            If RadioGenres.Count = 0 Then Return
            ' Same one-day expiry as SaveToCache, but LastCacheExpireTimeUTC is not updated
            ' for genres.
            ObjectCache.Add(Key, New List(Of RadioGenre)(RadioGenres), DateTimeOffset.Now.AddDays(1))
        Catch ex As Exception
        End Try
    End Sub

    ' ── Shared parsing helpers ────────────────────────────────────────────────
    ''' <summary>
    ''' Opens a URL using the shared HttpClient, reads the full response body
    ''' as text, and returns an XmlReader wrapping the content.
    ''' DtdProcessing=Ignore strips DOCTYPE declarations before they reach the
    ''' XmlResolver, preventing external DTD fetches. XmlNullResolver would cause
    ''' "Access to the resource is denied" errors on directories that include a DOCTYPE.
    ''' </summary>
    Protected Shared Function OpenXmlUrl(Url As String, Optional TimeoutSeconds As Integer = 15) As XmlReader
        Dim body As String
        ' One token bounds both the send and the body read, so the whole download must finish
        ' within TimeoutSeconds or the call throws. Nothing is caught here, and a non-success
        ' status throws from EnsureSuccessStatusCode.
        Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(TimeoutSeconds))
            Using httpResponse As HttpResponseMessage = GeneralClient.Send(
                    New HttpRequestMessage(HttpMethod.Get, Url),
                    HttpCompletionOption.ResponseContentRead,
                    cts.Token)
                httpResponse.EnsureSuccessStatusCode()
                ' detectEncodingFromByteOrderMarks lets a byte order mark override the UTF-8
                ' default.
                Using reader As New StreamReader(httpResponse.Content.ReadAsStream(cts.Token),
                                                 Text.Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                    body = reader.ReadToEnd()
                End Using
            End Using
        End Using
        ' The body is already decoded text, so an encoding declared in the XML prolog is not
        ' applied. CloseInput disposes the StringReader when the caller disposes the returned
        ' reader.
        Dim settings As New XmlReaderSettings() With {.CloseInput = True, .DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
        Return Xml.XmlReader.Create(New StringReader(body), settings)
    End Function

    ''' <summary>Returns a trimmed string representation of Value, or
    ''' empty string if Value is Nothing.</summary>
    Protected Shared Function SafeStr(Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString().Trim()
    End Function

    ''' <summary>Returns Value converted to Integer,
    ''' or Default if the conversion fails.</summary>
    Protected Shared Function SafeInt(Value As Object, Optional [Default] As Integer = 0) As Integer
        If Value Is Nothing Then Return [Default]
        Dim r As Integer
        ' Decimal text such as "12.5" or values beyond Integer range fall back to Default.
        If Integer.TryParse(Value.ToString().Trim(), r) Then Return r
        Return [Default]
    End Function

    ''' <summary>Derives a clean filename from the station
    ''' LogoUrl,using Id as the base name. Strips query strings and
    ''' reduces overly long extensions to "png".</summary>
    Protected Shared Function BuildLogoFilename(Id As String, LogoUrl As String) As String
        Try
            If String.IsNullOrEmpty(LogoUrl) Then Return ""
            Dim urlPath = LogoUrl
            Dim q = urlPath.IndexOf("?"c)
            ' q > 0 leaves a URL that starts with '?' unchanged.
            If q > 0 Then urlPath = urlPath.Substring(0, q)
            Dim ext = Path.GetExtension(urlPath)
            If String.IsNullOrEmpty(ext) OrElse ext.Length > 5 Then ext = ".png"
            Return Id & ext
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Drops stations that don't match the optional bitrate/media type filters.</summary>
    Protected Sub FilterLocal(ByVal BitRate As Integer, ByVal MediaType As RadioMediaType)
        If BitRate <= 0 AndAlso MediaType = RadioMediaType.Unknown Then Exit Sub
        ' Walk backwards so that RemoveAt does not shift stations that have not been checked yet.
        For i As Integer = RadioStations.Count - 1 To 0 Step -1
            Dim Remove As Boolean = False
            ' A station whose bitrate is 0 (unknown) is kept. For example, with BitRate 128 a 96
            ' kbps station is dropped, but a station reporting 0 stays.
            If BitRate > 0 AndAlso RadioStations(i).Bitrate > 0 AndAlso RadioStations(i).Bitrate < BitRate Then Remove = True
            ' A station whose media type is Unknown is kept even when a specific type is
            ' requested.
            If MediaType <> RadioMediaType.Unknown AndAlso RadioStations(i).MediaType <> RadioMediaType.Unknown AndAlso RadioStations(i).MediaType <> MediaType Then Remove = True
            If Remove Then RadioStations.RemoveAt(i)
        Next
    End Sub

    ''' <summary>Splits A comma-separated Tags string
    ''' into a deduplicated list of individual genre
    ''' names, trimming whitespace.</summary>
    Protected Shared Function SplitGenres(Tags As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrEmpty(Tags) Then Return result
        For Each Tag In Tags.Split(","c, StringSplitOptions.None)
            Dim name = Tag.Trim()
            ' Deduplication is case-sensitive and keeps first-seen order: "rock, Rock,,rock"
            ' gives ["rock", "Rock"].
            If name.Length > 0 AndAlso Not result.Contains(name) Then result.Add(name)
        Next
        Return result
    End Function

    Public Shared Function ParseMediaType(Raw As String, Optional StationName As String = "") As RadioMediaType
        ' ── Explicit MIME / string aliases ────────────────────────────────────
        ' Covers all ICY content-type header values and common directory strings
        ' Values are normalised to lower-case here before matching
        Select Case (If(Raw, "")).ToLowerInvariant().Trim()
            Case "audio/aacp", "audio/aac", "aac", "aac+", "aacp" : Return RadioMediaType.AAC
            Case "audio/mpeg", "audio/mp3", "mp3", "mpeg" : Return RadioMediaType.MP3
            Case "audio/ogg", "application/ogg", "ogg", "vorbis" : Return RadioMediaType.OGG
            Case "audio/flac", "flac" : Return RadioMediaType.FLAC
            Case "audio/opus", "opus" : Return RadioMediaType.OPUS
            Case "audio/x-scpls", "audio/x-mpegurl", "playlist", "pls", "m3u" : Return RadioMediaType.Playlist
        End Select

        ' ── Station name suffix hints ─────────────────────────────────────────
        ' Catches "128k MP3 Stream", "96k AAC+ Stream" style names
        ' and generic station names like "AncientFM.com AacPlus-96"
        Dim lowerName = (If(StationName, "")).ToLowerInvariant()
        ' Name hints run before the raw substring scan, and "aac" is tested before "mp3", so a
        ' name mentioning both gives AAC.
        If lowerName.Contains("aac") Then Return RadioMediaType.AAC
        If lowerName.Contains("mp3") Then Return RadioMediaType.MP3

        ' ── Fallback substring scan ───────────────────────────────────────────
        ' Catches ICY info.audiocontent descriptions, genre tags, unusual MIME
        Dim lowerRaw = (If(Raw, "")).ToLowerInvariant()
        ' This scan yields Playlist for mpegurl variants, otherwise only AAC or MP3.
        If lowerRaw.Contains("mpegurl") Then Return RadioMediaType.Playlist
        If lowerRaw.Contains("aac") Then Return RadioMediaType.AAC
        If lowerRaw.Contains("mpeg") OrElse lowerRaw.Contains("mp3") Then Return RadioMediaType.MP3

        Return RadioMediaType.Unknown
    End Function

    ''' <summary>Converts a RadioMediaType to its
    ''' primary MIME representation, using the familiar Media Icecast
    ''' server content-type format such as client libraries like ManagedBass
    ''' expect.</summary>
    Public Shared Function MediaTypeToMime(MediaType As RadioMediaType) As String
        Select Case MediaType
            Case RadioMediaType.AAC : Return "audio/aacp"
            Case RadioMediaType.MP3 : Return "audio/mpeg"
            Case RadioMediaType.OGG : Return "audio/ogg"
            Case RadioMediaType.FLAC : Return "audio/flac"
            Case RadioMediaType.OPUS : Return "audio/opus"
            ' Playlist and Unknown have no MIME type and return an empty string.
            Case Else : Return ""
        End Select
    End Function

End Class

Public Class JsonFileCache
    ''' <summary>
    ''' Each value is wrapped with its type name and expiry, so GetValue can deserialize to the
    ''' original type without knowing it in advance.
    ''' </summary>
    Private Class Envelope
        Public Property TypeName As String = ""
        Public Property Expires As DateTimeOffset
        Public Property ValueJson As String = ""
    End Class

    Private ReadOnly Folder As String
    Private ReadOnly Locker As New Object()
    ''' <summary>
    ''' IncludeFields makes public fields serialize along with properties, for both the envelope
    ''' and the stored value.
    ''' </summary>
    Private ReadOnly Options As New JsonSerializerOptions() With {
    .IncludeFields = True
}

    ''' <summary>
    ''' A failure to create the folder is swallowed; later writes then fail silently and reads
    ''' miss.
    ''' </summary>
    Public Sub New(CacheDirectory As String)
        Folder = CacheDirectory
        Try
            If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetValue(Key As String) As Object
        ' There is one lock per instance; because ObjectCache is Shared, all directories take
        ' turns through it.
        SyncLock Locker
            Try
                Dim filePath = PathFor(Key)
                If Not File.Exists(filePath) Then Return Nothing

                Dim env = JsonSerializer.Deserialize(Of Envelope)(
                File.ReadAllText(filePath), Options)
                If env Is Nothing Then Return Nothing

                ' Expired entries are deleted on read, so a stale file is removed the first
                ' time its key is looked up after expiry.
                If DateTimeOffset.Now >= env.Expires Then
                    DeleteQuietly(filePath)
                    Return Nothing
                End If

                ' The stored assembly-qualified name picks the runtime type. If that type can
                ' no longer be loaded, the entry reads as a miss rather than an error.
                Dim t = Type.GetType(env.TypeName)
                If t Is Nothing Then Return Nothing

                Return JsonSerializer.Deserialize(env.ValueJson, t, Options)
            Catch
                Return Nothing
            End Try
        End SyncLock
    End Function

    Public Function GetExpiration(Key As String) As DateTimeOffset
        SyncLock Locker
            Try
                Dim filePath = PathFor(Key)
                ' Returns MinValue when the file is missing or unreadable and, unlike
                ' GetValue, leaves expired files in place.
                If Not File.Exists(filePath) Then Return DateTimeOffset.MinValue
                Dim env = JsonSerializer.Deserialize(Of Envelope)(
                File.ReadAllText(filePath), Options)
                Return If(env Is Nothing, DateTimeOffset.MinValue, env.Expires)
            Catch
                Return DateTimeOffset.MinValue
            End Try
        End SyncLock
    End Function

    Public Sub Add(Key As String, Value As Object, Expires As DateTimeOffset)
        SyncLock Locker
            Try
                If Value Is Nothing Then Return

                Dim t = Value.GetType()
                Dim env As New Envelope() With {
                .TypeName = t.AssemblyQualifiedName,
                .Expires = Expires,
                .ValueJson = JsonSerializer.Serialize(Value, t, Options)
            }

                ' An existing file for the key is overwritten. Write failures are swallowed,
                ' leaving the cache without the entry.
                File.WriteAllText(PathFor(Key),
                JsonSerializer.Serialize(env, Options))
            Catch
            End Try
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock Locker
            Try
                If Not Directory.Exists(Folder) Then Return

                ' Only *.json files are removed; other files in the folder are left.
                For Each f In Directory.GetFiles(Folder, "*.json")
                    DeleteQuietly(f)
                Next
            Catch
            End Try
        End SyncLock
    End Sub

    Private Function PathFor(Key As String) As String
        ' Already file-safe via RadioDirectoryBase.CacheKey() — just cap length.
        Dim name = If(Key.Length > 150, Key.Substring(0, 150), Key)
        Return Path.Combine(Folder, name & ".json")
    End Function

    Private Shared Sub DeleteQuietly(Path As String)
        Try
            File.Delete(Path)
        Catch
        End Try
    End Sub
End Class
