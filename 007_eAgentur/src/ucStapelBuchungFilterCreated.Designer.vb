Partial Class ucStapelBuchungFilterCreated
    Inherits ucStapelBuchungFilter

    Friend WithEvents mctrCreatedFrom As ucCustomFormDateField
    Friend WithEvents mctrCreatedUntil As ucCustomFormDateField
    Friend WithEvents mctrCreator As ucCustomFormTextBox

    Private Sub InitializeComponent()
        Me.mctrCreator = CreateTextBox(New System.Drawing.Point(72, 19), New System.Drawing.Size(81, 21), "mctrCreator", 11)
        Me.mctrCreatedFrom = CreateDateBox(New System.Drawing.Point(72, 45), New System.Drawing.Size(81, 20), "mctrCreatedFrom", 5)
        Me.mctrCreatedUntil = CreateDateBox(New System.Drawing.Point(72, 72), New System.Drawing.Size(81, 20), "mctrCreatedUntil", 6)
        Me.SuspendLayout()
        '
        'Label19
        '
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(47, 75), New System.Drawing.Size(23, 13), "Label19", "bis:", System.Drawing.ContentAlignment.TopRight))
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(6, 48), New System.Drawing.Size(39, 13), "Label20", "Erfasst von:", System.Drawing.ContentAlignment.TopLeft))
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(6, 22), New System.Drawing.Size(48, 13), "Label21", "Erfasser:", System.Drawing.ContentAlignment.TopLeft))
        '
        'ucStapelBuchungFilterCreated
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrCreator, Me.mctrCreatedFrom, Me.mctrCreatedUntil})
        Me.ResumeLayout(False)

    End Sub

End Class
