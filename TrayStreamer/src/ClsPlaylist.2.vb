' Reads a playlist file into the public playlist list of PlaylistClass entries, detecting M3U, PLS
' or plain text from the first line. LoadPlaylist clears the list, then handles each following
' line according to that format. Path lines go through CheckFile, which drops repeats of recent
' entries and keeps only existing local files or http/https URLs checked by IsRealUrl. PLS title,
' length and version lines write into the most recently added entry, so a File line must come
' before them. Callers read the result from the playlist field after LoadPlaylist returns.
Imports System.Data.SQLite
Imports System.IO
Public Class ClsPlaylist
    Private Enum PlaylistFileType As Integer
        text = 0
        m3u = 1
        pls = 2
    End Enum
    Public Class PlaylistClass
        Public Time As Integer
        Public Artist As String
        Public Title As String
        Public Filepath As String
        Public Version As Integer
    End Class
    Public playlist As New List(Of PlaylistClass)

    Public Function IsRealUrl(url As String) As String
        Dim tempUrl As String = ""
        If url = "" Then Return tempUrl
        Dim uriResult As Uri = Nothing
        If Uri.TryCreate(url, UriKind.Absolute, uriResult) AndAlso (uriResult.Scheme = Uri.UriSchemeHttp Or uriResult.Scheme = Uri.UriSchemeHttps) Then
            tempUrl = url
        End If
        Return tempUrl
    End Function

    Public Sub LoadPlaylist(sFile As String)
        Try
            Using sr As New StreamReader(sFile)
                playlist.Clear()

                Dim line As String
                Dim pft As PlaylistFileType
                With sr
                    line = .ReadLine
                    ' The first line decides the format; for plain text it is itself an entry, so
                    ' it goes to CheckFile instead of being dropped as a header.
                    Select Case line
                        Case "#EXTM3U"
                            pft = PlaylistFileType.m3u
                        Case "[playlist]"
                            pft = PlaylistFileType.pls
                        Case Else
                            pft = PlaylistFileType.text
                            CheckFile(line, pft)
                    End Select
                    ' Plsindex holds the FileN number last matched and NoOfEntries the highest
                    ' index to search; both are used only for PLS input.
                    Dim Plsindex As Integer = 0
                    Dim NoOfEntries As Integer = 1
                    While .Peek >= 0
                        line = .ReadLine
                        Select Case pft
                            Case PlaylistFileType.m3u
                                ' For "#EXTINF:215,Artist - Song" the text after the first comma
                                ' splits at the first dash into Artist "Artist" and Title "Song",
                                ' and the characters from position 8 up to the comma give Time
                                ' 215. Lines without a dash add nothing, and the path line that
                                ' follows becomes a separate entry through CheckFile.
                                If line.StartsWith("#EXTINF:", StringComparison.Ordinal) Then
                                    Dim info As String = line.Substring(line.IndexOf(",") + 1)
                                    Dim ar() = info.Split(New Char() {"-"c}, 2)
                                    If ar.Count > 1 Then
                                        playlist.Add(New PlaylistClass With {.Time = CInt(line.Substring(8, line.IndexOf(",") - 8)), .Artist = ar(0).Trim, .Title = ar(1).Trim})
                                    End If
                                    ar = Nothing
                                Else
                                    ' All other lines, including other # directives, reach
                                    ' CheckFile and are kept only if they name an existing file or
                                    ' an http(s) URL.
                                    CheckFile(line, pft)
                                End If
                            Case PlaylistFileType.pls
                                If line.ToLower.IndexOf("numberofentries") > -1 Then
                                    ' The text after = is assigned to an Integer through implicit
                                    ' conversion, so a non-numeric value throws and is wrapped by
                                    ' the outer handler.
                                    NoOfEntries = line.Substring(line.IndexOf("=") + 1).Trim
                                End If
                                If line.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                                    ' Plsindex only moves forward, so FileN lines must come in
                                    ' rising order. The limit is NumberOfEntries or the number in
                                    ' the FileN key, whichever is larger.
                                    Dim fileNo As Integer
                                    If Integer.TryParse(line.Substring(4, Math.Max(line.IndexOf("=") - 4, 0)), fileNo) AndAlso fileNo > NoOfEntries Then NoOfEntries = fileNo
                                    Do Until Plsindex > NoOfEntries
                                        If line.ToLower.IndexOf("file" & Plsindex) > -1 Then
                                            playlist.Add(New PlaylistClass With {.Filepath = line.Substring(line.IndexOf("=") + 1).Trim, .Artist = sFile.Substring(sFile.LastIndexOf("\") + 1).Replace(".pls", "").Trim})
                                            Exit Do
                                        End If
                                        Plsindex += 1
                                    Loop
                                End If
                                ' Because the match uses the current Plsindex, Title2 and Length2
                                ' apply only when they come after File2, and they always update
                                ' the last added entry.
                                If line.ToLower.IndexOf("title" & Plsindex) > -1 Then
                                    playlist(playlist.Count - 1).Title = line.Substring(line.IndexOf("=") + 1).Trim
                                End If
                                If line.ToLower.IndexOf("length" & Plsindex) > -1 Then
                                    playlist(playlist.Count - 1).Time = line.Substring(line.IndexOf("=") + 1).Trim
                                End If
                                If line.StartsWith("version", StringComparison.OrdinalIgnoreCase) Then
                                    playlist(playlist.Count - 1).Version = line.Substring(line.IndexOf("=") + 1).Trim
                                End If
                            Case Else
                                CheckFile(line, pft)
                        End Select
                    End While
                End With
            End Using
        Catch ex As FileNotFoundException
            ' Both handlers rethrow with the playlist path as the message and the original
            ' exception as the inner one, so callers learn which file failed; a
            ' FileNotFoundException keeps its type.
            Throw New FileNotFoundException(sFile, ex)
        Catch ex As Exception
            Throw New Exception(sFile, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Skips a path equal to the last entry's Filepath, and for M3U and PLS also one equal to the
    ''' entry before it. Otherwise it adds an entry holding only Filepath when the path exists on
    ''' disk or is an http(s) URL.
    ''' </summary>
    Private Sub CheckFile(sFile As String, Playlisttype As PlaylistFileType)
        If playlist.Count > 1 AndAlso ((Playlisttype = PlaylistFileType.pls Or Playlisttype = PlaylistFileType.m3u) And sFile = playlist(playlist.Count - 2).Filepath) Then Exit Sub
        If playlist.Count > 0 AndAlso sFile = playlist(playlist.Count - 1).Filepath Then Exit Sub
        If System.IO.File.Exists(sFile) OrElse IsRealUrl(sFile) <> "" Then
            playlist.Add(New PlaylistClass With {.Filepath = sFile})
        End If
    End Sub


End Class
