' Recomputes the forecast rows of a contract's payment plan from its plan items, and compares the
' planned sums per account pair with contract fields. UpdateForecast reads the contract's active
' plan items and groups those with a posting account pair by share field, or by "fixedAmount". For
' each item it spreads the amount not yet covered by booked or locked rows over the remaining
' rates: it reuses open rows, deletes surplus ones and creates new ones. It then calls
' ReOrderPaymentPlanValues to renumber every row. CheckPaymentPlanOverview and GetPaymentPlanSums
' both read the grouped query built by GetSumQuery, and GetPaymentPlanValues loads value rows for
' a target, optionally bounded by value date.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Public Module mdPaymentPlanForecast

#Region "Header"

#Region "Enumerations"
    ''' <summary>
    ''' Flag kinds of a plan value; each Description attribute holds the German display text of its
    ''' member.
    ''' </summary>
    Public Enum enPaymentPlanOverviewFlags
        <Description("Für Fälligstellung gesperrt")> AccelerationLocked
        <Description("gegen automatische Änderungen gesperrt")> AutoUpdateLocked
        <Description("Bereits übertragen")> AlreadyTransferred
        <Description("Korrektur/Korrekturzeile")> Correction
        <Description("Ausgesetzt")> Discarded
        <Description("Rücklastschrift")> ChargeBack
    End Enum


    ''' <summary>
    ''' Choices for adjusting later rates after a special payment; the Description of nix reads "no
    ''' adjustment".
    ''' </summary>
    Public Enum enPaymentPlanSpecialPaymentCorrectionMethods
        <Description("Ratenbetrag aller Folgeraten kürzen")> ReduceAmount
        <Description("Raten am Ende küzen")> ReduceLastRates
        <Description("Folgende Raten aussetzen")> ReduceNextRates
        <Description("keine Anpassung")> nix
    End Enum
    ''' <summary>
    ''' Choices for adjusting rates after suspended payments; as above, nix carries the "no
    ''' adjustment" description.
    ''' </summary>
    Public Enum enPaymentPlanSuspendedPaymentCorrectionMethods
        <Description("Ratenbetrag aller Folgeraten erhöhen")> IncreaseAmount
        <Description("Raten am Ende hinzufügen")> AddAfterLastRate
        <Description("Ratenbetrag in Anzahl der ausgesetzten Raten erhöhen")> DoubleRates
        <Description("keine Anpassung")> nix
    End Enum
#End Region 'Enumerations

#End Region


