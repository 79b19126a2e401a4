''' <summary>
''' Images drawn on the fly.
''' </summary>
Public Module iof

    ''' <summary>
    ''' A red round badge of nWidth x nHeight with the count in white ("99+" above 99); Nothing
    ''' for a count of 0 or an empty size, so that setting it clears the image.
    ''' </summary>
    Public Function BadgeBubble(nCount As Integer, nWidth As Integer, nHeight As Integer) As Image
        If nCount <= 0 OrElse nWidth <= 0 OrElse nHeight <= 0 Then Return Nothing
        Dim oResult As New Bitmap(nWidth, nHeight)
        Using g = Graphics.FromImage(oResult), oFont As New Font(SystemFonts.DefaultFont.FontFamily, nHeight * 0.5F, FontStyle.Bold, GraphicsUnit.Pixel)
            Dim oRect As New Rectangle(0, 0, nWidth - 1, nHeight - 1)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.FillEllipse(Brushes.Red, oRect)
            TextRenderer.DrawText(g, If(nCount > 99, "99+", nCount.ToString), oFont, oRect, Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Using
        Return oResult
    End Function

End Module
