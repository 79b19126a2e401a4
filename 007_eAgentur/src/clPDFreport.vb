' Builds a filled PDF form report and keeps its bytes in the PDF member. The constructor reads
' settings from the data block, picks the template bytes, runs the report query once, and parses
' optional XML settings for a content-system source and for protecting the result. RunReport calls
' FillPDFDoc. FillPDFDoc maps the first result row, or the print job's extra values, to form
' fields, lets an optional script act before and after filling, then writes the final bytes, file
' size and page count back. Print, GetImage and CreatePageMetafiles all read PDF, so they show the
' unfilled template until RunReport has run.
Imports System.Xml
Imports eAgentur.Net.Tools

Partial Public Class clPDFReport

    Inherits mdReport.clReportBase
    Implements mdReport.IEmailReport
    Implements mdReport.IExportPageAsEMF
    Implements mdReport.IParentReportInfo
    Implements IDisposable

    ''' <summary>
    ''' Print job that supplies the document number, address usage, languages, barcode flag and
    ''' extra fill values, and is handed to the script and the printer.
    ''' </summary>
    Private moJob As clPrintJob
    Private moFillBasis As clRowData 'Eigentlich egal was reinkommt, wichtig ist, der die eindeutige ID enthält
    Private mstrSQL As String
    ''' <summary>
    ''' Set by SetSQL: true when the user cancelled the parameter query or the query returned no
    ''' rows; exposed through DataEmpty.
    ''' </summary>
    Private mbDataEmpty As Boolean
    Private mstrCode As String = ""

    ''' <summary>
    ''' Shared with parent and child reports. The constructor may replace it so that nested reports
    ''' reuse the same parameter answers.
    ''' </summary>
    Public ParameterCache As New mdReport.ReportParameterCache
    ''' <summary>
    ''' Nesting depth passed to BuildReportQuery: 0 for a top-level report, and the parent's level
    ''' plus one for a child report.
    ''' </summary>
    Public ReportLevel As Integer = 0

    Private mbThumbExists As Boolean = False   'Schaut lediglich, ob ein Bild im Datenblock drin ist. Inhaltlich wird es nicht geprüft

    ''' <summary>
    ''' Holds the template (or content-system) PDF until FillPDFDoc replaces it with the filled
    ''' result.
    ''' </summary>
    Public PDF As New clBLOB
    ''' <summary>
    ''' Filled only when the form filler returns a "QRBarcodeLocations" entry; Print passes it on to
    ''' the PDF printer.
    ''' </summary>
    Public QRBarcodeLocations As garveLin.Net.Tools.QRBarcodeLocation()

    ''' <summary>
    ''' Semicolon-separated names of form fields that stay out of the flatten list; the value "*"
    ''' makes FillPDFDoc pass Nothing as that list.
    ''' </summary>
    Private editableFieldsList As String = Nothing
    ''' <summary>
    ''' Both stay empty unless the XML settings contain a CMS element; while both are empty,
    ''' FillPDFDoc fills the template bytes directly.
    ''' </summary>
    Private Property CMSContext As String = String.Empty
    Private Property CMSKey As String = String.Empty

    Public Property PageCount As Integer
    ''' <summary>
    ''' True only when the XML setting ProtectResultPdf is exactly "1"; FillPDFDoc then uses the
    ''' configured protection password unless the job prints a barcode.
    ''' </summary>
    Public Property ProtectResultPdf As Boolean

    Public Overrides ReadOnly Property ReportType As mdReport.enReportType
        Get
            Return mdReport.enReportType.enRT_PDFMerge
        End Get
    End Property

    ''' <summary>
    ''' Full constructor: reads the settings, picks the PDF source and runs the report query once.
    ''' It does not fill the form; that happens in RunReport.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone

        ReportName = DirectCast(DataBlock.GetFieldData("90001"), String)
        TemplateFile = mdTools.FixPath(DirectCast(DataBlock.GetFieldData("90002"), String))
        QueryString = DirectCast(DataBlock.GetFieldData("90003"), String)
        WhereClause = DirectCast(DataBlock.GetFieldData("90004"), String)
        mstrCode = mdTypes.MakeText(DataBlock.GetFieldData("90821"))
        mbThumbExists = Not String.IsNullOrEmpty(mdTypes.MakeText(DataBlock.GetFieldData("90811")))

        If oParameterCache IsNot Nothing Then
            ParameterCache = oParameterCache
        End If

        ' Runs after the explicit cache check, so a parent report's cache always wins and a child
        ' report shares its parent's parameter answers.
        If oParentReport IsNot Nothing Then
            ParameterCache = oParentReport.ParameterCache
            ReportLevel = oParentReport.ReportLevel + 1
        End If

        Dim pdfZugriffstyp As String = Nothing
        ' Three sources in priority order: stored PDF bytes, a hex string in the access-type
        ' field, or the embedded blank page.
        If DataBlock.GetFieldData("90818") IsNot Nothing Then
            'PDF-Bytes stehen drin
            PDF.MimeType = "pdf"
            PDF.BinaryData = DirectCast(DataBlock.GetFieldData("90818"), Byte())
            ' The access-type text is kept only in this branch. Because of that, XML settings
            ' (CMS, protection) are read only when stored PDF bytes exist.
            pdfZugriffstyp = DirectCast(DataBlock.GetFieldData("90800"), String)
        ElseIf DataBlock.GetFieldData("90800") IsNot Nothing Then
            '"altes" (in Templates/xy/xy) oder neues (in DBPROPS) - Template PDF
            'Sollte aber nie gesetzt sein...
            PDF.MimeType = "pdf"

            ' A value that is not valid hex raises FormatException, and the embedded blank page is
            ' used instead.
            Try
                PDF.HexString = DirectCast(DataBlock.GetFieldData("90800"), String)
            Catch ex As System.FormatException
                PDF.BinaryData = mdTools.GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
            End Try
        Else
            'Die Berichtsvorlage hat im neuen Berichtsdesigner immer ein PDF. 
            PDF.BinaryData = mdTools.GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
        End If

        'Beim ersten aufrufen die PDF-Source fixieren
        SetSQL(mdTypes.MakeText(DataBlock.GetFieldData("90003")), mdTypes.MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)

        'XML-Felder editierbar lassen
        editableFieldsList = moFillBasis.FieldData("90823", Nothing).ValueString

        Try
            ' Only text that begins with "<" is parsed as XML. A parse error is shown, and
            ' ProtectResultPdf and the CMS values keep their defaults.
            If pdfZugriffstyp IsNot Nothing AndAlso pdfZugriffstyp.StartsWith("<"c) Then
                Dim xmlDoc = XDocument.Parse(pdfZugriffstyp)
                ' The XML axis Value gives Nothing when the element is absent, so the comparison
                ' with "1" below yields False.
                Dim protectResultPdfSetting = xmlDoc...<settings>...<ProtectResultPdf>.Value
                If xmlDoc...<settings>...<CMS>.Any Then
                    CMSContext = xmlDoc...<settings>...<CMS>...<Context>.Value
                    CMSKey = xmlDoc...<settings>...<CMS>...<Key>.Value
                End If

                'Auf Option "Fertige Formulare mit eAgentur schützen" prüfen
                ProtectResultPdf = (protectResultPdfSetting = "1")
            End If

        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    'internal, weil im DMS nur die Miniaturansicht des Berichts angezeigt wird und die restlichen Eigenschaften NICHT gefüllt sind, die GetImage-Methode aber schon Bilder zurückliefern kann.
    Friend Sub New(oDataBlock As clDataBlock, oReportID As clRowData, oJob As clPrintJob, oResultPdf As Byte(), nPageCount As Integer)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oReportID.Clone

        ReportName = DirectCast(DataBlock.GetFieldData("90001"), String)
        TemplateFile = mdTools.FixPath(DirectCast(DataBlock.GetFieldData("90002"), String))
        QueryString = DirectCast(DataBlock.GetFieldData("90003"), String)
        WhereClause = DirectCast(DataBlock.GetFieldData("90004"), String)
        mstrCode = mdTypes.MakeText(DataBlock.GetFieldData("90821"))

        PDF.BinaryData = oResultPdf

        PageCount = nPageCount

        mbThumbExists = True
    End Sub

    Public Property Code As String
        Get
            Return mstrCode
        End Get
        Set(value As String)
            mstrCode = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the final SQL from the report query, the filter, the shared parameters and the job's
    ''' document number, then loads the rows into moData with the configured report query timeout.
    ''' </summary>
    Private Sub SetSQL(ByVal strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        mstrSQL = mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)

        'Abfrage abgebrochen?
        If mdReport.IsUserCanceled(ParameterCache) Then
            ' On cancel, moData is not loaded and DataEmpty reports true, so callers can skip the
            ' report.
            MessageBox.Show(mdGlobals._T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
            Exit Sub
        End If

        moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, mdGlobals.Settings.DBProps.ReportQueryTimeOut.Value)

        mbDataEmpty = moData Is Nothing OrElse moData.Rows.Count = 0
    End Sub

    Private Sub Fill()
        FillPDFDoc(editableFieldsList)
    End Sub

    Public Sub SaveAs(ByVal strFileName As String)
        PDF.SaveFile(strFileName)
    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function

    ''' <summary>
    ''' Turns the first data row into form field values, selects the source PDF, runs the script
    ''' hooks, fills the form and stores the result bytes, FileSize and PageCount.
    ''' </summary>
    Public Sub FillPDFDoc(Optional editableFieldsList As String = "*")
        Try
            ' With no rows, the method returns at once: PDF keeps the template bytes and PageCount
            ' and FileSize are not set.
            If Not moData.IsInitialized OrElse moData.Rows.Count = 0 Then Exit Sub

            'Code dynamisch laden...
            Dim oScr As mdBaseScripts.BasePdfReport = Nothing

            ' The script is optional. A script error is shown, and the plain base script then runs
            ' with empty hooks.
            If mdTools.IsNotEmpty(mstrCode) Then
                Try
                    oScr = CType(mdGlobals.ScriptManager.GetScriptInstance(DataBlock, mstrCode, "clPdfReport.FillPDFDoc", Nothing), mdBaseScripts.BasePdfReport)
                    oScr.vb = New clVBA(DataBlock, "clMetaReport")
                    oScr.Data = moData
                Catch ex As clScriptException
                    mdTools.ShowError(ex, mdGlobals._T("Script-Fehler beim befüllen des PDFs", Nothing), True)
                End Try
            End If

            If oScr Is Nothing Then
                oScr = New mdBaseScripts.BasePdfReport
            End If

            Dim bArchiveReport = moJob.ArchiveReport
            oScr.PrintJob = moJob

            Dim oHash As New Dictionary(Of String, String)
            ' Example: for field "Amount", if the query has that column, row 0's value is
            ' formatted with the mapped field format. If the column is missing, the job's
            ' AdditionalFillValues entry is used, or else "".
            For Each strField As String In GetFields()
                If String.IsNullOrEmpty(strField) Then Continue For
                Dim oContent
                If moData.Columns.Contains(strField) Then
                    oContent = moData.Rows(0)(strField)
                    Dim strFieldID = DataBlock.FieldMap.FieldIDbyRealName(strField)
                    If oContent IsNot Nothing AndAlso Not String.IsNullOrEmpty(strFieldID) Then
                        Dim strFormat = DataBlock.FieldMap(strFieldID).FieldFormat
                        If Not String.IsNullOrEmpty(strFormat) Then
                            oContent = mdToolsPrivate.Format(oContent, strFormat, Nothing)
                        End If
                    End If
                Else
                    oContent = ""
                    If moJob IsNot Nothing AndAlso moJob.AdditionalFillValues IsNot Nothing Then
                        If moJob.AdditionalFillValues.ContainsKey(strField) Then
                            oContent = moJob.AdditionalFillValues(strField)
                        End If
                    End If
                End If
                ' Every value becomes decoded text. A repeated field name overwrites the earlier
                ' entry.
                Dim value = mdDeEncode.Decode(mdTypes.MakeText(oContent))
                oHash(strField) = value
            Next

            Dim memStream = New IO.MemoryStream()
            ' Every field is flattened except those named in the editable list. Example: fields A,
            ' B and C with the list "B;C" leave only A to flatten.
            Dim fieldsToFlatten As New List(Of String)(oHash.Keys)
            For Each edFieldname In mdTypes.MakeText(editableFieldsList).Split(";"c)
                fieldsToFlatten.Remove(edFieldname)
            Next
            If editableFieldsList = "*" Then fieldsToFlatten = Nothing

            'Im 1. Schritt wird entschieden, welches PDF benutzt wird.
            Dim resultPdf As garveLin.Net.Tools.Pdf = Nothing
            ' Source selection: the template is used unless a CMS context or key is set. If the
            ' CMS lookup fails or has no key, the template is used as well.
            If mdTools.IsEmpty(CMSContext) AndAlso mdTools.IsEmpty(CMSKey) Then
                resultPdf = New garveLin.Net.Tools.Pdf(PDF.BinaryData) 'Die Vorlage ist immer, soweit nicht anders angegeben
            Else
                Try
                    Dim context As clRowIdentifier = Nothing
                    ' The context "global" looks up the CMS file without a row context; any other
                    ' value is read as a row name in the data block.
                    If CMSContext <> "global" Then
                        context = DataBlock.GetRow(CMSContext, False).Identifier
                    End If

                    If mdTools.IsEmpty(CMSKey) Then
                        mdTools.ShowError(mdGlobals._TF("Es ist kein CMS-Key zum CMS-Context {0} im Bericht hinterlegt" & vbCrLf &
                                                        "Es wird die Berichtsvorlage verwendet.", CMSContext))
                        resultPdf = New garveLin.Net.Tools.Pdf(PDF.BinaryData) 'Die Vorlage als Fallback
                    Else
                        Dim cmsFile = clCms.GetFileForKey(DataBlock, context, CMSKey, moJob.Language, moJob.DefaultLanguage)

                        Dim cmsFileName = mdTools.FixPath(cmsFile.File)
                        ' The CMS file replaces the PDF bytes only if it exists and ends in
                        ' ".pdf"; otherwise the template bytes stay.
                        If clArchiveStorage.Exists(cmsFileName) AndAlso cmsFileName.EndsWithCI(".pdf") Then
                            PDF.BinaryData = clArchiveStorage.ReadAllBytes(cmsFileName)
                        End If
                        resultPdf = New garveLin.Net.Tools.Pdf(PDF.BinaryData)
                    End If

                Catch ex As Exception
                    mdTools.ShowError(ex, mdGlobals._TF("Fehler beim Laden des PDF's aus dem Content-System (Context: {0}, CMS-Key: {1}.)" & vbCrLf &
                                                        "Es wird die Berichtsvorlage verwendet.", CMSContext, CMSKey), True)
                    resultPdf = New garveLin.Net.Tools.Pdf(PDF.BinaryData) 'Fallback auf die Vorlage
                End Try
            End If

            Try
                Try
                    ' The args hold the same dictionary and list objects that the filler receives.
                    ' A script that edits their contents in Report_Start changes the filled
                    ' values; one that replaces the property objects does not.
                    Dim postPdfArgs = New mdBaseScripts.BasePdfReport.PdfReportEventArgs(resultPdf) With {
                        .FieldValues = oHash,
                        .FieldsToFlatten = fieldsToFlatten
                    }
                    'Vor dem Script
                    oScr.Report_Start(Me, postPdfArgs)

                    ' The empty string is passed when protection is off or the job prints a
                    ' barcode.
                    Dim pdfPassword = If(ProtectResultPdf AndAlso Not moJob.PrintBarcode, mdGlobals.Settings.DBProps.PdfProtectionPassword.StringValue, "")
                    ' Fills the form from PDF.Stream (the bytes chosen above) into memStream, and
                    ' returns extra results such as QR barcode locations.
                    Dim resultAdditional = PdfFormFiller.Fill(PDF.Stream, memStream, oHash, fieldsToFlatten, False, pdfPassword)

                    resultPdf.FinalizePdf()
                    PDF.BinaryData = resultPdf.GetResultPdfBytes()
                    resultPdf.Dispose()

                    postPdfArgs.AdditionalResults = resultAdditional
                    ' The filled form bytes replace the finalized pre-fill document, and a new
                    ' document object wraps them so that Report_Postprocess works on the filled
                    ' result.
                    PDF.BinaryData = memStream.ToArray()

                    'Wenn der Bericht kein "echtes" PDF mehr enthält (das sollte man vermeiden) bricht im 2. Schritt garveLin.Net.Tools.Pdf mit diesem Fehler ab: HTTP 422 (Unprocessable Entity): {"error":"The specified file can not be opened as PDF"}
                    resultPdf = New garveLin.Net.Tools.Pdf(PDF.BinaryData)

                    If resultAdditional.ContainsKey("QRBarcodeLocations") Then
                        QRBarcodeLocations = CType(resultAdditional("QRBarcodeLocations"), garveLin.Net.Tools.QRBarcodeLocation())
                    End If

                    'Nach dem Script
                    postPdfArgs.Pdf = resultPdf
                    oScr.Report_Postprocess(Me, postPdfArgs)
                Catch ex As Exception
                    mdTools.ShowError(ex, mdGlobals._T("Exception in BasePdfReport.Report_Start or BasePdfReport.Report_Postprocess", Nothing), True)
                End Try
            Finally
                ' Runs even when a script hook throws, so PDF, FileSize and PageCount always come
                ' from whichever document object is current at that point.
                resultPdf.FinalizePdf() 'Jetzt wird das PDF faktisch "on-the-fly" erzeugt. Wird nie ausgegeben. FinalizePdf um PUB-1201 zu lösen
                PDF.BinaryData = resultPdf.GetResultPdfBytes()
                FileSize = PDF.BinaryData.Length
                PageCount = resultPdf.PageCount
                resultPdf.Dispose()
            End Try

            memStream.Dispose()


        Catch ex As Exception
            ' Any other failure is only logged; PDF keeps whatever bytes it held when the failure
            ' happened.
            mdLogger.LogException("clPdfReport", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the current PDF bytes together with any QR barcode locations and always reports
    ''' success.
    ''' </summary>
    Public Overrides Function Print(ByVal strPrinter As String, ByVal lFirstPages As Integer) As Boolean
        clPdfPrinter.PrintPdf(PDF.Stream, QRBarcodeLocations, strPrinter, moJob, lFirstPages)
        Return True
    End Function

    ''' <summary>
    ''' Always returns True; callers learn about missing data through DataEmpty, which the
    ''' constructor set.
    ''' </summary>
    Public Overrides Function RunReport() As Boolean
        Fill()
        Return True
    End Function

    Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
        Return {mdReport.enExportFormat.PDF}
    End Function
    ''' <summary>
    ''' Computed once for each instance; the only format offered is PDF.
    ''' </summary>
    Private ReadOnly _AvailableExportFormats As mdReport.enExportFormat() = GetSupportedExportFormats()

    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property

