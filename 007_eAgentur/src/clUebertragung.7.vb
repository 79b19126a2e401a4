' Copies property rows from a source row to a target row, books share and fund-reduction
' transactions for a transfer, assigns leftover share amounts, and checks whether transfers to
' target contracts can be revoked. CreateTransferShareTransactions stores each created share row
' in the shared dictionary soTransferedShareTransactions under its share transaction's identifier.
' AllocateRestOfShares reads that dictionary, so for a given share transaction it does nothing
' until the first method has recorded rows for it. AllocateRestOfShares also reads and partly
' resets the shared rest caches soTransactionRestCache and soTransactionRestCacheInteger, keyed by
' the underscore-serialized identifier. Reduction bookings flow from CreateReductionTransactions
' through CreateReductionTransactionsForRule into CreateTransferTransaction.
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports eAgentur.ServiceReference_6T
Imports mimevel.common.Exceptions

Partial Public Class clUebertragung
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Copies the source row's property rows whose type is in colPropertyTypes onto riTarget, as
    ''' new rows. Settings.DBProps.UseCentralEvents picks one of two storage paths. New rows are
    ''' only queued in one bulk and written together at the end.
    ''' </summary>
    Private Shared Sub TransferProperties(oDataBlock As clDataBlock, oUT As clUebertragung, riSource As clRowIdentifier, riTarget As clRowIdentifier, colPropertyTypes As List(Of String))
        ' A Nothing or empty type list returns before any query runs, so nothing is read or saved.
        If colPropertyTypes Is Nothing OrElse colPropertyTypes.Count = 0 Then Exit Sub

        Dim oBulk As New clRowObjectsBulk

        ' Selects 6T000 of UT rows joined to VT where 20610 is the source key. The duplicate
        ' checks below use it as an IN list, so they only count target rows whose transfer
        ' reference is in this result.
        Dim oSubQuery = New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
        With oSubQuery
            .Fields.Add("6T000")
            .From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN, New JoinMapEntry("6T", "20", "6T620", "20000", "6T999", "20999", Nothing, True, False, False, True, False, False))
            .Where.AddSimplePart("20610", riSource.Key)
            ' Product-owned source tables also restrict the subquery to the source owner through
            ' 6T999.
            If riSource.Table.OwnerType = enOwnerType.enOwnerProdukt Then
                .Where.AddSimplePart("6T999", riSource.Owner)
            End If
        End With

        If Settings.DBProps.UseCentralEvents.Value Then
            Dim oQuery = New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
            With oQuery
                .Fields.AddRange(xtbl.PJ.Table.Fields)
                .From.AddTable(xtbl.PC.Table, JOIN_TYPE.INNER_JOIN)
                ' Only rows of the requested property types that belong to the source row are
                ' read. 7M801/7M802/7M800 hold key, owner and table ID, the same fields that are
                ' reassigned to the target below.
                .Where.Parts.Add(New clSQLQueryNew.clConditionIn("7M67N", colPropertyTypes.ToArray))
                .Where.AddSimplePart("7N804", riSource.TableID)
                .Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riSource, "7M801", "7M802", "7M800"))
            End With

            Dim oRowData As clRowData
            For Each oRowData In oQuery.GetRowDataList(oDataBlock)
                ' The existence check only runs for source table IDs "80" and "10". For any other
                ' table every matching row is copied, even if it was copied before.
                If riSource.TableID.IsAnyOf("80", "10") Then
                    Dim oSQLQuery As New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
                    With oSQLQuery
                        .Fields.Add(New clSQLQueryNew.clGroupFunctionField("7M000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                        .Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "7M801", "7M802", "7M800"))
                        .Where.AddSimplePart("7M67N", oRowData.FieldData("7M67N", Nothing).ValueString)
                        ' A target row counts as a duplicate when it has the same property type
                        ' and the same 7M803 value, and its 7M808/7M807 reference a transfer found
                        ' by the subquery.
                        .Where.AddSimplePart("7M803", oRowData.FieldData("7M803", Nothing).Value)

                        .Where.AddSimpleInPart("7M808", oSubQuery)
                        If riSource.Table.OwnerType = enOwnerType.enOwnerProdukt Then
                            .Where.AddSimplePart("7M809", riSource.Owner)
                        End If
                        .Where.AddSimplePart("7M807", "6T")
                    End With
                    ' A count above zero means this property already sits on the target from a
                    ' matching transfer, so this row is skipped.
                    If oDataBlock.GetDataEngine.GetIntFromQuery(oSQLQuery, False, Nothing) > 0 Then
                        Continue For
                    End If
                End If

                ' The clone gets a fresh counter value. It is then re-pointed to the target row
                ' and stamped with oUT's key, owner and table ID in 7M808/7M809/7M807, which is
                ' what later duplicate checks match on.
                Dim oNewData = oRowData.CloneForAddNew(xtbl.PJ.Table.GetCounterValue(oDataBlock))
                oNewData.SetFieldData("7M801", riTarget.Key, False)
                oNewData.SetFieldData("7M802", riTarget.Owner, False)
                oNewData.SetFieldData("7M800", riTarget.TableID, False)

                oNewData.SetFieldData("7M808", oUT.Key, False)
                oNewData.SetFieldData("7M809", oUT.Owner, False)
                oNewData.SetFieldData("7M807", oUT.TableID, False)

                ' Only queued here; nothing reaches the database until oBulk.Save after both
                ' loops.
                oNewData.SaveBulk(oBulk)
            Next
        Else

            ' The archive configuration for the source table ID supplies the table and the key,
            ' property and source field IDs used below.
            Dim oArchiveConfig = New clArchive.clArchiveConfig(riSource.TableID)

            Dim oQuery = New clSQLQueryNew(oArchiveConfig.ArchiveTable, enSqlFlags.None)
            With oQuery
                .Where.AddSimplePart(oArchiveConfig.KeyFieldID, riSource.Key)
                .Where.AddSimplePart(oArchiveConfig.ArchiveTable.OwnerField, riSource.Owner)
                .Where.Parts.Add(New clSQLQueryNew.clConditionIn(oArchiveConfig.PropertyFieldID, colPropertyTypes.ToArray))
            End With

            Dim oRowData As clRowData
            For Each oRowData In oQuery.GetRowDataList(oDataBlock)
                If riSource.TableID.IsAnyOf("80", "10") Then
                    Dim oSQLQuery As New clSQLQueryNew(oArchiveConfig.ArchiveTable, enSqlFlags.None)
                    With oSQLQuery
                        .Fields.Add(New clSQLQueryNew.clGroupFunctionField(oArchiveConfig.ArchiveTable.KeyField, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                        .Where.AddSimplePart(oArchiveConfig.KeyFieldID, riTarget.Key)
                        .Where.AddSimplePart(oArchiveConfig.ArchiveTable.OwnerField, riTarget.Owner)
                        ' As in the central path, existing target rows only count when their
                        ' source ID lies in the subquery result.
                        .Where.AddSimpleInPart(oArchiveConfig.SourceIDFieldID, oSubQuery)
                        If riSource.Table.OwnerType = enOwnerType.enOwnerProdukt Then
                            .Where.AddSimplePart(oArchiveConfig.SourceTableFieldID, riSource.Owner)
                        End If
                        .Where.AddSimplePart(oArchiveConfig.SourceTableFieldID, "6T")
                    End With
                    If oDataBlock.GetDataEngine.GetIntFromQuery(oSQLQuery, False, Nothing) > 0 Then
                        Continue For
                    End If
                End If

                ' Unlike the central path, only key and owner are reset; every other field,
                ' including the source fields, is copied unchanged from the source row.
                Dim oNewData = oRowData.CloneForAddNew(oArchiveConfig.ArchiveTable.GetCounterValue(oDataBlock))
                oNewData.SetFieldData(oArchiveConfig.KeyFieldID, riTarget.Key, False)
                oNewData.SetFieldData(oArchiveConfig.ArchiveTable.OwnerField, riTarget.Owner)

                oNewData.SaveBulk(oBulk)
            Next
        End If

        ' One save for all queued rows of either path; when no row matched, the bulk is empty.
        oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' Two passes over arrShareTransactions. The first totals ShareCount per ShareType. The second
    ''' books only transactions that have a ShareCount, a transfer rule and a quote on oUT. Each is
    ''' passed its fraction of its type's total: two type-A entries of 30 and 70 give 0.3 and 0.7.
    ''' Returns the number of rows created.
    ''' </summary>
    Private Shared Function CreateTransferShareTransactions(oDataBlock As clDataBlock, oProgress As clProgressCallback, arrShareTransactions As clShareTransaction(),
                                                   oUT As clUebertragung, oContract As clContract, Optional oTargetContract As clContract = Nothing) As Integer

        Dim nCounter As Integer = 0
        ' Collects the distinct share types met so far. From the second distinct type on, a target
        ' contract with a Kaufpreis above zero makes the method throw.
        Dim colCurrencies As New List(Of String)
        If Not arrShareTransactions Is Nothing Then

            Dim dicShareCount As New Dictionary(Of String, Decimal)
            For Each oShareTransaction In arrShareTransactions
                If Not oShareTransaction.ShareCount Is Nothing Then
                    ' Each type starts at zero before its counts are added; entries without
                    ' ShareCount are left out of the totals and of the second pass.
                    If Not dicShareCount.ContainsKey(oShareTransaction.ShareType) Then dicShareCount.Add(oShareTransaction.ShareType, New Decimal)
                    dicShareCount(oShareTransaction.ShareType) += oShareTransaction.ShareCount.Value
                End If
            Next

            For Each oShareTransaction In arrShareTransactions
                ' Progress advances once per entry, including entries that end up skipped.
                oProgress.IncrementQuick(1)
                If Not oShareTransaction.ShareCount Is Nothing Then
                    Dim oRule = GetShareTransactionTransRule(oDataBlock, oUT.Typ, oShareTransaction.ShareType, oShareTransaction.Owner)
                    Dim nShareToUse As Decimal = oShareTransaction.ShareCount.Value

                    If Not oRule Is Nothing Then
                        ' wenn Quote gegeben, Anteil neu berechnen
                        If Not oUT.Quote Is Nothing Then
                            If Not colCurrencies.Contains(oShareTransaction.ShareType) Then
                                colCurrencies.Add(oShareTransaction.ShareType)
                            End If
                            If colCurrencies.Count > 1 Then
                                If oTargetContract.KaufpreisNullable.HasValue Then
                                    If oTargetContract.KaufpreisNullable.Value > 0 Then
                                        Throw New mimevel.common.Exceptions.MimevelException(_T("", Nothing))
                                    End If
                                End If
                            End If

                            ' The share is recalculated from oUT.Quote, keyed by the
                            ' underscore-serialized identifier.
                            nShareToUse = GetShareOfShareTransaction(oShareTransaction.Identifier.SerializeWithUnderscores, nShareToUse, oUT.Quote.Value)

                            Dim colTransactions = CreateTransferShareTransaction(oDataBlock, oShareTransaction, nShareToUse, oShareTransaction.ShareCount.Value / dicShareCount(oShareTransaction.ShareType), oUT, oRule, oTargetContract)
                            If Not colTransactions Is Nothing Then
                                nCounter += colTransactions.Count
                                ' Rows are appended, so repeated calls for the same identifier,
                                ' for example for several transfers, accumulate in the list
                                ' AllocateRestOfShares searches.
                                If Not soTransferedShareTransactions.ContainsKey(oShareTransaction.Identifier) Then
                                    soTransferedShareTransactions.Add(oShareTransaction.Identifier, New List(Of clRowData))
                                End If
                                soTransferedShareTransactions(oShareTransaction.Identifier).AddRange(colTransactions)

                                Dim oTA = colTransactions.Last()
                            End If
                        End If
                    End If
                End If

                ' A user cancel stops the loop, and the count of rows created so far is returned.
                If oProgress.UserTerminated Then
                    Exit For
                End If
            Next

        End If

        Return nCounter
    End Function

    ''' <summary>
    ''' For each transferred share transaction, finds the created row that belongs to the transfer
    ''' with the highest quote and adds the cached rests to it. With quotes 0.3 and 0.7, the 0.7
    ''' transfer's ZielVertragsNr decides the row.
    ''' </summary>
    Private Shared Sub AllocateRestOfShares(oDataBlock As clDataBlock, arrShareTransactions As clShareTransaction(), arrUTs As clUebertragung())

        For Each oShareTransaction In arrShareTransactions

            ' Identifiers for which CreateTransferShareTransactions recorded no rows are left
            ' untouched.
            If Not soTransferedShareTransactions.ContainsKey(oShareTransaction.Identifier) Then
                Continue For
            End If
            Dim oRowDataToSaveRest As clRowData = Nothing

            Dim strVPToSave As String = String.Empty
            ' Starting at Double.MinValue lets the first quote always win. The strict comparison
            ' keeps the first transfer when quotes tie.
            Dim nMaxShareQuote As Double = Double.MinValue
            For Each oUT In arrUTs
                If oUT.Quote.Value > nMaxShareQuote Then
                    strVPToSave = oUT.ZielVertragsNr
                    nMaxShareQuote = oUT.Quote.Value
                End If
            Next

            ' The row's 8A620 is compared with the chosen contract number; if several rows match,
            ' the last one is used.
            For Each oTA In soTransferedShareTransactions(oShareTransaction.Identifier)
                If oTA.FieldData("8A620", Nothing).ValueString.Equals(strVPToSave) Then
                    oRowDataToSaveRest = oTA
                End If
            Next

            ' Number ranges need both bounds. The integer rest under identifier & "_Range" is
            ' added to 8A806 only while 8A806 is below NrUntil. Example: 95 + 5 with NrUntil 100
            ' gives exactly 100; anything else throws.
            If Not oShareTransaction.NrUntil Is Nothing AndAlso Not oShareTransaction.NrFrom Is Nothing Then
                Dim nShareIntRest = soTransactionRestCacheInteger.Item(oShareTransaction.Identifier.SerializeWithUnderscores & "_Range")
                If nShareIntRest > 0 Then
                    If oRowDataToSaveRest.FieldData("8A806", Nothing).ValueInteger < oShareTransaction.NrUntil.Value Then
                        oRowDataToSaveRest.SetFieldData("8A806", oRowDataToSaveRest.FieldData("8A806", Nothing).ValueInteger + nShareIntRest, False)
                        If Not oRowDataToSaveRest.FieldData("8A806", Nothing).ValueInteger = oShareTransaction.NrUntil.Value Then
                            Throw New MimevelException(_T("", Nothing))
                        End If
                        ' Resetting the range rest to zero keeps a second pass over the same
                        ' identifier from adding it again.
                        soTransactionRestCacheInteger(oShareTransaction.Identifier.SerializeWithUnderscores & "_Range") = 0
                        oRowDataToSaveRest.Save(oDataBlock, Nothing, Nothing)
                    End If
                End If
            End If
            ' A fractional rest above 0.001 is added to 8A802. Smaller rests are treated as
            ' rounding noise and dropped.
            If CDbl(soTransactionRestCache.Item(oShareTransaction.Identifier.SerializeWithUnderscores)) > 0.001 Then
                oRowDataToSaveRest.SetFieldData("8A802", oRowDataToSaveRest.FieldData("8A802", Nothing).ValueDouble + CDbl(soTransactionRestCache.Item(oShareTransaction.Identifier.SerializeWithUnderscores)), False)
                oRowDataToSaveRest.Save(oDataBlock, Nothing, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Books one rule for a transaction and returns 0, 1 or 2 bookings. Without BookIn, nValue is
    ''' booked with no contract argument. With a target contract and without BookOut, the negated
    ''' amounts are booked for the target. For nValue 100 with BookOut set, only the 100 booking is
    ''' made.
    ''' </summary>
    Private Shared Function CreateTransferTransactionsForRule(
            oDataBlock As clDataBlock, oBD As clFondsTransaction_new, oUT As clUebertragung, oTargetContract As clContract, oRule As clFondsTransactionRule, nValue As Decimal, nForeignValue As Decimal) As Integer

        Dim nCount As Integer = 0

        If oRule.BookIn AndAlso oRule.BookOut Then
            ' BookIn and BookOut together would suppress both bookings, so this combination is
            ' rejected before anything is booked.
            Throw New MimevelException(_TF("Es sind die Optionen ""Nur Kopieren"" und ""Nur Ausbuchen"" in der Übertragungsregel {0} gewählt, diese Optionen stehen im Widerspruch und dürfen nicht gleichzeitig gewählt sein.", oRule.Identifier.WebFullID))
        End If

        If Not oRule.BookIn Then
            CreateTransferTransaction(oDataBlock, oBD, nValue, nForeignValue, oUT, oRule, Nothing, False)
            nCount += 1
        End If

        If Not oTargetContract Is Nothing AndAlso Not oRule.BookOut Then
            CreateTransferTransaction(oDataBlock, oBD, nValue * -1, nForeignValue * -1, oUT, oRule, oTargetContract, False)
            nCount += 1
        End If

        Return nCount

    End Function

    ''' <summary>
    ''' Books reversals of the source's single and aggregated transactions. Amounts are negated,
    ''' scaled by nShare when it is positive, and skipped below 0.01. Open items of oContract are
    ''' updated once after all bookings. Returns the total booking count.
    ''' </summary>
    Private Shared Function CreateReductionTransactions(
            oDataBlock As clDataBlock, arrSingleBDs As clFondsTransactionCollection, arrAggregBDs As clFondsTransactionCollection,
            oUT As clUebertragung, oContract As clContract,
            oTargetContract As clContract, Optional ByVal nShare As Double = 0) As Integer

        Dim nCount As Integer = 0

        For Each oBD In arrSingleBDs

            ' Both the account and the contra account may have a rule, and each found rule can
            ' produce its own bookings.
            Dim oRuleAccount As clFondsTransactionRule = GetTransRule(oDataBlock, oUT.Typ, oBD.Account, oBD.Owner, Nothing)
            Dim oRuleContraAccount As clFondsTransactionRule = GetTransRule(oDataBlock, oUT.Typ, oBD.ContraAccount, oBD.Owner, Nothing)

            ' Ausbuchen => umkehrbuchung
            Dim nValue As Decimal = oBD.Value.Value * -1

            ' A missing foreign value counts as 0.
            Dim nForeignValue As Decimal = If(oBD.ForeignValue Is Nothing, 0D, oBD.ForeignValue.Value * -1)


            ' The share is only applied when at least one side has a rule; otherwise the full
            ' reversal amount is kept for the size check.
            If nShare > 0 Then

                If Not oRuleAccount Is Nothing OrElse Not oRuleContraAccount Is Nothing Then
                    nValue = GetShareOfTransaction(oBD.Identifier.Key, nValue, nShare, False)
                    nForeignValue = GetShareOfTransaction(oBD.Identifier.Key, nForeignValue, nShare, True)
                End If
            End If

            ' Example: a scaled value of 0.004 is skipped entirely, for both sides.
            If Math.Abs(nValue) < 0.01 Then Continue For

            If Not oRuleAccount Is Nothing Then
                ' Transactions that CanAggregate accepts are not booked singly here; they belong
                ' to the aggregated pass below.
                If Not CanAggregate(oDataBlock, oBD, oRuleAccount, oUT.VertragsUebergang) Then
                    nCount += CreateReductionTransactionsForRule(oDataBlock, oBD, oUT, oTargetContract, oRuleAccount, nValue, nForeignValue, nShare)
                End If
            End If
            If Not oRuleContraAccount Is Nothing Then
                If Not CanAggregate(oDataBlock, oBD, oRuleContraAccount, oUT.VertragsUebergang) Then
                    ' The contra side gets the opposite sign of nValue, while nForeignValue keeps
                    ' the account side's sign.
                    nCount += CreateReductionTransactionsForRule(oDataBlock, oBD, oUT, oTargetContract, oRuleContraAccount, nValue * -1, nForeignValue, nShare)
                End If
            End If

        Next

        For Each oBD In arrAggregBDs
            ' Aggregated entries look up the rule by account and the contract owner rather than
            ' the entry's owner.
            Dim oRule = GetTransRule(oDataBlock, oUT.Typ, oBD.Account, oContract.Owner, Nothing)

            Dim nValue As Decimal = oBD.Value.Value * -1
            If nShare > 0 Then
                ' The share key is currency followed by account, so each currency/account total is
                ' scaled once.
                nValue = GetShareOfTransaction(oBD.Currency & oBD.Account, nValue, nShare, False)
            End If

            If Math.Abs(nValue) < 0.01 Then Continue For
            nCount += CreateReductionTransactionsForRule(oDataBlock, oBD, oUT, oTargetContract, oRule, nValue, Nothing, nShare)
        Next

        clOpos.UpdateOPs(oDataBlock, oContract, Nothing)

        Return nCount
    End Function


    ''' <summary>
    ''' With a positive share, only a BookOut rule books anything: one booking with no target
    ''' contract, flagged True. Without a share, the amount is always booked twice, once without a
    ''' contract and once negated for oTargetContract, ignoring BookIn/BookOut.
    ''' </summary>
    Private Shared Function CreateReductionTransactionsForRule(
        oDataBlock As clDataBlock, oBD As clFondsTransaction_new, oUT As clUebertragung, oTargetContract As clContract,
        oRule As clFondsTransactionRule, nValue As Decimal, nForeignValue As Decimal, nShare As Double) As Integer

        Dim nCount As Integer = 0

        If nShare > 0 Then
            ' Teilvertraege: Ausbuchungen; Einbuchungen fuehren zur "shared transaction"
            If oRule.BookOut Then
                CreateTransferTransaction(oDataBlock, oBD, nValue, nForeignValue, oUT, oRule, Nothing, True)
                nCount += 1
            End If
        Else
            CreateTransferTransaction(oDataBlock, oBD, nValue, nForeignValue, oUT, oRule, Nothing, False)
            nCount += 1
            CreateTransferTransaction(oDataBlock, oBD, nValue * -1, nForeignValue * -1, oUT, oRule, oTargetContract, False)
            nCount += 1
        End If

        Return nCount
    End Function

    ''' <summary>
    ''' checks, if revokable transfers are to be revoked
    ''' </summary>
    ''' <returns>false, if there ARE revokable transfers and they cannot be revoked, so that the user may want to cancel etc.</returns>
    Friend Shared Function CheckRevokeContracts(oDataBlock As clDataBlock, oSourceContract As clContract, colTargetContracts As List(Of clContract)) As Boolean
        ' AndAlso stops calling CheckRevokeTargetContract for the remaining targets once one of
        ' them returns False.
        Dim bAllCanBeRevoked As Boolean = True

        For Each oCon In colTargetContracts
            bAllCanBeRevoked = bAllCanBeRevoked AndAlso CheckRevokeTargetContract(oDataBlock, oSourceContract, oCon)
        Next

        ' With no target contracts, the source's own transfers are checked instead. None at all
        ' returns False. Every transfer must have a type whose category is enFinalization,
        ' otherwise the method throws. Only if all pass does it return True.
        If colTargetContracts.Count = 0 Then
            Dim arrUTs As List(Of clUebertragung) = clUebertragung.GetUebertragungen(oDataBlock, oSourceContract.Identifier, False, True)
            If arrUTs.Count > 0 Then
                For Each oUT In arrUTs
                    If mdTools.IsEmpty(oUT.Typ) Then
                        Throw New MimevelException("Übertragungsart ist leer")
                    End If

                    Dim oTT As New clTransferType(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(oUT.Typ, xtbl.UA.Table), False))
                    If oTT.Category <> enTransferCategory.enFinalization Then
                        Throw New MimevelException("Kein Nachfolgevertrag gesetzt bei einer Übertragungsart, die einen Nachfolgevertrag vorsieht.")
                    End If
                Next
            Else
                Return False
            End If
        End If

        Return bAllCanBeRevoked
    End Function

    ''' <summary>
    ''' wrapper function for public API method
    ''' </summary>
    Friend Shared Function RevokeTransfer(oRevokeTransferInteraction As clRevokeTransferInteraction) As Boolean
        ' Delegates the revoke interaction unchanged and returns its result.
        Return RevokeContracts_int(oRevokeTransferInteraction)
    End Function


End Class
