' Turns a print job's report result into files and e-mail messages: a PDF copy of the result, a
' print export that reuses the archived file when its suffix fits, and a MailMessage built from
' the report's e-mail settings. CreateEMailFromReport works out sender, To, CC, BCC and Reply-To
' from report data, placeholders and address rows, then attaches the archived file or a fresh
' export plus further report attachments. When a cover-letter report is configured,
' CreateCoverLetterEMailPrintJob builds and runs a second print job that inherits this job's
' recipient, locale and fill values. That cover mail carries this job's export file as an
' attachment. Many steps write back into ExportFileName, EmailFrom and the recipient properties,
' so later calls see the values chosen by earlier ones.
Option Strict On

Imports eAgentur.Versand
Imports eAgentur.mdReport
Imports eAgentur.xtbl
Imports mimevel
Imports mimevel.common.Exceptions
Imports System.IO
Imports System.Net.Mail
Imports eAgentur.mdEMail.Exceptions

Imports BD = eAgentur.dbBD.BD
Imports ER = eAgentur.dbBD.ER
Imports eMail=eAgentur.dbBD.E_MAIL

Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier
#Region "Output to Extra Constants"

#End Region

    ''' <summary>
    ''' Returns the path of a PDF holding this job's report result, reusing ExportFileName when it
    ''' is an existing .pdf and otherwise exporting the report to a new temporary PDF with the
    ''' Saving intention.
    ''' </summary>
    Private Function GetOriginalReportResultAsPdfFile(oAddress As clAddress) As String
        Dim sPdf As String

        sPdf = Me.ExportFileName
        ' An export file with any other extension is ignored here, so only a .pdf path can be
        ' reused.
        If (sPdf Is Nothing OrElse Not clArchiveStoragePath.GetExtension(sPdf).EqualsCI(".pdf")) Then
            sPdf = Nothing
        End If

        If (String.IsNullOrEmpty(sPdf)) Then
            ' The temporary name carries the address key as a prefix, so copies for different
            ' addresses get different names.
            sPdf = mdTemporaryFiles.GetTemporaryFileName("pdf", False, "ExportFuerKopieschreiben_" & oAddress.Identifier.Key, "").BuildUp()
        End If

        ' When nothing exists at the chosen path, a second temporary name is taken and the report
        ' is exported there, so on return the path names a file written by this job.
        If Not clArchiveStorage.Exists(sPdf) OrElse Not clArchiveStoragePath.GetExtension(sPdf).EqualsCI(".pdf") Then
            sPdf = mdTemporaryFiles.GetTemporaryFileName("pdf", True, "", "").BuildUp()

            Using fsOut As New FileStream(sPdf, FileMode.Create)
                Me.Report.Export(mdReport.enExportFormat.PDF, fsOut, mdReport.enExportIntention.Saving)
            End Using
        End If

        Return sPdf
    End Function

    ''' <summary>
    ''' Ensures ExportFileName points at a print-ready file, either by copying or reusing the
    ''' archived file or by exporting the report again.
    ''' </summary>
    Private Sub DoExportForPrinting()
        ' Inbox messages need no export file, so ExportFileName is left untouched.
        If (Me.Output = InboxMessage) Then Return

        ' The printer and the report's e-service setting decide the format; the suffix derived
        ' from it is what the archived file name is matched against below.
        Dim eExportFormat As mdReport.enExportFormat = Me.GetExportFormatFromPrinter(Me.Output, Me.ReportData.EServiceExportFormat)
        Dim suffix As String = GetExportSuffix(eExportFormat, Me.ReportData.ReportType)

        If Me.ArchiveReport AndAlso mdTools.IsEmpty(Me.ExportFileName) Then
            mdTools.FileExist(Me.ArchiveFileName)
        End If

        ' Meta reports are always exported fresh, as is any job whose archive file does not exist.
        If (TypeOf (Me.Report) Is clMetaReport OrElse Not FileExist(Me.ArchiveFileName)) Then
            If (String.IsNullOrEmpty(Me.ExportFileName)) Then
                Me.ExportFileName = mdTemporaryFiles.GetTemporaryFileName(suffix, False, "", "").BuildUp()
            End If

            ' ExportReport returns the name it actually wrote, which may differ from the one
            ' passed in, so the result is stored back.
            Me.ExportFileName = ExportReport(
                Me.Report,
                eExportFormat,
                Me.ExportFileName,
                enExportIntention.Printing,
                ""
            )
        ElseIf Not String.IsNullOrEmpty(Me.ArchiveFileName) AndAlso Me.ArchiveFileName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
            ' With no export name yet, or when a distribution lock collects documents, the
            ' archived file itself becomes the export file and no copy is made.
            If String.IsNullOrEmpty(Me.ExportFileName) OrElse (Versandsperre AndAlso Settings.DBProps.DistributionLockAction = enDistributionLockAction.Collect) Then
                Me.ExportFileName = Me.ArchiveFileName
            Else
                ' Otherwise the export name keeps its path but takes the matching suffix, and the
                ' archive is copied there; for example an export name ending in .tmp with suffix
                ' "pdf" receives a copy of the archived PDF.
                Me.ExportFileName = clFileName.ReplaceExtension(Me.ExportFileName, suffix)

                If FileExist(Me.ArchiveFileName) Then
                    clArchiveStorage.Copy(Me.ArchiveFileName, Me.ExportFileName)
                End If
            End If
        Else
            ' Reached when an archive file exists but its suffix does not match the wanted format,
            ' so the report is exported again in that format.
            If String.IsNullOrEmpty(Me.ExportFileName) Then
                Me.ExportFileName = mdTemporaryFiles.GetTemporaryFileName(suffix, False, "", "").BuildUp()
            End If

            Me.ExportFileName = ExportReport(
                Me.Report,
                eExportFormat,
                Me.ExportFileName,
                mdReport.enExportIntention.Printing,
                ""
            )
        End If
    End Sub

    ''' <summary>
    ''' Builds the outgoing mail, optionally wrapped in a cover-letter report, sends it with the
    ''' configured delay, and for archiving mail-format jobs archives the sent message as an EML
    ''' file.
    ''' </summary>
    Private Sub SendReportResultWithCoverLetterEMail(bArchiveCoverLetter As Boolean)

        Dim eTargetReportType As mdReport.enReportType = mdReport.enReportType.enRT_PDFMerge
        Dim emCoverLetter As MailMessage = Nothing

        Dim pjEmailCoverLetter As clPrintJob = Nothing

        ' Verwende bisherige Lösung
        If IsEmpty(Me.ReportData.EmailBody) OrElse IsNotEmpty(Me.ReportData.ArchivEMailCoverId) Then
            ' This branch runs when the report has no mail body of its own or names a cover report
            ' explicitly; otherwise the mail comes straight from this job.
            Dim ridCoverLetterEmailReportId As clRowIdentifier

            ' An explicit cover report ID wins over the database-wide default e-mail report.
            If IsNotEmpty(Me.ReportData.ArchivEMailCoverId) Then
                ridCoverLetterEmailReportId = New clRowIdentifier(Me.ReportData.ArchivEMailCoverId, xtbl.RE.Table.DefaultOwner(), xtbl.RE.Table)
            Else
                ridCoverLetterEmailReportId = New clRowIdentifier(Settings.DBProps.DesiredShippingTypeEMailReport.StringValue, xtbl.RE.Table.DefaultOwner(), xtbl.RE.Table)
            End If

            If (ridCoverLetterEmailReportId.Key IsNot Nothing) Then
                ' Only a 9-character key that exists is used as a row ID; any other key is looked
                ' up as a report name, for example a setting holding a report's name rather than
                ' its ID.
                If (ridCoverLetterEmailReportId.Key.Length <> 9) OrElse Not DataBlock.GetDataEngine().CheckIDExists(ridCoverLetterEmailReportId) Then
                    ridCoverLetterEmailReportId = mdReport.GetReportIdentifierFromName(Me.DataBlock, ridCoverLetterEmailReportId.Key)
                End If
            End If

            ' The error names the same configured value that was used to find the report.
            If (ridCoverLetterEmailReportId Is Nothing OrElse ridCoverLetterEmailReportId.IsEmpty()) Then
                Throw New MimevelException(_TF("Der Bericht {0} für den Wunschversand per E-Mail konnte nicht gefunden werden.", If(IsNotEmpty(Me.ReportData.ArchivEMailCoverId), Me.ReportData.ArchivEMailCoverId, Settings.DBProps.DesiredShippingTypeEMailReport.StringValue)))
            End If

            ' The returned job has already run its report, which CreateEMailFromReport below
            ' relies on.
            pjEmailCoverLetter = Me.CreateCoverLetterEMailPrintJob(ridCoverLetterEmailReportId)
            If IsNotEmpty(Me.ReportData.ArchivEMailFrom) Then
                pjEmailCoverLetter.EmailFrom = Me.ReportData.ArchivEMailFrom
            End If
            If (pjEmailCoverLetter IsNot Nothing) Then
                pjEmailCoverLetter.ArchiveReport = bArchiveCoverLetter
                ' An archived cover letter is filed under the recipient's table and gets its
                ' archive and document number before its mail is built.
                If (bArchiveCoverLetter) Then
                    pjEmailCoverLetter.ReportData.ArchiveTableId = pjEmailCoverLetter.Recipient.TableID
                    pjEmailCoverLetter.SetupArchiveAndDocumentNumber(Nothing)
                End If
                emCoverLetter = pjEmailCoverLetter.CreateEMailFromReport
                If (emCoverLetter Is Nothing) Then
                    Throw New clLocalizedException("Der Bericht für das E-Mail-Anschreiben lieferte kein Ergebnis")
                End If
            End If
            ' The cover report's type, not this job's, decides the suffix of the attached file
            ' name.
            eTargetReportType = pjEmailCoverLetter.ReportData.ReportType

            ' The cover mail carries this job's export file, so DoExportForPrinting or an earlier
            ' step must have produced it.
            If Not String.IsNullOrEmpty(Me.ExportFileName) AndAlso clArchiveStorage.Exists(Me.ExportFileName) Then
                emCoverLetter.Attachments.Add(New Attachment(
                    clArchiveStorage.OpenArchiveFileStreamForReading(Me.ExportFileName, True),
                    Me.ReportData.ArchivePrettyFileName & "." & GetExportSuffix(Me.ReportData.EServiceExportFormat, eTargetReportType)
                ))
                Me.CreateAndAppendReportAttachmentsToEMail(emCoverLetter)
            Else
                mdTools.ShowError(_TF("{0} E-Mail Versand fehlgeschlagen: Datei nicht gefunden", Me.ExportFileName))
                ' A missing export file shows an error and leaves without sending or archiving
                ' anything.
                Exit Sub
            End If
        Else
            ' With a mail body and no cover report, this job's own report becomes the mail.
            emCoverLetter = Me.CreateEMailFromReport
            If (emCoverLetter Is Nothing) Then
                Throw New clLocalizedException("Die E-Mail zum Bericht konnte nicht erzeugt werden")
            End If
        End If

        ' Archive details are written into the HTML body before sending, using this job's archive
        ' flag.
        Me.PatchArchiveInformationIntoHtmlMail(emCoverLetter, Me.ArchiveReport)

        ' The spool delay setting is read as seconds.
        mdEMail.SendMail(
            emCoverLetter,
            New TimeSpan(0, 0, Settings.DBProps.SpooledMailSendDelay.Value),
            Me,
            Nothing
            )

        ' Only the archiving step is inside this Try; a failure in SendMail propagates unchanged.
        Try
            ' The job whose report formed the mail is the one whose archive is replaced.
            Dim pjEmailCoverOrMe As clPrintJob = If(pjEmailCoverLetter IsNot Nothing, pjEmailCoverLetter, Me)
            If pjEmailCoverOrMe.ArchiveReport AndAlso pjEmailCoverOrMe.ReportData.BelegTyp = 0 AndAlso pjEmailCoverOrMe.ReportData.EServiceExportFormat = enExportFormat.MAIL Then
                'because of the export file we archived is now overwritten by its mimetype (due to attachments or other), we now archive the mail manually. 
                pjEmailCoverOrMe.WorkerArchiveReport()

                ' SaveAsEML returns the file name actually written, which becomes the archive file
                ' and the archive's primary file.
                pjEmailCoverOrMe.ArchiveFileName = mdEMail.SaveAsEML(emCoverLetter, pjEmailCoverOrMe.ArchiveFileName)
                pjEmailCoverOrMe.Archive.PrimaryFile.File = mdTools.MakeArchivePath(pjEmailCoverOrMe.ArchiveFileName)
                ' An existing designation on the primary file is kept; only an empty one takes the
                ' job's default.
                If mdTools.IsEmpty(pjEmailCoverOrMe.Archive.PrimaryFile.Designation) Then pjEmailCoverOrMe.Archive.PrimaryFile.Designation = pjEmailCoverOrMe.ArchiveFileDesignation
                pjEmailCoverOrMe.Archive.Archive(Me.PublishDate)
            End If
        Catch ex As Exception
            ' The log entry pairs the archive file with the first To address of the sent mail.
            LogException("clPrintJob EMailExport send failed", Me.ArchiveFileName & " => " & emCoverLetter.To.FirstOrDefault().ToString(), ex)
            ' Errors are rethrown unless the debug flag SEND_EMAIL_FAILED_ACTION is CONTINUE,
            ' compared case-insensitively.
            If (Not mdTools.GetDebugFlag("SEND_EMAIL_FAILED_ACTION").EqualsCI("CONTINUE")) Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates and runs a print job for the cover-letter report, copying this job's recipient,
    ''' locale, sender and fill values so its placeholders resolve against the same person and
    ''' document.
    ''' </summary>
    Private Function CreateCoverLetterEMailPrintJob(ridCoverLetterEmailReportId As clRowIdentifier) As clPrintJob
        If (ridCoverLetterEmailReportId Is Nothing OrElse ridCoverLetterEmailReportId.IsEmpty()) Then
            Throw New MimevelException($"Der Bericht {ridCoverLetterEmailReportId.Key} für das E-Mail-Anschreiben konnte nicht gefunden werden.")
        End If

        'pjCoverLetterEmailReportData can not be empty or null a checked earlier in if-clause
        Dim pjCoverLetterEmail As New clPrintJob(DataBlock, ridCoverLetterEmailReportId)
        ' The cover job always produces e-mail output, whatever this job's output is.
        pjCoverLetterEmail.Output = EmailExport

        Dim sErrorMessage As String

        ' The cover job works on the same DataBlock, whose unique ID is set to the recipient
        ' address before its report runs.
        Me.DataBlock.SetUniqueID(Me.RecipientAddress.Identifier)

        pjCoverLetterEmail.Recipient = Me.Recipient
        pjCoverLetterEmail.RecipientAddress = Me.RecipientAddress
        pjCoverLetterEmail.Locale = Me.Locale
        pjCoverLetterEmail.DefaultLanguage = Me.DefaultLanguage
        pjCoverLetterEmail.ArchiveReport = Me.ArchiveReport
        pjCoverLetterEmail.RecipientSource = pjCoverLetterEmail.RecipientSource
        pjCoverLetterEmail.Sender = Me.Sender
        pjCoverLetterEmail.LetterReason = Me.LetterReason
        pjCoverLetterEmail.LetterRecipientAddress = Me.LetterRecipientAddress

        ' The cover job's name is derived from this job's name, so errors and logs refer to the
        ' main report.
        pjCoverLetterEmail.ReportData.Name = "E-Mail Anschreiben zu " & Me.ReportData.Name

        ' The replacer collects this job's subject, file name and mail subject as values for the
        ' cover job's archive subject template.
        Dim dictReplacer As New mdTools.clSimpleReplacer

        dictReplacer.Add("TargetArchiveSubject", If(Me.Archive IsNot Nothing, Me.Archive.Subject, Me.ReportData.ArchiveSubject))
        dictReplacer.Add("TargetArchiveFileName", Me.ReportData.ArchivePrettyFileName)
        dictReplacer.Add("TargetEmailSubject", Me.ReportData.EmailSubject)

        ' An empty archive subject falls back to "E-Mail " followed by this job's subject, taken
        ' from its archive entry when there is one.
        pjCoverLetterEmail.ReportData.ArchiveSubject = dictReplacer.Replace(If(IsEmpty(pjCoverLetterEmail.ReportData.ArchiveSubject), "E-Mail %TargetArchiveSubject%", pjCoverLetterEmail.ReportData.ArchiveSubject))
        ' Only the file-name token is replaced here; for example an empty cover name and a main
        ' name "Rechnung" give "E-Mail Rechnung".
        pjCoverLetterEmail.ReportData.ArchivePrettyFileName = If(IsEmpty(pjCoverLetterEmail.ReportData.ArchivePrettyFileName), "E-Mail %TargetArchiveFileName%", pjCoverLetterEmail.ReportData.ArchivePrettyFileName).Replace("%TargetArchiveFileName%", Me.ReportData.ArchivePrettyFileName)
        ' If the cover report defines no subject, the token alone is used, so the cover mail takes
        ' this job's subject verbatim.
        pjCoverLetterEmail.ReportData.EmailSubject = Coalesce(pjCoverLetterEmail.ReportData.EmailSubject, "%TargetEmailSubject%").Replace("%TargetEmailSubject%", Me.ReportData.EmailSubject)

        If (mdTools.IsNotEmpty(Me.ReportData.ArchivEMailFrom)) Then
            pjCoverLetterEmail.ReportData.ArchivEMailFrom = Me.ReportData.ArchivEMailFrom
        End If

        ' A cover report without its own parameters shares this job's parameter cache, so it sees
        ' the same selection.
        If pjCoverLetterEmail.ReportData.ParameterCache Is Nothing OrElse pjCoverLetterEmail.ReportData.ParameterCache.IsEmpty Then
            pjCoverLetterEmail.ReportData.ParameterCache = Me.ReportData.ParameterCache
        End If

        ' Fill values are copied only when both jobs have a dictionary; matching keys are
        ' overwritten with this job's values.
        If (Me.AdditionalFillValues IsNot Nothing AndAlso pjCoverLetterEmail.AdditionalFillValues IsNot Nothing) Then
            For Each kvpAdditionalFillValue As KeyValuePair(Of String, Object) In Me.AdditionalFillValues
                pjCoverLetterEmail.AdditionalFillValues(kvpAdditionalFillValue.Key) = kvpAdditionalFillValue.Value
            Next
        End If

        ' A non-empty result of LoadAndRunReport is an error text and is raised as an exception.
        sErrorMessage = pjCoverLetterEmail.LoadAndRunReport(True)

        If IsNotEmpty(sErrorMessage) Then
            Throw New MimevelException(sErrorMessage)
        End If

        Return pjCoverLetterEmail
    End Function

    ''' <summary>
    ''' Public entry point to the same mail construction used internally.
    ''' </summary>
    Public Function GetReportResultAsEMail() As MailMessage
        Return Me.CreateEMailFromReport
    End Function

    ''' <summary>
    ''' Builds a MailMessage for this job in one of three ways: a cover-letter mail with this report
    ''' attached, Nothing when the report may not be mailed, or a mail built from the report's own
    ''' address and body settings.
    ''' </summary>
    Private Function CreateEMailFromReport() As System.Net.Mail.MailMessage
        Dim res As MailMessage

        ' When a cover report is named, the cover job's mail is the result and this report travels
        ' as an attachment.
        If Not String.IsNullOrWhiteSpace(Me.ReportData.ArchivEMailCoverId) Then
            'coverLetter wird als anhang an eigentlichen report angehängt, dient als Deckblatt
            Dim pjCoverLetter As clPrintJob = CreateCoverLetterEMailPrintJob(
              New clRowIdentifier(Me.ReportData.ArchivEMailCoverId, xtbl.RE.Table.DefaultOwner(), xtbl.RE.Table)
                         )
            ' This recurses into the cover job, so the cover report's own e-mail settings decide
            ' its addresses and body.
            Dim emCoverLetter As MailMessage = pjCoverLetter.CreateEMailFromReport

            ' The export is produced on demand so the cover mail has a file to attach.
            If String.IsNullOrEmpty(Me.ExportFileName) OrElse Not clArchiveStorage.Exists(Me.ExportFileName) Then
                Me.DoExportForPrinting()
            End If

            If Not String.IsNullOrEmpty(Me.ExportFileName) AndAlso clArchiveStorage.Exists(Me.ExportFileName) Then
                ' The attachment name is the pretty file name plus the suffix of this job's
                ' e-service format and report type.
                emCoverLetter.Attachments.Add(New Attachment(clArchiveStorage.OpenArchiveFileStreamForReading(Me.ExportFileName, True),
                        Me.ReportData.ArchivePrettyFileName & "." & GetExportSuffix(Me.ReportData.EServiceExportFormat, Me.ReportData.ReportType)))
                CreateAndAppendReportAttachmentsToEMail(emCoverLetter)
            Else
                Throw New MimevelException("Fehler beim Versand des Berichts mit E-Mail-Anschreiben: Der Bericht erzeugte keine Daten. Es wird keine E-Mail versandt")
            End If

            res = emCoverLetter

        ElseIf Not mdTools.CheckBit(CInt(Me.ReportData.Category), 262144) Then
            ' Only reports whose Category has this bit set may be mailed; the others show an error
            ' and return Nothing.
            ShowError(_TF("Der Bericht '{0}' darf nicht per E-Mail versendet werden! Bitte setzen Sie den entsprechenden Haken in der Berichtsbearbeitung unter ""Kategorien"".", Me.ReportData.Name))
            res = Nothing
        Else
            ' The sender taken from the report constant is used only if the report implements
            ' IEmailReport and no sender was set.
            Dim rEmailReportLoadedFromAccessoryData As IEmailReport = TryCast(Me.Report, IEmailReport)

            If String.IsNullOrEmpty(Me.EmailFrom) AndAlso rEmailReportLoadedFromAccessoryData IsNot Nothing Then
                Me.EmailFrom = CType(Me.Report, IEmailReport).FillPlaceholders("%[Const_Report_EMail_From]%")
                ' A filled value without "@" is treated as unset, so the archive sender setting
                ' applies next.
                If Not Me.EmailFrom.Contains("@") Then Me.EmailFrom = Nothing
            End If

            Dim rEmail As IEmailReport = TryCast(Me.Report, IEmailReport)
            ' Whatever sender was chosen is passed through placeholder filling once more.
            If String.IsNullOrEmpty(Me.EmailFrom) Then Me.EmailFrom = Me.ReportData.ArchivEMailFrom
            Me.EmailFrom = rEmail.FillPlaceholders(Me.EmailFrom)

            ' The configured To field applies only when no To address was set on the job
            ' beforehand.
            If String.IsNullOrEmpty(Me.EmailRecipientTO) AndAlso Not String.IsNullOrWhiteSpace(Me.ReportData.ArchivEMailToFieldId) Then
                ' Three forms are accepted: a literal address, a placeholder text containing "%[",
                ' or a field ID or real field name.
                If Me.ReportData.ArchivEMailToFieldId.Contains("@") Then
                    Me.EmailRecipientTO = Me.ReportData.ArchivEMailToFieldId
                ElseIf rEmail IsNot Nothing AndAlso Me.ReportData.ArchivEMailToFieldId.Contains("%[") Then
                    Me.EmailRecipientTO = rEmail.FillPlaceholders(MakeText(Me.ReportData.ArchivEMailToFieldId))
                Else
                    Dim sFieldName As String = Me.ReportData.ArchivEMailToFieldId

                    ' A value that is not a field ID is tried as a real field name.
                    If Not Me.DataBlock.FieldMap.ContainsKey(sFieldName) Then
                        sFieldName = Me.DataBlock.FieldMap.FieldIDbyRealName(Me.ReportData.ArchivEMailToFieldId)
                    End If

                    If (IsEmpty(sFieldName)) Then
                        Throw New clLocalizedException("Das E-Mail-Empfänger-Feld {0} des Berichts '{1}' konnte nicht gefunden werden", Me.ReportData.ArchivEMailToFieldId, Me.ReportData.Name)
                    End If

                    ' The recipient address row is read first; the DataBlock field is the fallback
                    ' when that yields nothing.
                    If (Me.RecipientAddress IsNot Nothing AndAlso Me.RecipientAddress.Row.ContainsField(sFieldName)) Then
                        Me.EmailRecipientTO = Me.RecipientAddress.GetFieldData(sFieldName, Nothing).ValueStringNullable
                    End If

                    If (String.IsNullOrEmpty(Me.EmailRecipientTO)) Then
                        Me.EmailRecipientTO = Me.DataBlock(sFieldName).ValueString
                    End If

                End If

                ' A configured To field that resolves to nothing stops the mail with an exception
                ' instead of falling back to the address.
                If IsEmpty(Me.EmailRecipientTO) Then
                    Throw New clLocalizedException("Die E-Mail-Empfänger-Adresse, die im Bericht '{0}' konfiguriert ist, ist leer. Ein Versand der E-Mail ist deshalb nicht möglich.", Me.ReportData.Name)
                End If
            End If

            ' Without a person and without a To address there is nobody to mail, so an error is
            ' shown and Nothing returned.
            If Me.RecipientPerson Is Nothing AndAlso String.IsNullOrEmpty(Me.EmailRecipientTO) Then
                ShowError(_T("sProzess9EMailFehlt", Nothing))
                res = Nothing
            Else
                If rEmail IsNot Nothing Then
                    ' CC text without "@" is run through placeholders; a literal address is used
                    ' as is.
                    If Not String.IsNullOrWhiteSpace(Me.ReportData.ArchivEMailCcFieldId) Then
                        Dim sEmailCCFieldId As String = Me.ReportData.ArchivEMailCcFieldId

                        If Not sEmailCCFieldId.Contains("@") Then
                            sEmailCCFieldId = rEmail.FillPlaceholders(sEmailCCFieldId)
                        End If

                        If IsNotEmpty(sEmailCCFieldId) Then
                            If IsEmpty(Me.EmailRecipientCC) Then
                                Me.EmailRecipientCC = sEmailCCFieldId
                            ElseIf Not Me.EmailRecipientCC.Contains(sEmailCCFieldId) Then
                                Me.EmailRecipientCC &= "," & sEmailCCFieldId
                            End If
                        End If
                    End If

                    ' BCC replaces any earlier value instead of being appended.
                    If Not String.IsNullOrWhiteSpace(Me.ReportData.ArchivEMailBccFieldId) Then
                        If Me.ReportData.ArchivEMailBccFieldId.Contains("@") Then
                            Me.EmailRecipientBCC = Me.ReportData.ArchivEMailBccFieldId
                        Else
                            Me.EmailRecipientBCC = rEmail.FillPlaceholders(Me.ReportData.ArchivEMailBccFieldId)
                        End If
                    End If
                End If

                ' The address fallback runs only when no earlier step produced a To address.
                If String.IsNullOrEmpty(Me.EmailRecipientTO) Then
                    ' The letter recipient address takes precedence over the general recipient
                    ' address.
                    Dim addrTO As clAddress = If(Me.LetterRecipientAddress, Me.RecipientAddress)

                    If addrTO IsNot Nothing Then
                        If Settings.DBProps.UseNewAddresses.Value Then
                            ' A partially loaded address row is re-read in full so its e-mail
                            ' fields are available.
                            If addrTO.Row.FillStyle = clRowData.enRowFillStyle.enPartial Then
                                'wir brauchen das E-Mail Feld, dafür machen wir mal eine volle Abfrage
                                addrTO = New clAddress(Me.DataBlock, addrTO.Identifier)
                            End If
                            ' For recipients from table "45" the address fields are chosen by
                            ' values of the recipient row and, through field 45810, of a linked
                            ' row and its address row.
                            If Recipient.TableID = "45" Then
                                Dim rowR = Me.DataBlock.QueryRow(Me.Recipient, False)
                                If IsNotEmpty(rowR.FieldData("45810", Nothing).ValueStringNullable) Then
                                    Dim pRow = Me.DataBlock.QueryRow(New clRowIdentifier(rowR.FieldData("45810", Nothing).ValueString, rowR.Identifier.Owner, xtbl.WL.Table), False)
                                    Dim aRow = Me.DataBlock.QueryRow(New clRowIdentifier(pRow.FieldData("456B0", Nothing).ValueString, pRow.Identifier.Owner, xtbl.AD.Table), False)
                                    ' Value "10" in field 45803 prefers B0821 over B0822; any
                                    ' other value prefers B0822.
                                    If pRow.FieldData("45803", Nothing).ValueString = "10" Then
                                        Me.EmailRecipientTO = If(Not aRow.FieldData("B0821", Nothing).Empty, aRow.FieldData("B0821", Nothing).ValueStringNullable, aRow.FieldData("B0822", Nothing).ValueStringNullable)
                                    Else
                                        Me.EmailRecipientTO = If(Not aRow.FieldData("B0822", Nothing).Empty, aRow.FieldData("B0822", Nothing).ValueStringNullable, aRow.FieldData("B0821", Nothing).ValueStringNullable)
                                    End If
                                ElseIf rowR.FieldData("45803", Nothing).ValueString = "50" Then
                                    'organisation
                                    Me.EmailRecipientTO = Coalesce(addrTO.EMail1, addrTO.GetFieldData("B0821", Nothing).ValueStringNullable)
                                Else
                                    ' Persons and couples prefer B0821 and fall back to EMail1.
                                    If addrTO.Typ.IsAnyOf(clAddress.enAddressType.enPerson, clAddress.enAddressType.enCouple) Then
                                        Me.EmailRecipientTO = If(Not addrTO.GetFieldData("B0821", Nothing).Empty, addrTO.GetFieldData("B0821", Nothing).ValueStringNullable, addrTO.EMail1)
                                    Else
                                        'firma oder org
                                        Me.EmailRecipientTO = If(Not addrTO.GetFieldData("B0822", Nothing).Empty, addrTO.EMail1, addrTO.GetFieldData("B0821", Nothing).ValueStringNullable)
                                    End If
                                End If
                            ElseIf Me.RecipientPerson IsNot Nothing AndAlso Me.RecipientPerson.TableID = "10" Then
                                ' A recipient person from table "10" prefers B0821 and falls back
                                ' to EMail1.
                                Me.EmailRecipientTO = If(Not addrTO.GetFieldData("B0821", Nothing).Empty, addrTO.GetFieldData("B0821", Nothing).ValueStringNullable, addrTO.EMail1)
                            Else
                                ' All other recipients prefer EMail1 and fall back to B0821.
                                Me.EmailRecipientTO = If(IsNotEmpty(addrTO.EMail1), addrTO.EMail1, addrTO.GetFieldData("B0821", Nothing).ValueStringNullable)
                            End If
                        Else
                            ' Without the UseNewAddresses setting only EMail1 is used.
                            Me.EmailRecipientTO = addrTO.EMail1
                        End If
                    Else
                        ShowError(_T("sProzess9EMailFehlt", Nothing))
                        Return Nothing
                    End If
                End If

                ' A Reply-To without "@" is treated as placeholder text and filled from the
                ' report.
                Dim sReplyTo As String = Me.ReportData.ArchivEMailReplyTo

                If mdTools.IsNotEmpty(sReplyTo) Then
                    If Not sReplyTo.Contains("@") Then
                        sReplyTo = rEmail.FillPlaceholders(sReplyTo)
                    End If
                End If

                Dim emMail As MailMessage
                Dim altView As AlternateView = Nothing 'erzeuge alternativen Bericht (html-Body der Mail)
                Dim dictAdditionalAttachments As New Dictionary(Of String, String)

                ' A non-empty job attachment list is used directly, not copied, so the paths added
                ' below also go into that collection.
                If EmailAdditionalAttachments.Count > 0 Then
                    dictAdditionalAttachments = EmailAdditionalAttachments
                End If

                ' The MAIL format puts the report into the HTML body; every other format attaches
                ' the report as a file.
                Select Case Me.ReportData.EServiceExportFormat
                    Case enExportFormat.MAIL
                        altView = Me.Report.ExportAsEMail()

                    Case Else
                        ' The archived file is attached only if it exists and already ends with
                        ' the format's suffix.
                        If Not String.IsNullOrEmpty(Me.ArchiveFileName) AndAlso FileExist(Me.ArchiveFileName) AndAlso Me.ArchiveFileName.EndsWith(GetExportSuffix(Me.ReportData.EServiceExportFormat, Me.ReportData.ReportType)) Then
                            ' Example: pretty name "Rechnung", document number 4711 with
                            ' WithBelegNo set, and suffix "pdf" give "Rechnung_4711.pdf".
                            dictAdditionalAttachments.Add(Me.ArchiveFileName, Me.ReportData.ArchivePrettyFileName & IIf(Me.WithBelegNo, "_" & Me.Documentnumber, "") & "." & GetExportSuffix(Me.ReportData.EServiceExportFormat, Me.ReportData.ReportType))
                        Else
                            'print job hat noch keine archiveFile => exportfile gleich mailanhang setzen
                            ' Sicherstellen, dass wir eine Datei als Anhang haben.
                            Dim tempReportFilename As String = mdTemporaryFiles.GetTemporaryFileName(GetExportSuffix(Me.ReportData.EServiceExportFormat, Me.ReportData.ReportType), False, "", "").BuildUp()
                            ' Without a usable archive file the report is exported to a temporary
                            ' file, which is attached under the same naming scheme.
                            Using fsOut As New FileStream(tempReportFilename, FileMode.Create)
                                Me.Report.Export(Me.ReportData.EServiceExportFormat, fsOut, mdReport.enExportIntention.Saving)
                            End Using
                            dictAdditionalAttachments.Add(tempReportFilename, Me.ReportData.ArchivePrettyFileName & IIf(Me.WithBelegNo, "_" & Me.Documentnumber, "") & "." & GetExportSuffix(Me.ReportData.EServiceExportFormat, Me.ReportData.ReportType))
                        End If
                End Select

                ' Report attachments are merged by path; a path already present keeps its existing
                ' display name.
                For Each rep As KeyValuePair(Of String, String) In CreateReportAttachments()
                    If Not dictAdditionalAttachments.ContainsKey(rep.Key) Then
                        dictAdditionalAttachments.Add(rep.Key, rep.Value)
                    End If
                Next

                ' Attachments map file paths to the names shown in the mail.
                emMail = mdEMail.CreateMail(Me.EmailFrom, Me.EmailRecipientTO, Me.EmailRecipientCC,
                                            Me.ReportData.EmailSubject, Me.ReportData.EmailBody, altView,
                                            dictAdditionalAttachments, Me.EmailRecipientBCC, Nothing)

                ' Reply-To is added only when a value remains after placeholder filling.
                If mdTools.IsNotEmpty(sReplyTo) Then
                    emMail.ReplyToList.Add(sReplyTo)
                End If

                res = emMail
            End If
        End If
        Return res
    End Function

End Class
