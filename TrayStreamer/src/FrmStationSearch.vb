' Searches online radio directories for a station name and lets the user play a result. A search
' goes from BtnSearch_Click either to FindStationOnZENDEDOR, which posts to the program's own
' server and parses its JSON, or to FindOnDirectory, which asks a ShoutCast, TuneIn or
' RadioBrowser directory object. Results land in ZendedorStations or DirStations, and
' LastSearchServer tells UpdateView, the filters and the double-click handler which list the row
' Tags index. Two BackgroundWorkers run beside the UI: BgwScGenre fetches the ShoutCast key and
' genres or the RadioBrowser tags that fill the genre combos, and BgwLogos downloads station logos
' into a file cache that ShowLogo and the favourites insert read. Double-clicking a row stores the
' station in a local database and starts it on the main player.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class FrmStationSearch

    ''' <summary>
    ''' Identifies a station source. LastSearchServer uses it for the source whose results are
    ''' shown, GenreFetchSource for the source whose genres BgwScGenre last fetched, and it is also
    ''' passed as that worker's argument.
    ''' </summary>
    Private Enum LastSearchServerEnum
        ZENDEDOR = 0
        Shoutcast = 1
        TuneIn = 2
        RadioBrowser = 3
    End Enum

    Private ReadOnly FormTheme As DarkMode.Theme = modTS.GetUserTheme()
    ''' <summary>
    ''' One sorter serves every search, so its column and order carry over to new results; this is
    ''' why UpdateView only picks the first column while Order is still None.
    ''' </summary>
    Private ReadOnly lvwColumnSorter As New ListViewColumnSorter()

    ''' <summary>
    ''' Results of the ZENDEDOR search; rows point into it by index only while LastSearchServer is
    ''' ZENDEDOR.
    ''' </summary>
    Private ReadOnly ZendedorStations As List(Of StationData) = New List(Of StationData)
    ''' <summary>
    ''' Results of the ShoutCast, TuneIn or RadioBrowser search. Row Tags index into this list, so
    ''' it is cleared whenever the chosen source changes.
    ''' </summary>
    Private ReadOnly DirStations As List(Of RadioStation) = New List(Of RadioStation)
    Private ReadOnly ShoutcastDir As ShoutCastDirectory = New ShoutCastDirectory()
    Private ReadOnly TuneInDir As TuneInDirectory = New TuneInDirectory()
    Private ReadOnly RbDir As RadioBrowserDirectory = New RadioBrowserDirectory()

    ''' <summary>
    ''' Genres fetched by BgwScGenre for whichever source GenreFetchSource names; for RadioBrowser
    ''' only the primary list is filled and ScGenreSec stays empty. Both lists are written on the
    ''' worker thread and read on the UI thread once the worker has completed.
    ''' </summary>
    Private ReadOnly ScGenrePrim As List(Of RadioGenre) = New List(Of RadioGenre)
    Private ReadOnly ScGenreSec As List(Of RadioGenre) = New List(Of RadioGenre)
    ''' <summary>
    ''' Set before each RunWorkerAsync so the completion handler knows which source's radio button
    ''' and menu item to update.
    ''' </summary>
    Private GenreFetchSource As LastSearchServerEnum = LastSearchServerEnum.ZENDEDOR

    Private LastSearchServer As LastSearchServerEnum = LastSearchServerEnum.ZENDEDOR
    ''' <summary>
    ''' While True, Filter_Changed does nothing, so refilling the genre combos does not rebuild the
    ''' list view once for each selection event.
    ''' </summary>
    Private FillingGenres As Boolean = False
    ''' <summary>
    ''' Translated placeholder put first in the sub genre combo; PassesFilter and SelectedGenres
    ''' recognise it by text, so it must be the same string that was added.
    ''' </summary>
    Private ReadOnly NoSecondGenre As String = ModLanguage.T("(any)")

    ''' <summary>
    ''' Filled in Load; every logo read, write and delete joins file names onto this folder.
    ''' </summary>
    Private LogoCachePath As String = ""

    ''' <summary>
    ''' Lets DarkMode handle theme-related window messages before the default handling runs.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub
    Private Sub FrmStationSearch_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = FrmMain.Icon
        LvStations.ListViewItemSorter = lvwColumnSorter
        ' FrmStations reads this flag; FormClosed sets it back to False.
        FrmStations.SearchShowed = True
        GbShoutCast.Enabled = True
        ' The search button stays off until EnableSearch sees a chosen source and at least four
        ' letters.
        BtnSearch.Enabled = False
        ' Stays disabled until a ShoutCast genre fetch fails, which enables it so the user can
        ' retry.
        MnuStationShoutCastEnable.Enabled = False
        CbMediaType.SelectedIndex = 0
        TsLblCaching.Text = ""

        LogoCachePath = Path.Combine(Application.StartupPath, "FileCache", "LogoCache")
        ' A failure to create the cache folder is only logged; DownloadFile tries to create the
        ' folder again before each write.
        Try
            If Not IO.Directory.Exists(LogoCachePath) Then
                IO.Directory.CreateDirectory(LogoCachePath)
            End If
        Catch ex As Exception
            Logging.WriteLine("StationSearch::LogoCache: " + ex.Message)
        End Try


        ' The ShoutCast fetch starts at once so the ShoutCast choice can be enabled as soon as its
        ' key and genres arrive; the source is recorded first for the completion handler.
        GenreFetchSource = LastSearchServerEnum.Shoutcast
        BgwScGenre.RunWorkerAsync(LastSearchServerEnum.Shoutcast)

        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
        DarkMode.ThemeMenuText(MenuStrip1, DarkMode.IsDarkFor(FormTheme))
    End Sub
    Private Sub FrmStationSearch_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Runs the layout once when shown, after the designer sizes are final.
        FrmStationSearch_Resize(Me, e)
    End Sub
    Private Sub FrmStationSearch_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Skips layout when the window is tiny, for example minimized, so the list view is never
        ' given a zero or negative size.
        If ClientSize.Width < 100 OrElse ClientSize.Height < 100 Then Return
        ' The list view sits directly under the search panel and fills the rest of the client area
        ' above the status strip; example: client 800x600, list at x 0 and y 120, status strip 22
        ' high gives a list of 800x458.
        LvStations.Top = Panel1.Top + Panel1.Height
        Dim Width As Integer = ClientSize.Width - LvStations.Location.X
        Dim Height As Integer = ClientSize.Height - LvStations.Location.Y - SsSearch.Height
        If Width < 40 OrElse Height < 40 Then Return
        LvStations.Size = New Size(Width, Height)
    End Sub
    Private Sub FrmStationSearch_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Cancellation is only requested here; the workers check CancellationPending between their
        ' steps.
        If BgwScGenre.IsBusy Then BgwScGenre.CancelAsync()
        If BgwLogos.IsBusy Then BgwLogos.CancelAsync()
    End Sub
    Private Sub FrmStationSearch_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        FrmStations.SearchShowed = False
        ' Disposes the shown logo so its image resources are released with the form.
        If Not PbLogo.Image Is Nothing Then
            PbLogo.Image.Dispose()
            PbLogo.Image = Nothing
        End If
    End Sub
    Private Sub MnuStationExit_Click(sender As Object, e As EventArgs) Handles MnuStationExit.Click
        Close()
    End Sub
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        ' The same four-letter minimum as EnableSearch, counted after trimming, so "  ab " counts
        ' as two letters.
        Dim StationName As String = txtFind.Text.Trim()
        If StationName.Length < 4 Then
            LangBox.Show("Station to find has not enough letters please add more", "Find station online error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return
        End If

        ' Button and cursor are restored in Finally even when a search throws.
        BtnSearch.Enabled = False
        Cursor = Cursors.WaitCursor
        Try
            If RbSearchZendedor.Checked Then
                FindStationOnZENDEDOR(StationName)
            ElseIf RbSearchShoutCast.Checked Then
                FindOnDirectory(ShoutcastDir, LastSearchServerEnum.Shoutcast, StationName)
            ElseIf RbSearchTuneIn.Checked Then
                FindOnDirectory(TuneInDir, LastSearchServerEnum.TuneIn, StationName)
            ElseIf RbSearchRadioBrowser.Checked Then
                FindOnDirectory(RbDir, LastSearchServerEnum.RadioBrowser, StationName)
            End If
        Finally
            Cursor = Cursors.Default
            BtnSearch.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs one directory search synchronously on the UI thread: clears the previous results, reads
    ''' the bitrate, media type and genre options from the form, queries the directory, then starts
    ''' logo downloads and rebuilds the list view.
    ''' </summary>
    Private Sub FindOnDirectory(ByVal Directory As IRadioDirectory, ByVal Source As LastSearchServerEnum, StationName As String)
        Text = ModLanguage.T("Find station: ") + StationName
        LvStations.Items.Clear()
        DirStations.Clear()
        TsLblStations.Text = ModLanguage.T("Stations: ") & "0"
        TsLblListeners.Text = ModLanguage.T("Listeners: ") & "0"

        ' On an unavailable directory the list stays cleared and LastSearchServer keeps its old
        ' value.
        If Not Directory.IsAvailable Then
            LangBox.Show(ModLanguage.TF("{0} is not available right now.", Directory.DisplayName) & Environment.NewLine + Directory.GetLastResponse.StatusText, "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return
        End If

        ' Zero means no bitrate limit; it stays zero when the box is unchecked and also when the
        ' text is not a whole number, because TryParse writes zero on failure.
        Dim Bitrate As Integer = 0
        If CbUseBitrate.Checked Then Integer.TryParse(TbBitrate.Text.Trim(), Bitrate)

        Dim MediaType As RadioMediaType = RadioMediaType.Unknown
        ' Index zero of the media type combo leaves Unknown, meaning no type limit; a name missing
        ' from the Select also leaves Unknown.
        If CbMediaType.SelectedIndex > 0 Then
            Select Case CbMediaType.SelectedItem.ToString().ToUpperInvariant()
                Case "MP3" : MediaType = RadioMediaType.MP3
                Case "AAC" : MediaType = RadioMediaType.AAC
                Case "OGG" : MediaType = RadioMediaType.OGG
                Case "FLAC" : MediaType = RadioMediaType.FLAC
                Case "OPUS" : MediaType = RadioMediaType.OPUS
            End Select
        End If
        ' RadioBrowser is the only directory that receives the chosen genres as search tags; the
        ' others are searched by keyword alone and their genres are applied afterwards by
        ' PassesFilter in UpdateView.
        Dim TagList As List(Of String) = SelectedGenres()
        If Source = LastSearchServerEnum.RadioBrowser AndAlso TagList.Count > 0 Then
            DirStations.AddRange(RbDir.Search(New RadioBrowserDirectory.SearchFilter With {.Name = StationName, .TagList = TagList, .BitrateMin = Bitrate, .MediaType = MediaType}, True))
        Else
            DirStations.AddRange(Directory.GetStationsByKeyword(StationName, Bitrate, MediaType))
        End If

        ' Shows when the directory's own result cache expires.
        TsLblCaching.Text = ModLanguage.T("Cache expire date: ") & Directory.LastCacheExpire.ToString()

        ' Populate the genre dropdown from the received TuneIn stations
        If Source = LastSearchServerEnum.TuneIn Then FillGenresFromResults()

        ' An empty result with an OK response is not reported; the list simply shows zero
        ' stations.
        If DirStations.Count = 0 AndAlso Not Directory.GetLastResponse.IsOk Then
            LangBox.Show(Directory.GetLastResponse.StatusText, "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If
        ' Set before UpdateView so it reads DirStations and applies the directory filters.
        LastSearchServer = Source
        StartBgwLogos()
        UpdateView()
    End Sub
    ''' <summary>
    ''' Public, so a search can also be started from outside the form; it repeats the length check
    ''' because such callers do not pass through BtnSearch_Click.
    ''' </summary>
    Public Sub FindStationOnZENDEDOR(StationName As String)
        If StationName.Length < 4 Then
            LangBox.Show("Station to find has not enough letters please add more", "Find station online error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return
        End If

        ' Copies the name into the search box only when an outside caller supplied it and the box
        ' is empty.
        If txtFind.TextLength = 0 Then txtFind.Text = StationName
        Text = ModLanguage.T("Find station: ") + StationName
        LvStations.Items.Clear()
        ZendedorStations.Clear()
        Dim ResultJson As String = ""
        Dim LoopJson As String = ""
        Try
            ' Keeps only ASCII letters, digits, hyphen, space and slash; example: "Radio 1 (NL)!"
            ' becomes "Radio 1 NL" before it is escaped into the post data.
            Dim CleanName As String = Regex.Replace(StationName, "[^A-Za-z0-9\-\ /]", "")
            Dim Postdata As String = "p=" & modUpdate.Program_id & "&ty=find&v=" & VersionX(True) & "&v2=v2" + "&FindStation=" & Uri.EscapeDataString(CleanName)

            ResultJson = modUpdate.Http_Request("https://www.stationfinder.example/ts.php", Postdata, False, "")

            If String.IsNullOrWhiteSpace(ResultJson) Then
                LangBox.Show("There has been no answer, please try again later", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return
            End If
            ' A reply that does not start with an object brace is treated as a server or network
            ' message rather than JSON, and a timeout is told apart by its text.
            Dim TrimmedJson As String = ResultJson.TrimStart()
            If Not TrimmedJson.StartsWith("{") Then
                If TrimmedJson.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) > -1 Then
                    Logging.WriteLine("Time out: " + ResultJson)
                    LangBox.Show("There has been an timeout, please try again later", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Else
                    Logging.WriteLine("Find station non JSON answer: " + ResultJson)
                    LangBox.Show("There has been an error, please try again later", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End If
                Return
            End If
            Dim StationJson = JsonConvert.DeserializeObject(Of JObject)(ResultJson)
            ' The server reports failure through a "response" of "error" together with "title" and
            ' "message"; TokenString turns missing fields into empty text, so the comparison never
            ' meets null.
            If TokenString(StationJson("response")).ToLowerInvariant() = "error" Then
                LangBox.Show(TokenString(StationJson("message")), ModLanguage.T("Find Station: ") & TokenString(StationJson("title")), MessageBoxButtons.OK, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                Logging.WriteLine("Error when searching for station " & TokenString(StationJson("title")) + Environment.NewLine + "Site Error: " + TokenString(StationJson("message")))
                Return
            End If
            Dim Stations As JToken = StationJson("stations")
            ' A missing "stations" field is handled the same as an empty array.
            If Stations Is Nothing OrElse Stations.Count = 0 Then
                LangBox.Show("No stations found", "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return
            End If
            For i = 0 To Stations.Count - 1
                ' Keeps the text of the record being parsed so a failure dump shows the record
                ' that broke.
                LoopJson = Stations(i).ToString()
                ' Fields that are missing, null or not whole numbers become 0 through TokenInt, so
                ' a record without "id" gets Id 0 and PlayZendedorStation later refuses it.
                ZendedorStations.Add(New StationData With {.Id = TokenInt(Stations(i)("id")),
                                                  .Name = TokenString(Stations(i)("name")),
                                                  .Location = TokenString(Stations(i)("location")),
                                                  .Www = TokenString(Stations(i)("www")),
                                                  .Stream = TokenString(Stations(i)("stream")),
                                                  .Type = CType(TokenInt(Stations(i)("type")), StationStreamType),
                                                  .Description = TokenString(Stations(i)("description")),
                                                  .State = TokenInt(Stations(i)("state")),
                                                  .Lastupdate = TokenInt(Stations(i)("lastupdate"))})
            Next i
            ' Set only after a successful parse; the earlier returns leave the previous source in
            ' place.
            LastSearchServer = LastSearchServerEnum.ZENDEDOR
            UpdateView()
        Catch ex As JsonReaderException
            Logging.DumpStringTofile(ex, ResultJson, "")
            LangBox.Show("JSON data isn't JSON data: " + ResultJson, "StationSearch::FindStation Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, ResultJson, LoopJson)
            LangBox.Show("Something is fishy with the returned data: " + Environment.NewLine + ex.Message, "Find Station", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the list view from the result list named by LastSearchServer, applies the genre and
    ''' listener filters to directory results, updates the counts, then sorts through the shared
    ''' sorter.
    ''' </summary>
    Private Sub UpdateView()
        LvStations.BeginUpdate()
        Try

            LvStations.Items.Clear()
            Dim TotalListeners As Integer = 0

            ' ZENDEDOR rows leave the genre, listener and bitrate columns empty, so they have the
            ' same column count as directory rows.
            If LastSearchServer = LastSearchServerEnum.ZENDEDOR Then
                For i = 0 To ZendedorStations.Count - 1
                    Dim Item As ListViewItem
                    Item = LvStations.Items.Add(ZendedorStations(i).Name)
                    ' Tag holds the index into ZendedorStations, not the row position, because
                    ' sorting reorders the rows. The Play methods read the station back through
                    ' this index, so the index stays valid only until ZendedorStations is
                    ' refilled.
                    Item.Tag = i
                    Item.SubItems.Add("")
                    Item.SubItems.Add("")
                    Item.SubItems.Add("")
                    Item.SubItems.Add(ZendedorStations(i).Type.ToString())
                    Item.SubItems.Add(ZendedorStations(i).Location)
                Next i
            Else
                For i = 0 To DirStations.Count - 1
                    ' Filtered-out stations keep their place in DirStations and only their rows
                    ' are skipped, so Tag i still names the right station.
                    If Not PassesFilter(DirStations(i)) Then Continue For
                    ' A negative listener count shows as an empty cell and is left out of the
                    ' total; zero shows as "0".
                    If DirStations(i).Listeners > 0 Then TotalListeners += DirStations(i).Listeners
                    Dim Item = LvStations.Items.Add(DirStations(i).Name)
                    ' Same index-into-list rule as the ZENDEDOR rows.
                    Item.Tag = i
                    Item.SubItems.Add(String.Join(", ", DirStations(i).Genres))
                    Item.SubItems.Add(If(DirStations(i).Listeners >= 0, DirStations(i).Listeners.ToString(), ""))
                    Item.SubItems.Add(If(DirStations(i).Bitrate > 0, DirStations(i).Bitrate.ToString(), ""))
                    Item.SubItems.Add(DirStations(i).MediaType.ToString())
                    Item.SubItems.Add(DirStations(i).Location)
                Next i
            End If

            ' Counts the rows left after filtering, not the size of DirStations.
            TsLblStations.Text = ModLanguage.T("Stations: ") & LvStations.Items.Count
            TsLblListeners.Text = ModLanguage.T("Listeners: ") & TotalListeners
        Finally
            LvStations.EndUpdate()
        End Try
        ' Only the first view picks the name column; later ones keep the order that is set.
        If lvwColumnSorter.Order = SortOrder.None Then ColumnSort(0) Else LvStations.Sort()
        ' Turns the list back on after the double-click handler or a source switch.
        LvStations.Enabled = True
    End Sub

    ''' <summary>
    ''' For ShoutCast a station passes on the genre or the sub genre, for other sources it needs
    ''' both; example with genre "Rock" and sub genre "Punk": a station tagged only "Punk" passes on
    ''' ShoutCast but is dropped on TuneIn or RadioBrowser.
    ''' </summary>
    Private Function PassesFilter(ByVal Station As RadioStation) As Boolean
        ' Drops only stations reporting exactly zero listeners; negative counts pass.
        If CbListeners.Checked AndAlso Station.Listeners = 0 Then Return False
        ' With genre filtering off or nothing chosen in the genre combo, every station passes this
        ' part.
        If CbUseGenre.Checked AndAlso Not CbGenrePrim.SelectedItem Is Nothing Then
            Dim GenrePrim As String = CbGenrePrim.SelectedItem.ToString()
            Dim GenreSec As String = If(CbGenreSec.SelectedItem Is Nothing, "", CbGenreSec.SelectedItem.ToString())
            ' The "(any)" entry means no sub genre.
            If GenreSec = NoSecondGenre Then GenreSec = ""
            ' ShoutCast stations pass on either the genre or the sub genre
            If LastSearchServer = LastSearchServerEnum.Shoutcast Then
                If Not HasGenre(Station, GenrePrim) AndAlso (GenreSec.Length = 0 OrElse Not HasGenre(Station, GenreSec)) Then Return False
            Else
                If Not HasGenre(Station, GenrePrim) Then Return False
                If GenreSec.Length > 0 AndAlso Not HasGenre(Station, GenreSec) Then Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Case-insensitive ordinal match of one wanted genre against the station's genres; station
    ''' entries are trimmed, the wanted name is not, and an empty name or a missing list matches
    ''' nothing.
    ''' </summary>
    Private Shared Function HasGenre(ByVal Station As RadioStation, ByVal Genre As String) As Boolean
        If String.IsNullOrEmpty(Genre) OrElse Station.Genres Is Nothing Then Return False
        For Each G As String In Station.Genres
            If String.IsNullOrEmpty(G) Then Continue For
            If String.Equals(G.Trim(), Genre, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds the tag list for the RadioBrowser search: empty when genre filtering is off or no
    ''' genre is chosen, otherwise the genre plus, when it is a real and different choice, the sub
    ''' genre.
    ''' </summary>
    Private Function SelectedGenres() As List(Of String)
        Dim Result As New List(Of String)
        If Not CbUseGenre.Checked OrElse CbGenrePrim.SelectedItem Is Nothing Then Return Result
        Result.Add(CbGenrePrim.SelectedItem.ToString())
        If Not CbGenreSec.SelectedItem Is Nothing Then
            Dim SecGenre As String = CbGenreSec.SelectedItem.ToString()
            ' Leaves out an empty entry, the "(any)" placeholder and a sub genre equal to the
            ' genre ignoring case, so "rock" under "Rock" gives one tag, not two.
            If SecGenre.Length > 0 AndAlso SecGenre <> NoSecondGenre AndAlso Not String.Equals(SecGenre, Result(0), StringComparison.OrdinalIgnoreCase) Then
                Result.Add(SecGenre)
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Handles the filter checkboxes and the sub genre combo; the genre combo reaches here through
    ''' CbGenrePrim_SelectedIndexChanged.
    ''' </summary>
    Private Sub Filter_Changed(sender As Object, e As EventArgs) Handles CbUseGenre.CheckedChanged, CbGenreSec.SelectedIndexChanged, CbListeners.CheckedChanged
        ' Refreshing is suppressed while the combos are being refilled. ZENDEDOR results are never
        ' filtered.
        If FillingGenres OrElse LastSearchServer = LastSearchServerEnum.ZENDEDOR OrElse DirStations.Count = 0 Then Return
        UpdateView()
    End Sub

    Private Sub LvStations_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LvStations.ColumnClick
        ColumnSort(e.Column)
    End Sub
    ''' <summary>
    ''' Clicking the current sort column flips its direction, clicking another column sorts it
    ''' ascending; rows are recoloured afterwards because their positions changed.
    ''' </summary>
    Private Sub ColumnSort(ByVal Column As Integer)
        If (Column = lvwColumnSorter.SortColumn) Then
            ' Reverse the current sort direction for this column.
            If (lvwColumnSorter.Order = SortOrder.Ascending) Then
                lvwColumnSorter.Order = SortOrder.Descending
            Else
                lvwColumnSorter.Order = SortOrder.Ascending
            End If
        Else
            ' Set the column number that is to be sorted; default to ascending.
            lvwColumnSorter.SortColumn = Column
            lvwColumnSorter.Order = SortOrder.Ascending
        End If

        ' Perform the sort with these new sort options.
        LvStations.Sort()

        ' Striping follows display order: rows 0, 2 and 4 get the alternate colour while rows 1, 3
        ' and 5 keep the list's own background.
        Dim AltColor As Color = If(DarkMode.IsDarkFor(FormTheme), DarkMode.COL_DARK_BG, Color.LightGray)
        For i = 0 To LvStations.Items.Count - 1
            LvStations.Items(i).BackColor = If(i Mod 2 = 0, AltColor, LvStations.BackColor)
        Next i
    End Sub

    ''' <summary>
    ''' Shows the cached logo of the selected directory station, or clears the picture when the row
    ''' does not map to a station.
    ''' </summary>
    Private Sub LvStations_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LvStations.SelectedIndexChanged
        ' ZENDEDOR results carry no logos.
        If LvStations.SelectedItems.Count = 0 OrElse LastSearchServer = LastSearchServerEnum.ZENDEDOR Then Return
        Dim Station As RadioStation = SelectedDirStation()
        ShowLogo(If(Station Is Nothing, "", Station.Logo_Filename))
    End Sub

    ''' <summary>
    ''' Loads a logo from the cache folder into the picture box. An empty or short name only clears
    ''' the picture, and a file that cannot be decoded is deleted so DownloadOneLogo, which
    ''' downloads only missing files, fetches it again on the next search.
    ''' </summary>
    Private Sub ShowLogo(ByVal FileName As String)
        Dim FullPath As String = ""
        Try
            Dim OldImage As Image = PbLogo.Image
            PbLogo.Image = Nothing ' Release the loaded image, deleting the file below gives a "process cannot access file because it is being used" error
            If Not OldImage Is Nothing Then OldImage.Dispose()

            ' Names shorter than four characters count as no logo; ShowLogo("") relies on this to
            ' clear the picture.
            If FileName.Length < 4 Then Return

            FullPath = Path.Combine(LogoCachePath, FileName)
            If Not IO.File.Exists(FullPath) Then Return

            ' Decode the logo without holding the file locked while the picture box stays visible
            Dim Logo As Image = DecodeImageBytes(IO.File.ReadAllBytes(FullPath))
            If Logo Is Nothing Then
                DeleteCorruptLogo(FullPath)
                Return
            End If
            PbLogo.Image = Logo
        Catch ex As Exception
            ' Any read or decode error also removes the cached file; when the failure came before
            ' FullPath was set it is still empty and DeleteCorruptLogo does nothing.
            DeleteCorruptLogo(FullPath)
        End Try
    End Sub

    ''' <summary>
    ''' Best-effort delete; errors such as a file still in use are swallowed so a failed delete is
    ''' not reported.
    ''' </summary>
    Private Sub DeleteCorruptLogo(ByVal FullPath As String)
        Try
            If FullPath.Length > 0 AndAlso IO.File.Exists(FullPath) Then IO.File.Delete(FullPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps the selected row back to its station through the Tag index, returning Nothing for no
    ''' selection, a non-numeric Tag or an index outside DirStations.
    ''' </summary>
    Private Function SelectedDirStation() As RadioStation
        If LvStations.SelectedItems.Count = 0 Then Return Nothing
        Dim TagValue As Object = LvStations.SelectedItems(0).Tag
        If TagValue Is Nothing OrElse Not IsNumeric(TagValue) Then Return Nothing
        Dim Index As Integer = CInt(TagValue)
        If Index < 0 OrElse Index >= DirStations.Count Then Return Nothing
        Return DirStations(Index)
    End Function

    ''' <summary>
    ''' Plays the double-clicked row; here the Tag index is only checked for being non-negative, and
    ''' each Play method checks the upper bound against its own list.
    ''' </summary>
    Private Sub LvStations_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LvStations.MouseDoubleClick
        If LvStations.SelectedItems.Count = 0 Then Return
        Dim TagValue As Object = LvStations.SelectedItems(0).Tag
        If TagValue Is Nothing OrElse Not IsNumeric(TagValue) Then Return
        Dim Index As Integer = CInt(TagValue)
        If Index < 0 Then Return
        ' The list is disabled while the station is stored and started so a second double-click
        ' cannot start it again; Finally turns it back on even after an error.
        LvStations.Enabled = False
        Try
            If LastSearchServer = LastSearchServerEnum.ZENDEDOR Then
                PlayZendedorStation(Index)
            Else
                PlayDirectoryStation(Index)
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "StationSearch::LvStations_MouseDoubleClick", "")
            LangBox.Show("Something went wrong: " + Environment.NewLine + ex.Message, "Station Search", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        Finally
            LvStations.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Copies a ZENDEDOR station into tblStations of dbdata and starts it by its StationId; an
    ''' existing row is overwritten only when the server's Lastupdate is newer than the stored one.
    ''' </summary>
    Private Sub PlayZendedorStation(ByVal Index As Integer)
        If Index >= ZendedorStations.Count Then Return
        Dim Station As StationData = ZendedorStations(Index)
        ' Id 0 comes from a missing or unparsable id in the JSON; such a station is neither stored
        ' nor played.
        If Station.Id <= 0 Then Return

        Dim ExistingId As Integer = 0
        Try
            ' A missing row or any query error yields 0, so the station is then inserted as new.
            ExistingId = CInt(dbdata.GetValue("SELECT StationId FROM tblStations WHERE StationId=" & Station.Id & " LIMIT 1", Nothing))
        Catch ex As Exception
            ExistingId = 0
        End Try
        If ExistingId = Station.Id Then
            Dim Lastupdate As Integer = 0
            Try
                Lastupdate = CInt(dbdata.GetValue("SELECT StationLastUpdate FROM tblStations WHERE StationId=" & Station.Id & " LIMIT 1", Nothing))
            Catch ex As Exception
                Lastupdate = 0
            End Try
            ' Example: a stored value of 1700 and a server value of 1800 update the row; an equal
            ' or smaller server value leaves it untouched.
            If Station.Lastupdate > Lastupdate Then
                dbdata.Update("tblStations", New Dictionary(Of String, Object) From {
                                                {"StationName", Station.Name},
                                                {"sUrl", Station.Stream},
                                                {"wUrl", Station.Www},
                                                {"location", Station.Location},
                                                {"StationType", CInt(Station.Type)},
                                                {"StationDes", Station.Description},
                                                {"StationState", Station.State},
                                                {"StationLastUpdate", Station.Lastupdate}},
                                                "StationId=" & Station.Id, Nothing)
            End If
        Else
            ' New rows start with a PlayTime of "0".
            dbdata.Insert("tblStations",
                                "'StationId','StationName','sUrl','wUrl','location','StationType','StationDes','StationState','StationLastUpdate','PlayTime'",
                                New Dictionary(Of Integer, List(Of String)) From {
                                    {0, New List(Of String) From {Station.Id.ToString(), Station.Name, Station.Stream, Station.Www, Station.Location, CInt(Station.Type).ToString(), Station.Description, Station.State.ToString(), Station.Lastupdate.ToString(), "0"}}
                                }, Nothing)
        End If
        FrmMain.Player.Start(Station.Id)
    End Sub

    ''' <summary>
    ''' Stores a directory station in dbuser and starts it through its favourites link: the resolved
    ''' stream URL is looked up in the source's table, a station row and a link are inserted when no
    ''' link is found, and the player gets the negated link Id.
    ''' </summary>
    Private Sub PlayDirectoryStation(ByVal Index As Integer)
        If Index >= DirStations.Count Then Return
        Dim Station As RadioStation = DirStations(Index)
        Dim StreamUrl As String = ResolveStream(Station)
        ' An empty URL means no stream field or a failed playlist fetch that was already reported,
        ' so nothing is stored or played.
        If StreamUrl.Length = 0 Then Return

        ' Determine table info based on source
        Dim TableName As String
        Dim IdColumn As String   ' column in db table that holds the station's Id field
        Dim RefColumn As String  ' column in tblFavoritesLink that holds a ref to the station

        ' RadioBrowser stations get their own table; every other source, TuneIn included, goes
        ' into tblShoutCast with its source number in SourceType.
        Select Case Station.Source
            Case RadioSource.RadioBrowser
                TableName = "tblRadioBrowser"
                IdColumn = "Id"
                RefColumn = "RadiobId"
            Case Else
                TableName = "tblShoutCast"
                IdColumn = "ShoutId"
                RefColumn = "ShoutId"
        End Select

        Dim FavoritesId As Integer = 0
        Try
            ' Check if station already exists in the relevant table
            Dim DbStationId As Integer = 0
            ' Existing stations are matched by their resolved stream URL, not by directory Id.
            Dim ExistingData As Object = dbuser.GetValue(TableName, "sUrl", StreamUrl, IdColumn)
            If ExistingData IsNot Nothing AndAlso IsNumeric(ExistingData) Then
                DbStationId = CInt(ExistingData)
            End If
            If DbStationId > 0 Then
                Dim FavData As Object = dbuser.GetValue("SELECT Id FROM tblFavoritesLink WHERE " & RefColumn & "=" & DbStationId & " LIMIT 1", Nothing)
                If FavData IsNot Nothing AndAlso IsNumeric(FavData) Then
                    FavoritesId = CInt(FavData)
                End If
            End If
            ' The insert path runs whenever no favourites link was found.
            If FavoritesId = 0 Then
                Dim Values As New Dictionary(Of Integer, List(Of String))
                Dim Fields As String = "'InsertTime','sUrl','StationName','StationType','StationDes','Genre','PlayTime','Logo_Base64'"
                ' The logo comes from the cache when a valid cached file exists; otherwise it is
                ' empty here and FetchLogoInBackground may fill it later.
                Dim StationRow As New List(Of String) From {ToUnix(Date.UtcNow).ToString(), StreamUrl, Station.Name, CInt(ConvertMediaTypeToStreamType(Station.MediaType)).ToString(), String.Join(", ", Station.Genres), String.Join(", ", Station.Genres), "0", TryGetCachedLogoBase64(Station)}
                ' RadioBrowser rows keep the directory Id as stationuuid; rows of other sources
                ' also record which source they came from.
                If Station.Source = RadioSource.RadioBrowser Then
                    Fields = Fields + ",'stationuuid'"
                    StationRow.Add(Station.Id)
                Else
                    Fields = Fields + ",'stationuuid','SourceType'"
                    StationRow.Add(Station.Id)
                    StationRow.Add(CInt(Station.Source).ToString())
                End If
                Values.Add(0, StationRow)
                ' Insert returns the new row Id; zero or less stops here with a message and
                ' nothing is played.
                DbStationId = dbuser.Insert(TableName, Fields, Values, Nothing)
                If DbStationId <= 0 Then
                    Logging.WriteLine("StationSearch::insert into " & TableName & Environment.NewLine + "URL=" & StreamUrl)
                    LangBox.Show("Something went wrong when inserting the selected station into the db.", "Insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Return
                End If
                Values.Clear()
                Values.Add(0, New List(Of String) From {DbStationId.ToString(), ToUnix(Date.UtcNow).ToString()})
                ' The link refers to the station row through the source-specific column chosen
                ' above.
                FavoritesId = dbuser.Insert("tblFavoritesLink", "'" & RefColumn & "','InsertTime'", Values, Nothing)
                If FavoritesId <= 0 Then
                    Logging.WriteLine("StationSearch::insert into favorites" + Environment.NewLine + "URL=" & StreamUrl)
                    LangBox.Show("Something went wrong when inserting the selected station into your favorites.", "Insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Return
                End If

                ' Fetch and store the logo asynchronously without delaying playing the station
                ' (index 7 holds the Logo_Base64 value)
                If StationRow(7).Length = 0 AndAlso Station.Logo_Url.Length > 0 Then
                    FetchLogoInBackground(Station, TableName, IdColumn, DbStationId)
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "StationSearch::PlayDirectoryStation", StreamUrl)
            LangBox.Show("Something went wrong when inserting the selected station into the db." + Environment.NewLine + ex.Message, "Insert into DB Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return
        End Try
        If FavoritesId > 0 Then
            ' A favourite is started with its link Id negated, so link 12 becomes -12. ZENDEDOR
            ' stations are started with their positive StationId in PlayZendedorStation.
            FrmMain.Player.Start(FavoritesId * -1)
            FrmStations.RefreshFavorites()
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached logo as Base64 of the file's own bytes, or empty for no name, no file, an
    ''' empty file or any error; the bytes are decoded once only to prove they form an image, and an
    ''' undecodable file is deleted.
    ''' </summary>
    Private Function TryGetCachedLogoBase64(ByVal Station As RadioStation) As String
        Try
            If Station.Logo_Filename.Length = 0 Then Return ""
            Dim LogoPath As String = Path.Combine(Me.LogoCachePath, Station.Logo_Filename)
            If Not IO.File.Exists(LogoPath) Then Return ""
            Dim LogoBytes() As Byte = IO.File.ReadAllBytes(LogoPath)
            If LogoBytes.Length = 0 Then Return ""
            Using Logo As Image = DecodeImageBytes(LogoBytes)
                If Logo Is Nothing Then
                    DeleteCorruptLogo(LogoPath)
                    Return ""
                End If
            End Using
            Return Convert.ToBase64String(LogoBytes)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fire-and-forget: downloads the logo on a pool thread and later writes it into the station's
    ''' row, found by IdColumn and RowId; any failure leaves Logo_Base64 empty.
    ''' </summary>
    Private Sub FetchLogoInBackground(ByVal Station As RadioStation, ByVal Table As String, ByVal IdColumn As String, ByVal RowId As Integer)
        Task.Run(Sub()
                     Try
                         Dim Base64 As String = DownloadLogoAsBase64(Station.Logo_Url)
                         If Base64.Length = 0 Then Return
                         dbuser.Update(Table, New Dictionary(Of String, Object) From {
                                                    {"Logo_Base64", Base64}},
                                                    IdColumn & "=" & RowId, Nothing)
                     Catch ex As Exception
                         ' logo fetch failure is not critical
                     End Try
                 End Sub)
    End Sub


    ''' <summary>
    ''' Resolve a radio's playlist to the actual stream's link
    ''' </summary>
    ''' <returns>Empty string or link to stream</returns>
    Private Function ResolveStream(ByVal Station As RadioStation) As String
        ' No stream field means no URL to play.
        If Station.Stream.Length = 0 Then Return ""

        ' Entries that are not playlists already point at the stream.
        If Not Station.IsPlaylist Then Return Station.Stream

        Try
            ' Fetches the playlist and returns its first entry; an empty reply or a playlist with
            ' no entries falls back to the playlist URL itself, and only an exception returns
            ' empty, which makes the caller stop.
            Dim Result As String = modUpdate.Http_Request(Station.Stream, "", False, "")
            If String.IsNullOrWhiteSpace(Result) Then Return Station.Stream
            Dim Playlistcls = New ClsPlaylist
            If Playlistcls.LoadFromString(Result, "", ClsPlaylist.PlaylistFileType.Text) AndAlso Playlistcls.Count > 0 Then
                Return Playlistcls.Playlist(0).Filepath
            End If
            Return Station.Stream
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "StationSearch::ResolveStream: " + Station.Stream, "")
            LangBox.Show("Error when getting the stream:" + Environment.NewLine + ex.Message, "Stream get Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return ""
        End Try
    End Function


    ' -----------  Genres  -----------

    Private Sub BgwScGenre_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgwScGenre.DoWork
        ' Runs on the worker thread. The argument picks RadioBrowser tags or the ShoutCast key and
        ' genres, and a caught failure is passed back as a string Result.
        If CInt(e.Argument) = LastSearchServerEnum.RadioBrowser Then
            Try
                ScGenrePrim.Clear()
                ' RadioBrowser tags are flat, so the sub genre list stays empty and
                ' CbGenrePrim_SelectedIndexChanged builds sub genres from the other genres
                ' instead.
                ScGenrePrim.AddRange(RbDir.GetGenres(5))
                ScGenreSec.Clear()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "StationSearch::BgwScGenre RadioBrowser", "")
                e.Result = ModLanguage.T("Could not get RadioBrowser tags: ") & ex.Message
            End Try
            Return
        End If
        ' The ShoutCast directory needs a key; it is requested from the program's own server once
        ' and kept on ShoutcastDir, so later fetches skip this request.
        If Not ShoutcastDir.IsDevIdSet Then
            Dim Result As String = ""
            Try
                Dim Postdata As String = "p=" & modUpdate.Program_id & "&ty=shout&v=" & VersionX(True) & "&v2=v2"
                Result = modUpdate.Http_Request("https://www.stationfinder.example/ts.php", Postdata.Replace(" ", "%20"), False, "")
                If Result.TrimStart().StartsWith("{") Then
                    Dim StationJson = JsonConvert.DeserializeObject(Of JObject)(Result)
                    ' Only a JSON object whose "response" reads "succesfull" supplies the key in
                    ' "id"; any other answer leaves the key unset, which the completion handler
                    ' treats as failure.
                    If Not StationJson Is Nothing AndAlso TokenString(StationJson("response")).ToLowerInvariant() = "succesfull" Then
                        ShoutcastDir.SetDevId(TokenString(StationJson("id")))
                    End If
                Else
                    Logging.WriteLine("StationSearch::DevId non JSON answer: " + Result)
                End If
            Catch ex As Exception
                Logging.DumpStringTofile(ex, Result, "")
                e.Result = ModLanguage.T("Could not get the ShoutCast key: ") & ex.Message
                Return
            End Try
        End If
        ' Checked after the possibly slow key request and before the genre requests.
        If BgwScGenre.CancellationPending Then
            e.Cancel = True
            Return
        End If
        If ShoutcastDir.IsDevIdSet Then
            ScGenrePrim.Clear()
            ScGenrePrim.AddRange(ShoutcastDir.GetPrimaryGenres())
            ScGenreSec.Clear()
            ScGenreSec.AddRange(ShoutcastDir.GetSecondaryGenres())
        End If
    End Sub
    Private Sub MnuStationShoutCastEnable_Click(sender As Object, e As EventArgs) Handles MnuStationShoutCastEnable.Click
        ' The same ShoutCast check as at load; its completion sets this item and the ShoutCast choice.
        If BgwScGenre.IsBusy Then Return
        GenreFetchSource = LastSearchServerEnum.Shoutcast
        BgwScGenre.RunWorkerAsync(LastSearchServerEnum.Shoutcast)
    End Sub
    ''' <summary>
    ''' Runs on the UI thread after BgwScGenre. On failure it disables the affected source; on
    ''' success it sorts the genres, fills the combos when the fetched source is the one shown, and
    ''' enables that source's radio button. In both cases a source picked during the fetch then gets
    ''' its own fetch.
    ''' </summary>
    Private Sub BgwScGenre_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgwScGenre.RunWorkerCompleted
        If Not e.Error Is Nothing Then Logging.WriteLine("StationSearch::BgwScGenre: " & e.Error.ToString())
        ' Disable the site's radio button when its genres could not be fetched
        If GenreFetchSource = LastSearchServerEnum.RadioBrowser Then
            If e.Cancelled OrElse Not e.Error Is Nothing Then
                RbSearchRadioBrowser.Enabled = False
                If Not e.Cancelled AndAlso e.Error Is Nothing AndAlso TypeOf e.Result Is String Then TsLblCaching.Text = e.Result.ToString()
                FetchPickedSourceGenres(e)
                Return
            End If
        Else
            ' For ShoutCast a missing key also counts as failure; the menu item is unchecked and
            ' enabled so the user can retry through MnuStationShoutCastEnable_Click.
            If e.Cancelled OrElse Not e.Error Is Nothing OrElse Not ShoutcastDir.IsDevIdSet Then
                MnuStationShoutCastEnable.Checked = False
                MnuStationShoutCastEnable.Enabled = True
                RbSearchShoutCast.Enabled = False
                If Not e.Cancelled AndAlso e.Error Is Nothing AndAlso TypeOf e.Result Is String Then TsLblCaching.Text = e.Result.ToString()
                FetchPickedSourceGenres(e)
                Return
            End If
        End If
        ' With no genres fetched, this handler does not enable the source's radio button.
        If ScGenrePrim.Count > 0 Then
            ' Alphabetical ignoring case, so "jazz" and "Jazz" sort next to each other.
            ScGenrePrim.Sort(Function(GenreA, GenreB) String.Compare(GenreA.Name, GenreB.Name, StringComparison.OrdinalIgnoreCase))
            ScGenreSec.Sort(Function(GenreA, GenreB) String.Compare(GenreA.Name, GenreB.Name, StringComparison.OrdinalIgnoreCase))
            ' TuneIn repopulates genres from its results, and a source picked during this fetch gets its own
            If Not RbSearchTuneIn.Checked AndAlso Not OtherFetchSource().Checked Then FillGenresFromFetched()
            If GenreFetchSource = LastSearchServerEnum.RadioBrowser Then
                RbSearchRadioBrowser.Enabled = True
            Else
                RbSearchShoutCast.Enabled = True
            End If
        End If
        ' Once the ShoutCast key and genres are in, the menu item shows success and is locked.
        If GenreFetchSource = LastSearchServerEnum.Shoutcast Then
            MnuStationShoutCastEnable.Checked = True
            MnuStationShoutCastEnable.Enabled = False
        End If
        EnableSearch()
        FetchPickedSourceGenres(e)
    End Sub
    ''' <summary>
    ''' RbSearch_CheckedChanged skips the fetch while the worker is busy, so a source checked during
    ''' a fetch would otherwise never get its genres; a cancelled fetch, as on closing, does not
    ''' start another.
    ''' </summary>
    Private Sub FetchPickedSourceGenres(e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' A source picked while the other source's genres were fetched gets its own fetch now.
        If Not e.Cancelled AndAlso OtherFetchSource().Checked Then RbSearch_CheckedChanged(OtherFetchSource(), e)
    End Sub
    ''' <summary>
    ''' For a RadioBrowser fetch this returns the ShoutCast button, for any other fetch the
    ''' RadioBrowser button.
    ''' </summary>
    Private Function OtherFetchSource() As RadioButton
        ' The source with fetched genres that this fetch is not for.
        Return If(GenreFetchSource = LastSearchServerEnum.RadioBrowser, RbSearchShoutCast, RbSearchRadioBrowser)
    End Function


    ''' <summary>
    ''' Rebuilds the sub genre combo for the chosen genre: ShoutCast children found by ParentId,
    ''' otherwise "(any)" followed by every other genre in the list. The filling flag is saved and
    ''' restored rather than reset to False, so a call made during FillGenresFromFetched or
    ''' FillGenresFromResults leaves their flag set.
    ''' </summary>
    Private Sub CbGenrePrim_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbGenrePrim.SelectedIndexChanged
        Dim WasFilling As Boolean = FillingGenres
        FillingGenres = True
        Try
            CbGenreSec.Enabled = False
            CbGenreSec.Items.Clear()
            ' A Return inside Try still runs Finally but skips the Filter_Changed call at the end,
            ' so with no genre, or a ShoutCast genre without children, the sub genre combo stays
            ' disabled and the view is not refreshed.
            If CbGenrePrim.SelectedItem Is Nothing Then Return
            Dim PrimName As String = CbGenrePrim.SelectedItem.ToString()
            If RbSearchShoutCast.Checked Then
                Dim ScGenre As RadioGenre = ScGenrePrim.Find(Function(x) String.Equals(x.Name, PrimName, StringComparison.OrdinalIgnoreCase))
                If ScGenre Is Nothing OrElse Not ScGenre.HasChildren Then Return
                For i = 0 To ScGenreSec.Count - 1
                    If ScGenreSec(i).ParentId = ScGenre.Id Then CbGenreSec.Items.Add(ScGenreSec(i).Name)
                Next i
            Else
                CbGenreSec.Items.Add(NoSecondGenre)
                For Each Item In CbGenrePrim.Items
                    Dim ItemText As String = Item.ToString()
                    If Not String.Equals(ItemText, PrimName, StringComparison.OrdinalIgnoreCase) Then CbGenreSec.Items.Add(ItemText)
                Next
                ' Selecting "(any)" raises the sub genre event, which does nothing here because
                ' the flag is still set.
                CbGenreSec.SelectedIndex = 0
            End If
            ' Enabled follows CbUseGenre, so the sub genre combo stays off while the group is
            ' disabled for ZENDEDOR.
            If CbGenreSec.Items.Count > 0 Then CbGenreSec.Enabled = CbUseGenre.Enabled
        Finally
            FillingGenres = WasFilling
        End Try
        ' Called after the flag is restored, so a change by the user refreshes the view while a
        ' change made during a refill still returns early.
        Filter_Changed(sender, e)
    End Sub
    ''' <summary>
    ''' Puts the fetched genre names into the genre combo and selects the first, which fills the sub
    ''' genre combo through CbGenrePrim_SelectedIndexChanged without refreshing the view.
    ''' </summary>
    Private Sub FillGenresFromFetched()
        FillingGenres = True
        Try
            CbGenrePrim.Items.Clear()
            CbGenreSec.Items.Clear()
            For i = 0 To ScGenrePrim.Count - 1
                CbGenrePrim.Items.Add(ScGenrePrim(i).Name)
            Next i
            If CbGenrePrim.Items.Count > 0 Then CbGenrePrim.SelectedIndex = 0
        Finally
            FillingGenres = False
        End Try
    End Sub
    ''' <summary>
    ''' Fills the genre combos from the tags of the current TuneIn results, sorted and without
    ''' case-insensitive duplicates, keeping the previous choice when it is still present; example:
    ''' tags "Rock", "rock " and "Jazz" give "Jazz" and "Rock".
    ''' </summary>
    Private Sub FillGenresFromResults()
        Dim LastName As String = If(CbGenrePrim.SelectedItem Is Nothing, "", CbGenrePrim.SelectedItem.ToString())
        Dim Tags As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each S As RadioStation In DirStations
            If S.Genres Is Nothing Then Continue For
            For Each G As String In S.Genres
                If Not String.IsNullOrWhiteSpace(G) Then Tags.Add(G.Trim())
            Next
        Next
        FillingGenres = True
        Try
            CbGenrePrim.Items.Clear()
            CbGenreSec.Items.Clear()
            For Each T As String In Tags
                CbGenrePrim.Items.Add(T)
            Next
            If CbGenrePrim.Items.Count > 0 Then
                Dim Index As Integer = If(LastName.Length > 0, CbGenrePrim.FindStringExact(LastName), -1)
                ' FindStringExact returns -1 for a missing name, and Math.Max turns that into the
                ' first entry.
                CbGenrePrim.SelectedIndex = Math.Max(0, Index)
            End If
        Finally
            FillingGenres = False
        End Try
    End Sub

    ' -----------  Logos  -----------

    Private Sub StartBgwLogos()
        ' Logo downloads run only when the menu option is checked.
        If Not MnuStationDownloadLogos.Checked Then Return
        If BgwLogos.IsBusy Then
            BgwLogos.CancelAsync()
        Else
            TsPbDownloadLogos.Value = 0
            TsPbDownloadLogos.Visible = True
            ' The worker gets a copy of DirStations, so a later search clearing the list does not
            ' change what it iterates.
            BgwLogos.RunWorkerAsync(New List(Of RadioStation)(DirStations))
        End If
    End Sub
    ''' <summary>
    ''' Downloads the missing logos of the given stations with at most eight downloads at once,
    ''' reports progress after each station and waits until all have ended.
    ''' </summary>
    Private Sub BgwLogos_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BgwLogos.DoWork
        Dim Stations As List(Of RadioStation) = TryCast(e.Argument, List(Of RadioStation))
        If Stations Is Nothing OrElse Stations.Count = 0 Then Return
        Dim Done As Integer = 0 ' Interlocked counter
        Dim Gate As New SemaphoreSlim(8) ' throttle to max n concurrent downloads
        Try
            Dim Tasks As New List(Of Task)
            For Each S As RadioStation In Stations
                ' After a cancel request no more stations are queued; tasks already queued skip
                ' their download but still count toward progress.
                If BgwLogos.CancellationPending Then Exit For
                Dim CurrentStation As RadioStation = S
                Tasks.Add(Task.Run(Async Function()
                                       Await Gate.WaitAsync()
                                       Try
                                           If Not BgwLogos.CancellationPending Then DownloadOneLogo(CurrentStation)
                                       Catch ex As Exception
                                           Logging.WriteLine("StationSearch::logo: " & ex.Message)
                                       Finally
                                           Gate.Release()
                                           Dim Completed As Integer = Threading.Interlocked.Increment(Done)
                                           ' VB's / divides in floating point, so with three
                                           ' stations 1 done gives 33 and 2 done gives 67 after
                                           ' CInt rounds.
                                           BgwLogos.ReportProgress(CInt((Completed / Stations.Count) * 100))
                                       End Try
                                   End Function))
            Next
            ' Blocks the worker thread until every task has ended, so the semaphore is not
            ' disposed while a task could still release it; each task catches its own errors.
            Task.WaitAll(Tasks.ToArray())
        Finally
            Gate.Dispose()
        End Try
        If BgwLogos.CancellationPending Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Skips stations with a logo name under five characters or no logo URL, and reuses any file
    ''' already in the cache.
    ''' </summary>
    Private Sub DownloadOneLogo(ByVal Station As RadioStation)
        Dim LogoName As String = Station.Logo_Filename
        If LogoName.Length < 5 OrElse Station.Logo_Url.Length = 0 Then Return
        Dim LogoPath As String = Path.Combine(LogoCachePath, LogoName)
        If Not IO.File.Exists(LogoPath) Then DownloadFile(Station.Logo_Url, LogoPath)
    End Sub

    Private Sub BgwLogos_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles BgwLogos.ProgressChanged
        Try
            ' Clamps the value to the bar's range before assigning it.
            Dim NewValue = Math.Max(TsPbDownloadLogos.Minimum, Math.Min(TsPbDownloadLogos.Maximum, e.ProgressPercentage))
            TsPbDownloadLogos.Value = NewValue
        Catch ex As Exception
            Logging.WriteLine(ex.Message)
        End Try
    End Sub
    Private Sub BgwLogos_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles BgwLogos.RunWorkerCompleted
        ' The bar is hidden whether the run finished, failed or was cancelled.
        TsPbDownloadLogos.Visible = False
        If Not e.Error Is Nothing Then Logging.WriteLine("StationSearch::BgwLogos: " & e.Error.ToString())
    End Sub

    ''' <summary>
    ''' Streams a file to disk with a ten-second timeout on the request and on opening the response
    ''' body; on failure it tries to delete what was written and rethrows, so a partial file is not
    ''' kept as a cached logo.
    ''' </summary>
    Private Sub DownloadFile(ByVal FileUrl As String, ByVal TargetPath As String)
        If String.IsNullOrEmpty(FileUrl) OrElse String.IsNullOrEmpty(TargetPath) Then Return
        Dim TargetDir As String = Path.GetDirectoryName(TargetPath)
        ' Creates the target folder in case it is missing.
        If TargetDir.Length > 0 AndAlso Not Directory.Exists(TargetDir) Then Directory.CreateDirectory(TargetDir)
        Try
            Using Timeout As New System.Threading.CancellationTokenSource(TimeSpan.FromSeconds(10))
                Using Response As Net.Http.HttpResponseMessage = modUpdate.GeneralClient.Send(New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, FileUrl), Net.Http.HttpCompletionOption.ResponseHeadersRead, Timeout.Token)
                    Response.EnsureSuccessStatusCode()
                    Using ContentStream As IO.Stream = Response.Content.ReadAsStream(Timeout.Token)
                        ' FileMode.Create overwrites an existing file of the same name.
                        Using TargetStream As New IO.FileStream(TargetPath, FileMode.Create, FileAccess.Write)
                            ContentStream.CopyTo(TargetStream)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Try
                If IO.File.Exists(TargetPath) Then IO.File.Delete(TargetPath)
            Catch
            End Try
            Throw
        End Try
    End Sub


    ' -----------  Text  -----------

    Private Sub TxtFind_KeyUp(sender As Object, e As KeyEventArgs) Handles txtFind.KeyUp
        ' Re-evaluates the button on each key release, then lets Enter or Execute start the search
        ' only when the button is enabled.
        EnableSearch()
        If Not BtnSearch.Enabled Then Return
        If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Execute Then BtnSearch_Click(Me, e)
    End Sub
    Private Sub EnableSearch()
        ' Same trimmed four-letter minimum as BtnSearch_Click.
        BtnSearch.Enabled = (RbSearchZendedor.Checked OrElse RbSearchShoutCast.Checked OrElse RbSearchTuneIn.Checked OrElse RbSearchRadioBrowser.Checked) AndAlso txtFind.Text.Trim().Length >= 4
    End Sub


    ' -----------  Radio buttons  -----------

    Private Sub RbSearch_CheckedChanged(sender As Object, e As EventArgs) Handles RbSearchZendedor.CheckedChanged, RbSearchTuneIn.CheckedChanged, RbSearchShoutCast.CheckedChanged, RbSearchRadioBrowser.CheckedChanged
        ' Runs for the unchecked and the checked button of each change, and only the checked one
        ' goes on. It sets which options apply, starts a genre fetch for ShoutCast or RadioBrowser
        ' when their genres are not loaded, refills the combos for a loaded source or for TuneIn,
        ' and clears results belonging to another source.
        Dim Checked As RadioButton = TryCast(sender, RadioButton)
        If Checked Is Nothing OrElse Not Checked.Checked Then Return
        ' ZENDEDOR has no genre, bitrate or type options, so the whole group is disabled for it.
        Dim GenreOptionEnabled As Boolean = Not Object.ReferenceEquals(Checked, RbSearchZendedor)
        SetGenreOptionsEnabled(GenreOptionEnabled)
        ' Must follow SetGenreOptionsEnabled, which also sets this checkbox; the listener filter
        ' applies to ShoutCast only.
        CbListeners.Enabled = Object.ReferenceEquals(Checked, RbSearchShoutCast)
        Dim Source As LastSearchServerEnum = LastSearchServerEnum.ZENDEDOR
        If Object.ReferenceEquals(Checked, RbSearchShoutCast) Then Source = LastSearchServerEnum.Shoutcast
        If Object.ReferenceEquals(Checked, RbSearchTuneIn) Then Source = LastSearchServerEnum.TuneIn
        If Object.ReferenceEquals(Checked, RbSearchRadioBrowser) Then Source = LastSearchServerEnum.RadioBrowser
        ' A fetch starts only when the loaded genres belong to another source and the worker is
        ' idle; a busy worker leaves it to FetchPickedSourceGenres.
        If (Source = LastSearchServerEnum.Shoutcast OrElse Source = LastSearchServerEnum.RadioBrowser) AndAlso GenreFetchSource <> Source AndAlso Not BgwScGenre.IsBusy Then
            GenreFetchSource = Source
            BgwScGenre.RunWorkerAsync(Source)
        Else
            ' This source's genres are already loaded, so the combos are refilled from them
            ' without a new request.
            If (Source = LastSearchServerEnum.Shoutcast OrElse Source = LastSearchServerEnum.RadioBrowser) AndAlso GenreFetchSource = Source AndAlso Not BgwScGenre.IsBusy Then FillGenresFromFetched()
            If Source = LastSearchServerEnum.TuneIn Then
                ' TuneIn has no fetched genre list; its combos are emptied and refilled from the
                ' previous TuneIn results, if any.
                FillingGenres = True
                CbGenrePrim.Items.Clear()
                CbGenreSec.Items.Clear()
                FillingGenres = False
                If LastSearchServer = LastSearchServerEnum.TuneIn AndAlso DirStations.Count > 0 Then FillGenresFromResults()
            End If
        End If
        ' Results from another source are dropped so row Tags cannot index into the wrong list;
        ' ZendedorStations is left as it is and is rebuilt by the next ZENDEDOR search.
        If LastSearchServer <> Source Then
            LvStations.Items.Clear()
            DirStations.Clear()
            ShowLogo("")
        End If
        LvStations.Enabled = True
        EnableSearch()
    End Sub
    ''' <summary>
    ''' Enables or disables every control inside the genre group box, nested ones included.
    ''' </summary>
    Private Sub SetGenreOptionsEnabled(ByVal Enabled As Boolean)
        SetControlsEnabledRecursive(GbShoutCast, Enabled)
    End Sub
    Private Sub SetControlsEnabledRecursive(ByVal parent As Control, ByVal Enabled As Boolean)
        For Each C As Control In parent.Controls
            C.Enabled = Enabled
            If C.HasChildren Then SetControlsEnabledRecursive(C, Enabled)
        Next
    End Sub


    ' -----------  Token strings/ints  -----------

    Private Shared Function TokenString(ByVal Token As Newtonsoft.Json.Linq.JToken) As String
        ' Returns the token's text, or empty for a missing or JSON null token.
        If Token Is Nothing OrElse Token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return ""
        Return Token.ToString()
    End Function
    Private Shared Function TokenInt(ByVal Token As Newtonsoft.Json.Linq.JToken) As Integer
        ' Missing, null or not a whole number gives 0; example: " 42 " gives 42 and "12.5" gives
        ' 0.
        If Token Is Nothing OrElse Token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return 0
        Dim Value As Integer
        If Integer.TryParse(Token.ToString().Trim(), Value) Then Return Value
        Return 0
    End Function

End Class
