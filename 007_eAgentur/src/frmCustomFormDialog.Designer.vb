Partial Class frmCustomFormDialog
    Inherits frmManagedForm

    Friend WithEvents moCF As ucCustomForm

    Protected Sub InitializeComponent()
    End Sub
End Class
