' Stand-in for the three directory services' request handling: TuneIn OPML (Search.ashx, Browse.ashx, Tune.ashx), the SHOUTcast legacy and genre XML API with its tune-in playlists, and radio-browser's XML API.

Public Module TuneIn

    Private Const Host As String = "opml.radiotime.com"

    Public Function Handle(Req As Request) As Answer
        Select Case Req.Path.ToLowerInvariant()
            Case "/search.ashx" : Return Search(Req.Q("query"))
            Case "/browse.ashx" : Return Browse(Req.Q("id"))
            Case "/tune.ashx" : Return Tune(Req.Q("id"))
        End Select
        Return Answer.NotFound()
    End Function

    'matches on name first, then on genre or location; the most listened first within each rank
    Private Function Search(Query As String) As Answer
        If Query.Trim().Length = 0 Then Return Opml("Search Results", 400, {})
        Dim Found = Catalogue.Stations.Where(Function(S) S.Working AndAlso (Catalogue.Contains(S.Name, Query) OrElse Catalogue.Contains(S.Location, Query) OrElse S.Genres.Any(Function(G) Catalogue.Contains(G, Query)))).
            OrderBy(Function(S) If(S.Name.StartsWith(Query, StringComparison.OrdinalIgnoreCase), 0, If(Catalogue.Contains(S.Name, Query), 1, 2))).
            ThenByDescending(Function(S) S.Listeners)
        Return Opml("Search Results: " & Query, 200, Found.Select(AddressOf Outline))
    End Function

    'a genre id gives the genre as title and its stations; anything else the plain "Browse" index
    Private Function Browse(Id As String) As Answer
        Dim Genre = Catalogue.Genres().FirstOrDefault(Function(G) "g" & G.Id = Id)
        ' An unknown or empty id gives an empty outline list in this stub, whereas TuneIn's
        ' Browse.ashx without an id lists its browse categories.
        If Genre.Id = 0 Then Return Opml("Browse", 200, {})
        Return Opml(Genre.Name, 200, Catalogue.Stations.Where(Function(S) S.Working AndAlso S.Genres.Contains(Genre.Name)).Select(AddressOf Outline))
    End Function

    Private Function Tune(Id As String) As Answer
        Dim S As Station = Catalogue.Stations.FirstOrDefault(Function(X) X.TuneInId = Id AndAlso X.Working)
        If S Is Nothing Then Return Answer.NotFound()
        Return Answer.Text(S.StreamUrl(Host) & vbLf, "audio/x-mpegurl")
    End Function

    Private Function Outline(S As Station) As XElement
        ' reliability is fixed at 99 for every station in this stub, while TuneIn reports a figure
        ' per station.
        Dim E As New XElement("outline",
            New XAttribute("type", "audio"), New XAttribute("text", S.Name),
            New XAttribute("URL", "http://" & Host & "/Tune.ashx?id=" & S.TuneInId),
            New XAttribute("bitrate", S.Bitrate), New XAttribute("reliability", 99),
            New XAttribute("guide_id", S.TuneInId), New XAttribute("subtext", S.Location),
            New XAttribute("genre_id", "g" & Catalogue.GenreId(S.Genres.Last())),
            New XAttribute("formats", S.Codec.ToLowerInvariant()), New XAttribute("item", "station"),
            New XAttribute("current_track", S.NowPlaying), New XAttribute("now_playing_id", S.TuneInId))
        If S.HasLogo Then E.Add(New XAttribute("image", "http://" & Host & "/logos/" & S.TuneInId & ".png"))
        Return E
    End Function

    Private Function Opml(Title As String, Status As Integer, Outlines As IEnumerable(Of XElement)) As Answer
        Return Answer.Xml(New XElement("opml", New XAttribute("version", "1"),
            New XElement("head", New XElement("title", Title), New XElement("status", Status)),
            New XElement("body", Outlines)))
    End Function

End Module

