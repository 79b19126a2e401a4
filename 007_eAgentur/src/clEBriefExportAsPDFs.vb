''' <summary>
''' Exports spooled letters as PDF files to a configured folder instead of sending them to a
''' provider. InternalBeginAdd creates a batch ID from the mass-action run ID plus a GUID. Each
''' InternalAddPdfFromSpoolEntry call then copies the archived PDF into the export folder, stamps
''' the spool entry with the prefixed batch ID and marks it as finished. Commit, rollback, submit
''' and cancel do nothing, and the balance methods throw NotSupportedException. ExportAsPDFsConfig
''' supplies the export folder and the choice of prefixing file names with the batch ID, and it is
''' stored as XML in the provider-account setting.
''' </summary>
Public Class clEBriefExportAsPDFs
    Inherits clEBriefEPostAndBcCommonBase

    Private Const cstrBatchIDsPrefix = "ExportedAsPDF-"
    ''' <summary>
    ''' InternalBeginAdd must run before InternalAddPdfFromSpoolEntry, which uses this value both
    ''' for file names and for the stored batch ID.
    ''' </summary>
    Public mstrCurrentBatchID As String = Nothing

    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefExportAsPDFs", Microsoft.Extensions.Logging.LogLevel.Information)

    Friend Overrides Function GetBatchProviderName() As String
        Return "ExportPDFs"
    End Function

    Protected Overrides ReadOnly Property MaximumDocumentsPerBatch As Integer
        Get
            Return -1
        End Get
    End Property

    Public Overrides Sub InternalBeginAdd(strMassActionRunID As String)
        ' The "N" format gives 32 hex digits without hyphens. Run ID "R1" therefore becomes "R1("
        ' plus those digits plus ")", so repeated runs with the same run ID still get distinct
        ' batch IDs.
        mstrCurrentBatchID = strMassActionRunID & "(" & Guid.NewGuid().ToString("N") & ")"
    End Sub

    Public Overrides Sub InternalCommit()
    End Sub

    Public Overrides Sub InternalRollBack()
    End Sub

    Public Overrides Function GetSpoolEntryTypeName() As String
        Return GetType(clEBriefExportAsPDFs).Name
    End Function

    Private Shared errorShown As Boolean = False

    Friend Class ExportAsPDFsConfig
        Public ExportPath As String
        Public ExportBatchID As Boolean = True

        ''' <summary>
        ''' Parses the setting anew on every read, with no caching. A blank setting gives the
        ''' defaults (no path, ExportBatchID True). Text starting with "&lt;" is read as XML, and
        ''' any other text is taken as the export path itself. Any exception is shown through
        ''' ShowError and the defaults are returned.
        ''' </summary>
        Friend Shared ReadOnly Property Instance As ExportAsPDFsConfig
            Get
                Try
                    Dim config As String = Settings.DBProps.EBriefProviderAccount
                    If IsEmpty(Settings.DBProps.EBriefProviderAccount) Then
                        Return New ExportAsPDFsConfig
                    ElseIf config.StartsWith("<"c) Then
                        'alles mit h7c
                        Dim eBriefAccount = XDocument.Parse(config).Elements("ExportAsPDFConfig")
                        If eBriefAccount IsNot Nothing Then
                            ' The VB Value extension on an element sequence returns the first
                            ' element's text, or Nothing when the element is missing.
                            Return New ExportAsPDFsConfig With {.ExportPath = eBriefAccount.Elements("ExportPath").Value,
                                                      .ExportBatchID = MakeBool(eBriefAccount.Elements("ExportBatchID").Value)}
                        End If
                    Else
                        'v2 - welche nur den AccountName enthielt
                        Return New ExportAsPDFsConfig With {.ExportPath = Settings.DBProps.EBriefProviderAccount}
                    End If
                Catch ex As Exception
                    ShowError(ex)
                End Try
                Return New ExportAsPDFsConfig
            End Get
        End Property

        ''' <summary>
        ''' Writes the same XML shape that Instance reads. XElement writes the Boolean as "true" or
        ''' "false", and the result overwrites the whole provider-account setting.
        ''' </summary>
        Friend Sub Save()
            Dim x As New XDocument(New XDeclaration("1.0", Nothing, Nothing))
            x.Add(New XElement("ExportAsPDFConfig", New XElement("ExportPath", ExportPath), New XElement("ExportBatchID", ExportBatchID)))
            Settings.DBProps.EBriefProviderAccount = x.ToString
        End Sub
    End Class

    Friend Overrides Function GetAccountConfigDialog() As Windows.Forms.Form
        Return New frmEBriefExportAsPDFsConfiguration
    End Function

    Friend Overrides Function IsValidBatchId(batchId As String) As Boolean
        Return batchId IsNot Nothing AndAlso batchId.StartsWith(cstrBatchIDsPrefix)
    End Function

    Default Public Overrides ReadOnly Property Supports(feature As clEBriefBase.Feature) As Boolean
        Get
            Return MyBase.Supports(feature)
        End Get
    End Property

    Public Overrides Function BalanceAccounts() As Dictionary(Of String, String)
        Throw New NotSupportedException()
    End Function

    Public Overrides Function BalanceAdd(accountName As String, euro As Decimal, verwendungszweck As String) As String
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetBalance(accountName As String) As Decimal
        Throw New NotSupportedException()
    End Function

    Private frmStatusDialog As frmEBriefStatusDialog = Nothing
    Public Overrides Sub ShowExtendedSettingsDialog()
        ' Keeps one status dialog per instance. A disposed form is replaced with a new one, and a
        ' form that is already visible is only brought to the front.
        If frmStatusDialog Is Nothing OrElse frmStatusDialog.IsDisposed Then
            frmStatusDialog = New frmEBriefStatusDialog
        End If
        If frmStatusDialog.Visible Then
            frmStatusDialog.BringToFront()
        Else
            frmStatusDialog.Show()
        End If
    End Sub

    Private mbResultCSVsValidUntil As Date = Date.Now
    Protected Overrides Sub UpdateProcessStatusText(processId As String, strAccountAndPassword As String, ByRef processStatusText As String)
        'Dont change processStatusText
    End Sub

    Public Overrides Sub InternalAddPdfFromSpoolEntry(spoolerEntry As clSpool)
        ' Both streams are disposed before the spool entry is updated, so the entry is marked
        ' finished only after the copy returns without throwing.
        Dim exportPath = MakeExportPath(mstrCurrentBatchID, spoolerEntry.DocumentPath)
        Using outputStream = clWindowsFileSystemArchiveStorageProvider.Instance.OpenFileStream(exportPath, spoolerEntry.Identifier, IO.FileAccess.Write)
            Using originalPdfStream = clArchiveStorage.OpenArchiveFileStreamForReading(spoolerEntry.DocumentPath)
                CopyStream(originalPdfStream, outputStream)
            End Using
        End Using
        ' The stored batch ID carries the "ExportedAsPDF-" prefix that IsValidBatchId checks for.
        spoolerEntry.BatchID = cstrBatchIDsPrefix & mstrCurrentBatchID
        spoolerEntry.JobStatus = "900 - Abgeschlossen"
    End Sub

    Private Function MakeExportPath(strCurrentBatchID As String, strDocumentPath As String) As String
        ' Instance is read twice here, parsing the setting each time. With ExportBatchID True,
        ' batch "R1(x)" produces ExportPath\R1(x)_<FileName>.<Extension>; with it False, the file
        ' keeps its own name.
        Return IO.Path.Combine(ExportAsPDFsConfig.Instance.ExportPath, If(ExportAsPDFsConfig.Instance.ExportBatchID, strCurrentBatchID & "_", "") & New clFileName(strDocumentPath).FileName & "." & New clFileName(strDocumentPath).Extension)
    End Function

    Protected Friend Overrides Sub CancelBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
    End Sub

    Protected Overrides Sub OnCancelBatchCancelLetter(oHelper As clEBriefCommonBase.IEBriefCommonHelper, strBatchID As String, jobID As String, oDocumentSpoolEntry As clSpool)
    End Sub

    Protected Friend Overrides Sub SubmitBatch(oDataBlock As clDataBlock, strBatchID As String, oProgress As clProgressCallback)
    End Sub

    Protected Overrides Sub OnSubmitBatchSendLetter(oHelper As clEBriefCommonBase.IEBriefCommonHelper, strBatchID As String, oDocumentSpoolEntry As clSpool)
    End Sub
    Public Overrides Sub OnBatchCommitted(oBatchItem As clSpool)
        'NOP
    End Sub

    Public Overrides Sub OnBatchRolledBack(oBatchItem As clSpool)
        'NOP
    End Sub

    Protected Overrides Sub OnAdditionalPrintDataFromSpoolEntry(additionalParam() As String)

        MyBase.OnAdditionalPrintDataFromSpoolEntry(additionalParam)

    End Sub

    Public Overrides Function CreateEBriefHelperInstance(strAccountAndPassword As String) As clEBriefCommonBase.IEBriefCommonHelper
        ' No helper object is created for this provider.
        Return Nothing
    End Function

    Public Overrides Function GetProviderJobId() As String
        Return GetUploadEBriefHelper.CurrentProcessID.ToString
    End Function

    Protected Overrides Sub InternalAddSpoolerEntry(spoolerEntry As clSpool)
        ' JobID is taken from uploadedDocumentInputID before the base class stores the entry.
        spoolerEntry.JobID = spoolerEntry.uploadedDocumentInputID
        MyBase.InternalAddSpoolerEntry(spoolerEntry)
    End Sub
End Class
