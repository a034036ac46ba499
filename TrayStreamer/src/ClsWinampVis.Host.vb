Imports System.IO.MemoryMappedFiles

Partial Public Class ClsWinampVis

    ' The version of the shared memory layout
    Private Const MemVersion As Integer = 1
    ' Feed interval in milliseconds, about 50 frames per second
    Private Const FeedInterval As Integer = 20

    ''' <summary>
    ''' Starts the vis module in the VisHost child process, drawing into the Parent window. A
    ''' running vis is stopped first. Returns False when the host could not be started.
    ''' </summary>
    Public Function Start(Vis As VisModule, Parent As IntPtr) As Boolean
        [Stop]()
        If Vis Is Nothing OrElse Disposed OrElse HostAvailable = False Then Return False

        CheckHostFolder()
        ' Stop has set the flag; from here on an exit of the host is unexpected again.
        StoppingOnPurpose = False

        ' The shared memory is a mapped file in the temp folder: a named map is only seen by
        ' other processes on Windows, a mapped file on every system. The file is deleted when
        ' the map is disposed.
        Dim MapPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "TsVisHost_" & Guid.NewGuid().ToString("N") & ".map")

        Try
            Dim MapFile As New System.IO.FileStream(MapPath, System.IO.FileMode.CreateNew, System.IO.FileAccess.ReadWrite,
                                                    System.IO.FileShare.ReadWrite Or System.IO.FileShare.Delete, 4096, System.IO.FileOptions.DeleteOnClose)
            MapFile.SetLength(MemSize)
            Memory = MemoryMappedFile.CreateFromFile(MapFile, Nothing, MemSize, MemoryMappedFileAccess.ReadWrite, System.IO.HandleInheritability.None, False)
            View = Memory.CreateViewAccessor(0, MemSize)

            ' The new memory holds no title yet, so the next Feed writes it
            LastTitle = Nothing
            View.Write(OffVersion, MemVersion)
            View.Write(OffQuit, 0)
            Feed()
            ' The magic is written last: it tells the vis that the memory is ready
            View.Write(OffMagic, MemMagic)

            Dim Info As New ProcessStartInfo(HostPath) With {
                .UseShellExecute = False,
                .WorkingDirectory = If(String.IsNullOrEmpty(Vis.WorkFolder), System.IO.Path.GetDirectoryName(Vis.DllPath), Vis.WorkFolder)
            }
            Info.ArgumentList.Add("/run")
            Info.ArgumentList.Add(Vis.DllPath)
            Info.ArgumentList.Add(Vis.Index.ToString)
            Info.ArgumentList.Add("/ini")
            Info.ArgumentList.Add(If(String.IsNullOrEmpty(Vis.IniFolder), PluginFolder, Vis.IniFolder))
            Info.ArgumentList.Add("/parent")
            Info.ArgumentList.Add(Parent.ToInt64.ToString)
            Info.ArgumentList.Add("/mem")
            Info.ArgumentList.Add(MapPath)

            ' The handler is added before the start, so even an instant exit reaches Host_Exited
            Dim Child As New Process With {.StartInfo = Info, .EnableRaisingEvents = True}
            AddHandler Child.Exited, AddressOf Host_Exited
            Host = Child
            _Current = Vis
            LastParent = Parent
            Child.Start()

            FeedTimer = New Timer With {.Interval = FeedInterval}
            FeedTimer.Start()

            Logging.WriteLine("ClsWinampVis: started " & Vis.DisplayName)
            Return True
        Catch ex As Exception
            Logging.WriteLine("ClsWinampVis::Start(" & Vis.DisplayName & "): " & ex.Message)
            [Stop]()
            Return False
        End Try
    End Function

End Class
