' Routes station searches to one or more registered radio directories and gathers the results and
' error messages. The single-directory queries go through RunOne, which checks that the active
' directory is available and supports the search before calling it. When no source is selected,
' RunOne hands the query to RunAll, which queries every capable directory and deduplicates the
' merged stations. Both paths reuse one results list and one error list, so each new query
' overwrites what the previous one left.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Linq

Public Class RadioDirectoryManager

    ''' <summary>
    ''' Raised once per directory that returns without throwing. Count is the merged total in RunOne
    ''' but that directory's own result count in RunAll.
    ''' </summary>
    Public Event DirectoryQueried(Source As RadioSource, Count As Integer, Response As DirectoryResponse)

    ''' <summary>
    ''' Holds one directory per source, so registering a second directory for the same source
    ''' replaces the first.
    ''' </summary>
    Private ReadOnly Directories As New Dictionary(Of RadioSource, IRadioDirectory)
    ''' <summary>
    ''' This same list instance is handed back to callers, and the next search clears and refills
    ''' it.
    ''' </summary>
    Private ReadOnly Results As New List(Of RadioStation)
    Private ReadOnly Errors As New List(Of String)
    ''' <summary>
    ''' Unknown means no directory is selected, and single-directory searches then fan out to all
    ''' directories.
    ''' </summary>
    Private ActiveSource As RadioSource = RadioSource.Unknown

    Public Sub Register(Directory As IRadioDirectory)
        If Directory Is Nothing Then Exit Sub
        Directories(Directory.Source) = Directory
        ' The first directory registered becomes active, so after RegisterDefaults on an empty
        ' manager the ShoutCast directory is active.
        If ActiveSource = RadioSource.Unknown Then ActiveSource = Directory.Source
    End Sub

    Public Sub RegisterDefaults(Optional ShoutCastDevId As String = "")
        Dim sc As ShoutCastDirectory = New ShoutCastDirectory
        ' The developer id is only applied when one is given, and an empty string leaves the
        ' directory's own setting.
        If ShoutCastDevId.Length > 0 Then sc.SetDevId(ShoutCastDevId)
        Register(sc)
        Register(New TuneInDirectory)
        Register(New RadioBrowserDirectory)
    End Sub

    Public Property Source As RadioSource
        Get
            Return ActiveSource
        End Get
        Set(Value As RadioSource)
            ActiveSource = Value
        End Set
    End Property

    Public ReadOnly Property Active As IRadioDirectory
        Get
            ' Returns Nothing when Source has been set to a value with no registered directory.
            If Directories.ContainsKey(ActiveSource) Then Return Directories(ActiveSource)
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property All As List(Of IRadioDirectory)
        Get
            Return Directories.Values.ToList
        End Get
    End Property

    Public ReadOnly Property Available As List(Of IRadioDirectory)
        Get
            Return Directories.Values.Where(Function(d) d.IsAvailable).ToList
        End Get
    End Property

    Public ReadOnly Property LastErrors As List(Of String)
        Get
            ' Returns the live list, which each RunOne or RunAll call clears before adding new
            ' messages.
            Return Errors
        End Get
    End Property

    Public ReadOnly Property GetLastResponse As DirectoryResponse
        Get
            If Me.Active Is Nothing Then Return Nothing
            Return Me.Active.GetLastResponse
        End Get
    End Property

    Default Public ReadOnly Property Item(Source As RadioSource) As IRadioDirectory
        Get
            If Directories.ContainsKey(Source) Then Return Directories(Source)
            Return Nothing
        End Get
    End Property

    Public Function GetStationsByKeyword(Keyword As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunOne(DirectoryCapabilities.Keyword, Function(d) d.GetStationsByKeyword(Keyword, BitRate, MediaType))
    End Function

    Public Function GetStationsByGenre(Genre As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunOne(DirectoryCapabilities.Genre, Function(d) d.GetStationsByGenre(Genre, BitRate, MediaType))
    End Function

    Public Function GetStationsByNowPlaying(NowPlaying As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunOne(DirectoryCapabilities.NowPlaying, Function(d) d.GetStationsByNowPlaying(NowPlaying, BitRate, MediaType))
    End Function

    Public Function GetTopStations(Optional Limit As Integer = 100, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunOne(DirectoryCapabilities.Top, Function(d) d.GetTopStations(Limit, BitRate, MediaType))
    End Function

    Public Function GetRandomStations(Optional Limit As Integer = 5, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunOne(DirectoryCapabilities.Random, Function(d) d.GetRandomStations(Limit, BitRate, MediaType))
    End Function

    Public Function GetGenres() As List(Of RadioGenre)
        ' Returns an empty list when genres can't be fetched, and leaves the error list untouched.
        If Active Is Nothing OrElse Not Active.IsAvailable Then Return New List(Of RadioGenre)
        If (Active.Capabilities And DirectoryCapabilities.GenreList) = 0 Then Return New List(Of RadioGenre)
        Return Active.GetGenres
    End Function

    Public Function SearchAll(Keyword As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunAll(DirectoryCapabilities.Keyword, Function(d) d.GetStationsByKeyword(Keyword, BitRate, MediaType))
    End Function

    Public Function SearchAllByGenre(Genre As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)
        Return RunAll(DirectoryCapabilities.Genre, Function(d) d.GetStationsByGenre(Genre, BitRate, MediaType))
    End Function

    Public Sub FlushCache()
        For Each d As IRadioDirectory In Directories.Values
            d.FlushCache()
        Next
    End Sub

    Public ReadOnly Property LastCacheExpire() As DateTimeOffset
        Get
            ' With no registered directories, the result stays at MinValue. Otherwise it is the
            ' latest expiry among them.
            Dim latestExpireTime As DateTimeOffset = DateTimeOffset.MinValue
            For Each d As IRadioDirectory In Directories.Values
                If d.LastCacheExpire > latestExpireTime Then
                    latestExpireTime = d.LastCacheExpire
                End If
            Next
            Return latestExpireTime
        End Get
    End Property

    Private Function RunOne(Needed As DirectoryCapabilities,
                        Call_ As Func(Of IRadioDirectory, List(Of RadioStation))) As List(Of RadioStation)
        Results.Clear()
        Errors.Clear()

        ' Reached when nothing is registered or the caller set Source to Unknown.
        If ActiveSource = RadioSource.Unknown Then Return RunAll(Needed, Call_)

        Dim d As IRadioDirectory = Active
        If d Is Nothing Then
            Errors.Add("No directory selected")
            Return Results
        End If

        If Not d.IsAvailable Then
            Errors.Add(d.DisplayName & " is not available")
            Return Results
        End If

        ' Capabilities is tested as bit flags, so a zero result means the Needed bit is not set.
        If (d.Capabilities And Needed) = 0 Then
            Errors.Add(d.DisplayName & " does not support this search")
            Return Results
        End If

        Try
            Dim r As List(Of RadioStation) = Call_(d)
            If r IsNot Nothing Then Results.AddRange(r)
            ' The last response is read after the call so that it describes this query.
            RaiseEvent DirectoryQueried(d.Source, Results.Count, d.GetLastResponse)
        Catch ex As Exception
            ' A failing directory leaves Results empty and records its message instead of
            ' throwing.
            Errors.Add(d.DisplayName & ": " & ex.Message)
        End Try

        Return Results
    End Function

    Private Function RunAll(Needed As DirectoryCapabilities,
                        Call_ As Func(Of IRadioDirectory, List(Of RadioStation))) As List(Of RadioStation)
        Results.Clear()
        Errors.Clear()

        ' Unavailable directories and directories without the Needed flag are skipped silently,
        ' with no entry in Errors.
        For Each d As IRadioDirectory In Directories.Values
            If Not d.IsAvailable Then Continue For
            If (d.Capabilities And Needed) = 0 Then Continue For

            Try
                Dim r As List(Of RadioStation) = Call_(d)
                If r IsNot Nothing AndAlso r.Count > 0 Then Results.AddRange(r)
                RaiseEvent DirectoryQueried(d.Source, If(r Is Nothing, 0, r.Count), d.GetLastResponse)
                ' A directory can return stations and still report a non-OK status, so both are
                ' recorded.
                If Not d.GetLastResponse.IsOk Then Errors.Add(d.DisplayName & ": " & d.GetLastResponse.StatusText)
            Catch ex As Exception
                Errors.Add(d.DisplayName & ": " & ex.Message)
            End Try
        Next

        ' Stations from different directories that share a MatchKey are merged here.
        Return Deduplicate(Results)
    End Function

    Private Function Deduplicate(Stations As List(Of RadioStation)) As List(Of RadioStation)
        Dim seen As New Dictionary(Of String, RadioStation)

        For Each s As RadioStation In Stations
            ' Stations without a name are dropped, never merged.
            If s Is Nothing OrElse String.IsNullOrEmpty(s.Name) Then Continue For

            Dim key As String = s.MatchKey

            If Not seen.ContainsKey(key) Then
                seen(key) = s
            Else
                Dim existing As RadioStation = seen(key)
                ' A direct stream replaces a playlist entry. Otherwise a known listener count
                ' replaces an unknown one, for example -1 against 120 keeps the station with 120.
                If existing.IsPlaylist AndAlso Not s.IsPlaylist Then
                    seen(key) = s
                ElseIf existing.Listeners < 0 AndAlso s.Listeners >= 0 Then
                    seen(key) = s
                End If
            End If
        Next

        ' Stations is the same list as Results, but every kept station is already held in seen, so
        ' clearing it here loses nothing.
        Results.Clear()
        ' Stations are ordered by listeners, most first, then by higher bitrate, then by name. For
        ' example, 500 listeners comes before 200, and at equal listeners 128 comes before 64.
        Results.AddRange(seen.Values.OrderByDescending(Function(s) s.Listeners).ThenByDescending(Function(s) s.Bitrate).ThenBy(Function(s) s.Name))
        Return Results
    End Function

End Class
