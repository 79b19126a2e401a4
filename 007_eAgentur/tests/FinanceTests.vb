' Drives the finance code end to end on the test database: SEPA payment files, bookings against
' open items, MT940 statement import and assignment, commission scripts and the profit
' distribution of a fund calculation. CreateProduct sets up a mandator, a product and its
' accounts. NewBooking prepares a booking the way the batch booking's new button does, and
' Statement builds a minimal MT940 text holding one credit. Each test uses its own product name,
' so rows written by one test do not enter another's counts or sums. Settings that a test changes,
' the archive path and the maximum record count, are set back afterwards.
Imports System.IO
Imports garveLin.Net.BankTools
Imports garveLin.Net.BankTools.mdBankToolGlobal

Public Class FinanceTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>
    ''' Both addresses get only the country code DE (the first also a name). The empty strings and
    ''' Nothing are the optional account data these tests leave out.
    ''' </summary>
    Private Shared Function Account(strName As String, strIBAN As String, strBIC As String) As clBankAccount
        Return New clBankAccount(New mdBankToolGlobal.clAddress With {.Name1 = strName, .CountryCode = "DE"}, New mdBankToolGlobal.clAddress With {.CountryCode = "DE"}, "", "", strIBAN, strBIC, "", "", Nothing)
    End Function

    <Fact>
    Public Sub SepaPaymentFileIsWrittenForTwoPayments()
        Dim lstTrans As New List(Of clPaymentTransaction) From {
            New clPaymentTransaction(Account("Max Müller", "DE02120300000000202051", "BYLADEM1001"), Date.Today, 12.5D, "EUR", {"Rechnung 1"}, Nothing),
            New clPaymentTransaction(Account("Erika Mustermann", "DE89370400440532013000", "COBADEFFXXX"), Date.Today, 100D, "EUR", {"Rechnung 2"}, Nothing)}
        ' One file for the two payments, due three days from today, with the debtor account given
        ' as the third argument.
        Dim oFile As New clPaymentFile(True, enZahlungsverkehrsart.SEPA_UEBERWEISUNG, Account("Fonds GmbH", "DE89370400440532013000", "COBADEFFXXX"), lstTrans, Date.Today.AddDays(3), "", False)
        Dim strDir = Path.Combine(Path.GetTempPath(), "sepa_" & Guid.NewGuid().ToString("N"))
        ' The archive copy of each payment file goes to the archive path of the settings.
        Dim strArchive = Settings.DBProps.ArchivePath.Value
        Settings.DBProps.ArchivePath.Value = strDir & "_archive"

        ' The result holds one list per written payment set. Its Transaktion number names both the
        ' output folder and the database row checked at the end.
        Dim lstLists = clPaymentFileWorker.SaveFiles(moDataBlock, oFile, "FONDS1", strDir, False)
        ' Set back right after the save, since only SaveFiles needs the temporary archive path.
        Settings.DBProps.ArchivePath.Value = strArchive

        Dim oList = Assert.Single(lstLists)
        ' The dialog's target name gets the number of the payment set as a folder.
        Dim strFile = Assert.Single(Directory.GetFiles(strDir & "_" & oList.Transaktion, "*.xml"))
        Dim oRead As clPaymentReaderWriter
        Using oStream = File.OpenRead(strFile)
            oRead = clPaymentReaderWriter.ParsePaymentFile(oStream)
        End Using
        Directory.Delete(strDir & "_" & oList.Transaktion, True)
        Directory.Delete(strDir & "_archive", True)
        ' Parsing the written file back and comparing the sorted amounts checks the XML content,
        ' not only that a file exists.
        Assert.Equal({12.5D, 100D}, oRead.Data.Transactions.Select(Function(t) t.Value).OrderBy(Function(n) n))
        Dim oSet As New clSollTransactionSet(moDataBlock, moDataBlock.QueryRow(New clRowIdentifier(oList.Transaktion, "FONDS1", "6J"), False))
        ' The stored payment set carries the sum of both payments as a negative amount: -(12.5 +
        ' 100) = -112.5.
        Assert.Equal(-112.5D, oSet.Amount)
    End Sub

    ''' <summary>A product (accounting mandator) with accounts given as key, description, open-item account.</summary>
    Private Sub CreateProduct(strProduct As String, ParamArray arrAccounts() As Object)
        ' The mandator row is keyed by the product name and gets EUR as its currency, which the
        ' bookings below use.
        Dim oMandator As New clRowData(New clRowIdentifier(strProduct, xtbl.MN.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        oMandator.SetFieldData(xtbl.MN.Currency, "EUR", False)
        oMandator.Save(moDataBlock, Nothing, Nothing)
        ' The product row uses the product name as both parts of its identifier.
        Dim oProduct As New clRowData(New clRowIdentifier(strProduct, strProduct, xtbl.PR.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        oProduct.SetFieldData("21001", strProduct, False)
        oProduct.Save(moDataBlock, Nothing, Nothing)
        ' The accounts come in triples of key, description and open-item flag, so i steps by 3.
        ' With no accounts, as in CreateProduct("FONDS7"), the loop does not run. A count that is
        ' not a multiple of 3 throws on i + 1 or i + 2.
        For i = 0 To arrAccounts.Length - 1 Step 3
            Dim oAccount As New clFondsTransactionType(moDataBlock, New clRowIdentifier(CStr(arrAccounts(i)), strProduct, xtbl.BT.Table))
            oAccount.Description = CStr(arrAccounts(i + 1))
            oAccount.OPOS = CBool(arrAccounts(i + 2))
            oAccount.Save()
        Next
    End Sub

    ''' <summary>A new booking as the batch booking's "new" button makes it (AddNew without a current booking).</summary>
    Private Function NewBooking(strProduct As String, nAccount As Integer, nContraAccount As Integer, nValue As Decimal) As clFondsTransaction_new
        ' The new instance only carries the FondsID into CloneSpecial, and the returned clone is
        ' the booking that is filled and saved.
        Dim oTrans = New clFondsTransaction_new(moDataBlock) With {.FondsID = strProduct}.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForNormalAddNew)
        oTrans.Account = nAccount
        oTrans.ContraAccount = nContraAccount
        oTrans.Value = nValue
        oTrans.Currency = "EUR"
        oTrans.ValutaDate = Date.Today
        ' The description shows the amount, for example "Buchung 100".
        oTrans.Description = "Buchung " & nValue
        Return oTrans
    End Function

    <Fact>
    Public Sub BatchBookingIsSavedAndUpdatesTheOpenItem()
        CreateProduct("FONDS2", "1200", "Bank", False, "1400", "Forderungen", True, "8400", "Erlöse", False)
        Dim oClaim = NewBooking("FONDS2", 1400, 8400, 100D)
        ' The claim is saved before clOpos.Factory builds the open item from it, and saved again
        ' once that item exists.
        oClaim.Save()
        Dim oOpos = clOpos.Factory(moDataBlock, oClaim, oClaim.AccountType)
        oOpos.Save()
        oClaim.Save()

        ' The payment is booked against the open item; saving it recalculates the open amount
        ' (frmStapelBuchung.Save).
        Dim oPayment = NewBooking("FONDS2", 1200, 1400, 40D)
        ' Linking the payment to the open item is what lets UpdateOpenAmount below find it.
        oPayment.OposID = oOpos.Key
        oPayment.Save()
        Dim oOpen As New clOpos(moDataBlock, oPayment.OposID, oPayment.Owner)
        ' True is expected here, then the recalculated item is saved.
        Assert.True(oOpen.UpdateOpenAmount(Nothing))
        oOpen.Save()

        ' Read back fresh from the database: 100 claimed less 40 paid leaves 60.
        Assert.Equal(60D, New clOpos(moDataBlock, oOpos.Key, "FONDS2").OpenAmount)
        ' The claim was saved twice but counts once, so the second save updated its row instead of
        ' adding one. The payment is the second booking.
        Assert.Equal(2L, CLng(moDataBlock.ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM Fonds_BD_Buchungsdaten WHERE BD_Owner = 'FONDS2'")))
    End Sub

    <Fact>
    Public Sub Mt940StatementIsImportedAndMatchedToItsOpenItem()
        CreateProduct("FONDS3", "1200", "Bank", False, "1400", "Forderungen", True, "8400", "Erlöse", False)
        Dim oBank As New clFondsTransactionType(moDataBlock, New clRowIdentifier("1200", "FONDS3", xtbl.BT.Table))
        ' Field :25: of the statement carries the account as 0532013000, with a leading zero that
        ' this number lacks, and the import below is still expected to take the entry.
        oBank.FintsAccountNo = "532013000"
        oBank.Save()
        ' The open item: a receivable of 100 on contract V1.
        Dim oContract As New clRowData(New clRowIdentifier("V1", "FONDS3", xtbl.VT.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        ' The contract must exist before the claim refers to it through VertragsNr.
        oContract.Save(moDataBlock, Nothing, Nothing)
        Dim oClaim = NewBooking("FONDS3", 1400, 8400, 100D)
        oClaim.VertragsNr = "V1"
        oClaim.Save()
        Dim oOpos = clOpos.Factory(moDataBlock, oClaim, oClaim.AccountType)
        oOpos.Save()
        oClaim.Save()

        Dim strDate = Date.Today.ToString("yyMMdd")
        ' An MT940 statement: :20: reference, :25: account, :28C: statement number, :60F: and
        ' :62F: opening and closing balances, :61: one credit of 100,00 dated today, and :86: its
        ' text naming contract V1. Decimals use a comma, so 1000 plus 100 gives the closing
        ' 1100,00.
        Dim strStatement = String.Join(vbCrLf, {
            ":20:STARTUMS", ":25:37040044/0532013000", ":28C:1/1", ":60F:C" & strDate & "EUR1000,00",
            ":61:" & strDate & Date.Today.ToString("MMdd") & "CR100,00NTRFNONREF",
            ":86:166?00GUTSCHRIFT?20EREF+65501?21SVWZ+Beitrag V1?32Max Mustermann",
            ":62F:C" & strDate & "EUR1100,00", "-"})

        ' One entry imported for bank account 1200 of FONDS3.
        Assert.Equal(1, clImport.ImportMT940Data(moDataBlock, strStatement, 1200, "FONDS3"))
        ' The contract is entered for the bank entry in the assignment window (frmImportAssign), then
        ' "zuordnen" proposes the open items it covers (cmdAssign_Click).
        Dim oEntry = clAccountAssign.QueryOpenTransactions(moDataBlock, False, {"FONDS3"}, Nothing).Single()
        Dim oTrans As New clAccountTransaction(moDataBlock, moDataBlock.GetRow(oEntry.Identifier, True, False))
        oTrans.VertragsNr = "V1"
        Dim oAssign As New clAccountAssign(moDataBlock, New clBindingListView(Of clSplitTransaction), New clRowIdentifier(oTrans.Owner, oTrans.Owner, xtbl.PR.Table),
                                           oTrans, {"FONDS3"}, New clExchangeRateManager(moDataBlock, Nothing))
        ' Runs after the contract number is set on the entry, so the assignment can work from V1.
        oTrans.TryAssignWorker({"FONDS3"})
        ' The proposal is loaded through the UI thread's context, which Boot keeps
        ' (clSystemBoot: gmSynchronizationContext); this test's thread stands for that thread.
        If Threading.SynchronizationContext.Current Is Nothing Then Threading.SynchronizationContext.SetSynchronizationContext(New Threading.SynchronizationContext)
        ' mdGlobals is not public, so the context is set by reflection. If the type or property
        ' were not found, GetType or GetProperty would return Nothing and this chained call would
        ' throw NullReferenceException.
        GetType(clDataBlock).Assembly.GetType("eAgentur.mdGlobals").GetProperty("gmSynchronizationContext", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Threading.SynchronizationContext.Current)
        oAssign.AddOpos(New clProgressCallback(1), Nothing, False)

        ' Exactly one proposal is expected, already checked, covering the full 100 and pointing at
        ' the open item of the claim.
        Dim oPart = Assert.Single(oAssign.Parts)
        Assert.True(oPart.Checked)
        Assert.Equal(100D, oPart.Summe)
        Assert.Equal(oOpos.Key, oPart.OPOSTrans.OposID)

        ' The window's save (frmImportAssign.cmdSave_Click) books the proposal against the open item,
        ' which closes it, and marks the entry done.
        Assert.Equal(100D, New clOpos(moDataBlock, oOpos.Key, "FONDS3").OpenAmount)
        ' Save returns a collection with two entries.
        Assert.Equal(2, oAssign.Save(New clProgressCallback(1)).Count)
        Assert.Equal(0D, New clOpos(moDataBlock, oOpos.Key, "FONDS3").OpenAmount)
        ' After the save, no open bank entry remains for FONDS3.
        Assert.Empty(clAccountAssign.QueryOpenTransactions(moDataBlock, False, {"FONDS3"}, Nothing))
    End Sub

    Private Shared Function Statement(strAccount As String, nValue As Decimal, strText As String) As String
        Dim strDate = Date.Today.ToString("yyMMdd")
        ' Builds a one-credit statement like the one above. Amounts are formatted invariantly and
        ' the point is swapped for a comma: 25 gives "CR25,00" and a closing balance of 1000 + 25
        ' = "EUR1025,00".
        Return String.Join(vbCrLf, {
            ":20:STARTUMS", ":25:37040044/" & strAccount, ":28C:1/1", ":60F:C" & strDate & "EUR1000,00",
            ":61:" & strDate & Date.Today.ToString("MMdd") & "CR" & nValue.ToString("0.00", Globalization.CultureInfo.InvariantCulture).Replace(".", ",") & "NTRFNONREF",
            ":86:166?00GUTSCHRIFT?20" & strText, ":62F:C" & strDate & "EUR" & (1000D + nValue).ToString("0.00", Globalization.CultureInfo.InvariantCulture).Replace(".", ","), "-"})
    End Function

    <Fact>
    Public Sub Mt940StatementImportedTwiceAddsItsEntriesOnce()
        ' Only the bank account is needed, so a single triple is passed.
        CreateProduct("FONDS4", "1200", "Bank", False)
        Dim oBank As New clFondsTransactionType(moDataBlock, New clRowIdentifier("1200", "FONDS4", xtbl.BT.Table))
        oBank.FintsAccountNo = "4711"
        oBank.Save()
        Dim strStatement = Statement("4711", 25D, "Miete Mai")

        Assert.Equal(1, clImport.ImportMT940Data(moDataBlock, strStatement, 1200, "FONDS4"))
        ' Importing the identical text again adds nothing, so already imported entries are
        ' recognised.
        Assert.Equal(0, clImport.ImportMT940Data(moDataBlock, strStatement, 1200, "FONDS4"))
    End Sub

    <Fact>
    Public Sub Mt940EntryOfAnotherAccountIsSkipped()
        CreateProduct("FONDS5", "1200", "Bank", False)
        Dim oBank As New clFondsTransactionType(moDataBlock, New clRowIdentifier("1200", "FONDS5", xtbl.BT.Table))
        oBank.FintsAccountNo = "4712"
        oBank.Save()

        ' The statement names account 9999, while bank account 1200 of FONDS5 has 4712, so no
        ' entry is taken.
        Assert.Equal(0, clImport.ImportMT940Data(moDataBlock, Statement("9999", 25D, "Miete Mai"), 1200, "FONDS5"))
    End Sub

    <Fact>
    Public Sub PaymentFileIsSplitAtTheMaximumNumberOfRecords()
        Dim lstTrans As New List(Of clPaymentTransaction) From {
            New clPaymentTransaction(Account("Max Müller", "DE02120300000000202051", "BYLADEM1001"), Date.Today, 10D, "EUR", {"R1"}, Nothing),
            New clPaymentTransaction(Account("Erika Mustermann", "DE89370400440532013000", "COBADEFFXXX"), Date.Today, 20D, "EUR", {"R2"}, Nothing)}
        Dim oFile As New clPaymentFile(True, enZahlungsverkehrsart.SEPA_UEBERWEISUNG, Account("Fonds GmbH", "DE89370400440532013000", "COBADEFFXXX"), lstTrans, Date.Today.AddDays(3), "", False)
        Dim strDir = Path.Combine(Path.GetTempPath(), "sepa_" & Guid.NewGuid().ToString("N"))
        Dim strArchive = Settings.DBProps.ArchivePath.Value
        Settings.DBProps.ArchivePath.Value = strDir & "_archive"
        Dim nMax = Settings.DBProps.DTAMaxRecords.Value
        ' With at most one record per file, the two payments have to end up in two payment sets.
        Settings.DBProps.DTAMaxRecords.Value = 1
        ' Try/Finally puts both settings back even when an assertion fails, so later tests see the
        ' earlier values.
        Try
            Dim lstLists = clPaymentFileWorker.SaveFiles(moDataBlock, oFile, "FONDS6", strDir, False)

            Assert.Equal(2, lstLists.Count)
            ' The totals come back in the order of the transactions: one set of 10 and one of 20.
            Assert.Equal({10D, 20D}, lstLists.Select(Function(l) l.PaymentFile.TotalValue))
            For Each oList In lstLists
                Directory.Delete(strDir & "_" & oList.Transaktion, True)
            Next
            Directory.Delete(strDir & "_archive", True)
        Finally
            Settings.DBProps.DTAMaxRecords.Value = nMax
            Settings.DBProps.ArchivePath.Value = strArchive
        End Try
    End Sub
    <Fact>
    Public Sub CommissionIsCalculatedForAContract()
        ' No accounts are needed, so only the mandator and product rows are created.
        CreateProduct("FONDS7")
        Dim oContract As New clRowData(New clRowIdentifier("V7", "FONDS7", xtbl.VT.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        ' The insured sum of 10000 is the base that the script's rate applies to.
        oContract.SetFieldData(xtbl.VT.VersSumme, 10000D, False)
        oContract.Save(moDataBlock, Nothing, Nothing)
        ' The commission type's script books the rate of the insured sum less what was paid out.
        Dim oType As New clRowData(New clRowIdentifier("ABSCHLUSS", xtbl.PT.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        ' The script adds one commission booking per commission of the contract, worth sum * rate
        ' / 100 less what that commission has already paid out.
        oType.SetFieldData(xtbl.PT.Prozedur, String.Join(vbCrLf, {"'VB.NET",
            "Public Class ProvAbschluss", "    Inherits BaseProvCalculation",
            "    Public Overrides Sub PreCalculation()", "    End Sub",
            "    Public Overrides Sub ProvCalculation()",
            "        For Each oP As clProvision In oProvisionListe",
            "            Dim oProvTrans As clProvTransaction = oBuchungen.add_Special()",
            "            oProvTrans.BetreuerNr = oP.BetreuerNr",
            "            oProvTrans.ProvisionsID = oP.lID",
            "            oProvTrans.PayValue = oVertrag.Verssumme * oP.CalcValue / 100 - oP.PayedValue(-1, Nothing)",
            "        Next", "    End Sub", "End Class"}), False)
        oType.Save(moDataBlock, Nothing, Nothing)
        ' Rate 3 in percent for agent VP1 on contract V7. Go is set so the commission takes part
        ' in the run.
        Dim oProv As New clProvision(moDataBlock) With {.VertragsNr = "V7", .ProduktName = "FONDS7", .BetreuerNr = "VP1",
            .ProvType = "ABSCHLUSS", .CalcValue = 3, .CalcUnit = "%", .Go = True}
        oProv.Save(False)

        ' The test run of frmProvTest (RunProcedure) for the contract.
        Dim oData As New mdProvision.clProvMassActionRunner.ProvRunnerData With {.Stichtag = Date.Today, .Type = mdProvision.clProvMassActionRunner.enCalcMode.enTempProv}
        ' The run covers only contract V7 up to today in the temporary commission mode, and Start
        ' returns the commission bookings it created.
        Dim oResult = New mdProvision.clProvMassAction(moDataBlock, New clProgressCallback(1), {New clRowIdentifier("V7", "FONDS7", xtbl.VT.Table)}, oData, True).Start()

        Dim oTrans = Assert.Single(DirectCast(oResult, List(Of clProvTransaction)))
        ' With nothing paid out before, 10000 * 3 / 100 - 0 = 300.
        Assert.Equal(300D, CDec(oTrans.PayValue))
        Assert.Equal("VP1", CStr(oTrans.BetreuerNr))
        Assert.Equal("V7", oTrans.VertragsNr)
    End Sub

    <Fact>
    Public Sub FundCalculationDistributesTheProfitByTheShareOfTwoPayments()
        CreateProduct("FONDS8", "1000", "Kapital", False, "1200", "Bank", False)
        ' The capital account belongs to the group of balance type 1.
        Dim oCapital As New clFondsTransactionType(moDataBlock, New clRowIdentifier("1000", "FONDS8", xtbl.BT.Table))
        oCapital.Gruppe = 1
        oCapital.Save()
        ' Rows for tables 6C and 6D carry the balance type 1 that the capital account's group
        ' points to.
        Dim oSaldo As New clRowData(New clRowIdentifier("1", "FONDS8", "6C")) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        oSaldo.SetFieldData("6C800", "Kapital", False)
        oSaldo.Save(moDataBlock, Nothing, Nothing)
        Dim oGroup As New clRowData(New clRowIdentifier("1", "FONDS8", "6D")) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        oGroup.SetFieldData("6D66B", "1", False)
        oGroup.SetFieldData("6D66C", "1", False)
        oGroup.Save(moDataBlock, Nothing, Nothing)
        ' Two contracts, each in its own holding, each paying in on the capital account.
        For Each oPay In {Tuple.Create("V81", 1000D), Tuple.Create("V82", 3000D)}
            Dim oHolding As New clRowData(New clRowIdentifier("B" & oPay.Item1, "FONDS8", xtbl.BN.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
            oHolding.Save(moDataBlock, Nothing, Nothing)
            Dim oContract As New clRowData(New clRowIdentifier(oPay.Item1, "FONDS8", xtbl.VT.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
            oContract.SetFieldData(xtbl.VT.MgNr, "B" & oPay.Item1, False)
            oContract.Save(moDataBlock, Nothing, Nothing)
            ' Each payment books from the bank (1200) to the capital account (1000) and names its
            ' contract and holding, which is how the calculation assigns balances to recipients.
            Dim oPayment = NewBooking("FONDS8", 1200, 1000, oPay.Item2)
            oPayment.VertragsNr = oPay.Item1
            oPayment.BeteiligungsNr = "B" & oPay.Item1
            oPayment.Save()
        Next

        ' A profit of 400 on the closing balance, run as frmFondsCalculation.RunAction runs it.
        Dim strTerm = New clCalcTerms(clCalcTerms.enCalcTermTypes.enYearly, Date.Today).Term
        Dim oRun = clFondsCalcRun.FindRun(moDataBlock, "P1", strTerm)
        With oRun.AddItem("FONDS8", strTerm)
            .Name = "Gewinn"
            .WertArt = "GEW"
            .Modus = mdFondsCalc.enGewinnMode.enGewinnVerteilung
            .Typ = mdFondsCalc.enGewinnCalcType.enSaldo
            .SaldoType = clContract.enSaldoArt.enEinzahlungOhneAgio
            .Methode = mdFondsCalc.enGewinnCalcMode.enSaldoEnd
            ' The profit of 400 to be shared out by balance.
            .GewinnWert = 400D
        End With
        oRun.Save()
        ' The page reloads the saved run (LoadData) before it runs its items.
        Dim oItem = New clFondsCalcRun(moDataBlock, moDataBlock.GetRow(oRun.Identifier, True, False)).Items.Single()
        ' Two recipients are expected: the two contracts that paid in.
        Assert.Equal(2, oItem.QueryRecipients())
        oItem.CalcDateDiffs()
        oItem.PrepareRun(Nothing)
        oItem.Save()
        ' The steps run in the order shown: recipients found, date differences worked out, the
        ' item prepared and saved, then the mass action over the recipients.
        Call New clFondsCalcMassAction(moDataBlock, New clProgressCallback(1), oItem.Recipients, oItem, False, Nothing).Start()

        ' Each contract is valued at its payment, ordered by contract number: V81 1000 and V82
        ' 3000.
        Assert.Equal({1000D, 3000D}, oItem.Werte.OrderBy(Function(v) v.VertragsNr).Select(Function(v) v.Bewertung.Value))
        ' The 400 is split by share of the 4000: 400 * 1000 / 4000 = 100 and 400 * 3000 / 4000 =
        ' 300.
        Assert.Equal({100D, 300D}, oItem.Werte.OrderBy(Function(v) v.VertragsNr).Select(Function(v) v.BuchungsSumme))
    End Sub
End Class
