' Runs the settings dialog, which loads program and user settings into its controls and enables
' Save only while a control differs from the stored value. It writes the values back on Save and
' also shows database statistics, cleans or clears the station databases, and lists user profiles.
' Load fills the controls first, and Shown then sets bLoaded so ChkSettings starts comparing.
' After that, every change handler calls ChkSettings, which keeps the Save and Cancel/Close
' buttons in step. The two colours, the device-id list and the cached server totals are form
' fields shared by the painting, comparison, save and statistics code.
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TrayStreamerStationInfoPane
Imports Un4seen.Bass.AddOn.Tags
Imports Un4seen.Bass
Imports System.Data.SqlClient

Public Class FrmSettings
    ''' <summary>
    ''' Colours for the infobar preview are kept in fields rather than controls, so ChkSettings
    ''' compares them with the stored values through ToArgb.
    ''' </summary>
    Dim ColorShadow As Color = Color.Black
    Dim ColorLabel As Color = Color.Red
    ''' <summary>
    ''' ChkSettings returns at once until Shown sets this, so the change events that fire while
    ''' LoadSettings fills the controls during Load cannot enable Save.
    ''' </summary>
    Dim bLoaded As Boolean = False
    ''' <summary>
    ''' A value of -1 means the server totals have not been fetched. GetDbInfo(True) sends a request
    ''' only while one of them is negative, and the "/total" suffix is shown only when a total is
    ''' above zero.
    ''' </summary>
    Dim group_total As Integer = -1
    Dim station_total As Integer = -1
    Dim station_offline As Integer = -1
    ReadOnly TextFontLarge As New Font("Liberation Sans", 14, FontStyle.Bold)
    Dim LabelSize As SizeF
    ''' <summary>
    ''' Runs parallel to cmbSoundDevice.Items: index 0 is "Default", and each later entry is the id
    ''' of the device shown at the same combo index.
    ''' </summary>
    Dim SoundDevId As New List(Of String)
    ''' <summary>
    ''' Sample text drawn in the infobar preview box.
    ''' </summary>
    ReadOnly sExampleText As String = "<Station> - <Title>"

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Every window message goes through DarkMode with the current user theme before the base
        ' form handles it.
        DarkMode.WndProc(Me, m, GetUserTheme())
        MyBase.WndProc(m)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' When Save is enabled there are unsaved edits, so Cancel reverts them by reloading the
        ' stored values. LoadSettings ends with ChkSettings, which disables Save again, so the
        ' next click closes the form.
        If btnSave.Enabled Then
            LoadSettings()
        Else
            Me.Close()
        End If
    End Sub

    Private Sub BtnIbText_Click(sender As Object, e As EventArgs) Handles btnIbText.Click
        ' The colour dialog opens on the current text colour, and only OK changes the field,
        ' repaints the preview and rechecks for changes.
        With ColorDialog1
            .Color = ColorLabel
            If .ShowDialog = DialogResult.OK Then
                ColorLabel = .Color
                pbIbExample.Refresh()
                ChkSettings()
            End If
        End With
    End Sub

    Private Sub BtnIbShadow_Click(sender As Object, e As EventArgs) Handles btnIbShadow.Click
        ' Same flow as the text colour, applied to the shadow colour.
        With ColorDialog1
            .Color = ColorShadow
            If .ShowDialog = DialogResult.OK Then
                ColorShadow = .Color
                pbIbExample.Refresh()
                ChkSettings()
            End If
        End With
    End Sub

    Private Sub ChkIbShadow_CheckedChanged(sender As Object, e As EventArgs) Handles chkIbShadow.CheckedChanged
        pbIbExample.Refresh()
        ChkSettings()
    End Sub

    Private Sub FrmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Settings are loaded before the profile list. Both run before Shown, so ChkSettings is
        ' still inactive here.
        LoadSettings()
        ProfileRefresh()
    End Sub

    ' Load user settings
    Private Sub LoadSettings()
        ' Copies every stored value into its control. The index and range values are clamped so
        ' that a bad stored value cannot throw on assignment.
        With ProgSettings
            'Load general / update settings
            cbGenUpd.SelectedIndex = .GetValue("UpdProg")
            chkGenUpdLst.Checked = .GetValue("UpdLst")
        End With
        With UserSettings
            txtGenProxy.Text = .GetValue("Proxy")
            ' A stored icon index at or beyond the item count falls back to 0. For example, 5 with
            ' two items gives 0.
            cbIconColor.SelectedIndex = If(.GetValue("Icon") < cbIconColor.Items.Count, .GetValue("Icon"), 0)
            chkAutoPlay.Checked = .GetValue("PlayLast")
            cbGenLogin.Checked = .GetValue("StartLogin")
            chkInfobar.Checked = .GetValue("Infobar")
            chkIbFilter.Checked = .GetValue("IbFilter")
            chkIbShadow.Checked = .GetValue("IbShadow")
            ' Colours are stored as ARGB integers and turned back into Color values here.
            ColorShadow = Color.FromArgb(.GetValue("IbShCol"))
            ColorLabel = Color.FromArgb(.GetValue("IbTxtCol"))
            pbIbExample.Refresh()
            CbIbNotOnTop.Checked = .GetValue("NotOnTop")
            ' An out-of-range song ticker index falls back to item 2 rather than 0.
            cbGenSongTicker.SelectedIndex = If(.GetValue("SongTicker") < cbGenSongTicker.Items.Count, .GetValue("SongTicker"), 2)
            chkGenPopup.Checked = .GetValue("Popup")
            ' Values outside 0..100 become 50. For example, a stored 150 shows as 50, while 0 and
            ' 100 are kept.
            tbLPMI.Value = If(.GetValue("LastPlayedList") < 0 Or .GetValue("LastPlayedList") > 100, 50, .GetValue("LastPlayedList"))
            cbStationStatus.Checked = .GetValue("StationState")
            CbDarkMode.SelectedIndex = If(.GetValue("DarkMode") < CbDarkMode.Items.Count, .GetValue("DarkMode"), 0)

            txtGenRecord.Text = .GetValue("RecordDir")

            ChkRecCut.Checked = .GetValue("RecordCut")
            CbRecCueSheet.SelectedIndex = .GetValue("RecordCueSheet")

            tbPreBuff.Value = .GetValue("PreBuff")
            cbSoundOverride.Checked = .GetValue("PreBuffOverride")
        End With
        ' Trackbar captions are refreshed here because Value assignments above do not raise the
        ' Scroll events that normally update them.
        UpdateScrollLabels()
        RefreshDevices()
        ChkSettings()

        ' A missing recording folder leads to a Yes/No prompt, and Yes opens the same folder
        ' browser that the browse button uses.
        If Not (Directory.Exists(txtGenRecord.Text)) Then
            If MessageBox.Show("Your recording directory doesn't exists any more, would you like to set a new directory?", "Tray Stream: Record directory error", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                BtnRecFldrRecords_Click(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the device combo and SoundDevId together from BASS device info. The stored
    ''' DeviceName is matched by id and not by position, because disabled devices are skipped and
    ''' the combo index then differs from the BASS index.
    ''' </summary>
    Private Sub RefreshDevices()
        cmbSoundDevice.Items.Clear()
        SoundDevId.Clear()
        Try
            Dim device As New BASS_DEVICEINFO()
            ' Enumeration starts at BASS device 1 and stops at the first index for which
            ' BASS_GetDeviceInfo returns False.
            Dim x As Integer = 1
            cmbSoundDevice.Items.Add("Default")
            SoundDevId.Add("Default")
            While Bass.BASS_GetDeviceInfo(x, device)
                If device.IsEnabled Then
                    cmbSoundDevice.Items.Add(device.name)
                    SoundDevId.Add(device.id)
                    ' The device just added is compared with the stored id. For example, if device
                    ' 1 is enabled, 2 is disabled and 3 matches, the items are Default, dev1 and
                    ' dev3, and index 2 is selected.
                    If UserSettings.GetValue("DeviceName") = SoundDevId(SoundDevId.Count - 1) Then
                        cmbSoundDevice.SelectedIndex = cmbSoundDevice.Items.Count - 1
                    End If
                End If
                x += 1
            End While
            ' With no match, selection falls back to "Default" at index 0.
            If cmbSoundDevice.SelectedIndex = -1 Then
                cmbSoundDevice.SelectedIndex = 0
            End If
        Catch ex As Exception
            ' A BASS failure is only logged, which leaves the combo with whatever items were added
            ' before the error.
            Logging.WriteLine("Settings::RefreshDevices: " & ex.ToString)
        End Try
    End Sub

    Private Sub FrmSettings_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The preview is repainted and change tracking is switched on only once the form is
        ' visible. GetDbInfo(False) fills in local database figures without a network call.
        pbIbExample.Refresh()
        bLoaded = True
        GetDbInfo(False)
    End Sub

    Private Sub PbIbExample_Paint(sender As Object, e As PaintEventArgs) Handles pbIbExample.Paint
        ' xpos is the horizontal centre of the preview box. Subtracting half the measured text
        ' width centres the label. For example, a 300 px box and 200 px text give x = 50.
        Dim xpos As Integer = CInt(pbIbExample.Size.Width / 2)
        With e.Graphics
            LabelSize = .MeasureString(sExampleText, TextFontLarge)

            ' The shadow is drawn first and offset 2 px right and down, so the label is painted
            ' over it. With the numbers above, the shadow sits at (52, 2) and the label at (50,
            ' 0).
            If chkIbShadow.Checked Then
                Using brShadow As New SolidBrush(ColorShadow)
                    .DrawString(sExampleText, TextFontLarge, brShadow, CShort(xpos - (LabelSize.Width / 2) + 2), 2)
                End Using
            End If
            Using brLabel As New SolidBrush(ColorLabel)
                .DrawString(sExampleText, TextFontLarge, brLabel, CShort(xpos - (LabelSize.Width / 2)), 0)
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Writes program settings, then user settings, then saves and reloads. Device changes are
    ''' handled afterwards in their own block so that a failure there is logged without undoing the
    ''' rest.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If btnSave.Enabled Then
            Dim rFrmMain As Boolean = False

            With ProgSettings
                ' The update choice is stored as a Short, matching the CShort used for the song
                ' ticker index.
                .SetValue("UpdProg", CShort(cbGenUpd.SelectedIndex))
                .SetValue("UpdLst", chkGenUpdLst.Checked)
            End With

            With UserSettings
                .SetValue("Proxy", txtGenProxy.Text)
                .SetValue("Icon", cbIconColor.SelectedIndex)
                .SetValue("PlayLast", chkAutoPlay.Checked)
                .SetValue("StartLogin", cbGenLogin.Checked)

                .SetValue("Popup", chkGenPopup.Checked)
                .SetValue("Infobar", chkInfobar.Checked)
                .SetValue("IbFilter", chkIbFilter.Checked)
                .SetValue("IbShadow", chkIbShadow.Checked)
                .SetValue("IbShCol", ColorShadow.ToArgb())
                .SetValue("IbTxtCol", ColorLabel.ToArgb())
                .SetValue("NotOnTop", CbIbNotOnTop.Checked)

                ' The deskband is refreshed after the infobar values are set on UserSettings and
                ' before they are saved.
                FrmMain.UpdateDeskband()

                .SetValue("SongTicker", CShort(cbGenSongTicker.SelectedIndex))

                ' Each stored value is read before it is overwritten, so a change to the
                ' last-played count or to station status sets rFrmMain and later rebuilds the main
                ' form's station menus.
                If .GetValue("LastPlayedList") <> tbLPMI.Value Then rFrmMain = True
                .SetValue("LastPlayedList", tbLPMI.Value)

                If .GetValue("StationState") <> cbStationStatus.Checked Then rFrmMain = True
                .SetValue("StationState", cbStationStatus.Checked)

                .SetValue("DarkMode", CbDarkMode.SelectedIndex)

                .SetValue("RecordDir", txtGenRecord.Text)
                .SetValue("RecordCut", ChkRecCut.Checked)
                .SetValue("RecordCueSheet", CbRecCueSheet.SelectedIndex)

                .SetValue("PreBuff", tbPreBuff.Value)
                .SetValue("PreBuffOverride", cbSoundOverride.Checked)

                ' Save then Reload makes the later DeviceName comparison run against freshly
                ' loaded values.
                .Save()
                .Reload()

                Try
                    ' SoundDevId(SelectedIndex) gives the id for the chosen combo entry. A change
                    ' is saved on its own, and a stream that is playing is restarted so the new
                    ' output device takes effect.
                    If .GetValue("DeviceName") <> SoundDevId(cmbSoundDevice.SelectedIndex) Then
                        .SetValue("DeviceName", SoundDevId(cmbSoundDevice.SelectedIndex))
                        .Save()
                        If Bass.BASS_ChannelIsActive(FrmMain.iBbStream) = BASSActive.BASS_ACTIVE_PLAYING Then
                            FrmMain.StreamRestart = True
                            FrmMain.StreamStart(0)
                        End If
                    End If
                Catch ex As Exception
                    ' Failures are logged with the stored device name and the device list.
                    Logging.WriteLine(.GetValue("DeviceName"))
                    Logging.WriteLine(SoundDevId.ToArray.ToString)
                    Logging.DumpStringTofile(ex, "frmSettings::BtnSave_Click", "")
                End Try

                If rFrmMain Then
                    FrmMain.LoadStationMenus()
                End If
            End With

            ' The controls now match the stored values, so this normally disables Save and
            ' relabels Cancel as Close.
            ChkSettings()
        End If
    End Sub

    Private Sub ChkGenPopup_CheckedChanged(sender As Object, e As EventArgs) Handles chkGenPopup.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub ChkGenUpdLst_CheckedChanged(sender As Object, e As EventArgs) Handles chkGenUpdLst.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub TxtGenProxy_TextChanged(sender As Object, e As EventArgs) Handles txtGenProxy.TextChanged
        ChkSettings()
    End Sub

    Private Sub TxtGenRecord_TextChanged(sender As Object, e As EventArgs) Handles txtGenRecord.TextChanged
        ChkSettings()
    End Sub

    Private Sub ChkInfobar_CheckedChanged(sender As Object, e As EventArgs) Handles chkInfobar.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub ChkIbFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkIbFilter.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub BtnRecFldrRecords_Click(sender As Object, e As EventArgs) Handles btnRecFldrRecords.Click
        ' The folder browser opens at the current recording path, and the text box changes only on
        ' OK.
        With fbd1
            .SelectedPath = txtGenRecord.Text
            If .ShowDialog() = DialogResult.OK Then
                txtGenRecord.Text = .SelectedPath
                ChkSettings()
            End If
        End With
    End Sub

    Private Sub CbGenSongTicker_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbGenSongTicker.SelectedIndexChanged
        ChkSettings()
    End Sub

    Private Sub CbIconColor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbIconColor.SelectedIndexChanged
        ' The tray icon changes at once, before saving: index 1 selects the orange icon and any
        ' other index the blue one. Cancel reloads the stored index, which raises this event again
        ' and puts the icon back.
        ChkSettings()
        Select Case cbIconColor.SelectedIndex
            Case 1 'Orange
                FrmMain.NotifyIcon1.Icon = My.Resources.radio_o32
            Case Else 'Blue
                FrmMain.NotifyIcon1.Icon = My.Resources.radio_bg32
        End Select
    End Sub

    Private Sub ChkAutoPlay_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoPlay.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub TbPreBuff_Scroll(sender As Object, e As EventArgs) Handles tbPreBuff.Scroll
        UpdateScrollLabels()
    End Sub

    ''' <summary>
    ''' Shared by both trackbars. It updates the captions and then rechecks for changes, because
    ''' Scroll events are the only trigger for trackbar edits.
    ''' </summary>
    Private Sub UpdateScrollLabels()
        lblStreamPB.Text = "Stream pre-buffer " & tbPreBuff.Value & "s"
        LblLPMI.Text = "Last played menu items " & tbLPMI.Value
        ChkSettings()
    End Sub

    Private Sub CbGenUpd_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbGenUpd.SelectedIndexChanged
        ChkSettings()
    End Sub

    Private Sub CbGenLogin_CheckedChanged(sender As Object, e As EventArgs) Handles cbGenLogin.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub CmbSoundDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSoundDevice.SelectedIndexChanged
        ChkSettings()
    End Sub

    ''' <summary>
    ''' Compares the controls with the stored values in four groups, each in its own Try so that a
    ''' failing comparison is logged and the next group is still checked. The first difference found
    ''' enables Save, sets the "&amp;Cancel" caption and returns. When nothing differs, Save is
    ''' disabled and the button reads "&amp;Close".
    ''' </summary>
    Private Sub ChkSettings()
        If Not bLoaded Then Exit Sub
        Dim user = UserSettings
        'General
        Try
            ' RecordDir is compared here and again in the recording group, so either group can
            ' enable Save for it.
            If ProgSettings.GetValue("UpdProg") <> cbGenUpd.SelectedIndex _
            Or ProgSettings.GetValue("UpdLst") <> chkGenUpdLst.Checked _
            Or user.GetValue("Proxy") <> txtGenProxy.Text _
            Or user.GetValue("RecordDir") <> txtGenRecord.Text _
            Or user.GetValue("Icon") <> cbIconColor.SelectedIndex _
            Or user.GetValue("PlayLast") <> chkAutoPlay.Checked _
            Or user.GetValue("StartLogin") <> cbGenLogin.Checked Then
                btnSave.Enabled = True
                btnCancel.Text = "&Cancel"
                Exit Sub
            End If
        Catch ex As Exception
            Logging.WriteLine("Settings::ChkSettings::General: " & ex.ToString)
        End Try

        'Visuals
        Try
            ' The colours are compared as ARGB integers because the fields hold Color values and
            ' the settings hold integers.
            If user.GetValue("Popup") <> chkGenPopup.Checked _
            Or user.GetValue("Infobar") <> chkInfobar.Checked _
            Or user.GetValue("IbFilter") <> chkIbFilter.Checked _
            Or user.GetValue("IbShadow") <> chkIbShadow.Checked _
            Or user.GetValue("IbShCol") <> ColorShadow.ToArgb() _
            Or user.GetValue("IbTxtCol") <> ColorLabel.ToArgb() _
            Or user.GetValue("NotOnTop") <> CbIbNotOnTop.Checked _
            Or user.GetValue("SongTicker") <> cbGenSongTicker.SelectedIndex _
            Or user.GetValue("LastPlayedList") <> tbLPMI.Value _
            Or user.GetValue("DarkMode") <> CbDarkMode.SelectedIndex _
            Or user.GetValue("StationState") <> cbStationStatus.Checked Then
                btnSave.Enabled = True
                btnCancel.Text = "&Cancel"
                Exit Sub
            End If
        Catch ex As Exception
            Logging.WriteLine("Settings::ChkSettings::visuals: " & ex.ToString)
        End Try

        'Recording
        Try
            If user.GetValue("RecordDir") <> txtGenRecord.Text Or ChkRecCut.Checked <> user.GetValue("RecordCut") Or CbRecCueSheet.SelectedIndex <> user.GetValue("RecordCueSheet") Then
                btnSave.Enabled = True
                btnCancel.Text = "&Cancel"
                Exit Sub
            End If
        Catch ex As Exception
            Logging.WriteLine("Settings::ChkSettings::Recordings: " & ex.ToString)
        End Try


        'Soundcard
        Try
            ' If no device is selected, SelectedIndex is -1 and indexing SoundDevId throws. The
            ' exception is caught and logged, and the method then falls through to disable Save.
            If user.GetValue("PreBuff") <> tbPreBuff.Value _
            Or user.GetValue("DeviceName") <> SoundDevId(cmbSoundDevice.SelectedIndex) _
            Or user.GetValue("PreBuffOverride") <> cbSoundOverride.Checked Then
                btnSave.Enabled = True
                btnCancel.Text = "&Cancel"
                Exit Sub
            End If
        Catch ex As Exception
            Logging.WriteLine("Settings::ChkSettings::Soundcard: " & ex.ToString)
        End Try

        btnSave.Enabled = False
        btnCancel.Text = "&Close"
    End Sub

    ''' <summary>
    ''' With serverstats True, fetches the server-wide group and station totals once per form
    ''' instance, then always rebuilds the local database summary label. With False, only the label
    ''' is rebuilt.
    ''' </summary>
    Private Sub GetDbInfo(Optional serverstats As Boolean = False)
        If serverstats Then
            Try
                ' The request is sent only while at least one cached total is still negative, so
                ' later clicks reuse the first successful result.
                If group_total < 0 OrElse station_total < 0 Or station_offline < 0 Then
                    Dim sData As String = "p=" & Program_id & "&ty=stats&v=" & VersionX(True) & "&v2=v2"

                    ' Spaces in the form data are encoded as %20 before posting.
                    sData = Http_Request("https://stats.example/ts.php", sData.Replace(" ", "%20"), False, "")

                    ' Matching is case-insensitive substring search. Any response containing
                    ' "timed out", or containing "err" anywhere, takes the error path. In both
                    ' cases the button is re-enabled and Exit Try skips parsing.
                    If sData.ToLower.IndexOf("timed out") >= 0 Then
                        Logging.WriteLine("Time out: " & sData)
                        MessageBox.Show("There has been an timeout, please try again later", "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        BtnServerStats.Enabled = True
                        Exit Try
                    ElseIf sData.ToLower.IndexOf("err") >= 0 Then
                        MessageBox.Show("There has been an error, please try again later", "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        BtnServerStats.Enabled = True
                        Exit Try
                    End If

                    Try
                        Dim jsonObj As JObject = JsonConvert.DeserializeObject(Of JObject)(sData)
                        ' The totals are stored only when the "response" field, lowercased, equals
                        ' the expected success word. Any other value leaves them at -1 and the
                        ' button disabled.
                        If jsonObj("response").ToString.ToLower = "succesfull" Then
                            Try
                                group_total = jsonObj("groups")
                                station_total = jsonObj("stations")
                                station_offline = jsonObj("stations_offline")
                            Catch ex As Exception
                                Logging.DumpStringTofile(ex, sData, "")
                                MessageBox.Show("There has been a problem with getting the stats: " & Environment.NewLine & ex.Message, "Stats error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End Try
                        End If
                    Catch ex As Exception
                        Logging.DumpStringTofile(ex, sData, "")
                        MessageBox.Show(ex.ToString, "Error: Stats", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        BtnServerStats.Enabled = True
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
        Try
            ' The size figure is the sum, in bytes, of the program database and the current user's
            ' database, passed to Convert_MB. The group and station counts get a "/server total"
            ' suffix only when that total is above zero.
            lblDbInfo.Text = "Total DB file(s) size on disk: " & Convert_MB(My.Computer.FileSystem.GetFileInfo(Path.Combine(Application.StartupPath, "ts_data.db")).Length + My.Computer.FileSystem.GetFileInfo(Path.Combine(Application.StartupPath, "ts_user_" & Environment.UserName & ".db")).Length, True, True) _
            & Environment.NewLine _
            & "Program DB structure: v" & ProgSettings.GetValue("LastDbVersion") & Environment.NewLine _
            & "User DB structure: v" & UserSettings.GetValue("LastDbVersion") & Environment.NewLine _
            & Environment.NewLine _
            & "Totals:" & Environment.NewLine _
            & "Groups: " & dbdata.GetValue("SELECT count(*) FROM tblGroups", Nothing) & If(group_total > 0, "/" & group_total, "") & Environment.NewLine _
            & "Stations: " & dbdata.GetValue("SELECT count(*) FROM tblStations", Nothing) & If(station_total > 0, "/" & station_total, "") & Environment.NewLine _
            & "Favorites: " & dbuser.GetValue("SELECT count(*) FROM tblFavoritesLink", Nothing) & Environment.NewLine _
            & "Played: " & dbuser.GetValue("SELECT count(*) FROM tblLastPlayed", Nothing)
        Catch ex As Exception
            Logging.WriteLine("Settings::GetDbInfo::db error: " & ex.ToString)
            MessageBox.Show("DB error: " & ex.Message, "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failure while reading either file or database leaves the previous label text in
            ' place.
            Exit Sub
        End Try
    End Sub

    Private Sub TbLPMI_Scroll(sender As Object, e As EventArgs) Handles tbLPMI.Scroll
        UpdateScrollLabels()
    End Sub

    Private Sub BtnDbClear_Click(sender As Object, e As EventArgs) Handles btnDbClear.Click
        ' Anything but an explicit No clears everything, so the Yes answer is the only path
        ' onward.
        If MessageBox.Show("This will reset everything back to default, no stations no groups and back to default settings!!!" & Environment.NewLine & "You want to start over???", "Clear database", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
            Exit Sub
        End If
        ' Both database buttons stay disabled after a clear; this handler never turns them back
        ' on.
        btnDbClean.Enabled = False
        btnDbClear.Enabled = False

        ' Playback is stopped before the tables are emptied, and CheckDbOnStartup runs afterwards
        ' on the emptied databases.
        FrmMain.StreamStop()
        dbdata.ClearAllTables()
        dbuser.ClearAllTables()
        CheckDbOnStartup()

        MessageBox.Show("Database is now clear, for best performance it's recommended to restart this program", "Clear database restart", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Backs up both databases, then runs five cleanup passes, each in its own Try so a failure in
    ''' one still lets the rest run. Removed favorites and last-played entries are counted only when
    ''' Delete reports success, while removed stations are counted for every delete call.
    ''' </summary>
    Private Sub BtnDbClean_Click(sender As Object, e As EventArgs) Handles btnDbClean.Click
        btnDbClean.Enabled = False
        btnDbClear.Enabled = False

        ' Running totals for the summary shown at the end.
        Dim iFav As Integer = 0
        Dim iStations As Integer = 0
        Dim iLastPlayed As Integer = 0

        'DB backup before cleanup
        File.Copy(Path.Combine(Application.StartupPath, "ts_data.db"), Path.Combine(Application.StartupPath, "ts_data_" & Date.Now.ToString("ddMMyyyy_HH.mm.ss") & ".db"))
        ' Both copies get the same timestamp pattern in their names. These copies run outside any
        ' Try, so a copy failure ends the handler before anything is deleted and leaves the
        ' buttons disabled.
        File.Copy(Path.Combine(Application.StartupPath, "ts_user_" & Environment.UserName & ".db"), Path.Combine(Application.StartupPath, "ts_user_" & Environment.UserName & "_" & Date.Now.ToString("ddMMyyyy_HH.mm.ss") & ".db"))

        Try
            ' First pass over favorites links: StationId 0 links are removed outright. Positive
            ' ids are removed when tblStations has no row for them, or the row has an empty name
            ' or URL.
            Using favs As DataTable = dbuser.GetData("SELECT * FROM tblFavoritesLink WHERE StationId>=0")
                If favs.Rows.Count > 0 Then
                    For i As Integer = 0 To favs.Rows.Count - 1
                        If favs.Rows(i)("StationId") = 0 Then
                            'bass radio
                            If dbuser.Delete("tblFavoritesLink", "Id=" & favs.Rows(i)("Id")) Then
                                iFav += 1
                            End If
                        ElseIf favs.Rows(i)("StationId") > 0 Then
                            'sql
                            Using table1 As DataTable = dbdata.GetData("SELECT StationName,sUrl FROM tblStations WHERE StationId=" & favs.Rows(i)("StationId") & " LIMIT 1")
                                If table1.Rows.Count = 0 OrElse table1.Rows(0)("StationName") = "" OrElse table1.Rows(0)("sUrl") = "" Then
                                    If dbuser.Delete("tblFavoritesLink", "Id=" & favs.Rows(i)("Id")) Then
                                        iFav += 1
                                    End If
                                End If
                            End Using
                        Else
                            'userdb
                            Using tble As DataTable = dbdata.GetData("SELECT StationName,sUrl FROM tblFavoritesStations WHERE FavId=" & favs.Rows(i)("FavId") & " LIMIT 1")
                                If tble.Rows(0)("StationName") = "" Or tble.Rows(0)("sUrl") = "" Then
                                    dbuser.Delete("tblFavoritesLink", "Id=" & favs.Rows(i)("Id"))
                                    dbuser.Delete("tblFavoritesStation", "FavId=" & favs.Rows(i)("FavId"))
                                    iFav += 1
                                ElseIf tble.Rows.Count = 0 Then
                                    dbuser.Delete("tblFavoritesLink", "Id=" & favs.Rows(i)("Id"))
                                End If
                            End Using
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Favorites 1.0", "")
            MessageBox.Show("Error on favorites table: " & ex.Message, "Database cleanup 1", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' Second pass removes duplicate favorites. Rows are sorted by StationId, and teller
            ' holds the last id seen, so for ids 5, 5, 7 the second 5 is deleted and 7 then
            ' becomes teller. The last-played entry keyed by the negated link Id is deleted with
            ' it.
            Using favs As DataTable = dbuser.GetData("SELECT Id, StationId FROM tblFavoritesLink WHERE StationId>0 ORDER BY StationId ASC")
                If favs.Rows.Count > 0 Then
                    Dim teller As Integer = 0
                    For i As Integer = 0 To favs.Rows.Count - 1
                        ' teller starts at 0 and the query returns only positive ids, so the first
                        ' row always goes to the Else branch and seeds teller.
                        If favs.Rows(i)("StationId") = teller Then
                            If dbuser.Delete("tblFavoritesLink", "Id=" & favs.Rows(i)("Id")) Then
                                iFav += 1
                            End If
                            If dbuser.Delete("tblLastPlayed", "StationId=" & favs.Rows(i)("Id") * -1) Then iLastPlayed += 1
                        Else
                            teller = favs.Rows(i)("StationId")
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Favorites 1.1", "")
            MessageBox.Show("Error on favorites table: " & ex.Message, "Database cleanup 1.1", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' Third pass over last played: a negative StationId names a favorites link by its
            ' negated Id and is removed once that link is gone. Other ids are checked against
            ' tblStations the same way as in the first pass.
            Using favs As DataTable = dbuser.GetData("SELECT StationId FROM tblLastPlayed")
                If favs.Rows.Count > 0 Then
                    For i As Integer = 0 To favs.Rows.Count - 1
                        If favs.Rows(i)("StationId") < 0 Then
                            'Userlist
                            Using table7 As DataTable = dbuser.GetData("SELECT FavId FROM tblFavoritesLink WHERE Id=" & favs.Rows(i)("StationId") * -1 & " LIMIT 1")
                                If table7.Rows.Count = 0 Then
                                    If dbuser.Delete("tblLastPlayed", "StationId=" & favs.Rows(i)("StationId")) Then iLastPlayed += 1
                                End If
                            End Using
                        Else
                            'SQL/BR
                            Using table As DataTable = dbdata.GetData("SELECT StationName,sUrl FROM tblStations WHERE StationId=" & favs.Rows(i)("StationId") & " LIMIT 1")
                                If table.Rows.Count = 0 OrElse table.Rows(0)("StationName") = "" OrElse table.Rows(0)("sUrl") = "" Then
                                    If dbuser.Delete("tblLastPlayed", "StationId=" & favs.Rows(i)("StationId")) Then iLastPlayed += 1
                                End If
                            End Using
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "LastPlayed 1.0", "")
            MessageBox.Show("Error on last played table: " & ex.Message, "Database cleanup 2", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' Fourth pass: the candidates are stations that belong to no group. Those still
            ' referenced by tblFavorites, and then those with a positive last-played entry, are
            ' removed from the in-memory list, and every station left is deleted.
            Using tableGS As DataTable = dbdata.GetData("SELECT StationId FROM tblStations WHERE StationId NOT IN (Select StationId FROM tblGroupStation)")
                If tableGS.Rows.Count > 0 Then
                    Dim res1 As Integer
                    Dim drow1 As DataRow()
                    Using table2 As DataTable = dbdata.GetData("SELECT StationId FROM tblStations WHERE StationId IN (Select StationId FROM tblFavorites)")
                        If table2.Rows.Count > 0 Then
                            For i As Integer = 0 To table2.Rows.Count - 1
                                ' Each referenced id is looked up in the candidate table, and only
                                ' the first matching row is removed. For example, candidates 3, 8
                                ' and 9 with a favorite of 8 leave 3 and 9.
                                drow1 = tableGS.Select("StationId=" & table2.Rows(i)("StationId"))
                                If drow1.Count > 0 Then
                                    res1 = tableGS.Rows.IndexOf(drow1(0))
                                    tableGS.Rows.RemoveAt(res1)
                                End If
                            Next
                        End If
                    End Using
                    ' The last-played filter runs only if candidates remain after the favorites
                    ' filter.
                    If tableGS.Rows.Count > 0 Then
                        Using table3 As DataTable = dbuser.GetData("SELECT StationId FROM tblLastPlayed WHERE StationId>0")
                            If table3.Rows.Count > 0 Then
                                For i As Integer = 0 To table3.Rows.Count - 1
                                    drow1 = tableGS.Select("StationId=" & table3.Rows(i)("StationId"))
                                    If drow1.Count > 0 Then
                                        res1 = tableGS.Rows.IndexOf(drow1(0))
                                        tableGS.Rows.RemoveAt(res1)
                                    End If
                                Next
                            End If
                        End Using
                    End If
                    If tableGS.Rows.Count > 0 Then
                        For i As Integer = 0 To tableGS.Rows.Count - 1
                            dbdata.Delete("tblStations", "StationId=" & tableGS.Rows(i)("StationId"))
                            iStations += 1
                        Next
                    End If
                End If
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Stations 1.0", "")
            MessageBox.Show("Error on stations table: " & ex.Message, "Database cleanup 3", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' Fifth pass: stations with an empty URL are deleted, counting each delete call.
            Using table8 As DataTable = dbdata.GetData("SELECT StationId FROM tblStations WHERE sUrl=''")
                If table8.Rows.Count > 0 Then
                    For i As Integer = 0 To table8.Rows.Count - 1
                        dbdata.Delete("tblStations", "StationId=" & table8.Rows(i)("StationId"))
                        iStations += 1
                    Next
                End If
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Stations 1.1", "")
            MessageBox.Show("Error on stations table: " & ex.Message, "Database cleanup 4", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        MessageBox.Show("Cleaned up the database, some stats: " & Environment.NewLine & "Removed favorites: " & iFav & Environment.NewLine & "Removed last played: " & iLastPlayed & Environment.NewLine & "Removed stations: " & iStations, "Database cleanup stats", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Both buttons are re-enabled only when this point is reached.
        btnDbClean.Enabled = True
        btnDbClear.Enabled = True
    End Sub

    Private Sub BtnServerStats_Click(sender As Object, e As EventArgs) Handles BtnServerStats.Click
        ' The button is disabled to block repeat requests. GetDbInfo turns it back on only on its
        ' error paths.
        BtnServerStats.Enabled = False
        GetDbInfo(True)
    End Sub

    Private Sub ChkRecCut_CheckedChanged(sender As Object, e As EventArgs) Handles ChkRecCut.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub CbRecCueSheet_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbRecCueSheet.SelectedIndexChanged
        ChkSettings()
        ' The cut option is available only when the cue-sheet choice is not item 0.
        If CbRecCueSheet.SelectedIndex <> 0 Then
            ChkRecCut.Enabled = True
        Else
            ChkRecCut.Enabled = False
        End If
    End Sub

    Private Sub CbStationStatus_CheckedChanged(sender As Object, e As EventArgs) Handles cbStationStatus.CheckedChanged
        ChkSettings()
    End Sub

    Private Sub BtnProfileRefresh_Click(sender As Object, e As EventArgs) Handles BtnProfileRefresh.Click
        ProfileRefresh()
    End Sub

    Private Sub CbSoundOverride_CheckedChanged(sender As Object, e As EventArgs) Handles cbSoundOverride.CheckedChanged
        ' A pre-buffer override disables the manual pre-buffer trackbar.
        tbPreBuff.Enabled = Not cbSoundOverride.Checked
        ChkSettings()
    End Sub

    Private Sub CbDarkMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbDarkMode.SelectedIndexChanged
        ChkSettings()
    End Sub

    Private Sub BtnPopupTest_Click(sender As Object, e As EventArgs) Handles BtnPopupTest.Click
        ' Shows the deskband using the current settings, without saving.
        FrmMain.UpdateDeskband()
    End Sub

    Private Sub CbIbNotOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles CbIbNotOnTop.CheckedChanged
        ChkSettings()
    End Sub

    ''' <summary>
    ''' Lists the profiles found as per-user database files next to the executable. For example,
    ''' "ts_user_guest.db" appears as "guest".
    ''' </summary>
    Private Sub ProfileRefresh()
        LbProfiles.Items.Clear()

        Try
            Dim s() = Directory.GetFiles(Application.StartupPath, "ts_user_*.db", SearchOption.TopDirectoryOnly)
            Dim names = s.Select(Function(nm) IO.Path.GetFileName(nm))
            If names.Count = 0 Then Exit Sub

            For Each ItemX As String In names
                ' Only names that start with the prefix are listed. Every occurrence of "ts_user_"
                ' and ".db" is stripped from the name shown.
                If ItemX.IndexOf("ts_user_") = 0 Then
                    LbProfiles.Items.Add(ItemX.Replace("ts_user_", "").Replace(".db", ""))
                End If
            Next
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Settings: ProfileRefresh", "")
        End Try
    End Sub

    Private Sub LbProfiles_DoubleClick(sender As Object, e As EventArgs) Handles LbProfiles.DoubleClick
        ' Double-clicking empty space selects nothing, so this returns without opening a form.
        If LbProfiles.SelectedItem Is Nothing Then Exit Sub

        ' The default instance of the profile form is loaded, shown modally and disposed, so a
        ' later double-click gets a fresh default instance.
        FrmProfileStations.LoadUserProfile(LbProfiles.SelectedItem.ToString)
        FrmProfileStations.ShowDialog()
        FrmProfileStations.Dispose()
    End Sub
End Class
