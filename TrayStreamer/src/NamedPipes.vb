Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

Public Class NamedPipes

    ''' <summary>
    ''' Used when IsServerRunning, Server or Client gets a blank pipe name. Constructors read it
    ''' once, so a later change does not affect instances already built.
    ''' </summary>
    Private Shared _DefaultPipeName As String = "testpipe"
    ''' <summary>
    ''' HMAC key used when a Server or Client is built with a blank token. Both ends must hold the
    ''' same value or every handshake fails.
    ''' </summary>
    Private Shared _DefaultSecurityToken As String = "I am the one true server!"

    ''' <summary>
    ''' Blank or whitespace-only values are ignored rather than stored, so the default never becomes
    ''' empty. Accepted values are trimmed, as the constructors trim an explicit name.
    ''' </summary>
    Public Shared Property DefaultPipeName As String
        Get
            Return _DefaultPipeName
        End Get
        Set(value As String)
            If Not String.IsNullOrWhiteSpace(value) Then
                _DefaultPipeName = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same guard as DefaultPipeName, but the value is stored untrimmed. Surrounding spaces become
    ''' part of the HMAC key and must match on both ends.
    ''' </summary>
    Public Shared Property DefaultSecurityToken As String
        Get
            Return _DefaultSecurityToken
        End Get
        Set(value As String)
            If Not String.IsNullOrWhiteSpace(value) Then
                _DefaultSecurityToken = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Probes by connecting as a client. A connection within TimeOutMs returns True. Any failure
    ''' returns False, including no pipe or every server instance busy until the timeout.
    ''' </summary>
    Public Shared Function IsServerRunning(Optional PipeName As String = "", Optional TimeOutMs As Integer = 200) As Boolean
        Dim TargetPipeName As String = If(String.IsNullOrWhiteSpace(PipeName), _DefaultPipeName, PipeName.Trim)
        Try
            Using Check As New NamedPipeClientStream(".", TargetPipeName, PipeDirection.InOut, PipeOptions.None)

                ' A successful probe takes a listener instance of a running Server. Once this
                ' Using block closes the pipe, that server's handshake read or write fails and the
                ' connection is closed without a ClientConnected event.
                Check.Connect(TimeOutMs)
                Return True

            End Using
        Catch Timeout As TimeoutException
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The handshake answer to the server's random challenge: an HMAC of it keyed with the token,
    ''' so neither side sends the token itself.
    ''' </summary>
    Private Shared Function Proof(Token As String, Challenge As String, Side As String) As String
        ' The token is the HMAC key and the message is Side, a colon and the challenge. The
        ' "client" and "server" labels make the two proofs differ, so one side's answer cannot be
        ' sent back as the other's. The 32-byte SHA-256 digest always encodes to 44 Base64
        ' characters.
        Using Hmac As New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(Token))
            Return Convert.ToBase64String(Hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Side & ":" & Challenge)))
        End Using
    End Function


    ''' <summary>
    ''' Frames each message as a 4-byte length in BitConverter's byte order, followed by that many
    ''' UTF-8 bytes. Both ends must use this framing.
    ''' </summary>
    Public Class StreamString

        ''' <summary>
        ''' The cap counts encoded bytes, not characters: 1,048,576 bytes. That is about a million
        ''' ASCII characters, but only 349,525 characters that take three bytes each.
        ''' </summary>
        Public Const MaxMessageBytes As Integer = 1024 * 1024

        Private ReadOnly _IoStream As Stream
        Private ReadOnly StreamEncoding As New System.Text.UTF8Encoding(False)

        Sub New(IoStream As Stream)
            _IoStream = IoStream

            ' Reads never time out, because the read loops wait for the next message for the whole
            ' life of a connection. Writes give up after 10 seconds. If setting either value
            ' throws, the stream keeps its own timeouts.
            If _IoStream.CanTimeout Then
                Try
                    _IoStream.ReadTimeout = Timeout.Infinite
                    _IoStream.WriteTimeout = 10000
                Catch ex As Exception
                    'Do Nothing
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Returns Nothing on any failure: end of stream or an error while reading the prefix or
        ''' body, or a length outside 0 to MaxMessageBytes. Callers take Nothing as the connection
        ''' being gone. A zero length returns an empty string, which both read loops skip.
        ''' </summary>
        Public Function ReadString() As String
            Dim lenBuf(3) As Byte
            If Not ReadFully(lenBuf, 4) Then Return Nothing

            Dim len As Integer = BitConverter.ToInt32(lenBuf, 0)
            ' A rejected prefix leaves unread body bytes in the stream. Nothing resyncs, because
            ' callers end the connection on Nothing. Prefix bytes FF FF FF FF decode to -1 and are
            ' refused.
            If len < 0 OrElse len > MaxMessageBytes Then Return Nothing
            If len = 0 Then Return ""

            ' A VB array bound is the last index, so len - 1 gives exactly len bytes.
            Dim dataBuf(len - 1) As Byte
            If Not ReadFully(dataBuf, len) Then Return Nothing
            Return StreamEncoding.GetString(dataBuf)
        End Function


        ''' <returns>Bytes written, or -1 on failure</returns>
        Public Function WriteString(OutString As String) As Integer
            ' Nothing is sent as an empty string: a prefix only, and the result is 4. "abc"
            ' returns 3 + 4 = 7. An oversized message is refused before anything is written, so
            ' the stream stays in step.
            Try
                Dim OutBytes() As Byte = StreamEncoding.GetBytes(If(OutString, ""))
                If OutBytes.Length > MaxMessageBytes Then Return -1
                ' The prefix and body are two separate writes. Two threads writing at once could
                ' interleave them, which is why PipeConnection.Send holds WriteLock around this
                ' call.
                _IoStream.Write(BitConverter.GetBytes(OutBytes.Length), 0, 4)
                If OutBytes.Length > 0 Then _IoStream.Write(OutBytes, 0, OutBytes.Length)

                _IoStream.Flush()
                Return OutBytes.Length + 4

            Catch ex As Exception
                ' A broken pipe, write timeout or disposed stream comes back as -1 rather than an
                ' exception.
                Return -1

            End Try
        End Function

        ''' <summary>
        ''' Stream.Read may return fewer bytes than asked, so this loops until Count bytes are
        ''' filled. A zero return means the peer closed the pipe; that, or any exception (such as
        ''' the stream being disposed by Stop on another thread), yields False.
        ''' </summary>
        Private Function ReadFully(Buffer() As Byte, Count As Integer) As Boolean
            Dim ReadTotal As Integer = 0
            Do While ReadTotal < Count
                Dim n As Integer
                Try
                    n = _IoStream.Read(Buffer, ReadTotal, Count - ReadTotal)
                Catch ex As Exception
                    Return False
                End Try
                If n <= 0 Then Return False
                ReadTotal += n
            Loop
            Return True
        End Function

    End Class


#Region "Shared Connection Records"

    ''' <summary>
    ''' Pairs one live pipe with its framer. Both Server and Client use it; the client always uses
    ''' Id 0.
    ''' </summary>
    Private Class PipeConnection
        Public ReadOnly Id As Integer
        Public ReadOnly Stream As PipeStream
        Public ReadOnly Strings As StreamString
        ''' <summary>
        ''' Only writes are locked. Each connection is read by a single loop thread.
        ''' </summary>
        Public ReadOnly WriteLock As New Object()
        ''' <summary>
        ''' Set under the server's Locker once the handshake succeeds. SendMessage and Broadcast
        ''' skip connections still False, so no application message is written before the handshake
        ''' ends.
        ''' </summary>
        Public Verified As Boolean = False

        Sub New(Id As Integer, Stream As PipeStream)
            Me.Id = Id
            Me.Stream = Stream
            Strings = New StreamString(Stream)
        End Sub

        ''' <summary>
        ''' True only when the whole frame, prefix included, was written.
        ''' </summary>
        Public Function Send(Message As String) As Boolean
            SyncLock WriteLock
                Return Strings.WriteString(Message) >= 0
            End SyncLock
        End Function

    End Class

