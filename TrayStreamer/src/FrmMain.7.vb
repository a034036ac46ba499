' Runs the tray radio player's main window. At startup it loads the BASS decoder and encoder
' plugins and builds the favourites, last-played and sound-device menus from two databases: dbdata
' holds library stations and dbuser holds the user's links and history. Playing a station goes
' through StreamStart, which stops the current stream, loads the station row, selects the output
' device and hands URL opening and playlist resolving to BgwStreamStart; the worker's completion
' handler then reads tags, starts playback and records the start time. After that, TmrUpdate_Tick
' polls the channel on every tick to refresh the title, fade the window, catch dead streams and
' run hourly jobs, while TmrSetLabels_Tick fills the info window. StreamStop is the shared
' teardown path: it saves listened time, stops recording and frees BASS, and buttons, keys, timers
' and closing all call it.
Option Explicit On

Imports System.Data.SQLite
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports Un4seen.Bass
Imports BassTags = Un4seen.Bass.AddOn.Tags.BassTags
Imports Enc = Un4seen.Bass.AddOn.Enc
Imports EncOgg = Un4seen.Bass.AddOn.EncOgg.BassEnc_Ogg
Imports EncMp3 = Un4seen.Bass.AddOn.EncMp3.BassEnc_Mp3
Imports EncFlac = Un4seen.Bass.AddOn.EncFlac.BassEnc_Flac
Imports EncOpus = Un4seen.Bass.AddOn.EncOpus.BassEnc_Opus
Imports Flac = Un4seen.Bass.AddOn.Flac.BassFlac
Imports Opus = Un4seen.Bass.AddOn.Opus.BassOpus
Imports timers = System.Threading
Imports Tray_Streamer.modBass
Imports NamedPipes

Public Class FrmMain

    ''' <summary>
    ''' Handle of the current BASS stream, with 0 meaning none. StreamStop only tears down a
    ''' non-zero handle and then sets it back to 0. StreamStart zeroes it before starting the
    ''' worker, so the completion handler can treat 0 as a failed open.
    ''' </summary>
    Public iBbStream As Integer
    ''' <summary>
    ''' Set just before StreamStart when the output device changes during playback. The completion
    ''' handler then keeps the old dtPlayStart, so the clock and saved play time carry on across the
    ''' restart, and clears the flag again.
    ''' </summary>
    Public StreamRestart As Boolean = False
    Private tagInfo As Un4seen.Bass.AddOn.Tags.TAG_INFO
    Private tags As String()
    ''' <summary>
    ''' Both delegates are kept in fields because native BASS code keeps calling them after the
    ''' setup call returns. A delegate held only by a local variable could be garbage-collected
    ''' while the stream still uses it.
    ''' </summary>
    Dim _mySync As Un4seen.Bass.SYNCPROC
    Dim _myDownProc As Un4seen.Bass.DOWNLOADPROC
    ''' <summary>
    ''' Counts bytes MyRecording has written to RecFs. _recbuffer is reused between callbacks and
    ''' only ever grown.
    ''' </summary>
    Private _byteswritten As Integer = 0
    Private _recbuffer() As Byte
    Dim RecFs As FileStream 'Recording filestream
    ''' <summary>
    ''' True whenever no stream is running. StreamStop uses it to skip the UI reset on a second
    ''' call, and TmrUpdate only stops a dead channel while it is False.
    ''' </summary>
    Private StreamStopped As Boolean = True
    Private DeskBand As Integer = 0
    ''' <summary>
    ''' Counts TmrUpdate ticks since the window was shown or touched. Once it reaches 50, the
    ''' fade-out starts.
    ''' </summary>
    Private iShowTimer As Integer = 0
    ''' <summary>
    ''' Counts ticks only while the channel reports playing. Title changes are allowed once it
    ''' passes tmrLastChg by more than 20.
    ''' </summary>
    Private tmrStreamStart As Long = 0 'Ticks counter while streaming
    Private tmrLastChg As Long = 0 'Last title change
    Private tmrUpdParSec As Integer = 0 'Parent window update each 10 seconds tick
    Private dtPlayStart As Date 'Date time starttime of the stream
    ''' <summary>
    ''' Becomes True on the first Shown event. Until then the favourites load may autostart the last
    ''' station, the volume trackbar writes the BASS volume directly, and SavePlayTime skips
    ''' reloading the menus.
    ''' </summary>
    Private bLoaded As Boolean = False 'Hide Form on position
    Private bMoveLeft As Boolean = True 'which way to tick the title
    Public bShowinfo As Boolean = False
    Private mnuFavoStation As ToolStripMenuItem
    Private LastPlayedStation As ToolStripMenuItem
    ''' <summary>
    ''' Pixels the title label moves per tick in every ticker mode.
    ''' </summary>
    Private Const TickStep = 2.0F
    ''' <summary>
    ''' True makes the prev/next buttons walk the favourites sorted by name. False makes them walk
    ''' the last-played list in most-recent-first order.
    ''' </summary>
    Private TableFavorites As Boolean = True
    Private ReadOnly CueSheet As ClsCueSheet = New ClsCueSheet
    Private WithEvents PipeServer As NamedPipes.Server
    Private PipeServerId As Integer

    ''' <summary>
    ''' While bWait is set, the bounce ticker holds still for 31 ticks (iWait counts 0..30) each
    ''' time the label reaches an end.
    ''' </summary>
    Private bWait As Boolean = False
    Private iWait As Integer = 0
    ''' <summary>
    ''' Counts every TmrUpdate tick, playing or not. It stands in as the title-change clock when no
    ''' stream is playing, in StreamStop and TbVolume_ValueChanged.
    ''' </summary>
    Private tmrTick As ULong = 0
    ''' <summary>
    ''' Incremented by TmrSetLabels_Tick. TmrUpdate_Tick runs its ten-tick jobs once this reaches 10
    ''' and then zeroes it.
    ''' </summary>
    Private tmrTickTenS As Integer = 0
    ''' <summary>
    ''' TickerWhere holds the title's scroll position saved on the first volume change. VolumeSet
    ''' stays True until TmrUpdate restores the song title, so the position is saved only once per
    ''' volume burst.
    ''' </summary>
    Private TickerWhere As Integer
    Private VolumeSet As Boolean = False
    ''' <summary>
    ''' LastHour drives the hourly jobs in TmrUpdate_Tick. LastMinut drives reopening the log every
    ''' five minutes.
    ''' </summary>
    Private LastHour As Integer = 0
    Private LastMinut As Integer = 0
    ''' <summary>
    ''' IsStalled marks a channel found stalled. IsStalledTick counts the ticks since then, and more
    ''' than 100 ticks leads to StreamStop.
    ''' </summary>
    Private IsStalled As Boolean = False
    Private IsStalledTick As Integer = 0

    Private LabelSize As SizeF

