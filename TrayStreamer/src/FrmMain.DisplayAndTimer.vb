' Keeps the tray player window in step with playback: the station logo layout, the title label and
' its scrolling ticker, the notify icon text, the time label and the window's place beside the
' taskbar. Player events pass each title change to the recorder and then to every display. A
' single update timer drives the fade-out, player polling, the ticker, ten-second maintenance,
' cast polling, five-minute sync polling and hourly update checks. Play time and last-played
' stamps are written to database tables, and a negative station id is resolved through
' tblFavoritesLink. Key presses on the form, the panel and the logo all go to one handler, and the
' image helpers cache themed icons by key.
Option Explicit On
Imports Tray_Streamer.ClsMediaLib
Imports Tray_Streamer.ClsNavigator

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The old image is released first. An empty logo then gives the compact layout. Otherwise the
    ''' form is widened and Panel1 shifted before decoding, so a failed decode only has to undo that
    ''' layout. Example: Panel1 300 wide and logo 64 wide give a form width of 394 and Panel1 at
    ''' x=82.
    ''' </summary>
    Private Sub UpdateStationLogo()
        Try
            ' Release previous image to avoid memory leak; detach from PictureBox first
            Dim oldImage As Image = PbStationLogo.Image
            ' Detaching before Dispose means the PictureBox never holds a disposed image, even for
            ' a moment.
            PbStationLogo.Image = Nothing
            If oldImage IsNot Nothing Then oldImage.Dispose()

            If Station.LogoBase64.Length = 0 Then
                NoStationLogo()
                Exit Sub
            End If

            Width = Panel1.Width + 30 + PbStationLogo.Width
            Panel1.Location = New Point(PbStationLogo.Width + 18, 12)
            PbStationLogo.Visible = True

            ' The window is placed again after the width change so it keeps its margin from the
            ' screen edge, and the corners are rounded again for the new size.
            SetLocation()
            ApplyRoundedCorners()

            Dim decodedImage As Image
            ' Special handling for Base64 logo - if invalid, remove it to prevent repeated errors
            decodedImage = DecodeImageBytes(Convert.FromBase64String(Station.LogoBase64))

            ' DecodeImageBytes returns Nothing for bytes it cannot turn into an image, and this
            ' branch handles that case.
            If decodedImage Is Nothing Then
                Logging.WriteLine("UpdateStationLogo: could not decode logo for station " & Station.StationId)
                ClearBadStationLogoAndReset()
            Else
                ' Assign decoded image
                PbStationLogo.Image = decodedImage
            End If
        Catch ex As Exception
            ' Convert.FromBase64String throws on text that is not valid Base64, and that lands
            ' here too, so both kinds of bad logo end in the same reset.
            Logging.WriteLine("UpdateStationLogo: " & ex.ToString)
            ClearBadStationLogoAndReset()
        End Try
    End Sub

    ''' <summary>
    ''' The in-memory string is blanked before the stored logo is cleared by id and the layout
    ''' shrunk, so later calls take the empty-logo path.
    ''' </summary>
    Private Sub ClearBadStationLogoAndReset()
        Station.LogoBase64 = ""
        ClearBadStationLogo(Station.StationId)
        NoStationLogo()
    End Sub

    ''' <summary>
    ''' The compact layout leaves a 12 px margin on each side of Panel1, for example a panel 300
    ''' wide gives a form width of 324.
    ''' </summary>
    Private Sub NoStationLogo()
        Width = Panel1.Width + 24
        Panel1.Location = New Point(12, 12)
        PbStationLogo.Visible = False
        ApplyRoundedCorners()
        SetLocation()
    End Sub

    ''' <summary>
    ''' The recorder gets the cleaned title before the displays are updated.
    ''' </summary>
    Private Sub Player_TitleChanged(Title As String, RawTitle As String) Handles Pplayer.TitleChanged

        Recorder.AddTrack(Title)

        'main function to display on stream title around here. but only if it is changed...
        ShowNewTitle(Title, RawTitle)

    End Sub

    ''' <summary>
    ''' The label width is read before and after the new text is set. Only a wider label restarts
    ''' the text at the left edge; a narrower one keeps its place until SongTicker next positions
    ''' it.
    ''' </summary>
    Private Sub ShowNewTitle(Title As String, RawTitle As String)

        Dim old_width = lblTitle.Width
        lblTitle.Text = Title

        'reset sonngname label to beginning when Streamname changes
        If old_width < lblTitle.Width Then lblTitle.Left = 0

        ' Repaints the label at once instead of on the next message-loop pass, so the text shows
        ' before the deskband and media control updates below.
        lblTitle.Refresh()

        SetNotifyIconText(NotifyIcon1, My.Application.Info.Title & Environment.NewLine & Title)

        UpdateDeskband()
        If VisualsShown Then FrmVisuals.SetPlayText = Title

        UpdateMediaControl()

        ' When a media control exists it gets the raw title. Without one, a five-second balloon
        ' appears only if the Popup setting is on and the window is hidden.
        If MediaControl IsNot Nothing Then
            MediaControl.UpdateNowPlayingRaw(Streaminfo.Station, RawTitle, "")
        ElseIf UserSettings.GetBoolean("Popup", False) AndAlso Not Visible Then
            NotifyIcon1.ShowBalloonTip(5000, Streaminfo.Station & " song change", RawTitle, ToolTipIcon.Info)
        End If
        ' tmrLastChg keeps the tmrUpdate tick count at which this title arrived.
        tmrLastChg = tmrTick
        VolumeSet = False
    End Sub

    Private Sub Player_PlayerError(Message As String, Ex As Exception) Handles Pplayer.PlayerError
        Logging.WriteLine("Player: " & Message)
        LangBox.Show(Message, "Stream", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>
    ''' The raw stream bytes are passed to the recorder unchanged, as a pointer and a length.
    ''' </summary>
    Private Sub Player_DownloadData(Buffer As IntPtr, Length As Integer) Handles Pplayer.DownloadData
        Recorder.WriteData(Buffer, Length)
    End Sub

    ''' <summary>
    ''' A positive id adds to tblStations through dbdata. A negative id looks up tblFavoritesLink
    ''' row -StationId in dbuser, for example -7 gives link 7. Id zero and non-positive seconds are
    ''' ignored. The station menus are reloaded afterwards even if the update failed.
    ''' </summary>
    Private Sub SavePlayTime(StationId As Integer, PlayedSeconds As Integer)
        'modifed version from the original. no LogFile update, only db update
        If StationId = 0 Then Exit Sub
        If PlayedSeconds < 1 Then Exit Sub

        Try
            If StationId > 0 Then
                Dim iPlay As Integer = dbdata.GetValue("SELECT PlayTime FROM tblStations WHERE StationId=" & StationId, Nothing)
                dbdata.Execute("UPDATE tblStations SET PlayTime=" & iPlay + PlayedSeconds & " WHERE StationId=" & StationId)
            Else
                Using rs = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE id=" & StationId * -1 & " LIMIT 1")
                    If rs IsNot Nothing AndAlso rs.Rows.Count > 0 Then
                        Dim iId As Integer = ColumnInt(rs.Rows(0), "ShoutId")
                        Dim iFav As Integer = ColumnInt(rs.Rows(0), "FavId")
                        Dim iRb As Integer = ColumnInt(rs.Rows(0), "RadiobId")
                        ' The first non-zero link column wins, in the order ShoutId, FavId,
                        ' RadiobId, so only one table is credited.
                        If iId > 0 Then
                            AddPlayTime("tblShoutCast", "ShoutId", iId, PlayedSeconds)
                        ElseIf iFav > 0 Then
                            AddPlayTime("tblFavoritesStations", "FavId", iFav, PlayedSeconds)
                        ElseIf iRb > 0 Then
                            AddPlayTime("tblRadioBrowser", "Id", iRb, PlayedSeconds)
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
            Logging.WriteLine("SavePlayTime Error: " & ex.ToString)
        End Try

        If bLoaded Then LoadStationMenus()
    End Sub

    ''' <summary>
    ''' Reads the current PlayTime and writes back the sum; the table and column names come from the
    ''' fixed strings in SavePlayTime.
    ''' </summary>
    Private Sub AddPlayTime(Table As String, KeyColumn As String, KeyValue As Integer, Seconds As Integer)
        Dim iPlay As Integer = dbuser.GetValue("SELECT PlayTime FROM " & Table & " WHERE " & KeyColumn & "=" & KeyValue, Nothing)
        dbuser.Execute("UPDATE " & Table & " SET PlayTime=" & iPlay + Seconds & " WHERE " & KeyColumn & "=" & KeyValue)
    End Sub

    ''' <summary>
    ''' Tag of the first last-played menu item holds the most recent station id. Playing that same
    ''' station again skips both the database write and the menu rebuild. A failed comparison is
    ''' swallowed, and the update simply goes ahead.
    ''' </summary>
    Private Sub LastPlayUpdate(StationID As Integer)

        'skip when already was on latest station
        Try
            If mnuLastPlayed.DropDownItems.Count > 0 AndAlso IsNumeric(mnuLastPlayed.DropDownItems(0).Tag) Then
                If StationID = mnuLastPlayed.DropDownItems(0).Tag Then Exit Sub
            End If
        Catch ex As Exception
        End Try

        ' The database write comes first so the menu reload sees it. Theming follows because it
        ' styles the freshly built items, and the settings save then keeps LastFavo.
        Try
            'do the database update, finished before the menu reads it.
            UpdLastPlay(StationID)
            'display the update in the contextmenu.
            LoadMenuLastPlayed()
            DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(FormTheme))
            UserSettings.Save()

        Catch ex As Exception
            Logging.WriteLine("LastPlayUpdate error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Object argument is converted to Integer on assignment. A negative id stamps LastPlayTime
    ''' on the linked ShoutCast or favorites row and stores LastFavo; a RadioBrowser link is not
    ''' stamped here. Every id then gets its tblLastPlayed row updated or inserted, with times as
    ''' Unix seconds in UTC.
    ''' </summary>
    Private Sub UpdLastPlay(StationIdObj As Object)
        Dim StationID As Integer = StationIdObj
        Try
            If StationID < 0 Then
                Using rs = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE id=" & StationID * -1 & " LIMIT 1")
                    If rs IsNot Nothing AndAlso rs.Rows.Count > 0 Then
                        Dim iId As Integer = ColumnInt(rs.Rows(0), "ShoutId")
                        Dim iFav As Integer = ColumnInt(rs.Rows(0), "FavId")
                        If iId > 0 Then
                            dbuser.Execute("UPDATE tblShoutCast SET LastPlayTime=" & ToUnix(DateTime.UtcNow) & " WHERE ShoutId=" & iId)
                        ElseIf iFav > 0 Then
                            dbuser.Execute("UPDATE tblFavoritesStations SET LastPlayTime=" & ToUnix(DateTime.UtcNow) & " WHERE FavId=" & iFav)
                        End If
                        UserSettings.SetValue("LastFavo", StationID)
                    End If
                End Using
            End If
        Catch ex As Exception
            Logging.WriteLine("UpdLastPlay::favorites: " & ex.ToString)
        End Try

        Try
            ' A missing row, a non-numeric value or an InsertTime of zero all take the insert
            ' branch.
            Dim obj = dbuser.GetValue("SELECT InsertTime FROM tblLastPlayed WHERE StationId=" & StationID, Nothing)
            If obj IsNot Nothing AndAlso IsNumeric(obj) AndAlso CInt(obj) > 0 Then
                dbuser.Execute("UPDATE tblLastPlayed SET LastPlayTime=" & ToUnix(DateTime.UtcNow) & " WHERE StationId=" & StationID & ";")
            Else
                dbuser.Execute("INSERT INTO tblLastPlayed ('StationId','InsertTime','LastPlayTime') VALUES (" & StationID & "," & ToUnix(DateTime.UtcNow) & "," & ToUnix(DateTime.UtcNow) & ");")
            End If
        Catch ex As Exception
            Logging.WriteLine("UpdLastPlay::tblLastPlayed: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the list limit (default 50) and the list source before SetCurrent, so the navigator
    ''' positions within the right list. Both buttons are always enabled or disabled together. A
    ''' tooltip changes only when its peek returns an entry, so otherwise the old text stays. Any
    ''' exception disables both buttons.
    ''' </summary>
    Private Sub UpdatePrevNextTooltips()
        Try
            Navigator.LastPlayedLimit = UserSettings.GetInteger("LastPlayedList", 50)
            ' If TableFavorites was selected, use that else fallback to lastplayed
            Navigator.Source = If(TableFavorites,
                ClsNavigator.ClsStationNavigator.NavSource.Favorites,
                ClsNavigator.ClsStationNavigator.NavSource.LastPlayed)
            Navigator.SetCurrent(Station.StationId)
            btnNext.Enabled = Navigator.CanNavigate
            btnPrev.Enabled = Navigator.CanNavigate
            If Not Navigator.CanNavigate Then Exit Sub

            Dim nextItem As ClsNavigator.ClsStationNavigator.NavEntry = Navigator.PeekNext()
            Dim prevItem As ClsNavigator.ClsStationNavigator.NavEntry = Navigator.PeekPrevious()

            If nextItem IsNot Nothing Then ToolTip1.SetToolTip(btnNext, " Next station: " & nextItem.Name)
            If prevItem IsNot Nothing Then ToolTip1.SetToolTip(btnPrev, " Previous station: " & prevItem.Name)
        Catch ex As Exception
            Logging.WriteLine("UpdatePrevNextTooltips: " & ex.ToString)
            btnNext.Enabled = False
            btnPrev.Enabled = False
        End Try
    End Sub

    Private Sub FrmMain_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        'just to be sure. could not figure out if the visible triggers earlier than settings window
        SetLocation()
    End Sub

    ''' <summary>
    ''' Runs only while visible and places the window 10 px inside the working area: top-right for a
    ''' top taskbar, bottom-left for a left one, and bottom-right otherwise. Example: right 1920,
    ''' bottom 1040, form 324×120 gives (1586, 910).
    ''' </summary>
    Private Sub SetLocation()
        If Visible Then
            Try
                Dim rcTaskbar As New Rectangle() With {
                    .X = 0,
                    .Y = 0,
                    .Height = 0,
                    .Width = 0
                }
                Dim iBorder = 10
                TaskBar.GetPosition(rcTaskbar, Handle)

                ' The working area of the monitor holding the window already leaves out the
                ' taskbar.
                Dim rcArea As Rectangle = Screen.FromHandle(Handle).WorkingArea

                Select Case TaskBar.GetLocation()
                    Case TaskBar.GtLocation.Top
                        Location = New Point(rcArea.Right - Width - iBorder, rcArea.Top + iBorder)
                    Case TaskBar.GtLocation.Left
                        Location = New Point(rcArea.Left + iBorder, rcArea.Bottom - Height - iBorder)
                    Case Else
                        Location = New Point(rcArea.Right - Width - iBorder, rcArea.Bottom - Height - iBorder)

                End Select

            Catch ex As Exception
                Logging.WriteLine("FrmMain::SetLocation: " & ex.Message)
            End Try
        End If

        Return

    End Sub

    Private Sub FrmMain_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        ResetFadeout()
    End Sub

    ''' <summary>
    ''' iShowTimer counts tmrUpdate ticks toward the fade, so zeroing it and restoring full opacity
    ''' restarts the countdown.
    ''' </summary>
    Private Sub ResetFadeout()
        iShowTimer = 0
        Opacity = 1
    End Sub

    ''' <summary>
    ''' Showing the window restarts the fade and forces one SongTicker step with Override, so a
    ''' ping-pong pause does not delay the label, before the form takes focus.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick

        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Left
                If Visible Then
                    Hide()
                Else
                    Show()
                    ResetFadeout()
                    SongTicker(True)
                    Activate()
                    Focus()
                End If
        End Select

    End Sub

    Private Sub FrmMain_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        KeyPressings(e)
    End Sub

    ''' <summary>
    ''' Clamps to the trackbar range, so '+' at the maximum or '-' at the minimum leaves the value
    ''' unchanged rather than throwing.
    ''' </summary>
    Private Sub SetVolume(Value As Integer)
        tbVolume.Value = Math.Max(tbVolume.Minimum, Math.Min(tbVolume.Maximum, Value))
        Return
    End Sub

    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel1.MouseMove
        ResetFadeout()
    End Sub

    Private Sub Panel1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Panel1.KeyPress
        KeyPressings(e)
    End Sub

    ''' <summary>
    ''' Matching on the lowercased character makes X and x act the same. Digits set the volume in
    ''' tens, '*' sets 100 and '+'/'-' step by 1, all clamped by SetVolume. Key actions for prev,
    ''' next and record follow the Enabled state of their buttons.
    ''' </summary>
    Private Sub KeyPressings(e As KeyPressEventArgs)
        Try
            Select Case e.KeyChar.ToString.ToLowerInvariant
                Case "x"
                    Player.Start(Station.StationId)
                Case "v"
                    BtnStop_Click(Me, e)
                Case "z"
                    If btnPrev.Enabled Then BtnPrev_Click(Me, e)
                Case "b"
                    If btnNext.Enabled Then BtnNext_Click(Me, e)
                Case "r"
                    If btnRecord.Enabled Then BtnRecord_Click(Me, e)
                Case "0"
                    SetVolume(0)
                Case "1"
                    SetVolume(10)
                Case "2"
                    SetVolume(20)
                Case "3"
                    SetVolume(30)
                Case "4"
                    SetVolume(40)
                Case "5"
                    SetVolume(50)
                Case "6"
                    SetVolume(60)
                Case "7"
                    SetVolume(70)
                Case "8"
                    SetVolume(80)
                Case "9"
                    SetVolume(90)
                Case "*"
                    SetVolume(100)
                Case "+"
                    SetVolume(tbVolume.Value + 1)
                Case "-"
                    SetVolume(tbVolume.Value - 1)
                Case Chr(16).ToString
                    'bugfix for Key+P so it is not beeping every time.
                    MnuConfig_Click(Me, e)
                Case Chr(11).ToString
                    'bugfix for Key+K so it is not beeping every time.
                    FrmVisuals.Show()
                    FrmVisuals.SetPlayText = lblTitle.Text
                Case "/"
                    ' Snaps to the middle of the current ten: 37 becomes 3*10+5 = 35, and 40
                    ' becomes 45.
                    SetVolume(Math.Floor(tbVolume.Value / 10) * 10 + 5)
            End Select

        Catch ex As Exception
            Logging.WriteLine("FrmMain_KeyPresssings: " & ex.Message)
        End Try
    End Sub


    Private Sub PbStationLogo_KeyPress(sender As Object, e As KeyPressEventArgs) Handles PbStationLogo.KeyPress
        KeyPressings(e)
    End Sub

    Private Sub PbStationLogo_MouseMove(sender As Object, e As MouseEventArgs) Handles PbStationLogo.MouseMove
        ResetFadeout()
    End Sub

    ''' <summary>
    ''' Called once per tmrUpdate tick. After a ping-pong end is reached, bWait skips movement:
    ''' iWait climbs from 0 to 31, and the call after that clears the wait, so 32 ticks pass without
    ''' movement. Override skips the pause without clearing it.
    ''' </summary>
    Private Sub SongTicker(Optional Override As Boolean = False)
        If Not Visible Then Return
        If bWait AndAlso Not Override Then
            If iWait <= 30 Then
                iWait += 1
            Else
                bWait = False
                iWait = 0
            End If
            Return
        End If
        ' Mode 0 is off, 1 scrolls left with wrap, 2 is ping-pong (the default), and 3 scrolls
        ' right with wrap. Scrolling happens only when the label is more than 4 px wider than the
        ' panel.
        Dim SongTickType As Integer = UserSettings.GetInteger("SongTicker", 2)

        If lblTitle.Width - 4 > Panel1.Width AndAlso SongTickType > 0 Then
            Select Case SongTickType
                Case 1
                    'pacman right to left  < - 
                    lblTitle.Left -= TickStep
                    ' Once the label is fully off the left edge it re-enters from the panel's
                    ' right edge.
                    If lblTitle.Left <= 0 - lblTitle.Width Then lblTitle.Left = Panel1.Width

                ' The label moves left until its right edge meets the panel's right edge, waits,
                ' then moves right until its left edge reaches 0 and waits again. Example: panel
                ' 300 and label 400 swing between left 0 and left -100.
                Case 2
                    'ping - pong
                    If (lblTitle.Width + lblTitle.Left) > Panel1.Width AndAlso bMoveLeft Then
                        lblTitle.Left -= TickStep
                        If (lblTitle.Width + lblTitle.Left) <= Panel1.Width Then
                            bWait = True
                            bMoveLeft = False
                        End If
                    ElseIf Not bMoveLeft Then
                        lblTitle.Left += TickStep
                        If lblTitle.Left >= 0 Then
                            bWait = True
                            bMoveLeft = True
                        End If
                    Else
                        ' Reached when moving left while the label already ends inside the panel;
                        ' it is snapped right-aligned so the next tick turns it round.
                        lblTitle.Left = Panel1.Width - lblTitle.Width
                    End If
                Case 3
                    'pacman left to right  - > 
                    lblTitle.Left += TickStep
                    If lblTitle.Left >= Panel1.Width Then lblTitle.Left = 0 - lblTitle.Width
            End Select
        ElseIf lblTitle.Width - 4 > Panel1.Width Then
            'to long but not enabled
            bMoveLeft = True
            lblTitle.Left = 0
        Else
            'short enough
            bMoveLeft = True
            ' Centers short text, for example a label 200 wide in a panel 300 wide gets left 50.
            lblTitle.Left = Panel1.Width / 2 - lblTitle.Width / 2
        End If

    End Sub

    ''' <summary>
    ''' After 50 visible ticks (iShowTimer/10 &gt;= 5), opacity drops 0.02 per tick, so it reaches
    ''' 0.02 in about 49 more ticks. The window is then hidden with opacity restored, so the next
    ''' Show is fully opaque, and an open popup window is placed again.
    ''' </summary>
    Private Sub TmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        If Visible Then
            iShowTimer += 1
            If iShowTimer / 10 >= 5 Then
                Opacity -= 0.02
                If Opacity <= 0.02 Then
                    ResetFadeout()
                    Hide()
                    If FrmPopupWindow.Visible Then FrmPopupWindow.UpdatePlace()
                End If
            End If
        End If

        tmrTick += 1

        ' Poll runs before IsPlaying and PlayedSeconds are read below, so the time label uses this
        ' tick's state.
        Player.Poll()

        If Player.IsPlaying Then
            lblTime.Text = Clock(Player.PlayedSeconds, True, False, False, False)
        ElseIf CastDevice IsNot Nothing Then
            ' Cast playing time comes from the wall clock since CastStartUTC, because the local
            ' player is not playing.
            Dim CastPlayedSeconds As Integer = CInt(DateTime.UtcNow.Subtract(CastStartUTC).TotalSeconds)
            lblTime.Text = Clock(CastPlayedSeconds, True, False, False, False)
        End If

        SongTicker()


        ' Every ten seconds the recorder is flushed, the player is stopped if the network has
        ' gone, and the cast track is polled.
        If DateTime.UtcNow.Subtract(LastTenSecondCheck).TotalSeconds >= 10 Then
            LastTenSecondCheck = DateTime.UtcNow
            Recorder.Flush()

            If Not My.Computer.Network.IsAvailable AndAlso Player.IsPlaying Then
                'player stops if no internetconnection available
                Player.Stop()
            End If
            If CastDevice IsNot Nothing Then PollCastTrack()
        End If

        ' just when playing cast, have to poll state once in a while
        If CastDevice IsNot Nothing AndAlso Not CastPollInFlight AndAlso DateTime.UtcNow >= CastPollRetryUTC AndAlso DateTime.UtcNow.Subtract(CastLastBankedUTC).TotalSeconds >= CastPollIntervalSeconds Then PollCastState()


        'once in 5 minutes check if the ssync must be restarted.
        Dim DiffMin As Integer = Date.Now.Minute - LastMinute
        ' The minute difference is negative when the hour rolls over (last 58, now 2 gives -56),
        ' so the check also fires then, even if fewer than five minutes have passed.
        If DiffMin >= 5 OrElse DiffMin < 0 Then
            LastMinute = Date.Now.Minute
            Logging.ReOpen()
            Ssync.Poll()
        End If

        'every hour
        If Date.Now.Hour <> LastHour Then
            LastHour = Date.Now.Hour
            CheckForUpdates()
            ' The RecordCueSheet integer is used as a Boolean, so any non-zero value splits an
            ' active recording each hour. After that, a favorite marked Restart is restarted once
            ' it has played 43200 s (12 hours).
            If Recorder.IsRecording AndAlso UserSettings.GetInteger("RecordCueSheet", 0) Then
                Recorder.Split(Player.StreamHandle, Station.Type, Streaminfo.Station, UserSettings.GetString("RecordDir", ""), True, Player.Bitrate)
            End If
            'do not overflow
            If Station.InFavorites AndAlso Station.Restart AndAlso Player.PlayedSeconds >= 43200 Then Player.Start(Station.StationId)
        End If

    End Sub

    'update constantly the uptime clock and stream titleposition
    Private Sub LblTime_TextOrSizeChanged(sender As Object, e As EventArgs) Handles lblTime.TextChanged, lblTime.SizeChanged
        RecenterTime()
    End Sub

    Private Sub FrmMain_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        RecenterTime()
    End Sub

    ''' <summary>
    ''' Centers lblTime in Panel1, for example panel 300 and label 80 give left 110, and makes
    ''' PbIbTime match the label's bounds.
    ''' </summary>
    Private Sub RecenterTime()
        Try
            lblTime.Left = (Panel1.Width - lblTime.Width) / 2
            With PbIbTime
                .Location = lblTime.Location
                .Size = lblTime.Size
                .Refresh()
            End With
        Catch ex As Exception
            Logging.WriteLine("RecenterTime: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The stream info window is refreshed with the current raw tags only while bShowinfo is set.
    ''' </summary>
    Private Sub TmrSetLabels_Tick(sender As Object, e As EventArgs) Handles TmrSetLabels.Tick
        If bShowinfo Then
            Try
                FrmStreamInfo.Refresh_Info(CurrentRawTags())
            Catch ex As Exception
                Logging.WriteLine("SetLabels::ShowInfo: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts the group update and cache cleaner workers if they are idle. UpdProg 0 never checks
    ''' for a program update, 1 checks daily, 2 weekly and 3 monthly; any other value checks on
    ''' every call. The check is skipped while updating or when the group worker was already busy.
    ''' Example: setting 2 with the last check 8 days ago runs ProgramUpdate.
    ''' </summary>
    Private Sub CheckForUpdates(Optional ProgramIsLoading As Boolean = False)
        Dim GroupWasBusy As Boolean = BgwGroupUpdate.IsBusy
        If Not GroupWasBusy Then BgwGroupUpdate.RunWorkerAsync()
        If Not BgwCacheCleaner.IsBusy Then BgwCacheCleaner.RunWorkerAsync()

        If ProgramIsLoading Then
            ' only enable the button. Do not check for updates during startup because bass is not initialized
            mnuHelpUpdate.Enabled = True
            Return
        End If

        If Not bUpdating Then mnuHelpUpdate.Enabled = True

        ' check periodically for a program update
        Dim UpdateInterval As Integer = ProgSettings.GetInteger("UpdProg", 0)
        If UpdateInterval = 0 Then Exit Sub
        If bUpdating OrElse GroupWasBusy Then Exit Sub

        Dim Last As TimeSpan = DateTime.UtcNow - ProgSettings.GetDate("UpdProgTime", DateTime.MinValue)
        If UpdateInterval = 1 AndAlso Last.TotalHours <= 24 Then Exit Sub
        If UpdateInterval = 2 AndAlso Last.TotalDays <= 7 Then Exit Sub
        If UpdateInterval = 3 AndAlso Last.TotalDays <= 30 Then Exit Sub

        ' The timestamp is saved before ProgramUpdate runs, so an update that fails is not tried
        ' again until the interval has passed.
        ProgSettings.SetValue("UpdProgTime", DateTime.UtcNow)
        ProgSettings.Save()

        ProgramUpdate(False)

    End Sub

    ''' <summary>
    ''' A stored Nothing counts as a miss and is rebuilt. Otherwise every caller of a key gets the
    ''' same Image instance.
    ''' </summary>
    Private Function CachedImage(Key As String, Factory As Func(Of Image)) As Image
        Dim Cached As Image = Nothing
        If ImageCache.TryGetValue(Key, Cached) AndAlso Cached IsNot Nothing Then Return Cached
        Cached = Factory()
        ImageCache(Key) = Cached
        Return Cached
    End Function

    ''' <summary>
    ''' Returns Current when no pristine image is stored under Name, and the pristine image outside
    ''' the dark theme. In the dark theme it returns an inverted copy, built once and cached under
    ''' "inv_" plus Name.
    ''' </summary>
    Private Function ThemedOriginal(Name As String, Current As Image) As Image
        Dim Pristine As Image = Nothing
        If Not OriginalImages.TryGetValue(Name, Pristine) OrElse Pristine Is Nothing Then Return Current
        If FormTheme <> DarkMode.Theme.DARK Then Return Pristine
        Return CachedImage("inv_" & Name, Function() DarkMode.InvertIconBitmap(Pristine))
    End Function

    ''' <summary>
    ''' The theme here comes from GetUserTheme rather than FormTheme. The inverted variant is built
    ''' from the cached light image, so each of the two is created only once.
    ''' </summary>
    Private Function RecordIdleImage() As Image
        Dim LightImage As Image = CachedImage("record_black",
                                              Function() My.Resources.record_black_symbol)
        If GetUserTheme() <> DarkMode.Theme.DARK Then Return LightImage

        Return CachedImage("record_black_inv", Function() DarkMode.InvertIconBitmap(LightImage))
    End Function

End Class
