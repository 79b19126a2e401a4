''' <summary>
''' Der Text-Control-Editor von ucWinWord.
''' </summary>
Public Class ucTXTextControl
    Inherits TXTextControl.TextControl

End Class
