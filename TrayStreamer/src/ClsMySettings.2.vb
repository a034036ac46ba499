' Stores typed application settings in a SQLite table keyed by a unique setting name, and keeps
' two in-memory tables: defaults registered through Add, and a working copy that callers read and
' edit. The constructor checks the path or connection string and creates the table, and each later
' public call does nothing unless that succeeded. Add upserts a default and normally calls Reload.
' Reload copies the defaults into the working table through Reset, then overlays the values found
' in the database for the same names. GetValue converts the stored text back using the type name
' saved beside it, and Save writes every working row back with one REPLACE statement.
Imports System.Data
Imports System.Data.SQLite
Imports System.IO

Public Class ClsMySettings
	''' <summary>
	''' Types of the settings enumation
	''' </summary>
	Public Enum SettingType

		''' <summary>
		''' Only the member names matter for storage: SettingTypeName turns them into the type text
		''' saved in the SettingType column, and GetValue must match that text. AUTOMATIC instead
		''' derives the text from the value's runtime type.
		''' </summary>
		AUTOMATIC = -1
		stBool
		stByte
		stChar
		stDate
		stDecimal
		stDouble
		stInteger
		stLong
		stSByte
		stShort
		stSingle
		stColor
		stString = 15
		stUINT = 18
		stULONG
		stUSHORT
	End Enum
	Private ReadOnly nTablename As String = "tblSettings"
	Private ReadOnly dbConnection As String
	Private ReadOnly bdebug As Boolean = False
	Private ReadOnly _LoadedCorrectly As Boolean = False
	''' <summary>
	''' This is the working table that GetValue, SetValue, Remove and Save operate on. Reset
	''' replaces it with a fresh copy of DefaultData.
	''' </summary>
	Private GetData As New DataTable
	''' <summary>
	''' Holds the defaults registered by Add, with the same three text columns as the database
	''' table. It is never written to the database directly.
	''' </summary>
	Private ReadOnly DefaultData As New DataTable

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

	Public Sub New(DB_Name As String, Optional nDebug As Boolean = False)

		' Text containing Data Source= is taken as a ready connection string and is not checked on
		' disk. Any other text must name an existing file; for example, settings.db becomes Data
		' Source=settings.db.
		If DB_Name.IndexOf("Data Source=") = -1 AndAlso IO.File.Exists(DB_Name) = False Then
			MessageBox.Show($"File: '{DB_Name}' isn't a valid file")
			_LoadedCorrectly = False
			Exit Sub
		Else
			If DB_Name.IndexOf("Data Source=") > -1 Then
				dbConnection = DB_Name
			Else
				dbConnection = String.Format("Data Source={0}", DB_Name)
			End If
		End If

		'Try to create the table
		Try
			' The unique index on SettingName is what lets Save's REPLACE INTO overwrite an
			' existing row instead of adding a duplicate.
			Using Conn As New SQLiteConnection(dbConnection), Cmd As New SQLiteCommand($"CREATE TABLE If Not EXISTS {nTablename} (SettingName VARCHAR(128), SettingValue VARCHAR(256),SettingType VARCHAR(10));
											CREATE UNIQUE INDEX If Not EXISTS idx_settings On {nTablename} (SettingName)",
										   Conn)

				Cmd.Connection.OpenAsync()
				Using Trans As SQLiteTransaction = Cmd.Connection.BeginTransaction()
					Cmd.ExecuteNonQuery()
					Trans.Commit()
				End Using
				Cmd.Connection.Close()
			End Using
		Catch ex As Exception
			' Only the part after the last backslash is shown, so a full path appears as just its
			' file name.
			MessageBox.Show($"{ex.Message}{Environment.NewLine}File: '{DB_Name.Substring(DB_Name.LastIndexOf("\") + 1)}'",
							 "MySettings: creating table failed",
							 MessageBoxButtons.OK, MessageBoxIcon.Warning)
			If bdebug = True Then

			End If
			_LoadedCorrectly = False
			Exit Sub
		End Try

		'Setup the default values
		DefaultData.Columns.Add("SettingName", GetType(String))		   '128
		DefaultData.Columns.Add("SettingValue", GetType(String))		   '256
		DefaultData.Columns.Add("SettingType", GetType(String))		   '10

		' Set only after the table exists and DefaultData has its columns; every public method
		' checks it first.
		_LoadedCorrectly = True
	End Sub
	''' <summary>
	''' Add a new setting
	''' </summary>
	''' <param name="SettingName">The name of the setting</param>
	''' <param name="SettingValue">The value to save</param>
	''' <param name="SettingType">The type of the savesetting. Default auto-type</param>
	''' <param name="AutoReload">Update it inside the instance 'GetData'</param>
	Public Sub Add(SettingName As String, SettingValue As Object, Optional SettingType As SettingType = SettingType.AUTOMATIC, Optional AutoReload As Boolean = True)
		If _LoadedCorrectly = False Then Exit Sub
		' With AUTOMATIC the runtime type name is used. For example, an Integer gives
		' System.Int32, which becomes INT32, and a Color gives DRAWING.COLOR; GetValue matches
		' both.
		Dim ThisSettingType As String = If(SettingType = SettingType.AUTOMATIC, SettingValue.GetType().ToString().ToUpper.Replace("SYSTEM.", ""), SettingTypeName(SettingType))

		' The value goes through a String and a DateTime; if either conversion throws, the stored
		' value becomes DateTime.MinValue.
		If ThisSettingType = "DATETIME" Then
			Try
				Dim Txt As String = SettingValue
				Dim Val As DateTime = SettingValue
				DateTime.TryParse(Txt, Val)
				SettingValue = Val
			Catch ex As Exception
				SettingValue = DateTime.MinValue
			End Try
		End If

		' Colors are kept as their ARGB integer so GetValue can rebuild them with Color.FromArgb.
		If TypeOf SettingValue Is Color Then SettingValue = DirectCast(SettingValue, Color).ToArgb()

		' Truncation keeps the value within the VARCHAR(256) column.
		If SettingValue.ToString.Length > 256 Then
			SettingValue = SettingValue.ToString.Substring(0, 256)
		End If

		' Quotes are doubled so a name such as it's doesn't break the Select filter. For an
		' existing default only the value is replaced; the type recorded when it was first added
		' stays.
		Dim fnd() As DataRow = DefaultData.Select($"SettingName='{SettingName?.Replace("'", "''")}'")
		If fnd.Any Then
			Dim idx As Integer = DefaultData.Rows.IndexOf(fnd(0))
			DefaultData.Rows(idx)("SettingValue") = SettingValue
		Else
			DefaultData.Rows.Add(SettingName, SettingValue, ThisSettingType)
		End If
		DefaultData.AcceptChanges()
		' Reload rebuilds the working table from all defaults. With AutoReload False, the new
		' default stays invisible to GetValue until Reload or Reset runs.
		If AutoReload = True Then Reload()
	End Sub
	''' <summary>
	''' Get the value of a loaded setting
	''' </summary>
	''' <param name="SettingName">The name of the setting that we want to get</param>
	''' <returns></returns>
	Public Function GetValue(SettingName As String) As Object
		' Returns an empty string before loading succeeds or while no setting is loaded.
		If _LoadedCorrectly = False Then Return ""
		If GetData.Rows.Count = 0 Then Return ""

		Try
			' An unknown name leaves fnd empty, so fnd(0) throws and the caller gets the error box
			' and -1 rather than an empty string.
			Dim fnd() As DataRow = GetData.Select($"SettingName='{SettingName?.Replace("'", "''")}'")
			Dim nST As String = fnd(0).Item("SettingType").ToString.ToUpper
			' Both the short names from SettingTypeName and the runtime names from automatic
			' typing are listed, such as LONG and INT64. STRING and any unlisted type fall to Case
			' Else and come back as text.
			Select Case nST
				Case "BOOLEAN"
					Try
						Return CBool(fnd(0).Item("SettingValue"))
					Catch ex As Exception
						Return False
					End Try
				Case "BYTE"
					Return CByte(fnd(0).Item("SettingValue"))
				Case "CHAR"
					Return CChar(fnd(0).Item("SettingValue"))
				Case "DATETIME"
					' Text that TryParse rejects leaves Val at DateTime.MinValue, so an unparsable
					' date returns MinValue.
					GetValue = New Date
					Try
						Dim Txt As String = fnd(0).Item("SettingValue")
						Dim Val As DateTime = GetValue
						DateTime.TryParse(Txt, Val)
						GetValue = Val
						Return GetValue
					Catch ex As Exception
						Return DateTime.MinValue
					End Try
				Case "DECIMAL"
					Return CDec(fnd(0).Item("SettingValue"))
				Case "DOUBLE"
					Return CDbl(fnd(0).Item("SettingValue"))
				Case "INT32"
					Return CInt(fnd(0).Item("SettingValue"))
				Case "LONG", "INT64"
					Return CLng(fnd(0).Item("SettingValue"))
				Case "SBYTE"
					Return CSByte(fnd(0).Item("SettingValue"))
				Case "SHORT", "INT16"
					Return CShort(fnd(0).Item("SettingValue"))
				Case "SINGLE"
					Return CSng(fnd(0).Item("SettingValue"))
				Case "COLOR", "DRAWING.COLOR"
					Return Color.FromArgb(CInt(fnd(0).Item("SettingValue")))
				Case "UINT", "UINT32"
					Return CUInt(fnd(0).Item("SettingValue"))
				Case "ULONG", "UINT64"
					Return CULng(fnd(0).Item("SettingValue"))
				Case "USHORT", "UINT16"
					Return CUShort(fnd(0).Item("SettingValue"))
				Case Else
					Return fnd(0).Item("SettingValue").ToString
			End Select
		Catch ex As Exception
			MessageBox.Show(ex.Message, $"MySettings::GetValue({SettingName})::ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return -1
		End Try
	End Function
	''' <summary>
	''' Name stored for an explicit setting type, as matched in GetValue.
	''' </summary>
	Private Shared Function SettingTypeName(st As SettingType) As String
		' Bool, Date and Integer need explicit names because stripping the st prefix would give
		' BOOL, DATE and INTEGER, which GetValue doesn't match. The others map directly, for
		' example stULONG to ULONG.
		Select Case st
			Case SettingType.stBool
				Return "BOOLEAN"
			Case SettingType.stDate
				Return "DATETIME"
			Case SettingType.stInteger
				Return "INT32"
			Case Else
				Return st.ToString().Substring(2).ToUpper()
		End Select
	End Function
	''' <summary>
	''' Parses a color from text. For example, "255, 0, 0" loses its spaces, splits into 3 parts and
	''' gives red. Four parts are read as alpha, red, green and blue, a single part is looked up as
	''' a color name, and any other count gives Cyan.
	''' </summary>
	Private Function StringToColor(str As String) As Color
		If str.IndexOf("Color [") = 0 Then
			StringToColor = Color.FromName(str)
		Else
			Select Case str.Replace(" ", "").Split(",").Length
				Case 1
					StringToColor = Color.FromName(str)
				Case 3
					StringToColor = Color.FromArgb(CInt(str.Replace(" ", "").Split(",")(0)), CInt(str.Replace(" ", "").Split(",")(1)), CInt(str.Replace(" ", "").Split(",")(2)))
				Case 4
					StringToColor = Color.FromArgb(CInt(str.Replace(" ", "").Split(",")(0)), CInt(str.Replace(" ", "").Split(",")(1)), CInt(str.Replace(" ", "").Split(",")(2)), CInt(str.Replace(" ", "").Split(",")(3)))
				Case Else
					StringToColor = Color.Cyan
			End Select
		End If
	End Function
	''' <summary>
	''' Set a temporal value for a setting (doesn't save it in the database)
	''' </summary>
	''' <param name="SettingName">The name of the setting to change</param>
	''' <param name="SettingValue">The new setting value</param>
	Public Sub SetValue(SettingName As String, SettingValue As Object)
		' Only rows already in the working table change. The change lasts until Reload or Reset
		' copies the defaults back, unless Save writes it first.
		If _LoadedCorrectly = False OrElse GetData.Rows.Count = 0 OrElse GetData Is Nothing OrElse GetData.Rows.Count < 1 Then Exit Sub

		Dim fnd() As DataRow = GetData.Select($"SettingName='{SettingName?.Replace("'", "''")}'")
		If fnd.Any Then
			Dim idx As Integer = GetData.Rows.IndexOf(fnd(0))
			GetData.Rows(idx)("SettingValue") = SettingValue
			GetData.AcceptChanges()
		End If
	End Sub
	''' <summary>
	''' Remove a setting for a setting (doesn't save it in the database) one all saved
	''' </summary>
	''' <param name="SettingName">The name of the setting to change</param>
	Public Sub Remove(SettingName As String)
		' Deletes from the working table only. Because REPLACE INTO never deletes, the database
		' row for the removed name remains after Save.
		If _LoadedCorrectly = False OrElse GetData.Rows.Count = 0 OrElse GetData Is Nothing OrElse GetData.Rows.Count < 1 Then Exit Sub

		Dim fnd() As DataRow = GetData.Select($"SettingName='{SettingName?.Replace("'", "''")}'")
		If fnd.Any Then
			Dim idx As Integer = GetData.Rows.IndexOf(fnd(0))
			GetData.Rows(idx).Delete()
			GetData.AcceptChanges()
		End If
	End Sub
	''' <summary>
	''' Reload the information from the SQLite file, if new ones appears. and update the temporal data
	''' </summary>
	Public Sub Reload()
		' With no defaults nothing is loaded, since only names registered by Add are read back
		' from the database.
		If _LoadedCorrectly = False OrElse DefaultData.Rows.Count = 0 Then Exit Sub

		'Set the default values first
		Reset(True)

		'Get the information from the SQLite
		Dim GetCurrentData As New DataTable
		Try
			Using Conn As New SQLiteConnection(dbConnection), Cmd As New SQLiteCommand("SELECT * FROM " & nTablename & " ORDER BY SettingName",
										   Conn)
				Cmd.Connection.Open()
				Using Reader As SQLiteDataReader = Cmd.ExecuteReader()
					GetCurrentData.Load(Reader)
				End Using
				Cmd.Connection.Close()
			End Using
		Catch ex As Exception
			MessageBox.Show(ex.Message, "Reload MySettings failed")
		End Try
		' If the read failed or the table is empty, the working table keeps the plain defaults.
		If GetCurrentData.Rows.Count = 0 Then Exit Sub

		Try
			Dim Score() As DataRow
			' Only values are overlaid onto the default rows, and each type stays the one given in
			' Add. Database rows whose names were never registered are ignored.
			For Each drDefault As DataRow In GetData.Rows
				Score = GetCurrentData.Select("SettingName='" & drDefault("SettingName").ToString.Replace("'", "''") & "'")
				If Score.Any Then
					GetData.Rows(GetData.Rows.IndexOf(drDefault)).Item("SettingValue") = GetCurrentData.Rows(GetCurrentData.Rows.IndexOf(Score(0))).Item("SettingValue")
				End If
			Next

			Score = Nothing
		Catch ex As Exception
		End Try

		GetCurrentData.Clear()
	End Sub
	''' <summary>
	''' Reset the temporal default data
	''' </summary>
	''' <param name="Silent">Show or not the MessageBox with the warning (default False)</param>
	Public Sub Reset(Optional Silent As Boolean = False)
		' With no defaults, the working table is left as it is and no confirmation is asked.
		If _LoadedCorrectly = False OrElse DefaultData.Rows.Count = 0 Then Exit Sub

		If Silent = False AndAlso MessageBox.Show("Reset the settings to default values?", "Reset to default values", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub
		GetData.Clear()
		' Copy gives a separate table, so later edits to GetData leave the defaults unchanged.
		GetData = DefaultData.Copy
		GetData.AcceptChanges()
	End Sub
	''' <summary>
	''' Save the non-temporal default values
	''' </summary>
	Public Sub Save()
		' Exiting on an empty working table also keeps the Substring below from running on an
		' empty value list.
		If _LoadedCorrectly = False OrElse GetData.Rows.Count = 0 Then Exit Sub

		Try
			Using Conn As New SQLiteConnection(dbConnection), Cmd As New SQLiteCommand($"REPLACE INTO {nTablename} ('SettingName','SettingValue','SettingType') VALUES @vars;",
										   Conn)
				Dim nVals As String = ""
				For I = 0 To GetData.Rows.Count - 1
					' Each row gets three parameters named from its index and column; for example,
					' two rows give (@00,@01,@02),(@10,@11,@12). Because the last digit is always
					' the column, names can't collide.
					nVals &= "(@" & I & "0,@" & I & "1,@" & I & "2),"
					' Truncation matches the VARCHAR(128) and VARCHAR(256) columns and also
					' shortens the values held in the working table.
					If GetData.Rows(I)("SettingName").ToString.Length > 128 Then
						GetData.Rows(I)("SettingName") = GetData.Rows(I)("SettingName").ToString.Substring(0, 128)
					End If
					If GetData.Rows(I)("SettingValue").ToString.Length > 256 Then
						GetData.Rows(I)("SettingValue") = GetData.Rows(I)("SettingValue").ToString.Substring(0, 256)
					End If
					Cmd.Parameters.AddWithValue("@" & I & "0", GetData.Rows(I)("SettingName"))
					Cmd.Parameters.AddWithValue("@" & I & "1", GetData.Rows(I)("SettingValue"))
					Cmd.Parameters.AddWithValue("@" & I & "2", GetData.Rows(I)("SettingType"))
				Next
				' The trailing comma is dropped before the list replaces @vars in the statement.
				Cmd.CommandText = Cmd.CommandText.Replace("@vars", nVals.Substring(0, nVals.Length - 1))
				nVals = Nothing

				Cmd.Connection.OpenAsync()
				Using Trans As SQLiteTransaction = Cmd.Connection.BeginTransaction()
					Cmd.ExecuteNonQuery()
					Trans.Commit()
				End Using
				Cmd.Connection.Close()
			End Using
		Catch ex As Exception
			MessageBox.Show(ex.Message, "Saving MySettings failed")
			If bdebug = True Then

			End If
		End Try
	End Sub
End Class
