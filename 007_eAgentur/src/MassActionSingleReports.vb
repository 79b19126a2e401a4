' Runs a mass action that prints one or more reports for each recipient row, and collects the
' resulting PDF files. WorkItem loads each item's data into Datablock and builds one clPrintJob
' per configured report. Each job then either reuses a prepared mass result, renders normally, or,
' in an identical-for-all run, reuses the first rendered job. The returned job list goes to
' WorkItemSequenced, which prints, exports or uploads each job, raises progress events and records
' PDF paths in the shared PrintReportRunnerData. When Sequenced is False, WorkItem calls
' WorkItemSequenced itself; PrintReportRunnerData's PDF map and FirstPrintJob are shared by all
' items of a run.
Imports System.IO
Imports eAgentur.Fachliche.Formate

''' <summary>
''' Connects report mass actions with print jobs
''' </summary>
Public Class clPrintReportMassActionRunner
    Inherits clMassActionGeneric(Of clRowIdentifier, PrintReportRunnerData).clMassActionRunner

    ''' <summary>
    ''' Run data passed to the constructor; WorkItem iterates Reports and takes ParameterCache from
    ''' here, while other settings are read through the inherited AdditionalInfos.
    ''' </summary>
    Private moAddInfo As PrintReportRunnerData

    ''' <summary>
    ''' Settings for one report of the run; WorkItem copies them onto a new clPrintJob for every
    ''' recipient.
    ''' </summary>
    Public Structure PrintReportRunnerSingle
        Public ReportID As String
        Public Printer As String
        Public Archive As Boolean
        Public WithBelegNo As Boolean
        Public Suffix As String
        ''' <summary>
        ''' Only values above zero reach the print job, so 0 keeps the job's own default.
        ''' </summary>
        Public FirstPages As Integer
        Public UploadFile As Boolean
        Public UploadDate As Date
        Public ShowFile As Boolean
        ''' <summary>
        ''' When not empty, WorkItem builds an export file name under this directory.
        ''' </summary>
        Public ExportToDir As String
        Public RecipientSource As clRowIdentifier
        Public DocumentDate As Date?

        Public Function GetReportID() As clRowIdentifier
            ' Builds the report's row identifier in table "90" using that table's default owner.
            Return New clRowIdentifier(ReportID, TableMap("90").DefaultOwner, TableMap("90"))
        End Function
    End Structure

    ''' <summary>
    ''' Maps a report's position in Reports to its prepared mass-run result; RunReport looks entries
    ''' up with the same index.
    ''' </summary>
    Friend Class clMassActionSingleReportsMassResultsCollection
        Inherits Dictionary(Of Integer, IReportMassActionRunBase)

        ''' <summary>
        ''' Item throws for a missing key, so callers check ContainsKey first, as RunReport does.
        ''' Returns Nothing unless the entry is both IReportMassActionPrinting and
        ''' IReportMassActionResultContainer.
        ''' </summary>
        Public Function GetSingleResult(nIdxReport As Integer, ridRecipient As clRowIdentifier, oPrintJob As clPrintJob, Progress As clProgressCallback) As IReport
            If Not TypeOf MyBase.Item(nIdxReport) Is IReportMassActionPrinting Then
                Return Nothing
            Else
                Dim oContainer As IReportMassActionResultContainer = TryCast(MyBase.Item(nIdxReport), IReportMassActionResultContainer)
                If oContainer Is Nothing Then
                    Return Nothing
                Else
                    Return oContainer.GetSingleResult(ridRecipient, oPrintJob, Progress)
                End If
            End If
        End Function
    End Class

    ''' <summary>
    ''' Shared state of one run: the report configuration plus results gathered from all items.
    ''' </summary>
    Public Class PrintReportRunnerData
        ''' <summary>
        ''' Country, then page count, then file paths; filled only through AddPDFFile and read
        ''' through the views below.
        ''' </summary>
        Friend dicPDFFiles As New Dictionary(Of String, Dictionary(Of Integer, List(Of String)))

        Public Reports() As PrintReportRunnerSingle
        ''' <summary>
        ''' When True, the constructor forces sequencing and WorkItem renders only the first job,
        ''' whose output later jobs reuse.
        ''' </summary>
        Public IdenticalForAllRecipient As Boolean
        ''' <summary>
        ''' One field for the whole run, not per report. WorkItem sets it to the first job in an
        ''' identical run, and WorkItemSequenced passes it to PrintIdentialReportToRecipient for
        ''' every finished job.
        ''' </summary>
        Public FirstPrintJob As clPrintJob
        ''' <summary>
        ''' The same cache instance is handed to every print job's ReportData.
        ''' </summary>
        Public ParameterCache As New ReportParameterCache()
        ''' <summary>
        ''' Together with a "Datei: PDF Export" output, makes WorkItemSequenced also export each
        ''' job's AdditionalResults as PDFs.
        ''' </summary>
        Public OpenMasterFile As Boolean = False
        Public ReportMassActionSource As clPrintJobSource 'need for capacity check and space deduction threshold check
        Public PrePostScript As mdBaseScripts.BaseMassActionPrePostScript
        Public MassActionRunID As String

        Public PublishDate As Date?
        Public LetterReason As String
        Public SplitMasterFile As enSplitMasterfile = enSplitMasterfile.NoSplit

        ''' <summary>
        ''' Stays Nothing unless filled elsewhere; while Nothing, RunReport renders every report
        ''' through LoadAndRunReport.
        ''' </summary>
        Friend tmpMassActionReportRunResults As clMassActionSingleReportsMassResultsCollection = Nothing

        Public Sub New(reportMassActionSource As clPrintJobSource)
            ReportMassActionSource = reportMassActionSource
        End Sub

        ''' <summary>
        ''' Copies five settings by reference, so Reports, FirstPrintJob and ParameterCache are
        ''' shared with the original. The PDF map, scripts, run ID, PublishDate, LetterReason and
        ''' SplitMasterFile start at their defaults.
        ''' </summary>
        Public Function Clone() As PrintReportRunnerData
            Return New PrintReportRunnerData(ReportMassActionSource) With {
                .Reports = Me.Reports,
                .IdenticalForAllRecipient = Me.IdenticalForAllRecipient,
                .FirstPrintJob = Me.FirstPrintJob,
                .ParameterCache = Me.ParameterCache,
                .OpenMasterFile = Me.OpenMasterFile
            }
        End Function

        ''' <summary>
        ''' Flattens every country and page-count group into one new list. A path stored under two
        ''' different keys appears twice.
        ''' </summary>
        Public ReadOnly Property PDFFiles() As List(Of String)
            Get
                Dim result As New List(Of String)
                For Each kvp In dicPDFFiles
                    For Each kvp2 In kvp.Value
                        result.AddRange(kvp2.Value)
                    Next
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Merges page-count groups per country, e.g. {"DE":{2:[a],3:[b]}} gives {"DE":[a,b]}.
        ''' </summary>
        Friend ReadOnly Property PDFFilesByCountry() As Dictionary(Of String, List(Of String))
            Get
                Dim result As New Dictionary(Of String, List(Of String))
                For Each kvp In dicPDFFiles
                    If Not result.ContainsKey(kvp.Key) Then
                        result.Add(kvp.Key, New List(Of String))
                    End If
                    For Each kvp2 In kvp.Value
                        result(kvp.Key).AddRange(kvp2.Value)
                    Next
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Merges countries per page count, e.g. {"DE":{2:[a]},"AT":{2:[c]}} gives {2:[a,c]}.
        ''' </summary>
        Friend ReadOnly Property PDFFilesByPageCount() As Dictionary(Of Integer, List(Of String))
            Get
                Dim result As New Dictionary(Of Integer, List(Of String))
                For Each kvp In dicPDFFiles
                    For Each kvp2 In kvp.Value
                        If Not result.ContainsKey(kvp2.Key) Then
                            result.Add(kvp2.Key, New List(Of String))
                        End If
                        result(kvp2.Key).AddRange(kvp2.Value)
                    Next
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Returns the live dictionary, so callers see later additions.
        ''' </summary>
        Friend ReadOnly Property PDFFilesByCountryAndPageCount() As Dictionary(Of String, Dictionary(Of Integer, List(Of String)))
            Get
                Return dicPDFFiles
            End Get
        End Property

        ''' <summary>
        ''' Locks on the dictionary itself so that concurrent adds are serialized; missing country
        ''' and page-count levels are created on demand.
        ''' </summary>
        Public Sub AddPDFFile(ByVal strRecipientCountry As String, ByVal nPageCount As Integer, ByVal strExportFileName As String)
            SyncLock dicPDFFiles
                If Not dicPDFFiles.ContainsKey(strRecipientCountry) Then
                    dicPDFFiles.Add(strRecipientCountry, New Dictionary(Of Integer, List(Of String)))
                End If
                If Not dicPDFFiles(strRecipientCountry).ContainsKey(nPageCount) Then
                    dicPDFFiles(strRecipientCountry).Add(nPageCount, New List(Of String))
                End If
                ' Duplicates are ignored only within the same country and page count; the same
                ' path under another page count is added again.
                If dicPDFFiles(strRecipientCountry)(nPageCount).Contains(strExportFileName) Then
                    Return
                End If
                dicPDFFiles(strRecipientCountry)(nPageCount).Add(strExportFileName)
            End SyncLock
        End Sub
    End Class

    Public Enum enSplitMasterfile
        '31259
        <ComponentModel.Description("Keine")> NoSplit
        <ComponentModel.Description("Seitenanzahl")> SplitByPageCount
        <ComponentModel.Description("Land")> SplitByCountry
        <ComponentModel.Description("Land und Seitenanzahl")> SplitByCountryAndPageCount
    End Enum

    ''' <summary>
    ''' Sets Sequenced to True for an identical run, or if any report's printer is Nothing or does
    ''' not start with "Datei: ". Otherwise Sequenced keeps the value set by the base constructor.
    ''' </summary>
    Public Sub New(ByVal oMassAction As clPrintReportMassAction, ByVal oAdditionalInfos As PrintReportRunnerData, lNumber As Integer, oSetIDs As clRowIdentifier())
        MyBase.New(oMassAction, lNumber, False, oSetIDs)
        If oAdditionalInfos.IdenticalForAllRecipient Then
            Sequenced = True
        End If

        For Each rep In oAdditionalInfos.Reports
            'we need to sequence the reports if a report is left for plugin
            If rep.Printer Is Nothing OrElse Not rep.Printer.StartsWith("Datei: ") Then
                Sequenced = True
                Exit For
            End If
        Next
        moAddInfo = oAdditionalInfos
    End Sub

    ''' <summary>
    ''' Counts items that finished printing across all calls; it is changed only under
    ''' moGarbageCollectorSyncObj.
    ''' </summary>
    Private m_nGcCounter As Integer = 0
    Private moGarbageCollectorSyncObj As Object = New Object()

    ''' <summary>
    ''' Returns the List(Of clPrintJob) it built, which WorkItemSequenced expects as its second
    ''' argument.
    ''' </summary>
    Public Overrides Function WorkItem(ByVal oItem As clRowIdentifier) As Object
        Dim lstPrintJobs As New List(Of clPrintJob)

        Try
            Datablock.SetUniqueID(oItem)
            ' Items from table "20" also load the table "10" row keyed by field "20610". Items
            ' from "7D" also load the convention and its product row.
            If oItem.Table.TableID = "20" Then
                Datablock.SetUniqueID(MakeText(Datablock.GetFieldData("20610")), xtbl.KU.Table.DefaultOwner, "10")
            ElseIf oItem.Table.TableID = "7D" Then
                ' The convention is built from field "7D67C" of the loaded "7D" row. Its Produkt
                ' serves as both key and owner of a table "21" identifier, which is loaded only
                ' when not empty.
                Dim oConvention As New clConvention(Datablock, Datablock.GetRow("7D").FieldData("7D67C").ValueString, Datablock.GetRow("7D").Owner)
                Dim ridVertrag As New clRowIdentifier(oConvention.Produkt, oConvention.Produkt, "21")
                Datablock.SetUniqueID(oConvention.Identifier)
                If Not ridVertrag.IsEmpty Then
                    Datablock.SetUniqueID(ridVertrag)
                End If
            End If

            ' A clRecipient carries extra row identifiers that are loaded into the same Datablock
            ' before any report runs.
            If TypeOf (oItem) Is clRecipient Then
                For Each setID As clRowIdentifier In DirectCast(oItem, clRecipient).SetIDs
                    Datablock.SetUniqueID(setID)
                Next
            End If

            MassAction.FireItemStarted(oItem, _T("Berichtserstellung gestartet"))

            If AdditionalInfos.PrePostScript IsNot Nothing Then
                AdditionalInfos.PrePostScript.BeforeItem(Datablock, oItem)
            End If

            ' Reported as the finish cause when no job ends up in the list; empty-data cases
            ' overwrite it.
            Dim sNoPrintCause As String = _T("Druck nicht möglich: keine Daten")
            ' Starts at -1 so the first report gets index 0, matching the keys of
            ' tmpMassActionReportRunResults and the index given to BeforePrint.
            Dim nIdxReport As Integer = -1
            For Each Rep In moAddInfo.Reports
                nIdxReport += 1

                Dim oPrintJob As New clPrintJob(Datablock, Rep.GetReportID)
                oPrintJob.MassActionRunID = AdditionalInfos.MassActionRunID
                oPrintJob.Output = Rep.Printer
                oPrintJob.ReportData.ParameterCache = moAddInfo.ParameterCache
                If oItem IsNot Nothing Then
                    ' E.g. key "4711", report suffix "A" and SuffixAppend "X" give the suffix
                    ' "4711_A_X"; empty parts add no underscore.
                    oPrintJob.Suffix = oItem.Key & If(IsNotEmpty(Rep.Suffix), "_" & Rep.Suffix, "")
                    If TypeOf (oItem) Is clRecipient AndAlso IsNotEmpty(DirectCast(oItem, clRecipient).SuffixAppend) Then
                        oPrintJob.Suffix &= "_" & DirectCast(oItem, clRecipient).SuffixAppend
                    End If
                    oPrintJob.Recipient = oItem
                    oPrintJob.RecipientSource = Rep.RecipientSource
                End If
                oPrintJob.ArchiveReport = Rep.Archive
                oPrintJob.WithBelegNo = Rep.WithBelegNo
                oPrintJob.DocumentDate = Rep.DocumentDate
                If Rep.FirstPages > 0 Then
                    oPrintJob.FirstPages = Rep.FirstPages
                End If
                oPrintJob.ShowFile = Rep.ShowFile
                oPrintJob.UploadFile = Rep.UploadFile
                oPrintJob.UploadDate = Rep.UploadDate
                ' Nothing for a Date is its default value, so this is true only for a set upload
                ' date, and only when the job has no publish date yet.
                If Not oPrintJob.IsPublishDateSet AndAlso Rep.UploadDate > Nothing Then 'prefer print dialog richtext date over given massaction print dialog date
                    oPrintJob.PublishDate = Rep.UploadDate
                End If

                ' E.g. directory "C:\out\", key "K1" and name "Rechnung" give "C:\out\" &
                ' BeautifyName("K1_Rechnung") & "_" & Rep.Suffix & ".dummy". Trimming "_" removes
                ' a dangling underscore when the name part is empty.
                If Not String.IsNullOrEmpty(Rep.ExportToDir) Then
                    Dim strFileName As String = ""
                    If oItem IsNot Nothing Then
                        strFileName = oItem.Key & "_"
                    End If
                    strFileName &= Coalesce(oPrintJob.ReportData.ArchivePrettyFileName, oPrintJob.ReportData.Name)
                    oPrintJob.ExportFileName = Rep.ExportToDir.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar &
                        BeautifyName(strFileName.Trim("_"c)) & "_" & Rep.Suffix & ".dummy"
                    ' Exact match on this output name; only then is the export directory also
                    ' stored for desired shipping.
                    If oPrintJob.Output = "Datei: Wunschversand" Then
                        oPrintJob.DesiredShippingExportDirectory = Rep.ExportToDir.TrimEnd(Path.DirectorySeparatorChar)
                    End If
                End If

                oPrintJob.ReportData.ParameterCache = moAddInfo.ParameterCache

                ' The checks below read this object after BeforePrint, so they see any changes the
                ' script makes to it.
                Dim massActionPrintRunData As PrintReportRunnerData = AdditionalInfos

                If AdditionalInfos.PrePostScript IsNot Nothing Then
                    AdditionalInfos.PrePostScript.BeforePrint(Datablock, oItem, oPrintJob, nIdxReport, massActionPrintRunData)
                End If

                ' Only the first job of the whole run is rendered. Later jobs skip rendering and
                ' are marked enFinished so WorkItemSequenced prints them from FirstPrintJob.
                If massActionPrintRunData.IdenticalForAllRecipient Then
                    If massActionPrintRunData.FirstPrintJob Is Nothing Then

                        massActionPrintRunData.FirstPrintJob = oPrintJob

                        Dim sErg As String = RunReport(oItem, oPrintJob, nIdxReport)

                        ' Empty data is checked before the error text, so an empty result is
                        ' reported instead of thrown. FirstPrintJob still points to this skipped
                        ' job.
                        If (oPrintJob.ReportData.DataEmpty()) Then
                            sNoPrintCause = _T("Druck nicht möglich: keine Daten")
                            MassAction.FireItemStarted(oItem, sNoPrintCause)
                            Continue For
                        End If

                        If Not String.IsNullOrEmpty(sErg) Then
                            Throw New clLocalizedException("Druck nicht möglich: {0}", sErg)
                        End If
                    End If
                    oPrintJob.Status = clPrintJob.enPrintJobStatus.enFinished
                    lstPrintJobs.Add(oPrintJob)
                Else
                    ' Each job renders on its own. Empty data leaves it out of the list, an error
                    ' text throws, and otherwise it is added whatever status RunReport left.
                    Dim sErg As String = RunReport(oItem, oPrintJob, nIdxReport)
                    If (oPrintJob.ReportData.DataEmpty()) Then
                        sNoPrintCause = _TF("Druck nicht möglich: {0}", sErg)
                        MassAction.FireItemStarted(oItem, sNoPrintCause)
                    ElseIf Not String.IsNullOrEmpty(sErg) Then
                        Throw New clLocalizedException("Druck nicht möglich: {0}", sErg)
                    Else
                        lstPrintJobs.Add(oPrintJob)
                    End If

                End If
            Next

            If lstPrintJobs.Count > 0 Then
                ' This relies on the status enum order, so any job at or past enFinished
                ' counts as created. If none is, no finish event is raised for this item.
                If lstPrintJobs.Where(Function(x) x.Status >= clPrintJob.enPrintJobStatus.enFinished).Any() Then
                    MassAction.FireItemFinished(oItem, _T("Bericht erstellt"), Nothing, lstPrintJobs)
                    ' Without sequencing, printing happens right here, inside the same WorkItem
                    ' call.
                    If Not Sequenced Then
                        WorkItemSequenced(oItem, lstPrintJobs)
                    End If
                End If
            Else
                ' Uses the last recorded no-print cause, or the default no-data text.
                MassAction.FireItemFinished(oItem, sNoPrintCause, Nothing, lstPrintJobs)
            End If

            ' AfterItem is reached only when nothing above threw; the Catch rethrows the exception
            ' unchanged.
            If AdditionalInfos.PrePostScript IsNot Nothing Then
                AdditionalInfos.PrePostScript.AfterItem(Datablock, oItem)
            End If
        Catch ex As Exception
            Throw
        End Try

        Return lstPrintJobs
    End Function

    ''' <summary>
    ''' Returns an error text, or Nothing when the job was handled. Prepared printing results yield
    ''' a per-recipient report; other prepared results, or none, go through LoadAndRunReport.
    ''' </summary>
    Public Function RunReport(ridRecipient As clRowIdentifier, oPrintJob As clPrintJob, nIdxReport As Integer) As String

        Dim oResults As clMassActionSingleReportsMassResultsCollection = AdditionalInfos.tmpMassActionReportRunResults

        If oResults IsNot Nothing AndAlso oResults.ContainsKey(nIdxReport) Then
            Dim oReportRunResults As IReportMassActionRunBase = oResults.Item(nIdxReport)
            If TypeOf (oReportRunResults) Is IReportMassActionPrinting Then
                Dim oReportRunResultSingle As IReport = oResults.GetSingleResult(nIdxReport, ridRecipient, oPrintJob, MassAction.Progress)
                If oReportRunResultSingle IsNot Nothing Then
                    ' The ready report is attached and archiving prepared here, so this job is not
                    ' rendered again.
                    oPrintJob.Report = oReportRunResultSingle
                    oPrintJob.Status = clPrintJob.enPrintJobStatus.enFinished
                    oPrintJob.PrepareForMassReportArchiving(ridRecipient)
                    Return Nothing
                Else
                    ' Fehlermeldung ausgeben, z.B. "Es wurde kein Ergebnisdokument durch den A2A übergeben." 
                    If TypeOf (oReportRunResults) Is clA2AReport AndAlso IsEmpty(DirectCast(oReportRunResults, clA2AReport).A2ATemplateDeclaration.Name) Then
                        ' internal do nothing A2A
                        MassAction.Progress.FireItemFinished(ridRecipient, _T("Datensatz erfolgreich an A2A übergeben."))
                    Else
                        MassAction.Progress.FireItemFinished(ridRecipient, _T("Es wurde kein Ergebnisdokument durch A2A erstellt. Bitte prüfen Sie Abfrage, A2A-Vorlage und Filterbedingungen."))
                    End If
                    ' Returns Nothing here too, so WorkItem does not throw; the job keeps whatever
                    ' status it had.
                    Return Nothing
                End If
            Else
                ' TryCast gives Nothing when the prepared result is not an
                ' IReportPrepareMassActionRun, which matches the unprepared call below.
                Return oPrintJob.LoadAndRunReport(TryCast(oReportRunResults, IReportPrepareMassActionRun), True, AdditionalInfos.ParameterCache)
            End If
        Else
            Return oPrintJob.LoadAndRunReport(Nothing, True, AdditionalInfos.ParameterCache)
        End If
    End Function

    ''' <summary>
    ''' Handles only jobs with status enFinished or later and returns the list it was given. Any
    ''' exception is wrapped in a localized failure.
    ''' </summary>
    Public Overrides Function WorkItemSequenced(ByVal oItem As clRowIdentifier, ByVal oWorkItemReturn As Object) As Object
        Try
            'Wunsch- oder Standardversand oder Datei
            Dim lstPrintJobs As List(Of clPrintJob) = DirectCast(oWorkItemReturn, List(Of clPrintJob))

            Dim addInfo As PrintReportRunnerData = AdditionalInfos

            Dim jobPrinted As Integer = 0
            For Each printJob As clPrintJob In lstPrintJobs
                If printJob.Status >= clPrintJob.enPrintJobStatus.enFinished Then

                    ' Waits MassActionPrintDelay seconds before each finished job; a value of 0 or
                    ' less skips the loop.
                    For i = 1 To Settings.DBProps.MassActionPrintDelay.Value
                        System.Threading.Thread.Sleep(1000)
                    Next

                    ' Identical-run jobs are printed from the first job; PDF collection, the
                    ' per-job event and DisposeReport all happen only in the Else branch.
                    If addInfo.IdenticalForAllRecipient AndAlso addInfo.FirstPrintJob IsNot Nothing Then
                        printJob.PrintIdentialReportToRecipient(addInfo.FirstPrintJob)
                    Else
                        printJob.PublishDate = addInfo.PublishDate
                        printJob.LetterReason = addInfo.LetterReason
                        printJob.PrintReport()

                        ' PDFs are collected unless the job has Versandsperre set and the lock
                        ' action is Collect.
                        If Not printJob.Versandsperre OrElse Settings.DBProps.DistributionLockAction <> clPrintJob.enDistributionLockAction.Collect Then
                            'fix 40085
                            If clArchiveStorage.Exists(printJob.ArchiveFileName) AndAlso printJob.ArchiveFileName.ToLower().EndsWith(".pdf") Then
                                addInfo.AddPDFFile(printJob.RecipientCountry, printJob.PageCount, printJob.ArchiveFileName)
                            ElseIf clArchiveStorage.Exists(printJob.ExportFileName) AndAlso printJob.ExportFileName.ToLower().EndsWith(".pdf") Then
                                addInfo.AddPDFFile(printJob.RecipientCountry, printJob.PageCount, printJob.ExportFileName)
                            End If
                            If printJob.Output.StartsWith("Datei: PDF Export") AndAlso addInfo.OpenMasterFile AndAlso Not IsDebugFlagTrue("DISABLE_38908_INCLUDE_CC_REPORTS_IN_COLLECTION_PDF") Then
                                Dim sPdfFileName As String
                                Dim nPageCount As Integer
                                For Each report In printJob.AdditionalResults
                                    sPdfFileName = String.Empty
                                    nPageCount = printJob.PageCount
                                    ' sPdfFileName is reset to empty just above, so every
                                    ' additional result is exported to a new temporary PDF. The
                                    ' page count then comes from the export metadata instead of
                                    ' the job.
                                    If IsEmpty(sPdfFileName) OrElse Not sPdfFileName.EndsWithCI(".pdf") Then
                                        sPdfFileName = GetTemporaryFileName("pdf", True, "MassAction_AdditionalResult_").BuildUp()
                                        Using oFS As New FileStream(sPdfFileName, FileMode.Create)
                                            report.Export(enExportFormat.PDF, oFS, enExportIntention.Saving)
                                            nPageCount = report.DocumentExportMetaInformation.PageCount
                                        End Using
                                    End If

                                    AdditionalInfos.AddPDFFile(printJob.RecipientCountry, nPageCount, sPdfFileName)
                                Next
                            End If
                        End If

                        ' One event per printed job, carrying its warning if it has one.
                        If String.IsNullOrEmpty(printJob.WarningMessage) Then
                            MassAction.FireItemFinished(oItem, _T("Teildokument Druck/Export/Upload abgeschlossen"), Nothing, lstPrintJobs)
                        Else
                            MassAction.FireItemFinished(oItem, _T("Warnung aufgetreten: ") & printJob.WarningMessage, Nothing, lstPrintJobs)
                        End If

                        ' The report is disposed only after its files have been recorded above.
                        printJob.DisposeReport()
                    End If
                    ' Counts identical-copy jobs as well, so they also trigger the summary below.
                    jobPrinted += 1
                End If
            Next

            If jobPrinted > 0 Then
                ' Jobs are set to enCompleted only when no job has a warning; the loop covers
                ' every job in the list, printed or not.
                Dim strWarnings As String = String.Join(", ", lstPrintJobs.Where(Function(x) x.WarningMessage IsNot Nothing).Select(Function(x) x.WarningMessage).ToArray())
                If String.IsNullOrEmpty(strWarnings) Then
                    For Each printJob In lstPrintJobs
                        printJob.Status = clPrintJob.enPrintJobStatus.enCompleted
                    Next
                    MassAction.FireItemFinished(oItem, _T("Druck/Export/Upload erledigt"), Nothing, lstPrintJobs)
                Else
                    MassAction.FireItemFinished(oItem, _T("Warnung(en) aufgetreten: ") & strWarnings, Nothing, lstPrintJobs)
                End If

                ' The counter must exceed 50 before resetting, so a forced generation-1 collection
                ' runs on the 51st item, the 102nd, and so on.
                SyncLock moGarbageCollectorSyncObj
                    m_nGcCounter += 1
                    If m_nGcCounter > 50 Then
                        m_nGcCounter = 0
                        System.Threading.Thread.Sleep(100)
                        System.GC.Collect(1, GCCollectionMode.Forced)
                        System.GC.WaitForPendingFinalizers()
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Throw New clLocalizedException("Druck/Export/Upload fehlgeschlagen", ex)
        End Try
        Return oWorkItemReturn
    End Function

End Class

''' <summary>
''' Pairs a source type with its ID; PrintReportRunnerData keeps one per run.
''' </summary>
Public Class clPrintJobSource

    Public SourceType As enPrintJobSource
    Public SourceID As String

    Public Sub New(ByVal SourceType As enPrintJobSource, ByVal SourceID As String)
        Me.SourceType = SourceType
        Me.SourceID = SourceID
    End Sub

