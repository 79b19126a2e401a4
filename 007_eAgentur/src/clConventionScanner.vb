' Reads marked ballot forms for a convention. The constructor loads the convention's scan
' definition XML and PDF scale factor. LoadPDF turns a PDF into page bitmaps, and FillPreview
' finds each page's barcode and maps the definition's boxes onto the page. Scan measures the
' boxes, derives one shared mark threshold with clThreshold, and turns each TOP's three boxes into
' a vote letter. LoadPDF clears Barcodes and PreviewImages; FillPreview refills Barcodes with one
' entry per page, in page order, and Scan reads Barcodes by page index.
Imports System.Xml
Imports eAgentur.DMS
<TableID("7D")>
Public Class clConventionScanner
  Inherits clRowObjectsBase

#Region "Table Columns"

  Public Images() As Bitmap = Nothing    'komplettes Dokument
  Public PreviewImages() As Bitmap = Nothing    'komplettes Dokument
  ''' <summary>
  ''' One entry per page in Images, pairing that page's clFormDefinition node with the barcode found
  ''' on it (Nothing if none was found).
  ''' </summary>
  Public Barcodes As New List(Of Tuple(Of XmlNode, clBarCodeReader.clBarCodeFound))

  <FieldID("7D67C")> Public Property VeranstaltungsID As String

