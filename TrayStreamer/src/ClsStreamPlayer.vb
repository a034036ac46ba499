Imports System.Runtime.InteropServices
Imports System.Threading
Imports ManagedBass
Imports Tray_Streamer.modBass
Imports Tray_Streamer.modTS

''' <summary>
''' Plays one station at a time through BASS. The stream is opened on a worker thread; every event
''' except DownloadData is raised on the thread that calls Start (the UI thread).
''' </summary>
Public Class ClsStreamPlayer
    Implements IDisposable

    Public Enum PlayerState
        Stopped
        Connecting
        Playing
        Stalled
    End Enum

    ''' <summary>
    ''' StateChanged is raised only from SetState, which drops a call that repeats the current
    ''' state, so listeners see each change once.
    ''' </summary>
    Public Event StateChanged(State As PlayerState)
    Public Event Started(StationId As Integer)
    ''' <summary>
    ''' Raised only when a stream handle existed at the stop, so a stop during Connecting, or a
    ''' restart that keeps its start time, does not raise it.
    ''' </summary>
    Public Event Stopped(StationId As Integer, PlayedSeconds As Integer)
    Public Event TitleChanged(Title As String, RawTitle As String)
    Public Event PlayerError(Message As String, Ex As Exception)
    ''' <summary>
    ''' Raised on the download thread: the buffer is only valid during the call.
    ''' </summary>
    Public Event DownloadData(Buffer As IntPtr, Length As Integer)

    ' A stream that stays stalled this long is given up, as is one that has stopped.
    Private Const StallLimitSeconds As Integer = 10

    ''' <summary>
    ''' Set by TakeUiThread on every Start. OnUi posts to it, which sends connection results and
    ''' metadata changes back to the thread that called Start.
    ''' </summary>
    Private Ui As SynchronizationContext
    Private UiThreadId As Integer = -1
    ''' <summary>
    ''' Bumped by every stop, every start and Dispose. Each open attempt and its BASS callbacks
    ''' capture the value current when they were made, and they do nothing once it has moved on.
    ''' </summary>
    Private Generation As Integer = 0
    Private _State As PlayerState = PlayerState.Stopped
    ''' <summary>
    ''' 0 means no stream. It is set only in Opened after BASS returned a handle and playback began,
    ''' so it stays 0 while Connecting.
    ''' </summary>
    Private _Handle As Integer = 0
    Private _StationId As Integer = 0
    ''' <summary>
    ''' Set in Opened when playback begins, or copied from the previous stream on a restart of the
    ''' same station.
    ''' </summary>
    Private PlayStartUTC As DateTime
    ''' <summary>
    ''' The time of the first Poll that saw the channel stalled. Poll compares later ticks against
    ''' it.
    ''' </summary>
    Private StallStartUTC As DateTime
    ''' <summary>
    ''' The HTTP and ICY header lines on their own, kept so ShowTitle can rebuild _RawTags with only
    ''' the newest metadata line appended.
    ''' </summary>
    Private HeaderTags As String()
    Private _RawTags As String()
    ''' <summary>
    ''' The last metadata text shown, so a repeated StreamTitle is not announced twice.
    ''' </summary>
    Private LastMeta As String = Nothing

    ' The delegates are kept in fields so they stay alive while BASS can call them.
    Private DownloadProc As DownloadProcedure
    Private MetaProc As SyncProcedure

    ''' <summary>
    ''' False until EnsureDevice succeeds, and again after InvalidateDevice. Start sets the device
    ''' up while it is False.
    ''' </summary>
    Private DeviceReady As Boolean = False
    ''' <summary>
    ''' The slider value 0-100. It is kept even while BASS is not initialised, and Start passes it
    ''' to EnsureDevice.
    ''' </summary>
    Private _Volume As Integer = 100
    ''' <summary>
    ''' Stored by EnsureDevice and read by Start for the playlist download, which goes through the
    ''' same proxy as BASS.
    ''' </summary>
    Private _Proxy As String = ""
    Private FadeCancel As CancellationTokenSource

    ''' <summary>
    ''' A one-shot flag: Start reads it and clears it on every call, whether or not the time is
    ''' kept.
    ''' </summary>
    Public Property IsRestart As Boolean

    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return _Handle <> 0
        End Get
    End Property

    Public ReadOnly Property StreamHandle As Integer
        Get
            Return _Handle
        End Get
    End Property

    ''' <summary>
    ''' kbps: what the server announced, else what BASS measures.
    ''' </summary>
    Public ReadOnly Property Bitrate As Integer
        Get
            If _Handle = 0 Then Return 0
            ' Streaminfo.BitRate is filled from the icy-br header in ReadTags and reset to 0 by
            ' ClearStreaminfo, so without that header the BASS measurement is used.
            If Streaminfo.BitRate > 0 Then Return Streaminfo.BitRate
            Return CInt(Bass.ChannelGetAttribute(_Handle, ChannelAttribute.Bitrate))
        End Get
    End Property

    Public ReadOnly Property SampleRate As Integer
        Get
            Dim Info As ChannelInfo
            If _Handle = 0 OrElse Not Bass.ChannelGetInfo(_Handle, Info) Then Return 0
            Return Info.Frequency
        End Get
    End Property

    Public ReadOnly Property ChannelCount As Integer
        Get
            Dim Info As ChannelInfo
            If _Handle = 0 OrElse Not Bass.ChannelGetInfo(_Handle, Info) Then Return 0
            Return Info.Channels
        End Get
    End Property

    Public ReadOnly Property PlayedSeconds As Integer
        Get
            If _Handle = 0 Then Return 0
            ' Math.Max keeps the value at 0 or more if the clock was set back after the start.
            Return CInt(Math.Max(0, DateTime.UtcNow.Subtract(PlayStartUTC).TotalSeconds))
        End Get
    End Property

    ''' <summary>
    ''' HTTP/ICY header lines followed by the last metadata line; Nothing when not playing.
    ''' </summary>
    Public ReadOnly Property RawTags As String()
        Get
            Return _RawTags
        End Get
    End Property

    ''' <summary>
    ''' StationId 0 replays the current station.
    ''' </summary>
    Public Sub Start(StationId As Integer)
        ' Must run before any work is posted, so that OnUi knows which thread to return to.
        TakeUiThread()
        If StationId = 0 Then StationId = Station.StationId
        If StationId = 0 Then Exit Sub

        ' A restart (new output device) keeps the start time, so the clock and the saved play
        ' time carry on.
        Dim KeepTime As Boolean = IsRestart AndAlso _Handle <> 0 AndAlso StationId = _StationId
        IsRestart = False
        ' Copied before StopStream, because the new start time is only set in Opened, after the
        ' worker finishes.
        Dim StartUTC As DateTime = PlayStartUTC
        ' With KeepTime, StopStream frees the old handle but raises no Stopped event and leaves
        ' the state as it is, so listeners go straight from Playing to Connecting.
        StopStream(Not KeepTime)

        Try
            Using Dt As DataTable = GetAllStationData(StationId)
                ' On an error the old stream is already stopped, and the state stays as StopStream
                ' left it.
                If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then
                    RaiseEvent PlayerError("No data for this station", Nothing)
                    Exit Sub
                End If
                Dim Row As DataRow = Dt.Rows(0)
                With Station
                    .StationId = StationId
                    .Name = SafeStr(Row("StationName"))
                    .StreamUrl = SafeStr(Row("sUrl")).Trim()
                    .Type = CType(ColumnInt(Row, "StationType"), StationStreamType)
                    ' Clamped first because CULng throws on a negative value.
                    .PlayTime = CULng(Math.Max(0, ColumnInt(Row, "PlayTime")))
                    .InFavorites = IsFavorite(StationId)
                    ' Both "True", in any letter case, and "1" count as set.
                    .Restart = SafeStr(Row("Restart")).Equals("True", StringComparison.OrdinalIgnoreCase) OrElse SafeStr(Row("Restart")) = "1"
                    .FeedbackId = SafeStr(Row("FeedbackId"))
                    .LogoBase64 = SafeStr(Row("Logo_Base64"))
                End With
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "ClsStreamPlayer::Start", "")
            RaiseEvent PlayerError(ex.Message, ex)
            Exit Sub
        End Try

        ClearStreaminfo()
        Streaminfo.StreamUrl = Station.StreamUrl
        Streaminfo.Station = Station.Name
        _StationId = StationId

        SetState(PlayerState.Connecting)

        If Not DeviceReady Then
            ' PreBuff is in seconds and BASS takes milliseconds: the default 5 becomes 5000.
            EnsureDevice(UserSettings.GetString("DeviceName", ""), _Volume, UserSettings.GetInteger("PreBuff", 5) * 1000, UserSettings.GetBoolean("PreBuffOverride", False), UserSettings.GetString("Proxy", ""))
            If Not DeviceReady Then
                SetState(PlayerState.Stopped)
                Exit Sub
            End If
        End If

        ' StopStream has already bumped the counter, so this attempt gets a fresh value that any
        ' later stop or start will outdate.
        Dim Gen As Integer = Interlocked.Increment(Generation)
        Dim Url As String = Station.StreamUrl
        Dim Proxy As String = _Proxy
        ' The callbacks capture Gen, so data from an older stream that BASS still delivers is
        ' dropped in OnDownload.
        DownloadProc = Sub(Buffer, Length, User) OnDownload(Buffer, Length, Gen)
        ' BASS calls the sync off the UI thread, so OnMeta is posted through OnUi, and it checks
        ' the generation again there.
        MetaProc = Sub(Handle, Channel, Data, User) OnUi(Sub() OnMeta(Channel, Gen))
        ' A local copy goes to the worker, so that a later Start replacing the field does not
        ' change what this attempt passes to BASS.
        Dim Proc As DownloadProcedure = DownloadProc

        ' The playlist download and the connection both block, so they run on a pool thread.
        Task.Run(Sub()
                     Dim Handle As Integer = 0
                     Dim Resolved As String = Url
                     Dim Message As String = Nothing
                     Dim Failure As Exception = Nothing
                     Try
                         Resolved = ResolvePlaylist(Url, Proxy)
                         Handle = Bass.CreateStream(Resolved, 0, BassFlags.Default, Proc, IntPtr.Zero)
                         If Handle = 0 Then Message = BassErrorString(Bass.LastError)
                     Catch ex As Exception
                         Message = ex.Message
                         Failure = ex
                     End Try
                     ' Success and failure both end in Opened on the UI thread, which alone
                     ' touches _Handle and raises the events.
                     OnUi(Sub() Opened(Gen, Handle, Resolved, Message, Failure, KeepTime, StartUTC))
                 End Sub)
    End Sub

    Private Sub Opened(Gen As Integer, Handle As Integer, Url As String, Message As String, Failure As Exception, KeepTime As Boolean, StartUTC As DateTime)
        ' A handle opened for an outdated attempt is freed here, because nothing else holds it.
        If Gen <> Generation Then
            ' Stopped or started again while connecting.
            If Handle <> 0 Then Bass.StreamFree(Handle)
            Exit Sub
        End If

        If Handle = 0 Then
            Logging.WriteLine("ClsStreamPlayer: " & Url & ": " & Message)
            SetState(PlayerState.Stopped)
            RaiseEvent PlayerError("Error when getting the stream:" & Environment.NewLine & Message, Failure)
            Exit Sub
        End If

        _Handle = Handle
        Streaminfo.StreamUrl = Url
        ' The headers are read before the sync is set and before playback, so Bitrate and the
        ' station name are known when Started is raised.
        ReadTags()
        Bass.ChannelSetSync(Handle, SyncFlags.MetadataReceived, 0, MetaProc, IntPtr.Zero)

        ' If playback cannot start, the handle is freed and _Handle is reset, so IsPlaying stays
        ' False.
        If Not Bass.ChannelPlay(Handle, False) Then
            Dim PlayError As String = BassErrorString(Bass.LastError)
            Bass.StreamFree(Handle)
            _Handle = 0
            SetState(PlayerState.Stopped)
            RaiseEvent PlayerError("Could not play the stream: " & PlayError, Nothing)
            Exit Sub
        End If

        PlayStartUTC = If(KeepTime, StartUTC, DateTime.UtcNow)
        SetState(PlayerState.Playing)
        RaiseEvent Started(_StationId)
        ' First=True makes the initial title show even when the stream has sent no metadata yet.
        ShowTitle(Marshal.PtrToStringAnsi(Bass.ChannelGetTags(Handle, TagType.META)), True)
    End Sub

    ''' <summary>
    ''' A .pls or .m3u url is downloaded and its first entry played.
    ''' </summary>
    Private Shared Function ResolvePlaylist(Url As String, Proxy As String) As String
        Dim Lower As String = Url.ToLowerInvariant()
        Dim IsPls As Boolean = Lower.LastIndexOf(".pls") >= 0
        If Not IsPls AndAlso Lower.LastIndexOf(".m3u") < 0 Then Return Url

        Dim Request = DirectCast(Net.WebRequest.Create(Url), Net.HttpWebRequest)
        ' 15000 ms. On a timeout GetResponse throws, and the worker reports the exception's
        ' message.
        Request.Timeout = 15000
        ' A Nothing proxy makes the request connect directly, without the system proxy.
        Request.Proxy = If(String.IsNullOrWhiteSpace(Proxy), Nothing, ProxyFor(Proxy))
        Dim Text As String
        Using Response = Request.GetResponse(), Reader As New IO.StreamReader(Response.GetResponseStream())
            Text = Reader.ReadToEnd()
        End Using

        Dim Playlist As New ClsPlaylist
        If Playlist.LoadFromString(Text, "", If(IsPls, ClsPlaylist.PlaylistFileType.PLS, ClsPlaylist.PlaylistFileType.M3U)) AndAlso Playlist.Count > 0 Then
            ' Only the first entry is played; any further entries are ignored.
            Return Playlist.Playlist(0).Filepath
        End If
        ' Thrown on the worker and caught there, so the message reaches PlayerError through
        ' Opened.
        Throw New IO.InvalidDataException("The playlist holds no stream: " & Url)
    End Function

    ''' <summary>
    ''' The BASS proxy setting "[user:pass@]server:port" as a WebProxy.
    ''' </summary>
    Private Shared Function ProxyFor(Proxy As String) As Net.WebProxy
        Dim Server As String = Proxy.Trim()
        Dim Credentials As Net.NetworkCredential = Nothing
        Dim At As Integer = Server.LastIndexOf("@"c)
        If At >= 0 Then
            Dim User As String() = Server.Substring(0, At).Split(":"c)
            ' Without a colon the password is empty. Only the first two parts of the split are
            ' used.
            Credentials = New Net.NetworkCredential(User(0), If(User.Length > 1, User(1), ""))
            Server = Server.Substring(At + 1)
        End If
        Return New Net.WebProxy("http://" & Server) With {.Credentials = Credentials}
    End Function

    Private Sub ReadTags()
        ' The HTTP lines come first, then the ICY lines; both sets are parsed by the loop below.
        HeaderTags = StringMerge(Extensions.ExtractMultiStringAnsi(Bass.ChannelGetTags(_Handle, TagType.HTTP)),
                                 Extensions.ExtractMultiStringAnsi(Bass.ChannelGetTags(_Handle, TagType.ICY)))
        _RawTags = HeaderTags
        If HeaderTags Is Nothing Then Exit Sub

        ' The first line is the status line; the others are "name: value".
        For i As Integer = 1 To HeaderTags.Length - 1
            Dim Tag As String = HeaderTags(i)
            Dim Colon As Integer = Tag.IndexOf(":"c)
            ' Skips lines with no colon and lines that start with one.
            If Colon <= 0 Then Continue For
            Dim Value As String = Tag.Substring(Colon + 1).Trim()
            Try
                ' Names are compared trimmed and in lower case, so "ICY-BR" and "icy-br" match.
                Select Case Tag.Substring(0, Colon).Trim().ToLowerInvariant()
                    Case "server" : Streaminfo.ICY_Server = Value
                    Case "content-type" : Streaminfo.ICY_ContentType = Value
                    ' Some servers give "128,128".
                    Case "icy-br" : Streaminfo.BitRate = CInt(Val(Value.Split(","c)(0)))
                    Case "icy-description" : Streaminfo.ICY_Description = Value
                    Case "icy-genre" : Streaminfo.ICY_Genre = Value
                    Case "icy-url" : Streaminfo.ICY_Website = Value
                    ' An empty icy-name keeps the station name taken from the station data.
                    Case "icy-name" : If Value.Length > 0 Then Streaminfo.Station = Value
                    Case "icy-metaint" : Streaminfo.ICY_Metaint = CInt(Val(Value))
                End Select
            Catch ex As Exception
                ' A value that fails to convert is logged, and the next line is still read.
                Logging.WriteLine("ClsStreamPlayer::ReadTags: " & Tag)
            End Try
        Next
    End Sub

    Private Sub OnDownload(Buffer As IntPtr, Length As Integer, Gen As Integer)
        ' Runs on the BASS download thread, not the UI thread, so handlers must copy the buffer
        ' before returning.
        If Gen <> Generation OrElse Buffer = IntPtr.Zero OrElse Length <= 0 Then Exit Sub
        Streaminfo.ReceivedBytes += Length
        RaiseEvent DownloadData(Buffer, Length)
    End Sub

    Private Sub OnMeta(Channel As Integer, Gen As Integer)
        ' The channel check also drops a sync from a handle that has since been replaced.
        If Gen <> Generation OrElse Channel <> _Handle Then Exit Sub
        ShowTitle(Marshal.PtrToStringAnsi(Bass.ChannelGetTags(Channel, TagType.META)), False)
    End Sub

    ''' <summary>
    ''' Meta is the raw "StreamTitle='...';" text. At the start the station name is shown when the
    ''' stream has no title yet.
    ''' </summary>
    Private Sub ShowTitle(Meta As String, First As Boolean)
        ' Later calls skip empty or unchanged metadata, while the first call always runs so the
        ' initial title is set.
        If Not First AndAlso (String.IsNullOrEmpty(Meta) OrElse Meta = LastMeta) Then Exit Sub
        LastMeta = Meta
        Dim Lines As String() = If(String.IsNullOrEmpty(Meta), Nothing, {Meta})
        ' Adds the length of the text in characters.
        If Lines IsNot Nothing Then Streaminfo.MetaBytes += Meta.Length
        ' Rebuilt from the header lines each time, so _RawTags holds only the newest metadata
        ' line.
        _RawTags = StringMerge(HeaderTags, Lines)
        Streaminfo.Title = GiveStreamTitle(Streaminfo, Lines)
        RaiseEvent TitleChanged(Streaminfo.Title, GiveStreamTitle(Streaminfo, Lines, True))
    End Sub

    Public Sub [Stop]()
        StopStream(True)
    End Sub

    Private Sub StopStream(RaiseStopped As Boolean)
        ' Bumped first, so an open still in progress frees its handle in Opened, and late
        ' callbacks are dropped.
        Interlocked.Increment(Generation)
        Dim WasPlaying As Boolean = _Handle <> 0
        ' Read before the handle is cleared, because PlayedSeconds returns 0 once _Handle is 0.
        Dim Played As Integer = PlayedSeconds
        If WasPlaying Then Bass.StreamFree(_Handle)
        _Handle = 0
        _RawTags = Nothing
        HeaderTags = Nothing
        LastMeta = Nothing
        ' A restart ends here: the state and the events are left for the new stream.
        If Not RaiseStopped Then Exit Sub

        SetState(PlayerState.Stopped)
        If WasPlaying Then RaiseEvent Stopped(_StationId, Played)
    End Sub

    ''' <summary>
    ''' The stream url and station stay, so a cast can take over the stream that just stopped.
    ''' </summary>
    Private Shared Sub ClearStreaminfo()
        ' Resets only the per-stream counters and tags; StreamUrl and Station are set again in
        ' Start.
        With Streaminfo
            .Title = ""
            .BitRate = 0
            .ICY_ContentType = ""
            .ICY_Description = ""
            .ICY_Genre = ""
            .ICY_Metaint = 0
            .ICY_Server = ""
            .ICY_Website = ""
            .MetaBytes = 0
            .ReceivedBytes = 0
        End With
    End Sub

    ''' <summary>
    ''' Called on every timer tick: follows stalls and gives up a stream that ended or stays
    ''' stalled.
    ''' </summary>
    Public Sub Poll()
        ' Nothing to check while Connecting or stopped.
        If _Handle = 0 Then Exit Sub
        Select Case Bass.ChannelIsActive(_Handle)
            Case PlaybackState.Playing
                If _State = PlayerState.Stalled Then SetState(PlayerState.Playing)
            Case PlaybackState.Stalled
                ' A stall is timed from its first sighting; a return to Playing clears the Stalled
                ' state, and the next stall starts a new count.
                If _State <> PlayerState.Stalled Then
                    StallStartUTC = DateTime.UtcNow
                    SetState(PlayerState.Stalled)
                ElseIf DateTime.UtcNow.Subtract(StallStartUTC).TotalSeconds > StallLimitSeconds Then
                    ' With a one-second tick, a stall first seen at t=0 is stopped on the first
                    ' tick after t=10 s.
                    Logging.WriteLine("ClsStreamPlayer: stalled for " & StallLimitSeconds & " s, stopped")
                    [Stop]()
                End If
            ' Any other BASS state, such as stopped or paused, is treated as the end of the
            ' stream.
            Case Else
                Logging.WriteLine("ClsStreamPlayer: the stream ended, stopped")
                [Stop]()
        End Select
    End Sub

    ''' <summary>
    ''' Volume 0-100 from the slider; larger steps are faded in over a fifth of a second.
    ''' </summary>
    Public Sub FadeVolume(Volume As Integer)
        ' Stored first, so the value is used when BASS is set up later.
        _Volume = Volume
        If Not IsInitialized Then Exit Sub
        ' A running fade is cancelled so that two fades cannot write the volume at once.
        FadeCancel?.Cancel()
        ' BASS takes 0-10000: slider 80 gives 8000.
        Dim Target As Integer = Math.Max(0, Math.Min(10000, Volume * 100))
        Dim From As Integer = Bass.GlobalStreamVolume
        ' Steps under 500 are set at once: going from 4000 to 4200 is not faded.
        If Math.Abs(Target - From) < 500 Then
            Bass.GlobalStreamVolume = Target
            Exit Sub
        End If
        Dim Cancel As New CancellationTokenSource
        FadeCancel = Cancel
        Task.Run(Sub()
                     ' Twenty steps of about 10 ms each take roughly 200 ms. From 5000 to 8000,
                     ' step 1 sets 5150 and step 20 sets 8000.
                     For i As Integer = 1 To 20
                         If Cancel.IsCancellationRequested Then Exit Sub
                         ' Integer division, so the last step lands exactly on Target.
                         Bass.GlobalStreamVolume = From + (Target - From) * i \ 20
                         Thread.Sleep(10)
                     Next
                 End Sub)
    End Sub

    ''' <summary>
    ''' Opens the output device once; later calls only apply the network settings and volume,
    ''' until InvalidateDevice asks for a new set-up.
    ''' </summary>
    Public Sub EnsureDevice(DeviceName As String, Volume As Integer, BufferMs As Integer, BufferOverride As Boolean, Proxy As String)
        _Volume = Volume
        ' Nothing becomes "", so Start can test the proxy with IsNullOrWhiteSpace.
        _Proxy = If(Proxy, "")
        ' Once the device is open, only the buffer, proxy and volume settings are applied again.
        If DeviceReady AndAlso IsInitialized Then
            ApplyNetworkSettings(BufferMs, BufferOverride, Proxy)
            SetVolume(CSng(Volume / 100))
            Exit Sub
        End If

        DeviceReady = SelectDevice(DeviceName, CSng(Volume / 100), BufferMs, BufferOverride, Proxy)
        If Not DeviceReady Then
            ' On failure modBass.LastError becomes the message; on success a non-empty one is only
            ' logged.
            RaiseEvent PlayerError(modBass.LastError, Nothing)
        ElseIf modBass.LastError.Length > 0 Then
            Logging.WriteLine("ClsStreamPlayer: " & modBass.LastError)
        End If
    End Sub

    Public Sub InvalidateDevice()
        ' The next Start calls EnsureDevice again, which opens the device anew with the current
        ' settings.
        DeviceReady = False
    End Sub

    Private Sub SetState(State As PlayerState)
        If State = _State Then Exit Sub
        _State = State
        RaiseEvent StateChanged(State)
    End Sub

    ''' <summary>
    ''' The thread that starts playing is the UI thread: the stream's events go back to it.
    ''' </summary>
    Private Sub TakeUiThread()
        If TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then
            Ui = SynchronizationContext.Current
        ElseIf Ui Is Nothing OrElse UiThreadId <> Thread.CurrentThread.ManagedThreadId Then
            ' Without a WinForms context on this thread, a new one is made only when there is none
            ' yet or Start comes from another thread.
            Ui = New WindowsFormsSynchronizationContext()
        End If
        UiThreadId = Thread.CurrentThread.ManagedThreadId
    End Sub

    Private Sub OnUi(Work As Action)
        ' Work from the UI thread runs at once; from any other thread it is queued, and Post
        ' returns without waiting.
        If Thread.CurrentThread.ManagedThreadId = UiThreadId Then
            Work()
        Else
            Ui.Post(Sub(S) Work(), Nothing)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FadeCancel?.Cancel()
        ' Bumped so that an open still running frees its handle and callbacks are dropped. No
        ' Stopped or StateChanged is raised here.
        Interlocked.Increment(Generation)
        If _Handle <> 0 Then Bass.StreamFree(_Handle)
        _Handle = 0
        GC.SuppressFinalize(Me)
    End Sub
End Class
