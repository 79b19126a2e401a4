' Partial class piece of a print job that delivers report output: it embeds archive reference data
' into outgoing HTML mails, exports a report (with an optional HTML cover letter) and submits it
' as an upload, rasterizes PDFs into image-only PDFs, and stores an editable copy of the report
' next to its XML description. Work runs on instance state such as Report, ReportData, Archive and
' Receipt, and on values set outside this piece. Failures in the mail patch, the PDF conversion
' and the editable save are shown through ShowError and not passed to the caller.
Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier


    Public Sub PatchArchiveInformationIntoHtmlMail(oMail As System.Net.Mail.MailMessage, bArchiveExists As Boolean)
        ' Nothing is patched without a barcode key and an archive, so the mail leaves unchanged.
        If String.IsNullOrEmpty(DMSBarCodeKey) OrElse Archive Is Nothing Then
            Return
        End If

        Try
            ' A Message-ID is added only when missing, built from the barcode key, a fresh GUID
            ' and the sender's host, so each mail gets a unique ID that carries the key.
            If Not oMail.Headers.AllKeys.Contains("Message-ID") Then
                oMail.Headers.Add("Message-ID", "<xpec.to-" & DMSBarCodeKey & "-" & Guid.NewGuid().ToString("N") & oMail.From.Host & ">")
            End If
            ' The hidden table holds a "DMSKey" label and a value cell, both in white and
            ' invisible, so readers of the mail don't see it.
            Dim sPatch As String = "<table id=""mimevelDMS"" style=""display:none;""><tbody>" & vbCrLf &
                                   "<tr>" &
                                       "<td bgcolor=""#ffffff""><p class=""MsoPlainText""><span style=""font-size:+.000000001pt;color:white;background:white;"">DMSKey</span></td>" &
                                       "<td bgcolor=""#ffffff""><span style=""color:#ffffff;"">"
            ' An archived document is referenced by its encoded barcode key. Otherwise the value
            ' is the archive target's table ID and key, then "+" and the owner.
            If bArchiveExists Then
                sPatch &= mdDeEncode.Encode(DMSBarCodeKey)
            Else
                sPatch &= Archive.Target.TableID & Archive.Target.Key & "+" & Archive.Target.Owner
            End If
            sPatch &= "</span></td></tr>" & vbCrLf
            ' With no alternate views the body itself is used. If it is HTML starting with
            ' "<html", the patch goes just before "</BODY>", and with no "</BODY>" the body is
            ' used unpatched. Any other body is wrapped in a <pre> page with the patch, and a
            ' plain-text view is added first.
            If oMail.AlternateViews.Count = 0 Then
                Dim sBody As String
                If oMail.IsBodyHtml AndAlso mdToolsPrivate.Trim(oMail.Body).StartsWith("<html", StringComparison.InvariantCultureIgnoreCase) Then
                    sBody = mdToolsPrivate.Trim(oMail.Body)
                    Dim iBodyIndex As Integer = sBody.IndexOf("</BODY>", StringComparison.CurrentCultureIgnoreCase)
                    If iBodyIndex > -1 Then
                        sBody = sBody.Insert(iBodyIndex, sPatch)
                    End If
                Else
                    sBody = "<HTML><HEAD><meta http-equiv=""Content-Type"" content=""text/html;charset=utf-8"" /></HEAD><BODY><pre>" &
                            If(oMail.Body.Contains("<br>"), oMail.Body, oMail.Body.Replace(vbCrLf, vbCrLf & "<br>")) &
                                "</pre>" &
                                sPatch &
                            "</BODY></HTML>"
                    oMail.AlternateViews.Add(System.Net.Mail.AlternateView.CreateAlternateViewFromString(If(oMail.Body.Contains("<br>"), oMail.Body, oMail.Body.Replace(vbCrLf, vbCrLf & "<br>")), System.Text.Encoding.Default, "text/plain"))
                End If
                ' The HTML view is added after any plain-text view, so it is the last MIME
                ' alternative, which mail clients prefer.
                oMail.AlternateViews.Add(System.Net.Mail.AlternateView.CreateAlternateViewFromString(sBody, System.Text.Encoding.UTF8, "text/html"))
            Else
                Dim xAlternate As System.Net.Mail.AlternateView = oMail.AlternateViews(0)
                ' Only a first view that is text/html or has no content type is patched. Any other
                ' type is an error.
                If xAlternate.ContentType IsNot Nothing AndAlso xAlternate.ContentType.MediaType <> "text/html" Then
                    Throw New mimevel.common.Exceptions.MimevelException("MediaType von element 0 ist nicht text/html sondern: " & xAlternate.ContentType.MediaType)
                Else
                    ' The whole content stream is read into a buffer and then rewound, so the
                    ' original view can still be read.
                    Dim baData(xAlternate.ContentStream.Length - 1) As Byte
                    xAlternate.ContentStream.ReadExactly(baData, 0, xAlternate.ContentStream.Length)
                    xAlternate.ContentStream.Position = 0
                    ' Bytes are decoded with the view's charset, or Windows-1252 when there is
                    ' none. The new view is always UTF-8.
                    Dim sBody As String = Text.Encoding.GetEncoding(If(xAlternate.ContentType Is Nothing OrElse String.IsNullOrEmpty(xAlternate.ContentType.CharSet), "Windows-1252", xAlternate.ContentType.CharSet)).GetString(baData)
                    Dim iBodyIndex As Integer = sBody.IndexOf("</BODY>", StringComparison.CurrentCultureIgnoreCase)
                    If iBodyIndex > -1 Then
                        sBody = sBody.Insert(iBodyIndex, sPatch)
                        Dim xneu As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(sBody, System.Text.Encoding.UTF8, "text/html")
                        ' Linked resources and the transfer encoding are copied to the new view,
                        ' so embedded images referenced by content ID still resolve after the
                        ' first view is replaced.
                        If xAlternate.LinkedResources IsNot Nothing Then
                            For Each oLR As System.Net.Mail.LinkedResource In xAlternate.LinkedResources
                                xneu.LinkedResources.Add(oLR)
                            Next
                        End If
                        xneu.TransferEncoding = xAlternate.TransferEncoding
                        oMail.AlternateViews(0) = xneu
                    Else
                        ' The error includes at most the last 2000 characters of the body, which
                        ' is where "</BODY>" was expected.
                        Throw New mimevel.common.Exceptions.MimevelException("Problem: </BODY> nicht in html mail gefunden: " & sBody.Substring(Math.Max(0, sBody.Length - 2000)))
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is shown only while the flag is false. The flag is then set, so later
            ' failures pass silently.
            If Not patchArchiveInfoIntoMailExceptionAlreadyShown Then
                ShowError(ex, _T("Archiv-Information konnte nicht in die E-Mail eingebettet werden" & vbCrLf & "(Dieser Fehler wird nur einmal je Software-Start angezeigt)"), True)
            End If
            patchArchiveInfoIntoMailExceptionAlreadyShown = True
        End Try
    End Sub

    Public Sub DoUploadExport(oRecipients As clRowIdentifier())
        ' With central events enabled no upload is done here.
        If Settings.DBProps.UseCentralEvents.Value Then Return

        Dim sExportFileName As String
        ' A receipt with a file name and an empty BLOB means the file is already on disk, so it is
        ' used directly.
        If Receipt IsNot Nothing AndAlso Not String.IsNullOrEmpty(Receipt.Datei) AndAlso Receipt.BLOB.Stream.Length <= 0 Then
            sExportFileName = Receipt.Datei
        Else
            sExportFileName = mdTemporaryFiles.GetTemporaryFileName(GetExportSuffix(ReportData.EServiceExportFormat, ReportData.ReportType), False, "", "").BuildUp
            ' An existing archive file takes the place of the temporary name. Only when it is
            ' missing is the report exported into the temporary file.
            If FileExist(ArchiveFileName) Then
                sExportFileName = ArchiveFileName
            Else
                Using oFS As New System.IO.FileStream(sExportFileName, IO.FileMode.Create)
                    Report.Export(ReportData.EServiceExportFormat, oFS, mdReport.enExportIntention.Saving)
                End Using
            End If
        End If

        Dim sSubject = ReportData.ArchiveSubject
        ' The subject falls back to Suffix and then replaces the placeholder, e.g. "Invoice
        ' $SUFFIX$" with Suffix "4711" gives "Invoice 4711".
        If String.IsNullOrEmpty(sSubject) Then sSubject = Suffix
        If sSubject.Contains("$SUFFIX$") Then
            sSubject = sSubject.Replace("$SUFFIX$", Suffix)
        End If

        ' The body marker is passed to SubmitDocumentPlus as the body's content type. It is
        ' switched to "text/html" when the body is HTML.
        Dim body = "text"

        If IsNotEmpty(ReportData.ArchivEMailCoverId) Then
            Dim CoverReportId As New clRowIdentifier(ReportData.ArchivEMailCoverId, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table)
            ' A key that is not nine characters long, or an ID not found in the database, is
            ' treated as a report name and resolved by name.
            If (CoverReportId.Key IsNot Nothing AndAlso CoverReportId.Key.Length <> 9) OrElse
               Not DataBlock.GetDataEngine.CheckIDExists(CoverReportId) Then
                CoverReportId = GetReportIdentifierFromName(DataBlock, CoverReportId.Key)
            End If
            If CoverReportId Is Nothing OrElse CoverReportId.IsEmpty Then
                Throw New mimevel.common.Exceptions.MimevelException("Der Bericht " & Settings.DBProps.DesiredShippingTypeEMailReport.StringValue & " für den Wunschversand per E-Mail konnte nicht gefunden werden.")
            End If
            Dim oCoverLetterPrintJob As clPrintJob = CreateCoverLetterEMailPrintJob(CoverReportId)
            ' An empty load result means the cover report ran. Its first text/html view then
            ' becomes the email body. On failure only a warning is traced and the existing body is
            ' kept.
            Dim loadError As String = oCoverLetterPrintJob.LoadAndRunReport(False)
            If IsEmpty(loadError) Then
                Dim oCoverMail As System.Net.Mail.MailMessage = oCoverLetterPrintJob.GetReportResultAsEMail()

                ReportData.EmailBody = oCoverMail.AlternateViews.Where(Function(x) x.ContentType.MediaType = "text/html").Select(Function(x) New System.IO.StreamReader(x.ContentStream).ReadToEnd).FirstOrDefault
                body = "text/html"
            Else
                TraceWarn("Fehler beim erstellen des E-Mail-Anschreibens. Report ID " & CoverReportId.Key & ": " & loadError)
            End If
        End If
        ' A body that already starts with "<html" is sent as HTML even without a cover letter.
        If ReportData.EmailBody.StartsWithCI("<html") Then body = "text/html"
        Dim iUploadID As Integer = SubmitDocumentPlus(FixPath(sExportFileName), oRecipients, sSubject, UploadDate,
                                                    ReportData.ArchivePrettyFileName, ReportData.EmailSubject, ReportData.EmailBody, ReportData.SMSText, ReportData.EmailSend, ReportData.SMSSend, ReportData.ArchivEMailFrom, body)
        ' An upload ID of -1 or less means nothing was uploaded, so the job and receipt stay
        ' unchanged. The receipt is updated and saved only if it has a key.
        If iUploadID > -1 Then
            UploadID = iUploadID.ToString()
            Uploaded = Now
            If Receipt IsNot Nothing AndAlso Not String.IsNullOrEmpty(Receipt.Key) Then
                Receipt.Uploaded = CType(Uploaded, Date?)
                Receipt.UploadID = UploadID
                Receipt.Save()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Konvertiert die Seiten eines PDF jeweils zu einem kompletten Billd und bettet sie in ein neues PDF ein in der Größe DIN A4. 
    ''' </summary>
    ''' <param name="resultFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub ConvertPdfToImagePdf(ByVal resultFileName As String, resolution As Integer)
        ' The whole file is read into memory first, because the FileStream below truncates and
        ' overwrites the same path.
        Dim bytes = clArchiveStorage.ReadAllBytes(resultFileName)
        Try
            Using oFS As New System.IO.FileStream(resultFileName, IO.FileMode.Create)
                ConvertPdfToImagePdf(bytes, oFS, resolution)
            End Using
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Shared Sub ConvertPdfToImagePdf(pdfBytes As Byte(), oOutStream As System.IO.Stream, resolution As Integer)
        Try

            Dim oDocument = New TallComponents.PDF.Rasterizer.Document(New IO.MemoryStream(pdfBytes, False))
            Dim bitmap As SkiaSharp.SKBitmap = Nothing
            Dim iPageIdx = 0

            ' The output PDF starts with the first page's media box size, so a document without
            ' pages raises an error, which is caught and shown.
            Dim newPdf As New garveLin.Net.Tools.NewPdf(oOutStream, New System.Drawing.RectangleF(0, 0, oDocument.Pages.Item(0).MediaBox.Width, oDocument.Pages.Item(0).MediaBox.Height))
            For Each page As TallComponents.PDF.Rasterizer.Page In oDocument.Pages
                ' Points are converted to pixels at the given DPI and rounded, e.g. 595 pt at 150
                ' DPI gives 595/72*150 = 1239.58, plus 0.5 is 1240.08, so CInt gives 1240.
                Dim pageSize As Drawing.Size = New Drawing.Size(CInt((page.MediaBox.Width / 72 * resolution) + 0.5),
                                                                CInt((page.MediaBox.Height / 72 * resolution) + 0.5))
                ' One bitmap is reused across pages and only recreated when the pixel size
                ' changes, so documents with uniform pages allocate only once.
                If bitmap Is Nothing OrElse bitmap.Width <> pageSize.Width OrElse bitmap.Height <> pageSize.Height Then
                    If bitmap IsNot Nothing Then bitmap.Dispose()
                    bitmap = New SkiaSharp.SKBitmap(pageSize.Width, pageSize.Height, SkiaSharp.SKColorType.Rgba8888, SkiaSharp.SKAlphaType.Opaque)
                End If

                ' The scale resolution/72 maps PDF points onto the pixel grid that matches the
                ' bitmap size computed above.
                page.Draw(bitmap, SkiaSharp.SKMatrix.CreateScale(CSng(resolution / 72), CSng(resolution / 72)), Nothing, Nothing)
                Dim oPage = newPdf.AddPage(iPageIdx, New RectangleF(0, 0, page.MediaBox.Width, page.MediaBox.Height))
                Using oBitmap = SkiaSharp.Views.Desktop.Extensions.ToBitmap(bitmap)
                    ' The image is stretched over the page's full media box, so each output page
                    ' keeps its source page's size in points, whatever the resolution.
                    oPage.DrawImage(oBitmap, 0, 0, page.MediaBox.Width, page.MediaBox.Height, True)
                End Using

                iPageIdx += 1
            Next
            ' Close finishes the new PDF. It is skipped when an earlier step throws.
            newPdf.Close()
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Sub SaveEditableDocument(strFileName As String)

        Dim bDocument As mdReport.IReEditableDocument = TryCast(Report, mdReport.IReEditableDocument)
        Try
            ' An editable copy is written only when the setting is on and the report supports
            ' editable documents.
            If Settings.DBProps.ArchiveKeepAdditionalEditableDocument.Value AndAlso (TypeOf Report Is mdReport.IReEditableDocument) Then
                ' Storage that is not a real filesystem raises an ArgumentException, which the
                ' catch below shows as an error.
                If Not clArchiveStorage.GetStorageSpec(strFileName).StorageProvider.IsRealFilesystem Then
                    Throw New ArgumentException(_T("Editierbare Versionen eines Berichts können aktuell nur im Windows-Filesystem hinterlegt werden."))
                End If
                Dim tmpByte() As Byte = bDocument.DocumentBytes
                ' A null document only reports an error, and no file is written.
                If tmpByte Is Nothing Then
                    ShowError(_TF("Fehler beim speichern des editierbaren Originals. Das Ergebnis des Berichts {0} ({1}) ist leer.", ReportData.Name, ReportData.Key))
                    Return
                End If
                ' The file layout is a 4-byte marker, a version byte of 1, the XML length as a
                ' 4-byte unsigned integer in machine byte order, the UTF-8 XML, then the document
                ' length and bytes in the same form.
                Using oFileStream As IO.Stream = clArchiveStorage.OpenArchiveFileStreamForWriting(strFileName, True)
                    oFileStream.Write(New Byte() {202, 203, 3, 223}, 0, 4) 'magick id marker  
                    oFileStream.Write(New Byte() {1}, 0, 1) 'version marker  
                    Dim xmlByte() As Byte = Text.Encoding.UTF8.GetBytes(ToXml())
                    oFileStream.Write(BitConverter.GetBytes(CUInt(xmlByte.Length)), 0, 4) 'xmlsize
                    oFileStream.Write(xmlByte, 0, xmlByte.Length) 'xml  

                    oFileStream.Write(BitConverter.GetBytes(CUInt(tmpByte.Length)), 0, 4) 'bytesize
                    oFileStream.Write(tmpByte, 0, tmpByte.Length)
                    ' The stream is flushed before Commit, so all written bytes reach storage
                    ' before the file is committed under its final name.
                    oFileStream.Flush()
                    strFileName = clArchiveStorage.Commit(oFileStream, strFileName, True)
                End Using
            End If
        Catch ex As Exception
            ShowError(ex, _T("Fehler beim speichern des editierbaren Originals"), True)
        End Try
    End Sub

    ''' <summary>
    ''' Serialisiert das Objekt ins Xml.
    ''' </summary>
    ''' <returns></returns>
    Friend Function ToXml() As String
        ' The XML text of this job is the metadata block that SaveEditableDocument writes ahead of
        ' the editable document bytes.
        Return ToXmlDocument().ToString()
    End Function

End Class
