''' <summary>
''' Fügt in tx an der Eingabeposition einen Seiten- oder Zeilenumbruch ein.
''' </summary>
Public Class frmWordInsertBreak

    Public tx As TXTextControl.TextControl

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        tx.Selection.Text = If(rdoPageBreak.Checked, ControlChars.FormFeed, ControlChars.Lf)
        Me.Close()
    End Sub
End Class
