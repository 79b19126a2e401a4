' Picks one letter-delivery provider from the configured provider name and drives it through a
' fixed order of calls: BeginAdd, then AddPdf for each spool entry, then Commit or RollBack.
' Batches of spool entries go into a shared queue that worker threads drain. Each worker makes its
' own provider instance and records its outcome in a cancellation token that every worker and the
' batch processor share. The processor polls that token and the workers' flags, reports progress,
' and shuts the workers down. Helpers turn stored addresses, or a free-text address block, into
' recipient data with zip code, city and upper-case country name.
Imports eAgentur.Net.Tools
Imports System.ComponentModel
Imports System.Threading
Imports System.Text.RegularExpressions
Imports mimevel

''' <summary>
''' Base class for the delivery providers. Derived classes fill in the Internal* steps, the balance
''' calls and the order-list calls, while this class enforces the call order and runs the batches.
''' </summary>
Public MustInherit Class clEBriefBase
    Implements IDisposable

    ''' <summary>
    ''' One shared logger for every provider instance, at Information level.
    ''' </summary>
    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefBase", Microsoft.Extensions.Logging.LogLevel.Information)

    ''' <summary>
    ''' Backing field for Instance. ClearInstance disposes it and sets it back to Nothing, so the
    ''' next Instance access reads the provider setting again.
    ''' </summary>
    Public Shared _instance As clEBriefBase = Nothing

    ''' <summary>
    ''' Set by BeginAdd and cleared by Commit and RollBack. AddPdf throws unless it is set, which
    ''' keeps adds inside a BeginAdd/Commit bracket.
    ''' </summary>
    Private BeginAddCalled As Boolean = False

    ''' <summary>
    ''' Print options for derived classes to read. SetPrintMode sets them, including from the
    ''' ColorAndDuplexSetting entry of a spool entry's additional infos.
    ''' </summary>
    Protected duplex As Boolean
    Protected colorMode As Boolean

    Public Shared ReadOnly Property Instance As clEBriefBase
        Get
            ' Created lazily. If CreateInstance finds no matching provider it returns Nothing, so
            ' every later access tries the lookup again.
            If (_instance Is Nothing) Then _instance = CreateInstance()
            Return _instance
        End Get
    End Property

    Public Shared Sub ClearInstance()
        If (_instance IsNot Nothing) Then
            _instance.Dispose()
        End If
        _instance = Nothing
    End Sub

#Region "Provider Namen"
    Public Const cstrWIVA = "WIVA"
    Public Const cstrELREMEX = "ELREMEX"
    Public Const cstrEPOST = "E-POST"
    Public Const cstrBC_DRUCKEREI = "BC DirectGroup"
    Public Const cstrGoebelUndLenzeDruckerei = "Göbel und Lenze"
    Public Const cstrDatevPrint = "DATEV-Print"
    Public Const cstrExportPdfsToFolder = "Export PDFs to Folder"

    ''' <summary>
    ''' Let other code check whether a provider name appears in the provider list; the shared
    ''' constructor recomputes them.
    ''' </summary>
    Friend Shared gmbEPostProviderEnabled As Boolean = True
    Friend Shared gmbBCDruckProviderEnabled As Boolean = True

    ''' <summary>
    ''' The separators mix "; " and ";". Anything that splits this list must trim the parts, as
    ''' GetAvailableProvidersList does.
    ''' </summary>
    Public Const AvailableProviders = cstrWIVA & "; " & cstrELREMEX & "; " & cstrEPOST & "; " & cstrBC_DRUCKEREI & ";" & cstrGoebelUndLenzeDruckerei & ";" & cstrDatevPrint & ";" & cstrExportPdfsToFolder
#End Region 'Provider Namen

    Shared Sub New()
        ' The list is built from these same constants, so both Contains checks succeed and both
        ' flags end up True.
        gmbEPostProviderEnabled = AvailableProviders.Contains(cstrEPOST)
        gmbBCDruckProviderEnabled = AvailableProviders.Contains(cstrBC_DRUCKEREI)
    End Sub

    Private Shared smSpooler As clEBriefSpooler

    ''' <summary>
    ''' Protected, so instances come only from derived classes, which CreateInstance picks.
    ''' </summary>
    Protected Sub New()
        'Using cleanup only register what you directly injected in EBriefProvider
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ''' <summary>
    ''' Only the first call with disposing True runs InternalCleanup. disposedValue is set on every
    ''' call, so a call with disposing False also stops later cleanup.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                InternalCleanup()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Wert zu strKey aus EBriefProviderAdditionalSettings ("Schlüssel=Wert;Schlüssel=Wert"), sonst
    ''' strDefault. So lässt sich z.B. die Adresse des Dienstleisters (ServiceUrl) umstellen.
    ''' </summary>
    Protected Shared Function GetAdditionalSetting(strKey As String, strDefault As String) As String
        ' Walks every "key=value" entry and returns the first one whose trimmed key matches,
        ' ignoring case. For "ServiceUrl=a; Timeout = 5" and key "timeout" it returns "5".
        For Each strEntry In MakeText(Settings.DBProps.EBriefProviderAdditionalSettings.Value).Split(";"c)
            ' An entry with no "=" gives -1, and "=x" gives 0. Both fail the nPos > 0 check and
            ' are skipped, so an empty key never matches.
            Dim nPos = strEntry.IndexOf("="c)
            If nPos > 0 AndAlso strEntry.Substring(0, nPos).Trim().Equals(strKey, StringComparison.OrdinalIgnoreCase) Then Return strEntry.Substring(nPos + 1).Trim()
        Next
        Return strDefault
    End Function

    Public Shared ReadOnly Property Spooler As clEBriefSpooler
        Get
            ' Created on first use and then shared by every caller for the life of the process.
            If (smSpooler Is Nothing) Then smSpooler = New clEBriefSpooler
            Return smSpooler
        End Get
    End Property

    Public Enum Feature
        BalanceCheck = 1
        BalanceRecharging = 2
        OrderStatus = 3
        OrderCancel = 4
        ListActiveOrders = 5
        ListErrorOrders = 6
    End Enum

    Public Enum OrderType
        Local = 0
        Active = 1
        WithError = 2
        Finished = 3
        None = 4
    End Enum

    ''' <summary>
    ''' Callers report progress, mark an item finished and poll IsCanceled. SubProgressImpl forwards
    ''' these to a parent report.
    ''' </summary>
    Public Interface IProgressReport
        Sub ReportProgress(progress As Integer, total As Integer, Optional text As String = Nothing)
        Sub Finished()
        ReadOnly Property IsCanceled As Boolean
    End Interface

    ''' <summary>
    ''' The base answers False for every feature, because each Case is empty and falls through to
    ''' the final Return. Derived classes override this to announce what they support.
    ''' </summary>
    Public Overridable ReadOnly Property Supports(feature As Feature) As Boolean
        Get
            Select Case feature
                Case Feature.BalanceCheck
                Case Feature.BalanceRecharging
                Case Feature.OrderStatus
                Case Feature.OrderCancel
                Case Feature.ListActiveOrders
                Case Feature.ListErrorOrders
            End Select
            Return False
        End Get
    End Property

    Public Overridable Sub SetArchiveId(documentID As String) 'for ElreMex
    End Sub

    ''' <summary>
    ''' Fills a new table through RefreshOrderList with forceRemoteUpdate True, so the result never
    ''' comes from locally cached order data alone.
    ''' </summary>
    Public Overridable Function GetOrderList(oDataBlock As clDataBlock, type As OrderType) As System.Data.DataTable
        Dim dt As New DataTable
        RefreshOrderList(oDataBlock, dt, type, True)
        Return dt
    End Function

    ''' <summary>
    ''' Sets the gate before the provider-specific start, so AddPdf is allowed from here until
    ''' Commit or RollBack.
    ''' </summary>
    Public Sub BeginAdd(strMassActionRunID As String)
        BeginAddCalled = True
        InternalBeginAdd(strMassActionRunID)
    End Sub

    ''' <summary>
    ''' Provider-specific steps that the public BeginAdd, AddPdf, Commit and RollBack wrappers and
    ''' the batch workers call in that order.
    ''' </summary>
    Public MustOverride Function GetProviderJobId() As String
    Public MustOverride Sub InternalBeginAdd(strMassActionRunID As String)
    Public MustOverride Sub InternalAddPdfFromSpoolEntry(spoolerEntry As clSpool)
    Public MustOverride Sub InternalCommit()
    Public MustOverride Sub InternalRollBack()

    Public MustOverride Function BalanceAccounts() As Dictionary(Of String, String)
    Public MustOverride Function GetBalance(accountName As String) As Decimal
    Public MustOverride Function BalanceAdd(accountName As String, euro As Decimal, verwendungszweck As String) As String

    Public MustOverride Sub ShowExtendedSettingsDialog()

    Public MustOverride Sub RefreshOrderList(oDataBlock As clDataBlock, dt As DataTable, type As OrderType, forceRemoteUpdate As Boolean)

    Friend MustOverride Function GetAccountConfigDialog() As System.Windows.Forms.Form

    Public Overridable Sub SetPrintMode(bDuplex As Boolean, bColorMode As Boolean)
        Me.duplex = bDuplex
        Me.colorMode = bColorMode
    End Sub

    Public Delegate Sub AdditionalDataHandler(values As String())

    ''' <summary>
    ''' Splits AdditionalInfos on ";" and each part on ":". Each part goes first to the overridable
    ''' hook and then to the optional handler. A null AdditionalInfos does nothing.
    ''' </summary>
    Protected Sub ParseAdditionalPrintDataFromSpoolEntry(spoolerEntry As clSpool, additionalDataHandler As AdditionalDataHandler)
        If (spoolerEntry.AdditionalInfos IsNot Nothing) Then
            Dim additionalInfos = spoolerEntry.AdditionalInfos.Split(";"c)
            For Each ai In additionalInfos
                ' The hook receives the whole split array. For "ColorAndDuplexSetting:1&0" that is
                ' {"ColorAndDuplexSetting", "1&0"}.
                OnAdditionalPrintDataFromSpoolEntry(ai.Split(":"c))
                If (additionalDataHandler IsNot Nothing) Then additionalDataHandler(ai.Split(":"c))
            Next
        End If
    End Sub

    Protected Overridable Sub OnAdditionalPrintDataFromSpoolEntry(additionalParam As String())
        If additionalParam(0) = "ColorAndDuplexSetting" Then
            ' The value holds color first and duplex second, separated by "&". SetPrintMode takes
            ' duplex first, so the two are passed in swapped order. "true&false" gives color True
            ' and duplex False, then SetPrintMode(False, True).
            Dim booleans = additionalParam(1).Split("&"c)
            Dim colorMode = MakeBool(booleans(0))
            Dim duplex = MakeBool(booleans(1))
            SetPrintMode(duplex, colorMode)
        End If
    End Sub

    Public Sub AddPdf(spoolEntry As clSpool)
        ' Refuses adds outside a BeginAdd bracket. The print mode from the entry is applied before
        ' the provider adds the PDF, so the provider sees the mode for this entry.
        If Not BeginAddCalled Then Throw New clEBriefException("BeginAdd must be called first")
        ParseAdditionalPrintDataFromSpoolEntry(spoolEntry, Nothing)
        InternalAddPdfFromSpoolEntry(spoolEntry)
    End Sub

    Public Sub Commit()
        Try
            ' The gate is cleared before the provider commits. Even if the commit fails, AddPdf
            ' stays locked until BeginAdd is called again.
            BeginAddCalled = False
            InternalCommit()
        Catch ex As Exception
            ' A failed commit is swallowed after InternalCleanup, so the caller gets no exception;
            ' RollBack behaves the same way.
            InternalCleanup()
        End Try
    End Sub

    Public Sub RollBack()
        Try
            BeginAddCalled = False
            InternalRollBack()
        Catch ex As Exception
            InternalCleanup()
        End Try
    End Sub

    ''' <summary>
    ''' Each batch gets its own processor, queue and token. The call blocks until the workers stop.
    ''' </summary>
    Friend Overridable Sub AddPdfBatch(spooledFiles As List(Of clSpool), progressReportTarget As IProgressReport)
        Dim batchProcessor As New clEBriefBatchProcessor
        batchProcessor.ProcessBatch(spooledFiles, progressReportTarget)
    End Sub

    ''' <summary>
    ''' Returns True when the spool entry's document exists in archive storage. Otherwise it tries
    ''' to rebuild the file from the stored receipt, and it shows an error and returns False when
    ''' the file still cannot be found.
    ''' </summary>
    Friend Shared Function EnsureSpooledFileExists(spooledFile As clSpool) As Boolean
        Dim path = FixPath(spooledFile.DocumentPath)

        If clArchiveStorage.Exists(path) Then
            Return True
        Else
            'Blob hinzufügen für Dateien die über BILLOMAT erzeugt wurden und noch nicht in diesem Format vorliegen
            If spooledFile.QuellobjektID?.Contains("$") Then
                ' QuellobjektID is read as a two-character table prefix, then an id, then "$",
                ' then a position. For "XY123$4" that gives table "XY", id "123" and position "4".
                Dim TableName As String = spooledFile.QuellobjektID.Left(2)
                Dim QuellObjektID = spooledFile.QuellobjektID.Split(New String() {"$"}, StringSplitOptions.None)
                Dim DokumentID As String = QuellObjektID(0).Substring(2)
                Dim DokumentStelle As String = QuellObjektID(1)

                ' A source id with no id part after the prefix, such as "XY$4", is reported and
                ' rejected before any data access.
                If mdTools.IsEmpty(DokumentID) Then
                    ShowError(_TF("Die Dokument ID zum Spool-Dokument {0} mit der Quellobjekt-ID {1} ist leer", QuellObjektID(0), spooledFile.QuellobjektID))
                    Return False
                End If

                Using oWrapper = clDataBlockPool.Acquire("clEBriefBase.EnsureSpooledFileExists")
                    ' Replaces the id with the result of a lookup keyed by prefix, id and
                    ' position. The row is then read with the new id.
                    DokumentID = MakeText(clDataEngine.GetDom(oWrapper.DataBlock, $"{TableName}000", enDOMFunction.DOMFirst, $"{TableName}800,{DokumentID}&{TableName}999,{DokumentStelle}", Nothing, True, Nothing))

                    Dim RowIdent As New clRowIdentifier(DokumentID, DokumentStelle, mdGlobals.TableMap(TableName))
                    Dim oData As clRowData = oWrapper.DataBlock.GetRow(RowIdent, False, False)

                    ' Only a row in Ready state is used. Any other status leaves path unchanged,
                    ' and the final existence check decides the result.
                    Select Case oData.Status
                        Case clRowData.enRowStatus.enReady
                            Dim oReceipt As clReceipt = New clReceipt(oWrapper.DataBlock, oData)
                            If oReceipt Is Nothing Then
                                ShowError(_TF("Error in EnsureSpooledFileExists: unsupported table {0} for object id {1}", TableName, spooledFile.QuellobjektID))
                                Return False
                            Else
                                ' Bytes are written only when the receipt names no file of its
                                ' own.
                                If String.IsNullOrEmpty(oReceipt.Datei) Then
                                    Dim storage = clArchiveStorage.GetStorageSpec(path)
                                    Dim fn As New clFileName(path)
                                    ' The BLOB goes to a new temporary file when storage is not
                                    ' the Windows file system or the target folder is missing. The
                                    ' final existence check then tests that temporary path, while
                                    ' DocumentPath keeps its old value.
                                    If storage.StorageProvider.ArchiveStorageType <> enArchiveStorageProvider.WindowsFileSystem Then

                                        path = GetTemporaryFileName(fn.Extension, False, "", "").BuildUp
                                    ElseIf Not IO.Directory.Exists(New IO.FileInfo(path).Directory.FullName) Then
                                        path = GetTemporaryFileName(fn.Extension, False, "", "").BuildUp
                                    End If
                                    clArchiveStorage.WriteAllBytes(path, oReceipt.BLOB.BinaryData)
                                End If
                            End If
                    End Select
                End Using
            End If
            ' When the entry has no path at all, it gets a new temporary pdf name, and that name
            ' is saved back into DocumentPath.
            If String.IsNullOrEmpty(path) Then
                path = GetTemporaryFileName("pdf", True, "", "").BuildUp
                spooledFile.DocumentPath = path
            End If

            If clArchiveStorage.Exists(path) Then
                Return True
            Else
                ShowError(_TF("Die Datei {0} mit der Quellobjekt-ID {1} ist nicht vorhanden", path, spooledFile.QuellobjektID))
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Offers the provider names as a drop-down list in a property grid.
    ''' </summary>
    Public Class PropertyGridProviderTypeConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            ' A Static local in an instance method lives per converter instance. The list is built
            ' once for each converter and reused.
            Static x As List(Of String) = GetAvailableProvidersList()
            Return New StandardValuesCollection(x)
        End Function

        Public Shared Function GetAvailableProvidersList() As List(Of String)
            Dim values = clEBriefBase.AvailableProviders.Split(";")
            Dim liste = values.Select(Function(x) x.Trim).ToList()
            ' A leading empty entry lets the user choose no provider.
            liste.Insert(0, "")
            Return liste
        End Function
    End Class

    ''' <summary>
    ''' Builds a new provider from the configured name by exact match against the constants. Any
    ''' other value, including an empty one, is traced and gives Nothing. Every call returns a new
    ''' object, separate from Instance.
    ''' </summary>
    Friend Shared Function CreateInstance() As clEBriefBase
        Dim ebp = Settings.DBProps.EBriefProvider
        Select Case ebp
            Case cstrELREMEX
                Return New clEBriefElreMex
            Case cstrWIVA
                Return New clEBriefWIVABriefdruckzentrum
            Case cstrEPOST
                Return New clEBriefEPost()
            Case cstrBC_DRUCKEREI
                Return New clEBriefBCDruckerei
            Case cstrGoebelUndLenzeDruckerei
                Return New clEBriefGoebelUndLenze
            Case cstrDatevPrint
                Return New clEBriefDatevPrint
            Case cstrExportPdfsToFolder
                Return New clEBriefExportAsPDFs()
        End Select
        mdTracer.Trace("ungültiger EBriefProvider->ignoriert", "", "")
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the progress of the current item onto an overall count for a parent report. Finished
    ''' moves the item index forward by one.
    ''' </summary>
    Public Class SubProgressImpl
        Implements IProgressReport

        Private parentProgress As IProgressReport
        Private currentItemIndex As Integer = 0
        ''' <summary>
        ''' Defaults to 1 until the constructor sets it; this is the total passed to the parent.
        ''' </summary>
        Private totalItems As Integer = 1

        Public Sub New(parentProgress As IProgressReport, totalItems As Integer)
            Me.parentProgress = parentProgress
            Me.totalItems = totalItems
        End Sub

        Public Sub Finished() Implements IProgressReport.Finished
            currentItemIndex += 1
        End Sub

        Public Sub ReportProgress(progress As Integer, total As Integer, Optional text As String = Nothing) Implements IProgressReport.ReportProgress
            If parentProgress Is Nothing Then Return
            ' The parent gets total plus the finished-item count as its progress, and totalItems
            ' as its total; the progress argument is not used. With totalItems 3, after two
            ' Finished calls, ReportProgress(0, 1) sends (3, 3).
            parentProgress.ReportProgress(total + currentItemIndex, totalItems, text)
        End Sub

        Public ReadOnly Property IsCanceled() As Boolean Implements IProgressReport.IsCanceled
            Get
                ' With no parent it reports canceled, so loops that poll it stop at once.
                If parentProgress Is Nothing Then Return True
                Return parentProgress.IsCanceled
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Shared by all workers of one batch. Cancel is the stop signal for their loops, and Exception
    ''' and Reason keep the last failure. Workers add to NumberOfItemsProcessed with Interlocked,
    ''' and the processor reads it for progress.
    ''' </summary>
    Friend Class AddPdfBatchWorkerToken
        Public Cancel As Boolean = False
        Public Reason As String = Nothing
        Public Exception As Exception = Nothing
        Public NumberOfItemsProcessed As Integer

        ''' <summary>
        ''' Ensures only one retry dialog is open at a time. The answer given is stored for threads
        ''' that were waiting.
        ''' </summary>
        Private dialogShowLock As New Object
        Private errorRetryDialogLastResult As Boolean = True

        ''' <summary>
        ''' Returns True to retry the failed upload and False to skip the document. Choosing cancel
        ''' sets Cancel and records the exception, so every worker stops.
        ''' </summary>
        Public Function ShowUploadErrorRetryDialog(mainMessage As String, subMessage As String, detail As String, ex As Exception) As Boolean
            Dim answer As Boolean = False

            ' TryEnter with no timeout fails at once if another thread holds the lock. That thread
            ' must be showing the dialog.
            If Not Monitor.TryEnter(dialogShowLock) Then
                'another thread is already showing the dialog. wait for that to complete and take over its decission
                While Not Monitor.TryEnter(dialogShowLock, 100)
                    ' While waiting, a cancel from any source ends the wait without reusing an
                    ' answer.
                    If Me.Cancel Then Return False
                End While
                ' The lock is released at once; this thread only needed to know that the dialog
                ' had closed.
                Monitor.Exit(dialogShowLock)
                If Me.Cancel Then Return False
                ' Reuses the answer of the dialog just closed, so one error on many workers asks
                ' the user once. Before any dialog has run the stored answer is True.
                answer = errorRetryDialogLastResult
            Else
                Try
                    LogInfo("clEBriefSpooler.ShowUploadErrorRetryDialog", mainMessage, subMessage)
                    ' Three buttons: retry, skip, cancel all. The dialog closes after 30000 ms
                    ' with VerifyQuestion, which counts as a retry.
                    Dim aktion = ShowInfo(Nothing, _T("Brief-Spooler", Nothing), mainMessage, subMessage, detail, {_T("Erneut versuchen", Nothing), _T("Dieses Dokument überspringen", Nothing), _T("Sendevorgang komplett abbrechen", Nothing)}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, 30000, enTaskAnswers.VerifyQuestion)
                    LogInfo("clEBriefSpooler.ShowUploadErrorRetryDialog", "Answer=" & aktion.ToString & " (1000=retry,1500=autoretry, 2000=ignore, 3000=abbrechen", Nothing)
                    Select Case aktion
                        ' A retry answer and a timeout both mean "try again".
                        Case enTaskAnswers.RetryQuestion, enTaskAnswers.VerifyQuestion
                            answer = True
                        Case enTaskAnswers.DontSendQuestion
                            answer = False
                        ' The answer stays False, so the failed document is not retried, and
                        ' Cancel then stops every worker loop.
                        Case enTaskAnswers.CancelQuestion
                            Cancel = True
                            Exception = ex
                            Reason = "Abgebrochen"
                        Case Else
                            ' An unexpected answer rethrows the upload exception, so the calling
                            ' retry loop ends with it.
                            Throw ex
                    End Select
                    ' Saved while the lock is still held, so waiting threads read it only after it
                    ' is written.
                    errorRetryDialogLastResult = answer
                Finally
                    Monitor.Exit(dialogShowLock)
                End Try
            End If
            Return answer
        End Function
    End Class

    ''' <summary>
    ''' One upload thread. It takes entries from the shared queue, sends them through its own
    ''' provider instance, and on stop commits or rolls back that instance's job.
    ''' </summary>
    Public Class AddPdfBatchWorker
        Private CancelationToken As AddPdfBatchWorkerToken
        Private Queue As Queue(Of clSpool)
        Private Thread As Thread

        Friend isBusy As Boolean = False
        Friend isRunning As Boolean = False

        ''' <summary>
        ''' The thread starts inside the constructor, so the worker begins polling the queue at
        ''' once. Str adds a leading space, so index 1 gives the name "Upload Worker # 1".
        ''' </summary>
        Friend Sub New(idx As Integer, CancelationToken As AddPdfBatchWorkerToken, oQueue As Queue(Of clSpool))
            Me.Queue = oQueue
            Me.CancelationToken = CancelationToken
            Me.Thread = New Thread(AddressOf Me.DoWork)
            Me.Thread.Name = "Upload Worker #" & Str(idx)
            Me.Thread.Priority = ThreadPriority.BelowNormal
            Me.Thread.SetApartmentState(ApartmentState.STA)
            Me.Thread.Start()
        End Sub

        ''' <summary>
        ''' Sends one entry outside the worker threads with a new provider and token. The entry is
        ''' committed unless the token was canceled, and any exception leads to RollBack.
        ''' </summary>
        Friend Shared Sub ProcessSingleItemImmediately(oSpoolEntry As clSpool, printImmediately As Boolean)
            ' The new status is saved before sending starts, so the entry is already marked as in
            ' progress.
            oSpoolEntry.JobStatus = "103 - Lokale Warteschlange Sofortdruck"
            oSpoolEntry.Save()
            ' ImmediatelyPrint must be set before BeginAdd so the provider can use it for the
            ' whole job.
            Dim eBriefProvider = CreateInstance()
            Try
                eBriefProvider.ImmediatelyPrint = printImmediately
                eBriefProvider.BeginAdd(Nothing)
                Dim CancelationToken As New AddPdfBatchWorkerToken
                AddPdfBatchWorker.ProcessSpoolEntry(CancelationToken, eBriefProvider, oSpoolEntry)
                If (Not CancelationToken.Cancel) Then
                    eBriefProvider.Commit()
                Else
                    LogError("eBrief AddPdfBatchWorker ProcessSingleItemImmediately", "calling Rollback because CancelationToken.Canel was true. CancelationToken.Reason = " & CancelationToken.Reason, Nothing)
                    eBriefProvider.RollBack()
                End If
            Catch ex As Exception
                LogException("eBrief AddPdfBatchWorker ProcessSingleItemImmediately", ex)
                eBriefProvider.RollBack()
            End Try
        End Sub

        ''' <summary>
        ''' Runs until Cancel is set, or until an exception escapes processing. An empty queue does
        ''' not end the loop; the processor ends it by setting Cancel.
        ''' </summary>
        Friend Sub DoWork()
            isRunning = True
            Dim SpoolCountProcessed As Integer = 0

            Try
                Dim EBriefProvider As clEBriefBase = Nothing
                Do While Not CancelationToken.Cancel
                    Dim oSpoolEntry As clSpool = Nothing
                    Try
                        ' The processor locks the same Queue object while it checks the busy
                        ' flags. isBusy is therefore set within the same lock as the dequeue, and
                        ' an entry is never dequeued without being marked busy.
                        Monitor.Enter(Queue)
                        If (Queue.Count > 0) Then
                            oSpoolEntry = Queue.Dequeue
                            isBusy = True
                        End If
                    Catch ex As Exception
                        SilentlyIgnoreException(ex)
                    Finally
                        Monitor.Exit(Queue)
                    End Try
                    ' An empty queue makes the thread poll again after 100 ms instead of leaving.
                    If oSpoolEntry Is Nothing Then
                        Thread.Sleep(100)
                    Else
                        Try
                            ' The provider is created for the first entry this worker takes, and
                            ' BeginAdd uses that entry's ZusatzID for the whole job. A worker that
                            ' never gets an entry has no provider to commit.
                            If EBriefProvider Is Nothing Then
                                EBriefProvider = CreateInstance()
                                EBriefProvider.BeginAdd(oSpoolEntry.ZusatzID)
                            End If

                            ' ProcessSpoolEntry handles upload errors itself. Only failures
                            ' outside it, such as in CreateInstance or BeginAdd, reach the Catch
                            ' below.
                            ProcessSpoolEntry(CancelationToken, EBriefProvider, oSpoolEntry)

                            SpoolCountProcessed += 1
                        Catch ex As Exception
                            ' Setting the count to zero makes the end of the method roll the job
                            ' back, even if earlier entries were added.
                            SpoolCountProcessed = 0
                            CancelationToken.Reason = ex.Message
                            CancelationToken.Exception = ex
                            Exit Do
                        Finally
                            isBusy = False
                        End Try
                    End If
                Loop

                ' Locking the shared token makes workers commit or roll back one after another,
                ' never in parallel. The commit happens even when the loop ended because Cancel
                ' was set.
                SyncLock CancelationToken
                    If EBriefProvider IsNot Nothing Then
                        If SpoolCountProcessed > 0 Then
                            EBriefProvider.Commit()
                        Else
                            EBriefProvider.RollBack()
                        End If
                    End If
                End SyncLock

            Finally
                isRunning = False
            End Try
        End Sub
        ''' <summary>
        ''' Adds one entry, retrying as the dialog answers, until it succeeds, is skipped or
        ''' everything is canceled. A missing file counts as neither success nor error:
        ''' EnsureSpooledFileExists has already shown a message, and the entry is left out.
        ''' </summary>
        Private Shared Sub ProcessSpoolEntry(CancelationToken As AddPdfBatchWorkerToken, threadInstance As clEBriefBase, spooledFile As clSpool)
            Dim repeatUpload As Boolean = False
            Do
                repeatUpload = False
                Try
                    If Not CancelationToken.Cancel AndAlso EnsureSpooledFileExists(spooledFile) Then
                        threadInstance.InternalAddPdfFromSpoolEntry(spooledFile)
                        ' Interlocked is needed because every worker adds to the same counter.
                        Threading.Interlocked.Increment(CancelationToken.NumberOfItemsProcessed)
                    End If
                Catch ex As Exception
                    repeatUpload = CancelationToken.ShowUploadErrorRetryDialog(_TF("Fehler beim hochladen. Batch ID {0} Datei: {1}", spooledFile.BatchID, spooledFile.DocumentPath), ex.Message, ex.ToString, ex)
                End Try
            Loop While repeatUpload AndAlso Not CancelationToken.Cancel
        End Sub
    End Class

    ''' <summary>
    ''' Runs one batch. It fills the queue, starts a number of workers that depends on the provider
    ''' type and the batch size, polls them on the UI thread, and stops them.
    ''' </summary>
    Friend Class clEBriefBatchProcessor
        Private Workers() As AddPdfBatchWorker
        Private Queue As New Queue(Of clSpool)
        Private CancelationToken As AddPdfBatchWorkerToken

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each start makes a new token, so a stop signal from an earlier batch does not carry
        ''' over.
        ''' </summary>
        Public Sub StartWorkers(nNumberOfWorkers As Integer)
            CancelationToken = New AddPdfBatchWorkerToken
            CancelationToken.NumberOfItemsProcessed = 0
            Array.Resize(Workers, nNumberOfWorkers)
            For i As Integer = 0 To nNumberOfWorkers - 1
                Workers(i) = New AddPdfBatchWorker(i, CancelationToken, Queue)
            Next
        End Sub

        ''' <summary>
        ''' Three waits that share one two-minute deadline: until the queue is empty, until no
        ''' worker is busy, and until every worker has left its loop. Once the deadline passes, each
        ''' remaining wait runs at most one more pass.
        ''' </summary>
        Private Sub WaitForBusyWorkers()
            Try
#Region "Wait for busy workers hard timeout if hard stop"
                Dim waitUntil = Now.AddMinutes(2)
                While Queue IsNot Nothing AndAlso Queue.Count > 0 AndAlso Now < waitUntil
                    If CancelationToken.Cancel Then
                        Exit While
                    Else
                        Thread.Sleep(100)
                    End If
                End While

                ' Busy flags are read under the queue lock, which DoWork also holds while it
                ' dequeues and sets isBusy, so an entry just taken is seen as busy.
                Dim isWorkerStillBusy As Boolean = False
                Do
                    If CancelationToken.Cancel Then
                        Exit Do
                    End If
                    isWorkerStillBusy = False
                    SyncLock Queue
                        For Each w In Workers
                            If w.isBusy Then isWorkerStillBusy = True
                        Next
                    End SyncLock
                    If isWorkerStillBusy Then
                        Thread.Sleep(10)
                    End If
                Loop While isWorkerStillBusy AndAlso Now < waitUntil

                ' Setting Cancel here is the normal stop signal. It makes each worker leave its
                ' loop and commit what it sent.
                CancelationToken.Cancel = True
                Do
                    isWorkerStillBusy = False
                    SyncLock Queue
                        For Each w In Workers
                            If w.isRunning Then isWorkerStillBusy = True
                        Next
                    End SyncLock
                    If isWorkerStillBusy Then
                        Thread.Sleep(10)
                    End If
                Loop While isWorkerStillBusy AndAlso Now < waitUntil
#End Region
            Catch ex As Exception
                LogException("clEBriefBatchProcessor.WaitForBusyWorkers", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clearing the queue first means no worker takes a new entry while the stop is in
        ''' progress.
        ''' </summary>
        Public Sub StopWorkers()
            Queue.Clear()
            CancelationToken.Cancel = True
            WaitForBusyWorkers()
        End Sub

        Public Sub ProcessBatch(spooledFiles As List(Of clSpool), progressReportTarget As IProgressReport)
            Queue.Clear()
            For Each s In spooledFiles
                Queue.Enqueue(s)
            Next
            ' The upload-thread setting is limited to at least 1.
            Dim NumberOfWorkers = Math.Max(1, Settings.DBProps.EBriefMaxUploadThreads.Value)
            ' These two provider types always run one worker, so each batch goes into a single
            ' provider job.
            If TypeOf clEBriefBase.Instance Is clEBriefBCDruckerei Then
                NumberOfWorkers = 1
            ElseIf TypeOf clEBriefBase.Instance Is clEBriefDatevPrint Then
                NumberOfWorkers = 1
            Else
                ' About one worker per five files, capped by the setting. With 23 files and a
                ' setting of 8, CInt(4.6) gives 5 workers; with 3 files CInt(0.6) gives 1.
                NumberOfWorkers = Math.Max(1, Math.Min(NumberOfWorkers, CInt(Queue.Count / 5)))
            End If
            StartWorkers(Max(1, NumberOfWorkers))
            Do
                ' DoEvents keeps the UI responsive while this loop runs on the UI thread and polls
                ' every 200 ms.
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(200)
                If (progressReportTarget IsNot Nothing) Then
                    progressReportTarget.ReportProgress(CancelationToken.NumberOfItemsProcessed, spooledFiles.Count, _TF("Dokument {0} von {1}", CancelationToken.NumberOfItemsProcessed, spooledFiles.Count))
                    ' A cancel from the progress target is passed to the token, which stops every
                    ' worker loop.
                    If progressReportTarget.IsCanceled AndAlso Not CancelationToken.Cancel Then CancelationToken.Cancel = True
                End If
                Dim NumberOfRunningWorkers As Integer = 0
                For i As Integer = 0 To NumberOfWorkers - 1
                    If Workers(i).isRunning Then NumberOfRunningWorkers += 1
                Next
                ' If every worker has stopped, for example after an exception, the stored
                ' exception is shown and the loop ends; nothing is left to wait for.
                If NumberOfRunningWorkers = 0 Then
                    If CancelationToken.Exception IsNot Nothing Then
                        ShowError(CancelationToken.Exception, _T("Fehler beim hochladen der Dokumente"), True)
                    End If
                    CancelationToken.Cancel = True
                    Exit Do
                End If
            Loop While Queue.Count > 0 AndAlso Not CancelationToken.Cancel
            ' The loop can end as soon as the last entry is dequeued, while workers are still
            ' sending. WaitForBusyWorkers lets them finish and commit before StopWorkers runs.
            WaitForBusyWorkers()
            StopWorkers()
        End Sub

    End Class

    ''' <summary>
    ''' Called by Dispose, and by Commit or RollBack after they fail.
    ''' </summary>
    Public MustOverride Sub InternalCleanup() 'Commit/Rollback without Exceptions

