Imports System.IO
Imports garveLin.Net.BankTools
Imports garveLin.Net.BankTools.mdBankToolGlobal

Public Class FinanceTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    Private Shared Function Account(strName As String, strIBAN As String, strBIC As String) As clBankAccount
        Return New clBankAccount(New mdBankToolGlobal.clAddress With {.Name1 = strName, .CountryCode = "DE"}, New mdBankToolGlobal.clAddress With {.CountryCode = "DE"}, "", "", strIBAN, strBIC, "", "", Nothing)
    End Function

    <Fact>
    Public Sub SepaPaymentFileIsWrittenForTwoPayments()
        Dim lstTrans As New List(Of clPaymentTransaction) From {
            New clPaymentTransaction(Account("Max Müller", "DE02120300000000202051", "BYLADEM1001"), Date.Today, 12.5D, "EUR", {"Rechnung 1"}, Nothing),
            New clPaymentTransaction(Account("Erika Mustermann", "DE89370400440532013000", "COBADEFFXXX"), Date.Today, 100D, "EUR", {"Rechnung 2"}, Nothing)}
        Dim oFile As New clPaymentFile(True, enZahlungsverkehrsart.SEPA_UEBERWEISUNG, Account("Fonds GmbH", "DE89370400440532013000", "COBADEFFXXX"), lstTrans, Date.Today.AddDays(3), "", False)
        Dim strDir = Path.Combine(Path.GetTempPath(), "sepa_" & Guid.NewGuid().ToString("N"))
        ' The archive copy of each payment file goes to the archive path of the settings.
        Settings.DBProps.ArchivePath.Value = strDir & "_archive"

        Dim lstLists = clPaymentFileWorker.SaveFiles(moDataBlock, oFile, "FONDS1", strDir, False)

        Dim oList = Assert.Single(lstLists)
        ' The dialog's target name gets the number of the payment set as a folder.
        Dim strFile = Assert.Single(Directory.GetFiles(strDir & "_" & oList.Transaktion, "*.xml"))
        Dim oRead As clPaymentReaderWriter
        Using oStream = File.OpenRead(strFile)
            oRead = clPaymentReaderWriter.ParsePaymentFile(oStream)
        End Using
        Directory.Delete(strDir & "_" & oList.Transaktion, True)
        Directory.Delete(strDir & "_archive", True)
        Assert.Equal({12.5D, 100D}, oRead.Data.Transactions.Select(Function(t) t.Value).OrderBy(Function(n) n))
        Dim oSet As New clSollTransactionSet(moDataBlock, moDataBlock.QueryRow(New clRowIdentifier(oList.Transaktion, "FONDS1", "6J"), False))
        Assert.Equal(-112.5D, oSet.Amount)
    End Sub

    ''' <summary>A product (accounting mandator) with accounts given as key, description, open-item account.</summary>
    Private Sub CreateProduct(strProduct As String, ParamArray arrAccounts() As Object)
        Dim oProduct As New clRowData(New clRowIdentifier(strProduct, strProduct, xtbl.PR.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        oProduct.SetFieldData("21001", strProduct, False)
        oProduct.Save(moDataBlock, Nothing, Nothing)
        For i = 0 To arrAccounts.Length - 1 Step 3
            Dim oAccount As New clFondsTransactionType(moDataBlock, New clRowIdentifier(CStr(arrAccounts(i)), strProduct, xtbl.BT.Table))
            oAccount.Description = CStr(arrAccounts(i + 1))
            oAccount.OPOS = CBool(arrAccounts(i + 2))
            oAccount.Save()
        Next
    End Sub

    ''' <summary>A new booking as the batch booking's "new" button makes it (AddNew without a current booking).</summary>
    Private Function NewBooking(strProduct As String, nAccount As Integer, nContraAccount As Integer, nValue As Decimal) As clFondsTransaction_new
        Dim oTrans = New clFondsTransaction_new(moDataBlock) With {.FondsID = strProduct}.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForNormalAddNew)
        oTrans.Account = nAccount
        oTrans.ContraAccount = nContraAccount
        oTrans.Value = nValue
        oTrans.Currency = "EUR"
        oTrans.ValutaDate = Date.Today
        oTrans.Description = "Buchung " & nValue
        Return oTrans
    End Function

    <Fact>
    Public Sub BatchBookingIsSavedAndUpdatesTheOpenItem()
        CreateProduct("FONDS2", "1200", "Bank", False, "1400", "Forderungen", True, "8400", "Erlöse", False)
        Dim oClaim = NewBooking("FONDS2", 1400, 8400, 100D)
        oClaim.Save()
        Dim oOpos = clOpos.Factory(moDataBlock, oClaim, oClaim.AccountType)
        oOpos.Save()
        oClaim.Save()

        ' The payment is booked against the open item; saving it recalculates the open amount
        ' (frmStapelBuchung.Save).
        Dim oPayment = NewBooking("FONDS2", 1200, 1400, 40D)
        oPayment.OposID = oOpos.Key
        oPayment.Save()
        Dim oOpen As New clOpos(moDataBlock, oPayment.OposID, oPayment.Owner)
        Assert.True(oOpen.UpdateOpenAmount(Nothing))
        oOpen.Save()

        Assert.Equal(60D, New clOpos(moDataBlock, oOpos.Key, "FONDS2").OpenAmount)
        Assert.Equal(2L, CLng(moDataBlock.ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM Fonds_BD_Buchungsdaten WHERE BD_Owner = 'FONDS2'")))
    End Sub
End Class
