''' <summary>
''' Loads, saves and lists the VAT rate rows of the mwst_satz table, each holding its income,
''' expense and product accounts for one account frame. It also offers static helpers for net, gross
''' and tax amounts. Every database call runs the same session sequence: PrepareSelect, then
''' AddParam in placeholder order, then ExecuteSelect, then Read or GetId, then FinishSelect, or
''' AbortSelect when an exception is caught. Failures are not rethrown; they set hasError and
''' errMessage on the instance, or the shared _hasError and _errMessage for static lookups. Instance
''' methods use the session picked by the session property, while the static retrieve functions
''' always query the shared system session.
''' </summary>
Public Class CVatData
    Inherits CDbSessionObject

    Public id_intern As Integer
    Public vatValue As Decimal
    Public vatDefault As Boolean
    Public vatText As String
    Public accountIncome As String
    Public accountExpense As String
    Public accountIncomeProduct As String
    Public accountExpenseProduct As String
    Public accountFrame As String

    ''' <summary>
    ''' When set through ConnectToSession, this takes precedence over _session for all instance
    ''' reads and writes, and it is shared by every CVatData object.
    ''' </summary>
    Friend Shared _connectedSession As CDbSession = Nothing
    ''' <summary>
    ''' Shared fallback session named "system"; the static retrieve functions use it directly
    ''' whether or not a session is connected.
    ''' </summary>
    Friend Shared _session As New CDbSession("system")

    ''' <summary>
    ''' Redirects every instance of this class, not just one object, to sess until
    ''' DisconnectFromSession clears it again.
    ''' </summary>
    Public Shared Sub ConnectToSession(ByRef sess As CDbSession)
        _connectedSession = sess
    End Sub

    Public Shared Sub DisconnectFromSession()
        _connectedSession = Nothing
    End Sub

    Protected Overrides ReadOnly Property tablename As String
        Get
            Return "mwst_satz"
        End Get
    End Property

    Protected Overrides ReadOnly Property session As CDbSession
        Get
            If _connectedSession IsNot Nothing Then Return _connectedSession Else Return _session
        End Get
    End Property

    Public Sub New()
        Me.clear()
    End Sub

    ''' <summary>
    ''' Sets id and accountFrame before retrieve because the query filters on both; when nothing
    ''' matches, the object ends up cleared with id 0.
    ''' </summary>
    Public Sub New(ByVal _id As Integer, ByVal _accountFrame As String)
        Me.clear()
        Me.id = _id
        Me.accountFrame = _accountFrame
        Me.retrieve()
    End Sub

    ''' <summary>
    ''' Resets every data field and the error state but leaves id untouched, which is why retrieve
    ''' zeroes id itself before calling clear.
    ''' </summary>
    Public Overrides Sub clear()
        id_intern = 0
        vatValue = 0
        vatDefault = False
        vatText = ""
        accountIncome = ""
        accountExpense = ""
        accountFrame = ""
        hasError = False
        errMessage = ""
        accountIncomeProduct = ""
        accountExpenseProduct = ""
    End Sub

    ''' <summary>
    ''' Copies all values, including id, from sourceVat, but starts with a fresh error state instead
    ''' of copying the one on the source.
    ''' </summary>
    Public Sub Assign(ByVal sourceVat As CVatData)
        With sourceVat
            Me.id = .id
            id_intern = .id_intern
            vatValue = .vatValue
            vatDefault = .vatDefault
            vatText = .vatText
            accountIncome = .accountIncome
            accountExpense = .accountExpense
            accountFrame = .accountFrame
            hasError = False
            errMessage = ""
            accountIncomeProduct = .accountIncomeProduct
            accountExpenseProduct = .accountExpenseProduct
        End With
    End Sub

    ''' <summary>
    ''' The value of id, not id_intern, is bound to the id_intern column, together with
    ''' accountFrame. On a match, readData fills every field from the current row, including the
    ''' database id.
    ''' </summary>
    Public Overrides Sub retrieve()
        hasError = False
        With session
            Try
                .PrepareSelect("SELECT * FROM " + tablename + " WHERE (id_intern=@p1) AND (accountFrame=@p2)")
                .AddParam("id_intern", Me.id, DbType.Int32, DataRowVersion.Original, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("accountFrame", Me.accountFrame, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                If (.Read) Then
                    Me.readData(session)
                Else
                    ' Set explicitly because clear does not reset id; clear also empties
                    ' accountFrame, so the requested frame is not kept after a miss.
                    id = 0
                    Me.clear()
                End If
                .FinishSelect()
            Catch exc As Exception
                hasError = True
                errMessage = exc.Message
                .AbortSelect()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Writes the current fields as a new row; id_intern is stored as set, while id is replaced
    ''' with the value GetId returns after the insert.
    ''' </summary>
    Public Sub insert()
        hasError = False
        With session
            Try
                ' default is bracketed because it is an SQL keyword; the AddParam calls below
                ' follow the @p1 to @p9 placeholder order.
                .PrepareSelect("INSERT INTO mwst_satz (id_intern, bezeichnung, value, [default], income,expense,accountFrame,incomeProduct,expenseProduct) " &
                              "VALUES (@p1, @p2, @p3,@p4,@p5,@p6,@p7,@p8,@p9)")
                .AddParam("id_intern", id_intern, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("bezeichnung", vatText, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("value", vatValue, DbType.Decimal, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("default", vatDefault, DbType.Boolean, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("income", accountIncome, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("expense", accountExpense, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("accountFrame", accountFrame, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("incomeProduct", accountIncomeProduct, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("expenseProduct", accountExpenseProduct, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                Me.id = .GetId
                .FinishSelect()
            Catch exc As Exception
                .AbortSelect()
                hasError = True
                errMessage = exc.Message
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Reads the current row of sess, so it belongs after a successful Read; column names differ
    ''' from field names, for example bezeichnung fills vatText and income fills accountIncome.
    ''' </summary>
    Public Overrides Sub readData(ByRef sess As CDbSession)
        With sess
            id = .Value("id", DbType.Int32)
            id_intern = .Value("id_intern", DbType.Int32)
            vatText = .Value("bezeichnung", DbType.AnsiString)
            vatValue = .Value("value", DbType.Decimal)
            vatDefault = .Value("default", DbType.Boolean)
            accountIncome = .Value("income", DbType.AnsiString)
            accountExpense = .Value("expense", DbType.AnsiString)
            accountFrame = .Value("accountFrame", DbType.AnsiString)
            accountIncomeProduct = .Value("incomeProduct", DbType.AnsiString)
            accountExpenseProduct = .Value("expenseProduct", DbType.AnsiString)
        End With
    End Sub

    ''' <summary>
    ''' Returns Nothing when ExecuteSelect reports failure, an emptied list when an exception occurs
    ''' after the list was made, and otherwise one new object per row. An empty _accountFrame means
    ''' no filter, so the rates of every frame are returned.
    ''' </summary>
    Public Shared Function retrieveList(Optional _accountFrame As String = "") As List(Of CVatData)
        Dim res As List(Of CVatData) = Nothing
        _hasError = False
        With _session
            Dim vatdata As CVatData = Nothing
            Try
                If (_accountFrame = "") Then
                    .PrepareSelect("SELECT * FROM mwst_satz")
                Else
                    .PrepareSelect("SELECT * FROM mwst_satz WHERE accountFrame=@p1")
                    .AddParam("accountFrame", _accountFrame, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                End If
                If (.ExecuteSelect = True) Then
                    res = New List(Of CVatData)
                    While (.Read) = True
                        vatdata = New CVatData()
                        vatdata.readData(_session)
                        res.Add(vatdata)
                    End While
                End If
                .FinishSelect
            Catch exc As Exception
                .AbortSelect
                _hasError = True
                _errMessage = exc.Message
                If (res IsNot Nothing) Then
                    res.Clear
                End If
            End Try
        End With
        Return res
    End Function

    ''' <summary>
    ''' Reads every row and overwrites res with each row flagged default, so when several rows are
    ''' flagged the last one read wins. If none is flagged, res stays a cleared object; it is
    ''' Nothing when ExecuteSelect fails or an exception comes before it is created.
    ''' </summary>
    Public Shared Function retrieveDefaultVAT() As CVatData
        Dim res As CVatData = Nothing
        _hasError = False
        With _session
            Try
                .PrepareSelect("SELECT * FROM mwst_satz")
                If (.ExecuteSelect = True) Then
                    res = New CVatData()
                    While (.Read) = True
                        If (.Value("default", DbType.Boolean)) Then
                            res.readData(_session)
                        End If
                    End While
                End If
                .FinishSelect
            Catch exc As Exception
                .AbortSelect
                _hasError = True
                _errMessage = exc.Message
            End Try
        End With
        Return res
    End Function

    ''' <summary>
    ''' Always returns an object: the first row whose value equals the given rate, or a cleared
    ''' object when none matches. On an exception, the error is recorded both in the shared fields
    ''' and on the returned object, which GetVATid checks.
    ''' </summary>
    Public Shared Function retrieveByValue(ByVal value As Decimal) As CVatData
        Dim res As CVatData = New CVatData()
        _hasError = False
        With _session
            Try
                .PrepareSelect("SELECT * FROM mwst_satz WHERE value=@p")
                .AddParam("value", value, DbType.Decimal, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                If (.ExecuteSelect = True) Then
                    If (.Read()) Then
                        res.readData(_session)
                    End If
                End If
                .FinishSelect()
            Catch exc As Exception
                .AbortSelect
                _hasError = True
                _errMessage = exc.Message
                res.hasError = True
                res.errMessage = exc.Message
            End Try
        End With
        Return res
    End Function

    Public Sub update()
        hasError = False
        With session
            Try
                .PrepareSelect("UPDATE mwst_satz SET id_intern=@p0, bezeichnung=@p1, " &
                              "value=@p2, [default]=@p3, income=@p4, expense=@p5, accountFrame=@p6, " &
                              "incomeProduct=@p7, expenseProduct=@p8 WHERE id=@p30")
                .AddParam("id_intern", Me.id_intern, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("bezeichnung", Me.vatText, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("value", Me.vatValue, DbType.Decimal, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("default", Me.vatDefault, DbType.Boolean, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("income", Me.accountIncome, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("expense", Me.accountExpense, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("accountFrame", Me.accountFrame, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("incomeProduct", Me.accountIncomeProduct, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("expenseProduct", Me.accountExpenseProduct, DbType.AnsiString, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .AddParam("id", Me.id, DbType.Int32, DataRowVersion.Original, OleDb.OleDbType.Error, ParameterDirection.Input, True, 2)
                .ExecuteSelect()
                .FinishSelect()
            Catch exc As Exception
                .AbortSelect()
                hasError = True
                errMessage = exc.Message
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Extracts the VAT contained in a gross sum, rounded to cents: for 19 percent and 119.00 the
    ''' result is 119 * 19 / 119 = 19.00.
    ''' </summary>
    Public Shared Function calcVat(ByVal vatValue As Decimal, ByVal sum As Decimal) As Decimal
        Return Math.Round(sum * vatValue / (vatValue + 100), 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Adds VAT to a net sum: 100.00 at 19 percent gives 100 * 1.19 = 119.00, rounded half away
    ''' from zero to two places.
    ''' </summary>
    Public Shared Function calcBrutto(ByVal vatValue As Decimal, ByVal sum As Decimal) As Decimal
        Return Math.Round(sum * (1 + (vatValue / 100)), 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Rebuilds the gross amount from a VAT amount and its rate, without rounding: 19.00 at 19
    ''' percent gives 19 * 119 / 19 = 119. A zero rate returns 0 instead of dividing by zero.
    ''' </summary>
    Public Shared Function calcValue(ByVal vatValue As Decimal, ByVal vatPercent As Decimal) As Decimal
        Dim res As Decimal = 0
        If (vatPercent <> 0) Then
            res = (vatValue * (100 + vatPercent)) / vatPercent
        Else
            res = 0
        End If
        Return res
    End Function

    ''' <summary>
    ''' Gives the same result as calcVat by another formula: 119.00 at 19 percent gives 119 * (1 -
    ''' 100/119), which rounds to 19.00. Any rate of zero or below yields 0.
    ''' </summary>
    Public Shared Function calcVatValue(ByVal value As Decimal, ByVal vatPercent As Decimal) As Decimal
        Dim res As Decimal = 0
        If (vatPercent > 0) Then
            Dim tmp As Decimal = (1 - (100 / (100 + vatPercent)))
            res = Math.Round((value * tmp), 2, MidpointRounding.AwayFromZero)
        Else
            res = 0
        End If
        Return (res)
    End Function

    ''' <summary>
    ''' Returns 0 when retrieveByValue reports an error; otherwise returns the id of the object it
    ''' produced.
    ''' </summary>
    Public Shared Function GetVATid(ByVal value As Decimal) As Integer
        Dim res As Integer = 0
        Dim sm As CVatData = retrieveByValue(value)
        If (sm.hasError = False) Then
            res = sm.id
        End If
        Return (res)
    End Function
End Class
