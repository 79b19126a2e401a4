Imports ZXing
Imports ZXing.QrCode

''' <summary>
''' Reads barcodes of the chosen symbologies from a bitmap, through the engine behind it
''' (clBarCodeEngineTasman), and writes QR codes.
''' </summary>
Public Class clBarCodeEngine

    <Flags>
    Public Enum enSymbologies
        None = 0
        Code39 = 1
        Datamatrix = 2
        Ean13 = 4
        Ean8 = 8
        I2of5 = 16
        MicroQr = 32
        Pdf417 = 64
        Qr = 128
    End Enum

    Public Property Symbology As enSymbologies = enSymbologies.Code39
    ''' <summary>Line distance of the scan in pixels.</summary>
    Public Property ScanInterval As Integer = 5
    ''' <summary>The most codes to read; 0 reads all.</summary>
    Public Property ScanBarsToRead As Integer = 0

    ''' <summary>
    ''' Sets Symbology from a comma separated list of names, e.g. "Code39,Qr"; case is ignored.
    ''' </summary>
    Public Sub SymbologiesFromString(strSymbologies As String)
        Symbology = enSymbologies.None
        For Each strName As String In strSymbologies.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Symbology = Symbology Or CType([Enum].Parse(GetType(enSymbologies), strName.Trim, True), enSymbologies)
        Next
    End Sub

    Public Overridable Function ReadBars(Source As Bitmap) As clBarCodeReader.clBarCodeFound()
        Dim oEngine As New clBarCodeEngineTasman With {.Symbology = Symbology, .ScanInterval = ScanInterval, .ScanBarsToRead = ScanBarsToRead}
        Return oEngine.ReadBars(Source)
    End Function

    ''' <summary>
    ''' A black on white QR code of the text, width x height pixels (margin included).
    ''' </summary>
    Public Shared Function CreateQRCode(strText As String, nWidth As Integer, nHeight As Integer) As Bitmap
        Dim oWriter As New BarcodeWriter With {
            .Format = BarcodeFormat.QR_CODE,
            .Options = New QrCodeEncodingOptions With {.Width = nWidth, .Height = nHeight, .Margin = 1, .CharacterSet = "UTF-8"}}
        Return oWriter.Write(strText)
    End Function

End Class
