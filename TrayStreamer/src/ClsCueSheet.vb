' Writes a CUE sheet alongside an audio recording and adds one track entry each time a new title
' is reported. CueStart opens a sheet named after FullFileName with a .cue extension, writes the
' header and records the UTC start time. CueNewLine then appends a track whose INDEX is the time
' elapsed since that start, and StopCUE or Dispose closes the writer. One lock guards the writer,
' the last title and the track counter, so titles can arrive on a different thread from the one
' that starts or stops the sheet. Errors while starting or writing are raised through CueError and
' are not thrown.
Imports System.Text

''' <summary>
''' Writes a CUE sheet next to the recording, with one track/index per
''' new title.
''' </summary>
Public Class ClsCueSheet
    Implements IDisposable

    ''' <summary>
    ''' Raised while the lock is held, so a handler running on another thread that calls into this
    ''' instance waits until the current call finishes.
    ''' </summary>
    Public Event CueError(Message As String, Ex As Exception)

    Private Const MaxTracks As Integer = 99
    Private Const FramesPerSecond As Integer = 75

    Private _fullfilename As String = ""
    Private _Timestart As DateTime
    Private FileWriter As IO.StreamWriter
    Private LastTitle As String = ""
    ''' <summary>
    ''' Holds the number the next track will get, not the number already written, which is why
    ''' TrackCount subtracts one.
    ''' </summary>
    Private TrackCounter As Integer = 1
    Private ReadOnly Locker As New Object()

    Public Property FullFileName As String
        Get
            Return _fullfilename
        End Get
        Set(value As String)
            ' A null value becomes an empty path, and a relative path is resolved against the
            ' application's startup folder, so "rec.mp3" ends up inside that folder.
            Dim path As String = If(value, "").Trim()

            If path.Length > 0 AndAlso Not IO.Path.IsPathRooted(path) Then
                path = IO.Path.Combine(Application.StartupPath, path)
            End If

            _fullfilename = path
        End Set
    End Property

    Public Property SetPathFile As String
        Get
            Return FullFileName
        End Get
        Set(value As String)
            FullFileName = value
        End Set
    End Property

    Public ReadOnly Property CueFileName As String
        Get
            If _fullfilename.Length = 0 Then
                Return ""
            Else
                ' Only the extension is swapped, so "C:\Rec\show.mp3" gives "C:\Rec\show.cue" in
                ' the same folder.
                Return IO.Path.ChangeExtension(_fullfilename, ".cue")
            End If
        End Get
    End Property

    Public ReadOnly Property CueStarted As Boolean
        Get
            SyncLock Locker
                Return FileWriter IsNot Nothing
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property TrackCount As Integer
        Get
            SyncLock Locker
                Return TrackCounter - 1
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property StartedUTC As DateTime
        Get
            Return _Timestart
        End Get
    End Property

    Public Function CueStart(Performer As String, Title As String) As Boolean
        SyncLock Locker
            ' A second call while a sheet is open leaves it unchanged and does not rewrite the
            ' header, so it counts as success.
            If FileWriter IsNot Nothing Then Return True

            If _fullfilename.Length = 0 Then
                RaiseEvent CueError("No filename set, use FullFileName before CueStart", Nothing)
                Return False
            End If

            Try
                Dim directory As String = IO.Path.GetDirectoryName(CueFileName)

                If directory.Length > 0 AndAlso Not IO.Directory.Exists(directory) Then
                    IO.Directory.CreateDirectory(directory)
                End If

                ' False overwrites any earlier sheet of the same name, and UTF8Encoding(True)
                ' writes a byte-order mark. AutoFlush puts each line on disk as soon as it is
                ' written.
                FileWriter = New IO.StreamWriter(CueFileName, False, New UTF8Encoding(True))
                FileWriter.AutoFlush = True

                FileWriter.WriteLine("REM DATE " & DateTime.Now.Year)
                FileWriter.WriteLine("REM RECORDED " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                FileWriter.WriteLine("PERFORMER " & Quoted(If(SafeText(Performer).Length > 0, Performer, "VA")))
                FileWriter.WriteLine("TITLE " & Quoted(If(SafeText(Title).Length > 0, Title, IO.Path.GetFileNameWithoutExtension(_fullfilename))))
                FileWriter.WriteLine("FILE " & Quoted(IO.Path.GetFileName(_fullfilename)) & " " & CueFileType(_fullfilename))

                ' Resetting here makes a restarted sheet begin again at TRACK 01 and accept the
                ' same title as the last one written.
                LastTitle = ""
                TrackCounter = 1
                ' Every INDEX offset is measured from this moment, so a MomentUTC passed to
                ' CueNewLine must also be in UTC.
                _Timestart = DateTime.UtcNow

                Return True

            Catch ex As Exception
                CloseWriter()
                RaiseEvent CueError("Error when starting the CUE-sheet", ex)
                Return False
            End Try
        End SyncLock
    End Function

    Public Sub CueNewLine(FullTitle As String)
        CueNewLine(FullTitle, DateTime.UtcNow)
    End Sub

    Public Sub CueNewLine(FullTitle As String, MomentUTC As DateTime)
        SyncLock Locker
            If FileWriter Is Nothing Then Exit Sub

            Dim title As String = SafeText(FullTitle)
            If title.Length = 0 Then Exit Sub

            ' The check runs on the cleaned title and ignores case, so "Artist - Song" followed by
            ' "ARTIST - SONG" adds no track.
            If String.Equals(LastTitle, title, StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If

            ' Track numbers run from 01 to 99, and after that new titles are dropped.
            If TrackCounter > MaxTracks Then
                Exit Sub
            End If

            ' This is set before the write, so a title whose write fails still counts as seen and
            ' is not tried again.
            LastTitle = title

            Try
                Dim performer As String = ""
                Dim songtitle As String = ""

                SplitTitle(title, performer, songtitle)

                Dim offset = 0.0
                ' The first track is always placed at 00:00:00 whatever the moment. A moment
                ' earlier than the start is clamped to zero.
                If TrackCounter > 1 Then
                    offset = MomentUTC.Subtract(_Timestart).TotalSeconds
                End If
                If offset < 0 Then offset = 0
                FileWriter.WriteLine("  TRACK " & TrackCounter.ToString("00") & " AUDIO")
                FileWriter.WriteLine("    TITLE " & Quoted(songtitle))
                FileWriter.WriteLine("    PERFORMER " & Quoted(performer))
                FileWriter.WriteLine("    INDEX 01 " & FormatCueTime(offset))

                TrackCounter += 1

            Catch ex As Exception
                RaiseEvent CueError("Error while writing a CUE-index", ex)
            End Try
        End SyncLock
    End Sub

    Public Sub StopCUE(Optional DeleteWhenEmpty As Boolean = True)
        SyncLock Locker
            ' These are captured before the reset below sets TrackCounter back to 1. With no sheet
            ' open there is none of this recording to delete; CueFileName may name an earlier one.
            Dim cueHasTracks As Boolean = TrackCounter > 1
            ' An empty value means the delete step below is skipped.
            Dim cueFile As String = If(FileWriter Is Nothing, "", CueFileName)

            CloseWriter()

            LastTitle = ""
            TrackCounter = 1

            ' An unused sheet is removed only when no track was written. A failed delete is
            ' ignored and leaves the file in place.
            If DeleteWhenEmpty AndAlso Not cueHasTracks AndAlso cueFile.Length > 0 Then
                Try
                    If IO.File.Exists(cueFile) Then
                        IO.File.Delete(cueFile)
                    End If
                Catch ex As Exception

                End Try
            End If
        End SyncLock
    End Sub

    Private Sub CloseWriter()
        Try
            If FileWriter Is Nothing Then Exit Sub

            FileWriter.Flush()
            FileWriter.Dispose()

        Catch ex As Exception

        Finally
            ' Running in Finally clears the field even when Flush or Dispose throws, so CueStarted
            ' reports False afterwards.
            FileWriter = Nothing
        End Try
    End Sub

    Private Shared Sub SplitTitle(FullTitle As String,
                                  ByRef Performer As String,
                                  ByRef Title As String)

        Performer = ""
        Title = ""

        Dim position As Integer = FullTitle.IndexOf(" - ", StringComparison.Ordinal)

        If position < 0 Then
            ' This is the same separator with an en dash. It is also three characters long, so the
            ' +3 below works for both forms.
            position = FullTitle.IndexOf(" – ", StringComparison.Ordinal)
        End If

        If position >= 0 Then
            Performer = FullTitle.Substring(0, position).Trim()
            Title = FullTitle.Substring(position + 3).Trim()
        Else
            ' With no spaced separator, the first bare hyphen splits the text, so "Band-Tune"
            ' gives performer "Band" and title "Tune".
            position = FullTitle.IndexOf("-"c)

            If position >= 0 Then
                Performer = FullTitle.Substring(0, position).Trim()
                Title = FullTitle.Substring(position + 1).Trim()
            Else
                Title = FullTitle.Trim()
            End If
        End If

        If Performer.Length = 0 Then Performer = "[No Data]"
        If Title.Length = 0 Then Title = "[No Data]"
    End Sub

    Private Shared Function FormatCueTime(TotalSeconds As Double) As String
        If TotalSeconds < 0 Then TotalSeconds = 0

        ' 65.5 seconds gives Floor(4912.5) = 4912 frames, then 37 frames, 65 seconds, 1 minute and
        ' 5 seconds, which is "01:05:37". Minutes are not capped at two digits.
        Dim totalFrames As Long = CLng(Math.Floor(TotalSeconds * FramesPerSecond))

        Dim frames As Integer = CInt(totalFrames Mod FramesPerSecond)
        Dim seconds As Long = totalFrames \ FramesPerSecond
        Dim minutes As Long = seconds \ 60
        Dim remainingSeconds As Integer = CInt(seconds Mod 60)

        Return minutes.ToString("00") & ":" &
               remainingSeconds.ToString("00") & ":" &
               frames.ToString("00")
    End Function

    Private Shared Function CueFileType(FileName As String) As String
        ' Any extension not listed here, including none, is labelled MP3.
        Select Case IO.Path.GetExtension(FileName).ToLowerInvariant()
            Case ".wav", ".wave" : Return "WAVE"
            Case ".aif", ".aiff" : Return "AIFF"
            Case ".bin", ".raw" : Return "BINARY"
            Case Else : Return "MP3"
        End Select
    End Function

    Private Shared Function Quoted(Value As String) As String
        ' Double quotes become single quotes so the value cannot close the CUE field early. The
        ' result is then cut to 80 characters.
        Dim result As String = SafeText(Value).Replace(""""c, "'"c)

        If result.Length > 80 Then
            result = result.Substring(0, 80).TrimEnd()
        End If

        Return """" & result & """"
    End Function

    Private Shared Function SafeText(Value As String) As String
        If Value Is Nothing Then Return ""
        ' Carriage returns, line feeds and tabs become spaces so one value can never span or break
        ' a line in the sheet.
        Return Value.Replace(Chr(13), " ").Replace(Chr(10), " ").Replace(Chr(9), " ").Trim()
    End Function

    Private DisposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not DisposedValue Then
            If disposing Then
                SyncLock Locker
                    ' Dispose only closes the writer. Unlike StopCUE, it never deletes a sheet
                    ' that has no tracks.
                    CloseWriter()
                End SyncLock
            End If

            DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
