''' <summary>
''' The stream media/codec type.
''' Note: different values from StationStreamType which indicates the type of streams from external directory
''' </summary>
''' <remarks>
''' Radio Browser API uses MIME content type to mark the media type of a radio station
''' Shoutcast uses CT code to mark the media type of a radio station
''' </remarks>
Public Enum RadioMediaType
    ''' <summary>We don't know.</summary>
    Unknown = 0

    'For a general MP3 stream MIME is audio/mpeg, but net it seems most listen to audio/mp3 instead

    ''' <summary>MP3 audio (MIME: audio/mpeg, CT: MP3)</summary>
    MP3 = 1

    'For general aac audio MIME is audio/aac, but audio/aac is used for codec aac, audio/aacp for codec aac-plus

    ''' <summary>AAC or AAC+ audio (MIME: audio/aac, audio/aacp, CT: AAC)</summary>
    AAC = 2

    'For Ogg vorbis stream MIME is Application/Ogg, but mostly people just return 'audio/ogg'

    ''' <summary>Vorbis audio (MIME: audio/ogg, application/ogg)</summary>
    OGG = 3

    'for general flac audio MIME is audio/x-flac

    ''' <summary>Free LossLess Audio Codec (MIME: audio/flac)</summary>
    FLAC = 4

    'for opus audio MIME is audio/opus

    ''' <summary>Opus sound format (MIME: audio/opus)</summary>
    OPUS = 5

    ''' <summary>playlists application/pls, application/m3u, application/xml, audio/x-scpls, application/xspf+xml, application/x-mpegurl</summary>
    Playlist = 6


End Enum
