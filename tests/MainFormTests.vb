''' <summary>
''' The VAT switch jobs through MainForm as the program joins it, on databases made from stubs/data.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' xUnit creates a new instance for every test, so Reset runs before each one. The assertions
    ''' below assume the starting rates and prices, so no test may see another test's edits.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Show plus one DoEvents lets the form's load handlers run. The collected dialog texts must be
    ''' empty, meaning that opening the window raises no message box.
    ''' </summary>
    Private Shared Function Open() As MainForm
        Dim form As MainForm = Nothing
        Assert.Empty(Answering(Sub()
                                   form = New MainForm()
                                   form.Show()
                                   Application.DoEvents()
                               End Sub))
        Return form
    End Function

    ''' <summary>
    ''' The price-change box is set before the click because it decides which confirmation text
    ''' appears and whether prices are recalculated. The answers go to the dialogs the click raises,
    ''' and the returned texts show which dialogs appeared and in what order.
    ''' </summary>
    Private Shared Function Start(form As MainForm, priceChange As Boolean, ParamArray answers As DialogResult()) As List(Of String)
        form.PriceChange.Checked = priceChange
        Return Answering(Sub() form.cmdStart.PerformClick(), answers)
    End Function

    ''' <summary>
    ''' Joins the vat of every skr row as frame:rate in id order. One string comparison then checks
    ''' all ten accounts and their positions.
    ''' </summary>
    Private Shared Function Rates(db As String) As String
        Return Sql(DbFile(db), "SELECT group_concat(kontenrahmen || ':' || vat, ' ') FROM (SELECT * FROM skr ORDER BY id)")
    End Function

    Private Shared Function VatRows() As String
        Return Sql(DbFile("sms_pro_system"), "SELECT group_concat(accountFrame || ':' || [value] || '=' || bezeichnung, ' ') FROM (SELECT * FROM mwst_satz ORDER BY id)")
    End Function

    Private Shared Function Prices(db As String, table As String) As String
        Return Sql(DbFile(db), String.Format("SELECT group_concat(preis, ' ') FROM (SELECT * FROM {0} ORDER BY id)", table))
    End Function

    ''' <summary>
    ''' Snapshot of every value the switch can touch: both account tables, the VAT rate rows and
    ''' both price lists. Tests that must change nothing compare it before and after.
    ''' </summary>
    Private Shared Function State() As String
        Return String.Join(" | ", Rates("sms_pro_credit"), Rates("sms_pro_system"), VatRows(), Prices("sms_pro_service", "dienstleistung"), Prices("sms_pro_artikel", "artikel"))
    End Function

    ''' <summary>
    ''' The ten skr rows in id order, five per frame: a 0 row followed by two 19/7 pairs. NewRates
    ''' is the same list after 19 becomes 16 and 7 becomes 5.
    ''' </summary>
    Private Const OldRates As String = "SKR03:0 SKR03:19 SKR03:7 SKR03:19 SKR03:7 SKR04:0 SKR04:19 SKR04:7 SKR04:19 SKR04:7"
    Private Const NewRates As String = "SKR03:0 SKR03:16 SKR03:5 SKR03:16 SKR03:5 SKR04:0 SKR04:16 SKR04:5 SKR04:16 SKR04:5"

    <Fact>
    Public Sub Start_ShowsTheModeThatTheCreditAccountsCallFor()
        Dim form As MainForm = Open()
        ' With unchanged credit accounts the form offers the switch to the lowered rates.
        Assert.Equal("Auf Corona MwSt/USt umstellen", form.Header.Text)
        Assert.Contains("Die Corona MwSt/USt Umstellung in den Stammdaten", form.HelpText.Text)
        form.Close()

        ' Only the credit database is changed here, and the header still switches to the restore
        ' mode. Lowering the sms_pro_credit accounts is therefore enough to flip the form.
        Sql(DbFile("sms_pro_credit"), "UPDATE skr SET vat = 16 WHERE vat = 19")
        form = Open()
        Assert.Equal("Zurückstellen auf alte MwSt/USt", form.Header.Text)
        Assert.Contains("Die Wiederherstellung der normalen MwSt/USt", form.HelpText.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub StartToNewRates_WithoutPriceChange_SwitchesAccountsAndRatesOnly()
        ' Both price lists are captured before the run, since without the price option they must
        ' come out identical.
        Dim unchanged As String = Prices("sms_pro_service", "dienstleistung") & Prices("sms_pro_artikel", "artikel")
        Dim form As MainForm = Open()

        Dim texts As List(Of String) = Start(form, False, DialogResult.OK)

        ' Exactly two dialogs appear: the confirmation answered with OK and the success message.
        ' After success the form disposes itself.
        Assert.Equal(2, texts.Count)
        Assert.Contains("Möchten Sie die MwSt Umstellung ohne Preisanpassung nun durchführen?", texts(0))
        Assert.Contains("MwSt Änderung erfolgreich abgeschlossen", texts(1))
        Assert.True(form.IsDisposed)
        Assert.Equal(NewRates, Rates("sms_pro_credit"))
        Assert.Equal(NewRates, Rates("sms_pro_system"))
        ' The rate rows read back as reals, e.g. 16.0, and their labels are rewritten along with
        ' the values.
        Assert.Equal("SKR03:16.0=16% SKR03:5.0=5% SKR04:16.0=16% SKR04:5.0=5%", VatRows())
        Assert.Equal(unchanged, Prices("sms_pro_service", "dienstleistung") & Prices("sms_pro_artikel", "artikel"))
    End Sub

    <Fact>
    Public Sub StartToNewRates_WithPriceChange_AdjustsTheGrossPrices()
        Dim form As MainForm = Open()

        Dim texts As List(Of String) = Start(form, True, DialogResult.OK)

        Assert.Contains("mit Preislistenänderung", texts(0))
        Assert.Contains("MwSt Änderung erfolgreich abgeschlossen", texts(1))
        Assert.Equal(NewRates, Rates("sms_pro_credit"))
        ' ROUND(preis / 1.19 * 1.16, 2) at rate 2, ROUND(preis / 1.07 * 1.05, 2) at rate 1
        Assert.Equal("24.37 38.89 12.27 8.82", Prices("sms_pro_service", "dienstleistung"))
        ' Each gross price goes back to net and forward at the new rate. A gross 119.00 at rate 2
        ' gives 119 / 1.19 * 1.16 = 116.00, and 21.40 at rate 1 gives 21.4 / 1.07 * 1.05 = 21.00.
        Assert.Equal("14.57 116.0 5.25 21.0", Prices("sms_pro_artikel", "artikel"))
    End Sub

    <Fact>
    Public Sub StartBackToOldRates_WithPriceChange_RestoresRatesAndPrices()
        ' Both account tables and the rate rows are lowered by hand so the form starts in restore
        ' mode. The prices keep their starting values.
        For Each db As String In {"sms_pro_credit", "sms_pro_system"}
            Sql(DbFile(db), "UPDATE skr SET vat = 16 WHERE vat = 19; UPDATE skr SET vat = 5 WHERE vat = 7")
        Next
        Sql(DbFile("sms_pro_system"), "UPDATE mwst_satz SET [value] = 16, bezeichnung = '16%' WHERE [value] = 19; UPDATE mwst_satz SET [value] = 5, bezeichnung = '5%' WHERE [value] = 7")
        Dim form As MainForm = Open()

        Dim texts As List(Of String) = Start(form, True, DialogResult.OK)

        Assert.Contains("Zurückstellen der MwSt.", texts(0))
        Assert.Contains("MwSt Änderung erfolgreich abgeschlossen", texts(1))
        Assert.True(form.IsDisposed)
        Assert.Equal(OldRates, Rates("sms_pro_credit"))
        Assert.Equal(OldRates, Rates("sms_pro_system"))
        Assert.Equal("SKR03:19.0=19% SKR03:7.0=7% SKR04:19.0=19% SKR04:7.0=7%", VatRows())
        ' ROUND(preis / 1.16 * 1.19, 2) at rate 2, ROUND(preis / 1.05 * 1.07, 2) at rate 1
        Assert.Equal("25.65 40.93 12.74 9.16", Prices("sms_pro_service", "dienstleistung"))
        ' Restoring scales whatever prices are stored. These were never lowered, so a stored
        ' 119.00 becomes 119 / 1.16 * 1.19 = 122.08 instead of returning to 119.00.
        Assert.Equal("15.34 122.08 5.45 21.81", Prices("sms_pro_artikel", "artikel"))
    End Sub

    <Fact>
    Public Sub StartWithPriceChange_WithoutTheServicesTable_ReportsTheError()
        ' Without the services table the price update cannot run.
        Sql(DbFile("sms_pro_service"), "DROP TABLE dienstleistung")
        Dim form As MainForm = Open()

        Dim texts As List(Of String) = Start(form, True, DialogResult.OK)

        ' The second dialog is the error text instead of the success text. The form stays open, so
        ' the test closes it.
        Assert.Equal(2, texts.Count)
        Assert.Contains("Fehler bei der Änderung der MwSt.", texts(1))
        Assert.False(form.IsDisposed)
        form.Close()
    End Sub

    <Fact>
    Public Sub Start_WhileCalrodexRuns_AsksToCloseItAndChangesNothing()
        Dim before As String = State()
        ' A copy of sleep named calrodex keeps a process with that name alive for up to 60
        ' seconds, which is the situation the Start button checks for.
        Dim fake As String = IO.Path.Combine(Folder, "calrodex")
        IO.File.Copy("/bin/sleep", fake, True)
        Using calrodex As Process = Process.Start(fake, "60")
            Try
                Dim form As MainForm = Open()
                ' No answers are passed. Only the close-Calrodex notice appears, the confirmation
                ' never comes, and nothing is written.
                Dim texts As List(Of String) = Start(form, True)
                Assert.Equal(1, texts.Count)
                Assert.Contains("Bitte beenden Sie Calrodex, und bestätigen Sie mit 'OK'.", texts(0))
                Assert.False(form.IsDisposed)
                form.Close()
            Finally
                ' Kill runs even when an assertion fails, so the process never outlives the test.
                calrodex.Kill()
            End Try
        End Using
        Assert.Equal(before, State())
    End Sub

    <Fact>
    Public Sub Start_CancelledAtTheConfirmation_ChangesNothing()
        Dim before As String = State()
        Dim form As MainForm = Open()

        ' Cancel at the confirmation yields one dialog, leaves the window open and keeps every
        ' table untouched.
        Dim texts As List(Of String) = Start(form, True, DialogResult.Cancel)

        Assert.Equal(1, texts.Count)
        Assert.False(form.IsDisposed)
        Assert.Equal(before, State())
        form.Close()
    End Sub

    <Fact>
    Public Sub Abbruch_ClosesTheWindow()
        Dim before As String = State()
        Dim form As MainForm = Open()

        ' Abbruch closes and disposes the form without any dialog or database change.
        Assert.Empty(Answering(Sub() form.cmdCancel.PerformClick()))

        Assert.True(form.IsDisposed)
        Assert.Equal(before, State())
    End Sub

End Class
