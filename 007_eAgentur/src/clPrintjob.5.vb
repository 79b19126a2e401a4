' Turns a report's attachment list into files for mail, builds and archives copy letters (CC
' reports), exports reports and starts report runs. CreateReportAttachments splits the attachment
' list into entries. Each entry becomes a serialized row identifier, a content-system file key, a
' nine-character row key or a plain file path, and each resolved entry yields a local path mapped
' to a display name. CreateAndAppendReportAttachmentsToEMail puts that map onto a MailMessage.
' RunCCReport runs the copy letter on a cloned data block, puts its PDF in front of the original
' report PDF, can watermark the original's pages, and then archives, exports and records the
' result in AdditionalResults. ExportReport writes through archive storage and fixes PageCount;
' the Begin/End pair runs LoadAndRunReport on its own STA thread.
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Imports eAgentur.Net.Tools
Imports mimevel.common.Exceptions

Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier
#Region "Constants "

#End Region


#Region "Properties"

#End Region

#Region " Public methods"
    ''' <summary>
    ''' Returns a map from a local file path to the name the recipient sees. It is empty when
    ''' AttachmentReportIDs is empty or when no entry resolves to a file.
    ''' </summary>
    Private Function CreateReportAttachments() As Dictionary(Of String, String)
        Dim oResult As New Dictionary(Of String, String)

        ' Placeholders are filled only when the report implements IEmailReport. The filled text is
        ' written back into ReportData, so later reads see the replaced values.
        If Not String.IsNullOrEmpty(ReportData.AttachmentReportIDs) Then
            Dim oEmailReport = TryCast(Report, mdReport.IEmailReport)
            If oEmailReport IsNot Nothing Then
                ReportData.AttachmentReportIDs = oEmailReport.FillPlaceholders(ReportData.AttachmentReportIDs)
            End If
            ' Entries are separated by line breaks, semicolons or commas, and empty pieces are
            ' dropped; for example "A;B" + CRLF + "C" gives A, B and C.
            For Each strRowAttachment As String In ReportData.AttachmentReportIDs.Split({vbCrLf, vbLf, ControlChars.Cr,
                                                                                         ";", ","}, StringSplitOptions.RemoveEmptyEntries)
                If Not String.IsNullOrEmpty(strRowAttachment) Then
                    Dim oPrintJobAttachment As clRowIdentifier = Nothing
                    ' Only entries that contain a tab are tried as serialized row identifiers. A
                    ' failed parse is swallowed, so the entry falls through to the other forms
                    ' below.
                    If strRowAttachment.Contains(ControlChars.Tab) Then
                        Try
                            oPrintJobAttachment = clRowIdentifier.DeSerialize(strRowAttachment)
                        Catch ex As Exception
                        End Try
                    End If
                    If oPrintJobAttachment Is Nothing Then
                        ' An entry with this prefix names a file in the content system; the rest
                        ' of the entry is its key.
                        If strRowAttachment.StartsWith("[CMS_File]_") Then
                            Dim strFileKey = strRowAttachment.Substring("[CMS_File]_".Length)
                            Dim oTableMapEntry As mdFieldmap.TableMap.Entry = Nothing
                            Dim oContextIdentifier As clRowIdentifier = Nothing
                            Try
                                ' The context form is "[CMS_CONTEXT:", then a two-character table
                                ' ID, then one skipped character, then the key. For example
                                ' "[CMS_CONTEXT:AB]Logo" gives table "AB" and key "Logo".
                                If strFileKey.StartsWith("[CMS_CONTEXT:") Then
                                    Dim oContextTableMapEntry = mdGlobals.TableMap(strFileKey.Substring("[CMS_CONTEXT:".Length, 2))
                                    oTableMapEntry = oContextTableMapEntry
                                    strFileKey = strFileKey.Substring("[CMS_CONTEXT:".Length + 3)


                                    ' The context row must be in the data block, have a non-empty
                                    ' identifier and be ready. Otherwise the throw below is caught
                                    ' by this Try and handled like a missing file.
                                    If DataBlock.Rows.ContainsKey(oContextTableMapEntry) AndAlso Not DataBlock.Rows(oContextTableMapEntry).Identifier.IsEmpty AndAlso DataBlock.Rows(oContextTableMapEntry).Status = clRowData.enRowStatus.enReady Then
                                        oContextIdentifier = DataBlock.GetRow(oContextTableMapEntry, False).Identifier
                                    Else
                                        Throw New MimevelException(_TF("Datensatz zur Tabelle {0} fehlt im Datablock. Ein Contextabhänger Anhang kann deshalb nicht gefunden werden.", oTableMapEntry.FriendlyName))
                                    End If

                                End If

                                ' oContextIdentifier stays Nothing for global content, and the
                                ' lookup then runs without a row context.
                                oPrintJobAttachment = clCms.GetFileForKey(DataBlock, oContextIdentifier, strFileKey, Language, DefaultLanguage).Identifier
                                ' When no file is found, the configured process (if set) is
                                ' started with a text naming the report, the key and the context,
                                ' and the entry is skipped. The mail still goes out without this
                                ' attachment.
                                If oPrintJobAttachment Is Nothing OrElse oPrintJobAttachment.IsEmpty Then
                                    If mdTools.IsNotEmpty(mdGlobals.Settings.DBProps.ContentAttachmentNotFoundProcessID.Value) Then
                                        clProcess.StartProcess(DataBlock, mdGlobals.Settings.DBProps.ContentAttachmentNotFoundProcessID.Value, Recipient, Nothing, Nothing, Nothing,
                                                               String.Format("Zum Bericht {0} wurde der Content mit dem Key {1} nicht gefunden. Kontext: {2}" & If(oContextIdentifier Is Nothing, "", vbCrLf & "Kontext-Element: {3}(ID:{4})"),
                                                                             ReportData.Key, strFileKey, If(oTableMapEntry Is Nothing, "Globaler Content", oTableMapEntry.FriendlyName), If(oContextIdentifier Is Nothing, "", DataBlock.GetRecordCaption(oContextIdentifier)), If(oContextIdentifier Is Nothing, "", oContextIdentifier.Serialize)),
                                                               "Anhang aus dem Content-System wurde nicht mitgesendet.", "")
                                    End If
                                    Continue For
                                End If
                            Catch ex As Exception
                                ' Any exception in the content lookup, including the
                                ' missing-context throw above, gets the same notification and skip
                                ' as a file that is not found.
                                If mdTools.IsNotEmpty(mdGlobals.Settings.DBProps.ContentAttachmentNotFoundProcessID.Value) Then
                                    clProcess.StartProcess(DataBlock, mdGlobals.Settings.DBProps.ContentAttachmentNotFoundProcessID.Value, Recipient, Nothing, Nothing, Nothing,
                                                           String.Format("Zum Bericht {0} wurde der Content mit dem Key {1} nicht gefunden. Kontext: {2}" & If(oContextIdentifier Is Nothing, "", vbCrLf & "Kontext-Element: {3}(ID:{4})"),
                                                                         ReportData.Key, strFileKey, If(oTableMapEntry Is Nothing, "Globaler Content", oTableMapEntry.FriendlyName), If(oContextIdentifier Is Nothing, "", DataBlock.GetRecordCaption(oContextIdentifier)), If(oContextIdentifier Is Nothing, "", oContextIdentifier.Serialize)),
                                                           "Anhang aus dem Content-System wurde nicht mitgesendet.", "")
                                End If
                                Continue For
                            End Try

                        End If
                    End If

                    ' A nine-character entry is read as a row key in this print job's owner and
                    ' table. It replaces anything parsed for it above.
                    If strRowAttachment.Length = 9 Then
                        oPrintJobAttachment = New clRowIdentifier(strRowAttachment, Identifier.Owner, Identifier.Table)
                    End If

                    ' Rows are dispatched by table ID: "90" runs a nested print job, "7Q" reads a
                    ' file row, and any other table adds nothing. Entries without an identifier
                    ' are treated as file paths.
                    If oPrintJobAttachment IsNot Nothing Then
                        If oPrintJobAttachment.TableID = "90" Then
                            Dim oAttPrintJob As New clPrintJob(DataBlock, oPrintJobAttachment)

                            ' The output target follows the attachment's export format. CSV, XLS
                            ' and XLSX go to Excel, DOC to Word, TIFF to TIFF, and every other
                            ' format to PDF.
                            If oAttPrintJob.ReportData.EServiceExportFormat.IsAnyOf(mdReport.enExportFormat.CSV, mdReport.enExportFormat.XLS, mdReport.enExportFormat.XLSX) Then
                                oAttPrintJob.Output = ExcelExport
                            ElseIf oAttPrintJob.ReportData.EServiceExportFormat.IsAnyOf(mdReport.enExportFormat.DOC) Then
                                oAttPrintJob.Output = WordExport
                            ElseIf oAttPrintJob.ReportData.EServiceExportFormat.IsAnyOf(mdReport.enExportFormat.TIFF) Then
                                oAttPrintJob.Output = TIFFExport
                            Else
                                oAttPrintJob.Output = PDFExport
                            End If
                            oAttPrintJob.Recipient = Me.Recipient
                            ' The attachment is archived only when the parent report has the
                            ' ArchiveAttachmentReports flag.
                            oAttPrintJob.ArchiveReport = (ReportData.ArchiveFlags And clReportData.enReportArchiveFlags.ArchiveAttachmentReports) > 0
                            oAttPrintJob.ShowFile = False
                            oAttPrintJob.WithBelegNo = Me.WithBelegNo
                            oAttPrintJob.FirstPages = 0
                            ' The parent's parameter cache is passed on only when the parent
                            ' report implements IParentReportInfo; otherwise Nothing is passed.
                            Dim oRunResult As clReportRunResult = oAttPrintJob.LoadAndRunReportWithErrorInfo(Nothing, False, TryCast(Report, mdReport.IParentReportInfo)?.ParameterCache)
                            ' A run marked as an optional attachment adds no file, is not archived
                            ' and raises no error, even when it failed.
                            If Not oRunResult.IsOptionalAttachment Then
                                If String.IsNullOrEmpty(oRunResult.ErrorMessage) Then
                                    ' The attachment is archived before it is exported to a new
                                    ' temporary file.
                                    oAttPrintJob.WorkerArchiveReport()
                                    Dim strExportFilePath = mdTemporaryFiles.GetTemporaryFileName(GetExportSuffix(oAttPrintJob.ReportData.EServiceExportFormat, oAttPrintJob.ReportData.ReportType), False, "", "").BuildUp
                                    Using fs As New FileStream(strExportFilePath, FileMode.Create)
                                        oAttPrintJob.Report.Export(oAttPrintJob.ReportData.EServiceExportFormat, fs, mdReport.enExportIntention.Saving)
                                    End Using

                                    ' The display name is ArchiveSubject plus the export suffix;
                                    ' for example subject "Invoice" with suffix "pdf" gives
                                    ' "Invoice.pdf".
                                    oResult.Add(strExportFilePath, $"{oAttPrintJob.ReportData.ArchiveSubject}.{GetExportSuffix(oAttPrintJob.ReportData.EServiceExportFormat, oAttPrintJob.ReportData.ReportType)}")
                                Else
                                    ' An error in any attachment run aborts the whole parent
                                    ' report.
                                    Throw New MimevelException(_TF("Fehler im Printjob des Anhangs (Bericht: {0} ({1})): {2}." & vbCrLf & "Der ganze Bericht kann nicht gedruckt werden.", oAttPrintJob.ReportData.Name, oAttPrintJob.ReportData.Key, oRunResult.ErrorMessage))
                                End If
                            End If
                        ElseIf oPrintJobAttachment.TableID = "7Q" Then

                            Dim oFile = New clFile(DataBlock, DataBlock.QueryRow(oPrintJobAttachment, False))
                            ' The display name is the designation without trailing dots, plus
                            ' FileType or the stored file's extension. For example designation
                            ' "Contract.", an empty type and file "x.pdf" give "Contract.pdf";
                            ' with no designation the stored file name is used.
                            oResult.Add(FixPath(oFile.File), If(mdTools.IsEmpty(oFile.Designation), clArchiveStoragePath.GetFileName(oFile.File), $"{oFile.Designation.TrimEnd("."c)}.{If(mdTools.IsEmpty(oFile.FileType), clArchiveStoragePath.GetExtension(oFile.File).TrimStart("."c), oFile.FileType)}"))
                            ' Files are archived only with the ArchiveAttachmentFiles flag set. A
                            ' new DMS archive entry gets a generated target name from the file
                            ' type, the file is copied there, and a failed copy throws before
                            ' Archive runs.
                            If (ReportData.ArchiveFlags And clReportData.enReportArchiveFlags.ArchiveAttachmentFiles) > 0 Then
                                Dim oArchive = New clArchiveManager(DataBlock, Me.Recipient)
                                oArchive.EventType = "DMS"
                                oArchive.Subject = oFile.Designation
                                oArchive.WebPublic = Me.Archive.WebPublic
                                oArchive.PrimaryFile.DMSType = oFile.DMSType
                                oArchive.PrimaryFile.File = oArchive.PrimaryFile.GetFileName("", oFile.FileType)
                                oArchive.PrimaryFile.Designation = oFile.Designation
                                oArchive.PrimaryFile.FileType = oFile.FileType
                                If Not TryCopy(mdTools.FixPath(oFile.File), mdTools.FixPath(oArchive.PrimaryFile.File), False) Then
                                    Throw New MimevelException(_TF("Der Datei-Anhang ({0}) {1} konnte nicht im Pfad {2} archiviert werden", oFile.Key, mdTools.FixPath(oFile.File), mdTools.FixPath(oArchive.PrimaryFile.File)))
                                End If
                                oArchive.Archive(PublishDate)
                            End If
                        End If
                    Else
                        ' A plain path is added only if it exists, and nonexistent paths are
                        ' skipped silently. The same path listed twice makes Dictionary.Add throw.
                        If FileExist(strRowAttachment) Then
                            oResult.Add(strRowAttachment, clArchiveStoragePath.GetFileName(strRowAttachment))
                        End If
                    End If
                End If
            Next
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Files missing from archive storage are skipped. Each stream opened here belongs to its
    ''' Attachment, which the MailMessage disposes together with its attachments.
    ''' </summary>
    Private Sub CreateAndAppendReportAttachmentsToEMail(oEMail As MailMessage)
        Dim fileAttachments As Dictionary(Of String, String) = CreateReportAttachments()
        If fileAttachments IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, String) In fileAttachments
                Dim strAttachment = pair.Key
                If clArchiveStorage.Exists(strAttachment) Then
                    oEMail.Attachments.Add(New Attachment(clArchiveStorage.OpenArchiveFileStreamForReading(strAttachment, True), pair.Value))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Erstellt einen Kopieschreiben-Bericht und archiviert ihn. 
    ''' </summary>
    ''' <param name="oAddress">Die Anschrift, an die das Kopieschreiben versendet werden soll.</param>
    ''' <param name="strOriginalReportPdf">Die dazugehörige "richtige" Anschreibensvorlage als Pdf, nach dem Datenmerge. Dieses ist dann die letzte Seite des Kopieschreibens.</param>
    ''' <remarks></remarks>
    Private Sub RunCCReport(oAddress As clAddress, strOriginalReportPdf As String, bWasserzeichen As Boolean)
        ' The copy letter is found by report name. If it is missing, an information dialog is
        ' shown and no copy is produced.
        Dim oIDKopieanschreiben = mdReport.GetReportIdentifierFromName(DataBlock, "Kopie-Anschreiben")
        If oIDKopieanschreiben Is Nothing Then
            ShowInfo(Nothing, _T("Kopie-Schreiben", Nothing), _T("Das Kopieschreiben kann nicht erzeugt werden, weil der Bericht mit dem Namen ""Kopie-Anschreiben"" nicht vorhanden ist.", Nothing), Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
            Exit Sub
        End If

        ' The rows are cloned so the copy letter's changes to data do not reach this job's data
        ' block.
        Dim oDBKopie As clDataBlock = DataBlock.Clone("clPrintJob.RunCCReport", clDataBlock.enCloneFlags.CloneRows, False)

        Dim oPrintjobKopie As New clPrintJob(oDBKopie, oIDKopieanschreiben)
        oPrintjobKopie.Output = Output
        oDBKopie.SetUniqueID(RecipientAddress.Identifier)

        oPrintjobKopie.Recipient = Recipient
        oPrintjobKopie.RecipientPerson = RecipientPerson
        oPrintjobKopie.RecipientAddress = oAddress ' Ziel-Adresse einsetzen
        ' The locale comes from address field B0408 when it has a value, and otherwise from this
        ' job's locale.
        oPrintjobKopie.Locale = mdTools.Coalesce(oAddress.GetFieldData("B0408", Nothing).ValueString, Locale)
        oPrintjobKopie.DefaultLanguage = mdTools.Coalesce(DefaultLanguage, mgDefaultLanguage)
        oPrintjobKopie.ArchiveReport = ArchiveReport

        oPrintjobKopie.RecipientSource = RecipientSource
        oPrintjobKopie.AllowDistributionLockOverride = AllowDistributionLockOverride
        oPrintjobKopie.CCReportOriginalPrintJob = Me
        oPrintjobKopie.Sender = Sender
        oPrintjobKopie.MassActionRunID = Me.MassActionRunID
        oPrintjobKopie.LetterReason = LetterReason
        oPrintjobKopie.ReportData.ArchivEMailCoverId = ReportData.ArchivEMailCoverId
        oPrintjobKopie.DesiredShippingExportDirectory = Me.DesiredShippingExportDirectory

        ' A copy export name is derived only on a real filesystem; for example "C:\out\letter.pdf"
        ' with address key "123" gives "C:\out\letter_CC_123.pdf".
        If mdTools.IsNotEmpty(ExportFileName) AndAlso clArchiveStorage.GetArchiveStorageProvider(ExportFileName).IsRealFilesystem Then
            oPrintjobKopie.ExportFileName = $"{Path.GetDirectoryName(ExportFileName)}\{Path.GetFileNameWithoutExtension(ExportFileName)}_CC_{oAddress.Key}{Path.GetExtension(ExportFileName)}"
        End If

        ' This runs after the earlier SetUniqueID with the original recipient address, so the
        ' cloned block ends with the target address.
        oPrintjobKopie.DataBlock.SetUniqueID(oAddress.Identifier)

        ' The copy's archive table comes from the original archive's table ID. Without one, the
        ' parameter gets the "B0000|ARCHIVETABLE:" prefix.
        If ArchiveReport AndAlso Archive IsNot Nothing Then
            If Archive.Identifier.TableID IsNot Nothing Then
                oPrintjobKopie.ReportData.ArchiveTableId = Archive.Identifier.TableID
            Else
                oPrintjobKopie.ReportData.Parameter = $"B0000|ARCHIVETABLE:{ReportData.Parameter}"
            End If
        End If

        ' Receipt data is taken over only without a watermark. The ArchiveReport set to False here
        ' is reset from this job before WorkerArchiveReport runs.
        If WithBelegNo AndAlso Not bWasserzeichen Then
            oPrintjobKopie.Receipt = Receipt
            oPrintjobKopie.WithBelegNo = WithBelegNo
            oPrintjobKopie.DMSBarCodeKey = DMSBarCodeKey
            oPrintjobKopie.Documentnumber = Documentnumber
            oPrintjobKopie.ArchiveReport = False
        End If

        If oPrintjobKopie.ReportData.StationaryID = mdReport.cstrUseStandardReport Then
            oPrintjobKopie.ReportStationaryID = ReportStationaryID
        End If
        ' The subject comes from the archive entry if there is one, else from the report data.
        ' With a watermark it gets the "Kopie: " prefix.
        Dim strKopieSubject As String = If(Archive Is Nothing, ReportData.ArchiveSubject, Archive.Subject)
        If bWasserzeichen Then
            strKopieSubject = $"Kopie: {strKopieSubject}"
        End If
        Dim allPdfList As New List(Of Byte())

        ' Erste Seite, ab der das Wasserzeichen aufgebracht wird
        Dim currentPageCount = 1

        oPrintjobKopie.ShowFile = ShowFile
        oPrintjobKopie.Archive.WebPublic = False
        ' A cover letter is run only when this job has no recipient address or the target differs
        ' from it. Otherwise only the original is used and the watermark starts at page 1.
        If Me.RecipientAddress Is Nothing OrElse oAddress.Identifier <> Me.RecipientAddress.Identifier Then
            If Not mdGlobals.Settings.DBProps.OpenCCReportResult.Value Then
                oPrintjobKopie.ShowFile = False
            End If
            ' A non-empty error string from the sub-report run aborts the copy.
            Dim strOpenSubreportError As String = oPrintjobKopie.LoadAndRunSubReport(TryCast(Report, mdReport.IParentReportInfo), strKopieSubject, ReportData)

            If mdTools.IsNotEmpty(strOpenSubreportError) Then
                Throw New MimevelException(strOpenSubreportError)
            End If
            Dim oOpenMemStream As New MemoryStream()
            mdReport.ExportPdfToMemoryStream(oPrintjobKopie.Report, oOpenMemStream)
            If oOpenMemStream Is Nothing OrElse oOpenMemStream.Length = 0 Then
                Throw New MimevelException($"RunCCReport failed: Report Result for ""Kopie-Anschreiben"" is empty")
            End If
            allPdfList.Add(oOpenMemStream.ToArray)

            ' In duplex mode (Output containing ";duplex" in any case, or the
            ' EmptySideAfterCCCover flag), a cover with an odd page count gets a blank page so the
            ' original starts on a new sheet. For example, a three-page cover gives 1+3+1=5, so
            ' the original starts at page 5.
            If (Not String.IsNullOrEmpty(Output) AndAlso Output.ContainsCI(";duplex")) OrElse mdTools.IsFlagSet(CInt(ReportData.PrintFlags), enPrintFlags.EmptySideAfterCCCover) Then
                ' neuen leere Seite duplex
                Using oPdf As New Pdf(oOpenMemStream.ToArray)
                    currentPageCount += oPdf.PageCount

                    ' Leere seite einfügen, falls die nachfolgende Seite (nach der Kopie) auf die Rückseite kommt
                    If oPdf.PageCount Mod 2 = 1 Then
                        Dim oLastPageSize = oPdf.Page(oPdf.PageCount).Size
                        allPdfList.Add(clMetaReport.CreateBlankPdfPage(oOpenMemStream.ToArray))
                        currentPageCount += 1
                    End If
                End Using
            Else

                ' neues Blatt Papier, aber nicht unbedingt beidseitig
                ' neue Seite mit normalem Papier
                Using oPdf As New Pdf(oOpenMemStream.ToArray)
                    ' Without duplex the counter only moves past the cover pages; for example a
                    ' two-page cover gives 3.
                    currentPageCount += oPdf.PageCount
                End Using

            End If
        End If

        ' now we add the original print (the word report from merge)
        Dim oMemOpenReport As New MemoryStream(clArchiveStorage.ReadAllBytes(strOriginalReportPdf))
        Dim pdfBytesWithWatermark() As Byte = Nothing
        Dim oMemAllReports As New MemoryStream
        ' The original PDF is read from archive storage and appended last, after the cover and any
        ' blank page.
        allPdfList.Add(oMemOpenReport.ToArray)

        ' Alles zusammentuckern (Kopieanschreiben und eigentlicher Bericht)
        Pdf.CombinePDFs(allPdfList.ToArray(), oMemAllReports)
        If bWasserzeichen Then
            ' Wasserzeichen auf die Seiten aufbringen, die erst die des Anschreibens sind
            Dim oSettings = clCCWatermarkSettings.Instance

            Dim oPdfResult As New Pdf(oMemAllReports.ToArray)
            ' Only pages from currentPageCount to the end are stamped, which are the original's
            ' pages. Text, colour, angle, font and alignment come from the shared watermark
            ' settings, and the position is given in millimetres and converted to PDF units.
            For iPage = currentPageCount To oPdfResult.PageCount
                ' Wasserzeichen auf die richtige Seite
                Dim oPage As WritablePdfPage = oPdfResult.Page(iPage)
                oPage.SetColor(Color.Blue)
                oPage.SetFillColor(oSettings.Color)
                Dim p = oPage.MMToPdf(oSettings.Position)
                Dim Alignment = oSettings.Alignment
                oPage.DrawRotatedText(oSettings.Text, p.X, p.Y, oSettings.Angle, oSettings.Font.Name, oSettings.Font.SizeInPoints, Alignment)
            Next
            pdfBytesWithWatermark = oPdfResult.GetResultPdfBytes()
        Else
            pdfBytesWithWatermark = oMemAllReports.ToArray
        End If

        ' The copy's report is replaced by a PDF report over the combined bytes. Its page count is
        ' the sum of the copy job's and this job's report page counts.
        oPrintjobKopie.Report = New clPDFReport(oDBKopie, oDBKopie.GetRow(oPrintjobKopie.Identifier, False, False), oPrintjobKopie, pdfBytesWithWatermark, oPrintjobKopie.Report.DocumentExportMetaInformation.PageCount + Me.Report.DocumentExportMetaInformation.PageCount)
        oPrintjobKopie.ReportData.Adressverwendung = 0
        oPrintjobKopie.ReportData.ArchivePrettyFileName = ReportData.ArchivePrettyFileName

        ' Printjob Kopieanschreiben archivieren
        oPrintjobKopie.Status = enPrintJobStatus.enFinished ' Damit nichts gedruckt wird
        ' The archive entry is linked to the original. With central events it takes the original's
        ' source and primary file event ID as parent; otherwise its source is the original archive
        ' identifier.
        If Archive IsNot Nothing Then
            Dim bUseCentralEvents = mdGlobals.Settings.DBProps.UseCentralEvents.Value
            If String.IsNullOrEmpty(Archive.ID) = False Then
                If bUseCentralEvents Then
                    oPrintjobKopie.Archive.Source = Archive.Source
                    oPrintjobKopie.Archive.ParentID = Archive.PrimaryFile.EventID
                Else
                    oPrintjobKopie.Archive.Source = Archive.Identifier
                End If
            End If
            If oPrintjobKopie.Archive IsNot Nothing Then
                oPrintjobKopie.Archive.PrimaryFile.ReportID = Archive.PrimaryFile.ReportID
            End If
        End If

        oPrintjobKopie.ArchiveReport = ArchiveReport
        oPrintjobKopie.WorkerArchiveReport()
        ' When there is a receipt and no archive file name yet, one is derived from this job's
        ' file. For example "D:\a\brief.pdf" with key "123" gives "D:\a\brief.cc_to_123.pdf",
        ' which is rotated and also used as the export name.
        If oPrintjobKopie.Receipt IsNot Nothing AndAlso ReportData.BelegTyp > 0 AndAlso mdTools.IsEmpty(oPrintjobKopie.ArchiveFileName) AndAlso mdTools.IsNotEmpty(Me.ArchiveFileName) Then
            oPrintjobKopie.ArchiveFileName = Path.ChangeExtension(ArchiveFileName, $"cc_to_{oAddress.Key}{Path.GetExtension(ArchiveFileName)}")
            mdAutoUpdate.RotateFile(oPrintjobKopie.ArchiveFileName, 3)
            oPrintjobKopie.ExportFileName = oPrintjobKopie.ArchiveFileName
        End If

        ' Status auf archiviert setzen, denn der Bericht wird nicht erneut ausgeführt
        oPrintjobKopie.Status = enPrintJobStatus.enArchived
        ' The status is archived during export so the report is not run again. After the export it
        ' is set to printed and the report is added to AdditionalResults.
        oPrintjobKopie.WorkerExportOrPrintReport(False, ReportData)
        oPrintjobKopie.Status = enPrintJobStatus.enPrinted
        AdditionalResults.Add(oPrintjobKopie.Report)
    End Sub

    ''' <summary>
    ''' Throws when the report does not support the requested format. It returns the name that
    ''' archive storage commits, which can differ from the name that MakeExportFilename builds.
    ''' </summary>
    Public Function ExportReport(Report As mdReport.IReport, lType As mdReport.enExportFormat, FileName As String,
                                 eExportIntention As mdReport.enExportIntention, Optional exportPath As String = "") As String
        Dim strExportFileName As String = FileName
        If Not Report.AvailableExportFormats.Contains(lType) Then
            Throw New MimevelException(Me.GetType.Name & ": Der Export dieses Reports ist nur in folgenden Formaten möglich: " & String.Join(",", Report.AvailableExportFormats))
        End If
        strExportFileName = Report.MakeExportFilename(lType, FileName)

        ' Exportieren an den entsprechenden Ort kopieren
        Using fs As Stream = clArchiveStorage.OpenArchiveFileStreamForWriting(strExportFileName, True)
            Report.Export(lType, fs, eExportIntention)
            strExportFileName = clArchiveStorage.Commit(fs, strExportFileName, True)
            ' When the export metadata reports zero pages, a PDF is counted again from the written
            ' stream; other formats keep zero.
            PageCount = Report.DocumentExportMetaInformation.PageCount
            If PageCount = 0 Then
                SetPageCount(lType, fs)
            End If
        End Using

        ' Zur Inboxlösung ein Event senden bei Export
        If lType = mdReport.enExportFormat.PDF Then
            Try
                mdGlobals.DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enReportGenerated, Me, lType, strExportFileName)
            Catch ex As Exception
                mdLogger.LogException("clPrintjob.ExportReport", ex)
            End Try
        End If


        If lType = mdReport.enExportFormat.PDF Then
            ' The flag is searched with exportPath as a prefix, but the regex takes the first
            ' match without the prefix. For example "CONVERT_PDF_PAGES_TO_IMAGES_WITH_RES=150"
            ' gives 150 dpi; a flag with no digits makes Integer.Parse throw.
            If mdGlobals.Settings.DBProps.DebugFlags.StringValue.Contains($"{exportPath}CONVERT_PDF_PAGES_TO_IMAGES_WITH_RES=") Then
                Dim row = Regex.Match(mdGlobals.Settings.DBProps.DebugFlags.StringValue, "CONVERT_PDF_PAGES_TO_IMAGES_WITH_RES=(\d*)")
                Dim dpi = Integer.Parse(row.Groups(1).Value)
                ConvertPdfToImagePdf(strExportFileName, dpi)
            End If
        End If
        Return strExportFileName
    End Function

    ''' <summary>
    ''' Only PDF is handled: the stream is rewound before the PDF reader counts its pages, so it
    ''' must be seekable.
    ''' </summary>
    Private Sub SetPageCount(lType As mdReport.enExportFormat, ByVal oFileStream As System.IO.Stream)
        Select Case lType
            Case mdReport.enExportFormat.PDF
                oFileStream.Seek(0, SeekOrigin.Begin)
                Dim reader As New iTextSharp.text.pdf.PdfReader(oFileStream, True)
                PageCount = reader.NumberOfPages
        End Select
    End Sub

    ''' <summary>
    ''' The report runs on a new single-threaded-apartment thread, and its return value goes into
    ''' the result object that EndLoadAndRunReport reads.
    ''' </summary>
    Public Function BeginLoadAndRunReport(Optional ThrowExceptions As Boolean = False) As IAsyncResult
        Dim result As New ThreadAsyncResult()
        result.thread = New Threading.Thread(
                Sub() result.value = LoadAndRunReport(ThrowExceptions)
            )
        result.thread.SetApartmentState(Threading.ApartmentState.STA)
        result.thread.Start()
        Return result
    End Function

    ''' <summary>
    ''' Only a result created by BeginLoadAndRunReport can be passed here; any other IAsyncResult
    ''' makes the CType fail.
    ''' </summary>
    Public Function EndLoadAndRunReport(ByVal AsyncCall As IAsyncResult) As String
        Return CType(AsyncCall, ThreadAsyncResult).EndInvoke()
    End Function

    ''' <summary>
    ''' Runs without a mass-action container or parameter cache.
    ''' </summary>
    Public Function LoadAndRunReport(Optional ThrowExceptions As Boolean = False) As String
        Return LoadAndRunReport(Nothing, ThrowExceptions, Nothing)
    End Function

    ''' <summary>
    ''' Returns the run's error message, or Nothing when the run result itself is Nothing.
    ''' </summary>
    Friend Function LoadAndRunReport(oMassActionResultsContainer As IReportPrepareMassActionRun, ThrowExceptions As Boolean, oParameterCache As mdReport.ReportParameterCache) As String
        Return LoadAndRunReportWithErrorInfo(oMassActionResultsContainer, ThrowExceptions, oParameterCache)?.ErrorMessage
    End Function
#End Region

End Class