Public Module ShoutCast

    Private Const TuneInHost As String = "yp.shoutcast.com"

    Public Function MimeOf(Codec As String) As String
        Select Case Codec
            Case "MP3" : Return "audio/mpeg"
            Case "AAC" : Return "audio/aacp"
            Case "OGG" : Return "audio/ogg"
            Case "FLAC" : Return "audio/flac"
            Case "OPUS" : Return "audio/opus"
        End Select
        Return ""
    End Function

    Public Function Handle(Req As Request) As Answer
        Dim Key As String = Req.Q("k")
        If Key.Length = 0 Then Return Status(400, "Missing required parameter k")
        If DevId.Length > 0 AndAlso Key <> DevId Then Return Status(401, "Invalid devId")
        'the directory lists only live MP3 and AAC+ streams
        Dim Listed = Catalogue.Stations.Where(Function(S) S.Working AndAlso (S.Codec = "MP3" OrElse S.Codec = "AAC"))
        Select Case Req.Path.ToLowerInvariant()
            Case "/legacy/stationsearch"
                Dim Search As String = Req.Q("search").Trim()
                If Search.Length = 0 Then Return Status(400, "Missing required parameter search")
                Return StationList(Listed.Where(Function(S) Catalogue.Contains(S.Name, Search) OrElse Catalogue.Contains(S.NowPlaying, Search) OrElse S.Genres.Any(Function(G) Catalogue.Contains(G, Search))), Req.Q("limit"))
            Case "/legacy/genresearch"
                Dim Genre As String = Req.Q("genre").Trim()
                If Genre.Length = 0 Then Return Status(400, "Missing required parameter genre")
                Return StationList(Listed.Where(Function(S) S.Genres.Contains(Genre, StringComparer.OrdinalIgnoreCase)), Req.Q("limit"))
            Case "/legacy/top500"
                Return StationList(Listed, Req.Q("limit"))
            Case "/genre/primary"
                Return GenreList(Catalogue.Genres().Where(Function(G) G.Parent = 0))
            Case "/genre/secondary"
                Dim Parent As Integer
                Integer.TryParse(Req.Q("parentid"), Parent)
                Return GenreList(Catalogue.Genres().Where(Function(G) G.Parent <> 0 AndAlso (Parent = 0 OrElse G.Parent = Parent)))
        End Select
        Return Status(404, "Method not found")
    End Function

    'sorted by listener count; limit is "count" or "offset,count"
    Private Function StationList(Found As IEnumerable(Of Station), Limit As String) As Answer
        Dim Offset As Integer = 0
        Dim Count As Integer = 500
        Dim Parts As String() = Limit.Split(","c)
        If Parts.Length = 2 Then
            Integer.TryParse(Parts(0), Offset)
            Integer.TryParse(Parts(1), Count)
        ElseIf Limit.Length > 0 Then
            Integer.TryParse(Limit, Count)
        End If
        Dim List As New XElement("stationlist",
            New XElement("tunein", New XAttribute("base", "/sbin/tunein-station.pls"), New XAttribute("base-m3u", "/sbin/tunein-station.m3u")))
        For Each S In Found.OrderByDescending(Function(X) X.Listeners).Skip(Math.Max(0, Offset)).Take(Math.Min(Math.Max(0, Count), 500))
            Dim E As New XElement("station", New XAttribute("name", S.Name), New XAttribute("mt", MimeOf(S.Codec)),
                                  New XAttribute("id", S.ShoutCastId), New XAttribute("br", S.Bitrate))
            For I As Integer = 0 To S.Genres.Length - 1
                E.Add(New XAttribute(If(I = 0, "genre", "genre" & (I + 1)), S.Genres(I)))
            Next
            If S.HasLogo Then E.Add(New XAttribute("logo", "http://" & TuneInHost & "/logos/" & S.ShoutCastId & ".png"))
            If S.NowPlaying.Length > 0 Then E.Add(New XAttribute("ct", S.NowPlaying))
            E.Add(New XAttribute("lc", S.Listeners))
            List.Add(E)
        Next
        Return Answer.Xml(List)
    End Function

    Private Function GenreList(Genres As IEnumerable(Of (Id As Integer, Name As String, Parent As Integer))) As Answer
        Dim All = Catalogue.Genres()
        Dim List As New XElement("genrelist", Genres.Select(Function(G) New XElement("genre",
            New XAttribute("name", G.Name), New XAttribute("id", G.Id), New XAttribute("parentid", G.Parent),
            New XAttribute("haschildren", If(All.Any(Function(C) C.Parent = G.Id), "true", "false")))))
        List.Add(New XAttribute("size", List.Elements().Count()))
        Return Answer.Xml(New XElement("response", New XElement("statusCode", 200), New XElement("statusText", "Ok"), New XElement("data", List)))
    End Function

    Private Function Status(Code As Integer, Text As String) As Answer
        Return Answer.Xml(New XElement("response", New XElement("statusCode", Code), New XElement("statusText", Text)))
    End Function

    'yp.shoutcast.com/sbin/tunein-station.pls|m3u?id=
    Public Function TuneInPlaylist(Req As Request) As Answer
        Dim S As Station = Catalogue.Stations.FirstOrDefault(Function(X) X.ShoutCastId = Req.Q("id") AndAlso X.Working)
        If S Is Nothing Then Return Answer.NotFound()
        Select Case Req.Path.ToLowerInvariant()
            Case "/sbin/tunein-station.pls"
                Return Answer.Text("[playlist]" & vbLf & "numberofentries=1" & vbLf & "File1=" & S.StreamUrl(TuneInHost) & vbLf &
                                   "Title1=" & S.Name & vbLf & "Length1=-1" & vbLf & "Version=2" & vbLf, "audio/x-scpls")
            Case "/sbin/tunein-station.m3u"
                Return Answer.Text("#EXTM3U" & vbLf & "#EXTINF:-1," & S.Name & vbLf & S.StreamUrl(TuneInHost) & vbLf, "audio/x-mpegurl")
        End Select
        Return Answer.NotFound()
    End Function

