' Shows a small popup with the station and title text near the taskbar, then fades it out.
' UpdateDeskBand stores the text, and Remeasure sizes the client area to the measured string.
' Showing the form raises VisibleChanged, which calls UpdatePlace to position it inside the
' screen's working area, clear of FrmMain when that is visible, and to clip it to rounded corners.
' TmrUpdate holds full opacity for a set number of ticks, then lowers Opacity until it hides the
' form. The first Shown event hides the form, and UpdateDeskBand only shows it after that has
' happened.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

Public Class FrmPopupWindow
    'shows an "Always on Top" notification window
    Private Enum QUERY_USER_NOTIFICATION_STATE
        ''' <summary>
        ''' Values follow the Windows shell's QUERY_USER_NOTIFICATION_STATE numbering, so they must
        ''' not be renumbered.
        ''' </summary>
        QUNS_NOT_PRESENT = 1
        QUNS_BUSY = 2
        QUNS_RUNNING_D3D_FULL_SCREEN = 3
        QUNS_PRESENTATION_MODE = 4
        QUNS_ACCEPTS_NOTIFICATIONS = 5
        QUNS_QUIET_TIME = 6
        QUNS_APP = 7
    End Enum
    ''' <summary>
    ''' Returns an HRESULT, where a negative value means the query failed and the state is not
    ''' valid.
    ''' </summary>
    <DllImport("shell32.dll")>
    Private Shared Function SHQueryUserNotificationState(ByRef pquns As QUERY_USER_NOTIFICATION_STATE) As Integer
    End Function

    ''' <summary>
    ''' Counted in TmrUpdate ticks, not milliseconds, so the real delay depends on the timer's
    ''' interval.
    ''' </summary>
    Private Const TicksBeforeFade As Integer = 100
    ''' <summary>
    ''' Opacity starts at 1 and the fade stops once the next value would be at or below 0.02, which
    ''' is roughly 49 fade ticks after the hold ends.
    ''' </summary>
    Private Const FadeStep As Double = 0.02
    Private ReadOnly TextFontLarge As New Font("Liberation Sans", 14, FontStyle.Bold)
    ''' <summary>
    ''' Read once when the form is constructed, so a theme change only affects later instances.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme() 'local value for efficiency
    ''' <summary>
    ''' Stays False until the first Shown event hides the form, and until then UpdateDeskBand stores
    ''' and measures text without showing anything.
    ''' </summary>
    Private bLoaded As Boolean = False
    Private iShowTimer As Integer = 0
    Private _Title As String = ""
    Private _Station As String = ""
    Private _ShowShadow As Boolean = False
    Private _ShadowColor As New SolidBrush(Color.Gray)
    Private _TextColor As New SolidBrush(Color.Orange)
    Private DesiredSize As Size = Size.Empty
    ''' <summary>
    ''' Busy, presentation mode and Direct3D full screen count as full screen, while any failure or
    ''' exception gives False.
    ''' </summary>
    Public Shared Function IsFullScreen() As Boolean
        Try
            Dim state As QUERY_USER_NOTIFICATION_STATE
            If SHQueryUserNotificationState(state) < 0 Then Return False
            Return state = QUERY_USER_NOTIFICATION_STATE.QUNS_BUSY OrElse
                   state = QUERY_USER_NOTIFICATION_STATE.QUNS_PRESENTATION_MODE OrElse
                   state = QUERY_USER_NOTIFICATION_STATE.QUNS_RUNNING_D3D_FULL_SCREEN
        Catch ex As Exception
            Return False
        End Try
    End Function
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The DarkMode handler sees each message before the base form processes it.
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    <System.ComponentModel.DefaultValue(GetType(Boolean), "False")>
    Public WriteOnly Property ShowShadow As Boolean
        Set(value As Boolean)
            ' Skips remeasuring when the value is unchanged, because the shadow adds 2 pixels to
            ' each dimension.
            If _ShowShadow = value Then Return
            _ShowShadow = value
            Remeasure()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(Color), "Gray")>
    Public WriteOnly Property SetShadowColor As Color
        Set(value As Color)
            ' The new brush is installed before the old one is disposed, so a paint never runs
            ' with a disposed brush.
            Dim pTmp As SolidBrush = _ShadowColor
            _ShadowColor = New SolidBrush(value)
            pTmp?.Dispose()
            PbTitle.Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(Color), "Orange")>
    Public WriteOnly Property SetTextColor As Color
        Set(value As Color)
            Dim pTmp As SolidBrush = _TextColor
            _TextColor = New SolidBrush(value)
            pTmp?.Dispose()
            PbTitle.Invalidate()
        End Set
    End Property

    Private Sub FrmPopupWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = My.Application.Info.Title
        PbTitle.Location = New Point(0, 0)
        DoubleBuffered = True
    End Sub

    Private Sub FrmPopupWindow_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If Not bLoaded Then
            Hide()
            bLoaded = True
        End If
    End Sub

    Private Sub FrmPopupWindow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        TmrUpdate.Stop()
        _ShadowColor?.Dispose()
        _TextColor?.Dispose()
        TextFontLarge?.Dispose()
        Region?.Dispose()
    End Sub

    Private Sub FrmPopupWindow_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Visible Then
            UpdatePlace()
        Else
            TmrUpdate.Stop()
        End If
    End Sub

    Private Sub FrmPopupWindow_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' The picture box covers the whole client area, and the popup is placed again because a
        ' new size changes its anchored location and its corner region.
        PbTitle.Size = ClientSize
        UpdatePlace()
    End Sub

    Private Sub PbTitle_Click(sender As Object, e As EventArgs) Handles PbTitle.Click
        Hide()
    End Sub

    Public Sub UpdateDeskBand(Station As String, Title As String)
        ' A null argument becomes an empty string, which LabelText relies on when it checks
        ' Length.
        _Station = If(Station, "")
        _Title = If(Title, "")
        Remeasure()
        If bLoaded Then
            ResetFadeout()
            ' When a full-screen app is running or the NotOnTop setting is true, the popup is
            ' shown without staying on top.
            If IsFullScreen() OrElse UserSettings.GetBoolean("NotOnTop", False) Then
                TopMost = False 'pause OnTop if a setting file entry exists
            ElseIf Not TopMost Then
                TopMost = True 'just in case...
            End If
            ' Show comes before starting the timer, because the Tick handler stops itself whenever
            ' the form is not visible.
            Show()
            TmrUpdate.Start()
        End If
    End Sub

    Private Sub Remeasure()
        Try
            Dim S As String = LabelText()
            Dim offset = If(_ShowShadow, 2, 0)
            Using g = CreateGraphics()
                Dim sz = g.MeasureString(S, TextFontLarge)
                ' For example, a measured size of 123.4 by 22.1 with the shadow on gives 124+2+2
                ' by 23+2+2, which is 128 by 27.
                DesiredSize = New Size(CInt(Math.Ceiling(sz.Width)) + offset + 2, CInt(Math.Ceiling(sz.Height)) + offset + 2)
            End Using
            ' The size is only assigned when it differs, which avoids an extra Resize and another
            ' UpdatePlace.
            If ClientSize <> DesiredSize Then ClientSize = DesiredSize
            PbTitle.Invalidate()
        Catch ex As Exception
            ' Allow to continue if failed
        End Try
    End Sub

    Private Sub PbTitle_Paint(sender As Object, e As PaintEventArgs) Handles PbTitle.Paint
        Dim S As String = LabelText()
        With e.Graphics
            .Clear(BackColor)
            .TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            ' The shadow is drawn first at an offset of 2, so the main text is painted over it.
            If _ShowShadow Then .DrawString(S, TextFontLarge, _ShadowColor, 2, 2)
            .DrawString(S, TextFontLarge, _TextColor, 0, 0)
        End With
    End Sub

    Private Function LabelText() As String
        ' For example, "" and "Song" give "Song", while "Radio" and "Song" give "Radio: Song".
        If _Station.Length = 0 Then
            Return _Title
        ElseIf _Title.Length = 0 Then
            Return _Station
        Else
            Return _Station & ": " & _Title
        End If
    End Function

    Private Sub TmrUpdate_Tick(sender As Object, e As EventArgs) Handles TmrUpdate.Tick
        If Not Visible Then
            TmrUpdate.Stop() 'pause the timer - nothing to do here
            Exit Sub
        End If
        iShowTimer += 1
        If iShowTimer < TicksBeforeFade Then Exit Sub  'not time for fade-out yet...
        'start fade-out
        Dim newOpacity = Opacity - FadeStep
        ' ResetFadeout runs before Hide, so the next show starts opaque with a fresh tick count.
        If newOpacity <= FadeStep Then 'fade-out complete, reset for next use
            ResetFadeout()
            Hide() 'hide form - timer will be paused in Visible.Changed()
        Else
            Opacity = newOpacity
        End If
    End Sub

    Private Sub ResetFadeout()
        iShowTimer = 0
        Opacity = 1
    End Sub

    Public Sub UpdatePlace() 'place the popup, clear of the taskbar
        ' Placement needs the window handle and the current size, so it only runs while the form
        ' is shown.
        If Not Visible Then Exit Sub
        Try
            Dim tBarRect As New Rectangle
            Dim iPadding As Integer = 10
            TaskBar.GetPosition(tBarRect, Handle)
            Dim curScreen = Screen.FromHandle(Handle)
            Dim workArea = curScreen.WorkingArea
            Select Case TaskBar.GetLocation()
                Case TaskBar.GtLocation.Bottom
                    ' For example, with the working area bottom at 1040, a height of 27 and a
                    ' visible FrmMain 100 high, y is 1040-27-120, which is 893.
                    Location = New Point(workArea.Right - Width - iPadding, workArea.Bottom - Height - If(FrmMain.Visible, FrmMain.Height + 2 * iPadding, 0))
                Case TaskBar.GtLocation.Top
                    Location = New Point(workArea.Right - Width - iPadding, workArea.Top + iPadding + If(FrmMain.Visible, FrmMain.Height + iPadding, 0))
                Case TaskBar.GtLocation.Left
                    Location = New Point(workArea.Left + iPadding + If(FrmMain.Visible, FrmMain.Width + iPadding, 0), workArea.Bottom - Height - iPadding)
                Case TaskBar.GtLocation.Right
                    Location = New Point(workArea.Right - Width - iPadding - If(FrmMain.Visible, FrmMain.Width + iPadding, 0), workArea.Bottom - Height - iPadding)
            End Select
            ' The region is rebuilt on each placement because ClientRectangle may have changed
            ' since the last one.
            ApplyRoundedCorners()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ApplyRoundedCorners()
        Dim oldRegion = Region
        Try
            ' Dispose path after region is created
            Using path As GraphicsPath = RoundedRectangle(ClientRectangle, 20)
                Region = New Region(path)
            End Using
            ' The old region is disposed only after the new one is assigned, so the form never
            ' holds a disposed region.
            oldRegion?.Dispose()
        Catch ex As Exception
            ' Allow to continue on failure.
        End Try
    End Sub
End Class
