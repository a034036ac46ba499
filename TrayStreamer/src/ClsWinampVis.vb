Imports Microsoft.Win32

''' <summary>
''' Hosts a Winamp vis plugin in the VisHost child process. Feed() copies the
''' spectrum and waveform of the played stream from BASS into the shared memory,
''' where the vis reads them.
''' </summary>
Partial Public Class ClsWinampVis
    Implements System.IDisposable

    ' Layout of the shared memory; must match VisHost
    Private Const MemMagic As Integer = &H48565354   ' TSVH, little-endian
    Private Const OffMagic As Integer = 0
    Private Const OffVersion As Integer = 4
    Private Const OffSequence As Integer = 8
    Private Const OffSampleRate As Integer = 12
    Private Const OffChannels As Integer = 16
    Private Const OffQuit As Integer = 20
    Private Const OffPlaying As Integer = 24
    Private Const OffPositionMs As Integer = 28
    Private Const OffSpectrum As Integer = 32
    ''' <summary>
    ''' Offsets are in bytes. The spectrum holds 576 bytes per channel for two channels, so the
    ''' waveform starts at 32 + 1152 = 1184 and the title length at 1184 + 1152 = 2336.
    ''' </summary>
    Private Const OffWaveform As Integer = OffSpectrum + 576 * 2
    Private Const OffTitleLength As Integer = OffWaveform + 576 * 2
    Private Const OffTitle As Integer = OffTitleLength + 4
    Private Const MaxTitleChars As Integer = 256
    ''' <summary>
    ''' The title holds at most 256 UTF-16 characters (512 bytes) starting at 2340. With 4 more
    ''' bytes, the command field sits at 2856, inside MemSize.
    ''' </summary>
    Private Const OffCommand As Integer = OffTitle + MaxTitleChars * 2 + 4
    Private Const MemSize As Integer = 4096

    Public NotInheritable Class VisModule
        ' Information about an installed vis plugin
        Public Property DllPath As String = ""
        Public Property PluginName As String = ""
        Public Property Index As Integer
        Public Property Name As String = ""
        Public Property IniFolder As String = ""
        Public Property WorkFolder As String = ""
        Public Property FromWinamp As Boolean

        Public ReadOnly Property DisplayName As String
            Get
                ' With plugin "Foo", a module "Foo" shows as "Foo" and a module "Bar" as "Foo -
                ' Bar". Without a plugin name, only the module name shows.
                If PluginName.Length = 0 Then Return Name

                If Name.Length = 0 OrElse
                   String.Equals(Name, PluginName, StringComparison.OrdinalIgnoreCase) Then
                    Return PluginName
                End If

                Return PluginName & " - " & Name
            End Get
        End Property

        Public Function SameAs(Other As VisModule) As Boolean
            ' Two entries are the same module when path (case-insensitive) and index match; names
            ' are ignored.
            Return Other IsNot Nothing AndAlso
                   Other.Index = Index AndAlso
                   String.Equals(Other.DllPath, DllPath, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

    Private Host As Process
    Private Memory As System.IO.MemoryMappedFiles.MemoryMappedFile
    Private View As System.IO.MemoryMappedFiles.MemoryMappedViewAccessor
    Private WithEvents FeedTimer As Timer
    Private ReadOnly UiContext As System.Threading.SynchronizationContext
    Private _Current As VisModule
    Private LastParent As IntPtr = IntPtr.Zero
    Private Sequence As Integer = 0
    Private StoppingOnPurpose As Boolean = False
    Private LastTitle As String = Nothing
    Private Fft(4095) As Single
    Private Samples(2303) As Single
    Private ReadOnly SpectrumBytes((2 * 576) - 1) As Byte
    Private ReadOnly WaveBytes((2 * 576) - 1) As Byte
    Private LastHandle As Integer = 0
    Private StreamChannels As Integer = 2
    Private StreamRate As Integer = 44100

    Public Event HostStopped(Vis As VisModule, ExitCode As Integer)

    Public Sub New()
        ' The posts from Host_Exited and ShowConfig reach the UI thread only if the instance was
        ' created there. Without a context, a plain SynchronizationContext posts to the thread
        ' pool.
        UiContext = Threading.SynchronizationContext.Current
        If UiContext Is Nothing Then UiContext = New Threading.SynchronizationContext()
    End Sub

    Private Shared ReadOnly ListCache As New Dictionary(Of String, (Write As Date, List As List(Of VisModule)))(System.StringComparer.OrdinalIgnoreCase)
    Private Shared _WinampFolder As String = Nothing
    Private Shared HostChecked As Boolean = False
    Private Shared ReadOnly ScanLock As New Object

    ''' <summary>
    ''' Folder of the vis plugins of this application: a subfolder of the folder of
    ''' the exe.
    ''' </summary>
    Public Shared ReadOnly Property PluginFolder As String
        Get
            Return System.IO.Path.Combine(Application.StartupPath, "Plugins", "Visuals")
        End Get
    End Property

    Private Shared Sub CheckHostFolder()
        ' TsVisHost.exe was rebuilt as self-contained single file. The artifacts of
        ' an older, framework-dependent build beside it (hostfxr.dll, ...runtimeconfig.json)
        ' just take space, but otherwise harmless.
        If HostChecked Then Return
        ' The flag is set before the check, so the folder is inspected at most once per process,
        ' even if the check throws.
        HostChecked = True

        Try
            Dim Folder As String = System.IO.Path.GetDirectoryName(HostPath)

            If System.IO.File.Exists(System.IO.Path.Combine(Folder, "hostfxr.dll")) OrElse
               System.IO.File.Exists(System.IO.Path.Combine(Folder, "TsVisHost.runtimeconfig.json")) Then
                Logging.WriteLine("ClsWinampVis: " & Folder & " still has files of an old .NET build of TsVisHost; only TsVisHost.exe and TsVisHost.exe.config are needed")
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function ExitText(Code As Integer) As String
        ' Meaning of the exit code of the VisHost child process
        Dim Unsigned As UInteger = CUInt(Code And &HFFFFFFFFL)

        Select Case Unsigned
            Case &H0 : Return "ok"
            Case &H1 : Return "TsVisHost error"
            Case &H2 : Return "not a Winamp vis plugin (no winampVisGetHeader)"
            Case &H3 : Return "module not found in the plugin"
            Case &H4 : Return "plugin Init failed"
            Case &H5 : Return "shared memory not found"
            Case &H80008081UI : Return ".NET host: invalid arguments"
            Case &H80008082UI : Return ".NET host: hostfxr.dll/hostpolicy.dll could not be loaded (wrong bitness?)"
            Case &H80008083UI : Return ".NET host: hostfxr.dll/hostpolicy.dll not found (old .NET build of TsVisHost?)"
            Case &H80008084UI : Return ".NET host: entry point missing in hostfxr.dll (mixed runtime versions in VisHost?)"
            Case &H80008096UI : Return ".NET host: required .NET runtime (x86) not installed"
            Case &HE0434352UI : Return "unhandled .NET exception in TsVisHost"
            Case &HC0000005UI : Return "the plugin crashed (access violation)"
            Case Else
                ' Any other code from &H80008000 to &H800080FF counts as a .NET host start error.
                If (Unsigned And &HFFFFFF00UI) = &H80008000UI Then Return ".NET host could not start TsVisHost"
                Return "unknown"
        End Select
    End Function

    Public Shared ReadOnly Property HostPath As String
        Get
            Return System.IO.Path.Combine(Application.StartupPath, "VisHost", "TsVisHost.exe")
        End Get
    End Property

    Public Shared ReadOnly Property HostAvailable As Boolean
        Get
            Return System.IO.File.Exists(HostPath)
        End Get
    End Property

    ''' <summary>
    ''' Returns the installed vis plugins: vis_*.dll files in the Plugins folder of Winamp
    ''' and in PluginFolder. Found modules are cached until the .dll file changes.
    ''' </summary>
    Public Shared Function GetModules() As List(Of VisModule)
        If HostAvailable = False Then Return New List(Of VisModule)

        ' One scan at a time
        SyncLock ScanLock
            ' ScanLock serializes whole scans, so parallel GetModulesAsync calls do not start
            ' duplicate /list processes.
            GetModules = ScanModules()
        End SyncLock
    End Function

    Private Shared Function ScanModules() As List(Of VisModule)
        Dim Result As New List(Of VisModule)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim WinampFolder As String = ClsWinampVis.WinampFolder()

        If WinampFolder.Length > 0 Then
            Dim IniFolder As String = WinampSettingsFolder()

            AddFolder(Result, Seen, System.IO.Path.Combine(WinampFolder, "Plugins"),
                      IniFolder, WinampFolder, True)
        End If

        Try
            If System.IO.Directory.Exists(PluginFolder) = False Then System.IO.Directory.CreateDirectory(PluginFolder)
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::GetModules: " & ex.Message)
        End Try
        ' Own plugins keep their ini files in PluginFolder and also use it as their working
        ' folder.
        AddFolder(Result, Seen, PluginFolder, PluginFolder, PluginFolder, False)

        Return Result
    End Function

    Private Shared Sub AddFolder(Result As List(Of VisModule), Seen As HashSet(Of String),
                                 Folder As String, IniFolder As String, WorkFolder As String,
                                 FromWinamp As Boolean)
        Try
            If System.IO.Directory.Exists(Folder) = False Then Return

            For Each Dll As String In System.IO.Directory.GetFiles(Folder, "vis_*.dll")
                ' Files are keyed by file name only. The Winamp folder is scanned first, so a
                ' plugin there hides a same-named copy in PluginFolder.
                If Seen.Add(System.IO.Path.GetFileName(Dll)) = False Then Continue For

                For Each Vis In ModulesOf(Dll)
                    Vis.IniFolder = IniFolder
                    Vis.WorkFolder = WorkFolder
                    Vis.FromWinamp = FromWinamp
                    Result.Add(Vis)
                Next
            Next
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::AddFolder(" & Folder & "): " & ex.Message)
        End Try
    End Sub

    Public Shared Function GetModulesAsync() As Threading.Tasks.Task(Of List(Of VisModule))
        ' A scan can start one child process per .dll, each taking up to 6 seconds, so it runs on
        ' the thread pool.
        Return Threading.Tasks.Task.Run(Function() GetModules())
    End Function

    Private Shared Function ModulesOf(Dll As String) As List(Of VisModule)
        ' Runs the TsVisHost child process with the /list command to get the vis modules
        ' of the plugin file. Loading and running the plugin is done in the 32 bit child process.
        Dim WriteTime As Date = IO.File.GetLastWriteTimeUtc(Dll)

        SyncLock ListCache
            Dim Cached As (Write As Date, List As List(Of VisModule))

            ' These modules were read earlier, and the .dll file was not changed
            If ListCache.TryGetValue(Dll, Cached) AndAlso Cached.Write = WriteTime Then Return Cached.List
        End SyncLock

        CheckHostFolder()
        Dim Result As New List(Of VisModule)
        Dim WasResponse As Boolean = False

        Try
            ' The VisHost child process outputs the found modules to the standard output
            Dim Info As New ProcessStartInfo(HostPath) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = System.Text.Encoding.UTF8,
                .WorkingDirectory = System.IO.Path.GetDirectoryName(Dll)
            }
            Info.ArgumentList.Add("/list")
            Info.ArgumentList.Add(Dll)

            Using Host As Process = Process.Start(Info)
                ' Start reading the output and the error output at once, to avoid the
                ' deadlock caused by a full buffer
                Dim StdOutput As Threading.Tasks.Task(Of String) = Host.StandardOutput.ReadToEndAsync()
                Dim ErrOutput As Threading.Tasks.Task(Of String) = Host.StandardError.ReadToEndAsync()

                ' Loading the plugin gets 5 seconds, then the output gets up to 1 more second to
                ' be read to the end.
                If Host.WaitForExit(5000) = False Then
                    ' The loading and running the plugin blocks the child process, this is the
                    ' guard against bad plugins
                    Try
                        Host.Kill()
                    Catch ex As Exception
                        ' the process is already exited, fine
                    End Try
                    Logging.WriteLine("ClsWinampVis: " & System.IO.Path.GetFileName(Dll) & " did not answer in time")
                ElseIf StdOutput.Wait(1000) Then
                    ' This is the fallback name when no HEADER line gives one.
                    Dim PluginName As String = System.IO.Path.GetFileNameWithoutExtension(Dll)

                    ' Expected lines are "HEADER", tab, plugin name, and "MODULE", tab, index,
                    ' tab, module name. Other lines and unparsable indexes are skipped.
                    For Each Line As String In StdOutput.Result.Split(
                            New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        Dim Fields() As String = Line.Split(ControlChars.Tab)

                        If Fields.Length >= 2 AndAlso Fields(0) = "HEADER" Then
                            If Fields(1).Trim.Length > 0 Then PluginName = Fields(1).Trim
                        ElseIf Fields.Length >= 3 AndAlso Fields(0) = "MODULE" Then
                            Dim Index As Integer
                            If Integer.TryParse(Fields(1), Index) Then
                                Result.Add(New VisModule With {
                                    .DllPath = Dll,
                                    .Index = Index,
                                    .Name = Fields(2).Trim
                                })
                            End If
                        End If
                    Next

                    ' The header name is the name of the plugin, one .dll file can hold
                    ' several modules
                    For Each Vis In Result
                        Vis.PluginName = PluginName
                    Next

                    Dim ExitCode As Integer = Host.ExitCode
                    Dim ErrText As String = ""
                    If ErrOutput.Wait(500) Then ErrText = ErrOutput.Result.Trim()

                    ' A clean answer, or the plugin was rejected: the result can be cached
                    WasResponse = ExitCode = &H0 OrElse ExitCode = &H2
                    If Result.Count > 0 Then
                        Logging.WriteLine("ClsWinampVis: " & System.IO.Path.GetFileName(Dll) & ": " &
                                    PluginName & ", " & Result.Count & " module(s)")
                    Else
                        Dim Msg As String = "ClsWinampVis: " & System.IO.Path.GetFileName(Dll) &
                                      ": " & ExitText(ExitCode) & " (exit 0x" & ExitCode.ToString("X8") & ")"
                        If ErrText.Length > 0 Then Msg &= Environment.NewLine & "    " & ErrText.Replace(vbLf, vbLf & "    ")
                        Logging.WriteLine(Msg)
                    End If
                End If
            End Using
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::ModulesOf(" & System.IO.Path.GetFileName(Dll) & "): " & ex.Message)
        End Try

        If WasResponse Then
            SyncLock ListCache
                ListCache(Dll) = (WriteTime, Result)
            End SyncLock
        End If

        Return Result
    End Function

    Public ReadOnly Property Current As VisModule
        Get
            Return _Current
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Host IsNot Nothing AndAlso Not Host.HasExited
        End Get
    End Property

    Public Sub [Stop]()
        ' Host_Exited ignores a stop on purpose
        StoppingOnPurpose = True
        ' The timer is stopped first, so no Feed writes into the view while it is disposed below.
        If FeedTimer IsNot Nothing Then
            FeedTimer.Stop()
            FeedTimer.Dispose()
            FeedTimer = Nothing
        End If

        Dim Child As Process = Host
        ' Host is cleared before the wait, so IsRunning is already False while the child shuts
        ' down.
        Host = Nothing

        If Child IsNot Nothing Then
            Try
                ' The handler is removed before the quit request, so an intended exit never
                ' reaches Host_Exited or raises HostStopped.
                RemoveHandler Child.Exited, AddressOf Host_Exited
                If Child.HasExited = False Then
                    ' Asks the vis to quit and release its resources; a vis that
                    ' does not quit in time is killed
                    If View IsNot Nothing Then View.Write(OffQuit, 1)
                    If Child.WaitForExit(1500) = False Then Child.Kill()
                End If
            Catch ex As Exception
                ' the child process is already exited, fine
            Finally
                Child.Dispose()
            End Try
        End If

        ' The view is disposed only after the child has exited or been killed, because the quit
        ' flag is written through it.
        If View IsNot Nothing Then
            View.Dispose()
            View = Nothing
        End If

        If Memory IsNot Nothing Then
            Memory.Dispose()
            Memory = Nothing
        End If

        _Current = Nothing
    End Sub

    ''' <summary>
    ''' Show the vis plugin configurator window of the VisHost child process.
    ''' The streaming vis is stopped while the configurator works.
    ''' </summary>
    Public Sub ShowConfig()
        ' The module is taken before Stop, which clears _Current.
        Dim Vis As VisModule = _Current

        If Vis Is Nothing OrElse HostAvailable = False Then Return

        ' The parent is kept so the vis can restart in the same window after the configurator
        ' closes.
        Dim Parent As IntPtr = LastParent
        [Stop]()

        Try
            Dim ConfigProcess As Process = StartConfigProcess(Vis)
            If ConfigProcess Is Nothing Then
                RaiseEvent HostStopped(Vis, 1)
                Return
            End If

            ConfigProcess.EnableRaisingEvents = True
            ' Exited runs on a thread pool thread, so the restart and HostStopped are posted to
            ' the UI context.
            AddHandler ConfigProcess.Exited,
                Sub(sender As Object, e As EventArgs)
                    ConfigProcess.Dispose()

                    UiContext.Post(
                        Sub()
                            ' Start again only if nothing else has started a vis meanwhile
                            If Not Disposed AndAlso Not IsRunning AndAlso Not Start(Vis, Parent) Then
                                RaiseEvent HostStopped(Vis, 1)
                            End If
                        End Sub, Nothing)
                End Sub
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::ShowConfig: " & ex.Message)
            RaiseEvent HostStopped(Vis, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Show the vis plugin configurator window, directly, even if vis is not running.
    ''' </summary>
    Public Shared Sub Configure(Vis As VisModule)
        Try
            Dim Child As Process = StartConfigProcess(Vis)
            If Child Is Nothing Then Return

            ' Only the configurator runs: the Process object is not needed
            Child.Dispose()
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::Configure: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the VisHost child process with the /config command, the vis plugin configurator
    ''' of the vis plugin
    ''' </summary>
    Private Shared Function StartConfigProcess(Vis As VisModule) As Process
        If Vis Is Nothing OrElse HostAvailable = False Then Return Nothing

        Dim Info As New ProcessStartInfo(HostPath) With {
            .UseShellExecute = False,
            .WorkingDirectory = If(String.IsNullOrEmpty(Vis.WorkFolder), System.IO.Path.GetDirectoryName(Vis.DllPath), Vis.WorkFolder)
        }
        Info.ArgumentList.Add("/config")
        Info.ArgumentList.Add(Vis.DllPath)
        ' The index selects the module inside the .dll. /ini names the folder for the plugin's ini
        ' files, defaulting to PluginFolder.
        Info.ArgumentList.Add(Vis.Index.ToString)
        Info.ArgumentList.Add("/ini")
        Info.ArgumentList.Add(If(String.IsNullOrEmpty(Vis.IniFolder), PluginFolder, Vis.IniFolder))

        Return Process.Start(Info)
    End Function

    Private Sub Host_Exited(sender As Object, e As EventArgs)
        ' Get the exit code here, in the event handler thread, because the process may be disposed
        Dim ExitCode As Integer = 0
        Try
            ' Stop disposes the Process, so the exit code has to be read before the work is
            ' posted.
            ExitCode = DirectCast(sender, Process).ExitCode
        Catch ex As Exception
            ExitCode = -1
        End Try

        ' Go on in the UI thread: Stop, FeedTimer and the event them all work in the UI thread
        UiContext.Post(
            Sub()
                ' A stop started by this class has already cleaned up; only an unexpected exit is
                ' logged and reported.
                If StoppingOnPurpose Then Return

                Dim Vis As VisModule = _Current
                Logging.WriteLine("ClsWinampVis: " & If(Vis Is Nothing, "plugin", Vis.DisplayName) &
                            " stopped, exit 0x" & ExitCode.ToString("X8") & " (" & ExitText(ExitCode) & ")")
                [Stop]()
                RaiseEvent HostStopped(Vis, ExitCode)
            End Sub, Nothing)
    End Sub

    Private Sub FeedTimer_Tick(sender As Object, e As EventArgs) Handles FeedTimer.Tick
        Feed()
    End Sub

    ''' <summary>
    ''' The spectrum and waveform of the stream currently played by BASS
    ''' are copied to the shared memory.
    ''' </summary>
    Private Sub Feed()
        If View Is Nothing Then Return

        Try
            Dim Handle As Integer = 0
            Try
                Handle = FrmMain.Player.StreamHandle
            Catch ex As Exception
                Handle = 0
            End Try

            ' Channel info is read only when the stream handle changes, not on every tick.
            If Handle <> LastHandle Then
                LastHandle = Handle

                Dim Info As ManagedBass.ChannelInfo
                If Handle <> 0 AndAlso ManagedBass.Bass.ChannelGetInfo(Handle, Info) Then
                    ' Channels are at least 1. If ChannelGetInfo fails, the values of the
                    ' previous stream stay in use.
                    StreamChannels = Math.Max(1, Info.Channels)
                    ' FFTIndividual gives 1024 bins and the waveform 576 frames for each channel
                    If Fft.Length < 1024 * StreamChannels Then ReDim Fft(1024 * StreamChannels - 1)
                    If Samples.Length < 576 * StreamChannels Then ReDim Samples(576 * StreamChannels - 1)
                    StreamRate = If(Info.Frequency > 0, Info.Frequency, 44100)
                End If
            End If

            Dim IsPlaying As Boolean = (Handle <> 0 AndAlso
                                        ManagedBass.Bass.ChannelIsActive(Handle) = ManagedBass.PlaybackState.Playing)

            If IsPlaying Then
                FillSpectrum(Handle)
                FillWaveform(Handle)
            Else
                ' No stream played, the vis shows silence
                Array.Clear(SpectrumBytes, 0, SpectrumBytes.Length)
                Array.Clear(WaveBytes, 0, WaveBytes.Length)
            End If

            View.WriteArray(OffSpectrum, SpectrumBytes, 0, SpectrumBytes.Length)
            View.WriteArray(OffWaveform, WaveBytes, 0, WaveBytes.Length)
            View.Write(OffSampleRate, StreamRate)
            ' This is always 2, because FillSpectrum and FillWaveform always fill two channels,
            ' duplicating a mono stream.
            View.Write(OffChannels, 2)
            View.Write(OffPlaying, If(IsPlaying, 1, 0))

            Dim Position As Integer = 0
            Try
                ' played time of the stream in milliseconds
                If IsPlaying Then Position = CInt(Math.Min(Integer.MaxValue, FrmMain.Player.PlayedSeconds * 1000L))
            Catch ex As Exception
                Position = 0
            End Try
            View.Write(OffPositionMs, Position)

            WriteTitle()

            ' The sequence tells the vis that new data was written
            Sequence += 1
            View.Write(OffSequence, Sequence)
        Catch ex As Exception
            ' the shared memory is already disposed, fine
        End Try
    End Sub

    Private Sub FillSpectrum(Handle As Integer)
        Dim Flags As Integer = ManagedBass.DataFlags.FFT2048
        If StreamChannels > 1 Then Flags = Flags Or ManagedBass.DataFlags.FFTIndividual

        If ManagedBass.Bass.ChannelGetData(Handle, Fft, Flags) <= 0 Then
            Array.Clear(SpectrumBytes, 0, SpectrumBytes.Length)
            Return
        End If

        For ch As Integer = 0 To 1
            ' A mono stream is copied into both channels, so the vis always gets two filled
            ' channels.
            Dim Channel As Integer = Math.Min(ch, StreamChannels - 1)

            For p As Integer = 0 To 575
                ' BASS gives linear magnitudes; the square root lifts the quiet bands
                Dim Linear As Integer = CInt(Math.Sqrt(Math.Max(0.0!, Fft(p * StreamChannels + Channel))) * 3 * 255)
                SpectrumBytes(ch * 576 + p) = CByte(Math.Min(255, Linear))
            Next
        Next
    End Sub

    Private Sub FillWaveform(Handle As Integer)
        ' The waveform: 576 float samples per channel
        Dim Floats As Integer = 576 * StreamChannels
        ' The requested length is in bytes (4 per float), combined with the Float flag. 576 stereo
        ' frames are 4608 bytes, which fit in Samples.
        Dim Got As Integer = ManagedBass.Bass.ChannelGetData(Handle, Samples, (Floats * 4) Or ManagedBass.DataFlags.Float)
        If Got <= 0 Then
            Array.Clear(WaveBytes, 0, WaveBytes.Length)
            Return
        End If

        ' If fewer samples arrived, the missing frames are zero
        Dim FramesOk As Integer = Math.Min(576, Got \ 4 \ StreamChannels)

        For ch As Integer = 0 To 1
            Dim Channel As Integer = Math.Min(ch, StreamChannels - 1)

            For n As Integer = 0 To 575
                Dim V As Single = If(n < FramesOk, Samples(n * StreamChannels + Channel), 0.0!)
                ' The sample is clamped to -1..1 and scaled to -127..127. The And keeps the two's
                ' complement low byte, so -0.5 becomes -64 and is stored as 192; the vis reads
                ' signed 8-bit samples.
                Dim Q As Integer = CInt(Math.Max(-1.0!, Math.Min(1.0!, V)) * 127)
                WaveBytes(ch * 576 + n) = CByte(Q And &HFF)
            Next
        Next
    End Sub

    Private Sub WriteTitle()
        Dim Title As String = ""

        ' The title of the shared memory
        Try
            Title = If(Streaminfo.Title, "")
            If Title.Length = 0 Then Title = If(Station.Name, "")
        Catch ex As Exception
            Title = ""
        End Try

        ' The comparison happens before truncation, so an unchanged title is not rewritten on
        ' every tick.
        If Title = LastTitle Then Return
        LastTitle = Title

        ' The cap keeps the characters inside the 512 bytes reserved before the command field.
        If Title.Length > MaxTitleChars Then Title = Title.Substring(0, MaxTitleChars)
        Dim Chars() As Char = Title.ToCharArray

        ' For an atomic change of the title write the length first as 0, then the characters,
        ' at last the length
        View.Write(OffTitleLength, 0)
        If Chars.Length > 0 Then View.WriteArray(OffTitle, Chars, 0, Chars.Length)
        View.Write(OffTitleLength, Chars.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the first call stops the host; later calls do nothing.
        If Disposed = True Then Return
        Disposed = True
        [Stop]()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Folder of Winamp. Discovered once, then the value is reused (even if it is empty,
    ''' if the Winamp was not found).
    ''' </summary>
    Public Shared Function WinampFolder() As String
        If _WinampFolder IsNot Nothing Then Return _WinampFolder

        Dim Result As String = ""

        Try
            Dim Candidates As New List(Of String)

            ' Default value of the Winamp key, per user
            Candidates.Add(RegValue(RegistryHive.CurrentUser, "Software\Winamp", ""))

            ' Default value of the Winamp key, per machine
            Candidates.Add(RegValue(RegistryHive.LocalMachine, "Software\Winamp", ""))

            ' Uninstaller info can point right to the actual folder.
            For Each Hive In {RegistryHive.LocalMachine, RegistryHive.CurrentUser}
                For Each Key As String In {"InstallLocation", "DisplayIcon", "UninstallString"}
                    Dim Value As String = RegValue(Hive, "Software\Microsoft\Windows\CurrentVersion\Uninstall\Winamp", Key)
                    If Value.Length > 0 Then Candidates.Add(FolderOf(Value))
                Next
            Next

            ' The App Paths entry of winamp.exe
            Dim AppPath As String = RegValue(RegistryHive.LocalMachine, "Software\Microsoft\Windows\CurrentVersion\App Paths\winamp.exe", "")
            If AppPath.Length > 0 Then Candidates.Add(FolderOf(AppPath))

            ' Default folders, in case the registry is incomplete
            For Each ProgramFiles As String In {Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86),
                                                Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)}
                If String.IsNullOrEmpty(ProgramFiles) = False Then Candidates.Add(System.IO.Path.Combine(ProgramFiles, "Winamp"))
            Next

            For Each Folder As String In Candidates
                If String.IsNullOrWhiteSpace(Folder) Then Continue For

                Dim Place As String = Folder.Trim().Trim(""""c)
                ' A candidate counts only if it holds winamp.exe and a Plugins folder; the first
                ' one in the listed order wins.
                If System.IO.File.Exists(System.IO.Path.Combine(Place, "winamp.exe")) AndAlso System.IO.Directory.Exists(System.IO.Path.Combine(Place, "Plugins")) Then
                    Result = Place
                    Exit For
                End If
            Next
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::WinampFolder: " & ex.Message)
        End Try

        If Result.Length > 0 Then Logging.WriteLine("ClsWinampVis: found Winamp in " & Result)

        ' The result is cached even when empty, so a missing Winamp is not searched for again in
        ' this process.
        _WinampFolder = Result
        Return Result
    End Function

    Public Shared Function WinampSettingsFolder() As String
        Dim WinampRoot As String = WinampFolder()
        If WinampRoot.Length = 0 Then Return ""

        Try
            Dim AppDataRoot As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Winamp")

            ' The per-user folder wins only when it holds winamp.ini; otherwise the settings are
            ' read from the Winamp folder itself.
            If System.IO.File.Exists(System.IO.Path.Combine(AppDataRoot, "winamp.ini")) Then Return AppDataRoot
        Catch ex As Exception

        End Try

        Return WinampRoot
    End Function

    Public Shared ReadOnly Property PreferredPluginFolder As String
        Get
            Dim Winamp As String = WinampFolder()

            If Winamp.Length > 0 Then
                Return System.IO.Path.Combine(Winamp, "Plugins")
            End If

            Return PluginFolder
        End Get
    End Property

    Private Shared Function RegValue(Hive As RegistryHive, SubKey As String, Name As String) As String
        ' The 32-bit view is tried first, then the 64-bit view, and the first non-blank value
        ' wins. The function never returns Nothing, so callers can test Length directly.
        For Each View As RegistryView In {RegistryView.Registry32, RegistryView.Registry64}
            Try
                Using BaseKey As RegistryKey = RegistryKey.OpenBaseKey(Hive, View)
                    Using OpenedKey As RegistryKey = BaseKey.OpenSubKey(SubKey)
                        ' Continue For leaves both Using blocks, so the keys are disposed before
                        ' the next view is tried.
                        If OpenedKey Is Nothing Then Continue For

                        Dim ValueObject As Object = OpenedKey.GetValue(Name)
                        If ValueObject IsNot Nothing AndAlso ValueObject.ToString.Trim.Length > 0 Then Return ValueObject.ToString.Trim
                    End Using
                End Using
            Catch ex As Exception

            End Try
        Next

        Return ""
    End Function

    Private Shared Function FolderOf(Value As String) As String
        ' Registry commands and the DisplayIcon value may contain parameters after the path
        Dim Text As String = Value.Trim()

        If Text.StartsWith("""") Then
            Dim Second As Integer = Text.IndexOf(""""c, 1)
            ' A quoted path keeps only the part inside the quotes, dropping any parameters after
            ' it. An empty pair of quotes leaves the text unchanged.
            If Second > 1 Then Text = Text.Substring(1, Second - 1)
        Else
            Dim Comma As Integer = Text.LastIndexOf(","c)
            ' DisplayIcon may end with an icon index, so "X:\Apps\Winamp\winamp.exe,0" becomes
            ' "X:\Apps\Winamp\winamp.exe".
            If Comma > 0 Then Text = Text.Substring(0, Comma)
        End If

        Try
            ' The value may already be a folder
            If System.IO.Directory.Exists(Text) Then Return Text

            Return System.IO.Path.GetDirectoryName(Text)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Disposed As Boolean = False

End Class