End Module

Public Module RadioBrowser

    Public Function Handle(Req As Request) As Answer
        'the service refuses clients that don't name themselves
        If Req.UserAgent.Length = 0 Then Return Answer.Text("Please send a User-Agent", Status:=403)
        Dim Path As String = Req.Path.ToLowerInvariant()
        If Path = "/xml/stations/search" Then Return StationList(Search(Req), Req)
        If Path = "/xml/tags" Then Return Tags(Req)
        If Path.StartsWith("/xml/stations/byuuid/", StringComparison.Ordinal) Then
            Dim Uuid As String = Req.Path.Substring("/xml/stations/byuuid/".Length)
            Return StationList(Catalogue.Stations.Where(Function(S) S.Uuid = Uuid), Req)
        End If
        Return Answer.NotFound()
    End Function

    Private Function Flag(Req As Request, Name As String) As Boolean
        Return Req.Q(Name).Equals("true", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Search(Req As Request) As IEnumerable(Of Station)
        Dim Found As IEnumerable(Of Station) = Catalogue.Stations
        Dim Name As String = Req.Q("name")
        If Name.Length > 0 Then Found = Found.Where(Function(S) If(Flag(Req, "nameExact"), S.Name.Equals(Name, StringComparison.OrdinalIgnoreCase), Catalogue.Contains(S.Name, Name)))
        Dim Tag As String = Req.Q("tag")
        If Tag.Length > 0 Then Found = Found.Where(Function(S) S.Tags.Any(Function(T) Catalogue.Contains(T, Tag)))
        'every tag of the list must be one of the station's tags
        For Each Wanted In Req.Q("tagList").Split(","c).Select(Function(T) T.Trim()).Where(Function(T) T.Length > 0)
            Found = Found.Where(Function(S) S.Tags.Contains(Wanted, StringComparer.OrdinalIgnoreCase))
        Next
        If Req.Q("country").Length > 0 Then Found = Found.Where(Function(S) Catalogue.Contains(S.Country, Req.Q("country")))
        If Req.Q("countrycode").Length > 0 Then Found = Found.Where(Function(S) S.CountryCode.Equals(Req.Q("countrycode"), StringComparison.OrdinalIgnoreCase))
        If Req.Q("state").Length > 0 Then Found = Found.Where(Function(S) Catalogue.Contains(S.State, Req.Q("state")))
        If Req.Q("language").Length > 0 Then Found = Found.Where(Function(S) Catalogue.Contains(S.Language, Req.Q("language")))
        If Req.Q("codec").Length > 0 Then Found = Found.Where(Function(S) S.Codec.Equals(Req.Q("codec"), StringComparison.OrdinalIgnoreCase))
        Dim Min, Max As Integer
        If Integer.TryParse(Req.Q("bitrateMin"), Min) Then Found = Found.Where(Function(S) S.Bitrate >= Min)
        If Integer.TryParse(Req.Q("bitrateMax"), Max) AndAlso Max > 0 Then Found = Found.Where(Function(S) S.Bitrate <= Max)
        If Flag(Req, "hidebroken") Then Found = Found.Where(Function(S) S.Working)

        Dim Key As Func(Of Station, IComparable)
        Select Case Req.Q("order").ToLowerInvariant()
            Case "votes" : Key = Function(S) S.Votes
            Case "clickcount" : Key = Function(S) S.Clicks
            Case "clicktrend" : Key = Function(S) S.Trend
            Case "bitrate" : Key = Function(S) S.Bitrate
            Case "lastcheckok" : Key = Function(S) S.Working
            Case "random"
                Dim Rnd As New Random()
                Key = Function(S) Rnd.Next()
            Case Else : Key = Function(S) S.Name.ToLowerInvariant()
        End Select
        Found = If(Flag(Req, "reverse"), Found.OrderByDescending(Key), Found.OrderBy(Key)).ToList()
        Dim Offset, Limit As Integer
        If Integer.TryParse(Req.Q("offset"), Offset) Then Found = Found.Skip(Offset)
        If Integer.TryParse(Req.Q("limit"), Limit) AndAlso Limit > 0 Then Found = Found.Take(Limit)
        Return Found
    End Function

    Private Function StationList(Found As IEnumerable(Of Station), Req As Request) As Answer
        Dim Host As String = Req.Host
        ' changeuuid repeats stationuuid, url and url_resolved are the same stub stream, homepage
        ' is this host's root and hls is always 0 here; radio-browser gives each change its own
        ' uuid, resolves playlist urls into url_resolved, reports the station's own homepage and
        ' flags HLS streams.
        Return Answer.Xml(New XElement("result", Found.Select(Function(S) New XElement("station",
            New XAttribute("changeuuid", S.Uuid), New XAttribute("stationuuid", S.Uuid), New XAttribute("name", S.Name),
            New XAttribute("url", S.StreamUrl(Host)), New XAttribute("url_resolved", S.StreamUrl(Host)),
            New XAttribute("homepage", "http://" & Host & "/"),
            New XAttribute("favicon", If(S.HasLogo, "https://" & Host & "/logos/" & S.Uuid & ".png", "")),
            New XAttribute("tags", String.Join(",", S.Tags)), New XAttribute("country", S.Country),
            New XAttribute("countrycode", S.CountryCode), New XAttribute("state", S.State),
            New XAttribute("language", S.Language), New XAttribute("votes", S.Votes),
            New XAttribute("codec", S.Codec), New XAttribute("bitrate", S.Bitrate), New XAttribute("hls", 0),
            New XAttribute("lastcheckok", If(S.Working, 1, 0)), New XAttribute("clickcount", S.Clicks),
            New XAttribute("clicktrend", S.Trend)))))
    End Function

    Private Function Tags(Req As Request) As Answer
        Dim Counted = Catalogue.Stations.Where(Function(S) S.Working OrElse Not Flag(Req, "hidebroken")).
            SelectMany(Function(S) S.Tags).GroupBy(Function(T) T).Select(Function(G) (Name:=G.Key, Count:=G.Count()))
        Counted = If(Req.Q("order").Equals("stationcount", StringComparison.OrdinalIgnoreCase),
                     If(Flag(Req, "reverse"), Counted.OrderByDescending(Function(T) T.Count), Counted.OrderBy(Function(T) T.Count)),
                     If(Flag(Req, "reverse"), Counted.OrderByDescending(Function(T) T.Name), Counted.OrderBy(Function(T) T.Name)))
        Return Answer.Xml(New XElement("result", Counted.Select(Function(T) New XElement("tag", New XAttribute("name", T.Name), New XAttribute("stationcount", T.Count)))))
    End Function

End Module
