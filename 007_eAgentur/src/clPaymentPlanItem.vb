' Represents one item of a payment plan and, for an item tied to a contract, turns its settings
' into scheduled payment values (ZT rows), which it can also book. Update first checks that no
' values exist yet for this item. It then resolves the start date, the total amount and the number
' of rates, splits the amount into rounded installments and saves them in one bulk operation. The
' date and amount helpers take either an explicit field or a field read from the linked contract,
' optionally shifted by days or months. The contract and transaction rule are cached in private
' fields, filled from constructor sub rows or loaded lazily.
Imports mdTools

<TableID("6Q")>
Public Class clPaymentPlanItem
    Inherits eAgentur.clRowObjectsBase
#Region "consts"
    ''' <summary>
    ''' Allowed values of PaymentStartAdditionalUnit and RateEndAdditionalUnit; any other non-empty
    ''' unit makes CalcStartDate or CalcRateEndDate throw.
    ''' </summary>
    Public Const ADDINIONAL_UNIT_DAY As String = "days"
    Public Const ADDINIONAL_UNIT_MONTH As String = "months"

    Public Const FIXED_AMOUNT As String = "fixedAmount"
#End Region

#Region "Fields"
#Region "members"
    ''' <summary>
    ''' Cached contract, prefilled by the row constructor from a sub row of table "20" or loaded on
    ''' first GetContract call; once set it is never reloaded.
    ''' </summary>
    Private mContract As clContract = Nothing
    ''' <summary>
    ''' Cached transaction rule, prefilled from a sub row of table "G2" or loaded by
    ''' GetTransactionRule when TransactionRule is set.
    ''' </summary>
    Private mTransactionRule As clFondsTransactionRule = Nothing
#End Region

#Region "properties"
#Region "database relevant"

    <FieldID("6Q66P")>
    Public Property PaymentPlan As Integer

    <FieldID("6Q620")>
    Public Property ContractId As String

    <FieldID("6Q36Q")>
    Public Property ParentID As String

    <FieldID("6Q6G2")>
    Public Property TransactionRule As String

    <FieldID("6Q800")>
    Public Property PaymentStart As Date?

    ''' <summary>
    ''' Offset added to the contract date named by PaymentStartCalcField; it is used only when
    ''' PaymentStart itself is empty.
    ''' </summary>
    <FieldID("6Q801")>
    Public Property PaymentStartAdditional As Integer?

    <FieldID("6Q802")>
    Public Property PaymentStartAdditionalUnit As String

    <FieldID("6Q803")>
    Public Property PaymentStartCalcField As String

    ''' <summary>
    ''' When set, this fixes the rate count and takes precedence over a count derived from the rate
    ''' end date.
    ''' </summary>
    <FieldID("6Q820")>
    Public Property NumberOfRates As Integer?

    <FieldID("6Q810")>
    Public Property RateEnd As Date?

    <FieldID("6Q811")>
    Public Property RateEndAdditional As Integer?

    <FieldID("6Q812")>
    Public Property RateEndAdditionalUnit As String

    <FieldID("6Q813")>
    Public Property RateEndCalcField As String

    ''' <summary>
    ''' Months between two rates; CalcNextRateDay treats null as 1, and GetRateCount clamps the
    ''' divisor to at least 1.
    ''' </summary>
    <FieldID("6Q822")>
    Public Property RateIntervall As Integer?

    <FieldID("6Q834")>
    Public Property ShareCalcField As String
    <FieldID("6Q830")>
    Public Property TargetAmount As Double?
    ''' <summary>
    ''' Divided by ShareIdenominator when that is set, otherwise by 100 (see GetSharePercentage).
    ''' </summary>
    <FieldID("6Q831")>
    Public Property SharePercantage As Double?

    <FieldID("6Q832")>
    Public Property ShareIdenominator As Integer?

    <FieldID("6Q846")>
    Public Property PostingText As String

    <FieldID("6Q840")>
    Public Property Purpose As Integer?
    <FieldID("6Q897")>
    Public Property Activation As clPaymentPlan.PaymentPlanEvent

    ''' <summary>
    ''' Day of month for rates: 1 to 28, or 31 meaning the last day of each month; GetRateCount
    ''' rejects every other value.
    ''' </summary>
    <FieldID("6Q821")>
    Public Property PayDay As Integer?
    <FieldID("6Q842")>
    Public Property PaymentMethod As String
    <FieldID("6Q898")>
    Public Property Deactivated As Boolean
    ''' <summary>
    ''' When true and no percentage applies, GetSum reduces the base by what other items with the
    ''' same accounts and calc field already hold.
    ''' </summary>
    <FieldID("6Q835")>
    Public Property RestAmount As Boolean
#End Region
#End Region
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    ''' <summary>
    ''' Only the first sub row is inspected; its table id decides whether the transaction rule or
    ''' the contract cache is prefilled.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
        If oRow.SubRows IsNot Nothing AndAlso oRow.SubRows.Count > 0 Then
            If oRow.SubRows(0).TableID = "G2" Then
                mTransactionRule = New clFondsTransactionRule(oDataBlock, oRow.SubRows(0))
            End If
            If oRow.SubRows(0).TableID = "20" Then
                mContract = New clContract(oDataBlock, oRow.SubRows(0))
            End If
        End If
    End Sub
