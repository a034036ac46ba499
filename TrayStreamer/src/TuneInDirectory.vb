' Looks up internet radio stations by keyword through the TuneIn RadioTime OPML service and turns
' the reply into RadioStation entries. GetStationsByKeyword tries the cache first; on a miss it
' builds a search URL and calls ParseStationsOPML, which streams the OPML, fills the shared
' RadioStations list and records each station's genre id. Once the reader is closed,
' ResolveGenresInParallel turns those ids into names through ResolveGenreName, which falls back to
' FetchGenreTitle on a cache miss. Errors are reported through Response or logged rather than
' thrown.
Imports System.Collections.Concurrent
Imports System.Xml

Public Class TuneInDirectory
Inherits RadioDirectoryBase

#Region "Constants"

    ''' <summary>TuneIn RadioTime OPML base URL.</summary>
    Private Const TuneInBase As String = "http://opml.radiotime.com/"

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

    ''' <summary>Read-only property that returns Enum source</summary>
    Public Overrides ReadOnly Property Source() As RadioSource
        Get
            Return RadioSource.TuneIn
        End Get
    End Property

    ''' <summary>Read-only property that returns the text representation of this source.</summary>
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "TuneIn"
        End Get
    End Property

    ''' <summary>What this service supports.</summary>
    Public Overrides ReadOnly Property Capabilities() As DirectoryCapabilities
        Get
            Return DirectoryCapabilities.Keyword
        End Get
    End Property

    ''' <summary>Get stations by keyword.</summary>
    Public Overrides Function GetStationsByKeyword(ByVal Keyword As String, Optional ByVal BitRate As Integer = 0, Optional ByVal MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)

        ' Clearing first stops stations from an earlier call on this instance from leaking into
        ' this result.
        RadioStations.Clear()

        ' The result is cached only when parsing succeeded, so failed or empty searches are
        ' fetched again next time.
        Dim CacheId As String = CacheKey("Keyword", Keyword)
        If Not TryLoadFromCache(CacheId) Then
            Try
                ' EscapeDataString percent-encodes the keyword, e.g. "jazz rock" becomes
                ' "jazz%20rock", so spaces or an ampersand cannot break the query string.
                Dim URL As String = TuneInBase & "Search.ashx?query=" & System.Uri.EscapeDataString(Keyword)
                If ParseStationsOPML(URL) Then
                    SaveToCache(CacheId)
                End If
            Catch ex As Exception
                Response.SetError("Error in function: GetStationsByKeyword", ex.Message, -1)
            End Try
        End If

        ' Filtering runs after SaveToCache on both paths, so the cache holds the unfiltered search
        ' result and calls with different BitRate or MediaType values can share it.
        FilterLocal(BitRate, MediaType)
        Return RadioStations
    End Function

    ''' <summary>Parse RadioTime OPML into RadioStations via XmlReader.</summary>
    Private Function ParseStationsOPML(ByVal XMLuri As String) As Boolean

        Try

            ' Everything before the body element, such as the head, is skipped; stations are read
            ' only once body has been seen.
            Dim InBody As Boolean = False

            ' Genre IDs gathered during station parse; resolved afterwards in parallel.
            Dim GenreIdByStation As New Dictionary(Of RadioStation, String)

            Using OPML As XmlReader = OpenXmlUrl(XMLuri, 15)

                While OPML.Read()

                    If Not OPML.IsStartElement() Then Continue While

                    If Not InBody Then
                        If OPML.Name = "body" Then
                            InBody = True
                            ' Clears again so that the list holds only stations from this
                            ' document.
                            RadioStations.Clear()
                        End If
                        Continue While
                    End If

                    ' Only outline elements whose type is "audio" become stations; every other
                    ' element is passed over.
                    If OPML.Name = "outline" AndAlso SafeStr(OPML("type")) = "audio" Then

                        Try

                            ' The reader's attribute indexer gives Nothing for an absent
                            ' attribute, so each value goes through SafeStr.
                            Dim Id As String = SafeStr(OPML("guide_id"))
                            Dim Name As String = SafeStr(OPML("text"))
                            Dim Formats As String = SafeStr(OPML("formats"))
                            Dim ImageUrl As String = SafeStr(OPML("image"))
                            Dim StreamUrl As String = SafeStr(OPML("URL"))
                            Dim GenreId As String = SafeStr(OPML("genre_id"))

                            ' Listeners is set to -1 and Genres starts empty; genre names are
                            ' added only after the whole document has been read.
                            Dim Station As New RadioStation With {
                                .Source = RadioSource.TuneIn,
                                .Id = Id,
                                .Name = Name,
                                .Title = SafeStr(OPML("current_track")),
                                .Stream = StreamUrl,
                                .IsPlaylist = True, ' TuneIn links may be metafiles, aka playlists.
                                .MediaTypeRaw = Formats,
                                .MediaType = ParseMediaType(Formats, Name),
                                .Bitrate = SafeInt(OPML("bitrate"), 0),
                                .Listeners = -1,
                                .Genres = New List(Of String)(),
                                .Location = SafeStr(OPML("subtext")),
                                .Logo_Url = ImageUrl,
                                .Logo_Filename = BuildLogoFilename(Id, ImageUrl)
                            }

                            ' Each outline has its own Try, so a bad entry is logged and skipped
                            ' while parsing continues with the next one.
                            RadioStations.Add(Station)

                            If GenreId.Length > 0 Then
                                ' Stations without a genre_id get no entry and keep an empty
                                ' Genres list.
                                GenreIdByStation(Station) = GenreId
                            End If

                        Catch ex As Exception
                            Call modTS.Logging.DumpStringTofile(ex, "TuneIn::ParseStationsOPML::Error", "")
                        End Try

                    End If

                End While

            End Using

            ' Resolve genres in parallel, at most four requests at a time.
            Call ResolveGenresInParallel(GenreIdByStation)

            ' Zero stations counts as failure, so the caller does not cache the result.
            If RadioStations.Count = 0 Then
                Call Response.SetError("ParseStationsOPML: No stations", "", -1)
                Return False
            End If
            Call Response.SetOk("")
            Return True
        Catch ex As Exception
            Call Response.SetError("Error in function: ParseStationsOPML", ex.Message, -1)
            Return False
        End Try

    End Function

    ''' <summary>Fetch unique genre IDs in parallel and fill Station.Genres from GenreIdByStation.</summary>
    Private Sub ResolveGenresInParallel(ByVal GenreIdByStation As Dictionary(Of RadioStation, String))
        If GenreIdByStation.Count = 0 Then Exit Sub

        ' Unique genre ids, to ensure no re-fetching.
        Dim UniqueIds As String() = GenreIdByStation.Values.Distinct().ToArray()
        ' A concurrent dictionary is needed because the parallel bodies write to it at the same
        ' time.
        Dim Resolved As New ConcurrentDictionary(Of String, String)

        Try
            ' At most four ids are fetched at once, and each id has its own Try, so one failing
            ' fetch does not stop the others.
            Parallel.ForEach(UniqueIds, New ParallelOptions With {.MaxDegreeOfParallelism = 4}, Sub(id)
                                                                                                   Try
                                                                                                       Resolved(id) = ResolveGenreName(id)
                                                                                                   Catch
                                                                                                   End Try
                                                                                               End Sub)
        Catch
        End Try

        ' This runs on the calling thread after ForEach returns, so no Genres list is changed
        ' concurrently. For example, ids g1, g1 and g2 cause only two lookups.
        For Each Entry In GenreIdByStation
            Dim Resolvedname As String = ""
            Resolved.TryGetValue(Entry.Value, Resolvedname)
            ' When a lookup gave an empty name, the raw genre id is stored as the genre instead.
            Entry.Key.Genres.Add(If(Resolvedname.Length > 0, Resolvedname, Entry.Value))
        Next

    End Sub

    ''' <summary>Read a genre id from cache or fetch once on miss. Each miss is a single short OPML request.</summary>
    Private Function ResolveGenreName(ByVal Id As String) As String

        ' Names are cached for 365 days under a key derived from the id, and an empty name is
        ' never cached, so it is retried on the next call.
        Dim CacheId As String = CacheKey("GenreName", Id)
        Try
            Dim Hit As Object = ObjectCache.GetValue(CacheId)
            ' A missing entry or a cached value that is not a string falls through to a network
            ' fetch.
            If TypeOf Hit Is String Then Return CStr(Hit)
        Catch
        End Try

        Dim Name As String = FetchGenreTitle(Id)
        If Name.Length = 0 Then Return ""

        Try
            ObjectCache.Add(CacheId, Name, DateTimeOffset.Now.AddDays(365))
        Catch
        End Try

        Return Name
    End Function

    ''' <summary>One short browse OPML. Its first title is the genre display name.</summary>
    Private Function FetchGenreTitle(ByVal Id As String) As String
        Try
            Using Reader As XmlReader = OpenXmlUrl(TuneInBase & "Browse.ashx?id=" & System.Uri.EscapeDataString(Id), 15)
                While Reader.Read()
                    ' Only the first title element is read, and the function returns as soon as it
                    ' finds it.
                    If Reader.NodeType = XmlNodeType.Element AndAlso Reader.Name = "title" Then
                        Dim Title As String = Reader.ReadElementContentAsString().Trim()
                        ' An empty title or the generic "Browse" counts as no name, which makes
                        ' the caller keep the raw id.
                        If Title.Length = 0 OrElse String.Equals(Title, "Browse", StringComparison.OrdinalIgnoreCase) Then Return ""
                        Return Title
                    End If
                End While
            End Using
        Catch
        End Try
        Return ""
    End Function

End Class
