Option Strict On

Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Wrapper for the taskbar progress, overlay icon and thumbnail tooltip.
''' </summary>
Partial Public Class TaskBarProgressWrapper

    ''' <summary>
    ''' All state and members are Shared, so instances carry nothing of their own.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "ITaskbarList3 Definition"

    ''' <summary>
    ''' COM binds these methods by vtable slot, not by name. Keep the exact ITaskbarList,
    ''' ITaskbarList2, ITaskbarList3 order, or calls land on the wrong method. PreserveSig on the
    ''' Subs discards the returned HRESULT, so a failing call raises no exception.
    ''' </summary>
    <ComImport(), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ITaskbarList3

        ' --- ITaskbarList ---
        <PreserveSig>
        Function HrInit() As Integer

        <PreserveSig>
        Sub AddTab(hwnd As IntPtr)

        <PreserveSig>
        Sub DeleteTab(hwnd As IntPtr)

        <PreserveSig>
        Sub ActivateTab(hwnd As IntPtr)

        <PreserveSig>
        Sub SetActiveAlt(hwnd As IntPtr)

        ' --- ITaskbarList2 ---
        <PreserveSig>
        Sub MarkFullscreenWindow(hwnd As IntPtr,
                                 <MarshalAs(UnmanagedType.Bool)> fFullscreen As Boolean)

        ' --- ITaskbarList3 ---
        <PreserveSig>
        Sub SetProgressValue(hwnd As IntPtr, ullCompleted As ULong, ullTotal As ULong)

        <PreserveSig>
        Sub SetProgressState(hwnd As IntPtr, state As TaskbarState)

        <PreserveSig>
        Sub RegisterTab(hwndTab As IntPtr, hwndMDI As IntPtr)

        <PreserveSig>
        Sub UnregisterTab(hwndTab As IntPtr)

        <PreserveSig>
        Sub SetTabOrder(hwndTab As IntPtr, hwndInsertBefore As IntPtr)

        <PreserveSig>
        Sub SetTabActive(hwndTab As IntPtr, hwndMDI As IntPtr, dwReserved As UInteger)

        <PreserveSig>
        Sub ThumbBarAddButtons(hwnd As IntPtr, cButtons As UInteger, pButton As IntPtr)

        <PreserveSig>
        Sub ThumbBarUpdateButtons(hwnd As IntPtr, cButtons As UInteger, pButton As IntPtr)

        <PreserveSig>
        Sub ThumbBarSetImageList(hwnd As IntPtr, himl As IntPtr)

        <PreserveSig>
        Sub SetOverlayIcon(hwnd As IntPtr, hIcon As IntPtr,
                           <MarshalAs(UnmanagedType.LPWStr)> pszDescription As String)

        <PreserveSig>
        Sub SetThumbnailTooltip(hwnd As IntPtr,
                                <MarshalAs(UnmanagedType.LPWStr)> pszTip As String)

        <PreserveSig>
        Sub SetThumbnailClip(hwnd As IntPtr, prcClip As IntPtr) ' 0 .. and RECT pointer

    End Interface

#End Region

    ' static ITaskbarList3 instance
    Private Shared _Instance As ITaskbarList3 = Nothing

    ' static constructor flag
    Private Shared _Initialised As Boolean = False

    ' flags if we can use ITaskbarList3 (Windows 7 or newer)
    Private Shared _Supported As Boolean = False

    ' Sync object
    Private Shared ReadOnly Locker As New Object()

    ''' <summary>
    ''' Returns true, if the ProgressBar in the taskbar is supported.
    ''' </summary>
    Public Shared ReadOnly Property IsSupported As Boolean
        Get
            ' The first access performs the one-time COM setup.
            EnsureInstance()
            Return _Supported
        End Get
    End Property

#Region "State, Value, Percentage"

    ''' <summary>
    ''' Sets the state of the taskbar.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    ''' <param name="State">Taskbar state</param>
    Public Shared Sub SetState(WindowHandle As IntPtr, State As TaskbarState)
        ' A zero handle, or a taskbar without support, turns the call into a no-op.
        If (WindowHandle = IntPtr.Zero) OrElse Not EnsureInstance() Then
            Exit Sub
        End If
        ' Taskbar updates are best-effort. Errors are swallowed so playback is never interrupted.
        Try
            _Instance.SetProgressState(WindowHandle, State)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the state of the taskbar.
    ''' </summary>
    ''' <param name="Owner">The form to update</param>
    ''' <param name="State">Taskbar state</param>
    Public Shared Sub SetState(Owner As Form, State As TaskbarState)
        ' Reading Handle would create the window handle. Checking IsHandleCreated first avoids
        ' forcing that.
        If (Owner Is Nothing) OrElse (Owner.IsHandleCreated = False) Then Exit Sub
        SetState(Owner.Handle, State)
    End Sub

    ''' <summary>
    ''' Sets the value of the taskbar.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    ''' <param name="ProgressValue">The value</param>
    ''' <param name="ProgressMax">When value is equal or greater this parameter, clear state.</param>
    Public Shared Sub SetValue(WindowHandle As IntPtr, ProgressValue As Long, ProgressMax As Long)
        If (WindowHandle = IntPtr.Zero) OrElse Not EnsureInstance() Then Exit Sub

        ' A total of zero or less clears the bar instead of passing an empty range.
        If ProgressMax <= 0 Then
            SetState(WindowHandle, TaskbarState.NoProgress)
            Exit Sub
        End If

        ' Clamp before CULng, because CULng throws OverflowException on a negative value.
        If (ProgressValue < 0) Then ProgressValue = 0
        If (ProgressValue > ProgressMax) Then ProgressValue = ProgressMax
        Try
            _Instance.SetProgressValue(WindowHandle, CULng(ProgressValue), CULng(ProgressMax))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the value of the taskbar.
    ''' </summary>
    ''' <param name="Owner">The form to update</param>
    ''' <param name="ProgressValue">The value</param>
    ''' <param name="ProgressMax">When value is equal or greater this parameter, clear state.</param>
    Public Shared Sub SetValue(Owner As Form, ProgressValue As Long, ProgressMax As Long)
        If (Owner Is Nothing) OrElse (Owner.IsHandleCreated = False) Then Exit Sub
        SetValue(Owner.Handle, ProgressValue, ProgressMax)
    End Sub

    ''' <summary>
    ''' Set percentage to the taskbar.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    ''' <param name="Percentage">Percentage from 0 to 100</param>
    Public Shared Sub SetPercentage(WindowHandle As IntPtr, Percentage As Double)
        ' Scaling to 0..10000 keeps two decimals. For example, 42.37% is sent as 4237 of 10000.
        ' The handle check happens in SetValue.
        If (Percentage < 0) Then Percentage = 0
        If (Percentage > 100) Then Percentage = 100
        SetValue(WindowHandle, CLng(Percentage * 100), 100 * 100)
    End Sub

    ''' <summary>
    ''' Clear (Reset) the taskbar.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    Public Shared Sub Clear(WindowHandle As IntPtr)
        ' Removes only the progress bar. The overlay icon and tooltip stay as they are.
        SetState(WindowHandle, TaskbarState.NoProgress)
    End Sub

    ''' <summary>
    ''' Clear (Reset) the taskbar.
    ''' </summary>
    ''' <param name="Owner">The form to update</param>
    Public Shared Sub Clear(Owner As Form)
        If (Owner Is Nothing) OrElse (Owner.IsHandleCreated = False) Then Exit Sub
        Clear(Owner.Handle)
    End Sub

