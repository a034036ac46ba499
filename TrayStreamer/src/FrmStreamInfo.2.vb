''' <summary>
''' Shows the current stream's URL and station name, and enables a website button when the station
''' has one; a checkbox widens the form to reveal a raw-info list. Load sets FrmMain.bShowinfo and
''' Closing clears it, so the flag is True only while this form is open. Each window message goes
''' through DarkMode.WndProc before normal handling.
''' </summary>
Public Class FrmStreamInfo
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim curTheme As DarkMode.Theme
        ' Setting 1 selects dark, 2 follows the system, and any other value falls back to light.
        Select Case UserSettings.GetValue("DarkMode")
            Case 1
                curTheme = DarkMode.Theme.DARK
            Case 2
                curTheme = DarkMode.Theme.SYSTEM
            Case Else
                curTheme = DarkMode.Theme.LIGHT
        End Select
        DarkMode.WndProc(Me, m, curTheme)
        MyBase.WndProc(m)
    End Sub
    Private Sub FrmStreamInfo_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyClass.Closing
        FrmMain.bShowinfo = False
    End Sub
    Private Sub FrmStreamInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FrmMain.bShowinfo = True
        Width = 300
        Icon = FrmMain.Icon
        txtUrl.Text = Streaminfo.StreamUrl
        Try
            ' A name longer than 34 characters keeps its first 35 plus "...", so a 40-character
            ' name shows 35 characters and "..."; any exception here, such as a missing station,
            ' shows n/a instead.
            gbInfo.Text = "Station: " & If(Streaminfo.Station.Length > 34, Streaminfo.Station.Substring(0, 35) & "...", Streaminfo.Station)
        Catch ex As Exception
            gbInfo.Text = "Station: n/a"
        End Try
        lblStreamInfo.Text = "Waiting for refresh"
        If GetStationData(Station.StationId, StationDataWhat.Website).Length > 0 Then
            BtnWebsite.Enabled = True
        Else
            BtnWebsite.Enabled = False
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub CbRawInfo_CheckedChanged(sender As Object, e As EventArgs) Handles cbRawInfo.CheckedChanged
        If cbRawInfo.Checked Then
            ' The list's right edge plus margin is converted from its parent's coordinates into
            ' this form's client coordinates, so the client area ends just past the list.
            ClientSize = New System.Drawing.Size(PointToClient(lbRawInfo.Parent.PointToScreen(New System.Drawing.Point(lbRawInfo.Right + lbRawInfo.Margin.Right, 0))).X, ClientSize.Height)
        Else
            Width = 300
        End If
    End Sub

    Private Sub BtnRapport_Click(sender As Object, e As EventArgs) Handles btnRapport.Click
        RapportStation(Station.StationId)
    End Sub

    Private Sub BtnWebsite_Click(sender As Object, e As EventArgs) Handles BtnWebsite.Click
        Try
            Process.Start(GetStationData(Station.StationId, StationDataWhat.Website))
        Catch ex As Exception
            ' If the website cannot be launched, the button is disabled rather than the error
            ' being raised.
            BtnWebsite.Enabled = False
        End Try
    End Sub
    Private Sub LbRawInfo_DoubleClick(sender As Object, e As EventArgs) Handles lbRawInfo.DoubleClick
        If lbRawInfo.SelectedItem IsNot Nothing Then
            My.Computer.Clipboard.SetText(lbRawInfo.SelectedItem.ToString)
        End If
    End Sub
End Class
