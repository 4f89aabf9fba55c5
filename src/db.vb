' Loads database rows into objects derived from CDbSessionObject through a CDbSession, and defines
' the lookup items that turn ids into display text. Each query runs the same sequence on the
' session: PrepareSelect, AddParam for each placeholder, ExecuteSelect, a Read loop that calls
' readData for each row, then FinishSelect. On an exception, AbortSelect runs instead and the
' error flag and message are set. The generic retriever uses a sample object's session, table name
' and clone, while CSkrData handles the account table with its own shared sessions.
Imports System
Imports System.Collections.Generic

Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' generic class for retrieving a list of entities from the database
''' </summary>
Public Class CDbListRetriever(Of T As CDbSessionObject)
	''' <summary>
	''' default constructor
	''' </summary>
	Public Sub New()
	End Sub
	''' <summary>
	''' selects rows from the demand table depending on the given filter parameters
	''' </summary>
	''' <param name="sampleObject">an empty object of type T (to access the database session)</param>
	''' <param name="id">id of the record when given</param>
	''' <param name="orderByField">order by clause</param>
	''' <returns>List of found objects</returns>
	Public Function retrieveList(ByVal sampleObject As T, ByVal id As Integer, Optional ByVal orderByField As String = "") As List(Of CDbSessionObject)
		' Stays Nothing when ExecuteSelect returns false, so callers must tell Nothing apart from
		' an empty list.
		Dim retValue As List(Of CDbSessionObject) = Nothing
		sampleObject.hasError = False
		Dim sess As CDbSession = sampleObject.DbgSession
		Try
			' The order clause is appended verbatim, and an empty string adds nothing. For
			' example, table skr with order "konto" gives "SELECT * FROM skr WHERE id=@p1 ORDER BY
			' konto".
			sess.PrepareSelect(String.Format("SELECT * FROM {0} WHERE id=@p1{1}", sampleObject.DbgTablename, IIf(orderByField <> "", " ORDER BY " + orderByField, "")))
			sess.AddParam("id", id, DbType.AnsiString, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			If sess.ExecuteSelect() Then
				retValue = New List(Of CDbSessionObject)
				While sess.Read()
					' Each row needs a fresh object from clone. A Nothing result is thrown as an
					' exception, which is handled by the catch block below.
					Dim o As T = sampleObject.clone()
					If o Is Nothing Then
						Throw New Exception("sample object has no clone method")
					End If
					' readData reads the row the session is positioned on, so it must run after
					' Read and before the next Read.
					o.readData(sampleObject.DbgSession)
					retValue.Add(o)
				End While
			End If
			sess.FinishSelect()
		Catch ex As Exception
			' On failure the select is aborted, not finished, and the partly filled list is
			' emptied, so the caller gets an empty list with hasError set on the sample object.
			sess.AbortSelect()
			sampleObject.hasError = True
			sampleObject.errMessage = ex.Message
			If (retValue IsNot Nothing) Then
				retValue.Clear()
			End If
		End Try
		sess = Nothing
		Return retValue
	End Function
	''' <summary>
	''' selects rows from the demand table depending on the given filter parameters
	''' </summary>
	''' <param name="sampleObject">an empty object of type T (to access the database session)</param>
	''' <param name="where">custom where tupel with where clauses and parameters</param>
	''' <param name="orderByField">order by clause</param>
	''' <returns>List of found objects</returns>
	Public Function retrieveList(ByVal sampleObject As T, ByVal where As CDbSession.CWhereTupel, Optional ByVal orderByField As String = "") As List(Of CDbSessionObject)
		Dim retValue As List(Of CDbSessionObject) = Nothing
		sampleObject.hasError = False
		Dim sess As CDbSession = sampleObject.DbgSession
		Try
			' where.where is inserted with no separator, so it must start with its own space and
			' WHERE keyword, or be empty to select every row of the table.
			sess.PrepareSelect(String.Format("SELECT * FROM {0}{1}{2}", sampleObject.DbgTablename, where.where, IIf(orderByField <> "", " ORDER BY " + orderByField, "")))
			' The tuple's parameters are added in list order and must match the placeholders in
			' the where text.
			For Each par As OleDbParameter In where.paramL
				sess.AddParam(par)
			Next
			If sess.ExecuteSelect() Then
				retValue = New List(Of CDbSessionObject)
				While sess.Read()
					Dim o As T = sampleObject.clone()
					If o Is Nothing Then
						Throw New Exception("sample object has no clone method")
					End If
					o.readData(sampleObject.DbgSession)
					retValue.Add(o)
				End While
			End If
			sess.FinishSelect()
		Catch ex As Exception
			sess.AbortSelect()
			sampleObject.hasError = True
			sampleObject.errMessage = ex.Message
			If (retValue IsNot Nothing) Then
				retValue.Clear()
			End If
		End Try
		sess = Nothing
		Return retValue
	End Function
