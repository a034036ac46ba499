''' <summary>
''' Settings window that shows the program and user settings in controls, tracks whether any control
''' differs from the stored values, and writes them back on Save. Load builds the panel table and
''' the navigation list and fills every control while bLoaded is False. Shown then sets bLoaded, and
''' from that point control events reach ChkSettings, which enables Save and renames Cancel only
''' when something differs. Each navigation index matches a PanelEntries id, so selecting an entry
''' leaves one panel visible. Further panels show database statistics and clean-ups, detect cloud
''' backup folders and import snapshots, list user profiles and run a stream device diagnostic.
''' </summary>
Public Class FrmSettings
    ''' <summary>
    ''' Read once when the form is created. BtnSave_Click replaces it after the dark mode setting
    ''' changes, and WndProc and ShowReport always use the value held here at that moment.
    ''' </summary>
    Private FormTheme As DarkMode.Theme = GetUserTheme()

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Every message is handed to DarkMode with the current theme first, and the base handler
        ' still runs for it afterwards.
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The settings window shows the same icon as the main form, and ShowReport copies this
        ' icon into its own dialog.
        Me.Icon = FrmMain.Icon
        ' Order matters: PanelEntries must exist before FillNavigation reads it. LoadSettings
        ' fills the combo boxes before TranslateFixedLists restores their selected indices, and
        ' ProfileRefresh fills the profile list.
        BuildPanelEntries()
        FillNavigation()
        LoadSettings()
        ProfileRefresh()
        TranslateFixedLists()
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
    End Sub

    Private Sub FrmSettings_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        pbIbExample.Refresh()
        ' The form size is fixed here. Each panel's size and position come from SetPanels, which
        ' runs a few lines later.
        Me.Size = New Size(650, 353)
        ' From here on, control change events reach a real comparison in ChkSettings. Everything
        ' filled during Load ran with bLoaded False, so those initial values never counted as
        ' changes.
        bLoaded = True
        ' Only local figures are shown here. Server totals are fetched only when BtnServerStats is
        ' clicked.
        Call GetDbInfo(False)
        Call SetPanels()
        ' Selecting index 0 raises ListBox1_SelectedIndexChanged, and ShowPanel then leaves the
        ' General panel (id 0) as the only visible one.
        ListBox1.SelectedIndex = 0
        ListBox1.Select()
        ' Translate 
        ModLanguage.ApplyToForm(Me)
    End Sub

    Private Sub FrmSettings_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Dispose the data 
        TextFontLarge.Dispose()
        ' The font and both brushes are owned by this form and are released when it closes.
        ' Earlier brush pairs were already disposed by UpdateBrushes.
        ShadowBrush.Dispose()
        LabelBrush.Dispose()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' A disabled Save button means the controls match the stored settings, so the button acts
        ' as Close. Otherwise it reverts the controls to the stored values and keeps the form
        ' open; because bLoaded is True at that point, the ChkSettings call at the end of
        ' LoadSettings disables Save again.
        If btnSave.Enabled = False Then
            Me.Close()
        Else
            Call LoadSettings()
        End If
    End Sub

    '###########################################################
    '  Function to place all the panels on the correct place 
    '  within the settings form
    '###########################################################
    Dim PanelEntries As (Integer, Panel, String)()

    ''' <summary>
    ''' Each tuple holds (panel id, panel, English label). The id equals the tuple's position, and
    ''' ShowPanel compares it with the navigation list's SelectedIndex, so the order here is also
    ''' the order of the navigation list.
    ''' </summary>
    Private Sub BuildPanelEntries()
        PanelEntries =
        {
            (0, PnlGeneral, "General"),
            (1, PnlVisuals, "Visuals"),
            (2, PnlVisualsExt, "Visuals 2"),
            (3, PnlRecording, "Recording"),
            (4, PnlSoundcard, "Soundcard"),
            (5, PnlHotkeys, "Hotkeys"),
            (6, PnlProfiles, "Profiles"),
            (7, PnlBackup, "Backup"),
            (8, PnlDb, "Database")
        }
    End Sub

    Private Sub FillNavigation()
        ' The current selection is kept so that a rebuild after a language change stays on the
        ' same panel, because Items.Clear resets the selection.
        Dim PreviousIndex As Integer = ListBox1.SelectedIndex
        ' Labels are stable native keys, so always store English first.
        ' ModLanguage translates the currently selected list consistently.
        ListBox1.BeginUpdate()
        Try
            ListBox1.Items.Clear()
            For Each E In PanelEntries
                ' Each label passes through T and one item is added per PanelEntries entry, so the
                ' list index and the panel id stay aligned.
                ListBox1.Items.Add(T(E.Item3))
            Next
        Finally
            ListBox1.EndUpdate()
        End Try
        ' The selection is restored only while it is still in range. On the first fill
        ' PreviousIndex is -1 and nothing is selected until Shown selects index 0.
        If PreviousIndex >= 0 AndAlso PreviousIndex < ListBox1.Items.Count Then
            ListBox1.SelectedIndex = PreviousIndex
        End If
    End Sub

    ' Translates dropdown lists filled in code. Their stable item values are
    ' their English settings keys; setting Items.Clear also clears SelectedIndex,
    ' so preserve and restore it without saving settings.
    Private Sub TranslateFixedLists()
        ' Only these combo boxes have their item texts replaced. Settings are stored by index, so
        ' translating the text does not change what Save writes.
        Dim Combos As ComboBox() = {
            cbGenUpd, CbDarkMode, cbIconColor, cbGenSongTicker, CbRecCueSheet
        }
        For Each Combo In Combos
            Dim PreviousLoaded As Boolean = bLoaded
            ' bLoaded is cleared for each combo so that SelectedIndexChanged events raised while
            ' items are replaced and the index is restored do not compare half-filled lists. The
            ' Finally puts back the earlier value, which is False during Load and True when Save
            ' switches the language.
            bLoaded = False
            Try
                Dim PreviousIndex As Integer = Combo.SelectedIndex
                ModLanguage.TranslateItems(Combo.Items, Combo)
                ' If translation leaves fewer items than before, the old index is not restored and
                ' the combo stays without a selection.
                If PreviousIndex >= 0 AndAlso PreviousIndex < Combo.Items.Count Then
                    Combo.SelectedIndex = PreviousIndex
                End If
            Finally
                bLoaded = PreviousLoaded
            End Try
        Next
    End Sub

    Private Sub FillLanguages()
        CbLanguage.Items.Clear()
        ' An empty stored code means no language was chosen yet, so the PC default decides which
        ' entry starts out selected. Save later stores whichever entry is selected then.
        Dim CurrentCode As String = UserSettings.GetString("Language", "")
        If CurrentCode.Length = 0 Then CurrentCode = ModLanguage.DefaultForThisPc()

        ' Stays 0 when no available language matches, so the first entry is selected. If several
        ' entries share the same code, the last match wins.
        Dim SelectedIndex As Integer = 0
        For Each Info In ModLanguage.AvailableLanguages()
            CbLanguage.Items.Add(Info)
            If String.Equals(Info.Code, CurrentCode, StringComparison.OrdinalIgnoreCase) Then
                SelectedIndex = CbLanguage.Items.Count - 1
            End If
        Next
        ' Called from LoadSettings while bLoaded is False, so the SelectedIndexChanged raised here
        ' is not counted as a change.
        If CbLanguage.Items.Count > 0 Then CbLanguage.SelectedIndex = SelectedIndex
    End Sub

    Private Function SelectedLanguageCode() As String
        ' Falls back to the active language when nothing is selected or the item is not a
        ' LanguageInfo. ChkSettings and Save then see no language change.
        Dim Info = TryCast(CbLanguage.SelectedItem, ModLanguage.LanguageInfo)
        Return If(Info IsNot Nothing, Info.Code, ModLanguage.CurrentLanguage)
    End Function

    Private Sub ShowPanel(PanelId As Integer)
        For Each E In PanelEntries
            ' Only the entry whose id equals PanelId stays visible. A PanelId of -1, which means
            ' no navigation selection, hides every panel.
            E.Item2.Visible = (E.Item1 = PanelId)
        Next
    End Sub

    Private Sub SetPanels()
        ' Every panel gets the same size and top-left point, overriding its designer layout, so
        ' the panels overlap and ShowPanel's visibility choice decides which one is seen.
        Dim newPanelSize As New Size(465, 341)
        Dim newPanelLocation As New Point(147, 12)
        For Each E In PanelEntries
            E.Item2.Size = newPanelSize
            E.Item2.Location = newPanelLocation
        Next
    End Sub

    '###########################################################
    '  Function to load all the settings
    '###########################################################
    Private bLoaded As Boolean = False

    Private Sub LoadSettings()
        ' The current guard is saved so this method works both before Shown (False) and from
        ' Cancel (True) without changing it. While the guard is False, control events raised by
        ' the assignments below skip the comparison.
        Dim PreviousLoaded As Boolean = bLoaded
        bLoaded = False

        Try
            ' SelectIndex falls back to item 0 when a stored index lies outside the list, so a
            ' stale value never throws.
            SelectIndex(cbGenUpd, ProgSettings.GetInteger("UpdProg", 0))
            chkGenUpdLst.Checked = ProgSettings.GetBoolean("UpdLst", False)
            txtGenProxy.Text = UserSettings.GetString("Proxy", "")

            SelectIndex(cbIconColor, UserSettings.GetInteger("Icon", 0))
            chkAutoPlay.Checked = UserSettings.GetBoolean("PlayLast", False)
            cbGenLogin.Checked = UserSettings.GetBoolean("StartLogin", False)
            chkInfobar.Checked = UserSettings.GetBoolean("Infobar", False)
            chkIbFilter.Checked = UserSettings.GetBoolean("IbFilter", False)
            chkIbShadow.Checked = UserSettings.GetBoolean("IbShadow", False)
            ' Colors are stored as ARGB integers. These defaults match the ones in ChkSettings; if
            ' they differed, a color that was never saved would show as a change.
            ColorShadow = Color.FromArgb(UserSettings.GetInteger("IbShCol", System.Drawing.Color.Black.ToArgb))
            ColorLabel = Color.FromArgb(UserSettings.GetInteger("IbTxtCol", System.Drawing.Color.Orange.ToArgb))
            ' New brushes must exist before the preview is repainted, because PbIbExample_Paint
            ' draws with ShadowBrush and LabelBrush.
            UpdateBrushes()
            pbIbExample.Refresh()
            CbIbNotOnTop.Checked = UserSettings.GetBoolean("NotOnTop", False)
            SelectIndex(cbGenSongTicker, UserSettings.GetInteger("SongTicker", 2))
            chkGenPopup.Checked = UserSettings.GetBoolean("Popup", False)

            Dim LPMI As Integer = UserSettings.GetInteger("LastPlayedList", 50)
            ' A stored value outside the trackbar range is reset to 50 rather than clamped: if the
            ' maximum were 100, a stored 500 would become 50, not 100.
            If LPMI < tbLPMI.Minimum OrElse LPMI > tbLPMI.Maximum Then
                LPMI = 50
            End If
            tbLPMI.Value = Math.Max(tbLPMI.Minimum, Math.Min(tbLPMI.Maximum, LPMI))
            cbStationStatus.Checked = UserSettings.GetBoolean("StationState", False)
            CbMediaControls.Checked = UserSettings.GetBoolean("MediaControls", False)
            SelectIndex(CbDarkMode, UserSettings.GetInteger("DarkMode", 0))
            FillLanguages()

            ' === RECORDING SETTINGS ===
            txtGenRecord.Text = UserSettings.GetString("RecordDir", "")
            ChkRecCut.Checked = UserSettings.GetBoolean("RecordCut", False)
            SelectIndex(CbRecCueSheet, UserSettings.GetInteger("RecordCueSheet", 0))
            ' The cut option is only enabled when the cue sheet choice is not index 0, the same
            ' rule that CbRecCueSheet_SelectedIndexChanged applies later.
            ChkRecCut.Enabled = (CbRecCueSheet.SelectedIndex <> 0)

            ' === SOUND SETTINGS ===
            Dim Buff As Integer = UserSettings.GetInteger("PreBuff", 5)
            ' The pre-buffer is clamped rather than reset: with a maximum of 15, a stored 30 would
            ' become 15, and a value below the minimum becomes the minimum.
            tbPreBuff.Value = Math.Max(tbPreBuff.Minimum, Math.Min(tbPreBuff.Maximum, Buff))
            cbSoundOverride.Checked = UserSettings.GetBoolean("PreBuffOverride", False)
            ' The manual pre-buffer trackbar is disabled while the override is checked, the same
            ' rule as CbSoundOverride_CheckedChanged.
            tbPreBuff.Enabled = Not cbSoundOverride.Checked

            ' === BACKUP SETTINGS
            TbBackupLocation.Text = UserSettings.GetString("SyncFolder", "")
            CbBackupCreate.Checked = UserSettings.GetBoolean("SyncEnabled", False)
        Catch ex As Exception
            ' A failure is only logged. The Finally still restores bLoaded, and the steps below
            ' still run with whatever controls were filled before the exception.
            Logging.WriteLine("Settings::LoadSettings: " & ex.ToString)
        Finally
            bLoaded = PreviousLoaded
        End Try

        'Update the panel titels
        UpdateScrollLabels()

        ' Fill the devices
        RefreshDevices()

        'Refresh the Backup panel
        RefreshBackupPanel()

        'Check the settings for changes
        ChkSettings()

        ' Runs after the guard is restored. An empty path is accepted; only a path that no longer
        ' exists triggers the prompt. Yes opens the folder browser, which updates txtGenRecord and
        ' calls ChkSettings.
        If txtGenRecord.Text.Length > 0 AndAlso IO.Directory.Exists(txtGenRecord.Text) = False Then
            If LangBox.Show("Your recording directory doesn't exists any more, would you like to set a new directory?",
                 "Tray Stream: Record directory error",
                 MessageBoxButtons.YesNo,
                 MessageBoxIcon.Question,
                 MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                BtnRecFldrRecords_Click(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Select the index if it exists otherwise 0
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Shared Sub SelectIndex(Combo As ComboBox, Index As Integer)
        ' An empty combo keeps SelectedIndex -1. Any index outside the list, for example 7 for a
        ' three-item list, or -1, becomes 0.
        If Combo.Items.Count = 0 Then Exit Sub
        If Index < 0 OrElse Index >= Combo.Items.Count Then Index = 0
        Combo.SelectedIndex = Index
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Make a Dictionary with the soundcard deviceid and name
    '  Then fill up the selections menu
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ReadOnly SoundDevId As New List(Of String)

    Private Sub RefreshDevices()
        ' The combo items and SoundDevId are filled in step, so a combo index also indexes
        ' SoundDevId. Both are cleared together to keep them aligned.
        cmbSoundDevice.Items.Clear()
        SoundDevId.Clear()

        Try
            Dim ConfigDevice As String = UserSettings.GetString("DeviceName", "")

            Dim SelectedDevice = 0
            Dim Devices = modBass.GetDevices(False, True)

            ' A 'Default' entry, whose id is also 'Default', is put first only when no returned
            ' device already has that name (ignoring case).
            If Not Devices.Any(Function(d) String.Equals(d.Name, "Default", StringComparison.OrdinalIgnoreCase)) Then
                cmbSoundDevice.Items.Add("Default")
                SoundDevId.Add("Default")
            End If

            For Each D In Devices
                cmbSoundDevice.Items.Add(D.Name)
                SoundDevId.Add(D.Id)

                ' The stored value may match a device's id or its name, ignoring case. With
                ' several matches the last one is selected; with none, SelectedDevice stays 0, the
                ' first entry.
                If ConfigDevice.Length <> 0 AndAlso
                    (String.Equals(ConfigDevice, D.Id, StringComparison.OrdinalIgnoreCase) OrElse
                     String.Equals(ConfigDevice, D.Name, StringComparison.OrdinalIgnoreCase)) Then
                    SelectedDevice = cmbSoundDevice.Items.Count - 1
                End If
            Next

            ' This raises SelectedIndexChanged and so ChkSettings, which only compares while
            ' bLoaded is True, as on Cancel but not on the first load.
            cmbSoundDevice.SelectedIndex = SelectedDevice
        Catch ex As Exception
            Logging.WriteLine("Settings::RefreshDevices: " & ex.ToString)
            ' If the failure happened partway through the fill, the combo still ends up on its
            ' first entry, so SelectedDeviceId has an id to return.
            If cmbSoundDevice.Items.Count > 0 AndAlso cmbSoundDevice.SelectedIndex < 0 Then
                cmbSoundDevice.SelectedIndex = 0
            End If
        End Try
    End Sub

    Private Function SelectedDeviceId() As String
        Dim Index As Integer = cmbSoundDevice.SelectedIndex
        ' Returns an empty string when nothing is selected or the index is beyond SoundDevId. Save
        ' and ChkSettings treat an empty id as "no device choice" and keep the stored one.
        If Index < 0 OrElse Index >= SoundDevId.Count Then Return ""
        Return SoundDevId(Index)
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Save all the settings of this form
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Nothing is written while Save is disabled, which is the state ChkSettings sets when no
        ' control differs from the stored values.
        If btnSave.Enabled = False Then Exit Sub

        ' Set when the last played count or the station state changes. The station menus are then
        ' rebuilt once, after all settings are saved.
        Dim stationNeedsRefresh As Boolean = False
        Try
            ' -- Program settings --
            ProgSettings.SetValue("UpdProg", cbGenUpd.SelectedIndex)
            ProgSettings.SetValue("UpdLst", chkGenUpdLst.Checked)
            ' Program settings are saved on their own before any user setting, so they stay saved
            ' even if a later step throws.
            ProgSettings.Save()

            ' -- User settings --
            Dim PreviousDarkMode As Integer = UserSettings.GetInteger("DarkMode", 0)
            With UserSettings
                'General
                .SetValue("Proxy", txtGenProxy.Text.Trim)
                .SetValue("Icon", cbIconColor.SelectedIndex)
                .SetValue("PlayLast", chkAutoPlay.Checked)
                .SetValue("StartLogin", cbGenLogin.Checked)
                .SetValue("Popup", chkGenPopup.Checked)
                .SetValue("Infobar", chkInfobar.Checked)
                .SetValue("IbFilter", chkIbFilter.Checked)
                .SetValue("IbShadow", chkIbShadow.Checked)
                .SetValue("IbShCol", ColorShadow.ToArgb)
                .SetValue("IbTxtCol", ColorLabel.ToArgb)
                .SetValue("NotOnTop", CbIbNotOnTop.Checked)
                .SetValue("SongTicker", cbGenSongTicker.SelectedIndex)
                ' The old value is compared before SetValue replaces it, because after that the
                ' difference can no longer be seen.
                If .GetInteger("LastPlayedList", 50) <> tbLPMI.Value Then stationNeedsRefresh = True
                .SetValue("LastPlayedList", tbLPMI.Value)
                If .GetBoolean("StationState", False) <> cbStationStatus.Checked Then stationNeedsRefresh = True
                .SetValue("StationState", cbStationStatus.Checked)
                .SetValue("MediaControls", CbMediaControls.Checked)
                .SetValue("DarkMode", CbDarkMode.SelectedIndex)
                Dim selectedLanguage As String = SelectedLanguageCode()
                ' The selection is compared with the language in effect, not with the stored
                ' setting. SetLanguage below then switches only after everything is saved.
                Dim languageChanged As Boolean = Not String.Equals(
                    CurrentLanguage, selectedLanguage, StringComparison.OrdinalIgnoreCase)
                .SetValue("Language", selectedLanguage)

                'Recording settings
                .SetValue("RecordDir", txtGenRecord.Text.Trim)
                .SetValue("RecordCut", ChkRecCut.Checked)
                .SetValue("RecordCueSheet", CbRecCueSheet.SelectedIndex)
                .SetValue("PreBuff", tbPreBuff.Value)
                .SetValue("PreBuffOverride", cbSoundOverride.Checked)
                Dim selectedDevice As String = SelectedDeviceId()
                ' An empty id never counts as a change and leaves DeviceName untouched. Otherwise
                ' matching ignores case, so a stored 'default' and a selected 'Default' count as
                ' equal and no restart follows.
                Dim deviceChanged As Boolean =
                    selectedDevice.Length > 0 AndAlso
                    Not String.Equals(.GetString("DeviceName", ""),
                                      selectedDevice,
                                      StringComparison.OrdinalIgnoreCase)
                If deviceChanged Then .SetValue("DeviceName", selectedDevice)

                'Backup settings
                .SetValue("SyncFolder", TbBackupLocation.Text.Trim)
                .SetValue("SyncEnabled", CbBackupCreate.Checked)

                ' This modifies the sync modified path in FrmMain
                FrmMain.Sync.Folder = TbBackupLocation.Text.Trim
                FrmMain.Sync.Enabled = CbBackupCreate.Checked

                ' All user values above are written in this single save. The steps below act on
                ' the values that are now stored.
                .Save()

                ' The main form's deskband is updated after every save, whatever changed.
                FrmMain.UpdateDeskband()
                ' The theme is rebuilt only when the dark mode index changed. This form's window
                ' theme, its colors and the main form are then updated together from the new
                ' FormTheme.
                If PreviousDarkMode <> CbDarkMode.SelectedIndex Then
                    FormTheme = GetUserTheme()
                    DarkMode.UpdateWindowTheme(Me, FormTheme)
                    DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
                    FrmMain.RefreshTheme()
                End If
                ' The language switch happens after saving, so the navigation labels and the fixed
                ' combo lists are rebuilt in the new language. TranslateFixedLists keeps their
                ' selections and guards bLoaded while it works.
                If languageChanged Then
                    ModLanguage.SetLanguage(selectedLanguage)
                    FillNavigation()
                    TranslateFixedLists()
                End If
                ' The player restarts last, once DeviceName already holds the new id.
                If deviceChanged Then RestartOnNewDevice()
            End With
            ' Reload all stations in the menus 
            If stationNeedsRefresh Then FrmMain.LoadStationMenus()
        Catch ex As Exception
            ' When a step fails, whatever was saved before it stays saved. The user sees the
            ' message, and ChkSettings below reflects what is actually stored.
            Logging.DumpStringTofile(ex, "frmSettings::BtnSave_Click", "")
            LangBox.Show("Saving the settings gave an error: " & Environment.NewLine & ex.Message, "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End Try
        ' Recomputed here so that after a successful save Save is disabled and Cancel reads Close,
        ' because the stored values now match the controls.
        ChkSettings()
    End Sub

    Private Sub RestartOnNewDevice()
        Try
            ' Set the new device at the Bass.dll level
            FrmMain.Player.InvalidateDevice()
            ' InvalidateDevice runs on every device change. Only a stream that is currently
            ' playing is started again, with IsRestart set before Start is called.
            If FrmMain.Player.IsPlaying Then
                FrmMain.Player.IsRestart = True
                FrmMain.Player.Start(0)
            End If
        Catch ex As Exception
            ' Errors are written to the dump file and not shown to the user; the settings
            ' themselves were already saved.
            Logging.DumpStringTofile(ex, "frmSettings::RestartOnNewDevice", "")
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Check if some settings changed
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub ChkSettings()
        ' Before Shown sets bLoaded, and while LoadSettings or TranslateFixedLists clear it for a
        ' moment, no comparison is made and the Save button keeps its current state.
        If bLoaded = False Then Exit Sub

        Dim Changed As Boolean
        Try
            ' Each control is compared with its stored value, using the same defaults as
            ' LoadSettings. Text boxes are compared trimmed because Save stores them trimmed. The
            ' device counts as changed only when an id is selected, it differs from the stored
            ' one, and the case of nothing stored with the first entry selected does not apply.
            ' For example, a fresh install showing its first entry does not enable Save.
            Changed = (ProgSettings.GetInteger("UpdProg", 0) <> cbGenUpd.SelectedIndex OrElse
                       ProgSettings.GetBoolean("UpdLst", False) <> chkGenUpdLst.Checked OrElse
                       UserSettings.GetString("Proxy", "") <> txtGenProxy.Text.Trim OrElse
                       UserSettings.GetInteger("Icon", 0) <> cbIconColor.SelectedIndex OrElse
                       UserSettings.GetBoolean("PlayLast", False) <> chkAutoPlay.Checked OrElse
                       UserSettings.GetBoolean("StartLogin", False) <> cbGenLogin.Checked OrElse
                       UserSettings.GetBoolean("Popup", False) <> chkGenPopup.Checked OrElse
                       UserSettings.GetBoolean("Infobar", False) <> chkInfobar.Checked OrElse
                       UserSettings.GetBoolean("IbFilter", False) <> chkIbFilter.Checked OrElse
                       UserSettings.GetBoolean("IbShadow", False) <> chkIbShadow.Checked OrElse
                       UserSettings.GetInteger("IbShCol", System.Drawing.Color.Black.ToArgb) <> ColorShadow.ToArgb OrElse
                       UserSettings.GetInteger("IbTxtCol", System.Drawing.Color.Orange.ToArgb) <> ColorLabel.ToArgb OrElse
                       UserSettings.GetBoolean("NotOnTop", False) <> CbIbNotOnTop.Checked OrElse
                       UserSettings.GetInteger("SongTicker", 2) <> cbGenSongTicker.SelectedIndex OrElse
                       UserSettings.GetInteger("LastPlayedList", 50) <> tbLPMI.Value OrElse
                       UserSettings.GetInteger("DarkMode", 0) <> CbDarkMode.SelectedIndex OrElse
                       Not String.Equals(CurrentLanguage, SelectedLanguageCode(),
                       StringComparison.OrdinalIgnoreCase) OrElse
                       UserSettings.GetBoolean("StationState", False) <> cbStationStatus.Checked OrElse
                       UserSettings.GetBoolean("MediaControls", False) <> CbMediaControls.Checked OrElse
                       UserSettings.GetString("SyncFolder", "") <> TbBackupLocation.Text.Trim OrElse
                       UserSettings.GetBoolean("SyncEnabled", False) <> CbBackupCreate.Checked OrElse
                       UserSettings.GetString("RecordDir", "") <> txtGenRecord.Text.Trim OrElse
                       UserSettings.GetBoolean("RecordCut", False) <> ChkRecCut.Checked OrElse
                       UserSettings.GetInteger("RecordCueSheet", 0) <> CbRecCueSheet.SelectedIndex OrElse
                       UserSettings.GetInteger("PreBuff", 5) <> tbPreBuff.Value OrElse
                       UserSettings.GetBoolean("PreBuffOverride", False) <> cbSoundOverride.Checked OrElse
                       (SelectedDeviceId().Length > 0 AndAlso
                        UserSettings.GetString("DeviceName", "") <> SelectedDeviceId() AndAlso
                        Not (UserSettings.GetString("DeviceName", "").Length = 0 AndAlso cmbSoundDevice.SelectedIndex = 0)))
        Catch ex As Exception
            Logging.WriteLine("Settings::ChkSettings: " & ex.ToString)
            ' If reading the stored values fails, Save is enabled so the user can still write the
            ' settings.
            Changed = True
        End Try

        btnSave.Enabled = Changed
        ' Cancel becomes Close when nothing is pending. This matches BtnCancel_Click, which closes
        ' the form only while Save is disabled.
        btnCancel.Text = If(Changed, T("&Cancel"), T("&Close"))
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Make colors for the chosen text color and shadow color
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Dim ColorShadow As Color = Color.Black, ColorLabel As Color = Color.Red
    ''' <summary>
    ''' The initial brushes let the preview paint before LoadSettings runs. UpdateBrushes replaces
    ''' them with brushes in ColorShadow and ColorLabel.
    ''' </summary>
    Dim ShadowBrush As New SolidBrush(Color.Black)
    Dim LabelBrush As New SolidBrush(Color.Red)

    Private Sub UpdateBrushes()
        ' Dispose existing brushes if they exist
        Dim OldShadow = ShadowBrush
        Dim OldLabel = LabelBrush

        ' The new brushes are assigned before the old ones are disposed, so the fields never point
        ' at a disposed brush when the preview repaints.
        ShadowBrush = New SolidBrush(ColorShadow)
        LabelBrush = New SolidBrush(ColorLabel)

        ' Now dispose the old ones after creating new ones
        If OldShadow IsNot Nothing Then OldShadow.Dispose()
        If OldLabel IsNot Nothing Then OldLabel.Dispose()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Draw text with shadow on the example picture box
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ReadOnly TextFontLarge As New Font("Liberation Sans", 14, FontStyle.Bold)
    ReadOnly sExampleText As String = "<Station> - <Title>"

    Private Sub PbIbExample_Paint(sender As Object, e As PaintEventArgs) Handles pbIbExample.Paint
        ' This is the horizontal center of the preview, and the text is centered on it using its
        ' measured width.
        Dim Middle As Single = pbIbExample.Width / 2
        Dim G As Graphics = e.Graphics

        G.Clear(pbIbExample.BackColor)

        Dim txtSize As SizeF = G.MeasureString(sExampleText, TextFontLarge)
        ' For example, a preview 300 wide and text 180 wide give a start of 150 - 90 = 60.
        Dim txtStart As Single = Middle - (txtSize.Width / 2)
        ' The shadow is the same text moved 2 pixels right and down. It is drawn before the label
        ' so the label lies on top of it.
        If chkIbShadow.Checked Then G.DrawString(sExampleText, TextFontLarge, ShadowBrush, txtStart + 2, 2)
        G.DrawString(sExampleText, TextFontLarge, LabelBrush, txtStart, 0)
        G = Nothing
    End Sub

    Private Sub BtnIbText_Click(sender As Object, e As EventArgs) Handles btnIbText.Click
        With ColorDialog1
            ' The dialog opens on the current color. Cancel leaves the color, the brushes and the
            ' preview unchanged.
            .Color = ColorLabel
            If .ShowDialog = DialogResult.OK Then
                ColorLabel = .Color
                ' The brushes are rebuilt before the repaint, and ChkSettings then compares the
                ' new ARGB value with the stored one.
                UpdateBrushes()
                pbIbExample.Refresh()
                ChkSettings()
            End If
        End With
    End Sub

    Private Sub BtnIbShadow_Click(sender As Object, e As EventArgs) Handles btnIbShadow.Click
        With ColorDialog1
            ' Same flow as the text color: the dialog opens on the current shadow color and only
            ' OK applies a new one.
            .Color = ColorShadow
            If .ShowDialog = DialogResult.OK Then
                ColorShadow = .Color
                UpdateBrushes()
                pbIbExample.Refresh()
                ChkSettings()
            End If
        End With
    End Sub

    Private Sub ChkIbShadow_CheckedChanged(sender As Object, e As EventArgs) Handles chkIbShadow.CheckedChanged
        ' The preview draws the shadow only while chkIbShadow is checked, so it is repainted on
        ' every toggle.
        pbIbExample.Refresh()
        ChkSettings()
    End Sub

    Private Sub BtnPopupTest_Click(sender As Object, e As EventArgs) Handles BtnPopupTest.Click
        ' Runs the same main form update that BtnSave_Click runs after saving.
        Call FrmMain.UpdateDeskband()
    End Sub

    Private Sub AnySetting_Changed(sender As Object, e As EventArgs) Handles cmbSoundDevice.SelectedIndexChanged, txtGenProxy.TextChanged, chkAutoPlay.CheckedChanged, chkGenUpdLst.CheckedChanged, cbGenLogin.CheckedChanged, cbGenLogin.CheckedChanged, cbStationStatus.CheckedChanged, chkIbFilter.CheckedChanged, chkGenPopup.CheckedChanged, chkInfobar.CheckedChanged, CbIbNotOnTop.CheckedChanged, cbGenSongTicker.SelectedIndexChanged, txtGenRecord.TextChanged, CbLanguage.SelectedIndexChanged, CbMediaControls.CheckedChanged, TbBackupLocation.TextChanged, CbBackupCreate.CheckedChanged, cbGenUpd.SelectedIndexChanged, CbDarkMode.SelectedIndexChanged, ChkRecCut.CheckedChanged
        ' Shared handler for controls whose only reaction is a change check. Controls with further
        ' effects have their own handlers below.
        Call ChkSettings()
    End Sub

    Private Sub CbIconColor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbIconColor.SelectedIndexChanged
        ' The tray icon changes at once as a preview, before anything is saved. Index 1 uses one
        ' resource, and any other index, including -1, uses the other. On Cancel, SelectIndex sets
        ' the stored index again, and if it differs this handler runs again and restores the icon.
        Call ChkSettings()
        Select Case cbIconColor.SelectedIndex
            Case 1
                FrmMain.NotifyIcon1.Icon = My.Resources.radio_o32
            Case Else
                FrmMain.NotifyIcon1.Icon = My.Resources.radio_bg32
        End Select
    End Sub

    Private Sub CbRecCueSheet_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbRecCueSheet.SelectedIndexChanged
        ' Cutting depends on the cue sheet choice, so the option is disabled for index 0.
        ChkRecCut.Enabled = (CbRecCueSheet.SelectedIndex <> 0)
        ChkSettings()
    End Sub

    Private Sub CbSoundOverride_CheckedChanged(sender As Object, e As EventArgs) Handles cbSoundOverride.CheckedChanged
        ' The manual pre-buffer cannot be changed while the override is active.
        tbPreBuff.Enabled = Not cbSoundOverride.Checked
        ChkSettings()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Updates the title with the settings above the Trackbars
    '  and then checks settings if something changed
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub Scrollbars_Scroll(sender As Object, e As EventArgs) Handles tbPreBuff.Scroll, tbLPMI.Scroll
        ' Fires only when the user scrolls. LoadSettings calls UpdateScrollLabels itself after
        ' setting the trackbar values.
        UpdateScrollLabels()
    End Sub

    Private Sub UpdateScrollLabels()
        ' The labels show the raw trackbar values. For example, a pre-buffer of 5 shows the
        ' translated prefix followed by '5s'.
        lblStreamPB.Text = T("Stream pre-buffer ") & tbPreBuff.Value & "s"
        LblLPMI.Text = T("Last played menu items ") & tbLPMI.Value
        ' The trackbars are not among AnySetting_Changed's sources, so their change check happens
        ' here.
        ChkSettings()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Recording: Browse for a folder where your records will be saved
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub BtnRecFldrRecords_Click(sender As Object, e As EventArgs) Handles btnRecFldrRecords.Click
        With fbd1
            ' Opens at the current folder only while it exists. LoadSettings also calls this when
            ' the stored folder is gone, and the dialog then opens at its default location.
            If IO.Directory.Exists(txtGenRecord.Text) Then .SelectedPath = txtGenRecord.Text
            If .ShowDialog = DialogResult.OK Then
                ' Setting the text also raises TextChanged, which reaches ChkSettings through
                ' AnySetting_Changed.
                txtGenRecord.Text = .SelectedPath
                'Check the settings for changes
                ChkSettings()
            End If
        End With
    End Sub

    Private Sub ShowReport(Title As String, Report As String)
        ' A modal report window built in code. The Using disposes the form and its controls once
        ' it closes.
        Using Dlg As New Form With {
            .Text = Title,
            .Size = New Size(900, 650),
            .StartPosition = FormStartPosition.CenterParent,
            .MinimizeBox = False,
            .ShowInTaskbar = False,
            .Icon = Me.Icon
        }
            Dim ReportBox As New TextBox With {
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Both,
                .WordWrap = False,
                .Font = New Font("Consolas", 9.75),
                .Dock = DockStyle.Fill,
                .Text = Report
            }
            ' Right-to-left flow puts the first button added, Close, at the right edge with Copy
            ' to its left.
            Dim Buttons As New FlowLayoutPanel With {
                .Dock = DockStyle.Bottom,
                .FlowDirection = FlowDirection.RightToLeft,
                .Height = 46,
                .Padding = New Padding(6)
            }
            ' Its DialogResult closes the dialog without any handler.
            Dim CloseButton As New Button With {
                .Text = T("Close"),
                .AutoSize = True,
                .DialogResult = DialogResult.OK
            }
            Dim CopyButton As New Button With {
                .Text = T("Copy"),
                .AutoSize = True
            }
            ' Any clipboard exception is ignored, so a failed copy neither closes the dialog nor
            ' shows an error.
            AddHandler CopyButton.Click, Sub()
                                             Try
                                                 Clipboard.SetText(Report)
                                             Catch
                                             End Try
                                         End Sub
            Buttons.Controls.Add(CloseButton)
            Buttons.Controls.Add(CopyButton)
            ' The fill control is added before the bottom panel. WinForms docks controls in
            ' reverse order, so the buttons take the bottom strip and the text box fills the rest.
            Dlg.Controls.Add(ReportBox)
            Dlg.Controls.Add(Buttons)
            Dlg.AcceptButton = CloseButton
            ' Both Enter and Escape close the dialog.
            Dlg.CancelButton = CloseButton
            ' Borderless report selection is hard to see in dark mode.
            DarkMode.ApplyFormColors(Dlg, DarkMode.IsDarkFor(FormTheme))
            ' Places the caret at the start of the report text.
            ReportBox.SelectionStart = 0
            Dlg.ShowDialog(Me)
            ' The monospaced font was created for this text box alone, so it is disposed once the
            ' dialog has closed.
            ReportBox.Font.Dispose()
        End Using
    End Sub

    '###########################################################
    '  Database stats update
    '###########################################################
    Private Sub GetDbInfo(Optional serverstats As Boolean = False)
        ' Update the server stats if asked
        If serverstats Then LoadServerStats()

        ' The label is rebuilt from scratch. If anything throws, the error is logged and shown and
        ' the label keeps its previous text.
        Try
            Dim DbTotal As New System.Text.StringBuilder
            DbTotal.AppendLine(T("Total DB file(s) size on disk: ") & Convert_MB(DatabaseSize(), True, True))
            DbTotal.AppendLine(T("Program DB structure") & ": v" & ProgSettings.GetInteger("LastDbVersion", 0))
            DbTotal.AppendLine(T("User DB structure") & ": v" & UserSettings.GetInteger("LastDbVersion", 0))
            DbTotal.AppendLine()
            DbTotal.AppendLine(T("Totals:"))
            ' Server totals start at -1 and are appended as '/total' only after LoadServerStats
            ' stored a positive value, for example 'Groups: 12/340'.
            DbTotal.AppendLine(T("Groups: ") & CountOf(dbdata, "tblGroups") &
                               If(group_total > 0, "/" & group_total, ""))
            DbTotal.AppendLine(T("Stations: ") & CountOf(dbdata, "tblStations") &
                               If(station_total > 0, "/" & station_total, ""))
            DbTotal.AppendLine(T("Favorites: ") & CountOf(dbuser, "tblFavoritesLink"))
            ' The last line uses Append rather than AppendLine, so the label does not end in an
            ' empty line.
            DbTotal.Append(T("Played: ") & CountOf(dbuser, "tblLastPlayed"))
            lblDbInfo.Text = DbTotal.ToString
        Catch ex As Exception
            Logging.WriteLine("Settings::GetDbInfo::db error: " & ex.ToString)
            LangBox.Show("DB error: " & ex.Message, "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ' Sum the sizes of the program- and user databases on disk
    Private Shared Function DatabaseSize() As Long
        ' Adds up the program database and the current Windows user's database. A missing or
        ' unreadable file adds 0, so the result is 0 when neither file can be read.
        Dim Total As Long = 0
        Dim Files As String() = {
            "ts_data.db",
            "ts_user_" & Environment.UserName & ".db"
        }
        For Each File In Files
            Try
                Dim Path As String = IO.Path.Combine(Application.StartupPath, File)
                If IO.File.Exists(Path) Then Total += New IO.FileInfo(Path).Length
            Catch
            End Try
        Next
        Return Total
    End Function

    ' Count the rows of a table, or 0 when the table does not exist
    Private Shared Function CountOf(Db As Sqlite_in, Table As String) As Integer
        Try
            ' A Nothing result counts as 0, and any exception, such as a missing table, also gives
            ' 0.
            Dim Result As Object = Db.GetValue("SELECT count(*) FROM " & Table, Nothing)
            Return If(Result Is Nothing, 0, CInt(Result))
        Catch
            Return 0
        End Try
    End Function

    ' Stats from the server: totals in server database
    Private group_total As Integer = -1
    Private station_total As Integer = -1
    Private station_offline As Integer = -1
    Private Sub LoadServerStats()
        ' The server is asked only while at least one total is still -1, whether never fetched or
        ' missing from the last answer. Once all three are known, the button is just re-enabled.
        If group_total >= 0 AndAlso station_total >= 0 AndAlso station_offline >= 0 Then
            BtnServerStats.Enabled = True
            Exit Sub
        End If
        Dim Result As String = ""
        Try
            'Post data
            Dim data As String = "p=" & Program_id & "&ty=stats&v=" & VersionX(True) & "&v2=v2"
            'Send to server
            Result = Http_Request("https://www.radio-stats.example/ts.php", data.Replace(" ", "%20"), False, "")
            If String.IsNullOrWhiteSpace(Result) Then
                LangBox.Show("There has been no answer, please try again later",
                     "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Else
                Dim Normalised As String = Result.TrimStart()
                ' Only an answer that starts with '{' after leading whitespace is parsed as JSON.
                ' Anything else is logged and reported, with a separate message when the text
                ' mentions a timeout.
                If Normalised.StartsWith("{"c) Then
                    Dim json As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(Result)
                    ' The response field must equal the server's success word, ignoring case,
                    ' before the three totals are stored. Each total is -1 when its field is
                    ' missing or not a whole number.
                    If json IsNot Nothing AndAlso
                    json("response") IsNot Nothing AndAlso
                    json("response").ToString.Equals("succesfull",
                                                     StringComparison.InvariantCultureIgnoreCase) = True Then
                        'Parse json
                        group_total = TokenInt(json("groups"))
                        station_total = TokenInt(json("stations"))
                        station_offline = TokenInt(json("stations_offline"))
                    Else
                        ' Parse failed or server answered with a non-successful response
                        LangBox.Show("There has been an error, please try again later",
                                "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    End If
                Else
                    If Normalised.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) > -1 Then
                        Logging.WriteLine("Time out: " & Result)
                        LangBox.Show("There has been an timeout, please try again later",
                             "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Else
                        Logging.WriteLine("Stats non JSON answer: " & Result)
                        LangBox.Show("There has been an error, please try again later",
                             "GetDbInfo Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure also dumps the raw server answer, which is still empty if the request
            ' itself threw.
            Logging.DumpStringTofile(ex, Result, "")
            LangBox.Show("There has been a problem with getting the stats: " & Environment.NewLine & ex.Message, "Stats error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        Finally
            ' On all events enable this button
            BtnServerStats.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' The button is disabled here and re-enabled by LoadServerStats on every path, including its
    ''' early exit when the totals are already known.
    ''' </summary>
    Private Sub BtnServerStats_Click(sender As Object, e As EventArgs) Handles BtnServerStats.Click
        'Disable this button
        BtnServerStats.Enabled = False
        'Get data from the user and server database
        Call GetDbInfo(True)
    End Sub

    ' Read a JSON value as Integer, -1 when it is missing or not a whole number
    Private Shared Function TokenInt(Token As Newtonsoft.Json.Linq.JToken) As Integer
        ' For example, a JSON 42 or "42" gives 42, while 4.5, "abc", a null or a missing token
        ' give -1.
        If Token Is Nothing OrElse Token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return -1
        Dim Number As Integer
        Return If(Integer.TryParse(Token.ToString.Trim, Number), Number, -1)
    End Function

    '###########################################################
    '  Database - clear the favorite en last played database
    '###########################################################
    Private Sub BtnDbClear_Click(sender As Object, e As EventArgs) Handles btnDbClear.Click
        ' Only Yes continues. The reset wipes both databases and both settings stores.
        If LangBox.Show("This will reset everything back to default, no stations no groups and back to default settings!!!" & Environment.NewLine &
                "You want to start over???", "Clear database", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = DialogResult.No Then Exit Sub

        'Disabling buttons
        btnDbClean.Enabled = False
        ' Both database buttons are locked during the reset and re-enabled in the Finally, whether
        ' or not the reset failed.
        btnDbClear.Enabled = False

        Try
            'Stop playing
            FrmMain.Player.Stop()
            'Clear all tables
            dbdata.ClearAllTables()
            dbuser.ClearAllTables()
            ProgSettings.Reset()
            UserSettings.Reset()
            'Recreate the needed stations
            CheckDbOnStartup()
            'Going to stop
            LangBox.Show("Database is now clear, for best performance it's recommended to restart this program", "Clear database restart", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Settings::BtnDbClear", "")
            LangBox.Show("Clearing the database gave an error: " & ex.Message, "Clear database", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Finally
            'Enabling buttons
            btnDbClean.Enabled = True
            btnDbClear.Enabled = True
            'Refresh the db info
            Call GetDbInfo(False)
        End Try
    End Sub

    '###########################################################
    '  Database - clear the cache directory of the station search
    '###########################################################
    Private Sub BtnClearCache_Click(sender As Object, e As EventArgs) Handles BtnClearCache.Click
        ' The directories share one file cache, so one flush clears the results of all of them.
        Call New TuneInDirectory().FlushCache()
        ' Logo files are deleted one by one and the LogoCache folder itself is kept. The first
        ' file that cannot be deleted ends the loop, and the failure is only logged.
        Try
            Dim LogoCache As String = IO.Path.Combine(Application.StartupPath, "FileCache", "LogoCache")
            If IO.Directory.Exists(LogoCache) Then
                For Each Logo As String In IO.Directory.GetFiles(LogoCache)
                    IO.File.Delete(Logo)
                Next
            End If
        Catch ex As Exception
            Logging.WriteLine("Settings::ClearCache: " & ex.Message)
        End Try
    End Sub

    '###########################################################
    '  Database - cleanup the favorite en last played database
    '###########################################################
    Private Sub BtnDbClean_Click(sender As Object, e As EventArgs) Handles btnDbClean.Click
        'Disabling buttons
        btnDbClean.Enabled = False
        ' Both database buttons and the cursor are restored in the Finally, including when a
        ' failed backup leaves early through Exit Sub.
        btnDbClear.Enabled = False
        'Set cursor to wait state
        Me.Cursor = Cursors.WaitCursor
        Dim RemovedFavorites As Integer = 0
        Dim RemovedStations As Integer = 0
        Dim RemovedLastPlayed As Integer = 0

        ' Order matters. Broken favorites go first, then duplicate links and their history, then
        ' last played rows whose link or station is gone, and orphan stations last, so that they
        ' see the final favorites and last played references. A failed backup stops everything
        ' before any row is touched.
        Try
            'Make a backup of the database
            If BackupDatabases() = False Then Exit Sub

            'Remove orphan favorites
            RemovedFavorites += CleanBrokenFavorites()
            'Remove duplicate favorites
            RemovedFavorites += CleanDuplicateFavorites(RemovedLastPlayed)
            'Remove non used last played links
            RemovedLastPlayed += CleanLastPlayed()
            'Remove non used stations
            RemovedStations += CleanOrphanStations()

            'Get the stats
            LangBox.Show("Cleaned up the database, some stats: " & Environment.NewLine &
                 "Removed favorites: " & RemovedFavorites & Environment.NewLine &
                 "Removed last played: " & RemovedLastPlayed & Environment.NewLine &
                 "Removed stations: " & RemovedStations, "Database cleanup stats", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Settings::BtnDbClean", "")
            LangBox.Show("Database cleanup gave an error: " & ex.Message, "Database cleanup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Finally
            'set cursor to default state
            Me.Cursor = Cursors.Default
            'Enabling buttons
            btnDbClean.Enabled = True
            btnDbClear.Enabled = True
            'Refresh the db info
            Call GetDbInfo(False)
        End Try
    End Sub

    ' Duplicate both databases before any cleanup. Returns False when the
    '  backup fails, which cancels the cleanup
    Private Function BackupDatabases() As Boolean
        Try
            ' One stamp is used for both copies: day, month and year, then hours.minutes.seconds,
            ' formatted with the invariant culture so the file name does not depend on regional
            ' settings.
            Dim BackupStamp As String = Date.Now.ToString("ddMMyyyy_HH.mm.ss", Globalization.CultureInfo.InvariantCulture)
            For Each DbFile In {"ts_data.db", "ts_user_" & Environment.UserName & ".db"}
                Dim SourcePath As String = IO.Path.Combine(Application.StartupPath, DbFile)
                ' A database file that does not exist is skipped and does not count as a failure.
                If IO.File.Exists(SourcePath) = False Then Continue For
                Dim BackupPath As String = IO.Path.Combine(Application.StartupPath,
                                                           IO.Path.GetFileNameWithoutExtension(DbFile) & "_" & BackupStamp & ".db")
                ' Never overwrite an existing clean-up backup
                If IO.File.Exists(BackupPath) = False Then IO.File.Copy(SourcePath, BackupPath)
            Next
            ' Returns True even when no file was copied, for example when both databases are
            ' missing.
            Return True
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Settings::BackupDatabases", "")
            LangBox.Show("Could not make a backup of the databases, cleanup cancelled." & Environment.NewLine & ex.Message,
                 "Database cleanup", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return False
        End Try
    End Function

    ' Favorites rows are broken when neither a station row, an link or radiob station is connected to it
    Private Function CleanBrokenFavorites() As Integer
        Dim Removed As Integer = 0
        Try
            Using FavoritesLinks As DataTable = dbuser.GetData("SELECT * FROM tblFavoritesLink")
                ' An empty or unreadable links table means there is nothing to check.
                If FavoritesLinks Is Nothing OrElse FavoritesLinks.Rows.Count = 0 Then Return 0
                'Loop through all the data
                For Count As Integer = 0 To FavoritesLinks.Rows.Count - 1
                    Dim fId As Integer = ColumnInt(FavoritesLinks.Rows(Count), "Id")
                    Dim fStation As Integer = ColumnInt(FavoritesLinks.Rows(Count), "StationId")
                    Dim fFavorite As Integer = ColumnInt(FavoritesLinks.Rows(Count), "FavId")
                    Dim fShout As Integer = ColumnInt(FavoritesLinks.Rows(Count), "ShoutId")
                    Dim fRadioB As Integer = ColumnInt(FavoritesLinks.Rows(Count), "RadiobId")

                    ' The reference columns are checked in this order. A row with both StationId
                    ' and FavId set is judged on StationId alone.
                    If fStation > 0 Then ' In the db StationId > 0
                        ' Both the link and the station row must still exist
                        If StationIsUsable(dbdata, "tblStations", "StationId", fStation) = False Then
                            ' Station rows belong to the program database and may be used
                            ' elsewhere, so only the link is removed, not the station.
                            If dbuser.Delete("tblFavoritesLink", "Id=" & fId) Then Removed += 1
                        End If
                    ElseIf fFavorite > 0 Then
                        ' Both the link and the favorites row must exist
                        If StationIsUsable(dbuser, "tblFavoritesStations", "FavId", fFavorite) = False Then
                            ' For rows in the user database, the unusable row is deleted together
                            ' with its link, but only the link deletion counts toward Removed.
                            dbuser.Delete("tblFavoritesStations", "FavId=" & fFavorite)
                            If dbuser.Delete("tblFavoritesLink", "Id=" & fId) Then Removed += 1
                        End If
                    ElseIf fShout > 0 Then
                        ' Both the link and the shoutcast row must exist
                        If StationIsUsable(dbuser, "tblShoutCast", "ShoutId", fShout) = False Then
                            dbuser.Delete("tblShoutCast", "ShoutId=" & fShout)
                            If dbuser.Delete("tblFavoritesLink", "Id=" & fId) Then Removed += 1
                        End If
                    ElseIf fRadioB > 0 Then
                        ' Both the link and the radio browser row must exist
                        If StationIsUsable(dbuser, "tblRadioBrowser", "Id", fRadioB) = False Then
                            dbuser.Delete("tblRadioBrowser", "Id=" & fRadioB)
                            If dbuser.Delete("tblFavoritesLink", "Id=" & fId) Then Removed += 1
                        End If
                    Else ' Impossible transaction
                        ' A link with no positive reference points at nothing, so it is deleted.
                        If dbuser.Delete("tblFavoritesLink", "Id=" & fId) Then Removed += 1
                    End If
                Next
            End Using
        Catch ex As Exception
            ' An error ends the loop. Removals made before it stay in place and are still
            ' returned.
            Logging.DumpStringTofile(ex, "Favorites 1.0", "")
            LangBox.Show("Error on favorites table: " & ex.Message, "Database cleanup 1", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        Return Removed
    End Function

    ' A station row is usable when it still exists and is a playable entry
    Private Shared Function StationIsUsable(Db As Sqlite_in, Table As String, KeyColumn As String, KeyValue As Integer) As Boolean
        Try
            ' A row is usable only when it exists with both a non-empty StationName and a
            ' non-empty sUrl. For example, a row with an empty sUrl makes its favorite count as
            ' broken.
            Using RowTable As DataTable = Db.GetData("SELECT StationName,sUrl FROM " & Table & " WHERE " & KeyColumn & "=" & KeyValue & " LIMIT 1")
                If RowTable Is Nothing OrElse RowTable.Rows.Count = 0 Then Return False
                Return (SafeStr(RowTable.Rows(0)("StationName")).Length > 0 AndAlso
                        SafeStr(RowTable.Rows(0)("sUrl")).Length > 0)
            End Using
        Catch
            Return True 'Play it safe, don't delete what we can't verify
        End Try
    End Function

    ' Duplicate favorites are when they have the same station
    Private Function CleanDuplicateFavorites(ByRef RemovedLastPlayed As Integer) As Integer
        Dim Removed As Integer = 0
        Try
            ' Rows are sorted by StationId and then by Id, so the first link per station (the
            ' lowest Id) is kept and every later link with the same StationId is deleted.
            Using FavoriteStations As DataTable = dbuser.GetData("SELECT Id, StationId FROM tblFavoritesLink WHERE StationId>0 ORDER BY StationId ASC, Id ASC")
                If FavoriteStations Is Nothing OrElse FavoriteStations.Rows.Count = 0 Then Return 0
                ' Starts at 0, which no row passing the StationId>0 filter can match, so the first
                ' row is kept.
                Dim PreviousStation As Integer = 0
                For Loc As Integer = 0 To FavoriteStations.Rows.Count - 1
                    Dim fStation As Integer = ColumnInt(FavoriteStations.Rows(Loc), "StationId")
                    Dim fLink As Integer = ColumnInt(FavoriteStations.Rows(Loc), "Id")
                    If fStation = PreviousStation Then
                        If dbuser.Delete("tblFavoritesLink", "Id=" & fLink) Then Removed += 1
                        ' Last played stores a favorite as its negated link id, so link 17 appears
                        ' as StationId -17. The history of the removed link is deleted too and
                        ' counted through the ByRef total.
                        If dbuser.Delete("tblLastPlayed", "StationId=" & (fLink * -1)) Then RemovedLastPlayed += 1
                    Else
                        PreviousStation = fStation
                    End If
                Next
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Favorites 1.1", "")
            LangBox.Show("Error on favorites table: " & ex.Message, "Database cleanup 1.1", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        Return Removed
    End Function

    ' Last played can be cleaned up when the station doesn't exists anymore,
    ' is a link in the favorites tab or is a 0 entry
    Private Function CleanLastPlayed() As Integer
        Dim Removed As Integer = 0
        Try
            'Get all stations from the Last played table where stations are not used anymore
            Using LastPlayedTable As DataTable = dbuser.GetData("SELECT StationId FROM tblLastPlayed")
                If LastPlayedTable Is Nothing OrElse LastPlayedTable.Rows.Count = 0 Then Return 0
                For LastPlayedCount As Integer = 0 To LastPlayedTable.Rows.Count - 1
                    Dim LastPlayedStation As Integer = ColumnInt(LastPlayedTable.Rows(LastPlayedCount), "StationId")
                    ' A negative id points at a favorite link (link id = -StationId), a positive
                    ' id at a program station, and 0 at neither.
                    If LastPlayedStation < 0 Then 'It's a favorites station in the db
                        'Get any row from the favorites table
                        Using FavoritesTable As DataTable = dbuser.GetData("SELECT Id FROM tblFavoritesLink WHERE Id=" & (LastPlayedStation * -1) & " LIMIT 1")
                            ' For example, StationId -17 is removed when no link with Id 17
                            ' remains. Because this runs after CleanDuplicateFavorites, histories
                            ' left by deleted links are caught here.
                            If FavoritesTable Is Nothing OrElse FavoritesTable.Rows.Count = 0 Then 'No link between both tables exists anymore
                                'Delete it
                                If dbuser.Delete("tblLastPlayed", "StationId=" & LastPlayedStation) Then Removed += 1
                            End If
                        End Using
                    ElseIf LastPlayedStation > 0 Then 'It's a radio station
                        'Check if the record in the group table exists
                        If StationIsUsable(dbdata, "tblStations", "StationId", LastPlayedStation) = False Then
                            'Delete it, the station doesnt exists any more
                            If dbuser.Delete("tblLastPlayed", "StationId=" & LastPlayedStation) Then Removed += 1
                        End If
                    Else ' Impossible transaction
                        ' A single statement removes every row whose StationId is 0.
                        If dbuser.Delete("tblLastPlayed", "StationId=0") Then Removed += 1
                    End If
                Next
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "LastPlayed 1.0", "")
            LangBox.Show("Error on last played table: " & ex.Message, "Database cleanup 2", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        Return Removed
    End Function

    ' Clean the orphan stations, this means that all stations that do not have a connection within the grouptable and
    '  that isn't in the favorites or last played table will be removed 
    Private Function CleanOrphanStations() As Integer
        Dim Removed As Integer = 0
        Try
            ' Both favorite links and last played can reference a station
            '   by id hence both need checking.
            Dim ReferencedIds As New List(Of Integer)

            ' Stations referenced by a favorite link or by last played are kept even when they
            ' have no group or no URL.
            Using FavoriteLinks As DataTable = dbuser.GetData("SELECT StationId FROM tblFavoritesLink WHERE StationId>0")
                If FavoriteLinks IsNot Nothing Then
                    For Loop1 As Integer = 0 To FavoriteLinks.Rows.Count - 1
                        ReferencedIds.Add(ColumnInt(FavoriteLinks.Rows(Loop1), "StationId"))
                    Next
                End If
            End Using

            Using LastPlayed As DataTable = dbuser.GetData("SELECT StationId FROM tblLastPlayed WHERE StationId>0")
                If LastPlayed IsNot Nothing Then
                    For Loop1 As Integer = 0 To LastPlayed.Rows.Count - 1
                        Dim lId As Integer = ColumnInt(LastPlayed.Rows(Loop1), "StationId")
                        ' Ids are added only once, even when the same station appears in both
                        ' tables.
                        If ReferencedIds.Contains(lId) = False Then ReferencedIds.Add(lId)
                    Next
                End If
            End Using

            'Get the stations without a group or without an url
            Using StationTable As DataTable = dbdata.GetData("SELECT StationId FROM tblStations WHERE StationId NOT IN (SELECT StationId FROM tblGroupStation) OR sUrl=''")
                ' Candidates are stations outside every group or with an empty URL. When there are
                ' none, the method returns 0 early.
                If StationTable Is Nothing OrElse StationTable.Rows.Count = 0 Then Return 0
                For Loc As Integer = 0 To StationTable.Rows.Count - 1
                    Dim sId As Integer = ColumnInt(StationTable.Rows(Loc), "StationId")
                    ' For example, an ungrouped station still used by a favorite is kept, while an
                    ' ungrouped station that nothing references is deleted.
                    If ReferencedIds.Contains(sId) = False Then
                        'The station isnt in any array so can go
                        If dbdata.Delete("tblStations", "StationId=" & sId) Then Removed += 1
                    End If
                Next
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Stations 1.0", "")
            LangBox.Show("Error on stations table: " & ex.Message, "Database cleanup 3", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        Return Removed
    End Function

    '###########################################################
    '  Backup section
    '###########################################################

    ' Detected provider folders; Index matches the ListBox
    ReadOnly DetectedFolders As New List(Of ClsSettingsSync.CloudFolder)
    ''' <summary>
    ''' Provider names and their folders are added in step, so the list box index also indexes
    ''' DetectedFolders. Snapshots are listed only when the sync object reports ready; otherwise the
    ''' found list stays empty.
    ''' </summary>
    Private Sub RefreshBackupPanel()
        Try
            LbBackupProvider.Items.Clear()
            DetectedFolders.Clear()
            For Each Candidate In ClsSettingsSync.DetectFolders()
                LbBackupProvider.Items.Add(Candidate.Provider)
                DetectedFolders.Add(Candidate)
            Next

            LbBackupsFound.Items.Clear()
            If FrmMain.Sync.IsReady = False Then Exit Sub
            For Each Snapshot In FrmMain.Sync.ListSnapshots()
                LbBackupsFound.Items.Add(Snapshot)
            Next
        Catch ex As Exception
            Logging.WriteLine("Settings::RefreshBackupPanel: " & ex.Message)
        End Try
    End Sub

    Private Sub LbBackupProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LbBackupProvider.SelectedIndexChanged
        Dim Index As Integer = LbBackupProvider.SelectedIndex
        ' Choosing a provider only fills the location text. The folder takes effect on Save, and
        ' TextChanged lets ChkSettings enable Save.
        If Index >= 0 AndAlso Index < DetectedFolders.Count Then TbBackupLocation.Text = DetectedFolders(Index).Path
    End Sub

    Private Sub BtnBackupBrowse_Click(sender As Object, e As EventArgs) Handles BtnBackupBrowse.Click
        Using Browser As New FolderBrowserDialog
            ' The dialog opens at the current location only when that folder exists.
            If TbBackupLocation.Text.Length > 0 AndAlso IO.Directory.Exists(TbBackupLocation.Text) Then Browser.SelectedPath = TbBackupLocation.Text
            If Browser.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            TbBackupLocation.Text = Browser.SelectedPath
        End Using
    End Sub

    Private Sub CbBackupCreate_CheckedChanged(sender As Object, e As EventArgs) Handles CbBackupCreate.CheckedChanged
        ' The location box and the browse button are usable only while backups are enabled. The
        ' change check for the checkbox runs through AnySetting_Changed.
        TbBackupLocation.Enabled = CbBackupCreate.Checked
        BtnBackupBrowse.Enabled = CbBackupCreate.Checked
    End Sub

    Private Sub BtnBackupRetrieve_Click(sender As Object, e As EventArgs) Handles BtnBackupRetrieve.Click
        ' Find the selected file
        Dim Snapshot As ClsSettingsSync.SnapshotInfo = TryCast(LbBackupsFound.SelectedItem, ClsSettingsSync.SnapshotInfo)
        ' The list holds the SnapshotInfo items from RefreshBackupPanel. With no selection, or an
        ' item of another type, nothing is imported.
        If Snapshot Is Nothing Then
            LangBox.Show("Select a backup from the list first.",
                 "Retrieve backup", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        ' The button stays disabled during the import and is re-enabled in the Finally.
        BtnBackupRetrieve.Enabled = False
        Try
            ' Only favorites are merged from the snapshot. The result reports how many were added
            ' and how many were already present, for example 'Added: 3' and 'Already had: 10'.
            Dim Merge As ClsSettingsSync.MergeResult = FrmMain.Sync.Import(Snapshot.FilePath, ClsSettingsSync.MergeMode.FavoritesOnly)
            If Merge.Failed Then
                LangBox.Show(Merge.Message, "Retrieve backup", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Else
                LangBox.Show("Added: " & Merge.FavoritesAdded & Environment.NewLine &
                     "Already had: " & Merge.FavoritesSkipped,
                     "Retrieve backup", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                ' The station menus are rebuilt only when the merge added at least one favorite.
                If Merge.FavoritesAdded > 0 Then FrmMain.LoadStationMenus()
            End If
        Finally
            BtnBackupRetrieve.Enabled = True
        End Try
    End Sub

    '###########################################################
    '  Profiles panel: Load all userdata databases
    '###########################################################
    Private Sub ProfileRefresh()
        LbProfiles.Items.Clear()
        Try
            ' Profiles are the user database files next to the program. The name shown is the file
            ' name without its 8-character prefix 'ts_user_', so ts_user_Guest.db is listed as
            ' Guest.
            For Each Dbfile In IO.Directory.GetFiles(Application.StartupPath, "ts_user_*.db", IO.SearchOption.TopDirectoryOnly)
                Dim FileName As String = IO.Path.GetFileNameWithoutExtension(Dbfile)
                ' The prefix is checked again, ignoring case, before its 8 characters are cut off.
                If FileName.StartsWith("ts_user_", StringComparison.OrdinalIgnoreCase) = False Then Continue For
                LbProfiles.Items.Add(FileName.Substring(8))
            Next
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Settings: ProfileRefresh", "")
        End Try
    End Sub

    Private Sub BtnProfileRefresh_Click(sender As Object, e As EventArgs) Handles BtnProfileRefresh.Click
        Call ProfileRefresh()
    End Sub

    Private Sub LbProfiles_DoubleClick(sender As Object, e As EventArgs) Handles LbProfiles.DoubleClick
        If LbProfiles.SelectedItem Is Nothing Then Exit Sub
        Dim Profile As String = LbProfiles.SelectedItem.ToString
        ' Uses the default form instance: the profile is loaded before the modal dialog opens, and
        ' disposing it afterwards gives the next double-click a fresh instance.
        FrmProfileStations.LoadUserProfile(Profile)
        FrmProfileStations.ShowDialog()
        FrmProfileStations.Dispose()
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        ' The selected index is passed straight to ShowPanel as a panel id, which relies on
        ' PanelEntries ids matching list positions.
        ShowPanel(ListBox1.SelectedIndex)
    End Sub

    ' Open all the devices and show the report
    '   Show everything and what goes wrong so may be helpfull at the support :)
    Private Async Sub BtnStreamTest_Click(sender As Object, e As EventArgs) Handles BtnStreamTest.Click
        ' The button is disabled and relabelled while the diagnosis runs. The Finally restores the
        ' label, the cursor and the button even when the test throws.
        BtnStreamTest.Enabled = False
        Dim OriginalLabel As String = BtnStreamTest.Text
        BtnStreamTest.Text = T("Searching...")
        Me.Cursor = Cursors.WaitCursor
        Try
            'Set some info
            ClsUpnpRenderer.UserAgent = VersionX(True) & " UPnP/1.0"
            Dim DeviceDetect As New ClsUpnpRenderer
            ' After the await, execution continues on the UI thread, so ShowReport can open its
            ' dialog directly.
            Dim Report As String = Await DeviceDetect.DiagnoseAsync(5000)
            ShowReport(T("Stream device test"), Report)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "Settings::BtnStreamTest", "")
            LangBox.Show("The test failed: " & ex.Message, "Stream device test",
                 MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        Finally
            Me.Cursor = Cursors.Default
            BtnStreamTest.Text = OriginalLabel
            BtnStreamTest.Enabled = True
        End Try
    End Sub

End Class
