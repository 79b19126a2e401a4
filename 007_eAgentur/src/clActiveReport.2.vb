' Builds, loads and outputs ActiveReports reports for one print job, either as a section report or
' as a page report, chosen by the report type read from the fill basis row. The constructor
' creates an empty report object and loads a hex-encoded layout through SetHexString, which
' rewrites legacy VBScript event code into VB.NET handlers that call GetControl. It then patches
' date formats and sets the query. During rendering, FetchData caches each fetched row so that
' GetField can answer script calls with the current row, a group header's stored values, or the
' previous row inside a group footer. Finished documents go out through Print, which routes
' printer selection through the shared SetPrinter parsers, or as a stacked metafile, an HTML mail
' view, or per-page metafiles built via PDF.
Imports System.Drawing.Imaging
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.Export.Excel.Section
Imports GrapeCity.ActiveReports.Export.Html.Section
Imports GrapeCity.ActiveReports.Export.Image.Tiff.Section
Imports GrapeCity.ActiveReports.Export.Pdf.Enums
Imports GrapeCity.ActiveReports.Export.Pdf.Section
Imports GrapeCity.ActiveReports.Export.Word.Section
Imports GrapeCity.ActiveReports.PageReportModel
Imports GrapeCity.ActiveReports.Rendering.IO
Imports GrapeCity.ActiveReports.SectionReportModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports System.Xml
Imports eAgentur.mdDeEncode
Imports GrapeCity.ActiveReports.Data
Imports GrapeCity.ActiveReports.Document.Section
Imports GrapeCity.ActiveReports.Printing


