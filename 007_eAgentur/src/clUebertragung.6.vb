' Copies data from a source contract to a target contract during a transfer. Events or archive
' entries and properties are copied at customer ("10"), contract-partner ("80") and contract
' ("20") level, chosen by beneficiary rules from GetTransferToBeneficiaryRules. Payment plan items
' are cloned before their values, so the values' item references can be redirected through an
' old-to-new key map. The old contract's payment values get a transferred flag bit. For a payout
' bank-account transfer type, a usage row is created when exactly one active bank account exists.
Option Strict On
Option Explicit On

Imports xpCore
Imports eAgentur.Fachlich.Verträge
Imports eAgentur.ToolsHelper


Partial Public Class clUebertragung
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Does nothing unless a target contract is given. Rules are loaded for the transfer type, the
    ''' customer's address type and the source contract owner. Each level ("10", "80", "20") then
    ''' gets one TransferEvents call with the rules' DMS types and one TransferProperties call with
    ''' their property types. Rules with an empty type for that purpose are left out.
    ''' </summary>
    Private Shared Function CreateTransferEventsAndProperties(ByVal oDataBlock As clDataBlock,
                                                              ByVal oUT As clUebertragung,
                                                              ByVal oContract As clContract,
                                                              Optional ByVal oTargetContract As clContract = Nothing) As Integer
        Dim nRet As Integer = 0

        If oTargetContract IsNot Nothing Then
            Dim oCustomer As clCustomer = oContract.GetCustomer()
            Dim oAddress As clAddress = oCustomer.Address
            ' The address type is converted with MakeInt because the rule query compares it
            ' against the numeric person-type field 6V6B9.
            Dim arrTBRule As List(Of clTransferToBeneficiaryRule) = GetTransferToBeneficiaryRules(oDataBlock, oUT.Typ, mdTypes.MakeInt(oAddress.Typ), oContract.Owner)
            ' With no matching rule nothing is copied at any level.
            If arrTBRule Is Nothing OrElse arrTBRule.Count = 0 Then
                Return nRet
            End If

            'Kunde => Kunde Ereignisse
            TransferEvents(oDataBlock,
                           oUT,
                           oCustomer.Identifier,
                           New clRowIdentifier(oTargetContract.KundenNr, eAgentur.xtbl.KU.Table),
                           (From oRule In arrTBRule
                            Where oRule.Level = "10" AndAlso mdTools.IsNotEmpty(oRule.DMSType)
                            Select oRule.DMSType).ToList())

            'Kunde => Kunde Eigenschaften
            TransferProperties(oDataBlock,
                               oUT,
                               oCustomer.Identifier,
                               New clRowIdentifier(oTargetContract.KundenNr, eAgentur.xtbl.KU.Table),
                               (From oRule In arrTBRule
                                Where oRule.Level = "10" AndAlso
                                      mdTools.IsNotEmpty(oRule.PropertyType)
                                Select oRule.PropertyType).ToList())

            'Vertragspartner => Vertragspartner Ereignisse
            TransferEvents(oDataBlock,
                           oUT,
                           New clRowIdentifier(oCustomer.Key, oContract.Owner, "80"),
                           New clRowIdentifier(oTargetContract.KundenNr, oTargetContract.Owner, "80"),
                           (From oRule In arrTBRule
                            Where oRule.Level = "80" AndAlso mdTools.IsNotEmpty(oRule.DMSType)
                            Select oRule.DMSType).ToList())

            'Vertragspartner => Vertragspartner Eigenschaften
            TransferProperties(oDataBlock,
                               oUT,
                               New clRowIdentifier(oCustomer.Key, oContract.Owner, "80"),
                               New clRowIdentifier(oTargetContract.KundenNr, oTargetContract.Owner, "80"),
                               (From oRule In arrTBRule
                                Where oRule.Level = "80" AndAlso
                                      mdTools.IsNotEmpty(oRule.PropertyType)
                                Select oRule.PropertyType).ToList())

            'Vertr => Vertr Ereignisse
            TransferEvents(oDataBlock,
                           oUT,
                           oContract.Identifier,
                           oTargetContract.Identifier,
                           (From oRule In arrTBRule
                            Where oRule.Level = "20" AndAlso mdTools.IsNotEmpty(oRule.DMSType)
                            Select oRule.DMSType).ToList())


            'Vertr => Vertr Eigenschaften
            TransferProperties(oDataBlock,
                               oUT,
                               oContract.Identifier,
                               oTargetContract.Identifier,
                               (From oRule In arrTBRule
                                Where oRule.Level = "20" AndAlso
                                      mdTools.IsNotEmpty(oRule.PropertyType)
                                Select oRule.PropertyType).ToList())

        End If
        Return nRet
    End Function

    ''' <summary>
    ''' Clones each payment plan item into ZI and each payment value into ZT, pointing the copies at
    ''' the target contract. Value amounts are scaled by nShare. Returns the sum of the Count of
    ''' what the two bulk saves return. The target's forecast is then refreshed. A failure there is
    ''' shown to the user instead of being thrown, and the saved copies stay.
    ''' </summary>
    Private Shared Function CreateTransferPaymentPlan(ByVal oDataBlock As clDataBlock,
                                                      ByVal oProgress As clProgressCallback,
                                                      ByVal arrPaymentPlanItems As clRowData(),
                                                      ByVal arrPaymentPlanValues As clPaymentPlanValue(),
                                                      ByVal oUT As clUebertragung,
                                                      ByVal oContract As clContract,
                                                      ByVal oTargetContract As clContract,
                                                      Optional ByVal nShare As Double = 0) As Integer
        Dim nRet As Integer = 0

        ' Without a target contract or at least one item, nothing is copied. This holds even when
        ' payment values were passed in.
        If oTargetContract IsNot Nothing AndAlso arrPaymentPlanItems IsNot Nothing AndAlso arrPaymentPlanItems.Length > 0 Then
            Dim oRowObjectBulk As New clRowObjectsBulk
            Dim dicMapKeys As New Dictionary(Of String, String)
            For Each ppi In arrPaymentPlanItems
                ' Each clone draws a new key from the ZI counter. 6Q36Q then records which source
                ' item it came from.
                Dim oNRD As clRowData = ppi.CloneForAddNew(eAgentur.xtbl.ZI.Table.GetCounterValue(oDataBlock))
                oNRD.SetFieldData("6Q36Q", ppi.Key, False)
                oNRD.SetFieldData("6Q620", oTargetContract.Key, False)
                oNRD.SaveBulk(oRowObjectBulk)
                ' Dictionary.Add throws on a repeated source key, so each item key must be unique
                ' in arrPaymentPlanItems.
                dicMapKeys.Add(ppi.Key, oNRD.Key)
            Next

            ' Items are saved in their own bulk before the values are built.
            nRet += oRowObjectBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing).Count

            'arrPaymentPlanValues
            oRowObjectBulk = New clRowObjectsBulk
            If arrPaymentPlanValues IsNot Nothing AndAlso arrPaymentPlanValues.Length > 0 Then
                For Each ppv In arrPaymentPlanValues
                    Dim dAmount As Decimal = CDec(ppv.Amount.Value)
                    ' Anteil berücksichtigen
                    dAmount = eAgentur.clUebertragung.GetShareOfPaymentPlanValue(ppv.Key, dAmount, nShare)
                    ' Like the items, each value copy gets a fresh ZT counter key. 6R66R then
                    ' keeps the source value's key.
                    Dim oNRD As clRowData = ppv.Row.CloneForAddNew(eAgentur.xtbl.ZT.Table.GetCounterValue(oDataBlock))
                    oNRD.SetFieldData("6R800", dAmount, False)
                    oNRD.SetFieldData("6R66R", ppv.Key, False)
                    oNRD.SetFieldData("6R620", oTargetContract.Key, False)
                    ' If a value refers to an item that was copied, the reference moves to the
                    ' copy: source item "A" cloned as "B" turns 6R66Q "A" into "B". References to
                    ' items not in the map, and empty references, stay unchanged.
                    If Not oNRD.FieldData("6R66Q", Nothing).Empty Then
                        If dicMapKeys.ContainsKey(oNRD.FieldData("6R66Q", Nothing).ValueString) Then
                            oNRD.SetFieldData("6R66Q", dicMapKeys(oNRD.FieldData("6R66Q", Nothing).ValueString), False)
                        End If
                    End If
                    oNRD.SaveBulk(oRowObjectBulk)
                Next
            End If

            nRet += oRowObjectBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing).Count

            ' Runs after both saves so the forecast is computed from the copied plan.
            Try
                UpdateForecast(oDataBlock, oTargetContract.Identifier)
            Catch ex As Exception
                Dim strCaption As String = _T("Konfigurations-Fehler", Nothing)
                Dim strInstruction As String = _TF("Konfigurations-Fehler beim Zahlungsplan")
                Dim strMsg As String = _TF("Beim übertragenen Zahlplan vom Vertrag {0} konnte das Zahltableau nicht aktualisiert werden. Überprüfen Sie den Zahlplan des Vertrags!", oTargetContract.Key)
                If oProgress IsNot Nothing Then
                    Dim msgPart As New clUserInteraction.clPart("config_paymentplan_error") With {
                        .Title = strCaption, .Message = strInstruction, .Details = strMsg
                    }
                    ' .Result blocks until the user interaction finishes. The answer itself is not
                    ' used.
                    Dim result = oProgress.ShowUserActionAsync(New clUserInteraction With {.Parts = {msgPart}, .Style = New clUserInteraction.clStyle With {.Icon = "warn"}}).Result
                Else
                    ' Without a progress callback the message is shown directly as a task dialog.
                    ShowInfo(Nothing, strCaption, strInstruction, strMsg, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                End If

            End Try
        End If

        Return nRet
    End Function

    ''' <summary>
    ''' Setzt das Label "Zahlung übertragen" auf Zahlungen der Altvertrags.
    ''' </summary>
    ''' <param name="oDataBlock">DB</param>
    ''' <param name="arrPaymentPlanValues">Mappen von Zahldaten der Altvertrags</param>
    Private Shared Function SetPaymentPlanTransferred(ByVal oDataBlock As clDataBlock,
                                                      ByVal arrPaymentPlanValues As clPaymentPlanValue()) As Integer
        ' An empty or Nothing array still saves an empty bulk, and its Count is returned.
        Dim oRowObjectBulk As New clRowObjectsBulk
        If arrPaymentPlanValues IsNot Nothing AndAlso arrPaymentPlanValues.Length > 0 Then
            For Each ppv In arrPaymentPlanValues
                ' A missing flags value is treated as 0 so the bit can be set on a defined number.
                If Not ppv.Flags.HasValue Then
                    ppv.Flags = 0
                End If

                ' Bit 2 is applied to the existing flags value rather than to 0, so earlier flags
                ' are passed into SetBit.
                ppv.Flags = CInt(mdTools.SetBit(ppv.Flags.Value, 2))
                ppv.SaveBulk(oRowObjectBulk)
            Next
        End If
        Return oRowObjectBulk.Save(oDataBlock, Nothing, Nothing, False, Nothing).Count
    End Function

    ''' <summary>
    ''' Runs only when oUT.Typ names a transfer type whose category is BankAccount_PayOut and a
    ''' target contract exists. It looks for active bank accounts of the target customer's address.
    ''' If exactly one is found, it creates one ZK usage row that links that account to the target
    ''' contract with the payout purposes.
    ''' </summary>
    Private Shared Sub CreatePayOutBankAccountUsagesForOneActiveBankAccount(ByVal oDataBlock As clDataBlock,
                                                                            ByVal oUT As clUebertragung,
                                                                            ByVal oTargetcontract As clContract)
        Dim oTransferType As clTransferType = Nothing

        If mdTools.IsNotEmpty(oUT.Typ) Then
            ' The transfer type is read from UA by oUT.Typ. With an empty Typ it stays Nothing,
            ' and the method ends at the next check.
            oTransferType = New clTransferType(oDataBlock, oDataBlock.GetRow(New clRowIdentifier(oUT.Typ, eAgentur.xtbl.UA.Table), False, False))
        End If

        If oTransferType IsNot Nothing AndAlso
           oTransferType.Category.IsAnyOf(clUebertragung.enTransferCategory.BankAccount_PayOut) AndAlso
           oTargetcontract IsNot Nothing Then
            Dim oAddress As clAddress = oTargetcontract.GetCustomer().Address
            ' Bank accounts are matched on the target customer's address key and owner, with B2807
            ' equal to 0 and B2808 empty or null.
            Dim oSQLQueryNew As New clSQLQueryNew(eAgentur.xtbl.KV.Table, enSqlFlags.None)
            oSQLQueryNew.Where.AddSimplePart("B26B0", oAddress.Key)
            oSQLQueryNew.Where.AddSimplePart("B2999", oAddress.Owner)
            oSQLQueryNew.Where.AddSimplePart("B2807", 0)
            oSQLQueryNew.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("B2808"))

            ' With the second-set-of-eyes setting on, an account also needs a non-empty B2911 and
            ' a non-null B2910 to count.
            If mdGlobals.Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
                oSQLQueryNew.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B2911")) 'Gegenprüfung B2911
                oSQLQueryNew.Where.AddSimplePart("B2910", vbNullString, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))  'Gegenprüfung Check durch B2910
            End If

            Dim colRD As List(Of clRowData) = oSQLQueryNew.GetRowDataList(oDataBlock)
            ' Zero or several matching accounts create nothing. A single match is linked
            ' automatically.
            If colRD.Count = 1 Then
                'Es gibt nur 1 aktivem BankAccount (auch keine Kontonummer an dieser LastLink)
                'Bei Kontonummer (eine oder mehr) trift diese Automatik nicht zu, dass die Kontonummer 
                'verschmelzen. die kann durch den Betreuer genauer ausgewält werden.
                'Welche konnte man sehen (Beneficiary, ...)
                'Prüfen, ob KontoZwek LastLinks "PayOut" auf U, O, P, Q, R, W, V, X
                Dim oSQLQueryNewLL As New clSQLQueryNew(eAgentur.xtbl.LL.Table, enSqlFlags.None)
                ' Only the 73801 values of the "KontoZweck" LastLinks entries are read, limited to
                ' the codes 8 to 15.
                oSQLQueryNewLL.Fields.Add("73801")
                oSQLQueryNewLL.Where.AddSimplePart("73679", "KontoZweck")
                oSQLQueryNewLL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("73801", New String() {"8",
                                                                                                      "9",
                                                                                                      "10",
                                                                                                      "11",
                                                                                                      "12",
                                                                                                      "13",
                                                                                                      "14",
                                                                                                      "15"}))
                Dim arrRet = oDataBlock.GetDataEngine().GetListFromQuery(oSQLQueryNewLL, False, False, Nothing, True, -1)

                ' If no purpose codes are configured, no usage row is created even when one
                ' account was found.
                If arrRet IsNot Nothing AndAlso arrRet.Length > 0 Then
                    'Es wurde twas gefunden: KontoZweckEinträge zum anlegen
                    Dim oRowUsage As clRowData = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.ZK.Table, Nothing)
                    oRowUsage.SetFieldData("19610", oTargetcontract.KundenNr, False)
                    oRowUsage.SetFieldData("19620", oTargetcontract.Key, False)
                    oRowUsage.SetFieldData("19720", oTargetcontract.Owner, False)
                    Dim kz As Integer = 0

                    For Each li In arrRet
                        ' Each returned code is used as a bit index on kz. Codes 8 and 10 give
                        ' SetBit(SetBit(0, 8), 10), which is stored in 19800.
                        kz = CInt(mdTools.SetBit(kz, mdTypes.MakeInt(li)))
                    Next

                    oRowUsage.SetFieldData("19800", kz, False)
                    ' 196B2 links the usage to the single bank account found above.
                    oRowUsage.SetFieldData("196B2", colRD(0).Key, False)
                    ' Saved directly rather than through a bulk, since it is a single row.
                    oRowUsage.Save(oDataBlock, Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads CL rules where 6V807 is true and the transfer type and product match. 6V6B9 must be
    ''' either empty or equal to the person type, so rules without a person type apply to every
    ''' address type. An empty list is returned when none match.
    ''' </summary>
    Private Shared Function GetTransferToBeneficiaryRules(ByVal oDataBlock As clDataBlock,
                                                          ByVal strTransferType As String,
                                                          ByVal nPersonType As Integer,
                                                          ByVal strProduct As String) As List(Of clTransferToBeneficiaryRule)
        Dim colRules As New List(Of clTransferToBeneficiaryRule)
        Dim oSQLQueryNew As New clSQLQueryNew(eAgentur.xtbl.CL.Table, enSqlFlags.None)
        oSQLQueryNew.Where.AddSimplePart("6V807", True)
        oSQLQueryNew.Where.AddSimplePart("6V66U", strTransferType)
        oSQLQueryNew.Where.AddSimplePart("6V999", strProduct)
        ' OR filter, so the two 6V6B9 alternatives are joined with OR while the other conditions
        ' stay ANDed.
        Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
        oFilter.AddSimplePart("6V6B9", Nothing)
        oFilter.AddSimplePart("6V6B9", nPersonType)
        oSQLQueryNew.Where.Parts.Add(oFilter)
        colRules.AddRange(oSQLQueryNew.GetRows(Of clTransferToBeneficiaryRule)(oDataBlock,
                                                                               Function(db As clDataBlock, rd As clRowData) New clTransferToBeneficiaryRule(db, rd)))
        Return colRules
    End Function

    ''' <summary>
    ''' Copies events of the given DMS types from riSource to riTarget and does nothing for an empty
    ''' or Nothing list. With central events on, ER rows joined with EE and FI are read by source
    ''' identifier. Otherwise the archive table for the source table ID is read. Every copy is
    ''' collected and saved in one bulk at the end.
    ''' </summary>
    Private Shared Sub TransferEvents(ByVal oDataBlock As clDataBlock,
                                      ByVal oUT As clUebertragung,
                                      ByVal riSource As clRowIdentifier,
                                      ByVal riTarget As clRowIdentifier,
                                      ByVal colDMSTypes As List(Of String))
        If colDMSTypes IsNot Nothing AndAlso colDMSTypes.Count <> 0 Then
            Dim oRowObjectBulk As New clRowObjectsBulk
            If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                Dim oSQLQueryEvents As New clSQLQueryNew(eAgentur.xtbl.ER.Table, enSqlFlags.None)
                oSQLQueryEvents.Fields.AddRange(eAgentur.xtbl.ER.Table.Fields)
                oSQLQueryEvents.From.AddTable(eAgentur.xtbl.EE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                oSQLQueryEvents.From.AddTable(eAgentur.xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                oSQLQueryEvents.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7Q806", colDMSTypes.ToArray()))
                oSQLQueryEvents.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riSource, "7L801", "7L802", "7L800"))
                For Each oEventRow As clRowData In oSQLQueryEvents.GetRowDataList(oDataBlock)
                    ' For customer and contract-partner sources, a row is skipped when the target
                    ' already has an event with the same 7L67K and owner. Contract-level rows are
                    ' copied each time.
                    If riSource.TableID.IsAnyOf("80", "10") Then
                        Dim oSQLQueryCount As New clSQLQueryNew(eAgentur.xtbl.ER.Table, enSqlFlags.None)
                        oSQLQueryCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7L000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                        oSQLQueryCount.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "7L801", "7L802", "7L800"))
                        oSQLQueryCount.Where.AddSimplePart("7L67K", oEventRow.FieldData("7L67K", Nothing).ValueString)
                        oSQLQueryCount.Where.AddSimplePart("7L999", oEventRow.Owner)
                        If oDataBlock.GetDataEngine().GetIntFromQuery(oSQLQueryCount, False, Nothing) > 0 Then
                            Continue For
                        End If
                    End If
                    ' The clone gets a new ER counter key. Key, owner and table ID are then
                    ' pointed at the target.
                    Dim oNRD As clRowData = oEventRow.CloneForAddNew(eAgentur.xtbl.ER.Table.GetCounterValue(oDataBlock))
                    oNRD.SetFieldData("7L801", riTarget.Key, False)
                    oNRD.SetFieldData("7L802", riTarget.Owner, False)
                    oNRD.SetFieldData("7L800", riTarget.TableID, False)
                    oNRD.SaveBulk(oRowObjectBulk)
                Next
            Else
                ' The archive configuration supplies the archive table and its key, owner,
                ' DMS-type and source fields for the source table ID.
                Dim oArchiveConfig As New clArchive.clArchiveConfig(riSource.TableID)
                Dim oSQLQueryArchive As New clSQLQueryNew(oArchiveConfig.ArchiveTable, enSqlFlags.None)
                oSQLQueryArchive.Where.AddSimplePart(oArchiveConfig.KeyFieldID, riSource.Key)
                oSQLQueryArchive.Where.AddSimplePart(oArchiveConfig.ArchiveTable.OwnerField, riSource.Owner)
                oSQLQueryArchive.Where.Parts.Add(New clSQLQueryNew.clConditionIn(oArchiveConfig.DMSTypFieldID, colDMSTypes.ToArray()))
                For Each oArchiveRow As clRowData In oSQLQueryArchive.GetRowDataList(oDataBlock)
                    ' Customer and contract-partner archive rows are skipped when the target
                    ' already holds archive entries whose source is a transfer ("6T"). Those
                    ' transfers are found through the VT join on 6T620 = 20000 and 6T999 = 20999,
                    ' with 20610 equal to the source key.
                    If riSource.TableID.IsAnyOf("80", "10") Then
                        Dim oSQLQueryCount As New clSQLQueryNew(oArchiveConfig.ArchiveTable, enSqlFlags.None)
                        oSQLQueryCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(oArchiveConfig.ArchiveTable.KeyField, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                        oSQLQueryCount.Where.AddSimplePart(oArchiveConfig.KeyFieldID, riTarget.Key)
                        oSQLQueryCount.Where.AddSimplePart(oArchiveConfig.ArchiveTable.OwnerField, riTarget.Owner)
                        Dim oSQLQueryTransfers As New clSQLQueryNew(eAgentur.xtbl.UT.Table, enSqlFlags.None)
                        oSQLQueryTransfers.Fields.Add("6T000")
                        oSQLQueryTransfers.From.AddTable(eAgentur.xtbl.VT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("6T", "20", "6T620", "20000", "6T999", "20999", Nothing, True, False, False, True, False, False))
                        oSQLQueryTransfers.Where.AddSimplePart("20610", riSource.Key)
                        ' The owner restriction on transfers is added only when the source table
                        ' is owned per product.
                        If riSource.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                            oSQLQueryTransfers.Where.AddSimplePart("6T999", riSource.Owner)
                        End If
                        ' The count is limited to archive rows whose source ID is among the
                        ' transfer keys from the subquery.
                        oSQLQueryCount.Where.AddSimpleInPart(oArchiveConfig.SourceIDFieldID, oSQLQueryTransfers)
                        If riSource.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                            oSQLQueryCount.Where.AddSimplePart(oArchiveConfig.SourceTableFieldID, riSource.Owner)
                        End If
                        oSQLQueryCount.Where.AddSimplePart(oArchiveConfig.SourceTableFieldID, "6T")
                        If oDataBlock.GetDataEngine().GetIntFromQuery(oSQLQueryCount, False, Nothing) > 0 Then
                            Continue For
                        End If
                    End If
                    ' Archive copies keep the source row's data, but key and owner are set to the
                    ' target. Unlike the central branch, no table ID field is set.
                    Dim oNRD As clRowData = oArchiveRow.CloneForAddNew(oArchiveConfig.ArchiveTable.GetCounterValue(oDataBlock))
                    oNRD.SetFieldData(oArchiveConfig.KeyFieldID, riTarget.Key, False)
                    oNRD.SetFieldData(oArchiveConfig.ArchiveTable.OwnerField, riTarget.Owner)
                    oNRD.SaveBulk(oRowObjectBulk)
                Next
            End If
            ' A single save commits all copied events or archive rows together.
            oRowObjectBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
        End If
    End Sub

End Class
