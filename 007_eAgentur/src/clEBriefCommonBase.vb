' Compiled only when TARGET_DB is not "INFORMIX". Uploads spooled PDF documents into a remote
' letter batch at a provider. InternalBeginAdd opens the batch and saves a batch spool record,
' InternalAddPdfFromSpoolEntry uploads each document, and InternalCommit or InternalRollBack
' closes the batch and gives that record its final status. These steps share dataBlock,
' spoolerEntriesAdded and the batch record, and BeginAdd must come first, which is checked through
' the helper's CurrentProcessID. Helpers are cached per "account/encrypted password" string, and
' the account is stored on the batch record so later status, listing and cancel calls reach the
' same account.
#If TARGET_DB <> "INFORMIX" Then
Imports System.ComponentModel
Imports System.IO
Imports BdZ
Imports Annex.bdz
Imports eAgentur.Meldewesen
Imports mimevel.EBrief
Imports System.Security.Cryptography
Imports eAgentur.Meldewesen.clGeneralNoteInfoXml.Content.eLetter
Imports System.Threading
Imports System.ServiceModel

Public MustInherit Class clEBriefCommonBase
    Inherits clEBriefBase

    ''' <summary>
    ''' Batch id returned by the helper's BeginBatch. Each uploaded entry gets this value as its
    ''' BatchID, and it is also written to the batch record.
    ''' </summary>
    Private mstrCurrentBatchID As String = Nothing
    Protected mstrMassActionRunID As String
    Private ReadOnly documentIDs As New List(Of String)
    ''' <summary>
    ''' Entries uploaded into the current batch. They are saved only at commit, and their count
    ''' decides when the batch is split.
    ''' </summary>
    Protected ReadOnly spoolerEntriesAdded As New List(Of clSpool)
    ''' <summary>
    ''' Batch record created in InternalBeginAdd. Commit or rollback later sets its final status and
    ''' saves it.
    ''' </summary>
    Protected moUploadThreadBatchItemSpoolerEntry As clSpool = Nothing
    ''' <summary>
    ''' Balance features report False, which matches the NotSupportedException overrides below.
    ''' Order status and cancel are supported, and every other feature is left to the base class.
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property Supports(feature As Feature) As Boolean
        Get
            Select Case feature
                Case Feature.BalanceCheck
                    Return False
                Case Feature.BalanceRecharging
                    Return False
                Case Feature.OrderStatus
                    Return True
                Case Feature.OrderCancel
                    Return True
                Case Else
                    Return MyBase.Supports(feature)
            End Select
        End Get
    End Property

    Public Enum enEBriefProviderPrivilege
        Login
        Upload
        Delete
        Send
    End Enum

    ''' <summary>
    ''' The base version always returns True, and EndRequirePrivilege does nothing. Subclasses can
    ''' override the pair, and the callers in this class ignore the return value.
    ''' </summary>
    Friend Overridable Function BeginRequirePrivilege(ByVal reason As enEBriefProviderPrivilege) As Boolean
        Return True
    End Function
    Friend Overridable Sub EndRequirePrivilege(ByVal reason As enEBriefProviderPrivilege)
    End Sub

    Private Shared ReadOnly logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefCommonBase", Microsoft.Extensions.Logging.LogLevel.Information)
    Private Shared errorShown As Boolean = False
    Public Overrides Sub InternalBeginAdd(strMassActionRunID As String)
        ' This key is the account, "/", then the encrypted password. The same string is cached in
        ' mEBriefHelperByAccount and later stored in the batch record's AdditionalInfos.
        SetUploadEBriefAccount(Settings.DBProps.EBriefProviderAccount + "/" + Settings.DBProps.EBriefProviderPasswordEncrypted)
        Dim uploadThreadBatchItemHelper As IEBriefCommonHelper = GetUploadEBriefHelper()
        Dim upph = uploadThreadBatchItemHelper
        ' Print options are set on the helper before BeginBatch opens the remote batch.
        upph.SetImmediatelyPrint(ImmediatelyPrint)
        upph.SetDuplexPrint(Duplex)
        upph.SetColorPrint(ColorMode)

        mstrMassActionRunID = strMassActionRunID
        mstrCurrentBatchID = uploadThreadBatchItemHelper.BeginBatch(mstrMassActionRunID)
        ' A fresh data block that this instance owns until InternalCleanup disposes it. It is
        ' shared by the add, commit and rollback steps.
        dataBlock = clDataEngine.GetNewDataBlock("clEBriefCommonBase:InternalBeginAdd")
        ' The batch record is saved right away with status "102", so the batch is visible even
        ' before any document is uploaded.
        moUploadThreadBatchItemSpoolerEntry = CreateBatchSpoolEntry(dataBlock, GetBatchProviderName(), mstrCurrentBatchID.ToString(), mstrMassActionRunID)
        moUploadThreadBatchItemSpoolerEntry.Save()
    End Sub

    Protected Shared Function CreateBatchSpoolEntry(ByVal oDataBlock As clDataBlock, ByVal strProviderTyp As String, ByVal strCurrentBatchID As String, ByVal strMassActionRunID As String) As clSpool
        Dim spe As New clSpool(oDataBlock) With {
            .Providertyp = strProviderTyp,
            .Startdatum = Date.Now,
            .BatchID = strCurrentBatchID,
            .ZusatzID = strMassActionRunID,
            .JobID = Nothing,
            .JobStatus = "102 - Füge Dokumente in Auftrag ein",
            .QuellobjektID = Nothing,
            .DocumentDataType = "eBrief",
            .AdditionalInfos = Nothing,
            .DocumentPath = Nothing,
            .Owner = xtbl.SP.Table.DefaultOwner()
        }
        Return spe
    End Function

    Public Overrides Sub InternalAddPdfFromSpoolEntry(spoolerEntry As clSpool)
        Dim addPdfHelper As IEBriefCommonHelper = GetUploadEBriefHelper()
        ' CurrentProcessID stays Nothing until a batch is open, and it becomes Nothing again after
        ' Commit or Rollback.
        If addPdfHelper.CurrentProcessID Is Nothing Then Throw New clEBriefException("BeginAdd must be called first")

        ' This splits large runs. With MaximumDocumentsPerBatch = 3 and 3 entries already added, 3
        ' Mod 4 = 3, so the batch is committed before the fourth upload. Commit clears the list,
        ' so the count starts again at 0. A value of 0 or less never splits.
        If (Me.MaximumDocumentsPerBatch > 0) AndAlso (spoolerEntriesAdded.Count Mod (Me.MaximumDocumentsPerBatch + 1) = Me.MaximumDocumentsPerBatch) Then
            InternalCommit()
            InternalBeginAdd(mstrMassActionRunID)
            ' The commit released and disposed the old helper, so a new one is fetched for the new
            ' batch.
            addPdfHelper = GetUploadEBriefHelper()
        End If

        ParseAdditionalPrintDataFromSpoolEntry(spoolerEntry, Nothing)
        ' The accounting id comes from the entry's Sender. Duplex and color are applied again
        ' because a split may have created a new helper.
        addPdfHelper.SetAccountingId(spoolerEntry.Sender)
        addPdfHelper.SetDuplexPrint(Duplex)
        addPdfHelper.SetColorPrint(ColorMode)

        Dim bytes As Byte() = Nothing
        If bytes Is Nothing Then
            bytes = clArchiveStorage.ReadAllBytes(spoolerEntry.DocumentPath)
        End If
        ' When this debug flag is set, its value is parsed as a DPI and each page is turned into
        ' an image. A value that is not a number makes Integer.Parse throw.
        Dim iForceDpi As String = GetDebugFlag("EBRIEF_CONVERT_PDF_PAGES_TO_IMAGES_WITH_RES")
        If IsNotEmpty(iForceDpi) Then
            bytes = ConvertPdfToBitmapPdf(bytes, Integer.Parse(iForceDpi))
        End If

        logger.Debug("uploading sp_id " & spoolerEntry.ID &
            " to process " & addPdfHelper.CurrentProcessID)
        Try
            Dim sw As New clStopWatch()
            Dim oAddress As clAddress = Nothing
            Dim strSubject As String
            ' An address is loaded only when the entry has an AddressID; otherwise Nothing is
            ' passed to UploadPdf.
            If Not spoolerEntry.AddressID Is Nothing Then
                Dim rowAddress As clRowData = dataBlock.GetRow(New clRowIdentifier(spoolerEntry.AddressID, xtbl.AD.Table), True, False)
                oAddress = New clAddress(dataBlock, rowAddress)
            End If
            ' Without a Bezeichner the subject becomes "ixbeRen Druck " plus the spool id.
            strSubject = Coalesce(spoolerEntry.Bezeichner, "ixbeRen Druck " & spoolerEntry.ID)

            ' The provider's document id is kept on the entry. The entry gets status "105" and is
            ' tracked only after the upload succeeds. On failure the error is logged and rethrown,
            ' so the entry is never saved as uploaded.
            spoolerEntry.uploadedDocumentInputID = addPdfHelper.UploadPdf(addPdfHelper.CurrentProcessID, spoolerEntry.ID,
                spoolerEntry.QuellobjektID, bytes, oAddress, strSubject)
            sw.TraceTime("UploadPdf took ")
            spoolerEntry.BatchID = mstrCurrentBatchID.ToString()
            spoolerEntry.JobStatus = "105 - Beim Briefdienstleister"
            InternalAddSpoolerEntry(spoolerEntry)
        Catch ex As Exception
            logger.Err("Fehler beim hochladen (UploadPdf) zu prozess" & addPdfHelper.CurrentProcessID & " sp_id=" & spoolerEntry.ID & " Eintrag wird nicht als hochgeladen markiert", ex)
            Throw
        End Try
    End Sub

    Public Shared Function ConvertPdfToBitmapPdf(inputPdf As Byte(), dpi As Integer) As Byte()
        ' The 1 MB is only the starting capacity; the stream grows as needed.
        Dim x = New MemoryStream(1000000) '1 MB
        clPrintJob.ConvertPdfToImagePdf(inputPdf, x, dpi)
        Return x.ToArray
    End Function

    ''' <summary>
    ''' Overrides should still add to spoolerEntriesAdded, because only entries in that list are
    ''' saved at commit and counted for the batch split.
    ''' </summary>
    Protected Overridable Sub InternalAddSpoolerEntry(ByVal spoolerEntry As clSpool)
        spoolerEntriesAdded.Add(spoolerEntry)
    End Sub

    Public Overrides Sub InternalCommit()
        Dim uploadHelper As IEBriefCommonHelper = GetUploadEBriefHelper()
        If uploadHelper.CurrentProcessID Is Nothing Then Throw New clEBriefException("BeginAdd must be called first")

        Dim retProcessID = uploadHelper.CurrentProcessID
        logger.Debug($"InternalCommit for processID={retProcessID}")
        Try
            If spoolerEntriesAdded.Count > 0 Then
                ' Five attempts with growing waits of 2000, 8000, 18000 and 32000 ms. If the fifth
                ' attempt fails, the exception reaches the outer Catch.
                ExecuteWithRetries(Sub() uploadHelper.Commit(), 5, 2000, "Commit")
                Try
                    For Each spoolerEntry As clSpool In spoolerEntriesAdded
                        ' Committed entries get the spool entry type name. RefreshOrderList counts
                        ' entries by this name when it looks for batches that hold documents.
                        spoolerEntry.Providertyp = GetSpoolEntryTypeName()
                        spoolerEntry.Save(dataBlock)
                    Next
                    logger.Debug($"InternalCommit for processID={retProcessID}: Successfully saved all spooler entries")
                    ' Successful spooling, now register (empty) batch archive item, too
                    ReleaseUploadEBriefHelper()
                    ' ImmediatelyPrint decides whether the batch is marked released to print
                    ' ("200") or waiting for release ("115").
                    If ImmediatelyPrint Then
                        moUploadThreadBatchItemSpoolerEntry.JobStatus = "200 - OK, zum Druck freigegeben"
                    Else
                        moUploadThreadBatchItemSpoolerEntry.JobStatus = "115 - Warte auf Freigabe"
                    End If
                    ' The account key is appended after a ";". For example, with no earlier infos
                    ' the result is ";Account:a/p", which ExtractAccountInfo reads back as "a/p".
                    moUploadThreadBatchItemSpoolerEntry.AdditionalInfos = Join({moUploadThreadBatchItemSpoolerEntry.AdditionalInfos,
                                                                                $"Account:{Settings.DBProps.EBriefProviderAccount}/{Settings.DBProps.EBriefProviderPasswordEncrypted}"}, ";")
                    ' The hook runs before Save, so changes an override makes to the batch record
                    ' are saved too.
                    OnBatchCommitted(moUploadThreadBatchItemSpoolerEntry)
                    moUploadThreadBatchItemSpoolerEntry.Save()
                    logger.Debug($"InternalCommit for processID={retProcessID}: Successfully saved batchItem {moUploadThreadBatchItemSpoolerEntry.ID}")
                Finally
                    ' Runs even when saving fails, which clears the list and the run id and
                    ' disposes the data block.
                    InternalCleanup()
                End Try
            Else
                logger.Debug($"Rollback for processID={retProcessID} because it has 0 added spooler entries")
                ' With no uploaded entries the remote batch is rolled back rather than committed.
                ' This uses six attempts with waits of 500, 2000, 4500, 8000 and 12500 ms.
                ExecuteWithRetries(Sub() uploadHelper.Rollback(), 6, 500, "Rollback")
            End If
        Catch ex As Exception
            logger.Err($"FAILED InternalCommit for processID={retProcessID} rolling back", ex)
            ' Any failure, including exhausted commit retries or a save error, cancels the batch
            ' through InternalRollBack. The exception is not rethrown.
            InternalRollBack()
        End Try
    End Sub
    Public Overridable Sub OnBatchCommitted(ByVal oBatchItem As clSpool)
    End Sub

    ''' <summary>
    ''' The wait before retry i is i*i*nSleepMs, and the last failure is rethrown. With nNumRetries
    ''' of 0 or less the action is never invoked and no error is raised.
    ''' </summary>
    Protected Sub ExecuteWithRetries(ByVal action As Action, ByVal nNumRetries As Integer, ByVal nSleepMs As Integer, ByVal strDescription As String)
        Dim i As Integer = 0
        While (i < nNumRetries)
            Try
                action.Invoke()
                Exit Sub
            Catch ex As Exception
                i += 1
                If i < nNumRetries Then
                    Dim thisSleep As Integer = i * i * nSleepMs
                    logger.Warn($"Execute with retries of {strDescription}: retry #{i} in {thisSleep}")
                    Thread.Sleep(thisSleep)
                Else
                    Throw
                End If
            End Try
        End While
    End Sub

    Public Overrides Sub InternalRollBack()
        Try
            Dim cancelHelper As IEBriefCommonHelper = GetUploadEBriefHelper()
            If cancelHelper.CurrentProcessID IsNot Nothing Then
                ' Seven attempts with a 500 ms base delay; the batch is rolled back only if it is
                ' still open.
                ExecuteWithRetries(Sub() cancelHelper.Rollback(), 7, 500, "Rollback")
            Else
                TraceWarn($"InternalRollback called with processID=-1 (without BeginAdd?).Callstack :  {New StackTrace().ToString()}")
            End If
            ' archive item with BatchAddress (bank data)
            If moUploadThreadBatchItemSpoolerEntry IsNot Nothing Then
                ' The batch record is marked "920 - Storniert". The hook runs before Save, so its
                ' changes are saved with the record.
                moUploadThreadBatchItemSpoolerEntry.JobStatus = "920 - Storniert"
                OnBatchRolledBack(moUploadThreadBatchItemSpoolerEntry)
                moUploadThreadBatchItemSpoolerEntry.Save(dataBlock)
            End If
        Finally
            ' Runs whether or not the rollback succeeds, so the helper is always released and the
            ' per-batch state cleared.
            ReleaseUploadEBriefHelper()
            InternalCleanup()
        End Try
    End Sub
    Public Overridable Sub OnBatchRolledBack(ByVal oBatchItem As clSpool)
    End Sub

    ''' <summary>
    ''' Resets per-batch state after a commit or rollback. The batch record field and the cached
    ''' helpers for other accounts are left as they are.
    ''' </summary>
    Public Overrides Sub InternalCleanup()
        documentIDs.Clear()
        spoolerEntriesAdded.Clear()
        mstrMassActionRunID = Nothing
        If dataBlock IsNot Nothing Then
            dataBlock.Dispose()
            dataBlock = Nothing
        End If
    End Sub

    Public Overrides Function BalanceAccounts() As Dictionary(Of String, String)
        Throw New NotSupportedException
    End Function

    Public Overrides Function BalanceAdd(accountName As String, euro As Decimal, verwendungszweck As String) As String
        Throw New NotSupportedException
    End Function

    Public Overrides Function GetBalance(accountName As String) As Decimal
        Throw New NotSupportedException
    End Function
    Private dataBlock As clDataBlock = Nothing
    Private frmStatusDialog As frmEBriefStatusDialog = Nothing
    Public Overrides Sub ShowExtendedSettingsDialog()
        ' This makes sure the current account and its helper exist before the dialog opens. A
        ' single dialog is reused until it has been disposed.
        GetCurrentEBriefHelper()
        If frmStatusDialog Is Nothing OrElse frmStatusDialog.IsDisposed Then
            frmStatusDialog = New frmEBriefStatusDialog
        End If
        If frmStatusDialog.Visible Then
            frmStatusDialog.BringToFront()
            frmStatusDialog.SelectFirstTab()
        Else
            frmStatusDialog.Show()
        End If
    End Sub

    ''' <summary>
    ''' Helpers keyed by the full "account/password" string. An entry is created on first request
    ''' and removed by ReleaseUploadEBriefHelper.
    ''' </summary>
    Private ReadOnly mEBriefHelperByAccount As New Dictionary(Of String, IEBriefCommonHelper)()

    ''' <summary>
    ''' Fills dt with one row per batch record (Job-ID, date, status). Active batches are refreshed
    ''' from the provider once per batch id, and any status that has changed is saved.
    ''' </summary>
    Public Overrides Sub RefreshOrderList(oDataBlock As clDataBlock, dt As DataTable, type As OrderType, forceRemoteUpdate As Boolean)
        If type <> OrderType.Local Then
            BeginRequirePrivilege(enEBriefProviderPrivilege.Login)
        End If
        ' Columns are created only for an empty table, so the same table can be refreshed again.
        If dt.Columns.Count = 0 Then
            dt.Columns.Add("Job-ID")
            dt.Columns.Add("Auftragsdatum")
            dt.Columns.Add("Status")
        End If
        Select Case type
            Case OrderType.Active, OrderType.Finished, OrderType.Local
                Dim strProviderType As String = GetBatchProviderName()
                ' The local queue view lists entries of the clEBriefSpooler type instead of batch
                ' records.
                If type = OrderType.Local Then
                    strProviderType = GetType(clEBriefSpooler).Name
                End If
                'in allen Aufträgen (außer finished) nur Dokumente anzeigen, die bereits in Auftrag eingefügt sind.
                Dim spooler As List(Of clSpool) = clEBriefSpooler.GetSpoolerEntries(oDataBlock, New String() {"C5000"}, strProviderType,
                    Sub(ByVal osql As clSQLQuery)
                        If type = OrderType.Finished Then
                            ' Statuses are compared as strings, so "C5804 >= '6'" keeps codes from
                            ' "600" up, and "601 - Lokal gelöscht" is excluded separately.
                            osql.AddSimpleWhereClause("C5804", "6", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorGreater, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            osql.AddSimpleWhereClause("C5804", "601 - Lokal gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                        Else
                            If type = OrderType.Local Then
                                osql.AddSimpleWhereClause("C5804", {"100 - Lokale Warteschlange", "103 - Lokale Warteschlange Sofortdruck"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            Else
                                ' A string range from "1" to "5999", which takes in codes such as
                                ' "102", "105" and "200". The local queue statuses "100" and "103"
                                ' are excluded.
                                osql.AddSimpleWhereClause("C5804", New String() {"1", "5999"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Between, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                osql.AddSimpleWhereClause("C5804", New String() {"100 - Lokale Warteschlange", "103 - Lokale Warteschlange Sofortdruck"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, (enClause_Operator.Clause_IN Or enClause_Operator.Modifier_NOT), WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                ' Keeps only batches that have at least one committed document
                                ' entry with the same batch id and the spool entry type name.
                                osql.AddComplexWhereClause("(SELECT COUNT(SPDocs.SP_BatchID) FROM Config_SP_Spool AS SPDocs " &
                                                           "WHERE SP_Providertyp='" & GetSpoolEntryTypeName() & "' AND " &
                                                           "SPDocs.SP_Batchid=Config_SP_Spool.SP_BatchID)", "0", "", enClause_Operator.Clause_GreaterThan, WHERE_CLAUSE_LOGIC.LOGIC_AND)
                            End If
                        End If
                        If type <> OrderType.Local Then
                            ' Remote views show only records whose C5801 is less than 42 days old.
                            osql.AddSimpleWhereClause("C5801", DateTime.Now.Subtract(New TimeSpan(42, 0, 0, 0)), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_GreaterThan, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                        End If
                    End Sub, type = OrderType.Local)
                Dim alreadyProcessedBatchIds As New List(Of String)
                Try
                    dt.BeginLoadData()
                    dt.Rows.Clear()
                    For Each entry As clSpool In spooler
                        Dim processStatusText As String = ""
                        Dim currentBatchId As String = entry.BatchID
                        ' This is a string comparison, so "105 - Beim Briefdienstleister" < "5" is
                        ' true because '1' sorts before '5'. Statuses from 5xx up are skipped,
                        ' except "910". Each batch id is refreshed at most once per call.
                        If (entry.JobStatus < "5" OrElse entry.JobStatus = "910 - Auftrag an Druckerei übermittelt") AndAlso Not alreadyProcessedBatchIds.Contains(currentBatchId) Then
                            alreadyProcessedBatchIds.Add(currentBatchId)
                            Try
                                If entry.JobStatus > "100 - Lokale Warteschlange" Then
                                    ' The base UpdateProcessStatusText leaves processStatusText
                                    ' empty. In that case the stored status is shown and nothing
                                    ' is saved.
                                    UpdateProcessStatusText(entry.BatchID, ExtractAccountInfo(entry.AdditionalInfos), processStatusText)
                                    If Not String.IsNullOrEmpty(processStatusText) AndAlso entry.JobStatus <> processStatusText Then
                                        entry.JobStatus = processStatusText
                                        entry.Save()
                                    Else
                                        processStatusText = entry.JobStatus
                                    End If
                                End If
                            Catch ex As Exception
                                ' An error for one batch is shown, and the loop goes on with the
                                ' next batch.
                                ShowError(ex, _TF("BatchId={0}", currentBatchId), True)
                            End Try
                        ElseIf IsEmpty(entry.JobStatus) OrElse entry.Providertyp = GetType(clEBriefElreMex).Name Then
                            processStatusText = "100 - Lokale Warteschlange"
                        Else
                            processStatusText = entry.JobStatus
                        End If
                        dt.Rows.Add({entry.BatchID, entry.Startdatum, processStatusText})
                    Next
                    dt.EndLoadData()
                Catch ex As Exception
                    LogException(NameOf(clEBriefCommonBase) & "." & NameOf(RefreshOrderList), ex)
                End Try
        End Select
        If type <> OrderType.Local Then
            EndRequirePrivilege(enEBriefProviderPrivilege.Login)
        End If
    End Sub

    ''' <summary>
    ''' Returns the text after the first "Account:" item, or Nothing if there is none. The split is
    ''' limited to two parts, so "Account:u:x/p" gives "u:x/p".
    ''' </summary>
    Public Function ExtractAccountInfo(strSPAdditionalData As String) As String
        If strSPAdditionalData Is Nothing Then Return Nothing

        For Each strOneSemicolonSeparatedInfo In strSPAdditionalData.Split(";"c)
            If strOneSemicolonSeparatedInfo.StartsWith("Account:") Then
                Return strOneSemicolonSeparatedInfo.Split({":"c}, 2)(1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the first batch record for the id. If there is none, the result is Nothing, and
    ''' GetEBriefHelper then falls back to the current account's helper.
    ''' </summary>
    Public Function GetEBriefAccountByBatchId(processId As String) As String
        Using pooledBlock = clDataBlockPool.Acquire("GetEBriefAccountByBatchId")
            Dim loSPEntry As clSpool = Spooler.GetSpoolerEntriesByBatchId(Of clSpool)(pooledBlock.DataBlock, GetBatchProviderName(), processId.ToString()).FirstOrDefault
            Return If(loSPEntry Is Nothing, Nothing, ExtractAccountInfo(loSPEntry.AdditionalInfos))
        End Using
    End Function

    Friend MustOverride Function GetBatchProviderName() As String
    Public MustOverride Function GetSpoolEntryTypeName() As String
    Protected MustOverride ReadOnly Property MaximumDocumentsPerBatch As Integer
    Friend MustOverride Function IsValidBatchId(batchId As String) As Boolean
    Protected Friend MustOverride Sub CancelBatch(ByVal oDataBlock As clDataBlock, ByVal strBatchID As String, ByVal oProgress As clProgressCallback)
    Protected Friend MustOverride Sub SubmitBatch(ByVal oDataBlock As clDataBlock, ByVal strBatchId As String, ByVal oProgress As clProgressCallback)

    ''' <summary>
    ''' Subclasses return the provider's status text through the ByRef argument. Leaving it empty
    ''' keeps the stored status.
    ''' </summary>
    Protected Overridable Sub UpdateProcessStatusText(ByVal batchId As String,
                                                      ByVal strAccountAndPassword As String,
                                                      ByRef processStatusText As String)
    End Sub

    ''' <summary>
    ''' Runs one spool query per batch id and appends the document rows to dt. The Name column gets
    ''' the spool ID, and SP_OBJ holds the clSpool object itself.
    ''' </summary>
    Public Sub UpdateDocumentListOfBatch(ByVal dt As DataTable,
                                         ByVal batchIds() As String,
                                         ByVal type As OrderType,
                                         ByVal cancelToken As CancelEventArgs, ByVal force As Boolean)
        If dt.Columns.Count = 0 Then
            dt.Columns.Add("Job-ID")
            dt.Columns.Add("RemoteID")
            dt.Columns.Add("Name")
            dt.Columns.Add("Status")
            dt.Columns.Add("Massenlauf-ID")
            dt.Columns.Add("Bezeichner")
            dt.Columns.Add("Dokumentname")
            dt.Columns.Add("SP_ID").Caption = ""
            dt.Columns.Add("SP_OBJ", GetType(Object)).Caption = ""
        End If
        Select Case type
            Case OrderType.Local, OrderType.Active, OrderType.Finished
                Using block As clDataBlock = clDataEngine.GetNewDataBlock("clEBriefCommonBase.UpdateDocumentListOfBatch")
                    Try

                        For Each strBatchId In batchIds
                            ' A local copy is captured by the lambda for each batch id.
                            Dim thisBatchId As String = strBatchId ' for .net 8.0
                            Dim fileList As List(Of clSpool) = clEBriefSpooler.GetSpoolerEntries(block, New String() {"C5000"}, GetSpoolEntryTypeName(),
                                Sub(ByVal osql As clSQLQuery)
                                    ' Views other than Finished hide documents that are in print,
                                    ' finished, deleted or locally deleted.
                                    If type <> OrderType.Finished Then
                                        osql.AddSimpleWhereClause("C5804", "250 - Im Druck", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                        osql.AddSimpleWhereClause("C5804", "900 - Abgeschlossen", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                        osql.AddSimpleWhereClause("C5804", "600 - Gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                        osql.AddSimpleWhereClause("C5804", "601 - Lokal gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                    End If
                                    osql.AddSimpleWhereClause("C5802", thisBatchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                End Sub, False)
                            ' Cancellation is checked after each query. Rows already added for
                            ' earlier batches stay in dt.
                            If cancelToken.Cancel Then Return
                            ' The hook receives the entries before their rows are added, so
                            ' changes it makes to them show up in dt.
                            UpdateDocumentSpoolEntry(thisBatchId, fileList, cancelToken, force)
                            For Each spooledFile As clSpool In fileList
                                dt.Rows.Add({spooledFile.BatchID, spooledFile.JobID, spooledFile.ID, spooledFile.JobStatus, spooledFile.ZusatzID, spooledFile.Bezeichner, New clFileName(spooledFile.DocumentPath).FileName, spooledFile.ID, spooledFile})
                            Next
                        Next
                    Finally
                        block.Dispose()
                    End Try
                End Using

            ' These order types add no rows.
            Case OrderType.WithError
            Case OrderType.None

        End Select
    End Sub

    Protected Overridable Sub UpdateDocumentSpoolEntry(ByVal batchId As String, spooledFiles As List(Of clSpool), ByVal cancelToken As CancelEventArgs, ByVal force As Boolean)
    End Sub


    ''' <summary>
    ''' The upload account is kept apart from currentEBriefAccount, which serves the dialog and
    ''' status calls.
    ''' </summary>
    Private mstrUploadEBriefAccount As String = Nothing
    Public Sub SetUploadEBriefAccount(ByVal strAccountWithPassword As String)
        mstrUploadEBriefAccount = strAccountWithPassword
    End Sub
    Public Function GetUploadEBriefHelper() As IEBriefCommonHelper
        Return GetEBriefHelper(mstrUploadEBriefAccount)
    End Function

    Private currentEBriefAccount As String = Nothing
    Public Sub SetCurrentEBriefAccount(ByVal strAccountWithPassword As String)
        currentEBriefAccount = strAccountWithPassword
    End Sub

    Public Function GetCurrentEBriefHelper() As IEBriefCommonHelper
        ' In VB, "= Nothing" is also true for an empty string, so an empty account falls back to
        ' the configured account too.
        If currentEBriefAccount = Nothing Then
            currentEBriefAccount = Settings.DBProps.EBriefProviderAccount + "/" + Settings.DBProps.EBriefProviderPasswordEncrypted
        End If
        Dim ret As IEBriefCommonHelper = GetEBriefHelper(currentEBriefAccount)
        Return ret
    End Function
    Public Function GetEBriefHelperInstanceByBatchId(ByVal lBatchId As String) As IEBriefCommonHelper
        Return GetEBriefHelper(GetEBriefAccountByBatchId(lBatchId))
    End Function
    Public Function GetEBriefHelper(ByVal strAccountAndPassword As String) As IEBriefCommonHelper
        ' A Nothing key falls back to the current account's helper.
        If strAccountAndPassword Is Nothing Then Return GetCurrentEBriefHelper()
        ' The lookup and the add are done under the lock, so one account gets only one helper
        ' instance.
        SyncLock mEBriefHelperByAccount
            If Not mEBriefHelperByAccount.ContainsKey(strAccountAndPassword) Then
                mEBriefHelperByAccount.Add(strAccountAndPassword, CreateEBriefHelperInstance(strAccountAndPassword))
            End If
        End SyncLock
        Return mEBriefHelperByAccount(strAccountAndPassword)
    End Function
    ''' <summary>
    ''' Base for provider helpers. It holds the open batch id that CurrentProcessID returns, maps
    ''' Commit and Rollback onto Commit(doCommit), and rolls back an open batch when disposed.
    ''' </summary>
    Friend MustInherit Class clEBriefCommonHelperImpl
        Implements IEBriefCommonHelper
        Protected mstrCurrentBatchID As String = Nothing

        Private lastProcessId As String = Nothing
        Private lastJobStatusCodeTimestamp As Date
        Private lastJobStatusCodeForLastProcessId As String = Nothing

        Public MustOverride Function BeginBatch(strMassActionRunID As String) As String Implements IEBriefCommonHelper.BeginBatch
        Public Sub Commit() Implements IEBriefCommonHelper.Commit
            Commit(True)
        End Sub
        Public Sub Rollback() Implements IEBriefCommonHelper.Rollback
            Commit(False)
        End Sub
        ''' <summary>
        ''' The base version only clears the batch id. Dispose rolls back only while the id is set,
        ''' so an override that skips this base call leaves it set.
        ''' </summary>
        Public Overridable Sub Commit(ByVal doCommit As Boolean) Implements IEBriefCommonHelper.Commit
            mstrCurrentBatchID = Nothing
        End Sub
        Public MustOverride Sub SetColorPrint(ByVal color As Boolean) Implements IEBriefCommonHelper.SetColorPrint
        Public MustOverride Sub SetDuplexPrint(ByVal duplex As Boolean) Implements IEBriefCommonHelper.SetDuplexPrint
        Public MustOverride Sub SetImmediatelyPrint(printNow As Boolean) Implements IEBriefCommonHelper.SetImmediatelyPrint
        Public MustOverride Sub SetAccountingId(strAttachmentIds As String) Implements IEBriefCommonHelper.SetAccountingId
        Public MustOverride Function UploadPdf(ByVal processID As String, ByVal documentKey As String, ByVal quellobjektID As String, ByVal fileBytes() As Byte, ByVal oAddress As clAddress, ByVal strSubject As String) As String Implements IEBriefCommonHelper.UploadPdf
        Public ReadOnly Property CurrentProcessID As String Implements IEBriefCommonHelper.CurrentProcessID
            Get
                Return mstrCurrentBatchID
            End Get
        End Property
        Public MustOverride Sub CancelLetter(ByVal processID As String, ByVal documentId As String, ByVal bToTrashcan As Boolean) Implements IEBriefCommonHelper.CancelLetter
        Public MustOverride Sub SendLetter(ByVal processID As String, ByVal documentId As String) Implements IEBriefCommonHelper.SendLetter
        Private disposed As Boolean = False
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' A batch still open at dispose is rolled back and the helper logs out. Errors are
        ''' ignored, and the helper is marked disposed either way.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposed Then
                Try
                    If mstrCurrentBatchID IsNot Nothing Then Rollback()
                    Logout()
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
            disposed = True
        End Sub
        Protected Overridable Sub Logout()
        End Sub
    End Class
    Public MustOverride Function CreateEBriefHelperInstance(ByVal strAccountAndPassword As String) As IEBriefCommonHelper

    ''' <summary>
    ''' The next GetUploadEBriefHelper call creates a new helper for the same account.
    ''' </summary>
    Public Sub ReleaseUploadEBriefHelper()
        GetUploadEBriefHelper.Dispose()
        mEBriefHelperByAccount.Remove(mstrUploadEBriefAccount)
    End Sub

    Public Interface IEBriefBatchReleaseHelper
        Sub BatchReleaseToPrint(strBatchID As String)
        Sub BatchCancel(strBatchID As String)
    End Interface
    ''' <summary>
    ''' Expected call order: BeginBatch, then UploadPdf per document, then Commit or Rollback.
    ''' CurrentProcessID stays set between BeginBatch and Commit or Rollback.
    ''' </summary>
    Public Interface IEBriefCommonHelper
        Inherits IDisposable
        Function BeginBatch(strMassActionRunID As String) As String

        Sub Commit()
        Sub Rollback()
        Sub Commit(ByVal doCommit As Boolean)
        Sub SetColorPrint(ByVal color As Boolean)
        Sub SetDuplexPrint(ByVal duplex As Boolean)
        Sub SetImmediatelyPrint(printNow As Boolean)
        Sub SetAccountingId(strAccountingId As String)
        Function UploadPdf(ByVal processID As String, ByVal documentKey As String, ByVal quellobjektID As String, ByVal fileBytes() As Byte, ByVal oAddress As clAddress, ByVal strSubject As String) As String
        ReadOnly Property CurrentProcessID As String
        Sub CancelLetter(ByVal processID As String, ByVal documentID As String, ByVal bToTrashcan As Boolean)
        Sub SendLetter(ByVal processID As String, ByVal documentID As String)

    End Interface

    Public Overrides Function GetProviderJobId() As String
        ' Requires an open batch, because CurrentProcessID is Nothing otherwise.
        Return GetUploadEBriefHelper.CurrentProcessID.ToString()
    End Function

    Friend Function GetSpoolerBatchEntryByBatchId(oDataBlock As clDataBlock, ByVal strBatchID As String) As clSpool
        Dim lsp = Spooler.GetSpoolerEntriesByBatchId(Of clSpool)(oDataBlock, GetBatchProviderName(), strBatchID).FirstOrDefault
        Return lsp
    End Function

    Public Sub CancelDocument(ByVal processID As String, ByVal documentId As String, ByVal bToTrashcan As Boolean)
        Dim watch As New clStopWatch
        BeginRequirePrivilege(enEBriefProviderPrivilege.Delete)
        ' The helper is chosen by the account stored on the batch record for processID.
        GetEBriefHelperInstanceByBatchId(processID).CancelLetter(processID, documentId, bToTrashcan)
        EndRequirePrivilege(enEBriefProviderPrivilege.Delete)
        watch.TraceTime("CancelDocument to DELETED ")
    End Sub

    ''' <summary>
    ''' Runs action on each entry of the batch whose status is not local queue, released, deleted,
    ''' locally deleted or finished. All calls share one data block, which is disposed afterwards,
    ''' and the progress maximum is set to the number of entries.
    ''' </summary>
    Public Sub DoForBatch(strSpoolProvider As String, strBatchID As String, oProgress As clProgressCallback, action As Action(Of clDataBlock, clSpool))
        If oProgress IsNot Nothing Then oProgress.Start()
        Using dataBlock As clDataBlock = clDataEngine.GetNewDataBlock("clEBriefCommonBase:CancelBatch")
            Dim colEntries As List(Of clSpool) = clEBriefSpooler.GetSpoolerEntries(dataBlock, New String() {"C5000"}, strSpoolProvider,
                Sub(ByVal osql As clSQLQuery)
                    osql.AddSimpleWhereClause("C5804", "100 - Lokale Warteschlange", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    osql.AddSimpleWhereClause("C5804", "200 - OK, zum Druck freigegeben", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    osql.AddSimpleWhereClause("C5804", "600 - Gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    osql.AddSimpleWhereClause("C5804", "601 - Lokal gelöscht", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    osql.AddSimpleWhereClause("C5804", "900 - Abgeschlossen", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    osql.AddSimpleWhereClause("C5802", strBatchID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                End Sub, False)
            If oProgress IsNot Nothing Then
                oProgress.ProgressMax = colEntries.Count
            End If
            For Each spoolEntry As clSpool In colEntries
                If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
                action(dataBlock, spoolEntry)
            Next

        End Using
        If oProgress IsNot Nothing Then oProgress.Done(True)
    End Sub

End Class
#End If
