' Wraps the ManagedBass library for a streaming player. It lists playback devices, opens a chosen
' device, applies network buffering and proxy options, sets the global stream volume, and loads or
' frees codec plugins. SelectDevice is the main entry point: it resolves a name through FindDevice
' and GetDevices, frees and re-initialises BASS, then calls ApplyNetworkSettings and SetVolume in
' that order. Failures are recorded in module-level error state through SetError rather than
' thrown, so callers read LastError and LastErrorCode after a call. Plugin handles are kept in a
' shared list so FreePlugins and Shutdown can release them later.
Imports ManagedBass

Module modBass

    ' ── Module state ──────────────────────────────────────────────────────────
    Private _LastError As String = ""
    ''' <summary>
    ''' Both error fields are overwritten by every SetError and reset only by ClearError, which only
    ''' SelectDevice calls. A later successful call to any other function leaves an earlier message
    ''' in place.
    ''' </summary>
    Private _LastErrorCode As Errors = Errors.OK
    ''' <summary>
    ''' Holds handles returned by Bass.PluginLoad. Each handle is stored once, and FreePlugins
    ''' empties the list.
    ''' </summary>
    Private ReadOnly LoadedPlugins As New List(Of Integer)

    ''' <summary>Last error message set by any module function.</summary>
    Public ReadOnly Property LastError As String
        Get
            Return _LastError
        End Get
    End Property

    ''' <summary>BASS error code from the most recent failure.</summary>
    Public ReadOnly Property LastErrorCode As Errors
        Get
            Return _LastErrorCode
        End Get
    End Property

    ''' <summary>True when BASS has been initialised and a device is active.</summary>
    Public ReadOnly Property IsInitialized As Boolean
        Get
            ' A negative current device, or an exception while reading the property, is reported
            ' as not initialised.
            Try
                Return Bass.CurrentDevice >= 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    '-- Device info holder -------------------------------------------------------
    Public Class BassDevice
        ''' <summary>
        ''' Index is the raw BASS device number, so it can be passed straight to Bass.Init. Id comes
        ''' from DeviceKey, which prefers the driver string over the display name.
        ''' </summary>
        Public Index As Integer = -1    ' BASS device number
        Public Name As String = ""    ' display name
        Public Id As String = ""    ' stable token used for matching
        Public IsDefault As Boolean = False
        Public IsEnabled As Boolean = False

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    '-- Get all playback devices ------------------------------------------------
    Public Function GetDevices(Optional IncludeNoSound As Boolean = False,
                                Optional EnabledOnly As Boolean = True) As List(Of BassDevice)
        Dim result As New List(Of BassDevice)
        Try
            Dim info As DeviceInfo
            Dim i As Integer = 0
            ' Walks BASS device numbers from 0 until GetDeviceInfo returns False. The counter i
            ' advances for every slot, filtered or not, so Index always matches the BASS number.
            While Bass.GetDeviceInfo(i, info)
                ' Device 0 is the BASS no-sound device and is skipped unless IncludeNoSound is
                ' set.
                If i > 0 OrElse IncludeNoSound Then
                    If info.IsEnabled OrElse Not EnabledOnly Then
                        result.Add(New BassDevice With {
                            .Index = i,
                            .Name = SafeText(info.Name),
                            .Id = DeviceKey(info),
                            .IsDefault = info.IsDefault,
                            .IsEnabled = info.IsEnabled})
                    End If
                End If
                i += 1
            End While
        Catch ex As Exception
            ' An exception stops the walk, but the devices gathered so far are still returned.
            SetError("GetDevices: " & ex.Message)
        End Try
        Return result
    End Function

    '-- Find a device by stable key ----------------------------------------------
    Public Function FindDevice(DeviceName As String) As Integer
        ' Relies on the default filters of GetDevices, so disabled devices and device 0 never
        ' match. A blank name returns -1 at once.
        If String.IsNullOrWhiteSpace(DeviceName) Then Return -1
        Dim needle = DeviceName.Trim()
        Dim devices = GetDevices()
        ' Id matches are tried over the whole list before any name match, so a device whose Id
        ' equals the needle wins over an earlier device with that Name. Both comparisons ignore
        ' case.
        For Each d In devices
            If String.Equals(d.Id, needle, StringComparison.OrdinalIgnoreCase) Then Return d.Index
        Next
        For Each d In devices
            If String.Equals(d.Name, needle, StringComparison.OrdinalIgnoreCase) Then Return d.Index
        Next
        Return -1
    End Function

    '-- Select a device: free + init + volume -------------------------------------
    Public Function SelectDevice(DeviceName As String,
                                  Volume As Single,
                                  Optional BufferInms As Integer = 5000,
                                  Optional BufferOverride As Boolean = False,
                                  Optional Proxy As String = "",
                                  Optional SampleRate As Integer = 44100) As Boolean
        ClearError()
        ' An unknown or blank name gives -1, which Bass.Init takes as the system default device.
        Dim deviceIndex = FindDevice(DeviceName)
        Dim deviceFallback = False
        If deviceIndex < 0 Then
            deviceIndex = -1
            ' Fallback is flagged only when a name was supplied; a blank name quietly means the
            ' default device.
            deviceFallback = Not String.IsNullOrWhiteSpace(DeviceName)
        End If

        ' Free before init — BASS requires this to switch devices
        Try
            ' Any exception from Free is swallowed so that a first call, with nothing to free,
            ' still reaches Init.
            Bass.Free()
        Catch ex As Exception
        End Try

        ' Passes flags 0 and a zero window handle. SampleRate is the requested output rate.
        If Not Bass.Init(deviceIndex, SampleRate, 0, IntPtr.Zero) Then
            Dim CurError = Bass.LastError
            ' An Already error is tolerated, and execution continues as if Init had succeeded.
            If CurError = Errors.Already Then
                'Do Nothing its already initted, should never hit this...
            Else
                ' Any other failure records the BASS code with a readable message and returns
                ' False before the network and volume settings are touched.
                SetError("Could not open the audio device: " & BassErrorString(CurError), CurError)
                Return False
            End If
        End If

        Try
            ' Makes the opened device current for later BASS calls. This is skipped for the
            ' default -1.
            If deviceIndex >= 0 Then Bass.CurrentDevice = deviceIndex
        Catch ex As Exception
        End Try

        ' Network options and volume are applied only once Init has succeeded or reported Already.
        ApplyNetworkSettings(BufferInms, BufferOverride, Proxy)
        SetVolume(Volume)

        ' The fallback notice is set after the settings calls, so it overwrites any error they
        ' recorded. Its code is Errors.Unknown even though True is returned, so callers must use
        ' the return value, not LastError alone, to detect failure.
        If deviceFallback Then
            SetError("Device '" & DeviceName & "' was not found, using the default device instead")
        End If
        Return True
    End Function

    '-- Apply network/proxy settings ----------------------------------------------
    Public Sub ApplyNetworkSettings(Optional BufferInms As Integer = 5000,
                                     Optional BufferOverride As Boolean = False,
                                     Optional Proxy As String = "")
        Try
            ' A blank proxy becomes Nothing, which clears any proxy; otherwise the trimmed string
            ' is used.
            Bass.NetProxy = If(String.IsNullOrWhiteSpace(Proxy), Nothing, Proxy.Trim())
            If BufferOverride Then
                ' BufferOverride forces a fixed 250 ms buffer and ignores BufferInms.
                Bass.NetBufferLength = 250
            Else
                ' Otherwise the buffer is at least 5000 ms: 2000 becomes 5000, while 8000 is kept.
                If BufferInms < 5000 Then BufferInms = 5000
                Bass.NetBufferLength = BufferInms
            End If
            ' Playlist setting 1 lets BASS follow playlists for streams opened from URLs, and the
            ' prebuffer setting is 0.
            Bass.NetPlaylist = 1
            Bass.NetPreBuffer = 0
        Catch ex As Exception
            SetError("ApplyNetworkSettings: " & ex.Message)
        End Try
    End Sub

    '-- Set global stream volume (0.0 .. 1.0 -> 0 .. 10000) ----------------------
    Public Sub SetVolume(Volume As Single)
        Try
            ' Scales 0.0–1.0 to the 0–10000 range BASS uses. For example, 0.75 gives 7500; 1.2
            ' gives 12000, clamped to 10000; -0.1 gives -1000, clamped to 0. CInt rounds halves to
            ' even, and a product too large for Integer throws and is recorded by SetError.
            Dim v = CInt(Volume * 10000)
            If v < 0 Then v = 0
            If v > 10000 Then v = 10000
            Bass.GlobalStreamVolume = v
        Catch ex As Exception
            SetError("SetVolume: " & ex.Message)
        End Try
    End Sub

    '-- Get current global volume (0.0 .. 1.0) ------------------------------------
    Public Function GetVolume() As Single
        Try
            ' Reverses SetVolume's scaling, so 7500 reads back as 0.75. Any exception reports full
            ' volume, 1.0.
            Return Bass.GlobalStreamVolume / 10000.0F
        Catch
            Return 1.0F
        End Try
    End Function

    '-- Load codec plugins from a folder -----------------------------------------
    Public Function LoadPlugins(Optional Folder As String = "") As Integer
        ' A blank Folder means the application startup folder.
        Dim dir = If(String.IsNullOrWhiteSpace(Folder),
                          Application.StartupPath,
                          Folder.Trim())

        ' A relative folder is resolved against the startup folder, so "plugins" becomes
        ' StartupPath\plugins.
        If Not IO.Path.IsPathRooted(dir) Then
            dir = IO.Path.Combine(Application.StartupPath, dir)
        End If

        ' Only these file names are tried; other files in the folder are ignored.
        Dim pluginFiles() As String = {
            "bass_aac.dll", "bassflac.dll", "bassopus.dll",
            "bass_ape.dll", "basswma.dll",
            "bass_mpc.dll", "bassalac.dll", "basshls.dll"
        }

        Dim loaded = 0
        For Each pf In pluginFiles
            Try
                Dim fullPath = IO.Path.Combine(dir, pf)
                ' Missing files and failed loads, which return handle 0, are skipped without
                ' recording an error.
                If Not IO.File.Exists(fullPath) Then Continue For
                Dim hPlugin = Bass.PluginLoad(fullPath)
                If hPlugin = 0 Then Continue For
                ' A handle already in the list is not added again but is still counted. The return
                ' value is the number of files loaded in this call, not the number of distinct
                ' plugins.
                If Not LoadedPlugins.Contains(hPlugin) Then LoadedPlugins.Add(hPlugin)
                loaded += 1
            Catch ex As Exception
            End Try
        Next
        Return loaded
    End Function

    '-- Free loaded plugins -------------------------------------------------------
    Public Sub FreePlugins()
        ' Each handle is freed on its own, so one failure does not stop the rest. The list is
        ' cleared whatever the individual results.
        For Each hPlugin In LoadedPlugins
            Try
                Bass.PluginFree(hPlugin)
            Catch ex As Exception
            End Try
        Next
        LoadedPlugins.Clear()
    End Sub

    '-- Full shutdown: plugins + BASS core ---------------------------------------
    Public Sub Shutdown()
        ' Plugins are released before Bass.Free shuts down the core library.
        FreePlugins()
        Try
            Bass.Free()
        Catch ex As Exception
        End Try
    End Sub

    '-- Return the last BASS error as a human-readable string ---------------------
    Public Function LastBassError() As String
        Try
            ' Reads the current BASS error code directly, unlike LastError, which holds only what
            ' this module recorded.
            Return BassErrorString(Bass.LastError)
        Catch
            Return "Unknown error"
        End Try
    End Function

    ''' <summary>
    ''' Maps a BASS error code to a user-facing message by comparing the enum against numeric codes.
    ''' Any code without a case falls to Case Else, which includes the code in its text.
    ''' </summary>
    Public Function BassErrorString(BassErrorCode As Errors) As String

        Select Case BassErrorCode
            Case 0
                'All OK
                Return "All is OK"
            Case 1
                'Memory Error
                Return "Memory error"
            Case 2
                'Can't Open The File
                Return "Can't open the file or stream (is the url still valid?)"
            Case 3
                'Can't Find A Free Driver
                Return "Can't find a free/valid driver"
            Case 4
                'Sample Buffer Lost
                Return "The sample buffer was lost"
            Case 5
                'Invalid Handle
                Return "Invalid handle"
            Case 6
                'Illegal Format
                Return "Unsupported sample format"
            Case 7
                'Invalid Position
                Return "Invalid playback position"
            Case 8
                'Bass Init Not Called Successfully
                Return "Bass.Init has not been successfully called"
            Case 9
                'Bass Start Not Called Successfully
                Return "Bass.Start has not been successfully called"
            Case 12
                'No CD In Drive
                Return "No CD in drive"
            Case 13
                'Invalid Track Number
                Return "Invalid track number"
            Case 14
                'For Some Reason Already Started
                Return "Already initialized/paused/whatever"
            Case 16
                'Not Paused
                Return "Not paused"
            Case 17
                'CD Has No Audio Tracks
                Return "Not an audio track"
            Case 18
                'Can't Find A Free Channel
                Return "Can't get a free channel"
            Case 19
                'Illegal Type Was Specified
                Return "An illegal type was specified"
            Case 20
                'Illegal Parameter Was Specified
                Return "An illegal parameter was specified"
            Case 21
                'No 3d Support
                Return "No 3D support"
            Case 22
                'No EAX Support
                Return "No EAX support"
            Case 23
                'Illegal Device Number
                Return "Illegal device number"
            Case 24
                'Not Playing
                Return "Not playing"
            Case 25
                'Illegal Sample Rate
                Return "Illegal sample rate"
            Case 27
                'The Stream Is Not A File Stream
                Return "The stream is not a file stream"
            Case 29
                'No Hardware Voices Available
                Return "No hardware voices available"
            Case 31
                'The MOD Music Has No Sequence Data
                Return "The MOD music has no sequence data"
            Case 32
                'No Internet Connection Could Be Opened
                Return "No internet connection could be opened"
            Case 33
                'Couldn't Create The File
                Return "Couldn't create the file"
            Case 34
                'Effects Are Not Available
                Return "Effects are not available"
            Case 46
                'Requested Device Is Busy
                Return "The device is busy (eg. in 'exclusive' use by another process)"
            Case 37
                Return "Requested data is not available"
            Case 38
                Return "The channel is a 'decoding channel'"
            Case 39
                Return "A sufficient DirectX version is not installed"
            Case 40
                Return "Connection timed out"
            Case 41
                Return "Unsupported file format (is the plugin for this codec loaded?)"
            Case 42
                Return "Unavailable speaker"
            Case 43
                Return "Invalid BASS version (used by add-ons)"
            Case 44
                Return "Codec is not available/supported"
            Case 45
                Return "The channel/file has ended"
            ' -1 gets the same text that LastBassError returns when reading the error fails.
            Case -1
                'Unknown Error
                Return "Unknown error"
            Case Else
                'Some other mystery error
                Return "Some other mystery error (" & BassErrorCode & ")"
        End Select

    End Function

    ''' <summary>
    ''' Replaces each of # &amp; { } and backslash with a dot, so "a{b}" becomes "a.b.". Nothing
    ''' returns an empty string.
    ''' </summary>
    Public Function SanitizeDeviceId(DeviceId As String) As String
        If DeviceId Is Nothing Then
            Return ""
        Else
            Return DeviceId.Replace("#", ".").Replace("&", ".").Replace("{", ".").Replace("}", ".").Replace("\", ".")
        End If
    End Function

    ''' <summary>
    ''' Uses the trimmed driver string when it is non-empty, otherwise the trimmed display name.
    ''' FindDevice compares against this key before it tries names.
    ''' </summary>
    Private Function DeviceKey(Info As DeviceInfo) As String
        Dim driver = SafeText(Info.Driver)
        If driver.Length > 0 Then Return driver
        Return SafeText(Info.Name)
    End Function

    ''' <summary>
    ''' Code defaults to Errors.Unknown, so messages from exception handlers and the fallback notice
    ''' carry Unknown rather than a BASS code.
    ''' </summary>
    Private Sub SetError(Message As String, Optional Code As Errors = Errors.Unknown)
        _LastError = Message
        _LastErrorCode = Code
    End Sub

    Private Sub ClearError()
        _LastError = ""
        _LastErrorCode = Errors.OK
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and trims anything else, so callers can test Length
    ''' without a null check.
    ''' </summary>
    Private Function SafeText(Value As String) As String
        Return If(Value Is Nothing, "", Value.Trim())
    End Function

End Module
