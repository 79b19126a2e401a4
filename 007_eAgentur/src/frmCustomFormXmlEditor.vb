''' <summary>
''' Page "Layout": edits the controls of the custom form, its XML without the code nodes. Taking a
''' new layout renews the designer block of the form's VB code (clCustomForm.LayoutXml).
''' </summary>
Public Class frmCustomFormXmlEditor
    Inherits frmCustomFormFullEditor

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
    End Sub

    Protected Overrides Function GetEditorText(oForm As clCustomForm) As String
        Return oForm.LayoutXml
    End Function

    Protected Overrides Sub SetEditorText(oForm As clCustomForm, strText As String)
        oForm.LayoutXml = strText
    End Sub
End Class
