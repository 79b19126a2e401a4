' Changes a record's identity (key and owner) inside one SQL transaction and carries the new ID
' into every record that points at it, either by rewriting the referencing fields or by
' recursively changing the referencing record's own ID. ChangeOrEliminateRecord drives the work:
' it checks preconditions, calls ChangeReferencingRecordID for the WV table and then for every
' mapped table, and deletes the old row. ChangeReferencingRecordID finds referencing rows through
' triple joins and join maps, and ChangeReferencingRecordIDs decides per row how it follows the
' change. The GetReferencingRecords overloads collect referencing and blocking records in chunked
' queries, optionally recursively. The remaining members prepare new rows, write log entries and
' redirect table/key references.
Option Compare Text
Option Strict On

Imports System.Collections.Concurrent
Imports mimevel.common.csharp
Imports System.Data.SqlClient
Imports Veldevik.Syntax.Parsers.Advanced
Imports System.ServiceModel
Imports mimevel.ericclient
Imports mimevel.enums
Imports mimevel.einvoice.SupplierInvoices
Imports System.Runtime.CompilerServices

Partial Public Class clDataEngine
    Implements IDisposable

    ''' <summary>
    ''' The table name comes from TableMap and the statement has no where clause, so every row of
    ''' that SQL table is removed.
    ''' </summary>
    Public Sub DeleteTable(ByVal strTableID As String)
        Dim strSQL As String
        strSQL = "delete from dbo." & Me.TableMap(strTableID).SQLTableName
        ExecLayer.Execute(strSQL)
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: validate the key, open a transaction, stop if a dirty
    ''' deleted-table entry or a blocking WV row exists, re-point WV references, optionally copy the
    ''' record, re-point references in all mapped tables, delete the old row, confirm it is gone,
    ''' then commit. Every early return leaves the transaction open, so Finally rolls it back.
    ''' CopyData results map as follows: 0 continues, 1 gives enIDAlreadyExists, 2 or any other
    ''' value gives enCannotChangeID.
    ''' </summary>
    Private Function ChangeOrEliminateRecord(oDataBlock As clDataBlock, ByVal oRecord As clRowData, ByVal oNewID As clRowIdentifier, bCreateNewRecord As Boolean, oSaveSession As clDataBlock.clSaveSession) As clDataChangeResult

        ' The key is validated before any transaction is opened or CurrentTransactionInfo is
        ' touched, so a rejected key leaves no state to undo.
        If Not clCounter.ValidateKey(oNewID.Key, oNewID.TableID) Then Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, _T(""))

        Dim oSqlTrans As clExecLayer.clSqlTransaction = Nothing
        ' The caller's transaction info is saved so Finally can put it back after this method has
        ' replaced it.
        Dim oTransSave = oDataBlock.CurrentTransactionInfo
        Try
            Using SetHourglass()
                ' oSqlTrans stays non-Nothing until the commit has run, which is what tells
                ' Finally whether to roll back.
                oSqlTrans = ExecLayer.TryBeginTrans

                ' While the change runs, the data block exposes which record is changing and its
                ' target ID to everything called from here.
                oDataBlock.CurrentTransactionInfo = New clChangeOrEleminateRecordTransactionInfo(oRecord, oNewID)

                ' check for unsynchronized dirty records in deleted tables with ID <oRecord.ID>
                If CheckUnsynchronizedDeletedRecordExists(oDataBlock, oNewID) Then
                    ' Returning here skips the commit, so the transaction opened above is rolled
                    ' back in Finally.
                    Return New clDataChangeResult(enDataChangeResult.enTargetRecordDirtyInDeletedTable, _T(""))
                End If

                ' Counts WV rows of the table's default owner that are tied to this record; any
                ' hit aborts the change.
                Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
                oSQL.From.Table = xtbl.WV.Table
                oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("78000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                oSQL.Where.AddSimplePart("78999", xtbl.WV.Table.DefaultOwner)

                'new where-clause for processing actions which belong to an allowed sequence
                Dim oSubFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                ' The OR sub-filter holds the alternatives that can block: a 78815 value
                ' containing the record's serialized identifier, or, in a process-action context,
                ' a row linked to the record whose sequence is among the allowed ones.
                oSQL.Where.Parts.Add(oSubFilter)

                Dim onUnderWVConditions As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                onUnderWVConditions.AddSimplePart("78815", "", mdPublicEnums.enClause_Operator.Clause_NotEqual)
                ' The pattern wraps the serialized identifier in % on both sides, so it matches
                ' anywhere inside the field, e.g. when several identifiers are stored together.
                onUnderWVConditions.AddSimplePart("78815", "%" & oRecord.Identifier.Serialize & "%", mdPublicEnums.enClause_Operator.Clause_Like)
                oSubFilter.Parts.Add(onUnderWVConditions)

                ' The second alternative is added only when the saved info is a process-action
                ' info with at least one sequence; otherwise the sub-filter has a single part.
                If TypeOf oTransSave Is clProcessActionTransactionInfo Then
                    Dim oProcessActionTransInfo As clProcessActionTransactionInfo = CType(oTransSave, clProcessActionTransactionInfo)
                    If oProcessActionTransInfo.Sequences.Length > 0 Then
                        Dim onProcessActionSequence As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                        onProcessActionSequence.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRecord.Identifier, "78801", "78802", "78800"))
                        onProcessActionSequence.Parts.Add(New clSQLQueryNew.clConditionIn("78810", CObj(oProcessActionTransInfo.Sequences)))
                        oSubFilter.Parts.Add(onProcessActionSequence)
                    End If
                End If

                If oDataBlock.GetDataEngine.GetIntFromQuery(oSQL.GetSQL) > 0 Then
                    If oTransSave Is Nothing Then
                        Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, _T(""))
                    Else
                        Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, _T(""))
                    End If
                End If

                ' WV references are re-pointed before the copy, so this happens even when CopyData
                ' later rejects the new ID; the whole transaction is then rolled back.
                ChangeReferencingRecordID(oDataBlock, oRecord, oNewID, xtbl.WV.Table, oSaveSession)

                Dim lResult As Integer = 0
                ' With bCreateNewRecord False, lResult stays 0, so no copy is made and control
                ' goes straight to re-pointing and deleting.
                If bCreateNewRecord Then lResult = CopyData(oDataBlock, oRecord, oNewID, True)
                Select Case lResult
                    Case 0
                        ' Every mapped table is scanned for triple-join and join-map references to
                        ' the old record.
                        For Each oEntry As mdFieldmap.TableMap.Entry In Me.TableMap.Values
                            ChangeReferencingRecordID(oDataBlock, oRecord, oNewID, oEntry, oSaveSession)
                        Next
                        DeleteData_ChangeID(oDataBlock, oRecord, oNewID, oSaveSession)
                        ' After the old ID is deleted it must no longer exist; if it still does,
                        ' the change is reported as failed and rolled back.
                        If CheckIDExists(oRecord) Then
                            Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, _T(""))
                        End If
                    Case 1
                        Return New clDataChangeResult(enDataChangeResult.enIDAlreadyExists, _T(""))
                    Case 2
                        Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, _T(""))
                    Case Else
                        Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, "Unknown CopyData-Result " & lResult)
                End Select

                ExecLayer.CommitTrans(oSqlTrans)
                ' Clearing the handle after the commit keeps Finally from rolling back a committed
                ' transaction.
                oSqlTrans = Nothing
                Return New clDataChangeResult(enDataChangeResult.enDataChangeOK, Nothing)
            End Using

        Catch ex As Exception
            ' Exceptions become enCannotChangeID results carrying the message; Finally still rolls
            ' back and restores the transaction info.
            mdLogger.LogException("ChangeOrEliminateRecord", ex)
            Return New clDataChangeResult(enDataChangeResult.enCannotChangeID, ex.Message)
        Finally
            If oSqlTrans IsNot Nothing Then
                ExecLayer.RollbackTrans(oSqlTrans)
            End If

            ' When the saved info was empty or was itself a change-or-eliminate info, the slot
            ' ends up empty; any other caller info, such as a process-action info, is restored.
            If oTransSave Is Nothing OrElse TypeOf oTransSave Is clChangeOrEleminateRecordTransactionInfo Then
                oDataBlock.CurrentTransactionInfo = Nothing
            Else
                oDataBlock.CurrentTransactionInfo = oTransSave
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds its query from two field values, one the composite of table ID and key (table "80",
    ''' key "A1" gives "80_A1"), and requires 94901 to be non-null. It returns True when the query
    ''' yields a non-empty text value.
    ''' </summary>
    Private Function CheckUnsynchronizedDeletedRecordExists(oDataBlock As clDataBlock, rid As clRowIdentifier) As Boolean
        Dim onDeleted = New clSQLQueryNew({New clRowData.clFieldData("94000", rid.TableID & "_" & rid.Key), New clRowData.clFieldData("94900", 1)})
        onDeleted.Where.AddSimplePart("94901", DBNull.Value, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        Return IsNotEmpty(MakeText(oDataBlock.GetDataEngine.GetValueFromQuery(onDeleted)))
    End Function

    ''' <summary>
    ''' Works in two passes over oDestTable. The first pass uses the triple joins whose entry 0
    ''' names this table, with entries 1 to 3 naming its table-ID, key and owner fields. The second
    ''' pass uses join-map entries that point at the record's key field; matching rows are handed to
    ''' ChangeReferencingRecordIDs.
    ''' </summary>
    Private Sub ChangeReferencingRecordID(oDataBlock As clDataBlock, ByVal oRecord As clRowData, ByVal oNewID As clRowIdentifier, ByVal oDestTable As mdFieldmap.TableMap.Entry, oSaveSession As clDataBlock.clSaveSession)

        ' tripplejoins directly from TB
        For iIndex = 0 To oDataBlock.FieldMap.Tripplejoins.Length - 1
            If oDataBlock.FieldMap.Tripplejoins(iIndex)(0) = oDestTable.TableID Then
                Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
                oSQL.From.Table = oDestTable
                oSQL.Where.AddSimplePart(New clRowData.clFieldData(FieldMap(oDataBlock.FieldMap.Tripplejoins(iIndex)(1)), CObj(oRecord.TableID)))
                oSQL.Where.AddSimplePart(New clRowData.clFieldData(FieldMap(oDataBlock.FieldMap.Tripplejoins(iIndex)(2)), CObj(oRecord.Key)))
                oSQL.Where.AddSimplePart(New clRowData.clFieldData(FieldMap(oDataBlock.FieldMap.Tripplejoins(iIndex)(3)), CObj(oRecord.Owner)))

                oSQL.Fields.AddRange(oDestTable.NormalFields)
                oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(oDestTable.KeyField, True))

                Dim vData As clGetListData = Me.GetListNew(oSQL, -1, 0)

                If Not vData Is Nothing Then
                    For Each recRecord As clRowData In vData.Rows
                        ' Only the key and owner fields are rewritten; the table-ID field keeps
                        ' its value, so the reference stays on the same table under the new ID.
                        recRecord.SetFieldData(FieldMap(oDataBlock.FieldMap.Tripplejoins(iIndex)(2)), CObj(oNewID.Key))
                        recRecord.SetFieldData(FieldMap(oDataBlock.FieldMap.Tripplejoins(iIndex)(3)), CObj(oNewID.Owner))
                        ' Each row is marked changed before it is saved on its own with the
                        ' ChangeIDReferenceUpdate event type within the caller's save session.
                        Me.SetChanged(recRecord)

                        UpdateData_int(oDataBlock, Nothing, New clRowData() {recRecord}, GetUsernameForLogging(), clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate, Nothing, oSaveSession)
                    Next
                End If
            End If
        Next

        Dim oTab As mdFieldmap.TableMap.Entry = oRecord.Table
        Dim oMap As mdFieldmap.JoinMapCollection = oDestTable.JoinMap

        For Each oEntry As mdFieldmap.JoinMapEntry In oMap
            ' Only entries whose target is this record's table and its key field count; joins to
            ' other fields of the record are not followed here.
            If oEntry.Table2 = oTab.TableID AndAlso oEntry.Field2 = oTab.KeyField.FieldID Then
                Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
                oSQL.From.Table = oDestTable

                ' Rows are matched on the join's value and owner fields, both taken from the
                ' record's current (old) data.
                oSQL.Where.AddSimplePart(New clRowData.clFieldData(FieldMap(oEntry.Field1), CObj(oRecord.FieldData(oEntry.Field2, Nothing))))
                oSQL.Where.AddSimplePart(New clRowData.clFieldData(FieldMap(oEntry.Owner1), CObj(oRecord.FieldData(oEntry.Owner2, Nothing))))

                oSQL.Fields.AddRange(oDestTable.NormalFields)
                oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(oDestTable.KeyField, True))

                ' For table 78, rows must also have 78800 equal to the record's table ID, so rows
                ' of that table pointing at records of other tables with the same key are not
                ' touched.
                If oEntry.Table1 = "78" Then
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData("78800", CObj(oTab.TableID)), enClause_Operator.Clause_Equals)
                End If

                Dim vData As clGetListData = Me.GetListNew(oSQL, -1, 0)

                If Not vData Is Nothing Then
                    ChangeReferencingRecordIDs(oDataBlock, vData, oNewID, oEntry, oSaveSession)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Each row's handling depends on which field of the row the join uses. A Field1 of 80000
    ''' triggers the node path. A row's own key or owner field makes the row change its ID
    ''' recursively through ChangeRecordID. Any other field gets rewritten in place. I1 rows also
    ''' get their time-series data adjusted first and then go through the same checks.
    ''' </summary>
    Private Sub ChangeReferencingRecordIDs(oDatablock As clDataBlock, vData As clGetListData, oNewID As clRowIdentifier, oEntry As mdFieldmap.JoinMapEntry, oSaveSession As clDataBlock.clSaveSession)

        For Each recRecord In vData.Rows
            If oEntry.Table1 = "I1" Then
                clTimeSeriesStructure.ChangeReferencingRecordIDs(oDatablock, recRecord, oNewID)
            End If
            If oEntry.Field1 = "80000" Then ' Node soll direkt in xd geändert werden
                '#220763
                'Änderunge mehrerer Daten-IDs

                ' when changing record ID
                ' 1. change xd
                ' 2. delete ld/bn 
                ' 3. forward data is assigned to new xd
                Dim oOldIdRid = recRecord.Identifier.Clone
                ' Fetches or creates the xd row under the new key with the same 80999 value; its
                ' status below decides whether the old node is merged into it or renamed.
                Dim rowXdNew = oDatablock.GetRow(oNewID.Key, recRecord.FieldData("80999").ValueString, "80", True, False)
                Dim listRefrecordsOrig As New List(Of clRowData)
                ' The same list is passed for both outputs, so blocking and referencing records
                ' are re-pointed alike.
                GetReferencingRecords(New clRowData() {recRecord}, False, listRefrecordsOrig, listRefrecordsOrig)

                For Each refRecordOrig In listRefrecordsOrig
                    For Each rdJM In refRecordOrig.Table.JoinMap
                        ' A referencing row is saved once per reference join that points back at
                        ' the node's table.
                        If rdJM.Table2 = recRecord.TableID AndAlso rdJM.IsReference Then
                            refRecordOrig.SetFieldData(rdJM.Field1, oNewID.Key)
                            UpdateData(oDatablock, refRecordOrig,, oSaveSession)
                        End If
                    Next
                Next

                ' A freshly prepared target row takes over the old node's values, with both comma
                ' lists joined, is saved, and the old node is then deleted with the ChangeID event
                ' type. Otherwise the old node is deleted in favour of the new key under its own
                ' owner in the BN table.
                If rowXdNew.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    If Me.FieldMap.ContainsKey(Obsolete_BN_ExtBetNr) Then
                        rowXdNew.SetFieldData(Obsolete_BN_ExtBetNr, ArrayTools.JoinNotEmpty(",", New String() {rowXdNew.FieldData(Obsolete_BN_ExtBetNr).ValueStringNullable, recRecord.FieldData(Obsolete_BN_ExtBetNr).ValueStringNullable}))
                    End If
                    rowXdNew.SetFieldData("80912", ArrayTools.JoinNotEmpty(",", New String() {rowXdNew.FieldData("80912").ValueStringNullable, recRecord.FieldData("80912").ValueStringNullable}))
                    Me.UpdateData(oDatablock, rowXdNew,, oSaveSession)
                    Me.DeleteData_int(oDatablock, New clRowIdentifier() {oOldIdRid}, True, Nothing, False, False, clDataChangeEventMgr.enChangeEventMessageType.ChangeID, oSaveSession)
                Else
                    Me.DeleteData_ChangeID(oDatablock, recRecord, New clRowIdentifier(oNewID.Key, recRecord.Owner, xtbl.BN.Table), oSaveSession)
                End If
            ElseIf recRecord.Table.KeyField.FieldID = oEntry.Field1 Then
                ' Example: a row (K1, O1) with new ID (K9, O2) becomes (K9, O1) when the join
                ' targets the key field, or (K1, O2) when it targets the owner field.
                Select Case oEntry.Field2
                    Case oNewID.Table.KeyField.FieldID
                        ChangeRecordID(oDatablock, recRecord, New clRowIdentifier(oNewID.Key, recRecord.Owner, recRecord.Table), oSaveSession)
                    Case oNewID.Table.OwnerField.FieldID
                        ChangeRecordID(oDatablock, recRecord, New clRowIdentifier(recRecord.Key, oNewID.Owner, recRecord.Table), oSaveSession)
                    Case Else
                        ' Unsupported join shapes are logged rather than thrown, so the remaining
                        ' rows are still processed.
                        mdLogger.LogException("ChangeReferencingRecordID", New NotImplementedException(_TF("Der verwendete Join-Map-Entry {0} wird nicht unterstützt", oEntry.ToString)))
                End Select

            ElseIf recRecord.Table.OwnerField.FieldID = oEntry.Field1 Then
                ' Example: for a row (K1, O1) and new ID (K9, O2), an owner-to-owner join gives
                ' (K1, O2); an owner-to-key join puts the new key into the owner, giving (K1, K9).
                Select Case oEntry.Field2
                    Case oNewID.Table.OwnerField.FieldID
                        ChangeRecordID(oDatablock, recRecord, New clRowIdentifier(recRecord.Key, oNewID.Owner, recRecord.Table), oSaveSession)
                    Case oNewID.Table.KeyField.FieldID
                        ChangeRecordID(oDatablock, recRecord, New clRowIdentifier(recRecord.Key, oNewID.Key, recRecord.Table), oSaveSession)
                    Case Else
                        mdLogger.LogException("ChangeReferencingRecordID", New NotImplementedException(_TF("Der verwendete Join-Map-Entry {0} wird nicht unterstützt", oEntry.ToString)))
                End Select

            Else
                ' Key and owner are checked separately, so a join that carries only one of them
                ' rewrites only that field.
                If oEntry.Field2 = oNewID.Table.KeyField.FieldID Then
                    recRecord.SetFieldData(FieldMap.Item(oEntry.Field1), CObj(oNewID.Key))
                End If
                If oEntry.Owner2 = oNewID.Table.OwnerField.FieldID Then
                    recRecord.SetFieldData(FieldMap.Item(oEntry.Owner1), CObj(oNewID.Owner))
                End If

                Me.SetChanged(recRecord)

                UpdateData_int(oDatablock, Nothing, New clRowData() {recRecord}, GetUsernameForLogging(), clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate, Nothing, oSaveSession)
            End If
        Next

    End Sub

#Region "Delete Referencing Records"

    ''' <summary>
    ''' Stellt fest für die als Array übergebenen Records, welche anderen Records in den Derived-Tabellen darauf verweisen.
    ''' </summary>
    ''' <param name="arrRecords">Array mit Records, deren Abhängige ausgewertet werden sollen</param>
    ''' <param name="bRecursive"></param>
    ''' <param name="oReferencingRecords">Referenzierende Records</param>
    ''' <param name="oBlockingRecords">Blockierende (Join-map)Records</param>
    ''' <remarks></remarks>
    Public Sub GetReferencingRecords(arrRecords() As clRowData, bRecursive As Boolean, oReferencingRecords As List(Of clRowData), oBlockingRecords As List(Of clRowData))
        ' Nothing or an empty array returns with both output lists untouched.
        If arrRecords Is Nothing OrElse arrRecords.Length = 0 Then Exit Sub

        For Each oGroup In arrRecords.GroupBy(Function(rd) rd.Table,
             Function(Table, groupRows) New With {Table, .Rows = groupRows})
            ' Each table group gets a stack holding all input records, so no input record is
            ' reported as a referencer of another.
            GetReferencingRecords(oGroup.Table, oGroup.Rows, New List(Of clRowData)(arrRecords), bRecursive, oReferencingRecords, oBlockingRecords)
        Next
    End Sub

    ''' <summary>
    ''' Scans every join-map entry of every table for references to oTable, queries the referencing
    ''' table in chunks, and sorts hits into blocking and referencing records. With bRecursive, new
    ''' referencing records are analysed in turn, and the shared oRecordStack stops cycles.
    ''' </summary>
    Public Sub GetReferencingRecords(oTable As mdFieldmap.TableMap.Entry, arrAnalyzeRows As IEnumerable(Of clRowData), oRecordStack As List(Of clRowData), bRecursive As Boolean, oReferencingRecords As List(Of clRowData), oBlockingRecords As List(Of clRowData))
        For Each oDeriveTable In Me.TableMap.Values

            For Each jme In oDeriveTable.JoinMap

                If jme.Table1 = oTable.TableID AndAlso jme.BlockDeleteRev Then
                    ' An entry from oTable marked BlockDeleteRev is reversed and then goes through
                    ' the same Table2 test as the other entries.
                    jme = jme.Reverse
                End If
                If jme.Table2 = oTable.TableID AndAlso jme.IsReference Then

                    Dim lstRecursiveRecords As New List(Of clRowData)
                    Dim oDeriveJme As mdFieldmap.TableMap.Entry = Me.TableMap(jme.Table1)

                    Const uChunkSize = 1000
                    Dim iRowIndex = 0
                    ' Rows are numbered in order and split by integer division, so 2500 rows give
                    ' chunks 0, 1 and 2 of 1000, 1000 and 500 rows, each sent as one query.
                    For Each chunk In arrAnalyzeRows.GroupBy(Function(rd)
                                                                 Dim iChunk = iRowIndex \ uChunkSize
                                                                 iRowIndex += 1
                                                                 Return iChunk
                                                             End Function,
                                                             Function(iChunkNo, chunkRows) New With {.Chunk = iChunkNo, .Rows = chunkRows})
                        Dim oSql As New clSQLQueryNew(enSqlFlags.None)
                        oSql.From.Table = oDeriveJme
                        oSql.Fields.AddRange(oDeriveJme.NormalFields)

                        ' Falls es sich um die Memos-Tabelle handelt

                        Dim oConditions As clSQLQueryNew.clFilter


                        ' For table 78 on 78800, the query requires 78800 equal to oTable's ID AND
                        ' any row condition; for every other case the top-level where itself
                        ' becomes the OR list.
                        If oDeriveJme.TableID = "78" AndAlso jme.Field1 = "78800" Then
                            oSql.Where.AddSimplePart(New clRowData.clFieldData("78800", CObj(oTable.TableID)), enClause_Operator.Clause_Equals)
                            oConditions = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                            oSql.Where.Parts.Add(oConditions)
                        Else
                            oConditions = oSql.Where
                            oConditions.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
                        End If


                        For Each Record In chunk.Rows
                            ' The owner comes from jme.Owner2 when that differs from the table's
                            ' owner field; otherwise the row's own owner is used.
                            oConditions.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(
                                 New clRowIdentifier(Record.FieldData(jme.Field2).ValueString,
                                                    If(Record.Table.OwnerField.FieldID <> jme.Owner2, Record.FieldData(jme.Owner2).ValueString, Record.Owner),
                                                    oTable), jme.Field1, jme.Owner1, jme.Table2Field))

                        Next


                        Dim vData As clGetListData = Me.GetListNew(oSql, -1, 0)

                        For Each oRecord In vData.Rows
                            ' Rows already on the stack are skipped, which ends recursion through
                            ' circular references.
                            If oRecordStack.Contains(oRecord) Then
                                Continue For
                            End If

                            If jme.BlockDelete Then
                                ' Blocking rows are recorded but are neither added to the
                                ' referencing list nor followed recursively.
                                oBlockingRecords.Add(oRecord)
                            Else
                                If oReferencingRecords.Contains(oRecord) Then
                                    mdTracer.TraceInfo("GetReferencingRecords: Skipping record " & oRecord.Identifier.FullID & " because it is already in the list of referencing records")
                                Else
                                    oReferencingRecords.Add(oRecord)
                                    ' #100231
                                    If bRecursive Then
                                        lstRecursiveRecords.Add(oRecord)
                                    End If
                                End If
                            End If
                        Next
                    Next

                    ' Recursion runs once per join entry, after all chunks, with the new rows
                    ' pushed onto the stack first.
                    If lstRecursiveRecords.Count > 0 Then
                        oRecordStack.AddRange(lstRecursiveRecords)
                        GetReferencingRecords(oDeriveJme, lstRecursiveRecords, oRecordStack, bRecursive, oReferencingRecords, oBlockingRecords)
                    End If
                End If
            Next
        Next
    End Sub

    Public Shared Function GetSQLPart(ByVal oField As mdFieldmap.FieldMap.Entry, ByVal strFieldValue As Object, Optional ByVal bJustValue As Boolean = False, Optional ByVal lOperator As mdPublicEnums.enClause_Operator = mdPublicEnums.enClause_Operator.Clause_Equals, Optional ByVal lDataType As Integer = -1) As String
        ' Delegates to the overload taking the field ID.
        Return GetSQLPart(oField.FieldID, strFieldValue, bJustValue, lOperator, lDataType)
    End Function

