' Removes rows tied to a transfer record or its target contract: events, properties and projects,
' plus the target's payment plan values and items, and it clears a flag bit on the source
' contract's payment plan values. Each routine queries rows by contract key and owner or by the
' transfer's identifier, queues changes in a clRowObjectsBulk, and saves that bulk once.
' LogProgress is called only when something was queued or saved.
' RevokeTransferedPropertiesAndEvents follows one of two storage schemes, chosen by
' Settings.DBProps.UseCentralEvents. DeleteTargetPaymentPlan must save its key updates before it
' deletes any values.
Imports mimevelCrypt
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports Veldevik.Syntax.Parsers.Tools
Imports eAgentur.BL.Models.Shared
Imports eAgentur.BL.Models.UebertragungAVB
Imports mimevel.apiclient
Imports eAgentur.BL.Models.UebertragungWMG
Imports eAgentur.BL.Models.UebertragungVIS
Imports eAgentur.BL.Models.Paging
Imports eAgentur.BL.Models.UebertragungWMGDPF

Partial Public Class clUebertragung
    Inherits clRowObjectsBase
#Region "Deprecated Functions"

#End Region

#Region "Transfer and revove properties and event on contract transfers"


    ''' <summary>
    ''' Does nothing when oTargetContract is Nothing. Target rows are not removed wholesale: in
    ''' central mode an event is deleted only if its 7L67K value also occurs on the matching
    ''' source-side event, so target events with no source counterpart survive. All deletions go
    ''' into one bulk, which is saved at the end.
    ''' </summary>
    Private Shared Sub RevokeTransferedPropertiesAndEvents(oDataBlock As clDataBlock, oUT As clUebertragung, oTargetContract As clContract, oLog As Object, oProgress As clProgressCallback)
        If oTargetContract IsNot Nothing Then
            Dim oBulk As New clRowObjectsBulk

            If Settings.DBProps.UseCentralEvents.Value Then
                Dim oSourceContract As New clContract(oDataBlock, oUT.QuellVertragsNr, oUT.Owner)
                ' Despite the variable name, this holds the source contract's customer number, and
                ' the contract lookup in Q2 below uses it.
                Dim sTargetKundennummer As String = oSourceContract.KundenNr

                'Qualifizierte Ereignisse löschen
                Dim Q As New clSQLQueryNew(xtbl.ER.Table)
                Q.Fields.Add("7L67K")
                Q.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oSourceContract.Identifier, "7L801", "7L802", "7L800"))
                ' Restricts source events to the source's BEA field value, falling back to
                ' Settings.UID when that value is empty. Q is only used as a subquery and is never
                ' read on its own.
                Q.Where.AddSimplePart("7L999", mdTools.Coalesce(oSourceContract.GetFieldData(oDataBlock.xta.ERList.BEAField).ValueString, Settings.UID))

                Dim Q1 As New clSQLQueryNew(xtbl.ER.Table)
                Q1.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTargetContract.Identifier, "7L801", "7L802", "7L800"))
                ' Q becomes an IN subquery, so this deletes only target events whose 7L67K matches
                ' a source event of the same scope.
                Q1.Where.AddSimpleInPart("7L67K", Q)
                Q1.Where.AddSimplePart("7L999", mdTools.Coalesce(oTargetContract.GetFieldData(oDataBlock.xta.ERList.BEAField).ValueString, Settings.UID))
                For Each oEvent In Q1.GetRowDataList(oDataBlock)
                    oEvent.DeleteBulk(oBulk)
                Next

                ' Finds the customer's other contracts, excluding the source itself. Their
                ' identifiers are ORed into oFilter on the 6T620 and 6T999 columns.
                Dim Q2 As New clSQLQueryNew(xtbl.VT.Table)
                Q2.Fields.Add("20000")
                Q2.Fields.Add("20610")
                Q2.Fields.Add("20999")
                Q2.Where.AddSimplePart("20610", sTargetKundennummer)
                Q2.Where.AddSimplePart("20000", oSourceContract.Key, enClause_Operator.Clause_NotEqual)
                Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                For Each oRD In Q2.GetRowDataList(oDataBlock)
                    oFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRD.Identifier, "6T620", "6T999"))
                Next
                ' With no other contracts the filter stays empty, so no customer-level or
                ' adviser-level events are removed.
                If oFilter.Parts.Count > 0 Then
                    Dim Q2A As New clSQLQueryNew(xtbl.UT.Table)
                    ' Counts UT rows for the target customer that point at one of those other
                    ' contracts, excluding the source key. The customer-level (KU) events below
                    ' are deleted only when this count is nonzero.
                    Q2A.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                    Q2A.Where.AddSimplePart("6T610", oTargetContract.KundenNr)
                    Q2A.Where.AddSimplePart("6T620", oSourceContract.Key, enClause_Operator.Clause_NotEqual)
                    Q2A.Where.Parts.Add(oFilter)
                    If oDataBlock.GetDataEngine.GetIntFromQuery(Q2A) > 0 Then
                        'Q Verträge löschen
                        Q = New clSQLQueryNew(xtbl.ER.Table)
                        Q.Fields.Add("7L67K")
                        Q.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oSourceContract.KundenNr, xtbl.KU.Table), "7L801", "7L802", "7L800"))
                        Q.Where.AddSimplePart("7L999", mdTools.Coalesce(oSourceContract.GetFieldData(oDataBlock.xta.ERList.BEAField).ValueString, Settings.UID))

                        Q1 = New clSQLQueryNew(xtbl.ER.Table)
                        Q1.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oTargetContract.KundenNr, xtbl.KU.Table), "7L801", "7L802", "7L800"))
                        Q1.Where.AddSimpleInPart("7L67K", Q)
                        Q1.Where.AddSimplePart("7L999", mdTools.Coalesce(oTargetContract.GetFieldData(oDataBlock.xta.ERList.BEAField).ValueString, Settings.UID))
                        For Each oEvent In Q1.GetRowDataList(oDataBlock)
                            oEvent.DeleteBulk(oBulk)
                        Next
                    End If

                    ' This adds a condition to the same Q2A, so the second count is a subset of
                    ' the first. It is nonzero only if one of the matching rows also belongs to
                    ' the transfer's owner.
                    Q2A.Where.AddSimplePart("6T999", oUT.Owner)

                    If oDataBlock.GetDataEngine.GetIntFromQuery(Q2A) > 0 Then
                        'Q Berater löschen
                        Q = New clSQLQueryNew(xtbl.ER.Table)
                        Q.Fields.Add("7L67K")
                        ' The identifier is built from customer number, owner and "80", so this
                        ' scope is tied to both the customer and the owner. The same 7L67K
                        ' matching as above applies.
                        Q.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oSourceContract.KundenNr, oSourceContract.Owner, "80"), "7L801", "7L802", "7L800"))
                        Q.Where.AddSimplePart("7L999", mdTools.Coalesce(oSourceContract.GetFieldData(oDataBlock.xta.ERList.BEAField).ValueString, Settings.UID))

                        Q1 = New clSQLQueryNew(xtbl.ER.Table)
                        Q1.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oTargetContract.KundenNr, oTargetContract.Owner, "80"), "7L801", "7L802", "7L800"))
                        Q1.Where.AddSimpleInPart("7L67K", Q)
                        Q1.Where.AddSimplePart("7L999", mdTools.Coalesce(oTargetContract.GetFieldData(oDataBlock.xta.ERList.BEAField).ValueString, Settings.UID))
                        For Each oEvent In Q1.GetRowDataList(oDataBlock)
                            oEvent.DeleteBulk(oBulk)
                        Next
                    End If
                End If

                'Projekt löschen
                Dim Q4 As New clSQLQueryNew(xtbl.PJ.Table)
                ' In central mode, projects linked to the transfer record are also removed,
                ' whether or not any events matched.
                Q4.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "7M808", "7M809", "7M807"))
                For Each oRD In Q4.GetRowDataList(oDataBlock)
                    oRD.DeleteBulk(oBulk)
                Next
            Else 'Property und Events löschen
                'Eigenschaften löschen
                Dim Q1 As New clSQLQueryNew(xtbl.EK.Table)
                ' Without central events, all EK and EV rows linked to the transfer record are
                ' deleted directly, with no source/target comparison.
                Q1.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "72807", "72808", "72806"))
                For Each oRD In Q1.GetRowDataList(oDataBlock)
                    oRD.DeleteBulk(oBulk)
                Next

                'Event löschen
                Dim Q2 As New clSQLQueryNew(xtbl.EV.Table)
                Q2.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUT.Identifier, "70807", "70808", "70806"))
                For Each oRD In Q2.GetRowDataList(oDataBlock)
                    oRD.DeleteBulk(oBulk)
                Next
            End If

            ' The save and the log entry are skipped when nothing was queued.
            If oBulk.DeleteList.Count > 0 Then
                LogProgress(_TF("Übertragene Ereignisse und Eigenschaften löschen ({0} Einträge)", oBulk.DeleteList.Count), oLog, oProgress)
                oBulk.Save(oDataBlock)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Deletes the target contract's payment plan values (ZT) and items (ZI), matched by key and
    ''' owner.
    ''' </summary>
    Private Shared Sub DeleteTargetPaymentPlan(oDataBlock As clDataBlock, oTargetContract As clContract, oLog As Object, oProgress As clProgressCallback)
        Dim Q As New clSQLQueryNew(xtbl.ZT.Table)
        Q.Where.AddSimplePart("6R620", oTargetContract.Key)
        Q.Where.AddSimplePart("6R999", oTargetContract.Owner)
        Dim oZTList As List(Of clPaymentPlanValue) = Q.GetRows(Of clPaymentPlanValue)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clPaymentPlanValue(db, rd))

        Dim oBulk As New clRowObjectsBulk
        For Each oZT In oZTList
            ' Checks a value only when it has both a fund transaction key and a parent. If the
            ' parent row with the same owner carries the same 6R660 key, the child's key is
            ' cleared first.
            If IsNotEmpty(oZT.FondsTransactionKey) AndAlso IsNotEmpty(oZT.ParentID) Then
                Dim Q2 As New clSQLQueryNew(xtbl.ZT.Table)
                Q2.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6R000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                Q2.Where.AddSimplePart("6R000", oZT.ParentID)
                Q2.Where.AddSimplePart("6R999", oZT.Owner)
                Q2.Where.AddSimplePart("6R660", oZT.FondsTransactionKey)
                ' GetIntFromQuery returns the DOMCount of matching parent rows, so any count above
                ' zero triggers the clear.
                If MakeInt(oDataBlock.GetDataEngine.GetIntFromQuery(Q2)) > 0 Then
                    oZT.FondsTransactionKey = Nothing
                    oZT.SaveBulk(oBulk)
                End If
            End If
        Next
        ' Saves the cleared keys before any delete is queued, so the updates are written ahead of
        ' the deletions.
        oBulk.Save(oDataBlock)

        For Each oZT In oZTList
            oZT.DeleteBulk(oBulk)
        Next
        If oBulk.DeleteList.Count > 0 Then
            LogProgress(_TF("Übertragene Zahlplan Werte löschen ({0} Einträge)", oBulk.DeleteList.Count), oLog, oProgress)
            oBulk.Save(oDataBlock)
        End If

        Dim Q3 As New clSQLQueryNew(xtbl.ZI.Table)
        Q3.Where.AddSimplePart("6Q620", oTargetContract.Key)
        Q3.Where.AddSimplePart("6Q999", oTargetContract.Owner)
        Dim oZIList As List(Of clPaymentPlanItem) = Q3.GetRows(Of clPaymentPlanItem)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clPaymentPlanItem(db, rd))

        ' A fresh bulk keeps the logged count limited to items.
        oBulk = New clRowObjectsBulk
        For Each oZI In oZIList
            oZI.DeleteBulk(oBulk)
        Next
        If oBulk.DeleteList.Count > 0 Then
            LogProgress(_TF("Übertragene Zahlplan Elemente löschen ({0} Einträge)", oBulk.DeleteList.Count), oLog, oProgress)
            oBulk.Save(oDataBlock)
        End If

    End Sub

    ''' <summary>
    ''' Clears bit 2 of Flags on every source payment plan value that has flags. Values whose Flags
    ''' is Nothing are left unchanged.
    ''' </summary>
    Private Shared Sub RevokePaymentPlan(oDataBlock As clDataBlock, oSourceContract As clContract, oLog As Object, oProgress As clProgressCallback)
        Dim Q As New clSQLQueryNew(xtbl.ZT.Table)
        Q.Where.AddSimplePart("6R620", oSourceContract.Key)
        Q.Where.AddSimplePart("6R999", oSourceContract.Owner)
        Dim oBulk As New clRowObjectsBulk
        Dim oZTList As List(Of clPaymentPlanValue) = Q.GetRows(Of clPaymentPlanValue)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clPaymentPlanValue(db, rd))

        For Each oZT In oZTList
            'Hier könnten wir auch prüfen, ob ein in Beleg enthaltener Wert wirklich bestätigt wurde. Wir gehen aber mal davon aus, dass der NetV nur das bestätigte erhält
            If oZT.Flags IsNot Nothing Then
                oZT.Flags = ClearBit(oZT.Flags.Value, 2)
                ' Any value with flags is queued, even when bit 2 was already clear.
                oZT.SaveBulk(oBulk)
            End If
        Next
        ' The count comes from the saved result rather than from the queue, and it is logged only
        ' after the save.
        Dim iCount As Integer = oBulk.Save(oDataBlock).Count
        If iCount > 0 Then
            LogProgress(_TF("Zahlungsplanwerte zurücksetzen ({0} Einträge)", iCount), oLog, oProgress)
        End If
    End Sub


#End Region

End Class
