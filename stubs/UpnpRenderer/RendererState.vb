' Stand-in for a UPnP/DLNA media renderer: the AVTransport and RenderingControl actions and the state they keep. Nothing is played.
Public Class RendererState

    Public Const AvTransportType As String = "urn:schemas-upnp-org:service:AVTransport:1"
    Public Const RenderingControlType As String = "urn:schemas-upnp-org:service:RenderingControl:1"

    Private ReadOnly Locker As New Object
    Private CurrentUri As String = ""
    Private CurrentMetaData As String = ""
    Private TransportState As String = "NO_MEDIA_PRESENT"
    Private PlayingSince As Date
    Private Volume As Integer

    Public Sub New(StartVolume As Integer)
        Volume = Math.Max(0, Math.Min(100, StartVolume))
    End Sub

    Private Class UpnpFault
        Inherits Exception
        Public ReadOnly Code As Integer
        Public Sub New(Code As Integer, Description As String)
            MyBase.New(Description)
            Me.Code = Code
        End Sub
    End Class

    ''' <summary>
    ''' Runs one SOAP action posted to the control url of Service and returns the answer envelope.
    ''' Status is 200, or 500 with a UPnP fault.
    ''' </summary>
    Public Function Control(Service As String, SoapAction As String, Envelope As String, ByRef Status As Integer) As String
        Dim Action As String = ""
        Try
            ' The header reads "urn:schemas-upnp-org:service:AVTransport:1#Play", quotes included.
            Dim Header As String = If(SoapAction, "").Trim().Trim(""""c)
            Dim Hash As Integer = Header.LastIndexOf("#"c)
            If Hash < 0 OrElse Not String.Equals(Header.Substring(0, Hash), Service, StringComparison.OrdinalIgnoreCase) Then Throw New UpnpFault(401, "Invalid Action")
            Action = Header.Substring(Hash + 1)
            Dim Args As Dictionary(Of String, String) = Arguments(Envelope, Action)
            Dim Result As List(Of KeyValuePair(Of String, String))
            SyncLock Locker
                Result = If(Service = AvTransportType, Transport(Action, Args), Rendering(Action, Args))
            End SyncLock
            Program.Say(Action & " " & String.Join(" ", Args.Select(Function(a) a.Key & "=" & a.Value)))
            Status = 200
            Dim Body As New StringBuilder
            For Each Pair As KeyValuePair(Of String, String) In Result
                Body.Append("<").Append(Pair.Key).Append(">").Append(Security.SecurityElement.Escape(Pair.Value)).Append("</").Append(Pair.Key).Append(">")
            Next
            Return Wrap("<u:" & Action & "Response xmlns:u=""" & Service & """>" & Body.ToString() & "</u:" & Action & "Response>")
        Catch ex As UpnpFault
            Program.Say(Action & " refused: " & ex.Code & " " & ex.Message)
            Status = 500
            Return Wrap("<s:Fault><faultcode>s:Client</faultcode><faultstring>UPnPError</faultstring><detail>" &
                        "<UPnPError xmlns=""urn:schemas-upnp-org:control-1-0""><errorCode>" & ex.Code & "</errorCode><errorDescription>" & ex.Message & "</errorDescription></UPnPError>" &
                        "</detail></s:Fault>")
        End Try
    End Function

    Private Shared Function Wrap(Inner As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
               "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" &
               "<s:Body>" & Inner & "</s:Body></s:Envelope>"
    End Function

    'the in arguments of the action element in the soap body, by name; the values come unescaped
    Private Shared Function Arguments(Envelope As String, Action As String) As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim Doc As New XmlDocument With {.XmlResolver = Nothing}
        Try
            Doc.LoadXml(Envelope)
        Catch ex As XmlException
            Throw New UpnpFault(402, "Invalid Args")
        End Try
        Dim ActionNode As XmlNode = Doc.SelectSingleNode("//*[local-name()='Body']/*[local-name()='" & Action.Replace("'", "") & "']")
        If ActionNode Is Nothing Then Throw New UpnpFault(401, "Invalid Action")
        For Each Child As XmlNode In ActionNode.ChildNodes
            If Child.NodeType = XmlNodeType.Element Then Result(Child.LocalName) = Child.InnerText
        Next
        Return Result
    End Function

    Private Shared Sub Needs(Args As Dictionary(Of String, String), ParamArray Names As String())
        For Each Name As String In Names
            If Not Args.ContainsKey(Name) Then Throw New UpnpFault(402, "Invalid Args")
        Next
        If Args("InstanceID") <> "0" Then Throw New UpnpFault(718, "Invalid InstanceID")
    End Sub

    Private Function Transport(Action As String, Args As Dictionary(Of String, String)) As List(Of KeyValuePair(Of String, String))
        Dim Result As New List(Of KeyValuePair(Of String, String))
        Select Case Action
            Case "SetAVTransportURI"
                Needs(Args, "InstanceID", "CurrentURI", "CurrentURIMetaData")
                CurrentUri = Args("CurrentURI").Trim()
                CurrentMetaData = Args("CurrentURIMetaData").Trim()
                ' A new url stops what played before; an empty one leaves no media.
                TransportState = If(CurrentUri.Length = 0, "NO_MEDIA_PRESENT", "STOPPED")
            Case "Play"
                ' The Speed argument must be present but is never read, so every Play runs at
                ' speed 1 and GetTransportInfo always reports 1. An AVTransport renderer may
                ' instead refuse a speed it cannot play, with fault 717.
                Needs(Args, "InstanceID", "Speed")
                If CurrentUri.Length = 0 Then Throw New UpnpFault(701, "Transition not available")
                ' PlayingSince restarts on every move into PLAYING, including a resume from
                ' PAUSED_PLAYBACK, so RelTime starts again at 0:00:00 after a pause. A renderer
                ' that really plays would carry on from the position where it paused.
                If TransportState <> "PLAYING" Then PlayingSince = Date.UtcNow
                TransportState = "PLAYING"
            Case "Pause"
                Needs(Args, "InstanceID")
                If TransportState <> "PLAYING" Then Throw New UpnpFault(701, "Transition not available")
                TransportState = "PAUSED_PLAYBACK"
            Case "Stop"
                Needs(Args, "InstanceID")
                If CurrentUri.Length > 0 Then TransportState = "STOPPED"
            Case "GetTransportInfo"
                Needs(Args, "InstanceID")
                Result.Add(Pair("CurrentTransportState", TransportState))
                Result.Add(Pair("CurrentTransportStatus", "OK"))
                Result.Add(Pair("CurrentSpeed", "1"))
            Case "GetPositionInfo"
                Needs(Args, "InstanceID")
                Dim Elapsed As TimeSpan = If(TransportState = "PLAYING", Date.UtcNow - PlayingSince, TimeSpan.Zero)
                Result.Add(Pair("Track", If(CurrentUri.Length > 0, "1", "0")))
                ' A live stream has no length.
                Result.Add(Pair("TrackDuration", "0:00:00"))
                Result.Add(Pair("TrackMetaData", If(CurrentMetaData.Length > 0, CurrentMetaData, "NOT_IMPLEMENTED")))
                Result.Add(Pair("TrackURI", CurrentUri))
                Result.Add(Pair("RelTime", CInt(Math.Floor(Elapsed.TotalHours)) & ":" & Elapsed.ToString("mm\:ss")))
                Result.Add(Pair("AbsTime", "NOT_IMPLEMENTED"))
                Result.Add(Pair("RelCount", "2147483647"))
                Result.Add(Pair("AbsCount", "2147483647"))
            Case Else
                Throw New UpnpFault(401, "Invalid Action")
        End Select
        Return Result
    End Function

    Private Function Rendering(Action As String, Args As Dictionary(Of String, String)) As List(Of KeyValuePair(Of String, String))
        Dim Result As New List(Of KeyValuePair(Of String, String))
        Select Case Action
            Case "GetVolume"
                Needs(Args, "InstanceID", "Channel")
                If Args("Channel") <> "Master" Then Throw New UpnpFault(402, "Invalid Args")
                Result.Add(Pair("CurrentVolume", Volume.ToString()))
            Case "SetVolume"
                Needs(Args, "InstanceID", "Channel", "DesiredVolume")
                Dim Desired As Integer
                If Args("Channel") <> "Master" OrElse Not Integer.TryParse(Args("DesiredVolume"), Desired) OrElse Desired < 0 OrElse Desired > 100 Then Throw New UpnpFault(402, "Invalid Args")
                Volume = Desired
            Case Else
                Throw New UpnpFault(401, "Invalid Action")
        End Select
        Return Result
    End Function

    Private Shared Function Pair(Name As String, Value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Name, Value)
    End Function

End Class
