''' <summary>
''' Creates due debit transactions for contracts whose payment day falls on a given Stichtag, and
''' offers cached fund lookups and a DTA text pattern lookup. CalcSollTransactions selects the
''' eligible contract IDs and locks each fund row of the PR table. For each fund it adds one detail
''' and its lock to a SollCalcRunnerData, then hands the contracts and that data to
''' clSollCalcMassAction. The mass action gives each contract ID to a clSollCalcMassActionRunner.
''' Its WorkItem decides whether a rate is due, builds at most one new clSollTransaction, passes the
''' collection to RunSollCalculation and saves it. FinalStep then runs RunSollCalculation once per
''' fund with no contract and releases every lock that CalcSollTransactions took, so the locks are
''' owned by the runner data once they are added.
''' </summary>
Module mdSollTransactions

#Region "Konstanten"

    ''' <summary>
    ''' Lookup list names that GetDTATextPattern matches against field 73679, one for credit
    ''' patterns and one for debit patterns.
    ''' </summary>
    Private Const DTATemplateCreditLookupList As String = "DTACreditTemplates"
    Private Const DTATemplateDebitLookupList As String = "DTADebitTemplates"

#End Region

#Region "Funktionen und Routinen"

    ''' <summary>
    ''' Runs one calculation for dStichtag. When strAccountingMandator is given, it narrows both the
    ''' contract query (field 20999) and the fund rows to lock (field 21999) to that one value.
    ''' </summary>
    Public Sub CalcSollTransactions(ByVal DataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal dStichtag As Date, Optional ByVal strAccountingMandator As String = Nothing)

        Try

            Dim qry As New clSQLQueryNew(enSqlFlags.None)

            qry.From.Table = xtbl.VT.Table
            qry.Fields.Add("20000")           'VertragsNr 
            qry.Fields.Add("20999")           'Produkt

            ' Only these four interval types are selected, and WorkItem scales the contribution
            ' for each of them.
            qry.Where.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap("20806"), New Object() {clCalcTerms.enCalcTermTypes.enMonthly, clCalcTerms.enCalcTermTypes.enQuarterly, clCalcTerms.enCalcTermTypes.enHalfYearly, clCalcTerms.enCalcTermTypes.enYearly})) ' Monthly, quarterly, halfyearly, yearly
            qry.Where.AddSimplePart(New clRowData.clFieldData("20626", "2 "), enClause_Operator.Clause_StartsWith) 'Vertrag gebucht
            ' The operator is less-or-equal, so a contract that starts on the Stichtag itself is
            ' included.
            qry.Where.AddSimplePart(New clRowData.clFieldData("20009", dStichtag), enClause_Operator.Clause_EqualorLess) 'Laufzeitbeginn kleiner Stichtag
            qry.Where.AddSimplePart(New clRowData.clFieldData("20004", 0), enClause_Operator.Clause_GreaterThan) 'Faelligkeit groesser Null
            qry.Where.AddSimplePart(New clRowData.clFieldData("20661", Nothing), (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT)) 'Es duerfen nur Vertraege gezogen werden, die freigegeben wurden.
            ' Keeps only contracts whose effective payment day equals the Stichtag's day. That day
            ' is field 20837 when it is set and non-zero, otherwise the day of the start date
            ' 20009. For example, a contract starting on the 15th with no 20837 is picked only on
            ' a 15th.
            qry.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("" & vbCrLf & _
                  "CASE " & vbCrLf & _
                  vbTab & "WHEN IsNull(" & FieldMap("20837").GetSQL & ", 0) = 0 THEN DAY(" & FieldMap("20009").GetSQL & ")" & vbCrLf & _
                  vbTab & "ELSE " & FieldMap("20837").GetSQL & vbCrLf & _
                  "END = " & dStichtag.Day.ToString))

            ' Without a mandator, contracts of every product value are considered.
            If IsNotEmpty(strAccountingMandator) Then
                qry.Where.AddSimplePart("20999", strAccountingMandator)
            End If

            'Die einzelnen Abteilungen werden nach einander abgearbeitet. Bei einer anderen Sortierung ist nicht garantiert, dass 
            'das Konfliktmanagement funktioniert. 
            qry.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap("20999"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            ' The result is wrapped so the contract IDs can be taken per table. GetObjects("20")
            ' reads those of table 20, and they become the work list of the mass action.
            Dim ObjectList As New clPossibleObjectsList(DataBlock, DataBlock.GetDataEngine.GetDataTableFromQuery(qry.GetSQL, True, Nothing, -1))
            ' Collects one detail and one lock per fund in the loop below, and becomes the shared
            ' data of every runner.
            Dim oRunnerData As New clSollCalcMassActionRunner.SollCalcRunnerData

            'Die IDs aller moeglichen Vertraege ermitteln.

            Dim Contracts As Dictionary(Of String, clRowIdentifier).ValueCollection = ObjectList.GetObjects("20").Values

            'Teilt jede Kommission in eine eigene Sperre auf, soweit erforderlich.
            'Dadurch werden nur die Vertraege der entsprechenden Kommission gesperrt.
            Dim oFilter As clSQLQueryNew.clFilter = Nothing
            ' With no mandator, oFilter stays Nothing and GetListNew runs unfiltered, so every PR
            ' row it returns is locked.
            If IsNotEmpty(strAccountingMandator) Then
                oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                oFilter.AddSimplePart("21999", strAccountingMandator)
            End If

            Dim oLocks As New List(Of clSessionInfo.clLockAction)

            For Each oDetailRow As clRowData In DataBlock.GetDataEngine.GetListNew(xtbl.PR.Table, oFilter).Rows

                ' One lock per fund row. The ID joins the user ID with the current tick count, so
                ' runs started at different ticks get different IDs.
                Dim lock As New clSessionInfo.clLockAction(DataBlock.DataEngine, _
                                                           clSessionInfo.enLockAction.enCalcSollTransactions, _
                                                           Settings.UID, _
                                                           User.UserID & "-" & Now.Ticks.ToString, _
                                                           oDetailRow.Key)

                lock.LockAction(8)

                ' If any fund cannot be locked, the whole run is abandoned: locks already taken in
                ' this loop are released and no mass action is created. The failed lock itself was
                ' never added to oLocks.
                If Not lock.Success Then
                    lock.ShowWarnMessage(Nothing)
                    For Each oLock In oLocks
                        oLock.ReleaseAction()
                    Next
                    Return
                End If

                ' WorkItem later finds this detail by the contract's Owner, so a contract's owner
                ' must equal the PR row key stored in Fonds.
                Dim newDetail As New clSollCalcMassActionRunner.SollCalcRunnerData.SollCalcRunnerDataDetail
                newDetail.Fonds = oDetailRow.Key
                newDetail.Stichtag = dStichtag

                ' oLocks serves only to undo on a later lock failure. On success the locks are not
                ' released here but by FinalStep, through oRunnerData.Locks.
                oLocks.Add(lock)

                oRunnerData.AddDetail(newDetail, lock)

            Next

            'Den Job konfigurieren und ausfuehren.

            Dim oMassAction As New clSollCalcMassAction(DataBlock, oProgress, Contracts, oRunnerData, False)
            oMassAction.Start()

        Catch ex As Exception
            ' Errors are shown rather than rethrown, so the caller gets no return value telling it
            ' the run failed.
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the fund object for strOwner, sharing one instance per owner through the data engine
    ''' cache.
    ''' </summary>
    Public Function GetFonds(ByVal DataBlock As clDataBlock, ByVal strOwner As String) As clFonds

        ' The key differs from the string-array overload only by what follows the prefix.
        Dim CacheKey As String = "GetFonds:" & strOwner

        ' A cached instance may have been built for another DataBlock, so a hit is rebound with
        ' SetDataBlock before it is returned.
        GetFonds = TryCast(DataBlock.GetDataEngine.Cache.GetCacheEntry(CacheKey, 0), clFonds)

        If GetFonds IsNot Nothing Then
            GetFonds.SetDataBlock(DataBlock)
        Else
            ' On a miss the fund is created under the same key, and the entry is registered with
            ' "21", the table ID that the description script below resolves to the fund object.
            GetFonds = DataBlock.GetDataEngine.Cache.GetCacheEntryOrCreate(Of clFonds)(CacheKey,
                                                                                       New String() {"21"},
                                                                                       Function()
                                                                                           Return New clFonds(DataBlock, strOwner)
                                                                                       End Function)
        End If

    End Function

    ''' <summary>
    ''' Returns the row keys of the funds listed by a tag-handler query. When strGroup is "*" all
    ''' funds are listed; otherwise they are filtered by strGroup and the owner's value in that
    ''' field. Results are cached per filter.
    ''' </summary>
    Public Function GetFonds(DataBlock As clDataBlock, strOwner As String, strGroup As String) As String()

        Dim TagHandler As String = "list,21000|listall,1"

        If strGroup <> "*" Then
            ' strGroup becomes "field,value" by reading that field from the owner's PR row. For
            ' example, a group field X whose value there is Y yields "X,Y" and the TagHandler
            ' "list,21000|listall,1|filter,X,Y".
            strGroup = strGroup & "," & MakeText(clDataEngine.GetDom(DataBlock, strGroup, enDOMFunction.DOMFirst, New clRowIdentifier(strOwner, strOwner, xtbl.PR.Table), True))
            TagHandler = TagHandler & "|filter," & strGroup
        End If

        ' The key uses the expanded strGroup, so owners with the same value in the group field
        ' share one cached list, and "*" is cached as "GetFonds:*".
        Dim CacheKey As String = "GetFonds:" & strGroup

        GetFonds = TryCast(DataBlock.GetDataEngine.Cache.GetCacheEntry(CacheKey, 0), String())

        If GetFonds Is Nothing Then
            GetFonds = DataBlock.GetDataEngine.Cache.GetCacheEntryOrCreate(Of String())(CacheKey,
                                                                                        New String() {"21"},
                                                                                        Function()
                                                                                            Dim List As clDataListFactory = New clDataListFactory(DataBlock,
                                                                                                                                                  New clTagHandler(TagHandler),
                                                                                                                                                  Nothing,
                                                                                                                                                  "GetFonds")
                                                                                            ' Only the keys of the rows returned by the list
                                                                                            ' query are kept.
                                                                                            Return (From rd In List.Query().Rows
                                                                                                    Select rd.Key).ToArray()
                                                                                        End Function)
        End If

    End Function

    ''' <summary>
    ''' Returns the DTA text pattern for a credit or debit usage. It takes a lookup list row for
    ''' nUsageType, preferring one bound to strTargetTableId, and otherwise the global setting.
    ''' </summary>
    Public Function GetDTATextPattern(oDataBlock As clDataBlock, bCredit As Boolean, strTargetTableId As String, nUsageType As Integer?) As String

        ' Starts empty, so every path that finds nothing reaches the fallback at the end.
        GetDTATextPattern = ""

        ' With no usage type the lookup is skipped and only the setting applies.
        If nUsageType IsNot Nothing Then

            Dim oQry As New clSQLQueryNew(xtbl.LL.Table, enSqlFlags.None)

            ' Only the first row after sorting is read.
            oQry.MaxRecords = 1
            oQry.Fields.Add("73802")
            If bCredit Then
                oQry.Where.AddSimplePart("73679", DTATemplateCreditLookupList) 'Kreditorenliste heißt nur aus Kompatibilität wegen
            Else
                oQry.Where.AddSimplePart("73679", DTATemplateDebitLookupList)
            End If
            oQry.Where.AddSimplePart("73801", nUsageType)

            ' Rows bound to strTargetTableId and rows with an empty 73806 both qualify. The sort
            ' below puts empty ones last, so a table-specific pattern wins over a generic one when
            ' both exist.
            Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            oFilter.AddSimplePart("73806", strTargetTableId)
            oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("73806"))

            oQry.Where.Parts.Add(oFilter)

            oQry.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("73806", Nothing, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enEmptyLast))

            ' The stored text is HTML-decoded. No matching row gives an empty result.
            GetDTATextPattern = DecodeHtml(oDataBlock.GetDataEngine.GetStrFromQuery(oQry, False, Nothing))

        End If

        ' An empty pattern from the list, whether no row was found or the row's 73802 is empty,
        ' falls back to the global credit or debit template.
        If IsEmpty(GetDTATextPattern) Then
            If bCredit Then
                GetDTATextPattern = Settings.DBProps.DTATemplateCredit.Value
            Else
                GetDTATextPattern = Settings.DBProps.DTATemplateDebit.Value
            End If
        End If

    End Function

