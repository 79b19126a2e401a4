' Propagates changes on contract rows (table "20"), value rows ("G0"), bookings ("60"), share
' movements ("8A") and provisions ("30") along the clUebertragung records that link a source
' contract to target contracts. Run picks a handler from the message flags and the row's table ID.
' Each handler finds the contract through a field of the row and reads that contract's field
' "20622" through the DOM. For values starting "8.1" or "8.4", the amount is split over all
' transfers by Quote or Verssumme ratio, and the last transfer takes the remainder. For "8.2" or
' "8.3", a single finalization transfer receives the whole amount. New rows go back to the caller;
' linked rows that already exist are changed or deleted in place.
Imports mimevel.common.Exceptions

''' <summary>
''' All work starts from the overridden Run, which this class receives as a
''' clDataChangeEventMgr.clMessage. The class keeps no fields, so every handler works only on the
''' data block and rows passed in, plus what it queries through them.
''' </summary>
Public Class clDataChangeEvent_Uebertragung
    Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' The result is the row list from the first AddNew or Update handler whose condition matches,
    ''' or Nothing. Contract date changes and all deletes return nothing, so control falls through
    ''' to the later checks. Those later checks test other table IDs and cannot match the same row.
    ''' oSQL and strUser are accepted to fit the base signature.
    ''' </summary>
    Public Overrides Function Run(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Synchronizing messages leave the method before any table check, so none of the
        ' propagation below runs for them.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) Then Return Nothing

        ' A contract update is handled in place: HandleUpdateVT saves the changed transfers and
        ' partner contracts itself. That is why this branch returns nothing and evaluation simply
        ' continues.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oRowNew.TableID = "20" Then
            HandleUpdateVT(oDataBlock, oDiffRow, oRowNew, oRowOld)
        End If

        ' The AddNew and Update branches both return, so the Delete check for "G0" below runs only
        ' when neither of them matched.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso oRowNew.TableID = "G0" Then
            Return HandleAddNewWE(oDataBlock, oRowNew)
        ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oRowNew.TableID = "G0" AndAlso oDiffRow.ContainsField("G0801") Then
            Return HandleUpdateWE(oDataBlock, oDiffRow, oRowNew, oRowOld)
        End If

        ' Deletes test oRowOld, the row as it stood before removal, and the handlers read their
        ' contract and key from it.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso oRowOld.TableID = "G0" Then
            HandleDeleteWE(oDataBlock, oRowOld)
        End If
#Region "Buchungen"

        ' Bookings react only to AddNew and Delete. An update of a "60" row passes through Run
        ' without any effect here.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso oRowNew.TableID = "60" Then
            Return HandleAddNewBD(oDataBlock, oRowNew)
        End If

        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso oRowOld.TableID = "60" Then
            HandleDeleteBD(oDataBlock, oRowOld)
        End If

#End Region

#Region "Anteilsbewegung"
        ' As with values, a share movement update is propagated only when its field "8A802" is
        ' part of the diff.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso oRowNew.TableID = "8A" Then
            Return HandleAddNewAB(oDataBlock, oRowNew)
        ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oRowNew.TableID = "8A" AndAlso oDiffRow.ContainsField("8A802") Then
            Return HandleUpdateAB(oDataBlock, oDiffRow, oRowNew, oRowOld)
        End If

        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso oRowOld.TableID = "8A" Then
            HandleDeleteAB(oDataBlock, oRowOld)
        End If

#End Region

#Region "Provisionen"
        ' Provision updates are propagated only when field "30007" changed.
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso oRowNew.TableID = "30" Then
            Return HandleAddNewPV(oDataBlock, oRowNew)
        ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oRowNew.TableID = "30" AndAlso oDiffRow.ContainsField("30007") Then
            Return HandleUpdatePV(oDataBlock, oDiffRow, oRowNew, oRowOld)
        End If

        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso oRowOld.TableID = "30" Then
            HandleDeletePV(oDataBlock, oRowOld)
        End If

#End Region

        Return Nothing
    End Function

    ''' <summary>
    ''' Applied to a diff row, this is true when any of the three begin-side dates "20819", "20822"
    ''' or "20823" changed. SetBeginEndField pairs them with the end dates "20820", "20807" and
    ''' "20824" in that order.
    ''' </summary>
    Private Function RowContainsBeginField(rd As clRowData) As Boolean
        Return rd.ContainsField("20819") OrElse rd.ContainsField("20822") OrElse rd.ContainsField("20823")
    End Function

    ''' <summary>
    ''' True when any end-side date "20820", "20807" or "20824" is present, which for a diff row
    ''' means it changed.
    ''' </summary>
    Private Function RowContainsEndField(rd As clRowData) As Boolean
        Return rd.ContainsField("20820") OrElse rd.ContainsField("20807") OrElse rd.ContainsField("20824")
    End Function

    ''' <summary>
    ''' Copies one changed date from rdSrc into the matching property of oUT and into the paired
    ''' field of the partner contract rdTgt. A begin field on the target writes ShiftDate(date, -1)
    ''' into the partner's end field. An end field on the source sets the transfer date to
    ''' ShiftDate(date, 1), or to the date unchanged for finalization types, and writes that value
    ''' into the partner's begin field. Example: 20807 changes on the source for a non-finalization
    ''' type. ErgebnisUebergang then becomes ShiftDate(date, 1), and the same value goes into 20822
    ''' of the target row.
    ''' </summary>
    Private Sub SetBeginEndField(oUT As clUebertragung, oUA As clTransferType, rdSrc As clRowData, rdTgt As clRowData, strSrcFieldID As String)
        Dim dt As Date? = rdSrc.FieldData(strSrcFieldID).ValueDateNullable
        ' The finalization category decides whether end dates are copied as they are or moved
        ' forward by ShiftDate, so it must come from the transfer type of this record.
        Dim bIsFinalization As Boolean = oUA.Category = clUebertragung.enTransferCategory.enFinalization
        Select Case strSrcFieldID
            Case "20819"
                oUT.VertragsUebergang = dt.Value
                ' rdTgt is Nothing when the transfer has no partner contract number. In that case
                ' only the transfer object is updated. An empty source date writes Date.MinValue
                ' into the partner field.
                If Not rdTgt Is Nothing Then rdTgt.SetFieldData("20820", If(dt.HasValue, mdDate.ShiftDate(dt.Value, -1), Date.MinValue))
            Case "20822"
                oUT.ErgebnisUebergang = dt.Value
                If Not rdTgt Is Nothing Then rdTgt.SetFieldData("20807", If(dt.HasValue, mdDate.ShiftDate(dt.Value, -1), Date.MinValue))
            Case "20823"
                oUT.EntnahmeUebergang = dt.Value
                If Not rdTgt Is Nothing Then rdTgt.SetFieldData("20824", If(dt.HasValue, mdDate.ShiftDate(dt.Value, -1), Date.MinValue))
            Case "20820"
                ' For the end-side fields an empty source date becomes Date.MinValue on both the
                ' transfer and the partner row.
                oUT.VertragsUebergang = If(dt.HasValue, If(bIsFinalization, dt.Value, mdDate.ShiftDate(dt.Value, 1)), Date.MinValue)
                If Not rdTgt Is Nothing Then rdTgt.SetFieldData("20819", oUT.VertragsUebergang)
            Case "20807"
                oUT.ErgebnisUebergang = If(dt.HasValue, If(bIsFinalization, dt.Value, mdDate.ShiftDate(dt.Value, 1)), Date.MinValue)
                If Not rdTgt Is Nothing Then rdTgt.SetFieldData("20822", oUT.ErgebnisUebergang)
            Case "20824"
                oUT.EntnahmeUebergang = If(dt.HasValue, If(bIsFinalization, dt.Value, mdDate.ShiftDate(dt.Value, 1)), Date.MinValue)
                If Not rdTgt Is Nothing Then rdTgt.SetFieldData("20823", oUT.EntnahmeUebergang)
            ' Any other field ID returns with neither the transfer nor the partner row touched.
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Keeps transfer dates and the partner contract's begin/end dates in step when a contract's
    ''' own begin or end dates change. Each affected transfer and its partner row are saved here,
    ''' one pair per transfer, so the caller gets no rows back.
    ''' </summary>
    Private Sub HandleUpdateVT(oDataBlock As clDataBlock, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData)
        ' A diff that also changes field "20622" is skipped completely, even when it also changes
        ' the dates.
        If Not oDiffRow.ContainsField("20622") Then
            If RowContainsBeginField(oDiffRow) OrElse RowContainsEndField(oDiffRow) Then
                ' Loads the transfers linked to the changed contract. Each one is then checked for
                ' whether this contract is its source or its target.
                Dim lst As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oRowNew.Identifier, True, True)

                Dim oUA As clTransferType = Nothing

                For Each uebertragung In lst
                    ' The transfer type is cached across loop turns and reloaded only when Typ
                    ' differs from the previous transfer's. Consecutive transfers of the same type
                    ' therefore share one query and one clTransferType.
                    If oUA Is Nothing OrElse oUA.Key <> uebertragung.Typ Then
                        ' The type row is read from table "6U" by the transfer's Typ key, using
                        ' the default owner of xtbl.UA.
                        oUA = New clTransferType(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(uebertragung.Typ, xtbl.UA.Table.DefaultOwner, "6U")))
                    End If

                    ' When the contract is the transfer's source and an end date changed, the
                    ' target contract's begin dates are derived from it. The ElseIf means a
                    ' contract matching both source and target is treated only as the source.
                    If uebertragung.QuellVertragsNr = oRowNew.Key AndAlso RowContainsEndField(oDiffRow) Then
                        Dim rdTarget As clRowData = If(IsEmpty(uebertragung.ZielVertragsNr), Nothing, oDataBlock.GetRow(New clRowIdentifier(uebertragung.ZielVertragsNr, uebertragung.Owner, xtbl.VT.Table), True))

                        ' Each changed end field is applied on its own, and the value is read from
                        ' oRowNew, the complete new row, rather than from the diff.
                        If oDiffRow.ContainsField("20820") Then SetBeginEndField(uebertragung, oUA, oRowNew, rdTarget, "20820")
                        If oDiffRow.ContainsField("20807") Then SetBeginEndField(uebertragung, oUA, oRowNew, rdTarget, "20807")
                        If oDiffRow.ContainsField("20824") Then SetBeginEndField(uebertragung, oUA, oRowNew, rdTarget, "20824")

                        ' The transfer is saved first and then the partner row, and only when that
                        ' row could be loaded.
                        uebertragung.Save()
                        If Not rdTarget Is Nothing Then rdTarget.Save(oDataBlock)
                    ElseIf uebertragung.ZielVertragsNr = oRowNew.Key AndAlso RowContainsBeginField(oDiffRow) Then
                        ' Mirror case: when the contract is the target and a begin date changed,
                        ' the source contract's end dates are set to the day-before values
                        ' computed in SetBeginEndField.
                        Dim rdSource As clRowData = If(IsEmpty(uebertragung.QuellVertragsNr), Nothing, oDataBlock.GetRow(New clRowIdentifier(uebertragung.QuellVertragsNr, uebertragung.Owner, xtbl.VT.Table), True))

                        If oDiffRow.ContainsField("20819") Then SetBeginEndField(uebertragung, oUA, oRowNew, rdSource, "20819")
                        If oDiffRow.ContainsField("20822") Then SetBeginEndField(uebertragung, oUA, oRowNew, rdSource, "20822")
                        If oDiffRow.ContainsField("20823") Then SetBeginEndField(uebertragung, oUA, oRowNew, rdSource, "20823")

                        uebertragung.Save()
                        If Not rdSource Is Nothing Then rdSource.Save(oDataBlock)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point for new value rows. It takes the defaults: the rule is looked up per transfer,
    ''' and the transaction number is copied without comparison.
    ''' </summary>
    Private Function HandleAddNewWE(oDataBlock As clDataBlock, oRowNew As clRowData) As IEnumerable(Of clRowData)
        Return clDataChangeEvent_Uebertragung.TriggerRuleForFondsValue(oDataBlock, oRowNew)
    End Function

    ''' <summary>
    ''' New bookings are distributed with the optional arguments at their defaults.
    ''' </summary>
    Private Function HandleAddNewBD(oDataBlock As clDataBlock, oRowNew As clRowData) As IEnumerable(Of clRowData)
        Return TriggerRuleForFondsTransaction(oDataBlock, oRowNew)
    End Function

    ''' <summary>
    ''' New share movements are distributed with the optional arguments at their defaults.
    ''' </summary>
    Private Function HandleAddNewAB(oDataBlock As clDataBlock, oRowNew As clRowData) As IEnumerable(Of clRowData)
        Return TriggerRuleForShareTransaction(oDataBlock, oRowNew)
    End Function

    ''' <summary>
    ''' New provisions are distributed with the rule looked up per transfer.
    ''' </summary>
    Private Function HandleAddNewPV(oDataBlock As clDataBlock, oRowNew As clRowData) As IEnumerable(Of clRowData)
        Return TriggerRuleForProvision(oDataBlock, oRowNew)
    End Function


    ''' <summary>
    ''' Builds the counter-bookings that move a booking's value from its source contract onto the
    ''' transfer targets. It returns Nothing when no transfer reaches the posting stage. The list is
    ''' created lazily, so a list that stays empty can also be returned. Being Friend Shared, other
    ''' code in the assembly can call it directly with a fixed oRule and with bUseTranferTransaction
    ''' set.
    ''' </summary>
    Friend Shared Function TriggerRuleForFondsTransaction(oDataBlock As clDataBlock, oBDRow As clRowData, Optional bUseTranferTransaction As Boolean = False, Optional oRule As clFondsTransactionRule = Nothing) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing

        ' Only bookings that name a contract in "60620" are handled. A "60814" value of "RV", "VE"
        ' or "KH" excludes the booking.
        If oBDRow.ContainsField("60620") AndAlso Not oBDRow.FieldData("60620").Empty AndAlso Not (oBDRow.ContainsField("60814") AndAlso IsOneOf(oBDRow.FieldData("60814").ValueString, {"RV", "VE", "KH"})) Then
            Dim ri As New clRowIdentifier(oBDRow.FieldData("60620").ValueString, oBDRow.Owner, xtbl.VT.Table)

            'Übertragungstypen aus der DOM feststellen:
            Dim strUebTyp As String = MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True))
            ' Select Case True runs the first Case whose prefix test is true. Any other value of
            ' "20622", including an empty one, creates nothing.
            Select Case True

                Case strUebTyp.StartsWithAnyOf("8.1", "8.4")
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt
                    Dim oFT As New clFondsTransaction_new(oDataBlock, oBDRow)
                    Dim oSourceContract As New clContract(oDataBlock, ri)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri)

                    ' dSum and dFSum start at the full booking amount and its foreign-currency
                    ' amount; each proportional share is added to them, so what is left over goes
                    ' to the last transfer.
                    Dim dSum As Decimal = oFT.Value.Value
                    Dim dFSum As Decimal = If(oFT.ForeignValue Is Nothing, 0, oFT.ForeignValue.Value)
                    ' nCount counts down once per transfer before any skip, so it reaches zero
                    ' exactly on the last list entry. That entry receives the remainder instead of
                    ' a computed share.
                    Dim nCount As Integer = lstUebs.Count
                    For Each oUebertragung In lstUebs
                        Dim oContraRule As clFondsTransactionRule = Nothing
                        Dim oRule2 As clFondsTransactionRule = Nothing
                        ' With an explicit rule, the rule is used as the contra rule when the
                        ' booking's account "60661" equals the rule's Account. It is used as the
                        ' second rule when "60008" equals its ContraAccount, and both can apply.
                        ' Without one, both rules are looked up from the transfer type for the
                        ' booking's account and contra account.
                        If Not oRule Is Nothing Then
                            If oBDRow.FieldData("60661").ValueInteger = oRule.Account Then oContraRule = oRule
                            If oBDRow.FieldData("60008").ValueInteger = oRule.ContraAccount Then oRule2 = oRule
                        Else
                            oContraRule = clUebertragung.GetTransRule(oDataBlock, oUebertragung.Typ, oFT.Account.Value, oUebertragung.Owner)
                            oRule2 = clUebertragung.GetTransRule(oDataBlock, oUebertragung.Typ, oFT.ContraAccount.Value, oUebertragung.Owner)
                        End If
                        nCount = nCount - 1

                        ' A transfer with neither rule gets no postings, and nCount has already
                        ' been decremented for it.
                        If oContraRule Is Nothing AndAlso oRule2 Is Nothing Then Continue For

                        Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)

                        Dim dTVal As Decimal = 0
                        Dim dTFVal As Decimal = 0

                        ' When both contracts have a Verssumme of zero and this is the only
                        ' transfer, the whole value moves, with its sign flipped, unless the named
                        ' debug flag is set.
                        If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISABLE_91457_TRANSFER_TRANSACTIONS_AT_ZERO_VERSSUM") Then
                            dTVal = -oFT.Value.Value
                            dTFVal = -If(oFT.ForeignValue Is Nothing, 0, oFT.ForeignValue.Value)
                            dSum += dTVal
                            dFSum += dTFVal
                        Else
                            ' Outside that case, a Verssumme below 0.01 on either contract skips
                            ' the transfer. This also keeps the ratio below from dividing by zero.
                            If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                            ' Example: value 1000, source Verssumme 300, targets 100 and 200. The
                            ' first target gets -RoundKfmDec(1000 × 100/300), about -333.33, and
                            ' dSum drops to about 666.67. The last gets -dSum, so the parts add up
                            ' to exactly 1000 whatever the rounding did.
                            If nCount > 0 Then
                                dTVal = -RoundKfmDec(oFT.Value.Value * (oTargetContract.Verssumme / oSourceContract.Verssumme))
                                dTFVal = -RoundKfmDec(If(oFT.ForeignValue Is Nothing, 0, oFT.ForeignValue.Value) * (oTargetContract.Verssumme / oSourceContract.Verssumme))
                                dSum += dTVal
                                dFSum += dTFVal
                            Else
                                dTVal = -dSum
                                dTFVal = -dFSum
                                dSum = 0
                                dFSum = 0
                            End If
                        End If

                        ' AndAlso binds tighter than OrElse. The booking's transaction number is
                        ' therefore copied when bUseTranferTransaction is off. When it is on, the
                        ' number is copied only if it is larger than the one already stored on the
                        ' transfer.
                        If MakeInt(oFT.Transaction) > 0 Then
                            If bUseTranferTransaction AndAlso oFT.Transaction.Value > oUebertragung.Transaction OrElse Not bUseTranferTransaction Then oUebertragung.Transaction = oFT.Transaction.Value
                        End If
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                        ' The contra rule posts dTVal without a target contract, so it lands on
                        ' the source. It posts -dTVal with oTargetContract, so it lands on the
                        ' target. BookIn suppresses the first posting and BookOut the second. A
                        ' zero share posts nothing.
                        If Not oContraRule Is Nothing AndAlso dTVal <> 0 Then
                            If Not oContraRule.BookIn Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, dTVal, dTFVal, oUebertragung, oContraRule))
                            End If
                            If Not oContraRule.BookOut Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, -dTVal, -dTFVal, oUebertragung, oContraRule, oTargetContract))
                            End If
                        End If
                        ' The second rule uses the opposite signs of the contra rule: -dTVal on
                        ' the source side and dTVal on the target side, with the same BookIn and
                        ' BookOut suppression.
                        If Not oRule2 Is Nothing AndAlso dTVal <> 0 Then
                            If Not oRule2.BookIn Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, -dTVal, -dTFVal, oUebertragung, oRule2))
                            End If
                            If Not oRule2.BookOut Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, dTVal, dTFVal, oUebertragung, oRule2, oTargetContract))
                            End If
                        End If
                    Next

                    ' After the postings, the source contract's open items are regenerated and
                    ' cleared. Any exception here is only logged, so the rows built above are
                    ' still returned to the caller.
                    Try
                        ' This step needs a transaction number on the booking and runs only while
                        ' the named debug flag is not set.
                        If Not oFT.Transaction Is Nothing AndAlso Not IsDebugFlagTrue("DISABLE_#83669") Then
                            Call clOpos.GenerateOPs(oDataBlock, ri)

                            Const clForP0000 As String = "6A000"
                            Const clFor6A800 As String = "6A800"
                            Const clFor6A999 As String = "6A999"
                            ' The pool holds the open items of this transaction for the source
                            ' contract. The transaction set is the "6A" row whose key comes from
                            ' the DOM lookup of "6A000" filtered by transaction number "6A800" and
                            ' owner "6A999".
                            Dim oOPOSC As New clOposClearing With {
                                .Pool = clOposTransaction.QueryOpos(oDataBlock, True, oFT.Transaction.Value, ri, Nothing, Nothing),
                                .TransSet = New clFondsTransactionSet(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(MakeText(oDataBlock.GetDomFirst(clForP0000, {clFor6A800, MakeText(oFT.Transaction.Value)}, {clFor6A999, oFT.Owner})), oFT.Owner, "6A"))),
                                .AccountingMandator = New clAccountingMandator(oDataBlock, oFT.Owner)
                            }
                            ' Clearing uses the booking's valuta and journal dates, with both
                            ' TriState options set to False.
                            Call oOPOSC.Clear(oDataBlock, oFT.ValutaDate, oFT.JournalDate, TriState.False, TriState.False)
                        End If

                    Catch ex As System.Exception
                        mdLogger.LogException("clDataChangeEvnent_HandleAddNewDB", ex)
                    End Try

                ' For "8.2" and "8.3", only transfers of type "B" or of a finalization-category
                ' type are considered. Exactly one of them receives the whole amount. More than
                ' one is logged and raised as MimevelException, and none produces nothing.
                Case strUebTyp.StartsWithAnyOf("8.2", "8.3")
                    Dim oFT As New clFondsTransaction_new(oDataBlock, oBDRow)
                    Dim lstFinalTypes As List(Of String) = GetAllFinalizationTransferTypes(oDataBlock)
                    ' The finalization type list is queried once per call and then checked against
                    ' each transfer's Typ.
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri).Where(Function(oUeb) oUeb.Typ = "B" OrElse lstFinalTypes.Contains(oUeb.Typ)).ToList()

                    Dim dSum As Decimal = oFT.Value.Value
                    Dim dFSum As Decimal = If(oFT.ForeignValue Is Nothing, 0, oFT.ForeignValue.Value)

                    If lstUebs.Count = 1 Then
                        Dim ol As clUebertragung = lstUebs(0)
                        Dim oContraRule As clFondsTransactionRule = Nothing
                        Dim oRule2 As clFondsTransactionRule = Nothing

                        ' Rule selection works as in the distribution branch: an explicit rule is
                        ' matched against "60661" and "60008", otherwise both rules come from the
                        ' transfer type.
                        If Not oRule Is Nothing Then
                            If oBDRow.FieldData("60661").ValueInteger = oRule.Account Then oContraRule = oRule
                            If oBDRow.FieldData("60008").ValueInteger = oRule.ContraAccount Then oRule2 = oRule
                        Else
                            oContraRule = clUebertragung.GetTransRule(oDataBlock, ol.Typ, oFT.Account.Value, ol.Owner)
                            oRule2 = clUebertragung.GetTransRule(oDataBlock, ol.Typ, oFT.ContraAccount.Value, ol.Owner)
                        End If

                        If MakeInt(oFT.Transaction) > 0 Then
                            If bUseTranferTransaction AndAlso oFT.Transaction.Value > ol.Transaction OrElse Not bUseTranferTransaction Then ol.Transaction = oFT.Transaction.Value
                        End If
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)
                        ' In this branch neither posting receives a target contract. The contra
                        ' rule books -dSum and then dSum, the second rule dSum and then -dSum,
                        ' each suppressed by BookIn or BookOut.
                        If Not oContraRule Is Nothing AndAlso dSum <> 0 Then
                            If Not oContraRule.BookIn Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, -dSum, -dFSum, ol, oContraRule))
                            End If
                            If Not oContraRule.BookOut Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, dSum, dFSum, ol, oContraRule))
                            End If
                        End If
                        ' hier wurde nicht auf 0 geprüft und dadurch Dispositionen zum Rücklaufen erstellt (Bug #85129)
                        If Not oRule2 Is Nothing AndAlso dSum <> 0 Then
                            If Not oRule2.BookIn Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, dSum, dFSum, ol, oRule2))
                            End If
                            If Not oRule2.BookOut Then
                                lstNewRows.AddRange(clUebertragung.CreateTransferTransaction(oDataBlock, oFT, -dSum, -dFSum, ol, oRule2))
                            End If
                        End If
                    ElseIf lstUebs.Count > 1 Then
                        mdLogger.LogError("clDataChangeEvent_Uebertragung", String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())), Nothing)
                        Throw New MimevelException(String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())))
                    End If
            End Select
        End If

        Return lstNewRows
    End Function

    ''' <summary>
    ''' Creates transfer value rows for a new value row ("G0") following the same "8.1"/"8.4" and
    ''' "8.2"/"8.3" split as bookings. A single rule applies to all transfers. The shares are
    ''' positive and are taken from BuchungsSumme. It returns Nothing when no transfer reaches the
    ''' posting stage.
    ''' </summary>
    Friend Shared Function TriggerRuleForFondsValue(oDataBlock As clDataBlock, oWERow As clRowData, Optional bUseTranferTransaction As Boolean = False, Optional oValueRule As clFondsTransactionRule = Nothing) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing

        If oWERow.ContainsField("G0620") AndAlso Not oWERow.FieldData("G0620").Empty Then
            Dim ri As New clRowIdentifier(oWERow.FieldData("G0620").ValueString, oWERow.Owner, xtbl.VT.Table)

            'Übertragungstypen aus der DOM feststellen:
            Dim strUebTyp As String = MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True))
            Select Case True

                Case strUebTyp.StartsWithAnyOf("8.1", "8.4")
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt
                    Dim oFondsValue As New clFondsValue(oDataBlock, oWERow)
                    Dim oSourceContract As New clContract(oDataBlock, ri)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri)

                    ' dSum starts at the full BuchungsSumme, and each share is subtracted from it,
                    ' so the last transfer receives what is left.
                    Dim dSum As Decimal = oFondsValue.BuchungsSumme
                    Dim nCount As Integer = lstUebs.Count
                    For Each oUebertragung In lstUebs
                        ' Transfers without a target contract number are skipped before nCount is
                        ' decremented, so they do not count towards reaching the last entry.
                        If IsEmpty(oUebertragung.ZielVertragsNr) Then Continue For

                        ' The looked-up rule is assigned to the parameter itself. Once found for
                        ' the first transfer, it is reused for every later transfer, whatever that
                        ' transfer's type. If the lookup fails, it is retried on the next
                        ' transfer.
                        If oValueRule Is Nothing Then oValueRule = clUebertragung.GetValueTransRule(oDataBlock, oUebertragung.Typ, oFondsValue.WertArt, oFondsValue.Owner)

                        nCount = nCount - 1

                        If oValueRule Is Nothing Then Continue For

                        Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)

                        Dim dTVal As Decimal = 0

                        ' Both contracts have a Verssumme of zero and there is only one transfer:
                        ' the full BuchungsSumme moves unless the named debug flag is set.
                        If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISABLE_91457_TRANSFER_AT_ZERO_VERSSUM") Then
                            dTVal = oFondsValue.BuchungsSumme
                            dSum -= dTVal
                        Else
                            If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                            If nCount > 0 Then
                                ' A non-zero Quote on the transfer takes precedence over the
                                ' Verssumme ratio. Example: Quote 0.25 on a sum of 800 gives
                                ' RoundKfmDec(200) and leaves dSum at 600 for the following
                                ' transfers.
                                Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                dTVal = RoundKfmDec(oFondsValue.BuchungsSumme * dQuote)
                                dSum -= dTVal
                            Else
                                dTVal = dSum
                                dSum = 0
                            End If
                        End If

                        ' The transaction number is taken over under the same rule as for
                        ' bookings. Without bUseTranferTransaction it is copied; with it, it is
                        ' copied only if larger.
                        If MakeInt(oFondsValue.Transaction) > 0 Then
                            If bUseTranferTransaction AndAlso oFondsValue.Transaction.Value > oUebertragung.Transaction OrElse Not bUseTranferTransaction Then oUebertragung.Transaction = oFondsValue.Transaction.Value
                        End If
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                        ' A share of zero creates no row. Each created value row is given the
                        ' target contract.
                        If Not oValueRule Is Nothing AndAlso dTVal <> 0 Then
                            lstNewRows.AddRange(clUebertragung.CreateTransferFondsValue(oDataBlock, oFondsValue, dTVal, oUebertragung, oValueRule, oTargetContract))
                        End If

                    Next

                ' The finalization branch hands the whole BuchungsSumme to the single matching
                ' transfer and passes no target contract.
                Case strUebTyp.StartsWithAnyOf("8.2", "8.3")
                    Dim oFondsValue As New clFondsValue(oDataBlock, oWERow)
                    Dim lstFinalTypes As List(Of String) = GetAllFinalizationTransferTypes(oDataBlock)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri).Where(Function(oUeb) oUeb.Typ = "B" OrElse lstFinalTypes.Contains(oUeb.Typ)).ToList()

                    Dim dSum As Decimal = oFondsValue.BuchungsSumme

                    If lstUebs.Count = 1 Then
                        Dim oUebertragung As clUebertragung = lstUebs(0)

                        If oValueRule Is Nothing Then oValueRule = clUebertragung.GetValueTransRule(oDataBlock, oUebertragung.Typ, oFondsValue.WertArt, oFondsValue.Owner)

                        ' Unlike the other paths, this one copies the transaction number without
                        ' looking at bUseTranferTransaction.
                        If MakeInt(oFondsValue.Transaction) > 0 Then
                            oUebertragung.Transaction = oFondsValue.Transaction.Value
                        End If
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                        If Not oValueRule Is Nothing AndAlso dSum <> 0 Then
                            lstNewRows.AddRange(clUebertragung.CreateTransferFondsValue(oDataBlock, oFondsValue, dSum, oUebertragung, oValueRule, Nothing))
                        End If
                    ElseIf lstUebs.Count > 1 Then
                        mdLogger.LogError("clDataChangeEvent_Uebertragung", String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())), Nothing)
                        Throw New MimevelException(String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())))
                    End If
            End Select
        End If

        Return lstNewRows
    End Function

    ''' <summary>
    ''' Distributes a new share movement ("8A") over the transfers like values. Alongside the share
    ''' count, it tracks dShareSumAV, the fraction of the movement handed out so far. Each created
    ''' row receives both a count and a fraction. It returns Nothing when the movement has no
    ''' ShareCount.
    ''' </summary>
    Friend Shared Function TriggerRuleForShareTransaction(oDataBlock As clDataBlock, oABRow As clRowData, Optional bUseTranferTransaction As Boolean = False, Optional oShareTransactionRule As clFondsTransactionRule = Nothing) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing

        If oABRow.ContainsField("8A620") AndAlso Not oABRow.FieldData("8A620").Empty Then
            Dim ri As New clRowIdentifier(oABRow.FieldData("8A620").ValueString, oABRow.Owner, xtbl.VT.Table)

            'Übertragungstypen aus der DOM feststellen:
            Dim strUebTyp As String = MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True))
            Select Case True

                Case strUebTyp.StartsWithAnyOf("8.1", "8.4")
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt
                    Dim oShareTransaction As New clShareTransaction(oDataBlock, oABRow)
                    If oShareTransaction.ShareCount Is Nothing Then Return lstNewRows
                    Dim oSourceContract As New clContract(oDataBlock, ri)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri)

                    Dim dShareSum As Decimal = oShareTransaction.ShareCount.Value
                    ' dShareSumAV starts at 1, the whole movement, and each proportional transfer
                    ' subtracts its quote. Example: quotes 0.4 and then the last entry give
                    ' fractions 0.4 and 0.6.
                    Dim dShareSumAV As Decimal = 1
                    Dim nCount As Integer = lstUebs.Count
                    For Each oUebertragung In lstUebs
                        If IsEmpty(oUebertragung.ZielVertragsNr) Then Continue For

                        ' As with values, the first rule found is kept in the parameter and used
                        ' for all later transfers.
                        If oShareTransactionRule Is Nothing Then oShareTransactionRule = clUebertragung.GetShareTransactionTransRule(oDataBlock, oUebertragung.Typ, oShareTransaction.ShareType, oShareTransaction.Owner)

                        nCount = nCount - 1

                        If oShareTransactionRule Is Nothing Then Continue For

                        Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)

                        Dim dShareChangeVal As Decimal = 0
                        Dim dShareChangeValAV As Decimal = 0

                        ' The zero-Verssumme single-transfer case moves the full count with a
                        ' fraction of 1.
                        If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISABLE_91457_TRANSFER_AT_ZERO_VERSSUM") Then
                            dShareChangeValAV = 1
                            dShareChangeVal = oShareTransaction.ShareCount.Value
                            dShareSum -= dShareChangeVal
                        Else
                            If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                            If nCount > 0 Then
                                Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                ' The count share is rounded with RoundKfmDec, and the fraction is
                                ' the unrounded quote converted to Decimal.
                                dShareChangeVal = RoundKfmDec(oShareTransaction.ShareCount.Value * dQuote)
                                dShareChangeValAV = MakeDecimal(dQuote)
                                dShareSum -= dShareChangeVal
                                dShareSumAV -= dShareChangeValAV
                            Else
                                ' The last transfer takes the remaining count and the remaining
                                ' fraction, so counts and fractions each sum to the original
                                ' totals.
                                dShareChangeValAV = dShareSumAV
                                dShareChangeVal = dShareSum
                                dShareSum = 0
                            End If
                        End If

                        ' Share movements carry their number in TransactionSet, which is copied
                        ' onto the transfer by the same larger-or-unconditional rule as for
                        ' bookings.
                        If MakeInt(oShareTransaction.TransactionSet) > 0 Then
                            If bUseTranferTransaction AndAlso oShareTransaction.TransactionSet.Value > oUebertragung.Transaction OrElse Not bUseTranferTransaction Then oUebertragung.Transaction = oShareTransaction.TransactionSet.Value
                        End If
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                        If dShareChangeVal <> 0 Then
                            lstNewRows.AddRange(clUebertragung.CreateTransferShareTransaction(oDataBlock, oShareTransaction, dShareChangeVal, dShareChangeValAV, oUebertragung, oShareTransactionRule, oTargetContract))
                        End If

                    Next

                ' Finalization: one matching transfer receives the whole share count, without a
                ' target contract; several matching transfers raise MimevelException after
                ' logging.
                Case strUebTyp.StartsWithAnyOf("8.2", "8.3")
                    Dim oShareTransaction As New clShareTransaction(oDataBlock, oABRow)
                    If oShareTransaction.ShareCount Is Nothing Then Return lstNewRows
                    Dim lstFinalTypes As List(Of String) = GetAllFinalizationTransferTypes(oDataBlock)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri).Where(Function(oUeb) oUeb.Typ = "B" OrElse lstFinalTypes.Contains(oUeb.Typ)).ToList()
                    Dim dShareSum As Decimal = oShareTransaction.ShareCount.Value

                    If lstUebs.Count = 1 Then
                        Dim oUebertragung As clUebertragung = lstUebs(0)

                        If oShareTransactionRule Is Nothing Then oShareTransactionRule = clUebertragung.GetShareTransactionTransRule(oDataBlock, oUebertragung.Typ, oShareTransaction.ShareType, oShareTransaction.Owner)

                        If MakeInt(oShareTransaction.TransactionSet) > 0 Then
                            If bUseTranferTransaction AndAlso oShareTransaction.TransactionSet.Value > oUebertragung.Transaction OrElse Not bUseTranferTransaction Then oUebertragung.Transaction = oShareTransaction.TransactionSet.Value
                        End If
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                        If Not oShareTransactionRule Is Nothing AndAlso dShareSum <> 0 Then
                            lstNewRows.AddRange(clUebertragung.CreateTransferShareTransaction(oDataBlock, oShareTransaction, dShareSum, dShareSum, oUebertragung, oShareTransactionRule, Nothing))
                        End If
                    ElseIf lstUebs.Count > 1 Then
                        mdLogger.LogError("clDataChangeEvent_Uebertragung", String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())), Nothing)
                        Throw New MimevelException(String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())))
                    End If

            End Select
        End If

        Return lstNewRows
    End Function

    ''' <summary>
    ''' Distributes a new provision's PayValue over the transfers of its contract. The contract key
    ''' comes from "30620" and its owner from "30720" rather than from the row's owner, and both
    ''' fields must be filled. Only "8.1"/"8.4" contracts are handled; other values create nothing.
    ''' </summary>
    Friend Shared Function TriggerRuleForProvision(oDataBlock As clDataBlock, oPVRow As clRowData, Optional oProvRule As clFondsTransactionRule = Nothing) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing

        If oPVRow.ContainsField("30620") AndAlso Not oPVRow.FieldData("30620").Empty AndAlso oPVRow.ContainsField("30720") AndAlso Not oPVRow.FieldData("30720").Empty Then
            Dim ri As New clRowIdentifier(oPVRow.FieldData("30620").ValueString, oPVRow.FieldData("30720").ValueString, xtbl.VT.Table)

            ' The Select tests one Boolean, and only Case True has a body, so a finalization
            ' contract produces no provision transfer here.
            Select Case MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True)).StartsWithAnyOf("8.1", "8.4")
                Case True
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt (Übertragungsabrechnungshinweisunterart)
                    Dim oProvision As New clProvision(oDataBlock, oPVRow)
                    ' A provision with PayValue zero returns Nothing before any transfer is read.
                    If oProvision.PayValue = 0 Then Return lstNewRows
                    Dim oSourceContract As New clContract(oDataBlock, ri)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, ri)

                    Dim dSum As Decimal = oProvision.PayValue
                    Dim nCount As Integer = lstUebs.Count

                    For Each oUebertragung In lstUebs
                        If IsEmpty(oUebertragung.ZielVertragsNr) Then Continue For
                        ' As with values, the first rule found stays in oProvRule for the
                        ' remaining transfers. The rule is looked up with the provision type and
                        ' the source contract's owner.
                        If oProvRule Is Nothing Then oProvRule = clUebertragung.GetProvTransRule(oDataBlock, oUebertragung.Typ, oProvision.ProvType, oSourceContract.Owner)
                        nCount = nCount - 1

                        If oProvRule Is Nothing Then Continue For

                        Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)
                        Dim dTVal As Decimal = 0
                        Dim dQuote2 As Double = 0

                        ' dQuote2 is handed on to CreateTransferSingleProv: 1 when the whole value
                        ' moves, the Quote or Verssumme ratio for a proportional share, and 1
                        ' again for the remainder.
                        If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISABLE_91457_TRANSFER_AT_ZERO_VERSSUM") Then
                            dTVal = oProvision.PayValue
                            dQuote2 = 1
                            dSum -= dTVal
                        Else
                            If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                            If nCount > 0 Then
                                If oUebertragung.Quote.HasValue Then dQuote2 = oUebertragung.Quote.Value
                                If dQuote2 = 0 Then dQuote2 = oTargetContract.Verssumme / oSourceContract.Verssumme
                                dTVal = RoundKfmDec(CDec(oProvision.PayValue) * dQuote2)
                                dSum -= dTVal
                            Else
                                dQuote2 = 1
                                dTVal = dSum
                                dSum = 0
                            End If
                        End If
                        ' The list is created here even when dTVal is zero, so the caller may get
                        ' an empty list instead of Nothing.
                        If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)
                        If dTVal <> 0 Then
                            ' The source contract's provision transactions are fetched again for
                            ' every transfer that posts.
                            lstNewRows.AddRange(clUebertragung.CreateTransferSingleProv(oDataBlock, oProvision, dTVal, clUebertragung.GetProvTransactions(oDataBlock, oSourceContract), oUebertragung, oSourceContract, MakeDouble(dQuote2), oTargetContract))
                        End If
                    Next
            End Select
        End If

        Return lstNewRows
    End Function

#Region "Update-Routines"

    ''' <summary>
    ''' Re-splits a changed value amount ("G0801"). Derived rows that already exist on the target
    ''' contracts are rewritten, and derived rows are created for target contracts that have none.
    ''' It returns only the newly created rows; rewritten rows are saved in place.
    ''' </summary>
    Private Function HandleUpdateWE(oDataBlock As clDataBlock, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing

        ' GetFieldData takes the contract from the diff if "G0620" changed, otherwise from the old
        ' row.
        Dim contract_sourceID As String = Me.GetFieldData(oDiffRow, oRowNew, oRowOld, "G0620").ValueString
        If IsNotEmpty(contract_sourceID) Then
            Dim oDestRowIdentifier = New clRowIdentifier(contract_sourceID, oRowNew.Owner, xtbl.VT.Table)

            'Übertragungstypen aus der DOM feststellen:
            Dim strUebTyp As String = MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, oDestRowIdentifier, True))
            Select Case True

                Case strUebTyp.StartsWithAnyOf("8.1", "8.4")
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt

                    Dim oFondsValue As New clFondsValue(oDataBlock, oRowNew)
                    Dim oSourceContract As New clContract(oDataBlock, oDestRowIdentifier)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oDestRowIdentifier)

                    Dim dSum As Decimal = oFondsValue.BuchungsSumme

                    Dim nCount As Integer = lstUebs.Count
                    For Each oUebertragung In lstUebs
                        ' Transfers without a target contract or without a type are ignored, and
                        ' do not count down nCount.
                        If Not IsEmpty(oUebertragung.ZielVertragsNr) AndAlso Not IsEmpty(oUebertragung.Typ) Then

                            'die Regel abholen
                            Dim oValueRule As clFondsTransactionRule = clUebertragung.GetValueTransRule(oDataBlock, oUebertragung.Typ, GetFieldData(oDiffRow, oRowNew, oRowOld, "G06G1").ValueString, oFondsValue.Owner)

                            Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)

                            Dim srcRows As clSQLQueryNew
                            Dim lstSrcRows As List(Of clRowData)

                            ' Finds the rows already derived from this value row on this target
                            ' contract: "G06G0" holds the key of this row, and owner and "G0620"
                            ' select the target.
                            srcRows = New clSQLQueryNew(xtbl.WE.Table, enSqlFlags.None)
                            srcRows.Fields.AddRange(xtbl.WE.Table.Fields)
                            srcRows.Where.AddSimplePart("G06G0", oRowNew.Key)
                            srcRows.Where.AddSimplePart("G0999", oRowNew.Owner)
                            srcRows.Where.AddSimplePart("G0620", oUebertragung.ZielVertragsNr)

                            lstSrcRows = srcRows.GetRowDataList(oDataBlock)

                            If Not lstSrcRows Is Nothing AndAlso lstSrcRows.Count > 0 Then
                                'es gibt Transactions am Zielvertrag

                                nCount = nCount - 1

                                For Each rdTargetRowNew As clRowData In lstSrcRows
                                    Dim oEntry As New clFondsValue(oDataBlock, rdTargetRowNew)

                                    ' A derived row with "G0502" set blocks the whole update with
                                    ' an exception, before that row is changed.
                                    If oEntry.GetFieldData("G0502").ValueBoolean = True Then Throw New MimevelException(_T("Es können keine Abstockungen geändert werden, wenn bereits eine Ausschüttung für den Bestand im Zieljahr erfasst wurde."))
                                    ' The old amount is kept before it is overwritten, because it
                                    ' is used below to find the matching row on the source
                                    ' contract.
                                    Dim dSum2 As Double = CDbl(oEntry.BuchungsSumme)
                                    ' nCount was decremented before this loop, so a value of zero
                                    ' marks the last transfer, and every derived row on it
                                    ' receives the remaining dSum.
                                    If nCount = 0 Then
                                        oEntry.BuchungsSumme = dSum
                                    Else
                                        Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                        If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                        oEntry.BuchungsSumme = RoundKfmDec(oFondsValue.BuchungsSumme * dQuote)
                                        dSum -= oEntry.BuchungsSumme
                                    End If

                                    oEntry.Save(oDataBlock)
                                    ' With BookOut set, the source contract's counter row is
                                    ' found. It is the first row derived from this value row on
                                    ' the source contract whose "G0801" equals the negated old
                                    ' amount, and also matches "ValueType2" when that is set. It
                                    ' is then set to the negated new amount.
                                    If Not oValueRule Is Nothing AndAlso oValueRule.BookOut Then
                                        Dim qSrcRowNew = New clSQLQueryNew(xtbl.WE.Table, enSqlFlags.None)
                                        qSrcRowNew.Where.AddSimplePart("G06G0", oRowNew.Key)
                                        qSrcRowNew.Where.AddSimplePart("G0999", oRowNew.Owner)
                                        qSrcRowNew.Where.AddSimplePart("G0620", oUebertragung.QuellVertragsNr)
                                        qSrcRowNew.Where.AddSimplePart("G0801", -dSum2)
                                        If IsNotEmpty(oValueRule.ValueType2) Then qSrcRowNew.Where.AddSimplePart("G06G1", oValueRule.ValueType2)
                                        qSrcRowNew.MaxRecords = 1
                                        Dim rdSrcRowNew As clRowData = qSrcRowNew.GetFirstRowData(oDataBlock)
                                        If Not rdSrcRowNew Is Nothing Then
                                            Dim oEntryOld As New clFondsValue(oDataBlock, rdSrcRowNew)
                                            oEntryOld.BuchungsSumme = -oEntry.BuchungsSumme
                                            oEntryOld.Save(oDataBlock)
                                        End If
                                    End If
                                Next

                            Else
                                ' No derived rows exist on this target yet, so new ones are built
                                ' the way an AddNew would build them.
                                nCount = nCount - 1

                                If Not oValueRule Is Nothing Then
                                    ' When this row was itself derived from another ("G06G0"
                                    ' filled) and that row has the same contract in "G0620", this
                                    ' transfer is skipped.
                                    Dim contract_sourceRowNew As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "G06G0").ValueString
                                    If IsNotEmpty(contract_sourceRowNew) Then
                                        Dim contract_destID As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "G0620").ValueString
                                        Dim contract_destIDRowNew As Object = oDataBlock.GetDom("G0620", enDOMFunction.DOMFirst, {{"G0000", contract_sourceRowNew}, {"G0999", oRowNew.Owner}})

                                        If contract_destID.Equals(contract_destIDRowNew) Then
                                            Continue For
                                        End If
                                    End If

                                    Dim dTVal As Decimal = 0

                                    ' The amounts follow the AddNew rules: full amount for zero
                                    ' Verssumme and a single transfer, quote or ratio shares
                                    ' otherwise, and the remainder on the last entry.
                                    If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISABLE_91457_TRANSFER_AT_ZERO_VERSSUM") Then
                                        dTVal = oFondsValue.BuchungsSumme
                                        dSum -= dTVal
                                    Else
                                        If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                                        If nCount > 0 Then
                                            Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                            If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                            dTVal = RoundKfmDec(oFondsValue.BuchungsSumme * dQuote)
                                            dSum -= dTVal
                                        Else
                                            dTVal = -dSum
                                            dSum = 0
                                        End If
                                    End If

                                    If MakeInt(oFondsValue.Transaction) > 0 Then
                                        oUebertragung.Transaction = oFondsValue.Transaction.Value
                                    End If
                                    If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                                    If Not oValueRule Is Nothing AndAlso dTVal <> 0 Then
                                        lstNewRows.AddRange(clUebertragung.CreateTransferFondsValue(oDataBlock, oFondsValue, dTVal, oUebertragung, oValueRule, Nothing))
                                    End If
                                End If

                            End If
                        End If
                    Next

                ' Finalization update: the single matching transfer receives the full new amount
                ' as a negated "G0801" on every row derived from the old row's key on the source
                ' contract. If there is no such row, a new transfer value row is created.
                Case strUebTyp.StartsWithAnyOf("8.2", "8.3")
                    Dim oFondsValue As New clFondsValue(oDataBlock, oRowNew)
                    Dim lstFinalTypes As List(Of String) = GetAllFinalizationTransferTypes(oDataBlock)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oDestRowIdentifier).Where(Function(oUeb) oUeb.Typ = "B" OrElse lstFinalTypes.Contains(oUeb.Typ)).ToList()
                    Dim dSum As Decimal = oFondsValue.BuchungsSumme

                    If lstUebs.Count = 1 Then
                        Dim oUebertragung As clUebertragung = lstUebs(0)
                        If IsNotEmpty(oUebertragung.Typ) Then
                            Dim oValueRule As clFondsTransactionRule = clUebertragung.GetValueTransRule(oDataBlock, oUebertragung.Typ, oFondsValue.WertArt, oFondsValue.Owner)
                            If MakeInt(oFondsValue.Transaction) > 0 Then
                                oUebertragung.Transaction = oFondsValue.Transaction.Value
                            End If
                            If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)
                            If Not oValueRule Is Nothing AndAlso dSum <> 0 Then
                                Dim qSrcRows As New clSQLQueryNew(xtbl.WE.Table, enSqlFlags.None)
                                qSrcRows.Where.AddSimplePart("G06G0", oRowOld.Key)
                                qSrcRows.Where.AddSimplePart("G0999", oRowOld.Owner)
                                qSrcRows.Where.AddSimplePart("G0620", oUebertragung.QuellVertragsNr)
                                Dim lstRowData As List(Of clRowData) = qSrcRows.GetRowDataList(oDataBlock)
                                If Not lstRowData Is Nothing AndAlso lstRowData.Count > 0 Then
                                    For Each rd As clRowData In lstRowData
                                        rd.SetFieldData("G0801", -dSum)
                                        rd.Save(oDataBlock)
                                    Next
                                Else
                                    lstNewRows.AddRange(clUebertragung.CreateTransferFondsValue(oDataBlock, oFondsValue, dSum, oUebertragung, oValueRule, Nothing))
                                End If

                            End If
                        End If
                    ElseIf lstUebs.Count > 1 Then
                        mdLogger.LogError("clDataChangeEvent_Uebertragung", String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())), Nothing)
                        Throw New MimevelException(String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())))
                    End If
            End Select
        End If

        Return lstNewRows
    End Function

    ''' <summary>
    ''' Re-splits a changed share movement ("8A802") onto its target contracts. The existing derived
    ''' share rows are rewritten in place, and new ones are created where a target has none. It
    ''' follows the same structure as HandleUpdateWE, with "8A68A" linking derived rows to this
    ''' movement.
    ''' </summary>
    Private Function HandleUpdateAB(oDataBlock As clDataBlock, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing
        Dim contract_sourceID As String = Me.GetFieldData(oDiffRow, oRowNew, oRowOld, "8A620").ValueString
        If IsNotEmpty(contract_sourceID) Then
            Dim oDestRowIdentifier = New clRowIdentifier(contract_sourceID, oRowNew.Owner, xtbl.VT.Table)
            Dim strUebTyp As String = MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, oDestRowIdentifier, True))
            Select Case True

                Case strUebTyp.StartsWithAnyOf("8.1", "8.4")
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt
                    Dim shareTransaction As New clShareTransaction(oDataBlock, oRowNew)
                    ' A movement without a share count ends the update with Nothing.
                    If shareTransaction.ShareCount Is Nothing Then Return lstNewRows

                    Dim oSourceContract As New clContract(oDataBlock, oDestRowIdentifier)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oDestRowIdentifier)

                    Dim dShareSum As Decimal = shareTransaction.ShareCount.Value
                    Dim dShareSumAV As Decimal = 1
                    Dim nCount As Integer = lstUebs.Count

                    For Each oUebertragung In lstUebs
                        If Not IsEmpty(oUebertragung.ZielVertragsNr) AndAlso Not IsEmpty(oUebertragung.Typ) Then

                            'die Regel abholen
                            Dim oShareTransactionRule As clFondsTransactionRule = clUebertragung.GetShareTransactionTransRule(oDataBlock, oUebertragung.Typ, GetFieldData(oDiffRow, oRowNew, oRowOld, "8A68C").ValueString, shareTransaction.Owner)
                            nCount = nCount - 1

                            If Not oShareTransactionRule Is Nothing Then
                                Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)

                                Dim lstSrcRows As List(Of clRowData)

                                Dim srAbgangTargetRowNew As clSQLQueryNew = New clSQLQueryNew(xtbl.AB.Table, enSqlFlags.None)
                                srAbgangTargetRowNew.Fields.AddRange(xtbl.AB.Table.Fields)
                                srAbgangTargetRowNew.Where.AddSimplePart("8A68A", oRowNew.Key)
                                srAbgangTargetRowNew.Where.AddSimplePart("8A999", oRowNew.Owner)
                                srAbgangTargetRowNew.Where.AddSimplePart("8A620", oUebertragung.ZielVertragsNr)

                                lstSrcRows = srAbgangTargetRowNew.GetRowDataList(oDataBlock)

                                If Not lstSrcRows Is Nothing AndAlso lstSrcRows.Count > 0 Then
                                    ' Targetrowold exists 
                                    For Each rdTargetRowNew As clRowData In lstSrcRows
                                        Dim oAbgang As New clShareTransaction(oDataBlock, rdTargetRowNew)

                                        ' nCount zero marks the last transfer, whose derived rows
                                        ' take the count left over after the earlier shares.
                                        If nCount = 0 Then
                                            oAbgang.ShareCount = dShareSum
                                        Else
                                            Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                            If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                            oAbgang.ShareCount = RoundKfmDec(shareTransaction.ShareCount.Value * dQuote)
                                            dShareSum -= oAbgang.ShareCount.Value
                                        End If

                                        oAbgang.Save(oDataBlock)
                                    Next

                                Else
                                    ' Targetrowold doesn't exist 
                                    Dim contract_sourceRowNew As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "8A68A").ValueString
                                    If IsNotEmpty(contract_sourceRowNew) Then
                                        Dim contract_destID As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "8A620").ValueString
                                        Dim contract_destIDRowNew As Object = oDataBlock.GetDom("8A620", enDOMFunction.DOMFirst, {{"8A000", contract_sourceRowNew}, {"8A999", oRowNew.Owner}})

                                        If contract_destID.Equals(contract_destIDRowNew) Then
                                            Continue For
                                        End If
                                    End If

                                    Dim dShareChangeVal As Decimal = 0
                                    Dim dShareChangeValAV As Decimal = 0

                                    ' New-row amounts follow the rules of
                                    ' TriggerRuleForShareTransaction, including the fraction
                                    ' dShareSumAV, which starts at 1 and is reduced by each quote.
                                    If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISABLE_91457_TRANSFER_AT_ZERO_VERSSUM") Then
                                        dShareChangeValAV = 1
                                        dShareChangeVal = shareTransaction.ShareCount.Value
                                        dShareSum -= dShareChangeVal
                                    Else
                                        If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                                        If nCount > 0 Then
                                            Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                            If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                            dShareChangeVal = RoundKfmDec(shareTransaction.ShareCount.Value * dQuote)
                                            dShareChangeValAV = MakeDecimal(dQuote)
                                            dShareSum -= dShareChangeVal
                                            dShareSumAV -= dShareChangeValAV
                                        Else
                                            dShareChangeValAV = dShareSumAV
                                            dShareChangeVal = -dShareSum
                                            dShareSum = 0
                                        End If
                                    End If

                                    If MakeInt(shareTransaction.TransactionSet) > 0 Then
                                        oUebertragung.Transaction = shareTransaction.TransactionSet.Value
                                    End If
                                    If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                                    If Not oShareTransactionRule Is Nothing AndAlso dShareChangeVal <> 0 Then
                                        lstNewRows.AddRange(clUebertragung.CreateTransferShareTransaction(oDataBlock, shareTransaction, dShareChangeVal, dShareChangeValAV, oUebertragung, oShareTransactionRule, oTargetContract))
                                    End If

                                End If
                            End If
                        End If
                    Next

                ' Finalization: every row derived from the old movement's key on the source
                ' contract gets "8A802" set to the negated full count; if none exists, one row is
                ' created with fraction 1.
                Case strUebTyp.StartsWithAnyOf("8.2", "8.3")
                    Dim shareTransaction As New clShareTransaction(oDataBlock, oRowNew)
                    If shareTransaction.ShareCount Is Nothing Then Return lstNewRows
                    Dim lstFinalTypes As List(Of String) = GetAllFinalizationTransferTypes(oDataBlock)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oDestRowIdentifier).Where(Function(oUeb) oUeb.Typ = "B" OrElse lstFinalTypes.Contains(oUeb.Typ)).ToList()
                    Dim dShareSum As Decimal = shareTransaction.ShareCount.Value

                    If lstUebs.Count = 1 Then
                        Dim oUebertragung As clUebertragung = lstUebs(0)
                        If IsNotEmpty(oUebertragung.Typ) Then
                            'die Regel abholen
                            Dim oShareTransactionRule = clUebertragung.GetShareTransactionTransRule(oDataBlock, oUebertragung.Typ, shareTransaction.ShareType, shareTransaction.Owner)

                            If MakeInt(shareTransaction.TransactionSet) > 0 Then
                                oUebertragung.Transaction = shareTransaction.TransactionSet.Value
                            End If
                            If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)

                            If Not oShareTransactionRule Is Nothing AndAlso dShareSum <> 0 Then
                                Dim qSrcRows As New clSQLQueryNew(xtbl.AB.Table, enSqlFlags.None)
                                qSrcRows.Where.AddSimplePart("8A68A", oRowOld.Key)
                                qSrcRows.Where.AddSimplePart("8A999", oRowOld.Owner)
                                qSrcRows.Where.AddSimplePart("8A620", oUebertragung.QuellVertragsNr)
                                Dim lstRowData As List(Of clRowData) = qSrcRows.GetRowDataList(oDataBlock)
                                If Not lstRowData Is Nothing AndAlso lstRowData.Count > 0 Then
                                    For Each rd As clRowData In lstRowData
                                        rd.SetFieldData("8A802", -dShareSum)
                                        rd.Save(oDataBlock)
                                    Next
                                Else
                                    lstNewRows.AddRange(clUebertragung.CreateTransferShareTransaction(oDataBlock, shareTransaction, dShareSum, 1D, oUebertragung, oShareTransactionRule, Nothing))
                                End If
                            End If
                        End If
                    ElseIf lstUebs.Count > 1 Then
                        mdLogger.LogError("clDataChangeEvent_Uebertragung", String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())), Nothing)
                        Throw New MimevelException(String.Format("Bei beendeten Verträgen sollte nur ein Übertragungsdatensatz von den Übertragungstypen (""{0}"") vorhanden sein.", String.Join(""", """, lstFinalTypes.ToArray())))
                    End If
            End Select
        End If
        Return lstNewRows
    End Function


    ''' <summary>
    ''' Re-splits a changed provision ("30007") onto the target contracts. Derived provisions,
    ''' linked through "30630", are rewritten where they exist and created where they do not. The
    ''' contract owner comes from "30720". Only "8.1"/"8.4" contracts are handled.
    ''' </summary>
    Private Function HandleUpdatePV(oDataBlock As clDataBlock, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData) As IEnumerable(Of clRowData)
        Dim lstNewRows As List(Of clRowData) = Nothing
        Dim contract_sourceID As String = Me.GetFieldData(oDiffRow, oRowNew, oRowOld, "30620").ValueString
        If IsNotEmpty(contract_sourceID) Then
            Dim oDestRowIdentifier = New clRowIdentifier(contract_sourceID, Me.GetFieldData(oDiffRow, oRowNew, oRowOld, "30720").ValueString, xtbl.VT.Table)
            'Übertragungstypen aus der DOM feststellen:
            Select Case MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, oDestRowIdentifier, True)).StartsWithAnyOf("8.1", "8.4")

                Case True
                    'Übertragungen werden bei der Bestandsausbuchung (ansonsten auch bei der Abfindung) erzeugt
                    Dim oProvision As New clProvision(oDataBlock, oRowNew)
                    ' A provision with PayValue zero ends the update with Nothing.
                    If oProvision.PayValue = 0 Then Return lstNewRows
                    Dim oSourceContract As New clContract(oDataBlock, oDestRowIdentifier)
                    Dim lstUebs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oDestRowIdentifier)

                    Dim dSum As Decimal = oProvision.PayValue
                    Dim dSumAV As Decimal = 1
                    Dim nCount As Integer = lstUebs.Count

                    For Each oUebertragung In lstUebs
                        If Not IsEmpty(oUebertragung.ZielVertragsNr) AndAlso Not IsEmpty(oUebertragung.Typ) Then
                            ' The rule is looked up per transfer with the provision type "30633"
                            ' from the diff or the old row.
                            Dim oProvRule As clFondsTransactionRule = clUebertragung.GetProvTransRule(oDataBlock, oUebertragung.Typ, GetFieldData(oDiffRow, oRowNew, oRowOld, "30633").ValueString, oSourceContract.Owner)
                            nCount = nCount - 1

                            If Not oProvRule Is Nothing Then
                                Dim oTargetContract As New clContract(oDataBlock, oUebertragung.GetTargetRI)

                                Dim lstSrcRows As List(Of clRowData)

                                Dim srProvTargetRowNew As clSQLQueryNew = New clSQLQueryNew(xtbl.PV.Table, enSqlFlags.None)
                                srProvTargetRowNew.Fields.AddRange(xtbl.PV.Table.Fields)
                                srProvTargetRowNew.Where.AddSimplePart("30630", oRowNew.Key)
                                srProvTargetRowNew.Where.AddSimplePart("30999", oRowNew.Owner)
                                srProvTargetRowNew.Where.AddSimplePart("30620", oUebertragung.ZielVertragsNr)

                                lstSrcRows = srProvTargetRowNew.GetRowDataList(oDataBlock)

                                If Not lstSrcRows Is Nothing AndAlso lstSrcRows.Count > 0 Then
                                    ' Targetrowold exists 
                                    For Each rdTargetRowNew As clRowData In lstSrcRows
                                        Dim oProv As New clProvision(oDataBlock, rdTargetRowNew)

                                        ' The last transfer's derived provisions receive the
                                        ' remaining dSum. Earlier ones receive the quote or
                                        ' Verssumme share, which is subtracted from dSum.
                                        If nCount = 0 Then
                                            oProv.PayValue = dSum
                                        Else
                                            Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                            If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                            oProv.PayValue = RoundKfmDec(oProvision.PayValue * dQuote)
                                            dSum -= CDec(oProv.PayValue)
                                        End If

                                        oProv.Save(True)
                                    Next

                                Else
                                    ' Targetrowold doesn't exist 
                                    Dim contract_sourceRowNew As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "30630").ValueString
                                    If IsNotEmpty(contract_sourceRowNew) Then
                                        Dim contract_destID As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "30620").ValueString
                                        Dim contract_destIDRowNew As Object = oDataBlock.GetDom("30620", enDOMFunction.DOMFirst, {{"30000", contract_sourceRowNew}, {"30999", oRowNew.Owner}})

                                        If contract_destID.Equals(contract_destIDRowNew) Then
                                            Continue For
                                        End If
                                    End If

                                    ' dQuote2 and dSumAV track the handed-out fraction.
                                    ' Proportional transfers pass their quote, and the last one
                                    ' passes the fraction still left.
                                    Dim dTVal As Decimal = 0
                                    Dim dQuote2 As Decimal = 0

                                    If oSourceContract.Verssumme = 0 AndAlso oTargetContract.Verssumme = 0 AndAlso lstUebs.Count = 1 AndAlso Not IsDebugFlagTrue("DISPVLE_91457_TRANSFER_AT_ZERO_VERSSUM") Then
                                        dQuote2 = 1
                                        dTVal = oProvision.PayValue
                                        dSum -= dTVal
                                    Else
                                        If oSourceContract.Verssumme < 0.01 OrElse oTargetContract.Verssumme < 0.01 Then Continue For

                                        If nCount > 0 Then
                                            Dim dQuote As Double = If(oUebertragung.Quote, 0)
                                            If dQuote = 0 Then dQuote = oTargetContract.Verssumme / oSourceContract.Verssumme
                                            dTVal = RoundKfmDec(oProvision.PayValue * dQuote)
                                            dQuote2 = MakeDecimal(dQuote)
                                            dSum -= dTVal
                                            dSumAV -= dQuote2
                                        Else
                                            dQuote2 = dSumAV
                                            dTVal = -dSum
                                            dSum = 0
                                        End If
                                    End If
                                    If lstNewRows Is Nothing Then lstNewRows = New List(Of clRowData)
                                    If Not oProvRule Is Nothing AndAlso dTVal <> 0 Then
                                        lstNewRows.AddRange(clUebertragung.CreateTransferSingleProv(oDataBlock, oProvision, dTVal, clUebertragung.GetProvTransactions(oDataBlock, oSourceContract), oUebertragung, oSourceContract, CDbl(dQuote2), oTargetContract))
                                    End If
                                End If
                            End If
                        End If
                    Next
            End Select

        End If

        Return lstNewRows
    End Function


#End Region

#Region "Delete-Routines"
    Private Sub HandleDeleteBD(oDataBlock As clDataBlock, oRowOld As clRowData)
        If oRowOld.ContainsField("60620") AndAlso Not oRowOld.FieldData("60620").Empty AndAlso Not (oRowOld.ContainsField("60814") AndAlso IsOneOf(oRowOld.FieldData("60814").ValueString, {"RV", "VE", "KH"})) Then
            Dim ri As New clRowIdentifier(oRowOld.FieldData("60620").ValueString, oRowOld.Owner, xtbl.VT.Table)

            If MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True)).StartsWith("8"c) Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' When a value row on a contract whose "20622" starts with "8" is deleted, every value row
    ''' whose "G06G0" names it, with the same owner, is deleted one by one.
    ''' </summary>
    Private Sub HandleDeleteWE(oDataBlock As clDataBlock, oRowOld As clRowData)
        If oRowOld.ContainsField("G0620") AndAlso Not oRowOld.FieldData("G0620").Empty Then
            Dim ri As New clRowIdentifier(oRowOld.FieldData("G0620").ValueString, oRowOld.Owner, xtbl.VT.Table)

            If MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True)).StartsWith("8"c) Then

                Dim qSrcRows As New clSQLQueryNew(xtbl.WE.Table, enSqlFlags.None)
                qSrcRows.Where.AddSimplePart("G06G0", oRowOld.Key)
                qSrcRows.Where.AddSimplePart("G0999", oRowOld.Owner)

                For Each rd As clRowData In qSrcRows.GetRowDataList(oDataBlock)
                    rd.Delete(oDataBlock)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the share movements derived from a deleted movement ("8A68A" equals its key, same
    ''' owner). The deletes are collected in one clRowObjectsBulk and written with a single Save
    ''' after the loop.
    ''' </summary>
    Private Sub HandleDeleteAB(oDataBlock As clDataBlock, oRowOld As clRowData)
        If oRowOld.ContainsField("8A620") AndAlso Not oRowOld.FieldData("8A620").Empty Then
            Dim ri As New clRowIdentifier(oRowOld.FieldData("8A620").ValueString, oRowOld.Owner, xtbl.VT.Table)

            If MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True)).StartsWith("8"c) Then

                Dim qSrcRows As New clSQLQueryNew(xtbl.AB.Table, enSqlFlags.None)
                qSrcRows.Where.AddSimplePart("8A68A", oRowOld.Key)
                qSrcRows.Where.AddSimplePart("8A999", oRowOld.Owner)
                Dim bulk = New clRowObjectsBulk
                For Each rd As clRowData In qSrcRows.GetRowDataList(oDataBlock)
                    rd.DeleteBulk(bulk)
                Next
                bulk.Save(oDataBlock)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the provisions derived from a deleted provision through a single bulk save. The
    ''' contract is identified by "30620" with the owner from "30720", and both fields must be
    ''' filled.
    ''' </summary>
    Private Sub HandleDeletePV(oDataBlock As clDataBlock, oRowOld As clRowData)
        If oRowOld.ContainsField("30620") AndAlso Not oRowOld.FieldData("30620").Empty AndAlso oRowOld.ContainsField("30720") AndAlso Not oRowOld.FieldData("30720").Empty Then
            Dim ri As New clRowIdentifier(oRowOld.FieldData("30620").ValueString, oRowOld.FieldData("30720").ValueString, xtbl.VT.Table)

            If MakeText(clDataEngine.GetDom(oDataBlock, "20622", enDOMFunction.DOMFirst, ri, True)).StartsWith("8"c) Then

                Dim qSrcRows As New clSQLQueryNew(xtbl.PV.Table, enSqlFlags.None)
                qSrcRows.Where.AddSimplePart("30630", oRowOld.Key)
                qSrcRows.Where.AddSimplePart("30999", oRowOld.Owner)
                Dim bulk = New clRowObjectsBulk
                For Each rd As clRowData In qSrcRows.GetRowDataList(oDataBlock)
                    rd.DeleteBulk(bulk)
                Next
                bulk.Save(oDataBlock)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns a field's value for the change at hand. On an insert (only oRowNew given) it reads
    ''' the new row. Otherwise the diff wins when it holds the field, and the old row supplies it
    ''' when it does not. A missing field yields empty field data, and when oRowOld exists oRowNew
    ''' is never read. Example: if "G0620" did not change, it is read from oRowOld.
    ''' </summary>
    Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
        If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso Not oRowNew Is Nothing Then
            If Not oRowNew.ContainsField(strFieldID) Then
                Return New clRowData.clFieldData(strFieldID, Nothing)
            End If
            Return oRowNew.FieldData(strFieldID)
        End If
        If Not oRowOld Is Nothing Then
            If Not oDiffRow Is Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then Return oDiffRow.FieldData(strFieldID)
            If Not oRowOld.ContainsField(strFieldID) Then
                Return New clRowData.clFieldData(strFieldID, Nothing)
            End If
            Return oRowOld.FieldData(strFieldID)
        End If
        Return New clRowData.clFieldData(strFieldID, Nothing)
    End Function

    ''' <summary>
    ''' Lists the keys ("6U000") of all transfer types whose category "6U806" is finalization. The
    ''' enumerator walks every cell of the two-dimensional result, which holds only the one
    ''' requested column. A Nothing result gives an empty list.
    ''' </summary>
    Private Shared Function GetAllFinalizationTransferTypes(oDataBlock As clDataBlock) As List(Of String)
        Dim oResult As New List(Of String)
        Dim oSQL As New clSQLQueryNew(xtbl.UA.Table, enSqlFlags.None)
        oSQL.Fields.Add("6U000")
        oSQL.Where.AddSimplePart("6U806", MakeInt(clUebertragung.enTransferCategory.enFinalization))
        Dim oQueryResult As Object(,) = oDataBlock.GetDataEngine.GetListFromQuery(oSQL, True, False)
        If Not oQueryResult Is Nothing Then
            Dim oEnum As System.Collections.IEnumerator = oQueryResult.GetEnumerator()
            Do While oEnum.MoveNext()
                Dim oValue As Object = oEnum.Current
                oResult.Add(MakeText(oValue))
            Loop
        End If
        Return oResult
    End Function

End Class
