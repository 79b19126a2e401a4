''' <summary>
''' Button handler that, inside one data-block transaction, writes 1 to 100000 into the Progress
''' control and varies its backcolor, rolling back and showing the error on failure.
''' </summary>
Public Class SDK_CustomForm_Thread
	Inherits mdBaseScripts.BaseCustomForm

	Public Sub Button_AsyncClick()
		Try
			vb.GetDataBlock().ExecLayer.BeginTrans()
			For i As Integer = 1 To 100000
				Me.ControlData("Progress", "Data") = i
				' Red and green are re-read from the current backcolor; blue follows i Mod 255, so
				' i=256 gives 1.
				Me.ControlData("Progress", "Backcolor") = Color.FromArgb(Me.ControlDataT(Of Color)("Progress", "Backcolor").R, Me.ControlDataT(Of Color)("Progress", "Backcolor").G, i Mod 255)
			Next
			vb.GetDataBlock().ExecLayer.CommitTrans()
		Catch Ex As Exception
			If vb.GetDataBlock().ExecLayer.TransactionRunning() Then
				vb.GetDataBlock().ExecLayer.RollbackTrans()
			End If
			MsgBox(Ex.ToString())
		End Try

	End Sub

End Class
