''' <summary>
''' Finds the taskbar in two ways. GetPosition asks the shell for the taskbar rectangle through
''' SHAppBarMessage. GetLocation infers the screen edge by comparing the primary screen's bounds
''' with its working area. Both swallow exceptions: GetPosition then leaves the caller's rectangle
''' unchanged, and GetLocation returns Top.
''' </summary>
Public Class TaskBar
    Private Structure APPBARDATA
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
    Public Enum GtLocation
        Top = 0
        Bottom = 1
        Left = 2
        Right = 3
    End Enum
    Private Const ABM_GETTASKBARPOS As Integer = 5
    Private Const ABM_GETSTATE As Integer = 4
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Int32, ByRef pData As APPBARDATA) As Int32

    Public Shared Sub GetPosition(ByRef CoordinateRectangle As Rectangle, hwnd As IntPtr)
        Try
            Dim pData = New APPBARDATA()
            ' The shell expects cbSize to hold the marshalled size of the structure.
            pData.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(pData)
            pData.hwnd = hwnd
            SHAppBarMessage(ABM_GETTASKBARPOS, pData)
            ' The shell gives edges, which are turned into a size. For example, Left 0, Right
            ' 1920, Top 1040 and Bottom 1080 give a 1920 by 40 rectangle at (0, 1040).
            CoordinateRectangle = New Rectangle(pData.rc.Left, pData.rc.Top, pData.rc.Right - pData.rc.Left, pData.rc.Bottom - pData.rc.Top)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function GetLocation() As GtLocation
        Dim res As GtLocation = GtLocation.Top
        Try
            Dim ScreenBounds As Rectangle = My.Computer.Screen.Bounds
            Dim WorkingArea As Rectangle = My.Computer.Screen.WorkingArea
            ' A shorter working area means a horizontal bar. With a 1080-high screen and a working
            ' area at Y 40, the bar is at the top; at Y 0 it is at the bottom.
            If (WorkingArea.Height < ScreenBounds.Height) And WorkingArea.Y > 0 Then
                res = GtLocation.Top
            ElseIf (WorkingArea.Height < ScreenBounds.Height) And WorkingArea.Y = 0 Then
                res = GtLocation.Bottom
            ElseIf (WorkingArea.Width < ScreenBounds.Width) And WorkingArea.X > 0 Then
                res = GtLocation.Left
            ElseIf (WorkingArea.Width < ScreenBounds.Width) And WorkingArea.X = 0 Then
                res = GtLocation.Right
            End If
        Catch ex As Exception
        End Try
        Return res
    End Function
End Class
