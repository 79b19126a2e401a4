' Runs table synchronisation with a server as a BackgroundWorker. The shared entry points build a
' task list (the default chain, optionally narrowed to a named profile) and take the session's
' sync lock. They then run a non-interactive worker and forward its progress when a callback is
' given. Each task is dispatched by its action to one of four paths: fieldmap upload, paged
' download, upload followed by import of the server's reply, or upload then download. Errors are
' collected as strings instead of being thrown. All status reports pass through one method, which
' traces them in non-interactive runs and turns the task's position in the list into a percentage.
Imports System.ComponentModel
Imports System.Xml

Partial Public Class clSyncSystem
    Inherits BackgroundWorker
    Implements clInetTransfer.IProgress

    ''' <summary> Tabellen, deren Zeilen nur der erste Import-Worker einspielt (Feldmap-Zeilen ändern die Tabellenstruktur). </summary>
    Friend Shared ReadOnly ProcessTablesWithOnlyOneThread As String = "00"

    ''' <summary> Größte Anzahl Zeilen je Download-Seite; weitere Seiten folgen über die ContinuationID des Servers. </summary>
    Private Const MaxDownloadRecords As Integer = 10000

    ''' <summary>
    ''' When False, every status report is also written to the trace in ReportStatus.
    ''' </summary>
    Private mbInteractive As Boolean

    ''' <param name="bInteractive">False: Batch- oder Hintergrundlauf, jeder Status wird zusätzlich protokolliert</param>
    Public Sub New(oDataBlock As clDataBlock, oTasks As clSyncTaskList, bInteractive As Boolean)
        DataBlock = oDataBlock
        oSyncTasks = oTasks
        mbInteractive = bInteractive
        Queue = New Queue(Of ImportRowData)
        CancelationToken = New SyncCancelToken(Me)
        ' This must be True, because ReportStatus calls ReportProgress, and BackgroundWorker
        ' throws InvalidOperationException when progress reporting is disabled.
        WorkerReportsProgress = True
        WorkerSupportsCancellation = True
        AddHandler DoWork, AddressOf clSyncSystem_DoWork
    End Sub

#Region "Status"
    Public Sub NotifyStatus(strStatus As String) Implements clInetTransfer.IProgress.NotifyStatus
        ' Status text from the transfer layer is always reported as not yet done for the current
        ' task.
        NotifyStatus(strStatus, False)
    End Sub

    ''' <summary> Meldet den Status der laufenden Aufgabe (CurrentTask); bDone kennzeichnet ihren Abschluss. </summary>
    Public Sub NotifyStatus(strStatus As String, bDone As Boolean)
        ReportStatus(New clStatusReport With {.Status = strStatus, .Task = CurrentTask, .Done = bDone})
    End Sub

    ''' <summary> Meldet einen Status, der keiner Aufgabe gehört (Beginn und Ende der Synchronisation). </summary>
    Public Sub NotifyStatusGeneral(strStatus As String)
        ReportStatus(New clStatusReport With {.Status = strStatus})
    End Sub

    Private Sub ReportStatus(oReport As clStatusReport)
        If Not mbInteractive Then
            mdTracer.TraceInfo("Sync " & If(oReport.Task IsNot Nothing, oReport.Task.Action.ToString() & " " & oReport.Task.TableID & "/" & oReport.Task.Owner & ": ", "") & oReport.Status)
        End If
        Dim nPercent As Integer = 0
        ' With no task list, an empty list or a report without a task, the percentage stays 0.
        ' This also avoids a division by zero.
        If oSyncTasks IsNot Nothing AndAlso oSyncTasks.Count > 0 AndAlso oReport.Task IsNot Nothing Then
            ' The position counts one extra step once a task is done. Example: with 4 tasks, a
            ' report from the task at index 1 gives 100*1/4 = 25 while it runs and 100*2/4 = 50
            ' when it is done. CInt rounds, so with 3 tasks the first finished task gives 33.
            nPercent = CInt(100 * (oSyncTasks.IndexOf(oReport.Task) + If(oReport.Done, 1, 0)) / oSyncTasks.Count)
        End If
        ReportProgress(nPercent, oReport)
    End Sub
