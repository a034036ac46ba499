' Stand-in for a UPnP/DLNA media renderer: answers the SSDP search on loopback, serves its device description and the SOAP control urls over HTTP on 127.0.0.1. It plays nothing.
'
'   mono UpnpRenderer.exe [--name "Friendly name"] [--port 49200] [--uuid id] [--volume 20] [--stdin]
'
' Prints "READY <description url>" once it answers, then one line per SOAP action it was sent.
' With --stdin it ends when its standard input closes, so a parent process can stop it.
Module Program

    Private Const SsdpAddress As String = "239.255.255.250"
    Private Const SsdpPort As Integer = 1900
    Private Const DeviceType As String = "urn:schemas-upnp-org:device:MediaRenderer:1"

    Private Renderer As RendererState
    Private FriendlyName As String = "Stand-in Renderer"
    Private Uuid As String = Guid.NewGuid().ToString()
    Private Location As String = ""
    Private ReadOnly OutLock As New Object

    Function Main(Args As String()) As Integer
        Dim Port As Integer = 0
        Dim Volume As Integer = 20
        Dim WatchStdin As Boolean = False
        For I As Integer = 0 To Args.Length - 1
            Select Case Args(I)
                Case "--name" : I += 1 : FriendlyName = Args(I)
                Case "--port" : I += 1 : Port = CInt(Args(I))
                Case "--uuid" : I += 1 : Uuid = Args(I)
                Case "--volume" : I += 1 : Volume = CInt(Args(I))
                Case "--stdin" : WatchStdin = True
                Case Else
                    Console.Error.WriteLine("unknown argument " & Args(I))
                    Return 2
            End Select
        Next
        If Port = 0 Then Port = FreePort()
        Renderer = New RendererState(Volume)
        Location = "http://127.0.0.1:" & Port & "/description.xml"

        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Ssdp As Socket = OpenSsdp()
        Dim HttpThread As New Thread(Sub() ServeHttp(Listener)) With {.IsBackground = True}
        HttpThread.Start()
        Dim SsdpThread As New Thread(Sub() ServeSsdp(Ssdp)) With {.IsBackground = True}
        SsdpThread.Start()
        ' No ssdp:alive or ssdp:byebye NOTIFY is ever multicast, so control points find this
        ' renderer only by searching, unlike UPnP devices, which announce themselves.
        Say("READY " & Location)

        If WatchStdin Then
            While Console.In.ReadLine() IsNot Nothing
            End While
        Else
            Thread.Sleep(Timeout.Infinite)
        End If
        Listener.Close()
        Ssdp.Close()
        Return 0
    End Function

    Private Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Result As Integer = DirectCast(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Return Result
    End Function

    Friend Sub Say(Line As String)
        SyncLock OutLock
            Console.Out.WriteLine(Line)
            Console.Out.Flush()
        End SyncLock
    End Sub

    'the ssdp socket takes the search on port 1900, joined to the group on loopback only, so it
    'hears searches of this machine alone
    Private Function OpenSsdp() As Socket
        Dim Sock As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Sock.Bind(New IPEndPoint(IPAddress.Any, SsdpPort))
        Sock.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(IPAddress.Parse(SsdpAddress), IPAddress.Loopback))
        Return Sock
    End Function

    Private Sub ServeSsdp(Sock As Socket)
        Dim Buffer(8191) As Byte
        While True
            Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim Number As Integer
            Try
                Number = Sock.ReceiveFrom(Buffer, Remote)
            Catch ex As Exception
                Return
            End Try
            Dim Request As String = Encoding.UTF8.GetString(Buffer, 0, Number)
            If Not Request.StartsWith("M-SEARCH ", StringComparison.OrdinalIgnoreCase) Then Continue While
            If Header(Request, "MAN").Trim(""""c) <> "ssdp:discover" Then Continue While
            ' The answer only goes back as unicast to the sender, which is on this machine.
            If Not IPAddress.IsLoopback(DirectCast(Remote, IPEndPoint).Address) AndAlso Not DirectCast(Remote, IPEndPoint).Address.Equals(IPAddress.Any) Then Continue While
            ' The MX header is ignored and answers go out at once, while a UPnP device waits a
            ' random delay of up to MX seconds before it replies.
            For Each Target As String In SearchTargets(Header(Request, "ST"))
                Dim Usn As String = If(Target = "uuid:" & Uuid, Target, "uuid:" & Uuid & "::" & Target)
                Dim Answer As String = "HTTP/1.1 200 OK" & vbCrLf &
                                       "CACHE-CONTROL: max-age=1800" & vbCrLf &
                                       "EXT:" & vbCrLf &
                                       "LOCATION: " & Location & vbCrLf &
                                       "SERVER: Linux/1.0 UPnP/1.0 UpnpRenderer-stand-in/1.0" & vbCrLf &
                                       "ST: " & Target & vbCrLf &
                                       "USN: " & Usn & vbCrLf & vbCrLf
                Try
                    Sock.SendTo(Encoding.ASCII.GetBytes(Answer), Remote)
                Catch ex As Exception
                End Try
            Next
        End While
    End Sub

    'the search targets this device answers to; ssdp:all gets one answer per device and service type
    Private Function SearchTargets(St As String) As List(Of String)
        Dim Own As New List(Of String) From {"upnp:rootdevice", "uuid:" & Uuid, DeviceType, RendererState.AvTransportType, RendererState.RenderingControlType}
        If St = "ssdp:all" Then Return Own
        Return Own.Where(Function(t) String.Equals(t, St, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    Private Function Header(Message As String, Name As String) As String
        For Each Line As String In Message.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim I As Integer = Line.IndexOf(":"c)
            If I > 0 AndAlso String.Equals(Line.Substring(0, I).Trim(), Name, StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(I + 1).Trim()
        Next
        Return ""
    End Function

    Private Sub ServeHttp(Listener As HttpListener)
        While Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Answer(Context))
        End While
    End Sub

    Private Sub Answer(Context As HttpListenerContext)
        Dim Status As Integer = 200
        Dim Body As String
        Try
            Dim Path As String = Context.Request.Url.AbsolutePath
            If Context.Request.HttpMethod = "GET" AndAlso Path = "/description.xml" Then
                Body = Description()
            ElseIf Context.Request.HttpMethod = "POST" AndAlso (Path = "/AVTransport/control" OrElse Path = "/RenderingControl/control") Then
                Dim Envelope As String
                Using Reader As New StreamReader(Context.Request.InputStream, Encoding.UTF8)
                    Envelope = Reader.ReadToEnd()
                End Using
                Dim Service As String = If(Path.StartsWith("/AVTransport/"), RendererState.AvTransportType, RendererState.RenderingControlType)
                Body = Renderer.Control(Service, Context.Request.Headers("SOAPACTION"), Envelope, Status)
            Else
                Status = 404
                Body = "not found"
            End If
        Catch ex As Exception
            Status = 500
            Body = ex.Message
        End Try
        Try
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Body)
            Context.Response.StatusCode = Status
            Context.Response.ContentType = If(Status = 404, "text/plain", "text/xml; charset=""utf-8""")
            Context.Response.AddHeader("Server", "Linux/1.0 UPnP/1.0 UpnpRenderer-stand-in/1.0")
            Context.Response.ContentLength64 = Bytes.Length
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function Description() As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
               "<root xmlns=""urn:schemas-upnp-org:device-1-0"">" &
               "<specVersion><major>1</major><minor>0</minor></specVersion>" &
               "<device>" &
               "<deviceType>" & DeviceType & "</deviceType>" &
               "<friendlyName>" & Security.SecurityElement.Escape(FriendlyName) & "</friendlyName>" &
               "<manufacturer>Stand-in</manufacturer>" &
               "<modelName>UpnpRenderer stand-in</modelName>" &
               "<UDN>uuid:" & Security.SecurityElement.Escape(Uuid) & "</UDN>" &
               "<serviceList>" &
               ServiceXml(RendererState.AvTransportType, "AVTransport") &
               ServiceXml(RendererState.RenderingControlType, "RenderingControl") &
               "</serviceList>" &
               "</device>" &
               "</root>"
    End Function

    ''' <summary>
    ''' The SCPDURL and eventSubURL listed here get 404 from Answer, which serves only the
    ''' description and the two control urls; a UPnP renderer serves its service descriptions and
    ''' takes event subscriptions there.
    ''' </summary>
    Private Function ServiceXml(ServiceType As String, Name As String) As String
        Return "<service>" &
               "<serviceType>" & ServiceType & "</serviceType>" &
               "<serviceId>urn:upnp-org:serviceId:" & Name & "</serviceId>" &
               "<SCPDURL>/" & Name & "/scpd.xml</SCPDURL>" &
               "<controlURL>/" & Name & "/control</controlURL>" &
               "<eventSubURL>/" & Name & "/event</eventSubURL>" &
               "</service>"
    End Function

End Module
