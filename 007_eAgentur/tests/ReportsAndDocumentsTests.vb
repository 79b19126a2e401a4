Imports Npgsql

Public Class ReportsAndDocumentsTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>Two records in a table of their own, for the queries of the reports below.</summary>
    Private Sub CreateRecords(strTable As String, ParamArray arrNames() As String)
        Dim oExec = moDataBlock.ExecLayer
        oExec.Execute($"CREATE TABLE IF NOT EXISTS {strTable} (name VARCHAR(50))", True)
        oExec.Execute($"DELETE FROM {strTable}", True)
        For Each strName In arrNames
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
        frmNewReport.ImportForeignReport(moDataBlock, oReport)
        Return oReport
    End Function

    ''' <summary>A section report listing column "name" in its Detail section, saved as the designer saves it.</summary>
    Private Function AddNameListReport(strName As String, strSQL As String) As clRowData
        Dim oRow = AddReport(strName, mdReport.enReportType.enRT_ActiveReports, strSQL)
        Dim oLayout As New clActiveReport(moDataBlock, moDataBlock.QueryRow(oRow.Identifier, True), New clPrintJob(moDataBlock, oRow.Identifier), Nothing, True, Nothing)
        oLayout.SectionReport.Sections("Detail").Controls.Add(New GrapeCity.ActiveReports.SectionReportModel.TextBox With {.Name = "txtName", .DataField = "name", .Width = 4, .Height = 0.3})
        oLayout.Save()
        Return oRow
    End Function

    Private Shared Function PdfText(strFile As String) As String
        Using oReader = Docnet.Core.DocLib.Instance.GetDocReader(File.ReadAllBytes(strFile), New Docnet.Core.Models.PageDimensions(1, 1))
            Return String.Join(vbLf, Enumerable.Range(0, oReader.GetPageCount()).Select(Function(i) oReader.GetPageReader(i).GetText()))
        End Using
    End Function

    <Fact>
    Public Sub ReportOverTwoRecordsIsExportedToPdfWithBoth()
        CreateRecords("test_report_names", "Alma Berger", "Bruno Weiss")
        AddNameListReport("Namensliste", "SELECT name FROM test_report_names ORDER BY name")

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
        clEBriefBase.ClearInstance()

        ' As clPrintJob spools a letter for "Drucker: Briefversand".
        Dim oSpooled = clEBriefBase.Spooler.AddPdf(moDataBlock, "Brief-1", strPdf, Nothing, "<PrintJob/>", Nothing, "Post", "", "", 0, Nothing)

        Assert.Equal("900 - Abgeschlossen", New clSpool(moDataBlock, oSpooled.Identifier).JobStatus)
        Assert.Contains("Dora Klein", PdfText(Directory.GetFiles(strFolder, "*.pdf").Single()))
    End Sub
End Class