#End Region

#Region "Synchronisation"
    ''' <summary> Synchronisiert die Tabellen der Standard-Sync-Kette (siehe GetDefaultSyncChain) unter der Sync-Sperre. </summary>
    ''' <returns>Leerstring, wenn es geklappt hat, ansonsten die Fehlermeldungen</returns>
    Public Shared Function DoFullSync(oDataBlock As clDataBlock,
                                      Optional TablesExport As String = Nothing,
                                      Optional TablesImport As String = Nothing,
                                      Optional TablesMaster As String = Nothing,
                                      Optional TablesCommon As String = Nothing,
                                      Optional FilterSyncType As enSyncType() = Nothing) As String
        ' All selection of tables and types is left to GetDefaultSyncChain. No progress callback
        ' is attached on this path.
        Dim oTasks As clSyncTaskList = clSyncTaskList.GetDefaultSyncChain(oDataBlock, TablesExport, TablesImport, TablesMaster, TablesCommon, FilterSyncType)
        Return RunLocked(oDataBlock, oTasks, Nothing)
    End Function

    ''' <summary>
    ''' Synchronisiert die Tabellen eines Profils aus der Einstellung SyncProfiles (eine Zeile je Profil: "Name=Tabelle,Tabelle,...").
    ''' Das Profil "Alle" (oder ein leerer Name) umfasst die ganze Standard-Sync-Kette.
    ''' </summary>
    Public Shared Function DoProfileSync(oDataBlock As clDataBlock, strProfile As String, oProgress As clProgressCallback, bUseSyncPeek As Boolean) As String
        Dim oTasks As clSyncTaskList = clSyncTaskList.GetDefaultSyncChain(oDataBlock)
        If IsNotEmpty(strProfile) AndAlso Not strProfile.EqualsCI("Alle") Then
            Dim arrTables As String() = Nothing
            ' The text is split on CR and on LF and empty entries are dropped, so lines ending in
            ' CRLF and lines ending in LF both work.
            For Each strLine As String In MakeText(Settings.DBProps.SyncProfiles.Value).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim nPos As Integer = strLine.IndexOf("="c)
                ' The condition nPos > 0 skips lines that have no "=" or that begin with "=". A
                ' later matching line overwrites an earlier one, so the last definition of a
                ' profile wins.
                If nPos > 0 AndAlso strLine.Substring(0, nPos).Trim().EqualsCI(strProfile) Then
                    ' Example: the line "Kunden= a1 ; b2," gives the tables {"A1", "B2"}.
                    arrTables = strLine.Substring(nPos + 1).Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim().ToUpper()).ToArray()
                End If
            Next
            ' An unknown profile returns a message at once, before SyncPeek, the lock or any
            ' transfer.
            If arrTables Is Nothing Then Return _TF("Das Synchronisierprofil {0} ist nicht definiert", strProfile)
            ' A task's TableID may list several IDs separated by commas. The task is kept when any
            ' of them, trimmed and upper-cased, is in the profile. Example: with the profile
            ' {"A1", "B2"}, the task "a1, C3" stays and the task "C3" is removed.
            oTasks.RemoveAll(Function(oTask) Not oTask.TableID.ToUpper().Split(","c).Any(Function(strID) arrTables.Contains(strID.Trim())))
        End If
        ' SyncPeek sees the narrowed task list, and it runs before the sync lock is requested.
        If bUseSyncPeek Then mdEService.SyncPeek(oDataBlock, oTasks.ToArray())
        Return RunLocked(oDataBlock, oTasks, oProgress)
    End Function

    Private Shared Function RunLocked(oDataBlock As clDataBlock, oTasks As clSyncTaskList, oProgress As clProgressCallback) As String
        Dim oLockAction As clSessionInfo.clLockAction = Nothing
        ' Without session info no lock action is created, and the sync runs without the lock.
        If SessionInfo IsNot Nothing Then oLockAction = SessionInfo.CreateLockAction(oDataBlock.GetDataEngine(), clSessionInfo.enLockAction.enSync, Settings.DBProps.UID.Value, "")
        Try
            ' If the lock cannot be taken, the lock's warning text is returned as the result and
            ' no task runs.
            If oLockAction IsNot Nothing AndAlso Not oLockAction.LockAction(8) Then
                Return oLockAction.GetWarnMessage(False, True)
            End If
            ' Workers made here are never interactive, so every status they report is also traced.
            Using oSync As New clSyncSystem(oDataBlock, oTasks, False)
                If oProgress IsNot Nothing Then
                    ' A maximum of 100 matches the 0 to 100 percentage that ReportStatus sends
                    ' with each progress event.
                    oProgress.ProgressMax = 100
                    AddHandler oSync.ProgressChanged, AddressOf oProgress.ReportProgress
                End If
                Return oSync.DoWorkSync()
            End Using
        Catch ex As Exception
            ' Any exception becomes a returned message that includes the full exception text.
            ' Callers therefore see a failure only as a non-empty string.
            LogException("clSyncSystem.DoFullSync", ex)
            Return "DoFullSync fehlgeschlagen" & vbNewLine & ex.ToString
        Finally
            ' This runs on every path, including the early return after a failed lock request.
            If oLockAction IsNot Nothing Then oLockAction.ReleaseAction()
        End Try
    End Function

    ''' <summary> Führt eine Aufgabe aus: Feldmap hochladen, Daten herunterladen, hochladen (auch gelöschte) oder austauschen. </summary>
    ''' <param name="bOnlyServerChanges">nur Server-Änderungen seit dem letzten lokalen Replikationsdatum laden</param>
    ''' <param name="bOnlyLocalChanges">nur lokal geänderte Zeilen hochladen</param>
    ''' <returns>die Fehlermeldungen (leer, wenn es geklappt hat)</returns>
    Private Function SynchronizeTable(oTask As SyncTask, oStats As clImportStats, bOnlyServerChanges As Boolean, bOnlyLocalChanges As Boolean) As List(Of String)
        Dim colErrors As New List(Of String)
        Try
            ' Transfer uploads first and downloads only if the upload added no error, so local
            ' changes are sent before server data is fetched. For any other action nothing happens
            ' here, but OnTaskFinished still fires with an empty list.
            Select Case oTask.Action
                Case enSyncType.UploadFieldmap
                    colErrors.AddRange(SynchronizeFieldmap(oTask))
                Case enSyncType.Download, enSyncType.DownloadCommon
                    DownloadTask(oTask, oStats, bOnlyServerChanges, colErrors)
                Case enSyncType.Upload, enSyncType.UploadDeleted
                    UploadTask(oTask, oStats, bOnlyLocalChanges, colErrors)
                Case enSyncType.Transfer
                    UploadTask(oTask, oStats, bOnlyLocalChanges, colErrors)
                    If colErrors.Count = 0 Then DownloadTask(oTask, oStats, bOnlyServerChanges, colErrors)
            End Select
        Catch ex As Exception
            LogException("clSyncSystem.SynchronizeTable", ex)
            ' The exception is reduced to one message prefixed with the table and owner, and the
            ' task finishes normally.
            colErrors.Add(oTask.TableID & "/" & oTask.Owner & ": " & ex.Message)
        End Try
        ' The finish event fires with the task's errors whether the task succeeded or failed.
        oTask.OnTaskFinished(New SyncTaskFinishedEventArgs With {.Errors = colErrors})
        Return colErrors
    End Function

    Private Sub DownloadTask(oTask As SyncTask, oStats As clImportStats, bOnlyServerChanges As Boolean, colErrors As List(Of String))
        Dim bCommon As Boolean = oTask.Action = enSyncType.DownloadCommon
        Dim dSince As Date = Nothing
        ' A date set on the task takes precedence over the query on local data. Without either,
        ' dSince keeps the default Date value.
        If oTask.DownloadChangesSince.HasValue Then
            dSince = oTask.DownloadChangesSince.Value
        ElseIf bOnlyServerChanges Then
            Dim oTable As mdFieldmap.TableMap.Entry = TableMap(oTask.TableID)
            Dim oQuery As New clSQLQueryNew(oTable, enSqlFlags.None)
            ' The query takes the maximum replication date of this owner's local rows, so only
            ' changes newer than the latest row already held are requested.
            oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField(oTable.ReplicationDateField, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax))
            oQuery.Where.AddSimplePart(oTable.OwnerField, oTask.Owner)
            dSince = DataBlock.GetDataEngine().GetDateFromQuery(oQuery)
        End If
        Dim strContinuationID As String = Nothing
        Dim nRun As Integer = 0
        Do
            nRun += 1
            Dim oStream As clInetTransfer.clRequestStream
            ' With a file name, the rows come from a local file, and the loop condition ends the
            ' loop after this one pass.
            If IsNotEmpty(oTask.FileName) Then
                oStream = mdEService.ImportTable_XMLStream(oTask.FileName)
            Else
                ' Each page asks for up to MaxDownloadRecords rows and passes the continuation ID
                ' from the previous page. The first page passes Nothing.
                oStream = mdEService.DownloadTable_XMLStream(oTask.ServerUrl, oTask.Username, oTask.Password, DataBlock, oTask.TableID, oTask.Owner, dSince, MaxDownloadRecords, strContinuationID, Me, bCommon, False)
            End If
            ' nRun tells ImportTable which page is being imported, starting at 1.
            Dim oResult As clImportTableResult = ImportTable(oTask.TableID, oTask.Owner, oStream.oXmlReader, oStats, bCommon, GetMergeConflictSolvingStrategy(oTask.TableID), nRun, GetImportRowFunction(oTask))
            oStream.Close()
            ' The first error ends paging and the task, and only that page's message is recorded.
            If IsNotEmpty(oResult.ErrorMessage) Then
                colErrors.Add(oResult.ErrorMessage)
                Return
            End If
            ' The server can move the since-date forward, and the next page's request then uses
            ' the new date.
            If oResult.ContinueFromDate.HasValue Then dSince = oResult.ContinueFromDate.Value
            strContinuationID = oResult.ContinuationID
        Loop While IsEmpty(oTask.FileName) AndAlso IsNotEmpty(strContinuationID) AndAlso Not MyBase.CancellationPending
    End Sub

    ''' <summary> Eine eigene Importfunktion der Aufgabe ersetzt den Standardimport der Zeile. </summary>
    Private Shared Function GetImportRowFunction(oTask As SyncTask) As ImportRowFunction
        If oTask.AlternativeImportDataFunction Is Nothing Then Return Nothing
        ' Adapts the task's function to the import delegate. Only the row is passed on, and the
        ' data block argument is ignored.
        Return Sub(oDataBlock As clDataBlock, oImportRowData As ImportRowData) oTask.AlternativeImportDataFunction.Invoke(oImportRowData.Row)
    End Function

    ''' <summary> Lädt die lokal geänderten (bzw. gelöschten) Zeilen hoch und spielt die Antwort des Servers (Replikationsdaten) ein. </summary>
    Private Sub UploadTask(oTask As SyncTask, oStats As clImportStats, bOnlyLocalChanges As Boolean, colErrors As List(Of String))
        Dim oEngine As clDataEngine = DataBlock.GetDataEngine()
        Dim oTable As mdFieldmap.TableMap.Entry = TableMap(oTask.TableID)
        Dim bDeleted As Boolean = oTask.Action = enSyncType.UploadDeleted
        ' Wie beim Export: die Tabellen 93, H0 und 24 gehören immer dem System.
        Dim strAccessOwner As String = If(oTask.TableID.IsAnyOf("93", "H0", "24"), clDataEngine.constSystemOwner, oTask.Owner)
        ' Besitzer und Änderungskennzeichen gehen als Parameter in die Abfrage.
        Dim arrParams As System.Data.Common.DbParameter() = {DBLayer.NewParameter("@AccessOwner", strAccessOwner), DBLayer.NewParameter("@Unchanged", False)}
        Dim strWhere As String = " WHERE " & oTable.OwnerField.GetSQL & " = @AccessOwner"
        If bDeleted Then
            ' "1 = 0" selects none of the table's own rows, so a deleted-rows upload exports no
            ' live rows.
            strWhere &= " AND 1 = 0"
        ElseIf bOnlyLocalChanges Then
            ' Only rows whose changed flag differs from @Unchanged (False) are chosen, which means
            ' only rows flagged as changed.
            strWhere &= " AND " & oTable.ChangedField.GetSQL & " <> @Unchanged"
        End If
        ' The same changed-flag filter is applied to the changed field of xtbl.DL.Table, using the
        ' same @Unchanged parameter.
        Dim strDeletedWhere As String = If(bOnlyLocalChanges, " AND " & xtbl.DL.Table.ChangedField.GetSQL & " <> @Unchanged", "")
        Dim lstFields As New List(Of mdFieldmap.FieldMap.Entry)
        ' lstFields starts empty and is then handed to the XML export together with the same
        ' parameter array as the query.
        Dim strSQL As String = oEngine.GetExportTableQueryCore(oTask.TableID, strWhere, strDeletedWhere, oTask.Owner, bDeleted, 0, lstFields)
        Dim strXml As String = DataBlock.ExecLayer.ExportXmltransferServerXml(oTask.TableID, lstFields, strSQL, 0, arrParams)

        Dim oOut As New clInetTransfer.clRequestStream()
        Dim strError As String
        ' There are two submission paths. One passes the XML directly, and the other packs the
        ' table, the mode ("deleted" or "normal") and the XML into MIME parts.
        If SyncServerIsMimevelLive Then
            strError = mdEService.SubmitTableCoreToMimevelLive(DataBlock, oTask.TableID, oTask.TableID, oTask.Username, oTask.Owner, Me, oOut, Nothing, strXml, Nothing)
        Else
            Dim oMime As New clMimeData()
            oMime.AddPart("table", oTask.TableID)
            oMime.AddPart("mode", If(bDeleted, "deleted", "normal"))
            oMime.AddPart("xml", strXml)
            strError = mdEService.SubmitTableCore(DataBlock, oMime, oTask.TableID, oTask.TableID, oTask.Username, oTask.Owner, Me, oOut, Nothing)
        End If
        ' When the submit reports an error, that error is recorded and no reply is imported.
        If IsNotEmpty(strError) Then
            colErrors.Add(strError)
        ElseIf oOut.oStream IsNot Nothing Then
            ' Setting XmlResolver to Nothing stops the reader from resolving external resources
            ' referenced in the server's reply.
            Dim oReader As New XmlTextReader(oOut.oStream) With {.XmlResolver = Nothing}
            ' The reply is imported like the first page of a non-common download, which brings the
            ' server's data for the uploaded rows into the local table.
            Dim oResult As clImportTableResult = ImportTable(oTask.TableID, oTask.Owner, oReader, oStats, False, GetMergeConflictSolvingStrategy(oTask.TableID), 1, GetImportRowFunction(oTask))
            oOut.Close()
            If IsNotEmpty(oResult.ErrorMessage) Then colErrors.Add(oResult.ErrorMessage)
        End If
    End Sub

    ''' <summary> Lädt die geänderten Feldmap-Einträge der Tabellen der Aufgabe (TableID, mit Komma getrennt) hoch und übernimmt die Antwort des Servers. </summary>
    Friend Function SynchronizeFieldmap(oTask As SyncTask) As List(Of String)
        Dim colErrors As New List(Of String)
        ' TableID is split on commas, so one task can upload the fieldmaps of several tables.
        Dim strXml As String = DataBlock.GetDataEngine().ExportFieldMap(oTask.TableID.Split(","c), True)
        Dim oOut As New clInetTransfer.clRequestStream()
        Dim strError As String
        If SyncServerIsMimevelLive Then
            strError = mdEService.SubmitTableCoreToMimevelLive(DataBlock, oTask.TableID, "fieldmap", oTask.Username, oTask.Owner, Me, oOut, Nothing, strXml, Nothing)
        Else
            Dim oMime As New clMimeData()
            oMime.AddPart("tables", oTask.TableID)
            oMime.AddPart("xml", strXml)
            strError = mdEService.SubmitTableCore(DataBlock, oMime, oTask.TableID, "fieldmap", oTask.Username, oTask.Owner, Me, oOut, Nothing)
        End If
        If IsNotEmpty(strError) Then
            colErrors.Add(strError)
        ElseIf oOut.oStream IsNot Nothing Then
            Dim oDoc As New XmlDocument With {.XmlResolver = Nothing}
            ' The whole reply is loaded into a document before the stream is closed, with external
            ' resolution turned off as for the table upload.
            oDoc.Load(oOut.oStream)
            oOut.Close()
            ' ImportFieldmap returns text, and any non-empty text is treated as an error.
            Dim strResult As String = ImportFieldmap(oTask.TableID, oDoc, True)
            If IsNotEmpty(strResult) Then colErrors.Add(strResult)
        End If
        Return colErrors
    End Function

    ''' <summary> Feldmaps von Produkt- und Mandantentabellen werden je Besitzer hochgeladen, außer zum öffentlichen Datenserver. </summary>
    Public Shared Function UploadSingleProductFieldmap(bMimevelPublicDataStack As Boolean) As Boolean
        ' The result is simply the negation of the flag, so uploads are per owner except to the
        ' public data server.
        Return Not bMimevelPublicDataStack
    End Function

    ''' <summary> Schreibt eine Zeile mit der Standard-Importlogik (Delegat für den serverseitigen Import). </summary>
    Friend Sub ImportRow(oDataBlock As clDataBlock, oImportRowData As ImportRowData)
        ' The stats object is created on the first row, so later rows add to the same counters.
        If Stats Is Nothing Then Stats = New clImportStats()
        ImportWorker.ImportRow(oDataBlock, oImportRowData, Stats, False, Nothing)
    End Sub

    ''' <summary>
    ''' Die Schlüssel (PM_Key) der Konfigurationsparameter mit WebSynchronize(bSynchronize): True sind auch in
    ''' nicht synchronisierten Kategorien dabei, False bleiben auch in synchronisierten Kategorien draußen.
    ''' </summary>
    Public Shared Function GetSynchronizableConfigParameters(bSynchronize As Boolean) As List(Of String)
        Dim colKeys As New List(Of String)
        For Each oProperty As Reflection.PropertyInfo In GetType(clDBProperties).GetProperties()
            ' Properties without the attribute, and properties whose attribute value differs from
            ' bSynchronize, are skipped.
            Dim oAttribute = DirectCast(Attribute.GetCustomAttribute(oProperty, GetType(clDBProperties.WebSynchronizeAttribute)), clDBProperties.WebSynchronizeAttribute)
            If oAttribute IsNot Nothing AndAlso oAttribute.Value = bSynchronize Then
                Dim oInit As clDBProperties.IDBPropertyInit = Nothing
                ' Only properties without index parameters are read. Without settings, oInit stays
                ' Nothing.
                If Settings IsNot Nothing AndAlso Settings.DBProps IsNot Nothing AndAlso oProperty.GetIndexParameters().Length = 0 Then
                    oInit = TryCast(oProperty.GetValue(Settings.DBProps), clDBProperties.IDBPropertyInit)
                End If
                ' The key comes from GetName when the property's value implements IDBPropertyInit.
                ' Otherwise the CLR property name is used.
                colKeys.Add(If(oInit IsNot Nothing, oInit.GetName(), oProperty.Name))
            End If
        Next
        Return colKeys
    End Function
#End Region

End Class
