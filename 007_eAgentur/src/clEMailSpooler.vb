' Queues outgoing e-mails as spool rows and later sends them, driving each row through text job
' statuses. AddSpoolerPrintEntry serialises a MIME message into a row's DocumentData with a start
' time and a status that either needs approval or is ready to send. UpdateElementsList fills a
' DataTable for one of four list views, filtering on the status text. SubmitSpooledDocuments takes
' the ready-to-send rows through ProcessSpooledDocuments to SendSpoolerEntry, which rebuilds the
' MIME message, sends it and saves the row with a completed or error status.
Imports System.IO
Imports eAgentur.Net.Tools
Imports MimeKit

Public Class clEMailSpooler
    Inherits clBaseSpooler

    ''' <summary>
    ''' Spool row typed as an e-mail entry; only the constructor that takes just a data block calls
    ''' Init, so rows loaded by identifier or row data keep their stored values.
    ''' </summary>
    Public Class clEMailSpoolEntry
        Inherits clSpool

        Public Const c_strSpoolEntryEMail As String = "EMail"

        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
            Init()
        End Sub
        Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier)
            MyBase.New(oDataBlock, oID)
        End Sub
        Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(oDataBlock, oRow)
        End Sub

        ''' <summary>
        ''' New e-mail entries start at the approval status and become due immediately.
        ''' </summary>
        Public Sub Init()
            Providertyp = c_strSpoolEntryEMail
            Startdatum = Date.Now
            JobStatus = c_strConstJobStatusEMail_100_NeedSecondSetOfEyesApproval
        End Sub

        Public Property MailRecipient As String
            Get
                ' The getter reads AdditionalInfos, so list views show the "To:… CC:… Subject:…"
                ' text built in AddSpoolerPrintEntry.
                Return AdditionalInfos
            End Get
            Set(value As String)
                DocumentPath = value
            End Set
        End Property
    End Class

#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Each status text begins with a number so that the range filters in UpdateElementsList, which
    ''' compare texts, group statuses by that prefix.
    ''' </summary>
    Friend Const c_strConstJobStatusEMail_100_NeedSecondSetOfEyesApproval As String = "100 Freigabe erforderlich"
    Friend Const c_strConstJobStatusEMail_110_ReadyForSending As String = "110 - Bereit zum Senden"
    Private Const c_strConstJobStatusEMail_ResponseError As String = "510 - Fehler beim Versand"
    Private Const c_strConstJobStatusProcessStatusDocumentUploaded As String = "900 - Erfolgreich versendet"
#Enable Warning IDE1006 ' Naming Styles
    Public Shared ReadOnly Property Instance As clEMailSpooler
        Get
            ' One shared spooler obtained through clSingleton.
            Return clSingleton(Of clEMailSpooler).Instance
        End Get
    End Property

    Public Shared Function GetSpoolerEntries(Of T As clSpool)(
        ByVal dataBlock As clDataBlock,
        ByVal fields As String(),
        ByVal where As Action(Of clSQLQuery),
        Optional ByVal groupByProcessID As Boolean = False) As List(Of T)

        ' Wraps the caller's filter and restricts results to the e-mail provider type.
        Return GetSpoolerEntriesEx(Of T)(dataBlock, fields, {clEMailSpoolEntry.c_strSpoolEntryEMail}, Sub(oSql As clSQLQuery) where(oSql), groupByProcessID)
    End Function

    Public Enum BatchStatusType
        AcceptancePending
        Local
        [Error]
        Finished
    End Enum
    Public Shared Sub UpdateElementsList(dt As DataTable, type As BatchStatusType)

        ' Columns are only created on an empty table, so a table keeps the layout of its first
        ' call; later calls must match it, since rows below carry six values for the pending view
        ' and five otherwise.
        If dt.Columns.Count = 0 Then
            dt.Columns.Add("ItemID")
            dt.Columns.Add("Name")
            dt.Columns.Add("Status")
            If type = BatchStatusType.AcceptancePending Then
                dt.Columns.Add("Ersteller")
            End If
            dt.Columns.Add("SP_ID").Caption = ""
            dt.Columns.Add("SP_OBJ", GetType(Object)).Caption = ""
        End If

        Try
            ' EndInit in Finally runs even when loading fails.
            dt.BeginInit()
            dt.Clear()

            Dim bUseMandanten As Boolean = settings.DBProps.UseNewAddresses.Value

            Dim dblk = clDataEngine.GetNewDataBlock("clBaseSpooler:GetSpoolerEntries")
            Dim fields As String() = {"C5000", "C5812", "C5809"}
            If type = BatchStatusType.AcceptancePending Then
                ' Only the pending view asks for the extra field and fills the Ersteller column.
                fields = {"C5000", "C5812", "C5809", "C5904"}
            End If

            Dim lstSP As List(Of clEMailSpoolEntry) = GetSpoolerEntries(Of clEMailSpoolEntry)(
                dblk, fields,
                Sub(osql As clSQLQuery)
                    ' Every view hides rows with the locally deleted status.
                    osql.AddSimpleWhereClause("C5804", {"601 - Lokal gelöscht"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, (enClause_Operator.Clause_IN Or enClause_Operator.Modifier_NOT), WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

                    If type = BatchStatusType.AcceptancePending Then
                        osql.AddSimpleWhereClause("C5804", {clEMailSpooler.c_strConstJobStatusEMail_100_NeedSecondSetOfEyesApproval}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    ElseIf type = BatchStatusType.Local Then
                        osql.AddSimpleWhereClause("C5804", {clEMailSpooler.c_strConstJobStatusEMail_110_ReadyForSending, "2"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Between, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    ElseIf type = BatchStatusType.Error Then
                        ' Range on the text: "510 - Fehler beim Versand" and "500 - Fehler:
                        ' <message>" from SendSpoolerEntry both sort between "500 - Fehler: " and
                        ' "600 - Gelöscht", so they appear here.
                        osql.AddSimpleWhereClause("C5804", {"500 - Fehler: ", "600 - Gelöscht"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Between, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    ElseIf type = BatchStatusType.Finished Then
                        osql.AddSimpleWhereClause("C5804", {"900 - Abgeschlossen", "600 - Gelöscht"}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                    End If

                End Sub)

            For Each item In lstSP
                If type = BatchStatusType.AcceptancePending Then
                    dt.Rows.Add(item.JobID, item.MailRecipient, item.JobStatus, item.CreatedBy, item.ID, item)
                Else
                    dt.Rows.Add(item.JobID, item.MailRecipient, item.JobStatus, item.ID, item)
                End If

            Next

        Catch ex As Exception
            ' Errors are swallowed; the table then stays cleared or partly filled.
            mdLogger.SilentlyIgnoreException(ex)
        Finally
            dt.EndInit()
        End Try
    End Sub

    Public Function SubmitSpooledDocuments(progressReportTarget As clEBriefBase.IProgressReport) As Boolean
        ' Passes the base runner the e-mail provider type, a filter for the ready-to-send status
        ' only, and ProcessSpooledDocuments as the handler for the selected rows.
        Return RunProcessSpooledDocuments(Of clEMailSpoolEntry)(progressReportTarget, clEMailSpoolEntry.c_strSpoolEntryEMail, Sub(osql As clSQLQuery)
                                                                                                                                  osql.AddSimpleWhereClause("C5804", {clEMailSpooler.c_strConstJobStatusEMail_110_ReadyForSending}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                                                              End Sub, Function(spooledFiles As List(Of clEMailSpoolEntry)) ProcessSpooledDocuments(spooledFiles, progressReportTarget))
    End Function

    Public Function ProcessSpooledDocuments(spooledFiles As List(Of clEMailSpoolEntry), progressReportTarget As clEBriefBase.IProgressReport) As Boolean
        Dim bHadErrors As Boolean = False

        ' Loops over a copy of the list; each entry saves its own outcome in SendSpoolerEntry.
        For Each file As clEMailSpoolEntry In spooledFiles.ToList
            SendSpoolerEntry(file)
        Next

        Return bHadErrors
    End Function

    Friend Shared Sub SendSpoolerEntry(oEMailSpoolerEntry As clSpool)

        Dim voParserOptions As New ParserOptions()
        Try
            ' Rebuilds the MIME message from the bytes stored by AddSpoolerPrintEntry; a load
            ' failure, for example with no DocumentData, lands in the Catch like a send failure.
            Dim msg As MimeKit.MimeMessage = MimeMessage.Load(voParserOptions, New MemoryStream(oEMailSpoolerEntry.DocumentData))
            SendEMailTroughSmtpServer(msg, Nothing)
            oEMailSpoolerEntry.JobStatus = c_strJobStatusCompleted
        Catch ex As Exception
            ' The exception text is kept in the status so the error view can show it.
            oEMailSpoolerEntry.JobStatus = "500 - Fehler:  " + ex.Message
        End Try
        ' Saved after success or failure so the new status is persisted either way.
        oEMailSpoolerEntry.Save()

    End Sub

    Friend Sub AddSpoolerPrintEntry(oMail As MimeKit.MimeMessage, oPrintJob As clPrintJob, delay As TimeSpan)
        Try
            Using ms As New MemoryStream
                ' The complete MIME message is serialised so SendSpoolerEntry can reload it
                ' unchanged.
                oMail.WriteTo(ms)
                Dim oSpoolEntry As New clSpool(dataBlock)
                oSpoolEntry.Row.Status = clRowData.enRowStatus.enPreparedForAdding

                oSpoolEntry.Providertyp = "EMail"
                oSpoolEntry.Message = "E-Mail An:" + String.Join(", ", oMail.To)

                If oPrintJob IsNot Nothing Then
                    ' Prefers the archive identifier; without an archive the recipient's FullID is
                    ' used, or Nothing when there is no recipient.
                    oSpoolEntry.JobID = If(oPrintJob.Archive Is Nothing, oPrintJob.Recipient?.FullID, oPrintJob.Archive.Identifier.FullID)
                    oSpoolEntry.ZusatzID = oPrintJob.MassActionRunID
                End If

                ' With the approval setting on, the row waits at status 100 and is not picked up
                ' by SubmitSpooledDocuments, which selects only status 110.
                If Not settings.DBProps.EmailSpoolerSecondSetOfEyesRequired.Value Then
                    oSpoolEntry.JobStatus = c_strConstJobStatusEMail_110_ReadyForSending
                Else
                    oSpoolEntry.JobStatus = c_strConstJobStatusEMail_100_NeedSecondSetOfEyesApproval
                End If

                oSpoolEntry.AdditionalInfos = "To:" + String.Join(", ", oMail.To) + " CC:" + String.Join(", ", oMail.Cc) + " Subject: " + oMail.Subject
                ' The delay shifts the start time, e.g. a delay of 30 minutes gives now plus 30
                ' minutes.
                oSpoolEntry.Startdatum = DateTime.Now.Add(delay)
                oSpoolEntry.DocumentData = ms.ToArray

                If oPrintJob IsNot Nothing Then
                    ' Uses the address chosen by Coalesce from the letter recipient address and
                    ' the recipient address; when that is Nothing, AddressID stays Nothing.
                    oSpoolEntry.AddressID = Coalesce(oPrintJob.LetterRecipientAddress, oPrintJob.RecipientAddress)?.Key

                    ' Sender is stored as "TableID_Key", e.g. table 12 and key 345 give "12_345";
                    ' empty when there is no sender.
                    oSpoolEntry.Sender = If(oPrintJob.Sender IsNot Nothing, String.Format("{0}_{1}", oPrintJob.Sender.TableID, oPrintJob.Sender.Key), "")
                    oSpoolEntry.LetterReason = oPrintJob.LetterReason
                    oSpoolEntry.PrintJob = oPrintJob.ToXml()
                End If

                oSpoolEntry.CreatedBy = User.UserID

                oSpoolEntry.Save()
            End Using
        Catch ex As Exception
            ' Errors are logged and not rethrown, and then no row is saved.
            mdLogger.LogException("clPrintJob.AddSpoolerPrintEntry", ex)
        End Try
    End Sub

    Private Shared Function GetActiveForm() As clFormWrapper
        ' CType returns Nothing when no form is active and throws when the active form is not a
        ' clFormWrapper.
        Return CType(Form.ActiveForm, clFormWrapper)
    End Function

    Private Shared Sub ShowEMailWarning(strMessage As String)
        ShowInfo(GetActiveForm, _T("Achtung: E-Mail Versand", Nothing), strMessage, Nothing, Nothing, Nothing, CType(&HFFFD, TaskDialog.TaskDialogIcon), False, -1, -1)
    End Sub

    Private Shared Sub ShowError(ex As Exception, Optional strReadableErrorMsg As String = Nothing, Optional bThrowExceptionInBatchMode As Boolean = True)
        mdTools.ShowError(GetActiveForm, ex, strReadableErrorMsg, bThrowExceptionInBatchMode)
    End Sub
End Class
