''' <summary>
''' Holds one station's details as plain settable properties; strings start empty instead of
''' Nothing, and an unset Type reads as mp3, the zero value.
''' </summary>
Public Class StationData
    Public Property Id As Integer
    Public Property Name As String = ""
    Public Property Location As String = ""
    Public Property Www As String = ""
    Public Property Stream As String = ""
    Public Property Type As StationStreamType
    Public Property Description As String = ""
    Public Property State As Integer
    Public Property Lastupdate As Integer
    Public Property PlayTime As ULong 'Seconds
    Public Property FeedbackId As String = ""
End Class
