Partial Public Class ucCustomFormTabControl

	Private Sub ReinitializeControls()
		SuspendLayout()
		Name = "ucCustomFormTabControl"
		ResumeLayout(False)
	End Sub

End Class
