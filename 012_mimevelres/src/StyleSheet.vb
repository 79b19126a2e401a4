' Holds shared font family names and the default point size.
Imports System.Drawing.Text

Public Class StyleSheet
    Public Const FontNormal = "Segoe UI"
    Public Const FontSansSerif = "Courier New"
    Public Const FontSizeNormal As Single = 8.25F
End Class
