Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.Versioning
Imports ManagedBass
Imports ManagedBass.Enc
Imports Newtonsoft.Json.Linq
Imports Tray_Streamer.modBass
Imports Tray_Streamer.modLastFM
Imports Tray_Streamer.modTS

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ' Current cast state (Nothing when not casting)
    ' Renderers discovered in this session, kept for adding under "Output device"
    ' when a renderer comes online after Config was opened.

    ' Re-populate the "Output device" submenu from the current BASS device list
    Private Sub UpdateSoundDevicesMenu()
        ' Remove existing entries (keep first 2 structural items).
        While mnuConfig.DropDownItems.Count > 2
            ' The loop ends only because each call takes the item out of the collection, so the
            ' count drops on every pass.
            DisposeMenuItem(mnuConfig.DropDownItems(2), mnuConfig.DropDownItems)
        End While

        Try
            ' Add all the audio devices
            Dim currentDevice As String = UserSettings.GetString("DeviceName", "")
            If currentDevice.Length = 0 Then currentDevice = "Default"
            Dim devices As List(Of BassDevice) = GetDevices(False, True)

            ' Add a "Default" entry only when BASS lists none, so there is always an entry whose
            ' Tag matches the "Default" that SyncLocalDeviceMenuChecked substitutes for an empty
            ' setting.
            If Not devices.Any(Function(d) String.Equals(d.Name, "Default", StringComparison.OrdinalIgnoreCase)) Then
                ' An empty DeviceName setting counts as Default. No local entry is checked while a
                ' cast is active.
                Dim defaultItem = New ToolStripMenuItem With {
                        .Name = "mnuConfigAudio_Default",
                        .Tag = "Default",
                        .Text = T("Default"),
                        .Checked = (CastDevice Is Nothing) AndAlso currentDevice = "Default"
                    }
                mnuConfig.DropDownItems.Add(defaultItem)
                AddHandler defaultItem.Click, AddressOf MnuConfigAudio_Click
            End If

            For Each d In devices
                Dim item = New ToolStripMenuItem With {
                    .Name = "mnuConfigAudio_" & d.Id,
                    .Tag = d.Id,
                    .Text = d.Name,
                    .Visible = True,
                    .Checked = (CastDevice Is Nothing) AndAlso String.Equals(currentDevice, d.Id, StringComparison.OrdinalIgnoreCase)
                }
                mnuConfig.DropDownItems.Add(item)
                AddHandler item.Click, AddressOf MnuConfigAudio_Click
            Next

            ' Add a separator
            mnuConfig.DropDownItems.Add(New ToolStripSeparator With {.Name = "TssDevices", .Visible = LastDiscoveredRenderers.Count <> 0})

            ' Add all renderers previously scanned in this session
            For Each renderer In LastDiscoveredRenderers
                AddRendererMenuItem(renderer)
            Next
        Catch ex As Exception
            Logging.WriteLine("Main::UpdateSoundDevicesMenu: " & ex.ToString)
        End Try

        DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(FormTheme))
    End Sub

    ' Only one output device may be checked at a time.
    Private Sub SelectOutputMenuItem(Selected As ToolStripItem)
        For Each item As ToolStripItem In mnuConfig.DropDownItems
            Dim mi = TryCast(item, ToolStripMenuItem)
            ' TryCast skips separators. Renderer entries are unchecked too, because local and cast
            ' outputs share one choice.
            If mi IsNot Nothing Then mi.Checked = (item Is Selected)
        Next
    End Sub

    ' Switched to a local output device: persist it and hand playback to it
    ' (restarting right away if something was playing).
    Private Sub MnuConfigAudio_Click(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse item.Tag Is Nothing Then Exit Sub

        Dim dev As String = item.Tag.ToString
        Try
            ' Capture this before StopCastTracking, which sets CastDevice to Nothing.
            Dim WasCasting As Boolean = (CastDevice IsNot Nothing)
            If WasCasting Then
                Upnp.Stop(CastDevice)
                StopCastTracking(True)
            End If
            SelectOutputMenuItem(item)

            ' Re-picking the saved device while playing locally is a no-op. After a cast, local
            ' playback must still restart even when the device is unchanged.
            If Not WasCasting AndAlso String.Equals(UserSettings.GetString("DeviceName", ""), dev, StringComparison.OrdinalIgnoreCase) Then Exit Sub

            UserSettings.SetValue("DeviceName", dev)
            UserSettings.Save()

            Player.InvalidateDevice()
            ' PreBuff is stored in seconds and passed in milliseconds: the default 5 gives 5000.
            Player.EnsureDevice(dev, tbVolume.Value, (UserSettings.GetInteger("PreBuff", 5) * 1000), UserSettings.GetBoolean("PreBuffOverride", False), UserSettings.GetString("Proxy", ""))

            If WasCasting OrElse Player.IsPlaying Then
                ' Set before Start so the player treats this as a restart on the new device.
                Player.IsRestart = True
                Player.Start(Station.StationId)
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "MnuConfigAudio_Click: " & dev, "")
        End Try

    End Sub

    Private Sub Upnp_RendererFound(Device As ClsUpnpRenderer.UpnpDevice) Handles Upnp.RendererFound
        ' Every announcement is kept so the menu can be rebuilt from this list by
        ' UpdateSoundDevicesMenu.
        LastDiscoveredRenderers.Add(Device)

        AddRendererMenuItem(Device)
        ' This relies on UpdateSoundDevicesMenu having added the separator named "TssDevices". A
        ' lookup by a missing key returns Nothing, and setting Visible would then throw.
        mnuConfig.DropDownItems.Item("TssDevices").Visible = True
        DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(FormTheme))
    End Sub

    Private Function HasRendererItem(MainUuid As String) As Boolean
        ' Null or empty ids never match. Entries whose Tag is not a UpnpDevice are ignored, and
        ' ids compare case-insensitively.
        If String.IsNullOrEmpty(MainUuid) Then Return False
        For Each item In mnuConfig.DropDownItems
            Dim entry = TryCast(DirectCast(item, ToolStripItem).Tag, ClsUpnpRenderer.UpnpDevice)
            If entry IsNot Nothing AndAlso String.Equals(ClsUpnpRenderer.MainUuid(entry), MainUuid, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ' A renderer entry was clicked: start (or stop) casting the station to that renderer.
    Private Sub MnuConfigStream_click(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Exit Sub

        Dim device = TryCast(item.Tag, ClsUpnpRenderer.UpnpDevice)
        If device Is Nothing Then Exit Sub

        Try
            ' A checked entry is the running cast: clicking it again stops the cast and resumes
            ' local playback.
            If item.Checked Then
                ' Stop cast
                Upnp.Stop(device)
                item.Checked = False
                ' Only the active cast's tracking is ended; a stale checked entry for another
                ' device leaves it alone.
                If CastDevice Is device Then StopCastTracking(True)
                Player.Start(Station.StationId)
                SyncLocalDeviceMenuChecked()
            Else
                ' Casting takes over from local playback; switching renderer hands
                ' the cast over to the new one. The current station keeps playing if
                ' the renderer accepts; only a rejected handover falls back to local.
                Dim RawTags As String() = If(Player.RawTags IsNot Nothing, HeaderTagsOnly(Player.RawTags), CastRawTags)
                ' Prefer the resolved stream URL and fall back to the station's configured URL
                ' when it is empty. It is read before the stop, whose menu reload sets it back to
                ' the station's URL.
                Dim url As String = If(Streaminfo.StreamUrl.Length > 0, Streaminfo.StreamUrl, Station.StreamUrl)

                If CastDevice IsNot Nothing AndAlso Not (CastDevice Is device) Then StopCast()
                Recorder.Stop()
                Player.Stop()

                ' The entry is checked only if the renderer accepted the stream.
                item.Checked = Upnp.Play(device, url, Station.Name)

                If item.Checked Then
                    SelectOutputMenuItem(item)
                    CastDevice = device
                    CastStationId = Station.StationId
                    CastStartUTC = Date.UtcNow
                    CastLastBankedUTC = Date.UtcNow

                    btnStop.Enabled = True
                    ' Save the local slider value before SyncSliderToCastVolume moves the slider
                    ' to the renderer's volume, or the local level is lost.
                    LocalVolumeBeforeCast = tbVolume.Value

                    SyncSliderToCastVolume(device)
                    CastRawTags = RawTags
                    CastTitle = ""
                    PollCastTrack()
                Else
                    ' Stream failed to start or acceptance rejected
                    Player.Start(Station.StationId)
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "MnuConfigStream_click", "")
        End Try
    End Sub

    ' Check the local output device entry that matches the saved device setting.
    Private Sub SyncLocalDeviceMenuChecked()
        Dim current As String = UserSettings.GetString("DeviceName", "")
        If current.Length = 0 Then current = "Default"
        For Each mi As ToolStripMenuItem In mnuConfig.DropDownItems.OfType(Of ToolStripMenuItem)()
            ' Only local devices carry a String tag. Renderer entries carry a UpnpDevice and are
            ' skipped.
            If TypeOf mi.Tag Is String AndAlso String.Equals(CStr(mi.Tag), current, StringComparison.OrdinalIgnoreCase) Then
                SelectOutputMenuItem(mi)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>End cast playback tracking.</summary>
    ''' <param name="BankRemainder">True banks the play time accumulated since the last
    ''' banking tick; False discards it.</param>
    Private Sub StopCastTracking(Optional BankRemainder As Boolean = False)
        ' This does nothing when no cast is active, so a second call neither banks time twice nor
        ' touches the volume.
        If CastDevice IsNot Nothing Then
            If BankRemainder Then
                ' CInt rounds to the nearest whole second (90.6 s banks 91). A zero or negative
                ' result is not saved.
                Dim remaining As Integer = CInt((Date.UtcNow - CastLastBankedUTC).TotalSeconds)
                If remaining > 0 Then SavePlayTime(CastStationId, remaining)
            End If

            CastDevice = Nothing
            CastStationId = 0
            CastRawTags = Nothing
            CastTrackRaw = Nothing
            CastTitle = ""
            ' -1 marks "nothing saved", so the local volume is restored only once per cast.
            If LocalVolumeBeforeCast >= 0 Then
                SetVolume(LocalVolumeBeforeCast)
                LocalVolumeBeforeCast = -1
            End If
        End If
    End Sub

    ' Keep header lines only (vendor metadata), drop the local per-track StreamTitle.
    Private Shared Function HeaderTagsOnly(Tags As String()) As String()
        ' Nothing entries are dropped as well. Any line containing "StreamTitle=", in any case, is
        ' removed.
        Return Tags.Where(Function(t) t IsNot Nothing AndAlso t.IndexOf("StreamTitle=", StringComparison.OrdinalIgnoreCase) < 0).ToArray()
    End Function

    ' Raw tags for the current state — cast blends the per-track tags over
    ' the header tags, local playback uses the player's live RawTags.
    Private Function CurrentRawTags() As String()
        If CastDevice Is Nothing Then Return Player.RawTags
        Dim tags As New List(Of String)
        ' Per-track tags come first, ahead of the header tags.
        If CastTrackRaw IsNot Nothing Then tags.AddRange(CastTrackRaw)
        If CastRawTags IsNot Nothing Then tags.AddRange(CastRawTags)
        Return tags.ToArray
    End Function

    ' Reflect Checked on whichever menu entry is held by Device.
    Private Sub SyncCastMenuChecked(Device As ClsUpnpRenderer.UpnpDevice, Checked As Boolean, Optional ResumeLocal As Boolean = True)
        For Each item As ToolStripItem In mnuConfig.DropDownItems
            Dim mi = TryCast(item, ToolStripMenuItem)
            ' The match is by object reference to the device instance, not by UUID.
            If mi IsNot Nothing AndAlso TryCast(mi.Tag, ClsUpnpRenderer.UpnpDevice) Is Device Then
                mi.Checked = Checked
                Exit For
            End If
        Next
        If Not Checked Then
            ' Only StopCast passes False; the other callers fall back to local playback when a
            ' cast ends.
            If ResumeLocal Then Player.Start(Station.StationId)
            SyncLocalDeviceMenuChecked()
        End If
    End Sub

    '------------------------------------ Context menu

    Private Sub Upnp_UpnpError(Message As String, Ex As Exception) Handles Upnp.UpnpError
        Logging.WriteLine("UPnP: " & Message & If(Ex Is Nothing, "", " - " & Ex.Message))
    End Sub

    Private Sub MnuStreamInfo_Click(sender As Object, e As EventArgs) Handles mnuStreamInfo.Click
        FrmStreamInfo.Show()
    End Sub

    Private Sub MnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub MnuHelpHistory_Click(sender As Object, e As EventArgs) Handles mnuHelpHistory.Click
        Try
            ' For example, in a beta build the file is "<Title>_history_beta.txt" in the startup
            ' folder.
            Dim FilePath As String = Path.Combine(Application.StartupPath, My.Application.Info.Title & "_history" & If(BETA, "_beta", "") & ".txt")
            If Not File.Exists(FilePath) Then
                LangBox.Show("No history file found.", "History", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            ShellOpen(FilePath)

        Catch ex As Exception
            Logging.WriteLine("ERR::MNUHELPHISTORY: " & ex.ToString)
        End Try

    End Sub

    Private Sub MnuHelpLogfiles_Click(sender As Object, e As EventArgs) Handles mnuHelpLogfiles.Click
        Try
            ShellOpen(Application.StartupPath)
        Catch ex As Exception
            Logging.WriteLine("ERR::MNUHELPLOGFILES: " & ex.Message)
        End Try
    End Sub

    Private Sub MnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click
        Try
            Select Case CurrentLanguage
                Case "nl" : FrmInfo.Language = FrmInfo.Lang.Nederlands
                Case "fr" : FrmInfo.Language = FrmInfo.Lang.Français
                Case "de" : FrmInfo.Language = FrmInfo.Lang.Deutsch
                Case Else : FrmInfo.Language = FrmInfo.Lang.English
            End Select

            FrmInfo.ShowDialog()
            ' A form shown with ShowDialog is not disposed on close. Disposing the default
            ' instance lets the next access create a fresh one.
            FrmInfo.Dispose()
        Catch ex As Exception
            Logging.DumpStringTofile(If(ex.InnerException, ex), "ERR::MNUHELPABOUT (creating FrmInfo)", "")
        End Try

    End Sub

    Private Sub MnuHelpBug_Click(sender As Object, e As EventArgs) Handles mnuHelpBug.Click
        FrmBugRapport.Show()
    End Sub

    ' Uitvoeren van Update van de website
    Private Sub MnuHelpUpdate_Click(sender As Object, e As EventArgs) Handles mnuHelpUpdate.Click
        ProgramUpdate(True)
    End Sub


    '---------------------------------- Buttons

    ' BtnPlay: mag wat ons betreft alleen activeerbaar zijn als zender geselecteerd is.
    Private Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        Player.Start(Station.StationId)
    End Sub

    ' Manual stop always means a full stop: halt the local engine AND any running cast,
    ' regardless of which one started it (e.g. a cast launched from the widget).
    Public Sub BtnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        ' The cast branch leaves Player and Recorder alone, since starting a cast already stopped
        ' both.
        If CastDevice IsNot Nothing Then
            StopCast()
            ' StopCast does not stop the player, so the transport row is reset here directly.
            ShowStoppedButtons()
        Else
            Recorder.Stop()
            Player.Stop()
        End If
    End Sub

    ' Reset the transport row to its stopped state (time display, buttons).
    Private Sub ShowStoppedButtons()
        lblTime.Text = "--:--:--"
        btnStop.Enabled = False
        btnPlay.Enabled = True
        ' Focus is moved only while the form is shown.
        If Me.Visible AndAlso Not btnPlay.Focused Then btnPlay.Focus()
    End Sub

    ' Full stop: STOP the running renderer, bank the remaining play time, restore local volume.
    ' Fire-and-forget (Task.Run).
    Private Sub StopCast()
        Dim Device = CastDevice
        If Device Is Nothing Then Exit Sub

        ' The device is captured in a local because StopCastTracking, right after, sets CastDevice
        ' to Nothing. Stop runs off the UI thread and its failures are swallowed. Tracking and
        ' menu state are cleared at once without waiting for the renderer.
        Task.Run(Sub()
                     Try
                         Upnp.Stop(Device)
                     Catch
                     End Try
                 End Sub)

        StopCastTracking(True)
        ' ResumeLocal False keeps a full stop from restarting the local player.
        SyncCastMenuChecked(Device, False, False)
    End Sub

    Private Sub BtnStop_EnabledChanged(sender As Object, e As EventArgs) Handles btnStop.EnabledChanged
        If btnStop.Enabled Then
            ' The dark icon is the black one inverted. It is cached under its own key so the
            ' inversion happens once.
            btnStop.BackgroundImage = If(GetUserTheme() <> DarkMode.Theme.DARK,
                                         CachedImage("stop_black", Function() My.Resources.stop_black),
                                         CachedImage("stop_black_inv",
                                                     Function()
                                                         Return InvertBitmap(CachedImage("stop_black", Function() My.Resources.stop_black))
                                                     End Function))
        Else
            btnStop.BackgroundImage = CachedImage("stop_gray", Function() My.Resources.stop_gray)
        End If
    End Sub

    ' MoveNext: set the next position and check wether it exists, move
    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        Dim Selected = Navigator.MoveNext()
        ' Nothing is returned past either end of the list; the click then does nothing.
        If Selected IsNot Nothing Then Player.Start(Selected.Id)
    End Sub

    ' MovePrevious: set the previous position and check wether it exists, move
    Private Sub BtnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        Dim Selected = Navigator.MovePrevious()
        If Selected IsNot Nothing Then Player.Start(Selected.Id)
    End Sub

    ' Start/stop recording of the live stream into the configured folder.
    Private Sub BtnRecord_Click(sender As Object, e As EventArgs) Handles btnRecord.Click
        If Recorder.IsRecording Then
            Recorder.Stop()
            Exit Sub
        End If

        ' Nothing to record without a running stream.
        If Player.StreamHandle = 0 Then Exit Sub

        Dim dir As String = UserSettings.GetString("RecordDir", "")
        If Not Directory.Exists(dir) Then
            If LangBox.Show("No record folder set or directory doesn't exists anymore, set this to your Music-folder?", "Tray Stream: Record directory error", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.No Then
                ' The CheckBox toggled itself on click, so undo that when recording is declined.
                btnRecord.Checked = False
                Exit Sub
            End If
            dir = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
            UserSettings.SetValue("RecordDir", dir)
            UserSettings.Save()
        End If

        Dim GenerateCueSheet As Boolean
        ' RecordCueSheet: 0 asks every time, 1 always creates a cue sheet, any other value never
        ' does.
        Select Case UserSettings.GetInteger("RecordCueSheet", 0)
            Case 0 : GenerateCueSheet = (LangBox.Show("Create a CUE-sheet of the recorded tracks?", "Tray Streamer record CUE-sheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes)
            Case 1 : GenerateCueSheet = True
            Case Else : GenerateCueSheet = False
        End Select

        Recorder.Start(Player.StreamHandle, Station.Type, Streaminfo.Station, dir, GenerateCueSheet, Player.Bitrate)
    End Sub

    Private Sub Recorder_RecordingStarted(FilePath As String) Handles Rrecorder.RecordingStarted
        btnRecord.Checked = True
        btnRecord.BackgroundImage = CachedImage("record_red", Function() My.Resources.record_red_symbol)
        ' The cue sheet's first track is the title playing when recording begins.
        Recorder.AddTrack(Streaminfo.Title)
    End Sub

    Private Sub Recorder_RecordingStopped(FilePath As String, Bytes As Long) Handles Rrecorder.RecordingStopped
        btnRecord.Checked = False
        btnRecord.BackgroundImage = RecordIdleImage()
    End Sub

    Private Sub Recorder_RecordError(Message As String, Ex As Exception) Handles Rrecorder.RecordError
        btnRecord.Checked = False

        btnRecord.BackgroundImage = RecordIdleImage()
        Try
            NotifyIcon1.ShowBalloonTip(5_000, "Recording", Message, ToolTipIcon.Warning)
        Catch balloonEx As Exception
            Logging.WriteLine("Recorder_RecordError::balloon: " & balloonEx.Message)
        End Try
    End Sub
    '---------------------------------- State events

    Private Sub Player_StateChanged(State As ClsStreamPlayer.PlayerState) Handles Pplayer.StateChanged

        Select Case State
            Case ClsStreamPlayer.PlayerState.Connecting
                lblTime.Text = T("Connecting")
                btnPlay.Enabled = False
                btnStop.Enabled = True
                lblTitle.Left = 0
                ' The stop before it set the walk on the station stopped; a start that fails
                ' raises no Started, so the walk follows the new station here.
                UpdatePrevNextTooltips()

            Case ClsStreamPlayer.PlayerState.Playing
                btnPlay.Enabled = True
                btnStop.Enabled = True
                btnRecord.Enabled = True
                btnStop.Focus()

            Case ClsStreamPlayer.PlayerState.Stalled
                lblTime.Text = T("Buffering")

            Case ClsStreamPlayer.PlayerState.Stopped
                lblTime.Text = "--:--:--"
                btnStop.Enabled = False
                btnPlay.Enabled = True
                btnRecord.Enabled = False
                btnPlay.Focus()
                lblTitle.Text = Station.Name
                SetNotifyIconText(NotifyIcon1, VersionX(False) & Environment.NewLine & Station.Name)

                SendPipe("UpdateDeskBand=" & Station.Name & "=Stopped")
                SongTicker(True)
        End Select
    End Sub

    Private Sub Player_Started(StationId As Integer) Handles Pplayer.Started
        ' Taking over playback hands the cast over to the local engine.
        If CastDevice IsNot Nothing Then StopCast()
        LastPlayUpdate(StationId)
        Navigator.SetCurrent(StationId)

        UpdatePrevNextTooltips()
        If Not mnuStations.Enabled AndAlso Not mnuLastPlayed.Enabled Then FrmStations.Updatelist()
        UpdateStationLogo()
        RefreshMediaControl()
    End Sub

    Private Sub Player_Stopped(StationId As Integer, PlayedSeconds As Integer) Handles Pplayer.Stopped
        Recorder.Stop()
        SavePlayTime(StationId, PlayedSeconds)
        UpdateStationLogo()
        ' Each local stop is a point where a due settings export runs.
        Ssync.ExportIfDue()
        RefreshMediaControl()
    End Sub

    ' Enable media controls when the setting is on, release them when it is off.
    Private Sub UpdateMediaControl()
        Dim enabled As Boolean = UserSettings.GetBoolean("MediaControls", False)
        If enabled AndAlso MediaControl Is Nothing Then
            Try
                Dim mc As New ClsMediaControl(Me)
                If Not mc.IsAvailable Then
                    Logging.WriteLine("Media controls not available: " & mc.LastError)
                    mc.Dispose()
                    Exit Sub
                End If
                ' Keep next/previous available even while idle.
                mc.NextEnabled = True
                mc.PreviousEnabled = True
                MediaControl = mc
            Catch ex As Exception
                Logging.WriteLine("Media controls: " & ex.Message)
                MediaControl = Nothing
            End Try
        ElseIf Not enabled AndAlso MediaControl IsNot Nothing Then
            MediaControl.Dispose()
            MediaControl = Nothing
        End If
    End Sub

    ' Push the current playback state onto GSMTC (no-op when controls are off).
    Private Sub RefreshMediaControl()
        ' This is re-evaluated on every refresh, so turning the setting on or off takes effect at
        ' the next start or stop.
        UpdateMediaControl()
        If MediaControl Is Nothing Then Exit Sub
        Try
            If Player.IsPlaying Then MediaControl.SetPlaying() Else MediaControl.SetStopped()
            MediaControl.UpdateNowPlayingRaw(Streaminfo.Station, Streaminfo.Title, "")
            MediaControl.SetThumbnailBytes(StationLogoBytes())
        Catch ex As Exception
            Logging.WriteLine("RefreshMediaControl: " & ex.Message)
        End Try
    End Sub

    ' Station logo as raw image bytes for GSMTC, Nothing when no logo.
    Private Function StationLogoBytes() As Byte()
        If Station.LogoBase64.Length = 0 Then Return Nothing
        Try
            ' Invalid base64 yields Nothing instead of an exception.
            Return Convert.FromBase64String(Station.LogoBase64)
        Catch
            Return Nothing
        End Try
    End Function

    '---------------------------------- Media control requests

    Private Sub MediaControl_PlayRequested() Handles MediaControl.PlayRequested
        BtnPlay_Click(btnPlay, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A live stream cannot pause, so pause is handled as a full stop.
    ''' </summary>
    Private Sub MediaControl_StopRequested() Handles MediaControl.PauseRequested, MediaControl.StopRequested
        BtnStop_Click(btnStop, EventArgs.Empty)
    End Sub

    Private Sub MediaControl_NextRequested() Handles MediaControl.NextRequested
        BtnNext_Click(btnNext, EventArgs.Empty)
    End Sub

    Private Sub MediaControl_PreviousRequested() Handles MediaControl.PreviousRequested
        BtnPrev_Click(btnPrev, EventArgs.Empty)
    End Sub

    '---------------------------------- Settings sync

    Private Sub Ssync_RemoteChangeDetected(Snapshot As ClsSettingsSync.SnapshotInfo) Handles Ssync.RemoteChangeDetected
        Try
            NotifyIcon1.ShowBalloonTip(5_000, "Backup available", "A newer backup from " & Snapshot.Machine & " was found. Open Settings > Backup to review it.", ToolTipIcon.Info)
        Catch ex As Exception
            Logging.WriteLine("Ssync_RemoteChangeDetected: " & ex.Message)
        End Try
    End Sub

    Private Sub Ssync_SyncError(Message As String, Ex As Exception) Handles Ssync.SyncError
        Logging.WriteLine("Ssync: " & Message & If(Ex Is Nothing, "", ": " & Ex.Message))
    End Sub

End Class
