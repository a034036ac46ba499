Option Strict On

Imports System.Runtime.InteropServices

Partial Public Class TaskBarProgressWrapper

    ''' <summary>
    ''' The shell's TaskbarList coclass; New creates the COM object that implements ITaskbarList3.
    ''' </summary>
    <ComImport(), Guid("56FDF344-FD6D-11d0-958A-006097C9A090"), ClassInterface(ClassInterfaceType.None)>
    Private Class TaskbarInstance
    End Class

End Class
