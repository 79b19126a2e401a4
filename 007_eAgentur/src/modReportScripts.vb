' Stores a PDF form report as a row in its data block, writes the PDF to an export stream, saves a
' thumbnail image and renders pages to bitmaps. Save writes the PDF bytes, code, template name and
' a settings XML to the row keyed by moFillBasis. If mbThumbExists is False, Save then calls
' CreateThumb, which needs that row to exist already. Export may first stamp a QR barcode into the
' PDF, and this changes the shared PDF and QRBarcodeLocations state.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports eAgentur.Net.Tools
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports mimevel.common.Exceptions

Partial Public Class clPDFReport

    Inherits clReportBase
    Implements IEmailReport
    Implements IExportPagesAsPdf
    Implements IParentReportInfo
    Implements IDisposable

    ''' <summary>
    ''' Tabular data read only by ShouldSign, which looks at its first row.
    ''' </summary>
    Private moData As DataTable

    Public Sub Save()

        Dim r As clRowData

        ' The row is keyed by the fill basis identifier and marked ready so that UpdateData writes
        ' it.
        r = New clRowData(moFillBasis.Identifier)
        r.Status = clRowData.enRowStatus.enReady
        r.SetFieldData(DataBlock.FieldMap.Item("90800"), Nothing)
        r.SetFieldData(DataBlock.FieldMap.Item("90818"), PDF.BinaryData)
        r.SetFieldData(DataBlock.FieldMap.Item("90821"), mstrCode)

        'Templatename neu aufbauen
        If Not String.IsNullOrEmpty(TemplateFile) Then
            r.SetFieldData(DataBlock.FieldMap.Item("90002"), TemplateFile)
        Else
            ' With no template name set, the name is read from the row's field "90002" and ".pdf"
            ' is appended unless it already ends that way, ignoring case: "Antrag" becomes
            ' "Antrag.pdf", while "Antrag.PDF" is kept as it is.
            TemplateFile = r.FieldData("90002", Nothing).ValueString
            If Not TemplateFile.EndsWith(".pdf", StringComparison.CurrentCultureIgnoreCase) Then
                TemplateFile = TemplateFile & ".pdf"
            End If
            r.SetFieldData(DataBlock.FieldMap.Item("90002"), TemplateFile)
        End If

        ' Field "90800" was cleared above and gets this settings XML instead; ProtectResultPdf is
        ' stored as 1 or 0.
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
        r.SetFieldData(DataBlock.FieldMap.Item("90800"), oSettingsXml.ToString)
        r.SetFieldData("90823", Me.editableFieldsList, False)

        ' The row is written before the thumbnail step, because CreateThumb returns early when the
        ' row's ID does not exist yet.
        clDataEngine.UpdateData(DataBlock, r, Nothing, Nothing)

        If mbThumbExists = False Then
            CreateThumb()
        End If

    End Sub

    ''' <summary>
    ''' Formats outside AvailableExportFormats throw; errors raised inside the Try are passed to
    ''' ShowError instead of being rethrown.
    ''' </summary>
    Public Overrides Sub Export(lType As enExportFormat, oStream As IO.Stream, eExportIntention As enExportIntention)
        If AvailableExportFormats.Contains(lType) = False Then
            Throw New MimevelException("clMetaReport: Der Export von PDF Berichten ist ausschließlich als PDF möglich!")
        End If

        Try
            Select Case lType
                Case enExportFormat.PDF
                    ' A barcode is stamped only when the DontPrintDMSBarcode flag bit is clear,
                    ' the job asks for a barcode, and a DMS key is present.
                    If (moJob.ReportData.PrintFlags And enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then
                        If QRBarcodeLocations IsNot Nothing Then
                            Dim mS As MemoryStream = New MemoryStream
                            ' The stamped PDF is protected with the configured password only when
                            ' ProtectResultPdf is set; otherwise an empty password is passed.
                            Dim strPassword = If(ProtectResultPdf, Settings.DBProps.PdfProtectionPassword.StringValue, "")
                            PdfFormFiller.AddQRBarcode(Me.PDF.Stream, mS, clActiveReport.GetQRCode(moJob.DMSBarCodeKey), QRBarcodeLocations, strPassword)
                            ' The stamped output replaces PDF.BinaryData, so the barcode stays in
                            ' the bytes written below and in any later Save.
                            Me.PDF.BinaryData = mS.ToArray
                        End If

                        ReDim QRBarcodeLocations(0)
                        QRBarcodeLocations(0) = New QRBarcodeLocation(-1, Drawing.RectangleF.Empty) ' no other if i want to re-export the report
                    End If

                    oStream.Write(PDF.BinaryData, 0, PDF.BinaryData.Length)
            End Select
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    Private Sub CreateThumb()
        Dim r As clRowData

        Try
            ' Returns without error when there is no PDF or no stored row to attach the thumbnail
            ' to.
            If PDF.Empty Then
                Exit Sub
            ElseIf DataBlock.GetDataEngine.CheckIDExists(moFillBasis) = False Then
                Exit Sub
            End If

            Dim myBitmap As Bitmap = CreateImage(1, 200, 200)
            Dim MyStream As New IO.MemoryStream

            ' The image is encoded as JPEG into memory, wrapped in a BLOB for field "90810", and
            ' the BLOB's MimeType value goes into field "90811".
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

    Public Function GetFields() As String()

        ' With no PDF an empty array is returned instead of calling into PdfFormFiller.
        If PDF.Empty Then
            Return New String() {}
        End If

        Return garveLin.Net.Tools.PdfFormFiller.GetAvailableFields(PDF.Stream)
    End Function


#Region "Stationary Pages"

    Public Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages Implements IExportPagesAsPdf.CreateStationaryPagesPdf
        Return CreateStationaryPagesPdf(Me.PDF.BinaryData, nFirstPage, nMaxLastPage)
    End Function

    Public Shared Function CreateStationaryPagesPdf(pdfBytes As Byte(), nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages
        Return New clStationaryPdfPages(pdfBytes)
    End Function

    ''' <summary>
    ''' Looks for a column named after the field plus "_Condition" (for "Sig1" that is
    ''' "Sig1_Condition") and checks its value in the first row. Returns False if the data is
    ''' missing, not initialized, has no rows, or lacks that column.
    ''' </summary>
    Public Function ShouldSign(strSignatureFieldName As String) As Boolean
        Dim strConditionColumn As String = strSignatureFieldName & "_Condition"

        Return moData IsNot Nothing AndAlso moData.IsInitialized AndAlso moData.Rows.Count > 0 AndAlso
               moData.Columns.Contains(strConditionColumn) AndAlso
               MakeBool(moData.Rows(0)(strConditionColumn))
    End Function
