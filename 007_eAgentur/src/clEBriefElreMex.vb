' Connects the e-letter batch workflow to a remote letter service. A batch ID carries the
' service's numeric job (process) number in parentheses, and each remote action recovers that
' number with ProcessIdFromBatchID. The outer class translates remote job and document states into
' the numbered German status texts kept on spool entries and shown in grids. It also runs the
' pre-submit checks (cancel errored letters, accept warnings) before releasing a job, and it
' cancels or deletes jobs. The nested helper wraps an eBriefApi client that is built and logged in
' on first use, opens a job in BeginBatch, uploads PDFs into it and closes it with Commit. A
' one-second cache in the helper lets a repeated status query for the same job reuse the previous
' answer.
Imports eAgentur.clEBriefBase

Imports System.Text.RegularExpressions

Imports eAgentur.Net.Tools.Utilities

Imports mimevel.apiclient.elreMex

Imports elreMex.eBrief.Api

Public Class clEBriefElreMex
    Inherits clEBriefCommonBase

    ''' <summary>
    ''' One status dialog per instance, reused between calls and recreated when it was never built
    ''' or has been closed and disposed.
    ''' </summary>
    Private frmStatusDialog As frmEBriefStatusDialog = Nothing

    ''' <summary>
    ''' Passed to the eBriefApi constructor when the client is built; it is private, and no
    ''' assignment in this class changes it from False.
    ''' </summary>
    Private Shared gmbStaging As Boolean = False

    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefElreMex", Microsoft.Extensions.Logging.LogLevel.Information)

    ''' <summary>
    ''' Shared by all instances for the process lifetime and by both helper factories below, so
    ''' after one account-format error has been shown, later format errors stay silent.
    ''' </summary>
    Private Shared errorShown As Boolean = False
    ''' <summary>
    ''' Not anchored, with an optional letters-and-slash prefix that is ignored. The username must
    ''' be "D" plus eight digits, and the password must start with '°'. Example:
    ''' "kunde/D12345678/°abc" gives username "D12345678" and pwd "°abc", where the '°' is kept.
    ''' </summary>
    Private Shared gmEBriefAccountUsernamePwdRegex As Regex = New Regex("(?<unusedCustomerRef>[a-zA-Z]+/)?(?<username>D\d{8})/(?<pwd>°.*)")


    ''' <summary>
    ''' Fixed provider name handed to the base class for batch handling.
    ''' </summary>
    Friend Overrides Function GetBatchProviderName() As String
        Return "clElreMex-Batch"
    End Function

    ''' <summary>
    ''' Spool entries of this provider are filed under the class name; PreSubmitBatch filters with
    ''' the same GetType(...).Name, so the two must stay in step.
    ''' </summary>
    Public Overrides Function GetSpoolEntryTypeName() As String
        Return GetType(clEBriefElreMex).Name
    End Function

    ''' <summary>
    ''' No provider-specific features; every query is answered by the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Supports(feature As clEBriefBase.Feature) As Boolean
        Get
            Return MyBase.Supports(feature)
        End Get
    End Property



    ''' <summary>
    ''' Fetches the current helper before the dialog opens; the returned helper is discarded. A form
    ''' that is still visible is brought to the front instead of being shown a second time.
    ''' </summary>
    Public Overrides Sub ShowExtendedSettingsDialog()
        GetCurrentPinEBriefHelper()
        If frmStatusDialog Is Nothing OrElse frmStatusDialog.IsDisposed Then
            frmStatusDialog = New frmEBriefStatusDialog
        End If
        If frmStatusDialog.Visible Then
            frmStatusDialog.BringToFront()
        Else
            frmStatusDialog.Show()
        End If

    End Sub

    Friend Overrides Function GetAccountConfigDialog() As Form
        Return New frmEBriefElreMexAccountConfiguration()
    End Function

    ''' <summary>
    ''' Rewrites the ByRef status text from the remote job state. It returns early with the text
    ''' unchanged for an invalid batch ID, for the two local-queue states (100 and 103), and for any
    ''' 990 text. A 990 text marks a job that no longer exists on the server, so once it is set,
    ''' later refreshes send no more remote queries for that batch.
    ''' </summary>
    Protected Overrides Sub UpdateProcessStatusText(batchID As String, strAccountAndPassword As String, ByRef processStatusText As String)
        If Not IsValidBatchId(batchID) Then
            Return
        End If
        If processStatusText = "100 - Lokale Warteschlange" OrElse processStatusText = "103 - Lokale Warteschlange Sofortdruck" Then 'Order wird noch lokal gesammelt. Der Versand beim Dienstleister amn wurde noch gar nicht gestartet.
            Return
        End If

        If processStatusText.StartsWith("990 -") Then
            Return
        End If

        Try
            ' Goes through the helper's one-second cache, so two refreshes of the same process
            ' within a second share one server answer.
            Dim jobStatus = Me.GetPinEBriefHelper(strAccountAndPassword).GetJobStatusCodeByProcessId(ProcessIdFromBatchID(batchID))

            ' The raw server status is stored first and then replaced by the matching branch
            ' below.
            processStatusText = jobStatus

            ' Remote statuses arrive as strings and are compared to enum member names. Example:
            ' "READY_FOR_DISTRIBUTION" becomes "120 - Freigegeben", and CLOSED, INVOICE_CREATED
            ' and INVOICE_EXPORTED all become "900 - Abgerechnet".
            If jobStatus = mimevel.apiclient.elreMex.JobStatusCode.USER_CONFIRMATION_REQUESTED.ToString() Then
                processStatusText = "115 - Warte auf Freigabe"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.SYSTEM_SENDING_REQUEST.ToString() Then
                processStatusText = "115 - Warte auf Freigabe"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.CLOSED.ToString() Then
                processStatusText = "900 - Abgerechnet"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.DELETED.ToString() Then
                processStatusText = "600 - Gelöscht"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.READY_FOR_DISTRIBUTION.ToString() Then
                processStatusText = "120 - Freigegeben"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.CREATED.ToString() Then
                processStatusText = "125 - Dokumente werden verarbeitet"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.GROUPING_RUNNING.ToString() Then
                processStatusText = "125 - Dokumente werden verarbeitet"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.ORDERING_RUNNING.ToString() Then
                processStatusText = "125 - Dokumente werden verarbeitet"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.MAILING_RUNNING.ToString() Then
                processStatusText = "126 - Dokumente verarbeitet"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.CANCELED.ToString() Then
                processStatusText = "920 - Storniert"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.INVOICE_CREATED.ToString() Then
                processStatusText = "900 - Abgerechnet"
            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.INVOICE_EXPORTED.ToString() Then
                processStatusText = "900 - Abgerechnet"
            ElseIf processStatusText = mimevel.apiclient.elreMex.JobStatusCode.PRINTING_RUNNING.ToString() Then
                processStatusText = "250 - Im Druck"
            ElseIf processStatusText = mimevel.apiclient.elreMex.JobStatusCode.PRINTING_ERROR_RESTARTED.ToString() Then
                processStatusText = "250 - Im Druck"
            ElseIf processStatusText = mimevel.apiclient.elreMex.JobStatusCode.USER_WAIT_FOR_SHOPPING.ToString() Then
                processStatusText = "115 - Warte auf Freigabe"
            Else
                processStatusText = "500 - Fehler:  " & jobStatus
            End If
        Catch ex As ServiceModel.ProtocolException
            ' The server reports a missing job only through the text of the protocol exception, so
            ' the message prefix is the sole test for that case.
            If ex.Message.StartsWith("No row with the given identifier exists[ebriefPersistence.Entities.PortalProcessJob#") Then
                If processStatusText.StartsWith("990 - ") Then
                    'alls ok
                Else
                    ' Example: a previous text "120 - Freigegeben" becomes the 990 message ending
                    ' in "Letzter Status: 120 - Freigegeben". Because of the early 990 check, this
                    ' branch runs at most once per batch.
                    processStatusText = $"990 - Statusaktualisierung nicht möglich - Der Auftrag ist am Server nicht mehr länger vorhanden. Letzter Status: {processStatusText}"
                End If
                Return
            End If
            ' Any other protocol error is shown to the user, and the status text keeps its
            ' previous value because the failing call comes before the assignment.
            mdTools.ShowError(ex, mdGlobals._T("eBriefElreMex: UpdateProcessStatusText Fehler", Nothing), True)

        Catch ex As Exception

            mdTools.ShowError(ex, mdGlobals._T("eBriefElreMex: UpdateProcessStatusText Fehler", Nothing), True)
        End Try

    End Sub


    ''' <summary>
    ''' Refreshes one row of the batch grid. The batch ID comes from column 0 and the current text
    ''' from the "Status" cell. A batch ID without "(number)" has no remote job yet, so its text is
    ''' reset to the local queue state; the result is written back to the cell either way.
    ''' </summary>
    Public Sub UpdateDataGridStatusColumnForProcess(row As DataGridViewRow)

        Dim status As String = row.Cells("Status").Value.ToString()

        Dim batchID As String = GetBatchIDFromBatchListRow(row)
        If IsValidBatchId(batchID) Then
            Dim processId As Long = ProcessIdFromBatchID(batchID)

            ' Each batch is queried with the account recorded for it, not with the current
            ' account.
            Dim strEBriefAccount As String = GetEBriefAccountByBatchId(batchID)
            UpdateProcessStatusText(batchID, strEBriefAccount, status)
        Else
            status = $"100 - Lokale Warteschlange" 'Order wird noch lokal gesammelt. Der Versand beim Dienstleister amn wurde noch gar nicht gestartet.
        End If

        row.Cells("Status").Value = status
    End Sub


    ''' <summary>
    ''' Copies the remote job and document states onto the local spool entries of one batch. A job
    ''' already deleted on the server is skipped unless force is set. The cancel token is checked
    ''' between network steps, and returning early leaves some entries updated and others not.
    ''' </summary>
    Protected Overrides Sub UpdateDocumentSpoolEntry(batchId As String,
                                                     spooledFiles As List(Of clSpool),
                                                     cancelToken As ComponentModel.CancelEventArgs,
                                                     force As Boolean)
        'By default force should be False in order to avoid unnecessary contacting the ebrief backend
        If cancelToken.Cancel Then
            Return
        End If
        ' -1 for a batch ID without a usable process number, so such batches are left alone.
        Dim processId As Long = ProcessIdFromBatchID(batchId)
        If processId > 0 Then
            Try
                Dim eBriefJob As JobDetailsInfo = Me.GetPinEBriefHelperInstanceByBatchId(batchId).GetJobByProcessId(processId)
                ' Job details carry the status as text; it is parsed to the enum so the
                ' comparisons below are typed.
                Dim jobStatus = mimevel.apiclient.elreMex.eBriefApi.ParseJobStatus(eBriefJob.JobStatus)
                If jobStatus <> JobStatusCode.DELETED OrElse force Then
                    If cancelToken.Cancel Then
                        Return
                    End If

                    mdTracer.TraceInfo("Start GetDocumentsByProcessJobId")
                    ' The documents come from the job details fetched above, so no further request
                    ' is made here.
                    Dim documents As ICollection(Of DocumentDetailsInfo) = eBriefJob.Documents
                    If cancelToken.Cancel Then
                        Return
                    End If
                    ' Each spool entry of this batch first gets the job-level text, and that text
                    ' is overwritten by the document-level text when a matching document is found.
                    ' Apart from the CANCELED branch, the change is saved only at the file.Save()
                    ' after a document match.
                    For Each file In spooledFiles
                        If file.BatchID = batchId Then


                            If jobStatus = mimevel.apiclient.elreMex.JobStatusCode.PRINTING_RUNNING Then
                                file.JobStatus = "125 - Dokumente werden verarbeitet" 'this is more like a hack because additional files are added to the batch afterwards
                            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.CANCELED Then
                                file.JobStatus = "600 - Gelöscht"
                                file.Save()
                                'im batchmanager anzeigen dass alle gelöscht wurden
                            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.USER_CONFIRMATION_REQUESTED Then
                                file.JobStatus = "115 - Warte auf Freigabe"
                            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.ORDERING_ERROR_TASK_RESTART Then
                                file.JobStatus = "200 - OK, zum Druck freigegeben"
                            Else
                                ' Job states not mapped here are stored as their bare enum name,
                                ' for example "CLOSED".
                                file.JobStatus = jobStatus.ToString()
                            End If


                            ' Every document of the job is scanned for every spool entry, so the
                            ' work grows with entries times documents.
                            If Not documents Is Nothing Then
                                For Each doc In documents

                                    Dim lastEventCode As String
                                    Dim documentStatusCode As mimevel.apiclient.elreMex.DocumentStatusCode

                                    'parse document ID from Document.Filename
                                    'that value has been set to the filekey when upload
                                    Dim docSplitted As String() = doc.DocumentFileName.Split("|")
                                    Dim properFileKey As String = Nothing
                                    For Each sProperty As String In docSplitted
                                        Dim oProperty As String() = sProperty.Split("=")
                                        ' The name part is compared case-insensitively, and the
                                        ' first "key" with a non-empty value wins.
                                        If oProperty(0).EqualsCI("key") AndAlso oProperty(1).IsNotEmpty Then
                                            properFileKey = oProperty(1)
                                            Exit For
                                        End If
                                    Next

                                    ' The key written during upload is the spool entry ID, so this
                                    ' pairs a local entry with its remote document; unmatched
                                    ' documents change nothing.
                                    If file.ID = properFileKey Then
                                        Dim pinEventCode As DocumentEventCode = mimevel.apiclient.elreMex.eBriefApi.ParseEventCode(doc.LastEvent)
                                        documentStatusCode = mimevel.apiclient.elreMex.eBriefApi.ParseDocumentStatus(doc.DocumentStatus)

                                        ' The last document event picks the branch. Inside
                                        ' PROCESSED, the document status and then the job status
                                        ' refine it, in the order written, so a deleted document
                                        ' wins over any job state.
                                        If pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.ARCHIVE Then
                                            lastEventCode = "900 - Abgeschlossen" ' PrintTaskStatus.COMPLETED
                                        ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.PROCESSED Then
                                            If documentStatusCode = mimevel.apiclient.elreMex.DocumentStatusCode.DELETED Then
                                                lastEventCode = "600 - Gelöscht"
                                            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.INVOICE_EXPORTED Then
                                                lastEventCode = "900 - Abgerechnet"
                                            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.READY_FOR_DISTRIBUTION Then
                                                'wenn schon der eBrief selbst auf im Zustand warte auf Freigabe ist wurde käm keine eingabe vom eAgentur Server benötigt und daher die dokumente manuell akzeptiert
                                                lastEventCode = "115 - Warte auf Freigabe" 'waiting for quality check
                                            ElseIf jobStatus = mimevel.apiclient.elreMex.JobStatusCode.ORDERING_RUNNING Then
                                                ' While the job is ordering, accepted errors and a
                                                ' missing-address article error count as plain
                                                ' waiting (115). Any other document becomes 117,
                                                ' which PreSubmitBatch later finds with its LIKE
                                                ' '117%' filter and offers to accept.
                                                If documentStatusCode = mimevel.apiclient.elreMex.DocumentStatusCode.ACCEPTED_ERROR Then
                                                    lastEventCode = "115 - Warte auf Freigabe" 'waiting for quality check
                                                ElseIf doc.TimestampLastEvent.HasValue AndAlso doc.DocumentErrorCode = "could not determine articles because of address not present" Then
                                                    lastEventCode = "115 - Warte auf Freigabe" 'waiting for quality check
                                                Else
                                                    lastEventCode = "117 - Warnung, warte auf Freigabe" 'waiting for quality check
                                                End If
                                            ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.VALIDATION_SUCCESS Then
                                                lastEventCode = "200 - OK, zum Druck freigegeben" 'waiting for quality check and warn dialog was OK'd
                                            Else
                                                Diagnostics.Trace.WriteLine("lastEventCode=" & doc.LastEvent)
                                                ' Keeps the unexpected event name in parentheses,
                                                ' for example "200 - OK, zum Druck
                                                ' freigegeben(SOMETHING)".
                                                lastEventCode = "200 - OK, zum Druck freigegeben" & "(" & doc.LastEvent & ")"
                                            End If
                                        ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.OUTPUT Then
                                            lastEventCode = "296 - Übertragung zur Druckerei abgeschlossen."
                                        ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.SENT_TO_PRINTER OrElse pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.VALIDATION_SUCCESS Then
                                            lastEventCode = "295 - An Druckerei übertragen"
                                        ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.DELIVERY_ISSUE OrElse
                                               pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.SHIPPED OrElse
                                               pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.RETURNED Then
                                            lastEventCode = "298 - Versandt"
                                        ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.ADDRESS_DETERMIN Then
                                            lastEventCode = "124 - Verarbeitung anstehend"
                                        ElseIf pinEventCode = mimevel.apiclient.elreMex.DocumentEventCode.VALIDATION_MANUAL Then
                                            lastEventCode = "115 - Warte auf Freigabe" 'waiting for quality check
                                        Else
                                            ' Default text from the enum's numeric value: Str puts
                                            ' a leading space before non-negative numbers, so a
                                            ' value of 5 gives " 225 - " plus the readable name.
                                            ' The checks below may replace it, and the deleted job
                                            ' state is tested before the document states.
                                            lastEventCode = Str(220 + pinEventCode) & " - " & GetReadableEventCode(pinEventCode)
                                            Dim portalProcessJob = jobStatus
                                            If portalProcessJob = mimevel.apiclient.elreMex.JobStatusCode.DELETED Then
                                                lastEventCode = "600 - Gelöscht"
                                            ElseIf documentStatusCode = mimevel.apiclient.elreMex.DocumentStatusCode.DELETED Then
                                                lastEventCode = "600 - Gelöscht"
                                            ElseIf documentStatusCode = mimevel.apiclient.elreMex.DocumentStatusCode.ERROR_ACCEPTED Then
                                                lastEventCode = "255 - Freigegeben mit Warnung"
                                            ElseIf documentStatusCode = mimevel.apiclient.elreMex.DocumentStatusCode.ERROR_HAS_ERROR Then
                                                lastEventCode = "117 - Warnung, warte auf Freigabe"
                                            ElseIf documentStatusCode = mimevel.apiclient.elreMex.DocumentStatusCode.CREATED Then
                                                lastEventCode = "124 - Verarbeitung anstehend"
                                            End If
                                        End If

                                        ' Stores the remote document ID on the spool entry;
                                        ' AcceptDocumentWarning in PreSubmitBatch and CancelLetter
                                        ' in CancelBatch use this value later.
                                        file.JobID = doc.Id.ToString
                                        file.JobStatus = lastEventCode
                                        file.Save()
                                    End If
                                Next ' letter
                                ' Cancellation is also honoured after each entry's document scan.
                                If cancelToken.Cancel Then
                                    Return
                                End If
                            End If
                        End If

                    Next
                End If
            Catch ex As Exception
                ' Any failure stops the rest of the batch and is reported with its batch ID;
                ' entries already saved keep their new status.
                mdTools.ShowError(ex, mdGlobals._TF("BatchID: {0}", batchId))
            End Try


        End If


    End Sub

    ''' <summary>
    ''' Batch IDs have the form RunID(processId). Example: "R5(42)" splits to "42)", and TrimEnd
    ''' gives 42. A missing '(' or a non-numeric part gives -1; for "A(B)(7)" the second part is
    ''' "B", so the result is -1.
    ''' </summary>
    Public Shared Function ProcessIdFromBatchID(batchId As String) As Long
        Dim processId As Long = -1
        If batchId.Contains("("c) = False Then 'sollte immer enthalten sein. Wenn "(" nicht gefunden wird oder -1 zurückgibt, war irgendwas mit aus dem Forst
            Return -1
        End If

        'MassActionRunID(processID)
        Dim processIDAsString As String = batchId.Split("(")(1).TrimEnd(")"c)

        If Long.TryParse(processIDAsString, processId) = False Then
            Return -1
        End If
        Return processId
    End Function

    ''' <summary>
    ''' Set so high that in practice one remote job holds every document of a batch.
    ''' </summary>
    Protected Overrides ReadOnly Property MaximumDocumentsPerBatch As Integer
        Get
            Return 999999
        End Get
    End Property


    ''' <summary>
    ''' Returns the base class's current helper typed as IPinEBriefHelper, so the service-specific
    ''' calls below can be made on it.
    ''' </summary>
    Public Function GetCurrentPinEBriefHelper() As IPinEBriefHelper
        Return Me.GetCurrentEBriefHelper()
    End Function

    ''' <summary>
    ''' Resolves the account stored for the batch and returns the helper for that account.
    ''' </summary>
    Public Function GetPinEBriefHelperInstanceByBatchId(BatchId As String) As IPinEBriefHelper
        Return Me.GetPinEBriefHelper(GetEBriefAccountByBatchId(BatchId.ToString))
    End Function

    Public Function GetPinEBriefHelper(strAccountAndPassword As String) As IPinEBriefHelper
        Return Me.GetEBriefHelper(strAccountAndPassword)
    End Function



    ''' <summary>
    ''' Builds a helper from an account string matched by the regex above. On a format mismatch the
    ''' username and password are left empty, and the helper constructor then throws
    ''' clEBriefException. A password of the form "°$:" plus data is passed through AES decryption;
    ''' any other password, including its leading '°', is used as it stands.
    ''' </summary>
    Public Overrides Function CreateEBriefHelperInstance(strAccountAndPassword As String) As IEBriefCommonHelper
        Dim uid = Settings.DBProps.UID.Value
        Dim currentUserName As String = mdActiveDirectory.GetUserName()
        Dim username As String
        Dim password As String
        If Not strAccountAndPassword Is Nothing Then 'string kommt aus sp-batch, z.b.: kunde/D00000000/°passwort

            Dim ebriefAccountUsernamePasswordMatch As Match = gmEBriefAccountUsernamePwdRegex.Match(strAccountAndPassword)
            If Not ebriefAccountUsernamePasswordMatch.Success Then
                If errorShown = False Then
                    mdTools.ShowError(mdGlobals._T("Der ELREMEX eBrief Benutzername (aus sp-batch) wird in folgendem Format erwartet: D00000000", Nothing))
                    errorShown = True 'just show this error once to not annoy the user.
                End If

                username = ""
                password = ""
            Else

                username = ebriefAccountUsernamePasswordMatch.Groups("username").Value

                password = ebriefAccountUsernamePasswordMatch.Groups("pwd").Value
            End If
        End If

        If password.StartsWith("°$:") Then
            ' Example: a captured value "°$:XYZ" hands "XYZ" to DecryptSavedPasswordAes.
            password = clCryptoAPI.DecryptSavedPasswordAes(password.Substring("°$:".Length))
        End If

        Dim decryptedPassword = password

        Return New clPinEBriefHelperImpl(username, decryptedPassword)

    End Function



    ''' <summary>
    ''' An alternative factory that splits the account on '/' into at most three parts, so a
    ''' password may itself contain '/'. Example: "c/D12345678/a/b" gives the password "a/b".
    ''' Without an account string, the account and password are read from the database settings.
    ''' </summary>
    Public Function CreatePinEBriefHelperInstance(strAccountAndPassword As String) As IPinEBriefHelper
        Dim uid = Settings.DBProps.UID.Value
        Dim username As String = mdActiveDirectory.GetUserName()
        Dim password As String


        If Not strAccountAndPassword Is Nothing Then 'string kommt aus sp-batch, z.b.: kunde/D00000000/passwort
            Dim oParts() As String = strAccountAndPassword.Split(New Char() {"/"c}, 3)
            If oParts.Length < 3 Then
                If errorShown = False Then
                    mdTools.ShowError(mdGlobals._T("Der ELREMEX eBrief Benutzername (aus sp-batch) wird in folgendem Format erwartet: vendor-CUSTOMER/D00000000", Nothing))
                    errorShown = True 'just show this error once to not annoy the user.
                End If

                username = ""
                password = ""
            Else
                Dim customerRef As String = oParts(0)
                username = oParts(1)
                password = oParts(2)
            End If
        Else
            Dim ebriefAccount As String = Settings.DBProps.EBriefProviderAccount
            password = Settings.DBProps.EBriefProviderPassword

            ' The settings account is expected in two parts, reference and username; any other
            ' part count shows the one-time format error.
            Dim ebriefAccountUsernamePasswordParts As String() = ebriefAccount.Split("/"c)

            If ebriefAccountUsernamePasswordParts.Length = 2 Then 'old format wie im settings pane aber ohne password

                Dim customerRef = ebriefAccountUsernamePasswordParts(0)
                username = ebriefAccountUsernamePasswordParts(1)
            Else
                If errorShown = False Then
                    mdTools.ShowError(mdGlobals._T("Der ELREMEX eBrief Benutzername wird in folgendem Format erwartet: vendor-CUSTOMER/D00000000", Nothing))
                    errorShown = True 'just show this error once to not annoy the user.
                End If
            End If
        End If


        Return New clPinEBriefHelperImpl(password, "test")
    End Function

    ''' <summary>
    ''' The provider job ID is the process number of the upload helper's current job.
    ''' </summary>
    Public Overrides Function GetProviderJobId() As String
        Return Me.GetUploadEBriefHelper().CurrentProcessID.ToString
    End Function

    ''' <summary>
    ''' Document grid rows hold the batch ID in column 0 and the remote document ID in column 1.
    ''' </summary>
    Public Sub AcceptDocumentWarning(row As DataGridViewRow)
        Dim batchId As String = GetBatchIDFromDocumentListRow(row)
        Dim documentId As Long = GetDocumentIdFromDocumentListRow(row)
        Me.AcceptDocumentWarning(batchId, documentId)
    End Sub
    ''' <summary>
    ''' DBNull in column 1 means the service has not yet assigned an ID; RowDoubleClicked and
    ''' GetEventHistoryForDocument test for the resulting -1 or non-positive value.
    ''' </summary>
    Private Function GetDocumentIdFromDocumentListRow(row As DataGridViewRow) As Long
        If row.Cells(1).Value Is DBNull.Value Then
            Return -1
        Else
            Return CType(row.Cells(1).Value, Long)
        End If
    End Function
    Private Function GetBatchIDFromDocumentListRow(row As DataGridViewRow) As String
        Return row.Cells(0).Value
    End Function
    Private Function GetBatchIDFromBatchListRow(row As DataGridViewRow) As String
        Return row.Cells(0).Value
    End Function

    ''' <summary>
    ''' Acceptance goes through the helper of the batch's own account.
    ''' </summary>
    Public Sub AcceptDocumentWarning(batchId As String, documentId As Long)
        Me.GetPinEBriefHelperInstanceByBatchId(batchId).AcceptDocumentWarning(documentId)
    End Sub


    ''' <summary>
    ''' Runs before a batch is released and returns False to stop the release. The remote job must
    ''' be waiting for the user. The spool entries are then refreshed, errored letters may be
    ''' cancelled, and warned letters are accepted. bAcceptWarnings is ByRef, so a caller handling
    ''' several batches asks the warning question once and reuses the answer.
    ''' </summary>
    Friend Function PreSubmitBatch(oParent As Form, batchId As String, ByRef bAcceptWarnings As Boolean?) As Boolean
        'loop thru all the failed job and ask to mark as cancel
        Dim status As String = GetPinEBriefHelperInstanceByBatchId(batchId).GetJobStatusCodeByProcessId(Me.ProcessIdFromBatchID(batchId))

        ' Compares against the raw status names. Any other state, such as processing still
        ' running, is refused with a retry hint.
        If Not status = "USER_CONFIRMATION_REQUESTED" AndAlso Not status = "USER_WAIT_FOR_SHOPPING" Then
            frmIndeterminatedProgress.ShowMessageBox(
                oParent,
                mdGlobals._T("Der Auftrag wurde beim Dienstleister noch nicht vollständig verarbeitet" & vbCrLf &
                             "und kann daher im Moment nicht freigegeben werden." & vbCrLf &
                             "Bitte versuchen Sie es in einigen Sekunden nochmals"),
                mdGlobals._T("eBrief-System"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                MessageBoxDefaultButton.Button1)
            Return False
        End If

        Dim errArgs As New ComponentModel.CancelEventArgs()
        'notwendig für updategetBatchProviderJobStatus()
        Dim dt As New DataTable
        ' force is True so that even a job marked deleted is synced; the filled DataTable is not
        ' used afterwards.
        UpdateDocumentListOfBatch(dt, {batchId.ToString}, OrderType.Active, errArgs, True) 'tote lmengen spalten die für getBatchProviderJobStatus() nicht benötigt werden

        Dim oDB1 As clDataBlock = clDataEngine.GetNewDataBlock("clEBriefElreMex.PreSubmitBatch")

        ' Selects this provider's spool entries whose C5804 value matches "500 - Fehler: %" and
        ' whose C5802 value equals the batch ID.
        Dim failedDocumentEntries As List(Of clSpool) = clEBriefSpooler.GetSpoolerEntries(oDB1, {"C5000"},
                                                                                 GetType(clEBriefElreMex).Name, Sub(osql1)
                                                                                                                  osql1.AddSimpleWhereClause("C5804", "500 - Fehler: %", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Like, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                  osql1.AddSimpleWhereClause("C5802", batchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                              End Sub,
                                                                               Nothing)


        ' Declining leaves the errored letters in the job, and the method still goes on to the
        ' warnings and can return True.
        If failedDocumentEntries.Count > 0 Then
            If frmIndeterminatedProgress.ShowMessageBox(
                 oParent,
                 mdGlobals._T("Einige Briefe dieses Auftrags haben Fehler. Sollen diese storniert werden um fortzufahren?"),
                 mdGlobals._T("Briefe mit Fehlern"),
                 MessageBoxButtons.YesNo,
                 MessageBoxIcon.Error,
                 MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                For Each failedDocument As clSpool In failedDocumentEntries 'ImageEntries

                    logger.Debug($"Submit Batch: Documents with errors -> CancelDocument {failedDocument.BatchID} document.id={failedDocument.JobID}")
                    ' Cancels by the local spool entry ID within the batch; the remote document ID
                    ' is only logged.
                    Me.CancelDocument(batchId, failedDocument.ID, True)
                Next
            End If
        End If

        Dim failedDocumentWarnings As List(Of clSpool) = clEBriefSpooler.GetSpoolerEntries(oDB1, {"C5000"},
                                                                                 GetType(clEBriefElreMex).Name, Sub(osql1)
                                                                                                                  ' Selects entries whose SP_JobStatus starts with 116
                                                                                                                  ' or 117, matching the 117 warning text set in
                                                                                                                  ' UpdateDocumentSpoolEntry.
                                                                                                                  osql1.AddComplexWhereClause("CASE WHEN SP_JobStatus LIKE '116%' OR SP_JobStatus LIKE '117%' THEN 'true' ELSE 'false' END", "true", "HasWarning", enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND)

                                                                                                                  osql1.AddSimpleWhereClause("C5802", batchId, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                              End Sub,
                                                                               Nothing)

        If failedDocumentWarnings.Count > 0 Then
            Dim doAccetpWarnings As DialogResult
            ' The dialog appears only when the caller has no earlier answer. "No" returns False
            ' and leaves bAcceptWarnings empty; "Yes" stores True for later batches.
            If Not bAcceptWarnings.HasValue Then
                doAccetpWarnings =
                frmIndeterminatedProgress.ShowMessageBox(
                     oParent,
                     mdGlobals._T("Einige Briefe dieses Auftrags haben Warnungen. Diese trotzdem freigeben und Fortfahren?"),
                     mdGlobals._T("Briefe mit Warnungen"),
                     MessageBoxButtons.YesNo,
                     MessageBoxIcon.Warning,
                     MessageBoxDefaultButton.Button2)
                If doAccetpWarnings = DialogResult.No Then
                    Return False
                End If
                bAcceptWarnings = (doAccetpWarnings = DialogResult.Yes)
            End If

            ' A caller that passed False skips acceptance, but the method still returns True.
            If bAcceptWarnings Then

                For Each failedDocument As clSpool In failedDocumentWarnings 'ImageEntries
                    logger.Debug($"Submit Batch: Documents with Warnings -> AcceptDocumentWarning {failedDocument.BatchID} document.id={failedDocument.JobID}")
                    ' JobID holds the remote document ID as text, and it is converted to Long for
                    ' the call.
                    Me.AcceptDocumentWarning(failedDocument.BatchID, failedDocument.JobID)
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Refuses the release when any spool entry of the batch started 12 or more days ago. Otherwise
    ''' it sets the remote job ready for distribution.
    ''' </summary>
    Protected Friend Overrides Sub SubmitBatch(oDataBlock As clDataBlock, strBatchId As String, oProgress As clProgressCallback)
        Dim processId As Long = ProcessIdFromBatchID(strBatchId)

        For Each oSpool As clSpool In Me.GetSpoolerEntryByBatchId(strBatchId)
            ' TimeSpan(12, 0, 0, 0) is 12 days. Example: an entry started 13 days ago is at or
            ' before the cut-off, so the info message is shown and nothing is sent.
            If oSpool.Startdatum <= DateTime.Now.Subtract(New TimeSpan(12, 0, 0, 0)) Then
                mdTools.ShowInfo(oProgress?.Parent, _T("Freigabe nicht möglich"), _TF("Der Auftrag mit der Nummer {0} kann nicht mehr freigegeben werden da der Briefdienstleister die hochgeladenen Dokumente nach ca 12 Tagen automatisch löscht", processId))
                Return
            End If
        Next

        logger.Debug("SubmitBatch processID=" & processId.ToString)
        Me.GetPinEBriefHelperInstanceByBatchId(strBatchId).SetProcessToReadyForDistribution(processId)

    End Sub

    ''' <summary>
    ''' Cancels the batch in three steps: a batch-level cancel when the helper supports it, a remote
    ''' cancel per letter that has a JobID, and deletion of the whole remote process. Each entry of
    ''' the batch is marked "600 - Gelöscht" and saved even without a remote cancel. Per-entry
    ''' errors are logged and do not stop the loop.
    ''' </summary>
    Protected Friend Overrides Sub CancelBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
        Dim batchId As String = strBatchID
        logger.Debug("CancelBatch processID=" & batchId.ToString)


        Dim eBriefHelper = Me.GetEBriefHelperInstanceByBatchId(batchId)

        If TypeOf eBriefHelper Is IEBriefBatchReleaseHelper Then
            DirectCast(eBriefHelper, IEBriefBatchReleaseHelper).BatchCancel(batchId)
        End If
        Me.DoForBatch(GetSpoolEntryTypeName(), batchId, oProgress, Sub(oDataBlock1 As clDataBlock, document As clSpool)
                                                                       Try
                                                                           If document.BatchID = batchId.ToString() Then
                                                                               If document.JobID Is Nothing Then
                                                                                   mdLogger.LogError("clEBriefPinAAG.DoForBatch", "document has no job id. Skipping remote CancelLetter", Nothing)
                                                                               Else
                                                                                   eBriefHelper.CancelLetter(batchId, document.JobID, False)
                                                                               End If
                                                                               document.JobStatus = "600 - Gelöscht"
                                                                               document.Save()
                                                                           End If
                                                                       Catch ex As Exception
                                                                           mdLogger.LogException("clEBriefPinAAG.DoForBatch", ex)
                                                                       End Try
                                                                   End Sub)
        ' The process is deleted only after every letter has been handled.
        Dim processId As Long = ProcessIdFromBatchID(batchId)
        Me.GetPinEBriefHelperInstanceByBatchId(batchId).DeleteProcess(processId)

    End Sub
    ''' <summary>
    ''' Borrows a pooled data block, which the Using block hands back after the query.
    ''' </summary>
    Public Function GetSpoolerEntryByBatchId(strId As String) As List(Of clSpool)
        Using oDataBlock = clDataBlockPool.Acquire(NameOf(clEBriefElreMex))
            Return Me.GetSpoolerEntryByBatchId(oDataBlock.DataBlock, strId)
        End Using
    End Function
    Public Function GetSpoolerEntryByBatchId(oDataBlock As clDataBlock, strId As String) As List(Of clSpool)
        Return clBaseSpooler.GetSpoolerEntriesByBatchId(Of clSpool)(oDataBlock, strId)
    End Function

    ''' <summary>
    ''' A batch ID is valid when it contains '(' and yields a process number above zero, so "X(0)"
    ''' and "X(-3)" are rejected.
    ''' </summary>
    Friend Overrides Function IsValidBatchId(batchID As String) As Boolean
        If batchID.Contains("("c) = False Then
            Return False 'batchID = JobID
        End If
        Dim processId = ProcessIdFromBatchID(batchID)
        Return processId > 0
    End Function
    ''' <summary>
    ''' Accepts any text that parses as a Long, including zero and negative numbers.
    ''' </summary>
    Friend Shared Function IsValidProcessId(processID As String) As Boolean
        Dim processIDIsLong As Long = 0
        Return Long.TryParse(processID, processIDIsLong)
    End Function

    ''' <summary>
    ''' Opens the service's marked-up PDF of one document. It throws when the row has no remote ID
    ''' yet, shows an error when the server no longer has the file content, and otherwise decodes
    ''' the base64 content into a temporary .pdf file and opens it. The lookup uses the current
    ''' helper, not the batch's own account.
    ''' </summary>
    Public Sub RowDoubleClicked(row As DataGridViewRow)
        If GetDocumentIdFromDocumentListRow(row) = -1 Then
            Throw New ApplicationException("Dieses Schreiben hat noch keine ID vom Briefdienstleister erhalten. Die Liste muss nochmal aktualisiert werden.")
        End If
        Try
            Dim documentId As Long = GetDocumentIdFromDocumentListRow(row)
            Dim document As DocumentDetailsInfo = GetCurrentPinEBriefHelper().GetPortalDocumentById(documentId)
            Dim fileResponse As FileResponseInfo = GetCurrentPinEBriefHelper().GetDocumentFileWithMarksById(document.Id)
            If fileResponse.FileContent Is Nothing Then
                mdTools.ShowError(mdGlobals._T("Die Datei ist am Server des Briefdienstleisters nicht mehr verfügbar", Nothing))
                Return
            End If
            Dim tempFileName As String = mdTemporaryFiles.GetTemporaryFileName("PDF", True, "", "").BuildUp()
            If fileResponse IsNot Nothing Then
                IO.File.WriteAllBytes(tempFileName, Convert.FromBase64String(fileResponse.FileContent))
            End If
            mdTools.ShowFile(tempFileName)
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a readable history: billed articles and page count, then all events sorted by time,
    ''' then shipment number and gross price. A non-positive document ID returns an empty string,
    ''' and any error returns the exception text instead of the history.
    ''' </summary>
    Public Function GetEventHistoryForDocument(row As DataGridViewRow) As String
        Dim history As String = ""
        Try
            Dim documentId As Long = GetDocumentIdFromDocumentListRow(row)
            If documentId > 0 Then
                Dim document As DocumentDetailsInfo = GetCurrentPinEBriefHelper().GetPortalDocumentById(documentId)
                If document.Articles IsNot Nothing Then
                    Dim articles As String = ""
                    For Each article As ArticleInfo In document.Articles
                        ' Skips an article of type "PRINTING?" unless it has a non-zero net price.
                        If article.Type <> "PRINTING?" OrElse article.PriceNetto <> 0 Then
                            ' Each article is prepended, so the list is reversed. Example: A then
                            ' B gives "B; A; ".
                            articles = article.Type & "; " & articles
                        End If
                    Next
                    history = history & "Artikel:  " & articles & "Seiten: " & document.NumberPagesPhysical.ToString() & vbCrLf & vbCrLf
                End If
                For Each documentEvent As DocEvent In From x In GetCurrentPinEBriefHelper().GetDocEvents(document.Id)
                                                      Order By x.EventTime
                                                      Select x
                    Dim eventCode As DocumentEventCode = mimevel.apiclient.elreMex.eBriefApi.ParseEventCode(documentEvent.EventCode)
                    history = history & documentEvent.EventTime.ToString() & ": " & GetReadableEventCode(eventCode) & vbCrLf
                Next
                history = history & vbCrLf & "pin Label " & document.ShipmentNumber
                history = history & vbCrLf & "Porto Brutto " & CStr(document.PriceBrutto)
            End If
        Catch ex As Exception
            history = ex.ToString()
        End Try
        Return history
    End Function

    ''' <summary>
    ''' German labels for event codes; codes not listed fall back to the enum member name, so the
    ''' initial "unknown" is replaced on every path.
    ''' </summary>
    Private Shared Function GetReadableEventCode(portalEventCode As mimevel.apiclient.elreMex.DocumentEventCode) As String
        Dim readableText As String = "unknown"
        Select Case portalEventCode
            Case mimevel.apiclient.elreMex.DocumentEventCode.ADDRESS_DETERMIN
                readableText = "Verarbeitung anstehend"
            Case mimevel.apiclient.elreMex.DocumentEventCode.ADDRESS_VERIFICATION
                readableText = "Anschriftsermittlung"
            Case mimevel.apiclient.elreMex.DocumentEventCode.PROCESSED
                readableText = "Verarbeitet"
            Case mimevel.apiclient.elreMex.DocumentEventCode.SORTING
                readableText = "Sortierung im Verteilzentrum"
            Case mimevel.apiclient.elreMex.DocumentEventCode.SENT_TO_PRINTER
                readableText = "295 - An Druckerei übertragen"
            Case mimevel.apiclient.elreMex.DocumentEventCode.ENVELOPED
                readableText = "Kuvertiert"
            Case mimevel.apiclient.elreMex.DocumentEventCode.TRANSFER_TO_PRINTER
                readableText = "Übertragung an Druckerei"
            Case mimevel.apiclient.elreMex.DocumentEventCode.OUTPUT
                readableText = "Im Versandzentrum"
            Case mimevel.apiclient.elreMex.DocumentEventCode.SHIPPED
                readableText = "Im Versand"
            Case mimevel.apiclient.elreMex.DocumentEventCode.ARCHIVE
                readableText = "Zugestellt"
            Case mimevel.apiclient.elreMex.DocumentEventCode.RETURNED
                readableText = "Rückläufer"
            Case Else
                readableText = portalEventCode.ToString()
        End Select
        Return readableText
    End Function

    ''' <summary>
    ''' Checks credentials by building a helper and logging in. An empty text means success;
    ''' otherwise the error message is returned. Empty values fail inside the constructor and are
    ''' reported the same way.
    ''' </summary>
    Friend Shared Function TestCredentials(strUsername As String, strPassword As String) As String

        Dim helper As New clPinEBriefHelperImpl(strPassword, "test")
        Try
            Return helper.TestLogin()
        Catch ex As Exception
            mdLogger.LogError(NameOf(clEBriefElreMex), ex.ToString, Nothing)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Per-account client state: credentials, print options, the lazily built API client, the
    ''' current batch ID from the base class (open between BeginBatch and Commit), and the job
    ''' status cache.
    ''' </summary>
    Friend Class clPinEBriefHelperImpl
        Inherits clEBriefCommonHelperImpl
        Implements IPinEBriefHelper

        ''' <summary>
        ''' Color and duplex are applied to every later UploadPdf of this helper.
        ''' </summary>
        Private mbPrintColor As Boolean = False
        Private mbPrintDuplex As Boolean = False
        Private mbProcessSilent As Boolean = False

        Private Password As String

        Private Username As String = ""
        Private _pinEBriefService As eBriefApi

        ''' <summary>
        ''' Status cache for one process: the number, the time of the server answer, and the answer
        ''' itself.
        ''' </summary>
        Private lastProcessId As Long = -1
        Private lastJobStatusCodeTimestamp As DateTime
        Private lastJobStatusCodeForLastProcessId As String = Nothing

        ''' <summary>
        ''' Leaves the credentials unset; the checks in the parameterized constructor are skipped
        ''' here.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Rejects null or empty values with clEBriefException before anything is stored.
        ''' </summary>
        Public Sub New(strUserName As String, strPassword As String)
            Me.New()
            If String.IsNullOrEmpty(strUserName) Then
                Throw New clEBriefException("ElreMex Username ist leer")
            End If
            If String.IsNullOrEmpty(strPassword) Then
                Throw New clEBriefException("ElreMex Account Passwort ist leer")
            End If

            Me.Username = strUserName
            Me.Password = strPassword
            InitUserNamePassword()
        End Sub

#Region "interface methods"
        Public Overrides Sub SetColorPrint(color As Boolean)
            mbPrintColor = color
        End Sub
        Public Overrides Sub SetDuplexPrint(duplex As Boolean)
            mbPrintDuplex = duplex
        End Sub
        Public Overrides Sub SetImmediatelyPrint(printNow As Boolean)
            mbProcessSilent = printNow
        End Sub
        ''' <summary>
        ''' Accounting IDs are accepted and ignored.
        ''' </summary>
        Public Overrides Sub SetAccountingId(strAttachmentIds As String)
        End Sub

        ''' <summary>
        ''' Builds the client on first use from the "ServiceUrl" setting, or its default, and logs
        ''' in once. Logout drops the instance, so the next access builds a new client and logs in
        ''' again.
        ''' </summary>
        Private ReadOnly Property ElreMexEBriefApi As eBriefApi
            Get
                If _pinEBriefService Is Nothing Then
                    _pinEBriefService = New eBriefApi(mdEService.GetProxy(New Uri(GetAdditionalSetting("ServiceUrl", If(gmbStaging, "https://api.staging.ebrief.de", "https://api.staging.ebrief.de")))), gmbStaging)

                    _pinEBriefService.Login(Username, Password)
                End If
                Return _pinEBriefService
            End Get
        End Property
        ''' <summary>
        ''' Opens one remote job per batch. A second BeginBatch before Commit throws. Notification
        ''' addresses from two settings and one fixed address are lowercased, split on ',' or ';',
        ''' deduplicated and joined with ','. Example: run "MA7" with process 42 gives the batch ID
        ''' "MA7(42)".
        ''' </summary>
        Public Overrides Function BeginBatch(strMassActionRunID As String) As String
            If Not mstrCurrentBatchID Is Nothing Then
                Throw New clEBriefException("Must call Commit() before calling BeginBatch again")
            End If
            Me.InitUserNamePassword()

            Dim notificationAddresses As New List(Of String)
            For Each address As String In {Settings.DBProps.AlwaysBCCTo.Value, Settings.DBProps.EBriefNotificationEMailAddresses.Value, "notifications@provider.example"}
                If address.IsNotEmpty Then
                    notificationAddresses.AddRange(address.ToLower().Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries))
                End If
            Next
            Dim notificationAddressList As String = Join(mdTools.Distinct(notificationAddresses).ToArray(), ",")
            Dim processId As Long = ElreMexEBriefApi.CreateJob(notificationAddressList)

            Me.mstrCurrentBatchID = strMassActionRunID & "(" & CStr(processId) & ")"
            Return mstrCurrentBatchID
        End Function

        ''' <summary>
        ''' Uploads one PDF into the batch's job. The document name "key=...|SrcID=....pdf" is the
        ''' string that UpdateDocumentSpoolEntry parses to find the spool entry again. Zip, city and
        ''' country are sent only for a standard address field; an address error is logged and the
        ''' upload goes on without an address. Returns the remote document ID as text.
        ''' </summary>
        Public Overrides Function UploadPdf(batchID As String, documentKey As String, quellobjektID As String, fileBytes() As Byte, oAddress As clAddress, strSubject As String) As String


            Me.InitUserNamePassword()

            Dim strPortalProcessDocumentProperty As String = $"key={documentKey}|SrcID={quellobjektID}.pdf"


            Dim recipientAddress As AddressInfo = Nothing
            Try
                Dim oLetterReciepientAddress As clLetterRecipientAddress = Nothing
                If Not oAddress.AbwAdressfeld Then
                    oLetterReciepientAddress = clEBriefBase.GetLetterRecipientFromAddress(oAddress)
                End If
                If oLetterReciepientAddress IsNot Nothing Then
                    recipientAddress = New AddressInfo() With {
                        .Zip = oLetterReciepientAddress.strZip,
                        .City = oLetterReciepientAddress.strCity,
                        .Country = oLetterReciepientAddress.strCountryISO3166_1}
                End If
            Catch ex As Exception
                mdLogger.LogException("clEBriefElreMex.UploadPdf", $"Fehler beim parsen der Adresse {oAddress.Identifier.ToString()}, AbwAdressfeld={oAddress.AbwAdressfeld}", ex)
            End Try

            Return ElreMexEBriefApi.AddDocumentToJob(
                ProcessIdFromBatchID(batchID),
                strPortalProcessDocumentProperty,
                documentKey, quellobjektID,
                fileBytes,
                mbPrintColor, mbPrintDuplex,
                recipientAddress).ToString()
        End Function


        ''' <summary>
        ''' Cache hit: same process, and less than one second since the last server answer. A hit
        ''' clears lastProcessId, so the next call fetches again. Example: fetch at 0 s, cached
        ''' reply at 0.3 s, new fetch at 0.5 s.
        ''' </summary>
        Public Function GetJobStatusCodeByProcessId(processID As Long) As String Implements IPinEBriefHelper.GetJobStatusCodeByProcessId
            If lastProcessId = processID AndAlso DateTime.Now.Subtract(lastJobStatusCodeTimestamp).TotalSeconds < 1 Then
                lastProcessId = -1 'reset the cache because the third would be fresh again
                Return Me.lastJobStatusCodeForLastProcessId
            End If
            'only do actual backend call if repeat request took longer than one second.
            'think about the progress dialog which is called two times for each refresh


            Dim sw = New clStopWatch()

            ' Each fetch refreshes all three cache fields for this process.
            lastJobStatusCodeForLastProcessId = ElreMexEBriefApi.GetJobStatus(processID)
            sw.TraceTime("getPortalProcessJobStatusCodeByProcessId ")
            lastProcessId = processID 'cache
            lastJobStatusCodeTimestamp = DateTime.Now 'cache
            Return Me.lastJobStatusCodeForLastProcessId
        End Function
        ''' <summary>
        ''' Full job details including the document list, with the call time traced.
        ''' </summary>
        Public Function GetJobByProcessId(processID As Long) As JobDetailsInfo Implements IPinEBriefHelper.GetJobByProcessId
            Dim sw = New clStopWatch()

            Dim result As elreMex.eBrief.Api.JobDetailsInfo = ElreMexEBriefApi.getJobInfo(processID)
            sw.TraceTime("getPortalProcessJobById ")
            Return result
        End Function
        Public Function GetNumberOfDocumentsByProcessId(processID As Long) As Integer
            Dim result As Integer = ElreMexEBriefApi.getNumberOfDocumentsInJob(processID)
            Return result
        End Function
        ''' <summary>
        ''' The collection from the API is copied into an array for the interface.
        ''' </summary>
        Public Function GetDocumentsByProcessJobId(processID As Long) As elreMex.eBrief.Api.DocumentDetailsInfo() Implements IPinEBriefHelper.GetDocumentsByProcessJobId
            Dim sw = New clStopWatch()

            Dim result As ICollection(Of elreMex.eBrief.Api.DocumentDetailsInfo) = ElreMexEBriefApi.getDocumentsByJobId(processID)
            sw.TraceTime("getPortalDocumentsByProcessJobId ")
            Return result.ToArray()
        End Function
        Public Function getPortalProcessJobById(processID As Long) As elreMex.eBrief.Api.JobDetailsInfo
            Return ElreMexEBriefApi.getJobInfo(processID)
        End Function
        Public Function GetDocumentFileWithMarksById(documentID As Long) As elreMex.eBrief.Api.FileResponseInfo Implements IPinEBriefHelper.GetDocumentFileWithMarksById
            Return ElreMexEBriefApi.getDocumentFileWithMarksByDocId(documentID)
        End Function
        Public Function GetPortalDocumentById(documentID As Long) As elreMex.eBrief.Api.DocumentDetailsInfo Implements IPinEBriefHelper.GetPortalDocumentById
            Return ElreMexEBriefApi.getPortalDocumentByIdAsync(documentID)
        End Function

        ''' <summary>
        ''' Only documentID is used, and it must parse as a Long; the other two parameters have no
        ''' effect.
        ''' </summary>
        Public Overrides Sub CancelLetter(processID As String, documentID As String, bToTrashcan As Boolean)
            ElreMexEBriefApi.DeleteDocuments(New Long() {Long.Parse(documentID)})
        End Sub

        ''' <summary>
        ''' Distributes the whole job; processID must be a numeric process number, and documentID
        ''' has no effect.
        ''' </summary>
        Public Overrides Sub SendLetter(processID As String, documentID As String)
            ElreMexEBriefApi.JobDistribute(New Long() {Long.Parse(processID)})
        End Sub

        ''' <summary>
        ''' Commits or rolls back the current batch's job, then clears the batch ID so that
        ''' BeginBatch may be called again. The base Commit gets True whatever doCommit was.
        ''' </summary>
        Public Overrides Sub Commit(doCommit As Boolean)
            If doCommit Then
                ElreMexEBriefApi.CommitJob(ProcessIdFromBatchID(mstrCurrentBatchID))


            Else
                ElreMexEBriefApi.RollbackJob(ProcessIdFromBatchID(mstrCurrentBatchID))

            End If

            Me.mstrCurrentBatchID = Nothing

            MyBase.Commit(True)
        End Sub
        Protected Overrides Sub Logout()
            _pinEBriefService = Nothing
        End Sub
