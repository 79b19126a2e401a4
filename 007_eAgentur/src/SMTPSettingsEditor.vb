Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
''' <summary>
''' Opens the outgoing mail settings dialog modally instead of editing the value in place.
''' </summary>
Public Class SMTPSettingsEditor
    Inherits UITypeEditor

    ' Field declaration.
    Dim editorService As IWindowsFormsEditorService = Nothing

    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

        If Not (provider Is Nothing) Then
            editorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        End If

        ' Without an editor service, no dialog opens.
        If Not (editorService Is Nothing) Then
            ' Requires a running main form, whose shared DataBlock the dialog is built from.
            Dim Dialog As New eAgentur.frmSMTPSettingsKonfigurationDialog(eAgentur.mdForm.GetRunningMainForm().DataBlock)
            editorService.ShowDialog(Dialog)
        End If
        ' The dialog result is ignored, so the grid always gets the original value back.
        Return value
    End Function

    ' Indicates whether the UITypeEditor provides a form-based (modal) dialog, drop down dialog, or no UI outside of the properties window.
    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    ' Indicates whether the editor paints a representation of the value.
    Public Overloads Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return False
    End Function

End Class
