' Searches the radio-browser.info directory for stations by name and turns its XML answer into
' Radio records. GetStationsByKeyword builds the query URL and a cache key. ParseStationsXML
' streams the response into the shared RadioStations list, stores that list in a file-backed cache
' for one day, and records failures in Response, which GetLastResponse exposes.
' ReturnRadioBrowserMedia maps codec strings to the media enum, and FlushCache clears the cache
' after the user confirms.
Imports System.IO
Imports System.Runtime.Caching
Public Class RadioBrowserDirectory
    Public Enum RadioBrowserMediaType
        None = 0
        MP3 = 1
        AAC = 2
        OGG = 3
    End Enum

    <Serializable>
    Public Class Radio
        Public Id As String
        Public MediaType As String
        Public Name As String
        Public Title As String
        Public Stream As String
        Public Logo_Url As String
        Public Logo_Filename As String
        Public Bitrate As Integer
        Public Genre(10) As String
        Public Location As String
    End Class
    Public Class ResponseClass
        Public StatusText As String
        Public StatusTextExt As String
        Public StatusCode As Integer
    End Class
    ''' <summary>
    ''' Holds the status of the last failed ParseStationsXML call: StatusCode -1 for an empty
    ''' result, or the exception's HResult on an error; a successful parse leaves it unchanged.
    ''' </summary>
    Private Protected Response As New ResponseClass
    ''' <summary>
    ''' Shared by every search: each call clears and refills this same list and returns it, so a
    ''' list handed to a caller is emptied by the next search.
    ''' </summary>
    Private Protected RadioStations As New List(Of Radio)
    Private LastCacheExpireTimeUTC As DateTimeOffset
    Private Protected RadioBrowserBase As String = "api.radio-browser.info"
    ''' <summary>
    ''' Stores entries in a FileCache folder beside the executable, using ObjectBinder.
    ''' </summary>
    Private Protected ObjectCache As New FileCache(Path.Combine(Application.StartupPath, "FileCache"), New ObjectBinder)
    Public ReadOnly Property GetLastResponse() As ResponseClass
        Get
            Return Response
        End Get
    End Property
    Public ReadOnly Property LastCacheExpire As DateTimeOffset
        Get
            Return LastCacheExpireTimeUTC
        End Get
    End Property
    Public Sub FlushCache()
        If MessageBox.Show("Will you rely flush the cache and start over?", "Cache Flush", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ObjectCache.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Recognises only the MIME strings audio/aacp and audio/mpeg, ignoring case; any other value
    ''' falls back to the station name, and a null MediaType gives None.
    ''' </summary>
    Public Function ReturnRadioBrowserMedia(MediaType As String, Optional StationName As String = "") As RadioBrowserMediaType
        If MediaType Is Nothing Then
            Return RadioBrowserMediaType.None
        End If
        Select Case MediaType.ToLower
            Case "audio/aacp"
                Return RadioBrowserMediaType.AAC
            Case "audio/mpeg"
                Return RadioBrowserMediaType.MP3
            Case Else
                ' A match anywhere in the name, including the first character, gives AAC.
                If StationName.ToLower.IndexOf("aac") > -1 Then
                    Return RadioBrowserMediaType.AAC
                Else
                    Return RadioBrowserMediaType.None
                End If
        End Select

    End Function
    Public Function GetStationsByKeyword(Keyword As String, Optional BitRate As Integer = 0) As List(Of Radio)
        RadioStations.Clear()
        ' The key joins bitrate and keyword, so BitRate 128 and "jazz" give
        ' "StationsSearchKeyword_128jazz"; BitRate changes only this key, not the query.
        Dim Cachename As String = "StationsSearchKeyword_" & BitRate.ToString & Keyword
        Try
            ' The keyword is percent-encoded with spaces turned into +, so "smooth jazz" requests
            ' .../byname/smooth+jazz. On failure or when no stations are found, the list is still
            ' returned, and the details are in GetLastResponse.
            If Not ParseStationsXML("http://nl1." & RadioBrowserBase & "/xml/stations/byname/" & Uri.EscapeDataString(Keyword).Replace("%20", "+"), Cachename) Then Return RadioStations
        Catch ex As Exception

        End Try
        Return RadioStations

    End Function

    Private Function ParseStationsXML(XMLuri As String, Cachename As String) As Boolean
        Dim reader As System.Xml.XmlReader = Nothing
        Try
            Dim ResultOK As Boolean = False
            reader = System.Xml.XmlReader.Create(XMLuri)
            While reader.Read()
                ' Nodes are ignored until one named result is read; after that, each station start
                ' element becomes a Radio built from its attributes.
                If ResultOK = False Then
                    If reader.Name = "result" Then
                        ResultOK = True
                        RadioStations.Clear()
                    Else
                        ResultOK = False
                    End If
                Else
                    If reader.Name = "station" AndAlso reader.IsStartElement Then
                        Dim MediaType As String = reader("codec").ToString
                        Dim LogoFilename As String = ""
                        ' The logo file name is the station uuid plus the four characters starting
                        ' at the favicon's last dot, so uuid abc and ".../logo.jpeg" give
                        ' "abc.jpe"; an extension shorter than three letters leaves it empty.
                        If reader("favicon") IsNot Nothing AndAlso reader("favicon").LastIndexOf(".") > -1 AndAlso reader("favicon").Length - reader("favicon").LastIndexOf(".") >= 4 Then
                            LogoFilename = reader("stationuuid") & reader("favicon").Substring(reader("favicon").LastIndexOf("."), 4)
                        End If
                        ' CInt on the bitrate attribute throws when the attribute is missing or
                        ' not numeric, which ends the whole parse in the catch block. Inside the
                        ' initializer, .Genre refers to the new Radio's own field, so MaxGenres is
                        ' 11.
                        RadioStations.Add(New Radio With {
                                                        .Id = reader("stationuuid"),
                                                        .Bitrate = CInt(reader("bitrate")),
                                                        .MediaType = MediaType,
                                                        .Title = "",
                                                        .Name = reader("name"),
                                                        .Stream = reader("url"),
                                                        .Logo_Url = reader("favicon"),
                                                        .Logo_Filename = LogoFilename,
                                                        .Location = reader("location"),
                                                        .Genre = LoadGenreFromXML(reader("tags"), .Genre.Length)
                                                        })
                    End If
                End If
            End While
            ' Setting reader to Nothing after closing it keeps the Finally block from closing it a
            ' second time.
            reader.Close()
            reader = Nothing

            If RadioStations.Count > 0 Then
                ' Entries expire one day after a successful parse, and LastCacheExpire reports
                ' that moment.
                LastCacheExpireTimeUTC = DateTimeOffset.Now.AddDays(1)
                ObjectCache.Add(Cachename, RadioStations, New CacheItemPolicy With {.AbsoluteExpiration = LastCacheExpireTimeUTC})
                Return True
            Else
                Response.StatusText = "ParseStationsXML: No stations"
                Response.StatusTextExt = ""
                Response.StatusCode = -1
                Return False
            End If
        Catch ex As Exception
            Response.StatusText = "Error in function: ParseStationsXML"
            Response.StatusTextExt = ex.Message
            Response.StatusCode = ex.HResult
            Return False
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try


    End Function
    Private Function LoadGenreFromXML(Tags As String, MaxGenres As Integer) As String()
        ' The array has MaxGenres + 1 slots, while Split yields at most MaxGenres parts, the last
        ' of which holds the rest of the string. Copying stops at the first index past the parts
        ' through the swallowed exception, so "jazz,blues" gives jazz, blues and then Nothing in
        ' the remaining slots.
        Dim Genre(MaxGenres) As String
        Try
            Dim genreList() As String = Split(Tags, ",", MaxGenres)
            For i = 0 To Genre.Count - 1
                Genre(i) = genreList(i)
            Next
        Catch ex As Exception

        End Try
        Return Genre
    End Function

End Class
