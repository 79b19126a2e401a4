' Holds three groups of helpers. The first is a base for ePost letter providers: it releases or
' cancels a batch through a helper, then walks each spool document of the batch through a subclass
' hook. The second is a family of ELMA managers: they build clElmaKiStAM clients from an account
' configuration, merge downloaded responses with XML files already in the inbox folder, and move
' processed files to subfolders. The third is an exchange rate manager: it caches rates per
' source, date and currency pair and asks the user for missing ones. It also fills the datafeed
' table day by day with computed or event-supplied rates, saving them in one bulk write.
Imports eAgentur.ClientInfo
Imports System.Threading
Imports mimevel.common.types
Imports mimevel.common.Exceptions
Imports System.Collections.Concurrent
Imports Newtonsoft.Json

''' <summary>Shared base class for the ePost based letter provider implementations.</summary>
Public MustInherit Class clEBriefEPostAndBcCommonBase
    Inherits eAgentur.clEBriefCommonBase

    ''' <summary>
    ''' Error batch ID for failed documents, created on the first failure and then reused, so every
    ''' failure on this instance lands in the same error batch, even across later SubmitBatch calls.
    ''' </summary>
    Private mstrErrorGuid As String = Nothing
    ''' <summary>
    ''' One logger shared by all instances of every provider subclass.
    ''' </summary>
    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefEPostAndBcCommonBase", Microsoft.Extensions.Logging.LogLevel.Information)

    ''' <summary>
    ''' Requires the upload privilege and lets the helper release the whole batch to print if it
    ''' supports that. It then saves each spool document and hands it to OnSubmitBatchSendLetter. A
    ''' document that fails is moved into the error batch instead of aborting the loop.
    ''' </summary>
    Protected Friend Overrides Sub SubmitBatch(ByVal oDataBlock As clDataBlock, ByVal strBatchID As String, ByVal oProgress As clProgressCallback)
        BeginRequirePrivilege(enEBriefProviderPrivilege.Upload)
        logger.Debug("SubmitBatch batchid/processID=" & strBatchID.ToString)
        Dim oHelper As IEBriefCommonHelper = GetEBriefHelperInstanceByBatchId(strBatchID)
        ' Helpers that do not implement IEBriefBatchReleaseHelper skip the batch-level release,
        ' but their documents are still processed below.
        If TypeOf oHelper Is IEBriefBatchReleaseHelper Then
            CType(oHelper, IEBriefBatchReleaseHelper).BatchReleaseToPrint(strBatchID)
        End If
        Me.DoForBatch(Me.GetSpoolEntryTypeName(), strBatchID, oProgress,
        Sub(ByVal oDataBlock1 As clDataBlock, ByVal document As clSpool)
            Try
                ' The document is saved before the subclass hook sends it, and an exception from
                ' either call is handled by the Catch below.
                document.Save()
                OnSubmitBatchSendLetter(oHelper, strBatchID, document)
            Catch ex As Exception
                ' GUID format "N" gives 32 hex digits without hyphens, so the ID reads "ERROR_"
                ' followed by those digits.
                If mstrErrorGuid Is Nothing Then
                    mstrErrorGuid = "ERROR_" & Guid.NewGuid.ToString("N")
                End If
                ' Every failing document creates and saves another batch spool entry under the
                ' same error ID, marked with status 500.
                Dim oSpool As clSpool = eAgentur.clEBriefCommonBase.CreateBatchSpoolEntry(oDataBlock1, GetBatchProviderName(), mstrErrorGuid, Me.mstrMassActionRunID)
                oSpool.JobStatus = "500 - Fehler: Fehler bei der Freigabe"
                oSpool.Save()

                ' Re-pointing BatchID moves the document out of the original batch. Its status
                ' carries the exception text, e.g. "500 - Fehler: " plus ex.Message.
                document.BatchID = mstrErrorGuid
                document.JobStatus = "500 - Fehler: " & ex.Message
                document.Save()
            End Try
        End Sub
        )
        EndRequirePrivilege(enEBriefProviderPrivilege.Upload)
    End Sub

    ''' <summary>
    ''' Mirrors SubmitBatch under the delete privilege. The helper cancels the batch, each matching
    ''' document is cancelled through OnCancelBatchCancelLetter using its JobID, and finally the
    ''' batch spool entry is marked "600 - Gelöscht".
    ''' </summary>
    Protected Friend Overrides Sub CancelBatch(ByVal oDataBlock As clDataBlock, ByVal strBatchID As String, ByVal oProgress As clProgressCallback)
        BeginRequirePrivilege(enEBriefProviderPrivilege.Delete)
        logger.Debug("CancelBatch processID=" & strBatchID.ToString)
        Dim oHelper As IEBriefCommonHelper = GetEBriefHelperInstanceByBatchId(strBatchID)
        If TypeOf oHelper Is IEBriefBatchReleaseHelper Then
            CType(oHelper, IEBriefBatchReleaseHelper).BatchCancel(strBatchID)
        End If
        Me.DoForBatch(Me.GetSpoolEntryTypeName(), strBatchID, oProgress,
                Sub(ByVal oDataBlock1 As clDataBlock, ByVal document As clSpool)
                    Try
                        ' Only documents whose BatchID still equals the requested ID are cancelled
                        ' and saved; any other entry is left as it is.
                        If document.BatchID = strBatchID.ToString() Then
                            OnCancelBatchCancelLetter(oHelper, strBatchID, document.JobID, document)
                            document.Save()
                        End If
                    Catch ex As Exception
                        ' Exceptions are logged and swallowed per document, so one failing letter
                        ' does not stop the cancellation of the rest.
                        LogException("clEbriefCommonBase.DoForBatch", ex)
                    End Try
                End Sub
        )
        EndRequirePrivilege(enEBriefProviderPrivilege.Delete)

        'if batch is not found skip procedures
        Dim oBatchSpool As clSpool = GetSpoolerBatchEntryByBatchId(oDataBlock, strBatchID)
        ' The batch entry status is set after all documents and outside the privilege bracket. A
        ' missing entry only produces an error dialog, no exception.
        If oBatchSpool IsNot Nothing Then
            oBatchSpool.JobStatus = "600 - Gelöscht"
            oBatchSpool.Save(oDataBlock)
        Else
            ShowError(_TF("CancelBatch: Batch Entry with BatchId={0} not found", strBatchID))
        End If
    End Sub

    ''' <summary>
    ''' Called once per spool document inside SubmitBatch's Try. An exception thrown here moves that
    ''' document into the error batch.
    ''' </summary>
    Protected MustOverride Sub OnSubmitBatchSendLetter(ByVal oHelper As IEBriefCommonHelper, ByVal strBatchID As String, ByVal oDocumentSpoolEntry As clSpool)
    ''' <summary>
    ''' Called only for documents of the requested batch, with the document's JobID as documentID.
    ''' The document is saved right after this returns.
    ''' </summary>
    Protected MustOverride Sub OnCancelBatchCancelLetter(ByVal oHelper As IEBriefCommonHelper, ByVal strBatchID As String, ByVal documentID As String, ByVal oDocumentSpoolEntry As clSpool)
