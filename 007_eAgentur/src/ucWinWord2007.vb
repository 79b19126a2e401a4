''' <summary>
''' Das in die Oberfläche eingebettete Word (2007 oder neuer) als Berichtseditor.
''' </summary>
Public Class ucWinWord2007
    Inherits WordHostingAppFrame

    ''' <summary>
    ''' Word 2007 dient als Berichtseditor, wenn die Einstellung UseWord2007AsReportEditor gesetzt
    ''' und Word 2007 oder neuer auf diesem Rechner installiert ist.
    ''' </summary>
    Public Shared Function CanUseWW2007() As Boolean
        Return Settings.DBProps.UseWord2007AsReportEditor.Value AndAlso garveLin.Net.Tools.DocXTools.IsWord2007orNewerInstalled
    End Function
End Class
