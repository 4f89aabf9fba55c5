' Wraps one OleDb connection in a session that counts nested opens and nested transactions, so
' only the outermost pair of calls actually opens, commits and closes. The usual path is
' PrepareSelect, which opens the connection, starts or joins the transaction and builds cmd.
' AddParam then appends parameters in placeholder order, and ExecuteSelect runs the statement,
' picking a reader or a non-query by keyword. Read and Value walk the rows, and FinishSelect
' commits and closes while AbortSelect takes the rollback path. The lookup, update and schema
' helpers follow that sequence, column metadata is cached per table, and some schema changes are
' handed to CDbAdoxSession. The connection, transaction, command, reader and both counters are
' single shared fields, so a second PrepareSelect before FinishSelect replaces the first command.
Imports System.Data.OleDb

Public Class CDbSession

    Protected _conn As OleDbConnection
    Protected _trans As OleDbTransaction
    Protected _mySQL As String
    Protected _cmd As OleDbCommand
    Protected _rd As OleDbDataReader
    Protected _is_open As Boolean
    Protected _has_trans As Boolean
    ''' <summary>
    ''' Depth of OpenConnection calls not yet matched by CloseConnection; CloseConnection closes the
    ''' connection only when the depth is exactly 1, and EndNested keeps it from going below zero.
    ''' </summary>
    Protected _nestedCount As Integer
    ''' <summary>
    ''' Depth of BeginTransaction or Begin calls not yet matched; CommitTransaction commits only
    ''' when the depth is exactly 1, so inner callers just decrement it.
    ''' </summary>
    Protected _nestedTxnCount As Integer

    ''' <summary>
    ''' Set by RollbackTransaction and cleared when a new transaction starts or when the outermost
    ''' CloseConnection has acted on it by calling ReinitializeConnection.
    ''' </summary>
    Private pendingRollback As Boolean

#Region "ADO Operation Error Handling"

    ''' <summary>
    ''' Filled in by ExecuteSelect when a statement fails; nothing in this class resets them, so
    ''' after a later success they still describe the most recent recorded failure.
    ''' </summary>
    Friend hasError As Boolean = False
    Friend errMessage As String = ""
    Friend errCode As CDbSessionErrorCodesADO

#End Region

#Region "Dictionaries for internal caching"

    ''' <summary>
    ''' Per-table cache of the schema lookup, keyed by table name; the stored value is the
    ''' COLUMN_NAME column, whose Table property gives every column row of that table.
    ''' </summary>
    Dim ColumnSchemas As New Dictionary(Of String, DataColumn)
    ''' <summary>
    ''' Per-table map of column name to DbType, filled lazily by GetTableColType through
    ''' ReadTableColTypes.
    ''' </summary>
    Dim ColumnTypesOfTable As New Dictionary(Of String, Dictionary(Of String, DbType))

#End Region
    
#Region "Properties"
    ''' <summary>
    ''' Exposes the session's connection; the setter reads State right away, so the assigned value
    ''' must not be Nothing.
    ''' </summary>
    Public Overridable Property connection() As OleDbConnection
        Get
            Return _conn
        End Get
        Set(ByVal Value As OleDbConnection)
            _conn = Value
            ' _is_open is only ever raised here, and only when the connection arrives already
            ' open.
            If _conn.State = ConnectionState.Open Then
                _is_open = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter marks _has_trans on every assignment, including Nothing, so it does not by itself
    ''' show whether a transaction is live.
    ''' </summary>
    Public Overridable Property transaction() As OleDbTransaction
        Get
            Return _trans
        End Get
        Set(ByVal Value As OleDbTransaction)
            _trans = Value
            _has_trans = True
        End Set
    End Property
    Public Property mySQL() As String
        Get
            Return _mySQL
        End Get
        Set(ByVal Value As String)
            _mySQL = Value
        End Set
    End Property
    Public Property cmd() As OleDbCommand
        Get
            Return _cmd
        End Get
        Set(ByVal Value As OleDbCommand)
            _cmd = Value
        End Set
    End Property
    Public Property dataReader() As OleDbDataReader
        Get
            Return _rd
        End Get
        Set(ByVal Value As OleDbDataReader)
            _rd = Value
        End Set
    End Property

#End Region

#Region "Connections"

    Public Sub New(ByVal connectionKey As String)
        ' The connection is obtained once per session and reused for every statement; all nesting
        ' counters start at zero, so the first OpenConnection actually opens it.
        connection = CDatabaseManager.Create().GetConnection(connectionKey, "")

        transaction = Nothing
        _nestedTxnCount = 0
        _nestedCount = 0
        pendingRollback = False

    End Sub

    Private Sub ReinitializeConnection(Optional conString As String = "")
        
    End Sub

    ''' <summary>
    ''' Starts a real transaction only when there is none or the current one reports no Connection,
    ''' which is how a committed or rolled-back transaction appears; otherwise the call just joins
    ''' the existing one by bumping the transaction depth.
    ''' </summary>
    Protected Sub BeginTransaction()
        If transaction Is Nothing OrElse transaction.Connection Is Nothing Then
            transaction = connection.BeginTransaction
            _has_trans = False
            pendingRollback = False
        End If
        NestedTxn()
    End Sub

    Protected Sub CommitTransaction()
        ' Only the outermost commit reaches the database. For example, after two nested Begin
        ' calls the depth is 2, so the first commit just lowers it to 1 and the second one
        ' commits.
        If _nestedTxnCount = 1 AndAlso transaction IsNot Nothing Then
            transaction.Commit()
            transaction = Nothing
        End If
        EndNestedTxn()
    End Sub

    ''' <summary>
    ''' Always records pendingRollback, then decides by the connection depth _nestedCount rather
    ''' than the transaction depth. At depth 1 the transaction is rolled back, disposed and cleared.
    ''' Above depth 1 only the transaction depth drops, and at depth 0 or with no transaction
    ''' nothing else happens.
    ''' </summary>
    Protected Sub RollbackTransaction()
        ' The nested transaction may not be active
        pendingRollback = True
        If _nestedCount = 1 AndAlso transaction IsNot Nothing Then
            transaction.Rollback()
            transaction.Dispose()
            transaction = Nothing
            EndNestedTxn()
        Else
            If _nestedCount > 1 AndAlso transaction IsNot Nothing Then
                EndNestedTxn()
            End If
        End If
    End Sub

    ''' <summary>
    ''' At depth zero this opens the connection and starts a transaction, leaving both depths at 1.
    ''' Otherwise it only raises both depths, so a nested Begin must be paired with Finish or
    ''' Rollback to bring them back down.
    ''' </summary>
    Public Sub Begin()
        If _nestedCount = 0 Then
            _nestedCount = 0
            _nestedTxnCount = 0
            OpenConnection()
            BeginTransaction()
        Else
            Nested()
            NestedTxn()
        End If
    End Sub

    ''' <summary>
    ''' Pairs with Begin: commits only if this is the outermost transaction level, then closes only
    ''' if this is the outermost connection level.
    ''' </summary>
    Public Sub Finish()
        CommitTransaction()
        CloseConnection()
    End Sub

    ''' <summary>
    ''' Pairs with Begin on failure. At the outer level it leaves both depths at 0 and the
    ''' connection closed; inside a nested level it only lowers the depths.
    ''' </summary>
    Public Sub Rollback()
        RollbackTransaction()
        CloseConnection()
    End Sub

    ''' <summary>
    ''' Opens the connection only when it is not already open, but always counts the call, so each
    ''' call needs its own CloseConnection.
    ''' </summary>
    Protected Overridable Sub OpenConnection()
        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If
        Nested()
    End Sub

    ''' <summary>
    ''' The actual Close happens only for the outermost caller. Inner callers just lower the depth,
    ''' so a connection opened by an outer Begin stays open across helper calls.
    ''' </summary>
    Protected Overridable Sub CloseConnection()
        If _nestedCount = 1 AndAlso connection.State = ConnectionState.Open Then
            connection.Close()
            ' After a rollback has been requested during this session, the closing step also calls
            ' ReinitializeConnection and clears the flag.
            If pendingRollback Then
                ReinitializeConnection()
                pendingRollback = False
            End If
        End If
        EndNested()
    End Sub

    Public Function Nested() As Integer
        ' EndNested never lets the depth fall below zero, so this branch always increments in
        ' practice.
        If _nestedCount >= 0 Then
            _nestedCount += 1
        End If
        Return _nestedCount
    End Function

    Public Function EndNested() As Integer
        If (_nestedCount > 0) Then
            _nestedCount -= 1
        End If
        Return _nestedCount
    End Function

    Public Function NestedTxn() As Integer
        ' Same counting rule as Nested, applied to the transaction depth.
        If _nestedTxnCount >= 0 Then
            _nestedTxnCount += 1
        End If
        Return _nestedTxnCount
    End Function

    Public Function EndNestedTxn() As Integer
        If (_nestedTxnCount > 0) Then
            _nestedTxnCount -= 1
        End If
        Return _nestedTxnCount
    End Function

    ''' <summary>
    ''' Reads the last identity value produced on this connection, inside the current transaction.
    ''' It must run while the connection is still open, before FinishSelect closes it.
    ''' </summary>
    Public Function GetId() As Integer
        Dim id As Integer = 0
        Try
            Using cmd As New OleDbCommand("SELECT @@IDENTITY", connection, transaction)
                ' Fix truncates the scalar toward zero; a failed query or a result that cannot be
                ' converted is caught and reported as 0.
                id = Fix(cmd.ExecuteScalar)
            End Using
        Catch ex As Exception
            id = 0
        End Try
        Return id
    End Function