#End Region

#Region "Server Class"
    ''' <summary>
    ''' Runs MaxClients listener threads. Each creates a pipe instance, waits for a client, runs the
    ''' handshake, reads until the client leaves, then starts over. Events are posted to the context
    ''' captured in the constructor. Start and Stop manage the threads and streams under Locker.
    ''' </summary>
    Public Class Server
        Implements IDisposable

        Private ReadOnly PipeName As String
        Private ReadOnly SecurityToken As String

        Private ReadOnly UiContext As SynchronizationContext

        Private ReadOnly Listeners As New List(Of Thread)
        ''' <summary>
        ''' Holds connections both during and after the handshake; Verified tells them apart.
        ''' </summary>
        Private ReadOnly Connections As New Dictionary(Of Integer, PipeConnection)
        ''' <summary>
        ''' Instances still waiting for a client. They are tracked so Stop can dispose them, which
        ''' ends each listener's wait.
        ''' </summary>
        Private ReadOnly PendingStreams As New List(Of NamedPipeServerStream)
        ''' <summary>
        ''' Guards Running, Connections, PendingStreams, Listeners, NextClientId, Verified and
        ''' _MaxClients.
        ''' </summary>
        Private ReadOnly Locker As New Object()

        Private Running As Boolean = False
        ''' <summary>
        ''' Only ever incremented, so a client id is not reused during this object's lifetime, even
        ''' across Stop and Start.
        ''' </summary>
        Private NextClientId As Integer = 0

        Private _MaxClients As Integer = 4
        Private _LastStatusMessage As String = ""
        ''' <summary>
        ''' Recreated by each Start. Every listener thread reads its token once, when the thread
        ''' begins.
        ''' </summary>
        Private StopCts As CancellationTokenSource

        Public Event ClientConnected(ClientId As Integer)
        Public Event ClientDisconnected(ClientId As Integer)
        Public Event MessageReceived(ClientId As Integer, Message As String)
        Public Event GotError(Message As String)

        Public Sub New(Optional PipeName As String = "", Optional SecurityToken As String = "")
            Me.PipeName = If(String.IsNullOrWhiteSpace(PipeName), NamedPipes.DefaultPipeName, PipeName.Trim)
            Me.SecurityToken = If(String.IsNullOrWhiteSpace(SecurityToken), NamedPipes.DefaultSecurityToken, SecurityToken)
            ' Taken from the constructing thread. Without one, as in a console app, a plain
            ' SynchronizationContext posts to the thread pool. Handlers then run on pool threads
            ' and may overlap or arrive out of order.
            UiContext = If(SynchronizationContext.Current, New SynchronizationContext)
        End Sub

        ''' <summary>
        ''' Clamped to 1 through 254, the highest explicit instance count NamedPipeServerStream
        ''' accepts: 0 becomes 1 and 500 becomes 254. Changes are dropped while running, because
        ''' Start fixes the thread and instance count.
        ''' </summary>
        Public Property MaxClients As Integer
            Get
                Return _MaxClients
            End Get
            Set(value As Integer)
                If value < 1 Then value = 1
                If value > 254 Then value = 254
                SyncLock Locker
                    If Running Then Exit Property
                    _MaxClients = value

                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Read by CreateServerStream each time an instance is created, so a change while running
        ''' affects only instances created afterwards.
        ''' </summary>
        Private _RestrictToCurrentUser As Boolean = True

        ''' <summary>
        ''' When True (the default), the pipe DACL only grants full access to the
        ''' current user — no other user account can connect at all, and similarly
        ''' a too-restrictive DACL could block the agent session connecting while
        ''' running in an elevated console that impersonates the user account it needs to run
        ''' as. 
        ''' For backwards compatibility some clients may set this to false
        ''' </summary>
        Public Property RestrictToCurrentUser As Boolean
            Get
                Return _RestrictToCurrentUser
            End Get
            Set(value As Boolean)
                _RestrictToCurrentUser = value
            End Set
        End Property


        Public ReadOnly Property IsRunning As Boolean
            Get
                SyncLock Locker
                    Return Running
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy, so callers can enumerate it while clients come and go. It includes
        ''' clients still in the handshake.
        ''' </summary>
        Public ReadOnly Property ConnectedClients As List(Of Integer)
            Get
                SyncLock Locker
                    Return Connections.Keys.ToList
                End SyncLock
            End Get
        End Property


        ''' <summary>
        ''' Holds whatever message the last writing thread left, from callers or listener threads;
        ''' it is not a history.
        ''' </summary>
        Public ReadOnly Property LastStatusMessage As String
            Get
                Return _LastStatusMessage
            End Get
        End Property


        ''' <summary>
        ''' Returns True if already running. The throwaway instance finds a conflict before any
        ''' thread starts, so failure is reported to the caller at once.
        ''' </summary>
        Public Function Start() As Boolean
            SyncLock Locker
                If Running Then Return True

                'Try to create a temporary test server to see if successful
                Try
                    ' A limit of one instance makes the test fail while another server holds the pipe,
                    ' even one with free instance slots.
                    Using TestInstance As NamedPipeServerStream = CreateServerStream(1)
                    End Using
                Catch iox As Exception When TypeOf iox Is IO.IOException OrElse TypeOf iox Is UnauthorizedAccessException
                    ' An IOException or UnauthorizedAccessException while creating the test
                    ' instance is taken to mean another server holds the name.
                    _LastStatusMessage = "Pipe '" & PipeName & "' is already in use, is the program already running?"
                    Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                    Return False
                Catch ex As Exception
                    _LastStatusMessage = "Could not create the pipe: " & ex.Message
                    Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                    Return False
                End Try

                ' Set before the threads start, because ListenerLoop exits at once while IsRunning
                ' is False.
                Running = True

                StopCts?.Dispose()
                ' Must exist before the threads start, since each ListenerLoop reads its token at
                ' the top.
                StopCts = New CancellationTokenSource()
                _LastStatusMessage = "Waiting for client connect..."

                ' One thread per allowed instance. With the default of 4, a fifth client waits in
                ' Connect until an instance frees up, or times out.
                For tx = 1 To _MaxClients
                    Dim t As New Thread(AddressOf ListenerLoop) With {
                        .IsBackground = True,
                        .Name = "PipeServer-" & PipeName & "-" & tx
                    }
                    Listeners.Add(t)
                    t.Start()
                Next

                Return True
            End SyncLock
        End Function


        ''' <summary>
        ''' Collects everything under the lock, then disposes and joins outside it. Listener threads
        ''' need Locker to finish their current iteration and would block behind a Stop that held
        ''' it.
        ''' </summary>
        Public Sub [Stop]()
            Dim ToDispose As New List(Of IDisposable)
            Dim ToJoin As New List(Of Thread)

            SyncLock Locker
                If Not Running Then Exit Sub
                Running = False
                Try
                    ' Cancelling ends WaitForConnectionAsync with OperationCanceledException,
                    ' which ListenerLoop treats as a normal exit.
                    StopCts?.Cancel()
                Catch ex As Exception
                    'Do Nothing
                End Try

                For Each PendingStream In PendingStreams
                    ToDispose.Add(PendingStream)
                Next
                PendingStreams.Clear()

                ' Disposing an active stream makes its blocked ReadString return Nothing, so
                ' ReadLoop and then its listener unwind. CloseConnection then removes an id that
                ' is already gone, which Dictionary.Remove ignores.
                For Each Connection In Connections.Values
                    ToDispose.Add(Connection.Stream)
                Next
                Connections.Clear()

                ToJoin.AddRange(Listeners)
                Listeners.Clear()

            End SyncLock

            For Each Disposable In ToDispose
                Try
                    Disposable.Dispose()
                Catch ex As Exception
                    'Do Nothing
                End Try
            Next

            ' The joins run in parallel on pool tasks, and WaitAll caps the total at about one
            ' second rather than one second per thread. Threads still running after that are
            ' background threads and are not waited on again.
            Dim WaitChain As New List(Of Task)
            For Each Thd In ToJoin
                WaitChain.Add(Task.Run(Sub()
                                           Try
                                               Thd.Join(1000)
                                           Catch ex As Exception
                                               'Do Nothing
                                           End Try
                                       End Sub))
            Next

            Try
                Task.WaitAll(WaitChain.ToArray, 1000)
            Catch ex As Exception
                'Do Nothing
            End Try

            Try
                StopCts?.Dispose()
            Catch ex As Exception
                'Nothing
            Finally
                StopCts = Nothing
            End Try

            _LastStatusMessage = "Server stopped"
        End Sub

        ''' <summary>
        ''' Looks the client up under the lock but writes outside it, so a slow client's write (up
        ''' to 10 s) does not block the rest of the server. An unknown or unverified id returns
        ''' False without GotError. A failed write raises GotError but leaves closing to that
        ''' client's listener.
        ''' </summary>
        Public Function SendMessage(ClientId As Integer, Message As String) As Boolean
            Dim Conn As PipeConnection = Nothing
            SyncLock Locker
                If Not Connections.TryGetValue(ClientId, Conn) OrElse Not Conn.Verified Then
                    _LastStatusMessage = "SendMessage: client " & ClientId & " is not connected"
                    Return False
                End If
            End SyncLock

            If Conn.Send(Message) Then
                Return True
            End If

            _LastStatusMessage = "SendMessage: could not write to client " & ClientId
            Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
            Return False
        End Function

        ''' <summary>
        ''' Sends to a snapshot of verified connections, one after another, so a stalled client
        ''' delays the rest by up to its write timeout. The result counts successes: three verified
        ''' clients with one broken pipe give 2.
        ''' </summary>
        Public Function Broadcast(Message As String) As Integer
            Dim Snapshot As List(Of PipeConnection)
            SyncLock Locker
                Snapshot = Connections.Values.Where(Function(x) x.Verified).ToList
            End SyncLock
            Dim Sent As Integer = 0
            For Each C In Snapshot
                If C.Send(Message) Then Sent += 1
            Next
            Return Sent
        End Function

        Private Sub ListenerLoop()
            ' Falls back to CancellationToken.None if Stop has already cleared StopCts; IsRunning
            ' is then False as well.
            Dim StopToken As CancellationToken = If(StopCts?.Token, CancellationToken.None)

            Do While IsRunning
                Dim Stream As NamedPipeServerStream = Nothing

                Dim Conn As PipeConnection = Nothing

                Try
                    ' Each pass creates a fresh instance. An instance is disposed after its client
                    ' leaves, not reused.
                    Stream = CreateServerStream(_MaxClients)

                    ' Rechecks Running under the lock so Stop cannot miss this instance. Either
                    ' Stop has already run and it is disposed here, or it is in PendingStreams
                    ' when Stop collects them.
                    SyncLock Locker
                        If Not Running Then
                            Stream.Dispose()
                            Exit Do
                        End If
                        PendingStreams.Add(Stream)
                    End SyncLock

                    ' Blocks this thread on the async wait so the stop token can end it. Disposal
                    ' by Stop may instead surface as ObjectDisposedException or IOException.
                    Stream.WaitForConnectionAsync(StopToken).GetAwaiter.GetResult()

                    ' Moves the stream from the pending list into Connections in one locked step,
                    ' so Stop finds it in exactly one of them.
                    SyncLock Locker
                        PendingStreams.Remove(Stream)

                        If Not Running Then
                            Stream.Dispose()
                            Exit Do
                        End If

                        ' The id is given before the handshake, so failed handshakes use up ids.
                        ' If client 1 fails, the next verified client is 2.
                        NextClientId += 1
                        Conn = New PipeConnection(NextClientId, Stream)
                        Connections.Add(Conn.Id, Conn)
                    End SyncLock

                    If Not Handshake(Conn) Then
                        ' No ClientDisconnected here, since ClientConnected was never raised.
                        CloseConnection(Conn, False)
                        Continue Do
                    End If

                    SyncLock Locker
                        Conn.Verified = True
                    End SyncLock

                    ' Copied to a local because Conn is set to Nothing a few lines down, before
                    ' the posted event may run.
                    Dim NewClient As Integer = Conn.Id
                    Raise(Sub() RaiseEvent ClientConnected(NewClient))

                    ' Returns when the client closes, a read fails or the server stops.
                    ReadLoop(Conn)
                    CloseConnection(Conn, True)
                    Conn = Nothing

                Catch OpEx As OperationCanceledException
                    'Stop was called, happens normally
                    Exit Do

                Catch DispEx As ObjectDisposedException
                    ' Stop disposing a waiting instance surfaces here.
                    Exit Do

                Catch IOEx As IOException
                    'Client aborted connection
                    If Conn IsNot Nothing Then CloseConnection(Conn, True) Else Stream?.Dispose()
                    ' The pause keeps repeated failures from spinning while a new instance is
                    ' created.
                    If IsRunning Then Thread.Sleep(250)
                    Continue Do

                Catch ex As Exception
                    ' Any other failure is reported, and the loop carries on with a new instance.
                    Dim ErrMsg As String = "ListenerLoop: " & ex.Message
                    _LastStatusMessage = ErrMsg
                    Raise(Sub() RaiseEvent GotError(ErrMsg))
                    If Conn IsNot Nothing Then CloseConnection(Conn, True)
                    If IsRunning Then Thread.Sleep(250)
                    Continue Do

                Finally
                    ' Runs on every path, exits included. Removing a stream that is absent does
                    ' nothing.
                    SyncLock Locker
                        If Stream IsNot Nothing Then PendingStreams.Remove(Stream)
                    End SyncLock
                End Try
            Loop
        End Sub

        Private Function Handshake(Conn As PipeConnection) As Boolean
            Try
                ' The "N" format gives 32 hex digits with no dashes. Each connection gets its own
                ' challenge, so an answer recorded from an earlier connection does not match.
                Dim Challenge As String = Guid.NewGuid.ToString("N")
                If Not Conn.Send(Challenge) Then Return False

                Dim Response As String = Conn.Strings.ReadString
                If Response Is Nothing Then Return False
                ' Returns whether the server's proof was sent, so a client that drops right after
                ' answering fails the handshake. Only a wrong proof raises GotError; read and
                ' write failures return False quietly.
                If Response = Proof(SecurityToken, Challenge, "client") Then Return Conn.Send(Proof(SecurityToken, Challenge, "server"))

                _LastStatusMessage = "Client could not be verified"
                Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' IsRunning is checked only between messages. A blocked ReadString is ended by Stop
        ''' disposing the stream. Empty messages raise no event.
        ''' </summary>
        Private Sub ReadLoop(Conn As PipeConnection)
            Do While IsRunning
                Dim Msg As String = Conn.Strings.ReadString
                If Msg Is Nothing Then Exit Do
                If Msg.Length = 0 Then Continue Do
                ' Per-iteration locals give each posted event its own id and text, even if the
                ' handler runs after the next read.
                Dim CaptureId As Integer = Conn.Id
                Dim CaptureMsg As String = Msg
                Raise(Sub() RaiseEvent MessageReceived(CaptureId, CaptureMsg))
            Loop
        End Sub

        ''' <summary>
        ''' Repeated calls do no harm: removing an absent id does nothing, and disconnect and
        ''' dispose errors are ignored. Disconnect runs before Dispose to end the client's side of
        ''' the pipe.
        ''' </summary>
        Private Sub CloseConnection(Conn As PipeConnection, RaiseDisconnected As Boolean)
            If Conn Is Nothing Then Exit Sub
            Dim DeadId As Integer = Conn.Id
            SyncLock Locker
                Connections.Remove(DeadId)
            End SyncLock

            Try
                ' The cast holds because server connections always wrap a NamedPipeServerStream.
                If Conn.Stream.IsConnected Then DirectCast(Conn.Stream, NamedPipeServerStream).Disconnect()
            Catch ex As Exception
                'Do Nothing
            End Try

            Try
                Conn.Stream.Dispose()
            Catch ex As Exception
                'Do Nothing
            End Try

            If RaiseDisconnected Then
                Raise(Sub() RaiseEvent ClientDisconnected(DeadId))
            End If

        End Sub

        ''' <summary>
        ''' On Windows with the restriction on, the instance is created with the owner-only security
        ''' from BuildSecurity. Otherwise it gets the default pipe security.
        ''' </summary>
        Private Function CreateServerStream(MaxInstances As Integer) As NamedPipeServerStream
            If RestrictToCurrentUser AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Return New NamedPipeServerStream(PipeName, PipeDirection.InOut, MaxInstances,
                                                       PipeTransmissionMode.Byte, PipeOptions.None, 0,
                                                       0, BuildSecurity(), HandleInheritability.None, 0)
            Else
                Return New NamedPipeServerStream(PipeName, PipeDirection.InOut,
                                                MaxInstances, PipeTransmissionMode.Byte, PipeOptions.None)
            End If

        End Function

        ''' <summary>
        ''' The SID comes from the process token, so a process running elevated or under another
        ''' account grants access to that account instead.
        ''' </summary>
        Private Shared Function BuildSecurity() As PipeSecurity
            Dim Ps As New PipeSecurity()
            Dim CurrentUser As SecurityIdentifier = WindowsIdentity.GetCurrent.User

            'Owner only
            Ps.AddAccessRule(New PipeAccessRule(CurrentUser, PipeAccessRights.FullControl, AccessControlType.Allow))

            Return Ps
        End Function

        ''' <summary>
        ''' Post is asynchronous, so events arrive after the raising thread has moved on. Handler
        ''' exceptions are ignored, so a failing handler cannot end a listener thread.
        ''' </summary>
        Private Sub Raise(Action As Action)
            Try
                UiContext.Post(Sub()
                                   Try
                                       Call Action()
                                   Catch ex As Exception
                                       'Do Nothing
                                   End Try
                               End Sub, Nothing)
            Catch ex As Exception
                'Do Nothing
            End Try
        End Sub

