' Checks a German IBAN with its bank code, BIC and check digits, round-trips a SEPA credit
' transfer file through a memory stream, and shows that a transaction without an IBAN keeps the
' whole file from being written. Every account is built by the Account helper. That helper needs
' the empty settings service, which the shared constructor installs before any test runs.
Imports garveLin.Net.BankTools
Imports garveLin.Net.BankTools.mdBankToolGlobal
Imports Xunit

Public Class BankToolsTests
    ''' <summary>The bank account reads one setting; the program's settings service answers it empty.</summary>
    Private Class clEmptySettings
        Implements mimevel.interfaces.IMimevelSettingsServices
        Public Function GetMimevelSetting(strKey As String) As Object Implements mimevel.interfaces.IMimevelSettingsServices.GetMimevelSetting
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Runs once, before the first test touches the class, so every account built by these tests
    ''' finds a settings service to ask.
    ''' </summary>
    Shared Sub New()
        mimevel.common.Globals.Settings = New clEmptySettings
    End Sub

    ''' <summary>
    ''' Both addresses get country "DE" and only the IBAN, BIC and name vary, so each test controls
    ''' just the fields it checks.
    ''' </summary>
    Private Shared Function Account(strName As String, strIBAN As String, strBIC As String) As clBankAccount
        Return New clBankAccount(New clAddress With {.Name1 = strName, .CountryCode = "DE"}, New clAddress With {.CountryCode = "DE"}, "", "", strIBAN, strBIC, "", "", Nothing)
    End Function

    <Fact>
    Public Sub GermanIbanIsCheckedWithBankAndChecksum()
        ' No BIC is passed, so the expected BIC must come from the IBAN. The expected bank code is
        ' the eight characters after "DE89": DE89 + 37040044 + 0532013000.
        Dim oValid = Account("Erika Mustermann", "DE89370400440532013000", "")
        Assert.False(oValid.moError.IsError)
        Assert.Equal("37040044", oValid.BankCode.Value)
        Assert.Equal("COBADEFFXXX", oValid.BIC.Value)

        ' Differs from the valid IBAN only in its last digit, so the check digits no longer match
        ' and the account must carry the expected error code.
        Dim oBroken = Account("Erika Mustermann", "DE89370400440532013001", "")
        Assert.Contains(oBroken.moError.MainErrors, Function(e) e.errorCode = "BT-10303")
    End Sub

    <Fact>
    Public Sub SepaCreditTransferFileReadsBack()
        ' Max is added first and Erika second. The read-back assertions below expect Erika first,
        ' so the order the file is read back in differs from the order of this list.
        Dim lstTrans As New List(Of clPaymentTransaction) From {
            New clPaymentTransaction(Account("Max Müller", "DE02120300000000202051", "BYLADEM1001"), #2030-03-15#, 12.5D, "EUR", {"Rechnung 1"}, Nothing),
            New clPaymentTransaction(Account("Erika Mustermann", "DE89370400440532013000", "COBADEFFXXX"), #2030-03-15#, 100D, "EUR", {"Rechnung", "2"}, Nothing)}
        ' Index 1 is Erika's transaction. It is read back at index 0, which ties the end-to-end ID
        ' to the right transaction.
        lstTrans(1).EndToEndID = "E2E-2"
        Dim oFile As New clPaymentFile(True, enZahlungsverkehrsart.SEPA_UEBERWEISUNG, Account("Firma GmbH", "DE89370400440532013000", "COBADEFFXXX"), lstTrans, #2030-03-15#, "MSG-1", True)

        Using oStream As New IO.MemoryStream
            Dim oWriter = oFile.GetPaymentReaderWriter()
            ' On failure, the writer's error messages are joined into the assertion text.
            Assert.True(oWriter.WriteFile(oStream), String.Join(",", oWriter.Errors.MainErrors.Select(Function(e) e.getMessage())))
            ' Rewinds the stream, because writing left it at the end and the parser would find
            ' nothing to read.
            oStream.Position = 0
            Dim oRead = clPaymentReaderWriter.ParsePaymentFile(oStream)

            Assert.IsType(Of clPaymentSEPA)(oRead)
            Assert.Equal(enZahlungsverkehrsart.SEPA_UEBERWEISUNG, oRead.Data.PaymentType)
            Assert.Equal("MSG-1", oRead.Data.MessageId)
            Assert.Equal(#2030-03-15#, oRead.Data.ExecutionDate)
            Assert.Equal("DE89370400440532013000", oRead.Data.BankAccount.IBAN.Value)
            Assert.Equal({"DE89370400440532013000", "DE02120300000000202051"}, oRead.Data.Transactions.Select(Function(t) t.IBAN.Value))
            Assert.Equal({100D, 12.5D}, oRead.Data.Transactions.Select(Function(t) t.Value))
            ' "Max Müller" was written and "Max Mueller" is expected, so the umlaut comes back as
            ' "ue".
            Assert.Equal({"Erika Mustermann", "Max Mueller"}, oRead.Data.Transactions.Select(Function(t) t.Name.Value))
            Assert.Equal("E2E-2", oRead.Data.Transactions(0).EndToEndID)
        End Using
    End Sub

    <Fact>
    Public Sub TransactionWithoutIbanIsUncheckedAndBlocksTheFile()
        Dim oFile As New clPaymentFile(True, enZahlungsverkehrsart.SEPA_UEBERWEISUNG, Account("Firma GmbH", "DE89370400440532013000", ""),
                                       New List(Of clPaymentTransaction) From {New clPaymentTransaction(Account("Ohne Konto", "", ""), Date.Today, 5D, "EUR", {"x"}, Nothing)},
                                       Date.Today, "MSG-2", False)
        ' The only transaction has an empty IBAN. The check's text result must say so.
        Assert.Contains("IBAN fehlt", oFile.CheckTransactions())
        Assert.Empty(oFile.CheckedTransactions)
        ' With no checked transactions, the SEPA content is the empty string rather than a file
        ' without transactions.
        Assert.Equal("", New clPaymentSEPA(oFile).CreateContent())
    End Sub
End Class
