' Adapts the Tasman.Bars reader to the base engine's ReadBars contract. It builds read options
' from the inherited scan settings and turns the base class's flag-style symbology selection into
' the library's own symbology flags. It runs one read over the whole bitmap. Each hit becomes a
' clBarCodeFound holding its bounding rectangle, decoded text and symbology name.
Imports Tasman.Bars

Friend Class clBarCodeEngineTasman
    Inherits clBarCodeEngine

    Public Overrides Function ReadBars(Source As Bitmap) As clBarCodeReader.clBarCodeFound()

        Dim MyEngine As BarReader
        Dim MyEngineOptions As ReadOpts
        Dim result As New List(Of clBarCodeReader.clBarCodeFound)

        MyEngine = New Tasman.Bars.BarReader(Source)

        MyEngineOptions = New Tasman.Bars.ReadOpts
        MyEngineOptions.Direction = Tasman.Bars.Directions.All
        MyEngineOptions.ScanBarsToRead = Me.ScanBarsToRead
        MyEngineOptions.ScanInterval = Me.ScanInterval

        ' The lambda pairs each own symbology with its library counterpart, and w is the mapping
        ' table; selected own flags with no entry here are ignored.
        Dim getKeyValue = Function(item1, item2) New Tuple(Of clBarCodeEngine.enSymbologies, Symbologies)(item1, item2)
        Dim w = New List(Of Tuple(Of clBarCodeEngine.enSymbologies, Symbologies))
        w.Add(getKeyValue(enSymbologies.Code39, Tasman.Bars.Symbologies.Code39))
        w.Add(getKeyValue(enSymbologies.Datamatrix, Tasman.Bars.Symbologies.Datamatrix))
        w.Add(getKeyValue(enSymbologies.Ean13, Tasman.Bars.Symbologies.EAN13))
        w.Add(getKeyValue(enSymbologies.Ean8, Tasman.Bars.Symbologies.EAN8))
        w.Add(getKeyValue(enSymbologies.I2of5, Tasman.Bars.Symbologies.ITF))
        w.Add(getKeyValue(enSymbologies.MicroQr, Tasman.Bars.Symbologies.MicroQR26x26))
        w.Add(getKeyValue(enSymbologies.Pdf417, Tasman.Bars.Symbologies.PDF417))
        w.Add(getKeyValue(enSymbologies.Qr, Tasman.Bars.Symbologies.QR37x37))

        ' Starting from None makes the OR loop below build exactly the selected set; if no mapped
        ' flag is selected, the reader gets None.
        MyEngineOptions.Symbology = Tasman.Bars.Symbologies.None


        ' A pair is taken only when all bits of its own flag are set in Me.Symbology; for example
        ' Code39 Or Qr selects two pairs and yields Code39 Or QR37x37.
        w.FindAll(Function(s) (Me.Symbology And s.Item1) = s.Item1).ForEach(
            Sub(s As Tuple(Of clBarCodeEngine.enSymbologies, Tasman.Bars.Symbologies))
                MyEngineOptions.Symbology = MyEngineOptions.Symbology Or s.Item2
            End Sub)

        For Each barCodeItem As Tasman.Bars.BarCode In MyEngine.ReadBars(MyEngineOptions)
            result.Add(New clBarCodeReader.clBarCodeFound With {
                       .Position = barCodeItem.BoundingRect,
                       .Data = barCodeItem.DataString,
                       .Info = barCodeItem.Symbology.ToString})
        Next


        ' Returns an empty array when the reader reports nothing.
        Return result.ToArray

    End Function

End Class
