' Draws a live audio spectrum of the main form's stream as this form's background image. A
' BackgroundWorker loops until cancelled and marshals each frame onto the UI thread. There, the
' checked menu item picks which Visuals renderer draws into the client area. A timer copies the
' stream handle from FrmMain, starting the worker when a new non-zero handle appears and
' cancelling it when the handle drops to zero. The resize and close handlers set the shared
' Resizing and Stream fields, which the loop reads on every pass.
Imports System.ComponentModel
Imports Un4seen.Bass.Misc

Public Class FrmVisuals
    ''' <summary>
    ''' One renderer instance is reused for every frame, and the worker calls ClearPeaks on it when
    ''' the stream handle is zero.
    ''' </summary>
    Dim Vis As New Visuals
    ''' <summary>
    ''' Local copy of FrmMain.iBbStream. Zero means no stream, and both the worker and the timer
    ''' treat zero as the signal to stop.
    ''' </summary>
    Dim Stream As Integer
    Dim Resizing As Boolean = False
    Private Sub FrmVisuals_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = FrmMain.Icon

        ' The handle may already be zero here, and the worker is not started until the Shown
        ' event.
        Stream = FrmMain.iBbStream
        BackColor = Color.Black
        ' Set before the worker starts, so every renderer reads the 4096-point FFT of the stream.
        Vis.MaxFFT = Un4seen.Bass.BASSData.BASS_DATA_FFT4096
    End Sub
    Private Sub FrmVisuals_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        Select Case e.KeyChar.ToString

            ' ChrW(27) is Escape. It calls the fullscreen toggle, so Escape also enters fullscreen
            ' when the window is not fullscreen.
            Case ChrW(27)

                TsFullscreen_Click(Me, e)
        End Select
    End Sub
    Private Sub TsFullscreen_Click(sender As Object, e As EventArgs) Handles TsFullscreen.Click


        ' A borderless style marks fullscreen, so this branch restores a sizable, normal window
        ' that is no longer topmost.
        If FormBorderStyle = FormBorderStyle.None Then
            TopMost = False
            FormBorderStyle = FormBorderStyle.Sizable
            WindowState = FormWindowState.Normal
            TsFullscreen.Checked = False
        Else

            TopMost = True
            FormBorderStyle = FormBorderStyle.None
            WindowState = FormWindowState.Maximized
            TsFullscreen.Checked = True


        End If

    End Sub

    Private Sub TsExit_Click(sender As Object, e As EventArgs) Handles TsExit.Click
        Me.Close()

    End Sub

    Private Sub BgwVisuals_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgwVisuals.DoWork
        ' Each pass draws one frame. While Resizing is set the pass draws nothing, so no frames
        ' are rendered for intermediate sizes.
        While BgwVisuals.CancellationPending = False
            If Not Resizing Then
                ' A zero handle ends the worker, and the timer starts it again when FrmMain
                ' reports a new handle.
                If Stream = 0 Then


                    Vis.ClearPeaks()
                    Return

                End If


                Dim PeakDecay As Integer = 4
                ' Invoke blocks until the UI thread has drawn the frame, because the menu checks,
                ' ClientSize and BackgroundImage belong to that thread. This also paces the loop
                ' at one frame per UI round trip.
                Invoke(New MethodInvoker(Sub()
                Dim OldImage As Image = BackgroundImage
                ' The click handlers uncheck the other modes. If several were checked, a later If
                ' here would replace the image from an earlier one.
                If VisBars.Checked = True Then

                    BackgroundImage = Vis.CreateSpectrumLinePeak(Stream, ClientSize.Width, ClientSize.Height, Color.LightBlue, Color.OrangeRed, Color.White, BackColor, PeakDecay, 2, PeakDecay, 250, False, False, True)

                End If

                If VisWave.Checked = True Then

                    BackgroundImage = Vis.CreateSpectrumWave(Stream, ClientSize.Width, ClientSize.Height, Color.LightBlue, Color.OrangeRed, BackColor, 2, True, False, True)
                End If
                If VisEllipse.Checked = True Then

                    BackgroundImage = Vis.CreateSpectrumEllipse(Stream, ClientSize.Width, ClientSize.Height, Color.LightBlue, Color.OrangeRed, BackColor, 2, 5, True, False, True)

                End If
                If VisBean.Checked = True Then

                    BackgroundImage = Vis.CreateSpectrumBean(Stream, ClientSize.Width, ClientSize.Height, Color.LightBlue, Color.OrangeRed, BackColor, 2, True, False, True)

                End If
                If VisDot.Checked = True Then

                    BackgroundImage = Vis.CreateSpectrumDot(Stream, ClientSize.Width, ClientSize.Height, Color.LightBlue, Color.OrangeRed, BackColor, 2, PeakDecay, True, False, True)

                End If
                ' Disposes the replaced bitmap. When no mode is checked, BackgroundImage is
                ' unchanged, and that same object must stay undisposed.
                If OldImage IsNot Nothing AndAlso OldImage IsNot BackgroundImage Then OldImage.Dispose()
                                         End Sub))
            End If

        End While
    End Sub


    Private Sub FrmVisuals_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' OK closes the form before the worker is ever started, while Cancel goes on to start it.
        If (MessageBox.Show("This function is still in alpha stage, unexpected crashes can occur and its slow when in larger window ;)" + Environment.NewLine + "Ow and memory hungry" + Environment.NewLine + " Click OK to end it now", "Warning", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.OK) Then
            Me.Close()
            Return
        End If
        If Not BgwVisuals.IsBusy Then
            BgwVisuals.RunWorkerAsync()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Polls the main form's handle. A change to a non-zero handle starts the worker if it is
        ' idle, and a change to zero cancels it.
        If Stream <> FrmMain.iBbStream Then
            Stream = FrmMain.iBbStream
            If Stream = 0 Then
                BgwVisuals.CancelAsync()
                Exit Sub


            End If
            If Not BgwVisuals.IsBusy Then
                BgwVisuals.RunWorkerAsync()
            End If
        End If
    End Sub

    Private Sub BgwVisuals_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgwVisuals.RunWorkerCompleted
        Dim debug = e.Cancelled
        ' A frame that threw ends the worker. Clearing the handle lets the next tick start it again.
        If e.Error IsNot Nothing Then
            Logging.WriteLine("FrmVisuals: " & e.Error.Message)
            Stream = 0
        End If

    End Sub

    Private Sub Visuals_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' The timer stops first so a tick cannot restart the worker. Setting Stream to 0 makes the
        ' loop's next pass clear peaks and return even before the cancel request is seen.
        Timer1.Enabled = False


        Stream = 0
        BgwVisuals.CancelAsync()
        FormBorderStyle = FormBorderStyle.Sizable
        WindowState = FormWindowState.Normal

    End Sub

    Private Sub FrmVisuals_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin


        ' Pauses drawing while the user drags the window frame, and ResizeEnd resumes it at the
        ' final size.
        Resizing = True


    End Sub

    Private Sub FrmVisuals_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        Resizing = False

    End Sub

    ''' <summary>
    ''' Each mode click unchecks the other four, so the menu acts as a single choice.
    ''' </summary>
    Private Sub VisWave_Click(sender As Object, e As EventArgs) Handles VisWave.Click
        VisBars.Checked = False
        VisEllipse.Checked = False
        VisBean.Checked = False
        VisDot.Checked = False
    End Sub

    Private Sub VisBars_Click(sender As Object, e As EventArgs) Handles VisBars.Click
        VisWave.Checked = False
        VisEllipse.Checked = False
        VisBean.Checked = False
        VisDot.Checked = False
    End Sub

    Private Sub VisEllipse_Click(sender As Object, e As EventArgs) Handles VisEllipse.Click
        VisBars.Checked = False
        VisWave.Checked = False
        VisBean.Checked = False
        VisDot.Checked = False
    End Sub

    Private Sub VisBean_Click(sender As Object, e As EventArgs) Handles VisBean.Click
        VisBars.Checked = False
        VisEllipse.Checked = False
        VisWave.Checked = False
        VisDot.Checked = False
    End Sub

    Private Sub VisDot_Click(sender As Object, e As EventArgs) Handles VisDot.Click
        VisBars.Checked = False
        VisEllipse.Checked = False
        VisBean.Checked = False
        VisWave.Checked = False
    End Sub
End Class