#Region "IDisposable Support"
        Private DisposedValue As Boolean

        ''' <summary>
        ''' Stop is the only cleanup, and a second Dispose does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not DisposedValue Then
                If disposing Then
                    [Stop]()
                End If

                DisposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

#End Region


#Region "Client Class"

    ''' <summary>
    ''' One worker thread connects, runs the handshake and reads until the pipe ends. While
    ''' AutoReconnect holds, it then repeats after ReconnectDelayMs. Send writes from the caller's
    ''' thread through the current connection.
    ''' </summary>
    Public Class Client
        Implements IDisposable

        Private ReadOnly PipeName As String
        Private ReadOnly SecurityToken As String
        Private ReadOnly UiContext As SynchronizationContext

        Private ReadOnly Locker As New Object()
        Private Worker As Thread
        ''' <summary>
        ''' Replaced on each connect and Nothing between connections. Send and IsConnected read it
        ''' under Locker.
        ''' </summary>
        Private Conn As PipeConnection
        Private Running As Boolean = False
        Private _LastStatusMessage As String = ""


        Public Event Connected()
        Public Event Disconnected()
        Public Event MessageReceived(Message As String)
        Public Event GotError(Message As String)

        Public Sub New(Optional PipeName As String = "", Optional SecurityToken As String = "")
            Me.PipeName = If(String.IsNullOrWhiteSpace(PipeName), NamedPipes.DefaultPipeName, PipeName.Trim)
            Me.SecurityToken = If(String.IsNullOrWhiteSpace(SecurityToken), NamedPipes.DefaultSecurityToken, SecurityToken)
            UiContext = If(SynchronizationContext.Current, New SynchronizationContext)
        End Sub

        ''' <summary>
        ''' Read on each pass of ClientLoop, so changes take effect from the next attempt.
        ''' </summary>
        Public Property AutoReconnect As Boolean = True
        Public Property ReconnectDelayMs As Integer = 2000
        ''' <summary>
        ''' Connect waits this long for a free server instance. With both defaults, a missing server
        ''' is retried about every 4 s: a 2 s timeout plus a 2 s delay.
        ''' </summary>
        Public Property ConnectTimeOutMs As Integer = 2000


        ''' <summary>
        ''' Already True during the handshake, before the Connected event, because Conn is set
        ''' before verification.
        ''' </summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                SyncLock Locker
                    Return Conn IsNot Nothing AndAlso Conn.Stream.IsConnected
                End SyncLock
            End Get
        End Property


        Public ReadOnly Property LastStatusMessage As String
            Get
                Return _LastStatusMessage
            End Get
        End Property

        ''' <summary>
        ''' Does nothing if already running. Start after Stop creates a new worker.
        ''' </summary>
        Public Sub Start()
            SyncLock Locker
                If Running Then Exit Sub
                Running = True
                Worker = New Thread(AddressOf ClientLoop) With {
                    .IsBackground = True,
                    .Name = "PipeClient-" & PipeName
                }
                Worker.Start()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Disposing the stream unblocks the worker's ReadString. If the worker is sleeping between
        ''' attempts, the 2 s join may expire; the worker then exits when it wakes and sees Running
        ''' False.
        ''' </summary>
        Public Sub [Stop]()
            Dim StreamToDispose As PipeStream = Nothing
            Dim WorkerToJoin As Thread = Nothing
            SyncLock Locker
                If Not Running Then Exit Sub
                Running = False
                If Conn IsNot Nothing Then StreamToDispose = Conn.Stream
                Conn = Nothing
                WorkerToJoin = Worker
                Worker = Nothing
            End SyncLock

            Try
                StreamToDispose?.Dispose()
            Catch ex As Exception
                'Do Nothing
            End Try

            Try
                WorkerToJoin?.Join(2000)
            Catch ex As Exception
                'Nothing
            End Try

            _LastStatusMessage = "Client stopped"
        End Sub

        ''' <summary>
        ''' Takes the connection under the lock and writes outside it, so a slow write does not
        ''' block Stop. A missing connection and a failed write both raise GotError.
        ''' </summary>
        Public Function Send(Message As String) As Boolean
            Dim C As PipeConnection
            SyncLock Locker
                C = Conn
            End SyncLock

            If C Is Nothing OrElse Not C.Stream.IsConnected Then
                _LastStatusMessage = "Send: client not connected"

                Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                Return False
            End If


            If C.Send(Message) Then
                Return True
            End If

            _LastStatusMessage = "Send: could not write to the server"
            Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
            Return False
        End Function

        ''' <summary>
        ''' The result is dropped; failures show only through GotError and LastStatusMessage.
        ''' </summary>
        Public Sub SendMessage(Message As String)
            Send(Message)
        End Sub


        Private Sub ClientLoop()
            Do While Running
                Dim Stream As NamedPipeClientStream = Nothing

                Try
                    ' The Identification level lets the server learn the client's identity but not
                    ' act as it.
                    Stream = New NamedPipeClientStream(".", PipeName, PipeDirection.InOut,
                                                       PipeOptions.None, TokenImpersonationLevel.Identification)
                    _LastStatusMessage = "Connecting to server..."
                    Stream.Connect(ConnectTimeOutMs)

                    Dim C As New PipeConnection(0, Stream)

                    ' Rechecked under the lock, so a Stop that ran during Connect does not leave a
                    ' live stream it never saw.
                    SyncLock Locker
                        If Not Running Then
                            Stream.Dispose()
                            Exit Do
                        End If
                        Conn = C
                    End SyncLock

                    ' After a failed handshake, this retries after the delay when AutoReconnect is
                    ' set; otherwise the worker ends.
                    If Not Handshake(C) Then
                        Disconnect(False)
                        If Not AutoReconnect Then Exit Do
                        Thread.Sleep(ReconnectDelayMs)
                        Continue Do
                    End If

                    _LastStatusMessage = "Connected"
                    Raise(Sub() RaiseEvent Connected())
                    ReadLoop(C)
                    ' Disconnected is raised only on this path, the one where Connected was
                    ' raised.
                    Disconnect(True)

                    If Not AutoReconnect Then Exit Do
                    If Running Then Thread.Sleep(ReconnectDelayMs)

                Catch eTimeout As TimeoutException
                    ' A timeout means no instance accepted within ConnectTimeOutMs: there is no
                    ' server, or every instance is busy.
                    _LastStatusMessage = "No server on pipe '" & PipeName & "'"
                    Disconnect(False)
                    ' Disposed separately, because Conn may not yet point at this stream.
                    Stream?.Dispose()
                    If Not AutoReconnect Then
                        Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                        Exit Do
                    End If
                    If Running Then Thread.Sleep(ReconnectDelayMs)

                Catch disp As ObjectDisposedException
                    ' Stop disposing the stream can surface here, ending the loop.
                    Exit Do

                Catch ex As Exception
                    _LastStatusMessage = "ClientLoop: " & ex.Message
                    Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                    Disconnect(False)
                    Stream?.Dispose()
                    If Not AutoReconnect Then Exit Do
                    If Running Then Thread.Sleep(ReconnectDelayMs)

                End Try
            Loop
        End Sub

        Private Function Handshake(C As PipeConnection) As Boolean
            Try
                Dim Challenge As String = C.Strings.ReadString()
                If Challenge Is Nothing Then Return False
                If Not C.Send(Proof(SecurityToken, Challenge, "client")) Then Return False
                ' If the pipe drops, ReadString returns Nothing, which VB compares as an empty
                ' string. That never equals a proof, so this branch reports "Server could not be
                ' verified".
                If C.Strings.ReadString() <> Proof(SecurityToken, Challenge, "server") Then
                    _LastStatusMessage = "Server could not be verified"
                    Raise(Sub() RaiseEvent GotError(_LastStatusMessage))
                    Return False
                End If

                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub ReadLoop(C As PipeConnection)
            Do While Running
                Dim Msg As String = C.Strings.ReadString()
                If Msg Is Nothing Then Exit Do
                If Msg.Length = 0 Then Continue Do
                Dim CaptureMsg As String = Msg
                Raise(Sub() RaiseEvent MessageReceived(CaptureMsg))
            Loop
        End Sub

        ''' <summary>
        ''' Clears only Conn and disposes its stream. ClientLoop's catch blocks also dispose their
        ''' local Stream, which Conn may not hold yet.
        ''' </summary>
        Private Sub Disconnect(RaiseDisconnected As Boolean)
            Dim Stream As PipeStream = Nothing
            SyncLock Locker
                If Conn IsNot Nothing Then Stream = Conn.Stream
                Conn = Nothing
            End SyncLock

            Try
                Stream?.Dispose()
            Catch ex As Exception
                'Do Nothing
            End Try

            If RaiseDisconnected Then Raise(Sub() RaiseEvent Disconnected())

        End Sub

        Private Sub Raise(Action As Action)
            Try
                ' Same posting as Server.Raise: asynchronous, with handler exceptions ignored.
                UiContext.Post(Sub()
                                   Try
                                       Call Action()
                                   Catch ex As Exception
                                       'Do Nothing
                                   End Try
                               End Sub, Nothing)
            Catch ex As Exception
                'Do Nothing
            End Try
        End Sub


#Region "IDisposable Support"
        Private DisposedValue As Boolean

        ''' <summary>
        ''' Stop waits up to 2 s for the worker, so Dispose can block that long.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not DisposedValue Then
                If disposing Then
                    [Stop]()
                End If

                DisposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region


    End Class

#End Region

End Class
