' Holds shared DMS settings and the preprocessing step that clPaperFormScanner.GetBarcodes applies
' before each thresholded barcode scan. PreProcessBarcodeImage copies the page and optionally runs
' an XML-described filter on the copy. When any RGB threshold is positive, it also reduces the
' copy to pure black and white while counting dark pixels, and flags the page blank when they stay
' below cBlankPixelPercentage of all pixels.
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports AForge.Imaging
Imports Microsoft.Win32
Imports MimeKit
Imports mimevel.common.mdGlobals

Public Class mdDMSGlobals
    ''' <summary>
    ''' A fraction, not a percent: a 2000 x 3000 page counts as blank with fewer than 4200 dark
    ''' pixels.
    ''' </summary>
    Public Const cBlankPixelPercentage As Double = 0.0007

    ' Legen Sie die erlaubten Datei-Erweiterungen fest...
    Public Shared AllowedExtensions() As String = {
        ".eml", ' E-Mail
        ".msg", ' Outlook-Email
        ".pdf", ' Portable Document Format
        ".png", ' Portable Network Graphic
        ".tif", ' Tagged Image File Format
        ".tiff",
        ".jpg", ' JPEG Image
        ".jpeg",
        ".xps"
        }

    ''' <summary>
    ''' Works on a copy, so tmp is never changed; the caller owns the returned image, even when the
    ''' page is judged blank.
    ''' </summary>
    Public Shared Function PreProcessBarcodeImage(tmp As Bitmap, ByVal rgbThresholds As String()) As clPreprocessBarcodeImageResult
        Dim functionReturnValue As New clPreprocessBarcodeImageResult()
        Dim tmpHoch As Bitmap = Nothing
        Dim bIsVertikal As Boolean = False
        tmpHoch = New Bitmap(tmp.Width, tmp.Height)

        Using gr As Graphics = Graphics.FromImage(tmpHoch)
            If bIsVertikal Then
                gr.RotateTransform(270)
                gr.DrawImage(tmp, -tmp.Width, 0, tmp.Width, tmp.Height)
            Else
                gr.DrawImage(tmp, 0, 0, tmp.Width, tmp.Height)
            End If
        End Using

        Dim r As Integer
        Dim g As Integer
        Dim b As Integer
        ' A field that fails to parse leaves its channel at 0, which turns that channel's test
        ' off; at least three fields are required.
        Int32.TryParse(rgbThresholds(0), r)
        Int32.TryParse(rgbThresholds(1), g)
        Int32.TryParse(rgbThresholds(2), b)
        Dim FilterXml As String = If(rgbThresholds.Length > 3, rgbThresholds(3), "")
        If (Not String.IsNullOrEmpty(FilterXml)) Then
            clImageProcessing.Filter(tmpHoch, FilterXml)
        End If
        If (r > 0 OrElse g > 0 OrElse b > 0) Then 'RGB werden nur ueberprueft, wenn mindestens ein Wert groesser 0 ist
            Dim nI, nCount As Int64
            nI = 0
            nCount = 0
            Dim bmdtmp As System.Drawing.Imaging.BitmapData = Nothing
            Try
                ' Locking as 24bppRgb yields 3 bytes per pixel in blue, green, red order, and
                ' ReadWrite makes the edits reach the bitmap on UnlockBits.
                bmdtmp = tmpHoch.LockBits(New Rectangle(Point.Empty, tmpHoch.Size), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
                ' Sized by stride, which can include padding beyond Width * 3 bytes.
                Dim pixelByte(bmdtmp.Stride - 1) As Byte

                For nY As Integer = 0 To bmdtmp.Height - 1
                    Dim ptrFirstPixel As New IntPtr(bmdtmp.Scan0.ToInt64 + bmdtmp.Stride * nY)
                    Marshal.Copy(ptrFirstPixel, pixelByte, 0, pixelByte.Length)

                    ' Only the real pixel bytes are visited; the row padding is copied back
                    ' unchanged.
                    Dim ArrayTotalWidth As Integer = bmdtmp.Width * 3
                    nCount += bmdtmp.Width

                    For nX As Integer = 0 To ArrayTotalWidth - 3 Step 3
                        ' A pixel is dark when any channel is below its threshold; a 0 threshold
                        ' can never match. Example: thresholds 200,200,200 turn R210 G190 B220
                        ' black because green is below 200.
                        If pixelByte(nX) < b OrElse
                            pixelByte(nX + 1) < g OrElse
                            pixelByte(nX + 2) < r Then
                            nI += 1
                            pixelByte(nX) = 0
                            pixelByte(nX + 1) = 0
                            pixelByte(nX + 2) = 0
                        Else
                            pixelByte(nX) = 255
                            pixelByte(nX + 1) = 255
                            pixelByte(nX + 2) = 255
                        End If
                    Next

                    Marshal.Copy(pixelByte, 0, ptrFirstPixel, pixelByte.Length)
                Next

            Finally
                ' The Finally block releases the bits even when copying throws.
                If Not bmdtmp Is Nothing Then
                    tmpHoch.UnlockBits(bmdtmp)
                    bmdtmp = Nothing
                End If

            End Try

            ' Only set on this path, so without thresholds PageIsBlank stays UseDefault.
            functionReturnValue.PageIsBlank = If(nI < nCount * cBlankPixelPercentage, TriState.True, TriState.False)
        End If

        functionReturnValue.img = tmpHoch
        Return functionReturnValue
    End Function


End Class
