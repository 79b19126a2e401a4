Partial Class ucStapelBuchungFilterTransaction
    Inherits ucStapelBuchungFilter

    Friend WithEvents mctrTransaction As ucCustomFormTextBox
    Friend WithEvents mctrChooseTransaction As MimevelControlsButton

    Private Sub InitializeComponent()
        Me.mctrTransaction = CreateTextBox(New System.Drawing.Point(72, 19), New System.Drawing.Size(81, 20), "mctrTransaction", 0)
        Me.mctrChooseTransaction = New MimevelControlsButton()
        Me.SuspendLayout()
        '
        'mctrChooseTransaction
        '
        Me.mctrChooseTransaction.Enabled = False
        Me.mctrChooseTransaction.Location = New System.Drawing.Point(6, 18)
        Me.mctrChooseTransaction.Name = "mctrChooseTransaction"
        Me.mctrChooseTransaction.Size = New System.Drawing.Size(57, 22)
        Me.mctrChooseTransaction.TabIndex = 11
        Me.mctrChooseTransaction.Text = "Trans."
        Me.mctrChooseTransaction.UseVisualStyleBackColor = True
        '
        'ucStapelBuchungFilterTransaction
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrTransaction, Me.mctrChooseTransaction})
        Me.ResumeLayout(False)

    End Sub

End Class
