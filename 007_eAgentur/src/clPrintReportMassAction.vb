' Starts mass printing of reports for a list of records and collects the outcome. The shared
' PrintReport overloads narrow down step by step: a DataTable and report ID strings become row
' identifiers, default options are filled in, and the last overload builds one
' PrintReportRunnerData holding a PrintReportRunnerSingle per report before it constructs the mass
' action and calls Start. Start prints batch-capable reports directly and leaves the rest to the
' base class runners, which RunnerFactory creates and which all share the same AdditionalInfos.
' Finished items arrive through ItemFinished, which gathers PDF paths so that Start can afterwards
' merge them into a master file or trigger an upload.
Imports eAgentur.clPrintReportMassActionRunner

''' <summary>
''' Massenbearbeitung der Berichte drucken
''' </summary>
Public Class clPrintReportMassAction
    Inherits clMassAction(Of clPrintReportMassActionRunner.PrintReportRunnerData)

    ''' <summary>
    ''' Target records as passed to the constructor; Start needs them again only for the eService
    ''' upload, where one shared print job is uploaded for all of them.
    ''' </summary>
    Private oTargetsRowIdentifierList As IEnumerable(Of clRowIdentifier)

    Sub New(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal oList As IEnumerable(Of clRowIdentifier), ByVal oAdditionalInfos As clPrintReportMassActionRunner.PrintReportRunnerData, ByVal oSetIDs As clRowIdentifier())
        ' The thread count comes from the MassActionPrintThreads setting, so several runners can
        ' work at once; oSetIDs is passed through unchanged to the base class.
        MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, False, 10, mdGlobals.Settings.DBProps.MassActionPrintThreads.Value, oSetIDs)
        oTargetsRowIdentifierList = oList
    End Sub

    Public Overrides Function RunnerFactory(lNumber As Integer, oSetIDs As clRowIdentifier()) As clMassActionRunner
        ' Every runner gets the same AdditionalInfos instance, so data the runners fill in is
        ' shared across threads; see the lock in ItemFinished.
        Return New clPrintReportMassActionRunner(Me, Me.AdditionalInfos, lNumber, oSetIDs)
    End Function


    ''' <summary>
    ''' Single-report form: wraps the ID in a one-element array and passes Nothing as the export
    ''' directory.
    ''' </summary>
    Public Shared Sub PrintReport(ByVal oDataBlock As clDataBlock,
                                  ByVal oProgress As clProgressCallback,
                                  ByVal oList As DataTable,
                                  ByVal strTableID As String,
                                  ByVal strReportID As String,
                                  ByVal strPrinter As String,
                                  ByVal bArchive As Boolean,
                                  ByVal strSuffix As String,
                                  Optional ByVal IdenticalForAllRecipient As Boolean = False,
                                  Optional ByVal massActionPrintSource As clPrintJobSource = Nothing,
                                  Optional ByVal oPrePostScript As mdBaseScripts.BaseMassActionPrePostScript = Nothing,
                                  Optional ParameterCache As mdReport.ReportParameterCache = Nothing)
        PrintReport(oDataBlock, oProgress, oList, strTableID, {strReportID}, strPrinter, bArchive, strSuffix, Nothing, IdenticalForAllRecipient, massActionPrintSource, oPrePostScript, ParameterCache)
    End Sub

    Public Shared Sub PrintReport(oDataBlock As clDataBlock,
                                  oProgress As clProgressCallback,
                                  oList As DataTable,
                                  strTableID As String,
                                  arrReportIDs As IEnumerable(Of String),
                                  strPrinter As String,
                                  bArchive As Boolean,
                                  strSuffix As String,
                                  strExportToDir As String,
                                  IdenticalForAllRecipient As Boolean,
                                  massActionPrintSource As clPrintJobSource,
                                  Optional oPrePostScript As mdBaseScripts.BaseMassActionPrePostScript = Nothing,
                                  Optional ParameterCache As mdReport.ReportParameterCache = Nothing)

        ' Groups the table's rows by table map entry; the loop looks for the entry whose TableID
        ' matches strTableID, and that entry's objects become the target list.
        Dim oLookupObjects As New clPossibleObjectsList(oDataBlock, oList)
        Dim oLookupMap As mdFieldmap.TableMap.Entry = Nothing
        For Each oLookupMap In oLookupObjects.Keys
            If oLookupMap.TableID = strTableID Then
                Exit For
            End If
        Next
        Dim oReportIDs As New List(Of clRowIdentifier)
        ' Report IDs are resolved against table map "90" with its default owner. Null or empty IDs
        ' are dropped, so an all-empty input yields no reports and Start later returns without
        ' printing.
        For Each strReportId In arrReportIDs
            If Not String.IsNullOrEmpty(strReportId) Then
                oReportIDs.Add(New clRowIdentifier(strReportId, oDataBlock.TableMap("90").DefaultOwner(), oDataBlock.TableMap("90")))
            End If
        Next

        ' This path never opens single files or the master file and has no recipient source.
        PrintReport(oDataBlock, oProgress, oLookupObjects.GetObjects(oLookupMap).Values, oReportIDs, strPrinter, bArchive, strSuffix, strExportToDir, False, False, Nothing, IdenticalForAllRecipient:=IdenticalForAllRecipient, massActionPrintSource:=massActionPrintSource, oPrePostScript:=oPrePostScript, ParameterCache:=ParameterCache)
    End Sub


    Public Shared Sub PrintReport(ByVal oDataBlock As clDataBlock,
                                  ByVal oProgress As clProgressCallback,
                                  ByVal oList As IEnumerable(Of clRowIdentifier),
                                  ByVal oReportIDs As IEnumerable(Of clRowIdentifier),
                                  ByVal strPrinter As String,
                                  ByVal bArchive As Boolean,
                                  ByVal strSuffix As String,
                                  ByVal strExportToDir As String,
                                  ByVal bOpenFiles As Boolean,
                                  ByVal bOpenMasterFile As Boolean,
                                  ByVal RecipientSource As clRowIdentifier,
                                  ByVal IdenticalForAllRecipient As Boolean,
                                  ByVal massActionPrintSource As clPrintJobSource,
                                  Optional ByVal oPrePostScript As mdBaseScripts.BaseMassActionPrePostScript = Nothing,
                                  Optional ParameterCache As mdReport.ReportParameterCache = Nothing,
                                  Optional ByVal dPublishDate As Date? = Nothing,
                                  Optional ByVal strLetterReason As String = Nothing
                                  )
        ' Same as the full overload, with master file splitting fixed to NoSplit.
        PrintReport(oDataBlock, oProgress, oList, oReportIDs, strPrinter, bArchive, strSuffix, strExportToDir, bOpenFiles, bOpenMasterFile, enSplitMasterfile.NoSplit, RecipientSource, IdenticalForAllRecipient, massActionPrintSource, oPrePostScript, ParameterCache, dPublishDate, strLetterReason)
    End Sub

    Public Shared Sub PrintReport(ByVal oDataBlock As clDataBlock,
                                  ByVal oProgress As clProgressCallback,
                                  ByVal oList As IEnumerable(Of clRowIdentifier),
                                  ByVal oReportIDs As IEnumerable(Of clRowIdentifier),
                                  ByVal strPrinter As String,
                                  ByVal bArchive As Boolean,
                                  ByVal strSuffix As String,
                                  ByVal strExportToDir As String,
                                  ByVal bOpenFiles As Boolean,
                                  ByVal bOpenMasterFile As Boolean,
                                  ByVal oSplitMasterFileOption As clPrintReportMassActionRunner.enSplitMasterfile,
                                  ByVal RecipientSource As clRowIdentifier,
                                  ByVal IdenticalForAllRecipient As Boolean,
                                  ByVal massActionPrintSource As clPrintJobSource,
                                  Optional ByVal oPrePostScript As mdBaseScripts.BaseMassActionPrePostScript = Nothing,
                                  Optional ParameterCache As mdReport.ReportParameterCache = Nothing,
                                  Optional ByVal dPublishDate As Date? = Nothing,
                                  Optional ByVal strLetterReason As String = Nothing
                                  )
        ' All per-run options travel in this one object, which becomes AdditionalInfos of the mass
        ' action and of each runner.
        Dim oAdditionalInfos As New PrintReportRunnerData(massActionPrintSource)
        oAdditionalInfos.PublishDate = dPublishDate
        oAdditionalInfos.LetterReason = strLetterReason

        Dim oReports As New List(Of PrintReportRunnerSingle)
        For Each [oR] In oReportIDs

            ' Each report gets its own PrintReportRunnerSingle, but the printer, archive flag,
            ' suffix, export directory and recipient source are the same for all of them.
            Dim oPrintReportRunnerSingle = New PrintReportRunnerSingle
            oPrintReportRunnerSingle.ReportID = [oR].Key
            oPrintReportRunnerSingle.Printer = strPrinter
            oPrintReportRunnerSingle.Archive = bArchive
            oPrintReportRunnerSingle.Suffix = strSuffix
            oPrintReportRunnerSingle.ExportToDir = strExportToDir
            oPrintReportRunnerSingle.ShowFile = bOpenFiles
            oPrintReportRunnerSingle.RecipientSource = RecipientSource
            oReports.Add(oPrintReportRunnerSingle)

            Dim oData As New clReportData(oDataBlock, [oR])
            ' Reports without the mass-print category bit are refused only when two or more
            ' targets are given; a single target or a null list still prints. A refusal ends the
            ' whole call before any mass action is created, even if other reports were already
            ' added.
            If Not mdTools.CheckBit(oData.Category, enReportCategory.enRC_AllowMassPrint) Then
                If oList IsNot Nothing AndAlso oList.Count >= 2 Then
                    mdTools.ShowError(mdGlobals._TF("Der Bericht '{0}' darf nicht per Massendruck aufgerufen werden! Bitte setzen Sie den entsprechenden Haken in der Berichtsbearbeitung unter ""Kategorien"".", oData.Name))
                    Exit Sub
                End If
            End If

        Next

        oAdditionalInfos.Reports = oReports.ToArray()
        oAdditionalInfos.IdenticalForAllRecipient = IdenticalForAllRecipient

        oAdditionalInfos.OpenMasterFile = bOpenMasterFile

        oAdditionalInfos.PrePostScript = oPrePostScript

        oAdditionalInfos.ParameterCache = ParameterCache

        oAdditionalInfos.SplitMasterFile = oSplitMasterFileOption

        Dim oRowIdentifiers As New List(Of clRowIdentifier)
        ' Only rows whose identifier is set and still exists in the data engine become the set IDs
        ' passed to the mass action.
        For Each [oR] In oDataBlock.Rows
            If Not [oR].Value.Identifier.IsEmpty() AndAlso oDataBlock.GetDataEngine().CheckIDExists([oR].Value.Identifier) Then
                ' Abgedruckt werden duerfen nur aktuelle Datensaetze, keine Quelle
                oRowIdentifiers.Add([oR].Value.Identifier)
            End If
        Next

        ' A run ID is drawn only when at least one such row exists; otherwise MassActionRunID
        ' keeps its default.
        If oRowIdentifiers.count > 0 Then
            oAdditionalInfos.MassActionRunID = GetNextMassActionRunID(oDataBlock)
        End If
        Dim oMassAction As New clPrintReportMassAction(oDataBlock, oProgress, oList, oAdditionalInfos, oRowIdentifiers.ToArray())

        oMassAction.Start()
    End Sub

    ''' <summary>
    ''' A2A reports whose loaded report supports mass action printing produce their results in one
    ''' batch here. The base Start, which runs the per-record runners, is called afterwards only if
    ''' some report was not counted in lRuns. Returns the result of the last batch print, or Nothing
    ''' if none ran.
    ''' </summary>
    Public Overrides Function Start() As Object
        Dim Infos = Me.AdditionalInfos
        If Infos Is Nothing OrElse Infos.Reports.Length = 0 Then
            Return Nothing
        End If
        ' The first report's printer decides the spooler handling and the post-processing for the
        ' whole run; reports built by PrintReport all share one printer.
        Dim strPrinter As String = Infos.Reports(0).Printer

        If strPrinter.IsAnyOf({"Drucker: Briefversand", "Datei: Wunschversand"}) Then
            ' For letter-dispatch outputs the spooler collects items under the run ID; the
            ' matching Commit follows after the dummy printer scope.
            clEBriefBase.Spooler.BeginAdd(Infos.MassActionRunID)
        End If

        Dim oPrintResult As Object = Nothing

        Dim bIgnoreEmptyPDFResults As Boolean = False
        ' All printing below runs while the object returned by BeginDummyPrinter is alive; End
        ' Using disposes it.
        Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
            ' l is the zero-based index of the current report in Infos.Reports and the key for its
            ' prepared results; lRuns counts reports treated as fully handled by the batch path.
            Dim l As Integer = -1
            Dim lRuns As Integer = 0
            ' The identifiers of all queued items are taken once and serve as the recipient list
            ' for every batch-capable report.
            Dim oTmpIdentifierList = GetQueue().ToList().ConvertAll(Function(s) s.Identifier)
            For Each oSingleReport In Infos.Reports
                l += 1

                Dim oData As New clReportData(DataBlock, oSingleReport.ReportID)
                Dim oPrintJob As New clPrintJob(DataBlock, Infos.Reports(0).GetReportID())
                oPrintJob.ReportMassActionSource = Infos.ReportMassActionSource
                oPrintJob.PublishDate = Infos.PublishDate
                oPrintJob.LetterReason = Infos.LetterReason


                If oData.ReportType.IsAnyOf({enReportType.enRT_A2A}) Then
                    Dim oTmpReport As mdReport.IReport = oData.LoadReport(oPrintJob, Nothing, AdditionalInfos.ParameterCache)

                    If TypeOf oTmpReport Is IReportMassActionRunBase Then

                        ' The results collection is created on the first batch-capable report and
                        ' is then shared with the runners through Infos.
                        If Infos.tmpMassActionReportRunResults Is Nothing Then
                            Infos.tmpMassActionReportRunResults = New clPrintReportMassActionRunner.clMassActionSingleReportsMassResultsCollection
                        End If


                        Dim oAsMassAction = TryCast(oTmpReport, IReportPrepareMassActionRun)

                        If oAsMassAction IsNot Nothing Then
                            ' Prepared results are stored under the report index, so
                            ' StartMassActionPrinting finds them and does not prepare the same
                            ' report again.
                            Infos.tmpMassActionReportRunResults.Add(l, oAsMassAction.PrepareMassActionRun(oPrintJob, oTmpIdentifierList, Progress))
                        End If

                        If TypeOf oTmpReport Is IReportMassActionPrinting Then
                            oPrintResult = StartMassActionPrinting(Infos, oPrintJob, oTmpReport, oTmpIdentifierList, l)
                            ' If the batch print left no PDF paths, an A2A report counts as
                            ' handled; with an empty template name the later master-file step also
                            ' stays silent about the empty result.
                            If Infos.PDFFiles.Count = 0 Then
                                If TypeOf oTmpReport Is clA2AReport Then
                                    If mdTools.IsEmpty(DirectCast(oTmpReport, clA2AReport).A2ATemplateDeclaration.Name) Then
                                        bIgnoreEmptyPDFResults = True
                                    End If
                                    lRuns += 1
                                End If
                            End If
                        End If

                    End If

                End If
            Next
            ' Example: two reports, the first an A2A batch report without PDF output, give lRuns
            ' 1; since 2 > 1 the base runners still start. With only that one report, 1 > 1 fails
            ' and they are skipped.
            If Infos.Reports.Length > lRuns Then
                MyBase.Start()
            End If
            ' Cached stationery pages and cached Word instances are released once, after all
            ' reports.
            clStationaryPdfPages.ExpireCache(1)
            garveLin.Net.Tools.DocXTools.ReleaseCachedWordApps()

            ' A master PDF is merged only for PDF export with OpenMasterFile set; other printers
            ' have no post-processing except the eService upload below.
            If strPrinter = "Datei: PDF Export" Then
                If Infos.OpenMasterFile Then
                    CreateMasterFilePDF(Infos, bIgnoreEmptyPDFResults)
                End If
            ElseIf strPrinter = "Datei: eService Upload" Then
                ' For an eService upload with identical content, the first print job is uploaded
                ' once for all targets, provided its status is archived or higher.
                If Infos.IdenticalForAllRecipient AndAlso Infos.FirstPrintJob IsNot Nothing AndAlso Infos.FirstPrintJob.Status >= clPrintJob.enPrintJobStatus.enArchived AndAlso oTargetsRowIdentifierList IsNot Nothing Then
                    Infos.FirstPrintJob.DoUploadExport(New List(Of clRowIdentifier)(oTargetsRowIdentifierList).ToArray())
                End If

            End If

        End Using


        ' Closes the spooler batch that was begun for the same printer values at the start.
        If strPrinter.IsAnyOf({"Drucker: Briefversand", "Datei: Wunschversand"}) Then
            clEBriefBase.Spooler.Commit()
        End If

        Return oPrintResult
    End Function

    ''' <summary>
    ''' Merges the PDFs that ItemFinished collected into one or more files according to
    ''' SplitMasterFile; any exception is shown to the user and not passed on.
    ''' </summary>
    Private Sub CreateMasterFilePDF(oInfos As PrintReportRunnerData, bIgnoreEmptyPDFResults As Boolean)
        Try
            If oInfos.PDFFiles.Count > 0 Then

                ' Each split variant merges every group separately and marks the files by suffix,
                ' e.g. country key AT and page count 3 give "_AT_PageCount_3" in the combined
                ' case.
                Select Case oInfos.SplitMasterFile
                    Case enSplitMasterfile.NoSplit
                        CreateAndOpenPDF(oInfos.PDFFiles.ToArray())
                    Case enSplitMasterfile.SplitByCountry
                        For Each oPdfFilesByCountryEntry In oInfos.PDFFilesByCountry
                            Dim strSuffix As String = "_" + oPdfFilesByCountryEntry.Key
                            CreateAndOpenPDF(oPdfFilesByCountryEntry.Value.ToArray(), strSuffix)
                        Next
                    Case enSplitMasterfile.SplitByPageCount
                        For Each oPdfFilesByPageCountEntry In oInfos.PDFFilesByPageCount
                            Dim strSuffix As String = "_PageCount_" & oPdfFilesByPageCountEntry.Key
                            CreateAndOpenPDF(oPdfFilesByPageCountEntry.Value.ToArray(), strSuffix)
                        Next
                    Case enSplitMasterfile.SplitByCountryAndPageCount
                        For Each oPdfFilesByCountryAndPageCountEntry In oInfos.PDFFilesByCountryAndPageCount
                            For Each oPdfFilesByPageCountEntry In oPdfFilesByCountryAndPageCountEntry.Value
                                Dim strSuffix As String = "_" & oPdfFilesByCountryAndPageCountEntry.Key & "_PageCount_" & oPdfFilesByPageCountEntry.Key
                                CreateAndOpenPDF(oPdfFilesByPageCountEntry.Value.ToArray(), strSuffix)
                            Next
                        Next
                End Select

            Else
                ' When no PDFs were collected the user gets an empty-result notice, unless Start
                ' saw an A2A report with an empty template name.
                If Not bIgnoreEmptyPDFResults Then
                    mdTools.ShowInfo(CType(Nothing, clFormWrapper), _T("Druck"), _T("Das Ergebnisdokument ist leer."))
                End If
            End If
        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the output path, merges the given files and opens the result.
    ''' </summary>
    Private Sub CreateAndOpenPDF(oFiles As String(), Optional strSuffix As String = "")
        Dim strExportTo As String
        ' Without an export directory on the first report, the merged file goes to a temporary PDF
        ' name carrying the suffix; otherwise to Sammeldatei_<timestamp><suffix>.pdf in that
        ' directory.
        If AdditionalInfos Is Nothing OrElse Me.AdditionalInfos.Reports.Length = 0 OrElse String.IsNullOrEmpty(AdditionalInfos.Reports(0).ExportToDir) Then
            strExportTo = mdTemporaryFiles.GetTemporaryFileName("pdf", False, strSuffix, "").BuildUp()
        Else
            strExportTo = (Me.AdditionalInfos.Reports(0).ExportToDir + "\Sammeldatei_" + mdGlobals.GetUniqueTimestampString() + strSuffix + ".pdf")
            ' If that name already exists, a random file name is appended so the existing file is
            ' kept.
            If clArchiveStorage.Exists(strExportTo) Then
                strExportTo &= System.IO.Path.GetRandomFileName
            End If
        End If

        ' Each input path is opened for reading through clArchiveStorage rather than directly from
        ' the file system.
        garveLin.Net.Tools.Pdf.CombinePDFs(oFiles, Function(strInputFileName) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True),
                                           strExportTo)

        mdTools.ShowFile(strExportTo)
    End Sub

    ''' <summary>
    ''' Runs for every finished item; only a List(Of clPrintJob) as data is processed, other
    ''' payloads are ignored.
    ''' </summary>
    Public Sub ItemFinished(oID As Object, strMessage As String, oError As Exception, oData As Object) Handles Progress.ItemFinished
        If TypeOf oData Is List(Of clPrintJob) Then
            With AdditionalInfos
                ' Runners can finish items on several threads, so additions to the shared PDF
                ' lists are serialized on PDFFiles.
                SyncLock .PDFFiles
                    For Each oPrintJob As clPrintJob In DirectCast(oData, List(Of clPrintJob))
                        If oPrintJob IsNot Nothing Then
                            ' Jobs under distribution lock are left out only when the configured
                            ' lock action is Collect; otherwise locked jobs are collected too.
                            If oPrintJob.Versandsperre = False OrElse Settings.DBProps.DistributionLockAction <> clPrintJob.enDistributionLockAction.Collect Then
                                ' The archive file is preferred, and the export file is used only
                                ' when no archived PDF exists; the extension check ignores case,
                                ' so ".PDF" also counts.
                                If clArchiveStorage.Exists(oPrintJob.ArchiveFileName) AndAlso oPrintJob.ArchiveFileName.ToLower().EndsWith(".pdf") Then
                                    ' AddPDFFile also records country and page count, which feed
                                    ' the split variants of CreateMasterFilePDF.
                                    .AddPDFFile(oPrintJob.RecipientCountry, oPrintJob.PageCount, oPrintJob.ArchiveFileName)
                                ElseIf clArchiveStorage.Exists(oPrintJob.ExportFileName) AndAlso oPrintJob.ExportFileName.ToLower().EndsWith(".pdf") Then
                                    .AddPDFFile(oPrintJob.RecipientCountry, oPrintJob.PageCount, oPrintJob.ExportFileName)
                                End If
                            End If
                        End If
                    Next
                End SyncLock

            End With
        End If
    End Sub


    ''' <summary>
    ''' Massenversandergebniss drucken, sofern Versandergebniss druckbar nach CreateAllResults
    ''' </summary>
    Private Function StartMassActionPrinting(Infos As PrintReportRunnerData, oMassActionPrintJob As clPrintJob, oReport As mdReport.IReport, oRecipientIdList As List(Of clRowIdentifier), nIdxReport As Integer) As Object
        ' The cast holds because Start calls this only for reports that implement
        ' IReportMassActionPrinting.
        Dim oMARReport As IReportMassActionPrinting = DirectCast(oReport, IReportMassActionPrinting)

        ' nIdxReport is the index from Start, so these options belong to the report being
        ' processed.
        Dim oReportInfo As PrintReportRunnerSingle = Infos.Reports(nIdxReport)

        oMassActionPrintJob.Output = oReportInfo.Printer
        ' The first target acts as recipient of the batch job; e.g. key 4711 and suffix Q1 give
        ' the job suffix 4711_Q1. An empty list or a null first entry leaves recipient and suffix
        ' unchanged.
        If oRecipientIdList.Count > 0 AndAlso oRecipientIdList(0) IsNot Nothing Then
            oMassActionPrintJob.Suffix = (oRecipientIdList(0).Key + ("_" + oReportInfo.Suffix))
            oMassActionPrintJob.Recipient = oRecipientIdList(0)
            oMassActionPrintJob.RecipientSource = oReportInfo.RecipientSource
        End If
        oMassActionPrintJob.ArchiveReport = oReportInfo.Archive
        oMassActionPrintJob.WithBelegNo = oReportInfo.WithBelegNo
        oMassActionPrintJob.DocumentDate = oReportInfo.DocumentDate

        ' FirstPages is taken only if positive, so zero keeps the job's own value.
        If oReportInfo.FirstPages > 0 Then
            oMassActionPrintJob.FirstPages = oReportInfo.FirstPages
        End If

        oMassActionPrintJob.ShowFile = oReportInfo.ShowFile
        oMassActionPrintJob.UploadFile = oReportInfo.UploadFile
        oMassActionPrintJob.UploadDate = oReportInfo.UploadDate
        ' The upload date becomes the publish date only when none was set and the upload date is
        ' later than Date.MinValue.
        If Not oMassActionPrintJob.IsPublishDateSet AndAlso oReportInfo.UploadDate > Date.MinValue Then
            oMassActionPrintJob.PublishDate = oReportInfo.UploadDate
        End If

        If Not String.IsNullOrEmpty(oReportInfo.ExportToDir) Then
            Dim strFileName = ""
            If oRecipientIdList.Count > 0 AndAlso oRecipientIdList(0) IsNot Nothing Then
                strFileName = oRecipientIdList(0).Key + "_"
            End If
            strFileName = strFileName + oMassActionPrintJob.ReportData.Name()
            ' Trim removes underscores at both ends; e.g. recipient 4711 and report name Statement
            ' pass 4711_Statement to BeautifyName, followed by _<suffix>.dummy inside the export
            ' directory.
            oMassActionPrintJob.ExportFileName = oReportInfo.ExportToDir + System.IO.Path.DirectorySeparatorChar + BeautifyName(strFileName.Trim("_"c)) + "_" + oReportInfo.Suffix + ".dummy"
        End If

        oMassActionPrintJob.ReportData.ParameterCache = Infos.ParameterCache
        ' Start already stored prepared results under this index when the report implements
        ' IReportPrepareMassActionRun; this check keeps them from being prepared and added twice.
        ' The collection itself was created in Start.
        If Not AdditionalInfos.tmpMassActionReportRunResults.ContainsKey(nIdxReport) Then
            AdditionalInfos.tmpMassActionReportRunResults.Add(nIdxReport, oMARReport.PrepareMassActionRun(oMassActionPrintJob, oRecipientIdList, Progress))
        End If

        ' CreateAllResults produces the results for all recipients in one call; afterwards the
        ' base Start runs the runners and its return value is passed back.
        oMARReport.CreateAllResults(oMassActionPrintJob, Infos.Reports(nIdxReport).Printer, oRecipientIdList, Progress)

        Return MyBase.Start()
    End Function

    ''' <summary>
    ''' Returns the next run ID from the special counter named MassActionRunID; the lambda passed to
    ''' it reads the highest number already stored in the database.
    ''' </summary>
    Friend Overloads Shared Function GetNextMassActionRunID(oDataBlock As clDataBlock) As String
        Return clCounter.GetInstance.SpecialCounterValue("MassActionRunID",
            Function()
                ' Single quotes in the system character are doubled so it can sit inside the SQL
                ' LIKE literal; only numbers starting with it are considered.
                Dim strSC As String = Replace(mdGlobals.Settings.DBProps.SystemChar.StringValue, "'", "''")
                Dim oDataEngine = oDataBlock.GetDataEngine()
                ' UseCentralEvents decides whether two or four tables are searched; each UNION ALL
                ' branch returns its own maximum and the outer MAX picks the largest. Field and
                ' table placeholders are replaced before execution, and the scalar is converted to
                ' text.
                Return mdTypes.MakeText(oDataEngine.ExecLayer.ExecuteScalar(oDataEngine.ReplaceFieldAndTableIDs(
                    "SELECT MAX(Nr) FROM  " + vbCrLf + (If(mdGlobals.Settings.DBProps.UseCentralEvents.Value,
                        "( " + vbCrLf +
                        vbTab + vbTab + "SELECT Nr=MAX([fid7K809]) FROM [tid7K] WHERE [fid7K809] LIKE '" + (strSC + "%") + "' " + vbCrLf +
                        vbTab + "UNION ALL " + vbCrLf +
                        vbTab + vbTab + "SELECT Nr=MAX([fid7Q807]) FROM [tid7Q] WHERE [fid7Q807] LIKE '" + (strSC + "%") + "' " + vbCrLf +
                        ") x",
                        "( " + vbCrLf +
                        vbTab + vbTab + "SELECT Nr=MAX([fid70817]) FROM [tid70] WHERE [fid70817] LIKE '" + (strSC + "%") + "' " + vbCrLf +
                        vbTab + "UNION ALL " + vbCrLf +
                        vbTab + vbTab + "SELECT Nr=MAX([fid71817]) FROM [tid71] WHERE [fid71817] LIKE '" + (strSC + "%") + "' " + vbCrLf +
                        vbTab + "UNION ALL " + vbCrLf +
                        vbTab + vbTab + "SELECT Nr=MAX([fid72817]) FROM [tid72] WHERE [fid72817] LIKE '" + (strSC + "%") + "' " + vbCrLf +
                        vbTab + "UNION ALL " + vbCrLf +
                        vbTab + vbTab + "SELECT Nr=MAX([fid7A817]) FROM [tid7A] WHERE [fid7A817] LIKE '" + (strSC + "%") + "' " + vbCrLf +
                        ") x")), eAgentur.enSqlFlags.None)))
            End Function)
    End Function


End Class
