''' <summary>
''' Carries a reduced station record with its stream URL, favorites and restart flags and a logo
''' string; all strings default to empty.
''' </summary>
Public Class StationDataSmall
    Public Property StationId As Integer
    Public Property Name As String = ""
    Public Property StreamUrl As String = ""
    Public Property Type As StationStreamType
    Public Property PlayTime As ULong 'Seconds
    Public Property FeedbackId As String = ""
    Public Property InFavorites As Boolean
    Public Property Restart As Boolean
    Public Property LogoBase64 As String = ""
End Class
