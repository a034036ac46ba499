''' <summary>
''' Holds details of one stream: station and title text, URL, bit rate, ICY_ values, and Long
''' counters for received and metadata bytes; strings start empty, numbers at zero.
''' </summary>
Public Class StreamInfoData
    Public Property Station As String = ""
    Public Property Title As String = ""
    Public Property StreamUrl As String = ""
    Public Property BitRate As Integer
    Public Property ICY_Metaint As Integer
    Public Property ICY_Server As String = ""
    Public Property ICY_ContentType As String = ""
    Public Property ICY_Genre As String = ""
    Public Property ICY_Description As String = ""
    Public Property ICY_Website As String = ""
    Public Property ReceivedBytes As Long
    Public Property MetaBytes As Long
End Class
