' Stand-in for the three online radio directories of the station search: TuneIn's OPML service (opml.radiotime.com), the SHOUTcast directory (api.shoutcast.com, yp.shoutcast.com) and radio-browser (all.api.radio-browser.info and its nodes). It answers on 127.0.0.1, plain HTTP on port 80 and HTTPS on port 443, from its own station list (Catalogue.vb); the host names reach it through /etc/hosts (setup.sh).
'
'   mono RadioDirectories.exe [--pfx server.pfx] [--http 80] [--https 443] [--devid key] [--stdin]
'
' Prints "READY" once it listens, then one line per request. With --devid only that SHOUTcast
' developer id is accepted (else any non-empty one). With --stdin it ends when its standard input
' closes, so a parent process can stop it.
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

Module Program

    Public Const DefaultPfx As String = "/var/tmp/ts-radiodirectories/server.pfx"

    Private ReadOnly OutLock As New Object
    Private Certificate As X509Certificate2

    Function Main(Args As String()) As Integer
        Dim Pfx As String = DefaultPfx
        Dim HttpPort As Integer = 80
        Dim HttpsPort As Integer = 443
        Dim WatchStdin As Boolean = False
        For I As Integer = 0 To Args.Length - 1
            Select Case Args(I)
                Case "--pfx" : I += 1 : Pfx = Args(I)
                Case "--http" : I += 1 : HttpPort = CInt(Args(I))
                Case "--https" : I += 1 : HttpsPort = CInt(Args(I))
                Case "--devid" : I += 1 : Catalogue.DevId = Args(I)
                Case "--stdin" : WatchStdin = True
                Case Else
                    Console.Error.WriteLine("unknown argument " & Args(I))
                    Return 2
            End Select
        Next
        If Not File.Exists(Pfx) Then
            Console.Error.WriteLine("no certificate " & Pfx & ": run stubs/RadioDirectories/setup.sh first")
            Return 2
        End If
        Certificate = New X509Certificate2(Pfx, "", X509KeyStorageFlags.Exportable)

        Dim Listeners As New List(Of TcpListener)
        For Each Entry In {Tuple.Create(HttpPort, False), Tuple.Create(HttpsPort, True)}
            Dim Listener As New TcpListener(IPAddress.Loopback, Entry.Item1)
            Listener.Start()
            Listeners.Add(Listener)
            Dim Secure As Boolean = Entry.Item2
            Dim T As New Thread(Sub() AcceptLoop(Listener, Secure)) With {.IsBackground = True}
            T.Start()
        Next
        Say("READY")

        If WatchStdin Then
            While Console.In.ReadLine() IsNot Nothing
            End While
        Else
            Thread.Sleep(Timeout.Infinite)
        End If
        For Each Listener In Listeners
            Listener.Stop()
        Next
        Return 0
    End Function

    Friend Sub Say(Line As String)
        SyncLock OutLock
            Console.Out.WriteLine(Line)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Private Sub AcceptLoop(Listener As TcpListener, Secure As Boolean)
        Do
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            'a thread of its own, as a listener may stay for hours
            Dim T As New Thread(Sub() Serve(Client, Secure)) With {.IsBackground = True}
            T.Start()
        Loop
    End Sub

    'one request per connection, answered with Connection: close
    Private Sub Serve(Client As TcpClient, Secure As Boolean)
        Using Client
            Try
                Client.ReceiveTimeout = 10000
                Dim Stream As Stream = Client.GetStream()
                If Secure Then
                    Dim Ssl As New SslStream(Stream, False)
                    Ssl.AuthenticateAsServer(Certificate, False, SslProtocols.Tls12, False)
                    Stream = Ssl
                End If
                Dim Req As Request = Request.Read(Stream)
                If Req Is Nothing Then Return
                Dim Ans As Answer = Catalogue.Handle(Req)
                Say(Ans.Status & " " & If(Secure, "https://", "http://") & Req.Host & Req.Target)
                Dim Head As String = "HTTP/1.1 " & Ans.Status & " " & If(Ans.Status = 200, "OK", "Error") & vbCrLf &
                                     "Content-Type: " & Ans.ContentType & vbCrLf &
                                     If(Ans.Live Is Nothing, "Content-Length: " & Ans.Body.Length & vbCrLf, "") &
                                     "Connection: close" & vbCrLf & vbCrLf
                Dim HeadBytes As Byte() = Encoding.ASCII.GetBytes(Head)
                Stream.Write(HeadBytes, 0, HeadBytes.Length)
                If Req.Method = "HEAD" Then Return
                Stream.Write(Ans.Body, 0, Ans.Body.Length)
                Stream.Flush()
                If Ans.Live IsNot Nothing Then Broadcast(Stream, Ans.Live)
            Catch ex As Exception
                Say("ERROR " & ex.Message)
            End Try
        End Using
    End Sub

    'a live stream: a burst of two seconds, then one frame each 26 ms (1152 samples at 44.1 kHz)
    'until the listener hangs up
    Private Sub Broadcast(Stream As Stream, Frame As Byte())
        Try
            For I As Integer = 1 To 76
                Stream.Write(Frame, 0, Frame.Length)
            Next
            Do
                Stream.Write(Frame, 0, Frame.Length)
                Stream.Flush()
                Thread.Sleep(26)
            Loop
        Catch ex As IOException
        End Try
    End Sub

