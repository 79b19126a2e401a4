Option Explicit On
Option Strict On

''' <summary>
''' The SFTP account dialog (shared with DATEV print) under its own title.
''' </summary>
Friend Class frmEBriefBCDruckereiAccountConfiguration
    Inherits eAgentur.frmEBriefDatevPrintAccountConfiguration

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Text = _T("BC-Druckerei-Account", Nothing)
    End Sub

End Class
