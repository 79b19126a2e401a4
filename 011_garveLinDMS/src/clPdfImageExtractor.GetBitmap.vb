Imports System.Drawing.Imaging

Partial Public Class clPdfImageExtractor

    ''' <summary>
    ''' Renders page nPage (0-based) at scaleFactor pixels per point (DefaultScaleFactor gives
    ''' 300 dpi), on white unless bTransparent.
    ''' </summary>
    Public Function GetBitmap(nPage As Integer, scaleFactor As Single, bTransparent As Boolean) As Bitmap
        Dim oPage = PdfDoc.Pages(nPage)
        Dim bm As New Bitmap(CInt(Math.Ceiling(oPage.Width * scaleFactor)), CInt(Math.Ceiling(oPage.Height * scaleFactor)), PixelFormat.Format32bppArgb)
        bm.SetResolution(72 * scaleFactor, 72 * scaleFactor)
        Using g As Graphics = Graphics.FromImage(bm)
            If Not bTransparent Then g.Clear(Color.White)
            g.ScaleTransform(scaleFactor, scaleFactor)
            oPage.Draw(g)
        End Using
        Return bm
    End Function

End Class
