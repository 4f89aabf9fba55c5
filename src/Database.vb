''' <summary>
''' Keeps a list of named database files and hands out connections, connection strings and version
''' text by internal name. Create returns one shared manager instance. Init registers the system,
''' artikel, service and rechnung databases, while InitConfig registers the config database and then
''' has CConfiguration load its type lookup and value cache, so InitConfig must precede cached
''' configuration reads. Each CDatabase keeps its password encrypted and decrypts it into a
''' connection string only when one is asked for.
''' </summary>
Public NotInheritable Class CDatabaseManager

    ''' <summary>
    ''' Kept in registration order. FindDBase returns the first entry with a given name, so a
    ''' repeated name hides later entries.
    ''' </summary>
    Private Sources As New List(Of CDatabase)

    Public Shared [this] As CDatabaseManager

    Friend ReadOnly Property DbList As List(Of CDatabase)
        Get
            Return Sources
        End Get
    End Property

    ''' <summary>
    ''' Reads the AppDomain's "DataDirectory" data slot and gives Nothing if it was never set.
    ''' </summary>
    Public ReadOnly Property DataDirectory As String
        Get
            Return System.AppDomain.CurrentDomain.GetData("DataDirectory")
        End Get
    End Property

    ''' <summary>
    ''' Makes the manager on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function Create() As CDatabaseManager
        If ([this] Is Nothing) Then
            [this] = New CDatabaseManager()
        End If

        Return [this]
    End Function

    ''' <summary>
    ''' Only the rechnung database receives a password, taken from _credp_ in encrypted form. The
    ''' version strings are stored on each CDatabase and are not compared here.
    ''' </summary>
    Public Sub Init(_credp_ As String, _sysGRp_ As String)

        RegisterDBaseAndUpdate("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=|DataDirectory|\sms_pro_system.accdb", "system", "sms_pro_system.accdb", "1.0.0.3")

        RegisterDBaseAndUpdate("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=|DataDirectory|\sms_pro_artikel.accdb", "artikel", "sms_pro_artikel.accdb", "1.0.0.5")
        RegisterDBaseAndUpdate("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=|DataDirectory|\sms_pro_service.accdb", "service", "sms_pro_service.accdb", "1.0.0.5")
        RegisterDBaseAndUpdate("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=|DataDirectory|\sms_pro_credit.accdb", "rechnung", "sms_pro_credit.accdb", "1.0.0.27", _credp_)
    End Sub

    ''' <summary>
    ''' The config database is added before CConfiguration is touched, because that class creates
    ''' sessions named "config" on first use.
    ''' </summary>
    Public Sub InitConfig()
        ' only create DBase access here
        Dim confDB As New CDatabase("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=|DataDirectory|\sms_pro_config.accdb", "config", "sms_pro_config.accdb", "1.0.0.2")
        Add(confDB)
        CConfiguration.InitLookupList()
        ' now some initial configurations must be read from the database
        CConfiguration.InitConfigCache()
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the result of RegisterDBase with no further step.
    ''' </summary>
    Protected Function RegisterDBaseAndUpdate(_conn As String, _name As String, _filename As String, _requiredVersion As String, Optional _pwd_ As String = "") As CDatabase
        Dim newDB As CDatabase = RegisterDBase(_conn, _name, _filename, _requiredVersion, _pwd_)
        Return newDB
    End Function

    Protected Function RegisterDBase(_conn As String, _name As String, _filename As String, _requiredVersion As String, Optional _pwd_ As String = "") As CDatabase
        Dim newDB As CDatabase = New CDatabase(_conn, _name, _filename, _requiredVersion, _pwd_)

        Add(newDB)

        Return newDB
    End Function

    ''' <summary>
    ''' Returns a new connection that is not yet opened, or Nothing when no database has that name.
    ''' The caller owns and disposes it.
    ''' </summary>
    Public Function GetConnection(_name As String, Optional pwd As String = "") As OleDb.OleDbConnection
        Dim db As CDatabase = FindDBase(_name)

        GetConnection = Nothing

        If (Not db Is Nothing) Then
            GetConnection = db.GetConnection()
        End If
    End Function
    ''' <summary>
    ''' Gives an empty string for an unknown name, and includes the decrypted password when the
    ''' database has one.
    ''' </summary>
    Public Function GetConnectionString(_name As String, Optional pwd As String = "") As String
        Dim db As CDatabase = FindDBase(_name)

        GetConnectionString = ""

        If (Not db Is Nothing) Then
            GetConnectionString = db.ConnectionString
        End If
    End Function

    ''' <summary>
    ''' Each call builds a fresh CVersion over a new connection, through CDatabase.Str.
    ''' </summary>
    Public Function GetStr(_name As String) As String
        Dim db As CDatabase = FindDBase(_name)
        If (Not db Is Nothing) Then
            Return db.Str
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Scans the list in order and compares names with =, so the first exact match wins. It returns
    ''' Nothing when no name matches.
    ''' </summary>
    Protected Function FindDBase(_name As String) As CDatabase
        Dim i As Integer

        FindDBase = Nothing
        For i = 0 To Sources.Count - 1
            If (Sources(i).InternalName = _name) Then
                FindDBase = Sources(i)
                Exit For
            End If
        Next
    End Function

    Protected Sub Add(member As CDatabase)
        Sources.Add(member)
    End Sub

    Public Sub CopyContentFromSystemToTable(targetDatabase As CDatabase)

    End Sub

End Class

''' <summary>
''' Holds one database's connection string, internal name, file name, required version and encrypted
''' password.
''' </summary>
Public NotInheritable Class CDatabase
    Protected _ConnectionString As String
    Protected _InternalName As String
    Protected _Filename As String
    Protected _Version As CVersion
    Protected _reqVer As String

    ''' <summary>
    ''' The password is kept exactly as passed and is decrypted only when pwd is read.
    ''' </summary>
    Sub New(_connString As String, _name As String, _filename_ As String, _requiredVersion As String, Optional _pwd_ As String = "")
        Me.ConnectionString = _connString
        Me.InternalName = _name
        Me.FileName = _filename_
        RequiredVersion = _requiredVersion
        __pwd = _pwd_
    End Sub

    Friend Function checkForDBUpdate() As Boolean

        Return False

    End Function

    Private __pwd As String
    ''' <summary>
    ''' Decrypts with a CCryptWrapper keyed on the current year as text, built again on each read.
    ''' An empty stored password yields "".
    ''' </summary>
    Private ReadOnly Property pwd As String
        Get
            Dim _pwd_UNPROTECTED As String = ""

            If __pwd <> String.Empty Then
                Dim cw As New CCryptWrapper(Now.Year.ToString())
                _pwd_UNPROTECTED = cw.DecryptData(__pwd)
            End If

            Return _pwd_UNPROTECTED
        End Get
    End Property


    ''' <summary>
    ''' Writes the resolved data directory into the stored string itself, so later reads of
    ''' ConnectionString no longer contain the |DataDirectory| placeholder.
    ''' </summary>
    Public Function GetConnection() As OleDb.OleDbConnection
        _ConnectionString = _ConnectionString.Replace("|DataDirectory|", CApplicationManager.DataDirectory)
        Dim _builder As New System.Data.OleDb.OleDbConnectionStringBuilder(_ConnectionString)

        Dim _pwd_UNPROTECTED As String = pwd

        If (_pwd_UNPROTECTED <> "") Then
            ' The password is added through the connection string builder under the key "Jet
            ' OLEDB:Database Password".
            _builder("Jet OLEDB:Database Password") = _pwd_UNPROTECTED
        End If

        Dim conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(_builder.ConnectionString)

        Return conn
    End Function

    ''' <summary>
    ''' Rewrites the given connection's string with the decrypted password added. Without a password
    ''' the string is only passed through the builder.
    ''' </summary>
    Public Sub UnlockConnection(ByRef con As OleDb.OleDbConnection)
        Dim _builder As New System.Data.OleDb.OleDbConnectionStringBuilder(con.ConnectionString)

        Dim _pwd_UNPROTECTED As String = pwd

        If (_pwd_UNPROTECTED <> "") Then
            _builder("Jet OLEDB:Database Password") = _pwd_UNPROTECTED
        End If

        con.ConnectionString = _builder.ConnectionString

    End Sub

    ''' <summary>
    ''' Each read replaces _Version with a CVersion built on a new connection.
    ''' </summary>
    Friend ReadOnly Property Str As String
        Get
            _Version = New CVersion(GetConnection())
            Return _Version.Str
        End Get
    End Property

    ''' <summary>
    ''' Only stored here; nothing in this class compares it with the file's actual version.
    ''' </summary>
    Friend Property RequiredVersion As String
        Get
            Return _reqVer
        End Get
        Set(value As String)
            _reqVer = value
        End Set
    End Property


    ''' <summary>
    ''' The getter decrypts the password on each read and adds it to the returned text, while the
    ''' setter stores the raw text unchanged.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            If pwd <> "" Then
                Dim _builder As New System.Data.OleDb.OleDbConnectionStringBuilder(_ConnectionString)

                Dim _pwd_UNPROTECTED As String = pwd

                If (_pwd_UNPROTECTED <> "") Then
                    _builder("Jet OLEDB:Database Password") = _pwd_UNPROTECTED
                End If

                Return _builder.ConnectionString
            Else
                Return _ConnectionString
            End If
        End Get

        Set
            _ConnectionString = Value
        End Set
    End Property

    Public Property InternalName As String
        Get
            Return _InternalName
        End Get
        Set(value As String)
            _InternalName = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            _Filename = value
        End Set
    End Property


End Class
