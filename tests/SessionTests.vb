''' <summary>
''' CDbSession's lookups, row and statement calls and schema changes, on the engine stand-in.
''' </summary>
Public Class SessionTests

    Public Sub New()
        Reset()
    End Sub

    Private Shared Function Column(db As String, table As String, name As String) As String
        Return Sql(DbFile(db), String.Format("SELECT type || CASE WHEN dflt_value IS NULL THEN '' ELSE ' = ' || dflt_value END FROM pragma_table_info('{0}') WHERE name = '{1}'", table, name))
    End Function

    <Fact>
    Public Sub Lookups_AreListedFoundAddedUpdatedAndRemoved()
        Dim s As New CDbSession("system")
        ' Lists come back in id order unless a sort is given, as the DESC call shows.
        Dim list As List(Of CLookup) = s.GetLookupWithBez("mwst_satz")
        Assert.Equal({"19%", "7%", "19%", "7%"}, list.Select(Function(l) l.description))
        Assert.Equal({4, 3, 2, 1}, s.GetLookupList("mwst_satz", "id", "bezeichnung", "id DESC").Select(Function(l) l.id))
        ' The description column is read unless another column is named. An unknown id gives an
        ' empty string.
        Assert.Equal("7%", s.GetLookup("mwst_satz", 2))
        Assert.Equal("8300", s.GetLookup("mwst_satz", 2, "income"))
        Assert.Equal("", s.GetLookup("mwst_satz", 9))

        ' AddNewLookup returns the new id. Four rows exist, so the ids are 5, 6 and 7, and the
        ' extra pair writes 9 into id_intern of the same row.
        Assert.Equal(5, s.AddNewLookup("mwst_satz", "0%"))
        Assert.Equal(6, s.AddNewLookup("mwst_satz", "10%", "bezeichnung"))
        Assert.Equal(7, s.AddNewLookup("mwst_satz", "13%", "bezeichnung", 9, "id_intern"))
        Assert.Equal(9L, Sql(DbFile("sms_pro_system"), "SELECT id_intern FROM mwst_satz WHERE id = 7"))
        ' UpdateLookup returns the id it changed. After RemoveLookup the same id reads as empty.
        Assert.Equal(5, s.UpdateLookup("mwst_satz", 5, "steuerfrei"))
        Assert.Equal("steuerfrei", s.GetLookup("mwst_satz", 5))
        s.RemoveLookup("mwst_satz", 5)
        Assert.Equal("", s.GetLookup("mwst_satz", 5))

        ' The list helper gives the description for a listed id and "Wert gelöscht" for an id no
        ' longer in the list. It gives a dash for id 0 or for no list at all.
        Assert.Equal("7%", CLookup.GetLookupDescriptionFromLookupList(2, list))
        Assert.Equal("Wert gelöscht", CLookup.GetLookupDescriptionFromLookupList(9, list))
        Assert.Equal("-", CLookup.GetLookupDescriptionFromLookupList(0, list))
        Assert.Equal("-", CLookup.GetLookupDescriptionFromLookupList(2, Nothing))
    End Sub

    <Fact>
    Public Sub Lookup_OfAMissingTable_IsNothingAndTheSessionGoesOn()
        Dim s As New CDbSession("system")
        ' A missing table yields Nothing or 0. The same session still inserts afterwards, so the
        ' failure leaves it usable.
        Assert.Null(s.GetLookupList("steuer", "id", "bezeichnung"))
        Assert.Equal(0, s.UpdateLookup("farbtoene", 3, "Rot"))
        Assert.Equal(5, s.AddNewLookup("mwst_satz", "0%"))
        Assert.Equal("0%", Sql(DbFile("sms_pro_system"), "SELECT bezeichnung FROM mwst_satz WHERE id = 5"))
    End Sub

    <Fact>
    Public Sub Rows_AreCountedReadAndUpdated()
        ' The DATETIME column added here allows a date round trip.
        Sql(DbFile("sms_pro_credit"), "ALTER TABLE skr ADD COLUMN geaendert DATETIME")
        Dim s As New CDbSession("rechnung")
        ' Count gives 0 for a missing table instead of failing.
        Assert.Equal(10, s.Count("skr"))
        Assert.Equal(0, s.Count("steuer"))

        s.UpdateValueByName("skr", 2, "id", "kontoname", "Umsatz 19%")
        Assert.Equal("Umsatz 19%", s.GetColumnByName("skr", 2, "id", "kontoname"))
        Assert.Equal(19, s.GetColumnByName("skr", 2, "id", "vat"))
        ' A row that does not exist gives Nothing.
        Assert.Null(s.GetColumnByName("skr", 99, "id", "kontoname"))
        s.UpdateValueByName("skr", 2, "id", "geaendert", New Date(2020, 7, 1))
        Assert.Equal(New Date(2020, 7, 1), s.GetColumnByName("skr", 2, "id", "geaendert"))

        ' UpdateGeneric takes a row view whose columns follow GetTableCols order. The values are
        ' positional, so the list must match the table's column count and order.
        Dim row As DataTable = New DataTable()
        For Each name As String In s.GetTableCols("skr")
            row.Columns.Add(name)
        Next
        row.Rows.Add(3, "8301", "Erlöse 7%", DBNull.Value, 2, 8, True, "SKR03", True, 0, 0, 5)
        s.UpdateGeneric(3, row.DefaultView(0), "skr")
        ' The stored row shows the new text, a null description and the integer written from the
        ' view.
        Assert.Equal("8301|Erlöse 7%||5", Sql(DbFile("sms_pro_credit"), "SELECT konto || '|' || kontoname || '|' || ifnull(beschreibung, '') || '|' || vat FROM skr WHERE id = 3"))
    End Sub

    <Fact>
    Public Sub Statements_RunAndARejectedOneSetsHasError()
        Dim s As New CDbSession("system")
        ' ExecuteSQL returns success as its result. On failure it sets hasError and an errMessage
        ' that names the missing table.
        Assert.True(s.ExecuteSQL("UPDATE skr SET vat=0 WHERE kontenrahmen='SKR04'"))
        Assert.False(s.hasError)
        Assert.Equal(0L, Sql(DbFile("sms_pro_system"), "SELECT sum(vat) FROM skr WHERE kontenrahmen = 'SKR04'"))

        Assert.False(s.ExecuteSQL("UPDATE steuer SET vat=0"))
        Assert.True(s.hasError)
        Assert.Contains("steuer", s.errMessage)
    End Sub

    <Fact>
    Public Sub Transaction_IsFinishedOrRolledBack()
        ' The index on konto makes the column drop inside the transaction fail.
        Sql(DbFile("sms_pro_system"), "CREATE INDEX konto_index ON skr (konto)")
        Dim s As New CDbSession("system")
        s.Begin()
        s.ExecuteSQL("UPDATE skr SET vat=1 WHERE konto='1000'")
        Assert.False(s.DeleteColumnFromTable("skr", "konto"))
        s.ExecuteSQL("UPDATE skr SET vat=2 WHERE konto='1600'")
        ' The refused drop does not end the transaction: both updates commit, giving 1 + 2 = 3.
        s.Finish()
        Assert.Equal(3L, Sql(DbFile("sms_pro_system"), "SELECT sum(vat) FROM skr WHERE konto IN ('1000', '1600')"))

        s.Begin()
        s.ExecuteSQL("UPDATE skr SET vat=0 WHERE konto='1000'")
        ' Rollback undoes the update and leaves the committed 1.
        s.Rollback()
        Assert.Equal(1L, Sql(DbFile("sms_pro_system"), "SELECT vat FROM skr WHERE konto = '1000'"))

        ' Outside Begin, a statement takes effect at once.
        s.ExecuteSQL("UPDATE skr SET vat=4 WHERE konto='1000'")
        Assert.Equal(4L, Sql(DbFile("sms_pro_system"), "SELECT vat FROM skr WHERE konto = '1000'"))
    End Sub

    <Fact>
    Public Sub Tables_AndViews_AreAddedChangedAndRemoved()
        Dim s As New CDbSession("system")
        ' Table definitions use Access SQL types such as COUNTER and WITH COMPRESSION.
        Assert.True(s.AddTable("kunde", "id COUNTER PRIMARY KEY, name TEXT(50) WITH COMPRESSION"))
        Assert.True(s.ExistTable("kunde"))
        Assert.True(s.ExecuteSQL("INSERT INTO kunde (name) VALUES ('Anna')"))
        Assert.Equal({"id", "name"}, s.GetTableCols("kunde"))
        Assert.Equal({"id"}, s.GetPrimaryKeyCols("kunde"))
        ' The COUNTER column numbers the first row 1.
        Assert.Equal(1L, Sql(DbFile("sms_pro_system"), "SELECT id FROM kunde"))

        Assert.True(s.AddQuery("kunden_a", "SELECT name FROM kunde WHERE name LIKE 'A%'"))
        ' ExistTable also finds saved queries.
        Assert.True(s.ExistTable("kunden_a"))
        ' ChangeQuery replaces the whole definition. Reading through the query then returns the
        ' one id.
        Assert.True(s.ChangeQuery("kunden_a", "SELECT id FROM kunde"))
        Assert.Equal(1L, Sql(DbFile("sms_pro_system"), "SELECT id FROM kunden_a"))
        Assert.True(s.RemoveQuery("kunden_a"))
        Assert.False(s.ExistTable("kunden_a"))

        Assert.True(s.DeleteTable("kunde"))
        Assert.False(s.ExistTable("kunde"))
        Assert.True(s.ExistTable("skr"))
    End Sub

    <Fact>
    Public Sub Columns_AreAddedChangedAndDropped()
        Dim s As New CDbSession("service")
        ' The default "neu" fills the column when an insert leaves it out. The unique code makes
        ' the second insert of 'A' fail and set hasError.
        Assert.True(s.AddColumnToTable("dienstleistung", New CAdoCol("bezeichnung", DbType.AnsiString, _definedSize:=80, _zerolength:=True, _defaultValue:="neu")))
        Assert.True(s.AddColumnsToTable("dienstleistung", {New CAdoCol("dauer", DbType.Int16), New CAdoCol("code", DbType.AnsiString, _unique:=True, _definedSize:=10)}))
        Assert.True(s.ExecuteSQL("INSERT INTO dienstleistung (preis, mwst_satz, code) VALUES (10, 2, 'A')"))
        Assert.Equal("neu", Sql(DbFile("sms_pro_service"), "SELECT bezeichnung FROM dienstleistung WHERE code = 'A'"))
        s.ExecuteSQL("INSERT INTO dienstleistung (preis, mwst_satz, code) VALUES (11, 2, 'A')")
        Assert.True(s.hasError)

        ' The type change keeps the values, 2 2 1 1 2 for the five rows, and the size change shows
        ' as TEXT(20).
        Assert.True(s.ChangeColumnType("dienstleistung", "mwst_satz", DbType.Int16))
        Assert.True(s.SetColumnSize("dienstleistung", "bezeichnung", 20))
        Assert.True(New CDbSession("service").DeleteColumnFromTable("dienstleistung", "dauer"))

        ' A new session reads the schema after all the changes.
        Dim fresh As New CDbSession("service")
        Assert.Equal(DbType.Int16, fresh.GetTableColType("dienstleistung", "mwst_satz"))
        Assert.Equal("2 2 1 1 2", Sql(DbFile("sms_pro_service"), "SELECT group_concat(mwst_satz, ' ') FROM dienstleistung"))
        Assert.Equal("TEXT(20)", Column("sms_pro_service", "dienstleistung", "bezeichnung"))
        Assert.False(fresh.ExistTableColumn("dienstleistung", "dauer"))
        Assert.True(fresh.ExistTableColumn("dienstleistung", "code"))
    End Sub

    <Fact>
    Public Sub SchemaChanges_ThatTheEngineRefuses_GiveFalseAndLeaveTheFileAsItWas()
        Dim file As String = DbFile("sms_pro_system")
        ' Each call below fails for its own reason: a missing column, an indexed column, malformed
        ' SQL, a missing query, a duplicated column name, and a view passed to DeleteTable.
        Sql(file, "CREATE INDEX konto_index ON skr (konto); CREATE VIEW konten AS SELECT konto FROM skr")
        Const schema As String = "SELECT group_concat(sql, ' ') FROM sqlite_master"
        Dim before As Object = Sql(file, schema)
        Dim s As New CDbSession("system")

        Assert.False(s.SetColumnSize("skr", "nummer", 20))
        Assert.False(s.DeleteColumnFromTable("skr", "konto"))
        Assert.False(s.AddQuery("salden", "SELECT FROM skr"))
        Assert.False(s.ChangeQuery("konten", "SELECT FROM skr"))
        Assert.False(s.RemoveQuery("salden"))
        Assert.False(s.AddTable("kunde", "id COUNTER, id TEXT(5)"))
        Assert.False(s.DeleteTable("konten"))

        ' The unchanged schema text, the row count and a normal update show the refusals left both
        ' file and session working. The last batch writes and reads from outside the session.
        Assert.Equal(before, Sql(file, schema))
        Assert.Equal(10L, Sql(file, "SELECT count(konto) FROM skr"))
        Assert.True(s.ExecuteSQL("UPDATE skr SET vat=1 WHERE konto='1000'"))
        Assert.Equal(1L, Sql(file, "UPDATE skr SET vat=2 WHERE konto='1600'; SELECT vat FROM skr WHERE konto='1000'"))
    End Sub

    <Fact>
    Public Sub ColumnTypes_AreReadAsDbTypesAndNamedInAccessSql()
        Sql(DbFile("sms_pro_system"), "ALTER TABLE skr ADD COLUMN kennung GUID")
        Dim s As New CDbSession("system")
        ' Integer and text columns map to Int32 and AnsiString, and the added GUID column is also
        ' read as AnsiString.
        Assert.Equal(DbType.Int32, s.GetTableColType("skr", "vat"))
        Assert.Equal(DbType.AnsiString, s.GetTableColType("skr", "konto"))
        Assert.Equal(DbType.Boolean, s.GetTableColType("skr", "einnahme"))
        Assert.Equal(DbType.Double, s.GetTableColType("mwst_satz", "value"))
        Assert.Equal(DbType.AnsiString, s.GetTableColType("skr", "kennung"))
        ' Int32 is named LONG and Byte SHORT. A DbType without an Access name, such as Guid, gives
        ' an empty string.
        Assert.Equal("LONG", s.GetTableColName(DbType.Int32))
        Assert.Equal("SHORT", s.GetTableColName(DbType.Byte))
        Assert.Equal("", s.GetTableColName(DbType.Guid))
    End Sub

    <Fact>
    Public Sub Schema_ThroughAdox_IsChangedAsNamed()
        Dim s As New CDbSession("system")
        ' After SetColumnDefault, an insert that names only konto gets SKR03 as its frame.
        Assert.True(s.AllowColumnZero("skr", "beschreibung"))
        Assert.True(s.SetColumnDefault("skr", "kontenrahmen", "SKR03"))
        Assert.True(s.ExecuteSQL("INSERT INTO skr (konto) VALUES ('1200')"))
        Assert.Equal("SKR03", Sql(DbFile("sms_pro_system"), "SELECT kontenrahmen FROM skr WHERE konto = '1200'"))

        ' A column with DefinedSize becomes TEXT(30), and no key is created.
        Assert.True(s.AddTable("lager", {New ADOX.Column() With {.Name = "ort", .DefinedSize = 30}, New ADOX.Column() With {.Name = "fach"}}))
        Assert.Equal("TEXT(30)", Column("sms_pro_system", "lager", "ort"))
        Assert.Empty(s.GetPrimaryKeyCols("lager"))
        Assert.True(s.RenameTable("lager", "lagerort"))
        Assert.True(s.RenameColumn("lagerort", "fach", "regal"))
        Assert.False(s.ExistTable("lager"))
        ' A new session lists the renamed table's columns under the new column name.
        Assert.Equal({"ort", "regal"}, New CDbSession("system").GetTableCols("lagerort"))
    End Sub

    <Fact>
    Public Sub AdoxSession_AddsColumnsOrGivesTheError()
        ' The ADOX session opens on the registry's connection string and reports errors through
        ' _errMsg instead of throwing.
        Dim adox As New CDbAdoxSession(CDatabaseManager.Create().GetConnectionString("system"))
        Assert.True(adox.AddColumnToTable("skr", New CAdoCol("notiz", DbType.AnsiString, _definedSize:=40, _zerolength:=True)))
        Assert.True(adox.AddColumnsToTable("skr", {New CAdoCol("iban", DbType.AnsiString, _definedSize:=34), New CAdoCol("bic", DbType.AnsiString)}))
        Assert.Equal("TEXT(40)", Column("sms_pro_system", "skr", "notiz"))
        Assert.Equal("TEXT(34)", Column("sms_pro_system", "skr", "iban"))
        ' Without a size, the text column is stored with no length.
        Assert.Equal("TEXT", Column("sms_pro_system", "skr", "bic"))

        ' konten does not exist in this test, so the add fails with the engine's not-found text.
        ' Renaming a missing column and setting a default on a missing table also give False.
        Assert.False(adox.AddColumnToTable("konten", New CAdoCol("notiz", DbType.AnsiString)))
        Assert.Contains("cannot be found", adox._errMsg)
        Assert.False(adox.RenameColumn("skr", "nummer", "konto2"))
        Assert.False(adox.SetColumnDefault("konten", "vat", 19))
    End Sub

End Class
