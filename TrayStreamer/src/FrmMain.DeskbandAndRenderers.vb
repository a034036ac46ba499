' Keeps the player's info bar and an external deskband pipe client in step with the current
' stream, and also runs background list upkeep and manages the UPnP "stream to" menu entries.
' UpdateDeskband splits the stream title into station and song. It pushes colors and text to the
' popup window, sends the same settings over the pipe, and then rebuilds the brushes that
' PbIbTime_Paint uses to draw the elapsed time. The pipe client id is stored when a client
' connects, and SendPipe drops messages until then. Two background workers prune the logo cache
' and refresh station groups, both gated by the same update settings, and the group worker's
' completion reloads the station menus. Renderer refresh removes the device menu entries before
' rediscovering, and PollCastTrack reads track info from the current cast device without
' overlapping polls.
Option Explicit On
Option Infer On
Option Strict On
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Pipes
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports ManagedBass
Imports ManagedBass.Enc
Imports ManagedBass.Flac
Imports ManagedBass.Opus
Imports ManagedBass.Visuals
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Media

Imports Tray_Streamer.modTS
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form


#Region "Stream info pane deskband"

    ''' <summary>
    ''' Reloads the user theme and re-applies themed images. btnStop is re-themed only while playing
    ''' and btnRecord only while unchecked; otherwise their current image is kept.
    ''' </summary>
    Public Sub RefreshTheme()
        FormTheme = GetUserTheme()
        btnNext.BackgroundImage = ThemedOriginal("btnNext", btnNext.BackgroundImage)
        btnPlay.BackgroundImage = ThemedOriginal("btnPlay", btnPlay.BackgroundImage)
        If Player.IsPlaying Then btnStop.BackgroundImage = ThemedOriginal("btnStop", btnStop.BackgroundImage)
        btnPrev.BackgroundImage = ThemedOriginal("btnPrev", btnPrev.BackgroundImage)
        If Not btnRecord.Checked Then btnRecord.BackgroundImage = RecordIdleImage()
        mnuConfig.Image = ThemedOriginal("mnuConfig", mnuConfig.Image)
        mnuHelp.Image = ThemedOriginal("mnuHelp", mnuHelp.Image)
        mnuLastPlayed.Image = ThemedOriginal("mnuLastPlayed", mnuLastPlayed.Image)
        mnuStations.Image = ThemedOriginal("mnuStations", mnuStations.Image)
        DarkMode.UpdateWindowTheme(Me, FormTheme)
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
        DarkMode.ApplyMenuTheme(DarkMode.IsDarkFor(FormTheme))
        DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(FormTheme))
    End Sub

    ''' <summary>
    ''' Returns at once when the info bar setting is off or visuals are shown, so neither the popup
    ''' nor the pipe client is updated and the time brushes are not rebuilt.
    ''' </summary>
    Public Sub UpdateDeskband()
        If Not UserSettings.GetBoolean("Infobar", False) OrElse VisualsShown Then Return
        Try
            Dim StationName As String = Streaminfo.Station
            Dim SongTitle As String = ""
            Dim Title = Streaminfo.Title
            If Title Is Nothing Then Title = ""
            ' Splits "Station: Song" on the first ": ". For "Radio X: Song A", Pos is 7, giving
            ' station "Radio X" and song "Song A". Pos must be above 0, so a title with no
            ' separator, or one that starts with ": ", keeps Streaminfo.Station and uses the whole
            ' trimmed title as the song.
            Dim Pos As Integer = Title.IndexOf(": ", StringComparison.Ordinal)
            If Pos > 0 Then
                StationName = Title.Substring(0, Pos).Trim
                SongTitle = Title.Substring(Pos + 2).Trim
            Else
                SongTitle = Title.Trim
            End If
            With FrmPopupWindow
                .SetTextColor = Color.FromArgb(UserSettings.GetInteger("IbTxtCol", Color.Orange.ToArgb))
                .SetShadowColor = Color.FromArgb(UserSettings.GetInteger("IbShCol", Color.Black.ToArgb))
                .ShowShadow = UserSettings.GetBoolean("IbShadow", False)
                .UpdateDeskBand(StationName, SongTitle)
            End With
            ' Builds one message of backslash-separated key=value fields; the last field carries
            ' station and song joined by "=". Booleans are concatenated as their string form.
            SendPipe("SetVisible=" & UserSettings.GetBoolean("Infobar", False) & "\SetTextColor=" & UserSettings.GetInteger("IbTxtCol", 0) & "\SetShadowColor=" & UserSettings.GetInteger("IbShCol", 0) & "\ShowShadow=" & UserSettings.GetBoolean("IbShadow", False) & "\Filter=" & UserSettings.GetBoolean("IbFilter", False) & "\UpdateDeskBand=" & StationName & "=" & SongTitle)
        Catch ex As Exception
            Logging.WriteLine("UpdateDeskband: " & ex.Message)

        End Try
        ' Runs after the try block, so the brushes are refreshed even if updating the popup or
        ' pipe threw.
        UpdateTimeBrushes()
    End Sub

    ''' <summary>
    ''' Does nothing until a client has connected and set PipeServerId, and any send error is
    ''' swallowed.
    ''' </summary>
    Private Sub SendPipe(Message As String)
        Try
            If PipeServer Is Nothing OrElse PipeServerId = 0 Then Exit Sub
            PipeServer.SendMessage(PipeServerId, Message)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Remembers the connected client and first sends a stopped placeholder. The current state
    ''' follows only if UpdateDeskband passes its early-return checks.
    ''' </summary>
    Private Sub PipeServer_ClientConnected(ClientId As Integer) Handles PipeServer.ClientConnected
        PipeServerId = ClientId
        SendPipe("UpdateDeskBand=Tray Streamer=stopped")
        UpdateDeskband()
    End Sub

    Private Sub PipeServer_GotError(Message As String) Handles PipeServer.GotError
        Logging.WriteLine("PipeServer: " & Message)
    End Sub

    ''' <summary>
    ''' The fields are pointed at the new brushes before the old ones are disposed, so the paint
    ''' handler never reads a field that holds a disposed brush.
    ''' </summary>
    Private Sub UpdateTimeBrushes()
        Try
            Dim TempShadowBrush As SolidBrush = TimeShadowBrush
            Dim TempTextBrush As SolidBrush = TimeTextBrush
            TimeShadowBrush = New SolidBrush(Color.FromArgb(UserSettings.GetInteger("IbShCol", Color.Black.ToArgb)))
            TimeTextBrush = New SolidBrush(Color.FromArgb(UserSettings.GetInteger("IbTxtCol", Color.Orange.ToArgb)))
            If TempShadowBrush IsNot Nothing Then TempShadowBrush.Dispose()
            If TempTextBrush IsNot Nothing Then TempTextBrush.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Centres the time text horizontally. With a 100-pixel box and text 40 wide, StrLeft is 50 -
    ''' 20 = 30.
    ''' </summary>
    Private Sub PbIbTime_Paint(sender As Object, e As PaintEventArgs) Handles PbIbTime.Paint
        'Get center position of the PictureBox
        Dim PicBoxCX As Single = PbIbTime.Width / 2.0!
        Dim G As Graphics = e.Graphics
        G.Clear(Me.BackColor)
        'Get string width of time (MM:SS)
        Dim StrSize As SizeF = G.MeasureString(lblTime.Text, lblTime.Font)
        Dim StrWid As Single = StrSize.Width / 2.0!
        Dim StrLeft As Single = PicBoxCX - StrWid
        ' The shadow is drawn 2 pixels right and down before the main text, so the text is painted
        ' over it.
        If UserSettings.GetBoolean("IbShadow", False) Then
            G.DrawString(lblTime.Text, lblTime.Font, TimeShadowBrush, StrLeft + 2.0!, 2)
        End If
        G.DrawString(lblTime.Text, lblTime.Font, TimeTextBrush, StrLeft, 0.0!)
        G = Nothing
    End Sub

    ''' <summary>
    ''' Sample rate is shown in kHz, e.g. 44100 becomes 44.1. Any channel count other than 1 is
    ''' reported as Stereo. The tip appears at half the form width, 80 pixels above the form.
    ''' </summary>
    Private Sub PbIbTime_MouseHover(sender As Object, e As EventArgs) Handles PbIbTime.MouseHover
        If Player.StreamHandle = 0 Then Exit Sub
        Try
            ToolTip1.Show("Frequency: " & Player.SampleRate / 1000 & " kHz" & Environment.NewLine & "Bitrate: " & Player.Bitrate & " kbps" & Environment.NewLine & "Channeltype: " & If(Player.ChannelCount = 1, "Mono", "Stereo"), Me, CInt(Width / 2), -80)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Skips unless list updating is on and at least one day has passed since UpdLstTime. A missing
    ''' time defaults to Date.MinValue, which always passes the check.
    ''' </summary>
    Private Sub BgwCacheCleaner_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwCacheCleaner.DoWork
        Try
            If Not ProgSettings.GetBoolean("UpdLst", False) Then Return
            If DateTime.UtcNow.Subtract(ProgSettings.GetDate("UpdLstTime", Date.MinValue)).TotalDays < 1 Then Return
            Dim CacheDir As String = Path.Combine(Application.StartupPath, "FileCache", "LogoCache")
            If Not Directory.Exists(CacheDir) Then Return
            Dim Di As New DirectoryInfo(CacheDir)
            For Each Fi As FileInfo In Di.GetFiles
                Try
                    ' Deletes logo files not accessed for two hours or more. A failure on one file
                    ' is ignored so the loop continues with the rest.
                    If DateTime.Now.Subtract(Fi.LastAccessTime).TotalHours >= 2 Then Fi.Delete()
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            Logging.DumpStringTofile(ex, NameOf(BgwCacheCleaner_DoWork), "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same daily gate as the cache cleaner and also needs GetGroupsUpdate to succeed. It
    ''' reloads stations for every group id in tblGroups, then updates stations and favorites. An
    ''' empty group table exits before those last two steps.
    ''' </summary>
    Private Sub BgwGroupUpdate_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwGroupUpdate.DoWork
        Try
            If Not ProgSettings.GetBoolean("UpdLst", False) Then Return
            If DateTime.UtcNow.Subtract(ProgSettings.GetDate("UpdLstTime", Date.MinValue)).TotalDays < 1 Then Return
            If Not GetGroupsUpdate() Then Return
            Using Dt As DataTable = dbdata.GetData("SELECT GroupId FROM tblGroups")
                If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then Exit Sub
                For I As Integer = 0 To Dt.Rows.Count - 1
                    StationListbyGroup(ColumnInt(Dt.Rows(I), "GroupId"), Nothing)
                Next
            End Using
            UpdateStations(Nothing)
            modTS.RefreshRadioBrowserFavorites()
        Catch ex As Exception
            Logging.DumpStringTofile(ex, NameOf(BgwGroupUpdate_DoWork), "")
        End Try
    End Sub

    ''' <summary>
    ''' DoWork catches its own exceptions, so e.Error is normally empty; the station menus are
    ''' reloaded either way.
    ''' </summary>
    Private Sub BgwGroupUpdate_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgwGroupUpdate.RunWorkerCompleted
        If e.Error IsNot Nothing Then Logging.WriteLine("BgwGroupUpdate: " & e.Error.ToString)
        LoadStationMenus()
    End Sub

    Private Async Sub MnuConfigStreamtoRefresh_Click(sender As Object, e As EventArgs) Handles MnuConfigStreamtoRefresh.Click
        ' The item stays disabled during discovery, and Finally re-enables it even when discovery
        ' fails.
        MnuConfigStreamtoRefresh.Enabled = False
        Try
            ' Device items are collected first because disposing them while enumerating
            ' DropDownItems would change the collection mid-loop.
            Dim StreamToItems As New List(Of ToolStripItem)
            For Each Item As ToolStripItem In mnuConfig.DropDownItems
                If TypeOf Item.Tag Is ClsUpnpRenderer.UpnpDevice Then StreamToItems.Add(Item)
            Next
            For Each Item As ToolStripItem In StreamToItems
                DisposeMenuItem(Item, mnuConfig.DropDownItems)
            Next
            LastDiscoveredRenderers.Clear()
            ClsUpnpRenderer.UserAgent = $"{VersionX(True)} UPnP/1.0"
            Upnp.Clear()
            Await Upnp.DiscoverAsync(4000)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "MnuConfigStreamtoRefresh", "")
        Finally
            MnuConfigStreamtoRefresh.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' A device is added when its MainUuid matches one in LastDiscoveredRenderers or when it is the
    ''' current cast device. HasRendererItem prevents a second entry for the same MainUuid.
    ''' </summary>
    Private Async Sub AddRendererMenuItem(Device As ClsUpnpRenderer.UpnpDevice)
        Try
            Dim ItemName As String = Nothing
            Dim IsAlreadyDiscovered = Await Task.Run(Function() LastDiscoveredRenderers.Any(Function(dev As ClsUpnpRenderer.UpnpDevice) ClsUpnpRenderer.MainUuid(dev) = ClsUpnpRenderer.MainUuid(Device)))
            If IsAlreadyDiscovered OrElse CastDevice Is Device Then
                ItemName = "mnuConfigStreamTo_" & Device.Usn
                If HasRendererItem(ClsUpnpRenderer.MainUuid(Device)) Then Exit Sub
                Dim CastItem As New ToolStripMenuItem With {.Name = ItemName, .Tag = Device, .Text = Device.DisplayName, .ToolTipText = Device.FriendlyName}
                CastItem.Checked = (CastDevice Is Device)
                mnuConfig.DropDownItems.Add(CastItem)
                AddHandler CastItem.Click, AddressOf MnuConfigStream_click
                DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(FormTheme))
                ' The icon is fetched after the item is already in the menu. IsDisposed is checked
                ' because a refresh can dispose the item while the download is awaited.
                If Device.IconUrl.Length = 0 Then Exit Sub
                Dim ImgBytes = Await GeneralClient.GetByteArrayAsync(Device.IconUrl)
                Dim Img = DecodeImageBytes(ImgBytes)
                If Img IsNot Nothing AndAlso Not CastItem.IsDisposed Then CastItem.Image = Img
            Else
                ' Otherwise it awaits once, re-checks both the menu and the discovered list, and
                ' calls itself again with the same device.
                If HasRendererItem(ClsUpnpRenderer.MainUuid(Device)) Then Exit Sub
                Dim NewDevice = Await Task.Run(Function() Device)
                If NewDevice Is Nothing OrElse HasRendererItem(ClsUpnpRenderer.MainUuid(NewDevice)) OrElse LastDiscoveredRenderers.Any(Function(dev As ClsUpnpRenderer.UpnpDevice) ClsUpnpRenderer.MainUuid(dev) = ClsUpnpRenderer.MainUuid(NewDevice)) Then Exit Sub
                Me.AddRendererMenuItem(NewDevice)
            End If
        Catch ex As Exception
            Logging.WriteLine("AddRendererMenuItem: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CastTrackPollInFlight stops overlapping polls. Device is kept so a result that arrives after
    ''' the cast target changed is thrown away.
    ''' </summary>
    Private Async Sub PollCastTrack()
        If CastDevice Is Nothing OrElse CastTrackPollInFlight Then Exit Sub
        CastTrackPollInFlight = True
        Dim Device = CastDevice
        Try
            Dim Info As ClsUpnpRenderer.RendererTrackInfo = Await Task.Run(Function() Upnp.GetTrackInfo(Device))
            If Info Is Nothing OrElse CastDevice IsNot Device Then Exit Sub
            CastTrackRaw = Info.Raw.ToArray
            ' The title is updated only when it is non-empty and differs from the last cast title,
            ' so repeated polls of the same track do not re-announce it.
            If Info.Title.Length > 0 AndAlso Info.Title <> CastTitle Then
                CastTitle = Info.Title
                Streaminfo.Title = Info.Title
                ShowNewTitle(Info.Title, Info.Title)
            End If
        Catch ex As Exception
            Logging.WriteLine("PollCastTrack: " & ex.Message)
        Finally
            CastTrackPollInFlight = False
        End Try
    End Sub

#End Region

End Class