#Region "One time functions"
    ''' <summary>
    ''' The dark-mode helper sees every window message first and re-reads the user theme each time,
    ''' so a theme switch applies without a restart. Any exception it throws is swallowed so that
    ''' MyBase.WndProc always runs and normal message handling never breaks.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        'dark mode
        Try
            Dim t As Integer = modTS.GetUserTheme()
            DarkMode.WndProc(Me, m, t)
        Catch ex As Exception

        End Try

        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Startup order matters here. It first checks the write probe and the database, then loads
    ''' plugins, then reads settings and builds the UI, and starts the background workers last. Each
    ''' fatal failure ends the process with End straight away, so later steps may assume every
    ''' earlier one succeeded.
    ''' </summary>
    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strTmp As String

        'Check authority in current location
        Try
            ' Creating and deleting a probe file in the program folder proves the folder is
            ' writable. If the create throws, or the file is missing afterwards, a message is
            ' shown and the process ends before any database or audio work.
            File.Create(IO.Path.Combine(Application.StartupPath, "test")).Dispose()
            If File.Exists(IO.Path.Combine(Application.StartupPath, "test")) Then
                File.Delete(IO.Path.Combine(Application.StartupPath, "test"))
            Else
                MessageBox.Show("Please, put me in a directory where I can write" & Environment.NewLine &
                                "Thanks in advantage, I'm now closing",
                                VersionX(False) & ": Directory write check",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End
            End If
        Catch ex As Exception
            MessageBox.Show("Something went wrong when trying to write to this directory" & Environment.NewLine &
                            ex.ToString & Environment.NewLine &
                            "Thanks in advantage, I'm now closing",
                            VersionX(False) & ": Directory write check ERROR",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            End
        End Try

        BETA = False 'Set to true if its a beta version
        Text = VersionX(False) 'Give our program its name
        VersionType = VersionEnum.demo 'Set internal version to demo for autoupdate
        Program_id = 25 'set the app id for autoupdate
        Logging.WriteLine("==Start==") 'add mark in debug writer
        ' When the database check fails, the program ends at once. Everything below may assume
        ' dbdata and dbuser are usable.
        If Not CheckDbOnStartup() Then
            End
        End If

        Try
            Dim lstOldFiles As List(Of String)
            lstOldFiles = New List(Of String)
            ' Old group files are only offered for import when tblGroups is still empty, so an
            ' install that already has groups is never asked again. Any error here is only logged
            ' and startup continues.
            lstOldFiles = CheckFiles()
            If lstOldFiles.Count > 0 Then
                'Old files found, need to import them
                If CInt(dbdata.GetValue("SELECT count(GroupId) FROM tblGroups")) = 0 Then
                    If MessageBox.Show("Old group file(s) found, you want to try to add them manualy", "Old group files.", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        FrmStations.FirstRunFoundOldFiles(lstOldFiles)
                    End If
                End If
            End If
            lstOldFiles = Nothing
        Catch ex As Exception
            Logging.WriteLine("FrmMain_load::OldFiles found: " & ex.ToString)
        End Try

        Try
            strTmp = ""

            'Load the AAC plugin
            Bass.BASS_PluginLoad("bass_aac.dll")
            ' Each plugin load is checked only for BASS_ERROR_FILEOPEN, meaning the DLL could not
            ' be opened. Other error codes pass silently. The messages build up in strTmp, so one
            ' dialog lists every missing decoder and encoder.
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bass_aac.dll, there will be no AAC playback"
                Logging.WriteLine(("AAC: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            'Load the FLAC plugin
            Bass.BASS_PluginLoad("bassflac.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassflac.dll, there will be no FLAC playback"
                Logging.WriteLine(("FLAC: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            'Load the Opus plugin
            Bass.BASS_PluginLoad("bassopus.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassopus.dll, there will be no OPUS playback"
                Logging.WriteLine(("OPUS: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            'Load the encoder library
            Bass.BASS_PluginLoad("bassenc.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassenc.dll, there will be no encoder support"
                Logging.WriteLine(("ENC: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            Bass.BASS_PluginLoad("bassenc_MP3.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassenc_mp3.dll, there will be no mp3 encoder support"
                Logging.WriteLine(("ENC_MP3: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            Bass.BASS_PluginLoad("bassenc_flac.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassenc_flac.dll, there will be no FLAC encoder support"
                Logging.WriteLine(("ENC_FLAC: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            Bass.BASS_PluginLoad("bassenc_opus.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassenc_opus.dll, there will be no OPUS encoder support"
                Logging.WriteLine(("ENC_OPUS: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            Bass.BASS_PluginLoad("bassenc_ogg.dll")
            If Bass.BASS_ErrorGetCode = BASSError.BASS_ERROR_FILEOPEN Then
                strTmp &= Environment.NewLine & "Can't load bassenc_ogg.dll, there will be no OGG encoder support"
                Logging.WriteLine(("ENC_OGG: " & BassErrorString(Bass.BASS_ErrorGetCode)))
            End If

            ' If anything failed to load, the list is written to the log and the user chooses. OK
            ' carries on without those formats, and Cancel ends the program.
            If strTmp <> "" Then
                Logging.DumpStringTofile(New Exception, strTmp)


                If MessageBox.Show("Some of the decoders/encoders aren't loading, read further wich one:" & strTmp & Environment.NewLine & "Cancel will END this program session!!",
                               "Plugin loading failed", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = DialogResult.Cancel Then
                    End
                End If
            End If

            ' Assigned once here, before any stream exists. BgwStreamStart passes this delegate to
            ' every StreamCreateURL call so that downloaded bytes reach MyRecording. RecordStop
            ' sets it to Nothing.
            _myDownProc = AddressOf MyRecording
        Catch ex As Exception
            MessageBox.Show("GoT Problems: " + Environment.NewLine + ex.ToString + Environment.NewLine +
                            modBass.BassErrorString(Bass.BASS_ErrorGetCode),
                            "BASS.net error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Logging.DumpStringTofile(ex, BassErrorString(Bass.BASS_ErrorGetCode))
            End
        End Try

        ' The launch counter is raised and stored now, and written again with the other settings
        ' in FrmMain_FormClosing.
        Use = ProgSettings.GetValue("Use") + 1
        ProgSettings.SetValue("Use", Use)
        Try
            tbVolume.Value = CInt(UserSettings.GetValue("Volume")) 'Load last set volume
            With ProgSettings
                ' A stored value equal to the default date at midnight means the time was never
                ' set. It is set to now so that the update intervals in CheckForUpdates and in the
                ' background workers start counting from the first run instead of firing at once.
                If .GetValue("UpdProgTime") = CDate("#12:00:00 AM#") Then
                    .SetValue("UpdProgTime", DateTime.UtcNow)
                End If
                If .GetValue("UpdLstTime") = CDate("#12:00:00 AM#") Then
                    .SetValue("UpdLstTime", DateTime.UtcNow)
                End If
            End With
            lblTitle.Text = "Loading..."
        Catch ex As Exception
            MessageBox.Show("GoT Problems: " + Environment.NewLine + ex.ToString,
                            "Loading error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            End
        End Try

        ' PbIbTime_Paint draws the time text itself. lblTime stays hidden and only supplies the
        ' text, font, size and position.
        PbIbTime.BackColor = BackColor
        lblTime.Visible = False
        TmrSetLabels.Enabled = True

        'Named pipes server
        Me.PipeServer = New NamedPipes.Server("TrayStreamer" & VersionX(True)) With {.SetServers = 2, .SetSecurityToken = "<pipe-security-token>"}

        'Start popup and send info
        FrmPopupWindow.Show()
        ' Clipping the form to a rounded rectangle with corner radius 25 gives the window its
        ' rounded shape.
        Region = New Region(RoundedRectangle(ClientRectangle, 25))
        With NotifyIcon1
            If UserSettings.GetValue("Icon") = 1 Then
                'Use other bg
                .Icon = My.Resources.radio_o32
            Else
                .Icon = My.Resources.radio_bg32
            End If
            .Visible = True
            .Text = VersionX(False)
        End With

        btnNext.BackColor = BackColor
        btnPlay.BackColor = BackColor
        btnPrev.BackColor = BackColor
        btnStop.BackColor = BackColor
        btnRecord.BackColor = BackColor

        ' With a fresh dbdata, the station ids that the user's last-played and favourites tables
        ' point to are copied into tblStations. Rows that already exist are skipped. Ids of 0 or
        ' less are filtered out because they stand for favourites links, not library stations.
        If IsDbDataNew Then
            'first time running, or installed in another version folder
            'or deleted lastest db from "user\data\data.sqlite"
            dbdata.InsertOrIgnore("tblStations", dbuser.GetData("Select StationId from tblLastPlayed where StationId >0 and StationId<>''"))
            dbdata.InsertOrIgnore("tblStations", dbuser.GetData("Select StationId from tblFavoritesLink where StationId >0 and StationId<>''"))
        End If

        tmrUpdate.Enabled = True

        'Do this last so the backgroundworkers won't interfere
        CheckForUpdates(True)

        ' Built after BASS has been set up so that BASS_GetDeviceInfo can list the output devices.
        UpdateSoundDevicesMenu()


    End Sub
    ''' <summary>
    ''' The form has to be shown once for loading to finish, and it is then hidden on that first
    ''' Shown event. Setting bLoaded here marks the end of startup for the other handlers.
    ''' </summary>
    Private Sub FrmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If bLoaded = False Then 'hide form after it's loaded
            Me.Hide()
            bLoaded = True
        End If
    End Sub
    ''' <summary>
    ''' On closing, the deskband first gets a "stopped" title while the pipe is still open, then the
    ''' pipe is closed. StreamStop runs before BASS_Free so play time is saved and recording stopped
    ''' while the channel still exists.
    ''' </summary>
    Private Sub FrmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'Program cloasing
        PipeServer.SendMessage(PipeServerId, "UpdateDeskBand=Tray Streamer=stopped")
        PipeServer.StopServer()
        StreamStop()
        Bass.BASS_Free()
        Dim oUserSetting As ClsMySettings = UserSettings

        Try 'Start with Windows
            ' The Run registry value is written or removed on every close to match StartLogin.
            ' DeleteValue with False does not throw when the value is absent.
            If oUserSetting.GetValue("StartLogin") Then
                My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True).SetValue("Tray Streamer", Application.ExecutablePath)
            Else
                My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue("Tray Streamer", False)
            End If
        Catch ex2 As Exception
            MsgBox("SETT_START_ERR: " & ex2.Message) 'Problem with setting of registry for startup (critical if error)
        End Try

        ' The trackbar value (0-100) is saved so that the next launch sets it back in
        ' FrmMain_Load.
        oUserSetting.SetValue("Volume", tbVolume.Value) 'Save Volume set
        oUserSetting = Nothing

        With ProgSettings 'Save Used setting
            .SetValue("Use", Use)
            'Done with Used setting
            .Save()
        End With

        UserSettings.Save()

        Logging.WriteLine("==Stop==")
        Logging.Close()

    End Sub
#End Region

#Region "Form Keys/Mouse movement Handling"
    ''' <summary>
    ''' Each time the window becomes visible it is moved into the screen corner next to the taskbar,
    ''' with a 10 px margin. Example for a bottom taskbar: working area 1920x1040 and form 300x150
    ''' gives (1920-300-10, 1040-150-10) = (1610, 880). A left taskbar shifts x by the taskbar
    ''' rectangle's width instead.
    ''' </summary>
    Private Sub FrmMain_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        Dim rictTask As Rectangle
        rictTask = New Rectangle
        Dim StepFiveOut As Short = 10
        Dim rViewWindow As Integer

        'Reset window location
        If Me.Visible Then
            TaskBar.GetPosition(rictTask, Me.Handle)

            Select Case TaskBar.GetLocation
                Case TaskBar.GtLocation.Bottom
                    rViewWindow = My.Computer.Screen.WorkingArea.Height - Me.Height - StepFiveOut
                    Me.Location = New System.Drawing.Point(My.Computer.Screen.WorkingArea.Width - Me.Width - StepFiveOut, rViewWindow)
                Case TaskBar.GtLocation.Top
                    rViewWindow = -1 * rictTask.Height + StepFiveOut
                    Me.Location = New System.Drawing.Point(My.Computer.Screen.WorkingArea.Width - Me.Width - StepFiveOut, rViewWindow)
                Case TaskBar.GtLocation.Left
                    Me.Location = New System.Drawing.Point(rictTask.Width + StepFiveOut, My.Computer.Screen.WorkingArea.Height - Me.Height - StepFiveOut)
                Case TaskBar.GtLocation.Right
                    Me.Location = New System.Drawing.Point(My.Computer.Screen.WorkingArea.Width - Me.Width - StepFiveOut, My.Computer.Screen.WorkingArea.Height - Me.Height - StepFiveOut)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Any mouse movement over the form restarts the fade-out countdown and restores full opacity.
    ''' </summary>
    Private Sub FrmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ResetFadeout()
    End Sub
    ''' <summary>
    ''' Every key goes through this one handler. Setting tbVolume.Value raises
    ''' TbVolume_ValueChanged, which applies the volume to BASS. Exceptions are only logged, so a
    ''' bad key never reaches the user.
    ''' </summary>
    Private Sub FrmMain_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        'Main keyboard handling
        Try
            Select Case e.KeyChar.ToString.ToLower
                Case "x"
                    ' Starts, or restarts, the current station. StreamStart first stops any
                    ' running stream.
                    StreamStart(Station.StationId) 'start/continue selected stream
                Case "v"
                    StreamStop() 'Stop current stream
                Case "z" 'Previous station
                    If btnPrev.Enabled Then
                        BtnPrev_Click(btnPrev, e)
                    End If
                Case "b" 'next station
                    If btnNext.Enabled Then
                        BtnNext_Click(btnNext, e)
                    End If
                Case "r"
                    If btnRecord.Enabled Then
                        ' Passing Me as sender sends the call down the toggle path in
                        ' BtnRecord_CheckedChanged, not the button-release path.
                        BtnRecord_CheckedChanged(Me, e)
                    End If

                Case "0"
                    tbVolume.Value = 0
                Case "1"
                    tbVolume.Value = 10
                Case "2"
                    tbVolume.Value = 20
                Case "3"
                    tbVolume.Value = 30
                Case "4"
                    tbVolume.Value = 40
                Case "5"
                    tbVolume.Value = 50
                Case "6"
                    tbVolume.Value = 60
                Case "7"
                    tbVolume.Value = 70
                Case "8"
                    tbVolume.Value = 80
                Case "9"
                    tbVolume.Value = 90
                Case "*"
                    tbVolume.Value = 100
                Case "+"
                    ' The +/- steps are bounded to 0..100 because setting a TrackBar value outside
                    ' its range throws.
                    If tbVolume.Value < 100 Then
                        tbVolume.Value += 1
                    End If
                Case "-"
                    If tbVolume.Value > 0 Then
                        tbVolume.Value -= 1
                    End If
                Case Chr(16).ToString 'CTRL + p 'Configuration window
                    MnuConfig_Click(Me, e)
                Case Chr(11).ToString 'CTRL + k 'Visualisations
                    FrmVisuals.Show()
                Case "/"
                    If tbVolume.Value = 100 Then
                        Exit Sub
                    End If
                    'make sure that int / 10 is a real round one
                    tbVolume.Value = CInt(CInt((tbVolume.Value / 10).ToString.Substring(0, 1)) * 10 + 5)
            End Select
        Catch ex As Exception
            Logging.WriteLine("FrmMain_KeyPress: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Station Controls"
    ''' <summary>
    ''' Rebuilds both station menus, last-played first because that may pick the current Station,
    ''' then favourites. It then makes favourites the prev/next source and recomputes the buttons.
    ''' The placeholder item with Tag 0 makes sure mnuFavoStation is never Nothing, and
    ''' MnuStations_Click ignores tag 0.
    ''' </summary>
    Public Sub LoadStationMenus()

        LoadMenuLastPlayed()
        LoadMenuFavorites()
        TableFavorites = True
        SetPrevNextTooltip()
        If mnuFavoStation Is Nothing Then
            mnuFavoStation = New ToolStripMenuItem With {
            .Name = "mnuFavoX_" + 0.ToString,
            .Tag = 0}
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the favourites part of the Stations menu from GetFavorites, sorted by name. Each
    ''' row becomes a clickable item whose Tag is the station id. The add/remove entry is disabled
    ''' while the rebuild runs so it cannot open the station editor on a half-built menu.
    ''' </summary>
    Private Sub LoadMenuFavorites()
        'load/but favotires menu
        Dim iStationId As Integer
        Dim mnuSubmenu As ToolStripMenuItem

        mnuStationsAddRem.Enabled = False

        'clear dynamic menu items
        While mnuStations.DropDownItems.Count > 2
            mnuStations.DropDownItems.RemoveAt(2)
        End While

        Try

            Using dv As New DataView(GetFavorites(dbuser))
                If dv Is Nothing OrElse dv.Count = 0 Then Exit Try
                dv.Sort = "StationName ASC"
                For i As Integer = 0 To dv.Count - 1
                    'Check if link table is a shoutcast or own list

                    Try
                        ' Station id rule used throughout this form: a positive StationId is a
                        ' library station in dbdata, and anything else is the negated
                        ' favourites-link id. For example, link row Id 7 with no StationId becomes
                        ' station -7.
                        If IsNumeric(dv(i)("StationId")) AndAlso dv(i)("StationId") > 0 Then
                            iStationId = CInt(dv(i)("StationId"))
                        Else
                            iStationId = CInt(dv(i)("Id") * -1)
                        End If

                        ' A row without a name gets no menu item. A failing row is logged and
                        ' skipped without stopping the loop.
                        If Not String.IsNullOrEmpty(dv(i)("StationName").ToString) Then

                            mnuSubmenu = New ToolStripMenuItem With {
                                                                .Name = "mnuFavoX_" + i.ToString,
                                                                .Tag = iStationId,
                                                                .Text = dv(i)("StationName").ToString,
                                                                .Visible = True,
                                                                .ToolTipText = "Time Listened: " & Clock(CLng(dv(i)("PlayTime")), True, True),
                                                                .Checked = (iStationId = CInt(UserSettings.GetValue("LastFavo")) OrElse iStationId = Station.StationId),
                                                                .Enabled = (dv(i)("StationState") = 1 Or UserSettings.GetValue("StationState") = 0)
                                                                        }
                            mnuStations.DropDownItems.Add(mnuSubmenu)
                            AddHandler mnuSubmenu.Click, AddressOf MnuStations_Click
                            ' Only stations with state 1 can become the current Station. They do
                            ' so only when nothing is playing or when it is already the current
                            ' id, so a rebuild during playback never switches the shown station.
                            If dv(i)("StationState") = 1 Then
                                If iStationId = UserSettings.GetValue("LastFavo") OrElse iStationId = Station.StationId Then
                                    If iBbStream = 0 OrElse Station.StationId = iStationId Then
                                        Station.StationId = iStationId
                                        Station.Name = dv(i)("StationName").ToString
                                        Station.StreamUrl = dv(i)("sUrl").ToString
                                        Streaminfo.StreamUrl = Station.StreamUrl
                                        Streaminfo.Station = Station.Name
                                        lblTitle.Text = Station.Name
                                        mnuFavoStation = mnuSubmenu
                                    End If
                                    ' Autoplay of the last favourite happens only during startup
                                    ' (bLoaded False), so later menu rebuilds never start a
                                    ' stream.
                                    If Convert.ToBoolean(UserSettings.GetValue("PlayLast")) And Not bLoaded Then
                                        'Autostart of last station!!
                                        StreamStart(iStationId)
                                    End If
                                End If
                            End If
                        End If

                    Catch ex2 As Exception
                        Logging.WriteLine("LoadStationMenus: Station with id #" & dv(i)("StationId").ToString & " not found")
                    End Try
                Next
            End Using
        Catch ex As Exception
            Logging.WriteLine("LoadStationMenus: " & ex.ToString)
        End Try
        mnuStationsAddRem.Enabled = True
    End Sub
    ''' <summary>
    ''' Rebuilds the last-played submenu from tblLastPlayed, newest first, showing at most the
    ''' LastPlayedList setting. Each entry gets the full station data through GetAllStationData, and
    ''' entries with no data or no name are left out.
    ''' </summary>
    Private Sub LoadMenuLastPlayed()
        'Load lastplayed menu
        mnuStationsAddRem.Enabled = False

        Try
            mnuLastPlayed.DropDownItems.Clear()
            ' Ordering by LastPlayTime descending puts the most recent station at item 0.
            ' LastPlayUpdate relies on that to skip needless rewrites.
            Using dv As DataTable = dbuser.GetData("SELECT * FROM tblLastPlayed ORDER BY LastPlayTime DESC LIMIT " & CInt(UserSettings.GetValue("LastPlayedList")))
                If dv.Rows.Count = 0 Then Exit Try

                Dim mnuSubmenu As ToolStripMenuItem
                Dim dt As DataTable

                For i As Integer = 0 To dv.Rows.Count - 1
                    'When loadstatio menus first time, check on minimal error
                    Try

                        dt = GetAllStationData(CInt(dv.Rows(i)("StationId")))
                        If dt Is Nothing Then Continue For
                        ' With no current station yet, the newest entry becomes the current one so
                        ' the play button has something to start.
                        If i = 0 AndAlso Station.StationId = 0 Then
                            'set first record as station, if not autostart on set

                            Station.StationId = CInt(dt.Rows(0)("StationId"))
                            Station.Name = dt.Rows(0)("StationName").ToString
                            Station.StreamUrl = dt.Rows(0)("sUrl").ToString
                            Streaminfo.StreamUrl = Station.StreamUrl
                            Streaminfo.Station = Station.Name
                            lblTitle.Text = Station.Name

                        End If

                        'Reason for this try/catch
                        'Check on no stationname available
                        If Not String.IsNullOrEmpty(dt.Rows(0)("StationName").ToString) Then
                            mnuSubmenu = New ToolStripMenuItem With {
                                                                        .Name = "mnuLastPlayX_" + i.ToString,
                                                                        .Tag = dt.Rows(0)("StationId"),
                                                                        .Text = dt.Rows(0)("StationName").ToString,
                                                                        .Visible = True,
                                                                        .ToolTipText = "Time Listened: " & Clock(CLng(dt.Rows(0)("PlayTime")), True, True),
                                                                        .Enabled = CBool(dt.Rows(0)("StationState")) Or UserSettings.GetValue("StationState") = False
                                                                        }
                            mnuLastPlayed.DropDownItems.Add(mnuSubmenu)
                            AddHandler mnuSubmenu.Click, AddressOf MnuLastPlayed_Click
                        End If
                    Catch ex2 As Exception
                        Logging.WriteLine("LoadMenuLastPlayed Error:" & ex2.ToString)
                        ' When a row fails and its StationId is 0, that row is deleted from
                        ' tblLastPlayed so it cannot fail again on the next load.
                        If dv.Rows(i)("StationId") = 0 Then
                            'Delete this station
                            dbuser.Delete("tblLastPlayed", "StationId=" & dv.Rows(i)("StationId"))
                            Logging.WriteLine("Deleted #" & dv.Rows(i)("StationId") & " from tblLastPlayed")
                        End If
                    End Try
                Next
                dv.Dispose()
            End Using
        Catch ex As Exception
            Logging.WriteLine("LoadMenuLastPlayed: " & ex.ToString)
        End Try
        mnuStationsAddRem.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs when a stream starts. If the station is already at the top of the last-played menu,
    ''' nothing is rewritten. An empty menu throws on Item(0); that is ignored and the update goes
    ''' ahead.
    ''' </summary>
    Private Sub LastPlayUpdate(ByVal StationID As Integer)
        'Called when stream started
        'Check if streamtime is already the same, no need to rewrite if not necessary
        Try
            If StationID = CInt(mnuLastPlayed.DropDownItems.Item(0).Tag) Then Exit Sub
        Catch
            'Error, so ignore this
        End Try
        Try
            'Update the DB on the UI thread, as it may ask a question and rebuild the favourites menu
            UpdLastPlay(StationID)
            LoadMenuLastPlayed()
            UserSettings.Save()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "LastPlayUpdate error")
        End Try
    End Sub
    ''' <summary>
    ''' Records a play in two steps. The first stamps LastPlayTime on the source row of a link
    ''' station, or offers to add a much-played library station to favourites. The second inserts or
    ''' refreshes the station's row in tblLastPlayed. Each step has its own error handling, so a
    ''' failure in the first still updates the history.
    ''' </summary>
    Private Sub UpdLastPlay(ByVal StationId As Integer)
        Dim dt As DataTable
        Dim iStationId As Integer

        Try
            'Update/insert into lastplayed for stations not loaded from library but from shoutcast directory
            If StationId < 0 Then
                dt = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE id=" & (StationId * -1) & " LIMIT 1")
                If dt.Rows.Count > 0 Then
                    If IsNumeric(dt.Rows(0)("ShoutId")) Then
                        'Shoutcast list update
                        dbuser.Execute("UPDATE tblShoutCast SET LastPlayTime=" & ToUnix(DateTime.UtcNow) & " WHERE ShoutId=" & dt.Rows(0)("ShoutId"))
                    ElseIf IsNumeric(dt.Rows(0)("FavId")) Then
                        'Own list
                        dbuser.Execute("UPDATE tblFavoritesStations SET LastPlayTime=" & ToUnix(DateTime.UtcNow) & " WHERE FavId=" & dt.Rows(0)("FavId"))
                    End If
                    'update info storage
                    UserSettings.SetValue("LastFavo", StationId)

                End If
            Else
                'Stream playout for a day? Add to favorites?
                If Not IsFavorite(StationId) Then
                    'check on playtime in the list (ask to add to my favorites)
                    If CDbl(GetStationData(StationId, StationDataWhat.PlayTime)) > 86400 Then
                        If MessageBox.Show("Tray Streamer has detected that you listened to " & GetStationData(StationId, StationDataWhat.Name) & " for more then a day, would you like to add it to your favorites?", "Tray Streamer: Add to your favorites?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            'Yes, so we have to add it to the collection and update the menu
                            iStationId = dbuser.Insert("tblFavoritesLink",
                                       "'StationId','InsertTime'",
                                       New Dictionary(Of Integer, List(Of String)) From {
                                           {0, New List(Of String) From {
                                           CStr(StationId),
                                           CStr(ToUnix(DateTime.UtcNow))}}})
                            UserSettings.SetValue("LastFavo", (iStationId * -1))
                            LoadMenuFavorites()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logging.WriteLine("UpdLastPlay::Playtime: " & ex.ToString)
        End Try

        'Test if its already in the list
        Try
            ' An InsertTime greater than 0 means a history row already exists, so only its
            ' LastPlayTime is refreshed. Otherwise a new row gets the current Unix time for both
            ' columns.
            If dbuser.GetValue("SELECT InsertTime FROM tblLastPlayed WHERE StationId=" & StationId) > 0 Then
                'Already there
                dbuser.Execute("UPDATE tblLastPlayed SET LastPlayTime=" & ToUnix(DateTime.UtcNow) & " WHERE StationId=" & StationId & ";")
            Else
                dbuser.Execute("INSERT INTO tblLastPlayed ('StationId','InsertTime','LastPlayTime') VALUES (" & StationId & "," & ToUnix(DateTime.UtcNow) & "," & ToUnix(DateTime.UtcNow) & ");")
            End If
        Catch ex As Exception
            Logging.WriteLine("UpdLastPlay::tblLastPlayed: " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Restarts the five-second fade countdown in TmrUpdate_Tick and makes the window fully opaque.
    ''' </summary>
    Private Sub ResetFadeout()
        iShowTimer = 0
        Me.Opacity = 1
    End Sub
    ''' <summary>
    ''' Stops either kind of recording. A direct file capture (RecFs, filled by MyRecording) is
    ''' flushed and closed. Otherwise the BASS encoder on the current channel is stopped. Any open
    ''' CUE sheet is closed in both cases.
    ''' </summary>
    Private Sub RecordStop()

        'Stop Streamrecorder
        If Not RecFs Is Nothing Then
            _myDownProc = Nothing
            RecFs.Flush()
            RecFs.Close()
            RecFs.Dispose()
            RecFs = Nothing
        Else
            Try
                Enc.BassEnc.BASS_Encode_Stop(iBbStream)
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "RecordStop")
            End Try
        End If
        ' The CUE sheet closes on every stop, including the hourly split in TmrUpdate_Tick, which
        ' then starts a fresh sheet for the new file.
        CueSheet.StopCUE()

        'Set button as recording is stopped
        If btnRecord.Enabled Then
            btnRecord.BackgroundImage = My.Resources.record_black_symbol 'stop sign, recording   big red sign
        End If
    End Sub
    ''' <summary>
    ''' Adds the seconds since dtPlayStart to the station's stored PlayTime. For example, 3600
    ''' stored plus a 125 s session gives 3725. Sessions shorter than one second and the "no
    ''' station" id 0 are skipped.
    ''' </summary>
    Private Sub SavePlayTime()
        'Saving playtime
        If Station.StationId = 0 Then Exit Sub
        Dim iTime As Integer = CInt(Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Second, dtPlayStart, Date.Now))
        Dim iPT As Integer

        If iTime < 1 Then Exit Sub
        'Add the time streamed to the current stream time

        Try
            ' Library stations (positive id) keep their total in dbdata.tblStations. Link stations
            ' (negative id) keep it in dbuser, in tblShoutCast or tblFavoritesStations, depending
            ' on which key the link row holds.
            If Station.StationId > 0 Then
                'Saving station playtime by normal stations in the 'dbdata' library
                iPT = CInt(dbdata.GetValue("Select PlayTime FROM tblStations WHERE StationId=" & Station.StationId))
                dbdata.Execute("UPDATE tblStations Set PlayTime=" & iPT + iTime & " WHERE StationId=" & Station.StationId)
            Else

                'Saving station plaptime by a shoutcast station from the shoutlist directory or from backup
                Dim dt As DataTable = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE id=" & (Station.StationId * -1) & " LIMIT 1")
                If dt.Rows.Count = 0 Then Exit Try
                If IsNumeric(dt.Rows(0)("ShoutId")) Then
                    'Shoutcast list
                    iPT = CInt(dbuser.GetValue("SELECT PlayTime FROM tblShoutCast WHERE ShoutId=" & dt.Rows(0)("ShoutId")))
                    dbuser.Execute("UPDATE tblShoutCast SET PlayTime=" & iPT + iTime & " WHERE ShoutId=" & dt.Rows(0)("ShoutId"))
                ElseIf IsNumeric(dt.Rows(0)("FavId")) Then
                    'Own list
                    iPT = CInt(dbuser.GetValue("Select PlayTime FROM tblFavoritesStations WHERE FavId=" & dt.Rows(0)("FavId")))
                    dbuser.Execute("UPDATE tblFavoritesStations Set PlayTime=" & iPT + iTime & " WHERE FavId=" & dt.Rows(0)("FavId"))
                End If

            End If
        Catch ex As Exception
            Logging.WriteLine("SavePlayTime Error: " & ex.ToString)
        End Try

        ' The menus are reloaded so the "Time Listened" tooltips show the new total. This is
        ' skipped during startup, when the menus are still being built.
        If bLoaded Then LoadStationMenus()

    End Sub
    Public Sub StreamStop()
        ' Any stream handle, in any state including stopped, gets the full teardown.
        If iBbStream <> 0 Then
            ' Play time is saved first, while Station and dtPlayStart still describe the stream
            ' that is ending. Recording is stopped before the stream is freed because the encoder
            ' is attached to that channel.
            SavePlayTime()
            RecordStop()

            'free the stream
            Bass.BASS_StreamFree(iBbStream)
            'Kill Bass
            Bass.BASS_Free()

            ' Polls every 500 ms until BASS reports the handle as stopped. The UI thread blocks
            ' meanwhile.
            Do While Bass.BASS_ChannelIsActive(iBbStream) <> BASSActive.BASS_ACTIVE_STOPPED
                'Make sure that streaming is really stopped
                System.Threading.Thread.Sleep(500)
            Loop
        End If
        iBbStream = 0


        ' The rest only runs when a stream was actually running. A repeat call, or one with no
        ' station, just marks the state as stopped.
        If StreamStopped = True OrElse Station.StationId = 0 Then
            StreamStopped = True
            Exit Sub
        End If

        ' The station name replaces the song title only if more than 20 ticks have passed since
        ' the last title change. Otherwise the title stays until TmrUpdate swaps it.
        If Station.Name <> lblTitle.Text And tmrTick > tmrLastChg + 20 Then
            'If name changed and 20 sec passed after last change
            lblTitle.Text = Station.Name
            tmrLastChg = 0
            tmrTick = 0
        ElseIf Station.Name = lblTitle.Text Then
            'Name is the same, no changes again because 20 sec has still to pass
            tmrTick = 0
        End If

        ' The deskband message has the form "UpdateDeskBand=<title>=<status>".
        PipeServer.SendMessage(PipeServerId, "UpdateDeskBand=" & Station.Name & "=Stopped")

        SongTicker(True)

        SetNotifyIconText(NotifyIcon1, VersionX(False) & Environment.NewLine & Station.Name)

        ' All per-stream info is cleared so the info window and the next stream's tag parsing
        ' start empty.
        With Streaminfo
            'Empty stream info
            .BitRate = 0
            .ICY_ContentType = ""
            .ICY_Description = ""
            .ICY_Genre = ""
            .ICY_Metaint = 0
            .ICY_Server = ""
            .ICY_Website = ""
            .Title = ""
            .MetaBytes = 0
            .ReceivedBytes = 0
        End With

        tmrStreamStart = 0
        tmrLastChg = 0
        IsStalled = False
        IsStalledTick = 0

        ' When the info window is open, it keeps the URL but loses the live statistics.
        If bShowinfo Then
            With FrmStreamInfo
                .txtUrl.Text = Streaminfo.StreamUrl
                .lblStreamInfo.Text = ""
            End With
        End If


        tags = Nothing
        tagInfo = Nothing

        'Disable/Enable buttons
        btnStop.Enabled = False
        btnRecord.Checked = False
        btnPlay.Enabled = True
        btnPlay.Focus()

        StreamStopped = True

    End Sub
    ''' <summary>
    ''' Starts a station. The id is resolved, any running stream is stopped, the station row is
    ''' loaded into Station, the output device is selected, and URL opening is handed to
    ''' BgwStreamStart. Playback itself begins in BgwStreamStart_RunWorkerCompleted. The play button
    ''' stays disabled until success or failure re-enables it.
    ''' </summary>
    Public Sub StreamStart(ByVal Optional StationId As Integer = 0)
        Dim dt As DataTable

        'We do the best we can, stop the stream when it's running
        If StationId = 0 And Station.StationId <> 0 Then
            StationId = Station.StationId
        ElseIf StationId <> Station.StationId Then
            Station.StationId = StationId
        End If

        lblTime.Text = "Connecting"
        StreamStop()

        btnPlay.Enabled = False

        tmrStreamStart = 0
        lblTitle.Left = 0

        'Get the tables info from the user DB
        Try
            dt = New DataTable
            dt.Columns.Add("StationName")
            dt.Columns.Add("StationState")
            dt.Columns.Add("StationType")
            dt.Columns.Add("PlayTime")
            dt.Columns.Add("Restart")

            ' If GetAllStationData returns nothing or no rows, the start is aborted with a message
            ' and the play button is enabled again.
            dt = GetAllStationData(StationId)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                MessageBox.Show("No data for this station", "StreamStart Error #1")
                btnPlay.Enabled = True
                Exit Sub
            End If
            With Station
                .Name = CStr(dt.Rows(0)("StationName"))
                .StreamUrl = CStr(dt.Rows(0)("sUrl"))
                .Type = (CInt(dt.Rows(0)("StationType")))
                .PlayTime = CULng(dt.Rows(0)("PlayTime"))
                .InFavorites = IsFavorite(Station.StationId)
                .Restart = CBool(dt.Rows(0)("Restart"))
            End With
            dt.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "StreamStart Error #2")

            btnPlay.Enabled = True
            Exit Sub
        End Try
        Streaminfo.StreamUrl = Station.StreamUrl
        Streaminfo.Station = Station.Name

        ' Until tags arrive, the title reads "to <station>", which TmrUpdate later replaces.
        Streaminfo.Title = "to " & Streaminfo.Station
        lblTitle.Text = Streaminfo.Title

        ' SelectDevice gets the device name, the volume as 0.0-1.0 (trackbar/100), the pre-buffer
        ' converted from seconds to ms, the override flag and the proxy. If it fails, the start is
        ' aborted.
        If Not SelectDevice(CStr(UserSettings.GetValue("DeviceName")),
                            CSng(tbVolume.Value / 100),
                            CInt(UserSettings.GetValue("PreBuff") * 1000),
                            CBool(UserSettings.GetValue("PreBuffOverride")),
                            CStr(UserSettings.GetValue("Proxy"))) Then
            Application.DoEvents()
            btnPlay.Enabled = True
            Exit Sub
        End If
        Application.DoEvents()

        SongTicker()


        iBbStream = 0
        StreamStopped = False

        ' RunWorkerAsync throws while the worker is busy, so a running start is cancelled and
        ' messages are pumped until it finishes.
        If BgwStreamStart.IsBusy Then
            BgwStreamStart.CancelAsync()
            Do Until BgwStreamStart.IsBusy = False
                System.Threading.Thread.Sleep(5)
                Application.DoEvents()
            Loop
        End If

        BgwStreamStart.RunWorkerAsync()

    End Sub
    ''' <summary>
    ''' Runs on a worker thread. It resolves a .pls or .m3u playlist URL to its first entry, then
    ''' opens the stream and leaves the handle in iBbStream. A handle of 0 or e.Cancel tells the
    ''' completion handler that the start failed.
    ''' </summary>
    Private Sub BgwStreamStart_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgwStreamStart.DoWork
        If Streaminfo.StreamUrl Is Nothing Then Exit Sub

        'Check on playlist
        Try
            ' A URL counts as a playlist when ".pls" or ".m3u" appears anywhere in it,
            ' case-insensitively. Any other URL jumps straight to stream creation.
            If Not (Streaminfo.StreamUrl.ToLower.LastIndexOf(".pls") >= 0 OrElse Streaminfo.StreamUrl.ToLower.LastIndexOf(".m3u") >= 0) Then
                GoTo CreateStream
            End If
            Logging.WriteLine("--Playlist--")
            ' The temp file name is the text after the last "/", with any query removed. For
            ' example, "live.pls?sid=1" becomes "live.pls" in the temp folder.
            Dim strPLFile As String = IO.Path.Combine(IO.Path.GetTempPath, Streaminfo.StreamUrl.Substring(Streaminfo.StreamUrl.LastIndexOf("/") + 1))
            'Remove options behind ? if any
            If strPLFile.IndexOf("?") > -1 Then
                strPLFile = strPLFile.Substring(0, strPLFile.IndexOf("?"))
            End If


            Try
                If File.Exists(strPLFile) Then File.Delete(strPLFile)
                ' The download has a 100000 ms timeout and overwrites the file. The loop
                ' afterwards waits in 10 ms steps for the file to appear and exits early if the
                ' start was cancelled.
                My.Computer.Network.DownloadFile(Streaminfo.StreamUrl, strPLFile, "", "", False, 100_000, True)
                Do Until File.Exists(strPLFile)
                    System.Threading.Thread.Sleep(10)
                    If BgwStreamStart.CancellationPending Then
                        Exit Sub
                    End If
                Loop
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Playlist download fail")
                MessageBox.Show("Error when getting the stream:" & Environment.NewLine &
                                ex.Message,
                                "BgwStreamStart Error: pls download")
                iBbStream = 0
                e.Cancel = True
                Logging.WriteLine("--End Playlist--")
                Exit Sub
            End Try

            If BgwStreamStart.CancellationPending Then
                Exit Sub
            End If

            Dim oPlaylist As New ClsPlaylist
            Try
                'Got the playlist
                oPlaylist.LoadPlaylist(strPLFile)
                ' The first playlist entry replaces the URL. An empty playlist leaves the playlist
                ' URL itself to be opened by BASS.
                If oPlaylist.playlist.Count > 0 Then
                    Streaminfo.StreamUrl = oPlaylist.playlist.Item(0).Filepath
                    Logging.WriteLine("Loaded local playlist")
                End If
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Playlist creation fail")
                MessageBox.Show("Error when loading the stream:" & Environment.NewLine &
                                ex.ToString,
                                "BgwStreamStart Error: pls creation")
                iBbStream = 0
                e.Cancel = True
                Logging.WriteLine("--End Playlist--")
                Exit Sub
            End Try
            Logging.WriteLine("--End Playlist--")
        Catch
            'ignore
        End Try

CreateStream:
        If Not BgwStreamStart.CancellationPending Then
            'Start stream
            Try
                ' The FLAC and Opus plugins open URLs with those extensions (found after position
                ' 0). If they fail, or for any other URL, BASS's built-in opener is tried, which
                ' also covers formats handled by plugins loaded with BASS_PluginLoad.
                If Streaminfo.StreamUrl.ToLower.LastIndexOf(".flac") > 0 Then
                    iBbStream = Flac.BASS_FLAC_StreamCreateURL(Streaminfo.StreamUrl, 0, 0, _myDownProc, IntPtr.Zero)
                ElseIf Streaminfo.StreamUrl.ToLower.LastIndexOf(".opus") > 0 Then
                    iBbStream = Opus.BASS_OPUS_StreamCreateURL(Streaminfo.StreamUrl, 0, 0, _myDownProc, IntPtr.Zero)
                End If
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "StreamCreateUrl:" & Streaminfo.StreamUrl)
            End Try

            If iBbStream = 0 Then iBbStream = Bass.BASS_StreamCreateURL(Streaminfo.StreamUrl, 0, 0, _myDownProc, IntPtr.Zero)
        End If

    End Sub
    ''' <summary>
    ''' Runs after the worker finishes. A cancelled or failed open is cleaned up through StreamStop,
    ''' which resets the UI because StreamStart left StreamStopped False. A good handle gets its
    ''' metadata sync and tags, then starts playing.
    ''' </summary>
    Private Sub BgwStreamStart_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgwStreamStart.RunWorkerCompleted
        If e.Cancelled Or iBbStream = 0 Then
            'Stream is stopped by a click on the button or cancelled
            iBbStream = 0
            lblTime.Text = "00:00:00"
            StreamStop()
            Exit Sub
        End If

        'Streaming started, try to get the metadata for the show
        LastPlayUpdate(Station.StationId)
        SetPrevNextTooltip()

        Try
            ' BASS calls MetaSync whenever new stream metadata arrives. tagInfo is created from
            ' the URL so MetaSync and TmrUpdate have an object to update.
            _mySync = New Un4seen.Bass.SYNCPROC(AddressOf MetaSync)

            tagInfo = New Un4seen.Bass.AddOn.Tags.TAG_INFO(Streaminfo.StreamUrl)
            'Get the song tags
            Bass.BASS_ChannelSetSync(iBbStream, BASSSync.BASS_SYNC_META, 0, _mySync, IntPtr.Zero)


            '1) loading stream Tags OGG
            '2) loading stream Tags AAC MP4
            '3) loading stream Tags META
            '4) loading stream Tags ICY
            '5) loading stream Tags HTTP
            Select Case Station.Type
                Case StationStreamType.aac
                    Logging.WriteLine(("BgwStreamStart: Read AAC tags"))
                    tags = Bass.BASS_ChannelGetTagsMP4(iBbStream)
                Case StationStreamType.ogg
                    Logging.WriteLine(("BgwStreamStart: Read OGG tags"))
                    tags = Bass.BASS_ChannelGetTagsOGG(iBbStream)
                Case Else
                    Logging.WriteLine(("BgwStreamStart: Read META tags"))
                    tags = Bass.BASS_ChannelGetTagsMETA(iBbStream)
            End Select

            Logging.WriteLine(("BgwStreamStart: Read ICY tags"))
            tags = StringMerge(tags, Bass.BASS_ChannelGetTagsICY(iBbStream))
            Logging.WriteLine(("BgwStreamStart: Read HTTP tags"))
            tags = StringMerge(Bass.BASS_ChannelGetTagsHTTP(iBbStream), tags)

            ' Header parsing is skipped when there are no tags, or when the first line starts with
            ' "200 OK" (IndexOf = 0).
            If tags Is Nothing OrElse tags(0).IndexOf("200 OK") = 0 Then GoTo StreamPlaying

            'tags could only be retrieved from the middle of the stream (not from the beginning)
            'therefore there are no (new) tags... so you should use the current/old ones, if any
            Try
                ' Each header line is identified by its first six characters, lowercased, starting
                ' from index 1. Server and content-type values start after ": ", while icy- values
                ' start right after ":". For example, "icy-br:128" gives BitRate 128. A line
                ' shorter than six characters throws, which ends the parse and dumps every tag
                ' line to the log.
                For i As Integer = 1 To tags.Length - 1
                    Select Case tags(i).Substring(0, 6).ToLower
                        Case "server"
                            Streaminfo.ICY_Server = tags(i).Substring(tags(i).IndexOf(":") + 2)
                        Case "conten"
                            Streaminfo.ICY_ContentType = tags(i).Substring(tags(i).IndexOf(":") + 2)
                        Case "icy-br"
                            'bitrate value given
                            Streaminfo.BitRate = CInt(tags(i).Substring(tags(i).IndexOf(":") + 1))
                        Case "icy-de"
                            Streaminfo.ICY_Description = tags(i).Substring(tags(i).IndexOf(":") + 1)
                        Case "icy-ge"
                            Streaminfo.ICY_Genre = tags(i).Substring(tags(i).IndexOf(":") + 1)
                        Case "icy-ur"
                            Streaminfo.ICY_Website = tags(i).Substring(tags(i).IndexOf(":") + 1)
                        Case "icy-na"
                            Streaminfo.Station = tags(i).Substring(tags(i).IndexOf(":") + 1).Trim
                        Case "icy-me"
                            Streaminfo.ICY_Metaint = CInt(tags(i).Substring(tags(i).IndexOf(":") + 1))
                    End Select
                Next
            Catch ex As Exception
                Logging.WriteLine("BgwStreamStart: Server TAGs")
                For i As Integer = 1 To tags.Length - 1
                    Logging.WriteLine(tags(i))
                Next

            End Try

        Catch ex As Exception
            Logging.WriteLine("StreamId but error: " & BassErrorString(Bass.BASS_ErrorGetCode))
            MessageBox.Show("Got StreamId but error:" & Environment.NewLine &
                            "BassError: " & BassErrorString(Bass.BASS_ErrorGetCode) & Environment.NewLine &
                            "Exception:" & ex.ToString,
                            "StreamStart() error Got Stream ID",
                           MessageBoxButtons.OK,
                           MessageBoxIcon.Warning)
        End Try

' Playback starts here. This is also the jump target when no header parsing is needed.
StreamPlaying:

        Try
            'Now start playing
            Bass.BASS_ChannelPlay(iBbStream, False)
            ' A device-change restart keeps the original start time so the clock and play-time
            ' total continue.
            If Not StreamRestart Then dtPlayStart = Date.Now
            StreamRestart = False

            tmrUpdParSec = 9

            'Disable/Enable buttons
            btnStop.Enabled = True
            btnRecord.Enabled = True
            btnStop.Focus()
            ' A blank or single-space icy-name falls back to the station name from the database.
            If Streaminfo.Station = " " Or Streaminfo.Station = "" Then
                Streaminfo.Station = Station.Name
            End If

        Catch ex As Exception
            Logging.WriteLine("StreamId but error: " & BassErrorString(Bass.BASS_ErrorGetCode))
        End Try

        ' Both menus are disabled only while the station editor is open (MnuStationsAddRem_Click).
        ' Its list is refreshed so it shows the station's latest data.
        If mnuStations.Enabled = False AndAlso mnuLastPlayed.Enabled = False Then
            'Refresh stations to update to latest changes to station
            FrmStations.Updatelist()
        End If
        btnPlay.Enabled = True 'Enable play button

    End Sub
#End Region

#Region "Menu Routines"
    ''' <summary>
    ''' Sets the prev/next targets and tooltips from the active list, favourites sorted by name or
    ''' last-played in order, with both ends wrapping. Example with A(1), B(2), C(3): current B
    ''' gives prev A and next C; current C gives prev B and next A; current A has prev tooltip C and
    ''' next B.
    ''' </summary>
    Private Sub SetPrevNextTooltip()
        'Tooltip with station info on the next/prev button
        Dim dt As DataTable
        Try

            If TableFavorites = False Then
                ' The last-played list is read with the same size limit as its menu, so the
                ' buttons walk the same entries the menu shows.
                dt = GetLastPlayed(CInt(UserSettings.GetValue("LastPlayedList")))
            Else
                dt = GetFavorites(dbuser)
            End If

            ' An empty Tag fails IsNumeric in BtnNext_Click, so next does nothing unless the
            ' current station is found in the list.
            btnNext.Tag = ""
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                btnNext.Enabled = False
                btnPrev.Enabled = False
                Exit Sub
            End If

            Using dv As New DataView(dt)
                If TableFavorites Then
                    dv.Sort = "StationName ASC"
                End If
                btnNext.Enabled = True
                Dim cArray(1) As String
                Dim fArray(1) As String
                Dim bFoundId As Boolean = False
                Dim bIsFirst As Boolean = False
                Dim iStationId As Integer
                ' Previous needs more than two stations. With one or two, only next is offered,
                ' since both directions would reach the same station.
                If dv.Count > 2 Then
                    btnPrev.Enabled = True
                Else
                    btnPrev.Enabled = False
                End If
                For i As Integer = 0 To dv.Count - 1
                    If IsNumeric(dv(i)("StationId")) Then
                        iStationId = CInt(dv(i)("StationId"))
                    Else
                        iStationId = CInt(dv(i)("id") * -1)
                    End If

                    'collect the info in case its the first or last
                    If i = 0 Then
                        fArray(0) = dv(i)("StationName").ToString
                        fArray(1) = CStr(iStationId)
                    End If

                    ' Only the first match counts. The row after it becomes next, and the loop
                    ' ends there.
                    If iStationId = Station.StationId And bFoundId = False Then
                        'Station found, left is next, right is previous

                        bFoundId = True
                        If i = 0 Then
                            'found first station in list
                            bIsFirst = True
                            ToolTip1.SetToolTip(btnPrev, " Previous station: " & dv(dv.Count - 1)("StationName").ToString)
                            If IsNumeric(dv(i)("StationId")) Then
                                iStationId = CInt(dv(i)("StationId"))
                            Else
                                iStationId = CInt(dv(i)("id") * -1)
                            End If
                            btnPrev.Tag = iStationId
                        End If
                        ' When the current station is the last row, next wraps to the first row
                        ' saved in fArray.
                        If i = dv.Count - 1 Then
                            ToolTip1.SetToolTip(btnNext, " Next station: " & fArray(0))
                            btnNext.Tag = fArray(1)
                        End If
                    Else
                        If bFoundId Then
                            'already found
                            ToolTip1.SetToolTip(btnNext, " Next station: " & dv(i)("StationName").ToString)
                            btnNext.Tag = iStationId
                            Exit For
                        Else
                            'not found yet
                            cArray(0) = dv(i)("StationName").ToString
                            cArray(1) = CStr(iStationId)
                        End If
                    End If
                Next

                ' Previous is the row just before the match, kept in cArray. If no earlier row was
                ' recorded, the first row is used.
                If btnPrev.Enabled And bIsFirst = False Then
                    If cArray(0) = "" Then
                        ToolTip1.SetToolTip(btnPrev, " Previous station: " & fArray(0))
                        btnPrev.Tag = fArray(1)
                    Else
                        ToolTip1.SetToolTip(btnPrev, " Previous station: " & cArray(0))
                        btnPrev.Tag = cArray(1)
                    End If
                End If

            End Using
            dt.Dispose()
        Catch ex As Exception
            Logging.WriteLine("SetPrevNextTooltip: " & ex.ToString)
            Try
                btnNext.Enabled = False
                btnPrev.Enabled = False
            Catch ex2 As Exception

            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every TmrUpdate tick and moves the title label inside panel pST. A label more than 4
    ''' px wider than the panel scrolls in the mode set by SongTicker: 1 left, 2 bounce, 3 right.
    ''' Otherwise it is left-aligned or centred. Override bypasses the bounce pause so volume text
    ''' and the freshly shown window react at once.
    ''' </summary>
    Private Sub SongTicker(ByVal Optional Override As Boolean = False)
        'Making the label ticker
        If Me.Visible = True Then

            ' The pause counter runs 0..30, so the label rests for 31 ticks before bouncing back.
            If bWait = True And Override = False Then
                If iWait <= 30 Then
                    iWait += 1
                Else
                    bWait = False
                    iWait = 0
                End If
                Exit Sub
            ElseIf (lblTitle.Width - 4 > pST.Width) And
                    UserSettings.GetValue("SongTicker") > 0 Then
                Select Case UserSettings.GetValue("SongTicker")
                    Case 1 'Left ticker
                        ' For example, a 400 px label in a 200 px panel moves 2 px per tick until
                        ' Left reaches -400, then reappears at the right edge (Left = 200).
                        lblTitle.Left -= CInt(TickStep)
                        If lblTitle.Left <= -lblTitle.Width Then
                            lblTitle.Left = pST.Width
                        End If
                    Case 2
                        ' Bounce mode moves left until the right edge of the label meets the
                        ' panel's right edge, pauses, then moves right until Left reaches 0, and
                        ' pauses again.
                        If (lblTitle.Width + lblTitle.Left) > pST.Width And bMoveLeft = True Then
                            'Moving left
                            lblTitle.Left -= CInt(TickStep)
                            If (lblTitle.Width + lblTitle.Left) <= pST.Width Then
                                bWait = True
                                bMoveLeft = False
                            End If
                        ElseIf bMoveLeft = False Then
                            'Moving right
                            lblTitle.Left += CInt(TickStep)
                            If lblTitle.Left >= 0 Then
                                bWait = True
                                bMoveLeft = True
                            End If
                        Else
                            ' A label that starts inside the panel is first aligned with its right
                            ' edge at the panel's right edge before bouncing begins.
                            lblTitle.Left = pST.Width - lblTitle.Width
                        End If
                    Case 3 'Right ticker
                        lblTitle.Left += CInt(TickStep)
                        If lblTitle.Left >= pST.Width Then
                            lblTitle.Left = -lblTitle.Width
                        End If
                End Select
            Else
                If (lblTitle.Width - 4 > pST.Width) Then
                    bMoveLeft = True
                    lblTitle.Left = 0
                Else
                    'Centered label
                    bMoveLeft = True
                    ' Centring example: panel 200 and label 120 gives Left = 100 - 60 = 40.
                    lblTitle.Left = CInt(pST.Width / 2 - lblTitle.Width / 2)
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' BASS calls this when new stream metadata arrives. It only refreshes tagInfo; TmrUpdate_Tick
    ''' later compares the title built from tagInfo.NativeTags with the shown one and updates the
    ''' UI. Errors are logged so the callback never throws into BASS.
    ''' </summary>
    Private Sub MetaSync(ByVal handle As Integer, ByVal channel As Integer, ByVal data As Integer, ByVal user As IntPtr)
        'Meta sync sub
        Try
            tagInfo.UpdateFromMETA(Bass.BASS_ChannelGetTags(channel, BASSTag.BASS_TAG_META), True, False)
        Catch ex As Exception
            Logging.WriteLine("MetaSync: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Download callback given to StreamCreateURL. Each block of stream bytes is copied from the
    ''' unmanaged buffer into the reusable _recbuffer and appended to RecFs. That only happens while
    ''' record is ticked and a file is open; calls with no data are ignored. Returning True keeps
    ''' BASS delivering data.
    ''' </summary>
    Private Function MyRecording(ByVal buffer As IntPtr, ByVal length As Integer, ByVal user As IntPtr) As Boolean
        'A Sub that does the recording by watching the filesize
        If (length > 0 And buffer <> IntPtr.Zero) And RecFs IsNot Nothing And btnRecord.Checked = True Then
            ' increase the number of written bytes
            If (_recbuffer Is Nothing OrElse _recbuffer.Length < length) Then
                ' The buffer only ever grows, so each callback allocates at most once.
                ' ReDim(length) gives length+1 elements, which is enough for the copy.
                ReDim _recbuffer(length)
            End If

            Marshal.Copy(buffer, _recbuffer, 0, length)
            _byteswritten += length
            RecFs.Write(_recbuffer, 0, length)

        End If
        Return True ' continue recording
    End Function
#End Region

#Region "Form Buttons"

    ''' <summary>
    ''' Starts the group-update and cache-cleaner workers if they are idle, then decides whether a
    ''' program update check is due. During startup only the workers start. UpdProg sets the
    ''' interval: 0 never, 1 daily (24 h), 2 weekly (7 days), 3 monthly (30 days).
    ''' </summary>
    Private Sub CheckForUpdates(ByVal Optional ProgramIsLoading As Boolean = False)
        'Check on groups update
        If Not BgwGroupUpdate.IsBusy Then
            BgwGroupUpdate.RunWorkerAsync()
        End If

        If Not BgwCacheCleaner.IsBusy Then
            BgwCacheCleaner.RunWorkerAsync()
        End If


        If ProgramIsLoading Then
            mnuHelpUpdate.Enabled = True
            Exit Sub
        End If
        If bUpdating = False Then mnuHelpUpdate.Enabled = True

        ' No check while an update runs, or while the group worker is busy, so the two don't
        ' overlap.
        If ProgSettings.GetValue("UpdProg") = 0 Or bUpdating Or ProgramIsLoading Or BgwGroupUpdate.IsBusy Then Exit Sub

        ' Example: UpdProg 2 and a last check 3 days ago exits; 8 days ago stores now as the new
        ' check time and calls ProgramUpdate(False).
        Dim dtUpdProgTime As TimeSpan = DateTime.UtcNow - (DateTime.Parse(ProgSettings.GetValue("UpdProgTime").ToString))

        If (ProgSettings.GetValue("UpdProg") = 1 And dtUpdProgTime.TotalHours <= 24) OrElse
            (ProgSettings.GetValue("UpdProg") = 2 And dtUpdProgTime.TotalDays <= 7) OrElse
            (ProgSettings.GetValue("UpdProg") = 3 And dtUpdProgTime.TotalDays <= 30) Then Exit Sub



        ProgSettings.SetValue("UpdProgTime", DateTime.UtcNow)
        ProgramUpdate(False)

    End Sub

    Public Sub BtnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        StreamStop()
    End Sub
    ''' <summary>
    ''' The button image tracks the enabled state, so StreamStop and the stream start only have to
    ''' toggle Enabled.
    ''' </summary>
    Private Sub BtnStop_EnabledChanged(sender As Object, e As EventArgs) Handles btnStop.EnabledChanged
        If btnStop.Enabled Then
            btnStop.BackgroundImage = My.Resources.stop_black
        Else
            btnStop.BackgroundImage = My.Resources.stop_gray
        End If
    End Sub
    Private Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        StreamStart(Station.StationId)
    End Sub
    ''' <summary>
    ''' Runs when the record button toggles and when the keyboard or the hourly split calls it with
    ''' Me. With Me as sender, the release branch is skipped, so a ticked button with no open file
    ''' starts a new recording. The encoder is chosen by station type and writes to RecordDir under
    ''' a name made from the station and time.
    ''' </summary>
    Private Sub BtnRecord_CheckedChanged(sender As Object, e As EventArgs) Handles btnRecord.CheckedChanged
        'Start or stop the recording of the stream
        If sender Is btnRecord AndAlso Not btnRecord.Checked Then
            'Button released, stop recording
            RecordStop()
            Exit Sub
        End If

        ' A call while a direct file capture is open stops it.
        If btnRecord.Checked And RecFs IsNot Nothing Then
            RecordStop()
            Exit Sub
        End If

        If Station.Type = StationStreamType.playlist Then
            MessageBox.Show("This stream type is set as a playlist, please change it to get recorded ;)", "Record start", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            btnRecord.Checked = False
            Exit Sub
        End If

        ' A missing record folder may be reset to the user's Music folder. Declining unticks the
        ' button and recording does not start.
        If Not Directory.Exists(CStr(UserSettings.GetValue("RecordDir"))) Then
            If MessageBox.Show("No record folder set or directory doesn't exists anymore, set this to your Music-folder?", "Tray Stream: Record directory error", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                btnRecord.Checked = False
                Exit Sub
            End If
            UserSettings.SetValue("RecordDir", Environment.GetFolderPath(Environment.SpecialFolder.MyMusic))
        End If

        Try
            ' The name is "<station> - <date time>", with ":" changed to "." and "/" to "-", then
            ' run through SanitizeFilename. The extension is added once the encoder is chosen.
            Dim strFile As String = IO.Path.Combine(CStr(UserSettings.GetValue("RecordDir")), SanitizeFilename(Streaminfo.Station & " - " & Now.ToString.Replace(":", ".").Replace("/", "-")))

            ' Each supported type gets a matching BASS encoder on the playing channel. AAC streams
            ' are recorded to MP3. BASS_ENCODE_AUTOFREE releases the encoder together with the
            ' channel, and BASS_UNICODE marks the file name as Unicode.
            Select Case Station.Type
                Case StationStreamType.ogg
                    strFile &= ".ogg"
                    EncOgg.BASS_Encode_OGG_StartFile(iBbStream, CStr(0), Enc.BASSEncode.BASS_ENCODE_AUTOFREE Or Enc.BASSEncode.BASS_UNICODE, strFile)
                Case StationStreamType.flac
                    strFile &= ".flac"
                    EncFlac.BASS_Encode_FLAC_StartFile(iBbStream, CStr(0), Enc.BASSEncode.BASS_ENCODE_AUTOFREE Or Enc.BASSEncode.BASS_UNICODE, strFile)
                Case StationStreamType.opus
                    strFile &= ".opus"
                    EncOpus.BASS_Encode_OPUS_StartFile(iBbStream, CStr(0), Enc.BASSEncode.BASS_ENCODE_AUTOFREE Or Enc.BASSEncode.BASS_UNICODE, strFile)
                Case StationStreamType.aac
                    strFile &= ".mp3"
                    EncMp3.BASS_Encode_MP3_StartFile(iBbStream, CStr(0), Enc.BASSEncode.BASS_ENCODE_AUTOFREE Or Enc.BASSEncode.BASS_UNICODE, strFile)
                Case Else
                    MessageBox.Show("This stream type is not supported for recording, yet." & Environment.NewLine &
                                    "Supported stream types are OGG/AAC/MP3/OPUS/FLAC." & Environment.NewLine &
                                    "If the stream is supported check if the stream type is correct.",
                                    "Record start", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnRecord.Checked = False
                    Exit Sub
            End Select

            CueSheet.SetPathFile = strFile
            ' CUE setting: 0 asks each time, 1 always creates a sheet, any other value creates
            ' none.
            Select Case UserSettings.GetValue("RecordCueSheet")
                Case 0 'Ask
                    If MessageBox.Show("Create a CUE-sheet of the recorded tracks?", "Tray Streamer record CUE-sheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        CueSheet.CueStart("", Streaminfo.Station)
                    End If
                Case 1 'Always
                    CueSheet.CueStart("", Streaminfo.Station)
            End Select
            strFile = Nothing
        Catch ex As Exception
            MessageBox.Show("Start recording failed" & Environment.NewLine & ex.Message, "Record starting", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            btnRecord.Checked = False
            Exit Sub
        End Try

        btnRecord.BackgroundImage = My.Resources.record_red_symbol
        ' The first CUE entry is the current title from after its first ":". A title without a
        ' colon is used whole because IndexOf returns -1.
        If CueSheet.CueStarted Then CueSheet.CueNewLine(Streaminfo.Title.Substring(Streaminfo.Title.IndexOf(":") + 1))
    End Sub
    ''' <summary>
    ''' The tag is set by SetPrevNextTooltip. A non-numeric tag, such as the empty string it sets
    ''' first, is ignored.
    ''' </summary>
    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        If IsNumeric(sender.tag) Then
            StreamStart(CInt(sender.tag))
        End If
    End Sub
    Private Sub BtnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        If IsNumeric(sender.tag) Then
            StreamStart(CInt(sender.tag))
        End If
    End Sub

    ''' <summary>
    ''' Starts the chosen favourite. The tick and LastFavo move to it, favourites become the
    ''' prev/next source, and the history is updated before streaming. Tag 0 is the placeholder item
    ''' and is ignored.
    ''' </summary>
    Private Sub MnuStations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStations.Click
        'Lookup specific station
        If IsNothing(sender) Then Exit Sub
        Dim mnu As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)

        If IsNumeric(mnu.Tag) AndAlso CInt(mnu.Tag) = 0 Then Exit Sub
        'uncheck a possible checked favorites menu item and check the selected one
        CheckFavoritesMenu(CInt(mnu.Tag))
        mnuFavoStation = mnu
        If CInt(mnuFavoStation.Tag) = 0 Then Exit Sub

        LastPlayUpdate(CInt(mnuFavoStation.Tag))

        UserSettings.SetValue("LastFavo", CInt(mnuFavoStation.Tag))

        mnuFavoStation.Checked = True
        TableFavorites = True
        StreamStart(CInt(mnuFavoStation.Tag))
    End Sub
    ''' <summary>
    ''' Both station menus are disabled while the station editor is open.
    ''' BgwStreamStart_RunWorkerCompleted checks that state to refresh the editor's list.
    ''' </summary>
    Private Sub MnuStationsAddRem_Click(sender As Object, e As EventArgs) Handles mnuStationsAddRem.Click
        mnuStations.Checked = False
        mnuStations.Enabled = False
        mnuLastPlayed.Enabled = False
        FrmStations.Show()
    End Sub

    ''' <summary>
    ''' Starts the chosen last-played station. CheckFavoritesMenu ticks it in favourites too, and
    ''' switches prev/next back to favourites when it is one.
    ''' </summary>
    Private Sub MnuLastPlayed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLastPlayed.Click
        If IsNothing(sender) Then Exit Sub
        TableFavorites = False
        LastPlayedStation = TryCast(sender, ToolStripMenuItem)
        CheckFavoritesMenu(CInt(LastPlayedStation.Tag))

        ' -1 or a missing tag means no real station, so only the Stations tick is cleared.
        If CInt(LastPlayedStation.Tag) = -1 Or IsNothing(LastPlayedStation.Tag) Then
            mnuStations.Checked = False
            Exit Sub
        End If

        ' StreamStart reaches LoadStationMenus through StreamStop and SavePlayTime, which sets
        ' TableFavorites to True, so the mode chosen here is saved and put back afterwards.
        Dim bTableFavorites As Boolean = TableFavorites
        StreamStart(CInt(LastPlayedStation.Tag))
        TableFavorites = bTableFavorites


    End Sub
    ''' <summary>
    ''' Ticks only the favourites items whose tag equals MenuId, from index 2 on because the first
    ''' two items are fixed. A non-numeric tag is reset to 0 so CInt cannot fail. Any match makes
    ''' favourites the prev/next source.
    ''' </summary>
    Private Sub CheckFavoritesMenu(ByVal MenuId As Integer)
        Dim mnu As ToolStripMenuItem
        Try
            'check if its checked
            For i As Integer = 2 To mnuStations.DropDownItems.Count - 1
                mnu = TryCast(mnuStations.DropDownItems(i), ToolStripMenuItem)
                If Not IsNumeric(mnu.Tag) Then mnu.Tag = 0
                If CInt(mnu.Tag) <> MenuId Then
                    mnu.Checked = False
                Else
                    mnu.Checked = True
                    TableFavorites = True
                End If
            Next

        Catch ex As Exception
            Logging.WriteLine("CheckFavoritesMenu: " & ex.ToString)
        End Try

    End Sub

    Private Sub MnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        'End programll
        Me.Close()
    End Sub

    Private Sub MnuStreamInfo_Click(sender As Object, e As EventArgs) Handles mnuStreamInfo.Click
        'Show stream info
        FrmStreamInfo.Show()
    End Sub

    ''' <summary>
    ''' The settings dialog is modal. Afterwards the device menu is rebuilt because the chosen
    ''' device may have changed there.
    ''' </summary>
    Private Sub MnuConfig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuConfig.Click
        mnuConfig.Enabled = False
        FrmSettings.ShowDialog()
        FrmSettings.Dispose()
        mnuConfig.Enabled = True
        'Update Soundavice list
        UpdateSoundDevicesMenu()
        'To get rid of the unused references to Object Items
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Rebuilds the device submenu: a "Default" entry, then every enabled BASS output device from
    ''' index 1 on. Each device item's Tag is its BASS id, and it is ticked when that id equals the
    ''' saved DeviceName.
    ''' </summary>
    Private Sub UpdateSoundDevicesMenu()

        'Fill the devices array
        Dim Devices As List(Of String)
        Devices = New List(Of String)()
        Dim mnu As ToolStripMenuItem

        mnuConfig.DropDownItems.Clear()

        'fill Device Array with the names of the devices
        Devices.Clear()
        Try
            Dim iDevice As Integer = 1 '1 Because 0 is always "No Sound (No Device)"
            mnuConfig.DropDownItems.Add("Default")
            Devices.Add("Default")
            Dim mDevice As New Un4seen.Bass.BASS_DEVICEINFO
            ' The loop ends at the first index BASS_GetDeviceInfo rejects. Disabled devices still
            ' advance the index but get no item.
            Do Until Not Un4seen.Bass.Bass.BASS_GetDeviceInfo(iDevice, mDevice)
                If mDevice.IsEnabled Then
                    Devices.Add(mDevice.id)
                    mnu = New ToolStripMenuItem With {
                                    .Name = "mnuConfigAudio_" + mDevice.id.ToString,
                                    .Tag = mDevice.id,
                                    .Text = mDevice.name.ToString,
                                    .Visible = True,
                                    .ToolTipText = "",
                                    .Checked = (UserSettings.GetValue("DeviceName") = Devices.Item(Devices.Count - 1))
                                    }
                    mnuConfig.DropDownItems.Add(mnu)
                    AddHandler mnu.Click, AddressOf MnuConfigAudio_Click
                End If
                iDevice += 1
            Loop

        Catch ex As Exception
            Logging.WriteLine("Main::RefreshDevices: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Switches the output device. Choosing the current one does nothing. Otherwise the ticks move,
    ''' the id is saved to settings at once, and a playing stream is restarted on the new device
    ''' with StreamRestart set so the play clock continues.
    ''' </summary>
    Private Sub MnuConfigAudio_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim mnu As ToolStripMenuItem
        Logging.WriteLine("MnuConfigAudio_Click")

        If IsNothing(sender) Then Exit Sub

        mnu = TryCast(sender, ToolStripMenuItem)
        With UserSettings
            Try
                If .GetValue("DeviceName") = mnu.Tag Then Exit Try
                'uncheck a possible checked audio menu item and check the selected one
                For i As Integer = 0 To mnuConfig.DropDownItems.Count - 1
                    Dim mnuC As ToolStripMenuItem = TryCast(mnuConfig.DropDownItems(i), ToolStripMenuItem)
                    If mnuC.Tag = mnu.Tag Then
                        'current set audio device id
                        mnuC.Checked = True
                    Else
                        mnuC.Checked = False
                    End If
                Next
                .SetValue("DeviceName", mnu.Tag)
                .Save()
                'Reset stream if playing
                If Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_PLAYING Then
                    StreamRestart = True
                    StreamStart()
                End If

            Catch ex As Exception
                Logging.WriteLine(.GetValue("DeviceName"))
                Logging.WriteLine(mnu.Tag)
                Logging.DumpStringTofile(ex, "MnuConfigAudio_Click")
            End Try
        End With


    End Sub
    Private Sub MnuHelpHistory_Click(sender As Object, e As EventArgs) Handles mnuHelpHistory.Click
        Try
            ' Opens the history text file next to the program. Its name is the application title
            ' plus "_history", with "_beta" added when BETA is set.
            Process.Start(IO.Path.Combine(Application.StartupPath, My.Application.Info.Title & "_history" & If(BETA, "_beta", "") & ".txt"), "open")
        Catch ex As Exception
            Logging.WriteLine("ERR::MNUHELPHISTORY: " & ex.ToString)
        End Try
    End Sub
    Private Sub MnuHelpAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuHelpAbout.Click
        'Show about screen
        FrmInfo.ShowDialog()
        FrmInfo.Dispose()
    End Sub
    Private Sub MnuHelpBug_Click(sender As Object, e As EventArgs) Handles mnuHelpBug.Click
        'Indicates what to do with a bug or crash report
        FrmBugRapport.Show()
    End Sub
    Private Sub MnuHelpUpdate_Click(sender As Object, e As EventArgs) Handles mnuHelpUpdate.Click
        'Add same update routine as startup for the manual check
        ProgramUpdate(True)
    End Sub
    ''' <summary>
    ''' A left click on the tray icon toggles the window. Showing it resets the fade and snaps the
    ''' ticker into place before activation.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        'Popup of the big screen when clicking the traysymbol
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Me.Visible Then
                Me.Hide()
            Else
                'Reset Opacity and fade away timer
                Me.Show()
                ResetFadeout()
                SongTicker(True)
                Me.Activate()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Main polling tick. It fades and hides the popped-up window after 50 idle ticks, follows the
    ''' stream state, updates the title, clock and deskband, runs the ten-tick jobs, reopens the log
    ''' every five minutes and runs the hourly jobs. A channel found stopped while playing leads to
    ''' StreamStop and ends this tick early.
    ''' </summary>
    Private Sub TmrUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUpdate.Tick

        Dim iMin As Integer

        If Me.Visible = True Then 'Fade out if form is popped up
            iShowTimer += 1
            ' After 50 ticks, opacity drops 0.02 per tick, so the window hides about 49 ticks
            ' later and ResetFadeout makes it opaque for the next show.
            If (iShowTimer / 10) >= 5 Then 'Fade away after 5 Sec.
                'Fade away
                Me.Opacity -= 0.02 'Opacity with 50 steps
                If Me.Opacity <= 0.02 Then
                    'Reset fadeout timer
                    ResetFadeout()
                    'Hide form and reset fade away
                    Me.Hide()
                    If FrmPopupWindow.Visible Then
                        'If my popup is shown, update position
                        FrmPopupWindow.UpdatePlace()
                    End If
                End If
            End If
        End If

        'ticks
        tmrTick += 1
        If IsStalled Then IsStalledTick += 1

        ' Any state other than stopped counts here: playing, stalled or paused.
        If Bass.BASS_ChannelIsActive(iBbStream) Then
            'Check steam and change title when needed
            If Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_PLAYING Then
                'OK, the is playing, so... Check for title changes
                tmrStreamStart += 1
                IsStalled = False
                IsStalledTick = 0

            ElseIf Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_STOPPED Then
                'It's stopped, so we have to restart :-(
                StreamStop()
                Exit Sub
            End If
            'Refresh tag info
            Try
                ' Tags are re-read from the stream every tick. On failure, StreamTitle is blanked
                ' so the title logic below falls back to other tags.
                BassTags.BASS_TAG_GetFromURL(iBbStream, tagInfo)
            Catch exLoadtAgInfo As Exception

                tagInfo.AddOrReplaceNativeTag("StreamTitle", "")
                Logging.WriteLine("Taginfo error:" & exLoadtAgInfo.ToString)

            End Try


            ' Every ten TmrSetLabels ticks, an open direct capture is flushed to disk and the
            ' stream is stopped if Windows reports no network.
            If tmrTickTenS >= 10 Then
                'Actions wanted every 10 seconds
                tmrTickTenS = 0
                If RecFs IsNot Nothing And btnRecord.Checked Then RecFs.FlushAsync()
                If Not My.Computer.Network.IsAvailable Then StreamStop()
            End If

            Try
                ' There are three cases. A pending title is shown once more than 20 ticks have
                ' passed since the last change. Otherwise new tags become the pending title at
                ' once. Otherwise a label still showing the URL is replaced with the station name.
                If Streaminfo.Title <> lblTitle.Text And tmrStreamStart > tmrLastChg + 20 Then
                    'Title changed, check to see if not just a reconnect for the same track
                    tmrLastChg = tmrStreamStart

                    lblTitle.Text = Streaminfo.Title
                    SetNotifyIconText(NotifyIcon1, My.Application.Info.Title & Environment.NewLine & Streaminfo.Title)
                    ' Restores the scroll position saved by TbVolume_ValueChanged and clears
                    ' VolumeSet so the next volume change saves a fresh position.
                    lblTitle.Left = TickerWhere
                    VolumeSet = False
                    lblTitle.Refresh()
                ElseIf Streaminfo.Title <> GiveStreamTitle(Streaminfo, tagInfo.NativeTags) Then
                    'Tags changed
                    tmrLastChg = tmrStreamStart
                    ' GiveStreamTitle builds the title from the live native tags. The new title is
                    ' shown, logged to the CUE sheet, and sent to the tray tip and the deskband.
                    Streaminfo.Title = GiveStreamTitle(Streaminfo, tagInfo.NativeTags)
                    If CueSheet.CueStarted Then CueSheet.CueNewLine(Streaminfo.Title.Substring(Streaminfo.Title.IndexOf(":") + 1))
                    Dim iTmp As Integer

                    iTmp = lblTitle.Width
                    lblTitle.Text = Streaminfo.Title
                    ' If the new text made the label wider, scrolling restarts from the left edge.
                    If iTmp < lblTitle.Width Then lblTitle.Left = 0
                    lblTitle.Refresh()

                    SetNotifyIconText(NotifyIcon1, My.Application.Info.Title & Environment.NewLine & Streaminfo.Title)
                    UpdateDeskband()

                    ' The song-change balloon shows for 5000 ms, only when the Popup setting is on
                    ' and the window is hidden.
                    If UserSettings.GetValue("Popup") AndAlso Me.Visible = False Then
                        NotifyIcon1.ShowBalloonTip(5000, tagInfo.album & " song change", GiveStreamTitle(Streaminfo, tagInfo.NativeTags, True), ToolTipIcon.Info)
                    End If
                ElseIf lblTitle.Text.IndexOf(Streaminfo.StreamUrl) > -1 And Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_PLAYING Then
                    'if no tags are available and still the url is shown, show station name when playing
                    lblTitle.Text = Streaminfo.Station
                    Streaminfo.Title = lblTitle.Text
                    lblTitle.Refresh()
                    SetNotifyIconText(NotifyIcon1, My.Application.Info.Title & Environment.NewLine & Streaminfo.Title)
                    UpdateDeskband()
                End If
            Catch ex As Exception
                Logging.WriteLine("TmrUpdate_Tick::title label: " & ex.ToString)
            End Try
            ' Elapsed time since dtPlayStart, formatted by Clock, which keeps counting across
            ' device-change restarts.
            lblTime.Text = Clock(Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Second, dtPlayStart, Date.Now))
        Else
            ' Branch for a channel that is not active. The stall flag and counter give up after
            ' more than 100 ticks, and a stopped channel stops too, but never while BgwStreamStart
            ' is still opening a stream.
            If Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_STALLED AndAlso Not IsStalled Then
                'This sometimes causes a hangup, make stream stall
                IsStalled = True
            ElseIf (IsStalled AndAlso IsStalledTick > 100) OrElse Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_STOPPED Then
                'Stalled after 10 sec, stop the l@#3$ thing
                If Not BgwStreamStart.IsBusy And StreamStopped = False Then
                    Logging.WriteLine("IsStalled: " & IsStalled)
                    Logging.WriteLine("Channel active: " & Bass.BASS_ChannelIsActive(iBbStream).ToString)
                    StreamStop()
                End If
            Else
                'Reset title change timer as long as its not playing
                tmrLastChg = 0
            End If
        End If

        SongTicker()

        'Reopen the log every 5 minutes
        iMin = Date.Now.Minute - LastMinut
        If iMin >= 5 OrElse iMin < 0 Then
            LastMinut = Date.Now.Minute
            Logging.ReOpen()
        End If

        ' Hourly jobs: the update check, then splitting a recording that writes a CUE sheet into a
        ' new file, then restarting a favourite marked Restart once it has played 12 hours.
        If Date.Now.Hour <> LastHour Then
            LastHour = Date.Now.Hour

            CheckForUpdates()

            ' The split relies on RecordStop leaving the button ticked. BtnRecord_CheckedChanged
            ' called with Me then starts a new file and CUE sheet.
            If btnRecord.Checked AndAlso UserSettings.GetValue("RecordCueSheet") <> 0 Then
                RecordStop()
                BtnRecord_CheckedChanged(Me, e)
            End If

            If Station.InFavorites AndAlso Station.Restart AndAlso Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Hour, dtPlayStart, Date.Now) >= 12 Then
                StreamStart(Station.StationId)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Separate timer for the info display. It also advances tmrTickTenS for TmrUpdate's ten-tick
    ''' jobs, keeps the hidden time label centred, and copies its bounds to PbIbTime so the painted
    ''' time follows it.
    ''' </summary>
    Private Sub TmrSetLabels_Tick(sender As Object, e As EventArgs) Handles TmrSetLabels.Tick
        tmrTickTenS += 1

        'Show info window
        Try
            If bShowinfo Then
                With FrmStreamInfo

                    .txtUrl.Text = Streaminfo.StreamUrl
                    Try
                        ' Names longer than 34 characters are cut to their first 35 plus "...". A
                        ' missing name throws and shows "n/a".
                        .gbInfo.Text = "Station: " & If(Streaminfo.Station.Length > 34, Streaminfo.Station.Substring(0, 35) & "...", Streaminfo.Station)
                    Catch ex2 As Exception
                        .gbInfo.Text = "Station: n/a"
                    End Try

                    If Not tagInfo Is Nothing AndAlso Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_PLAYING Then
                        ' Data received is estimated from the bitrate and not measured. For
                        ' example, 128 kbps for 60 s gives 128*1000/8*60 = 960000 bytes.
                        .lblStreamInfo.Text = "Network received: ~" & Convert_MB(CLng(tagInfo.bitrate * 1000 / 8 * Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Second, dtPlayStart, Date.Now)), True, True)
                    Else
                        .lblStreamInfo.Text = "Network received: 0b"
                    End If

                    .lblStreamInfo.Text &=
                        Environment.NewLine & "Server: " & Streaminfo.ICY_Server &
                        Environment.NewLine & "Content type: " & Streaminfo.ICY_ContentType &
                        Environment.NewLine &
                        If(Streaminfo.ICY_Metaint > 0,
                           "Metadata interval: " & Convert_MB(Streaminfo.ICY_Metaint, True, True),
                            "No meta data interval") &
                        Environment.NewLine & "Genre: " & Streaminfo.ICY_Genre &
                        Environment.NewLine & "Stream time: " & Clock(CLng(Station.PlayTime + If(Not tagInfo Is Nothing AndAlso Bass.BASS_ChannelIsActive(iBbStream) = BASSActive.BASS_ACTIVE_PLAYING, tmrTickTenS, 0)), True, True) &
                        Environment.NewLine & "Description: " & Streaminfo.ICY_Description


                    ' The raw tag lists are rebuilt only when shown and not frozen by the hold
                    ' box, so the user can read a held list without it refreshing.
                    If .cbRawInfo.Checked And .cbHold.Checked = False Then
                        .lbRawInfo.Items.Clear()
                        .lbRawInfo.Items.Add("Server tags:")
                        .lbRawInfo.Items.Add("-------------------")
                        If Not tags Is Nothing Then
                            .lbRawInfo.Items.AddRange(tags)
                        Else
                            .lbRawInfo.Items.Add("No tags")
                        End If
                        .lbRawInfo.Items.Add("")

                        .lbRawInfo.Items.Add("Tag info:")
                        .lbRawInfo.Items.Add("--------------")
                        If Not tagInfo Is Nothing Then
                            .lbRawInfo.Items.AddRange(tagInfo.NativeTags)
                        Else
                            .lbRawInfo.Items.Add("No taginfo")
                        End If
                        .lbRawInfo.Items.Add("")

                        .lbRawInfo.Items.Add("Channel Info:")
                        .lbRawInfo.Items.Add("-------------------")
                        Try
                            Dim sCurrFreq As Single
                            Bass.BASS_ChannelGetAttribute(iBbStream, BASSAttribute.BASS_ATTRIB_BITRATE, sCurrFreq)
                            .lbRawInfo.Items.Add("Bitrate: " & sCurrFreq & " kBs")
                            Bass.BASS_ChannelGetAttribute(iBbStream, BASSAttribute.BASS_ATTRIB_FREQ, sCurrFreq)
                            .lbRawInfo.Items.Add("Frequenty: " & sCurrFreq & " Hz")
                        Catch exCh As Exception
                            .lbRawInfo.Items.Add("Error")
                        End Try
                    End If
                End With
            End If
        Catch ex As Exception
            Logging.WriteLine("SetLabels::ShowInfo: " & ex.ToString)
        End Try

        ' Centres the hidden time label in the window. PbIbTime is then set to its bounds and
        ' repainted.
        lblTime.Left = CInt((Me.Size.Width - lblTime.Width) / 2)

        Try
            'Also refresh picturebox
            With PbIbTime
                .Location = lblTime.Location
                .Size = lblTime.Size
                .Refresh()
            End With
        Catch ex2 As Exception
            Logging.WriteLine("SetLabels: " & ex2.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Deletes logo cache files not accessed for 2 hours or more. This runs only when list updates
    ''' are on and at least one day has passed since UpdLstTime, the same condition the group worker
    ''' checks.
    ''' </summary>
    Private Sub BgwCacheCleaner_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwCacheCleaner.DoWork
        If CBool(ProgSettings.GetValue("UpdLst")) Then
            'Check if there is a list update
            If DateDiff(DateInterval.Day, CDate(ProgSettings.GetValue("UpdLstTime")), Date.Now) >= 1 Then
                'Clean up the old logo cache files

                Dim TempFiles As FileInfo() = New DirectoryInfo(IO.Path.Combine(Application.StartupPath, "FileCache", "LogoCache")).GetFiles()
                For Each f In TempFiles
                    If DateDiff(DateInterval.Hour, f.LastAccessTime, Date.Now) >= 2 Then
                        f.Delete()
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' When list updates are on and one day has passed since UpdLstTime, and GetGroupsUpdate
    ''' reports new data, every group's station list is refreshed, then UpdateStations runs. The
    ''' completion handler rebuilds the menus on the UI thread.
    ''' </summary>
    Private Sub BgwGroupUpdate_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwGroupUpdate.DoWork
        If CBool(ProgSettings.GetValue("UpdLst")) Then
            'Check if there is a list update
            If DateDiff(DateInterval.Day, CDate(ProgSettings.GetValue("UpdLstTime")), Date.Now) >= 1 Then
                'Check for a new update of the lists
                If GetGroupsUpdate() Then
                    'Get groups to update
                    Try


                        Using dt As DataTable = dbdata.GetData("SELECT * FROM tblGroups")
                            If dt.Rows.Count = 0 Then Exit Try
                            For i As Integer = 0 To dt.Rows.Count - 1
                                Dim iGroupId As Integer = CInt(dt.Rows(i)("GroupId"))
                                StationListbyGroup(iGroupId)
                            Next
                            dt.Dispose()
                        End Using
                    Catch ex As Exception
                        Logging.DumpStringTofile(ex, "BgwGroupUpdate_DoWork")
                    End Try

                    UpdateStations()
                End If

            End If
        End If
    End Sub
    Private Sub BgwGroupUpdate_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgwGroupUpdate.RunWorkerCompleted
        LoadStationMenus()
    End Sub
    ''' <summary>
    ''' The tooltip appears above the window's middle, 80 px up, showing the frequency in kHz
    ''' (Hz/1000), the bitrate, and mono for one channel or stereo otherwise.
    ''' </summary>
    Private Sub PbIbTime_MouseHover(sender As Object, e As EventArgs) Handles PbIbTime.MouseHover
        If Not tagInfo Is Nothing Then
            ToolTip1.Show("Frequency: " & tagInfo.channelinfo.freq / 1000 & " kHz" & Environment.NewLine &
                          "Bitrate: " & tagInfo.bitrate & " kbps" & Environment.NewLine &
                          "Channeltype: " & If(tagInfo.channelinfo.chans = 1, "Mono", "Stereo"),
                          Me,
                          CInt(Me.Width / 2),
                          CInt(-80))
        End If

    End Sub
    ''' <summary>
    ''' Draws the time text centred in the picture box, with an optional shadow 2 px right and down.
    ''' For example, a 200 px box and 60 px text gives text x = 70 and shadow x = 72. Colours are
    ''' read as ARGB integers from the settings.
    ''' </summary>
    Private Sub PbIbTime_Paint(sender As Object, e As PaintEventArgs) Handles PbIbTime.Paint
        'Give Picturebox latest view
        Dim iCenter As Integer
        With PbIbTime.Size
            iCenter = CInt(.Width / 2)
        End With
        With e.Graphics
            .Clear(BackColor)
            LabelSize = .MeasureString(lblTime.Text, lblTime.Font)
            If UserSettings.GetValue("IbShadow") Then
                Using brShadow As New SolidBrush(Color.FromArgb(UserSettings.GetValue("IbShCol")))
                    .DrawString(lblTime.Text,
                                lblTime.Font,
                                brShadow,
                                CShort(iCenter - (LabelSize.Width / 2) + 2),
                                2)
                End Using
            End If

            Using brText As New SolidBrush(Color.FromArgb(UserSettings.GetValue("IbTxtCol")))
                .DrawString(lblTime.Text,
                            lblTime.Font,
                            brText,
                            CShort(iCenter - (LabelSize.Width / 2)),
                            0)
            End Using
        End With

    End Sub
    ''' <summary>
    ''' Shows "Volume: n%" in the title and moves the BASS stream volume (0-10000, the trackbar
    ''' times 100) toward the new value. Steps smaller than 500 are applied directly. Larger ones
    ''' ramp in steps of 10 with a 1 ms sleep each.
    ''' </summary>
    Private Sub TbVolume_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbVolume.ValueChanged
        'Show volume track ticker

        If VolumeSet = False Then
            VolumeSet = True
            TickerWhere = lblTitle.Left
        End If

        lblTitle.Text = "Volume: " & tbVolume.Value.ToString & "%"
        ToolTip1.SetToolTip(tbVolume, "Volume: " & tbVolume.Value.ToString & "%")
        lblTitle.Refresh()
        SongTicker(True)
        Application.DoEvents()
        ' During startup the volume is set outright, so loading the saved level causes no ramp.
        If bLoaded = False Then
            'Load volume level on startup
            Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_GVOL_STREAM, tbVolume.Value * 100)
        End If

        Dim iCurVol As Integer = Bass.BASS_GetConfig(BASSConfig.BASS_CONFIG_GVOL_STREAM)
        Dim bChanged As Boolean = False
        Dim iStep As Integer = 0

        'Make smooth volume change over maximum of 20 loops
        Dim iVolDiff As Integer = iCurVol - tbVolume.Value * 100

        If iVolDiff >= 500 Then
            bChanged = True
            iStep = -10
        ElseIf iVolDiff <= -500 Then
            bChanged = True
            iStep = 10
        Else
            Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_GVOL_STREAM, tbVolume.Value * 100)
        End If

        Try
            Do While bChanged = True
                iCurVol = iCurVol + iStep
                If iCurVol < 0 Then iCurVol = 0
                If iCurVol > 10000 Then iCurVol = 10000
                Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_GVOL_STREAM, iCurVol)
                System.Threading.Thread.Sleep(1)
                iVolDiff = iVolDiff + iStep
                If iStep > 0 And iVolDiff > 0 Or iStep < 0 And iVolDiff < 0 Then Exit Do
            Loop
        Catch ex As Exception
            Bass.BASS_SetConfig(BASSConfig.BASS_CONFIG_GVOL_STREAM, tbVolume.Value * 100)
            Logging.DumpStringTofile(ex, "Current volume te set: " & iCurVol & " Volume Diff (way): " & iVolDiff & " (" & iStep & ")")
        End Try

        ' Moving the last-change mark to now keeps the volume text visible for the 20-tick title
        ' delay before TmrUpdate brings back the song title.
        If tmrStreamStart > 0 Then
            tmrLastChg = tmrStreamStart
        Else
            tmrLastChg = CLng(tmrTick)
        End If

        ResetFadeout()
    End Sub

    ''' <summary>
    ''' Sends the current title to the popup window and, through the pipe, to the deskband. The
    ''' title is split at ":" into two parts, such as "Artist : Song" giving "Artist" and "Song". A
    ''' title without a colon has no second part, so it throws and is only logged. Nothing is sent
    ''' while the Infobar setting is off.
    ''' </summary>
    Public Sub UpdateDeskband()
        'Check of the update of the deskband and also check of infobar is set off
        If Not UserSettings.GetValue("Infobar") OrElse Streaminfo.Title Is Nothing Then Exit Sub
        Try
            Dim sData As String() = Streaminfo.Title.Split(":")
            With FrmPopupWindow
                .SetTextColor = Color.FromArgb(UserSettings.GetValue("IbTxtCol").ToString)
                .SetShadowColor = Color.FromArgb(UserSettings.GetValue("IbShCol").ToString)
                .ShowShadow = UserSettings.GetValue("IbShadow")
                .UpdateDeskBand(sData(0).Trim(" "c), sData(1).Trim(" "c))
                ' The message is a list of key=value pairs separated by backslashes. The last pair
                ' carries both title parts as "UpdateDeskBand=<first>=<second>".
                Dim sRet = "SetVisible=" & UserSettings.GetValue("Infobar").ToString & "\" &
                    "SetTextColor=" & UserSettings.GetValue("IbTxtCol").ToString & "\" &
                    "SetShadowColor=" & UserSettings.GetValue("IbShCol").ToString & "\" &
                    "ShowShadow=" & UserSettings.GetValue("IbShadow").ToString & "\" &
                    "Filter=" & UserSettings.GetValue("IbFilter").ToString & "\" &
                    "UpdateDeskBand=" & sData(0).Trim(" "c) & "=" & sData(1).Trim(" "c)
                PipeServer.SendMessage(PipeServerId, sRet)
            End With
        Catch ex As Exception
            Logging.WriteLine("UpdateDeskband: " & ex.Message)


        End Try

    End Sub

    ''' <summary>
    ''' Stores the id of the connected pipe client for all later SendMessage calls. The client first
    ''' gets a "stopped" title, then the current one.
    ''' </summary>
    Private Sub PipeServer_IsConnected(ThreadId As Integer) Handles PipeServer.IsConnected
        PipeServerId = ThreadId
        PipeServer.SendMessage(PipeServerId, "UpdateDeskBand=Tray Streamer=stopped")
        UpdateDeskband()

    End Sub
    ''' <summary>
    ''' Pipe errors are only logged and never stop the player.
    ''' </summary>
    Private Sub PipeServer_GotError() Handles PipeServer.GotError
        Logging.WriteLine("PipeServer: " & PipeServer.LaststatusMessage)
    End Sub

#End Region

End Class
