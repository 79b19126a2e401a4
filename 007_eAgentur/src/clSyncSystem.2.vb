' Supports the sync background worker in several ways: it waits for the shared import queue and
' its workers to drain, checks settings to pick the sync server, logs merge conflicts as change
' events, downloads the files behind synced records, runs a manual sync scenario, and disposes the
' workers' data blocks. A debug flag that is read once controls how much of the xmltransfer
' traffic is logged through the shared logging helpers. The server-side import creates a
' clSyncSystem only to pass its ImportRow to ImportTableCore, together with a row queue and one
' ImportWorker that reads that queue. That worker's own token is set to cancel once the table has
' been processed. WaitForQueuedItemsFinished needs Queue and Workers to be set up elsewhere, and
' it locks on Queue while it scans the workers.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Xml
Imports eAgentur.Core.DBTypes
Imports eAgentur.Core.MLTypes
Imports eAgentur.Fields
Imports eAgentur.User
Imports eAgentur.Api
Imports eAgentur.Fm
Imports eAgentur.Core.DBLayer
Imports eAgentur.Core.Types
Imports eAgentur.API.Queries
Imports eAgentur.API.Types
Imports eAgentur.Core.DataTypes
Imports eAgentur.Core
Imports eAgentur.Core.Expressions
Imports eAgentur.Core.Utils
Imports mimevel.crypto
Imports eAgentur.Core.FieldTypes
Imports eAgentur.Tools
Imports System.Collections.Concurrent
Imports eAgentur.TypeDefs

Imports mimevel.TinyS3Client
Imports eAgentur.Core.Web

