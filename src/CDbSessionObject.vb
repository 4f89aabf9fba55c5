' Base for objects that mirror one row of a database table. Each subclass supplies the session,
' the table name, readData, clear and the GetValue/SetValue field access. The base uses these to
' load and delete a row by id and to move field values to and from text. Database work follows the
' session's PrepareSelect, AddParam, ExecuteSelect, FinishSelect sequence, calling AbortSelect
' instead when an exception occurs and reporting failure through hasError and errMessage. The text
' helpers take their column order from the session's table columns, so a header line and a data
' line, or a list of name=value pairs, can be read back through SetDataAsCSV and SetDataAsAssigns.
#Region "Imports"

Imports System.Data
Imports System.Data.OleDb

#End Region ' Imports

Public MustInherit Class CDbSessionObject
    Implements IExportable

#Region "Members"

    ''' <summary>
    ''' 0 means not stored or not found (retrieve sets it on a miss), negative values come from
    ''' GetTransientId, and only values above 0 count as persistent.
    ''' </summary>
    Public id As Integer ' primary key
    ''' <summary>
    ''' Reset to False at the start of retrieve and delete and set together with the exception text
    ''' when they fail, so callers check it after each call instead of catching.
    ''' </summary>
    Public hasError As Boolean
    Public errMessage As String

    Friend Shared _hasError As Boolean
    Friend Shared _errMessage As String

    Public Tag As Object ' Publicly accessible!

#End Region ' Members

#Region "Debug+Design"

    Protected MustOverride ReadOnly Property session As CDbSession
    Protected MustOverride ReadOnly Property tablename As String

    Public ReadOnly Property DbgSession As CDbSession
        Get
            Return session
        End Get
    End Property

    Public ReadOnly Property DbgTablename As String
        Get
            Return tablename
        End Get
    End Property

#End Region ' Debug+Design

    Public Sub New()
    End Sub

