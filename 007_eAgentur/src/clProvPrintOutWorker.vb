''' <summary>
''' Runs a mass print of one report for the carers in a pay list and writes each printed document's
''' receipt number and status back into that list. GetPrintJob builds the single-report template
''' that RunPrintOut consumes. GetReportList supplies the reports that can be chosen for a company.
''' RunPrintOut attaches a per-item handler to the progress callback only while the print action
''' runs. That handler gathers errors into a clRunPrintOutResult.
''' </summary>
Public Class clProvPrintOutWorker

    ''' <summary>
    ''' Category under which the accounting filter values "Currency" and "Transaction" are looked up
    ''' in a job's report parameter cache.
    ''' </summary>
    Friend Const AccountingFilterCategory As String = "AccountingFilter"
    Friend Const AccountingFilterTransaction As String = "Transaction"
    Friend Const AccountingFilterCurrency As String = "Currency"

    Public Shared Function RunPrintOut(DataBlock As clDataBlock, oPayList As clCarerSumList, oCalcTerm As clCalcTerms, oCompany As clCompany, oProgress As clProgressCallback, oPrintTemplate As clPrintReportMassActionRunner.PrintReportRunnerData, oPrintList As List(Of clRowIdentifier)) As clRunPrintOutResult

        ' A missing template, or one without reports, returns Nothing rather than an empty result,
        ' so callers must check for Nothing. Only the first report is inspected below.
        If oPrintTemplate Is Nothing OrElse oPrintTemplate.Reports.Length = 0 Then Return Nothing
        oProgress.Reset(1)
        oProgress.Start()

        Dim oResult As New clRunPrintOutResult
        Dim oReport As New clReportData(DataBlock, oPrintTemplate.Reports(0).GetReportID)
        ' If the report lacks the mass-print bit, the bit is OR'ed in and saved to the stored
        ' report before printing, so the change persists beyond this run.
        If Not mdTools.CheckBit(oReport.Category, mdReport.enReportCategory.enRC_AllowMassPrint) Then
            oReport.Category = oReport.Category Or mdReport.enReportCategory.enRC_AllowMassPrint
            oReport.Save()
        End If
        ' Called once per finished item. Items whose identifier is not in the pay list are
        ' ignored. If data is present but is not a non-empty job list, the early Return also skips
        ' the status and error update for that carer.
        Dim oDoneHander As New clProgressCallback.ItemFinishedEventHandler(
        Sub(oID As Object, strMessage As String, oError As Exception, oData As Object)
            Dim oRowID As clRowIdentifier = CType(oID, clRowIdentifier)
            Dim oCarerSum As clCarerSum = oPayList.GetItem(oRowID)
            If oCarerSum IsNot Nothing Then
                If oData IsNot Nothing Then
                    Dim oJobs As List(Of clPrintJob) = TryCast(oData, List(Of clPrintJob))
                    If oJobs Is Nothing OrElse oJobs.Count = 0 Then Return
                    Dim oJob As clPrintJob = oJobs(0)
                    If oJob IsNot Nothing Then
                        Dim strDocNo As String = Nothing
                        ' The document number is passed on only for jobs printed with a receipt
                        ' number. Otherwise SetReceiptNo receives Nothing.
                        If oJob.WithBelegNo Then strDocNo = oJob.Documentnumber

                        ' If there is no parameter cache or it lacks the keys, the transaction
                        ' stays Nothing and the currency stays empty.
                        Dim intTransaction As Integer?
                        Dim strCurrency As String = String.Empty
                        If oJob.ReportData IsNot Nothing Then
                            If oJob.ReportData.ParameterCache IsNot Nothing Then
                                If oJob.ReportData.ParameterCache.ContainsKey("Currency", AccountingFilterCategory) Then
                                    strCurrency = mdTypes.MakeText(oJob.ReportData.ParameterCache.Item("Currency", AccountingFilterCategory))
                                End If
                                If oJob.ReportData.ParameterCache.ContainsKey("Transaction", AccountingFilterCategory) Then
                                    intTransaction = mdTypes.MakeIntNullable(oJob.ReportData.ParameterCache.Item("Transaction", AccountingFilterCategory))
                                End If
                            End If

                            oCarerSum.SetReceiptNo(DataBlock, strDocNo, oCalcTerm, oRowID, oCompany, oJob, intTransaction, strCurrency)
                        End If
                    End If
                End If

                ' Each failure increments Errors and appends a numbered block to Error. For
                ' example, the second failure adds "#2", the carer key and the exception message.
                If oError Is Nothing Then
                    oCarerSum.Status = strMessage
                Else
                    oCarerSum.Status = _T("Fehler beim Druck: ") & oError.ToString
                    oResult.Errors += 1
                    oResult.Error &= vbNewLine & "#" & oResult.Errors & "    " & _T("Betreuer: ") & oRowID.Key & vbNewLine & oError.Message & vbNewLine
                End If
            End If
        End Sub)
        ' The handler is attached only around Start and removed afterwards, so later use of the
        ' same progress object does not update this pay list.
        AddHandler oProgress.ItemFinished, oDoneHander
        Dim oPrintAction As New clPrintReportMassAction(DataBlock, oProgress, oPrintList, oPrintTemplate, {oCompany.Identifier}) With {.ThrowErrors = False}
        oPrintAction.Start()
        RemoveHandler oProgress.ItemFinished, oDoneHander

        oProgress.Done(True)

        Return oResult

    End Function

    ''' <summary>
    ''' Selects reports flagged for print output or input whose field 97800 is false, sorted by
    ''' field 90001. Field 90828 may hold a comma-separated list of company keys that restricts
    ''' which companies see a report.
    ''' </summary>
    Public Shared Function GetReportList(DataBlock As clDataBlock, oCompany As clRowIdentifier) As List(Of clRowData)

        Dim oSQLQuery As New clSQLQueryNew(enSqlFlags.None)
        oSQLQuery.From.Table = xtbl.RE.Table
        oSQLQuery.From.AddTable(xtbl.RG.Table, JOIN_TYPE.INNER_JOIN)
        oSQLQuery.Fields.Add(FieldMap("90000"))
        oSQLQuery.Fields.Add(FieldMap("90001"))
        oSQLQuery.Fields.Add(FieldMap("90828"))

        Dim oOrFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        oOrFilter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), enReportCategory.enRC_PrintOutput, True))
        oOrFilter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), enReportCategory.enRC_PrintInput, True))
        oSQLQuery.Where.Parts.Add(oOrFilter)
        oSQLQuery.Where.AddSimplePart(FieldMap("97800"), False)

        oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap("90001"), True))


        Dim oResult As New List(Of clRowData)
        For Each oRow As clRowData In oSQLQuery.GetRowDataList(DataBlock)
            Dim strList As String = MakeText(oRow.FieldData(FieldMap("90828"))).ToLower.Replace(" ", "")
            ' Keys are compared lowercase with spaces removed. An empty list admits every company.
            ' For example, "Ab, CD" becomes {"ab","cd"} and matches key "c d".
            If Not IsNotEmpty(strList) OrElse IsOneOf(oCompany.Key.ToLower.Replace(" ", ""), strList.Split(",")) Then
                oResult.Add(oRow)
            End If
        Next

        Return oResult

    End Function

    ''' <summary>
    ''' Builds a one-report template. Archiving, receipt numbering and upload are enabled only for a
    ''' real receipt print. A deferred date is used only when upload is also requested.
    ''' </summary>
    Public Shared Function GetPrintJob(
                               bIsRealReceiptPrint As Boolean,
                               strReportID As String,
                               strPrinter As String,
                               strPrintJobSuffix As String,
                               nOnlyPrintXPages? As Integer,
                               bUploadReceipts As Boolean,
                               dDeferredUpload As Date?,
                               bOpenFiles As Boolean,
                               bOpenMasterFile As Boolean) As clPrintReportMassActionRunner.PrintReportRunnerData

        Dim oDocSingle As New clPrintReportMassActionRunner.PrintReportRunnerSingle
        oDocSingle.ReportID = strReportID
        oDocSingle.Printer = strPrinter
        oDocSingle.Suffix = strPrintJobSuffix
        ' When no page limit is given, FirstPages keeps its default.
        If nOnlyPrintXPages IsNot Nothing Then
            oDocSingle.FirstPages = nOnlyPrintXPages.Value
        End If
        oDocSingle.ShowFile = bOpenFiles


        Dim bIsDeferredUpload As Boolean = False
        If bIsRealReceiptPrint Then
            oDocSingle.Archive = True
            oDocSingle.WithBelegNo = True

            If bUploadReceipts Then
                oDocSingle.UploadFile = True
                If dDeferredUpload IsNot Nothing Then
                    oDocSingle.UploadDate = dDeferredUpload.Value
                    bIsDeferredUpload = True
                End If
            End If
        End If

        Dim oJob As New clPrintReportMassActionRunner.PrintReportRunnerData(New clPrintJobSource(enPrintJobSource.Prov, oDocSingle.ReportID))
        oJob.Reports = {oDocSingle}

        ' PublishDate is set only for a deferred upload and mirrors that upload date.
        If bIsDeferredUpload Then
            oJob.PublishDate = oDocSingle.UploadDate
        End If

        oJob.OpenMasterFile = bOpenMasterFile

        Return oJob

    End Function

    ''' <summary>
    ''' Holds the error count and the accumulated error text that RunPrintOut fills through its item
    ''' handler.
    ''' </summary>
    Public Class clRunPrintOutResult
        Public Property [Error] As String = ""
        Public Property Errors As Integer
    End Class


End Class
