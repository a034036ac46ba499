Imports System.Data.SQLite
Imports System.Globalization

''' <summary>
''' Data access to one SQLite database file. Every call opens its own connection, unless a
''' transaction is passed, then its connection is used. SQL handed in by a caller runs as given,
''' values of the SQL built here go in as parameters.
''' </summary>
Public Class Sqlite_in

#Region "Local Variables"

    Private ReadOnly dbConnection As String
    Private ReadOnly dbPath As String
    Private ReadOnly bdebug As Boolean = False

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' A relative path is taken from the startup folder. Opening fails with an exception when the
    ''' file is no SQLite database.
    ''' </summary>
    Public Sub New(DbFile As String, Optional nDebug As Boolean = False)
        If String.IsNullOrWhiteSpace(DbFile) Then
            Throw New ArgumentException("No database file given", NameOf(DbFile))
        End If
        bdebug = nDebug
        Dim Path As String = DbFile.Trim()
        If Not IO.Path.IsPathRooted(Path) Then
            Path = IO.Path.Combine(Application.StartupPath, Path)
        End If
        dbPath = Path
        dbConnection = $"Data Source={Path};Version=3;"
        ' Reading the schema fails at once on a file that is not a database.
        Using MyConnection As New SQLiteConnection(dbConnection)
            MyConnection.Open()
            Using cmd As New SQLiteCommand("SELECT count(*) FROM sqlite_master", MyConnection)
                cmd.ExecuteScalar()
            End Using
        End Using
    End Sub

    Public Function GetData(Sql As String) As DataTable
        Using cmd As New SQLiteCommand(Sql)
            Return GetData(cmd)
        End Using
    End Function

    ''' <summary>
    ''' The command is run on a connection of this database, so callers build it without one.
    ''' The columns of the result can be written to and have no keys.
    ''' </summary>
    Public Function GetData(Cmd As SQLiteCommand) As DataTable
        Log(Cmd.CommandText)
        Using MyConnection As New SQLiteConnection(dbConnection)
            MyConnection.Open()
            Cmd.Connection = MyConnection
            Using Adapter As New SQLiteDataAdapter(Cmd)
                Dim Result As New DataTable
                Adapter.Fill(Result)
                Cmd.Connection = Nothing
                Return Result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' First column of the first row. No row and NULL both give Nothing.
    ''' </summary>
    Public Function GetValue(Sql As String, Optional Trans As SQLiteTransaction = Nothing) As Object
        Log(Sql)
        Return Run(Trans, Function(cmd)
                              cmd.CommandText = Sql
                              Return NoNull(cmd.ExecuteScalar())
                          End Function)
    End Function

    ''' <summary>
    ''' ReturnColumn of the first row whose Column equals Value, Nothing when there is none.
    ''' </summary>
    Public Function GetValue(Table As String, Column As String, Value As Object, ReturnColumn As String) As Object
        Dim Sql As String = "SELECT " & Quote(ReturnColumn) & " FROM " & Quote(Table) & " WHERE " & Quote(Column) & "=@value LIMIT 1"
        Log(Sql)
        Return Run(Nothing, Function(cmd)
                                cmd.CommandText = Sql
                                cmd.Parameters.AddWithValue("@value", Value)
                                Return NoNull(cmd.ExecuteScalar())
                            End Function)
    End Function

    ''' <summary>
    ''' Runs one or more statements. Errors are thrown to the caller.
    ''' </summary>
    Public Sub Execute(Sql As String)
        Log(Sql)
        Run(Nothing, Function(cmd)
                         cmd.CommandText = Sql
                         Return cmd.ExecuteNonQuery()
                     End Function)
    End Sub

    ''' <summary>
    ''' Inserts the rows (in key order, each list in the order of Fields) with one statement.
    ''' Fields is a comma list of column names, quoted or not: "'GroupId','StationId'".
    ''' Returns the row id of the last row, or -1 when the insert failed (the error is logged).
    ''' </summary>
    Public Function Insert(Table As String, Fields As String, Rows As Dictionary(Of Integer, List(Of String)), Optional Trans As SQLiteTransaction = Nothing) As Integer
        Try
            Return CInt(WriteRows("INSERT INTO", Table, Fields, Rows, Trans))
        Catch ex As Exception
            Logging.WriteLine("Sqlite_in::Insert into " & Table & ": " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Copies the rows of Data into Table by column name. Rows that break a unique key are
    ''' skipped. Returns the number of rows added.
    ''' </summary>
    Public Function InsertOrIgnore(Table As String, Data As DataTable, Optional Trans As SQLiteTransaction = Nothing) As Integer
        If Data Is Nothing OrElse Data.Columns.Count = 0 OrElse Data.Rows.Count = 0 Then Return 0
        Dim Names As New List(Of String)
        Dim Params As New List(Of String)
        For i As Integer = 0 To Data.Columns.Count - 1
            Names.Add(Quote(Data.Columns(i).ColumnName))
            Params.Add("@p" & i)
        Next
        Dim Sql As String = "INSERT OR IGNORE INTO " & Quote(Table) & " (" & String.Join(",", Names) & ") VALUES (" & String.Join(",", Params) & ")"
        Log(Sql)
        Return CInt(Run(Trans, Function(cmd)
                                   cmd.CommandText = Sql
                                   For i As Integer = 0 To Data.Columns.Count - 1
                                       cmd.Parameters.Add(New SQLiteParameter(Params(i)))
                                   Next
                                   Dim Added As Integer = 0
                                   For Each Row As DataRow In Data.Rows
                                       For i As Integer = 0 To Data.Columns.Count - 1
                                           cmd.Parameters(i).Value = Row(i)
                                       Next
                                       Added += cmd.ExecuteNonQuery()
                                   Next
                                   Return Added
                               End Function, True))
    End Function

    ''' <summary>
    ''' Like Insert, but a row with the key of an existing row replaces it. Errors are thrown.
    ''' </summary>
    Public Sub InsertOrReplace(Table As String, Fields As String, Rows As Dictionary(Of Integer, List(Of String)), Optional Trans As SQLiteTransaction = Nothing)
        WriteRows("INSERT OR REPLACE INTO", Table, Fields, Rows, Trans)
    End Sub

    Public Sub Replace(Table As String, Fields As String, Rows As Dictionary(Of Integer, List(Of String)), Optional Trans As SQLiteTransaction = Nothing)
        WriteRows("REPLACE INTO", Table, Fields, Rows, Trans)
    End Sub

    ''' <summary>
    ''' Sets each column of Values on the rows that match Where ("StationId=12"). Errors are
    ''' thrown.
    ''' </summary>
    Public Sub Update(Table As String, Values As Dictionary(Of String, Object), Where As String, Optional Trans As SQLiteTransaction = Nothing)
        If Values Is Nothing OrElse Values.Count = 0 Then Return
        Dim Sets As New List(Of String)
        Dim Names As List(Of String) = Values.Keys.ToList()
        For i As Integer = 0 To Names.Count - 1
            Sets.Add(Quote(Names(i)) & "=@p" & i)
        Next
        Dim Sql As String = "UPDATE " & Quote(Table) & " SET " & String.Join(",", Sets) & If(String.IsNullOrWhiteSpace(Where), "", " WHERE " & Where)
        Log(Sql)
        Run(Trans, Function(cmd)
                       cmd.CommandText = Sql
                       For i As Integer = 0 To Names.Count - 1
                           cmd.Parameters.AddWithValue("@p" & i, If(Values(Names(i)), DBNull.Value))
                       Next
                       Return cmd.ExecuteNonQuery()
                   End Function)
    End Sub

    ''' <summary>
    ''' True when at least one row matched Where and was removed. An error is logged and gives
    ''' False.
    ''' </summary>
    Public Function Delete(Table As String, Where As String) As Boolean
        Dim Sql As String = "DELETE FROM " & Quote(Table) & If(String.IsNullOrWhiteSpace(Where), "", " WHERE " & Where)
        Log(Sql)
        Try
            Return CInt(Run(Nothing, Function(cmd)
                                         cmd.CommandText = Sql
                                         Return cmd.ExecuteNonQuery()
                                     End Function)) > 0
        Catch ex As Exception
            Logging.WriteLine("Sqlite_in::Delete from " & Table & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empties every table of the database and shrinks the file. The tables stay, and their
    ''' AUTOINCREMENT counters start over.
    ''' </summary>
    Public Sub ClearAllTables()
        Log("ClearAllTables")
        Dim Tables As New List(Of String)
        ' sqlite_sequence holds the AUTOINCREMENT counters; the other internal tables are left alone.
        Using dt As DataTable = GetData("SELECT name FROM sqlite_master WHERE type='table' AND (name NOT LIKE 'sqlite\_%' ESCAPE '\' OR name='sqlite_sequence')")
            For Each Row As DataRow In dt.Rows
                Tables.Add(CStr(Row("name")))
            Next
        End Using
        Run(Nothing, Function(cmd)
                         For Each Table In Tables
                             cmd.CommandText = "DELETE FROM " & Quote(Table)
                             cmd.ExecuteNonQuery()
                         Next
                         Return Tables.Count
                     End Function, True)
        Execute("VACUUM")
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Runs Work on a command bound to the caller's transaction, or to a new connection of its
    ''' own (inside a transaction of its own when InTransaction is set).
    ''' </summary>
    Private Function Run(Trans As SQLiteTransaction, Work As Func(Of SQLiteCommand, Object), Optional InTransaction As Boolean = False) As Object
        If Trans IsNot Nothing Then
            Using cmd As New SQLiteCommand(Trans.Connection)
                cmd.Transaction = Trans
                Return Work(cmd)
            End Using
        End If
        Using MyConnection As New SQLiteConnection(dbConnection)
            MyConnection.Open()
            If Not InTransaction Then
                Using cmd As New SQLiteCommand(MyConnection)
                    Return Work(cmd)
                End Using
            End If
            Using tr As SQLiteTransaction = MyConnection.BeginTransaction()
                Dim Result As Object
                Using cmd As New SQLiteCommand(MyConnection)
                    cmd.Transaction = tr
                    Result = Work(cmd)
                End Using
                tr.Commit()
                Return Result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' One statement "Verb [Table] (cols) VALUES (@p0,..),(..)" for all rows; the callers keep a
    ''' batch under 1000 values. Returns last_insert_rowid().
    ''' </summary>
    Private Function WriteRows(Verb As String, Table As String, Fields As String, Rows As Dictionary(Of Integer, List(Of String)), Trans As SQLiteTransaction) As Long
        Dim Columns As List(Of String) = SplitFields(Fields)
        If Columns.Count = 0 Then Throw New ArgumentException("No fields given", NameOf(Fields))
        If Rows Is Nothing OrElse Rows.Count = 0 Then Return 0

        Dim Keys As List(Of Integer) = Rows.Keys.OrderBy(Function(k) k).ToList()
        Dim Tuples As New List(Of String)
        Dim n As Integer = 0
        For Each Key In Keys
            Dim Row As List(Of String) = Rows(Key)
            If Row Is Nothing OrElse Row.Count <> Columns.Count Then
                Throw New ArgumentException($"Row {Key} holds {If(Row Is Nothing, 0, Row.Count)} values for {Columns.Count} fields")
            End If
            Dim Params As New List(Of String)
            For i As Integer = 0 To Row.Count - 1
                Params.Add("@p" & n)
                n += 1
            Next
            Tuples.Add("(" & String.Join(",", Params) & ")")
        Next
        Dim Sql As String = Verb & " " & Quote(Table) & " (" & String.Join(",", Columns.Select(Function(c) Quote(c))) & ") VALUES " & String.Join(",", Tuples)
        Log(Sql)

        Return CLng(Run(Trans, Function(cmd)
                                   cmd.CommandText = Sql
                                   n = 0
                                   For Each Key In Keys
                                       For Each Value In Rows(Key)
                                           cmd.Parameters.AddWithValue("@p" & n, If(CObj(Value), DBNull.Value))
                                           n += 1
                                       Next
                                   Next
                                   cmd.ExecuteNonQuery()
                                   cmd.Parameters.Clear()
                                   cmd.CommandText = "SELECT last_insert_rowid()"
                                   Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                               End Function))
    End Function

    ''' <summary>
    ''' "'a', b ,[c]" gives a, b and c.
    ''' </summary>
    Private Shared Function SplitFields(Fields As String) As List(Of String)
        Dim Result As New List(Of String)
        If String.IsNullOrWhiteSpace(Fields) Then Return Result
        For Each Part As String In Fields.Split(","c)
            Dim Name As String = Part.Trim().Trim("'"c, """"c, "`"c).TrimStart("["c).TrimEnd("]"c).Trim()
            If Name.Length > 0 Then Result.Add(Name)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' A name cannot be a parameter, so it is bracket-quoted with any "]" doubled.
    ''' </summary>
    Private Shared Function Quote(Name As String) As String
        Return "[" & Name.Replace("]", "]]") & "]"
    End Function

    Private Shared Function NoNull(Value As Object) As Object
        Return If(Value Is DBNull.Value, Nothing, Value)
    End Function

    Private Sub Log(Text As String)
        If bdebug Then Logging.WriteLine("Sqlite_in(" & IO.Path.GetFileName(dbPath) & "): " & Text)
    End Sub

#End Region

End Class
