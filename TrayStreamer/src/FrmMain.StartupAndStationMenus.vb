' Startup, shutdown and station-menu logic for the main tray form. Load stops the app early if the
' startup folder can't be written, the database check fails or plugin loading is refused.
' Otherwise it restores theme, language and sync settings, starts the pipe server, popup window
' and tray icon, and prepares the playback device. Shown hides the form once and builds the
' Favorites and Last played menus. Each menu item's Tag holds a station id, which the click
' handlers pass to Player.Start, while TableFavorites records which list the choice came from.
' Closing exports sync data, stops the pipe, recorder and player, writes the login-start entry,
' saves settings and closes the log.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.Json

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Events"
    ''' <summary>
    ''' Application.Exit does not end this method, so each early exit is followed by Return.
    ''' TakeImagebackup runs before RefreshTheme so the designer images are captured before any
    ''' theme is applied.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If CanWriteHere() = False Then
            Application.Exit()
            Return
        End If

        BETA = True
        Text = VersionX(False)

        VersionType = VersionEnum.freeware
        Program_id = 25

        Logging.WriteLine("==Start==")

        'DB
        If ts_db.CheckDbOnStartup = False Then
            Application.Exit()
            Return
        End If


        'load images
        TakeImagebackup()

        'settings
        FormTheme = GetUserTheme()
        ModLanguage.SetLanguage(UserSettings.GetString("Language", ""))

        DarkMode.SetAppTheme(FormTheme)
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))

        Ssync.Folder = UserSettings.GetString("SyncFolder", "")
        Ssync.Enabled = UserSettings.GetBoolean("SyncEnabled", False)


        If LoadBassPlugins() = False Then
            Application.Exit()
            Return
        End If

        LoadSettingsIntoForm()
        StartPipeServer()

        FrmPopupWindow.Show()

        ApplyRoundedCorners()
        ApplyNotifyIcon()

        RefreshTheme()

        ' Copied after RefreshTheme so the transport buttons take the form's themed back colour.
        btnNext.BackColor = BackColor
        btnPlay.BackColor = BackColor
        btnPrev.BackColor = BackColor
        btnStop.BackColor = BackColor
        btnRecord.BackColor = BackColor

        ' When the station data database is new, the station ids still referenced by the user's
        ' last-played and favorites tables are copied into tblStations so those lists can still be
        ' looked up. Rows with zero, negative or empty ids are filtered out.
        If IsDbDataNew Then
            Using dt As DataTable = dbuser.GetData("Select StationId from tblLastPlayed where StationId >0 and StationId<>''")
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    dbdata.InsertOrIgnore("tblStations", dt, Nothing)
                End If
            End Using

            Using dt As DataTable = dbuser.GetData("Select StationId from tblFavoritesLink where StationId >0 and StationId<>''")
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    dbdata.InsertOrIgnore("tblStations", dt, Nothing)
                End If
            End Using
        End If

        ' The PreBuff setting is multiplied by 1000 before it is passed on, so the default of 5
        ' becomes 5000.
        Player.EnsureDevice(UserSettings.GetString("DeviceName", ""), tbVolume.Value, UserSettings.GetInteger("PreBuff", 5) * 1000, UserSettings.GetBoolean("PreBuffOverride", False), UserSettings.GetString("Proxy", ""))

        tmrUpdate.Enabled = True
        CheckForUpdates(True)
        UpdateSoundDevicesMenu()

    End Sub

    ''' <summary>
    ''' bLoaded is set only after LoadStationMenus, so the PlayLast auto-start in LoadMenuFavorites
    ''' can fire during this first build only. Hiding the form leaves the tray icon as the visible
    ''' entry point.
    ''' </summary>
    Private Sub FrmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If bLoaded = False Then
            Hide()
            LoadStationMenus()
            bLoaded = True

        End If
    End Sub

    ''' <summary>
    ''' The pipe, audio and settings steps each have their own Try, so a failure in one is logged
    ''' and the settings save, brush disposal and log close still run. Recorder and player are
    ''' stopped before they are disposed, and Shutdown comes last.
    ''' </summary>
    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Ssync.Export(True)
        SaveMissing()
        StopTranslating()

        If MediaControl IsNot Nothing Then
            MediaControl.Dispose()
            MediaControl = Nothing
        End If

        'stop frmPopupWindow timer "tmrCastChange_Tick" cause form is still loading... that gives issues.
        StopCastTracking(True)

        Try
            If PipeServer IsNot Nothing Then
                PipeServer.SendMessage(PipeServerId, "UpdateDeskBand=Tray Streamer=stopped")
                PipeServer.Stop()
            End If
        Catch ex As Exception
            Logging.WriteLine($"FrmMain_FormClosing::pipe: {ex.Message}")
        End Try

        Try
            Recorder.Stop()
            Player.Stop()

            Player.Dispose()
            Recorder.Dispose()
            Shutdown()
        Catch ex As Exception
            Logging.WriteLine($"FrmMain_FormClosing::bass: {ex.Message}")
        End Try

        ' The Run registry entry is rewritten at every close from the StartLogin setting, which
        ' adds it or removes it.
        SetRunAtLogin(UserSettings.GetBoolean("StartLogin", False))

        Try
            UserSettings.SetValue("Volume", tbVolume.Value)
            UserSettings.Save()
            ProgSettings.Save()
        Catch ex As Exception
            Logging.WriteLine($"FrmMain_FormClosing::settings: {ex.ToString}")
        End Try

        If TimeShadowBrush IsNot Nothing Then TimeShadowBrush.Dispose()
        If TimeTextBrush IsNot Nothing Then TimeTextBrush.Dispose()
        If Region IsNot Nothing Then Region.Dispose()

        Logging.WriteLine("==Stop==")
        Logging.Close()

    End Sub

