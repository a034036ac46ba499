' Shows the current station and title as painted text in a popup window near the taskbar, then
' fades it out. UpdateDeskBand stores the text and repaints PbTitle. The paint handler measures
' the text and resizes the form, and Resize then sizes PbTitle to match and repositions the window
' through UpdatePlace. The first Shown event hides the form and sets bLoaded, and UpdateDeskBand
' only shows the popup after that. TmrUpdate drives the fade, and ResetFadeout restores full
' opacity whenever new text arrives.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class FrmPopupWindow
	Private bLoaded As Boolean = False
	''' <summary>
	''' Counts timer ticks while the popup is visible, and ResetFadeout sets it back to 0.
	''' </summary>
	Private iShowTimer As Integer = 0
	Private LabelSize As SizeF
	Private ReadOnly TextFontLarge As New Font("Liberation Sans", 14, FontStyle.Bold)

	Private Enum QUERY_USER_NOTIFICATION_STATE
		QUNS_NOT_PRESENT = 1
		QUNS_BUSY = 2
		QUNS_RUNNING_D3D_FULL_SCREEN = 3
		QUNS_PRESENTATION_MODE = 4
		QUNS_ACCEPTS_NOTIFICATIONS = 5
		QUNS_QUIET_TIME = 6
		QUNS_APP = 7
	End Enum

	<DllImport("shell32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
	Private Shared Function SHQueryUserNotificationState(ByRef pquns As QUERY_USER_NOTIFICATION_STATE) As Long
	End Function

	Protected Overrides Sub WndProc(ByRef m As Message)
		' Each message goes to DarkMode.WndProc with the user's theme before the base form handles
		' it.
		DarkMode.WndProc(Me, m, GetUserTheme)
		MyBase.WndProc(m)
	End Sub

	Public Function IsFullScreen() As Boolean
		Dim state As Long
		SHQueryUserNotificationState(state)
		' States 2 to 4 (busy, Direct3D full screen, presentation mode) count as full screen, and
		' every other value, including an unchanged 0, does not.
		Return state > 1 And state < 5
	End Function

	Private Sub FrmPopupWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Text = My.Application.Info.Title
		PbTitle.Location = New Point(0, 0)
	End Sub

	Private _Title As String = ""
	Private _Station As String = ""
	Private _ShadowColor As New SolidBrush(Color.Gray)
	Private _TextColor As New SolidBrush(Color.Orange)
	Private _ShowShadow As Boolean = False
	Public WriteOnly Property ShowShadow As Boolean
		Set(value As Boolean)
			_ShowShadow = value
		End Set
	End Property
	Public WriteOnly Property SetShadowColor As Color
		Set(value As Color)
			_ShadowColor = New SolidBrush(value)
		End Set
	End Property
	Public WriteOnly Property SetTextColor As Color
		Set(value As Color)
			_TextColor = New SolidBrush(value)
		End Set
	End Property
	Public Sub UpdateDeskBand(Station As String, Title As String)
		_Station = Station
		_Title = Title
		' Refresh paints at once, so the form is resized to the new text before it is shown and
		' placed.
		PbTitle.Refresh()
		' Until the first Shown event has hidden the form, the text is only stored.
		If bLoaded Then
			ResetFadeout()
			' A full-screen app or the NotOnTop setting keeps the popup out of the topmost layer,
			' and TopMost is only assigned True when it is not already set.
			If IsFullScreen() OrElse CBool(UserSettings.GetValue("NotOnTop")) Then
				Me.TopMost = False
			ElseIf Not Me.TopMost Then
				Me.TopMost = True
			End If
			Me.Show()
			TmrUpdate.Start()
		End If
	End Sub
	Private Sub PbTitle_Paint(sender As Object, e As PaintEventArgs) Handles PbTitle.Paint
		Dim ArtistSong As String = _Station & ": " & _Title
		Dim g As Graphics = e.Graphics
		g.Clear(BackColor)
		LabelSize = g.MeasureString(ArtistSong, TextFontLarge)
		Dim x As Integer = 0
		If _ShowShadow Then
			x = 2
		End If
		' The client size is the measured text plus a 2-pixel margin, plus 2 more for the shadow
		' offset, so text measuring 200.4 by 22 with a shadow gives 204 by 26.
		ClientSize = New Size(CInt(LabelSize.Width + x + 2), CInt(LabelSize.Height + x + 2))
		If _ShowShadow Then
			' The shadow is drawn first, offset by 2 pixels, so the main text lands on top of it.
			g.DrawString(ArtistSong, TextFontLarge, _ShadowColor, x, x)
			LabelSize.Width -= 2
		End If
		g.DrawString(ArtistSong, TextFontLarge, _TextColor, 0, 0)
		g = Nothing
	End Sub

	Private Sub FrmPopupWindow_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
		If Not bLoaded Then
			Me.Hide()
			bLoaded = True
		End If
	End Sub

	Private Sub FrmPopupWindow_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
		UpdatePlace()
	End Sub

	Private Sub PbTitle_Click(sender As Object, e As EventArgs) Handles PbTitle.Click
		Me.Hide()
	End Sub

	Private Sub FrmPopupWindow_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
		' Keeps PbTitle covering the whole client area and re-places the window for its new size.
		PbTitle.Size = ClientSize
		UpdatePlace()
	End Sub

	Private Sub TmrUpdate_Tick(sender As Object, e As EventArgs) Handles TmrUpdate.Tick
		If Me.Visible Then
			iShowTimer += 1
			' Fading starts once iShowTimer reaches 100 ticks, and each later tick removes 0.02
			' opacity, so about fifty more ticks pass before the popup hides with its opacity
			' reset for next time.
			If iShowTimer / 10 >= 10 Then
				Me.Opacity -= 0.02
				If Me.Opacity <= 0.02 Then
					ResetFadeout()
					Me.Hide()
				End If
			End If
		End If
	End Sub

	Private Sub ResetFadeout()
		iShowTimer = 0
		Me.Opacity = 1
	End Sub

	Public Sub UpdatePlace()
		If Me.Visible Then
			Dim rect As New Rectangle
			' This gap is kept from the screen edges, and it is doubled to separate the popup from
			' FrmMain when FrmMain is visible.
			Dim ixoff As Short = 10
			TaskBar.GetPosition(rect, Me.Handle)
			Select Case TaskBar.GetLocation()
				Case TaskBar.GtLocation.Bottom
					' With a bottom taskbar the popup sits at the right edge and is stacked above
					' FrmMain if FrmMain shows, so a 1920 by 1040 working area, a 300 by 30 popup
					' and a hidden FrmMain give (1610, 1010).
					Me.Location = New Point(My.Computer.Screen.WorkingArea.Width - Me.Width - ixoff,
					   My.Computer.Screen.WorkingArea.Height - Me.Height - If(FrmMain.Visible, FrmMain.Height + 2 * ixoff, 0))
				Case TaskBar.GtLocation.Top
					' With a top taskbar, y starts below the rectangle filled by
					' TaskBar.GetPosition and is pushed further down by FrmMain's height plus 20
					' when FrmMain is visible.
					Me.Location = New Point(My.Computer.Screen.WorkingArea.Width - Me.Width - ixoff,
				   rect.Height + If(FrmMain.Visible, FrmMain.Height + 2 * ixoff, 0))
				Case TaskBar.GtLocation.Left
					' Left and right taskbars shift the popup horizontally past FrmMain instead,
					' keeping it 10 pixels above the bottom of the working area.
					Me.Location = New Point(rect.Width + If(FrmMain.Visible, FrmMain.Width + 2 * ixoff, 0),
					   My.Computer.Screen.WorkingArea.Height - Me.Height - ixoff)
				Case TaskBar.GtLocation.Right
					Me.Location = New Point(My.Computer.Screen.WorkingArea.Width - Me.Width - If(FrmMain.Visible, FrmMain.Width + 2 * ixoff, 0),
					   My.Computer.Screen.WorkingArea.Height - Me.Height - ixoff)
			End Select
			' The region is rebuilt on every placement because the client rectangle may have
			' changed size.
			Me.Region = New Region(RoundedRectangle(Me.ClientRectangle, 20))
		End If
	End Sub
End Class
