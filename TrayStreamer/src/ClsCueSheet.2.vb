''' <summary>
''' Writes a CUE sheet next to a recording file. The calls go in this order: set the recording path
''' through SetPathFile, call CueStart to open a file of the same name with a .CUE extension and
''' write its header, call CueNewLine for each title to add a track, then call StopCUE to close the
''' file. CueNewLine does nothing until CueStart has opened the writer. StopCUE resets the track
''' counter and the last title, so the same instance can start a new sheet.
''' </summary>
Public Class ClsCueSheet
    Private _fullfilename As String
    Private _Timestart As Date
    Private FileWriter As System.IO.StreamWriter

    Public Property SetPathFile() As String
        Get
            Return _fullfilename
        End Get
        Set(ByVal value As String)
            _fullfilename = value
        End Set
    End Property

    Public ReadOnly Property CueStarted As Boolean
        Get
            If FileWriter Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Sub CueStart(Performer As String, Title As String)
        If Not FileWriter Is Nothing Then Exit Sub
        Try
            ' The extension is replaced to give the sheet's path, so "C:\rec\show.mp3" becomes
            ' "C:\rec\show.CUE". AutoFlush puts each line on disk as it is written.
            FileWriter = New System.IO.StreamWriter(_fullfilename.Replace(System.IO.Path.GetExtension(_fullfilename), ".CUE"))
            With FileWriter
                .AutoFlush = True
                .WriteLine("PERFORMER """ & If(Performer.Length > 0, Performer, "VA") & """")
                .WriteLine("TITLE """ & If(Title.Length > 0, Title, System.IO.Path.GetFileName(_fullfilename)) & """")
                ' The file type is the extension in upper case without its dot, so "show.mp3"
                ' gives MP3.
                .WriteLine("FILE """ & System.IO.Path.GetFileName(_fullfilename) & """ " & System.IO.Path.GetExtension(_fullfilename).ToUpper.Replace(".", ""))
            End With
        Catch ex As Exception
            MessageBox.Show("Error when starting the CUE-sheet" & Environment.NewLine & ex.ToString, "CUE-sheet Error: CueInput", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private LastTitle As String
    Private TrackCounter As Int32 = 1
    Sub CueNewLine(FullTitle As String)
        ' The same title twice in a row adds no second track.
        If FileWriter Is Nothing OrElse LastTitle = FullTitle Then Exit Sub
        LastTitle = FullTitle
        Try
            ' The title is split only at the first hyphen. "Artist - Song - Live" gives performer
            ' "Artist" and title "Song - Live". A title with no hyphen writes only a PERFORMER
            ' line.
            Dim TitleParts = FullTitle.Split(New Char() {"-"c}, 2)
            If TitleParts(0).Length = 0 Then TitleParts(0) = "[No Data]"
            FileWriter.WriteLine("  TRACK " & TrackCounter & " AUDIO")
            If TitleParts.Length > 1 Then FileWriter.WriteLine("    TITLE """ & TitleParts(1).Trim & """")
            FileWriter.WriteLine("    PERFORMER """ & TitleParts(0).Trim & """")
            ' The clock starts at track 1, so its INDEX is 0:00. Each later INDEX counts whole
            ' seconds from that moment.
            If TrackCounter = 1 Then _Timestart = System.DateTime.UtcNow
            FileWriter.WriteLine("    INDEX 01 " & Clock(CLng((System.DateTime.UtcNow - _Timestart).TotalSeconds), False, False, False, False))
            TrackCounter += 1
        Catch ex As Exception
            MessageBox.Show("Error when writing the CUE-sheet" & Environment.NewLine & ex.ToString, "CUE-sheet Error: CueNewLine", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Sub StopCUE()
        If Not FileWriter Is Nothing Then
            FileWriter.Flush()
            FileWriter.Close()
            FileWriter = Nothing
        End If
        ' These are cleared so the next sheet starts at track 1 and takes even a title equal to
        ' the previous one.
        LastTitle = ""
        TrackCounter = 1
    End Sub
End Class
