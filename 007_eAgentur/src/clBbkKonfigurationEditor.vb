' Supplies modal property-grid editors that each open the same configuration dialog, preset to one
' transmission type. The base class fixes the edit style and turns off value painting. Each
' subclass's EditValue looks up the Windows Forms editor service from the provider, stores it in
' the inherited field, and shows the dialog through that service. The subclasses differ only in
' the enTransmissionType value they pass to the dialog.
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class BbkKonfigurationEditor
    Inherits System.Drawing.Design.UITypeEditor

    ''' <summary>
    ''' Set per instance by EditValue; stays Nothing until a provider supplies the service.
    ''' </summary>
    Friend editorService As IWindowsFormsEditorService

    Sub New()

        editorService = Nothing

    End Sub

    ''' <summary>
    ''' Modal style makes the property grid show an ellipsis button that calls EditValue.
    ''' </summary>
    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle

        Return System.Drawing.Design.UITypeEditorEditStyle.Modal

    End Function

    ''' <summary>
    ''' False means the grid draws no thumbnail beside the value.
    ''' </summary>
    Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean

        Return False

    End Function

End Class

Public Class BbkINVVKonfigurationEditor
    Inherits eAgentur.BbkKonfigurationEditor

    Sub New()

    End Sub

    ''' <summary>
    ''' When provider is Nothing, the field keeps whatever service an earlier call on this instance
    ''' stored.
    ''' </summary>
    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object

        If provider IsNot Nothing Then

            editorService = TryCast(provider.
                GetService(GetType(IWindowsFormsEditorService)),
                IWindowsFormsEditorService)

        End If

        ' Without a service, no dialog opens and the value comes back as passed.
        If editorService IsNot Nothing Then

            Dim frm As New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbkInvv)

            editorService.ShowDialog(frm)

        End If

        ' The caller gets back the same object it passed in, so the dialog's work never replaces
        ' the property value here.
        Return value

    End Function

End Class

Public Class BbkAWSKonfigurationEditor
    Inherits BbkKonfigurationEditor


    Sub New()

    End Sub

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object

        If provider IsNot Nothing Then

            editorService = TryCast(provider.
                GetService(GetType(IWindowsFormsEditorService)),
                IWindowsFormsEditorService)

        End If

        If editorService IsNot Nothing Then

            ' Only this type argument separates this editor from its siblings.
            Dim frm As New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbKAWS)

            editorService.ShowDialog(frm)

        End If

        Return value

    End Function
End Class

Public Class BbkAWZELKonfigurationEditor
    Inherits BbkKonfigurationEditor

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object

        If provider IsNot Nothing Then

            editorService = TryCast(provider.
                GetService(GetType(IWindowsFormsEditorService)),
                IWindowsFormsEditorService)

        End If

        If editorService IsNot Nothing Then

            ' Selects the AWZEL variant of the shared dialog.
            Dim frm As New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbkAWZEL)

            editorService.ShowDialog(frm)

        End If

        Return value

    End Function
End Class

Public Class BbkAUSWIKonfigurationEditor
    Inherits BbkKonfigurationEditor

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object

        If provider IsNot Nothing Then

            editorService = TryCast(provider.
                GetService(GetType(IWindowsFormsEditorService)),
                IWindowsFormsEditorService)

        End If

        If editorService IsNot Nothing Then

            ' Selects the AUSWI variant of the shared dialog.
            Dim frm As New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbkAUSWI)

            editorService.ShowDialog(frm)

        End If

        Return value

    End Function
End Class
