''' <summary>
''' Every test class runs in this one collection, since they share the program's one main window
''' (My.Forms.FrmMain) and its modules.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramWindow)
End Class

''' <summary>
''' Disposes the main window with its tray icon after the last test, while the display is still
''' there; left to the finalizer, the tray icon's balloon would be closed on a display already gone.
''' </summary>
Public Class ProgramWindow
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Tray_Streamer.My.MyProject.Forms.FrmMain = Nothing
    End Sub
End Class