End Class

''' <summary>
''' class for a list item
''' </summary>
Public Class CLookup
	Private _id As Integer
	Private _description As String
	Private _transid As Integer
	Private _transtab As String

	Friend Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal Value As Integer)
			_id = Value
		End Set
	End Property
	Friend Property description() As String
		Get
			Return _description
		End Get
		Set(ByVal Value As String)
			_description = Value
		End Set
	End Property
	Friend Property transid() As Integer
		Get
			Return _transid
		End Get
		Set(ByVal Value As Integer)
			_transid = Value
		End Set
	End Property
	Friend Property transtab() As String
		Get
			Return _transtab
		End Get
		Set(ByVal Value As String)
			_transtab = Value
		End Set
	End Property
	Public Sub New(ByVal idInt As Integer, ByVal descriptionStr As String)
		id = idInt
		description = descriptionStr
	End Sub

	''' <summary>
	''' get description string for given lookup id out of list of lookups
	''' </summary>
	Public Shared Function GetLookupDescriptionFromLookupList(ByVal id As Integer, ByVal lookups As List(Of CLookup)) As String
		' Returns "-" when the list is Nothing or the id is zero or negative. It returns "Wert
		' gelöscht" when a positive id is not in the list. For example, id 3 with a list holding
		' ids 1 and 2 gives "Wert gelöscht".
		Dim retVal As String = "-"
		If (lookups IsNot Nothing AndAlso id > 0) Then
			' With duplicate ids, the first matching item supplies the description.
			Dim lookup = lookups.FirstOrDefault(Function(l) l.id = id)
			If (lookup IsNot Nothing) Then
				retVal = lookup.description
			Else
				retVal = "Wert gelöscht"
			End If
		End If
		Return retVal
	End Function
