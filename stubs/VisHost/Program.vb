' Stand-in for TsVisHost.exe, the host of Winamp vis plugins: it cannot load a plugin (a Windows DLL), so it names the one module after the file and draws what the program writes into the shared memory.
Imports System.IO
Imports System.IO.MemoryMappedFiles

Module Program

    ' Layout of the shared memory, as ClsWinampVis writes it
    Private Const MemMagic As Integer = &H48565354
    Private Const OffMagic As Integer = 0
    Private Const OffSequence As Integer = 8
    Private Const OffQuit As Integer = 20
    Private Const OffPlaying As Integer = 24
    Private Const OffPositionMs As Integer = 28
    Private Const OffSpectrum As Integer = 32
    Private Const OffTitleLength As Integer = 32 + 576 * 2 + 576 * 2
    Private Const OffTitle As Integer = OffTitleLength + 4
    Private Const MaxTitleChars As Integer = 256
    Private Const MemSize As Integer = 4096

    ' Exit codes the program knows (ClsWinampVis.ExitText)
    Private Const ExitOk As Integer = 0
    Private Const ExitError As Integer = 1
    Private Const ExitNoPlugin As Integer = 2
    Private Const ExitNoModule As Integer = 3
    Private Const ExitNoMemory As Integer = 5

    <STAThread>
    Function Main(Args() As String) As Integer
        Dim Command As String = If(Args.Length > 0, Args(0).ToLowerInvariant, "")

        Select Case Command
            Case "/list"
                If Args.Length < 2 Then Return Usage()
                Return List(Args(1))
            Case "/config"
                ' The stand-in has no configurator
                Return ExitOk
            Case "/run"
                If Args.Length < 3 Then Return Usage()
                Return Run(Args)
            Case Else
                Return Usage()
        End Select
    End Function

    Private Function Usage() As Integer
        Console.Error.WriteLine("TsVisHost /list <dll> | /config <dll> <index> /ini <folder> | /run <dll> <index> /ini <folder> /parent <hwnd> /mem <file>")
        Return ExitError
    End Function

    Private Function CheckPlugin(Dll As String) As Integer
        ' A plugin is a Windows DLL, which starts with "MZ"
        Try
            Using Reader As New FileStream(Dll, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' Only the first two bytes are checked, so any Windows DLL or executable passes. A
                ' Winamp vis plugin is also expected to export winampVisGetHeader, which is never
                ' looked for here.
                If Reader.ReadByte() = AscW("M"c) AndAlso Reader.ReadByte() = AscW("Z"c) Then Return ExitOk
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return ExitError
        End Try

        Console.Error.WriteLine(Path.GetFileName(Dll) & " is not a DLL")
        Return ExitNoPlugin
    End Function

    Private Function List(Dll As String) As Integer
        Dim Result As Integer = CheckPlugin(Dll)
        If Result <> ExitOk Then Return Result

        Dim Name As String = Path.GetFileNameWithoutExtension(Dll)
        Console.WriteLine("HEADER" & vbTab & Name)
        ' Exactly one module, index 0, is always listed. A real vis plugin's header can return
        ' several modules from getModule, one per index, until it returns null.
        Console.WriteLine("MODULE" & vbTab & "0" & vbTab & Name)
        Return ExitOk
    End Function

    Private Function Run(Args() As String) As Integer
        Dim Dll As String = Args(1)
        Dim MemPath As String = ""

        For I As Integer = 3 To Args.Length - 2
            If Args(I).ToLowerInvariant = "/mem" Then MemPath = Args(I + 1)
        Next

        Dim Result As Integer = CheckPlugin(Dll)
        If Result <> ExitOk Then Return Result
        If Args(2) <> "0" Then Return ExitNoModule

        Dim Memory As MemoryMappedFile
        Dim View As MemoryMappedViewAccessor
        Try
            Dim MapFile As New FileStream(MemPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite Or FileShare.Delete)
            Memory = MemoryMappedFile.CreateFromFile(MapFile, Nothing, MemSize, MemoryMappedFileAccess.ReadWrite, HandleInheritability.None, False)
            View = Memory.CreateViewAccessor(0, MemSize)
        Catch ex As Exception
            Console.Error.WriteLine("shared memory: " & ex.Message)
            Return ExitNoMemory
        End Try

        Try
            If View.ReadInt32(OffMagic) <> MemMagic Then Return ExitNoMemory

            Application.EnableVisualStyles()
            Application.Run(New VisWindow(View, MemPath, Path.GetFileNameWithoutExtension(Dll)))
            Return ExitOk
        Finally
            View.Dispose()
            Memory.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Shows the spectrum and the title read from the shared memory, and closes when the program
    ''' sets the quit flag or its memory file is gone.
    ''' </summary>
    Private Class VisWindow
        Inherits Form

        Private ReadOnly View As MemoryMappedViewAccessor
        Private ReadOnly MemPath As String
        Private ReadOnly Spectrum((2 * 576) - 1) As Byte
        Private Title As String = ""
        Private Playing As Boolean
        Private PositionMs As Integer
        Private LastSequence As Integer = -1
        Private ReadOnly Poll As New Timer With {.Interval = 20}

        Public Sub New(View As MemoryMappedViewAccessor, MemPath As String, Name As String)
            Me.View = View
            Me.MemPath = MemPath
            Text = Name & " - TsVisHost"
            ClientSize = New Size(400, 200)
            BackColor = Color.Black
            DoubleBuffered = True
            AddHandler Poll.Tick, AddressOf Poll_Tick
            Poll.Start()
        End Sub

        Private Sub Poll_Tick(sender As Object, e As EventArgs)
            If View.ReadInt32(OffQuit) <> 0 OrElse Not File.Exists(MemPath) Then
                Poll.Stop()
                Close()
                Return
            End If

            Dim Sequence As Integer = View.ReadInt32(OffSequence)
            If Sequence = LastSequence Then Return
            LastSequence = Sequence

            View.ReadArray(OffSpectrum, Spectrum, 0, Spectrum.Length)
            Playing = View.ReadInt32(OffPlaying) <> 0
            PositionMs = View.ReadInt32(OffPositionMs)

            Dim Length As Integer = Math.Max(0, Math.Min(MaxTitleChars, View.ReadInt32(OffTitleLength)))
            Dim Chars(Length - 1) As Char
            If Length > 0 Then View.ReadArray(OffTitle, Chars, 0, Length)
            Title = New String(Chars)

            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' 72 bars of 8 bins each, the louder channel of the two
            Const Bars As Integer = 72
            Dim BarWidth As Single = CSng(ClientSize.Width) / Bars

            Using Brush As New SolidBrush(Color.LightGreen)
                For Bar As Integer = 0 To Bars - 1
                    Dim Value As Integer = 0
                    For Bin As Integer = Bar * 8 To Bar * 8 + 7
                        Value = Math.Max(Value, Math.Max(Spectrum(Bin), Spectrum(576 + Bin)))
                    Next
                    Dim Height As Single = Value / 255.0F * ClientSize.Height
                    If Height > 0 Then e.Graphics.FillRectangle(Brush, Bar * BarWidth, ClientSize.Height - Height, Math.Max(1.0F, BarWidth - 1), Height)
                Next
            End Using

            Dim Status As String = If(Playing, TimeSpan.FromMilliseconds(PositionMs).ToString("h\:mm\:ss"), "stopped")
            e.Graphics.DrawString(Title & vbCrLf & Status, Font, Brushes.White, 4, 4)
        End Sub

        Protected Overrides Sub Dispose(Disposing As Boolean)
            If Disposing Then Poll.Dispose()
            MyBase.Dispose(Disposing)
        End Sub
    End Class

End Module
