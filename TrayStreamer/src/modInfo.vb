Imports System.Reflection
Imports System.Security.Cryptography

Module modInfo

    Public Enum VersionEnum
        freeware
        demo
    End Enum

    ' Set by FrmMain at startup: BETA marks a test build, VersionType the kind of release.
    Public BETA As Boolean = False
    Public VersionType As VersionEnum = VersionEnum.freeware
    ' How many times the program was started, kept in the program settings.
    Public Use As Long = 0

    ''' <summary>
    ''' Program title and version. Short gives major.minor for window titles, Full gives all four
    ''' parts for update checks and user agents. For example "Tray Streamer 6.0" and
    ''' "Tray Streamer 6.0.0.0 BETA".
    ''' </summary>
    Public Function VersionX(Full As Boolean) As String
        Dim Ver As Version = My.Application.Info.Version
        Dim Text As String = My.Application.Info.Title & " " & If(Full, Ver.ToString(4), Ver.ToString(2))
        If BETA Then Text &= " BETA"
        Return Text
    End Function

    ''' <summary>
    ''' Elapsed seconds as text. Each flag splits a larger unit off the front: Hours gives
    ''' hh:mm:ss (without it minutes run on, as in 75:05), Days adds "1d ", Weeks "1w " and
    ''' Years "1y ", each shown only when not zero. For example 90061 s with Hours and Days gives
    ''' "1d 01:01:01".
    ''' </summary>
    Public Function Clock(Seconds As Long, Optional Hours As Boolean = True, Optional Days As Boolean = False, Optional Weeks As Boolean = False, Optional Years As Boolean = False) As String
        If Seconds < 0 Then Seconds = 0
        Dim Prefix As String = ""
        If Years Then
            If Seconds >= 31536000 Then Prefix &= (Seconds \ 31536000) & "y "
            Seconds = Seconds Mod 31536000
        End If
        If Weeks Then
            If Seconds >= 604800 Then Prefix &= (Seconds \ 604800) & "w "
            Seconds = Seconds Mod 604800
        End If
        If Days Then
            If Seconds >= 86400 Then Prefix &= (Seconds \ 86400) & "d "
            Seconds = Seconds Mod 86400
        End If
        If Hours Then
            Return Prefix & (Seconds \ 3600).ToString("00") & ":" & ((Seconds Mod 3600) \ 60).ToString("00") & ":" & (Seconds Mod 60).ToString("00")
        End If
        Return Prefix & (Seconds \ 60).ToString("00") & ":" & (Seconds Mod 60).ToString("00")
    End Function

    ''' <summary>
    ''' Bytes as megabytes with two decimals. ShowUnit appends the unit; AutoUnit picks B, KB, MB
    ''' or GB by size instead, so 16000 bytes read "15.63 KB".
    ''' </summary>
    Public Function Convert_MB(Bytes As Long, ShowUnit As Boolean, AutoUnit As Boolean) As String
        Dim Units() As String = {"B", "KB", "MB", "GB"}
        Dim Value As Double = Bytes
        Dim Unit As Integer = 0
        If AutoUnit Then
            Do While Math.Abs(Value) >= 1024 AndAlso Unit < Units.Length - 1
                Value /= 1024
                Unit += 1
            Loop
        Else
            Value /= 1048576
            Unit = 2
        End If
        Return Value.ToString("0.00") & If(ShowUnit, " " & Units(Unit), "")
    End Function

    ''' <summary>
    ''' NotifyIcon.Text refuses 64 characters or more, while the tray itself takes 127. The text
    ''' goes into the icon's private field and the shown icon is refreshed: UpdateIcon on
    ''' .NET Framework, UpdateSystray under Mono.
    ''' </summary>
    Public Sub SetNotifyIconText(Icon As NotifyIcon, Text As String)
        If Icon Is Nothing Then Exit Sub
        If Text Is Nothing Then Text = ""
        If Text.Length > 127 Then Text = Text.Substring(0, 127)
        Dim Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim T As Type = GetType(NotifyIcon)
        Dim TextField As FieldInfo = T.GetField("text", Hidden)
        If TextField Is Nothing Then
            Icon.Text = If(Text.Length > 63, Text.Substring(0, 63), Text)
            Exit Sub
        End If
        TextField.SetValue(Icon, Text)

        Dim Added As FieldInfo = If(T.GetField("added", Hidden), T.GetField("systray_active", Hidden))
        If Added Is Nothing OrElse CBool(Added.GetValue(Icon)) = False Then Exit Sub
        Dim UpdateIcon As MethodInfo = T.GetMethod("UpdateIcon", Hidden)
        If UpdateIcon IsNot Nothing Then
            UpdateIcon.Invoke(Icon, New Object() {True})
        Else
            Dim UpdateSystray As MethodInfo = T.GetMethod("UpdateSystray", Hidden)
            If UpdateSystray IsNot Nothing Then UpdateSystray.Invoke(Icon, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Restores a window from "X,Y,W,H,WindowState". An empty or broken value leaves the form as
    ''' designed. With KeepOnScreen the place is used only when it lies on a screen now present;
    ''' a minimized window comes back normal.
    ''' </summary>
    Public Sub SetWindowSize(Saved As String, Frm As Form, KeepOnScreen As Boolean)
        If Frm Is Nothing OrElse String.IsNullOrWhiteSpace(Saved) Then Exit Sub
        Dim Parts() As String = Saved.Split(","c)
        If Parts.Length < 4 Then Exit Sub
        Dim Values(3) As Integer
        For i As Integer = 0 To 3
            If Not Integer.TryParse(Parts(i).Trim, Values(i)) Then Exit Sub
        Next
        Dim Bounds As New Rectangle(Values(0), Values(1), Values(2), Values(3))
        If Bounds.Width <= 0 OrElse Bounds.Height <= 0 Then Exit Sub

        If KeepOnScreen AndAlso Not Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(Bounds)) Then
            Frm.Size = Bounds.Size
        Else
            Frm.StartPosition = FormStartPosition.Manual
            Frm.Bounds = Bounds
        End If

        Dim State As FormWindowState = FormWindowState.Normal
        If Parts.Length > 4 AndAlso [Enum].TryParse(Parts(4).Trim, True, State) AndAlso State = FormWindowState.Maximized Then
            Frm.WindowState = FormWindowState.Maximized
        Else
            Frm.WindowState = FormWindowState.Normal
        End If
    End Sub

    ''' <summary>
    ''' MD5 of the stream's contents from its start, as lowercase hex.
    ''' </summary>
    Public Function GetMD5FileHash(Stream As IO.FileStream) As String
        Using Hasher As MD5 = MD5.Create()
            Stream.Position = 0
            Return BitConverter.ToString(Hasher.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant
        End Using
    End Function

    Public Function EscapeDataString(Text As String) As String
        Return Uri.EscapeDataString(Text)
    End Function

End Module
