Partial Class ucStapelBuchungFilterDescription
    Inherits ucStapelBuchungFilter

    Friend WithEvents mtxtDescription As ucCustomFormTextBox
    Friend WithEvents mtxtComment As ucCustomFormTextBox
    Friend WithEvents mtxtDocumentNr As ucCustomFormTextBox

    Private Sub InitializeComponent()

        Me.mtxtDescription = CreateTextBox(New Point(72, 19), New Size(81, 20), "mtxtDescription", 21)
        Me.mtxtComment = CreateTextBox(New Point(72, 45), New Size(81, 20), "mtxtComment", 22)
        Me.mtxtDocumentNr = CreateTextBox(New Point(72, 72), New Size(81, 20), "mtxtDocumentNr", 23)
        Me.SuspendLayout()
        '
        'Labels
        '
        Me.Controls.Add(Me.CreateLabel(New Point(6, 22), New Size(39, 13), "Label41", "Buch.-Text:", ContentAlignment.TopLeft))
        Me.Controls.Add(Me.CreateLabel(New Point(6, 48), New Size(39, 13), "Label42", "Bemerkung:", ContentAlignment.TopLeft))
        Me.Controls.Add(Me.CreateLabel(New Point(6, 75), New Size(39, 13), "Label43", "Beleg-Nr.:", ContentAlignment.TopLeft))
        '
        'Controls
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mtxtDescription, Me.mtxtComment, Me.mtxtDocumentNr})
        Me.ResumeLayout(False)

    End Sub

End Class
