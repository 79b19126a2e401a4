Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports eAgentur.Net.Tools
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports mimevel.common.Exceptions

''' <summary>
''' Report built from a PDF form template: fills fields from the first query row, runs optional
''' script hooks, and stores the filled PDF with its settings.
''' </summary>
Public Class clPDFReport

    Inherits clReportBase
    Implements IEmailReport
    Implements IExportPagesAsPdf
    Implements IParentReportInfo
    Implements IDisposable

    Private mstrCode As String = ""
    Public ParameterCache As New ReportParameterCache
    Public ReportLevel As Integer = 0 '0 = Root, 1-9 eingebettete Subreports

    Private moData As DataTable

    Private mbThumbExists As Boolean = False
    Public PDF As clBLOB = New clBLOB

    Public Property Code As String
        Get
            Return mstrCode
        End Get
        Set(value As String)
            mstrCode = value
        End Set
    End Property

    Private editableFieldsList As String = Nothing
    Public CMSContext As String = String.Empty
    Public CMSKey As String = String.Empty
    Public ProtectResultPdf As Boolean

    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As IParentReportInfo, bNonInteractive As Boolean, oParameterCache As ReportParameterCache)

        MyBase.New(oDataBlock)

        moJob = oJob
        moFillBasis = oFillBasis.Clone

        ReportName = DirectCast(DataBlock.GetFieldData("90001"), String)
        TemplateFile = FixPath(DirectCast(DataBlock.GetFieldData("90002"), String))
        QueryString = DirectCast(DataBlock.GetFieldData("90003"), String)
        WhereClause = DirectCast(DataBlock.GetFieldData("90004"), String)
        mstrCode = MakeText(DataBlock.GetFieldData("90821"))
        mbThumbExists = Not String.IsNullOrEmpty(MakeText(DataBlock.GetFieldData("90811")))
        If oParameterCache IsNot Nothing Then
            ParameterCache = oParameterCache
        End If
        ' A parent's cache wins over oParameterCache, so embedded subreports share the root's
        ' answers; each nesting adds one to ReportLevel.
        If oParentReport Is Nothing = False Then
            ParameterCache = oParentReport.ParameterCache
            ReportLevel = oParentReport.ReportLevel + 1
        End If

        Dim sPdfMerge As String = Nothing
        ' A stored filled PDF takes precedence over the template; a template that is not valid hex
        ' falls back to the blank page resource.
        If DataBlock.GetFieldData("90818") IsNot Nothing Then
            'use filled pdf
            PDF.MimeType = "pdf"
            PDF.BinaryData = CType(DataBlock.GetFieldData("90818"), Byte())

            sPdfMerge = DirectCast(DataBlock.GetFieldData("90800"), String)
        ElseIf DataBlock.GetFieldData("90800") IsNot Nothing Then
            PDF.MimeType = "pdf"
            Try
                PDF.HexString = DirectCast(DataBlock.GetFieldData("90800"), String)
            Catch ex As FormatException
                PDF.BinaryData = GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
            End Try
        Else
            PDF.BinaryData = GetExeResourceAsBytes("eAgentur.BlankPagePdf.pdf")
        End If

        ' This must run after ParameterCache and ReportLevel are set, because the query is built
        ' from both.
        SetSQL(MakeText(DataBlock.GetFieldData("90003")), MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
        Me.editableFieldsList = moFillBasis.FieldData("90823", Nothing).ValueString

        Try
            ' Only the filled-PDF path sets sPdfMerge, and only a value starting with "<" is read
            ' as settings XML. Missing elements leave protection off and the content-store keys
            ' empty; a parse error is shown, not thrown, so construction still completes.
            If sPdfMerge IsNot Nothing AndAlso sPdfMerge.StartsWith("<"c) Then
                Dim d As XDocument = XDocument.Parse(sPdfMerge)

                Dim SettingProtectResultPdf As String = d.Descendants("settings").Descendants("ProtectResultPdf").Value

                If d.Descendants("settings").Descendants("CMS").Any Then
                    CMSContext = d.Descendants("settings").Descendants("CMS").Descendants("Context").Value
                    CMSKey = d.Descendants("settings").Descendants("CMS").Descendants("Key").Value
                End If


                ' Only the exact value "1" enables protection; Save writes 1 or 0 to match.
                ProtectResultPdf = (SettingProtectResultPdf = "1")
            End If
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Overrides ReadOnly Property ReportType As enReportType
        Get
            Return enReportType.enRT_PDFMerge
        End Get
    End Property

    ''' <summary>
    ''' Wraps an already rendered result: no query runs, so moData stays Nothing and
    ''' FillPlaceholders returns an empty string.
    ''' </summary>
    Friend Sub New(ByVal oDataBlock As clDataBlock, oReportID As clRowData, oJob As clPrintJob, oResultPdf As Byte(), nPageCount As Integer)
        MyBase.New(oDataBlock)

        moJob = oJob
        moFillBasis = oReportID.Clone

        ReportName = DirectCast(DataBlock.GetFieldData("90001"), String)
        TemplateFile = FixPath(DirectCast(DataBlock.GetFieldData("90002"), String))
        QueryString = DirectCast(DataBlock.GetFieldData("90003"), String)
        WhereClause = DirectCast(DataBlock.GetFieldData("90004"), String)
        mstrCode = MakeText(DataBlock.GetFieldData("90821"))

        PDF.BinaryData = oResultPdf
        PageCount = nPageCount

        ' to avoid rendering thumbnails for existing reports
        mbThumbExists = True
    End Sub

    Private _AvailableExportFormats As enExportFormat() = GetSupportedExportFormats()

    Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)

        mstrSQL = BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)

        ' On cancel no query runs; moData stays Nothing and the report counts as empty.
        If mdReport.IsUserCanceled(ParameterCache) Then
            MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
        Else
            moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)

            mbDataEmpty = moData Is Nothing OrElse moData.Rows.Count = 0
        End If
    End Sub

    Private Sub Fill()
        FillPDFDoc(Me.editableFieldsList)
    End Sub

    Public Sub SaveAs(strFileName As String)
        PDF.SaveFile(strFileName)
    End Sub

    Public Sub Save()

        Dim r As clRowData

        r = New clRowData(moFillBasis.Identifier)
        r.Status = clRowData.enRowStatus.enReady
        r.SetFieldData(DataBlock.FieldMap.Item("90800"), Nothing)
        r.SetFieldData(DataBlock.FieldMap.Item("90818"), PDF.BinaryData)
        r.SetFieldData(DataBlock.FieldMap.Item("90821"), mstrCode)

        'Templatename neu aufbauen
        If Not String.IsNullOrEmpty(TemplateFile) Then
            r.SetFieldData(DataBlock.FieldMap.Item("90002"), TemplateFile)
        Else
            TemplateFile = r.FieldData("90002", Nothing).ValueString
            If Not TemplateFile.EndsWith(".pdf", StringComparison.CurrentCultureIgnoreCase) Then
                TemplateFile = TemplateFile & ".pdf"
            End If
            r.SetFieldData(DataBlock.FieldMap.Item("90002"), TemplateFile)
        End If

        Dim oSettingsXml = New XDocument(New XDeclaration("1.0", vbNullString, vbNullString))
        oSettingsXml.Add(
            New XElement("settings",
                New XElement("ProtectResultPdf", If(ProtectResultPdf, 1, 0)),
                New XElement("CMS",
                    New XElement("Context", CMSContext),
                    New XElement("Key", CMSKey)
                )
            )
        )
        ' Writes the settings XML into the field that the constructor reads back as sPdfMerge once
        ' a filled PDF exists.
        r.SetFieldData(DataBlock.FieldMap.Item("90800"), oSettingsXml.ToString)
        r.SetFieldData("90823", Me.editableFieldsList, False)

        clDataEngine.UpdateData(DataBlock, r, Nothing, Nothing)

        ' Runs after UpdateData, so CreateThumb's existence check finds the stored row.
        If mbThumbExists = False Then
            CreateThumb()
        End If

    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function


    Public Sub FillPDFDoc(Optional editableFieldsList As String = "*")

        Try
            ' Only the first data row fills the form; with no rows the PDF stays unchanged.
            If moData.IsInitialized AndAlso moData.Rows.Count > 0 Then
                Dim voScript As BasePdfReport = Nothing
                If IsNotEmpty(mstrCode) Then
                    Try
                        voScript = DirectCast(ScriptManager.GetScriptInstance(DataBlock, mstrCode, "clPdfReport.FillPDFDoc", Nothing), BasePdfReport)
                        voScript.vb = New clVBA(DataBlock, "clMetaReport")
                        voScript.Data = moData
                    Catch ex As clScriptException
                        ShowError(ex, _T("Script-Fehler beim befüllen des PDFs", Nothing), True)
                    End Try
                End If

                ' With no script, or a script that failed to load, the base class still provides
                ' Report_Start and Report_Postprocess.
                If voScript Is Nothing Then voScript = New BasePdfReport()


                Dim bArchiveReport = moJob.ArchiveReport
                voScript.PrintJob = moJob

                '--------------------------------------------------------------------------------
                ' Attach Data die pro Bericht in der Datenbank hinterlegt sind!
                '--------------------------------------------------------------------------------
                Dim oFields As New Dictionary(Of String, String)
                Dim strFieldName As String, oFieldValue As Object, strFieldFormat As String, strFieldContent As String

                ' Field names are read from the stored template before any content-store file
                ' replaces PDF.BinaryData below, so a store file is filled only under names that
                ' also exist in the template.
                For Each strFieldName In GetFields()
                    If String.IsNullOrEmpty(strFieldName) = False Then
                        '--------------------------------------------------------------------------------
                        ' Attach Data die pro Bericht in der Datenbank hinterlegt sind (XMLReport)!
                        '--------------------------------------------------------------------------------
                        If moData.Columns.Contains(strFieldName) Then
                            oFieldValue = moData.Rows(0)(strFieldName)

                            Dim strFieldID = DataBlock.FieldMap.FieldIDbyRealName(strFieldName)
                            If oFieldValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(strFieldID) Then
                                strFieldFormat = DataBlock.FieldMap.Item(strFieldID).FieldFormat
                                If String.IsNullOrEmpty(strFieldFormat) = False Then
                                    oFieldValue = Format(oFieldValue, strFieldFormat, Nothing)
                                End If
                            End If
                        Else
                            oFieldValue = ""
                            '--------------------------------------------------------------------------------
                            ' Additional fillvalues are used when we use merge mailing..
                            '--------------------------------------------------------------------------------
                            If moJob IsNot Nothing AndAlso moJob.AdditionalFillValues Is Nothing = False Then
                                If moJob.AdditionalFillValues.ContainsKey(strFieldName) = True Then
                                    oFieldValue = moJob.AdditionalFillValues.Item(strFieldName)
                                End If
                            End If
                        End If

                        strFieldContent = mdDeEncode.Decode(MakeText(oFieldValue))

                        oFields(strFieldName) = strFieldContent
                    End If
                Next

                Dim outStream As MemoryStream = New MemoryStream()

                Dim oFieldNames = New List(Of String)(oFields.Keys())

                ' Names in the semicolon list stay editable: they are removed from the list of
                ' fields to flatten. "*" passes Nothing instead of a list.
                For Each lockedCel In MakeText(editableFieldsList).Split(";"c)
                    oFieldNames.Remove(lockedCel)
                Next

                If editableFieldsList = "*" Then
                    oFieldNames = Nothing
                End If

                Dim oResultPdf As Pdf = Nothing
                If IsEmpty(CMSContext) AndAlso IsEmpty(CMSKey) Then
                    oResultPdf = New Pdf(PDF.BinaryData)
                Else
                    Try
                        Dim r As clRowIdentifier = Nothing
                        ' The "global" context uses no row identifier; any other context is looked
                        ' up as a row.
                        If CMSContext <> "global" Then
                            r = DataBlock.GetRow(CMSContext, False).Identifier
                        End If

                        If IsEmpty(CMSKey) Then
                            ShowError(_TF("Es ist kein CMS-Key zum CMS-Context {0} im Bericht hinterlegt" & vbNewLine &
                                        "Es wird die Berichtsvorlage verwendet.", CMSContext))
                            oResultPdf = New Pdf(PDF.BinaryData)
                        Else
                            Dim pdfFile As String = FixPath(clCms.GetFileForKey(DataBlock, r, CMSKey, moJob.Language, moJob.DefaultLanguage).File)
                            ' If the file is missing or not a PDF, the bytes stay as they were and
                            ' the template is filled.
                            If clArchiveStorage.Exists(pdfFile) AndAlso pdfFile.EndsWithCI(".pdf") Then
                                ' Replacing PDF.BinaryData matters because PdfFormFiller.Fill
                                ' reads PDF.Stream; without this the store file would be ignored.
                                PDF.BinaryData = clArchiveStorage.ReadAllBytes(pdfFile)
                            End If

                            oResultPdf = New Pdf(PDF.BinaryData)
                        End If
                    Catch ex As Exception
                        ShowError(ex, _TF("Fehler beim Laden des PDF's aus dem Content-System (Context: {0}, CMS-Key: {1}.)" & vbNewLine &
                                     "Es wird die Berichtsvorlage verwendet.", CMSContext, CMSKey), True)
                        oResultPdf = New Pdf(PDF.BinaryData)
                    End Try
                End If

                Try
                    '--------------------------------------------------------------------------------
                    Dim oPdfEventArgs = New BasePdfReport.PdfReportEventArgs(oResultPdf) With {
                        .FieldValues = oFields,
                        .FieldsToFlatten = oFieldNames
                        }
                    voScript.Report_Start(Me, oPdfEventArgs)

                    ' Protection here applies only when no barcode will be stamped; when a barcode
                    ' is printed, Export sets the password while stamping, so the password goes on
                    ' at the last write.
                    Dim strPassword = If(ProtectResultPdf AndAlso Not moJob.PrintBarcode, Settings.DBProps.PdfProtectionPassword.StringValue, "")
                    ' oFieldNames will define if the given field will be flattened or not.
                    Dim outputFields As Dictionary(Of String, Object) = PdfFormFiller.Fill(PDF.Stream, outStream, oFields, oFieldNames, False, strPassword)

                    oResultPdf.FinalizePdf()

                    PDF.BinaryData = oResultPdf.GetResultPdfBytes()
                    oResultPdf.Dispose()

                    oPdfEventArgs.AdditionalResults = outputFields

                    ' The filler's output becomes the document, and a new Pdf over these bytes is
                    ' what Report_Postprocess receives.
                    PDF.BinaryData = outStream.ToArray
                    oResultPdf = New Pdf(PDF.BinaryData)

                    ' Kept so Print and Export can place the document barcode later.
                    If outputFields.ContainsKey("QRBarcodeLocations") Then
                        QRBarcodeLocations = outputFields("QRBarcodeLocations")
                    End If

                    oPdfEventArgs.Pdf = oResultPdf
                    voScript.Report_Postprocess(Me, oPdfEventArgs)
                Catch ex As Exception
                    ShowError(ex, _T("Exception in BasePdfReport.Report_Start or BasePdfReport.Report_Postprocess", Nothing), True)
                Finally
                    oResultPdf.FinalizePdf()
                    PDF.BinaryData = oResultPdf.GetResultPdfBytes()
                    FileSize = PDF.BinaryData.Length
                    PageCount = oResultPdf.PageCount
                    oResultPdf.Dispose()
                End Try

                outStream.Dispose()

            End If

        Catch ex As Exception
            ' Failures are only logged; RunReport still returns True.
            LogException("clPdfReport", ex)
        End Try

    End Sub

    Public Overrides Function Print(strPrinter As String, ByVal lFirstPages As Integer) As Boolean

        clPdfPrinter.PrintPdf(PDF.Stream, QRBarcodeLocations, strPrinter, moJob, lFirstPages, True)
        Return True

    End Function

    Public Overrides Function RunReport() As Boolean
        Fill()
        Return True
    End Function

    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    Public Overrides Sub Export(lType As enExportFormat, oStream As IO.Stream, eExportIntention As enExportIntention)
        If AvailableExportFormats.Contains(lType) = False Then
            Throw New MimevelException("clMetaReport: Der Export von PDF Berichten ist ausschließlich als PDF möglich!")
        End If

        Try
            Select Case lType
                Case enExportFormat.enEF_PDF
                    ' Stamping needs the flag not set, PrintBarcode on and a non-empty barcode
                    ' key.
                    If (moJob.ReportData.PrintFlags And enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then
                        If QRBarcodeLocations IsNot Nothing Then
                            Dim mS As MemoryStream = New MemoryStream
                            Dim strPassword = If(ProtectResultPdf, Settings.DBProps.PdfProtectionPassword.StringValue, "")
                            PdfFormFiller.AddQRBarcode(Me.PDF.Stream, mS, clActiveReport.GetQRCode(moJob.DMSBarCodeKey), QRBarcodeLocations, strPassword)
                            Me.PDF.BinaryData = mS.ToArray
                        End If

                        ' After stamping, the locations are replaced by one entry with page -1 and
                        ' an empty rectangle, so a later export does not stamp again. The reset
                        ' happens even when no locations were known.
                        ReDim QRBarcodeLocations(0)
                        QRBarcodeLocations(0) = New QRBarcodeLocation(-1, Drawing.RectangleF.Empty) ' no other if i want to re-export the report
                    End If

                    oStream.Write(PDF.BinaryData, 0, PDF.BinaryData.Length)
            End Select
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property

    Private ReadOnly Property IParentReportInfo_ParameterCache As ReportParameterCache Implements IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    Private ReadOnly Property IParentReportInfo_ReportLevel As Integer Implements IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

    Public Overrides Function GetImage() As Bitmap
        Return CreateImage(1, 210, 297)
    End Function

    Private Function CreateImage(ByVal page As Integer, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim pdfDoc As TallComponents.PDF.Rasterizer.Document = New TallComponents.PDF.Rasterizer.Document(Me.PDF.Stream)
        Dim pdfPage = pdfDoc.Pages(page - 1)
        ' Drawn with an identity matrix, so the bitmap has one pixel per page unit before scaling.
        Dim bmp = New SKBitmap(CInt(pdfPage.Width), CInt(pdfPage.Height))
        pdfPage.Draw(bmp, SKMatrix.CreateIdentity(), Nothing, Nothing)

        Dim original = bmp.ToBitmap()

        ' Aspect Ratio anpassen..
        Dim scaleWidth As Double = (width / original.Width)
        Dim scaleHeight As Double = (height / original.Height)
        ' The smaller factor fits the page inside the box while keeping its aspect ratio: a
        ' 297×210 page in a 200×200 box gives factors 0.673 and 0.952, so 200×141.
        Dim scale As Double = If(scaleHeight < scaleWidth, scaleHeight, scaleWidth)
        width = CInt(original.Width * scale)
        height = CInt(original.Height * scale)

        Dim Result As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(Result)
            g.InterpolationMode = (System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic)
            g.DrawImage(original, 0, 0, width, height)
        End Using

        Return Result
    End Function

    Private Sub CreateThumb()
        Dim r As clRowData

        Try
            ' No thumbnail is stored when there is no PDF or the row is not yet in the database.
            If PDF.Empty Then
                Exit Sub
            ElseIf DataBlock.GetDataEngine.CheckIDExists(moFillBasis) = False Then
                Exit Sub
            End If

            Dim myBitmap As Bitmap = CreateImage(1, 200, 200)
            Dim MyStream As New IO.MemoryStream

            myBitmap.Save(MyStream, System.Drawing.Imaging.ImageFormat.Jpeg)

            Dim oThumb = New clBLOB
            oThumb.MimeType = "png"
            oThumb.Stream = MyStream

            r = New clRowData(moFillBasis.Identifier)
            r.Status = clRowData.enRowStatus.enReady
            r.SetFieldData(DataBlock.FieldMap.Item("90810"), oThumb)
            r.SetFieldData(DataBlock.FieldMap.Item("90811"), oThumb.MimeType)
            If r.Identifier.Key IsNot Nothing Then
                clDataEngine.UpdateData(DataBlock, r, Nothing, Nothing)
            End If
        Catch ex As Exception
            ShowError(ex, _T("clPdfReport.CreateThumb failed. Thumbnail konnte nicht gespeichert werden", Nothing), True)
        End Try


    End Sub


    ''' <summary>
    ''' PDF is Nothing afterwards, so members that read PDF must not be called after this.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        ParameterCache = Nothing
        If PDF IsNot Nothing Then
            PDF.Clear()
        End If
        PDF = Nothing
    End Sub

    Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView
        Return Nothing
    End Function

    Public Shared Function GetSupportedExportFormats() As enExportFormat()
        Return New enExportFormat() {enExportFormat.enEF_PDF}
    End Function

    Public Function GetFields() As String()

        If PDF.Empty Then
            Return New String() {}
        End If

        Return eAgentur.Net.Tools.PdfFormFiller.GetAvailableFields(PDF.Stream)
    End Function
    Public Sub InvalidateThumbnail()
        mbThumbExists = False
    End Sub


#Region "Stationary Pages"

    Public Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages Implements IExportPagesAsPdf.CreateStationaryPagesPdf
        Return CreateStationaryPagesPdf(Me.PDF.BinaryData, nFirstPage, nMaxLastPage)
    End Function

    Public Shared Function CreateStationaryPagesPdf(pdfBytes As Byte(), nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages
        Return New clStationaryPdfPages(pdfBytes)
    End Function

    ''' <summary>
    ''' Placeholders take their values from the first data row only, with fixed German language
    ''' settings.
    ''' </summary>
    Public Function FillPlaceholders(text As String) As String Implements IEmailReport.FillPlaceholders
        If moData Is Nothing Then Return ""

        Dim dr = moData.Rows(0)
        Dim vba = New clVBA(DataBlock, "clPdfReport.FillPlaceholders")
        Return clHTMLReport.FillHTMLPart(DataBlock, vba, text, moData, dr, "de", "de", "DE")
    End Function

    ''' <summary>
    ''' True only when the first data row has a column named after the field plus "_Condition", for
    ''' example "Sig1_Condition", and that value is true.
    ''' </summary>
    Public Function ShouldSign(strSignatureFieldName As String) As Boolean
        Dim strConditionColumn As String = strSignatureFieldName & "_Condition"

        Return moData IsNot Nothing AndAlso moData.IsInitialized AndAlso moData.Rows.Count > 0 AndAlso
               moData.Columns.Contains(strConditionColumn) AndAlso
               MakeBool(moData.Rows(0)(strConditionColumn))
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only releases the data table; the PDF buffer is cleared by DisposeObjects.
        If Not Me.disposedValue Then
            If disposing Then
                moData = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Public Shared Function CreatePageImages(nPdfBytes As Byte(), nFirstPage As Integer, nLastPage As Integer, nDpi As Integer) As Bitmap()
        ' Pages are 1-based and both bounds are inclusive; equal bounds yield one image.
        Dim bitmaps(nLastPage - nFirstPage) As Bitmap
        Dim pdfDoc = New TallComponents.PDF.Rasterizer.Document(New MemoryStream(nPdfBytes, False))

        For page = nFirstPage To nLastPage
            Dim pdfPage = pdfDoc.Pages(page - 1)
            ' Page size is treated as millimetres and converted at nDpi: a width of 210 at 300 dpi
            ' gives 210 / 25.4 × 300 ≈ 2480 pixels. The scale 0.03937008 is 1/25.4.
            Dim bmp = New SKBitmap(CInt(pdfPage.Width / 25.4 * nDpi), CInt(pdfPage.Height / 25.4 * nDpi))
            pdfPage.Draw(bmp, SKMatrix.CreateScale(0.03937008F * nDpi, 0.03937008F * nDpi), Nothing, Nothing)
            bitmaps(page - nFirstPage) = bmp.ToBitmap
        Next

        Return bitmaps
    End Function

End Class

<Serializable>
Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier

    Public Class PdfGeneratedEventArgs
        Inherits clMetaReport.PdfPostprocessEventArgs

        Friend Sub New(pdf As Pdf)
            MyBase.New(pdf, clMetaReport.PdfPostprocessEventArgs.enReason.Other)
        End Sub
    End Class
End Class


Public Class clCodeItems
    Inherits clBindingListView(Of clCode)

    Public Class clCode
        Public Class clCodeOnlyActiveReport
            Inherits clActiveReport

            Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oFillBasis As clRowData, oJob As clPrintJob, oParentReport As clActiveReport, bNonInteractive As Boolean, ByVal oParameterCache As ReportParameterCache)
                MyBase.New(oDataBlock, oFillBasis, oJob, oParentReport, bNonInteractive, oParameterCache)
            End Sub

            ''' <summary>
            ''' Removes the SQL data source from every chart control before the layout loads; errors
            ''' are only logged and the layout loads unpatched.
            ''' </summary>
            Protected Overrides Sub PreLoadPatchReportXml(ByVal oXMLDoc As XmlDocument)
                Try
                    For Each oSQLDataSource As XmlNode In oXMLDoc.DocumentElement.SelectNodes("Sections/Section/Control[@Type='AR.ChartControl']")
                        Dim oSqlDbSource = oSQLDataSource.SelectSingleNode("DataSources/SqlDbDataSource")
                        If oSqlDbSource IsNot Nothing Then
                            oSqlDbSource.ParentNode.RemoveChild(oSqlDbSource)
                        End If
                    Next
                Catch ex As Exception
                    LogException("clCodeOnlyActiveReport.PreLoadPatchReportXml", ex)
                End Try
            End Sub
        End Class
    End Class
End Class

Public Module mdBaseScripts


    Public Class BasePdfReport

        Inherits BaseScript
        Public Class PdfReportEventArgs
            Inherits clMetaReport.PdfPostprocessEventArgs

            Friend Sub New(pdf As Pdf)
                MyBase.New(pdf, clMetaReport.PdfPostprocessEventArgs.enReason.Other)
            End Sub
        End Class
    End Class
End Module
