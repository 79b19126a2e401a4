' Reverses a contract transfer. RevokeContracts_int first deletes the booking transactions linked
' to the source contract. It then handles either the single finalization record, when there are no
' target contracts, or each target contract in turn: it calls the helpers in a fixed order,
' removes the transfer link row and, when nothing blocked it, deletes the target contract. Keys of
' target contracts that could not be cleared go into one HashSet, which the helpers share and
' which later drives the open-item updates, the cancellations and the after-event.
' DeleteTargetContractPropertyAndEvents moves rows tied to one transfer record to a sibling
' record, or deletes them, saving in batches.
Option Strict On
Imports MimeKit
Imports mimevel.common.Exceptions

Partial Public Class clUebertragung
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Returns True on every path that finishes, because failures are reported by throwing
    ''' MimevelException or are logged and recorded in BlockingVTs. The interaction must carry a
    ''' source contract and a non-null TargetContracts list, and an empty list selects the
    ''' finalization branch.
    ''' </summary>
    Private Shared Function RevokeContracts_int(ByVal oRevokeTransferInteraction As clRevokeTransferInteraction) As Boolean
        ' Progress steps reserved per target contract, so three targets give a ProgressMax of 30
        ' and no targets give 0.
        Const PROG_MAX As Integer = 10
        Dim PropData As clRowData.clFieldData

        oRevokeTransferInteraction.Progress.ProgressMax = oRevokeTransferInteraction.TargetContracts.Count * PROG_MAX

        ' The after-event takes its AdditionalData from these args, not from the interaction, so
        ' both events share the same object.
        Dim BeforeRevokeTransferContractArgs As New clBeforeRevokeTransferContractArgs(oRevokeTransferInteraction.SourceContract,
                                                                                       oRevokeTransferInteraction.TargetContracts.ToArray,
                                                                                       oRevokeTransferInteraction.RevokeCase,
                                                                                       oRevokeTransferInteraction.AdditionalData,
                                                                                       oRevokeTransferInteraction.Progress)
        ' Raised before anything is deleted, so handlers still see the complete transfer data.
        DataChangeEventMgr.eAgenturEvent(oRevokeTransferInteraction.DataBlock,
                                         clDataChangeEventMgr.enAction.enBeforeRevokeTransferContract,
                                         New Object() {BeforeRevokeTransferContractArgs})

        'target-contracts
        Dim BeteiligungsVerknuepfungen As DataTable = GetDataSource(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract, False, "DISTINCT UT_Transaction", Nothing, "UT_Transaction")
        ' Target contract keys that must survive the revoke. The helpers and the failed deletions
        ' below add keys to it. A target in this set is never deleted, gets its open items updated
        ' and is cancelled at the end.
        Dim BlockingVTs As New HashSet(Of String)
        Dim ActionList As New List(Of clRowIdentifier)
        ' Each distinct UT_Transaction of the source contract names one booking transaction set,
        ' looked up by that number and the source owner.
        For Each DR As DataRow In BeteiligungsVerknuepfungen.Rows
            ' The query selects only the transaction column, so column 0 holds the transaction
            ' number.
            Dim Transaction = mdTypes.MakeInt(DR(0))
            Dim TRx = clFondsTransactionSet.GetTransactionSet(oRevokeTransferInteraction.DataBlock, Transaction, oRevokeTransferInteraction.SourceContract.Owner)

            LogProgress(_TF("Übertragungs-Buchungen (Transaktion {0}) löschen", Transaction), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)


            'Wenn die TRx nicht mehr da ist (z.B.: Bruch in der Buchhaltung), dann ist es kein Fehler.
            If (TRx Is Nothing) Then
                LogProgress(_TF("Hinweis: Buchungs-Transaktion {0} nicht vorhanden!", Transaction), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
            Else
                ' A failed delete throws and aborts the whole revoke, before any target contract
                ' has been touched.
                If (Not TRx.DeleteTransactionSet(Nothing, Nothing)) Then Throw New MimevelException(_TF("Löschung von Transaktion {0} fehlgeschlagen", Transaction))
            End If
        Next

        ' With no target contracts the transfer is a finalization, and exactly one transfer record
        ' must exist. Zero or several records throw before anything else is changed.
        If (oRevokeTransferInteraction.TargetContracts.Count = 0) Then
            Dim Uebertragungen = GetUebertragungen(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract.Identifier, False, True)

            If (Uebertragungen.Count <> 1) Then
                Throw New MimevelException(_T("Wenn es keine Zielverträge gibt, darf nur ein UT-Datensatz existierten (Beendigung). Überprüfen Sie Ihren Datenbestand", Nothing))
            End If

            For Each UT In Uebertragungen
                Dim TransferType As New clTransferType(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.DataBlock.QueryRow(New clRowIdentifier(UT.Typ, xtbl.UA.Table), False))
                ' Only a finalization-category record without a target contract number is removed.
                ' Any other category leaves the record untouched.
                If TransferType.Category = enTransferCategory.enFinalization AndAlso
                    IsEmpty(UT.ZielVertragsNr) Then
                    ' If the link row cannot be deleted, it is kept but its TransferDate is
                    ' cleared and saved under the revoke case, so it no longer counts as carried
                    ' out.
                    If oRevokeTransferInteraction.DataBlock.DataEngine.DeleteRecord(oRevokeTransferInteraction.DataBlock, UT.Row, Nothing, Nothing, Nothing) <> clDataEngine.enDataChangeResult.enDataChangeOK Then
                        LogProgress(_TF("Fehler: Übertragungs-Verknüpfung zur Beendigung vom Vertrag {0} konnte nicht gelöscht werden!", oRevokeTransferInteraction.SourceContract.Key), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                        UT.TransferDate = Nothing
                        UT.Save(Nothing, New clDataBlock.clSaveSession(UT.Identifier, oRevokeTransferInteraction.RevokeCase))
                    End If
                End If
            Next
        Else
            ' For each target the steps run in this order: bookings, booking check, WVs, transfer
            ' properties and events, transferred properties, event check, depreciations,
            ' provisions, payment plan, value check, then the link row and the contract itself.
            For Each TargetContract In oRevokeTransferInteraction.TargetContracts
                LogProgress(vbNewLine & _TF("Übertragung auf Vertrag '{0}' rückgängig machen:", TargetContract.Key), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

                ' The transfer record is found from the source key, the target key and the source
                ' owner, and every later step of this target works on it.
                Dim UT = GetUT(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract.Key, TargetContract.Key, oRevokeTransferInteraction.SourceContract.Owner)

                ' Receives BlockingVTs, so remaining bookings can mark this target as not
                ' deletable.
                DeleteDurchbuchungen(oRevokeTransferInteraction.DataBlock, UT, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, BlockingVTs)

                ' Each CheckBlockingVTs call gets a filter template with two placeholders and a
                ' display label, and can add the target's key to the shared set.
                CheckBlockingVTs(oRevokeTransferInteraction.DataBlock, UT, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, BlockingVTs, "60999,{0}&60620,{1}", _T("Weitere Buchungen", Nothing))

                DeleteWVs(oRevokeTransferInteraction.DataBlock, UT, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, BlockingVTs)

                DeleteTargetContractPropertyAndEvents(oRevokeTransferInteraction.DataBlock, UT, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

                RevokeTransferedPropertiesAndEvents(oRevokeTransferInteraction.DataBlock, UT, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

                'Ereignisse der Übertragung, die in den Ziel-Vertrag übertragen wurden (nicht aus dem Bestand)
                If (Settings.DBProps.UseCentralEvents.Value) Then
                    ' The event check uses different field codes depending on UseCentralEvents,
                    ' the same switch that DeleteTargetContractPropertyAndEvents uses to choose
                    ' the event tables.
                    CheckBlockingVTs(oRevokeTransferInteraction.DataBlock, UT, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, BlockingVTs, "7L802,{0}&7L801,{1}&7L800,20", _T("Ereignisse", Nothing))
                Else
                    CheckBlockingVTs(oRevokeTransferInteraction.DataBlock, UT, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, BlockingVTs, "70999,{0}&70620,{1}", _T("Ereignisse", Nothing))
                End If

                DeleteTargetDepreciations(oRevokeTransferInteraction.DataBlock, UT, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

                ' Provisions are reversed from the source and target contracts directly, not from
                ' the transfer record.
                RevokeProvs(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

                DeleteTargetPaymentPlan(oRevokeTransferInteraction.DataBlock, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

                CheckBlockingVTs(oRevokeTransferInteraction.DataBlock, UT, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, BlockingVTs, "G0999,{0}&G0620,{1}", _T("Werte", Nothing))

                LogProgress(_TF("Übertragungs-Verknüpfung zu Vertrag {0} löschen", TargetContract.Key), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                ' The link row is deleted even when the target is blocked. If that fails, the
                ' target is marked blocked and the row is kept with TransferDate cleared, as in
                ' the finalization branch.
                If oRevokeTransferInteraction.DataBlock.DataEngine.DeleteRecord(oRevokeTransferInteraction.DataBlock, UT.Row, Nothing, Nothing, Nothing) <> clDataEngine.enDataChangeResult.enDataChangeOK Then
                    LogProgress(_TF("Fehler: Übertragungs-Verknüpfung zu Vertrag {0} konnte nicht gelöscht werden!", TargetContract.Key), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                    If Not BlockingVTs.Contains(TargetContract.Key) Then BlockingVTs.Add(TargetContract.Key)
                    UT.TransferDate = Nothing
                    UT.Save(oRevokeTransferInteraction.DataBlock, Nothing, New clDataBlock.clSaveSession(UT.Identifier, oRevokeTransferInteraction.RevokeCase))
                End If

                ' Tested first, so a transfer onto the source contract itself never deletes that
                ' contract, even if it is also in BlockingVTs.
                If TargetContract.Identifier.Compare(oRevokeTransferInteraction.SourceContract.Identifier) Then
                    LogProgress(_TF("Hinweis: Ziel-Vertrag {0} und Quell-Vertrag sind identisch! Ziel-Vertrag wurde nicht gelöscht.", TargetContract.Key) & vbNewLine, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                ElseIf BlockingVTs.Contains(TargetContract.Key) Then
                    LogProgress(_TF("Achtung: Vertrag {0} wurde NICHT gelöscht! Bitte obenstehende Fehler/Hinweise beachten.", TargetContract.Key) & vbNewLine, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                Else
                    ' Reached only when no step blocked this target. A failed delete adds the key,
                    ' so the contract is later updated and cancelled instead of being silently
                    ' left behind.
                    If oRevokeTransferInteraction.DataBlock.DataEngine.DeleteRecord(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.DataBlock.QueryRow(TargetContract.Identifier, False), Nothing, Nothing, Nothing) <> clDataEngine.enDataChangeResult.enDataChangeOK Then
                        LogProgress(_TF("Fehler: Vertrag {0} konnte NICHT gelöscht werden!", TargetContract.Key) & vbNewLine, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                        BlockingVTs.Add(TargetContract.Key)
                    Else
                        LogProgress(_TF("Ziel-Vertrag {0} gelöscht!", TargetContract.Key) & vbNewLine, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
                    End If
                End If
            Next
        End If

        ' Runs once more for the source contract, with no transfer record and no blocking set, so
        ' nothing found here can block a target.
        DeleteDurchbuchungen(oRevokeTransferInteraction.DataBlock, Nothing, oRevokeTransferInteraction.SourceContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress, Nothing)

        LogProgress(_T("Offene Posten aktualisieren", Nothing), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
        ' Only kept targets get their open items updated. Deleted targets are skipped because
        ' their keys were never added.
        For Each iVertragsNr In BlockingVTs
            clOpos.UpdateOPs(oRevokeTransferInteraction.DataBlock, New clContract(oRevokeTransferInteraction.DataBlock, iVertragsNr, oRevokeTransferInteraction.SourceContract.Owner), Nothing)
        Next

        'Quellcontract
        clOpos.UpdateOPs(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract, Nothing)
        LogProgress(vbNewLine & _T("Vertrags-Ende-Daten beim Quell-Vertrag entfernen", Nothing), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
        ' Read before the last log lines are written, and assigned after them, so those closing
        ' messages are part of the appended text.
        PropData = oRevokeTransferInteraction.SourceContract.GetFieldData("20020", Nothing)

        LogProgress(_TF("Bitte setzten Sie den Quell-Vertrag von '{0}' auf den gewünschten Status zurück!", oRevokeTransferInteraction.SourceContract.Status), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
        LogProgress(vbNewLine & _T("Rückgängigmachen der Übertragung abgeschlossen", Nothing), oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

        ' Appends the trimmed LogText to the existing value with a blank line between them. An
        ' existing "A" and a log "L" give "A", two line breaks, then "L". An empty field gets just
        ' "L".
        PropData.Value = IIf(PropData.Empty, "", PropData.ValueString & vbNewLine & vbNewLine) & LogText.Trim

        ' The source contract's depreciations, share transactions and payment plan are reversed
        ' only after every target contract has been handled.
        RevokeDepreciations(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
        RevokeShareTransactions(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
        RevokePaymentPlan(oRevokeTransferInteraction.DataBlock, oRevokeTransferInteraction.SourceContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)

        'entfernen der Übertragungsgrunddaten
        oRevokeTransferInteraction.SourceContract.SetField("20820", Nothing)
        ' Together with 20820 these transfer fields are cleared, and PropData is written back,
        ' before the single save of the source contract under the revoke case session.
        oRevokeTransferInteraction.SourceContract.SetField("20807", Nothing)
        oRevokeTransferInteraction.SourceContract.SetField("20824", Nothing)
        oRevokeTransferInteraction.SourceContract.SetField(PropData)

        oRevokeTransferInteraction.SourceContract.Save(oRevokeTransferInteraction.DataBlock, Nothing, New clDataBlock.clSaveSession(oRevokeTransferInteraction.SourceContract.Identifier, oRevokeTransferInteraction.RevokeCase))

        Dim TargetContracts As New List(Of clContract)

        ' Each kept target is reloaded by its key and the source owner, then cancelled. Only these
        ' kept contracts are passed to the after-event, and deleted targets are not included.
        For Each TargetContractKey In BlockingVTs
            Dim TargetContract = New clContract(oRevokeTransferInteraction.DataBlock, TargetContractKey, oRevokeTransferInteraction.SourceContract.Owner)

            CancelBlockingTargetContract(oRevokeTransferInteraction.DataBlock, TargetContract, oRevokeTransferInteraction.Log, oRevokeTransferInteraction.Progress)
            TargetContracts.Add(TargetContract)
        Next
        Dim AfterRevokeTransferContractArgs As New clAfterRevokeTransferContractArgs(oRevokeTransferInteraction.SourceContract,
                                                                                     TargetContracts.ToArray,
                                                                                     oRevokeTransferInteraction.RevokeCase,
                                                                                     BeforeRevokeTransferContractArgs.AdditionalData,
                                                                                     oRevokeTransferInteraction.Progress)
        DataChangeEventMgr.eAgenturEvent(oRevokeTransferInteraction.DataBlock,
                                         clDataChangeEventMgr.enAction.enAfterRevokeTransferContract,
                                         New Object() {AfterRevokeTransferContractArgs})

        ' Every failure before this point either threw or was logged and recorded in BlockingVTs,
        ' so the result is always True.
        Return True
    End Function

    ''' <summary>
    ''' Works on one transfer record and does nothing unless both ZielMgNr and ZielVertragsNr are
    ''' set. One Bulk object collects the changes and is saved after each group, so every group is
    ''' stored before the next query runs.
    ''' </summary>
    Private Shared Sub DeleteTargetContractPropertyAndEvents(ByVal oDataBlock As clDataBlock, ByVal oUT As clUebertragung, ByVal oLog As Object, ByVal oProgress As clProgressCallback)
        Dim Bulk As clRowObjectsBulk
        Dim OtherUT As Boolean
        Dim OtherUT0 As clRowData

        LogProgress(_TF("Übertragungs-Eigenschaften/Ereignisse zu Vertrag {0} löschen/umhängen", oUT.ZielVertragsNr), oLog, oProgress)

        If Not IsEmpty(oUT.ZielMgNr) AndAlso Not IsEmpty(oUT.ZielVertragsNr) Then
            Bulk = New clRowObjectsBulk

            ' OtherUT is True when the record has no Vorgang, or when the count of UT rows with
            ' this Vorgang and owner is exactly 1. In both cases no sibling record is searched
            ' for.
            If (IsEmpty(oUT.Vorgang)) Then
                OtherUT = True
            Else
                Dim query0 = New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
                query0.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                query0.Where.AddSimplePart("6T66S", oUT.Vorgang)
                query0.Where.AddSimplePart("6T999", oUT.Owner)
                ' A count of 1 is this record alone, so OtherUT becomes True. A count of 3 gives
                ' False, and a sibling is looked up below.
                OtherUT = (1 = oDataBlock.GetDataEngine().GetIntFromQuery(query0, False, Nothing))
            End If

            OtherUT0 = Nothing
            ' The sibling is the first UT row with the same Vorgang and owner but a different key.
            ' While OtherUT0 stays Nothing, every move step below is skipped, and the requested
            ' documents are deleted instead of moved.
            If Not OtherUT Then
                Dim query0 = New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
                query0.Where.AddSimplePart("6T66S", oUT.Vorgang)
                query0.Where.AddSimplePart("6T999", oUT.Owner)
                query0.Where.AddSimplePart("6T000", oUT.Key, enClause_Operator.Clause_NotEqual)
                OtherUT0 = query0.GetFirstRowData(oDataBlock)
            End If

            ' Events are kept either in EV rows or in the central PJ/ER/EE tables. The branches
            ' handle the same kinds of rows for these two layouts.
            If Not Settings.DBProps.UseCentralEvents.Value Then
                If OtherUT0 IsNot Nothing Then
                    'EreignisBeteiligungID_Beteiligung
                    Dim query0 = New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
                    ' EV rows that point to this transfer record through 70807/70808/70806 and
                    ' belong to ZielMgNr are moved to the sibling by rewriting 70807 with the
                    ' sibling's key.
                    query0.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "70807", "70808", "70806"))
                    query0.Where.AddSimplePart("70999", oUT.Owner)
                    query0.Where.AddSimplePart("70610", oUT.ZielMgNr)

                    For Each Row As clRowData In query0.GetRows(oDataBlock)
                        LogProgress(_TF("Übertragungs-Eigenschaften {0} zur Beteiligung umhängen", Row.Key), oLog, oProgress)
                        Row.SetFieldData("70807", OtherUT0.Key, False)
                        Row.SaveBulk(Bulk)
                    Next

                    ' Saved before query1 runs, so that query, which matches on the same
                    ' identifier fields, no longer finds the moved rows and does not delete them.
                    Bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
                End If

                'Events
                Dim query1 = New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
                ' The two filters differ only in 70801, True in one and False in the other, so the
                ' OR selects this record's events with either value.
                query1.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
                Dim Filter1 = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                Filter1.AddSimplePart("70801", True)
                Filter1.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "70807", "70808", "70806"))
                Filter1.AddSimplePart("70999", oUT.Owner)

                Dim Filter2 = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                Filter2.AddSimplePart("70801", False)
                Filter2.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "70807", "70808", "70806"))
                Filter2.AddSimplePart("70999", oUT.Owner)

                query1.Where.Parts.Add(Filter1)
                query1.Where.Parts.Add(Filter2)

                For Each Row As clRowData In query1.GetRows(oDataBlock)
                    'Ist das ein Kunde-Ereignis, so wird es in die Kunden-Akte übertragen
                    Dim pCustomerEvent = Row.FieldData("70007", Nothing)
                    ' A row with 70007 set is first copied into a customer event for ZielMgNr. The
                    ' contract event is deleted in both cases.
                    If (Not pCustomerEvent.Empty) Then
                        'Kunden-Event anlegen
                        LogProgress(_TF("Übertragungs-Ereignis/Eigenschaft zum Zielkunden {0} umhängen", Row.Key), oLog, oProgress)

                        Dim CustomerEvent = clMarketingAction.ConvertConctractEventToCustomerEvent(Row, oDataBlock)
                        CustomerEvent.SetFieldData("72610", oUT.ZielMgNr, False)
                        CustomerEvent.SaveBulk(Bulk)
                    End If

                    'Vertrag-Ereignis löschen
                    LogProgress(_TF("Übertragungs-Ereignis {0} löschen", Row.Key), oLog, oProgress)
                    Row.DeleteBulk(Bulk)
                Next
                Bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
            Else
                ' Central layout: PJ rows of type "80" that belong to ZielMgNr and point to this
                ' record through 7M808/7M809/7M807 are moved to the sibling.
                If OtherUT0 IsNot Nothing Then
                    'EreignisBeteiligungID_Beteiligung
                    Dim query0 = New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
                    query0.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "7M808", "7M809", "7M807"))
                    query0.Where.AddSimplePart("7M801", oUT.ZielMgNr)
                    query0.Where.AddSimplePart("7M802", oUT.Owner)
                    query0.Where.AddSimplePart("7M800", "80")

                    For Each Row As clRowData In query0.GetRows(oDataBlock)
                        LogProgress(_TF("Übertragungs-Eigenschaften {0} zur Beteiligung umhängen", Row.Key), oLog, oProgress)
                        Row.SetFieldData("7M808", OtherUT0.Key, False)
                        Row.SaveBulk(Bulk)
                    Next

                    Bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
                End If

                ' ER rows joined to EE whose 7L fields name ZielMgNr with type "80" are moved to
                ' the sibling by rewriting 7K802.
                If OtherUT0 IsNot Nothing Then
                    Dim query1 = New clSQLQueryNew(xtbl.ER.Table, enSqlFlags.None)
                    query1.From.AddTable(xtbl.EE.Table, JOIN_TYPE.INNER_JOIN)
                    query1.Fields.AddRange(xtbl.EE.Table.Fields)
                    query1.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "7K802", "7K803", "7K801"))
                    query1.Where.AddSimplePart("7L801", oUT.ZielMgNr)
                    query1.Where.AddSimplePart("7L802", oUT.Owner)
                    query1.Where.AddSimplePart("7L800", "80")

                    For Each Row As clRowData In query1.GetRows(oDataBlock)
                        LogProgress(_TF("Übertragungs-Ereignis {0} zur Beteiligung umhängen", Row.Key), oLog, oProgress)
                        Row.SetFieldData("7K802", OtherUT0.Key, False)
                        Row.SaveBulk(Bulk)
                    Next

                    Bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
                End If

                'EreignisBeteiligungID_Beteiligung
                Dim query2 = New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
                ' PJ rows of type "20" for the target contract number that still point to this
                ' record are deleted.
                query2.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "7M808", "7M809", "7M807"))
                query2.Where.AddSimplePart("7M801", oUT.ZielVertragsNr)
                query2.Where.AddSimplePart("7M802", oUT.Owner)
                query2.Where.AddSimplePart("7M800", "20")

                For Each Row As clRowData In query2.GetRows(oDataBlock)
                    LogProgress(_TF("Übertragungs-Eigenschaft {0} löschen", Row.Key), oLog, oProgress)
                    Row.DeleteBulk(Bulk)
                Next

                ' The FI table is left-joined, so an event appears whether or not an FI row
                ' matches. The hierarchical result then shows whether one matched.
                Dim query3 = New clSQLQueryNew(xtbl.ER.Table, enSqlFlags.None)
                query3.From.AddTable(xtbl.EE.Table, JOIN_TYPE.INNER_JOIN)
                query3.From.AddTable(xtbl.FI.Table, JOIN_TYPE.LEFT_JOIN)
                query3.Fields.AddRange(xtbl.ER.Table.Fields)
                query3.Fields.AddRange(xtbl.EE.Table.Fields)
                query3.Fields.AddRange(xtbl.FI.Table.Fields)

                query3.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "7K802", "7K803", "7K801"))

                'Here I use a Customer Event therefor I need Owner and Market Region to state that this is an Customer Event
                Dim Filter0 = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                ' Either the target contract (type "20") or ZielMgNr (type "80") selects an event.
                ' Type "80" events moved earlier no longer point to this record and are not found
                ' here.
                Filter0.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oUT.ZielVertragsNr, oUT.Owner, "20"), "7L801", "7L802", "7L800"))
                Filter0.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oUT.ZielMgNr, oUT.Owner, "80"), "7L801", "7L802", "7L800"))
                query3.Where.Parts.Add(Filter0)

                For Each Row As clRowData In query3.GetHierarchicalRowDataList(oDataBlock)
                    ' A non-empty nested level under the first sub-row means the left join found
                    ' an FI match for this event.
                    If (Row.SubRows(0).SubRows.Count > 0) Then
                        'This Ereignis belongs to a Customer Event -> We have to change now the VNR
                        Row.SetFieldData("7L801", oUT.ZielMgNr, False)
                        Row.SetFieldData("7L802", xtbl.KU.Table.DefaultOwner(), False)
                        Row.SetFieldData("7L800", "10", False)
                    End If

                    'Ereignis löschen
                    LogProgress(_TF("Übertragungs-Ereignis {0} löschen", Row.Key), oLog, oProgress)
                    Row.DeleteBulk(Bulk)
                Next
                ' The deletes and field changes collected in the loop are written in one bulk
                ' save.
                Bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
            End If


            ' angeforderte Dokumente der Übertragung umhängen/löschen
            Dim queryDocuments = New clSQLQueryNew(xtbl.RD.Table, enSqlFlags.None)
            ' Requested documents point to the transfer record through 7U808/7U810/7U809.
            queryDocuments.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "7U808", "7U810", "7U809"))

            For Each Row As clRowData In queryDocuments.GetRows(oDataBlock)
                Dim mgnr = Row.FieldData("7U806", Nothing)

                ' A document is moved to the sibling through 7U805 only when 7U806 reads "80" and
                ' a sibling exists. Every other document is deleted.
                If (mgnr.ValueString = "80" AndAlso
                    OtherUT0 IsNot Nothing) Then
                    LogProgress(_TF("Übertragung-AngefordertesDokument {0} umhängen", Row.Key), oLog, oProgress)
                    Row.SetFieldData("7U805", OtherUT0.Key, False)
                    Row.SaveBulk(Bulk)
                Else
                    LogProgress(_TF("Übertragung-AngefordertesDokument {0} löschen", Row.Key), oLog, oProgress)
                    Row.DeleteBulk(Bulk)
                End If
            Next
            ' The last bulk save writes the document moves and deletions.
            Bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
        End If
    End Sub

End Class