#End Region

#Region "Classes and Interfaces"

#Region "clSollCalcMassAction"

    ''' <summary>
    ''' Mass action over contract IDs that shares one SollCalcRunnerData across all runners and ends
    ''' with a pass per fund.
    ''' </summary>
    Public Class clSollCalcMassAction
        Inherits clMassAction(Of clSollCalcMassActionRunner.SollCalcRunnerData)

        Public Sub New(oDataBlock As clDataBlock,
                       oProgress As clProgressCallback,
                       oList As IEnumerable(Of clRowIdentifier),
                       oAdditionalInfos As clSollCalcMassActionRunner.SollCalcRunnerData,
                       bTestMode As Boolean)

            ' The thread count comes from the ProvCalcMaxThreads setting. Test mode is kept for
            ' the runners and FinalStep, which skip saving or pass it on to RunSollCalculation.
            MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, bTestMode, 200, Settings.DBProps.ProvCalcMaxThreads.Value, Nothing)

        End Sub

        Public Overrides Function RunnerFactory(lNumber As Integer, oSetIDs As clRowIdentifier()) As clMassActionGeneric(Of clRowIdentifier, clSollCalcMassActionRunner.SollCalcRunnerData).clMassActionRunner
            ' Every runner gets the same AdditionalInfos instance, so all of them read the same
            ' Details and Locks arrays.
            Return New clSollCalcMassActionRunner(Me, MyBase.AdditionalInfos, lNumber)
        End Function

        ''' <summary>
        ''' For each fund detail, runs RunSollCalculation with no contract and an empty collection,
        ''' then releases all locks recorded with the details.
        ''' </summary>
        Public Overrides Sub FinalStep()

            For Each Detail In MyBase.AdditionalInfos.Details

                ' The fund's accounting mandator gives a row key in the AT table. Field 62001 of
                ' that row holds the debit processor, which is decoded before use; funds without
                ' one are skipped.
                Dim FondsKontoverbindungID As String = GetFonds(MyBase.DataBlock, Detail.Fonds).AccountingMandator.DebitProc
                Dim DebitProcessor As String = Decode(MakeText(MyBase.DataBlock.GetDom("62001", enDOMFunction.DOMFirst, New clRowIdentifier(FondsKontoverbindungID, xtbl.AT.Table.DefaultOwner(), xtbl.AT.Table), False)))

                If String.IsNullOrEmpty(DebitProcessor) = False Then

                    Dim Transactions As New clMyCollection(Of clSollTransaction)(MyBase.DataBlock)
                    Dim VBA As New clVBA(MyBase.DataBlock, "clSollCalcMassAction:FinalStep")
                    RunSollCalculation(DebitProcessor, FondsKontoverbindungID, Nothing, Transactions, DataBlock, VBA, Detail, MyBase.TestMode)

                End If

            Next

            ' Locks are released after the fund passes, also for funds that had no debit
            ' processor. A Nothing entry is passed over.
            For Each lock As clSessionInfo.clLockAction In MyBase.AdditionalInfos.Locks
                If lock IsNot Nothing Then
                    lock.ReleaseAction()
                End If
            Next


        End Sub

    End Class

