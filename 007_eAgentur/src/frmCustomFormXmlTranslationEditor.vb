''' <summary>
''' Page "Layout" of the web forms: the layout editor, with the translation keys (i18n) that the
''' layout uses listed beside it.
''' </summary>
Public Class frmCustomFormXmlTranslationEditor
    Inherits frmCustomFormXmlEditor

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
    End Sub

    Protected Overrides Sub ShowForm(oForm As clCustomForm)
        MyBase.ShowForm(oForm)
        lstTranslationKeys.Items.Clear()
        lstTranslationKeys.Items.AddRange(mdCustomForm.Geti18nKeysFromXML(oForm.Xml).ToArray())
    End Sub
End Class
