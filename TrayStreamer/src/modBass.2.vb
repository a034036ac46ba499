' Sets up the BASS audio library for network streaming and turns its error codes into readable
' text. SelectDevice looks up an output device by id, frees any current BASS instance and
' initialises the chosen device. It then applies proxy, network buffer, playlist and volume
' settings. It must run before streams are created, since freeing BASS releases the streams made
' under the old init. BassErrorString supplies the message shown when that init fails, and
' SanitizeDeviceId is a standalone string helper.
Imports Un4seen.Bass

Module modBass


    ''' <summary>
    ''' Returns False only when BASS_Init fails, and in that case it shows a message box and applies
    ''' none of the config values. Proxy must not be Nothing, because its Length is read.
    ''' </summary>
    Public Function SelectDevice(DeviceName As String, Volume As Single, Optional BufferInms As Integer = 5000, Optional BufferOverride As Boolean = False, Optional Proxy As String = "") As Boolean
        Dim Returned As Boolean = True
        Dim NewDevice As New BASS_DEVICEINFO
        Dim iLoop As Integer = 0
        ' Stays -1 when nothing matches, and BASS_Init takes -1 as the system default device, so
        ' an unknown or empty name falls back to the default instead of failing.
        Dim SearchDevice As Integer = -1
        ' BASS_GetDeviceInfo returns False past the last device index, which ends the scan. The
        ' first enabled device whose id equals DeviceName wins, and a disabled device with that id
        ' is skipped.
        While Bass.BASS_GetDeviceInfo(iLoop, NewDevice)
            If NewDevice.IsEnabled AndAlso DeviceName = NewDevice.id Then
                SearchDevice = iLoop
                Exit While
            End If
            iLoop += 1

        End While
        ' Freed before Init so the output device can be switched, since BASS_Init reports an
        ' already-initialised error while a previous init on that device is still active.
        Bass.BASS_Free()


        ' Opens output at 44100 Hz with default flags and no window handle.
        If Not Bass.BASS_Init(SearchDevice, 44100, BASSInit.BASS_DEVICE_DEFAULT, IntPtr.Zero) Then
            MessageBox.Show("No soundcard drivers installed?" + Environment.NewLine + "BassError: " + BassErrorString(Bass.BASS_ErrorGetCode()), "BASS.net error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Returned = False
        Else
            ' Only strings longer than 10 characters are applied as a proxy, so the empty default
            ' and short values leave the library's proxy setting untouched.
            If Proxy.Length > 10 Then Bass.BASS_SetConfigString(BASSConfig.BASS_CONFIG_NET_PROXY, Proxy)
            ' BufferOverride forces a 250 ms network buffer and ignores BufferInms entirely.
            If BufferOverride Then
                Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_NET_BUFFER, 250)
            Else

                ' Clamps the buffer to at least 5000 ms, so 3000 becomes 5000 while 8000 is kept
                ' as given.
                If BufferInms < 5000 Then BufferInms = 5000

                Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_NET_BUFFER, BufferInms)
            End If
            ' A value of 1 makes BASS process playlist files when a stream is created from a URL.
            Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_NET_PLAYLIST, 1)

            ' The global stream volume runs from 0 to 10000, so Volume is taken on a 0 to 1 scale,
            ' where 0.75 becomes 7500. CInt rounds halves to the nearest even number.
            Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_GVOL_STREAM, CInt(Volume * 10000))
        End If
        Return Returned
    End Function

    ''' <summary>
    ''' Maps each listed BASSError to a message by assigning the function name. The list includes
    ''' codes from add-ons such as BASSWMA, BASSenc, BASSVST, BASSWASAPI and BASS_AAC, and
    ''' SelectDevice shows this text when BASS_Init fails.
    ''' </summary>
    Public Function BassErrorString(BassErrorCode As BASSError) As String
        Select Case BassErrorCode
            Case BASSError.BASS_OK
                BassErrorString = "All Is OK"
            Case BASSError.BASS_ERROR_MEM
                BassErrorString = "Memory Error"
            Case BASSError.BASS_ERROR_FILEOPEN
                BassErrorString = "Can't open the file #http404"
            Case BASSError.BASS_ERROR_DRIVER
                BassErrorString = "Can't find a free/valid driver"
            Case BASSError.BASS_ERROR_BUFLOST
                BassErrorString = "The sample buffer was lost"
            Case BASSError.BASS_ERROR_HANDLE
                BassErrorString = "Invalid handle"
            Case BASSError.BASS_ERROR_FORMAT
                BassErrorString = "Unsupported sample format"
            Case BASSError.BASS_ERROR_POSITION
                BassErrorString = "Invalid playback position"
            Case BASSError.BASS_ERROR_INIT
                BassErrorString = "BASS_Init has Not been successfully called"
            Case BASSError.BASS_ERROR_START
                BassErrorString = "BASS_Start has Not been successfully called"
            Case BASSError.BASS_ERROR_NOCD
                BassErrorString = "No CD In drive"
            Case BASSError.BASS_ERROR_CDTRACK
                BassErrorString = "Invalid track number"
            Case BASSError.BASS_ERROR_ALREADY
                BassErrorString = "Already initialized/paused/whatever"
            Case BASSError.BASS_ERROR_NOTPAUSED
                BassErrorString = "Not paused"
            Case BASSError.BASS_ERROR_NOTAUDIO
                BassErrorString = "Not an audio track"
            Case BASSError.BASS_ERROR_NOCHAN
                BassErrorString = "Can't get a free channel"
            Case BASSError.BASS_ERROR_ILLTYPE
                BassErrorString = "An illegal type was specified"
            Case BASSError.BASS_ERROR_ILLPARAM
                BassErrorString = "An illegal parameter was specified"
            Case BASSError.BASS_ERROR_NO3D
                BassErrorString = "No 3D support"
            Case BASSError.BASS_ERROR_NOEAX
                BassErrorString = "No EAX support"
            Case BASSError.BASS_ERROR_DEVICE
                BassErrorString = "Illegal device number"
            Case BASSError.BASS_ERROR_NOPLAY
                BassErrorString = "Not playing"
            Case BASSError.BASS_ERROR_FREQ
                BassErrorString = "Illegal sample rate"
            Case BASSError.BASS_ERROR_NOTFILE
                BassErrorString = "The stream Is Not a file stream"
            Case BASSError.BASS_ERROR_NOHW
                BassErrorString = "No hardware voices available"
            Case BASSError.BASS_ERROR_EMPTY
                BassErrorString = "The Mod music has no sequence data"
            Case BASSError.BASS_ERROR_NONET
                BassErrorString = "No internet connection could be opened"
            Case BASSError.BASS_ERROR_CREATE
                BassErrorString = "Couldn't create the file"
            Case BASSError.BASS_ERROR_NOFX
                BassErrorString = "Effects are Not available"
            Case BASSError.BASS_ERROR_PLAYING
                BassErrorString = "The channel Is playing"
            Case BASSError.BASS_ERROR_NOTAVAIL
                BassErrorString = "Requested data Is Not available"
            Case BASSError.BASS_ERROR_DECODE
                BassErrorString = "The channel Is a 'decoding channel'"
            Case BASSError.BASS_ERROR_DX
                BassErrorString = "A sufficient DirectX version Is Not installed"
            Case BASSError.BASS_ERROR_TIMEOUT
                BassErrorString = "Connection timedout"
            Case BASSError.BASS_ERROR_FILEFORM
                BassErrorString = "Unsupported file format"
            Case BASSError.BASS_ERROR_SPEAKER
                BassErrorString = "Unavailable speaker"
            Case BASSError.BASS_ERROR_VERSION
                BassErrorString = "Invalid BASS version (used by add-ons)"
            Case BASSError.BASS_ERROR_CODEC
                BassErrorString = "Codec Is Not available/supported"
            Case BASSError.BASS_ERROR_ENDED
                BassErrorString = "The channel/file has ended"
            Case BASSError.BASS_ERROR_BUSY
                BassErrorString = "The device Is busy (eg. In 'exclusive' use by another process)"
            Case BASSError.BASS_ERROR_WMA_LICENSE
                BassErrorString = "BassWma: the File Is protected"
            Case BASSError.BASS_ERROR_WMA_WM9
                BassErrorString = "BassWma: WM9 Is required"
            Case BASSError.BASS_ERROR_WMA_DENIED
                BassErrorString = "BassWma: access denied(user / pass Is invalid)"
            Case BASSError.BASS_ERROR_WMA_CODEC
                BassErrorString = "BassWma: no appropriate codec Is installed"
            Case BASSError.BASS_ERROR_WMA_INDIVIDUAL
                BassErrorString = "BassWma: individualization Is needed"
            Case BASSError.BASS_ERROR_ACM_CANCEL
                BassErrorString = "BassEnc: ACM codec selection cancelled"
            Case BASSError.BASS_ERROR_CAST_DENIED
                BassErrorString = "BassEnc: Access denied(invalid password)"
            Case BASSError.BASS_ERROR_VST_NOCHANS
                BassErrorString = "BassVst: the given effect has no inputs And Is probably a VST instrument And no effect"
            Case BASSError.BASS_ERROR_VST_NOOUTPUTS
                BassErrorString = "BassVst: the given effect has no outputs"
            Case BASSError.BASS_ERROR_VST_NORTPROC
                BassErrorString = "BassVst: the given effect does Not support realtime processing"
            Case BASSError.BASS_ERROR_WASAPI
                BassErrorString = "BASSWASAPI: no WASAPI available"
            Case BASSError.BASS_ERROR_MP4_NOSTREAM
                BassErrorString = "BASS_AAC: non-streamable due to MP4 atom order ('mdat' before 'moov')"
            ' Any value without its own Case, such as BASS_ERROR_UNKNOWN, gets this generic text
            ' rather than an exception.
            Case Else
                BassErrorString = "Some other mystery Error"
        End Select
    End Function
    ''' <summary>
    ''' Replaces each '#', '&amp;', '{', '}' and '\' with a dot and leaves other characters as they
    ''' are, so 'USB\VID&amp;1' becomes 'USB.VID.1'.
    ''' </summary>
    Function SanitizeDeviceId(DeviceId As String) As String
        ' Nothing gives an empty string rather than an exception.
        If DeviceId Is Nothing Then Return ""
        Return DeviceId.Replace("#", ".").Replace("&", ".").Replace("{", ".").Replace("}", ".").Replace("\", ".")
    End Function
End Module
