' Switches the two VAT rates in the stored master data between 7/19 percent and 5/16 percent, in
' whichever direction the data currently needs. When the form is shown, it counts skr rows at 19
' percent to choose the direction, stores that choice in toCoronaVat and sets the header and help
' text. The Start button refuses to run while any calrodex process exists, then calls ToNewVat or
' ToOldVat. Both ask for confirmation and call UstUpdater once per account frame, which rewrites
' the rates in skr and mwst_satz and can rescale gross prices. The constructor must build the
' credentials before the database manager is initialized with them.
Imports System.Data.OleDb
Imports System.Globalization

Public Class MainForm
    Dim dbManager As CDatabaseManager
    Private _credp_ As String
    Private _sysGRp_ As String
    Private _credCD_ As String
    ''' <summary>
    ''' Set only by MainForm_Shown: True means the data still holds 19 percent rows and Start
    ''' switches to the lower rates; False means Start restores the old rates.
    ''' </summary>
    Private toCoronaVat As Boolean
    Dim textToCorona As String
    Dim textAfterCorona As String

    Public Sub New()
        CApplicationManager.Initialize()
        textToCorona = "Bitte beenden Sie Calrodex, bevor Sie die Umstellung der MwSt starten." & vbNewLine & vbNewLine & "Die Corona MwSt/USt Umstellung in den Stammdaten wird durchgeführt, sobald Sie auf den START Button klicken. " & vbNewLine & vbNewLine & "Wenn Sie alle Preise (Service + Produkte) automatisch anpassen lassen möchten, wählen Sie 'Preislisten automatisch anpassen'. " & vbNewLine & vbNewLine & "Die neuen Bruttopreise sind dann beim nächsten Start von Calrodex verfügbar." & vbNewLine & vbNewLine & "Wenn Sie keine Preisänderung wollen, sondern lieber Ihren Kunden einen Rabatt beim Kassieren geben möchten, dann wählen Sie 'Keine Preisanpassung' aus."
        textAfterCorona = "Bitte beenden Sie Calrodex, bevor Sie die Umstellung der MwSt starten." & vbNewLine & vbNewLine & "Die Wiederherstellung der normalen MwSt/USt in den Stammdaten wird durchgeführt, sobald Sie auf den START Button klicken." & vbNewLine & vbNewLine & "Wenn die Preisliste von dieser App angepasst wurde, müssen Sie erneut 'Preislisten automatisch anpassen' auswählen, um Ihre alten Preise wiederzubekommen. Es können sich leichte Änderungen aufgrund von Rechenungenauigkeiten ergeben. Kontrollieren Sie daher bitte Ihre Preise nach der Umstellung."
        '
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        '
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        '
        InitializeCredentials()
        ' InitializeCredentials has already filled _credp_ and _sysGRp_, which Init needs. Any
        ' failure while creating or initializing the manager is only shown in a message box, so
        ' the form still opens.
        Try
            dbManager = CDatabaseManager.Create
            dbManager.InitConfig()
            dbManager.Init(_credp_, _sysGRp_)
        Catch ex As Exception
            Dim text As String = ex.Message
            MsgBox(text)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only if no step failed. The skr steps inside the Try set the first result, and
    ''' each later session's hasError is ANDed in after its statements run. Exceptions after the Try
    ''' are not caught here. Rows are matched by their old rate, so running the same call twice
    ''' changes nothing the second time.
    ''' </summary>
    Private Function UstUpdater(vatMin As Double, vatMinBefore As Double, vatMax As Double, vatMaxBefore As Double, accountFrame As String, changePriceLists As Boolean) As Boolean
        Dim result As Boolean = False
        ' Gross factors used to rescale prices. For example, vatMax 16 and vatMaxBefore 19 give
        ' 1.16 and 1.19.
        Dim newBrutto19 As Double = 1.0 + vatMax / 100.0
        Dim newBrutto7 As Double = 1.0 + vatMin / 100.0
        Dim oldBrutto19 As Double = 1.0 + vatMaxBefore / 100.0
        Dim oldBrutto7 As Double = 1.0 + vatMinBefore / 100.0

        ' en-US formatting writes the factors with a dot, for example 1.16, so they form valid
        ' numeric literals in the SQL text.
        Dim enc As CultureInfo = New CultureInfo("en-US")
        Dim dbUpdate As CDbSession = CSkrData._session
        Try
            dbUpdate.ExecuteSQL(String.Format("UPDATE skr SET vat={0} WHERE vat={1} and kontenrahmen='{2}'", vatMin, vatMinBefore, accountFrame))
            dbUpdate.ExecuteSQL(String.Format("UPDATE skr SET vat={0} WHERE vat={1} and kontenrahmen='{2}'", vatMax, vatMaxBefore, accountFrame))
            result = Not dbUpdate.hasError
        Catch ex As Exception
            result = False
        End Try

        dbUpdate = CVatData._session
        ' Update VAT Data Access
        dbUpdate.ExecuteSQL(String.Format("UPDATE mwst_satz SET [value]={0}, [bezeichnung]='{0}%' WHERE [value]={1} and accountFrame='{2}'", vatMin, vatMinBefore, accountFrame))
        dbUpdate.ExecuteSQL(String.Format("UPDATE mwst_satz SET [value]={0}, [bezeichnung]='{0}%' WHERE [value]={1} and accountFrame='{2}'", vatMax, vatMaxBefore, accountFrame))

        ' Update VAT Skr Data Access
        dbUpdate.ExecuteSQL(String.Format("UPDATE skr SET vat={0} WHERE vat={1} and kontenrahmen='{2}'", vatMin, vatMinBefore, accountFrame))
        dbUpdate.ExecuteSQL(String.Format("UPDATE skr SET vat={0} WHERE vat={1} and kontenrahmen='{2}'", vatMax, vatMaxBefore, accountFrame))
        result = result And Not dbUpdate.hasError

        ' A price is converted by removing the old factor and applying the new one, then rounding
        ' to cents. For example, 11.90 at mwst_satz 2 becomes ROUND(11.90/1.19*1.16, 2) = 11.60,
        ' and the reverse call gives 11.60/1.16*1.19 = 11.90. The code pairs mwst_satz 2 with the
        ' higher rate and mwst_satz 1 with the lower rate.
        If changePriceLists = True Then
            ' Update Dienstleistungen
            dbUpdate = New CDbSession("service")
            ' Only dienstleistung has its price column altered to Currency before rescaling. The
            ' artikel prices below are rescaled without this step.
            dbUpdate.ExecuteSQL("ALTER TABLE dienstleistung ALTER COLUMN preis Currency")
            dbUpdate.ExecuteSQL(String.Format(enc, "UPDATE dienstleistung SET [preis]=ROUND([preis]/{1}*{0}, 2) WHERE mwst_satz=2", newBrutto19, oldBrutto19))
            dbUpdate.ExecuteSQL(String.Format(enc, "UPDATE dienstleistung SET [preis]=ROUND([preis]/{1}*{0}, 2) WHERE mwst_satz=1", newBrutto7, oldBrutto7))
            result = result And Not dbUpdate.hasError
        End If
        If changePriceLists = True Then
            ' Update Products
            dbUpdate = New CDbSession("artikel")
            dbUpdate.ExecuteSQL(String.Format(enc, "UPDATE artikel SET [preis]=ROUND([preis]/{1}*{0}, 2) WHERE mwst_satz=2", newBrutto19, oldBrutto19))
            dbUpdate.ExecuteSQL(String.Format(enc, "UPDATE artikel SET [preis]=ROUND([preis]/{1}*{0}, 2) WHERE mwst_satz=1", newBrutto7, oldBrutto7))
            result = result And Not dbUpdate.hasError
        End If

        Return result
    End Function

    Private Sub InitializeCredentials()
        ' A key built from p1 and p2 decrypts the stored values, which are then encrypted again
        ' with a key made from the current year. So the fields hold year-keyed ciphertext, not
        ' plain text.
        Dim p1 As String = "<CRYPT_KEY_PART_1>"
        Dim p2 As String = "<CRYPT_KEY_PART_2>"
        Dim date_ As Date = Date.Now
        Dim cryptoAll As New CCryptWrapper(date_.Year.ToString)
        Dim crypto As New CCryptWrapper(p1 & p2)
        Dim x1 As String = crypto.DecryptData("")
        Dim x2 As String = crypto.DecryptData("")
        Dim x3 As String = crypto.DecryptData("<ENCRYPTED_CREDENTIAL>")
        _credp_ = cryptoAll.EncryptData(x1)
        _sysGRp_ = cryptoAll.EncryptData(x2)
        _credCD_ = cryptoAll.EncryptData(x3)

    End Sub

    Private Sub SetCreditConnectionString()
        My.Settings.CodeCreditConnectionString = _credp_

    End Sub

    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click

        ' Testen ob calrodex offen ist
        ' Meldung ausgeben und beenden
        Dim CalroDexProgs() = Process.GetProcessesByName("calrodex")
        ' If any calrodex process is found, nothing is changed and the user must press Start again
        ' after closing it.
        Dim CalrodexRunning As Boolean = CalroDexProgs.Count > 0
        ' Abbrechen, wenn calrodex offen
        If CalrodexRunning = True Then
            MsgBox("Bitte beenden Sie Calrodex, und bestätigen Sie mit 'OK'.")
            Exit Sub
        End If

        ' Depends on MainForm_Shown having already set toCoronaVat.
        If toCoronaVat = True Then
            ToNewVat()
        Else
            ToOldVat()
        End If

    End Sub

    Private Sub ToNewVat()
        Dim vatdb As CDbSession = CSkrData._session

        ' Zero rows at 19 percent means the switch was already done, so only a notice is shown.
        vatdb.PrepareSelect("SELECT count(id) as c FROM skr WHERE skr.vat=19")
        vatdb.ExecuteSelect()
        vatdb.Read()
        Dim number As Object = vatdb.dataReader("c")
        vatdb.FinishSelect()
        If number > 0 Then
            ' On or after the cutoff date the run goes ahead directly. Before it, a warning
            ' appears and only Cancel stops the run.
            If Now.Date >= New Date(2020, 6, 30) OrElse MsgBox("Bitte die Umstellung nach Kassenabschluss am 30.6.2020 und vor dem Kassenstart 1.7.2020 ausführen!", MsgBoxStyle.OkCancel) <> MsgBoxResult.Cancel Then
                Dim priceText = If(PriceChange.Checked = True, "mit Preislistenänderung", "ohne Preisanpassung")
                If MsgBox($"Möchten Sie die MwSt Umstellung {priceText} nun durchführen?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    ' Only SKR03 gets the price change, so prices shared by both frames are
                    ' rescaled once. AndAlso skips SKR04 when SKR03 reports failure.
                    If UstUpdater(5, 7, 16, 19, "SKR03", PriceChange.Checked) = True AndAlso UstUpdater(5, 7, 16, 19, "SKR04", False) = True Then
                        MsgBox("MwSt Änderung erfolgreich abgeschlossen")
                        Me.Close()
                    Else
                        MsgBox("Fehler bei der Änderung der MwSt.")
                    End If
                End If
            End If
        Else
            MsgBox("Die MwSt/UsSt ist bereits auf 5% respektive 16% umgestellt worden.")
        End If
    End Sub

    Private Sub ToOldVat()
        Dim vatdb As CDbSession = CSkrData._session

        ' The reverse direction is offered only while skr rows at 16 percent still exist.
        vatdb.PrepareSelect("SELECT count(id) as c FROM skr WHERE skr.vat=16")
        vatdb.ExecuteSelect()
        vatdb.Read()
        Dim number As Object = vatdb.dataReader("c")
        vatdb.FinishSelect()
        If number > 0 Then
            If MsgBox($"Zurückstellen der MwSt.{vbNewLine}Achtung, wenn Sie vorher eine Preisanpassung ausgewählt hatten, dann müssen sie diese erneut auswählen, damit die alten Preise wiederhergestellt werden können. {vbNewLine}{vbNewLine}Möchten Sie die Änderung nun starten?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                ' Same order as ToNewVat with the rates swapped. Old prices come back only if the
                ' price option is checked again, and they are subject to the rounding from each
                ' pass.
                If UstUpdater(7, 5, 19, 16, "SKR03", PriceChange.Checked) = True AndAlso UstUpdater(7, 5, 19, 16, "SKR04", False) = True Then
                    MsgBox("MwSt Änderung erfolgreich abgeschlossen")
                    Me.Close()
                Else
                    MsgBox("Fehler bei der Änderung der MwSt.")
                End If
            End If

        Else
            MsgBox("Die MwSt/USt ist bereits auf 7% respektive 19%.")
        End If
    End Sub

    Private Sub CmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim vatdb As CDbSession = CSkrData._session

        ' This is the same count ToNewVat uses. Any 19 percent row selects the switch to the lower
        ' rates, and otherwise the restore is offered.
        vatdb.PrepareSelect("SELECT count(id) as c FROM skr WHERE skr.vat=19")
        vatdb.ExecuteSelect()
        vatdb.Read()
        Dim number As Object = vatdb.dataReader("c")
        vatdb.FinishSelect()
        If number > 0 Then
            toCoronaVat = True
            Header.Text = "Auf Corona MwSt/USt umstellen"
            HelpText.Text = textToCorona

        Else
            toCoronaVat = False
            Header.Text = "Zurückstellen auf alte MwSt/USt"
            HelpText.Text = textAfterCorona

        End If
    End Sub
End Class
