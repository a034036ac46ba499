Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A small ICY radio server on 127.0.0.1: /stream loops data/tone.mp3 at its bitrate with
''' StreamTitle metadata every MetaInt bytes; /list.pls and /list.m3u name that stream.
''' </summary>
Public Class TestStreamServer
    Implements IDisposable

    ''' <summary>
    ''' The metadata interval equals BytesPerSecond, so each chunk holds one second of audio: 4000
    ''' bytes × 8 = 32 kbps.
    ''' </summary>
    Public Const MetaInt As Integer = 4000
    ' 32 kbps
    Private Const BytesPerSecond As Integer = 4000

    ''' <summary>
    ''' Port 0 lets the system choose a free port. Port reads back the port it chose.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' The file is read once in the constructor from the data folder beside the test assembly.
    ''' SendStream loops over it.
    ''' </summary>
    Private ReadOnly Mp3 As Byte() = File.ReadAllBytes(Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "data", "tone.mp3"))
    ''' <summary>
    ''' Dispose closes these sockets. The lock is needed because the accept thread adds to the list
    ''' while Dispose walks it.
    ''' </summary>
    Private ReadOnly Clients As New List(Of TcpClient)
    Private Closed As Boolean

    ''' <summary>The title changes after this many metadata blocks (a block is one second, the first three go out at once).</summary>
    Public Property TitleEvery As Integer = 3
    ''' <summary>When above 0, the connection is closed after this many audio bytes.</summary>
    Public Property DropAfter As Integer = 0
    ''' <summary>When above 0, the server stops sending (but keeps the connection) after this many audio bytes.</summary>
    Public Property StallAfter As Integer = 0
    ''' <summary>
    ''' Holds the raw header text of each request, in order of arrival, so tests can check what a
    ''' client sent.
    ''' </summary>
    Public ReadOnly Requests As New List(Of String)

    ''' <summary>
    ''' Start runs before the accept thread begins, so Port and Url are valid as soon as the
    ''' constructor returns.
    ''' </summary>
    Public Sub New()
        Listener.Start()
        Dim T As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        T.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Url(Optional PathPart As String = "/stream") As String
        Get
            Return "http://127.0.0.1:" & Port & PathPart
        End Get
    End Property

    ''' <summary>
    ''' TitleOf(0) is "Test Artist - Song 1".
    ''' </summary>
    Public Shared Function TitleOf(Index As Integer) As String
        Return "Test Artist - Song " & (Index + 1)
    End Function

    ''' <summary>
    ''' Each client gets its own background thread. When Dispose calls Listener.Stop,
    ''' AcceptTcpClient throws and the loop ends.
    ''' </summary>
    Private Sub AcceptLoop()
        Try
            While Not Closed
                Dim Client = Listener.AcceptTcpClient()
                SyncLock Clients
                    Clients.Add(Client)
                End SyncLock
                Dim T As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
                T.Start()
            End While
        Catch ex As Exception
            ' Listener stopped
        End Try
    End Sub

    Private Sub Serve(Client As TcpClient)
        Try
            Using Client
                Dim Net = Client.GetStream()
                Dim Request As New StringBuilder
                While Not Request.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim B = Net.ReadByte()
                    If B < 0 Then Return
                    Request.Append(ChrW(B))
                End While
                SyncLock Requests
                    Requests.Add(Request.ToString())
                End SyncLock
                ' For the request line "GET /stream HTTP/1.0" the second token is "/stream". A
                ' query string would make the path fall to the 404 case.
                Dim Target As String = Request.ToString().Split(" "c)(1)
                Select Case Target
                    Case "/list.pls"
                        ' The second entry names port 1, where this server does not listen.
                        Reply(Net, "HTTP/1.0 200 OK", "audio/x-scpls", "[playlist]" & vbLf & "NumberOfEntries=2" & vbLf & "File1=" & Url() & vbLf & "Title1=Test Radio" & vbLf & "Length1=-1" & vbLf & "File2=http://127.0.0.1:1/none" & vbLf & "Version=2" & vbLf)
                    Case "/list.m3u"
                        Reply(Net, "HTTP/1.0 200 OK", "audio/x-mpegurl", "#EXTM3U" & vbLf & "#EXTINF:-1,Test Radio" & vbLf & Url() & vbLf)
                    Case "/stream"
                        ' Metadata is sent only when the client's headers contain "Icy-MetaData:
                        ' 1". The headers are lower-cased first, so the match ignores case.
                        SendStream(Net, Request.ToString().ToLowerInvariant().Contains("icy-metadata: 1"))
                    Case Else
                        Reply(Net, "HTTP/1.0 404 Not Found", "text/plain", "not found")
                End Select
            End Using
        Catch ex As Exception
            ' Client went away
        End Try
    End Sub

    Private Shared Sub Reply(Net As NetworkStream, Status As String, Type As String, Body As String)
        Dim Bytes = Encoding.UTF8.GetBytes(Body)
        ' Content-Length counts the UTF-8 bytes of the body, not its characters.
        Dim Head = Encoding.ASCII.GetBytes(Status & vbCrLf & "Content-Type: " & Type & vbCrLf & "Content-Length: " & Bytes.Length & vbCrLf & vbCrLf)
        Net.Write(Head, 0, Head.Length)
        Net.Write(Bytes, 0, Bytes.Length)
    End Sub

    Private Sub SendStream(Net As NetworkStream, WithMeta As Boolean)
        Dim Head As String = "ICY 200 OK" & vbCrLf &
            "icy-name: Test Radio" & vbCrLf &
            "icy-genre: Testing" & vbCrLf &
            "icy-url: http://127.0.0.1/" & vbCrLf &
            "icy-br: 32" & vbCrLf &
            "content-type: audio/mpeg" & vbCrLf &
            "Server: TestStreamServer/1.0" & vbCrLf &
            If(WithMeta, "icy-metaint: " & MetaInt & vbCrLf, "") & vbCrLf
        Dim HeadBytes = Encoding.ASCII.GetBytes(Head)
        Net.Write(HeadBytes, 0, HeadBytes.Length)

        ' Sent counts audio bytes only. Metadata blocks are not included, so DropAfter and
        ' StallAfter count audio only.
        Dim Sent As Long = 0
        Dim Block As Integer = 0
        Dim Watch = Stopwatch.StartNew()
        Dim Chunk(MetaInt - 1) As Byte
        While Not Closed
            ' Bytes are taken from position Sent mod the file length, so the file wraps around.
            ' With a 10000-byte file, the third chunk (Sent = 8000) takes bytes 8000–9999 and then
            ' 0–1999.
            For i As Integer = 0 To Chunk.Length - 1
                Chunk(i) = Mp3(CInt((Sent + i) Mod Mp3.Length))
            Next
            ' The limits are checked only between chunks. With DropAfter = 5000, two chunks (8000
            ' bytes) go out, then Return leaves the Using block and the connection closes.
            If DropAfter > 0 AndAlso Sent >= DropAfter Then Return
            ' The connection stays open without data until Dispose sets Closed. The flag is
            ' checked every 50 ms.
            If StallAfter > 0 AndAlso Sent >= StallAfter Then
                While Not Closed
                    Thread.Sleep(50)
                End While
                Return
            End If
            Net.Write(Chunk, 0, Chunk.Length)
            Sent += Chunk.Length
            If WithMeta Then
                ' With TitleEvery = 3, blocks 0–2 carry "Song 1" and blocks 3–5 carry "Song 2".
                Dim Meta = Encoding.UTF8.GetBytes("StreamTitle='" & TitleOf(Block \ TitleEvery) & "';StreamUrl='';")
                ' The ICY length byte counts 16-byte units, rounded up. The title of block 0 is 48
                ' bytes, so Len is 3. Padded has Len*16+1 = 49 elements: one length byte and 48
                ' bytes of text, with zero padding when the text is shorter.
                Dim Len As Integer = (Meta.Length + 15) \ 16
                Dim Padded(Len * 16) As Byte
                Padded(0) = CByte(Len)
                Array.Copy(Meta, 0, Padded, 1, Meta.Length)
                Net.Write(Padded, 0, Padded.Length)
            End If
            Block += 1
            ' Three seconds go out at once, then the stream keeps its bitrate.
            Dim Due As Long = (Sent - 2 * BytesPerSecond) * 1000 \ BytesPerSecond
            If Due > Watch.ElapsedMilliseconds Then Thread.Sleep(CInt(Due - Watch.ElapsedMilliseconds))
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closed is set first so the send loops stop. Listener.Stop ends the accept loop. Closing
        ' the clients makes any blocked Write throw, and Serve catches that.
        Closed = True
        Listener.Stop()
        SyncLock Clients
            For Each C In Clients
                Try
                    C.Close()
                Catch
                End Try
            Next
        End SyncLock
    End Sub
End Class
