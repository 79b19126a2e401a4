' Builds one combined PDF out of an ordered list of subreports, whose list, archive flags and
' optional script come from an XML definition stored in field 90800 of the data block. The
' constructor reads the name, template, query and where clause from the data block, loads the
' definition and builds the query. RunReport then runs that query once and calls FillSubReports,
' which creates a print job for each item, runs or fetches its report, exports it to a temporary
' PDF, applies script hooks, blank pages and barcodes, and records a run result. Those results are
' merged into a print PDF and, where needed, a separate archive PDF, which Export, Print, SaveAs
' and CreateStationaryPagesPdf hand out. In a mass action run, PrepareMassActionRun can compute
' subreport results ahead of time and InitSingleInstance hands that shared collection to each
' single instance. DisposeObjects and Dispose delete the temporary files and clear the result
' list.
Option Strict On

Imports eAgentur
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports garveLin.Net
Imports garveLin.Net.Tools
Imports eAgentur.xtbl
Imports mimevel.common.csharp
Imports mimevel.common.Exceptions

Namespace Global.garveLin
Partial Public Class clMetaReport
    Inherits clReportBase
    Implements IEmailReport
    Implements IExportPagesAsPdf
    Implements mdReport.IParentReportInfo
    Implements IReportPrepareMassActionRun
    Implements IDisposable


    ''' <summary>
    ''' Shared by every instance; all debug output of this class goes through it under the tag
    ''' MetaReport.
    ''' </summary>
    Shared ReadOnly tracer As New clTracer("MetaReport")

    ''' <summary>
    ''' Keeps a clone of the fill basis row, because Save later writes the serialized definition
    ''' into that row and passes it to UpdateData.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob,
                   oParentReport As mdReport.IParentReportInfo,
                   bNonInteractive As Boolean,
                   oParameterCache As ReportParameterCache
    )
        MyBase.New(oDataBlock)

        moJob = oJob
        moFillBasis = oFillBasis.Clone()

        ReportName = mdTypes.MakeText(DataBlock.GetFieldData("90001"))
        TemplateFile = FixPath(mdTypes.MakeText(DataBlock.GetFieldData("90002")))
        QueryString = mdTypes.MakeText(DataBlock.GetFieldData("90003"))
        WhereClause = mdTypes.MakeText(DataBlock.GetFieldData("90004"))

        ' An explicitly passed cache is applied first. A parent report then overrides it, so a
        ' subreport meta report always shares its parent's cache.
        If oParameterCache IsNot Nothing Then
            ParameterCache = oParameterCache
        End If

        If oParentReport IsNot Nothing Then
            ParameterCache = oParentReport.ParameterCache
            ' Nesting depth: a top-level meta report keeps the default level 0, and a meta report
            ' running under a parent gets the parent's level plus one.
            ReportLevel = oParentReport.ReportLevel + 1
        End If

        ' Without data in field 90800, doc stays the empty definition from its field initializer,
        ' and FillSubReports then finds no items.
        If DataBlock.GetFieldData("90800") IsNot Nothing Then
            LoadDefinition(TryCast(DataBlock.GetFieldData("90800"), String))
        End If

        ' Must come after the cache and level are set, because BuildReportQuery receives both.
        SetSQL(mdTypes.MakeText(DataBlock.GetFieldData("90003")), mdTypes.MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
    End Sub

    ''' <summary>
    ''' Computed once per instance from the shared list, so Export checks against the same array
    ''' that callers see.
    ''' </summary>
    Private ReadOnly _AvailableExportFormats As enExportFormat() = GetSupportedExportFormats()

    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    ''' <summary>
    ''' PDF is the only format offered, and Export throws for anything else.
    ''' </summary>
    Public Shared Function GetSupportedExportFormats() As enExportFormat()
        Return {enExportFormat.PDF}
    End Function

    Public Overrides ReadOnly Property ReportType As enReportType
        Get
            Return enReportType.enRT_MetaReport
        End Get
    End Property

    Public ReadOnly Property ResultPrintPDF As Byte()
        Get
            Return marrResultPrintPdf
        End Get
    End Property

    Public ReadOnly Property ResultArchivePDF As Byte()
        Get
            Return marrResultArchivePdf
        End Get
    End Property

    ''' <summary>
    ''' Stores the finished query in mstrSQL. ExecuteQuery runs that text and GetSQL returns it
    ''' unchanged.
    ''' </summary>
    Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        mstrSQL = BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing,
                                   True, moJob.AddressUsage)
    End Sub

    ''' <summary>
    ''' Uses the configured report query timeout. Both RunReport and the DataEmpty property call
    ''' this only while moData is still Nothing, so the query runs at most once per instance unless
    ''' it is called directly.
    ''' </summary>
    Public Sub ExecuteQuery()
        moData = DataBlock.GetDataEngine().GetDataTableFromQuery(mstrSQL, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)

        ' A result with zero rows marks the report as empty, and DataEmpty then returns True.
        mbDataEmpty = (moData.Rows.Count() < 1)
    End Sub

    ''' <summary>
    ''' Writes only the print PDF. Before FillSubReports has produced one, or when no result went
    ''' into it, no file is created at all.
    ''' </summary>
    Public Sub SaveAs(strFileName As String)

        If ResultPrintPDF IsNot Nothing Then
            File.WriteAllBytes(strFileName, ResultPrintPDF)
        End If

    End Sub

    ''' <summary>
    ''' bForce True makes the archive configuration dialog appear even if it was already shown
    ''' during a run. In console-only mode no form is passed.
    ''' </summary>
    Public Sub Save()
        CheckReportArchive(If(ConsoleOnly, Nothing, frmFrameBerichtsdesigner.GetInstance(DataBlock)), True)
        ' Serializes the current definition, including any edits made through GetDoc, and stores
        ' it in the cloned fill basis under field 90800 before persisting that row.
        Dim s As String = doc.Save()
        moFillBasis.SetFieldData(mdGlobals.FieldMap.Item("90800"), s)

        clDataEngine.UpdateData(DataBlock, moFillBasis, Nothing, Nothing)

    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function

    ''' <summary>
    ''' Replaces doc with a new instance first, because Load appends items to the existing list
    ''' instead of clearing it.
    ''' </summary>
    Private Sub LoadDefinition(xml As String)
        doc = New clMetaReportDefinitions
        doc.Load(xml)
    End Sub

    ''' <summary>
    ''' Runs before the single instances of a mass action. For each item it builds a print job on
    ''' one shared clone of the data block and loads the subreport. Only reports that implement
    ''' IReportMassActionPrinting get all their results computed up front, and only when at least
    ''' one recipient id is given.
    ''' </summary>
    Friend Function InitMassActionRun(oPrintJob As clPrintJob, lstRIds As List(Of clRowIdentifier), Progress As clProgressCallback) As IReportPrepareMassActionRun Implements IReportPrepareMassActionRun.PrepareMassActionRun

        ' A new collection on every call, so results from an earlier preparation are dropped.
        moSubReportMassActionReportRunResults = New clPrintReportMassActionRunner.clMassActionSingleReportsMassResultsCollection()

        Dim printBarCode As Boolean = moJob.PrintBarcode
        ' The meta job's archive flag is passed on together with the item's own
        ' ArchiveSingleReport flag, so the subreport job archives when either one is set.
        Dim bPrintSeparately As Boolean = moJob.ArchiveReport

        ' Starts equal to the barcode flag and is cleared at the end of the first loop pass, so
        ' only the first item's job can print the barcode on that basis.
        Dim bPrintBarcodeOnFirstSubReport As Boolean = printBarCode

        ' Counts every item, including skipped ones, so the index matches SubReportIndex in
        ' FillSubReports, which is also raised once per item starting from -1.
        Dim nSubReportIndex = -1

        Dim oSubReportMassActionDataBlock = DataBlock.Clone("clMetaReport.InitMassActionRun(CreatePrintJobForSubReport)",
                                                            clDataBlock.enCloneFlags.UniqueIDs,
                                                            False)
        For Each oItem In doc.Items
            nSubReportIndex = nSubReportIndex + 1
            Dim oSubRid = New clRowIdentifier(oItem.ReportID, Settings.DBProps.UID.Value, xtbl.RE.Table)

            Dim oSubReportPrintJob = CreatePrintJobForSubReport(oSubReportMassActionDataBlock, oItem, oSubRid, bPrintSeparately OrElse oItem.ArchiveSingleReport, bPrintBarcodeOnFirstSubReport, bPrintBarcodeOnFirstSubReport)
            Dim oSubReportMassActionPrinting As IReportMassActionPrinting = TryCast(oSubReportPrintJob.ReportData.LoadReport(oSubReportPrintJob, Me, ParameterCache), IReportMassActionPrinting)
            If oSubReportMassActionPrinting IsNot Nothing AndAlso lstRIds.Count > 0 Then

                ' The first recipient is set only so the archive and document number setup has a
                ' recipient to work with. CreateAllResults still receives the full list.
                oSubReportPrintJob.Recipient = lstRIds.FirstOrDefault()
                oSubReportPrintJob.SetupArchiveAndDocumentNumber(Nothing)

                Dim Result = oSubReportMassActionPrinting.CreateAllResults(oSubReportPrintJob, oSubReportPrintJob.Output, lstRIds, Progress)

                ' Only items with a result are stored, keyed by their index. Every other item is
                ' run normally in FillSubReports.
                If Result IsNot Nothing Then
                    moSubReportMassActionReportRunResults.Add(nSubReportIndex, oSubReportMassActionPrinting)
                End If
            End If
            bPrintBarcodeOnFirstSubReport = False
        Next

        ' Returns this instance as the prepared run. InitSingleInstance later casts it back to
        ' read the collection.
        Return Me
    End Function

    ''' <summary>
    ''' Stays Nothing outside mass action runs, and FillSubReports checks for that before using the
    ''' precomputed results.
    ''' </summary>
    Private moSubReportMassActionReportRunResults As clPrintReportMassActionRunner.clMassActionSingleReportsMassResultsCollection = Nothing

    ''' <summary>
    ''' DirectCast throws if the init data is not a clMetaReport. The collection reference is
    ''' shared, not copied, so every single instance reads the same results.
    ''' </summary>
    Friend Sub PrepareMassAction_InitSingleInstance(oInitData As IReportPrepareMassActionRun) Implements IReportPrepareMassActionRun.InitSingleInstance
        moSubReportMassActionReportRunResults = DirectCast(oInitData, clMetaReport).moSubReportMassActionReportRunResults
    End Sub

    ''' <summary>
    ''' Returns False when no subreport produced a result file. RunReport then marks the meta job's
    ''' data as empty.
    ''' </summary>
    Public Function FillSubReports() As Boolean
        Dim printBarCode As Boolean = moJob.PrintBarcode
        tracer.Debug("FillSubReport: printBarCode=" & printBarCode.ToString())
        tracer.Debug("FillSubReport: Recipient=" & If(moJob.Recipient Is Nothing, "Nothing", moJob.Recipient.FullID))
        tracer.Debug("FillSubReport: DMSBarCodeKey=" & If(moJob.DMSBarCodeKey Is Nothing, "Nothing", moJob.DMSBarCodeKey))

        Dim oScript As BaseMetaReport = Nothing
        ' With a script in the definition, its instance receives a fresh clVBA and the meta query
        ' result. Without one, a plain BaseMetaReport supplies the hook methods called below.
        If GetDoc().Script.IsNotEmpty Then
            oScript = DirectCast(mdGlobals.ScriptManager.GetScriptInstance(DataBlock, GetDoc().Script, "clMetaReport.FillSubReports", Nothing), BaseMetaReport)
            oScript.vb = New clVBA(DataBlock, "clMetaReport")
            oScript.MetaReportQueryResult = moData
        Else
            oScript = New BaseMetaReport
        End If

        ' The meta job's archive flag is captured before it may be cleared just below. Later code
        ' uses this captured value for IncludeInResultArchive.
        Dim bPrintSeparately As Boolean = moJob.ArchiveReport
        ' If no item is marked to be archived with the meta result, the meta job itself neither
        ' archives nor keeps its archive object.
        If Not (From x In doc.Items Where x.ArchiveWithMetaReportResult).Any Then
            moJob.ArchiveReport = False
            moJob.Archive = Nothing
        End If

        ' The script state is reset before Report_Start. SubReportIndex starts at -1 so that
        ' raising it at the top of each pass gives 0 for the first item.
        oScript.MetaReportPrintJob = moJob
        oScript.CurrentSubReportPrintJob = Nothing
        oScript.SubReportIndex = -1
        oScript.SubReportID = ""

        oScript.Report_Start(Me, EventArgs.Empty)
        Dim bPrintBarcodeOnFirstSubReport As Boolean = printBarCode
        ' One clone with unique IDs serves every subreport of this run. It is kept in a field so
        ' that DisposeObjects, or the empty-result path below, can dispose it.
        mSubreportDataBlock = DataBlock.Clone("clMetaReport.InitMassActionRun(CreatePrintJobForSubReport)",
                                                            clDataBlock.enCloneFlags.UniqueIDs,
                                                            False)
        ' PageCount is rebuilt from the subreport page counts. Resetting the flag lets the archive
        ' configuration message appear again during this run.
        PageCount = 0
        mbIsConfigErrorShown = False

        For Each oItem In doc.Items
            Dim oSubRid = New clRowIdentifier(oItem.ReportID, Settings.DBProps.UID.Value, xtbl.RE.Table)
            ' Throws if an item points at the meta report's own row, since running it would start
            ' the same meta report again.
            If oSubRid = CType(moFillBasis, clRowIdentifier) Then
                Throw New MimevelException("Ein Metabericht darf sich nicht selbst als Unterbericht enthalten da dies eine Endlosschleifen erzeugen würde")
            End If

            Dim oSubReportPrintJob = CreatePrintJobForSubReport(mSubreportDataBlock, oItem, oSubRid, bPrintSeparately, printBarCode, bPrintBarcodeOnFirstSubReport)
            oScript.SubReportIndex += 1
            oScript.SubReportID = oItem.ReportID
            oScript.CurrentSubReportPrintJob = oSubReportPrintJob
            oScript.Subreport_Start(Me, EventArgs.Empty)

            ' A data block that the script set in Subreport_Start seeds the subreport block's
            ' unique IDs. The filter returns Nothing for rows of table 90 so those rows are
            ' skipped.
            If oScript.DataBlock IsNot Nothing Then
                mSubreportDataBlock.SetUniqueIDsFrom(oScript.DataBlock, Function(oRow)
                                                                            'Es dürfen keine 90er-Daten aus dem Ausgangsbericht genommen werden
                                                                            If oRow.TableID = "90" Then
                                                                                Return Nothing
                                                                            Else
                                                                                Return oRow
                                                                            End If
                                                                        End Function)
            End If

            tracer.Debug("before LoadAndRunSubReport ReportId=" & oItem.ReportID)
            Dim strError As String = ""

            ' In a mass action run, items that were computed ahead of time are taken from the
            ' shared collection for this job's recipient instead of being run again.
            If moSubReportMassActionReportRunResults IsNot Nothing AndAlso moSubReportMassActionReportRunResults.ContainsKey(oScript.SubReportIndex) Then

                oSubReportPrintJob.PrepareForMassReportArchiving(oSubReportPrintJob.Recipient)
                Dim oSubResult As IReport = moSubReportMassActionReportRunResults.GetSingleResult(oScript.SubReportIndex, oSubReportPrintJob.Recipient, oSubReportPrintJob, Nothing)

                ' If there is no result for this recipient, the data is marked empty with no error
                ' text, so the NoData branch below handles the item.
                If (oSubResult Is Nothing) Then
                    strError = ""
                    oSubReportPrintJob.ReportData.SetDataEmpty()
                Else
                    oSubReportPrintJob.Report = oSubResult
                    oSubReportPrintJob.Status = clPrintJob.enPrintJobStatus.enFinished
                End If
            Else
                ' Runs the subreport directly, and any error text comes back as the return value.
                strError = oSubReportPrintJob.LoadAndRunSubReport(Me, Nothing, Nothing)
                ' On a user cancel, the NoData hook is called and the item is skipped entirely.
                ' The first-subreport barcode flag is left as it was, so the next item can still
                ' receive it.
                If IsUserCanceled(oSubReportPrintJob.ReportData.ParameterCache) Then
                    'Fix for TLK-3465
                    oScript.Subreport_NoData(Me, EventArgs.Empty)
                    TraceInfo("clMetaReport: subReport returns DataEmpty, User canceled")
                    Continue For
                End If
            End If


            ' An empty subreport produces no file and no result. Like the cancel case, it leaves
            ' the first-subreport barcode flag set for the next item.
            If oSubReportPrintJob.ReportData.DataEmpty(Nothing) Then
                oScript.Subreport_NoData(Me, EventArgs.Empty)
                TraceInfo("clMetaReport: subReport returns DataEmpty")
            Else
                ' A failed subreport is reported to the user and adds no result, but the
                ' first-subreport barcode flag is still cleared afterwards.
                If strError.IsNotEmpty Then
                    ShowError(_TF("Der Teilbericht '{0}' konnte nicht erzeugt werden!" & vbNewLine & "{1}",
                                  oSubReportPrintJob.ReportData.Name,
                                  strError
                              )
                    )

                Else
                    oScript.Subreport_End(Me, EventArgs.Empty)

                    tracer.Debug("GetTemporaryFileName")

                    ' Each subreport gets its own temporary PDF. The path is kept in the run
                    ' result so that the combining step can read it and DeleteTempFiles can remove
                    ' it.
                    Dim strSubReportResultFile As String = GetTemporaryFileName("pdf", True, "", "").BuildUp()
                    tracer.Debug("Exporting to pdf " & strSubReportResultFile)
                    Using oStream As New FileStream(strSubReportResultFile, FileMode.Create)

                        oSubReportPrintJob.Report.Export(enExportFormat.PDF, oStream, enExportIntention.Saving)
                    End Using
                    tracer.Debug("Export finished")
                    Dim bProtectedPdf As Boolean = False

                    ' Only clPDFReport subreports can mark their output as protected. If any
                    ' result is protected, the combined print PDF is created with the configured
                    ' protection password.
                    If TypeOf oSubReportPrintJob.Report Is clPDFReport Then
                        bProtectedPdf = CType(oSubReportPrintJob.Report, clPDFReport).ProtectResultPdf
                    End If

                    ' With a distribution lock and the Collect action, the file is left out of the
                    ' print PDF but can still go into the archive PDF. In that case it is archived
                    ' separately according to the meta job's archive flag instead of the item
                    ' flag.
                    If oSubReportPrintJob.Versandsperre AndAlso Settings.DBProps.DistributionLockAction = clPrintJob.enDistributionLockAction.Collect Then
                        mResults.Add(New clMetaReportRunResult With {.FileName = strSubReportResultFile,
                                                                     .ArchivedSeparately = bPrintSeparately,
                                                                     .IncludeInResultArchive = If(oItem.ArchiveWithMetaReportResult, bPrintSeparately, False),
                                                                     .IncludeInResultPdf = False,
                                                                     .PdfResultEncrypted = bProtectedPdf,
                                                                     .PrintJob = oSubReportPrintJob}
                                )
                    Else
                        ' IncludeInResultArchive needs both the item flag and the captured meta
                        ' archive flag. For example, an item with ArchiveWithMetaReportResult True
                        ' under a meta job that does not archive gives False.
                        mResults.Add(New clMetaReportRunResult With {.FileName = strSubReportResultFile,
                                                                     .ArchivedSeparately = oItem.ArchiveSingleReport,
                                                                     .IncludeInResultArchive = If(oItem.ArchiveWithMetaReportResult, bPrintSeparately, False),
                                                                     .IncludeInResultPdf = True,
                                                                     .PdfResultEncrypted = bProtectedPdf,
                                                                     .PrintJob = oSubReportPrintJob}
                                )
                    End If


                    ' Opens the exported file through the archive storage reader, so that the
                    ' script, the blank page and the barcode steps all edit one in-memory
                    ' document.
                    Dim subDocPdfHolder = New Net.Tools.Pdf(strSubReportResultFile, Function(strInputFileName) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True))
                    Dim nIndexBlankPage As Integer? = Nothing
                    ' Both the meta report and the subreport must carry BlankPageAfterEachRecord,
                    ' and the page count must be odd. For example, 3 pages get a blank fourth
                    ' page, and nIndexBlankPage becomes 4 so the barcode loop below skips it.
                    If (moJob.ReportData.PrintFlags And oSubReportPrintJob.ReportData.PrintFlags And enPrintFlags.BlankPageAfterEachRecord) <> 0 AndAlso subDocPdfHolder.PageCount Mod 2 = 1 Then
                        ' Die Option "Leerseite nach jedem Datensatz" wird bei den Teilberichten ignoriert
                        Dim bytBlankPdfData As Byte() = CreateBlankPdfPage(strSubReportResultFile) ' Einfach die Vorlage vom Verzeichnis benutzen
                        subDocPdfHolder.AddPagesFromPdf(bytBlankPdfData)
                        nIndexBlankPage = subDocPdfHolder.PageCount
                    End If

                    ' Exceptions from the script's subreport postprocessing are only logged, so a
                    ' failing script does not stop the remaining subreports.
                    Try
                        tracer.Debug("Calling Subreport_Postprocess")
                        oScript.Subreport_Postprocess(Me, New PdfPostprocessEventArgs(subDocPdfHolder, PdfPostprocessEventArgs.enReason.SubReport))
                    Catch ex As Exception
                        LogException("Exception in Subreport_Postprocess", ex)
                    End Try
                    ' Barcode einfuegen
                    Try
                        ' The coupon barcode applies only when the recipient source is a KP row
                        ' and the report category has the MarketingCoupon bit. The looked-up value
                        ' becomes the link's extra target id.
                        If Not oSubReportPrintJob.RecipientSource Is Nothing AndAlso
                           oSubReportPrintJob.RecipientSource.Table.TableID = xtbl.KP.Table.TableID AndAlso
                           (oSubReportPrintJob.ReportData.Category And enReportCategory.enRC_MarketingCoupon) > 0 Then
                            Dim strQueryResult As String = MakeText(clDataEngine.GetDom(DataBlock, "9E69G", enDOMFunction.DOMFirst, "9E000," & oSubReportPrintJob.RecipientSource.Key))
                            If strQueryResult IsNot Nothing AndAlso strQueryResult.IsNotEmpty() Then

                                ' Skipped while this is still the subreport that gets the regular
                                ' barcode through its print job.
                                If Not bPrintBarcodeOnFirstSubReport Then

                                    clMetaReport.LoadAndPrintBarcodeRecipient(DataBlock, oSubReportPrintJob, subDocPdfHolder, strQueryResult, nType:=1)

                                End If
                            End If

                        End If
                    Catch ex As Exception
                        LogException("Exception beim Erstellen des Barcodes für den MarketingCoupon", ex)
                    End Try

                    Try
                        If Not oSubReportPrintJob.RecipientSource Is Nothing AndAlso
                       oSubReportPrintJob.RecipientSource.Table.TableID = xtbl.KP.Table.TableID AndAlso
                       (oSubReportPrintJob.ReportData.Category And enReportCategory.enRC_CaseProcessing) > 0 AndAlso
                       Not bPrintBarcodeOnFirstSubReport Then
                            ' For case processing reports, the campaign properties are decoded,
                            ' and their CaseTypeID becomes the link's extra target id with link
                            ' type 5.
                            Dim CampaignProperties As String = MakeText(clDataEngine.GetDom(DataBlock, "9E823", enDOMFunction.DOMFirst, "9E000," & oSubReportPrintJob.RecipientSource.Key))
                            Dim oMiscSetting As New clCampaign.clMiscSettings(mdDeEncode.Decode(CampaignProperties))

                            clMetaReport.LoadAndPrintBarcodeRecipient(DataBlock, oSubReportPrintJob, subDocPdfHolder, oMiscSetting.CaseTypeID, nType:=5)
                        End If
                    Catch ex As Exception
                        LogException("Exception beim Erstellen des Barcodes für den MarketingCoupon", ex)
                    End Try

                    ' Veranstaltungsrückläufer
                    Try
                        ' Return barcodes need the meta job's archive flag, which may have been
                        ' cleared earlier when no item archives with the meta result.
                        If (oSubReportPrintJob.ReportData.Category And enReportCategory.enRC_ConventionReturn) > 0 Then
                            'Check ob bereits ein Barcode oder die Rückläuferarchivierung schon stattgefunden hat
                            If Not bPrintBarcodeOnFirstSubReport AndAlso moJob.ArchiveReport Then

                                Dim strClassification As String = MakeText(DataBlock.GetDomFirst("7C001", New String()() {New String() {"7C000", DataBlock("7C000").ValueString}}))
                                Dim strCustumerKey As String = New clCustomer(DataBlock, DataBlock.Rows(xtbl.KU.Table)).Identifier.Key
                                Dim strOwneID As String = MakeText(DataBlock.GetDomFirst("7C621", New String()() {New String() {"7C000", DataBlock("7C000").ValueString}}))
                                ' The archive entry is built for a customer row, using the owner
                                ' id looked up from field 7C621.
                                Dim oSource As clRowIdentifier = New clRowIdentifier(strCustumerKey, strOwneID, "80")
                                Dim oArchive As New clArchiveManager(DataBlock, oSource)
                                ' Without an archive subject on the subreport, the subject is the
                                ' fixed prefix followed by the classification looked up from field
                                ' 7C001.
                                If mdTools.IsEmpty(oSubReportPrintJob.ReportData.ArchiveSubject) Then
                                    oArchive.Subject = "Rückläufer " & strClassification
                                Else
                                    oArchive.Subject = oSubReportPrintJob.ReportData.ArchiveSubject
                                End If

                                oArchive.EventType = "DMS"

                                oArchive.PrimaryFile.DMSType = "Rückläufer"
                                oArchive.MassActionRunID = oSubReportPrintJob.MassActionRunID
                                ' The entry is created for the customer row, but its Source is set
                                ' to the data block's VE row before Archive runs.
                                oArchive.Source = DataBlock.GetRow(xtbl.VE.Table, False).Identifier
                                oArchive.Archive()

                                ' Every page except an added blank one gets its own code. The
                                ' character at index 11 of the archive's barcode key is replaced
                                ' by the page character, so the key must have at least 12
                                ' characters, otherwise the StringBuilder indexer throws and the
                                ' catch below logs it.
                                For page As Integer = 1 To subDocPdfHolder.PageCount
                                    If Not nIndexBlankPage.HasValue OrElse Not nIndexBlankPage.Value = page Then
                                        Dim strDMSBarCodeKey As StringBuilder = New StringBuilder(oArchive.DMSBarCodeKey)
                                        strDMSBarCodeKey(11) = clArchive.GetPageCharForBarcode(page)
                                        PrintBarcodeOnPage(subDocPdfHolder.Page(page), strDMSBarCodeKey.ToString)
                                    End If
                                Next
                            End If


                        End If

                    Catch ex As Exception
                        LogException("Exception beim Erstellen des Barcodes für den Veranstaltungsrückläufer", ex)
                    End Try

                    ' Save document
                    tracer.Debug("Calling subDocPdfHolder.save()")
                    ' Writes the edited document through the archive storage.
                    subDocPdfHolder.Save(Sub(strOutputFileName, arrData)
                                             clArchiveStorage.WriteAllBytes(strOutputFileName, arrData)
                                         End Sub)
                    ' The total is taken after postprocessing, so an added blank page and any
                    ' pages the script added are counted.
                    PageCount += subDocPdfHolder.PageCount
                    subDocPdfHolder.Dispose()
                End If
                ' Cleared after the first subreport that was not empty, whether it succeeded or
                ' failed.
                bPrintBarcodeOnFirstSubReport = False
            End If
        Next

        ' Without any result, the shared subreport data block is released at once and the run
        ' counts as empty.
        If mResults.Count = 0 Then
            mSubreportDataBlock.Dispose()
            mSubreportDataBlock = Nothing
            tracer.Debug("calling gc.collect")
            GC.Collect()
            Return False
        End If

        ' Stelle alle Reports als Ergebnis-PDF zusammen:
        Dim arrPrintPdf As String() = (From x In mResults
                                       Where x.IncludeInResultPdf
                                       Select x.FileName).ToArray

        ' A single file is read as it is. Several files are combined, with a password only when at
        ' least one result is protected.
        If arrPrintPdf.Length > 0 Then
            tracer.Debug("calling CombinePDFs for PrintPdf: " & String.Join(", ", arrPrintPdf))
            If arrPrintPdf.Length = 1 Then
                marrResultPrintPdf = ReadAllBytes(arrPrintPdf(0))
            Else
                marrResultPrintPdf = Net.Tools.Pdf.CombinePDFsWithProtectPassword(arrPrintPdf, Function(strInputFileName) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True), If((From oResult In mResults Where oResult.PdfResultEncrypted).Any = True, Settings.DBProps.PdfProtectionPassword.Value, Nothing))
            End If

            tracer.Debug("calling Report_Postprocess")
            ' The script may change the combined print PDF. Its exceptions are not caught here,
            ' but the document is disposed in any case.
            Dim pdfHolder As New Net.Tools.Pdf(marrResultPrintPdf)
            Try
                oScript.Report_Postprocess(Me, New PdfPostprocessEventArgs(pdfHolder, PdfPostprocessEventArgs.enReason.Printing))
                tracer.Debug("calling pdfHolder.GetResultPdfBytes() for print pdf")
                marrResultPrintPdf = pdfHolder.GetResultPdfBytes
            Finally
                If pdfHolder IsNot Nothing Then
                    pdfHolder.Dispose()
                End If
            End Try

        Else
            tracer.Debug("calling PrintPdf contains no pages")
            marrResultPrintPdf = Nothing
        End If

        Dim arrArchivePdf As String() = Nothing

        ' When every result has the same value for both include flags, the two PDFs would hold the
        ' same files, so the print bytes are reused. For example, two results that are both True
        ' and True share one array.
        If marrResultPrintPdf IsNot Nothing AndAlso (From x In mResults Where x.IncludeInResultPdf <> x.IncludeInResultArchive).Any = False Then
            tracer.Debug("using Result Print pdf also as ArchivePdf")
            marrResultArchivePdf = marrResultPrintPdf
        Else
            ' Otherwise only results marked for the archive are combined, without a password. If
            ' none are marked, the archive PDF keeps its earlier value.
            arrArchivePdf = (From x In mResults
                             Where x.IncludeInResultArchive
                             Select x.FileName).ToArray

            tracer.Debug("calling CombinePDFs for ArchivePdf: " & String.Join(", ", arrArchivePdf))
            If arrArchivePdf.Length > 0 Then
                marrResultArchivePdf = Net.Tools.Pdf.CombinePDFs(arrArchivePdf, Function(strInputFileName) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True))
                Dim Pdf2 As New Net.Tools.Pdf(marrResultArchivePdf)
                Try
                    ' The script gets a second postprocessing call, now with the Archiving reason,
                    ' for the archive PDF only.
                    oScript.Report_Postprocess(Me, New PdfPostprocessEventArgs(Pdf2, PdfPostprocessEventArgs.enReason.Archiving))
                    tracer.Debug("calling pdfHolder.GetResultPdfBytes() for archive pdf")
                    marrResultArchivePdf = Pdf2.GetResultPdfBytes
                Finally
                    If Pdf2 IsNot Nothing Then
                        Pdf2.Dispose()
                    End If
                End Try

            End If
        End If

        tracer.Debug("calling gc.collect")
        GC.Collect()

        tracer.Debug("calling Report_Finished()")
        oScript.Report_Finished(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Creates and saves a new link row that points from the recipient source to the recipient. The
    ''' link's key and owner are then printed as a QR code on page 1, for example key 17 and owner A
    ''' give "C417+A". Errors are shown to the user and not thrown.
    ''' </summary>
    Private Shared Sub LoadAndPrintBarcodeRecipient(oDataBlock As clDataBlock, oPrintJob As clPrintJob,
                                 subDocPdfHolder As Net.Tools.Pdf, strTargetZusatzID As String, nType As Integer)
        Try
            Dim oLink As New clLink(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.LK.Table, Nothing))
            oLink.Typ = nType
            oLink.TargetID = oPrintJob.RecipientSource.Key
            oLink.TargetTable = oPrintJob.RecipientSource.TableID
            oLink.TargetOwner = oPrintJob.RecipientSource.Owner
            oLink.TargetZusatzID = strTargetZusatzID
            oLink.ConcernID = oPrintJob.Recipient.Key
            oLink.ConcernTable = oPrintJob.Recipient.TableID
            oLink.ConcernOwner = oPrintJob.Recipient.Owner
            oLink.Save()
            Dim strBarcode As String = "C4" & oLink.Key & "+" & oLink.Owner
            PrintBarcodeOnPage(subDocPdfHolder.Page(1), strBarcode)
        Catch ex As Exception
            ShowError(ex, ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The QR code is square, with the configured size. It sits the right margin away from a 210 mm
    ''' page edge and the bottom margin up from the bottom; for example, margin 10 and size 20 give
    ''' x = 180 mm. Errors are shown, not thrown.
    ''' </summary>
    Public Shared Sub PrintBarcodeOnPage(oPage As Net.Tools.WritablePdfPage, strBarcode As String)
        Try
            Dim imgUrl As Bitmap = clActiveReport.GetQRCode(strBarcode)
            oPage.DrawImage(imgUrl,
                          Net.Tools.Pdf.MMtoPdf(210 - Settings.DBProps.DMSBarCodeMarginMMRight.Value - Settings.DBProps.DMSBarCodeSizeMM.Value),
                          Net.Tools.Pdf.MMtoPdf(Settings.DBProps.DMSBarCodeMarginMMBottom.Value),
                          Net.Tools.Pdf.MMtoPdf(Settings.DBProps.DMSBarCodeSizeMM.Value),
                          Net.Tools.Pdf.MMtoPdf(Settings.DBProps.DMSBarCodeSizeMM.Value))

        Catch ex As Exception
            ShowError(ex, ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The blank page takes the size of the last page of the given file, so it matches the page it
    ''' follows.
    ''' </summary>
    Public Shared Function CreateBlankPdfPage(strResultPartFileName As String) As Byte()

        Dim rectPdf As Drawing.SizeF
        Using pdfOriginal = New Net.Tools.Pdf(strResultPartFileName, Function(strInputFileName) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True))
            rectPdf = pdfOriginal.Page(pdfOriginal.PageCount).Size
        End Using

        Return CreateBlankPdfPage(rectPdf)
    End Function

    ''' <summary>
    ''' Same as the file overload, but reads the last page's size from PDF bytes.
    ''' </summary>
    Public Shared Function CreateBlankPdfPage(oOriginalPdfBytes As Byte()) As Byte()
        Dim rectPdf As Drawing.SizeF
        Using pdfOriginal = New Net.Tools.Pdf(oOriginalPdfBytes)
            rectPdf = pdfOriginal.Page(pdfOriginal.PageCount).Size
        End Using

        Return CreateBlankPdfPage(rectPdf)
    End Function

    ''' <summary>
    ''' Patches an embedded blank-page template. The size is written in invariant culture with a
    ''' fixed width, for example 595.3 by 841.9 gives "[00000 00000 0595.3 0841.9]". Those bytes
    ''' overwrite the template starting at offset 161.
    ''' </summary>
    Public Shared Function CreateBlankPdfPage(pageSize As SizeF) As Byte()
        Dim pageData As Byte() = GetExeResourceAsBytes("garveLin.BlankPagePdf.pdf")

        Dim mediaBox As Byte() = Text.Encoding.ASCII.GetBytes(String.Format(System.Globalization.NumberFormatInfo.InvariantInfo, "[00000 00000 {0:0000.0} {1:0000.0}]", pageSize.Width, pageSize.Height))
        Array.Copy(mediaBox, 0, pageData, 161, mediaBox.Length)
        Return pageData
    End Function

    ''' <summary>
    ''' Every subreport job exports to a PDF file and is never shown. It inherits the meta job's
    ''' suffix, mass action data, lock override, archive subject prefix, additional data and
    ''' external source, and it shares the meta report's parameter cache.
    ''' </summary>
    Private Function CreatePrintJobForSubReport(oSubReportDataBlock As clDataBlock, item As clMetaReportItem, oReportID As clRowIdentifier,
                                                bArchivereport As Boolean, printBarCode As Boolean,
                                                bPrintBarcodeOnFirstSubReport As Boolean) As clPrintJob

        Dim metaPrintJob As New clPrintJob(oSubReportDataBlock, oReportID)
        metaPrintJob.ParentMetafileReport = Me
        metaPrintJob.Output = "Datei: PDF Export"
        metaPrintJob.Suffix = moJob.Suffix
        metaPrintJob.MassActionRunID = moJob.MassActionRunID
        metaPrintJob.ReportMassActionSource = moJob.ReportMassActionSource
        metaPrintJob.AllowDistributionLockOverride = moJob.AllowDistributionLockOverride
        metaPrintJob.mstrArchiveSubjectPrefix = moJob.mstrArchiveSubjectPrefix
        ' The debug flag passes the address usage on unconditionally. Without it, the address
        ' usage is passed on only when it is Original and differs from the original recipient's
        ' address usage.
        If mdTools.IsDebugFlagTrue("METAREPORT_INHERIT_ADDRESS_USAGE", False) Then
            metaPrintJob.AddressUsage = moJob.AddressUsage
        End If

        If moJob.AddressUsage IsNot Nothing AndAlso moJob.AddressUsage = enAddressUsage.Original Then
            If moJob.OriginalRecipientAddressUsage <> moJob.AddressUsage Then
                metaPrintJob.AddressUsage = moJob.AddressUsage

            End If
        End If

        ' Items archived on their own get their own archive and document number handling. Every
        ' other item shares the meta job's archive, recipient and document number and is never
        ' archived itself.
        If item.ArchiveSingleReport Then
            metaPrintJob.Archive = Nothing
            metaPrintJob.ArchiveReport = bArchivereport
            metaPrintJob.WithBelegNo = moJob.WithBelegNo

            Dim oRecipient As clRowIdentifier = moJob.Recipient
            Dim strParameter As String = metaPrintJob.ReportData.Parameter
            ' If the subreport's parameter mentions 10000 but not the recipient's table, and the
            ' recipient is a table 20 row, the recipient becomes the customer row named in field
            ' 20610 of the first query row. This happens only when the query has rows and that
            ' column.
            If moJob.Recipient IsNot Nothing AndAlso Not String.IsNullOrEmpty(strParameter) AndAlso Not strParameter.Contains(moJob.Recipient.TableID) Then
                Dim strFieldName As String = DataBlock.FieldMap.Item("20610").RealFieldName
                If strParameter.Contains("10000") AndAlso moJob.Recipient.TableID = "20" AndAlso moData.Rows.Count > 0 AndAlso moData.Columns.Contains(strFieldName) Then
                    oRecipient = New clRowIdentifier(mdTypes.MakeText(moData.Rows(0)(strFieldName)), xtbl.KU.Table.DefaultOwner(), xtbl.KU.Table)
                End If
            End If

            ' Outside a mass action run, the archive configuration is checked. Because of
            ' mbIsConfigErrorShown, the message appears at most once per run.
            If mdTools.IsEmpty(metaPrintJob.MassActionRunID) Then
                CheckReportArchive(Nothing, False)
            End If

            metaPrintJob.Recipient = oRecipient
            ' Without a recipient source, a KP row identifier is built from the mass action
            ' source's id, which is Nothing when there is no mass action source.
            metaPrintJob.RecipientSource = If(moJob.RecipientSource, New clRowIdentifier(moJob.ReportMassActionSource?.SourceID, xtbl.KP.Table))

        Else
            metaPrintJob.Archive = moJob.Archive
            metaPrintJob.Recipient = moJob.Recipient
            metaPrintJob.RecipientSource = moJob.RecipientSource
            metaPrintJob.ArchiveReport = False
            metaPrintJob.WithBelegNo = False
            metaPrintJob.DMSBarCodeKey = moJob.DMSBarCodeKey
            metaPrintJob.Documentnumber = moJob.Documentnumber

        End If
        metaPrintJob.ShowFile = False
        metaPrintJob.FirstPages = 0
        metaPrintJob.AdditionalData = moJob.AdditionalData
        metaPrintJob.ExternalDataSource = moJob.ExternalDataSource

        ' Subreport parameters resolve against the same cache as the meta report.
        metaPrintJob.ReportData.ParameterCache = Me.ParameterCache

        ' nur Barcode auf 1.Unterbericht, oder soll archiviert werden
        metaPrintJob.PrintBarcode = printBarCode AndAlso (bPrintBarcodeOnFirstSubReport OrElse metaPrintJob.ArchiveReport)
        Return metaPrintJob
    End Function

    ''' <summary>
    ''' Filled in item order by FillSubReports. The combined PDFs therefore follow the definition's
    ''' order, and printing, archiving and cleanup all walk this list.
    ''' </summary>
    Private ReadOnly mResults As New List(Of clMetaReportRunResult)
    Private mSubreportDataBlock As clDataBlock
    Private mbIsConfigErrorShown As Boolean = False
    ''' <summary>
    ''' Valid when at least one item is archived with the meta result, or when the definition has no
    ''' items at all.
    ''' </summary>
    Friend Function CheckReportArchiveConfig() As Boolean
        If doc.Items.Count > 0 Then
            Return (From x In doc.Items Where x.ArchiveWithMetaReportResult).Any
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Without bForce, the message appears only until it has been shown once.
    ''' </summary>
    Friend Sub CheckReportArchive(Optional oForm As clFormWrapper = Nothing, Optional bForce As Boolean = False)
        If Not mbIsConfigErrorShown OrElse bForce Then
            If Not CheckReportArchiveConfig() Then
                ShowReportArchiveConfigError(oForm)
                mbIsConfigErrorShown = True
            End If
        End If
    End Sub

    Friend Sub ShowReportArchiveConfigError(Optional oForm As clFormWrapper = Nothing)
        Dim strDesc = WrongArchiveConfigDesc
        Dim strHeader = WrongArchiveConfigHeader
        ShowInfo(oForm, strHeader, strDesc, Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
    End Sub

    Friend ReadOnly Property WrongArchiveConfigHeader As String
        Get
            Return _T("Fehlerhafte Konfiguration", Nothing)
        End Get
    End Property
    Friend ReadOnly Property WrongArchiveConfigDesc As String
        Get
            Return _TF("Die vorliegende Konfiguration des Kombidokuments '{0}' ist fehlerhaft und wird beim Massendruck zu unerwünschten Ergebnissen führen. Es muss mindestens bei einem ausgewählten Dokument 'Gesamtarchiv' gesetzt werden. Soll ausschließlich eine Einzelarchivierung erfolgen, sollte als Berichtstyp 'Variantenbericht' gewählt werden.", ReportName)
        End Get
    End Property

    ''' <summary>
    ''' Placeholders are filled from the first row of the meta query, with German language settings.
    ''' If there is no data or an error occurs, the text comes back unchanged and the error is
    ''' logged.
    ''' </summary>
    Public Function FillPlaceholders(text As String) As String Implements IEmailReport.FillPlaceholders
        Try
            Dim oVB_New = New clVBA(DataBlock, "clMetaReport:FillPlaceholders")
            If moData IsNot Nothing AndAlso moData.IsInitialized AndAlso moData.Rows.Count > 0 Then
                Dim oRow As DataRow = moData.Rows(0)

                text = clHTMLReport.FillHTMLPart(DataBlock, oVB_New, text, moData, oRow, "de", "de", "DE")
            End If
        Catch ex As Exception
            LogException("clMetaReport.FillPlaceholders", ex)
        End Try

        Return text
    End Function

    ''' <summary>
    ''' Requires a print PDF, since the MemoryStream constructor throws on Nothing.
    ''' </summary>
    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        moJob.PrintBarcode = False  ' We never want the barcode here as we already printed it onto each and every page of the result.

        clPdfPrinter.PrintPdf(New MemoryStream(ResultPrintPDF, False), Nothing, strPrinter, moJob,
                 lFirstPages, True)

        ' Subreport jobs that already reached the archived status are marked as printed. Jobs
        ' below that status keep their status.
        For Each oResult In mResults
            If oResult.PrintJob.Report IsNot Nothing AndAlso oResult.PrintJob.Status >= clPrintJob.enPrintJobStatus.enArchived Then
                oResult.PrintJob.Status = clPrintJob.enPrintJobStatus.enPrinted
            End If
        Next

        Return True
    End Function

    Private mstrCode As String = ""
    Private disposedValue As Boolean
    Private moData As DataTable
    Private mstrSQL As String
    Private marrResultArchivePdf As Byte() = Nothing
    Private marrResultPrintPdf As Byte() = Nothing

    ''' <summary>
    ''' The query runs only if it has not run yet. When no subreport result exists, the meta job is
    ''' marked empty and the run fails.
    ''' </summary>
    Public Overrides Function RunReport() As Boolean
        If moData Is Nothing Then
            ExecuteQuery()
        End If
        If FillSubReports() Then
            Return True
        Else
            moJob.ReportData.SetDataEmpty()
            Return False
        End If
    End Function

    Public Overrides Sub Export(lType As enExportFormat, oStream As Stream, eExportIntention As enExportIntention)

        ' Anything other than PDF throws before the Try, so that error reaches the caller. Errors
        ' inside the Try are shown instead.
        If Not (AvailableExportFormats.Contains(lType)) Then
            Throw New MimevelException("clMetaReport: Der Export von PDF Berichten ist ausschließlich als PDF möglich!")
        End If
        Try

            Select Case lType
                Case enExportFormat.PDF
                    ' Archiving, or having no print PDF, writes the archive PDF and then archives
                    ' the subreports that are archived separately. Any other intention writes the
                    ' print PDF.
                    If eExportIntention = enExportIntention.Archiving OrElse ResultPrintPDF Is Nothing Then
                        If marrResultArchivePdf IsNot Nothing Then
                            oStream.Write(marrResultArchivePdf, 0, marrResultArchivePdf.Length)
                        End If
                        ArchiveSubReports()
                    Else
                        If ResultPrintPDF IsNot Nothing Then
                            oStream.Write(ResultPrintPDF, 0, ResultPrintPDF.Length)
                        End If
                    End If
            End Select
            ' Reads the stream's length, so the stream must support that.
            FileSize = oStream.Length
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only results marked ArchivedSeparately, with a report and a status below archived, are
    ''' archived. Setting the status afterwards means a second call does not archive them again.
    ''' </summary>
    Friend Sub ArchiveSubReports()
        For Each oResult In mResults
            If oResult.ArchivedSeparately AndAlso
               oResult.PrintJob.Report IsNot Nothing AndAlso oResult.PrintJob.Status < clPrintJob.enPrintJobStatus.enArchived Then

                oResult.PrintJob.WorkerArchiveReport()
                oResult.PrintJob.Status = clPrintJob.enPrintJobStatus.enArchived
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs the query on first access, so checking emptiness can cost a database round trip.
    ''' </summary>
    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            If moData Is Nothing Then
                ExecuteQuery()
            End If

            Return mbDataEmpty
        End Get
    End Property

    ''' <summary>
    ''' Starts as a new cache. The constructor may replace it with a passed or parent cache, and
    ''' DisposeObjects sets it to Nothing.
    ''' </summary>
    Property ParameterCache As ReportParameterCache = New ReportParameterCache() Implements mdReport.IParentReportInfo.ParameterCache

    ''' <summary>
    ''' Assigned only in the constructor, where it becomes the parent's level plus one.
    ''' </summary>
    ReadOnly Property ReportLevel As Integer = 0 Implements mdReport.IParentReportInfo.ReportLevel

    Public Overrides Function GetImage() As Bitmap
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops both result PDFs, releases each subreport job's report and the shared subreport data
    ''' block, and finally deletes the temporary files after a collection and finalizer pass.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        tracer.Debug("clMetaReport.DisposeObjects")
        ParameterCache = Nothing
        marrResultArchivePdf = Nothing
        marrResultPrintPdf = Nothing

        For Each oResult In mResults
            If oResult.PrintJob IsNot Nothing Then
                oResult.PrintJob.DisposeReport(False)
                oResult.PrintJob = Nothing
            End If
        Next

        If mSubreportDataBlock IsNot Nothing Then
            mSubreportDataBlock.Dispose()
            mSubreportDataBlock = Nothing
        End If

        tracer.Debug("calling gc.collect")
        GC.Collect()
        tracer.Debug("calling gc.WaitForPendingFinalizers")
        GC.WaitForPendingFinalizers()
        DeleteTempFiles()
    End Sub

    ''' <summary>
    ''' A file that cannot be deleted is only traced as a warning. The list is cleared anyway, so
    ''' Print and ArchiveSubReports afterwards find no results.
    ''' </summary>
    Private Sub DeleteTempFiles()
        For Each oResult In mResults
            Try
                File.Delete(oResult.FileName)
            Catch ex As Exception
                TraceWarn(String.Format("clMetaReport: die temporaere Datei {0} konnte nicht geloescht werden", oResult.FileName))
            End Try
        Next
        mResults.Clear()
    End Sub

    Public Overrides Function ExportAsEMail() As AlternateView
        Return Nothing
    End Function

    Public Function GetFields() As String()
        Return {}
    End Function

    ''' <summary>
    ''' An empty definition until the constructor loads field 90800. LoadDefinition replaces it, and
    ''' GetDoc hands out this same instance.
    ''' </summary>
    Private doc As New clMetaReportDefinitions

    <Serializable> Public Class clMetaReportDefinitions

        ''' <summary>
        ''' Accepts either a Document root with a Version child or a bare Version root. Without a
        ''' Version node nothing is read, so the items and the script stay as they were.
        ''' </summary>
        Public Sub Load(xml As String)
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(xml)

            ' OnlyAchiveSubreports sets the default for each item's ArchiveWithMetaReportResult to
            ' the opposite value; for example, "true" gives False unless the item's own attribute
            ' says otherwise.
            Dim bOnlyAchiveSubreports As Boolean? = Nothing

            Dim archivingNode As Xml.XmlNode = doc.SelectSingleNode("/Document/Archiving")
            If archivingNode IsNot Nothing Then
                Dim oNodeAttribute As Xml.XmlAttribute = archivingNode.Attributes("OnlyAchiveSubreports")
                If (oNodeAttribute IsNot Nothing) Then
                    bOnlyAchiveSubreports = MakeBool(oNodeAttribute.InnerText)
                End If
            End If


            Dim VersionNode As Xml.XmlNode = doc.SelectSingleNode("/Document/Version")
            If VersionNode Is Nothing Then
                VersionNode = doc.SelectSingleNode("/Version")
            End If

            If VersionNode IsNot Nothing Then
                Version = MakeDouble(VersionNode.InnerText, Nothing)

                ' Items are read from the Document layout first, and from the Version layout only
                ' when the first finds none.
                Dim itemNodes As Xml.XmlNodeList = doc.SelectNodes("/Document/Item")
                If itemNodes.Count = 0 Then
                    itemNodes = doc.SelectNodes("/Version/Item")
                End If
                For Each itemNode As Xml.XmlNode In itemNodes
                    Dim oNodeAttribute As Xml.XmlAttribute
                    oNodeAttribute = itemNode.Attributes("ReportID")

                    Dim oItem As New clMetaReportItem
                    ' Each item needs a ReportID attribute, otherwise reading InnerText fails on
                    ' Nothing.
                    oItem.ReportID = oNodeAttribute.InnerText

                    If bOnlyAchiveSubreports.HasValue Then
                        oItem.ArchiveWithMetaReportResult = Not bOnlyAchiveSubreports.Value
                    End If

                    oNodeAttribute = itemNode.Attributes("Archive")
                    If Not oNodeAttribute Is Nothing Then
                        oItem.ArchiveSingleReport = MakeBool(oNodeAttribute.Value)
                    End If
                    oNodeAttribute = itemNode.Attributes("ArchiveWithMetaReportResult")
                    If Not oNodeAttribute Is Nothing Then
                        oItem.ArchiveWithMetaReportResult = MakeBool(oNodeAttribute.Value)
                    End If
                    ' Items are appended to the existing list, which is why LoadDefinition always
                    ' starts from a new instance.
                    Items.Add(oItem)
                Next

                ' The script is read only in the Document layout.
                Dim oScriptNode As Xml.XmlNode = doc.SelectSingleNode("/Document/Script")
                If Not oScriptNode Is Nothing Then
                    Script = oScriptNode.InnerText
                End If

            End If

        End Sub

        ''' <summary>
        ''' Always writes the Document layout with version 1 and both flags on every item. The
        ''' Archiving node is not written, but the per-item flags keep the effective values it
        ''' produced.
        ''' </summary>
        Public Function Save() As String

            Dim doc As New Xml.XmlDocument
            doc.AppendChild(doc.CreateElement("Document"))

            Dim versionNode As Xml.XmlNode = doc.CreateElement("Version")
            versionNode.AppendChild(doc.CreateTextNode("1"))
            doc.DocumentElement.AppendChild(versionNode)

            For Each oItem As clMetaReportItem In Items
                Dim oNode As Xml.XmlNode = doc.CreateElement("Item")
                Dim oNodeAttribute As Xml.XmlAttribute

                oNodeAttribute = doc.CreateAttribute("ReportID")
                oNodeAttribute.Value = oItem.ReportID
                oNode.Attributes.Append(oNodeAttribute)

                oNodeAttribute = doc.CreateAttribute("Archive")
                ' The flag is a Boolean, not a PointF, so the converter falls back to its base
                ' conversion to produce the text.
                oNodeAttribute.Value = moPointFConverter.ConvertToInvariantString(oItem.ArchiveSingleReport)
                oNode.Attributes.Append(oNodeAttribute)

                oNodeAttribute = doc.CreateAttribute("ArchiveWithMetaReportResult")
                oNodeAttribute.Value = moPointFConverter.ConvertToInvariantString(oItem.ArchiveWithMetaReportResult)
                oNode.Attributes.Append(oNodeAttribute)

                doc.DocumentElement.AppendChild(oNode)
            Next

            Dim oScriptNode As Xml.XmlNode = doc.CreateElement("Script")
            Dim oScriptCDATA As Xml.XmlNode = doc.CreateCDataSection(Script)
            oScriptNode.AppendChild(oScriptCDATA)
            doc.DocumentElement.AppendChild(oScriptNode)

            Dim sw As StringWriter = New StringWriter()
            doc.Save(sw)
            Return sw.ToString()
        End Function

        ''' <summary>
        ''' Reads "x,y" with invariant number parsing, so "1.5,2" gives the point (1.5, 2). Values
        ''' that are not text go to the base PointConverter.
        ''' </summary>
        Public Class PointFConverter ' Extended PointConverter for Invariant Culture
            Inherits PointConverter
            Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
                Dim result As Object
                If TypeOf value Is String Then
                    Dim s As String = DirectCast(value, String)
                    Dim parts As String() = s.Split(","c, StringSplitOptions.None)
                    result = New PointF(Single.Parse(parts(0), Globalization.NumberFormatInfo.InvariantInfo), Single.Parse(parts(1), Globalization.NumberFormatInfo.InvariantInfo))
                Else
                    result = MyBase.ConvertFrom(context, culture, value)
                End If
                Return result
            End Function

            ''' <summary>
            ''' Formats a PointF as the two coordinates joined by a comma. Every other value or
            ''' target type goes to the base conversion.
            ''' </summary>
            Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
                If destinationType Is GetType(String) AndAlso TypeOf value Is PointF Then
                    Dim p As PointF = DirectCast(value, PointF)
                    Return String.Format("{0},{1}", p.X, p.Y)
                End If
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End Function
        End Class

        ''' <summary>
        ''' A single converter instance is shared by all definitions for writing the item flags.
        ''' </summary>
        Private Shared moPointFConverter As New PointFConverter

        Public Items As New List(Of clMetaReportItem)

        ''' <summary>
        ''' Stays 0.1 until Load reads a version node, and Save always writes 1 whatever this holds.
        ''' </summary>
        Public Version As Double = 0.1
        Public Script As String
    End Class

    ''' <summary>
    ''' By default an item is not archived on its own but is included in the meta report's archive
    ''' PDF.
    ''' </summary>
    <Serializable> Public Class clMetaReportItem
        Public Property ReportID As String
        Public Property ArchiveSingleReport As Boolean = False
        Public Property ArchiveWithMetaReportResult As Boolean = True
    End Class

    ''' <summary>
    ''' Returns the live definition, so changes made through it go into the next Save.
    ''' </summary>
    Public Function GetDoc() As clMetaReportDefinitions
        Return doc
    End Function
    ''' <summary>
    ''' Erzeugt ein PDF aus den Formularseiten. Falls nur ein Teil des Formulares auf Briefbogen under werden soll,
    ''' so müssen die Parameter 'nFirstPage ' und 'nMaxLastPage' als Grenzen gesetzt werden. Die Anzahl Seiten des
    ''' Puffer-PDFs wird zudem begrenzt, um die Performance nicht unnötig zu verschlechtern.
    ''' </summary>
    ''' <param name="nFirstPage">Index (1-based) der ersten Seite, die im Puffer-PDF (unverändert) übernommen werden soll.</param>
    ''' <param name="nMaxLastPage">Obergrenze (1-based) der Anzahl Seiten des Puffer-PDFs; diese kann aus dem Doc zu diesem Zeitpunkt (noch) nicht
    ''' ermittelt werden</param>
    ''' <returns>Stationäre Formularseiten</returns>
    ''' <remarks></remarks>
    Public Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages Implements IExportPagesAsPdf.CreateStationaryPagesPdf
        ' Uses the Saving intention, so the print PDF is used when it exists. Without a print PDF,
        ' Export falls back to the archive PDF and also archives the separately archived
        ' subreports.
        Using oMemoryStream As New MemoryStream()
            Me.Export(enExportFormat.PDF, oMemoryStream, enExportIntention.Saving)
            Return clPDFReport.CreateStationaryPagesPdf(oMemoryStream.ToArray(), nFirstPage, nMaxLastPage)
        End Using
    End Function

    ''' <summary>
    ''' Only a real Dispose call deletes the temporary files. The flag makes later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DeleteTempFiles()
                ' freigegebenen verwalteten Zustand entsorgen (verwaltete Objekte)
            End If

            Me.disposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' One entry for each subreport that produced a file. The two include flags decide which
    ''' combined PDF receives the file, and ArchivedSeparately decides whether ArchiveSubReports
    ''' archives its job.
    ''' </summary>
    Public Class clMetaReportRunResult
        Public PrintJob As clPrintJob
        Public FileName As String
        Public ArchivedSeparately As Boolean
        Public IncludeInResultArchive As Boolean
        Public IncludeInResultPdf As Boolean
        Public PdfResultEncrypted As Boolean
    End Class

    Partial Public Class PdfPostprocessEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Wofür das PDF nachbearbeitet wird
        ''' </summary>
        Public Enum enReason
            Other
            Printing
            Archiving
            SubReport
        End Enum

        ''' <summary>
        ''' FillSubReports passes SubReport for each subreport file and Printing or Archiving for
        ''' the two combined PDFs.
        ''' </summary>
        Public Property Reason As enReason

        Friend Sub New(oPdf As Net.Tools.Pdf, eReason As PdfPostprocessEventArgs.enReason)
            Pdf = oPdf
            Reason = eReason
        End Sub

        Private _Pdf As Net.Tools.IPdfDocument

        ''' <summary>
        ''' The setter is Friend, so scripts can edit the given document but cannot replace it.
        ''' </summary>
        Public Property Pdf As Net.Tools.IPdfDocument
            Get
                Return _Pdf
            End Get
            Friend Set(value As Net.Tools.IPdfDocument)
                _Pdf = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Calls the disposing overload and then suppresses finalization, so the temporary files are
    ''' deleted only once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in der Methode "Dispose(disposing As Boolean)" ein.
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

End Namespace
