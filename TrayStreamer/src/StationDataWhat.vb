''' <summary>
''' Picks one StationData field, counting from Name at zero; Id has no member.
''' </summary>
Public Enum StationDataWhat
    Name
    StreamUrl
    Website
    Location
    Type
    Description
    State
    LastUpdate
    PlayTime
    FeedbackId
End Enum
