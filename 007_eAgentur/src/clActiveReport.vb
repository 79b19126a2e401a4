' Wraps one report that is either a layout-based SectionReport or an RDL PageReport, and chooses
' per member between the two engines by ReportType. A typical run goes like this: the constructor
' seeds an empty Detail section; SetSQL builds and executes the report query and binds the result
' through DataSource; PrepareRun does one-time setup (event handler, layout printer, margin and
' paper fixes); RunReport renders and stores a thumbnail. Export and GetAsPdfStream then turn the
' rendered document into Word, TIFF, Excel, HTML or PDF. The PDF gets the DMS QR code and
' stationary pages overlaid and is cached for reuse. Section format events carry group
' header/footer state between sections, the printer string syntax drives printer settings, and
' shared caches hold paper sizes and the layout-printer check.
Imports GrapeCity.ActiveReports
Imports eAgentur.Net.Tools
Imports System.Drawing.Imaging
Imports System.Xml
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Partial Public Class clActiveReport
	Inherits mdReport.clReportBase
	Implements IDisposable
	Implements mdReport.IEmailReport
	Implements mdReport.IParentReportInfo
	Implements mdReport.IExportPagesAsPdf


	''' <summary>
	''' Only one of the two engines is used, as selected by ReportType. Most members branch with
	''' Select Case and fall back to Nothing or 0 for other types. CalculateDMSBarcodeOutputPosition
	''' and FillPlaceholders test these fields for Nothing instead.
	''' </summary>
	Public WithEvents SectionReport As GrapeCity.ActiveReports.SectionReport
	Public WithEvents PageReport As GrapeCity.ActiveReports.PageReport

	''' <summary>
	''' Set to True by the first PrepareRun call, so later or recursive calls skip the setup.
	''' </summary>
	Public Prepared As Boolean = False

	''' <summary>
	''' Layout printer entry that lays out without a printer (see ActiveReportsLayoutPrinterName).
	''' </summary>
	Private Const c_strEmptyLayoutPrinter As String = "<Ohne Drucker layouten>"

	''' <summary>
	''' HeaderReport and FooterReport are report IDs that FixHeaderAndFooter resolves with
	''' GetReportNameFromID into the names of the "rptHeader" and "rptFooter" subreports. An empty
	''' value leaves that subreport's name as designed.
	''' </summary>
	Public Name As String
	Public HeaderReport As String
	Public FooterReport As String

	''' <summary>
	''' These events are re-raised from the SectionReport handlers further down, so callers can
	''' listen here instead of on the engine object; page reports never raise them.
	''' </summary>
	Event DataInitialize(sender As Object, e As EventArgs)
	Event PageEnd(sender As Object, e As EventArgs)
	Event PageStart(sender As Object, e As EventArgs)
	Event ReportEnd(sender As Object, e As EventArgs)
	Event ReportStart(sender As Object, e As EventArgs)

	''' <summary>
	''' Passed into BuildReportQuery so prompted parameter values persist, and exposed to subreports
	''' through IParentReportInfo; DisposeObjects sets it to Nothing.
	''' </summary>
	Public ParameterCache As New mdReport.ReportParameterCache
	Public ReportLevel As Integer = 0

	''' <summary>
	''' Set by SetSQL when the user cancels or the query returns no rows; RunReport reads it through
	''' DataEmpty and returns False without rendering.
	''' </summary>
	Protected mbDataEmpty As Boolean = False
	''' <summary>
	''' When False, RunReport calls CreateThumb after rendering.
	''' </summary>
	Protected mbThumbExists As Boolean = False
	''' <summary>
	''' Full query text from the first BuildReportQuery call in SetSQL, exposed as CurrentSqlQuery.
	''' </summary>
	Protected mstrSQLFull As String = Nothing

	''' <summary>
	''' Created in PrepareRun and bound with WithEvents so its DisposeMe event releases it.
	''' </summary>
	Private WithEvents moReportEventHandler As clReportEventHandler

	''' <summary>
	''' Lazy match means "%[A]% and %[B]%" yields two placeholders rather than one match spanning
	''' from the first "%[" to the last "]%".
	''' </summary>
	Private Shared ReadOnly gHtmlPlaceholderRegExp As New Regex("%\[.*?\]%")


	''' <summary>
	''' Die von diesem Bericht anbietbaren Formate
	''' </summary>
	''' <remarks></remarks>
	Private ReadOnly _AvailableExportFormats As mdReport.enExportFormat() = GetSupportedExportFormats()


	Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat()
		Get
			Return _AvailableExportFormats
		End Get
	End Property

	Private ReadOnly _ReportType As mdReport.enReportType

	Public Overrides ReadOnly Property ReportType As mdReport.enReportType
		Get
			Return _ReportType
		End Get
	End Property

	''' <summary>
	''' Only section reports carry a script; for page reports the getter returns Nothing and the
	''' setter does nothing.
	''' </summary>
	Public Property Script As String
		Get
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return SectionReport.Script
				Case Else
					Return Nothing
			End Select
		End Get
		Set(value As String)
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					SectionReport.Script = value
			End Select
		End Set
	End Property

	Public ReadOnly Property PageNumber As Integer
		Get
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return SectionReport.PageNumber
				Case Else
					Return 0
			End Select
		End Get
	End Property

	''' <summary>
	''' Page limit of a section report; 0 for any other report type.
	''' </summary>
	Public ReadOnly Property MaxPages As Long
		Get
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return SectionReport.MaxPages
				Case Else
					Return 0
			End Select
		End Get
	End Property

	''' <summary>
	''' Page reports have no Document.Printer reachable here, so their printer name is only kept in
	''' this field.
	''' </summary>
	Protected mstrPrinter As String = Nothing

	''' <summary>
	''' Maps each group footer to its own group header; filled on first use by
	''' LazyInitDictDocumentGroupFooterToGroupHeaderMap.
	''' </summary>
	Private moDictDocumentGroupFooterToGroupHeaderMap As New Dictionary(Of SectionReportModel.Section, SectionReportModel.Section)
	''' <summary>
	''' Stationary background pages, created lazily in the PageStart handler, merged into the PDF by
	''' GetAsPdfStream and disposed by Dispose or DisposeObjects.
	''' </summary>
	Private stationary As mdReport.clStationaryPdfPages = Nothing

	''' <summary>
	''' Final PDF including QR code and stationary; once built, GetAsPdfStream returns this same
	''' stream without rendering again.
	''' </summary>
	Private moExportedPdfStreamWithQrCodeAndStationary As System.IO.MemoryStream = Nothing

	''' <summary>
	''' Visits every subreport in every section. The "rptHeader" subreport in the page header and
	''' the "rptFooter" subreport in the page footer get their report name from
	''' HeaderReport/FooterReport and a fixed size; every other subreport may grow and shrink. A
	''' bound DataField is moved into Tag as "DataField,Tag" and then cleared, so the engine no
	''' longer binds it.
	''' </summary>
	Private Sub FixHeaderAndFooter()
		For Each oSection As SectionReportModel.Section In SectionReport.Sections
			For Each TypedControl In oSection.Controls
				If TypeOf TypedControl Is SectionReportModel.SubReport Then
					Dim oSubReport As SectionReportModel.SubReport = TypedControl
					Dim booHeaderFooter As Boolean

					' All three conditions must hold; a header subreport with an empty
					' HeaderReport falls to the Else branch and is made growable like any other
					' subreport.
					If oSection.Type = Document.Section.SectionType.PageHeader AndAlso
					   oSubReport.Name = "rptHeader" AndAlso HeaderReport <> "" Then
						oSubReport.ReportName = mdReport.GetReportNameFromID(DataBlock, HeaderReport)
						booHeaderFooter = False

					ElseIf oSection.Type = Document.Section.SectionType.PageFooter AndAlso
						oSubReport.Name = "rptFooter" AndAlso FooterReport <> "" Then
						oSubReport.ReportName = mdReport.GetReportNameFromID(DataBlock, FooterReport)
						booHeaderFooter = False

					Else
						booHeaderFooter = True

					End If

					oSubReport.CanGrow = booHeaderFooter
					oSubReport.CanShrink = booHeaderFooter
					' Example: DataField "ID" and Tag "x" become Tag "ID,x" with DataField
					' Nothing. When Tag is Nothing, the DataField value is cleared without being
					' kept anywhere.
					If Not String.IsNullOrEmpty(oSubReport.DataField) Then
						If oSubReport.Tag IsNot Nothing Then
							oSubReport.Tag = oSubReport.DataField & "," & MakeText(oSubReport.Tag)
						End If
						oSubReport.DataField = Nothing

					End If

				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Base construction and InitializeComponent must run first so the engine objects and
	''' ReportType exist. A new section report then gets an empty "Detail" section and the script
	''' line "'VB.NET".
	''' </summary>
	Public Sub New(oDataBlock As clDataBlock)


		MyBase.New(oDataBlock)
		InitializeComponent()

		Select Case ReportType
			Case mdReport.enReportType.enRT_ActiveReports

				Dim oDetail = New SectionReportModel.Detail
				oDetail.Name = "Detail"
				SectionReport.Sections.Add(oDetail)


				SectionReport.AddCode("'VB.NET")


			Case Else
		End Select

	End Sub

#Region "Trace"
	Public Sub DebugTraceFetchData(strLog As String)
	End Sub
#End Region

