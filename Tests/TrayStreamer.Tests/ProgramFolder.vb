Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Tray_Streamer

''' <summary>
''' A program folder of a test's own. Under Mono Application.StartupPath is the folder of the first
''' command-line argument, so that argument points at a temporary folder, and the test starts as a
''' new start of the program: no database or settings loaded (or, with CreateDatabases, the fresh
''' ones ts_db makes there). Dispose brings back the argument, databases and settings of before and
''' deletes the folder.
''' </summary>
Public NotInheritable Class ProgramFolder
    Implements IDisposable

    <DllImport("__Internal", CharSet:=CharSet.Ansi)>
    Private Shared Function mono_runtime_set_main_args(Argc As Integer, Argv As String()) As Integer
    End Function

    Public ReadOnly Folder As String
    ''' <summary>Tries to delete the folder this often, 50 ms apart, as background writes of the program may still be finishing.</summary>
    Public Property DeleteAttempts As Integer = 1
    Private ReadOnly OldArgs As String() = Environment.GetCommandLineArgs()
    Private ReadOnly OldDatabases As Sqlite_in() = {modTS.dbdata, modTS.dbuser}
    Private ReadOnly OldSettings As ClsMySettings() = {modTS.ProgSettings, modTS.UserSettings}

    Public Sub New(FolderPrefix As String, Optional CreateDatabases As Boolean = False)
        Folder = Path.Combine(Path.GetTempPath(), FolderPrefix & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim Args As String() = CType(OldArgs.Clone(), String())
        Args(0) = Path.Combine(Folder, "TrayStreamer.exe")
        mono_runtime_set_main_args(Args.Length, Args)
        If Application.StartupPath <> Folder Then
            mono_runtime_set_main_args(OldArgs.Length, OldArgs)
            Throw New InvalidOperationException("The program folder could not be moved to " & Folder)
        End If
        Restart()
        If CreateDatabases Then Assert.True(ts_db.CheckDbOnStartup())
    End Sub

    ''' <summary>What a new start of the program holds: no database or settings loaded.</summary>
    Public Shared Sub Restart()
        modTS.dbdata = Nothing
        modTS.dbuser = Nothing
        modTS.ProgSettings = Nothing
        modTS.UserSettings = Nothing
        modTS.DbDataNew = False
        modTS.DbUserNew = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mono_runtime_set_main_args(OldArgs.Length, OldArgs)
        SQLiteConnection.ClearAllPools()
        For Attempt As Integer = 1 To DeleteAttempts
            Try
                If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
            Catch
            End Try
            If Attempt < DeleteAttempts Then Thread.Sleep(50)
        Next
        modTS.dbdata = OldDatabases(0)
        modTS.dbuser = OldDatabases(1)
        modTS.ProgSettings = OldSettings(0)
        modTS.UserSettings = OldSettings(1)
    End Sub

End Class

''' <summary>What the tests of the program's windows share: the main window, the message loop, message boxes and private members.</summary>
Public Module ProgramTestHelpers

    ''' <summary>The program's main window (its default form instance).</summary>
    Public ReadOnly Property Main As FrmMain
        Get
            Return Tray_Streamer.My.MyProject.Forms.FrmMain
        End Get
    End Property

    ''' <summary>Runs the message loop (and the poll of Poll's timer) until Done or the time is up.</summary>
    Public Function WaitFor(Done As Func(Of Boolean), Optional Milliseconds As Integer = 15000, Optional Poll As ClsStreamPlayer = Nothing) As Boolean
        Dim Watch = Stopwatch.StartNew
        While Not Done() AndAlso Watch.ElapsedMilliseconds < Milliseconds
            Application.DoEvents()
            Poll?.Poll()
            Thread.Sleep(20)
        End While
        Return Done()
    End Function

    ''' <summary>The text of a message box of the program, Nothing for any other form.</summary>
    Public Function MessageBoxText(Frm As Form) As String
        Dim TextField = Frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(TextField Is Nothing, Nothing, CStr(TextField.GetValue(Frm)))
    End Function

    ''' <summary>
    ''' Runs Work while every message box it opens is answered with Reply. Returns their texts.
    ''' </summary>
    Public Function AnsweringMessageBoxes(Reply As DialogResult, Work As Action) As List(Of String)
        Dim Texts As New List(Of String)
        Using Tick As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler Tick.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        Dim Text As String = MessageBoxText(Box)
                        If Text Is Nothing OrElse Not Box.Visible Then Continue For
                        Texts.Add(Text)
                        Box.DialogResult = Reply
                    Next
                End Sub
            Tick.Start()
            Work()
        End Using
        Return Texts
    End Function

    ''' <summary>Calls a member of a form, private or not, as its event or caller would.</summary>
    Public Function CallPrivate(Target As Object, Name As String, ParamArray Args As Object()) As Object
        Return Target.GetType().GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).Invoke(Target, Args)
    End Function

    ''' <summary>The value of a private field.</summary>
    Public Function PrivateField(Of T)(Owner As Object, Name As String) As T
        Return DirectCast(Owner.GetType().GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Owner), T)
    End Function

    ''' <summary>One row of values, as Sqlite_in.Insert takes them.</summary>
    Public Function Row(ParamArray Values As String()) As Dictionary(Of Integer, List(Of String))
        Return New Dictionary(Of Integer, List(Of String)) From {{0, Values.ToList()}}
    End Function

    ''' <summary>The number of rows of Table, which may end in a WHERE clause.</summary>
    Public Function Count(Db As Sqlite_in, Table As String) As Long
        Return CLng(Db.GetValue("SELECT count(*) FROM " & Table, Nothing))
    End Function

    ''' <summary>A favourite of the user database; returns its station id (minus the link id).</summary>
    Public Function AddFavorite(Name As String, Url As String) As Integer
        Dim FavId = modTS.dbuser.Insert("tblFavoritesStations", "'StationName','sUrl','StationType','PlayTime'", Row(Name, Url, "0", "0"), Nothing)
        Dim LinkId = modTS.dbuser.Insert("tblFavoritesLink", "'FavId','InsertTime'", Row(FavId.ToString, "1"), Nothing)
        Return -LinkId
    End Function

    ''' <summary>A 127.0.0.1 port that nothing listens on: a proxy there makes requests fail without leaving the machine.</summary>
    Public Function ClosedPort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return Port
    End Function

End Module

''' <summary>
''' The desktop opener: an xdg-open script first on PATH, in a folder of its own, that notes what
''' it was asked to open. Dispose brings back the PATH of before.
''' </summary>
Public NotInheritable Class DesktopOpener
    Implements IDisposable

    Private ReadOnly Bin As String = Path.Combine(Path.GetTempPath(), "ts_opener_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Log As String = Path.Combine(Bin, "opened.txt")
    Private ReadOnly OldPath As String = Environment.GetEnvironmentVariable("PATH")

    Public Sub New()
        Directory.CreateDirectory(Bin)
        File.WriteAllText(Path.Combine(Bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & Log & "'" & vbLf)
        Process.Start("chmod", "+x '" & Path.Combine(Bin, "xdg-open") & "'").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Bin & ":" & OldPath)
    End Sub

    ''' <summary>What it was asked to open so far.</summary>
    Public Function Opened() As String()
        Return If(File.Exists(Log), File.ReadAllLines(Log), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PATH", OldPath)
        Directory.Delete(Bin, True)
    End Sub

End Class
