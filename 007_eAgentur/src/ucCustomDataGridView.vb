' Adapts the shared data grid to the custom form control contract. The form reads the row under
' the first selected cell through Data, addresses the grid by the name held in its extension
' object, and moves focus with SetFocus. Two grid events are handled here: one hides a column
' whose drawing fails, the other moves the current cell on right click.
#If TARGET_DB <> "" Then
Imports System.Windows.Forms
Imports mimevel
Imports mimevel.common.csharp
Imports mimevel.common.interfaces

Public Class ucCustomDataGridView
	Inherits ucDataGridView
	Implements ICustomFormControl

	Public ToolTipText As String
	Private moExtension As New clCustomFormControlExtension(Me)

	Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Property Data() As Object Implements ICustomFormControl.Data
		Get
			' Data returns the whole DataGridViewRow of the first selected cell, not a cell value.
			' A negative row index or one at or past the row count yields Nothing instead of an
			' exception.
			If SelectedCells.Count = 0 Then
				Return Nothing
			End If
			If SelectedCells.Item(0).RowIndex < 0 Then
				Return Nothing
			End If
			If SelectedCells.Item(0).RowIndex >= Rows.Count Then
				Return Nothing
			End If
			Return Rows(SelectedCells.Item(0).RowIndex)
		End Get
		Set(ByVal Value As Object)
			' Writing is not supported, so any assignment throws and fill code must not set Data
			' on this control.
			Throw New mimevel.common.Exceptions.MimevelException("ucCustomDataGridView.Data(Set) not implemented!")
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "DataGridView"
		End Get
	End Property

	'wo erfolgt die konkretisierung, was der eigentliche Name bzw. Typ des Controls ist

	Public Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Overloads Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub

	Private Sub Grid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles MyBase.DataError
		' All Graphical Errors will be silently ignored.
		If (e.Exception.Source = "System.Drawing") Then
			Try
				Me.Columns(e.ColumnIndex).Visible = False
			Catch ex As System.Exception
				mdLogger.SilentlyIgnoreException(ex)
			End Try
		Else
			mdTools.ShowError(e.Exception, Nothing, True)
		End If
	End Sub


	Private Sub ChangeCurrentCell(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles MyBase.CellMouseDown
		With e
			' Right click ignores header cells, whose index is -1, and makes the clicked cell
			' current, so code acting on CurrentCell afterwards sees the cell under the mouse.
			If .Button = MouseButtons.Right AndAlso .RowIndex >= 0 AndAlso .ColumnIndex >= 0 Then
				Me.CurrentCell = Me.Item(.ColumnIndex, .RowIndex)
			End If
		End With
	End Sub
End Class

#End If
