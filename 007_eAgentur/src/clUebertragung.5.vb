' Transfers or winds up one fund contract in a single pass. The interaction object carries the
' source contract, transfer type, targets, dates and prices, and its Progress collects errors,
' tracks progress and reports cancellation. TransferOrFinalizeContract first runs every validation
' and tag check, then, except for combinations, opens a database transaction and closes the source
' contract. It copies the source's values, transactions, share transactions and related records
' either onto one finalization record or onto one new transfer record per target. After each bulk
' step a user cancel rolls everything back; success commits and then raises the after-transfer
' event.
Partial Public Class clUebertragung
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Returns True only after CommitTrans has run. Every validation failure returns False before
    ''' any database write; cancellation and exceptions inside the Try roll back and return False.
    ''' </summary>
    Private Shared Function TransferOrFinalizeContract(oTransferOrFinalizeInteraction As clTransferContractInteraction) As Boolean
        ' Sums the counts returned by every Create* call below; the total is written into the
        ' transaction set record at the end.
        Dim iCountOPs As Integer = 0

        ' Stays Nothing for the combination category, because no transaction is begun there; the
        ' rollback and commit calls then receive Nothing.
        Dim oSqlT As clExecLayer.clSqlTransaction = Nothing

        oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))

        ' Strict less-than check, so a transition on the contract start day passes and one a day
        ' earlier fails. A transition without a value skips this check, but the date updates
        ' further down read Transition.Value unconditionally.
        If oTransferOrFinalizeInteraction.Transition.HasValue AndAlso oTransferOrFinalizeInteraction.Transition.Value < MakeDate(oTransferOrFinalizeInteraction.SourceContract.DateVertragsBeginn, Nothing) Then
            oTransferOrFinalizeInteraction.Progress.AddError("Vertragsbeginn des Quellvertrags darf nicht nach dem Vertragsübergang liegen.")
            TransferOrFinalizeContract = False
            Exit Function
        End If

        ' A reduction needs exactly one target, and that target must belong to the source
        ' contract's own customer (MgNr equal to KundenNr).
        If oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enReduction Then
            ' Verkauf an Investor
            If oTransferOrFinalizeInteraction.TransferTargets.Count <> 1 Then
                oTransferOrFinalizeInteraction.Progress.AddError(_TF("Die Übertragungsart '{0}' ({1}) kann nicht bei Aufteilung auf mehrere Ziel-Verträge verwendet werden.", oTransferOrFinalizeInteraction.TransferType.Key, oTransferOrFinalizeInteraction.TransferType.Description) & vbNewLine & _T("", Nothing))
                TransferOrFinalizeContract = False
                Exit Function
            End If
            If oTransferOrFinalizeInteraction.TransferTargets(0).MgNr <> oTransferOrFinalizeInteraction.SourceContract.KundenNr Then
                oTransferOrFinalizeInteraction.Progress.AddError(_TF("Die Übertragungsart '{0}' ({1}) kann nicht mit einem abweichenden Ziel-Kunden verwendet werden.", oTransferOrFinalizeInteraction.TransferType.Key, oTransferOrFinalizeInteraction.TransferType.Description) & vbNewLine & _T("", Nothing))
                TransferOrFinalizeContract = False
                Exit Function
            End If
        End If

        ' Runs before InitCache and before any tag check, so an already transferred contract is
        ' rejected with no further work.
        If CheckContractIsAlreadyTransfered(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract.Identifier) Then
            oTransferOrFinalizeInteraction.Progress.AddError(_TF("Der Vertrag ""{0}"" vom Produkt ""{1}"" wurde bereits übertragen.", oTransferOrFinalizeInteraction.SourceContract.Key, oTransferOrFinalizeInteraction.SourceContract.Owner))
            TransferOrFinalizeContract = False
            Exit Function
        End If

        ' Reached only after the cheap input checks have passed, and before the tag checks and the
        ' data reads that follow.
        InitCache()

        ' The key's first letter is compared case-insensitively: V adds the enTransferNoBuy tag
        ' check and S adds the enTransferNoDonation check. Keys starting with any other letter go
        ' straight to the general enNoTransfer check.
        If oTransferOrFinalizeInteraction.TransferType.Key.ToUpper.StartsWith("V"c) Then
            Dim oCheckResult = oTransferOrFinalizeInteraction.SourceContract.Row.CheckTagAccess(oTransferOrFinalizeInteraction.DataBlock, clTagAction.enTagActionBitNo.enTransferNoBuy)
            If oCheckResult.CheckFailed Then
                ' The failure message is shown first, then the interactive check decides. Only
                ' when it returns True is the transfer aborted; otherwise processing continues
                ' despite the failed tag check. Result blocks the calling thread until each async
                ' call completes.
                Dim bShown = oCheckResult.ShowCheckFailedMessageAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result
                If oCheckResult.InteractiveCheckFailedAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result Then
                    oTransferOrFinalizeInteraction.Progress.AddError(oCheckResult.Message)
                    TransferOrFinalizeContract = False
                    Exit Function
                End If
            End If
        ElseIf oTransferOrFinalizeInteraction.TransferType.Key.ToUpper.StartsWith("S"c) Then
            Dim oCheckResult = oTransferOrFinalizeInteraction.SourceContract.Row.CheckTagAccess(oTransferOrFinalizeInteraction.DataBlock, clTagAction.enTagActionBitNo.enTransferNoDonation)
            If oCheckResult.CheckFailed Then
                Dim bShown = oCheckResult.ShowCheckFailedMessageAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result
                If oCheckResult.InteractiveCheckFailedAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result Then
                    oTransferOrFinalizeInteraction.Progress.AddError(oCheckResult.Message)
                    TransferOrFinalizeContract = False
                    Exit Function
                End If
            End If
        End If
        ' This enNoTransfer check applies to every transfer type, after any type-specific check
        ' above.
        Dim oCheckResultUe = oTransferOrFinalizeInteraction.SourceContract.Row.CheckTagAccess(oTransferOrFinalizeInteraction.DataBlock, clTagAction.enTagActionBitNo.enNoTransfer)
        If oCheckResultUe.CheckFailed Then
            Dim bShown = oCheckResultUe.ShowCheckFailedMessageAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result
            If oCheckResultUe.InteractiveCheckFailedAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result Then
                oTransferOrFinalizeInteraction.Progress.AddError(oCheckResultUe.Message)
                TransferOrFinalizeContract = False
                Exit Function
            End If
        End If
        ' if the "Unterstützung"-contract has an UE-tag, the transfer should not work
        Dim oCheckResultUeU = New clRowIdentifier(oTransferOrFinalizeInteraction.SourceContract.Owner, oTransferOrFinalizeInteraction.SourceContract.Row.Owner, xtbl.PR.Table).CheckTagAccess(oTransferOrFinalizeInteraction.DataBlock, clTagAction.enTagActionBitNo.enNoTransfer)
        ' The identifier is built from the source's Owner and Row.Owner on the PR table, so this
        ' check looks at the owning record's tags rather than the contract row's.
        If oCheckResultUeU.CheckFailed Then
            Dim bShown = oCheckResultUeU.ShowCheckFailedMessageAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result
            If oCheckResultUeU.InteractiveCheckFailedAsync(oTransferOrFinalizeInteraction.Progress, Nothing).Result Then
                oTransferOrFinalizeInteraction.Progress.AddError(oCheckResultUeU.Message)
                TransferOrFinalizeContract = False
                Exit Function
            End If
        End If

        ' Combinations skip the transfer-rules check here and also run without a transaction of
        ' their own (see the Try block). Any other category stops here when the rules check
        ' returns False.
        If oTransferOrFinalizeInteraction.TransferType.Category <> clUebertragung.enTransferCategory.enCombination Then
            If Not CheckTransRulesAsync(oTransferOrFinalizeInteraction.DataBlock, {oTransferOrFinalizeInteraction.SourceContract}, oTransferOrFinalizeInteraction.TransferType, oTransferOrFinalizeInteraction.Progress).Result Then
                TransferOrFinalizeContract = False
                Exit Function
            End If
        End If
        ' The before-event arguments replace a missing SellPrice or CombinedTransaction with 0.
        ' TransferTargets?.ToArray gives Nothing when there are no targets. The event is raised
        ' outside the Try, so an exception from a handler reaches the caller without logging or
        ' rollback.
        Dim oe = New mdBaseScripts.clBeforeTransferOrFinalizeContractArgs(oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.TransferType, oTransferOrFinalizeInteraction.NewStatus, MakeDate(oTransferOrFinalizeInteraction.Transition, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionResult, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionWithdrawal, Nothing), oTransferOrFinalizeInteraction.TransferTargets?.ToArray, oTransferOrFinalizeInteraction.ShareType, oTransferOrFinalizeInteraction.CommercialRegisterEntry, If(oTransferOrFinalizeInteraction.SellPrice.HasValue, oTransferOrFinalizeInteraction.SellPrice.Value, 0.0D), oTransferOrFinalizeInteraction.OnlyOpos, If(oTransferOrFinalizeInteraction.CombinedTransaction.HasValue, oTransferOrFinalizeInteraction.CombinedTransaction.Value, 0), oTransferOrFinalizeInteraction.TransferCase, oTransferOrFinalizeInteraction.AdditionalData, oTransferOrFinalizeInteraction.Progress)
        DataChangeEventMgr.eAgenturEvent(oTransferOrFinalizeInteraction.DataBlock, clDataChangeEventMgr.enAction.enBeforeTransferOrFinalizeContract, oe)
        ' Built with the same inputs as the before-args. Its UTs and TargetContracts lists are
        ' filled as records are created, and it is raised only after commit.
        Dim oae = New mdBaseScripts.clAfterTransferOrFinalizeContractArgs(oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.TransferType, oTransferOrFinalizeInteraction.NewStatus, MakeDate(oTransferOrFinalizeInteraction.Transition, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionResult, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionWithdrawal, Nothing), oTransferOrFinalizeInteraction.TransferTargets?.ToArray, oTransferOrFinalizeInteraction.ShareType, oTransferOrFinalizeInteraction.CommercialRegisterEntry, If(oTransferOrFinalizeInteraction.SellPrice.HasValue, oTransferOrFinalizeInteraction.SellPrice.Value, 0.0D), oTransferOrFinalizeInteraction.OnlyOpos, If(oTransferOrFinalizeInteraction.CombinedTransaction.HasValue, oTransferOrFinalizeInteraction.CombinedTransaction.Value, 0), oTransferOrFinalizeInteraction.TransferCase, oTransferOrFinalizeInteraction.AdditionalData, oTransferOrFinalizeInteraction.Progress)

        Try
            If oTransferOrFinalizeInteraction.TransferType.Category <> clUebertragung.enTransferCategory.enCombination Then
                ' Every write from here on belongs to this transaction, except in the combination
                ' case where oSqlT stays Nothing.
                oSqlT = oTransferOrFinalizeInteraction.DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)
            End If

            ' A positive CombinedTransaction is reused as the set number; otherwise a fresh number
            ' is drawn. For example, 7 stays 7, while 0 or no value draws the next free number.
            ' The same condition decides at the end whether this call stores the set.
            Dim iTransaktionsset = If(oTransferOrFinalizeInteraction.CombinedTransaction.HasValue AndAlso oTransferOrFinalizeInteraction.CombinedTransaction.Value > 0, oTransferOrFinalizeInteraction.CombinedTransaction.Value, clFondsTransactionSet.GetNextTransactionSetNumber(oTransferOrFinalizeInteraction.DataBlock))


            oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))

            ' Status and end dates change only in memory here; the source contract is saved near
            ' the end, after all target data has been written.
            oTransferOrFinalizeInteraction.SourceContract.Status = oTransferOrFinalizeInteraction.NewStatus
            ' Finalization uses offset 0 for all three end dates, and every other category uses
            ' -1. TransitionResult and TransitionWithdrawal must also have values at this point.
            oTransferOrFinalizeInteraction.SourceContract.DateVertragsEnde = ShiftDate(oTransferOrFinalizeInteraction.Transition.Value, If(oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enFinalization, 0, -1))
            oTransferOrFinalizeInteraction.SourceContract.DateErgebnisEnde = ShiftDate(oTransferOrFinalizeInteraction.TransitionResult.Value, If(oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enFinalization, 0, -1))
            oTransferOrFinalizeInteraction.SourceContract.DateEntnahmeEnde = ShiftDate(oTransferOrFinalizeInteraction.TransitionWithdrawal.Value, If(oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enFinalization, 0, -1))

            ' Only a positive sell price is stored. Verkaufspreis is the price net of the seller's
            ' additional costs, e.g. 10000 minus 250 gives 9750; missing costs go through
            ' MakeDecimal.
            If oTransferOrFinalizeInteraction.SellPrice IsNot Nothing AndAlso oTransferOrFinalizeInteraction.SellPrice.HasValue AndAlso oTransferOrFinalizeInteraction.SellPrice.Value > 0 Then
                oTransferOrFinalizeInteraction.SourceContract.SalesPrice = oTransferOrFinalizeInteraction.SellPrice
                oTransferOrFinalizeInteraction.SourceContract.Verkaufspreis = oTransferOrFinalizeInteraction.SellPrice.Value - MakeDecimal(oTransferOrFinalizeInteraction.AdditionalCostsSeller, Nothing)
            End If

            oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))

            ' Open items are updated and regenerated after the status and date changes and before
            ' the source's data is read below.
            Call clOpos.UpdateOPs(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.Progress)
            Call clOpos.GenerateOPs(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)

            ' This cancel check repeats after each bulk step: roll back, mark Progress done and
            ' return False, so no partial transfer is committed.
            If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                oTransferOrFinalizeInteraction.Progress.Done(True)
                TransferOrFinalizeContract = False
                Exit Function
            End If

            ' Every collection below is read once from the source. Each target then reuses the
            ' same snapshot, apart from the transaction collections that a reduction reloads.
            Dim aoValues() As clFondsValue = clUebertragung.GetValues(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)

            Dim colSingleTransactions As clFondsTransactionCollection = clUebertragung.GetSingleTransactions(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.OnlyOpos)
            Dim colAggregTransactions = clUebertragung.GetAggregTransactions(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.TransferType.Key, oTransferOrFinalizeInteraction.Transition.Value)

            ' Depreciations are carried over only for unpaid transfer types; for all others an
            ' empty array is passed, so CreateTransferDepreciations gets nothing.
            Dim aoDepreciations() As clDepreciation = {}
            If oTransferOrFinalizeInteraction.TransferType.TransferPayType = clUebertragung.enTransferPayType.enNonPayed Then
                aoDepreciations = clUebertragung.GetDepreciations(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)
            End If

            ' Share transactions are taken up to the new DateVertragsEnde set above, in all
            ' balance modes.
            Dim aoShareTransactions = oTransferOrFinalizeInteraction.SourceContract.GetShareTransactions(Nothing, MakeDate(oTransferOrFinalizeInteraction.SourceContract.DateVertragsEnde, Nothing), Nothing, Date.MinValue, clContract.enBalanceModus.enAlle).ToArray()

            Dim aoProvs = GetProvs(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)

            Dim aoProvTransactions = GetProvTransactions(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)

            Dim aoPaymentPlanItems = GetPaymentPlanItems(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)

            Dim aoPaymentPlanValues = GetPaymentPlanValues(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract)

            ' Finalization creates one clUebertragung with no target contract, investment 0 and
            ' share 1.0. Values, transactions and share transactions are copied onto it;
            ' provisions, depreciations, events and payment plan items are not.
            If oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enFinalization Then
                ' Abwicklung
                Dim oFinalization As New clUebertragung(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.TransferType.Key, iTransaktionsset, MakeDate(oTransferOrFinalizeInteraction.Transition, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionResult, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionWithdrawal, Nothing), Nothing, 0D, 1.0)
                ' TransferDate is stamped with the current time just before the first save.
                oFinalization.TransferDate = Date.Now
                oFinalization.Save(Nothing, New clDataBlock.clSaveSession(oFinalization.Identifier, oTransferOrFinalizeInteraction.TransferCase))
                oae.UTs.Add(oFinalization)
                oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))

                ' Each sub-progress is sized by the number of items it will process, e.g. one step
                ' per fund value here.
                Using oPct_Finalization As clProgressCallback = oTransferOrFinalizeInteraction.Progress.SubProgress(1, _T("", Nothing))
                    oPct_Finalization.ProgressMax = aoValues.Length
                    oPct_Finalization.Start()
                    iCountOPs = iCountOPs + CreateTransferValues(oTransferOrFinalizeInteraction.DataBlock, oPct_Finalization, aoValues, oFinalization, oTransferOrFinalizeInteraction.SourceContract, Nothing)
                    oPct_Finalization.Done(True)
                End Using

                If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                    oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                    oTransferOrFinalizeInteraction.Progress.Done(True)
                    TransferOrFinalizeContract = False
                    Exit Function
                End If

                Using oPct_Finalization As clProgressCallback = oTransferOrFinalizeInteraction.Progress.SubProgress(1, _T("", Nothing))
                    oPct_Finalization.ProgressMax = colSingleTransactions.Count + colAggregTransactions.Count
                    oPct_Finalization.Start()
                    ' Passes 0.0 as the share argument, the same value the target loop passes for
                    ' its last target.
                    iCountOPs = iCountOPs + CreateTransferTransactions(oTransferOrFinalizeInteraction.DataBlock, oPct_Finalization, colSingleTransactions, colAggregTransactions, oFinalization, oTransferOrFinalizeInteraction.SourceContract, Nothing, 0.0)
                    oPct_Finalization.Done(True)
                End Using

                If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                    oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                    oTransferOrFinalizeInteraction.Progress.Done(True)
                    TransferOrFinalizeContract = False
                    Exit Function
                End If
                Using oPct_Finalization As clProgressCallback = oTransferOrFinalizeInteraction.Progress.SubProgress(1, _T("", Nothing))
                    oPct_Finalization.ProgressMax = aoShareTransactions.Length
                    oPct_Finalization.Start()
                    iCountOPs = iCountOPs + CreateTransferShareTransactions(oTransferOrFinalizeInteraction.DataBlock, oPct_Finalization, aoShareTransactions, oFinalization, oTransferOrFinalizeInteraction.SourceContract, Nothing)
                    oPct_Finalization.Done(True)
                End Using

                If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                    oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                    oTransferOrFinalizeInteraction.Progress.Done(True)
                    TransferOrFinalizeContract = False
                    Exit Function
                End If

                oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))
            Else

                ' Remaining purchase price = source Kaufpreis minus every manually priced target.
                ' For example, 10000 with target prices 3000 and 0 leaves 7000 to split by share.
                ' A Kaufpreis of 0 or less skips the subtraction.
                Dim dclNewPrice As Decimal = oTransferOrFinalizeInteraction.SourceContract.Kaufpreis
                If dclNewPrice > 0 Then
                    For Each oTarget In oTransferOrFinalizeInteraction.TransferTargets
                        If oTarget.Price > 0 Then
                            dclNewPrice -= oTarget.Price
                        End If
                    Next
                End If
                ' A second copy counts down as proportional prices are assigned, while dclNewPrice
                ' keeps the base for every share calculation.
                Dim dclNewPriceUpdate = dclNewPrice

                For i = 0 To oTransferOrFinalizeInteraction.TransferTargets.Count - 1

                    Dim oTarget = oTransferOrFinalizeInteraction.TransferTargets(i)

                    ' Each target gets its own customer lookup or creation before anything else is
                    ' written for it.
                    Dim oTargetCustomer = GetOrCreateTargetCustomer(oTransferOrFinalizeInteraction.DataBlock, oTarget, oTransferOrFinalizeInteraction.TransferCase)

                    ' Advances the main progress once per target, e.g. showing 2/3 for the second
                    ' of three targets.
                    oTransferOrFinalizeInteraction.Progress.Increment(1, _TF("Übertrage Vertrag zu Kunde {0} ({1}/{2})", oTargetCustomer.Key, i + 1, oTransferOrFinalizeInteraction.TransferTargets.Count))

                    Dim dclInvestition As Decimal = 0.0

                    Dim oTargetContract As clContract
                    Dim oTargetContractU As clUebertragung
                    ' A combination writes into the existing TargetContract from the interaction,
                    ' with the source's Verssumme as investment. No contract is created and
                    ' oTarget.TargetContract is left unchanged.
                    If oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enCombination Then
                        dclInvestition = MakeDecimal(oTransferOrFinalizeInteraction.SourceContract.Verssumme, Nothing)
                        oTargetContract = oTransferOrFinalizeInteraction.TargetContract
                    Else
                        ' Every other category creates a new contract for this target, with the
                        ' target's Amount as both investment and Verssumme.
                        dclInvestition = oTarget.Amount

                        oTargetContract = CreateTargetContract(oTransferOrFinalizeInteraction.DataBlock, oTargetCustomer, oTransferOrFinalizeInteraction.TransferType, MakeDate(oTransferOrFinalizeInteraction.Transition, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionResult, Nothing), MakeDate(oTransferOrFinalizeInteraction.TransitionWithdrawal, Nothing), oTarget, oTransferOrFinalizeInteraction.SourceContract.Owner, oTarget.BeNr, oTransferOrFinalizeInteraction.ShareType, oTransferOrFinalizeInteraction.CommercialRegisterEntry, oTransferOrFinalizeInteraction.SourceContract)
                        oTargetContract.Verssumme = oTarget.Amount
                        ' Fixed liability and votes are set only when positive, so a 0 keeps
                        ' whatever CreateTargetContract produced.
                        If oTarget.Liability > 0 Then
                            oTargetContract.FesteHaftung = oTarget.Liability
                        End If

                        If oTarget.Votes > 0 Then
                            oTargetContract.FesteStimmen = oTarget.Votes
                        End If

                        ' Reset to Nothing on every newly created target contract.
                        oTargetContract.VerkaufspreisNullable = Nothing

                        If oTarget.Price > 0 Then
                            ' Manuell gesetzter Verkaufspreis
                            oTargetContract.Kaufpreis = oTarget.Price
                        Else
                            ' Proportional price: round(remaining × share, 2), capped at what is
                            ' still unassigned, and the last target absorbs any rounding rest
                            ' above 0.001. Example: 100 across three unpriced targets with share
                            ' 1/3 each gives 33.33, 33.33, then 33.33 plus the leftover 0.01 =
                            ' 33.34. Paid types only.
                            If oTransferOrFinalizeInteraction.TransferType.TransferPayType <> 0 AndAlso dclNewPrice > 0 Then
                                ' Anteiliger Verkaufspreis
                                oTargetContract.Kaufpreis = RoundKfmDec(dclNewPrice * oTarget.Share, 2)
                                If oTargetContract.Kaufpreis > dclNewPriceUpdate Then oTargetContract.Kaufpreis = dclNewPriceUpdate
                                dclNewPriceUpdate -= oTargetContract.Kaufpreis
                                If i = oTransferOrFinalizeInteraction.TransferTargets.Count - 1 AndAlso CDbl(dclNewPriceUpdate) > 0.001 Then
                                    oTargetContract.Kaufpreis += dclNewPriceUpdate
                                End If
                            Else
                                ' Unpaid types, or no remaining price, leave the target contract
                                ' without a purchase price.
                                oTargetContract.KaufpreisNullable = Nothing
                            End If
                        End If

                        ' The contract is saved before the transfer record that refers to it is
                        ' created.
                        Call oTargetContract.Save(oTransferOrFinalizeInteraction.DataBlock, Nothing, New clDataBlock.clSaveSession(oTargetContract.Identifier, oTransferOrFinalizeInteraction.TransferCase))

                        ' Stores the new contract on the target entry, which is also what the
                        ' after-event arguments carry in their target array.
                        oTarget.TargetContract = oTargetContract
                    End If

                    ' Every target of one call carries the same transaction set number.
                    oTarget.TransactionSet = iTransaktionsset

                    ' May return an existing transfer record for these keys rather than a new one.
                    ' It receives the investment and share chosen above, and all three transition
                    ' dates must have values.
                    oTargetContractU = clUebertragung.GetOrCreateUebertragung(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.TransferType.Key, iTransaktionsset, oTransferOrFinalizeInteraction.Transition.Value, oTransferOrFinalizeInteraction.TransitionResult.Value, oTransferOrFinalizeInteraction.TransitionWithdrawal.Value, oTargetContract, dclInvestition, oTarget.Share)
                    ' Attaches the data block to the returned record before it is saved.
                    oTargetContractU.SetDataBlock(oTransferOrFinalizeInteraction.DataBlock)
                    oTargetContractU.TransferDate = Date.Now
                    oTargetContractU.Save(Nothing, New clDataBlock.clSaveSession(oTargetContractU.Identifier, oTransferOrFinalizeInteraction.TransferCase))

                    ' When the transfer record names a Vorgang, its UV row is loaded and documents
                    ' and properties are carried over to this record.
                    If IsNotEmpty(oTargetContractU.Vorgang) Then
                        With New clUebertragungsVorgang(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.DataBlock.QueryRow(New clRowIdentifier(oTargetContractU.Vorgang, xtbl.UV.Table), False))
                            .TransferDocumentsAndProperties(oTargetContractU, oTransferOrFinalizeInteraction.TransferCase, False)
                        End With
                    End If

                    Using oPct_Kfm As clProgressCallback = oTransferOrFinalizeInteraction.Progress.SubProgress(1, _T("", Nothing))


                        oPct_Kfm.ProgressMax = aoValues.Length
                        oPct_Kfm.Start()
                        iCountOPs = iCountOPs + CreateTransferValues(oTransferOrFinalizeInteraction.DataBlock, oPct_Kfm, aoValues, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract)
                        oPct_Kfm.Done(True)
                    End Using

                    If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                        oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                        oTransferOrFinalizeInteraction.Progress.Done(True)
                        TransferOrFinalizeContract = False
                        Exit Function
                    End If

                    ' Reduction runs in two passes. First the source is reduced with factor 1 -
                    ' share and no target contract, e.g. share 0.4 gives 0.6. Then the source
                    ' transactions are re-read, so the second pass, with the target contract and
                    ' share 0.0, works from the state the first pass left.
                    If oTransferOrFinalizeInteraction.TransferType.Category = clUebertragung.enTransferCategory.enReduction Then
                        ' Reduzierung
                        oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))
                        iCountOPs = iCountOPs + CreateReductionTransactions(oTransferOrFinalizeInteraction.DataBlock, colSingleTransactions, colAggregTransactions, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, Nothing, 1 - oTarget.Share)

                        colSingleTransactions = GetSingleTransactions(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.OnlyOpos)
                        colAggregTransactions = GetAggregTransactions(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.TransferType.Key, oTransferOrFinalizeInteraction.Transition.Value)
                        iCountOPs = iCountOPs + CreateReductionTransactions(oTransferOrFinalizeInteraction.DataBlock, colSingleTransactions, colAggregTransactions, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract, 0.0)
                    Else
                        ' Normal
                        oTransferOrFinalizeInteraction.Progress.ProgressMax += colSingleTransactions.Count + colAggregTransactions.Count \ 5
                        Using oPct As clProgressCallback = oTransferOrFinalizeInteraction.Progress.SubProgress(colSingleTransactions.Count + colAggregTransactions.Count \ 5, _T("", Nothing))
                            oPct.ProgressMax = colSingleTransactions.Count + colAggregTransactions.Count
                            oPct.Start()
                            ' The last target receives 0.0 and every other target its own share.
                            ' CreateTransferProv and CreateTransferPaymentPlan use the same rule.
                            iCountOPs = iCountOPs + CreateTransferTransactions(oTransferOrFinalizeInteraction.DataBlock, oPct, colSingleTransactions, colAggregTransactions, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract, If(i = oTransferOrFinalizeInteraction.TransferTargets.Count - 1, 0.0, oTarget.Share))
                            oPct.Done(True)
                        End Using
                    End If

                    If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                        oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                        oTransferOrFinalizeInteraction.Progress.Done(True)
                        TransferOrFinalizeContract = False
                        Exit Function
                    End If
                    Using oPct_Progress As clProgressCallback = oTransferOrFinalizeInteraction.Progress.SubProgress(1, _T("", Nothing))
                        oPct_Progress.ProgressMax = aoShareTransactions.Length
                        oPct_Progress.Start()
                        iCountOPs = iCountOPs + CreateTransferShareTransactions(oTransferOrFinalizeInteraction.DataBlock, oPct_Progress, aoShareTransactions, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract)
                        oPct_Progress.Done(True)
                    End Using

                    If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                        oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                        oTransferOrFinalizeInteraction.Progress.Done(True)
                        TransferOrFinalizeContract = False
                        Exit Function
                    End If

                    oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))
                    ' Provisions and their transactions are carried over with the same share rule
                    ' as the transactions above.
                    iCountOPs = iCountOPs + CreateTransferProv(oTransferOrFinalizeInteraction.DataBlock, aoProvs, aoProvTransactions, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract, If(i = oTransferOrFinalizeInteraction.TransferTargets.Count - 1, 0.0, oTarget.Share))
                    oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))

                    ' Receives the empty array for paid transfer types, so depreciations move only
                    ' for unpaid ones.
                    iCountOPs = iCountOPs + CreateTransferDepreciations(oTransferOrFinalizeInteraction.DataBlock, aoDepreciations, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract)

                    oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))

                    iCountOPs = iCountOPs + CreateTransferEventsAndProperties(oTransferOrFinalizeInteraction.DataBlock, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract)

                    oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))
                    ' A payment plan failure is logged here and rethrown. The outer Catch then
                    ' logs it again, reports it and rolls back.
                    Try
                        iCountOPs = iCountOPs + CreateTransferPaymentPlan(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.Progress, aoPaymentPlanItems, aoPaymentPlanValues, oTargetContractU, oTransferOrFinalizeInteraction.SourceContract, oTargetContract, If(i = oTransferOrFinalizeInteraction.TransferTargets.Count - 1, 0.0, oTarget.Share))
                    Catch ex As Exception
                        Call mdLogger.LogException("clUebertragung.TransferOrFinalizeContract", ex)
                        Throw
                    End Try

                    ' The optional bank account step and IncrementQuick each take one progress
                    ' step, so the step count is the same either way.
                    If oTarget.CreatePayoutBankAccountUsagesForOneActiveBankAccount Then
                        oTransferOrFinalizeInteraction.Progress.Increment(1, _T("", Nothing))
                        CreatePayOutBankAccountUsagesForOneActiveBankAccount(oTransferOrFinalizeInteraction.DataBlock, oTargetContractU, oTargetContract)
                    Else
                        oTransferOrFinalizeInteraction.Progress.IncrementQuick(1)
                    End If

                    ' Collected for the after-event, which is raised only after commit.
                    oae.TargetContracts.Add(oTargetContract)
                    oae.UTs.Add(oTargetContractU)

                Next

            End If

            ' Unallocated shares are spread over all transfer records created in this call, except
            ' for reductions and finalizations.
            If oTransferOrFinalizeInteraction.TransferType.Category <> clUebertragung.enTransferCategory.enReduction AndAlso oTransferOrFinalizeInteraction.TransferType.Category <> clUebertragung.enTransferCategory.enFinalization Then
                AllocateRestOfShares(oTransferOrFinalizeInteraction.DataBlock, aoShareTransactions, oae.UTs.ToArray)
            End If
            ' Runs for every category, after all targets, so payment plan values are marked only
            ' once all copies exist.
            SetPaymentPlanTransferred(oTransferOrFinalizeInteraction.DataBlock, aoPaymentPlanValues)

            ' The source, with its new status, dates and prices, is saved last, inside the same
            ' transaction as the target data.
            oTransferOrFinalizeInteraction.SourceContract.Save(oTransferOrFinalizeInteraction.DataBlock, Nothing, New clDataBlock.clSaveSession(oTransferOrFinalizeInteraction.SourceContract.Identifier, oTransferOrFinalizeInteraction.TransferCase))

            ' Type code 16 is recorded only when this call drew the set number itself; with a
            ' combined transaction the set is not stored here.
            If Not oTransferOrFinalizeInteraction.CombinedTransaction.HasValue OrElse oTransferOrFinalizeInteraction.CombinedTransaction.Value = 0 Then
                mdFondsTransactions.StoreTransactionSet_Internal(oTransferOrFinalizeInteraction.DataBlock, iTransaktionsset, 16, oTransferOrFinalizeInteraction.SourceContract.Owner, iCountOPs, 0.0, Nothing, Nothing, Nothing, Nothing)
            End If

            ' Open items are updated again after the source save and before the final cancel
            ' check.
            Call clOpos.UpdateOPs(oTransferOrFinalizeInteraction.DataBlock, oTransferOrFinalizeInteraction.SourceContract, oTransferOrFinalizeInteraction.Progress)

            If oTransferOrFinalizeInteraction.Progress.UserTerminated Then
                oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
                oTransferOrFinalizeInteraction.Progress.Done(True)
                TransferOrFinalizeContract = False
                Exit Function
            Else
                ' The only commit, and the only path that continues toward returning True.
                oTransferOrFinalizeInteraction.DataBlock.ExecLayer.CommitTrans(oSqlT)
            End If

            ' The after-event runs after commit, so a handler failure cannot undo the transfer.
            ' The stack trace is shown to the user without awaiting the dialog, and the method
            ' still returns True.
            Try
                DataChangeEventMgr.eAgenturEvent(oTransferOrFinalizeInteraction.DataBlock, clDataChangeEventMgr.enAction.enAfterTransferOrFinalizeContract, oae)
            Catch ex As Exception
                oTransferOrFinalizeInteraction.Progress.ShowUserActionAsync(New clUserInteraction() With {
                                                                                        .Parts = {New clUserInteraction.clPart("error") With {.Title = _T("", Nothing),
                                                                                                .Message = _T("", Nothing),
                                                                                                .PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly,
                                                                                                .Details = ex.StackTrace}},
                                                                                        .Style = New clUserInteraction.clStyle() With {.Icon = "error"}})
            End Try

            TransferOrFinalizeContract = True

        Catch ex As Exception
            ' Logs the exception, records it and an error on Progress, and rolls back, so any
            ' failure inside the Try returns False.
            Call mdLogger.LogException("clUebertragung.TransferOrFinalizeContract", ex)
            oTransferOrFinalizeInteraction.Progress.AddException(ex)
            oTransferOrFinalizeInteraction.Progress.AddError(_T("", Nothing))
            oTransferOrFinalizeInteraction.DataBlock.ExecLayer.RollbackTrans(oSqlT)
            TransferOrFinalizeContract = False
        End Try

    End Function

End Class
