''' <summary>
''' The record classes: VAT rates, accounts and the common record calls.
''' </summary>
Public Class RecordTests

    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub Vat_IsFoundByInternalIdAndFrame()
        ' The constructor takes the internal id and the frame, not the row id: internal 2 in SKR04
        ' is row 3, with 19 percent.
        Dim vat As New CVatData(2, "SKR04")
        Assert.Equal(3, vat.id)
        Assert.Equal(19D, vat.vatValue)
        Assert.Equal("4400", vat.accountIncome)

        ' An unknown pair leaves an empty record, id 0 with an empty frame, instead of raising.
        Dim missing As New CVatData(5, "SKR03")
        Assert.Equal(0, missing.id)
        Assert.Equal("", missing.accountFrame)
    End Sub

    <Fact>
    Public Sub Vat_IsInsertedUpdatedAndCopied()
        Dim vat As New CVatData() With {.id_intern = 3, .vatText = "0%", .vatValue = 0D, .accountFrame = "SKR03"}
        ' Four rate rows exist, so insert gives id 5 and writes it back to the object.
        vat.insert()
        Assert.Equal(5, vat.id)

        vat.vatText = "steuerfrei"
        vat.update()
        Dim copy As New CVatData()
        ' Assign copies the re-read row, which shows that update stored the new text under the
        ' same id.
        copy.Assign(CVatData.retrieveList("SKR03").Single(Function(v) v.id_intern = 3))
        Assert.Equal("steuerfrei", copy.vatText)
        Assert.Equal(5, copy.id)
        Assert.Equal(5, CVatData.retrieveList().Count)
    End Sub

    <Fact>
    Public Sub Vat_IsFoundByDefaultAndByValue()
        Dim standard As CVatData = CVatData.retrieveDefaultVAT()
        Assert.Equal(1, standard.id)
        Assert.True(standard.vatDefault)
        ' An unknown rate gives an id 0 record from retrieveByValue and 0 from GetVATid, without
        ' throwing.
        Assert.Equal("8300", CVatData.retrieveByValue(7).accountIncome)
        Assert.Equal(0, CVatData.retrieveByValue(12).id)
        Assert.Equal(2, CVatData.GetVATid(7))
        Assert.Equal(0, CVatData.GetVATid(12))

        ' With the income column renamed the query fails. The failure shows as hasError on the
        ' record and as 0 from GetVATid.
        Sql(DbFile("sms_pro_system"), "ALTER TABLE mwst_satz RENAME COLUMN income TO einnahme")
        Assert.True(CVatData.retrieveByValue(7).hasError)
        Assert.Equal(0, CVatData.GetVATid(7))
    End Sub

    <Fact>
    Public Sub Vat_CalculatesGrossNetAndTax()
        ' calcVat takes rate, then gross: 119 - 119 / 1.19 = 19. calcVatValue takes the same
        ' arguments the other way round.
        Assert.Equal(19D, CVatData.calcVat(19, 119))
        Assert.Equal(119D, CVatData.calcBrutto(19, 100))
        ' 0.35 * 1.10 is exactly 0.385 in Decimal. The expected 0.39 means the midpoint rounds
        ' away from zero, where banker's rounding would give 0.38.
        Assert.Equal(0.39D, CVatData.calcBrutto(10, 0.35D))
        ' calcValue gives the gross from a tax amount: 19 / 0.19 * 1.19 = 119. A zero amount gives
        ' 0, and a zero rate in calcVatValue gives no tax.
        Assert.Equal(119D, CVatData.calcValue(19, 19))
        Assert.Equal(0D, CVatData.calcValue(19, 0))
        Assert.Equal(19D, CVatData.calcVatValue(119, 19))
        Assert.Equal(0D, CVatData.calcVatValue(119, 0))
    End Sub

    <Fact>
    Public Sub Account_IsReadInsertedAndListed()
        Dim account As New CSkrData("8300", "SKR03")
        Assert.Equal("Erlöse 7% USt", account.accountName)
        Assert.Equal("SKR03", account.accountFrame)
        Assert.True(account.incomeYN)

        Dim cash As New CSkrData() With {.account = "1600", .accountName = "Bank", .accountFrame = "SKR03", .vatset = 1}
        ' Ten accounts exist, so the new one is row 11. Reading 1600 for SKR04 still returns the
        ' older entry, because number and frame together pick the account.
        cash.insert()
        Assert.False(cash.hasError)
        Assert.Equal(11, cash.id)
        Dim stored As New CSkrData("1600", "SKR03")
        Assert.Equal("Bank", stored.accountName)
        Assert.Equal(1, stored.vatset)
        Assert.Equal("Kasse", New CSkrData("1600", "SKR04").accountName)
        Assert.Equal(6, CSkrData.retrieveList("SKR03").Count)
        Assert.Equal(11, CSkrData.retrieveList().Count)
    End Sub

    <Fact>
    Public Sub Account_ReadsThroughAConnectedSession()
        Sql(DbFile("sms_pro_system"), "UPDATE skr SET kontoname = 'Kasse im System' WHERE konto = '1000'")
        ' The session is connected for all CSkrData reads. It is disconnected in Finally so that
        ' later reads, including the last assertion, go back to the default database.
        CSkrData.ConnectToSession(New CDbSession("system"))
        Try
            Assert.Equal("Kasse im System", New CSkrData("1000", "SKR03").accountName)
        Finally
            CSkrData.DisconnectFromSession()
        End Try
        Assert.Equal("Kasse", New CSkrData("1000", "SKR03").accountName)
    End Sub

    <Fact>
    Public Sub Record_IsRetrievedCountedAndDeleted()
        Dim cfg As New CConfiguration(2)
        Assert.True(cfg.IsPersistent())
        Assert.Equal("Belegdrucker", cfg.key)
        Assert.Equal({"id", "key", "group_name", "type_id", "value_int", "value_bool", "value_string", "value_double"}, cfg.GetColumnNames())
        ' InternalCount receives the session CSkrData uses and finds the ten skr rows.
        Assert.Equal(10, CDbSessionObject.InternalCount("skr", CSkrData._session))

        ' delete given this table name reports failure through hasError, while the plain delete
        ' succeeds. Afterwards the record can no longer be read.
        cfg.delete("konfiguration")
        Assert.True(cfg.hasError)
        cfg.delete()
        Assert.False(cfg.hasError)
        Dim gone As New CConfiguration(2)
        Assert.False(gone.IsPersistent())
        Assert.Equal("", gone.key)
        Assert.False(New CSkrData().IsPersistent())
    End Sub

    <Fact>
    Public Sub Record_TakesEmptyNumbersAsZero()
        ' The test has no assertion. It passes when both setters accept empty values for the BYTE
        ' and SINGLE columns without throwing.
        Sql(DbFile("sms_pro_credit"), "ALTER TABLE skr ADD COLUMN stufe BYTE; ALTER TABLE skr ADD COLUMN rabatt SINGLE")
        CSkrData.ConnectToSession(New CDbSession("rechnung"))
        Try
            Dim account As New CSkrData()
            account.SetDataAsAssigns("stufe=;rabatt=")
            account.SetDataAsCSV("stufe;rabatt", ";")
        Finally
            CSkrData.DisconnectFromSession()
        End Try
    End Sub

End Class