#Region "Berichtsinfo"

    Private ReadOnly Property IParantReportInfo_ParameterCache As mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    Private ReadOnly Property IParantReportInfo_ReportLevel As Integer Implements mdReport.IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Thumbnail of page 1, scaled to fit a 210 by 297 pixel box with its aspect ratio kept.
    ''' </summary>
    Public Overrides Function GetImage() As Bitmap
        Return CreateImage(1, 210, 297)
    End Function


    ''' <summary>
    ''' Renders the page at its native size, using one pixel per page unit, then scales it by the
    ''' smaller of the two fit factors. Example: a 595 x 842 page into 210 x 297 gives factors
    ''' 0.3529 and 0.3527. The smaller one gives a 210 x 297 bitmap. Page numbers start at 1.
    ''' </summary>
    Private Function CreateImage(page As Integer, width As Integer, height As Integer) As Bitmap
        Dim p = New TallComponents.PDF.Rasterizer.Document(PDF.Stream).Pages(page - 1)

        Dim pageBitmap = New Bitmap(CInt(p.Width), CInt(p.Height))
        Using g = Graphics.FromImage(pageBitmap)
            p.Draw(g)
        End Using

        ' Get factor
        Dim scaleWidth As Double = width / pageBitmap.Width
        Dim scaleHeight As Double = height / pageBitmap.Height

        ' Determine which factor is smaller.
        Dim scaleAll As Double
        If (scaleHeight < scaleWidth) Then
            scaleAll = scaleHeight
        Else
            scaleAll = scaleWidth
        End If

        ' Calculate new width and height.
        Dim newWidth As Integer = CInt(pageBitmap.Width * scaleAll)
        Dim newHeight As Integer = CInt(pageBitmap.Height * scaleAll)

        ' Draw new bitmap
        Dim bmpScale As New Bitmap(newWidth, newHeight)
        Using gScale As Graphics = Graphics.FromImage(bmpScale)
            gScale.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            gScale.DrawImage(pageBitmap, 0, 0, newWidth, newHeight)
        End Using

        Return bmpScale
    End Function

    ''' <summary>
    ''' Releases the PDF data and the parameter cache. After this, any member that reads PDF would
    ''' find Nothing, so call it only when the report is finished.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        ParameterCache = Nothing
        If PDF IsNot Nothing Then
            PDF.Clear()
        End If

        PDF = Nothing
    End Sub


    ''' <summary>
    ''' PDF reports supply no e-mail body view.
    ''' </summary>
    Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView
        Return Nothing
    End Function

    Public Sub InvalidateThumbnail()
        mbThumbExists = False
    End Sub

    ''' <summary>
    ''' Uses the current PDF bytes, so call it after RunReport to get the filled pages.
    ''' </summary>
    Public Function CreatePageMetafiles(nFirstPage As Integer, nMaxLastPage As Integer) As clPageMetafiles Implements mdReport.IExportPageAsEMF.CreatePageMetafiles
        Return CreatePageMetafiles(PDF.BinaryData, nFirstPage, nMaxLastPage)
    End Function

    ''' <summary>
    ''' Turns each page into an EMF+ dual metafile sized in millimetres. It first draws the page at
    ''' a high scale into a temporary EMF, then copies that into a metafile whose frame matches the
    ''' page size.
    ''' </summary>
    Public Shared Function CreatePageMetafiles(pdfBytes As Byte(), nFirstPage As Integer, nMaxLastPage As Integer) As clPageMetafiles
        Dim oMetaRet As New clPageMetafiles()

        Dim pdfDocument = New TallComponents.PDF.Rasterizer.Document(New IO.MemoryStream(pdfBytes, False))
        Dim saveEmfType = Imaging.EmfType.EmfPlusDual
        ' The screen device context is the reference for every metafile created; the Using block
        ' ends its life after the last page.
        Using hDc As New DMS.clScreenDC() 'Lifetime begrenzen
            For nPage = 1 To pdfDocument.Pages.Count
                Dim p = pdfDocument.Pages(nPage - 1)

                Dim pageMetafile = New Imaging.Metafile(hDc, Imaging.EmfType.EmfOnly)

                ' Render settings: images kept, page open actions skipped, annotations not drawn,
                ' viewing purpose, automatic colour transformation.
                Dim pdfRenderSettings = New TallComponents.PDF.Rasterizer.Configuration.RenderSettings
                pdfRenderSettings.ImageSettings.ImageStripMode = TallComponents.PDF.Rasterizer.Configuration.ImageStripMode.None

                pdfRenderSettings.ActionSettings.ExecutePageOpenAction = False
                pdfRenderSettings.AnnotationSettings.RenderNone()
                pdfRenderSettings.RenderPurpose = TallComponents.PDF.Rasterizer.Configuration.RenderPurpose.Viewing
                pdfRenderSettings.ColorSettings.TransformationMode = TallComponents.PDF.Rasterizer.Configuration.ColorTransformationMode.Automatic

                Using g = Graphics.FromImage(pageMetafile)
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    'HiRes render in metafile (no chance for clippath) reason: not exact marks with reuse cli and inter-service usage (different dpi) 
                    g.ScaleTransform(5, 5)
                    g.ScaleTransform(1.235F, 1.235F)
                    p.Draw(g, pdfRenderSettings)
                End Using

                Dim save As Imaging.Metafile = Nothing

                'safe to ensure draw correct size and dpi at all scales with any dpi content
                save = New Imaging.Metafile(hDc,
                       New RectangleF(0, 0, CSng((p.Width / 72) * 25.4), CSng((p.Height / 72) * 25.4)),
                       Imaging.MetafileFrameUnit.Millimeter,
                       saveEmfType)

                Dim metaHeader = save.GetMetafileHeader()

                Using destGraph = Graphics.FromImage(save)
                    destGraph.PageUnit = GraphicsUnit.Millimeter
                    'GDI+ nur flüchtig
                    destGraph.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    destGraph.SmoothingMode = Drawing2D.SmoothingMode.None

                    ' Scales by the ratio of the metafile's recorded DPI to the drawing surface's
                    ' DPI, so the page lands at the same millimetre size on any display.
                    destGraph.ScaleTransform(metaHeader.DpiX / destGraph.DpiX, metaHeader.DpiY / destGraph.DpiY)
                    destGraph.DrawImage(pageMetafile, 0F, 0F, CSng((p.Width / 72) * 25.4), CSng((p.Height / 72) * 25.4))
                End Using

                ' The temporary high-scale metafile is freed; only the millimetre-framed copy goes
                ' into the result.
                pageMetafile.Dispose()
                pageMetafile = save

                oMetaRet.Add(pageMetafile)
            Next

        End Using

        Return oMetaRet
    End Function

    ''' <summary>
    ''' Fills e-mail placeholders from the first data row with fixed German language and country
    ''' codes. It returns "" when no query result exists and expects at least one row otherwise.
    ''' </summary>
    Public Function FillPlaceholders(text As String) As String Implements IEmailReport.FillPlaceholders
        If moData Is Nothing Then Return ""
        Dim oRow As DataRow = moData.Rows(0)
        Dim oVBA = New clVBA(DataBlock, "clPdfReport.FillPlaceholders")
        Return clHTMLReport.FillHTMLPart(DataBlock, oVBA, text, moData, oRow, "de", "de", "DE")
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only drops the data table reference; disposedValue makes later calls do nothing more.
        If Not disposedValue Then
            If disposing Then
                moData = Nothing
            End If
        End If
        disposedValue = True
    End Sub


    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in der Bereinigen(disposing As Boolean)-Methode Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean ' Dient zur Erkennung überflüssiger Aufrufe
