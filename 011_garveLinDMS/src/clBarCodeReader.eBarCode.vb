Partial Public Class clBarCodeReader

    ''' <summary>
    ''' The kinds of code a scan looks for (ScanOptions.ScanBarCodes).
    ''' </summary>
    Public Enum eBarCode
        Code39 = clBarCodeEngine.enSymbologies.Code39
        Qr = clBarCodeEngine.enSymbologies.Qr
    End Enum

End Class