#End Region
#Region "IDisposable Support"
#End Region


    ''' <summary>
    ''' Pages are 1-based and the range is inclusive, so the array holds nLastPage - nFirstPage + 1
    ''' bitmaps.
    ''' </summary>
    Public Shared Function CreatePageImages(nPdfBytes As Byte(), nFirstPage As Integer, nLastPage As Integer, nDpi As Integer) As Bitmap()
        Dim bitmaps(nLastPage - nFirstPage) As Bitmap
        Dim pdfDoc = New TallComponents.PDF.Rasterizer.Document(New MemoryStream(nPdfBytes, False))

        For page = nFirstPage To nLastPage
            Dim pdfPage = pdfDoc.Pages(page - 1)
            ' Page sizes are treated as millimetres: a 210-wide page at 150 dpi gives 210/25.4*150
            ' ≈ 1240 pixels, and the draw scale 0.03937008*150 ≈ 5.906 maps the page units onto
            ' that bitmap.
            Dim bmp = New SKBitmap(CInt(pdfPage.Width / 25.4 * nDpi), CInt(pdfPage.Height / 25.4 * nDpi))
            pdfPage.Draw(bmp, SKMatrix.CreateScale(0.03937008F * nDpi, 0.03937008F * nDpi), Nothing, Nothing)
            bitmaps(page - nFirstPage) = bmp.ToBitmap
        Next

        Return bitmaps
    End Function

End Class
