Partial Class ucStapelBuchungFilterJournaled
    Inherits ucStapelBuchungFilter

    Friend WithEvents mctrNotJournaled As ucCustomFormRadioButton
    Friend WithEvents mctrJournaled As ucCustomFormRadioButton
    Friend WithEvents mctrJournalDate As ucCustomFormDateField
    Friend WithEvents mctrJournalUser As ucCustomFormTextBox

    Private Sub InitializeComponent()
        Me.mctrJournalUser = CreateTextBox(New System.Drawing.Point(72, 72), New System.Drawing.Size(81, 20), "mctrJournalUser", 12)
        Me.mctrJournalDate = CreateDateBox(New System.Drawing.Point(72, 45), New System.Drawing.Size(81, 20), "mctrJournalDate", 12)
        Me.mctrNotJournaled = CreateRadioButton(New System.Drawing.Point(6, 20), New System.Drawing.Size(126, 17), "mctrNotJournaled", "nicht festgeschrieben", True, 0)
        Me.mctrJournaled = CreateRadioButton(New System.Drawing.Point(6, 46), New System.Drawing.Size(39, 17), "mctrJournaled", "fg. am:", False, 1)
        Me.SuspendLayout()
        '
        'ucStapelBuchungFilterJournaled
        '
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(33, 75), New System.Drawing.Size(28, 13), "Label31", "von:", System.Drawing.ContentAlignment.TopLeft))
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrJournalUser, Me.mctrJournalDate, Me.mctrNotJournaled, Me.mctrJournaled})
        Me.ResumeLayout(False)

    End Sub

End Class
