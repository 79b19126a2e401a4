' Builds PDF reports for the lines of the header record whose ID is in DataBlock field Q3000, then
' shows them to the user. PrintSingleReports runs MainQuery and lets the user pick products in a
' dialog. For each selected line it renders temporary PDFs through PrintTempReport for each
' matching row of the xtbl.RE table. It merges those into one temporary PDF per line, and then
' merges all temporary PDFs of the same product into an archived file attached to a new event.
' mDicProdPath and mrdRE are filled during the per-line loop and read in the final merge.
' ClearTemp removes each stage's intermediate files.
Imports eAgentur.Meldewesen, eAgentur.Net.Tools
Imports System.IO

Public Class clReportingExport
    ''' <summary>
    ''' Keys are temporary PDF paths and values are product names. CreateSubReports and
    ''' CreateAIFReportOrAIFMReport fill it. PrintSingleReports reads the distinct values to decide
    ''' which products get a final merged file, then clears it.
    ''' </summary>
    Private mDicProdPath As New Dictionary(Of String, String)
    Private DataBlock As clDataBlock
    Private Token As String
    ''' <summary>
    ''' Set for each matching row in the inner loop of PrintSingleReports. The create methods read
    ''' it to build file names. After the loop it still holds the last matched row, which names
    ''' every final file.
    ''' </summary>
    Private mrdRE As clRowData
    ''' <summary>
    ''' Only used when the debug flag in ClearTemp is set. It is chosen once per instance and stays
    ''' "temp" if the folder dialog is cancelled.
    ''' </summary>
    Private mstrTempFileDirectory As String

    Sub New(oDataBlock As clDataBlock, strToken As String)
        DataBlock = oDataBlock
        Me.Token = strToken
    End Sub


    ''' <summary>
    ''' Returns Nothing when the item selection is cancelled or the user aborts progress; in that
    ''' case no dialog is shown. An empty list still opens the dialog, which then only lists the
    ''' collected error messages.
    ''' </summary>
    Function PrintAndDisplayReports() As List(Of clFile)
        Dim dlg As New frmFileDialog()
        Dim colErrors As New List(Of String)
        Dim colFiles As List(Of clFile)
        ' The progress maximum of 1 is replaced inside PrintSingleReports by the number of query
        ' rows. The Using block disposes the progress window before the file dialog appears.
        Using oProgress As New clProgressCallback(1, mdForm.GetRunningMainForm)
            colFiles = PrintSingleReports(colErrors, oProgress)
        End Using
        If Not colFiles Is Nothing Then
            dlg.Add(colFiles)
            dlg.AddInvalidItems(colErrors)
            dlg.ShowDialog()
            Return colFiles
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Function for creating Reporting print from MK or ML table. Available just from XSD for now. 
    ''' Each Mk from datatable checks if exists ML relational table. In rare cases there is no ML relation.
    ''' If doesn't exists than cannot count ML count also counting MK in main query for each MK row it 
    ''' returns, but for counting MK just query is root of exact MK row by name and amount is same for
    ''' all MK rows (same amount for number of rows for MK table)
    ''' </summary>
    Function PrintSingleReports(Optional ByRef lstErrors As List(Of String) = Nothing, Optional oProgress As clProgressCallback = Nothing) As List(Of clFile)
        ' Works in two phases. First, each selected query row becomes one merged temporary PDF per
        ' matching row of the xtbl.RE table. Second, the temporary PDFs are grouped by product and
        ' merged again into archived files.
        Dim rdRE As clRowData
        Dim lstMergeAllFiles As New List(Of String)
        Dim lstMergePaths As New List(Of String)
        Dim lstExistingProducts As New List(Of String)
        Dim lstErrorFiles As New List(Of String)
        Dim lstMergeSingleFiles As New List(Of String)
        Dim lstPNG As New List(Of String)

        Dim lstFinalReports As New List(Of clFile)
        Dim dEngine As clDataEngine = DataBlock.DataEngine
        ' One row per line of the header given by Q3000. ML_Produkt is an empty string when no
        ' plan matches.
        Dim colMeldungsKopfID As System.Data.DataTable = dEngine.GetDataTableFromQuery(MainQuery, True, {DBLayer.NewParameter("MeldungsKopfID", DataBlock("Q3000").ValueString)})
        Dim colMKs As List(Of clRowData) = Nothing
        Dim dlgSelect As New frmCustomFormDialog(DataBlock, "Reporting_ItemSelection", _T("Meldung - Auswahl"))
        Dim dictMKs As New Dictionary(Of String, Object)
        ' After Save, the dialog's selection is read back from the "Results" key and cast to
        ' clRowData(). A missing key or a different type throws at that cast.
        dictMKs.AddOrSet("TableID", "21")
        If dlgSelect.ShowAndFill(DataBlock.GetRow(xtbl.MK.Table), True, dictMKs, mdForm.GetRunningMainForm) = DialogResult.OK Then
            dlgSelect.Save()
        Else
            ' Cancelling the selection returns Nothing, which PrintAndDisplayReports treats as
            ' "show nothing".
            Return Nothing
        End If
        colMKs = DirectCast(dictMKs("Results"), clRowData()).ToList

        If Not oProgress Is Nothing Then
            oProgress.ProgressMax = colMeldungsKopfID.Rows.Count
        End If
        For Each drMK As DataRow In colMeldungsKopfID.Rows
            ' Rows whose ML_Produkt matches no selected row key are skipped. The progress is still
            ' advanced so the bar can reach its maximum.
            If Not colMKs Is Nothing AndAlso Not colMKs.Any(Function(rdPR) rdPR.Key = mdTypes.MakeText(drMK("ML_Produkt"))) Then
                If Not oProgress Is Nothing Then oProgress.IncrementQuick()
                Continue For
            End If
            Dim sqlREQuery As New clSQLQueryNew(xtbl.RE.Table, enSqlFlags.None)
            ' Only rows whose field 90005 has the bit 134217728 set are read. The query is built
            ' and run again for each outer row.
            sqlREQuery.Where.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 134217728, True))
            For Each rdRE In sqlREQuery.GetRowDataList(DataBlock)
                ' Compares the text before the first underscore of field 90001 with Token,
                ' ignoring case. For example, "CRS_Jahr" matches the Token "crs". A name without
                ' an underscore is compared whole.
                If Not Token.EqualsCI(rdRE.FieldData("90001").ValueString.Split("_")(0)) Then
                    Continue For
                End If
                ' Must be set before the create methods run, because they build their file names
                ' from it.
                mrdRE = rdRE
                Select Case Token
                    Case "InvV"
                        ' For InvV, CreateSubReports already covers all lines of the same product.
                        ' Later rows with an already seen product therefore continue the inner
                        ' loop without producing files. The list is empty at that point, because
                        ' the previous iteration cleared it.
                        If lstExistingProducts.Contains(mdTypes.MakeText(drMK("ML_Produkt"))) Then
                            Continue For
                        Else
                            lstExistingProducts.Add(mdTypes.MakeText(drMK("ML_Produkt")))
                            TryAddSubReports(lstMergeSingleFiles, drMK)
                        End If
                    Case "AIFMD"
                        ' Produces two reports for the line, one with the AIFM report and one with
                        ' the AIF report. A report that is not found yields Nothing, which the
                        ' RemoveAll below discards.
                        lstMergeSingleFiles.Add(CreateAIFReportOrAIFMReport(drMK, "AIFMD_Meldung_AIFM", "AIFM"))
                        lstMergeSingleFiles.Add(CreateAIFReportOrAIFMReport(drMK, "AIFMD_Meldung_AIF", "AIF"))
                    Case Else
                        ' If the sub-report fails, TryAddSubReports deletes the first page as
                        ' well, so nothing is merged for this row.
                        lstMergeSingleFiles.Add(CreateFirstPage(drMK))
                        TryAddSubReports(lstMergeSingleFiles, drMK)
                End Select
                ' Drops the Nothing or empty paths returned by failed prints, so MergePdfFiles
                ' only opens files that were written.
                lstMergeSingleFiles.RemoveAll(Function(strPath) IsEmpty(strPath))
                If lstMergeSingleFiles.Count > 0 Then
                    ' Merged as a temporary file, so no event is created. On a real filesystem the
                    ' result is named Temp_<product>_<hash>.pdf. Phase two reads the product back
                    ' from that name.
                    lstMergeAllFiles.Add(
                        FixPath(
                        MergePdfFiles(lstMergeSingleFiles.ToArray, String.Format("{0}_{1}_{2}.pdf", GetFileNameSingleReport(mrdRE), mdTypes.MakeText(drMK("ML_Produkt")), mdTypes.MakeText(drMK("ML_ID"))), mdTypes.MakeText(drMK("ML_Produkt")), True).File))
                End If

                ' Deletes this row's single PDFs. It returns the same list instance emptied, so
                ' the next row starts clean.
                lstMergeSingleFiles = ClearTemp(lstMergeSingleFiles)
            Next
            If Not oProgress Is Nothing Then
                oProgress.IncrementQuick()
                ' On abort, the merged temporary files gathered so far are deleted before
                ' returning Nothing.
                If oProgress.UserTerminated Then
                    ClearTemp(lstMergeAllFiles)
                    Return Nothing
                End If
            End If
        Next
        ' Distinct keeps each merged temporary path once. Every path is later deleted by
        ' ClearTemp.
        lstErrorFiles.AddRange(lstMergeAllFiles.Distinct)
        If Not lstPNG Is Nothing AndAlso Not mDicProdPath Is Nothing Then
            mdTracer.Trace("clReportingExport.PrintSingleReports", _TF("lstValues: ", String.Join("; ", lstPNG)), "")
            mdTracer.Trace("clReportingExport.PrintSingleReports", _TF("mDicProdPath.Keys: {0}", String.Join("; ", mDicProdPath.Keys)), "")
            mdTracer.Trace("clReportingExport.PrintSingleReports", _TF("mDicProdPath.Values: {0}", String.Join("; ", mDicProdPath.Values)), "")
        End If
        ' Several paths can map to the same product, so lstPNG records which product values were
        ' already handled. Each product is merged only once.
        For Each kvp As KeyValuePair(Of String, String) In mDicProdPath
            If Not lstPNG.Contains(kvp.Value) Then
                lstPNG.Add(kvp.Value)
                lstMergePaths.Clear()
                For Each strFile As String In lstErrorFiles
                    For Each kvpInner As KeyValuePair(Of String, String) In mDicProdPath
                        ' Extracts the text between the first and the last underscore of the file
                        ' name. For example, "Temp_FondsA_12345.pdf" has IndexOf 4 and LastIndexOf
                        ' 11, so Substring(5, 6) gives "FondsA". Because both the first and the
                        ' last underscore are used, a product such as "Fonds_A" is also returned
                        ' whole.
                        If Path.GetFileName(strFile).Substring(Path.GetFileName(strFile).IndexOf("_"c) + 1, Path.GetFileName(strFile).LastIndexOf("_"c) - Path.GetFileName(strFile).IndexOf("_"c) - 1).Equals(kvp.Value) Then
                            If kvpInner.Value = kvp.Value Then
                                ' The inner loop can hit the same file once per entry of that
                                ' product. The Contains check keeps each file in the merge list
                                ' only once.
                                If Not lstMergePaths.Contains(strFile) Then
                                    lstMergePaths.Add(strFile)
                                    mdTracer.Trace("clReportingExport.PrintSingleReports", "Adding File to lstMerge: " & strFile, "")
                                End If
                            End If
                        End If
                    Next
                Next
                Dim oFile As clFile = Nothing
                If lstMergePaths.Count > 0 Then
                    'Single file merge
                    If IsEmpty(mrdRE.FieldData("90807").ValueString) OrElse mrdRE.FieldData("90807").ValueString = mrdRE.FieldData("90001").ValueString Then
                        oFile = MergePdfFiles(lstMergePaths.ToArray, String.Format("{0}_{1}", GetFileNameSingleReport(mrdRE), kvp.Value), kvp.Value, False)
                    Else
                        oFile = MergePdfFiles(lstMergePaths.ToArray, GetFileNameSingleReport(mrdRE, kvp.Value), kvp.Value, False)
                    End If
                End If
                mdTracer.Trace("clReportingExport.PrintSingleReports", _TF("oFile is Nothing: {0}, lstErrors Is Nothing: {1}, lstErrors.Count: {2}", mdTypes.MakeText(oFile Is Nothing), mdTypes.MakeText(lstErrors Is Nothing), If(lstErrors Is Nothing, 0, lstErrors.Count)))
                ' A missing result becomes a user message only when the caller passed an error
                ' list. Otherwise the value of oFile is added to the results as it is.
                If oFile Is Nothing AndAlso Not lstErrors Is Nothing Then
                    lstErrors.Add(_TF("Für das Produkt {0} konnte keine Datei erstellt werden.", kvp.Value))
                Else
                    lstFinalReports.Add(oFile)
                End If

            End If

        Next
        ' Clearing the shared dictionary lets a second call on the same instance start empty. The
        ' per-line merged temporary files are deleted only after the final files are written.
        mDicProdPath.Clear()
        ClearTemp(lstErrorFiles)
        If Not oProgress Is Nothing Then
            ' One more step after the per-row steps marks the final merge stage.
            oProgress.IncrementQuick()
        End If
        Return lstFinalReports
    End Function

    ''' <summary>
    ''' When the sub-report cannot be created, every path already collected for the row is deleted
    ''' and the list is cleared. This prevents a partial set, such as a lone first page, from being
    ''' merged. The result is True only when a path was added.
    ''' </summary>
    Private Function TryAddSubReports(ByRef lstPaths As List(Of String), oDr As DataRow) As Boolean
        Dim strPath1 As String = CreateSubReports(oDr)
        If strPath1 Is Nothing Then
            ClearTemp(lstPaths)
            Return False
        End If
        lstPaths.Add(strPath1)
        Return True
    End Function


    ''' <summary>
    ''' Default name: today as yyyyMMdd, then the Token, the word "Bericht", and the values of Q3800
    ''' and Q362A, joined by underscores. The other branch runs the report for rdRE with PL_Produkt
    ''' as a fill value. It then resolves the placeholders of the 90807 template. strProduct is
    ''' Nothing when called without a product.
    ''' </summary>
    Private Function GetFileNameSingleReport(rdRE As clRowData, Optional strProduct As String = Nothing) As String
        If IsEmpty(rdRE.FieldData("90807").ValueString) OrElse rdRE.FieldData("90807").ValueString = rdRE.FieldData("90001").ValueString Then
            Return DateTime.Now.ToString("yyyyMMdd") & "_" & Token & "_Bericht_" & DataBlock("Q3800").ValueString & "_" & DataBlock("Q362A").ValueString
        Else
            Dim oJob As New clPrintJob(DataBlock, rdRE.Identifier)
            oJob.AdditionalFillValues.AddOrSet("PL_Produkt", strProduct)

            Dim rrpt As New clDataReport(DataBlock, rdRE, oJob, Nothing, False, Nothing)
            rrpt.RunReport()
            Return rrpt.FillPlaceholders(rdRE.FieldData("90807").ValueString)
        End If

    End Function

    Private Function MainQuery() As String
        Return "SELECT MK_ID, ML_ID, ML_Produkt= (/*ML_Produkt*/ (SELECT IsNull((AIFM_PL_Planungen.PL_Produkt), '') FROM AIFM_PL_Planungen WITH (NOLOCK)  WHERE ML_PlanID = PL_ID AND ML_Owner = PL_Owner ))  
   , countMK = (SELECT TOP 1 COUNT(mksub.MK_ID) 
               FROM AIFM_MK_MeldungsKopf mksub 
               INNER JOIN AIFM_ML_Meldungen ON ML_MeldungsKopfID = mksub.MK_ID AND ML_Owner = mksub.MK_Owner 
               INNER JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner 
               INNER JOIN Agentur_PR_Produkte ON PR_Produktname = PL_Produkt AND PR_Produktname = PL_Produkt 
               WHERE mksub.MK_ID = AIFM_MK_MeldungsKopf.MK_ID 
               GROUP BY mksub.MK_ID 
               ) 
   , countML = (SELECT TOP 1 COUNT(mlsub.ML_ID) 
               FROM AIFM_MK_MeldungsKopf
               INNER JOIN AIFM_ML_Meldungen mlsub ON ML_MeldungsKopfID = MK_ID AND ML_Owner = MK_Owner 
               LEFT JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner 
               LEFT JOIN Agentur_PR_Produkte ON PR_Produktname = PL_Produkt AND PR_Produktname = PL_Produkt 
               WHERE mlsub.ML_ID = AIFM_ML_Meldungen.ML_ID 
               GROUP BY mlsub.ML_ID 
               ) 
FROM AIFM_MK_MeldungsKopf 
INNER JOIN AIFM_ML_Meldungen ON ML_MeldungsKopfID = MK_ID AND ML_Owner = MK_Owner 
LEFT JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner 
LEFT JOIN Agentur_PR_Produkte ON PR_Produktname = PL_Produkt AND PR_Produktname = PL_Produkt 
WHERE AIFM_MK_MeldungsKopf.MK_ID = @MeldungsKopfID
GROUP BY MK_ID, ML_ID, ML_PlanID, ML_Owner"
    End Function


    ''' <summary>
    ''' The path is "&lt;temp folder&gt;&lt;default name&gt;_&lt;strType&gt;_&lt;product&gt;.pdf".
    ''' It is registered in mDicProdPath only when the named report exists. The report is then
    ''' printed with the line's ML_ID as recipient.
    ''' </summary>
    Private Function CreateAIFReportOrAIFMReport(oDr As DataRow, reportName As String, strType As String) As String
        Dim strAIFMProductPath As String = String.Format("{0}{1}_{2}_{3}.pdf", System.IO.Path.GetTempPath, GetFileNameSingleReport(mrdRE), strType, mdTypes.MakeText(oDr("ML_Produkt")))

        Dim oIdent As clRowIdentifier = mdReport.GetReportIdentifierFromName(DataBlock, reportName)
        DataBlock.QueryRow(oIdent)
        If Not oIdent Is Nothing Then
            mDicProdPath.AddOrSet(strAIFMProductPath, mdTypes.MakeText(oDr("ML_Produkt")))
            Dim oJob As New clPrintJob(DataBlock, oIdent)
            oJob.Recipient = New clRowIdentifier(mdTypes.MakeText(oDr("ML_ID")), xtbl.ML.Table)
            Return PrintTempReport(oJob, strAIFMProductPath)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers the path in mDicProdPath before the report lookup, so the product is known to
    ''' phase two even if printing fails. The "Einzelmeldungen" sub-report is preferred and the "FI"
    ''' one is the fallback.
    ''' </summary>
    Private Function CreateSubReports(oDr As DataRow) As String
        Dim strProduct As String = mdTypes.MakeText(oDr("ML_Produkt"))
        Dim strMLID As String = mdTypes.MakeText(oDr("ML_ID"))
        Dim strProductPath As String = String.Format("{0}{1}_{2}_{3}.pdf", System.IO.Path.GetTempPath, GetFileNameSingleReport(mrdRE), strProduct, strMLID)
        mDicProdPath.AddOrSet(strProductPath, strProduct)
        Dim oIdent As clRowIdentifier = Coalesce(mdReport.GetReportIdentifierFromName(DataBlock, Token & "_Meldung_Unterbericht_Einzelmeldungen"), mdReport.GetReportIdentifierFromName(DataBlock, Token & "_Meldung_Unterbericht_FI"))

        Dim drSubReport As clRowData = DataBlock.QueryRow(oIdent)

        If Not oIdent Is Nothing Then
            Dim oJob As New clPrintJob(DataBlock, oIdent)
            oJob.Recipient = New clRowIdentifier(strMLID, xtbl.ML.Table)

            Dim oSubReportInfo As New clActiveReport(DataBlock, drSubReport, oJob, Nothing, True, New mdReport.ReportParameterCache())
            ' If the report's field 90004 does not mention Q0000, the report's own SQL is run
            ' again with an extra ML_ID filter. The result is handed to the job as
            ' ExternalDataSource. Otherwise the report is printed with its normal data source.
            If Not drSubReport.FieldData("90004").ValueString.Contains("Q0000") Then
                'via sql query alter data source
                Dim qSub As New clSQLSplit(oSubReportInfo.CurrentSqlQuery)
                ' For InvV, every line key of this header with the same product is gathered, so
                ' one sub-report covers the whole product. Keys are quoted with single quotes
                ' doubled, so O'Neil becomes 'O''Neil'. If none are found, the filter falls back
                ' to this line's ML_ID.
                If Token = "InvV" Then
                    Dim strMLIDList As String
                    Dim sqlQueryMV As New clSQLQueryNew(xtbl.ML.Table)
                    sqlQueryMV.From.AddTable(xtbl.MK.Table, JOIN_TYPE.INNER_JOIN)
                    sqlQueryMV.Where.AddSimplePart("Q3000", oDr("MK_ID"))
                    sqlQueryMV.Where.AddSimplePart("Q0500", oDr("ML_Produkt"))
                    strMLIDList = String.Join(", ", sqlQueryMV.GetRowDataList(DataBlock).Select(Function(rdML) String.Format("'{0}'", Replace(rdML.Key, "'", "''"))))
                    If IsNotEmpty(strMLIDList) Then
                        qSub.AppendSQLWhere(String.Format(" ML_ID IN ({0})", strMLIDList))
                    Else
                        qSub.AppendSQLWhere(String.Format(" ML_ID = '{0}'", Replace(strMLID, "'", "''")))
                    End If
                Else
                    qSub.AppendSQLWhere(String.Format(" ML_ID = '{0}'", Replace(strMLID, "'", "''")))
                End If
                mdTracer.Trace("clReportingExport.CreateSubReports", qSub.SQLOutputString)
                ' Uses the configured report query timeout instead of the default one.
                oJob.ExternalDataSource = DataBlock.GetDataEngine.GetDataTableFromQuery(qSub.SQLOutputString, True, Nothing, mdGlobals.Settings.DBProps.ReportQueryTimeOut.Value)

                ' An empty data source returns Nothing. This makes TryAddSubReports discard the
                ' row's other files.
                If DirectCast(oJob.ExternalDataSource, DataTable).Rows.Count = 0 Then
                    Return Nothing
                End If
            End If

            Return PrintTempReport(oJob, FixPath(strProductPath))

        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Always uses the same first-page report. If it is missing, the user can download it. Only a
    ''' ShowInfo result of 1000 starts the download, and any other answer returns Nothing.
    ''' </summary>
    Private Function CreateFirstPage(oDr As DataRow) As String
        'print temp
        Dim strReport As String = "BZST_Meldungen_Einzelmeldungen_Auflistung"
        Dim oIdent As clRowIdentifier = mdReport.GetReportIdentifierFromName(DataBlock, strReport)
        If oIdent Is Nothing Then
            mdTracer.Trace("clReportingExport.CreateFirstPage", mdGlobals._TF("Report {0} Is Nothing", strReport))
            If ShowInfo(mdForm.GetRunningMainForm, _T("Bericht anzeigen"), _TF("Der Bericht ""{0}"" wurde nicht gefunden, möchten Sie den Bericht herunterladen?", strReport), Nothing, Nothing, {_T("Ja"), _T("Nein")}) = 1000 Then
                oIdent = frmNewReport.DownloadReport(DataBlock, strReport)
                If oIdent Is Nothing Then
                    ShowError(_TF("Der Bericht konnte nicht erstellt werden. Es wurde kein Bericht ""{0}"" gefunden." & vbNewLine & "Sie können diesen Bericht ""{0}"" im Dialog ""neuen Bericht erstellen"" mit dem Reiter ""mimevel Vorlagen"" herunterladen.", strReport))
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If
        Dim drFirstPage As clRowData = DataBlock.QueryRow(oIdent)

        Try
            Dim job As New clPrintJob(DataBlock, drFirstPage.Identifier)
            job.Recipient = New clRowIdentifier(mdTypes.MakeText(oDr("ML_ID")), xtbl.ML.Table)
            ' Sets the report title shown on the first page per Token. An unlisted Token such as
            ' "XYZ" gets "XYZ-Meldung".
            Select Case Token
                Case "CRS"
                    job.AdditionalData.Add("Meldungsname", "Common Reporting Standard")
                Case "FATCA"
                    job.AdditionalData.Add("Meldungsname", "Foreign Account Tax Compliance Act")
                Case "FSAK"
                    job.AdditionalData.Add("Meldungsname", "Freistellungsaufträge Kontrollverfahren")
                Case "AWS"
                    job.AdditionalData.Add("Meldungsname", "Außenwirtschaftsstatistik")
                Case "InvV"
                    job.AdditionalData.Add("Meldungsname", "Statistik über Investmentvermögen")
                Case "AUSWI", "AWZEL"
                    job.AdditionalData.Add("Meldungsname", "Zahlungsbilanzstatistik")
                Case Else
                    job.AdditionalData.Add("Meldungsname", Token & "-Meldung")
            End Select
            ' The temporary name is built from the DataRow's hash code, so rows of one query
            ' usually get different files.
            Dim strPath As String = FixPath(System.IO.Path.GetTempPath & "Temp_" & oDr.GetHashCode & ".pdf")
            Return PrintTempReport(job, strPath)
        Catch ex As Exception
            ShowError(_TF("Ein Fehler im Bericht {0} ist aufgetreten", drFirstPage.FieldData("90001").ValueString))
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Sets the job to export a PDF to strPath without displaying it, then loads the report. A
    ''' non-empty error string is only traced and yields Nothing. Otherwise the report is printed
    ''' and the export path is returned for the merge lists.
    ''' </summary>
    Private Function PrintTempReport(oJob As clPrintJob, strPath As String) As String
        mdTracer.Trace("clReportingExport.PrintTempReport", _TF("Printing Report {0}", strPath))
        oJob.ExportFileName = strPath
        oJob.Output = "Datei: PDF Export"
        oJob.ShowFile = False
        Dim strError As String = oJob.LoadAndRunReport(ConsoleOnly)
        If IsNotEmpty(strError) Then
            mdTracer.Trace("Fehler beim Drucken" & vbNewLine & strError)
            Return Nothing
        Else
            oJob.PrintReport(ConsoleOnly)
            Return oJob.ExportFileName
        End If
    End Function

    ''' <summary>
    ''' Normally deletes each existing file and ignores IO errors per file. When the debug flag is
    ''' set, the files are copied instead to a folder chosen once with a save dialog, and they stay
    ''' in place. In both cases the same list is returned emptied.
    ''' </summary>
    Private Function ClearTemp(colFiles As List(Of String)) As List(Of String)
        If mdTools.IsDebugFlagTrue("ENABLE_127626_STORE_TEMPORARY_REPORTING_FILES") Then
            ' skip RE reporting temp files cleanup, to inspect result
            If mdTools.IsEmpty(mstrTempFileDirectory) Then
                mstrTempFileDirectory = "temp"
                Dim dlg As New SaveFileDialog
                If dlg.ShowDialog(mdForm.GetRunningMainForm) = DialogResult.OK Then
                    mstrTempFileDirectory = IO.Path.GetDirectoryName(dlg.FileName)
                End If
            End If
            If mdTools.CheckPath(mstrTempFileDirectory) Then
                For Each strPath As String In colFiles
                    Try
                        If System.IO.File.Exists(strPath) Then
                            clArchiveStorage.Copy(strPath, mstrTempFileDirectory & System.IO.Path.DirectorySeparatorChar & New clFileName(strPath).FileName & ".pdf")
                        End If
                    Catch iex As IO.IOException
                        SilentlyIgnoreException(iex)
                    End Try
                Next
            End If
            colFiles.Clear()
            Return colFiles
        End If

        For Each strPath As String In colFiles
            Try
                If IO.File.Exists(strPath) Then
                    IO.File.Delete(strPath)
                End If
            Catch iex As IO.IOException
                SilentlyIgnoreException(iex)
            End Try
        Next
        colFiles.Clear()
        Return colFiles
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty array. With bTemp False, a new event with an archived clFile is
    ''' created on the current row of the xtbl.MK table. It is saved after writing. With bTemp True,
    ''' an unsaved clFile is used, written to strOutputPath or, on a real filesystem, to
    ''' Temp_&lt;product&gt;_&lt;hash&gt;.pdf. Any exception ends the merge without being rethrown,
    ''' and oFile is still returned.
    ''' </summary>
    Function MergePdfFiles(colFiles As String(), strOutputPath As String, strProduct As String, bTemp As Boolean, Optional oProgress As clProgressCallback = Nothing) As clFile
        If colFiles.Length > 0 Then
            Dim i As Integer = 0
            Dim oFile As clFile
            Dim oEV As clEventReference = Nothing

            If Not bTemp Then
                mdTracer.Trace("clReportingExport.MergePdfFiles", "Creating non-temporary file")
                oEV = clEventReference.CreateNewEventReferenceWithEvent(DataBlock, DataBlock.GetRow(xtbl.MK.Table))
                With oEV.Event
                    .Event = "Bericht"
                    .Subject = "Einzelbericht " & strProduct
                    .DateBegin = DateTime.Now
                    oFile = .AddNewFile
                    oFile.DMSType = "Dokument"
                    oFile.FileType = "pdf"
                    oFile.Designation = strOutputPath
                    oFile.File = FixPath(oFile.GetResultingArchive(oFile.Designation & "." & oFile.FileType))
                End With
                mdTracer.Trace("clReportingExport.MergePdfFiles", _TF("Creating non-temporary file with designation {0}, FileType {1}, File {2}, Key {3}", oFile.Designation, oFile.FileType, oFile.File, oFile.Key))
            Else
                mdTracer.Trace("clReportingExport.MergePdfFiles", "Creating temporary file")
                oFile = New clFile(DataBlock)
                If Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                    oFile.File = strOutputPath
                Else
                    oFile.File = System.IO.Path.GetTempPath & "Temp_" & strProduct & "_" & oFile.GetHashCode & ".pdf"
                End If
            End If
            Dim fs As System.IO.Stream = Nothing
            Try
                mdTracer.Trace("clReportingExport.MergePdfFiles", "Creating new document")
                Dim inputStream As System.IO.Stream = clArchiveStorage.OpenArchiveFileStreamForReading(colFiles(i))
                Dim reader As New iTextSharp.text.pdf.PdfReader(inputStream, True)
                Dim nPageCount As Integer = reader.NumberOfPages
                ' The first page of the first file sets the initial page size. The margins are 18
                ' points on each side.
                Dim pdfDocument As iTextSharp.text.Document = New iTextSharp.text.Document(reader.GetPageSizeWithRotation(1), 18.0F, 18.0F, 18.0F, 18.0F)

                'customizing merge
                Dim writer As iTextSharp.text.pdf.PdfWriter

                Dim tmp As New mdTools.clTemporaryFile("pdf")
                ' A local target is written directly. A non-local target on a real filesystem is
                ' first written to tmp and copied later. Other storage gets an archive write
                ' stream that is committed at the end.
                If clArchiveStorage.IsLocalFilesystem(oFile.File) Then
                    fs = New FileStream(oFile.File, FileMode.OpenOrCreate)
                ElseIf clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                    fs = New IO.FileStream(tmp.Path, FileMode.OpenOrCreate)
                Else
                    fs = clArchiveStorage.OpenArchiveFileStreamForWriting(strOutputPath)
                End If

                'Writer in committen archiveFile (muss irgendwo anbinden)
                writer = iTextSharp.text.pdf.PdfWriter.GetInstance(pdfDocument, fs)

                mdTracer.Trace("clReportingExport.MergePdfFiles", "Opening new document")
                pdfDocument.Open()
                Dim cb As iTextSharp.text.pdf.PdfContentByte = writer.DirectContent
                ' The reader for file 0 is already open when the loop starts. Each pass copies all
                ' pages of the current file and then opens the next one.
                While i < colFiles.Length
                    Dim j As Integer = 0
                    mdTracer.Trace("clReportingExport.MergePdfFiles", _TF("Document creation parameters nCount {0}, colFiles.Length {1}, nInnerCount {2}, nPageCount {3}", i, colFiles.Length, j, nPageCount))
                    While j < nPageCount
                        Dim iPageNum As Integer
                        j += 1
                        iPageNum = j
                        ' The page size must be set before NewPage, so that each output page takes
                        ' the size of its source page.
                        pdfDocument.SetPageSize(reader.GetPageSizeWithRotation(j))
                        pdfDocument.NewPage()
                        'Insert to Destination on the first page
                        Dim pagePDF As iTextSharp.text.pdf.PdfImportedPage = writer.GetImportedPage(reader, iPageNum)

                        ' Pages rotated by 90 are placed with a rotation matrix shifted by the
                        ' page height. Pages rotated by 270 use the opposite matrix with the fixed
                        ' offsets shown. All other pages are copied unchanged.
                        Select Case reader.GetPageRotation(iPageNum)
                            Case 90
                                cb.AddTemplate(pagePDF, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(iPageNum).Height) 'Für senkrechtes Dokumente
                            Case 270
                                cb.AddTemplate(pagePDF, 0, 1, -1, 0, reader.GetPageSizeWithRotation(iPageNum).Width + 60, -30) 'Für senkrechtes Dokumente
                            Case Else
                                cb.AddTemplate(pagePDF, 1, 0, 0, 1, 0, 0)
                        End Select
                    End While
                    i += 1
                    ' The next reader is opened only while files remain. The previous input stream
                    ' is closed first.
                    If i < colFiles.Length Then
                        Dim strFilePath As String = colFiles(i)
                        If inputStream IsNot Nothing Then inputStream.Close()
                        inputStream = clArchiveStorage.OpenArchiveFileStreamForReading(strFilePath)
                        reader = New iTextSharp.text.pdf.PdfReader(inputStream, True)
                        nPageCount = reader.NumberOfPages
                    End If
                    If oProgress IsNot Nothing Then
                        oProgress.IncrementQuick()
                    End If
                End While

                mdTracer.Trace("clReportingExport.MergePdfFiles", "Closing new document")
                ' The document must be closed before the writer, so the PDF is complete before it
                ' is copied or committed.
                pdfDocument.Close()

                'close
                If Not writer Is Nothing Then writer.Close()
                reader.Close()
                If inputStream IsNot Nothing Then inputStream.Close()

                ' Moves the finished content to its final place when it was not written there
                ' directly.
                If Not clArchiveStorage.IsLocalFilesystem(oFile.File) Then
                    If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                        clArchiveStorage.Copy(tmp.Path, oFile.File)
                    Else
                        clArchiveStorage.Commit(fs, strOutputPath)
                    End If
                End If

            Catch exFinal As Exception
                SilentlyIgnoreException(exFinal)
            Finally
                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch exCloseStream As Exception
                    SilentlyIgnoreException(exCloseStream)
                End Try
            End Try
            mdTracer.Trace("clReportingExport.MergePdfFiles", "Saving File")
            ' Only the non-temporary branch created an event. It is saved after the file has been
            ' written.
            If Not oEV Is Nothing Then
                oEV.SaveAll(DataBlock)
            End If
            Return oFile
        End If
        Return Nothing
    End Function

End Class
