''' <summary>
''' Carries the preprocessed image and the blank-page verdict, which stays UseDefault when no RGB
''' threshold applies.
''' </summary>
Public Class clPreprocessBarcodeImageResult
    Public img As Bitmap
    Public PageIsBlank As TriState = TriState.UseDefault
End Class
