''' <summary>
''' The database registry, the version records and the update list.
''' </summary>
Public Class RegistryTests

    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub DataDirectory_IsKeptOrElseTheProgramsFolder()
        ' DataDirectory starts as the test folder. Once the AppDomain value is cleared, Initialize
        ' falls back to the program's base directory.
        Assert.Equal(Folder, CApplicationManager.DataDirectory)
        AppDomain.CurrentDomain.SetData("DataDirectory", Nothing)
        CApplicationManager.Initialize()
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory, CApplicationManager.DataDirectory)
    End Sub

    <Fact>
    Public Sub Registry_GivesConnectionsAndStoredVersionsByName()
        ' The version comes from each database's own version table, so the patch edit shows up in
        ' GetStr.
        Sql(DbFile("sms_pro_system"), "UPDATE version SET patch = 4")
        Dim manager As New CDatabaseManager()
        manager.Init("", "")

        Dim conn = manager.GetConnection("system")
        conn.Open()
        Assert.Equal(ConnectionState.Open, conn.State)
        conn.Close()
        ' The path is joined with a backslash, so the expected text is built the same way.
        Assert.Contains(Folder & "\sms_pro_system.accdb", manager.GetConnectionString("system"))
        Assert.Equal("1.0.0.4", manager.GetStr("system"))
        Assert.Equal("1.0.0.27", manager.GetStr("rechnung"))

        ' An unregistered name gives Nothing, an empty connection string and an empty version
        ' instead of an exception.
        Assert.Null(manager.GetConnection("kasse"))
        Assert.Equal("", manager.GetConnectionString("kasse"))
        Assert.Equal("", manager.GetStr("kasse"))
    End Sub

    <Fact>
    Public Sub UnlockConnection_KeepsAConnectionThatOpens()
        Dim db As CDatabase = CDatabaseManager.Create().DbList.First(Function(d) d.InternalName = "rechnung")
        Dim conn = db.GetConnection()
        ' The only check is that the connection still opens after UnlockConnection.
        db.UnlockConnection(conn)
        conn.Open()
        Assert.Equal(ConnectionState.Open, conn.State)
        conn.Close()
    End Sub

    <Fact>
    Public Sub Version_ReadsUpdatesAndCompares()
        Dim conn = CDatabaseManager.Create().GetConnection("artikel")
        Dim version As New CVersion(conn)
        Assert.Equal("1.0.0.5", version.Str)
        Assert.Equal(100000005, version.Int)

        ' IncMinor zeroes the patch. UpdateVersion stores the result, which a fresh read confirms.
        version.IncMinor()
        Assert.True(version.UpdateVersion())
        Assert.Equal("1.0.1.0", New CVersion(conn).Str)

        ' Equal returns 0 for the same version and 1 when the argument is higher. It returns -1
        ' when the argument is lower or is not four parts.
        Assert.Equal(0, version.Equal("1.0.1.0"))
        Assert.Equal(1, version.Equal("1.0.1.1"))
        Assert.Equal(-1, version.Equal("1.0.0.9"))
        Assert.Equal(-1, version.Equal("1.0.1"))
        Assert.Equal(-1, version.Equal(""))
    End Sub

    <Fact>
    Public Sub Version_CreatesTheRowWhenTheTableHasNone()
        Sql(DbFile("sms_pro_service"), "DELETE FROM version")
        Assert.Equal("1.0.0.0", New CVersion(CDatabaseManager.Create().GetConnection("service")).Str)
        Assert.Equal("1.0.0.0", Sql(DbFile("sms_pro_service"), "SELECT main || '.' || major || '.' || minor || '.' || patch FROM version"))
    End Sub

    <Fact>
    Public Sub Version_CountsUpAndParses()
        Dim version As New CVersion("1.2.3.4")
        ' Each increment zeroes every part to its right.
        version.IncPatch()
        Assert.Equal("1.2.3.5", version.Str)
        version.IncMinor()
        Assert.Equal("1.2.4.0", version.Str)
        version.IncMajor()
        Assert.Equal("1.3.0.0", version.Str)
        version.IncMain()
        Assert.Equal("2.0.0.0", version.Str)
        ' Text that is not four parts is ignored, and the old value stays.
        version.Str = "3.1"
        Assert.Equal("2.0.0.0", version.Str)
        Assert.Equal("1.2.3.4", New CVersion(102003004).Str)
        Assert.Equal("1.0.0.27", New CVersion(New CVersion("1.0.0.27").Int).Str)
        Assert.True(New CVersion("1.0.0.27").Int < New CVersion("1.0.1.0").Int)
    End Sub

    <Fact>
    Public Sub UpdateInfo_ReadsLinesByTheHeadersColumns()
        ' HeaderIndex is shared and must run first. It sets which field of each line holds which
        ' value for every later CUpdateInfo.
        CUpdateInfo.HeaderIndex("Software;Name;Version;Date;Needed Installation;Comments")
        Dim info As New CUpdateInfo("Kasse;callaLor;1.0.0.5;2020-07-01;1.0.0.3;MwSt")
        Assert.Equal("Kasse", info.program)
        Assert.Equal("callaLor", info.name)
        Assert.Equal(New Date(2020, 7, 1), info.datum)
        Assert.Equal("MwSt", info.description)
        Assert.Equal(100000005, info.versionObj.Int)
        Assert.Equal("1.0.0.3", info.neededVersionObj.Str)

        ' A line too short for those positions leaves the fields unset instead of throwing.
        Dim shortLine As New CUpdateInfo("callaLor;1.0.0.5")
        Assert.Null(shortLine.name)
        Assert.Null(shortLine.versionObj)
    End Sub

End Class
