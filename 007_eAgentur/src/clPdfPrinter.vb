Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports SkiaSharp.Views.Desktop
Imports TallComponents.PDF.Rasterizer
Imports eAgentur.Net.Tools
Public Class clPdfPrinter
    Public Class PrintPdfPrintDocument
        Inherits PrintDocument

        Private moJob As clPrintJob
        Private pdfDocument As TallComponents.PDF.Rasterizer.Document

        Private QRBarcodeLocations As QRBarcodeLocation()
        Private lFirstPages As Integer
        Public PrintBarcode As Boolean = True

        Public Sub New(doc As Document, QRBarcodeLocations As QRBarcodeLocation(), moJob As clPrintJob, lFirstPages As Integer, PrintBarcode As Boolean)

            MyBase.New()

            pdfDocument = doc
            Me.moJob = moJob
            Me.QRBarcodeLocations = QRBarcodeLocations
            Me.lFirstPages = lFirstPages
            Me.PrintBarcode = PrintBarcode

        End Sub

        Private pageIndex As Integer

        ''' <summary>
        ''' The current page being rasterized.
        ''' </summary>
        Private currentPage As TallComponents.PDF.Rasterizer.Page

        Private paperSize As PaperSize

        Public Sub Print()

            If String.IsNullOrEmpty(DocumentName) AndAlso Not String.IsNullOrEmpty(pdfDocument.DocumentInfo.Title) Then DocumentName = pdfDocument.DocumentInfo.Title

            DefaultPageSettings.Margins.Left = 0
            DefaultPageSettings.Margins.Top = 0

            OriginAtMargins = True
            AddHandler PrintPage, AddressOf PrintSinglePage

            pageIndex = 0
            MyBase.Print()

        End Sub

        ''' <summary>
        ''' Adjust the printer settings for the current page.
        ''' </summary>
        ''' <param name="e">Printer specific settings.</param>
        ''' <remarks>
        ''' <para>Make sure landscape orientation or portrait orientation matches the
        ''' orientation of the PDF document.</para>
        ''' </remarks>
        Protected Overrides Sub OnQueryPageSettings(e As System.Drawing.Printing.QueryPageSettingsEventArgs)
            MyBase.OnQueryPageSettings(e)

            Me.currentPage = Me.pdfDocument.Pages(Me.pageIndex)
            Me.paperSize = e.PageSettings.PaperSize

            ' PDF Page is wider than it is high.  So the Printer Page should be turned to landscape orientation
            If Me.currentPage.Width > (Me.currentPage.Height * 1.1) Then
                e.PageSettings.Landscape = True

                Me.paperSize = New System.Drawing.Printing.PaperSize(Me.paperSize.PaperName, Me.paperSize.Height, Me.paperSize.Width)
            Else
                e.PageSettings.Landscape = False
            End If

        End Sub

        ''' <summary>
        ''' Print a single page, rasterizing the current PDF page.
        ''' </summary>
        ''' <param name="sender">The PrintDocument class.</param>
        ''' <param name="e">Printer specific settings.</param>
        Public Sub PrintSinglePage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
            Dim pdfPage As TallComponents.PDF.Rasterizer.Page = currentPage
            pageIndex += 1

            Dim scale As Double

            ' Use the graphics object from the PrintDocument.
            Dim gfx As Graphics = e.Graphics

            Dim dpi As Integer = CInt(Math.Max(Math.Min(e.Graphics.DpiX / 4, 150), 300))
            Dim width As Single = paperSize.Width / 100.0F
            Dim height As Single = paperSize.Height / 100.0F
            ' Create a new Skia bitmap, sized to the dpi and size of the page.
            Using bitmap As New SkiaSharp.SKBitmap(CInt(width * dpi), CInt(height * dpi), False)
                pdfPage.Draw(bitmap, SkiaSharp.SKMatrix.CreateScale(4.175F, 4.175F), Nothing, Nothing)

                Dim savedGfxState = e.Graphics.Save

                Using cpybmp As Bitmap = bitmap.ToBitmap
                    Dim pageBox As Object
                    If pdfPage.TrimBox IsNot Nothing Then
                        pageBox = pdfPage.TrimBox
                    Else
                        If pdfPage.ArtBox IsNot Nothing Then
                            pageBox = pdfPage.ArtBox
                        Else
                            pageBox = pdfPage.MediaBox
                        End If
                    End If


                    ' Rasterize the page onto the bitmap and then draw that on the page.
                    gfx.DrawImage(cpybmp, 0, 0, e.PageBounds.Width, e.PageBounds.Height)
                End Using
                If PrintBarcode Then
                    DoPrintBarcode(e, pdfPage, scale, savedGfxState)
                End If

                If savedGfxState IsNot Nothing Then gfx.Restore(savedGfxState)


            End Using

            ' Clean up variables, so the next page is handled correctly.
            Me.currentPage = Nothing

            ' Indicate if there are more pages to print.

            If lFirstPages > 0 AndAlso pageIndex = lFirstPages Then
                e.HasMorePages = False
            Else
                e.HasMorePages = pageIndex < pdfDocument.Pages.Count
            End If

        End Sub

        Public Shared Sub SaveSkiaBitmapAsPng(skBitmap As SkiaSharp.SKBitmap, path As String)

            Using image = skBitmap.Encode(SkiaSharp.SKEncodedImageFormat.Png, 80)
                Using fs As FileStream = File.OpenWrite(path)
                    image.SaveTo(fs)

                End Using
            End Using
        End Sub

        Public Sub autoPosition(graphics As Graphics, printerWidth As Double, printerHeight As Double, pdfWidth As Double, pdfHeight As Double, ByRef scale As Double)

            ' Calculate the scaling factor based on the size
            Dim widthScale As Double = printerWidth / pdfWidth
            Dim heightScale As Double = printerHeight / pdfHeight

            ' Use the minimum of the two scaling factors to preserve aspect ratio
            scale = Math.Min(widthScale, heightScale)

            ' Calculate the size of the PDF content on the printer
            Dim pdfContentWidth As Double = scale * pdfWidth
            Dim pdfContentHeight As Double = scale * pdfHeight

            ' Calculate the position to center the PDF content on the printer
            Dim centerX As Double = (printerWidth - pdfContentWidth) / 2
            Dim centerY As Double = (printerHeight - pdfContentHeight) / 2

            ' Translate and scale the graphics to position and center the PDF content
            graphics.TranslateTransform(centerX, centerY)
            graphics.ScaleTransform(scale, scale)

        End Sub

        Private Sub DoPrintBarcode(e As PrintPageEventArgs, page As TallComponents.PDF.Rasterizer.Page, scale As Double, ByRef savedGfxState As Drawing2D.GraphicsState)

            If moJob IsNot Nothing AndAlso moJob.PrintBarcode AndAlso
                  Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) AndAlso
                  (moJob.ReportData.PrintFlags And enPrintFlags.DontPrintDMSBarcode) = 0 Then

                Dim r As RectangleF? = Nothing

                If QRBarcodeLocations Is Nothing OrElse QRBarcodeLocations.Length = 0 OrElse Not QRBarcodeLocations(0).valid Then
                    'Code ist nicht im Bericht enthalten, ermittle die letzte Seite des Berichtes, um eventuell den Code auzußetzen
                    If pageIndex = 1 Then

                        Dim BarCodeSize As Single = Settings.DBProps.DMSBarCodeSizeMM.Value
                        Dim Barcodemarginright As Single = Settings.DBProps.DMSBarCodeMarginMMRight.Value
                        Dim Barcodemarginbottom As Single = Settings.DBProps.DMSBarCodeMarginMMBottom.Value

                        scale = 1

                        Dim left As Single = CSng(e.PageBounds.Right / 100.0 * 72.0) - MMToPoints(BarCodeSize + Barcodemarginright, scale)
                        Dim top As Single = CSng(e.PageBounds.Bottom / 100.0 * 72.0) - MMToPoints(BarCodeSize + Barcodemarginbottom, scale)
                        r = New RectangleF(left, top, MMToPoints(BarCodeSize, scale), MMToPoints(BarCodeSize, scale))
                    End If
                    e.Graphics.Restore(savedGfxState)
                    savedGfxState = Nothing
                Else
                    Dim qrcode = Array.Find(QRBarcodeLocations, Function(x) x.page = Me.pageIndex)
                    If qrcode IsNot Nothing AndAlso qrcode.position.Height > 0 Then

                        Dim qr As System.Drawing.RectangleF = qrcode.position
                        If qr.Width > qr.Height Then
                            qr.Width = qr.Height
                        Else
                            qr.Height = qr.Width
                        End If
                        Dim BarCodeSize As Single = Settings.DBProps.DMSBarCodeSizeMM.Value

                        Dim top As Single = CSng(e.PageBounds.Bottom / 100.0 * 72.0) - qr.Y - qr.Height
                        qr.Y = top
                        r = qr
                    End If
                End If
                If r IsNot Nothing Then
                    e.Graphics.DrawImage(clActiveReport.GetQRCode(moJob.DMSBarCodeKey), r.Value)
                End If
            End If
        End Sub

        Private Function MMToPoints(v As Single, scale As Double) As Double
            Return v * 72.0F / 25.4
        End Function
    End Class

    Public Shared Sub PrintPdf(pdfFile As Stream, QRBarcodeLocations As QRBarcodeLocation(), printername As String, moJob As clPrintJob, lFirstPages As Integer, Optional PrintBarcode As Boolean = True)

        Dim pdfDoc As New Document(pdfFile)

        Dim pd As New PrintPdfPrintDocument(pdfDoc, QRBarcodeLocations, moJob, lFirstPages, PrintBarcode)
        If moJob IsNot Nothing AndAlso Not String.IsNullOrEmpty(moJob.ArchiveFileName) Then
            pd.DocumentName = Path.GetFileName(moJob.ArchiveFileName)
        End If
        If eAgentur.clActiveReport.SetPrinter(pd, printername) Then
            pd.Print()
        End If

    End Sub

End Class
