' Property-grid editor that opens the authenticator list dialog modally, built on the running main
' form's data block, and then returns the incoming value as it was.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Public Class AuthenticatorListEditor
	Inherits UITypeEditor
	' fields
	Private moEditorService As IWindowsFormsEditorService = Nothing

	' methods
	Public Sub New()
	End Sub

	Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
		If (Not provider Is Nothing) Then
			' The service is kept in the field, so a later call with no provider reuses the one
			' fetched earlier.
			Me.moEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		End If
		If (Not Me.moEditorService Is Nothing) Then
			Dim oEdit As New frmAuthenticatorListEditor(mdForm.GetRunningMainForm().DataBlock)

			Me.moEditorService.ShowDialog(oEdit)
		End If
		' The dialog's result is not read, so the grid gets back the value it passed in.
		Return value
	End Function


	Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
		' Modal style makes the grid show an ellipsis button that calls EditValue.
		Return UITypeEditorEditStyle.Modal
	End Function

	Public Overloads Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
		Return False
	End Function
End Class
