' Keeps named application settings in memory and stores them in a SQLite table with one row per
' name: SettingName, SettingValue as text and SettingType as a type tag. The constructor resolves
' the connection and creates the table, and every later call is a no-op unless that succeeded.
' Reads go through GetItem, which may first run a partial Reload. Writes only change memory, and
' Save pushes the whole set to the database in one transaction. One lock guards the dictionary and
' the pending sets, and database work runs outside it on snapshots.
Imports System.Data.SQLite
Imports System.Globalization

Public Class ClsMySettings

    ''' <summary>
    ''' One setting held as text, with the type tag that StringToValue and ValueToString use to
    ''' convert it, plus the default that Reset and Reload(True) restore.
    ''' </summary>
    Private Class SettingItem
        Public Name As String = ""
        Public TypeName As String = "STRING"
        Public DefaultValue As String = ""
        Public CurrentValue As String = ""
    End Class

#Region "Constants"

    Const DefaultTableName As String = "tblSettings"

#End Region

#Region "Local Variables"

    ''' <summary>
    ''' Cleaned table name; QuotedTableName escapes it before it goes into any SQL.
    ''' </summary>
    Private ReadOnly nTablename As String
    ''' <summary>
    ''' Stays Nothing when no database name is given, which is also the case where LoadedCorrectly
    ''' stays False.
    ''' </summary>
    Private ReadOnly dbConnection As String
    Private ReadOnly bdebug As Boolean = False
    ''' <summary>
    ''' Set only at the end of a successful constructor, and checked at the top of every mutating or
    ''' reading path.
    ''' </summary>
    Private ReadOnly _LoadedCorrectly As Boolean = False
    ''' <summary>
    ''' Guards Items, Removed, Added and NeedsReload; database I/O is never done while holding it.
    ''' </summary>
    Private ReadOnly Locker As New Object
    ''' <summary>
    ''' Case-insensitive, so "Volume" and "VOLUME" are the same setting.
    ''' </summary>
    Private ReadOnly Items As New Dictionary(Of String, SettingItem)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Names dropped from memory whose rows Save still has to delete; Add and SetValue take a name
    ''' back out so it is not deleted.
    ''' </summary>
    Private ReadOnly Removed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set by Add with AutoReload; the next GetItem sees it and runs Reload(False, True).
    ''' </summary>
    Private NeedsReload As Boolean = False
    ''' <summary>
    ''' Names new since the last reload and not set since. The reload that AutoReload asks for
    ''' loads only these, so values set and not yet saved are kept.
    ''' </summary>
    Private ReadOnly Added As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Message plus exception text from the last SetError call; it is not cleared by later
    ''' successful calls.
    ''' </summary>
    Private _LastError As String = ""

#End Region

#Region "Public Events"

    ''' <summary>
    ''' Raised by SetError. A failure during construction fires before a caller can attach a
    ''' handler, so LoadedCorrectly and LastError are the way to see it.
    ''' </summary>
    Public Event SettingsError(Message As String, Ex As Exception)

#End Region

#Region "Public Enumerates"

    ''' <summary>
    ''' The numbers are not contiguous; only TypeNameFromEnum turns them into stored tags, and
    ''' AUTOMATIC means the tag is taken from the value's runtime type.
    ''' </summary>
    Public Enum SettingType
        AUTOMATIC = -1
        stBool = 0
        stByte = 1
        stSByte = 8
        stChar = 2
        stDate = 3
        stDecimal = 4
        stDouble = 5
        stSingle = 10
        stShort = 9
        stInteger = 6
        stLong = 7
        stUSHORT = 20
        stUINT = 18
        stULONG = 19
        stColor = 11
        stString = 15
    End Enum

#End Region

