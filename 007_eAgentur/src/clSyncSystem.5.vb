' Applies rows downloaded from the server to the local data store on several worker threads that
' share one queue and one cancel token. Each ImportWorker owns its own data block, takes rows from
' the queue under a Monitor lock, and passes each one to ImportRow or to the row's
' AlternativeImportDataFunction. ImportRow asks GetImportDecision for one action, built from four
' flags about server and local change and delete state. It then adds, updates, deletes or records
' a merge conflict, counting results in the shared ImportStats. A buffered stream wrapper reads
' the first bytes of a stream ahead so they can be re-read from position 0.
#Region "Imports"

Imports System.Text
Imports System.Threading
Imports System.Xml

#End Region

Partial Public Class clSyncSystem
    Inherits System.ComponentModel.BackgroundWorker
    Implements clInetTransfer.IProgress

    ''' <summary>
    ''' A polling worker thread that runs until the shared cancel token is set; several instances
    ''' are created over the same queue, each with its own index.
    ''' </summary>
    Friend Class ImportWorker
        ''' <summary>
        ''' Each worker gets its own data block from the engine, so workers do not share a block
        ''' while importing in parallel; cache events on it are switched off.
        ''' </summary>
        Public DataBlock As clDataBlock
        ''' <summary>
        ''' Not set by the constructor; DoWork passes the current value to ImportRow for every row,
        ''' so it must be assigned before rows reach this worker.
        ''' </summary>
        Public ImportStats As clSyncSystem.clImportStats
        ''' <summary>
        ''' Shared with the other workers; every access in DoWork happens between Monitor.Enter and
        ''' Monitor.Exit on this queue object.
        ''' </summary>
        Public Queue As Generic.Queue(Of ImportRowData)
        Public Progress As clProgressCallback

        ''' <summary>
        ''' Shared by all workers of a run: a failing row in any worker sets Cancel, and every
        ''' worker leaves its loop when it next reaches the check at the end of an iteration.
        ''' </summary>
        Public CancelationToken As clSyncSystem.SyncCancelToken

        Private Thread As Thread
        ''' <summary>
        ''' True only while a dequeued row is being imported; the Finally in DoWork resets it even
        ''' when the import throws.
        ''' </summary>
        Public isBusy As Boolean = False
        ''' <summary>
        ''' Only the worker created with index 0 imports rows of tables listed in
        ''' ProcessTablesWithOnlyOneThread, so those tables are handled by a single thread.
        ''' </summary>
        Public FirstWorker As Boolean = False
        ''' <summary>
        ''' Passed to ImportRow as bIncDocs; when True, files are downloaded for added or updated
        ''' rows of event tables and table "7Q".
        ''' </summary>
        Public IncDocs As Boolean = False

        ''' <summary>
        ''' The thread starts at the end, after the queue, token, block and callback are set;
        ''' ImportStats and IncDocs are read later for each row.
        ''' </summary>
        Public Sub New(CancelationToken As clSyncSystem.SyncCancelToken, ByVal oQueue As Generic.Queue(Of ImportRowData), ByVal nIndex As Integer, ByVal oProgressCallback As clProgressCallback)
            Me.CancelationToken = CancelationToken
            Queue = oQueue
            Me.FirstWorker = (nIndex = 0)
            Me.DataBlock = clDataEngine.GetNewDataBlock("ImportWorker")
            Me.DataBlock.SuppressCacheEvents = True

            Me.Progress = oProgressCallback

            ' The thread is created with default settings apart from name, priority and STA
            ' apartment; DoWork's loop only ends when the cancel token is set.
            Me.Thread = New Thread(AddressOf Me.DoWork)
            Me.Thread.Name = "Worker"
            Me.Thread.Priority = ThreadPriority.BelowNormal
            Me.Thread.SetApartmentState(ApartmentState.STA)
            Me.Thread.Start()
        End Sub

        ''' <summary>
        ''' Loops forever: lock the queue, try to take one row, release the lock, then import the
        ''' row or sleep 100 ms when nothing was taken.
        ''' </summary>
        Private Sub DoWork()

            While True
                ' A fresh, empty item each pass, so if the queue is empty or the dequeue fails,
                ' Row stays Nothing and the idle branch below runs.
                Dim oRowData As New ImportRowData()
                Try
                    ' Enter is inside the Try so the Finally always releases the lock, including
                    ' on the Continue While path below.
                    Threading.Monitor.Enter(Queue)
                    If Queue.Count > 0 Then
                        oRowData = Queue.Dequeue()

                        ' A non-first worker puts such rows back at the tail and pauses; the Sleep
                        ' runs before Finally releases the lock, so the other workers wait through
                        ' the pause too.
                        If IsOneOf(oRowData.Row.TableID, clSyncSystem.ProcessTablesWithOnlyOneThread) AndAlso Not Me.FirstWorker Then
                            Queue.Enqueue(oRowData) 'Neu anstellen ans Ende der Queue
                            Threading.Thread.Sleep(100)
                            Continue While
                        End If

                        If Not oRowData.Row Is Nothing Then
                            Me.isBusy = True
                        End If
                    End If
                Catch ex As Exception
                    ' Errors while taking a row are swallowed; the row stays empty and the worker
                    ' just idles for this pass.
                    mdLogger.SilentlyIgnoreException(ex)
                Finally
                    Threading.Monitor.Exit(Queue)
                End Try

                ' No row was taken, so wait 100 ms before polling the queue again instead of
                ' spinning.
                If oRowData.Row Is Nothing Then
                    Threading.Thread.Sleep(100)
                Else
                    Try
                        ' A row may bring its own import routine; it then replaces ImportRow
                        ' entirely, including the decision logic and the statistics updates.
                        If oRowData.AlternativeImportDataFunction Is Nothing Then
                            ImportRow(Me.DataBlock, oRowData, Me.ImportStats, Me.IncDocs, Me.Progress)
                        Else
                            oRowData.AlternativeImportDataFunction.Invoke(Me.DataBlock, oRowData)
                        End If
                    Catch ex As Exception
                        ' Any import error, including the consistency exceptions thrown by
                        ' ImportRow, stops the whole run: the token records the message and
                        ' exception, and all workers exit at their next check.
                        mdLogger.LogException("clSyncSystem.SynchronizeDownload", ex)
                        Me.CancelationToken.Cancel = True
                        Me.CancelationToken.Reason = ex.Message
                        Me.CancelationToken.Exception = ex
                    Finally
                        Me.isBusy = False
                    End Try
                End If

                ' Checked once per pass, after the row is finished, so a row already being
                ' imported is completed before the worker stops.
                If Me.CancelationToken.Cancel Then Exit While
            End While
        End Sub


        ''' <summary>
        ''' Reads the stored replication date and changed flag for the row's table, key and owner,
        ''' and writes them onto the given row, so a row that no longer exists locally still carries
        ''' those values into GetImportDecision.
        ''' </summary>
        Public Shared Sub FillWithDeletedReplicationDateAndChanged(DataBlock As clDataBlock, oRow As clRowData)

            Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
            oQuery.From.Table = xtbl.DL.Table
            oQuery.Fields.Add("94901")
            oQuery.Fields.Add("94900")
            oQuery.Where.AddSimplePart("94001", oRow.Table.TableID)
            oQuery.Where.AddSimplePart("94002", oRow.Key)
            oQuery.Where.AddSimplePart("94999", oRow.Owner)
            Dim dt As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(oQuery, True, Nothing, -1)

            ' No stored entry: both values are reset to Nothing, the default of their type.
            If dt.Rows.Count = 0 Then
                oRow.ReplicationDate = Nothing
                oRow.Changed = Nothing
            Else
                ' A present entry without a replication date gets one day after DateTime's default
                ' value, so a server row with any later replication date still counts as changed
                ' by the server.
                If dt.Rows(0)("DL_ReplicationDate") Is Nothing Then
                    oRow.ReplicationDate = New System.DateTime().AddDays(1)
                    oRow.Changed = mdTypes.MakeBool(dt.Rows(0)("DL_Changed"))
                Else
                    oRow.ReplicationDate = mdTypes.MakeDate(dt.Rows(0)("DL_ReplicationDate"), Nothing)
                    oRow.Changed = mdTypes.MakeBool(dt.Rows(0)("DL_Changed"))
                End If
            End If

        End Sub


        ''' <summary>
        ''' Compares one server row with the local row of the same identifier and carries out the
        ''' action chosen by GetImportDecision, counting results in ImportStats; exceptions thrown
        ''' here reach DoWork, which cancels the run.
        ''' </summary>
        Protected Friend Shared Sub ImportRow(ByVal DataBlock As clDataBlock, ByVal Data As ImportRowData, ByVal ImportStats As clImportStats,
                                              ByVal bIncDocs As Boolean, oProgress As clProgressCallback)

            Dim ServerDeleted As Boolean = Data.ServerDeleted
            Dim r As clRowData = Data.Row
            ' A row for this identifier is returned even when none exists locally; its status is
            ' then enPreparedForAdding, which GetImportDecision reads as locally deleted.
            Dim oLocalRow As clRowData = DataBlock.QueryRow(r.Identifier, False)

            ' For such rows the replication date and changed flag come from the stored entry, not
            ' from the empty local row.
            If oLocalRow.Status = clRowData.enRowStatus.enPreparedForAdding Then 'Für bereits gelöschte zeilen pruefen
                'Hat der Server neuere Daten?
                FillWithDeletedReplicationDateAndChanged(DataBlock, oLocalRow)
            End If

            ' An empty server row or a key or owner mismatch between server and local row is
            ' treated as an internal error that aborts the import.
            If r.IsEmpty() Then
                Throw New mimevel.common.Exceptions.MimevelException("Interner Fehler: Server-Row ist leer" & vbCrLf &
                                                            "  Server: " & r.FullID & vbCrLf &
                                                            "  Lokal: " & oLocalRow.FullID)
            End If

            If oLocalRow.Key <> r.Key OrElse oLocalRow.Owner <> r.Owner Then
                Throw New mimevel.common.Exceptions.MimevelException("Interner Fehler: Key oder Owner sind unterschiedlich" & vbCrLf &
                                                            "Server: " & r.FullID & vbCrLf &
                                                            "Lokal: " & oLocalRow.FullID)
            End If

            Select Case GetImportDecision(ServerDeleted, r, oLocalRow)

                ' Server and local data already match: a row holding only the identifier is
                ' written with Changed False, clearing the local changed flag without rewriting
                ' field values.
                Case clSyncSystem.ImportWorker.enImportDecision.enUpdateChangedFlag
                    Dim oDummy As New clRowData(r.Identifier)
                    oDummy.Status = clRowData.enRowStatus.enReady
                    oDummy.Changed = False
                    clDataEngine.UpdateData_NoChangedFlag_Sync(DataBlock, oDummy, mdGlobals.User.UserID & ";sync")
                    Threading.Interlocked.Increment(ImportStats.Update)
                    Exit Sub

                Case enImportDecision.enAddNew
                    ' Rows of a HolyTable are never added from the download; the skip is traced
                    ' and not counted.
                    If Data.HolyTable Then
                        mdTracer.TraceWarn($"xmltransfer: master table download AddNew ignored for record {Data.Row.Identifier.DisplayID}")
                        Exit Sub
                    End If

                    r.Changed = False
                    ' The server row occupies the block's row slot for its table while it is added
                    ' and its file downloaded, and the slot is removed afterwards.
                    DataBlock.Rows(r.Table) = r
                    clDataEngine.AddNewData_NoChangedFlag_Sync(DataBlock, r, mdGlobals.User.UserID & ";sync")
                    Threading.Interlocked.Increment(ImportStats.AddNew)

                    'Event-Tabellen: Datei nachladen
                    If Array.IndexOf(TableMap.EventTables, r.Fields(0).Table.TableID) >= 0 OrElse r.Fields(0).Table.TableID = "7Q" Then
                        ' The download is skipped when files were not requested for this run or
                        ' the named debug flag is set.
                        If bIncDocs AndAlso Not mdTools.IsDebugFlagTrue("SYNC_DISABLE_DOWNLOAD_OF_MISSING_DOCUMENTS", False) Then
                            Call clSyncSystem.DownloadFile(DataBlock, r, oProgress)
                        End If
                    End If

                    DataBlock.Rows.Remove(r.Table)

                ' Works on a clone of the server row, so r stays unchanged for the XML check, the
                ' conflict object and the trace.
                Case clSyncSystem.ImportWorker.enImportDecision.enUpdate
                    Dim oBackup As clRowData = r.Clone()


                    ' For a HolyTable the cloned data is traced and then cleared with ClearData
                    ' before the update is written.
                    If Data.HolyTable Then ' Holy Tables
                        TraceMergeConflictClearedData(oLocalRow.Identifier, "Update", oLocalRow, r, oBackup)
                        oBackup.ClearData()
                    End If

                    oBackup.Changed = False
                    oBackup.ReplicationDate = r.ReplicationDate

                    ' For table "91" rows whose type field is 2, 3 or 4, field 91001 must parse as
                    ' XML; otherwise a conflict is recorded and oBackup is set to Nothing so the
                    ' update below is skipped.
                    If oLocalRow.TableID = "91" Then
                        Dim intType As Integer = oLocalRow.FieldData("91802", Nothing).ValueInteger
                        Select Case intType
                            Case 3, 4, 2
                                Dim strXML As String = r.FieldData("91001", Nothing).ValueString
                                Try
                                    Dim Doc As New XmlDocument
                                    Doc.LoadXml(strXML)
                                    'Alles korrekt abgehandelt, das XML ist gültig und kann importiert werden.
                                Catch

                                    'Konflikt senden, das XML wurde nicht importiert da es nicht gültig ist.
                                    ImportStats.Conflicts.Add(New clMergeConflict(DataBlock, oLocalRow, r, clMergeConflict.enConflictType.enModifiedConcurrently))
                                    oBackup = Nothing

                                    ' With oBackup already Nothing this picks the local row's
                                    ' FullID, or the server row's when no local row exists, or the
                                    ' fixed text when neither exists.
                                    Dim strRowname As String = If(IsNothing(oBackup), If(IsNothing(oLocalRow), If(IsNothing(r), "no_row_id_available", r.FullID), oLocalRow.FullID), oBackup.FullID)
                                    clSyncSystem.LogError("{0}", $"clSyncSystem.ImportRow: Fehler beim download von {strRowname}: Das heruntergeladene xml ist kein gültiges XML:{vbCrLf}{If(mdTools.IsEmpty(strXML), """empty xml""", strXML)}")
                                End Try
                        End Select
                    End If

                    ' Reached after the failed XML check: the update, the statistics and the file
                    ' download are all skipped.
                    If oBackup Is Nothing Then GoTo case_clSyncSystem_ImportWorker_enDoNothing

                    clDataEngine.UpdateData_NoChangedFlag_Sync(DataBlock, oBackup, mdGlobals.User.UserID & ";sync")
                    Threading.Interlocked.Increment(ImportStats.Update)

                    ' Files are fetched only for non-HolyTable rows of event tables or table "7Q".
                    If Not Data.HolyTable AndAlso (
                        Array.IndexOf(TableMap.EventTables, oBackup.Fields(0).Table.TableID) >= 0 OrElse oBackup.Fields(0).Table.TableID = "7Q") Then

                        If bIncDocs AndAlso Not mdTools.IsDebugFlagTrue("SYNC_DISABLE_DOWNLOAD_OF_MISSING_DOCUMENTS", False) Then
                            Call clSyncSystem.DownloadFile(DataBlock, oBackup, oProgress)
                        End If
                    End If

                Case clSyncSystem.ImportWorker.enImportDecision.enDelete

                    ' Deletes from the server are never applied to a HolyTable; the local row is
                    ' passed as the result, so the trace shows the values that are kept.
                    If Data.HolyTable Then
                        TraceMergeConflictClearedData(oLocalRow.Identifier, "Delete", oLocalRow, r, oLocalRow)
                        GoTo case_clSyncSystem_ImportWorker_enDoNothing
                    End If

                    ' The changed flag is cleared and the server's replication date copied before
                    ' deleting, so the delete is stored as a synced change.
                    oLocalRow.Changed = False
                    oLocalRow.ReplicationDate = r.ReplicationDate
                    clDataEngine.DeleteData_Sync(DataBlock, oLocalRow, mdGlobals.User.UserID & ";sync")
                    Threading.Interlocked.Increment(ImportStats.Delete)
                    Exit Sub

                ' The server row is written with Changed False through UpdateDeletedRecord; this
                ' case adds nothing to ImportStats.
                Case clSyncSystem.ImportWorker.enImportDecision.enUpdateDeleted

                    r.Changed = False
                    clDataEngine.UpdateDeletedRecord(DataBlock, r)
                    Exit Sub

                Case clSyncSystem.ImportWorker.enImportDecision.enConflictDeletedServer
                    ' The conflict sees a server row built from the identifier, special data and
                    ' status of r, not from all of r's fields.
                    Dim r2 As New clRowData(r.Identifier)
                    r2.SetFieldData(r.SpecialData())
                    r2.Status = r.Status

                    Dim c As New clMergeConflict(DataBlock, oLocalRow, r2, clMergeConflict.enConflictType.enDeletedOnServer)

                    ' AutoSolve applies the row's merge strategy; a resolution with no result data
                    ' counts as a delete, any other as an update.
                    If c.AutoSolve(Data.MergeStrategy) Then

                        If c.ResultData Is Nothing Then
                            Threading.Interlocked.Increment(ImportStats.Delete)
                        Else
                            Threading.Interlocked.Increment(ImportStats.Update)
                        End If
                        Exit Sub
                    Else
                        ' Unresolved conflicts are collected under a lock on the list because
                        ' several workers can add to it at once.
                        SyncLock ImportStats.Conflicts
                            ImportStats.Conflicts.Add(c)
                        End SyncLock
                        GoTo case_clSyncSystem_ImportWorker_enDoNothing
                    End If

                Case clSyncSystem.ImportWorker.enImportDecision.enConflictDeletedLocally
                    ' Same handling as the server-side case above, but the conflict uses the
                    ' complete server row.
                    Dim c As New clMergeConflict(DataBlock, oLocalRow, r, clMergeConflict.enConflictType.enDeletedLocally)

                    If c.AutoSolve(Data.MergeStrategy) Then

                        If c.ResultData Is Nothing Then
                            Threading.Interlocked.Increment(ImportStats.Delete)
                        Else
                            Threading.Interlocked.Increment(ImportStats.Update)
                        End If
                        Exit Sub
                    Else
                        SyncLock ImportStats.Conflicts
                            ImportStats.Conflicts.Add(c)
                        End SyncLock
                        GoTo case_clSyncSystem_ImportWorker_enDoNothing
                    End If

                Case clSyncSystem.ImportWorker.enImportDecision.enConflictMerge
                    ' The difference between local and server row, stamped with the server's
                    ' replication date, is what gets written in the branches below.
                    Dim diff As clRowData = oLocalRow.Diff(r, False, True)
                    diff.ReplicationDate = r.ReplicationDate

                    ' A HolyTable with real differences never takes server values in general: the
                    ' diff is cleared and only selected fields may be filled, and only where the
                    ' local value is empty.
                    If Data.HolyTable AndAlso Not diff.Empty Then
                        mdTracer.TraceInfo($"Lokaler Mergekonflikt in Holy Table bei Datensatz {Data.Row.FullID}: " &
                                           $"von Server {diff.ToXML(False, False, False, False, False, False, Nothing, True, False)}" & $" lokal {r.Diff(oLocalRow, False, False).ToXML(False, False, False, False, False, False, Nothing, True, False)}")

                        ' If the diff touches 50802, 50803 or 50606, each of these three that is
                        ' empty locally takes the server value. Example: local 50803 empty and
                        ' 50802 set, so the diff ends up holding only 50803.
                        If (DataBlock.FieldMap.ContainsKey("50802") AndAlso diff.IndexOfField(DataBlock.FieldMap("50802")) > -1) _
                        OrElse (DataBlock.FieldMap.ContainsKey("50803") AndAlso diff.IndexOfField(DataBlock.FieldMap("50803")) > -1) _
                        OrElse (DataBlock.FieldMap.ContainsKey("50606") AndAlso diff.IndexOfField(DataBlock.FieldMap("50606")) > -1) Then
                            TraceMergeConflictClearedData(oLocalRow.Identifier, "ConflictMerge", oLocalRow, r, diff)
                            diff.ClearData()

                            If oLocalRow.ContainsField("50803") Then
                                If String.IsNullOrEmpty(oLocalRow.FieldData("50803", Nothing).ValueStringNullable) Then
                                    diff.SetFieldData(r.FieldData("50803", Nothing))
                                End If
                            End If

                            If oLocalRow.ContainsField("50802") Then
                                If String.IsNullOrEmpty(oLocalRow.FieldData("50802", Nothing).ValueStringNullable) Then
                                    diff.SetFieldData(r.FieldData("50802", Nothing))
                                End If
                            End If

                            If oLocalRow.ContainsField("50606") Then
                                If String.IsNullOrEmpty(oLocalRow.FieldData("50606", Nothing).ValueStringNullable) Then
                                    diff.SetFieldData(r.FieldData("50606", Nothing))
                                End If
                            End If

                        ElseIf DataBlock.FieldMap.ContainsKey("B0606") AndAlso diff.IndexOfField(DataBlock.FieldMap("B0606")) > -1 Then
                            TraceMergeConflictClearedData(oLocalRow.Identifier, "ConflictMerge", oLocalRow, r, diff)
                            diff.ClearData()

                            If oLocalRow.ContainsField("B0606") Then
                                If String.IsNullOrEmpty(oLocalRow.FieldData("B0606", Nothing).ValueStringNullable) Then
                                    diff.SetFieldData(r.FieldData("B0606", Nothing))
                                End If
                            End If

                        ElseIf DataBlock.FieldMap.ContainsKey("98606") AndAlso diff.IndexOfField(DataBlock.FieldMap("98606")) > -1 Then
                            TraceMergeConflictClearedData(oLocalRow.Identifier, "ConflictMerge", oLocalRow, r, diff)
                            diff.ClearData()

                            If oLocalRow.ContainsField("98606") Then
                                If String.IsNullOrEmpty(oLocalRow.FieldData("98606", Nothing).ValueStringNullable) Then
                                    diff.SetFieldData(r.FieldData("98606", Nothing))
                                End If
                            End If

                        Else
                            ' No listed field differs: nothing is taken from the server and a
                            ' concurrent-modification conflict is recorded.
                            TraceMergeConflictClearedData(oLocalRow.Identifier, "ConflictMerge", oLocalRow, r, diff)
                            diff.ClearData()
                            ImportStats.Conflicts.Add(New clMergeConflict(DataBlock, oLocalRow, r, clMergeConflict.enConflictType.enModifiedConcurrently))
                        End If

                        ' Changed is kept True so the local edits still count as unsent; this path
                        ' adds nothing to ImportStats.
                        diff.Changed = True
                        diff.ReplicationDate = r.ReplicationDate
                        clDataEngine.UpdateData_NoChangedFlag_Sync(DataBlock, diff, mdGlobals.User.UserID & ";sync")
                        Exit Sub
                    End If

                    ' Nothing differs, so the row is written as synced with the server's
                    ' replication date and counted as an update.
                    If diff.Empty Then
                        diff.Changed = False
                        clDataEngine.UpdateData_NoChangedFlag_Sync(DataBlock, diff, mdGlobals.User.UserID & ";sync")
                        Threading.Interlocked.Increment(ImportStats.Update)
                        Exit Sub
                    End If

                    diff.Changed = True
                    Dim c As New clMergeConflict(DataBlock, oLocalRow, r, clMergeConflict.enConflictType.enModifiedConcurrently)
                    ' Real differences go through AutoSolve with the row's merge strategy; a
                    ' solved conflict counts as an update, an unsolved one is collected for the
                    ' caller.
                    If c.AutoSolve(Data.MergeStrategy) Then
                        Threading.Interlocked.Increment(ImportStats.Update)
                        Exit Sub
                    Else
                        SyncLock ImportStats.Conflicts
                            ImportStats.Conflicts.Add(c)
                        End SyncLock
                        GoTo case_clSyncSystem_ImportWorker_enDoNothing
                    End If

                Case clSyncSystem.ImportWorker.enImportDecision.enDoNothing
' Target of the GoTo jumps above, so skipped, failed or unresolved cases leave through the same
' exit.
case_clSyncSystem_ImportWorker_enDoNothing:
                    'nothing to do
                    Exit Sub

            End Select
        End Sub

        ''' <summary>
        ''' Writes one trace line per field of oDiffRow with its local, server and result values, so
        ''' data dropped by a merge can be followed in the trace.
        ''' </summary>
        Public Shared Sub TraceMergeConflictClearedData(ri As clRowIdentifier, strType As String, oLocalRow As clRowData, oServerRow As clRowData, oDiffRow As clRowData)
            Try
                Dim sb As New StringBuilder
                For Each fe As mdFieldmap.FieldMap.Entry In oDiffRow.Fields
                    ' Fields whose IDs end in "901" or "900" and fields of group "5" are left out
                    ' of the trace.
                    If Not fe.FieldID.EndsWith("901") AndAlso Not fe.FieldID.EndsWith("900") AndAlso fe.Group <> "5" Then
                        Dim strLocalValue As String = If(oLocalRow Is Nothing, "<NO_ROW>", oLocalRow.FieldData(fe, Nothing).ValueString)
                        Dim strServerValue As String = If(oServerRow Is Nothing, "<NO_ROW>", oServerRow.FieldData(fe, Nothing).ValueString)
                        sb.AppendFormat("{0} : Lokal '{1}' Server '{2}' Result '{3}'" & vbCrLf, fe.FieldID, strLocalValue, strServerValue, oDiffRow.FieldData(fe, Nothing).ValueString)
                    End If
                Next
                ' Nothing is traced when every field was filtered out.
                If (sb.Length > 0) Then
                    mdTracer.Trace("clSyncSyncSystem", $"Mode={strType} RowID={ri.FullID} ClearedData: {sb.ToString()}", "")
                End If
            Catch ex As Exception
                mdLogger.LogException("clSyncSystem.TraceMergeConflictClearedData", ex)
            End Try
        End Sub

        ''' <summary>
        ''' The actions ImportRow can take for one row, as chosen by GetImportDecision.
        ''' </summary>
        Public Enum enImportDecision
            enDoNothing
            enConflictDeletedLocally
            enConflictDeletedServer
            enConflictMerge
            enAddNew
            enDelete
            enUpdate
            enUpdateChangedFlag
            enUpdateDeleted
        End Enum

        ''' <summary>
        ''' Bit flags combined in GetImportDecision; the four bits give 16 combinations, and each
        ''' has its own Case there.
        ''' </summary>
        <Flags()>
        Public Enum enMergeParam
            enNothing = 0
            enSrvChanged = 1 'Server hat die Zeile geändert
            enSrvDeleted = 2 'Server hat die Zeile seit dem letzten Replikationslauf gelöscht
            enLocalChanged = 4 'Client hat die Zeile geändert
            enLocalDeleted = 8 'Die Zeile existiert im Client nicht mehr (in der Finanzbuchhaltung gelöscht)
        End Enum

        ''' <summary>
        ''' Builds the flags from the row states and maps each combination to one action. Example:
        ''' server deleted with a newer replication date and local changes gives 1+2+4=7,
        ''' enConflictDeletedServer.
        ''' </summary>
        Private Shared Function GetImportDecision(ByVal bServerRowDeleted As Boolean, ByVal oServerRow As clRowData, ByVal oLocalRow As clRowData) As clSyncSystem.ImportWorker.enImportDecision
            Dim oDecision As clSyncSystem.ImportWorker.enImportDecision
            Dim oParam As enMergeParam = enMergeParam.enNothing

            ' Server changed means the server's replication date is later than the local one; the
            ' deleted flag alone leads to no action, only together with a newer date (value 3)
            ' does it delete.
            If bServerRowDeleted Then oParam = oParam Or enMergeParam.enSrvDeleted
            '2015-02-19: DL_ReplicationDate updated DL_ChangeDate (V3) bzw. Changed (V4)
            If oServerRow.ReplicationDate > oLocalRow.ReplicationDate Then oParam = oParam Or enMergeParam.enSrvChanged
            If oLocalRow.Changed Then oParam = oParam Or enMergeParam.enLocalChanged
            If oLocalRow.Status = clRowData.enRowStatus.enPreparedForAdding Then oParam = oParam Or enMergeParam.enLocalDeleted

            Select Case oParam
                Case enMergeParam.enNothing
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                Case enMergeParam.enSrvChanged
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enUpdate
                Case enMergeParam.enSrvDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                Case enMergeParam.enSrvChanged Or enMergeParam.enSrvDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDelete

                ' Only local changes: if diffing local against server yields no fields, only the
                ' changed flag is cleared; otherwise the local edits wait to be uploaded.
                Case enMergeParam.enLocalChanged
                    If oLocalRow.Changed Then
                        If oLocalRow.Diff(oServerRow, False, False).Fields.Count = 0 Then
                            oDecision = clSyncSystem.ImportWorker.enImportDecision.enUpdateChangedFlag
                        Else
                            oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                        End If
                    Else
                        oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                    End If

                ' Both sides changed: identical data becomes a plain update, different data goes
                ' to the conflict merge in ImportRow.
                Case enMergeParam.enSrvChanged Or enMergeParam.enLocalChanged
                    Dim oDiff As clRowData
                    oDiff = oLocalRow.Diff(oServerRow, False, False)
                    If oDiff.Empty Then
                        oDecision = clSyncSystem.ImportWorker.enImportDecision.enUpdate
                    Else
                        oDecision = clSyncSystem.ImportWorker.enImportDecision.enConflictMerge
                    End If

                Case enMergeParam.enSrvDeleted Or enMergeParam.enLocalChanged
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                Case enMergeParam.enSrvChanged Or enMergeParam.enSrvDeleted Or enMergeParam.enLocalChanged
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enConflictDeletedServer

                Case enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                ' Missing locally and newer on the server (1+8=9): the server row is added again.
                Case enMergeParam.enSrvChanged Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enAddNew
                Case enMergeParam.enSrvDeleted Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                ' Every server-deleted combination that also has the local-deleted flag set and
                ' includes the server-changed or local-changed flag ends in enUpdateDeleted.
                Case enMergeParam.enSrvChanged Or enMergeParam.enSrvDeleted Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enUpdateDeleted

                Case enMergeParam.enLocalChanged Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enDoNothing
                Case enMergeParam.enSrvChanged Or enMergeParam.enLocalChanged Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enConflictDeletedLocally
                Case enMergeParam.enSrvDeleted Or enMergeParam.enLocalChanged Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enUpdateDeleted
                Case enMergeParam.enSrvChanged Or enMergeParam.enSrvDeleted Or enMergeParam.enLocalChanged Or enMergeParam.enLocalDeleted
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enUpdateDeleted

                Case Else
                    System.Diagnostics.Trace.Assert(False, "Unknown Import descision")
                    oDecision = clSyncSystem.ImportWorker.enImportDecision.enConflictMerge
            End Select

            Return oDecision
        End Function

    End Class

    ''' <summary>
    ''' Reads up to bufferSize bytes of the wrapped stream at once, then serves reads from that
    ''' buffer first and from the wrapped stream afterwards, so the start can be read again after
    ''' resetting Position to 0.
    ''' </summary>
    Public Class clBufferedReadOnlyStreamWrapper
        Inherits clExecLayer.ProxyStream
        ''' <summary>
        ''' Holds the bytes read in the constructor; it is shortened when the stream ends before
        ''' bufferSize bytes, and is empty when nothing could be read.
        ''' </summary>
        Private marrBuffer As Byte()
        ''' <summary>
        ''' Number of bytes handed to callers so far, counting bytes read past the buffer; Position
        ''' reports this value.
        ''' </summary>
        Private mlLocalPos As Integer = 0
        Private mlBufferPos As Integer = 0

        Public Sub New(ByVal oStream As IO.Stream, ByVal bufferSize As Integer)
            MyBase.New(oStream)

            ReDim marrBuffer(bufferSize - 1)
            ' A single Read call fills the buffer, so any short read shrinks the buffer even if
            ' the stream holds more data.
            Dim lBytesRead As Integer = oStream.Read(marrBuffer, 0, bufferSize)
            If lBytesRead < bufferSize Then
                ReDim Preserve marrBuffer(lBytesRead - 1)
            End If
        End Sub

        Public Overrides Property Position As Long
            Get
                Return mlLocalPos
            End Get
            Set(ByVal value As Long)
                ' A rewind to 0 works only while every byte read so far came from the buffer.
                ' Example: with a 4096-byte buffer, rewinding after 1000 bytes works, but after
                ' 4096 or more it throws NotSupportedException.
                If mlLocalPos <> 0 Then
                    If value = 0 AndAlso mlLocalPos < marrBuffer.Length Then
                        mlLocalPos = 0
                    Else
                        Throw New System.NotSupportedException()
                    End If
                Else
                    ' nothing to do, stream was at start and should be at start
                End If
            End Set
        End Property

        ''' <summary>
        ''' Copies byte by byte from the buffer until it is used up or the request is met, then
        ''' reads the rest in one call to the wrapped stream; the result can be smaller than count.
        ''' </summary>
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Dim iReadBytes As Integer = 0

            While count > 0 AndAlso mlLocalPos < marrBuffer.Length
                buffer(offset) = marrBuffer(mlLocalPos)
                mlLocalPos += 1
                offset += 1
                count -= 1
                iReadBytes += 1
            End While

            ' still bytes left to be read by the calling method, so read directly from
            ' the wrapped stream
            If count > 0 Then
                Dim iReadFromBaseStream As Integer = MyBase.BaseStream.Read(buffer, offset, count)
                ' Bytes read from the wrapped stream also advance the position, which is what
                ' stops a later rewind to 0.
                mlLocalPos += iReadFromBaseStream
                iReadBytes += iReadFromBaseStream
            End If

            Return iReadBytes
        End Function

    End Class

    ''' <summary>
    ''' Carries only a message string, passed on to System.Exception.
    ''' </summary>
    Public Class clSyncException
        Inherits System.Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Class
