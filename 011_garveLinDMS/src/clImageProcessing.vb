' Wraps AForge.NET filters in page-level operations on System.Drawing bitmaps: deskewing, red-blob
' detection, rotation, dark-pixel measurement, marking and a configurable filter chain. Filter is
' the main entry; it turns a '+'-separated string of names into successive filter calls, each
' working on the current bitmap and often replacing the caller's reference with a new one. Mean
' and Median filters go through ApplyFilterInPlaceWithImageFormatConversion, which uses the shared
' converter instances to bring the page into a format the filter accepts. Bitmaps that get
' replaced are not disposed here.
Imports System.Drawing.Imaging
Imports AForge.Imaging.Filters

Public Class clImageProcessing
    ''' <summary>
    ''' Read only to build the message for an unknown filter name; the Select Case in Filter decides
    ''' which names actually work.
    ''' </summary>
    Public Shared ReadOnly garrAllowedFilters As String() = New String() {"bottomright25", "dilate3x3", "denoise", "invert", "gray", "erode3x3", "erode5x5", "faxerode3", "faxerode5", "size50", "blur", "median3", "median5", "boxcar3", "boxcar5", "crop"}
    ''' <summary>
    ''' Shared filter instances reused by Filter and the conversion helper; BT709 sets the channel
    ''' weights used to produce 8bpp grayscale.
    ''' </summary>
    Private Shared gmoToGrayscale As AForge.Imaging.Filters.Grayscale = AForge.Imaging.Filters.Grayscale.CommonAlgorithms.BT709
    Private Shared gmoGrayscaleToRGB As AForge.Imaging.Filters.GrayscaleToRGB = New AForge.Imaging.Filters.GrayscaleToRGB
    Private Shared moRgbaToRgbFilter As RgbA32ToRgb24 = New RgbA32ToRgb24
    ''' <summary>
    ''' Returns the page rotated back by its detected skew angle in degree
    ''' </summary>
    Public Shared Function DeSkewBitmap(ByRef bmPage As Bitmap) As Bitmap
        Dim RotatedImage As Bitmap
        Dim skewChecker As New AForge.Imaging.DocumentSkewChecker With {.MaxSkewToDetect = 5, .LocalPeakRadius = 10}
        Dim rotateFilter As AForge.Imaging.Filters.BaseRotateFilter
        Dim myResizer As ResizeBilinear
        Dim myGrayFilter As Grayscale

        Dim angle As Single = 0.0

        ' Skew is measured on a copy shrunk to one eighth in each dimension and turned into 8bpp Y
        ' grayscale, the format DocumentSkewChecker works on; the full page is only touched by the
        ' final rotation.
        myResizer = New ResizeBilinear(bmPage.Width \ 8, bmPage.Height \ 8)
        myGrayFilter = Grayscale.CommonAlgorithms.Y

        Using GrayImage = New FiltersSequence(myResizer, myGrayFilter).Apply(bmPage)
            'check the angle between -5 and 5
            Dim skewAngle As Double = skewChecker.GetSkewAngle(GrayImage)
            angle = CSng(skewAngle)
            ' Negative angles are mapped into 0..360, so -3 becomes 357. With the test below, skew
            ' under 1 degree either way is ignored: 0.5 stays 0.5 and -0.5 becomes 359.5, both
            ' outside 1..359.
            If angle <> -90 AndAlso angle < 0 Then
                angle = 360.0! + angle
            End If
        End Using
        If angle >= 1 AndAlso angle < 359 Then
            ' Rotating by -angle undoes the skew; 357 gives -357, which is the same as turning by
            ' 3 degrees. keepSize True keeps the page dimensions, and the corners that are
            ' uncovered are filled white. A new bitmap is returned here; otherwise the caller gets
            ' the same instance back.
            rotateFilter = New RotateBicubic(-angle, True)
            rotateFilter.FillColor = Color.White
            RotatedImage = rotateFilter.Apply(bmPage)
            Return RotatedImage
        Else
            Return bmPage
        End If
    End Function

    Public Shared Sub DeleteBorders(ByRef bmDeskewed As Bitmap)
        ' Paints white strips starting at the top-left corner, across the full width, directly
        ' into the bitmap.
        Using G = Graphics.FromImage(bmDeskewed)
            G.FillRectangle(Brushes.White, New Rectangle(0, 0, bmDeskewed.Width, bmDeskewed.Height \ 10))
            G.FillRectangle(Brushes.White, New Rectangle(0, 0, bmDeskewed.Width, bmDeskewed.Width \ 10))
        End Using
    End Sub

    Public Shared Function GetRedObjects(ByRef image As Bitmap) As clRect()
        Dim filterR As New ExtractChannel(AForge.Imaging.RGB.R)
        Dim filterG As New ExtractChannel(AForge.Imaging.RGB.G)
        Dim filterThreshold As New Threshold(80)
        ' Red dominance is R minus G per pixel, with AForge's Subtract clamping results below 0:
        ' R=200, G=50 gives 150, which Threshold(80) turns white, while R=200, G=180 gives 20 and
        ' becomes black.
        Dim subFilter As New AForge.Imaging.Filters.Subtract(filterG.Apply(image))
        Dim result As Bitmap = filterR.Apply(image)
        subFilter.ApplyInPlace(result)
        filterThreshold.ApplyInPlace(result)
        Dim blobCounter As New AForge.Imaging.BlobCounter
        ' Only blobs at least 40 pixels wide and 40 high are reported, so small red specks are
        ' dropped.
        blobCounter.FilterBlobs = True
        blobCounter.MinWidth = 40
        blobCounter.MinHeight = 40
        blobCounter.ProcessImage(result)
        Dim tmpRects As List(Of Rectangle) = blobCounter.GetObjectsRectangles.ToList
        Dim tmpResult As List(Of clRect) = tmpRects.ConvertAll(Function(x) New clRect(x))
        Return tmpResult.ToArray
    End Function

    Public Shared Sub Rotate180(ByRef image As Bitmap)
        ' Mirroring on both axes equals a 180 degree turn and is done in place on the same bitmap.
        Dim mirrorFilter As New Mirror(True, True)
        mirrorFilter.ApplyInPlace(image)
    End Sub

    Public Shared Sub Rotate(ByRef image As Bitmap, angle As Double)
        ' keepSize True keeps the original dimensions, so the rotated corners are cut off; the
        ' caller's reference is replaced by the new bitmap.
        Dim rotateFilter As New RotateBilinear(angle, True)
        image = rotateFilter.Apply(image)
    End Sub

    Public Shared Function GetBlackPixelPercentage(ByRef image As Bitmap, Areas As clRect()) As Decimal()
        Dim Result(Areas.GetUpperBound(0)) As Decimal
        For i = 0 To Areas.GetUpperBound(0)
            ' Each area is cropped, converted to Y grayscale, thresholded at 235 and inverted, so
            ' pixels darker than 235 end up white and are counted by PixelsCountWithoutBlack,
            ' while light background ends up black and is ignored.
            Dim filtered As Bitmap = New FiltersSequence(New Crop(Areas(i).Rectangle),
                                                        Grayscale.CommonAlgorithms.Y,
                                                        New Threshold(235),
                                                        New AForge.Imaging.Filters.Invert).Apply(image)
            Dim stats As New AForge.Imaging.ImageStatistics(filtered)
            ' The count is turned into a percentage: 500 counted pixels over a 100x50 area gives
            ' 10.
            Result(i) = CDec(stats.PixelsCountWithoutBlack * 100 / (Areas(0).Width * Areas(0).Height))
        Next
        Return Result
    End Function

    Public Shared Sub MarkAreas(ByRef image As Bitmap, Areas As IEnumerable(Of clRect), ByRef color As System.Drawing.Color)
        ' Each area is outlined with a 2-pixel ellipse inscribed in its rectangle, drawn straight
        ' onto the bitmap.
        Dim markPen As New Pen(color, 2)
        Using G = Graphics.FromImage(image)
            For Each area In Areas
                G.DrawEllipse(markPen, area.Rectangle)
            Next
        End Using
    End Sub


    Private Shared ReadOnly gmarrRGBImageFormats As PixelFormat() = New PixelFormat() {PixelFormat.Format24bppRgb,
                                                             PixelFormat.Format32bppArgb,
                                                             PixelFormat.Format32bppPArgb,
                                                             PixelFormat.Format32bppRgb,
                                                             PixelFormat.Format64bppArgb,
                                                             PixelFormat.Format64bppPArgb}
    Private Shared ReadOnly gmarrGrayImageFormats As PixelFormat() = New PixelFormat() {PixelFormat.Format1bppIndexed,
                                                              PixelFormat.Format8bppIndexed}


    ''' <summary>
    ''' Names are applied left to right on whatever the previous step produced, so order matters: in
    ''' "gray+erode3x3" the erosion works on the grayscale result.
    ''' </summary>
    Public Shared Sub Filter(ByRef bmPage As Bitmap, strFilters As String)
        Dim oInverter As New Invert
        ' Aliases are expanded only when they make up the whole string; inside a longer chain they
        ' reach Case Else. The binary morphology filters work on 8bpp grayscale, which is why both
        ' expansions start with gray.
        If strFilters = "fillholes" Then
            strFilters = "gray+erode3x3"
        End If
        If strFilters = "cleanfax" Then
            strFilters = "gray+faxerode3+median3"
        End If
        For Each strFilter As String In strFilters.Split("+")
            ' Text after '-' carries parameters; only crop reads them, and the other names ignore
            ' any suffix.
            Select Case strFilter.Split("-")(0)
                Case "gray"
                    bmPage = gmoToGrayscale.Apply(bmPage)
                Case "bottomright25"
                    ' Keeps the bottom-right corner at a quarter of each dimension: a 1000x800
                    ' page yields the 250x200 region at (750,600).
                    Dim oSize As New Size With {
                        .Width = bmPage.Width * 25 \ 100,
                        .Height = bmPage.Height * 25 \ 100}
                    Dim oCrop As New Crop(New Rectangle(bmPage.Width - oSize.Width,
                                                        bmPage.Height - oSize.Height,
                                                        oSize.Width,
                                                        oSize.Height))
                    bmPage = oCrop.Apply(bmPage)
                Case "crop"
                    Dim o = strFilter.Split("-")
                    ' Parameters are percentages of the current size: on a 1000x800 page
                    ' crop-10-25-80-70 gives left 100, top 200, width 800 and height 560, so right
                    ' 900 and bottom 760. Missing or non-numeric parts throw from the indexing or
                    ' Integer.Parse before the range check.
                    Dim oRect As New Rectangle(bmPage.Width * Integer.Parse(o(1)) \ 100,
                                               bmPage.Height * Integer.Parse(o(2)) \ 100,
                                               bmPage.Width * Integer.Parse(o(3)) \ 100,
                                               bmPage.Height * Integer.Parse(o(4)) \ 100)
                    ' Rejects empty rectangles and ones that reach past the right or bottom edge,
                    ' so Crop gets a region within the page.
                    If oRect.Width <= 0 _
                       OrElse oRect.Height <= 0 _
                       OrElse oRect.Left < 0 _
                       OrElse oRect.Right < 0 _
                       OrElse oRect.Left > bmPage.Width _
                       OrElse oRect.Right > bmPage.Width _
                       OrElse oRect.Bottom > bmPage.Height _
                       OrElse oRect.Top > bmPage.Height Then
                        Throw New mimevel.common.Exceptions.MimevelException("Invalid DMSBarcodeScannerThresholdRGB crop filter specification: " & strFilter & " syntax: crop-percentleft-percenttop-percentwidth-percentheight . Example: crop-10-25-80-70 crops to 10% from left to 90% of full width and 25% from top to 95% of height")
                    End If
                    Dim oCrop As New Crop(oRect)
                    bmPage = oCrop.Apply(bmPage)
                Case "size50"
                    ' Halves both dimensions with bilinear interpolation and returns a new bitmap.
                    Dim myresizer As ResizeBilinear = New ResizeBilinear(bmPage.Width \ 2, bmPage.Height \ 2)
                    bmPage = myresizer.Apply(bmPage)
                Case "invert"
                    oInverter.ApplyInPlace(bmPage)
                ' Dilation runs in place on the current bitmap; denoise is another name for the
                ' same step.
                Case "dilate3x3", "denoise"
                    Dim oFilter As New BinaryDilatation3x3
                    oFilter.ApplyInPlace(bmPage)
                Case "erode3x3"
                    Dim oFilter As New BinaryErosion3x3
                    oFilter.ApplyInPlace(bmPage)
                Case "erode5x5"
                    ' Entries of -1 are left out of the structuring element, so these kernels
                    ' erode using only the neighbours in the rows that hold 1 and 0 values.
                    Dim kernel As Short(,) = New Short(,) {
                        {-1, -1, -1, -1, -1},
                        {1, 1, 1, 0, 0},
                        {1, 1, 1, 0, 0},
                        {-1, -1, -1, -1, -1},
                        {-1, -1, -1, -1, -1}
                    }
                    Dim ofilter As New Erosion(kernel)
                    ofilter.ApplyInPlace(bmPage)
                Case "faxerode3"
                    Dim kernel As Short(,) = New Short(,) {
                        {-1, -1, -1},
                        {-1, 1, 0},
                        {-1, -1, -1}}
                    Dim ofilter As New Erosion(kernel)
                    ofilter.ApplyInPlace(bmPage)
                Case "faxerode5"
                    Dim kernel As Short(,) = New Short(,) {
                        {-1, -1, -1, -1, -1},
                        {-1, -1, -1, -1, -1},
                        {-1, -1, 1, 0, -1},
                        {-1, -1, 1, 0, -1},
                        {-1, -1, -1, -1, -1}
                    }
                    Dim ofilter As New Erosion(kernel)
                    ofilter.ApplyInPlace(bmPage)
                Case "blur"
                    Dim oFilter As New GaussianBlur
                    oFilter.ApplyInPlace(bmPage)
                Case "boxcar3"
                    ' Mean uses its default 3x3 kernel; the helper converts the format first when
                    ' Mean does not accept the page's current format.
                    Dim oFilter As New AForge.Imaging.Filters.Mean
                    bmPage = ApplyFilterInPlaceWithImageFormatConversion(bmPage, oFilter)
                Case "boxcar5"
                    Dim oFilter As New AForge.Imaging.Filters.Mean
                    ' Replacing the kernel with a 5x5 block of ones makes it a 5x5 box average.
                    oFilter.Kernel = {{1, 1, 1, 1, 1},
                                      {1, 1, 1, 1, 1},
                                      {1, 1, 1, 1, 1},
                                      {1, 1, 1, 1, 1},
                                      {1, 1, 1, 1, 1}}
                    bmPage = ApplyFilterInPlaceWithImageFormatConversion(bmPage, oFilter)
                Case "median3"
                    Dim oFilter As New AForge.Imaging.Filters.Median
                    bmPage = ApplyFilterInPlaceWithImageFormatConversion(bmPage, oFilter)
                Case "median5"
                    Dim oFilter As New AForge.Imaging.Filters.Median
                    ' Median defaults to size 3; setting 5 widens the window to 5x5.
                    oFilter.Size = 5
                    bmPage = ApplyFilterInPlaceWithImageFormatConversion(bmPage, oFilter)
                Case Else
                    ' An unknown name shows a message box and ends the chain, keeping the steps
                    ' already applied to bmPage.
                    MsgBox("Achtung! DMSBarcodeScannerThresholdRGB enthält einen unbekannten postprocessing-Wert: " & strFilter & ". Erlaubte Werte: " & String.Join(",", garrAllowedFilters))
                    Return
            End Select
        Next
    End Sub


    Private Shared Function ApplyFilterInPlaceWithImageFormatConversion(bmPage As Bitmap, oFilter As BaseUsingCopyPartialFilter) As Bitmap
        ' Returns the bitmap the filter ran on: the same instance when the filter accepts its
        ' format, otherwise a converted copy.
        Dim sourceFormat As System.Drawing.Imaging.PixelFormat = bmPage.PixelFormat
        If oFilter.FormatTranslations.ContainsKey(sourceFormat) Then
            oFilter.ApplyInPlace(bmPage)
            Return bmPage
        End If

        ' Formats outside the RGB list go through BT709 grayscale; RGB formats are brought to
        ' 24bpp when a converter matches, and formats that no converter maps, such as the 64bpp
        ' ones, reach the filter unconverted.
        Dim needGrayConversion As Boolean = Not gmarrRGBImageFormats.Contains(sourceFormat) ' need to convert to gray image first when the filter needs a gray image 
        If needGrayConversion Then
            bmPage = gmoToGrayscale.Apply(bmPage)
        Else ' need to convert to RGB-Image
            ' The 32bpp formats become 24bpp through the format map of RgbA32ToRgb24.
            If moRgbaToRgbFilter.FormatTranslations.ContainsKey(sourceFormat) Then
                bmPage = moRgbaToRgbFilter.Apply(bmPage)
            ElseIf gmoGrayscaleToRGB.FormatTranslations.ContainsKey(sourceFormat) Then
                bmPage = gmoGrayscaleToRGB.Apply(bmPage)
            End If
        End If
        oFilter.ApplyInPlace(bmPage)
        Return bmPage
    End Function


End Class
