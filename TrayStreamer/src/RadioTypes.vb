''' <summary>
''' Shared data model:
'''   RadioStation      — station record used by the directory clients
'''   RadioGenre        — genre/style node from a directory's tree
'''   DirectoryResponse — status result returned by the directory clients
''' </summary>

#Region " RadioStation "

''' <summary>
''' Three plain data classes used by the directory clients. RadioStation holds one station, with
''' every field given a default value, and derives an alias, a genre array, a first genre, a
''' duplicate key and a display string from those fields. RadioGenre is a flat tree node that points
''' to its parent by Id. DirectoryResponse carries a status code and two texts, and IsOk treats both
''' 200 and the initial 0 as success. SetOk and SetError each overwrite all three fields together.
''' </summary>
<Serializable>
Public Class RadioStation
    Public Source As RadioSource = RadioSource.Unknown
    Public Id As String = ""
    Public Name As String = ""
    Public Title As String = ""
    Public Stream As String = ""
    Public IsPlaylist As Boolean = False
    Public MediaType As RadioMediaType = RadioMediaType.Unknown
    Public MediaTypeRaw As String = ""
    Public Bitrate As Integer = 0
    ''' <summary>
    ''' Starts at -1 rather than 0, so 0 can be stored as a real listener count.
    ''' </summary>
    Public Listeners As Integer = -1
    Public Genres As New List(Of String)
    Public Location As String = ""
    Public HomePage As String = ""
    Public Logo_Url As String = ""
    Public Logo_Filename As String = ""

    ''' <summary>Alias for Stream (stream URL).</summary>
    ReadOnly Property TuneIn As String
        Get
            Return Stream
        End Get
    End Property

    ReadOnly Property Genre As String()
        Get
            ' A Nothing list yields a one-element array holding an empty string, not an empty
            ' array, while an empty list yields an empty array.
            Return If(Genres Is Nothing, {""}, Genres.ToArray())
        End Get
    End Property

    ReadOnly Property MainGenre As String
        Get
            ' Gives an empty string for a Nothing or empty list, otherwise the first genre added.
            Return If(Genres Is Nothing OrElse Genres.Count = 0, "", Genres(0))
        End Get
    End Property

    ''' <summary>Normalised name + bitrate for duplicate detection.</summary>
    ReadOnly Property MatchKey As String
        Get
            ' Lower-cases and trims the name and strips spaces, hyphens and dots, then appends the
            ' bitrate; e.g. "Radio-One FM" at 128 gives "radioonefm|128", so the same name at
            ' another bitrate is not a duplicate.
            Return If(Name, "").ToLowerInvariant().Trim().
                   Replace(" ", "").Replace("-", "").Replace(".", "") & "|" & Bitrate.ToString()
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Bitrate 0 or below omits the kbps part, e.g. "Jazz (128kbps) [Unknown]" versus "Jazz
        ' [Unknown]".
        Return Name & If(Bitrate > 0, " (" & Bitrate & "kbps)", "") & " [" & Source.ToString() & "]"
    End Function
End Class

#End Region

#Region " RadioGenre "

'' ── RadioGenre ───────────────────────────────────────────────────────────────
<Serializable>
Public Class RadioGenre
    Public Source As RadioSource = RadioSource.Unknown
    Public Id As String = ""
    Public Name As String = ""
    Public ParentId As String = ""  ' "" = top-level node
    Public HasChildren As Boolean = False  ' true = has sub-entries

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class

#End Region

#Region " DirectoryResponse "

Public Class DirectoryResponse

    '' StatusCode=200 (or 0 = not set) signals success. Any other value is an error code.
    '' Newly-created instances start at 0.
    Public StatusText As String = ""
    Public StatusTextExt As String = ""
    Public StatusCode As Integer = 0

    Public ReadOnly Property IsOk As Boolean
        Get
            Return StatusCode = 200 OrElse StatusCode = 0
        End Get
    End Property

    Public Sub SetOk(Optional Text As String = "")
        StatusText = Text
        StatusTextExt = ""
        StatusCode = 200
    End Sub

    ''' <summary>
    ''' The default Code of -1 makes IsOk false, but passing 0 or 200 here would still read as OK.
    ''' </summary>
    Public Sub SetError(Text As String, Optional Ext As String = "",
                        Optional Code As Integer = -1)
        StatusText = Text
        StatusTextExt = Ext
        StatusCode = Code
    End Sub

    Public Overrides Function ToString() As String
        ' An empty StatusTextExt drops the " - " suffix, e.g. "-1: Timeout" versus "-1: Timeout -
        ' retry later".
        Return StatusCode.ToString() & ": " & StatusText &
               If(StatusTextExt = "", "", " - " & StatusTextExt)
    End Function

End Class

#End Region