#End Region

    ''' <summary>Art eines Protokolleintrags, den WriteLogEntry schreibt.</summary>
    Public Enum enLogType
        ''' <summary>
        ''' WriteLogEntry writes an Update event whatever value is passed.
        ''' </summary>
        enChanged = 0
    End Enum

    ''' <summary>
    ''' Macht eine (geklonte) Zeile zu einem neuen Eintrag, wie PrepareAddnew: ohne Replikationsdatum,
    ''' geändert und zum Hinzufügen vorbereitet.
    ''' </summary>
    Public Sub MakeValidForNewEntry(oRow As clRowData)
        ' Clearing the replication date and the initial-fill marks lets the row be treated as
        ' never stored.
        oRow.ReplicationDate = Nothing
        Me.SetChanged(oRow)
        oRow.InitialFillFinished.Clear()
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
    End Sub

    ''' <summary>
    ''' Lenkt Verweise über Tabelle und Schlüssel (FieldMap.Tripplejoins) vom alten auf den neuen Datensatz um.
    ''' </summary>
    Public Sub ReplaceDataID(strOldTableID As String, strOldKey As String, strNewTableID As String, strNewKey As String)
        ' Rows matching both the old table ID and the old key get both values replaced; the owner
        ' field of the triple join is left unchanged. Triple joins whose table is not in TableMap
        ' are skipped.
        For Each arrJoin In mdGlobals.FieldMap.Tripplejoins
            If Not mdGlobals.TableMap.ContainsKey(arrJoin(0)) Then Continue For
            Dim oStmt As New clSQLQuery(Me)
            oStmt.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
            oStmt.AddTable(arrJoin(0), "")
            oStmt.AddFieldAndValue(arrJoin(1), strNewTableID)
            oStmt.AddFieldAndValue(arrJoin(2), strNewKey)
            oStmt.AddSimpleWhereClause(arrJoin(1), strOldTableID)
            oStmt.AddSimpleWhereClause(arrJoin(2), strOldKey)
            oStmt.Execute()
        Next
    End Sub

    ''' <summary>
    ''' Schreibt die Zeile als Protokolleintrag (Änderung) mit ihren Daten als neuem Stand.
    ''' </summary>
    Public Sub WriteLogEntry(oRow As clRowData, lLogType As enLogType, bHideBlobs As Boolean)
        ' The row is stored as XML as the new state, with blobs hidden when requested, no old
        ' state, and the current local time.
        clDataChangeEvent_Logger.LogEvent(ExecLayer, oRow.Identifier, clDataChangeEventMgr.enChangeEventMessageType.Update, GetUsernameForLogging(), Nothing, oRow.ToXML(bHideBlobs), Date.Now, Nothing)
    End Sub

