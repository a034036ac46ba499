Imports System.IO
Imports System.Text.Json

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
    ''' -1 means the listener count is unknown, which is different from 0 listeners.
    ''' </summary>
    Public Listeners As Integer = -1
    Public Genres As New List(Of String)
    Public Location As String = ""
    Public HomePage As String = ""
    Public Logo_Url As String = ""
    Public Logo_Filename As String = ""

    ''' <summary>
    ''' TuneIn = Stream address to open.
    ''' </summary>
    Public ReadOnly Property TuneIn As String
        Get
            Return Stream
        End Get
    End Property

    ''' <summary>
    ''' Complete list of all genres; a single "" if the list is missing.
    ''' </summary>
    Public ReadOnly Property Genre As String()
        Get
            ' A missing list gives {""}, but an empty list gives an empty array.
            If Genres Is Nothing Then Return {""}
            Return Genres.ToArray
        End Get
    End Property

    ''' <summary>
    ''' The first genre, empty string if there is none.
    ''' </summary>
    Public ReadOnly Property MainGenre As String
        Get
            If Genres Is Nothing OrElse Genres.Count = 0 Then Return ""
            Return Genres(0)
        End Get
    End Property

    ''' <summary>
    ''' Matchkey for sorting out doubles (name and bitrate).
    ''' </summary>
    Public ReadOnly Property MatchKey As String
        Get
            ' Example: "Radio-One FM." at 128 gives "radioonefm|128". The same name at another
            ' bitrate stays a separate key.
            Return If(Name, "").ToLowerInvariant.Trim.Replace(" ", "").Replace("-", "").Replace(".", "") & "|" & Bitrate.ToString
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' A bitrate of 0 is left out, for example "Name [RadioBrowser]".
        Return Name & If(Bitrate > 0, " (" & Bitrate & "kbps)", "") & " [" & Source.ToString & "]"
    End Function
End Class
