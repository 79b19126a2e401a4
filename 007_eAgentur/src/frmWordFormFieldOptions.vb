''' <summary>
''' Eigenschaften eines Seriendruckfeldes: Feldname, angezeigter Text und Formel.
''' </summary>
Public Class frmWordFormFieldOptions

  Private ReadOnly moFormField As clWordDocumentField

  ''' <summary>
  ''' Stays False after Cancel, so callers can test it after the dialog closes.
  ''' </summary>
  Public Changed As Boolean = False

  Public Sub New(ByVal formField As clWordDocumentField)
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    moFormField = formField
    txtName.Text = moFormField.Name
    txtDefault.Text = moFormField.Default
    txtFormula.Text = moFormField.Formula
  End Sub

  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    MyBase.OnLoad(e)

    mdLocalizer.TranslateControl(Me)
  End Sub

  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    ' Only the values that differ are written back; Changed tells whether any did.
    If MakeText(moFormField.Name) <> txtName.Text Then moFormField.Name = txtName.Text : Changed = True
    If MakeText(moFormField.Default) <> txtDefault.Text Then moFormField.Default = txtDefault.Text : Changed = True
    If MakeText(moFormField.Formula) <> txtFormula.Text Then moFormField.Formula = txtFormula.Text : Changed = True
    Close()
  End Sub

End Class
