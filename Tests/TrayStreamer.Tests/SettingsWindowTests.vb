Imports System.Net
Imports System.Threading
Imports Tray_Streamer

''' <summary>
''' The settings window, popup, stream info, language, theme and help menu, reached from FrmMain as
''' the user reaches them, each test in a program folder of its own. A timer plays the user: it
''' acts on the forms that open and answers their message boxes. The program's own server is
''' reached through a proxy on a closed local port, so nothing leaves the machine.
''' </summary>
<Collection("Program")>
Public Class SettingsWindowTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor installs a Windows Forms context, and Dispose puts this one back once the
    ''' test is done.
    ''' </summary>
    Private ReadOnly OldContext As SynchronizationContext = SynchronizationContext.Current
    Private ReadOnly Program As ProgramFolder
    ''' <summary>
    ''' DefaultWebProxy is shared by the whole process, so the old proxy is kept and restored in
    ''' Dispose.
    ''' </summary>
    Private ReadOnly OldProxy As IWebProxy
    ' The desktop opener, noting what it was asked to open
    Private ReadOnly Opener As New DesktopOpener()
    ''' <summary>
    ''' Every timer that Play starts. Dispose stops them first, so that no tick acts on forms while
    ''' they are being torn down.
    ''' </summary>
    Private ReadOnly Players As New List(Of System.Windows.Forms.Timer)
    ' Texts of the message boxes the player answered
    Private ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' The Windows Forms context lets BeginInvoke and posted work run on this thread's message
    ''' loop. Each test then gets fresh databases in its own folder, an empty current station and
    ''' English texts.
    ''' </summary>
    Public Sub New()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Program = New ProgramFolder("ts_set_", CreateDatabases:=True)
        modTS.Station = New StationDataSmall
        ModLanguage.SetLanguage("en")
        ' As at the start of the program: no visuals window over the info bar
        Main.VisualsShown = False

        OldProxy = WebRequest.DefaultWebProxy
        ' The port was free when ClosedPort asked for it, so every request through this proxy
        ' fails to connect and the program takes its error path without leaving the machine.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & ClosedPort())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Player In Players
            Player.Dispose()
        Next
        ' Copied into a list first, because disposing a form removes it from OpenForms. The
        ' default FrmMain instance is kept, since all the tests share it.
        For Each Frm In Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f IsNot FrmMain).ToList
            Frm.Dispose()
        Next
        ' The language goes back to English before the program folder and its Languages files are
        ' deleted.
        ModLanguage.SetLanguage("en")
        WebRequest.DefaultWebProxy = OldProxy
        Opener.Dispose()
        Program.Dispose()
        ' The synchronization context is put back last, after everything that may still post to it
        ' is gone.
        SynchronizationContext.SetSynchronizationContext(OldContext)
    End Sub

    ''' <summary>
    ''' Plays the user while the program runs: every message box gets Reply (its text is kept in
    ''' Messages), and the acts, made by Act, each serve the next open form of their type in turn.
    ''' </summary>
    Private Sub Play(Reply As DialogResult, ParamArray Acts As KeyValuePair(Of Type, Action(Of Form))())
        ' The acts are served strictly in the order given. Each one waits for a visible form whose
        ' type is exactly its own; a subclass does not match.
        Dim Todo As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))(Acts)
        ' Forms already answered or already given an act. A box that stays visible over several
        ' ticks is answered only once, and a form is never served twice.
        Dim Done As New HashSet(Of Form)
        Dim Player As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler Player.Tick,
            Sub()
                ' A snapshot of the open forms, because the answers and acts below can close forms
                ' while the list is being walked.
                Dim Forms = Application.OpenForms.Cast(Of Form).ToList
                Dim BoxOpen As Boolean = False
                For Each Frm As Form In Forms
                    Dim Text As String = MessageBoxText(Frm)
                    If Text Is Nothing Then Continue For
                    BoxOpen = True
                    ' A box counts as open even after it has been answered or hidden, so that no
                    ' act starts until it has really gone.
                    If Not Frm.Visible OrElse Done.Contains(Frm) Then Continue For
                    Done.Add(Frm)
                    Messages.Add(Text)
                    Frm.DialogResult = Reply
                Next
                ' A form that opened a box is still loading or busy: it is served on a later tick
                If BoxOpen Then Return
                For Each Frm As Form In Forms
                    If Not Frm.Visible OrElse Done.Contains(Frm) Then Continue For
                    If Todo.Count > 0 AndAlso Todo.Peek.Key Is Frm.GetType Then
                        ' Run after this tick, so the timer goes on (and answers) while the act
                        ' waits on a box.
                        Done.Add(Frm)
                        ' The act is taken off the queue now, so the next tick cannot hand the
                        ' same act to another form while this one is still waiting to run.
                        Dim Work = Todo.Dequeue().Value
                        ' BeginInvoke posts the act to the form's message queue, and the tick
                        ' returns at once. The timer therefore keeps ticking inside any modal loop
                        ' the act starts, and can answer the boxes it opens.
                        Frm.BeginInvoke(New MethodInvoker(
                            Sub()
                                Try
                                    Work(Frm)
                                Catch ex As Exception
                                    ' Shown among the messages, and the form closed, so the test
                                    ' fails instead of waiting
                                    Messages.Add("ERROR: " & ex.ToString)
                                    ' Closing the form ends the modal call the test made, so the
                                    ' test returns and its assertions fail on the error text.
                                    Frm.Close()
                                End Try
                            End Sub))
                    End If
                Next
            End Sub
        ' The timer is started before the test calls what opens the form. That call blocks until
        ' the dialog closes, and the timer ticks inside the dialog's message loop.
        Players.Add(Player)
        Player.Start()
    End Sub

    Private Shared Function Act(Of T As Form)(Work As Action(Of T)) As KeyValuePair(Of Type, Action(Of Form))
        ' The DirectCast holds because Play hands the wrapped action only a form whose type is
        ' exactly T.
        Return New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(Frm) Work(DirectCast(Frm, T)))
    End Function

    Private Function OpenedPaths() As String()
        Return Opener.Opened()
    End Function

    ''' <summary>
    ''' Icons are compared as the PNG bytes of their bitmaps, since two Icon objects with the same
    ''' picture are not equal as references.
    ''' </summary>
    Private Shared Function IconBytes(Ico As Icon) As Byte()
        Using Bmp = Ico.ToBitmap, Stream As New MemoryStream
            Bmp.Save(Stream, Imaging.ImageFormat.Png)
            Return Stream.ToArray
        End Using
    End Function

    Private Shared Sub AddCatalogStation(Id As String, Name As String, Website As String)
        modTS.dbdata.Insert("tblStations", "'StationId','StationName','location','wUrl','sUrl','StationType','StationDes','StationState','StationLastUpdate'",
                            Row(Id, Name, "", Website, "http://127.0.0.1/" & Id, "1", "", "1", "1"), Nothing)
    End Sub

    <Fact>
    Public Sub CtrlPOpensEveryPanelAndTheMainWindowAppliesWhatWasSaved()
        ' Collects the panels that are visible for each entry of the navigation list. 9 entries
        ' that are all distinct means each of the 9 panels is shown exactly once.
        Dim Shown As New List(Of Panel)
        Dim SavedAndClosed As Boolean = False
        Dim BackupAloneSaves As Boolean = False
        Play(DialogResult.OK,
             Act(Of FrmSettings)(Sub(S)
                 ' The backup folder or its tick alone is a change to save
                 S.TbBackupLocation.Text = Program.Folder
                 ' The backup folder is set and then cleared, and the tick is set and then
                 ' cleared. BackupAloneSaves stays True only if Save was enabled both times.
                 BackupAloneSaves = S.btnSave.Enabled
                 S.TbBackupLocation.Text = ""
                 S.CbBackupCreate.Checked = True
                 BackupAloneSaves = BackupAloneSaves AndAlso S.btnSave.Enabled
                 S.CbBackupCreate.Checked = False
                 Dim Panels = {S.PnlGeneral, S.PnlVisuals, S.PnlVisualsExt, S.PnlRecording, S.PnlSoundcard, S.PnlHotkeys, S.PnlProfiles, S.PnlBackup, S.PnlDb}
                 For i = 0 To S.ListBox1.Items.Count - 1
                     S.ListBox1.SelectedIndex = i
                     Shown.AddRange(Panels.Where(Function(p) p.Visible))
                 Next
                 S.CbDarkMode.SelectedIndex = 1
                 S.chkInfobar.Checked = True
                 S.CbMediaControls.Checked = True
                 S.txtGenProxy.Text = "127.0.0.1:3128"
                 S.cbGenLogin.Checked = True
                 S.tbLPMI.Value = 30
                 S.btnSave.PerformClick()
                 ' After a save, Save is disabled and Cancel is relabelled &Close, which is how
                 ' the window shows there is nothing left to save.
                 SavedAndClosed = Not S.btnSave.Enabled AndAlso S.btnCancel.Text = "&Close"
                 S.btnCancel.PerformClick()
             End Sub))

        ' ChrW(16) is the character that Ctrl+P produces, with P being the 16th letter, passed as
        ' the main window's key handler would receive it.
        CallPrivate(Main, "KeyPressings", New KeyPressEventArgs(ChrW(16)))

        Assert.Equal(9, Shown.Count)
        Assert.Equal(9, Shown.Distinct.Count)
        Assert.True(SavedAndClosed)
        Assert.True(BackupAloneSaves)
        Assert.Equal(1, modTS.UserSettings.GetInteger("DarkMode", 0))
        Assert.True(modTS.UserSettings.GetBoolean("Infobar", False))
        Assert.Equal("127.0.0.1:3128", modTS.UserSettings.GetString("Proxy", ""))
        Assert.True(modTS.UserSettings.GetBoolean("StartLogin", False))
        ' The getter's default of 50 differs from the 30 that was set, so this assertion proves
        ' the value was really saved.
        Assert.Equal(30, modTS.UserSettings.GetInteger("LastPlayedList", 50))
        ' On close the main window takes the dark theme and publishes to the media controls
        Assert.Equal(DarkMode.COL_DARK_BG, Main.BackColor)
        Assert.NotNull(PrivateField(Of Object)(Main, "_MediaControl"))
        Assert.True(Main.mnuConfig.Enabled)
        Assert.Empty(Messages)

        ' The light theme puts the colours back (and the media controls go for the next tests)
        modTS.UserSettings.SetValue("DarkMode", 0)
        modTS.UserSettings.SetValue("MediaControls", False)
        Main.RefreshTheme()
        CallPrivate(Main, "RefreshMediaControl")
        Assert.NotEqual(DarkMode.COL_DARK_BG, Main.BackColor)
    End Sub

    <Fact>
    Public Sub CancelDiscardsTheChangesAndTheTrayIconFollowsTheColour()
        Dim Preview As Byte() = Nothing
        Dim Reverted As Boolean = False
        Play(DialogResult.OK,
             Act(Of FrmSettings)(Sub(S)
                 ' Picking a colour changes the tray icon at once, as a preview. The preview is
                 ' taken before Cancel and compared with the resource afterwards.
                 S.cbIconColor.SelectedIndex = 1
                 Preview = IconBytes(Main.NotifyIcon1.Icon)
                 S.chkGenPopup.Checked = False
                 ' With unsaved changes, Cancel puts the controls back, which Reverted checks. The
                 ' second click then closes the window.
                 S.btnCancel.PerformClick()
                 Reverted = S.cbIconColor.SelectedIndex = 0 AndAlso S.chkGenPopup.Checked AndAlso Not S.btnSave.Enabled
                 S.btnCancel.PerformClick()
             End Sub))

        CallPrivate(Main, "MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)

        Assert.Empty(Messages)
        Assert.Equal(IconBytes(Tray_Streamer.My.Resources.radio_o32), Preview)
        Assert.True(Reverted)
        Assert.Equal(IconBytes(Tray_Streamer.My.Resources.radio_bg32), IconBytes(Main.NotifyIcon1.Icon))
        Assert.Equal(0, modTS.UserSettings.GetInteger("Icon", 0))
        Assert.True(modTS.UserSettings.GetBoolean("Popup", False))
    End Sub

    <Fact>
    Public Sub ARecordFolderThatIsGoneAsksForANewOne()
        ' A recording folder that does not exist, saved to disk so the settings window finds it
        ' when it opens.
        modTS.UserSettings.SetValue("RecordDir", Path.Combine(Program.Folder, "gone"))
        modTS.UserSettings.Save()
        ' No declines to choose a new folder, so the stored path must stay as it was.
        Play(DialogResult.No, Act(Of FrmSettings)(Sub(S) S.Close()))

        CallPrivate(Main, "MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)

        Assert.Equal({"Your recording directory doesn't exists any more, would you like to set a new directory?"}, Messages)
        Assert.Equal(Path.Combine(Program.Folder, "gone"), modTS.UserSettings.GetString("RecordDir", ""))
    End Sub

    <Fact>
    Public Sub ServerInformationEndsInItsErrorMessage()
        Dim ButtonBack As Boolean = False
        Play(DialogResult.OK,
             Act(Of FrmSettings)(Sub(S)
                 ' Entry 8 is the database panel, the same entry that the language test below sees
                 ' translated as "Datenbank". The statistics request fails through the closed
                 ' proxy, and the button is enabled again afterwards.
                 S.ListBox1.SelectedIndex = 8
                 S.BtnServerStats.PerformClick()
                 ButtonBack = S.BtnServerStats.Enabled
                 S.Close()
             End Sub))

        CallPrivate(Main, "MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)

        Assert.Equal({"There has been an error, please try again later"}, Messages)
        Assert.True(ButtonBack)
    End Sub

    <Fact>
    Public Sub PopupTestShowsStationAndTitleInTheInfoBarColours()
        ' FrmMain's Load shows the popup once; it hides itself until a title comes
        Dim Popup = Tray_Streamer.My.MyProject.Forms.FrmPopupWindow
        Popup.Show()
        ' The test first waits until the popup has hidden itself, so that PopupShown can only come
        ' from the test button.
        Assert.True(WaitFor(Function() Not Popup.Visible))
        modTS.UserSettings.SetValue("Infobar", True)
        modTS.UserSettings.SetValue("IbTxtCol", Color.Lime.ToArgb)
        modTS.UserSettings.SetValue("NotOnTop", True)
        modTS.UserSettings.Save()
        modTS.Streaminfo.Station = "Test Radio"
        ' The title carries the station name as a prefix, which the popup drops: "Test Radio:
        ' Artist - Song" becomes "Artist - Song".
        modTS.Streaminfo.Title = "Test Radio: Artist - Song"
        Dim PopupShown As Boolean = False
        Play(DialogResult.OK,
             Act(Of FrmSettings)(Sub(S)
                 S.ListBox1.SelectedIndex = 1
                 S.BtnPopupTest.PerformClick()
                 PopupShown = Popup.Visible
                 S.Close()
             End Sub))

        CallPrivate(Main, "MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)

        Assert.True(PopupShown)
        Dim Field = Function(Name As String) PrivateField(Of Object)(Popup, Name)
        Assert.Equal("Test Radio", CStr(Field("_Station")))
        Assert.Equal("Artist - Song", CStr(Field("_Title")))
        Assert.Equal(Color.Lime.ToArgb, DirectCast(Field("_TextColor"), SolidBrush).Color.ToArgb)
        ' NotOnTop was set above, so the popup must not be topmost.
        Assert.False(Popup.TopMost)
        ' A click on the popup hides it
        CallPrivate(Popup, "PbTitle_Click", Popup.PbTitle, EventArgs.Empty)
        Assert.False(Popup.Visible)
    End Sub

    <Fact>
    Public Sub DeskbandClientGetsTheInfoBarMessages()
        Dim Received As New List(Of String)
        ' A separate FrmMain, not the shared default one, so its pipe server belongs to this test
        ' and the Using disposes the window afterwards.
        Using Frm As New FrmMain()
            CallPrivate(Frm, "StartPipeServer")
            Dim Server = PrivateField(Of NamedPipes.Server)(Frm, "_PipeServer")
            Try
                ' If the server did not start, its last status message becomes the failure text.
                Assert.True(Server.IsRunning, Server.LastStatusMessage)
                modTS.UserSettings.SetValue("Infobar", True)
                modTS.UserSettings.SetValue("IbTxtCol", Color.Red.ToArgb)
                modTS.UserSettings.SetValue("IbShCol", Color.Black.ToArgb)
                modTS.UserSettings.SetValue("IbShadow", True)
                modTS.UserSettings.SetValue("IbFilter", False)
                modTS.UserSettings.Save()
                modTS.Streaminfo.Station = "Test Radio"
                modTS.Streaminfo.Title = "Test Radio: Artist - Song"
                ' The client must use the pipe name the server builds, made from the program name
                ' and its version.
                Using Client As New NamedPipes.Client("TrayStreamer" & VersionX(True), "<PIPE_SECRET>")
                    AddHandler Client.MessageReceived, Sub(Msg) Received.Add(Msg)
                    Client.Start()
                    ' On connect: a default text, then the info bar as it stands
                    Assert.True(WaitFor(Function() Received.Count >= 2))
                    Assert.Equal("UpdateDeskBand=Tray Streamer=stopped", Received(0))
                    ' Commands are joined by backslashes, each one Name=Value. Colours are sent as
                    ' ToArgb integers, and UpdateDeskBand carries station=title with the station
                    ' prefix dropped.
                    Dim Bar = "SetVisible=True\SetTextColor=" & Color.Red.ToArgb & "\SetShadowColor=" & Color.Black.ToArgb & "\ShowShadow=True\Filter=False\UpdateDeskBand=Test Radio="
                    Assert.Equal(Bar & "Artist - Song", Received(1))

                    modTS.Streaminfo.Title = "Test Radio: Next - Tune"
                    ' UpdateDeskband pushes the changed title, which arrives as the third message.
                    Frm.UpdateDeskband()
                    Assert.True(WaitFor(Function() Received.Count >= 3))
                    Assert.Equal(Bar & "Next - Tune", Received(2))
                    Client.Stop()
                End Using
            Finally
                ' The server is stopped in the Finally, so the pipe is freed even when an
                ' assertion fails.
                Server.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StreamInfoTogglesRawTagsCopiesOneOpensTheSiteAndReportsTheStation()
        ' Station 12 has a website, and making it the current station lets the stream info window
        ' look it up.
        AddCatalogStation("12", "Catalog Radio", "http://127.0.0.1/catalog")
        modTS.Station.StationId = 12
        Main.mnuStreamInfo.PerformClick()
        Dim Info = Tray_Streamer.My.MyProject.Forms.FrmStreamInfo
        Try
            Assert.True(Info.Visible)
            ' Two raw header lines. Index 1 below is the StreamTitle line.
            Info.Refresh_Info({"icy-name: Catalog Radio", "StreamTitle='Artist - Song';"})
            Dim Narrow = Info.Width
            Info.cbRawInfo.Checked = True
            ' Showing the raw tags doubles the window's width.
            Assert.Equal(Narrow * 2, Info.Width)
            Info.lbRawInfo.SelectedIndex = 1
            CallPrivate(Info, "LbRawInfo_DoubleClick", Info.lbRawInfo, EventArgs.Empty)
            ' A double-click copies the selected raw line to the clipboard as it stands.
            Assert.Equal("StreamTitle='Artist - Song';", Clipboard.GetText())

            Info.BtnWebsite.PerformClick()
            ' The opener is a separate process that writes its log later, so the test waits for
            ' the log instead of reading it at once.
            Assert.True(WaitFor(Function() OpenedPaths.Length > 0))
            Assert.Equal({"http://127.0.0.1/catalog"}, OpenedPaths)

            ' The own server can't be reached: the report ends in its error message
            Play(DialogResult.Yes)
            Info.btnRapport.PerformClick()
            Assert.Equal(2, Messages.Count)
            Assert.Equal("You want to report Catalog Radio as problematic?", Messages(0))
            Assert.StartsWith("There has been a problem with adding your report about the station 'Catalog Radio' to the queue:", Messages(1))
        Finally
            Info.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ALanguageFileTranslatesAndUntranslatedTextsAreWrittenAtExit()
        Directory.CreateDirectory(Path.Combine(Program.Folder, "Languages"))
        ' A ";" line names the language, and Key=Value lines translate. Only General and Database
        ' are translated here.
        File.WriteAllLines(Path.Combine(Program.Folder, "Languages", "de.lng"), {"; Name=Deutsch", "General=Allgemein", "Database=Datenbank"})
        Dim Navigation As String() = Nothing
        Play(DialogResult.OK,
             Act(Of FrmSettings)(Sub(S)
                 S.CbLanguage.SelectedItem = S.CbLanguage.Items.Cast(Of ModLanguage.LanguageInfo).Single(Function(l) l.Name = "Deutsch")
                 S.btnSave.PerformClick()
                 ' The navigation list is read after the save, so it shows the new language at
                 ' once.
                 Navigation = S.ListBox1.Items.Cast(Of String).ToArray
                 S.btnCancel.PerformClick()
             End Sub))
        Try
            CallPrivate(Main, "MnuConfig_Click", Main.mnuConfig, EventArgs.Empty)

            Assert.Equal("de", modTS.UserSettings.GetString("Language", ""))
            Assert.Equal("Allgemein", Navigation(0))
            Assert.Equal("Datenbank", Navigation(8))
            ' Visuals has no translation and stays as its key.
            Assert.Equal("Visuals", Navigation(1))
            ' What FrmMain's FormClosing does at exit
            ModLanguage.SaveMissing()
            ' The missing-texts file holds each untranslated key as Key=Key. Translated keys are
            ' not in it.
            Dim Missing = File.ReadAllLines(Path.Combine(Program.Folder, "Languages", "missing_de.txt"))
            Assert.Contains("Visuals=Visuals", Missing)
            Assert.DoesNotContain("General=General", Missing)
        Finally
            ModLanguage.SetLanguage("en")
        End Try
    End Sub

    <Fact>
    Public Sub WithoutLanguageFilesTheProgramRunsInEnglish()
        ' An empty language falls back to "en". A fresh program folder has no Languages folder, so
        ' English is the only language available.
        ModLanguage.SetLanguage("")
        Assert.Equal("en", ModLanguage.CurrentLanguage)
        Assert.Equal({"English"}, ModLanguage.AvailableLanguages().Select(Function(l) l.Name))
        Assert.Equal("General", ModLanguage.T("General"))
        ModLanguage.SaveMissing()
        ' For English, SaveMissing writes nothing, not even the folder.
        Assert.False(Directory.Exists(Path.Combine(Program.Folder, "Languages")))
    End Sub

    <Fact>
    Public Sub HistoryOpensTheShippedFileThroughTheDesktopOpener()
        ' The file ships beside the program; FrmMain's Load marks this build a beta
        File.Copy(Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "Tray Streamer_history_beta.txt"), Path.Combine(Program.Folder, "Tray Streamer_history_beta.txt"))
        ' Reset in the Finally, so later tests see a build that is not a beta.
        modInfo.BETA = True
        Try
            Main.mnuHelpHistory.PerformClick()

            Assert.True(WaitFor(Function() OpenedPaths.Length > 0))
            Assert.Equal({Path.Combine(Program.Folder, "Tray Streamer_history_beta.txt")}, OpenedPaths)
        Finally
            modInfo.BETA = False
        End Try
    End Sub

    <Fact>
    Public Sub LogFilesOpensTheProgramFolderWithItsLogs()
        Main.mnuHelpLogfiles.PerformClick()

        Assert.True(WaitFor(Function() OpenedPaths.Length > 0))
        ' The folder opened is the program's startup folder, which this test moved to its own
        ' folder.
        Assert.Equal({Program.Folder}, OpenedPaths)
    End Sub

    <Fact>
    Public Sub AboutShowsTheInfoBox()
        Dim Title As String = Nothing
        Play(DialogResult.OK, Act(Of FrmInfo)(Sub(Info)
                                                  Title = Info.lblTitle.Text
                                                  Info.btnClose.PerformClick()
                                              End Sub))

        Main.mnuHelpAbout.PerformClick()

        ' The info box shows the application's title.
        Assert.Equal(Tray_Streamer.My.MyProject.Application.Info.Title, Title)
    End Sub

    <Fact>
    Public Sub BugReportChecksItsFieldsAndEndsInTheServerError()
        Main.mnuHelpBug.PerformClick()
        Dim Bug = Tray_Streamer.My.MyProject.Forms.FrmBugRapport
        Try
            ' Slips: a short description, then a bad e-mail address
            Bug.txtEmail.Text = "me@example.com"
            Bug.txtProblem.Text = "It stops"
            Assert.False(Bug.btnSend.Enabled)
            Bug.txtProblem.Text = "It stops after a minute of play"
            Bug.txtEmail.Text = "me@"
            Assert.False(Bug.btnSend.Enabled)
            Assert.Equal(Color.LightCoral, Bug.txtEmail.BackColor)

            Bug.txtEmail.Text = "me@example.com"
            Assert.True(Bug.btnSend.Enabled)
            ' Yes answers every box. Sending shows exactly one, the server's error, because the
            ' request cannot get through.
            Play(DialogResult.Yes)
            Bug.btnSend.PerformClick()
            Assert.Single(Messages)
            Assert.StartsWith("Return: ERR: ", Messages(0))
            ' The text stays for another try, so closing asks first
            Assert.Equal("It stops after a minute of play", Bug.txtProblem.Text)
            ' Closing with text still in the form asks first, and the player answers Yes, so the
            ' window closes. Dispose in the Finally frees it.
            Bug.Close()
            Assert.Equal("Inputted data will be removed, continu?", Messages(1))
        Finally
            Bug.Dispose()
        End Try
    End Sub

    ' Under Mono the tray icon is not among the window's components
    <Fact>
    Public Sub ClosingTheMainWindowDisposesTheTrayIcon()
        Dim IconDisposed As Boolean = False
        Using Frm As New FrmMain()
            ' The window is disposed as the Using ends, and the icon's Disposed event must fire as
            ' a result.
            AddHandler Frm.NotifyIcon1.Disposed, Sub() IconDisposed = True
        End Using
        Assert.True(IconDisposed)
    End Sub

    <Fact>
    Public Sub StartAtLoginWritesTheRunEntry()
        Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
        ' CreateSubKey makes sure the key exists, so that OpenSubKey below finds it even on a
        ' registry that lacked it.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RunKey).Close()
        ' True writes a value named "Tray Streamer" holding the executable's path, and False
        ' removes that value again.
        CallPrivate(Main, "SetRunAtLogin", True)
        Using Run = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunKey)
            Assert.Equal(Application.ExecutablePath, CStr(Run.GetValue("Tray Streamer")))
        End Using
        CallPrivate(Main, "SetRunAtLogin", False)
        Using Run = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunKey)
            Assert.Null(Run.GetValue("Tray Streamer"))
        End Using
    End Sub

End Class