#End Region

    ''' <summary>
    ''' Checks write access by creating and deleting a temporary file beside the executable. Any
    ''' exception, such as access denied, shows the message and returns False, which makes Load
    ''' exit.
    ''' </summary>
    Private Function CanWriteHere() As Boolean
        Try
            Dim t As String = IO.Path.Combine(Application.StartupPath, "write_test.tmp")
            IO.File.WriteAllText(t, "x")
            IO.File.Delete(t)
            Return True
        Catch ex As Exception
            LangBox.Show("Something went wrong when trying to write to this directory" + Environment.NewLine + ex.Message + Environment.NewLine + "Thanks in advantage, I'm now closing", VersionX(False) + ": Directory write check ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the plugins first and then checks that both encoder DLLs exist in the startup folder.
    ''' If any are missing, they are logged and the user chooses OK to keep running without
    ''' recording or Cancel to end the session. An exception during loading shows an error, dumps it
    ''' and returns False.
    ''' </summary>
    Private Function LoadBassPlugins() As Boolean
        Try
            LoadPlugins("")

            Dim requiredFiles As String() = {
                "bassenc.dll",
                "bassenc_mp3.dll"
            }

            Dim missing As New List(Of String)

            For Each file In requiredFiles
                If Not IO.File.Exists(IO.Path.Combine(Application.StartupPath, file)) Then
                    missing.Add(file)
                End If
            Next

            ' With both encoders present, True is returned without a prompt.
            If missing.Count = 0 Then Return True

            Logging.WriteLine("Missing encoder(s): " & String.Join(", ", missing))

            Return LangBox.Show(
                "Some of the encoders aren't there, so recording will not work:" & Environment.NewLine &
                String.Join(Environment.NewLine, missing) & Environment.NewLine &
                "Cancel will END this program session!!",
                "Plugin loading failed",
                MessageBoxButtons.OKCancel,
                MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button1
            ) = System.Windows.Forms.DialogResult.OK

        Catch ex As Exception
            LangBox.Show("GoT Problems: " + Environment.NewLine + ex.Message, "BASS.net error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Logging.DumpStringTofile(ex, "LoadBassPlugins", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' OriginalImages is filled only while empty. This keeps the first captured images and never
    ''' adds the same keys twice.
    ''' </summary>
    Private Sub TakeImagebackup()

        If OriginalImages.Count <= 0 Then
            OriginalImages.Add("btnNext", btnNext.BackgroundImage)
            OriginalImages.Add("btnPlay", btnPlay.BackgroundImage)
            OriginalImages.Add("btnStop", btnStop.BackgroundImage)
            OriginalImages.Add("btnPrev", btnPrev.BackgroundImage)

            OriginalImages.Add("mnuConfig", mnuConfig.Image)
            OriginalImages.Add("mnuHelp", mnuHelp.Image)
            OriginalImages.Add("mnuLastPlayed", mnuLastPlayed.Image)
            OriginalImages.Add("mnuStations", mnuStations.Image)

        End If

    End Sub

    ''' <summary>
    ''' The Use counter grows by one per launch, so a stored 7 becomes 8. The stored volume is
    ''' clamped to the trackbar range, so 150 with a maximum of 100 gives 100. Missing update
    ''' timestamps (MinValue) are set to now on first run. Any failure is dumped and shown, and Load
    ''' continues.
    ''' </summary>
    Private Sub LoadSettingsIntoForm()
        Try
            Use = ProgSettings.GetValue(Of Long)("Use", 0L) + 1
            ProgSettings.SetValue("Use", Use)

            Dim vol As Integer = UserSettings.GetInteger("Volume", 50)

            tbVolume.Value = Math.Max(tbVolume.Minimum, Math.Min(tbVolume.Maximum, vol))

            If ProgSettings.GetDate("UpdProgTime", Date.MinValue) = Date.MinValue Then ProgSettings.SetValue("UpdProgTime", Date.UtcNow)
            If ProgSettings.GetDate("UpdLstTime", Date.MinValue) = Date.MinValue Then ProgSettings.SetValue("UpdLstTime", Date.UtcNow)

            lblTitle.Text = T("Loading...")
            PbIbTime.BackColor = BackColor
            lblTime.Visible = False
            UpdateTimeBrushes()

            TmrSetLabels.Enabled = True

        Catch ex As Exception
            Logging.DumpStringTofile(ex, "LoadSettingsIntoForm", "")
            LangBox.Show("GoT Problems: " + Environment.NewLine + ex.Message, "Loading error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ''' <summary>
    ''' The pipe name includes the version string, and at most two clients may connect. A failure is
    ''' only logged, which leaves PipeServer Nothing; FormClosing checks for that.
    ''' </summary>
    Private Sub StartPipeServer()
        Try
            PipeServer = New NamedPipes.Server("TrayStreamer" + VersionX(True), "<PIPE_SECRET>") With {
                .MaxClients = 2
            }
            PipeServer.Start()
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "StartPipeServer", "")
        End Try
    End Sub

    ''' <summary>
    ''' An Icon setting of 1 selects one tray icon; any other value, including the default 0,
    ''' selects the other.
    ''' </summary>
    Private Sub ApplyNotifyIcon()
        With NotifyIcon1
            Select Case UserSettings.GetInteger("Icon", 0)
                Case 1
                    .Icon = My.Resources.radio_o32
                Case Else
                    .Icon = My.Resources.radio_bg32
            End Select

            .Visible = True
            .Text = VersionX(False)
        End With
    End Sub

    ''' <summary>
    ''' The old region is disposed only after the new one is assigned, so the form never holds a
    ''' disposed region. The corner radius is 25. Exceptions are ignored, which leaves the previous
    ''' shape in place.
    ''' </summary>
    Private Sub ApplyRoundedCorners()
        Dim oldRegion As Region = Region

        Try
            Using path As Drawing2D.GraphicsPath = RoundedRectangle(ClientRectangle, 25)
                Region = New Region(path)
            End Using
            oldRegion?.Dispose()
        Catch ex As Exception

        End Try
    End Sub

