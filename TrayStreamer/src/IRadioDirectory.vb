Imports System.Collections.Generic

''' <summary>
''' Contract for a radio station directory back-end.
''' Every directory (ShoutCast, TuneIn, Radio Browser) implements this
''' interface so the rest of the codebase never has to care which source
''' produced a station entry.
''' </summary>
Public Interface IRadioDirectory

    ''' <summary>Which source this directory represents.</summary>
    ReadOnly Property Source As RadioSource

    ''' <summary>Human-readable name, e.g. "ShoutCast", "TuneIn", "Radio Browser".</summary>
    ReadOnly Property DisplayName As String

    ''' <summary>True when the directory is configured and reachable.</summary>
    ReadOnly Property IsAvailable As Boolean

    ''' <summary>Which search modes this directory supports.</summary>
    ReadOnly Property Capabilities As DirectoryCapabilities

    ''' <summary>The last DirectoryResponse retrieved.</summary>
    ReadOnly Property GetLastResponse As DirectoryResponse

    ''' <summary>When the cached directory data expires.</summary>
    ReadOnly Property LastCacheExpire As DateTimeOffset

    ''' <summary>Search stations by keyword.</summary>
    Function GetStationsByKeyword(Keyword As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)

    ''' <summary>Search stations by genre.</summary>
    Function GetStationsByGenre(Genre As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)

    ''' <summary>Search stations by now-playing text.</summary>
    Function GetStationsByNowPlaying(NowPlaying As String, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)

    ''' <summary>Get the top-rated stations.</summary>
    Function GetTopStations(Optional Limit As Integer = 100, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)

    ''' <summary>Get a random selection of stations.</summary>
    Function GetRandomStations(Optional Limit As Integer = 5, Optional BitRate As Integer = 0, Optional MediaType As RadioMediaType = RadioMediaType.Unknown) As List(Of RadioStation)

    ''' <summary>Get the list of genres supported by this directory.</summary>
    Function GetGenres() As List(Of RadioGenre)

    ''' <summary>
    ''' Takes no arguments and returns nothing, so callers cannot tell whether anything was cached.
    ''' Each back-end owns the cache whose expiry LastCacheExpire reports. Check Capabilities before
    ''' calling a search function, since a directory need not support every mode.
    ''' </summary>
    Sub FlushCache()

End Interface
