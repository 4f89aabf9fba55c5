' Holds a four-part version number (main.major.minor.patch) and keeps it in a row of the version
' table. The same numbers can be set or read as a dotted string through Str, or as one packed
' integer through Int. Equal compares a dotted string with the current values using that packing.
' The connection constructor reads the first row and inserts one when the table was readable but
' gave no row with a positive id and main. UpdateVersion writes the current parts back to the row
' with the stored id.
Partial Public Class CVersion
    Inherits CDbObjectGeneric

    Public main As Integer
    Public major As Integer
    Public minor As Integer
    Public patch As Integer
    ''' <summary>
    ''' Database key of the version row; it stays 0 until RetrieveVersion or CreateVersion sets it,
    ''' and UpdateVersion targets it.
    ''' </summary>
    Public id As Integer

    Public Sub New()
        main = 0
        major = 0
        minor = 0
        patch = 0
    End Sub

    Public Sub New(ByVal _version As String)
        Me.Str = _version
    End Sub

    Public Sub New(ByVal _version As Integer)
        Me.Int = _version
    End Sub

    Public Sub New(ByVal _main As Integer, ByVal _major As Integer, ByVal _minor As Integer, ByVal _patch As Integer)
        main = _main
        major = _major
        minor = _minor
        patch = _patch
    End Sub

    Public Sub New(ByVal ver As CVersion)
        main = ver.main
        major = ver.major
        minor = ver.minor
        patch = ver.patch
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Str
    End Function

    Public Property Str As String
        Get
            Return (main.ToString + "." + major.ToString + "." + minor.ToString + "." + patch.ToString)
        End Get
        Set(value As String)
            ' Only a string with exactly four dot-separated parts changes the fields; any other
            ' string leaves them as they were. Val turns a non-numeric part into 0.
            Dim parts As String() = value.Split("."c)
            If (parts.Length = 4) Then
                main = Val(parts(0))
                major = Val(parts(1))
                minor = Val(parts(2))
                patch = Val(parts(3))
            End If
        End Set
    End Property

    Public Property Int As Integer
        Get
            Return Hash(main, major, minor, patch)
        End Get
        Set(value As Integer)
            main = (value \ 100000000)
            value -= main * 100000000
            major = (value \ 1000000)
            value -= major * 1000000
            minor = (value \ 1000)
            patch = value - minor * 1000
        End Set
    End Property

    ''' <summary>
    ''' True only for a version loaded from or inserted into the table whose main part is at least
    ''' 1.
    ''' </summary>
    Friend ReadOnly Property IsCorrect() As Boolean
        Get
            Return id > 0 And main > 0
        End Get
    End Property

    ''' <summary>
    ''' connection and transaction are set before any query runs, because RetrieveVersion and
    ''' CreateVersion run on them.
    ''' </summary>
    Public Sub New(ByVal _connection As OleDb.OleDbConnection, Optional _transaction As OleDb.OleDbTransaction = Nothing)
        connection = _connection
        transaction = _transaction
        Me.Initialize()
        ' If the table was read but no usable row was found, main is set to 1 and a new row is
        ' inserted. major, minor and patch keep the values read, which are 0 when no row exists.
        ' When the insert fails, Initialize zeroes everything again.
        If Me.RetrieveVersion() AndAlso Me.IsCorrect = False Then
            main = 1
            Me.CreateVersion()
        End If
    End Sub

    Public Sub Initialize()
        main = 0
        major = 0
        minor = 0
        patch = 0
        id = 0
    End Sub

    ''' <summary>
    ''' Takes only the first row read. Returns True even when the table has no rows, leaving the
    ''' fields at zero; False means the query threw.
    ''' </summary>
    Private Function RetrieveVersion() As Boolean
        Try
            Me.PrepareSelect("SELECT * FROM version")
            If (Me.ExecuteSelect() AndAlso Me.Read) Then
                main = Me.Value("main", "Int32")
                major = Me.Value("major", "Int32")
                minor = Me.Value("minor", "Int32")
                patch = Me.Value("patch", "Int32")
                id = Me.Value("id", "Int32")
            End If
            Me.FinishSelect()
            Return (True)
        Catch exc As Exception
            Me.AbortSelect()
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the current parts and stores the generated key in id; on failure all fields, id
    ''' included, are reset to zero.
    ''' </summary>
    Private Function CreateVersion() As Boolean
        Try
            Me.PrepareSelect("INSERT INTO version (main, major, minor, patch) VALUES (@p1, @p2, @p3, @p4)")
            Me.AddParam("main", main, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("major", major, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("minor", minor, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("patch", patch, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.ExecuteSelect()
            id = Me.GetId()
            Me.FinishSelect()
            Return (True)
        Catch exc As Exception
            Me.AbortSelect()
            Me.Initialize()
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the current four parts to the row whose key equals id; returns False only when an
    ''' exception is caught.
    ''' </summary>
    Friend Function UpdateVersion() As Boolean
        Try
            Me.PrepareSelect("UPDATE version SET main=@p1, major=@p2, minor=@p3, patch=@p4 WHERE id=@p5")
            Me.AddParam("main", main, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("major", major, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("minor", minor, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("patch", patch, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.AddParam("id", id, DbType.Int32, DataRowVersion.Current, OleDb.OleDbType.Error, ParameterDirection.Input, True)
            Me.ExecuteSelect()
            Me.FinishSelect()
            Return (True)
        Catch exc As Exception
            Me.AbortSelect()
            Return (False)
        End Try
    End Function

    Private Function Hash(ByVal m1 As Integer, ByVal m2 As Integer, ByVal m3 As Integer, ByVal m4 As Integer) As Long
        Return (m1 * 100000000 + m2 * 1000000 + m3 * 1000 + m4)
    End Function

    Friend Function Equal(ByVal otherVersionString As String) As Integer
        Dim res As Integer = -1

        If (otherVersionString <> "") Then
            Dim parts = otherVersionString.Split("."c)
            If (parts.Length = 4) Then
                Dim tmain As Integer = Val(parts(0))
                Dim tmajor As Integer = Val(parts(1))
                Dim tminor As Integer = Val(parts(2))
                Dim tpatch As Integer = Val(parts(3))
                If (tmain = main And tmajor = major And tminor = minor And tpatch = patch) Then
                    res = 0
                ElseIf (Hash(tmain, tmajor, tminor, tpatch) > Hash(main, major, minor, patch)) Then
                    res = 1
                Else
                    res = -1
                End If
            End If
        End If

        Return (res)
    End Function

    Friend Function UpdateSchema(ByVal oldVersion As String) As Boolean
        Return (True)
    End Function

    Friend Sub IncPatch()
        patch += 1
    End Sub

    Friend Sub IncMinor()
        minor += 1
        patch = 0
    End Sub

    Friend Sub IncMajor()
        major += 1
        minor = 0
        patch = 0
    End Sub

    Friend Sub IncMain()
        main += 1
        major = 0
        minor = 0
        patch = 0
    End Sub

End Class
