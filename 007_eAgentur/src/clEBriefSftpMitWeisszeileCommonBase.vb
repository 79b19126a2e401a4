' Connects the e-letter provider layer to a print shop that is reached over SFTP. Each letter PDF
' gets an instruction line (Weisszeile) drawn on its first page and is uploaded into the inbox,
' while a stop file holds the batch back until it is released. The outer abstract class moves
' spool-entry status on submit and cancel, and polls the outbox for result CSVs, matching their
' rows back to spool entries through the C5+ document ID. The nested helper owns the SFTP client:
' BeginBatch opens it and keeps it until Dispose, and ExecuteWithSFTPConnection opens a
' short-lived client when none is held. SFTPDruckConfig builds connection data from the account
' string, the password and the XML additional settings.
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports eAgentur.Net.BankTools
Imports eAgentur.Net.Tools
Imports eAgentur.Batch
Imports System.IO
Imports System.Text
Imports mimevel.common.Exceptions

Partial Public MustInherit Class clEBriefSftpMitWeisszeileCommonBase
    Inherits clEBriefEPostAndBcCommonBase

    ''' <summary>
    ''' Remote folder used instead of the inbox when the configuration is in test mode; GetSFTPInbox
    ''' chooses between this constant and the next.
    ''' </summary>
    Private Const gmSFTPTestBoxMimevel As String = "/Testbox"
    Private Const gmSFTPInboxMimevel As String = "/InboxXP"
    ''' <summary>
    ''' Default folder polled for result CSVs; a helper can point elsewhere by overriding
    ''' GetOutboxFolderPath.
    ''' </summary>
    Private Const gmSFTPOutboxMimevel As String = "/OutboxXP"
    ''' <summary>
    ''' One status window per instance, reused by ShowExtendedSettingsDialog until it has been
    ''' disposed.
    ''' </summary>
    Private frmStatusDialog As frmEBriefStatusDialog = Nothing

    ''' <summary>
    ''' Earliest time the outbox may be polled again. It starts at construction time, so the first
    ''' UpdateProcessStatus call always polls, and each completed poll moves it 10 seconds ahead.
    ''' </summary>
    Protected mbResultCSVsValidUntil As Date = Date.Now

    Protected MustOverride Function GetBatchIDsPrefix() As String
    Protected MustOverride Function GetDefaultSftpServerHost() As String

    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefSftpMitWeisszeile", Microsoft.Extensions.Logging.LogLevel.Information)
    Private Shared errorShown As Boolean = False

    Public Shared ReadOnly Property AdditionalSettings As clSFTPDruckAdditionalSettings
        Get
            ' A new object is parsed from the stored XML on each access, so changes to it are
            ' persisted only through its own Save.
            Return New clSFTPDruckAdditionalSettings(mdGlobals.Settings.DBProps.EBriefProviderAdditionalSettings.Value)
        End Get
    End Property

    Friend Overrides Function IsValidBatchId(batchId As String) As Boolean
        ' Any non-empty ID is accepted; no further format check is made here.
        Return Not String.IsNullOrEmpty(batchId)
    End Function

    Default Public Overrides ReadOnly Property Supports(feature As clEBriefBase.Feature) As Boolean
        Get
            Return MyBase.Supports(feature)
        End Get
    End Property

    ''' <summary>
    ''' The three balance members are not available for this provider and throw
    ''' NotSupportedException.
    ''' </summary>
    Public Overrides Function BalanceAccounts() As Dictionary(Of String, String)
        Throw New NotSupportedException()
    End Function

    Public Overrides Function BalanceAdd(accountName As String, euro As Decimal, verwendungszweck As String) As String
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetBalance(accountName As String) As Decimal
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub ShowExtendedSettingsDialog()
        ' A closed modeless form is disposed and can't be shown again, so it is recreated in that
        ' case.
        If frmStatusDialog Is Nothing OrElse frmStatusDialog.IsDisposed Then
            frmStatusDialog = New frmEBriefStatusDialog()
        End If
        ' An open window is brought forward instead of opening a second one.
        If frmStatusDialog.Visible Then
            frmStatusDialog.BringToFront()
        Else
            frmStatusDialog.Show()
        End If
    End Sub

    Protected Overrides Sub UpdateProcessStatusText(processId As String, strAccountAndPassword As String, ByRef processStatusText As String)
        ' The lease supplies a data block for this one refresh and returns it to the pool when the
        ' Using block ends.
        Using oLease As clDataBlockPool.Lease = clDataBlockPool.Acquire("clSftpMitWeisszeileCommonBase.UpdateProcessStatusText ParseResponse")
            UpdateProcessStatus(oLease.DataBlock, processId, processStatusText)
        End Using
    End Sub

    Public Sub DownloadAndUpdateProcessStatus(oDataBlock As clDataBlock)
        ' With no process ID, result files are still applied to letter spool entries, but no batch
        ' entry is switched to the final status and the status text stays Nothing.
        Dim strStatusText As String = Nothing
        UpdateProcessStatus(oDataBlock, Nothing, strStatusText)
    End Sub

    Friend Sub UpdateProcessStatus(oDataBlock As clDataBlock, processId As String, ByRef processStatusText As String)
        ' Throttle: a call within 10 seconds of the last completed poll returns at once and leaves
        ' processStatusText unchanged.
        If Date.Now >= mbResultCSVsValidUntil Then
            ' Raw file text keyed by full remote path; each file is parsed into rows separately
            ' below.
            Dim oCsvFiles As Dictionary(Of String, String) = UploadHelper.DownloadAndParseOutboxResultCsvs()
            For Each strSftpFilePath As String In oCsvFiles.Keys
                Dim strCsv As String = oCsvFiles(strSftpFilePath)
                If Not String.IsNullOrEmpty(strCsv) Then
                    Dim oResponses As List(Of clSFTPDruckResponse) = UploadHelper.ParseOutboxResultCsv(strCsv)
                    If oResponses.Count > 0 Then
                        Dim oBatchIDs As New List(Of String)
                        For Each oResponse As clSFTPDruckResponse In oResponses
                            ' Only IDs carrying the C5+ prefix that BuildWeisszeile writes are
                            ' matched to spool entries; any other ID is logged and skipped.
                            If oResponse.DocumentId.StartsWith("C5+") Then
                                ' Strips the three-character prefix, e.g. "C5+4711" gives spool ID
                                ' "4711".
                                Dim strSpoolID As String = oResponse.DocumentId.Substring(3)
                                Dim oSpoolEntry As clSpool = clBaseSpooler.GetSpoolerEntryById(Of clSpool)(oDataBlock, strSpoolID)
                                If oSpoolEntry Is Nothing Then
                                    ' Throwing here leaves this file and every later file
                                    ' unrenamed and the poll time unchanged, so the next call
                                    ' downloads them and applies their rows again, including the
                                    ' rows of this file that were already saved.
                                    Throw New mdGlobals.clLocalizedException("Der Spooleintrag für die in der Antwort angegebene Dokumenten-ID konnte nicht gefunden werden: {0}", New String() {oResponse.DocumentId})
                                End If
                                oSpoolEntry.JobStatus = "900 - Abgerechnet"
                                Dim strVersender As String = oResponse.Versender
                                ' Two short sender codes are replaced by longer names for the
                                ' history line; any other code is written as received.
                                If strVersender = "DP" Then
                                    strVersender = "DeutschePost"
                                End If
                                If strVersender = "PN" Then
                                    strVersender = "ElreMex"
                                End If
                                ' Appends one line per result to the entry's history with envelope
                                ' time, total price, attachment count and sender.
                                oSpoolEntry.History = mdGlobals.JoinNonEmpty(vbCrLf, New String() {oSpoolEntry.History, "Kuvertierzeitpunkt: " & oResponse.PrintDate & " Gesamtpreis:" & oResponse.Gesamtpreis & " Anz.Beilagen:" & oResponse.AnzahlBeilagen & " Versender:" & strVersender})
                                oSpoolEntry.Save()
                                ' Each batch touched by this file is collected once, so the
                                ' completeness check below runs once per batch.
                                If Not oBatchIDs.Contains(oSpoolEntry.BatchID) Then
                                    oBatchIDs.Add(oSpoolEntry.BatchID)
                                End If
                            Else
                                mdLogger.LogError("clEBriefSftp.ParseResponses", $"Unerwartete DocumentID {oResponse.DocumentId} in Antwortdatei", Nothing)
                            End If
                        Next

                        For Each strBatchID As String In oBatchIDs
                            ' The batch's own spool entry, separate from the letter entries that
                            ' the query below lists.
                            Dim oBatchEntry As clSpool = clEBriefBase.Spooler.GetSpoolerEntriesByBatchId(Of clSpool)(oDataBlock, GetBatchProviderName(), strBatchID).FirstOrDefault()
                            If oBatchEntry IsNot Nothing Then
                                Dim strOpenEntries As String = ""
                                ' Lists letter entries of this batch (C5802 equal to the batch ID)
                                ' whose C5804 value sorts below "900 - Abgerechnet". The
                                ' comparison is on text, so "200 - OK, zum Druck freigegeben" and
                                ' "600 - Gelöscht" count as open, while "910 - Auftrag an
                                ' Druckerei übermittelt" does not.
                                For Each oEntry As clSpool In clBaseSpooler.GetSpoolerEntriesEx(Of clSpool)(oDataBlock, New String() {"C5000", "C5999", "C5804"}, New String() {GetSpoolEntryTypeName()},
                                                                                                            Sub(osql As clSQLQuery)
                                                                                                                osql.AddSimpleWhereClause("C5802", strBatchID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                osql.AddSimpleWhereClause("C5804", "900 - Abgerechnet", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_LessThan, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                            End Sub, False)
                                    ' Builds "ID:status" lines for the error message shown below.
                                    strOpenEntries = strOpenEntries & oEntry.ID & ":" & oEntry.JobStatus & vbCrLf
                                Next
                                If IsEmpty(strOpenEntries) Then
                                    ' The batch entry is closed only when it is the process the
                                    ' caller asked about; other batches completed by the same file
                                    ' keep their status until they are queried.
                                    If IsNotEmpty(processId) AndAlso strBatchID = processId Then
                                        oBatchEntry.JobStatus = "900 - Abgerechnet"
                                        processStatusText = "900 - Abgerechnet"
                                        oBatchEntry.Save()
                                    End If
                                Else
                                    ' Shown for each incomplete batch; the file is still renamed
                                    ' below, so its rows are not applied again later.
                                    mdTools.ShowError(mdGlobals._TF("Folgende Datensätze des Batches wurden noch nicht erfolgreich verarbeitet: {0}", strOpenEntries))
                                End If
                            Else
                                mdTools.ShowError(mdGlobals._TF("eBrief-SFTP: Auftragsdatensatz {0} nicht gefunden", strBatchID))
                            End If
                        Next
                    End If
                    ' Renaming the file adds ".mimevel_done", which the outbox listing skips, so
                    ' each result file is processed only once. This also happens when the file has
                    ' no rows.
                    UploadHelper.MarkOutboxResultCsvFinished(strSftpFilePath)
                End If
            Next
            ' Reached only when every file was handled without an exception, which is why a failed
            ' run is retried on the next call.
            mbResultCSVsValidUntil = Date.Now.AddSeconds(10)
        End If
    End Sub

    Protected Overrides ReadOnly Property MaximumDocumentsPerBatch As Integer
        Get
            Return -1
        End Get
    End Property

    Public Overrides Sub InternalAddPdfFromSpoolEntry(spoolerEntry As clSpool)
        ' Checked before the base call, so nothing is added unless the new address model is on.
        If Not mdGlobals.Settings.DBProps.UseNewAddresses.Value Then
            Throw New mdGlobals.clLocalizedException("Der Versand über die EBriefSftp-Api ist nur im neuen Adressmodell möglich")
        End If
        MyBase.InternalAddPdfFromSpoolEntry(spoolerEntry)
    End Sub

    Protected Friend Overrides Sub CancelBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
        MyBase.CancelBatch(oDataBlock, strBatchID, oProgress)
    End Sub

    ''' <summary>
    ''' Only the spool status changes here; the helper's CancelLetter, which deletes the uploaded
    ''' PDF, is not called by this override.
    ''' </summary>
    Protected Overrides Sub OnCancelBatchCancelLetter(oHelper As clEBriefCommonBase.IEBriefCommonHelper, strBatchID As String, documentID As String, oDocumentSpoolEntry As clSpool)
        oDocumentSpoolEntry.JobStatus = "600 - Gelöscht"
    End Sub

    Protected Friend Overrides Sub SubmitBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
        ' The batch entry is marked only after the base submit returns without an exception.
        MyBase.SubmitBatch(oDataBlock, strBatchID, oProgress)
        Dim oBatchEntry As clSpool = GetSpoolerBatchEntryByBatchId(oDataBlock, strBatchID)
        If oBatchEntry IsNot Nothing Then
            AfterSubmitBatch(oDataBlock, oBatchEntry, oProgress)
        Else
            mdTools.ShowError(mdGlobals._TF("CancelBatch: Batch Entry with BatchId= {0} not found", strBatchID))
        End If
    End Sub

    ''' <summary>
    ''' Overridable hook; the default marks the batch entry as handed over to the print shop and
    ''' saves it through the given data block.
    ''' </summary>
    Protected Overridable Sub AfterSubmitBatch(oDataBlock As clDataBlock, oSpoolEntry As clSpool, oProgress As clProgressCallback)
        oSpoolEntry.JobStatus = "910 - Auftrag an Druckerei übermittelt"
        oSpoolEntry.Save(oDataBlock)
    End Sub

    Protected Overrides Sub OnSubmitBatchSendLetter(oHelper As clEBriefCommonBase.IEBriefCommonHelper, strBatchID As String, oDocumentSpoolEntry As clSpool)
        ' The helper's SendLetter shown below is empty, so this step only records the status;
        ' release to printing happens through the stop file.
        oHelper.SendLetter(strBatchID, oDocumentSpoolEntry.JobID)
        oDocumentSpoolEntry.JobStatus = "200 - OK, zum Druck freigegeben"
    End Sub

    Public Overrides Sub OnBatchCommitted(oBatchItem As clSpool)
    End Sub

    Public Overrides Sub OnBatchRolledBack(oBatchItem As clSpool)
    End Sub

    Protected Overrides Sub OnAdditionalPrintDataFromSpoolEntry(additionalParam() As String)
        MyBase.OnAdditionalPrintDataFromSpoolEntry(additionalParam)
        ' additionalParam is a key/value pair: element 0 names the option and element 1 holds its
        ' value. Keys other than these four get no helper call here.
        If additionalParam(0) = "AttachmentIDs" Then
            CType(GetCurrentEBriefHelper(), ISFTPDruckerEBriefHelper).SetAttachments(additionalParam(1))
        ElseIf additionalParam(0) = "Paper" Then
            CType(GetCurrentEBriefHelper(), ISFTPDruckerEBriefHelper).SetPaper(additionalParam(1))
        ElseIf additionalParam(0) = "Envelope" Then
            CType(GetCurrentEBriefHelper(), ISFTPDruckerEBriefHelper).SetEnvelope(additionalParam(1))
        ElseIf additionalParam(0) = "PublishDate" Then
            ' The text is converted with MakeDate; BuildWeisszeile then writes it as the D field.
            CType(GetCurrentEBriefHelper(), ISFTPDruckerEBriefHelper).SetPublishDate(MakeDate(additionalParam(1)))
        End If
    End Sub

    Public Shared ReadOnly Property UploadHelper As ISFTPDruckerEBriefHelper
        Get
            ' Casts the process-wide provider instance, so this works only while the active
            ' provider derives from this class; otherwise the cast throws InvalidCastException.
            Return CType(CType(clEBriefBase.Instance, clEBriefSftpMitWeisszeileCommonBase).GetUploadEBriefHelper(), ISFTPDruckerEBriefHelper)
        End Get
    End Property

    Public Overrides Function GetProviderJobId() As String
        Return GetUploadEBriefHelper().CurrentProcessID.ToString()
    End Function

    Protected Overrides Sub InternalAddSpoolerEntry(spoolerEntry As clSpool)
        ' Copies the uploaded document input ID into JobID before the base call, so later steps
        ' such as OnSubmitBatchSendLetter receive it as the document ID.
        spoolerEntry.JobID = spoolerEntry.uploadedDocumentInputID
        MyBase.InternalAddSpoolerEntry(spoolerEntry)
    End Sub

    ''' <summary>
    ''' SFTP-Verbindung mit Passwort und/oder privatem Schlüssel aus der Konfiguration
    ''' </summary>
    Friend Shared Function CreateSftpClient(config As SFTPDruckConfig) As SftpClient
        ' Login methods are offered in order: key authentication when a key file is configured,
        ' then password when one is set, so both may be tried. The returned client is not yet
        ' connected.
        Dim lstAuth As New List(Of AuthenticationMethod)
        If IsNotEmpty(config.SFTPPrivateKeyFile) Then
            ' The key file is opened with its passphrase only when one is configured.
            Dim oKey = If(IsEmpty(config.SFTPPrivateKeyPassword), New PrivateKeyFile(config.SFTPPrivateKeyFile), New PrivateKeyFile(config.SFTPPrivateKeyFile, config.SFTPPrivateKeyPassword))
            lstAuth.Add(New PrivateKeyAuthenticationMethod(config.SFTPUsername, oKey))
        End If
        If IsNotEmpty(config.SFTPPassword) Then lstAuth.Add(New PasswordAuthenticationMethod(config.SFTPUsername, config.SFTPPassword))
        Return New SftpClient(New ConnectionInfo(config.SFTPServer, config.SFTPUsername, lstAuth.ToArray()))
    End Function

    ''' <summary>
    ''' Prüft die Zugangsdaten durch An- und Abmelden am SFTP-Server; Fehler werden geworfen
    ''' </summary>
    Friend Shared Sub CheckCredentials(config As SFTPDruckConfig)
        ' Using disposes the client even when Connect throws; the exception still propagates, so
        ' the success message appears only after a real login.
        Using oClient = CreateSftpClient(config)
            oClient.Connect()
            oClient.Disconnect()
        End Using
        ShowInfo(_T("Die Anmeldung am SFTP-Server war erfolgreich.", Nothing))
    End Sub

    Friend Function DownloadDocument(strBatchID As String, strLetterID As String) As Byte()
        ' Finds the helper that belongs to the batch and casts it to the SFTP helper to read the
        ' uploaded PDF back.
        Return CType(GetEBriefHelperInstanceByBatchId(strBatchID), clSftpMitWeisszeileDruckereiHelperImpl).DownloadDocument(strBatchID, strLetterID)
    End Function

    Public Function EditMiscSettings(oParent As Form, strConfigIn As String) As String

        ' The dialog receives the current upload helper and the incoming settings text, and
        ' returns edited text in Result.
        Dim frm As New frmBerichtEBriefBCMiscSettings(CType(GetUploadEBriefHelper(), clSftpMitWeisszeileDruckereiHelperImpl), strConfigIn)
        Dim eRes As Windows.Forms.DialogResult = frm.ShowDialog(oParent)

        ' Cancel or closing the dialog returns the input text unchanged.
        If eRes = Windows.Forms.DialogResult.OK Then

            Return frm.Result

        Else

            Return strConfigIn 'Keine Settings geändert

        End If

    End Function

    ''' <summary>
    ''' Adds print-shop options and the outbox result workflow to the common helper.
    ''' UpdateProcessStatus calls DownloadAndParseOutboxResultCsvs, then ParseOutboxResultCsv for
    ''' each file, then MarkOutboxResultCsvFinished for it.
    ''' </summary>
    Public Interface ISFTPDruckerEBriefHelper
        Inherits IDisposable, clEBriefCommonBase.IEBriefCommonHelper, clEBriefCommonBase.IEBriefBatchReleaseHelper

        ''' <summary>
        ''' The setters store values in the helper that BuildWeisszeile reads for each later upload.
        ''' </summary>
        Sub SetAttachments(strAttachmentID As String)
        Sub SetPaper(strAttachmentID As String)
        Sub SetEnvelope(strAttachmentID As String)
        Sub SetPublishDate(dSendDate As Date)
        Function GetAvailableAttachments() As Dictionary(Of String, String)
        Function GetAvailableEnvelopes() As Dictionary(Of String, String)
        Function GetAvailablePapers() As Dictionary(Of String, String)

        ''' <summary>
        ''' Returns raw file contents keyed by remote path; the caller skips empty contents.
        ''' </summary>
        Function DownloadAndParseOutboxResultCsvs() As Dictionary(Of String, String)
        Sub MarkOutboxResultCsvFinished(strSftpFilePath As String)

        Function ParseOutboxResultCsv(strCsv As String) As List(Of clSFTPDruckResponse)
    End Interface

    ''' <summary>
    ''' Spezifische AdditionalSettings für den SFTP DruckerServer
    ''' </summary>
    Public Class clSFTPDruckAdditionalSettings

        Public Property WeisszeileTemplate As String
        Public Property PrivateKeyFile As String
        Public Property PrivateKeyPassword As String

        ''' <summary>
        ''' Empty XML leaves all three properties Nothing. Parse errors are logged and swallowed, so
        ''' properties read before the error keep their values and the rest stay Nothing.
        ''' </summary>
        Public Sub New(strXml As String)
            If IsNotEmpty(strXml) Then

                Try
                    'für backward compatibility erst mal namen ersetzen
                    strXml = strXml.Replace("BCDruckereiMiscSettings", "SFTPDruckMiscSettings")

                    'ACHTUNG Aenderungen im Xml-Schema müssen auch im clEBriefBCCommon gemacht werden!
                    Dim oXml As XDocument = XDocument.Parse(strXml)
                    ' A missing element gives Nothing through the XML axis Value, not an
                    ' exception.
                    WeisszeileTemplate = oXml.<SFTPDruckMiscSettings>.<WeisszeileTemplate>.Value
                    PrivateKeyFile = oXml.<SFTPDruckMiscSettings>.<PrivateKeyFilePath>.Value

                    Dim strPrivateKeyPassword = oXml.<SFTPDruckMiscSettings>.<PrivateKeyFilePassword>.Value
                    ' Values written by ToString carry the "°$:" marker followed by AES-encrypted
                    ' text; an unmarked value is taken as plain text.
                    If IsNotEmpty(strPrivateKeyPassword) AndAlso strPrivateKeyPassword.StartsWith("°$:") Then
                        PrivateKeyPassword = clCryptoAPI.DecryptSavedPasswordAes(strPrivateKeyPassword.Substring("°$:".Length))
                    Else
                        PrivateKeyPassword = strPrivateKeyPassword
                    End If
                Catch ex As Exception
                    mdLogger.LogException("clSFTPDruckereiAdditionalSettings fehler beim xml parsen", strXml, ex)
                End Try

            End If
        End Sub

        Public Overrides Function ToString() As String
            ' Writes the same element names the constructor reads, so ToString and New round-trip;
            ' an empty password is stored as an empty element without the marker.
            Dim oXml As New XDocument(New XDeclaration("1.0", Nothing, Nothing))
            oXml.Add(
                New XElement("SFTPDruckMiscSettings",
                             New XElement("WeisszeileTemplate", WeisszeileTemplate),
                             New XElement("PrivateKeyFilePath", PrivateKeyFile),
                             New XElement("PrivateKeyFilePassword", If(IsNotEmpty(PrivateKeyPassword), "°$:" & clCryptoAPI.EncryptSavedPasswordAes(PrivateKeyPassword), String.Empty))
                             ))

            Return oXml.ToString()
        End Function


        Friend Sub Save()
            ' Overwrites the whole stored additional-settings value with the XML of this object.
            mdGlobals.Settings.DBProps.EBriefProviderAdditionalSettings.Value = ToString()
        End Sub
    End Class

    ''' <summary>
    ''' One row of an outbox result CSV, as filled by ParseOutboxResultCsv.
    ''' </summary>
    Public Class clSFTPDruckResponse
        Public FileName As String
        Public DocumentId As String
        'Versender-Dienstleister DeutschePost/Pin/Dispada...
        Public Versender As String
        Public PrintDate As Date, Gesamtpreis As Double, AnzahlBeilagen As Integer
    End Class


    ''' <summary>
    ''' Connection settings for the print shop; Instance reads them from the stored account,
    ''' password and additional settings, and Save writes them back.
    ''' </summary>
    Friend Class SFTPDruckConfig
        Friend SFTPServer As String
        Public SFTPUsername, SFTPPassword As String
        Public SFTPPrivateKeyFile As String
        Public SFTPPrivateKeyPassword As String
        Friend TestBox As Boolean
        Public WeisszeileTemplate As String

        Friend Shared ReadOnly Property Instance As SFTPDruckConfig
            Get
                Try
                    Dim strAcntName = mdGlobals.Settings.DBProps.EBriefProviderAccount
                    ' With no account stored, a test-mode config without server or credentials is
                    ' returned.
                    If IsEmpty(mdGlobals.Settings.DBProps.EBriefProviderAccount) Then
                        Return New SFTPDruckConfig With {.TestBox = True}
                    End If
                    ' The account format is "user@host;mode": only the text before the first ';'
                    ' is split at '@'. E.g. "u1@h1;live" gives user u1 and server h1, and "u1"
                    ' alone gives the default host.
                    Dim str = mdGlobals.Settings.DBProps.EBriefProviderAccount.Split(";"c)(0).Split("@"c)
                    ' Static local: the object is built on the first call that reaches this line
                    ' and returned unchanged afterwards, so later changes to stored settings don't
                    ' reach it in the same process. Test mode is on unless the account string
                    ' contains ";live".
                    Static conf As New SFTPDruckConfig With {
                .SFTPServer = If(str.Length > 1, str(1), GetDefaultSftpServerHost()),
                .SFTPUsername = str(0),
                .SFTPPassword = mdGlobals.Settings.DBProps.EBriefProviderPassword,
                .TestBox = Not mdGlobals.Settings.DBProps.EBriefProviderAccount.Contains(";live"),
                .SFTPPrivateKeyFile = (New clSFTPDruckAdditionalSettings(mdGlobals.Settings.DBProps.EBriefProviderAdditionalSettings.Value)).PrivateKeyFile,
                .SFTPPrivateKeyPassword = (New clSFTPDruckAdditionalSettings(mdGlobals.Settings.DBProps.EBriefProviderAdditionalSettings.Value)).PrivateKeyPassword,
                .WeisszeileTemplate = (New clSFTPDruckAdditionalSettings(mdGlobals.Settings.DBProps.EBriefProviderAdditionalSettings.Value)).WeisszeileTemplate
            }
                    Return conf
                Catch ex As Exception
                    mdTools.ShowError(ex)
                    ' Any error while reading is shown to the user, and a test-mode config is
                    ' returned instead.
                    Return New SFTPDruckConfig With {.TestBox = True}
                End Try
            End Get
        End Property

        Friend Sub Save()
            ' Writes the account in the format Instance reads, e.g. user u1, no server and TestBox
            ' False give "u1@" plus the default host plus ";live".
            mdGlobals.Settings.DBProps.EBriefProviderAccount = SFTPUsername & "@" & Coalesce(SFTPServer, GetDefaultSftpServerHost()) & If(TestBox, ";test", ";live")
            mdGlobals.Settings.DBProps.EBriefProviderPassword = SFTPPassword
            ' Only these three values are written, because the settings' ToString emits no other
            ' elements.
            Dim oAddtionalSettings = clEBriefSftpMitWeisszeileCommonBase.AdditionalSettings
            oAddtionalSettings.WeisszeileTemplate = WeisszeileTemplate
            oAddtionalSettings.PrivateKeyFile = SFTPPrivateKeyFile
            oAddtionalSettings.PrivateKeyPassword = SFTPPrivateKeyPassword
            oAddtionalSettings.Save()
        End Sub

        Private Shared Function GetDefaultSftpServerHost() As String
            ' Delegates to the active provider, so the default host comes from the concrete
            ' subclass.
            Return CType(clEBriefBase.Instance, clEBriefSftpMitWeisszeileCommonBase).GetDefaultSftpServerHost()
        End Function
    End Class

    Partial Friend Class clSftpMitWeisszeileDruckereiHelperImpl
        Inherits clEBriefCommonBase.clEBriefCommonHelperImpl
        Implements ISFTPDruckerEBriefHelper

        ''' <summary>
        ''' Held from BeginBatch until Dispose; while it is set, ExecuteWithSFTPConnection reuses it
        ''' instead of opening a new client.
        ''' </summary>
        Protected mSftpConnection As SftpClient
        ''' <summary>
        ''' The print options below are set through the setters, stay in effect for every later
        ''' upload of this helper, and are read by BuildWeisszeile.
        ''' </summary>
        Protected mbPrintColor As Boolean = False
        Protected mbPrintDuplex As Boolean = False
        Protected mbPrintNow As Boolean = False
        Protected mstrKostenstelle As String = Nothing
        Protected mstrAttachments As String = Nothing
        Protected mstrPaper As String = Nothing
        Protected mstrEnvelope As String = Nothing
        Protected mdSendDate As Date? = Nothing
        ''' <summary>
        ''' True puts each batch in its own inbox folder used by MakeFullFilePath; then
        ''' GetInboxFilePath and BatchCancel throw. With False, MakeFullFilePath throws instead, so
        ''' either mode needs subclass overrides for the other paths.
        ''' </summary>
        Protected mbCreateBatchFolders As Boolean = True

        ''' <summary>
        ''' Upload names of the open batch mapped to their document keys; Commit uses the names for
        ''' rollback and then clears the map.
        ''' </summary>
        Protected moUploadedFiles As New Dictionary(Of String, String)

        ''' <summary>
        ''' Name of the file whose presence holds a batch back; BatchReleaseToPrint deletes it.
        ''' </summary>
        Private Const cstrStopFileName As String = "_STOP.txt"

        Public Overrides Sub SetColorPrint(color As Boolean)
            mbPrintColor = color
        End Sub

        Public Overrides Sub SetDuplexPrint(duplex As Boolean)
            mbPrintDuplex = duplex
        End Sub

        Public Overrides Sub SetImmediatelyPrint(printNow As Boolean)
            mbPrintNow = printNow
        End Sub

        Public Overrides Sub SetAccountingId(strKostenstelle As String)
            mstrKostenstelle = strKostenstelle
        End Sub

        Public Sub SetAttachments(strAttachmentIds As String) Implements ISFTPDruckerEBriefHelper.SetAttachments
            mstrAttachments = strAttachmentIds
        End Sub

        Public Sub SetPaper(strValue As String) Implements ISFTPDruckerEBriefHelper.SetPaper
            mstrPaper = strValue
        End Sub

        Public Sub SetEnvelope(strValue As String) Implements ISFTPDruckerEBriefHelper.SetEnvelope
            mstrEnvelope = strValue
        End Sub

        Public Sub SetPublishDate(dSendDate As Date) Implements ISFTPDruckerEBriefHelper.SetPublishDate
            mdSendDate = dSendDate
        End Sub

        Public Function GetAvailableAttachments() As Dictionary(Of String, String) Implements ISFTPDruckerEBriefHelper.GetAvailableAttachments

            Dim oAttachments As New Dictionary(Of String, String)
            ' Fixed CSV on the server whose columns AnlagenID and AnlagenDateiname become key and
            ' value; a repeated ID makes Add throw.
            Dim strContent As String = DownloadFileAsString("/Inbox/Anlagen/Anlagen_Upload.txt")
            Dim oCsvTable As DataTable = Nothing
            oCsvTable = clCSVImport.ParseString(strContent)
            For Each oRow As DataRow In oCsvTable.Rows
                oAttachments.Add(MakeText(oRow("AnlagenID")), MakeText(oRow("AnlagenDateiname")))
            Next
            Return oAttachments

        End Function

        Public Overridable Function GetOutboxFolderPath() As String
            Return gmSFTPOutboxMimevel
        End Function

        Public Overridable Function DownloadAndParseOutboxResultCsvs() As Dictionary(Of String, String) Implements ISFTPDruckerEBriefHelper.DownloadAndParseOutboxResultCsvs
            Dim oResults As New Dictionary(Of String, String)
            ' One MemoryStream serves all files; it is reset after each download so that contents
            ' of different files don't run together.
            ExecuteWithSFTPConnection(Sub()
                                          Dim oMemoryStream As New MemoryStream
                                          For Each oFile As SftpFile In mSftpConnection.ListDirectory(GetOutboxFolderPath())
                                              ' Skips hidden files, files already marked done,
                                              ' stop markers, zip archives and anything that is
                                              ' not a regular file, such as folders.
                                              If Not oFile.Name.StartsWith("."c) AndAlso Not oFile.Name.EndsWith(".mimevel_done") AndAlso Not oFile.Name.EndsWith(".STOP") AndAlso Not oFile.Name.EndsWith(".zip") AndAlso oFile.IsRegularFile Then
                                                  mSftpConnection.DownloadFile(oFile.FullName, oMemoryStream)
                                                  Dim strContent As String = System.Text.Encoding.UTF8.GetString(oMemoryStream.ToArray())
                                                  oResults.Add(oFile.FullName, strContent)
                                                  oMemoryStream.Position = 0
                                                  oMemoryStream.SetLength(0)
                                              End If
                                          Next
                                      End Sub)
            Return oResults
        End Function

        Public Sub MarkOutboxResultCsvFinished(strSftpFilePath As String) Implements ISFTPDruckerEBriefHelper.MarkOutboxResultCsvFinished
            ' Appends the done suffix that the listing above skips.
            ExecuteWithSFTPConnection(Sub() mSftpConnection.RenameFile(strSftpFilePath, strSftpFilePath & ".mimevel_done"))
        End Sub

        Public Overridable Function ParseOutboxResultCsv(strCsv As String) As List(Of clSFTPDruckResponse) Implements ISFTPDruckerEBriefHelper.ParseOutboxResultCsv
            Dim oResponses As New List(Of clSFTPDruckResponse)
            ' Reads the columns FileName, DokumentenId, Kuvertierzeitpunkt, Gesamtpreis,
            ' AnzahlBeilagen and Versender; the price uses invariant culture, so "12.50" means
            ' twelve and a half.
            Dim oCsvTable As DataTable = clCSVImport.ParseString(strCsv)
            For Each oRow As DataRow In oCsvTable.Rows
                oResponses.Add(New clSFTPDruckResponse With {
                    .FileName = MakeText(oRow("FileName")),
                    .DocumentId = MakeText(oRow("DokumentenId")),
                    .PrintDate = MakeDate(oRow("Kuvertierzeitpunkt")),
                    .Gesamtpreis = MakeDouble(oRow("Gesamtpreis"), System.Globalization.NumberFormatInfo.InvariantInfo),
                    .AnzahlBeilagen = MakeInt(oRow("AnzahlBeilagen")),
                    .Versender = MakeText(oRow("Versender"))
                })
            Next
            Return oResponses
        End Function

        Public Function GetAvailablePapers() As Dictionary(Of String, String) Implements ISFTPDruckerEBriefHelper.GetAvailablePapers
            Return GetBcSettingsEntriesWithOwnerRestriction("medium")
        End Function

        ''' <summary>
        ''' Reads the shop's INI file and returns every key of section "&lt;name&gt;:bez" with its
        ''' label, unless section "&lt;name&gt;:restrict" has a non-empty semicolon list for that
        ''' key that lacks the current UID. E.g. "p1=U1;U2" with UID "U3" drops p1, and an empty
        ''' entry keeps it for everyone.
        ''' </summary>
        Public Function GetBcSettingsEntriesWithOwnerRestriction(strSection As String) As Dictionary(Of String, String)
            Dim results = New Dictionary(Of String, String)
            Dim entries = GetIniFileContentsFromString(DownloadFileAsString("/_univ_config/bc_settings.ini"))

            Dim bez = entries(strSection & ":bez")
            Dim restrict = entries(strSection & ":restrict")

            For Each kvp As KeyValuePair(Of String, String) In bez
                If restrict IsNot Nothing Then
                    Dim strValue = restrict(kvp.Key)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Dim ownerList As String() = strValue.Split(";"c)
                        If Not ownerList.Contains(mdGlobals.Settings.DBProps.UID.Value) Then
                            Continue For
                        End If
                    End If
                End If
                results.Add(kvp.Key, kvp.Value)
            Next

            Return results
        End Function

        ''' <summary>
        ''' Lines starting with ';' or '#' and blank lines are skipped, and brackets are trimmed
        ''' from section headers. Key lines before the first header go into a dictionary that is not
        ''' returned. A repeated section or key makes Add throw.
        ''' </summary>
        Private Shared Function GetIniFileContentsFromString(strIniContents As String) As Dictionary(Of String, Dictionary(Of String, String))
            Dim results = New Dictionary(Of String, Dictionary(Of String, String))
            Dim section As Dictionary(Of String, String) = New Dictionary(Of String, String)
            For Each strLine As String In strIniContents.Split(vbCrLf)
                strLine = strLine.Trim()
                If strLine.StartsWithAnyOf(";", "#") OrElse strLine.Length = 0 Then
                    Continue For
                ElseIf strLine.StartsWith("["c) Then
                    section = New Dictionary(Of String, String)
                    results.Add(strLine.Trim("["c, "]"c), section)
                Else
                    ' Only the first two parts are kept, e.g. "a=b=c" yields key "a" and value
                    ' "b".
                    Dim parts As String() = strLine.Split("="c)
                    section.Add(parts(0).Trim(), parts(1).Trim())
                End If
            Next

            Return results
        End Function

        Public Function GetAvailableEnvelopes() As Dictionary(Of String, String) Implements ISFTPDruckerEBriefHelper.GetAvailableEnvelopes
            Return GetBcSettingsEntriesWithOwnerRestriction("Kuvert")
        End Function

        Private Function DownloadFileAsString(strPath As String) As String

            Dim oMemoryStream As New MemoryStream
            ExecuteWithSFTPConnection(Sub()
                                          mSftpConnection.DownloadFile(strPath, oMemoryStream)
                                      End Sub)

            ' Decodes with Encoding.Default, unlike the UTF-8 decoding used for outbox results.
            Return System.Text.Encoding.Default.GetString(oMemoryStream.ToArray())

        End Function

        Public Overrides Function BeginBatch(strMassActionRunID As String) As String
            ' Prevents nested batches: Commit sets the batch ID back to Nothing.
            If mstrCurrentBatchID IsNot Nothing Then
                Throw New clEBriefException("Must call Commit() before calling PrepareProcess again")
            End If
            ' Software name, run ID and a 32-digit hex GUID, e.g. "<software>-17-<32 hex digits>",
            ' so each call gets its own batch folder.
            mstrCurrentBatchID = mdGlobals.SoftwareName & "-" & strMassActionRunID & "-" & Guid.NewGuid.ToString("N")

            ' This connection stays open until Dispose, so uploads, rollback deletes and the
            ' release in Commit all use it.
            ConnectSftp()

            ' The "/." check tests the folder itself. Errors are ignored here, so a folder that is
            ' still missing makes ChangeDirectory below fail instead.
            Try
                'wenn Inbox-Ordner noch nicht exitiert: anlegen
                If Not mSftpConnection.Exists(GetSFTPInbox() & "/.") Then
                    mSftpConnection.CreateDirectory(GetSFTPInbox())
                End If
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try

            mSftpConnection.ChangeDirectory(GetSFTPInbox())
            ' Later relative paths resolve inside the new batch folder.
            If mbCreateBatchFolders Then
                mSftpConnection.CreateDirectory(mstrCurrentBatchID)
                mSftpConnection.ChangeDirectory(mstrCurrentBatchID)
            End If

            ' Written before any PDF is uploaded, so the batch is held from the start.
            CreateStopFile()

            Return mstrCurrentBatchID

        End Function

        Protected Overridable Sub CreateStopFile()
            Using oWriter = mSftpConnection.CreateText(GetStopFilePath(mstrCurrentBatchID))
                ' Records the user's full name and the time as the file's content.
                oWriter.Write($"{mdGlobals.User.FullName} {Date.Now}")
            End Using
        End Sub

        Protected Overridable Function GetSFTPInbox() As String
            ' Chosen on each call from the cached config.
            If SFTPDruckConfig.Instance.TestBox Then
                Return gmSFTPTestBoxMimevel
            Else
                Return gmSFTPInboxMimevel
            End If
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Closes the batch connection before the base cleanup runs.
            DisconnectSftp()
            MyBase.Dispose(disposing)
        End Sub

        Private Sub ConnectSftp()
            mSftpConnection = CreateSftpClient(SFTPDruckConfig.Instance)
            mSftpConnection.Connect()
        End Sub

        Private Sub DisconnectSftp()
            Try
                If mSftpConnection IsNot Nothing Then
                    mSftpConnection.Disconnect()
                    mSftpConnection.Dispose()
                    ' Clearing the field makes ExecuteWithSFTPConnection open a fresh connection
                    ' next time.
                    mSftpConnection = Nothing
                End If
            Catch ex As Exception
                ' Errors are logged, not thrown, so Dispose always reaches the base class.
                mdLogger.LogException("clSftpMitWeisszeileCommonBase", ex)
            End Try
        End Sub

        Public Overrides Function UploadPdf(processID As String, documentKey As String, quellobjektID As String, fileBytes() As Byte, oAddress As clAddress, strSubject As String) As String
            ' The upload name is "documentKey_quellobjektID"; MakeFullFilePath adds ".pdf".
            Dim strFileName = $"{documentKey}_{quellobjektID}"
            ' Paper, envelope, cost centre and send date come from the values set on this helper.
            Dim strWeisszeile = BuildWeisszeile(documentKey, mbPrintDuplex, mbPrintColor, mstrPaper, mstrEnvelope, oAddress, True, mstrKostenstelle, mdSendDate)
            'Weisszeile als Text im generierten pdf
            mdTracer.TraceInfo($"Weisszeile {strWeisszeile}")

            Dim oPdf As New garveLin.Net.Tools.Pdf(fileBytes)
            Dim oPdfPage As garveLin.Net.Tools.WritablePdfPage = oPdf.Page(1)
            ' The debug flag draws the line in red to check its placement; otherwise it is white
            ' text, invisible on a white page.
            If mdTools.IsDebugFlagTrue("SFTP_DRUCK_WEISSZEILE_VISIBLE") Then
                oPdfPage.SetColor(System.Drawing.Color.Red)
                oPdfPage.SetFillColor(System.Drawing.Color.Red)
            Else
                oPdfPage.SetColor(System.Drawing.Color.White)
                oPdfPage.SetFillColor(System.Drawing.Color.White)
            End If


            ' Drawn on page 1 only, 18 mm from the left and at page height minus 5 mm, in 8-point
            ' Arial.
            oPdfPage.DrawText(strWeisszeile, Pdf.MMtoPdf(18), oPdfPage.Size.Height - Pdf.MMtoPdf(5), "Arial", 8)

            ' Needs the connection opened by BeginBatch; the file goes to
            ' inbox/<processID>/<name>.pdf.
            Using oSftpStream = mSftpConnection.Create(MakeFullFilePath(processID, strFileName))
                Dim bytes = oPdf.GetResultPdfBytes()
                ' A further debug flag keeps a local copy of the final PDF.
                If mdTools.IsDebugFlagTrue("SFTP_DRUCK_SAVE_PDF_WITH_WEISSZEILE") Then
                    Dim strFilePath = mdTemporaryFiles.GetTemporaryFileName("pdf").BuildUp()
                    mdTracer.TraceInfo($"clEBriefSftp Upload PDF{strFilePath}")
                    clArchiveStorage.WriteAllBytes(strFilePath, bytes)
                End If
                oSftpStream.Write(bytes, 0, bytes.Length)
                oSftpStream.Flush()
            End Using

            ' Add throws if the same name is uploaded twice in one batch.
            moUploadedFiles.Add(strFileName, documentKey)
            Return strFileName
        End Function

        Private Function MakeFullFilePath(strBatchID As String, strLetterID As String) As String
            If mbCreateBatchFolders Then
                ' E.g. in test mode, batch "B1" and letter "K_Q" give "/Testbox/B1/K_Q.pdf".
                Return $"{GetSFTPInbox()}/{strBatchID}/{MakeFileName(strLetterID)}"
            Else
                Throw New mimevel.common.Exceptions.MimevelException("unxpected MakeFullFilePath call while mbCreateBatchFolders: must be overloaded")
            End If
        End Function

        Protected Shared Function MakeFileName(strLetterID As String) As String
            Return $"{strLetterID}.pdf"
        End Function


        ''' <summary>
        ''' Builds "*startsend", then "#*KEY:VALUE" for each entry, then "#$". Defaults are Simplex,
        ''' Black, paper weiss, envelope DL, a send date four hours ahead and country DE. DID is
        ''' "C5+" plus the document ID, which UpdateProcessStatus strips again. Duplex and color
        ''' come from the helper fields, not from the parameters.
        ''' </summary>
        Protected Overridable Function BuildWeisszeile(strDocumentID As String, bPrintDuplex As Boolean, bPrintColor As Boolean, strPaper As String, strEnvelope As String, oAddress As clAddress, bSendTroughDPAG As Boolean, strKostenstelle As String, dSendDate As Date?) As String
            '#C5506	F +?Design
            '#C5505	M +?Medium: weiss, farbig, cremeweiss
            '#C5457	E? Versandkodierung?eigene Absende-Adresse
            '#C5507	KU +?Kuvert: DL, C5, C6
            '#C5508	B +?Beilage: multiple, von Kasten?
            '#C5512	L +?LAND

            ' *startsend#*A:Duplex#*F:Color#*M:Grau#*KU:DL#*B:postcheck1#*L:DE#*DID:C62003061#$

            Dim result = New Dictionary(Of String, String)


            result.Add("A", If(mbPrintDuplex, "Duplex", "Simplex"))
            result.Add("F", If(mbPrintColor, "Color", "Black"))
            result.Add("M", Coalesce(strPaper, "weiss")) 'oder andere
            result.Add("KU", Coalesce(strEnvelope, "DL")) 'oder anderes Kuvert
            ' E.g. with no date given, a call at 22:00 yields the next day's date, written as
            ' dd.MM.yyyy.
            If Not dSendDate.HasValue Then
                dSendDate = Date.Now.AddHours(4)
            End If
            result.Add("D", dSendDate.Value.ToString("dd.MM.yyyy", System.Globalization.NumberFormatInfo.InvariantInfo))

            ' The cost centre is cut to its first 50 characters.
            If IsNotEmpty(strKostenstelle) Then result.Add("KS", Left(strKostenstelle, 50))

            result.Add("E", "bcd00000")

            'nur Dpostcheck kann über die DPAG rausgesendet werden
            result.Add("V", If(bSendTroughDPAG, "DPAG", "Pin")) 'Absendervariationen sind als Feld anzugeben ("DPAG", "PIN", ...)
            'Ohne V-Eintrag kommt das Teil vom Hersteller

            If IsNotEmpty(mstrAttachments) Then
                ' Several IDs share one B entry: "A1,A2" gives the value "A1#*B:A2", which prints
                ' as "#*B:A1#*B:A2".
                For Each strAttachmentId In mstrAttachments.Split(","c)
                    If Not result.ContainsKey("B") Then
                        result.Add("B", strAttachmentId)
                    Else
                        result("B") &= "#*B:" & strAttachmentId
                    End If
                Next
            End If

            ' Country from the address when it has one, otherwise DE.
            If oAddress IsNot Nothing AndAlso IsNotEmpty(oAddress.Land) Then
                result.Add("L", oAddress.Land) 'Empfänger Landesangabe
            Else
                result.Add("L", "DE") 'Empfänger Landesangabe
            End If

            result.Add("DID", $"C5+{strDocumentID}")

            ' Lines of the stored template add or override fields, e.g. "*M:grau#*KU:C5" sets
            ' paper grau and envelope C5; line breaks act as separators just like '#'.
            Dim strAddParams = AdditionalSettings.WeisszeileTemplate
            If IsNotEmpty(strAddParams) Then
                Dim strValues = strAddParams.Replace(vbCrLf, "#").Replace(vbLf, "#").Split("#")
                For Each strKeyValue In strValues
                    ' Only the text between the first and second ':' becomes the value, so a value
                    ' containing ':' is cut there.
                    Dim strArr = strKeyValue.TrimStart("*"c, "#"c).Split(":")
                    If strArr.Length >= 2 Then
                        result.AddOrSet(strArr(0), strArr(1))
                    Else
                        mdTracer.TraceWarn($"fehlendes Argument für Weißzeile-Override {strArr(0)}")
                    End If
                Next
            End If

            ' Create the string
            Dim sb As New StringBuilder()
            sb.Append("*startsend")
            For Each oEntry In result
                sb.AppendFormat("#*{0}:{1}", oEntry.Key, oEntry.Value)
            Next
            sb.Append("#$")
            Return sb.ToString()
        End Function

        Public Overrides Sub CancelLetter(strBatchID As String, eBriefLetterID As String, bToTrashcan As Boolean)
            ' Deletes the uploaded PDF; outside a batch a temporary connection is opened for this.
            ExecuteWithSFTPConnection(Sub() mSftpConnection.Delete(MakeFullFilePath(strBatchID, eBriefLetterID)))
        End Sub

        ''' <summary>
        ''' Empty: UploadPdf already placed each letter, and BatchReleaseToPrint handles the
        ''' release.
        ''' </summary>
        Public Overrides Sub SendLetter(processID As String, documentID As String)
        End Sub

        Public Overrides Sub Commit(doCommit As Boolean)
            'wir haben schon alles gemacht. Jetzt übermitteln wir noch den Prozess an die Druckerei
            'Delete any incomplete transfers
            For Each oFile In moUploadedFiles.Keys
                ' On rollback each recorded upload is deleted through the batch connection; on
                ' commit the files stay in place.
                If Not doCommit Then 'Wir machen Rollback und Uploads löschen
                    'Auch Loeschen, da fehlerhafte Processe gelöscht werden
                    mSftpConnection.Delete(oFile)
                End If
            Next
            ' The ID is kept in a local because the field is cleared before the release, which
            ' also allows the next BeginBatch.
            Dim strBatchID As String = mstrCurrentBatchID
            moUploadedFiles.Clear()
            mstrCurrentBatchID = Nothing

            'letzten schritt also  Batch Freigeben (evtl im base Fkt ebenfalls, falls eigener helper):
            If mbPrintNow Then
                ' Releases only when immediate printing was requested; otherwise the stop file
                ' stays in place.
                BatchReleaseToPrint(strBatchID)
            End If

            MyBase.Commit(doCommit)
        End Sub

        Public Overridable Sub BatchReleaseToPrint(strBatchID As String) Implements clEBriefCommonBase.IEBriefBatchReleaseHelper.BatchReleaseToPrint
            ' Deleting the stop file is the release; the path comes from GetStopFilePath, so the
            ' path rules of the current mode apply.
            ExecuteWithSFTPConnection(Sub() mSftpConnection.DeleteFile(GetStopFilePath(strBatchID)))
        End Sub

        Public Overridable Sub BatchCancel(strBatchID As String) Implements clEBriefCommonBase.IEBriefBatchReleaseHelper.BatchCancel
            ' Only the mode without batch folders is handled here; with batch folders a subclass
            ' must supply its own cancel.
            If mbCreateBatchFolders Then
                Throw New MimevelException("mbCreateBatchFolders = true => must be overloaded ")
            End If

            ExecuteWithSFTPConnection(Sub()
                                          If mSftpConnection.Exists(GetInboxFilePath(strBatchID, Nothing)) Then
                                              ' Deletes every entry except ".", ".." and the stop
                                              ' file, then the stop file, then the folder, so the
                                              ' stop file remains while letters do. Failures in
                                              ' the last two steps are logged, not thrown.
                                              For Each oStfpFile In mSftpConnection.ListDirectory(GetInboxFilePath(strBatchID, ""))
                                                  If oStfpFile.Name <> "." AndAlso oStfpFile.Name <> ".." AndAlso oStfpFile.Name <> cstrStopFileName Then
                                                      oStfpFile.Delete()
                                                  End If
                                              Next
                                              Try
                                                  If mSftpConnection.Exists(GetInboxFilePath(strBatchID, cstrStopFileName)) Then
                                                      mSftpConnection.DeleteFile(GetInboxFilePath(strBatchID, cstrStopFileName))
                                                  End If
                                              Catch ex As Exception
                                                  mdLogger.LogException($"clEBriefSftpMitWeisszeileHelper.BatchCanel DeleteStopFile {strBatchID}/_STOP.txt", ex)
                                              End Try
                                              Try
                                                  mSftpConnection.DeleteDirectory($"{GetSFTPInbox()}/{strBatchID}")
                                              Catch ex As Exception
                                                  mdLogger.LogException($"clEBriefSftpMitWeisszeileHelper.BatchCanel DeleteDirectory {strBatchID}", ex)
                                              End Try
                                          End If
                                      End Sub)

        End Sub

        ''' <summary>
        ''' With batch folders on, the default GetInboxFilePath throws, so in that mode this works
        ''' only when a subclass overrides it.
        ''' </summary>
        Protected Overridable Function GetStopFilePath(strBatchID As String) As String
            Return GetInboxFilePath(strBatchID, cstrStopFileName)
        End Function

        ''' <summary>
        ''' A Nothing file name gives the batch folder path; any other name gives a file inside that
        ''' folder.
        ''' </summary>
        Protected Overridable Function GetInboxFilePath(strBatchID As String, strFileName As String) As String
            If mbCreateBatchFolders Then
                Throw New MimevelException("unxpected GetInboxFilePath call while mbCreateBatchFolders: must be overloaded")
            Else
                If strFileName Is Nothing Then
                    Return $"{GetSFTPInbox()}/{strBatchID}"
                Else
                    Return $"{GetSFTPInbox()}/{strBatchID}/{strFileName}"
                End If
            End If

        End Function

        ''' <summary>
        ''' Führt die übergebene Aktion innerhalb einer SftpConnection aus.
        ''' Sollte bei wiederholten Transfers verwendet werden. 
        ''' Existiert bereits eine aktive Session, wird diese verwendet. 
        ''' Um Nötigenfalls eine neue ausserhalb der aktuellen zu öffnen, muss ggf am Aufruf.Ort eine eigene Session geöffnet werden.
        ''' </summary>
        ''' <param name="oAction"></param>
        Public Sub ExecuteWithSFTPConnection(oAction As Action)
            ' With no batch connection, one is opened just for this action and closed even if the
            ' action throws; an open batch connection is reused and left open.
            If mSftpConnection Is Nothing Then
                Try
                    ConnectSftp()
                    oAction.Invoke()
                Finally
                    DisconnectSftp()
                End Try
            Else
                oAction.Invoke()
            End If
        End Sub

        Friend Function DownloadDocument(strBatchID As String, strLetterID As String) As Byte()
            ' Copies the PDF from the same path UploadPdf wrote into memory and returns its bytes.
            Dim oStream = New MemoryStream
            ExecuteWithSFTPConnection(Sub()
                                          Using oSftpStream = mSftpConnection.OpenRead(MakeFullFilePath(strBatchID, strLetterID))
                                              CopyStream(oSftpStream, oStream)
                                          End Using
                                      End Sub)
            Return oStream.ToArray()
        End Function

    End Class

End Class