#End Region

#Region "Select Commands"

''' <summary>
''' Prepares everything for a select to determin if the select worked or not
''' </summary>
''' <param name="sql"></param>
''' <returns>Returns true if the select is ready to be executed</returns>
''' <remarks></remarks>
    Public Overridable Function PrepareSelect(ByVal sql As String) As Boolean

        Dim ok As Boolean = True
        mySQL = sql
        ' OpenConnection raises the connection depth here and BeginTransaction raises the
        ' transaction depth below, so every PrepareSelect must be matched by exactly one
        ' FinishSelect or AbortSelect to return both depths to their earlier values.
        OpenConnection()

        ' A closed or broken connection after the open attempt yields False without starting a
        ' transaction or building a command, so cmd keeps whatever it held before.
        If connection.State = ConnectionState.Closed Or connection.State = ConnectionState.Broken Then
            ok = False
        Else
            BeginTransaction()
            ' The command is bound to the current transaction, and cmd is replaced on every
            ' PrepareSelect.
            cmd = New OleDbCommand(mySQL, connection, transaction)
            cmd.Parameters.Clear()
        End If
        Return ok
    End Function

    ''' <summary>
    ''' Lets the same prepared command be rerun with a fresh set of parameters.
    ''' </summary>
    Public Sub clearParameters()
        cmd.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Checks if an error occured to avoid locking
    ''' </summary>
    ''' <remarks>
    ''' Checks if at least one entry matches the specified condition
    ''' </remarks>
    Public Function ExecuteSelect() As Boolean

        ' Stays False for every statement that is not run as a reader, so the return value says
        ' nothing about how many rows an UPDATE, INSERT or DELETE changed.
        Dim hasRows As Boolean

        ' A DBConcurrencyException or OleDbException is recorded and the command is tried again, up
        ' to three attempts in all, and an OleDbException on the last one is rethrown; other
        ' exceptions are rethrown at once.
        For i As Integer = 3 To 1 Step -1
            ' Try to execute the command up to predefined retry times
            Try
                ' The branch is picked by a case-sensitive substring test in the order UPDATE,
                ' INSERT, DELETE, SELECT. For example, a lowercase select matches none of them and
                ' runs as a non-query with no reader.
                If cmd.CommandText.Contains("UPDATE") Then
                    dataReader = Nothing
                    cmd.ExecuteNonQuery()
                ElseIf cmd.CommandText.Contains("INSERT") Then
                    dataReader = Nothing
                    cmd.ExecuteNonQuery()
                ElseIf cmd.CommandText.Contains("DELETE") Then
                    dataReader = Nothing
                    cmd.ExecuteNonQuery()
                ElseIf cmd.CommandText.Contains("SELECT") Then
                    ' The reader stays open after this method returns; Read and Value use it, and
                    ' FinishSelect or DataRowCount closes it.
                    dataReader = cmd.ExecuteReader
                    hasRows = dataReader.HasRows
                Else

                    dataReader = Nothing
                    cmd.ExecuteNonQuery()
                End If

                ' Command succeeded. Exit the loop
                i = 1

            Catch dbce As System.Data.DBConcurrencyException
                ' A concurrency failure is recorded but never rethrown, even on the last attempt,
                ' so the caller sees only a False result and the error fields.
                hasError = True
                errMessage = dbce.Message
                errCode = CDbSessionErrorCodesADO.Concurrency
            Catch dbe As System.Data.OleDb.OleDbException
                hasError = True
                errMessage = dbe.Message
                errCode = dbe.ErrorCode
                If i = 1 Then
                    Throw dbe
                End If
            Catch exc As Exception
                hasError = True
                errMessage = exc.Message
                errCode = CDbSessionErrorCodesADO.Other
                Throw exc
            End Try
        Next


        ' True only for a reader-based statement whose result has at least one row.
        Return hasRows
    End Function

    ''' <summary>
    ''' Runs the prepared command and counts rows by reading them all. For example, three rows give
    ''' 3, while no rows or a non-SELECT statement give 0.
    ''' </summary>
    Public Function DataRowCount() As Integer
        Dim count As Integer = 0
        If ExecuteSelect() Then
            While Read()
                count += 1
            End While
        End If
        ' Only the reader is closed; the command, transaction and connection depth are left for
        ' FinishSelect.
        If dataReader IsNot Nothing Then dataReader.Close()
        Return count

    End Function

    ''' <summary>
    ''' Closes the reader first so the connection is no longer busy with it, then commits and closes
    ''' through the depth counters, then disposes the command.
    ''' </summary>
    Public Sub FinishSelect()

        If dataReader IsNot Nothing Then
            dataReader.Close()
            dataReader = Nothing
        End If

        ' When the connection is not open, the commit and close are skipped, so neither depth
        ' counter is lowered on this path.
        If connection.State = ConnectionState.Open Then
            CommitTransaction()
            CloseConnection()
        End If

        If cmd IsNot Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The failure counterpart of FinishSelect. It applies the rollback and close rules but leaves
    ''' dataReader and cmd as they are.
    ''' </summary>
    Public Sub AbortSelect()

        RollbackTransaction()
        CloseConnection()

    End Sub

    ''' <summary>
    ''' Readsequentially and returns TRUE if
    ''' another entry may be read
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Read() As Boolean
        ' Needs a reader from a SELECT run by ExecuteSelect; after any other statement dataReader
        ' is Nothing and this call throws NullReferenceException.
        Return dataReader.Read()
    End Function

    Public Function Value(ByVal colName As String) As Object
        ' Returns the raw column value, so a database NULL comes back as DBNull.
        Return dataReader(colName)
    End Function

    Public Function Value(ByVal colName As String, ByVal type As String) As Object
        Dim result As Object = dataReader(colName)

        ' Convert NULL to appropriate type
        If System.Convert.DBNull.Equals(result) Then
            ' Replaces DBNull with an empty value for the named .NET type, for example 0 for
            ' "Int32". A name not listed, such as "Int64", leaves DBNull unchanged. The numeric
            ' case yields a Double 0.0 even for "Decimal".
            Select Case type
                Case "String", "AnsiString"
                    result = ""
                Case "Integer", "Byte", "Int16", "Int32"
                    result = 0
                Case "Decimal", "Currency", "Single", "Double"
                    result = 0.0
                Case "Boolean"
                    result = False
                Case "Date", "Time", "DateTime"
                    result = New DateTime
            End Select
        End If

        Return result
    End Function

    Public Function Value(ByVal colName As String, ByVal type As System.Data.DbType) As Object
        Dim result As Object = dataReader(colName)

        ' Convert NULL to appropriate type
        If System.Convert.DBNull.Equals(result) Then
            ' Same NULL replacement keyed by DbType. Byte and any other unlisted DbType keep
            ' DBNull.
            Select Case type
                Case DbType.AnsiString, DbType.String
                    result = ""
                Case DbType.Int16, DbType.Int32, DbType.Int64
                    result = 0
                Case DbType.Currency, DbType.Decimal, DbType.Double, DbType.Single
                    result = 0.0
                Case DbType.Boolean
                    result = False
                Case DbType.Date, DbType.DateTime, DbType.Time
                    result = New DateTime
            End Select
        End If

        Return result
    End Function

    Public Function getDbType(ByVal type As String) As DbType
        ' The local variable is named DbType and hides the enum, so the enum is reached as
        ' Data.DbType. A name not matched, for example "Int64" or "DBNull", stays AnsiString.
        Dim DbType As DbType = Data.DbType.AnsiString
        Select Case type
            Case "String"
                DbType = Data.DbType.AnsiString
            Case "Integer", "Int32"
                DbType = Data.DbType.Int32
            Case "Int16"
                DbType = Data.DbType.Int16
            Case "Byte"
                DbType = Data.DbType.Byte
            Case "Boolean"
                DbType = Data.DbType.Boolean
            Case "DateTime"
                DbType = Data.DbType.DateTime
            Case "Single"
                DbType = Data.DbType.Single
            Case "Double"
                DbType = Data.DbType.Double
            Case "Decimal"
                DbType = Data.DbType.Decimal
        End Select
        Return DbType
    End Function

