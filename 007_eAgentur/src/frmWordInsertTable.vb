''' <summary>
''' Fügt in tx an der Eingabeposition eine Tabelle mit der gewählten Zeilen- und Spaltenzahl ein.
''' </summary>
Public Class frmWordInsertTable

    Public tx As TXTextControl.TextControl

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The table ID must be unique in the document; the next free one is taken.
        Dim nId As Integer = 10
        While tx.Tables.GetItem(nId) IsNot Nothing
            nId += 1
        End While
        tx.Tables.Add(CInt(numRows.Value), CInt(numColumns.Value), nId)
        Me.Close()
    End Sub
End Class
