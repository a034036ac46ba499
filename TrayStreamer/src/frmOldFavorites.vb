''' <summary>
''' Imports stations from a favourites.xml file beside the executable into the favorites tables and
''' reports each one in lbReport. LoadOldFavorites runs when the form is first shown and again from
''' btnReCheck. It reads each stream element and looks its stream URL up in tblStations, then in
''' tblFavorites or tblFavoritesStations, inserting rows that are missing. Each stream adds one list
''' line that later steps extend with its result. When every stream counts as found or inserted, the
''' user may send the old file to the recycle bin.
''' </summary>
Public Class frmOldFavorites
    Private bLoaded As Boolean = False
    Private Sub FrmOldFavorites_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The recheck button starts hidden, and LoadOldFavorites only toggles its Enabled state.
        btnReCheck.Visible = False
        lbReport.Location = New Drawing.Point(0, 0)
        lbReport.Size = New Drawing.Size(Me.ClientSize.Width, Me.ClientSize.Height)
    End Sub
    Private Sub LoadOldFavorites()
        ' The button stays disabled while the import runs and is enabled again on every exit,
        ' including when the file is missing or an error is caught.
        btnReCheck.Enabled = False
        Dim sFavFile As String = IO.Path.Combine(Application.StartupPath, "favourites.xml")
        ' iParsed counts streams found or inserted, and iXMLCount counts all stream elements, and
        ' their equality decides the delete prompt, so a file with no stream elements leaves both
        ' at 0 and still reaches the prompt.
        Dim iParsed As Integer = 0
        Dim iXMLCount As Integer = 0
        Dim foundstation As Object = Nothing
        ' A missing file leaves the list untouched and only re-enables the button.
        If IO.File.Exists(sFavFile) Then
            lbReport.Items.Clear()
            ' Parse & insert.
            Try
                Using reader As New Xml.XmlTextReader(sFavFile)
                    Dim bWriting As Boolean = False

                    Do While reader.Read()
                        ' Nodes are ignored until the first one named root, and from then on
                        ' bWriting stays True for every node up to the end of the file.
                        If Not bWriting Then
                            If reader.Name = "root" Then
                                bWriting = True
                            Else
                                bWriting = False
                            End If
                        Else
                            ' Read the element.
                            If reader.Name = "stream" Then
                                ' Check if the station is already in the database.
                                lbReport.Items.Add(reader.Item("name"))
                                iXMLCount += 1
                                ' A missing stream_url attribute reads as Nothing, which VB treats
                                ' as equal to an empty string, so it also lands in the No stream
                                ' url branch.
                                If reader.Item("stream_url") <> "" Then
                                    Try
                                        ' Check if station is in db.
                                        foundstation = dbdata.GetValue("SELECT StationId FROM tblStations WHERE sUrl='" & reader.Item("stream_url").Replace("'", "''") & "'", Nothing)
                                        ' A positive StationId means the URL belongs to a known
                                        ' station, and the favorite is then linked by StationId in
                                        ' tblFavoritesLink.
                                        If foundstation > 0 Then
                                            ' Station in the database, check favorites db.
                                            lbReport.Items(lbReport.Items.Count - 1) &= " >> Found as station id#" & foundstation
                                            If dbdata.GetValue("SELECT FavId FROM tblFavorites WHERE StationId=" & foundstation) > 0 Then
                                                ' Station found in favorite database (tblFavorites), link.
                                                lbReport.Items(lbReport.Items.Count - 1) &= " >> Found in your favorites"
                                                iParsed += 1
                                            Else
                                                ' New item in tblFavoritesLink.
                                                Dim iInsert As Integer = dbdata.Insert("tblFavoritesLink", "'StationId','InsertTime'",
                                                                                       New Dictionary(Of Integer, List(Of String)) From {
                                                                                           {0, New List(Of String) From {foundstation, ToUnix(Date.UtcNow)}}
                                                                                       }, Nothing)
                                                ' A non-positive id is shown in the report and the
                                                ' stream is not counted, which blocks the delete
                                                ' prompt.
                                                If iInsert <= 0 Then
                                                    lbReport.Items(lbReport.Items.Count - 1) &= " >> ERROR: Something went wrong when inserting your station into favorites Id#" & iInsert
                                                Else
                                                    ' Insert done.
                                                    lbReport.Items(lbReport.Items.Count - 1) &= " >> inserted in your favorites"
                                                    iParsed += 1
                                                End If
                                            End If
                                        Else
                                            ' Old pre 1.1.1 favorites.
                                            foundstation = dbdata.GetValue("SELECT FavId FROM tblFavoritesStations WHERE sUrl='" & reader.Item("stream_url").Replace("'", "''") & "'", Nothing)
                                            If foundstation > 0 Then
                                                ' Station found in old station.
                                                lbReport.Items(lbReport.Items.Count - 1) &= " >> Found in your favorites"
                                                iParsed += 1
                                            Else
                                                ' StationId 0 marks a station that is not in
                                                ' tblStations. The id returned here becomes FavId in
                                                ' the link row, which is only written when this
                                                ' insert succeeds.
                                                Dim iInsert As Integer = dbdata.Insert("tblFavoritesStations",
                                                                                    "'StationId','StationName','wurl','surl','location','StationType','StationDes','PlayTime'",
                                                                                    New Dictionary(Of Integer, List(Of String)) From {
                                                                                        {0, New List(Of String) From {0, reader.Item("name"), reader.Item("website_url"), reader.Item("stream_url"),
                                                                                             reader.Item("location"), CInt(ConvertStreamType(reader.Item("type"))), reader.Item("description"), 0}}
                                                                                    }, Nothing)
                                                If iInsert > 0 Then
                                                    ' The id from tblFavoritesStations becomes FavId in
                                                    ' the link row, and iInsert is overwritten so the
                                                    ' check below covers whichever insert ran last.
                                                    iInsert = dbdata.Insert("tblFavoritesLink", "'FavId','InsertTime'",
                                                                           New Dictionary(Of Integer, List(Of String)) From {
                                                                               {0, New List(Of String) From {iInsert, ToUnix(Date.UtcNow)}}
                                                                           }, Nothing)
                                                End If
                                                If iInsert <= 0 Then
                                                    lbReport.Items(lbReport.Items.Count - 1) &= " >> ERROR: Something went wrong when inserting your station into favorites Id#" & iInsert
                                                Else
                                                    ' Insert done.
                                                    lbReport.Items(lbReport.Items.Count - 1) &= " >> inserted in your favorites"
                                                    iParsed += 1
                                                End If

                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' A database error affects only this stream, which is
                                        ' reported, logged and left uncounted while the loop moves
                                        ' on.
                                        lbReport.Items.Add("Error: " & ex.Message)
                                        Logging.WriteLine("LoadOldFavorites()::InsertIntoDb: " & ex.ToString())
                                    End Try
                                Else
                                    lbReport.Items(lbReport.Items.Count - 1) &= " >> No stream url"
                                End If
                            End If
                        End If
                    Loop
                    bWriting = False
                End Using
                ' Done inserting. check if they all got inserted.
                If iParsed = iXMLCount Then
                    ' All stations added.
                    If MessageBox.Show("All previous favorite stations are imported, would you like the keep the old file?", "Old favorites done",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                        ' Answering No sends the file to the recycle bin, and if the user cancels
                        ' that dialog, ThrowException raises an error that the outer Catch reports
                        ' as a file error.
                        My.Computer.FileSystem.DeleteFile(sFavFile, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                         Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin,
                          Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)

                    End If
                End If
            Catch ex As Exception
                ' Malformed XML or any error outside the per-stream Try stops the import here,
                ' while streams already handled keep their inserted rows.
                MessageBox.Show("Favorites file has an error:" & Environment.NewLine & ex.Message, "XML File Parser", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Logging.WriteLine("LoadOldFavorites(): " & ex.ToString)
            End Try
        End If

        btnReCheck.Enabled = True
    End Sub

    Private Sub BtnReCheck_Click(sender As Object, e As EventArgs) Handles btnReCheck.Click
        LoadOldFavorites()
    End Sub

    Private Sub FrmOldFavorites_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' bLoaded makes the automatic import run only on the first Shown event, and later runs
        ' come from btnReCheck.
        If Not bLoaded Then
            LoadOldFavorites()
            bLoaded = True
        End If
    End Sub
End Class
