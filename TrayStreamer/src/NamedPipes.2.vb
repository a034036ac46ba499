Imports System.IO
Imports System.IO.Pipes
Imports System.Security.Principal
Imports System.Threading

''' <summary>
''' NamedPipes keeps the pipe name, the token and the stop flag in Shared fields, so every Server,
''' Client and outer instance in the process uses the same values. Setting a name or token on any
''' one of them changes it for all, and StopServer or StopClient ends the loops of both kinds.
''' </summary>
Public Class NamedPipes
    Private Shared _PipeName As String = "testpipe"
    Private Shared _SecurityToken As String = "I am the one true server!"
    ''' <summary>
    ''' Every loop reads this flag. StartServer and StartClient clear it, and an IOException in a
    ''' server thread sets it.
    ''' </summary>
    Private Shared StopClientServer As Boolean = False

    Public WriteOnly Property SetSecurityToken As String
        Set(value As String)
            ' An empty value is ignored, so the previous token stays in use.
            If Not value = String.Empty Then _SecurityToken = value
        End Set
    End Property


    Public Property SetPipeName As String
        Get
            Return _PipeName
        End Get
        Set(value As String)
            If Not value = String.Empty Then _PipeName = value
        End Set
    End Property


    Public Class Server

        Public WriteOnly Property SetSecurityToken As String
            Set(value As String)
                If Not value = String.Empty Then _SecurityToken = value
            End Set
        End Property

        ''' <summary>
        ''' Sets the number of worker threads per round and the instance limit for each pipe. Zero
        ''' or negative values are ignored. ReDim Preserve resizes the message slots and keeps any
        ''' queued messages: a value of 3 gives slots 0 to 3, and the threads use ids 0 to 2.
        ''' </summary>
        Public Property SetServers As Int32
            Get
                Return NumThreads
            End Get
            Set(value As Int32)
                If value > 0 Then
                    NumThreads = value
                    ReDim Preserve _SendMessage(NumThreads)
                End If
            End Set
        End Property

        Public Property SetPipeName As String
            Get
                Return _PipeName
            End Get
            Set(value As String)
                If Not value = String.Empty Then _PipeName = value
            End Set
        End Property

        Public ReadOnly Property LaststatusMessage() As String
            Get
                Return _LastStatusMessage
            End Get
        End Property

        Public Delegate Sub GotErrorEventHandler()
        Public Event GotError As GotErrorEventHandler
        Public Delegate Sub IsConnectedEventHandler(ThreadId As Int32)
        Public Event IsConnected As IsConnectedEventHandler
        Public Delegate Sub ReceivedDataEventHandler(Message As String)
        Public Event ReceivedData As ReceivedDataEventHandler

        Private _LastStatusMessage As String = ""
        Private Shared NumThreads As Integer = 1
        ''' <summary>
        ''' Holds one pending outgoing message per thread id, shared by all Server instances. A VB
        ''' array bound is the upper index, so there are NumThreads + 1 slots.
        ''' </summary>
        Private Shared _SendMessage(NumThreads) As String

        ''' <summary>
        ''' The constructor starts listening at once, so the thread uses whatever shared settings
        ''' are in place when it runs.
        ''' </summary>
        Public Sub New(Pipename As String)
            If Pipename = String.Empty Then
                _PipeName = "testpipe"
                _LastStatusMessage = "No pipename given, setted it to 'testpipe'"
            Else
                _PipeName = Pipename
            End If
            StartServer()
        End Sub

        Public Sub StartServer()
            StopClientServer = False
            ' A new Thread is a foreground thread by default, so it can keep the process alive
            ' until the stop flag ends the loop.
            Dim ThreadStart = New Thread(New ThreadStart(AddressOf ServerLoop))
            ThreadStart.Start()
        End Sub

        ''' <summary>
        ''' Only sets the flag. Threads notice it at their next check: within about 100 ms while
        ''' waiting for a client, or up to a second inside a session.
        ''' </summary>
        Public Sub StopServer()
            StopClientServer = True
        End Sub

        ''' <summary>
        ''' Each round starts NumThreads ServerThread workers with ids 0 to N-1. It then polls every
        ''' 250 ms, clears each finished thread's slot and counts it down, and starts a new round
        ''' once the count reaches zero. With N = 2, thread 0 ending leaves 1, and thread 1 ending
        ''' leaves 0, which starts the next round.
        ''' </summary>
        Private Sub ServerLoop()
            Dim Counter As Int32
            Dim ServerThreads(NumThreads) As Threading.Thread
            While Not StopClientServer
                ' Wait for connections
                _LastStatusMessage = "Waiting for client connect..."
                For Counter = 0 To NumThreads - 1
                    ServerThreads(Counter) = New Threading.Thread(AddressOf ServerThread)
                    ServerThreads(Counter).Start(Counter)
                Next Counter
                ' After the For loop, Counter equals NumThreads, so it counts the threads still
                ' running.
                While Counter > 0
                    Threading.Thread.Sleep(250)
                    For Counter2 = 0 To NumThreads - 1
                        ' Once the stop flag is set, every index counts down on the same pass, so
                        ' the wait ends without joining the threads.
                        If StopClientServer OrElse (Not ServerThreads(Counter2) Is Nothing AndAlso ServerThreads(Counter2).Join(250)) Then
                            If Not ServerThreads(Counter2) Is Nothing Then ServerThreads(Counter2) = Nothing
                            Counter -= 1
                        End If
                    Next
                End While
            End While
        End Sub

        Private Sub ServerThread(data As Object)
            Dim ThreadId As Int32
            Try
                ' NumThreads is passed as the instance limit so all workers of a round can open
                ' the same pipe name. An IOException here lands in the outer catch and stops the
                ' whole server.
                Using PipeStream = New NamedPipeServerStream(_PipeName, PipeDirection.InOut, NumThreads)
                    ' Wait for a client to connect
                    Try
                        ThreadId = CType(data, Int32)
                    Catch ex As Exception
                        ' do nothing
                    End Try
                    ' The connection wait is started but not awaited. The loop polls IsConnected
                    ' every 100 ms, and Exit Sub still disposes the stream through Using.
                    PipeStream.WaitForConnectionAsync()
                    While Not PipeStream.IsConnected
                        Threading.Thread.Sleep(100)
                        If StopClientServer Then Exit Sub
                    End While
                    ' The server sends the token and must get "ACK" back before IsConnected is
                    ' raised. After that, once a second it resends the token, expects ACK, then
                    ' writes any pending message for this thread id and clears its slot. Any other
                    ' reply, including the empty string ReadString returns on failure, ends the
                    ' session and the thread, and ServerLoop then counts it as finished.
                    Try
                        Dim ss = New StreamString(PipeStream)
                        If PipeStream.IsConnected Then
                            ss.WriteString(_SecurityToken)
                            If ss.ReadString <> "ACK" Then Exit Try
                            RaiseEvent IsConnected(ThreadId)
                            While PipeStream.IsConnected
                                ss.WriteString(_SecurityToken)
                                If ss.ReadString <> "ACK" Then Exit Try
                                If Not _SendMessage(ThreadId) = String.Empty Then
                                    ss.WriteString(_SendMessage(ThreadId))
                                    _SendMessage(ThreadId) = String.Empty
                                End If
                                If StopClientServer Then Exit Try
                                Threading.Thread.Sleep(1000)
                            End While
                        End If
                    Catch ex As Exception
                        _LastStatusMessage = "ServerThread ERROR::client connected: " & ex.Message
                        RaiseEvent GotError()
                    End Try
                End Using
            Catch ex As IOException
                ' An IOException outside a client session sets the shared stop flag, ending this
                ' server's loops and any running client loop.
                StopClientServer = True
                _LastStatusMessage = "ServerThread ERROR: " & ex.Message
                RaiseEvent GotError()
            Catch ex As Exception
                _LastStatusMessage = "ServerThread ERROR: " & ex.Message
                RaiseEvent GotError()
            End Try
        End Sub

        ''' <summary>
        ''' Queues a message for that thread's next one-second tick, and a second call before then
        ''' replaces the first. Negative ids and empty messages are ignored. An id beyond the array
        ''' is caught and only sets the status message.
        ''' </summary>
        Public Sub SendMessage(ThreadId As Int32, Message As String)
            If ThreadId < 0 OrElse Message = String.Empty Then Exit Sub
            Try
                _SendMessage(ThreadId) = Message
            Catch ex As Exception
                _LastStatusMessage = "Sendmessage::Error: " & ex.Message
            End Try
        End Sub

    End Class

    Public Class Client
        Private PipeClient As NamedPipeClientStream
        Private _LastStatusMessage As String = ""

        Public WriteOnly Property SetSecurityToken As String
            Set(value As String)
                If Not value = String.Empty Then _SecurityToken = value
            End Set
        End Property

        Public Property SetPipeName As String
            Get
                Return _PipeName
            End Get
            Set(value As String)
                If Not value = String.Empty Then _PipeName = value
            End Set
        End Property

        Public ReadOnly Property LaststatusMessage() As String
            Get
                Return _LastStatusMessage
            End Get
        End Property

        Public Delegate Sub GotErrorEventHandler()
        Public Event GotError As GotErrorEventHandler
        Public Delegate Sub IsConnectedEventHandler()
        Public Event IsConnected As IsConnectedEventHandler
        Public Delegate Sub ReceivedDataEventHandler(Message As String)
        Public Event ReceivedData As ReceivedDataEventHandler

        Public Sub New(Pipename As String)
            If Pipename = String.Empty Then
                _PipeName = "testpipe"
                _LastStatusMessage = "No pipename given, set it to 'testpipe'"
            Else
                _PipeName = Pipename
            End If
            StartClient()
        End Sub

        Public Sub StartClient()
            StopClientServer = False
            Dim ThreadStart = New Thread(New ThreadStart(AddressOf ClientLoop))
            ThreadStart.Start()
        End Sub

        Public Sub StopClient()
            StopClientServer = True
        End Sub

        ''' <summary>
        ''' Reconnects whenever the pipe is missing or disconnected, then checks that the first
        ''' string read equals the token. While the server keeps sending the token, the client
        ''' answers ACK and reads again every 100 ms. The first other string ends the inner loop: a
        ''' message such as "hello" is raised as ReceivedData, while an empty result (timeout or
        ''' closed pipe) is dropped.
        ''' </summary>
        Private Sub ClientLoop()
            Dim Result As String
            Try
                While Not StopClientServer
                    If PipeClient Is Nothing OrElse Not PipeClient.IsConnected Then
                        If PipeClient IsNot Nothing Then PipeClient.Dispose()
                        ' "." means the local machine. The Impersonation level allows the server
                        ' to impersonate this client.
                        PipeClient = New NamedPipeClientStream(".", _PipeName, PipeDirection.InOut, PipeOptions.None, TokenImpersonationLevel.Impersonation)
                        _LastStatusMessage = "Connecting to server..."
                        ' The connection is started but not awaited. It is polled every 100 ms,
                        ' and the stop flag leaves both loops.
                        PipeClient.ConnectAsync()
                        While Not PipeClient.IsConnected
                            Threading.Thread.Sleep(100)
                            If StopClientServer Then Exit While
                        End While
                        If StopClientServer Then Exit While
                        RaiseEvent IsConnected()
                    End If
                    Dim ss As New StreamString(PipeClient)
                    Result = ss.ReadString()
                    ' Validate the server's signature string
                    If Result = _SecurityToken Then
                        ss.WriteString("ACK")
                        Result = ss.ReadString
                        If Result = _SecurityToken Then ss.WriteString("ACK")
                        While Result = _SecurityToken
                            Threading.Thread.Sleep(100)
                            Result = ss.ReadString()
                            If Result = _SecurityToken Then ss.WriteString("ACK")
                        End While
                        If Not Result = String.Empty Then
                            RaiseEvent ReceivedData(Result)
                        End If
                    Else
                        _LastStatusMessage = "Server could not be verified."
                        RaiseEvent GotError()
                    End If
                    Threading.Thread.Sleep(500)
                End While
                ' Reached only after the stop flag ends the outer loop.
                PipeClient.Close()
                PipeClient.Dispose()
            Catch ex As Exception
                If PipeClient IsNot Nothing Then PipeClient.Dispose()
                _LastStatusMessage = "ClientLoop Error: " & ex.Message
                RaiseEvent GotError()
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the caller's thread. It waits for the server's next token, answers ACK, then
        ''' writes the message 100 ms later. A token mismatch closes the pipe, so ClientLoop
        ''' reconnects on its next pass.
        ''' </summary>
        Public Sub SendMessage(Message As String)
            If PipeClient Is Nothing OrElse Not PipeClient.IsConnected Then
                _LastStatusMessage = "Client not connected"
                RaiseEvent GotError()
            Else
                Try
                    Dim ss = New StreamString(PipeClient)
                    Dim Result As String = ss.ReadString()
                    ' Validate the server's signature string
                    If Result <> _SecurityToken Then
                        _LastStatusMessage = "Sendmessage: Server could not be verified."
                        RaiseEvent GotError()
                        PipeClient.Close()
                        Exit Sub
                    End If
                    ss.WriteString("ACK")
                    Threading.Thread.Sleep(100)
                    ss.WriteString(Message)
                Catch ex As Exception
                    _LastStatusMessage = "Sendmessage::Error: " & ex.Message
                    RaiseEvent GotError()
                End Try
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Frames each string as a two-byte big-endian length followed by UTF-16 little-endian bytes
    ''' with no byte-order mark.
    ''' </summary>
    Public Class StreamString

        Private ReadOnly _IoStream As Stream
        Private ReadOnly StreamEncoding As System.Text.UnicodeEncoding

        '  Constructor
        Public Sub New(ioStream As Stream)
            StreamEncoding = New System.Text.UnicodeEncoding(False, False)
            _IoStream = ioStream
            ' Reads and writes time out after 10 seconds only on streams that support timeouts.
            If _IoStream.CanTimeout Then
                _IoStream.ReadTimeout = 10000
                _IoStream.WriteTimeout = 10000
            End If
        End Sub

        Public Function ReadString() As String
            Try
                ' The length is high byte × 256 + low byte, so bytes 0x00 0x0A mean 10 bytes, or 5
                ' characters. At end of stream ReadByte gives -1 twice, which makes -257;
                ' CreateInstance then throws and the catch returns "".
                Dim len As Int32 = CType(_IoStream.ReadByte() * 256, Int32)
                len += CType(_IoStream.ReadByte(), Integer)
                Dim inBuffer = Array.CreateInstance(GetType(Byte), len)
                Dim offset As Int32 = 0
                While offset < len
                    Dim count As Int32 = _IoStream.Read(CType(inBuffer, Byte()), offset, len - offset)
                    ' A read of zero bytes means the pipe closed partway through a message.
                    If count <= 0 Then Return ""
                    offset += count
                End While
                Return StreamEncoding.GetString(CType(inBuffer, Byte()))
            Catch
                Return ""
            End Try
        End Function

        Public Function WriteString(outString As String) As Int32
            Dim outBuffer As Byte() = StreamEncoding.GetBytes(outString)
            Dim len As Int32 = outBuffer.Length
            ' Only the first 65535 bytes are sent, since the length must fit in two bytes.
            If len > UInt16.MaxValue Then len = UInt16.MaxValue

            With _IoStream
                .WriteByte(CType(len \ 256, Byte))
                .WriteByte(CType(len And 255, Byte))
                .Write(outBuffer, 0, len)
                .Flush()
                ' Returns the bytes written including the two-byte header, so "ACK" (6 bytes)
                ' returns 8.
                Return len + 2
            End With
        End Function

    End Class


End Class
