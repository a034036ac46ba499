Imports System.Text

Public Class FrmStreamInfo

    Private DefaultWidth As Integer
    ''' <summary>
    ''' Read once when the form is built, so the dark-mode message hook and the colours applied in
    ''' Load both use the same theme for the life of the window.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()
    Private LastRawText As String = Nothing

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The dark-mode handler sees each message before the base window processing does.
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmStreamInfo_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' This flag stays True while the window is open and is reset in FormClosing.
        FrmMain.bShowinfo = True
        Width = 350
        ' Stores the 350-pixel base width that the raw-info checkbox toggles against, so checking
        ' it gives 700 and unchecking returns to 350.
        DefaultWidth = Width
        Icon = FrmMain.Icon
        txtUrl.Text = Streaminfo.StreamUrl
        gbInfo.Text = (ModLanguage.T("Station: ") & Shorten(Streaminfo.Station, 35))
        lblStreamInfo.Text = ModLanguage.T("Waiting for refresh")
        ' The website button starts enabled only when the station's stored website passes
        ' IsRealUrl, and the report button only for a positive station id.
        BtnWebsite.Enabled = IsRealUrl(GetStationData(Station.StationId, StationDataWhat.Website))
        btnRapport.Enabled = Station.StationId > 0

        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
    End Sub

    Private Sub FrmStreamInfo_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        FrmMain.bShowinfo = False
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub CbRawInfo_CheckedChanged(sender As Object, e As EventArgs) Handles cbRawInfo.CheckedChanged
        Width = If(cbRawInfo.Checked, DefaultWidth * 2, DefaultWidth)
    End Sub

    ''' <summary>
    ''' Rebuilds the summary text on every call, but touches the raw-tag list only when RawTags is
    ''' supplied; without it the list keeps its previous contents.
    ''' </summary>
    Public Sub Refresh_Info(Optional RawTags As String() = Nothing)
        Try
            txtUrl.Text = Streaminfo.StreamUrl
            gbInfo.Text = (ModLanguage.T("Station: ") & Shorten(Streaminfo.Station, 35))

            Dim sb As New StringBuilder()

            ' Each line is added only when its value is present, for example a bitrate of 128
            ' gives "Bitrate: 128 kbps", while zero or empty values are left out.
            If Streaminfo.BitRate > 0 Then sb.AppendLine(ModLanguage.T("Bitrate: ") & Streaminfo.BitRate & " kbps")
            If Streaminfo.ICY_ContentType.Length > 0 Then sb.AppendLine(ModLanguage.T("Type: ") & Streaminfo.ICY_ContentType)
            If Streaminfo.ICY_Genre.Length > 0 Then sb.AppendLine(ModLanguage.T("Genre: ") & Streaminfo.ICY_Genre)
            If Streaminfo.ICY_Server.Length > 0 Then sb.AppendLine(ModLanguage.T("Server: ") & Streaminfo.ICY_Server)
            If Streaminfo.ICY_Description.Length > 0 Then sb.AppendLine(ModLanguage.T("About: ") & Streaminfo.ICY_Description)
            If Streaminfo.ICY_Metaint > 0 Then sb.AppendLine(ModLanguage.TF("Meta every: {0} bytes", Streaminfo.ICY_Metaint))
            If Streaminfo.ReceivedBytes > 0 Then sb.AppendLine(ModLanguage.T("Received: ") & FormatBytes(Streaminfo.ReceivedBytes))
            If FrmMain.Player.IsPlaying Then sb.AppendLine(ModLanguage.T("This session: ") & Clock(FrmMain.Player.PlayedSeconds, True, False, False, False))
            If Station.PlayTime > 0 Then sb.AppendLine(ModLanguage.T("Lifetime: ") & Clock(CLng(Station.PlayTime), True, True, False, False))

            ' TrimEnd drops the newline left by the last AppendLine; if no line was added, a
            ' placeholder message is shown instead.
            lblStreamInfo.Text = If(sb.Length > 0, sb.ToString().TrimEnd(), ModLanguage.T("No stream information available"))

            If RawTags Is Nothing Then Return
            Dim RawText As String = String.Join(vbLf, RawTags)
            ' An unchanged tag set skips repopulating the list. VB string equality treats Nothing
            ' as empty, so an empty tag array on the first call is also skipped.
            If RawText = LastRawText Then Return
            LastRawText = RawText

            ' EndUpdate sits in Finally so the list always resumes drawing, even if an Add throws.
            lbRawInfo.BeginUpdate()
            Try
                lbRawInfo.Items.Clear()
                For Each Tag As String In RawTags
                    ' Blank tags are dropped and the rest are stored trimmed.
                    If Not String.IsNullOrWhiteSpace(Tag) Then
                        lbRawInfo.Items.Add(Tag.Trim())
                    End If
                Next
            Finally
                lbRawInfo.EndUpdate()
            End Try
        Catch ex As Exception
            ' Errors are logged with the full exception text and are not rethrown.
            Logging.WriteLine("FrmStreamInfo::Refresh_Info: " & ex.ToString())
        End Try
    End Sub

    Private Sub BtnRapport_Click(sender As Object, e As EventArgs) Handles btnRapport.Click
        RapportStation(Station.StationId)
    End Sub

    Private Sub BtnWebsite_Click(sender As Object, e As EventArgs) Handles BtnWebsite.Click
        Dim Website As String = GetStationData(Station.StationId, StationDataWhat.Website)
        ' The website is checked again at click time, and the button is disabled when it no longer
        ' qualifies or when opening it fails.
        If Not IsRealUrl(Website) Then
            BtnWebsite.Enabled = False
            Return
        End If
        Try
            ShellOpen(Website)
        Catch ex As Exception
            Logging.WriteLine("FrmStreamInfo::BtnWebsite: " & ex.Message)
            BtnWebsite.Enabled = False
        End Try
    End Sub

    Private Sub LbRawInfo_DoubleClick(sender As Object, e As EventArgs) Handles lbRawInfo.DoubleClick
        If lbRawInfo.SelectedItem IsNot Nothing Then
            Try
                ' Double-clicking copies the selected tag to the clipboard; a clipboard failure is
                ' only logged.
                My.Computer.Clipboard.SetText(lbRawInfo.SelectedItem.ToString())
            Catch ex As Exception
                Logging.WriteLine("FrmStreamInfo::Clipboard: " & ex.Message)
            End Try
        End If
    End Sub

    Private Shared Function Shorten(Value As String, MaxLength As Integer) As String
        ' Null or empty gives "n/a". A 40-character name with MaxLength 35 keeps 35 characters,
        ' trims trailing spaces and appends "...".
        If String.IsNullOrEmpty(Value) Then Return "n/a"
        Return If(Value.Length <= MaxLength, Value, Value.Substring(0, MaxLength).TrimEnd() & "...")
    End Function

    Private Shared Function FormatBytes(Bytes As Long) As String
        ' The thresholds are binary multiples, so 1536 bytes gives 1.5 KB, while gigabytes are
        ' rounded to two decimals.
        If Bytes < 1024 Then Return Bytes & " B"
        If Bytes < 1024 * 1024 Then Return Math.Round(Bytes / 1024.0, 1) & " KB"
        If Bytes < 1024 * 1024 * 1024 Then Return Math.Round(Bytes / (1024.0 * 1024.0), 1) & " MB"
        Return Math.Round(Bytes / (1024.0 * 1024.0 * 1024.0), 2) & " GB"
    End Function

End Class