#Region "InternalHelpers"

    Public Function IsPersistent() As Boolean
        Return id > 0
    End Function

    Public Class ForeignKey
        Public Sub New(columnName As String, targetTable As String, targetColumn As String)
            Me.ColumnName = columnName
            Me.TargetTable = targetTable
            Me.TargetColumn = targetColumn
        End Sub
        Public ColumnName, TargetTable, TargetColumn As String
    End Class

    ''' <summary>
    ''' optional irregular primary key.
    ''' </summary>
    ''' <returns></returns>
    Overridable Function PrimaryKey() As String
        Return "id"
    End Function

    ''' <summary>
    ''' can be overriden if we have foreign keys. In this case this object can be used as a root if a complex object.
    ''' </summary>
    ''' <returns></returns>
    Overridable Function GetForeignKeys() As List(Of ForeignKey)
        Return Nothing
    End Function

    Overridable Function GetParentTable() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the column of the first foreign key aiming at the given table, e.g.
    ''' ForeignKey("groupId", "groups", "id") makes GetForeignKeyOfTable("groups") return "groupId";
    ''' with no keys or no match the result is Nothing.
    ''' </summary>
    Overridable Function GetForeignKeyOfTable(table As String) As String
        If GetForeignKeys() IsNot Nothing Then
            For Each k As ForeignKey In GetForeignKeys()
                If k.TargetTable = table Then Return k.ColumnName
            Next
        End If
        Return Nothing
    End Function

    Overridable Function clone() As CDbSessionObject
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the row whose id equals this object's id from the given table, which may differ from
    ''' tablename; on any exception AbortSelect runs and the message is kept in errMessage, while id
    ''' stays unchanged.
    ''' </summary>
    Public Sub delete(table As String)
        hasError = False
        With session
            Try
                .PrepareSelect(String.Format("DELETE FROM [{0}] WHERE (id = @param)", table))
                .AddParam("id", id, DbType.Int32, DataRowVersion.Original, OleDbType.Error, ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                .FinishSelect()
            Catch ex As Exception
                .AbortSelect()
                hasError = True
                errMessage = ex.Message
            End Try
        End With
    End Sub

    Public Shared Function InternalCount(tablename As String, session As CDbSession) As Integer
        Return session.Count(tablename)
    End Function

    Overridable Sub delete()
        delete(tablename)
    End Sub

    Overridable Sub SetValue(fieldName As String, value As Object, Optional onlyCheck As Boolean = False)
    End Sub

    Overridable Function GetValue(fieldName As String) As Object
        Return ""
    End Function

    Public Shared Sub _readData(sess As CDbSession, ByRef value As CDbSessionObject)
        value.readData(sess)
    End Sub

#End Region ' InternalHelpers

#Region "Utils"

#Region "RetrieveUser"

    ''' <summary>
    ''' Loads the row matching id through the subclass's readData; when no row matches, id becomes 0
    ''' and clear resets the fields, so IsPersistent then returns False.
    ''' </summary>
    Overridable Sub retrieve()
        hasError = False
        With session
            Try
                .PrepareSelect(String.Format("SELECT * FROM {0} WHERE (id= @param)", tablename))
                .AddParam("id", id, DbType.Int32, DataRowVersion.Original, OleDbType.Error, ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                If .Read() Then
                    readData(session)
                Else
                    id = 0
                    clear()
                End If
                .FinishSelect()
            Catch ex As Exception
                hasError = True
                errMessage = ex.Message
                .AbortSelect()
            End Try
        End With
    End Sub

#End Region ' RetrieveUser

    Public MustOverride Sub clear()
    Public MustOverride Sub readData(ByRef sess As CDbSession)

#Region "Export"

    ''' <summary>
    ''' Puts the separator before every column except the first, e.g. columns id, name, price give
    ''' "id;name;price"; an empty tablename yields "".
    ''' </summary>
    Friend Function GetColumnNamesAsCSV(Optional separator As String = ";") As String
        Dim res As String = ""
        If tablename <> "" Then
            Dim cols As List(Of String) = session.GetTableCols(tablename)
            Dim sep As String = ""
            For Each name As String In cols
                res = res & (sep & name)
                If sep = "" Then sep = separator
            Next
        End If
        Return res
    End Function

    Public Function GetColumnNames() As List(Of String)
        If tablename <> "" Then
            Return session.GetTableCols(tablename)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Values come in the same column order as GetColumnNamesAsCSV, so the two lines pair up for
    ''' SetDataAsCSV.
    ''' </summary>
    Friend Function GetDataAsCSV(Optional separator As String = ";") As String
        Dim res As String = ""
        If tablename <> "" Then

            Dim cols As List(Of String) = session.GetTableCols(tablename)
            Dim sep As String = ""
            Dim value As Object = Nothing
            For Each name As String In cols
                value = GetValue(name)
                ' A Nothing value still emits its separator, so the field count always equals the
                ' column count and the line stays aligned with the header.
                If value IsNot Nothing Then res &= (sep & value.ToString) Else res &= sep
                If sep = "" Then sep = separator
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Pairs header and data fields by position and returns False without setting anything when
    ''' their counts differ; a value that CInt, CDate, CByte or CSng cannot convert throws out of
    ''' this method, as nothing here catches it.
    ''' </summary>
    Friend Function SetDataAsCSV(columnNames As String, data As String, Optional separator As String = ";") As Boolean
        Dim res As Boolean = False
        Dim cola As String() = columnNames.Split(separator)
        Dim data2 As String() = data.Split(separator)
        If cola.Length = data2.Length Then
            Dim name, value As String
            For i As Integer = 0 To cola.Length - 1
                name = cola(i)
                value = data2(i)

                Select Case session.GetTableColType(tablename, name)
                    Case DbType.Int16, DbType.Int32
                        ' A value such as "007" is three characters long, but CInt renders it as
                        ' "7", so the length test leaves the Select at once.
                        If value.Length <> CInt(value).ToString.Length Then Exit Select
                        Dim help As Integer = CType(IIf(value <> "", CInt(value), 0), Integer)

                    Case DbType.Date, DbType.DateTime
                        Dim help As Date
                        If value <> "" Then help = CDate(value)
                    Case DbType.Boolean
                        Dim help As Boolean = GetBool(value)
                    Case DbType.Byte
                        Dim help As Byte = CByte(If(value <> "", CByte(value), 0))
                    Case DbType.AnsiString
                        Dim help As String = value
                    Case DbType.Currency, DbType.Single
                        Dim help As Single = CType(If(value <> "", CSng(value), 0), Single)
                End Select
                ' The column receives its text unchanged; typing it is left to the SetValue
                ' override.
                SetValue(name, value)
            Next
            res = True
        End If
        Return res
    End Function

    Friend Function GetDataAsAssigns(Optional separator As String = ";") As String
        Dim res As String = ""
        If tablename <> "" Then

            Dim cols As List(Of String) = session.GetTableCols(tablename)
            For Each s As String In cols
                ' Moves a UID column to the front; Exit For is needed because the loop would
                ' otherwise keep enumerating a list it has just changed.
                If s = "UID" Then
                    cols.Remove("UID")
                    cols.Insert(0, "UID")
                    Exit For
                End If
            Next
            Dim sep As String = ""
            Dim value As Object = Nothing
            For Each name As String In cols
                value = GetValue(name)
                ' Produces pairs such as "UID=5;id=3;name=Milk", with a bare "name=" for a Nothing
                ' value.
                If value IsNot Nothing Then res &= (sep & name & "=" & value.ToString) Else res &= (sep & name & "=")
                If sep = "" Then sep = separator
            Next
        End If
        Return res
    End Function

    Friend Sub SetDataAsAssigns(data As String, Optional separator As String = ";")
        Dim parts As String() = data.Split(separator)
        Dim sep As Integer
        Dim name, value As String

        For Each part As String In parts
            Dim res = Nothing
            ' IndexOf is 0-based while Mid is 1-based: for "price=2.5" sep is 5, Mid(part, 1, 5)
            ' gives "price" and Mid(part, 7) gives "2.5"; only the first '=' splits, so any later
            ' one stays in the value.
            sep = part.IndexOf("=")
            If sep > 0 AndAlso sep < part.Length Then
                name = Mid(part, 1, sep)
                value = Mid(part, sep + 2)
                ' Column types outside these cases, and an empty date, leave res as Nothing, which
                ' is then what SetValue receives.
                Select Case session.GetTableColType(tablename, name)
                    Case DbType.Int16, DbType.Int32
                        If value.GetType.Name = "String" OrElse value.Length <> CInt(value).ToString.Length Then
                            res = value
                        Else
                            res = IIf(value <> "", CInt(value), 0)
                        End If
                    Case DbType.Date, DbType.DateTime
                        If value <> "" Then res = CType(value, Date)
                    Case DbType.Boolean
                        res = GetBool(value)
                    Case DbType.Byte
                        res = If(value <> "", CByte(value), 0)
                    Case DbType.AnsiString
                        res = value
                    Case DbType.Currency, DbType.Single
                        res = If(value <> "", CSng(value), 0)
                End Select
                SetValue(name, res)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches the lower-cased text against the start of any %-marked token, and the yes-list is
    ''' checked first. So "Wahr" and "ja" give True, while "nein" and "fa" (the start of "false")
    ''' give False. Any other non-empty text, such as "maybe", also gives True, and only "" gives
    ''' False.
    ''' </summary>
    Protected Function GetBool(value As Object) As Boolean
        If value.GetType.Name = "Boolean" Then
            Return CBool(value)
        End If
        Dim res As Boolean = False
        Dim res2 As String
        Dim yeses As String = "%x %j %y %ja %yes %t %true %w %wahr"
        Dim nos As String = "%n %nein %no %f %false %falsch"
        res2 = value.ToString.ToLower()
        If res2 <> "" And yeses.Contains("%" & res2) Then
            res = True
        ElseIf res2 <> "" And nos.Contains("%" & res2) Then
            res = False
        Else
            res = res2 <> ""
        End If
        Return res
    End Function

#End Region ' Export

    ''' <summary>
    ''' An unset Date (Nothing for a Date equals Date.MinValue) becomes DBNull.Value so it is
    ''' written as a database NULL; any other date passes through unchanged.
    ''' </summary>
    Friend Overridable Function dnull(d As Date) As Object
        If d.Equals(Nothing) OrElse d.Equals(Date.MinValue) Then
            Return DBNull.Value
        End If
        Return d
    End Function

    ''' <summary>
    ''' Rnd lies in [0, 1), so after rounding the id falls between -65535 and 0, never above 0, and
    ''' IsPersistent reports False for the object.
    ''' </summary>
    Protected Function GetTransientId() As Integer
        id = CInt(Rnd() * -65535)
        Return id
    End Function

#End Region ' Utils

End Class