#Region "Member Functions"
    ''' <summary>
    ''' Rebuilds the forecast values of one contract; riContract must point to a row of table "20",
    ''' otherwise an ArgumentException is thrown before anything is read.
    ''' </summary>
    Public Sub UpdateForecast(oDataBlock As clDataBlock, riContract As clRowIdentifier)
        If riContract Is Nothing OrElse riContract.TableID <> "20" Then
            Throw New ArgumentException("wrong identifier")
        End If

        '---------------------------------------------------------------
        'get all Referrers
        Dim oQ As clSQLQueryNew = New clSQLQueryNew(xtbl.ZI.Table, enSqlFlags.None)
        ' Plan items are restricted to the contract's key and owner, and deactivated items are
        ' excluded.
        oQ.Where.AddSimplePart("6Q620", riContract.Key)
        oQ.Where.AddSimplePart("6Q999", riContract.Owner)
        oQ.Where.AddSimplePart(xtbl.ZI.Deactivated, False)

        ' These two sort entries fix the order of the items inside each group, and so the order in
        ' which items are processed.
        oQ.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.ZI.CalcWithRestAmount, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
        oQ.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.ZI.Sort, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

        'procreate shares and fixed values
        Dim oPPIDict As New Dictionary(Of String, Dictionary(Of String, List(Of clPaymentPlanItem)))
        Dim oPPIDictShareAmounts As New Dictionary(Of String, Dictionary(Of String, List(Of KeyValuePair(Of clPaymentPlanItem, Double))))
        Dim lPPI As New List(Of clPaymentPlanItem)
        ' Only items whose transaction rule has a positive account and contra account are grouped.
        ' The share field wins over a target amount, and an item with neither is skipped.
        For Each oPPI In oQ.GetRows(Of clPaymentPlanItem)(oDataBlock, Function(db, RD) New clPaymentPlanItem(db, RD))
            lPPI.Add(oPPI)

            If oPPI.GetTransactionRule().Account > 0 AndAlso oPPI.GetTransactionRule().ContraAccount > 0 Then
                Dim shareKey As String = ""
                If IsNotEmpty(oPPI.ShareCalcField) Then
                    shareKey = oPPI.ShareCalcField
                Else
                    If oPPI.TargetAmount.HasValue Then
                        shareKey = "fixedAmount"
                    End If
                End If

                If Not IsEmpty(shareKey) Then
                    If Not oPPIDict.ContainsKey(shareKey) Then
                        oPPIDict.Add(shareKey, New Dictionary(Of String, List(Of clPaymentPlanItem)))
                        oPPIDictShareAmounts.Add(shareKey, New Dictionary(Of String, List(Of KeyValuePair(Of clPaymentPlanItem, Double))))
                    End If
                    ' The inner key joins both accounts, e.g. account 4711 and contra account 1200
                    ' give "4711_1200", which is split again further down.
                    Dim key As String = oPPI.GetTransactionRule().Account & "_" & oPPI.GetTransactionRule().ContraAccount
                    If Not oPPIDict(shareKey).ContainsKey(key) Then
                        oPPIDict(shareKey).Add(key, New List(Of clPaymentPlanItem))
                        oPPIDictShareAmounts(shareKey).Add(key, New List(Of KeyValuePair(Of clPaymentPlanItem, Double)))
                    End If
                    oPPIDict(shareKey)(key).Add(oPPI)
                    ' Kept in parallel with oPPIDict, with one entry per item seeded at 0.0, so
                    ' both dictionaries share the same keys.
                    oPPIDictShareAmounts(shareKey)(key).Add(New KeyValuePair(Of clPaymentPlanItem, Double)(oPPI, 0.0))
                End If
            End If
        Next

        '--------------------------------------------------------------------------
        'get contract
        Dim obeQ As clSQLQueryNew = New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
        obeQ.Fields.AddRange(xtbl.VT.Table.Fields)
        obeQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riContract))

        ' The contract is loaded by its row identifier; its plan overview is fetched once and
        ' reused for every item below.
        Dim oContract As New clContract(oDataBlock, obeQ.GetFirstRowData(oDataBlock))

        '--------------------------------------------------------------------------
        'get aktualPaymentPlanOverview
        Dim lValuesata As List(Of clPaymentPlanValue) = oContract.GetPaymentPlanOverview()

        'get payment Plan overview
        For Each oPPIKVP In oPPIDict

            Dim dLastRestBaseSum As Double?
            ' For a share key the contract field of that name is read; the "fixedAmount" group has
            ' no such field.
            If oPPIKVP.Key <> "fixedAmount" Then
                Dim f As clRowData.clFieldData = oContract.GetFieldData(oPPIKVP.Key, oDataBlock)
                dLastRestBaseSum = f.ValueDouble
            End If

            'by Gegenkonto . Contraaccount
            For Each oFCRKVP In oPPIKVP.Value

                ' Recovers the account pair from the "account_contra" key built while grouping.
                Dim r() As String = oFCRKVP.Key.Split("_"c)

                Dim dSum As Double = 0.0

                Dim iAccount As Integer = MakeInt(r(0))
                Dim iContraAccount As Integer = MakeInt(r(1))

                ' Sums the booked values of the whole contract that carry the same positive
                ' account pair.
                For Each oValue In lValuesata
                    If oValue.Booked Then
                        Dim iValueAccount As Integer = oValue.GetTransactionRule().Account
                        Dim iValueContraAccount As Integer = oValue.GetTransactionRule().ContraAccount

                        If iValueAccount > 0 AndAlso iValueContraAccount > 0 AndAlso iAccount = iValueAccount AndAlso iContraAccount = iValueContraAccount Then
                            dSum += oValue.Amount.Value
                        End If
                    End If
                Next

                ' The base sum is taken from the first item of the group, in the sort order of the
                ' item query.
                Dim iSollBase As Double? = oFCRKVP.Value(0).GetBaseSum()
                Dim dLastRestBase As Double? = Nothing
                If iSollBase.HasValue Then
                    dLastRestBase = (iSollBase.Value - dSum)
                End If

                For Each oFC As clPaymentPlanItem In oFCRKVP.Value

                    'nun je oItem eigene Forecastliste machen.
                    Dim oShareAmounts As New clRowObjectsBulk

                    ' Items without a sum get no redistribution, and the empty bulk is still saved
                    ' at the end of the loop.
                    Dim dAmount As Double? = oFC.GetSum()
                    If dAmount.HasValue Then
                        ' Only values linked to this item by PaymentPlanItemID are considered for
                        ' reuse, deletion and counting.
                        Dim lPaymentPlanValues As List(Of clPaymentPlanValue) = lValuesata.Where(Function(oValue) oValue.PaymentPlanItemID = oFC.Key).ToList()
                        'Zwischensumme der bereits genutzen Beträge ermitteln
                        Dim sqlZT As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
                        ' Sums ZT amounts of this contract and owner that have a BuchungsdatenID
                        ' and belong to this item; the absolute value is taken.
                        sqlZT.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.ZT.Amount, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
                        sqlZT.Where.AddSimplePart(xtbl.ZT.VertragsNr, oContract.Key)
                        sqlZT.Where.AddSimplePart(xtbl.ZT.Owner, oContract.Owner)
                        sqlZT.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.ZT.BuchungsdatenID))

                        'Only posting rules have to be observed.
                        sqlZT.Where.AddSimplePart(xtbl.ZT.PaymentPlanItemID, oFC.Key)

                        Dim dAlreadyDistributed As Double = Math.Abs(oDataBlock.GetDataEngine().GetDecFromQuery(sqlZT, False, Nothing))

                        ' Remaining amount to spread: e.g. item sum 1200 with 300 already
                        ' distributed leaves 900.
                        Dim dRestToDistibute As Double = 1 * (Math.Abs(dAmount.Value) - dAlreadyDistributed)

                        Dim iCountBooked As Integer = lPaymentPlanValues.Where(Function(oValue) oValue.Booked).Count()
                        Dim iCountOpen As Integer = lPaymentPlanValues.Count - iCountBooked

                        Dim dNextRateDay As Date?
                        ' dNextRateDay is handed to GetRateCount and later serves as the first
                        ' rate's date; a Nothing count makes .Value throw
                        ' InvalidOperationException.
                        Dim iCountSollRates As Integer = oFC.GetRateCount(oFC.CalcStartDate(), dNextRateDay).Value

                        ' If a remainder above 0.001 is left but every existing value is booked,
                        ' one extra rate and one open slot are added so the rest lands in a new
                        ' row; with zero planned rates this is only traced.
                        If Math.Abs(dRestToDistibute) > 0.001 AndAlso iCountOpen = 0 Then
                            If iCountSollRates > 0 Then
                                TraceInfo(String.Format("All paymentplanvalues of paymentplanitem {0} {1} are booked. The restamount {2:N2} is stored in a new value.", oFC.Key, oFC.Owner, dRestToDistibute))
                                iCountSollRates += 1
                                iCountOpen += 1
                            Else
                                TraceInfo(String.Format("Sollratecount of paymentplanitem {0} {1} is zero.", oFC.Key, oFC.Owner))
                            End If
                        End If

                        Dim lBlockedDates As New List(Of Date)
                        Dim lOpenValues As New List(Of clPaymentPlanValue)
                        ' Booked values block their dates. Auto-update-locked, transferred or
                        ' discarded values count as booked, and their amounts reduce the rest. All
                        ' other values stay open for reuse.
                        For Each oPPV In lPaymentPlanValues
                            If oPPV.Booked Then
                                lBlockedDates.Add(oPPV.Valuta.Value)
                            ElseIf oPPV.AutoUpdateLocked OrElse oPPV.AlreadyTransferred OrElse oPPV.Discarded Then
                                iCountOpen -= 1
                                iCountBooked += 1
                                If oPPV.Discarded Then
                                    If oPPV.Valuta.HasValue Then
                                        lBlockedDates.Add(oPPV.Valuta.Value)
                                    End If
                                End If
                                If oPPV.Amount.HasValue Then
                                    dAlreadyDistributed += oPPV.Amount.Value
                                    dRestToDistibute -= oPPV.Amount.Value
                                    ' A positive correction row adds a planned rate, so it does
                                    ' not use up one of the regular slots.
                                    If oPPV.Amount.Value > 0 AndAlso oPPV.Correction Then
                                        iCountSollRates += 1
                                    End If
                                    ' Auto-update-locked values with an amount also block their
                                    ' date, so no new rate is placed on it.
                                    If oPPV.AutoUpdateLocked Then
                                        lBlockedDates.Add(oPPV.Valuta.Value)
                                    End If
                                End If
                            Else
                                If oPPV.Amount.Value > 0 AndAlso oPPV.Correction Then
                                    iCountSollRates += 1
                                End If
                                lOpenValues.Add(oPPV)
                            End If
                        Next

                        ' Redistribution runs only if more than 0.001 remains and at least one
                        ' open slot exists.
                        If Math.Abs(dRestToDistibute) > 0.001 AndAlso iCountOpen > 0 Then
                            ' Planned rates minus booked-like rows gives the rates still to fill:
                            ' e.g. 12 planned and 4 booked leave 8.
                            iCountSollRates -= iCountBooked
                            If iCountSollRates < 0 Then
                                ' More booked-like rows than planned rates: all open rows are
                                ' deleted and saved, and Continue For moves on to the next item.
                                For Each oOpen In lOpenValues
                                    oOpen.DeleteBulk(oShareAmounts)
                                Next
                                oShareAmounts.Save(oDataBlock, Nothing, Nothing, True, Nothing)
                                Continue For
                            End If

                            ' Surplus open rows are removed from the end: e.g. 8 rates to fill and
                            ' 10 open rows delete the last two.
                            Dim iDiff As Integer = iCountSollRates - iCountOpen
                            If iDiff < 0 Then
                                While iDiff < 0
                                    Dim oLast As clPaymentPlanValue = lOpenValues.Last()
                                    oLast.DeleteBulk(oShareAmounts)
                                    lOpenValues.Remove(oLast)
                                    iCountOpen -= 1
                                    iDiff = iCountSollRates - iCountOpen
                                End While
                            End If

                            ' New rows take consecutive numbers from here;
                            ' ReOrderPaymentPlanValues later renumbers all rows anyway.
                            Dim iNextNumber As Integer = clPaymentPlanValue.GetNextNumber(oDataBlock, oContract.Identifier)
                            Dim dDistributed As Double = 0.0
                            ' Open rows are reused in their existing order, and new rows are
                            ' created from the item only when the open rows run out.
                            For iRate As Integer = 1 To iCountSollRates
                                Dim oItem As clPaymentPlanValue
                                If lOpenValues.Count >= iRate Then
                                    oItem = lOpenValues(iRate - 1)
                                Else
                                    oItem = oFC.GetNewPaymentPlanForeCastItem()
                                    lOpenValues.Add(oItem)
                                End If

                                ' The first rate keeps the day set by GetRateCount, and later
                                ' rates advance from the previous one. Any day in lBlockedDates is
                                ' stepped past.
                                If iRate > 1 Then
                                    dNextRateDay = oFC.CalcNextRateDay(dNextRateDay)
                                End If
                                If dNextRateDay.HasValue Then
                                    While lBlockedDates.Contains(dNextRateDay.Value)
                                        dNextRateDay = oFC.CalcNextRateDay(dNextRateDay)
                                    End While
                                End If
                                If dNextRateDay.HasValue Then
                                    oItem.Valuta = dNextRateDay.Value
                                End If

                                ' Each rate is the rest divided evenly and rounded to two places,
                                ' and the last rate takes what is left so the total matches: 100
                                ' over 3 gives 33.33, 33.33 and 33.34.
                                Dim dRate As Double = RoundKfm(dRestToDistibute / iCountSollRates, 2)
                                If iRate = iCountSollRates Then
                                    dRate = RoundKfm(dRestToDistibute - dDistributed, 2)
                                End If

                                ' A rate of zero leaves the row's amount, text and number
                                ' untouched and does not queue a save.
                                If dRate <> 0 Then
                                    oItem.Amount = dRate
                                    oItem.PostingText = oFC.PostingText
                                    If Not oItem.Number.HasValue Then
                                        oItem.Number = iNextNumber
                                        iNextNumber += 1
                                    End If
                                    dDistributed += dRate
                                    oItem.SaveBulk(oShareAmounts)
                                End If
                            Next
                        ElseIf iCountOpen > 0 Then
                            ' Nothing left to spread, so every open row of this item is deleted.
                            For Each oOpen In lOpenValues
                                oOpen.DeleteBulk(oShareAmounts)
                            Next
                        End If
                    End If

                    ' One save per item commits all queued saves and deletes collected in
                    ' oShareAmounts.
                    oShareAmounts.Save(oDataBlock, Nothing, Nothing, True, Nothing)

                Next oFC

            Next oFCRKVP

        Next

        ' Renumbering runs once after every group and item has been processed.
        ReOrderPaymentPlanValues(oDataBlock, oContract)
    End Sub
    ''' <summary>
    ''' Numbers the contract's plan values 1..n in the order GetPaymentPlanOverview returns them,
    ''' and writes them in one bulk save.
    ''' </summary>
    Public Sub ReOrderPaymentPlanValues(oDataBlock As clDataBlock, oContract As clContract)

        Dim lValuesata As List(Of clPaymentPlanValue) = oContract.GetPaymentPlanOverview()

        Dim i As Integer = 1
        Dim oBulk As New clRowObjectsBulk

        For Each oV In lValuesata
            oV.Number = i
            oV.SaveBulk(oBulk)

            i += 1
        Next
        oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' Returns one localized message per account pair whose planned sum differs from the contract
    ''' field named in that row; an empty list means no difference was found or the query returned
    ''' no rows.
    ''' </summary>
    Public Function CheckPaymentPlanOverview(oDataBlock As clDataBlock, riContract As clRowIdentifier) As List(Of String)
        Dim oRet As New List(Of String)

        'contract
        Dim oQ As clSQLQueryNew = New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
        oQ.Fields.AddRange(xtbl.VT.Table.Fields)
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riContract))

        Dim oContract As New clContract(oDataBlock, oQ.GetFirstRowData(oDataBlock))

        ' Columns follow GetSumQuery: account, contra account, contract field name, then the
        ' summed amount; a Nothing reader yields an empty result.
        Using oDR = oDataBlock.GetDataEngine().GetDataReaderFromQuery(GetSumQuery(oContract), True, Nothing, True, True, -1)
            If oDR IsNot Nothing Then
                While oDR.Read()
                    Dim account = oDR.GetInt32(0)
                    Dim contra = oDR.GetInt32(1)
                    Dim field = oDR.GetString(2)
                    Dim amount = MakeDouble(oDR.GetValue(3), Nothing)
                    ' Rows whose field name is not a field of the contract table are skipped.
                    If xtbl.VT.Table.FieldMap.ContainsKey(field) Then
                        ' The planned amount is compared for exact equality with the field's
                        ' ValueDouble.
                        If Not amount.Equals(oContract.GetFieldData(field, oDataBlock).ValueDouble) Then
                            oRet.Add(_TF("Für das Buchungschlüsselpaar {0} - {1} weicht die Summe {2:N2} in der Zahlungsplanvorschau von der Summe {3:N2} des Vertragsfeldes {4} ab.", account, contra, amount, oContract.GetFieldData(field, Nothing).ValueDouble, mdGlobals.FieldMap(field).FriendlyName))
                        End If
                    End If
                End While
            End If
        End Using

        Return oRet
    End Function


    ''' <summary>
    ''' Reads the same grouped query as CheckPaymentPlanOverview, but returns one item for every row
    ''' with a known contract field, whether or not the amounts differ.
    ''' </summary>
    Public Function GetPaymentPlanSums(oDataBlock As clDataBlock, riContract As clRowIdentifier) As List(Of clPaymentPlanValue.clPaymentPlanValueSumItem)
        Dim oRet As New List(Of clPaymentPlanValue.clPaymentPlanValueSumItem)

        'contract
        Dim oQ As clSQLQueryNew = New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
        oQ.Fields.AddRange(xtbl.VT.Table.Fields)
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riContract))

        Dim oContract As New clContract(oDataBlock, oQ.GetFirstRowData(oDataBlock))

        Using oDR = oDataBlock.GetDataEngine().GetDataReaderFromQuery(GetSumQuery(oContract), True, Nothing, True, True, -1)
            If oDR IsNot Nothing Then
                While oDR.Read()
                    Dim account = oDR.GetInt32(0)
                    Dim contra = oDR.GetInt32(1)
                    Dim field = oDR.GetString(2)
                    Dim amount = MakeDouble(oDR.GetValue(3), Nothing)
                    If xtbl.VT.Table.FieldMap.ContainsKey(field) Then

                        ' Each item pairs the planned sum with the contract field value and the
                        ' field's friendly name.
                        Dim oItem As New clPaymentPlanValue.clPaymentPlanValueSumItem() With {
                            .Account = account, .ContraAccount = contra, .PaymentPlanValueAmount = amount,
                            .ReferenceAmout = oContract.GetFieldData(field, Nothing).ValueDouble,
                            .ReferenceDesignation = mdGlobals.FieldMap(field).FriendlyName
                        }
                        oRet.Add(oItem)
                    End If
                End While
            End If
        End Using

        Return oRet
    End Function

    ''' <summary>
    ''' Builds a grouped query over VV joined to ZI and VT for one contract, returning G2661, G2800
    ''' and 6Q834 per group plus a correlated subquery that sums the matching ZT amounts.
    ''' </summary>
    Friend Function GetSumQuery(oContract As clContract) As clSQLQueryNew

        ' Alias of the second VV instance inside the subquery, which keeps it apart from the outer
        ' query's VV.
        Dim sVZ As String = "ztvv"

        Dim oZTQ As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
        oZTQ.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.ZT.Amount, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
        oZTQ.From.AddTable(xtbl.ZI.Table, JOIN_TYPE.INNER_JOIN)
        oZTQ.Where.AddSimplePart(xtbl.ZT.VertragsNr, oContract.Key)
        oZTQ.Where.AddSimplePart(xtbl.ZT.Owner, oContract.Owner)

        ' These conditions tie the subquery's aliased G2661 and G2800 to the outer row's columns,
        ' so each group sums only its own account pair.
        oZTQ.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(mdGlobals.FieldMap("G2661").GetSQLWithAlias(True, sVZ, enSqlFlags.WithNoLock) & " = " & mdGlobals.FieldMap("G2661").GetSQL()))
        oZTQ.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(mdGlobals.FieldMap("G2800").GetSQLWithAlias(True, sVZ, enSqlFlags.WithNoLock) & " = " & mdGlobals.FieldMap("G2800").GetSQL()))

        Dim sZTSQL As String = oZTQ.GetSQL()

        ' The subquery SQL is split so that its FROM part can be extended by hand before it is
        ' embedded.
        Dim oZTSQLSplit = New clSQLSplit(sZTSQL)

        '-----------------------------------------------------------------
        'all value
        With oZTSQLSplit
            ' Adds VV under the alias, joined to ZI through the relation that GetRelevantJoin
            ' returns for the two tables.
            .SQLFrom &= vbCrLf & "INNER JOIN " & xtbl.VV.Table.SQLTableName & " AS " & sVZ & " ON " & xtbl.ZI.Table.GetRelevantJoin(xtbl.VV.Table).SQL(xtbl.ZI.Table.SQLTableName, sVZ)
        End With

        Dim oQ As New clSQLQueryNew(xtbl.VV.Table, enSqlFlags.None)
        oQ.Fields.AddRange(New String() {"G2661", "G2800", "6Q834"})
        oQ.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField(oZTSQLSplit.SQLOutputString, "SUM"))
        oQ.From.AddTable(xtbl.ZI.Table, JOIN_TYPE.INNER_JOIN)
        oQ.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
        ' The outer query is limited to the contract's key and owner.
        oQ.Where.AddSimplePart("20000", oContract.Key)
        oQ.Where.AddSimplePart("20999", oContract.Owner)
        ' Rows with an empty 6Q834 are excluded, because callers look that value up as a contract
        ' field name.
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6Q834"))
        oQ.GroupBy.Add("G2661")
        oQ.GroupBy.Add("G2800")
        oQ.GroupBy.Add("6Q834")

        Return oQ
    End Function

#End Region

#Region "Internal Functions + Helpers"

    ''' <summary>
    ''' Reads all Data from ZT, which relates to this contract and returns a list of clPaymentPlanValue
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="dFrom"></param>
    ''' <param name="dTo"></param>
    ''' <param name="riTarget"></param>
    ''' <returns></returns>
    Public Function GetPaymentPlanValues(oDataBlock As clDataBlock, dFrom As Date?, dTo As Date?, riTarget As clRowIdentifier) As clBindingListView(Of clPaymentPlanValue)
        ' Returns an empty list when riTarget is Nothing.
        Dim oRet As New clBindingListView(Of clPaymentPlanValue)

        If riTarget IsNot Nothing Then

            Dim oPPVQ As clSQLQueryNew = New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
            ' The contract filter applies only to targets of table "20", and the owner filter only
            ' to tables whose owner type is enOwnerProdukt.
            If riTarget.TableID = "20" Then
                oPPVQ.Where.AddSimplePart(xtbl.ZT.VertragsNr, riTarget.Key)
            End If

            If riTarget.Table.OwnerType = enOwnerType.enOwnerProdukt Then
                oPPVQ.Where.AddSimplePart(xtbl.ZT.Owner, riTarget.Owner)
            End If

            ' Both date bounds are inclusive, and each one is applied only when given.
            If dFrom IsNot Nothing Then
                oPPVQ.Where.AddSimplePart(xtbl.ZT.Valuta, dFrom.Value, enClause_Operator.Clause_EqualorGreater)
            End If
            If dTo IsNot Nothing Then
                oPPVQ.Where.AddSimplePart(xtbl.ZT.Valuta, dTo.Value, enClause_Operator.Clause_EqualorLess)
            End If

            ' Rows come back sorted by Number, which ReOrderPaymentPlanValues keeps consecutive.
            oPPVQ.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.ZT.Number, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            oRet.AddRange(oPPVQ.GetRows(Of clPaymentPlanValue)(oDataBlock, Function(db, rd) New clPaymentPlanValue(db, rd)))
        End If

        Return oRet
    End Function

#End Region

End Module
