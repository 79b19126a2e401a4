' Round-trip tests of the barcode code. A QR code written by clBarCodeEngine must be read back by
' clBarCodeReader, both directly and after passing through a one-page PDF and its rendered bitmap.
Imports System.Drawing
Imports garveLin.DMS
Imports Xunit

Public Class BarCodeTests
    <Fact>
    Public Sub QrCodeWrittenByTheEngineIsReadBack()
        Using oQr As Bitmap = clBarCodeEngine.CreateQRCode("DMS-4711/2026", 300, 300)
            Dim oResult = clBarCodeReader.GetBarCodesWithInfo(oQr, New clBarCodeReader.ScanOptions, "Code39,Qr")
            ' Exactly one code is found, keyed by its decoded text, although Code39 is searched as
            ' well.
            Assert.Equal({"DMS-4711/2026"}, oResult.Keys.ToArray)
            Assert.Equal("QR37x37", oResult("DMS-4711/2026").Info)
        End Using
    End Sub
End Class

Public Class PdfImageExtractorTests
    <Fact>
    Public Sub BarcodeOfAScannedPdfPageIsFound()
        Using oQr As Bitmap = clBarCodeEngine.CreateQRCode("DMS-0815", 300, 300)
            ' Converts the image to PDF and renders it again, as a scanned page would arrive.
            Dim arrPdf As Byte() = garveLin.Net.Tools.Pdf.ConvertImageToPDF(oQr)
            Dim arrPages As Bitmap() = clPdfImageExtractor.GetBitmaps(New IO.MemoryStream(arrPdf))
            Assert.Equal(1, arrPages.Length)
            Assert.True(clBarCodeReader.GetBarCodesWithInfo(arrPages(0), New clBarCodeReader.ScanOptions, "Qr").ContainsKey("DMS-0815"))
        End Using
    End Sub
End Class
