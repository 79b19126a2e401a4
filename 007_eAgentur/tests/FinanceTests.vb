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
End Class
