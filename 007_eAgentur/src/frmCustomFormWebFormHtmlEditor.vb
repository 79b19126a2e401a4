''' <summary>
''' Page "Html" of the web forms: the form's text is the HTML page that ucWebform shows.
''' </summary>
Public Class frmCustomFormWebFormHtmlEditor
    Inherits frmCustomFormFullEditor

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
    End Sub

    Protected Overrides ReadOnly Property EditorLanguage As String
        Get
            Return "HTML"
        End Get
    End Property
End Class
