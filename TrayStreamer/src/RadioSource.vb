''' <summary>
''' Identifies the origin of a radio station record.
''' </summary>
Public Enum RadioSource
    ''' <summary>
    ''' Unknown is 0, so a field that was never set reads as Unknown.
    ''' </summary>
    Unknown = 0
    ShoutCast = 1
    TuneIn = 2
    RadioBrowser = 3
End Enum
