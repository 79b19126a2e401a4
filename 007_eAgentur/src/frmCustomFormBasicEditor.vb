''' <summary>
''' Page "Code": edits the code of one language (CodeType) that the custom form holds in its code
''' nodes; without a CodeType it is the first language the form's type allows.
''' </summary>
Public Class frmCustomFormBasicEditor
    Inherits frmCustomFormFullEditor

    ''' <summary>Automated translation mode of the frame (menu mnuEnableTranslateCustomFormCode).</summary>
    Public Shared mbTranslatingEnabled As Boolean = False

    Private mstrCodeType As String
    Private mbTranslatedOnCodeLoad As Boolean

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
    End Sub

    Public Property CodeType As String
        Get
            Return mstrCodeType
        End Get
        Set(value As String)
            mstrCodeType = value
            ctrCodeMax.Language = value
        End Set
    End Property

    Protected Overrides ReadOnly Property EditorLanguage As String
        Get
            Return "VB.NET"
        End Get
    End Property

    Private Function GetCodeType(oForm As clCustomForm) As String
        If IsNotEmpty(mstrCodeType) Then Return mstrCodeType
        Dim nType As clCustomForm.enCFType = clCustomForm.CustomFormTypeFromName(MakeText(oForm.RowIdentifier?.Key))
        Return clCustomForm.GetAllowedCodeTypes(nType).First()
    End Function

    Protected Overrides Function GetEditorText(oForm As clCustomForm) As String
        ' Whether the code was loaded while the translation mode was on.
        mbTranslatedOnCodeLoad = mbTranslatingEnabled
        Return oForm.GetCode(GetCodeType(oForm))
    End Function

    Protected Overrides Sub SetEditorText(oForm As clCustomForm, strText As String)
        oForm.SetCode(GetCodeType(oForm), strText)
    End Sub

    Public Function getTranslatedOnCodeLoad() As Boolean
        Return mbTranslatedOnCodeLoad
    End Function
End Class
