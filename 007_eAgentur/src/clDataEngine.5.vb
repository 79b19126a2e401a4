' Writes edited rows back to the database and removes records, all through ExecLayer and with
' change observers notified. UpdateData_int opens one transaction and groups the edited rows by
' ConnID. For each row it compares the edit with the current database row, resolves concurrent
' edits, and enforces read-only and verification rules. It then builds an UPDATE for what differs
' and runs each group's statements as one batch, followed by that group's queued after-update
' notifications. The shared Delete wrappers forward to DeleteData_Core or DeleteData_int with
' fixed flag combinations. DeleteData_ChangeID deletes a record, moves its log entries to a
' replacement key, and reports both steps to observers. Option Compare Text makes every "=" string
' comparison in this file case-insensitive, but it does not affect .Equals.
Option Compare Text

Imports System.Data.Common
Imports eAgentur.DatenDienste
Imports mimevel.common.csharp

Partial Public Class clDataEngine
    Implements IDisposable

#Region "UpdateData"


    ''' <summary>
    ''' arrRows holds the edited rows and arrAllOriginalRows an optional snapshot of their database
    ''' state. Every row must carry OriginalRow, or the method throws. All groups share one
    ''' transaction, so any exception rolls back every group that has already executed.
    ''' </summary>
    Friend Sub UpdateData_int(DataBlock As clDataBlock, arrAllOriginalRows() As clRowData, arrRows() As clRowData, strUser As String, lAdditionalMessageEventType As clDataChangeEventMgr.enChangeEventMessageType, oProgress As clProgressCallback, oSaveSession As clDataBlock.clSaveSession)
        Dim oExecuteSession As clExecLayer.clSqlTransaction = Nothing


        ' The normalised name is used both for the modified-by stamp and for the conflict check,
        ' where an edit by the same user is not treated as a conflict.
        strUser = GetUsernameForLogging(strUser)

        ' The Finally block uses this to reset CurrentTransactionInfo to Nothing only when this
        ' call created it.
        Dim oExistingSimpleTransactioninfo As Object = DataBlock.CurrentTransactionInfo
        'Falls ein ausgewertetes Protokoll für eine nachfolgende Bulkanlage benötigt wird, 			
        'Können die Protokolldaten nur einmal für die gesamte Bulkanlage genutzt werden.
        If arrRows.Length > 1 Then
            ' Bulk logging is only switched on for multi-row updates, and never on the Postgres or
            ' MimevelLiveRemoteDb backends.
            If DataBlock.CurrentTransactionInfo Is Nothing Then
                DataBlock.CurrentTransactionInfo = New clDataEngine.clSimpleTransactionInfo()
            End If

            CType(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).BulkLog = Not (mdGlobals.DBLayer.Postgres) AndAlso Not (mdGlobals.DBLayer.MimevelLiveRemoteDb)
        End If
        Try
            ' The session opened here is committed after all groups have run, or rolled back in
            ' the Catch and Finally blocks.
            oExecuteSession = Me.ExecLayer.TryBeginTrans

            'Work only on the changed rows and use the individual connid infor for embedded updates
            For Each grp In From changedrow In arrRows Group By Chunk = changedrow.ConnID Into Rows = Group
                Dim strSQL As New System.Text.StringBuilder(1000000)

                ' A snapshot passed by the caller is reused for every group. Without one, only the
                ' identifiers of the current group are read from the database.
                Dim arrOriginalRows As clRowData() = arrAllOriginalRows
                If arrOriginalRows Is Nothing Then
                    arrOriginalRows = DataBlock.QueryRows(grp.Rows.Select(Function(dr) dr.Identifier).ToArray, False)
                End If

                ' After-update notifications are queued here and invoked only once the group's SQL
                ' has executed, so observers run after the statements have reached the database.
                Dim lstModifiedDocuFieldsCallback As New List(Of System.Func(Of Object))
                For Each oOriginalRow As clRowData In grp.Rows

                    ' The right is checked here, which is why the query below sets
                    ' SkipDataBaseRightCheck.
                    RequiresDatabaseChangeRight(DataBlock, oOriginalRow, " Datensätze in Tabelle {0} zu aktualisieren")

                    'Fortschrittsinformation an den aufrufenden Code senden.	
                    If oProgress IsNot Nothing Then
                        ' Progress advances before any skip, so rows later skipped are still
                        ' counted. A user abort throws and rolls back the whole transaction,
                        ' including groups already executed.
                        oProgress.Increment(1, Nothing)
                        If oProgress.UserTerminated Then
                            Throw New mimevel.common.Exceptions.MimevelException("Die Aktualisierung wurde abgebrochen.")
                        End If
                    End If

                    oOriginalRow = RemoveDisplayValues(oOriginalRow)
                    Dim oNewRow As New clSQLQuery(Me)
                    oNewRow.SkipDataBaseRightCheck = True
                    ' From here on the loop modifies the object returned by Clone, not the entry
                    ' in arrRows. The arrRows entries are only refreshed after the commit.
                    oOriginalRow = oOriginalRow.Clone

                    ' First throws if the snapshot has no row with this identifier, which aborts
                    ' and rolls back the whole update.
                    Dim oRowInDB As clRowData = arrOriginalRows.First(Function(dr) dr.Identifier = oOriginalRow.Identifier)

                    If oRowInDB.Status = clRowData.enRowStatus.enPreparedForAdding Then
                        Throw New mimevel.common.Exceptions.MimevelException($"Der Datensatz {oOriginalRow.Identifier.ToString()} konnte nicht aktualisiert werden!")
                    End If

                    If oOriginalRow.OriginalRow Is Nothing Then
                        Throw New mimevel.common.Exceptions.MimevelException($"Der Datensatz {oOriginalRow.Identifier.ToString()} konnte nicht aktualisiert werden! (Originale Row nicht gesetzt)")
                    End If

                    ' This detects a conflict. For example, if the original was queried at 10:00
                    ' and the database row was modified at 10:05, the check fires unless
                    ' ModifiedBy equals strUser. Equals is case-sensitive here despite Option
                    ' Compare Text.
                    If oRowInDB.Modified.HasValue AndAlso oOriginalRow.OriginalRow.QueryTime < oRowInDB.Modified.Value AndAlso mdTypes.MakeText(oRowInDB.ModifiedBy).Equals(strUser) = False Then

                        Dim MergeDlg As New clSaveMergeConflict(DataBlock, oOriginalRow.OriginalRow, oRowInDB, oOriginalRow)
                        ' An automatic merge replaces the edit with the merged row. Otherwise a
                        ' console run throws, and an interactive run shows the dialog and skips
                        ' the row without writing it in this call.
                        If MergeDlg.AutoSolve Then
                            oOriginalRow = MergeDlg.ResultData
                        Else
                            If ConsoleOnly Then
                                Throw New mimevel.common.Exceptions.MimevelException($"Der Datensatz {oOriginalRow.Identifier.ToString()} konnte nicht aktualisiert werden! (Er wurde zwischenzeitlich geändert)")
                            End If

                            MergeDlg.ShowMergeDialog()
                            Continue For
                        End If


                    End If

                    ' This keeps the replication date from moving backwards, so the diff never
                    ' writes an older replication date over a newer one.
                    If oOriginalRow.ReplicationDate < oRowInDB.ReplicationDate Then
                        oOriginalRow.ReplicationDate = oRowInDB.ReplicationDate
                    End If

                    ' The diff holds only the fields that differ. An empty diff means nothing is
                    ' written and no observer is notified for this row.
                    Dim oDiff As clRowData = oRowInDB.Diff(oOriginalRow, False, False)
                    If oDiff.Fields.Count = 0 Then
                        Continue For
                    End If

                    ' A diff consisting solely of the changed flag, with a true value, is skipped.
                    If (oDiff.Fields.ContainsOnly(oDiff.Table.ChangedField)) Then
                        Dim tmp As clRowData.clFieldData = oDiff.FieldData(oDiff.Table.ChangedField, Nothing)
                        If tmp.ValueBoolean Then
                            Continue For
                        End If
                    End If

                    ' A read-only row with differences may only pass during a
                    ' ChangeIDReferenceUpdate. Each checked field must point through the join map
                    ' at the old record's key field, with the database holding the old key and the
                    ' diff the new one. For example, with old key "100" and new key "200", a
                    ' reference field reading "100" in the database and "200" in the diff passes.
                    If oRowInDB.ReadOnly AndAlso Not oDiff.Empty Then
                        If lAdditionalMessageEventType = clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate AndAlso DataBlock.CurrentTransactionInfo IsNot Nothing AndAlso TypeOf DataBlock.CurrentTransactionInfo Is clChangeOrEleminateRecordTransactionInfo Then
                            Dim oInfo As clChangeOrEleminateRecordTransactionInfo = DataBlock.CurrentTransactionInfo
                            For Each oField In oDiff.Fields
                                ' Special fields are exempt from the reference check unless their
                                ' ID ends in "000" or "999".
                                If Not oField.IsSpecialField OrElse oField.FieldID.EndsWith("000") OrElse oField.FieldID.EndsWith("999") Then
                                    Dim bFound As Boolean = False
                                    For Each oJMEntry In oDiff.Table.JoinMap
                                        If oJMEntry.Field1.Equals(oField.FieldID) OrElse oJMEntry.Field2.Equals(oField.FieldID) Then
                                            If oJMEntry.Table1.Equals(oInfo.OldId.TableID) OrElse oJMEntry.Table2.Equals(oInfo.OldId.TableID) Then
                                                If oJMEntry.Field1.Equals(oInfo.OldId.Table.KeyField.FieldID) OrElse oJMEntry.Field2.Equals(oInfo.OldId.Table.KeyField.FieldID) Then
                                                    Dim str = oInfo.NewId.Key
                                                    Dim oFieldData As clRowData.clFieldData = oDiff.FieldData(oField, Nothing)
                                                    If str.Equals(oFieldData.ValueString) Then
                                                        oFieldData = oRowInDB.FieldData(oField, Nothing)
                                                        If oFieldData.ValueString.Equals(oInfo.OldId.Key) Then
                                                            bFound = True
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Next
                                    ' One checked field without a matching join-map entry is
                                    ' enough to reject the whole row.
                                    If Not bFound Then
                                        Throw New mimevel.common.Exceptions.MimevelException($"Der Datensatz {oOriginalRow.Identifier.ToString()} ist schreibgeschützt und kann nicht aktualisiert werden.")
                                    End If
                                End If
                            Next
                        Else
                            ' Any other event type rejects a non-empty change to a read-only row
                            ' outright.
                            Throw New mimevel.common.Exceptions.MimevelException($"Der Datensatz {oOriginalRow.Identifier.ToString()} ist schreibgeschützt und kann nicht aktualisiert werden.")
                        End If
                    End If

                    ' If changes stay within this list, the row is written without modified
                    ' stamping, verification removal or version removal.
                    Dim lstAllowedFields As New List(Of mdFieldmap.FieldMap.Entry)
                    lstAllowedFields.AddRange({oDiff.Table.ChangedField, oDiff.Table.ReplicationDateField})
                    lstAllowedFields.AddRange(oDiff.Table.InformationalFields)

                    ' Normally the verified fields are allowed as well. The GoTo leaves them out
                    ' when second-set-of-eyes is enabled and the table ID is "19" or "B2". It also
                    ' needs the diff to set the verified user equal to the row's last modifier,
                    ' compared case-insensitively with "=". Such a verification then counts as a
                    ' real change and is cleared by RemoveVerifiedData.
                    If oDiff.Table.ContainsVerifiedColumns Then
                        'bookings are possibly directly verified by same user with 2nd set of eyes
                        If mdGlobals.Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
                            If oDiff.ContainsField(oDiff.Table.VerifiedUserField) AndAlso oDiff.Table.ContainsModifiedColumns Then
                                Dim oFieldData As clRowData.clFieldData = oDiff.FieldData(oDiff.Table.VerifiedUserField, Nothing)
                                If oFieldData.ValueString = oRowInDB.ModifiedBy AndAlso (oDiff.TableID.IsAnyOf(New String() {"19", "B2"})) Then GoTo SkipFields
                            End If
                        End If

                        lstAllowedFields.AddRange({oDiff.Table.VerifiedField, oDiff.Table.VerifiedUserField})

                    End If
SkipFields:

                    ' Synchronizing writes the diff unchanged. Any other event with fields outside
                    ' the allowed list clears verification, stamps the modifier and may drop
                    ' version data before the diff is recomputed.
                    If lAdditionalMessageEventType <> clDataChangeEventMgr.enChangeEventMessageType.Synchronizing AndAlso Not oDiff.Fields.ContainsOnly(lstAllowedFields.ToArray) Then
                        If lAdditionalMessageEventType = clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate AndAlso DataBlock.CurrentTransactionInfo IsNot Nothing AndAlso TypeOf DataBlock.CurrentTransactionInfo Is clChangeOrEleminateRecordTransactionInfo Then
                            ' The reference exemption applies only when exactly one diff field has
                            ' an ID not ending in "900". Otherwise verification is removed
                            ' directly.
                            If oDiff.Fields.Where(Function(oField) Not oField.FieldID.EndsWith("900")).Count = 1 Then
                                Dim oInfo As clChangeOrEleminateRecordTransactionInfo = DataBlock.CurrentTransactionInfo
                                For Each oField In oDiff.Fields
                                    If Not oField.IsSpecialField OrElse oField.FieldID.EndsWith("000") OrElse oField.FieldID.EndsWith("999") Then
                                        Dim bFound As Boolean = False
                                        For Each oJMEntry In oDiff.Table.JoinMap
                                            If oJMEntry.Field1.Equals(oField.FieldID) OrElse oJMEntry.Field2.Equals(oField.FieldID) Then
                                                If oJMEntry.Table1.Equals(oInfo.OldId.TableID) OrElse oJMEntry.Table2.Equals(oInfo.OldId.TableID) Then
                                                    If oJMEntry.Field1.Equals(oInfo.OldId.Table.KeyField.FieldID) OrElse oJMEntry.Field2.Equals(oInfo.OldId.Table.KeyField.FieldID) Then
                                                        Dim str = oInfo.NewId.Key
                                                        Dim oFieldData As clRowData.clFieldData = oDiff.FieldData(oField, Nothing)
                                                        If str.Equals(oFieldData.ValueString) Then
                                                            oFieldData = oRowInDB.FieldData(oField, Nothing)
                                                            If oFieldData.ValueString.Equals(oInfo.OldId.Key) Then
                                                                bFound = True
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        Next
                                        ' Unlike the read-only check, a failed reference match
                                        ' here does not throw; it only removes verification data.
                                        If Not bFound Then
                                            oOriginalRow.RemoveVerifiedData()
                                        End If
                                    End If
                                Next

                            Else
                                oOriginalRow.RemoveVerifiedData()
                            End If
                        Else
                            oOriginalRow.RemoveVerifiedData()
                        End If

                        ' Stamping happens after verification handling, so the stamp itself never
                        ' counts as a reason to remove verification.
                        oOriginalRow.SetModifiedData(strUser)

                        'Wird bei Version kopieren separat gesetzt!
                        If lAdditionalMessageEventType <> clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig Then
                            oOriginalRow.RemoveVersionData()
                        End If

                        ' The diff is recomputed because stamping and removals changed the row. A
                        ' row whose recomputed diff is empty is skipped.
                        oDiff = oRowInDB.Diff(oOriginalRow, False, False)

                        If oDiff.Fields.Count = 0 Then
                            Continue For
                        End If
                    End If


                    oNewRow.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                    ' Each differing field becomes a SET value, and its current database value is
                    ' recorded as the old value under the same field ID.
                    For Each oField As clRowData.clFieldData In oDiff.ToFieldDataArray
                        oNewRow.AddFieldAndValue(oField)

                        oNewRow.AddOldValue(oRowInDB.FieldData(oField.FieldID, Nothing), oField.FieldID)
                    Next


                    ' The UPDATE targets the row by key, by Key2 when the table has that column,
                    ' and by owner, all joined with AND.
                    oNewRow.AddSimpleWhereClause(oOriginalRow.Table.KeyField, oOriginalRow.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    If oOriginalRow.Table.ContainsKey2Column Then
                        oNewRow.AddSimpleWhereClause(oOriginalRow.Table.Key2Field, oOriginalRow.Key2, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    End If
                    oNewRow.AddSimpleWhereClause(oOriginalRow.Table.OwnerField, oOriginalRow.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)


                    ' oSession is declared inside the loop, so each queued after-callback captures
                    ' its own row's session.
                    Dim oSession As New clDataChangeEventMgr.clSession With {.SQL = oNewRow, .DiffRow = oDiff, .RowNew = oOriginalRow, .RowOld = oRowInDB, .User = strUser, .SaveSession = oSaveSession}
                    If Me.EnableChangeObserver Then
                        ' A before-observer can veto the row. A result with OK False skips it, so
                        ' no SQL is appended and no after-callback is queued.
                        If mdGlobals.DataChangeEventMgr.Notify(DataBlock, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update Or lAdditionalMessageEventType, oSession).OK = False Then
                            Continue For
                        End If
                        ' The after-callback is queued only if an after-update handler is
                        ' registered for this table and flag combination.
                        If mdGlobals.DataChangeEventMgr.IsEventRegistered(oOriginalRow.TableID, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or lAdditionalMessageEventType) Then
                            lstModifiedDocuFieldsCallback.Add(Function() mdGlobals.DataChangeEventMgr.Notify(DataBlock, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update Or lAdditionalMessageEventType, oSession))
                        End If
                    End If

                    ' The statements are joined with semicolons into one batch per group.
                    strSQL.AppendLine(oNewRow.SQL & ";")
                Next

                ' The length is converted to Boolean, so a group whose rows were all skipped
                ' executes nothing and runs no callbacks.
                If strSQL.Length Then
                    ExecLayer.Execute(strSQL.ToString, True, -1, True)
                    ' The cache is emptied for all rows in arrRows, not just the current group.
                    moCache.EmptyCache(arrRows)

                    For Each oThread In lstModifiedDocuFieldsCallback
                        oThread.Invoke()
                    Next
                End If

            Next

            ' The bulk log is written once for all groups, before the commit.
            clDataChangeEvent_Logger.LogBulk(DataBlock)
            Me.ExecLayer.CommitTrans(oExecuteSession)

            ' This runs only after a successful commit. It removes and resets the query data on
            ' the caller's row objects.
            For Each idr In arrRows
                idr.RemoveQueryData()
                idr.SetQueryData()
            Next

        Catch ex As Exception
            ' NoCaseSelectedException skips logging but is still rolled back and rethrown.
            If Not TypeOf (ex) Is NoCaseSelectedException Then
                LogException("UpdateData_int", ex)
            End If
            Me.ExecLayer.RollbackTrans(oExecuteSession)
            Throw
        Finally
            ' This runs on success too: BulkLog is switched off and the collected log entries are
            ' cleared, so they do not leak into a later operation.
            If DataBlock.CurrentTransactionInfo IsNot Nothing Then
                CType(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).BulkLog = False
                If CType(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).LogEntries IsNot Nothing Then
                    CType(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).LogEntries.Rows.Clear()
                End If
            End If
            If oExistingSimpleTransactioninfo Is Nothing Then
                DataBlock.CurrentTransactionInfo = Nothing
            End If

            Me.ExecLayer.RollbackTrans(oExecuteSession)
        End Try
    End Sub

#End Region

#Region "Deletion"

    ''' <summary>
    ''' This forwards to DeleteData_Core, which loads the rows to delete through QueryRows. The
    ''' remaining positional arguments differ between wrappers only where this file shows.
    ''' </summary>
    Public Shared Sub DeleteData(oDataBlock As clDataBlock, oProgress As clProgressCallback, arrDeleteIDs() As clRowIdentifier, Optional bCheckReadOnly As Boolean = True, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        oDataBlock.GetDataEngine.DeleteData_Core(oDataBlock,
                                                New System.Func(Of clRowIdentifier(), clRowData())(
                                                    Function(ids) oDataBlock.QueryRows(ids)),
                                                arrDeleteIDs,
                                                True,
                                                GetUsernameForLogging(strUser),
                                                True,
                                                bCheckReadOnly,
                                                clDataChangeEventMgr.enChangeEventMessageType.NoFlags,
                                                oProgress, oSaveSession)
    End Sub

    ''' <summary>
    ''' Tables named by the first two characters of Field2 in matching join-map entries are deleted
    ''' through DeleteRecord. All other tables go directly to DeleteData_int.
    ''' </summary>
    <Obsolete("Use DeleteRecord or DeleteDataRow instead")>
    Public Shared Sub DeleteData(oDataBlock As clDataBlock, oDeleteID As clRowIdentifier, Optional bCheckReadOnly As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        ' As a Static local in a Shared method, the array is built once on first call and reused
        ' afterwards. "7J800" is compared case-insensitively via Option Compare Text.
        Static bDeleteImpl As String() = (From oJMEntry As mdFieldmap.JoinMapEntry In xtbl.EM.Table.JoinMap Where oJMEntry.Field1 = "7J800" AndAlso
                                                                       oJMEntry.IsReference AndAlso Not oJMEntry.BlockDelete).Select(Function(oJMEntry) oJMEntry.Field2.Substring(0, 2)).ToArray()
        If oDeleteID.TableID.IsAnyOf(bDeleteImpl) Then
            ' The recursive path receives True as its read-only flag and no save session, whatever
            ' the caller passed.
            DeleteDataRecursive(oDataBlock, oDeleteID, True)
        Else
            oDataBlock.GetDataEngine.DeleteData_int(oDataBlock, New clRowIdentifier() {oDeleteID}, True, GetUsernameForLogging, True, bCheckReadOnly, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oSaveSession)
        End If


    End Sub

    Public Shared Sub DeleteDataRecursive(oDataBlock As clDataBlock, oDeleteID As clRowIdentifier, Optional bCheckReadOnly As Boolean = True, Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing)
        Dim arrDeletedRows As New List(Of clRowData)

        ' DeleteRecord fills arrDeletedRows. A nonzero result code converts to True, and those
        ' rows are then listed, one per line, in the exception text.
        Dim iCode As enDataChangeResult = oDataBlock.DataEngine.DeleteRecord(oDataBlock, oDataBlock.QueryRow(oDeleteID, False), arrDeletedRows, oSaveSession, Nothing)

        If iCode Then
            Throw New clLocalizedException("Der Datensatz {0} kann nicht gelöscht werden weil er noch von folgenden Datensätzen referenziert wird:" & vbNewLine,
                                           {oDeleteID.ToString, String.Join(vbNewLine, arrDeletedRows)})
        End If
    End Sub

    <Obsolete("Use DeleteDataWithoutReferences or DeleteRecord instead")>
    Public Shared Sub DeleteDataRow(oDataBlock As clDataBlock, oDeleteID As clRowIdentifier, Optional bCheckReadOnly As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        ' This is identical to DeleteDataWithoutReferences except that its fifth argument is True.
        oDataBlock.GetDataEngine().DeleteData_int(oDataBlock, {oDeleteID}, True, GetUsernameForLogging(), True, bCheckReadOnly, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oSaveSession)
    End Sub

    Public Shared Sub DeleteDataWithoutReferences(oDataBlock As clDataBlock, oDeleteID As clRowIdentifier, Optional bCheckReadOnly As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        ' False in the fifth argument is the only difference from DeleteDataRow.
        oDataBlock.GetDataEngine().DeleteData_int(oDataBlock, {oDeleteID}, True, GetUsernameForLogging(), False, bCheckReadOnly, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oSaveSession)
    End Sub

    ''' <summary>
    ''' The rows matching strSQL are passed as the identifiers, with no row loader and no save
    ''' session.
    ''' </summary>
    Public Shared Sub DeleteData(oDataBlock As clDataBlock, oProgress As clProgressCallback, strSQL As String)
        oDataBlock.GetDataEngine.DeleteData_Core(oDataBlock, Nothing, GetRowDataList(oDataBlock, strSQL, Nothing).ToArray, True, GetUsernameForLogging(), True, True, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oProgress, Nothing)
    End Sub

    ''' <summary>
    ''' The order matters: the old record is deleted first, then its log entries are moved to the
    ''' new key, then observers are told.
    ''' </summary>
    Public Sub DeleteData_ChangeID(oDataBlock As clDataBlock, oDeleteID As clRowIdentifier, oNewID As clRowIdentifier, oSaveSession As clDataBlock.clSaveSession)

        RequiresDatabaseChangeRight(oDataBlock, oDeleteID, "Datensätze aus Tabelle {0} zu löschen")

        oDataBlock.GetDataEngine().DeleteData_int(oDataBlock, {oDeleteID}, True, GetUsernameForLogging(), True, True, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oSaveSession)

        Dim lstParams As New List(Of DbParameter)
        ' The owner of the old identifier is used for both log statements.
        lstParams.Add(mdGlobals.DBLayer.NewParameter("TableID", oDeleteID.Table.TableID))
        lstParams.Add(mdGlobals.DBLayer.NewParameter("UniqueIDOld", oDeleteID.Key))
        lstParams.Add(mdGlobals.DBLayer.NewParameter("UniqueIDNew", oNewID.Key))
        lstParams.Add(mdGlobals.DBLayer.NewParameter("Owner", oDeleteID.Owner))

        Dim strSQL As String = "UPDATE config_LO_Log SET LO_UniqueID = @UniqueIDNew WHERE  LO_TableID=@TableID AND LO_UniqueID=@UniqueIDOld AND LO_Owner=@Owner"

        ' This moves every log entry of the old key to the new key for the same table and owner.
        oDataBlock.ExecLayer.ExecuteWithParameters(strSQL, lstParams, True)

        lstParams = New List(Of DbParameter)
        lstParams.Add(mdGlobals.DBLayer.NewParameter("TableID", oDeleteID.Table.TableID))
        lstParams.Add(mdGlobals.DBLayer.NewParameter("UniqueID", oNewID.Key))
        lstParams.Add(mdGlobals.DBLayer.NewParameter("Owner", oDeleteID.Owner))

        ' This runs the backend-specific log statement with the new key's parameters, after the
        ' move above.
        oDataBlock.ExecLayer.ExecuteWithParameters(mdGlobals.DBLayer.SQL_DELETE_LOG_DELTE_DATA, lstParams, True)


        ' These rows are built from identifiers only and marked ready, so the diffs below compare
        ' key data rather than loaded field values.
        Dim oOldRow As New clRowData(oDeleteID)
        oOldRow.Status = clRowData.enRowStatus.enReady

        Dim oNewRow As New clRowData(oNewID)
        oNewRow.Status = clRowData.enRowStatus.enReady


        'Notify all components that data has been deleted
        Dim oSFWDb As New clSQLQuery(oDataBlock)

        ' This DELETE statement is never executed here. It is only handed to observers in the
        ' session.
        oSFWDb.AddTable(oDeleteID.Table.TableID, "")
        oSFWDb.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE

        oSFWDb.AddSimpleWhereClause(oDeleteID.Table.KeyField, oDeleteID.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

        Dim oSession As New clDataChangeEventMgr.clSession With {.SQL = oSFWDb, .DiffRow = oNewRow.Diff(oOldRow, False, False), .RowNew = oNewRow, .RowOld = oOldRow, .User = GetUsernameForLogging(), .SaveSession = oSaveSession}
        ' Unlike the update path, this also requires DataChangeEventMgr to be non-Nothing. The
        ' veto result of Notify is ignored.
        If Me.EnableChangeObserver AndAlso mdGlobals.DataChangeEventMgr IsNot Nothing Then
            mdGlobals.DataChangeEventMgr.Notify(oDataBlock, clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate, oSession)
        End If

        Dim oSFWDb2 As New clSQLQuery(oDataBlock)

        oSFWDb2.AddTable(oDeleteID.Table.TableID, "")
        oSFWDb2.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE

        ' This UPDATE, which sets the key to the new ID, is likewise only passed to observers and
        ' not executed.
        oSFWDb2.AddFieldAndValue(oDeleteID.Table.KeyField, oNewID.Key)

        oSFWDb2.AddSimpleWhereClause(oDeleteID.Table.KeyField, oDeleteID.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

        ' The diff direction is reversed from the first session: old versus new instead of new
        ' versus old.
        Dim oSession2 As New clDataChangeEventMgr.clSession With {.SQL = oSFWDb2, .DiffRow = oOldRow.Diff(oNewRow, False, False), .RowNew = oNewRow, .RowOld = oOldRow, .User = GetUsernameForLogging(), .SaveSession = oSaveSession}
        If Me.EnableChangeObserver AndAlso mdGlobals.DataChangeEventMgr IsNot Nothing Then
            mdGlobals.DataChangeEventMgr.Notify(oDataBlock, clDataChangeEventMgr.enChangeEventMessageType.Delete Or clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate, oSession2)
        End If

    End Sub

#End Region

End Class
