Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' Controls UPnP / DLNA media renderers on the local network, e.g. Sonos speakers or smart TVs.
''' A renderer plays a stream url itself, so the app only has to tell it where to fetch the
''' stream from.
''' </summary>
''' <remarks>
''' The flow is two stage. First an SSDP M-SEARCH on 239.255.255.250:1900 finds the renderers
''' and gives their description url. Then the description is read and the AVTransport service
''' controlURL is extracted. Play / Stop / Volume then go as SOAP posts to that controlURL.
''' Every http call has a fail fast timeout so a sleeping speaker can never freeze the ui.
''' 
'''   Usage:
'''     Dim renderer As New ClsUpnpRenderer
'''     AddHandler renderer.RendererFound, AddressOf OnRendererFound
'''     Await renderer.DiscoverAsync()
'''     renderer.Play(device, streamUrl, "Radio Paradise")
'''     renderer.SetVolume(device, 40)
'''     renderer.Stop(device)
''' </remarks>
Public Class ClsUpnpRenderer

    Private Const SsdpAddress As String = "239.255.255.250"
    Private Const SsdpPort As Integer = 1900
    Private Const RendererType As String = "urn:schemas-upnp-org:device:MediaRenderer:1"
    Private Const ZonePlayerType As String = "urn:schemas-upnp-org:device:ZonePlayer:1"
    Private Const AvTransportType As String = "urn:schemas-upnp-org:service:AVTransport:1"
    Private Const RenderingControlType As String = "urn:schemas-upnp-org:service:RenderingControl:1"
    Private Const GroupRenderingControlType As String = "urn:schemas-upnp-org:service:GroupRenderingControl:1"
    Private Const ZoneGroupTopologyType As String = "urn:schemas-upnp-org:service:ZoneGroupTopology:1"
    ''' <summary>
    ''' Used both as connect timeout and as the limit of every single request.
    ''' </summary>
    Private Const HttpTimeOutMs As Integer = 8000

    ''' <summary>
    ''' User agent string that is sent with every http request and in the ssdp search. A default
    ''' is set below, it can be overwritten with the real program name and version before the
    ''' first search.
    ''' </summary>
    Public Shared Property UserAgent As String = "VbNetRadio/1.0 UPnP/1.0"

    'one shared client with its own connection pool, so the connections to a speaker survive the
    'many short commands of a volume slider. ConnectTimeout makes a switched off speaker fail fast.
    'proxy is switched off, renderers are on the local network
    Private Shared ReadOnly Client As New HttpClient(New SocketsHttpHandler() With {.ConnectTimeout = TimeSpan.FromMilliseconds(HttpTimeOutMs), .UseProxy = False}, True)

    ''' <summary>
    ''' A renderer that answered the ssdp search and had its description read.
    ''' </summary>
    Public Class UpnpDevice
        ''' <summary>
        ''' Every text field starts as "", so the Length checks never meet Nothing.
        ''' </summary>
        Public Usn As String = ""
        Public FriendlyName As String = ""
        Public Manufacturer As String = ""
        Public ModelName As String = ""
        Public RoomName As String = ""
        Public IconUrl As String = ""
        Public Location As String = ""
        Public AvTransportUrl As String = ""
        Public RenderingControlUrl As String = ""
        ''' <summary>
        ''' Control url for the volume of a whole multi room group, empty for renderers without
        ''' the GroupRenderingControl service.
        ''' </summary>
        Public GroupRenderingControlUrl As String = ""
        ''' <summary>
        ''' Control url of the ZoneGroupTopology service, the multi room groups are read from it.
        ''' Empty for renderers without the service.
        ''' </summary>
        Public ZoneGroupTopologyUrl As String = ""
        ''' <summary>
        ''' Name of the multi room group, the room names of the group joined. Empty by default,
        ''' is filled by ClsUpnpRenderer.ResolveGrouping when the speaker leads a group of more
        ''' than one room.
        ''' </summary>
        Public GroupName As String = ""

        ''' <summary>
        ''' A renderer is only usable as a player when it offers the AVTransport service, the
        ''' plain RenderingControl speakers have no stream url transfer.
        ''' </summary>
        Public ReadOnly Property CanPlay As Boolean
            Get
                Return AvTransportUrl.Length > 0
            End Get
        End Property

        Public ReadOnly Property CanSetVolume As Boolean
            Get
                Return RenderingControlUrl.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' True when the renderer offers GroupRenderingControl. The volume of a whole group is set with this.
        ''' </summary>
        Public ReadOnly Property CanSetGroupVolume As Boolean
            Get
                Return GroupRenderingControlUrl.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Name for the menu. A multi room group is displayed under the group name, single
        ''' renderers under their room name with the model name added to separate several
        ''' speakers of one room, e.g. "Dining room - Sonos Play:1".
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                If GroupName.Length > 0 Then Return GroupName
                If RoomName.Length > 0 AndAlso ModelName.Length > 0 Then Return RoomName & " - " & ModelName
                If RoomName.Length > 0 Then Return RoomName
                ' Falls back to FriendlyName, or to Usn when that is empty too.
                Return ToString()
            End Get
        End Property

        Public Overrides Function ToString() As String
            If FriendlyName.Length > 0 Then Return FriendlyName
            Return Usn
        End Function

    End Class

    ''' <summary>
    ''' One speaker of a multi room group out of the ZoneGroupState of the topology service.
    ''' ZoneName is the room name of the speaker, Uuid its unique id ("RINCON_xxx"), it matches
    ''' MainUuid of the speaker. Location is the description url of the speaker, empty when the
    ''' state gives no address. Invisible marks speakers that play but are not to be shown.
    ''' </summary>
    Public Class ZoneMember
        Public Uuid As String = ""
        Public ZoneName As String = ""
        Public Invisible As Boolean
        Public Location As String = ""
    End Class

    ''' <summary>
    ''' One multi room group, the speaker at the top plays for the rest of the group. CoordinatorUuid
    ''' is the coordinator attribute of the ZoneGroup node.
    ''' </summary>
    Public Class ZoneGroup
        Public CoordinatorUuid As String = ""
        Public ReadOnly Members As New List(Of ZoneMember)

        ''' <summary>
        ''' The coordinator itself, Nothing when the uuid matches none of the members.
        ''' </summary>
        Public Function Coordinator() As ZoneMember
            Return Members.FirstOrDefault(Function(m) String.Equals(m.Uuid, CoordinatorUuid, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Room names of the group, coordinator first, invisible speakers left out and
        ''' no names twice.
        ''' </summary>
        Public Function RoomNames() As List(Of String)
            Dim Result As New List(Of String)
            ' OrderBy is stable. The coordinator moves to the front and the others keep their
            ' order, e.g. members B, A (coordinator), C give A, B, C.
            For Each M As ZoneMember In Members.OrderBy(Function(item) If(String.Equals(item.Uuid, CoordinatorUuid, StringComparison.OrdinalIgnoreCase), 0, 1))
                ' Room names are compared case insensitive, so two speakers of one room give
                ' one name.
                If M.Invisible OrElse M.ZoneName.Length = 0 OrElse Result.Contains(M.ZoneName, StringComparer.OrdinalIgnoreCase) Then Continue For
                Result.Add(M.ZoneName)
            Next
            Return Result
        End Function

    End Class

    ''' <summary>
    ''' Track data of the renderer out of a GetPositionInfo answer of the AVTransport service.
    ''' Title is the best readable title, artist - title where possible. Raw collects every text
    ''' value of the meta data as a line for the log.
    ''' </summary>
    Public Class RendererTrackInfo
        Public Title As String = ""
        Public ReadOnly Raw As New List(Of String)
    End Class

    ''' <summary>
    ''' The renderer Usn makes the renderer unique and serves as key.
    ''' </summary>
    Private ReadOnly Found As New Dictionary(Of String, UpnpDevice)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Locker As New Object
    Private ReadOnly UiContext As SynchronizationContext
    Private Searching As Boolean = False

    ''' <summary>
    ''' Is raised for every renderer once its description is read.
    ''' </summary>
    Public Event RendererFound(Device As UpnpDevice)

    ''' <summary>
    ''' Is raised when the discovery finished, with the number of known renderers.
    ''' </summary>
    Public Event DiscoveryCompleted(Count As Integer)

    ''' <summary>
    ''' Is raised when a renderer could not be controlled or the search failed.
    ''' </summary>
    Public Event UpnpError(Message As String, Ex As Exception)

    Public Sub New()
        ' The events are posted to the context of the thread that creates the instance. To get
        ' them on the ui thread, construct the object there. Without a context, the plain
        ' SynchronizationContext posts to the thread pool.
        UiContext = SynchronizationContext.Current
        If UiContext Is Nothing Then UiContext = New SynchronizationContext
    End Sub

    ''' <summary>
    ''' A snapshot of the renderers found so far.
    ''' </summary>
    Public ReadOnly Property Renderers As List(Of UpnpDevice)
        Get
            SyncLock Locker
                ' ToList copies the references, not the devices. Changes to a device, such as
                ' a new GroupName, also show in Found.
                Return Found.Values.ToList()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsSearching As Boolean
        Get
            SyncLock Locker
                Return Searching
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Forgets the renderers found so far, the next discovery finds them all again.
    ''' </summary>
    Public Sub Clear()
        SyncLock Locker
            ' A running discovery is not stopped and may add devices again.
            Found.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' One run of the ssdp search. Sends an M-SEARCH out of every network card, each on its own
    ''' socket bound to the ip of the card with multicast over that card, and collects all answers
    ''' within the time out.
    ''' </summary>
    ''' <returns>Usn and location per answering device in order of arrival, a location that
    ''' answers more than once is listed once.</returns>
    Private Function Search(TimeOutMs As Integer) As List(Of KeyValuePair(Of String, String))
        Dim Result As New List(Of KeyValuePair(Of String, String))
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Requests As New List(Of Byte())
        ' Some players answer only to their own device type, so both types are searched.
        For Each SearchTarget As String In {RendererType, ZonePlayerType}
            Requests.Add(Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf &
                                                 "HOST: " & SsdpAddress & ":" & SsdpPort & vbCrLf &
                                                 "MAN: ""ssdp:discover""" & vbCrLf &
                                                 "MX: 3" & vbCrLf &
                                                 "ST: " & SearchTarget & vbCrLf &
                                                 "USER-AGENT: " & UserAgent & vbCrLf & vbCrLf))
        Next
        Dim Target As New IPEndPoint(IPAddress.Parse(SsdpAddress), SsdpPort)
        Dim Answers As Integer = 0

        Dim Interfaces As List(Of IPAddress) = LocalIPv4Addresses()
        ' With no usable card, one socket on Any lets the operating system choose the route.
        If Interfaces.Count = 0 Then Interfaces.Add(IPAddress.Any)
        Dim Sockets As New List(Of Socket)
        Dim AnswersPerSocket As New Dictionary(Of Socket, Integer)
        Dim SocketInterface As New Dictionary(Of Socket, IPAddress)
        Try
            For Each LocalIP As IPAddress In Interfaces
                Dim Sock As Socket = Nothing
                Try
                    Sock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    Sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    ' Port 0 gives each socket its own ephemeral port. Answers come back as
                    ' unicast to the port the search was sent from, so each socket only
                    ' receives answers to its own search.
                    Sock.Bind(New IPEndPoint(LocalIP, 0))
                    ' A time to live of 4 lets the search cross at most a few router hops.
                    Sock.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 4)
                    ' Without this option the operating system picks one card by its routing
                    ' table for all multicast. Devices behind the other cards would then never
                    ' see the search. The option needs the address bytes and is not set for
                    ' Any, which leaves the choice to the system.
                    If Not LocalIP.Equals(IPAddress.Any) Then Sock.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, LocalIP.GetAddressBytes())
                    Sockets.Add(Sock)
                    AnswersPerSocket(Sock) = 0
                    SocketInterface(Sock) = LocalIP
                Catch ex As Exception
                    Logging.WriteLine("ClsUpnpRenderer::Search: could not use " & LocalIP.ToString() & ": " & ex.Message)
                    If Sock IsNot Nothing Then Sock.Dispose()
                End Try
            Next
            If Sockets.Count = 0 Then
                Logging.WriteLine("ClsUpnpRenderer::Search: no usable network card for the UPnP search")
                ' Return inside the Try still runs the Finally below, so the sockets are
                ' disposed. The summary log after the Try is skipped on this path.
                Return Result
            End If
            ' 3 rounds of both requests on every socket. UDP can drop a single datagram, and
            ' 100 ms apart gives 300 ms of sending. Answers that arrive meanwhile wait in the
            ' socket buffer.
            For Round As Integer = 1 To 3
                For Each Sock As Socket In Sockets
                    For Each Request As Byte() In Requests
                        Try
                            Sock.SendTo(Request, Target)
                        Catch ex As Exception
                            Logging.WriteLine("ClsUpnpRenderer::Send(" & SocketInterface(Sock).ToString() & "): " & ex.Message)
                        End Try
                    Next
                Next
                Threading.Thread.Sleep(100)
            Next
            Dim Buffer(8191) As Byte
            ' The deadline starts after the sending phase, so a search with the default 4000
            ' ms takes about 4.3 s.
            Dim Deadline As Date = Date.UtcNow.AddMilliseconds(TimeOutMs)
            While Date.UtcNow < Deadline
                Dim ReadList As New List(Of Socket)(Sockets)
                Try
                    ' 250000 microseconds is 250 ms, so the deadline is checked at least every
                    ' quarter second. Select removes the sockets without data from ReadList.
                    Socket.Select(ReadList, Nothing, Nothing, 250000)
                Catch ex As Exception
                    ' A Select error ends the listening, but the answers collected so far are
                    ' still returned.
                    Exit While
                End Try
                For Each Sock As Socket In ReadList
                    Try
                        Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                        Dim Number As Integer = Sock.ReceiveFrom(Buffer, Remote)
                        If Number <= 0 Then Continue For
                        Dim Answer As String = Encoding.UTF8.GetString(Buffer, 0, Number)
                        Dim Location As String = HeaderValue(Answer, "LOCATION")
                        Dim Usn As String = HeaderValue(Answer, "USN")
                        ' Without LOCATION the description cannot be read, so such an answer
                        ' is not counted.
                        If Location.Length = 0 Then Continue For
                        ' Without a USN header the location serves as key, so the Found
                        ' dictionary always gets a non empty key.
                        If Usn.Length = 0 Then Usn = Location
                        AnswersPerSocket(Sock) += 1
                        Answers += 1
                        ' Seen is keyed by Location. A device answering both search targets in
                        ' all 3 rounds sends up to 6 answers per card and is listed once. The
                        ' Usn kept is the one of the first answer.
                        If Seen.Add(Location) Then
                            Result.Add(New KeyValuePair(Of String, String)(Usn, Location))
                            Logging.WriteLine("ClsUpnpRenderer::Search: answer from " & Remote.ToString() & " via " & SocketInterface(Sock).ToString() & ": " & Location)
                        End If
                    Catch SocketEx As SocketException
                    Catch ex As Exception
                    End Try
                Next
            End While
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::Search: " & ex.ToString())
        Finally
            For Each Sock As Socket In Sockets
                Try
                    Sock.Dispose()
                Catch
                End Try
            Next
        End Try
        Logging.WriteLine("ClsUpnpRenderer::Search: " & Answers & " answers, " & Result.Count & " devices, searched on " & String.Join(", ", Interfaces.Select(Function(a) a.ToString())))
        If Result.Count = 0 Then
            Logging.WriteLine("ClsUpnpRenderer::Search: no UPnP renderer answered. Searched on: " & String.Join(", ", Interfaces.Select(Function(a) a.ToString())))
        End If
        Return Result
    End Function

    ''' <summary>
    ''' IPv4 addresses of all network cards that are up and support multicast, loopback, tunnels
    ''' and link local addresses left out. The search runs on these.
    ''' </summary>
    Private Shared Function LocalIPv4Addresses() As List(Of IPAddress)
        Dim Result As New List(Of IPAddress)
        Try
            For Each Card As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If Card.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up Then Continue For
                If Card.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback OrElse Card.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Tunnel Then Continue For
                If Not Card.SupportsMulticast Then Continue For
                For Each Address As Net.NetworkInformation.UnicastIPAddressInformation In Card.GetIPProperties().UnicastAddresses
                    If Address.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                    Dim Bytes As Byte() = Address.Address.GetAddressBytes()
                    ' 169.254.x.x is the link local range a card gives itself when no DHCP
                    ' server answers. No renderer is expected to be reached through it.
                    If Bytes(0) = 169 AndAlso Bytes(1) = 254 Then Continue For
                    If Not Result.Contains(Address.Address) Then Result.Add(Address.Address)
                Next
            Next
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::LocalIPv4Addresses: " & ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reads the description xml of a renderer and builds the UpnpDevice out of it. Returns
    ''' nothing on any error.
    ''' </summary>
    Private Function ReadDescription(Usn As String, Location As String) As UpnpDevice
        Try
            Dim Xml As String = HttpGet(Location)
            If Xml.Length = 0 Then Return Nothing
            ' Without a resolver the parser never fetches a DTD or external entity that the
            ' description names.
            Dim Doc As New XmlDocument With {.XmlResolver = Nothing}
            Doc.LoadXml(Xml)
            Dim Ns As New XmlNamespaceManager(Doc.NameTable)
            ' Elements outside the device-1-0 namespace do not match the XPaths below, and
            ' their fields stay empty.
            Ns.AddNamespace("u", "urn:schemas-upnp-org:device-1-0")
            Dim Device As New UpnpDevice With {
                .Usn = Usn,
                .Location = Location,
                .FriendlyName = NodeText(Doc, Ns, "//u:device/u:friendlyName"),
                .Manufacturer = NodeText(Doc, Ns, "//u:device/u:manufacturer"),
                .ModelName = NodeText(Doc, Ns, "//u:device/u:modelName"),
                .RoomName = NodeText(Doc, Ns, "//u:device/u:roomName")}
            ' URLBase is optional. Without it, relative urls are resolved against the
            ' description url itself.
            Dim BaseUrl As String = NodeText(Doc, Ns, "//u:URLBase")
            If BaseUrl.Length = 0 Then BaseUrl = Location
            Dim IconUrl As String = NodeText(Doc, Ns, "//u:device/u:iconList/u:icon/u:url")
            If IconUrl.Length > 0 Then Device.IconUrl = Combine(BaseUrl, IconUrl)
            ' "//u:service" also finds the services of embedded sub devices, where renderers
            ' often declare AVTransport. When one type occurs more than once, the last one
            ' wins.
            For Each Node As XmlNode In Doc.SelectNodes("//u:service", Ns)
                Dim ServiceType As String = ChildText(Node, Ns, "u:serviceType")
                Dim ControlUrl As String = ChildText(Node, Ns, "u:controlURL")
                If ControlUrl.Length = 0 Then Continue For
                ' The prefix match takes every version of the service type, e.g. ":1" and
                ' ":2".
                If ServiceType.StartsWith("urn:schemas-upnp-org:service:AVTransport:", StringComparison.OrdinalIgnoreCase) Then
                    Device.AvTransportUrl = Combine(BaseUrl, ControlUrl)
                ElseIf ServiceType.StartsWith("urn:schemas-upnp-org:service:RenderingControl:", StringComparison.OrdinalIgnoreCase) Then
                    Device.RenderingControlUrl = Combine(BaseUrl, ControlUrl)
                ElseIf ServiceType.StartsWith("urn:schemas-upnp-org:service:GroupRenderingControl:", StringComparison.OrdinalIgnoreCase) Then
                    Device.GroupRenderingControlUrl = Combine(BaseUrl, ControlUrl)
                ElseIf ServiceType.StartsWith("urn:schemas-upnp-org:service:ZoneGroupTopology:", StringComparison.OrdinalIgnoreCase) Then
                    Device.ZoneGroupTopologyUrl = Combine(BaseUrl, ControlUrl)
                End If
            Next
            ' Location was fetched already, so it parses as a Uri. A Uri error here still ends
            ' in the Catch and Nothing.
            If Device.FriendlyName.Length = 0 Then Device.FriendlyName = New Uri(Location).Host
            Return Device
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::ReadDescription(" & Location & "): " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches the network for renderers, reads the description of every new one and raises
    ''' RendererFound for each player. While a search is already running the renderers found so
    ''' far are returned.
    ''' </summary>
    Public Async Function DiscoverAsync(Optional TimeOutMs As Integer = 4000) As Task(Of List(Of UpnpDevice))
        SyncLock Locker
            ' The Renderers getter takes the same lock again. Monitor locks are reentrant on
            ' one thread, so this cannot deadlock. DiscoveryCompleted is not raised on this
            ' early return.
            If Searching Then Return Renderers
            Searching = True
        End SyncLock
        Try
            ' The socket work blocks with Sleep and Select, so it runs on the thread pool and
            ' the ui stays responsive.
            Dim Answers As List(Of KeyValuePair(Of String, String)) = Await Task.Run(Function() Search(TimeOutMs))
            For Each Answer As KeyValuePair(Of String, String) In Answers
                Dim Usn As String = Answer.Key
                Dim Location As String = Answer.Value
                SyncLock Locker
                    ' Continue For leaves the SyncLock and releases the lock. This check skips
                    ' the http read for a Usn that is already known.
                    If Found.ContainsKey(Usn) Then Continue For
                End SyncLock
                Dim Device As UpnpDevice = Await Task.Run(Function() ReadDescription(Usn, Location))
                If Device Is Nothing Then
                    Logging.WriteLine("ClsUpnpRenderer::Discover: could not read " & Location)
                ElseIf Not Device.CanPlay Then
                    Logging.WriteLine("ClsUpnpRenderer::Discover: " & Device.FriendlyName & " has no AVTransport, skipped")
                Else
                    Logging.WriteLine("ClsUpnpRenderer::Discover: found " & Device.FriendlyName & " (" & Device.ModelName & ")")
                    SyncLock Locker
                        ' The lock is not held while the description is read on another
                        ' thread, so the key is checked again right before the Add.
                        ' Dictionary.Add throws on a duplicate key.
                        If Found.ContainsKey(Usn) Then Continue For
                        Found.Add(Usn, Device)
                    End SyncLock
                    Post(Sub() RaiseEvent RendererFound(Device))
                End If
            Next
        Catch ex As Exception
            RaiseError("Discovery failed", ex)
        Finally
            SyncLock Locker
                Searching = False
            End SyncLock
        End Try
        ' The snapshot is taken after the flag is reset, and its count is captured before
        ' posting, so the handler sees the count at the end of this run.
        Dim Result As List(Of UpnpDevice) = Renderers
        Post(Sub() RaiseEvent DiscoveryCompleted(Result.Count))
        Return Result
    End Function

    ''' <summary>
    ''' Runs the stream device test in the background and returns its report.
    ''' </summary>
    Public Function DiagnoseAsync(Optional TimeOutMs As Integer = 5000) As Task(Of String)
        Return Task.Run(Function() Diagnose(TimeOutMs))
    End Function

    ''' <summary>
    ''' Collects an understandable description of the current network situation for the diagnosis.
    ''' The answer of a renderer is attributed to the network card it came in through, so it is
    ''' immediately visible which card sees the stream devices and which one does not.
    ''' </summary>
    Private Function Diagnose(TimeOutMs As Integer) As String
        Dim Report As New StringBuilder
        Dim Nl As String = Environment.NewLine
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Report.Append("Tray Streamer - stream device test, ").Append(Date.Now.ToString("yyyy-MM-dd HH:mm:ss")).Append(Nl)
        Report.Append("User agent: ").Append(UserAgent).Append(Nl).Append(Nl)

        'all network cards with their IPv4 addresses, marked whether the search uses them
        Report.Append("== Network cards ==").Append(Nl)
        Dim SearchInterfaces As List(Of IPAddress) = LocalIPv4Addresses()
        Try
            For Each Card As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                Dim Ips As New List(Of String)
                For Each Address As Net.NetworkInformation.UnicastIPAddressInformation In Card.GetIPProperties().UnicastAddresses
                    If Address.Address.AddressFamily = AddressFamily.InterNetwork Then Ips.Add(Address.Address.ToString())
                Next
                If Ips.Count = 0 Then Continue For
                Dim AllowedForSearch As Boolean = Ips.Any(Function(ip) SearchInterfaces.Any(Function(u) u.ToString() = ip))
                Report.Append(If(AllowedForSearch, "[search] ", "[skip]   ")).Append(Card.Name).Append(" (").Append(Card.Description).Append(")").Append(Nl)
                Report.Append("         ").Append(String.Join(", ", Ips)).Append(" - ").Append(Card.NetworkInterfaceType.ToString()).Append(", ").Append(Card.OperationalStatus.ToString()).Append(If(Card.SupportsMulticast, ", multicast", ", NO multicast")).Append(Nl)
            Next
        Catch ex As Exception
            Report.Append("Could not list the network cards: ").Append(ex.Message).Append(Nl)
        End Try
        If SearchInterfaces.Count = 0 Then Report.Append("!! No usable network card for the search").Append(Nl)

        'SSDP search, each socket is bound to the ip of its network card and sends from it, so it
        'is immediately visible which card brought the answer in
        Report.Append(Nl)
        ' Integer division, e.g. 5000 ms is shown as 5 s.
        Report.Append("== SSDP search (").Append(TimeOutMs \ 1000).Append(" s) ==").Append(Nl)
        Dim Answers As New List(Of (Card As String, From As String, St As String, Usn As String, Location As String, Server As String))
        Dim Sockets As New List(Of Socket)
        Dim SocketCard As New Dictionary(Of Socket, String)
        Try
            Dim Binds As List(Of IPAddress) = If(SearchInterfaces.Count <> 0, SearchInterfaces, New List(Of IPAddress) From {IPAddress.Any})
            For Each LocalIP As IPAddress In Binds
                Dim Sock As Socket = Nothing
                Try
                    Sock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    Sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    Sock.Bind(New IPEndPoint(LocalIP, 0))
                    Sock.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 4)
                    If Not LocalIP.Equals(IPAddress.Any) Then Sock.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, LocalIP.GetAddressBytes())
                    Sockets.Add(Sock)
                    ' The label is the card ip and the local port, the same card text the
                    ' answers are grouped by below.
                    SocketCard(Sock) = LocalIP.ToString() & ":" & DirectCast(Sock.LocalEndPoint, IPEndPoint).Port
                Catch ex As Exception
                    Report.Append("!! Socket on ").Append(LocalIP.ToString()).Append(" failed: ").Append(ex.Message).Append(Nl)
                    If Sock IsNot Nothing Then Sock.Dispose()
                End Try
            Next
            Dim Target As New IPEndPoint(IPAddress.Parse(SsdpAddress), SsdpPort)
            For Round As Integer = 1 To 2
                ' ssdp:all also brings in devices that are no renderers, so the report shows
                ' everything that answers on the network.
                For Each St As String In {RendererType, ZonePlayerType, "ssdp:all"}
                    Dim Request As Byte() = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf &
                                                                     "HOST: " & SsdpAddress & ":" & SsdpPort & vbCrLf &
                                                                     "MAN: ""ssdp:discover""" & vbCrLf &
                                                                     "MX: 3" & vbCrLf &
                                                                     "ST: " & St & vbCrLf &
                                                                     "USER-AGENT: " & UserAgent & vbCrLf & vbCrLf)
                    For Each Sock As Socket In Sockets
                        Try
                            Sock.SendTo(Request, Target)
                        Catch ex As Exception
                            ' A failing send is reported only in the first round, not once per
                            ' round.
                            If Round = 1 Then Report.Append("!! Send on ").Append(SocketCard(Sock)).Append(" failed: ").Append(ex.Message).Append(Nl)
                        End Try
                    Next
                Next
                Threading.Thread.Sleep(150)
            Next
            Dim Buffer(8191) As Byte
            Dim Deadline As Date = Date.UtcNow.AddMilliseconds(TimeOutMs)
            ' Socket.Select throws when all its lists are empty, so the loop ends when no
            ' socket could be opened.
            While Date.UtcNow < Deadline AndAlso Sockets.Count > 0
                Dim ReadList As New List(Of Socket)(Sockets)
                ' Unlike Search, a Select error here is not caught in the loop. It ends the
                ' whole search through the outer Catch, and the answers collected so far are
                ' kept.
                Socket.Select(ReadList, Nothing, Nothing, 250000)
                For Each Sock As Socket In ReadList
                    Try
                        Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                        Dim Number As Integer = Sock.ReceiveFrom(Buffer, Remote)
                        If Number <= 0 Then Continue For
                        Dim Answer As String = Encoding.UTF8.GetString(Buffer, 0, Number)
                        ' Every datagram is kept, so the counts below include repeats of the
                        ' same device.
                        Answers.Add((SocketCard(Sock), DirectCast(Remote, IPEndPoint).Address.ToString(), HeaderValue(Answer, "ST"), HeaderValue(Answer, "USN"), HeaderValue(Answer, "LOCATION"), HeaderValue(Answer, "SERVER")))
                    Catch SocketEx As SocketException
                    End Try
                Next
            End While
        Catch ex As Exception
            Report.Append("!! Search failed: ").Append(ex.Message).Append(Nl)
        Finally
            For Each Sock As Socket In Sockets
                Try
                    Sock.Dispose()
                Catch
                End Try
            Next
        End Try
        Report.Append("Answers received: ").Append(Answers.Count).Append(Nl)
        For Each Group In Answers.GroupBy(Function(a) a.Card)
            ' Devices are counted by distinct sender address.
            Report.Append("  via ").Append(Group.Key).Append(": ").Append(Group.Count).Append(" answers from ").Append(Group.Select(Function(a) a.From).Distinct().Count()).Append(" devices").Append(Nl)
        Next
        If Answers.Count = 0 Then
            Report.Append(Nl).Append("!! Nothing answered at all. The speakers never saw the search, or their answers were blocked.").Append(Nl)
            Report.Append("   Most likely: Windows Firewall has no inbound rule for THIS exe (path changes with every new build folder),").Append(Nl)
            Report.Append("   or the network is set to 'Public'. Other apps (Sonos, Stream What You Hear) have their own rules.").Append(Nl)
        End If

        'which devices answer under which search type, and if the description can be read
        Report.Append(Nl)
        Report.Append("== Devices ==").Append(Nl)
        ' The grouping is a deferred query and is built again on every enumeration, including
        ' each Count() below.
        Dim Devices = Answers.Where(Function(a) a.Location.Length > 0).GroupBy(Function(a) a.Location, StringComparer.OrdinalIgnoreCase)
        Dim Players As Integer = 0
        For Each Group In Devices
            Dim First = Group.First()
            Report.Append(Nl).Append("-- ").Append(First.From).Append("  ").Append(Group.Key).Append(Nl)
            Report.Append("   answered as: ").Append(String.Join(", ", Group.Select(Function(a) ShortType(a.St)).Distinct())).Append(Nl)
            If First.Server.Length > 0 Then Report.Append("   server: ").Append(First.Server).Append(Nl)
            Try
                Dim DeviceUri As New Uri(Group.Key)
                ' The control client has UseProxy switched off. This only shows whether the
                ' system proxy would have caught the device url. GetProxy returns Nothing or
                ' the url itself for a bypassed address.
                Dim Proxy As Uri = WebRequest.DefaultWebProxy.GetProxy(DeviceUri)
                If Proxy IsNot Nothing AndAlso Proxy <> DeviceUri Then Report.Append("   note: Windows would send this through proxy ").Append(Proxy.ToString()).Append(" - the stream device code bypasses it").Append(Nl)
            Catch
            End Try
            Dim DescriptionWatch As Stopwatch = Stopwatch.StartNew()
            Dim Status As String = ""
            Dim Body As String = DiagnosticGet(Group.Key, Status)
            Report.Append("   description: ").Append(Status).Append(" in ").Append(DescriptionWatch.ElapsedMilliseconds).Append(" ms").Append(Nl)
            If Body.Length = 0 Then Continue For
            ' FirstOrDefault on a tuple list returns an empty tuple whose Usn is Nothing, and
            ' the two argument If then takes First.Usn. The MediaRenderer answer is preferred
            ' because its Usn has the form MainUuid expects.
            Dim Usn As String = If(Group.FirstOrDefault(Function(a) a.St = RendererType).Usn, First.Usn)
            ' Catches an empty USN header that If does not replace, since If only tests for
            ' Nothing.
            If String.IsNullOrEmpty(Usn) Then Usn = First.Usn
            ' Reads the description a second time, now through HttpGet, to parse it as a
            ' device.
            Dim Device As UpnpDevice = ReadDescription(Usn, Group.Key)
            If Device Is Nothing Then
                Report.Append("   !! the description could not be read as UPnP XML").Append(Nl)
            Else
                Report.Append("   name: ").Append(Device.FriendlyName)
                If Device.RoomName.Length > 0 Then Report.Append(", room: ").Append(Device.RoomName)
                Report.Append(Nl)
                Report.Append("   model: ").Append(Device.Manufacturer).Append(" ").Append(Device.ModelName).Append(Nl)
                Report.Append("   AVTransport: ").Append(If(Device.AvTransportUrl.Length > 0, Device.AvTransportUrl, "none")).Append(Nl)
                Report.Append("   RenderingControl: ").Append(If(Device.RenderingControlUrl.Length > 0, "yes", "no")).Append(", GroupRenderingControl: ").Append(If(Device.GroupRenderingControlUrl.Length > 0, "yes", "no")).Append(", ZoneGroupTopology: ").Append(If(Device.ZoneGroupTopologyUrl.Length > 0, "yes", "no")).Append(Nl)
                If Not Device.CanPlay Then
                    Report.Append("   => not a player (no AVTransport), not listed").Append(Nl)
                Else
                    Players += 1
                    If Device.ZoneGroupTopologyUrl.Length > 0 Then
                        Dim SpeakerGroup As ZoneGroup = FindZoneGroup(Device)
                        If SpeakerGroup Is Nothing Then
                            Report.Append("   group: could not read the Sonos groups (see the log for the SOAP error)").Append(Nl)
                        Else
                            ' The speaker leads when the group coordinator is its own bare
                            ' uuid.
                            Dim Leads As Boolean = String.Equals(SpeakerGroup.CoordinatorUuid, MainUuid(Device), StringComparison.OrdinalIgnoreCase)
                            Report.Append("   group: ").Append(String.Join(" + ", SpeakerGroup.RoomNames())).Append(If(Leads, " (this speaker leads it)", " (led by another speaker)")).Append(Nl)
                            If Leads Then
                                Report.Append("   => listed in the menu").Append(Nl)
                            Else
                                Dim Leader As ZoneMember = SpeakerGroup.Coordinator()
                                Report.Append("   => not listed itself, the group is listed under its leader ").Append(If(Leader Is Nothing, SpeakerGroup.CoordinatorUuid, Leader.ZoneName)).Append(If(Leader IsNot Nothing AndAlso Leader.Location.Length > 0, " (" & Leader.Location & ")", "")).Append(Nl)
                            End If
                        End If
                    Else
                        Report.Append("   => listed in the menu").Append(Nl)
                    End If
                End If
            End If
        Next
        If Devices.Count() = 0 Then Report.Append("(none)").Append(Nl)

        Report.Append(Nl).Append("== Summary ==").Append(Nl)
        ' "/" is floating point division in Visual Basic, e.g. 5432 ms gives "5.4".
        Report.Append(Devices.Count()).Append(" devices answered, ").Append(Players).Append(" can play a stream. Test took ").Append((Watch.ElapsedMilliseconds / 1000).ToString("0.0")).Append(" s.").Append(Nl)
        Dim Result As String = Report.ToString()
        Logging.WriteLine("ClsUpnpRenderer::Diagnose" & Nl & Result)
        Return Result
    End Function

    ''' <summary>
    ''' GET over the same fail fast http client as discovery and control, for the diagnosis. Unlike
    ''' HttpGet it returns the http state, so the report shows what came back beside the xml. A device
    ''' that answers the ssdp search and then goes silent shows up here as a timeout.
    ''' </summary>
    Private Function DiagnosticGet(Url As String, ByRef Status As String) As String
        Try
            Using Request As New HttpRequestMessage(HttpMethod.Get, Url)
                Request.Headers.UserAgent.Clear()
                Request.Headers.UserAgent.ParseAdd(UserAgent)
                Using Cancel As New CancellationTokenSource(HttpTimeOutMs)
                    Using Response As HttpResponseMessage = Client.Send(Request, Cancel.Token)
                        Status = "http " & CInt(Response.StatusCode) & " " & Response.ReasonPhrase
                        ' Status is already set, so a non success reply still shows its http
                        ' code in the report.
                        If Not Response.IsSuccessStatusCode Then Return ""
                        Using Reader As New StreamReader(Response.Content.ReadAsStream(Cancel.Token), Encoding.UTF8)
                            Dim Body As String = Reader.ReadToEnd()
                            Status &= ", " & Body.Length & " bytes"
                            Return Body
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As OperationCanceledException
            Status = "TIMEOUT after " & HttpTimeOutMs & " ms"
            Return ""
        Catch ex As Exception
            Dim Root As Exception = ex
            ' HttpRequestException wraps the socket error that names the real cause. The
            ' report then reads "FAILED: outer message (innermost message)".
            Do While Root.InnerException IsNot Nothing
                Root = Root.InnerException
            Loop
            Status = "FAILED: " & ex.Message & If(Root Is ex, "", " (" & Root.Message & ")")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Short name of an ssdp search type, e.g. urn:schemas-upnp-org:device:MediaRenderer:1 becomes
    ''' MediaRenderer:1.
    ''' </summary>
    Private Shared Function ShortType(St As String) As String
        If String.IsNullOrEmpty(St) Then Return "?"
        Dim Parts As String() = St.Split(":"c)
        ' Only urn types are shortened, so "ssdp:all" and uuid targets stay as they are.
        If Parts.Length >= 2 AndAlso St.StartsWith("urn:", StringComparison.OrdinalIgnoreCase) Then Return Parts(Parts.Length - 2) & ":" & Parts(Parts.Length - 1)
        Return St
    End Function

    ''' <summary>
    ''' Starts a stream url playing on the renderer. The renderer itself fetches the stream, the
    ''' app only transfers the url over AVTransport SetAVTransportURI and starts Play. Returns
    ''' true when it worked.
    ''' </summary>
    Public Function Play(Device As UpnpDevice, StreamUrl As String, Optional Title As String = "") As Boolean
        If Device Is Nothing OrElse Not Device.CanPlay Then Return False
        If String.IsNullOrWhiteSpace(StreamUrl) Then Return False
        ' The renderer gets the url as one stream resource. A url containing ".pls" or ".m3u"
        ' anywhere, in any case, is refused here, and the caller has to resolve it first.
        If StreamUrl.ToLowerInvariant().Contains(".pls") OrElse StreamUrl.ToLowerInvariant().Contains(".m3u") Then
            RaiseError("That is a playlist url, resolve it to a stream url first", Nothing)
            Return False
        End If
        Dim Metadata As String = BuildDidl(StreamUrl, Title)
        ' InstanceID 0 is the default AVTransport instance of a renderer.
        Dim PlayArguments As String = "<InstanceID>0</InstanceID>" &
                                      "<CurrentURI>" & XmlEscape(StreamUrl) & "</CurrentURI>" &
                                      "<CurrentURIMetaData>" & XmlEscape(Metadata) & "</CurrentURIMetaData>"
        ' Play is only sent when the renderer accepted the url.
        If Not Soap(Device.AvTransportUrl, AvTransportType, "SetAVTransportURI", PlayArguments) Then Return False
        'a short breath for the renderer between loading the url and the play command
        Threading.Thread.Sleep(150)
        ' Speed is a required argument of Play, and 1 is normal speed.
        Return Soap(Device.AvTransportUrl, AvTransportType, "Play", "<InstanceID>0</InstanceID><Speed>1</Speed>")
    End Function

    ''' <summary>
    ''' Stops the playback on the renderer.
    ''' </summary>
    Public Function [Stop](Device As UpnpDevice) As Boolean
        If Device Is Nothing OrElse Not Device.CanPlay Then Return False
        Return Soap(Device.AvTransportUrl, AvTransportType, "Stop", "<InstanceID>0</InstanceID>")
    End Function

    ''' <summary>
    ''' Pauses the playback on the renderer.
    ''' </summary>
    Public Function Pause(Device As UpnpDevice) As Boolean
        If Device Is Nothing OrElse Not Device.CanPlay Then Return False
        Return Soap(Device.AvTransportUrl, AvTransportType, "Pause", "<InstanceID>0</InstanceID>")
    End Function

    ''' <summary>
    ''' Sets the volume (0 till 100) of the Master channel of the renderer.
    ''' </summary>
    Public Function SetVolume(Device As UpnpDevice, Volume As Integer) As Boolean
        If Device Is Nothing OrElse Not Device.CanSetVolume Then Return False
        ' E.g. 120 is sent as 100 and -5 as 0.
        If Volume < 0 Then Volume = 0
        If Volume > 100 Then Volume = 100
        Return Soap(Device.RenderingControlUrl, RenderingControlType, "SetVolume", "<InstanceID>0</InstanceID><Channel>Master</Channel><DesiredVolume>" & Volume & "</DesiredVolume>")
    End Function

    ''' <summary>
    ''' Sets the volume (0 till 100) of the whole multi room group over the GroupRenderingControl
    ''' service.
    ''' </summary>
    Public Function SetGroupVolume(Device As UpnpDevice, Volume As Integer) As Boolean
        If Device Is Nothing OrElse Not Device.CanSetGroupVolume Then Return False
        If Volume < 0 Then Volume = 0
        If Volume > 100 Then Volume = 100
        Return Soap(Device.GroupRenderingControlUrl, GroupRenderingControlType, "SetGroupVolume", "<InstanceID>0</InstanceID><DesiredVolume>" & Volume & "</DesiredVolume>")
    End Function

    ''' <summary>
    ''' Bare uuid of a speaker, out of Usn with the "uuid:" prefix, the "::" type part and the
    ''' suffixes _MR and _MS removed. Members of ZoneGroupState carry the same uuid in their UUID
    ''' attribute, that is how the speaker itself is found in its multi room group.
    ''' </summary>
    Public Shared Function MainUuid(Device As UpnpDevice) As String
        If Device Is Nothing Then Return ""
        Dim Uuid As String = Device.Usn
        ' E.g. "uuid:ABC_MR::urn:schemas-upnp-org:device:MediaRenderer:1" becomes "ABC". A
        ' "::" at position 0 is not cut.
        If Uuid.StartsWith("uuid:", StringComparison.OrdinalIgnoreCase) Then Uuid = Uuid.Substring(5)
        Dim TypePart As Integer = Uuid.IndexOf("::", StringComparison.Ordinal)
        If TypePart > 0 Then Uuid = Uuid.Substring(0, TypePart)
        For Each Suffix As String In {"_MR", "_MS"}
            If Uuid.EndsWith(Suffix, StringComparison.OrdinalIgnoreCase) Then Uuid = Uuid.Substring(0, Uuid.Length - Suffix.Length)
        Next
        Return Uuid
    End Function

    ''' <summary>
    ''' Reads the multi room groups of a speaker out of the ZoneGroupState of the ZoneGroupTopology
    ''' service. The list is empty when the speaker does not offer the service or the call fails.
    ''' </summary>
    Public Function GetZoneGroups(Device As UpnpDevice) As List(Of ZoneGroup)
        Dim Result As New List(Of ZoneGroup)
        If Device Is Nothing OrElse Device.ZoneGroupTopologyUrl.Length = 0 Then Return Result
        Try
            Dim TopologyAnswer As String = ""
            ' GetZoneGroupState takes no arguments.
            If Not Soap(Device.ZoneGroupTopologyUrl, ZoneGroupTopologyType, "GetZoneGroupState", "", TopologyAnswer) Then Return Result
            Dim TopologyDoc As New XmlDocument()
            TopologyDoc.LoadXml(TopologyAnswer)
            ' The group state comes as escaped xml text inside the SOAP answer. InnerText
            ' unescapes it, hence the second LoadXml. GetElementsByTagName ignores namespaces.
            Dim StateNode As XmlNode = TopologyDoc.GetElementsByTagName("ZoneGroupState").Item(0)
            If StateNode Is Nothing OrElse StateNode.InnerText.Length = 0 Then Return Result
            Dim StateDoc As New XmlDocument()
            StateDoc.LoadXml(StateNode.InnerText)
            For Each GroupNode As XmlNode In StateDoc.GetElementsByTagName("ZoneGroup")
                Dim Group As New ZoneGroup With {.CoordinatorUuid = AttributeText(GroupNode, "Coordinator")}
                ' Only direct child elements named ZoneGroupMember count. Elements nested
                ' deeper are not members here.
                Dim Members As XmlNodeList = GroupNode.SelectNodes("ZoneGroupMember")
                If Members IsNot Nothing Then
                    For Each MemberNode As XmlNode In Members
                        ' Only the value "1" marks a member invisible. A missing attribute
                        ' means visible.
                        Group.Members.Add(New ZoneMember With {.Uuid = AttributeText(MemberNode, "UUID"), .ZoneName = AttributeText(MemberNode, "ZoneName"), .Invisible = (AttributeText(MemberNode, "Invisible") = "1"), .Location = AttributeText(MemberNode, "Location")})
                    Next
                End If
                Result.Add(Group)
            Next
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::GetZoneGroups(" & Device.FriendlyName & "): " & ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Multi room group of the speaker out of the topology service, Nothing when the speaker is
    ''' not in any.
    ''' </summary>
    Public Function FindZoneGroup(Device As UpnpDevice) As ZoneGroup
        Dim Uuid As String = MainUuid(Device)
        If Uuid.Length = 0 Then Return Nothing
        ' Every call is a GetZoneGroupState round trip. SetDeviceOrGroupVolume and
        ' GetDeviceOrGroupVolume make one before their volume call.
        For Each Group As ZoneGroup In GetZoneGroups(Device)
            For Each M As ZoneMember In Group.Members
                If String.Equals(M.Uuid, Uuid, StringComparison.OrdinalIgnoreCase) Then Return Group
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the speaker is in a multi room group of more than one member.
    ''' </summary>
    Public Function IsGrouped(Device As UpnpDevice) As Boolean
        Dim Group As ZoneGroup = FindZoneGroup(Device)
        ' Every member counts, invisible ones included.
        Return Group IsNot Nothing AndAlso Group.Members.Count > 1
    End Function

    ''' <summary>
    ''' Decides whether a speaker is listed. A speaker of a group led by another speaker is not
    ''' listed, the leader of a group of more than one room gets the joined room names as GroupName.
    ''' </summary>
    ''' <returns>True when the speaker is listed, False when it is part of a group led by another
    ''' speaker.</returns>
    Public Function ResolveGrouping(Device As UpnpDevice) As Boolean
        If Device Is Nothing Then Return False
        ' Reset first, so a speaker that left its group is shown under its room name again.
        Device.GroupName = ""
        Dim Group As ZoneGroup = FindZoneGroup(Device)
        ' Also reached when the topology cannot be read, so such a speaker stays listed.
        If Group Is Nothing Then Return True
        If Not String.Equals(Group.CoordinatorUuid, MainUuid(Device), StringComparison.OrdinalIgnoreCase) Then
            Logging.WriteLine("ClsUpnpRenderer: " & Device.FriendlyName & " is part of a group led by " & Group.CoordinatorUuid & ", not listed")
            Return False
        End If
        Dim Rooms As List(Of String) = Group.RoomNames()
        ' E.g. rooms "Kitchen" and "Hall" give "Kitchen + Hall". A group with a single visible
        ' room name keeps an empty GroupName.
        If Rooms.Count > 1 Then Device.GroupName = String.Join(" + ", Rooms)
        Return True
    End Function

    ''' <summary>
    ''' The coordinator of the group of the speaker as UpnpDevice, read from the description url
    ''' that the group state gives for it. Nothing when the speaker is in no group, the state gives
    ''' no address for the coordinator or its description can not be read as a player.
    ''' </summary>
    Public Function GetGroupLeader(Device As UpnpDevice) As UpnpDevice
        Try
            Dim Group As ZoneGroup = FindZoneGroup(Device)
            If Group Is Nothing Then Return Nothing
            Dim Leader As ZoneMember = Group.Coordinator()
            If Leader Is Nothing OrElse Leader.Location.Length = 0 Then
                Logging.WriteLine("ClsUpnpRenderer: group leader of " & Device.FriendlyName & " has no address in the group state")
                Return Nothing
            End If
            ' The Usn is rebuilt in the form MainUuid strips ("uuid:" prefix, "_MR" suffix and
            ' a "::" type part), so MainUuid of the leader gives back Leader.Uuid and the
            ' leader counts as its own coordinator in ResolveGrouping.
            Dim LeaderUsn As String = "uuid:" & Leader.Uuid & "_MR::urn:schemas-upnp-org:device:MediaRenderer:1"
            Dim LeaderDevice As UpnpDevice = ReadDescription(LeaderUsn, Leader.Location)
            If LeaderDevice Is Nothing OrElse Not LeaderDevice.CanPlay Then
                Logging.WriteLine("ClsUpnpRenderer: group leader " & Leader.ZoneName & " (" & Leader.Location & ") could not be read")
                Return Nothing
            End If
            Logging.WriteLine("ClsUpnpRenderer: added group leader " & Leader.ZoneName & " through " & Device.FriendlyName)
            Return LeaderDevice
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::GetGroupLeader: " & ex.Message)
            Return Nothing
        End Try
    End Function

    'content of the attribute Name of a node, or "" when not there
    Private Shared Function AttributeText(Node As XmlNode, Name As String) As String
        Dim Attribute As XmlAttribute = Node.Attributes?.ItemOf(Name)
        If Attribute IsNot Nothing Then Return Attribute.Value
        Return ""
    End Function

    ''' <summary>
    ''' Sets the group volume when the speaker is in a multi room group and offers it, otherwise
    ''' the volume of the single renderer. The menu slider uses this.
    ''' </summary>
    Public Function SetDeviceOrGroupVolume(Device As UpnpDevice, Volume As Integer) As Boolean
        ' The group volume is used only when the speaker offers it and really shares a group.
        ' Otherwise the master volume of the single renderer is set.
        If Device IsNot Nothing AndAlso Device.CanSetGroupVolume AndAlso IsGrouped(Device) Then Return SetGroupVolume(Device, Volume)
        Return SetVolume(Device, Volume)
    End Function

    ''' <summary>
    ''' Master volume of the renderer (0 till 100), or -1 on error.
    ''' </summary>
    Public Function GetVolume(Device As UpnpDevice) As Integer
        If Device Is Nothing OrElse Not Device.CanSetVolume Then Return -1
        Dim Answer As String = ""
        If Not Soap(Device.RenderingControlUrl, RenderingControlType, "GetVolume", "<InstanceID>0</InstanceID><Channel>Master</Channel>", Answer) Then Return -1
        Return ParseVolume(Answer)
    End Function

    ''' <summary>
    ''' Volume of the multi room group (0 till 100), or -1 on error.
    ''' </summary>
    Public Function GetGroupVolume(Device As UpnpDevice) As Integer
        If Device Is Nothing OrElse Not Device.CanSetGroupVolume Then Return -1
        Dim Answer As String = ""
        If Not Soap(Device.GroupRenderingControlUrl, GroupRenderingControlType, "GetGroupVolume", "<InstanceID>0</InstanceID>", Answer) Then Return -1
        Return ParseVolume(Answer)
    End Function

    ''' <summary>
    ''' Volume that matches the slider of SetDeviceOrGroupVolume, -1 on error.
    ''' </summary>
    Public Function GetDeviceOrGroupVolume(Device As UpnpDevice) As Integer
        If Device IsNot Nothing AndAlso Device.CanSetGroupVolume AndAlso IsGrouped(Device) Then
            Dim GroupVolume As Integer = GetGroupVolume(Device)
            ' When the group volume cannot be read, the master volume of this speaker is
            ' returned instead.
            If GroupVolume >= 0 Then Return GroupVolume
        End If
        Return GetVolume(Device)
    End Function

    'takes the value out of a GetVolume answer, -1 on error
    Private Shared Function ParseVolume(Answer As String) As Integer
        Try
            Dim I As Integer = Answer.IndexOf("<CurrentVolume>", StringComparison.OrdinalIgnoreCase)
            If I < 0 Then Return -1
            I += "<CurrentVolume>".Length
            Dim J As Integer = Answer.IndexOf("<", I)
            If J <= I Then Return -1
            Dim Value As Integer
            If Not Integer.TryParse(Answer.Substring(I, J - I).Trim(), Value) Then Return -1
            ' Clamped to the slider range, e.g. 105 gives 100.
            Return Math.Max(0, Math.Min(100, Value))
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Track data that the renderer reports itself. GetPositionInfo of the AVTransport service
    ''' gives the meta data of the current track as escaped xml in TrackMetaData, the title is
    ''' pulled out of it. Returns nothing on error or when the renderer has no AVTransport.
    ''' </summary>
    Public Function GetTrackInfo(Device As UpnpDevice) As RendererTrackInfo
        If Device Is Nothing OrElse Not Device.CanPlay Then Return Nothing
        Try
            Dim Answer As String = ""
            If Not Soap(Device.AvTransportUrl, AvTransportType, "GetPositionInfo", "<InstanceID>0</InstanceID>", Answer) Then Return Nothing
            Dim Doc As New XmlDocument()
            Doc.LoadXml(Answer)
            Dim Result As New RendererTrackInfo
            Dim MetaNode As XmlNode = Doc.GetElementsByTagName("TrackMetaData").Item(0)
            Dim MetaXml As String = If(MetaNode Is Nothing, "", MetaNode.InnerText.Trim())
            ' NOT_IMPLEMENTED is the UPnP value for missing metadata. An empty result is
            ' returned rather than Nothing, so the caller can tell "no data" from a failed
            ' call.
            If MetaXml.Length = 0 OrElse MetaXml = "NOT_IMPLEMENTED" Then Return Result
            Dim MetaDoc As New XmlDocument()
            MetaDoc.LoadXml(MetaXml)
            For Each Node As XmlElement In MetaDoc.GetElementsByTagName("*")
                ' Only leaf elements with one text child go into Raw, so container elements do
                ' not repeat the text of their children.
                If Node.ChildNodes.Count <> 1 OrElse Node.FirstChild.NodeType <> XmlNodeType.Text Then Continue For
                Dim Value As String = Node.InnerText.Trim()
                If Value.Length > 0 Then Result.Raw.Add("renderer " & Node.LocalName & "=" & Value)
            Next
            Result.Title = BestTrackTitle(MetaDoc)
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'best title out of the meta data of a track: streamContent first, artist - title for a song,
    'otherwise title with artist or creator. Titles that are uris or x- protocols are left out.
    Private Shared Function BestTrackTitle(Doc As XmlDocument) As String
        Dim StreamContent As String = LocalText(Doc, "streamContent")
        ' A streamContent starting with ZPSTR_ is discarded, so title, artist and creator
        ' decide below.
        If StreamContent.StartsWith("ZPSTR_", StringComparison.OrdinalIgnoreCase) Then StreamContent = ""
        ' E.g. "TYPE=SNG|TITLE Song|ARTIST Band" gives "Band - Song". With no title the artist
        ' alone is dropped, and the title fields below decide.
        If StreamContent.StartsWith("TYPE=SNG|", StringComparison.OrdinalIgnoreCase) Then
            Dim SongTitle As String = ""
            Dim SongArtist As String = ""
            For Each Part As String In StreamContent.Split("|"c)
                ' 6 and 7 are the lengths of "TITLE " and "ARTIST ".
                If Part.StartsWith("TITLE ", StringComparison.OrdinalIgnoreCase) Then SongTitle = Part.Substring(6).Trim()
                If Part.StartsWith("ARTIST ", StringComparison.OrdinalIgnoreCase) Then SongArtist = Part.Substring(7).Trim()
            Next
            StreamContent = If(SongArtist.Length > 0 AndAlso SongTitle.Length > 0, SongArtist & " - " & SongTitle, SongTitle)
        End If
        If StreamContent.Length > 0 Then Return StreamContent

        Dim Title As String = LocalText(Doc, "title")
        ' A title that is a url or an x- protocol uri is no readable title.
        If Title.Contains("://") OrElse Title.StartsWith("x-", StringComparison.OrdinalIgnoreCase) Then Title = ""
        Dim Artist As String = LocalText(Doc, "artist")
        If Artist.Length = 0 Then Artist = LocalText(Doc, "creator")
        If Artist.Length > 0 AndAlso Title.Length > 0 Then Return Artist & " - " & Title
        Return Title
    End Function

    'content of the first element named LocalName, namespaces not evaluated
    Private Shared Function LocalText(Doc As XmlDocument, LocalName As String) As String
        ' LocalName goes into the expression as is, so it must not contain a quote. The
        ' callers pass fixed names.
        Dim Node As XmlNode = Doc.SelectSingleNode("//*[local-name()='" & LocalName & "']")
        If Node IsNot Nothing Then Return Node.InnerText.Trim()
        Return ""
    End Function

    ''' <summary>
    ''' Reads the transport state of the renderer, e.g. to check whether it still plays.
    ''' </summary>
    ''' <returns>The transport state of the AVTransport service
    ''' (PLAYING, TRANSITIONING, PAUSED_PLAYBACK, STOPPED or NO_MEDIA_PRESENT),
    ''' empty string on error.</returns>
    Public Function GetTransportState(Device As UpnpDevice) As String
        If Device Is Nothing OrElse Not Device.CanPlay Then Return ""
        Dim Answer As String = ""
        If Not Soap(Device.AvTransportUrl, AvTransportType, "GetTransportInfo", "<InstanceID>0</InstanceID>", Answer) Then Return ""
        Try
            Dim I As Integer = Answer.IndexOf("<CurrentTransportState>", StringComparison.OrdinalIgnoreCase)
            If I < 0 Then Return ""
            I += "<CurrentTransportState>".Length
            Dim J As Integer = Answer.IndexOf("<", I)
            If J <= I Then Return ""
            ' E.g. "PLAYING". Whitespace around the value is trimmed.
            Return Answer.Substring(I, J - I).Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' SOAP post of the action to the control url of the service, builds the envelope itself.
    ''' Returns True when the renderer accepted the action. The overload with Answer hands back the
    ''' http answer as it came in, GetVolume and the other readers take their value from it.
    ''' </summary>
    Private Function Soap(ControlUrl As String, ServiceType As String, Action As String, Arguments As String) As Boolean
        Dim Discarded As String = ""
        Return Soap(ControlUrl, ServiceType, Action, Arguments, Discarded)
    End Function

    Private Function Soap(ControlUrl As String, ServiceType As String, Action As String, Arguments As String, ByRef Answer As String) As Boolean
        ' Cleared first, so a failed call never leaves an older value in Answer.
        Answer = ""
        Try
            Dim Envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                                     "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" &
                                     "<s:Body>" &
                                     "<u:" & Action & " xmlns:u=""" & ServiceType & """>" &
                                     Arguments &
                                     "</u:" & Action & ">" &
                                     "</s:Body>" &
                                     "</s:Envelope>"
            Using Request As New HttpRequestMessage(HttpMethod.Post, ControlUrl)
                Request.Content = New StringContent(Envelope, Encoding.UTF8, "text/xml")
                ' The header value is quoted and names service and action, e.g.
                ' "urn:schemas-upnp-org:service:AVTransport:1#Play".
                Request.Headers.Add("SOAPACTION", """" & ServiceType & "#" & Action & """")
                Request.Headers.UserAgent.Clear()
                Request.Headers.UserAgent.ParseAdd(UserAgent)
                ' One token covers sending, the response headers and reading the body, so a
                ' call never takes much longer than HttpTimeOutMs.
                Using Cancel As New CancellationTokenSource(HttpTimeOutMs)
                    Using Response As HttpResponseMessage = Client.Send(Request, Cancel.Token)
                        ' The body is read before the status check, so a refused action logs
                        ' the SOAP fault the renderer sent.
                        Using Stream As Stream = Response.Content.ReadAsStream(Cancel.Token)
                            Using Reader As New StreamReader(Stream, Encoding.UTF8)
                                Answer = Reader.ReadToEnd()
                            End Using
                        End Using
                        If Response.IsSuccessStatusCode Then Return True
                        Logging.WriteLine("ClsUpnpRenderer::" & Action & " failed: http " & CInt(Response.StatusCode) & " " & Answer)
                        ' Every refusal or timeout also raises UpnpError, including those of
                        ' the polling readers like GetVolume and GetTransportState.
                        RaiseError("The renderer refused " & Action, Nothing)
                        Return False
                    End Using
                End Using
            End Using
        Catch ex As OperationCanceledException
            Logging.WriteLine("ClsUpnpRenderer::" & Action & ": timed out")
            RaiseError("Could not reach the renderer", ex)
            Return False
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::" & Action & ": " & ex.ToString())
            RaiseError("Could not reach the renderer", ex)
            Return False
        End Try
    End Function

    Private Function HttpGet(Url As String) As String
        Try
            Using Request As New HttpRequestMessage(HttpMethod.Get, Url)
                Request.Headers.UserAgent.Clear()
                Request.Headers.UserAgent.ParseAdd(UserAgent)
                Using Cancel As New CancellationTokenSource(HttpTimeOutMs)
                    Using Response As HttpResponseMessage = Client.Send(Request, Cancel.Token)
                        If Not Response.IsSuccessStatusCode Then
                            Logging.WriteLine("ClsUpnpRenderer::HttpGet(" & Url & "): http " & CInt(Response.StatusCode))
                            Return ""
                        End If
                        Using Stream As Stream = Response.Content.ReadAsStream(Cancel.Token)
                            Using Reader As New StreamReader(Stream, Encoding.UTF8)
                                Return Reader.ReadToEnd()
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Logging.WriteLine("ClsUpnpRenderer::HttpGet(" & Url & "): " & ex.Message)
            Return ""
        End Try
    End Function

    'builds a DIDL-Lite meta data block for the stream url, some renderers need it
    Private Shared Function BuildDidl(StreamUrl As String, Title As String) As String
        ' An empty or blank title is sent as "Radio".
        Dim Name As String = If(String.IsNullOrWhiteSpace(Title), "Radio", Title.Trim())
        Return "<DIDL-Lite xmlns=""urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/"" xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:upnp=""urn:schemas-upnp-org:metadata-1-0/upnp/"">" &
               "<item id=""0"" parentID=""-1"" restricted=""1"">" &
               "<dc:title>" & XmlEscape(Name) & "</dc:title>" &
               "<upnp:class>object.item.audioItem.audioBroadcast</upnp:class>" &
               "<res protocolInfo=""http-get:*:audio/mpeg:DLNA.ORG_PN=MP3;DLNA.ORG_OP=00;DLNA.ORG_FLAGS=01700000000000000000000000000000"">" & XmlEscape(StreamUrl) & "</res>" &
               "</item></DIDL-Lite>"
    End Function

    Private Shared Function XmlEscape(Value As String) As String
        If Value Is Nothing Then Return ""
        ' "&" has to go first, or the "&" of an already written "&lt;" would be escaped again.
        ' E.g. "a<b" gives "a&lt;b", not "a&amp;lt;b".
        Return Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    'takes a header value out of the answer of the ssdp search, the headers are case insensitive
    Private Shared Function HeaderValue(Answer As String, Header As String) As String
        Try
            ' Both line ends are accepted, since some devices answer with bare LF.
            For Each Line As String In Answer.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim I As Integer = Line.IndexOf(":"c)
                ' A line without a colon, or one starting with it, carries no header.
                If I < 1 Then Continue For
                If String.Equals(Line.Substring(0, I).Trim(), Header, StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(I + 1).Trim()
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    'control urls are often relative to the device description, build the full url
    Private Shared Function Combine(BaseUrl As String, ControlUrl As String) As String
        Try
            If ControlUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
               ControlUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return ControlUrl
            Return New Uri(New Uri(BaseUrl), ControlUrl).ToString()
        Catch ex As Exception
            ' When the base is not a valid url, the control url is passed on unchanged.
            Return ControlUrl
        End Try
    End Function

    Private Shared Function NodeText(Doc As XmlDocument, Ns As XmlNamespaceManager, XPath As String) As String
        Try
            Dim Node As XmlNode = Doc.SelectSingleNode(XPath, Ns)
            If Node Is Nothing Then Return ""
            Return Node.InnerText.Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function ChildText(Node As XmlNode, Ns As XmlNamespaceManager, XPath As String) As String
        Try
            Dim Child As XmlNode = Node.SelectSingleNode(XPath, Ns)
            If Child Is Nothing Then Return ""
            Return Child.InnerText.Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The event is posted and runs later, so the calling Soap has already returned False when
    ''' the handler sees the message.
    ''' </summary>
    Private Sub RaiseError(Message As String, Ex As Exception)
        Post(Sub() RaiseEvent UpnpError(Message, Ex))
    End Sub

    Private Sub Post(Action As Action)
        Try
            ' Exceptions of an event handler are swallowed. With the thread pool fallback
            ' context, an unhandled one would otherwise end the process.
            UiContext.Post(Sub()
                               Try
                                   Action()
                               Catch ex As Exception
                               End Try
                           End Sub, Nothing)
        Catch ex As Exception
        End Try
    End Sub

End Class
