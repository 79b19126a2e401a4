Partial Class ucStapelBuchungFilterAccountType
    Inherits ucStapelBuchungFilter

    Friend WithEvents mctrIntern As ucCustomFormRadioButton
    Friend WithEvents mctrExtern As ucCustomFormRadioButton

    Private Sub InitializeComponent()

        Me.mctrIntern = CreateRadioButton(New Point(6, 20), New Size(126, 17), "mctrIntern", "nicht extern", True, 0)
        Me.mctrExtern = CreateRadioButton(New Point(6, 46), New Size(120, 17), "mctrExtern", "extern", False, 0)
        Me.SuspendLayout()
        '
        'Controls
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrIntern, Me.mctrExtern})
        Me.ResumeLayout(False)

    End Sub

End Class
