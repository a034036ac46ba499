' Binds the Windows system media transport controls to one window, mirrors the player's status and
' now-playing text onto them, and turns system or hardware button presses into .NET events. All
' setup happens once in the constructor. If the window handle is zero, or if GetForWindow fails or
' throws, the SMTC references stay Nothing and the reason is kept in LastError. In that case every
' setter and update checks for Nothing and does nothing. Status, metadata, thumbnail and Dispose
' calls share Locker so they cannot interleave. Metadata written to MusicProperties only becomes
' visible when DisplayUpdater.Update runs.
Imports System.IO
Imports System.Threading
Imports Windows.Foundation
Imports Windows.Media
Imports Windows.Storage.Streams

''' <summary>
''' Wraps Windows.Media.SystemMediaTransportControls.
'''
''' Shows "NOW PLAYING" in the Windows Volume Mixer (Quick Settings volume flyout),
''' media lock screen, Bluetooth AVRCP metadata (headphone now-playing display),
''' and handles hardware media buttons (play/pause/stop/next/prev).
'''
''' STA thread rules:
'''   SystemMediaTransportControlsInterop.GetForWindow() MUST be called on the
'''   WinForms UI thread (STA). Button events are marshalled back to
'''   the UI thread via SynchronizationContext.Post.
'''
''' Life cycle:
'''   Create once at app startup, call Dispose at shutdown.
'''   Never touches audio engine directly.
''' </summary>
Public Class ClsMediaControl
    Implements IDisposable

    '' ── SMTC objects ────────────────────────────────────────────────────────
    Private Smtc As SystemMediaTransportControls
    ''' <summary>
    ''' Both are cached from Smtc in CreateControls and are Nothing whenever the controls are
    ''' unavailable or disposed; the metadata methods test them before use.
    ''' </summary>
    Private DisplayUpdater As SystemMediaTransportControlsDisplayUpdater
    Private MusicProperties As MusicDisplayProperties
    ''' <summary>
    ''' Replaced by SetThumbnailBytes, which disposes the previous stream only after the new
    ''' thumbnail has been assigned; Dispose releases the last one.
    ''' </summary>
    Private ThumbnailStream As MemoryStream ' kept alive while SMTC reads it

    '' UI thread context captured at construction for safe marshalling
    Private ReadOnly UiContext As SynchronizationContext

    ''' <summary>
    ''' Serialises status, metadata, thumbnail and Dispose calls, which may arrive from different
    ''' threads; the property setters and the button handler do not take it.
    ''' </summary>
    Private ReadOnly Locker As New Object
    ''' <summary>
    ''' Set only once the ButtonPressed handler has really been added, so Dispose removes it just in
    ''' that case.
    ''' </summary>
    Private HandlersAttached As Boolean = False
    Private _LastError As String = ""

    '' ── Events ────────────────────────────────────────────────────────────
    Public Event ButtonPressed(Button As SystemMediaTransportControlsButton)
    Public Event PlayRequested()
    Public Event PauseRequested()
    Public Event StopRequested()
    Public Event NextRequested()
    Public Event PreviousRequested()

    '' ── Construction ──────────────────────────────────────────────────────
    Public Sub New(Owner As Form)
        ' A Nothing Owner becomes IntPtr.Zero, which CreateControls turns into a LastError message
        ' instead of an exception; reading Owner.Handle creates the form's handle if it does not
        ' exist yet.
        Me.New(If(Owner Is Nothing, IntPtr.Zero, Owner.Handle))
    End Sub

    Public Sub New(WindowHandle As IntPtr)
        ' Captured on the constructing thread; off a WinForms thread there is none, and the plain
        ' SynchronizationContext used instead posts callbacks to the thread pool.
        UiContext = SynchronizationContext.Current
        If UiContext Is Nothing Then UiContext = New SynchronizationContext()
        CreateControls(WindowHandle)
    End Sub

    Private Sub CreateControls(WindowHandle As IntPtr)

        Try
            ' Returns with Smtc still Nothing, so IsAvailable is false and every later call does
            ' nothing.
            If WindowHandle = IntPtr.Zero Then
                _LastError = "No window handle, create the form before creating ClsMediaControl"
                Return
            End If

            ' GetForWindow must run on the STA/UI thread.
            Smtc = SystemMediaTransportControlsInterop.GetForWindow(WindowHandle)

            If Smtc Is Nothing Then
                _LastError = "GetForWindow gave back no SystemMediaTransportControls"
                Return
            End If

            ' Setting the type to Music makes MusicProperties the property set that the display
            ' shows.
            DisplayUpdater = Smtc.DisplayUpdater
            DisplayUpdater.Type = MediaPlaybackType.Music

            MusicProperties = DisplayUpdater.MusicProperties

            With Smtc
                ' Next and Previous start disabled and are turned on through NextEnabled and
                ' PreviousEnabled once the caller has something to switch to.
                .IsPlayEnabled = True
                .IsPauseEnabled = True
                .IsStopEnabled = True
                .IsPreviousEnabled = False
                .IsNextEnabled = False
                '' Rewind/fast-forward are not meaningful for live radio.
                .IsRewindEnabled = False
                .IsFastForwardEnabled = False
                ' Starts as Closed until the caller reports a state through SetPlaying and the
                ' other status methods.
                .PlaybackStatus = MediaPlaybackStatus.Closed
                .IsEnabled = True
            End With

            ' The handler is added only after every earlier step has succeeded, so
            ' HandlersAttached is never true for a half-built setup.
            AddHandler Smtc.ButtonPressed, AddressOf OnButtonPressed
            HandlersAttached = True
            _LastError = ""

        Catch ex As Exception
            '' Keep the error in LastError.
            '' Do NOT rethrow — media controls loss must not crash the app.
            _LastError = ex.Message
            ' Any failure clears all three references, even if GetForWindow had already succeeded,
            ' so the object falls back to doing nothing.
            Smtc = Nothing
            DisplayUpdater = Nothing
            MusicProperties = Nothing
        End Try

    End Sub

    '' ── Public properties ─────────────────────────────────────────────────

    ReadOnly Property IsAvailable As Boolean
        Get
            ' True only when CreateControls ran to the end without an exception and Dispose has
            ' not run yet.
            Return Smtc IsNot Nothing
        End Get
    End Property

    ReadOnly Property LastError As String
        Get
            Return _LastError
        End Get
    End Property

    Property IsEnabled As Boolean
        Get
            ' An unavailable control reads false here and ignores writes; the same pattern holds
            ' for the three properties below.
            Return Smtc IsNot Nothing AndAlso Smtc.IsEnabled
        End Get
        Set(value As Boolean)
            If Smtc IsNot Nothing Then Smtc.IsEnabled = value
        End Set
    End Property

    Property NextEnabled As Boolean
        Get
            Return Smtc IsNot Nothing AndAlso Smtc.IsNextEnabled
        End Get
        Set(value As Boolean)
            If Smtc IsNot Nothing Then Smtc.IsNextEnabled = value
        End Set
    End Property

    Property PreviousEnabled As Boolean
        Get
            Return Smtc IsNot Nothing AndAlso Smtc.IsPreviousEnabled
        End Get
        Set(value As Boolean)
            If Smtc IsNot Nothing Then Smtc.IsPreviousEnabled = value
        End Set
    End Property

    Property PauseEnabled As Boolean
        Get
            Return Smtc IsNot Nothing AndAlso Smtc.IsPauseEnabled
        End Get
        Set(value As Boolean)
            If Smtc IsNot Nothing Then Smtc.IsPauseEnabled = value
        End Set
    End Property

    '' ── Playback state ────────────────────────────────────────────────────

    Public Sub SetPlaying()
        SetStatus(MediaPlaybackStatus.Playing)
    End Sub

    Public Sub SetPaused()
        SetStatus(MediaPlaybackStatus.Paused)
    End Sub

    Public Sub SetStopped()
        SetStatus(MediaPlaybackStatus.Stopped)
    End Sub

    Public Sub SetClosed()
        SetStatus(MediaPlaybackStatus.Closed)
    End Sub

    Public Sub SetChanging()
        SetStatus(MediaPlaybackStatus.Changing)
    End Sub

    Private Sub SetStatus(Status As MediaPlaybackStatus)
        ' Platform exceptions are swallowed so a status change never throws back into the player.
        SyncLock Locker
            If Smtc Is Nothing Then Return
            Try
                Smtc.PlaybackStatus = Status
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    '' ── Now Playing metadata ──────────────────────────────────────────────

    ''' <summary>
    ''' Update Now Playing metadata.
    '''   Title (bold)   = track title  (or station name if empty)
    '''   Artist         = track artist
    '''   Album Artist   = station name
    ''' </summary>
    Public Sub UpdateNowPlaying(StationName As String, Artist As String, Title As String,
                                Optional ThumbnailUri As String = "")
        SyncLock Locker
            If DisplayUpdater Is Nothing OrElse MusicProperties Is Nothing Then Return
            Try
                DisplayUpdater.Type = MediaPlaybackType.Music

                ' An empty title after cleaning falls back to the station name; e.g. Title "" with
                ' station "Jazz FM" shows "Jazz FM" in bold with an empty artist.
                MusicProperties.Title = If(SafeText(Title).Length > 0,
                    SafeText(Title),
                    SafeText(StationName))

                MusicProperties.Artist = SafeText(Artist)
                ' The station name fills both AlbumArtist and AlbumTitle.
                MusicProperties.AlbumArtist = SafeText(StationName)
                MusicProperties.AlbumTitle = SafeText(StationName)

                ' An empty ThumbnailUri leaves the current thumbnail as it is; all fields are
                ' published together by the single Update call that follows.
                If ThumbnailUri.Length > 0 Then ApplyThumbnail(ThumbnailUri)
                DisplayUpdater.Update()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Update from a full icy-title string, splitting on " - ".
    ''' </summary>
    Public Sub UpdateNowPlayingRaw(StationName As String, FullTitle As String,
                                   Optional ThumbnailUri As String = "")
        Dim Artist As String = ""
        Dim Title As String = ""
        ' E.g. "Miles Davis - So What" gives Artist "Miles Davis" and Title "So What"; an empty
        ' string gives an empty title, which UpdateNowPlaying replaces with the station name.
        SplitTitle(SafeText(FullTitle), Artist, Title)
        UpdateNowPlaying(StationName, Artist, Title, ThumbnailUri)
    End Sub

    Public Sub SetThumbnail(ThumbnailUri As String)
        SyncLock Locker
            If DisplayUpdater Is Nothing Then Return
            Try
                ' Unlike UpdateNowPlaying, an empty URI here clears the thumbnail, because
                ' ApplyThumbnail sets it to Nothing.
                ApplyThumbnail(ThumbnailUri)
                DisplayUpdater.Update()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Sub SetThumbnailBytes(Bytes As Byte())
        SyncLock Locker
            If DisplayUpdater Is Nothing Then Return
            Try
                ' The old stream is held until the new reference is in place and only then
                ' disposed, so the display is never left pointing at a disposed stream.
                Dim Previous As MemoryStream = ThumbnailStream
                If Bytes Is Nothing OrElse Bytes.Length = 0 Then
                    DisplayUpdater.Thumbnail = Nothing
                    ThumbnailStream = Nothing
                Else
                    ' MemoryStream wraps the caller's array without copying it; Nothing or an
                    ' empty array clears the thumbnail instead.
                    ThumbnailStream = New MemoryStream(Bytes, writable:=False)
                    DisplayUpdater.Thumbnail =
                        RandomAccessStreamReference.CreateFromStream(
                            ThumbnailStream.AsRandomAccessStream())
                End If
                If Previous IsNot Nothing Then Previous.Dispose()
                DisplayUpdater.Update()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Sub [Clear]()
        SyncLock Locker
            If DisplayUpdater Is Nothing Then Return
            Try
                ' Clears the metadata and thumbnail and publishes the change; the playback status
                ' is not touched.
                DisplayUpdater.ClearAll()
                DisplayUpdater.Update()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    '' ── Helpers ───────────────────────────────────────────────────────────

    Private Sub ApplyThumbnail(ThumbnailUri As String)
        Try
            Dim UriText As String = SafeText(ThumbnailUri)
            If UriText.Length = 0 Then
                DisplayUpdater.Thumbnail = Nothing
                Return
            End If

            Dim Target As Uri = Nothing
            ' Only http and https URLs or existing local files are accepted; a relative path is
            ' made absolute because Uri needs an absolute path to form a file URI.
            If UriText.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
               UriText.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                Target = New Uri(UriText)
            ElseIf IO.File.Exists(UriText) Then
                Target = New Uri(IO.Path.GetFullPath(UriText))
            Else
                ' Any other text returns without touching the thumbnail, so the previous image
                ' stays; a malformed URL is caught below with the same result.
                Return
            End If

            DisplayUpdater.Thumbnail = RandomAccessStreamReference.CreateFromUri(Target)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnButtonPressed(Sender As SystemMediaTransportControls,
                                Args As SystemMediaTransportControlsButtonPressedEventArgs)
        ' The button value is copied out before posting, so the queued lambda does not use Args
        ' after this handler returns.
        Dim Button As SystemMediaTransportControlsButton = Args.Button
        Try
            ' Post is asynchronous: the handler returns at once and the events run later on
            ' UiContext.
            UiContext.Post(Sub()
                               ' An exception from a ButtonPressed subscriber also skips the
                               ' specific event, and it is swallowed.
                               Try
                                   RaiseEvent ButtonPressed(Button)
                                   ' Buttons other than these five, such as rewind or
                                   ' fast-forward, raise only ButtonPressed.
                                   Select Case Button
                                       Case SystemMediaTransportControlsButton.Play
                                           RaiseEvent PlayRequested()
                                       Case SystemMediaTransportControlsButton.Pause
                                           RaiseEvent PauseRequested()
                                       Case SystemMediaTransportControlsButton.Stop
                                           RaiseEvent StopRequested()
                                       Case SystemMediaTransportControlsButton.Next
                                           RaiseEvent NextRequested()
                                       Case SystemMediaTransportControlsButton.Previous
                                           RaiseEvent PreviousRequested()
                                   End Select
                               Catch ex As Exception
                               End Try
                           End Sub, Nothing)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub SplitTitle(FullTitle As String, ByRef Artist As String, ByRef Title As String)
        Artist = ""
        Title = ""
        If FullTitle.Length = 0 Then Return
        ' A hyphen separator is tried before an en dash; both are three characters long, so Sep +
        ' 3 skips either one. E.g. "Miles Davis - So What" gives Sep = 11.
        Dim Sep As Integer = FullTitle.IndexOf(" - ", StringComparison.Ordinal)
        If Sep < 0 Then Sep = FullTitle.IndexOf(" – ", StringComparison.Ordinal)
        If Sep >= 0 Then
            Artist = FullTitle.Substring(0, Sep).Trim()
            Title = FullTitle.Substring(Sep + 3).Trim()
        Else
            ' Without a spaced separator, the first bare hyphen splits the text, e.g.
            ' "Artist-Song" gives "Artist" and "Song".
            Dim DashIdx As Integer = FullTitle.IndexOf("-"c)
            If DashIdx >= 0 Then
                Artist = FullTitle.Substring(0, DashIdx).Trim()
                Title = FullTitle.Substring(DashIdx + 1).Trim()
            Else
                ' With no dash at all, the whole text becomes the title and the artist stays
                ' empty.
                Title = FullTitle
            End If
        End If
    End Sub

    Private Shared Function SafeText(Value As String) As String
        If Value Is Nothing Then Return ""
        ' Nothing becomes "", and CR and LF become spaces so multi-line metadata shows on one line
        ' before trimming.
        Return Value.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Trim()
    End Function

    '' ── IDisposable ───────────────────────────────────────────────────────

    Private DisposedValue As Boolean = False

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' DisposedValue makes repeat calls do nothing.
        If Not DisposedValue Then
            If disposing Then
                SyncLock Locker
                    Try
                        If Smtc IsNot Nothing Then
                            If HandlersAttached Then
                                RemoveHandler Smtc.ButtonPressed, AddressOf OnButtonPressed
                            End If
                            If DisplayUpdater IsNot Nothing Then
                                ' The display is cleared and published before the status is set to
                                ' Closed and the controls are disabled.
                                DisplayUpdater.ClearAll()
                                DisplayUpdater.Update()
                            End If
                            Smtc.PlaybackStatus = MediaPlaybackStatus.Closed
                            Smtc.IsEnabled = False
                        End If
                    Catch ex As Exception
                    Finally
                        ' The Finally block runs even when a platform call throws, so the
                        ' references are always released and later calls find Nothing and return.
                        HandlersAttached = False
                        If ThumbnailStream IsNot Nothing Then ThumbnailStream.Dispose()
                        ThumbnailStream = Nothing
                        MusicProperties = Nothing
                        DisplayUpdater = Nothing
                        Smtc = Nothing
                    End Try
                End SyncLock
            End If
            DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