#End Region

#Region "Overlay Icon"

    ''' <summary>
    ''' Set Overlay Icon to the taskbar.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    ''' <param name="Icon">Image with or without transparency or Nothing to clears the current overlay icon.</param>
    ''' <param name="Description">A text description for the overlay icon or the empty string or Nothing.</param>
    Public Shared Sub SetOverlayIcon(WindowHandle As IntPtr, Icon As Icon, Optional Description As String = "")
        If (WindowHandle = IntPtr.Zero) OrElse Not EnsureInstance() Then Exit Sub
        Dim hIcon As IntPtr = IntPtr.Zero
        Try
            ' A Nothing icon leaves hIcon at zero, which removes the current overlay.
            If Icon IsNot Nothing Then hIcon = Icon.Handle
            ' A Nothing description is sent as an empty string.
            _Instance.SetOverlayIcon(WindowHandle, hIcon, If(Description, ""))
        Catch ex As Exception
            ' don't count on Microsoft working reliable.
        End Try
    End Sub

    ''' <summary>
    ''' Clear Overlay Icon.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    Public Shared Sub ClearOverlayIcon(WindowHandle As IntPtr)
        SetOverlayIcon(WindowHandle, Nothing, "")
    End Sub

#End Region

#Region "Thumbnail Tooltip"

    ''' <summary>
    ''' Set Thumbnail Tooltip to the taskbar.
    ''' </summary>
    ''' <param name="WindowHandle">The windowhandle or IntPtr.Zero to do nothing</param>
    ''' <param name="Tip">The tip to show; Nothing is passed as an empty string.</param>
    Public Shared Sub SetThumbnailTooltip(WindowHandle As IntPtr, Tip As String)
        If (WindowHandle = IntPtr.Zero) OrElse Not EnsureInstance() Then Exit Sub
        Try
            _Instance.SetThumbnailTooltip(WindowHandle, If(Tip, ""))
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ' ensures, that we only have one instance of ITaskbarList3
    Private Shared Function EnsureInstance() As Boolean
        ' The lock ensures concurrent first callers create only one instance.
        SyncLock Locker
            If _Initialised Then
                Return _Supported
            End If

            ' The flag is set before trying, so a failed setup is never retried. Later calls
            ' return the cached result.
            _Initialised = True
            _Supported = False
            Try

                If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return False

                ' ITaskbarList3 first exists in Windows 7, which is version 6.1.
                If Environment.OSVersion.Version < New Version(6, 1) Then Return False

                Dim NewInstance As New TaskbarInstance()
                ' If the object lacks the interface, TryCast yields Nothing rather than throwing.
                Dim TaskbarList As ITaskbarList3 = TryCast(NewInstance, ITaskbarList3)
                If TaskbarList Is Nothing Then Return False

                ' HrInit must succeed before any other method is used. A negative HRESULT marks
                ' the taskbar as unsupported.
                If TaskbarList.HrInit() < 0 Then Return False

                _Instance = TaskbarList
                _Supported = True
            Catch ex As Exception
                ' Any exception during setup leaves the wrapper permanently unsupported.
                _Instance = Nothing
                _Supported = False
            End Try
            Return _Supported
        End SyncLock
    End Function

End Class
