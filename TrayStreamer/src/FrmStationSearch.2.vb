' Searches four station directories (the ZENDEDOR lookup service over HTTP with a JSON reply,
' ShoutCast, TuneIn and RadioBrowser), lists the hits in one ListView, and on double-click stores
' the chosen station in a local database and starts playback. BtnSearch_Click picks a Find method
' from the checked radio button. That method fills its own result collection, records
' LastSearchServer, may start the logo worker, and calls UpdateView to rebuild rows whose Tag is
' an index into that collection. The double-click and selection handlers read a row's Tag only
' when the checked button and LastSearchServer name the same source. A second worker, started on
' load, obtains a ShoutCast developer id and genre lists, and its completion enables the ShoutCast
' choice.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.ComponentModel
Imports System.Threading

Public Class FrmStationSearch
    ''' <summary>
    ''' Records which source filled the current rows, so a row's Tag is only used to index the list
    ''' of that same source.
    ''' </summary>
    Private Enum LastSearchServerEnum
        ZENDEDOR
        Shoutcast
        TuneIn
        RadioBrowser
    End Enum
    ''' <summary>
    ''' Keys are the positions 0 to Count-1 of the stations in the last ZENDEDOR response.
    ''' UpdateView reads DicStations(i) over that range and rows carry the key in Tag, so keys must
    ''' stay contiguous from 0.
    ''' </summary>
    Private ReadOnly DicStations As New Dictionary(Of Integer, StationData)
    ''' <summary>
    ''' Assigned to the ListView on load; ColumnSort changes its column and direction before each
    ''' sort.
    ''' </summary>
    Private ReadOnly lvwColumnSorter As New ListViewColumnSorter()
    ''' <summary>
    ''' Genre and keyword lookups need a developer id set through SetDevId, which BgwScGenre_DoWork
    ''' does. UpdateView also uses this object to map ShoutCast media types.
    ''' </summary>
    Private ReadOnly ShoutcastDir As New ShoutCastDirectory
    ''' <summary>
    ''' Replaced by each ShoutCast search. Row Tags index into it, and BgwLogos reads it from its
    ''' worker thread.
    ''' </summary>
    Private ScStations As New List(Of ShoutCastDirectory.Radio)
    ''' <summary>
    ''' Filled by BgwScGenre. Secondary genres point to their primary genre through ParentId, which
    ''' CbGenrePrim_SelectedIndexChanged uses to fill the second combo.
    ''' </summary>
    Private ScGenrePrim As New List(Of ShoutCastDirectory.Genre)
    Private ScGenreSec As New List(Of ShoutCastDirectory.Genre)

    ''' <summary>
    ''' Replaced by each TuneIn search; row Tags index into it.
    ''' </summary>
    Private TiStations As New List(Of TuneInDirectory.Radio)
    Private TuneInDir As New TuneInDirectory

    ''' <summary>
    ''' Replaced by each RadioBrowser search; row Tags index into it.
    ''' </summary>
    Private RbStations As New List(Of RadioBrowserDirectory.Radio)
    Private RbDir As New RadioBrowserDirectory

    ''' <summary>
    ''' Set only after a search has filled its list. Until then it holds the first enum member,
    ''' ZENDEDOR, because that is the enum's default value.
    ''' </summary>
    Private LastSearchServer As LastSearchServerEnum

    ''' <summary>
    ''' Each window message goes to DarkMode with the user's theme first, then to the base handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, GetUserTheme())
        MyBase.WndProc(m)
    End Sub
    Private Sub FrmStationSearch_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LvStations.ListViewItemSorter = lvwColumnSorter
        ' Set while this form is open and cleared again in FrmStation_Closed, so FrmStations can
        ' tell that the search window is showing.
        FrmStations.SearchShowed = True
        ' Stays off until EnableSearch sees at least four characters and a checked source.
        BtnSearch.Enabled = False

        ' The genre worker's completion decides whether the ShoutCast menu ends up checked,
        ' enabled or both.
        BgwScGenre.RunWorkerAsync()

        MnuStationShoutCastEnable.Enabled = False

        ' Index 0 of the media combo means "no media filter" in UpdateView.
        CbMediaType.SelectedIndex = 0
        TsLblCaching.Text = ""
    End Sub

    ''' <summary>
    ''' Posts a form-encoded query to the lookup service, screens the reply, turns the JSON stations
    ''' array into DicStations and shows the rows. It is public so other forms can start a search
    ''' with a given name.
    ''' </summary>
    Public Sub FindStationOnZENDEDOR(StationName As String)
        If StationName.Length < 4 Then
            MessageBox.Show("Station to find has not enough letters please add more", "Find station online error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' Text the user has already typed is kept; the box is filled only when empty.
        If txtFind.TextLength = 0 Then
            txtFind.Text = StationName
        End If

        Me.Text = "Find station: " & StationName
        LvStations.Items.Clear()

        ' Only letters, digits, hyphen, space and slash survive in the name. For example, "Radio 1
        ' (NL)!" is sent as "Radio 1 NL", and its spaces later become %20.
        Dim s_data As String = "p=" & CStr(Program_Id) & "&ty=find&v=" & VersionX(True) & "&v2=v2&FindStation=" & Regex.Replace(StationName, "[^A-Za-z0-9\-\ /]", "")
        ' Holds the JSON of the station being parsed, so the failure dump shows which entry broke.
        Dim line As String = ""

        ' Spaces anywhere in the query, including in the version text, are encoded as %20. No
        ' other encoding is applied.
        Dim s_Record As String = Http_Request("https://www.station-lookup.example/ts.php", s_data.Replace(" ", "%20"), False, "")
        ' The body is screened as text before any JSON parsing; in a body that is not a JSON
        ' object, an occurrence of err anywhere, in any case, counts as a failure.
        If s_Record.ToLower.IndexOf("timed out") > 0 Then
            Logging.WriteLine("Time out: " & s_Record)
            BtnSearch.Enabled = True
            MessageBox.Show("There has been an timeout, please try again later", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        ElseIf Not s_Record.TrimStart.StartsWith("{") AndAlso s_Record.ToLower.IndexOf("err") >= 0 Then
            MessageBox.Show("There has been an error, please try again later", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BtnSearch.Enabled = True
            Return
        End If
        'parse the data
        Try
            ' Text that is not JSON throws JsonReaderException here, which the outer catch reports
            ' together with the raw body.
            Dim json As JObject = JsonConvert.DeserializeObject(Of JObject)(s_Record)

            ' An error reply carries title and message fields, which are shown and logged. Exit
            ' Try then goes straight to re-enabling the search button.
            If json("response").ToString.ToLower = "error" Then
                MessageBox.Show(json("message").ToString, "Find Station: " & json("title").ToString, MessageBoxButtons.OK, MessageBoxIcon.Question)
                Logging.WriteLine("Error when searching for station " & json("title").ToString & Environment.NewLine & "Site Error: " & json("message").ToString)
                Exit Try
            ElseIf json("response").ToString.ToLower = "succesfull" AndAlso json("stations").Count = 0 Then
                'no stations found
                MessageBox.Show("No stations found", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' An empty result leaves the previous DicStations and rows untouched.
                Exit Try
            End If
            'convert to dic
            'let's start parsing :D
            Try
                ' Reached only after the response parsed and held stations, so earlier failures
                ' leave the previous ZENDEDOR results in DicStations.
                DicStations.Clear()
                ' Keys equal the positions in the JSON array. CInt on id, type or lastupdate
                ' throws for non-numeric values; the inner catch only logs it, keeps the entries
                ' added so far and skips UpdateView.
                For i As Integer = 0 To json("stations").Count - 1
                    line = json("stations")(i).ToString
                    DicStations.Add(i, New StationData With {
                                    .Id = CInt(json("stations")(i)("id")),
                                    .Name = json("stations")(i)("name").ToString,
                                    .Location = json("stations")(i)("location").ToString,
                                    .Www = json("stations")(i)("www").ToString,
                                    .Stream = json("stations")(i)("stream").ToString,
                                    .Type = CType(CInt(json("stations")(i)("type")), StationStreamType),
                                    .Description = json("stations")(i)("description").ToString,
                                    .Lastupdate = CInt(json("stations")(i)("lastupdate"))
                        }
                    )
                Next
                ' UpdateView rewrites both labels from the rows it actually adds.
                TsLblStations.Text = "Stations: " & DicStations.Count
                TsLblListeners.Text = "Listeners: 0"
                ' Set before UpdateView so the new rows are accepted by the double-click handler.
                LastSearchServer = LastSearchServerEnum.ZENDEDOR
                UpdateView()
                LvStations.Enabled = True
            Catch ex As Exception
                ' Logs the raw reply and the failing station JSON without showing a message.
                Logging.DumpStringTofile(ex, s_Record, line)
            End Try
        Catch ex As Newtonsoft.Json.JsonReaderException
            MessageBox.Show("JSON data isn't JSON data: " & s_Record, "StationSearch::FindStation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, s_Record, "")
            MessageBox.Show("Something is fishy with the returned data: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Reached after the Exit Try paths and after both catches.
        BtnSearch.Enabled = True
    End Sub

    ''' <summary>
    ''' Keyword search through ShoutcastDir with offset 0 and all media types. The media, listener,
    ''' bitrate and genre filters are applied later in UpdateView.
    ''' </summary>
    Private Sub FindShoutCastStation(StationName As String)
        If StationName.Length < 4 Then
            MessageBox.Show("Station to find has not enough letters please add more", "Find station online error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BtnSearch.Enabled = True
            Return
        End If
        Me.Text = "Find station: " & StationName
        LvStations.Items.Clear()
        TsLblStations.Text = "Stations: 0"
        TsLblListeners.Text = "Listeners: 0"

        ScStations = ShoutcastDir.GetStationsByKeyword(StationName, 0, ShoutCastDirectory.ShoutCastMediaType.All)
        ' Shows when the directory's cached result expires.
        TsLblCaching.Text = "Cache expire date: " & ShoutcastDir.LastCacheExpire.ToString
        LastSearchServer = LastSearchServerEnum.Shoutcast
        ' The list must already be replaced, because the logo worker iterates ScStations. The
        ' worker runs while UpdateView builds the rows.
        StartBgwLogos()
        UpdateView()

        LvStations.Enabled = True
        BtnSearch.Enabled = True
    End Sub
    ''' <summary>
    ''' Same flow as the ShoutCast search, using TuneInDir. UpdateView applies no filters to these
    ''' results.
    ''' </summary>
    Private Sub FindTuneInStation(StationName As String)
        If StationName.Length < 4 Then
            MessageBox.Show("Station to find has not enough letters please add more", "Find station online error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BtnSearch.Enabled = True
            Return
        End If
        Me.Text = "Find station: " & StationName
        LvStations.Items.Clear()
        TsLblStations.Text = "Stations: 0"
        TsLblListeners.Text = "Listeners: 0"
        TiStations = TuneInDir.GetStationsByKeyword(StationName, 0)
        TsLblCaching.Text = "Cache expire date: " & TuneInDir.LastCacheExpire.ToString
        LastSearchServer = LastSearchServerEnum.TuneIn
        StartBgwLogos()
        UpdateView()

        LvStations.Enabled = True
        BtnSearch.Enabled = True
    End Sub

    ''' <summary>
    ''' Same flow again with RbDir. TsLblCaching is not updated here, so it keeps its previous text.
    ''' </summary>
    Private Sub FindRadioBrowserStation(StationName As String)
        If StationName.Length < 4 Then
            MessageBox.Show("Station to find has not enough letters please add more", "Find station online error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BtnSearch.Enabled = True
            Return
        End If
        Me.Text = "Find station: " & StationName
        LvStations.Items.Clear()
        TsLblStations.Text = "Stations: 0"
        TsLblListeners.Text = "Listeners: 0"
        RbStations = RbDir.GetStationsByKeyword(StationName, 0)
        LastSearchServer = LastSearchServerEnum.RadioBrowser
        StartBgwLogos()
        UpdateView()

        LvStations.Enabled = True
        BtnSearch.Enabled = True
    End Sub

    ''' <summary>
    ''' Does nothing unless logo downloads are switched on in the menu. RunWorkerAsync throws while
    ''' a worker is still busy, so a running worker is cancelled and awaited first.
    ''' </summary>
    Private Sub StartBgwLogos()
        If Not MnuStationDownloadLogos.Checked Then
            Exit Sub
        End If
        If BgwLogos.IsBusy Then
            BgwLogos.CancelAsync()
            ' The worker's completion is delivered back on this UI thread, so DoEvents keeps
            ' messages flowing while waiting for IsBusy to clear.
            While BgwLogos.IsBusy
                Application.DoEvents()
                Thread.Sleep(10)
            End While
        End If
        ' Reset for the new run; BgwLogos_RunWorkerCompleted hides the bar again.
        TsPbDownloadLogos.Value = 0
        TsPbDownloadLogos.Visible = True

        BgwLogos.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Rebuilds every row from the list of the checked source. Each row's Tag is the index of its
    ''' station in that list. Columns are name, genre, listeners, bitrate, media type and location.
    ''' Only ShoutCast rows are filtered and counted for listeners. Ends with ColumnSort(0), which
    ''' flips the order when column 0 is already the sort column, so two searches in a row show
    ''' opposite orders.
    ''' </summary>
    Private Sub UpdateView()
        With LvStations
            ' Kept disabled while rows are replaced and re-enabled at the end.
            .Enabled = False
            .Items.Clear()

            Dim listeners As Integer = 0

            ' ZENDEDOR rows leave genre, listeners and bitrate blank and fill only type and
            ' location.
            If RbSearchZendedor.Checked AndAlso DicStations.Count > 0 Then

                For i As Integer = 0 To DicStations.Count - 1
                    .Items.Add(DicStations(i).Name)
                    .Items(.Items.Count - 1).Tag = i
                    .Items(.Items.Count - 1).SubItems.Add("")
                    .Items(.Items.Count - 1).SubItems.Add("")
                    .Items(.Items.Count - 1).SubItems.Add("")
                    .Items(.Items.Count - 1).SubItems.Add(DicStations(i).Type.ToString)
                    .Items(.Items.Count - 1).SubItems.Add(DicStations(i).Location)
                Next
            End If
            If RbSearchShoutCast.Checked AndAlso ScStations.Count > 0 Then
                Dim bAddRecord As Boolean
                Dim dBitrate As Double
                For i As Integer = 0 To ScStations.Count - 1

                    bAddRecord = True

                    'Search critera mediatype
                    If CbMediaType.SelectedIndex <> 0 AndAlso CbMediaType.SelectedIndex <> CInt(ShoutcastDir.ReturnShoutCastMedia(ScStations(i).MediaType, "")) Then
                        bAddRecord = False
                    End If

                    'Search criteria listeners
                    If bAddRecord AndAlso CbListeners.Checked AndAlso ScStations(i).Listeners = 0 Then
                        bAddRecord = False
                    End If
                    'Search criteria bitrate
                    If bAddRecord AndAlso CbUseBitrate.Checked AndAlso Double.TryParse(TbBitrate.Text, dBitrate) AndAlso dBitrate > ScStations(i).BitRate Then
                        bAddRecord = False
                    End If
                    'Search criteria genre
                    If bAddRecord AndAlso CbUseGenre.Checked Then
                        For g As Integer = 0 To ScStations(i).Genre.Count - 1
                            If ScStations(i).Genre(g) Is Nothing OrElse ScStations(i).Genre(g).ToLower <> CbGenrePrim.SelectedItem.ToString.ToLower Then
                                ' Any exception from the secondary comparison is discarded, and
                                ' the genre then counts as a miss.
                                Try
                                    If ScStations(i).Genre(g) IsNot Nothing AndAlso CbGenreSec.SelectedItem IsNot Nothing AndAlso ScStations(i).Genre(g).ToLower = CbGenreSec.SelectedItem.ToString.ToLower Then
                                        bAddRecord = True
                                        Exit For
                                    End If
                                Catch ex As Exception

                                End Try
                                bAddRecord = False
                            Else
                                bAddRecord = True
                                Exit For
                            End If
                        Next
                    End If

                    If bAddRecord Then
                        ' Only stations that pass the filters add to the listener total.
                        listeners += ScStations(i).Listeners
                        ' The Tag is the index in ScStations, not the row position, because
                        ' filtered stations leave gaps and sorting reorders the rows.
                        .Items.Add(ScStations(i).Name).Tag = i
                        .Items(.Items.Count - 1).SubItems.Add(GenreJoin(ScStations(i).Genre))
                        .Items(.Items.Count - 1).SubItems.Add(CStr(ScStations(i).Listeners))
                        .Items(.Items.Count - 1).SubItems.Add(CStr(ScStations(i).BitRate))
                        .Items(.Items.Count - 1).SubItems.Add(ShoutcastDir.ReturnShoutCastMedia(ScStations(i).MediaType, "").ToString)
                        .Items(.Items.Count - 1).SubItems.Add("")
                    End If

                Next
            End If

            ' TuneIn records have no listener count, so that column stays blank.
            If RbSearchTuneIn.Checked AndAlso TiStations.Count > 0 Then
                For i As Integer = 0 To TiStations.Count - 1

                    .Items.Add(TiStations(i).Name).Tag = i
                    .Items(.Items.Count - 1).SubItems.Add(GenreJoin(TiStations(i).Genre))
                    .Items(.Items.Count - 1).SubItems.Add("")
                    .Items(.Items.Count - 1).SubItems.Add(CStr(TiStations(i).Bitrate))
                    .Items(.Items.Count - 1).SubItems.Add(TuneInDir.ReturnTuneInMedia(TiStations(i).MediaType, "").ToString)
                    .Items(.Items.Count - 1).SubItems.Add("")

                Next
            End If
            ' RadioBrowser rows follow the TuneIn layout, using RbDir for the media type text.
            If RbSearchRadioBrowser.Checked AndAlso RbStations.Count > 0 Then
                For i As Integer = 0 To RbStations.Count - 1

                    .Items.Add(RbStations(i).Name).Tag = i
                    .Items(.Items.Count - 1).SubItems.Add(GenreJoin(RbStations(i).Genre))
                    .Items(.Items.Count - 1).SubItems.Add("")
                    .Items(.Items.Count - 1).SubItems.Add(CStr(RbStations(i).Bitrate))
                    .Items(.Items.Count - 1).SubItems.Add(RbDir.ReturnRadioBrowserMedia(RbStations(i).MediaType, "").ToString)
                    .Items(.Items.Count - 1).SubItems.Add("")

                Next
            End If

            ' Counted from the rows, so for ShoutCast the number reflects the filters.
            TsLblStations.Text = "Stations: " & .Items.Count
            TsLblListeners.Text = "Listeners: " & listeners

            ColumnSort(0)

            .Enabled = True
        End With
        BtnSearch.Enabled = True
    End Sub

    ''' <summary>
    ''' Joins the non-Nothing entries with ", ". For example, {"Rock", Nothing, "Pop"} gives "Rock,
    ''' Pop", and an empty array gives "".
    ''' </summary>
    Private Function GenreJoin(Genres As String()) As String
        Dim Res As String = ""

        For g As Integer = 0 To Genres.Count - 1
            If Genres(g) IsNot Nothing Then
                Res &= If(Res.Length > 0, ", " & Genres(g), Genres(g))
            End If
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Places the list below Panel1 and stretches it over the rest of the client area, above the
    ''' status strip.
    ''' </summary>
    Private Sub FrmStationSearch_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        LvStations.Top = Panel1.Top + Panel1.Height
        LvStations.Size = New Size(ClientSize.Width - LvStations.Location.X, ClientSize.Height - LvStations.Location.Y - SsSearch.Height)
    End Sub

    ''' <summary>
    ''' Applies the layout once the form is first shown and the control sizes are final.
    ''' </summary>
    Private Sub FrmStationSearch_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        FrmStationSearch_Resize(Me, e)
    End Sub

    ''' <summary>
    ''' Stores the double-clicked station and starts playing it. ZENDEDOR stations are added to or
    ''' updated in tblStations of dbdata and played by their positive id. The other sources are
    ''' found or inserted in a dbuser table plus tblFavoritesLink, and played by the negated link
    ''' id.
    ''' </summary>
    Private Sub LvStations_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LvStations.MouseDoubleClick
        LvStations.Enabled = False
        If Not IsNumeric(LvStations.SelectedItems(0).Tag) Or LvStations.SelectedItems(0).Tag < 0 Then
            'is a header with no streams or not a number stop processing
            Return
        End If

        ' Both the radio button and LastSearchServer must point to ZENDEDOR, because the Tag
        ' indexes the list of the last search.
        If RbSearchZendedor.Checked AndAlso LastSearchServer = LastSearchServerEnum.ZENDEDOR Then
            ' ZENDEDOR ids are converted with CInt when parsed, so CStr puts only digits into the
            ' SQL text below.
            Dim Sd As StationData = DicStations(LvStations.SelectedItems(0).Tag)
            'There is an ID so check if it's already a user station
            Try
                ' Returns the StationId when the station is already stored locally.
                Dim DbRes As Object = dbdata.GetValue("SELECT StationId FROM tblStations WHERE StationId=" & CStr(Sd.Id), Nothing)
                If IsNumeric(DbRes) AndAlso DbRes = Sd.Id Then
                    DbRes = dbdata.GetValue("SELECT StationLastUpdate FROM tblStations WHERE StationId=" & CStr(Sd.Id), Nothing)
                    ' Stored data is rewritten only when the fetched stamp is not older. For
                    ' example, stored 1000 and fetched 1200 updates the row, fetched 1000 also
                    ' updates it, and fetched 900 keeps the old row.
                    If Sd.Lastupdate >= DbRes Then
                        dbdata.Update("tblStations",
                                      New Dictionary(Of String, Object) From {
                                            {"StationName", Sd.Name},
                                            {"sUrl", Sd.Stream},
                                            {"wUrl", Sd.Www},
                                            {"location", Sd.Location},
                                            {"StationType", CInt(Sd.Type)},
                                            {"StationDes", Sd.Description},
                                            {"StationLastUpdate", Sd.Lastupdate}
                                            },
                                       "StationId=" & CStr(Sd.Id),
                                       Nothing
                                      )
                    End If
                Else
                    'ZendedorId isn't found so insert
                    dbdata.Insert("tblStations", "StationId,StationName,sUrl,wUrl,location,StationType,StationDes,StationState,StationLastUpdate,'PlayTime'",
                    New Dictionary(Of Integer, List(Of String)) From {
                        {0, New List(Of String) From {
                            Sd.Id.ToString, Sd.Name, Sd.Stream, Sd.Www, Sd.Location, Sd.Type.ToString, Sd.Description, Sd.State.ToString, CStr(Sd.Lastupdate), CStr(0)}
                        }
                    },
                    Nothing
                )
                End If

            Catch ex As Exception
                ' Dumps the selected StationData text with the exception.
                Logging.DumpStringTofile(ex, DicStations(LvStations.SelectedItems(0).Tag).ToString, "")
                MessageBox.Show("Error when updating the database with a new station: " & System.Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), "Station Search", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                LvStations.Enabled = True
                Return
            End Try
            ' Positive ids mean ZENDEDOR stations here, while the other branches pass negative
            ' favorites ids.
            If Sd.Id > 0 Then
                FrmMain.StreamStart(Sd.Id)
            End If
        ElseIf (RbSearchShoutCast.Checked AndAlso LastSearchServer = LastSearchServerEnum.Shoutcast) OrElse (RbSearchTuneIn.Checked AndAlso LastSearchServer = LastSearchServerEnum.TuneIn) Then

            ' Late-bound Object, so TuneIn, Name, MediaType and Genre are read by name from either
            ' a ShoutCast or a TuneIn record.
            Dim Sd As Object
            If RbSearchShoutCast.Checked Then
                Sd = ScStations(LvStations.SelectedItems(0).Tag)
            Else
                Sd = TiStations(LvStations.SelectedItems(0).Tag)
            End If
            'get the file to stream
            Dim StreamUrl As String = ""
            Dim RowId As Integer
            'Check if the stream is a shoutcase playlist and save if needed

            If Sd.TuneIn.ToLower.LastIndexOf(".pls") > 0 OrElse Sd.TuneIn.ToLower.LastIndexOf(".m3u") > 0 OrElse RbSearchTuneIn.Checked Then
                'playlist m3u or Pls get's a playlist file
                Dim F As String = Path.Combine(Path.GetTempPath, "shoutcast")
                Try
                    ' Deletes the previous playlist so the wait below can only find the new
                    ' download.
                    If File.Exists((Path.Combine(F, "playlist.m3u"))) Then
                        File.Delete(Path.Combine(F, "playlist.m3u"))
                        While File.Exists(F)
                            Thread.Sleep(100)
                            Application.DoEvents()
                        End While
                    End If
                    ' DownloadFileAsync blocks until My.Computer.Network.DownloadFile finishes, so
                    ' the file normally exists when it returns.
                    DownloadFileAsync(Sd.TuneIn, F, "playlist.m3u")
                    F = Path.Combine(F, "playlist.m3u")
                    While Not File.Exists(F)
                        Thread.Sleep(100)
                        Application.DoEvents()
                    End While
                Catch ex As Exception
                    MessageBox.Show("Error when getting the stream:" & Environment.NewLine & ex.Message, "ShoutCast/TuneIn stream get Error")
                    LvStations.Enabled = True
                    Return
                End Try

                ' The first playlist entry's Filepath becomes the stream URL.
                Dim Playlist As New ClsPlaylist
                Try
                    Playlist.LoadPlaylist(F)
                    If Playlist.playlist.Count > 0 Then
                        StreamUrl = Playlist.playlist.Item(0).Filepath
                    End If
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "StationSearch::LvStations_MouseDoubleClick:Getplaylist", "")
                    MessageBox.Show("Error when parsing the stream:" & Environment.NewLine & ex.Message, "ShoutCast/TuneIn stream parse Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    LvStations.Enabled = True
                    Return
                End Try
            End If

            ' Falls back to the directory URL when the playlist gave nothing of at least five
            ' characters. A direct stream URL that skipped the playlist block has an empty
            ' StreamUrl and takes this path.
            If StreamUrl.Length < 5 Then
                StreamUrl = Sd.TuneIn
            End If
            ' Looks up an existing tblShoutCast row by stream URL; a positive ShoutId means the
            ' station is already stored.
            RowId = dbuser.GetValue("tblShoutCast", "sUrl", StreamUrl, "ShoutId")
            If RowId > 0 Then
                ''already in DB
                RowId = dbuser.GetValue("SELECT Id FROM tblFavoritesLink WHERE ShoutId=" & CStr(RowId) & " LIMIT 1", Nothing)

            Else
                Try

                    ' InsertTime is Unix time from UtcNow. The joined genre string fills both the
                    ' description and genre columns, and StationType comes from the media type
                    ' through ConvertMediaTypeToStreamType.
                    RowId = dbuser.Insert("tblShoutCast", "InsertTime,sUrl,StationName,StationType,StationDes,PlayTime,Genre,'PlayTime'",
                                      New Dictionary(Of Integer, List(Of String)) From {
                                            {
                                            0, New List(Of String) From {CStr(ToUnix(DateTime.UtcNow)), StreamUrl, CStr(Sd.Name), CStr(CInt(ConvertMediaTypeToStreamType(CStr(Sd.MediaType)))), GenreJoin(Sd.Genre), CStr(0), GenreJoin(Sd.Genre), CStr(0)}
                                            }
                                        },
                                      Nothing
                                  )

                    ' A link is created only for a stored station. RowId then becomes the link id,
                    ' so 0 afterwards means the link insert failed.
                    If RowId > 0 Then
                        RowId = dbuser.Insert("tblFavoritesLink", "'ShoutId','InsertTime'",
                                      New Dictionary(Of Integer, List(Of String)) From {
                                            {
                                            0, New List(Of String) From {CStr(RowId), CStr(ToUnix(DateTime.UtcNow))}
                                            }
                                        },
                                      Nothing
                                  )
                        If RowId = 0 Then
                            Logging.WriteLine("StationSearch::LvStations_MouseDoubleClick:insert into favo's::ShoutCast" & System.Environment.NewLine & "URL=" & StreamUrl & Environment.NewLine & dbuser.GetLastError.ToString)
                            MessageBox.Show("Something went wrong when inserting the selected ShoutCast/TunIn station into the db.", "ShoutCAST/TuneIn insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    End If
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "StationSearch::LvStations_MouseDoubleClick:insert into favo's::ShoutCast", StreamUrl)
                    MessageBox.Show("Something went wrong when inserting the selected ShoutCast/TuneIn station into the db." & System.Environment.NewLine & ex.Message, "ShoutCAST/TuneIn insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    LvStations.Enabled = True
                    Return
                End Try
            End If
            ' A zero RowId skips playback and the favorites refresh.
            If RowId > 0 Then
                FrmMain.StreamStart(RowId * -1)
                ' Makes the new or existing favorite show in the stations window.
                FrmStations.RefreshFavorites()
            End If
        ElseIf RbSearchRadioBrowser.Checked AndAlso LastSearchServer = LastSearchServerEnum.RadioBrowser Then
            ' RadioBrowser records already carry a direct stream URL, so no playlist is fetched.
            Dim Sd As RadioBrowserDirectory.Radio = RbStations(LvStations.SelectedItems(0).Tag)
            ' Looks up an existing tblRadioBrowser row by stream URL.
            Dim RowId As Integer = dbuser.GetValue("tblRadioBrowser", "sUrl", Sd.Stream, "Id")
            If RowId > 0 Then
                ''already in DB
                RowId = dbuser.GetValue("SELECT Id FROM tblFavoritesLink WHERE RadiobId=" & CStr(RowId) & " LIMIT 1", Nothing)

            Else
                Try

                    ' Same columns as the ShoutCast insert, plus the record's Id stored in
                    ' stationuuid.
                    RowId = dbuser.Insert("tblRadioBrowser", "InsertTime,sUrl,StationName,StationType,StationDes,PlayTime,Genre,'PlayTime','stationuuid'",
                                      New Dictionary(Of Integer, List(Of String)) From {
                                            {
                                            0, New List(Of String) From {CStr(ToUnix(DateTime.UtcNow)), Sd.Stream, Sd.Name, CStr(CInt(ConvertMediaTypeToStreamType(Sd.MediaType))), GenreJoin(Sd.Genre), CStr(0), GenreJoin(Sd.Genre), CStr(0), Sd.Id}
                                            }
                                        },
                                      Nothing
                                  )

                    ' As in the ShoutCast branch, RowId becomes the link id and 0 means the link
                    ' failed.
                    If RowId > 0 Then
                        RowId = dbuser.Insert("tblFavoritesLink", "'RadiobId','InsertTime'",
                                      New Dictionary(Of Integer, List(Of String)) From {
                                            {
                                            0, New List(Of String) From {CStr(RowId), CStr(ToUnix(DateTime.UtcNow))}
                                            }
                                        },
                                      Nothing
                                  )
                        If RowId = 0 Then
                            Logging.WriteLine("StationSearch::LvStations_MouseDoubleClick:insert into favo's::RadioBrowser" & System.Environment.NewLine & "URL=" & Sd.Stream & Environment.NewLine & dbuser.GetLastError.ToString)
                            MessageBox.Show("Something went wrong when inserting the selected RadioBrowser station into the db.", "ShoutCAST/TuneIn insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    End If
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "StationSearch::LvStations_MouseDoubleClick:insert into favo's::RadioBrowser", Sd.Stream)
                    MessageBox.Show("Something went wrong when inserting the selected RadioBrowser station into the db." & System.Environment.NewLine & ex.Message, "RadioBrowser insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    LvStations.Enabled = True
                    Return
                End Try
            End If
            ' Negative link id, the same convention as the ShoutCast and TuneIn branch.
            If RowId > 0 Then
                FrmMain.StreamStart(RowId * -1)
                FrmStations.RefreshFavorites()
            End If
        End If

        LvStations.Enabled = True
    End Sub

    ''' <summary>
    ''' Disabled before dispatching. The Find methods turn it back on, and the final Else does so
    ''' when no source is checked.
    ''' </summary>
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        BtnSearch.Enabled = False
        If RbSearchZendedor.Checked Then
            FindStationOnZENDEDOR(txtFind.Text)
        ElseIf RbSearchShoutCast.Checked Then
            FindShoutCastStation(txtFind.Text)
        ElseIf RbSearchTuneIn.Checked Then
            FindTuneInStation(txtFind.Text)
        ElseIf RbSearchRadioBrowser.Checked Then
            FindRadioBrowserStation(txtFind.Text)
        Else
            BtnSearch.Enabled = True
        End If


    End Sub

    ''' <summary>
    ''' Only requests cancellation and does not wait; the workers check CancellationPending
    ''' themselves.
    ''' </summary>
    Private Sub FrmStationSearch_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If BgwScGenre.IsBusy Then
            BgwScGenre.CancelAsync()
        End If
        If BgwLogos.IsBusy Then
            BgwLogos.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Clears the flag that the Load handler set.
    ''' </summary>
    Private Sub FrmStationSearch_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        FrmStations.SearchShowed = False
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Without a developer id it asks the lookup service for one
    ''' (ty=shout), stores it on a successful reply, and then fetches both genre lists. A failed
    ''' request leaves the id unset, which makes the completion handler keep ShoutCast off.
    ''' </summary>
    Private Sub BgwScGenre_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwScGenre.DoWork

        MnuStationShoutCastEnable.Checked = False
        MnuStationShoutCastEnable.Enabled = False
        If Not ShoutcastDir.IsDevIdSet Then
            Dim s_data As String = "p=" & CStr(Program_Id) & "&ty=shout&v=" & VersionX(True) & "&v2=v2"
            Dim s_Record As String = Http_Request("https://www.station-lookup.example/ts.php", s_data.Replace(" ", "%20"), False, "")
            Try
                'parse the data

                Dim json As JObject = JsonConvert.DeserializeObject(Of JObject)(s_Record)

                ' Any other response leaves the id unset without a message.
                If json("response").ToString.ToLower = "succesfull" Then
                    ShoutcastDir.SetDevId(json("id").ToString)
                End If
            Catch ex As Exception
                Logging.DumpStringTofile(ex, s_Record, "")
                MessageBox.Show("Something is fishy with the returned data: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        ' Without an id the genre lists stay empty.
        If ShoutcastDir.IsDevIdSet Then
            ScGenrePrim = ShoutcastDir.GetPrimaryGenres
            ScGenreSec = ShoutcastDir.GetSecondaryGenres
        End If

    End Sub

    ''' <summary>
    ''' When cancelled or still without an id, the menu is left unchecked but enabled. Otherwise the
    ''' primary genres are loaded, ShoutCast is enabled and the menu is checked and locked.
    ''' </summary>
    Private Sub BgwScGenre_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgwScGenre.RunWorkerCompleted
        If e.Cancelled OrElse Not ShoutcastDir.IsDevIdSet Then
            MnuStationShoutCastEnable.Checked = False
            MnuStationShoutCastEnable.Enabled = True
            Exit Sub
        End If

        ' With no primary genres, the ShoutCast radio button stays disabled even though the menu
        ' is checked below.
        If ScGenrePrim.Count > 0 Then
            CbGenrePrim.Items.Clear()
            For i As Integer = 0 To ScGenrePrim.Count - 1
                CbGenrePrim.Items.Add(ScGenrePrim(i).Name)
            Next
            CbGenrePrim.Enabled = True
            ' Setting SelectedIndex raises CbGenrePrim_SelectedIndexChanged, which fills the
            ' secondary combo for the first genre.
            CbGenrePrim.SelectedIndex = 0
            RbSearchShoutCast.Enabled = True
        End If
        MnuStationShoutCastEnable.Checked = True
        MnuStationShoutCastEnable.Enabled = False
    End Sub

    ''' <summary>
    ''' Rebuilds the secondary combo from the ScGenreSec entries whose ParentId equals the selected
    ''' primary's Id. The combo stays disabled when there are none.
    ''' </summary>
    Private Sub CbGenrePrim_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbGenrePrim.SelectedIndexChanged
        CbGenreSec.Enabled = False
        CbGenreSec.Items.Clear()

        ' Matches by exact name, so the primary genre whose name equals the selected text is
        ' used.
        Dim ScGenre As ShoutCastDirectory.Genre = ScGenrePrim.Find(Function(x) x.Name = CbGenrePrim.SelectedItem.ToString)

        If ScGenre.HasChildren Then
            For i As Integer = 0 To ScGenreSec.Count - 1
                If ScGenreSec(i).ParentId = ScGenre.Id Then
                    CbGenreSec.Items.Add(ScGenreSec(i).Name)
                End If
            Next
            If CbGenreSec.Items.Count > 0 Then
                CbGenreSec.Enabled = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Re-evaluates the button on every key. Enter or Execute starts a search only when the button
    ''' is enabled, so names under four characters never search from the keyboard.
    ''' </summary>
    Private Sub TxtFind_KeyUp(sender As Object, e As KeyEventArgs) Handles txtFind.KeyUp
        EnableSearch()
        If BtnSearch.Enabled And (e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Execute) Then
            BtnSearch_Click(Me, e)
        End If
    End Sub
    ''' <summary>
    ''' "abc" leaves the button off and "abcd" turns it on, provided any source is checked.
    ''' </summary>
    Private Sub EnableSearch()
        If (RbSearchZendedor.Checked Or RbSearchShoutCast.Checked Or RbSearchTuneIn.Checked Or RbSearchRadioBrowser.Checked) AndAlso txtFind.TextLength >= 4 Then
            BtnSearch.Enabled = True
        Else
            BtnSearch.Enabled = False
        End If
    End Sub

    Private Sub MnuStationExit_Click(sender As Object, e As EventArgs) Handles MnuStationExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The list is enabled only when the checked source produced the current rows, so rows are not
    ''' used to index another source's list. The ShoutCast filter group is enabled only for
    ''' ShoutCast.
    ''' </summary>
    Private Sub RbSearchZendedor_CheckedChanged(sender As Object, e As EventArgs) Handles RbSearchZendedor.CheckedChanged
        GbShoutCast.Enabled = False
        If LastSearchServer = LastSearchServerEnum.ZENDEDOR Then
            LvStations.Enabled = True
        Else
            LvStations.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the ZENDEDOR handler, but with the ShoutCast filter group enabled.
    ''' </summary>
    Private Sub RbSearchShoutCast_CheckedChanged(sender As Object, e As EventArgs) Handles RbSearchShoutCast.CheckedChanged
        GbShoutCast.Enabled = True
        If LastSearchServer = LastSearchServerEnum.Shoutcast Then
            LvStations.Enabled = True
        Else
            LvStations.Enabled = False
        End If
    End Sub

    Private Sub RbSearchTuneIn_CheckedChanged(sender As Object, e As EventArgs) Handles RbSearchTuneIn.CheckedChanged
        GbShoutCast.Enabled = False
        If LastSearchServer = LastSearchServerEnum.TuneIn Then
            LvStations.Enabled = True
        Else
            LvStations.Enabled = False
        End If
    End Sub

    Private Sub RbSearchRadioBrowser_CheckedChanged(sender As Object, e As EventArgs) Handles RbSearchRadioBrowser.CheckedChanged
        GbShoutCast.Enabled = False
        If LastSearchServer = LastSearchServerEnum.RadioBrowser Then
            LvStations.Enabled = True
        Else
            LvStations.Enabled = False
        End If
    End Sub


    ''' <summary>
    ''' Blocking download despite the name. An empty URL does nothing, an empty folder becomes the
    ''' startup path, and an empty name becomes "tempdownloadfile". My.Computer.Network.DownloadFile
    ''' does not overwrite by default, which is why callers delete or skip existing targets first.
    ''' Errors propagate to the caller.
    ''' </summary>
    Public Sub DownloadFileAsync(FileUrl As String, FilePath As String, Filename As String)
        If Not String.IsNullOrEmpty(FileUrl) Then
            If String.IsNullOrEmpty(FilePath) Then
                FilePath = Application.StartupPath
            End If
            If String.IsNullOrEmpty(Filename) Then
                Filename = "tempdownloadfile"
            End If
            My.Computer.Network.DownloadFile(FileUrl, Path.Combine(FilePath, Filename))
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It reads the checked radio button and that source's list, and
    ''' fetches each missing logo into FileCache\LogoCache. It skips names of five characters or
    ''' fewer, names that resolve outside that folder, and files already cached.
    ''' </summary>
    Private Sub BgwLogos_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwLogos.DoWork
        Dim F As String = Path.Combine(Application.StartupPath, "FileCache", "LogoCache")

        If RbSearchShoutCast.Checked Then
            Dim progresVal As Single
            If ScStations.Count > 1 Then
                ' Steps spread progress from 0 to 100. For example, 5 stations give 25 per step
                ' and report 0, 25, 50, 75 and 100, while a single station gives a step of 0 and
                ' reports only 0.
                progresVal = CSng(100 / (ScStations.Count - 1))
            Else
                progresVal = 0
            End If

            For i As Integer = 0 To ScStations.Count - 1
                BgwLogos.ReportProgress(CInt(i * progresVal))
                Try
                    ' A Nothing Logo_Filename throws inside the Try and is only logged.
                    If ScStations(i).Logo_Filename.Length > 5 AndAlso IsInsideFolder(F, ScStations(i).Logo_Filename) AndAlso Not File.Exists(Path.Combine(F, ScStations(i).Logo_Filename)) Then
                        DownloadFileAsync(ScStations(i).Logo_Url, F, ScStations(i).Logo_Filename)
                    End If
                Catch ex As Exception
                    ' One failed logo is logged and the loop moves on to the next station.
                    Logging.WriteLine(ex.Message)
                End Try
                ' Checked after each station, so a cancel from StartBgwLogos or Closing stops at
                ' the next station boundary.
                If e.Cancel OrElse BgwLogos.CancellationPending Then
                    Exit For
                End If
            Next
        ElseIf RbSearchTuneIn.Checked Then
            Dim progresVal As Single
            If TiStations.Count > 1 Then
                progresVal = CSng(100 / (TiStations.Count - 1))
            Else
                progresVal = 0
            End If

            For i As Integer = 0 To TiStations.Count - 1
                BgwLogos.ReportProgress(CInt(i * progresVal))
                Try
                    If TiStations(i).Logo_Filename.Length > 5 AndAlso IsInsideFolder(F, TiStations(i).Logo_Filename) AndAlso Not File.Exists(Path.Combine(F, TiStations(i).Logo_Filename)) Then
                        DownloadFileAsync(TiStations(i).Logo_Url, F, TiStations(i).Logo_Filename)
                    End If
                Catch ex As Exception
                    Logging.WriteLine(ex.Message)
                End Try
                If e.Cancel OrElse BgwLogos.CancellationPending Then
                    Exit For
                End If
            Next
        ElseIf RbSearchRadioBrowser.Checked Then
            Dim progresVal As Single
            If RbStations.Count > 1 Then
                progresVal = CSng(100 / (RbStations.Count - 1))
            Else
                progresVal = 0
            End If

            For i As Integer = 0 To RbStations.Count - 1
                BgwLogos.ReportProgress(CInt(i * progresVal))
                Try
                    If RbStations(i).Logo_Filename.Length > 5 AndAlso IsInsideFolder(F, RbStations(i).Logo_Filename) AndAlso Not File.Exists(Path.Combine(F, RbStations(i).Logo_Filename)) Then
                        DownloadFileAsync(RbStations(i).Logo_Url, F, RbStations(i).Logo_Filename)
                    End If
                Catch ex As Exception
                    Logging.WriteLine(ex.Message)
                End Try
                If e.Cancel OrElse BgwLogos.CancellationPending Then
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Both paths are made absolute, and the base gets exactly one trailing separator so a sibling
    ''' like "LogoCacheX" does not count as inside. With base C:\app\FileCache\LogoCache, "..\x.png"
    ''' resolves to C:\app\FileCache\x.png and returns False. A rooted name replaces the base in
    ''' Path.Combine and fails the same way. Invalid characters make GetFullPath throw, which the
    ''' caller's Try catches.
    ''' </summary>
    Private Function IsInsideFolder(BaseFolder As String, FileName As String) As Boolean
        Dim BaseFull As String = Path.GetFullPath(BaseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim FileFull As String = Path.GetFullPath(Path.Combine(BaseFolder, FileName))
        Return FileFull.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' ZENDEDOR results carry no logo, so the picture is left unchanged for them. The ShoutCast
    ''' branch returns early because it has already set the picture.
    ''' </summary>
    Private Sub LvStations_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LvStations.SelectedIndexChanged
        If LvStations.SelectedItems.Count = 0 OrElse RbSearchZendedor.Checked Then
            Exit Sub
        End If
        ' Stays Nothing when the checked button and LastSearchServer disagree, which leads to the
        ' blank picture.
        Dim StationInfo As Object = Nothing
        Try
            If RbSearchShoutCast.Checked AndAlso LastSearchServer = LastSearchServerEnum.Shoutcast Then
                StationInfo = ScStations(LvStations.SelectedItems(0).Tag)
                ' Names shorter than four characters get a blank 145 by 145 bitmap instead of a
                ' cached file.
                If StationInfo.Logo_Filename.Length < 4 Then
                    PbLogo.Image = New Bitmap(145, 145)
                Else
                    PbLogo.ImageLocation = Path.Combine(Application.StartupPath, "FileCache", "LogoCache", StationInfo.Logo_Filename)
                End If
                Exit Sub
            ElseIf RbSearchTuneIn.Checked AndAlso LastSearchServer = LastSearchServerEnum.TuneIn Then
                StationInfo = TiStations(LvStations.SelectedItems(0).Tag)
            End If
            If RbSearchRadioBrowser.Checked AndAlso LastSearchServer = LastSearchServerEnum.RadioBrowser Then
                StationInfo = RbStations(LvStations.SelectedItems(0).Tag)
            End If

            If StationInfo Is Nothing OrElse StationInfo.Logo_Filename.Length < 4 Then
                PbLogo.Image = New Bitmap(145, 145)
            Else
                PbLogo.ImageLocation = Path.Combine(Application.StartupPath, "FileCache", "LogoCache", StationInfo.Logo_Filename)
            End If
        Catch ex As Exception
            ' Any failure, such as a Tag outside the list, shows the blank bitmap.
            PbLogo.Image = New Bitmap(145, 145)
        End Try
    End Sub

    ''' <summary>
    ''' Raised on the UI thread. Assigning a value outside the bar's range throws, and that is
    ''' logged rather than stopping the worker.
    ''' </summary>
    Private Sub BgwLogos_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BgwLogos.ProgressChanged
        Try
            TsPbDownloadLogos.Value = e.ProgressPercentage
        Catch ex As Exception
            Logging.WriteLine(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Also runs after a cancel, so the bar is hidden however the worker ended.
    ''' </summary>
    Private Sub BgwLogos_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgwLogos.RunWorkerCompleted

        TsPbDownloadLogos.Visible = False
    End Sub

    Private Sub LvStations_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LvStations.ColumnClick
        ColumnSort(e.Column)
    End Sub
    ''' <summary>
    ''' Clicking the current sort column flips its direction, and a different column starts
    ''' ascending. For example, clicking column 2 twice sorts ascending and then descending.
    ''' </summary>
    Private Sub ColumnSort(Column As Integer)
        If Column = lvwColumnSorter.SortColumn Then
            If lvwColumnSorter.Order = SortOrder.Ascending Then
                lvwColumnSorter.Order = SortOrder.Descending
            Else
                lvwColumnSorter.Order = SortOrder.Ascending
            End If
        Else
            lvwColumnSorter.SortColumn = Column
            lvwColumnSorter.Order = SortOrder.Ascending
        End If
        Me.LvStations.Sort()

        ' Stripes are recomputed by position after the sort, because row order changes; even rows
        ' are LightGray.
        For i As Integer = 0 To LvStations.Items.Count - 1
            If i Mod 2 = 0 Then
                LvStations.Items(i).BackColor = Color.LightGray
            Else
                LvStations.Items(i).BackColor = Color.Transparent
            End If
        Next
    End Sub


End Class