#Region "Autolaunch"
    ''' <summary>
    ''' Opens the current user's Run key for writing and does nothing if the key is absent. Enabled
    ''' stores the executable path under "Tray Streamer". Disabled deletes that value, with False so
    ''' a missing value does not throw.
    ''' </summary>
    Private Sub SetRunAtLogin(Enabled As Boolean)
        Try
            Using key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                If key Is Nothing Then Return

                'add to Run list
                If Enabled = True Then
                    key.SetValue("Tray Streamer", Application.ExecutablePath)
                Else
                    key.DeleteValue("Tray Streamer", False)
                End If
            End Using

        Catch ex As Exception
            Logging.WriteLine("SETT_START_ERR: " + ex.Message)
        End Try

    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Both menus are rebuilt before the logo and tooltips are updated, since those read the
    ''' current station that the rebuild may set. If no favorite was chosen, mnuFavoStation gets a
    ''' placeholder with Tag 0 so it is not left Nothing after this call.
    ''' </summary>
    Public Sub LoadStationMenus()

        LoadMenuLastPlayed()
        LoadMenuFavorites()
        UpdateStationLogo()

        ' The Last played list is kept while walking, so a stop does not reorder it under the walk.
        If TableFavorites Then Navigator.Invalidate()
        UpdatePrevNextTooltips()
        If mnuFavoStation Is Nothing Then mnuFavoStation = New ToolStripMenuItem With {.Name = "mnuFavoX_0", .Tag = 0}
        DarkMode.ThemeMenuText(ContextMenuStrip1, DarkMode.IsDarkFor(FormTheme))

    End Sub

    ''' <summary>
    ''' Removes the item from its owner before disposing it. Only images on items tagged with a
    ''' UpnpDevice are disposed; other items' images are left alone. Errors are swallowed so one
    ''' failing item does not stop a menu rebuild.
    ''' </summary>
    Private Sub DisposeMenuItem(Item As ToolStripItem, Owner As ToolStripItemCollection)
        If Item Is Nothing Then Return
        Try
            Owner.Remove(Item)
            Dim oldImage As Image = Item.Image
            If oldImage IsNot Nothing AndAlso TypeOf Item.Tag Is ClsUpnpRenderer.UpnpDevice Then
                Item.Image = Nothing
                oldImage.Dispose()
            End If
            Item.Dispose()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The first two entries of mnuStations are fixed, so only items from index 2 onward are
    ''' rebuilt. The add/remove entry is disabled during the rebuild and re-enabled even after an
    ''' error.
    ''' </summary>
    Private Sub LoadMenuFavorites()
        mnuStationsAddRem.Enabled = False

        Do While mnuStations.DropDownItems.Count > 2
            DisposeMenuItem(mnuStations.DropDownItems(2), mnuStations.DropDownItems)
        Loop

        Try
            Dim num = UserSettings.GetInteger("LastFavo", 0)
            ' When the StationState setting is on, only items whose station has StationState 1
            ' stay enabled.
            Dim AllowChange = Not UserSettings.GetBoolean("StationState", False)

            Using dt As DataTable = modTS.GetFavorites(dbuser)
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Try

                Using dv As New DataView(dt)
                    dv.Sort = "StationName ASC"

                    For i As Integer = 0 To dv.Count - 1
                        Try
                            Dim mName As String = SafeStr(dv.Item(i)("StationName"))

                            If mName.Length = 0 Then Continue For

                            Dim mTag As Integer = ColumnInt(dv.Item(i).Row, "StationId")

                            ' A missing or non-positive StationId falls back to the negated row
                            ' Id. For example, StationId 0 and Id 12 give Tag -12. Rows where both
                            ' are zero are skipped.
                            If mTag <= 0 Then mTag = ColumnInt(dv.Item(i).Row, "Id") * -1

                            If mTag = 0 Then Continue For

                            Dim StnState As Boolean = ColumnInt(dv.Item(i).Row, "StationState") = 1

                            Dim mnuItem As New ToolStripMenuItem With {
                                .Name = "mnuFavoX_" & i,
                                .Tag = mTag,
                                .Text = mName,
                                .Visible = True,
                                .ToolTipText = T("Time Listened: ") + Clock(ColumnInt(dv.Item(i).Row, "PlayTime"), True, True, False, False)
                            }
                            ' An item is checked if it matches the saved LastFavo or the current
                            ' station.
                            mnuItem.Checked = (mTag = num OrElse mTag = Station.StationId)
                            mnuItem.Enabled = If(StnState, True, AllowChange)
                            mnuStations.DropDownItems.Add(mnuItem)

                            AddHandler mnuItem.Click, AddressOf MnuFavorite_Click

                            ' The current station is taken from this row only when nothing is
                            ' streaming (StreamHandle 0) or it is already this station, so a
                            ' stream that is playing is not overwritten.
                            If StnState AndAlso (mTag = num OrElse mTag = Station.StationId) Then

                                If Player.StreamHandle = 0 OrElse Station.StationId = mTag Then

                                    Station.StationId = mTag
                                    Station.Name = mName
                                    Station.StreamUrl = SafeStr(dv.Item(i)("sUrl"))
                                    Streaminfo.StreamUrl = Station.StreamUrl
                                    Streaminfo.Station = Station.Name

                                    lblTitle.Text = Station.Name
                                    mnuFavoStation = mnuItem
                                End If

                                If UserSettings.GetBoolean("PlayLast", False) AndAlso bLoaded = False Then
                                    Player.Start(mTag)
                                End If
                            End If
                        Catch ex As Exception
                            ' The per-row Try means a bad row drops only its own item.
                            Logging.WriteLine($"LoadMenuFavorites: row {i}: {ex.Message}")
                        End Try

                    Next
                End Using
            End Using

        Catch ex As Exception
            Logging.WriteLine("LoadMenuFavorites: " + ex.ToString)
        End Try

        mnuStationsAddRem.Enabled = True
    End Sub

    ''' <summary>
    ''' Clears every item and loads up to LastPlayedList rows (default 50), newest first. Each
    ''' station is looked up through GetAllStationData, and rows with no data or no name are
    ''' skipped. The Finally block disposes dtstn even when Continue For leaves the Try.
    ''' </summary>
    Private Sub LoadMenuLastPlayed()
        mnuStationsAddRem.Enabled = False
        Try
            Do While mnuLastPlayed.DropDownItems.Count > 0
                DisposeMenuItem(mnuLastPlayed.DropDownItems(0), mnuLastPlayed.DropDownItems)
            Loop

            Dim AllowChange = Not UserSettings.GetBoolean("StationState", False)

            Using dt As DataTable = dbuser.GetData("SELECT * FROM tblLastPlayed ORDER BY LastPlayTime DESC LIMIT " + UserSettings.GetInteger("LastPlayedList", 50).ToString)
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Try

                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dtstn As DataTable = Nothing
                    Try
                        dtstn = GetAllStationData(ColumnInt(dt.Rows(i), "StationId"), Nothing)

                        If dtstn Is Nothing OrElse dtstn.Rows.Count = 0 Then Continue For

                        Dim mName As String = SafeStr(dtstn.Rows(0)("StationName"))
                        If mName.Length = 0 Then Continue For

                        ' The newest row becomes the current station only if none is set yet. If
                        ' that row is skipped, later rows do not take its place.
                        If i = 0 AndAlso Station.StationId = 0 Then
                            'set on startup the stream to the top/last played
                            Station.StationId = ColumnInt(dtstn.Rows(0), "StationId")
                            Station.Name = mName
                            Station.StreamUrl = SafeStr(dtstn.Rows(0)("sUrl"))
                            Streaminfo.StreamUrl = Station.StreamUrl
                            Streaminfo.Station = Station.Name
                            lblTitle.Text = Station.Name
                        End If

                        Dim mnuItem As New ToolStripMenuItem With {
                            .Name = "mnuLastPlayX_" & i,
                            .Tag = ColumnInt(dtstn.Rows(0), "StationId"),
                            .Text = mName,
                            .Visible = True,
                            .ToolTipText = T("Time Listened: ") + Clock(ColumnInt(dtstn.Rows(0), "PlayTime"), True, True, False, False)
                        }

                        mnuItem.Enabled = If(ColumnInt(dtstn.Rows(0), "StationState") = 1, True, AllowChange)
                        mnuLastPlayed.DropDownItems.Add(mnuItem)

                        AddHandler mnuItem.Click, AddressOf MnuLastPlayedItem_Click
                    Catch ex As Exception
                        Logging.WriteLine("LoadMenuLastPlayed Error:" + ex.ToString)
                    Finally
                        If dtstn IsNot Nothing Then dtstn.Dispose()
                    End Try

                Next
            End Using

        Catch ex As Exception
            Logging.WriteLine("LoadMenuLastPlayed: " + ex.ToString)
        End Try

        mnuStationsAddRem.Enabled = True
    End Sub

    ''' <summary>
    ''' The Tag must be numeric and non-zero; negative ids are passed on as they are. Saving
    ''' LastFavo lets the next menu build check this item and auto-start it.
    ''' </summary>
    Private Sub MnuFavorite_Click(sender As Object, e As EventArgs)

        Dim mnuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If mnuItem Is Nothing OrElse Not IsNumeric(mnuItem.Tag) Then Exit Sub
        Dim num As Integer = CInt(mnuItem.Tag)

        If num = 0 Then Exit Sub

        CheckFavoritesMenu(num)
        mnuFavoStation = mnuItem
        mnuItem.Checked = True
        TableFavorites = True
        UserSettings.SetValue("LastFavo", num)
        Player.Start(num)

    End Sub

    Private Sub MnuLastPlayedItem_Click(sender As Object, e As EventArgs)

        Dim mnuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If mnuItem Is Nothing OrElse Not IsNumeric(mnuItem.Tag) Then Exit Sub

        Dim num As Integer = CInt(mnuItem.Tag)

        If num = 0 Then Exit Sub

        ' CheckFavoritesMenu may set TableFavorites back to True when the chosen station is also a
        ' favorite.
        TableFavorites = False
        CheckFavoritesMenu(num)
        ' A choice begins a new walk, over the list as the menu shows it now.
        Navigator.Invalidate()
        Player.Start(num)

    End Sub

    ''' <summary>
    ''' Starts at index 2 to skip the fixed entries. Non-numeric tags are reset to 0. Only matching
    ''' items are checked, and a match sets TableFavorites to True; this method never sets it to
    ''' False.
    ''' </summary>
    Private Sub CheckFavoritesMenu(MenuId As Integer)
        Try
            For i As Integer = 2 To mnuStations.DropDownItems.Count - 1
                Dim mnuItem = TryCast(mnuStations.DropDownItems(i), ToolStripMenuItem)

                If mnuItem IsNot Nothing Then

                    If Not IsNumeric(mnuItem.Tag) Then mnuItem.Tag = 0
                    mnuItem.Checked = (CInt(mnuItem.Tag) = MenuId)
                    If mnuItem.Checked = True Then TableFavorites = True
                End If
            Next
        Catch ex As Exception
            Logging.WriteLine("CheckFavoritesMenu: " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Both station menus stay disabled while FrmStations is open; this handler does not re-enable
    ''' them.
    ''' </summary>
    Private Sub MnuStationsAddRem_Click(sender As Object, e As EventArgs) Handles mnuStationsAddRem.Click
        mnuStations.Checked = False
        mnuStations.Enabled = False
        mnuLastPlayed.Enabled = False
        FrmStations.Show()
    End Sub

#End Region

    ''' <summary>
    ''' ShowDialog blocks until the settings form closes, and the default instance is then disposed.
    ''' The calls after it reapply theme, media control, audio device, device menu and deskband from
    ''' the possibly changed settings.
    ''' </summary>
    Private Sub MnuConfig_Click(sender As Object, e As EventArgs) Handles mnuConfig.Click
        mnuConfig.Enabled = False
        FrmSettings.ShowDialog()
        FrmSettings.Dispose()
        mnuConfig.Enabled = True
        RefreshTheme()
        RefreshMediaControl()
        Player.InvalidateDevice()
        UpdateSoundDevicesMenu()
        UpdateDeskband()
    End Sub

End Class
