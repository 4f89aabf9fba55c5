Imports System.Data.OleDb

''' <summary>
''' Base for data objects that share one OLE DB connection and transaction. Opens and closes are
''' counted in _nestedCount. Inner calls made while a select is prepared reuse the open connection
''' and leave closing to the outermost caller.
''' </summary>
Public MustInherit Class CDbObjectGeneric
    Protected _conn As OleDbConnection
    Protected _trans As OleDbTransaction
    Protected _mySQL As String
    Protected _cmd As OleDbCommand
    Protected _rd As OleDbDataReader
    ''' <summary>
    ''' False means the last OpenConnection opened the connection itself; True means it was already
    ''' open.
    ''' </summary>
    Protected _is_open As Boolean
    ''' <summary>
    ''' False means BeginTransaction here started the transaction. True means it was assigned from
    ''' outside, marked by LeaveTransactionOpen, or the property was last set, even to Nothing.
    ''' </summary>
    Protected _has_trans As Boolean
    ''' <summary>
    ''' Depth of OpenConnection/CloseConnection pairs; EndNested keeps it from going below 0.
    ''' </summary>
    Protected _nestedCount As Integer

    Public Overridable Property connection() As OleDbConnection
        Get
            connection = _conn
        End Get
        Set(ByVal Value As OleDbConnection)
            ' Value must not be Nothing, since its State is read next. A connection handed in
            ' already open is marked as not opened here.
            _conn = Value
            If (_conn.State = ConnectionState.Open) Then
                _is_open = True
            End If
        End Set
    End Property

    Public Overridable Property transaction() As OleDbTransaction
        Get
            transaction = _trans
        End Get
        Set(ByVal Value As OleDbTransaction)
            ' Every assignment sets the flag, including Nothing after a commit or rollback.
            ' RollbackTransaction then does nothing until BeginTransaction starts a new
            ' transaction.
            _trans = Value
            _has_trans = True
        End Set
    End Property
    Public Property mySQL() As String
        Get
            Return _mySQL
        End Get
        Set(value As String)
            _mySQL = value
        End Set
    End Property
    Public Property cmd() As OleDbCommand
        Get
            Return _cmd
        End Get
        Set(value As OleDbCommand)
            _cmd = value
        End Set
    End Property

    Public Property dataReader() As OleDbDataReader
        Get
            Return _rd
        End Get
        Set(value As OleDbDataReader)
            _rd = value
        End Set
    End Property


    ''' <summary>
    ''' Assigning through the transaction property sets _has_trans to True, so the flag is reset
    ''' right after. False marks a transaction this object began itself. An existing transaction is
    ''' reused, which puts a nested PrepareSelect inside the outer one.
    ''' </summary>
    Protected Sub BeginTransaction()
        If (Me.transaction Is Nothing) Then
            Me.transaction = connection.BeginTransaction()
            ' Undoes the flag set by the property: this transaction belongs to this object.
            _has_trans = False
        End If
    End Sub

    ''' <summary>
    ''' Commits a transaction of this object's own at any depth, or any transaction at depth 0. A
    ''' current transaction must exist. FinishSelect calls this before CloseConnection, so there the
    ''' depth is at least 1 and only ownership decides.
    ''' </summary>
    Protected Sub CommitTransaction()
        If _nestedCount = 0 Or Not _has_trans Then
            Me.transaction.Commit()
            Me.transaction = Nothing
        End If
    End Sub

    Protected Sub RollbackTransaction()
        ' A transaction assigned from outside is left to its owner to roll back.
        If Not _has_trans Then
            If Not (Me.transaction Is Nothing) Then
                Me.transaction.Rollback()
                Me.transaction = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each call must be paired with CloseConnection, because the depth rises whether or not the
    ''' connection was opened here.
    ''' </summary>
    Protected Overridable Sub OpenConnection()
        If connection.State <> ConnectionState.Open Then
            connection.Open()
            _is_open = False
        Else
            _is_open = True
        End If
        Me.Nested()
    End Sub

    Protected Overridable Sub CloseConnection()
        ' Closes at the outermost level or when this object opened the connection. PrepareSelect
        ' opens it at depth 1; a nested GetTableColType finds it open at depth 2, so its close
        ' only lowers the depth to 1. FinishSelect then closes at depth 1.
        If _nestedCount = 1 Or Not _is_open Then
            If connection.State = ConnectionState.Open Then
                connection.Close()
            End If
        End If
        Me.EndNested()
    End Sub

    Public Function Nested() As Integer
        If _nestedCount >= 0 Then _nestedCount += 1
        Return _nestedCount
    End Function

    Public Function EndNested() As Integer
        If _nestedCount > 0 Then _nestedCount -= 1
        Return _nestedCount
    End Function

    ''' <summary>
    ''' Treats the current transaction as external. FinishSelect then commits it only at depth 0,
    ''' and RollbackTransaction skips it.
    ''' </summary>
    Protected Sub LeaveTransactionOpen()
        _has_trans = True
    End Sub

    ''' <summary>
    ''' Treats the current transaction as this object's own again, so the next commit or rollback
    ''' ends it.
    ''' </summary>
    Protected Sub TransactionCanBeClosed()
        _has_trans = False
    End Sub

    ''' <summary>
    ''' Lets the next CloseConnection close regardless of depth, until the next OpenConnection
    ''' overwrites the flag.
    ''' </summary>
    Protected Sub ConnectionCanBeClosed()
        _is_open = False
    End Sub

    ''' <summary>
    ''' returns the max id. is synonym for calling GetMaxIntOfColumn with default column "id"
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <returns>max id</returns>
    ''' <remarks>obsolete! do not use</remarks>
    Protected Function GetMaxId(ByVal tablename As String) As Integer
        Return GetMaxIntOfColumn(tablename, "id")
    End Function

    ''' <summary>
    ''' Reads the last identity generated on this connection. It has to run after the INSERT and
    ''' before FinishSelect closes the connection. Any failure, including a result that cannot be
    ''' converted, yields 0.
    ''' </summary>
    Protected Function GetId() As Integer
        Dim result As Integer = 0
        Try
            Using cmd As New OleDbCommand("SELECT @@IDENTITY", connection, transaction)
                result = Fix(cmd.ExecuteScalar())
            End Using

        Catch ex As Exception
            result = 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' use this function to return the maximum of a column, the column doesn't need to be numerical.
    ''' the use of this column is recommended, alternatively you can also use GetId, but this function here is cross platform safe
    ''' </summary>
    ''' <param name="tablename">table to query</param>
    ''' <param name="columnName">column to get the maximum of</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetMaxIntOfColumn(ByVal tablename As String, columnName As String) As Integer
        Dim maxId As Object = 0
        ' This is decided before PrepareSelect begins a transaction. Only a call that found none
        ' finishes the select; inside an outer select, the commit and close are left to that
        ' caller.
        Dim finish As Boolean = transaction Is Nothing
        Dim outerCmd As OleDbCommand = cmd
        Dim outerReader As OleDbDataReader = dataReader
        PrepareSelect("SELECT Max(" & columnName & ") as maxi FROM " & tablename)
        If ExecuteSelect() Then
            Read()
            maxId = Value("maxi")
            ' Max over an empty table gives NULL, which is returned as 0.
            If maxId Is DBNull.Value Then maxId = 0
        End If
        If finish Then
            FinishSelect()
        Else
            ' Only this call's reader, command and depth level are undone, and the outer select
            ' gets its own command and reader back.
            dataReader.Close()
            cmd.Dispose()
            EndNested()
            cmd = outerCmd
            dataReader = outerReader
        End If
        Return maxId
    End Function


    ''' <summary>
    ''' this is used to prepare a select
    ''' it opens the connection so be sure to pass a finally argument in a try
    ''' the connection remains open until FinishSelect() or AbortSelect() is called!!!
    ''' </summary>
    ''' <param name="sql">mySQL is actually assigned to the requested sql</param>
    ''' <returns>True for success, False for any problem like lost connection</returns>
    Protected Overridable Function PrepareSelect(ByVal sql As String) As Boolean
        ' Table and column names go into the SQL text as given; only values added with AddParam
        ' are bound.
        Me.mySQL = sql
        Dim ret As Boolean = True
        OpenConnection()
        If connection.State = ConnectionState.Closed Or _
           connection.State = ConnectionState.Broken Then
            ret = False
        Else
            BeginTransaction()
            ' A new command replaces cmd on each call; parameters must be added after this.
            cmd = New OleDbCommand(mySQL, connection, transaction)
            cmd.Parameters.Clear()
        End If
        Return ret
    End Function

    Protected Sub clearParameters()
        cmd.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' executes select and manages the return value
    ''' </summary>
    ''' <returns>false if something goes wrong, or if no rows are returned true otherwise</returns>
    Protected Function ExecuteSelect() As Boolean
        Dim ret As Boolean
        ' The words are checked in this order, case-sensitively, anywhere in the text. Any text
        ' containing UPDATE, INSERT or DELETE runs as an action query, with no reader, and returns
        ' False. Text with none of the four words is not run and returns False.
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
            dataReader = cmd.ExecuteReader()
            ' True only when at least one row came back. The reader stays open until FinishSelect.
            ret = dataReader.HasRows
        End If
        Return ret
    End Function

    ''' <summary>
    ''' returns the number of rows returned by a given select or action query
    ''' </summary>
    ''' <returns></returns>
    Protected Function DataRowCount() As Integer
        ' Runs the prepared command and reads to the end. The connection and transaction stay open
        ' until FinishSelect.
        Dim count As Integer = 0
        If (ExecuteSelect()) Then
            While Read()
                count += 1
            End While
        End If
        If dataReader IsNot Nothing Then dataReader.Close()
        Return count
    End Function

    ''' <summary>
    ''' finishes select and adds the current transaction. transaction must end somewhen!!
    ''' </summary>
    Protected Sub FinishSelect()
        If Not (dataReader Is Nothing) Then
            dataReader.Close()
            dataReader = Nothing
        End If
        ' On a connection that is no longer open, nothing is committed and the depth is not
        ' lowered.
        If Me.connection.State = ConnectionState.Open Then
            CommitTransaction()
            CloseConnection()
        End If
        If Not (Me.cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
    End Sub

    ''' <summary>
    ''' aborts select and rolls back transaction
    ''' </summary>
    Protected Sub AbortSelect()
        ' Rolls back only a transaction of this object's own, then lowers the depth. Unlike
        ' FinishSelect, it leaves the reader and cmd as they are.
        RollbackTransaction()
        CloseConnection()
    End Sub

    ''' <summary>
    ''' forwards the reader into the selected table and returns if something has changed
    ''' </summary>
    ''' <returns>False if there is no more data</returns>
    Protected Function Read() As Boolean
        Return dataReader.Read()
    End Function

    ''' <summary>
    ''' Access a column of the datareader, use only in case of unique column names in the select
    ''' </summary>
    ''' <param name="colName">name of the value to be read</param>
    Protected Function Value(colName As String) As Object
        Return dataReader.Item(colName)
    End Function

    ''' <summary>
    ''' Access a column of the datareader, use only in case of unique column names in the select
    ''' if colName is empty, it deploys the default value of the type given as parameter
    ''' </summary>
    ''' <param name="colName">name of the value to be read</param>
    ''' <param name="type">datatype of the value, currently know by the backend</param>
    ''' <returns>data from the column or the default value assigned to the DbType</returns>
    ''' <remarks>use it only if you are sure, that the db's type and the type given to the function are consistent</remarks>
    Protected Function Value(colName As String, type As String) As Object
        Dim buffer As Object = dataReader.Item(colName)

        ' Type names are compared exactly and case-sensitively; any other name, such as "int",
        ' returns DBNull unchanged. Date types give Nothing.
        If Convert.DBNull.Equals(buffer) Then
            Select Case type
                'sorted by size, smallest to greatest
                Case "String", "AnsiString"
                    buffer = ""
                Case "Integer", "Byte", "Int16", "Int32"
                    buffer = 0
                Case "Decimal", "Currency", "Single", "Double"
                    buffer = 0.0
                Case "Boolean"
                    buffer = False
                Case "Date", "Time", "DateTime"
                    buffer = Nothing
            End Select
        End If
        Return buffer
    End Function


    ''' <summary>
    ''' Access a column of the datareader, use only in case of unique column names in the select
    ''' if colName is empty, it delivers a default value matching to the type given as parameter
    ''' </summary>
    ''' <param name="colName">name of the value to be read</param>
    ''' <param name="type">datatype of the value</param>
    ''' <returns>data from the column or the default value assigned to the DbType</returns>
    ''' <remarks>use it only if you are sure, that the db's type and the type given to the function are consistent</remarks>
    Protected Function Value(colName As String, type As DbType) As Object
        Dim buffer As Object = dataReader.Item(colName)
        If Convert.DBNull.Equals(buffer) Then
            ' Only the listed DbTypes get a default; String, Byte and all others return DBNull
            ' unchanged.
            Select Case type
                Case DbType.AnsiString
                    buffer = ""
                Case DbType.Int16, DbType.Int32, DbType.Int64
                    buffer = 0
                Case DbType.Currency, DbType.Decimal, DbType.Double, DbType.Single
                    buffer = 0.0
                Case DbType.Boolean
                    buffer = False
                Case DbType.Date, DbType.DateTime, DbType.Time
                    buffer = Nothing
            End Select
        End If
        Return buffer
    End Function

    ''' <summary>
    ''' Maps a .NET type name, as from GetType.Name, to a DbType. An unknown name falls back to
    ''' AnsiString and is printed to the debug output.
    ''' </summary>
    Protected Function getDbType(ByVal type As String) As DbType
        Dim result As DbType = DbType.AnsiString
        Select Case type
            Case "String"
                result = DbType.AnsiString
            Case "Integer", "Int32"
                result = DbType.Int32
            Case "Int16"
                result = DbType.Int16
            Case "Byte"
                result = DbType.Byte
            Case "Boolean"
                result = DbType.Boolean
            Case "DateTime"
                result = DbType.DateTime
            Case "Single"
                result = DbType.Single
            Case "Double"
                result = DbType.Double
            Case "Decimal"
                result = DbType.Decimal
            Case Else
                Debug.Print("unknwon dbtype: " & type)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' produces an parameter and adds it to the current statement
    ''' </summary>
    ''' <param name="name">name of the param, must match the text in the mySQL</param>
    ''' <param name="content">content to be bound to the select</param>
    ''' <param name="mytype">content-type: Use OleDbType if there is no alternative</param>
    ''' <param name="version">source version, mainly there is the current version</param>
    ''' <param name="providertype">preferred provider-type, if OleDbType.Error (empty) the system calculates its type about the given mytype</param>
    ''' <param name="direction">specifies whether input or output or  both should take place</param>
    ''' <param name="nullable">whether the value can be set to Nothing</param>
    ''' <returns>returns the now created parameter so you can perform additional operations on it</returns>
    Protected Function AddParam(ByVal name As String, content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional nullable As Boolean = True) As OleDbParameter
        ' The name is only a label; parameters must be added in placeholder order.
        Dim param As New OleDbParameter(name, content)
        param.DbType = mytype
        param.SourceVersion = version
        ' OleDbType.Error means "not given". Setting OleDbType overrides the type derived from
        ' DbType.
        If providertype <> OleDbType.Error Then param.OleDbType = providertype
        param.Direction = direction
        param.IsNullable = nullable
        cmd.Parameters.Add(param)
        Return param
    End Function

    ''' <summary>
    ''' add an already existant parameter
    ''' </summary>
    ''' <param name="p">parameter to add</param>
    Protected Sub AddParam(p As OleDbParameter)
        cmd.Parameters.Add(p)
    End Sub

    ''' <summary>
    ''' produces an parameter and returns it
    ''' </summary>
    ''' <param name="name">name of the param, must match the text in the mySQL</param>
    ''' <param name="content">content to be bound to the select</param>
    ''' <param name="mytype">content-type: Use OleDbType if there is no alternative</param>
    ''' <param name="version">source version, mainly there is the current version</param>
    ''' <param name="providertype">preferred provider-type, if OleDbType.Error (empty) the system calculates its type about the given mytype</param>
    ''' <param name="direction">specifies whether input or output or  both should take place</param>
    ''' <param name="nullable">whether the value can be set to Nothing</param>
    ''' <returns>returns the now created parameter so you can perform additional operations on it</returns>
    Protected Function GetParam(ByVal name As String, content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional nullable As Boolean = True) As OleDbParameter
        ' Builds the parameter like AddParam but does not add it to cmd.
        Dim param As New OleDbParameter(name, content)
        param.DbType = mytype
        param.SourceVersion = version
        If providertype <> OleDbType.Error Then param.OleDbType = providertype
        param.Direction = direction
        param.IsNullable = nullable

        Return param
    End Function
    ''' <summary>
    ''' Any error is rolled back and swallowed; the caller cannot tell whether the update ran.
    ''' </summary>
    Protected Sub UpdateValueByName(ByVal table As String, ByVal id As Integer, ByVal colNameOfId As String, ByVal colName As String, ByVal myValue As Object)
        Try
            ' The type is looked up before PrepareSelect, so the schema query opens and closes the
            ' connection on its own.
            Dim tt As DbType = Me.GetTableColType(table, colName)
            Me.PrepareSelect("UPDATE [" & table & "] SET " & colName & "=@p1 WHERE " & colNameOfId & "=@p2")
            ' A missing date is sent as DBNull so the column is set to NULL.
            If tt = DbType.DateTime AndAlso myValue Is Nothing Then
                AddParam("p1", Convert.DBNull, tt)
            Else
                AddParam("p1", myValue, tt, , OleDbType.Error, ParameterDirection.Input, True)
            End If
            AddParam("p2", id, DbType.Int32, , OleDbType.Error, ParameterDirection.Input, True)
            ExecuteSelect()
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when no row matches or on any error.
    ''' </summary>
    Protected Function GetColumnByName(ByVal table As String, ByVal id As Integer, ByVal colNameOfId As String, ByVal colName As String) As Object
        Dim buffer As Object = Nothing
        Try
            Dim tt As DbType = Me.GetTableColType(table, colName)
            Me.PrepareSelect("SELECT * FROM " & table & " WHERE " & colNameOfId & "=@p1")
            AddParam("p1", id, DbType.Int32, , OleDbType.Error, ParameterDirection.Input, True)
            If ExecuteSelect() AndAlso Me.Read() Then

                buffer = Me.Value(colName, tt)
            End If
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
        End Try
        Return buffer
    End Function


    ''' <summary>
    ''' Column names come in schema order. Opening goes through the depth count, so this may run
    ''' inside a prepared select.
    ''' </summary>
    Protected Function GetTableCols(ByVal tableName As String) As List(Of String)
        Dim results As New List(Of String)
        ' The Columns schema takes four restrictions: catalog, schema, table, column. Only the
        ' table, index 2, is set.
        Dim restr(3) As String
        restr(2) = tableName
        Me.OpenConnection()
        Dim schema As DataTable = Me.connection.GetSchema("columns", restr)
        Dim column As DataColumn = schema.Columns("COLUMN_NAME")
        Dim tab As DataTable = column.Table
        Dim buffer As String
        For i As Integer = 0 To tab.Rows.Count - 1
            buffer = tab.Rows(i).Item("COLUMN_NAME")
            results.Add(buffer)
        Next
        tab = Nothing
        Me.CloseConnection()
        Return results

    End Function

    ''' <summary>
    ''' determines the type of a given column in a table
    ''' </summary>
    ''' <param name="tablename">name of the table</param>
    ''' <param name="colname">name of the column</param>
    ''' <returns>dbtype of the given column. default is AnsiString</returns>
    ''' <remarks>do not depend on the returned places, just use out of the sub</remarks>
    Protected Function GetTableColType(ByVal tablename As String, ByVal colname As String) As DbType
        ' The result starts at the DbType default, AnsiString. It stays so when the column is
        ' missing or its DATA_TYPE code is not listed below.
        Dim result As DbType
        Dim restr(3) As String
        restr(2) = tablename
        Me.OpenConnection()
        Dim schema As DataTable = Me.connection.GetSchema("columns", restr)
        Dim column As DataColumn = schema.Columns("COLUMN_NAME")
        Dim tab As DataTable = column.Table
        For i As Integer = 0 To tab.Rows.Count - 1
            ' Names are compared case-sensitively. The first row with the name ends the search,
            ' even for an unlisted code.
            If (CStr(tab.Rows(i).Item("COLUMN_NAME")) = colname) Then
                Select Case tab.Rows(i).Item("DATA_TYPE")
                    Case OleDbType.SmallInt
                        result = DbType.Int16
                        Exit For
                    Case OleDbType.Integer
                        result = DbType.Int32
                        Exit For
                    Case OleDbType.Date
                        result = DbType.DateTime
                        Exit For
                    Case OleDbType.Boolean
                        result = DbType.Boolean
                        Exit For
                    Case OleDbType.UnsignedTinyInt
                        result = DbType.Byte
                        Exit For
                    Case OleDbType.WChar
                        result = DbType.AnsiString
                        Exit For
                    Case Else
                        Exit For
                End Select
            End If
        Next
        tab = Nothing
        Me.CloseConnection()
        Return result
    End Function

    Friend Sub UpdateGeneric(ByVal idMaster As Integer, ByVal row As DataRowView, tableName As String)
        Dim cols As List(Of String) = Me.GetTableCols(tableName)

        Try
            ' For columns id, name, price the text becomes "UPDATE [t] SET name=@p1, price=@p2
            ' WHERE id=@p3". The match on "id" is case-sensitive, so a key column named otherwise
            ' lands in the SET list.
            Dim sql As String = "UPDATE [" & tableName & "] SET "
            Dim counter As Integer = 1
            For Each s As String In cols
                If s = "id" Then Continue For
                If counter > 1 Then sql &= ", "
                sql &= s & "=@p" & counter.ToString
                counter += 1
            Next
            sql &= " WHERE id=@p" & counter.ToString
            Me.PrepareSelect(sql)
            counter = 1
            ' This loop must skip "id" and keep the same order as the loop above. OLE DB binds
            ' parameters by position, not by the names given here.
            For Each s As String In cols
                If s = "id" Then Continue For
                ' NULL carries no .NET type, so the type comes from the schema. This nested lookup
                ' runs on the already open connection.
                If row(s).Equals(Convert.DBNull) Then
                    AddParam(s, row(s), Me.GetTableColType(tableName, s))
                Else
                    AddParam(s, row(s), getDbType(row(s).GetType.Name))
                End If


            Next
            AddParam("id", idMaster, DbType.Int32)
            ExecuteSelect()
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
            ' After the rollback, the error is passed on; only the message text of the cause is
            ' kept.
            Throw New Exception("Der Datensatz konnte nicht gespeichert werden." & vbCr & vbCr & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' returns a list with the lookups of an easy lookup table from table,
    ''' f.E. tables with id and a bezeichnung column should use this function
    ''' </summary>
    ''' <param name="table">table name to request</param>
    ''' <param name="idColName">id column name, normally "id"</param>
    ''' <param name="descriptionColName">column name for the description, normally "bezeichnung"</param>
    ''' <param name="orderByColName">"bezeichnung", "id" or something else </param>
    ''' <returns>list of CLookup</returns>
    ''' <remarks>the columns are automatically of type string</remarks>
    Public Function GetLookupList(ByVal table As String, ByVal idColName As String, ByVal descriptionColName As String, Optional ByVal orderByColName As String = "") As List(Of CLookup)
        ' Stays Nothing when the query returns no rows, so callers must handle Nothing as well as
        ' an empty list. On error, a list already started is returned empty.
        Dim res As List(Of CLookup) = Nothing
        Dim item As CLookup = Nothing
        Try
            If (orderByColName = "") Then orderByColName = idColName
            Me.PrepareSelect(String.Format("SELECT * FROM {0} ORDER BY {1}", table, orderByColName))
            If ExecuteSelect() Then
                res = New List(Of CLookup)
                While Me.Read()
                    ' "int" is not among the names Value maps, so a NULL id is passed on as
                    ' DBNull.
                    item = New CLookup(Value(idColName, "int"), Value(descriptionColName, "String"))
                    res.Add(item)
                End While
            End If
            Me.FinishSelect()

        Catch ex As Exception
            If (res IsNot Nothing) Then res.Clear()
            Me.AbortSelect()
        End Try
        Return res
    End Function

    Friend Function GetLookupWithBez(table As String) As List(Of CLookup)
        Return GetLookupList(table, "id", "bezeichnung")
    End Function

    Friend Function GetLookup(table As String, id As Integer) As String
        Return GetLookup(table, id, "bezeichnung")
    End Function

    Public Function GetLookup(table As String, id As Integer, descriptionColName As String) As String
        Dim res As String = ""
        Try
            Me.PrepareSelect(String.Format("SELECT * FROM {0} WHERE id=@p1", table))
            AddParam("id", id, DbType.Int32)
            If ExecuteSelect() AndAlso Read() Then
                res = Value(descriptionColName, "String")
            End If

            Me.FinishSelect()

        Catch ex As Exception

            Me.AbortSelect()
        End Try
        Return res
    End Function

    Public Function GetLookup(table As String, searchCol As String, id As String, searchColType As DbType, descriptionColName As String) As String
        Dim res As String = ""
        Try
            Me.PrepareSelect(String.Format("SELECT * FROM {0} WHERE {1}=@p1", table, searchCol))
            AddParam(searchCol, id, searchColType)
            If ExecuteSelect() AndAlso Read() Then
                res = Value(descriptionColName, "String")
            End If

            Me.FinishSelect()

        Catch ex As Exception

            Me.AbortSelect()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the new identity, or 0 on any error.
    ''' </summary>
    Friend Function AddNewLookup(table As String, value As String, Optional descriptionColName As String = "bezeichnung") As Integer
        Dim ret As Integer = 0
        Try
            Me.PrepareSelect(String.Format("INSERT INTO [{0}] ({1}) VALUES (@p1)", table, descriptionColName))
            AddParam(descriptionColName, value, DbType.AnsiString)
            ExecuteSelect()
            ' Runs before FinishSelect, while the insert's connection and transaction are still
            ' open.
            ret = Me.GetId
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns id whether or not a row matched; 0 only after an exception.
    ''' </summary>
    Friend Function UpdateLookup(table As String, id As Integer, value As String, Optional descriptionColName As String = "bezeichnung") As Integer
        Dim ret As Integer = 0
        Try
            Me.PrepareSelect(String.Format("UPDATE [{0}] SET {1}=@p1 WHERE id=@p2", table, descriptionColName))
            AddParam("bezeichnung", value, DbType.AnsiString)
            AddParam("id", id, DbType.Int32)
            ExecuteSelect()
            ret = id
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' updates a given lookup record and returns its id or with generated id, also works with lookups having more columns
    ''' </summary>
    ''' <param name="table">name of the lookup table</param>
    ''' <param name="lookup">lookup record to write</param>
    ''' <param name="descriptionColName">name of the description column</param>
    ''' <returns>0 in case of error or record id of the lookup record</returns>
    ''' <remarks></remarks>
    Friend Function UpdateLookup(table As String, ByRef lookup As CLookupExtended, Optional descriptionColName As String = "bezeichnung") As Integer
        Dim ret As Integer = 0
        Try
            ' @p1, @p2, @p3 and @p99 are filled in the order of the AddParam calls below; the
            ' numbers themselves do not matter.
            Me.PrepareSelect(String.Format("UPDATE [{0}] SET {1}=@p1, {2}=@p2, {3}=@p3 WHERE id=@p99", table, descriptionColName, "externallyManaged", "visible"))
            AddParam("bezeichnung", lookup.description, DbType.AnsiString)
            AddParam("externallyManaged", lookup.ExternallyManaged, DbType.Boolean)
            AddParam("visible", lookup.Visible, DbType.Boolean)
            AddParam("id", lookup.id, DbType.Int32)
            ExecuteSelect()
            ret = lookup.id
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Errors are swallowed; an id with no row deletes nothing.
    ''' </summary>
    Friend Sub RemoveLookup(table As String, id As Integer)
        Try
            Me.PrepareSelect(String.Format("DELETE FROM [{0}] WHERE id=@p1", table))
            AddParam("id", id, DbType.Int32)
            ExecuteSelect()
            Me.FinishSelect()

        Catch ex As Exception
            Me.AbortSelect()
        End Try
    End Sub
    ''' <summary>
    ''' Pairs a column name with its DbType, to build input parameters for that column.
    ''' </summary>
    Public Class CFieldTupel
        Public field As String
        Public fieldType As DbType
        Private param As OleDbParameter

        Public Sub New(_field As String, _fieldtype As DbType)
            field = _field
            fieldType = _fieldtype
        End Sub

        ''' <summary>
        ''' Returns a new parameter on each call, named after the field; the last one is also kept
        ''' in param.
        ''' </summary>
        Public Function GetParamOfField(content As Object) As OleDbParameter
            param = New OleDbParameter(Me.field, content)
            param.DbType = fieldType
            param.Direction = ParameterDirection.Input
            param.IsNullable = True
            Return param
        End Function

        ''' <summary>
        ''' produces an parameter
        ''' </summary>
        ''' <param name="name">name of the param, must match the text in the mySQL</param>
        ''' <param name="content">content to be bound to the select</param>
        ''' <param name="mytype">content-type: Use OleDbType if there is no alternative</param>
        ''' <param name="version">source version, mainly there is the current version</param>
        ''' <param name="providertype">preferred provider-type, if OleDbType.Error (empty) the system calculates its type about the given mytype</param>
        ''' <param name="direction">specifies whether input or output or  both should take place</param>
        ''' <param name="nullable">whether the value can be set to Nothing</param>
        Private Sub AddParam(ByVal name As String, content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional nullable As Boolean = True)
            param = New OleDbParameter(name, content)
            param.DbType = mytype
            param.SourceVersion = version
            If providertype <> OleDbType.Error Then param.OleDbType = providertype
            param.Direction = direction
            param.IsNullable = nullable
        End Sub
    End Class

    ''' <summary>
    ''' Holds a WHERE fragment and its parameters. The parameters must be bound in the order of the
    ''' placeholders in the fragment.
    ''' </summary>
    Public Class CWhereTupel
        Private param As OleDbParameter
        Private _where As String
        Private _paramL As List(Of OleDbParameter)

        Public ReadOnly Property paramL As List(Of OleDbParameter)
            Get
                Return _paramL
            End Get
        End Property

        Public Property where As String
            Get
                Return _where
            End Get
            Set(value As String)
                _where = value
            End Set
        End Property


        ''' <summary>
        ''' adds a where connection to the parameterlist
        ''' the parameters must be named such that they match the requested sql
        ''' </summary>
        ''' <param name="name">name of the param, must match the text in the mySQL</param>
        ''' <param name="content">content to be bound to the select</param>
        ''' <param name="mytype">content-type: Use OleDbType if there is no alternative</param>
        ''' <param name="version">source version, mainly there is the current version</param>
        ''' <param name="providertype">preferred provider-type, if OleDbType.Error (empty) the system calculates its type about the given mytype</param>
        ''' <param name="direction">specifies whether input or output or  both should take place</param>
        ''' <param name="nullable">whether the value can be set to Nothing</param>
        ''' <param name="_where">a where string</param>
        Public Sub New(_where As String, ByVal name As String, content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional nullable As Boolean = True)
            _paramL = New List(Of OleDbParameter)
            Me.where = _where
            AddParam(name, content, mytype, version, providertype, direction, nullable)
        End Sub

        ''' <summary>
        ''' Starts with no parameters; add them with AddParam in placeholder order.
        ''' </summary>
        Public Sub New(_where As String)
            _paramL = New List(Of OleDbParameter)
            Me.where = _where
            param = Nothing
        End Sub

        ''' <summary>
        ''' produces an parameter and adds it to the current statement
        ''' </summary>
        ''' <param name="name">name of the param, must match the text in the mySQL</param>
        ''' <param name="content">content to be bound to the select</param>
        ''' <param name="mytype">content-type: Use OleDbType if there is no alternative</param>
        ''' <param name="version">source version, mainly there is the current version</param>
        ''' <param name="providertype">preferred provider-type, if OleDbType.Error (empty) the system calculates its type about the given mytype</param>
        ''' <param name="direction">specifies whether input or output or  both should take place</param>
        ''' <param name="nullable">whether the value can be set to Nothing</param>
        Friend Sub AddParam(ByVal name As String, content As Object, ByVal mytype As DbType, Optional ByVal version As DataRowVersion = DataRowVersion.Current, Optional ByVal providertype As OleDbType = OleDbType.Error, Optional ByVal direction As ParameterDirection = ParameterDirection.Input, Optional nullable As Boolean = True)
            param = New OleDbParameter(name, content)
            param.DbType = mytype
            param.SourceVersion = version
            If providertype <> OleDbType.Error Then param.OleDbType = providertype
            param.Direction = direction
            param.IsNullable = nullable
            paramL.Add(param)
        End Sub

    End Class
End Class