#Region "Editinterface"
	''' <summary>
	''' Serialises the current layout as indented UTF-8 XML into memory and returns it as the hex
	''' text of a clBLOB; Save stores this text in the database.
	''' </summary>
	Public Function GetHexString() As String

		Dim oBLOB As New clBLOB
		Dim oStm As New IO.MemoryStream


		Dim settings As New XmlWriterSettings
		settings.Indent = True
		settings.Encoding = System.Text.Encoding.UTF8

		Dim TextWriter As XmlWriter = XmlWriter.Create(oStm, settings)

		Select Case ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				SectionReport.SaveLayout(TextWriter)
			Case mdReport.enReportType.enRT_ActivePageReports
				Me.PageReport.Save(TextWriter)
		End Select
		' Closing the XmlWriter flushes its buffer into oStm; without it the byte array would be
		' truncated.
		TextWriter.Close()
		oStm.Close()

		' MemoryStream.ToArray still returns the buffered bytes after Close.
		oBLOB.BinaryData = oStm.ToArray
		Return oBLOB.HexString
	End Function

	Public ReadOnly Property CurrentSqlQuery As String
		Get
			Return mstrSQLFull
		End Get
	End Property

#End Region

	''' <summary>
	''' Chooses the report's data. An external data source on the job is bound as-is. Otherwise the
	''' query is built (possibly prompting for parameters unless bNonInteractive) and executed once
	''' to learn whether it returns rows. The result table is bound for section reports; page
	''' reports get a second query variant bound as a table or as SQL text.
	''' </summary>
	Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)

		If moJob.ExternalDataSource Is Nothing Then


			mstrSQLFull = mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber,
				ReportLevel, bNonInteractive, -1, Nothing,
			 True, moJob.AddressUsage)

			' On cancel the report is marked empty so RunReport returns False; DataSource keeps
			' whatever it had before.
			If mdReport.IsUserCanceled(ParameterCache) Then
				ShowInfo(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing), Nothing)
				mbDataEmpty = True
				Return
			End If

			mdTracer.Trace("clActiveReport.SetSQL", mstrSQLFull, "")

			' Page reports build their own query with a different mode argument (0 when
			' non-interactive, 1 otherwise) and no address usage; mstrSQLFull still holds the
			' first query.
			If ReportType = mdReport.enReportType.enRT_ActivePageReports Then
				Dim strReportQuery As String = mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive,
					IIf(bNonInteractive, 0, 1), Nothing, True, Nothing)
				Dim oDt = DataBlock.GetDataEngine.GetDataTableFromQuery(strReportQuery, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
				mbDataEmpty = (oDt.Rows.Count = 0)

				' With the flag true the fetched DataTable is bound and the query runs only once;
				' otherwise the SQL text is bound and the engine runs the query again when
				' rendering.
				If IsDebugFlagTrue("AR_PAGEREPORTS_USE_DATATABLE", True) Then
					DataSource = oDt
				Else
					DataSource = strReportQuery
				End If

				Return
			End If


			Dim oDT2 As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQLFull, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
			mbDataEmpty = (oDT2.Rows.Count = 0)

			DataSource = oDT2


		Else
			' mbDataEmpty is not touched on this path and keeps its prior value.
			DataSource = moJob.ExternalDataSource
		End If

	End Sub


#Region "Datasource"
	''' <summary>
	''' The getter returns the engine's own object (a SectionReport data source or the PageReport
	''' DataSets collection), not necessarily the value that was set.
	''' </summary>
	Public Property DataSource As Object
		Get
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return SectionReport.DataSource
				Case mdReport.enReportType.enRT_ActivePageReports
					Return PageReport.Report.DataSets
				Case Else
					Return Nothing
			End Select
		End Get
		Set(value As Object)
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					' A string is treated as SQL: it is wrapped in an SqlDBDataSource with the
					' configured timeout and the normalised connection string. Any other object is
					' handed to the section report unchanged.
					If TypeOf value Is String Then
						Dim oTmp As New GrapeCity.ActiveReports.Data.SqlDBDataSource
						oTmp.CommandTimeout = Settings.DBProps.ReportQueryTimeOut.Value

						oTmp.ConnectionString = GetFixedConnectionString()
						oTmp.SQL = value
						SectionReport.DataSource = oTmp
					Else
						SectionReport.DataSource = value
					End If

				Case mdReport.enReportType.enRT_ActivePageReports

					' Page reports always read from a dataset named "ReportData"; an existing one
					' is reused, otherwise one is added.
					Dim oDS As PageReportModel.DataSet = PageReport.Report.DataSets.Where(Function(x) x.Name = "ReportData").Select(Function(x) x).FirstOrDefault
					If oDS Is Nothing Then
						oDS = New PageReportModel.DataSet
						PageReport.Report.DataSets.Add(oDS)
					End If

					oDS.Name = "ReportData"
					' ToList takes a snapshot so fields can be removed while iterating; unnamed
					' fields are dropped first.
					For Each f In oDS.Fields.ToList.Where(Function(x) String.IsNullOrEmpty(x.Name))
						oDS.Fields.Remove(f)
					Next


					' A DataTable replaces all data sources with a single DATASET-provider source
					' and rebuilds the field list from the table columns, with field name and data
					' field both equal to the column name.
					If TypeOf value Is DataTable Then

						Dim oDT As DataTable = CType(value, DataTable)

						'leere alle datasources
						PageReport.Report.DataSources.Clear()


						Dim oDSource As New PageReportModel.DataSource With {.Name = "eAgentur"}
						PageReport.Report.DataSources.Add(oDSource)
						oDSource.ConnectionProperties.DataProvider = "DATASET"

						oDS.Query = New PageReportModel.Query With {.DataSourceName = oDSource.Name}
						' The engine asks for the data through LocateDataSource at render time;
						' the lambda captures oDT and hands it back.
						AddHandler PageReport.Document.LocateDataSource, Sub(sender, args) args.Data = oDT


						oDS.Fields.Clear()
						For Each oColumn As DataColumn In oDT.Columns

							Dim strFieldName = oColumn.ColumnName
							Dim oField As New PageReportModel.Field(strFieldName, strFieldName, Nothing)

							If Not oDS.Fields.Any(Function(oContainedField) oContainedField.Name = strFieldName) Then

								oDS.Fields.Add(oField)
							End If

						Next

					Else

						'der Lesbarkeit halber wegen
						Dim oDataSource As PageReportModel.DataSource = Nothing

						' SQL text path: reuse the first data source or create one, then point it
						' at the database with the same connection string and integrated-security
						' setting as the data engine.
						If PageReport.Report.DataSources.Count = 0 Then
							oDataSource = New PageReportModel.DataSource
							PageReport.Report.DataSources.Add(oDataSource)
						Else
							oDataSource = PageReport.Report.DataSources(0)
						End If

						oDataSource.Name = "eAgentur"
						oDataSource.ConnectionProperties.DataProvider = "SQL"
						oDataSource.ConnectionProperties.ConnectString = GetFixedConnectionString()
						oDataSource.ConnectionProperties.IntegratedSecurity = DataBlock.GetDataEngine.DBInfo.IntegratedSecurity

						If oDS.Query Is Nothing Then oDS.Query = New PageReportModel.Query


						oDS.Name = "ReportData"
						oDS.Query.DataSourceName = oDataSource.Name
						oDS.Query.CommandType = PageReportModel.QueryCommandType.Text
						oDS.Query.CommandText = CType(value, String)

						'reportuserprofiles: eingesetzt, dass die daten geladen werden
						Dim oQuery = New PageReportModel.Query With {.DataSourceName = oDataSource.Name, .CommandType = PageReportModel.QueryCommandType.Text, .CommandText = CType(value, String)}
						oDS.Query = oQuery
						' SET FMTONLY ON with SchemaOnly makes SQL Server return only column
						' metadata, so the field list is read without fetching rows. Existing
						' fields stay, and new column names are appended once each.
						Using reader As IDataReader = DataBlock.ExecLayer.ExecuteDataReader("SET FMTONLY ON " & oQuery.CommandText.Expression & " SET FMTONLY OFF", Nothing, Nothing, True, True,
								-1, CommandBehavior.SchemaOnly)

							' Lese die Feldnamen aus
							For i As Integer = 0 To reader.FieldCount - 1
								Dim strFieldName = reader.GetName(i)

								Dim oField As New PageReportModel.Field(strFieldName, strFieldName, Nothing)


								If Not oDS.Fields.Any(Function(oContainedField) oContainedField.Name = oField.Name) Then

									oDS.Fields.Add(oField)
								End If
							Next
						End Using

					End If

			End Select

		End Set
	End Property

	''' <summary>
	''' Round-trips the engine's connection string through SqlConnectionStringBuilder, which parses
	''' it and emits it again in its own keyword form.
	''' </summary>
	Private Function GetFixedConnectionString() As String
		Dim oBuilder = New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(DataBlock.GetDataEngine.DBInfo.ConnectionString)
		Return oBuilder.ToString
	End Function


#End Region

	''' <summary>
	''' Binds a table and renders directly, without PrepareRun or the ReportType check; it is meant
	''' for section reports only.
	''' </summary>
	Public Sub RunWithDataSource(oTable As DataTable)
		SectionReport.DataSource = oTable
		SectionReport.Run()
	End Sub

	''' <summary>
	''' Exports to RTF in memory and decodes the bytes with Encoding.Default. For a report type
	''' other than the two handled, the result is an empty string.
	''' </summary>
	Friend Function GetRtf() As String
		Dim oExport As GrapeCity.ActiveReports.Export.Word.Section.RtfExport
		Dim oStm = New System.IO.MemoryStream

		Select Case ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				oExport = New GrapeCity.ActiveReports.Export.Word.Section.RtfExport
				oExport.Export(SectionReport.Document, oStm)

			Case mdReport.enReportType.enRT_ActivePageReports

				ExportRtfFromPageReport(PageReport.Document, oStm, False)

		End Select

		Return System.Text.Encoding.Default.GetString(oStm.ToArray)

	End Function

	''' <summary>
	''' Word rendering of a page report; bAsMHT True produces MHTML, which the HTML export uses for
	''' page reports.
	''' </summary>
	Private Shared Sub ExportRtfFromPageReport(oDoc As Document.PageDocument, oStm As IO.Stream, bAsMHT As Boolean)
		Dim oSettings As New GrapeCity.ActiveReports.Export.Word.Page.Settings
		oSettings.UseMhtOutput = bAsMHT 'used to output mhtml

		ExportPageReport(oDoc, New GrapeCity.ActiveReports.Export.Word.Page.WordRenderingExtension, oStm, oSettings)
	End Sub

	''' <summary>
	''' Renders into an in-memory stream provider. The image extension delivers pages as secondary
	''' streams, so the first secondary stream is copied; every other extension's output is the
	''' primary stream.
	''' </summary>
	Private Shared Sub ExportPageReport(oDoc As Document.PageDocument, oRenderingExtension As Extensibility.Rendering.IRenderingExtension,
										oStm As IO.Stream, settings As Extensibility.Rendering.ISettings)

		Dim provider = New Rendering.IO.MemoryStreamProvider()
		oDoc.Render(oRenderingExtension, provider, settings.GetSettings)
		If TypeOf oRenderingExtension Is GrapeCity.ActiveReports.Export.Image.Page.ImageRenderingExtension Then
			CType(provider.GetSecondaryStreams()(0).OpenStream(), IO.MemoryStream).CopyTo(oStm)
		Else
			CType(provider.GetPrimaryStream().OpenStream(), IO.MemoryStream).CopyTo(oStm)
		End If


	End Sub

	Private Sub FixImages()
		For Each oSection As SectionReportModel.Section In SectionReport.Sections
			For Each oControl In oSection.Controls
				If TypeOf oControl Is SectionReportModel.Picture Then
					Dim oPicBox As SectionReportModel.Picture = oControl
					Dim oImage As Image = oPicBox.Image
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Decodes any image GDI+ can read and re-encodes it as PNG. Any failure, including Nothing
	''' input or unreadable bytes, returns Nothing.
	''' </summary>
	Public Shared Function ConvertToBitmap(oImageBytes As Byte()) As Byte()
		Try
			Using oBitmap As Bitmap = Image.FromStream(New IO.MemoryStream(oImageBytes))
				Dim oStm As New IO.MemoryStream(oImageBytes.Length)
				oBitmap.Save(oStm, ImageFormat.Png)
				Return oStm.ToArray
			End Using

		Catch ex As Exception

		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Writes the current layout hex text into the moFillBasis row through the field FieldMap gives
	''' for "90800".
	''' </summary>
	Sub Save()
		Dim oFilbasData As New clRowData(moFillBasis)
		oFilbasData.Status = clRowData.enRowStatus.enReady
		oFilbasData.SetFieldData(FieldMap("90800"), GetHexString)
		clDataEngine.UpdateData(DataBlock, oFilbasData, Nothing, Nothing)
	End Sub

	''' <summary>
	''' One-time run setup guarded by Prepared: clears row caches from an earlier run, attaches the
	''' event handler, applies the layout printer and corrects section report page geometry.
	''' </summary>
	Sub PrepareRun()

		'Vorbereitung nur einmal übernehmen! Rekursion!
		If Not Prepared Then
			Prepared = True

			' Group tracking in SectionReport_SectionFormat reads these caches, so stale rows from
			' a previous run must not carry over.
			moLastRowCache = Nothing
			moLastButOneRowCacheForGroupFooter = Nothing

			moReportEventHandler = New clReportEventHandler(DataBlock)
			moReportEventHandler.InitEventHandling(Me, moJob)

			SetDummyPrinter() 'setzt centainen defaultdrucker, damit das layouten besser funktioniert (PRO-771)

			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					' Drops the right margin when the layout would not fit the paper. Example in
					' inches: 1 + 6.5 + 1 = 8.5 exceeds an 8.27 wide sheet, and setting the right
					' margin to 0 leaves 7.5, which fits.
					If SectionReport.PageSettings.Margins.Left + SectionReport.PrintWidth + SectionReport.PageSettings.Margins.Right > SectionReport.Document.Printer.PaperWidth Then
						SectionReport.PageSettings.Margins.Right = 0
					End If
					' Without a printer the paper size comes from the page settings; the PaperSize
					' constructor takes hundredths of an inch, so 8.27 in becomes 827.
					If SectionReport.Document.Printer.PrinterName = String.Empty Then
						Dim oPaper As New GrapeCity.ActiveReports.Printing.PaperSize(SectionReport.PageSettings.PaperName, CInt(SectionReport.PageSettings.PaperWidth * 100), CInt(SectionReport.PageSettings.PaperHeight * 100))
						SectionReport.Document.Printer.PaperSize = oPaper

					End If
				Case mdReport.enReportType.enRT_ActivePageReports

			End Select
		End If

	End Sub

	Public Property Output As String
		Get
			Return mstrOutput
		End Get
		Set(value As String)
			mstrOutput = value
		End Set
	End Property

	''' <summary>Implizites Setzen des Druckers kann zu lager beanspruchung führen</summary>
	Public Property Printer As String
		Set(value As String) 'als value übergabe printername
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					SectionReport.Document.Printer.PrinterName = value
				Case mdReport.enReportType.enRT_ActivePageReports
					mstrPrinter = value

			End Select
		End Set
		Get
			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					Return SectionReport.Document.Printer.PrinterName
				Case mdReport.enReportType.enRT_ActivePageReports
					Return mstrPrinter
				Case Else
					Throw New NotSupportedException
			End Select
		End Get
	End Property

	''' <summary>
	''' Copies name, size and style; the style is carried over by the numeric value of the
	''' System.Drawing enum.
	''' </summary>
	Friend Shared Function ConvertFont(oFont As System.Drawing.Font) As Document.Drawing.Font

		Dim oNewFont As Document.Drawing.Font

		Dim oFontStyle As Document.Drawing.FontStyle = oFont.Style

		oNewFont = New Document.Drawing.Font(oFont.Name, oFont.Size, oFontStyle)


		Return oNewFont
	End Function


#Region "Printer"

	Friend Function SetPrinter(output As String) As Boolean
		Return clActiveReport.SetGrapecityReportPrinter(SectionReport.Document.Printer, output)
	End Function

	''' <summary>
	''' Applies an output string of the form "Drucker: &lt;name&gt;;option;option". It handles the
	''' dialog, default-printer and layout-only entries specially; otherwise it sets the named
	''' printer and applies ;duplex/;simplex, ;color/;bw, ;trayN and ;copiesN, matched
	''' case-insensitively. It returns False only when the dialog is cancelled.
	''' </summary>
	Private Shared Function SetGrapecityReportPrinter(Document As GrapeCity.ActiveReports.Printing.Printer, strPrinter As String) As Boolean
		'<----------------------------------------------------------------------
		'| Setzt den Drucker einer Reportinstanz
		'|--->
		'| Rückgabe:
		'|   [boolean Status (True = O.K., False = Fehler)]
		'>----------------------------------------------------------------------	

		mdTracer.Trace("clActiveReport-Timing: SetGrapecityReportPrinter start. strPrinter =" & strPrinter, "", "")

		' Drops the first nine characters ("Drucker: ") and keeps the text up to the first ";".
		' Example: "Drucker: LaserA;duplex;tray1" gives "LaserA".
		Dim strPrinterName As String = Mid(strPrinter, 10, Integer.MaxValue).Split(New Char() {";"c}, StringSplitOptions.None)(0)

		If strPrinter.StartsWith("Drucker: Auswahldialog") Then
			' The dialog is preset to the default printer; only its OK or cancel result matters
			' here.
			Dim dlgPrint As New PrintDialog()
			If dlgPrint.PrinterSettings.PrinterName <> mdReport.clDefaultPrinterManager.GetDefaultPrinterName Then
				dlgPrint.PrinterSettings.PrinterName = mdReport.clDefaultPrinterManager.GetDefaultPrinterName
			End If
			dlgPrint.PrinterSettings = dlgPrint.PrinterSettings
			dlgPrint.UseEXDialog = True ' Vista-Druckdialog einsetzen
			dlgPrint.AllowPrintToFile = False
			dlgPrint.AllowCurrentPage = False
			dlgPrint.AllowSelection = False
			dlgPrint.AllowSomePages = True
			If dlgPrint.ShowDialog() <> DialogResult.OK Then
				Return False
			End If

		ElseIf strPrinter.StartsWith("Drucker: Standarddrucker") Then
			Document.PrinterSettings.PrinterName = mdReport.clDefaultPrinterManager.GetDefaultPrinterName
		ElseIf strPrinterName.StartsWith(c_strEmptyLayoutPrinter) Then
			Document.PrinterSettings.PrinterName = String.Empty
			Document.PrinterSettings.DefaultPageSettings.PaperSize = New GrapeCity.ActiveReports.Printing.PaperSize("Custom", 10, 10)
			mdTracer.Trace("clActiveReport-Timing: SetGrapecityReportPrinter 2a ", "", "")
		Else

			Document.PrinterSettings.PrinterName = strPrinterName
			mdTracer.Trace("clActiveReport-Timing: SetGrapecityReportPrinter 2 ", "", "")
			Dim lowerCasedPrinter = strPrinter.ToLower
			Try
				' Duplex is applied only when the printer reports duplex support; ";duplex" maps
				' to Vertical. Errors are traced and printing continues.
				If lowerCasedPrinter.Contains(";duplex") OrElse lowerCasedPrinter.Contains(";simplex") Then
					If Document.PrinterSettings.CanDuplex Then
						If lowerCasedPrinter.Contains(";duplex") Then
							Document.PrinterSettings.Duplex = GrapeCity.ActiveReports.Printing.Duplex.Vertical
						ElseIf lowerCasedPrinter.Contains(";simplex") Then
							Document.PrinterSettings.Duplex = GrapeCity.ActiveReports.Printing.Duplex.Simplex
						End If
					End If
				End If
			Catch ex As Exception
				mdTracer.Trace("clActiveReport-Error: Exception when setting duplex. strPrinter=" & strPrinter & vbNewLine & "Exception:" & ex.ToString, "", "")
			End Try

			Try
				' Same pattern for color: applied only when the printer supports color, with
				' errors traced and not rethrown.
				If lowerCasedPrinter.Contains(";color") OrElse lowerCasedPrinter.Contains(";bw") Then
					If Document.PrinterSettings.SupportsColor Then
						If lowerCasedPrinter.Contains(";color") Then
							Document.DefaultPageSettings.Color = True
						ElseIf lowerCasedPrinter.Contains(";bw") Then
							Document.DefaultPageSettings.Color = False
						End If
					End If
				End If

			Catch ex As Exception
				mdTracer.Trace("clActiveReport-Error: Exception when setting color. strPrinter=" & strPrinter & vbNewLine & "Exception:" & ex.ToString, "", "")
			End Try

			' ";trayN" selects PaperSources(N), counting from 0. Every index is tested and the
			' last match wins, so ";tray12" with 13 sources matches 1 and then 12, ending on 12.
			' No match only logs a warning.
			If lowerCasedPrinter.Contains(";tray") Then

				Dim blnSet = False
				For i As Integer = 0 To Document.PrinterSettings.PaperSources.Count - 1
					If lowerCasedPrinter.Contains(";tray" & i.ToString) Then
						Document.DefaultPageSettings.PaperSource = Document.PrinterSettings.PaperSources(i)
						blnSet = True
					End If
				Next

				If blnSet = False Then
					TraceWarn("Printer does not have tray specified in output. Ignoring tray selection. strOutput=" & strPrinter)
				End If
			End If
			' Any ";copies" turns on collation; only counts 1 to 9 are recognised, with the last
			' matching digit winning.
			If lowerCasedPrinter.Contains(";copies") Then
				Document.PrinterSettings.Collate = True
				For i As Short = 1 To 9
					If lowerCasedPrinter.Contains(";copies" & i.ToString) Then
						Document.PrinterSettings.Copies = i
					End If
				Next
			End If

		End If

		mdTracer.Trace("clActiveReport-Timing: SetGrapecityReportPrinter end ", "", "")

		Return True

	End Function

	''' <summary>
	''' Draws the DMS QR code into the first rendered page of a section report. It applies only when
	''' the job exists, the print flags allow it, PrintBarcode is set and a key is present; page
	''' reports are left unchanged.
	''' </summary>
	Private Sub SetBarcodeToDocument()
		If moJob IsNot Nothing AndAlso
			(moJob.ReportData.PrintFlags And mdReport.enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso
			moJob.PrintBarcode AndAlso
			Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then


			Select Case ReportType

				Case mdReport.enReportType.enRT_ActiveReports
					mdTracer.Trace("clActiveReport-Timing: printbarcode", "", "")
					Dim nSize As Single
					Dim nX As Single
					Dim nY As Single

					CalculateDMSBarcodeOutputPosition(nX, nY, nSize)
					SectionReport.Document.Pages(0).DrawImage(ConvertImage(clActiveReport.GetQRCode(moJob.DMSBarCodeKey)), nX, nY, nSize, nSize)

			End Select
		End If

	End Sub

	''' <summary>
	''' Converts the configured millimetre sizes to centimetres (×0.1) and then to inches, and
	''' places the code in the bottom-right corner of the first page. Example: 20 mm size and 10 mm
	''' margin on an 8.27 in wide page give x = 8.27 − 0.787 − 0.394 ≈ 7.09 in.
	''' </summary>
	Public Sub CalculateDMSBarcodeOutputPosition(ByRef x As Single, ByRef y As Single, ByRef nOutputSize As Single)

		nOutputSize = GrapeCity.ActiveReports.SectionReport.CmToInch(Settings.DBProps.DMSBarCodeSizeMM.Value * 0.1F)
		Dim nMarginRight As Single = GrapeCity.ActiveReports.SectionReport.CmToInch(Settings.DBProps.DMSBarCodeMarginMMRight.Value * 0.1F)
		Dim nMarginBottom As Single = GrapeCity.ActiveReports.SectionReport.CmToInch(Settings.DBProps.DMSBarCodeMarginMMBottom.Value * 0.1F)
		If SectionReport IsNot Nothing Then

			x = SectionReport.Document.Pages(0).Width - nOutputSize - nMarginRight
			y = SectionReport.Document.Pages(0).Height - nOutputSize - nMarginBottom
			For Each oQR In SectionReport.Document.Pages(0).CanvasItems
				' A control named "dmsbarcode" (any case) on the first page overrides the corner
				' position; its smaller side becomes the square size.
				If TypeOf oQR Is Document.Section.ControlInfo AndAlso CType(oQR, Document.Section.ControlInfo).Name.EqualsCI("dmsbarcode") Then
					x = CType(oQR, Document.Section.ControlInfo).Bounds.X
					y = CType(oQR, Document.Section.ControlInfo).Bounds.Y
					nOutputSize = mdTools.Min({CType(oQR, Document.Section.ControlInfo).Bounds.Width, CType(oQR, Document.Section.ControlInfo).Bounds.Height})
					Exit For
				End If
			Next
		ElseIf PageReport IsNot Nothing Then
			' Page reports take the page size and any "dmsbarcode" image from the report
			' definition, with lengths converted through ToMillimeters.
			Dim oPage As PageReportModel.ReportSectionPage = PageReport.Report.ReportSections(0).Page
			x = oPage.PageWidth.ToMillimeters() - nOutputSize - nMarginRight
			y = oPage.PageHeight.ToMillimeters() - nOutputSize - nMarginBottom
			For Each oQR In GrapeCity.ActiveReports.Rdl.Tools.ReportExtensions.GetAllReportItems(PageReport.Report).OfType(Of PageReportModel.Image)()
				If oQR.Name.EqualsCI("dmsbarcode") Then
					x = oQR.Left.ToMillimeters
					y = oQR.Top.ToMillimeters
					nOutputSize = mdTools.Min({oQR.Width.ToMillimeters(), oQR.Height.ToMillimeters()})
					Exit For
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Returns False only when SetSQL marked the data empty. Exceptions during rendering are shown
	''' to the user, and True is still returned.
	''' </summary>
	Public Overrides Function RunReport() As Boolean
		Try
			PrepareRun()
			If DataEmpty Then
				Return False
			End If

			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports
					SectionReport.Run()
				Case mdReport.enReportType.enRT_ActivePageReports
					PageReport.Run()
			End Select

			If Not mbThumbExists Then
				CreateThumb()
			End If
		Catch ex As Exception
			ShowError(ex, Nothing, True)
		End Try

		Return True
	End Function

	''' <summary>
	''' Renders pages 1 and 2 as an uncompressed TIFF and loads it as a Bitmap, which shows the
	''' first frame. Landscape pages are rotated by 270 degrees so the thumbnail stands upright.
	''' </summary>
	Public Overrides Function GetImage() As Bitmap
		Dim oExport As New GrapeCity.ActiveReports.Export.Image.Tiff.Section.TiffExport
		Dim oStm As New IO.MemoryStream
		Dim bRotate As Boolean = False
		oExport.CompressionScheme = GrapeCity.ActiveReports.Export.Image.Tiff.Section.CompressionScheme.None
		Dim oBitmap As Bitmap

		Select Case ReportType
			Case mdReport.enReportType.enRT_ActiveReports
				oExport.Export(SectionReport.Document, oStm, "1-2")
				bRotate = (SectionReport.PageSettings.Orientation = Document.Section.PageOrientation.Landscape)
			Case mdReport.enReportType.enRT_ActivePageReports
				Dim oSettings As New GrapeCity.ActiveReports.Export.Image.Page.Settings
				oSettings.ImageType = GrapeCity.ActiveReports.Export.Image.Page.Renderers.ImageType.TIFF
				oSettings.StartPage = 1
				oSettings.EndPage = 2
				ExportPageReport(PageReport.Document, New GrapeCity.ActiveReports.Export.Image.Page.ImageRenderingExtension(), oStm, oSettings)
				bRotate = (PageReport.Report.PaperOrientation = PageReportModel.PaperOrientation.Landscape)
		End Select

		oStm.Position = 0
		' GDI+ needs the source stream for the Bitmap's whole lifetime, so oStm is deliberately
		' not disposed here.
		oBitmap = New Bitmap(oStm)
		If bRotate Then
			oBitmap.RotateFlip(RotateFlipType.Rotate270FlipNone)
		End If
		Return oBitmap
	End Function

	''' <summary>
	''' Only for a fill-basis row that already exists. It stores a JPEG thumbnail of the first page
	''' and the MIME text "jpg" into the two fields FieldMap returns, and writes only when the row
	''' identifier has a key.
	''' </summary>
	Private Sub CreateThumb()
		If DataBlock.GetDataEngine.CheckIDExists(moFillBasis) Then
			Dim oThumb As Image = clImaging.CreateThumbnail(GetImage(), New System.Drawing.Size, False)
			Dim oStm As New IO.MemoryStream
			oThumb.Save(oStm, ImageFormat.Jpeg)

			Dim oBLOB As New clBLOB
			oBLOB.MimeType = "jpg"
			oBLOB.Stream = oStm

			Dim oRowData As New clRowData(moFillBasis)
			oRowData.Status = clRowData.enRowStatus.enReady
			oRowData.SetFieldData(FieldMap("90810"), oBLOB)
			oRowData.SetFieldData(FieldMap("90811"), oBLOB.MimeType)
			If oRowData.Identifier.Key IsNot Nothing Then
				clDataEngine.UpdateData(DataBlock, oRowData, Nothing, Nothing)
			End If
		End If
	End Sub

#End Region

#Region "Export"

#Region "Render"
	''' <summary>
	''' Lists section report controls whose font family comes from an .otf file in the system fonts
	''' folder, one line per font with the section and control names. Export shows this when PDF
	''' export fails with an ArgumentException; any error here returns the exception text instead.
	''' </summary>
	Private Function GetOtfFontUsageReport() As String

		Try

			If SectionReport IsNot Nothing Then

				Dim fileToInfo As New Dictionary(Of String, String)
				For Each file In IO.Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "*.otf")
					Try
						Dim col As New System.Drawing.Text.PrivateFontCollection
						col.AddFontFile(file)

						For Each fontFamily In col.Families
							fileToInfo.Add(fontFamily.Name, file)
						Next
					Catch ex As IO.FileNotFoundException
						'ignorieren
					End Try
				Next

				Dim fonts As New Dictionary(Of String, List(Of String))
				For Each oSection As SectionReportModel.Section In SectionReport.Sections

					For Each oControl As SectionReportModel.ARControl In oSection.Controls

						' Reflection is used because not every ARControl type has a Font property;
						' controls without one are skipped.
						Dim fontInfo = oControl.GetType().GetProperty("Font")
						If fontInfo IsNot Nothing Then
							Dim font = CType(fontInfo.GetValue(oControl, Nothing), System.Drawing.Font)

							If font IsNot Nothing AndAlso fileToInfo.ContainsKey(font.Name) Then
								If Not fonts.ContainsKey(font.Name) Then
									fonts.Add(font.Name, New List(Of String))
								End If
								fonts(font.Name).Add("Sektion """ & oSection.Name & """ Control """ & oControl.Name & """")
							End If

						End If

					Next
				Next

				Dim strFonts As String = ""

				For Each kvp In fonts
					strFonts &= vbNewLine & "Schriftart " & kvp.Key & " aus Datei " & fileToInfo(kvp.Key) & " verwendet in " & String.Join(",",
						kvp.Value)
				Next

				Return strFonts

			End If

			Return "Not a section report"
		Catch ex As Exception
			Return ex.ToString
		End Try

	End Function


	''' <summary>
	''' Writes the rendered report to oStm in the requested format and then records FileSize from
	''' the stream length, which requires a seekable stream. Most section report branches also
	''' update PageCount.
	''' </summary>
	Public Overrides Sub Export(lmode As mdReport.enExportFormat, oStm As IO.Stream, eExportIntention As mdReport.enExportIntention)
		Try

			Select Case lmode
				Case mdReport.enExportFormat.DOC
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							Dim oExport As GrapeCity.ActiveReports.Export.Word.Section.RtfExport
							oExport = New GrapeCity.ActiveReports.Export.Word.Section.RtfExport
							oExport.Export(SectionReport.Document, oStm)
							PageCount = SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							ExportRtfFromPageReport(PageReport.Document, oStm, False)

					End Select

				Case mdReport.enExportFormat.TIFF
					' Among these formats only TIFF and PDF carry the DMS QR code; for TIFF it is
					' drawn into the document before export.
					SetBarcodeToDocument()

					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports
							Dim oExport = New GrapeCity.ActiveReports.Export.Image.Tiff.Section.TiffExport()
							oExport.CompressionScheme = GrapeCity.ActiveReports.Export.Image.Tiff.Section.CompressionScheme.Lzw
							oExport.Export(SectionReport.Document, oStm)
							PageCount = SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							Dim oSettings = New GrapeCity.ActiveReports.Export.Image.Page.Settings
							oSettings.ImageType = GrapeCity.ActiveReports.Export.Image.Page.Renderers.ImageType.TIFF
							ExportPageReport(PageReport.Document, New GrapeCity.ActiveReports.Export.Image.Page.ImageRenderingExtension(), oStm, oSettings)


					End Select


				' CSV shares this branch and produces the same Excel 97 binary output as XLS.
				Case mdReport.enExportFormat.XLS, mdReport.enExportFormat.CSV
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports


							Dim oExpOpt As New GrapeCity.ActiveReports.Export.Excel.Section.XlsExport
							oExpOpt.FileFormat = GrapeCity.ActiveReports.Export.Excel.Section.FileFormat.Xls97Plus
							oExpOpt.AutoRowHeight = True
							oExpOpt.MultiSheet = False
							oExpOpt.RemoveVerticalSpace = True

							oExpOpt.Export(SectionReport.Document, oStm)
							PageCount = SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							Dim oSettings = New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtensionSettings
							oSettings.FileFormat = GrapeCity.ActiveReports.Export.Excel.Page.FileFormat.Xls
							ExportPageReport(PageReport.Document, New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtension, oStm, oSettings)
					End Select
				Case mdReport.enExportFormat.XLSX
					Select Case ReportType
						Case mdReport.enReportType.enRT_ActiveReports

							Dim oExpOpt As New GrapeCity.ActiveReports.Export.Excel.Section.XlsExport
							oExpOpt.FileFormat = GrapeCity.ActiveReports.Export.Excel.Section.FileFormat.Xlsx
							oExpOpt.AutoRowHeight = True
							oExpOpt.MultiSheet = False
							oExpOpt.RemoveVerticalSpace = True

							oExpOpt.Export(SectionReport.Document, oStm)
							PageCount = SectionReport.Document.Pages.Count
						Case mdReport.enReportType.enRT_ActivePageReports
							Dim oSettings = New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtensionSettings
							oSettings.FileFormat = GrapeCity.ActiveReports.Export.Excel.Page.FileFormat.Xlsx
							ExportPageReport(PageReport.Document, New GrapeCity.ActiveReports.Export.Excel.Page.ExcelRenderingExtension, oStm, oSettings)

					End Select

				Case mdReport.enExportFormat.PDF

					ExportToPdf(oStm)


				' The HtmlExport object is only used for section reports; page reports go through
				' the Word renderer with MHTML output. PageCount is set to 1 in both cases.
				Case mdReport.enExportFormat.HTML
					Dim oExport = New GrapeCity.ActiveReports.Export.Html.Section.HtmlExport()
					oExport.OutputType = GrapeCity.ActiveReports.Export.Html.Section.HtmlOutputType.RawHtml
					oExport.CharacterSet = GrapeCity.ActiveReports.Export.Html.Section.HtmlCharacterSet.UTF8
					Select Case ReportType

						Case mdReport.enReportType.enRT_ActiveReports

							oExport.Export(SectionReport.Document, oStm)
						Case mdReport.enReportType.enRT_ActivePageReports
							ExportRtfFromPageReport(PageReport.Document, oStm, True)
					End Select
					oExport = Nothing
					PageCount = 1

			End Select

			FileSize = oStm.Length

		Catch ex As ArgumentException
			Dim strFontDetails = GetOtfFontUsageReport()
			ShowError(ex, _TF("Der Bericht konnte nicht als PDF exportiert werden. Vermutlich wurde eine OTF-Schriftart verwendet{0}", strFontDetails), True)

		Catch ex As Exception
			ShowError(ex, Nothing, True)
		End Try

	End Sub


	''' <summary>
	''' Swaps width and height for landscape pages, so 8.5 by 11 becomes 11 by 8.5; portrait sizes
	''' are returned unchanged.
	''' </summary>
	Private Function GetRotatedPageSizeFromPage(page As Document.Section.Page) As SizeF

		If page.Orientation = Document.Section.PageOrientation.Landscape Then
			Return New SizeF(page.Size.Height, page.Size.Width)
		End If

		Return page.Size


	End Function

#End Region

#End Region

	Private Sub SectionReport_DataInitialize(sender As Object, e As EventArgs) Handles SectionReport.DataInitialize
		RaiseEvent DataInitialize(sender, e)
	End Sub

	''' <summary>
	''' Attached to every section's Format event in ReportStart. Page headers clear the current
	''' group's row Tag, and group headers with a DataField store the last fetched row in it. Group
	''' footers clear it again when their paired header is data-bound, and detail sections snapshot
	''' the last row and convert RTF rich text to HTML.
	''' </summary>
	Private Sub SectionReport_SectionFormat(sender As Object, e As EventArgs)
		Dim oSec As GrapeCity.ActiveReports.SectionReportModel.Section = sender

		If oSec.Type = Document.Section.SectionType.PageHeader Then
			DebugTraceFetchData("Page Start ------------------------------------------- ")

			If moCurrentGroupSection IsNot Nothing Then
				moCurrentGroupSection.Tag = Nothing
			End If
		ElseIf oSec.Type = Document.Section.SectionType.PageFooter Then
			DebugTraceFetchData("Page End   ^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^ ")

		ElseIf TypeOf (oSec) Is GrapeCity.ActiveReports.SectionReportModel.GroupHeader Then
			'Leeren Gruppenkopf verhindern

			If IsNotEmpty(CType(oSec, GrapeCity.ActiveReports.SectionReportModel.GroupHeader).DataField) Then
				If moReportEventHandler IsNot Nothing Then
					moCurrentGroupSection = moReportEventHandler.FormatingSection
				End If
				moCurrentGroupSection.Tag = moLastRowCache

			End If
		ElseIf TypeOf (oSec) Is GrapeCity.ActiveReports.SectionReportModel.GroupFooter Then
			LazyInitDictDocumentGroupFooterToGroupHeaderMap()
			' The footer must be in the map built from the section order; a footer without one
			' makes this lookup throw.
			Dim oHeader = CType(moDictDocumentGroupFooterToGroupHeaderMap(oSec), GrapeCity.ActiveReports.SectionReportModel.GroupHeader)

			'Leeren Gruppenkopf verhindern
			If IsNotEmpty(If(oHeader IsNot Nothing, oHeader.DataField, Nothing)) Then
				If moCurrentGroupSection IsNot Nothing Then
					moCurrentGroupSection.Tag = Nothing
				End If
			End If

		ElseIf TypeOf (oSec) Is GrapeCity.ActiveReports.SectionReportModel.Detail Then
			moLastDetailRowCache = moLastRowCache
			' Only text that starts with the RTF header "{\rtf1" is converted; plain text is left
			' untouched.
			For Each oRtb In oSec.Controls.OfType(Of GrapeCity.ActiveReports.SectionReportModel.RichTextBox)()
				If IsNotEmpty(oRtb.RTF) AndAlso oRtb.RTF.StartsWith("{\rtf1") Then
					oRtb.Html = ConvertRtfToHtml(oRtb.RTF)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Loads the RTF into a TXTextControl ServerTextControl and saves it as HTML. Any failure
	''' returns an empty string, which then becomes the control's Html.
	''' </summary>
	Private Function ConvertRtfToHtml(strRTF As String) As String
		Try
			Using txt As New TXTextControl.ServerTextControl

				txt.Create()
				txt.Load(strRTF, TXTextControl.StringStreamType.RichTextFormat)

				Dim strHTML = ""
				txt.Save(strHTML, TXTextControl.StringStreamType.HTMLFormat)
				Return strHTML
			End Using
		Catch ex As Exception
			SilentlyIgnoreException(ex)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Pairs footers with headers like brackets: each header is pushed, and each footer pops the
	''' most recent one. Example: H1, H2, Detail, F2, F1 gives F2→H2 and F1→H1. It fills only while
	''' the map is empty.
	''' </summary>
	Private Sub LazyInitDictDocumentGroupFooterToGroupHeaderMap()
		If moDictDocumentGroupFooterToGroupHeaderMap.Count = 0 Then
			Dim oStackOfGroupHeaders As New Stack(Of SectionReportModel.Section)
			For Each oSec In SectionReport.Sections
				If TypeOf oSec Is SectionReportModel.GroupHeader Then
					oStackOfGroupHeaders.Push(oSec)
				ElseIf TypeOf oSec Is SectionReportModel.GroupFooter Then
					Dim oHeader = oStackOfGroupHeaders.Pop
					Dim oFooter As SectionReportModel.Section = oSec
					moDictDocumentGroupFooterToGroupHeaderMap.Add(oFooter, oHeader)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Forwards the start event, then hooks SectionReport_SectionFormat to every section so group
	''' and RTF handling run during rendering.
	''' </summary>
	Private Sub clActiveReport_ReportStart(sender As Object, e As EventArgs) Handles SectionReport.ReportStart
		RaiseEvent ReportStart(sender, e)

		For Each oSec As SectionReportModel.Section In SectionReport.Sections
			AddHandler oSec.Format, New EventHandler(AddressOf SectionReport_SectionFormat)

		Next


	End Sub

	Public Overrides ReadOnly Property DataEmpty As Boolean
		Get
			Return mbDataEmpty
		End Get
	End Property

	Private ReadOnly Property IParentReportInfo_ParameterCache As mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache
		Get
			Return ParameterCache
		End Get
	End Property

	Private ReadOnly Property IParentReportInfo_ReportLevel As Integer Implements mdReport.IParentReportInfo.ReportLevel
		Get
			Return ReportLevel
		End Get
	End Property


	''' <summary>
	''' Eight formats; Export has branches for all of them except MAIL.
	''' </summary>
	Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
		Return New mdReport.enExportFormat() {mdReport.enExportFormat.DOC, mdReport.enExportFormat.TIFF, mdReport.enExportFormat.XLS, mdReport.enExportFormat.XLSX, mdReport.enExportFormat.CSV, mdReport.enExportFormat.PDF, mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL}
	End Function

	''' <summary>
	''' Upper-cases the text, turns underscores into hyphens, filters it against the listed
	''' character set with StripChar and keeps at most 15 characters. Example: "ab_12" becomes
	''' "AB-12".
	''' </summary>
	Public Shared Function PrepareQRCodeString(strAddArchiveTag As String) As String

		strAddArchiveTag = strAddArchiveTag.ToUpper.Replace("_", "-")
		strAddArchiveTag = Left(clStrUtil.StripChar(strAddArchiveTag, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:=#@;,^~", True), 15)
		Return strAddArchiveTag

	End Function

	''' <summary>
	''' QR image of 177 by 177 pixels built from the prepared text.
	''' </summary>
	Shared Function GetQRCode(strAddArchiveTag As String) As Bitmap
		strAddArchiveTag = PrepareQRCodeString(strAddArchiveTag)
		Return DMS.clBarCodeEngine.CreateQRCode(strAddArchiveTag, 177, 177)
	End Function

	''' <summary>
	''' Shared across instances: Nothing means the configured layout printer has not been checked
	''' yet. After the first check, True or False is reused for the rest of the process.
	''' </summary>
	Private Shared gmbDummyPrinterValid As Boolean?
	''' <summary>
	''' Applies the configured layout printer before rendering. The special layout-only entry means
	''' an empty printer name. A named printer is probed once with GetHdevmode, which throws when
	''' the printer does not exist; a failed probe informs the user once, unless running
	''' console-only, logs it and leaves the current printer in place.
	''' </summary>
	Private Sub SetDummyPrinter()
		Dim strPrinter = Settings.DBProps.ActiveReportsLayoutPrinterName
		If Not String.IsNullOrEmpty(strPrinter) Then
			If strPrinter.StartsWith(c_strEmptyLayoutPrinter) Then
				strPrinter = String.Empty
				gmbDummyPrinterValid = True
			Else

				If gmbDummyPrinterValid Is Nothing Then
					Try
						Dim dlgPrint As New PrintDialog()
						dlgPrint.PrinterSettings.PrinterName = strPrinter
						dlgPrint.PrinterSettings.GetHdevmode(New System.Drawing.Printing.PageSettings())
						gmbDummyPrinterValid = True
					Catch ex As Exception

						gmbDummyPrinterValid = False
						Dim strMessage = _TF("Der Drucker {0} ist in Ihrem System nicht vorhanden. Das PDF wird mit dem Drucker {1} gelayoutet.",
		 strPrinter, Printer)
						If Not ConsoleOnly Then
							ShowInfoOnce(Nothing, strMessage)
						End If
						LogError("clActiveReport.SetDummyPrinter", strMessage, Nothing)
					End Try
				End If

			End If
			If gmbDummyPrinterValid.Value Then Printer = strPrinter
		End If
	End Sub

	''' <summary>
	''' Runs only when the debug flag is set, a printer name exists and the process is in a terminal
	''' server session. It looks up the current paper size in the cached list, first by RawKind,
	''' then by full ToString text, then by PaperName, with the last match in a pass winning, and
	''' assigns the found size back. Errors are only traced.
	''' </summary>
	Friend Shared Sub fixEasyPrintingPaperBug(pd As System.Drawing.Printing.PrintDocument)
		If (IsDebugFlagTrue("FIX_EASY_PRINTING_BUG_18301", False)) Then
			If pd.PrinterSettings.PrinterName = "" Then Exit Sub 'no printer available
			If SystemInformation.TerminalServerSession Then
				Try
					Dim res As String = ""
					Dim parentCacheEntry = GetPaperSizes(pd)
					Dim currentPaperName As String = parentCacheEntry.currentPaperSize.ToString
					Dim rawKind As Integer = parentCacheEntry.currentPaperSize.RawKind
					Dim currentPaperName2 As String = parentCacheEntry.currentPaperSize.PaperName
					Dim currentPaperSize As System.Drawing.Printing.PaperSize = Nothing
					For Each ps As System.Drawing.Printing.PaperSize In parentCacheEntry.paperSizes
						If ps.RawKind = rawKind Then
							currentPaperSize = ps
							res &= " match on rawKind " & rawKind
						End If
					Next
					If currentPaperSize Is Nothing Then
						For Each ps As System.Drawing.Printing.PaperSize In parentCacheEntry.paperSizes
							If ps.ToString = currentPaperName Then
								currentPaperSize = ps
								res &= " match on full name " & currentPaperName
							End If
						Next
					End If
					If currentPaperSize Is Nothing Then
						For Each ps As System.Drawing.Printing.PaperSize In parentCacheEntry.paperSizes
							If ps.PaperName = currentPaperName2 Then
								currentPaperSize = ps
								res &= " match on paper name " & currentPaperName2
							End If
						Next
					End If
					If currentPaperSize IsNot Nothing Then pd.DefaultPageSettings.PaperSize = currentPaperSize
					TraceInfo("fixEasyPrintingPaperBug: " & res)
				Catch ex As Exception
					TraceWarn("fixEasyPrintingPaperBug: failed with error " & ex.ToString)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Print controller that raises EndPage before the base handling. It also swallows a
	''' Win32Exception from OnEndPrint with the one error code the existing comment explains; any
	''' other Win32 error is rethrown.
	''' </summary>
	Friend Class MimevelPrintController
		Inherits System.Drawing.Printing.StandardPrintController

		Public Event EndPage As System.Drawing.Printing.PrintPageEventHandler

		Public Overrides Sub OnEndPage(document As System.Drawing.Printing.PrintDocument, e As System.Drawing.Printing.PrintPageEventArgs)
			RaiseEvent EndPage(document, e)
			MyBase.OnEndPage(document, e)
		End Sub
		Public Overrides Sub OnEndPrint(document As System.Drawing.Printing.PrintDocument, e As System.Drawing.Printing.PrintEventArgs)
			Try
				MyBase.OnEndPrint(document, e)
			Catch ex As System.ComponentModel.Win32Exception
				If ex.ErrorCode <> &H80004005 Then
					Throw
				Else
					'#17448: at this point we are in a state that cannot be corrected.
					'we simply swallow the exception since if we re-throw it, PrintExtension will re-print the document.
					'and by the time we catch this exception, all pages have already been printed.
				End If
			End Try
		End Sub
	End Class

	''' <summary>
	''' Prints stationary beneath every page: each OnStartPage takes the page graphics from the base
	''' controller and draws the matching stationary page first.
	''' </summary>
	Private Class clActiveReportAddStationaryBackdropPrintController
		Inherits MimevelPrintController

		Public Sub New(stationary As mdReport.clStationaryPdfPages)
			stationaryDpi = Settings.DBProps.ActiveReportsPDFExportImageResolution.Value
			Me.stationary = stationary
			' The DPI is taken from the PDF export image resolution setting; values below 75 fall
			' back to 150, so 72 becomes 150.
			If stationaryDpi < 75 Then
				stationaryDpi = 150
			End If
		End Sub

		Public Overrides Function OnStartPage(document As System.Drawing.Printing.PrintDocument, e As System.Drawing.Printing.PrintPageEventArgs) As Graphics
			Dim g = MyBase.OnStartPage(document, e)
			' Incremented before drawing, so the first printed page asks for stationary page 1.
			currentPageNumber += 1
			stationary.DrawToGraphics(g, currentPageNumber, stationaryDpi, e.PageSettings.PaperSize)
			Return g
		End Function

		Private ReadOnly stationary As mdReport.clStationaryPdfPages

		Private ReadOnly stationaryDpi As Integer

		Private currentPageNumber As Integer = 0

	End Class

	''' <summary>
	''' Paper sizes cached for one printer. expiresAt is set to now plus the configured seconds, and
	''' Expired holds once now has reached it; 0 seconds makes every entry expire at once.
	''' </summary>
	Public Class clPrinterPageSizesCachentry

		Friend paperSizes As System.Drawing.Printing.PrinterSettings.PaperSizeCollection
		Friend currentPaperSize As System.Drawing.Printing.PaperSize

		Friend expiresAt As DateTime

		Public Sub New()
			ResetExpired()
		End Sub

		Public ReadOnly Property Expired As Boolean
			Get
				Return DateTime.Compare(DateTime.Now, expiresAt) >= 0
			End Get
		End Property

		Public Sub ResetExpired()
			expiresAt = DateTime.Now.AddSeconds(Settings.DBProps.ActiveReportsPrintPaperSizesCacheSeconds.Value)
		End Sub

	End Class


	''' <summary>
	''' Keyed by printer name; GetPaperSizes is the only code here that reads or adds entries, and
	''' it does so under SyncLock on this dictionary.
	''' </summary>
	Friend Shared printerPaperSizesCache As New Dictionary(Of String, clPrinterPageSizesCachentry)

	''' <summary>
	''' Returns the cached entry for the document's printer, or creates one. The current paper size
	''' is refreshed when missing or expired, while the size collection is read only once per entry.
	''' Up to five attempts are made, sleeping 50 ms after each exception while still holding the
	''' lock. If all attempts fail, the returned entry is not added to the cache and may have
	''' Nothing fields.
	''' </summary>
	Friend Shared Function GetPaperSizes(pd As System.Drawing.Printing.PrintDocument) As clPrinterPageSizesCachentry

		Dim parentCacheEntry As clPrinterPageSizesCachentry = Nothing
		SyncLock printerPaperSizesCache
			If Not printerPaperSizesCache.TryGetValue(pd.PrinterSettings.PrinterName, parentCacheEntry) Then
				parentCacheEntry = New clPrinterPageSizesCachentry()
			End If

			For i = 1 To 5
				Try
					If parentCacheEntry.Expired OrElse parentCacheEntry.currentPaperSize Is Nothing Then
						parentCacheEntry.currentPaperSize = pd.DefaultPageSettings.PaperSize
						parentCacheEntry.ResetExpired()
					End If
					If parentCacheEntry.paperSizes Is Nothing Then
						parentCacheEntry.paperSizes = pd.PrinterSettings.PaperSizes
					End If
					If Not printerPaperSizesCache.ContainsKey(pd.PrinterSettings.PrinterName) Then
						printerPaperSizesCache.Add(pd.PrinterSettings.PrinterName, parentCacheEntry)
					End If
					Return parentCacheEntry
				Catch
					Threading.Thread.Sleep(50)
				End Try
			Next
		End SyncLock
		Return parentCacheEntry
	End Function

	''' <summary>
	''' Replaces %[...]% placeholders in mail text. Section reports with a data source resolve names
	''' through SectionReport.Fields; otherwise page reports search every dataset's fields by exact
	''' name. The input text comes back unchanged on any exception or when neither engine applies.
	''' </summary>
	Public Function FillPlaceholders(text As String) As String Implements mdReport.IEmailReport.FillPlaceholders

		Try
			Dim oVBA = New clVBA(DataBlock, "mdReport.IEmailReport.FillPlaceholders")

			If SectionReport IsNot Nothing AndAlso SectionReport.DataSource IsNot Nothing Then
				'ActiveReports part
				Return ReplaceHtmlPlaceholders(text, oVBA, Function(fieldName As String, ByRef outFieldValue As Object)
															   If Me.SectionReport.Fields.Contains(fieldName) Then
																   outFieldValue = Me.SectionReport.Fields(fieldName).Value
																   Return True
															   Else
																   Return False
															   End If
														   End Function)

			ElseIf PageReport IsNot Nothing AndAlso PageReport.Report.DataSets IsNot Nothing Then
				'Page report part

				Return ReplaceHtmlPlaceholders(text, oVBA,
												Function(fieldName As String, ByRef outFieldValue As Object)

													For Each oDS As PageReportModel.DataSet In PageReport.Report.DataSets
														For Each oField As PageReportModel.Field In oDS.Fields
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
	''' For each placeholder it first tries a field lookup; text starting with "=" is evaluated as
	''' an expression through clVBA; anything else becomes a quoted not-found note. A failure of the
	''' whole replacement returns the input unchanged.
	''' </summary>
	Public Function ReplaceHtmlPlaceholders(input As String, oVBA As clVBA, GetFieldValue As mdReport.GetFieldValueHandler) As String

		Try
			Return gHtmlPlaceholderRegExp.Replace(input, Function(match As Match)
															  Dim placeholder = match.Groups(0).Value
															  ' Strips the two-character delimiters: "%[Name]%"
															  ' has length 8, so Substring(2, 4) gives "Name".
															  placeholder = placeholder.Substring(2, placeholder.Length - 4)

															  'erst als feld probieren
															  Dim fieldValue As Object = ""
															  If GetFieldValue(placeholder, fieldValue) Then
																  Return MakeText(fieldValue)
															  End If

															  ' Expressions are rewritten by FixExpression first;
															  ' field names inside them are resolved through the
															  ' same lookup, and unknown fields become empty text
															  ' with a trace warning.
															  If placeholder.StartsWith("="c) Then
																  placeholder = clReportEventHandler.FixExpression(placeholder, "FetchData", Nothing)
																  Try
																	  Return MakeText(oVBA.ExecuteLine(placeholder, False,
																		  Function(f As String)
																			  Dim result As Object = ""
																			  If GetFieldValue(f, result) Then
																				  Return MakeText(result)
																			  Else
																				  TraceWarn("<<Feld " & f & " nicht gefunden>>")
																				  Return ""
																			  End If
																		  End Function))
																  Catch ex As Exception
																	  LogException("clMetaReport.ReplaceHtmlPlaceholders error evaluating field " & placeholder, ex)

																	  ' An evaluation error is returned as quoted text
																	  ' inside the output, so the mail still goes out and
																	  ' shows which expression failed.
																	  Return """Fehler bei berechnetem Feld " & placeholder & ":" & ex.Message & " """
																  End Try

															  Else
																  Return """<<Feld " & placeholder & " nicht gefunden>>"""
															  End If
														  End Function)
		Catch ex As Exception
			LogException("clMetaReport.ReplaceHtmlPlaceholders", ex)
		End Try

		Return input
	End Function

	''' <summary>
	''' Takes the finished PDF (with QR code and stationary) and cuts the requested page range from
	''' it through clPDFReport.
	''' </summary>
	Public Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As mdReport.clStationaryPdfPages Implements mdReport.IExportPagesAsPdf.CreateStationaryPagesPdf
		Dim oStm = New System.IO.MemoryStream
		ExportToPdf(oStm)
		Return clPDFReport.CreateStationaryPagesPdf(oStm.ToArray(), nFirstPage, nMaxLastPage)
	End Function

	''' <summary>
	''' Re-encodes the bitmap as PNG in memory so it can be drawn onto a section report page canvas.
	''' </summary>
	Private Function ConvertImage(oBitmap As Image) As Document.Drawing.Image
		Dim oStm = New System.IO.MemoryStream(1024 * 1024)
		oBitmap.Save(oStm, ImageFormat.Png)
		Return Document.Drawing.Image.FromStream(oStm)
	End Function



	''' <summary>
	''' Skipped while no page exists. On the first real page it loads the job's stationary once, if
	''' the job names one, so GetAsPdfStream can merge it later; then it forwards the event.
	''' </summary>
	Private Sub clActiveReport_PageStart(sender As Object, e As EventArgs) Handles SectionReport.PageStart
		If SectionReport.CurrentPage Is Nothing Then Return

		If stationary Is Nothing AndAlso Me.moJob IsNot Nothing AndAlso Not String.IsNullOrEmpty(moJob.ReportStationaryID) Then
			Dim rowId As clRowIdentifier = mdReport.GetStationaryReportIdFromReportID(Me.DataBlock, moJob.ReportStationaryID)
			stationary = mdReport.CreateStationaryFromReportID(Me.DataBlock, rowId)
		End If

		RaiseEvent PageStart(sender, e)
	End Sub


	''' <summary>
	''' Accepts either a file name or a stream; any other type throws ArgumentException. The cached
	''' PDF is rewound first because an earlier call leaves its position at the end.
	''' </summary>
	Friend Sub ExportToPdf(filenameOrStream As Object)

		Dim oStm = GetAsPdfStream()

		oStm.Position = 0

		If TypeOf filenameOrStream Is String Then

			WriteStreamToFile(oStm, CType(filenameOrStream, String))

			If SectionReport IsNot Nothing Then
				PageCount = SectionReport.Document.Pages.Count
			End If

		ElseIf TypeOf filenameOrStream Is System.IO.Stream Then
			oStm.CopyTo(CType(filenameOrStream, System.IO.Stream))

			If SectionReport IsNot Nothing Then
				PageCount = SectionReport.Document.Pages.Count
			End If
		Else
			Throw New ArgumentException("ExportToPdf: invalid parameter type: " & TypeName(filenameOrStream), "filenameOrStream")
		End If

	End Sub


	''' <summary>
	''' Builds the PDF only on the first call, then caches it. Export settings come from the
	''' database properties, and the keywords carry the recipient ID. After rendering, the DMS QR
	''' code is stamped on page 1 and the stationary is merged; later calls return the cached
	''' stream.
	''' </summary>
	Friend Function GetAsPdfStream() As IO.MemoryStream
		If moExportedPdfStreamWithQrCodeAndStationary Is Nothing Then
			Dim oExport As GrapeCity.ActiveReports.Export.Pdf.Section.PdfExport

			oExport = New GrapeCity.ActiveReports.Export.Pdf.Section.PdfExport
			oExport.Options.Application = "mimevel eAgentur"

			oExport.ImageResolution = Settings.DBProps.ActiveReportsPDFExportImageResolution.Value
			oExport.ImageQuality = Settings.DBProps.ActiveReportsPDFExportImageQuality.Value
			oExport.ImageInterpolation = GrapeCity.ActiveReports.Export.Pdf.Enums.ImageInterpolation.Auto
			oExport.Version = CType(Settings.DBProps.ActiveReportsPDFExportVersion.Value, GrapeCity.ActiveReports.Export.Pdf.Section.PdfVersion)

			Try
				If moJob IsNot Nothing AndAlso moJob.Recipient IsNot Nothing Then
					oExport.Options.Keywords = String.Format("ixbeRen FillBasis:" & moJob.Recipient.FullID)
				End If
			Catch ex As Exception
				ShowError(ex, _T("Harmloser aber unerwarteter Fehler: clActiveRport Export pdf: Keyword feld kann nicht gesetzt werden.", Nothing),
						True)
				'keyword Feld zu lang
			End Try

			Dim oStm = New IO.MemoryStream(1024 * 1024)

			Select Case ReportType
				Case mdReport.enReportType.enRT_ActiveReports

					oExport.Export(SectionReport.Document, oStm)
					PageCount = SectionReport.Document.Pages.Count
				Case mdReport.enReportType.enRT_ActivePageReports
					Dim oSettings As New GrapeCity.ActiveReports.Export.Pdf.Page.Settings()
					If CInt(oExport.Version) < 11 Then
						oSettings.EmbedFonts = GrapeCity.ActiveReports.Export.Pdf.Page.FontEmbedding.Embed
					Else
						oSettings.EmbedFonts = GrapeCity.ActiveReports.Export.Pdf.Page.FontEmbedding.DoNotEmbed
					End If
					Dim oExtension As New GrapeCity.ActiveReports.Export.Pdf.Page.PdfRenderingExtension()

					ExportPageReport(PageReport.Document, oExtension, oStm, oSettings)

			End Select

			'PDF befindet sich in oStm

			oStm.Position = 0

			oExport.Dispose()

			oExport = Nothing

			' Same conditions as SetBarcodeToDocument. The QR code is added to the PDF output here
			' instead of being drawn into the document.
			If moJob IsNot Nothing AndAlso
					(moJob.ReportData.PrintFlags And mdReport.enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso
					moJob.PrintBarcode AndAlso
					Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then

				mdTracer.Trace("clActiveReport-Timing: enExportFormat.PDF: Add DMS Barcode to result PDF", "", "")

				Dim nSize As Single
				Dim nX As Single
				Dim nY As Single

				CalculateDMSBarcodeOutputPosition(nX, nY, nSize)
				Dim stmEx = New IO.MemoryStream
				Dim oLoc As QRBarcodeLocation()
				If SectionReport IsNot Nothing Then
					' PDF coordinates are in points (72 per inch) from the bottom edge, so y is
					' flipped. Example: 11 in page, nY 9.8, size 0.8 give (11 − 9.8 − 0.8) × 72 =
					' 28.8 pt.
					oLoc = {New QRBarcodeLocation(1,
											  New RectangleF(nX * 72, (SectionReport.Document.Pages(0).Height - nY - nSize) * 72, nSize * 72,
												 nSize * 72))}
					PdfFormFiller.AddQRBarcode(oStm, stmEx, GetQRCode(moJob.DMSBarCodeKey), oLoc)
					' The input stream is disposed and replaced by the stamped copy, so only the
					' newest stream stays alive.
					oStm.Dispose()
					oStm = stmEx
				Else
					Dim oPage As PageReportModel.ReportSectionPage = PageReport.Report.ReportSections(0).Page
					oLoc = {New QRBarcodeLocation(1,
											  New RectangleF(nX * 72, (oPage.PageHeight.ToMillimeters() - nY - nSize) * 72, nSize * 72,
												 nSize * 72))}
					PdfFormFiller.AddQRBarcode(oStm, stmEx, GetQRCode(moJob.DMSBarCodeKey), oLoc)
					oStm.Dispose()
					oStm = stmEx
				End If
			End If

			' Stationary merges into a new stream built from the bytes; the result is what gets
			' cached.
			If stationary IsNot Nothing Then
				oStm = New IO.MemoryStream(mdReport.AddStationaryToPdf(oStm.ToArray, stationary))
			End If
			moExportedPdfStreamWithQrCodeAndStationary = oStm
		End If

		Return moExportedPdfStreamWithQrCodeAndStationary

	End Function

	''' <summary>
	''' Replaces the stream's content in place: the merged bytes are written after truncating, and
	''' the position is left at the end of the new content.
	''' </summary>
	Friend Shared Sub AddStationaryToPdf(pdfInputStm As IO.MemoryStream, stationary As mdReport.clStationaryPdfPages)
		Dim rslt = mdReport.AddStationaryToPdf(pdfInputStm.ToArray(), stationary)
		pdfInputStm.SetLength(0)
		pdfInputStm.Position = 0
		pdfInputStm.Write(rslt)
	End Sub

	''' <summary>
	''' Standard dispose pattern: engine objects are disposed only when called from Dispose, while
	''' the stationary is disposed in both cases. disposedValue prevents a second pass.
	''' </summary>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If Me.SectionReport IsNot Nothing Then
					Me.SectionReport.Dispose()
				End If
				If Me.PageReport IsNot Nothing Then
					Me.PageReport.Dispose()
				End If
			End If

			If stationary IsNot Nothing Then stationary.Dispose()

		End If
		Me.disposedValue = True
	End Sub


	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub


	Private disposedValue As Boolean

	Private Sub SectionReport_PageEnd(sender As Object, e As EventArgs) Handles SectionReport.PageEnd
		RaiseEvent PageEnd(sender, e)
	End Sub

	Private Sub SectionReport_ReportEnd(sender As Object, e As EventArgs) Handles SectionReport.ReportEnd
		RaiseEvent ReportEnd(sender, e)
	End Sub

	''' <summary>
	''' The handler asks to be released; its objects are disposed and the reference dropped, so
	''' DisposeObjects will not touch it again.
	''' </summary>
	Private Sub moReportEventHandler_DisposeMe() Handles moReportEventHandler.DisposeMe
		moReportEventHandler.DisposeObjects()
		moReportEventHandler = Nothing
	End Sub

	''' <summary>
	''' Tears the report down explicitly. It releases the event handler, data references and
	''' parameter cache, then removes and disposes every control, section, style sheet, the document
	''' and the report. Each step has its own handler for exceptions so the later steps still run,
	''' and the instance cannot be rendered again afterwards.
	''' </summary>
	Public Overrides Sub DisposeObjects()
		Try
			If moReportEventHandler IsNot Nothing Then moReportEventHandler.DisposeObjects()
		Catch ex As Exception

		End Try
		moReportEventHandler = Nothing

		Me.DataBlock = Nothing
		Me.moFillBasis = Nothing
		Me.moLastRowCache = Nothing
		Me.moLastButOneRowCacheForGroupFooter = Nothing
		Me.ParameterCache = Nothing

		If Me.SectionReport IsNot Nothing Then
			Try
				If Me.SectionReport.Sections IsNot Nothing Then
					For Each section As SectionReportModel.Section In Me.SectionReport.Sections
						' Controls are removed one at a time from index 0 rather than in a For
						' Each, because removing while enumerating the collection would break the
						' loop.
						While section.Controls.Count > 0
							Dim ctrl = section.Controls.Item(0)
							section.Controls.Remove(ctrl)
							ctrl.Dispose()
						End While
						section.Dispose()
					Next
					Me.SectionReport.Sections.Clear()
				End If
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
			Try
				Me.SectionReport.StyleSheet.Clear()
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
			Try
				Me.SectionReport.Document.Dispose()
				Me.SectionReport.Dispose()
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
		End If
		Try
			If stationary IsNot Nothing Then stationary.Dispose()
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try

	End Sub

End Class
