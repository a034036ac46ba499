' Records a playing BASS stream to disk in one of two ways: a BASS encoder add-on attached to the
' channel writes the file itself, or, in raw mode, the caller pushes byte blocks through WriteData
' into a FileStream. Start checks the handle, replaces the caller's stream type with the detected
' codec when it can, picks an extension and a unique time-stamped name, opens the sink, and can
' then start a CUE sheet that AddTrack appends titles to. Stop and Dispose release everything
' through CleanUp, and Split is Stop followed by Start. One lock guards the recording state shared
' by Start, Stop, WriteData, Flush and Dispose.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ManagedBass
Imports ManagedBass.Enc

Public Class ClsStreamRecorder
    Implements IDisposable

    ''' <summary>
    ''' Declared WithEvents so CueSheet_CueError receives the sheet's error reports.
    ''' </summary>
    Private WithEvents CueSheet As New ClsCueSheet
    ''' <summary>
    ''' Guards _Recording, EncoderHandle, RawFile and RawBuffer; the CurrentFile, BytesWritten and
    ''' Elapsed getters read without taking it.
    ''' </summary>
    Private ReadOnly Locker As New Object()

    ''' <summary>
    ''' Zero means no encoder is running; it becomes non-zero only in encoder mode.
    ''' </summary>
    Private EncoderHandle As Integer = 0
    Private RawFile As IO.FileStream = Nothing
    ''' <summary>
    ''' Reused managed copy buffer that grows to the largest block seen and never shrinks.
    ''' </summary>
    Private RawBuffer() As Byte

    Private _CurrentFile As String = ""
    Private _BytesWritten As Long = 0
    Private _StartedUTC As DateTime
    Private _Recording As Boolean = False

    Public Event RecordingStarted(ByVal FilePath As String)
    Public Event RecordingStopped(ByVal FilePath As String, ByVal Bytes As Long)
    Public Event RecordError(ByVal Message As String, ByVal Ex As Exception)

    Public Enum RecordMode
        Encoder
        Raw
    End Enum

    Public ReadOnly Property IsRecording As Boolean
        Get
            SyncLock Locker
                Return _Recording
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property CurrentFile As String
        Get
            Return _CurrentFile
        End Get
    End Property

    Public ReadOnly Property BytesWritten As Long
        Get
            Return _BytesWritten
        End Get
    End Property

    Public ReadOnly Property Elapsed As TimeSpan
        Get
            If Not _Recording Then Return TimeSpan.Zero
            Return DateTime.UtcNow.Subtract(_StartedUTC)
        End Get
    End Property

    Public ReadOnly Property HasCueSheet As Boolean
        Get
            Return CueSheet.CueStarted
        End Get
    End Property

    ''' <summary>
    ''' Read only inside Start, so changing it during a recording affects only the next file.
    ''' </summary>
    Public Property Mode As RecordMode = RecordMode.Encoder

    Public Function Start(ByVal StreamHandle As Integer,
                          ByVal StreamType As StationStreamType,
                          ByVal StationName As String,
                          ByVal RecordDir As String,
                          Optional ByVal WriteCueSheet As Boolean = False,
                          Optional ByVal Bitrate As Integer = 0) As Boolean
        SyncLock Locker
            ' A second Start while recording is a successful no-op and opens no second file.
            If _Recording Then Return True

            If StreamHandle = 0 Then
                Fail("Nothing is playing", Nothing)
                Return False
            End If

            ' The channel's real codec wins; the caller's type is kept only when detection falls
            ' back to playlist, e.g. a station set to mp3 whose channel reports AAC is recorded as
            ' aac.
            Dim DetectedStreamType As StationStreamType = DetectStreamType(StreamHandle)
            If DetectedStreamType <> StationStreamType.playlist Then
                StreamType = DetectedStreamType
            End If

            If StreamType = StationStreamType.playlist Then
                Fail("This stream type is set as a playlist, please change it to get recorded", Nothing)
                Return False
            End If

            If String.IsNullOrWhiteSpace(RecordDir) OrElse Not IO.Directory.Exists(RecordDir) Then
                Fail("The record folder does not exist", Nothing)
                Return False
            End If

            Dim Extension As String = ExtensionFor(StreamType)
            If Extension.Length = 0 Then
                Fail("This stream type is not supported for recording, yet." & Environment.NewLine & "Supported stream types are OGG/AAC/MP3/OPUS/FLAC.", Nothing)
                Return False
            End If

            Dim Path As String = BuildFileName(RecordDir, StationName, Extension)

            ' An exception while opening the sink is reported and partial handles are released, so
            ' IsRecording stays False.
            Try
                If Mode = RecordMode.Raw Then
                    If Not StartRaw(Path) Then Return False
                Else
                    If Not StartEncoder(StreamHandle, StreamType, Path, Bitrate) Then Return False
                End If
            Catch Ex As Exception
                Fail("Start recording failed", Ex)
                CleanUp()
                Return False
            End Try

            ' State is set only after the sink opened, so every failure path above leaves the
            ' recorder idle.
            _CurrentFile = Path
            _BytesWritten = 0
            _StartedUTC = DateTime.UtcNow
            _Recording = True

            ' A CUE sheet that fails to start is only logged; the audio recording carries on
            ' without it.
            If WriteCueSheet Then
                CueSheet.FullFileName = Path
                If Not CueSheet.CueStart("", StationName) Then
                    Logging.WriteLine("ClsStreamRecorder: could not start the CUE-sheet")
                End If
            End If

            ' Raised while the lock is still held; SyncLock is re-entrant, so a handler on this
            ' thread may read IsRecording.
            RaiseEvent RecordingStarted(Path)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' File and byte count are captured under the lock, and the event is raised only after it is
    ''' released.
    ''' </summary>
    Public Sub [Stop]()
        Dim StoppedFile As String
        Dim StoppedBytes As Long
        SyncLock Locker
            If Not _Recording Then Return
            StoppedFile = _CurrentFile
            StoppedBytes = _BytesWritten
            CleanUp()
        End SyncLock
        RaiseEvent RecordingStopped(StoppedFile, StoppedBytes)
    End Sub

    ''' <summary>
    ''' The new file gets a fresh timestamp; a split within the same second gets a " (1)" suffix
    ''' from BuildFileName.
    ''' </summary>
    Public Function Split(ByVal StreamHandle As Integer,
                          ByVal StreamType As StationStreamType,
                          ByVal StationName As String,
                          ByVal RecordDir As String,
                          Optional ByVal WriteCueSheet As Boolean = False,
                          Optional ByVal Bitrate As Integer = 0) As Boolean
        [Stop]()
        Return Start(StreamHandle, StreamType, StationName, RecordDir, WriteCueSheet, Bitrate)
    End Function

    Private Function StartEncoder(ByVal StreamHandle As Integer,
                                  ByVal StreamType As StationStreamType,
                                  ByVal Path As String,
                                  ByVal Bitrate As Integer) As Boolean
        ' AutoFree lets BASS free the encoder together with the channel it is attached to.
        Dim Flags As EncodeFlags = EncodeFlags.AutoFree
        Select Case StreamType
            Case StationStreamType.ogg
                EncoderHandle = BassEnc_Ogg.Start(StreamHandle, Nothing, Flags, Path)
            Case StationStreamType.flac
                EncoderHandle = BassEnc_Flac.Start(StreamHandle, Nothing, Flags, Path)
            Case StationStreamType.opus
                EncoderHandle = BassEnc_Opus.Start(StreamHandle, Nothing, Flags, Path)
            Case StationStreamType.mp3, StationStreamType.aac
                ' MP3 and AAC streams both go through the MP3 encoder; Bitrate 192 gives the
                ' option "-b 192", while 0 or less passes Nothing and keeps the encoder defaults.
                Dim StartCmd As String = If(Bitrate > 0, "-b " & Bitrate, Nothing)
                EncoderHandle = BassEnc_Mp3.Start(StreamHandle, StartCmd, Flags, Path)
            Case Else
                Return False
        End Select
        If EncoderHandle = 0 Then
            Fail("Could not start the encoder: " & modBass.BassErrorString(Bass.LastError), Nothing)
            Return False
        End If
        Return True
    End Function

    Private Function StartRaw(ByVal Path As String) As Boolean
        ' Create truncates any existing file; FileShare.Read lets other programs read the file
        ' while it grows, with a 64 KB write buffer.
        RawFile = New IO.FileStream(Path, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read, 65536)
        Return True
    End Function

    ''' <summary>
    ''' Called with Locker held. Each resource has its own Try, so a failure closing one still lets
    ''' the rest be released and reset.
    ''' </summary>
    Private Sub CleanUp()
        Try
            If EncoderHandle <> 0 Then
                BassEnc.EncodeStop(EncoderHandle)
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "ClsStreamRecorder::Encode_Stop", "")
        Finally
            EncoderHandle = 0
        End Try

        Try
            If RawFile IsNot Nothing Then
                RawFile.Flush()
                RawFile.Dispose()
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "ClsStreamRecorder::RawFile close", "")
        Finally
            RawFile = Nothing
        End Try

        Try
            ' Called whether or not a sheet was started.
            CueSheet.StopCUE(True)
        Catch ex As Exception
            Logging.WriteLine("ClsStreamRecorder::StopCUE: " & ex.Message)
        End Try

        _Recording = False
        _CurrentFile = ""
    End Sub

    ''' <summary>
    ''' Only raw mode has a RawFile, so in encoder mode every block is dropped here. Blocks of 4096
    ''' then 2048 bytes leave RawBuffer at 4096 with only the first 2048 written; the count grows
    ''' only after a successful write, and errors are logged, not raised.
    ''' </summary>
    Public Sub WriteData(ByVal Buffer As IntPtr, ByVal Length As Integer)
        If Length <= 0 OrElse Buffer = IntPtr.Zero Then Return
        SyncLock Locker
            If Not _Recording OrElse RawFile Is Nothing Then Return
            Try
                If RawBuffer Is Nothing OrElse RawBuffer.Length < Length Then ReDim RawBuffer(Length - 1)
                Marshal.Copy(Buffer, RawBuffer, 0, Length)
                RawFile.Write(RawBuffer, 0, Length)
                _BytesWritten += Length
            Catch ex As Exception
                Logging.WriteLine("ClsStreamRecorder::WriteData: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pushes the FileStream's 64 KB buffer to disk; does nothing in encoder mode.
    ''' </summary>
    Public Sub Flush()
        SyncLock Locker
            If RawFile Is Nothing Then Return
            Try
                RawFile.Flush()
            Catch ex As Exception
                Logging.WriteLine("ClsStreamRecorder::Flush: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes no lock and does nothing unless a CUE sheet is running.
    ''' </summary>
    Public Sub AddTrack(ByVal FullTitle As String)
        If Not CueSheet.CueStarted Then Return
        Try
            CueSheet.CueNewLine(StripStationPrefix(FullTitle))
        Catch ex As Exception
            Logging.WriteLine("ClsStreamRecorder::AddTrack: " & ex.Message)
        End Try
    End Sub

    Private Sub CueSheet_CueError(Message As String, Ex As Exception) Handles CueSheet.CueError
        Logging.WriteLine("ClsStreamRecorder::CueSheet: " & Message & If(Ex Is Nothing, "", ": " & Ex.Message))
    End Sub

    ''' <summary>
    ''' Drops everything up to and including the first colon, so "Station: Artist - Title" becomes
    ''' "Artist - Title"; a title without a colon is only trimmed.
    ''' </summary>
    Private Shared Function StripStationPrefix(ByVal Title As String) As String
        If String.IsNullOrEmpty(Title) Then Return ""
        Dim ColonPos As Integer = Title.IndexOf(":"c)
        If ColonPos < 0 Then Return Title.Trim()
        Return Title.Substring(ColonPos + 1).Trim()
    End Function


    ''' <summary>
    ''' An empty result marks the type as unsupported; AAC is written with the .mp3 extension
    ''' because it goes through the MP3 encoder.
    ''' </summary>
    Private Shared Function ExtensionFor(ByVal StreamType As StationStreamType) As String
        Select Case StreamType
            Case StationStreamType.ogg : Return ".ogg"
            Case StationStreamType.flac : Return ".flac"
            Case StationStreamType.opus : Return ".opus"
            Case StationStreamType.mp3, StationStreamType.aac : Return ".mp3"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Playlist serves as the "unknown" result when info cannot be read, the type is unmapped, or
    ''' an exception occurs; MP1 and MP2 count as mp3.
    ''' </summary>
    Private Shared Function DetectStreamType(ByVal StreamHandle As Integer) As StationStreamType
        Try
            Dim Info As ChannelInfo = Nothing
            If Not Bass.ChannelGetInfo(StreamHandle, Info) Then Return StationStreamType.playlist
            Select Case Info.ChannelType
                Case ChannelType.MP1, ChannelType.MP2, ChannelType.MP3 : Return StationStreamType.mp3
                Case ChannelType.AAC : Return StationStreamType.aac
                Case ChannelType.OGG : Return StationStreamType.ogg
                Case ChannelType.FLAC : Return StationStreamType.flac
                Case ChannelType.Opus : Return StationStreamType.opus
                Case Else : Return StationStreamType.playlist
            End Select
        Catch ex As Exception
            Return StationStreamType.playlist
        End Try
    End Function

    ''' <summary>
    ''' Builds "Name - yyyy-MM-dd HH.mm.ss.ext" with invariant formatting, then tries suffixes (1)
    ''' to (99) while the name exists; after the 99th the last candidate is returned as it stands.
    ''' </summary>
    Private Shared Function BuildFileName(ByVal Folder As String, ByVal StationName As String, ByVal Extension As String) As String
        Dim Safe As String = SanitizePart(StationName)
        ' An empty sanitized name becomes "recording", and longer names are cut to 80 characters.
        If Safe.Length = 0 Then Safe = "recording"
        If Safe.Length > 80 Then Safe = Safe.Substring(0, 80).TrimEnd()
        Dim Stamp As String = DateTime.Now.ToString("yyyy-MM-dd HH.mm.ss", CultureInfo.InvariantCulture)
        Dim Result As String = IO.Path.Combine(Folder, Safe & " - " & Stamp & Extension)
        Dim Counter As Integer = 1
        While IO.File.Exists(Result)
            Result = IO.Path.Combine(Folder, Safe & " - " & Stamp & " (" & Counter & ")" & Extension)
            Counter += 1
            If Counter > 99 Then Exit While
        End While
        Return Result
    End Function

    ''' <summary>
    ''' Each invalid file-name character becomes an underscore and trailing dots and spaces are
    ''' trimmed, so " AC/DC Radio. " becomes "AC_DC Radio".
    ''' </summary>
    Private Shared Function SanitizePart(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Dim Result As String = Value.Trim()
        For Each C As Char In IO.Path.GetInvalidFileNameChars()
            Result = Result.Replace(C, "_"c)
        Next
        Return Result.TrimEnd("."c, " "c)
    End Function

    ''' <summary>
    ''' Logs the message, dumps the exception when there is one, then raises RecordError; Start
    ''' calls it with Locker held.
    ''' </summary>
    Private Sub Fail(ByVal Message As String, ByVal Ex As Exception)
        Logging.WriteLine("ClsStreamRecorder: " & Message & If(Ex Is Nothing, "", " - " & Ex.Message))
        If Ex IsNot Nothing Then
            Logging.DumpStringTofile(Ex, "ClsStreamRecorder", "")
        End If
        RaiseEvent RecordError(Message, Ex)
    End Sub

    ''' <summary>
    ''' Ends an active recording without raising RecordingStopped and disposes the cue sheet;
    ''' DisposedValue turns later calls into no-ops.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me.DisposedValue Then Return
        If disposing Then
            SyncLock Locker
                If _Recording Then CleanUp()
            End SyncLock
            CueSheet.Dispose()
        End If
        DisposedValue = True
    End Sub

    Private DisposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