#Region "Add Data"
    ''' <summary>
    ''' Returns Nothing when oIdentifier is Nothing or already in use; otherwise returns a cleared
    ''' row for the identifier's table, marked changed and prepared for adding, and optionally
    ''' joined to the parent.
    ''' </summary>
    Public Function PrepareAddnew(DataBlock As clDataBlock, oIdentifier As clRowIdentifier, Optional oParentIdentifier As clRowIdentifier = Nothing) As clRowData
        Dim recData As clRowData = Nothing

        If Not oIdentifier Is Nothing Then
            If Me.CheckUniqueID(oIdentifier) Then
                recData = DataBlock.GetRow(oIdentifier.Table, False)
                recData.ClearData()
                recData.ReplicationDate = Nothing
                recData.Identifier = oIdentifier
                Me.SetChanged(recData)
                recData.InitialFillFinished.Clear()

                If Not oParentIdentifier Is Nothing Then
                    recData.AddJoin(oParentIdentifier)
                End If

                recData.Status = clRowData.enRowStatus.enPreparedForAdding
            Else
                ' The duplicate case only raises a debug assertion, and recData stays Nothing for
                ' the caller to handle.
                mdTracer.DebugAssert(False, "clDataEngine.PrepareAddnew: oIdentifier" & oIdentifier.FullID & " already exists. Returning null!")
            End If

        End If

        Return recData

    End Function


#End Region

End Class
