' Stores KiStAM requests as spool rows, turns the pending rows into export files, and then either
' submits them or waits for the user to confirm a manual upload. It also fills DataTables for the
' batch list and the item list. SubmitSpooledDocuments selects rows with status 100 or 101 and
' passes them to ProcessSpooledDocuments. That method groups them by ZusatzID, builds one
' clKiStAMManager per group, and has ExportFiles write each group's files into the export path.
' The configured Zugangsart decides what follows: ELMA5_SFTP submits each group directly, while
' lower values end with a confirmation step after which each manager commits its batch. Status
' texts start with a numeric code, and several filters and comparisons here depend on their string
' order.
Imports System.IO
Imports eAgentur.Meldewesen
Imports eAgentur.Net.Tools
Public Class clKiStAMSpooler
    Inherits clBaseSpooler

    ''' <summary>
    ''' Status texts begin with a three-digit code, so sorting or comparing them as strings groups
    ''' them by that code: 1xx are local, 2xx are remote, 5xx are errors and 9xx are finished.
    ''' </summary>
    Public Const c_strConstKiStaM_Warteschlange = "Lokale Warteschlange"
    Public Const c_strConstStatusLokal = "100 - Noch nicht übertragen"
    Public Const c_strConstJobStatusFreigegeben = "120 - Freigegeben"
    Public Const c_strConstProcessStatusDocumentProcessing = "140 - Anfragen werden hochgeladen"
    Public Const c_strConstProcessStatusDocumentUploaded = "150 - Erfolgreich hochgeladen"
    Public Const c_strConstStatusRemoteOK = "200 - Warte auf Antwort"
    Public Const c_strConstStatusError = "500 - Fehler: "
    Public Const c_strConstStatusTransferError = "510 - Fehler: Übertragung fehlgeschlagen"
    Public Const c_strConstStatusFinished = "900 - Abgeschlossen"
    Public Const c_strConstStatusResetToOutbox = "910 - "
    ''' <summary>
    ''' This has the same text as c_strConstStatusLokal, so a query on job status cannot tell these
    ''' two states apart.
    ''' </summary>
    Public Const c_strConstStatusSteuerIDRequest = "100 - Noch nicht übertragen"
    Public Const c_strConstKiStaM_AddedToXml = "101 - Zu Xml hinzugefügt"
    Public Const c_strConstKiStaM_NeedDateOfBirth = "300 - Fehler: Geburtsdatum Fehlt"
    Public Const c_strConstKiStaM_ResponseError = "510 - Fehler in Antwortdokument"

    Public Const c_strConstKiStaM_KiStAMError = "515 - Fehler im Merkmal: "

    Public Const c_strConstJobStatusRemoteOK_RemoteProcessing = "250 - OK: Antrag erfolgreich eingereicht"
    ''' <summary>
    ''' Shadows the base class Instance so that callers get the shared clKiStAMSpooler object from
    ''' clSingleton rather than the base spooler type.
    ''' </summary>
    Public Shared Shadows ReadOnly Property Instance() As clKiStAMSpooler
        Get
            Return clSingleton(Of clKiStAMSpooler).Instance
        End Get
    End Property

    ''' <summary>
    ''' Returns the single KiStAM request rows of one batch, loading only the ID column. By default
    ''' it returns only rows in status 250, so a caller that wants rows of that batch in another
    ''' state must pass jobStatus explicitly.
    ''' </summary>
    Public Shared Function GetSpoolerEntriesOfBatch(dataBlock As clDataBlock, batchId As String, Optional jobStatus As String = c_strConstJobStatusRemoteOK_RemoteProcessing) As List(Of clKiStAMSpoolEntry)
        Return GetSpoolerEntries(Of clKiStAMSpoolEntry)(dataBlock, {clSpool.enColspooler.ID}, Nothing,
                                                        False, Sub(ByVal osql As clSQLQuery)
                                                                   osql.AddSimpleWhereClause(clSpool.enColspooler.BatchId, batchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                   osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, jobStatus, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                               End Sub)
    End Function

    ''' <summary>
    ''' Both kinds of KiStAM spool rows go through this method. bGetBatches picks the provider type:
    ''' batch rows or single request rows. A non-Nothing strRequestingCompanyBzSt adds an equality
    ''' filter on column C5810. The caller's where callback runs after that filter, so both
    ''' conditions are joined with AND.
    ''' </summary>
    Public Shared Function GetSpoolerEntries(Of T As clSpool)(ByVal dataBlock As clDataBlock, ByVal fields() As String, ByVal strRequestingCompanyBzSt As String, ByVal bGetBatches As Boolean, ByVal where As Action(Of clSQLQuery), Optional ByVal groupByProcessID As Boolean = False) As List(Of T)
        Return clBaseSpooler.GetSpoolerEntriesEx(Of T)(dataBlock, fields, If(bGetBatches, {clKiStAMManager.clKiStAMSpoolerBatchEntry.c_strSpoolEntryKiStAM_Batch}, {clKiStAMSpoolEntry.c_strSpoolEntryKiStAM}), Sub(ByVal oSql As clSQLQuery)
                                                                                                                                                                              If strRequestingCompanyBzSt IsNot Nothing Then
                                                                                                                                                                                  oSql.AddSimpleWhereClause("C5810", strRequestingCompanyBzSt, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                              End If
                                                                                                                                                                              where(oSql)
                                                                                                                                                                          End Sub, groupByProcessID)
    End Function

    ''' <summary>
    ''' Runs the whole submission. Rows of this provider type in status 100 or 101 are handed to the
    ''' base RunProcessSpooledDocuments, with ProcessSpooledDocuments as the step that handles them.
    ''' The Boolean result is the value ProcessSpooledDocuments returns for that selection.
    ''' </summary>
    Public Function SubmitSpooledDocuments(progressReportTarget As clEBriefBase.IProgressReport) As Boolean

        Return RunProcessSpooledDocuments(Of clKiStAMSpoolEntry)(progressReportTarget, clKiStAMSpoolEntry.c_strSpoolEntryKiStAM, Sub(ByVal oSql As clSQLQuery)
                                                                                                                                     oSql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, {c_strConstStatusLokal, c_strConstKiStaM_AddedToXml}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                 End Sub, Function(spooledFiles As List(Of clKiStAMSpoolEntry)) ProcessSpooledDocuments(spooledFiles, progressReportTarget))
    End Function

    ''' <summary>
    ''' Returns True once at least one group was exported or submitted. In the confirmation path it
    ''' returns False if the user cancels. If an exception is thrown, the result stays at whatever
    ''' value was reached before the failure.
    ''' </summary>
    Public Function ProcessSpooledDocuments(spooledFiles As List(Of clKiStAMSpoolEntry), progressReportTarget As clEBriefBase.IProgressReport) As Boolean
        Dim bSomeJobsSucceeded As Boolean = False

        ' The three dictionaries are keyed by ZusatzID. They hold, per group, the requesting
        ' company, the manager that produced its files, and the request ID of its clElmaKiStAM.
        ' The commit loop later joins managers and request IDs through this shared key.
        Dim dictRequestingCompanies As Dictionary(Of String, clKiStAMManager.clKiStAMRequestingCompany) = New Dictionary(Of String, clKiStAMManager.clKiStAMRequestingCompany)
        Dim dictManagers As Dictionary(Of String, clKiStAMManager) = New Dictionary(Of String, clKiStAMManager)
        Dim dictRequestIDs As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ' Uses Distinct so that each requesting company is looked up once per ZusatzID, however
        ' many spool rows share it. For example, five rows with two different IDs cause two
        ' lookups.
        For Each kistamId As String In (From x As clKiStAMSpoolEntry In spooledFiles Select x.ZusatzID Distinct).ToList
            dictRequestingCompanies(kistamId) = clKiStAMManager.GetKiStAMRequestingCompanyForKistamID(dataBlock, kistamId)
        Next

        ' Counts failures reported by every ProcessSpoolerEntries callback. The counter is never
        ' reset between groups, so the warning after a later group reports the running total
        ' across all groups so far.
        Dim nErrors As Integer = 0

        ' Stays empty unless an SFTP export produced files. The catch block appends it to the
        ' error text so the user learns where the written XML files lie.
        Dim strFailedSendMessage As String = ""

        Try

            For Each kistamId As String In dictRequestingCompanies.Keys
                Dim oKiStAMManager As New clKiStAMManager(dataBlock, kistamId)
                dictManagers.Add(kistamId, oKiStAMManager)

                Dim oRequestingCompany As clKiStAMManager.clKiStAMRequestingCompany = dictRequestingCompanies(kistamId)

                ' Picks this group's rows from the full selection. The rows of other groups are
                ' left for their own iteration.
                Dim lstEntriesForCurrentCompany = spooledFiles.Where(Function(x As clKiStAMSpoolEntry) (x.ZusatzID = kistamId)).ToList

                ' The callback is invoked for each entry with a success flag. Only failures matter
                ' here, and they only feed the warning counter. The returned clElmaKiStAM carries
                ' the request ID and is handed to the export and submit calls below.
                Dim oElmaKiStaM As clElmaKiStAM = oKiStAMManager.ProcessSpoolerEntries(lstEntriesForCurrentCompany, oRequestingCompany, Sub(oEntry As clKiStAMSpoolEntry, bSuccess As Boolean, message As String)
                                                                                                                                              If Not bSuccess Then
                                                                                                                                                  nErrors += 1
                                                                                                                                              End If
                                                                                                                                          End Sub)

                ' Remembers the request ID now, because CommitBatch needs it later, after all
                ' groups have been processed.
                dictRequestIDs.Add(kistamId, oElmaKiStaM.RequestID)

                If nErrors > 0 Then
                    ShowKiStWarning(_TF("Achtung: Einige Anfragen konnten nicht bearbeitet werden ({0})", nErrors.ToString))
                End If

                ' The access type is read from the global configuration
                ' (GetConfiguration(Nothing)), not per group, so every group takes the same
                ' branch. Values above ELMA5_SFTP match no case, and no files are written for
                ' them.
                Select Case clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing).Zugangsart
                    ' Access types ordered before ELMA5_SFTP only write files. Actual delivery is
                    ' left to the user and is confirmed after the loop.
                    Case Is < clKiStAMManager.enSubmitType.ELMA5_SFTP
                        Dim arrExportedFiles = ExportFiles(oKiStAMManager, clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing), lstEntriesForCurrentCompany, oElmaKiStaM)
                        bSomeJobsSucceeded = True
                    ' The files are written even for SFTP, so that a copy exists on disk before
                    ' submission. The message text is prepared before SubmitSpoolEntriesElma5, so
                    ' a failure there can report the file names.
                    Case clKiStAMManager.enSubmitType.ELMA5_SFTP
                        Dim arrExportedFiles = ExportFiles(oKiStAMManager, clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing), lstEntriesForCurrentCompany, oElmaKiStaM)

                        If arrExportedFiles.Length > 0 Then
                            ' The text is replaced on each group rather than appended to, so after
                            ' a failure it lists the files of the group being processed when the
                            ' failure happened.
                            strFailedSendMessage = vbCrLf & "Die fehlgeschlagene(n) XML Datei(en) liegen im Verzeichnis " & vbCrLf & Settings.DBProps.ExportPath.FixedPathValue & ":" & vbCrLf & String.Join(vbCrLf, arrExportedFiles.Select(Function(x) x.FileName))
                        End If

                        oKiStAMManager.SubmitSpoolEntriesElma5(lstEntriesForCurrentCompany, oElmaKiStaM)
                        bSomeJobsSucceeded = True
                End Select
            Next

            ' A second switch runs after all groups, because the confirmation covers every group
            ' at once. SFTP groups were already submitted inside the loop and need nothing more
            ' here.
            Select Case clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing).Zugangsart
                Case clKiStAMManager.enSubmitType.ELMA5_SFTP
                Case Else
                    If bSomeJobsSucceeded Then
                        ' Opens the export folder so the user can upload the files written for
                        ' each group by hand.
                        ShowFile(Settings.DBProps.ExportPath.FixedPathValue)

                        ' Without interactive mode there is no prompt, and the batches are
                        ' committed as if OK had been chosen. In interactive mode, Cancel leaves
                        ' every row uncommitted and makes the method return False.
                        If Not InteractiveMode OrElse MessageBox.Show(frmKiStaMManager.Instance, _T("Wenn die erzeugten Dateien erfolgreich beim BzSt hochgeladen wurden OK wählen, sonst Abbrechen", Nothing), _T("KiStaM CSV", Nothing), MessageBoxButtons.OKCancel) = DialogResult.OK Then

                            For Each kistamID As String In dictManagers.Keys
                                ' Each manager receives the full list of spooled rows, together
                                ' with its own group's request ID taken from the dictionary filled
                                ' during the loop.
                                dictManagers(kistamID).CommitBatch(spooledFiles, dictRequestIDs(kistamID))
                            Next

                            bSomeJobsSucceeded = True
                        Else
                            bSomeJobsSucceeded = False
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' ShowError is called with the default bThrowExceptionInBatchMode of True, so what
            ' happens in batch mode is decided by mdTools.ShowError.
            ShowError(ex, _TF("Fehler beim Verarbeiten der Anträge. Die noch nicht hochgeladenen Anträge werden wieder zurückgerollt.{0}", strFailedSendMessage))
        End Try
        Return bSomeJobsSucceeded
    End Function

    ''' <summary>
    ''' Builds one group's report parts with the manager and writes each part to the export path. It
    ''' returns the parts so callers can list the file names. Both XML access types get UTF-8, and
    ''' every other type gets CSV in ISO-8859-15.
    ''' </summary>
    Public Shared Function ExportFiles(oKiStAMManager As clKiStAMManager, config As clKiStAMManager.clElmaAccountConfiguration, spooledFiles As List(Of clKiStAMSpoolEntry), oElmaKiStaM As clElmaKiStAM) As clElmaKiStAM.clContentsWithName()
        Dim encoding As System.Text.Encoding
        Dim arrReportParts As clElmaKiStAM.clContentsWithName()
        ' ELMA5_Browser_XML and ELMA5_SFTP both produce Elma5 XML files. Any other Zugangsart
        ' falls through to the CSV generator.
        If IsOneOf(config.Zugangsart, clKiStAMManager.enSubmitType.ELMA5_Browser_XML, clKiStAMManager.enSubmitType.ELMA5_SFTP) Then
            arrReportParts = oKiStAMManager.CreateElma5XMLFilesFromSpoolEntries(spooledFiles, oElmaKiStaM)
            encoding = System.Text.Encoding.UTF8
        Else
            arrReportParts = oKiStAMManager.CreateCsvFilesFromSpoolEntries(spooledFiles, oElmaKiStaM)
            encoding = System.Text.Encoding.GetEncoding("ISO_8859-15")
        End If

        For Each report As clElmaKiStAM.clContentsWithName In arrReportParts
            ' The file name is appended directly to FixedPathValue with no separator added, so the
            ' stored export path must already end with one.
            Dim path = Settings.DBProps.ExportPath.FixedPathValue & report.FileName
            ' Encoding.GetBytes does not add a byte order mark, so the UTF-8 files are written
            ' without one.
            Dim bytes = encoding.GetBytes(report.Contents)
            ' WriteAllBytes replaces a file of the same name, so a second run that produces an
            ' equal file name overwrites the earlier export.
            File.WriteAllBytes(path, bytes)
        Next
        Return arrReportParts
    End Function

    ''' <summary>
    ''' Selects which batch or item rows the list methods load: Local for not yet sent, RemoteOK for
    ''' sent and pending, Finished for done.
    ''' </summary>
    Public Enum BatchStatusType
        Local
        RemoteOK
        Finished
    End Enum

    ''' <summary>
    ''' Fills dt with one row per KiStAM batch of the chosen kind. For batches that are not yet
    ''' remote-OK, it asks the callback for a fresh status and stores any change. The column order
    ''' added here must match the value order in dt.Rows.Add below.
    ''' </summary>
    Public Shared Sub UpdateBatchList(dt As DataTable, Type As BatchStatusType, fetchRemoteStatusCallback As Func(Of clKiStAMManager.clKiStAMSpoolerBatchEntry, String, String))
        ' Adds the columns only on the first call, so the same DataTable can be refreshed
        ' repeatedly while keeping its layout and bindings.
        If dt.Columns.Count = 0 Then
            dt.Columns.Add("Job-ID")
            dt.Columns.Add(clBaseSpooler.c_strColumnCreationDate)
            dt.Columns.Add(clBaseSpooler.c_strColumnStatus)
            dt.Columns.Add(clBaseSpooler.c_strColumnSpoolID)
            dt.Columns.Add(clBaseSpooler.c_strColumnSpoolObject, GetType(Object))
        End If
        Dim lstEntries As List(Of clKiStAMManager.clKiStAMSpoolerBatchEntry) = clKiStAMSpooler.GetSpoolerEntries(Of clKiStAMManager.clKiStAMSpoolerBatchEntry)(clDataEngine.GetNewDataBlock("clBaseSpooler:GetSpoolerEntries"), {clSpool.enColspooler.ID}, Nothing, True, Sub(osql As clSQLQuery)
                                                                                                                                                                                                                                                If Type = BatchStatusType.Finished Then
                                                                                                                                                                                                                                                    ' This is a string comparison against "6". Every
                                                                                                                                                                                                                                                    ' status from 600 upward passes, including 900 -
                                                                                                                                                                                                                                                    ' Abgeschlossen. The next condition then removes
                                                                                                                                                                                                                                                    ' locally deleted batches (601).
                                                                                                                                                                                                                                                    osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, "6", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorGreater, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                                                                    osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, "601 - Lokal gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_NotEqual, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                                                                ElseIf Type = BatchStatusType.Local Then
                                                                                                                                                                                                                                                    ' Local batches are only those in status 100. A
                                                                                                                                                                                                                                                    ' batch already in 101 is not listed here.
                                                                                                                                                                                                                                                    osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, {c_strConstStatusLokal}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                                                                Else
                                                                                                                                                                                                                                                    ' This is a string range from "1" to "5". For
                                                                                                                                                                                                                                                    ' example, "250 - OK" sorts inside it, while in
                                                                                                                                                                                                                                                    ' ordinary string order "500 - Fehler" sorts after
                                                                                                                                                                                                                                                    ' "5".
                                                                                                                                                                                                                                                    osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, {"1", "5"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Between, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                                                                    osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, {c_strConstStatusLokal}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, CType(1032, mdPublicEnums.enClause_Operator), mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                                                                    ' Limits the pending list to batches started within
                                                                                                                                                                                                                                                    ' the last 366 days, counted from the current time.
                                                                                                                                                                                                                                                    osql.AddSimpleWhereClause(clSpool.enColspooler.Startdatum, DateTime.Now.Subtract(New TimeSpan(366, 0, 0, 0)), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_GreaterThan, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                                                                End If
                                                                                                                                                                                                                                            End Sub)
        Dim lstProcessedIDs As New List(Of String)
        Try
            dt.BeginLoadData()
            ' Rows are rebuilt from scratch on each refresh. BeginLoadData suspends notifications
            ' and constraints while the loop adds them.
            dt.Rows.Clear()
            For Each oEntry As clKiStAMManager.clKiStAMSpoolerBatchEntry In lstEntries
                Dim status = oEntry.JobStatus
                ' This is a VB string comparison. Only batches whose status text sorts before the
                ' base constant c_strJobStatusRemoteOK are offered to the callback. Every other
                ' batch shows its stored status unchanged.
                If oEntry.JobStatus < c_strJobStatusRemoteOK Then
                    lstProcessedIDs.Add(oEntry.BatchID)
                    Try
                        If fetchRemoteStatusCallback IsNot Nothing Then
                            status = fetchRemoteStatusCallback(oEntry, oEntry.BatchID)
                            ' A blank answer or an unchanged status leaves the row untouched and
                            ' shows the stored status. Only a real change is written back with
                            ' Save.
                            If Not String.IsNullOrEmpty(status) AndAlso oEntry.JobStatus <> status Then
                                oEntry.JobStatus = status
                                oEntry.Save()
                            Else
                                status = oEntry.JobStatus
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure for one batch is shown with its BatchId and does not stop the
                        ' loop. That batch is still added, with the status it had before the
                        ' fetch.
                        ShowError(ex, _TF("BatchId={0}", oEntry.BatchID))
                    End Try
                Else
                    status = oEntry.JobStatus
                End If
                dt.Rows.Add(oEntry.BatchID, oEntry.Startdatum, status, oEntry.ID, oEntry)
            Next
            dt.EndLoadData()
        Catch ex As Exception
            ' Any other failure is only logged, so the table may be left holding the rows added
            ' before it.
            LogException("clKiStAMSpooler.RefresBatchList", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the single requests of one batch. Finished shows rows in status 900 or 600, Local
    ''' shows rows whose status sorts at or before 101, and RemoteOK applies no status filter.
    ''' Errors are swallowed, so the table may end up empty or partly filled.
    ''' </summary>
    Public Shared Sub UpdateElementsList(dt As DataTable, batchId As String, type As BatchStatusType)
        If dt.Columns.Count = 0 Then
            dt.Columns.Add("BatchID")
            dt.Columns.Add("ItemID")
            dt.Columns.Add("Name")
            dt.Columns.Add("Status")
            dt.Columns.Add(c_strColumnSpoolID).Caption = ""
            dt.Columns.Add(c_strColumnSpoolObject, GetType(Object)).Caption = ""
        End If
        Try
            dt.BeginInit()
            dt.Clear()
            Dim useNewAddresses = Settings.DBProps.UseNewAddresses.Value
            Dim lstEntries As List(Of clKiStAMSpoolEntry) = GetSpoolerEntries(Of clKiStAMSpoolEntry)(clDataEngine.GetNewDataBlock("clBaseSpooler:GetSpoolerEntries"), {clSpool.enColspooler.ID,
                                                                                                                                                                        "C5808"}, Nothing, False, Sub(osql As clSQLQuery)
                                                                                                                                                                                                      If type = BatchStatusType.Finished Then
                                                                                                                                                                                                          osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, {c_strConstStatusFinished, "600 - Gelöscht"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                      ElseIf type = BatchStatusType.Local Then
                                                                                                                                                                                                          ' The string comparison with EqualorLess takes both
                                                                                                                                                                                                          ' "100 - Noch nicht übertragen" and "101 - Zu Xml
                                                                                                                                                                                                          ' hinzugefügt", since both sort at or before the 101
                                                                                                                                                                                                          ' text.
                                                                                                                                                                                                          osql.AddSimpleWhereClause(clSpool.enColspooler.JobStatus, c_strConstKiStaM_AddedToXml, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_EqualorLess, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                      End If
                                                                                                                                                                                                      ' The batch filter applies to every type, so
                                                                                                                                                                                                      ' RemoteOK lists all rows of that batch whatever
                                                                                                                                                                                                      ' their status.
                                                                                                                                                                                                      osql.AddSimpleWhereClause(clSpool.enColspooler.BatchId, batchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                                                                                                  End Sub)
            For Each oEntry As clKiStAMSpoolEntry In lstEntries
                dt.Rows.Add(oEntry.BatchID, oEntry.JobID, oEntry.Personenbezeichnung, oEntry.JobStatus, oEntry.ID, oEntry)
            Next
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        Finally
            ' EndInit sits in Finally so that the table always leaves the initialisation state,
            ' even when loading fails.
            dt.EndInit()
        End Try
    End Sub

    Private Shared Function GetActiveForm() As clFormWrapper
        ' Form.ActiveForm is Nothing when no form of this application is active, and then this
        ' returns Nothing.
        Return CType(Form.ActiveForm, clFormWrapper)
    End Function

    ''' <summary>
    ''' Shows the message as an information dialog with a fixed title, attached to the active form
    ''' of the application.
    ''' </summary>
    Private Shared Sub ShowKiStWarning(strMessage As String)
        ShowInfo(GetActiveForm, _T("Achtung: Kirchensteuermerkmale", Nothing), strMessage, Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
    End Sub

    ''' <summary>
    ''' Routes errors through mdTools.ShowError, using the active form as the owner window. With the
    ''' default flag, the exception is passed on as one to rethrow in batch mode.
    ''' </summary>
    Private Shared Sub ShowError(ex As Exception, Optional strReadableErrorMsg As String = Nothing, Optional bThrowExceptionInBatchMode As Boolean = True)
        mdTools.ShowError(GetActiveForm, ex, strReadableErrorMsg, bThrowExceptionInBatchMode)
    End Sub

    ''' <summary>
    ''' A single KiStAM request stored as a spool row. The person's name lives in DocumentPath, and
    ''' the request details are kept as XML in AdditionalInfos.
    ''' </summary>
    Public Class clKiStAMSpoolEntry
        Inherits clSpool

        Public Const c_strSpoolEntryKiStAM As String = "ELMA_KiStAM"
        ''' <summary>
        ''' Only this constructor creates a new row. Init gives it the KiStAM provider type, the
        ''' current time as start date, and status 100, which makes it a candidate for
        ''' SubmitSpooledDocuments. The other two constructors load existing rows without changing
        ''' them.
        ''' </summary>
        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
            Init()
        End Sub

        Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oID As clRowIdentifier)
            MyBase.New(oDataBlock, oID)
        End Sub

        Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
            MyBase.New(oDataBlock, oRow)
        End Sub
        Public Sub Init()
            Providertyp = c_strSpoolEntryKiStAM
            Startdatum = DateTime.Now
            JobStatus = c_strConstStatusLokal
        End Sub

        ''' <summary>
        ''' Stores the person's name in the DocumentPath field of the spool row, so both names read
        ''' and write the same value.
        ''' </summary>
        Public Property Personenbezeichnung As String
            Get
                Return DocumentPath
            End Get
            Set(value As String)
                DocumentPath = value
            End Set
        End Property

        ''' <summary>
        ''' Each read parses AdditionalInfos into a new object. Changes to the returned object are
        ''' kept only after it is assigned back, which serialises it with ToXml.
        ''' </summary>
        Public Property RequestDetails As clKiStAMManager.clKiStAMPersonRequest
            Get
                Return New clKiStAMManager.clKiStAMPersonRequest(AdditionalInfos)
            End Get
            Set(value As clKiStAMManager.clKiStAMPersonRequest)
                AdditionalInfos = value.ToXml
            End Set
        End Property
    End Class
End Class
