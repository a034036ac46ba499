''' <summary>
''' Type of audio data in the stream
''' Note: different values from RadioMediaType
''' </summary>
Public Enum StationStreamType
    ''' <summary>
    ''' Codec values are one lower than RadioMediaType's and playlist is -1, so casting between them
    ''' mismatches.
    ''' </summary>
    playlist = -1
    mp3 = 0
    aac = 1
    ogg = 2
    flac = 3
    opus = 4
End Enum
