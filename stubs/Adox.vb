' Stand-in for ADODB and ADOX (ActiveX Data Objects and their Extensions for DDL and Security),
' COM libraries that these machines can't have. It changes the schemas of the same SQLite files
' through the OleDbConnection stand-in, which keeps the rules for paths and files in one place.
Imports System.Data.OleDb
Imports System.Globalization

Namespace ADODB

    Public Class Connection
        Friend Db As OleDbConnection

        Public Property ConnectionString As String

        ''' <summary>
        ''' 1 while open, as adStateOpen.
        ''' </summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(Db IsNot Nothing AndAlso Db.State = ConnectionState.Open, 1, 0)
            End Get
        End Property

        Public Sub Open()
            Db = New OleDbConnection(ConnectionString)
            Db.Open()
        End Sub

        Public Sub Close()
            Db.Close()
        End Sub

        Friend Sub Execute(sql As String)
            Using cmd As New OleDbCommand(sql, Db)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace

Namespace ADOX

    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    Public Class Catalog
        Public Property ActiveConnection As ADODB.Connection
        Public ReadOnly Property Tables As New Tables(Me)
    End Class

    Public Class Tables
        Private ReadOnly catalog As Catalog

        Friend Sub New(catalog As Catalog)
            Me.catalog = catalog
        End Sub

        ''' <summary>
        ''' A table that isn't there fails, as in ADOX.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Table
            Get
                If catalog.ActiveConnection.Db.GetSchema("tables").Select(String.Format("TABLE_NAME = '{0}'", name.Replace("'", "''"))).Length = 0 Then
                    Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                End If
                Return New Table() With {.Name = name, .Catalog = catalog}
            End Get
        End Property

        ''' <summary>
        ''' Creates the table with the columns appended to it.
        ''' </summary>
        Public Sub Append(table As Table)
            catalog.ActiveConnection.Execute(String.Format("CREATE TABLE [{0}] ({1})", table.Name, String.Join(", ", table.Columns.Appended.Select(Function(c) c.Definition))))
            table.Catalog = catalog
        End Sub
    End Class

    Public Class Table
        Private _name As String

        Friend Catalog As Catalog

        Public ReadOnly Property Columns As New Columns(Me)

        ''' <summary>
        ''' Setting it on a table of the catalog renames the table.
        ''' </summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Catalog IsNot Nothing Then Catalog.ActiveConnection.Execute(String.Format("ALTER TABLE [{0}] RENAME TO [{1}]", _name, value))
                _name = value
            End Set
        End Property
    End Class

    Public Class Columns
        Private ReadOnly table As Table

        Friend ReadOnly Appended As New List(Of Column)

        Friend Sub New(table As Table)
            Me.table = table
        End Sub

        Default Public ReadOnly Property Item(name As String) As Column
            Get
                If table.Catalog.ActiveConnection.Db.GetSchema("columns", {Nothing, Nothing, table.Name, name}).Rows.Count = 0 Then
                    Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                End If
                Return New Column() With {.Name = name, .Table = table}
            End Get
        End Property

        ''' <summary>
        ''' Adds the column to a table of the catalog, or to a new table before Tables.Append.
        ''' </summary>
        Public Sub Append(column As Column, type As DataTypeEnum, definedSize As Integer)
            If definedSize > 0 Then column.DefinedSize = definedSize
            If table.Catalog IsNot Nothing Then table.Catalog.ActiveConnection.Execute(String.Format("ALTER TABLE [{0}] ADD COLUMN {1}", table.Name, column.Definition))
            Appended.Add(column)
            column.Table = table
        End Sub
    End Class

    Public Class Column
        Private _name As String

        Friend Table As Table

        Public Property Attributes As Integer
        Public Property Precision As Integer
        Public Property DefinedSize As Integer
        Public Property ParentCatalog As Catalog

        ''' <summary>
        ''' Setting it on a column of the catalog renames the column.
        ''' </summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Table IsNot Nothing AndAlso Table.Catalog IsNot Nothing Then
                    Table.Catalog.ActiveConnection.Execute(String.Format("ALTER TABLE [{0}] RENAME COLUMN [{1}] TO [{2}]", Table.Name, _name, value))
                End If
                _name = value
            End Set
        End Property

        Public ReadOnly Property Properties(name As String) As [Property]
            Get
                Return New [Property](Me, name)
            End Get
        End Property

        ''' <summary>
        ''' adVarWChar: a text column of the column's DefinedSize.
        ''' </summary>
        Friend ReadOnly Property Definition As String
            Get
                Return String.Format("[{0}] TEXT{1}", Name, If(DefinedSize > 0, "(" & DefinedSize & ")", ""))
            End Get
        End Property
    End Class

    Public Class [Property]
        Private ReadOnly column As Column
        Private ReadOnly name As String

        Friend Sub New(column As Column, name As String)
            If name <> "Jet OLEDB:Allow Zero Length" AndAlso name <> "Default" Then
                Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            End If
            Me.column = column
            Me.name = name
        End Sub

        ''' <summary>
        ''' "Default" changes the column's default value. SQLite's text columns always take a
        ''' zero-length string, so "Jet OLEDB:Allow Zero Length" has nothing to change.
        ''' </summary>
        Public WriteOnly Property Value As Object
            Set(value As Object)
                If name <> "Default" Then Return
                Dim literal As String = "NULL"
                If TypeOf value Is String Then
                    literal = "'" & CStr(value).Replace("'", "''") & "'"
                ElseIf value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                    literal = Convert.ToString(value, CultureInfo.InvariantCulture)
                End If
                column.Table.Catalog.ActiveConnection.Execute(String.Format("ALTER TABLE [{0}] ALTER COLUMN [{1}] SET DEFAULT {2}", column.Table.Name, column.Name, literal))
            End Set
        End Property
    End Class

End Namespace
