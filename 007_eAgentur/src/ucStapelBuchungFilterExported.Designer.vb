Partial Class ucStapelBuchungFilterExported
    Inherits ucStapelBuchungFilter

    Friend WithEvents mctrNotExported As ucCustomFormRadioButton
    Friend WithEvents mctrExported As ucCustomFormRadioButton
    Friend WithEvents mctrExportDate As ucCustomFormDateField
    Friend WithEvents mctrExportUser As ucCustomFormTextBox

    Private Sub InitializeComponent()
        Me.mctrExportUser = CreateTextBox(New Point(72, 72), New Size(81, 20), "mctrExportUser", 12)
        Me.mctrExportDate = CreateDateBox(New Point(72, 45), New Size(81, 20), "mctrExportDate", 13)
        Me.mctrNotExported = CreateRadioButton(New Point(6, 20), New Size(126, 17), "mctrNotExported", "nicht exportiert", True, 0)
        Me.mctrExported = CreateRadioButton(New Point(6, 46), New Size(39, 17), "mctrExported", "exp. am:", False, 0)
        Me.SuspendLayout()

        Me.Controls.Add(Me.CreateLabel(New Point(42, 75), New Size(28, 13), "Label31", "von:", ContentAlignment.TopLeft))
        'Controls
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrExportUser, Me.mctrExportDate, Me.mctrNotExported, Me.mctrExported})
        Me.ResumeLayout(False)

    End Sub

End Class