#End Region

        ''' <summary>
        ''' Empty; the calls to it in BeginBatch and UploadPdf have no effect.
        ''' </summary>
        Private Sub InitUserNamePassword()
        End Sub
        Public Function GetDocEvents(id As Long) As IEnumerable(Of DocEvent) Implements IPinEBriefHelper.GetDocEvents

            Return ElreMexEBriefApi.GetDocEvents(id)

        End Function
        ''' <summary>
        ''' Single IDs are wrapped in one-element arrays for the API.
        ''' </summary>
        Public Sub AcceptDocumentWarning(documentId As Long) Implements IPinEBriefHelper.AcceptDocumentWarning
            ElreMexEBriefApi.AcceptDocuments(New Long() {documentId})
        End Sub
        Public Sub SetProcessToReadyForDistribution(processID As Long) Implements IPinEBriefHelper.SetProcessToReadyForDistribution
            ElreMexEBriefApi.JobDistribute(New Long() {processID})
        End Sub
        Public Sub DeleteProcess(processId As Long) Implements IPinEBriefHelper.DeleteProcess
            ElreMexEBriefApi.DeleteProcess(processId)
        End Sub
        ''' <summary>
        ''' Accessing the client already logs in when it is first built, so a fresh helper logs in
        ''' twice here. Any error is returned as its message, and an empty text means success.
        ''' </summary>
        Friend Function TestLogin() As String
            Try
                ElreMexEBriefApi.Login(Username, Password)
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try

        End Function
    End Class

    ''' <summary>
    ''' Service-specific operations on top of the common helper contract, implemented by
    ''' clPinEBriefHelperImpl and used through the Get...PinEBriefHelper methods.
    ''' </summary>
    Public Interface IPinEBriefHelper
        Inherits IEBriefCommonHelper
        Function GetJobStatusCodeByProcessId(processID As Long) As String
        Function GetJobByProcessId(processID As Long) As JobDetailsInfo
        Function GetPortalDocumentById(documentID As Long) As DocumentDetailsInfo
        Function GetDocumentsByProcessJobId(processID As Long) As DocumentDetailsInfo()
        Function GetDocumentFileWithMarksById(documentID As Long) As FileResponseInfo
        Function GetDocEvents(id As Long) As IEnumerable(Of DocEvent)

        Sub AcceptDocumentWarning(documentId As Long)
        Sub SetProcessToReadyForDistribution(processID As Long)
        Sub DeleteProcess(processId As Long)

    End Interface


End Class
