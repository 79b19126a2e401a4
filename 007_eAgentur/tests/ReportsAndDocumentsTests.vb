' Covers creating, printing, spooling and reprinting reports. Each test fills a scratch table with
' names and saves a report row whose SQL reads that table. Section reports also get a Detail text
' box bound to column "name", and Word reports get a template file with a merge field. Tests print
' through clPrintJob to PDF and read the text back with Docnet. The letter tests share the
' provider settings in Settings.DBProps and call ClearInstance after changing them, so the next
' use of the spooler picks up the new provider.
Imports Npgsql

Public Class ReportsAndDocumentsTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>Records (one name each) in a table of their own, for the queries of the reports below.</summary>
    Private Sub CreateRecords(strTable As String, ParamArray arrNames() As String)
        Dim oExec = moDataBlock.ExecLayer
        ' CREATE IF NOT EXISTS followed by DELETE leaves exactly the given names even when the
        ' table is left over from an earlier run. With no names, the table stays empty, which
        ' ReportWithoutRecordsIsNotPrinted relies on.
        oExec.Execute($"CREATE TABLE IF NOT EXISTS {strTable} (name VARCHAR(50))", True)
        oExec.Execute($"DELETE FROM {strTable}", True)
        For Each strName In arrNames
            ' Each name is bound as a parameter rather than written into the SQL text.
            oExec.ExecuteWithParameters($"INSERT INTO {strTable} (name) VALUES (@name)", {New NpgsqlParameter("name", strName)})
        Next
    End Sub

    ''' <summary>A new report row as the dialog "neuen Bericht erstellen" saves it.</summary>
    Private Function AddReport(strName As String, lType As mdReport.enReportType, strSQL As String, Optional strTemplate As String = "") As clRowData
        Dim oReport As New clRowData(xtbl.RE.Table)
        oReport.SetFieldData("90801", lType, False)
        oReport.SetFieldData("90001", strName, False)
        oReport.SetFieldData("90003", strSQL, False)
        oReport.SetFieldData("90002", strTemplate, False)
        ' The report is saved the way the new-report dialog saves it, so PrintReport can later
        ' find it by name.
        frmNewReport.ImportForeignReport(moDataBlock, oReport)
        Return oReport
    End Function

    ''' <summary>A section report listing column "name" in its Detail section, saved as the designer saves it.</summary>
    Private Function AddNameListReport(strName As String, strSQL As String) As clRowData
        Dim oRow = AddReport(strName, mdReport.enReportType.enRT_ActiveReports, strSQL)
        ' The layout is built on the report row freshly queried from the database, with its own
        ' print job.
        Dim oLayout As New clActiveReport(moDataBlock, moDataBlock.QueryRow(oRow.Identifier, True), New clPrintJob(moDataBlock, oRow.Identifier), Nothing, True, Nothing)
        ' The box is bound to "name", so each record prints its name once. Width 4 and height 0.3
        ' are in the section report's units, inches.
        oLayout.SectionReport.Sections("Detail").Controls.Add(New GrapeCity.ActiveReports.SectionReportModel.TextBox With {.Name = "txtName", .DataField = "name", .Width = 4, .Height = 0.3})
        ' Saving writes the layout back to the report row that the print jobs load.
        oLayout.Save()
        Return oRow
    End Function

    Private Shared Function PdfText(strFile As String) As String
        ' Only text is read, so the smallest page dimensions suffice. The pages are joined by line
        ' feeds in page order.
        Using oReader = Docnet.Core.DocLib.Instance.GetDocReader(File.ReadAllBytes(strFile), New Docnet.Core.Models.PageDimensions(1, 1))
            Return String.Join(vbLf, Enumerable.Range(0, oReader.GetPageCount()).Select(Function(i) oReader.GetPageReader(i).GetText()))
        End Using
    End Function

    <Fact>
    Public Sub ReportOverTwoRecordsIsExportedToPdfWithBoth()
        CreateRecords("test_report_names", "Alma Berger", "Bruno Weiss")
        AddNameListReport("Namensliste", "SELECT name FROM test_report_names ORDER BY name")

        ' bShowFile:=False keeps the PDF from being opened; the test reads it through
        ' ExportFileName.
        Dim oJob = clPrintJob.PrintReport(moDataBlock, "Namensliste", clPrintJob.PDFExport, oRecipient:=Nothing, bShowFile:=False)

        Dim strText = PdfText(oJob.ExportFileName)
        Assert.Contains("Alma Berger", strText)
        Assert.Contains("Bruno Weiss", strText)
    End Sub

    <Fact>
    Public Sub WordTemplateFieldsAreFilledFromTheRecord()
        CreateRecords("test_word_names", "Carla Neumann")
        Dim strTemplate = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_anschreiben.docx")
        Dim oTemplate As New clWordFileHandler(clTextControl.TextControlFactory(True))
        oTemplate.FileOpen("")
        oTemplate.TextControl.Selection.Text = "Guten Tag "
        ' The field is labelled "Name des Kunden" and bound to column "name". The asserts check
        ' that the printout shows the value instead of the label.
        oTemplate.AddField("Name des Kunden", "name")
        oTemplate.FileSave(strTemplate)
        AddReport("Anschreiben", mdReport.enReportType.enRT_Word, "SELECT name FROM test_word_names", strTemplate)

        Dim oJob = clPrintJob.PrintReport(moDataBlock, "Anschreiben", clPrintJob.PDFExport, oRecipient:=Nothing, bShowFile:=False)

        Dim strText = PdfText(oJob.ExportFileName)
        Assert.Contains("Guten Tag Carla Neumann", strText)
        Assert.DoesNotContain("Name des Kunden", strText)
    End Sub

    <Fact>
    Public Sub LetterIsSpooledAndMarkedDone()
        CreateRecords("test_letter_names", "Dora Klein")
        AddNameListReport("Brief", "SELECT name FROM test_letter_names")
        Dim strPdf = clPrintJob.PrintReport(moDataBlock, "Brief", clPrintJob.PDFExport, oRecipient:=Nothing, bShowFile:=False).ExportFileName
        Dim strFolder = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_briefe")
        If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        Directory.CreateDirectory(strFolder)
        ' The letter provider that hands each spooled PDF to a folder.
        Settings.DBProps.EBriefProvider = clEBriefBase.cstrExportPdfsToFolder
        Settings.DBProps.EBriefProviderAccount = strFolder
        ' ClearInstance is called before Spooler is next used, so the provider set just above
        ' takes effect.
        clEBriefBase.ClearInstance()

        ' As clPrintJob spools a letter for "Drucker: Briefversand".
        Dim oSpooled = clEBriefBase.Spooler.AddPdf(moDataBlock, "Brief-1", strPdf, Nothing, "<PrintJob/>", Nothing, "Post", "", "", 0, Nothing)

        ' Spooling to the folder completes the entry right away, with status 900.
        Assert.Equal("900 - Abgeschlossen", New clSpool(moDataBlock, oSpooled.Identifier).JobStatus)
        ' Exactly one PDF must land in the folder, and it must contain the record's name.
        Assert.Contains("Dora Klein", PdfText(Directory.GetFiles(strFolder, "*.pdf").Single()))
    End Sub
    <Fact>
    Public Sub SpooledLetterIsPrintedFromHistoryAndMarkedDone()
        CreateRecords("test_history_names", "Fritz Lang")
        AddNameListReport("Nachdruck", "SELECT name FROM test_history_names")
        Dim strPdf = clPrintJob.PrintReport(moDataBlock, "Nachdruck", clPrintJob.PDFExport, oRecipient:=Nothing, bShowFile:=False).ExportFileName
        ' A bare address with only key, owner and status is enough to serve as the spooled
        ' letter's recipient.
        Dim oAddress As New clRowData(xtbl.AD.Table) With {.Key = xtbl.AD.Table.GetCounterValue(moDataBlock), .Owner = xtbl.AD.Table.DefaultOwner(), .Status = clRowData.enRowStatus.enPreparedForAdding}
        oAddress.Save(moDataBlock, Nothing, Nothing)
        Dim oSpooled = clEBriefBase.Spooler.AddPdf(moDataBlock, "Nachdruck-1", strPdf, New clAddress(moDataBlock, oAddress.Identifier), "<PrintJob/>", Nothing, "Post", "", "", 0, Nothing)

        ' The print history prints the selected spool entries and marks them done.
        clPrintSpoolerDocumentsMassAction.Process(moDataBlock, New clProgressCallback(1), {oSpooled.Identifier}, clPrintJob.PDFExport, False, "")

        ' Printing from the history sets status 902, not the 900 of direct folder export.
        Assert.Equal("902 collected finished", New clSpool(moDataBlock, oSpooled.Identifier).JobStatus)
    End Sub

    <Fact>
    Public Sub PrintJobIsRefusedForUnknownReportOrArchiveWithoutSuffix()
        AddNameListReport("Beleg", "SELECT 'x' AS name")
        ' An unknown report name is refused with an exception before any printing starts.
        Assert.Throws(Of mimevel.common.Exceptions.MimevelException)(Function() clPrintJob.PreparePrintJob(moDataBlock, "Kein solcher Bericht", clPrintJob.PDFExport))
        ' A document number needs a unique suffix, so that archived copies don't overwrite each other.
        Assert.Throws(Of mimevel.common.Exceptions.MimevelException)(Function() clPrintJob.PreparePrintJob(moDataBlock, "Beleg", clPrintJob.PDFExport, bArchive:=True, bWithBelegNr:=True, strSuffix:=""))
    End Sub

    <Fact>
    Public Sub ReportWithoutRecordsIsNotPrinted()
        CreateRecords("test_empty_names")
        AddNameListReport("Leere Liste", "SELECT name FROM test_empty_names")
        Dim oJob = clPrintJob.PreparePrintJob(moDataBlock, "Leere Liste", clPrintJob.PDFExport)
        ' An empty result makes LoadAndRunReport return a message rather than throw.
        Assert.Contains("liefert keine Daten", oJob.LoadAndRunReport(False))
    End Sub

    <Fact>
    Public Sub LetterWithoutArchivingIsRefused()
        CreateRecords("test_unarchived_names", "Emil Roth")
        AddNameListReport("Brief ohne Archiv", "SELECT name FROM test_unarchived_names")
        ' The error surfaces wrapped, so ThrowsAny accepts any outer type and only the inner
        ' exception's type is checked.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() clPrintJob.PrintReport(moDataBlock, "Brief ohne Archiv", clPrintJob.EBriefVersandDruck, oRecipient:=Nothing, bShowFile:=False))
        Assert.IsType(Of clEBriefException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub ExportSuffixFollowsReportTypeBeforeFormat()
        ' In each of these four cases the report type decides the suffix: MetaReport with DOC
        ' gives pdf, SimpleRtfOrDocx with PDF gives rtf, Query with XLS gives csv, and
        ' ActiveReports with CSV gives xls.
        Assert.Equal("pdf", clPrintJob.GetExportSuffix(mdReport.enExportFormat.DOC, mdReport.enReportType.enRT_MetaReport))
        Assert.Equal("rtf", clPrintJob.GetExportSuffix(mdReport.enExportFormat.PDF, mdReport.enReportType.enRT_SimpleRtfOrDocx))
        Assert.Equal("csv", clPrintJob.GetExportSuffix(mdReport.enExportFormat.XLS, mdReport.enReportType.enRT_Query))
        Assert.Equal("xls", clPrintJob.GetExportSuffix(mdReport.enExportFormat.CSV, mdReport.enReportType.enRT_ActiveReports))
    End Sub

    <Fact>
    Public Sub LetterExportFolderFromXmlSettingsWithoutBatchPrefix()
        Dim strFolder = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_briefe_ohne_stapel")
        If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        Directory.CreateDirectory(strFolder)
        Dim strPdf = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_rechnung.pdf")
        File.WriteAllText(strPdf, "%PDF-1.4")
        Settings.DBProps.EBriefProvider = clEBriefBase.cstrExportPdfsToFolder
        ' The XML form sets the folder through ExportPath and turns off the batch prefix through
        ' ExportBatchID.
        Settings.DBProps.EBriefProviderAccount = New XElement("ExportAsPDFConfig", New XElement("ExportPath", strFolder), New XElement("ExportBatchID", False)).ToString()
        clEBriefBase.ClearInstance()

        clEBriefBase.Spooler.AddPdf(moDataBlock, "Rechnung-1", strPdf, Nothing, "<PrintJob/>", Nothing, "Post", "", "", 0, Nothing)

        ' The folder must hold exactly one file, named like the source PDF with no prefix.
        Assert.Equal({Path.GetFileName(strPdf)}, Directory.GetFiles(strFolder).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub
    ''' <summary>An address of type 0 (Einzelperson) for usage 0, below strParent where one is given.</summary>
    Private Function AddAddress(strParent As String, bLocked As Boolean) As clRowData
        ' Key, owner and status are set before saving, as for the address in
        ' SpooledLetterIsPrintedFromHistoryAndMarkedDone.
        Dim oAddress As New clRowData(xtbl.AD.Table) With {.Key = xtbl.AD.Table.GetCounterValue(moDataBlock), .Owner = xtbl.AD.Table.DefaultOwner(), .Status = clRowData.enRowStatus.enPreparedForAdding}
        oAddress.SetFieldData("B06B0", strParent, False)
        oAddress.SetFieldData("B0891", 0, False)
        oAddress.SetFieldData("B0893", 1, False)
        oAddress.SetFieldData("B0889", bLocked, False)
        oAddress.Save(moDataBlock, Nothing, Nothing)
        Return oAddress
    End Function

    <Fact>
    Public Sub ReportForRecipientAddressListsItsUnlockedDistributionAddresses()
        CreateRecords("test_recipient_names", "Gerda Sommer")
        AddNameListReport("Adressbrief", "SELECT name FROM test_recipient_names")
        ' One top-level recipient, one unlocked address below it, and one locked address below it.
        Dim oRecipient = AddAddress(Nothing, False)
        Dim oCopy = AddAddress(oRecipient.Key, False)
        AddAddress(oRecipient.Key, True)

        ' Passing the recipient's identifier makes the job gather letter recipients; the locked
        ' child must be missing from the Verteiler entries.
        Dim oJob = clPrintJob.PrintReport(moDataBlock, "Adressbrief", clPrintJob.PDFExport, oRecipient:=oRecipient.Identifier, bShowFile:=False)

        Assert.Contains("Gerda Sommer", PdfText(oJob.ExportFileName))
        ' The distribution list holds the recipient and each unlocked address below it that serves the report's usage.
        Assert.Equal({oRecipient.Key, oCopy.Key}, oJob.ResultLetterRecipientsList.Where(Function(x) x.RecipientType = clPrintJob.enLetterRecipientType.Verteiler).Select(Function(x) x.RecipientAddress.Key).OrderBy(Function(k) k).ToArray())
    End Sub
End Class
