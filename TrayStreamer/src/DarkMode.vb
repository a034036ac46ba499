Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Light, dark or system theme for the program's forms, menus and title bars.
''' </summary>
Public Class DarkMode

    Public Enum Theme
        LIGHT = 0
        DARK = 1
        SYSTEM = 2
    End Enum

    Public Shared ReadOnly COL_DARK_BG As Color = Color.FromArgb(32, 32, 32)
    Public Shared ReadOnly COL_DARK_SCROLL_BG As Color = Color.FromArgb(45, 45, 48)
    Private Shared ReadOnly COL_DARK_FG As Color = Color.FromArgb(230, 230, 230)
    Private Shared ReadOnly COL_DARK_BUTTON As Color = Color.FromArgb(60, 60, 60)

    Private Const WM_CREATE As Integer = &H1
    Private Const WM_SETTINGCHANGE As Integer = &H1A
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE_OLD As Integer = 19
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hWnd As IntPtr, Attribute As Integer, ByRef Value As Integer, Size As Integer) As Integer
    End Function

    <DllImport("uxtheme.dll", EntryPoint:="#135")>
    Private Shared Function SetPreferredAppMode(Mode As Integer) As Integer
    End Function

    ' The colours a control had before it was first darkened, so light can put them back.
    Private Class SavedColors
        Public BackColor As Color
        Public ForeColor As Color
        Public UseVisualStyleBackColor As Boolean
    End Class
    Private Shared ReadOnly Originals As New ConditionalWeakTable(Of Object, SavedColors)

    Private Shared ReadOnly Property IsWindows As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    ''' <summary>
    ''' Sets the theme for the whole program: the menu renderer and, on Windows 10 and later,
    ''' the native app mode (0 default, 1 allow dark, 2 force dark, 3 force light).
    ''' </summary>
    Public Shared Sub SetAppTheme(AppTheme As Theme)
        If IsWindows Then
            Try
                SetPreferredAppMode(If(AppTheme = Theme.DARK, 2, If(AppTheme = Theme.SYSTEM, 1, 3)))
            Catch ex As Exception
            End Try
        End If
        ApplyMenuTheme(IsDarkFor(AppTheme))
    End Sub

    ''' <summary>
    ''' SYSTEM reads the user's Windows setting (AppsUseLightTheme = 0 means dark); where the
    ''' platform does not tell, it is light.
    ''' </summary>
    Public Shared Function IsDarkFor(FormTheme As Theme) As Boolean
        Select Case FormTheme
            Case Theme.DARK : Return True
            Case Theme.SYSTEM
                Try
                    Dim Value As Object = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", "AppsUseLightTheme", Nothing)
                    Return Value IsNot Nothing AndAlso CInt(Value) = 0
                Catch ex As Exception
                    Return False
                End Try
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Colours the form and every control on it at call time. Only system colours are replaced,
    ''' so colours a form picks itself stay. Light puts back what dark replaced.
    ''' </summary>
    Public Shared Sub ApplyFormColors(Frm As Form, IsDark As Boolean)
        If Frm Is Nothing Then Exit Sub
        ' All originals are taken before any change, as a child reads its parent's colours
        ' until it has its own.
        If IsDark Then SaveColors(Frm)
        ApplyControlColors(Frm, IsDark)
    End Sub

    Private Shared Sub SaveColors(Ctrl As Control)
        Originals.GetValue(Ctrl, Function(k) New SavedColors With {
            .BackColor = Ctrl.BackColor, .ForeColor = Ctrl.ForeColor,
            .UseVisualStyleBackColor = TypeOf Ctrl Is ButtonBase AndAlso DirectCast(Ctrl, ButtonBase).UseVisualStyleBackColor})
        For Each Child As Control In Ctrl.Controls
            SaveColors(Child)
        Next
    End Sub

    Private Shared Sub ApplyControlColors(Ctrl As Control, IsDark As Boolean)
        If TypeOf Ctrl Is ToolStrip Then
            ThemeMenuText(DirectCast(Ctrl, ToolStrip), IsDark)
            Exit Sub
        End If

        Dim Saved As SavedColors = Nothing
        If Originals.TryGetValue(Ctrl, Saved) Then
            If IsDark Then
                If Saved.BackColor.IsSystemColor Then Ctrl.BackColor = DarkBackColor(Ctrl)
                If Saved.ForeColor.IsSystemColor Then Ctrl.ForeColor = COL_DARK_FG
                If TypeOf Ctrl Is Button Then DirectCast(Ctrl, Button).UseVisualStyleBackColor = False
            Else
                Ctrl.BackColor = Saved.BackColor
                Ctrl.ForeColor = Saved.ForeColor
                If TypeOf Ctrl Is ButtonBase Then DirectCast(Ctrl, ButtonBase).UseVisualStyleBackColor = Saved.UseVisualStyleBackColor
            End If
        End If

        If Ctrl.ContextMenuStrip IsNot Nothing Then ThemeMenuText(Ctrl.ContextMenuStrip, IsDark)
        For Each Child As Control In Ctrl.Controls
            ApplyControlColors(Child, IsDark)
        Next
    End Sub

    Private Shared Function DarkBackColor(Ctrl As Control) As Color
        If TypeOf Ctrl Is TextBoxBase OrElse TypeOf Ctrl Is ListBox OrElse TypeOf Ctrl Is ListView OrElse
           TypeOf Ctrl Is TreeView OrElse TypeOf Ctrl Is ComboBox OrElse TypeOf Ctrl Is UpDownBase Then
            Return COL_DARK_SCROLL_BG
        End If
        If TypeOf Ctrl Is Button Then Return COL_DARK_BUTTON
        Return COL_DARK_BG
    End Function

    ''' <summary>
    ''' Paints a menu bar or context menu and the text of all its items, drop-downs included.
    ''' Called again after items are added, since new items start with the default colours.
    ''' </summary>
    Public Shared Sub ThemeMenuText(Menu As ToolStrip, IsDark As Boolean)
        If Menu Is Nothing Then Exit Sub
        If IsDark Then
            Originals.GetValue(Menu, Function(k) New SavedColors With {.BackColor = Menu.BackColor, .ForeColor = Menu.ForeColor})
            Menu.BackColor = COL_DARK_BG
            Menu.ForeColor = COL_DARK_FG
        Else
            Dim Saved As SavedColors = Nothing
            If Originals.TryGetValue(Menu, Saved) Then
                Menu.BackColor = Saved.BackColor
                Menu.ForeColor = Saved.ForeColor
            End If
        End If
        ThemeItems(Menu.Items, IsDark)
    End Sub

    Private Shared Sub ThemeItems(Items As ToolStripItemCollection, IsDark As Boolean)
        For Each Item As ToolStripItem In Items
            If IsDark Then Item.ForeColor = COL_DARK_FG Else Item.ResetForeColor()
            Dim DropDownItem As ToolStripDropDownItem = TryCast(Item, ToolStripDropDownItem)
            If DropDownItem IsNot Nothing AndAlso DropDownItem.HasDropDownItems Then
                ThemeMenuText(DropDownItem.DropDown, IsDark)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the renderer every menu of the program draws with.
    ''' </summary>
    Public Shared Sub ApplyMenuTheme(IsDark As Boolean)
        If IsDark Then
            ToolStripManager.Renderer = New ToolStripProfessionalRenderer(New DarkColorTable) With {.RoundedEdges = False}
        Else
            ToolStripManager.RenderMode = ToolStripManagerRenderMode.Professional
        End If
    End Sub

    Private Class DarkColorTable
        Inherits ProfessionalColorTable

        Private Shared ReadOnly Selected As Color = Color.FromArgb(65, 65, 65)
        Private Shared ReadOnly Border As Color = Color.FromArgb(80, 80, 80)

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return Selected
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return Selected
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return Selected
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return Selected
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return Selected
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return Border
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return Border
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return Border
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return COL_DARK_BG
            End Get
        End Property
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return Selected
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Dark or light title bar (Windows 10 1809 and later). Elsewhere nothing is done.
    ''' </summary>
    Public Shared Sub UpdateWindowTheme(Frm As Form, FormTheme As Theme)
        If Frm Is Nothing OrElse Not Frm.IsHandleCreated Then Exit Sub
        SetTitleBar(Frm.Handle, IsDarkFor(FormTheme))
    End Sub

    Private Shared Sub SetTitleBar(Handle As IntPtr, IsDark As Boolean)
        If Not IsWindows OrElse Environment.OSVersion.Version.Major < 10 Then Exit Sub
        Try
            Dim Value As Integer = If(IsDark, 1, 0)
            ' Builds before 20H1 know the attribute as 19.
            If DwmSetWindowAttribute(Handle, DWMWA_USE_IMMERSIVE_DARK_MODE, Value, 4) <> 0 Then
                DwmSetWindowAttribute(Handle, DWMWA_USE_IMMERSIVE_DARK_MODE_OLD, Value, 4)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called from each form's WndProc before the base handler: a new window gets the title bar
    ''' of its theme, and with SYSTEM a change of the Windows colour setting recolours the form.
    ''' </summary>
    Public Shared Sub WndProc(Frm As Form, m As Message, FormTheme As Theme)
        Try
            Select Case m.Msg
                Case WM_CREATE
                    If FormTheme <> Theme.LIGHT Then SetTitleBar(m.HWnd, IsDarkFor(FormTheme))
                Case WM_SETTINGCHANGE
                    If FormTheme = Theme.SYSTEM AndAlso m.LParam <> IntPtr.Zero AndAlso
                       Marshal.PtrToStringUni(m.LParam) = "ImmersiveColorSet" Then
                        Dim IsDark As Boolean = IsDarkFor(FormTheme)
                        SetTitleBar(m.HWnd, IsDark)
                        Frm.BeginInvoke(Sub() ApplyFormColors(Frm, IsDark))
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A white copy of a black icon for dark backgrounds; alpha is kept.
    ''' </summary>
    Public Shared Function InvertIconBitmap(Source As Image) As Image
        Return InvertBitmap(Source)
    End Function

End Class
