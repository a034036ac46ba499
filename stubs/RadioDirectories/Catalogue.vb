' Stand-in for the directories' station data and answers: one small station list, shown by each stand-in service in that service's own shape, filtered and sorted the way it does.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class Station
    Public Number As Integer
    Public Name As String
    Public Genres As String()
    Public Codec As String
    Public Bitrate As Integer
    Public Listeners As Integer
    Public Votes As Integer
    Public Clicks As Integer
    Public Trend As Integer
    Public Country As String
    Public CountryCode As String
    Public State As String
    Public Language As String
    Public NowPlaying As String
    Public Working As Boolean
    Public HasLogo As Boolean

    Public ReadOnly Property TuneInId As String
        Get
            Return "s" & (20000 + Number)
        End Get
    End Property
    Public ReadOnly Property ShoutCastId As String
        Get
            Return CStr(99000 + Number)
        End Get
    End Property
    Public ReadOnly Property Uuid As String
        Get
            ' The uuid is a fixed prefix plus the station number padded to twelve digits, so
            ' station 3 ends in 000000000003, whereas Radio Browser gives each station its own
            ' random uuid that does not come from a sequence number.
            Return "5e1f0c2a-7b3d-4e59-9a61-" & Number.ToString("D12")
        End Get
    End Property
    Public ReadOnly Property Tags As IEnumerable(Of String)
        Get
            Return Genres.Select(Function(G) G.ToLowerInvariant())
        End Get
    End Property
    Public ReadOnly Property Location As String
        Get
            Return If(State.Length > 0, State & ", " & Country, Country)
        End Get
    End Property
    'a stream on the host of the directory that lists it
    Public Function StreamUrl(Host As String) As String
        Return "http://" & Host & "/stream/" & Number
    End Function
End Class

