' Looks up radio stations, tags, countries and languages in the Radio-Browser service, and sends
' click and vote notices back to it. Every query goes through Fetch, which tries the nodes in the
' shared Servers list in order over HTTPS. Nodes that fail are moved to the end of the list.
' Servers is filled by ResolveServers through forward and reverse DNS lookups, kept for 24 hours,
' and guarded by ServerLock for all instances. Station queries build a SearchFilter, turn it into
' a query string, parse the XML answer into RadioStations, and cache it under a key made from the
' filter. List queries fill RadioGenres the same way.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' Radio-Browser directory (radio-browser.info).
'''
''' Radio-Browser exposes ONE DNS name, all.api.radio-browser.info, which
''' round-robins every node of the service. The actual nodes come and go, so
''' resolving the hostnames of that DNS name is the access path recommended
''' by the project. The first call resolves the addresses, the resolved list
''' is kept for 24 hours. Transfers use plain HTTP/1.1 against
''' https://{node}/xml/... - no SIP, no UDP, no special ports.
'''
''' The service wants a descriptive User-Agent; started http queries without a
''' valid UA are blocked.
'''
''' There is NO fixed country/language/genre catalogue here (unlike Live365):
''' genres are open tags, countries and languages are their real values. So
''' this directory implements Search() with a filter record plus the "browse"
''' helpers GetGenres, GetCountries, GetLanguages, GetTopStations,
''' GetRandomStations on top of it.
''' </summary>
Public Class RadioBrowserDirectory
    Inherits RadioDirectoryBase

    ''' <summary>
    ''' Round-robin DNS name that ResolveServers expands into node names. It is also the only entry
    ''' in Servers when no node name can be resolved.
    ''' </summary>
    Private Const AllServers As String = "all.api.radio-browser.info"
    ''' <summary>
    ''' Default row limit that SearchFilter.Limit starts with. BuildQuery sends it as limit=200
    ''' unless the caller changes it.
    ''' </summary>
    Private Const DefaultLimit As Integer = 200
    ''' <summary>
    ''' Used both as the handler's connect timeout and as the per-node deadline in Fetch. A dead
    ''' node therefore costs at most about 15 seconds before the next one is tried.
    ''' </summary>
    Private Const RequestTimeOutMs As Integer = 15000

    ''' <summary>
    ''' Shared by all instances and sent by Fetch on every request in place of the client's default
    ''' header. Change it before the first query if another identity is wanted.
    ''' </summary>
    Public Shared Property UserAgent As String = "VbNetRadio/1.0"

    ''' <summary>
    ''' Node names in the order Fetch tries them; index 0 is the preferred node. Read and written
    ''' only under ServerLock. It is shared across instances, so one instance demoting a node
    ''' affects every other instance.
    ''' </summary>
    Private Shared ReadOnly Servers As New List(Of String)

    ''' <summary>
    ''' Starts at MinValue so the first ResolveServers call always sees a stale list and resolves.
    ''' </summary>
    Private Shared ServersResolvedUTC As Date = Date.MinValue
    Private Shared ReadOnly ServerLock As New Object

    ''' <summary>
    ''' A single client for all instances, so connections to the nodes are pooled and reused rather
    ''' than opened per request.
    ''' </summary>
    Private Shared ReadOnly Client As HttpClient = BuildClient()

    Public Sub New()
        ' Resolving in the constructor makes the DNS lookups, and any wait on them, happen when
        ' the directory is created rather than on the first query. Later instances reuse the list
        ' while it is under 24 hours old.
        ResolveServers(False)
    End Sub

    Public Overrides ReadOnly Property Source As RadioSource
        Get
            Return RadioSource.RadioBrowser
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Radio-Browser"
        End Get
    End Property

    Public Overrides ReadOnly Property Capabilities As DirectoryCapabilities
        Get
            Return DirectoryCapabilities.Keyword Or DirectoryCapabilities.Genre Or DirectoryCapabilities.Top Or DirectoryCapabilities.Random Or DirectoryCapabilities.GenreList
        End Get
    End Property

    ''' <summary>
    ''' Returns the node Fetch will try first, or "" when no list has been resolved yet.
    ''' </summary>
    Public ReadOnly Property CurrentServer As String
        Get
            SyncLock ServerLock
                If Servers.Count = 0 Then Return ""
                Return Servers(0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy taken under the lock, so callers can iterate it while Fetch demotes nodes in
    ''' the shared list.
    ''' </summary>
    Public ReadOnly Property KnownServers As List(Of String)
        Get
            SyncLock ServerLock
                Return New List(Of String)(Servers)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Searchfilter used by Search and thereby most browse functions.
    ''' All textual criteria are case insensitive substrings, unless
    ''' NameExact/TagExact is set; numbers refine (0 or smaller = no criterion).
    ''' </summary>
    Public Class SearchFilter
        ''' <summary>
        ''' Empty text fields are left out of the query by BuildQuery, so "" means no criterion.
        ''' </summary>
        Public Name As String = ""
        Public NameExact As Boolean = False

        Public Tag As String = ""
        ''' <summary>
        ''' Sent as one comma-joined tagList parameter, separate from Tag. A Nothing list is
        ''' tolerated.
        ''' </summary>
        Public TagList As New List(Of String)

        Public Country As String = ""
        Public CountryCode As String = ""
        Public State As String = ""
        Public Language As String = ""

        ''' <summary>
        ''' Only values above 0 are sent; 0 or negative leaves the bound open.
        ''' </summary>
        Public BitrateMin As Integer = 0
        Public BitrateMax As Integer = 0

        ''' <summary>
        ''' Translates into the Codec parameter of the search (MP3, AAC, OGG, ...).
        ''' RadioMediaType.Unknown = no restriction.
        ''' </summary>
        Public MediaType As RadioMediaType = RadioMediaType.Unknown

        ''' <summary>
        ''' When True, BuildQuery adds hidebroken=true.
        ''' </summary>
        Public HideBroken As Boolean = True

        Public Order As RadioBrowserOrder = RadioBrowserOrder.Votes
        Public Reverse As Boolean = True
        ''' <summary>
        ''' Values of 0 or less omit the limit parameter entirely.
        ''' </summary>
        Public Limit As Integer = DefaultLimit

        ''' <summary>
        ''' Joins every field with "|" so the result serves as a cache key: two filters that differ
        ''' in any field get different keys. For example, Name "jazz" with all defaults gives
        ''' "jazz|False||||||||0|0|Unknown|True|Votes|True|200".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Join("|",
                               Name, NameExact.ToString, Tag, String.Join("+", TagList),
                               Country, CountryCode, State, Language,
                               BitrateMin.ToString, BitrateMax.ToString, MediaType.ToString,
                               HideBroken.ToString, Order.ToString, Reverse.ToString, Limit.ToString)
        End Function
    End Class

    Public Enum RadioBrowserOrder
        Name
        Votes
        ClickCount
        ClickTrend
        Bitrate
        Random
        LastCheckOk
    End Enum

    Public Overloads Overrides Function GetStationsByKeyword(Keyword As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        ' Passes the keyword as a name substring search. The other filter fields keep their
        ' defaults: order by votes, reversed, limit 200, broken stations hidden.
        Return Me.Search(New SearchFilter With {.Name = Keyword, .BitrateMin = BitRate, .MediaType = MediaType}, True)
    End Function

    Public Overloads Overrides Function GetStationsByGenre(Genre As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return Me.Search(New SearchFilter With {.Tag = Genre, .BitrateMin = BitRate, .MediaType = MediaType}, True)
    End Function

    Public Function GetStationsByCountry(CountryCode As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return Me.Search(New SearchFilter With {.CountryCode = CountryCode, .BitrateMin = BitRate, .MediaType = MediaType}, True)
    End Function

    Public Function GetStationsByLanguage(Language As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return Me.Search(New SearchFilter With {.Language = Language, .BitrateMin = BitRate, .MediaType = MediaType}, True)
    End Function

    Public Overrides Function GetTopStations(Optional Limit As Integer = 100, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        ' A Limit below 1 falls back to 100, so GetTopStations(0) asks for 100 stations ordered by
        ' click count.
        Return Me.Search(New SearchFilter With {.BitrateMin = BitRate, .MediaType = MediaType, .Order = RadioBrowserOrder.ClickCount, .Reverse = True, .Limit = If(Limit < 1, 100, Limit)}, True)
    End Function

    Public Function GetTopVotedStations(Optional Limit As Integer = 100, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return Me.Search(New SearchFilter With {.BitrateMin = BitRate, .MediaType = MediaType, .Order = RadioBrowserOrder.Votes, .Reverse = True, .Limit = If(Limit < 1, 100, Limit)}, True)
    End Function

    Public Overrides Function GetRandomStations(Optional Limit As Integer = 5, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        ' Caching is off here because a cached answer would return the same "random" stations on
        ' every call. A Limit of 0 becomes 5.
        Return Me.Search(New SearchFilter With {.BitrateMin = BitRate, .MediaType = MediaType, .Order = RadioBrowserOrder.Random, .Reverse = False, .Limit = If(Limit < 1, 5, Limit)}, False)
    End Function

    ''' <summary>
    ''' One single station.
    ''' </summary>
    Public Function GetStationByUuid(StationUuid As String, Optional UseCache As Boolean = True) As RadioStation
        ' Cleared first so that a Nothing result never leaves the previous query's stations in the
        ' shared list.
        RadioStations.Clear()
        If String.IsNullOrEmpty(StationUuid) Then Return Nothing

        Dim key As String = CacheKey("Uuid", StationUuid)
        ' Goes to the network when caching is disabled or the cache has no entry. The result is
        ' stored only when parsing produced at least one station.
        If (Not UseCache) OrElse (Not TryLoadFromCache(key)) Then
            Dim xml As String = Me.Fetch("/xml/stations/byuuid/" & Uri.EscapeDataString(StationUuid))
            ' An empty body means Fetch already recorded the failure in Response.
            If xml.Length = 0 Then Return Nothing
            If ParseStationsXML(xml) Then
                If UseCache Then SaveToCache(key)
            End If
        End If

        If RadioStations.Count = 0 Then Return Nothing
        ' The lookup by identifier is expected to return one station; only the first parsed entry
        ' is used.
        Return RadioStations(0)
    End Function

    ''' <summary>
    ''' All-in-one recherche; all other query functions run through it.
    ''' </summary>
    Public Function Search(Filter As SearchFilter, Optional UseCache As Boolean = True) As List(Of RadioStation)
        ' Clearing first means every early return below hands back either cached or freshly parsed
        ' stations, never leftovers.
        RadioStations.Clear()
        ' A Nothing filter becomes the default filter: all stations by votes, reversed, limit 200.
        If Filter Is Nothing Then Filter = New SearchFilter

        Dim key As String = CacheKey("Search", Filter.ToString)
        ' On a cache hit the list is returned without any network call, and Response is not
        ' touched.
        If UseCache AndAlso TryLoadFromCache(key) Then Return RadioStations

        Try
            Dim xml As String = Me.Fetch("/xml/stations/search?" & BuildQuery(Filter))
            If xml.Length = 0 Then
                ' The error information for fetch is already set, we don't overwrite it.
                Return RadioStations
            End If
            ' ParseStationsXML sets Response itself. A failed parse is not cached, so the next
            ' call retries the network.
            If ParseStationsXML(xml) Then
                If UseCache Then SaveToCache(key)
            End If
        Catch ex As Exception
            ' Catches failures outside Fetch and parsing, such as building the query from a filter
            ' whose text fields are Nothing.
            Response.SetError("Error in function: Search", ex.Message, -1)
        End Try

        Return RadioStations
    End Function

    ''' <summary>
    ''' Popular tags (genres) with at least "MinStations" stations.
    ''' </summary>
    Public Overloads Function GetGenres(MinStations As Integer) As List(Of RadioGenre)
        ' The threshold is part of the cache key, so GetGenres(5) and GetGenres(10) are cached
        ' separately even though both fetch the same full tag list.
        RadioGenres.Clear()

        Dim key As String = CacheKey("Tags", MinStations)
        If TryLoadGenresFromCache(key) Then Return RadioGenres

        ' The full tag list is fetched; the MinStations cut is applied locally in
        ' ParseNameCountXML.
        Dim xml As String = Me.Fetch("/xml/tags?order=stationcount&reverse=true&hidebroken=true")
        If xml.Length = 0 Then Return RadioGenres

        Try
            ParseNameCountXML(xml, "tag", MinStations)
            ' Unlike GetLanguages, an empty tag result is reported as an error here and is not
            ' cached.
            If RadioGenres.Count > 0 Then
                Response.SetOk("")
                SaveGenresToCache(key)
            Else
                Response.SetError("GetGenres: No tags", "", -1)
            End If
        Catch ex As Exception
            Response.SetError("Error in function: GetGenres", ex.Message, -1)
        End Try

        Return RadioGenres
    End Function

    Public Overrides Function GetGenres() As List(Of RadioGenre)
        ' The parameterless override uses a threshold of 5 stations per tag.
        Return Me.GetGenres(5)
    End Function

    ''' <summary>
    ''' Countries (ISOCode/name/number of stations).
    ''' </summary>
    Public Function GetCountries() As List(Of RadioGenre)
        RadioGenres.Clear()

        Dim key As String = CacheKey("Countries")
        If TryLoadGenresFromCache(key) Then Return RadioGenres

        Dim xml As String = Me.Fetch("/xml/countries?order=name&hidebroken=true")
        If xml.Length = 0 Then Return RadioGenres

        Try
            ' Countries are parsed inline rather than with ParseNameCountXML because they carry an
            ' ISO code for Id and keep entries with any station count.
            Using reader As XmlReader = XmlReader.Create(New StringReader(xml))
                Do While reader.Read()
                    If reader.IsStartElement() AndAlso reader.Name = "country" Then
                        Dim name As String = RadioDirectoryBase.SafeStr(reader("name"))
                        ' Entries without a name are skipped, since Name is what the caller shows.
                        If name.Length = 0 Then Continue Do
                        ' Id holds the ISO 3166-1 code, which is what GetStationsByCountry
                        ' expects. HasChildren marks countries that report at least one station.
                        RadioGenres.Add(New RadioGenre With {
                                        .Source = RadioSource.RadioBrowser,
                                        .Id = RadioDirectoryBase.SafeStr(reader("iso_3166_1")),
                                        .Name = name,
                                        .ParentId = "",
                                        .HasChildren = RadioDirectoryBase.SafeInt(reader("stationcount"), 0) > 0})
                    End If
                Loop
            End Using

            ' Only a non-empty result is cached, so an empty answer is fetched again next time.
            If RadioGenres.Count > 0 Then SaveGenresToCache(key)
        Catch ex As Exception
            Response.SetError("Error in function: GetCountries", ex.Message, -1)
        End Try

        Return RadioGenres
    End Function

    ''' <summary>
    ''' Languages with a station count of at least MinStations.
    ''' </summary>
    Public Function GetLanguages(Optional MinStations As Integer = 5) As List(Of RadioGenre)
        RadioGenres.Clear()

        Dim key As String = CacheKey("Languages", MinStations)
        If TryLoadGenresFromCache(key) Then Return RadioGenres

        Dim xml As String = Me.Fetch("/xml/languages?order=stationcount&reverse=true&hidebroken=true")
        If xml.Length = 0 Then Return RadioGenres

        Try
            ' Languages use the same name and stationcount layout as tags. For example, a language
            ' with stationcount 3 is dropped under the default MinStations of 5.
            ParseNameCountXML(xml, "language", MinStations)
            If RadioGenres.Count > 0 Then SaveGenresToCache(key)
        Catch ex As Exception
            Response.SetError("Error in function: GetLanguages", ex.Message, -1)
        End Try

        Return RadioGenres
    End Function

    ''' <summary>
    ''' The service likes click messages when a stream is actually played.
    ''' This notifier queues the message on the thread pool and returns immediately.
    ''' </summary>
    Public Sub ReportClick(StationUuid As String)
        ' A missing identifier queues nothing.
        If String.IsNullOrEmpty(StationUuid) Then Return
        Try
            ' Fire and forget: all exceptions are swallowed. Fetch leaves Response alone here, as
            ' the caller thread may be reading it.
            ThreadPool.QueueUserWorkItem(Sub()
                                             Try
                                                 ' SetsResponse False keeps this background thread
                                                 ' from changing Response while the caller's thread
                                                 ' may be reading it. The body that comes back is
                                                 ' discarded.
                                                 Me.Fetch("/xml/url/" & Uri.EscapeDataString(StationUuid), False)
                                             Catch ex As Exception
                                             End Try
                                         End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Vote for a station. One vote per IP and day, unlimited stations.
    ''' True if the service accepted the vote.
    ''' </summary>
    Public Function Vote(StationUuid As String) As Boolean
        ' A missing identifier fails without a request and leaves Response untouched.
        If String.IsNullOrEmpty(StationUuid) Then Return False

        Dim xml As String = Me.Fetch("/xml/vote/" & Uri.EscapeDataString(StationUuid))
        If xml.Length = 0 Then Return False

        Try
            Using reader As XmlReader = XmlReader.Create(New StringReader(xml))
                ' Only the first status element is read. Its "ok" attribute decides the result,
                ' compared with "true" without regard to case.
                Do While reader.Read()
                    If reader.IsStartElement() AndAlso reader.Name = "status" Then
                        Dim ok As Boolean = RadioDirectoryBase.SafeStr(reader("ok")).Equals("true", StringComparison.CurrentCultureIgnoreCase)
                        Dim message As String = RadioDirectoryBase.SafeStr(reader("message"))
                        If ok Then
                            Response.SetOk(message)
                        Else
                            ' The service's own message becomes the error detail, so the caller
                            ' can show why the vote was refused.
                            Response.SetError("Vote refused", message, -1)
                        End If
                        Return ok
                    End If
                Loop
            End Using
        Catch ex As Exception
            Response.SetError("Error in function: Vote", ex.Message, -1)
        End Try

        ' Reached when parsing fails or no status element exists. In the second case Response
        ' still holds the OK that Fetch set.
        Return False
    End Function

#Region " Internals "

    Private Shared Function BuildClient() As HttpClient
        ' ConnectTimeout bounds only the connection setup. The overall request deadline comes from
        ' the cancellation token in Fetch. Compressed answers are unpacked by the handler before
        ' Fetch reads the body.
        Dim handler As New SocketsHttpHandler With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
            .AllowAutoRedirect = True,
            .ConnectTimeout = TimeSpan.FromMilliseconds(RequestTimeOutMs)
            }
        ' True hands the handler's lifetime to the client, so disposing the client also disposes
        ' the handler.
        Return New HttpClient(handler, True)
    End Function

    ''' <summary>
    ''' Reads the ServerList from the DNS name, every entry is an actual node.
    ''' The DNS entries themselves are a random sort; the list gets reshuffled
    ''' to spread the load on reconnects.
    ''' </summary>
    Public Function ResolveServers(Optional Force As Boolean = False) As List(Of String)
        ' The whole refresh runs under the lock, so concurrent callers wait for one resolution
        ' instead of each doing their own lookups.
        SyncLock ServerLock
            ' Reuses the list while it is non-empty and under 24 hours old. Force skips that check
            ' and resolves again.
            If (Not Force) AndAlso Servers.Count > 0 AndAlso
               Date.UtcNow.Subtract(ServersResolvedUTC).TotalHours < 24 Then
                Return New List(Of String)(Servers)
            End If

            Dim resolved As New List(Of String)
            Try
                ' Forward lookup gives the node addresses; each address is then reverse-resolved
                ' to its node name, because the HTTPS requests use names rather than raw
                ' addresses.
                For Each address As IPAddress In Dns.GetHostAddresses(AllServers)
                    Try
                        ' A failing reverse lookup only drops that one address; the surrounding
                        ' Try keeps the loop going.
                        Dim hostName As String = Dns.GetHostEntry(address).HostName
                        If hostName Is Nothing Then Continue For
                        ' Strips whitespace and the trailing dot of a fully qualified answer so
                        ' the name can be used in a URL and compared for duplicates.
                        hostName = hostName.Trim.TrimEnd("."c)
                        If hostName.Length = 0 Then Continue For
                        ' reverse DNS should answer with a node name; anything
                        ' else is just garbage in the ServerList, skip it.
                        If Not hostName.EndsWith("api.radio-browser.info", StringComparison.OrdinalIgnoreCase) Then Continue For
                        ' Several addresses, for example an IPv4 and an IPv6 one, can map to the
                        ' same node name; each name is kept once.
                        If Not resolved.Contains(hostName) Then resolved.Add(hostName)
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try

            ' If DNS yields no usable node, the round-robin name itself is used, so Fetch always
            ' has at least one entry to try.
            If resolved.Count = 0 Then resolved.Add(AllServers)

            ' Reshuffle
            Dim rnd As New Random
            ' Fisher-Yates shuffle. With 3 names, i = 2 swaps with a random index 0 to 2, then i =
            ' 1 swaps with index 0 or 1. Every order is equally likely.
            For i As Integer = resolved.Count - 1 To 1 Step -1
                Dim j As Integer = rnd.Next(i + 1)
                Dim tmp As String = resolved(i)
                resolved(i) = resolved(j)
                resolved(j) = tmp
            Next

            ' Replaced in place because Servers is a ReadOnly reference shared by all instances.
            Servers.Clear()
            Servers.AddRange(resolved)
            ServersResolvedUTC = Date.UtcNow

            Return New List(Of String)(Servers)
        End SyncLock
    End Function

    ''' <summary>
    ''' Nodes that answered crazily get moved to the end of the list and only
    ''' come into consideration again when everything else has been tried.
    ''' </summary>
    Private Shared Sub DemoteServer(Server As String)
        SyncLock ServerLock
            ' With fewer than two nodes there is nothing to reorder. Removing and re-adding moves
            ' the node to the end, for example [a, b, c] with a demoted becomes [b, c, a].
            If Servers.Count < 2 Then Exit Sub
            If Not Servers.Remove(Server) Then Exit Sub
            Servers.Add(Server)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fetches the given path+query on one of the nodes; if a node does not
    ''' answer, tries the next one. Returns the body on success, "" on error.
    ''' </summary>
    Private Function Fetch(PathAndQuery As String, Optional SetsResponse As Boolean = True) As String
        ' ResolveServers returns a copy, so DemoteServer can reorder the shared list while this
        ' loop walks the order taken at the start.
        Dim serverList As List(Of String) = Me.ResolveServers(False)
        Dim lastError As String = ""

        For Each server As String In serverList
            Try
                Dim url As String = "https://" & server & PathAndQuery
                Using request As New HttpRequestMessage(HttpMethod.Get, url)
                    ' Clears the client's default header so only the configured UserAgent is sent.
                    request.Headers.UserAgent.Clear()
                    request.Headers.UserAgent.ParseAdd(RadioBrowserDirectory.UserAgent)
                    request.Headers.Accept.ParseAdd("application/xml")

                    ' One token covers both Send and reading the body, so a node that accepts the
                    ' connection but stalls mid-transfer also times out after RequestTimeOutMs.
                    Using cts As New CancellationTokenSource(RequestTimeOutMs)
                        ' The synchronous Send blocks the calling thread until the node answers,
                        ' fails or times out.
                        Using answer As HttpResponseMessage = Client.Send(request, cts.Token)
                            If Not answer.IsSuccessStatusCode Then
                                ' For example, a 503 answer records "node: http 503", demotes the
                                ' node and moves on to the next one.
                                lastError = server & ": http " & CInt(answer.StatusCode)
                                DemoteServer(server)
                                Continue For
                            End If

                            Dim body As String
                            Using bodyStream As Stream = answer.Content.ReadAsStream(cts.Token)
                                Using reader As New StreamReader(bodyStream, Encoding.UTF8)
                                    body = reader.ReadToEnd()
                                End Using
                            End Using

                            ' An empty body counts as a failure, so the "" returned by Fetch
                            ' always means that no node delivered anything.
                            If String.IsNullOrEmpty(body) Then
                                lastError = server & ": empty answer"
                                DemoteServer(server)
                                Continue For
                            End If

                            ' Response is set to OK only when the caller allows it; ReportClick
                            ' passes False.
                            If SetsResponse Then Response.SetOk("")
                            Return body
                        End Using
                    End Using
                End Using
            Catch ex As OperationCanceledException
                lastError = server & ": timed out"
                DemoteServer(server)
            Catch ex As HttpRequestException
                lastError = server & ": " & ex.Message
                DemoteServer(server)
            Catch ex As Exception
                lastError = server & ": " & ex.Message
                DemoteServer(server)
            End Try
        Next

        ' Only the last node's error is kept as detail; earlier failures are overwritten.
        If SetsResponse Then Response.SetError("No Radio-Browser mirror answered", lastError, -1)
        Return ""
    End Function

    ''' <summary>
    ''' For example, Name "jazz fm", BitrateMin 128 and MediaType MP3 with other defaults give
    ''' "name=jazz%20fm&amp;bitrateMin=128&amp;codec=MP3&amp;hidebroken=true&amp;order=votes&amp;reverse=true&amp;limit=200".
    ''' </summary>
    Private Shared Function BuildQuery(Filter As SearchFilter) As String
        Dim parts As New List(Of String)

        If Filter.Name.Length > 0 Then
            parts.Add("name=" & Uri.EscapeDataString(Filter.Name))
            ' nameExact is only sent together with a name; on its own it would have nothing to
            ' apply to.
            If Filter.NameExact Then parts.Add("nameExact=true")
        End If
        If Filter.Tag.Length > 0 Then
            parts.Add("tag=" & Uri.EscapeDataString(Filter.Tag))
        End If
        If Filter.TagList IsNot Nothing AndAlso Filter.TagList.Count > 0 Then
            ' The whole comma-joined list is escaped as one value, so the commas become %2C in the
            ' query.
            parts.Add("tagList=" & Uri.EscapeDataString(String.Join(",", Filter.TagList)))
        End If
        If Filter.Country.Length > 0 Then
            parts.Add("country=" & Uri.EscapeDataString(Filter.Country))
        End If
        If Filter.CountryCode.Length > 0 Then
            ' The code is upper-cased before sending, so "de" and "DE" produce the same query.
            parts.Add("countrycode=" & Uri.EscapeDataString(Filter.CountryCode.ToUpper))
        End If
        If Filter.State.Length > 0 Then
            parts.Add("state=" & Uri.EscapeDataString(Filter.State))
        End If
        If Filter.Language.Length > 0 Then
            parts.Add("language=" & Uri.EscapeDataString(Filter.Language))
        End If

        If Filter.BitrateMin > 0 Then parts.Add("bitrateMin=" & Filter.BitrateMin)
        If Filter.BitrateMax > 0 Then parts.Add("bitrateMax=" & Filter.BitrateMax)

        Dim codec As String = RadioBrowserDirectory.MediaTypeToCodec(Filter.MediaType)
        If codec.Length > 0 Then parts.Add("codec=" & codec)

        If Filter.HideBroken Then parts.Add("hidebroken=true")

        ' order is always sent, even when no other criterion is set.
        parts.Add("order=" & RadioBrowserDirectory.OrderToString(Filter.Order))
        If Filter.Reverse Then parts.Add("reverse=true")
        If Filter.Limit > 0 Then parts.Add("limit=" & Filter.Limit)

        Return String.Join("&", parts)
    End Function

    Private Shared Function OrderToString(Order As RadioBrowserOrder) As String
        Select Case Order
            Case RadioBrowserOrder.Votes : Return "votes"
            Case RadioBrowserOrder.ClickCount : Return "clickcount"
            Case RadioBrowserOrder.ClickTrend : Return "clicktrend"
            Case RadioBrowserOrder.Bitrate : Return "bitrate"
            Case RadioBrowserOrder.Random : Return "random"
            Case RadioBrowserOrder.LastCheckOk : Return "lastcheckok"
            ' Name, and any value not listed above, maps to "name".
            Case Else : Return "name"
        End Select
    End Function

    Private Shared Function MediaTypeToCodec(MediaType As RadioMediaType) As String
        Select Case MediaType
            Case RadioMediaType.MP3 : Return "MP3"
            Case RadioMediaType.AAC : Return "AAC"
            Case RadioMediaType.OGG : Return "OGG"
            Case RadioMediaType.FLAC : Return "FLAC"
            Case RadioMediaType.OPUS : Return "OPUS"
            ' Unknown and any unlisted media type give "", which BuildQuery treats as no codec
            ' restriction.
            Case Else : Return ""
        End Select
    End Function

    Private Function ParseStationsXML(Xml As String) As Boolean
        Try
            Dim inResult As Boolean = False
            ' Cleared again so a direct call never appends to an earlier result.
            RadioStations.Clear()

            Using reader As XmlReader = XmlReader.Create(New StringReader(Xml))
                Do While reader.Read()
                    If reader.IsStartElement() Then
                        ' Start elements before the first "result" element are skipped. An answer
                        ' without one yields no stations and is reported as a failure below.
                        If Not inResult Then
                            If reader.Name = "result" Then inResult = True
                            Continue Do
                        End If

                        ' Any element other than a station, including nested ones, is ignored.
                        If reader.Name <> "station" Then Continue Do

                        Dim id As String = RadioDirectoryBase.SafeStr(reader("stationuuid"))
                        Dim name As String = RadioDirectoryBase.SafeStr(reader("name"))
                        Dim codec As String = RadioDirectoryBase.SafeStr(reader("codec"))
                        Dim favicon As String = RadioDirectoryBase.SafeStr(reader("favicon"))

                        ' url_resolved already follows the playlists; url can still
                        ' end in pls/m3u.
                        Dim streamUrl As String = RadioDirectoryBase.SafeStr(reader("url_resolved"))
                        ' Falls back to the original URL when the resolved one is empty.
                        ' IsPlaylistUrl then catches playlist endings that url may still carry.
                        If streamUrl.Length = 0 Then streamUrl = RadioDirectoryBase.SafeStr(reader("url"))
                        ' Only an hls value of exactly 1 marks the stream as a playlist; missing
                        ' or other values count as 0.
                        Dim isHls As Boolean = RadioDirectoryBase.SafeInt(reader("hls"), 0) = 1

                        ' Listeners is -1 because no listener count is read from the answer. Title
                        ' is left empty.
                        RadioStations.Add(New RadioStation With {
                                        .Source = RadioSource.RadioBrowser,
                                        .Id = id,
                                        .Name = name,
                                        .Title = "",
                                        .Stream = streamUrl,
                                        .IsPlaylist = isHls OrElse IsPlaylistUrl(streamUrl),
                                        .MediaTypeRaw = codec,
                                        .MediaType = RadioDirectoryBase.ParseMediaType(codec, name),
                                        .Bitrate = RadioDirectoryBase.SafeInt(reader("bitrate"), 0),
                                        .Listeners = -1,
                                        .Genres = RadioDirectoryBase.SplitGenres(RadioDirectoryBase.SafeStr(reader("tags"))),
                                        .Location = RadioBrowserDirectory.BuildLocation(RadioDirectoryBase.SafeStr(reader("country")), RadioDirectoryBase.SafeStr(reader("state"))),
                                        .HomePage = RadioDirectoryBase.SafeStr(reader("homepage")),
                                        .Logo_Url = favicon,
                                        .Logo_Filename = RadioDirectoryBase.BuildLogoFilename(id, favicon)
                                        })
                    End If
                Loop
            End Using

            ' An empty result is an error, which makes callers skip caching it.
            If RadioStations.Count = 0 Then
                Response.SetError("ParseStationsXML: No stations", "", -1)
                Return False
            End If

            Response.SetOk("")
            Return True
        Catch ex As Exception
            ' Passes the exception's HResult as the error code, where other paths use -1.
            Response.SetError("Error in function: ParseStationsXML", ex.Message, ex.HResult)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tags and languages answer with the same attributes "name" and
    ''' "stationcount" on the given element name.
    ''' </summary>
    Private Sub ParseNameCountXML(Xml As String, ElementName As String, MinStations As Integer)
        ' Clears RadioGenres itself, so callers get only this parse's entries.
        RadioGenres.Clear()

        Using reader As XmlReader = XmlReader.Create(New StringReader(Xml))
            Do While reader.Read()
                If reader.IsStartElement() AndAlso reader.Name = ElementName Then
                    Dim name As String = RadioDirectoryBase.SafeStr(reader("name"))
                    If name.Length = 0 Then Continue Do
                    ' Missing or unreadable counts become 0, so those entries are dropped whenever
                    ' MinStations is above 0.
                    If RadioDirectoryBase.SafeInt(reader("stationcount"), 0) < MinStations Then Continue Do

                    ' Tags and languages have no separate identifier, so the name serves as Id as
                    ' well.
                    RadioGenres.Add(New RadioGenre With {
                                    .Source = RadioSource.RadioBrowser,
                                    .Id = name,
                                    .Name = name,
                                    .ParentId = "",
                                    .HasChildren = False})
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Puts the state before the country. "Bavaria" and "Germany" give "Bavaria, Germany"; with one
    ''' part empty, the other is returned alone, and two empty parts give "".
    ''' </summary>
    Private Shared Function BuildLocation(Country As String, State As String) As String
        If Country.Length = 0 Then Return State
        If State.Length = 0 Then Return Country
        Return State & ", " & Country
    End Function

    ''' <summary>
    ''' Only the very end of the URL is checked, case-insensitively. For example, "LIST.M3U"
    ''' matches, while a URL with a query string after the extension does not. Nothing is treated as
    ''' "".
    ''' </summary>
    Private Shared Function IsPlaylistUrl(Url As String) As Boolean
        Dim lower As String = If(Url, "").ToLowerInvariant
        Return lower.EndsWith(".pls") OrElse lower.EndsWith(".m3u") OrElse lower.EndsWith(".m3u8") OrElse lower.EndsWith(".xspf")
    End Function

#End Region
End Class
