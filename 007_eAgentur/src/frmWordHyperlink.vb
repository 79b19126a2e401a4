''' <summary>
''' Fügt in txMain an der Eingabeposition einen Hyperlink mit Text und Adresse ein.
''' </summary>
Public Class frmWordHyperlink

    Public txMain As TXTextControl.TextControl

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        txtText.Text = txMain.Selection.Text
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If String.IsNullOrEmpty(txtAddress.Text) Then Return
        txMain.HypertextLinks.Add(New TXTextControl.HypertextLink(If(String.IsNullOrEmpty(txtText.Text), txtAddress.Text, txtText.Text), txtAddress.Text))
        Me.Close()
    End Sub
End Class
