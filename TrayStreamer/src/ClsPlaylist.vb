''' <summary>
''' Universal playlist reader/writer for Tray Streamer.
''' 
''' Formats:
'''   Text – one filepath/URL per line; # or ; starts a comment.
'''   PLS  – INI-style file with [playlist] section.
'''   M3U  – Extended M3U; #EXTINF:seconds,title lines.
'''
''' Loading auto-detects by content. Empty/comment lines are skipped.
''' HTTP/HTTPS entries are accepted.
''' Loading always empties the playlist first.
''' </summary>
Public Class ClsPlaylist

    ''' <summary>
    ''' Save treats any value other than PLS and Text as M3U, and GuessTypeFromExtension returns
    ''' Text for every extension it does not recognise.
    ''' </summary>
    Public Enum PlaylistFileType
        Text = 0
        M3U = 1
        PLS = 2
    End Enum

    ''' <summary>
    ''' The Playlist property hands out this same list rather than a copy, so callers can change it
    ''' directly. Clear and LoadFromString empty it in place.
    ''' </summary>
    Private ReadOnly _Playlist As New List(Of PlaylistClass)
    ''' <summary>
    ''' Reset to 2 by Clear and by every load. Only a PLS "Version=" key changes it, and ToPLS
    ''' always writes 2 whatever this holds.
    ''' </summary>
    Private _Version As Integer = 2
    ''' <summary>
    ''' Holds the full resolved path of the last file read by Load. LoadFromString and Clear reset
    ''' it to "".
    ''' </summary>
    Private _SourceFile As String = ""

    ' If True, entries are only added when the Filepath exists (files are skipped if not found).
    Public Property SkipMissingFiles As Boolean = False

    ' Data structure.
    Public Class PlaylistClass
        ''' <summary>
        ''' -1 means the length is unknown. It is used for plain-text entries, for M3U paths with no
        ''' preceding #EXTINF, and for PLS files with no LengthN key.
        ''' </summary>
        Public Time As Integer = -1
        Public Artist As String = ""
        Public Title As String = ""
        Public Filepath As String = ""

        ''' <summary>
        ''' True only for absolute http/https addresses, so ftp or file URIs count as local paths.
        ''' </summary>
        Public ReadOnly Property IsUrl As Boolean
            Get
                Return ClsPlaylist.IsRealUrl(Filepath)
            End Get
        End Property

        ''' <summary>
        ''' The fallback order drops an artist that has no title. Artist "A" with Title "" falls
        ''' through to the file name, so "C:\Music\song.mp3" shows as "song". If the path cannot be
        ''' parsed, the catch returns it unchanged.
        ''' </summary>
        Public ReadOnly Property DisplayTitle As String
            Get
                If Artist.Length > 0 AndAlso Title.Length > 0 Then Return Artist & " - " & Title
                If Title.Length > 0 Then Return Title
                If Filepath.Length = 0 Then Return ""
                Try
                    Return IO.Path.GetFileNameWithoutExtension(Filepath)
                Catch ex As Exception
                    Return Filepath
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Lets list controls that call ToString show the same text that is written into M3U and
        ''' PLS files.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayTitle
        End Function
    End Class

    ''' <summary>
    ''' Entries added through this list skip AddEntry's path resolution, SkipMissingFiles and
    ''' duplicate check.
    ''' </summary>
    Public ReadOnly Property Playlist As List(Of PlaylistClass)
        Get
            Return _Playlist
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _Playlist.Count
        End Get
    End Property

    Public ReadOnly Property Version As Integer
        Get
            Return _Version
        End Get
    End Property

    Public ReadOnly Property SourceFile As String
        Get
            Return _SourceFile
        End Get
    End Property


    ''' <summary>
    ''' A blank name returns False, but a missing file throws instead. A relative name is resolved
    ''' against Application.StartupPath. The extension only decides the format when the content
    ''' itself has no marker.
    ''' </summary>
    Public Function Load(FileName As String) As Boolean
        If String.IsNullOrWhiteSpace(FileName) Then
            Return False
        End If

        Dim ThePlaylistFile As String = FileName.Trim
        If IO.Path.IsPathRooted(ThePlaylistFile) = False Then
            ThePlaylistFile = IO.Path.Combine(Application.StartupPath, ThePlaylistFile)
        End If

        If IO.File.Exists(ThePlaylistFile) = False Then
            Throw New IO.FileNotFoundException("Playlist not found: " & ThePlaylistFile, ThePlaylistFile)
        End If

        ' The FileNotFoundException above is raised before this Try, so it reaches the caller
        ' unwrapped. Any failure while reading or parsing comes back as an IOException that keeps
        ' the original exception.
        Try
            Dim Text As String
            Using Reader As New IO.StreamReader(ThePlaylistFile, System.Text.Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                Text = Reader.ReadToEnd()
            End Using
            ' Passing the playlist's own folder as BasePath makes relative entries resolve next to
            ' the playlist, not next to the program.
            Dim OK As Boolean = LoadFromString(Text, IO.Path.GetDirectoryName(ThePlaylistFile), GuessTypeFromExtension(ThePlaylistFile))
            ' Must come after LoadFromString, which sets _SourceFile to "". It is set even when OK
            ' is False because no entries were found.
            _SourceFile = ThePlaylistFile
            Return OK
        Catch Ex As Exception
            Throw New IO.IOException("Could not read the playlist: " & ThePlaylistFile, Ex)
        End Try
    End Function

    ''' <summary>
    ''' Discards the success flag; exceptions from Load still reach the caller.
    ''' </summary>
    Public Sub LoadPlaylist(sFile As String)
        Load(sFile)
    End Sub


    ''' <summary>
    ''' A Nothing stream returns False before LoadFromString runs, so the current playlist is kept.
    ''' Disposing the reader also closes the caller's stream.
    ''' </summary>
    Public Function LoadFromStream(Stream As IO.Stream, Optional BasePath As String = "",
                                   Optional Fallback As PlaylistFileType = PlaylistFileType.Text) As Boolean
        If Stream Is Nothing Then Return False
        Using Reader As New IO.StreamReader(Stream, System.Text.Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
            Return LoadFromString(Reader.ReadToEnd(), BasePath, Fallback)
        End Using
    End Function

    Public Function LoadFromString(Text As String, Optional BasePath As String = "",
                                   Optional Fallback As PlaylistFileType = PlaylistFileType.Text) As Boolean
        ' The reset happens before the blank-text check, so blank input leaves an empty playlist
        ' and returns False.
        _Playlist.Clear()
        _Version = 2
        _SourceFile = ""

        If String.IsNullOrWhiteSpace(Text) Then Return False

        ' Text passed in as a string may still start with a U+FEFF byte order mark, which would
        ' hide a leading "#EXTM3U" from DetectType.
        Text = Text.TrimStart(ChrW(&HFEFF))
        ' CRLF is replaced first so that a CRLF pair becomes one line break, not two; any blank
        ' lines that remain are skipped by the parsers.
        Dim Lines As String() = Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0))
        Select Case DetectType(Lines, Fallback)
            Case PlaylistFileType.M3U
                ParseM3U(Lines, BasePath)
            Case PlaylistFileType.PLS
                ParsePLS(Lines, BasePath)
            Case Else
                ParseText(Lines, BasePath)
        End Select

        Return _Playlist.Count > 0
    End Function

    ''' <summary>
    ''' Only the first non-blank line is inspected, and Exit For ends the scan after it. A file that
    ''' opens with "# my list" and has "#EXTM3U" on the second line therefore gets the Fallback
    ''' type. A first line such as "File1=x.mp3" counts as PLS even without a [playlist] header.
    ''' </summary>
    Private Shared Function DetectType(Lines As String(), Fallback As PlaylistFileType) As PlaylistFileType
        For Each Raw As String In Lines
            Dim Line As String = Raw.Trim
            If Line.Length = 0 Then Continue For

            If Line.StartsWith("#EXTM3U", StringComparison.OrdinalIgnoreCase) Then
                Return PlaylistFileType.M3U
            End If

            If Line.StartsWith("[playlist]", StringComparison.OrdinalIgnoreCase) Then
                Return PlaylistFileType.PLS
            End If

            If Line.StartsWith("#EXTINF:", StringComparison.OrdinalIgnoreCase) Then
                Return PlaylistFileType.M3U
            End If

            If Line.StartsWith("File", StringComparison.OrdinalIgnoreCase) AndAlso Line.Contains("="c) Then
                Return PlaylistFileType.PLS
            End If

            Exit For
        Next

        Return Fallback
    End Function

    ''' <summary>
    ''' The extension is lower-cased before matching, so ".M3U8" is also treated as M3U.
    ''' </summary>
    Private Shared Function GuessTypeFromExtension(FileName As String) As PlaylistFileType
        Select Case IO.Path.GetExtension(FileName).ToLowerInvariant()
            Case ".pls" : Return PlaylistFileType.PLS
            Case ".m3u", ".m3u8" : Return PlaylistFileType.M3U
            Case Else : Return PlaylistFileType.Text
        End Select
    End Function


    ''' <summary>
    ''' The #EXTINF values wait in these locals until the next non-comment line and are cleared
    ''' after it. They therefore apply only to the path directly below them, and a second #EXTINF
    ''' before that path overwrites the first.
    ''' </summary>
    Private Sub ParseM3U(Lines As String(), BasePath As String)
        Dim Seconds As Integer = -1
        Dim Artist As String = ""
        Dim Title As String = ""
        Dim HasInf As Boolean = False

        For Each Raw As String In Lines
            Dim Line As String = Raw.Trim
            If Line.Length = 0 Then Continue For

            If Line.StartsWith("#"c) Then
                If Line.StartsWith("#EXTINF:", StringComparison.OrdinalIgnoreCase) Then
                    ' Substring(8) removes the 8 characters of "#EXTINF:". "#EXTINF:215,Band -
                    ' Song" gives Body "215,Band - Song", which yields Seconds 215, Artist "Band"
                    ' and Title "Song". With no comma, the whole body is read as seconds and the
                    ' title is empty.
                    Dim Body As String = Line.Substring(8)
                    Dim CommaIndex As Integer = Body.IndexOf(","c)
                    Seconds = ParseSeconds(If(CommaIndex >= 0, Body.Substring(0, CommaIndex), Body))
                    SplitTitle(If(CommaIndex >= 0, Body.Substring(CommaIndex + 1).Trim, ""), Artist, Title)
                    HasInf = True
                End If
                Continue For
            End If

            AddEntry(Line, BasePath, If(HasInf, Seconds, -1), Artist, Title)
            Seconds = -1 : Artist = "" : Title = "" : HasInf = False
        Next
    End Sub


    ''' <summary>
    ''' Values are gathered by index first and then emitted in ascending index order, so the order
    ''' of lines in the file does not matter. When an index repeats, the later line wins.
    ''' </summary>
    Private Sub ParsePLS(Lines As String(), BasePath As String)
        Dim Files As New Dictionary(Of Integer, String)
        Dim Titles As New Dictionary(Of Integer, String)
        Dim Lengths As New Dictionary(Of Integer, Integer)
        Dim DeclaredCount As Integer = 0

        For Each Raw As String In Lines
            Dim Line As String = Raw.Trim
            If Line.Length = 0 Then Continue For
            ' Section headers are skipped rather than tracked, so keys under any section are read
            ' as if they were in [playlist].
            If Line.StartsWith(";"c) OrElse Line.StartsWith("["c) Then Continue For

            Dim EqualIndex As Integer = Line.IndexOf("="c)
            ' Skips lines that have no '=' at all or that start with '=' and so have an empty key.
            If EqualIndex < 1 Then Continue For

            Dim Key As String = Line.Substring(0, EqualIndex).Trim
            Dim Value As String = Line.Substring(EqualIndex + 1).Trim
            Dim LowerKey As String = Key.ToLowerInvariant()
            Select Case LowerKey
                Case "numberofentries"
                    DeclaredCount = ParseInt(Value, 0)

                Case "version"
                    _Version = ParseInt(Value, 2)

                Case Else
                    If LowerKey.StartsWith("file") Then
                        ' The text after "File" must parse as an integer: "File3" gives 3, while
                        ' "FileX" gives -1 and is dropped. Files with an empty value are also
                        ' dropped.
                        Dim Index As Integer = ParseInt(Key.Substring(4), -1)
                        If Index >= 0 AndAlso Value.Length > 0 Then Files(Index) = Value
                    ElseIf LowerKey.StartsWith("title") Then
                        Dim Index As Integer = ParseInt(Key.Substring(5), -1)
                        If Index >= 0 Then Titles(Index) = Value
                    ElseIf LowerKey.StartsWith("length") Then
                        Dim Index As Integer = ParseInt(Key.Substring(6), -1)
                        If Index >= 0 Then Lengths(Index) = ParseSeconds(Value)
                    End If
            End Select
        Next

        ' Only indexes that have a FileN entry produce items; TitleN or LengthN keys without a
        ' matching file are ignored.
        For Each Index As Integer In Files.Keys.OrderBy(Function(k) k)
            Dim Artist As String = ""
            Dim SongTitle As String = ""
            Dim RawTitle As String = Nothing
            If Titles.TryGetValue(Index, RawTitle) Then SplitTitle(RawTitle, Artist, SongTitle)
            Dim L As Integer = If(Lengths.ContainsKey(Index), Lengths(Index), -1)
            AddEntry(Files(Index), BasePath, L, Artist, SongTitle)
        Next
    End Sub


    ''' <summary>
    ''' Each remaining line becomes one entry with an unknown length and no artist or title.
    ''' </summary>
    Private Sub ParseText(Lines As String(), BasePath As String)
        For Each Raw As String In Lines
            Dim Line As String = Raw.Trim
            If Line.Length = 0 Then Continue For
            If Line.StartsWith("#"c) OrElse Line.StartsWith(";"c) Then Continue For
            AddEntry(Line, BasePath, -1, "", "")
        Next
    End Sub


    ''' <summary>
    ''' Surrounding quotes are removed first. A relative local path is joined to BasePath and
    ''' normalised by GetFullPath, so "..\a.mp3" collapses to a real folder. If resolution throws,
    ''' the path is kept as written, and SkipMissingFiles then checks that unresolved form.
    ''' </summary>
    Private Sub AddEntry(RawPath As String, BasePath As String, Seconds As Integer, Artist As String, Title As String)
        Dim Path As String = RawPath.Trim.Trim(""""c)
        If Path.Length = 0 Then Exit Sub

        If IsRealUrl(Path) = False Then
            Try
                If BasePath.Length > 0 AndAlso IO.Path.IsPathRooted(Path) = False Then
                    Path = IO.Path.GetFullPath(IO.Path.Combine(BasePath, Path))
                End If
            Catch ex As Exception
            End Try
            If SkipMissingFiles AndAlso IO.File.Exists(Path) = False Then Exit Sub
        End If

        ' Only back-to-back repeats are dropped, compared without regard to case. The sequence a,
        ' A, b, a becomes a, b, a.
        If _Playlist.Count > 0 AndAlso String.Equals(_Playlist(_Playlist.Count - 1).Filepath, Path, StringComparison.OrdinalIgnoreCase) Then Exit Sub

        _Playlist.Add(New PlaylistClass With {
            .Filepath = Path,
            .Artist = SafeText(Artist),
            .Title = SafeText(Title),
            .Time = Seconds
        })
    End Sub

    ''' <summary>Returns True if Url is an absolute HTTP/HTTPS URL.</summary>
    Public Shared Function IsRealUrl(Url As String) As Boolean
        If String.IsNullOrWhiteSpace(Url) Then Return False
        Dim Uri As System.Uri = Nothing
        ' Relative or malformed strings fail TryCreate and return False before the scheme test.
        If System.Uri.TryCreate(Url.Trim(), System.UriKind.Absolute, Uri) = False Then Return False
        Return Uri.Scheme = System.Uri.UriSchemeHttp OrElse Uri.Scheme = System.Uri.UriSchemeHttps
    End Function

    ''' <summary>
    ''' Splits at the first " - " and falls back to " – " with an en dash. Both separators are three
    ''' characters long, so the same length works for either. "Band - Live - 2" gives Artist "Band"
    ''' and Title "Live - 2".
    ''' </summary>
    Private Shared Sub SplitTitle(FullTitle As String, ByRef Artist As String, ByRef Title As String)
        Artist = "" : Title = ""
        Dim TitleText As String = SafeText(FullTitle)
        If TitleText.Length = 0 Then
            Exit Sub
        End If

        Dim SeparatorIndex As Integer = TitleText.IndexOf(" - ", StringComparison.Ordinal)
        If SeparatorIndex < 0 Then
            SeparatorIndex = TitleText.IndexOf(" – ", StringComparison.Ordinal)
        End If
        If SeparatorIndex >= 0 Then
            Artist = TitleText.Substring(0, SeparatorIndex).Trim
            Title = TitleText.Substring(SeparatorIndex + " - ".Length).Trim
        Else
            Title = TitleText
        End If
    End Sub

    ''' <summary>
    ''' Reads only a leading optional minus and the digits after it. "215.5" gives 215, "-1" gives
    ''' -1, and "abc" gives -1. A lone "-" or a digit run too large for Integer fails TryParse and
    ''' also gives -1.
    ''' </summary>
    Private Shared Function ParseSeconds(Value As String) As Integer
        Dim Text As String = SafeText(Value)
        If Text.Length = 0 Then Return -1

        Dim I As Integer = 0 ' Accept an optional minus followed by digits; ignore anything beyond.
        If I < Text.Length AndAlso Text(I) = "-"c Then I += 1
        While I < Text.Length AndAlso Char.IsDigit(Text(I))
            I += 1
        End While
        If I = 0 Then Return -1

        Dim Result As Integer
        If Integer.TryParse(Text.Substring(0, I), Result) = True Then
            Return Result
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Unlike ParseSeconds, the whole trimmed string must be a valid integer, so "3a" returns the
    ''' default.
    ''' </summary>
    Private Shared Function ParseInt(Value As String, [Default] As Integer) As Integer
        Dim Result As Integer
        If Integer.TryParse(SafeText(Value), Result) = True Then
            Return Result
        End If
        Return [Default]
    End Function

    Private Shared Function SafeText(Value As String) As String
        Return If(Value Is Nothing, "", Value.Trim)
    End Function


    ''' <summary>
    ''' Restores the same state as a fresh instance: an empty list, version 2 and no source file.
    ''' </summary>
    Public Sub Clear()
        _Playlist.Clear()
        _Version = 2
        _SourceFile = ""
    End Sub

    ''' <summary>
    ''' Stores the trimmed path as given. There is no BasePath resolution, no SkipMissingFiles check
    ''' and no duplicate check, and a blank path is ignored silently.
    ''' </summary>
    Public Sub Add(FilePath As String, Optional Artist As String = "", Optional Title As String = "", Optional Seconds As Integer = -1)
        If String.IsNullOrWhiteSpace(FilePath) Then Exit Sub
        _Playlist.Add(New PlaylistClass With {.Filepath = FilePath.Trim, .Artist = SafeText(Artist), .Title = SafeText(Title), .Time = Seconds})
    End Sub

    ''' <summary>
    ''' An explicit FileType overrides the extension, and an unknown extension saves as plain text.
    ''' Relative names resolve against Application.StartupPath, as in Load.
    ''' </summary>
    Public Function Save(FileName As String, Optional FileType As PlaylistFileType? = Nothing) As Boolean
        If String.IsNullOrWhiteSpace(FileName) Then Return False

        Dim PlaylistFile As String = FileName.Trim
        If IO.Path.IsPathRooted(PlaylistFile) = False Then PlaylistFile = IO.Path.Combine(Application.StartupPath, PlaylistFile)

        Dim Kind As PlaylistFileType = If(FileType.HasValue, FileType.Value, GuessTypeFromExtension(PlaylistFile))
        Try
            Dim Directory As String = IO.Path.GetDirectoryName(PlaylistFile)
            ' Creates any missing folders so that writing to a new folder does not fail.
            If Directory.Length > 0 AndAlso IO.Directory.Exists(Directory) = False Then IO.Directory.CreateDirectory(Directory)

            Dim Content As String
            Select Case Kind
                Case PlaylistFileType.PLS
                    Content = ToPLS()
                Case PlaylistFileType.Text
                    Content = ToText()
                Case Else
                    Content = ToM3U()
            End Select

            ' Write a byte order mark ('BOM') only for .m3u8 files.
            Dim WriteWithBOM As Boolean = IO.Path.GetExtension(PlaylistFile).Equals(".m3u8", StringComparison.InvariantCultureIgnoreCase)
            ' The file is overwritten. UTF8Encoding(False) writes no byte order mark, so every
            ' extension except .m3u8 gets plain UTF-8 bytes.
            IO.File.WriteAllText(PlaylistFile, Content, New System.Text.UTF8Encoding(WriteWithBOM))
            Return True
        Catch Ex As Exception
            Throw New IO.IOException("Could not write the playlist: " & PlaylistFile, Ex)
        End Try
    End Function

    ''' <summary>
    ''' An unknown length is written as "#EXTINF:-1,". The title line uses DisplayTitle, so an
    ''' artist and title joined by " - " are split back apart by SplitTitle on reload.
    ''' </summary>
    Public Function ToM3U() As String
        Dim Text As New System.Text.StringBuilder
        Text.AppendLine("#EXTM3U")
        For Each P As PlaylistClass In _Playlist
            If P.Filepath.Length = 0 Then Continue For
            Text.AppendLine("#EXTINF:" & P.Time & "," & P.DisplayTitle)
            Text.AppendLine(P.Filepath)
        Next
        Return Text.ToString
    End Function

    ''' <summary>
    ''' Entries are renumbered from 1 without gaps, skipping empty paths, and NumberOfEntries
    ''' matches the last number written.
    ''' </summary>
    Public Function ToPLS() As String
        Dim Text As New System.Text.StringBuilder
        Text.AppendLine("[playlist]")
        Dim N As Integer = 0
        For Each P As PlaylistClass In _Playlist
            If P.Filepath.Length = 0 Then Continue For
            N += 1
            Text.AppendLine("File" & N & "=" & P.Filepath)
            Text.AppendLine("Title" & N & "=" & P.DisplayTitle)
            Text.AppendLine("Length" & N & "=" & P.Time)
        Next
        Text.AppendLine("NumberOfEntries=" & N)
        Text.AppendLine("Version=2")
        Return Text.ToString
    End Function

    ''' <summary>
    ''' Writes bare paths with no comment lines, so artist, title and length are lost. Paths loaded
    ''' from files were already resolved to absolute form.
    ''' </summary>
    Public Function ToText() As String
        Dim Text As New System.Text.StringBuilder
        For Each P As PlaylistClass In _Playlist
            If P.Filepath.Length > 0 Then Text.AppendLine(P.Filepath)
        Next
        Return Text.ToString
    End Function

End Class