Public Module Catalogue

    Public DevId As String = ""

    'the SHOUTcast genre tree: id, name, parent id (0 = primary)
    Private ReadOnly GenreTree As (Id As Integer, Name As String, Parent As Integer)() = {
        (1, "Rock", 0), (2, "Classic Rock", 1), (3, "Hard Rock", 1),
        (4, "Jazz", 0), (5, "Smooth Jazz", 4), (6, "Bebop", 4),
        (7, "Electronic", 0), (8, "House", 7), (9, "Trance", 7), (10, "Ambient", 7),
        (11, "Classical", 0), (12, "Opera", 11), (13, "Symphony", 11),
        (14, "Pop", 0), (15, "Top 40", 14),
        (16, "Talk", 0), (17, "News", 16),
        (18, "Country", 0)}

    'name | genres | codec | kbps | listeners | votes | clicks | trend | country | code | state | language | now playing | working | logo
    Private ReadOnly Table As String() = {
        "Harbour Rock Radio|Rock;Classic Rock|MP3|128|850|420|310|4|Netherlands|NL|Zeeland|dutch|Queen - Radio Ga Ga|1|1",
        "Granite Hard Rock FM|Rock;Hard Rock|MP3|192|320|150|90|-2|Germany|DE|Bavaria|german|AC/DC - Thunderstruck|1|1",
        "Rock Radio Archive|Rock|MP3|128|0|12|3|0|Belgium|BE||dutch||0|1",
        "Route 66 Classic Rock|Rock;Classic Rock|AAC|64|410|260|150|1|United States|US|Arizona|english|Eagles - Hotel California|1|1",
        "Garage Rock Radio|Rock|MP3|96|45|30|25|0|United Kingdom|GB|England|english|The Kinks - You Really Got Me|1|1",
        "Northern Rock Live|Rock;Hard Rock|OGG|160|150|75|60|2|Norway|NO||norwegian|Live from the club|1|1",
        "Blue Note Lounge Jazz|Jazz;Smooth Jazz|AAC|64|410|310|200|3|United States|US|Louisiana|english|Miles Davis - So What|1|1",
        "Bebop Corner Jazz|Jazz;Bebop|MP3|96|0|40|12|0|France|FR|Paris|french|Charlie Parker - Ornithology|1|1",
        "Jazz Radio Opus|Jazz|OPUS|96|130|90|40|1|Switzerland|CH|Zurich|german||1|1",
        "Midnight Smooth Jazz|Jazz;Smooth Jazz|MP3|128|640|380|290|5|Canada|CA|Ontario|english|Kenny G - Songbird|1|1",
        "Harbour Jazz Club|Jazz;Bebop|AAC|48|75|22|14|0|Netherlands|NL|North Holland|dutch|Thelonious Monk - Blue Monk|1|0",
        "Deep House Harbour|Electronic;House|MP3|320|1200|560|700|9|Netherlands|NL|South Holland|dutch|Deep house mix|1|1",
        "Trance Orbit|Electronic;Trance|AAC|128|640|300|410|2|Germany|DE|Berlin|german|Trance classics|1|1",
        "Ambient Drift|Electronic;Ambient|OGG|160|95|80|50|1|Iceland|IS||icelandic|Slow tides|1|1",
        "Club House Radio|Electronic;House|MP3|192|530|210|260|-1|Spain|ES|Ibiza|spanish|Sunset session|1|1",
        "Chill Ambient Waves|Electronic;Ambient|FLAC|900|60|45|20|0|Finland|FI||finnish|Northern lights|1|1",
        "Opera Gala Radio|Classical;Opera|FLAC|900|70|55|30|0|Italy|IT|Lombardy|italian|Verdi - La traviata|1|1",
        "Symphony Hall Classics|Classical;Symphony|MP3|256|530|240|180|1|Austria|AT|Vienna|german|Mahler - Symphony No. 5|1|1",
        "Pop Parade Top 40|Pop;Top 40|AAC|96|980|330|520|6|United Kingdom|GB|London|english|Chart hits|1|1",
        "City News Talk|Talk;News|MP3|48|210|60|90|0|Ireland|IE|Dublin|english|Morning news|1|0",
        "Prairie Country Radio|Country|MP3|128|300|120|100|1|United States|US|Texas|english|Johnny Cash - Ring of Fire|1|1"}

    Public ReadOnly Stations As List(Of Station) = Table.Select(Function(Row, Index) ParseRow(Row, Index + 1)).ToList()

    Private Function ParseRow(Row As String, Number As Integer) As Station
        Dim F As String() = Row.Split("|"c)
        Return New Station With {.Number = Number, .Name = F(0), .Genres = F(1).Split(";"c), .Codec = F(2),
            .Bitrate = CInt(F(3)), .Listeners = CInt(F(4)), .Votes = CInt(F(5)), .Clicks = CInt(F(6)), .Trend = CInt(F(7)),
            .Country = F(8), .CountryCode = F(9), .State = F(10), .Language = F(11), .NowPlaying = F(12),
            .Working = F(13) = "1", .HasLogo = F(14) = "1"}
    End Function

    Public Function Handle(Req As Request) As Answer
        If Req.Path.StartsWith("/logos/", StringComparison.Ordinal) Then Return Logo(Req.Path)
        If Req.Path.StartsWith("/stream/", StringComparison.Ordinal) Then Return Stream(Req.Path)
        Select Case True
            Case Req.Host = "opml.radiotime.com" : Return TuneIn.Handle(Req)
            Case Req.Host = "api.shoutcast.com" : Return ShoutCast.Handle(Req)
            Case Req.Host = "yp.shoutcast.com" : Return ShoutCast.TuneInPlaylist(Req)
            Case Req.Host.EndsWith("api.radio-browser.info", StringComparison.Ordinal) : Return RadioBrowser.Handle(Req)
        End Select
        Return Answer.NotFound()
    End Function

    Public Function Contains(Text As String, Part As String) As Boolean
        Return Text IsNot Nothing AndAlso Text.IndexOf(Part, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Function GenreId(Name As String) As Integer
        Return GenreTree.FirstOrDefault(Function(G) G.Name.Equals(Name, StringComparison.OrdinalIgnoreCase)).Id
    End Function

    Public Function Genres() As IEnumerable(Of (Id As Integer, Name As String, Parent As Integer))
        Return GenreTree
    End Function

    Private ReadOnly Logos As New Dictionary(Of Integer, Byte())

    'the logo file is named after any of a station's ids in the three directories; each is drawn
    'once, one at a time (GDI+ under Mono does not draw on several threads at once)
    Private Function Logo(Path As String) As Answer
        Dim Key As String = IO.Path.GetFileNameWithoutExtension(Path)
        Dim S As Station = Stations.FirstOrDefault(Function(X) X.HasLogo AndAlso (Key = X.TuneInId OrElse Key = X.ShoutCastId OrElse Key = X.Uuid))
        If S Is Nothing Then Return Answer.NotFound()
        SyncLock Logos
            If Not Logos.ContainsKey(S.Number) Then Logos(S.Number) = DrawLogo(S)
            Return New Answer With {.ContentType = "image/png", .Body = Logos(S.Number)}
        End SyncLock
    End Function

    Private Function DrawLogo(S As Station) As Byte()
        ' Each logo is drawn here rather than being an image the station supplied, as the real
        ' directories serve: a 64 by 64 PNG filled with a colour taken from the station number,
        ' with the first letters of up to two name words on top. Station 1, for example, gets the
        ' colour (67, 131, 29) and the letters "HR".
        Using Bmp As New Bitmap(64, 64)
            Using G As Graphics = Graphics.FromImage(Bmp)
                G.Clear(Color.FromArgb(255, (S.Number * 67) Mod 200, (S.Number * 131) Mod 200, (S.Number * 29) Mod 200))
                Dim Initials As String = String.Concat(S.Name.Split(" "c).Take(2).Select(Function(W) W(0)))
                Using F As New Font(FontFamily.GenericSansSerif, 20, FontStyle.Bold)
                    G.DrawString(Initials, F, Brushes.White, 6, 16)
                End Using
            End Using
            Using Ms As New MemoryStream()
                Bmp.Save(Ms, ImageFormat.Png)
                Return Ms.ToArray()
            End Using
        End Using
    End Function

    'an endless stream in the station's content type; MP3 stations send silent MPEG-1 Layer III
    'frames (128 kbps, 44.1 kHz, mono: 417 bytes, side information and main data all zero)
    Private Function Stream(Path As String) As Answer
        Dim Number As Integer
        If Not Integer.TryParse(IO.Path.GetFileName(Path), Number) OrElse Number < 1 OrElse Number > Stations.Count Then Return Answer.NotFound()
        Dim S As Station = Stations(Number - 1)
        Dim Frame(416) As Byte
        If S.Codec = "MP3" Then
            Frame(0) = &HFF : Frame(1) = &HFB : Frame(2) = &H90 : Frame(3) = &HC0
        End If
        Return New Answer With {.ContentType = ShoutCast.MimeOf(S.Codec), .Live = Frame}
    End Function

End Module
