' Shared default text and background colors from system window colors.
Imports eAgentur
Namespace Global.garveLin
Public Class clStyleSheet
    Public Shared ForeColor As Color = Drawing.SystemColors.WindowText
    Public Shared BackColor As Color = Drawing.SystemColors.Window

End Class
End Namespace
