' Stand-in for the Access database engine (System.Data.OleDb with the Microsoft.ACE.OLEDB.12.0
' provider), which can't be had on these machines: Mono's System.Data.OleDb is not implemented.
' Compiled into the program, these types come before the framework's. Each database is an SQLite
' file at the connection string's Data Source path, reached through Mono.Data.Sqlite; the Access
' SQL that the program sends is carried over to SQLite, and values come back in Access's types.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class OleDbException
        Inherits DbException

        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Primary_Keys As New Guid("c8b522ef-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbParameter
        Public Property Value As Object
        Public Property DbType As DbType
        Public Property SourceVersion As DataRowVersion
        Public Property OleDbType As OleDbType
        Public Property Direction As ParameterDirection
        Public Property IsNullable As Boolean
        Public Property Scale As Byte

        Public Sub New(name As String, value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbConnection
        Friend Sqlite As SqliteConnection
        Friend Transaction As OleDbTransaction

        Public Property ConnectionString As String

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, Sqlite.State)
            End Get
        End Property

        ''' <summary>
        ''' A missing file fails as in Access; it is not created. The password has nothing to unlock.
        ''' </summary>
        Public Sub Open()
            Dim builder As New OleDbConnectionStringBuilder(ConnectionString)
            Dim path As String = CStr(builder("Data Source")).Replace("\"c, "/"c)
            If Not File.Exists(path) Then Throw New OleDbException(String.Format("Could not find file '{0}'.", path))
            Sqlite = New SqliteConnection("Data Source=" & path)
            Sqlite.Open()
        End Sub

        ''' <summary>
        ''' A transaction still pending is rolled back and ends with the connection.
        ''' </summary>
        Public Sub Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            ' ReadCommitted starts a deferred SQLite transaction, which takes no write lock until it writes.
            Transaction = New OleDbTransaction(Me, Sqlite.BeginTransaction(IsolationLevel.ReadCommitted))
            Return Transaction
        End Function

        ''' <summary>
        ''' "tables": TABLE_NAME of each table and view. "columns" with the restrictions
        ''' catalog, schema, table, column: a row per column in column order, with DATA_TYPE as the
        ''' OleDbType number of its declared type.
        ''' </summary>
        Public Function GetSchema(collectionName As String, Optional restrictionValues() As String = Nothing) As DataTable
            If collectionName.ToLowerInvariant() = "tables" Then
                Return Query("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite_%' ORDER BY name")
            End If
            Dim columns As New DataTable("Columns")
            columns.Columns.Add("COLUMN_NAME")
            columns.Columns.Add("DATA_TYPE", GetType(Integer))
            For Each row As DataRow In TableInfo(restrictionValues(2)).Rows
                If restrictionValues(3) Is Nothing OrElse restrictionValues(3) = row("name") Then
                    columns.Rows.Add(row("name"), OleDbTypeOf(row("type")))
                End If
            Next
            Return columns
        End Function

        ''' <summary>
        ''' Only the primary keys: TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME in key order.
        ''' </summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Dim keys As New DataTable("Primary_Keys")
            For Each name As String In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME"}
                keys.Columns.Add(name)
            Next
            For Each row As DataRow In TableInfo(restrictions(2)).Select("pk > 0", "pk")
                keys.Rows.Add(Nothing, Nothing, restrictions(2), row("name"))
            Next
            Return keys
        End Function

        Private Function TableInfo(table As String) As DataTable
            Return Query(String.Format("PRAGMA table_info([{0}])", table))
        End Function

        Private Function Query(sql As String, ParamArray values As Object()) As DataTable
            Dim result As New DataTable()
            Using cmd As New SqliteCommand(sql, Sqlite)
                For Each v As Object In values
                    cmd.Parameters.Add(New SqliteParameter() With {.Value = v})
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    result.Load(reader)
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' OleDbType number of an Access type name, such as LONG or TEXT(50); 0 for anything else.
        ''' </summary>
        Friend Shared Function OleDbTypeOf(declaredType As String) As Integer
            Select Case Regex.Match(declaredType, "^\w*").Value.ToUpperInvariant()
                Case "SHORT" : Return OleDbType.SmallInt
                Case "LONG", "INTEGER", "COUNTER" : Return OleDbType.Integer
                Case "SINGLE" : Return OleDbType.Single
                Case "DOUBLE" : Return OleDbType.Double
                Case "CURRENCY" : Return OleDbType.Currency
                Case "DATETIME" : Return OleDbType.Date
                Case "BIT" : Return OleDbType.Boolean
                Case "BYTE" : Return OleDbType.UnsignedTinyInt
                Case "TEXT", "LONGTEXT", "MEMO" : Return OleDbType.WChar
            End Select
            Return 0
        End Function

        ''' <summary>
        ''' Carries over the statements that SQLite lacks or writes otherwise: CREATE TABLE with Access
        ''' columns, ALTER TABLE ... ADD, ALTER and DROP COLUMN (by rebuilding the table), ALTER VIEW.
        ''' </summary>
        Friend Function Translate(sql As String) As String
            Const opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim m As Match = Regex.Match(sql, "^\s*CREATE\s+TABLE\s+(\S+?)\s*\((.*)\)[\s;]*$", opts)
            If m.Success Then
                Return String.Format("CREATE TABLE {0} ({1})", m.Groups(1).Value, String.Join(", ", SplitList(m.Groups(2).Value).Select(AddressOf SqliteColumn)))
            End If
            m = Regex.Match(sql, "^\s*ALTER\s+TABLE\s+(\[[^\]]+\]|\S+)\s+(ADD|ALTER|DROP)\s+(?:COLUMN\s+)?(.*?)[\s;]*$", opts)
            If m.Success Then Return Rebuild(m.Groups(1).Value.Trim("["c, "]"c), m.Groups(2).Value.ToUpperInvariant(), m.Groups(3).Value)
            m = Regex.Match(sql, "^\s*ALTER\s+VIEW\s+(\S+)\s+AS\s+(.*)$", opts)
            If m.Success Then Return String.Format("DROP VIEW {0}; CREATE VIEW {0} AS {1}", m.Groups(1).Value, m.Groups(2).Value)
            Return sql
        End Function

        Friend Const RebuildEnd As String = "RELEASE rebuild; PRAGMA legacy_alter_table = OFF"

        ''' <summary>
        ''' Changes a table's columns by the procedure SQLite documents for schema changes that its ALTER
        ''' TABLE lacks: a new table with the changed columns takes the rows of the columns that stay,
        ''' replaces the old one under its name, and gets its indexes and triggers back. The steps run
        ''' under a savepoint, which Run rolls back when one fails, so a refused change leaves the table
        ''' as it was.
        ''' </summary>
        Private Function Rebuild(table As String, operation As String, definition As String) As String
            Dim create As DataTable = Query("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = ?", table)
            If create.Rows.Count = 0 Then Throw New OleDbException(String.Format("Cannot find table '{0}'.", table))
            Dim text As String = create.Rows(0)(0)
            Dim columns As List(Of String) = SplitList(text.Substring(text.IndexOf("("c) + 1, text.LastIndexOf(")"c) - text.IndexOf("("c) - 1))
            Dim oldNames As List(Of String) = columns.Select(AddressOf ColumnName).Where(Function(n) n IsNot Nothing).ToList()
            Dim name As String = ColumnName(definition)
            Dim index As Integer = columns.FindIndex(Function(c) String.Equals(ColumnName(c), name, StringComparison.OrdinalIgnoreCase))
            If operation <> "ADD" AndAlso index < 0 Then Throw New OleDbException(String.Format("Cannot find column '{0}' in table '{1}'.", name, table))
            Dim setDefault As Match = Regex.Match(definition, "^\s*\S+\s+SET\s+DEFAULT\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If operation = "ADD" Then
                columns.Add(SqliteColumn(definition))
            ElseIf operation = "DROP" Then
                columns.RemoveAt(index)
            ElseIf setDefault.Success Then
                columns(index) = Regex.Replace(columns(index), "\s+DEFAULT\s+('(?:[^']|'')*'|\([^)]*\)|\S+)", "", RegexOptions.IgnoreCase) & " DEFAULT " & setDefault.Groups(1).Value
            Else
                columns(index) = SqliteColumn(definition)
            End If
            Dim kept As String = String.Join(", ", oldNames.Where(Function(n) columns.Exists(Function(c) String.Equals(ColumnName(c), n, StringComparison.OrdinalIgnoreCase))).Select(Function(n) "[" & n & "]"))
            Dim steps As New List(Of String) From {
                "PRAGMA legacy_alter_table = ON",
                "SAVEPOINT rebuild",
                String.Format("CREATE TABLE [{0}_rebuilt] ({1})", table, String.Join(", ", columns)),
                String.Format("INSERT INTO [{0}_rebuilt] ({1}) SELECT {1} FROM [{0}]", table, kept),
                String.Format("DROP TABLE [{0}]", table),
                String.Format("ALTER TABLE [{0}_rebuilt] RENAME TO [{0}]", table)}
            For Each row As DataRow In Query("SELECT sql FROM sqlite_master WHERE type IN ('index', 'trigger') AND tbl_name = ? AND sql IS NOT NULL", table).Rows
                steps.Add(row(0))
            Next
            steps.Add(RebuildEnd)
            Return String.Join("; ", steps)
        End Function

        ''' <summary>
        ''' An Access column definition in SQLite: COUNTER becomes an INTEGER key that numbers itself,
        ''' and WITH COMPRESSION, which SQLite has no use for, is dropped.
        ''' </summary>
        Private Shared Function SqliteColumn(definition As String) As String
            definition = Regex.Replace(definition, "\s+WITH\s+COMP(RESSION)?\b", "", RegexOptions.IgnoreCase)
            Dim m As Match = Regex.Match(definition, "^(\s*(?:\[[^\]]+\]|\w+)\s+)(?:COUNTER|AUTOINCREMENT)\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return definition
            Return m.Groups(1).Value & "INTEGER" & m.Groups(2).Value & If(Regex.IsMatch(m.Groups(2).Value, "PRIMARY\s+KEY", RegexOptions.IgnoreCase), "", " PRIMARY KEY")
        End Function

        ''' <summary>
        ''' Name of the column that a definition defines; Nothing for a table constraint.
        ''' </summary>
        Private Shared Function ColumnName(definition As String) As String
            Dim m As Match = Regex.Match(definition, "^\s*(?:\[([^\]]+)\]|""([^""]+)""|(\w+))")
            If m.Groups(3).Success AndAlso Regex.IsMatch(m.Groups(3).Value, "^(CONSTRAINT|PRIMARY|UNIQUE|CHECK|FOREIGN)$", RegexOptions.IgnoreCase) Then Return Nothing
            Return m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value
        End Function

        ''' <summary>
        ''' Splits a column list at the commas outside parentheses, brackets and quotes.
        ''' </summary>
        Private Shared Function SplitList(list As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth As Integer = 0
            Dim quote As Char = Nothing
            Dim start As Integer = 0
            For i As Integer = 0 To list.Length - 1
                Dim c As Char = list(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf c = "["c Then
                    quote = "]"c
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    parts.Add(list.Substring(start, i - start).Trim())
                    start = i + 1
                End If
            Next
            parts.Add(list.Substring(start).Trim())
            Return parts
        End Function

    End Class

    Public Class OleDbTransaction
        Implements IDisposable

        Private ReadOnly inner As SqliteTransaction

        ''' <summary>
        ''' Nothing once the transaction has ended.
        ''' </summary>
        Public ReadOnly Property Connection As OleDbConnection

        Friend Sub New(connection As OleDbConnection, transaction As SqliteTransaction)
            _Connection = connection
            inner = transaction
        End Sub

        Public Sub Commit()
            inner.Commit()
            Ended()
        End Sub

        Public Sub Rollback()
            inner.Rollback()
            Ended()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            inner.Dispose()
            Ended()
        End Sub

        Private Sub Ended()
            If _Connection IsNot Nothing AndAlso _Connection.Transaction Is Me Then _Connection.Transaction = Nothing
            _Connection = Nothing
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly connection As OleDbConnection
        Private command As SqliteCommand

        Public Property CommandText As String
        Public ReadOnly Property Parameters As New List(Of OleDbParameter)

        Public Sub New(cmdText As String, connection As OleDbConnection, Optional transaction As OleDbTransaction = Nothing)
            CommandText = cmdText
            Me.connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Run(Function(c) c.ExecuteReader()))
        End Function

        Public Function ExecuteScalar() As Object
            Return OleDbDataReader.AccessValue(Run(Function(c) c.ExecuteScalar()), "")
        End Function

        ''' <summary>
        ''' Parameters are bound by position, whatever their names, as OLE DB binds them. The engine's
        ''' errors reach the caller as OleDbException.
        ''' </summary>
        Private Function Run(Of T)(execute As Func(Of SqliteCommand, T)) As T
            Dim markers As Integer = 0
            Dim sql As String = Regex.Replace(CommandText.Replace("@@IDENTITY", "last_insert_rowid()"), "'(?:[^']|'')*'|@\w+",
                Function(m)
                    If m.Value.StartsWith("'") Then Return m.Value
                    markers += 1
                    Return "?"
                End Function)
            If markers > Parameters.Count Then Throw New OleDbException("No value given for one or more required parameters.")
            Try
                Dispose()
                command = New SqliteCommand(connection.Translate(sql), connection.Sqlite)
                For Each p As OleDbParameter In Parameters
                    ' SQLite keeps no decimals: they are bound as Double. A text parameter gets its
                    ' value as text, as OLE DB converts a value to its parameter's type.
                    Dim v As Object = If(p.Value, DBNull.Value)
                    If TypeOf v Is Decimal Then v = CDbl(v)
                    If p.DbType = DbType.AnsiString AndAlso v IsNot DBNull.Value Then v = Convert.ToString(v)
                    command.Parameters.Add(New SqliteParameter() With {.Value = v})
                Next
                Return execute(command)
            Catch ex As SqliteException
                If command IsNot Nothing AndAlso command.CommandText.Contains(OleDbConnection.RebuildEnd) Then
                    Using undo As New SqliteCommand("ROLLBACK TO rebuild; " & OleDbConnection.RebuildEnd, connection.Sqlite)
                        undo.ExecuteNonQuery()
                    End Using
                End If
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If command IsNot Nothing Then command.Dispose()
            command = Nothing
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(reader As SqliteDataReader)
            Me.reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return reader.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim i As Integer = reader.GetOrdinal(name)
                Return AccessValue(reader.GetValue(i), reader.GetDataTypeName(i))
            End Get
        End Property

        Public Sub Close()
            reader.Close()
        End Sub

        ''' <summary>
        ''' A value in the .NET type that Access gives for the column's declared type; a number of no
        ''' declared type, such as a count, as Int32 like Access's.
        ''' </summary>
        Friend Shared Function AccessValue(value As Object, declaredType As String) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return value
            Dim target As Type = Nothing
            Select Case OleDbConnection.OleDbTypeOf(declaredType)
                Case OleDbType.SmallInt : target = GetType(Short)
                Case OleDbType.Integer : target = GetType(Integer)
                Case OleDbType.Single : target = GetType(Single)
                Case OleDbType.Double : target = GetType(Double)
                Case OleDbType.Currency : target = GetType(Decimal)
                Case OleDbType.Date : target = GetType(Date)
                Case OleDbType.Boolean : target = GetType(Boolean)
                Case OleDbType.UnsignedTinyInt : target = GetType(Byte)
                Case OleDbType.WChar : target = GetType(String)
                Case Else
                    If TypeOf value Is Long AndAlso CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue Then target = GetType(Integer)
            End Select
            Return If(target Is Nothing, value, Convert.ChangeType(value, target, CultureInfo.InvariantCulture))
        End Function
    End Class

End Namespace
