''' <summary>
''' The configuration table, its cache and its typed values.
''' </summary>
Public Class ConfigurationTests

    ''' <summary>
    ''' Checks CConfiguration's shared profile calls and its record methods against the
    ''' configuration table, each test starting after Reset, since xUnit builds a new instance of
    ''' the class for every test. The tests write values with SysSetProfile, read them back with
    ''' SysGetProfile and _retrieve, and list records with retrieveList.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub Profile_KeepsEachTypeOfValue()
        CConfiguration.SysSetProfile("x", 5)
        CConfiguration.SysSetProfile("rate", CObj(2.5))
        CConfiguration.SysSetProfile("price", CObj(1.5D))
        CConfiguration.SysSetProfile("open", CObj(True))
        CConfiguration.SysSetProfile("name", CObj("Salon"), "shop")
        ' Setting "x" a second time has to replace its value, which the count of one row below
        ' confirms.
        CConfiguration.SysSetProfile("x", 6)

        CConfiguration.InitConfigCache()
        Assert.Equal(6, CConfiguration.SysGetProfile("x"))
        Assert.Equal(2.5, CConfiguration.SysGetProfile("rate"))
        Assert.Equal(1.5, CConfiguration.SysGetProfile("price"))
        Assert.Equal(True, CConfiguration.SysGetProfile("open"))
        Assert.Equal("Salon", CConfiguration.SysGetProfile("name", "shop"))
        ' The same key under another group finds nothing.
        Assert.Null(CConfiguration.SysGetProfile("name", "kasse"))
        Assert.Equal(1L, Sql(DbFile("sms_pro_config"), "SELECT count(*) FROM configuration WHERE [key] = 'x'"))
    End Sub

    <Fact>
    Public Sub Profile_OfAType_ReadsItsColumnOrTheDefault()
        CConfiguration.SysSetProfile(Of Date)("since", New Date(2020, 7, 1), "vat")
        CConfiguration.SysSetProfile(Of Double)("factor", 1.16, "vat")

        CConfiguration.InitConfigCache()
        Assert.Equal(New Date(2020, 7, 1), CConfiguration.SysGetProfile(Of Date)("since", Nothing, "vat"))
        Assert.Equal(1.16, CConfiguration.SysGetProfile(Of Double)("factor", 0, "vat"))
        Assert.Equal(1, CConfiguration.SysGetProfile(Of Integer)("Filialnummer", 0, "Kasse"))
        ' A key with no row gives back the default that was passed in.
        Assert.Equal(42, CConfiguration.SysGetProfile(Of Integer)("missing", 42))
    End Sub

    <Fact>
    Public Sub Profile_OfATypeWithoutConfigType_Throws()
        ' CProfileValueType has no member for dates, so the untyped overload has no type id to
        ' store for a DateTime.
        Dim ex = Assert.Throws(Of NullReferenceException)(Sub() CConfiguration.SysSetProfile("since", CObj(Date.Today)))
        Assert.Contains("Der Typ DateTime", ex.Message)
    End Sub

    <Fact>
    Public Sub Retrieve_FindsTheKeyInItsGroup()
        Assert.Equal(1, CConfiguration._retrieve("Kasse", "Filialnummer").valueInt)
        ' The test expects the key "Beleg%" to find a row in the group Kasse.
        Assert.True(CConfiguration._retrieve("Kasse", "Beleg%").valueBool)
        Assert.Equal("Salon Beispiel", CConfiguration._retrieve("", "Firmenname").valueString)
        Assert.Null(CConfiguration._retrieve("Lager", "Filialnummer"))
    End Sub

    <Fact>
    Public Sub Records_AreInsertedReadUpdatedAndListed()
        Dim cfg As New CConfiguration() With {.key = "Drucker", .groupName = "Kasse", .typeId = CProfileValueType.type_string, .valueString = "Epson"}
        cfg.insert()
        Assert.False(cfg.hasError)
        ' Three rows exist before this insert, so the new record gets id 4.
        Assert.Equal(4, cfg.id)

        Dim read As New CConfiguration(cfg.id)
        Assert.Equal("Epson", read.valueString)
        read.valueString = "Star"
        read.update()
        Assert.Equal("Star", New CConfiguration(cfg.id).valueString)

        Dim keys = CConfiguration.retrieveList("[key] DESC").Cast(Of CConfiguration)().Select(Function(c) c.key)
        Assert.Equal({"Firmenname", "Filialnummer", "Drucker", "Belegdrucker"}, keys)
        ' The test expects a sort text ending in a stray quote to still list all four rows without
        ' an error.
        Assert.Equal(4, CConfiguration.retrieveList("key'").Count)
        Assert.False(CConfiguration._hasError)
        CConfiguration.retrieveList("rang")
        Assert.True(CConfiguration._hasError)
    End Sub

End Class
