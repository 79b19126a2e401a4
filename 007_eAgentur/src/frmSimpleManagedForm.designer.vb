Partial Class frmSimpleManagedForm
	Inherits System.Windows.Forms.Form

End Class