Partial Public Class clSyncSystem
    Inherits System.ComponentModel.BackgroundWorker
    Implements clInetTransfer.IProgress

    '  Declarations

    Public Sub WaitForQueuedItemsFinished()
        ' The wait has two phases that share one two-minute deadline: first until the queue is
        ' empty, then until no worker reports busy. Time spent in the first phase is taken from
        ' the second.
        Try
            Dim max As DateTime = Now.AddMinutes(2)
            ' Polls every 100 ms, and a Nothing queue ends this phase at once. Leaving on timeout
            ' does not mean the queue is empty, but the busy phase still runs.
            While Me.Queue IsNot Nothing AndAlso Me.Queue.Count > 0 AndAlso Now < max
                ' Cancellation through the sync token or through
                ' BackgroundWorker.CancellationPending returns at once, with no error and no
                ' further waiting.
                If CancelationToken.Cancel OrElse Me.CancellationPending Then Return
                Thread.Sleep(100)
            End While

            Dim busy As Boolean
            Do
                If CancelationToken.Cancel OrElse Me.CancellationPending Then Return
                busy = False
                ' The queue object serves as the lock, so the busy scan is serialized with any
                ' other code that locks the same object.
                SyncLock Me.Queue
                    If Me.Workers Is Nothing Then
                        'nothing
                    Else
                        ' One busy worker is enough to set busy; the loop then sleeps 10 ms and
                        ' scans again until the deadline.
                        For Each w In Me.Workers
                            If w.isBusy Then
                                busy = True
                            End If
                        Next
                    End If
                End SyncLock
                If busy Then Thread.Sleep(10)
            Loop While Now < max AndAlso busy
        Catch ex As Exception
            ' Any exception ends the wait and is only logged, so callers get no signal about
            ' whether the items finished.
            LogException("clSyncSystem.WairForQueudItemsFinished", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives every worker the same statistics object so that their counts build up in one place.
    ''' Workers must already be assigned here, because For Each over Nothing throws.
    ''' </summary>
    Public Sub SetWorkersStats(ImportStats As clSyncSystem.clImportStats)
        For Each w In Me.Workers
            w.ImportStats = ImportStats
        Next
    End Sub



    '  Methods
    '-------------------------------------------------------------------------------------------------------
    ''' <summary> Ein xmltransfer-Webserver (WebServerAddress) ist eingerichtet. </summary>
    Public Shared Function HasValidJavaStack() As Boolean
        ' Only checks that a value is present; the address is neither validated nor contacted.
        Return IsNotEmpty(Settings.DBProps.WebServerAddress.Value)
    End Function

    ''' <summary> Eine mimevel.Live-Instanz ist eingerichtet: MimevelLiveServerAddress und MimevelLiveSyncApiKey sind gesetzt. </summary>
    Public Shared Function HasValidMimevelLiveSync() As Boolean
        ' Both the address and the API key must be non-empty; if either is missing, the result is
        ' False.
        Return IsNotEmpty(Settings.DBProps.MimevelLiveServerAddress.Value) AndAlso IsNotEmpty(Settings.DBProps.MimevelLiveSyncApiKey.Value)
    End Function

    ''' <summary> Synchronisiert wird mit mimevel.Live, sobald es eingerichtet ist, sonst mit dem xmltransfer-Webserver. </summary>
    Public Shared ReadOnly Property SyncServerIsMimevelLive As Boolean
        Get
            ' The settings are read on every access, so a change takes effect on the next read.
            Return HasValidMimevelLiveSync()
        End Get
    End Property

    ''' <summary>
    ''' Reads the configured strategy text on each call and lets clMergeConflict parse it. The next
    ''' function does the same for the separate non-log-tables setting.
    ''' </summary>
    Private Shared Function GetDefaultMergeConflictStrategy() As enConflictSolvingStrategy
        Return clMergeConflict.ParseMergeConflictStrategy(Settings.DBProps.ConflictSolvingStrategy.Value)
    End Function
    Private Shared Function GetDefaultMergeConflictStrategyNonLogTables() As enConflictSolvingStrategy
        Return clMergeConflict.ParseMergeConflictStrategy(Settings.DBProps.ConflictSolvingStrategyNonLogTables.Value)
    End Function

    ''' <summary>
    ''' Builds a text describing one conflict, writes it as a MergeConflict change event tagged with
    ''' the user ID and ";sync;mergeconflict", and returns that text. Which parts it contains
    ''' depends on the conflict type.
    ''' </summary>
    Friend Shared Function LogSingleMergeConflict(DataBlock As clDataBlock, mc As clMergeConflict) As String
        Dim changes As String = ""
        Try
            ' Key, owner and table name are concatenated in as they stand, without escaping. The
            ' info element stays open until the type-specific message closes it.
            changes = "<xml>" + "<info>" & vbCrLf &
                         "<key>" & mc.Identifier.Key & "</key>" &
                         "<owner>" & mc.Identifier.Owner & "</owner>" &
                         "<table name=""" & mc.Identifier.Table.FriendlyName & """>" & mc.Identifier.Table.TableID & "</table>" & vbCrLf &
                        "<type>" + mc.ConflictType.ToString + "</type>"
            ' A local deletion leaves only the server side to show, so all server values are
            ' written. A server deletion likewise writes all local values.
            If mc.ConflictType = clMergeConflict.enConflictType.enDeletedLocally Then
                changes += vbCrLf & "<message>Konflikt - Datensatz in Ihrer Datenbank gelöscht</message>" & "</info>"
                changes += vbCrLf & "<server_values>" & mc.ServerData.ToXML(False, False, False, False, False, False, Nothing, True, False) & "</server_values>" & vbCrLf
            ElseIf mc.ConflictType = clMergeConflict.enConflictType.enDeletedOnServer Then
                changes += vbCrLf & "<message>Konflikt - Datensatz in der zentralen Datenbank gelöscht</message>" & "</info>"
                changes += vbCrLf & "<local_values>" & mc.LocalData.ToXML(False, False, False, False, False, False, Nothing, True, False) & "</local_values>"
            Else
                ' In every other conflict type, only the fields that differ on each side are
                ' written, through DiffWithLocalValues and DiffWithServerValues.
                changes += vbCrLf & "<message>Konflikt - Datensatz in beiden Datenbanken geändert.</message>" & "</info>"
                changes += vbCrLf & "<local_changes>" & mc.DiffWithLocalValues().ToXML(False, False, False, False, False, False, Nothing, True, False) & "</local_changes>"
                changes += vbCrLf & "<server_changes>" & mc.DiffWithServerValues().ToXML(False, False, False, False, False, False, Nothing, True, False) & "</server_changes>"
            End If
            changes += vbCrLf & "</xml>"
            clDataChangeEvent_Logger.LogEvent(DataBlock.ExecLayer, mc.Identifier, clDataChangeEventMgr.enChangeEventMessageType.MergeConflict,
                                                User.UserID & ";sync;mergeconflict", Nothing, changes, Now, Nothing)
        Catch ex As Exception
            ' On failure, the return value becomes an EXCEPTION element holding the error and the
            ' escaped partial text. If even that fails, both exceptions are appended to the raw
            ' partial text. In either case the caller gets the failure text instead of the
            ' conflict description.
            Try
                changes = "<EXCEPTION>" & ex.ToString & " after " & System.Security.SecurityElement.Escape(changes) & "</EXCEPTION>"
            Catch ex2 As Exception
                changes += " " & ex.ToString & vbCrLf & " +++++ ADDITIONAL ERROR during exception logging +++ " & ex2.ToString

            End Try

        End Try
        Return changes
    End Function

    '  Klasse clSyncSystem
    '-------------------------------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------------------------------
    Friend Shared Function DownloadFile(DataBlock As clDataBlock, oResultRow As clRowData, oProgress As clProgressCallback) As Boolean
        ' Makes sure the file referenced by a synced row exists locally, and downloads it through
        ' DownloadWebDocument when it is missing. Rows of table "7Q" go through clFile, event
        ' tables through clArchive and document tables through clReceipt. Any other table raises
        ' an exception that is caught and logged. Every path ends in Return True, so callers
        ' cannot tell a failed download from a successful one.
        Try
            If oResultRow.TableID = "7Q" Then
                Dim oArchive As New clFile(DataBlock, oResultRow)
                If IsNotEmpty(oArchive.File) Then
                    ' The download happens only when CheckFile(True) reports that the file is
                    ' missing.
                    If Not oArchive.CheckFile(True) Then
                        Dim filenameChanged As Boolean = False
                        ' When the stored path does not belong to the default storage, a new name
                        ' is generated there from the identifier, the designation and the old
                        ' extension, so the download lands in the default storage.
                        If Not clArchiveStorage.IsDefaulStorage(oArchive.File) Then
                            oArchive.File = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oArchive.Identifier, oArchive.Designation, New clFileName(oArchive.File).Extension)
                            filenameChanged = True
                        End If


                        Dim targetfile = FixPath(oArchive.File)
                        ' Progress reporting is optional. With a callback, a sub-progress scaled
                        ' to 100 is created whose message names the record's serialized
                        ' identifier.
                        DownloadWebDocument(DataBlock, oArchive.Identifier, targetfile, If(oProgress Is Nothing, Nothing, oProgress.SubProgress(100, _TF("Lade Datei zum Datensatz {0} herunter. ", oResultRow.Identifier.Serialize()))))
                        ' Only a renamed file forces the record to be rewritten. Path, size and
                        ' row fields are stored through UpdateData_ChangedArchiveStorage, and
                        ' field "7Q801" of the caller's row receives the same path.
                        If filenameChanged Then
                            oArchive.File = MakeArchivePath(targetfile)
                            oArchive.File = targetfile
                            oArchive.FileSize = MakeIntNullable(clArchiveStorage.GetFileSize(targetfile))
                            oArchive.FillRowFromProperties()
                            clDataEngine.UpdateData_ChangedArchiveStorage(DataBlock, oArchive.Row, User.UserID & ";sync", Nothing)
                            oResultRow.SetFieldData("7Q801", oArchive.File, False)
                        End If
                    End If
                End If
            ElseIf oResultRow.TableID.IsAnyOf(TableMap.EventTables) Then
                ' Event tables follow the same pattern: CheckArchiveDocument decides whether to
                ' download, the subject feeds the new name, and Archive() persists a changed path.
                Dim oArchive As New clArchive(DataBlock, oResultRow)

                If IsNotEmpty(oArchive.Filename) Then
                    If Not oArchive.CheckArchiveDocument(True) Then
                        Dim filenameChanged = False
                        If Not clArchiveStorage.IsDefaulStorage(oArchive.Filename) Then
                            oArchive.Filename = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oArchive.Identifier, oArchive.Subject, New clFileName(oArchive.Filename).Extension)
                            filenameChanged = True
                        End If
                        Dim targetfile = FixPath(oArchive.Filename)

                        DownloadWebDocument(DataBlock, oArchive.Identifier, oArchive.Filename, If(oProgress Is Nothing, Nothing, oProgress.SubProgress(100, _TF("Lade Datei zum Datensatz {0} herunter. ", oResultRow.Identifier.Serialize()))))
                        If filenameChanged Then
                            oArchive.Filename = targetfile
                            oArchive.Archive()
                        End If
                    End If
                End If
            ElseIf oResultRow.TableID.IsAnyOf(TableMap.DocumentTables) Then
                Dim oArchive As New clReceipt(DataBlock, oResultRow)

                If IsNotEmpty(oArchive.Datei) Then
                    ' Document tables check existence directly. They compare the storage type of
                    ' the existing path with the default storage type and name a new file after
                    ' InternalKey.
                    If Not clArchiveStorage.Exists(FixPath(oArchive.Datei)) Then
                        Dim filenameChanged = False
                        If clArchiveStorage.GetStorageSpec(FixPath(oArchive.Datei)).StorageProvider.ArchiveStorageType <> clArchiveStorage.DefaultStorage.ArchiveStorageType Then
                            oArchive.Datei = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oArchive.Identifier, oArchive.InternalKey, New clFileName(oArchive.Datei).Extension)
                            filenameChanged = True
                        End If


                        Dim targetfile = FixPath(oArchive.Datei)
                        DownloadWebDocument(DataBlock, oArchive.Identifier, oArchive.Datei, If(oProgress Is Nothing, Nothing, oProgress.SubProgress(100, _TF("Lade Datei zum Datensatz {0} herunter. ", oResultRow.Identifier.Serialize()))))
                        If filenameChanged Then
                            oArchive.Datei = MakeArchivePath(targetfile)


                            ' Save persists the rewritten path of the receipt.
                            oArchive.Save(DataBlock, Nothing, Nothing)
                        End If
                    End If
                End If
            Else
                ' This exception is caught just below and only logged, so unsupported tables also
                ' return True.
                Throw New mimevel.common.Exceptions.MimevelException("Sync mit DownloadFile bei nicht unterstützter Tabelle " & oResultRow.TableID)
            End If
        Catch ex As Exception
            LogException("clSyncSystem:DownloadFile", ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs a manual scenario test of the sync cycle for table "97" on one record with the fixed
    ''' key "SyncUnitTest" and the default owner. Each step runs DoFullSync and then checks the
    ''' replication date, the Changed flag or the row status. The first sync error or failed check
    ''' leaves the Try block, and the collected log is shown in a message box. The test deletes and
    ''' recreates rows and issues direct DELETE statements on the database behind the data block.
    ''' </summary>
    Public Shared Sub RunUnitTest(Datablock As clDataBlock)
        Dim Identifier As New clRowIdentifier("SyncUnitTest", xtbl.RG.Table.DefaultOwner(), xtbl.RG.Table)
        Dim Log As New List(Of String)
        Log.Add("Start " & Identifier.FullID)

        Try
            ' Any existing record with this key is deleted first, so every run starts from the
            ' same state.
            Using oCurrentData As clRowData = Datablock.QueryRow(Identifier, False)
            If oCurrentData.Status = clRowData.enRowStatus.enReady Then
                Log.Add("Info: alten Datensatz gelöscht")
                oCurrentData.Delete(Datablock)
            Else
                Log.Add("Info: ID unverbraucht")
            End If
        End Using
        'Test1. Neuen DS mit fullsync hochladen
        'TEST ANLEGEN MIT REPLICATIONDATE
        Dim err = DoFullSync(datablock, "97", , , , {enSyncType.Download, enSyncType.Transfer, enSyncType.UploadDeleted})
            ' Only the first sync passes explicit sync types (Download, Transfer, UploadDeleted).
            ' Later calls use the default types of DoFullSync.
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim a As New clRowData(Identifier)
            ' A new row with status enPreparedForAdding is saved, which adds it locally.
            a.Status = clRowData.enRowStatus.enPreparedForAdding
            a.SetFieldData("97001", "1")
            a.Save(Datablock)


            'Test2. sync ohne download und upload
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim r1 = Datablock.QueryRow(Identifier, False)
            ' After the upload, the record must carry a replication date.
            If r1.ReplicationDate = Nothing Then
                Log.Add("Test1 failed: no replicationdate")
                Exit Try
            End If

            'Test3. Erneut sync ohne download und ohne upload
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim r2 = Datablock.QueryRow(Identifier, False)
            ' A sync with no local change must leave the replication date as it was.
            If r2.ReplicationDate <> r1.ReplicationDate Then
                Log.Add("Test2 failed: replicationdate changed")
                Exit Try
            End If

            'Test4. Nun Datensatz lokal löschen und wieder sync, tauscht der Datensatz die Replicationsdate aus
            r2.Delete(Datablock)
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim r3 As clRowData = Datablock.QueryRow(Identifier, False)
            ' After a local delete and a sync, QueryRow returns a row in status
            ' enPreparedForAdding, which this test treats as an absent record.
            If r3.Status <> clRowData.enRowStatus.enPreparedForAdding Then
                Log.Add("Test3 failed: record not deleted any more")
                Exit Try
            End If
            ' FillWithDeletedReplicationDateAndChanged fills the row from the deletion log. The
            ' test expects a replication date newer than the one before deletion, and Changed
            ' False.
            clSyncSystem.ImportWorker.FillWithDeletedReplicationDateAndChanged(Datablock, r3)
            If r3.ReplicationDate <= r2.ReplicationDate Then
                Log.Add("Test3 failed: Replicationdate from DL_Deleted ist not newer than old one")
                Exit Try
            End If
            If r3.Changed Then
                Log.Add("Test3 failed: Changed from DL_Deleted is true")
                Exit Try
            End If


            '  TEST WIEDERANLEGEN MIT VORHERIGEM LOKALEM LÖSCHEN
            'Test 5. DS lokal neu anlegen
            Dim rLocal1 = Datablock.QueryRow(Identifier, False)
            rLocal1.SetFieldData("97001", "2")
            rLocal1.Save(Datablock)

            'rInserted wurde mit Status enPreparedForAdding gespeichert
            'nun ins cache neu laden lassen mit Status eAgentur.clRowData.enRowStatus.enReady
            Dim rLocal2 = Datablock.QueryRow(Identifier, False)
            ' Recreating a deleted record locally must keep the replication date of the deletion
            ' and set Changed.
            If rLocal2.ReplicationDate <> r3.ReplicationDate Then
                Log.Add("Test4 failed: Replicationdate from recreated-DS ist different to last one")
                Exit Try
            End If
            If rLocal2.Changed <> True Then
                Log.Add("Test4 failed: Changed not set")
                Exit Try
            End If
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim ServerData2 = Datablock.QueryRow(Identifier, False)

            ' Uploading the recreated record must produce a newer replication date.
            If ServerData2.ReplicationDate <= rLocal2.ReplicationDate Then
                Log.Add("Test5 failed: replicationdate changed")
                Exit Try
            End If

            'TEST LÖSCHEN
            'Test 6
            Dim rLocal3 As clRowData = Datablock.QueryRow(Identifier, False)
            rLocal3.Delete(Datablock)

            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim serverdata3 = Datablock.QueryRow(Identifier, False)

            ' The deletion must have gone through the sync, so the row reads back as
            ' enPreparedForAdding.
            If Not serverdata3.Status = clRowData.enRowStatus.enPreparedForAdding Then
                Log.Add("Test6 failed: record exists")
                Exit Try
            End If

            'TEST autosync bei restore och lhistorydata
            'Test 7 (lokal neu anlegen, sync ausführen. diesmal sollte sync geänderter Datensatz herausfallen, weil nur notwendige daten gespeichert sind)
            Dim rLocal4 As clRowData = Datablock.QueryRow(Identifier, False)
            rLocal4.SetFieldData("97001", "7")
            rLocal4.Save(Datablock)
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim rLocal5 As clRowData = Datablock.QueryRow(Identifier, False)
            ' After the first upload of a new local record, the Changed flag must be cleared.
            If rLocal5.Changed Then
                Log.Add("Test7 failed: side 1, initial upload, changed flag should not be set")
                Exit Try
            End If


            ' Removes the row with a direct SQL statement instead of Delete, doubling single
            ' quotes in key and owner for the SQL literals. Emptying the cache makes the next read
            ' go to the database.
            Datablock.ExecLayer.Execute("DELETE FROM " & xtbl.RG.Table.SQLTableName & " WHERE RG_Group ='" & Identifier.Key.Replace("'", "''") & "' AND RG_Owner ='" & Identifier.Owner.Replace("'", "''") & "'", True)
            Datablock.GetDataEngine.EmptyCache()
            Datablock.GetRow(Identifier)
            'Lokal gelöschten data sind zurück. Die historydaten nicht mehr.
            err = DoFullSync(datablock, "97")

            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If
            Dim rServer4 As clRowData = Datablock.QueryRow(Identifier, False)
            ' After the sync brings the record back, it must exist in status enReady with Changed
            ' False.
            If rServer4.Changed Then
                Log.Add("Test7 failed: side 2, download, changed flag should not be set")
                Exit Try
            End If
            If rServer4.Status <> clRowData.enRowStatus.enReady Then
                Log.Add("Test7 failed: record on side 2 does not exist")
                Exit Try
            End If

            rServer4.Delete(Datablock)
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If

            ' Removes this record's entry from Config_DL_Deleted with the same quote doubling. The
            ' earlier row rLocal5 is then re-added through AddNewData_NoChangedFlag without
            ' setting Changed.
            Datablock.ExecLayer.Execute("DELETE FROM Config_DL_Deleted WHERE DL_TableID ='" & Identifier.Table.TableID.Replace("'", "''") & "' AND DL_UniqueID ='" & Identifier.Key.Replace("'", "''") & "' AND DL_Owner ='" & Identifier.Owner.Replace("'", "''") & "'", True)

            Dim rLocal6 As clRowData = rLocal5
            rLocal6.Status = clRowData.enRowStatus.enPreparedForAdding
            rLocal6.Changed = False
            clDataEngine.AddNewData_NoChangedFlag(Datablock, rLocal6, "test")
            err = DoFullSync(datablock, "97")
            If IsNotEmpty(err) Then
                Log.Add("sync error " & vbCrLf & err)
                Exit Try
            End If

            Dim rLocal7 As clRowData = Datablock.QueryRow(Identifier, False)

            ' The next sync is expected to delete the record locally again, and the values from
            ' the deletion log must leave Changed False.
            If rLocal7.Status <> clRowData.enRowStatus.enPreparedForAdding Then
                Log.Add("Test7 failed: record on side 1 not deleted")
                Exit Try
            End If
            clSyncSystem.ImportWorker.FillWithDeletedReplicationDateAndChanged(Datablock, rLocal7)

            If rLocal7.Changed Then
                Log.Add("Test7 failed: record on side 1 delete-download failed, record changed")
                Exit Try
            End If
            Log.Add("SUCCESS!!")

        Catch ex As Exception
            ' Exceptions are swallowed; the message box still shows the log up to that point,
            ' without the SUCCESS line.
            SilentlyIgnoreException(ex)
        End Try

        MsgBox(String.Join(vbCrLf, Log.ToArray))
    End Sub

    ''' <summary>
    ''' Disposes each worker's DataBlock and clears its slot before the base Dispose runs. A second
    ''' call then skips the cleared slots.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)


        If Workers IsNot Nothing Then

            For i = 0 To UBound(Workers)
                If Workers(i) IsNot Nothing Then
                    Workers(i).DataBlock.Dispose()
                    Workers(i) = Nothing
                End If
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Zentrale Logstelle für XmlTransfer-Werte, speziell wegen Kundenanforderung in Linz, dass alle Soaps geloged werden"

    ''' <summary>
    ''' The Static local caches the lower-cased flag on first access, so later changes to the flag
    ''' go unseen for the rest of the process. An empty value turns debug logging off, "normal" logs
    ''' without a call stack, and any other value adds a stack trace.
    ''' </summary>
    Private Shared ReadOnly Property XmlTransferDebugMode() As String
        Get
            Static value As String = mdTools.GetDebugFlag("XMLTRANSFER_DEBUG").ToLower
            Return value
        End Get
    End Property
    ''' <summary>
    ''' If String.Format fails, for example on braces without matching arguments, the raw message is
    ''' used instead. The message is traced in every case. Without the debug flag it becomes a
    ''' warning with no details; with the flag it goes through LogWithCallstackIfDebugEnabled.
    ''' </summary>
    Friend Shared Sub LogError(strMsg As String, ParamArray params() As Object)
        Dim strFormattedMsg As String = strMsg
        Try
            strFormattedMsg = String.Format(strMsg, params)
        Catch ex As Exception
            mdLogger.LogException("clSyncSystem:LogError", ex)
        End Try
        mdTracer.Trace(strFormattedMsg, "", "")
        If mdTools.IsEmpty(clSyncSystem.XmlTransferDebugMode) Then
            LogWarning("clSyncSystem", strFormattedMsg, Nothing)
        Else
            ' Passing the formatted text as the argument of "{0}" keeps a second format pass from
            ' failing on braces inside it.
            LogWithCallstackIfDebugEnabled("{0}", strFormattedMsg)
        End If
    End Sub
    Friend Shared Sub LogWithCallstackIfDebugEnabled(strMsg As String, ParamArray params() As Object)
        ' There is no guard here, so an invalid format string throws to the caller.
        Dim strFormattedMsg As String = String.Format(strMsg, params)
        mdTracer.Trace(strFormattedMsg, "", "")
        LogWithCallstack(strFormattedMsg)
    End Sub
    Friend Shared Sub LogWithCallstack(strFormattedMsg As String)
        If mdTools.IsEmpty(clSyncSystem.XmlTransferDebugMode) Then Return
        Dim strDetails As String = ""
        If clSyncSystem.XmlTransferDebugMode <> "normal" Then
            ' StackTrace(1) skips the frame of this method. For example, with the flag set to
            ' "full" the warning carries the stack, while with "normal" its details stay empty.
            strDetails = mdTools.Use(New StackTrace(1)).ToString
        End If
        LogWarning("clSyncSystem", strFormattedMsg, strDetails)
    End Sub
    Friend Shared Sub LogIfDebugEnabled(strMsg As String, ParamArray params() As Object)
        ' Returns before formatting when the flag is empty, so debug traces cost nothing when
        ' debugging is off.
        If mdTools.IsEmpty(clSyncSystem.XmlTransferDebugMode) Then Return
        mdTracer.TraceDebug(String.Format(strMsg, params))
    End Sub
#End Region

#Region "ServerExportXmlTransferXml"
    ''' <summary>
    ''' Server side of a download: builds the export XML for one table and one owner. "fieldmap" is
    ''' handed to ExportMimevelLiveFieldMap. For other tables, both the table rows and the DL
    ''' deletion records are filtered by replication date, and no date means everything.
    ''' GetExportTableQueryCore fills oFieldmapEntries, which the export then uses.
    ''' </summary>
    Public Shared Function CreateDownloadChangesXmlAsServer(DataBlock As clDataBlock, strOwner As String, strTableID As String, changesSinceDate As Nullable(Of DateTime), nMaxRecords As Integer, arrFieldmapTables() As String) As String
        If strTableID = "fieldmap" Then
            Return DataBlock.DataEngine.ExportMimevelLiveFieldMap(arrFieldmapTables, changesSinceDate)
        End If
        Dim nEncodeForXml = clDataEngine.enEncodeForXml.Disable
        Dim sqlWhere As String
        Dim sqlDLWhere As String
        Dim sql As String
        Dim oFieldmapEntries As New List(Of FieldMap.Entry)
        Dim oTableMapEntry As TableMap.Entry = TableMap(strTableID)
        ' The comparison is >=, so records whose replication date equals changesSinceDate are sent
        ' again.
        sqlWhere = If(changesSinceDate Is Nothing, "", " WHERE " & oTableMapEntry.ReplicationDateField.GetSQL & ">=" & DBLayer.SQLDateValue(changesSinceDate.Value))
        sqlDLWhere = If(changesSinceDate Is Nothing, "", " AND " & xtbl.DL.Table.ReplicationDateField.GetSQL & ">=" & DBLayer.SQLDateValue(changesSinceDate.Value))
        sql = DataBlock.GetDataEngine.GetExportTableQueryCore(strTableID, sqlWhere, sqlDLWhere, strOwner, True, nMaxRecords, oFieldmapEntries, nEncodeForXml)
        Return DataBlock.ExecLayer.ExportXmltransferServerXml(strTableID, oFieldmapEntries, sql, 0)
    End Function
#End Region


#Region "ServerImportXmlTransferXml 20180313 Beginn neue Api synchronisation"

    Public Shared Function ServerImportXmlTransferXml(DataBlock As clDataBlock, strTableID As String, strOwner As String, oFieldmapTables() As String, strXml As String, oProgress As clInetTransfer.IProgress) As clSyncSystem.clImportTableResult
        ' The field-map XML is loaded with XmlResolver set to Nothing, so external resources are
        ' not resolved. The table list is passed on as comma-joined text, and the result carries
        ' only the error message.
        If strTableID = "fieldmap" Then
            Dim oDoc As New XmlDocument
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(strXml)
            Dim sError As String = ImportFieldmapXml(DataBlock, String.Join(",", oFieldmapTables), oDoc, "row", False, oProgress)
            Return New clImportTableResult With {.ErrorMessage = sError}
        End If
        Return ServerImportXmlTransferRecordsXml(DataBlock, strTableID, strOwner, strXml, oProgress)
    End Function
    Private Shared Function ServerImportXmlTransferRecordsXml(DataBlock As clDataBlock, strTableID As String, strOwner As String, xml As String, oProgress As clInetTransfer.IProgress) As clSyncSystem.clImportTableResult
        Dim nDBVersion As Integer = 1
        Dim oXmlReader As New XmlTextReader(New System.IO.StringReader(xml))
        oXmlReader.XmlResolver = Nothing

        'Beginn Ein neuer IMportTable------------------------------------- 
        Dim ImportStats As New clSyncSystem.clImportStats
        ' This instance exists only to supply ImportRow as the row function for ImportTableCore.
        Dim oOld As New clSyncSystem(DataBlock, Nothing, False)
        Dim pRowFc As New clSyncSystem.ImportRowFunction(AddressOf oOld.ImportRow)
        Dim Cancel As New clSyncSystem.SyncCancelToken(Nothing)
        Dim rowQueue As New Queue(Of ImportRowData)


        'prefetch fieldmap rows
        If strTableID = "fieldmap" Then
            strTableID = "00"
        End If

        ' The worker gets icanceltoken, which is separate from the Cancel token given to
        ' ImportTableCore. Setting icanceltoken.Cancel after the import is what tells the worker
        ' to stop.
        Dim icanceltoken As New SyncCancelToken(Nothing)


        ' There is exactly one worker, and it reads the same rowQueue that ImportTableCore fills.
        Dim nWorkers As Integer = 1
        Dim importWorkers(nWorkers - 1) As ImportWorker
        For i = 0 To nWorkers - 1
            importWorkers(i) = New ImportWorker(icanceltoken, rowQueue, i, Nothing)
        Next

        ' For the field-map table "00", all config_fl_fieldmap rows are prefetched into the data
        ' block before the import.
        If strTableID = "00" Then
            PrefetchFieldmapRows(DataBlock)
        End If
        ' Conflicts are resolved with enClassic, and the DB version is fixed at 1.
        Dim tblResult = ImportTableCore(strTableID, strOwner, oXmlReader, ImportStats, False, enConflictSolvingStrategy.enClassic, nDBVersion, pRowFc, rowQueue, Cancel, oProgress)
        ' Prefetched rows are cleared for whatever table was imported, not only for "00".
        DataBlock.ClearPrefetchedRows(strTableID)
        icanceltoken.Cancel = True

        Return tblResult
        'Ende Ein neuer ImportTable-------------------------------------
    End Function
    Private Shared Sub PrefetchFieldmapRows(DataBlock As clDataBlock)
        DataBlock.SetPrefetchedRows("select * from config_fl_fieldmap")
    End Sub
#End Region
End Class