End Module

Public Class Request
    Public Method As String = ""
    Public Target As String = ""
    Public Path As String = ""
    Public Host As String = ""
    Public UserAgent As String = ""
    Public ReadOnly Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Function Q(Name As String) As String
        Dim Value As String = Nothing
        Return If(Query.TryGetValue(Name, Value), Value, "")
    End Function

    Public Shared Function Read(Stream As Stream) As Request
        'the head ends with an empty line; a GET has no body
        Dim Head As New List(Of Byte)
        Do
            Dim B As Integer = Stream.ReadByte()
            If B < 0 Then Return Nothing
            Head.Add(CByte(B))
            Dim N As Integer = Head.Count
            If N >= 4 AndAlso Head(N - 4) = 13 AndAlso Head(N - 3) = 10 AndAlso Head(N - 2) = 13 AndAlso Head(N - 1) = 10 Then Exit Do
            If N > 65536 Then Return Nothing
        Loop
        Dim Lines As String() = Encoding.ASCII.GetString(Head.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim First As String() = Lines(0).Split(" "c)
        If First.Length < 2 Then Return Nothing
        Dim R As New Request With {.Method = First(0).ToUpperInvariant(), .Target = First(1)}
        For Each Line In Lines.Skip(1)
            Dim Colon As Integer = Line.IndexOf(":"c)
            If Colon <= 0 Then Continue For
            Dim Name As String = Line.Substring(0, Colon).Trim()
            Dim Value As String = Line.Substring(Colon + 1).Trim()
            If Name.Equals("Host", StringComparison.OrdinalIgnoreCase) Then
                R.Host = Value.Split(":"c)(0).ToLowerInvariant()
            ElseIf Name.Equals("User-Agent", StringComparison.OrdinalIgnoreCase) Then
                R.UserAgent = Value
            End If
        Next
        Dim Mark As Integer = R.Target.IndexOf("?"c)
        R.Path = Uri.UnescapeDataString(If(Mark < 0, R.Target, R.Target.Substring(0, Mark)))
        If Mark >= 0 Then
            For Each Pair In R.Target.Substring(Mark + 1).Split("&"c)
                If Pair.Length = 0 Then Continue For
                Dim Eq As Integer = Pair.IndexOf("="c)
                Dim Key As String = If(Eq < 0, Pair, Pair.Substring(0, Eq))
                Dim Value As String = If(Eq < 0, "", Pair.Substring(Eq + 1))
                R.Query(Uri.UnescapeDataString(Key.Replace("+", " "))) = Uri.UnescapeDataString(Value.Replace("+", " "))
            Next
        End If
        Return R
    End Function
End Class

Public Class Answer
    Public Status As Integer = 200
    Public ContentType As String = "text/plain"
    Public Body As Byte() = {}
    'set for a live stream: this frame is sent again and again after Body
    Public Live As Byte()

    Public Shared Function Text(Body As String, Optional ContentType As String = "text/plain; charset=utf-8", Optional Status As Integer = 200) As Answer
        Return New Answer With {.Status = Status, .ContentType = ContentType, .Body = Encoding.UTF8.GetBytes(Body)}
    End Function

    Public Shared Function Xml(Doc As XElement, Optional Status As Integer = 200) As Answer
        Return Text("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & Doc.ToString(), "text/xml; charset=utf-8", Status)
    End Function

    Public Shared Function NotFound() As Answer
        Return Text("Not found", Status:=404)
    End Function
End Class
