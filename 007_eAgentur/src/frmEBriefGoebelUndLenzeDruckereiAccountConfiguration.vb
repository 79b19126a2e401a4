''' <summary>
''' The SFTP account dialog (shared with DATEV print) under its own title.
''' </summary>
Friend Class frmEBriefGoebelUndLenzeDruckereiAccountConfiguration
    Inherits frmEBriefDatevPrintAccountConfiguration

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Text = _T("Göbel & Lenze-Account", Nothing)
    End Sub

End Class