#Region "Public Properties"

    Public ReadOnly Property TableName As String
        Get
            Return nTablename
        End Get
    End Property

    Public ReadOnly Property LoadedCorrectly As Boolean
        Get
            Return _LoadedCorrectly
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return _LastError
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy taken under the lock, so the caller can enumerate it while other threads add
    ''' or remove settings.
    ''' </summary>
    Public ReadOnly Property SettingNames As List(Of String)
        Get
            SyncLock Locker
                Return Items.Keys.ToList()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            SyncLock Locker
                Return Items.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reads return the converted object from GetValue, and writes use SetValue's type rules, so an
    ''' existing setting keeps its stored type.
    ''' </summary>
    Default Public Property Item(SettingName As String) As Object
        Get
            Return GetValue(SettingName)
        End Get
        Set(SettingValue As Object)
            SetValue(SettingName, SettingValue)
        End Set
    End Property

#End Region

#Region "Public Methods"

    Public Sub New(DB_Name As String, Optional nDebug As Boolean = False, Optional TableName As String = DefaultTableName)
        ' A blank table name falls back to tblSettings.
        nTablename = If(String.IsNullOrWhiteSpace(TableName), DefaultTableName, TableName.Trim())
        If nDebug Then
            bdebug = True
        End If
        If String.IsNullOrWhiteSpace(DB_Name) Then
            SetError("No database name given", Nothing)
            Return
        End If
        Try
            ' Any text containing "Data Source=" is used as a full connection string; anything
            ' else is a file path.
            If DB_Name.IndexOf("Data Source=", StringComparison.OrdinalIgnoreCase) > -1 Then
                dbConnection = DB_Name
            Else
                Dim Path As String = DB_Name.Trim()
                ' A relative path such as "data\settings.db" becomes a path under the
                ' application's startup folder, and the folder is created if missing.
                If Not IO.Path.IsPathRooted(Path) Then
                    Path = IO.Path.Combine(Application.StartupPath, Path)
                End If
                Dim Dir As String = IO.Path.GetDirectoryName(Path)
                If Dir.Length > 0 Then
                    If Not IO.Directory.Exists(Dir) Then
                        IO.Directory.CreateDirectory(Dir)
                    End If
                End If
                dbConnection = $"Data Source={Path};Version=3;"
            End If
            Using MyConnection As New SQLiteConnection(dbConnection)
                MyConnection.Open()
                Using trans As SQLiteTransaction = MyConnection.BeginTransaction()
                    Using cmd As New SQLiteCommand(MyConnection)
                        cmd.Transaction = trans
                        ' The unique index lets Save's REPLACE overwrite an existing row for a
                        ' name instead of adding a duplicate.
                        cmd.CommandText =
                        "CREATE TABLE IF NOT EXISTS " & QuotedTableName & " (SettingName TEXT NOT NULL, SettingValue TEXT, SettingType TEXT);" &
                        "CREATE UNIQUE INDEX IF NOT EXISTS idx_settings ON " & QuotedTableName & " (SettingName);"
                        cmd.ExecuteNonQuery()
                    End Using
                    trans.Commit()
                End Using
            End Using
            _LoadedCorrectly = True
        Catch ex As Exception
            ' On failure the object stays usable but inert: Add, SetValue, Save and the reads all
            ' return early or return defaults.
            SetError("Creating the settings table failed", ex)
            _LoadedCorrectly = False
        End Try
    End Sub

    Public Sub Add(SettingName As String,
                   SettingValue As Object,
                   Optional SettingType As SettingType = SettingType.AUTOMATIC,
                   Optional AutoReload As Boolean = True)
        If Not _LoadedCorrectly Then
            Return
        End If
        If String.IsNullOrWhiteSpace(SettingName) Then
            Return
        End If

        ' Add("Volume", 5) stores tag "INT32" and text "5", and Add("Volume", 5, stLong) stores
        ' "INT64".
        Dim StoredType As String = If(SettingType = ClsMySettings.SettingType.AUTOMATIC,
                              TypeNameFromValue(SettingValue),
                              TypeNameFromEnum(SettingType))
        Dim DefValue As String = ValueToString(SettingValue, StoredType)

        SyncLock Locker
            Dim WasExisting As SettingItem = Nothing
            ' For a known name, only the type and default change, and the current value is left as
            ' it is.
            If Items.TryGetValue(SettingName, WasExisting) Then
                WasExisting.TypeName = StoredType
                WasExisting.DefaultValue = DefValue
                If WasExisting.CurrentValue Is Nothing Then
                    WasExisting.CurrentValue = DefValue
                End If
            Else
                Items(SettingName) = New SettingItem With {
                        .Name = SettingName,
                        .TypeName = StoredType,
                        .DefaultValue = DefValue,
                        .CurrentValue = DefValue}
                ' The name is marked so a pending auto-reload fills it from the database; a value
                ' saved earlier then replaces the default just given.
                Added.Add(SettingName)
            End If
            ' Re-adding a name that was removed cancels its pending delete.
            Removed.Remove(SettingName)
            If AutoReload Then
                NeedsReload = True
            End If
        End SyncLock
    End Sub

    Public Sub Remove(SettingName As String)
        If Not _LoadedCorrectly Then
            Return
        End If

        SyncLock Locker
            ' Only names that were in memory are queued; the row itself goes at the next Save.
            If Items.Remove(SettingName) Then
                If Not Removed.Contains(SettingName) Then
                    Removed.Add(SettingName)
                End If
            End If
        End SyncLock
    End Sub

    Public Function Contains(SettingName As String) As Boolean
        SyncLock Locker
            Return Items.ContainsKey(SettingName)
        End SyncLock
    End Function

    Public Function GetValue(SettingName As String) As Object
        Dim Item As SettingItem = GetItem(SettingName)
        If Item Is Nothing Then
            Return Nothing
        End If

        ' If the text does not parse under its tag, StringToValue returns the raw string rather
        ' than failing.
        Return StringToValue(Item.CurrentValue, Item.TypeName)
    End Function

    Public Function GetValue(Of T)(SettingName As String, DefaultValue As T) As T
        Try
            Dim obj As Object = GetValue(SettingName)
            If obj Is Nothing Then Return DefaultValue
            ' Stored "42" with tag INT32 comes back as an Integer, so GetValue(Of Long) goes
            ' through ChangeType and returns 42L; text that cannot convert, such as "abc" for
            ' Integer, throws inside and returns DefaultValue.
            If TypeOf obj Is T Then Return CType(obj, T)
            Return CType(Convert.ChangeType(obj, GetType(T), CultureInfo.InvariantCulture), T)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    Public Function GetString(SettingName As String, Optional DefaultValue As String = "") As String
        Dim Item As SettingItem = GetItem(SettingName)
        If Item Is Nothing OrElse Item.CurrentValue Is Nothing Then
            Return DefaultValue
        End If

        ' Returns the stored text exactly, with no conversion by type.
        Return Item.CurrentValue
    End Function

    Public Function GetInteger(SettingName As String, Optional DefaultValue As Integer = 0) As Integer
        Return GetValue(Of Integer)(SettingName, DefaultValue)
    End Function

    Public Function GetLong(SettingName As String, Optional DefaultValue As Long = 0L) As Long
        Return GetValue(Of Long)(SettingName, DefaultValue)
    End Function

    Public Function GetBoolean(SettingName As String, Optional DefaultValue As Boolean = False) As Boolean
        Dim Item As SettingItem = GetItem(SettingName)
        If Item Is Nothing Then
            Return DefaultValue
        End If

        ' Parses the text whatever the stored tag is, so "yes" reads True and "2" yields
        ' DefaultValue.
        Return ParseBoolean(Item.CurrentValue, DefaultValue)
    End Function

    Public Function GetDouble(SettingName As String, Optional DefaultValue As Double = 0) As Double
        Return GetValue(Of Double)(SettingName, DefaultValue)
    End Function

    Public Function GetDate(SettingName As String, Optional DefaultValue As Date = Nothing) As Date
        Dim Item As SettingItem = GetItem(SettingName)
        If Item Is Nothing Then
            Return DefaultValue
        End If

        Dim TempDate As Date
        ' Tries the invariant round-trip form that ValueToString writes first, then the current
        ' culture's format.
        If Date.TryParse(Item.CurrentValue,
                         CultureInfo.InvariantCulture,
                         DateTimeStyles.RoundtripKind,
                         TempDate) Then
            Return TempDate
        End If

        If Date.TryParse(Item.CurrentValue, TempDate) Then
            Return TempDate
        End If

        Return DefaultValue
    End Function

    Public Function GetColor(SettingName As String, Optional DefaultValue As Color = Nothing) As Color
        Dim Item As SettingItem = GetItem(SettingName)
        If Item Is Nothing Then
            ' A missing name gives the default, and with none given that is Color.Empty.
            Return If(DefaultValue = Nothing, Color.Empty, DefaultValue)
        End If

        Return StringToColor(Item.CurrentValue, DefaultValue)
    End Function

    Public Sub SetValue(SettingName As String, SettingValue As Object)
        If Not _LoadedCorrectly OrElse String.IsNullOrWhiteSpace(SettingName) Then
            Return
        End If

        SyncLock Locker
            Dim Item As SettingItem = Nothing
            ' A name not seen before takes its tag from the value and uses that value as its
            ' default too.
            If Not Items.TryGetValue(SettingName, Item) Then
                Dim StoredType As String = TypeNameFromValue(SettingValue)
                Item = New SettingItem With {
                        .Name = SettingName,
                        .TypeName = StoredType,
                        .DefaultValue = ValueToString(SettingValue, StoredType)}
                Items(SettingName) = Item
                Removed.Remove(SettingName)
            End If
            ' An existing setting keeps its tag, and the text is not checked against it; SetValue
            ' on an INT32 setting with 3.7 stores "3.7", and a later GetValue gets the string
            ' "3.7" back.
            Item.CurrentValue = ValueToString(SettingValue, Item.TypeName)
            ' Once set, a name leaves Added, so a pending auto-reload will not overwrite the
            ' unsaved value with the database's copy.
            Added.Remove(SettingName)
        End SyncLock
    End Sub

    Public Sub Reload(Optional ResetToDefaultsFirst As Boolean = False, Optional AddedOnly As Boolean = False)
        If Not _LoadedCorrectly Then
            Return
        End If

        Dim Names As HashSet(Of String)
        SyncLock Locker
            ' The flag and the Added snapshot are taken together, so names added while the
            ' database is read are queued for the next reload.
            NeedsReload = False
            Names = New HashSet(Of String)(Added, StringComparer.OrdinalIgnoreCase)
            Added.Clear()
            ' Added is already cleared at this point even when there is nothing to load.
            If Items.Count = 0 Then
                Return
            End If
            ' The reset happens before the read, so it stays in effect even if the read below
            ' fails.
            If ResetToDefaultsFirst Then
                For Each I In Items.Values
                    I.CurrentValue = I.DefaultValue
                Next
            End If
        End SyncLock

        ' Case-insensitive like Items, so a row whose name differs only in case still matches; a
        ' later row overwrites an earlier one.
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Try
            Using db As New SQLiteConnection(dbConnection)
                db.Open()
                Using cmd As New SQLiteCommand("SELECT SettingName, SettingValue FROM " & QuotedTableName, db)
                    Using rdr As SQLiteDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            If Not rdr.IsDBNull(0) Then
                                Dim Key As String = rdr.GetString(0)
                                Values(Key) = If(rdr.IsDBNull(1), "", rdr.GetString(1))
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            SetError("Reloading the settings failed", ex)
            ' On a read failure the current values are left untouched.
            Return
        End Try

        SyncLock Locker
            For Each I In Items.Values
                Dim Value As String = Nothing
                ' Only names that have a row change; others keep their current value. With
                ' AddedOnly, only names from the snapshot above are filled.
                If (Not AddedOnly OrElse Names.Contains(I.Name)) AndAlso Values.TryGetValue(I.Name, Value) Then
                    I.CurrentValue = Value
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Changes memory only; the database keeps its old values until Save.
    ''' </summary>
    Public Sub Reset()
        If Not _LoadedCorrectly Then
            Return
        End If

        SyncLock Locker
            For Each I In Items.Values
                I.CurrentValue = I.DefaultValue
            Next
        End SyncLock
    End Sub

    Public Function Save() As Boolean
        If Not _LoadedCorrectly Then
            Return False
        End If

        Dim SnapshotItems As List(Of SettingItem)
        Dim SnapshotRemoves As List(Of String)

        SyncLock Locker
            ' Nothing to write or delete counts as success.
            If Items.Count = 0 AndAlso Removed.Count = 0 Then
                Return True
            End If
            ' Copies are taken so the loop below can run without the lock while other threads keep
            ' changing the live items.
            SnapshotItems = Items.Values.Select(Function(i) New SettingItem With {
                .Name = i.Name,
                .TypeName = i.TypeName,
                .CurrentValue = i.CurrentValue,
                .DefaultValue = i.DefaultValue
            }).ToList()
            SnapshotRemoves = New List(Of String)(Removed)
        End SyncLock

        Try
            Using MyConnection As New SQLiteConnection(dbConnection)
                MyConnection.Open()
                Using tr As SQLiteTransaction = MyConnection.BeginTransaction()
                    Using cmd As New SQLiteCommand(MyConnection)
                        cmd.Transaction = tr
                        ' REPLACE relies on the unique index on SettingName to overwrite the old
                        ' row for a name.
                        cmd.CommandText = "REPLACE INTO " & QuotedTableName & " (SettingName, SettingValue, SettingType) VALUES (@name, @value, @type);"
                        Dim pName As SQLiteParameter = cmd.Parameters.Add("@name", DbType.String)
                        Dim pValue As SQLiteParameter = cmd.Parameters.Add("@value", DbType.String)
                        Dim pType As SQLiteParameter = cmd.Parameters.Add("@type", DbType.String)
                        For Each itm In SnapshotItems
                            pName.Value = itm.Name
                            ' A missing current value is written as empty text, not NULL.
                            pValue.Value = If(itm.CurrentValue Is Nothing, "", itm.CurrentValue)
                            pType.Value = itm.TypeName
                            cmd.ExecuteNonQuery()
                        Next
                    End Using

                    If SnapshotRemoves.Count > 0 Then
                        Using cmd As New SQLiteCommand(MyConnection)
                            cmd.Transaction = tr
                            ' COLLATE NOCASE lets the delete match a row whatever casing it was
                            ' saved under, in line with the case-insensitive dictionary.
                            cmd.CommandText = "DELETE FROM " & QuotedTableName & " WHERE SettingName = @name COLLATE NOCASE;"
                            Dim pName As SQLiteParameter = cmd.Parameters.Add("@name", DbType.String)
                            For Each nm In SnapshotRemoves
                                pName.Value = nm
                                cmd.ExecuteNonQuery()
                            Next
                        End Using
                    End If

                    ' All writes and deletes commit together; on an exception nothing is stored
                    ' and the catch reports it.
                    tr.Commit()
                End Using
            End Using

            SyncLock Locker
                ' Only the names this save deleted leave Removed, so removals made during the save
                ' stay queued, and after a failure every removal is retried on the next Save.
                For Each nm In SnapshotRemoves
                    Removed.Remove(nm)
                Next
            End SyncLock

            Return True
        Catch ex As Exception
            SetError("Saving the settings failed", ex)
            Return False
        End Try
    End Function

#End Region

#Region "Private Methods"

    Private ReadOnly Property QuotedTableName As String
        Get
            ' Brackets quote the name and a closing bracket inside is doubled, so "my]tbl" becomes
            ' "[my]]tbl]".
            Return "[" & nTablename.Replace("]", "]]") & "]"
        End Get
    End Property

    Private Function GetItem(SettingName As String) As SettingItem
        If Not _LoadedCorrectly Then
            Return Nothing
        End If

        ' The flag is read under the lock but Reload runs outside it, because Reload takes the
        ' lock only around its memory work and does its database read unlocked.
        Dim reload_needed As Boolean
        SyncLock Locker
            reload_needed = NeedsReload
        End SyncLock
        If reload_needed Then
            Reload(False, True)
        End If

        SyncLock Locker
            Dim Item As SettingItem = Nothing
            If Items.TryGetValue(SettingName, Item) Then
                Return Item
            End If
        End SyncLock

        Return Nothing
    End Function

    Private Sub SetError(Message As String, Ex As Exception)
        _LastError = Message & If(Ex Is Nothing, "", ": " & Ex.Message)
        ' A handler that throws is ignored, so it cannot escape from inside the catch blocks of
        ' the constructor, Reload or Save.
        Try
            RaiseEvent SettingsError(Message, Ex)
        Catch
        End Try
    End Sub

    Private Shared Function TypeNameFromValue(Value As Object) As String
        If Value Is Nothing Then
            Return "STRING"
        End If

        ' Color is checked first because its type code is Object, which would otherwise fall to
        ' STRING.
        If TypeOf Value Is Color Then
            Return "COLOR"
        End If

        ' Any other type, including String and Nothing above, is tagged STRING and stored via its
        ' text form.
        Select Case Type.GetTypeCode(Value.GetType())
            Case TypeCode.Boolean : Return "BOOLEAN"
            Case TypeCode.Byte : Return "BYTE"
            Case TypeCode.SByte : Return "SBYTE"
            Case TypeCode.Char : Return "CHAR"
            Case TypeCode.DateTime : Return "DATETIME"
            Case TypeCode.Decimal : Return "DECIMAL"
            Case TypeCode.Double : Return "DOUBLE"
            Case TypeCode.Single : Return "SINGLE"
            Case TypeCode.Int16 : Return "INT16"
            Case TypeCode.Int32 : Return "INT32"
            Case TypeCode.Int64 : Return "INT64"
            Case TypeCode.UInt16 : Return "UINT16"
            Case TypeCode.UInt32 : Return "UINT32"
            Case TypeCode.UInt64 : Return "UINT64"
            Case Else : Return "STRING"
        End Select
    End Function

    Private Shared Function TypeNameFromEnum(Value As SettingType) As String
        ' AUTOMATIC never reaches here from Add, and stString uses the Case Else path to STRING.
        Select Case Value
            Case SettingType.stBool : Return "BOOLEAN"
            Case SettingType.stByte : Return "BYTE"
            Case SettingType.stSByte : Return "SBYTE"
            Case SettingType.stChar : Return "CHAR"
            Case SettingType.stDate : Return "DATETIME"
            Case SettingType.stDecimal : Return "DECIMAL"
            Case SettingType.stDouble : Return "DOUBLE"
            Case SettingType.stSingle : Return "SINGLE"
            Case SettingType.stShort : Return "INT16"
            Case SettingType.stInteger : Return "INT32"
            Case SettingType.stLong : Return "INT64"
            Case SettingType.stUSHORT : Return "UINT16"
            Case SettingType.stUINT : Return "UINT32"
            Case SettingType.stULONG : Return "UINT64"
            Case SettingType.stColor : Return "COLOR"
            Case Else : Return "STRING"
        End Select
    End Function

    Private Shared Function ValueToString(Value As Object, TypeName As String) As String
        ' Nothing is stored as empty text, which StringToValue reads back as the type's fallback
        ' or the empty string.
        If Value Is Nothing Then
            Return ""
        End If

        Try
            If TypeName = "COLOR" Then
                Dim col As Color
                If TypeOf Value Is Color Then
                    col = DirectCast(Value, Color)
                Else
                    Return Value.ToString()
                End If
                ' Named colors are stored by name, such as "Red"; others as eight hex digits of
                ' ARGB, so FromArgb(255,16,32,48) becomes "#FF102030".
                If col.IsNamedColor Then
                    Return col.Name
                End If
                Return "#" & col.ToArgb().ToString("X8", CultureInfo.InvariantCulture)
            ElseIf TypeName = "DATETIME" Then
                Dim dt As Date
                If TypeOf Value Is Date Then
                    dt = DirectCast(Value, Date)
                ElseIf Date.TryParse(Value.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Else
                    If Date.TryParse(Value.ToString(), dt) Then
                    Else
                        Return ""
                    End If
                End If
                ' The "o" round-trip format keeps ticks and kind, which the RoundtripKind parse in
                ' StringToValue and GetDate reads back.
                Return dt.ToString("o", CultureInfo.InvariantCulture)
            ElseIf TypeName = "BOOLEAN" Then
                If TypeOf Value Is Boolean Then
                    Return If(CBool(Value), "True", "False")
                End If
                ' Text such as "yes" or "1" is normalised to "True" or "False"; unrecognised text
                ' becomes "False".
                Return If(ParseBoolean(Value.ToString(), False), "True", "False")
            Else
                Dim convertible As IConvertible = TryCast(Value, IConvertible)
                If convertible IsNot Nothing Then
                    ' Invariant culture keeps numbers culture-neutral, so 1.5 is stored as "1.5"
                    ' even where the comma is the decimal separator.
                    Return convertible.ToString(CultureInfo.InvariantCulture)
                End If
                Return Value.ToString()
            End If
        Catch ex As Exception
            Return Value.ToString()
        End Try
    End Function

    Private Shared Function StringToValue(Text As String, TypeName As String) As Object
        Dim s As String = If(Text, "")
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        Try
            ' Tags are matched case-insensitively, and short aliases such as INT, LONG and USHORT
            ' are accepted alongside the tags this class writes.
            Select Case TypeName.ToUpperInvariant()
                Case "BOOLEAN" : Return ParseBoolean(s, False)
                Case "BYTE" : Return Byte.Parse(s, ci)
                Case "SBYTE" : Return SByte.Parse(s, ci)
                ' A CHAR keeps only the first character, and empty text gives the null character.
                Case "CHAR" : Return If(s.Length > 0, s.Chars(0), ControlChars.NullChar)
                Case "DATETIME"
                    Dim dt As Date
                    If Date.TryParse(s, ci, DateTimeStyles.RoundtripKind, dt) Then
                        Return dt
                    End If
                    If Date.TryParse(s, dt) Then
                        Return dt
                    End If
                    ' Unparseable date text gives ticks 0, which is Date.MinValue.
                    Return New Date(0)
                ' NumberStyles.Any also accepts thousands separators, currency symbols and
                ' exponents for the floating and decimal types; the integer types use default
                ' integer parsing.
                Case "DECIMAL" : Return Decimal.Parse(s, NumberStyles.Any, ci)
                Case "DOUBLE" : Return Double.Parse(s, NumberStyles.Any, ci)
                Case "SINGLE" : Return Single.Parse(s, NumberStyles.Any, ci)
                Case "INT16", "SHORT" : Return Int16.Parse(s, ci)
                Case "INT32", "INTEGER", "INT" : Return Int32.Parse(s, ci)
                Case "INT64", "LONG" : Return Int64.Parse(s, ci)
                Case "UINT16", "USHORT" : Return UInt16.Parse(s, ci)
                Case "UINT32", "UINT" : Return UInt32.Parse(s, ci)
                Case "UINT64", "ULONG" : Return UInt64.Parse(s, ci)
                Case "COLOR", "DRAWING.COLOR" : Return StringToColor(s, Color.Empty)
                Case Else : Return s
            End Select
        Catch ex As Exception
            ' Any parse failure, such as overflow or bad digits, returns the raw text instead of a
            ' typed value.
            Return s
        End Try
    End Function

    Private Shared Function ParseBoolean(Text As String, [Default] As Boolean) As Boolean
        Dim s As String = If(Text, "").Trim()
        If s.Length = 0 Then
            Return [Default]
        End If

        Dim b As Boolean
        ' Boolean.TryParse handles "true" and "false" in any case; the list below covers the short
        ' forms, with "-1" also counted as true.
        If Boolean.TryParse(s, b) Then
            Return b
        End If

        Select Case s.ToLowerInvariant()
            Case "1", "y", "yes", "on", "-1"
                Return True
            Case "0", "n", "no", "off"
                Return False
            Case Else
                Return [Default]
        End Select
    End Function

    Private Shared Function StringToColor(Text As String, [Default] As Color) As Color
        Dim s As String = If(Text, "").Trim()
        If s.Length = 0 Then
            Return [Default]
        End If

        Try
            ' Reads the text form Color.ToString gives, such as "Color [A=255, R=10, G=20, B=30]";
            ' a missing A stays 255, and bad numbers become 0.
            If s.StartsWith("Color [", StringComparison.OrdinalIgnoreCase) Then
                s = s.Substring(7).TrimEnd("]"c).Trim()
                ' "Color [Red]" has no '=' and so falls through with s now "Red", which the
                ' named-color lookup below resolves.
                If s.IndexOf("="c) > -1 Then
                    Dim A As Integer = 255, R As Integer = 0, G As Integer = 0, B As Integer = 0
                    For Each part As String In s.Split(","c)
                        Dim kv As String() = part.Split("="c)
                        If kv.Length = 2 Then
                            Dim v As Integer = 0
                            Integer.TryParse(kv(1).Trim(), v)
                            Select Case kv(0).Trim().ToUpperInvariant()
                                Case "A" : A = v
                                Case "R" : R = v
                                Case "G" : G = v
                                Case "B" : B = v
                            End Select
                        End If
                    Next
                    Return Color.FromArgb(A, R, G, B)
                End If
            End If

            If s.StartsWith("#"c) Then
                Dim hex As String = s.Substring(1)
                Dim argb As Integer
                If Integer.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, argb) Then
                    ' Six or fewer hex digits mean no alpha, so "#102030" is made fully opaque,
                    ' while "#80102030" keeps its alpha of 0x80.
                    If hex.Length <= 6 Then
                        argb = argb Or &HFF000000
                    End If
                    Return Color.FromArgb(argb)
                End If
            End If

            ' "10,20,30" is read as R,G,B and "128,10,20,30" as A,R,G,B; any other count or a
            ' non-number gives the default.
            If s.IndexOf(","c) > -1 Then
                Dim p As String() = s.Replace(" ", "").Split(","c)
                Dim n As Integer() = New Integer(p.Length - 1) {}
                For i As Integer = 0 To p.Length - 1
                    If Not Integer.TryParse(p(i), n(i)) Then
                        Return [Default]
                    End If
                Next
                If p.Length = 3 Then
                    Return Color.FromArgb(n(0), n(1), n(2))
                ElseIf p.Length = 4 Then
                    Return Color.FromArgb(n(0), n(1), n(2), n(3))
                End If
                Return [Default]
            End If

            Dim argb2 As Integer
            ' A plain integer is taken as a packed ARGB value.
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, argb2) Then
                Return Color.FromArgb(argb2)
            End If

            Dim named As Color = Color.FromName(s)
            ' Unknown names give the default.
            If named.IsKnownColor Then
                Return named
            End If

            Return [Default]
        Catch ex As Exception
            ' Out-of-range parts, such as "300,0,0", make FromArgb throw and end up here as the
            ' default.
            Return [Default]
        End Try
    End Function

#End Region

End Class
