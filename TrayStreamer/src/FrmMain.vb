' Declares the main tray window's controls and the state its event handlers share. A stream
' player, a recorder, a UPnP renderer and a settings sync object are held WithEvents so that
' Handles clauses can bind to their events. Further fields track timers, ticker position, volume,
' cached images and a block of cast state for a UPnP device: the station id, start and banking
' times, poll flags and a missed-poll counter. The constructor builds the controls, and Dispose
' releases the components before the base form.
Imports System.IO.Pipes
Imports System.Threading
Imports ManagedBass
Imports TrayStreamerCastClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuHelpUpdate As ToolStripMenuItem
    Friend WithEvents mnuHelpHistory As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuHelpAbout As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents mnuConfig As ToolStripMenuItem
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents mnuStreamInfo As ToolStripMenuItem
    Friend WithEvents mnuStations As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
    Friend WithEvents mnuLastPlayed As ToolStripMenuItem
    Friend WithEvents mnuStationsAddRem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As ToolStripSeparator
    Friend WithEvents BgwStreamStart As System.ComponentModel.BackgroundWorker
    Friend WithEvents BgwGroupUpdate As System.ComponentModel.BackgroundWorker
    Friend WithEvents TmrSetLabels As System.Windows.Forms.Timer
    Friend WithEvents BgwCacheCleaner As System.ComponentModel.BackgroundWorker
    Friend WithEvents mnuHelpLogfiles As ToolStripMenuItem
    Friend WithEvents PbStationLogo As PictureBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PbIbTime As PictureBox
    Friend WithEvents lblTime As Label
    Friend WithEvents btnPrev As Button
    Friend WithEvents btnRecord As CheckBox
    Friend WithEvents tbVolume As TrackBar
    Friend WithEvents btnNext As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents btnPlay As Button
    Friend WithEvents lblTitle As Label
    Friend WithEvents MnuConfigStreamtoRefresh As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As ToolStripSeparator

    ''' <summary>
    ''' This initializer runs when the instance is built, after the base constructor and before the
    ''' constructor body calls InitializeComponent.
    ''' </summary>
    Private FormTheme As DarkMode.Theme = GetUserTheme()
    ''' <summary>
    ''' Because this is WithEvents, assigning a new player later moves every Handles-bound handler
    ''' from the old object to the new one.
    ''' </summary>
    Private WithEvents Pplayer As New ClsStreamPlayer
    Private WithEvents Rrecorder As New ClsStreamRecorder
    ''' <summary>
    ''' Navigator is ReadOnly and not WithEvents, so its reference stays fixed and no handler can
    ''' bind to its events with Handles.
    ''' </summary>
    Private ReadOnly Navigator As New ClsStationNavigator
    Private WithEvents Upnp As New ClsUpnpRenderer()
    Private WithEvents Ssync As New ClsSettingsSync()
    ''' <summary>
    ''' The field starts as Nothing, so Handles-bound handlers for it receive events only after an
    ''' instance is assigned.
    ''' </summary>
    Private WithEvents MediaControl As ClsMediaControl = Nothing
    Private PipeServerId As Integer
    Private iShowTimer As Integer = 0
    Private tmrLastChg As Long = 0
    Private bLoaded As Boolean = False
    Private bMoveLeft As Boolean = True
    Public bShowinfo As Boolean = False
    Private mnuFavoStation As ToolStripMenuItem
    Private Const TickStep As Single = 2.0
    Private TableFavorites As Boolean = True
    Private tmrTick As ULong = 0
    Private TickerWhere As Integer
    Private VolumeSet As Boolean = False
    Private LastHour As Integer = 0
    Private LastMinute As Integer = 0
    ''' <summary>
    ''' Date.MinValue is earlier than any real clock value, so the first elapsed-time check against
    ''' this field sees a very large gap.
    ''' </summary>
    Private LastTenSecondCheck As Date = Date.MinValue
    Public VisualsShown As Boolean = False

    ' --- Cast state ---
    Private CastDevice As ClsUpnpRenderer.UpnpDevice = Nothing
    Private CastStationId As Integer = 0
    ''' <summary>
    ''' The cast times start at Date.MinValue and the poll flags at False, which is the state before
    ''' any device has been used.
    ''' </summary>
    Private CastStartUTC As Date = Date.MinValue
    Private CastLastBankedUTC As Date = Date.MinValue
    Private CastPollInFlight As Boolean = False
    Private CastMissedPolls As Integer = 0
    Private CastPollRetryUTC As Date = Date.MinValue
    Private CastVolumeInFlight As Boolean = False
    Private LocalVolumeBeforeCast As Integer = -1
    Private SyncingVolumeFromCast As Boolean = False
    Private CastRawTags As String() = Nothing
    Private CastTrackRaw As String() = Nothing
    Private CastTitle As String = ""
    Private CastTrackPollInFlight As Boolean = False
    Private Const CastPollIntervalSeconds As Integer = 30

    ''' <summary>
    ''' ReadOnly fixes only the list reference: its contents can still be cleared and refilled,
    ''' while the list object itself stays the same.
    ''' </summary>
    Private ReadOnly LastDiscoveredRenderers As New List(Of ClsUpnpRenderer.UpnpDevice)
    Private bWait As Boolean = False
    Private iWait As Integer = 0
    Private TimeShadowBrush As New SolidBrush(Color.Black)
    Private TimeTextBrush As New SolidBrush(Color.Orange)
    ''' <summary>
    ''' OriginalImages can be replaced as a whole, but ImageCache is ReadOnly and stays the same
    ''' dictionary for the form's lifetime.
    ''' </summary>
    Private OriginalImages As New Dictionary(Of String, Image)
    Private ReadOnly ImageCache As New Dictionary(Of String, Image)

    ''' <summary>
    ''' All field initializers above, including the player, recorder and renderer objects, have
    ''' already run by the time this body starts.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form's Dispose still runs if releasing the
        ' container or the tray icon throws.
        Try
            ' Managed components are released only on the disposing path, not when called from the
            ' finalizer. The container can be Nothing, so it is checked first. Mono's NotifyIcon
            ' does not join the container, so the tray icon is disposed by itself.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                NotifyIcon1.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
