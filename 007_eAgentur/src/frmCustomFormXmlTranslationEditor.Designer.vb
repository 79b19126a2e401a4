<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFormXmlTranslationEditor
    Inherits frmCustomFormXmlEditor

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lstTranslationKeys = New ListBox()
        SuspendLayout()
        ' 
        ' lstTranslationKeys
        ' 
        lstTranslationKeys.Dock = DockStyle.Right
        lstTranslationKeys.Name = "lstTranslationKeys"
        lstTranslationKeys.Size = New Size(250, 554)
        lstTranslationKeys.TabIndex = 1
        ' 
        ' frmCustomFormXmlTranslationEditor
        ' 
        Controls.Add(lstTranslationKeys)
        Name = "frmCustomFormXmlTranslationEditor"
        ResumeLayout(False)

    End Sub

    Friend WithEvents lstTranslationKeys As ListBox
End Class