#End Region 'Table Columns

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Resolves the convention from VeranstaltungsID and throws if it has no scan definition, so
  ''' every constructed instance has a parsed XMLDef and a scale factor.
  ''' </summary>
  Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
    MyBase.New(oDataBlock, oRow)
    Convention = New clConvention(DataBlock, New clRowIdentifier(VeranstaltungsID, Owner, "7C"))
    If IsEmpty(Convention.ScanDef) Then
      Throw New mimevel.common.Exceptions.MimevelException(_T("Es wurde keine Stimmzettel-Konfiguration hinterlegt", Nothing))
    End If
    XMLDef = New XmlDocument
    XMLDef.LoadXml(Convention.ScanDef)
    Dim oNode As XmlNode = XMLDef.SelectNodes("/clVoteDefinition/PdfScaleFactor").Item(0)
    If oNode IsNot Nothing Then
      ' Invariant culture makes a value such as "1.5" parse as 1.5 whatever the user's locale.
      nPDFScaleFactor = Single.Parse(oNode.InnerText, System.Globalization.CultureInfo.InvariantCulture)
    Else
      nPDFScaleFactor = clPdfImageExtractor.DefaultScaleFactor
    End If
  End Sub

  Public XMLDef As XmlDocument
  Public Convention As clConvention

  Private nPDFScaleFactor As Single = Single.MinValue
  Friend ReadOnly Property PDFScaleFactor As Single
    Get
      Return nPDFScaleFactor
    End Get
  End Property

  ''' <summary>
  ''' Clearing PreviewImages and Barcodes here makes the next Scan rebuild both for the new pages.
  ''' </summary>
  Public Sub LoadPDF(strPDF As String)
    Me.Images = LoadImagesFromPDF(strPDF, nPDFScaleFactor)
    PreviewImages = Nothing
    Barcodes.Clear()
  End Sub

  ''' <summary>
  ''' Returns a user-facing status text. With oBallot Nothing the votes are written to the
  ''' convention's vote rows and saved in one bulk; otherwise they go into oBallot.
  ''' </summary>
  Public Function Scan(oBallot As clConventionBallot) As String
    If PreviewImages Is Nothing Then
      ' Fills Barcodes, and Barcodes(nIndex) below depends on that.
      FillPreview()
    End If
    If Images IsNot Nothing Then

      Try

        Dim colResults As New List(Of Decimal())
        Dim nIndex As Integer = 0
        For Each oPage In Images
          Dim oBarcode = Barcodes(nIndex).Item2

          ' Any page without a readable barcode stops the whole scan before anything is written.
          If oBarcode Is Nothing Then
            Return _T("Barcode konnte nicht gelesen werden", Nothing)
          End If
          Dim settings As New XmlWriterSettings()
          settings.OmitXmlDeclaration = True
          settings.Indent = True
          Dim SB As New Text.StringBuilder
          Dim xmlDocument As New XmlDocument
          ' By this point CalculateRectangles has rewritten this node's boxes as scaled, rotated
          ' offsets from the barcode, so the definition built from it matches the page as scanned.
          Dim xNode As XmlNode = Barcodes(nIndex).Item1
          xmlDocument.AppendChild(xmlDocument.ImportNode(xNode, True))

          Dim xmlWriter As XmlWriter = XmlWriter.Create(SB, settings)
          xmlDocument.Save(xmlWriter)

          Dim strXML As String = SB.ToString
          Dim oDefinition = clPaperFormScanner.clFormDefinition.Deserialize(strXML)
          ' Each page adds one Decimal array per form row, in page order; the thresholds and the
          ' TOP loop below rely on that order matching Convention.GetTops.
          colResults.AddRange(clPaperFormScanner.GetBlackPixelPercentage(Images(nIndex), oBarcode, oDefinition))
          nIndex += 1
        Next

        ' One threshold is computed across all pages' values together, not one per page.
        Dim lcolThresholds As New clThreshold(colResults)

        Dim nSeitenzahl = XMLDef.SelectNodes("//clFormDefinition").Count

        Dim Tops = Convention.GetTops(True)

        ' On a count mismatch, the page count of the definition is compared with the document so
        ' the message can name the likely cause.
        If Tops.Count <> colResults.Count Then
          If nSeitenzahl > Images.Length Then
            Return _T("Der Stimmzettel ist zu kurz, Abbruch der Automatischen Verarbeitung", Nothing)
          ElseIf nSeitenzahl < Images.Length Then
            Return _T("Die Anzahl der Definierten Seiten auf der Scanvorlage ist kleiner als die Seitenanzahl des Dokuments, Abbruch der Automatischen Verarbeitung", Nothing)
          Else
            Return _T("Anzahl der TOPs der Scanvorlage stimmt nicht mit der Anzahl der TOPs der Veranstaltung überein. Abbruch der Automatischen Verarbeitung", Nothing)
          End If
        End If

        Dim dicVotes As Dictionary(Of String, clRowData) = Me.Convention.GetVotes(Key)
        Dim oBulk As New clRowObjectsBulk

        ' Box 0 gives "J". When field 7G67G of the TOP is empty, boxes 1 and 2 also count, giving
        ' "N" and "E", and more than one mark gives "U". No mark leaves "O". Example: boxes 0 and
        ' 2 over the threshold give nC = 2, so the result is "U".
        For i As Integer = 0 To colResults.Count - 1
          Dim lstrStimme = "O"
          Dim nC As Integer = 0
          If colResults(i)(0) >= lcolThresholds.MinThreshold Then
            lstrStimme = "J"
            nC += 1
          End If
          If String.IsNullOrEmpty(Tops(i).FieldData("7G67G", Nothing).ValueString) Then
            If colResults(i)(1) >= lcolThresholds.MinThreshold Then
              lstrStimme = "N"
              nC += 1
            End If
            If colResults(i)(2) >= lcolThresholds.MinThreshold Then
              lstrStimme = "E"
              nC += 1
            End If
            If nC > 1 Then
              lstrStimme = "U"
            End If
          End If
          If oBallot Is Nothing Then
            ' Both vote fields get the same letter; the row is only queued in oBulk here and is
            ' saved once after the loop.
            With dicVotes(Tops(i).Identifier.Key)
              .SetFieldData("7H801", lstrStimme, False)
              .SetFieldData("7H800", lstrStimme, False)
              .SaveBulk(oBulk)
            End With
          Else
            oBallot.SetVote(Tops(i).Identifier.Key, lstrStimme)
          End If
        Next

        If oBallot Is Nothing Then
          If oBulk.UpdateList.Count > 0 Then
            oBulk.Save(DataBlock, Nothing, Nothing, True, Nothing)
          End If
        End If
      Catch e As Exception
        MessageBox.Show(e.ToString)
      End Try
    End If

    Return _T("Scan und automatische Verarbeitung abgeschlossen", Nothing)
  End Function

  Public Class clScaling

    ''' <summary>
    ''' Skalierungsfaktor in X-Richtung
    ''' </summary>
    Public Property X As Double

    ''' <summary>
    ''' Skalierungsfaktor in Y-Richtung
    ''' </summary>
    Public Property Y As Double

    Public Sub New(nScaleX As Double, nScaleY As Double)
      X = nScaleX
      Y = nScaleY
    End Sub
  End Class

  ''' <summary>
  ''' Splits all measured box values into a low and a high group and derives from them the fill
  ''' level above which a box counts as marked.
  ''' </summary>
  Public Class clThreshold

    ''' <summary>
    ''' durchschnitt Stimme ja
    ''' </summary>
    Public Property MinAvg As Decimal

    ''' <summary>
    ''' Standardabweichung Stimme ja
    ''' </summary>
    Public Property MinSigma As Decimal

    Public ReadOnly Property MinAbweichung As Decimal
      Get
        ' A zero average returns Nothing, which is 0 for Decimal, so the check below then takes
        ' the first branch.
        If MinAvg = 0 Then Return Nothing
        Return MinSigma / MinAvg
      End Get
    End Property

    ''' <summary>
    ''' durchschnittswert der nicht genannten Stimmen
    ''' </summary>
    Public Property MaxAvg As Decimal

    ''' <summary>
    ''' standardabweichung der nicht genannten Stimmen
    ''' </summary>
    Public Property MaxSigma As Decimal

    Public ReadOnly Property MaxAbweichung As Decimal
      Get
        If MaxAvg = 0 Then Return Nothing
        Return MaxSigma / MaxAvg
      End Get
    End Property

    ''' <summary>
    ''' Schwelle für eine beanspruchte Stimme
    ''' </summary>
    Public Property MinThreshold As Double

    ''' <summary>
    ''' Only rows with exactly three values are used. They are pooled and sorted ascending, so the
    ''' top third holds the largest fill levels.
    ''' </summary>
    Public Sub New(oResults As List(Of Decimal()))
      Dim n As New ArrayList
      For Each arr In oResults
        If arr.Length <> 3 Then
          ' an dieser Stelle wird eine nicht 3er Gruppe übersprungen
          Continue For
        End If
        n.AddRange(arr)
      Next

      If n.Count = 0 Then
        Exit Sub
      End If

      n.Sort()
      ' With a single row there is no spread to measure, so only the largest value (and ties)
      ' reach the threshold.
      If oResults.Count = 1 AndAlso n.Count = 3 Then
        ' die folgenden Berechnungen funktionieren bei einer Zeile nicht
        Me.MinThreshold = CDec(n(2))
        Exit Sub
      End If

      'Threshold minümal Ja
      CalcAverages(n)
      CalcStdAbweichungen(n)

      'Wenn Mittelwert minimal Ja deutlich vom Wert unter Nein abweicht
      If Me.MinAbweichung < 0.25 Then
        ' Es wird der Wert zurückgegeben der selbst noch nicht 99,87% sicher Ja ist. Danach kommen die anderen und dann alle Nein
        ' bei sieben es kamen 28 Werte (4 Zeilen) pro Zeile
        ' kam bei 3TOP nicht mehr zum Zug - drei Kreuze, drei neins und drei ungültig
        Me.MinThreshold = Me.MinAvg + Me.MinSigma * 3 + 0.01
        Exit Sub
      Else
        Me.MinThreshold = Me.MaxAvg - Me.MaxSigma * 3
      End If
    End Sub

    ''' <summary>
    ''' The first two thirds of the sorted list go into MinAvg and the last third into MaxAvg.
    ''' Example: 6 values give a boundary of 6 - 2 = 4, so indices 0 to 3 form the low group and 4
    ''' to 5 the high group.
    ''' </summary>
    Private Sub CalcAverages(arrResults As ArrayList)
      Dim ms As Decimal = 0
      Dim mu As Decimal = 0
      Dim nNs As Integer = 0
      Dim nNu As Integer = 0

      For n As Integer = 0 To arrResults.Count - 1
        Dim nValue As Decimal = arrResults(n)
        'setzt vorraus dass die Ja-Kreuze immer sicher sind
        If n < arrResults.Count - arrResults.Count / 3 Then
          ms += nValue
          nNs += 1
        Else
          mu += nValue
          nNu += 1
        End If
      Next
      Me.MinAvg = If(nNs = 0, 0, (ms / nNs))
      Me.MaxAvg = If(nNu = 0, 0, (mu / nNu))
    End Sub

    ''' <summary>
    ''' Uses the same two-thirds split as CalcAverages and must run after it, because it reads
    ''' MinAvg and MaxAvg. Each group's sample deviation divides by its size minus one; with three
    ''' or fewer values both sigmas are 0.
    ''' </summary>
    Private Sub CalcStdAbweichungen(arrResults As ArrayList)
      Dim s1 As Decimal = 0
      Dim s2 As Decimal = 0
      For n As Integer = 0 To arrResults.Count - 1
        Dim nValue As Decimal = arrResults(n)
        If n < arrResults.Count - arrResults.Count / 3 Then 'Nur Werte die ausserhalb der 100% liegen für die Sigma-Berechnung aufsummieren
          s1 += (nValue - Me.MinAvg) * (nValue - Me.MinAvg)
        Else
          s2 += (nValue - Me.MaxAvg) * (nValue - Me.MaxAvg)
        End If
      Next
      If arrResults.Count <= 3 Then
        Me.MinSigma = 0
        Me.MaxSigma = 0
      Else
        Me.MinSigma = System.Math.Sqrt(s1 / (arrResults.Count - arrResults.Count / 3 - 1))
        If arrResults.Count / 3 - 1 <> 0 Then ' Fange Fehlende Stimmzetteldefinition wenn es nicht genug Zeilen gibt.
          Me.MaxSigma = System.Math.Sqrt(s2 / (arrResults.Count / 3 - 1))
        Else
          Me.MaxSigma = 0
        End If
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Returns Nothing when the file is missing, has no pdf extension, has no pages, or extraction
  ''' throws; each case shows a message. The extractor only checks the page count, and the bitmaps
  ''' are read from a second stream.
  ''' </summary>
  Public Shared Function LoadImagesFromPDF(ByVal strPdfPath As String,
                                    ByVal nNewPDFScaleFactor As Single) As System.Drawing.Bitmap()
    Dim oImages As New List(Of Bitmap)

    If clArchiveStorage.Exists(strPdfPath) AndAlso New clFileName(strPdfPath).Extension.EqualsCI("pdf") Then
      Dim oPDFExtractor As New clPdfImageExtractor(clArchiveStorage.OpenArchiveFileStreamForReading(strPdfPath, True))
      Try
        If oPDFExtractor.PageCount > 0 AndAlso oPDFExtractor.PageCount <> 0 Then
          Return clPdfImageExtractor.GetBitmaps(clArchiveStorage.OpenArchiveFileStreamForReading(strPdfPath, True), nNewPDFScaleFactor)
        End If
      Catch ex As System.Exception
        mdTools.ShowError(ex, Nothing, True)
      Finally
        oPDFExtractor.Dispose()
        oPDFExtractor = Nothing
      End Try
    ElseIf Not clArchiveStorage.Exists(strPdfPath) Then
      mdTools.ShowHint(_TF("Datei oder Seite konnte nicht abgerufen werden." & vbCrLf & "Die Datei {0} existiert nicht.",
                         strPdfPath))
    Else
      mdTools.ShowHint(_TF("Datei oder Seite konnte nicht abgerufen werden." & vbCrLf & "Die Datei {0} hat die falsche Dateiendung.",
                         strPdfPath))
    End If

    Return Nothing
  End Function

  Public Sub FillPreview()
    If Images Is Nothing Then
      Return
    End If
    ' The preview works on clones, so the boxes and rotation drawn here never touch Images, which
    ' Scan measures.
    Dim OutputImages(Images.Length - 1) As Bitmap
    Dim nPageindex As Integer = 0
    Barcodes.Clear()
    For Each oImage As Bitmap In Images
      ' Page n uses the n-th clFormDefinition in XMLDef; a page beyond the defined count gets
      ' Nothing here.
      Dim oXmlNode = XMLDef.SelectNodes("//clFormDefinition").Item(nPageindex)
      Dim oBarcode As clBarCodeReader.clBarCodeFound = GetBarcodeFromImage(oXmlNode, oImage)
      Barcodes.Add(
        New Tuple(Of XmlNode, clBarCodeReader.clBarCodeFound)(oXmlNode, oBarcode))
      Dim oWorkImage As Bitmap = DirectCast(Images(nPageindex).Clone, Bitmap)
      If Not oBarcode Is Nothing Then
        Dim rectangles As New List(Of Rectangle)
        ' Besides returning rectangles, this rewrites oXmlNode's box values, which Scan later
        ' serializes.
        CalculateRectangles(oXmlNode, oWorkImage, oBarcode, rectangles, nPageindex)
        Using oGraphics = Graphics.FromImage(oWorkImage)
          For Each oRectangle In rectangles
            oGraphics.DrawRectangle(New Pen(Color.Red), oRectangle)
          Next
        End Using
        If (oBarcode.Rotation.HasValue) Then

          ' Any rotation within 20 degrees of 180 counts as upside down. Example: 170 gives |170 -
          ' 180| = 10, so the preview is turned.
          If (Math.Abs(oBarcode.Rotation.Value - 180) < 20) Then
            clImageProcessing.Rotate180(oWorkImage)
          End If
        End If
      End If
      OutputImages(nPageindex) = oWorkImage
      nPageindex += 1
    Next

    PreviewImages = OutputImages
  End Sub

  ''' <summary>
  ''' The result is cached in oImage.Tag. A later call for the same bitmap returns the cached
  ''' barcode without searching, while a Nothing result is searched again.
  ''' </summary>
  Private Shared Function GetBarcodeFromImage(oFormDefinition As XmlNode, oImage As Bitmap) As clBarCodeReader.clBarCodeFound
    If oImage.Tag IsNot Nothing Then
      Return DirectCast(oImage.Tag, clBarCodeReader.clBarCodeFound)
    End If
    Using mdTracer.TraceTimed("GetBarcodeFromImage", "", "")
      Dim oBarcode As clBarCodeReader.clBarCodeFound = Nothing
      If (oFormDefinition.SelectNodes("./BarcodePosition").Count > 0) Then
        Dim barcodeWidth As Integer = mdTypes.MakeInt(oFormDefinition.SelectNodes("./BarcodePosition/Width").Item(0).InnerText)
        Dim barcodeHeigt As Integer = mdTypes.MakeInt(oFormDefinition.SelectNodes("./BarcodePosition/Height").Item(0).InnerText)
        ' The defined top-left position is turned into the barcode's centre. Example: X 50 and
        ' Width 100 give 100.
        Dim barcodeX As Integer = mdTypes.MakeInt(oFormDefinition.SelectNodes("./BarcodePosition/X").Item(0).InnerText) + (barcodeWidth \ 2)
        Dim barcodeY As Integer = mdTypes.MakeInt(oFormDefinition.SelectNodes("./BarcodePosition/Y").Item(0).InnerText) + (barcodeHeigt \ 2)

        ' Two regions centred on the defined position and two mirrored from the bottom-right
        ' corner, for pages fed upside down. The second pair is twice as large as the first.
        Dim pointList = New Rectangle() {
            New Rectangle(barcodeX - (2 * barcodeWidth), barcodeY - (2 * barcodeHeigt), barcodeWidth * 4, barcodeWidth * 4), 'oben links 
            New Rectangle(oImage.Width - barcodeX - (2 * barcodeWidth), oImage.Height - barcodeY - (2 * barcodeHeigt), barcodeWidth * 4, barcodeWidth * 4), 'unten rechts
            New Rectangle(barcodeX - (4 * barcodeWidth), barcodeY - (4 * barcodeHeigt), barcodeWidth * 8, barcodeWidth * 8), 'oben links 
            New Rectangle(oImage.Width - barcodeX - (4 * barcodeWidth), oImage.Height - barcodeY - (4 * barcodeHeigt), barcodeWidth * 8, barcodeWidth * 8) 'unten rechts
            }
        For Each oRectangle As Rectangle In pointList
          ' Regions are clipped to the page. Example: a centre of 100 with width 100 starts at
          ' -100 with width 400, which becomes 0 to 300.
          oRectangle = Rectangle.Intersect(New Rectangle(0, 0, oImage.Width, oImage.Height), oRectangle)
          Dim oFoundBarcodes = clDMSTools.ReadBarcodeFromPage(oImage.Clone(oRectangle, oImage.PixelFormat))
          If oFoundBarcodes Is Nothing OrElse oFoundBarcodes.Count = 0 Then
            Continue For
          End If
          oBarcode = GetBarCode(oFoundBarcodes)
          If (oBarcode Is Nothing) Then
            Exit For
          End If
          ' The barcode position is shifted from crop coordinates to page coordinates. The first
          ' region that yields a barcode ends the search.
          oBarcode.Position = New Rectangle(oRectangle.X + oBarcode.Position.X, oRectangle.Y + oBarcode.Position.Y, oBarcode.Position.Width, oBarcode.Position.Height)
          Exit For
        Next
      End If
      oImage.Tag = oBarcode
      Return oBarcode
    End Using
  End Function

  ''' <summary>
  ''' Maps each clRect of the definition onto the page. The box is scaled by the ratio of found to
  ''' defined barcode size, offset from the barcode position, and rotated about it by the barcode's
  ''' angle.
  ''' </summary>
  Private Shared Sub CalculateRectangles(oFormDefinition As XmlNode,
                                 oImage As Bitmap,
                                 oBarcode As clBarCodeReader.clBarCodeFound,
                                 colRectangles As List(Of Rectangle),
                                 nPageNumber As Integer)

    Dim barcodeScaleFactorX As Decimal = 1
    Dim barcodeScaleFactorY As Decimal = 1
    If (oFormDefinition.SelectNodes("./BarcodePosition").Count > 0) Then
      ' Example: a barcode found 200 px wide and defined as 100 gives a factor of 2 for X.
      ' Non-positive factors fall back to 1 on both axes.
      barcodeScaleFactorX = oBarcode.Size.Width / mdTypes.MakeDecimal(oFormDefinition.SelectNodes("./BarcodePosition/Width").Item(0).InnerText, Nothing)
      barcodeScaleFactorY = oBarcode.Size.Height / mdTypes.MakeDecimal(oFormDefinition.SelectNodes("./BarcodePosition/Height").Item(0).InnerText, Nothing)
      If barcodeScaleFactorX <= 0 OrElse barcodeScaleFactorY <= 0 Then
        barcodeScaleFactorX = 1
        barcodeScaleFactorY = 1
      End If
    End If
    Dim fImageRotation As Double
    If oBarcode.Rotation IsNot Nothing AndAlso Math.Abs(CType(oBarcode.Rotation, Double)) >= 0 Then
      ' Converted to radians and negated, so the box offsets are turned by the page's detected
      ' rotation.
      fImageRotation = -(CType(oBarcode.Rotation, Double) * (Math.PI / 180))
    End If

    For Each oRect As XmlNode In oFormDefinition.SelectNodes("./Items/clFormRow/Rectangles/clRect")
      Dim x As Integer = mdTypes.MakeInt(oRect.SelectNodes("X").Item(0).InnerText)
      Dim y As Integer = mdTypes.MakeInt(oRect.SelectNodes("Y").Item(0).InnerText)
      Dim width As Integer = mdTypes.MakeInt(oRect.SelectNodes("Width").Item(0).InnerText)
      Dim height As Integer = mdTypes.MakeInt(oRect.SelectNodes("Height").Item(0).InnerText)
      Dim oRectangle = New Drawing.Rectangle(
      mdTypes.MakeInt(x * barcodeScaleFactorX), 'x
      mdTypes.MakeInt(y * barcodeScaleFactorY), 'y
      mdTypes.MakeInt(width * barcodeScaleFactorX), 'w
      mdTypes.MakeInt(height * barcodeScaleFactorY) 'h
                                              )

      oRectangle = New Rectangle(oRectangle.X + oBarcode.Position.X, oRectangle.Y + oBarcode.Position.Y, oRectangle.Width, oRectangle.Height)
      ' This is a rotation about the barcode position. At 180 degrees, cos is -1 and sin is about
      ' 0, so an offset of (30, 40) becomes (-30, -40). Width and height are kept unrotated.
      Dim newx As Integer = mdTypes.MakeInt(oBarcode.Position.X + ((oRectangle.X - oBarcode.Position.X) * Math.Cos(fImageRotation)) - ((oRectangle.Y - oBarcode.Position.Y) * Math.Sin(fImageRotation)))
      Dim newy As Integer = mdTypes.MakeInt(oBarcode.Position.Y + ((oRectangle.X - oBarcode.Position.X) * Math.Sin(fImageRotation)) + ((oRectangle.Y - oBarcode.Position.Y) * Math.Cos(fImageRotation)))
      Dim oRectRotate = New Rectangle(newx, newy, oRectangle.Width, oRectangle.Height)

      colRectangles.Add(oRectRotate)
      ' The node now stores the offset from the barcode rather than the defined value, so Scan's
      ' definition carries page-specific geometry.
      oRect.SelectNodes("X").Item(0).InnerText = (mdTypes.MakeInt(oRectRotate.X - oBarcode.Position.X)).ToString
      oRect.SelectNodes("Y").Item(0).InnerText = (mdTypes.MakeInt(oRectRotate.Y - oBarcode.Position.Y)).ToString
      oRect.SelectNodes("Width").Item(0).InnerText = oRectRotate.Width.ToString
      oRect.SelectNodes("Height").Item(0).InnerText = oRectRotate.Height.ToString
    Next
  End Sub

  ''' <summary>
  ''' Takes the value of the first entry of the reader result, or Nothing when the result is empty
  ''' or missing.
  ''' </summary>
  Public Shared Function GetBarCode(oBarcodeResult As clBarCodeReader.clBarCodeResult) As clBarCodeReader.clBarCodeFound
    If oBarcodeResult Is Nothing Then
      Return Nothing
    End If
    If oBarcodeResult.Count > 0 Then
      Return DirectCast(oBarcodeResult.First, KeyValuePair(Of String, clBarCodeReader.clBarCodeFound)).Value
    End If
    Return Nothing
  End Function

End Class
