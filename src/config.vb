Imports System

Imports System.Data
Imports System.Data.OleDb


''' <summary>
''' class for accessing an ACCESS database for configuration purposes
''' </summary>
Public Class CDbAdoxSession
	''' <summary>
	''' connection object
	''' </summary>
	Protected _conn As ADODB.Connection
	''' <summary>
	''' is open flag
	''' </summary>
	Protected _is_open As Boolean
	''' <summary>
	''' has transaction flag
	''' </summary>
	Protected _has_trans As Boolean
	''' <summary>
	''' ADOX catalog object
	''' </summary>
	Protected catalog As ADOX.Catalog
	''' <summary>
	''' error message of last failed database access
	''' </summary>
	Public _errMsg As String
	''' <summary>
	''' constructor with connection string
	''' </summary>
	''' <param name="connectionString">access connection string</param>
	Public Sub New(ByVal connectionString As String)
		' An empty string is rejected, so every constructed session holds a connection with
		' its string set. The connection is not opened here; each method opens it when needed.
		If connectionString <> "" Then
			' The "|DataDirectory|" placeholder is replaced with the application's data
			' directory, so the string can name the database file relative to that folder.
			connectionString = connectionString.Replace("|DataDirectory|", CApplicationManager.DataDirectory)

			' Assigning through the property rather than the field also sets the open flag if
			' the new connection already has state 1.
			connection = New ADODB.Connection()
			catalog = New ADOX.Catalog
			If ((connection IsNot Nothing) And (catalog IsNot Nothing)) Then
				connection.ConnectionString = connectionString
			Else
				Throw New Exception("Connection cannot be created")
			End If
		Else
			Throw New Exception("No connection string found")
		End If
	End Sub
	''' <summary>
	''' connection accessor
	''' </summary>
	Public Overridable Property connection() As ADODB.Connection
		Get
			Return _conn
		End Get
		Set(ByVal Value As ADODB.Connection)
			_conn = Value
			' State 1 is the open state of an ADO connection. The flag is only set here and
			' never cleared in this class.
			If _conn.State = 1 Then
				_is_open = True
			End If
		End Set
	End Property
	''' <summary>
	''' open connection
	''' </summary>
	Protected Overridable Sub OpenConnection()
		' The catalog is bound to the connection only when the connection is opened here, so
		' every catalog access in this class must come after this call.
		If connection.State <> 1 Then
			connection.Open()
			catalog.ActiveConnection = connection
		End If
	End Sub
	''' <summary>
	''' close connection
	''' </summary>
	Protected Overridable Sub CloseConnection()
		' Closing is skipped when the connection is not open, so a second call does not raise.
		If connection.State = 1 Then
			connection.Close()
		End If
	End Sub
	''' <summary>
	''' set column zero length attribute
	''' </summary>
	''' <param name="tablename">table name</param>
	''' <param name="columnname">column name</param>
	''' <returns>true, if successful</returns>
	Public Function AllowColumnZero(ByVal tablename As String, ByVal columnname As String) As Boolean
		Dim retValue As Boolean = True
		' On any failure the message goes to _errMsg, the connection is closed and false is
		' returned.
		Try
			OpenConnection()
			Dim table As ADOX.Table = catalog.Tables(tablename)
			If table IsNot Nothing Then
				' This Jet provider property decides whether a text column may hold an empty
				' string instead of only null.
				table.Columns(columnname).Properties("Jet OLEDB:Allow Zero Length").Value = True
			End If
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function
	''' <summary>
	''' set column default value
	''' </summary>
	''' <param name="tablename">table name</param>
	''' <param name="columnname">column name</param>
	''' <param name="value">new default value</param>
	Public Function SetColumnDefault(ByVal tablename As String, ByVal columnname As String, ByVal value As Object) As Boolean
		Dim retValue As Boolean = True
		Try
			OpenConnection()
			Dim table As ADOX.Table = catalog.Tables(tablename)
			If table IsNot Nothing Then
				' The value is written as given. If the column's type does not accept it, the
				' provider raises and the method returns false.
				table.Columns(columnname).Properties("Default").Value = value
			End If
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function
	''' <summary>
	''' adds a column to an existing table
	''' </summary>
	''' <param name="tablename">table name</param>
	''' <param name="column">column structure</param>
	''' <returns>true if sucessful</returns>
	Public Function AddColumnToTable(ByVal tablename As String, ByVal column As CAdoCol) As Boolean
		Dim retValue As Boolean = True
		Dim newCol As ADOX.Column
		Try
			OpenConnection()

			Dim table As ADOX.Table = catalog.Tables(tablename)
			If table IsNot Nothing Then
				newCol = New ADOX.Column
				' Setting ParentCatalog before the column is appended gives the column access
				' to the Jet provider's property collection, which is used below.
				newCol.ParentCatalog = catalog
				newCol.Name = column.Name
				newCol.Attributes = column.Attributes
				newCol.Precision = column.Precision
				newCol.DefinedSize = column.DefinedSize
				' The column is always appended as adVarWChar, whatever Type the CAdoCol
				' holds. Its length comes from DefinedSize set above.
				table.Columns.Append(newCol, ADOX.DataTypeEnum.adVarWChar, 0)
				' This must stay after Append. The provider-specific property only applies
				' once the column belongs to a table in the catalog.
				newCol.Properties("Jet OLEDB:Allow Zero Length").Value = column.Zerolength
			End If
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function
	''' <summary>
	''' add multiple columns to existing table
	''' </summary>
	''' <param name="tablename">table name</param>
	''' <param name="columns">array of column structures</param>
	''' <returns>true if successful</returns>
	Public Function AddColumnsToTable(ByVal tablename As String, ByVal columns() As CAdoCol) As Boolean
		Dim retValue As Boolean = True
		Try
			OpenConnection()
			Dim table As ADOX.Table = catalog.Tables(tablename)
			If table IsNot Nothing Then
				For Each c As CAdoCol In columns
					retValue = AddColumnToTable(tablename, c) And retValue
				Next
			End If
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function

	''' <summary>
	''' add table to database
	''' </summary>
	''' <param name="tablename">table name</param>
	''' <param name="columns">array of column structures with name and parameters</param>
	''' <returns>true if successful</returns>
	Public Function AddTable(ByVal tablename As String, ByVal columns() As ADOX.Column) As Boolean
		Dim retValue As Boolean = True
		Dim table As New ADOX.Table
		Try
			OpenConnection()
			table.Name = tablename
			' Every column is added as adVarWChar. The table is created in the database only
			' by the catalog append below, after all its columns are attached.
			For Each c As ADOX.Column In columns
				table.Columns.Append(c, ADOX.DataTypeEnum.adVarWChar, 0)
			Next
			catalog.Tables.Append(table)
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function
	''' <summary>
	''' rename existing table in database
	''' </summary>
	''' <param name="oldTablename">old table name</param>
	''' <param name="newTablename">new table name</param>
	Public Function RenameTable(ByVal oldTablename, ByVal newTablename) As Boolean
		Dim retValue As Boolean = True
		Try
			OpenConnection()
			' Assigning Name on an existing catalog entry renames the table in the database
			' directly.
			If catalog.Tables(oldTablename) IsNot Nothing Then
				catalog.Tables(oldTablename).Name = newTablename
			End If
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function
	''' <summary>
	''' rename column
	''' </summary>
	''' <param name="tablename">table name</param>
	''' <param name="oldColumnName">old column name</param>
	''' <param name="newColumnName">new column name</param>
	''' <returns>true if sucessful</returns>
	Public Function RenameColumn(ByVal tablename As String, ByVal oldColumnName As String, ByVal newColumnName As String) As Boolean
		Dim retValue As Boolean = True
		Try
			OpenConnection()
			Dim table As ADOX.Table = catalog.Tables(tablename)
			If table IsNot Nothing Then
				' The column is renamed the same way, through its entry in the catalog.
				table.Columns(oldColumnName).Name = newColumnName
			End If
			CloseConnection()
		Catch ex As Exception
			retValue = False
			_errMsg = ex.Message
			CloseConnection()
		End Try
		Return retValue
	End Function

End Class
''' <summary>
''' class defining database column attributes
''' </summary>
Public Class CAdoCol
	''' <summary>
	''' name
	''' </summary>
	Public Name As String
	''' <summary>
	''' adox type
	''' </summary>
	Public Type As ADOX.DataTypeEnum
	''' <summary>
	''' ole type
	''' </summary>
	Public oleType As DbType
	''' <summary>
	''' attributes
	''' </summary>
	Public Attributes As ADOX.DataTypeEnum
	''' <summary>
	''' length defintion
	''' </summary>
	Public DefinedSize As Integer = 0
	''' <summary>
	''' precision
	''' </summary>
	Public Precision As Integer
	''' <summary>
	''' required flag
	''' </summary>
	Public Required As Boolean = False
	''' <summary>
	''' zero length flag
	''' </summary>
	Public Zerolength As Boolean = False
	''' <summary>
	''' compressed flag
	''' </summary>
	Public Compressed As Boolean = False
	''' <summary>
	''' counter flag
	''' </summary>
	Public Counter As Boolean = False
	''' <summary>
	''' unique flag
	''' </summary>
	Public Unique As Boolean = False
	''' <summary>
	''' primary key flag
	''' </summary>
	Public PrimaryKey As Boolean = False
	''' <summary>
	''' default parameter value
	''' </summary>
	Public DefaultValue As [Object]
	''' <summary>
	''' default constructor
	''' </summary>
	Public Sub New()

	End Sub
	''' <summary>
	''' create database column info with initial values
	''' </summary>
	''' <param name="_name">name</param>
	''' <param name="_oleType">ole type</param>
	''' <param name="_primaryKey">primary key flag</param>
	''' <param name="_counter">counter flag</param>
	''' <param name="_unique">unique flag</param>
	''' <param name="_definedSize">field length</param>
	''' <param name="_zerolength">zero length allowed flag</param>
	''' <param name="_compressed">compressed flag</param>
	''' <param name="_precision">numerical precision</param>
	''' <param name="_required">required flag</param>
	''' <param name="_defaultValue">default value for parameter</param>
	Public Sub New(ByVal _name As String, ByVal _oleType As DbType, Optional ByVal _primaryKey As Boolean = False, Optional ByVal _counter As Boolean = False, Optional ByVal _unique As Boolean = False, Optional ByVal _definedSize As Integer = 0, Optional ByVal _zerolength As Boolean = False, Optional ByVal _compressed As Boolean = False, Optional ByVal _precision As Integer = 0, Optional ByVal _required As Boolean = False, Optional ByVal _defaultValue As [Object] = Nothing)
		' Type and Attributes are not set by this constructor and keep their zero defaults.
		' AddColumnToTable reads only Name, Attributes, Precision, DefinedSize and Zerolength
		' from this class.
		Name = _name
		oleType = _oleType
		PrimaryKey = _primaryKey
		Counter = _counter
		Zerolength = _zerolength
		Compressed = _compressed
		Unique = _unique
		DefinedSize = _definedSize
		Precision = _precision
		Required = _required
		DefaultValue = _defaultValue
	End Sub
End Class