#End Region

#Region "New Parameter framework"

    ''' <summary>
    ''' Creates a parameter, appends it to cmd and returns it, so cmd must already exist through
    ''' PrepareSelect. OleDb binds parameters by position, not by name, so the calling order must
    ''' follow the placeholders in the SQL text.
    ''' </summary>
    Public Function AddParam(ByVal name As String, ByVal content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional ByVal nullable As Boolean = True, Optional ByVal precision As Byte = 2) As OleDbParameter
        Dim p As New OleDbParameter(name, content)
        p.DbType = mytype
        p.SourceVersion = version
        ' OleDbType.Error serves as the "not given" value here. An explicit provider type set
        ' after DbType replaces the type derived from DbType.
        If providertype <> OleDbType.Error Then
            p.OleDbType = providertype
        End If
        p.Direction = direction
        p.IsNullable = nullable

        ' If mytype is decimal then set precision
        If mytype = Data.DbType.Decimal Or mytype = Data.DbType.Double Then
            ' The scale is applied for Decimal and Double only, and defaults to 2 digits.
            p.Scale = precision
        End If
        cmd.Parameters.Add(p)
        AddParam = p
    End Function

    ''' <summary>
    ''' Appends a parameter built elsewhere, for example by GetParam, keeping the positional order.
    ''' </summary>
    Public Sub AddParam(ByVal p As OleDbParameter)
        cmd.Parameters.Add(p)
    End Sub

    ''' <summary>
    ''' Builds a parameter the same way as AddParam but leaves cmd untouched and sets no scale.
    ''' </summary>
    Public Function GetParam(ByVal name As String, ByVal content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional ByVal nullable As Boolean = True) As OleDbParameter
        Dim p As New OleDbParameter(name, content)
        p.DbType = mytype
        p.SourceVersion = version
        If providertype <> OleDbType.Error Then
            p.OleDbType = providertype
        End If
        p.Direction = direction
        p.IsNullable = nullable
        GetParam = p
    End Function

#End Region

#Region "Convenience methods"

    ''' <summary>
    ''' Convenience method for selecting the number
    ''' of entries in a table
    ''' </summary>
    ''' <param name="table"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Count(ByVal table As String) As Integer

        Dim result As Integer

        Try
            ' Counts the non-null values of the table's ID column. Any exception goes through
            ' AbortSelect and yields 0.
            PrepareSelect(String.Format("SELECT COUNT(ID) as anzahl FROM {0}", table))
            ExecuteSelect()
            ' A COUNT query returns one row, so Read succeeds whenever the query itself ran.
            If Read() Then
                result = Value("anzahl", DbType.Int32)
            End If
            FinishSelect()
            Return result
        Catch exc As Exception
            AbortSelect()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Writes one column of the row whose key column equals id. The column type comes from the
    ''' cached schema, and failures are swallowed after AbortSelect.
    ''' </summary>
    Public Sub UpdateValueByName(ByVal table As String, ByVal id As Integer, ByVal colNameOfId As String, ByVal colName As String, ByVal myValue As Object)

        Dim coltype As DbType

        Try

            ' Store the value in the database - the value is already of type myDBFieldType
            coltype = GetTableColType(table, colName)

            ' p1 is bound first and p2 second, matching their order in the statement.
            PrepareSelect(String.Format("UPDATE [{0}] SET {1}=@p1 WHERE {2}=@p2", table, colName, colNameOfId))

            ' Workaround for DateTime Problems in old bak Files
            If coltype = DbType.DateTime And myValue Is Nothing Then
                AddParam("p1", System.Convert.DBNull, coltype)
            Else
                AddParam("p1", myValue, coltype)
            End If

            ' The key is always sent as Int32.
            AddParam("p2", id, DbType.Int32)
            ExecuteSelect()
            FinishSelect()

        Catch exc As Exception
            AbortSelect()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one column of the row whose key column equals id. It returns Nothing when no row
    ''' matches or on any failure, and a NULL value becomes the empty value for the column's schema
    ''' type.
    ''' </summary>
    Public Function GetColumnByName(ByVal table As String, ByVal id As Integer, _
              ByVal colNameOfId As String, ByVal colName As String) As Object

        Dim result As Object = Nothing
        Dim coltype As DbType

        Try

            coltype = GetTableColType(table, colName)
            ' The whole row is selected, and the requested column is picked afterwards by name.
            PrepareSelect(String.Format("SELECT * FROM {0} WHERE {1}=@p1", table, colNameOfId))
            AddParam("p1", id, DbType.Int32)

            If ExecuteSelect() Then
                ' Workaround for 16-Bit Number Problems in former databases
                If Read() Then
                    result = Value(colName, coltype)
                End If
            End If
            FinishSelect()

        Catch exc As Exception
            AbortSelect()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Saves every column of a DataRowView except "id" into the row with key idMaster. Failures are
    ''' rethrown wrapped with their message, after AbortSelect.
    ''' </summary>
    Public Sub UpdateGeneric(ByVal idMaster As Integer, ByVal row As DataRowView, ByVal tableName As String)

        Dim colList As List(Of String)
        Dim mySQL As String
        Dim paramcount As Integer = 1

        ' Read outside the Try, so a schema lookup error reaches the caller unwrapped.
        colList = GetTableCols(tableName)

        Try

            mySQL = String.Format("UPDATE [{0}] SET ", tableName)

            ' Build sql statement with all columns except id
            For Each col As String In colList
                ' The test is exact and case-sensitive, so only a column named "id" is left out of
                ' the SET list.
                If col = "id" Then Continue For
                If paramcount > 1 Then mySQL &= ", "
                ' For columns id, name and age the result is "UPDATE [t] SET name=@p1, age=@p2
                ' WHERE id=@p3".
                mySQL &= col & "=@p" & paramcount.ToString
                paramcount += 1
            Next

            ' The key placeholder takes the next free number, which is the last position.
            mySQL &= " WHERE id=@p" & paramcount.ToString
            PrepareSelect(mySQL)

            ' Inject values to the UPDATE sql statement with all columns except id
            paramcount = 1
            ' Iterates the same column list in the same order as the SET clause, so each parameter
            ' lands on its placeholder by position.
            For Each col As String In colList
                If col = "id" Then Continue For

                ' Workaround for Date Problems in old bak Files
                If row.Item(col).Equals(System.Convert.DBNull) Then
                    AddParam(col, row.Item(col), GetTableColType(tableName, col))
                Else
                    ' A non-null value is typed by its runtime .NET type through getDbType, not by
                    ' the column's schema type.
                    AddParam(col, row.Item(col), getDbType(row.Item(col).GetType().Name))
                End If
            Next
            ' Added last to match the WHERE placeholder.
            AddParam("id", idMaster, DbType.Int32)
            ExecuteSelect()
            FinishSelect()

        Catch exc As Exception
            AbortSelect()
            Throw New Exception("Der Datensatz konnte nicht gespeichert werden." & vbCr & vbCr & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one CLookup per row, ordered by orderByColName or by the id column when that is
    ''' empty. An empty result returns Nothing rather than an empty list, because ExecuteSelect is
    ''' False when there are no rows.
    ''' </summary>
    Public Function GetLookupList(ByVal table As String, ByVal idColName As String, ByVal descriptionColName As String, Optional ByVal orderByColName As String = "") As List(Of CLookup)
        Dim items As List(Of CLookup) = Nothing
        Dim item As CLookup = Nothing
        Dim colname As String
        Dim id As Integer

        Try
            If orderByColName = "" Then orderByColName = idColName
            PrepareSelect(String.Format("SELECT * FROM {0} ORDER BY {1}", table, orderByColName))
            If ExecuteSelect() Then
                items = New List(Of CLookup)
                While Read()
                    ' NULL ids become 0 and NULL descriptions become "" through the typed Value
                    ' overload.
                    id = Value(idColName, DbType.Int32)
                    colname = Value(descriptionColName, DbType.AnsiString)
                    item = New CLookup(id, colname)
                    items.Add(item)
                End While
            End If
            FinishSelect()
        Catch exc As Exception
            ' After a failure the caller gets either Nothing or an emptied list, never a partial
            ' one.
            If Not items Is Nothing Then items.Clear()
            AbortSelect()
        End Try
        Return items
    End Function

    ''' <summary>
    ''' Shortcut using the columns "id" and "bezeichnung".
    ''' </summary>
    Public Function GetLookupWithBez(ByVal table As String) As List(Of CLookup)
        Return GetLookupList(table, "id", "bezeichnung")
    End Function

    ''' <summary>
    ''' Shortcut reading the "bezeichnung" column.
    ''' </summary>
    Public Function GetLookup(ByVal table As String, ByVal id As Integer) As String
        Return GetLookup(table, id, "bezeichnung")
    End Function

    ''' <summary>
    ''' Returns the description of the row whose id matches, or "" when there is no row, the value
    ''' is NULL, or the query fails.
    ''' </summary>
    Public Function GetLookup(ByVal table As String, ByVal id As Integer, ByVal descriptionColName As String) As String
        Dim result As String = ""

        Try
            PrepareSelect(String.Format("SELECT * FROM {0} WHERE id=@p1", table))
            ' The parameter name differs from the placeholder, which is harmless because OleDb
            ' binds by position.
            AddParam("id", id, DbType.Int32)
            If ExecuteSelect() Then
                If Read() Then
                    result = Value(descriptionColName, "String")
                End If
            End If
            FinishSelect()
        Catch exc As Exception
            AbortSelect()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Inserts a row with an explicit key value and a description, and returns whatever GetId
    ''' reports afterwards, or 0 on failure.
    ''' </summary>
    Public Function AddNewLookup(ByVal table As String, ByVal value As String, ByVal descriptionColName As String, ByVal newidValue As Integer, ByVal newidColName As String) As Integer
        Dim newid As Integer = 0

        Try
            PrepareSelect(String.Format("INSERT INTO [{0}] ({1},{2}) VALUES (@p1,@p2)", table, newidColName, descriptionColName))

            AddParam("id", newidValue, DbType.Int32)
            AddParam(descriptionColName, value, DbType.AnsiString)
            ExecuteSelect()
            ' GetId runs before FinishSelect so that it uses the still-open connection and
            ' transaction of the insert.
            newid = GetId()
            FinishSelect()
        Catch exc As Exception
            AbortSelect()
        End Try

        Return newid
    End Function

    ''' <summary>
    ''' Inserts a description only, letting the database assign the key, and returns the new
    ''' identity or 0 on failure.
    ''' </summary>
    Public Function AddNewLookup(ByVal table As String, ByVal value As String, ByVal descriptionColName As String) As Integer
        Dim newid As Integer = 0

        Try
            PrepareSelect(String.Format("INSERT INTO [{0}] ({1}) VALUES (@p1)", table, descriptionColName))

            AddParam(descriptionColName, value, DbType.AnsiString)
            ExecuteSelect()
            newid = GetId()
            FinishSelect()
        Catch exc As Exception
            AbortSelect()
        End Try

        Return newid
    End Function

    ''' <summary>
    ''' Same as the previous overload with the fixed column "bezeichnung".
    ''' </summary>
    Public Function AddNewLookup(ByVal table As String, ByVal value As String) As Integer
        Dim newid As Integer = 0

        Try
            PrepareSelect(String.Format("INSERT INTO [{0}] (bezeichnung) VALUES (@p1)", table))

            AddParam("bezeichnung", value, DbType.AnsiString)
            ExecuteSelect()
            newid = GetId()
            FinishSelect()
        Catch exc As Exception
            AbortSelect()
        End Try

        Return newid
    End Function


    ''' <summary>
    ''' Changes one description and returns id on success or 0 on failure. A missing row still
    ''' counts as success, because the affected-row count is not checked.
    ''' </summary>
    Public Function UpdateLookup(ByVal table As String, ByVal id As Integer, _
          ByVal value As String, Optional ByVal descriptionColName As String = "bezeichnung") As Integer
        Dim newid As Integer = 0

        Try
            PrepareSelect(String.Format("UPDATE [{0}] SET {1}=@p1 WHERE id=@p2", table, descriptionColName))
            AddParam("bezeichnung", value, DbType.AnsiString)
            AddParam("id", id, DbType.Int32)
            ExecuteSelect()
            ' Assigned only after ExecuteSelect returns, so an exception leaves the result at 0.
            newid = id
            FinishSelect()
        Catch exc As Exception
            AbortSelect()
        End Try

        Return newid
    End Function

    ''' <summary>
    ''' Deletes the row with the given id. Failures are swallowed after AbortSelect, so the caller
    ''' gets no signal apart from the error fields.
    ''' </summary>
    Public Sub RemoveLookup(ByVal table As String, ByVal id As Integer)

        Try
            PrepareSelect(String.Format("DELETE FROM [{0}] WHERE id=@p1", table))
            AddParam("id", id, DbType.Int32)
            ExecuteSelect()
            FinishSelect()
        Catch exc As Exception
            AbortSelect()
        End Try
    End Sub


#End Region

#Region "Updating of DB schema"

    ''' <summary>
    '''   This function returns the schema of an existing database column.
    ''' </summary>
    ''' <param name="tableName">The name of the table.</param>
    ''' <returns>The schema of the table column or Nothing.</returns>
    Public Function GetColumnSchema(ByVal tableName As String) As DataColumn

        Dim column As DataColumn = Nothing

        ' Only the first call per table name queries the provider. The key uses the dictionary's
        ' default case-sensitive comparison, and entries are never removed, so later column
        ' changes made through this session do not show up for a table already cached.
        If Not Me.ColumnSchemas.TryGetValue(tableName, column) Then

            ' Supports schema changes from Access 97 and 2010
            Dim pattern = New String() {Nothing, Nothing, tableName, Nothing}

            OpenConnection()
            ' The restriction array is catalog, schema, table, column; the result has one row per
            ' column of the table.
            column = connection.GetSchema("columns", pattern). _
                Columns("COLUMN_NAME")
            CloseConnection()

            ' Reached only after TryGetValue missed, so the same key is never added twice.
            Me.ColumnSchemas.Add(tableName, column)
        End If

        Return column
    End Function


    ''' <summary>
    ''' Lists column names in the order the schema rows come back, read from the cached schema.
    ''' </summary>
    Public Function GetTableCols(ByVal tableName As String) As List(Of String)

        Dim colList As New List(Of String)

        Dim col As String
        Dim dataTable As DataTable = GetColumnSchema(tableName).Table
        For rowCount As Integer = 0 To dataTable.Rows.Count - 1
            col = dataTable.Rows(rowCount).Item("COLUMN_NAME")
            colList.Add(col)
        Next
        dataTable = Nothing


        Return colList
    End Function

    ''' <summary>
    ''' Queries primary-key columns each time without caching. It opens and closes through the depth
    ''' counter, so inside an outer Begin the connection stays open.
    ''' </summary>
    Public Function GetPrimaryKeyCols(ByVal tablename As String) As List(Of String)


        Dim colList As New List(Of String)

        Dim pattern = New String() {Nothing, Nothing, tablename}

        Dim dataTable As DataTable
        Dim col As String

        OpenConnection()

        ' One row per key column; a table without a primary key gives an empty list.
        dataTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, pattern)
        For rowCount As Integer = 0 To dataTable.Rows.Count - 1
            col = dataTable.Rows(rowCount).Item("COLUMN_NAME")
            colList.Add(col)
        Next

        CloseConnection()


        Return colList
    End Function


    ''' <summary>
    ''' Looks up a column's DbType from a lazily built per-table map. An unknown column yields
    ''' AnsiString, which is both the starting value and the value TryGetValue writes on a miss.
    ''' </summary>
    Public Function GetTableColType(ByVal tablename As String, ByVal colname As String) As DbType
        Dim type As DbType = DbType.AnsiString ' Default String
        Dim columnTypes As Dictionary(Of String, DbType)

        If Not ColumnTypesOfTable.TryGetValue(tablename, columnTypes) Then
            columnTypes = New Dictionary(Of String, DbType)
            ColumnTypesOfTable.Add(tablename, columnTypes)
        End If
        ' An empty inner map triggers the read, so a table with no schema rows is re-scanned from
        ' the cached schema on every call.
        If columnTypes.Count = 0 Then
            ReadTableColTypes(tablename, columnTypes)
        End If

        columnTypes.TryGetValue(colname, type)
        Return type
    End Function

    ''' <summary>
    ''' Converts each schema row's DATA_TYPE code to a DbType and stores it under the column name in
    ''' the given map, after clearing it.
    ''' </summary>
    Private Sub ReadTableColTypes(ByVal tablename As String, ByVal columnTypes As Dictionary(Of String, DbType))

        Dim column As DataColumn = GetColumnSchema(tablename)
        Dim colName As String
        Dim coltype As DbType
        columnTypes.Clear()

        Dim dataTable As DataTable = column.Table
        For rowCount As Integer = 0 To dataTable.Rows.Count - 1

            colName = dataTable.Rows(rowCount).Item("COLUMN_NAME")

            ' The schema stores the provider's numeric type code, so it is cast to OleDbType to
            ' compare with the named members.
            Select Case CType(dataTable.Rows(rowCount).Item("DATA_TYPE"), OleDbType)

                Case OleDbType.SmallInt
                    coltype = DbType.Int16
                Case OleDbType.Integer
                    coltype = DbType.Int32
                Case OleDbType.Date
                    coltype = DbType.DateTime
                Case OleDbType.DBTimeStamp
                    coltype = DbType.DateTime
                Case OleDbType.Boolean
                    coltype = DbType.Boolean
                Case OleDbType.TinyInt, OleDbType.UnsignedTinyInt
                    coltype = DbType.Byte
                Case OleDbType.BSTR, OleDbType.WChar, OleDbType.VarChar, OleDbType.VarWChar
                    coltype = DbType.AnsiString
                Case OleDbType.Currency
                    coltype = DbType.Currency
                Case OleDbType.Single
                    coltype = DbType.Single
                Case OleDbType.Double
                    coltype = DbType.Double
                ' Types not listed, such as OleDbType.Decimal or Numeric, are treated as text.
                Case Else
                    coltype = DbType.AnsiString

            End Select
            columnTypes.Add(colName, coltype)
        Next

        dataTable = Nothing

    End Sub


    ''' <summary>
    ''' Maps a DbType to the type keyword used in the ALTER TABLE text built below; Byte shares
    ''' SHORT with Int16, and any other DbType gives "".
    ''' </summary>
    Public Function GetTableColName(ByVal oType As DbType) As String
        Dim Name As String = ""
        Select Case oType
            Case DbType.Int16
                Name = "SHORT"
            Case DbType.Int32
                Name = "LONG"
            Case DbType.DateTime
                Name = "DATETIME"
            Case DbType.Boolean
                Name = "BIT"
            Case DbType.Byte
                Name = "SHORT"
            Case DbType.AnsiString
                Name = "TEXT"
            Case DbType.String
                Name = "LONGTEXT"
            Case DbType.Currency
                Name = "CURRENCY"
            Case DbType.Single
                Name = "SINGLE"
            Case DbType.Double
                Name = "DOUBLE"
        End Select
        Return Name
    End Function


    ''' <summary>
    '''   Allows or disallows a zero-length string for a column.
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="columnname">The name of the column.</param>
    ''' <returns>TRUE if the zero length is allowed, FALSE if not.</returns>
    Public Function AllowColumnZero(ByVal tablename As String, ByVal columnname As String) As Boolean

        ' A separate CDbAdoxSession is created from this connection's string on each call, and its
        ' result is passed through unchanged.
        Dim adoxSession As New CDbAdoxSession(connection.ConnectionString)

        Return adoxSession.AllowColumnZero(tablename, columnname)
    End Function

    ''' <summary>
    '''   Sets the default value for a column value, which can be null.
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="columnname">The name of the column.</param>
    ''' <param name="defaultValue">The new default value or Nothing.</param>
    ''' <returns></returns>
    Public Function SetColumnDefault(ByVal tablename As String, _
            ByVal columnname As String, ByVal defaultValue As Object) _
            As Boolean

        ' Same delegation pattern as AllowColumnZero, with a new CDbAdoxSession per call.
        Dim adoxSession As New CDbAdoxSession(connection.ConnectionString)

        Return adoxSession.SetColumnDefault(tablename, columnname, defaultValue)
    End Function

    ''' <summary>
    '''   Sets the size of a text column.
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="columnname">The name of the column.</param>
    ''' <param name="colSize">The new column size.</param>
    ''' <returns></returns>
    Public Function SetColumnSize(ByVal tablename As String, _
            ByVal columnname As String, ByVal colSize As Integer) _
            As Boolean
        Dim ok As Boolean = True
        Try

            ' For ("t", "name", 100) this yields "ALTER TABLE t ALTER COLUMN name TEXT(100)".
            Dim mySql As String = String.Format("ALTER TABLE {0} ALTER COLUMN {1} TEXT({2})", tablename, columnname, colSize)
            ' The outer open lifts the depth to 1 and PrepareSelect to 2. FinishSelect then
            ' commits but only lowers the depth to 1, and the final CloseConnection actually
            ' closes the connection.
            OpenConnection()
            PrepareSelect(mySql)
            ExecuteSelect()
            FinishSelect()
            CloseConnection()
        Catch exc As Exception
            AbortSelect()
            CloseConnection()
            ok = False
        End Try

        Return ok

    End Function

    ''' <summary>
    '''   Adds a new column to an existing table. If the column is counter based
    '''   then the name, the type, the definedSize and the fixed length are ignored.
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="column">The existing column.</param>
    ''' <returns>TRUE if it succeeded, FALSE if not.</returns>
    Public Function AddColumnToTable(ByVal tablename As String, _
            ByVal column As CAdoCol) _
            As Boolean
        Dim ok As Boolean = True

        Try
            ' A Nothing column or one that already exists is skipped, and the method still reports
            ' True.
            If (column IsNot Nothing) AndAlso _
               (Not ExistTableColumn(tablename, column.Name)) Then

                Dim colProperties As String = ""
                If column.Compressed Then colProperties &= " WITH COMPRESSION"
                If column.Required Then colProperties &= " NOT NULL"
                Dim colTypeName As String = ""
                If Not column.Counter Then
                    ' A counter column uses COUNTER in place of the mapped type keyword.
                    colTypeName = " " & GetTableColName(column.oleType)
                Else
                    colTypeName = " COUNTER"
                End If
                Dim colsize As String = ""
                ' For a text column named note with DefinedSize 50 and Required set, the statement
                ' becomes "ALTER TABLE t ADD COLUMN note TEXT (50) NOT NULL".
                If column.DefinedSize > 0 Then _
                   colsize = String.Format(" ({0})", column.DefinedSize)

                Dim colExtra As String = ""
                ' Unique takes precedence over PrimaryKey, and either constraint is named after
                ' the column.
                If column.Unique Then
                    colExtra = String.Format(" CONSTRAINT [{0}] UNIQUE", column.Name)
                ElseIf column.PrimaryKey Then
                    colExtra = String.Format(" CONSTRAINT [{0}] PRIMARY KEY", column.Name)
                End If

                ' The zero-length and default settings below run only after this statement has
                ' committed, through separate CDbAdoxSession calls whose results are not checked.
                Dim mySql As String = String.Format("ALTER TABLE {0} ADD COLUMN {1}{2}{3}{4}{5}", _
                   tablename, column.Name, colTypeName, colsize, colProperties, colExtra)
                OpenConnection()
                PrepareSelect(mySql)
                ExecuteSelect()
                FinishSelect()
                CloseConnection()

                ' Set zero-length allow yes/no
                If column.Zerolength Then AllowColumnZero(tablename, column.Name)

                ' Set a default column value
                If column.DefaultValue IsNot Nothing Then _
                   SetColumnDefault(tablename, column.Name, column.DefaultValue)
            End If
        Catch exc As Exception
            AbortSelect()
            CloseConnection()
            ok = False
        End Try

        Return ok
    End Function
    ''' <summary>
    '''   Executes an SQL query on the data set.
    ''' </summary>
    ''' <param name="sql">The SQL query.</param>
    ''' <returns>TRUE if there was no error in the query, FALSE if there was some exception.</returns>
    Public Function ExecuteSQL(ByVal sql As String) As Boolean


        ' Runs any statement through the usual prepare, execute, finish path; a SELECT's rows are
        ' discarded when FinishSelect closes the reader. Any exception yields False.
        Try
            OpenConnection()
            PrepareSelect(sql)
            ExecuteSelect()
            FinishSelect()
            CloseConnection()

        Catch exc As Exception
            AbortSelect()
            CloseConnection()
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    '''   Adds many new column to an existing table.
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="columns">The list of columns to add.</param>
    ''' <returns>TRUE if it succeeded, FALSE if not.</returns>
    Public Function AddColumnsToTable(ByVal tablename As String, _
            ByVal columns() As CAdoCol) _
            As Boolean

        Dim ok As Boolean = True

        For Each column As CAdoCol In columns
            ' Uses And rather than AndAlso, so every column is attempted even after a failure, and
            ' the result is True only if all succeeded. An empty array gives True.
            ok = ok And AddColumnToTable(tablename, column)
        Next

        Return ok
    End Function

    ''' <summary>
    '''   Deletes a column from an existing table.
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="colname">The old column name.</param>
    ''' <returns>TRUE if it succeeded, FALSE if not.</returns>
    Public Function DeleteColumnFromTable(ByVal tablename As String, _
            ByVal colname As String) As Boolean
        Dim ok As Boolean = True

        Try

            ' A column that does not exist counts as success without running any statement.
            If ExistTableColumn(tablename, colname) Then
                OpenConnection()
                PrepareSelect(String.Format("ALTER TABLE {0} DROP COLUMN {1}", tablename, colname))
                ExecuteSelect()
                FinishSelect()
                CloseConnection()

            End If
        Catch exc As Exception
            AbortSelect()
            CloseConnection()
            ok = False
        End Try

        Return ok
    End Function

    ''' <summary>
    '''   Checks if a table column does exist already
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <param name="colname">The column name.</param>
    ''' <returns>TRUE if the column exists, FALSE if not.</returns>

    Public Function ExistTableColumn(ByVal tablename As String, ByVal colname As String) As Boolean

        Dim ok As Boolean = False

        Try

            Dim column As DataColumn = GetColumnSchema(tablename)

            Dim dataTable As DataTable = column.Table
            For rowCount As Integer = 0 To dataTable.Rows.Count - 1
                ' Checked against the cached schema, so a column added earlier in this session
                ' after the table was cached is not found here.
                If CStr(dataTable.Rows(rowCount).Item("COLUMN_NAME")) = colname Then
                    ' Column found
                    ok = True
                    Exit For
                End If
            Next

            dataTable = Nothing

        Catch exc As Exception
            ok = False
        End Try

        Return ok
    End Function

    ''' <summary>
    '''   Checks if a table does exist already
    ''' </summary>
    ''' <param name="tablename">The name of the table.</param>
    ''' <returns>TRUE if the table exists, FALSE if not.</returns>
    Public Function ExistTable(ByVal tablename As String) As Boolean

        Dim tables As DataTable
        Dim ok As Boolean = False

        Try

            OpenConnection()
            ' Reads the provider's table list on each call, without caching.
            tables = connection.GetSchema("tables")


            ' Stops at the first row whose TABLE_NAME equals the given name.
            For rowCount As Integer = 0 To tables.Rows.Count - 1
                If tables.Rows(rowCount).Item("TABLE_NAME") = tablename Then
                    ' Table found
                    ok = True
                    Exit For
                End If
            Next

            CloseConnection()

        Catch exc As Exception
            ok = False
        End Try

        Return ok
    End Function

    Public Function AddQuery(ByVal queryname As String, ByVal sql As String) As Boolean

        Dim ok As Boolean = True

        Try
            OpenConnection()
            ' The query text is placed into the statement as given, so it must be valid SQL on its
            ' own.
            Dim mySql As String = String.Format("CREATE VIEW [{0}] AS {1} ", queryname, sql)
            PrepareSelect(mySql)
            ExecuteSelect()
            FinishSelect()
            CloseConnection()
        Catch exc As Exception
            ok = False
            AbortSelect()
            CloseConnection()
        End Try

        Return ok

    End Function

    Public Function ChangeQuery(ByVal queryname As String, ByVal sql As String) As Boolean

        Dim ok As Boolean = True

        Try
            OpenConnection()
            ' Same pattern as AddQuery, replacing an existing view's definition.
            Dim mySql As String = String.Format("ALTER VIEW [{0}] AS {1} ", queryname, sql)
            PrepareSelect(mySql)
            ExecuteSelect()
            FinishSelect()
            CloseConnection()
        Catch exc As Exception
            ok = False
            AbortSelect()
            CloseConnection()
        End Try

        Return ok

    End Function

    Public Function RemoveQuery(ByVal queryname As String) As Boolean

        Dim ok As Boolean = True

        Try
            OpenConnection()
            ' Same pattern as AddQuery, removing the named view.
            Dim mySql As String = String.Format("DROP VIEW [{0}] ", queryname)
            PrepareSelect(mySql)
            ExecuteSelect()
            FinishSelect()
            CloseConnection()
        Catch exc As Exception
            ok = False
            AbortSelect()
            CloseConnection()
        End Try

        Return ok

    End Function

    ''' <summary>
    '''   Add a new table to the database.
    ''' </summary>
    ''' <param name="tablename">The table name.</param>
    ''' <param name="columns">The column(s) to add.</param>
    ''' <returns>TRUE if it succeeded, FALSE if not.</returns>
    Public Function AddTable(ByVal tablename As String, ByVal columns As String) As Boolean
        Dim ok As Boolean = True

        Try
            ' An existing table is left unchanged and reported as success.
            If Not ExistTable(tablename) Then
                OpenConnection()
                ' columns is raw definition text; "id COUNTER, name TEXT(50)" gives "CREATE TABLE
                ' t (id COUNTER, name TEXT(50));".
                PrepareSelect(String.Format("CREATE TABLE {0} ({1});", tablename, columns))
                ExecuteSelect()
                FinishSelect()
                CloseConnection()
            End If

        Catch exc As Exception
            ok = False
            AbortSelect()
            CloseConnection()
        End Try
        Return ok
    End Function

    ''' <summary>
    '''   Add a new table to the database.
    ''' </summary>
    ''' <param name="tablename">The table name.</param>
    ''' <param name="columns">The column(s) to add.</param>
    ''' <returns>TRUE if it succeeded, FALSE if not.</returns>
    Public Function AddTable(ByVal tablename As String, ByVal columns() As ADOX.Column) _
            As Boolean
        Dim ok As Boolean = True

        ' An existing table counts as success; otherwise creation goes to CDbAdoxSession with the
        ' ADOX column objects.
        If ExistTable(tablename) Then
            Return True
        Else
            Dim adoxSession As CDbAdoxSession = _
                 New CDbAdoxSession(connection.ConnectionString)

            ok = adoxSession.AddTable(tablename, columns)
        End If
        Return ok
    End Function

    ''' <summary>
    '''   Renames an existing table.
    ''' </summary>
    ''' <param name="oldTablename">The old table name.</param>
    ''' <param name="newTablename">The new table name.</param>
    ''' <returns>TRUE if it succeeded, FALSE if not.</returns>
    Public Function RenameTable(ByVal oldTablename As Object, ByVal newTablename As Object) _
            As Boolean
        Dim ok As Boolean = True

        ' A missing source table counts as success without any rename.
        If Not ExistTable(oldTablename) Then
            Return True
        Else
            Dim adoxSession As CDbAdoxSession = _
               New CDbAdoxSession(connection.ConnectionString)
            ok = adoxSession.RenameTable(oldTablename, newTablename)
        End If

        Return ok
    End Function

    ''' <summary>
    '''   Renames an existing column in a database table.
    ''' </summary>
    ''' <param name="tablename">The table name.</param>
    ''' <param name="oldColumnName">The old column name.</param>
    ''' <param name="newColumnName">The new column name.</param>
    ''' <returns>TRUE if the column was renamed, FALSE if not.</returns>
    Public Function RenameColumn(ByVal tablename As String, _
        ByVal oldColumnName As String, ByVal newColumnName As String) _
        As Boolean

        Dim ok As Boolean = True

        ' Only the table is checked; whether the old column exists is left to CDbAdoxSession.
        If Not ExistTable(tablename) Then
            Return True
        Else
            Dim adoxSession As CDbAdoxSession = _
                New CDbAdoxSession(connection.ConnectionString)

            ok = adoxSession.RenameColumn(tablename, oldColumnName, newColumnName)
        End If

        Return ok
    End Function

    '''<summary>
    ''' This function changes the type of a table column
    ''' </summary>
    ''' <param name="tablename">The table name.</param>
    ''' <param name="columnname">The column name.</param>
    ''' <param name="typ"> the dbtype</param>
    ''' <returns>TRUE if the column type was changed</returns>

    Public Function ChangeColumnType(ByVal tablename As String, _
       ByVal columnname As String, ByVal typ As DbType, Optional ByVal size As String = "") As Object

        Dim ok As Boolean = True
        Try

            If ExistTableColumn(tablename, columnname) Then
                OpenConnection()
                ' For ("t", "price", DbType.Double) with no size this yields "ALTER TABLE t ALTER
                ' COLUMN price DOUBLE " with a trailing space. The result is a Boolean returned as
                ' Object.
                PrepareSelect(String.Format("ALTER TABLE {0} ALTER COLUMN {1} {2} {3}", tablename, columnname, GetTableColName(typ), size))
                ExecuteSelect()
                FinishSelect()
                CloseConnection()
            End If
        Catch exc As Exception
            ok = False
            ' Rollback performs the same rollback and close steps as AbortSelect, and the extra
            ' CloseConnection then brings the outer open level back down.
            Rollback()
            CloseConnection()
        End Try


        Return ok
    End Function

    ''' <summary>
    '''   Deletes an existing table.
    ''' </summary>
    ''' <param name="tablename">The table name.</param>
    ''' <returns>TRUE if the table was dropped, FALSE if not.</returns>
    Public Function DeleteTable(ByVal tablename As String) As Boolean

        Dim ok As Boolean = True
        Try

            If ExistTable(tablename) Then
                OpenConnection()
                ' The name is appended directly after DROP TABLE.
                PrepareSelect("DROP TABLE " & tablename)
                ExecuteSelect()
                FinishSelect()
                CloseConnection()
            End If
        Catch exc As Exception
            AbortSelect()
            CloseConnection()
            ok = False
        End Try

        Return ok
    End Function
#End Region

#Region "Tuple Classes"

    ''' <summary>
    ''' Pairs a field name with its DbType so that parameters for that field can be built from any
    ''' value.
    ''' </summary>
    Public Class CFieldTupel
        Public field As String

        Public fieldType As DbType
        Private param As OleDbParameter

        Public Sub New(ByVal _field As String, ByVal _fieldtype As DbType)
            field = _field
            fieldType = _fieldtype
        End Sub

        ''' <summary>
        ''' Each call replaces the stored param with a new input, nullable parameter named after the
        ''' field and returns that new one.
        ''' </summary>
        Public Function GetParamOfField(ByVal content As Object) As OleDbParameter
            param = New OleDbParameter(field, content)
            param.DbType = fieldType
            param.Direction = ParameterDirection.Input
            param.IsNullable = True

            Return param

        End Function

        ''' <summary>
        ''' Builds a parameter into the param field, replacing the previous one; nothing is added to
        ''' any command or list.
        ''' </summary>
        Private Sub AddParam(ByVal name As String, ByVal content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional ByVal nullable As Boolean = True)
            param = New OleDbParameter(name, content)
            param.DbType = mytype
            param.SourceVersion = version
            If providertype <> OleDbType.Error Then
                param.OleDbType = providertype
            End If
            param.Direction = direction
            param.IsNullable = nullable
        End Sub

    End Class

    ''' <summary>
    ''' Holds a where-clause text together with the parameters for its placeholders, kept in the
    ''' order they were added.
    ''' </summary>
    Public Class CWhereTupel
        Private param As OleDbParameter

        Dim _where As String

        ''' <summary>
        ''' The auto-property's hidden backing field _paramL is what the constructors assign, since
        ''' the property itself is ReadOnly.
        ''' </summary>
        Public ReadOnly Property paramL As List(Of OleDbParameter)

        Public Property where() As String
            Get
                Return _where
            End Get
            Set(ByVal Value As String)
                _where = Value
            End Set
        End Property

        Public Sub New(ByVal _where As String, ByVal name As String, ByVal content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional ByVal nullable As Boolean = True)
            _paramL = New List(Of OleDbParameter)
            ' Inside these constructors _where names the parameter, so the value reaches the field
            ' through the where property.
            where = _where
            AddParam(name, content, mytype, version, providertype, direction, nullable)
        End Sub

        Public Sub New(ByVal _where As String)
            _paramL = New List(Of OleDbParameter)
            where = _where
            param = Nothing
        End Sub

        ''' <summary>
        ''' Appends rather than replaces, so a clause with several placeholders gets one call per
        ''' placeholder, in positional order.
        ''' </summary>
        Friend Sub AddParam(ByVal name As String, ByVal content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional ByVal nullable As Boolean = True)
            param = New OleDbParameter(name, content)
            param.DbType = mytype
            param.SourceVersion = version
            If providertype <> OleDbType.Error Then
                param.OleDbType = providertype
            End If
            param.Direction = direction
            param.IsNullable = nullable
            paramL.Add(param)
        End Sub


    End Class

#End Region

End Class
