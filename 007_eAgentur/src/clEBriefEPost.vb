' Connects the e-letter spooler to the provider's letter API (mimevel.ePostApi). The outer class
' maps spooler batches and documents to provider letters, polling each letter's state and folding
' it into the local three-digit job-status strings. Nested EPostConfig keeps the account
' credentials as XML in the database settings, and clEPostHelperImpl uploads the PDFs of one batch
' at a time. A single clEPostApiMultiUseWrapper, built lazily from the stored config, serves
' status queries, helpers and test printing, and it creates its API client as soon as it is
' constructed. Sending happens at upload, so submitting a batch only marks each document finished,
' while account activation swaps in a new password and secret through an SMS code.
Partial Public Class clEBriefEPost
    Inherits clEBriefEPostAndBcCommonBase

    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefEPost", Microsoft.Extensions.Logging.LogLevel.Information)
    Private Shared errorShown As Boolean = False

    Private _EPostApiInstance As clEPostApiMultiUseWrapper
    Private ReadOnly Property EPostApiInstance As clEPostApiMultiUseWrapper
        Get
            ' Built on first access and then reused, so every status query and every helper
            ' created by this instance shares one API client holding the credentials read at that
            ' moment.
            If _EPostApiInstance Is Nothing Then
                _EPostApiInstance = New clEPostApiMultiUseWrapper(EPostConfig.Instance)
            End If
            Return _EPostApiInstance
        End Get
    End Property

    Friend Overrides Function GetBatchProviderName() As String
        Return "clEPOST-Batch"
    End Function

    Public Overrides Function GetSpoolEntryTypeName() As String
        Return GetType(clEBriefEPost).Name
    End Function

    Friend Overrides Function GetAccountConfigDialog() As Form
        Return New frmEBriefEPostAccountConfiguration()
    End Function
    Private Const cstrEPostBatchIDsPrefix As String = "E-POST-"
    ''' <summary>
    ''' Accepts any id that contains the prefix anywhere. Ids from BeginBatch start with the prefix
    ''' plus a space, e.g. "E-POST- 17 Batch (70000001)", so they pass. Nothing returns False
    ''' without throwing.
    ''' </summary>
    Friend Overrides Function IsValidBatchId(batchId As String) As Boolean
        Return batchId IsNot Nothing AndAlso batchId.Contains(cstrEPostBatchIDsPrefix)
    End Function

    Default Public Overrides ReadOnly Property Supports(feature As clEBriefBase.Feature) As Boolean
        Get
            Return MyBase.Supports(feature)
        End Get
    End Property

    ''' <summary>
    ''' update the process status column in the grid PLUS overall process status in the spool entry in the DB
    ''' </summary>
    Friend Sub UpdateProcessStatus(oDataBlock As clDataBlock, row As Windows.Forms.DataGridViewRow)
        Dim batchId As String = mdtypes.MakeText((row.Cells(0).Value))

        Dim allProcessSubstatuses As List(Of String) = New List(Of String)
        Dim newOverallStatus As String = Nothing
        ' Compares the strings, not numbers, but every status starts with a three-digit code, so
        ' the leading digits decide. E.g. "125 - ..." is greater and gets polled, while "105 -
        ' ..." or "115 - ..." itself are left alone and newOverallStatus stays Nothing.
        If row.Cells("Status").Value.ToString() > "115 - Warte auf Freigabe" Then
            ' The lambda runs for each document entry of the batch. It fetches the letter by the
            ' numeric JobID, stores the mapped status on that entry and collects it for the
            ' overall decision below.
            DoForBatch(GetSpoolEntryTypeName(), batchId, Nothing, Sub(oDataBlock1 As clDataBlock, document As clSpool)
                                                                      document.JobStatus = Me.JobStatusFromLetterStatus(Me.EPostApiInstance.GetLetterStatus(mdTypes.MakeInt(document.JobID)))
                                                                      allProcessSubstatuses.Add(document.JobStatus)
                                                                  End Sub)
            'Fehler?
            Dim errorSubstatuses = (From substatus In allProcessSubstatuses Where substatus.StartsWith("500 - Fehler: ")).ToList
            'Auftrag erteilt: Das ist Abschluss der Bearbeitung
            Dim auftragErteiltSubstatuses = (From substatus In allProcessSubstatuses Where substatus.StartsWith("105 - Beim Briefdienstleister")).ToList
            ' A document counts as finished only at 910, which JobStatusFromLetterStatus gives
            ' once the print feedback date is set; 250 or 295 still count as in progress.
            Dim abgeschlossenSubstatuses = (From substatus In allProcessSubstatuses Where substatus.StartsWith("910 - Auftrag an Druckerei übermittelt")).ToList
            ' Any error wins, then all finished, otherwise still processing. E.g. 910, 910, 250
            ' gives 125; 910, "500 - Fehler: ...", 910 gives 590. A batch with no documents gives
            ' 0 = 0 and so 900.
            If errorSubstatuses.Count > 0 Then
                newOverallStatus = "590 - Dienstleister meldet Fehler in mindestens einem Dokument"
            ElseIf allProcessSubstatuses.Count = abgeschlossenSubstatuses.Count Then
                newOverallStatus = "900 - Abgeschlossen"
            Else
                newOverallStatus = "125 - Dokumente werden verarbeitet"
            End If
        End If
        Dim spoolEntry = GetSpoolerBatchEntryByBatchID(oDataBlock, mdTypes.MakeText(row.Cells(0).Value))
        ' The database and the grid are written only when a new status was computed and differs
        ' from the shown one, so an unchanged status causes no Save.
        If newOverallStatus IsNot Nothing AndAlso mdtypes.MakeText(row.Cells("Status").Value) <> newOverallStatus Then
            spoolEntry.JobStatus = newOverallStatus
            row.Cells("Status").Value = newOverallStatus
            spoolEntry.Save()
        End If
    End Sub

    ''' <summary>
    ''' Balance handling is not available for this provider; each of the three balance members
    ''' throws NotSupportedException.
    ''' </summary>
    Public Overrides Function BalanceAccounts() As Dictionary(Of String, String)
        Throw New NotSupportedException
    End Function

    Public Overrides Function BalanceAdd(ByVal accountName As String, ByVal euro As Decimal, ByVal verwendungszweck As String) As String
        Throw New NotSupportedException
    End Function

    Public Overrides Function GetBalance(ByVal accountName As String) As Decimal
        Throw New NotSupportedException
    End Function

    Public Overrides Sub ShowExtendedSettingsDialog()
        MyBase.ShowExtendedSettingsDialog()
    End Sub

    Protected Overrides ReadOnly Property MaximumDocumentsPerBatch As Integer
        Get
            Return -1
        End Get
    End Property

    Public Overrides Sub InternalAddPdfFromSpoolEntry(ByVal spoolerEntry As clSpool)
        ' Checked before the base call, so nothing is added to the spool when the database still
        ' uses the old address model.
        If Not mdGlobals.Settings.DBProps.UseNewAddresses.Value Then
            Throw New clLocalizedException("Der Versand über E-POST ist nur im neuen Adressmodell möglich")
        End If
        MyBase.InternalAddPdfFromSpoolEntry(spoolerEntry)
        ' With immediate printing the entry is marked finished (900) and saved right after the
        ' base has added it.
        If ImmediatelyPrint Then
            spoolerEntry.JobStatus = "900 - Abgeschlossen"
            spoolerEntry.Save()
        End If
    End Sub

    Public Overrides Sub OnBatchCommitted(ByVal oBatchItem As clSpool)
        ' Only sets the status in memory; this method itself does not Save.
        oBatchItem.JobStatus = "200 - OK"
    End Sub

    Public Overrides Sub OnBatchRolledBack(ByVal oBatchItem As clSpool)
        'Beim Rückgängig machen eines ganzen Auftrags tun wir nichts (gab bzw. gibt es beim brief.at auch nicht.)
    End Sub

    Protected Friend Overrides Sub CancelBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
        Dim tempSpoolEntry = GetSpoolerBatchEntryByBatchID(oDataBlock, strBatchID)
        ' Marks the entry only locally; the letters at the provider stay, since the helper's
        ' CancelLetter does nothing. The old status is kept after the prefix, e.g. "611 - Lokal
        ' entfernt, Remote evtl. vorhanden  - 125 - Dokumente werden verarbeitet". A second cancel
        ' adds the prefix again.
        tempSpoolEntry.JobStatus = "611 - Lokal entfernt, Remote evtl. vorhanden  - " & tempSpoolEntry.JobStatus
        tempSpoolEntry.Save()
    End Sub

    ''' <summary>
    ''' Does nothing per letter, matching the empty CancelLetter of clEPostHelperImpl.
    ''' </summary>
    Protected Overrides Sub OnCancelBatchCancelLetter(oHelper As IEBriefCommonHelper, strBatchID As String, jobID As String, oDocumentSpoolEntry As clSpool)
    End Sub

    Protected Friend Overrides Sub SubmitBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
        MyBase.SubmitBatch(oDataBlock, strBatchID, oProgress)
        'SendLetter gibt es bei E-POST, Batch ist synchron (ohne Freigabe)
        'Das Spooling erzeugt einen Eintrag Status 245 (nur Freigabe möglich)
        'Der Versand wartet auf den Fortschritt  250
        'Über den eBrief in den Webdienst machen wir nichts.
    End Sub

    Protected Overrides Sub OnSubmitBatchSendLetter(oHelper As IEBriefCommonHelper, strBatchID As String, oDocumentSpoolEntry As clSpool)
        ' The helper's SendLetter has an empty body, so the document is marked 900 as soon as
        ' submission reaches it; the status is set in memory only.
        oHelper.SendLetter(strBatchID, oDocumentSpoolEntry.JobID)
        oDocumentSpoolEntry.JobStatus = "900 - Abgeschlossen"
    End Sub

    Public Overrides Sub RefreshOrderList(oDataBlock As clDataBlock, dt As DataTable, type As clEBriefBase.OrderType, forceRemoteUpdate As Boolean)
        MyBase.RefreshOrderList(oDataBlock, dt, type, forceRemoteUpdate)
    End Sub

    Protected Overrides Sub UpdateDocumentSpoolEntry(batchId As String, spooledFiles As List(Of clSpool), cancelToken As ComponentModel.CancelEventArgs, force As Boolean)
        For Each spoolEntry In spooledFiles
            ' Checked before each query, so a cancel stops between letters and leaves the rest
            ' unchanged.
            If cancelToken.Cancel Then
                Exit For
            End If
            ' An entry without JobID ends the whole update rather than skipping it, so entries
            ' after it in the list keep their old status.
            If spoolEntry.JobID = "" Then
                Exit Sub
            End If
            ' JobID holds the provider letter id (see InternalAddSpoolerEntry), and MakeInt turns
            ' it into the number the query needs.
            Dim x = EPostApiInstance.GetLetterStatus(mdTypes.MakeInt(spoolEntry.JobID))
            spoolEntry.JobStatus = JobStatusFromLetterStatus(x)
        Next
    End Sub

    ''' <summary>
    ''' Maps the provider's letter state to local status strings. For inPrint, the printFeedbackDate
    ''' decides between 910 and 250. Errors carry the provider's detail after "500 - Fehler: ",
    ''' which UpdateProcessStatus matches by prefix. Unlisted states give "unbekannt", which counts
    ''' neither as error nor finished there, so a batch holding one stays at 125.
    ''' </summary>
    Public Function JobStatusFromLetterStatus(oLetterStatus As mimevel.ePostApi.ePostApi.LetterStatus) As String
        Dim newStatus As String
        Select Case oLetterStatus.statusID
            Case mimevel.ePostApi.ePostApi.LetterState.atAPIProvider
                newStatus = "105 - Beim Briefdienstleister"
            Case mimevel.ePostApi.ePostApi.LetterState.processing
                newStatus = "125 - Dokumente werden verarbeitet"
            Case mimevel.ePostApi.ePostApi.LetterState.atPrintPartner
                newStatus = "295 - An Druckerei übertragen"
            Case mimevel.ePostApi.ePostApi.LetterState.inPrint
                If oLetterStatus.printFeedbackDate IsNot Nothing Then
                    newStatus = "910 - Auftrag an Druckerei übermittelt"
                Else
                    newStatus = "250 - Im Druck"
                End If
            Case mimevel.ePostApi.ePostApi.LetterState.errorDuringProcessing
                newStatus = "500 - Fehler: " & oLetterStatus.statusDetails
            Case Else
                newStatus = "unbekannt"
        End Select
        Return newStatus
    End Function

    ''' <summary>
    ''' Account data: ekp is stored as plain text, while password and secret are stored
    ''' AES-encrypted with the constant key below.
    ''' </summary>
    Friend Class EPostConfig
        ''' <summary>
        ''' Used both by Save to encrypt and by Instance to decrypt, so stored values read back only
        ''' with this same constant.
        ''' </summary>
        Const aes As String = "<AES-KEY-PLACEHOLDER>"
        Public ekp As String
        Public password As String
        Public secret As String
        Private Shared mInstance As EPostConfig
        Friend Shared ReadOnly Property Instance As EPostConfig
            Get
                Try
                    Dim accSettingsString = mdGlobals.Settings.DBProps.EBriefProviderAccount
                    ' An empty setting gives a new config whose fields are all Nothing, not the
                    ' cached object.
                    If mdTools.IsEmpty(accSettingsString) Then
                        Return New EPostConfig
                    End If
                    Dim accSettingsXml As String = accSettingsString
                    Dim xmlDoc As XDocument = XDocument.Parse(accSettingsXml)
                    Dim xAccount = xmlDoc.Elements("EPostAccount")
                    If xAccount IsNot Nothing Then
                        ' Static local: the object is built on the first successful parse, and
                        ' later calls return that same object even after Save has written new
                        ' settings.
                        Static ret As New EPostConfig With {
                            .ekp = xAccount.<EKP>.Value,
                            .password = clCryptoAPI.DecryptSymmetricAes(xAccount.<Password>.Value, aes),
                            .secret = clCryptoAPI.DecryptSymmetricAes(xAccount.<Secret>.Value, aes)
                        }
                        Return ret
                    End If
                Catch ex As Exception
                    ' Parse or decrypt failures are shown to the user, and a fresh empty config is
                    ' returned instead of an exception.
                    ShowError(ex, Nothing, True)
                End Try
                Return New EPostConfig
            End Get
        End Property

        Friend Sub Save()
            ' Writes the same layout Instance parses: root EPostAccount with EKP, Password and
            ' Secret children.
            Dim accountConfigXml As New XDocument(New XDeclaration("1.0", Nothing, Nothing))
            accountConfigXml.Add(New XElement("EPostAccount",
                                             New XElement("EKP", ekp),
                                             New XElement("Password", clCryptoAPI.EncryptSymmetricAes(password, aes)),
                                             New XElement("Secret", clCryptoAPI.EncryptSymmetricAes(secret, aes))
                                    ))

            mdGlobals.Settings.DBProps.EBriefProviderAccount = accountConfigXml.ToString()
            ' The separate EBriefProviderPassword setting is emptied, leaving the credentials only
            ' in this XML.
            mdGlobals.Settings.DBProps.EBriefProviderPassword = ""
        End Sub
    End Class

    ''' <summary>
    ''' Per-batch helper over the shared wrapper. The color and duplex flags set by the caller apply
    ''' to every upload until changed.
    ''' </summary>
    Friend Class clEPostHelperImpl
        Inherits clEBriefCommonHelperImpl
        Implements IEPostEBriefHelper

        Private mEPostApiWrapper As clEPostApiMultiUseWrapper

        Friend Sub New(oEPostApiWrapper As clEPostApiMultiUseWrapper)
            mEPostApiWrapper = oEPostApiWrapper
        End Sub

        Public Function ListFolder(batchId As String, onlyOlderThan As Date?) As List(Of mimevel.ePostApi.ePostApi.LetterInfo) Implements IEPostEBriefHelper.ListFolder
            Return mEPostApiWrapper.ListFolder(batchId, onlyOlderThan)
        End Function

        Dim printColor As Boolean = False
        Public Overrides Sub SetColorPrint(color As Boolean)
            printColor = color
        End Sub

        Dim printDuplex As Boolean = False
        Public Overrides Sub SetDuplexPrint(duplex As Boolean)
            printDuplex = duplex
        End Sub

        Dim printNow As Boolean = False
        Public Overrides Sub SetImmediatelyPrint(printNow As Boolean)
            printNow = printNow
        End Sub

        Public Overrides Sub SetAccountingId(strAccountingId As String)
            'Keine Abrechnung in E-POST
        End Sub

        Public Overrides Function BeginBatch(strMassActionRunID As String) As String
            ' Only one open batch per helper: a second call while mstrCurrentBatchID is set
            ' throws.
            If mstrCurrentBatchID IsNot Nothing Then
                Throw New clEBriefException("Must call Commit() before calling PrepareProcess again")
            End If

            ' The lambda gives a start value of the system character followed by eight hex digits
            ' of (ASCII code − 64) × 70000000 + 1. For "A" that is 70000001, hex "042C1D81", so
            ' "A042C1D81"; for "B" it is 140000001. Substring(1) then drops the leading character
            ' of the value the counter returns.
            Dim nBatchID = clCounter.GetInstance.SpecialCounterValue("EPostBatchID",
                                    Function() mdGlobals.Settings.DBProps.SystemChar.Value & Hex((Asc(mdGlobals.Settings.DBProps.SystemChar.StringValue(0)) - 64) * 70000000 + 1).PadLeft(8, "0"c)) _
                            .Substring(1)
            'First digit is not a hex number, and if it is B,C,D,E or F, it will change the sort order
            mstrCurrentBatchID = "E-POST- " & strMassActionRunID & " Batch (" & CInt(Integer.Parse(nBatchID, Globalization.NumberStyles.HexNumber)) & ")"
            Return mstrCurrentBatchID
        End Function

        Friend Shared Function ProcessIdFromBatchID(batchId As String) As Integer
            Dim prId As Integer = -1
            ' Reads the number after the first "(", e.g. "E-POST- 17 Batch (70000001)" gives
            ' 70000001. A missing "(" or non-numeric text gives -1, and so does a run id that
            ' itself contains "(".
            If Not batchId.Contains("("c) Then
                Return -1
            End If
            If Not Integer.TryParse(batchId.Split("("c)(1).TrimEnd(")"c), prId) Then
                Return -1
            End If
            Return prId
        End Function

        Public Overrides Function UploadPdf(ByVal batchID As String, ByVal documentKey As String, ByVal quellobjektID As String, ByVal fileBytes() As Byte, oAddress As clAddress, strSubject As String) As String
            Dim oLetterRecipientAddress As clEBriefBase.clLetterRecipientAddress = clEBriefBase.GetLetterRecipientFromAddress(oAddress)
            ' Batch, document key and source id plus a 32-character GUID, so each upload id is
            ' unique even when the same document is sent again.
            Dim uploadID As String = batchID & "_" & documentKey & "_" & quellobjektID & "+" & Guid.NewGuid.ToString("N")
            ' Passed as the numeric batch parameter of UploadLetter; it is -1 when the batch id
            ' holds no parsable number.
            Dim prId As Integer = ProcessIdFromBatchID(batchID)

            Dim eTestFlags As mimevel.ePostApi.ePostApi.enTestFlags = mimevel.ePostApi.ePostApi.enTestFlags.noFlags
            If printNow Then
                eTestFlags = mimevel.ePostApi.ePostApi.enTestFlags.noFlags 'PrintNow not supported yet
            End If
            Dim avisoIDorErrorCodeWithMessage = Me.mEPostApiWrapper.UploadLetter(fileBytes, oLetterRecipientAddress.addressLabelLines, oLetterRecipientAddress.strZip, oLetterRecipientAddress.strCity, oLetterRecipientAddress.strCountryISO3166_1, prId, uploadID, eTestFlags, printColor, printDuplex, mimevel.ePostApi.ePostApi.EinschreibenModus.None)

            ' Either the provider letter id or an error code with message, returned unchanged to
            ' the caller.
            Return avisoIDorErrorCodeWithMessage
        End Function

        Public Overrides Sub CancelLetter(ByVal unusedBatchID As String, ByVal eBriefLetterID As String, ByVal bToTrashcan As Boolean)
            'Das ist bei E-POST nicht möglich... (nicht als automation)
        End Sub

        Public Overrides Sub SendLetter(ByVal processID As String, ByVal jobID As String)
            'E-POST hat ein SendLetter aber da gibt es einen Fehlercode 301  "Dieser Downloadabruf von Dateien ist nur für 'Kontakt- und Bankdatenauftrag' möglich. Bitte wenden Sie sich an Ihren Vertriebspartner." -> scheinbar ist SendLetter nur für die Advanced-Anmeldung (mit Bankdaten) gedacht, wir haben kein Banking weiß aber gott warum...
            'Anyway, der Versand wird durch G3022 gesperrt
        End Sub

        Public Overrides Sub Commit(ByVal doCommit As Boolean)
            MyBase.Commit(doCommit)
        End Sub

    End Class

    Public Function GetEPostHelper(ByVal strAccountAndPassword As String) As IEPostEBriefHelper
        Return GetCurrentEBriefHelper()
    End Function

    Public Overrides Function CreateEBriefHelperInstance(ByVal strAccountAndPassword As String) As IEBriefCommonHelper
        ' The login privilege is requested first; then the lazily built shared wrapper is handed
        ' to the new helper.
        BeginRequirePrivilege(enEBriefProviderPrivilege.Login)
        Return New clEPostHelperImpl(EPostApiInstance)
    End Function

    Public Overrides Function GetProviderJobId() As String
        ' The provider job id is the current process id of the upload helper.
        Return GetUploadEBriefHelper.CurrentProcessID
    End Function

    Protected Overrides Sub InternalAddSpoolerEntry(spoolerEntry As clSpool)
        ' The id returned by the upload becomes JobID. It is the only link to the letter
        ' afterwards, used by UpdateProcessStatus, UpdateDocumentSpoolEntry and ListFolder to
        ' query status.
        spoolerEntry.JobID = spoolerEntry.uploadedDocumentInputID
        'reserved für die Identifizierung des Jobs. Es ist bei E-POST aber leider nicht möglich, dem Dienstleister eine Referenz (Vorgangsnummer usw) mitzugeben!
        MyBase.InternalAddSpoolerEntry(spoolerEntry)
    End Sub

    Friend Function GetEventHistoryForDocument(nLetterID As Integer) As String
        Dim detail = EPostApiInstance.GetLetterStatus(nLetterID)
        ' One line per errorList entry as "code description"; an empty list gives an empty string.
        Return String.Join(vbCrLf, detail.errorList.Select(Function(x) x.code & " " & x.description))
    End Function
    Public Function ActivateAccount(frmParent As clFormWrapper, strEkp As String, strPassword As String, strSecret As String) As Boolean
        ' The entered values are wrapped in a config that activation fills with the new password
        ' and secret and saves only on success.
        Dim conf As New EPostConfig With {
            .ekp = strEkp,
            .password = strPassword,
            .secret = strSecret
        }
        Return clEPostApiMultiUseWrapper.ActivateAccount(frmParent, conf)
    End Function

    Friend Sub TestProcessing(oDataBlock As clDataBlock, spoolerEntry As clSpool, eTestFlags As mimevel.ePostApi.ePostApi.enTestFlags)
        ' Uploads one spooled PDF with the given test flags, color on, duplex off, batch -1 and
        ' upload id "Test". It then downloads the provider's test result and opens it from a
        ' temporary PDF. Any failure is shown, not thrown.
        Try
            Dim pdfFileContents = clArchiveStorage.ReadAllBytes(spoolerEntry.DocumentPath)
            Dim at = New clAddress(oDataBlock, spoolerEntry.AddressID)
            Dim country = TranslateLandToISO3166_1(at.Land)
            ' The recipient is rebuilt from the stored clAddress. B0849 is passed between Firma
            ' and Strasse, and the country is converted to ISO 3166-1 first.
            Dim oAdress = New mimevel.ePostApi.LetterRecipient(at.Anrede, at.Titel, at.Vorname, at.Nachname, at.Firma, MakeText(at.GetField("B0849", Nothing)), at.Strasse, at.PLZ, at.Wohnort, country)
            Dim strUploadId = EPostApiInstance.UploadLetter(pdfFileContents, oAdress.GetAddressLines(), oAdress.zipCode, oAdress.city, oAdress.countryISO3166_1, -1, "Test", eTestFlags, True, False, mimevel.ePostApi.ePostApi.EinschreibenModus.None)
            Dim testResultPdfBytes = EPostApiInstance.DownloadTestResult(strUploadId)
            Dim testResultPDFPath = mdTemporaryFiles.GetTemporaryFileName(".pdf", True, "", "").BuildUp()
            clArchiveStorage.WriteAllBytes(testResultPDFPath, testResultPdfBytes)
            ShowFile(testResultPDFPath)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub
End Class

Partial Friend Class clEPostApiMultiUseWrapper
    Private mEPostApi As mimevel.ePostApi.ePostApi
    Private mbLoggedIn As Boolean = False
    Const vendorID = "<VENDOR-ID>"
    Const targetSystem = mimevel.ePostApi.ePostApi.SystemType.PostOne
    Public Sub New(config As clEBriefEPost.EPostConfig)
        ' With Nothing the stored EPostConfig.Instance is used; the API client is then created
        ' right away in the constructor.
        If config Is Nothing Then
            config = clEBriefEPost.EPostConfig.Instance
        End If
        LoginToEBrief(config)
    End Sub

    Friend Shared Sub CheckCredentials(config As clEBriefEPost.EPostConfig)
        ' Building a wrapper is the check itself: any exception raised while creating the API
        ' client with these credentials reaches the caller.
        Dim dummy = New clEPostApiMultiUseWrapper(config)
    End Sub

    Private Sub LoginToEBrief(config As clEBriefEPost.EPostConfig)
        ' The client is bound to the fixed vendor id, the account's ekp, password and secret, and
        ' the PostOne target system.
        mEPostApi = New mimevel.ePostApi.ePostApi(vendorID, config.ekp, config.password, config.secret, targetSystem)
    End Sub

    ''' <summary>
    ''' Führt einen Upload durch.
    ''' </summary>
    Friend Function UploadLetter(ByVal fileBytes() As Byte, ByVal addressLabelLines As String(), ByVal zip As String, ByVal city As String, ByVal countryISO3166_1 As String, ByVal batchID As Integer, ByVal uploadID As String, ByVal testFlags As mimevel.ePostApi.ePostApi.enTestFlags, ByVal color As Boolean, ByVal duplex As Boolean, ByVal einschreibenModus As mimevel.ePostApi.ePostApi.EinschreibenModus) As String
        Return mEPostApi.UploadLetter(fileBytes, addressLabelLines, zip, city, countryISO3166_1, batchID, uploadID, testFlags, color, duplex, einschreibenModus)
    End Function

    ''' <summary>
    ''' Briefe eines Auftrags: die E-Brief-Spooler-Einträge des Batches mit dem Anlagedatum ihres Briefs beim
    ''' Anbieter; mit onlyOlderThan nur die vorher angelegten.
    ''' </summary>
    Friend Function ListFolder(batchId As String, onlyOlderThan As Date?) As List(Of mimevel.ePostApi.ePostApi.LetterInfo)
        Dim lstResult As New List(Of mimevel.ePostApi.ePostApi.LetterInfo)
        ' A pooled data block is borrowed for the spooler read and given back at End Using.
        Using pooledBlock = clDataBlockPool.Acquire("clEPostApiMultiUseWrapper.ListFolder")
            For Each oEntry In clBaseSpooler.GetSpoolerEntriesByBatchId(Of clSpool)(pooledBlock.DataBlock, batchId)
                ' Entries without JobID have no letter and are skipped; every other entry costs
                ' one status query.
                If IsEmpty(oEntry.JobID) Then Continue For
                Dim oStatus = GetLetterStatus(MakeInt(oEntry.JobID))
                ' Keeps only letters created strictly before onlyOlderThan; an equal date is
                ' dropped.
                If onlyOlderThan.HasValue AndAlso oStatus.createdDate >= onlyOlderThan.Value Then Continue For
                lstResult.Add(New mimevel.ePostApi.ePostApi.LetterInfo With {.LetterID = oEntry.JobID, .Datum = oStatus.createdDate})
            Next
        End Using
        Return lstResult
    End Function

    Friend Function GetLetterStatus(nLetterID As Integer) As mimevel.ePostApi.ePostApi.LetterStatus
        Return mEPostApi.QueryLetterStatus(nLetterID)
    End Function

    Friend Shared Function ActivateAccount(frmParent As clFormWrapper, config As clEBriefEPost.EPostConfig) As Boolean
        ' Flow: request the SMS, ask for its code, set a generated password with it to receive a
        ' secret, prove both by logging in, then store them. A refused SMS request, a cancelled
        ' dialog or an empty code returns False and saves nothing.
        Dim tempApi As New mimevel.ePostApi.ePostApi(vendorID, config.ekp, targetSystem)
        If tempApi.RequestPasswordChangeSMS Then
            Dim newPw = mdEService.GenerateRandomPassword(4, 4, 2, 2, Nothing)
            Dim authToken As String = String.Empty
            If TextInputBox(frmParent, _T("Aktivierungscode", Nothing), _T("Code aus der Aktivierungs-SMS", Nothing), authToken, Nothing, Nothing) <> DialogResult.OK OrElse IsEmpty(authToken) Then
                Return False
            End If
            Dim secret = tempApi.SetPassword(newPw, authToken)
            If IsNotEmpty(secret) Then
                Try
                    ' The login test runs on a fresh client created from the ekp only.
                    Dim tempApi1 = New mimevel.ePostApi.ePostApi(vendorID, config.ekp, targetSystem)
                    If tempApi1.Login(newPw, secret) Then
                        ' config changes and is saved only after the login succeeds. An already
                        ' built wrapper and the cached EPostConfig.Instance object keep their old
                        ' values.
                        config.password = newPw
                        config.secret = secret
                        config.Save()
                        ShowInfo(frmParent, _T("Registrierung Erfolgreich", Nothing), _T("Die Änderungen wurden erfolgreich gespeichert", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                        Return True
                    Else
                        ShowError(frmParent, _T("Registrierung fehlgeschlagen", Nothing))
                    End If
                Catch ex As Exception
                    ShowError(frmParent, _T("Registrierung fehlgeschlagen", Nothing), ex.Message, Nothing, Nothing)
                End Try
            End If
        End If
        Return False
    End Function

    Friend Function DownloadTestResult(strLetterID As String) As Byte()
        ' Returns the provider's test output for an id returned by UploadLetter called with test
        ' flags.
        Return mEPostApi.DownloadTestResult(strLetterID)
    End Function
End Class
