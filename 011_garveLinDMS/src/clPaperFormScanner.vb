' Reads filled-in paper forms whose layout is anchored to a QR code on each page. A
' clFormDefinition is learned from a template page by collecting red boxes, storing their
' positions relative to the barcode and grouping them into rows by vertical position. To check a
' page, the constructors load the images, optionally deskew them and find a barcode per page,
' turning a page upside down when the barcode is found near 180 degrees. Check then shifts the
' stored boxes back by that page's barcode position, measures how much of each box is black and
' reports X or O per box, painting the boxes on the page. Image and Barcode are parallel arrays,
' so every per-page call relies on the same index in both.
Imports System.IO
Imports System.Xml.Serialization
Imports mimevel.common
Imports mimevel.common.Exceptions
Imports garveLin.Net.Tools

Public Class clPaperFormScanner
    Public Class clFormDefinition
        Public Class clFormRow
            ''' <summary>
            ''' Every addition after the first re-sorts the list by X, so the boxes of a row read
            ''' left to right.
            ''' </summary>
            Public Rectangles As New List(Of clRect)
            Public Number As Integer

            Public Sub New()
            End Sub

            Public Sub New(r As clRect)
                Rectangles.Add(r)
            End Sub

            ''' <summary>
            ''' The first rectangle is always accepted; any later one joins only when its Y lies
            ''' strictly within nAvgHeight of the current leftmost box's Y. Example: leftmost Y =
            ''' 100 and height 20 accept Y from 81 to 119.
            ''' </summary>
            Public Function AddIfInRow(r As clRect, nAvgHeight As Integer) As Boolean
                If Rectangles.Count = 0 Then
                    Rectangles.Add(r)
                    Return True
                Else
                    If Approx(r.Y, Rectangles(0).Y, nAvgHeight) Then
                        Rectangles.Add(r)
                        Rectangles.Sort(Function(a As clRect, b As clRect) a.X.CompareTo(b.X))
                        Return True
                    End If
                End If
                Return False
            End Function
        End Class

        Public Items As New List(Of clFormRow)
        Public Barcode As String
        Public CheckedColor As Color = Color.OrangeRed
        Public UnCheckedColor As Color = Color.LightGreen
        ''' <summary>
        ''' A box counts as checked when its black-pixel percentage is at least this value.
        ''' </summary>
        Public Percentage As Decimal = 20

        Public Sub New()
        End Sub

        ''' <summary>
        ''' When oBarcode is Nothing the definition stays empty, with no barcode text and no rows.
        ''' </summary>
        Public Sub New(image As Bitmap, oBarcode As clBarCodeReader.clBarCodeFound)
            If Not oBarcode Is Nothing Then
                Barcode = oBarcode.Data

                ' Subtracting the barcode position stores each red box relative to the barcode, so
                ' the layout can be re-placed on pages scanned at another offset.
                Dim rects() As clRect = clPaperFormScanner.MoveRects(clImageProcessing.GetRedObjects(image), New Point(0 - oBarcode.Position.X, 0 - oBarcode.Position.Y))

                If rects.Count > 0 Then
                    ' The average box height, rounded by CInt, is the tolerance for grouping boxes
                    ' into rows.
                    Dim nHeight As Integer = CInt(rects.Average(Function(a As clRect) a.Height))

                    ' Each box joins the first row that accepts it, otherwise it starts a new row;
                    ' rows keep the order in which their first box arrived and are not sorted by
                    ' Y.
                    For Each r As clRect In rects
                        Dim bNoneFound As Boolean = True
                        For Each row As clFormRow In Items
                            If row.AddIfInRow(r, nHeight) Then
                                bNoneFound = False
                                Exit For
                            End If
                        Next
                        If bNoneFound Then
                            Items.Add(New clFormRow(r))
                        End If
                    Next

                End If
            End If
        End Sub

        ''' <summary>
        ''' The extra types give the serializer the nested row, colour and rectangle classes it
        ''' writes.
        ''' </summary>
        Private Shared Function GetSerializerFull() As XmlSerializer
            Dim extraTypes(2) As Type
            extraTypes(0) = GetType(clFormRow)
            extraTypes(1) = GetType(Color)
            extraTypes(2) = GetType(clRect)

            Dim oSerializer As New XmlSerializer(GetType(clFormDefinition), extraTypes)
            Return oSerializer
        End Function

        Public Shared Function Deserialize(strXML As String) As clFormDefinition
            ' The XML reader decodes the bytes by the encoding named in the declaration, which
            ' Serialize sets to Windows-1252.
            Dim stream As New MemoryStream(System.Text.Encoding.Default.GetBytes(strXML))
            Return GetSerializerFull.Deserialize(stream)
        End Function

        Public Function Serialize() As String
            Dim writer As StringWriter = New StringWriter
            GetSerializerFull.Serialize(writer, Me)
            ' A StringWriter always declares utf-16, so the declaration is rewritten to match the
            ' 8-bit encoding the text is stored in.
            Return Replace(writer.ToString, "utf-16", "Windows-1252")
        End Function
    End Class

    ''' <summary>
    ''' One entry per page; a Barcode entry is Nothing when no code was found on that page.
    ''' </summary>
    Public Image() As Bitmap
    Public Barcode() As clBarCodeReader.clBarCodeFound

    ''' <summary>
    ''' Strict interval test: Approx(50, 45, 10) checks 40 &lt; 45 &lt; 60 and is True. With
    ''' nVarianz = 0 it is always False, so every box would then start its own row.
    ''' </summary>
    Public Shared Function Approx(nValue As Integer, nReference As Integer, nVarianz As Integer) As Boolean
        Return nValue - nVarianz < nReference AndAlso nReference < nValue + nVarianz
    End Function

    <Obsolete>
    Public Sub New(strFileName As String, bDeskew As Boolean)
        Me.New(strFileName, bDeskew, "")
    End Sub
    ''' <summary>
    ''' Renders each PDF page at the default scale, optionally deskews it, then searches it for a
    ''' barcode, which may rotate the stored page in place.
    ''' </summary>
    Public Sub New(strFileName As String, bDeskew As Boolean, strDMSBarcodeScannerThresholdRGB As String)
        Dim oPdfReader As New clPdfImageExtractor(strFileName)

        ' A PDF with no pages gives zero-length arrays.
        ReDim Image(oPdfReader.PageCount - 1)
        ReDim Barcode(oPdfReader.PageCount - 1)

        For i As Integer = 0 To oPdfReader.PageCount - 1
            If bDeskew Then
                Image(i) = clImageProcessing.DeSkewBitmap(oPdfReader.GetBitmap(i))
            Else
                Image(i) = oPdfReader.GetBitmap(i)
            End If
            Barcode(i) = GetBarcode(Image(i), strDMSBarcodeScannerThresholdRGB)
        Next
        oPdfReader.Dispose()
    End Sub

    <Obsolete>
    Public Sub New(oImage() As Bitmap, bDeskew As Boolean)
        Me.New(oImage, bDeskew, "")
    End Sub
    Public Sub New(oImage() As Bitmap, bDeskew As Boolean, strDMSBarcodeScannerThresholdRGB As String)
        ' The caller's array itself is kept, so deskewed or rotated bitmaps replace the caller's
        ' elements.
        Me.Image = oImage

        ReDim Barcode(Image.Length - 1)

        For i As Integer = 0 To Image.Length - 1
            If bDeskew Then
                Image(i) = clImageProcessing.DeSkewBitmap(Image(i))
            End If
            Barcode(i) = GetBarcode(Image(i), strDMSBarcodeScannerThresholdRGB)
        Next
    End Sub

    ''' <summary>
    ''' Builds one definition per page; pages without a barcode yield empty definitions.
    ''' </summary>
    Public Function GetDefinition() As clFormDefinition()
        Dim Def As New List(Of clFormDefinition)
        For i As Integer = 0 To Image.GetUpperBound(0)
            Def.Add(New clFormDefinition(Image(i), Barcode(i)))
        Next
        Return Def.ToArray
    End Function

    Public Function Check(oDef() As clFormDefinition) As List(Of String())
        ' Definitions are matched to pages by index, so the counts must agree.
        If Image.Count <> oDef.Count Then Throw New MimevelException("Image and Definition in different sizes")

        Dim FormResults As New List(Of String())

        For i As Integer = 0 To Image.GetUpperBound(0)
            FormResults.Add(CheckSingleImage(oDef(i), i))
        Next

        Return FormResults

    End Function

    ''' <summary>
    ''' Returns one string per row with one character per box, left to right. Example: boxes at 35%,
    ''' 5% and 20% with a threshold of 20 give "XOX". The page must have a barcode, because the
    ''' boxes are placed relative to it.
    ''' </summary>
    Public Function CheckSingleImage(oDef As clFormDefinition, nImage As Integer) As String()
        Dim saFields(oDef.Items.Count - 1) As String

        For i As Integer = 0 To oDef.Items.Count - 1

            ' Adding the barcode location reverses the shift made when the definition was built.
            Dim rects() As clRect = MoveRects(oDef.Items(i).Rectangles.ToArray, Barcode(nImage).Position.Location)

            Dim Percentage() As Decimal = clImageProcessing.GetBlackPixelPercentage(Image(nImage), rects)

            Dim coChecked As New List(Of clRect)
            Dim coUnChecked As New List(Of clRect)

            For j As Integer = 0 To rects.GetUpperBound(0)
                If Percentage(j) >= oDef.Percentage Then
                    coChecked.Add(rects(j))
                    saFields(i) &= "X"
                Else
                    coUnChecked.Add(rects(j))
                    saFields(i) &= "O"
                End If
            Next
            ' Marking happens after measuring, and it draws onto the stored page image itself.
            clImageProcessing.MarkAreas(Image(nImage), coChecked, oDef.CheckedColor)
            clImageProcessing.MarkAreas(Image(nImage), coUnChecked, oDef.UnCheckedColor)
        Next

        Return saFields
    End Function

    Public Function GetBlackPixelPercentage(oDef As clFormDefinition) As List(Of Decimal())
        ' This overload works only on a scanner that holds a single page.
        If Image.Count <> 1 Then Throw New MimevelException("Image and Definition in different sizes")

        Return GetBlackPixelPercentage(Image(0), Barcode(0), oDef)
    End Function

    ''' <summary>
    ''' Uses the same shift as CheckSingleImage but returns the raw percentages per row, with no
    ''' threshold and no marking.
    ''' </summary>
    Public Shared Function GetBlackPixelPercentage(oImage As Bitmap, oBarcode As clBarCodeReader.clBarCodeFound, oDef As clFormDefinition) As List(Of Decimal())

        Dim oRetVals As New List(Of Decimal())

        For i As Integer = 0 To oDef.Items.Count - 1

            Dim recs() As clRect = MoveRects(oDef.Items(i).Rectangles.ToArray, oBarcode.Position.Location)

            Dim Percentage() As Decimal = clImageProcessing.GetBlackPixelPercentage(oImage, recs)

            oRetVals.Add(Percentage)

        Next

        Return oRetVals

    End Function

    ''' <summary>
    ''' Returns new offset copies; the input rectangles are left unchanged.
    ''' </summary>
    Public Shared Function MoveRects(rects() As clRect, reference As Point) As clRect()
        Dim oRecs As New List(Of clRect)

        For Each rect As clRect In rects
            oRecs.Add(New clRect(rect.X + reference.X, rect.Y + reference.Y, rect.Width, rect.Height))
        Next

        Return oRecs.ToArray
    End Function

    <Obsolete>
    Public Shared Function GetBarcodes(ByRef oImage As Bitmap) As Dictionary(Of String, clBarCodeReader.clBarCodeFound)
        Return GetBarcodes(oImage, "")
    End Function
    ''' <summary>
    ''' The threshold string is a semicolon-separated list of "r,g,b" or "r,g,b,filterXml" entries.
    ''' Each entry is tried in turn, and the scan stops at the first attempt that finds codes; the
    ''' result of the last attempt is returned.
    ''' </summary>
    Public Shared Function GetBarcodes(ByRef oImage As Bitmap, strDMSBarcodeScannerThresholdRGB As String) As Dictionary(Of String, clBarCodeReader.clBarCodeFound)
        Dim oOptions As New clBarCodeReader.ScanOptions
        oOptions.ScanBarCodes = clBarCodeReader.eBarCode.Qr
        Dim barCodes As Dictionary(Of String, clBarCodeReader.clBarCodeFound) = Nothing

        ' A leading ";" is put in front after trimming, so the first part is always empty and the
        ' unprocessed image is scanned first. Example: "200,200,200;150,150,150" becomes "",
        ' "200,200,200" and "150,150,150".
        For Each strDMSBarcodeScannerThresholdRGBPart As String In (";" & strDMSBarcodeScannerThresholdRGB.TrimStart(";"c)).Split(";"c)
            Dim oBarcodeParameterImage As Bitmap = oImage
            If Not String.IsNullOrEmpty(strDMSBarcodeScannerThresholdRGBPart) Then
                Dim parameters As String() = strDMSBarcodeScannerThresholdRGBPart.Split(","c)
                ' Entries that do not have three or four comma-separated fields are skipped.
                If (parameters.Length < 3 OrElse parameters.Length > 4) Then
                    Continue For
                End If
                Dim oPreprocessResult = mdDMSGlobals.PreProcessBarcodeImage(oBarcodeParameterImage, parameters)
                ' A page judged blank under these thresholds is not scanned; its preprocessed copy
                ' is disposed.
                If (oPreprocessResult.PageIsBlank = TriState.True) Then
                    If (oPreprocessResult.img IsNot Nothing) Then
                        oPreprocessResult.img.Dispose()
                    End If
                    Continue For
                Else
                    oBarcodeParameterImage = oPreprocessResult.img
                End If
            End If
            barCodes = clBarCodeReader.GetBarCodesWithInfo(oBarcodeParameterImage, oOptions, "Qr,Code39")
            If barCodes IsNot Nothing AndAlso barCodes.Count() > 0 Then
                Exit For
            End If
        Next
        Return barCodes
    End Function

    <Obsolete>
    Public Shared Function GetBarcode(ByRef oImage As Bitmap) As clBarCodeReader.clBarCodeFound
        Return GetBarcode(oImage, "")
    End Function
    ''' <summary>
    ''' The image is ByRef and may be rotated 180 degrees in place when the barcode's rotation is
    ''' strictly between 145 and 215.
    ''' </summary>
    Public Shared Function GetBarcode(ByRef oImage As Bitmap, strDMSBarcodeScannerThresholdRGB As String) As clBarCodeReader.clBarCodeFound
        Dim newBarcode As clBarCodeReader.clBarCodeFound = GetFirstBarcode(oImage, strDMSBarcodeScannerThresholdRGB)
        ' When no barcode is found, the null-conditional comparison yields Nothing, which AndAlso
        ' treats as False, so nothing is rotated.
        If newBarcode?.Rotation > 145 AndAlso newBarcode?.Rotation < 215 Then
            clImageProcessing.Rotate180(oImage)
        End If
        Return newBarcode
    End Function

    <Obsolete>
    Public Shared Function GetFirstBarcode(ByRef oImage As Bitmap) As clBarCodeReader.clBarCodeFound
        Return GetFirstBarcode(oImage, "")
    End Function
    Public Shared Function GetFirstBarcode(ByRef oImage As Bitmap, strDMSBarcodeScannerThresholdRGB As String) As clBarCodeReader.clBarCodeFound
        ' Returns Nothing only when the dictionary is Nothing; an empty dictionary makes First
        ' throw.
        Dim oDictionary As Dictionary(Of String, clBarCodeReader.clBarCodeFound) = GetBarcodes(oImage, strDMSBarcodeScannerThresholdRGB)
        If oDictionary IsNot Nothing Then
            Return oDictionary.Values.First
        End If
        Return Nothing
    End Function

End Class
