' Translates the program's English interface text into a language loaded from a "<code>.lng" file
' in the Languages folder, and records texts that have no translation. SetLanguage loads key=value
' pairs into Texts under Locker, applies them to every open form, and starts a timer that
' reapplies them every 600 ms so that later controls and later text changes are caught. Each
' translated object keeps a TextState in a weak table with its English original and the text last
' written. That lets a return to English restore the originals, and it lets text set by other code
' become the new original. Failed lookups, minus text the module produced itself, collect in
' Missing, and SaveMissing merges them into a missing_<code>.txt file.
Imports System.Runtime.CompilerServices

Public Module ModLanguage

    ''' <summary>
    ''' This is the code that means no translation. IsEnglish compares against it ignoring case, and
    ''' no file is ever loaded for it.
    ''' </summary>
    Public Const DefaultLanguage As String = "en"

    Private _Current As String = DefaultLanguage
    ''' <summary>
    ''' Maps English text to translated text and is filled only by LoadFile. Keys compare ordinally,
    ''' so case and spacing must match, apart from the ampersand and whitespace fallbacks in
    ''' TryTranslate.
    ''' </summary>
    Private ReadOnly Texts As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds the keys ending in a colon or a space, longest first, which TranslatePrefix may match
    ''' at the start of longer text.
    ''' </summary>
    Private PrefixKeys As New List(Of String)
    ''' <summary>
    ''' Holds the English strings looked up without success since the last SetLanguage. NoteMissing
    ''' caps it at 2000, and SaveMissing writes it out.
    ''' </summary>
    Private ReadOnly Missing As New HashSet(Of String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Guards Texts, PrefixKeys, Missing and Produced, so a lookup never sees a table that
    ''' SetLanguage is halfway through refilling.
    ''' </summary>
    Private ReadOnly Locker As New Object
    ''' <summary>
    ''' Stores per-object state, keyed by a control, item, column or list owner. The weak table does
    ''' not keep its keys alive, so closed forms can still be collected.
    ''' </summary>
    Private ReadOnly States As New ConditionalWeakTable(Of Object, TextState)
    ''' <summary>
    ''' Tooltip texts are stored per ToolTip component and then per control, because one ToolTip
    ''' holds the texts of many controls.
    ''' </summary>
    Private ReadOnly ToolTipStates As New ConditionalWeakTable(Of ToolTip, Dictionary(Of Control, TextState))

    ''' <summary>
    ''' Controls and items with these names are never translated. Name matching ignores case.
    ''' </summary>
    Private ReadOnly SkipNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "lblTitle", "lblTime", "lblStation", "LblVolume"
    }
    ''' <summary>
    ''' ApplyToForm leaves alone any form whose Name or type name is in this set.
    ''' </summary>
    Private ReadOnly SkipForms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FrmInfo"
    }

    ''' <summary>
    ''' Original is the English text, and Applied is what the module last wrote or left in place. A
    ''' live text that differs from Applied was set by other code and becomes the new Original.
    ''' Hooked stops a second TextChanged handler from being attached.
    ''' </summary>
    Private Class TextState
        Public Original As String = ""
        Public Applied As String = ""
        Public Hooked As Boolean = False
    End Class

    ''' <summary>
    ''' Set on the first non-English language and never reset. While it is False and the language is
    ''' English, nothing was ever changed, so the walks and handlers skip all work.
    ''' </summary>
    Private EverTranslated As Boolean = False

    ''' <summary>
    ''' Gives each item a separate key object for its tooltip, because the item itself already keys
    ''' the state of its Text.
    ''' </summary>
    Private ReadOnly ToolTipKeys As New ConditionalWeakTable(Of ToolStripItem, Object)

    ''' <summary>
    ''' Caches, per form type, the ContextMenuStrip and ToolTip fields found by reflection, so
    ''' GetFields runs only once per type.
    ''' </summary>
    Private ReadOnly FieldCache As New Dictionary(Of Type, System.Reflection.FieldInfo())
    ''' <summary>
    ''' Records the translations this module returned, so that reading them back from controls does
    ''' not report them as missing.
    ''' </summary>
    Private ReadOnly Produced As New HashSet(Of String)(StringComparer.Ordinal)

    ''' <summary>
    ''' Created by StartTimer and disposed by StopTranslating. Because it is a Windows Forms timer,
    ''' its ticks run on the UI thread.
    ''' </summary>
    Private WithEvents ApplyTimer As System.Windows.Forms.Timer

    Public Event LanguageChanged(Code As String)

    Public ReadOnly Property LanguageFolder() As String
        Get
            Return IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Languages")
        End Get
    End Property

    Public ReadOnly Property CurrentLanguage() As String
        Get
            Return _Current
        End Get
    End Property

    Public ReadOnly Property IsEnglish() As Boolean
        Get
            Return String.Equals(_Current, DefaultLanguage, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Class LanguageInfo
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' Returns one entry per distinct lower-cased *.lng file name. Each is named by the file's ";
    ''' Name=" header, or by its code if there is none. English is added when no en.lng exists and
    ''' is sorted first, and the rest follow by display name, ignoring case. If reading the folder
    ''' fails, the list keeps what was found so far, plus English.
    ''' </summary>
    Public Function AvailableLanguages() As List(Of LanguageInfo)
        Dim Result As New List(Of LanguageInfo)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Try
            If IO.Directory.Exists(LanguageFolder) Then
                For Each File As String In IO.Directory.GetFiles(LanguageFolder, "*.lng")
                    Dim Code As String = IO.Path.GetFileNameWithoutExtension(File).ToLowerInvariant
                    ' Seen ignores case, so "DE.lng" and "de.lng" give a single entry, and the
                    ' first file returned wins.
                    If Code.Length = 0 OrElse Seen.Add(Code) = False Then
                        Continue For
                    End If
                    Result.Add(New LanguageInfo With {.Code = Code, .Name = ReadHeader(File, "Name", Code)})
                Next
            End If
        Catch ex As Exception
        End Try

        If Seen.Contains(DefaultLanguage) = False Then
            Result.Add(New LanguageInfo With {.Code = DefaultLanguage, .Name = "English"})
        End If

        ' For example, the codes fr (Français), en and de (Deutsch) sort to en, Deutsch, Français.
        Result.Sort(Function(a, b)
                        If a.Code = DefaultLanguage Then Return -1
                        If b.Code = DefaultLanguage Then Return 1
                        Return String.Compare(a.Name, b.Name, StringComparison.CurrentCultureIgnoreCase)
                    End Function)
        Return Result
    End Function

    ''' <summary>
    ''' Returns the two-letter code of the UI culture, such as "de", only when a matching .lng file
    ''' exists. Otherwise, or on any error, it returns English.
    ''' </summary>
    Public Function DefaultForThisPc() As String
        Try
            Dim Code As String = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLowerInvariant
            If IO.File.Exists(IO.Path.Combine(LanguageFolder, Code & ".lng")) Then
                Return Code
            End If
        Catch ex As Exception
        End Try
        Return DefaultLanguage
    End Function

    ''' <summary>
    ''' A blank code means the PC's default language. A code with no file leaves the table empty, so
    ''' every lookup fails and the text stays English.
    ''' </summary>
    Public Sub SetLanguage(Code As String)
        If String.IsNullOrWhiteSpace(Code) Then
            Code = DefaultForThisPc()
        End If
        ' Codes are lower-cased and trimmed before they are used in file names, so " DE " loads
        ' de.lng.
        Code = Code.Trim.ToLowerInvariant

        SyncLock Locker
            Texts.Clear()
            Missing.Clear()
            PrefixKeys = New List(Of String)
            _Current = Code

            If Not IsEnglish Then
                LoadFile(IO.Path.Combine(LanguageFolder, Code & ".lng"))
            End If

            ' Only keys of at least 4 characters that end in ":", ": " or " " become prefix
            ' candidates. They are sorted longest first, so "Next track: Intro" matches "Next
            ' track: " before it can match "Next ".
            PrefixKeys = Texts.Keys.Where(Function(k) k.Length >= 4 AndAlso (k.EndsWith(": ") OrElse k.EndsWith(":") OrElse k.EndsWith(" "))).OrderByDescending(Function(k) k.Length).ToList
        End SyncLock

        ' Because the flag stays True, switching back to English still walks the forms and
        ' restores their original texts.
        If Not IsEnglish Then EverTranslated = True
        ' The timer starts even for English, but its ticks return at once until something has been
        ' translated.
        StartTimer()
        ApplyToOpenForms()
        RaiseEvent LanguageChanged(_Current)
    End Sub

    ''' <summary>
    ''' Uses only the exact lookup with TryTranslate's fallbacks, with no line or prefix matching.
    ''' Null or empty input is returned as given, and a failed lookup returns the English and is
    ''' noted as missing.
    ''' </summary>
    Public Function T(English As String) As String
        If String.IsNullOrEmpty(English) OrElse IsEnglish Then
            Return English
        End If
        Dim Translated As String = Nothing
        If TryTranslate(English, Translated) Then
            Return Translated
        End If
        Return English
    End Function

    ''' <summary>
    ''' Translates the format string first and fills in the arguments afterwards, so the .lng key
    ''' keeps its placeholders, such as "{0} stations". If the translated format cannot take the
    ''' arguments, the English format is used instead, and an exception raised there goes to the
    ''' caller.
    ''' </summary>
    Public Function TF(English As String, ParamArray Args() As Object) As String
        Try
            Dim Result As String = String.Format(T(English), Args)
            If IsEnglish = False Then
                SyncLock Locker
                    ' Records the finished string as produced, so reading it back from a control
                    ' does not report it as missing.
                    NoteProduced(Result)
                End SyncLock
            End If
            Return Result
        Catch ex As FormatException
            Return String.Format(English, Args)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the whole text first. If that fails, multi-line text is translated line by line,
    ''' each line by exact lookup or else by prefix, and a single line is tried by prefix only. For
    ''' example, "Station: Radio X" with the key "Station: " becomes that key's value followed by
    ''' "Radio X".
    ''' </summary>
    Public Function TText(English As String) As String
        If String.IsNullOrEmpty(English) OrElse IsEnglish Then
            Return English
        End If
        Dim Translated As String = Nothing
        If TryTranslate(English, Translated) Then
            Return Translated
        End If
        ' CRLF and LF are treated alike, and the rejoined text always uses Environment.NewLine.
        Dim Text As String = English.Replace(vbCrLf, vbLf)
        If Text.Contains(vbLf) Then
            Dim Lines() As String = Text.Split(ControlChars.Lf)
            For i As Integer = 0 To Lines.Length - 1
                If Lines(i).Length = 0 Then Continue For
                Dim LineTranslated As String = Nothing
                If TryTranslate(Lines(i), LineTranslated) Then
                    Lines(i) = LineTranslated
                Else
                    Lines(i) = TranslatePrefix(Lines(i))
                End If
            Next
            Return String.Join(Environment.NewLine, Lines)
        End If
        Return TranslatePrefix(English)
    End Function

    ''' <summary>
    ''' Translates the string entries of a list in place, such as a combo box's items. Owner, when
    ''' given, keys the stored state, and otherwise the list itself does. Originals and the last
    ''' applied texts are kept as LF-joined strings, so a later call can retranslate them or restore
    ''' the English. A changed item count discards the stored state, and the current texts become
    ''' the new originals.
    ''' </summary>
    Public Sub TranslateItems(Items As IList, Optional Owner As Object = Nothing)
        If Items Is Nothing Then Exit Sub

        Dim Key As Object = If(Owner, Items)
        Dim Originals As List(Of String) = Nothing
        Dim Applied() As String = Nothing
        Dim State As TextState = Nothing
        If States.TryGetValue(Key, State) Then
            ' An item text that itself contains LF splits into extra pieces, so the counts differ
            ' and the state is rebuilt from the current texts.
            Originals = State.Original.Split(ControlChars.Lf).ToList
            Applied = State.Applied.Split(ControlChars.Lf)
            If Originals.Count <> Items.Count OrElse Applied.Length <> Items.Count Then Originals = Nothing
        End If

        If Originals Is Nothing Then
            Originals = ItemTexts(Items)
            State = New TextState
            States.AddOrUpdate(Key, State)
            Applied = Originals.ToArray
        End If

        ' Items that are not strings are left as they are but still counted, so positions stay
        ' aligned with the stored lists.
        For i As Integer = 0 To Math.Min(Items.Count, Originals.Count) - 1
            If TypeOf Items(i) Is String Then
                ' An item whose text differs from what was last shown was replaced by the caller.
                If String.Equals(CStr(Items(i)), Applied(i), StringComparison.Ordinal) = False Then Originals(i) = CStr(Items(i))
                Dim Wanted As String = If(IsEnglish, Originals(i), T(Originals(i)))
                If String.Equals(CStr(Items(i)), Wanted, StringComparison.Ordinal) = False Then
                    ' An item is written only when its text must change, so an unchanged list is
                    ' not rewritten.
                    Items(i) = Wanted
                End If
            End If
        Next

        State.Original = Join(Originals.ToArray, vbLf)
        ' The applied texts are read back from the list, so the next call compares against what
        ' the list actually holds.
        State.Applied = Join(ItemTexts(Items).ToArray, vbLf)
    End Sub

    ' The text of each list item, "" for an empty one.
    Private Function ItemTexts(Items As IList) As List(Of String)
        Dim Texts As New List(Of String)
        For Each Item In Items
            Texts.Add(If(Item Is Nothing, "", Item.ToString))
        Next
        Return Texts
    End Function

    ''' <summary>
    ''' Translates the form caption, every control inside the form, and the context menus and
    ''' tooltips held in the form's fields. The whole pass is skipped if nothing was ever
    ''' translated. An exception ends the pass for that form without reaching the caller.
    ''' </summary>
    Public Sub ApplyToForm(Frm As Form)
        If Frm Is Nothing OrElse Frm.IsDisposed Then Exit Sub
        If SkipForms.Contains(Frm.Name) OrElse SkipForms.Contains(Frm.GetType.Name) Then Exit Sub
        If IsEnglish AndAlso EverTranslated = False Then Exit Sub

        Try
            TranslateObject(Frm, Function() Frm.Text, Sub(v) Frm.Text = v, True)
            WalkControls(Frm)
            WalkFields(Frm)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ApplyToOpenForms()
        Dim Forms As List(Of Form)
        Try
            ' The open forms are copied to a list first, so forms that open or close during the
            ' pass do not change the collection being walked.
            Forms = System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
        Catch ex As Exception
            Exit Sub
        End Try
        For Each Frm As Form In Forms
            ApplyToForm(Frm)
        Next
    End Sub

    ''' <summary>
    ''' Writes each missing text as a key=value line with the English on both sides, for a
    ''' translator to replace the value. The file's existing lines are merged in, duplicates that
    ''' differ only in case collapse to one, and the file is rewritten sorted. Nothing happens for
    ''' English or when nothing is missing.
    ''' </summary>
    Public Sub SaveMissing()
        Dim Lines As List(Of String)
        SyncLock Locker
            If IsEnglish OrElse Missing.Count = 0 Then Exit Sub
            ' The lines are built inside the lock and written outside it, so file access does not
            ' hold up lookups.
            Lines = Missing.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).Select(Function(x) EscapeKey(x) & "=" & EscapeValue(x)).ToList
        End SyncLock

        Try
            IO.Directory.CreateDirectory(LanguageFolder)
            Dim FileName As String = IO.Path.Combine(LanguageFolder, "missing_" & _Current & ".txt")
            Dim Existing As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If IO.File.Exists(FileName) Then
                For Each Line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
                    ' Comment lines, including the header this method writes, are dropped here and
                    ' written again below.
                    If Line.Length > 0 AndAlso Line.StartsWith(";") = False Then
                        Existing.Add(Line)
                    End If
                Next
            End If
            For Each Line As String In Lines
                Existing.Add(Line)
            Next

            Dim Writer As New System.Text.StringBuilder
            Writer.AppendLine("; Texts without a " & _Current & " translation, seen while using the program.")
            Writer.AppendLine("; Translate the part after the = and copy the lines into " & _Current & ".lng")
            For Each Line As String In Existing
                Writer.AppendLine(Line)
            Next
            ' The file is written as UTF-8 without a byte-order mark, matching the UTF-8 that
            ' LoadFile reads.
            IO.File.WriteAllText(FileName, Writer.ToString, New System.Text.UTF8Encoding(False))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StartTimer()
        ' Only one timer is ever created, so later SetLanguage calls keep the one already running.
        If ApplyTimer IsNot Nothing Then Exit Sub
        ApplyTimer = New System.Windows.Forms.Timer With {.Interval = 600}
        ApplyTimer.Start()
    End Sub

    ''' <summary>
    ''' Each tick walks all open forms again, which picks up new forms, new controls and changed
    ''' texts.
    ''' </summary>
    Private Sub ApplyTimer_Tick(sender As Object, e As EventArgs) Handles ApplyTimer.Tick
        If IsEnglish AndAlso EverTranslated = False Then Exit Sub
        ApplyToOpenForms()
    End Sub

    ''' <summary>
    ''' Stops only the periodic pass, so TextChanged handlers already attached keep working. A later
    ''' SetLanguage starts a new timer.
    ''' </summary>
    Public Sub StopTranslating()
        If ApplyTimer IsNot Nothing Then
            ApplyTimer.Stop()
            ApplyTimer.Dispose()
            ApplyTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Input controls are skipped because their text is user data, but their children and context
    ''' menus are still visited. Labels, buttons, group boxes and tab pages get their Text
    ''' translated and a TextChanged hook. List view column headers use the exact lookup only.
    ''' </summary>
    Private Sub WalkControls(Parent As Control)
        For Each Ctl As Control In Parent.Controls
            If SkipNames.Contains(Ctl.Name) Then Continue For
            Select Case True
                Case TypeOf Ctl Is TextBoxBase, TypeOf Ctl Is ComboBox, TypeOf Ctl Is ListBox,
                     TypeOf Ctl Is NumericUpDown, TypeOf Ctl Is TreeView, TypeOf Ctl Is DateTimePicker
                    ' input: user data
                Case TypeOf Ctl Is ToolStrip
                    WalkItems(DirectCast(Ctl, ToolStrip).Items)
                Case TypeOf Ctl Is ListView
                    For Each Column As ColumnHeader In DirectCast(Ctl, ListView).Columns
                        TranslateObject(Column, Function() Column.Text, Sub(v) Column.Text = v, False)
                    Next
                Case TypeOf Ctl Is Label, TypeOf Ctl Is ButtonBase, TypeOf Ctl Is GroupBox,
                     TypeOf Ctl Is TabPage
                    TranslateObject(Ctl, Function() Ctl.Text, Sub(v) Ctl.Text = v, True)
                    HookTextChanged(Ctl)
            End Select
            If Ctl.ContextMenuStrip IsNot Nothing Then
                WalkItems(Ctl.ContextMenuStrip.Items)
            End If
            ' A ToolStrip's children are handled through its Items, so they are not walked again
            ' as controls.
            If Ctl.HasChildren AndAlso Not TypeOf Ctl Is ToolStrip Then
                WalkControls(Ctl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The Text of an item is translated only when its Tag is empty or a string. The tooltip of
    ''' every item except separators and hosted controls is translated, and drop-down submenus are
    ''' followed recursively.
    ''' </summary>
    Private Sub WalkItems(Items As ToolStripItemCollection)
        For Each Item As ToolStripItem In Items
            If SkipNames.Contains(Item.Name) Then Continue For
            If TypeOf Item Is ToolStripSeparator OrElse TypeOf Item Is ToolStripControlHost Then Continue For
            If Item.Tag Is Nothing OrElse TypeOf Item.Tag Is String Then
                TranslateObject(Item, Function() Item.Text, Sub(v) Item.Text = v, True)
                HookTextChanged(Item)
            End If
            TranslateObject(ToolTipKey(Item), Function() Item.ToolTipText, Sub(v) Item.ToolTipText = v, True)
            Dim Drop As ToolStripDropDownItem = TryCast(Item, ToolStripDropDownItem)
            If Drop IsNot Nothing AndAlso Drop.HasDropDownItems Then
                WalkItems(Drop.DropDownItems)
            End If
        Next
    End Sub

    Private Function ToolTipKey(Item As ToolStripItem) As Object
        ' GetValue creates the key once per item and returns the same object on later passes, so
        ' the tooltip's state persists.
        Return ToolTipKeys.GetValue(Item, Function(x) New Object)
    End Function

    ''' <summary>
    ''' Context menus and tooltips are components rather than controls, so they are found among the
    ''' form's fields instead of in its Controls collection.
    ''' </summary>
    Private Sub WalkFields(Frm As Form)
        Dim Fields() As Reflection.FieldInfo = Nothing
        Dim T As Type = Frm.GetType
        If FieldCache.TryGetValue(T, Fields) = False Then
            Fields = T.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).
                Where(Function(f) GetType(ContextMenuStrip).IsAssignableFrom(f.FieldType) OrElse GetType(ToolTip).IsAssignableFrom(f.FieldType)).ToArray
            FieldCache(T) = Fields
        End If
        For Each Field As Reflection.FieldInfo In Fields
            Dim Value As Object = Nothing
            Try
                Value = Field.GetValue(Frm)
            Catch ex As Exception
                ' A field that cannot be read is skipped, and the remaining fields are still
                ' processed.
                Continue For
            End Try
            If Value Is Nothing Then Continue For
            If TypeOf Value Is ContextMenuStrip Then
                WalkItems(DirectCast(Value, ContextMenuStrip).Items)
            ElseIf TypeOf Value Is ToolTip Then
                TranslateToolTips(DirectCast(Value, ToolTip), Frm)
            End If
        Next
    End Sub

    Private Sub TranslateToolTips(Tip As ToolTip, Root As Control)
        Dim Map As Dictionary(Of Control, TextState) = ToolTipStates.GetValue(Tip, Function(x) New Dictionary(Of Control, TextState))
        TranslateToolTipsOf(Tip, Root, Map)
    End Sub

    Private Sub TranslateToolTipsOf(Tip As ToolTip, Parent As Control, Map As Dictionary(Of Control, TextState))
        For Each Ctl As Control In Parent.Controls
            Dim Original As String = Tip.GetToolTip(Ctl)
            ' A control already in the map is visited even when its tip is now empty, so that a
            ' cleared tip updates its stored state.
            If Original.Length > 0 OrElse Map.ContainsKey(Ctl) Then
                Dim State As TextState = Nothing
                If Map.TryGetValue(Ctl, State) = False Then
                    State = New TextState With {.Original = Original, .Applied = Original}
                    Map(Ctl) = State
                ElseIf Original <> State.Applied Then
                    State.Original = Original
                End If
                ' Tips may span several lines, so TText is used to match each line on its own.
                Dim Translated As String = If(IsEnglish, State.Original, TText(State.Original))
                State.Applied = Translated
                If Translated <> Original Then
                    Tip.SetToolTip(Ctl, Translated)
                End If
            End If
            If Ctl.HasChildren Then
                TranslateToolTipsOf(Tip, Ctl, Map)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the current text, decides which English original it stands for, and writes the
    ''' translation back only if it differs. Text that is empty on first sight is not recorded, so
    ''' it is tried again on the next pass. For example, a label showing "Stop" gets Original and
    ''' Applied set to "Stop", then gets the German text, which Applied records. A later "Play" set
    ''' by code differs from Applied and becomes the new Original.
    ''' </summary>
    Private Sub TranslateObject(Key As Object, GetText As Func(Of String), SetText As Action(Of String), AllowPrefix As Boolean)
        Dim English As String = GetText()
        If English Is Nothing Then English = ""
        Dim State As TextState = Nothing
        If States.TryGetValue(Key, State) = False Then
            If English.Length = 0 Then Exit Sub
            State = New TextState With {.Original = English, .Applied = English}
            States.AddOrUpdate(Key, State)
        ElseIf String.Equals(English, State.Applied, StringComparison.Ordinal) = False Then
            State.Original = English
        End If

        Dim Translated As String
        If IsEnglish Then
            Translated = State.Original
        ElseIf AllowPrefix Then
            ' AllowPrefix selects TText with its line and prefix matching. When it is False, as
            ' for column headers, only T's exact lookup is used.
            Translated = TText(State.Original)
        Else
            Translated = T(State.Original)
        End If

        State.Applied = Translated
        ' When a write raises TextChanged, the hooked handler finds the text equal to Applied and
        ' ends without writing again.
        If String.Equals(Translated, English, StringComparison.Ordinal) = False Then
            SetText(Translated)
        End If
    End Sub

    ''' <summary>
    ''' Hooks only objects that already have state, so text that other code sets is translated at
    ''' once rather than at the next tick.
    ''' </summary>
    Private Sub HookTextChanged(Target As Object)
        Dim State As TextState = Nothing
        If States.TryGetValue(Target, State) = False OrElse State.Hooked Then Exit Sub
        State.Hooked = True

        If TypeOf Target Is Control Then
            AddHandler DirectCast(Target, Control).TextChanged, AddressOf Target_TextChanged
        ElseIf TypeOf Target Is ToolStripItem Then
            AddHandler DirectCast(Target, ToolStripItem).TextChanged, AddressOf Target_TextChanged
        End If
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed, so a failed translation never breaks the code that set the text.
    ''' </summary>
    Private Sub Target_TextChanged(sender As Object, e As EventArgs)
        If IsEnglish AndAlso EverTranslated = False Then Exit Sub
        Try
            If TypeOf sender Is Control Then
                Dim Ctl As Control = DirectCast(sender, Control)
                If Ctl.IsDisposed Then Exit Sub
                TranslateObject(Ctl, Function() Ctl.Text, Sub(v) Ctl.Text = v, True)
            ElseIf TypeOf sender Is ToolStripItem Then
                Dim Item As ToolStripItem = DirectCast(sender, ToolStripItem)
                TranslateObject(Item, Function() Item.Text, Sub(v) Item.Text = v, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tries three lookups under the lock: the text as given, the text without single ampersand
    ''' mnemonic markers, and the trimmed text with its outer whitespace put back around the result.
    ''' For example, "  Stop " with the key "Stop" returns two spaces, the translation and one
    ''' space. A text that fails all three is noted as missing.
    ''' </summary>
    Private Function TryTranslate(English As String, ByRef Result As String) As Boolean
        SyncLock Locker
            If Texts.TryGetValue(English, Result) Then
                NoteProduced(Result)
                Return True
            End If

            ' ChrW(1) holds each "&&" while the single ampersands are removed, so "&Save && Exit"
            ' is looked up as "Save & Exit".
            Dim HotOut As String = English.Replace("&&", ChrW(1)).Replace("&", "").Replace(ChrW(1), "&")
            If HotOut <> English AndAlso Texts.TryGetValue(HotOut, Result) Then Return True

            Dim Trimmed As String = English.Trim
            If Trimmed <> English AndAlso Trimmed.Length > 0 AndAlso Texts.TryGetValue(Trimmed, Result) Then
                ' The leading whitespace is the part before where TrimStart begins, and the
                ' trailing whitespace is the part after the TrimEnd length.
                Result = English.Substring(0, English.Length - English.TrimStart.Length) & Result & English.Substring(English.TrimEnd.Length)
                Return True
            End If

            NoteMissing(English)
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' The text must be longer than the key, so a text equal to a key is left to the exact lookup.
    ''' If no prefix matches, the part before the first ": " is looked up as a heading when that
    ''' colon sits at index 2 to 39. For example, "Bitrate: 128" becomes the translated "Bitrate"
    ''' plus ": 128".
    ''' </summary>
    Private Function TranslatePrefix(English As String) As String
        SyncLock Locker
            For Each Key As String In PrefixKeys
                If English.Length > Key.Length AndAlso English.StartsWith(Key, StringComparison.Ordinal) Then
                    Return Texts(Key) & English.Substring(Key.Length)
                End If
            Next
        End SyncLock

        Dim Colon As Integer = English.IndexOf(": ", StringComparison.Ordinal)
        If Colon > 1 AndAlso Colon < 40 Then
            Dim Head As String = English.Substring(0, Colon)
            Dim HeadTranslated As String = Nothing
            SyncLock Locker
                If Texts.TryGetValue(Head, HeadTranslated) Then
                    Return HeadTranslated & English.Substring(Colon)
                End If
            End SyncLock
        End If

        Return English
    End Function

    ''' <summary>
    ''' Keeps only texts worth a translator's attention: 2 to 300 characters, at least one letter,
    ''' no URL or drive path, nothing this module produced, and at most 2000 entries in all.
    ''' </summary>
    Private Sub NoteMissing(English As String)
        If IsEnglish OrElse English.Length < 2 OrElse English.Length > 300 Then Exit Sub
        If English.Any(Function(c) Char.IsLetter(c)) = False Then Exit Sub
        If English.Contains("://") OrElse English.Contains(":\") Then Exit Sub
        If IsOurOwnOutput(English) Then Exit Sub
        If Missing.Count >= 2000 Then Exit Sub
        Missing.Add(English)
    End Sub

    Private Sub NoteProduced(Text As String)
        ' Once the set holds more than 5000 entries nothing more is added, which bounds both
        ' memory and the cost of IsOurOwnOutput.
        If String.IsNullOrEmpty(Text) OrElse Produced.Count > 5000 Then Exit Sub
        Produced.Add(Text)
    End Sub

    ''' <summary>
    ''' A text counts as the module's own if it equals a produced translation or starts with one of
    ''' at least four characters, such as a translated prefix followed by a value. Every produced
    ''' entry is scanned on each call.
    ''' </summary>
    Private Function IsOurOwnOutput(Text As String) As Boolean
        If Produced.Contains(Text) Then Return True
        For Each Shown In Produced
            If Shown.Length >= 4 AndAlso Text.StartsWith(Shown, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Skips empty lines, lines starting with ; or #, lines with no unescaped = after the first
    ''' character, and entries with an empty key or value. A later line with the same key replaces
    ''' an earlier one, and a read error keeps whatever was loaded before it.
    ''' </summary>
    Private Sub LoadFile(FileName As String)
        If IO.File.Exists(FileName) = False Then Exit Sub
        Try
            For Each Line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
                If Line.Length = 0 OrElse Line.StartsWith(";") OrElse Line.StartsWith("#") Then Continue For
                Dim Sep As Integer = FindSeparator(Line)
                If Sep <= 0 Then Continue For
                Dim Key As String = Unescape(Line.Substring(0, Sep))
                Dim Value As String = Unescape(Line.Substring(Sep + 1))
                If Key.Length = 0 OrElse Value.Length = 0 Then Continue For
                ' A key's trailing whitespace is copied onto a value that lacks a trailing space,
                ' so a prefix key such as "Next " keeps a gap before the text appended to it.
                If Key.EndsWith(" ") AndAlso Not Value.EndsWith(" ") Then
                    Value &= Key.Substring(Key.TrimEnd.Length)
                End If
                Texts(Key) = Value
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A backslash skips the character after it, so only an unescaped = counts. For example,
    ''' "a\=b=c" splits at index 4.
    ''' </summary>
    Private Function FindSeparator(Line As String) As Integer
        Dim Index As Integer = 0
        Do While Index < Line.Length
            If Line(Index) = "\"c Then
                Index += 2
            ElseIf Line(Index) = "="c Then
                Return Index
            Else
                Index += 1
            End If
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' Handles \=, \\ and \n, which becomes Environment.NewLine. Any other backslash pair is kept
    ''' as written, and a lone trailing backslash stays.
    ''' </summary>
    Private Function Unescape(Value As String) As String
        If Value.IndexOf("\"c) < 0 Then Return Value
        Dim Result As New System.Text.StringBuilder(Value.Length)
        Dim Index As Integer = 0
        Do While Index < Value.Length
            Dim C As Char = Value(Index)
            If C = "\"c AndAlso Index + 1 < Value.Length Then
                Select Case Value(Index + 1)
                    Case "="c
                        Result.Append("="c)
                    Case "\"c
                        Result.Append("\"c)
                    Case "n"c
                        Result.Append(Environment.NewLine)
                    Case Else
                        Result.Append(C).Append(Value(Index + 1))
                End Select
                Index += 2
            Else
                Result.Append(C)
                Index += 1
            End If
        Loop
        Return Result.ToString
    End Function

    Private Function EscapeKey(Value As String) As String
        ' The = is escaped so that FindSeparator does not split inside the key.
        Return Value.Replace("\", "\\").Replace("=", "\=").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
    End Function

    Private Function EscapeValue(Value As String) As String
        ' Values need no escaped = because only the first unescaped = separates the key from the
        ' value.
        Return Value.Replace("\", "\\").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
    End Function

    ''' <summary>
    ''' Looks for a comment line such as "; Name=Deutsch", matching the name while ignoring case.
    ''' ReadLines streams the file, so reading stops at the first non-empty value. No match or any
    ''' error returns Fallback.
    ''' </summary>
    Private Function ReadHeader(FileName As String, Name As String, Fallback As String) As String
        Try
            For Each Line As String In IO.File.ReadLines(FileName, System.Text.Encoding.UTF8)
                If Line.StartsWith(";") = False Then Continue For
                Dim Comment As String = Line.TrimStart(";"c, " "c)
                If Comment.StartsWith(Name & "=", StringComparison.OrdinalIgnoreCase) = False Then Continue For
                Dim Result As String = Comment.Substring(Name.Length + 1).Trim
                If Result.Length > 0 Then Return Result
            Next
        Catch ex As Exception
        End Try
        Return Fallback
    End Function

End Module
