' These transfer helpers copy a contract's fund values, bookings, provisions and depreciations
' onto a target contract, and each one returns how many records it created. Fund values and
' bookings each get a transfer rule, have their amounts reduced to a share, and are then passed to
' rule-specific creators. Provisions get their matching bookings filtered out and are handed to
' CreateTransferSingleProv. The helpers share class-level state: soTargetOposCache,
' soTransferedValues, soTransferTransactionTypes and soMissingTransferTransactionTypes.
' CreateTransferTransactions fills the booking-type dictionary before its loops and clears it only
' when it finishes without cancellation.
Imports eAgentur
Imports System.Reflection.Emit
Imports System.Transactions
Imports garveLin.Net.Tools
Imports iTextSharp.text.pdf
Imports Microsoft.Extensions.Logging
Imports Nethereum
Imports Newtonsoft.Json

Namespace Global.eAgentur

    Partial Public Class clUebertragung
        Inherits clRowObjectsBase


        ''' <summary>
        ''' Returns the key of the open item belonging to a booking and caches it in
        ''' soTargetOposCache, so each item is created and saved once while the cache lives. The
        ''' item is built from the account type if that is an open-item type, otherwise from the
        ''' contra account type. If neither is an open-item type, Nothing is returned and nothing is
        ''' cached.
        ''' </summary>
        Private Shared Function GetTargetOposID(oDataBlock As clDataBlock, oBD As clFondsTransaction_new) As String
            ' Cache key joins owner, contract number and open-item id, e.g. owner "A", contract
            ' "123", id "7" gives "A_123_7".
            Dim sKey As String = oBD.Owner & "_" & oBD.VertragsNr & "_" & oBD.OposID
            Dim oOP As clOpos
            If soTargetOposCache.ContainsKey(sKey) Then
                oOP = soTargetOposCache(sKey)
            Else
                If oBD.AccountType.OPOS Then
                    oOP = clOpos.Factory(oDataBlock, oBD, oBD.AccountType)
                Else
                    If oBD.ContraAccountType.OPOS Then
                        oOP = clOpos.Factory(oDataBlock, oBD, oBD.ContraAccountType)
                    Else
                        Return Nothing
                    End If
                End If

                oOP.Save(oDataBlock)
                soTargetOposCache.Add(sKey, oOP)
            End If

            Return oOP.Key
        End Function

        ''' <summary>
        ''' Values without a value transfer rule are skipped, and so is every value when the
        ''' transfer has no Quote. Otherwise the booked sum is cut to the quote share and passed to
        ''' CreateTransferFondsValue. Created rows are counted and appended to soTransferedValues
        ''' under the source identifier. A Nothing array returns 0.
        ''' </summary>
        Private Shared Function CreateTransferValues(oDataBlock As clDataBlock, oProgress As clProgressCallback, arrValues As clFondsValue(), out As clUebertragung, oContract As clContract, Optional oTargetContract As clContract = Nothing) As Integer
            Dim iTransferedValues As Integer = 0

            If Not arrValues Is Nothing Then

                For Each oBW In arrValues
                    ' Progress advances once per value, before any skip, so the bar matches the
                    ' array length.
                    oProgress.IncrementQuick(1)

                    Dim oRule As clFondsTransactionRule = GetValueTransRule(oDataBlock, out.Typ, oBW.WertArt, oBW.Owner)
                    Dim decBuchungsSumme As Decimal = oBW.BuchungsSumme

                    If Not oRule Is Nothing Then
                        ' Without a Quote no share can be computed, so nothing is transferred even
                        ' when a rule exists.
                        If out.Quote.HasValue Then
                            decBuchungsSumme = GetShareOfFondsValue(oBW.Identifier.SerializeWithUnderscores, decBuchungsSumme, out.Quote.Value)

                            Dim newValues As IEnumerable(Of clRowData) = CreateTransferFondsValue(oDataBlock, oBW, decBuchungsSumme, out, oRule, oTargetContract)

                            If Not newValues Is Nothing Then
                                iTransferedValues += newValues.Count()
                                ' A source value can collect rows from several calls, so an
                                ' existing list is extended rather than replaced.
                                If Not soTransferedValues.ContainsKey(oBW.Identifier) Then
                                    soTransferedValues.Add(oBW.Identifier, New List(Of clRowData))
                                End If
                                soTransferedValues(oBW.Identifier).AddRange(newValues)
                            End If
                        End If
                    End If

                    If oProgress.UserTerminated Then
                        Exit For
                    End If

                Next

            End If

            Return iTransferedValues

        End Function


        ''' <summary>
        ''' Transfers single bookings first and aggregated bookings second, summing the counts
        ''' returned by CreateTransferTransactionsForRule. When oTargetContract is Nothing,
        ''' bOhneShare is True and amounts are passed on unscaled by nShare. After the loops it
        ''' refreshes the target's open items and reports booking types that rules referenced but
        ''' that could not be found.
        ''' </summary>
        Private Shared Function CreateTransferTransactions(
                oDataBlock As clDataBlock,
                oProgress As clProgressCallback,
                ByVal arrSingleBDs As clFondsTransactionCollection,
                ByVal arrAggregBDs As clFondsTransactionCollection,
                oUT As clUebertragung,
                oContract As clContract,
                Optional oTargetContract As clContract = Nothing,
                Optional nShare As Double = 0) As Integer

            Dim iTransferedTrans As Integer = 0
            Dim iProgress As Integer = 0
            Dim bOhneShare As Boolean = oTargetContract Is Nothing

            'Buchungsschlüssel einlesen
            Dim sqlQ = New clSQLQueryNew(xtbl.BT.Table, enSqlFlags.None)
            ' Restricts the booking types read to those of the source contract's owner.
            sqlQ.Where.AddSimplePart("61999", oContract.Owner)

            For Each oBT As clFondsTransactionType In sqlQ.GetRows(oDataBlock, Function(oDB, oRD) New clFondsTransactionType(oDB, oRD))
                soTransferTransactionTypes.Add(oBT.Identifier, oBT)
            Next

            'Variable anlegen, um fehlende Buchungsschlüssel zu sammeln (für die es Regeln gibt)
            soMissingTransferTransactionTypes = New List(Of clRowIdentifier)

            'Einzel-Buchungen restpaarungssicher übertragen
            For Each oBD As clFondsTransaction_new In arrSingleBDs
                'Fortschritt um 20% erhöhen
                iProgress += 1
                ' Progress advances one step on every fifth booking, e.g. 12 bookings move it at 5
                ' and 10. The counter carries on into the aggregated loop.
                If iProgress Mod 5 = 0 Then
                    oProgress.Increment(1, _TF("({0}/{1})", iProgress, oProgress.ProgressMax))
                End If

                ' Rules are looked up separately for the debit account and the contra account.
                ' Either may be Nothing, and each one found produces its own entries below.
                Dim oRuleSoll As clFondsTransactionRule = GetTransRule(oDataBlock, oUT.Typ, oBD.Account, oBD.Owner, Nothing)
                Dim oRuleHaben As clFondsTransactionRule = GetTransRule(oDataBlock, oUT.Typ, oBD.ContraAccount, oBD.Owner, Nothing)

                'offene Posten ausschließen (Konto u. GgKto sind OP nach altem Schema
                If Not oRuleSoll Is Nothing OrElse Not oRuleHaben Is Nothing Then
                    ' A booking with a rule and an open-item id is skipped when its open item
                    ' still has more than 0.00001 unpaid and its debit booking has TransactionSet
                    ' above 0. Fully settled items and bookings without an open-item id are
                    ' transferred normally.
                    If IsNotEmpty(oBD.OposID) Then
                        If Not oBD.GetOposType(oDataBlock) Is Nothing OrElse Not oBD.GetOposCompensationType(oDataBlock) Is Nothing Then
                            Dim riOp As clRowIdentifier = New clRowIdentifier(oBD.OposID, oBD.Owner, xtbl.OP.Table)
                            Try
                                Dim oOp As New clOposTransaction(oDataBlock, riOp)
                                If IsNotEmpty(oOp.SollBuchungsID) Then
                                    If CDbl(Math.Abs(oOp.SummeOffen)) > 0.00001 Then
                                        'noch nicht ausgebucht
                                        If oOp.SollBuchung Is Nothing Then
                                            ' The debit booking is loaded on demand when the open
                                            ' item did not already carry it.
                                            oOp.SollBuchung = New clSollTransaction(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(oOp.SollBuchungsID, oOp.Owner, xtbl.SB.Table), False))
                                        End If
                                        If oOp.SollBuchung.TransactionSet > 0 Then
                                            Continue For
                                        End If
                                    End If
                                End If
                            Catch exACCNM As clFondsTransactionAccountsAreNoOposTypesException
                                ' The booking is not skipped after this warning; processing
                                ' continues with the amount calculation.
                                Trace(LogLevel.Warning, _TF("Konto u. GgKto der Quellbuchung ({0}) des offenen Postens ({1}) ist kein OP-Konto.", exACCNM.FondsTransaction?.Serialize(), riOp.Serialize()))
                            End Try
                        Else
                            ' Neither account is an open-item or compensation type, so the
                            ' open-item check is bypassed and only a warning is logged.
                            Trace(LogLevel.Warning, _TF("Konto u. GgKto der OP-Buchung ({0}) ist kein OP-Konto und auch kein OP-Ausgleichskonto.", oBD.Identifier.Serialize()))
                        End If
                    End If
                End If

                ' Amounts are negated, e.g. a booking value of 100 gives decSoll -100. A missing
                ' foreign value counts as 0.
                Dim decSoll As Decimal = -oBD.Value
                Dim decSollZeitwert As Decimal = If(oBD.ForeignValue Is Nothing, 0, -oBD.ForeignValue)

                If Not bOhneShare Then
                    If Not oRuleSoll Is Nothing OrElse Not oRuleHaben Is Nothing Then
                        ' Scaling happens only when a target exists and at least one rule was
                        ' found; the booking identifier key is passed along with the amount.
                        decSoll = GetShareOfTransaction(oBD.Identifier.Key, decSoll, nShare)
                        decSollZeitwert = GetShareOfTransaction(oBD.Identifier.Key, decSollZeitwert, nShare, True)
                    End If
                End If

                'Buchungssatz, der nur Soll bebeinhaltet
                If Math.Abs(decSoll) >= 0.01 Then
                    ' Amounts under one cent after scaling are dropped entirely, on both sides.
                    If Not oRuleSoll Is Nothing Then
                        ' Bookings that CanAggregate accepts for this rule are not created
                        ' individually here.
                        If Not CanAggregate(oDataBlock, oBD, oRuleSoll, oUT.VertragsUebergang) Then
                            iTransferedTrans += CreateTransferTransactionsForRule(oDataBlock, oBD, oUT, oTargetContract, oRuleSoll, decSoll, decSollZeitwert)
                        End If
                    End If

                    If Not oRuleHaben Is Nothing Then
                        If Not CanAggregate(oDataBlock, oBD, oRuleHaben, oUT.VertragsUebergang) Then
                            ' The contra side gets the mirrored sign, e.g. decSoll -100 creates
                            ' +100 under the credit rule.
                            iTransferedTrans += CreateTransferTransactionsForRule(oDataBlock, oBD, oUT, oTargetContract, oRuleHaben, -decSoll, decSollZeitwert * (-1))
                        End If
                    End If

                    If oProgress.UserTerminated Then Exit For
                End If
            Next

            'aggregierte BDs übertragen

            For Each oBD As clFondsTransaction_new In arrAggregBDs
                'Fortschritt um 20% erhöhen
                iProgress += 1
                If iProgress Mod 5 = 0 Then
                    oProgress.Increment(1, _TF("({0}/{1})", iProgress + 1, oProgress.ProgressMax))
                End If

                ' Aggregated bookings look up their rule by the contract owner rather than the
                ' booking owner, and pass 0 as the foreign value.
                Dim oRule As clFondsTransactionRule = GetTransRule(oDataBlock, oUT.Typ, oBD.Account, oContract.Owner, Nothing)
                Dim decValue As Decimal = -oBD.Value
                If Not bOhneShare Then
                    ' The share key is currency plus account, e.g. "EUR" and "1200" give
                    ' "EUR1200".
                    decValue = GetShareOfTransaction(oBD.Currency & oBD.Account, decValue, nShare)
                End If

                If Math.Abs(decValue) >= 0.01 Then
                    iTransferedTrans += CreateTransferTransactionsForRule(oDataBlock, oBD, oUT, oTargetContract, oRule, decValue, 0)

                    If oProgress.UserTerminated Then Exit For
                End If
            Next

            ' On cancellation the count so far is returned. Open items are not refreshed, the
            ' booking-type dictionary is not cleared and missing types are not reported.
            If oProgress.UserTerminated Then
                Return iTransferedTrans
            Else
                oProgress.Increment(1, _T("Aktualisiere offene Posten vom Zielvertrag"))
            End If

            If Not oTargetContract Is Nothing Then
                ' Recomputes the target contract's open items after all bookings for it have been
                ' written.
                clOpos.UpdateOPs(oDataBlock, oTargetContract, oProgress)
            End If

            soTransferTransactionTypes.Clear()

            'Konfigurationsfehler (Buchungsschlüssl vom falschen Buchungskreis) anzeigen
            If soMissingTransferTransactionTypes.Distinct.Any() Then
                ' Booking types missing for existing rules are reported once per call. The list
                ' count chooses singular or plural wording, the keys are listed without
                ' duplicates, and the target contract's owner is named.
                Dim sTitle As String = _T("Konfigurations-Fehler")
                Dim sMsg As String = _TF("Konfigurations-Fehler bei den Übertragungsregeln für Buchungsdaten")
                Dim sDetails As String = String.Empty

                If soMissingTransferTransactionTypes.Count = 1 Then
                    sDetails = _TF("Für den Buchungsschlüssel {0} vom Buchhaltungsmandanten {1} sind Übertragungsregeln vorhanden, für die der Buchungsschlüsseldatensatz fehlt. Diese Regeln wurden nicht angewandt. Bitte überprüfen sie die Konfiguration der Übertragungsregeln.",
                           String.Join(",", soMissingTransferTransactionTypes.Distinct.Select(Function(riBT) riBT.Key).ToArray),
                           oTargetContract.Owner)
                Else
                    sDetails = _TF("Für die Buchungsschlüssel {0} vom Buchhaltungsmandanten {1} sind Übertragungsregeln vorhanden, für die der Buchungsschlüsseldatensatz fehlt. Diese Regeln wurden nicht angewandt. Bitte überprüfen sie die Konfiguration der Übertragungsregeln.",
                           String.Join(",", soMissingTransferTransactionTypes.Distinct.Select(Function(riBT) riBT.Key).ToArray),
                           oTargetContract.Owner)
                End If

                If Not (oProgress Is Nothing) Then
                    Dim oUIPart = New clUserInteraction.clPart("config_transerrule_error") With {
                        .Title = sTitle,
                        .Message = sMsg,
                        .Details = sDetails
                    }

                    ' Waiting on Result blocks this thread until the user has answered the
                    ' warning.
                    Dim _res = oProgress.ShowUserActionAsync(New clUserInteraction With {
                        .Parts = {oUIPart},
                        .Style = New clUserInteraction.clStyle With {
                            .Icon = "warn"
                        }
                    }).Result
                Else
                    ' Without a progress callback the warning is shown in a task dialog instead.
                    ShowInfo(Nothing, sTitle, sMsg, sDetails, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                End If
            End If

            Return iTransferedTrans
        End Function

        ''' <summary>
        ''' Runs only when a target contract is given. For each provision with a rule for its type,
        ''' the pay value is scaled by nShare and the bookings whose field 34630 equals the
        ''' provision key are collected. These are passed to CreateTransferSingleProv, and the
        ''' returned rows are counted: one provision copy plus two rows per matching booking.
        ''' </summary>
        Private Shared Function CreateTransferProv(oDataBlock As clDataBlock, arrProvs As clProvision(), arrProvTransactions As clRowData(), oUT As clUebertragung, oContract As clContract, Optional oTargetContract As clContract = Nothing, Optional nShare As Double = 0) As Integer
            Dim iTransferedTrans As Integer = 0

            If Not oTargetContract Is Nothing Then
                For Each oProv In arrProvs
                    Dim oRule As clFondsTransactionRule = GetProvTransRule(oDataBlock, oUT.Typ, oProv.ProvType, oContract.Owner)

                    If Not oRule Is Nothing Then

                        Dim decValue As Decimal = CDec(oProv.PayValue)
                        decValue = GetShareOfProv(oProv.GetRow.Key, decValue, nShare)

                        Dim rdProvTrans As New List(Of clRowData)

                        ' Each provision scans the whole booking array, so the work grows with
                        ' provisions times bookings.
                        For Each rd As clRowData In arrProvTransactions
                            If rd.FieldData("34630", Nothing).ValueString.Equals(oProv.GetRow.Key) Then
                                rdProvTrans.Add(rd)
                            End If
                        Next

                        iTransferedTrans += CreateTransferSingleProv(oDataBlock, oProv, decValue, rdProvTrans.ToArray, oUT, oContract, nShare, oTargetContract).Count()

                    End If

                Next
            End If

            Return iTransferedTrans
        End Function

        ''' <summary>
        ''' Deactivates the source provision with Go False and saves it. A copy is then saved under
        ''' a new counter key, assigned to the target contract, linked back through 30630 and given
        ''' nValue. Each booking matching the source provision key produces two clones: one with the
        ''' negated, shared amount that stays with the original references, and one with the
        ''' opposite sign moved to the target contract, owner and new provision. The return value
        ''' lists every saved row.
        ''' </summary>
        Friend Shared Function CreateTransferSingleProv(oDataBlock As clDataBlock,
                                            oProv As clProvision,
                                             nValue As Decimal,
                                             arrProvTransactions As clRowData(),
                                              oUT As clUebertragung,
                                              oContract As clContract,
                                              nShare As Double,
                                              Optional oTargetContract As clContract = Nothing) As IEnumerable(Of clRowData)

            Dim lsTransferedRDs As New List(Of clRowData)

            If Not oTargetContract Is Nothing Then
                oProv.Go = False
                oProv.Save(True)

                Dim rdProv As clRowData = oProv.GetRow.CloneForAddNew(xtbl.PV.Table.GetCounterValue(oDataBlock))
                rdProv.SetFieldData("30620", oTargetContract.Key)
                rdProv.SetFieldData("30630", oProv.GetRow.Key)
                rdProv.SetFieldData("30009", True)
                rdProv.SetFieldData("30007", nValue)

                rdProv.Save(oDataBlock)
                lsTransferedRDs.Add(rdProv)

                For Each oPB In arrProvTransactions
                    ' Matching is repeated here, so callers may pass bookings belonging to other
                    ' provisions.
                    If oPB.FieldData("34630", Nothing).ValueString.Equals(oProv.GetRow.Key) Then

                        ' If the share leaves the amount unchanged, a booking of 50 yields a
                        ' source clone of -50, offsetting the original, and a target clone of +50.
                        Dim provValue As Double = -oPB.FieldData("34800", Nothing).ValueDouble
                        provValue = GetShareOfProvTransaction(oPB.Key, provValue, nShare)

                        Dim rdNewProvTransact As clRowData = oPB.CloneForAddNew(xtbl.PB.Table.GetCounterValue(oDataBlock))
                        rdNewProvTransact.SetFieldData("34800", provValue)
                        ' Both clones record the original booking key in 34634.
                        rdNewProvTransact.SetFieldData("34634", oPB.Key)
                        rdNewProvTransact.Save(oDataBlock)
                        lsTransferedRDs.Add(rdNewProvTransact)

                        Dim rdGegenKonto As clRowData = oPB.CloneForAddNew(xtbl.PB.Table.GetCounterValue(oDataBlock))
                        rdGegenKonto.SetFieldData("34800", -provValue)
                        rdGegenKonto.SetFieldData("34620", oTargetContract.Key)
                        rdGegenKonto.SetFieldData("34720", oTargetContract.Owner)
                        rdGegenKonto.SetFieldData("34630", rdProv.Key)
                        rdGegenKonto.SetFieldData("34634", oPB.Key)
                        rdGegenKonto.Save(oDataBlock)
                        lsTransferedRDs.Add(rdGegenKonto)

                    End If
                Next

            End If

            Return lsTransferedRDs
        End Function

        ''' <summary>
        ''' Collects all writes in one bulk and saves it once. The returned count is whatever that
        ''' save reports, which also covers the updated source depreciations. Copies are made only
        ''' when there is both a target contract and a Quote. Every source depreciation, however,
        ''' gets its end set to the source contract's end date.
        ''' </summary>
        Private Shared Function CreateTransferDepreciations(oDataBlock As clDataBlock, arrDepreciations As clDepreciation(), oUt As clUebertragung, oContract As clContract, Optional oTargetContract As clContract = Nothing) As Integer
            Dim iTransferedTrans As Integer = 0
            If Not arrDepreciations Is Nothing Then
                Dim oBulk = New clRowObjectsBulk
                For Each oDepr In arrDepreciations
                    If Not oTargetContract Is Nothing Then
                        If Not oUt.Quote Is Nothing Then
                            'Eine Abschreibung mit einem neuen Kaufdatum innerhalb des bestehenden AfA-Zeitraums
                            Dim rdNewDepr = oDepr.Row.CloneForAddNew(xtbl.AN.Table.GetCounterValue(oDataBlock))
                            ' The copy is moved to the target contract; 6N803 takes the target's
                            ' start date and 6N804 is cleared.
                            rdNewDepr.SetFieldData("6N620", oTargetContract.Key)
                            rdNewDepr.SetFieldData("6N803", oTargetContract.DateVertragsBeginn)
                            rdNewDepr.SetFieldData("6N804", Nothing)


                            'Der Beginn wird auf Vertragsbeginn des neuen Vertrags gesetzt, falls kein Datum vorhanden ist oder das Datum invalid ist
                            If Not mdDate.IsValidDate(CDate(rdNewDepr.FieldData("6N805").Value)) Then
                                ' Used when the copy's 6N805 is not a valid date. The start then
                                ' comes from the source's AfABeginn, and 6N806 is set to the
                                ' source contract's end date.
                                rdNewDepr.SetFieldData("6N805", oDepr.AfABeginn)
                                rdNewDepr.SetFieldData("6N806", oContract.DateVertragsEnde)
                            End If

                            ' Both amounts are the basis scaled by the quote, e.g. a basis of 1000
                            ' with a quote of 0.25 gives 250.
                            rdNewDepr.SetFieldData("6N808", oDepr.Basis * oUt.Quote)
                            rdNewDepr.SetFieldData("6N807", oDepr.Basis * oUt.Quote)

                            Dim sNotiz As String = rdNewDepr.FieldData("6N802").ValueString

                            ' An existing note is kept and separated from the appended transfer
                            ' text by a dashed line.
                            If IsNotEmpty(sNotiz) Then
                                sNotiz += vbCrLf & vbCrLf & "-----------------------------------" & vbCrLf & vbCrLf
                            End If

                            sNotiz += _TF("Übertragene Abschreibung (UT_ID: {0})", oUt.Key)

                            rdNewDepr.SetFieldData("6N802", sNotiz)

                            rdNewDepr.SaveBulk(oBulk)
                        End If
                    End If

                    ' Each source depreciation ends at the source contract's end date, whether or
                    ' not a copy was made.
                    oDepr.AfAEnde = CDate(oContract.DateVertragsEnde)
                    oDepr.SaveBulk(oBulk)
                Next

                ' New copies and updated originals are written together in one bulk save.
                iTransferedTrans = oBulk.Save(oDataBlock, Nothing, Nothing, True).Count

            End If

            Return iTransferedTrans
        End Function

    End Class
End Namespace
