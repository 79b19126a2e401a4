' Offsets negative open items (credits) against positive ones (debits) from a pool by walking both
' sorted lists in step. Each pair is either merged into one open item or booked with clearing
' transactions against the mandator's open-item clearing account. Clear drives the walk inside a
' database transaction, which it opens only when none is running yet. ClearSimple and MergeOpos
' handle pairs whose contract or target keys match, and AddTrans and AddForeignTrans book all
' other pairs in base or foreign currency. Booking dates and the currency choice are asked by
' dialog and carried from pair to pair, and through the ByRef arguments back to the caller.
Imports eAgentur.Net.Tools.TaskDialog


Public Class clOposClearing

    ''' <summary>
    ''' Source of both sides of the walk. Only items with a nonzero SummeOffen take part, and each
    ''' item's SummeOffen is lowered in place as it is cleared.
    ''' </summary>
    Public Pool As IEnumerable(Of clOposTransaction)
    ''' <summary>
    ''' Its Number is written as TransactionSet on every clearing transaction and on the currency
    ''' adjustment booking of AddForeignTrans, so it has to be set whenever a pair is booked rather
    ''' than merged.
    ''' </summary>
    Public TransSet As clFondsTransactionSet 'Number braucht man um sie in Opos zu Fondstransaktionen zu schreiben
    Public Account As Integer
    ''' <summary>
    ''' Read for the currency shown in the dialogs, for the exchange rate source and for the
    ''' adjustment account in foreign bookings. CreateClearingTransaction falls back to the item
    ''' owner's mandator when it is Nothing.
    ''' </summary>
    Public AccountingMandator As clAccountingMandator

    Private mFonds As clFonds

    <Obsolete("Use AccountingMandator instead")>
    Public Property Fonds As clFonds
        Get
            Return mFonds
        End Get
        Set(value As clFonds)
            ' Setting a non-null fund also replaces AccountingMandator with the fund's own.
            ' Setting Nothing leaves AccountingMandator as it was.
            mFonds = value
            If mFonds IsNot Nothing Then
                AccountingMandator = Fonds.AccountingMandator
            End If

        End Set
    End Property

    <Obsolete("Use Clear with ByRef dTransactionDate und dBookingDate and bClearLockedOpos instead")>
    Public Function Clear(DataBlock As clDataBlock) As Integer
        ' Passes no dates and state False, so the first pair that is booked rather than merged
        ' opens the booking-date dialog. Locked items are left out, and the choices made in the
        ' dialog do not reach the caller.
        Return Clear(DataBlock, Nothing, Nothing, TriState.False, TriState.False)
    End Function

    ''' <summary>
    ''' Returns the number of clearing transactions written, two per booked pair and none for merged
    ''' pairs, or 0 when the date dialog is cancelled. The ByRef dates and bBookingDateState carry
    ''' the dialog choice across pairs and back to the caller. UseDefault uses each pair's own
    ''' dates, True reuses the given dates when both are set, and False or a missing date makes it
    ''' ask.
    ''' </summary>
    Public Function Clear(DataBlock As clDataBlock, ByRef dTransactionDate As Date?, ByRef dBookingDate As Date?, ByRef bBookingDateState As TriState, ByRef bClearLockedOpos As TriState) As Integer

        Dim transcount As Integer = 0

        ' A caller that already runs a transaction keeps control of the commit; this method then
        ' only writes into that transaction.
        Dim bIsNested = DataBlock.ExecLayer.TransactionRunning()

        Try
            If bIsNested = False Then
                DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)
            End If

            ' Only TriState.True lets locked (Gesperrt) items take part; False and UseDefault both
            ' leave them out.
            Dim bLockedOposAllowed = bClearLockedOpos = TriState.True

            ' Credits are sorted by contract, then by oldest booking date, then by smallest
            ' absolute amount, because -SummeOffen turns e.g. -50 and -200 into 50 and 200.
            Dim arrK = (From trans In Pool Where trans.SummeOffen < 0 AndAlso (bLockedOposAllowed OrElse Not trans.Gesperrt)).OrderBy(Function(trans) trans.VertragsNr).ThenBy(Function(trans) trans.BuchungsDatum).ThenBy(Function(trans) -trans.SummeOffen).ToArray()

            ' Debits get the same order as the credits, so both pointers move through the
            ' contracts in step and older, smaller items are consumed first.
            Dim arrD = (From trans In Pool Where trans.SummeOffen > 0 AndAlso (bLockedOposAllowed OrElse Not trans.Gesperrt)).OrderBy(Function(trans) trans.VertragsNr).ThenBy(Function(trans) trans.BuchungsDatum).ThenBy(Function(trans) trans.SummeOffen).ToArray()

            ' UseDefault means the currency question has not been asked yet in this call. True
            ' makes later foreign pairs take the foreign currency without asking.
            Dim bForeignCurrencyAsked As TriState = TriState.UseDefault
            Dim nStep As Integer = 1
            Dim iKIndex As Integer = 0
            Dim iDIndex As Integer = 0
            ' Each pass pairs the current credit with the current debit. A pointer moves on only
            ' once its item's SummeOffen has reached zero, so the larger item stays current for
            ' the next pass with its remainder. The loop ends when either side runs out.
            While iKIndex <= arrK.GetUpperBound(0) AndAlso iDIndex <= arrD.GetUpperBound(0)

                Dim tK As clOposTransaction = arrK(iKIndex)
                Dim tD As clOposTransaction = arrD(iDIndex)

                Dim bInForeignValue As Boolean = False
                'Prüfen Fremdwährung
                'Wenn nur eine Fremdwährung, abfragen in welcher Fremdwährung verbucht werden soll
                'Es kann keine Fremdwährung als Verrechnung angenommen werden, da Opos in einer anderen Währung ev nicht auszugleichen sind!
                If CheckForeingSettlement(tK, tD) Then
                    ' The source fund transactions are loaded here because their IsForeignValue
                    ' tells whether the booking was entered in foreign currency.
                    tK.FondsTransaction = tK.GetOpos(DataBlock).GetSourceTrans(DataBlock)
                    tD.FondsTransaction = tD.GetOpos(DataBlock).GetSourceTrans(DataBlock)
                    If (tK.FondsTransaction.IsForeignValue AndAlso tD.FondsTransaction.IsForeignValue) Then
                        Dim result As Integer = -1
                        If bForeignCurrencyAsked = TriState.UseDefault Then
                            result = ShowInfo(Nothing, _T(""), _T(""), Nothing, Nothing, {_TF("Verrechnung in der Währung des Buchhaltungsmandanten {0}", AccountingMandator.Currency) & "|" & 1000,
                                                            _TF("Verrechnung in der Fremdwährung {0}", tK.FondsTransaction.ForeignCurrency) & "|" & 2000,
                                                            _Option("Abbrechen", 3000)}, TaskDialogIcon.Information, False, -1, -1)
                        ElseIf bForeignCurrencyAsked = TriState.True Then
                            result = 2000
                        Else
                            result = 3000
                        End If

                        ' Cancelling leaves the loop, so the pairs cleared so far are still
                        ' committed below when this method opened the transaction.
                        If result = 3000 Then
                            Exit While
                        End If
                        If result = 2000 Then
                            ' Foreign clearing needs the currency adjustment account of the credit
                            ' owner's mandator. Without one the run is rolled back and 0 is
                            ' returned before anything is written for this pair.
                            Dim abm = New clAccountingMandator(DataBlock, tK.Owner)
                            Dim nKontoNeutralerFremdW = abm.CurrencyAdjustmentAccount
                            If nKontoNeutralerFremdW Is Nothing Then
                                ShowHint(_TF("Beim Buchhaltungsmandanten {0} ist kein Währungsausgleichskonto hinterlegt.", abm.Key))
                                DataBlock.ExecLayer.RollbackTransIfTransRunning()
                                Return 0
                            End If
                            bForeignCurrencyAsked = TriState.True
                            bInForeignValue = True
                        Else
                            bForeignCurrencyAsked = TriState.False
                        End If
                    ElseIf (tK.FondsTransaction.IsForeignValue OrElse tD.FondsTransaction.IsForeignValue) Then
                        Dim result As Integer = -1
                        If bForeignCurrencyAsked = TriState.UseDefault Then
                            result = ShowInfo(Nothing, _T(""), _T(""), Nothing, Nothing, {_TF("Verrechnung in Buchhaltungswährung {0}", AccountingMandator.Currency) & "|" & 1000,
                                                            _TF("Verrechnung in der Fremdwährung {0}", tK.FondsTransaction.ForeignCurrency) & "|" & 2000,
                                                            _Option("Abbrechen", 3000)}, TaskDialogIcon.Information, False, -1, -1)
                        ElseIf bForeignCurrencyAsked = TriState.True Then
                            result = 2000
                        Else
                            result = 3000
                        End If
                        If result = 3000 Then
                            Exit While
                        End If
                        If result = 2000 Then
                            Dim abm = New clAccountingMandator(DataBlock, tK.Owner)
                            Dim nKontoNeutralerFremdW = abm.CurrencyAdjustmentAccount
                            If nKontoNeutralerFremdW Is Nothing Then
                                ShowHint(_TF("Beim Buchhaltungsmandanten {0} ist kein Währungsausgleichskonto hinterlegt.", abm.Key))
                                DataBlock.ExecLayer.RollbackTransIfTransRunning()
                                Return 0
                            End If
                            bForeignCurrencyAsked = TriState.True
                            bInForeignValue = True
                        Else
                            bForeignCurrencyAsked = TriState.False
                        End If
                    End If
                End If

                Dim nValue As Decimal?
                Dim nForeignValue As Decimal?
                Dim bGegenposten As Boolean
                ' In foreign mode the cleared amount is the smaller foreign remainder.
                ' bGegenposten decides which side gets its open amount set to zero in
                ' AddForeignTrans: True zeroes the credit, False the debit.
                If bInForeignValue Then
                    'Fremdwährung ≠ Buchhaltungswährung → Ausbuchung auf Fremdwährung durchführen
                    nForeignValue = Math.Min(-tK.SummeFWOffen.Value, tD.SummeFWOffen.Value)
                    ' With equal foreign remainders, the smaller base remainder decides. E.g.
                    ' credit -100 and debit 110 give nValue 100, which equals the credit's
                    ' remainder, so bGegenposten is False and the debit is zeroed.
                    If -tK.SummeFWOffen.Value = tD.SummeFWOffen Then
                        nValue = Math.Min(-tK.SummeOffen, tD.SummeOffen)
                        If nValue = -tK.SummeOffen Then
                            bGegenposten = False
                        Else
                            bGegenposten = True
                        End If
                    Else
                        ' With unequal foreign remainders, the side with the smaller foreign
                        ' remainder is cleared fully and nValue takes that side's base remainder.
                        ' In the debit branch nValue is negative, so the check below passes on
                        ' nForeignValue alone.
                        If nForeignValue = -tK.SummeFWOffen Then
                            nValue = -tK.SummeOffen
                            bGegenposten = True
                        Else
                            nValue = -tD.SummeOffen ' Fremdwährung ≠ buchhaltungswährung 
                            bGegenposten = False
                        End If
                    End If
                Else
                    ' Base-currency case: e.g. credit -300 and debit 200 give nValue 200, which
                    ' clears the debit fully and leaves -100 on the credit.
                    nValue = Math.Min(-tK.SummeOffen, tD.SummeOffen)
                End If

                ' In base mode nForeignValue is Nothing, so its comparison adds nothing and only
                ' nValue counts.
                If nValue > 0 OrElse nForeignValue > 0 Then

                    ' A pair is merged only when both items share the clearing account and their
                    ' keys match in one of three ways: the same contract text with no targets, no
                    ' contract with the same target id and owner, or no contract and no target at
                    ' all. Every other pair is booked through clearing transactions.
                    If (tK.AusgleichKonto = tD.AusgleichKonto) AndAlso
                        ((MakeText(tK.VertragsNr) = MakeText(tD.VertragsNr) AndAlso (IsEmpty(tK.TargetID) AndAlso IsEmpty(tD.TargetID) AndAlso IsEmpty(tK.TargetOwner) AndAlso IsEmpty(tD.TargetOwner))) _
                        OrElse (IsEmpty(tK.VertragsNr) AndAlso IsEmpty(tD.VertragsNr) AndAlso MakeText(tK.TargetID) = MakeText(tD.TargetID) AndAlso MakeText(tK.TargetOwner) = MakeText(tD.TargetOwner)) _
                        OrElse (IsEmpty(tK.VertragsNr) AndAlso IsEmpty(tD.VertragsNr) AndAlso IsEmpty(tK.TargetID) AndAlso IsEmpty(tD.TargetID) AndAlso IsEmpty(tK.TargetOwner) AndAlso IsEmpty(tD.TargetOwner))) Then
                        ClearSimple(DataBlock, tK, tD, nValue, nForeignValue)
                    Else

                        ' The clearing booking defaults to the later booking date of the two
                        ' items. The fx rate date is the later of the two conversion dates and is
                        ' set only when both items have one.
                        Dim dTransDate As Date = Max(tK.BuchungsDatum, tD.BuchungsDatum)
                        Dim dDocDate As Date = dTransDate
                        Dim dFxRateDate As Date?
                        Dim dBookingDateFxRate As Date?
                        If tK.FWUmrechnung IsNot Nothing AndAlso tD.FWUmrechnung IsNot Nothing Then
                            dFxRateDate = Max(tK.FWUmrechnung.Value, tD.FWUmrechnung.Value)
                        End If

                        ' A given transaction date that lies before the document date is dropped,
                        ' so the dialog below is shown again for this pair.
                        If (dTransactionDate IsNot Nothing AndAlso dDocDate > dTransactionDate) Then dTransactionDate = Nothing

                        ' With UseDefault each pair uses its own dates without asking. With True
                        ' and both dates given, the given dates are kept unchanged.
                        If bBookingDateState = TriState.UseDefault Then
                            dTransactionDate = dTransDate
                            dBookingDate = dDocDate
                            dBookingDateFxRate = dFxRateDate
                        ElseIf (((bBookingDateState = TriState.True) AndAlso (dTransactionDate Is Nothing OrElse dBookingDate Is Nothing)) OrElse bBookingDateState = TriState.False) Then
                            Dim collOpts As New List(Of String)
                            Dim xMsg As String
                            Dim xKeyMsg As String
                            Dim xLongMsg As String = Nothing
                            Dim xInfoMsg As String = Nothing
                            ' The closed-until date of the credit owner's mandator is read through
                            ' the data engine cache, so the mandator is only created when the
                            ' cache has no entry under that owner's key.
                            Dim dClosedUntil = DataBlock.GetDataEngine().Cache.GetCacheEntryOrCreate(Of Date?)(String.Format("{0}_JournalUntil", tK.Owner), {"24"}, Function() New clAccountingMandator(DataBlock, tK.Owner).JournalUntil)
                            xMsg = _T("Kann das Buchungsdatum bei der Ausbuchungsbuchung übernehmen?")
                            ' When there is no closed period, or the document date lies after it,
                            ' the pair's own date can be used or a later one entered.
                            If dClosedUntil Is Nothing OrElse dDocDate > dClosedUntil Then
                                xKeyMsg = _T("")
                                collOpts.Add(_TF("Ausgleichsbuchung zum jeweils größten Buchungsdatum der verechneten offenen Posten anlegen?", dTransDate) & "|" & 1000)
                                collOpts.Add(_TF("Ausgleichsbuchung zu einem späteren Datum als den {0:d} anlegen?", dTransDate) & "|" & 4000)
                            Else
                                ' Inside a closed period the document date is moved past the
                                ' closed-until date with ShiftDate. The options then offer that
                                ' date either as both dates or as the document date with the
                                ' pair's booking date.
                                dDocDate = ShiftDate(dClosedUntil.Value, 1)
                                xKeyMsg = _T("")
                                xLongMsg = _T("")
                                xInfoMsg = _TF("Perioden bis {0}/{1:00} geschlossen, Ausgleichsbuchung kann nur ab {2:d} gebucht werden.", dClosedUntil.Value.Year, dClosedUntil.Value.Month, dDocDate)
                                collOpts.Add(_TF("Ausgleichsbuchungen zum {0:d} anlegen", dDocDate) & "|" & 2000)
                                collOpts.Add(_TF("Ausgleichsbuchungen zum {0:d} mit Buchungsdatum {1:d} (größtes Buchungsdatum der verrechneten Buchungen) anlegen", dDocDate, dTransDate) & "|" & 5000)
                                collOpts.Add(_T("") & "|" & 3000)
                            End If
                            ' Added in both branches. Its code 7000 has no Case of its own, so it
                            ' falls into Case Else, which cancels.
                            collOpts.Add(_T("") & "|" & 7000)

                            ' Repeats until both dates are set. A rejected or aborted date entry
                            ' leaves one of them Nothing and brings the dialog back.
                            While dTransactionDate Is Nothing OrElse dBookingDate Is Nothing

                                Select Case ShowInfo(Nothing, xMsg, xKeyMsg, xLongMsg, xInfoMsg, collOpts.ToArray(), TaskDialogIcon.Information, False, -1, -1)
                                    ' Sets bBookingDateState to UseDefault, so later pairs in this
                                    ' call, and a caller that passes the state back in, take their
                                    ' own dates without asking.
                                    Case 1000
                                        dTransactionDate = dTransDate
                                        dBookingDate = dDocDate
                                        bBookingDateState = TriState.UseDefault
                                        dBookingDateFxRate = dFxRateDate
                                    ' State True with both dates set makes later pairs reuse this
                                    ' date without asking, unless a pair's document date is later.
                                    Case 2000
                                        dTransactionDate = dDocDate
                                        dBookingDate = dDocDate
                                        bBookingDateState = TriState.True
                                        dBookingDateFxRate = dFxRateDate
                                    ' The entered date is accepted only if it is on or after the
                                    ' document date; it then also serves as booking date and fx
                                    ' rate date. An earlier date is cleared, so the loop asks
                                    ' again.
                                    Case 3000
                                        dTransactionDate = dTransDate
                                        If DateInputBox(_T(""), _T(""), dTransactionDate, Nothing, Nothing) = DialogResult.OK Then
                                            bBookingDateState = TriState.True
                                            If dTransactionDate IsNot Nothing AndAlso dTransactionDate >= dDocDate Then
                                                dBookingDate = dTransactionDate
                                                dBookingDateFxRate = dTransactionDate
                                            Else
                                                dTransactionDate = Nothing
                                                dBookingDateFxRate = Nothing
                                                xMsg = _T("")
                                            End If
                                        End If
                                    ' Same handling as option 3000, offered when no closed period
                                    ' is in the way.
                                    Case 4000
                                        dTransactionDate = dTransDate
                                        If DateInputBox(_T(""), _T(""), dTransactionDate, Nothing, Nothing) = DialogResult.OK Then
                                            bBookingDateState = TriState.True
                                            If dTransactionDate IsNot Nothing AndAlso dTransactionDate >= dDocDate Then
                                                dBookingDate = dTransactionDate
                                                dBookingDateFxRate = dTransactionDate
                                            Else
                                                dTransactionDate = Nothing
                                                dBookingDateFxRate = Nothing
                                                xMsg = _T("")
                                            End If
                                        End If
                                    ' Keeps the shifted document date as booking date and the
                                    ' pair's own booking date as transaction date. UseDefault
                                    ' makes later pairs use their own dates.
                                    Case 5000
                                        dBookingDate = dDocDate
                                        dTransactionDate = dTransDate
                                        bBookingDateState = TriState.UseDefault
                                    Case 6000
                                        ' Both cancel paths roll back through
                                        ' RollbackTransIfTransRunning and return 0, discarding
                                        ' every pair already written in this call.
                                        DataBlock.ExecLayer.RollbackTransIfTransRunning()
                                        Return 0
                                    Case Else
                                        DataBlock.ExecLayer.RollbackTransIfTransRunning()
                                        Return 0
                                End Select
                            End While

                        End If

                        ' The credit gets +nValue and the debit -nValue, so both move toward zero
                        ' by the same amount. In foreign mode the credit receives bGegenposten =
                        ' True and the debit its negation, so exactly one side is zeroed.
                        If bInForeignValue = False Then
                            AddTrans(DataBlock, tK, nValue, nStep, dTransactionDate, dBookingDate) 'Kredite ausziffern
                            AddTrans(DataBlock, tD, -nValue, nStep, dTransactionDate, dBookingDate) 'Kredite ausziffern
                        Else
                            AddForeignTrans(DataBlock, tK, nForeignValue, nStep, dTransactionDate, dBookingDate, dBookingDateFxRate, bGegenposten = True) 'Fremdwährung, Opos in bestehender Fremdwährung belassen, Ausgleichsbuchung anlegen
                            AddForeignTrans(DataBlock, tD, -nForeignValue, nStep, dTransactionDate, dBookingDate, dBookingDateFxRate, bGegenposten = False)
                        End If

                        ' Counts the two clearing transactions only; neither merged pairs nor the
                        ' adjustment bookings written inside AddForeignTrans are counted.
                        transcount = transcount + 2
                    End If
                    ' nStep numbers the clearing texts (" Auszifferung 1", " Auszifferung 2", ...)
                    ' and also advances for merged pairs.
                    Inc(nStep, 1)
                End If
                ' Both pointers move in the same pass when the amounts were equal, e.g. -150
                ' against 150.
                If tK.SummeOffen = 0 Then iKIndex = iKIndex + 1
                If tD.SummeOffen = 0 Then iDIndex = iDIndex + 1

            End While

            ' The commit happens only when this method began the transaction; a nested call leaves
            ' the commit to the caller.
            If bIsNested = False Then
                DataBlock.ExecLayer.CommitTrans()
            End If
            If bIsNested = False Then
                DataBlock.ExecLayer.RollbackTransIfTransRunning()
            End If

        Catch ex As Exception
            ' The exception is shown to the user rather than rethrown, so callers only see the
            ' returned count.
            ShowError(ex, ex.Message, True)
            DataBlock.ExecLayer.RollbackTransIfTransRunning()
        End Try
        Return transcount


    End Function

    ''' <summary>
    ''' Picks which item of the pair is absorbed into the other. The item whose remainder equals the
    ''' cleared amount, the one fully consumed, goes to MergeOpos as the item to remove, and the
    ''' other stays as the surviving open item.
    ''' </summary>
    Private Shared Sub ClearSimple(DataBlock As clDataBlock,
                                   tK As clOposTransaction, tD As clOposTransaction,
                                   nValue As Decimal?, nForeignValue As Decimal?)

        Dim oMasterTransOpos As clOposTransaction

        ' In foreign mode the choice repeats the one in Clear. Equal foreign remainders compare
        ' the base remainders; otherwise the side whose foreign remainder equals the cleared
        ' foreign amount is chosen.
        If nForeignValue IsNot Nothing Then
            If (-tK.SummeFWOffen.Value = tD.SummeFWOffen) Then
                nValue = Math.Min(-tK.SummeOffen, tD.SummeOffen)
                If nValue = -tK.SummeOffen Then
                    oMasterTransOpos = tK
                Else
                    oMasterTransOpos = tD
                End If
            Else
                If tK.SummeFWOffen = -nForeignValue Then
                    oMasterTransOpos = tK
                Else
                    oMasterTransOpos = tD
                End If
            End If
        Else
            ' Base mode: e.g. credit -80 against debit 120 gives nValue 80, which equals
            ' -SummeOffen of the credit, so the credit is the item absorbed.
            If (tK.SummeOffen = -nValue.Value) Then
                oMasterTransOpos = tK
            Else
                oMasterTransOpos = tD
            End If
        End If

        Dim oSlaveTransOpos As clOposTransaction = If(oMasterTransOpos Is tK, tD, tK)

        MergeOpos(DataBlock, oSlaveTransOpos, oMasterTransOpos, nForeignValue IsNot Nothing)

    End Sub

    'Aufgesplittete Opos je Belegnummer mit anderem Ausgleichskonto wieder zusammenführen
    Private Shared Sub MergeOpos(DataBlock As clDataBlock, oMasterOposTrans As clOposTransaction, oKillOposTrans As clOposTransaction, bInForeignValue As Boolean)

        ' Folds the open amount of the second item into the first and repoints everything linked
        ' to the removed open item. In foreign mode it also books the remaining base-currency
        ' difference to the currency adjustment account.
        Dim oMasterOpos = oMasterOposTrans.GetOpos(DataBlock)
        Dim oMasterFondsTrans = oMasterOpos.GetSourceTrans(DataBlock)
        Dim oKillOpos = oKillOposTrans.GetOpos(DataBlock)
        Dim oKillFondsTrans = oKillOpos.GetSourceTrans(DataBlock)

        ' Returns without change when both open items carry the same nonempty identifier;
        ' differing or empty identifiers go on to be merged.
        If Not (oMasterOpos.Identifier.IsEmpty() OrElse oKillOpos.Identifier.IsEmpty() OrElse Not oMasterOpos.Identifier = oKillOpos.Identifier) Then Return
        ' The clearing accounts of both sides must match. Otherwise the merge throws and, inside
        ' Clear, the run is rolled back.
        If oMasterOposTrans.AusgleichKonto <> oKillOposTrans.AusgleichKonto Then
            Throw New mimevel.common.Exceptions.MimevelException(_T("Aufgesplittete Opos je Belegnummer mit anderem Ausgleichskonto können nicht wieder zusammengeführt werden."))
        Else
            Dim nForeignValueOfOppKill As Decimal?
            If Not bInForeignValue Then
                ' The removed item's open amount is added both to the surviving open item and to
                ' its transaction, e.g. 120 plus -80 leaves 40 open.
                oMasterOpos.OpenAmount += oKillOpos.OpenAmount
                oMasterOposTrans.SummeOffen += oKillOpos.OpenAmount
            Else
                ' Read before the removed side is changed; it is the numerator of the rate used
                ' for the adjustment below.
                nForeignValueOfOppKill = oKillOposTrans.SummeFWOffen.Value
                oMasterOpos.OpenAmount += oKillOpos.OpenAmount
                oMasterOposTrans.SummeFWOffen += oKillOposTrans.SummeFWOffen
                oMasterOposTrans.SummeOffen += oKillOpos.OpenAmount
            End If
            oMasterOpos.Save()
            ' The key is read back after Save, which keeps the transaction linked to the saved
            ' open item's key.
            oMasterOposTrans.OposID = oMasterOpos.Key
            ' Zero on the removed side is what lets Clear move its pointer past it.
            oKillOposTrans.SummeOffen = 0
            ' Only an open item in the ready row state has its transactions moved over and is then
            ' deleted.
            If oKillOpos.Row.Status = clRowData.enRowStatus.enReady Then
                Dim oFondsTrans = oKillOpos.GetAllOposTransactions()
                For Each oTrans In oFondsTrans
                    oTrans.OposID = oMasterOpos.Key
                    oTrans.Save()
                Next
                oKillOpos.OpenAmount = 0
                oKillOpos.Delete()
            End If
            ' Both source fund transactions end up pointing at the surviving open item.
            oKillFondsTrans.OposID = oMasterOpos.Key
            oKillFondsTrans.Save()
            oMasterFondsTrans.OposID = oMasterOpos.Key
            oMasterFondsTrans.Save()
            'Bei Ausgleich einer Fremdwährungsbuchung die nicht-auszugleichende Fremdwährungswaehrung in Buchhaltungswährung ausgleichen
            If bInForeignValue AndAlso oMasterOpos.OpenAmount <> 0 Then
                Dim oABM = New clAccountingMandator(DataBlock, oMasterOposTrans.Owner)

                Dim oAdjustmentTrans = CreateClearingTransaction(DataBlock, oABM, oMasterOposTrans, oMasterFondsTrans.ValutaDate, oMasterFondsTrans.DocumentDate)
                oAdjustmentTrans.TransactionText = clFondsTransaction_new.FixTransactionText(String.Empty, oMasterOposTrans.BuchungsText, " Währungsausgleichsbuchung")
                oAdjustmentTrans.OposID = oMasterOpos.Key
                oAdjustmentTrans.IsForeignValue = False
                If Not oABM.CurrencyAdjustmentAccount.HasValue Then
                    Throw New mimevel.common.Exceptions.MimevelException(_TF("Beim Buchhaltungsmandanten {0} ist kein Währungsausgleichskonto hinterlegt.", oABM.Key))
                End If
                Dim nIntermediaryContraAccount = oABM.CurrencyAdjustmentAccount.Value
                oAdjustmentTrans.TransactionContraAccount = nIntermediaryContraAccount


                ' This is the removed side's foreign amount as a share of the surviving booking's
                ' foreign value. A share above 1 would exceed the original booking and is
                ' rejected.
                Dim nForeignRate As Decimal = nForeignValueOfOppKill / oMasterFondsTrans.ForeignValue
                If (nForeignRate > 1) Then
                    Throw New ArgumentException(_T("tauschkurswert-fremdwährung > 1"))
                End If
                ' The value works out as the removed booking's value minus the rate times the
                ' surviving booking's value; e.g. rate 0.5 with values 40 and 100 gives (80 - 100)
                ' * 0.5 = -10.
                oAdjustmentTrans.TransactionValue = ((oKillFondsTrans.Value / nForeignRate) - oMasterFondsTrans.Value) * nForeignRate
                oAdjustmentTrans.Save(DataBlock)

                ' The adjustment is added to both the open item and SummeOffen, so they keep
                ' agreeing after the difference is booked.
                oMasterOpos.OpenAmount += oAdjustmentTrans.TransactionValue
                oMasterOposTrans.SummeOffen += oAdjustmentTrans.TransactionValue

                oMasterOpos.Save()

            End If
        End If
    End Sub


    ''' <summary>
    ''' Merges each listed item into the master in base currency and returns the master with its
    ''' updated open amount. Items whose open item already has the master's identifier are left as
    ''' they are by the check in MergeOpos.
    ''' </summary>
    Public Shared Function MergeOpos(Datablock As clDataBlock, riBDMaster As clRowIdentifier, arrBD As IEnumerable(Of clRowIdentifier)) As clOposTransaction
        Dim oBDMaster As New clOposTransaction(Datablock, riBDMaster)
        For Each riBDS In arrBD
            MergeOpos(Datablock, oBDMaster, New clOposTransaction(Datablock, riBDS), False)
        Next
        Return oBDMaster
    End Function

    ''' <summary>
    ''' Writes one side of a base-currency clearing. It lowers the open item by nValue, links the
    ''' source booking and writes a clearing transaction of the same value, so the open item, the
    ''' booking and SummeOffen move together.
    ''' </summary>
    Private Sub AddTrans(DataBlock As clDataBlock, oOposTrans As clOposTransaction, nValue? As Decimal, nStep As Integer, dTransactionDate As Date, dDocumentDateDate As Date)
        Dim opos = oOposTrans.GetOpos(DataBlock)
        'OPOS reduzieren
        opos.OpenAmount += nValue.Value
        opos.Save()
        oOposTrans.OposID = opos.Key 'Wird gebraucht, wenn sich OposID geändert hat!

        'Opostrans linken
        Dim oOposFondsTrans0 = opos.GetSourceTrans(DataBlock)
        oOposFondsTrans0.OposID = opos.Key
        oOposFondsTrans0.Save()

        ' Books against the mandator's open-item clearing account, with the item's own clearing
        ' account as transaction type.
        Dim oFondsTrans = CreateClearingTransaction(DataBlock, AccountingMandator, oOposTrans, dTransactionDate, dDocumentDateDate)
        oFondsTrans.TransactionSet = TransSet.Number
        oFondsTrans.TransactionText = clFondsTransaction_new.FixTransactionText(String.Empty, oOposTrans.BuchungsText, " Auszifferung " & nStep.ToString)
        oFondsTrans.TransactionValue = nValue.Value
        oFondsTrans.OposID = opos.Key
        oFondsTrans.Save(DataBlock)

        ' Updating SummeOffen here is what moves the pointer in Clear once the remainder reaches
        ' zero.
        oOposTrans.SummeOffen += nValue.Value

    End Sub

    ''' <summary>
    ''' Writes one side of a foreign-currency clearing. The side flagged with bSetOposValueToZero is
    ''' set to zero at once. The other side is reduced by the converted value and, if base currency
    ''' is still left, gets a currency adjustment booking.
    ''' </summary>
    Private Sub AddForeignTrans(DataBlock As clDataBlock, oOposTrans As clOposTransaction, nForeignValue? As Decimal, nStep As Integer, dTransactionDate As Date, dDocumentDateDate As Date, dExchangeRateDate As Date, bSetOposValueToZero As Boolean)
        Dim opos = oOposTrans.GetOpos(DataBlock)
        ' On the zeroed side the open item and the transaction are set to 0 before anything is
        ' booked, so the converted value written below does not change them.
        If bSetOposValueToZero Then
            opos.OpenAmount = 0
            oOposTrans.SummeOffen = 0
            opos.Save()
            oOposTrans.OposID = opos.Key
        End If
        'Opostrans linken
        Dim oOposFondsTrans0 = opos.GetSourceTrans(DataBlock)
        oOposFondsTrans0.OposID = opos.Key
        oOposFondsTrans0.Save()

        ' The rate is read for the exchange rate date between the source booking's foreign
        ' currency and its currency. It comes from the booking's rate source, or else the
        ' mandator's.
        Dim oRate As clExchangeRate = clExchangeRate.GetExchangeRate(DataBlock, dExchangeRateDate, Coalesce(oOposFondsTrans0.ForeignSource, Me.AccountingMandator.ExchangeRateSource), oOposFondsTrans0.ForeignCurrency, oOposFondsTrans0.Currency, 0)

        Dim oFondsTrans = CreateClearingTransaction(DataBlock, AccountingMandator, oOposTrans, dTransactionDate, dDocumentDateDate)
        oFondsTrans.TransactionSet = TransSet.Number
        oFondsTrans.TransactionText = clFondsTransaction_new.FixTransactionText(String.Empty, oOposTrans.BuchungsText, " Auszifferung in Fremdwährung " & nStep.ToString)
        oFondsTrans.IsForeignValue = True
        oFondsTrans.ForeignValue = nForeignValue
        oFondsTrans.ForeignSource = oRate.Source
        oFondsTrans.ForeignTrade = dExchangeRateDate
        oFondsTrans.ForeignCurrency = oOposFondsTrans0.ForeignCurrency
        oFondsTrans.ForeignRate = oRate.Rate
        ' The base value is the foreign amount times the rate, rounded commercially to 2 places;
        ' e.g. 100 at 1.23456 gives 123.46.
        Dim nValue As Decimal = RoundKfmDec(nForeignValue * oFondsTrans.ForeignRate, 2)
        oFondsTrans.TransactionValue = nValue
        oFondsTrans.OposID = opos.Key

        ' On the other side the converted value is added to the open item and to SummeOffen.
        If Not bSetOposValueToZero Then
            opos.OpenAmount += nValue
            opos.Save()
            oOposTrans.SummeOffen += nValue
            oOposTrans.OposID = opos.Key
        End If
        oFondsTrans.Save(DataBlock)
        If Not bSetOposValueToZero Then
            ' The open item is loaded again by identifier so the check below sees the saved open
            ' amount.
            Dim oOpos = New clOpos(DataBlock, opos.Identifier)
            '2. Bei Ausgleich das Fremdwährungs-Opos auf 0 setzen und eine Ausgleichsbuchung in BW generieren
            If oOpos.OpenAmount <> 0 Then

                Dim oFondsTrans2 = CreateClearingTransaction(DataBlock, AccountingMandator, oOposTrans, dTransactionDate, dDocumentDateDate)
                oFondsTrans2.TransactionSet = TransSet.Number
                oFondsTrans2.TransactionText = clFondsTransaction_new.FixTransactionText(String.Empty, oOposTrans.BuchungsText, " Währungsausgleichsbuchung " & nStep.ToString)
                oFondsTrans2.OposID = oOpos.Key
                oFondsTrans2.IsForeignValue = False
                oFondsTrans2.TransactionContraAccount = AccountingMandator.CurrencyAdjustmentAccount.Value
                ' This is the cleared foreign amount as a share of the source booking's foreign
                ' value. A share above 1 would clear more than was booked and is rejected.
                Dim nForeignRate As Decimal = nForeignValue / oOposFondsTrans0.ForeignValue
                If (nForeignRate > 1) Then
                    Throw New ArgumentException(_T("tauschkurswert-fremdwährung > 1"))
                End If
                ' The value works out as the clearing value minus the rate times the source
                ' booking's base value, the same formula as in MergeOpos.
                oFondsTrans2.TransactionValue = ((oFondsTrans.TransactionValue / nForeignRate) - oOposFondsTrans0.Value) * nForeignRate
                oFondsTrans2.Save(DataBlock)

                oOpos.OpenAmount += oFondsTrans2.TransactionValue
                oOposTrans.SummeOffen += oFondsTrans2.TransactionValue
                oOpos.Save()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds, but does not save, a clearing transaction that copies the item's keys, document
    ''' number and currency and uses the item's clearing account as type. The caller sets value,
    ''' text and links and then saves it.
    ''' </summary>
    Friend Shared Function CreateClearingTransaction(DataBlock As clDataBlock, oAccountingMandator As clAccountingMandator, oOposTrans As clOposTransaction, dTransactionDate As Date, dDocumentDateDate As Date) As clFondsTransaction
        Dim oFondsTrans = New clFondsTransaction(DataBlock)
        ' A missing mandator is loaded for the item's owner.
        If oAccountingMandator Is Nothing Then
            oAccountingMandator = New clAccountingMandator(DataBlock, oOposTrans.Owner)
        End If

        oFondsTrans.TransactionType = oOposTrans.AusgleichKonto
        ' Without an open-item clearing account the booking has no contra account, so the method
        ' throws and Clear rolls back.
        If Not oAccountingMandator.OposClearingAccount.HasValue Then
            Throw New mimevel.common.Exceptions.MimevelException(_TF("Das Opos-Ausgleichskonto beim Buchhaltungsmandanten {0} ist nicht gesetzt.", oAccountingMandator.Key))
        End If
        oFondsTrans.TransactionContraAccount = oAccountingMandator.OposClearingAccount.Value
        oFondsTrans.VertragsNr = oOposTrans.VertragsNr
        oFondsTrans.TransactionFonds = oOposTrans.Owner
        oFondsTrans.BeteiligungsNr = oOposTrans.BeteiligungsNr
        oFondsTrans.TargetID = oOposTrans.TargetID
        oFondsTrans.TargetOwner = oOposTrans.TargetOwner
        oFondsTrans.DocumentNo = oOposTrans.BelegNr
        oFondsTrans.DocumentDate = dDocumentDateDate
        oFondsTrans.TransactionDate = dTransactionDate
        oFondsTrans.VAT = 0
        oFondsTrans.TransactionCurrency = oOposTrans.Currency

        oFondsTrans.SetField("60724", Settings.UID) 'UID
        Return oFondsTrans
    End Function

    ''' <summary>
    ''' True only when both items have the same nonempty foreign currency and nonzero foreign
    ''' booking totals. A missing total on either side means the pair is cleared in base currency.
    ''' </summary>
    Private Shared Function CheckForeingSettlement(tK As clOposTransaction, tD As clOposTransaction) As Boolean
        If IsNotEmpty(tK.FWCurrency) AndAlso IsNotEmpty(tD.FWCurrency) AndAlso tK.FWCurrency = tD.FWCurrency Then
            If tK.FWBuchungsSumme IsNot Nothing AndAlso tD.FWBuchungsSumme IsNot Nothing Then
                If tK.FWBuchungsSumme <> 0 AndAlso tD.FWBuchungsSumme <> 0 Then
                    Return True
                End If
            End If

        End If
        Return False
    End Function
End Class
