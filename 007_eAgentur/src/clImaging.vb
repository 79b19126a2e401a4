Imports System.Drawing.Imaging

''' <summary>
''' Image helpers of the documents and reports: thumbnails, image encoders and TIFF files with
''' several pages.
''' </summary>
Public Class clImaging

    ''' <summary> Size of a thumbnail when the caller gives none. </summary>
    Public Shared Function GetThumbDefaultSize() As Size
        Return New Size(200, 200)
    End Function

    ''' <summary>
    ''' A copy of oImage within oSize (an empty size means GetThumbDefaultSize). The whole image is
    ''' shrunk to fit, keeping its proportions; with bCrop it fills oSize and the part that sticks
    ''' out is cut off equally on both sides. An image smaller than oSize is not enlarged.
    ''' </summary>
    Public Shared Function CreateThumbnail(oImage As Image, oSize As Size, bCrop As Boolean) As Image
        If oSize.IsEmpty Then oSize = GetThumbDefaultSize()
        Dim dScale As Double = If(bCrop, Math.Max(oSize.Width / oImage.Width, oSize.Height / oImage.Height),
                                         Math.Min(oSize.Width / oImage.Width, oSize.Height / oImage.Height))
        dScale = Math.Min(dScale, 1)
        Dim oScaled As New Size(Math.Max(1, CInt(oImage.Width * dScale)), Math.Max(1, CInt(oImage.Height * dScale)))
        Dim oTarget As Size = If(bCrop, New Size(Math.Min(oSize.Width, oScaled.Width), Math.Min(oSize.Height, oScaled.Height)), oScaled)
        Dim oThumb As New Bitmap(oTarget.Width, oTarget.Height)
        Using gfx As Graphics = Graphics.FromImage(oThumb)
            gfx.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            gfx.DrawImage(oImage, (oTarget.Width - oScaled.Width) \ 2, (oTarget.Height - oScaled.Height) \ 2, oScaled.Width, oScaled.Height)
        End Using
        Return oThumb
    End Function

    ''' <summary> The encoder of the installed codecs for a format name such as "tiff" or "jpeg", or Nothing. </summary>
    Public Shared Function GetImageEncoder(strFormat As String) As ImageCodecInfo
        Return ImageCodecInfo.GetImageEncoders().FirstOrDefault(Function(c) c.FormatDescription.Equals(strFormat, StringComparison.OrdinalIgnoreCase) OrElse
                                                                             c.MimeType.Equals("image/" & strFormat, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Writes every page of oImage (the frames of a TIFF) as one TIFF file into oStream; a single
    ''' page is saved plainly, several go frame by frame through the TIFF encoder.
    ''' </summary>
    Public Shared Sub SaveMultiPageTiff(oImage As Image, oStream As IO.Stream)
        Dim nPages As Integer = oImage.GetFrameCount(FrameDimension.Page)
        oImage.SelectActiveFrame(FrameDimension.Page, 0)
        If nPages = 1 Then
            oImage.Save(oStream, ImageFormat.Tiff)
            Exit Sub
        End If
        Using oFirst As New Bitmap(oImage), oParams As New EncoderParameters(1)
            oParams.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.MultiFrame))
            oFirst.Save(oStream, GetImageEncoder("tiff"), oParams)
            For nPage As Integer = 1 To nPages - 1
                oImage.SelectActiveFrame(FrameDimension.Page, nPage)
                Using oPage As New Bitmap(oImage)
                    oParams.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.FrameDimensionPage))
                    oFirst.SaveAdd(oPage, oParams)
                End Using
            Next
            oParams.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.Flush))
            oFirst.SaveAdd(oParams)
        End Using
    End Sub

End Class
