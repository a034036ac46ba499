' Searches the TuneIn OPML directory and turns the XML reply into Radio objects.
' GetStationsByKeyword builds a search URL and hands it to ParseStationsOPML. That method streams
' the XML, collects audio outline entries that come after the body element into the shared
' RadioStations list, and stores a non-empty result in a file-backed cache for one day. Failures
' are written to the shared Response object, read through GetLastResponse, instead of being
' thrown. Every search clears and returns the same list instance, so a caller's earlier result
' changes on the next search.
Imports System.Xml, Newtonsoft.Json.JsonConvert, System.IO, System.Net, System.Runtime.Caching, System.Runtime.Serialization.Formatters.Binary, System.Collections.Specialized

Public Class TuneInDirectory
    Public Class ResponseClass
        Public StatusText, StatusTextExt As String
        Public StatusCode As Integer
    End Class

    <Serializable()>
    Public Class Radio
        Public Id, MediaType, Name As String
        Public Title, TuneIn, Logo_Url, Logo_Filename As String
        Public Bitrate As Integer
        ''' <summary>
        ''' Declared with two slots, but ParseStationsOPML replaces it with a one-element array.
        ''' </summary>
        Public Genre(1) As String
    End Class

    Public Enum TuneInMediaType
        All
        MP3
        AAC
    End Enum

    ''' <summary>
    ''' Filled in whenever a check or parse fails, with StatusCode -1 for local errors.
    ''' </summary>
    Private Protected Response As New ResponseClass
    Private Protected RadioStations As New List(Of Radio)
    ''' <summary>
    ''' Set one day ahead after each successful parse and used as the cache entry's absolute expiry.
    ''' </summary>
    Private LastCacheExpireTimeUTC As DateTimeOffset
    Private Protected TuneInBase As String = "http://opml.radiotime.com/"
    ''' <summary>
    ''' Cache files live in a FileCache folder beside the executable. ObjectBinder binds stored
    ''' types to this assembly when they are read back.
    ''' </summary>
    Private Protected ObjectCache As New FileCache(IO.Path.Combine(Application.StartupPath, "FileCache"), New ObjectBinder(), False)

    Public ReadOnly Property GetLastResponse As ResponseClass
        Get
            Return Response
        End Get
    End Property

    Public ReadOnly Property LastCacheExpire As DateTimeOffset
        Get
            Return LastCacheExpireTimeUTC
        End Get
    End Property

    Private Function CheckResponseOPML(ResponseObj As XmlReader) As Boolean
        Try   ' statusCode > https://forums.shoutcast.com/forumdisplay.php?30-Directory-API
            ' Item returns Nothing for a missing attribute, so ToString throws and the catch
            ' records StatusCode -1.
            Response.StatusText = ResponseObj.Item("statusText").ToString
            Response.StatusTextExt = If(ResponseObj.Item("statusText") Is Nothing, "", ResponseObj.Item("statusText").ToString)
            ' The attribute string is converted implicitly; a non-numeric value throws into the
            ' same catch.
            Response.StatusCode = ResponseObj.Item("statusCode")
            Select Case Response.StatusCode
                Case 200 : Return True ' Ok!
                Case 440 : MessageBox.Show("The DevId is invalid, please let the developer notice", "Shoutcast Reponse error", MessageBoxButtons.OK, MessageBoxIcon.Error) : Return False
                Case Else : MessageBox.Show(Response.StatusText, "Shoutcast Reponse error: " & Response.StatusCode, MessageBoxButtons.OK, MessageBoxIcon.Error) : Return False
            End Select
        Catch ex As Exception
            Response.StatusText = "Error in function: CheckResponse"
            Response.StatusTextExt = ex.Message
            Response.StatusCode = -1
            Return False
        End Try
    End Function

    Private Function ParseStationsOPML(XMLuri As String, Cachename As String) As Boolean
        Dim reader As XmlReader = Nothing
        Try
            ' B stays False until the first element named body. Outlines before it are ignored,
            ' and reaching it clears the list.
            Dim B As Boolean = False : reader = XmlReader.Create(XMLuri)
            While reader.Read
                If Not B Then
                    If reader.Name = "body" Then : B = True : RadioStations.Clear() : Else : B = False : End If
                ElseIf reader.Name = "outline" AndAlso reader.Item("type") = "audio" Then
                    Try
                        With RadioStations
                            ' Logo_Filename is guide_id plus four characters from the last dot of
                            ' the image URL, so "s123" with ".../logo.png" gives "s123.png". A
                            ' shorter tail makes Substring throw, and that station is skipped.
                            .Add(New Radio With {.Id = reader.Item("guide_id"), .MediaType = StreamMediaType(reader.Item("formats")), .Title = reader.Item("current_track"), .Name = reader.Item("text"), .TuneIn = reader.Item("URL"), .Logo_Url = reader.Item("image"),
                                 .Logo_Filename = If(reader.Item("image") Is Nothing, "", reader.Item("guide_id") & reader.Item("image").Substring(reader.Item("image").LastIndexOf("."), 4)), .Bitrate = reader.Item("bitrate"), .Genre = {GenreIdToGenre(reader.Item("genre_id"))}})
                        End With
                    Catch ex As Exception
                        ' A bad entry is logged and skipped while the rest of the stream is still
                        ' read.
                        Logging.DumpStringTofile(ex, "TuneIn::ParseStationsOPML::Error", "")
                    End Try
                End If
            End While
            ' Setting reader to Nothing stops the Finally block from closing it a second time.
            reader.Close() : reader = Nothing
            ' An empty result counts as failure and is not cached.
            If RadioStations.Count > 0 Then
                LastCacheExpireTimeUTC = DateTimeOffset.Now.AddDays(1)
                ObjectCache.Add(Cachename, RadioStations, New CacheItemPolicy With {.AbsoluteExpiration = LastCacheExpireTimeUTC})
                Return True
            Else
                Response.StatusText = "ParseStationsOPML: No stations"
                Response.StatusTextExt = ""
                Response.StatusCode = -1
            End If
        Catch ex As Exception
            Response.StatusText = "Error in function: ParseStationsOPML"
            Response.StatusTextExt = ex.Message
            Response.StatusCode = -1
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
        ' Reached both after "No stations" and after an exception.
        Return False
    End Function

    Public Sub FlushCache()
        If MessageBox.Show("Will you rely flush the cache and start over?", "Cache Flush", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = vbYes Then ObjectCache.Clear()
    End Sub

    Private Function GenreIdToGenre(Id As String) As String
        ' Always empty, so every station's Genre holds one empty string.
        Return ""
    End Function

    Private Function StreamMediaType(MediaType As String) As String
        If MediaType Is Nothing Then
            Return ""
        Else
            ' Matching is case-insensitive, so "MP3" maps to "audio/mpeg".
            Select Case MediaType.ToLower
                Case "aac" : Return "audio/aacp"
                Case "mp3" : Return "audio/mpeg"
                Case "ogg" : Return "audio/ogg"
                Case "flac" : Return "audio/flac"
                Case "opus" : Return "audio/opus"
                ' Implicit conversion turns this into the string "-1" for unrecognised formats.
                Case Else : Return -1
            End Select
        End If
    End Function

    Public Function ReturnTuneInMedia(MediaType As String, Optional StationName As String = "") As TuneInMediaType
        ' Nothing gives All without looking at the station name.
        If MediaType Is Nothing Then : Return TuneInMediaType.All
        Else
            Select Case MediaType.ToLower
                Case "audio/aacp" : Return TuneInMediaType.AAC
                Case "audio/mpeg" : Return TuneInMediaType.MP3
                ' Any other type falls back to the name. For example, "-1" with "Jazz AAC+" gives
                ' AAC.
                Case Else : If StationName.ToLower.IndexOf("aac") >= 0 Then Return TuneInMediaType.AAC Else Return TuneInMediaType.All
            End Select
        End If
    End Function

    Public Function GetStationsByKeyword(Keyword As String, Optional BitRate As Integer = 0) As List(Of Radio)
        RadioStations.Clear()
        ' The key joins bitrate and keyword, so BitRate 128 and "jazz" give
        ' "StationsSearchKeyword_128jazz".
        Dim KeyCash As String = "StationsSearchKeyword_" & BitRate.ToString & Keyword
        Try
            ' The keyword is URL-encoded. The shared list is returned whether or not parsing
            ' succeeds, and on failure the reason is in GetLastResponse.
            If Not ParseStationsOPML(TuneInBase & "Search.ashx?query=" & WebUtility.UrlEncode(Keyword), KeyCash) Then Return RadioStations
        Catch : End Try
        Return RadioStations
    End Function
End Class
