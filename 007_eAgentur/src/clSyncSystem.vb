' Synchronises tables with a remote xmltransfer server as a BackgroundWorker. DoWork takes a
' session sync lock, then DoWorkSync starts the import workers, runs each queued SyncTask in order
' and stops at the first task that ends in errors, cancellation or merge conflicts.
' ImportTableCore parses downloaded rows into a queue shared with the ImportWorker instances and
' waits until the workers have drained it. ImportFieldmapXml applies downloaded fieldmap
' definitions through alter-table transactions. The Queue, CancelationToken and merge strategy
' fields are shared state: StartWorkers and DoWorkSync must set them before any import runs.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports Veldevik.UI
Imports ICSharpCode.SharpZipLib.GZip
Imports Newtonsoft.Json.Linq
Imports mimevel, eAgentur.Meldewesen.Globals, System.Threading
Imports mimevel.common.Exceptions
Imports mimevel.tools.websocket.clWebSocketClient
Imports eAgentur.clInetTransfer
Imports mimevel.Interfaces
Imports Timer = System.Timers.Timer
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Xml.Linq
Imports eAgentur.clDataEngine.clAlterTablesTransaction
Imports System.Runtime.CompilerServices

Partial Public Class clSyncSystem
    Inherits BackgroundWorker
    Implements clInetTransfer.IProgress

    ''' <summary>
    ''' Data access context. It is passed to data-change events, merge-conflict logging and the lock
    ''' action, and it backs fieldmap imports.
    ''' </summary>
    Dim DataBlock As clDataBlock

    ''' <summary>
    ''' Tasks that DoWorkSync processes in enumeration order, one table/owner/action each.
    ''' </summary>
    Public oSyncTasks As clSyncTaskList

    ''' <summary>
    ''' Statistics for the task currently running. DoWorkSync replaces this object before each task
    ''' and hands the new one to the workers, so it never holds totals across tasks.
    ''' </summary>
    Public Stats As clImportStats

    ''' <summary>
    ''' Serves as the For Each variable in DoWorkSync, so during a run it always holds the task in
    ''' progress, and after a completed loop it still holds the last task.
    ''' </summary>
    Public CurrentTask As SyncTask

#Region "Synchronizer"
    ''' <summary>
    ''' Strategy for tables whose LogType is enFull. DoWorkSync sets it before any import, and
    ''' GetMergeConflictSolvingStrategy reads it.
    ''' </summary>
    Private mergeConflictSolvingStrategy As enConflictSolvingStrategy
    ''' <summary>
    ''' Strategy for every table whose LogType is not enFull.
    ''' </summary>
    Private mergeConflictSolvingStrategyNonLogTables As enConflictSolvingStrategy

    ''' <summary>
    ''' Sends a local file to the server's fileupload endpoint in one gzip-compressed PUT, then
    ''' checks the server's hash. Throws on a non-OK status, on a JSON reply whose "ok" is false, or
    ''' on a hash mismatch.
    ''' </summary>
    Private Sub UploadFileDirectly(strTableID As String, strOwner As String, strID As String, strFileName As String, oProgress As clProgressCallback)
        Dim nFileSize As Long = clArchiveStorage.GetFileSize(strFileName)
        Dim arrFileBytes As Byte() = mdGlobals.ReadAllBytes(strFileName)
        Dim arrCompressed As Byte() = CompressToGZip(arrFileBytes)
        Dim strExtension As String = Path.GetExtension(strFileName).Trim("."c)
        ' The configured sync username wins. When it is empty, the file's owner is sent as the
        ' username.
        Dim strUsername As String = If(mdTools.IsNotEmpty(mdGlobals.Settings.DBProps.SyncUsername.Value), mdGlobals.Settings.DBProps.SyncUsername.Value, strOwner)
        Dim strPassword As String = mdGlobals.Settings.DBProps.PWD.Value
        Dim strUrl As String = mdEService.GetXmltransferUrl(Nothing) & "/fileupload?OWNER=" & mdEService.UrlEncode(strOwner) & "&TABLE_ID=" & strTableID & "&FILE_ID=" & mdEService.UrlEncode(strID) & "&FILE_EXT=" & mdEService.UrlEncode(strExtension) & "&NO_LOGOUT=1&username=" & strUsername
        ' Traces the URL before the password is appended, so the trace shows only the masked
        ' placeholder.
        mdTracer.Trace("UploadFileDirectly", strUrl & "password=********", "")
        Dim oRequest As HttpWebRequest = mdEService.CreateHttpWebRequest(strUrl & "&password=" & mdEService.UrlEncode(strPassword))
        oRequest.Method = "PUT"
        ' ContentLength must be the compressed size, because that is exactly the number of bytes
        ' the loop below writes.
        oRequest.ContentLength = arrCompressed.Length
        oRequest.ContentType = "application/octet-stream"
        oRequest.Headers.Add("Content-Encoding: gzip")
        Dim nPosition As Integer = 0
        Dim oStream As Stream = oRequest.GetRequestStream()
        Dim strResponse As String
        Dim oJson As JObject
        Dim strServerHash, strLocalHash As String
        ' Writes in chunks of at most 524288 bytes so progress can be reported between writes.
        ' Example: 1,200,000 compressed bytes go out as 524288, 524288 and 151424.
        While nPosition < arrCompressed.Length
            Dim nChunkSize As Integer = Math.Min(arrCompressed.Length - nPosition, 524288)
            oStream.Write(arrCompressed, nPosition, nChunkSize)
            nPosition = nPosition + nChunkSize
            If oProgress IsNot Nothing Then
                ' The reported value is bytes written divided by one hundredth of the uncompressed
                ' file size (at least 1). Example: with nFileSize 1,000,000 the divisor is 10,000,
                ' so after the first chunk it reports 52.
                oProgress.SubProgress(nPosition \ Math.Max(1, CInt(nFileSize \ 100L)), mdGlobals._T("Lade Datei hoch", Nothing))
            End If
        End While
        Dim oResponse As HttpWebResponse = CType(oRequest.GetResponse(), HttpWebResponse)
        strResponse = New StreamReader(oResponse.GetResponseStream()).ReadToEnd()
        If oResponse.StatusCode <> HttpStatusCode.OK Then
            Throw New mdGlobals.clLocalizedException("Fehler beim hochladen der Datei: " & strResponse)
        End If
        oJson = JObject.Parse(strResponse)
        If Not oJson.Value(Of Boolean)("ok") Then
            Throw New mdGlobals.clLocalizedException("Fehler beim hochladen der Datei: {0}", New String() {oJson.Value(Of String)("error")})
        End If
        strServerHash = oJson.Value(Of String)("hash")
        ' The local hash is taken over the uncompressed bytes. The server's "hash" must therefore
        ' describe the decompressed content, and the comparison ignores letter case.
        strLocalHash = clCryptoAPI.CreateHashSHA256(arrFileBytes)
        If Not strServerHash.EqualsCI(strLocalHash) Then
            Throw New mdGlobals.clLocalizedException("Die Datei wurde nicht korrekt hochgeladen. Local hash={0} server hash: {1}", New String() {strLocalHash, strServerHash})
        End If
    End Sub

    ''' <summary>
    ''' Compresses a byte array to gzip in memory at optimal level. An empty input still yields a
    ''' valid gzip header and trailer.
    ''' </summary>
    Private Function CompressToGZip(arrFileBytes As Byte()) As Byte()
        Dim oMemoryStream As New MemoryStream(arrFileBytes.Length)
        Dim oGZipStream As New GZipStream(oMemoryStream, CompressionLevel.Optimal, False)
        oGZipStream.Write(arrFileBytes, 0, arrFileBytes.Length)
        ' Closing the GZipStream flushes the remaining compressed data and the gzip trailer.
        ' MemoryStream.ToArray still works after the stream is closed, so the result is complete.
        oGZipStream.Close()
        Return oMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Builds a temp-folder file name for an xmltransfer log. Table ID and owner are cut to 30
    ''' characters, and the thread name and process id keep parallel threads and processes from
    ''' sharing a file.
    ''' </summary>
    Public Shared Function MakeXmlTransferTempLogFileName(strTableID As String, strOwner As String, strActionName As String) As String
        Dim strFileName As String = Path.GetTempPath() & Path.DirectorySeparatorChar & mdGlobals.SoftwareName & "_xmltransfer_" & mdToolsPrivate.Left(strTableID, 30) & "_" & mdToolsPrivate.Left(strOwner, 30) & "_" & strActionName & "_" & Thread.CurrentThread.Name & "-pid" & System.Diagnostics.Process.GetCurrentProcess.Id
        ' With the XMLTRANSFER_DEBUG flag set, a timestamp and tick count are appended, so every
        ' call gets a new file instead of overwriting the previous one.
        If mdTools.IsNotEmpty(mdTools.GetDebugFlag("XMLTRANSFER_DEBUG")) Then
            strFileName = strFileName & DateTime.Now.ToString("yyyy-MM-dd_HHmmss-") & DateTime.Now.Ticks
        End If
        Return strFileName & ".xml"
    End Function

    ''' <summary>
    ''' Runs every task in oSyncTasks and returns a text of errors, the cancellation notice or
    ''' conflict details. The text is empty when all tasks finish cleanly.
    ''' </summary>
    Public Function DoWorkSync(Optional conflictSolvingStrategy As enConflictSolvingStrategy = enConflictSolvingStrategy.enDefaultSetting, Optional conflictSolvingStrategyNonLogTables As enConflictSolvingStrategy = enConflictSolvingStrategy.enDefaultSetting) As String
        ' An instance configured to act as xmltransfer server refuses to sync as a client and
        ' throws immediately.
        If mdGlobals.Settings.DBProps.ActAsXmltransferServer.Value Then
            Throw New clSyncException("Die Software läuft als xmltransfer Server und kann daher nicht als client mit anderen xmltransfer Servern synchronisieren")
        End If
        Dim strResult As String = ""
        Dim colErrors As List(Of String) = Nothing
        NotifyStatusGeneral("Start Synchronisation")
        ' When neither strategy argument carries any bit of ModeMask, the whole value is replaced
        ' by the configured default. Any flag bits outside the mask are dropped along with it.
        If (conflictSolvingStrategy And enConflictSolvingStrategy.ModeMask) = 0 Then
            conflictSolvingStrategy = GetDefaultMergeConflictStrategy()
        End If
        mergeConflictSolvingStrategy = conflictSolvingStrategy
        If (conflictSolvingStrategyNonLogTables And enConflictSolvingStrategy.ModeMask) = 0 Then
            conflictSolvingStrategyNonLogTables = GetDefaultMergeConflictStrategyNonLogTables()
        End If
        mergeConflictSolvingStrategyNonLogTables = conflictSolvingStrategyNonLogTables
        Try
            ' Starts at least one worker, even when SyncProcessThreads is zero or negative.
            ' Workers must exist before SynchronizeTable queues rows.
            StartWorkers(mdTools.Max(New Integer() {1, mdGlobals.Settings.DBProps.SyncProcessThreads.Value}))
            For Each CurrentTask In oSyncTasks
                If mdGlobals.DataChangeEventMgr IsNot Nothing Then
                    mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enBeforeSync, New Object() {CurrentTask})
                End If
                Stats = New clImportStats()
                ' The workers write into the same Stats object that is checked below for
                ' conflicts.
                SetWorkersStats(Stats)
                If CurrentTask.CanSkip() Then
                    NotifyStatus("Übertragung unnötig.", True)
                    colErrors = New List(Of String)
                Else
                    NotifyStatus("Übertragung läuft ...")
                    ' Both flags are the inverse of AlwaysCompleteTable. When a complete table
                    ' transfer is configured, both are False.
                    colErrors = SynchronizeTable(CurrentTask, Stats, Not mdGlobals.Settings.DBProps.AlwaysCompleteTable.Value, Not mdGlobals.Settings.DBProps.AlwaysCompleteTable.Value)
                    If colErrors.Count > 0 Then
                        For Each strError As String In colErrors
                            strResult = strResult & "Übertragung nicht erfolgreich: " & strError & vbCrLf
                        Next
                        NotifyStatus("Fehler sind aufgetreten " & Stats.ToString())
                        ' The first task with errors ends the whole run. Later tasks are not
                        ' attempted, and ClearPeekData and the after-sync events are skipped for
                        ' this task.
                        Exit For
                    End If
                    If MyBase.CancellationPending Then
                        strResult = "Abbruch durch Benutzer " & Stats.ToString()
                        NotifyStatus(strResult)
                        Exit For
                    End If
                    ' Merge conflicts also stop the run. Each conflict is logged and appended to
                    ' the result, separated by a line of asterisks.
                    If Stats.Conflicts.Count > 0 Then
                        strResult = "Mergekonflikte sind aufgetreten, Anzahl:" & Stats.Conflicts.Count.ToString() & " Tabelle:" & CurrentTask.TableID & "/" & CurrentTask.Owner & " Typ:" & CurrentTask.Action.ToString()
                        NotifyStatus(strResult)
                        Try
                            For Each oConflict As clMergeConflict In Stats.Conflicts
                                Dim strConflict As String = LogSingleMergeConflict(DataBlock, oConflict)
                                strResult = strResult & vbCrLf & "**********************************" & vbCrLf & strConflict
                            Next
                        Catch ex As Exception
                            mdLogger.LogException("clSyncSystem.DoWorkSync", ex)
                            strResult = strResult & vbCrLf & "Fehler beim ermitteln der Differenzen: " & ex.ToString().Replace(vbCrLf, "")
                        End Try
                        Exit For
                    End If
                    NotifyStatus("beendet. " & Stats.ToString(), True)
                End If
                ' Reached only for tasks that were skipped or finished without errors,
                ' cancellation or conflicts.
                CurrentTask.ClearPeekData()
                If mdGlobals.DataChangeEventMgr IsNot Nothing Then
                    mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enAfterSync, New Object() {CurrentTask, Stats})
                End If
                clNotificationBroker.Notify("Sync", "AfterSync", New Object() {CurrentTask, Stats})
            Next
        Finally
            ' Runs even when an exception escapes the loop, so rows still queued are discarded and
            ' the workers receive the cancel signal.
            StopWorkers()
        End Try
        ' The general status depends only on colErrors. A run stopped by cancellation or conflicts
        ' with no errors still reports "Übertragung beendet", while the details go into the
        ' returned text.
        If colErrors IsNot Nothing AndAlso colErrors.Count = 0 Then
            NotifyStatusGeneral("Übertragung beendet")
        Else
            ' colErrors is Nothing only when oSyncTasks was empty, so the loop never ran. In that
            ' case the message says so instead of listing errors.
            If mdTools.IsNotEmpty(CancelationToken.Reason) AndAlso colErrors IsNot Nothing Then
                colErrors.Add(CancelationToken.Reason)
            End If
            NotifyStatusGeneral("Übertragung nicht erfolgreich: " & If(colErrors IsNot Nothing, String.Join(vbCrLf, colErrors.ToArray()), "clErrors was Nothing"))
            If colErrors IsNot Nothing Then
                LogError("DoWorkSync:Sync-Errors: {0}", New Object() {String.Join(vbCrLf, colErrors.ToArray())})
            End If
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Exposes the BackgroundWorker cancellation flag through the IProgress interface, so shared
    ''' import code can poll it without knowing this class.
    ''' </summary>
    Public Shadows ReadOnly Property CancellationPending As Boolean Implements clInetTransfer.IProgress.CancellationPending
        Get
            Return MyBase.CancellationPending
        End Get
    End Property

    ''' <summary>
    ''' Takes the session's sync lock before syncing. While the lock cannot be taken, the user is
    ''' offered three choices. Result 3000 aborts without syncing, result 2000 force-releases the
    ''' lock and proceeds, and any other result tries again.
    ''' </summary>
    Private Sub clSyncSystem_DoWork(sender As Object, e As DoWorkEventArgs)
        Dim oLockAction As clSessionInfo.clLockAction = mdGlobals.SessionInfo.CreateLockAction(DataBlock.GetDataEngine(), clSessionInfo.enLockAction.enSync, mdGlobals.Settings.DBProps.UID.Value, "")
        Do While Not oLockAction.LockAction(8.0)
            Select Case oLockAction.ShowWarnMessage(New String() {mdGlobals._T("Wiederholen", Nothing), mdGlobals._T("Sperre übergehen", Nothing), mdGlobals._T("Abbrechen", Nothing)})
                Case 3000
                    Exit Sub
                Case 2000
                    oLockAction.ReleaseAction(True)
                    Exit Do
            End Select
        Loop
        Try
            DoWorkSync(enConflictSolvingStrategy.enDefaultSetting, enConflictSolvingStrategy.enDefaultSetting)
        Finally
            ' The lock is released even when DoWorkSync throws.
            oLockAction.ReleaseAction()
        End Try
    End Sub

    ''' <summary>
    ''' Instance wrapper that passes this object's queue, cancel token and progress interface to the
    ''' shared implementation.
    ''' </summary>
    Private Function ImportTable(strTableID As String, strUser As String, oXmlReader As XmlReader, oImportStats As clImportStats, bHolyTable As Boolean, nMergeConflictSolvingStrategy As enConflictSolvingStrategy, nRun As Integer, AlternativeImportDataFunction As ImportRowFunction) As clImportTableResult
        Return ImportTableCore(strTableID, strUser, oXmlReader, oImportStats, bHolyTable, nMergeConflictSolvingStrategy, nRun, AlternativeImportDataFunction, Queue, CancelationToken, Me)
    End Function

    ''' <summary>
    ''' Streams the rows of one table from XML into the worker queue and returns only after the
    ''' workers have taken every queued row. It also returns the server's row count check,
    ''' continuation ID and continue-from date.
    ''' </summary>
    Private Shared Function ImportTableCore(strTableID As String, strUser As String, oXmlReader As XmlReader, oImportStats As clImportStats, bHolyTable As Boolean, nMergeConflictSolvingStrategy As enConflictSolvingStrategy, nRun As Integer, AlternativeImportDataFunction As ImportRowFunction, Queue As Queue(Of ImportRowData), CancelationToken As SyncCancelToken, oProgress As clInetTransfer.IProgress) As clImportTableResult
        If oXmlReader Is Nothing Then
            Throw New MimevelException("ImportTable " & strTableID & " user " & strUser & ": oXmlReader is Nothing")
        End If
        Dim nRowsRead As Integer = 0
        Dim nRowsProcessed As Integer = 0
        Dim oReader As XmlReader = oXmlReader
        Dim oTable As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(strTableID)
        Dim oResult As New clImportTableResult()
        ' Values are HTML-decoded unless database fields are globally stored XML-encoded. An info
        ' element with StringEncoding="None" can also switch decoding off.
        Dim bDecodeStrings As Boolean = Not mdGlobals.XmlEncodeDatabaseFields
        LogIfDebugEnabled("begin ImportTable {0}", New Object() {strTableID})
        Try
            While oReader.Read()
                If CancelationToken.Cancel Then
                    Exit While
                End If
                ' The rows attribute is compared as text with the number of rows read so far, so
                ' "12" matches 12 rows but "012" would throw. The result element is expected after
                ' the rows.
                If oReader.Name.Equals("result") AndAlso oReader.HasAttributes Then
                    While oReader.MoveToNextAttribute()
                        If oReader.LocalName = "rows" Then
                            If nRowsRead.ToString() = oReader.Value Then
                                oResult.RowsDownloaded = nRowsRead
                            Else
                                Throw New MimevelException("Die Anzahl der heruntergeladenen Zeilen entspricht nicht der Anzahl der importierten Zeilen!")
                            End If
                        End If
                        If oReader.LocalName = "continuationID" Then
                            oResult.ContinuationID = oReader.Value
                        ElseIf oReader.LocalName = "continueFromDate" Then
                            oResult.ContinueFromDate = mdTypes.MakeDate(oReader.Value, Nothing)
                        End If
                    End While
                End If
                If oReader.Name.Equals("info") Then
                    If oReader.MoveToFirstAttribute() Then
                        Do
                            If oReader.Name.Equals("StringEncoding") AndAlso oReader.Value = "None" Then
                                bDecodeStrings = False
                            End If
                        Loop While oReader.MoveToNextAttribute()
                    End If
                ElseIf oReader.Name.Equals("z:row") OrElse oReader.Name.Equals("row") Then
                    Dim bServerDeleted As Boolean = False
                    Dim oRow As New clRowData()
                    oRow.Status = clRowData.enRowStatus.enReady
                    oRow.Table = oTable
                    ' A row element without attributes is ignored and not counted.
                    If oReader.HasAttributes Then
                        nRowsRead = nRowsRead + 1
                        oReader.MoveToFirstAttribute()
                        Dim oRowData As ImportRowData
                        Do
                            Dim strFieldID As String
                            ' Attribute names beginning with an underscore are converted by
                            ' Key2Str into a field ID.
                            If oReader.LocalName.StartsWith("_"c) Then
                                strFieldID = mdTools.Key2Str(oReader.LocalName)
                            ElseIf oReader.LocalName.Length > 3 AndAlso oReader.LocalName(2) = "_" Then
                                If oReader.LocalName.Length = 10 AndAlso oReader.LocalName.EndsWith("_Deleted") Then
                                    strFieldID = strTableID & "902"
                                Else
                                    strFieldID = mdGlobals.FieldMap.FieldIDbyRealName(oReader.LocalName)
                                    If strFieldID Is Nothing Then
                                        mdTracer.TraceWarn("Unknown field attribute " & oReader.LocalName)
                                        ' Continue Do in a Do...Loop While jumps to the loop
                                        ' condition, so MoveToNextAttribute still advances past
                                        ' the unknown attribute.
                                        Continue Do
                                    End If
                                End If
                            Else
                                ' Any other attribute name aborts the whole table import.
                                Throw New clSyncException("Unknown field " & oReader.LocalName)
                            End If
                            Try
                                Dim strValue As String = oReader.Value
                                ' For tables 93, H0 and 24, field 999 is always stored as
                                ' "System", whatever value was received.
                                If strTableID.IsAnyOf(New String() {"93", "H0", "24"}) AndAlso strFieldID.Equals(strTableID & "999") Then
                                    strValue = "System"
                                End If
                                ' The 902 field is not written to the row. It only sets the
                                ' ServerDeleted flag passed to the worker.
                                If strFieldID.Equals(strTableID & "902") Then
                                    bServerDeleted = mdTypes.MakeBool(oReader.Value)
                                Else
                                    Dim oField As mdFieldmap.FieldMap.Entry = Nothing
                                    If mdGlobals.FieldMap.TryGetValue(strFieldID, oField) Then
                                        ' The text "[[NULL]]" is the wire marker for a database
                                        ' null.
                                        If strValue = "[[NULL]]" Then
                                            oRow.SetFieldData(mdGlobals.FieldMap.Item(strFieldID), Nothing)
                                        ElseIf oField.FieldType = mdFieldmap.enFieldType.enFloat Then
                                            Dim oValue As Object = Nothing
                                            Dim dblValue As Double
                                            ' Floats are parsed with the invariant culture. Text
                                            ' that fails to parse is stored as Nothing rather than
                                            ' raising an error.
                                            If Double.TryParse(strValue, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, dblValue) Then
                                                oValue = dblValue
                                            End If
                                            oRow.SetFieldData(mdGlobals.FieldMap.Item(strFieldID), oValue)
                                        Else
                                            If bDecodeStrings Then
                                                ' Field 91001 is decoded only when its value is not
                                                ' a raw XML document, so an inline "<?xml" payload
                                                ' is kept as received.
                                                If oField.FieldID = "91001" Then
                                                    If Not strValue.StartsWith("<?xml") Then
                                                        strValue = mdDeEncode.DecodeHtml(strValue)
                                                    End If
                                                Else
                                                    strValue = mdDeEncode.DecodeHtml(strValue)
                                                End If
                                            End If
                                            oRow.SetFieldData(mdGlobals.FieldMap.Item(strFieldID), strValue)
                                        End If
                                    Else
                                        mdTracer.Trace("ImportTable", "FieldID: " & strFieldID & " nicht gefunden! Ignoriere Attribut", "")
                                    End If
                                End If
                            Catch ex As Exception
                                mdTracer.Trace("ImportTable", "FieldID: " & strFieldID & " nicht gefunden !!", "")
                            End Try
                        Loop While oReader.MoveToNextAttribute()
                        LogIfDebugEnabled("ImportTable read table {0}", New Object() {strTableID})
                        ' Returns the reader from the attributes to the element, so the next Read
                        ' continues with the following node.
                        oReader.MoveToElement()
                        ' In server mode, rows arriving without an owner are assigned to the
                        ' uploading user.
                        If oRow.Owner Is Nothing AndAlso mdGlobals.Settings.DBProps.ActAsXmltransferServer.Value Then
                            oRow.Owner = strUser
                        End If
                        oRowData.Row = oRow
                        oRowData.ServerDeleted = bServerDeleted
                        oRowData.HolyTable = bHolyTable
                        oRowData.MergeStrategy = nMergeConflictSolvingStrategy
                        oRowData.AlternativeImportDataFunction = AlternativeImportDataFunction
                        ' The queue is shared with the workers, so enqueueing and counting happen
                        ' under its monitor. Rows processed equals rows read minus rows still
                        ' queued.
                        Try
                            Monitor.Enter(Queue)
                            Queue.Enqueue(oRowData)
                            nRowsProcessed = nRowsRead - Queue.Count
                            ' A worker failure stored in the token cancels the import and is
                            ' rethrown here, on the reading thread.
                            If CancelationToken.Exception IsNot Nothing Then
                                CancelationToken.CancelAsyncInternal()
                                Throw CancelationToken.Exception
                            End If
                        Finally
                            Monitor.Exit(Queue)
                        End Try
                        ' Progress is reported whenever the processed count is a multiple of 10,
                        ' including 0.
                        If nRowsProcessed Mod 10 = 0 Then
                            oProgress.NotifyStatus(CStr(nRowsProcessed))
                        End If
                    End If
                End If
            End While
        Finally
            ' The reader is closed even when parsing fails or is cancelled.
            If oXmlReader IsNot Nothing Then
                oXmlReader.Close()
            End If
        End Try
        ' Waits for the workers to drain the queue, polling every 100 ms. Example: 250 rows read
        ' with 40 still queued reports 210 processed.
        Do While nRowsProcessed < nRowsRead
            Try
                Monitor.Enter(Queue)
                nRowsProcessed = nRowsRead - Queue.Count
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            Finally
                Monitor.Exit(Queue)
            End Try
            ' A cancellation during the wait returns the result with the token's reason as
            ' ErrorMessage instead of throwing.
            If CancelationToken.Cancel Then
                oResult.ErrorMessage = CancelationToken.Reason
                Return oResult
            End If
            If nRowsProcessed Mod 10 = 0 Then
                oProgress.NotifyStatus(CStr(nRowsProcessed) & " (gepuffert)" & If(nRun > 1, mdGlobals._TF(", Lauf {0}", New Object() {nRun}), ""))
            End If
            Thread.Sleep(100)
        Loop
        ' A worker exception raised after the last row was queued is rethrown only here.
        If CancelationToken.Exception IsNot Nothing Then
            Throw CancelationToken.Exception
        End If
        LogIfDebugEnabled("end ImportTable {0}", New Object() {strTableID})
        Return oResult
    End Function

    ''' <summary>
    ''' Instance wrapper that imports fieldmap rows named "z:row" through this object's data block,
    ''' with this object as progress.
    ''' </summary>
    Private Function ImportFieldmap(strTablesIDList As String, oXML As XmlDocument, bLocalFieldmapIsMaster As Boolean) As String
        Return ImportFieldmapXml(DataBlock, strTablesIDList, oXML, "z:row", bLocalFieldmapIsMaster, Me)
    End Function

    ''' <summary>
    ''' Applies downloaded fieldmap definitions for the listed tables. Each field that is new or
    ''' differs from the local fieldmap is added or changed through an alter-table transaction, and
    ''' one transaction is reused while consecutive rows belong to the same table.
    ''' </summary>
    Private Shared Function ImportFieldmapXml(DataBlock As clDataBlock, strTablesIDList As String, oXML As XmlDocument, strRowElementName As String, bLocalFieldmapIsMaster As Boolean, oProgress As clInetTransfer.IProgress) As String
        Dim strTableID, strFieldID As String
        Dim nFieldType As Integer
        Dim strFriendlyName, strFieldName, strFormat, strSQLTableName, strParameters As String
        Dim nRow As Long = 0
        Dim strResult As String = ""
        Dim oNodes As XmlNodeList = oXML.GetElementsByTagName(strRowElementName)
        Dim oNode As XmlNode
        Dim strPrefetchedTableID As String = ""
        Dim oAlterTransaction As clDataEngine.clAlterTablesTransaction = Nothing
        Try
            ' Only nodes with more than five attributes are treated as field definitions. Fields
            ' ending in 902 or 905 are never imported.
            For Each oNode In oNodes
                If oProgress.CancellationPending Then
                    Exit For
                End If
                If nRow Mod 10L = 0L Then
                    oProgress.NotifyStatus(CStr(nRow) & " / " & CStr(oNodes.Count))
                End If
                nRow = nRow + 1
                If oNode.Attributes.Count > 5 Then
                    strFieldID = oNode.Attributes("FL_FieldID").Value.ToUpper()
                    If Not strFieldID.EndsWith("902") AndAlso Not strFieldID.EndsWith("905") Then
                        strTableID = oNode.Attributes("FL_TableID").Value.ToUpper()
                        nFieldType = mdTypes.MakeInt(oNode.Attributes("FL_FieldType").Value)
                        strFormat = mdTypes.MakeText(oNode.Attributes("FL_Format")?.Value)
                        strFriendlyName = mdTypes.MakeText(oNode.Attributes("FL_FriendlyName")?.Value)
                        ' Accepts either FL_Fieldname or FL_FieldName and takes the first
                        ' non-empty one.
                        strFieldName = mdTools.Coalesce(New String() {mdTypes.MakeText(oNode.Attributes("FL_Fieldname")?.Value), mdTypes.MakeText(oNode.Attributes("FL_FieldName")?.Value)})
                        strParameters = mdDeEncode.Decode(mdTypes.MakeText(oNode.Attributes("FL_Parameters")?.Value))
                        Dim strGroup As String = mdDeEncode.Decode(mdTypes.MakeText(oNode.Attributes("FL_Group")?.Value))
                        Dim dtReplicationDate As Date? = mdTypes.MakedateNullable(mdTypes.MakeText(oNode.Attributes("FL_ReplicationDate")?.Value), Nothing)
                        Dim strModifiedBy As String = mdTypes.MakeText(oNode.Attributes("FL_ModifiedBy")?.Value)
                        ' The table must occur as a substring of strTablesIDList and also exist in
                        ' the local TableMap.
                        If strTablesIDList.Contains(strTableID) AndAlso mdGlobals.TableMap.ContainsKey(strTableID) Then
                            Dim bChanged As Boolean = True
                            Dim oField As mdFieldmap.FieldMap.Entry = Nothing
                            ' A field missing locally counts as changed. Group and ModifiedBy
                            ' count only when the incoming value is non-empty, and the replication
                            ' date only when one is supplied.
                            If mdGlobals.FieldMap.TryGetValue(strFieldID, oField) Then
                                bChanged = False
                                If CInt(oField.FieldType) <> nFieldType Then
                                    bChanged = True
                                End If
                                If oField.FriendlyName <> strFriendlyName Then
                                    bChanged = True
                                End If
                                If oField.RealFieldName <> strFieldName Then
                                    bChanged = True
                                End If
                                If oField.ParametersOriginal <> strParameters Then
                                    bChanged = True
                                End If
                                If oField.FieldFormat <> strFormat Then
                                    bChanged = True
                                End If
                                If oField.Group <> strGroup AndAlso mdTools.IsNotEmpty(strGroup) Then
                                    bChanged = True
                                End If
                                If oField.ModifiedBy <> strModifiedBy AndAlso mdTools.IsNotEmpty(strModifiedBy) Then
                                    bChanged = True
                                End If
                                If dtReplicationDate.HasValue Then
                                    If Not oField.ReplicationDate.HasValue OrElse oField.ReplicationDate <> dtReplicationDate.Value Then
                                        bChanged = True
                                    End If
                                End If
                            End If
                            If bChanged Then
                                ' This field ID with real name WV_DueDate is always left out of
                                ' the fieldmap download.
                                If strFieldID = "78822" AndAlso strFieldName = "WV_DueDate" Then
                                    mdTracer.TraceInfo("fieldmap download: ignoring field " & strFieldID & " " & strFieldName)
                                Else
                                    ' When the table changes, the previous transaction is disposed
                                    ' and the previous prefetch cleared. Rows for the new table
                                    ' are prefetched, with single quotes doubled for SQL.
                                    If strPrefetchedTableID <> strTableID Then
                                        If oAlterTransaction IsNot Nothing Then
                                            oAlterTransaction.Dispose()
                                            oAlterTransaction = Nothing
                                        End If
                                        If mdTools.IsNotEmpty(strPrefetchedTableID) Then
                                            DataBlock.ClearPrefetchedRows(strPrefetchedTableID)
                                        End If
                                        DataBlock.SetPrefetchedRows("select * from Config_FL_Fieldmap where FL_TableID='" & strTableID.Replace("'", "''") & "'")
                                        strPrefetchedTableID = strTableID
                                    End If
                                    strSQLTableName = mdGlobals.TableMap(strTableID).SQLTableName
                                    Try
                                        If oAlterTransaction Is Nothing Then
                                            oAlterTransaction = DataBlock.DataEngine.BeginAlterTable(strSQLTableName, DataBlock)
                                        End If
                                        ' Fields not yet in the fieldmap are added. Existing ones
                                        ' are changed, and only the change call passes the group.
                                        If Not mdGlobals.FieldMap.ContainsKey(strFieldID) Then
                                            oAlterTransaction.AddFieldmapField(strFieldID, strFriendlyName, strFieldName, strTableID, strSQLTableName, nFieldType, strFormat, strParameters, dtReplicationDate, False, strModifiedBy, "")
                                        Else
                                            oAlterTransaction.ChangeFieldmapField(strFieldID, strFriendlyName, strFieldName, strTableID, strSQLTableName, nFieldType, strFormat, strGroup, strParameters, dtReplicationDate, False, strModifiedBy, Nothing)
                                        End If
                                    Catch ex As Exception
                                        ' Reports the failing field's details as status, then
                                        ' rethrows so the whole import stops.
                                        oProgress.NotifyStatus(String.Format("AddFieldmapField fehlgeschlagen für Feld mit der ID {0}, FriendlyName {1}, FieldName {2}," & vbCrLf & "TableId {3}, TableName {4}, FieldType {5} Format {6} Group {7} Parameters {8} ReplicationDate {9} ModifiedBy {10}", strFieldID, strFriendlyName, strFieldName, strTablesIDList, strSQLTableName, nFieldType, strFormat, strGroup, strParameters, If(dtReplicationDate.HasValue, dtReplicationDate.Value.ToString(), ""), strModifiedBy))
                                        Throw
                                    End Try
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            If mdTools.IsNotEmpty(strPrefetchedTableID) Then
                DataBlock.ClearPrefetchedRows(strPrefetchedTableID)
            End If
        Finally
            ' Disposes the last open transaction even when an exception or cancellation ends the
            ' loop early.
            If oAlterTransaction IsNot Nothing Then
                oAlterTransaction.Dispose()
            End If
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Tables with a full change log use the primary strategy, and all others use the non-log
    ''' strategy.
    ''' </summary>
    Private Function GetMergeConflictSolvingStrategy(strTableID As String) As enConflictSolvingStrategy
        If mdGlobals.TableMap(strTableID).LogType = mdFieldmap.enLogType.enFull Then
            Return mergeConflictSolvingStrategy
        Else
            Return mergeConflictSolvingStrategyNonLogTables
        End If
    End Function
#End Region

#Region "Workers"
    ''' <summary>
    ''' Resized by StartWorkers to the requested count. Each worker receives the shared queue and
    ''' cancel token.
    ''' </summary>
    Private Workers() As ImportWorker
    ''' <summary>
    ''' Rows waiting for the workers. Every access from this class goes through Monitor on this
    ''' object.
    ''' </summary>
    Private Queue As Queue(Of ImportRowData)

    ''' <summary>
    ''' Shared with every worker. Cancel stops the readers, and Exception carries a worker failure
    ''' back to ImportTableCore.
    ''' </summary>
    Private CancelationToken As SyncCancelToken

    ''' <summary>
    ''' Created once and reused across runs, so the MessageChanged handler is attached only once.
    ''' </summary>
    Private moProgress As clProgressCallback

    ''' <summary>
    ''' stoppt die Workers bevor sie fertig mit der Arbeit sind.
    ''' </summary>
    Public Sub StopWorkers()
        ' Pending rows are discarded rather than imported before the cancel flag is set.
        Queue.Clear()
        CancelationToken.Cancel = True
    End Sub

    Public Sub StartWorkers(nNumberOfWorkers As Integer)
        ' Rows left over from an earlier run are removed before new workers start.
        Queue.Clear()
        ReDim Preserve Workers(nNumberOfWorkers - 1)
        If moProgress Is Nothing Then
            moProgress = New clProgressCallback(1)
            ' Worker progress messages are forwarded as status with the sub-message appended.
            AddHandler moProgress.MessageChanged, Sub()
                                                      NotifyStatus(moProgress.Message & " " & moProgress.SubMessage, False)
                                                  End Sub
        End If
        For i As Integer = 0 To nNumberOfWorkers - 1
            ' Each worker gets its index i, so with three workers the indexes are 0, 1 and 2.
            Workers(i) = New ImportWorker(CancelationToken, queue, i, moProgress)
        Next
    End Sub


#End Region
End Class
