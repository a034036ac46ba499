' Writes UTC-timestamped log lines and exception dumps to a per-day file in a logs folder under
' the startup path, through one TextWriterTraceListener added to Trace.Listeners. ReOpen alone
' creates the FileStream and attaches the listener; the constructor reaches it via NewLogFile,
' which also runs before every write so a new day switches files. A 500 ms timer reopens the file
' whenever the clock minute changes. Both write methods do nothing while Loaded is false.
Imports System.IO

Public Class DebugWriter
    Private ReadOnly LogPath As String = IO.Path.Combine(Application.StartupPath, "logs")
    Private ReadOnly Tracer As New System.Diagnostics.TextWriterTraceListener
    Private Fs As FileStream
    ''' <summary>
    ''' Date part of the current file name as dd.MM.yyyy; empty until the first ReOpen, so the
    ''' constructor's NewLogFile call always opens a file.
    ''' </summary>
    Private LastDateNow As String = ""
    ''' <summary>
    ''' Set only after ReOpen opens a file; Close and a failed ReOpen leave it false.
    ''' </summary>
    Private Loaded As Boolean = False
    Private BasicLogName As String = "Log"
    Private ReadOnly AutoWriteTimer As New Timers.Timer(500)
    Private LastMinute As Integer
    Public Property Logname As String
        Get
            Return BasicLogName
        End Get
        Set(value As String)
            BasicLogName = value
        End Set
    End Property
    Public ReadOnly Property Filename As String
        Get
            Return IO.Path.Combine(LogPath, BasicLogName & "_" & LastDateNow & ".log")
        End Get
    End Property
    Public Sub New(Optional ByVal LogFileName As String = "")
        If LogFileName <> "" Then BasicLogName = LogFileName
        AddHandler AutoWriteTimer.Elapsed, AddressOf TimerElapsed
        ' The timer starts in ReOpen, which NewLogFile runs on this first call.
        NewLogFile()
    End Sub
    Public Sub TimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
        ' A negative difference covers the wrap from minute 59 to 0 (0 - 59 = -59), so the file is
        ' still reopened on the hour.
        Dim TimeChanged As Integer = Date.Now.Minute - LastMinute
        If TimeChanged >= 1 OrElse TimeChanged < 0 Then
            LastMinute = Date.Now.Minute
            ReOpen()
        End If
    End Sub
    Private Sub NewLogFile()
        If Not IO.Directory.Exists(LogPath) Then IO.Directory.CreateDirectory(LogPath)
        If LastDateNow <> Date.Now.ToString("dd.MM.yyyy") Then ReOpen()
    End Sub
    Public Sub ReOpen()
        Close()
        AutoWriteTimer.Start()
        Try
            ' LastDateNow still holds the date of the file being closed here, so an empty file
            ' from the last open is deleted; suffixed names are not checked.
            Dim FileInf As New FileInfo(Path.Combine(LogPath, BasicLogName & "_" & LastDateNow & ".log"))
            If FileInf.Exists AndAlso FileInf.Length = 0 Then FileInf.Delete()
        Catch ex As Exception
        End Try

        LastDateNow = Date.Now.ToString("dd.MM.yyyy")
        Dim Suffix As Integer = 0
        Fs = Nothing
        ' Tries the plain name, then .1 to .9 before .log, e.g. Log_<date>.3.log after three
        ' failed opens; after ten failures it gives up.
        Do
            Try
                Fs = New FileStream(Path.Combine(LogPath, BasicLogName & "_" & LastDateNow & If(Suffix > 0, "." & Suffix, "") & ".log"), FileMode.Append, FileAccess.Write)
            Catch ex As Exception
                Suffix += 1

            End Try
        Loop While Fs Is Nothing AndAlso Suffix < 10
        ' Loaded stays false from Close, so later writes are skipped.
        If Fs Is Nothing Then Exit Sub

        Tracer.Writer = New StreamWriter(Fs)
        Debug.AutoFlush = True
        ' Since the listener is global, any Trace output in the process also lands in this file.
        Trace.Listeners.Add(Tracer)
        Loaded = True
    End Sub
    Public Sub Close()
        AutoWriteTimer.Stop()
        Try
            If Tracer IsNot Nothing Then
                Trace.Listeners.Remove(Tracer)
                Tracer.Dispose()
            End If
            If Fs IsNot Nothing Then
                Fs.Close()
                Fs.Dispose()

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Logging error: Close()")
        End Try
        Loaded = False
    End Sub

    Public Sub DumpStringTofile(ex As Exception, ByVal text As String, Optional ErrPart As String = "")
        If Not Loaded Then Exit Sub
        NewLogFile()
        Try
            With Tracer
                .WriteLine("###############")
                .WriteLine("#BEGIN OF DUMP#")
                .WriteLine("[" & DateTime.UtcNow.ToString() & " UTC] The exception:")
                .WriteLine("----------------------------------------")
                .WriteLine(ex.ToString())
                .WriteLine("")
                .WriteLine("The input:")
                .WriteLine("----------")
                .WriteLine(text)
                ' A one-character ErrPart is treated as absent, like the empty default.
                If ErrPart.Length > 1 Then
                    .WriteLine("")
                    .WriteLine("The Error part:")
                    .WriteLine("----------")
                    .WriteLine(ErrPart)
                End If

                .WriteLine("#END OF DUMP#")
                .WriteLine("#############")
                .WriteLine("")
            End With
        Catch exx As Exception
            MessageBox.Show(exx.Message, "Logging error: DumpStringToFile()")
        End Try
    End Sub

    Public Sub WriteLine(ByVal Message As String)
        If Not Loaded Then Exit Sub
        NewLogFile()
        Try
            ' The timestamp is UTC, while the file name uses the local date.
            Tracer.WriteLine("[" & DateTime.UtcNow.ToString() & " UTC] " & Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Logging error: WriteLine()")
        End Try
    End Sub

End Class
