Imports System.Net
Imports System.Reflection
Imports Tray_Streamer

''' <summary>
''' The station manager and the windows it opens, on the databases a new start makes in a program
''' folder of its own (under Mono Application.StartupPath is the folder of the first command-line
''' argument). The program's own server is reached through a proxy on a closed 127.0.0.1 port, so
''' those requests fail here without leaving the machine. Timers play the user: they answer each
''' message box with Yes or OK and hand each other dialog to OnDialog.
''' </summary>
<Collection("Program")>
Public Class StationManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Reaches Control's protected On* methods by reflection; Raise uses it to fire key, drop and
    ''' double-click events as a user would.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets a fresh program
    ''' folder with its databases made. It is disposed last in Dispose, after the forms are
    ''' released.
    ''' </summary>
    Private ReadOnly Program As New ProgramFolder("ts_stations_", CreateDatabases:=True)
    ''' <summary>
    ''' The process-wide proxy as it was before the test. Dispose puts it back, so the closed-port
    ''' proxy does not outlive this test.
    ''' </summary>
    Private ReadOnly OldProxy As IWebProxy = WebRequest.DefaultWebProxy
    ''' <summary>
    ''' Made only by StartUser, so both timers stay Nothing in a test that never calls it. That is
    ''' why Dispose uses ?.
    ''' </summary>
    Private Boxes As Timer
    Private Dialogs As Timer
    ''' <summary>
    ''' Boxes and dialogs already answered or handed over. A form stays here for good, so a box that
    ''' is still closing on the next 50 ms tick is not answered or recorded twice.
    ''' </summary>
    Private ReadOnly Seen As New HashSet(Of Form)
    ''' <summary>The texts of the message boxes answered so far.</summary>
    Private ReadOnly Texts As New List(Of String)
    ''' <summary>Gets each other dialog that opens; returns False to be called again on the next tick.</summary>
    Private OnDialog As Func(Of Form, Boolean)
    ''' <summary>
    ''' Only the first exception thrown inside OnDialog is kept. Dispose throws it after all cleanup
    ''' has run.
    ''' </summary>
    Private DialogError As Exception

    ''' <summary>The program's default form instances.</summary>
    Private Shared ReadOnly Property Forms As Tray_Streamer.My.MyProject.MyForms
        Get
            Return Tray_Streamer.My.MyProject.Forms
        End Get
    End Property

    Public Sub New()
        ' Set in the constructor so the proxy is in place before the test makes any form or
        ' request.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", ClosedPort())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the timers first means no tick can reach a form while the default instances
        ' below are cleared.
        Boxes?.Dispose()
        Dialogs?.Dispose()
        ' Setting a default form instance to Nothing disposes it, and the next read of Forms
        ' builds a new one. No tree, menu or dialog state therefore carries into the next test.
        Forms.FrmStations = Nothing
        Forms.FrmStationAdd = Nothing
        Forms.FrmGroups = Nothing
        Forms.FrmProfileStations = Nothing
        WebRequest.DefaultWebProxy = OldProxy
        Program.Dispose()
        ' Thrown only after timers, forms, proxy and folder are cleaned up, so a failing dialog
        ' fails this test without hanging or spoiling the next one.
        If DialogError IsNot Nothing Then Throw New Exception("A dialog failed", DialogError)
    End Sub

    ''' <summary>
    ''' Makes the timers on the test's own thread (under Mono a timer ticks on the thread that made
    ''' it, and not while its own Tick runs: so message boxes get a timer of their own).
    ''' </summary>
    Private Sub StartUser()
        ' Both timers tick every 50 ms. Each test's waits and dialogs are driven by these ticks
        ' while a modal loop runs.
        Boxes = New Timer With {.Interval = 50}
        AddHandler Boxes.Tick, AddressOf AnswerBoxes
        Boxes.Start()
        Dialogs = New Timer With {.Interval = 50}
        AddHandler Dialogs.Tick, AddressOf UseDialogs
        Dialogs.Start()
    End Sub

    Private Function OpenBox() As Form
        ' Picks the first visible, not yet seen form whose text MessageBoxText can read, that is,
        ' a message box. It returns Nothing when none is open.
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso Not Seen.Contains(f) AndAlso MessageBoxText(f) IsNot Nothing)
    End Function

    Private Sub AnswerBoxes(sender As Object, e As EventArgs)
        Dim Box As Form = OpenBox()
        If Box Is Nothing Then Exit Sub
        ' Marked as seen before it is answered, so the next tick does not take the same closing
        ' box again.
        Seen.Add(Box)
        Texts.Add(MessageBoxText(Box))
        ' The & mnemonic is stripped so a "&Yes" button counts. A box that asks gets Yes; any
        ' other box gets OK. Setting DialogResult closes the modal box.
        Dim Asks As Boolean = Box.Controls.OfType(Of Button)().Any(Function(b) b.Text.Replace("&", "") = "Yes")
        Box.DialogResult = If(Asks, DialogResult.Yes, DialogResult.OK)
    End Sub

    Private Sub UseDialogs(sender As Object, e As EventArgs)
        ' Dialogs wait while a message box is open. A box raised from inside a dialog is answered
        ' first, and OnDialog never receives a message box.
        If OnDialog Is Nothing OrElse OpenBox() IsNot Nothing Then Exit Sub
        ' The last visible modal form in OpenForms, so when one dialog opens another the later one
        ' is handed over.
        Dim Dlg As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso Not Seen.Contains(f))
        If Dlg Is Nothing Then Exit Sub
        Try
            ' On True the dialog counts as done. On False it stays unseen and goes back to
            ' OnDialog on a later tick, as the profile test does while its stations are still
            ' loading.
            If OnDialog(Dlg) Then Seen.Add(Dlg)
        Catch Ex As Exception
            ' Reported when the test ends; the dialog is closed so the test does not hang.
            DialogError = If(DialogError, Ex)
            Seen.Add(Dlg)
            ' Closing the dialog ends its modal loop, so the test goes on and reaches Dispose,
            ' where the error is thrown.
            Dlg.Close()
        End Try
    End Sub

    ''' <summary>A catalogue station, in group 3 "Jazz" unless GroupId is empty.</summary>
    Private Shared Sub AddCatalogStation(Id As String, Name As String, Optional Url As String = Nothing, Optional GroupId As String = "3")
        ' With an empty GroupId no group row or link is written, so the station appears in no
        ' group node of the tree.
        If GroupId.Length > 0 Then
            ' Replace rather than Insert, so a second station in group 3 keeps a single "Jazz"
            ' group row.
            modTS.dbdata.Replace("tblGroups", "'GroupId','GroupName','GroupDesc','GroupLastUpdate'", Row(GroupId, "Jazz", "Jazz stations", "1"), Nothing)
            modTS.dbdata.Insert("tblGroupStation", "'GroupId','StationId'", Row(GroupId, Id), Nothing)
        End If
        modTS.dbdata.Insert("tblStations", "'StationId','StationName','location','wUrl','sUrl','StationType','StationDes','StationState','StationLastUpdate'",
                            Row(Id, Name, "Harbour", "", If(Url, "http://127.0.0.1/stream/" & Id), "1", "", "1", "1"), Nothing)
    End Sub

    Private Shared Function Names(Nodes As TreeNodeCollection) As String()
        ' Only the texts of the direct children, in the order the tree holds them.
        Return Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    Private Shared Sub Raise(Target As Control, Method As String, Args As EventArgs)
        ' Invokes the named protected method, e.g. OnKeyUp, so the control's handlers run as if
        ' the event were real. An unknown name makes GetMethod return Nothing and the call fail.
        GetType(Control).GetMethod(Method, Flags).Invoke(Target, {Args})
    End Sub

    Private Shared Sub FillNewStation(Add As FrmStationAdd, Name As String, Stream As String)
        Add.txtName.Text = Name
        Add.txtStream.Text = Stream
        ' The description is always the same. Callers set the stream, which may be empty to leave
        ' the Add button disabled.
        Add.txtDescription.Text = "A station of my own"
    End Sub

    <Fact>
    Public Sub ManagerShowsTheTreePlaysFindsAndRebuildsTheTrayMenusOnClose()
        StartUser()
        Using Server As New TestStreamServer()
            ' The stream points at the local TestStreamServer, so playing station 12 can actually
            ' start.
            AddCatalogStation("12", "Harbour Jazz", "http://127.0.0.1:" & Server.Port & "/stream")
            ' Station 12 also sits under Favorites and Last Played. This puts one node under each
            ' of the three roots, which is why the find below reports 3 results.
            modTS.dbuser.Insert("tblFavoritesLink", "'StationId','InsertTime'", Row("12", "1"), Nothing)
            modTS.dbuser.Insert("tblLastPlayed", "'StationId','InsertTime','LastPlayTime'", Row("12", "1", "2"), Nothing)
            Dim Main = Forms.FrmMain
            Dim Started As Integer = 0
            ' Records the id the player reports on start. WaitFor below polls it.
            Dim OnStarted As ClsStreamPlayer.StartedEventHandler = Sub(Id) Started = Id
            ' no song-change balloons: one left open breaks the runner's exit under Mono
            modTS.UserSettings.SetValue("Popup", False)
            AddHandler Main.Player.Started, OnStarted
            Try
                ' as at the program's start
                Main.LoadStationMenus()
                ' Opening the manager disables the tray's station menu until the window closes, as
                ' the asserts before and after Close show.
                Main.mnuStationsAddRem.PerformClick()
                Dim Frm = Forms.FrmStations
                Assert.True(Frm.Visible)
                Assert.False(Main.mnuStations.Enabled)
                Assert.Equal({"Favorites", "Last Played", "Jazz"}, Names(Frm.tvStations.Nodes))
                Assert.Equal({"Harbour Jazz"}, Names(Frm.tvStations.Nodes(2).Nodes))

                Frm.mnuEditFind.PerformClick()
                Frm.txtFind.Text = "harbour"
                ' Enter in the find box runs the search. The lower-case "harbour" still matches
                ' "Harbour Jazz".
                Raise(Frm.txtFind, "OnKeyUp", New KeyEventArgs(Keys.Enter))
                Assert.Equal("Found 3 results", Frm.lblResults.Text)

                ' The chosen font size is stored on close and checked as 12 at the end.
                Frm.mnuSettingsFontSize12.PerformClick()
                Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(2).Nodes(0)
                Assert.Equal("Harbour Jazz", Frm.PaneInfo.Controls.Find("LblStationName", True).Single().Text)
                ' Return pressed on a station node plays it, checked through the player's Started
                ' event.
                Raise(Frm.tvStations, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Return)))
                Assert.True(WaitFor(Function() Started = 12), "Enter did not play the station")

                ' Closing re-enables and rebuilds the tray's station menu and stores the settings:
                ' the window entry holds five comma-separated values.
                Frm.Close()
                Assert.True(Main.mnuStations.Enabled)
                Assert.Contains(Main.mnuStations.DropDownItems.Cast(Of ToolStripItem)(), Function(i) i.Text = "Harbour Jazz")
                Assert.Equal(12, modTS.UserSettings.GetInteger("StationsFntSize"))
                Assert.Equal(5, modTS.UserSettings.GetString("StationsWnd", "").Split(","c).Length)
            Finally
                RemoveHandler Main.Player.Started, OnStarted
                Main.Player.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FavouritesAreAddedFlaggedForRestartAndRemoved()
        StartUser()
        AddCatalogStation("12", "Harbour Jazz")
        AddCatalogStation("13", "Bay Blues")
        modTS.dbuser.Insert("tblLastPlayed", "'StationId','InsertTime','LastPlayTime'", Row("13", "1", "2"), Nothing)
        Using Frm As New FrmStations()
            Frm.Show()
            ' Inside the group, Bay Blues is at index 0 and Harbour Jazz at 1, so this adds
            ' Harbour Jazz.
            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(2).Nodes(1)
            Frm.cmsFavoAdd.PerformClick()
            Assert.Equal({"Harbour Jazz"}, Names(Frm.tvStations.Nodes(0).Nodes))

            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(0).Nodes(0)
            ' Toggles the AutoRestart flag on the favourite's link row, from 0 to 1 here.
            Frm.CmsRestartStation.PerformClick()
            Assert.Equal(1L, CLng(modTS.dbuser.GetValue("SELECT AutoRestart FROM tblFavoritesLink WHERE StationId=12", Nothing)))
            ' Selected again, the item shows the flag, and a click turns it off
            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(1).Nodes(0)
            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(0).Nodes(0)
            Assert.True(Frm.CmsRestartStation.Checked)
            Frm.CmsRestartStation.PerformClick()
            Assert.Equal(0L, CLng(modTS.dbuser.GetValue("SELECT AutoRestart FROM tblFavoritesLink WHERE StationId=12", Nothing)))
            ' Under its group the node carries the station id, and the flag still reaches its link.
            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(2).Nodes(1)
            ' Same flag, reached from the group node of station 12 rather than from the Favorites
            ' node.
            Frm.CmsRestartStation.PerformClick()
            Assert.Equal(1L, CLng(modTS.dbuser.GetValue("SELECT AutoRestart FROM tblFavoritesLink WHERE StationId=12", Nothing)))
            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(0).Nodes(0)

            ' Each removal asks first. The two questions are checked in order at the end.
            Frm.cmsFavoRem.PerformClick()
            Assert.Empty(Frm.tvStations.Nodes(0).Nodes)
            Assert.Equal(0L, Count(modTS.dbuser, "tblFavoritesLink"))

            Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(1).Nodes(0)
            ' Removing from Last Played deletes the row, here the one for Bay Blues.
            Frm.CmsRemoveStation.PerformClick()
            Assert.Empty(Frm.tvStations.Nodes(1).Nodes)
            Assert.Equal(0L, Count(modTS.dbuser, "tblLastPlayed"))
            Assert.Equal({"Remove station 'Harbour Jazz' from your favorites?", "Would you like to remove 'Bay Blues' from the last played list?"}, Texts)
        End Using
    End Sub

    <Fact>
    Public Sub DroppedPlaylistsOpenTheAddDialogForEachEntry()
        StartUser()
        Dim M3u As String = Path.Combine(Program.Folder, "drop.m3u")
        Dim Pls As String = Path.Combine(Program.Folder, "drop.pls")
        Dim Txt As String = Path.Combine(Program.Folder, "drop.txt")
        ' The three kinds of drop. The m3u names its entry in #EXTINF, the pls in Title1, and the
        ' plain text file gives only a URL.
        File.WriteAllText(M3u, "#EXTM3U" & vbLf & "#EXTINF:-1,Dropped Radio One" & vbLf & "http://127.0.0.1/stream/drop1" & vbLf)
        File.WriteAllText(Pls, "[playlist]" & vbLf & "File1=http://127.0.0.1/stream/drop2" & vbLf & "Title1=Dropped Radio Two" & vbLf & "Length1=-1" & vbLf & "NumberOfEntries=1" & vbLf & "Version=2" & vbLf)
        File.WriteAllText(Txt, "http://127.0.0.1/stream/drop3" & vbLf)
        Dim Offered As New List(Of String)
        ' Handed one add dialog per playlist entry. Send-in is turned off so saving makes no
        ' server request.
        OnDialog = Function(Dlg)
                       Dim Add = DirectCast(Dlg, FrmStationAdd)
                       Offered.Add(Add.txtStream.Text)
                       Add.txtDescription.Text = "Dropped in from a file"
                       Add.chkSendIn.Checked = False
                       Add.btnAdd.PerformClick()
                       Return True
                   End Function

        Dim Frm = Forms.FrmStations
        Frm.Show()
        ' One drop with all three files. Each add dialog is modal, so this returns only after all
        ' three are handled.
        Raise(Frm.tvStations, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {M3u, Pls, Txt}), 0, 0, 0, DragDropEffects.All, DragDropEffects.All))

        Assert.Equal({"http://127.0.0.1/stream/drop1", "http://127.0.0.1/stream/drop2", "http://127.0.0.1/stream/drop3"}, Offered)
        ' The plain text entry has no title, and its station is named drop3, after the last part
        ' of its URL.
        Assert.Equal({"drop3", "Dropped Radio One", "Dropped Radio Two"}, Names(Frm.tvStations.Nodes(0).Nodes))
        ' FavId>0 counts links to the user's own stations, so all three dropped entries were saved
        ' as own stations.
        Assert.Equal(3L, Count(modTS.dbuser, "tblFavoritesLink WHERE FavId>0"))
        Assert.Empty(Texts)
    End Sub

    <Fact>
    Public Sub AddDialogChecksTheUrlsAndDuplicatesThenInsertsAndEdits()
        StartUser()
        AddCatalogStation("12", "Harbour Jazz")
        Dim AddWasOff As Boolean
        OnDialog = Function(Dlg)
                       Dim Add = DirectCast(Dlg, FrmStationAdd)
                       Add.chkSendIn.Checked = False
                       FillNewStation(Add, "My Own Radio", "")
                       ' With the stream box still empty, the Add button starts disabled.
                       AddWasOff = Not Add.btnAdd.Enabled
                       ' The missing colon makes the URL invalid, which gives the first message
                       ' and no insert.
                       Add.txtStream.Text = "htp//127.0.0.1/stream/own"
                       Add.btnAdd.PerformClick()
                       ' The same URL that AddCatalogStation gave station 12, so the duplicate
                       ' check names Harbour Jazz.
                       Add.txtStream.Text = "http://127.0.0.1/stream/12"
                       Add.btnAdd.PerformClick()
                       ' A valid, new URL. This click inserts the station as a favourite.
                       Add.txtStream.Text = "http://127.0.0.1/stream/own"
                       Add.btnAdd.PerformClick()
                       Return True
                   End Function
        Dim Frm = Forms.FrmStations
        Frm.Show()
        Frm.mnuStationAdd.PerformClick()

        Assert.True(AddWasOff)
        Assert.Equal({"Stream url is not a real url, please fix this",
                      "A station with that given stream url allready exist in the local db" & Environment.NewLine & "Search for Harbour Jazz"}, Texts)
        Assert.Equal({"My Own Radio"}, Names(Frm.tvStations.Nodes(0).Nodes))

        ' Editing opens the same dialog filled with the stored stream. Add then renames the row
        ' instead of adding a second one.
        OnDialog = Function(Dlg)
                       Dim Add = DirectCast(Dlg, FrmStationAdd)
                       Assert.Equal("http://127.0.0.1/stream/own", Add.txtStream.Text)
                       Add.chkSendIn.Checked = False
                       Add.txtName.Text = "My Own Radio FM"
                       Add.btnAdd.PerformClick()
                       Return True
                   End Function
        Frm.tvStations.SelectedNode = Frm.tvStations.Nodes(0).Nodes(0)
        Frm.cmsEditStation.PerformClick()

        Assert.Equal({"My Own Radio FM"}, Names(Frm.tvStations.Nodes(0).Nodes))
        Assert.Equal(1L, Count(modTS.dbuser, "tblFavoritesStations WHERE StationName='My Own Radio FM'"))
        ' The edit raises no message beyond the two from the add.
        Assert.Equal(2, Texts.Count)
    End Sub

    <Fact>
    Public Sub SendingAStationToTheServerEndsInTheFormsErrorMessage()
        StartUser()
        Dim PanelShown As Boolean
        OnDialog = Function(Dlg)
                       Dim Add = DirectCast(Dlg, FrmStationAdd)
                       ' Send-in is left as the dialog has it. The asserts show that Add then
                       ' shows the send panel and that the station is saved anyway.
                       FillNewStation(Add, "My Own Radio", "http://127.0.0.1/stream/own")
                       Add.btnAdd.PerformClick()
                       PanelShown = Add.Psend.Visible
                       ' An invalid address is refused locally with the format message.
                       Add.TbEmail.Text = "not an address"
                       Add.BtnSend.PerformClick()
                       ' A valid address lets the request go out through the closed-port proxy, so
                       ' it fails with the error message.
                       Add.TbEmail.Text = "me@example.org"
                       Add.BtnSend.PerformClick()
                       ' Cancel only closes the dialog. The station added above stays.
                       Add.BtnCancel.PerformClick()
                       Return True
                   End Function
        Dim Frm = Forms.FrmStations
        Frm.Show()
        Frm.mnuStationAdd.PerformClick()

        Assert.True(PanelShown)
        Assert.Equal({"This email adres isn't a valid email format, please check and try again", "There has been an error, please try again later"}, Texts)
        Assert.Equal({"My Own Radio"}, Names(Frm.tvStations.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub UpdatingStationsFromTheServerKeepsTheCatalogue()
        StartUser()
        AddCatalogStation("12", "Harbour Jazz")
        ' Bay Blues belongs to no group, yet it still counts among the two catalogue rows after
        ' the update.
        AddCatalogStation("13", "Bay Blues", GroupId:="")
        Using Frm As New FrmStations()
            Frm.Show()
            ' The update asks first and is answered Yes. Its server request fails through the
            ' proxy, and afterwards the panel is hidden, both menus are enabled again and the
            ' catalogue is left unchanged.
            Frm.mnuStationsUpdate.PerformClick()

            Assert.Equal({"This will update all the stations and groups from the server, this can take a while. Will you like to wait?"}, Texts)
            Assert.False(Frm.gbUpdateInfo.Visible)
            Assert.True(Frm.mnuStationsUpdate.Enabled AndAlso Frm.mnuStationsReload.Enabled)
            Assert.Equal({"Harbour Jazz"}, Names(Frm.tvStations.Nodes(2).Nodes))
            Assert.Equal(2L, Count(modTS.dbdata, "tblStations"))
        End Using
    End Sub

    <Fact>
    Public Sub GroupsWindowShowsTheServerErrorAndDeletesALocalGroup()
        StartUser()
        AddCatalogStation("12", "Harbour Jazz")
        Dim Listed As String() = Nothing
        OnDialog = Function(Dlg)
                       Dim Groups = DirectCast(Dlg, FrmGroups)
                       Listed = Groups.lbLocale.Items.Cast(Of String)().ToArray()
                       Groups.lbLocale.SelectedIndex = 0
                       ' The delete asks first. Of the two server errors, one comes before the
                       ' question and one after, as the order in Texts shows.
                       Groups.btnDelete.PerformClick()
                       Groups.Close()
                       Return True
                   End Function
        Dim Frm = Forms.FrmStations
        Frm.Show()
        Assert.Equal(3, Frm.tvStations.Nodes.Count)
        Frm.mnuStationsARlists.PerformClick()

        Assert.Equal({"Jazz"}, Listed)
        Assert.Equal({"There has been an error, please try again later", "Would you like to delete 'Jazz' from your pc?", "There has been an error, please try again later"}, Texts)
        Assert.Equal(0L, Count(modTS.dbdata, "tblGroups"))
        Assert.Equal(0L, Count(modTS.dbdata, "tblGroupStation"))
        ' After the deletion the Jazz root node is gone from the tree.
        Assert.Equal({"Favorites", "Last Played"}, Names(Frm.tvStations.Nodes))
    End Sub

    <Fact>
    Public Sub AnotherUsersFavouritesAreShownPlayedAndCopiedIntoMine()
        StartUser()
        Using Server As New TestStreamServer()
            AddCatalogStation("12", "Harbour Jazz", "http://127.0.0.1:" & Server.Port & "/stream")
            ' Run inside the Using, so station 12's stream server is alive while the profile plays
            ' it.
            ShowAnotherUsersFavourites()
        End Using
    End Sub

    Private Sub ShowAnotherUsersFavourites()
        AddCatalogStation("13", "Bay Blues")
        ' My own favourites hold only Bay Blues before the profile is opened.
        modTS.dbuser.Insert("tblFavoritesLink", "'StationId','InsertTime'", Row("13", "1"), Nothing)
        ' the other user's database: a copy of a user database with favourites of its own
        Dim OtherFile As String = Path.Combine(Program.Folder, "ts_user_other.db")
        ' A copy of my user database, named like it, so the settings window lists it as the
        ' profile "other".
        File.Copy(Path.Combine(Program.Folder, "ts_user_" & Environment.UserName & ".db"), OtherFile)
        Dim Other As New Sqlite_in(OtherFile, False)
        ' The copy's favourites are replaced by catalogue station 12 plus one own station that is
        ' not in my database.
        Other.Execute("DELETE FROM tblFavoritesLink")
        Other.Insert("tblFavoritesLink", "'StationId','InsertTime'", Row("12", "1"), Nothing)
        Other.Insert("tblFavoritesStations", "'StationName','wUrl','sUrl','location','StationType','StationDes','PlayTime'", Row("Other's Own", "", "http://127.0.0.1/stream/other", "", "1", "", "0"), Nothing)
        ' Links the own station by FavId, the column the dropped-playlist test counts for own
        ' stations.
        Other.Insert("tblFavoritesLink", "'FavId','InsertTime'", Row("1", "1"), Nothing)

        Dim Main = Forms.FrmMain
        Dim Started As Integer = 0
        Dim OnStarted As ClsStreamPlayer.StartedEventHandler = Sub(Id) Started = Id
        modTS.UserSettings.SetValue("Popup", False)
        Dim Mine As String() = Nothing, Theirs As String() = Nothing, MineAfter As String() = Nothing, Shown As String = Nothing
        OnDialog = Function(Dlg)
                       Dim Profile = DirectCast(Dlg, FrmProfileStations)
                       ' Returning False while BgwGetStations is busy hands the dialog back later,
                       ' once both trees are filled.
                       If Profile.BgwGetStations.IsBusy Then Return False
                       Mine = Names(Profile.TvStationsCurrentUser.Nodes)
                       Theirs = Names(Profile.TvStationsProfile.Nodes)
                       Profile.TvStationsProfile.SelectedNode = Profile.TvStationsProfile.Nodes(0)
                       Shown = Profile.PaneInfo.Controls.Find("LblStationName", True).Single().Text
                       ' Plays catalogue station 12 and copies it into my favourites. The copy
                       ' shows up in MineAfter and as a single link row.
                       Profile.cmsPlayStation.PerformClick()
                       Profile.cmsFavoAdd.PerformClick()
                       ' their own station is not in my database: it is not played
                       Profile.TvStationsProfile.SelectedNode = Profile.TvStationsProfile.Nodes(1)
                       ' Their own station has no row in my database, so this gives the message
                       ' checked at the end and plays nothing.
                       Profile.cmsPlayStation.PerformClick()
                       MineAfter = Names(Profile.TvStationsCurrentUser.Nodes)
                       Profile.Close()
                       Return True
                   End Function
        AddHandler Main.Player.Started, OnStarted
        Try
            Using Settings As New FrmSettings()
                Settings.Show()
                ' Refresh lists the profiles found in the program folder, including the current
                ' user.
                Settings.BtnProfileRefresh.PerformClick()
                Assert.Contains("other", Settings.LbProfiles.Items.Cast(Of String)())
                Assert.Contains(Environment.UserName, Settings.LbProfiles.Items.Cast(Of String)())
                Settings.LbProfiles.SelectedItem = "other"
                ' A double-click on the selected profile opens the modal profile window, which
                ' OnDialog handles.
                Raise(Settings.LbProfiles, "OnDoubleClick", EventArgs.Empty)
            End Using
            Assert.Equal({"Bay Blues"}, Mine)
            Assert.Equal({"Harbour Jazz", "Other's Own"}, Theirs)
            Assert.Equal("Harbour Jazz", Shown)
            Assert.Equal({"Bay Blues", "Harbour Jazz"}, MineAfter)
            Assert.Equal(1L, Count(modTS.dbuser, "tblFavoritesLink WHERE StationId=12"))
            Assert.True(WaitFor(Function() Started = 12), "the profile's station did not play")
            Assert.Equal({"This station is not in your own list yet, add it to your favorites first."}, Texts)
        Finally
            RemoveHandler Main.Player.Started, OnStarted
            Main.Player.Stop()
        End Try
    End Sub

End Class
