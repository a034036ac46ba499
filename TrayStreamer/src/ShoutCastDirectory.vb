Imports System.Xml

''' <summary>
''' SHOUTcast radio directory (api.shoutcast.com), through its legacy station
''' XML and its genre XML. Every call needs the developer id (k=), so the
''' directory counts as available only once SetDevId has been given one.
''' Station entries carry no stream: they are played through the directory's
''' tune-in playlist, yp.shoutcast.com + the tunein base + ?id=.
''' </summary>
Public Class ShoutCastDirectory
    Inherits RadioDirectoryBase

#Region "Constants"

    Private Const ApiBase As String = "http://api.shoutcast.com/"
    Private Const TuneInHost As String = "http://yp.shoutcast.com"
    Private Const DefaultTuneInBase As String = "/sbin/tunein-station.pls"
    Private Const SearchLimit As Integer = 500

#End Region

    Private DevId As String = ""

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

    Public Overrides ReadOnly Property Source() As RadioSource
        Get
            Return RadioSource.ShoutCast
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "ShoutCast"
        End Get
    End Property

    Public Overrides ReadOnly Property Capabilities() As DirectoryCapabilities
        Get
            Return DirectoryCapabilities.Keyword Or DirectoryCapabilities.Genre Or DirectoryCapabilities.Top Or DirectoryCapabilities.GenreList
        End Get
    End Property

    ''' <summary>Without a developer id the service answers nothing.</summary>
    Public Overrides ReadOnly Property IsAvailable() As Boolean
        Get
            Return IsDevIdSet
        End Get
    End Property

    Public ReadOnly Property IsDevIdSet() As Boolean
        Get
            Return DevId.Length > 0
        End Get
    End Property

    Public Sub SetDevId(ByVal DevId As String)
        Me.DevId = If(DevId, "").Trim()
    End Sub

    ''' <summary>Stations whose name, now playing or genre holds Keyword.</summary>
    Public Overrides Function GetStationsByKeyword(ByVal Keyword As String, Optional ByVal BitRate As Integer = 0, Optional ByVal MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return GetStations(CacheKey("Keyword", Keyword), "legacy/stationsearch?search=" & Uri.EscapeDataString(Keyword) & "&limit=" & SearchLimit, BitRate, MediaType)
    End Function

    Public Overrides Function GetStationsByGenre(ByVal Genre As String, Optional ByVal BitRate As Integer = 0, Optional ByVal MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return GetStations(CacheKey("Genre", Genre), "legacy/genresearch?genre=" & Uri.EscapeDataString(Genre) & "&limit=" & SearchLimit, BitRate, MediaType)
    End Function

    Public Overrides Function GetTopStations(Optional ByVal Limit As Integer = 100, Optional ByVal BitRate As Integer = 0, Optional ByVal MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        If Limit < 1 OrElse Limit > 500 Then Limit = 500
        Return GetStations(CacheKey("Top", Limit), "legacy/Top500?limit=" & Limit, BitRate, MediaType)
    End Function

    ''' <summary>The top level genres; ParentId is "".</summary>
    Public Function GetPrimaryGenres() As IEnumerable(Of RadioGenre)
        Return GetGenreList(CacheKey("GenrePrimary"), "genre/primary?f=xml")
    End Function

    ''' <summary>Every sub genre, its ParentId naming the primary genre's Id.</summary>
    Public Function GetSecondaryGenres() As IEnumerable(Of RadioGenre)
        Return GetGenreList(CacheKey("GenreSecondary"), "genre/secondary?parentid=0&f=xml")
    End Function

    ''' <summary>Primary genres followed by their sub genres.</summary>
    Public Overrides Function GetGenres() As List(Of RadioGenre)
        Dim All As New List(Of RadioGenre)(GetPrimaryGenres())
        If Response.IsOk Then All.AddRange(GetSecondaryGenres())
        RadioGenres.Clear()
        RadioGenres.AddRange(All)
        Return RadioGenres
    End Function

    ''' <summary>Reads a station list from cache or from the service, then applies the optional filters.</summary>
    Private Function GetStations(ByVal CacheId As String, ByVal PathAndQuery As String, ByVal BitRate As Integer, ByVal MediaType As RadioMediaType) As List(Of RadioStation)
        RadioStations.Clear()
        If Not IsDevIdSet Then
            Response.SetError("ShoutCast: no developer id set", "", -1)
            Return RadioStations
        End If

        ' Only a list with stations is cached, so failed or empty searches are tried again.
        If Not TryLoadFromCache(CacheId) AndAlso ParseStationsXML(PathAndQuery) Then
            SaveToCache(CacheId)
        End If

        ' The cache holds the unfiltered list, so BitRate and MediaType apply to fresh and
        ' cached results alike.
        FilterLocal(BitRate, MediaType)
        Return RadioStations
    End Function

    ''' <summary>Parse a legacy stationlist into RadioStations.</summary>
    Private Function ParseStationsXML(ByVal PathAndQuery As String) As Boolean
        Try
            RadioStations.Clear()
            Dim Doc As XDocument = Fetch(PathAndQuery)
            If Doc Is Nothing Then Return False

            Dim TuneIn As XElement = Doc.Descendants("tunein").FirstOrDefault()
            Dim TuneInBase As String = If(TuneIn Is Nothing, "", Attr(TuneIn, "base"))
            If TuneInBase.Length = 0 Then TuneInBase = DefaultTuneInBase

            For Each Station As XElement In Doc.Descendants("station")
                Dim Id As String = Attr(Station, "id")
                If Id.Length = 0 Then Continue For
                Dim Name As String = Attr(Station, "name")
                Dim Mime As String = Attr(Station, "mt")
                Dim Logo As String = Attr(Station, "logo")

                ' A station names up to five genres: genre, genre2 ... genre5.
                Dim Genres As New List(Of String)
                For Each GenreAttr As String In {"genre", "genre2", "genre3", "genre4", "genre5"}
                    Dim G As String = Attr(Station, GenreAttr)
                    If G.Length > 0 AndAlso Not Genres.Contains(G) Then Genres.Add(G)
                Next

                RadioStations.Add(New RadioStation With {
                    .Source = RadioSource.ShoutCast,
                    .Id = Id,
                    .Name = Name,
                    .Title = Attr(Station, "ct"),
                    .Stream = TuneInHost & TuneInBase & "?id=" & Uri.EscapeDataString(Id),
                    .IsPlaylist = True,
                    .MediaTypeRaw = Mime,
                    .MediaType = ParseMediaType(Mime, Name),
                    .Bitrate = SafeInt(Attr(Station, "br"), 0),
                    .Listeners = SafeInt(Attr(Station, "lc"), -1),
                    .Genres = Genres,
                    .Location = "",
                    .Logo_Url = Logo,
                    .Logo_Filename = BuildLogoFilename(Id, Logo)
                })
            Next

            If RadioStations.Count = 0 Then
                Call Response.SetError("ParseStationsXML: No stations", "", -1)
                Return False
            End If
            Call Response.SetOk("")
            Return True
        Catch ex As Exception
            Call Response.SetError("Error in function: ParseStationsXML", ex.Message, -1)
            Return False
        End Try
    End Function

    ''' <summary>Reads a genre list from cache or from the service.</summary>
    Private Function GetGenreList(ByVal CacheId As String, ByVal PathAndQuery As String) As List(Of RadioGenre)
        RadioGenres.Clear()
        If Not IsDevIdSet Then
            Response.SetError("ShoutCast: no developer id set", "", -1)
            Return RadioGenres
        End If
        If TryLoadGenresFromCache(CacheId) Then
            Response.SetOk("From cache")
            Return RadioGenres
        End If

        Try
            Dim Doc As XDocument = Fetch(PathAndQuery)
            If Doc Is Nothing Then Return RadioGenres

            For Each Genre As XElement In Doc.Descendants("genre")
                Dim Name As String = Attr(Genre, "name")
                If Name.Length = 0 Then Continue For
                ' Parent id 0 marks a primary genre.
                Dim ParentId As String = Attr(Genre, "parentid")
                RadioGenres.Add(New RadioGenre With {
                    .Source = RadioSource.ShoutCast,
                    .Id = Attr(Genre, "id"),
                    .Name = Name,
                    .ParentId = If(ParentId = "0", "", ParentId),
                    .HasChildren = Attr(Genre, "haschildren").Equals("true", StringComparison.OrdinalIgnoreCase)
                })
            Next

            If RadioGenres.Count = 0 Then
                Response.SetError("GetGenreList: No genres", "", -1)
            Else
                Response.SetOk("")
                SaveGenresToCache(CacheId)
            End If
        Catch ex As Exception
            Response.SetError("Error in function: GetGenreList", ex.Message, -1)
        End Try
        Return RadioGenres
    End Function

    ''' <summary>
    ''' Loads the service's answer. A refused key or a bad call comes back as a response record
    ''' holding statusCode and statusText: that status is stored in Response and gives Nothing.
    ''' </summary>
    Private Function Fetch(ByVal PathAndQuery As String) As XDocument
        Dim Doc As XDocument
        ' Every call carries the developer id.
        Using Reader As XmlReader = OpenXmlUrl(ApiBase & PathAndQuery & "&k=" & Uri.EscapeDataString(DevId), 15)
            Doc = XDocument.Load(Reader)
        End Using
        If Doc.Root Is Nothing OrElse Doc.Root.Name.LocalName <> "response" Then Return Doc
        Dim Code As Integer = SafeInt(Doc.Root.Element("statusCode")?.Value, 0)
        If Code = 0 OrElse Code = 200 Then Return Doc
        Response.SetError("ShoutCast: " & SafeStr(Doc.Root.Element("statusText")?.Value), "", Code)
        Return Nothing
    End Function

    Private Shared Function Attr(ByVal Element As XElement, ByVal Name As String) As String
        Return SafeStr(Element.Attribute(Name)?.Value)
    End Function

End Class