#End Region

#Region "methods"

    ''' <summary>
    ''' Generates the payment values for this item once. If values already exist for this item key
    ''' and owner, nothing is inserted, so repeated calls do not duplicate rows.
    ''' </summary>
    Public Sub Update(oEvent As clPaymentPlan.PaymentPlanEvent)
        Dim oQuery As clSQLQueryNew
        If IsNotEmpty(ContractId) Then

            oQuery = New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
            ' Counts the existing ZT values of this item; a result of 0 is what allows the inserts
            ' below.
            oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6R000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            oQuery.Where.AddSimplePart("6R66Q", Key)
            oQuery.Where.AddSimplePart("6R999", Owner)

            Dim dtPaymentstart As Date? = CalcStartDate()

            Dim dAmount As Double? = GetSum()

            If DataBlock.GetDataEngine.GetIntFromQuery(oQuery, False, Nothing) = 0 Then

                'now do the inserts here
                Dim iNumber As Integer

                ' Numbering continues from the next free number of the contract, increasing by one
                ' per rate.
                iNumber = clPaymentPlanValue.GetNextNumber(DataBlock, GetContract().Identifier)

                Dim oBulk As New clRowObjectsBulk

                If dAmount IsNot Nothing Then
                    ' dtPaymentstart is passed twice: by value as the original start for the
                    ' count, and by reference so it is moved onto the pay day before the first
                    ' rate is written.
                    Dim iRateCount As Integer? = GetRateCount(dtPaymentstart, dtPaymentstart)

                    If iRateCount IsNot Nothing Then

                        Dim dSumme As Double = 0.0
                        For i As Integer = 1 To iRateCount
                            ' Each rate is amount divided by count, rounded to 2 places; the last
                            ' rate takes the remainder so the total matches exactly, e.g. 100 over
                            ' 3 gives 33.33, 33.33 and 100 - 66.66 = 33.34.
                            Dim dPartAmout As Double = RoundKfm(dAmount / iRateCount, 2)
                            If i = iRateCount Then
                                'last paymentplanitem
                                dPartAmout = RoundKfm(dAmount - dSumme, 2)
                            End If

                            Dim oPaymentPlanValue As clPaymentPlanValue = GetNewPaymentPlanForeCastItem()
                            oPaymentPlanValue.Valuta = dtPaymentstart
                            oPaymentPlanValue.Amount = dPartAmout
                            oPaymentPlanValue.Number = iNumber
                            oPaymentPlanValue.SaveBulk(oBulk)

                            ' The following valuta is shifted by the rate interval from the
                            ' previous rate date, not from the original start.
                            dtPaymentstart = CalcNextRateDay(dtPaymentstart)
                            dSumme += dPartAmout
                            iNumber += 1
                        Next
                    Else
                        TraceInfo($"Sollratecount of paymentplanitem {Key} {Owner} is zero .")
                    End If
                End If

                'saving and updating is done here
                Dim oLastSavedRows = oBulk.Save(DataBlock, Nothing, Nothing, True, Nothing)

                ' Saved rows are booked only when the triggering event and the item's Activation
                ' are both Accepted; otherwise they stay unbooked.
                If oEvent = clPaymentPlan.PaymentPlanEvent.Accepted AndAlso Activation = clPaymentPlan.PaymentPlanEvent.Accepted Then
                    For Each oRD As clRowData In oLastSavedRows
                        Dim oPaymentplanvalue As New clPaymentPlanValue(DataBlock, oRD)
                        oPaymentplanvalue.BookPaymentPlanValue(Nothing, Nothing)
                    Next
                End If

            End If
        Else
            ' Items without a contract cannot generate values, because the start date and the
            ' amount may depend on contract fields.
            Throw New ArgumentException("paymentplanitems without contractid cannot be activated")
        End If
    End Sub

    ''' <summary>
    ''' Builds an unsaved ZT row with a fresh counter key, copying the contract id, item key,
    ''' posting text, purpose and payment method; Update then sets valuta, amount and number.
    ''' </summary>
    Friend Function GetNewPaymentPlanForeCastItem() As clPaymentPlanValue
        Dim oRD As New clRowData(New clRowIdentifier(xtbl.ZT.Table.GetCounterValue(DataBlock), Owner, xtbl.ZT.Table))
        oRD.Status = clRowData.enRowStatus.enPreparedForAdding
        oRD.SetFieldData("6R620", ContractId, False)
        oRD.SetFieldData("6R66Q", Key, False)
        oRD.SetFieldData("6R802", PostingText, False)
        oRD.SetFieldData("6R804", Purpose, False)
        oRD.SetFieldData("6R805", PaymentMethod, False)
        Return New clPaymentPlanValue(DataBlock, oRD)
    End Function

    Public Function GetPaymentPlanItems() As List(Of clPaymentPlanValue)
        Dim oQuery As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
        ' With a contract, returns this item's values for that contract; without one, returns
        ' values belonging to any ZI row of the same owner whose 6Q66Q equals this item's Key.
        If IsNotEmpty(ContractId) Then
            oQuery.Where.AddSimplePart("6R620", ContractId)
            oQuery.Where.AddSimplePart("6R66Q", Key)
        Else
            Dim oTemplateeQuery As New clSQLQueryNew(xtbl.ZI.Table, enSqlFlags.None)
            oTemplateeQuery.Fields.Add("6Q000")
            oTemplateeQuery.Where.AddSimplePart("6Q66Q", Key)
            oTemplateeQuery.Where.AddSimplePart("6Q999", Owner)
            oQuery.Where.AddSimpleInPart("6R66Q", oTemplateeQuery)
        End If
        oQuery.Where.AddSimplePart("6R999", Owner)
        ' Sorted ascending by 6R801, with rows that have no value placed last.
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("6R801", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))

        Return oQuery.GetRows(Of clPaymentPlanValue)(DataBlock, Function(db, rd) New clPaymentPlanValue(db, rd))
    End Function

    ''' <summary>
    ''' Precedence: an explicit PaymentStart, then the contract date from PaymentStartCalcField
    ''' shifted by the offset, otherwise Nothing.
    ''' </summary>
    Friend Function CalcStartDate() As Date?
        If IsEmpty(ContractId) Then
            Throw New ArgumentException("startdate without contractid cannot be calculated")
        End If

        If PaymentStart.HasValue Then
            Return PaymentStart
        Else
            Dim oCalcTermType As clCalcTerms.enCalcTermTypes
            If IsNotEmpty(PaymentStartAdditionalUnit) Then
                If PaymentStartAdditionalUnit = ADDINIONAL_UNIT_DAY Then
                    oCalcTermType = clCalcTerms.enCalcTermTypes.enDaily
                ElseIf PaymentStartAdditionalUnit = ADDINIONAL_UNIT_MONTH Then
                    oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly
                Else
                    ' An unknown unit throws even when no calc field is set, because the unit is
                    ' checked before the contract is read.
                    Throw New ArgumentException("wrong paymentstartadditionalunit " & PaymentStartAdditionalUnit)
                End If
            End If

            If IsNotEmpty(PaymentStartCalcField) Then
                'now read contract
                Dim dtResult As Date? = GetContract().GetFieldData(PaymentStartCalcField, DataBlock).ValueDateNullable
                If dtResult IsNot Nothing Then
                    If PaymentStartAdditional IsNot Nothing AndAlso oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                        ' For example, a contract date of 15 January with offset 2 and unit months
                        ' is passed to ShiftDateByMonth with 2.
                        Return ShiftDateByMonth(dtResult, PaymentStartAdditional.Value)
                    ElseIf PaymentStartAdditional IsNot Nothing AndAlso oCalcTermType = clCalcTerms.enCalcTermTypes.enDaily Then
                        Return ShiftDate(dtResult, PaymentStartAdditional.Value)
                    Else
                        Return dtResult
                    End If
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the end date with the same rules as CalcStartDate, using the RateEnd fields;
    ''' GetRateCount uses it only when NumberOfRates is empty.
    ''' </summary>
    Private Function CalcRateEndDate() As Date?
        If IsEmpty(ContractId) Then
            Throw New ArgumentException("startdate without contractid cannot be calculated")
        End If

        If RateEnd.HasValue Then
            Return RateEnd
        Else
            Dim oCalcTermType As clCalcTerms.enCalcTermTypes
            If IsNotEmpty(RateEndAdditionalUnit) Then
                If RateEndAdditionalUnit = ADDINIONAL_UNIT_DAY Then
                    oCalcTermType = clCalcTerms.enCalcTermTypes.enDaily
                ElseIf RateEndAdditionalUnit = ADDINIONAL_UNIT_MONTH Then
                    oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly
                Else
                    Throw New ArgumentException("wrong paymentstartadditionalunit " & RateEndAdditionalUnit)
                End If
            End If

            If IsNotEmpty(RateEndCalcField) Then
                'now read contract
                Dim dtResult As Date? = GetContract().GetFieldData(RateEndCalcField, DataBlock).ValueDateNullable
                If dtResult IsNot Nothing Then
                    If RateEndAdditional IsNot Nothing AndAlso oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                        Return ShiftDateByMonth(dtResult, RateEndAdditional.Value)
                    ElseIf RateEndAdditional IsNot Nothing AndAlso oCalcTermType = clCalcTerms.enCalcTermTypes.enDaily Then
                        Return ShiftDate(dtResult, RateEndAdditional.Value)
                    Else
                        Return dtResult
                    End If
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A fixed TargetAmount wins; otherwise the amount is read from the contract field named by
    ''' ShareCalcField. The result is Nothing when neither is available.
    ''' </summary>
    Friend Function GetBaseSum() As Double?
        Dim dSum As Double?
        If TargetAmount IsNot Nothing Then
            dSum = TargetAmount
        End If

        If IsNotEmpty(ShareCalcField) Then
            If dSum Is Nothing Then
                dSum = GetContract().GetFieldData(ShareCalcField, DataBlock).ValueDoubleNullable
            End If
        End If

        Return dSum
    End Function

    ''' <summary>
    ''' Final amount to distribute, rounded to 2 places. A base with a percentage is multiplied by
    ''' the share. Otherwise, in the rest amount case, the base is reduced by values already stored
    ''' for the contract under other items.
    ''' </summary>
    Friend Function GetSum() As Double?
        Dim dSum As Double? = GetBaseSum()
        If dSum IsNot Nothing AndAlso SharePercantage IsNot Nothing Then
            Return dSum * GetSharePercentage()
        ElseIf RestAmount AndAlso IsNotEmpty(ShareCalcField) AndAlso GetTransactionRule() IsNot Nothing Then
            'select our outputsaldo
            Dim oOutputQuery = New clSQLQueryNew(xtbl.ZI.Table, enSqlFlags.None)
            oOutputQuery.Fields.Add("6Q000")
            oOutputQuery.From.AddTable(xtbl.VV.Table, JOIN_TYPE.INNER_JOIN)
            oOutputQuery.Where.AddSimplePart("6Q999", Owner)
            ' Other items of the same owner (this one excluded) with the same account, contra
            ' account and calc field count as already distributed.
            oOutputQuery.Where.AddSimplePart("6Q000", Key, enClause_Operator.Modifier_NOT)
            oOutputQuery.Where.AddSimplePart("G2661", GetTransactionRule.Account)
            oOutputQuery.Where.AddSimplePart("G2800", GetTransactionRule.ContraAccount)
            oOutputQuery.Where.AddSimplePart("6Q834", ShareCalcField)

            Dim oQuery = New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
            oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6R800", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
            oQuery.Where.AddSimplePart("6R620", GetContract.Key)
            oQuery.Where.AddSimplePart("6R999", GetContract.Owner)
            oQuery.Where.AddSimpleInPart("6R66Q", oOutputQuery)

            Dim dPayedOutputSaldo As Double = DataBlock.GetDataEngine.GetDblFromQuery(oQuery, False, Nothing)
            dSum -= dPayedOutputSaldo
            ' The remainder is floored at zero, e.g. a base of 1000 with 1200 already held by
            ' other items yields 0.
            dSum = Math.Max(dSum.Value, 0.0)
        End If

        If dSum IsNot Nothing Then
            dSum = RoundKfm(dSum.Value, 2)
        End If

        Return dSum
    End Function

    ''' <summary>
    ''' Examples: 25 with denominator 1000 gives 0.025; 25 with no denominator gives 0.25; no
    ''' percentage gives 1.0.
    ''' </summary>
    Friend Function GetSharePercentage() As Double
        If SharePercantage IsNot Nothing AndAlso ShareIdenominator IsNot Nothing Then
            Return SharePercantage.Value / ShareIdenominator.Value
        ElseIf SharePercantage IsNot Nothing Then
            Return SharePercantage.Value / 100.0
        Else
            Return 1.0
        End If
    End Function

    ''' <summary>
    ''' Returns the number of rates and moves dRateDate onto the first pay day at or after the
    ''' start.
    ''' </summary>
    Friend Function GetRateCount(dStartDate? As Date, ByRef dRateDate? As Date) As Integer?
        Dim iResult As Integer?
        If NumberOfRates IsNot Nothing Then
            iResult = NumberOfRates
        End If

        dRateDate = dStartDate
        If PayDay IsNot Nothing Then
            Dim iPayDay As Integer = PayDay.Value

            Dim bLastDayNeeded As Boolean = False
            Dim iLastDayPayDay As Integer
            If iPayDay < 1 Then
                Throw New ArgumentException("wrong pay day " & iPayDay)
            End If
            ' 31 means "last day of the month", so it is handled separately from the fixed days 1
            ' to 28.
            If (iPayDay = 31) Then
                bLastDayNeeded = True
            End If
            If (iPayDay > 28 AndAlso iPayDay <> 31) Then
                Throw New ArgumentException("wrong pay day " & iPayDay)
            End If

            If dRateDate IsNot Nothing Then
                If (bLastDayNeeded) Then
                    iLastDayPayDay = Date.DaysInMonth(dRateDate.Value.Year, dRateDate.Value.Month)

                    ' A start already on the last day moves to the next month, e.g. 30 April
                    ' becomes 30 May, then 31 May.
                    If dRateDate.Value.Day = iLastDayPayDay Then

                        dRateDate = dRateDate.Value.AddMonths(1)
                        iLastDayPayDay = Date.DaysInMonth(dRateDate.Value.Year, dRateDate.Value.Month)
                    End If

                    ' Otherwise the date is pushed to its own month end, e.g. 10 February 2023
                    ' becomes 28 February.
                    If (dRateDate.Value.Day < iLastDayPayDay) Then
                        dRateDate = dRateDate.Value.AddDays(iLastDayPayDay - dRateDate.Value.Day)
                    End If
                Else
                    ' With pay day 15, a start on 10 March becomes 15 March; a start on 20 March
                    ' goes to 20 April and then back to 15 April.
                    If (dRateDate.Value.Day < PayDay) Then
                        dRateDate = dRateDate.Value.AddDays(iPayDay - dRateDate.Value.Day)
                    Else

                        dRateDate = dRateDate.Value.AddMonths(1)
                        dRateDate = dRateDate.Value.AddDays(iPayDay - dRateDate.Value.Day)
                    End If
                End If
            End If
        End If

        ' Derives the count from the rate end, using the unadjusted start date. Example: start 15
        ' January and end 15 December give an 11 month difference and 11 rates; an end on 20
        ' December adds one rate, giving 12.
        If iResult Is Nothing Then
            Dim dRateEnd? As Date = CalcRateEndDate()
            If dRateEnd IsNot Nothing AndAlso dStartDate IsNot Nothing Then
                Dim iDiff As Long = DateDiff(DateInterval.Month, dStartDate.Value, dRateEnd.Value)
                If iDiff < 0 Then
                    Throw New ArgumentException(_T("ratestart after rateend", Nothing))
                End If
                ' The month difference is divided by the interval and rounded to a whole number of
                ' rates.
                iResult = MakeInt(RoundKfm(iDiff / Math.Max(If(RateIntervall Is Nothing, 1, RateIntervall.Value), 1), 0))
                If dRateEnd.Value.Day > dStartDate.Value.Day Then
                    iResult += 1
                End If
            End If
        End If

        ' Without a fixed count or a usable end date, a single rate is produced.
        If iResult Is Nothing Then
            iResult = 1
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' A missing date stays missing; otherwise the date is shifted by RateIntervall months,
    ''' defaulting to 1.
    ''' </summary>
    Friend Function CalcNextRateDay(dRateDate? As Date) As Date?
        If dRateDate Is Nothing Then
            Return Nothing
        Else

            Dim iRateIntervall As Integer = 1
            If RateIntervall IsNot Nothing Then
                iRateIntervall = RateIntervall.Value
            End If

            Return ShiftDateByMonth(dRateDate, iRateIntervall)
        End If
    End Function

    ''' <summary>
    ''' Loads the contract lazily with all VT fields by the identifier built from ContractId, Owner
    ''' and table "20", then caches it for later calls.
    ''' </summary>
    Private Function GetContract() As clContract
        If mContract Is Nothing Then
            Dim oQuery As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
            oQuery.Fields.AddRange(xtbl.VT.Table.Fields)
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(ContractId, Owner, "20")))
            mContract = New clContract(DataBlock, oQuery.GetFirstRowData(DataBlock))
        End If
        Return mContract
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is cached and TransactionRule is empty, which disables the rest
    ''' amount branch of GetSum.
    ''' </summary>
    Friend Function GetTransactionRule() As clFondsTransactionRule
        If mTransactionRule Is Nothing AndAlso IsNotEmpty(TransactionRule) Then
            mTransactionRule = New clFondsTransactionRule(DataBlock, DataBlock.QueryRow(New clRowIdentifier(TransactionRule, Owner, "G2"), False))
        End If
        Return mTransactionRule
    End Function
#End Region
End Class