#End Region

#Region "clSollCalcMassActionRunner"

    ''' <summary>
    ''' Worker that turns one contract ID into the due debit transactions for the Stichtag of that
    ''' contract's fund detail.
    ''' </summary>
    Public Class clSollCalcMassActionRunner

        Inherits clMassActionGeneric(Of clRowIdentifier, clSollCalcMassActionRunner.SollCalcRunnerData).clMassActionRunner

        ''' <summary>
        ''' The shared runner data from the mass action, used to find the fund detail for each
        ''' contract.
        ''' </summary>
        Private moSollCalcRunnerData As clSollCalcMassActionRunner.SollCalcRunnerData

        Public Sub New(oMassAction As clSollCalcMassAction, oAdditionalInfos As clSollCalcMassActionRunner.SollCalcRunnerData, lNumber As Integer)

            MyBase.New(oMassAction, lNumber, False, Nothing)

            moSollCalcRunnerData = oAdditionalInfos

        End Sub

        ''' <summary>
        ''' Returns the collection of stored and new transactions for the contract. It returns
        ''' Nothing, having saved nothing, when no rate falls on the Stichtag, when the bank account
        ''' usage is not unique, or when RunSollCalculation returns non-zero.
        ''' </summary>
        Public Overrides Function WorkItem(oItem As clRowIdentifier) As Object

            ' GetDetail returns Nothing when no detail has this owner as its Fonds.
            Dim oDetail As SollCalcRunnerData.SollCalcRunnerDataDetail = moSollCalcRunnerData.GetDetail(oItem.Owner)
            Dim oContract As New clContract(Datablock, oItem)

            Dim dFail As Date = oDetail.Stichtag

            Dim SollTransactionCollection As New clMyCollection(Of clSollTransaction)(Datablock)

            ' Starts as one period's contribution and is multiplied below by the months per period
            ' when that period is due.
            Dim dDueAmount = CType(oContract.Beitrag, Decimal)
            ' Stays at the Date default unless an interval branch sets it, and then fails the
            ' comparison with the Stichtag below.
            Dim dFirstDayDueAmount As Date = Nothing
            ' Same rule as the CASE in the contract query: the contract's own payment day when
            ' positive, otherwise the day of its start date.
            Dim nZahlungZum As Integer = If(oContract.ZahlungZum > 0, oContract.ZahlungZum, MakeDate(oContract.DateStart, Nothing).Day)

            Select Case oContract.Intervall

                Case clCalcTerms.enCalcTermTypes.enMonthly

                    ' Monthly contracts are due in every month, on the payment day within the
                    ' Stichtag's month count.
                    dFirstDayDueAmount = MonthCount2Date(MonthCount(dFail), nZahlungZum)

                Case clCalcTerms.enCalcTermTypes.enQuarterly

                    ' A quarterly rate falls only where the month counts of Stichtag and start
                    ' differ by a multiple of 3. For example, a difference of 3 makes 3 × Beitrag
                    ' due, while a difference of 4 leaves the due date unset.
                    If (MonthCount(dFail) - MonthCount(CType(oContract.DateStart, Date))) Mod 3 = 0 Then
                        dFirstDayDueAmount = MonthCount2Date(MonthCount(dFail), nZahlungZum)
                        dDueAmount *= 3
                    End If

                Case clCalcTerms.enCalcTermTypes.enHalfYearly

                    ' Same rule with a step of 6 months and 6 × Beitrag.
                    If (MonthCount(dFail) - MonthCount(CType(oContract.DateStart, Date))) Mod 6 = 0 Then
                        dFirstDayDueAmount = MonthCount2Date(MonthCount(dFail), nZahlungZum)
                        dDueAmount *= 6
                    End If

                Case clCalcTerms.enCalcTermTypes.enYearly

                    ' Same rule with a step of 12 months and 12 × Beitrag.
                    If (MonthCount(dFail) - MonthCount(CType(oContract.DateStart, Date))) Mod 12 = 0 Then
                        dFirstDayDueAmount = MonthCount2Date(MonthCount(dFail), nZahlungZum)
                        dDueAmount *= 12
                    End If

                Case Else
                    ' Other intervals only show a message; the due date stays unset, so the
                    ' contract is skipped below.
                    MsgBox(_TF("Der Sollstellungszeitraum {0} wurde bei Vertrag {1} noch nicht implementiert !", oContract.Intervall.ToString, oContract.VertragsNr))

            End Select

            ' Processing continues only when the computed due date is exactly the Stichtag.
            If dFirstDayDueAmount <> dFail Then
                Return Nothing ' Sollstellungsstichtag reicht nicht.
            End If

            'Prüfung, ob sich die Fondsgesellschaft ändert

            Static strDebitProc As String
            ' Static locals in an instance method keep their values between calls on the same
            ' runner, so the debit processor is looked up again only when the product name
            ' changes. They start as Nothing, which VB compares as equal to an empty name, so a
            ' first contract with an empty product name loads nothing.
            Static strDebitProcAcID As String
            Static strFonds As String

            If strFonds <> oContract.ProduktName Then
                ' Same AT row and field 62001 lookup as in FinalStep, but the accounting mandator
                ' is built directly from the product name rather than through GetFonds.
                strDebitProcAcID = New clAccountingMandator(Datablock, oContract.ProduktName).DebitProc
                strFonds = oContract.ProduktName
                strDebitProc = Decode(MakeText(Datablock.GetDom("62001", enDOMFunction.DOMFirst, New clRowIdentifier(strDebitProcAcID, xtbl.AT.Table.DefaultOwner(), xtbl.AT.Table), False)))
            End If

            'Monatlich fällige Sollstellungen ziehen.

            Dim blnDebit13Exists As Boolean = False
            ' Loads every transaction already stored for this contract, owner and due date. They
            ' join the collection and are saved again below, so a rerun for the same Stichtag
            ' keeps them.
            Dim CheckFilter As New clSQLQueryNew.clFilter((WHERE_CLAUSE_LOGIC.LOGIC_AND))

            CheckFilter.AddSimplePart("65620", oContract.VertragsNr)
            CheckFilter.AddSimplePart("65999", oContract.Owner)
            CheckFilter.AddSimplePart("65002", dFail)

            For Each oRow In Datablock.GetDataEngine.GetListNew(xtbl.SB.Table, CheckFilter).Rows
                ' A stored row whose 65666 is 0 blocks creating a new transaction for this date.
                If oRow.FieldData("65666", Nothing).ValueInteger = 0 Then
                    blnDebit13Exists = True
                End If
                ' Each stored row is kept in the collection even when it blocks a new one.
                SollTransactionCollection.Add(New clSollTransaction(Datablock, oRow))
            Next

            ' Contract balances by code: 14 goes to DueAmount, 16 to Agio and 19 to Comission.
            ' TryGetValue leaves 0 for a missing code.
            Dim ContractSaldiList As Dictionary(Of Integer, Decimal) = oContract.GetSaldoList(Nothing, Nothing, "PRC")

            Dim DueAmount As Decimal = 0
            Dim Agio As Decimal = 0
            Dim Comission As Decimal = 0

            ContractSaldiList.TryGetValue(14, DueAmount)
            ContractSaldiList.TryGetValue(16, Agio)
            ContractSaldiList.TryGetValue(19, Comission)

            ' One script context serves both the description template and RunSollCalculation.
            Dim VBA As New clVBA(Datablock, "mdSollTransaction.WorkItem")

            ' A new transaction is built only while a balance is still due and no stored row
            ' blocks it.
            If DueAmount > 0 AndAlso blnDebit13Exists = False Then

                Dim oFonds = GetFonds(Datablock, oContract.ProduktName)

                ' The rate is capped by the remaining due balance. For example, a quarterly 3 ×
                ' 100 = 300 against a balance of 250 gives 250.00.
                dDueAmount = RoundKfmDec(Min(DueAmount, dDueAmount), 2)

                Dim TempFilter As Microsoft.VisualBasic.Collection

                ' Filter for counting this contract's earlier due rows with 65666 = 0. The 65002
                ' entry carries the Stichtag with the DISJUNCTIVE mask flag.
                TempFilter = New Collection
                TempFilter.Add(New Object() {"65620", oContract.VertragsNr})
                TempFilter.Add(New Object() {"65999", oContract.Owner})
                TempFilter.Add(New Object() {"65666", 0})
                TempFilter.Add(New Object() {"65667", clSollTransaction.enSollTransactionState.Due})
                TempFilter.Add(New Object() {"65002", dFail, xtblMaskType.DISJUNCTIVE})

                ' Rate number = whole contributions covered by the negated Comission + counted
                ' earlier rows + 1. For example, Comission -250 and Beitrag 100 give Floor(2.5) =
                ' 2, and with 3 earlier rows the new rate is 6.
                Dim nNoOfRate As Integer = Math.Floor(-Comission / oContract.Beitrag)

                nNoOfRate = nNoOfRate + (MakeInt(Datablock.GetDom("65002", enDOMFunction.DOMCount, TempFilter, 0)) + 1)

                ' Added to the collection before its fields are set, and taken out again if no
                ' unique bank account usage is found.
                Dim oSollTransaction As New clSollTransaction(Datablock) : SollTransactionCollection.Add(oSollTransaction)

                With oSollTransaction

                    .VertragsNr = oContract.VertragsNr
                    .BeteiligungsNr = oContract.KundenNr
                    .TransactionDueDate = dFirstDayDueAmount
                    .TransactionState = clSollTransaction.enSollTransactionState.Due
                    .TransactionType = 0 'Vorlaeufig - Bisher keine andere Abbuchungsart moeglich. Wofür auch?
                    .NoOfRate = nNoOfRate
                    .GegenKonto = oContract.SollStellungsKonto.Value
                    .TransactionSet = 0
                    .FondsID = oFonds.ProductName
                    .TransactionValue = dDueAmount
                    .TransactionCurrency = oFonds.AccountingMandator.Currency
                    .ZahlungsZweck = 0
                    .Vertrieb = oContract.KuOwner
                    Dim oTemporm As New clOposTransaction(Datablock)
                    oTemporm.BeteiligungsNr = oContract.KundenNr
                    oTemporm.VertragsNr = oContract.VertragsNr
                    oTemporm.Owner = oContract.Owner
                    oTemporm.Currency = .TransactionCurrency

                    ' Looks up the bank account usage for this purpose and due date through a
                    ' temporary OPOS transaction carrying only customer, contract, owner and
                    ' currency.
                    Dim oBankAccounUsage = clBankAccountUsage.GetBankAccountUsage(Datablock,
                                                                                  .ZahlungsZweck.Value,
                                                                                  dFirstDayDueAmount,
                                                                                  oTemporm, Nothing)
                    ' Any count other than one aborts the whole item. The stored rows loaded above
                    ' are then not saved, and RunSollCalculation is not called.
                    If oBankAccounUsage.Count <> 1 Then
                        SollTransactionCollection.Remove(oSollTransaction)
                        Return Nothing
                    End If
                    ' The single usage supplies the purpose account, its key and the bank
                    ' connection.
                    .ZweckKontoID = oBankAccounUsage(0).Key
                    .ZweckKonto = oBankAccounUsage(0)
                    .KontoVerbindung = oBankAccounUsage(0).KontoVerbindung
                    .AutoGenerated = True

                    ' Agio applies only while an agio balance remains. The percent comes from the
                    ' contract, otherwise from the fund.
                    If Agio > 0 Then
                        .TransactionAgioPercent = RoundKfmDec(MakeDecimal(Coalesce(oContract.AgioProzent, oFonds.AgioPercent), Nothing), 6)
                        ' Agio on top of the value. For example, 300 at 5 % gives agio 15.00 and
                        ' value 315.00; with only 10 agio left, the agio is capped to 10.00, the
                        ' percent becomes 3.333333 and the value 310.00.
                        If oFonds.AgioAdditionalRZ Then
                            .TransactionAgio = RoundKfmDec(.TransactionValue * (.TransactionAgioPercent / 100), 2)
                            If .TransactionAgio > Agio Then
                                .TransactionAgio = RoundKfmDec(Agio, 2)
                                .TransactionAgioPercent = RoundKfmDec(.TransactionAgio * 100 / .TransactionValue, 6)
                            End If
                            .TransactionValue += .TransactionAgio
                        Else
                            ' Agio contained in the value. For example, 300 at 5 % gives 300 / 105
                            ' × 5 = 14.29 with the value unchanged; a cap of 10 gives the percent
                            ' 10 × 100 / 290 = 3.448276.
                            .TransactionAgio = RoundKfmDec(.TransactionValue / (.TransactionAgioPercent + 100) * .TransactionAgioPercent, 2)
                            If .TransactionAgio > Agio Then
                                .TransactionAgio = RoundKfmDec(Agio, 2)
                                .TransactionAgioPercent = RoundKfmDec(.TransactionAgio * 100 / (.TransactionValue - .TransactionAgio), 6)
                            End If
                        End If
                    Else
                        ' Without an agio balance, both agio fields are zeroed.
                        .TransactionAgio = 0
                        .TransactionAgioPercent = 0
                    End If

                    ' The template is the global DTA debit setting, parsed and run as a one-line
                    ' script whose field values come from the lambda below.
                    Dim Script As New mdScriptEngine.clSingleLineScript(VBA, ParseXText(Settings.DBProps.DTATemplateDebit.Value), "", "eAgentur.mdBaseScripts.BaseScript")

                    ' The description joins the fund's transaction text, the rate number when
                    ' ShowNoOfRate is set, and the script output. Only the script output has each
                    ' "|" turned into a space before Trim removes the outer blanks.
                    .TransactionDescription = Trim(oFonds.TransTextRZ & IIf(Settings.DBProps.ShowNoOfRate.Value, " " & nNoOfRate, "") & " " & MakeText(Script.Execute(Datablock, Function(field As String) As Object
                                                                                                                                                                                        ' Maps a field name to its field ID and reads it
                                                                                                                                                                                        ' from the object for that field's table: contract,
                                                                                                                                                                                        ' this transaction, fund, customer, customer address
                                                                                                                                                                                        ' or the bank account usage. An unknown name returns
                                                                                                                                                                                        ' a text naming the field.
                                                                                                                                                                                        Dim fieldEntry As FieldMap.Entry = FieldMap.FieldLookup(field)

                                                                                                                                                                                        If fieldEntry IsNot Nothing Then field = fieldEntry.FieldID

                                                                                                                                                                                        Select Case If(fieldEntry Is Nothing, "", fieldEntry.Table.TableID)
                                                                                                                                                                                            Case "20"
                                                                                                                                                                                                Return oContract.GetField(field, Nothing)
                                                                                                                                                                                            Case "65"
                                                                                                                                                                                                Return oSollTransaction.GetField(field, Nothing)
                                                                                                                                                                                            Case "21"
                                                                                                                                                                                                Return oFonds.GetField(field, Nothing)
                                                                                                                                                                                            Case "10"
                                                                                                                                                                                                Return oContract.GetCustomer.GetField(field, Nothing)
                                                                                                                                                                                            Case "B0"
                                                                                                                                                                                                Return oContract.GetCustomer.Address.GetField(field, Nothing)
                                                                                                                                                                                            Case "19"
                                                                                                                                                                                                Return oBankAccounUsage.Item(0).GetField(field, Nothing)
                                                                                                                                                                                            Case Else
                                                                                                                                                                                                Return "unbekanntes Feld " & field
                                                                                                                                                                                        End Select
                                                                                                                                                                                    End Function)).Replace("|", " "))
                End With

            End If

            ' RunSollCalculation gets the whole collection, stored rows and the new one. A
            ' non-zero result drops the item without saving.
            If IsNotEmpty(strDebitProc) Then
                If RunSollCalculation(strDebitProc, strDebitProcAcID, oContract, SollTransactionCollection, Datablock, VBA, oDetail, MyBase.TestMode) <> 0 Then Return Nothing
            End If

            For Each oSollTransaction In SollTransactionCollection
                ' In test mode nothing is written, but the collection is still returned.
                If Not MyBase.TestMode Then
                    oSollTransaction.Save()
                End If
            Next

            Return SollTransactionCollection

        End Function

        ''' <summary>
        ''' Shared data for all runners: one detail per locked fund and its lock, kept as parallel
        ''' arrays in AddDetail order.
        ''' </summary>
        Public Class SollCalcRunnerData

            Public Details() As SollCalcRunnerDataDetail
            Public Locks() As clSessionInfo.clLockAction

            ''' <summary>
            ''' Linear search by fund key. Details stays Nothing until the first AddDetail, and For
            ''' Each over a Nothing array throws, so at least one detail must be added first.
            ''' </summary>
            Public Function GetDetail(strFonds As String) As SollCalcRunnerDataDetail

                For Each oDetail In Details
                    If oDetail.Fonds = strFonds Then
                        Return oDetail
                    End If
                Next

                Return Nothing

            End Function

            ''' <summary>
            ''' Grows both arrays by one per call, so Details(i) and Locks(i) belong to the same
            ''' fund. For example, ReDim Preserve Details(2) on a two-element array gives three
            ''' elements, with the new detail at index 2.
            ''' </summary>
            Public Sub AddDetail(oDetail As SollCalcRunnerDataDetail, oLock As clSessionInfo.clLockAction)

                If Details Is Nothing Then
                    Details = {oDetail}
                Else
                    ReDim Preserve Details(Details.Length)
                    Details(Details.Length - 1) = oDetail
                End If

                If Locks Is Nothing Then
                    Locks = {oLock}
                Else
                    ReDim Preserve Locks(Locks.Length)
                    Locks(Locks.Length - 1) = oLock
                End If

            End Sub

            ''' <summary>
            ''' Input for one fund: the Stichtag of the run and the fund's PR row key, which
            ''' contract owners are matched against.
            ''' </summary>
            Public Class SollCalcRunnerDataDetail
                Public Stichtag As Date
                Public Fonds As String
            End Class

        End Class

    End Class

#End Region

#End Region

End Module