End Class

''' <summary>
''' Base for ELMA report managers. Subclasses supply Verfahren, which selects inbox files and is
''' passed to DownloadResponses, and CreateRequestId, which supplies the default batch ID of the
''' client.
''' </summary>
Public MustInherit Class clElmaManager
    Private mstrRequestingCompanyAccountId As String = Nothing
    Public DataBlock As clDataBlock
    Public ReadOnly Property RequestingCompanyAccountId As String
        Get
            Return mstrRequestingCompanyAccountId
        End Get
    End Property

    ''' <summary>
    ''' These relative folders are appended to the export path by plain string concatenation, so the
    ''' trailing backslash is what lets a file name follow directly.
    ''' </summary>
    Friend Const cstrSentRequestsPath As String = "Sent\"
    Friend Const cstrInboxPath As String = "Inbox\"
    Friend Const cstrProcessedPath As String = "Inbox\Processed\"
    Friend Const cstrErrorsPath As String = "Inbox\Errors\"


    Public MustOverride Property Verfahren As String 'z.B. cs, fc, fs oder dc
    Public MustOverride Function CreateRequestId() As String 'z.B. in FS die eindeutige Id

    Public Sub New(oDataBlock As clDataBlock, strRequestingCompanyAccountId As String)
        ' TraceInfo is set through the type name, so each new manager overwrites one shared
        ' callback that forwards to mdTracer.
        Meldewesen.clELMA.TraceInfo = Sub(strFunction, arg1, arg2)
                                          mdTracer.Trace(strFunction, arg1, arg2)
                                      End Sub
        DataBlock = oDataBlock
        mstrRequestingCompanyAccountId = strRequestingCompanyAccountId
    End Sub

    Public Shared Function GetInboxPath() As String
        ' No separator is inserted. If FixedPathValue is "C:\Exp\", the result is "C:\Exp\Inbox\".
        Return Settings.DBProps.ExportPath.FixedPathValue & "" & cstrInboxPath
    End Function
    Public Shared Function GetOutboxPath() As String
        Return Settings.DBProps.ExportPath.FixedPathValue & "" & cstrSentRequestsPath
    End Function
    ''' <summary>
    ''' Downloads responses into the inbox, then adds matching XML files already lying there. A
    ''' debug flag additionally lets the user pick one file by dialog.
    ''' </summary>
    Public Function FetchElma5Responses(riIssuer As clRowIdentifier, Optional lstTransmissions As List(Of String) = Nothing) As List(Of Meldewesen.clElmaKiStAM.clContentsWithName)
        ' A null issuer is allowed and passed on to GetConfiguration unchanged; a given issuer
        ' must have TableID "2A" or an exception is thrown.
        If riIssuer IsNot Nothing AndAlso riIssuer.TableID <> "2A" Then
            Throw New MimevelException("wrong table id")
        End If

        Dim oKistamDLConfiguration As clKiStAMManager.clElmaAccountConfiguration =
            clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(riIssuer) 'für Steuerberaternr, Zulassungs-Nr. und Account ID. ist abstammend vom module: Kirchensteuer
        ' No requesting account is passed, so the client uses the configuration's own
        ' Zulassungsnummer and name, and the batch ID comes from CreateRequestId.
        Dim elmaObj As Meldewesen.clElmaKiStAM = CreateElmaKiSTAMObject(oKistamDLConfiguration, Nothing)
        Dim strSourceDir As String = GetInboxPath()

        ' The inbox folder is created only when the archive storage is a real filesystem.
        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then EnsureDirExists(strSourceDir)
        Dim lstResults As List(Of Meldewesen.clElmaKiStAM.clContentsWithName) = Nothing
        lstResults = elmaObj.DownloadResponses(Me.Verfahren, strSourceDir, clArchiveStorage.DefaultStorage.IsRealFilesystem, lstTransmissions)
        ' A null download result becomes an empty list, so the merge below can always add to it.
        If lstResults Is Nothing Then lstResults = New List(Of Meldewesen.clElmaKiStAM.clContentsWithName)
        For Each strPath In System.IO.Directory.GetFiles(GetInboxPath, "*.xml")
            Dim strFileName As String = System.IO.Path.GetFileName(strPath)
            ' For KISTA any name containing "_KISTA" matches. Otherwise the name must start with
            ' "m5_" plus the lower-cased code, e.g. "m5_cs" for Verfahren "cs"; the comparison is
            ' case-sensitive.
            If Verfahren = "KISTA" Then
                If Not strFileName.Contains("_KISTA") Then Continue For
            Else
                If Not strFileName.StartsWith("m5_" & Verfahren.ToLower) Then Continue For
            End If
            ' Duplicates are detected by file name only, so a downloaded response that also exists
            ' on disk is not added twice.
            If lstResults.Any(Function(x) System.IO.Path.GetFileName(x.FileName) = strFileName) Then Continue For
            lstResults.Add(New Meldewesen.clElmaKiStAM.clContentsWithName With {
                    .FileName = strFileName,
                    .Contents = System.IO.File.ReadAllText(strPath),
                    .FilePath = strPath
            })
        Next
        ' Off unless the debug flag is set, since the default is False.
        If IsDebugFlagTrue("ELMA_REPORTING_OPEN_RESPONSE_FROM_FILESYSTEM", False) Then
            Dim oDialog As New clCommonDialog
            Dim strPath As String = ""
            ' The dialog opens in the inbox folder. The chosen file is appended without the
            ' duplicate check used above.
            If oDialog.VBGetOpenFileName(strPath, "", True, False, False, False, "XML (*.xml)|*.xml", 1, strSourceDir, "", Nothing) Then
                If System.IO.File.Exists(strPath) Then
                    lstResults.Add(New Meldewesen.clElmaKiStAM.clContentsWithName With {
                    .FileName = System.IO.Path.GetFileName(strPath),
                    .Contents = System.IO.File.ReadAllText(strPath),
                    .FilePath = strPath
                })
                End If
            End If
        End If
        Return lstResults
    End Function

    ''' <summary>
    ''' strBatchID is ByRef: when Nothing it is filled from CreateRequestId and the caller receives
    ''' that ID. A non-null account overrides Zulassungsnummer and Zulassungsname; every other value
    ''' comes from the configuration.
    ''' </summary>
    Public Function CreateElmaKiSTAMObject(oKistamDLConfiguration As clKiStAMManager.clElmaAccountConfiguration,
           oAccount As clKiStAMManager.clKiStAMRequestingCompany,
           Optional ByRef strBatchID As String = Nothing) As Meldewesen.clElmaKiStAM
        If strBatchID Is Nothing Then
            strBatchID = CreateRequestId()
        End If
        Return New Meldewesen.clElmaKiStAM(oKistamDLConfiguration.KiStAvDL_AccountID,
                                    oKistamDLConfiguration.KiStAvDL_BZStNr,
                                    oKistamDLConfiguration.KiStAvDL_Zulassungsnummer,
                                    oKistamDLConfiguration.KiStAvDL_Zulassungsname,
                                    oKistamDLConfiguration.KiStAvDL_CertPemFileBytes, oKistamDLConfiguration.GetDecryptedPemFilePassword,
                                    oKistamDLConfiguration.KiStAvDL_Elma5UseElsterLogin,
                                    If(oAccount IsNot Nothing, oAccount.KiStAZulassungsnummer, oKistamDLConfiguration.KiStAvDL_Zulassungsnummer),
                                    If(oAccount IsNot Nothing, oAccount.KiStAZulassungsname, oKistamDLConfiguration.KiStAvDL_Zulassungsname),
                                    strBatchID,
                                    oKistamDLConfiguration.KiStAvDL_UseTestSystem,
                                    clKiStAMManager.GetSock5Config)
    End Function

    Friend Shared Sub EnsureDirExists(strPath As String)
        If Not System.IO.Directory.Exists(strPath) Then
            IO.Directory.CreateDirectory(strPath)
        End If
    End Sub
    ''' <summary>
    ''' Moves a file, and for an XML file also its sibling CSV, to the export path plus
    ''' subfolderName. Missing files and files outside the inbox are ignored without a message.
    ''' </summary>
    Friend Sub MoveProcessedFileAway(strFile As String, subfolderName As String)
        If Not System.IO.File.Exists(strFile) Then Exit Sub
        If Not strFile.StartsWith(GetInboxPath) Then Return 'am häufigsten dc, der ungefragt kommt
        ' subfolderName is appended directly, so it must end with a backslash; with
        ' cstrProcessedPath the target is export path plus "Inbox\Processed\".
        Dim strProcessedDir As String = Settings.DBProps.ExportPath.FixedPathValue & "" & subfolderName
        EnsureDirExists(strProcessedDir)
        Try
            'Also auch die CSV daneben verschieben
            System.IO.File.Move(strFile, strProcessedDir & System.IO.Path.GetFileName(strFile))
            ' EqualsCI makes the extension check case-insensitive, so for "a.XML" the file "a.csv"
            ' next to it is moved as well.
            If System.IO.Path.GetExtension(strFile).EqualsCI(".xml") Then
                Dim strCsv As String = System.IO.Path.ChangeExtension(strFile, ".csv")
                If System.IO.File.Exists(strCsv) Then
                    System.IO.File.Move(strCsv, strProcessedDir & System.IO.Path.GetFileName(strCsv))
                End If
            End If

        Catch ex As Exception
            ' On failure a marker file at the original path plus ".SkipMe" records the exception
            ' text, and an error dialog is shown.
            System.IO.File.WriteAllText(strFile & ".SkipMe", _TF("Die verarbeitete Datei konnte nicht verschoben werden: {0}", ex.ToString))
            ShowKiStError(_TF("Die Datei " & strFile & " konnte nicht nach {0} verschoben werden", strProcessedDir), ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Blank details are replaced by the message itself, so the dialog always has a details text.
    ''' </summary>
    Friend Sub ShowKiStError(strErrorMessage As String, Optional strDetails As String = "")
        If String.IsNullOrWhiteSpace(strDetails) Then strDetails = strErrorMessage
        ShowError(Nothing, _T("Kirchensteuer-Modul", Nothing), strErrorMessage, strDetails, Nothing)
    End Sub

End Class

''' <summary>
''' This subclass and the three below differ only in their Verfahren code, which selects inbox files
''' starting with "m5_" plus that code. All four return the fixed request ID "dummy".
''' </summary>
Public Class clElmaCRSManager
    Inherits clElmaManager
    Sub New(oDataBlock As clDataBlock, strRequestingCompanyAccountId As String)
        MyBase.New(oDataBlock, strRequestingCompanyAccountId)
    End Sub
    Public Overrides Property Verfahren As String = "cs"
    Public Overrides Function CreateRequestId() As String
        Return "dummy"
    End Function
End Class
''' <summary>
''' Verfahren "fc" selects inbox files beginning with "m5_fc".
''' </summary>
Public Class clElmaFATCAManager
    Inherits clElmaManager

    Sub New(oDataBlock As clDataBlock, strRequestingCompanyAccountId As String)
        MyBase.New(oDataBlock, strRequestingCompanyAccountId)
    End Sub
    Public Overrides Property Verfahren As String = "fc"
    Public Overrides Function CreateRequestId() As String
        Return "dummy"
    End Function
End Class

''' <summary>
''' Verfahren "fs" selects inbox files beginning with "m5_fs".
''' </summary>
Public Class clElmaFSAKManager
    Inherits clElmaManager

    Sub New(oDataBlock As clDataBlock, strRequestingCompanyAccountId As String)
        MyBase.New(oDataBlock, strRequestingCompanyAccountId)
    End Sub
    Public Overrides Property Verfahren As String = "fs"
    Public Overrides Function CreateRequestId() As String
        Return "dummy"
    End Function
End Class
''' <summary>
''' Verfahren "dc" selects inbox files beginning with "m5_dc".
''' </summary>
Public Class clElmaDAC6Manager
    Inherits clElmaManager

    Sub New(oDataBlock As clDataBlock, strRequestingCompanyAccountId As String)
        MyBase.New(oDataBlock, strRequestingCompanyAccountId)
    End Sub
    Public Overrides Property Verfahren As String = "dc"
    Public Overrides Function CreateRequestId() As String
        Return "dummy"
    End Function
End Class

''' <summary>
''' Looks up exchange rates with a per-instance cache. Parent is the owner window for the dialog
''' that lets the user add a missing rate.
''' </summary>
Public Class clExchangeRateManager

    Public Parent As mdGlobals.clFormWrapper
    Public DataBlock As eAgentur.clDataBlock

    ''' <summary>
    ''' Keyed by source, date text, currency and target currency joined with underscores.
    ''' </summary>
    Public Cache As New Dictionary(Of String, eAgentur.clExchangeRate)

    Public Sub New(oDatablock As clDataBlock, frmParent As mdGlobals.clFormWrapper)
        Parent = frmParent
        DataBlock = oDatablock
    End Sub

    ''' <summary>
    ''' Liefert den Wechselkurs aus der Datenbank.
    ''' Bei fehlendem Wechselkurs wird angeboten einen Wechselkurs einzutragen.
    ''' </summary>
    <Obsolete("Use GetRate without Owner Parameter instead")>
    Public Function GetRate(ByVal strOwner As String, ByVal strTargetCurrency As String, ByVal dExchangeDate As Date) As eAgentur.clExchangeRate
        ' The owner's accounting mandator supplies both the rate source and the base currency.
        Dim oFonds As New clFonds(DataBlock, strOwner)
        Return GetRate(dExchangeDate, oFonds.AccountingMandator.ExchangeRateSource, oFonds.AccountingMandator.Currency, strTargetCurrency)
    End Function

    ''' <summary>
    ''' Liefert den Wechselkurs aus der Datenbank.
    ''' Bei fehlendem Wechselkurs wird angeboten einen Wechselkurs einzutragen.
    ''' </summary>
    Public Function GetRate(ByVal dExchangeDate As Date, ByVal strExchangeRateSource As String, ByVal strCurrency As String, ByVal strTargetCurrency As String) As eAgentur.clExchangeRate
        ' Without a progress callback, a missing rate is always requested through the AddRate
        ' dialog on the main thread.
        Return GetRate(Nothing, dExchangeDate, strExchangeRateSource, strCurrency, strTargetCurrency)
    End Function

    ''' <summary>
    ''' Liefert den Wechselkurs aus der Datenbank.
    ''' Bei fehlendem Wechselkurs wird angeboten einen Wechselkurs einzutragen.
    ''' </summary>
    Public Function GetRate(oProgress As clProgressCallback, ByVal dExchangeDate As Date, ByVal strExchangeRateSource As String, ByVal strCurrency As String, ByVal strTargetCurrency As String) As eAgentur.clExchangeRate
        ' Date.ToString uses the current culture and includes the time part, giving keys like
        ' "ECB_<date text>_EUR_USD".
        Dim strCacheKey As String = strExchangeRateSource & "_" & dExchangeDate.ToString & "_" & strCurrency & "_" & strTargetCurrency

        If Not Cache.ContainsKey(strCacheKey) Then
            Dim oRate As eAgentur.clExchangeRate = eAgentur.clExchangeRate.GetExchangeRate(DataBlock, dExchangeDate, strExchangeRateSource, strCurrency, strTargetCurrency, 0)

            If oRate Is Nothing Then
                ' With a Nothing progress the null-conditional yields Nothing, which If treats as
                ' False, so the main-thread dialog branch runs.
                If oProgress?.HasUserActionHandler() Then
                    Dim oAddInteraction As New clAddExchangeRateInteraction(oProgress, New clRowIdentifier(strCurrency, eAgentur.xtbl.CU.Table))
                    oAddInteraction.Run()
                    oRate = oAddInteraction.ExchangeRate
                Else

                    Dim OnResult As Boolean = False
                    ' The dialog runs on the main thread while this thread polls OnResult every
                    ' 100 ms until the delegate has finished.
                    InvokeInMainThread(
                    Sub()
                        oRate = eAgentur.clExchangeRate.AddRate(DataBlock, Parent, dExchangeDate, strExchangeRateSource, strCurrency, strTargetCurrency)
                        OnResult = True
                    End Sub, True)
                    While Not OnResult
                        Thread.Sleep(100)
                    End While
                End If

                ' A cancelled or unusable entry (no currency, or a rate of zero or less) returns
                ' Nothing and caches nothing, so the next call asks again.
                If oRate Is Nothing OrElse String.IsNullOrEmpty(oRate.Currency) OrElse oRate.Rate <= 0 Then Return Nothing
                Cache(strCacheKey) = oRate
                strCacheKey = strExchangeRateSource & "_" & oRate.DateValid.ToString & "_" & strCurrency & "_" & strTargetCurrency
            End If

            ' Rates found in the database pass the same check; an invalid one returns Nothing and
            ' is not cached.
            If oRate Is Nothing OrElse String.IsNullOrEmpty(oRate.Currency) OrElse oRate.Rate <= 0 Then Return Nothing
            Cache(strCacheKey) = oRate
        End If
        Return Cache(strCacheKey)
    End Function

    ''' <summary>
    ''' Akualisiert die Wechselkurse aller Fonds für den Zeitraum und hält einen Infodialog vor
    ''' </summary>
    Public Shared Function UpdateRatesGlobal(DataBlock As clDataBlock, oProgress As clProgressCallback,
                                             strOwner As String, dStart As Date, dEnde As Date, Optional bShowInfo As Boolean = True) As Integer
        ' With bShowInfo, an info dialog appears when the owner's accounting mandator has no
        ' currency, and the saved count is reported afterwards.
        If bShowInfo Then
            Dim oFonds As New clFonds(DataBlock, strOwner)
            If IsEmpty(oFonds.AccountingMandator.Currency) Then
                ShowInfo(_TF("Beim Produkt {0} ist keine Wechselkursquelle hinterlegt.", oFonds.Owner), Nothing)
            End If
        End If
        Dim nResultCount As Integer = UpdateRates(DataBlock, oProgress, strOwner, dStart, dEnde)
        If bShowInfo Then
            ShowInfo(_T("Wechselkurse", Nothing), _T("Es wurden ", Nothing) & nResultCount & _T(" Wechselkurse gespeichert.", Nothing))
        End If
        Return nResultCount
    End Function

    ''' <summary>
    ''' Updatet einzelne Wechselkurse aus dem DataFeed.
    ''' </summary>
    ''' <param name="strCurrency">Die Währung, für die der Kurs heruntergeladen werden soll</param>
    ''' <param name="strTargetCurrency">Die Währung, in der die Währungsangabe strCurrency ausgedrückt werden soll.</param>
    ''' <param name="strSource">ECB für die Kurse der Europäischen Zentralbank, MAN für manuell eingegebene Kurse,
    ''' sonst eine eigene Quelle</param>
    Public Shared Function UpdateRatesDataFeed(Datablock As clDataBlock, oProgress As clProgressCallback,
                                        dStart As Date, dEnde As Date, strCurrency As String, strTargetCurrency As String, Optional bShowInfo As Boolean = True,
                                        Optional strSource As String = "ECB") As Integer
        ' Updates a single currency pair for one source, defaulting to "ECB".
        Dim nResultCount As Integer = UpdateRatesDataFeedInternal(Datablock, oProgress, dStart, dEnde, strCurrency, strTargetCurrency, strSource)
        If bShowInfo Then
            ShowInfo(_T("Wechselkurse", Nothing), _T("Es wurden ", Nothing) & nResultCount & _T(" Wechselkurse gespeichert.", Nothing))
        End If
        Return nResultCount
    End Function

    ''' <summary>
    ''' Akualisiert die Wechselkurse aller Fonds für den Zeitraum ohne Infodialog
    ''' </summary>
    <Obsolete("Use UpdateRatesGlobal with bShowInfo parameter instead")>
    Public Shared Function UpdateRatesGlobalNoResponse(DataBlock As clDataBlock, oProgress As clProgressCallback,
                                             strOwner As String, dStart As Date, dEnde As Date) As Integer
        Return UpdateRatesGlobal(DataBlock, oProgress, strOwner, dStart, dEnde, False)
    End Function


    ''' <summary>
    ''' Akualisiert die Wechselkurse aller Fonds für den Zeitraum und gibt die Anzahl der gespeicherten Kurse zurück
    ''' </summary>
    Private Shared Function UpdateRates(DataBlock As clDataBlock, oProgress As clProgressCallback,
                                        strOwner As String, dStart As Date, dEnde As Date) As Integer
        ' Runs only when the accounting mandator has both a rate source and a currency. Each other
        ' currency of the product is fed with the mandator currency as base, and the counts are
        ' summed.
        Dim oFonds As New clFonds(DataBlock, strOwner)
        Dim nResultCount As Integer = 0

        If IsNotEmpty(oFonds.AccountingMandator.ExchangeRateSource) AndAlso IsNotEmpty(oFonds.AccountingMandator.Currency) Then
            Dim strCurrencies As List(Of String) = oFonds.GetCurrencies(DataBlock)
            ' The base currency is removed so no base-to-base pair is generated.
            If strCurrencies.Contains(oFonds.AccountingMandator.Currency) Then strCurrencies.Remove(oFonds.AccountingMandator.Currency)
            If strCurrencies IsNot Nothing Then
                For Each strCurrency In strCurrencies
                    nResultCount += UpdateRatesDataFeedInternal(DataBlock, oProgress, dStart, dEnde, oFonds.AccountingMandator.Currency, MakeText(strCurrency), oFonds.AccountingMandator.ExchangeRateSource)
                Next
            End If
        End If
        Return nResultCount
    End Function


    ''' <summary>
    ''' Updatet die Wechselkurse eines Währungspaares für den Zeitraum und gibt die Anzahl der gespeicherten Kurse zurück
    ''' </summary>
    ''' <param name="strSource">ECB für die Kurse der Europäischen Zentralbank, MAN für manuell eingegebene Kurse,
    ''' sonst eine eigene Quelle</param>
    Private Shared Function UpdateRatesDataFeedInternal(DataBlock As clDataBlock, oProgress As clProgressCallback,
                                                       dStart As Date, dEnde As Date,
                                                       strCurrency As String, strFWCurrency As String, strSource As String) As Integer
        ' Clamps the period and loads the rows already stored for this pair and source. It then
        ' walks day by day, queuing a new row for each missing day, and writes them all in one
        ' bulk save; the return value is the number of queued rows.
        Dim nResultCount As Integer = 0

        ' Start dates before January 4, 1999 are raised to that date.
        If dStart < #1/4/1999# Then dStart = #1/4/1999#
        ' An empty end date (Date.MinValue) or one from today on becomes today from 15:00 and
        ' yesterday before that. A run at 14:30 ends yesterday; a run at 15:05 ends today.
        If dEnde = Nothing OrElse dEnde.Date >= Today Then
            dEnde = If(Now.Hour >= 15, Today, Today.AddDays(-1))
        End If

        Dim dd As Date = dStart

        Dim oDFBulk As New clRowObjectsBulk

        ' Keys join the units with "_" and append the yyyyMMdd date without a separator, e.g.
        ' "EUR_USD" plus the date digits. The lookup in the loop must build keys the same way.
        Dim already_present As New Dictionary(Of String, Decimal)
        ' Single quotes in the values are doubled, and the date bounds are compared as yyyyMMdd
        ' strings; only rows of this source are read.
        Using tblRaten As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery($"SELECT *
FROM Agentur_DF_Datafeed
WHERE DF_Unit = '{Replace(strCurrency, "'", "''")}' AND DF_Unit2 = '{Replace(strFWCurrency, "'", "''")}' And DF_Date BETWEEN '{dStart.ToString("yyyyMMdd")}' AND '{dEnde.ToString("yyyyMMdd")}' AND DF_Source = '{Replace(strSource, "'", "''")}'", True, Nothing, -1)
            For Each dr As DataRow In tblRaten.Rows
                already_present(MakeText(dr("DF_Unit")) & "_" & MakeText(dr("DF_Unit2")) & MakeDate(dr("DF_Date"), Nothing).ToString("yyyyMMdd")) = MakeDecimal(dr("DF_Value"), Nothing)
            Next
        End Using

        ' The loop adds one step per day, which is days plus one steps because both ends are
        ' included. The bulk save at the end gets a sub-progress starting from the position
        ' reached.
        If oProgress IsNot Nothing Then oProgress.ProgressMax = (dEnde - dd).Days * 2

        While dd <= dEnde
            If oProgress IsNot Nothing Then oProgress.IncrementQuick(1)
            ' Cancelling stops the walk, but rows already queued are still saved at the end.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit While

            If already_present.ContainsKey(strCurrency & "_" & strFWCurrency & dd.ToString("yyyyMMdd")) Then
                dd = dd.AddDays(1)
                Continue While
            End If

            Dim nExRate As Double
            ' ECB and "ProductWK|" sources are computed from the reference rates, "MAN" days are
            ' skipped and not counted, and any other source is asked through the exchange rate
            ' event.
            If strSource = "ECB" OrElse strSource.StartsWith("ProductWK|") Then
                nExRate = CDbl(GetCalcRate(dd, strCurrency, strFWCurrency))
            ElseIf strSource = "MAN" Then
                dd = dd.AddDays(1)
                Continue While
            Else
                '************************************************
                '* Hier müssen die eigenen Quellen ausgewertet werden.
                '************************************************
                Dim oX As New mdBaseScripts.clExchangeRateArgs(strSource, strCurrency, strFWCurrency, dd)
                mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, eAgentur.clDataChangeEventMgr.enAction.enExchangeRateManagerGetRate, New Object() {oX})
                ' The event handler is expected to fill oX.Rate. A rate left at 0 makes
                ' GetNewRowForExchangeRate fall back to the computed rate.
                nExRate = oX.Rate
            End If

            ' SaveBulk only queues the row; nothing reaches the database until the bulk save after
            ' the loop.
            GetNewRowForExchangeRate(dd, strCurrency, strFWCurrency, strSource, nExRate).SaveBulk(oDFBulk)
            nResultCount += 1
            dd = dd.AddDays(1)

        End While
        oDFBulk.Save(DataBlock, Nothing, If(oProgress Is Nothing, Nothing, oProgress.SubProgress(oProgress.Progress, "")), False, Nothing)
        Return nResultCount
    End Function

    ''' <summary>
    ''' Builds a new datafeed row ready for adding, under the table's default owner. It holds the
    ''' date (H2803), currency (H2801), target currency (H2805), source (H2804), rate (H2802) and a
    ''' description (H2800).
    ''' </summary>
    Public Shared Function GetNewRowForExchangeRate(ByVal dDate As Date, ByVal strCurrency As String, strFWCurrency As String, strSource As String, Optional nExRate As Double = 0) As clRowData
        Dim oRD As New clRowData(eAgentur.xtbl.DF.Table)
        oRD.Status = clRowData.enRowStatus.enPreparedForAdding
        oRD.Owner = eAgentur.xtbl.DF.Table.GetDefaultOwner()
        oRD.SetFieldData("H2803", dDate, False)
        oRD.SetFieldData("H2801", strCurrency, False)
        oRD.SetFieldData("H2805", strFWCurrency, False)
        oRD.SetFieldData("H2804", strSource, False)
        ' A rate of 0 means "not supplied" and is replaced by GetCalcRate for that day and pair.
        oRD.SetFieldData("H2802", If(nExRate <> 0, nExRate, CDbl(GetCalcRate(dDate, strCurrency, strFWCurrency))), False)
        ' The description uses the current culture's short date format.
        oRD.SetFieldData("H2800", String.Format("Wechselkurs {0} {1} {2}", strCurrency, strFWCurrency, dDate.ToShortDateString()), False)

        Return oRD
    End Function

    ''' <summary>
    ''' Berechnet den Wechselkurs aus den Kursen beider Währungen zur Bezugswährung
    ''' </summary>
    Private Shared Function GetCalcRate(dDate As Date, strCurrency As String, strFWCurrency As String) As Decimal
        ' Both rates are against one common reference currency, and the result is the target rate
        ' divided by the base rate, rounded commercially to 6 decimals. With 1.2 and 0.8 this
        ' gives 1.5. A zero base rate makes the Decimal division throw DivideByZeroException.
        Dim nFWRate As Decimal = eAgentur.clExchangeRatesList.GetRates(dDate, strFWCurrency)
        Dim nRate As Decimal = eAgentur.clExchangeRatesList.GetRates(dDate, strCurrency)

        Return RoundKfmDec(nFWRate / nRate, 6)
    End Function

End Class
