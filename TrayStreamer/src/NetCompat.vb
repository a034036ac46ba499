Imports System.Net.Http
Imports System.Net.Security
Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>
''' The few .NET 5 calls that the program makes and that .NET Framework 4.8 (Mono) lacks, each
''' mapped onto the Framework's own API with the same meaning.
''' </summary>
Module NetCompat

    <Extension>
    Public Function Send(Client As HttpClient, Request As HttpRequestMessage, Token As CancellationToken) As HttpResponseMessage
        Return Client.SendAsync(Request, HttpCompletionOption.ResponseContentRead, Token).GetAwaiter().GetResult()
    End Function

    <Extension>
    Public Function Send(Client As HttpClient, Request As HttpRequestMessage, Completion As HttpCompletionOption, Token As CancellationToken) As HttpResponseMessage
        Return Client.SendAsync(Request, Completion, Token).GetAwaiter().GetResult()
    End Function

    <Extension>
    Public Function ReadAsStream(Content As HttpContent, Token As CancellationToken) As IO.Stream
        Token.ThrowIfCancellationRequested()
        Return Content.ReadAsStreamAsync().GetAwaiter().GetResult()
    End Function

    <Extension>
    Public Function Contains(Text As String, Value As String, Comparison As StringComparison) As Boolean
        Return Text.IndexOf(Value, Comparison) >= 0
    End Function

    <Extension>
    Public Function Split(Text As String, Separator As Char, Options As StringSplitOptions) As String()
        Return Text.Split({Separator}, Options)
    End Function

    <Extension>
    Public Sub AddOrUpdate(Of TKey As Class, TValue As Class)(Table As ConditionalWeakTable(Of TKey, TValue), Key As TKey, Value As TValue)
        SyncLock Table
            Table.Remove(Key)
            Table.Add(Key, Value)
        End SyncLock
    End Sub

    ''' <summary>ProcessStartInfo.ArgumentList: each added argument is quoted into Arguments.</summary>
    <Extension>
    Public Function ArgumentList(Info As ProcessStartInfo) As ProcessArguments
        Return New ProcessArguments(Info)
    End Function

    Public Class ProcessArguments
        Private ReadOnly Info As ProcessStartInfo

        Public Sub New(Info As ProcessStartInfo)
            Me.Info = Info
        End Sub

        Public Sub Add(Argument As String)
            Dim Quoted As String = If(Argument, "")
            If Quoted.Length = 0 OrElse Quoted.IndexOfAny({" "c, ControlChars.Tab, """"c}) >= 0 Then
                Quoted = """" & Quoted.Replace("""", "\""") & """"
            End If
            Info.Arguments = If(String.IsNullOrEmpty(Info.Arguments), Quoted, Info.Arguments & " " & Quoted)
        End Sub
    End Class

End Module

''' <summary>
''' The .NET 5 SocketsHttpHandler on the Framework's HttpClientHandler. Like .NET 5, it checks
''' server certificates on its own, apart from the process-wide callback that
''' modUpdate.Http_Request installs for the program's own server.
''' </summary>
Public Class SocketsHttpHandler
    Inherits HttpClientHandler

    ''' <summary>Kept for the callers; their own cancellation tokens bound each request.</summary>
    Public Property ConnectTimeout As TimeSpan = Timeout.InfiniteTimeSpan

    Public Sub New()
        ServerCertificateCustomValidationCallback = Function(Message, Certificate, Chain, Errors) Errors = SslPolicyErrors.None
    End Sub

End Class
