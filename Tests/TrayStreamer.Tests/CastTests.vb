Imports Tray_Streamer

' Casting to a UPnP/DLNA renderer, each test against the stand-in renderer of stubs/UpnpRenderer.
' The SSDP search goes to a multicast group, so these run only inside a network namespace with
' loopback alone (stubs/UpnpRenderer/netns.sh, then "ip netns exec tsnet ..."): nothing leaves
' the machine.
<Collection("Program")>
Public Class CastTests

    Private Const StreamUrl As String = "http://127.0.0.1:8000/live.mp3"
    ''' <summary>
    ''' The cast tests compare this exact text with what the renderer logs for SetAVTransportURI and
    ''' with what it reports back as track info.
    ''' </summary>
    Private Const DiscoverMs As Integer = 1500

    ''' <summary>
    ''' The stand-in renderer as a child process on a free port. Lines collects what it prints,
    ''' one line per SOAP action it was sent.
    ''' </summary>
    Private NotInheritable Class StandIn
        Implements IDisposable

        ''' <summary>
        ''' The output-reader thread appends to this list and Logged searches it, so every access
        ''' locks the list itself.
        ''' </summary>
        Public ReadOnly Lines As New List(Of String)
        Private ReadOnly Proc As Diagnostics.Process
        ''' <summary>
        ''' This is set when the child prints a line starting "READY ". The constructor therefore
        ''' returns only after the renderer has announced itself.
        ''' </summary>
        Private ReadOnly Ready As New Threading.ManualResetEventSlim(False)

        ''' <summary>
        ''' Name is what discovery must later report as DisplayName. Volume is the renderer's
        ''' starting volume, which VolumeSliderSetsTheRendererVolume reads back as 20.
        ''' </summary>
        Public Sub New(Name As String, Volume As Integer)
            Dim Exe As String = Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "UpnpRenderer.exe")
            ' The name is quoted so that "Kitchen Speaker" stays a single argument despite its
            ' space.
            Dim Args As String = "--name """ & Name & """ --port " & FreePort() & " --volume " & Volume & " --stdin"
            Dim Info As New Diagnostics.ProcessStartInfo With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            ' Under Mono, the renderer is started through the same runtime binary that runs the
            ' tests, with the quoted .exe path as its first argument. Elsewhere the .exe is
            ' started directly.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                Info.FileName = Diagnostics.Process.GetCurrentProcess().MainModule.FileName
                Info.Arguments = """" & Exe & """ " & Args
            Else
                Info.FileName = Exe
                Info.Arguments = Args
            End If
            Proc = Diagnostics.Process.Start(Info)
            ' The handler runs on a reader thread once per line. A Nothing Data arrives when the
            ' process closes its output, and it is skipped.
            AddHandler Proc.OutputDataReceived, Sub(s, e)
                                                     If e.Data Is Nothing Then Return
                                                     SyncLock Lines
                                                         Lines.Add(e.Data)
                                                     End SyncLock
                                                     If e.Data.StartsWith("READY ") Then Ready.Set()
                                                 End Sub
            ' Reading starts only after the handler is attached, so the READY line cannot go
            ' unseen.
            Proc.BeginOutputReadLine()
            ' The constructor waits up to 15 s for READY and fails the test if it does not come.
            Assert.True(Ready.Wait(15000), "the stand-in renderer did not start")
        End Sub

        ''' <summary>The stand-in prints a line before it answers, but the line is read on another thread, so it is waited for.</summary>
        Public Function Logged(Action As String) As String
            ' Returns the latest matching line, so a repeated action reports its last call. After
            ' 2 s with no match it returns Nothing, which PlaylistUrlIsNotSentToTheRenderer
            ' asserts.
            Dim Line As String = Nothing
            WaitFor(Function()
                        SyncLock Lines
                            ' The action name must be followed by a space, so "Play" matches only
                            ' the Play action's own line.
                            Line = Lines.LastOrDefault(Function(l) l.StartsWith(Action & " "))
                        End SyncLock
                        Return Line IsNot Nothing
                    End Function, 2000)
            Return Line
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' An InvalidOperationException from HasExited, Kill or WaitForExit is swallowed so
            ' that Proc.Dispose is still reached. The 5 s wait lets the process end before the
            ' next test starts its own.
            Try
                If Not Proc.HasExited Then Proc.Kill()
                Proc.WaitForExit(5000)
            Catch ex As InvalidOperationException
            End Try
            Proc.Dispose()
        End Sub

        Private Shared Function FreePort() As Integer
            ' Binding port 0 on loopback lets the OS pick an unused port. The listener is stopped
            ' at once so the renderer can bind that port.
            Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            Probe.Start()
            Dim Port As Integer = DirectCast(Probe.LocalEndpoint, Net.IPEndPoint).Port
            Probe.Stop()
            Return Port
        End Function
    End Class

    Private Shared Sub RequireLoopbackOnly()
        ' Any interface other than loopback that is up fails the test. This keeps the SSDP
        ' multicast search from reaching a real network, since inside the namespace only loopback
        ' exists.
        Dim Others = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso n.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up).Select(Function(n) n.Name).ToList()
        Assert.True(Others.Count = 0, "SSDP would leave the machine through " & String.Join(", ", Others) & ": run the tests inside the namespace of stubs/UpnpRenderer/netns.sh")
    End Sub

    'the renderer found by a refresh of the menu, as FrmMain gets it from RendererFound
    Private Shared Function Discover(Upnp As ClsUpnpRenderer) As ClsUpnpRenderer.UpnpDevice
        RequireLoopbackOnly()
        ' A thread-safe collection carries each device from the RendererFound handler to the test
        ' thread.
        Dim Found As New Collections.Concurrent.BlockingCollection(Of ClsUpnpRenderer.UpnpDevice)
        ' The handler is attached before Clear and DiscoverAsync, so no device raised during the
        ' search is lost.
        AddHandler Upnp.RendererFound, Sub(NewDevice) Found.Add(NewDevice)
        ' Clear empties the renderer list, so Renderers afterwards holds only what this search
        ' found. RefreshListsTheRendererUnderItsName expects exactly one entry.
        Upnp.Clear()
        Upnp.DiscoverAsync(DiscoverMs).GetAwaiter().GetResult()
        Dim Device As ClsUpnpRenderer.UpnpDevice = Nothing
        ' TryTake waits up to 5 s more for the first device. Only that first device is returned.
        Assert.True(Found.TryTake(Device, 5000), "no renderer was found")
        Return Device
    End Function

    <Fact>
    Public Sub RefreshListsTheRendererUnderItsName()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Dim Upnp As New ClsUpnpRenderer
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(Upnp)
            ' The display name comes from the --name argument the renderer was started with.
            Assert.Equal("Kitchen Speaker", Device.DisplayName)
            Assert.True(Device.CanPlay)
            Assert.Single(Upnp.Renderers)
        End Using
    End Sub

    <Fact>
    Public Sub CastSendsTheStreamUrlAndTitle()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Dim Upnp As New ClsUpnpRenderer
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(Upnp)
            ' A plain stream URL is accepted. The SetAVTransportURI line must then hold both the
            ' URL and the title inside the dc:title element of the metadata.
            Assert.True(Upnp.Play(Device, StreamUrl, "Radio Test FM"))
            Dim Loaded As String = Renderer.Logged("SetAVTransportURI")
            Assert.Contains("CurrentURI=" & StreamUrl, Loaded)
            Assert.Contains("<dc:title>Radio Test FM</dc:title>", Loaded)
            ' After the URI load, a separate Play action must follow, and the renderer then
            ' reports PLAYING.
            Assert.NotNull(Renderer.Logged("Play"))
            Assert.Equal("PLAYING", Upnp.GetTransportState(Device))
        End Using
    End Sub

    <Fact>
    Public Sub PlaylistUrlIsNotSentToTheRenderer()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Dim Upnp As New ClsUpnpRenderer
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(Upnp)
            ' A playlist address is refused: Play returns False, no SetAVTransportURI reaches the
            ' renderer, and it still reports NO_MEDIA_PRESENT.
            Assert.False(Upnp.Play(Device, "http://127.0.0.1:8000/listen.m3u", "Radio Test FM"))
            Assert.Null(Renderer.Logged("SetAVTransportURI"))
            Assert.Equal("NO_MEDIA_PRESENT", Upnp.GetTransportState(Device))
        End Using
    End Sub

    ' A playlist station that plays in the program is cast with the stream it resolved to.
    <Fact>
    Public Sub APlayingPlaylistStationCastsItsStream()
        ' The program folder is created with its databases because this test plays a favourite
        ' through the real form.
        Using Renderer As New StandIn("Kitchen Speaker", 20), Server As New TestStreamServer, Program As New ProgramFolder("ts_cast_", CreateDatabases:=True) With {.DeleteAttempts = 10}
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(New ClsUpnpRenderer)
            modTS.Station = New StationDataSmall
            ' Prepares the local player so the favourite can play in the program before it is
            ' cast.
            Main.Player.EnsureDevice("", 100, 5000, False, "")
            ' The favourite points at a .pls list on the test server, so the player must resolve
            ' it to a stream first.
            modTS.Station.StationId = AddFavorite("Listed", Server.Url("/list.pls"))
            ' as after the program's start
            CallPrivate(Main, "FrmMain_Shown", Main, EventArgs.Empty)
            CallPrivate(Main, "BtnPlay_Click", Main.btnPlay, EventArgs.Empty)
            ' One played second shows that the list was resolved and the stream is running in the
            ' program.
            Assert.True(WaitFor(Function() Main.Player.PlayedSeconds >= 1))

            ' The menu item carries the device in its Tag, as the cast menu does, and clicking it
            ' casts the current station.
            CallPrivate(Main, "MnuConfigStream_click", New ToolStripMenuItem With {.Tag = Device}, EventArgs.Empty)

            ' The renderer receives the server's stream address rather than /list.pls, and the
            ' local player has stopped in favour of the cast.
            Assert.Contains("CurrentURI=" & Server.Url(), Renderer.Logged("SetAVTransportURI"))
            Assert.False(Main.Player.IsPlaying)
            ' The stop click leaves the player idle before the server and program folder are
            ' disposed.
            CallPrivate(Main, "BtnStop_Click", Main.btnStop, EventArgs.Empty)
        End Using
    End Sub

    <Fact>
    Public Sub VolumeSliderSetsTheRendererVolume()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Dim Upnp As New ClsUpnpRenderer
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(Upnp)
            ' The slider first takes the renderer's own volume, then sends its changes.
            Assert.Equal(20, Upnp.GetDeviceOrGroupVolume(Device))
            Assert.True(Upnp.SetDeviceOrGroupVolume(Device, 63))
            Assert.Contains("DesiredVolume=63", Renderer.Logged("SetVolume"))
            ' Reading the volume back after the set shows that the renderer kept the new value.
            Assert.Equal(63, Upnp.GetDeviceOrGroupVolume(Device))
        End Using
    End Sub

    <Fact>
    Public Sub TitlePollShowsWhatTheRendererReports()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Dim Upnp As New ClsUpnpRenderer
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(Upnp)
            Assert.True(Upnp.Play(Device, StreamUrl, "Radio Test FM"))
            ' Title must equal the title Play sent, and Raw must carry the renderer's unparsed
            ' answer including the res URL.
            Dim Info As ClsUpnpRenderer.RendererTrackInfo = Upnp.GetTrackInfo(Device)
            Assert.Equal("Radio Test FM", Info.Title)
            Assert.Contains("renderer res=" & StreamUrl, Info.Raw)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingTheRendererAgainStopsTheCast()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Dim Upnp As New ClsUpnpRenderer
            Dim Device As ClsUpnpRenderer.UpnpDevice = Discover(Upnp)
            Assert.True(Upnp.Play(Device, StreamUrl, "Radio Test FM"))
            ' Stop returns True, and the renderer's transport state turns to STOPPED.
            Assert.True(Upnp.Stop(Device))
            Assert.Equal("STOPPED", Upnp.GetTransportState(Device))
        End Using
    End Sub

    <Fact>
    Public Sub RendererThatWentAwayGivesNoState()
        Dim Upnp As New ClsUpnpRenderer
        ' Upnp and Device are declared outside the Using block so they outlive the renderer
        ' process.
        Dim Device As ClsUpnpRenderer.UpnpDevice
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            Device = Discover(Upnp)
        End Using
        ' PollCastState counts the empty answers, the slider sync skips -1.
        Assert.Equal("", Upnp.GetTransportState(Device))
        Assert.Equal(-1, Upnp.GetDeviceOrGroupVolume(Device))
    End Sub

    <Fact>
    Public Sub DeviceTestReportListsTheRenderer()
        Using Renderer As New StandIn("Kitchen Speaker", 20)
            ' DiagnoseAsync runs a search of its own, so the loopback check is repeated here.
            RequireLoopbackOnly()
            Dim Report As String = New ClsUpnpRenderer().DiagnoseAsync(DiscoverMs).GetAwaiter().GetResult()
            Assert.Contains("name: Kitchen Speaker", Report)
            Assert.Contains("=> listed in the menu", Report)
            ' With one renderer up, the summary counts one device that answered and one that can
            ' play.
            Assert.Contains("1 devices answered, 1 can play a stream.", Report)
        End Using
    End Sub

    <Fact>
    Public Sub WithNoRendererUpNoneIsFound()
        ' No renderer is started, so the search must come back empty.
        RequireLoopbackOnly()
        Dim Upnp As New ClsUpnpRenderer
        Dim Completed As New Collections.Concurrent.BlockingCollection(Of Integer)
        ' DiscoveryCompleted passes the total number of devices found; here it must fire with 0
        ' within 5 s.
        AddHandler Upnp.DiscoveryCompleted, Sub(Total) Completed.Add(Total)
        Assert.Empty(Upnp.DiscoverAsync(DiscoverMs).GetAwaiter().GetResult())
        Dim Count As Integer = -1
        Assert.True(Completed.TryTake(Count, 5000))
        Assert.Equal(0, Count)
        ' A fresh instance runs the diagnosis, and its report must state that nothing answered.
        Dim Report As String = New ClsUpnpRenderer().DiagnoseAsync(DiscoverMs).GetAwaiter().GetResult()
        Assert.Contains("Nothing answered at all", Report)
        Assert.Contains("0 devices answered, 0 can play a stream.", Report)
    End Sub

End Class
