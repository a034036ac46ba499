Imports Tray_Streamer

' The online station search against the stand-in directories of stubs/RadioDirectories. Their
' host names reach 127.0.0.1 through /etc/hosts and Mono trusts the stand-in's certificate
' authority, both made by stubs/RadioDirectories/setup.sh (root); the stand-in listens on ports
' 80 and 443.
<Collection("Program")>
Public Class StationSearchTests
    Implements IClassFixture(Of StationSearchTests.Directories), IDisposable

    Private Const DevId As String = "sc-test-key"

    ''' <summary>
    ''' The stand-in directories as a child process, stopped with the test class. Its ports are
    ''' fixed, so a stand-in that another test run on this machine started already is used instead.
    ''' </summary>
    Public NotInheritable Class Directories
        Implements IDisposable

        Private ReadOnly Proc As Diagnostics.Process

        Public Sub New()
            ' RadioDirectories.exe is looked for beside the test assembly.
            Dim Exe As String = Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "RadioDirectories.exe")
            Dim Info As New Diagnostics.ProcessStartInfo With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Info.FileName = Diagnostics.Process.GetCurrentProcess().MainModule.FileName
            Info.Arguments = """" & Exe & """ --devid " & DevId & " --stdin"
            Proc = Diagnostics.Process.Start(Info)
            Dim Ready As New Threading.ManualResetEventSlim(False)
            AddHandler Proc.OutputDataReceived, Sub(s, e) If e.Data Is Nothing OrElse e.Data = "READY" Then Ready.Set()
            Proc.BeginOutputReadLine()
            Assert.True(Ready.Wait(15000), "the stand-in directories did not start")
            If Proc.WaitForExit(200) Then
                Dim Err As String = Proc.StandardError.ReadToEnd()
                Assert.True(Err.Contains("Address already in use") AndAlso Answers(), "the stand-in directories did not start: " & Err)
            End If
        End Sub

        Private Shared Function Answers() As Boolean
            Using Client As New Net.WebClient()
                ' Answers only when the reply is a station list for this key.
                Return Client.DownloadString("http://api.shoutcast.com/legacy/Top500?limit=1&k=" & DevId).Contains("<stationlist>")
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If Not Proc.HasExited Then Proc.StandardInput.Close()
                If Not Proc.WaitForExit(5000) Then Proc.Kill()
            Catch ex As InvalidOperationException
            End Try
            Proc.Dispose()
        End Sub
    End Class

    Private ReadOnly Program As ProgramFolder

    ' Each test gets a program folder of its own and an empty directory cache.
    Public Sub New(Stand As Directories)
        ' The log file stays where the runner keeps it.
        modTS.Logging.WriteLine("StationSearchTests")
        Program = New ProgramFolder("ts_search_")
        Dim Cache As New TuneInDirectory()
        ' The cache is a static of RadioDirectoryBase, as the clear-cache test shows, so flushing
        ' it through any one instance empties it for every directory.
        Cache.FlushCache()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Dispose()
    End Sub

    <Fact>
    Public Sub TuneInKeywordSearchAppliesTheBitrateAndNamesTheGenres()
        Dim TuneIn As New TuneInDirectory()

        ' The second argument is a bitrate floor. Harbour Jazz Club at 48 kbps is below 100 and
        ' drops out, leaving two stations.
        Dim Found = TuneIn.GetStationsByKeyword("harbour", 100)

        Assert.True(TuneIn.GetLastResponse.IsOk, TuneIn.GetLastResponse.ToString())
        ' Harbour Jazz Club sends 48 kbps
        Assert.Equal({"Harbour Rock Radio", "Deep House Harbour"}, Found.Select(Function(S) S.Name))
        Assert.Equal({"Classic Rock"}, Found(0).Genres)
        ' The stream is TuneIn's tune link for the station id, not the audio URL itself.
        Assert.Equal("http://opml.radiotime.com/Tune.ashx?id=s20001", Found(0).Stream)
    End Sub

    <Fact>
    Public Sub RadioBrowserGenreSearchChecksItsCertificateApartFromThePin()
        ' Http_Request pins the program's own server for the whole process; radio-browser's
        ' certificate is not that one.
        Assert.StartsWith("ERR", modUpdate.Http_Request("https://all.api.radio-browser.info/xml/tags"))
        Dim Browser As New RadioBrowserDirectory()

        Dim Tags = Browser.GetGenres(5).Select(Function(G) G.Name).ToList()
        ' Tags and BitrateMin narrow the name search down to one station.
        Dim Found = Browser.Search(New RadioBrowserDirectory.SearchFilter With {.Name = "jazz", .TagList = New List(Of String) From {"jazz", "bebop"}, .BitrateMin = 64}, True)

        Assert.Equal({"rock", "jazz", "electronic"}, Tags)
        Assert.Equal({"Bebop Corner Jazz"}, Found.Select(Function(S) S.Name))
    End Sub

    <Fact>
    Public Sub ShoutCastSearchNeedsTheDevIdAndFiltersTheMediaType()
        Dim ShoutCast As New ShoutCastDirectory()
        ' Without a dev id no request is made: the result is empty and the directory reports
        ' itself unavailable.
        Assert.Empty(ShoutCast.GetStationsByKeyword("jazz"))
        Assert.False(ShoutCast.IsAvailable)
        ShoutCast.SetDevId("not-" & DevId)
        Assert.Empty(ShoutCast.GetStationsByKeyword("jazz"))
        ' A wrong key comes back as the directory's 401 text through GetLastResponse.
        Assert.Equal("401: ShoutCast: Invalid devId", ShoutCast.GetLastResponse.ToString())
        ShoutCast.SetDevId(DevId)

        ' Only AAC stations, with 0 as the bitrate floor so none is dropped for bitrate.
        Dim Found = ShoutCast.GetStationsByKeyword("jazz", 0, RadioMediaType.AAC)
        Dim Jazz As RadioGenre = ShoutCast.GetPrimaryGenres().Single(Function(G) G.Name = "Jazz")
        Dim Subgenres As List(Of RadioGenre) = ShoutCast.GetSecondaryGenres().ToList()

        ' most listeners first
        Assert.Equal({"Blue Note Lounge Jazz", "Harbour Jazz Club"}, Found.Select(Function(S) S.Name))
        Assert.Equal({"Jazz", "Smooth Jazz"}, Found(0).Genres)
        Assert.Equal("http://yp.shoutcast.com/sbin/tunein-station.pls?id=99007", Found(0).Stream)
        Assert.True(Jazz.HasChildren)
        ' Subgenres are tied to their primary genre through ParentId.
        Assert.Equal({"Smooth Jazz", "Bebop"}, Subgenres.Where(Function(G) G.ParentId = Jazz.Id).Select(Function(G) G.Name))
    End Sub

    ' Settings > Database > Clear cache empties the cache directory
    <Fact>
    Public Sub ClearCacheMakesTheSameSearchAskTheDirectoryAgain()
        ' The cache folder is fixed at the first directory made, in an earlier test's program folder
        Dim Cache = GetType(RadioDirectoryBase).GetField("ObjectCache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        ' The cache folder is fixed in an earlier test's program folder, which may already be
        ' deleted, so it is made again.
        Directory.CreateDirectory(PrivateField(Of String)(Cache, "Folder"))
        ' A logo in this test's own logo cache, which the clear button must also remove.
        Dim Logo = Path.Combine(Program.Folder, "FileCache", "LogoCache", "logo.png")
        Directory.CreateDirectory(Path.GetDirectoryName(Logo))
        File.WriteAllBytes(Logo, {1})
        Dim TuneIn As New TuneInDirectory()
        TuneIn.GetStationsByKeyword("harbour")
        ' The second identical search is answered from the cache, as the StatusText shows.
        TuneIn.GetStationsByKeyword("harbour")
        Assert.Equal("From cache", TuneIn.GetLastResponse.StatusText)

        Using Settings As New FrmSettings()
            ' The click handler is private, so it is called by name with the button as sender.
            CallPrivate(Settings, "BtnClearCache_Click", Settings.BtnClearCache, EventArgs.Empty)
        End Using

        TuneIn.GetStationsByKeyword("harbour")
        Assert.True(TuneIn.GetLastResponse.IsOk)
        ' After clearing, the same search goes to the directory again.
        Assert.NotEqual("From cache", TuneIn.GetLastResponse.StatusText)
        Assert.False(File.Exists(Logo))
    End Sub

    <Fact>
    Public Sub TooShortAKeywordShowsTheFormsMessage()
        Using Search As New FrmStationSearch()
            Search.Show()
            Search.txtFind.Text = "jazz"
            Search.RbSearchTuneIn.Checked = True
            ' Three letters are fewer than the form's search accepts, so the search is refused
            ' before any request.
            Search.txtFind.Text = "jaz"

            ' Runs the click while message boxes are answered with OK, and returns their texts.
            Dim Texts = AnsweringMessageBoxes(DialogResult.OK, Sub() Search.BtnSearch.PerformClick())

            Assert.Equal({"Station to find has not enough letters please add more"}, Texts)
            Assert.Equal(0, Search.LvStations.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CatalogueSearchWithoutItsServerShowsTheError()
        Using Search As New FrmStationSearch()
            Search.Show()

            ' The catalogue search fails in this test, giving the form's general error message.
            Dim Texts = AnsweringMessageBoxes(DialogResult.OK, Sub() Search.FindStationOnZENDEDOR("jazz radio"))

            Assert.Equal({"There has been an error, please try again later"}, Texts)
            ' Nor has the ShoutCast key come from there; once it is in, "Check ShoutCast search" runs
            ' the check again and offers ShoutCast.
            Assert.True(WaitFor(Function() Search.MnuStationShoutCastEnable.Enabled))
            Assert.False(Search.RbSearchShoutCast.Enabled)
            PrivateField(Of ShoutCastDirectory)(Search, "ShoutcastDir").SetDevId(DevId)
            ' With the key set, the menu item runs the check again, which enables the ShoutCast
            ' choice and ticks the item.
            Search.MnuStationShoutCastEnable.PerformClick()
            Assert.True(WaitFor(Function() Search.RbSearchShoutCast.Enabled))
            Assert.True(Search.MnuStationShoutCastEnable.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub RadioBrowserPickedDuringTheShoutCastCheckGetsItsOwnTags()
        Using Search As New FrmStationSearch()
            Search.Show()
            ' the ShoutCast check that Load starts is still running
            Search.RbSearchRadioBrowser.Checked = True

            Assert.True(WaitFor(Function() Search.CbGenrePrim.Items.Count > 0 AndAlso Not Search.BgwScGenre.IsBusy))
            ' The form lists the tags in name order, not in the order GetGenres returns them.
            Assert.Equal({"electronic", "jazz", "rock"}, Search.CbGenrePrim.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickOnAResultPlaysItAndAddsItToTheFavourites()
        ' This class's program folder starts without databases, so the startup check makes them.
        Assert.True(ts_db.CheckDbOnStartup())
        Dim StartedId As Integer = 0
        AddHandler Main.Player.Started, Sub(Id) StartedId = Id
        Using Search As New FrmStationSearch()
            Search.Show()
            Search.txtFind.Text = "harbour"
            Search.RbSearchTuneIn.Checked = True
            ' The same search twice: the names A..Z both times
            For Each Attempt In {1, 2}
                ' The same search twice gives the names sorted A to Z both times, with no message.
                Assert.Empty(AnsweringMessageBoxes(DialogResult.OK, Sub() Search.BtnSearch.PerformClick()))
                Dim Names = Search.LvStations.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList()
                Assert.Equal({"Deep House Harbour", "Harbour Jazz Club", "Harbour Rock Radio"}, Names)
            Next
            Search.txtFind.Text = "harbour rock"
            Assert.Empty(AnsweringMessageBoxes(DialogResult.OK, Sub() Search.BtnSearch.PerformClick()))
            Dim Row As ListViewItem = Search.LvStations.Items.Cast(Of ListViewItem).Single()
            Assert.Equal("Harbour Rock Radio", Row.Text)
            ' Logos arrive through a background worker. Once it is done, selecting the row shows
            ' the logo.
            Assert.True(WaitFor(Function() Not Search.BgwLogos.IsBusy), "the logos did not come")
            Row.Selected = True
            Assert.NotNull(Search.PbLogo.Image)

            ' what a double-click on the row raises
            Dim DoubleClick = GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.Empty(AnsweringMessageBoxes(DialogResult.OK, Sub() DoubleClick.Invoke(Search.LvStations, {New MouseEventArgs(MouseButtons.Left, 2, 10, 10, 0)})))

            ' The double-click stores the result in tblShoutCast, which is looked up here by its
            ' stream URL, and links it as a favourite through its ShoutId.
            Dim ShoutId As Object = modTS.dbuser.GetValue("tblShoutCast", "sUrl", "http://opml.radiotime.com/stream/1", "ShoutId")
            Dim FavoriteId As Integer = CInt(modTS.dbuser.GetValue("SELECT Id FROM tblFavoritesLink WHERE ShoutId=" & CInt(ShoutId), Nothing))
            Assert.True(FavoriteId > 0)
            Dim Started As Boolean = False
            ' For such a favourite the player reports the negated link id, e.g. link 4 starts as
            ' -4. Any message texts go into the failure message.
            Dim Texts = AnsweringMessageBoxes(DialogResult.OK, Sub() Started = WaitFor(Function() StartedId = -FavoriteId))
            Assert.True(Started, "the player did not start the favourite: " & String.Join(" / ", Texts))
            Main.Player.Stop()
        End Using
    End Sub

End Class
