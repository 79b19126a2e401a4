' Opens a modal configuration dialog through the provider's editor service when a property is
' edited, and returns the incoming value unchanged, so the dialog never replaces it.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Public Class KiStAMKonfigurationEditor
	Inherits UITypeEditor
	Private editorService As IWindowsFormsEditorService = Nothing

	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
		' The service is kept in a field, so a Nothing provider reuses the one from an earlier
		' call.
		If provider IsNot Nothing Then editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		If editorService IsNot Nothing Then
			Dim frmKistamKonfigurationDialog As New eAgentur.frmKistamKonfigurationDialog

			' UI anzeigen
			editorService.ShowDialog(frmKistamKonfigurationDialog)
		End If
		Return value
	End Function

	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
		Return UITypeEditorEditStyle.Modal
	End Function

	Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean
		Return False
	End Function
End Class
