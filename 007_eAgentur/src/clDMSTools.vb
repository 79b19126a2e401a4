' Handles document-management scanning end to end: it prints barcode labels for records, reads
' barcodes from scanned PDFs, images and saved mails, maps barcode text to database rows, and
' files each scanned file against the row it names. clDMSTools holds the shared helpers: label
' printing, scan-number allocation, multi-threaded barcode reading, blank-page detection, and a
' thread count derived from physical memory. clScanQueue collects clScanJob items from an inbox
' directory or from POP3/IMAP4 accounts, and WorkQueue hands them to clDMSMassAction. Its runners
' read each file's barcodes, split PDFs that carry several targets into new jobs, resolve the
' target with CheckBarcode and call clScanJob.DoWork, which moves the file into the archive and
' updates the target row. Runners of one run share DMSRunnerData: Checklist rejects a barcode
' resolved twice, and DocumentsInUse serialises voting-paper merges for the same record across
' threads.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports Microsoft.Management.Infrastructure
Imports eAgentur.xtbl
Imports eAgentur.DMS
Imports eAgentur.Net.Tools
Imports mimevel
Imports mimevel.common.Exceptions
Imports mimevel.crypto

''' <summary>
''' clDMSTools' own methods and properties are all Shared, and the static locals in
''' GetNextDMSScanNumber, ReadBarcodeFromFileHelper and TotalPhysicalMemory live for the whole
''' process, so the values they cache survive across calls and across data blocks.
''' </summary>
Public Class clDMSTools
    Public Const ScanUserPrefix = "Scan"
    Public Const SettingUserPop3MailAddresses As String = "ScanPop3ScannerMailAddresses"
    Public Const SettingUserDirectory = "ScanInboxPath"
    Public Const SettingEmailInboxes = "ScanEmailInboxes"
    ''' <summary>
    ''' Fraction of dark pixels below which CheckIfPageIsBlank calls a page blank. For a 1000 x 1000
    ''' bitmap the limit is 1,000,000 * 0.0007 = 700, so 699 dark pixels still count as blank and
    ''' 700 do not.
    ''' </summary>
    Private Const cBlankPixelPercentage As Double = 0.0007

    ''' <summary>
    ''' Table IDs for which PrintSingleLabel prints the label without archiving the report and skips
    ''' the final Archive() call; the test is IsAnyOf on the identifier's TableID.
    ''' </summary>
    Private Shared NoArchiveBarcodeLabelTables As String() = New String() {"7U"}

    ''' <summary>
    ''' Forwarded from mdDMSGlobals; ScanDir compares each file's lower-cased extension, dot
    ''' included, against this list.
    ''' </summary>
    Public Shared ReadOnly Property AllowedExtensions As String()
        Get
            Return mdDMSGlobals.AllowedExtensions
        End Get
    End Property

    ''' <summary>
    ''' Entry point for label printing. The report name and the printer name must both be set before
    ''' the dialog opens; if either is empty the user gets an error and nothing is printed. Each
    ''' label the dialog returns is printed on its own through PrintSingleLabel, and any exception
    ''' is shown rather than rethrown, so a caller never sees a failure.
    ''' </summary>
    Public Shared Sub PrintLabel(DataBlock As clDataBlock, oIdentifier As clRowIdentifier)
        Try
            If String.IsNullOrEmpty(Settings.DBProps.DMSLabelReportName.Value) Then
                ShowError(_T("Es wurde kein Bericht für den Labeldruck in den Parametern angegeben!"))
                Exit Sub
            End If
            If String.IsNullOrEmpty(Settings.DBProps.DMSBarCodePrinter.Value) Then
                ShowError(_T("Es wurde kein Drucker für den Labeldruck in den Parametern angegeben!"))
                Exit Sub
            End If
            Dim frm = New frmDMSLabel(DataBlock)
            ' RunDialog yields one entry per label to print, proposed for today. Entries of type
            ' clPossibleLabels carry their own target record, which replaces the identifier passed
            ' in, so one dialog run can print labels for several records.
            For Each l In frm.RunDialog(oIdentifier, Date.Today)
                Dim oPossibleLabel = TryCast(l, frmDMSLabel.clPossibleLabels)
                If oPossibleLabel IsNot Nothing Then
                    PrintSingleLabel(DataBlock, oPossibleLabel.Target, l)
                Else
                    PrintSingleLabel(DataBlock, oIdentifier, l)
                End If
            Next
            frm.Dispose()
        Catch ex As Exception
            ShowError(ex, _T("Die Erstellung der Dokumentregistrierung ist fehlgeschlagen."))
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the label report by the name stored in the settings and hands it to the
    ''' four-argument overload. When the name does not resolve, the error is shown and Nothing is
    ''' returned, so callers must allow for a missing archive manager.
    ''' </summary>
    Public Shared Function PrintSingleLabel(DataBlock As clDataBlock, oIdentifier As clRowIdentifier, l As clLabelProps) As clArchiveManager
        Dim oReportIdentifier = GetReportIdentifierFromName(DataBlock, Settings.DBProps.DMSLabelReportName.Value)
        If oReportIdentifier Is Nothing Then
            ShowError(String.Format(_T("Der für den Labeldruck in den Parametern angegebene Bericht '{0}' existiert nicht!"), Settings.DBProps.DMSLabelReportName.Value))
            Return Nothing
        End If
        Return PrintSingleLabel(DataBlock, oIdentifier, l, oReportIdentifier)
    End Function

    ''' <summary>
    ''' Prints one barcode label for oIdentifier and returns the archive manager that belongs to it.
    ''' The report is disposed in Finally, even when loading, running or archiving throws. Tables
    ''' listed in NoArchiveBarcodeLabelTables only get a barcode key and an unarchived report; every
    ''' other table gets an archived, inbound DMS entry filled from the label properties, which is
    ''' written at the latest by the Archive() call near the end.
    ''' </summary>
    Public Shared Function PrintSingleLabel(DataBlock As clDataBlock, oIdentifier As clRowIdentifier, l As clLabelProps, oReportID As clRowIdentifier) As clArchiveManager
        Dim oPrintJob = New clPrintJob(DataBlock, oReportID)
        Try
            ' With metafile spooling the report is laid out without a printer, and
            ' PrintToDMSPrinter later sends the rendered page to the label printer itself; without
            ' it the job prints straight to the configured printer.
            If Settings.DBProps.DMSLabelUseMetafileSpooling.Value Then
                oPrintJob.Output = "Drucker: <Ohne Drucker layouten>"
            Else
                oPrintJob.Output = MakeText(Settings.DBProps.DMSBarCodePrinter.Value)
            End If
            If oIdentifier.TableID.IsAnyOf(NoArchiveBarcodeLabelTables) Then
                oPrintJob.Recipient = oIdentifier
                oPrintJob.ArchiveReport = False
                oPrintJob.ShowFile = False
                oPrintJob.FirstPages = 0
                oPrintJob.PrintBarcode = True
                ' The printed barcode text is table ID, key, a plus sign and the owner: table
                ' "AB", key "000123" and owner "XY" give "AB000123+XY". CheckBarcode's separator
                ' branch reads this back as a two-character table token, then key and owner split
                ' at the '+'.
                oPrintJob.DMSBarCodeKey = oIdentifier.TableID & oIdentifier.Key & "+" & oIdentifier.Owner
                oPrintJob.AllowDistributionLockOverride = True
                ' The archive manager is only created here when the print job has none, so an
                ' archive already set up by clPrintJob for the recipient is reused.
                If oPrintJob.Archive Is Nothing Then oPrintJob.Archive = New clArchiveManager(DataBlock, oIdentifier)

                ' Metadata is copied only while the entry is not yet archived, so printing another
                ' label for an already archived record leaves its description, date and subject
                ' unchanged.
                If Not oPrintJob.Archive.Archived Then
                    oPrintJob.Archive.EventType = "DMS"
                    oPrintJob.Archive.Description = l.Description
                    oPrintJob.Archive.StartDate = l.StartDate
                    oPrintJob.Archive.Subject = l.Subject
                End If
            Else
                oPrintJob.Recipient = oIdentifier
                oPrintJob.ArchiveReport = True
                oPrintJob.ShowFile = False
                oPrintJob.FirstPages = 0
                oPrintJob.PrintBarcode = True
                oPrintJob.AllowDistributionLockOverride = True

                ' Besides description, date and subject, the archived entry takes the label's scan
                ' ID, uses the subject again as DMS type and is flagged inbound. WebPublic is only
                ' overwritten when the label carries an explicit value, so Nothing keeps the
                ' archive's current setting.
                If Not oPrintJob.Archive.Archived Then
                    oPrintJob.Archive.EventType = "DMS"
                    oPrintJob.Archive.Description = l.Description
                    oPrintJob.Archive.StartDate = l.StartDate
                    oPrintJob.Archive.Subject = l.Subject
                    oPrintJob.Archive.PrimaryFile.ScanID = l.ScanID
                    oPrintJob.Archive.PrimaryFile.DMSType = l.Subject
                    oPrintJob.Archive.InBound = True
                    If l.WebPublic.HasValue Then
                        oPrintJob.Archive.WebPublic = l.WebPublic.Value
                    End If
                End If
            End If

            ' A label that already has a scan ID is not printed at all; only the archiving below
            ' still happens.
            If Not IsNotEmpty(l.ScanID) Then

                ' A report without its own parameter is bound to the target row through the key
                ' field. CheckUniqueID returning True is treated in this file as "no row with this
                ' ID exists" (see AddScanedDocumentToCase). In that case key and owner are put on
                ' the data block, and the report reads a one-row derived table built from the two
                ' escaped literals and aliased with the table's SQL name; otherwise it reads the
                ' real row through SQLFullSelect.
                If String.IsNullOrEmpty(oPrintJob.ReportData.Parameter) Then
                    oPrintJob.ReportData.Parameter = oIdentifier.Table.KeyField.FieldID
                    If DataBlock.GetDataEngine().CheckUniqueID(oIdentifier) Then
                        DataBlock.SetFieldData(oIdentifier.Table.KeyField.FieldID, oIdentifier.Key)
                        DataBlock.SetFieldData(oIdentifier.Table.OwnerField.FieldID, oIdentifier.Owner)
                        oPrintJob.ReportData.SQL = "SELECT * FROM " & vbCrLf &
                                                   "( SELECT " & oIdentifier.Table.KeyField.RealFieldName & " = '" & mdDeEncode.EncodeForSQL(oIdentifier.Key) & "', " &
                                                   oIdentifier.Table.OwnerField.RealFieldName & " = '" & mdDeEncode.EncodeForSQL(oIdentifier.Owner) & "' ) " & oIdentifier.Table.SQLTableName
                    Else
                        oPrintJob.ReportData.SQL = oIdentifier.Table.SQLFullSelect(DataBlock, oIdentifier, False, Nothing)
                    End If
                Else
                    ' A report that declares a parameter gets the archive written first, and the
                    ' new archive ID is set as the data block's unique ID before the report runs.
                    DataBlock.SetUniqueID(oPrintJob.Archive.Archive())
                End If
                oPrintJob.LoadAndRunReport(False)
                PrintToDMSPrinter(oPrintJob)
            End If
            ' Non-excluded tables are archived at the latest here, whether or not a label was
            ' printed, so the returned manager is archived for them; for excluded tables it may
            ' still be unarchived.
            If Not oPrintJob.Archive.Archived AndAlso Not oIdentifier.TableID.IsAnyOf(NoArchiveBarcodeLabelTables) Then
                oPrintJob.Archive.Archive()
            End If
            Return oPrintJob.Archive
        Finally
            oPrintJob.DisposeReport(False)
        End Try
    End Function

    ''' <summary>
    ''' Sends an already run label report to the DMS barcode printer. The metafile path is used only
    ''' when spooling is enabled and the report is a clActiveReport: it renders the report into one
    ''' image and prints it with its own PrintDocument, choosing orientation and paper size itself.
    ''' Every other case prints the first page of the report through clPrintJob, with archiving
    ''' switched off.
    ''' </summary>
    Public Shared Sub PrintToDMSPrinter(oPrintJob As clPrintJob)
        If Settings.DBProps.DMSLabelUseMetafileSpooling.Value AndAlso TypeOf (oPrintJob.Report) Is clActiveReport Then
            ' SearchPrinter returns the name with the "Drucker: " prefix, as the length cut below
            ' relies on; an empty result aborts with an error before anything is rendered.
            Dim strPrinterName = clPrintJob.SearchPrinter(Settings.DBProps.DMSBarCodePrinter.Value)
            If String.IsNullOrEmpty(strPrinterName) Then
                ShowError(String.Format(_T("Der DMS-Label-Drucker {0} konnte nicht gefunden werden"), Settings.DBProps.DMSBarCodePrinter.Value))
                Exit Sub
            End If
            Dim imageToPrint = CType(oPrintJob.Report, clActiveReport).PrintToMetafile(Nothing)
            Dim metaPrintDocument = New PrintDocument()
            metaPrintDocument.PrinterSettings.PrinterName = strPrinterName.Substring("Drucker: ".Length)
            metaPrintDocument.DocumentName = "DMSLabel"
            Dim metaPageSettings = metaPrintDocument.DefaultPageSettings
            Dim metaPaperSize As PaperSize
            Dim plex = clActiveReport.GetPaperSizes(metaPrintDocument)
            metaPaperSize = plex.currentPaperSize
            ' Orientation compares the shape of the printer's current paper with the shape of the
            ' rendered label. Both portrait (ratio below 1) or both landscape (above 1) keep
            ' portrait; otherwise landscape is set. Example: paper 400 x 600 gives 0.67 and a 4 x
            ' 2 inch label gives 2, so Landscape becomes True. A ratio of exactly 1 on either side
            ' also ends in landscape.
            Dim metaPaperRatio = metaPaperSize.Width / metaPaperSize.Height
            Dim metaPageRatio = imageToPrint.GetBounds(GraphicsUnit.Inch).Width / imageToPrint.GetBounds(GraphicsUnit.Inch).Height
            If (metaPaperRatio < 1 AndAlso metaPageRatio < 1) OrElse (metaPaperRatio > 1 AndAlso metaPageRatio > 1) Then
                metaPageSettings.Landscape = False
            Else
                metaPageSettings.Landscape = True
            End If
            metaPageSettings.Color = False
            metaPrintDocument.PrintController = New clActiveReport.MimevelPrintController()

            ' metaPaperSize is a local captured by the QueryPageSettings handler below, so
            ' replacing it here is what the page actually receives when printing starts.
            If CType(oPrintJob.Report, clActiveReport).SectionReport.PageSettings.PaperKind = GrapeCity.ActiveReports.Printing.PaperKind.Custom Then
                'create a custom paper size in units of 1/100 inch from the layout width and height
                metaPaperSize = New PaperSize("Custom", CInt(CType(oPrintJob.Report, clActiveReport).SectionReport.PageSettings.PaperWidth * 100), CInt(CType(oPrintJob.Report, clActiveReport).SectionReport.PageSettings.PaperHeight * 100))
            End If

            clActiveReport.fixEasyPrintingPaperBug(metaPrintDocument)
            metaPrintDocument.OriginAtMargins = False
            ' Limiting the page range to 1..1 matches the PrintPage handler, which draws the
            ' single image once and never sets HasMorePages.
            metaPrintDocument.PrinterSettings.MinimumPage = 1
            metaPrintDocument.PrinterSettings.MaximumPage = 1

            AddHandler metaPrintDocument.QueryPageSettings, Sub(sender, e) e.PageSettings.PaperSize = metaPaperSize
            ' The drawing settings favour speed and exact copying of the rendered pixels, with no
            ' smoothing or blending. With OriginAtMargins off, the image is shifted left and up by
            ' the hard margins so it starts at the physical paper edge rather than at the
            ' printable area. It is then disposed, so the handler can only draw one page.
            AddHandler metaPrintDocument.PrintPage, Sub(sender, e)
                                                        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
                                                        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                                                        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                                                        e.Graphics.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                                                        Dim boundsF = imageToPrint.GetBounds(GraphicsUnit.Millimeter)
                                                        e.Graphics.ResetClip()
                                                        e.Graphics.DrawImage(imageToPrint, -e.PageSettings.HardMarginX, -e.PageSettings.HardMarginY, boundsF.Width, boundsF.Height)
                                                        imageToPrint.Dispose()
                                                        imageToPrint = Nothing
                                                    End Sub
            metaPrintDocument.Print()
        Else
            ' The fallback prints only the first page, without archiving the report again,
            ' directly to the configured printer.
            oPrintJob.FirstPages = 1
            oPrintJob.ArchiveReport = False
            oPrintJob.Output = MakeText(Settings.DBProps.DMSBarCodePrinter.Value)
            oPrintJob.PrintReport(False)
        End If
    End Sub

    ''' <summary>
    ''' Hands out the next number for the numbering-stamp barcode type, or 0 when that type is not
    ''' enabled or the workstation has no stamp sequence. The sequence digit is kept per workstation
    ''' in the registry and asked for once. The next number follows the highest value already stored
    ''' in five fields, so numbering continues from what the database holds.
    ''' </summary>
    Public Shared Function GetNextDMSScanNumber(oDataBlock As clDataBlock) As Integer
        ' Process-wide counter that is compared with the database maxima on each call, so a number
        ' handed out in this process but not yet saved is not issued a second time.
        Static lScanNoCounter As Integer = 0
        ' Numbers are only used when "number" appears, in any case, in the additional barcode
        ' types setting.
        If Not MakeText(Settings.DBProps.DMSBarcodeScannerAdditionalBarcodeTypes.Value).ContainsCI("number") Then Return 0
        Dim lBarCodeSequence As Integer = mdRegistry.GetSetting("NumberCodeSequence", -1, "", 0)

        ' A stored value of zero or below means no sequence is configured. The prompt starts from
        ' that value; cancelling, or entering text that converts to zero or less, returns 0
        ' without storing anything.
        If lBarCodeSequence <= 0 Then
            Dim strBarCodeSequence As String = MakeText(lBarCodeSequence)
            If TextInputBox(_T("Erste Ziffer des Nummerierstempels"), _T("Bitte geben Sie die erste Ziffer des Nummerierstempels für ihren Arbeitsplatz an."), strBarCodeSequence) <> DialogResult.OK Then
                Return 0
            End If
            lBarCodeSequence = MakeInt(strBarCodeSequence)
            If lBarCodeSequence <= 0 Then Return 0
            mdRegistry.SetSetting("NumberCodeSequence", lBarCodeSequence, "")
        End If

        ' Takes the maximum of the static counter and five column maxima. Each filter text joins
        ' the field ID, "~", the sequence digit and five underscores.
        lScanNoCounter = Max(
            lScanNoCounter,
            MakeInt(oDataBlock.GetDom("70810", enDOMFunction.DOMMax, "70810,~" & lBarCodeSequence.ToString & "_____", 0)),
            MakeInt(oDataBlock.GetDom("72810", enDOMFunction.DOMMax, "72810,~" & lBarCodeSequence.ToString & "_____", 0)),
            MakeInt(oDataBlock.GetDom("71810", enDOMFunction.DOMMax, "71810,~" & lBarCodeSequence.ToString & "_____", 0)),
            MakeInt(oDataBlock.GetDom("7A810", enDOMFunction.DOMMax, "7A810,~" & lBarCodeSequence.ToString & "_____", 0)),
            MakeInt(oDataBlock.GetDom("7Q804", enDOMFunction.DOMMax, "7Q804,~" & lBarCodeSequence.ToString & "_____", 0)))

        ' If any number exists, Inc advances the static counter and its result is returned.
        ' Otherwise numbering starts at 100000 times the sequence digit, so digit 3 gives 300000.
        ' For digits 1 to 9 this yields six-digit numbers, the form CheckBarcode passes on to
        ' GetRowsForStampScanCode.
        If lScanNoCounter > 0 Then
            Return Inc(lScanNoCounter)
        Else
            lScanNoCounter = 100000 * lBarCodeSequence
            Return lScanNoCounter
        End If
    End Function

    ''' <summary>
    ''' Reads barcodes from a scan job's file, choosing the reader by extension. .eml files yield
    ''' one result from the mail itself, .pdf files one result per kept page read in parallel, and
    ''' .png/.tif/.tiff one result for the image. Every other extension, JPEG included, returns
    ''' Nothing, which callers that index the array turn into an exception. With bMultiDoc False
    ''' only the first PDF page is read.
    ''' </summary>
    Public Shared Function ReadBarcodeFromFileHelper(Progress As clProgressCallback, Job As clScanQueue.clScanJob, bMultiDoc As Boolean) As clBarCodeReader.clBarCodeResult()
        Dim strFileName As String = FixPath(Job.FullFileName)
        If strFileName.ToLower().EndsWith(".eml") Then
            Return New clBarCodeReader.clBarCodeResult() {ReadBarcodeFromEML(strFileName)}
        ElseIf strFileName.ToLower().EndsWith(".pdf") Then
            Dim nMaxThreads As Integer = MaxThreads()
            ' The worker delegates are built once per process, sized by MaxThreads at the first
            ' call and kept in a static array; later calls reuse them with a new PDF, result list
            ' and start page.
            Static aScanners As Scanner() = New Scanner(nMaxThreads - 1) {}
            If aScanners(0) Is Nothing Then
                For i As Integer = 0 To nMaxThreads - 1
                    aScanners(i) = Sub(oProgress As clProgressCallback, oJob As clScanQueue.clScanJob, oPdf As clPdfImageExtractor, oResult As List(Of clBarCodeReader.clBarCodeResult), nStartPage As Integer)
                                       Try
                                           ' Pages are interleaved across workers, so worker k
                                           ' takes pages k, k+N, k+2N. With 3 workers and 7 pages,
                                           ' worker 0 reads pages 0, 3 and 6, worker 1 pages 1 and
                                           ' 4, and worker 2 pages 2 and 5. PageNumber is stored
                                           ' one-based for later sorting and splitting.
                                           For nPage As Integer = nStartPage To oPdf.PageCount - 1 Step nMaxThreads
                                               Using bmp = oPdf.GetBitmap(nPage)
                                                   Dim oPageResult = ReadBarcodeFromPage(bmp)
                                                   oPageResult.PageNumber = nPage + 1
                                                   SyncLock oResult
                                                       ' Adding to the shared list is serialised. Page 0 is
                                                       ' always kept, so a document always has its first
                                                       ' page. Later pages are kept when they carry a
                                                       ' barcode and dropped when the reader marked them
                                                       ' blank. When the reader left the flag undecided,
                                                       ' CheckIfPageIsBlank settles it, and a page flagged
                                                       ' as not blank is kept.
                                                       If nPage = 0 Then
                                                           oResult.Add(oPageResult)
                                                       ElseIf oPageResult.Count > 0 Then
                                                           oResult.Add(oPageResult)
                                                       ElseIf oPageResult.PageIsBlank <> TriState.True Then
                                                           If oPageResult.PageIsBlank <> TriState.UseDefault OrElse Not CheckIfPageIsBlank(bmp) Then
                                                               oResult.Add(oPageResult)
                                                           End If
                                                       End If
                                                   End SyncLock
                                               End Using
                                               ' Progress is the count of kept results over all
                                               ' pages, capped at 100, so with dropped blank pages
                                               ' it can finish below 100 percent. Cancellation is
                                               ' checked after each page.
                                               oJob.Status = "Scan " & Min(100.0, oResult.Count / oPdf.PageCount * 100.0).ToString("N0") & "%"
                                               If oProgress IsNot Nothing Then oProgress.FireItemFinished(oJob, oJob.Status, Nothing, Nothing)
                                               If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return
                                               ' Every page index divisible by 5 forces a
                                               ' collection to release memory held by page bitmaps.
                                               If nPage Mod 5 = 0 Then GC.Collect()
                                           Next
                                       Catch ex As Exception
                                           Try
                                               LogException("ReadBarcodeFromFileHelper: worker", ex)
                                               oJob.Status = "Fehler " & ex.Message
                                               If oProgress IsNot Nothing Then oProgress.FireItemFinished(oJob, oJob.Status, Nothing, Nothing)
                                           Catch exInner As Exception
                                               SilentlyIgnoreException(ex)
                                           End Try
                                       End Try
                                   End Sub
                Next
            End If
            Using pdf As New clPdfImageExtractor(strFileName)
                ' Single-document mode caps the page count at 1, so every worker's loop sees just
                ' the first page.
                If Not bMultiDoc AndAlso pdf.PageCount > 1 Then
                    pdf.PageCount = 1
                End If
                Dim lResults As New List(Of clBarCodeReader.clBarCodeResult)
                Dim nFinished As Integer = 0
                ' The lock on the shared worker array covers only the launch of the tasks, not
                ' their run; nPart copies the loop variable so each task captures its own start
                ' page.
                SyncLock aScanners
                    For nThread As Integer = 0 To nMaxThreads - 1
                        Dim nPart As Integer = nThread
                        Task.Run(Sub()
                                     ' Each worker runs as its own task, and the continuation
                                     ' counts it as finished. The count uses Interlocked because
                                     ' continuations run on pool threads.
                                     Task.Run(Sub() aScanners(nPart).Invoke(Progress, Job, pdf, lResults, nPart)).ContinueWith(Sub(oTask As Task)
                                                                                                                                    If oTask.IsCompleted Then Interlocked.Increment(nFinished)
                                                                                                                                End Sub, TaskScheduler.Default)
                                 End Sub)
                    Next
                End SyncLock
                ' The caller blocks, polling every 100 ms, until all workers are counted; only
                ' then may the Using block dispose the PDF that the workers read.
                While nFinished < nMaxThreads
                    Thread.Sleep(100)
                End While
                ' Workers add pages in completion order, so the list is sorted back into page
                ' order before it is returned; the splitting in WorkItem relies on that order.
                lResults.Sort(Function(oLeft, oRight) oLeft.PageNumber.CompareTo(oRight.PageNumber))
                Return lResults.ToArray()
            End Using
        ElseIf strFileName.ToLower().EndsWith(".png") OrElse strFileName.ToLower().EndsWith(".tif") OrElse strFileName.ToLower().EndsWith(".tiff") Then
            ' Single images are read through a stream that is closed once the bitmap exists; the
            ' returned array always has one element.
            Dim fs = New FileStream(strFileName, FileMode.Open)
            Dim bmp = New Bitmap(fs, True)
            fs.Close()
            Return New clBarCodeReader.clBarCodeResult() {ReadBarcodeFromPage(bmp)}
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Collects barcode keys from a saved mail, all tagged with source "eml" on one result. Three
    ''' sources are tried: a message reference header, a DMSKey table cell in the HTML body, and
    ''' codes starting with '#' in the body or the subject. Keys from all three end up on the same
    ''' result.
    ''' </summary>
    Private Shared Function ReadBarcodeFromEML(FullFileName As String) As clBarCodeReader.clBarCodeResult
        Dim oResult As New clBarCodeReader.clBarCodeResult()
        Dim oMime As New clMimeDocument(File.ReadAllText(FullFileName), 0)
        Dim strReference As String = ""
        ' The header reference is only read when the mail has no In-Reply-To header. Then the last
        ' entry of References is used, or Message-ID when References is absent. Example:
        ' References "<a@x> <xpec.to-ABC-1@host>" splits on '<' into three parts; the last,
        ' "xpec.to-ABC-1@host>", has the prefix, and the text between the first and second '-'
        ' gives the key "ABC".
        If Not oMime.Headers.TryGetValue("In-Reply-To", strReference) Then
            If oMime.Headers.TryGetValue("References", strReference) Then
                Dim aReferences As String() = Trim(strReference).Split("<"c)
                If aReferences.Length > 1 Then
                    strReference = aReferences(aReferences.Length - 1)
                End If
            Else
                oMime.Headers.TryGetValue("Message-ID", strReference)
            End If
            If strReference.StartsWith("xpec.to-") Then
                Dim strKey As String = strReference.Split("-"c)(1)
                oResult.AddResult(strKey, "eml")
            End If
        End If
        ' The HTML part is only searched when it contains "DMSKey"; a failure inside is logged,
        ' and the code search below still runs.
        Dim strHtml As String = oMime.GetHtmlPart()
        If strHtml.Contains("DMSKey") Then
            Try
                ' The pattern is compiled once (Static). It takes the text of the first table cell
                ' that opens within 100 characters after the cell holding DMSKey, with surrounding
                ' spaces trimmed. Inner tags are then stripped and the HTML entity for '+' is
                ' turned back into '+', so "AB123&#43;XY" becomes "AB123+XY".
                Static rxDmsKey As New Regex("DMSKey.*?\</td>.{0,100}?\<td.*?> *(?<dmsHtml>.*?) *</td>", RegexOptions.Multiline Or RegexOptions.Singleline)
                Dim oMatch As Match = rxDmsKey.Match(strHtml)
                If oMatch.Groups.Count > 0 Then
                    Dim strKey As String = New Regex("<.*?>", RegexOptions.Multiline).Replace(oMatch.Groups("dmsHtml").Value, "").Trim()
                    strKey = strKey.Replace("&#43;", "+")
                    oResult.AddResult(strKey, "eml")
                Else
                    ' This alternative pattern takes the 24 characters following the word DMSKey
                    ' in the raw HTML, again turning the '+' entity back into '+'.
                    rxDmsKey = New Regex(" *DMSKey *(?<dmskey>.{24}) *")
                    oMatch = rxDmsKey.Match(strHtml)
                    If oMatch.Groups.Count > 0 Then
                        Dim strKey As String = oMatch.Groups("dmskey").Value
                        strKey = strKey.Replace("&#43;", "+")
                        oResult.AddResult(strKey, "eml")
                    End If
                End If
            Catch ex As Exception
                Try
                    LogException("dms barcode extration failed on " & strHtml.Substring(strHtml.IndexOf("DMSKey"), 100), ex)
                Catch exInner As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End Try
        End If
        ' Codes are searched in the HTML part and in the subject. The Contains test is a cheap
        ' filter for "#7", "#10", "#20" and "#50". The regex then accepts '#', one of 1, 2, 5 or
        ' 7, a hexadecimal character, and at least five characters from letters, digits and
        ' "-+_$". "#70ABC12+XY" yields "70ABC12+XY", with the '#' dropped.
        For Each strText As String In New String() {strHtml, oMime.MailSubject}
            If strText.Contains("#7") OrElse strText.Contains("#10") OrElse strText.Contains("#20") OrElse strText.Contains("#50") Then
                Static rxCode As New Regex("#[1257][0-9A-F][A-Za-z0-9-+_$]{5,}", RegexOptions.Multiline)
                For Each oCodeMatch As Match In rxCode.Matches(strText)
                    oResult.AddResult(oCodeMatch.Value.Substring(1), "eml")
                Next
            End If
        Next
        Return oResult
    End Function

    ''' <summary>
    ''' Smooths one row of 24-bit pixels in place, each channel on its own. The sum of a pixel and
    ''' its two neighbours is scaled by n/4 + n/16, which is 0.3125 of the sum and so slightly below
    ''' the mean: three values of 200 give 600, and 150 + 37 = 187. The first and the last pixel
    ''' stay unchanged. The left neighbour has already been overwritten when a pixel is computed, so
    ''' the result is a running filter rather than a pure box average.
    ''' </summary>
    Public Shared Sub PreprocessRgbLineBoxcar3(rgbLine As Byte())
        For i As Integer = 3 To rgbLine.Length - 6 Step 3
            Dim nR As Integer = CInt(rgbLine(i - 3)) + rgbLine(i + 0) + rgbLine(i + 3)
            Dim nG As Integer = CInt(rgbLine(i - 2)) + rgbLine(i + 1) + rgbLine(i + 4)
            Dim nB As Integer = CInt(rgbLine(i - 1)) + rgbLine(i + 2) + rgbLine(i + 5)
            rgbLine(i + 0) = CByte((nR >> 2) + (nR >> 4))
            rgbLine(i + 1) = CByte((nG >> 2) + (nG >> 4))
            rgbLine(i + 2) = CByte((nB >> 2) + (nB >> 4))
        Next
    End Sub

    ''' <summary>
    ''' Five-pixel variant. The channel sum of the pixel and two neighbours on each side is divided
    ''' by 5 with integer division, so 10, 20, 30, 40, 50 give 150 \ 5 = 30. The two outer pixels at
    ''' each end are left unchanged, and, as in the three-pixel version, the left neighbours used
    ''' are already filtered.
    ''' </summary>
    Public Shared Sub PreprocessRgbLineBoxcar5(rgbLine As Byte())
        For i As Integer = 6 To rgbLine.Length - 9 Step 3
            Dim nR As Integer = CInt(rgbLine(i - 6)) + rgbLine(i - 3) + rgbLine(i + 0) + rgbLine(i + 3) + rgbLine(i + 6)
            Dim nG As Integer = CInt(rgbLine(i - 5)) + rgbLine(i - 2) + rgbLine(i + 1) + rgbLine(i + 4) + rgbLine(i + 7)
            Dim nB As Integer = CInt(rgbLine(i - 4)) + rgbLine(i - 1) + rgbLine(i + 2) + rgbLine(i + 5) + rgbLine(i + 8)
            rgbLine(i + 0) = CByte(nR \ 5)
            rgbLine(i + 1) = CByte(nG \ 5)
            rgbLine(i + 2) = CByte(nB \ 5)
        Next
    End Sub

    ''' <summary>
    ''' Three-pixel selection filter. The window holds the original bytes of three neighbouring
    ''' pixels and is shifted before each step, so it never uses values this loop already wrote.
    ''' Pixel 1 and the last pixel are not written; the first iteration writes pixel 2 from pixels
    ''' 1, 2 and 3.
    ''' </summary>
    Public Shared Sub PreprocessRgbLineMedian3(rgbLine As Byte())
        Dim nEnd As Integer = rgbLine.Length - 6
        Dim aWindow(8) As Byte
        For k As Integer = 0 To 8
            aWindow(k) = rgbLine(k)
        Next
        For i As Integer = 6 To nEnd Step 3
            For k As Integer = 0 To 5
                aWindow(k) = aWindow(k + 3)
            Next
            aWindow(6) = rgbLine(i + 3)
            aWindow(7) = rgbLine(i + 4)
            aWindow(8) = rgbLine(i + 5)
            ' Per channel: if the left value is below the centre, the smaller of centre and right
            ' is taken; otherwise the smaller of left and right is taken. Example: 10, 20, 30
            ' gives 20.
            rgbLine(i + 0) = If(aWindow(0) < aWindow(3), If(aWindow(3) < aWindow(6), aWindow(3), aWindow(6)), If(aWindow(0) < aWindow(6), aWindow(0), aWindow(6)))
            rgbLine(i + 1) = If(aWindow(1) < aWindow(4), If(aWindow(4) < aWindow(7), aWindow(4), aWindow(7)), If(aWindow(1) < aWindow(7), aWindow(1), aWindow(7)))
            rgbLine(i + 2) = If(aWindow(2) < aWindow(5), If(aWindow(5) < aWindow(8), aWindow(5), aWindow(8)), If(aWindow(2) < aWindow(8), aWindow(2), aWindow(8)))
        Next
    End Sub

    ''' <summary>
    ''' Five-value sort filter per channel. For each pixel from index 2 on, the same channel of that
    ''' pixel and the next four pixels is sorted, and the middle value is written to the pixel: 50,
    ''' 10, 40, 20, 30 gives 30. Only the current pixel is written, so later windows still read
    ''' original values. The end limit of Length - 16 keeps the farthest read, i + 2 + 12, inside
    ''' the array.
    ''' </summary>
    Public Shared Sub PreprocessRgbLineMedian5(rgbLine As Byte())
        Dim nEnd As Integer = rgbLine.Length - 16
        Dim aWindow(4) As Byte
        For i As Integer = 6 To nEnd Step 3
            For k As Integer = 0 To 2
                aWindow(0) = rgbLine(i + k + 0)
                aWindow(1) = rgbLine(i + k + 3)
                aWindow(2) = rgbLine(i + k + 6)
                aWindow(3) = rgbLine(i + k + 9)
                aWindow(4) = rgbLine(i + k + 12)
                Array.Sort(aWindow, 0, 5)
                rgbLine(i + k) = aWindow(2)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads barcodes from one page bitmap, trying several image versions until one yields a
    ''' barcode. The first attempt is always the bitmap as passed; then each threshold set from the
    ''' settings is applied through PreProcessBarcodeImage. The caller keeps ownership of the bitmap
    ''' passed in, and a Nothing bitmap yields an empty result.
    ''' </summary>
    Public Shared Function ReadBarcodeFromPage(tmp As Bitmap) As clBarCodeReader.clBarCodeResult
        Using TraceTimed("ReadBarCodeFromPage", "", "")
            Dim oResult As New clBarCodeReader.clBarCodeResult()
            ' The leading ';' adds an empty entry so the untouched page is read first. A setting
            ' of "120,120,120;90,90,90,1" gives three attempts: raw, then "120,120,120", then
            ' "90,90,90,1".
            For Each strThreshold As String In (";" & Settings.DBProps.DMSBarcodeScannerThresholdRGB.Value).Split(";"c)
                If tmp IsNot Nothing Then
                    Dim bmp As Bitmap = tmp
                    Try
                        Dim aThresholds As String() = Nothing
                        If Not String.IsNullOrEmpty(strThreshold) Then
                            aThresholds = strThreshold.Split(","c)
                            ' A threshold set must have three or four comma-separated values;
                            ' other counts are reported once to the user and skipped.
                            If aThresholds.Length < 3 OrElse aThresholds.Length > 4 Then
                                ShowInfoOnce(Nothing, String.Format(_T("Achtung! DMSBarcodeScannerThresholdRGB enthält die falsche Anzahl Schwellwerte. {0}"), strThreshold))
                                Continue For
                            End If
                            Dim oPreprocessed = PreProcessBarcodeImage(tmp, aThresholds)
                            ' When preprocessing reports the page blank, the set is skipped
                            ' without reading, and the preprocessed image is disposed first.
                            If oPreprocessed.PageIsBlank = TriState.True Then
                                If oPreprocessed.img IsNot Nothing Then oPreprocessed.img.Dispose()
                                Continue For
                            End If
                            bmp = oPreprocessed.img
                        End If
                        Dim oOptions As New clBarCodeReader.ScanOptions()
                        oOptions.ScanBarCodes = Settings.DBProps.DMSBarcodeScannerTryReadNoOfBarCodes.Value
                        oResult = clBarCodeReader.GetBarCodesWithInfo(bmp, oOptions, Settings.DBProps.DMSBarcodeScannerAdditionalBarcodeTypes.Value)
                    Catch ex As Exception
                        LogException("clDMSTools.ReadBarcodeFromPage", ex)
                    Finally
                        ' Only an image created by preprocessing is disposed; the reference check
                        ' protects the caller's bitmap after the raw attempt.
                        If bmp IsNot Nothing AndAlso bmp IsNot tmp Then bmp.Dispose()
                        bmp = Nothing
                    End Try
                    ' The first attempt with at least one barcode wins. If none finds one, the
                    ' result of the last successful read is returned, which may be empty; an
                    ' attempt that throws is logged and leaves the previous result in place.
                    If oResult.Count > 0 Then Return oResult
                End If
            Next
            Return oResult
        End Using
    End Function

    Public Shared Function PreProcessBarcodeImage(tmp As Bitmap, rgbThresholds As String()) As clPreprocessBarcodeImageResult
        Return mdDMSGlobals.PreProcessBarcodeImage(tmp, rgbThresholds)
    End Function

    ''' <summary>
    ''' Counts dark pixels to decide whether a page is blank. The page is first drawn onto a fresh
    ''' bitmap of the same size, which is then locked as 24-bit RGB. A pixel is dark when any of its
    ''' three channels is below 128, and the page is blank when dark pixels are fewer than
    ''' cBlankPixelPercentage of all pixels. The locked bits and the copy are released in Finally,
    ''' and the caller's bitmap is not changed.
    ''' </summary>
    Public Shared Function CheckIfPageIsBlank(tmp As Bitmap) As Boolean
        Dim bmpData As BitmapData = Nothing
        Dim bmp As New Bitmap(tmp.Width, tmp.Height)
        Try
            Dim nDarkPixels As Long
            Dim nPixels As Long
            Dim aLine As Byte()
            Using g = Graphics.FromImage(bmp)
                g.DrawImage(tmp, 0, 0, tmp.Width, tmp.Height)
            End Using
            nDarkPixels = 0
            nPixels = 0
            bmpData = bmp.LockBits(New Rectangle(Point.Empty, bmp.Size), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            aLine = New Byte(bmpData.Stride - 1) {}
            For y As Integer = 0 To bmpData.Height - 1
                Dim ptrLine As IntPtr = New IntPtr(bmpData.Scan0.ToInt64() + bmpData.Stride * y)
                Marshal.Copy(ptrLine, aLine, 0, aLine.Length)
                ' The inner loop covers exactly Width pixels of 3 bytes each, so stride padding at
                ' the end of a row is never counted.
                For x As Integer = 0 To bmpData.Width * 3 - 3 Step 3
                    nPixels += 1
                    If aLine(x) < 128 OrElse aLine(x + 1) < 128 OrElse aLine(x + 2) < 128 Then
                        nDarkPixels += 1
                    End If
                Next
                ' The row goes back unchanged; counting does not modify the bitmap.
                Marshal.Copy(aLine, 0, ptrLine, aLine.Length)
            Next
            Return nDarkPixels < nPixels * cBlankPixelPercentage
        Finally
            If bmpData IsNot Nothing Then
                bmp.UnlockBits(bmpData)
                bmpData = Nothing
            End If
            bmp.Dispose()
            bmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Physical memory as reported by CIM_OperatingSystem.TotalVisibleMemorySize, which is in
    ''' kilobytes, summed over the returned instances. It is queried once and cached in a static; a
    ''' result of 0 counts as not yet queried and is asked again on the next call.
    ''' </summary>
    Public Shared ReadOnly Property TotalPhysicalMemory As Long
        Get
            Static lTotalPhysicalMemory As Long = 0
            If lTotalPhysicalMemory = 0 Then
                Dim oSession = CimSession.Create(Nothing)
                Dim lSum As Long = 0
                For Each oInstance As CimInstance In oSession.QueryInstances("root\cimv2", "WQL", "SELECT * FROM CIM_OperatingSystem")
                    lSum += Convert.ToInt64(oInstance.CimInstanceProperties("TotalVisibleMemorySize").Value)
                Next
                lTotalPhysicalMemory = lSum
            End If
            Return lTotalPhysicalMemory
        End Get
    End Property

    ''' <summary>
    ''' Used as the number of PDF page workers and passed to clDMSMassAction. Kilobytes divided by
    ''' 1,000,000 gives roughly one per gigabyte: with 16,000,000 KB and a setting of 8 the result
    ''' is min(8, 16) = 8. It is never below 1, and a 32-bit process is further capped at 2.
    ''' </summary>
    Public Shared Function MaxThreads() As Integer
        Dim nThreads As Integer = CInt(MakeLong(TotalPhysicalMemory \ MakeLong(1000000.0)))
        nThreads = Math.Max(1, Math.Min(Settings.DBProps.DMSBarcodeScannerMaxThreads.Value, nThreads))
        If mdAutoUpdate.Isx64() Then
            Return nThreads
        Else
            Return Min(2, nThreads)
        End If
    End Function

    ''' <summary>
    ''' Values the label dialog collects for one label, consumed by PrintSingleLabel. Subject
    ''' doubles as the DMS type of the archived file, and a WebPublic of Nothing leaves the
    ''' archive's flag untouched.
    ''' </summary>
    Public Class clLabelProps
        Public Overridable Property Subject As String
        Public Description As String
        Public StartDate As Date
        Public Overridable Property WebPublic As Boolean?
        Public ScanID As String
    End Class

    ''' <summary>
    ''' Bindable list of scan jobs fed from an inbox directory or from mail accounts. WorkQueue
    ''' processes either the whole list or one job through clDMSMassAction; CheckBarcode and
    ''' CreatePageExtractor are helpers shared with the jobs.
    ''' </summary>
    Public Class clScanQueue
        Inherits clBindingListView(Of clScanJob)

        Private stripHtmlTags As New Regex("<.*?>", RegexOptions.Multiline)
        Public Const SupportedPageExtractorFileExtenstions = "PDF, TIFF, TIF, PNG, JPG und JPEG"

        ''' <summary>
        ''' Rebuilds the queue from the files directly in strDir; subdirectories such as "processed"
        ''' are not scanned, and the directory is created when missing. Files with a sibling
        ''' "&lt;name&gt;_SKIP" marker, which MoveFile writes when a file could not be moved, are
        ''' left out, so a file that keeps failing does not come back on every refresh. Any error is
        ''' shown and leaves the queue as far as it was filled.
        ''' </summary>
        Public Sub ScanDir(strDir As String)
            Try
                Clear()
                GC.Collect(5)
                If Not DirExist(strDir) Then
                    Directory.CreateDirectory(strDir)
                End If
                For Each strFileToProcess As String In Directory.GetFiles(strDir)
                    If Path.GetExtension(strFileToProcess).ToLower().IsAnyOf(AllowedExtensions) Then
                        If Not File.Exists(strFileToProcess & "_SKIP") Then
                            Add(New clScanJob(strFileToProcess))
                        End If
                    End If
                Next
            Catch ex As Exception
                ShowError(ex, String.Format(_T("Das Verzeichnis {0} konnte nicht erstellt werden."), strDir))
            End Try
        End Sub

        ''' <summary>
        ''' Mail accounts are fetched one after the other, POP3 first and then IMAP4, both into
        ''' strDir.
        ''' </summary>
        Public Sub FetchEMails(strDir As String, oProgress As clProgressCallback)
            FetchPop(strDir, oProgress)
            FetchImap4(strDir, oProgress)
        End Sub

        ''' <summary>
        ''' Selects the POP3 accounts to fetch. Account names come from the inboxes setting, split
        ''' on ';' or ','. Stored credentials are kept only when their method is POP3, their name is
        ''' in that list, and server, user and password are all non-empty. If any remain, each is
        ''' fetched in turn, stopping early on cancellation. Only when none remain and a global POP3
        ''' server is set are the global credentials used; with neither, nothing happens.
        ''' </summary>
        Public Sub FetchPop(strDir As String, oProgress As clProgressCallback)
            Dim lMailAddresses = MakeText(Settings.LoadDBSetting(SettingEmailInboxes)).Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            Dim lAllCredentials = clSettings.clWebSettings.GetWebSettingsOfCategory("EMailCredentials")
            lAllCredentials.RemoveAll(Function(oWebSetting) (oWebSetting.GetSetting("method") <> "POP3" OrElse Not lMailAddresses.Contains(oWebSetting.Name) OrElse IsEmpty(oWebSetting.GetSetting("server")) OrElse IsEmpty(oWebSetting.GetSetting("user")) OrElse IsEmpty(oWebSetting.GetSetting("password"))))

            If Not String.IsNullOrEmpty(Settings.DBProps.DMSPOP3Server.Value) OrElse lAllCredentials.Count <> 0 Then
                If lAllCredentials.Count > 0 Then
                    For Each oWebSetting In lAllCredentials
                        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub
                        FetchPop3Internal(strDir, oProgress, oWebSetting.GetSetting("server"), oWebSetting.GetSetting("user"), oWebSetting.GetSetting("password"))
                    Next
                Else
                    FetchPop3Internal(strDir, oProgress, Settings.DBProps.DMSPOP3Server.Value, Settings.DBProps.DMSPOP3Username.Value, Settings.DBProps.DMSPOP3Password)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Fetches one POP3 account with deletion enabled, and always disconnects in Finally.
        ''' Errors, including a failed disconnect, are shown and not rethrown, so the next account
        ''' is still processed.
        ''' </summary>
        Private Sub FetchPop3Internal(strDir As String, oProgress As clProgressCallback, strServer As String, strUser As String, strPassword As String)
            Dim p3 = New clPOP3
            Try
                p3.Connect(strServer, strUser, strPassword, True)
                FetchMail(p3, strDir, oProgress, True)
            Catch ex As Exception
                ShowError(ex, String.Format(_T("Die Mail konnte vom Konto {0}/{1} nicht abgeholt werden."),
                                             Settings.DBProps.DMSPOP3Server.Value, Settings.DBProps.DMSPOP3Username.Value), True)
            Finally
                Try
                    p3.Disconnect()
                Catch ex As Exception
                    ShowError(ex, _T("Fehler beim Trennen der Verbindung"), True)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Same selection as FetchPop, but for credentials with method IMAP4 and for the global
        ''' IMAP4 server.
        ''' </summary>
        Public Sub FetchImap4(strDir As String, oProgress As clProgressCallback)
            Dim lMailAddresses = MakeText(Settings.LoadDBSetting(SettingEmailInboxes)).Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            Dim lAllCredentials = clSettings.clWebSettings.GetWebSettingsOfCategory("EMailCredentials")
            lAllCredentials.RemoveAll(Function(oWebSetting) (oWebSetting.GetSetting("method") <> "IMAP4" OrElse Not lMailAddresses.Contains(oWebSetting.Name) OrElse IsEmpty(oWebSetting.GetSetting("server")) OrElse IsEmpty(oWebSetting.GetSetting("user")) OrElse IsEmpty(oWebSetting.GetSetting("password"))))

            If Not String.IsNullOrEmpty(Settings.DBProps.DMSImap4Server.Value) OrElse lAllCredentials.Count <> 0 Then
                If lAllCredentials.Count > 0 Then
                    For Each oWebSetting In lAllCredentials
                        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit Sub
                        FetchImap4Internal(strDir, oProgress, oWebSetting.GetSetting("server"), oWebSetting.GetSetting("user"), oWebSetting.GetSetting("password"))
                    Next
                Else
                    ' The global IMAP4 fallback takes its user name and password from the POP3
                    ' settings.
                    FetchImap4Internal(strDir, oProgress, Settings.DBProps.DMSImap4Server.Value, Settings.DBProps.DMSPOP3Username.Value, Settings.DBProps.DMSPOP3Password)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Fetches one IMAP4 account without deleting mails; FetchMail flags them as read instead.
        ''' The connection is closed in Finally.
        ''' </summary>
        Private Sub FetchImap4Internal(strDir As String, oProgress As clProgressCallback, strServer As String, strUser As String, strPassword As String)
            Dim p3 = New clIMap4Client
            Try
                p3.Connect(strServer, strUser, strPassword, True)
                FetchMail(p3, strDir, oProgress, False)
            Catch ex As Exception
                ShowError(ex, String.Format(_T("Die Mail konnte vom Konto {0}/{1} nicht abgeholt werden."),
                                            Settings.DBProps.DMSImap4Server.Value, Settings.DBProps.DMSPOP3Username.Value), True)
            Finally
                Try
                    p3.Disconnect()
                Catch ex As Exception
                    ShowError(ex, _T("Fehler beim Trennen der Verbindung"), True)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Walks every message on the server by index and writes it to strDir. Mails from allowed
        ''' senders have their attachments exported; all others are exported whole as EML.
        ''' Afterwards a mail is deleted when bDeleteMail is set and debug mode is off; otherwise
        ''' clients other than POP3 flag it as read. An empty message or cancellation ends the walk
        ''' with False, and any exception is shown and also returns False.
        ''' </summary>
        Private Function FetchMail(oMailClient As ISimpleMailClient, strDir As String, oProgress As clProgressCallback, bDeleteMail As Boolean) As Boolean
            oMailClient.Progress = oProgress
            Try
                Dim lAllowedMailAddresses As New List(Of String)
                ' Allowed senders come from the per-user setting, falling back to the global one
                ' only when the user list is empty. Entries are lower-cased so the comparison with
                ' the sender address ignores case, and the entries "*" and "export-attachments"
                ' act as switches.
                lAllowedMailAddresses.AddRange(MakeText(Settings.LoadDBSetting(SettingUserPop3MailAddresses)).ToLower().Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
                If lAllowedMailAddresses.Count = 0 Then lAllowedMailAddresses.AddRange(Settings.DBProps.DMSPOP3ScannerMailAddresses.Value.ToLower().Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries))

                oProgress.ProgressMax = oMailClient.Count
                For i As Integer = 0 To oMailClient.Count - 1
                    oProgress.SetProgress(i, _T("Hole Nachricht vom Server"))
                    If oProgress.UserTerminated Then Return False
                    Dim strMailContent As String = oMailClient.GetMail(i)
                    If String.IsNullOrEmpty(strMailContent) Then Return False

                    oProgress.SetProgress(i, String.Format(_T("Verarbeite Nachricht ({0} kB)"), (strMailContent.Length \ 1024).ToString("N0")))
                    If oProgress.UserTerminated Then Return False
                    Dim oMime = New clMimeDocument(strMailContent, i)
                    If IsEmpty(strMailContent) Then
                        ShowInfo(Nothing, _T("E-Mail nicht verarbeitbar"), _TF("Die Mail {0} von {1} konnte nicht verarbeitet werden. Diese wird nicht verarbeitet.", i, oMailClient.Count), _T("Text Inhalt der Mail ist in den Details"),
                                 strMailContent)
                        LogError("clDMSTools.FetchMail", "Content of not parsable mail", strMailContent)
                    Else
                        ' "*" treats every sender as allowed. For other senders the whole mail is
                        ' exported as EML, and "export-attachments" additionally exports their
                        ' attachments.
                        If lAllowedMailAddresses.Contains(oMime.From.ToLower) OrElse lAllowedMailAddresses.Contains("*") Then
                            oMime.ExportAttachments(strDir)
                        Else
                            oMime.ExportEML(strDir)
                            If lAllowedMailAddresses.Contains("export-attachments") Then
                                oMime.ExportAttachments(strDir)
                            End If
                        End If
                        ' A POP3 mail kept in debug mode is neither deleted nor flagged, so it is
                        ' fetched again on the next run.
                        If Not DebugMode(True) AndAlso bDeleteMail Then
                            oMailClient.DeleteMail(i)
                        ElseIf Not TypeOf oMailClient Is clPOP3 Then
                            oMailClient.SetReadFlag(i)
                        End If
                    End If
                Next
                Return True
            Catch ex As Exception
                ShowError(ex, String.Format(_T("Die Mail konnte vom Konto {0}/{1} nicht abgeholt werden."),
        oMailClient.ServerName, oMailClient.UserName), True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs the scan jobs through a new clDMSMassAction: only oSingleJob when one is given,
        ''' else every job in the queue. Each call creates a fresh DMSRunnerData, so the duplicate
        ''' check and the in-use registry cover one run only.
        ''' </summary>
        Public Sub WorkQueue(oDataBlock As clDataBlock, oProgress As clProgressCallback, Optional oSingleJob As clScanJob = Nothing)
            Dim oVBA = New clVBA(oDataBlock, "frmScanManager:moBackgroundWorker_DoWork")
            Dim oAdditionalInfos = New clDMSMassAction.clDMSMassActionRunner.DMSRunnerData()
            Dim l As IEnumerable(Of clScanJob) = If(oSingleJob IsNot Nothing, New clScanJob() {oSingleJob}, DirectCast(Me, IEnumerable(Of clScanJob)))
            Dim ma = New clDMSMassAction(oDataBlock, oProgress, l, oAdditionalInfos, Nothing)
            ma.Start()
        End Sub

        ''' <summary>
        ''' Maps barcode text to the record it names, or returns Nothing. The formats are tested in
        ''' order and the first matching form decides, so a code containing both '$' and ':' is
        ''' never tried as a later form. Each branch checks the database and returns an identifier
        ''' only when an owner was found.
        ''' </summary>
        Public Shared Function CheckBarcode(DataBlock As clDataBlock, strCode As String) As clRowIdentifier
            If String.IsNullOrEmpty(strCode) Then Return Nothing
            If strCode.Contains("$") AndAlso strCode.Contains(":") Then
                ' Lexware-compatible code: table token and number, separated by ':' and '$', followed by the owner;
                ' a check digit is not verified.
                Dim strs() As String = strCode.Substring(2).Split("$"c)
                ' The first two characters are the table token, and the table must be both a
                ' document table and in the table map. The part before the first '$' is looked up
                ' in the table's "800" field, and the owner of the first hit becomes the
                ' identifier's owner.
                Dim strTable As String = strCode.Left(2)
                If strTable.IsAnyOf(TableMap.DocumentTables) AndAlso TableMap.ContainsKey(strTable) Then
                    Dim oTableEntry = TableMap(strTable)
                    Dim oVal = MakeText(DataBlock.GetDom(oTableEntry.OwnerField.FieldID, enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory({New String() {strTable & "800", strs(0)}}), Nothing))
                    If IsNotEmpty(oVal) Then
                        Return New clRowIdentifier(strs(0), oVal, oTableEntry)
                    End If
                End If
            ElseIf strCode.StartsWith("C0") AndAlso strCode.Contains("+") Then
                Dim strStr() As String = strCode.Substring(2).Split("+"c)
                Dim strRowcounter As String = strStr(0)
                Dim strOwner As String = strStr(1)
                If Not FE.Table.DefaultOwner.StartsWith(strOwner, StringComparison.CurrentCultureIgnoreCase) Then Return Nothing
                Dim strKey As String = MakeText(DataBlock.GetDom("20999", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory({New String() {"20000", strStr(0)}}), Nothing))
                If IsNotEmpty(strKey) Then
                    Return New clRowIdentifier(strStr(0), strKey, VT.Table)
                End If
            ElseIf strCode.Length > 4 AndAlso strCode.IndexOfAny("+=#@%;,^~".ToCharArray()) > 3 Then
                Dim strTable As String = strCode.Left(2)
                Dim strs() As String = strCode.Substring(2).Split("+=#@%;,^~".ToCharArray())
                ' An unknown table token returns Nothing unless central events are enabled and the
                ' token is one of the event tables.
                If Not TableMap.ContainsKey(strTable) AndAlso (TableMap.ContainsKey(strTable) OrElse Not Settings.DBProps.UseCentralEvents.Value OrElse Not strTable.IsAnyOf(TableMap.EventTables)) Then Return Nothing
                Dim strOwner As String = strs(1).Replace("-", "_")
                Dim oTableEntry As mdFieldmap.TableMap.Entry = Nothing
                If TableMap.ContainsKey(strTable) Then
                    oTableEntry = TableMap(strTable)
                End If

                Dim oSQL = New clSQLQueryNew()

                ' With central events, an event token is resolved through the link table: the file
                ' link whose fields match key, token and owner prefix. The identifier is then
                ' reported against the FI table.
                If Settings.DBProps.UseCentralEvents.Value AndAlso strTable.IsAnyOf(TableMap.EventTables) Then

                    oSQL.From.Table = LK.Table
                    oSQL.Fields.Add("C4800")
                    oSQL.Fields.Add("C4802")
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData("C4805", strs(0)))
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData("C4806", strTable))
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData("C4807", strOwner), enClause_Operator.Clause_StartsWith)
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData("C4808", clLink.enLinktype.enLink_enOldEventToFileLink))
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData("C4801", "7Q"))
                    oTableEntry = FI.Table
                Else
                    oSQL.From.Table = oTableEntry
                    oSQL.Fields.Add(oTableEntry.KeyField)
                    oSQL.Fields.Add(oTableEntry.OwnerField)
                    ' For table "7Q" the code matches either the key field or field "7Q813", and
                    ' rows are sorted by "7Q903" so that the first row returned is taken.
                    If oTableEntry.TableID = "7Q" Then
                        oSQL.Where.Parts.Add(New clSQLQueryNew.clFilter(New ISQL() {New clSQLQueryNew.clCondition(oTableEntry.KeyField.FieldID, strs(0)),
                                                                                    New clSQLQueryNew.clCondition("7Q813", strs(0))}, WHERE_CLAUSE_LOGIC.LOGIC_OR))
                        oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("7Q903", False, False))
                    Else
                        oSQL.Where.AddSimplePart(New clRowData.clFieldData(oTableEntry.KeyField, strs(0)))
                    End If
                    ' The owner only has to start with the owner from the barcode.
                    oSQL.Where.AddSimplePart(New clRowData.clFieldData(oTableEntry.OwnerField, strOwner), enClause_Operator.Clause_StartsWith)
                End If

                Dim rRowData = oSQL.GetFirstRowData(DataBlock)

                ' When no row is found the owner stays empty, which returns Nothing, so an
                ' identifier is only produced for an existing row.
                Dim strKey As String = If(rRowData = Nothing, strs(0), MakeText(rRowData.RawData(0)))
                Dim strOwner2 As String = If(rRowData = Nothing, "", MakeText(rRowData.RawData(1)))
                If Not IsNotEmpty(strOwner2) Then Return Nothing

                Return New clRowIdentifier(strKey, strOwner2, oTableEntry)
            ElseIf strCode.Length = 12 AndAlso strCode.Substring(9, 1) = "_" Then
                Dim strKey As String = strCode.Left(9)
                Dim strTable As String = strCode.Substring(10)
                If Not TableMap.ContainsKey(strTable) Then Return Nothing
                Dim oTableEntry As mdFieldmap.TableMap.Entry = TableMap(strTable)
                Dim strOwner As String = MakeText(DataBlock.GetDom(oTableEntry.OwnerField.FieldID, enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory({New String() {oTableEntry.KeyField.FieldID, strKey}}), Nothing))
                If IsNotEmpty(strOwner) Then
                    Return New clRowIdentifier(strKey, strOwner, oTableEntry)
                Else
                    Return Nothing
                End If
            ElseIf strCode.Length = 6 AndAlso IsNumeric(strCode) OrElse strCode.Length = 8 AndAlso strCode.StartsWithCI("TBS") AndAlso IsNumeric(strCode.Substring(3)) Then
                Return clArchiveManager.GetRowsForStampScanCode(DataBlock, strCode)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Picks the page extractor by extension, ignoring case; other files get Nothing, which
        ''' StimmzettelRuecklaeufer reports as unsupported.
        ''' </summary>
        Public Shared Function CreatePageExtractor(strFileName As String) As clScanJob.IFilePageExtractor
            If strFileName.EndsWithAnyOfCI(".tiff", ".tif", ".png", ".jpg", ".jpeg") Then
                Return New clScanJob.clImagePageExtractor(strFileName)
            ElseIf strFileName.EndsWithAnyOfCI(".pdf") Then
                Return New clScanJob.clPdfPageExtractor(strFileName)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' One file in the scan queue, together with its barcode result and the archive entry
        ''' created for it. FullFileName follows the file as it is moved, while InitialFileName
        ''' keeps the name it had when queued and is reused in archive file names.
        ''' </summary>
        Public Class clScanJob

            Public FullFileName As String
            Public InitialFileName As String
            Public Archive As clArchiveManager

            <mdColumnStyle.NoColumn>
            Public ReadOnly Property FileNameWithoutExtension As String
                Get
                    Return IO.Path.GetFileNameWithoutExtension(FixPath(FullFileName))
                End Get
            End Property

            <mdColumnStyle.ColumnStyleAttribute("Dateiname", "", 300, "")>
            Public ReadOnly Property FileName As String
                Get
                    Return IO.Path.GetFileName(FixPath(FullFileName))
                End Get
            End Property

            Public Function Path() As String
                Return IO.Path.GetDirectoryName(FixPath(FullFileName)) & IO.Path.DirectorySeparatorChar
            End Function

            <mdColumnStyle.ColumnStyleAttribute("Status", "", 400, "")>
            Public Property Status As String

            ''' <summary>
            ''' Barcode result of the file. TargetID is set by WorkItem once a value resolves
            ''' through CheckBarcode, and DoWork requires it.
            ''' </summary>
            Public Result As clBarCodeReader.clBarCodeResult


            ''' <summary>
            ''' All barcode keys found, joined with ", " for display; empty when nothing was read.
            ''' </summary>
            <mdColumnStyle.ColumnStyleAttribute("Barcode", "", 300, "")>
            Public ReadOnly Property Barcode As String
                Get
                    Dim strResult As String = ""
                    If Result IsNot Nothing Then
                        For Each kvp In Result
                            strResult &= (If(IsNotEmpty(strResult), ", ", "")) & kvp.Key
                        Next
                    End If
                    Return strResult
                End Get
            End Property


            Public Sub New(strFullFileName As String)
                Me.FullFileName = strFullFileName
                InitialFileName = IO.Path.GetFileName(FixPath(strFullFileName))
            End Sub

            ''' <summary>
            ''' Reads barcodes from the first page only and keeps the first result. Any failure,
            ''' including an unsupported extension for which the reader returns Nothing, is rethrown
            ''' as one MimevelException naming the file.
            ''' </summary>
            Public Sub ReadBarcode()
                Try
                    Dim oResult = clDMSTools.ReadBarcodeFromFileHelper(Nothing, Me, False)
                    Result = oResult(0)
                Catch ex As Exception
                    Throw New MimevelException("Die Datei " & FullFileName & " scheint keine gültige Grafikdatei zu sein oder konnte aus anderen Gründen nicht gescannt werden!")
                End Try
            End Sub

            ''' <summary>
            ''' Moves the job's file into the archive for the given record and returns the new path,
            ''' or Nothing after showing an error. Without an explicit name, the name is built from
            ''' table ID, key and optional object, passed through BeautifyName, and followed by "_"
            ''' and the initial file name.
            ''' </summary>
            Public Function MoveFile(oEventRecord As clRowIdentifier, strObject As String, dDatum As Date, Optional strFileName As String = "") As String
                Try
                    If String.IsNullOrEmpty(strFileName) Then
                        strFileName = BeautifyName(oEventRecord.TableID & "_" & oEventRecord.Key & If(IsNotEmpty(strObject), "_" & strObject, ""), False) & "_" & InitialFileName
                    End If
                    ' A bare file name is placed in the archive: on a real file system under the
                    ' default archive path, in a folder named after dDatum as yyyyMM; otherwise
                    ' wherever the default storage formats the final name for the record. A name
                    ' that already contains a directory separator is used as given.
                    If Not strFileName.Contains(IO.Path.DirectorySeparatorChar) Then
                        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                            strFileName = clArchiveStorage.DefaultArchivePath & IO.Path.DirectorySeparatorChar & dDatum.ToString("yyyyMM") & IO.Path.DirectorySeparatorChar & strFileName
                        Else

                            Dim fname = New clFileName(strFileName)

                            strFileName = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oEventRecord, fname.FileName, fname.Extension)
                        End If
                    End If

                    ' These are the prefixes MoveFileToFolder gives files put aside for size, a
                    ' missing barcode or a missing target. They are removed ignoring case, so a
                    ' file processed again after such a detour does not keep the marker in its
                    ' archive name.
                    Dim tags As String() = {"NoBarcode_", "NoTarget_", "FileSizeTooLarge_"}
                    For Each tag In tags
                        'Delete the tag from the file name
                        If strFileName.ContainsCI(tag.ToLower()) Then
                            strFileName = Replace(strFileName, tag, "", StringComparison.InvariantCultureIgnoreCase)
                        End If
                    Next

                    Return MoveFile(strFileName)
                Catch ex As Exception
                    ShowError(ex)
                    Return Nothing
                End Try
            End Function

            Public Function MoveFile(strNewFullFileName As String) As String
                Try
                    strNewFullFileName = FixPath(strNewFullFileName)
                    Dim strOldFullFileName = FixPath(FullFileName)
                    Dim strOldBackupFullFileName As String = Nothing
                    If strOldFullFileName <> strNewFullFileName Then
                        Dim newSpec = clArchiveStorage.GetStorageSpec(strNewFullFileName)
                        Dim oldSpec = clArchiveStorage.GetStorageSpec(strOldFullFileName)
                        ' When both ends are on a real file system, this is a plain file move.
                        ' Otherwise the bytes are copied through clArchiveStorage, and the source
                        ' is deleted only once the destination exists.
                        If newSpec.StorageProvider.IsRealFilesystem AndAlso oldSpec.StorageProvider.IsRealFilesystem Then
                            Dim fi = New FileInfo(strNewFullFileName)
                            If Not fi.Directory.Exists Then
                                fi.Directory.Create()
                            End If
                            ' An existing target is kept as "<target>.old", replacing any older
                            ' backup, so the move cannot overwrite it; the backup stays in place
                            ' after a successful move.
                            If fi.Exists Then
                                strOldBackupFullFileName = strNewFullFileName & ".old"
                                If File.Exists(strOldBackupFullFileName) Then
                                    File.Delete(strOldBackupFullFileName)
                                End If
                                File.Move(strNewFullFileName, strOldBackupFullFileName)
                            End If
                            Try
                                ' When the source extension differs from the target's, it is
                                ' appended: moving "a.pdf" to "b.tif" ends as "b.tif.pdf", so the
                                ' moved file still ends in its original extension.
                                Dim oldFileExtension = IO.Path.GetExtension(strOldFullFileName)
                                If Not oldFileExtension.Equals(fi.Extension) Then
                                    strNewFullFileName &= oldFileExtension
                                End If
                                File.Move(strOldFullFileName, strNewFullFileName)
                            Catch ex As IOException
                                LogException("clDMSTools.MoveFile", ex)
                                ' After a failed move, the backup is moved back before the
                                ' exception is rethrown to the outer handler.
                                If strOldBackupFullFileName IsNot Nothing Then
                                    ' try to undo
                                    Try
                                        File.Move(strOldBackupFullFileName, strNewFullFileName)
                                    Catch exIgnore As Exception
                                        LogException("clDMSTools.MoveFile: restore .old failed", ex)
                                    End Try
                                End If
                                Throw
                            End Try
                            strNewFullFileName = MakeArchivePath(IO.Path.GetFullPath(strNewFullFileName))
                        Else
                            Try
                                strNewFullFileName = MakeArchivePath(clArchiveStorage.WriteAllBytes(newSpec.FileName, clArchiveStorage.ReadAllBytes(oldSpec.FileName)))
                                If clArchiveStorage.Exists(strNewFullFileName) Then
                                    clArchiveStorage.Delete(oldSpec.FileName)
                                End If
                            Catch ex As Exception
                                LogException("clDMSTools.MoveFile", ex)
                                Throw
                            End Try
                        End If
                    End If

                    FullFileName = strNewFullFileName
                    Return FullFileName
                Catch ex As Exception
                    Try
                        ' The marker holds the time and the user name; writing it may itself fail,
                        ' which is only logged.
                        File.WriteAllText(FixPath(FullFileName) + "_SKIP", Now.ToString() & " by " & GetUserName())
                    Catch exLog As Exception
                        LogException("failed to write FullFileName.processed marker while trying to mark file which could not be moved away", exLog)
                    End Try

                    ShowError(ex)
                    Return Nothing
                End Try
            End Function


            ''' <summary>
            ''' Puts the file aside in a subfolder of its current directory, prefixing the name with
            ''' strSuffix and '_'. Example: "C:\in\scan.pdf" with ("processed", "Multidoc") goes to
            ''' "C:\in\processed\Multidoc_scan.pdf". With an empty subfolder and "NoBarcode" it
            ''' becomes "C:\in\NoBarcode_scan.pdf" and stays in the inbox, where ScanDir finds it
            ''' again unless a _SKIP marker exists.
            ''' </summary>
            Public Function MoveFileToFolder(strSubFolder As String, strSuffix As String) As String
                Try
                    If Not String.IsNullOrEmpty(strSubFolder) AndAlso Not strSubFolder.EndsWith(IO.Path.DirectorySeparatorChar) Then strSubFolder &= IO.Path.DirectorySeparatorChar
                    Dim strFileName As String = FileName
                    ' No second prefix is added when the name already starts with strSuffix, so
                    ' repeated failures do not stack prefixes.
                    If Not strFileName.StartsWith(strSuffix) Then strFileName = strSuffix & "_" & strFileName

                    Dim strDestinationFullPath As String = Path() & strSubFolder & strFileName
                    Dim fi As FileInfo
                    ' Characters invalid in paths are replaced by '_' before the directory is
                    ' created.
                    For Each c In IO.Path.GetInvalidPathChars()
                        strDestinationFullPath = strDestinationFullPath.Replace(c, "_")
                    Next
                    fi = New FileInfo(strDestinationFullPath)
                    If Not fi.Directory.Exists Then
                        fi.Directory.Create()
                    End If
                    Dim strNewFullFileName = MoveFile(strDestinationFullPath)

                    Return strNewFullFileName
                Catch ex As Exception
                    ShowError(ex)
                    Return Nothing
                End Try
            End Function

            ''' <summary>
            ''' Files the job's file against the record in Result.TargetID, which must be set; the
            ''' target table selects the path. Link records start marketing-coupon handling or
            ''' cases, requested documents receive the file, and object tables get a new archive
            ''' entry. Every other table has its file field updated, with returned voting papers
            ''' merged into their ballot PDF and evaluated. Problems come back as a message and
            ''' Nothing means success; a document key taken by StimmzettelRuecklaeufer is released
            ''' in Finally on every path.
            ''' </summary>
            Public Function DoWork(DataBlock As clDataBlock, Optional ByRef oAdditionalInfos As clDMSMassAction.clDMSMassActionRunner.DMSRunnerData = Nothing) As String
                Dim strDocumentInUseKey As String = Nothing
                Try

                    Dim oIdentifier As clRowIdentifier = CType(Result.TargetID, clRowIdentifier)
                    If oIdentifier.Table.Equals(LK.Table) Then
                        Dim oLink As New clLink(DataBlock, oIdentifier)
                        ' Link type 1: the archive entry goes to the concern record when all three
                        ' concern fields are set. Otherwise the manager is built without the
                        ' link's concern, and the process later receives an identifier with no key
                        ' on the ID table.
                        If oLink.Typ = 1 Then
                            'Marketingcoupon or EInvoices
                            Dim oConcernID As clRowIdentifier = Nothing
                            If Not String.IsNullOrEmpty(oLink.ConcernID) AndAlso Not String.IsNullOrEmpty(oLink.ConcernTable) AndAlso Not String.IsNullOrEmpty(oLink.ConcernOwner) Then
                                oConcernID = oLink.ConcernIdentifier
                                Archive = New clArchiveManager(DataBlock, oConcernID)
                            Else
                                oConcernID = New clRowIdentifier(Nothing, ID.Table)
                                Archive = New clArchiveManager(DataBlock, "13")
                            End If
                            Dim strCouponNr As String = MakeText(DataBlock.GetDomFirst("9G807", {New String() {"9G000", oLink.TargetZusatzID}}))
                            Archive.Init()
                            Archive.EventType = "DMS"
                            ' The coupon number is followed by the link's additional ID, in
                            ' parentheses when the number is empty: an empty number and ID "9"
                            ' give "Scan Marketingcoupon: (9), " plus the "9E800" value of the
                            ' link target.
                            Archive.Subject = "Scan Marketingcoupon: " & strCouponNr & If(String.IsNullOrEmpty(strCouponNr), "(" & oLink.TargetZusatzID & ")", oLink.TargetZusatzID) & ", " & MakeText(DataBlock.GetDomFirst("9E800", {New String() {"9E000", oLink.TargetID}}))
                            Archive.PrimaryFile.ScanDate = Now.Date
                            Archive.PrimaryFile.File = MoveFile(Archive.Identifier, oIdentifier.Key, Today, "")
                            Archive.PrimaryFile.DMSType = "Rückläufer"
                            If IsEmpty(oLink.TargetID) AndAlso IsEmpty(oLink.TargetTable) AndAlso IsEmpty(oLink.TargetOwner) Then
                                Archive.Source = New clRowIdentifier(oLink.TargetZusatzID, MC.Table)
                            Else
                                Archive.Source = New clRowIdentifier(oLink.TargetID, oLink.TargetOwner, oLink.TargetTable)
                            End If
                            Archive.Archive()

                            Dim strVariables As String = oLink.TargetZusatzID & "," & MakeText(DataBlock.GetDomFirst("9E800", {New String() {"9E000", oLink.TargetID}}))
                            ' After archiving, the configured coupon process starts for the
                            ' concern, with the additional ID and the "9E800" value as its
                            ' variables and the new archive entry attached.
                            clProcess.StartProcess(DataBlock, Settings.DBProps.DMSMarketingCouponScanProcess.Value, oConcernID, strVariables, {Archive.Identifier}, Nothing, _TF("Scanmanager: automatische Couponverarbeitung, Aktion:{0}", oLink.TargetID), Nothing, "")
                        ElseIf oLink.Typ = 5 Then
                            Return AddScanedDocumentToCase(DataBlock, If(IsEmpty(oLink.ConcernTable), Nothing, oLink.ConcernIdentifier), oLink.Identifier, oLink.TargetZusatzID, Nothing, Nothing)
                        ElseIf oLink.Typ = 8 Then
                            Dim oCase As New clCase(DataBlock, DataBlock.QueryRow(oLink.TargetIdentifier, False))
                            Return AddScanedDocumentToCase(DataBlock, oCase.Target, oLink.Identifier, oCase.Type, Nothing, oCase)
                        Else
                            Return _TF("Der Linktyp {0} kann nicht verarbeitet werden", oLink.Linktype)
                        End If
                    ElseIf oIdentifier.Table.Equals(RD.Table) Then
                        Dim oRequestedDocument = New clRequestedDocument(DataBlock, DataBlock.QueryRow(oIdentifier, False))
                        Dim oPrimaryFile = New clFile(DataBlock)
                        oPrimaryFile.Inbound = True
                        oPrimaryFile.File = FullFileName
                        Dim oGenerated = oRequestedDocument.SetFile(oPrimaryFile, True)
                        If oGenerated IsNot Nothing Then
                            oPrimaryFile.File = MoveFile(oPrimaryFile.Identifier, oIdentifier.Key, Today, "")
                            oPrimaryFile.Save(DataBlock)

                            oRequestedDocument.Receipt = Today
                            oRequestedDocument.Save(DataBlock)
                        Else
                            Return _T("Angefragtes Dokument soll nicht ersetzt werden")
                        End If
                    ElseIf oIdentifier.Table.TableID.IsAnyOf(TableMap.ObjectTables) Then
                        Archive = New clArchiveManager(DataBlock, oIdentifier)
                        Archive.Init()
                        If InitialFileName.ToLower().EndsWith(".eml") OrElse InitialFileName.ToLower().EndsWith(".msg") Then
                            Archive.EventType = "E-Mail"
                            Try
                                Using pars = New clMimeDocument(File.ReadAllText(FullFileName), 0)
                                    Archive.Subject = pars.MailSubject
                                End Using
                            Catch ex As Exception
                                Return "Cannot parse E-Mail : " & ex.Message
                            End Try
                        Else
                            Archive.EventType = "DMS"
                            Archive.Subject = Settings.DBProps.DMSBarcodeScannerSubjectForObjectTables.Value
                        End If
                        Archive.PrimaryFile.ScanDate = Now.Date
                        Archive.PrimaryFile.File = MoveFile(Archive.Identifier, oIdentifier.Key, Today, "")
                        Archive.Archive()
                    Else
                        'FI, VA, ...
                        Dim oRow = DataBlock.QueryRow(oIdentifier, False)
                        If oRow.Status <> clRowData.enRowStatus.enReady Then
                            Return " Record not found " & oIdentifier.ToString()
                        End If

                        Dim strFIDFile As String = Coalesce(FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_Datei"),
                                                            FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_FileName"),
                                                            FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_File"))
                        Dim bIsNew As Boolean = False
                        Dim dtStorno As String = Coalesce(FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_TerminBeginn"),
                                                          FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_Created"))
                        Dim dtReady As Date = Now
                        ' The archive date is the row's begin or created date when one of those
                        ' fields exists and holds a value, otherwise now.
                        If IsNotEmpty(dtStorno) Then dtReady = Coalesce(oRow.FieldData(dtStorno, Nothing).ValueDate, dtReady)
                        Dim strSubject As String = Coalesce(FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_Key"))
                        Dim strEventKey As String = ""
                        If IsNotEmpty(strSubject) Then strEventKey = Coalesce(oRow.FieldData(strSubject, Nothing).ValueStringNullable, strEventKey)

                        Dim strDocumentData As String = Coalesce(FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_DocumentData"))
                        Dim strDocumentDataType As String = Coalesce(FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_DocumentDataType"))

                        Dim strScanDatum As String = Coalesce(FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_ScanDatum"), FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_ScanDate"))
                        Dim strReportID As String = FieldMap.FieldIDbyRealName(oIdentifier.Table.Token & "_ReportID")


                        Dim bSetVoterToDelayed As Boolean = False
                        Dim bCanDelaydBallot As Boolean = False

                        ' The archive manager is created this early so the returned-voting-paper
                        ' test below can read its source and event type.
                        If Not oRow.FieldData("7Q67K", Nothing).Empty Then
                            Archive = New clArchiveManager(DataBlock, CType(oRow, clRowIdentifier))
                        End If

                        'Returned voting paper
                        If (TableMap.ContainsKey("70") AndAlso oRow.TableID = "70" _
                            AndAlso String.IsNullOrEmpty(oRow.FieldData("70620", Nothing).ValueStringNullable) _
                            AndAlso oRow.FieldData("70806", Nothing).ValueString = "7D" _
                            AndAlso oRow.FieldData("70676", Nothing).ValueString = "DMS" _
                            AndAlso oRow.FieldData("70809", Nothing).ValueString = "Rückläufer") _
                           OrElse (Settings.DBProps.UseCentralEvents.Value AndAlso oRow.TableID = "7Q" _
                            AndAlso Not (oRow.FieldData("7Q806", Nothing).ValueString <> "Rückläufer" OrElse Archive Is Nothing OrElse Archive.Source Is Nothing OrElse
                                         Archive.Source.TableID <> "7D" OrElse Archive.EventType <> "DMS" OrElse
                                         MakeInt(DataBlock.GetDom("7L000", enDOMFunction.DOMCount, {New String() {"7L67K", Archive.ID}, New String() {"7L800", "80"}})) <= 0)) Then

                            ' The returned-voting-paper test runs twice. The first run, here and
                            ' before the file is stored, merges the scanned page into the ballot
                            ' PDF; the second, after saving, evaluates the ballot.
                            ' StimmzettelRuecklaeufer may replace oRow, point FullFileName at the
                            ' merged ballot, and set the two delay flags read later.
                            Dim strError As String = StimmzettelRuecklaeufer(DataBlock, oAdditionalInfos, strFIDFile, oRow, strDocumentInUseKey, bSetVoterToDelayed, bCanDelaydBallot)
                            If Not String.IsNullOrEmpty(strError) Then
                                Return strError
                            End If
                        End If

                        ' strFileRCM is the file currently stored on the row; after a voting-paper
                        ' merge it is the ballot path.
                        Dim strFileRCM As String = ""
                        If IsNotEmpty(strFIDFile) Then
                            strFileRCM = Coalesce(oRow.FieldData(strFIDFile, Nothing).ValueStringNullable, strFileRCM)
                        End If
                        If String.IsNullOrEmpty(strFIDFile) AndAlso String.IsNullOrEmpty(strDocumentData) Then
                            Return " no Fields for Table " & oIdentifier.Table.TableID & " found"
                        End If

                        ' When the table has document data and type fields, the whole file is also
                        ' stored in the row as bytes together with its MIME type.
                        If IsNotEmpty(strDocumentData) AndAlso IsNotEmpty(strDocumentDataType) Then
                            Dim bynImage = New clBLOB()
                            bynImage.LoadFile(FixPath(FullFileName))
                            oRow.SetFieldData(strDocumentData, bynImage.BinaryData)
                            oRow.SetFieldData(strDocumentDataType, bynImage.MimeType)
                        End If

                        If IsNotEmpty(strFIDFile) Then
                            Dim csHash As Boolean = False
                            ' For "7Q" rows that already hold a file, identical content is
                            ' detected by hash: the new file is then dropped and the stored path
                            ' kept. Different content gets a new version name, so the stored file
                            ' is not replaced. After a voting-paper merge FullFileName already is
                            ' the stored ballot, so the same file is hashed twice and nothing is
                            ' moved.
                            If oRow.TableID = "7Q" AndAlso IsNotEmpty(strFileRCM) Then
                                Dim OldFileHash = GetFileHash(FixPath(strFileRCM))
                                Dim newFileHash = GetFileHash(FixPath(FullFileName))
                                If OldFileHash Is Nothing Then
                                    LogError("clDMSTools:clScanJob:DoWork", String.Format("Filehash der Datei " & FixPath(strFileRCM) & " konnte nicht berechnet werden.", New Object() {}), Nothing)
                                End If
                                csHash = (OldFileHash IsNot Nothing AndAlso OldFileHash.Equals(newFileHash))
                                If Not csHash Then
                                    Dim oFileName = New clFileName()
                                    oFileName.SplitUp(strFileRCM)
                                    ' Versioning: a name whose third-last character is '_' has its
                                    ' last two characters raised by one; any other name gets "_01"
                                    ' appended. "scan_03" becomes "scan_04", "scan" becomes
                                    ' "scan_01", and "scan_99" becomes "scan_100". GetChar counts
                                    ' from 1, so index Length - 2 is the third-last character.
                                    If oFileName.FileName.Length > 2 AndAlso GetChar(oFileName.FileName, oFileName.FileName.Length - 2) = "_"c Then
                                        oFileName.FileName = oFileName.FileName.Substring(0, oFileName.FileName.Length - 2) + MakeText(MakeInt(oFileName.FileName.Substring(oFileName.FileName.Length - 2)) + 1).PadLeft(2, "0"c)
                                    Else
                                        oFileName.FileName &= "_01"
                                    End If
                                    strFileRCM = oFileName.BuildUp()
                                End If
                            End If
                            ' When the stored path equals FullFileName no file is deleted;
                            ' otherwise the duplicate scan is removed and the job points to the
                            ' stored file.
                            If csHash Then
                                Try
                                    If Not FixPath(strFileRCM).Equals(FixPath(FullFileName)) Then
                                        clArchiveStorage.Delete(FullFileName)
                                        FullFileName = strFileRCM
                                    End If
                                Catch ex As Exception
                                    SilentlyIgnoreException(ex)
                                End Try
                            Else
                                ' For other tables, strFileRCM, when set, is the target path, so a
                                ' new scan replaces the stored file, which MoveFile on a real file
                                ' system keeps as ".old".
                                strFileRCM = MoveFile(oRow, strEventKey, dtReady, strFileRCM)
                                oRow.SetFieldData(strFIDFile, strFileRCM)
                                clArchiveManager.UpdateFileHash(oRow)
                            End If
                        End If

                        If IsNotEmpty(strScanDatum) Then oRow.SetFieldData(strScanDatum, Now.Date)
                        If bIsNew Then
                            clDataEngine.AddNewData(DataBlock, oRow)
                        Else
                            clDataEngine.UpdateData(DataBlock, oRow)
                        End If
                        ' Event tables always get an archive manager for the saved row. Other
                        ' tables get one only when the row has a "7Q67K" value; otherwise Archive
                        ' is cleared, and the rule evaluation below is skipped.
                        If oIdentifier.Table.TableID.IsAnyOf(TableMap.EventTables) Then
                            Archive = New clArchiveManager(DataBlock, oRow)
                        Else
                            If Not oRow.FieldData("7Q67K", Nothing).Empty Then
                                Archive = New clArchiveManager(DataBlock, oRow)
                            Else
                                Archive = Nothing
                            End If
                        End If

                        'Auswertung der WV-Regeln
                        If IsNotEmpty(strReportID) AndAlso Archive IsNot Nothing Then
                            ' Follow-up rules are read when the row's report ID field is set:
                            ' rules with "77805" false and "77800" equal to "scan,<report ID>",
                            ' whose "77802" is empty or equals the archive target's table. A rule
                            ' runs when its allowed system characters are empty or contain the
                            ' SystemChar setting. It starts its process, or, when it has none,
                            ' files the document into a case of its type.
                            If Not oRow.FieldData(strReportID, Nothing).Empty Then
                                Dim sqlWV = New clSQLQueryNew(WR.Table)
                                sqlWV.Where.AddSimplePart("77805", False)
                                sqlWV.Where.AddSimplePart("77800", "scan," & oRow.FieldData(strReportID, Nothing).ValueString)
                                Dim filter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                                filter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("77802"))
                                filter.AddSimplePart("77802", Archive.Target.TableID)
                                sqlWV.Where.Parts.Add(filter)
                                For Each WV In sqlWV.GetRows(Of clWiederVorlageRegel)(DataBlock,
                                                                                      Function(db, rd) New clWiederVorlageRegel(db, rd))

                                    If Not IsNotEmpty(WV.AllowedSystemChars) OrElse WV.AllowedSystemChars.Contains(Settings.DBProps.SystemChar.Value) Then
                                        If IsNotEmpty(WV.ProcessID) Then
                                            clProcess.StartProcess(DataBlock, WV.ProcessID, Archive.Target, Nothing, {Archive.Identifier}, Nothing, Nothing, WV.Reason, "")
                                        ElseIf IsNotEmpty(WV.CaseType) Then
                                            AddScanedDocumentToCase(DataBlock, Archive.Target, Archive.Identifier, WV.CaseType, Archive, Nothing)
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        'Returned voting paper: evaluate the ballot
                        If (TableMap.ContainsKey("70") AndAlso oRow.TableID = "70" _
                            AndAlso String.IsNullOrEmpty(oRow.FieldData("70620", Nothing).ValueStringNullable) _
                            AndAlso oRow.FieldData("70806", Nothing).ValueString = "7D" _
                            AndAlso oRow.FieldData("70676", Nothing).ValueString = "DMS" _
                            AndAlso oRow.FieldData("70809", Nothing).ValueString = "Rückläufer") _
                           OrElse (Settings.DBProps.UseCentralEvents.Value AndAlso oRow.TableID = "7Q" _
                            AndAlso Not (oRow.FieldData("7Q806", Nothing).ValueString <> "Rückläufer" OrElse Archive Is Nothing OrElse Archive.Source Is Nothing OrElse
                                         Archive.Source.TableID <> "7D" OrElse Archive.EventType <> "DMS" OrElse
                                         MakeInt(DataBlock.GetDom("7L000", enDOMFunction.DOMCount, {New String() {"7L67K", Archive.ID}, New String() {"7L800", "80"}})) <= 0)) Then

                            ' The ballot is only evaluated when every page of the stored PDF
                            ' yields a barcode; otherwise nothing is evaluated for now.
                            If Not ContainsEmptyPage(clArchiveStorage.FixPath(strFileRCM)) Then
                                Dim riVoter As clRowIdentifier
                                ' The voter comes from the archive source when the row is not in
                                ' table "70"; for "70" rows it comes from the row's
                                ' "70807"/"70808" fields in table "7D".
                                If oRow.TableID <> "70" Then
                                    riVoter = Archive.Source
                                Else
                                    riVoter = New clRowIdentifier(oRow.FieldData("70807", Nothing).ValueString, oRow.FieldData("70808", Nothing).ValueString, "7D")
                                End If
                                Dim rVoter = DataBlock.QueryRow(riVoter, False)
                                Dim rVotingEvent = DataBlock.QueryRow(New clRowIdentifier(rVoter.FieldData("7D67C", Nothing).ValueString, VA.Table), False)
                                ' After the deadline in the voting event's "7C820" field, the
                                ' voter is marked "verspaetet", but only when the user chose a
                                ' delay option in StimmzettelRuecklaeufer.
                                If Not rVotingEvent.FieldData("7C820", Nothing).Empty Then
                                    If Date.Today > rVotingEvent.FieldData("7C820", Nothing).ValueDate Then
                                        If bSetVoterToDelayed Then
                                            rVoter.SetFieldData("7D801", "verspaetet")
                                            rVoter.Save(DataBlock)
                                        End If
                                    End If
                                End If
                                ' Only voters whose two status fields both read "initialisiert"
                                ' are scanned; any other state marks the voter "pruefen" and ends
                                ' the job.
                                If rVoter.FieldData("7D801", Nothing).ValueString = "initialisiert" AndAlso rVoter.FieldData("7D001", Nothing).ValueString = "initialisiert" Then
                                    ' A late ballot is only evaluated when the user allowed its
                                    ' evaluation; otherwise it stays stored without being scanned.
                                    If Not bSetVoterToDelayed OrElse bSetVoterToDelayed AndAlso bCanDelaydBallot Then
                                        Dim oScanner = New clConventionScanner(DataBlock, rVoter)
                                        oScanner.LoadPDF(FixPath(oRow.FieldData(strFIDFile, Nothing).ValueString))
                                        oScanner.Scan(Nothing)
                                    End If
                                Else
                                    rVoter.SetFieldData("7D801", "pruefen")
                                    rVoter.Save(DataBlock)
                                    Return Nothing
                                End If
                            End If
                        End If
                    End If
                    Return Nothing
                Finally
                    ' Releases the document key so that threads waiting in StimmzettelRuecklaeufer
                    ' can take it.
                    If (oAdditionalInfos IsNot Nothing AndAlso strDocumentInUseKey IsNot Nothing) Then
                        Dim val As String = ""
                        If Not oAdditionalInfos.DocumentsInUse.TryRemove(strDocumentInUseKey, val) Then
                            oAdditionalInfos.DocumentsInUse.TryRemove(strDocumentInUseKey, val)
                        End If

                    End If
                End Try
            End Function

            ''' <summary>
            ''' Merges one scanned voting-paper page into the record's ballot PDF. It first takes
            ''' exclusive use of the record across mass-action threads, then checks the page against
            ''' the voting event's scan configuration. It asks the user what to do with duplicate or
            ''' late pages and writes the reorganised ballot. On success FullFileName points to the
            ''' ballot, so DoWork stores that instead of the single page. Every refusal or abort
            ''' returns a message; Nothing means continue.
            ''' </summary>
            Private Function StimmzettelRuecklaeufer(DataBlock As clDataBlock, oAdditionalInfos As clDMSMassAction.clDMSMassActionRunner.DMSRunnerData, FIDFile As String, ByRef oRow As clRowData, ByRef strDocumentInUseKey As String, ByRef bSetVoterToDelayed As Boolean, ByRef bCanDelaydBallot As Boolean) As String

                ' Exclusive use is only tracked when runner data is passed. The key is the
                ' record's own ID and is passed back ByRef so that DoWork can release it.
                If (oAdditionalInfos IsNot Nothing) Then

                    If Settings.DBProps.UseCentralEvents.Value Then
                        strDocumentInUseKey = oRow.FieldData("7Q000", Nothing).ValueString
                    Else
                        strDocumentInUseKey = oRow.FieldData("70000", Nothing).ValueString
                    End If
                    Dim blUsing As Boolean = False
                    ' Test and add happen under one lock on the runner data, so two threads cannot
                    ' both see the key as free.
                    SyncLock oAdditionalInfos
                        blUsing = oAdditionalInfos.DocumentsInUse.ContainsKey(strDocumentInUseKey)
                        If Not blUsing Then
                            oAdditionalInfos.DocumentsInUse.GetOrAdd(strDocumentInUseKey, Thread.CurrentThread.Name)
                        End If
                    End SyncLock
                    If blUsing Then
                        Dim timoeUnit As Integer = 600
                        Dim value As String = Nothing
                        ' A thread that finds the key taken polls once a second for up to 600
                        ' seconds and takes the key as soon as it is free; after that it gives up
                        ' with an exception.
                        While blUsing AndAlso timoeUnit > 0
                            TraceInfo("AdditionalInfos.DocumentsInUse contains " & strDocumentInUseKey & " current thread=" & Thread.CurrentThread.Name & " owning thread: " & value & "  => waiting")
                            Thread.Sleep(1000)
                            timoeUnit -= 1
                            SyncLock oAdditionalInfos
                                blUsing = oAdditionalInfos.DocumentsInUse.TryGetValue(strDocumentInUseKey, value)
                                If Not blUsing Then
                                    oAdditionalInfos.DocumentsInUse.GetOrAdd(strDocumentInUseKey, Thread.CurrentThread.Name)
                                End If
                            End SyncLock
                        End While
                        If timoeUnit <= 0 Then
                            Throw New MimevelException("Timeout waiting for release of " & strDocumentInUseKey & " AdditionalInfos.DocumentsInUse")
                        Else
                            'the last session which scanned this voter has likly changed the voterdata
                            DataBlock.QueryRow(oRow, True)
                        End If
                    End If
                End If
                ' Without a barcode result nothing is merged and Nothing is returned.
                If Result IsNot Nothing Then
                    Dim ballotPath = FullFileName
                    ' Image.FromFile in the image extractor, and the open PDF in the PDF
                    ' extractor, hold the scanned file until the Using block ends, which comes
                    ' before the file is moved to "processed".
                    Dim pageExtractor = CreatePageExtractor(FullFileName)
                    If pageExtractor Is Nothing Then
                        Return _TF("Die Verarbeitung von Rückläufern unterstützt aktuell nur {1} Dateien. Fehler in Datei: {0}", FullFileName, SupportedPageExtractorFileExtenstions)
                    End If
                    Dim ballotPdf As Pdf
                    Dim ballotPdfPath As String
                    Using pageExtractor
                        ' The barcode determines which ballot page was scanned, counted from 1.
                        Dim nPage As Integer = clArchive.GetPageNumberFromBarcode(Barcode)
                        ' Only single-page scans are accepted; multi-page files must be split
                        ' first, as WorkItem does when the multipart setting is on.
                        If pageExtractor.PageCount() > 1 Then
                            pageExtractor.Dispose()
                            Return _T("Stimmzettel wurde als mehrseitiges Dokument erkannt. Bitte teilen sie den Stimmzettel manuell." & vbCrLf &
                                      "Möglicherweise ist die Einstellung ""DMSBarcodeScannerEnableMultipartDocs"" deaktiviert.")
                        End If
                        Dim pdfVotingExportsCommand = ""
                        ' The voting event is found through the participant linked to this event
                        ' record, or, with central events, to the event of this file. Key and
                        ' owner are escaped with EncodeForSQL.
                        If Not Settings.DBProps.UseCentralEvents.Value Then
                            pdfVotingExportsCommand = "SELECT * " & vbCrLf &
                                                      "FROM crm_VA_Veranstaltungen " & vbCrLf &
                                                      "WHERE VA_ID = ( SELECT VE_VeranstaltungsID FROM crm_VE_VeranstaltungsTeilnehmer " & vbCrLf &
                                                      vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "INNER JOIN crm_EV_EreignisseVertrag ON VE_ID = EV_SourceID AND VE_Owner = EV_SourceOwner" & vbCrLf &
                                                      vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE EV_ID = '" & mdDeEncode.EncodeForSQL(oRow.Key) & "' AND EV_OWner='" & mdDeEncode.EncodeForSQL(oRow.Owner) & "') "
                        Else
                            pdfVotingExportsCommand = "SELECT * " & vbCrLf &
                                                      "FROM crm_VA_Veranstaltungen " & vbCrLf &
                                                      "WHERE VA_ID = ( SELECT VE_VeranstaltungsID FROM crm_VE_VeranstaltungsTeilnehmer " & vbCrLf &
                                                      vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "INNER JOIN crm_EE_Events ON VE_ID = EE_SourceID AND VE_Owner = EE_SourceOwner" & vbCrLf &
                                                      vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE EE_ID = (SELECT FI_EventID FROM crm_FI_Files WHERE FI_ID = '" & mdDeEncode.EncodeForSQL(oRow.Key) & "' AND FI_Owner = '" & mdDeEncode.EncodeForSQL(oRow.Owner) & "') AND EE_Owner='" & mdDeEncode.EncodeForSQL(oRow.Owner) & "') "
                        End If
                        Dim oVotingRow = DataBlock.GetDataEngine().GetRowDataFromQuery(pdfVotingExportsCommand, Nothing)
                        Dim nNumberOfPages As Integer = 0

                        ' The event must carry an XML scan configuration. The number of
                        ' clFormDefinition nodes is taken as the ballot's page count, and the
                        ' scanned page number may not exceed it.
                        If oVotingRow Is Nothing OrElse String.IsNullOrEmpty(oVotingRow.FieldData("7C816", Nothing).ValueString) Then
                            Return _T("Keine Scan-Konfiguration hinterlegt")
                        End If
                        Dim oXMLPDF As New XmlDocument()
                        oXMLPDF.LoadXml(oVotingRow.FieldData("7C816", Nothing).ValueString)

                        nNumberOfPages = oXMLPDF.SelectNodes("//clFormDefinition").Count
                        If nNumberOfPages = 0 Then Return _T("Scan Konfiguration ist fehlerhaft")

                        If nPage > nNumberOfPages Then Return _T("Seitenzahl im Barcode größer als die Anzahl der Seiten in der Stimmzettelkonfiguration")

                        Dim strActualBallotPdfPath As String = FixPath(oRow.FieldData(FIDFile, Nothing).ValueString)
                        Dim alReorg As Integer()

                        ' The page counts as already present when the stored ballot exists and
                        ' page nPage there carries a barcode.
                        If IsNotEmpty(strActualBallotPdfPath) AndAlso Not CheckIfPageIsEmpty(strActualBallotPdfPath, nPage) Then
                            ' The voting paper page already exists
                            If Settings.DBProps.DMSPreventDuplicateVotingResultDocuments.Value OrElse (Not oVotingRow.FieldData("7C820", Nothing).Empty) AndAlso Date.Today > oVotingRow.FieldData("7C820", Nothing).ValueDate Then
                                ' The duplicate dialog only appears when duplicates are to be
                                ' prevented or the event's deadline has passed. Choices come back
                                ' as the numbers after '|': 1000 compare, 2000 keep, 3000 take the
                                ' new ballot, 4000 replace only this page; anything else cancels.
                                ' Option 4000 is only offered for ballots with two or more pages.
                                Dim nDecision = 1000
                                Dim title = _T("Stimmzettelseite bereits vorhanden")
                                Dim text = _T("Die eingescannte Stimmzettelseite ist bereits vorhanden. Wie wollen Sie fortfahren?")
                                Dim options As String()
                                If nNumberOfPages < 2 Then
                                    options = New String() {_T("Bisherige Seite mit neuer Seite vergleichen (Entscheidung kann danach getroffen werden)|1000"),
                                                            _T("Bisherigen Stimmzettel beibehalten|2000"),
                                                            _T("Gescannten neuen Stimmzettel übernehmen|3000"),
                                                            _T("Abbruch")}
                                Else
                                    options = New String() {_T("Bisherige Seite mit neuer Seite vergleichen (Entscheidung kann danach getroffen werden)|1000"),
                                                            _T("Bisherigen Stimmzettel beibehalten|2000"),
                                                            _T("Gescannten neuen Stimmzettel übernehmen|3000"),
                                                            _T("Seite im vorhandenen Stimmzettel ersetzen und auswerten|4000"),
                                                            _T("Abbruch")}
                                End If


                                If (Not oVotingRow.FieldData("7C820", Nothing).Empty) AndAlso Date.Today > oVotingRow.FieldData("7C820", Nothing).ValueDate Then
                                    ' The existing ballot page was scanned again after the deadline
                                    title = _T("Scan der vorhandenen Stimmzettelseite nach Abgabefrist")
                                    text = _T("Die eingescannte Stimmzettelseite ist bereits vorhanden. Die neue Seite wurde nach der Abgabefrist gescannt. Wie wollen Sie fortfahren?")
                                    If nNumberOfPages < 2 Then
                                        options = New String() {_T("Bisherige Seite mit neuer Seite vergleichen (Entscheidung kann danach getroffen werden)|1000"),
                                                                _T("Bisherigen Stimmzettel beibehalten|2000"),
                                                                _T("Gescannten neuen Stimmzettel übernehmen und auswerten|3000"),
                                                                _T("Abbruch")}
                                    Else
                                        options = New String() {_T("Bisherige Seite mit neuer Seite vergleichen (Entscheidung kann danach getroffen werden)|1000"),
                                                                _T("Bisherigen Stimmzettel beibehalten|2000"),
                                                                _T("Gescannten neuen Stimmzettel übernehmen und auswerten|3000"),
                                                                _T("Seite im vorhandenen Stimmzettel ersetzen und auswerten|4000"),
                                                                _T("Abbruch")}
                                    End If

                                End If


                                ' The dialog repeats while the user chooses to compare, so a
                                ' decision can follow the comparison.
                                Do While nDecision = 1000
                                    nDecision = ShowInfo(Nothing, title,
                                                         text, Nothing, Nothing, options, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Warning)

                                    Select Case nDecision
                                        ' Both pages are read unprocessed, the stored one at nPage
                                        ' and the new scan's first page, and shown side by side.
                                        ' Errors are shown and the loop asks again.
                                        Case 1000
                                            ' show and compare the previous and the new page
                                            Try
                                                Dim oPriorPdf = New clPdfImageExtractor(clArchiveStorage.OpenArchiveFileStreamForReading(oRow.FieldData(FIDFile, Nothing).ValueString, True))
                                                Dim unpreprocessedPriorPage = oPriorPdf.GetBitmap(nPage - 1)
                                                Dim oNewPdf = New clPdfImageExtractor(clArchiveStorage.OpenArchiveFileStreamForReading(FullFileName, True))
                                                Dim unpreprocessedNewPage = oNewPdf.GetBitmap(0)

                                                Dim oIFRIC = New frmImageComparer(DataBlock, _T("Bisherige Seite"), _T("Neue Seite"))

                                                oIFRIC.ShowDifferences(unpreprocessedPriorPage, unpreprocessedNewPage)
                                                unpreprocessedPriorPage.Dispose()
                                                unpreprocessedNewPage.Dispose()
                                                oPriorPdf.Dispose()
                                                oNewPdf.Dispose()
                                            Catch ex As Exception
                                                ShowError(ex, _T("Beim Anzeigen der Seiten ist ein Fehler aufgetreten"))
                                            End Try
                                        Case 2000
                                            ' keep the previous voting paper
                                            oRow = CreateSubEventForInvalidatedVotingPaper(DataBlock, oRow, "(ungültig)")
                                            ' With 2000, oRow is now the new "(ungültig)"
                                            ' sub-record with an empty file field, so the merge
                                            ' below builds a fresh ballot for it while the
                                            ' original record keeps its file.
                                            oRow.SetFieldData(FIDFile, Nothing)
                                        Case 3000
                                            ' take over the new voting paper
                                            CreateAndSaveInvalidatedVotingPaperEvent(DataBlock, oRow, FIDFile)
                                            ' With 3000, the old ballot is first copied to an
                                            ' "(alt)" sub-record. The stored ballot is then
                                            ' overwritten with nNumberOfPages copies of the
                                            ' blank-page resource before the new page is merged
                                            ' in.
                                            Dim data As Byte() = GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
                                            ballotPdf = New Pdf(data)
                                            For i As Integer = 1 To nNumberOfPages - 1
                                                ballotPdf.AddPagesFromPdf(data)
                                            Next

                                            ballotPdf.Save(FixPath(oRow.FieldData(FIDFile, Nothing).ValueString), Sub(strOutputFileName As String, arrData As Byte()) clArchiveStorage.WriteAllBytes(strOutputFileName, arrData))
                                        Case 4000
                                            ' With 4000, the old ballot is copied to an "(alt)"
                                            ' sub-record and the stored ballot is kept, so the
                                            ' merge below replaces only page nPage.
                                            CreateAndSaveInvalidatedVotingPaperEvent(DataBlock, oRow, FIDFile)

                                        Case Else   ' Abbruch
                                            pageExtractor.Dispose()
                                            Return _T("Scan abbruch")
                                    End Select
                                Loop
                            ElseIf IsDebugFlagTrue("SCANMANAGER_SAVE_DUBLICATE_VOTINGRESULT_AS_SUBEVENT", False) OrElse
                                   IsDebugFlagTrue("SCANMANAGER_SAVE_DUPLICATE_VOTING_RESULT_AS_SUBEVENT", False) Then
                                ' Without the dialog, either debug flag still keeps a copy of the
                                ' old ballot as an "(alt)" sub-record before the page is replaced.
                                CreateAndSaveInvalidatedVotingPaperEvent(DataBlock, oRow, FIDFile)
                            End If
                        Else    'Page was not scanned before
                            If Not oVotingRow.FieldData("7C820", Nothing).Empty Then
                                If Date.Today > oVotingRow.FieldData("7C820", Nothing).ValueDate Then
                                    Dim nDecision = ShowInfo(Nothing, _T("Scan des Simmzettels nach Abgabefrist"),
                                                             _T("Der Stimmzettel wurd nach Abgabefrist gescannt. Wie wollen Sie fortfahren?"), Nothing, Nothing,
                               {_T("Gescannten Stimmzettel übernehmen, auswerten und Teilnehmer als verspätet markieren|1000"),
                                _T("Gescannten Stimmzettel hinterlegen, nicht Auswerten und Teilnehmer als verspätet markieren|2000"),
                                _T("Abbruch")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information)

                                    ' 1000 evaluates the late ballot and marks the voter late;
                                    ' 2000 stores it unevaluated and marks the voter late. DoWork
                                    ' reads both flags after saving.
                                    Select Case nDecision
                                        Case 1000   ' Auswerten und Teilnehmer als verspätet markieren
                                            bSetVoterToDelayed = True
                                            bCanDelaydBallot = True

                                        Case 2000   ' Nicht auswerten und Teilnehmer als verspätet markieren
                                            bSetVoterToDelayed = True
                                        Case Else   ' Abbruch
                                            Return _T("Scan abbruch")
                                    End Select
                                End If
                            End If
                        End If
#Region "pdf check"
                        'Reorganize PDF:
                        '   load the voting paper PDF if it exists, otherwise create a new one from blank pages,
                        '   fill it up with blank pages up to the number of configured pages
                        '   and insert the scanned page at position nPage

                        If oRow.FieldData(FIDFile, Nothing).Empty OrElse Not clArchiveStorage.Exists(FixPath(oRow.FieldData(FIDFile, Nothing).ValueString)) Then
                            ' A missing file field or missing stored file starts the ballot from
                            ' the blank-page resource repeated nNumberOfPages times; an existing
                            ' ballot with fewer pages is padded up to that count.
                            Dim data As Byte() = GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
                            ballotPdf = New Pdf(data)
                            For i As Integer = 1 To nNumberOfPages - 1
                                ballotPdf.AddPagesFromPdf(data)
                            Next
                        Else
                            ballotPdf = New Pdf(FixPath(oRow.FieldData(FIDFile, Nothing).ValueString), Function(strInputFileName As String) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True))
                            If ballotPdf.PageCount < nNumberOfPages Then
                                While ballotPdf.PageCount < nNumberOfPages
                                    Dim data As Byte() = GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
                                    ballotPdf.AddPagesFromPdf(data)
                                End While
                            End If
                        End If

                        ' The scanned page is appended as the last page of the ballot, and the
                        ' returned Pdf replaces the old object.
                        ballotPdf = pageExtractor.MovePageTo(1, ballotPdf)
                        'Rearrange the pages: the appended page is moved to position nPage
                        alReorg = New Integer(ballotPdf.PageCount - 1) {}
                        ' Index list for ReorganizePages: slot 0 holds -1, slot nPage holds the
                        ' number of the appended page, and every other slot holds its own number.
                        ' With three configured pages and scanned page 2, the appended page is
                        ' number 4 and the list is -1, 1, 4, 3: slot 2 names the new page and the
                        ' former page 2 is not listed.
                        alReorg(0) = -1
                        For pIndex = 1 To ballotPdf.PageCount - 1
                            If pIndex = nPage Then
                                alReorg(pIndex) = ballotPdf.PageCount
                            Else
                                alReorg(pIndex) = pIndex
                            End If
                        Next
                        ballotPdf.ReorganizePages(alReorg)
#End Region
                    End Using

                    ' The single scanned page is set aside in "processed" with the prefix
                    ' "page_of_votepaper" before FullFileName is redirected.
                    MoveFileToFolder("processed", "page_of_votepaper")

                    ' The ballot is written over the stored file. A record without one gets a
                    ' temporary PDF, which DoWork then moves into the archive like a new scan.
                    If IsNotEmpty(oRow.FieldData(FIDFile, Nothing).ValueString) Then
                        ballotPdfPath = clArchiveStorage.FixPath(oRow.FieldData(FIDFile, Nothing).Text)
                    Else
                        Dim tempFile = New clTemporaryFile("pdf", False)
                        ballotPdfPath = tempFile.Path
                    End If
                    ' FullFileName now names the ballot, so DoWork's hash check and MoveFile
                    ' handle the whole ballot rather than the single page.
                    FullFileName = ballotPdfPath

                    ballotPdf.Save(ballotPdfPath, Sub(strOutputFileName As String, arrData As Byte()) clArchiveStorage.WriteAllBytes(strOutputFileName, arrData))
                    ballotPdf.Dispose()
                End If

                Return Nothing

            End Function

            ''' <summary>
            ''' Clones the voting record into a sub-record marked by strPrefix and returns the
            ''' clone, which still carries the old file path until the caller changes it. Without
            ''' central events, the "70" row is cloned with a new counter key and linked back to the
            ''' original. With central events, the event is cloned, its "7L" relations with "80" are
            ''' copied to the clone, and a clone of the file row with a new "7Q813" value is
            ''' attached to it; that file row is returned.
            ''' </summary>
            Private Function CreateSubEventForInvalidatedVotingPaper(DataBlock As clDataBlock, oRow As clRowData, strPrefix As String) As clRowData
                If Not (Settings.DBProps.UseCentralEvents.Value) Then
                    ' Altes Ergebnis als Unterereignis hinzufügen und Beschreibung anpassen
                    Dim oNewRow = oRow.CloneForAddNew(DataBlock.GetDataEngine().CounterValue(DataBlock, "70"))
                    ' The prefix goes in front of the existing description, so "(alt)" and
                    ' "Stimmzettel" give "(alt) Stimmzettel".
                    oNewRow.SetFieldData("70005", strPrefix.Trim() & " " & oNewRow.FieldData("70005", Nothing).ValueString)
                    oNewRow.SetFieldData("70807", oRow.Key)
                    oNewRow.SetFieldData("70808", oRow.Owner)
                    oNewRow.SetFieldData("70806", oRow.TableID)
                    oNewRow.Save(DataBlock)
                    Return oNewRow
                Else
                    Dim oNewEvent = DataBlock.QueryRow(New clRowIdentifier(oRow.FieldData("7Q67K", Nothing).ValueString, EE.Table), False).CloneForAddNew(DataBlock.GetDataEngine().CounterValue(DataBlock, "7K"))
                    oNewEvent.SetFieldData("7K67K", oRow.FieldData("7Q67K", Nothing).ValueString)
                    oNewEvent.SetFieldData("7K802", Nothing)
                    oNewEvent.SetFieldData("7K801", Nothing)
                    oNewEvent.SetFieldData("7K803", Nothing)
                    oNewEvent.SetFieldData("7K804", strPrefix.Trim() & " " & oNewEvent.FieldData("7K804", Nothing).ValueString)
                    oNewEvent.Save(DataBlock)

                    Dim oNewEventFile As New clFile(DataBlock, oRow.CloneRowForAddNew(DataBlock))
                    oNewEventFile.EventID = oNewEvent.Key

                    Dim oSQL = New clSQLQueryNew(ER.Table)
                    oSQL.Where.AddSimplePart("7L67K", oRow.FieldData("7Q67K", Nothing).ValueString)
                    oSQL.Where.AddSimplePart("7L800", "80")
                    For Each oRelation In oSQL.GetRowDataList(DataBlock)
                        Dim oNewRow = oRelation.CloneForAddNew(ER.Table.GetCounterValue(DataBlock))
                        oNewRow.SetFieldData("7L67K", oNewEvent.Key)
                        oNewRow.Save(DataBlock)
                    Next
                    oNewEventFile.SetField("7Q813", DataBlock.GetDataEngine().CounterValue(DataBlock, "7Q813"))
                    If oNewEventFile.Designation.Equals(oRow.WebFullID) Then oNewEventFile.Designation = Nothing
                    oNewEventFile.SetField("7Q801", Nothing)
                    oNewEventFile.SetField("7Q898", Nothing)
                    oNewEventFile.SetField("7Q803", Nothing)
                    oNewEventFile.SetField("7Q802", Nothing)
                    oNewEventFile.Save(DataBlock)
                    Return oNewEventFile.Row
                End If
            End Function

            ''' <summary>
            ''' Keeps the current ballot under an "(alt)" sub-record. The stored file is copied to a
            ''' name that the original's storage provider forms from "_old_" plus the original file
            ''' name, and the sub-record points to that copy, so the original file can then be
            ''' overwritten.
            ''' </summary>
            Private Sub CreateAndSaveInvalidatedVotingPaperEvent(oDataBlock As clDataBlock, oRow As clRowData, strFIDFile As String)
                Dim oNewVoterEvent As clRowData = CreateSubEventForInvalidatedVotingPaper(oDataBlock, oRow, "(alt)")
                Dim copyToEventFromPath As String = oRow.FieldData(strFIDFile, Nothing).ValueString
                Dim oSpecInvalDoc = clArchiveStorage.GetStorageSpec(copyToEventFromPath)
                Dim oFile As New clFileName(copyToEventFromPath)
                Dim copyToEventToPath As String = oSpecInvalDoc.StorageProvider.FormatFinalStorageFileName(oNewVoterEvent.Identifier, "_old_" + oFile.FileName, oFile.Extension)
                copyToEventToPath = clArchiveStorage.Copy(FixPath(copyToEventFromPath), FixPath(copyToEventToPath))
                oNewVoterEvent.SetFieldData(strFIDFile, copyToEventToPath)
                oNewVoterEvent.Save(oDataBlock)
            End Sub

            ''' <summary>
            ''' Files the scanned document into a case of strCaseType and returns Nothing, or a
            ''' message when the case type does not exist; a missing case-management license throws.
            ''' When the case type allows it, an open case for the target is reused; otherwise a new
            ''' case is created. The case is saved before the document is added.
            ''' </summary>
            Private Function AddScanedDocumentToCase(oDataBlock As clDataBlock, riTarget As clRowIdentifier, riSource As clRowIdentifier, strCaseType As String, Optional oArchive As clArchiveManager = Nothing, Optional oCase As clCase = Nothing) As String
                If Not mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) Then Throw New MimevelException(_T("Barcodes mit, mit denen ein Vorgang gestartet wird, können ohne Lizenz für das Vorgangsssystem nicht gelesen werden."))
                If (New clCaseType(oDataBlock, strCaseType).TypeSettings.AddDocumentsToOpenCase AndAlso riTarget IsNot Nothing AndAlso oCase Is Nothing) Then
                    oCase = clCase.GetOpenCaseForTarget(oDataBlock, riTarget, strCaseType)
                End If
                If (oCase Is Nothing) Then
                    oCase = New clCase(oDataBlock)
                End If
                ' CheckUniqueID returning True is taken as "no case type with this ID", and
                ' nothing is filed.
                If oDataBlock.GetDataEngine().CheckUniqueID(New clRowIdentifier(strCaseType, eAgentur.xtbl.CY.Table)) Then
                    Return _TF("Die Vorgangsart mit der ID {0} existiert nicht", strCaseType)
                End If
                oCase.Type = strCaseType
                Dim oSettings = oCase.GetCaseType()?.TypeSettings
                Dim strTypeBez As String = MakeText(oDataBlock.GetDomFirst("7S800", {New String() {"7S000", strCaseType}}))
                ' Subject order: an existing subject stays; otherwise the type's configured case
                ' subject is used, then "<type name>: <record caption>", or "Ziel unbekannt" when
                ' there is no target.
                If oSettings IsNot Nothing AndAlso IsNotEmpty(oSettings.CaseSubject) AndAlso IsEmpty(oCase.Subject) Then
                    oCase.Subject = oSettings.CaseSubject
                End If

                If riTarget IsNot Nothing Then
                    oCase.Target = riTarget
                    If IsEmpty(oCase.Subject) Then oCase.Subject = strTypeBez & ": " & oDataBlock.GetRecordCaption(riTarget)
                Else
                    If IsEmpty(oCase.Subject) Then oCase.Subject = strTypeBez & ": Ziel unbekannt"
                End If
                oCase.Save(oDataBlock)
                oCase.AfterFill()


                ' Dokument speichern
                If (oArchive Is Nothing) Then
                    ' Without an archive manager, the file becomes a new FI row with an auto
                    ' counter and is moved into the archive under its own key. The DMS type comes
                    ' from the case type settings, or defaults to "Rückläufer".
                    Dim oFile = New clFile(oDataBlock, oDataBlock.GetNewRowWithAutocounter(FI.Table, Nothing))
                    oFile.File = MoveFile(oFile.Identifier, oFile.Key, Today, "")
                    If oSettings IsNot Nothing AndAlso IsNotEmpty(oSettings.DMSTyp) AndAlso IsEmpty(oFile.DMSType) Then oFile.DMSType = oSettings.DMSTyp
                    If IsEmpty(oFile.DMSType) Then oFile.DMSType = "Rückläufer"
                    oFile.ScanDate = Date.Now
                    Dim oStimmzettelRow As clRowData = oDataBlock.QueryRow(oCase.AddFile(oFile), False)
                    If riTarget IsNot Nothing Then
                        ' With central events, the file's event is linked to the target through a
                        ' "7L" relation when none exists yet, and its subject, type and source are
                        ' filled only where still empty.
                        If Settings.DBProps.UseCentralEvents.Value Then
                            Dim sqlEventTrheadFiles = New clSQLQueryNew(ER.Table)
                            sqlEventTrheadFiles.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7L000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                            sqlEventTrheadFiles.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "7L801", "7L802", "7L800"))
                            sqlEventTrheadFiles.Where.AddSimplePart("7L67K", oStimmzettelRow.FieldData("7Q67K", Nothing).ValueString)
                            If 0 = oDataBlock.GetDataEngine().GetIntFromQuery(sqlEventTrheadFiles, False, Nothing) Then
                                Dim oEventThread = New clRowData(ER.Table)
                                oEventThread.Status = clRowData.enRowStatus.enPreparedForAdding
                                oEventThread.Key = oDataBlock.GetDataEngine().CounterValue(oDataBlock, "7Q")
                                oEventThread.Owner = ER.Table.DefaultOwner
                                oEventThread.SetFieldData("7L67K", oStimmzettelRow.FieldData("7Q67K", Nothing).ValueString)
                                oEventThread.SetFieldData("7L801", riTarget.Key)
                                oEventThread.SetFieldData("7L802", riTarget.Owner)
                                oEventThread.SetFieldData("7L800", riTarget.TableID)
                                oEventThread.Save(oDataBlock)
                            End If
                            Dim oNewRowData = oDataBlock.QueryRow(New clRowIdentifier(oStimmzettelRow.FieldData("7Q67K", Nothing).ValueString, EE.Table), False)
                            If oSettings IsNot Nothing AndAlso IsNotEmpty(oSettings.EventType) AndAlso oNewRowData.FieldData("7K804", Nothing).Empty Then
                                oNewRowData.SetFieldData("7K804", oSettings.EventSubject)
                            End If
                            If oNewRowData.FieldData("7K804", Nothing).Empty Then
                                oNewRowData.SetFieldData("7K804", oCase.Subject)
                            End If
                            If oSettings IsNot Nothing AndAlso IsNotEmpty(oSettings.EventType) AndAlso oNewRowData.FieldData("7K800", Nothing).Empty Then
                                oNewRowData.SetFieldData("7K800", oSettings.EventType)
                            End If
                            If oNewRowData.FieldData("7K800", Nothing).Empty Then
                                oNewRowData.SetFieldData("7K800", "DMS")
                            End If
                            If oNewRowData.FieldData("7K802", Nothing).Empty Then
                                oNewRowData.SetFieldData("7K802", riSource.Key)
                                oNewRowData.SetFieldData("7K803", riSource.Owner)
                                oNewRowData.SetFieldData("7K801", riSource.TableID)
                            End If
                            oNewRowData.Save(oDataBlock)
                        Else
                            ' Without central events, an archive entry for the target takes the
                            ' file as its primary file, and a link of type 2 connects the file to
                            ' that entry.
                            If Archive Is Nothing Then Archive = New clArchiveManager(oDataBlock, riTarget)
                            Archive.Init()
                            Archive.EventType = "DMS"

                            If oSettings IsNot Nothing AndAlso IsNotEmpty(oSettings.EventSubject) AndAlso IsEmpty(Archive.Subject) Then
                                Archive.Subject = oSettings.EventSubject
                            End If
                            If IsEmpty(Archive.Subject) Then Archive.Subject = oCase.Subject
                            Archive.Source = riSource
                            Archive.PrimaryFile = oFile
                            Archive.Archive()

                            Dim oSourceLink = New clLink(oDataBlock)
                            oSourceLink.TargetIdentifier = oFile.Identifier
                            oSourceLink.ConcernIdentifier = Archive.Identifier
                            oSourceLink.Typ = 2
                            oSourceLink.Save(oDataBlock)
                        End If
                    End If
                Else
                    ' With an existing archive, its primary file is added to the case; without
                    ' central events it first gets a new FI key and is marked as a row to add.
                    Dim oPrimaryFile = oArchive.PrimaryFile
                    If Not Settings.DBProps.UseCentralEvents.Value Then
                        oPrimaryFile.Key = FI.Table.GetCounterValue(oDataBlock)
                        oPrimaryFile.Row.Status = clRowData.enRowStatus.enPreparedForAdding
                    End If
                    oCase.AddFile(oPrimaryFile)
                End If
                Return Nothing
            End Function

            ''' <summary>
            ''' Opens the PDF through the archive storage and checks page nPage, counted from 1.
            ''' </summary>
            Public Function CheckIfPageIsEmpty(strPDFFilename As String, nPage As Integer) As Boolean
                Try
                    Using stream = clArchiveStorage.OpenArchiveFileStreamForReading(strPDFFilename, True)
                        Return CheckIfPageIsEmpty(stream, nPage)
                    End Using
                Catch ex As Exception
                    LogException("clDMSTools.CheckIfPageIsEmpty", ex)
                    ' retriev of page or file faild, so we can not say it is empy
                    Return True
                End Try
            End Function

            ''' <summary>
            ''' Page nPage, counted from 1, is empty when the PDF has fewer pages or when no barcode
            ''' is read from it. An exception while reading is ignored and ends with False, meaning
            ''' not empty. The extractor is disposed in Finally.
            ''' </summary>
            Public Function CheckIfPageIsEmpty(oPDFStream As Stream, nPage As Integer) As Boolean
                Dim oPdf = New clPdfImageExtractor(oPDFStream)
                Try
                    If nPage > oPdf.PageCount Then Return True

                    Using tmp = oPdf.GetBitmap(nPage - 1)
                        If ReadBarcodeFromPage(tmp).Count = 0 Then Return True
                    End Using
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                Finally
                    oPdf.Dispose()
                    oPdf = Nothing
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Returns True as soon as one page of the PDF yields no barcode; an exception while
            ''' reading ends with False.
            ''' </summary>
            Public Function ContainsEmptyPage(strPDF As String) As Boolean
                Dim lImages = clConventionScanner.LoadImagesFromPDF(strPDF, clPdfImageExtractor.DefaultScaleFactor)
                Try
                    For Each img In lImages
                        Using img
                            If 0 = ReadBarcodeFromPage(img).Count Then Return True
                        End Using
                    Next
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Page extractor for PDF files read through the archive storage; the document stays
            ''' open until Dispose.
            ''' </summary>
            Public Class clPdfPageExtractor
                Implements IFilePageExtractor

                Private ReadOnly mstrPdfFile As String
                Private moScannedPdf As Pdf
                Public Sub New(strPdfFile As String)
                    Me.mstrPdfFile = strPdfFile
                    moScannedPdf = New Pdf(strPdfFile, Function(strInputFileName As String) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True))
                End Sub

                Public Function PageCount() As Integer Implements IFilePageExtractor.PageCount
                    Return moScannedPdf.PageCount
                End Function

                ''' <summary>
                ''' Reorganises the scanned PDF with the list -1, 1, the same form
                ''' StimmzettelRuecklaeufer uses, which names page 1 only; nPageNumber is not used.
                ''' The result is appended to oPdf, and a new Pdf built from the combined bytes is
                ''' returned, so callers must continue with the returned object.
                ''' </summary>
                Public Function MovePageTo(nPageNumber As Integer, oPdf As Pdf) As Pdf Implements IFilePageExtractor.MovePageTo
                    moScannedPdf.ReorganizePages(New Integer() {-1, 1})

                    oPdf.AddPagesFromPdf(moScannedPdf.GetResultPdfBytes())

                    Return New Pdf(oPdf.GetResultPdfBytes())

                End Function

#Region "IDisposable Support"
                Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

                ' IDisposable
                Protected Overridable Sub Dispose(disposing As Boolean)
                    If Not Me.disposedValue Then
                        If disposing Then
                            moScannedPdf.Close()
                            moScannedPdf = Nothing
                        End If
                    End If
                    Me.disposedValue = True
                End Sub


                Public Sub Dispose() Implements IFilePageExtractor.Dispose
                    Dispose(True)
                    GC.SuppressFinalize(Me)
                End Sub
#End Region

            End Class
            ''' <summary>
            ''' Page extractor for TIFF, PNG and JPEG files, where each frame of the image counts as
            ''' a page.
            ''' </summary>
            Public Class clImagePageExtractor
                Implements IFilePageExtractor

                Private ReadOnly mstrImageFile As String
                Private moImage As Bitmap
                Public Sub New(strImageFile As String)
                    Me.mstrImageFile = strImageFile
                    ' Image.FromFile keeps the file locked until the image is disposed, so the
                    ' extractor must be disposed before the file can be moved.
                    moImage = DirectCast(Image.FromFile(strImageFile), Bitmap)
                End Sub

#Region "IDisposable Support"
                Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

                ' IDisposable
                Protected Overridable Sub Dispose(disposing As Boolean)
                    If Not Me.disposedValue Then
                        If disposing Then
                            moImage.Dispose()
                            moImage = Nothing
                        End If
                    End If
                    Me.disposedValue = True
                End Sub

                Public Sub Dispose() Implements IFilePageExtractor.Dispose
                    Dispose(True)
                    GC.SuppressFinalize(Me)
                End Sub
#End Region

                Public Function PageCount() As Integer Implements IFilePageExtractor.PageCount
                    Return Me.moImage.GetFrameCount(FrameDimension.Page)
                End Function

                ''' <summary>
                ''' Selects frame nPageNumber, counted from 1, and draws it stretched onto a new 210
                ''' x 297 mm page, ignoring the image's own proportions. That page is appended to
                ''' oPdf, and a new Pdf from the combined bytes is returned.
                ''' </summary>
                Public Function MovePageTo(nPageNumber As Integer, oPdf As Pdf) As Pdf Implements IFilePageExtractor.MovePageTo

                    moImage.SelectActiveFrame(FrameDimension.Page, nPageNumber - 1)
                    Dim newPageWidth = Pdf.MMtoPdf(210)
                    Dim newPageHeight = Pdf.MMtoPdf(297)
                    Dim mythisdocstream = New MemoryStream()
                    Dim pdfc As New NewPdf(mythisdocstream, New RectangleF(0, 0, newPageWidth, newPageHeight))
                    Dim p1 = pdfc.AddPage(1)
                    p1.DrawImage(moImage, 0, 0, newPageWidth, newPageHeight)
                    pdfc.Close()

                    oPdf.AddPagesFromPdf(mythisdocstream.ToArray())

                    Return New Pdf(oPdf.GetResultPdfBytes())
                End Function
            End Class

            ''' <summary>
            ''' Common shape of the page extractors: the page count, and appending one page, counted
            ''' from 1, to a PDF, returning the resulting document.
            ''' </summary>
            Public Interface IFilePageExtractor
                Inherits IDisposable
                Function PageCount() As Integer
                Function MovePageTo(nPageNumber As Integer, oPdf As Pdf) As Pdf
            End Interface
        End Class

        ''' <summary>
        ''' Mass action over scan jobs; RunnerFactory gives every runner the same DMSRunnerData
        ''' instance, so all runners share the duplicate list and the in-use registry.
        ''' </summary>
        Public Class clDMSMassAction
            Inherits clMassActionGeneric(Of clScanJob, clDMSMassActionRunner.DMSRunnerData)

            Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal oList As IEnumerable(Of clScanJob), oAdditionalInfos As clDMSMassActionRunner.DMSRunnerData, ByVal oSetIDs As clRowIdentifier())
                MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, False, 5, MaxThreads(), oSetIDs)
            End Sub

            Public Overrides Function RunnerFactory(lNumber As Integer, oSetIDs As clRowIdentifier()) As clMassActionRunner
                Return New clDMSMassActionRunner(Me, AdditionalInfos, lNumber, oSetIDs)
            End Function

            Public Class clDMSMassActionRunner
                Inherits clMassActionRunner

                Private moAddInfo As DMSRunnerData

                Public Sub New(ByVal oMassAction As clDMSMassAction, oAdditionalInfos As DMSRunnerData, ByVal lNumber As Integer, ByVal oSetIDs As clRowIdentifier())
                    MyBase.New(oMassAction, lNumber, False, oSetIDs)
                    moAddInfo = oAdditionalInfos
                End Sub

                ''' <summary>
                ''' Processes one scan job. A job without a target has its file size checked, its
                ''' barcodes read and resolved through CheckBarcode; a PDF whose pages resolve to
                ''' more than one target is split into new jobs instead. Files that are too large,
                ''' or have no barcode or no resolvable target, are put aside with a name prefix.
                ''' Jobs with a target go on to DoWork, and the final status is always reported in
                ''' Finally.
                ''' </summary>
                Public Overrides Function WorkItem(oJob As clScanJob) As Object
                    Try
                        oJob.Status = "Start Scan"
                        MassAction.FireItemStarted(oJob, _T("Start"))
                        Dim strError As String
                        If oJob.Result Is Nothing OrElse oJob.Result.TargetID Is Nothing Then
                            Try
                                Dim fi = clArchiveStorage.GetFileSize(FixPath(oJob.FullFileName))

                                ' The size limit is set in megabytes: 20 gives 20 * 1024 * 1024 =
                                ' 20,971,520 bytes. Larger files are renamed with the
                                ' "FileSizeTooLarge" prefix in the same directory.
                                If Settings.DBProps.UploadMaxRequestSizeWithDocuments.Value * 1024L * 1024L < fi Then
                                    oJob.Status = _T("Dateigröße zu groß")
                                    oJob.MoveFileToFolder("", "FileSizeTooLarge")
                                    Return Nothing
                                End If
                                Dim oResult = clDMSTools.ReadBarcodeFromFileHelper(MassAction.Progress, oJob, Settings.DBProps.DMSBarcodeScannerEnableMultipartDocs.Value)

                                mdGlobals.DataChangeEventMgr.eAgenturEvent(Datablock, clDataChangeEventMgr.enAction.enScanmanagerBarcodeScanned, New Object() {oJob, oResult})
                                ' Resolution only starts when the first page result holds at least
                                ' one key; otherwise Result stays Nothing and the file is put
                                ' aside as "NoBarcode" below.
                                If oResult IsNot Nothing AndAlso oResult.Length > 0 AndAlso oResult(0).Keys.Count > 0 Then
                                    Dim nFoundBarcodes = 0
                                    For Each o In oResult
                                        oJob.Result = o
                                        mdGlobals.DataChangeEventMgr.eAgenturEvent(Datablock, clDataChangeEventMgr.enAction.enScanmanagerBarcodeFound, New Object() {oJob, oJob.Result})

                                        ' For each page, the values are tried in order, and the
                                        ' first that resolves becomes that page's target. A
                                        ' resolved value already in Checklist throws; the handler
                                        ' below then sets the read-failure status and puts the
                                        ' file aside as "NoBarcode". Link records of table "C4"
                                        ' without a concern are accepted without entering the
                                        ' checklist.
                                        For Each kvpValue In o.Values
                                            Dim result = CheckBarcode(Datablock, kvpValue.Data)
                                            If result IsNot Nothing Then
                                                nFoundBarcodes += 1
                                                o.TargetID = result
                                                If result.TableID = "C4" Then
                                                    Dim ol = New clLink(Datablock, result)
                                                    If IsEmpty(ol.ConcernID) AndAlso IsEmpty(ol.ConcernTable) AndAlso IsEmpty(ol.ConcernOwner) Then Exit For
                                                End If
                                                If moAddInfo.Checklist.Contains(kvpValue.Data) Then
                                                    Throw New MimevelException("Fehler im Leseprozess, die gelesenen Dokumente enthalten Duplikate" & vbCrLf &
                                                                              "Code: """ & kvpValue.Data & """ Nummer: " & moAddInfo.Checklist.Count & " Datei: " & oJob.FullFileName)
                                                End If
                                                moAddInfo.Checklist.Add(kvpValue.Data)
                                                Exit For
                                            End If
                                        Next
                                    Next
                                    ' The job keeps the first page's result; when that has no
                                    ' target, the checks below put the file aside as "NoTarget".
                                    oJob.Result = oResult(0)
                                    ' Splitting: each page with a target starts a new part, and
                                    ' pages without one stay with the part before them. Pages 1 to
                                    ' 5 with targets on pages 1 and 4 give one file with pages 1
                                    ' to 3 and one with pages 4 and 5, named after the original
                                    ' with a two-digit counter.
                                    If nFoundBarcodes > 1 Then
                                        ' Mehr als ein Barcode je Dokument, dann Dokument aufsplitten.
                                        Dim oNewJobs As New List(Of clScanJob)
                                        Dim nON = 0
                                        Dim oCurrentResult = oResult(0)
                                        Dim aNumbers As New List(Of Integer)
                                        For nPN = 0 To oResult.GetUpperBound(0)
                                            aNumbers.Add(oResult(nPN).PageNumber)

                                            If nPN = oResult.GetUpperBound(0) OrElse oResult(nPN + 1).TargetID IsNot Nothing Then
                                                Dim pNewFileName = IO.Path.GetDirectoryName(FixPath(oJob.FullFileName)) & IO.Path.DirectorySeparatorChar &
                                                                  FixFilename(IO.Path.GetFileNameWithoutExtension(FixPath(oJob.FullFileName))) & "_" & Inc(nON).ToString("00") & IO.Path.GetExtension(FixPath(oJob.FullFileName))
                                                ' Each part is written next to the original file as
                                                ' a PDF of the listed page numbers.
                                                WriteBinaryFile(pNewFileName, Pdf.GetPartialPDF(FixPath(oJob.FullFileName), aNumbers.ToArray))

                                                ' New jobs already carry their target result, so
                                                ' WorkItem sends them straight to DoWork without
                                                ' reading barcodes again.
                                                If Not File.Exists(pNewFileName & "_SKIP") Then
                                                    Dim NewJob = New clScanJob(pNewFileName)
                                                    NewJob.Result = oCurrentResult
                                                    oNewJobs.Add(NewJob)
                                                    If nPN < oResult.GetUpperBound(0) Then
                                                        oCurrentResult = oResult(nPN + 1) 'Da beginnt ein neuer Barcode
                                                        aNumbers.Clear()
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' The parts are queued in the running mass action, and the
                                        ' original file goes to "processed" with the prefix
                                        ' "Multidoc".
                                        MassAction.AddItems(oNewJobs)
                                        oJob.Status = "Multipagedoc found, splitted docs: " & nON.ToString
                                        MassAction.FireItemFinished(oJob, "Docsplit", Nothing, oNewJobs)
                                        oJob.MoveFileToFolder("processed", "Multidoc")
                                        Return Nothing
                                    End If
                                    oJob.Status = "Barcodes found: " & oJob.Result.Count.ToString
                                End If

                            Catch ex As Exception
                                ' A file that cannot be read is put aside with the "NoBarcode"
                                ' prefix in the inbox directory.
                                oJob.Status = "File could not be read. " & ex.Message
                                oJob.MoveFileToFolder("", "NoBarcode")
                                Return Nothing
                            End Try
                        ElseIf CType(oJob.Result.TargetID, clRowIdentifier).TableID = "70" Then

                            ' A job arriving with a target in table "70" that is a returned voting
                            ' paper fires the barcode-found event and checks its values again
                            ' before DoWork.
                            Dim oTargetRow = Datablock.QueryRow(CType(oJob.Result.TargetID, clRowIdentifier), False)
                            If oTargetRow.TableID = "70" Then
                                If String.IsNullOrEmpty(oTargetRow.FieldData("70620", Nothing).ValueStringNullable) Then
                                    If oTargetRow.FieldData("70676", Nothing).ValueString = "DMS" Then
                                        If oTargetRow.FieldData("70809", Nothing).ValueString = "Rückläufer" Then
                                            mdGlobals.DataChangeEventMgr.eAgenturEvent(Datablock, clDataChangeEventMgr.enAction.enScanmanagerBarcodeFound, New Object() {oJob, oJob.Result})

                                            For Each kvpValue In oJob.Result.Values
                                                If CheckBarcode(Datablock, kvpValue.Data) IsNot Nothing Then
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If oJob.Result Is Nothing Then
                            oJob.Status = _T("Es wurde kein Barcode in der Datei gefunden")
                            oJob.MoveFileToFolder("", "NoBarcode")
                            Return Nothing
                        End If
                        If oJob.Result.TargetID Is Nothing Then
                            oJob.Status = _TF("Vom Barcode ""{0}"" referenziertes Ereignis nicht gefunden", oJob.Result.ToString())
                            oJob.MoveFileToFolder("", "NoTarget")
                            Return Nothing
                        End If
                        oJob.Status = "Barcode Code ok, Target: " & CType(oJob.Result.TargetID, clRowIdentifier).FullID
                        ' DoWork's message becomes the status; Nothing leaves the status set
                        ' above.
                        strError = oJob.DoWork(Datablock, moAddInfo)
                        If IsNotEmpty(strError) Then
                            oJob.Status = "Fehler: " & strError
                        End If
                        Return Nothing
                    Finally
                        MassAction.FireItemFinished(oJob, oJob.Status, Nothing, Nothing)

                        ' In a 32-bit process the runner waits while the working set exceeds
                        ' 1,000,000,000 bytes, checking once a second; after about 30 checks it
                        ' throws OutOfMemoryException.
                        If Not mdAutoUpdate.Isx64() Then
                            Dim nGCCount As Integer = 0
                            While Process.GetCurrentProcess().WorkingSet64 > 1000000000.0
                                GC.WaitForPendingFinalizers()
                                If Inc(nGCCount) > 30 Then
                                    Throw New OutOfMemoryException("Der Speicherverbrauch ist über 1GB und senkt sich nicht. Der Vorgang wird abgebrochen. Die bisher verarbeiteten Dokumente wurden korrekt abgeschlossen.")
                                End If
                                Thread.Sleep(1000)
                            End While

                        End If
                    End Try
                End Function

                ''' <summary>
                ''' State shared by all runners of one mass action. Checklist holds every barcode
                ''' value resolved so far, to catch duplicates. DocumentsInUse maps record IDs to
                ''' the name of the thread currently merging a voting paper for that record.
                ''' </summary>
                Public Class DMSRunnerData
                    Public Path As String
                    Public Checklist As New List(Of String)
                    Public DocumentsInUse As New ConcurrentDictionary(Of String, String)
                End Class
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Signature of the Preprocess row filters: one row of 24-bit pixel bytes, changed in place.
    ''' </summary>
    Public Delegate Sub PreprocessingFunction(rgbLine As Byte())
    ''' <summary>
    ''' Signature of the PDF page workers in ReadBarcodeFromFileHelper: each reads every N-th page
    ''' starting at nStartPage and adds the kept results to the shared list under its lock.
    ''' </summary>
    Private Delegate Sub Scanner(oProgress As clProgressCallback, oJob As clScanQueue.clScanJob, oPdf As clPdfImageExtractor, oResult As List(Of clBarCodeReader.clBarCodeResult), nStartPage As Integer)

End Class