End Class

Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier

    Public Class PdfGeneratedEventArgs
        Inherits clMetaReport.PdfPostprocessEventArgs
        ''' <summary>
        ''' Wraps a PDF document for the post-processing event with the reason Other.
        ''' </summary>
        Friend Sub New(oPdf As garveLin.Net.Tools.Pdf)
            MyBase.New(oPdf, clMetaReport.PdfPostprocessEventArgs.enReason.Other)
        End Sub
    End Class

End Class

Partial Public Class clCodeItems
    Inherits clBindingListView(Of clCode)

    Partial Public Class clCode

        'das Embedded-Base-Script klassifiziert ist leider protected innerhalb BaseReports - interfaces sind ja immer public
        Public Class clCodeOnlyActiveReport
            Inherits clActiveReport

            ''' <summary>
            ''' Passes every argument unchanged to the active report base class.
            ''' </summary>
            Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As clActiveReport, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)
                MyBase.New(oDataBlock, oFillBasis, oJob, oParentReport, bNonInteractive, oParameterCache)
            End Sub


            'Workaround: bug in native DotNet charts
            'https://support.microsoft.com/en-us/kb/2027779
            Protected Overrides Sub PreLoadPatchReportXml(oXMLDoc As XmlDocument)
                ' Before the layout loads, removes each SqlDbDataSource node under chart controls,
                ' leaving those charts without their own SQL source. Errors are logged, and nodes
                ' already removed stay removed.
                Try
                    'Enterprise-chart-quellen leeren
                    For Each foundNode As XmlNode In oXMLDoc.DocumentElement.SelectNodes("Sections/Section/Control[@Type='AR.ChartControl']")
                        Dim source As XmlNode = foundNode.SelectSingleNode("DataSources/SqlDbDataSource")
                        If source IsNot Nothing Then source.ParentNode.RemoveChild(source)
                    Next
                Catch ex As Exception
                    mdLogger.LogException("clCodeOnlyActiveReport.PreLoadPatchReportXml", ex)
                End Try
            End Sub

        End Class  'clCodeOnlyActiveReport

    End Class
End Class

Partial Public Module mdBaseScripts
    Partial Public Class BasePdfReport
        Inherits BaseScript

        ''' <summary>
        ''' Passed to the script's Report_Start and Report_Postprocess. Its Pdf property is switched
        ''' to the filled document before post-processing.
        ''' </summary>
        Public Class PdfReportEventArgs
            Inherits clMetaReport.PdfPostprocessEventArgs
            Friend Sub New(oPdf As garveLin.Net.Tools.Pdf)
                MyBase.New(oPdf, clMetaReport.PdfPostprocessEventArgs.enReason.Other)
            End Sub

            ''' <summary>
            ''' Die Feldwerte, mit denen das Formular gefüllt wird; ein Skript kann sie in
            ''' Report_Start ändern.
            ''' </summary>
            Public Property FieldValues As Dictionary(Of String, String)
            ''' <summary>
            ''' Names of the form fields to flatten; Nothing when the editable list was "*".
            ''' </summary>
            Public Property FieldsToFlatten As List(Of String)
            ''' <summary>
            ''' Zusätzliche Ergebnisse des Ausfüllens (PdfFormFiller.Fill)
            ''' </summary>
            Public Property AdditionalResults As Dictionary(Of String, Object)
        End Class


    End Class
End Module
