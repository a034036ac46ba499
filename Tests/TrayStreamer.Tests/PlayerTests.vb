Imports Tray_Streamer

''' <summary>
''' Playing, titles, volume, output device, recording and stream info against the local test
''' stream, through FrmMain, ClsStreamPlayer and ClsStreamRecorder. Each test has a program folder
''' of its own with fresh databases.
''' </summary>
<Collection("Program")>
Public Class PlayerTests
    Implements IDisposable

    ' Background database writes of the program may still be finishing when a test ends
    Private ReadOnly Program As New ProgramFolder("ts_play_", CreateDatabases:=True) With {.DeleteAttempts = 10}
    Private ReadOnly Server As New TestStreamServer
    ''' <summary>
    ''' Collects every player that NewPlayer makes, so Dispose can stop and free each one even when
    ''' an assertion ended the test early.
    ''' </summary>
    Private ReadOnly Players As New List(Of ClsStreamPlayer)

    Public Sub New()
        ' Main and modTS are shared by all tests, so a new StationDataSmall keeps an earlier
        ' test's station id from carrying over.
        modTS.Station = New StationDataSmall
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Players and the main window's player and recorder are stopped before the server and
        ' folder go, so nothing still reads the stream or writes into the folder while they are
        ' removed.
        For Each P In Players
            P.Stop()
            P.Dispose()
        Next
        Main.Player.Stop()
        Main.Recorder.Stop()
        Server.Dispose()
        Program.Dispose()
    End Sub

    Private Function NewPlayer() As ClsStreamPlayer
        Dim P As New ClsStreamPlayer
        Players.Add(P)
        ' Uses the same device arguments that PlayOnMain passes for the main window's player.
        P.EnsureDevice("", 100, 5000, False, "")
        Return P
    End Function

    Private Shared Function PlayOnMain(Id As Integer) As Boolean
        Main.Player.EnsureDevice("", 100, 5000, False, "")
        modTS.Station.StationId = Id
        CallPrivate(Main, "BtnPlay_Click", Main.btnPlay, EventArgs.Empty)
        ' Returns the wait's result instead of asserting, so each caller can attach its own
        ' failure message.
        Return WaitFor(Function() Main.Player.IsPlaying AndAlso modTS.Streaminfo.Title.Contains("Song"))
    End Function

    <Fact>
    Public Sub PlayingAFavouriteShowsTheTitleAndStopSavesThePlayTime()
        modTS.UserSettings.SetValue("Infobar", True)
        ' A new start of the program has an empty Last played menu
        Main.mnuLastPlayed.DropDownItems.Clear()
        Dim Id = AddFavorite("My Test Station", Server.Url())

        Assert.True(PlayOnMain(Id), "playing")
        ' The tray's Last played menu lists it at once
        Assert.Equal("My Test Station", Main.mnuLastPlayed.DropDownItems(0).Text)
        ' The label joins the stream's name with its first title: "Test Radio: " followed by
        ' TitleOf(0).
        Dim Title = "Test Radio: " & TestStreamServer.TitleOf(0)
        Assert.Equal(Title, Main.lblTitle.Text)
        Assert.Contains(TestStreamServer.TitleOf(0), Main.NotifyIcon1.Text)
        Dim Popup = Tray_Streamer.My.MyProject.Forms.FrmPopupWindow
        Assert.Equal(TestStreamServer.TitleOf(0), PrivateField(Of String)(Popup, "_Title"))
        ' Plays for at least 2 s, so the play time saved at stop has a known lower bound to check
        ' against.
        Assert.True(WaitFor(Function() Main.Player.PlayedSeconds >= 2), "2 s")

        CallPrivate(Main, "BtnStop_Click", Main.btnStop, EventArgs.Empty)

        Assert.False(Main.Player.IsPlaying)
        Assert.Equal("My Test Station", Main.lblTitle.Text)
        ' Reads the saved play time by station name. It must be 2 or more, since stop came after
        ' at least 2 played seconds.
        Assert.True(CInt(modTS.dbuser.GetValue("SELECT PlayTime FROM tblFavoritesStations WHERE StationName='My Test Station'", Nothing)) >= 2, "play time")
    End Sub

    <Fact>
    Public Sub AutoplayPlaysTheLastFavouriteAtTheStart()
        Dim Id = AddFavorite("Autoplay Radio", Server.Url())
        modTS.UserSettings.SetValue("PlayLast", True)
        modTS.UserSettings.SetValue("LastFavo", Id)
        ' A window separate from Main, so the startup path runs as a new program start would:
        ' PlayLast with LastFavo picks this favourite from the settings alone.
        Using Frm As New FrmMain()
            CallPrivate(Frm, "FrmMain_Shown", Frm, EventArgs.Empty)
            Assert.True(WaitFor(Function() Frm.Player.IsPlaying), "autoplay")
            Assert.Equal(Id, modTS.Station.StationId)
            ' Stops before the Using block disposes the window, so playback does not outlive its
            ' form.
            Frm.Player.Stop()
        End Using
    End Sub

    ' A choice from the tray's Last played menu while a favourite plays: the favourite's play time
    ' is saved, and previous and next walk the Last played list in the order the menu showed at the
    ' choice, though each station that plays moves to its top. After a favourite that fails to
    ' start, Previous goes to the favourite before it.
    <Fact>
    Public Sub NextAndPreviousAfterALastPlayedChoiceWalkTheLastPlayedList()
        For Each Entry In {"101,One,300", "102,Two,200", "103,Three,100"}
            Dim Cols = Entry.Split(","c)
            ' Each entry is id, name, LastPlayTime. One (300), Two (200), Three (100) therefore
            ' make the Last played menu read One, Two, Three, newest first.
            modTS.dbdata.Insert("tblStations", "'StationId','StationName','sUrl','StationType','StationState'", Row(Cols(0), Cols(1), Server.Url(), "1", "1"), Nothing)
            modTS.dbuser.Insert("tblLastPlayed", "'StationId','LastPlayTime'", Row(Cols(0), Cols(2)), Nothing)
        Next
        Dim Fav = AddFavorite("Fav", Server.Url())
        ' Gone's URL uses the port that ClosedPort returns, so its start fails further down.
        Dim Gone = AddFavorite("Gone", "http://127.0.0.1:" & ClosedPort() & "/none")
        ' as after the program's start
        CallPrivate(Main, "FrmMain_Shown", Main, EventArgs.Empty)
        ' Fills the tray menus from the rows just written, so Choose below finds One, Two, Three
        ' and the favourites.
        Main.LoadStationMenus()
        Assert.True(PlayOnMain(Fav))
        ' A second of play before the menu choice, so stopping Fav has a play time to save,
        ' checked just after.
        Assert.True(WaitFor(Function() Main.Player.PlayedSeconds >= 1))
        ' Each station plays a second, so that its stop saves the play time and reloads the menus.
        Dim Plays = Function(Click As Action, Id As Integer) As Boolean
                        Click()
                        Return WaitFor(Function() modTS.Station.StationId = Id AndAlso Main.Player.PlayedSeconds >= 1)
                    End Function
        ' Single makes the test fail if the menu lacks the name or shows it twice.
        Dim Choose = Sub(Menu As ToolStripMenuItem, Name As String) Menu.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = Name).PerformClick()
        Dim NextClick = Sub() CallPrivate(Main, "BtnNext_Click", Main.btnNext, EventArgs.Empty)
        Dim PrevClick = Sub() CallPrivate(Main, "BtnPrev_Click", Main.btnPrev, EventArgs.Empty)

        Assert.True(Plays(Sub() Choose(Main.mnuLastPlayed, "Two"), 102), "Two")
        Assert.True(CInt(modTS.dbuser.GetValue("SELECT PlayTime FROM tblFavoritesStations WHERE StationName='Fav'", Nothing)) >= 1, "play time")
        ' The walk: One, Two, Three (favourites are not in it)
        Assert.True(Plays(NextClick, 103), "next")
        ' Previous from Three returns to Two, which means the walk still uses the list taken at
        ' the choice, even though Two and Three have played since.
        Assert.True(Plays(PrevClick, 102), "previous")
        ' A new choice walks the list as the menu shows it now: Two, Three, One
        Assert.True(Plays(Sub() Choose(Main.mnuLastPlayed, "Three"), 103), "Three")
        ' Next after Three now gives One (101), from the order Two, Three, One, while Three itself
        ' was played last.
        Assert.True(Plays(NextClick, 101), "next after a new choice")

        ' The favourites walk: Fav, Gone
        Assert.True(Plays(Sub() Choose(Main.mnuStations, "Fav"), Fav), "Fav")
        Dim Failed = False
        ' Runs the Next press while message boxes are answered with OK. The failed start is
        ' recognised by Gone becoming current while lblTime shows "--:--:--".
        AnsweringMessageBoxes(DialogResult.OK, Sub()
                                                    NextClick()
                                                    Failed = WaitFor(Function() modTS.Station.StationId = Gone AndAlso Main.lblTime.Text = "--:--:--")
                                                End Sub)
        Assert.True(Failed, "Gone fails")
        ' Previous from the favourite that failed returns to Fav, the one before it in the
        ' favourites walk.
        Assert.True(Plays(PrevClick, Fav), "previous after the failed start")
    End Sub

    <Fact>
    Public Sub APlsStationPlaysTheFirstStreamOfItsList()
        Dim P = NewPlayer()
        ' The station's URL is a .pls list. Below, Streaminfo holds the plain stream the list led
        ' to, while the station keeps the list URL.
        P.Start(AddFavorite("Listed", Server.Url("/list.pls")))

        Assert.True(WaitFor(Function() P.IsPlaying))
        Assert.Equal(Server.Url(), modTS.Streaminfo.StreamUrl)
        Assert.Equal(Server.Url("/list.pls"), modTS.Station.StreamUrl)
    End Sub

    <Fact>
    Public Sub AnUnreachableStationRaisesPlayerErrorAndStaysStopped()
        Dim P = NewPlayer()
        Dim Errors As New List(Of String)
        Dim States As New List(Of ClsStreamPlayer.PlayerState)
        Dim StartedCount As Integer = 0
        AddHandler P.PlayerError, Sub(Message, Ex) Errors.Add(Message)
        AddHandler P.StateChanged, Sub(State) States.Add(State)
        AddHandler P.Started, Sub(Id) StartedCount += 1

        P.Start(AddFavorite("Gone", "http://127.0.0.1:1/none"))

        Assert.True(WaitFor(Function() Errors.Count > 0))
        Assert.Contains("Can't open the file or stream", Errors(0))
        ' Exactly Connecting then Stopped: no Playing state in between, and Started is never
        ' raised.
        Assert.Equal(New ClsStreamPlayer.PlayerState() {ClsStreamPlayer.PlayerState.Connecting, ClsStreamPlayer.PlayerState.Stopped}, States.ToArray())
        Assert.False(P.IsPlaying)
        Assert.Equal(0, StartedCount)
    End Sub

    <Fact>
    Public Sub TheSliderFadesTheVolume()
        Main.Player.EnsureDevice("", 100, 5000, False, "")
        ' BASS global stream volume runs from 0 to 10000, so the slider's 0–100 maps at ×100.
        ' Starting from 100 (10000), moving the slider to 30 should fade to 3000 within the 3 s
        ' wait.
        ManagedBass.Bass.GlobalStreamVolume = 10000
        Main.tbVolume.Value = 100

        Main.tbVolume.Value = 30

        Assert.True(WaitFor(Function() ManagedBass.Bass.GlobalStreamVolume = 3000, 3000))
    End Sub

    <Fact>
    Public Sub ChoosingAnOutputDeviceReinitsAndRestartsPlayback()
        modTS.UserSettings.SetValue("DeviceName", "")
        Assert.True(PlayOnMain(AddFavorite("Device Test", Server.Url())))
        ' Kept so the test can check that the old channel stopped and a new handle replaced it.
        Dim OldHandle = Main.Player.StreamHandle
        Assert.True(WaitFor(Function() Main.Player.PlayedSeconds >= 1))

        CallPrivate(Main, "UpdateSoundDevicesMenu")
        ' The "default" entry that UpdateSoundDevicesMenu adds to the Config menu. Clicking it
        ' stores "default" in place of the empty setting.
        Dim Item = Main.mnuConfig.DropDownItems.OfType(Of ToolStripMenuItem).First(Function(M) CStr(M.Tag) = "default")
        Assert.Equal("Default", Item.Text)
        ' An empty setting is the default device, so its entry is the checked one.
        Assert.True(Item.Checked)
        Item.PerformClick()

        Assert.Equal("default", modTS.UserSettings.GetString("DeviceName", ""))
        Assert.Equal(ManagedBass.PlaybackState.Stopped, ManagedBass.Bass.ChannelIsActive(OldHandle))
        Assert.True(WaitFor(Function() Main.Player.IsPlaying))
        Assert.NotEqual(OldHandle, Main.Player.StreamHandle)
        ' The restart carries the play time on.
        Assert.True(Main.Player.PlayedSeconds >= 1)
    End Sub

    <Fact>
    Public Sub RecordWritesTheStationMp3AndCueSheetUntilStopped()
        ' Records into this test's own folder, with RecordCueSheet 1, so a cue sheet is written
        ' next to the mp3.
        modTS.UserSettings.SetValue("RecordDir", Program.Folder)
        modTS.UserSettings.SetValue("RecordCueSheet", 1)
        Server.TitleEvery = 1
        Assert.True(PlayOnMain(AddFavorite("Rec Test", Server.Url())))

        CallPrivate(Main, "BtnRecord_Click", Main.btnRecord, EventArgs.Empty)
        Assert.True(Main.Recorder.IsRecording, "recording")
        Dim Mp3 = Main.Recorder.CurrentFile
        ' The name is the stream's name followed by date and time to the second, with dots between
        ' hours, minutes and seconds.
        Assert.Matches("^Test Radio - \d{4}-\d\d-\d\d \d\d\.\d\d\.\d\d\.mp3$", Path.GetFileName(Mp3))
        Dim FirstTitle = modTS.Streaminfo.Title
        Assert.True(WaitFor(Function() modTS.Streaminfo.Title <> FirstTitle), "title change")
        ' More than two metadata intervals of audio must reach the file before recording stops.
        Assert.True(WaitFor(Function() New FileInfo(Mp3).Length > 2 * TestStreamServer.MetaInt))

        CallPrivate(Main, "BtnRecord_Click", Main.btnRecord, EventArgs.Empty)

        Assert.False(Main.Recorder.IsRecording)
        ' An MPEG frame sync starts with eleven set bits, so the first byte is &HFF.
        Dim Bytes = File.ReadAllBytes(Mp3)
        ' An MPEG frame sync right at the start
        Assert.Equal(&HFF, CInt(Bytes(0)))
        Dim Cue = File.ReadAllText(Path.ChangeExtension(Mp3, ".cue"))
        Assert.Contains(Path.GetFileName(Mp3), Cue)
        ' Splitting on "TRACK " yields more than two parts only when the sheet holds at least two
        ' tracks, one for each title seen.
        Assert.True(Cue.Split({"TRACK "}, StringSplitOptions.None).Length > 2, Cue)
        Assert.Contains("PERFORMER ""Test Artist""", Cue)

        ' A second recording without a cue sheet leaves the first one's sheet alone
        modTS.UserSettings.SetValue("RecordCueSheet", 2)
        ' The file name only goes down to seconds, so waiting a second keeps the second recording
        ' from getting the first one's name.
        Threading.Thread.Sleep(1000)
        CallPrivate(Main, "BtnRecord_Click", Main.btnRecord, EventArgs.Empty)
        Assert.NotEqual(Mp3, Main.Recorder.CurrentFile)
        CallPrivate(Main, "BtnRecord_Click", Main.btnRecord, EventArgs.Empty)
        Assert.True(File.Exists(Path.ChangeExtension(Mp3, ".cue")))
    End Sub

    <Fact>
    Public Sub RecordIsRefusedForAMissingFolder()
        Dim P = NewPlayer()
        P.Start(AddFavorite("No Folder", Server.Url()))
        Assert.True(WaitFor(Function() P.IsPlaying))
        Dim Messages As New List(Of String)
        Using Recorder As New ClsStreamRecorder
            AddHandler Recorder.RecordError, Sub(Message, Ex) Messages.Add(Message)

            ' Start refuses the missing folder by returning False and raising RecordError exactly
            ' once, with the message checked below.
            Assert.False(Recorder.Start(P.StreamHandle, StationStreamType.mp3, "x", Path.Combine(Program.Folder, "missing")))

            Assert.False(Recorder.IsRecording)
            Assert.Equal({"The record folder does not exist"}, Messages)
        End Using
    End Sub

    <Fact>
    Public Sub TheStreamInfoWindowShowsWhatTheStreamSent()
        Assert.True(PlayOnMain(AddFavorite("Info Test", Server.Url())))
        CallPrivate(Main, "MnuStreamInfo_Click", Main, EventArgs.Empty)
        Dim Info = Tray_Streamer.My.MyProject.Forms.FrmStreamInfo
        Try
            ' Calls the label timer's tick directly, so the info window is filled without waiting
            ' for the timer.
            CallPrivate(Main, "TmrSetLabels_Tick", Main, EventArgs.Empty)
            Dim Text = Info.lblStreamInfo.Text
            Assert.Equal(Server.Url(), Info.txtUrl.Text)
            Assert.Contains("Bitrate: 32 kbps", Text)
            Assert.Contains("Type: audio/mpeg", Text)
            Assert.Contains("Genre: Testing", Text)
            Assert.Contains("Server: TestStreamServer/1.0", Text)
            Assert.Contains("Meta every: " & TestStreamServer.MetaInt & " bytes", Text)
            Assert.Contains("Received: ", Text)
            Assert.Contains("This session: ", Text)
            Assert.Contains("icy-name: Test Radio", Info.lbRawInfo.Items.Cast(Of String))
        Finally
            ' Closes the My.Forms instance even when an assertion fails, so later tests do not
            ' find this window open.
            Info.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TitlesComeFromTheStreamMetadataOncePerChange()
        Dim P = NewPlayer()
        Dim Titles As New List(Of String)
        AddHandler P.TitleChanged, Sub(Title, Raw) Titles.Add(Title & "|" & Raw)

        P.Start(AddFavorite("Meta Test", Server.Url()))

        ' Song 1 comes three times in the stream but is shown once.
        Assert.True(WaitFor(Function() Titles.Count >= 2))
        ' TitleChanged passes the shown title (stream name plus title) and the raw title. Song 1
        ' appears once even though the stream repeats it.
        Assert.Equal("Test Radio: " & TestStreamServer.TitleOf(0) & "|" & TestStreamServer.TitleOf(0), Titles(0))
        Assert.Equal("Test Radio: " & TestStreamServer.TitleOf(1) & "|" & TestStreamServer.TitleOf(1), Titles(1))
        ' RawTags keeps the whole metadata string that was last received, StreamUrl part included.
        Assert.Equal("StreamTitle='" & TestStreamServer.TitleOf(1) & "';StreamUrl='';", P.RawTags.Last())
    End Sub

    <Fact>
    Public Sub ADroppedConnectionStopsThePlayerAndReportsThePlayTime()
        ' The server ends the connection after five metadata intervals of bytes. The 3–7 s range
        ' checked below is the play time that the Stopped event reports for that.
        Server.DropAfter = 5 * TestStreamServer.MetaInt
        Dim P = NewPlayer()
        Dim Played As Integer = -1
        AddHandler P.Stopped, Sub(Id, Seconds) Played = Seconds

        P.Start(AddFavorite("Drop Test", Server.Url()))

        Assert.True(WaitFor(Function() Played >= 0, 15000, P))
        Assert.False(P.IsPlaying)
        Assert.InRange(Played, 3, 7)
    End Sub

    <Fact>
    Public Sub AStreamThatStopsSendingStalls()
        ' The server goes silent after two intervals. The states must be exactly Connecting,
        ' Playing, Stalled, and IsPlaying stays true while stalled.
        Server.StallAfter = 2 * TestStreamServer.MetaInt
        Dim P = NewPlayer()
        Dim States As New List(Of ClsStreamPlayer.PlayerState)
        AddHandler P.StateChanged, Sub(State) States.Add(State)

        P.Start(AddFavorite("Stall Test", Server.Url()))

        Assert.True(WaitFor(Function() States.Contains(ClsStreamPlayer.PlayerState.Stalled), 10000, P))
        Assert.Equal(New ClsStreamPlayer.PlayerState() {ClsStreamPlayer.PlayerState.Connecting, ClsStreamPlayer.PlayerState.Playing, ClsStreamPlayer.PlayerState.Stalled}, States.ToArray())
        Assert.True(P.IsPlaying)
    End Sub
End Class