End Class
''' <summary>
''' extended class for a list item
''' </summary>
Public Class CLookupExtended
	Inherits CLookup

	Private _externallyManaged As Boolean
	Private _visible As Boolean

	Public Sub New(ByVal idInt As Integer, ByVal descriptionStr As String)
		MyBase.New(idInt, descriptionStr)
	End Sub

	Public Sub New(ByVal idInt As Integer, ByVal descriptionStr As String, ByVal externallyManaged As Boolean, ByVal visible As Boolean)
		MyBase.New(idInt, descriptionStr)
		_externallyManaged = externallyManaged
		_visible = visible
	End Sub
	Friend Property ExternallyManaged As Boolean
		Get
			Return Me._externallyManaged
		End Get
		Set(ByVal value As Boolean)
			Me._externallyManaged = value
		End Set
	End Property

	Friend Property Visible As Boolean
		Get
			Return Me._visible
		End Get
		Set(ByVal value As Boolean)
			Me._visible = value
		End Set
	End Property
End Class


''' <summary>
''' database object class for table 'skr'
''' </summary>
Public Class CSkrData
	Inherits CDbSessionObject

	Public account, accountName, description As String
	Public accountType, accountGroup As Integer
	Public vatset As Integer
	Public incomeYN As Boolean
	Public accountFrame As String
	Public specialChoice As Boolean
	''' <summary>
	''' When set, this session replaces the default one for instance members through the session
	''' property. The shared retrieveList methods still always use _session.
	''' </summary>
	Friend Shared _connectedSession As CDbSession = Nothing
	Friend Shared _session As CDbSession = New CDbSession("rechnung")
	''' <summary>
	''' Only the reference is stored, so the connected session stays in use until
	''' DisconnectFromSession is called.
	''' </summary>
	Public Shared Sub ConnectToSession(ByRef sess As CDbSession)
		_connectedSession = sess
	End Sub
	Public Shared Sub DisconnectFromSession()
		_connectedSession = Nothing
	End Sub

	Protected Overrides ReadOnly Property tablename() As String
		Get
			Return "skr"
		End Get
	End Property
	Protected Overrides ReadOnly Property session As CDbSession
		Get
			If (_connectedSession IsNot Nothing) Then
				Return _connectedSession
			Else
				Return _session
			End If
		End Get
	End Property
	''' <summary>
	''' default constructor
	''' </summary>
	Public Sub New()
		clear()
		Me.GetTransientId()
	End Sub
	''' <summary>
	''' constructor for account record and accountframe filter
	''' </summary>
	''' <param name="_account">unique logical account</param>
	''' <param name="_accountFrame">accountframe</param>
	Public Sub New(ByVal _account As String, ByVal _accountFrame As String)
		clear()
		account = _account
		accountFrame = _accountFrame
		' retrieve looks the row up by the account and frame set just above, and clear has already
		' reset the error state.
		retrieve()
		Me.GetTransientId()
	End Sub
	''' <summary>
	''' clear values
	''' </summary>
	Public Overrides Sub clear()
		account = ""
		accountName = ""
		description = ""
		' Assigning Nothing to an Integer stores 0.
		accountType = Nothing
		accountGroup = Nothing
		vatset = 0
		incomeYN = False
		accountFrame = ""
		specialChoice = False
		hasError = False
		errMessage = ""
	End Sub
	''' <summary>
	''' insert data in database
	''' </summary>
	Public Sub insert()
		Me.hasError = False
		Dim sess As CDbSession = Me.session
		Try
			' PrepareSelect and ExecuteSelect also carry this INSERT. The id of the new row is
			' taken from the session after execution and before FinishSelect.
			sess.PrepareSelect("INSERT INTO skr (konto, kontoname, beschreibung, kontentyp, kontengruppe, einnahme, kontenrahmen, auswahl, funktion, vatset) VALUES (@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10)")
			sess.AddParam("konto", account, DbType.AnsiString, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("kontoname", accountName, DbType.AnsiString, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("beschreibung", description, DbType.AnsiString, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("kontentyp", accountType, DbType.Int32, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("kontengruppe", accountGroup, DbType.Int32, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("einnahme", incomeYN, DbType.Boolean, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("kontenrahmen", accountFrame, DbType.AnsiString, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("auswahl", specialChoice, DbType.Boolean, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			' funktion is always written as 0, and readData does not read it back.
			sess.AddParam("funktion", 0, DbType.Int32, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.AddParam("vatset", vatset, DbType.Int32, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			sess.ExecuteSelect()
			id = sess.GetId()
			sess.FinishSelect()
		Catch ex As Exception
			sess.AbortSelect()
			hasError = True
			errMessage = ex.Message
		End Try
		sess = Nothing
	End Sub
	''' <summary>
	''' read attribute values from datarow and calculation
	''' </summary>
	Public Overrides Sub readData(ByRef sess As CDbSession)
		' Maps the German column names of skr onto the fields, including id. The session must
		' already be positioned on a row by Read.
		With sess
			Me.id = .Value("id", DbType.Int32)
			Me.account = .Value("konto", DbType.AnsiString)
			Me.accountName = .Value("kontoname", DbType.AnsiString)
			Me.description = .Value("beschreibung", DbType.AnsiString)
			Me.accountType = .Value("kontentyp", DbType.Int32)
			Me.accountGroup = .Value("kontengruppe", DbType.Int32)
			Me.incomeYN = .Value("einnahme", DbType.Boolean)
			Me.accountFrame = .Value("kontenrahmen", DbType.AnsiString)
			Me.specialChoice = .Value("auswahl", DbType.Boolean)
			Me.vatset = .Value("vatset", DbType.Int32)
		End With
	End Sub
	''' <summary>
	''' retrieve one object
	''' </summary>
	Public Overrides Sub retrieve()
		Me.hasError = False
		Dim sess As CDbSession = Me.session
		Try
			sess.PrepareSelect("SELECT * FROM skr WHERE (konto=@param) AND (kontenrahmen=@p2)")
			' Only the first row of the account in its frame is read. If no row matches, the
			' fields keep their cleared values.
			sess.AddParam("konto", account, DbType.AnsiString, DataRowVersion.Original, OleDbType.Error, ParameterDirection.Input, True, 2)
			' The parameters are added in the same order as the placeholders @param and @p2 in the
			' statement.
			sess.AddParam("kontenrahmen", accountFrame, DbType.AnsiString, DataRowVersion.Original, OleDbType.Error, ParameterDirection.Input, True, 2)
			If sess.ExecuteSelect() Then
				If sess.Read() Then
					Me.readData(Me.session)
				End If
			End If
			sess.FinishSelect()
		Catch ex As Exception
			sess.AbortSelect()
			Me.hasError = True
			Me.errMessage = ex.Message
		End Try
		sess = Nothing
	End Sub
	''' <summary>
	''' retrieve list of accounts for given account frame
	''' </summary>
	Public Shared Function retrieveList(ByVal accountframe As String) As List(Of CSkrData)
		' There is no instance here, so errors are reported through the shared _hasError and
		' _errMessage.
		Dim retValue As List(Of CSkrData) = Nothing
		_hasError = False
		' Always the default session. A session attached with ConnectToSession is not used here.
		Dim sess As CDbSession = _session
		Dim o As CSkrData = Nothing
		Try
			sess.PrepareSelect("SELECT * FROM skr WHERE kontenrahmen=@p1")
			sess.AddParam("kontenrahmen", accountframe, DbType.AnsiString, DataRowVersion.Current, OleDbType.Error, ParameterDirection.Input, True, 2)
			If sess.ExecuteSelect() Then
				retValue = New List(Of CSkrData)
				While sess.Read()
					' The default constructor clears the fields before readData overwrites them
					' with the row's values.
					o = New CSkrData()
					o.readData(_session)
					retValue.Add(o)
				End While
			End If
			sess.FinishSelect()
		Catch ex As Exception
			sess.AbortSelect()
			_hasError = True
			_errMessage = ex.Message
			' A failure during the read loop leaves an empty list. A failure before the list
			' exists returns Nothing.
			If (retValue IsNot Nothing) Then
				retValue.Clear()
			End If
		End Try
		sess = Nothing
		Return retValue
	End Function
	''' <summary>
	''' retrieve list of accounts
	''' </summary>
	Public Shared Function retrieveList() As List(Of CSkrData)
		Dim retValue As List(Of CSkrData) = Nothing
		_hasError = False
		Dim sess As CDbSession = _session
		Dim o As CSkrData = Nothing
		Try
			' No filter is applied, so accounts from every account frame are returned.
			sess.PrepareSelect("SELECT * FROM skr")
			If sess.ExecuteSelect() Then
				retValue = New List(Of CSkrData)
				While sess.Read()
					o = New CSkrData()
					o.readData(_session)
					retValue.Add(o)
				End While
			End If
			sess.FinishSelect()
		Catch ex As Exception
			sess.AbortSelect()
			_hasError = True
			_errMessage = ex.Message
			If (retValue IsNot Nothing) Then
				retValue.Clear()
			End If
		End Try
		sess = Nothing
		Return retValue
	End Function
End Class
