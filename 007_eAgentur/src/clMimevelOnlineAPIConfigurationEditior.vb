' Supplies a modal property-grid editor that opens frmMimevelOnlineAPIConfigurationEditor with the
' running main form's DataBlock and then hands back the incoming value unchanged.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design


Public Class clMimevelOnlineAPIConfigurationEditior
	Inherits UITypeEditor

	Private editorService As IWindowsFormsEditorService = Nothing

	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
		If provider IsNot Nothing Then
			' The service is kept in a field, so if provider is Nothing, a service stored by an
			' earlier call is used again.
			editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		End If

		If editorService IsNot Nothing Then
			Dim frm As frmMimevelOnlineAPIConfigurationEditor = New frmMimevelOnlineAPIConfigurationEditor(mdForm.GetRunningMainForm.DataBlock)
			editorService.ShowDialog(frm)
		End If

		' Whatever the dialog changes, this returns the original value, so the property grid
		' receives no new value.
		Return value
	End Function

	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
		Return UITypeEditorEditStyle.Modal
	End Function

	Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean
		Return False
	End Function
End Class