Partial Public Class clActiveReport
	Inherits mdReport.clReportBase
	Implements mdReport.IEmailReport
	Implements mdReport.IParentReportInfo
	Implements mdReport.IExportPageAsEMF
	Implements IDisposable
	''' <summary>
	''' Row identifier of the fill basis row, stored from the Clone result in the constructor.
	''' </summary>
	Private moFillBasis As clRowIdentifier

	Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)

		MyBase.New(oDataBlock)

		Me.moJob = oJob
		' The type must be set before InitializeComponent, because that method selects on
		' ReportType to decide whether a SectionReport or a PageReport is created. Every later
		' step works on that object.
		Me._ReportType = oFillBasis.FieldData("90801", Nothing).ValueInteger
		InitializeComponent()

		Me.moFillBasis = oFillBasis.Identifier.Clone

		mdTracer.Trace("clActiveReport-Timing: clActiveReport.New() ", "", "")

		SetDummyPrinter()

		mdTracer.Trace("clActiveReport-Timing:  -> nach SetDummyPrinter", "", "")

		If oParameterCache IsNot Nothing Then
			Me.ParameterCache = oParameterCache
		End If

		' When both a cache argument and a parent are given, the parent's cache wins because it is
		' assigned second. A nested report sits one level below its parent.
		If oParentReport IsNot Nothing Then
			Me.ParameterCache = oParentReport.ParameterCache
			Me.ReportLevel = oParentReport.ReportLevel + 1
		End If

		Select Case ReportType

			Case mdReport.enReportType.enRT_ActiveReports

				' An empty layout field produces a blank section report with only a Detail section
				' and a VB.NET script. The constructor returns here, so name, header, footer and
				' query are never set for such a report.
				If mdTypes.MakeText(oFillBasis.FieldData("90800", Nothing).ValueString) = "" Then
					Dim oSet As New GrapeCity.ActiveReports.SectionReportModel.Detail
					oSet.Name = "Detail"
					Me.SectionReport.Sections.Add(oSet)
					Me.SectionReport.PrintWidth = 8.2!
					Me.SectionReport.ScriptLanguage = "VB.NET"
					Me.SectionReport.Script = "'VB.NET"
					Return
				End If
				SetHexString(oFillBasis.FieldData("90800", Nothing).ValueString)
				Me.SectionReport.Document.Name = oFillBasis.FieldData("90001", Nothing).ValueString
				Me.SectionReport.Name = mdTools.BeautifyName(oFillBasis.FieldData("90001", Nothing).ValueString, True)
			Case mdReport.enReportType.enRT_ActivePageReports
				' For a page report, an empty layout keeps the default layout loaded by
				' InitializeComponent, and the constructor also returns early.
				If mdTypes.MakeText(oFillBasis.FieldData("90800", Nothing).ValueString) = "" Then
					Return
				End If
				SetHexString(oFillBasis.FieldData("90800", Nothing).ValueString)
		End Select

		Me.Name = mdTools.BeautifyName(oFillBasis.FieldData("90001", Nothing).ValueString, True)

		Me.HeaderReport = oFillBasis.FieldData("90006", Nothing).ValueString
		Me.FooterReport = oFillBasis.FieldData("90007", Nothing).ValueString
		mbThumbExists = Not String.IsNullOrEmpty(oFillBasis.FieldData("90811", Nothing).ValueString)
		' Date format and header/footer patching apply only to section reports, and only when a
		' data block exists. Without a data block no query is set at all.
		If Not Me.DataBlock Is Nothing Then
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					FixDateFields()
					FixHeaderAndFooter()
			End Select

			Dim strSQL As String = oFillBasis.FieldData("90003", Nothing).ValueString
			' If SetSQL throws, the faulty query text is shown with the error and a one-column
			' fallback query is set. The report therefore still renders, and its single field
			' carries the message instead of failing.
			Try
				SetSQL(strSQL, oFillBasis.FieldData("90004", Nothing).ValueString, moJob.Documentnumber, bNonInteractive)
			Catch ex As Exception
				mdTools.ShowError(ex, mdGlobals._T("Die Abfrage des Berichts konnte nicht gesetzt werden, bitte korrigieren Sie die Abfrage:", Nothing) & vbCrLf & vbCrLf & strSQL, True)
				SetSQL("select Fehler='Query ist fehlerhaft'", Nothing, Nothing, True)
			End Try
		End If

	End Sub

	''' <summary>
	''' Walks every text box in every section. A box with no format whose data field maps to a date
	''' or timestamp field gets dd.MM.yyyy. A box that already uses one of four day-month-year
	''' patterns is rewritten to uppercase MM with dots, because in .NET format strings lowercase mm
	''' means minutes, so dd/mm/yyyy would print the minute where the month belongs.
	''' </summary>
	Private Sub FixDateFields()

		For Each oSection As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
			For Each oControl In oSection.Controls
				If TypeOf oControl Is GrapeCity.ActiveReports.SectionReportModel.TextBox Then
					Dim oTextBox As GrapeCity.ActiveReports.SectionReportModel.TextBox = DirectCast(oControl, GrapeCity.ActiveReports.SectionReportModel.TextBox)

					If String.IsNullOrEmpty(oTextBox.OutputFormat) Then
						If Not String.IsNullOrEmpty(oTextBox.DataField) Then
							' Text boxes bound to names the field map does not know get an empty
							' id here and are left unformatted.
							Dim strFieldId As String = FieldMap.FieldIDbyRealName(oTextBox.DataField)
							If Not String.IsNullOrEmpty(strFieldId) Then
								Dim enType As mdFieldmap.enFieldType = FieldMap(strFieldId).FieldType
								If enType = mdFieldmap.enFieldType.enDate OrElse enType = mdFieldmap.enFieldType.enTimeStamp Then
									oTextBox.OutputFormat = "dd.MM.yyyy"
								End If
							End If
						End If
					Else
						' Slash and dot variants with a four-digit year both end as dd.MM.yyyy,
						' and the two-digit-year variants end as dd.MM.yy.
						If oTextBox.OutputFormat.EqualsCI("dd/mm/yyyy") Then
							oTextBox.OutputFormat = "dd.MM.yyyy"
						End If
						If oTextBox.OutputFormat.EqualsCI("dd.mm.yyyy") Then
							oTextBox.OutputFormat = "dd.MM.yyyy"
						End If
						If oTextBox.OutputFormat.EqualsCI("dd/mm/yy") Then
							oTextBox.OutputFormat = "dd.MM.yy"
						End If
						If oTextBox.OutputFormat.EqualsCI("dd.mm.yy") Then
							oTextBox.OutputFormat = "dd.MM.yy"
						End If
					End If
				End If
			Next
		Next

	End Sub

	Private Sub InitializeComponent()
		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				Me.SectionReport = New GrapeCity.ActiveReports.SectionReport
				Me.SectionReport.ScriptLanguage = "VB.NET"
				Me.SectionReport.PageSettings.PaperKind = GrapeCity.ActiveReports.Printing.PaperKind.A4
				Me.SectionReport.PageSettings.Margins.Top = 0.0F
				Me.SectionReport.PageSettings.Margins.Bottom = 0.0F
				Me.SectionReport.PageSettings.Margins.Left = 0.0F
				Me.SectionReport.PageSettings.Margins.Right = 0.0F
				Me.SectionReport.PageSettings.Orientation = GrapeCity.ActiveReports.Document.Section.PageOrientation.Portrait
				Me.SetDummyPrinter()
			Case mdReport.enReportType.enRT_ActivePageReports
				PageReport = New GrapeCity.ActiveReports.PageReport
				Dim stream As New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("eAgentur.DefaultPageReport.xml"))
				PageReport.Load(stream)
		End Select
	End Sub

	''' <summary>
	''' Returns a field value by name for report scripts. The name is lowercased to match the
	''' lowercase keys that FetchData stores. While a group header is formatting, the value comes
	''' from the dictionary in the current group section's Tag, and a name missing there gives
	''' Nothing. In a group footer the value comes from the row cached before the latest fetch. In
	''' every other case, including a group header whose Tag holds no dictionary, the live report
	''' field is read, and DBNull or a Nothing field returns Nothing.
	''' </summary>
	Public Function GetField(strFieldName As String) As Object
		strFieldName = strFieldName.ToLower

		Try
			' FormatingSection may be Nothing. The null-conditional then yields no type, no Case
			' matches, and the live field is read.
			Select Case moReportEventHandler.FormatingSection?.Type
				Case GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader
					If moCurrentGroupSection IsNot Nothing Then
						Dim oGroupValues As Dictionary(Of String, Object) = TryCast(moCurrentGroupSection.Tag, Dictionary(Of String, Object))
						If oGroupValues Is Nothing Then
							'Erste Row
						Else
							Dim oValue As Object = Nothing
							oGroupValues.TryGetValue(strFieldName, oValue)
							Return oValue
						End If
					End If
				Case GrapeCity.ActiveReports.Document.Section.SectionType.GroupFooter
					' The dictionary indexer throws for a name missing from the footer cache.
					' After only one fetch the cache itself is still Nothing, since FetchData
					' copied the then-unset previous cache into it, so that access throws too.
					' Both cases reach the handler below.
					Return moLastButOneRowCacheForGroupFooter(strFieldName)
			End Select

			Dim oField As GrapeCity.ActiveReports.Data.Field = SectionReport.Fields(strFieldName)
			If oField Is Nothing OrElse IsDBNull(oField.Value) Then
				Return Nothing
			Else
				Return oField.Value
			End If
		Catch ex As Exception
			' The error is shown to the user and then rethrown, so the calling script still sees
			' the failure.
			mdTools.ShowError(ex, _TF("Das Feld ""{0}"" wurde nicht gefunden.", mdTypes.MakeText(strFieldName)), True)
			Throw
		End Try
	End Function

	''' <summary>
	''' Target of converted VBScript: SetHexString turns rpt.sections("Detail").controls("Txt") into
	''' GetControl("Detail","Txt"). With no control name, the section itself is returned. A missing
	''' section or control throws, a message naming both is shown, and the exception is rethrown.
	''' </summary>
	Public Function GetControl(strSection As String, Optional strControlName As String = Nothing) As Object
		Try
			Dim oSection As Object = Me.SectionReport.Sections(strSection)

			If oSection Is Nothing Then
				Throw New Exception("Section does not exist.")
			End If

			If mdTools.IsNotEmpty(strControlName) Then
				Dim oControl As Object = SectionReport.Sections(strSection).Controls(strControlName)

				If oControl Is Nothing Then
					Throw New Exception("Control does not exist.")
				End If

				Return oControl
			End If

			Return oSection
		Catch ex As Exception
			mdTools.ShowError(ex, _TF("Das Element ""{1}"" in der Sektion ""{0}"" wurde nicht gefunden.", mdTypes.MakeText(strSection), mdTypes.MakeText(strControlName)), True)
			Throw
		End Try
	End Function

	''' <summary>
	''' Loads a layout given as a hex string through clBLOB. For section reports the XML goes into a
	''' DOM first, so legacy VBScript can be converted and chart data sources patched; it is then
	''' saved back to a stream and fed to LoadLayout. Page reports load straight from the blob
	''' stream. Any failure is shown and not rethrown, so the constructor carries on.
	''' </summary>
	Public Sub SetHexString(strHexString As String)

		Dim oBLOB As New clBLOB
		Dim oXMLDoc As XmlDocument
		Dim oStream As MemoryStream
		Dim oXMLRead As XmlReader
		Dim chHexDoc As String = ""
		Dim bReplacedOption As Boolean = False

		oBLOB.HexString = strHexString

		Try
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					oXMLDoc = New XmlDocument
					oStream = New MemoryStream
					oXMLDoc.Load(oBLOB.Stream)

					'VBScript-Elemente umwandeln
					If oXMLDoc.DocumentElement.Attributes.GetNamedItem("ScriptLang").Value = "VBScript" Then

						' Only a layout marked VBScript is converted: the attribute is switched to
						' VB.NET, and each Script element's code is rewritten and gathered into
						' chHexDoc. A layout lacking the ScriptLang attribute throws at the check
						' above and ends in the Catch below.
						bReplacedOption = True

						oXMLDoc.DocumentElement.Attributes.GetNamedItem("ScriptLang").Value = "VB.NET"

						For Each eScriptElement As XmlElement In oXMLDoc.DocumentElement.GetElementsByTagName("Script")
							Dim chActSection As String
							Dim chActCode As String

							chActCode = eScriptElement.InnerText.Trim
							chActCode = mdToolsPrivate.Replace(chActCode, "option explicit", "", StringComparison.InvariantCultureIgnoreCase)
							' Scripts under a section element are prefixed with that section's
							' name run through BeautifyName. Any other script uses ActiveReport as
							' its prefix.
							If eScriptElement.ParentNode.Name.EqualsCI("section") Then
								chActSection = mdTools.BeautifyName(eScriptElement.ParentNode.Attributes("Name").Value, True)
							Else
								chActSection = "ActiveReport"
							End If

							' Old event names become handler names built from the prefix. For a
							' prefix Detail, OnFormat becomes Detail_Format and OnBeforePrint
							' becomes Detail_BeforePrint, with case ignored in the match.
							chActCode = mdToolsPrivate.Replace(chActCode, "onreportstart", chActSection & "_ReportStart", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onreportstop", chActSection & "_ReportStop", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onpagestart", chActSection & "_PageStart", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onpagestop", chActSection & "_PageStop", StringComparison.InvariantCultureIgnoreCase)

							chActCode = mdToolsPrivate.Replace(chActCode, "Ondatainitialize", chActSection & "_DataInitialize", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onformat", chActSection & "_Format", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onbeforeprint", chActSection & "_BeforePrint", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onafterprint", chActSection & "_AfterPrint", StringComparison.InvariantCultureIgnoreCase)

							' Collection access on rpt becomes a GetControl call taking section
							' and control as two arguments.
							chActCode = mdToolsPrivate.Replace(chActCode, "rpt.sections(", "GetControl(", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, ").controls(", ",", StringComparison.InvariantCultureIgnoreCase)

							' Each non-empty script is appended under a '----- prefix line, so the
							' combined script keeps one block per source element.
							If Not String.IsNullOrEmpty(chActCode) Then
								chHexDoc = chHexDoc & "'----- " & chActSection & vbCrLf
								chHexDoc = chHexDoc & chActCode & vbCrLf
							End If
						Next

					End If

					' Patching must happen on the DOM before it is serialized, because LoadLayout
					' reads only the saved stream.
					PreLoadPatchReportXml(oXMLDoc)

					oXMLDoc.Save(oStream)
					' Rewinds the stream just written by Save so the reader starts at the first
					' byte. Without this, the reader would start at the end and find no document.
					oStream.Position = 0
					oXMLRead = New XmlTextReader(oStream)

					SectionReport.LoadLayout(oXMLRead)
				Case mdReport.enReportType.enRT_ActivePageReports
					Dim reader As New StreamReader(oBLOB.Stream)
					PageReport.Load(reader)
			End Select

			' FixImages runs after loading and only for converted VBScript layouts. The combined
			' script then replaces the layout's script, and only when some code was collected.
			If bReplacedOption Then
				FixImages()
			End If

			If Not String.IsNullOrEmpty(chHexDoc) Then
				Me.SectionReport.Script = chHexDoc
			End If

		Catch ex As Exception
			mdTools.ShowError(ex, Nothing, True)
		End Try

	End Sub

	''' <summary>
	''' Row caches for GetField, all keyed by lowercase field name: FetchData moves the last row
	''' cache into the group-footer cache before filling a new one. moCurrentGroupSection is the
	''' group header whose Tag GetField reads.
	''' </summary>
	Dim moLastRowCache As Dictionary(Of String, Object)
	Dim moLastButOneRowCacheForGroupFooter As Dictionary(Of String, Object)
	Dim moLastDetailRowCache As Dictionary(Of String, Object)
	Dim moCurrentGroupSection As GrapeCity.ActiveReports.SectionReportModel.Section

	Private mstrOutput As String

	''' <summary>
	''' Applies a printer description string to an ActiveReports printer. "Drucker: Auswahldialog"
	''' opens the print dialog preset to the default printer and returns False when the dialog is
	''' not confirmed. "Drucker: Standarddrucker" selects the default printer. A name starting with
	''' c_strEmptyLayoutPrinter clears the printer name and sets a 10 by 10 custom paper size.
	''' Anything else is a printer name followed by semicolon options. Every path except a cancelled
	''' dialog returns True.
	''' </summary>
	Public Shared Function SetPrinter(Document As GrapeCity.ActiveReports.Printing.Printer, strPrinter As String) As Boolean
		Dim strPrinterName As String
		Dim strOutput As String

		Dim strPrinterParts As String()

		mdTracer.Trace("clActiveReport-Timing: SetPrinter start. strPrinter =" & strPrinter, "", "")

		'--------------------------------------------------------------
		'define printer

		strPrinterParts = mdToolsPrivate.Mid(strPrinter, 10, Integer.MaxValue).Split(New Char() {";"c}, StringSplitOptions.None)
		' The text from position 10 on is split at semicolons, and its first piece is the printer
		' name. The option checks below search the whole lowercased string, so options may follow
		' the name in any order.
		strPrinterName = strPrinterParts(0)

		If strPrinter.StartsWith("Drucker: Auswahldialog") Then
			Dim oPD As New System.Windows.Forms.PrintDialog()
			If Not oPD.PrinterSettings.PrinterName = clDefaultPrinterManager.GetDefaultPrinterName Then
				oPD.PrinterSettings.PrinterName = clDefaultPrinterManager.GetDefaultPrinterName
			End If
			oPD.PrinterSettings = oPD.PrinterSettings
			oPD.UseEXDialog = True
			oPD.AllowPrintToFile = False
			oPD.AllowCurrentPage = False
			oPD.AllowSelection = False
			oPD.AllowSomePages = True
			If oPD.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
				Return False
			End If
		ElseIf strPrinter.StartsWith("Drucker: Standarddrucker") Then
			Document.PrinterSettings.PrinterName = clDefaultPrinterManager.GetDefaultPrinterName
		ElseIf strPrinterName.StartsWith(c_strEmptyLayoutPrinter) Then
			Document.PrinterSettings.PrinterName = String.Empty
			Document.PrinterSettings.DefaultPageSettings.PaperSize = New GrapeCity.ActiveReports.Printing.PaperSize("Custom", 10, 10)
			mdTracer.Trace("clActiveReport-Timing: SetPrinter 2a ", "", "")
		Else
			Document.PrinterSettings.PrinterName = strPrinterName
			mdTracer.Trace("clActiveReport-Timing: SetPrinter 2 ", "", "")
			' Options are matched as substrings of the lowercased string. For example,
			' ";Duplex;Tray2;Copies3" gives vertical duplex, paper source index 2 (when the
			' printer has at least three sources) and three collated copies.
			strOutput = strPrinter.ToLower
			'--------------------------------------------------------------
			'set duplex
			Try
				' Duplex or simplex is applied only when the printer reports duplex support, and
				' duplex wins when both words appear. A failure is traced and the remaining setup
				' continues.
				If strOutput.Contains(";duplex") OrElse strOutput.Contains(";simplex") Then
					If Document.PrinterSettings.CanDuplex Then
						If strOutput.Contains(";duplex") Then
							Document.PrinterSettings.Duplex = GrapeCity.ActiveReports.Printing.Duplex.Vertical
						ElseIf strOutput.Contains(";simplex") Then
							Document.PrinterSettings.Duplex = GrapeCity.ActiveReports.Printing.Duplex.Simplex
						End If
					End If
				End If
			Catch ex As Exception
				mdTracer.Trace("clActiveReport-Error: Exception when setting duplex. strPrinter=" & strPrinter & vbCrLf & "Exception:" & ex.ToString, "", "")
			End Try
			'--------------------------------------------------------------
			'set color (only if printer supports color and the output names a color setting)
			Try
				' When both words appear, color wins. A failure here is only traced.
				If strOutput.Contains(";color") OrElse strOutput.Contains(";bw") Then
					If Document.PrinterSettings.SupportsColor Then
						If strOutput.Contains(";color") Then
							Document.DefaultPageSettings.Color = True
						ElseIf strOutput.Contains(";bw") Then
							Document.DefaultPageSettings.Color = False
						End If
					End If
				End If
			Catch ex As Exception
				mdTracer.Trace("clActiveReport-Error: Exception when setting color. strPrinter=" & strPrinter & vbCrLf & "Exception:" & ex.ToString, "", "")
			End Try
			If strOutput.Contains(";tray") Then

				Dim PaperSourceFound As Boolean = False
				' Every paper source index whose ";trayN" text appears is applied in ascending
				' order, so the highest matching index stays. Because matching is by substring,
				' ";tray12" also matches index 1, and index 12 then overrides it if the printer
				' has that many sources. No match leaves the source unchanged and only logs a
				' warning.
				For i = 0 To Document.PrinterSettings.PaperSources.Count - 1
					If strOutput.Contains(";tray" & i.ToString) Then
						Document.DefaultPageSettings.PaperSource = Document.PrinterSettings.PaperSources(i)
						PaperSourceFound = True
					End If
				Next

				If Not PaperSourceFound Then
					mdTracer.TraceWarn("Printer does not have tray specified in output. Ignoring tray selection. strOutput=" & strPrinter)
				End If
			End If

			' Only the digits 1 to 9 are checked, and the last matching one is kept. A bare
			' ";copies" only turns collation on.
			If strOutput.Contains(";copies") Then
				Document.PrinterSettings.Collate = True
				For i As Short = 1 To 9
					If strOutput.Contains(";copies" & i.ToString) Then Document.PrinterSettings.Copies = i
				Next
			End If

		End If

		mdTracer.Trace("clActiveReport-Timing: SetPrinter end ", "", "")

		Return True

	End Function

	''' <summary>
	''' Same parsing as the overload above, but for a System.Drawing PrintDocument. Here the dialog
	''' is bound to the document. After the options are applied, the document also gets a
	''' MimevelPrintController and the fixEasyPrintingPaperBug adjustment, which the ActiveReports
	''' overload does not apply.
	''' </summary>
	Public Shared Function SetPrinter(Document As System.Drawing.Printing.PrintDocument, strPrinter As String) As Boolean


		Dim strPrinterName As String
		Dim strOutput As String

		Dim strPrinterParts As String()

		mdTracer.Trace("clActiveReport-Timing: SetPrinter start. strPrinter =" & strPrinter, "", "")

		'--------------------------------------------------------------
		'define printer

		strPrinterParts = mdToolsPrivate.Mid(strPrinter, 10, Integer.MaxValue).Split(New Char() {";"c}, StringSplitOptions.None)
		strPrinterName = strPrinterParts(0)

		If strPrinter.StartsWith("Drucker: Auswahldialog") Then
			Dim oPD As New System.Windows.Forms.PrintDialog()
			If Not oPD.PrinterSettings.PrinterName = clDefaultPrinterManager.GetDefaultPrinterName Then
				oPD.PrinterSettings.PrinterName = clDefaultPrinterManager.GetDefaultPrinterName
			End If
			oPD.Document = Document
			oPD.PrinterSettings = oPD.PrinterSettings
			oPD.UseEXDialog = True
			oPD.AllowPrintToFile = False
			oPD.AllowCurrentPage = False
			oPD.AllowSelection = False
			oPD.AllowSomePages = True
			If oPD.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
				Return False
			End If
		ElseIf strPrinter.StartsWith("Drucker: Standarddrucker") Then
			Document.PrinterSettings.PrinterName = clDefaultPrinterManager.GetDefaultPrinterName
		ElseIf strPrinterName.StartsWith(c_strEmptyLayoutPrinter) Then
			Document.PrinterSettings.PrinterName = String.Empty
			' PaperSize dimensions are in hundredths of an inch, so this is a 0.1 by 0.1 inch
			' custom page.
			Document.PrinterSettings.DefaultPageSettings.PaperSize = New System.Drawing.Printing.PaperSize("Custom", 10, 10)
			mdTracer.Trace("clActiveReport-Timing: SetPrinter 2a ", "", "")
		Else
			Document.PrinterSettings.PrinterName = strPrinterName
			mdTracer.Trace("clActiveReport-Timing: SetPrinter 2 ", "", "")
			strOutput = strPrinter.ToLower
			'--------------------------------------------------------------
			'set duplex
			Try
				If strOutput.Contains(";duplex") OrElse strOutput.Contains(";simplex") Then
					If Document.PrinterSettings.CanDuplex Then
						If strOutput.Contains(";duplex") Then
							Document.PrinterSettings.Duplex = System.Drawing.Printing.Duplex.Vertical
						ElseIf strOutput.Contains(";simplex") Then
							Document.PrinterSettings.Duplex = System.Drawing.Printing.Duplex.Simplex
						End If
					End If
				End If
			Catch ex As Exception
				mdTracer.Trace("clActiveReport-Error: Exception when setting duplex. strPrinter=" & strPrinter & vbCrLf & "Exception:" & ex.ToString, "", "")
			End Try


			'--------------------------------------------------------------
			'set color (only if printer supports color and the output names a color setting)
			Try
				If strOutput.Contains(";color") OrElse strOutput.Contains(";bw") Then
					If Document.PrinterSettings.SupportsColor Then
						If strOutput.Contains(";color") Then
							Document.DefaultPageSettings.Color = True
						ElseIf strOutput.Contains(";bw") Then
							Document.DefaultPageSettings.Color = False
						End If
					End If
				End If
			Catch ex As Exception
				mdTracer.Trace("clActiveReport-Error: Exception when setting color. strPrinter=" & strPrinter & vbCrLf & "Exception:" & ex.ToString, "", "")
			End Try
			If strOutput.Contains(";tray") Then

				Dim PaperSourceFound As Boolean = False
				For i = 0 To Document.PrinterSettings.PaperSources.Count - 1
					If strOutput.Contains(";tray" & i.ToString) Then
						Document.DefaultPageSettings.PaperSource = Document.PrinterSettings.PaperSources(i)
						PaperSourceFound = True
					End If
				Next

				If Not PaperSourceFound Then
					mdTracer.TraceWarn("Printer does not have tray specified in output. Ignoring tray selection. strOutput=" & strPrinter)
				End If
			End If

			If strOutput.Contains(";copies") Then
				Document.PrinterSettings.Collate = True
				For i As Short = 1 To 9
					If strOutput.Contains(";copies" & i.ToString) Then Document.PrinterSettings.Copies = i
				Next
			End If

		End If

		' Set last, so they apply to whatever printer and page settings the branches above chose.
		' A cancelled dialog returns before reaching this point.
		Document.PrintController = New MimevelPrintController()
		fixEasyPrintingPaperBug(Document)

		mdTracer.Trace("clActiveReport-Timing: SetPrinter end ", "", "")

		Return True

	End Function

	''' <summary>
	''' Prints a section or page report to the printer described by strPrinter. A positive
	''' lFirstPages limits output to that many pages; zero or less prints every page.
	''' </summary>
	Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
		Print = False
		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				If lFirstPages > 0 Then
					' Trims the rendered document itself. With 5 pages and lFirstPages 2,
					' RemoveAt(2) runs three times and pages 0 and 1 remain.
					While Me.SectionReport.Document.Pages.Count > lFirstPages
						Me.SectionReport.Document.Pages.RemoveAt(lFirstPages)
					End While
					Me.SectionReport.MaxPages = lFirstPages
				End If
				SetBarcodeToDocument()
				mdTracer.Trace("clActiveReport-Timing: >>document.print ", "", "")
				' In a terminal server session, with metafile spooling enabled in the database
				' settings and the debug flag on, pages are drawn through System.Drawing by
				' PrintToPrinter. Otherwise the library prints the document directly.
				If SystemInformation.TerminalServerSession AndAlso Settings.DBProps.DMSLabelUseMetafileSpooling.Value AndAlso
					mdTools.IsDebugFlagTrue("ENABLE_RDP_ACTIVE_REPORT_PROXIED_PRINTING", True) Then
					PrintToPrinter(Me.SectionReport, strPrinter, lFirstPages)
				Else
					SetPrinter(Me.SectionReport.Document.Printer, strPrinter)
					SectionReport.Document.Print(False, True, False) 'No Dialog, No Async
					SetPrinter(Me.SectionReport.Document.Printer, "")
				End If
				mdTracer.Trace("clActiveReport-Timing: <<fertig: document.print ", "", "")
			Case mdReport.enReportType.enRT_ActivePageReports
				SetBarcodeToDocument()
				mdTracer.Trace("clActiveReport-Timing: >>document.print ", "", "")
				' Page reports print through a PrinterSettings object whose Printer is cast to a
				' PrintDocument, so the PrintDocument overload of SetPrinter can configure it. The
				' progress dialog stays on and printing stays on the calling thread.
				Dim settings As New GrapeCity.ActiveReports.PrinterSettings
				settings.ShowPrintDialog = False
				settings.ShowPrintProgressDialog = True
				settings.UsePrintingThread = False
				SetPrinter(CType(settings.Printer, System.Drawing.Printing.PrintDocument), strPrinter)
				Print = Me.PageReport.Document.Print(settings)
				mdTracer.Trace("clActiveReport-Timing: <<fertig: document.print ", "", "")
		End Select
	End Function

	''' <summary>
	''' Sends the already rendered pages of SectionReport to the printer one by one through a plain
	''' PrintDocument, drawing each page onto the printer graphics. The paper size is the printer's
	''' current size from the cache returned by GetPaperSizes or, for custom-size layouts, the
	''' report's own size.
	''' </summary>
	Private Sub PrintToPrinter(doc As GrapeCity.ActiveReports.SectionReport, printerName As String, lFirstPages As Integer)
		Dim pd As New System.Drawing.Printing.PrintDocument

		SetPrinter(pd, printerName)
		pd.DocumentName = doc.Document.Name
		Dim printerPageSizesCache As clPrinterPageSizesCachentry = GetPaperSizes(pd)
		Dim currentPaperSize As System.Drawing.Printing.PaperSize = printerPageSizesCache.currentPaperSize

		' pageCounter is the number of pages to send: all rendered pages, or lFirstPages when it
		' is positive and smaller.
		Dim pageCounter As Integer = SectionReport.Document.Pages.Count
		If lFirstPages > 0 AndAlso lFirstPages < pageCounter Then
			pageCounter = lFirstPages
		End If
		pd.PrintController = New MimevelPrintController

		' Width and height are multiplied by 100 because PaperSize takes hundredths of an inch, so
		' a 4 by 2 inch label becomes 400 by 200.
		If SectionReport.PageSettings.PaperKind = GrapeCity.ActiveReports.Printing.PaperKind.Custom Then
			'Lablelayout nutzt sokmente eine Labelgröße, die wir auf keinen Fall strecken dürfen
			currentPaperSize = New System.Drawing.Printing.PaperSize("Custom", CInt(SectionReport.PageSettings.PaperWidth * 100), CInt(SectionReport.PageSettings.PaperHeight * 100))
		ElseIf doc.Document.Printer.Landscape Then
			pd.DefaultPageSettings.Landscape = True
		End If

		fixEasyPrintingPaperBug(pd)

		' With OriginAtMargins False, the graphics origin sits at the printable area's corner. The
		' handler below shifts back by the hard margins so each page is drawn from the sheet's
		' corner.
		pd.OriginAtMargins = False

		' One-based page counter shared by the PrintPage handler across all pages of the job.
		Dim previewIndex As Integer = 1

		' Every page is forced to the chosen paper size, so per-page printer settings cannot
		' replace it.
		AddHandler pd.QueryPageSettings, Sub(sender As Object, e As System.Drawing.Printing.QueryPageSettingsEventArgs)
											 e.PageSettings.PaperSize = currentPaperSize
										 End Sub
		AddHandler pd.PrintPage, Sub(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
									 Try
										 Dim page As GrapeCity.ActiveReports.Document.Section.Page = SectionReport.Document.Pages(previewIndex - 1)
										 ' HasMorePages is computed before incrementing. With
										 ' three pages it is True for pages 1 and 2 and False for
										 ' page 3, which ends the job.
										 e.HasMorePages = previewIndex < pageCounter
										 previewIndex += 1
										 Dim pagesize = page.Size
										 e.Graphics.ResetClip()
										 e.Graphics.TranslateTransform(-e.PageSettings.HardMarginX,
																   -e.PageSettings.HardMarginY)

										 ' Page sizes are multiplied by 100 to match the default
										 ' hundredths-of-an-inch units of PrintPage graphics.
										 page.Draw(e.Graphics, New RectangleF(0, 0, pagesize.Width * 100, pagesize.Height * 100), 1, 1, True)
									 Catch ex As Exception
										 ' The exception is traced and rethrown, which aborts
										 ' pd.Print.
										 mdTracer.TraceWarn(ex.ToString)
										 Throw
									 End Try
								 End Sub
		pd.Print()
	End Sub

	''' <summary>
	''' Renders the first pages of SectionReport stacked vertically into one EMF+ dual metafile. The
	''' metafile is written to strFN when a name is given and held in memory otherwise. Returns
	''' Nothing when there is no page to draw; the returned Metafile is not disposed here.
	''' </summary>
	Public Function PrintToMetafile(Optional strFN As String = Nothing, Optional lFirstPages As Integer? = Nothing) As Metafile

		SetBarcodeToDocument()

		'Delete input file
		If Not String.IsNullOrEmpty(strFN) Then
			' An existing file at strFN is removed before the metafile is written to that path.
			mdAutoUpdate.TryKill(strFN, 3)
		End If

		Dim numPages As Integer
		numPages = Me.SectionReport.Document.Pages.Count

		' lFirstPages can only lower the count. Nothing, or a value at or above the page count,
		' keeps every page.
		If lFirstPages.HasValue AndAlso lFirstPages.Value < numPages Then
			numPages = lFirstPages.Value
		End If

		If numPages = 0 Then Return Nothing


		Dim docBounds As RectangleF
		' docBounds becomes as wide as the widest page, and each page after the first enlarges it
		' through Inflate.
		For page As Integer = 0 To numPages - 1 Step 1
			Dim oPage As GrapeCity.ActiveReports.Document.Section.Page = Me.SectionReport.Document.Pages(page)
			If docBounds.IsEmpty Then
				docBounds = New RectangleF(0, 0, oPage.Size.Width, oPage.Size.Height)
			Else
				If oPage.Size.Width > docBounds.Width Then
					docBounds.Width = oPage.Size.Width
				End If
				docBounds.Inflate(0, oPage.Size.Height)
			End If
		Next


		Using gfx = Graphics.FromHwndInternal(IntPtr.Zero)
			' The metafile frame is the bounds scaled by 100 in each direction, measured in
			' pixels.
			Dim res As New Size(100, 100)
			Dim emfStream As Metafile
			If Not String.IsNullOrEmpty(strFN) Then
				emfStream = New Metafile(strFN, gfx.GetHdc(),
					New RectangleF(0, 0, docBounds.Width * res.Width, docBounds.Height * res.Height),
					MetafileFrameUnit.Pixel, EmfType.EmfPlusDual, "eAgentur Report")
			Else
				emfStream = New Metafile(gfx.GetHdc(),
					New RectangleF(0, 0, docBounds.Width * res.Width, docBounds.Height * res.Height),
					MetafileFrameUnit.Pixel, EmfType.EmfPlusDual, "eAgentur Report")
			End If
			Using oDrawingGfx = System.Drawing.Graphics.FromImage(emfStream)
				oDrawingGfx.PageUnit = GraphicsUnit.Pixel

				Dim pageTop As Single = 0
				' Pages are drawn top to bottom, each offset by the summed heights of the pages
				' before it, so two pages 11 high start at 0 and 11.
				For page As Integer = 0 To numPages - 1 Step 1
					Dim oPage = Me.SectionReport.Document.Pages(page)
					Dim pageBox As New RectangleF(0, 0, oPage.Size.Width, oPage.Size.Height)
					pageBox.Offset(0, pageTop)
					oPage.Draw(oDrawingGfx, pageBox, 1, 1, True)
					pageTop += pageBox.Height
				Next
			End Using
			Return emfStream
		End Using
	End Function


	''' <summary>
	''' Runs for each fetched row. The previous row cache becomes the group-footer cache, and a new
	''' cache receives each field's value after DBNull is turned into Nothing and strings pass
	''' through Decode, so fields and cache hold the same values.
	''' </summary>
	Private Sub clActiveReport_FetchData(sender As Object, eArgs As GrapeCity.ActiveReports.SectionReport.FetchEventArgs) Handles SectionReport.FetchData
		moLastButOneRowCacheForGroupFooter = moLastRowCache
		moLastRowCache = New Dictionary(Of String, Object)
		For Each oField As GrapeCity.ActiveReports.Data.Field In Me.SectionReport.Fields
			If IsDBNull(oField.Value) Then
				oField.Value = Nothing
			End If

			If oField.Value IsNot Nothing AndAlso TypeOf oField.Value Is String Then
				oField.Value = Decode(CStr(oField.Value))
			End If

			moLastRowCache.Add(oField.Name.ToLower, oField.Value) 'Aktuelle Werte in den Cache übernehmen, damit auf diese im Script zugegriffen werden kann
		Next
		' The first non-empty stationary id found in the data is stored on the job. Once the job
		' has an id, later rows never overwrite it.
		If Me.SectionReport.Fields.Contains(mdReport.cstrConst_ReportStationaryID) Then
			Dim strReportStationaryID As String = mdTypes.MakeText(GetField(mdReport.cstrConst_ReportStationaryID))
			If Not String.IsNullOrEmpty(strReportStationaryID) AndAlso String.IsNullOrEmpty(Me.moJob.ReportStationaryID) Then
				Me.moJob.ReportStationaryID = strReportStationaryID
			End If
		End If
	End Sub

	''' <summary>
	''' Exports the section report as HTML into a fresh temporary folder and turns the result into a
	''' quoted-printable HTML alternate view for mail, with the images attached as linked resources.
	''' </summary>
	Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView
		Dim oTempDir As String = mdTemporaryFiles.GetTemporaryFileName("Folder", True, "", "").BuildUp & "\"
		Dim oIndexFN As String = oTempDir & "index.htm"
		System.IO.Directory.CreateDirectory(oTempDir)

		Dim HtmlExp As New HtmlExport()

		HtmlExp.OutputType = HtmlOutputType.DIV
		HtmlExp.CharacterSet = HtmlCharacterSet.UTF8

		HtmlExp.Export(Me.SectionReport.Document, oIndexFN)
		Dim html As String = System.IO.File.ReadAllText(oIndexFN, System.Text.Encoding.UTF8)
		' Image sources starting with index become cid references. The files matching index* are
		' attached below with their file name as ContentId, which is what those references resolve
		' to.
		html = html.Replace("<img src=""index", "<img src=""cid:index")

		Dim oAltView As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(html, System.Text.Encoding.GetEncoding("utf-8"), "text/html")
		oAltView.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable

		Dim ofleAttachmentFileNames As String() = System.IO.Directory.GetFiles(oTempDir, "index*")
		For Each oFileAttachment As String In ofleAttachmentFileNames
			If oFileAttachment <> oIndexFN AndAlso System.IO.File.Exists(oFileAttachment) Then
				Dim strFileName As String = System.IO.Path.GetFileName(oFileAttachment)
				' Each file is read into memory before it is deleted, so the linked resource no
				' longer depends on the temporary file.
				Dim oStream As New System.IO.MemoryStream(mdTools.LoadFile(oFileAttachment, Integer.MaxValue))
				System.IO.File.Delete(oFileAttachment)
				Dim oLinkedResource As New System.Net.Mail.LinkedResource(oStream)
				oLinkedResource.ContentId = strFileName
				oAltView.LinkedResources.Add(oLinkedResource)
			End If
		Next

		' Cleanup failures are ignored, since the view is already complete at this point.
		Try
			System.IO.File.Delete(oIndexFN)
			System.IO.Directory.Delete(oTempDir)
		Catch ex As Exception

		End Try

		Return oAltView
	End Function

	''' <summary>
	''' Exports the report to PDF in memory and passes those bytes, with the requested page range,
	''' to clPDFReport.CreatePageMetafiles.
	''' </summary>
	Public Function CreatePageMetafiles(nFirstPage As Integer, nMaxLastPage As Integer) As mdReport.clPageMetafiles Implements mdReport.IExportPageAsEMF.CreatePageMetafiles
		Dim oMemoryStream As New System.IO.MemoryStream
		Me.ExportToPdf(oMemoryStream)
		Return clPDFReport.CreatePageMetafiles(oMemoryStream.ToArray, nFirstPage, nMaxLastPage)
	End Function

	Private Function ConvertMetafileImage(oEmf As Metafile) As GrapeCity.ActiveReports.Document.Drawing.Image
		' Converts a GDI+ metafile into an ActiveReports image by way of its byte form.
		Return GrapeCity.ActiveReports.Document.Drawing.Image.FromStream(New MemoryStream(mdReport.GetMetafileBytes(oEmf)))
	End Function


	''' <summary>
	''' Before loading, points the SqlDbDataSource of each chart control in a section at the data
	''' block's current connection string: ConnectF and ConnectE are removed and a Connect attribute
	''' holding that string is appended. Errors are logged, and loading continues with the XML as it
	''' stands.
	''' </summary>
	Protected Overridable Sub PreLoadPatchReportXml(oXMLDoc As XmlDocument)
		Try
			For Each oNode As System.Xml.XmlNode In oXMLDoc.DocumentElement.SelectNodes("Sections/Section/Control[@Type='AR.ChartControl']")
				Dim eDataSource As System.Xml.XmlNode = Nothing
				eDataSource = oNode.SelectSingleNode("DataSources/SqlDbDataSource")
				If eDataSource IsNot Nothing Then
					' In Active Report 17 a change of the property ConnectF was not recognized!
					' In order for the graphic elements to find the data source, they must also be told to search with the property "Connect"
					eDataSource.Attributes.RemoveNamedItem("ConnectF")
					eDataSource.Attributes.RemoveNamedItem("ConnectE")

					Dim attr = oXMLDoc.CreateAttribute("Connect")
					attr.Value = Me.DataBlock.DataEngine.DBInfo.ConnectionString
					eDataSource.Attributes.Append(attr)
				End If
			Next
		Catch ex As Exception
			LogException("clActiveReport.PreLoadPatchReportXml", ex)
		End Try
	End Sub

	''' <summary>
	''' Returns the DataField value of every AR.Field control in a section, in document order and
	''' with duplicates kept. Controls without a DataField attribute, or with an empty one, are
	''' skipped by the XPath condition.
	''' </summary>
	Public Shared Function GetFields(oXML As XmlDocument) As List(Of String)
		Return (From x In oXML.DocumentElement.SelectNodes("./Sections/Section/Control[@Type='AR.Field' and @DataField!='']")
				Select mdTypes.MakeText(CType(x, System.Xml.XmlElement).Attributes("DataField").Value)).ToList
	End Function
End Class