#Region "instance"
    ''' <summary>
    ''' Read by providers to decide whether to print at once. ProcessSingleItemImmediately sets it
    ''' before BeginAdd.
    ''' </summary>
    Public Property ImmediatelyPrint As Boolean = False
#End Region

#Region "ePost Helpers"
    ''' <summary>
    ''' Each suffix starts with a space, so only a whole trailing word matches. "Beispiel GmbH"
    ''' matches, and "BeispielGmbH" does not.
    ''' </summary>
    Private Shared ReadOnly arrFirmenRechtsformen As String() = {" e.K.", " GbR", " OHG", " KG", " GmbH", " UG", " AG", " eG", " GesbR", " FlexKapG", " FlexCo", " StGes", " Gen", " Kommandit-AG", " Genossenschaft", " Verein", " srl", " snc", " sas"}
    Private Shared ReadOnly arrTitel As String() = {"Dr.", "Doktor", "Dipl-Ing", "Ing", "Professor", "Prof."}
    Private Shared ReadOnly arrAlleAnreden As String() = {"Herr", "Frau", "Firma", "Eheleute", "Divers"}
    Private Shared ReadOnly arrPersonenAnreden As String() = {"Herr", "Frau", "Eheleute", "Divers"}
    ''' <summary>
    ''' Besides salutations, this list holds the usual care-of prefixes. They are stripped from the
    ''' first name line when no salutation has been found yet.
    ''' </summary>
    Private Shared ReadOnly arrPersonenAnredenMitCo As String() = {"Herr", "Frau", "Firma", "z.H.", "z. H.", "z.H ", "z. H ", "c/o", "c / o"}

    ''' <summary>
    ''' Caches the upper-cased country code and the name found for it, including empty results, so
    ''' each code is looked up once. The SyncLock in TranslateLandToISO3166_1 guards access.
    ''' </summary>
    Private Shared gmCC2Iso3166 As New Dictionary(Of String, String)

    ''' <summary>
    ''' Builds recipient data from the address fields. When the deviating-address flag is set and
    ''' the address text is not empty, the result comes from parsing that text, and a parse failure
    ''' throws.
    ''' </summary>
    Friend Shared Function GetLetterRecipientFromAddress(oAddress As clAddress) As clLetterRecipientAddress
        Dim countryName = TranslateLandToISO3166_1(oAddress.Land)

        Dim addressData As New mimevel.ePostApi.LetterRecipient(oAddress.Anrede, oAddress.Titel, oAddress.Vorname, oAddress.Nachname, oAddress.Firma, MakeText(oAddress.GetField("B0849", Nothing)), oAddress.Strasse, oAddress.PLZ, oAddress.Wohnort, countryName)

        Dim letterRecipientAddress = New clLetterRecipientAddress() With {
            .strZip = oAddress.PLZ,
            .strCity = oAddress.Wohnort,
            .strCountry = TranslateLandToISO3166_1(oAddress.Land)
        }

        ' With a deviating address text, the label lines are the text itself minus its trailing
        ' country and zip/city lines. Zip, city and country come from the parsed result.
        If oAddress.AbwAdressfeld AndAlso mdTools.IsNotEmpty(oAddress.Adressfeld) Then
            Dim adress = clEBriefBase.ParseAdressfeld(oAddress.Adressfeld, oAddress.Land)
            If adress IsNot Nothing Then
                addressData = adress

                Dim lines As List(Of String) = oAddress.Adressfeld.Trim().Split(vbCrLf).ToList()
                ' The last line is dropped only when it matches the parsed recipient's country
                ' value, ignoring case, and after that the zip/city line is always dropped.
                ' "Beispiel AG / Hauptstr. 1 / 12345 Ort / DEUTSCHLAND" gives the label lines
                ' "Beispiel AG" and "Hauptstr. 1".
                If lines.Last.Trim.EqualsCI(addressData.countryISO3166_1) Then
                    lines.RemoveAt(lines.Count - 1)
                End If
                lines.RemoveAt(lines.Count - 1)
                letterRecipientAddress.addressLabelLines = lines.ToArray

                letterRecipientAddress.strZip = addressData.zipCode
                letterRecipientAddress.strCity = addressData.city
                letterRecipientAddress.strCountryISO3166_1 = addressData.countryISO3166_1

            Else
                ' ParseAdressfeld returns Nothing instead of throwing. The failure becomes an
                ' exception here so the letter is not sent with wrong address data.
                Throw New mimevel.common.Exceptions.MimevelException("Could not parse deviating address" & oAddress.Adressfeld)
            End If
        Else
            letterRecipientAddress.addressLabelLines = addressData.GetAddressLines()
            letterRecipientAddress.strZip = addressData.zipCode
            letterRecipientAddress.strCity = addressData.city
            letterRecipientAddress.strCountryISO3166_1 = addressData.countryISO3166_1
        End If

        Return letterRecipientAddress
    End Function

    ''' <summary>
    ''' Matches four or five digits, one space, then the city. "12345 Ort" gives zip "12345" and
    ''' city "Ort", and "1010 Ort" matches as well.
    ''' </summary>
    Private Shared smRegexZipAndCityEurope As New Regex("^\s*([0-9]{4,5}) (.*)") 'Deutschland PLZ & Wohnort
    ''' <summary>
    ''' Parses a free-text address block from the bottom up: optional country line, zip and city,
    ''' street, then name or company with an optional extra line. Only DE, AT, CH and IT are parsed.
    ''' Any failure is logged and gives Nothing.
    ''' </summary>
    Public Shared Function ParseAdressfeld(adressfeld As String, strCountryCC2 As String) As mimevel.ePostApi.LetterRecipient
        Try
            Dim strSalutation As String = ""
            Dim strFirstName As String = Nothing
            Dim strLastName As String = Nothing
            Dim strCompany As String = ""
            Dim strFunction As String = Nothing


            ' CRLF becomes LF, and each line is trimmed, so mixed line endings and indentation do
            ' not affect the matching.
            Dim lines As List(Of String) = adressfeld.Replace(vbCrLf, vbLf).Trim().Split(vbLf).Select(Function(x) x.Trim).ToList()

            Dim strCountry = lines.Last.ToUpper

            Dim strCountryCC2Code As String = Nothing
            Select Case strCountry
                Case "GERMANY", "DEUTSCHLAND"
                    strCountryCC2Code = "DE"
                Case "AUSTRIA", "ÖSTERREICH"
                    strCountryCC2Code = "AT"
                Case "SWITZERLAND", "SCHWEIZ"
                    strCountryCC2Code = "CH"
                Case Else

                    ' A last line that looks like "zip city" is treated as having no country line.
                    ' Only other text is looked up as a country name.
                    If (Not smRegexZipAndCityEurope.IsMatch(strCountry)) Then 'Is the last Adressfeld line not in the format 'Zipcode City' (europe)? Then Match it against a list of iso countries
                        Using odb = clDataBlockPool.Acquire("clEBriefEPost.FindISO3166_1Country")
                            strCountryCC2Code = MakeText(odb.DataBlock.GetDom("08000", enDOMFunction.DOMFirst, $"08801,{strCountry}|08800,{lines.Last.ToUpper}", Nothing, Nothing, False))
                        End Using
                    End If
            End Select
            ' A country found in the text overrides the passed code, with a warning if they
            ' differ. The country line is removed, so the zip/city line is now last.
            If mdTools.IsNotEmpty(strCountryCC2Code) Then
                If mdTools.IsNotEmpty(strCountryCC2) AndAlso Not strCountryCC2 = strCountryCC2Code Then
                    mdTracer.TraceWarn($"übergebene CC {strCountryCC2} weicht von Anschriftsfeld {strCountryCC2Code} ab. Benutzte Wert aus Anschriftsfeld {strCountryCC2Code}")
                End If
                strCountryCC2 = strCountryCC2Code.ToUpper
                lines.RemoveAt(lines.Count - 1)
            End If

            Dim strStreet As String, strZip As String, strCity As String

            Select Case strCountryCC2.ToUpper
                Case "DE", "AT", "CH", "IT"


                    ' Only the last remaining line is tested for zip and city. If it does not
                    ' match, an exception is thrown, which the outer Catch turns into Nothing.
                    Dim zipCityMatch = smRegexZipAndCityEurope.Matches(lines(lines.Count - 1)).Cast(Of Text.RegularExpressions.Match).LastOrDefault
                    If zipCityMatch IsNot Nothing Then
                        strZip = zipCityMatch.Groups(1).Value
                        strCity = zipCityMatch.Groups(2).Value
                        lines.RemoveAt(lines.Count - 1)
                    Else
                        Throw New mimevel.common.Exceptions.MimevelException("Can't parse zip and city from Address field line " & lines.Last)
                    End If

                    ' The street is taken to be the line just above zip and city.
                    strStreet = lines.Last()
                    lines.Remove(strStreet)
                    ' The first remaining line decides the salutation. A legal-form suffix means
                    ' company. A bare salutation is removed as its own line. A leading salutation
                    ' word is split off. A salutation at the start of the second line marks a
                    ' company with a contact line, and that contact line is dropped.
                    Dim lineWithType = lines(0).Trim
                    If lineWithType.EndsWithAnyOf(arrFirmenRechtsformen) Then
                        strSalutation = "Firma"
                        strCompany = lineWithType
                    ElseIf lineWithType.IsAnyOfCI(arrAlleAnreden) Then
                        strSalutation = lineWithType
                        lines.RemoveAt(0)
                    ElseIf lineWithType.StartsWithAnyOf(arrAlleAnreden) Then
                        Dim arr = lineWithType.Split(" "c, 2)
                        strSalutation = arr(0)
                        lines(0) = String.Join(" ", arr, 1, arr.Length - 1)
                    ElseIf lines.Count > 1 AndAlso lines(1).StartsWithAnyOfCI(arrPersonenAnreden) Then
                        strSalutation = "Firma"
                        lines.RemoveAt(1)
                    End If

                    ' With no salutation yet, a leading "Herr", "Frau" or care-of word is split
                    ' off. Only a real salutation is kept, and a care-of prefix is dropped.
                    If mdTools.IsEmpty(strSalutation) AndAlso lines(0).StartsWithAnyOfCI(arrPersonenAnredenMitCo) Then
                        Dim arr = lines(0).Split(" "c, 2)
                        strSalutation = arr(0)
                        If Not strSalutation.IsAnyOfCI(arrAlleAnreden) Then strSalutation = Nothing
                        lines(0) = arr(1)
                    End If

                    ' For a person, the last word is the last name and the rest the first name.
                    ' "Herr A B" gives first name "A" and last name "B".
                    If strSalutation.EqualsCI("Firma") Then
                        If mdTools.IsEmpty(strCompany) Then
                            strCompany = lines(0)
                        End If
                    Else
                        Dim arr = lines(0).Split(" "c)
                        strLastName = arr.Last
                        strFirstName = String.Join(" ", arr, 0, arr.Length - 1)
                    End If
                    lines.RemoveAt(0)
                    ' Only one more line is kept, as the function or extra line. Any further lines
                    ' are dropped.
                    If lines.Count > 0 Then
                        strFunction = String.Join(vbCrLf, {lines(0)})
                    End If

                Case Else
                    Throw New mimevel.common.Exceptions.MimevelException($"Can't parse deviating address field for country {strCountryCC2}. Supported countries are currently GERMANY, AUSTRIA, SWITZERLAND and ITALY")
            End Select

            ' The country code becomes the upper-case name that the recipient data expects.
            Dim strCountryISO3166_1 = TranslateLandToISO3166_1(strCountryCC2)

            Dim letterRecipientData = New mimevel.ePostApi.LetterRecipient(strSalutation, "", strFirstName, strLastName, strCompany, strFunction, strStreet, strZip, strCity, strCountryISO3166_1)
            Return letterRecipientData

        Catch ex As Exception
            mdLogger.LogException("clEPostHelperImpl.ParseAddressfield", $"Adressfeld: {adressfeld}", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Four codes are mapped directly. Any other code is looked up once, cached and returned in
    ''' upper case. Codes are upper-cased first, so "de" and "DE" give the same result.
    ''' </summary>
    Friend Shared Function TranslateLandToISO3166_1(land As String) As String
        Dim iso3166 As String
        '' convert "land" from DataTable LD.CC1 to full name (used in csv letter import)
        Select Case land.ToUpper
            Case "DE"
                iso3166 = "DEUTSCHLAND"
            Case "IT"
                iso3166 = "ITALIEN"
            Case "CH"
                iso3166 = "SCHWEIZ"
            Case "AT"
                iso3166 = "ÖSTERREICH"
            Case Else
                SyncLock gmCC2Iso3166
                    Dim coutryName As String = ""
                    ' The lookup runs inside the SyncLock, so two threads asking for the same new
                    ' code do not both add it; a second Add for the same key would throw.
                    If Not gmCC2Iso3166.TryGetValue(land.ToUpper, coutryName) Then
                        Using oWrapper = clDataBlockPool.Acquire("clEBriefEPost.TranslateLandToISO3166_1")
                            coutryName = mdTypes.MakeText(oWrapper.DataBlock.GetDom("08801", enDOMFunction.DOMFirst, $"08000,{land.ToUpper}", Nothing, Nothing, False))
                        End Using
                        If mdTools.IsEmpty(coutryName) Then
                            mdTracer.TraceWarn("Kein Ländername in Tabelle LD gefunden für " & land)
                        End If
                        ' An empty result is cached too. An unknown code is warned about once and
                        ' gives an empty string from then on.
                        gmCC2Iso3166.Add(land.ToUpper(), coutryName)
                    End If
                    Return coutryName.ToUpper
                End SyncLock
        End Select
        Return iso3166
    End Function

#End Region


    ''' <summary>
    ''' Holds address data for providers: label lines without the zip/city and country lines, plus
    ''' zip, city and country in separate fields.
    ''' </summary>
    Friend Class clLetterRecipientAddress

        Friend addressLabelLines As String()
        Friend strZip As String
        Friend strCity As String
        Friend strCountry As String 'For Datev Interface to LetterFile
        Friend strCountryISO3166_1 As String
        Friend strStreetWithHouseNumber As String

        Public Sub New()

        End Sub
    End Class

End Class
