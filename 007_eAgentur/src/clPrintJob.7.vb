' Loads, runs, archives and outputs report print jobs, and provides shared helpers that build and
' run jobs from a report name, map output targets to export formats and file suffixes, and
' normalize printer output specifiers. A job moves through statuses: LoadAndRunSubReport sets
' enLoaded and then enFinished, and PrintReport refuses any job below enFinished before it
' archives, reaching enArchived, and then exports or prints, reaching enPrinted. PreparePrintJob
' configures a new job from caller options, and ExecutePreparedPrintJob runs load, print and
' DisposeReport in that order. PrintIdentialReportToRecipient reuses an already printed job's
' archive file and report for further recipients. GetXML serializes the job's public properties
' and fields through reflection.
Imports System.Xml
Imports System.Windows.Forms
Imports eAgentur.Meldewesen
Imports mimevel.common.Exceptions
Imports mimevel

Partial Public Class clPrintJob
	Inherits clManagedClassWithIdentifier

	''' <summary>
	''' Returns Nothing on success and otherwise a user-facing message, never throwing, because
	''' every exception is caught and turned into a message with the full exception text.
	''' </summary>
	Public Function LoadAndRunSubReport(Optional oParentReport As mdReport.IParentReportInfo = Nothing, Optional strAbweichenderArchivbetreff As String = Nothing, Optional oOriginalReportData As clReportData = Nothing) As String
		Try
            ' The null-conditional means a missing parent or a parent without a cache leaves the
            ' report data's own cache in place.
            If oParentReport?.ParameterCache IsNot Nothing Then ReportData.ParameterCache = oParentReport.ParameterCache
            ' An empty result set stops the job before any archive entry or document number is set
            ' up.
            If ReportData.DataEmpty() Then
                mdTracer.Trace("PrintReport", $"Skip Report '{ReportData.Name}' due to empty result set")
                Return _TF("Der Bericht '{0}' liefert keine Daten und wird daher nicht gedruckt!", ReportData.Name)
            End If

            ' Archive and document number setup runs when a Beleg number is wanted and no receipt
            ' exists yet, or whenever archiving is requested.
            If (WithBelegNo AndAlso Receipt Is Nothing) OrElse ArchiveReport Then
				SetupArchiveAndDocumentNumber(oOriginalReportData)

                ' Applied after SetupArchiveAndDocumentNumber, so that call cannot replace the
                ' caller's subject.
                If strAbweichenderArchivbetreff IsNot Nothing Then Archive.Subject = strAbweichenderArchivbetreff
            End If
			Report = ReportData.LoadReport(Me, oParentReport, oParentReport?.ParameterCache)
            ' The status becomes enLoaded even when LoadReport returned Nothing, and the null
            ' check follows.
            Status = enPrintJobStatus.enLoaded
            If Report Is Nothing Then
                mdTracer.Trace("PrintReport", $"Report '{ReportData.Name}' failed")
                Return _TF("Der Bericht '{0}' konnte nicht erzeugt werden!", ReportData.Name)
            End If

            ' A printer is assigned only for clActiveReport instances whose output starts with
            ' PrinterPrefix and is not the e-letter dispatch print. If SetPrinter fails, the
            ' method returns Nothing, leaving the report unrun and the status at enLoaded.
            If TypeOf (Report) Is clActiveReport AndAlso Not (MakeText(Output).StartsWith(EBriefVersandDruck)) AndAlso Output.StartsWith(PrinterPrefix) Then
                If Not CType(Report, clActiveReport).SetPrinter(Output) Then
                    Return Nothing
                End If
            End If

            If TypeOf (Report) Is clA2AReport Then
                CType(Report, clA2AReport).ParentMetafileReport = ParentMetafileReport
            End If

            ' An empty stationery ID falls back to the report's own, and if
            ' GetStationaryReportIdFromReportID resolves it, the resolved key replaces it.
            ' Otherwise the ID stays as it was.
            If String.IsNullOrEmpty(ReportStationaryID) Then ReportStationaryID = ReportData.StationaryID
            Dim oStationaryReportIdentifier As clRowIdentifier = GetStationaryReportIdFromReportID(DataBlock, ReportStationaryID)
            If oStationaryReportIdentifier IsNot Nothing Then
                ReportStationaryID = oStationaryReportIdentifier.Key
            Else
                oStationaryReportIdentifier = Nothing
            End If

            Report.RunReport()
            ' The page count is only available after RunReport has produced the document.
            PageCount = Report.DocumentExportMetaInformation.PageCount

            Status = enPrintJobStatus.enFinished
            ' Checked again because running the report can leave the result set empty. The status
            ' is already enFinished at this point.
            If ReportData.DataEmpty() Then
                mdTracer.Trace("PrintReport", $"Skip Report '{ReportData.Name}' due to empty result set after RunReport")
                Return _TF("Der Bericht '{0}' liefert kein Ergebnis und wird daher nicht gedruckt!", ReportData.Name)
            End If

            Me.AfterLoadAndRunReport()
            Return Nothing
		Catch ex As Exception
            Return If(ReportData Is Nothing, _T("Der Bericht '<unbekannt>' hat einen Fehler erzeugt!"), _TF("Der Bericht '{0}' hat einen Fehler erzeugt!", ReportData.Name)) & vbCrLf & ex.ToString
		End Try
	End Function

    ''' <summary>
    ''' PrintReport archives first and then exports or prints. With ThrowExceptions it throws a
    ''' wrapped exception, and otherwise it shows the error and returns a message, leaving the
    ''' status at the last step reached.
    ''' </summary>
    Public Function PrintReport(Optional ThrowExceptions As Boolean = False) As String
		mdTracer.Trace("clPrintJob", "PrintReport")
        ' Any status below enFinished is rejected, and enFinished or later passes.
        If Status <> enPrintJobStatus.enFinished AndAlso Status < enPrintJobStatus.enFinished Then
			mdTools.ShowError(_T("Der Druckjob wurde nicht initialisiert und soll gedruckt werden."))
			Return _TF("Der Druckjob '{0}' wurde nicht initialisiert und soll gedruckt werden.", ReportData.Name)
		End If

        Try
            Using mdHourglass.SetHourglass()
                WorkerArchiveReport()

                Status = enPrintJobStatus.enArchived

                WorkerExportOrPrintReport(True, Nothing)

                Status = enPrintJobStatus.enPrinted
                Return Nothing
            End Using
        Catch ex As Exception
            If ThrowExceptions Then
                Throw New MimevelException("clPrintReport.PrintReport Druck fehlgeschlagen", ex)
            Else
                ShowError(ex, "clPrintReport.PrintReport Druck fehlgeschlagen")
                Return $"{_TF("Der Druck/Export/Versand des Berichts '{0}' ist fehlgeschlagen.", ReportData.Name)}" & vbCrLf & ex.ToString
            End If
        End Try
    End Function

	''' <summary>
	''' The original job must already be at least enPrinted. When called on the original job itself,
	''' it only archives. For a follow-up job, the original's archive file becomes this job's
	''' primary archive file, unless the e-service format is MAIL, and the original's Report object
	''' is reused instead of loading it again. Every failure is thrown as a wrapped exception.
	''' </summary>
	Friend Sub PrintIdentialReportToRecipient(originalJob As clPrintJob)
		mdTracer.Trace("clPrintJob", "PrintReport")
        If originalJob.Status <> enPrintJobStatus.enPrinted AndAlso originalJob.Status < enPrintJobStatus.enPrinted Then
            Throw New MimevelException($"Der initiale Druckjob '{ReportData.Name}' ist noch nicht im Status 'gedruckt' oder 'abgeschlossen', soll aber für einen weiteren Empfänger gedruckt werden")
        End If

		Try
            Using mdHourglass.SetHourglass()
                If Me Is originalJob Then
                    ' Originaljob drucken
                    WorkerArchiveReport()
                Else
                    ' Folgejob versenden
                    ' Archivdatei aus erstem Druckjob anhängen
                    If ArchiveReport AndAlso ReportData.EServiceExportFormat <> mdReport.enExportFormat.MAIL Then
                        Archive.PrimaryFile.File = MakeArchivePath(originalJob.ArchiveFileName)
                        Archive.PrimaryFile.Designation = originalJob.ArchiveFileDesignation
                        If IsEmpty(Archive.PrimaryFile.Designation) Then
                            Archive.PrimaryFile.Designation = originalJob.ArchiveFileDesignation
                        End If

                        ' Archived under this job's own archive record, using this job's publish
                        ' date.
                        Archive.Archive(Me.PublishDate)
                    End If
                    Report = originalJob.Report
                End If
                Status = enPrintJobStatus.enArchived

                ' Upload output skips the export or print step, but the status still advances to
                ' enPrinted.
                If Not Output.Equals(UploadExport) Then WorkerExportOrPrintReport(True, Nothing)

                Status = enPrintJobStatus.enPrinted
            End Using
		Catch ex As Exception
            Throw New MimevelException("clPrintReport.PrintIdentialReportToRecipient Druck fehlgeschlagen", ex)
		End Try
	End Sub

	''' <summary>
	''' Releases the additional results, the report, the receipt BLOB and the report data, so the
	''' job cannot be printed again afterwards.
	''' </summary>
	Public Sub DisposeReport(Optional withGC As Boolean = False)
		For Each oResultReport As mdReport.IReport In AdditionalResults
			oResultReport.DisposeObjects()
		Next

        ' Default generation used when there is no report. It matters only when withGC is set.
        Dim generation As Integer = 1

		If Report IsNot Nothing Then
            ' The report's GC generation is read before the reference is dropped, so the later
            ' collection reaches it. For example, a report living in generation 2 leads to
            ' GC.Collect(2), which collects generations 0 through 2.
            If withGC Then generation = GC.GetGeneration(Report)
            Report.DisposeObjects()
			Report = Nothing
		End If

		If Receipt IsNot Nothing Then
            If Receipt.BLOB IsNot Nothing Then Receipt.BLOB.Clear()
            Receipt = Nothing
		End If

		If ReportData IsNot Nothing Then
			ReportData = Nothing
		End If

		If withGC Then
			' DoEvents lets pending UI messages run before the forced collection and the wait for
			' finalizers.
			System.Windows.Forms.Application.DoEvents()
            GC.Collect(generation)
            GC.WaitForPendingFinalizers()
        End If
	End Sub

    ''' <summary>
    ''' Maps an output target constant to an export format. For Excel, XLS, XLSX or CSV from
    ''' lEmailExportFormat is kept and anything else becomes XLS. For example, ExcelExport with PDF
    ''' gives XLS. Mail, upload, preferred-dispatch, standard and unknown targets all pass
    ''' lEmailExportFormat through unchanged.
    ''' </summary>
    Public Shared Function GetExportFormatFromPrinter(strOutput As String, lEmailExportFormat As mdReport.enExportFormat) As mdReport.enExportFormat
        Select Case strOutput
            Case ExcelExport
                Select Case lEmailExportFormat
                    Case mdReport.enExportFormat.XLS, mdReport.enExportFormat.XLSX, mdReport.enExportFormat.CSV
                        Return lEmailExportFormat
                    Case Else
                        Return mdReport.enExportFormat.XLS
                End Select
            Case PDFExport : Return mdReport.enExportFormat.PDF
            Case TIFFExport : Return mdReport.enExportFormat.TIFF
            Case WordExport : Return mdReport.enExportFormat.DOC
            Case HTMLExport : Return mdReport.enExportFormat.HTML
            Case EmailExport, OutlookExport : Return lEmailExportFormat
            Case UploadExport : Return lEmailExportFormat
            Case WunschversandExport : Return lEmailExportFormat
            Case InboxMessage : Return mdReport.enExportFormat.HTML
            Case StandardExport : Return lEmailExportFormat
            Case Else : Return lEmailExportFormat
        End Select

    End Function
    ''' <summary>
    ''' Returns a file extension without a dot. The report type wins over the format for PDF merge
    ''' and meta reports, which give "pdf", and for simple RTF/DOCX reports, which give "rtf". A
    ''' query report exported as XLS or CSV gives "csv", while other reports with CSV give "xls". A
    ''' format not listed returns Nothing.
    ''' </summary>
    Public Shared Function GetExportSuffix(lOutput As mdReport.enExportFormat, lType As mdReport.enReportType) As String
        If lType = mdReport.enReportType.enRT_PDFMerge Then
            Return "pdf"
        ElseIf lType = mdReport.enReportType.enRT_MetaReport Then
            Return "pdf"
        ElseIf lType = mdReport.enReportType.enRT_SimpleRtfOrDocx Then
            Return "rtf"
        Else
            Select Case lOutput
                ' DOC becomes "docx" only when the ExportWordAsDocX setting is on and the report
                ' is not a user Word report.
                Case mdReport.enExportFormat.DOC : If (Settings.DBProps.ExportWordAsDocX.Value AndAlso lType <> mdReport.enReportType.enRT_UserWord) Then Return "docx" Else Return "doc"
                Case mdReport.enExportFormat.MAIL : Return "eml"
                Case mdReport.enExportFormat.HTML : Return "html"
                Case mdReport.enExportFormat.PDF : Return "pdf"
                Case mdReport.enExportFormat.TIFF : Return "tiff"
                Case mdReport.enExportFormat.XLS
                    Select Case lType
                        Case mdReport.enReportType.enRT_Query : Return "csv"
                    End Select
                    Return "xls"
                Case mdReport.enExportFormat.XLSX : Return "xlsx"
                Case mdReport.enExportFormat.CSV
                    Select Case lType
                        Case mdReport.enReportType.enRT_Query : Return "csv"
                        Case Else : Return "xls"
                    End Select
            End Select
        End If

        Return Nothing
    End Function
	''' <summary>
	''' A recipient is built only when table ID, recipient and owner are all non-empty, and
	''' otherwise the job has no recipient.
	''' </summary>
	Public Shared Function PrintReport(oDataBlock As clDataBlock, strName As String, strOutput As String, Optional bArchive As Boolean = False, Optional strTableID As String = "", Optional strRecipient As String = "", Optional strOwner As String = "", Optional bWithBelegNr As Boolean = False, Optional strSuffix As String = "", Optional bShowFile As Boolean = True, Optional AdditionalFillValues As Dictionary(Of String, Object) = Nothing) As clPrintJob
		Dim oRecipient As clRowIdentifier = Nothing
		If IsNotEmpty(strTableID) AndAlso IsNotEmpty(strRecipient) AndAlso IsNotEmpty(strOwner) Then
			oRecipient = New clRowIdentifier(strRecipient, strOwner, TableMap(strTableID))
		End If
        Return PrintReport(oDataBlock, strName, strOutput, bArchive, oRecipient, bWithBelegNr, strSuffix, bShowFile, AdditionalFillValues)
	End Function

    Public Shared Function PrintReport(oDataBlock As clDataBlock, strName As String, strOutput As String, Optional bArchive As Boolean = False, Optional oRecipient As clRowIdentifier = Nothing, Optional bWithBelegNr As Boolean = False, Optional strSuffix As String = "", Optional bShowFile As Boolean = True, Optional AdditionalFillValues As Dictionary(Of String, Object) = Nothing) As clPrintJob
        Return ExecutePreparedPrintJob(PreparePrintJob(oDataBlock, strName, strOutput, bArchive, oRecipient, bWithBelegNr, strSuffix, bShowFile, AdditionalFillValues))
    End Function

    ''' <summary>
    ''' Builds and configures a job without running it. Archiving with a Beleg number requires a
    ''' non-empty suffix, and a missing one is logged and thrown. Only a Nothing output is replaced
    ''' by the default printer, while an empty string is kept.
    ''' </summary>
    Public Shared Function PreparePrintJob(oDataBlock As clDataBlock, strName As String, strOutput As String, Optional bArchive As Boolean = False, Optional oRecipient As clRowIdentifier = Nothing, Optional bWithBelegNr As Boolean = False, Optional strSuffix As String = "", Optional bShowFile As Boolean = True, Optional AdditionalFillValues As Dictionary(Of String, Object) = Nothing) As clPrintJob
        If bArchive Then
            If bWithBelegNr AndAlso strSuffix = "" Then
                LogError("clVBA.PrintReport", _TF("Bericht {0} kann nicht ohne eindeutiges Suffix archiviert werden!", strName))
                Throw New MimevelException(_TF("Bericht {0} kann nicht ohne eindeutiges Suffix archiviert werden!", strName))
            End If
        End If
        If strOutput Is Nothing Then strOutput = GetDefaultPrinter()

        Dim oReportID As clRowIdentifier = GetReportIdentifierFromNameOrID(oDataBlock, strName)
        If oReportID Is Nothing Then Throw New MimevelException(_TF("Der Bericht '{0}' existiert nicht!", strName))

        Dim oPrintJob As New clPrintJob(oDataBlock, oReportID)
        If AdditionalFillValues IsNot Nothing Then
            ' If the new job has no fill values yet, the caller's dictionary is assigned.
            ' Otherwise the caller's entries are merged in and overwrite existing keys.
            If oPrintJob.AdditionalFillValues Is Nothing OrElse oPrintJob.AdditionalFillValues?.Count = 0 Then
                oPrintJob.AdditionalFillValues = AdditionalFillValues
            Else
                For Each kvp As KeyValuePair(Of String, Object) In AdditionalFillValues
                    oPrintJob.AdditionalFillValues(kvp.Key) = kvp.Value
                Next
            End If

            Dim oEMailTo As Object = Nothing
            ' An OverrideEMailTo entry among the fill values sets the e-mail TO recipient.
            If AdditionalFillValues.TryGetValue(OverrideEMailTo, oEMailTo) Then oPrintJob.EmailRecipientTO = MakeText(oEMailTo)
        End If
        oPrintJob.Output = strOutput
        oPrintJob.Recipient = oRecipient
        oPrintJob.Suffix = strSuffix
        oPrintJob.ArchiveReport = bArchive
        oPrintJob.ShowFile = bShowFile
        oPrintJob.WithBelegNo = bWithBelegNr
        oPrintJob.FirstPages = 0
        ' A deferred upload date is taken from the archive send form only for upload output
        ' outside console mode and when that form asks to send later.
        If strOutput = UploadExport AndAlso Not ConsoleOnly AndAlso GetArchiveSendForm().bSendLater Then oPrintJob.UploadDate = GetArchiveSendForm().dSendDate

        Return oPrintJob
    End Function

    ''' <summary>
    ''' Returns Nothing when loading or running fails. The message returned by PrintReport is not
    ''' checked here, so in non-console mode a failed print still returns the job. In console mode
    ''' PrintReport throws instead. The returned job has already been disposed, so its report and
    ''' report data are Nothing.
    ''' </summary>
    Public Shared Function ExecutePreparedPrintJob(oPrintJob As clPrintJob) As clPrintJob
        Dim strError As String = oPrintJob.LoadAndRunReport(ConsoleOnly)
        If IsNotEmpty(strError) Then
            Trace(_T("Fehler beim Drucken") & vbCrLf & strError)
            Return Nothing
        End If
        oPrintJob.PrintReport(ConsoleOnly)
        oPrintJob.DisposeReport()
        Return oPrintJob
    End Function

    ''' <summary>
    ''' Runs another report, looked up by name only, in this job's data block. It shares this job's
    ''' parameter cache and copies its sender, letter reason and distribution-lock override. It
    ''' returns the new job's document number, or Nothing if loading or running failed.
    ''' </summary>
    Public Function PrintAdditionalReport(strName As String, strOutput As String, Optional bArchive As Boolean = False, Optional strTableID As String = "", Optional strRecipient As String = "", Optional strOwner As String = "", Optional bWithBelegNr As Boolean = False, Optional strSuffix As String = "", Optional bShowFile As Boolean = True) As String
		If bArchive Then
			If bWithBelegNr AndAlso strSuffix = "" Then
				LogError("clPrintJob.PrintAdditionalReport", "Bericht '" & strName & "' sollte ohne eindeutiges Suffix archiviert werden!")
				Throw New MimevelException("Bericht '" & strName & "' kann nicht ohne eindeutiges Suffix archiviert werden!")
			End If
		End If
		If strOutput Is Nothing Then strOutput = GetDefaultPrinter()
		Dim oReportID As clRowIdentifier = mdReport.GetReportIdentifierFromName(DataBlock, strName)
		If oReportID Is Nothing Then Throw New MimevelException("Bericht '" & strName & "' nicht vorhanden!")
		Dim oRecipient As clRowIdentifier = Nothing
		If Not String.IsNullOrEmpty(strTableID) AndAlso Not String.IsNullOrEmpty(strRecipient) AndAlso Not String.IsNullOrEmpty(strOwner) Then
            oRecipient = New clRowIdentifier(strRecipient, strOwner, TableMap(strTableID))
        End If

        Dim oPrintJob As New clPrintJob(DataBlock, oReportID)
		oPrintJob.ReportData.ParameterCache = ReportData.ParameterCache
        oPrintJob.Output = strOutput
        oPrintJob.Recipient = oRecipient
		oPrintJob.Suffix = strSuffix
        oPrintJob.ArchiveReport = bArchive
        oPrintJob.ShowFile = bShowFile
        oPrintJob.WithBelegNo = bWithBelegNr
        oPrintJob.FirstPages = 0
        oPrintJob.AllowDistributionLockOverride = Me.AllowDistributionLockOverride
        oPrintJob.Sender = Me.Sender
        oPrintJob.LetterReason = Me.LetterReason
		Dim stror As String = oPrintJob.LoadAndRunReport(False)
		If Not String.IsNullOrEmpty(stror) Then
			Trace("Fehler beim Drucken" & vbCrLf & stror)
			Return Nothing
		End If
        oPrintJob.PrintReport()
        oPrintJob.DisposeReport()
        Return oPrintJob.Documentnumber
    End Function

    ' XML Export
	Public Function GetXML() As String
		Dim oDoc As New XmlDocument
        Dim oRoot As XmlElement = oDoc.CreateElement("xml")
        oDoc.AppendChild(oRoot)
		Dim oPop As XmlElement
		For Each oProp As System.Reflection.PropertyInfo In Me.GetType.GetProperties()
			Dim oAttrs() As Object = oProp.GetCustomAttributes(False)
			If oAttrs.Length > 0 AndAlso (TypeOf (oAttrs(0)) Is NonSerializedAttribute OrElse TypeOf (oAttrs(0)) Is Xml.Serialization.XmlIgnoreAttribute) Then
				Continue For
			End If

			Dim strValue As String = GetXMLValue(oProp.GetValue(Me, Nothing))
			If Not String.IsNullOrEmpty(strValue) Then
				oPop = oDoc.CreateElement(oProp.Name)
				oRoot.AppendChild(oPop)
				oPop.InnerText = strValue
			End If
        Next

        For Each oField As System.Reflection.FieldInfo In Me.GetType.GetFields()
            Dim oAttrs() As Object = oField.GetCustomAttributes(False)
            If oAttrs.Length > 0 AndAlso TypeOf (oAttrs(0)) Is NonSerializedAttribute Then
                Continue For
            End If

            Dim strValue As String = GetXMLValue(oField.GetValue(Me))
            If Not String.IsNullOrEmpty(strValue) Then
                oPop = oDoc.CreateElement(oField.Name)
                oRoot.AppendChild(oPop)
                oPop.InnerText = strValue
            End If
        Next

        Return oDoc.OuterXml
	End Function

	''' <summary>
	''' Returns Nothing for unsupported types, for dates not after DateTime.MinValue and for
	''' archives not yet archived, so GetXML omits those members.
	''' </summary>
	Private Function GetXMLValue(o As Object) As String
		' String is tested before IEnumerable, because a string is enumerable and would otherwise
		' be written as comma-separated characters.
		If TypeOf (o) Is String Then
			Return CType(o, String)
		ElseIf TypeOf (o) Is Boolean Then
			Return o.ToString
		ElseIf TypeOf (o) Is Integer Then
			Return o.ToString
		ElseIf TypeOf (o) Is Date Then
			If CType(o, Date) > System.DateTime.MinValue Then
				Return CType(o, Date).ToString
			End If
		ElseIf TypeOf (o) Is clRowIdentifier Then
			Return o.ToString
        ElseIf TypeOf (o) Is clArchive Then
            With CType(o, clArchive)
				' An archived entry is written as TableID_TargetOwner_ID.
				If .Archived Then Return .Identifier.TableID & "_" & .TargetOwner & "_" & .ID
            End With
		ElseIf TypeOf (o) Is System.Collections.IEnumerable Then
			' Items are converted with MakeText and joined with commas. An empty collection yields
			' an empty string, which GetXML omits.
			Dim oList As System.Collections.IEnumerable = o : Dim strValue As String = ""
			For Each oitem As Object In oList
                If Not String.IsNullOrEmpty(strValue) Then strValue &= ","
                strValue &= MakeText(oitem)
            Next
			Return strValue
		ElseIf TypeOf (o) Is clReportData Then
			Return CType(o, clReportData).Name
		End If
		Return Nothing
	End Function

	''' <summary>
	''' An explicit output is returned unchanged. Otherwise a specific printer is used when the
	''' UseSpecificPrinter flag and a name are both present, and FixOutputSpecifier fills in
	''' anything still empty.
	''' </summary>
	Private Function GetDefaultOutputSpecifier(Output As String) As String
		If Not String.IsNullOrEmpty(Output) Then Return Output

		If ReportData IsNot Nothing Then
			If (ReportData.PrintFlags And mdReport.enPrintFlags.UseSpecificPrinter) > 0 AndAlso Not String.IsNullOrEmpty(ReportData.SpecificPrinter) Then
				Output = ReportData.SpecificPrinter
			End If
			Output = FixOutputSpecifier(Output)
			' Options are appended only to printer outputs when any print flag is set, and never
			' when a conflicting option is already present. For example, PrinterPrefix & "X" with
			' only the Duplex flag becomes PrinterPrefix & "X;duplex", and no color option is
			' added.
			If (Output.StartsWith(PrinterPrefix) AndAlso ReportData.PrintFlags > 0) Then
				If Not Output.Contains(";simplex") AndAlso Not Output.Contains(";duplex") Then
					Output &= IIf((ReportData.PrintFlags And mdReport.enPrintFlags.Duplex) > 0, ";duplex", "")
				End If
				If Not Output.Contains(";color") AndAlso Not Output.Contains(";bw") Then
					Output &= IIf((ReportData.PrintFlags And mdReport.enPrintFlags.Color) > 0, ";color", "")
				End If
				mdTracer.TraceDebug("GetDefaultOutputSpecifier: changed Output specifier to:" & Output)
			End If
		End If

		Return Output
	End Function

	''' <summary>
	''' An empty output falls back to PDF export when there is no main form. Otherwise it falls back
	''' to the current or default printer, read through Invoke on the main form's thread.
	''' </summary>
	Public Shared Function FixOutputSpecifier(Output As String) As String
		If String.IsNullOrEmpty(Output) Then
            If frmMain.GetInstance Is Nothing Then
                Output = PDFExport
            Else
                Output = frmMain.GetInstance().Invoke(Function() If(CurrentPrinter?.ToString(), ucPrinterCombo.GetDefaultPrinter()))
            End If
        End If
        ' A match assumes the output starts with PrinterPrefix. The kept length, m.Index + 13,
        ' covers the printer name plus " (umgeleitet " and drops the number. The first installed
        ' printer starting with that text is used, and the options after the match are kept. For
        ' example, "HP (umgeleitet 3);duplex" becomes the installed "HP (umgeleitet 7)" followed
        ' by ";duplex".
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Output, " \(umgeleitet [0-9\*]+\)")
        If m.Success Then
            Dim strPrinter As String = Output.Left(m.Index + 13)
            strPrinter = strPrinter.Substring(PrinterPrefix.Length)
            For Each printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                If printer.StartsWith(strPrinter) Then
                    Dim strNewOutput As String = PrinterPrefix & printer & Output.Substring(m.Index + m.Length)
                    mdTracer.TraceDebug($"Modifying output from '{Output}' to: '{strNewOutput}' ")
                    Output = strNewOutput
                    Exit For
                End If
            Next
        End If

        Return Output
    End Function

	''' <summary>
	''' Read-only view of the letter recipients list. Its XmlIgnore attribute keeps it out of
	''' GetXML.
	''' </summary>
	<Xml.Serialization.XmlIgnore()>
	Public ReadOnly Property ResultLetterRecipientsList As List(Of clLetterRecipientInfo)
		Get
			Return Me.moLetterRecipientsList
		End Get
	End Property

End Class
