''' <summary>
''' Shows a radio station's name, type, play time, website and location as value labels, each under
''' a header label, stacked in one column. Every property setter writes its text and then calls
''' AdjustLabels, which re-stacks all labels from the top. A value that wraps onto more lines
''' therefore pushes the labels below it down, and resizing the control re-stacks them the same way.
''' The website label opens its text in a browser when it is an http or https address, and it turns
''' bold while the pointer is over it.
''' </summary>
Public Class UcInfoPane
	Public WriteOnly Property Stationname As String
		Set(value As String)
			LblStationName.Text = value
			AdjustLabels()
		End Set

	End Property
	Public WriteOnly Property Stationtype As String
		Set(value As String)
			LblStationType.Text = value
			AdjustLabels()
		End Set
	End Property
	Public WriteOnly Property Playtime As String
		Set(value As String)
			LblPlayTime.Text = value
			AdjustLabels()
		End Set
	End Property
	Public WriteOnly Property Website As String
		Set(value As String)
			LblWebUrl.Text = value
			AdjustLabels()
		End Set
	End Property
	Public WriteOnly Property StationLocation As String
		Set(value As String)
			lblLocation.Text = value
			AdjustLabels()
		End Set
	End Property
	Public WriteOnly Property BoldHeaders As Boolean
		Set(value As Boolean)
			If value = True Then
				Label1.Font = New Font(Label1.Font, FontStyle.Bold)
				Label2.Font = New Font(Label2.Font, FontStyle.Bold)
				Label3.Font = New Font(Label3.Font, FontStyle.Bold)
				Label4.Font = New Font(Label4.Font, FontStyle.Bold)
				Label5.Font = New Font(Label1.Font, FontStyle.Bold)
			Else
				Label1.Font = New Font(Label1.Font, FontStyle.Regular)
				Label2.Font = New Font(Label2.Font, FontStyle.Regular)
				Label3.Font = New Font(Label3.Font, FontStyle.Regular)
				Label4.Font = New Font(Label4.Font, FontStyle.Regular)
				Label5.Font = New Font(Label1.Font, FontStyle.Regular)
			End If
		End Set
	End Property
	Private Sub UcInfoPane_Load(sender As Object, e As EventArgs) Handles Me.Load
		ClearLabels()
	End Sub
	''' <summary>
	''' Empties only the value labels and does not re-stack them, so the old positions stay until
	''' the next setter call or resize.
	''' </summary>
	Public Sub ClearLabels()
		lblLocation.Text = ""
		LblPlayTime.Text = ""
		LblStationName.Text = ""
		LblStationType.Text = ""
		LblWebUrl.Text = ""
	End Sub
	Private Sub UcInfoPane_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
		AdjustLabels()
	End Sub
	''' <summary>
	''' Each label's Y comes from the bottom of the label above plus 5 pixels, so these steps must
	''' run top to bottom. Widths are capped first so that heights already reflect any wrapping. For
	''' example, if Label1 is 15 pixels tall, LblStationName starts at Y = 13 + 15 + 5 = 33.
	''' </summary>
	Private Sub AdjustLabels()
		Label1.Location = New Point(13, 13)
		' Subtracting twice the 13-pixel top offset leaves a 13-pixel margin on each side, so a
		' client width of 300 gives 274. A height of 0 leaves the height unlimited.
		LblStationName.MaximumSize = New Size(Me.ClientSize.Width - (Label1.Location.Y * 2), 0)
		LblStationType.MaximumSize = LblStationName.MaximumSize
		LblPlayTime.MaximumSize = LblStationName.MaximumSize
		LblWebUrl.MaximumSize = LblStationName.MaximumSize
		lblLocation.MaximumSize = LblStationName.MaximumSize

		LblStationName.Location = New Point(Label1.Location.X, Label1.Location.Y + Label1.Height + 5)

		Label2.Location = New Point(LblStationName.Location.X, LblStationName.Location.Y + LblStationName.Height + 5)
		LblStationType.Location = New Point(Label2.Location.X, Label2.Location.Y + Label2.Height + 5)

		Label3.Location = New Point(LblStationType.Location.X, LblStationType.Location.Y + LblStationType.Height + 5)
		LblPlayTime.Location = New Point(Label3.Location.X, Label3.Location.Y + Label3.Height + 5)

		Label4.Location = New Point(LblPlayTime.Location.X, LblPlayTime.Location.Y + LblPlayTime.Height + 5)
		LblWebUrl.Location = New Point(Label4.Location.X, Label4.Location.Y + Label4.Height + 5)

		Label5.Location = New Point(LblWebUrl.Location.X, LblWebUrl.Location.Y + LblWebUrl.Height + 5)
		lblLocation.Location = New Point(Label5.Location.X, Label5.Location.Y + Label5.Height + 5)
	End Sub

	Private Sub LblWebUrl_Click(sender As Object, e As EventArgs) Handles LblWebUrl.Click
		' Only absolute http or https addresses are opened. Clicking empty or other text does
		' nothing.
		' Mono's shell open never reaches the desktop opener, so on Unix xdg-open is started itself.
		If IsRealUrl(LblWebUrl.Text) = True Then
			' The address is quoted so xdg-open receives it as a single argument. On other
			' platforms the URL itself is handed to the shell.
			Process.Start(If(Environment.OSVersion.Platform = PlatformID.Unix, New ProcessStartInfo("xdg-open", """" & LblWebUrl.Text & """"), New ProcessStartInfo(LblWebUrl.Text)))
		End If
	End Sub
	Public Function IsRealUrl(ByVal url As String) As Boolean
		If url = "" Then Return False
		Dim uriResult As Uri = Nothing

		' Relative or malformed text fails here and returns False.
		If Not Uri.TryCreate(url, UriKind.Absolute, uriResult) Then Return False
		' Any other absolute scheme, such as file or ftp, returns False.
		Return uriResult.Scheme = Uri.UriSchemeHttp Or uriResult.Scheme = Uri.UriSchemeHttps

	End Function

	''' <summary>
	''' Holds the font most recently created by SetWebUrlStyle so that it can be disposed when it is
	''' replaced.
	''' </summary>
	Private _webUrlFont As Font

	''' <summary>
	''' The new font is assigned before the old one is disposed, so the label never holds a disposed
	''' font. The label's original designer font is never disposed here.
	''' </summary>
	Private Sub SetWebUrlStyle(style As FontStyle)
		Dim created As Font = New Font(LblWebUrl.Font, style)
		LblWebUrl.Font = created
		If _webUrlFont IsNot Nothing Then _webUrlFont.Dispose()
		_webUrlFont = created
	End Sub

	Private Sub LblWebUrl_MouseEnter(sender As Object, e As EventArgs) Handles LblWebUrl.MouseEnter
		SetWebUrlStyle(FontStyle.Bold)
	End Sub

	Private Sub LblWebUrl_MouseLeave(sender As Object, e As EventArgs) Handles LblWebUrl.MouseLeave
		SetWebUrlStyle(FontStyle.Regular)
	End Sub
End Class
