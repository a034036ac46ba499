' Keeps a UPnP cast receiver and this form in step: the receiver's volume is copied onto the
' slider, slider moves are sent to the receiver (or fade the local player when not casting), and
' periodic transport-state polls either bank play time or end cast tracking. The shared flags
' SyncingVolumeFromCast, CastVolumeInFlight and CastPollInFlight stop these async handlers from
' re-entering or echoing each other. Each method captures CastDevice before awaiting and compares
' it afterwards, so a result for a device switched away during the call is dropped.
Option Explicit On

Imports TrayStreamerStationInfoPane
Imports System.Threading
Imports System.Net.Sockets
Imports ManagedBass

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the renderer's current volume on a background thread and then updates the slider on the
    ''' UI thread. Keeps the slider in sync when the volume changes on the receiver rather than in
    ''' TrayStreamer.
    ''' </summary>
    Private Async Sub SyncSliderToCastVolume(Device As ClsUpnpRenderer.UpnpDevice)
        Try
            Dim RxVolume As Integer = Await Task.Run(Function() Upnp.GetDeviceOrGroupVolume(Device))
            ' A negative reading means no volume was obtained, so the slider is left as it is.
            If RxVolume < 0 Then Return
            If CastDevice Is Device Then
                ' While this flag is set, TbVolume_ValueChanged returns before sending, so a value
                ' read from the receiver is not sent back to it; Finally clears the flag even if
                ' SetVolume throws.
                SyncingVolumeFromCast = True
                Try
                    SetVolume(RxVolume)
                Finally
                    SyncingVolumeFromCast = False
                End Try
            End If
        Catch ex As Exception
            Logging.WriteLine("SyncSliderToCastVolume: " & ex.Message)
        End Try
    End Sub

    ' One poll of the casting renderer's CurrentTransportState on a background thread.
    Private Async Sub PollCastState()
        Dim LookupDevice = CastDevice
        ' Skipped when not casting or while an earlier poll is still pending, so only one state
        ' request runs at a time.
        If LookupDevice Is Nothing OrElse CastPollInFlight Then Return
        CastPollInFlight = True
        ' Captured before the await so the banked time goes to the station that was current when
        ' the poll began.
        Dim StationMatch = CastStationId
        Try
            Dim PolledState As String =
                Await Task.Run(Function() Upnp.GetTransportState(LookupDevice))
            If CastDevice IsNot LookupDevice Then Return
            If String.Equals(PolledState, "PLAYING", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(PolledState, "TRANSITIONING", StringComparison.OrdinalIgnoreCase) Then
                CastMissedPolls = 0
                ' bank the play time elapsed since the last bank while the receiver is playing
                Dim OverdueSeconds = CInt(DateTime.UtcNow.Subtract(CastLastBankedUTC).TotalSeconds)
                If OverdueSeconds > 0 Then SavePlayTime(StationMatch, OverdueSeconds)
                CastLastBankedUTC = DateTime.UtcNow
            Else
                ' The first empty answer is tolerated and a retry time 5 s ahead is recorded; a
                ' second consecutive empty answer, or any other state, ends tracking.
                If String.IsNullOrEmpty(PolledState) AndAlso CastMissedPolls < 1 Then
                    CastMissedPolls += 1
                    CastPollRetryUTC = DateTime.UtcNow.AddSeconds(5)
                    Return
                End If
                CastMissedPolls = 0

                Logging.WriteLine("Cast: " & LookupDevice.DisplayName & " reports " &
                                  If(String.IsNullOrEmpty(PolledState), "no answer", PolledState) &
                                  ", playback stopped")
                StopCastTracking(False)
                SyncCastMenuChecked(LookupDevice, False, False)
                ShowStoppedButtons()
            End If
        Catch PollEx As Exception
            Logging.WriteLine("PollCastState: " & PollEx.Message)
        Finally
            ' Runs on the early Returns and on exceptions too, so polling is never left blocked.
            CastPollInFlight = False
        End Try
    End Sub

#Region " CONTROL EVENTS "
    Private Async Sub TbVolume_ValueChanged(sender As Object, e As EventArgs) Handles tbVolume.ValueChanged
        If VolumeSet = False Then VolumeSet = True : TickerWhere = lblTitle.Left
        lblTitle.Text = T("Volume: ") & tbVolume.Value & "%"
        ToolTip1.SetToolTip(tbVolume, "Volume: " & tbVolume.Value & "%")
        lblTitle.Refresh()
        SongTicker(True)
        ' The label and tooltip update even before initialization; only applying the volume waits
        ' for it.
        If Not IsInitialized Then Return
        If CastDevice IsNot Nothing Then
            ' While a set is running, further slider changes wait; the latest value is sent once it ends.
            If SyncingVolumeFromCast OrElse CastVolumeInFlight Then Return
            CastVolumeInFlight = True
            Dim VolDevice = CastDevice
            Dim VolumeValue As Integer
            Try
                ' If the slider moved during the await (sent 40, now 55), the loop sends 55 too,
                ' ending once the value matches or the cast device changed.
                Do
                    VolumeValue = tbVolume.Value
                    Await Task.Run(Sub() Upnp.SetDeviceOrGroupVolume(VolDevice, VolumeValue))
                Loop While CastDevice Is VolDevice AndAlso tbVolume.Value <> VolumeValue
            Catch ex As Exception
                Logging.WriteLine("TbVolume_ValueChanged (cast): " & ex.Message)
            Finally
                CastVolumeInFlight = False
            End Try
        Else
            Player.FadeVolume(tbVolume.Value)
            tmrLastChg = tmrTick
            ResetFadeout()
        End If
    End Sub
#End Region

End Class
