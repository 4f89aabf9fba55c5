' Stores typed configuration values in the "configuration" table, one row per group name and key.
' Each row carries one int, double, bool and string column plus a type id that says which of them
' holds the value. The SysGetProfile and SysSetProfile methods look first in a shared in-memory
' cache keyed by group name joined to key, and only go to the database on a miss. All instances
' and shared methods use one shared session, which ConnectToSession can swap for another.
' InitLookupList must run before the non-generic SysSetProfile, and InitConfigCache fills the
' cache from every row.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class CConfiguration
    Inherits CDbSessionObject

    ''' <summary>
    ''' Together with groupName this forms the cache key, joined with no separator: group "mail" and
    ''' key "host" give "mailhost".
    ''' </summary>
    Public key As String
    Public groupName As String

    ''' <summary>
    ''' Holds one of the CProfileValueType constants. The non-generic SysGetProfile uses it to
    ''' choose which value field to return.
    ''' </summary>
    Public typeId As Integer
    ''' <summary>
    ''' Maps a lookup entry's description to its CLookup, whose id becomes typeId in the non-generic
    ''' SysSetProfile. It stays Nothing until InitLookupList gets a non-Nothing list.
    ''' </summary>
    Private Shared typeDict As Dictionary(Of String, CLookup)
    Public valueInt As Integer
    Public valueBool As Boolean
    Public valueString As String
    Public valueDouble As Double

    ''' <summary>
    ''' While this is set, _session returns it instead of the default __session, for every caller of
    ''' this class.
    ''' </summary>
    Friend Shared _connectedSession As CDbSession = Nothing
    Public Shared Sub ConnectToSession(ByRef sess As CDbSession)
        _connectedSession = sess
    End Sub

    Public Shared Sub DisconnectFromSession()
        _connectedSession = Nothing
    End Sub

    ''' <summary>
    ''' Shared and instance code both resolve their session here, so a swap through ConnectToSession
    ''' or DisconnectFromSession takes effect on the next call.
    ''' </summary>
    Friend Shared ReadOnly Property _session As CDbSession
        Get
            ' this makes it possible to make the session static, 
            ' but exchangeable if required
            If (Not _connectedSession Is Nothing) Then
                Return _connectedSession
            Else
                Return __session
            End If
        End Get
    End Property

    ''' <summary>
    ''' Instance methods such as insert and update share the class-wide session instead of holding
    ''' their own.
    ''' </summary>
    Protected Overrides ReadOnly Property session As CDbSession
        Get
            Return _session
        End Get
    End Property
    Protected Shared _tablename As String = "configuration"
    Protected Overrides ReadOnly Property tablename As String
        Get
            Return _tablename
        End Get
    End Property

    ''' <summary>
    ''' Created when the class is first used, on the database registered as "config".
    ''' </summary>
    Protected Shared __session As CDbSession = New CDbSession("config")

    ''' <summary>
    ''' Filled by InitConfigCache and kept current by both SysSetProfile overloads. Getters read it
    ''' but never add database hits to it.
    ''' </summary>
    Private Shared ConfigCache As New Dictionary(Of String, CConfiguration)

    ''' <summary>
    ''' Rebuilds the cache from every row. A failed read leaves it empty. Two rows with the same
    ''' group+key make Dictionary.Add throw ArgumentException partway through the loop.
    ''' </summary>
    Public Shared Sub InitConfigCache()
        Dim list As List(Of CDbSessionObject) = retrieveList()
        ConfigCache.Clear()
        If (list IsNot Nothing) Then
            For Each item As CConfiguration In list
                ConfigCache.Add(item.groupName & item.key, item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs only once typeDict is still Nothing. If the lookup returns Nothing, typeDict stays
    ''' Nothing and a later call tries again. A repeated description makes Add throw.
    ''' </summary>
    Public Shared Sub InitLookupList()
        If (typeDict Is Nothing) Then
            ' same table accessible for that list
            Dim sess As CDbSession = New CDbSession("config")
            Dim list As List(Of CLookup) = sess.GetLookupList("configType", "id", "typeCaption", "")

            If (Not list Is Nothing) Then
                typeDict = New Dictionary(Of String, CLookup)
                For Each liEl As CLookup In list
                    typeDict.Add(liEl.description, liEl)
                Next
            End If
        End If


    End Sub

    Sub New()
        Me.clear()
    End Sub

    ''' <summary>
    ''' clear runs first, so fields that retrieve does not fill keep their defaults.
    ''' </summary>
    Public Sub New(_id As Integer)
        Me.clear()
        id = _id
        retrieve()
    End Sub

    ''' <summary>
    ''' Resets every value field and typeId, so a reused object carries no old value into a new
    ''' type.
    ''' </summary>
    Public Overrides Sub clear()
        key = ""
        groupName = ""
        typeId = CProfileValueType.type_undefined
        valueInt = 0
        valueDouble = 0.0
        valueBool = False
        valueString = ""
        hasError = False
        errMessage = ""
    End Sub

    Public Sub insert()
        hasError = False
        With session
            Try
                ' The AddParam calls follow the order of the placeholders @p1 to @p7, so new
                ' columns must keep both lists in step.
                .PrepareSelect(String.Format("INSERT INTO [{0}] ([key], [group_name], [type_id], [value_int], [value_bool], [value_string], value_double) VALUES (@p1, @p2, @p3, @p4, @p5, @p6, @p7)", tablename))
                .AddParam("key", key, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("group_name", groupName, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("type_id", typeId, System.Data.DbType.Int32, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("value_int", valueInt, System.Data.DbType.Int32, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("value_bool", valueBool, System.Data.DbType.Boolean, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("value_string", valueString, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("value_double", valueDouble, System.Data.DbType.Double, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                ' The new row's id is read before FinishSelect closes the command.
                id = .GetId()
                .FinishSelect()
            Catch ex As Exception
                ' On any failure the command is aborted, and the error is reported through
                ' hasError and errMessage rather than rethrown.
                .AbortSelect()
                hasError = True
                errMessage = ex.Message
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Expects sess already positioned on a row by Read. It copies every column into the matching
    ''' field, including all four value columns whatever typeId says.
    ''' </summary>
    Public Overrides Sub readData(ByRef sess As CDbSession)
        With sess
            id = .Value("id", System.Data.DbType.Int32)
            key = .Value("key", System.Data.DbType.AnsiString)
            groupName = .Value("group_name", System.Data.DbType.AnsiString)
            typeId = .Value("type_id", System.Data.DbType.Int32)
            valueInt = .Value("value_int", System.Data.DbType.Int32)
            valueBool = .Value("value_bool", System.Data.DbType.Boolean)
            valueString = .Value("value_string", System.Data.DbType.AnsiString)
            valueDouble = .Value("value_double", System.Data.DbType.Double)
        End With
    End Sub

    ''' <summary>
    ''' Returns a list of CConfiguration objects typed as CDbSessionObject. It returns Nothing when
    ''' ExecuteSelect reports false, and an emptied list when reading fails after the list was made.
    ''' </summary>
    Public Shared Function retrieveList(Optional orderByField As String = "") As List(Of CDbSessionObject)
        retrieveList = Nothing
        _hasError = False

        ' An ORDER BY text may only contain word characters, brackets, spaces, commas and dots.
        ' "key DESC" passes, while "key;x" is dropped and the rows come back unordered.
        If orderByField <> "" AndAlso Not Regex.IsMatch(orderByField, "^[\w\[\]\s,\.]+$") Then
            orderByField = ""
        End If

        With _session
            Dim obj As CConfiguration = Nothing
            Try
                ' An empty orderByField leaves no ORDER BY clause in the query.
                Dim sql As String = String.Format("SELECT * FROM [{0}] {1}", _tablename, IIf(orderByField <> "", "ORDER BY " + orderByField, ""))

                .PrepareSelect(sql)

                If .ExecuteSelect() Then
                    retrieveList = New List(Of CDbSessionObject)
                    While .Read()
                        obj = New CConfiguration
                        obj.readData(_session)
                        retrieveList.Add(obj)
                    End While
                End If
                .FinishSelect()
            Catch ex As Exception
                .AbortSelect()
                _hasError = True
                _errMessage = ex.Message
                If (Not retrieveList Is Nothing) Then
                    retrieveList.Clear()
                End If
            End Try
        End With
    End Function


    ''' <summary>
    ''' Compares both columns with LIKE, so wildcard characters in groupName or key match patterns.
    ''' Only the first returned row is read. It gives Nothing when no row matches or the query
    ''' fails.
    ''' </summary>
    Public Shared Function _retrieve(groupName As String, key As String) As CConfiguration
        _retrieve = Nothing

        _hasError = False
        With _session
            Try
                ' With no group name, the key is matched in any group, so ("", "host") can return
                ' a row from group "mail".
                If String.IsNullOrEmpty(groupName) Then
                    .PrepareSelect(String.Format("SELECT * FROM [{0}] WHERE [key] like @p2", _tablename))
                    .AddParam("[key]", key, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                Else
                    .PrepareSelect(String.Format("SELECT * FROM [{0}] WHERE [group_name] like @p1 and [key] like @p2", _tablename))
                    .AddParam("[group_name]", groupName, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                    .AddParam("[key]", key, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                End If

                If (.ExecuteSelect() AndAlso .Read()) Then
                    _retrieve = New CConfiguration
                    _retrieve.readData(_session)
                End If
                .FinishSelect()
            Catch ex As Exception
                .AbortSelect()
                _hasError = True
                _errMessage = ex.Message
            End Try
        End With
    End Function

    ''' <summary>
    ''' Writes every column back to the row whose id matches this object's id. Errors are caught and
    ''' reported through hasError and errMessage, as in insert.
    ''' </summary>
    Public Sub update()
        hasError = False
        With session
            Try
                .PrepareSelect("UPDATE [" + tablename + "] SET [key]=@p1, [group_name]=@p2, [type_id]=@p3, [value_int]=@p4, [value_bool]=@p5, [value_string]=@p6, value_double=@p7 WHERE id=@p30")
                .AddParam("[key]", key, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("[group_name]", groupName, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("[type_id]", typeId, System.Data.DbType.Int32, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("[value_int]", valueInt, System.Data.DbType.Int32, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("[value_bool]", valueBool, System.Data.DbType.Boolean, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("[value_string]", valueString, System.Data.DbType.AnsiString, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .AddParam("value_double", valueDouble, System.Data.DbType.Double, System.Data.DataRowVersion.Current, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                ' The id parameter goes last to match @p30, the final placeholder in the
                ' statement.
                .AddParam("[id]", id, System.Data.DbType.Int32, System.Data.DataRowVersion.Original, System.Data.OleDb.OleDbType.Error, System.Data.ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                .FinishSelect()
            Catch ex As Exception
                .AbortSelect()
                hasError = True
                errMessage = ex.Message
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Returns the field chosen by the stored typeId, boxed as Object. It returns Nothing when
    ''' neither the cache nor the database has the entry.
    ''' </summary>
    Public Shared Function SysGetProfile(name As String, Optional group As String = "") As Object
        Dim cfgOut As CConfiguration
        Dim ret As Object = Nothing
        Dim key As String = group + name
        ' On a cache miss the database is asked, but the result is not added to the cache here.
        If (ConfigCache.ContainsKey(key)) Then
            cfgOut = ConfigCache.Item(key)
        Else
            cfgOut = _retrieve(group, name)
        End If
        If Not cfgOut Is Nothing Then
            Select Case cfgOut.typeId
                Case CProfileValueType.type_int
                    Return cfgOut.valueInt
                Case CProfileValueType.type_double
                    Return cfgOut.valueDouble
                Case CProfileValueType.type_boolean
                    Return cfgOut.valueBool
                ' Strings and any other or undefined type id all come back as valueString.
                Case Else
                    Return cfgOut.valueString
            End Select
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Chooses the field by the requested T and ignores the stored typeId. Asking for Integer on a
    ''' row stored as a string returns whatever value_int holds. defaultValue is used only when no
    ''' row exists.
    ''' </summary>
    Public Shared Function SysGetProfile(Of T)(name As String, defaultValue As T, Optional group As String = "") As T
        Dim cfgOut As CConfiguration
        Dim key As String = group + name
        Dim ret As Object = defaultValue
        If (ConfigCache.ContainsKey(key)) Then
            cfgOut = ConfigCache.Item(key)
        Else
            cfgOut = _retrieve(group, name)
        End If

        If Not cfgOut Is Nothing Then
            Select Case GetType(T)
                Case GetType(Integer)
                    ret = cfgOut.valueInt
                Case GetType(Double)
                    ret = cfgOut.valueDouble
                Case GetType(Decimal)
                    ret = cfgOut.valueDouble
                Case GetType(Boolean)
                    ret = cfgOut.valueBool
                Case GetType(DateTime)
                    ' Dates are kept as dd.MM.yyyy text. Text in any other shape makes ParseExact
                    ' throw FormatException.
                    ret = DateTime.ParseExact(cfgOut.valueString, "dd.MM.yyyy", CultureInfo.InvariantCulture)
                Case Else
                    ret = cfgOut.valueString
            End Select
        End If

        Return CType(ret, T)

    End Function

    ''' <summary>
    ''' Updates the existing row when the cache or database has one, otherwise inserts a new one,
    ''' then leaves the object in the cache. SysSetProfile("port", 25, "mail") stores valueInt 25
    ''' with type_int under cache key "mailport".
    ''' </summary>
    Public Shared Sub SysSetProfile(Of T)(name As String, value As T, Optional groupName As String = "")
        Dim update_ As Boolean = True
        Dim key As String = groupName + name
        Dim cfg_ As CConfiguration
        If (ConfigCache.ContainsKey(key)) Then
            cfg_ = ConfigCache.Item(key)
        Else
            cfg_ = _retrieve(groupName, name)
        End If

        ' No existing entry means a fresh object and an insert instead of an update.
        If (cfg_ Is Nothing) Then
            cfg_ = New CConfiguration()
            update_ = False
        End If

        Dim localvalue As Object = value
        cfg_.key = name
        cfg_.groupName = groupName
        ' Dispatches on the runtime type of value, so a Nothing value throws
        ' NullReferenceException here. Only the matching field is set, and the other value fields
        ' keep their earlier contents.
        Select Case value.GetType
            Case GetType(Integer)
                cfg_.valueInt = localvalue
                cfg_.typeId = CProfileValueType.type_int
            Case GetType(Double)
                cfg_.valueDouble = localvalue
                cfg_.typeId = CProfileValueType.type_double
            ' Decimal is converted and stored as a double with type_double.
            Case GetType(Decimal)
                cfg_.valueDouble = localvalue
                cfg_.typeId = CProfileValueType.type_double
            Case GetType(Boolean)
                cfg_.valueBool = localvalue
                cfg_.typeId = CProfileValueType.type_boolean
            ' Written as text in dd.MM.yyyy, the format the generic getter parses.
            Case GetType(DateTime)
                Dim dvalue As DateTime = localvalue
                cfg_.valueString = dvalue.ToString("dd.MM.yyyy")
                cfg_.typeId = CProfileValueType.type_string
            Case Else
                cfg_.valueString = localvalue
                cfg_.typeId = CProfileValueType.type_string
        End Select
        ' After an update the old cache entry is removed, and the block below puts the same object
        ' back.
        If (update_ = True) Then
            cfg_.update()
            If (ConfigCache.ContainsKey(key)) Then
                ConfigCache.Remove(key)
            End If
        Else
            cfg_.insert()
        End If

        ' A new insert lands in the cache here, as does the object just removed after an update.
        If (Not ConfigCache.ContainsKey(key)) Then
            ConfigCache.Add(key, cfg_)
        End If

    End Sub


    ''' <summary>
    ''' The type id comes from typeDict, matched on the .NET type name such as "Int32" or "Double".
    ''' InitLookupList must have filled typeDict first. Any type without an entry throws
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Sub SysSetProfile(name As String, value As Object, Optional groupName As String = "")
        Dim update_ As Boolean = True
        Dim key As String = groupName + name
        Dim cfg_ As CConfiguration

        If (ConfigCache.ContainsKey(key)) Then
            cfg_ = ConfigCache.Item(key)
        Else
            cfg_ = _retrieve(groupName, name)
        End If

        If (cfg_ Is Nothing) Then
            cfg_ = New CConfiguration()
            update_ = False
        End If

        ' Decimal is turned into Double before the lookup, so typeDict is searched for "Double"
        ' instead.
        Dim t As Type = value.GetType
        If t.Name = "Decimal" Then
            value = CType(value, Double)
            t = value.GetType
        End If

        If (typeDict.ContainsKey(t.Name)) Then

            Dim lookupEntry As CLookup = Nothing
            ' The ContainsKey test above ensures TryGetValue finds an entry, so lookupEntry is not
            ' Nothing here.
            typeDict.TryGetValue(t.Name, lookupEntry)
            cfg_.typeId = lookupEntry.id
            cfg_.key = name
            cfg_.groupName = groupName
            Select Case t.Name
                Case "Int32"
                    cfg_.valueInt = CType(value, Integer)
                Case "Decimal", "Double"
                    cfg_.valueDouble = CType(value, Double)
                Case "Boolean"
                    cfg_.valueBool = CType(value, Boolean)
                Case Else
                    ' Any type that is not Int32, Double or Boolean but has a typeDict entry is
                    ' converted to text with CType.
                    cfg_.valueString = CType(value, String)
            End Select
        Else
            ' The message names both the missing type and the configuration name.
            Throw New NullReferenceException(String.Format("Der Typ {0} für die Konfiguration {1} existiert nicht. Bitte melden Sie diesen Fehler support@helpdesk.example", t.Name, name))
        End If

        If (update_ = True) Then
            cfg_.update()
            If (ConfigCache.ContainsKey(key)) Then
                ConfigCache.Remove(key)
            End If
        Else
            cfg_.insert()
        End If

        If (Not ConfigCache.ContainsKey(key)) Then
            ConfigCache.Add(key, cfg_)
        End If

    End Sub


End Class
