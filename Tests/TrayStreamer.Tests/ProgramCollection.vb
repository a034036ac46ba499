Imports System.Reflection

''' <summary>
''' Every test class runs in this one collection, since they share the program's main window
''' (My.Forms.FrmMain) and its modules.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramWindow)
End Class

''' <summary>
''' After the last test, while the display is still there, disposes the main window and every tray
''' icon that still shows a balloon (My.Forms keeps a main window per thread). Left to the
''' finalizer, a balloon would be closed on a display already gone and the run would not end.
''' </summary>
Public Class ProgramWindow
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Tray_Streamer.My.MyProject.Forms.FrmMain = Nothing
        Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        For Each Balloon As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.GetType().Name = "BalloonWindow").ToList()
            Dim IconWindow As Control = Control.FromHandle(CType(Balloon.GetType().GetField("owner", Hidden).GetValue(Balloon), IntPtr))
            If IconWindow IsNot Nothing Then CType(IconWindow.GetType().GetField("owner", Hidden).GetValue(IconWindow), NotifyIcon).Dispose()
        Next
    End Sub
End Class