End Class

''' <summary>
''' Describes one result document: its type, input row index, recipient and a temporary file.
''' </summary>
Public Class clMassActionResultDocInfo
    Public moResultDocType As String
    Public moInputTableRowIndex As Integer
    Public moRecipient As clPossibleObjectsList.clRecipient 'Empfänger    
    Friend moFileName As String 'von A2A als temporär gespeicherte Datei (Word-DOC, RTF, PDF)

    ''' <summary>
    ''' Loads moFileName into a new clBLOB and throws when LoadFile left BinaryData empty.
    ''' </summary>
    Friend Function GetAsClBlob() As clBLOB
        Dim oBlob As New clBLOB()
        Call oBlob.LoadFile(moFileName)

        If oBlob.BinaryData Is Nothing Then
            Throw New mimevel.common.Exceptions.MimevelException("clMassActionResultDocInfo.GetAsClBlob: BinaryData is NULL after LoadFile(" & moFileName & ")")
        End If

        Return oBlob
    End Function
End Class

''' <summary>
''' List of result documents, together with the printing run they came from.
''' </summary>
Class clMassActionResultsList
    Inherits List(Of clMassActionResultDocInfo)
    Public ReportMassActionReport As IReportMassActionPrinting
    ''' <summary>
    ''' Returns the first entry whose recipient equals ridRecipient after casting to
    ''' clRowIdentifier; entries without a recipient are skipped, and Nothing is returned when none
    ''' match.
    ''' </summary>
    Friend Function GetSingleResultDocInfo(ridRecipient As clRowIdentifier) As clMassActionResultDocInfo
        Return Me.Where(Function(x) x.moRecipient IsNot Nothing AndAlso DirectCast(x.moRecipient, clRowIdentifier) = ridRecipient).FirstOrDefault()
    End Function
End Class
