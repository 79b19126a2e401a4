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


Public Class clActiveReport
	Inherits mdReport.clReportBase
	Implements mdReport.IEmailReport
	Implements mdReport.IParentReportInfo
	Implements mdReport.IExportPageAsEMF
	Implements IDisposable

	''' <summary>
	''' The lazy .*? makes "%[A]% and %[B]%" two matches instead of one, and it does not match
	''' across line breaks.
	''' </summary>
	Shared ReadOnly gHtmlPlaceholderRegExp As New Regex("%\[.*?\]%")

	''' <summary>
	''' Nothing means the layout printer has not been checked yet in this process.
	''' </summary>
	Private Shared gmbDummyPrinterValid As Boolean?

	Public Prepared As Boolean = False
	Private WithEvents moReportEventHandler As clReportEventHandler
	Private moFillBasis As clRowIdentifier
	Public ParameterCache As New mdReport.ReportParameterCache

	Public WithEvents PageReport As GrapeCity.ActiveReports.PageReport
	Public WithEvents SectionReport As GrapeCity.ActiveReports.SectionReport
	Public ReportLevel As Integer = 0

	Private mbDataEmpty As Boolean = False
	Private mbThumbExists As Boolean = False

	Private disposedValue As Boolean

	''' <summary>
	''' ReportType has to be read from the row before InitializeComponent, because
	''' InitializeComponent creates a section or page report depending on it.
	''' </summary>
	Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)

		MyBase.New(oDataBlock)

		Me.moJob = oJob
		Me.ReportType = oFillBasis.FieldData("90801", Nothing).ValueInteger
		InitializeComponent()

		Me.moFillBasis = oFillBasis.Identifier.Clone

		mdTracer.Trace("clActiveReport-Timing: clActiveReport.New() ", "", "")

		SetDummyPrinter()

		mdTracer.Trace("clActiveReport-Timing:  -> nach SetDummyPrinter", "", "")

		' If a parent report is given, its cache replaces the one passed in, so nested reports
		' share one parameter cache. The nesting depth is the parent's level plus one.
		If oParameterCache IsNot Nothing Then
			Me.ParameterCache = oParameterCache
		End If

		If oParentReport IsNot Nothing Then
			Me.ParameterCache = oParentReport.ParameterCache
			Me.ReportLevel = oParentReport.ReportLevel + 1
		End If

		Select Case ReportType

			Case mdReport.enReportType.enRT_ActiveReports

				' A row without a stored layout gets a blank section report with one Detail
				' section and returns early. No name, header, footer or query is set, and
				' DataEmpty stays False.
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
				' A page report without a stored layout keeps the default layout loaded by
				' InitializeComponent and gets no query.
				If mdTypes.MakeText(oFillBasis.FieldData("90800", Nothing).ValueString) = "" Then
					Return
				End If
				SetHexString(oFillBasis.FieldData("90800", Nothing).ValueString)
		End Select

		Me.Name = mdTools.BeautifyName(oFillBasis.FieldData("90001", Nothing).ValueString, True)

		Me.HeaderReport = oFillBasis.FieldData("90006", Nothing).ValueString
		Me.FooterReport = oFillBasis.FieldData("90007", Nothing).ValueString
		' A non-empty thumbnail type means a thumbnail is already stored. CreateThumb writes this
		' same field, so a thumbnail is made only on the first successful run.
		mbThumbExists = Not String.IsNullOrEmpty(oFillBasis.FieldData("90811", Nothing).ValueString)
		' Date formats and header or footer subreports are adjusted only for section reports, and
		' only when a DataBlock supplies the field map.
		If Not Me.DataBlock Is Nothing Then
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					FixDateFields()
					FixHeaderAndFooter()
			End Select

			Dim strSQL As String = oFillBasis.FieldData("90003", Nothing).ValueString
			Try
				SetSQL(strSQL, oFillBasis.FieldData("90004", Nothing).ValueString, moJob.Documentnumber, bNonInteractive)
			Catch ex As Exception
				mdTools.ShowError(ex, mdGlobals._T("Die Abfrage des Berichts konnte nicht gesetzt werden, bitte korrigieren Sie die Abfrage:", Nothing) & vbCrLf & vbCrLf & strSQL, True)
				' If the query cannot be set, a one-column query that returns the error text is
				' used instead, so the layout still runs and shows the problem instead of failing.
				SetSQL("select Fehler='Query ist fehlerhaft'", Nothing, Nothing, True)
			End Try
		End If

	End Sub
	''' <summary>
	''' The list is computed once, when the instance is created.
	''' </summary>
	Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat() = GetSupportedExportFormats()
	Public Overrides ReadOnly Property ReportType As mdReport.enReportType

	Public Property Script As String
		Get
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return Me.SectionReport.Script
				Case mdReport.enReportType.enRT_ActivePageReports
			End Select
			Return Nothing
		End Get
		Set(value As String)
			If Me.ReportType = mdReport.enReportType.enRT_ActiveReports Then
				Me.SectionReport.Script = value
			End If
		End Set
	End Property

	Public ReadOnly Property PageNumber As Integer
		Get
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return Me.SectionReport.PageNumber
				Case mdReport.enReportType.enRT_ActivePageReports
			End Select
			Return 0
		End Get
	End Property

	Public ReadOnly Property MaxPages As Long
		Get
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return Me.SectionReport.MaxPages
				Case mdReport.enReportType.enRT_ActivePageReports
			End Select
			Return 0
		End Get
	End Property

	''' <summary>
	''' TextBoxes bound to a date or timestamp field that have no format get dd.MM.yyyy. Explicit
	''' formats with lower-case mm are rewritten, because .NET reads mm as minutes and dd/mm/yyyy
	''' would print the minute in the month's place. Slash and dot variants both end up
	''' dot-separated.
	''' </summary>
	Private Sub FixDateFields()

		For Each oSection As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
			For Each oControl In oSection.Controls
				If TypeOf oControl Is GrapeCity.ActiveReports.SectionReportModel.TextBox Then
					Dim oTextBox As GrapeCity.ActiveReports.SectionReportModel.TextBox = DirectCast(oControl, GrapeCity.ActiveReports.SectionReportModel.TextBox)

					If String.IsNullOrEmpty(oTextBox.OutputFormat) Then
						If Not String.IsNullOrEmpty(oTextBox.DataField) Then
							Dim strFieldId As String = FieldMap.FieldIDbyRealName(oTextBox.DataField)
							If Not String.IsNullOrEmpty(strFieldId) Then
								Dim enType As mdFieldmap.enFieldType = FieldMap(strFieldId).FieldType
								If enType = mdFieldmap.enFieldType.enDate OrElse enType = mdFieldmap.enFieldType.enTimeStamp Then
									oTextBox.OutputFormat = "dd.MM.yyyy"
								End If
							End If
						End If
					Else
						' The comparisons ignore case, so DD/MM/YYYY is rewritten too.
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


	''' <summary>
	''' Header and footer subreports get the configured report and a fixed height. Every other
	''' subreport may grow and shrink.
	''' </summary>
	Private Sub FixHeaderAndFooter()

		For Each oSection As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
			For Each obj In oSection.Controls
				If TypeOf obj Is GrapeCity.ActiveReports.SectionReportModel.SubReport Then
					Dim oSubReport As GrapeCity.ActiveReports.SectionReportModel.SubReport = obj
					Dim bCanGrow As Boolean
					' Only a subreport named rptHeader in the page header, or rptFooter in the
					' page footer, is replaced, and only when a header or footer report is
					' configured.
					If oSection.Type = GrapeCity.ActiveReports.Document.Section.SectionType.PageHeader And oSubReport.Name = "rptHeader" And Me.HeaderReport <> "" Then
						oSubReport.ReportName = mdReport.GetReportNameFromID(DataBlock, Me.HeaderReport)
						bCanGrow = False
					ElseIf oSection.Type = GrapeCity.ActiveReports.Document.Section.SectionType.PageFooter And oSubReport.Name = "rptFooter" And Me.FooterReport <> "" Then
						oSubReport.ReportName = mdReport.GetReportNameFromID(DataBlock, Me.FooterReport)
						bCanGrow = False
					Else
						bCanGrow = True
					End If

					oSubReport.CanGrow = bCanGrow
					oSubReport.CanShrink = bCanGrow

					' A subreport's DataField is always cleared. If a Tag exists, the field name
					' is put in front of it: DataField Kunde with Tag x gives Tag "Kunde,x".
					' Without a Tag, the field name is dropped.
					If Not String.IsNullOrEmpty(oSubReport.DataField) Then
						If oSubReport.Tag IsNot Nothing Then
							oSubReport.Tag = oSubReport.DataField & "," & mdTypes.MakeText(oSubReport.Tag)
						End If
						oSubReport.DataField = Nothing
					End If

				End If
			Next
		Next

	End Sub


	'Für diese Funktionalität gibts weder ein Plugin noch eine Implementierung, soll offen sein
	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
		InitializeComponent()
		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				Dim oSet As New GrapeCity.ActiveReports.SectionReportModel.Detail
				oSet.Name = "Detail"
				Me.SectionReport.Sections.Add(oSet)
				Me.SectionReport.AddCode("'VB.NET")
		End Select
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

	Public Sub DebugTraceFetchData(strLog As String)
	End Sub

	''' <summary>
	''' Looks a field up by its lower-cased name. It needs PrepareRun to have created the event
	''' handler; without it, reading the formatting section throws.
	''' </summary>
	Public Function GetField(strFieldName As String) As Object
		strFieldName = strFieldName.ToLower

		Try
			Select Case moReportEventHandler.FormatingSection?.Type
				' A group header returns the values captured when it was formatted. Until values
				' are captured, such as for the first row, it falls through to the live fields.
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
					' A group footer reads the last-but-one row, the last row of the group that is
					' ending, because the row after it has already been fetched. An unknown name
					' throws here instead of returning Nothing.
					Return moLastButOneRowCacheForGroupFooter(strFieldName)
			End Select

			Dim oField As GrapeCity.ActiveReports.Data.Field = SectionReport.Fields(strFieldName)
			' Missing fields and DBNull both give Nothing.
			If oField Is Nothing OrElse IsDBNull(oField.Value) Then
				Return Nothing
			Else
				Return oField.Value
			End If
		Catch ex As Exception
			' The error is shown to the user and then rethrown to the calling script.
			mdTools.ShowError(ex, _TF("Das Feld ""{0}"" wurde nicht gefunden.", mdTypes.MakeText(strFieldName)), True)
			Throw
		End Try
	End Function

	''' <summary>
	''' Converted VBScript calls this in place of rpt.sections(...).controls(...). Without a control
	''' name it returns the section itself, and a missing section or control throws after the error
	''' is shown.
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
	''' Serialises the current layout as indented UTF-8 XML and returns it hex-encoded. This is the
	''' form SetHexString reads and Save stores.
	''' </summary>
	Public Function GetHexString() As String

		Dim oBLOB As New clBLOB
		Dim oStream As New MemoryStream
		Dim xmlSet As New XmlWriterSettings
		xmlSet.Indent = True
		xmlSet.Encoding = System.Text.Encoding.UTF8
		Dim xmlWriter As XmlWriter = XmlWriter.Create(oStream, xmlSet)

		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				Me.SectionReport.SaveLayout(xmlWriter)
			Case mdReport.enReportType.enRT_ActivePageReports
				PageReport.Save(xmlWriter)
		End Select

		' The writer must be closed before ToArray so that buffered XML reaches the stream.
		' MemoryStream.ToArray still works after Close.
		xmlWriter.Close()
		oStream.Close()
		oBLOB.BinaryData = oStream.ToArray
		Return oBLOB.HexString
	End Function

	''' <summary>
	''' Inverse of GetHexString. The hex text is decoded into layout XML and loaded into the section
	''' or page report, depending on ReportType.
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

						bReplacedOption = True

						oXMLDoc.DocumentElement.Attributes.GetNamedItem("ScriptLang").Value = "VB.NET"

						For Each eScriptElement As XmlElement In oXMLDoc.DocumentElement.GetElementsByTagName("Script")
							Dim chActSection As String
							Dim chActCode As String

							chActCode = eScriptElement.InnerText.Trim
							chActCode = mdToolsPrivate.Replace(chActCode, "option explicit", "", StringComparison.InvariantCultureIgnoreCase)
							If eScriptElement.ParentNode.Name.EqualsCI("section") Then
								chActSection = mdTools.BeautifyName(eScriptElement.ParentNode.Attributes("Name").Value, True)
							Else
								chActSection = "ActiveReport"
							End If

							' Event names gain a prefix of the beautified section name, or
							' "ActiveReport" outside a section; onformat in a section named
							' Detail, for instance, becomes Detail_Format. The matching ignores
							' case.
							chActCode = mdToolsPrivate.Replace(chActCode, "onreportstart", chActSection & "_ReportStart", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onreportstop", chActSection & "_ReportStop", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onpagestart", chActSection & "_PageStart", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onpagestop", chActSection & "_PageStop", StringComparison.InvariantCultureIgnoreCase)

							chActCode = mdToolsPrivate.Replace(chActCode, "Ondatainitialize", chActSection & "_DataInitialize", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onformat", chActSection & "_Format", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onbeforeprint", chActSection & "_BeforePrint", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, "onafterprint", chActSection & "_AfterPrint", StringComparison.InvariantCultureIgnoreCase)

							' Rewrites rpt.sections("A").controls("B") into GetControl("A","B"),
							' which is why GetControl takes its two arguments in this order.
							chActCode = mdToolsPrivate.Replace(chActCode, "rpt.sections(", "GetControl(", StringComparison.InvariantCultureIgnoreCase)
							chActCode = mdToolsPrivate.Replace(chActCode, ").controls(", ",", StringComparison.InvariantCultureIgnoreCase)

							If Not String.IsNullOrEmpty(chActCode) Then
								' Each block is headed by a comment line naming its section, so
								' the merged script stays readable.
								chHexDoc = chHexDoc & "'----- " & chActSection & vbCrLf
								chHexDoc = chHexDoc & chActCode & vbCrLf
							End If
						Next

					End If

					' The XML has to be patched before LoadLayout, because the loaded report keeps
					' what the XML held at load time.
					PreLoadPatchReportXml(oXMLDoc)

					oXMLDoc.Save(oStream)
					oStream.Position = 0
					oXMLRead = New XmlTextReader(oStream)

					SectionReport.LoadLayout(oXMLRead)
				Case mdReport.enReportType.enRT_ActivePageReports
					Dim reader As New StreamReader(oBLOB.Stream)
					PageReport.Load(reader)
			End Select

			If bReplacedOption Then
				FixImages()
			End If

			' The merged script replaces whatever the layout carried, and it is set after loading
			' so that LoadLayout cannot overwrite it.
			If Not String.IsNullOrEmpty(chHexDoc) Then
				Me.SectionReport.Script = chHexDoc
			End If

		Catch ex As Exception
			' Load errors are shown, not thrown, so the caller continues with the default or
			' partly loaded layout.
			mdTools.ShowError(ex, Nothing, True)
		End Try

	End Sub

	Public ReadOnly Property CurrentSqlQuery As String
		Get
			Return mstrSQLFull
		End Get
	End Property

	Private mstrSQLFull As String = Nothing

	''' <summary>
	''' Builds and runs the report query. An external data source from the job skips query building,
	''' and CurrentSqlQuery then stays Nothing.
	''' </summary>
	Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)

		If Me.moJob.ExternalDataSource IsNot Nothing Then
			Me.DataSource = Me.moJob.ExternalDataSource
		Else
			Me.mstrSQLFull = mdReport.BuildReportQuery(Me.DataBlock, strSQL, strWhere, Me.ParameterCache, strDocumentNumber, Me.ReportLevel, bNonInteractive, -1, Nothing, True, Me.moJob.AddressUsage)
			' When the user cancels the parameter prompt, the report counts as empty, so RunReport
			' returns False without running.
			If mdReport.IsUserCanceled(Me.ParameterCache) Then
				mdTools.ShowInfo(mdGlobals._T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing), Nothing)
				Me.mbDataEmpty = True
				Return
			End If
			mdTracer.Trace("clActiveReport.SetSQL", Me.mstrSQLFull, "")
			If Me.ReportType = mdReport.enReportType.enRT_ActivePageReports Then
				' For page reports, a second variant of the query runs only to test for rows. The
				' report is handed the full SQL text and fetches its data when it runs.
				Me.mbDataEmpty = IsNothing(Me.DataBlock.GetDataEngine.GetListFromQuery(mdReport.BuildReportQuery(Me.DataBlock, strSQL, strWhere, Me.ParameterCache, strDocumentNumber, Me.ReportLevel, bNonInteractive, mdToolsPrivate.IIf(bNonInteractive, 0, 1), Nothing, True, Nothing), False, False, Nothing, False, -1))
				Me.DataSource = Me.mstrSQLFull
			Else
				' Section reports run the query now, with the configured timeout. Zero rows mark
				' the report as empty.
				Dim oTable = Me.DataBlock.GetDataEngine.GetDataTableFromQuery(Me.mstrSQLFull, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
				Me.mbDataEmpty = oTable.Rows.Count = 0
				Me.DataSource = oTable
			End If
		End If

	End Sub

	''' <summary>
	''' The getter returns the section report's source, or the page report's dataset collection
	''' rather than the SQL text.
	''' </summary>
	Public Property DataSource As Object
		Get
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return Me.SectionReport.DataSource

				Case mdReport.enReportType.enRT_ActivePageReports
					Return Me.PageReport.Report.DataSets
			End Select
			Return Nothing
		End Get
		Set(value As Object)
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					' SQL text given to a section report becomes an SqlDBDataSource with the
					' report timeout. Any other object is bound as it is.
					If TypeOf value Is String Then
						Dim oSource = New SqlDBDataSource
						oSource.CommandTimeout = Settings.DBProps.ReportQueryTimeOut.Value
						oSource.ConnectionString = GetFixedConnectionString()
						oSource.SQL = CStr(value)
						SectionReport.DataSource = oSource
					Else
						SectionReport.DataSource = value
					End If
				Case mdReport.enReportType.enRT_ActivePageReports
					Dim oSource As GrapeCity.ActiveReports.PageReportModel.DataSource = Nothing
					' Reuses the first existing data source, or creates one, and points it at the
					' current database.
					If PageReport.Report.DataSources.Count = 0 Then
						oSource = New GrapeCity.ActiveReports.PageReportModel.DataSource
						PageReport.Report.DataSources.Add(oSource)
					Else
						oSource = PageReport.Report.DataSources(0)
					End If
					oSource.Name = "eAgentur"
					oSource.ConnectionProperties.DataProvider = "SQL"
					oSource.ConnectionProperties.ConnectString = GetFixedConnectionString()
					oSource.ConnectionProperties.IntegratedSecurity = Me.DataBlock.GetDataEngine.DBInfo.IntegratedSecurity
					Dim dset As GrapeCity.ActiveReports.PageReportModel.DataSet = Nothing
					' Uses the dataset named ReportData, or creates it, so repeated assignments do
					' not pile up datasets.
					For Each dsettemp As GrapeCity.ActiveReports.PageReportModel.DataSet In PageReport.Report.DataSets
						If dsettemp.Name = "ReportData" Then
							dset = dsettemp
							Exit For
						End If
					Next
					If dset Is Nothing Then
						dset = New GrapeCity.ActiveReports.PageReportModel.DataSet
						PageReport.Report.DataSets.Add(dset)
					End If
					If dset.Query Is Nothing Then
						dset.Query = New GrapeCity.ActiveReports.PageReportModel.Query()
					End If
					dset.Name = "ReportData"
					dset.Query.DataSourceName = oSource.Name
					dset.Query.CommandType = GrapeCity.ActiveReports.PageReportModel.QueryCommandType.Text
					dset.Query.CommandText = CStr(value)
					Dim oQuery As New GrapeCity.ActiveReports.PageReportModel.Query() With {.DataSourceName = oSource.Name, .CommandType = GrapeCity.ActiveReports.PageReportModel.QueryCommandType.Text, .CommandText = CStr(value)}
					dset.Query = oQuery
					' SET FMTONLY ON together with SchemaOnly returns only the column list,
					' without reading rows. Columns that are already defined are kept, and none
					' are ever removed, so fields added in the designer survive.
					Using rd = Me.DataBlock.ExecLayer.ExecuteDataReader("SET FMTONLY ON " & oQuery.CommandText.Expression & " SET FMTONLY OFF", Nothing, Nothing, True, True, -1, CommandBehavior.SchemaOnly)
						For iColumn As Integer = 0 To rd.FieldCount - 1
							Dim strColumnName As String = rd.GetName(iColumn)
							Dim oFieldTemp As New GrapeCity.ActiveReports.PageReportModel.Field(strColumnName, strColumnName, Nothing)
							If Not dset.Fields.Any(Function(oContainedField) oContainedField.Name = oFieldTemp.Name) Then
								dset.Fields.Add(oFieldTemp)
							End If
						Next
					End Using
			End Select
		End Set
	End Property

	''' <summary>
	''' The round trip through SqlConnectionStringBuilder rewrites the keywords into the builder's
	''' canonical form.
	''' </summary>
	Private Function GetFixedConnectionString() As String
		Return New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(Me.DataBlock.GetDataEngine.DBInfo.ConnectionString).ToString
	End Function

	''' <summary>
	''' Section reports only. It skips PrepareRun, so no event handler or dummy printer is set up.
	''' </summary>
	Public Sub RunWithDataSource(oTable As DataTable)
		Me.SectionReport.DataSource = oTable
		Me.SectionReport.Run()
	End Sub

	''' <summary>
	''' For page reports, the bytes come from the Word rendering extension. On .NET 8,
	''' Encoding.Default is UTF-8.
	''' </summary>
	Friend Function GetRtf() As String

		Dim oStream As New System.IO.MemoryStream

		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				Dim oExport As New RtfExport

				oExport.Export(Me.SectionReport.Document, oStream)
			Case mdReport.enReportType.enRT_ActivePageReports
				ExportRtfFromPageReport(PageReport.Document, oStream, False)
		End Select

		Return System.Text.Encoding.Default.GetString(oStream.ToArray)

	End Function

	Private Shared Sub ExportRtfFromPageReport(oDoc As GrapeCity.ActiveReports.Document.PageDocument, oStm As Stream, bAsMHT As Boolean)
		Dim oWordPageSettings As New GrapeCity.ActiveReports.Export.Word.Page.Settings()
		oWordPageSettings.UseMhtOutput = bAsMHT
		ExportPageReport(oDoc, New GrapeCity.ActiveReports.Export.Word.Page.WordRenderingExtension(), oStm, oWordPageSettings)
	End Sub

	''' <summary>
	''' Renders into memory and copies the result to the current position of oStm. Image rendering
	''' writes pages as secondary streams, and only the first of these is copied.
	''' </summary>
	Private Shared Sub ExportPageReport(oDoc As GrapeCity.ActiveReports.Document.PageDocument, oRenderingExtension As GrapeCity.ActiveReports.Extensibility.Rendering.IRenderingExtension, oStm As Stream, settings As GrapeCity.ActiveReports.Extensibility.Rendering.ISettings)
		Dim provider As New MemoryStreamProvider()
		oDoc.Render(oRenderingExtension, provider, settings.GetSettings())
		If TypeOf oRenderingExtension Is GrapeCity.ActiveReports.Export.Image.Page.ImageRenderingExtension Then
			CType(CType(provider.GetSecondaryStreams()(0).OpenStream(), System.IO.MemoryStream), System.IO.Stream).CopyTo(oStm)
		Else
			CType(CType(provider.GetPrimaryStream().OpenStream(), System.IO.MemoryStream), System.IO.Stream).CopyTo(oStm)
		End If
	End Sub

	Private Sub FixImages()

		For Each oSection As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
			For Each obj In oSection.Controls
				If TypeOf obj Is GrapeCity.ActiveReports.SectionReportModel.Picture Then
					Dim oPic As GrapeCity.ActiveReports.SectionReportModel.Picture = obj
					Dim oImage As System.Drawing.Image = oPic.Image
				End If
			Next
		Next

	End Sub

	''' <summary>
	''' Converts an image to a png image to be usefull for Active-Reports
	''' </summary>
	''' <param name="oImageBytes"></param>
	''' <returns>the converted image as bytes</returns>
	Public Shared Function ConvertToBitmap(oImageBytes As Byte()) As Byte()
		' Unreadable image bytes return Nothing instead of throwing. The input length is only used
		' as the starting capacity of the output.
		Try
			Using oBitmapImp As Bitmap = Bitmap.FromStream(New MemoryStream(oImageBytes))
				Dim oTargetStream As New MemoryStream(oImageBytes.Length)
				oBitmapImp.Save(oTargetStream, ImageFormat.Png)
				Return oTargetStream.ToArray
			End Using
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Writes only the layout back to the row it was loaded from, in the same field the constructor
	''' reads it from.
	''' </summary>
	Public Overloads Sub Save()
		Dim oRowData As New clRowData(moFillBasis)
		oRowData.Status = clRowData.enRowStatus.enReady
		oRowData.SetFieldData(FieldMap("90800"), GetHexString)
		clDataEngine.UpdateData(Me.DataBlock, oRowData, Nothing, Nothing)
	End Sub

	Dim moLastRowCache As Dictionary(Of String, Object)
	Dim moLastButOneRowCacheForGroupFooter As Dictionary(Of String, Object)
	Dim moLastDetailRowCache As Dictionary(Of String, Object)
	Dim moCurrentGroupSection As GrapeCity.ActiveReports.SectionReportModel.Section

	''' <summary>
	''' Runs only once per instance, because Prepared is set at once and never cleared in this
	''' class.
	''' </summary>
	Public Sub PrepareRun()
		If Not Me.Prepared Then
			Me.Prepared = True
			moLastRowCache = Nothing
			moLastButOneRowCacheForGroupFooter = Nothing
			moReportEventHandler = New clReportEventHandler(Me.DataBlock)
			moReportEventHandler.InitEventHandling(Me, Me.moJob)
			Me.SetDummyPrinter()
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					'Unique Bug in Active Reports 4.1
					'If Margin.left is > 0 then Pagewidth= printwidth + margin.left + Margin.right
					'If Pagewidth > Printer Width the last Line of the report will be printed as additional page
					If (Me.SectionReport.PageSettings.Margins.Left + Me.SectionReport.PrintWidth + Me.SectionReport.PageSettings.Margins.Right) > Me.SectionReport.Document.Printer.PaperWidth Then
						Me.SectionReport.PageSettings.Margins.Right = 0
					End If

					' Without a printer, the paper comes from the layout in hundredths of an inch:
					' 8.27 in becomes 827.
					If Me.SectionReport.Document.Printer.PrinterName = String.Empty Then
						Dim oCustomPaper As New GrapeCity.ActiveReports.Printing.PaperSize(Me.SectionReport.PageSettings.PaperName,
																   CInt(Me.SectionReport.PageSettings.PaperWidth * 100), CInt(Me.SectionReport.PageSettings.PaperHeight * 100))
						Me.SectionReport.Document.Printer.PaperSize = oCustomPaper
					End If
			End Select
		End If
	End Sub

	Private mstrOutput As String

	Public Property Output As String
		Get
			Return mstrOutput
		End Get
		Set(value As String)
			mstrOutput = value
		End Set
	End Property

	Private mstrPrinter As String = Nothing

	''' <summary>
	''' Page reports only remember the name; section reports apply it to the document printer.
	''' Reading it for any other report type throws.
	''' </summary>
	Public Property Printer As String
		Set(value As String)
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Me.SectionReport.Document.Printer.PrinterName = value
				Case mdReport.enReportType.enRT_ActivePageReports
					mstrPrinter = value
			End Select
		End Set
		Get
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return Me.SectionReport.Document.Printer.PrinterName
				Case mdReport.enReportType.enRT_ActivePageReports
					Return mstrPrinter
			End Select
			Throw New NotSupportedException
		End Get
	End Property

	''' <summary>
	''' Parses a printer string of the form "Drucker: name;option;option...". It returns False only
	''' when the selection dialog is cancelled.
	''' </summary>
	Public Shared Function SetPrinter(Document As GrapeCity.ActiveReports.Printing.Printer, strPrinter As String) As Boolean
		Dim strPrinterName As String
		Dim strOutput As String

		Dim strPrinterParts As String()

		mdTracer.Trace("clActiveReport-Timing: SetPrinter start. strPrinter =" & strPrinter, "", "")

		'--------------------------------------------------------------
		'define printer

		strPrinterParts = mdToolsPrivate.Mid(strPrinter, 10, Integer.MaxValue).Split(New Char() {";"c}, StringSplitOptions.None)
		' Mid counts from 1, so position 10 skips the nine characters of "Drucker: ". For
		' "Drucker: Office1;duplex;tray2" the name is Office1.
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
			' The empty layout printer clears the printer name and uses a 10 × 10 custom paper,
			' that is 0.1 × 0.1 in.
			Document.PrinterSettings.PrinterName = String.Empty
			Document.PrinterSettings.DefaultPageSettings.PaperSize = New GrapeCity.ActiveReports.Printing.PaperSize("Custom", 10, 10)
			mdTracer.Trace("clActiveReport-Timing: SetPrinter 2a ", "", "")
		Else
			Document.PrinterSettings.PrinterName = strPrinterName
			mdTracer.Trace("clActiveReport-Timing: SetPrinter 2 ", "", "")
			strOutput = strPrinter.ToLower
			'--------------------------------------------------------------
			'set duplex
			Try
				' Options are matched in lower case. Duplex beats simplex and colour beats bw when
				' both appear, and either is applied only if the printer supports it; failures are
				' only traced.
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
				' Tray numbers are zero-based indexes into the printer's paper sources. A number
				' with no matching source only leaves a warning in the trace.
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

			' Any ";copies" option turns collation on. Only counts from 1 to 9 set the number of
			' copies.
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

	Friend Shared Function ConvertFont(oFont As System.Drawing.Font) As GrapeCity.ActiveReports.Document.Drawing.Font
		Dim eFontStyle As GrapeCity.ActiveReports.Document.Drawing.FontStyle = oFont.Style
		Dim oFontX As New GrapeCity.ActiveReports.Document.Drawing.Font(oFont.Name, oFont.Size, eFontStyle)
		Return oFontX
	End Function

	''' <summary>
	''' Same parsing as the ActiveReports overload. Here the dialog is bound to the document, so the
	''' user's choice lands on it, and every path except a cancelled dialog ends with the custom
	''' print controller and the paper size adjustment.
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

		Document.PrintController = New MimevelPrintController()
		fixEasyPrintingPaperBug(Document)

		mdTracer.Trace("clActiveReport-Timing: SetPrinter end ", "", "")

		Return True

	End Function

	Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
		Print = False
		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				' Pages after the first lFirstPages are removed from the rendered document itself,
				' so later exports of this instance see the shortened document too.
				If lFirstPages > 0 Then
					While Me.SectionReport.Document.Pages.Count > lFirstPages
						Me.SectionReport.Document.Pages.RemoveAt(lFirstPages)
					End While
					Me.SectionReport.MaxPages = lFirstPages
				End If
				' The barcode is drawn into the rendered first page, so each further call draws it
				' again.
				SetBarcodeToDocument()
				mdTracer.Trace("clActiveReport-Timing: >>document.print ", "", "")
				' On a terminal server, and when the setting and the debug flag are both on, pages
				' are drawn through PrintToPrinter instead of the document's own printing.
				If SystemInformation.TerminalServerSession AndAlso Settings.DBProps.DMSLabelUseMetafileSpooling.Value AndAlso
					mdTools.IsDebugFlagTrue("ENABLE_RDP_ACTIVE_REPORT_PROXIED_PRINTING", True) Then
					PrintToPrinter(Me.SectionReport, strPrinter, lFirstPages)
				Else
					SetPrinter(Me.SectionReport.Document.Printer, strPrinter)
					SectionReport.Document.Print(False, True, False) 'No Dialog, No Async
					' The target printer is set only for this print and cleared again afterwards.
					SetPrinter(Me.SectionReport.Document.Printer, "")
				End If
				mdTracer.Trace("clActiveReport-Timing: <<fertig: document.print ", "", "")
			Case mdReport.enReportType.enRT_ActivePageReports
				SetBarcodeToDocument()
				mdTracer.Trace("clActiveReport-Timing: >>document.print ", "", "")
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
	''' Prints by drawing each rendered page onto a PrintDocument, limited to the first lFirstPages
	''' pages when that is smaller than the page count.
	''' </summary>
	Private Sub PrintToPrinter(doc As GrapeCity.ActiveReports.SectionReport, printerName As String, lFirstPages As Integer)
		Dim pd As New System.Drawing.Printing.PrintDocument

		SetPrinter(pd, printerName)
		pd.DocumentName = doc.Document.Name
		Dim printerPageSizesCache As clPrinterPageSizesCachentry = GetPaperSizes(pd)
		Dim currentPaperSize As System.Drawing.Printing.PaperSize = printerPageSizesCache.currentPaperSize

		Dim pageCounter As Integer = SectionReport.Document.Pages.Count
		If lFirstPages > 0 AndAlso lFirstPages < pageCounter Then
			pageCounter = lFirstPages
		End If
		pd.PrintController = New MimevelPrintController

		' Label layouts use their own size in hundredths of an inch, e.g. 4 × 2 in gives 400 ×
		' 200, so a label is never stretched to the printer's paper.
		If SectionReport.PageSettings.PaperKind = GrapeCity.ActiveReports.Printing.PaperKind.Custom Then
			'Lablelayout nutzt sokmente eine Labelgröße, die wir auf keinen Fall strecken dürfen
			currentPaperSize = New System.Drawing.Printing.PaperSize("Custom", CInt(SectionReport.PageSettings.PaperWidth * 100), CInt(SectionReport.PageSettings.PaperHeight * 100))
		ElseIf doc.Document.Printer.Landscape Then
			pd.DefaultPageSettings.Landscape = True
		End If

		fixEasyPrintingPaperBug(pd)

		pd.OriginAtMargins = False

		Dim previewIndex As Integer = 1

		' Every page is forced to the chosen paper, overriding the printer's per-page default.
		AddHandler pd.QueryPageSettings, Sub(sender As Object, e As System.Drawing.Printing.QueryPageSettingsEventArgs)
											 e.PageSettings.PaperSize = currentPaperSize
										 End Sub
		AddHandler pd.PrintPage, Sub(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
									 Try
										 Dim page As GrapeCity.ActiveReports.Document.Section.Page = SectionReport.Document.Pages(previewIndex - 1)
										 e.HasMorePages = previewIndex < pageCounter
										 previewIndex += 1
										 Dim pagesize = page.Size
										 e.Graphics.ResetClip()
										 ' With OriginAtMargins off, the origin sits at the
										 ' printable area. Shifting by the hard margins moves page
										 ' point 0,0 to the paper edge.
										 e.Graphics.TranslateTransform(-e.PageSettings.HardMarginX,
																   -e.PageSettings.HardMarginY)

										 ' The target is in hundredths of an inch, the default
										 ' unit of printer graphics, which is why the page size in
										 ' inches is multiplied by 100.
										 page.Draw(e.Graphics, New RectangleF(0, 0, pagesize.Width * 100, pagesize.Height * 100), 1, 1, True)
									 Catch ex As Exception
										 mdTracer.TraceWarn(ex.ToString)
										 Throw
									 End Try
								 End Sub
		pd.Print()
	End Sub

	''' <summary>
	''' Draws the archive QR code onto the first page of a section report. Nothing is drawn without
	''' a job, with the suppress flag, when PrintBarcode is off, or with an empty key.
	''' </summary>
	Private Sub SetBarcodeToDocument()
		If moJob Is Nothing OrElse (moJob.ReportData.PrintFlags And mdReport.enPrintFlags.DontPrintDMSBarcode) <> 0 OrElse Not moJob.PrintBarcode OrElse String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then Return

		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				mdTracer.Trace("clActiveReport-Timing: printbarcode", "", "")

				Dim nOutputSize As Single
				Dim x, y As Single
				CalculateDMSBarcodeOutputPosition(x, y, nOutputSize)

				Me.SectionReport.Document.Pages(0).DrawImage(ConvertImage(GetQRCode(moJob.DMSBarCodeKey)), x, y, nOutputSize, nOutputSize)
		End Select
	End Sub


	''' <summary>
	''' Sizes are configured in millimetres and converted through cm to inches. For example, 20 mm
	''' with a 10 mm right margin on an 8.27 in page gives x = 8.27 - 0.787 - 0.394 ≈ 7.09 in.
	''' </summary>
	Public Sub CalculateDMSBarcodeOutputPosition(ByRef x As Single, ByRef y As Single, ByRef nOutputSize As Single)
		nOutputSize = GrapeCity.ActiveReports.SectionReport.CmToInch(mdGlobals.Settings.DBProps.DMSBarCodeSizeMM.Value * 0.1!)
		Dim nMarginRight = GrapeCity.ActiveReports.SectionReport.CmToInch(mdGlobals.Settings.DBProps.DMSBarCodeMarginMMRight.Value * 0.1!)
		Dim nMarginBottom = GrapeCity.ActiveReports.SectionReport.CmToInch(mdGlobals.Settings.DBProps.DMSBarCodeMarginMMBottom.Value * 0.1!)
		x = Me.SectionReport.Document.Pages(0).Width - nOutputSize - nMarginRight
		y = Me.SectionReport.Document.Pages(0).Height - nOutputSize - nMarginBottom

		' A control named dmsbarcode on the first page, matched ignoring case, overrides this. Its
		' top-left corner and its smaller side are used, so the code stays square.
		For Each ci In Me.SectionReport.Document.Pages(0).CanvasItems
			If TypeOf ci Is ControlInfo AndAlso DirectCast(ci, ControlInfo).Name.EqualsCI("dmsbarcode") Then
				x = DirectCast(ci, ControlInfo).Bounds.X
				y = DirectCast(ci, ControlInfo).Bounds.Y
				nOutputSize = mdTools.Min(DirectCast(ci, ControlInfo).Bounds.Width, DirectCast(ci, ControlInfo).Bounds.Height)
				Return
			End If
		Next
	End Sub

	''' <summary>
	''' Returns False only when there is no data, including a cancelled prompt. Run errors are shown
	''' and True is still returned.
	''' </summary>
	Public Overrides Function RunReport() As Boolean
		Try
			PrepareRun()
			If Me.DataEmpty Then
				Return False
			End If
			Select Case Me.ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Me.SectionReport.Run()
				Case mdReport.enReportType.enRT_ActivePageReports
					Me.PageReport.Run()
			End Select

			If Not mbThumbExists Then
				Me.CreateThumb()
			End If
		Catch ex As Exception
			mdTools.ShowError(ex, Nothing, True)
		End Try

		Return True
	End Function

	''' <summary>
	''' Renders only pages 1 and 2, uncompressed. The returned Bitmap keeps reading from the stream,
	''' so the stream stays open.
	''' </summary>
	Public Overrides Function GetImage() As Bitmap
		Dim oExport As New TiffExport
		Dim oStream As New MemoryStream
		Dim CheckDMSBarcode As Boolean = False
		oExport.CompressionScheme = CompressionScheme.None
		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				oExport.Export(Me.SectionReport.Document, oStream, "1-2")
				' Landscape layouts are rotated a quarter turn.
				CheckDMSBarcode = Me.SectionReport.PageSettings.Orientation = GrapeCity.ActiveReports.Document.Section.PageOrientation.Landscape
			Case mdReport.enReportType.enRT_ActivePageReports
				Dim oSettings As New GrapeCity.ActiveReports.Export.Image.Page.Settings()
				oSettings.ImageType = GrapeCity.ActiveReports.Export.Image.Page.Renderers.ImageType.TIFF
				oSettings.StartPage = 1
				oSettings.EndPage = 2
				ExportPageReport(PageReport.Document, New GrapeCity.ActiveReports.Export.Image.Page.ImageRenderingExtension, oStream, oSettings)
				CheckDMSBarcode = Me.PageReport.Report.PaperOrientation = GrapeCity.ActiveReports.PageReportModel.PaperOrientation.Landscape
		End Select

		oStream.Position = 0
		Dim Ret As New Bitmap(oStream)
		If CheckDMSBarcode Then
			Ret.RotateFlip(RotateFlipType.Rotate270FlipNone)
		End If
		Return Ret
	End Function

	''' <summary>
	''' A thumbnail is written only for a row that already exists and has a key. It stores the JPEG
	''' and its type, and the constructor checks that type before making another thumbnail.
	''' </summary>
	Private Sub CreateThumb()

		If Me.DataBlock.GetDataEngine.CheckIDExists(Me.moFillBasis) Then
			Dim oThumb As System.Drawing.Image = clImaging.CreateThumbnail(Me.GetImage, Nothing, False)
			Dim oStream As New MemoryStream
			oThumb.Save(oStream, ImageFormat.Jpeg)
			Dim oBlob As New clBLOB
			oBlob.MimeType = "jpg"
			oBlob.Stream = oStream
			Dim oRowData As New clRowData(moFillBasis)
			oRowData.Status = clRowData.enRowStatus.enReady
			oRowData.SetFieldData(FieldMap("90810"), oBlob)
			oRowData.SetFieldData(FieldMap("90811"), oBlob.MimeType)

			If Not oRowData.Identifier.Key Is Nothing Then
				clDataEngine.UpdateData(Me.DataBlock, oRowData, Nothing, Nothing)
			End If
		End If


	End Sub

	''' <summary>
	''' Diagnostic text listing the controls that use fonts from OTF files in the system font
	''' folder. Two files with the same family name make Add throw, which returns the exception text
	''' instead.
	''' </summary>
	Private Function GetOtfFontUsageReport() As String
		Try

			If Not Me.SectionReport Is Nothing Then
				' OTF fonts in the system font directory
				Dim dicFontFileFamily As New Dictionary(Of String, String)
				For Each otfFile In System.IO.Directory.GetFiles(System.Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "*.otf")
					Try

						' determine font families in the fontFile
						Dim collection = New System.Drawing.Text.PrivateFontCollection
						collection.AddFontFile(otfFile)
						For Each fontFamily In collection.Families
							dicFontFileFamily.Add(fontFamily.Name, otfFile)
						Next
					Catch fileNotFoundException As System.IO.FileNotFoundException
					End Try
				Next

				' improvised mechanism for finding the control that has a font from dicFontFileFamily
				' not intended to find all use cases, just to help identify possible font issues
				Dim dicFamiliesUsed As New Dictionary(Of String, List(Of String))
				For Each oSection As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
					For Each ctlX As GrapeCity.ActiveReports.SectionReportModel.ARControl In oSection.Controls
						' Read through reflection, because not every control type has a Font
						' property.
						Dim vFont = ctlX.GetType().GetProperty("Font")
						If vFont Is Nothing Then Continue For
						Dim ctlFont As System.Drawing.Font = vFont.GetValue(ctlX, Nothing)
						If ctlFont IsNot Nothing AndAlso dicFontFileFamily.ContainsKey(ctlFont.Name) Then
							If Not dicFamiliesUsed.ContainsKey(ctlFont.Name) Then
								dicFamiliesUsed.Add(ctlFont.Name, New List(Of String))
							End If
							dicFamiliesUsed(ctlFont.Name).Add($"Sektion ""{oSection.Name}"" Control ""{ctlX.Name}""")
						End If
					Next
				Next oSection

				Dim strOtfReport As String = ""
				For Each keyValPair In dicFamiliesUsed
					strOtfReport &= $"{vbNewLine}Schriftart {keyValPair.Key} aus Datei {dicFontFileFamily(keyValPair.Key)} verwendet in {String.Join(",", keyValPair.Value)}"
				Next

				Return strOtfReport
			Else
				Return "Not a section report"
			End If

		Catch ex As Exception
			Return ex.ToString
		End Try
	End Function

	''' <summary>
	''' Writes the chosen format to oStm. PageCount is set for section reports, and HTML always
	''' counts as one page. Errors are shown, not rethrown.
	''' </summary>
	Public Overrides Sub Export(lmode As mdReport.enExportFormat, oStm As Stream, eExportIntention As mdReport.enExportIntention)

		Try
			Select Case lmode
				Case mdReport.enExportFormat.DOC
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							Dim oExport As New RtfExport
							oExport.Export(Me.SectionReport.Document, oStm)
							Me.PageCount = Me.SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							ExportRtfFromPageReport(PageReport.Document, oStm, False)
					End Select

				Case mdReport.enExportFormat.TIFF
					' TIFF draws the barcode into the document first, so it appears in the image
					' and in any later output of the same document.
					SetBarcodeToDocument()
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							Dim oExport As New TiffExport
							oExport.CompressionScheme = CompressionScheme.Lzw
							oExport.Export(Me.SectionReport.Document, oStm)
							Me.PageCount = Me.SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							Dim oSettings As New GrapeCity.ActiveReports.Export.Image.Page.Settings()
							oSettings.ImageType = GrapeCity.ActiveReports.Export.Image.Page.Renderers.ImageType.TIFF
							ExportPageReport(PageReport.Document, New GrapeCity.ActiveReports.Export.Image.Page.ImageRenderingExtension, oStm, oSettings)
					End Select

				Case mdReport.enExportFormat.XLS, mdReport.enExportFormat.CSV
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							Dim oExport As New XlsExport
							oExport.FileFormat = GrapeCity.ActiveReports.Export.Excel.Section.FileFormat.Xls97Plus
							oExport.AutoRowHeight = True
							oExport.MultiSheet = False
							oExport.RemoveVerticalSpace = True
							oExport.Export(Me.SectionReport.Document, oStm)
							Me.PageCount = Me.SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							Dim settings As New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtensionSettings()
							settings.FileFormat = GrapeCity.ActiveReports.Export.Excel.Page.FileFormat.Xls
							ExportPageReport(Me.PageReport.Document, New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtension, oStm, settings)
					End Select

				Case mdReport.enExportFormat.XLSX
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							Dim oExport As New XlsExport
							oExport.FileFormat = GrapeCity.ActiveReports.Export.Excel.Section.FileFormat.Xlsx
							oExport.AutoRowHeight = True
							oExport.MultiSheet = False
							oExport.RemoveVerticalSpace = True
							oExport.Export(Me.SectionReport.Document, oStm)
							Me.PageCount = Me.SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							Dim settings As New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtensionSettings()
							settings.FileFormat = GrapeCity.ActiveReports.Export.Excel.Page.FileFormat.Xlsx
							ExportPageReport(Me.PageReport.Document, New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtension, oStm, settings)
					End Select

				Case mdReport.enExportFormat.PDF
					Me.ExportToPdf(oStm)

				Case mdReport.enExportFormat.HTML
					Dim oExport As New HtmlExport
					oExport.OutputType = HtmlOutputType.DIV
					oExport.CharacterSet = HtmlCharacterSet.UTF8
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							oExport.Export(Me.SectionReport.Document, oStm)
						Case mdReport.enReportType.enRT_ActivePageReports
							' Page reports get HTML as Word MHT output.
							ExportRtfFromPageReport(PageReport.Document, oStm, True)
					End Select
					oExport = Nothing
					Me.PageCount = 1
			End Select

			' Reads Length, so oStm must be seekable.
			Me.FileSize = oStm.Length

		Catch ex As ArgumentException
			Dim strOtfReport As String = GetOtfFontUsageReport()
			mdTools.ShowError(ex, _TF("Der Bericht konnte nicht als PDF exportiert werden. Vermutlich wurde eine OTF-Schriftart verwendet{0}", strOtfReport), True)
		Catch ex As Exception
			mdTools.ShowError(ex, Nothing, True)
		End Try

	End Sub

	Private Function GetRotatedPageSizeFromPage(page As GrapeCity.ActiveReports.Document.Section.Page) As System.Drawing.SizeF
		If page.Orientation = GrapeCity.ActiveReports.Document.Section.PageOrientation.Landscape Then
			Return New SizeF(page.Size.Height, page.Size.Width)
		End If
		Return page.Size
	End Function

	''' <summary>
	''' Draws the pages one below the other into a single EMF at 100 units per inch. An existing
	''' file is deleted first, and Nothing is returned when there are no pages.
	''' </summary>
	Public Function PrintToMetafile(Optional strFN As String = Nothing, Optional lFirstPages As Integer? = Nothing) As Metafile

		SetBarcodeToDocument()

		'Delete input file
		If Not String.IsNullOrEmpty(strFN) Then
			mdAutoUpdate.TryKill(strFN, 3)
		End If

		Dim numPages As Integer
		numPages = Me.SectionReport.Document.Pages.Count

		If lFirstPages.HasValue AndAlso lFirstPages.Value < numPages Then
			numPages = lFirstPages.Value
		End If

		If numPages = 0 Then Return Nothing


		Dim docBounds As RectangleF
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
				For page As Integer = 0 To numPages - 1 Step 1
					Dim oPage = Me.SectionReport.Document.Pages(page)
					Dim pageBox As New RectangleF(0, 0, oPage.Size.Width, oPage.Size.Height)
					pageBox.Offset(0, pageTop)
					oPage.Draw(oDrawingGfx, pageBox, 1, 1, True)
					' Each page starts where the previous one ended.
					pageTop += pageBox.Height
				Next
			End Using
			Return emfStream
		End Using
	End Function

	Private Sub SectionReport_DataInitialize(sender As Object, e As EventArgs) Handles SectionReport.DataInitialize
		RaiseEvent DataInitialize(sender, e)
	End Sub


	''' <summary>
	''' Runs once per fetched row. The previous row's values move to the last-but-one cache, which
	''' the group footer reads, and the current values are cached under lower-case names.
	''' </summary>
	Private Sub clActiveReport_FetchData(sender As Object, eArgs As GrapeCity.ActiveReports.SectionReport.FetchEventArgs) Handles SectionReport.FetchData
		moLastButOneRowCacheForGroupFooter = moLastRowCache
		moLastRowCache = New Dictionary(Of String, Object)
		For Each oField As GrapeCity.ActiveReports.Data.Field In Me.SectionReport.Fields
			' DBNull is turned into Nothing here, so script code and GetField never see DBNull.
			If IsDBNull(oField.Value) Then
				oField.Value = Nothing
			End If

			If oField.Value IsNot Nothing AndAlso TypeOf oField.Value Is String Then
				oField.Value = Decode(CStr(oField.Value))
			End If

			' Keys are lower-case to match GetField. Two fields whose names differ only in case
			' make Add throw.
			moLastRowCache.Add(oField.Name.ToLower, oField.Value) 'Aktuelle Werte in den Cache übernehmen, damit auf diese im Script zugegriffen werden kann
		Next
		If Me.SectionReport.Fields.Contains(mdReport.cstrConst_ReportStationaryID) Then
			Dim strReportStationaryID As String = mdTypes.MakeText(GetField(mdReport.cstrConst_ReportStationaryID))
			' The first non-empty stationery ID wins. An ID already set on the job is never
			' replaced by data.
			If Not String.IsNullOrEmpty(strReportStationaryID) AndAlso String.IsNullOrEmpty(Me.moJob.ReportStationaryID) Then
				Me.moJob.ReportStationaryID = strReportStationaryID
			End If
		End If
	End Sub

	Private Sub SectionReport_SectionFormat(sender As Object, e As EventArgs)
		Dim oSender As GrapeCity.ActiveReports.SectionReportModel.Section = CType(sender, GrapeCity.ActiveReports.SectionReportModel.Section)

		If oSender.Type = GrapeCity.ActiveReports.Document.Section.SectionType.PageHeader Then
			DebugTraceFetchData("Page Start ------------------------------------------- ")
			' A new page drops the captured group values, so GetField reads live fields in a group
			' header until the next group header is formatted.
			If moCurrentGroupSection IsNot Nothing Then
				moCurrentGroupSection.Tag = Nothing
			End If
		ElseIf oSender.Type = GrapeCity.ActiveReports.Document.Section.SectionType.PageFooter Then
			DebugTraceFetchData("Page End   ^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^ ")
		ElseIf TypeOf oSender Is GrapeCity.ActiveReports.SectionReportModel.GroupHeader Then
			' Only group headers with a DataField capture values. The row cache as it stands now
			' is stored in the section's Tag, so later rows do not change what the header shows.
			If mdTools.IsNotEmpty(CType(oSender, GrapeCity.ActiveReports.SectionReportModel.GroupHeader).DataField) Then
				If Me.moReportEventHandler IsNot Nothing Then
					' Without an event handler, the section from an earlier group header stays
					' current.
					moCurrentGroupSection = Me.moReportEventHandler.FormatingSection
				End If
				'Wir speichern die aktuellen Werten im Group Header um spätere Änderungen zu ignorieren
				moCurrentGroupSection.Tag = moLastRowCache
			End If
		ElseIf TypeOf oSender Is GrapeCity.ActiveReports.SectionReportModel.GroupFooter Then
			LazyInitDictDocumentGroupFooterToGroupHeaderMap()
			' Every group footer must be in the map; the indexer throws for a footer it does not
			' know.
			Dim oGroupHeader As GrapeCity.ActiveReports.SectionReportModel.GroupHeader = moDictDocumentGroupFooterToGroupHeaderMap(oSender)
			If mdTools.IsNotEmpty(oGroupHeader?.DataField) AndAlso moCurrentGroupSection IsNot Nothing Then
				'Kick Group data
				moCurrentGroupSection.Tag = Nothing
			End If
		ElseIf TypeOf oSender Is GrapeCity.ActiveReports.SectionReportModel.Detail Then
			'moLastDetailRowCache wird zur Zeit nich genutzt
			moLastDetailRowCache = moLastRowCache
		End If
	End Sub
	''' <summary>
	''' Pairs each group footer with its header by walking the sections in order: headers are pushed
	''' and a footer pops the nearest open header. For GH1 GH2 Detail GF2 GF1 this gives GF2→GH2 and
	''' GF1→GH1. A footer with no open header makes Pop throw.
	''' </summary>
	Private Sub LazyInitDictDocumentGroupFooterToGroupHeaderMap()
		' An empty map is taken to mean not yet built, so a report without groups walks its
		' sections again on each footer call.
		If moDictDocumentGroupFooterToGroupHeaderMap.Count = 0 Then
			Dim stack As New Stack(Of GrapeCity.ActiveReports.SectionReportModel.Section)
			For Each oSctn As Object In Me.SectionReport.Sections

				If TypeOf oSctn Is GrapeCity.ActiveReports.SectionReportModel.GroupHeader Then
					stack.Push(CType(oSctn, GrapeCity.ActiveReports.SectionReportModel.Section))
				ElseIf TypeOf oSctn Is GrapeCity.ActiveReports.SectionReportModel.GroupFooter Then
					Dim oGrpH As GrapeCity.ActiveReports.SectionReportModel.Section = stack.Pop()
					Dim oGrpF As GrapeCity.ActiveReports.SectionReportModel.Section = DirectCast(oSctn, GrapeCity.ActiveReports.SectionReportModel.Section)
					moDictDocumentGroupFooterToGroupHeaderMap.Add(oGrpF, oGrpH)
				End If
			Next
		End If
	End Sub

	Dim moDictDocumentGroupFooterToGroupHeaderMap As New Dictionary(Of GrapeCity.ActiveReports.SectionReportModel.Section, GrapeCity.ActiveReports.SectionReportModel.Section)

	''' <summary>
	''' Section format handlers are attached here, at the start of each run, so that group values
	''' are captured.
	''' </summary>
	Private Sub clActiveReport_ReportStart(sender As Object, e As EventArgs) Handles SectionReport.ReportStart

		RaiseEvent ReportStart(sender, e)


		For Each oSection As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
			AddHandler oSection.Format, AddressOf SectionReport_SectionFormat
		Next

	End Sub

	Public Overrides ReadOnly Property DataEmpty As Boolean
		Get
			Return Me.mbDataEmpty
		End Get
	End Property

	Private ReadOnly Property IParentReportInfo_ParameterCache As mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache
		Get
			Return Me.ParameterCache
		End Get
	End Property

	Private ReadOnly Property IParentReportInfo_ReportLevel As Integer Implements mdReport.IParentReportInfo.ReportLevel
		Get
			Return Me.ReportLevel
		End Get
	End Property

	''' <summary>
	''' Releases everything this instance holds. Each step is guarded on its own, so a failure does
	''' not skip the rest.
	''' </summary>
	Public Overrides Sub DisposeObjects()
		Try
			If moReportEventHandler IsNot Nothing Then moReportEventHandler.DisposeObjects()
		Catch ex As Exception

		End Try

		moReportEventHandler = Nothing
		Me.DataBlock = Nothing
		moFillBasis = Nothing
		moLastRowCache = Nothing
		moLastButOneRowCacheForGroupFooter = Nothing
		Me.ParameterCache = Nothing

		If Me.SectionReport IsNot Nothing Then
			Try
				If Me.SectionReport.Sections IsNot Nothing Then
					For Each oSct As GrapeCity.ActiveReports.SectionReportModel.Section In Me.SectionReport.Sections
						' Controls are removed one at a time from index 0, because removing them
						' inside a For Each over the same collection would break the enumeration.
						While oSct.Controls.Count > 0
							Dim oCtrl As GrapeCity.ActiveReports.SectionReportModel.ARControl = oSct.Controls.Item(0)
							oSct.Controls.Remove(oCtrl)
							oCtrl.Dispose()
						End While
						oSct.Dispose()
					Next
					Me.SectionReport.Sections.Clear()
				End If
			Catch ex As Exception

			End Try
			Try
				Me.SectionReport.StyleSheet.Clear()
			Catch ex As Exception

			End Try
			Try
				Me.SectionReport.Document.Dispose()
				Me.SectionReport.Dispose()
			Catch ex As Exception

			End Try
		End If


		Try
			If stationary IsNot Nothing Then stationary.Dispose()
		Catch ex As Exception

		End Try

	End Sub

	Private Sub moReportEventHandler_DisposeMe() Handles moReportEventHandler.DisposeMe
		moReportEventHandler.DisposeObjects()
		moReportEventHandler = Nothing
	End Sub

	''' <summary>
	''' Exports section reports as HTML into a temporary folder and returns it as a mail view with
	''' the images embedded.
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
		' Image references are rewritten to cid: links. For example, src="indexX.png" becomes
		' src="cid:indexX.png", matching the ContentId given to that file below.
		html = html.Replace("<img src=""index", "<img src=""cid:index")

		Dim oAltView As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(html, System.Text.Encoding.GetEncoding("utf-8"), "text/html")
		oAltView.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable

		Dim ofleAttachmentFileNames As String() = System.IO.Directory.GetFiles(oTempDir, "index*")
		For Each oFileAttachment As String In ofleAttachmentFileNames
			If oFileAttachment <> oIndexFN AndAlso System.IO.File.Exists(oFileAttachment) Then
				Dim strFileName As String = System.IO.Path.GetFileName(oFileAttachment)
				' Each image is read into memory before its file is deleted, so the linked
				' resource does not depend on the file.
				Dim oStream As New System.IO.MemoryStream(mdTools.LoadFile(oFileAttachment, Integer.MaxValue))
				System.IO.File.Delete(oFileAttachment)
				Dim oLinkedResource As New System.Net.Mail.LinkedResource(oStream)
				oLinkedResource.ContentId = strFileName
				oAltView.LinkedResources.Add(oLinkedResource)
			End If
		Next

		' Cleanup failures are ignored. The folder can only be removed once all its files are
		' gone.
		Try
			System.IO.File.Delete(oIndexFN)
			System.IO.Directory.Delete(oTempDir)
		Catch ex As Exception

		End Try

		Return oAltView
	End Function

	''' <summary>
	''' Export has no MAIL branch; mail output comes from ExportAsEMail.
	''' </summary>
	Public Shared Function GetSupportedExportFormats() As eAgentur.mdReport.enExportFormat()
		Return {mdReport.enExportFormat.DOC, mdReport.enExportFormat.TIFF, mdReport.enExportFormat.XLS, mdReport.enExportFormat.XLSX, mdReport.enExportFormat.CSV, mdReport.enExportFormat.PDF, mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL}
	End Function


	''' <summary>
	''' Laut DMS spezifikation von den merkwürdigen Buchstaben befreien und auf 15 Zeichen abschneiden.
	''' </summary>
	''' <param name="strAddArchiveTag"></param>
	''' <returns></returns>
	Public Shared Function PrepareQRCodeString(strAddArchiveTag As String) As String
		' Converts to upper case and turns underscores into hyphens, filters against the listed
		' character set, then keeps at most 15 characters. For example, ab_cd becomes AB-CD.
		strAddArchiveTag = strAddArchiveTag.ToUpper.Replace("_", "-")
		strAddArchiveTag = mdToolsPrivate.Left(clStrUtil.StripChar(strAddArchiveTag, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:=#@;,^~", True), 15)
		Return strAddArchiveTag
	End Function
	Public Shared Function GetQRCode(strAddArchiveTag As String) As Bitmap
		strAddArchiveTag = PrepareQRCodeString(strAddArchiveTag)
		' The QR image is 177 × 177 pixels.
		Return DMS.clBarCodeEngine.CreateQRCode(strAddArchiveTag, 177, 177)
	End Function

	''' <summary>
	''' Sets the dummyprinter name which is used to layout active reports independent from the physical target.
	''' </summary>
	Private Sub SetDummyPrinter()
		' The layout printer is checked once per process. GetHdevmode throws for an unknown
		' printer name, and the result is kept in the shared flag.
		Dim strPrinterName As String = Settings.DBProps.ActiveReportsLayoutPrinterName
		If Not String.IsNullOrEmpty(strPrinterName) Then
			If strPrinterName.StartsWith(c_strEmptyLayoutPrinter) Then
				strPrinterName = String.Empty
				gmbDummyPrinterValid = True
			ElseIf gmbDummyPrinterValid Is Nothing Then
				'Check if the printer name is valid
				Try
					Dim oPrnDlg As New System.Windows.Forms.PrintDialog
					oPrnDlg.PrinterSettings.PrinterName = strPrinterName
					oPrnDlg.PrinterSettings.GetHdevmode(New System.Drawing.Printing.PageSettings)
					gmbDummyPrinterValid = True
				Catch ex As Exception
					' An invalid name is reported once and logged, and the printer is then left as
					' it is.
					gmbDummyPrinterValid = False
					Dim strError = _TF("Der Drucker {0} ist in Ihrem System nicht vorhanden. Das PDF wird mit dem Drucker {1} gelayoutet.", strPrinterName, Me.Printer)
					If Not ConsoleOnly Then
						mdTools.ShowInfoOnce(Nothing, strError)
					End If
					LogError("clActiveReport.SetDummyPrinter", strError, Nothing)
				End Try
			End If
			If gmbDummyPrinterValid Then
				Me.Printer = strPrinterName
			End If
		End If

	End Sub

	''' <summary>
	''' currentPaperSize is read again once the configured number of seconds has passed. paperSizes
	''' is kept once it has been read.
	''' </summary>
	Public Class clPrinterPageSizesCachentry
		Friend paperSizes As System.Drawing.Printing.PrinterSettings.PaperSizeCollection
		Friend currentPaperSize As System.Drawing.Printing.PaperSize

		Private expiresAt As DateTime

		Public Sub New()
			ResetExpired()
		End Sub
		Public ReadOnly Property Expired As Boolean
			Get
				Return DateTime.Now >= expiresAt
			End Get
		End Property

		Public Sub ResetExpired()
			Me.expiresAt = DateTime.Now.AddSeconds(Settings.DBProps.ActiveReportsPrintPaperSizesCacheSeconds.Value)
		End Sub
	End Class
	''' <summary>
	''' Keyed by printer name and accessed only under SyncLock.
	''' </summary>
	Private Shared printerPaperSizesCache As New Dictionary(Of String, clPrinterPageSizesCachentry)

	''' <summary>
	''' Workaround for terminalserver problem (mimevel #2927) where an incorrect
	'''  paper is used by easy printing (ActiveReports 9.2).
	''' </summary>
	Friend Shared Sub fixEasyPrintingPaperBug(pd As System.Drawing.Printing.PrintDocument)
		If Not pd.PrinterSettings.PrinterName = "" AndAlso
		   SystemInformation.TerminalServerSession Then
			' workaround because untill ActiveReports 9.2 (and 2010 will maybe solved with 10.0) default is not always set to the default printer-paper.
			' detail description can be found in jira issue xpe-2927.
			Try
				Dim info As String = ""
				Dim s As clPrinterPageSizesCachentry = GetPaperSizes(pd)
				Dim defaultPaperSizeAsText = s.currentPaperSize.ToString
				Dim defaultPaperSizeAsRawInt = s.currentPaperSize.RawKind
				Dim defaultPaperSizeAsPaperName = s.currentPaperSize.PaperName
				Dim paperSizeFromPrinterSettings As System.Drawing.Printing.PaperSize = Nothing
				For Each paperSizeCandidate As System.Drawing.Printing.PaperSize In s.paperSizes
					If paperSizeCandidate.RawKind = defaultPaperSizeAsRawInt Then
						paperSizeFromPrinterSettings = paperSizeCandidate
						info &= " match on rawKind " & defaultPaperSizeAsRawInt
					End If
				Next
				If paperSizeFromPrinterSettings Is Nothing Then
					For Each paperSizeCandidate As System.Drawing.Printing.PaperSize In s.paperSizes
						If paperSizeCandidate.ToString = defaultPaperSizeAsText Then
							paperSizeFromPrinterSettings = paperSizeCandidate
							info &= " match on full name " & defaultPaperSizeAsText
						End If
					Next
				End If
				If paperSizeFromPrinterSettings Is Nothing Then
					For Each paperSizeCandidate As System.Drawing.Printing.PaperSize In s.paperSizes
						If paperSizeCandidate.PaperName = defaultPaperSizeAsPaperName Then
							paperSizeFromPrinterSettings = paperSizeCandidate
							info &= " match on paper name " & defaultPaperSizeAsPaperName
						End If
					Next
				End If
				If paperSizeFromPrinterSettings IsNot Nothing Then
					pd.DefaultPageSettings.PaperSize = paperSizeFromPrinterSettings
				End If
				mdTracer.TraceInfo("fixEasyPrintingPaperBug: " & info)

			Catch ex As Exception
				' Failures are only traced, and the paper stays as it was.
				mdTracer.TraceWarn("fixEasyPrintingPaperBug: failed with error " & ex.ToString)
			End Try
		End If
	End Sub

	''' <summary>
	''' Printer queries are tried up to 5 times, 50 ms apart, while holding the lock, so other
	''' callers can wait up to about 250 ms. An entry is cached only after a successful read. After
	''' 5 failures the returned entry may have no paper size.
	''' </summary>
	Friend Shared Function GetPaperSizes(pd As System.Drawing.Printing.PrintDocument) As clPrinterPageSizesCachentry
		Dim s As clPrinterPageSizesCachentry = Nothing
		SyncLock printerPaperSizesCache
			If Not printerPaperSizesCache.TryGetValue(pd.PrinterSettings.PrinterName, s) Then
				s = New clPrinterPageSizesCachentry
			End If
			For n = 1 To 5
				Try
					If s.Expired Or s.currentPaperSize Is Nothing Then
						s.currentPaperSize = pd.DefaultPageSettings.PaperSize
						s.ResetExpired()
					End If
					If s.paperSizes Is Nothing Then
						s.paperSizes = pd.PrinterSettings.PaperSizes
					End If
					If Not printerPaperSizesCache.ContainsKey(pd.PrinterSettings.PrinterName) Then
						printerPaperSizesCache.Add(pd.PrinterSettings.PrinterName, s)
					End If
					Exit For
				Catch
					System.Threading.Thread.Sleep(50)
				End Try
			Next
		End SyncLock
		Return s
	End Function

	''' <summary>
	''' Befüllt Placeholder mit dem Muster %[FieldName]%
	''' </summary>
	''' <param name="text">Template Code</param>
	''' <returns>Fertig ausgefüllter Text</returns>
	Public Function FillPlaceholders(text As String) As String Implements mdReport.IEmailReport.FillPlaceholders
		Try
			Dim oVBA As New clVBA(Me.DataBlock, "mdReport.IEmailReport.FillPlaceholders")
			If Me.SectionReport IsNot Nothing AndAlso Me.SectionReport.DataSource IsNot Nothing Then
				Return ReplaceHtmlPlaceholders(text, oVBA, Function(fieldName As String, ByRef outFieldValue As Object) As Boolean
															   If SectionReport.Fields.Contains(fieldName) Then
																   outFieldValue = SectionReport.Fields(fieldName).Value
																   Return True
															   End If
															   Return False
														   End Function)
			ElseIf Me.PageReport IsNot Nothing AndAlso Me.PageReport.Report.DataSets IsNot Nothing Then
				Return ReplaceHtmlPlaceholders(text, oVBA, Function(fieldName As String, ByRef outFieldValue As Object) As Boolean
															   For Each oDataSet As GrapeCity.ActiveReports.PageReportModel.DataSet In Me.PageReport.Report.DataSets
																   For Each oField As GrapeCity.ActiveReports.PageReportModel.Field In oDataSet.Fields
																	   If oField.Name = fieldName Then
																		   outFieldValue = oField.Value
																		   Return True
																	   End If
																   Next
															   Next
															   Return False
														   End Function)
			End If
		Catch ex As Exception
			LogException("clMetaReport.FillPlaceholders", ex)
		End Try
		Return text
	End Function

	''' <summary>
	''' A placeholder resolves first to a field value, then, if it starts with "=", to an evaluated
	''' expression, and otherwise to a quoted "not found" marker. An evaluation error becomes inline
	''' text for that placeholder only.
	''' </summary>
	Public Function ReplaceHtmlPlaceholders(input As String, oVBA As clVBA, GetFieldValue As mdReport.GetFieldValueHandler) As String
		Try
			Return gHtmlPlaceholderRegExp.Replace(input,
												  Function(match As Match) As String
													  Dim fieldName = match.Groups(0).Value
													  ' Removes the two marker characters at each end:
													  ' "%[Name]%" has length 8, and Substring(2, 4) gives
													  ' "Name".
													  fieldName = fieldName.Substring(2, fieldName.Length - 4)
													  Dim fieldVal As Object = ""
													  If GetFieldValue(fieldName, fieldVal) Then
														  Return MakeText(fieldVal)
													  ElseIf fieldName.StartsWith("="c) Then
														  fieldName = clReportEventHandler.FixExpression(fieldName, "FetchData", Nothing)
														  Try
															  Return MakeText(oVBA.ExecuteLine(fieldName, False, Function(fName As String)
																													 Dim retValue As Object = ""
																													 If GetFieldValue(fName, retValue) Then
																														 Return MakeText(retValue)
																													 Else
																														 mdTracer.TraceWarn("<<Feld " & fName & " nicht gefunden>>")
																														 Return ""
																													 End If
																												 End Function))
														  Catch ex As Exception
															  LogException("clMetaReport.ReplaceHtmlPlaceholders error evaluating field " & fieldName, ex)
															  Return """Fehler bei berechnetem Feld " & fieldName & ":" & ex.Message & " """
														  End Try
													  Else
														  Return """<<Feld " & fieldName & " nicht gefunden>>"""
													  End If
												  End Function)
		Catch ex As Exception
			LogException("clMetaReport.ReplaceHtmlPlaceholders", ex)
		End Try
		Return input
	End Function

	''' <summary>
	''' Goes through a full PDF export, so the page images include the QR overlay.
	''' </summary>
	Public Function CreatePageMetafiles(nFirstPage As Integer, nMaxLastPage As Integer) As mdReport.clPageMetafiles Implements mdReport.IExportPageAsEMF.CreatePageMetafiles
		Dim oMemoryStream As New System.IO.MemoryStream
		Me.ExportToPdf(oMemoryStream)
		Return clPDFReport.CreatePageMetafiles(oMemoryStream.ToArray, nFirstPage, nMaxLastPage)
	End Function

	Private stationary As clStationaryMetaFiles = Nothing

	''' <summary>
	''' Draws the stationery at page start, before the sections of the page, and only then passes
	''' the page start event on.
	''' </summary>
	Private Sub clActiveReport_PageStart(sender As Object, e As EventArgs) Handles SectionReport.PageStart
		' Without a current page there is nothing to draw on, and the event is not raised either.
		If Me.SectionReport.CurrentPage Is Nothing Then Return
		' Stationery is loaded once, on the first page where the job has a stationery ID.
		' FetchData can supply that ID from the data, so it may only become known after the first
		' row has been read.
		If stationary Is Nothing AndAlso moJob IsNot Nothing AndAlso Not String.IsNullOrEmpty(moJob.ReportStationaryID) Then
			Dim myMMFRowIdentifier As clRowIdentifier = mdReport.GetStationaryReportIdFromReportID(DataBlock, moJob.ReportStationaryID)
			stationary = mdReport.CreateStationaryFromReportID(Me.DataBlock, myMMFRowIdentifier)
		End If
		If stationary IsNot Nothing Then
			Dim mySrcMetaFile As Metafile
			' Page 1 takes FirstPage, later even pages take EvenPages and later odd pages take
			' OddPages, so OddPages is first used on page 3.
			If Me.SectionReport.PageNumber = 1 Then
				mySrcMetaFile = stationary.FirstPage
			Else
				If Me.SectionReport.PageNumber Mod 2 = 0 Then
					mySrcMetaFile = stationary.EvenPages
				Else
					mySrcMetaFile = stationary.OddPages
				End If
			End If
			' GDI+ image objects must not be used from two threads at once, so drawing from the
			' stationery metafile is serialised on the metafile itself.
			SyncLock mySrcMetaFile
				If Settings.DBProps.ActiveReportsPDFExportStationaryAsBitmap.Value Then
					'image als bitmap kopieren, weil ich hier sonst in extreme Performanceprobleme laufe!!
					Dim resolution As Double = Settings.DBProps.ActiveReportsPDFExportImageResolution.Value
					' A configured resolution of 0 falls back to 300 dpi.
					If resolution = 0 Then resolution = 300
					' At 300 dpi, an A4 page of 8.27 × 11.69 in becomes a 2481 × 3507 pixel 24-bit
					' bitmap, about 26 MB while it is drawn.
					Dim bm As New Bitmap(CInt(Me.SectionReport.CurrentPage.Width * resolution), CInt(Me.SectionReport.CurrentPage.Height * resolution), PixelFormat.Format24bppRgb)
					bm.SetResolution(CInt(resolution), CInt(resolution))
					Using gr As Graphics = System.Drawing.Graphics.FromImage(bm)
						gr.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
						gr.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
						gr.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
						gr.FillRectangle(Brushes.White, New RectangleF(0, 0, bm.Width, bm.Height))
						gr.DrawImageUnscaled(mySrcMetaFile, 0, 0, bm.Width, bm.Height)
					End Using
					Me.SectionReport.CurrentPage.DrawImage(ConvertImage(bm), True, New RectangleF(0, 0, Me.SectionReport.CurrentPage.Width, Me.SectionReport.CurrentPage.Height))
				Else
					Me.SectionReport.CurrentPage.DrawImage(ConvertMetafileImage(mySrcMetaFile), New RectangleF(0, 0, Me.SectionReport.CurrentPage.Width, Me.SectionReport.CurrentPage.Height))
				End If
			End SyncLock
		End If
		RaiseEvent PageStart(sender, e)
	End Sub

	Private Function ConvertMetafileImage(oEmf As Metafile) As GrapeCity.ActiveReports.Document.Drawing.Image
		Return GrapeCity.ActiveReports.Document.Drawing.Image.FromStream(New MemoryStream(mdReport.GetMetafileBytes(oEmf)))
	End Function

	Private Function ConvertImage(oBitmap As System.Drawing.Image) As GrapeCity.ActiveReports.Document.Drawing.Image
		Dim mstr As New MemoryStream(1024 * 1024)
		oBitmap.Save(mstr, ImageFormat.Png)
		Return GrapeCity.ActiveReports.Document.Drawing.Image.FromStream(mstr)
	End Function

	Friend Sub ExportToPdf(filenameOrStream As Object)
		Dim PDFExp As New PdfExport()

		PDFExp.Options.Application = "mimevel eAgentur"
		PDFExp.ImageResolution = Settings.DBProps.ActiveReportsPDFExportImageResolution.Value
		PDFExp.ImageQuality = CType(Settings.DBProps.ActiveReportsPDFExportImageQuality.Value, ImageQuality)
		PDFExp.ImageInterpolation = ImageInterpolation.Dithered
		PDFExp.Version = CType(Settings.DBProps.ActiveReportsPDFExportVersion.Value, GrapeCity.ActiveReports.Export.Pdf.Section.PdfVersion)
		Try
			' The recipient's ID is stored in the PDF keywords. A failure here is only shown, and
			' the export continues.
			If moJob IsNot Nothing AndAlso moJob.Recipient IsNot Nothing Then
				PDFExp.Options.Keywords = String.Format("ixbeRen FillBasis:" & Me.moJob.Recipient.FullID)
			End If
		Catch ex As Exception
			mdTools.ShowError(ex, mdGlobals._T("Harmloser aber unerwarteter Fehler: clActiveRport Export pdf: Keyword feld kann nicht gesetzt werden.", Nothing), True)
		End Try
		Select Case Me.ReportType
			Case mdReport.enReportType.enRT_ActiveReports

				If TypeOf filenameOrStream Is String Then
					PDFExp.Export(Me.SectionReport.Document, CStr(filenameOrStream))
					Me.PageCount = Me.SectionReport.Document.Pages.Count
				ElseIf TypeOf filenameOrStream Is Stream Then
					PDFExp.Export(Me.SectionReport.Document, CType(filenameOrStream, Stream))
					Me.PageCount = Me.SectionReport.Document.Pages.Count
				Else
					Throw New Exception("ExportToPdf: invalid parameter type: " & TypeName(filenameOrStream))
				End If

			Case mdReport.enReportType.enRT_ActivePageReports

				Dim settings As New GrapeCity.ActiveReports.Export.Pdf.Page.Settings()
				' Version enum values below 11 embed whole fonts; all others embed only the used
				' subset.
				If CInt(PDFExp.Version) < 11 Then
					settings.EmbedFonts = GrapeCity.ActiveReports.Export.Pdf.Page.FontEmbedding.Global
				Else
					settings.EmbedFonts = GrapeCity.ActiveReports.Export.Pdf.Page.FontEmbedding.Subset
				End If
				Dim oRenderingExtension As New GrapeCity.ActiveReports.Export.Pdf.Page.PdfRenderingExtension()

				If TypeOf filenameOrStream Is String Then
					Dim strFilename As String = CStr(filenameOrStream)
					Dim options As New GrapeCity.ActiveReports.Rendering.IO.FileStreamProvider(New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(strFilename)), System.IO.Path.GetFileNameWithoutExtension(strFilename))
					' Bugreport 22023 https://bugreports.grapecity.com/default.asp?22023
					options.OverwriteOutputFile = True

					' The page report is rendered into memory and then written in one go, which
					' replaces any existing file of that name.
					Dim oMemoryStream = New System.IO.MemoryStream
					ExportPageReport(Me.PageReport.Document, oRenderingExtension, oMemoryStream, settings)
					System.IO.File.WriteAllBytes(strFilename, oMemoryStream.ToArray)
				ElseIf TypeOf filenameOrStream Is System.IO.Stream Then
					ExportPageReport(Me.PageReport.Document, oRenderingExtension, CType(filenameOrStream, System.IO.Stream), settings)
				Else
					Throw New Exception("ExportToPdf: invalid parameter type: " & TypeName(filenameOrStream))
				End If
		End Select
		' The exporter is disposed before the overlay step, which reads the finished output rather
		' than the exporter.
		CType(PDFExp, System.ComponentModel.Component).Dispose()
		PDFExp = Nothing

		Dim nOutputSize As Single
		Dim x, y As Single
		' The same four conditions as in SetBarcodeToDocument decide whether a QR code is added.
		' The export above does not contain it, so it is stamped onto the finished PDF here.
		If moJob IsNot Nothing AndAlso (moJob.ReportData.PrintFlags And mdReport.enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then
			mdTracer.Trace("clActiveReport-Timing: enExportFormat.PDF: Add DMS Barcode to result PDF", "", "")
			CalculateDMSBarcodeOutputPosition(x, y, nOutputSize)
			Dim oMemStreamForOverlay As New MemoryStream
			' At the moment we write directly to the target Stream.
			' Since there is no way to reset the MemoryStreams used in the upper part of the function, a new MemoryStream is created to be overwritten
			' (and therefore an existing MemoryStream can not be reused).
			Dim oFileStream As FileStream = Nothing
			Try
				Dim ostream As Stream = Nothing
				If TypeOf filenameOrStream Is String Then
					' For a file target, the PDF just written is reopened for reading and writing,
					' so no other handle may still hold it for writing.
					oFileStream = New FileStream(CStr(filenameOrStream), FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
					ostream = oFileStream
				ElseIf TypeOf filenameOrStream Is Stream Then
					ostream = CType(filenameOrStream, Stream)
					' A stream target must be readable, writable and seekable, and the exported
					' PDF is expected to start at position 0 of it.
					ostream.Position = 0
				End If
				' PDF coordinates are points measured from the bottom-left corner, while the
				' report measures inches from the top, so every value is multiplied by 72 and y is
				' flipped. On an 11.69 in page with y = 10.5 in and size 0.79 in, the lower edge
				' lands at (11.69 - 10.5 - 0.79) × 72 = 28.8 pt.
				Dim qr As New eAgentur.Net.Tools.QRBarcodeLocation(1, New RectangleF(x * 72, (Me.SectionReport.Document.Pages(0).Height - y - nOutputSize) * 72, nOutputSize * 72, nOutputSize * 72))

				eAgentur.Net.Tools.PdfFormFiller.AddQRBarcode(ostream, oMemStreamForOverlay, GetQRCode(moJob.DMSBarCodeKey), New eAgentur.Net.Tools.QRBarcodeLocation() {qr})
				Dim resultBytes = oMemStreamForOverlay.ToArray
				ostream.Position = 0
				' The target is truncated to zero before the overlaid bytes are written, so a
				' shorter result leaves no stale tail from the first export.
				ostream.SetLength(0)
				ostream.Write(resultBytes, 0, resultBytes.Length)
				oMemStreamForOverlay.Dispose()
			Finally
				If oFileStream IsNot Nothing Then
					oFileStream.Close()
					oFileStream.Dispose()
				End If
			End Try
		End If
	End Sub
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If Me.SectionReport IsNot Nothing Then Me.SectionReport.Dispose()
				If Me.PageReport IsNot Nothing Then CType(Me.PageReport, System.ComponentModel.Component).Dispose()
			End If

			' The stationery is disposed even when the call comes without disposing set.
			If Me.stationary IsNot Nothing Then Me.stationary.Dispose()
		End If
		Me.disposedValue = True
	End Sub

	' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Private Sub SectionReport_PageEnd(sender As Object, e As EventArgs) Handles SectionReport.PageEnd
		RaiseEvent PageEnd(sender, e)
	End Sub

	Private Sub SectionReport_ReportEnd(sender As Object, e As EventArgs) Handles SectionReport.ReportEnd
		RaiseEvent ReportEnd(sender, e)
	End Sub


	''' <summary>
	''' Chart data sources get the current connection string as Connect. Errors are logged and the
	''' layout then loads unpatched.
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
	''' Returns the DataField of every field control placed directly in a section. Empty bindings
	''' are skipped and duplicates are kept.
	''' </summary>
	Public Shared Function GetFields(oXML As XmlDocument) As List(Of String)
		Return (From x In oXML.DocumentElement.SelectNodes("./Sections/Section/Control[@Type='AR.Field' and @DataField!='']")
				Select mdTypes.MakeText(CType(x, System.Xml.XmlElement).Attributes("DataField").Value)).ToList
	End Function

	Public Event DataInitialize(ByVal sender As Object, ByVal e As System.EventArgs)
	Public Event PageEnd(ByVal sender As Object, ByVal e As System.EventArgs)
	Public Event PageStart(ByVal sender As Object, ByVal e As System.EventArgs)
	Public Event ReportEnd(ByVal sender As Object, ByVal e As System.EventArgs)
	Public Event ReportStart(ByVal sender As Object, ByVal e As System.EventArgs)

	Friend Class MimevelPrintController
		Inherits System.Drawing.Printing.StandardPrintController

		Public Event EndPage As System.Drawing.Printing.PrintPageEventHandler

		Public Overrides Sub OnEndPage(document As System.Drawing.Printing.PrintDocument, e As System.Drawing.Printing.PrintPageEventArgs)
			RaiseEvent EndPage(document, e)
			MyBase.OnEndPage(document, e)
		End Sub

		''' <summary>
		''' A Win32Exception with this one error code is swallowed at the end of printing; any other
		''' is rethrown.
		''' </summary>
		Public Overrides Sub OnEndPrint(document As System.Drawing.Printing.PrintDocument, e As System.Drawing.Printing.PrintEventArgs)
			Try
				MyBase.OnEndPrint(document, e)
			Catch ex As System.ComponentModel.Win32Exception
				If ex.ErrorCode <> -2147467259 Then Throw
			End Try
		End Sub

	End Class
End Class
