''' <summary>
''' Flags describing what features a radio directory supports.
''' </summary>
<Flags()>
Public Enum DirectoryCapabilities
    None = 0
    ''' <summary>
    ''' One bit per search mode; combine with Or, test with And.
    ''' </summary>
    Keyword = 1 << 0
    Genre = 1 << 1
    NowPlaying = 1 << 2
    Top = 1 << 3
    Random = 1 << 4
    GenreList = 1 << 5
End Enum
