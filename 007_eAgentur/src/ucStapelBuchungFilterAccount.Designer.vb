Partial Class ucStapelBuchungFilterAccount
    Inherits ucStapelBuchungFilter

    Friend WithEvents mtxtAccountRange As ucCustomFormTextBox
    Friend WithEvents mtxtContraAccountRange As ucCustomFormTextBox
    Friend WithEvents mtxtVatRange As ucCustomFormTextBox
    Friend WithEvents mctrSwapAccounts As MimevelControlsButton

    Private Sub InitializeComponent()
        Me.mctrSwapAccounts = New MimevelControlsButton()
        Me.mtxtAccountRange = CreateTextBox(New System.Drawing.Point(72, 19), New System.Drawing.Size(81, 20), "mtxtAccountRange", 12)
        Me.mtxtContraAccountRange = CreateTextBox(New System.Drawing.Point(72, 45), New System.Drawing.Size(81, 20), "mtxtContraAccountRange", 13)
        Me.mtxtVatRange = CreateTextBox(New System.Drawing.Point(72, 71), New System.Drawing.Size(81, 20), "mtxtVatRange", 14)
        Me.SuspendLayout()
        '
        'mctrSwapAccounts
        '
        Me.mctrSwapAccounts.Location = New System.Drawing.Point(51, 18)
        Me.mctrSwapAccounts.Name = "ctrSwapAccounts"
        Me.mctrSwapAccounts.Size = New System.Drawing.Size(19, 48)
        Me.mctrSwapAccounts.Image = mdGlobals.IconStore.GetImage("vorwaerts,16", 16, clIconStore.enIconState.NormalIcon)
        '
        'Label38
        '
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(6, 22), New System.Drawing.Size(44, 13), "Label38", "Konto:", System.Drawing.ContentAlignment.TopLeft))
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(6, 48), New System.Drawing.Size(44, 13), "Label39", "Gg.-Kto:", System.Drawing.ContentAlignment.TopLeft))
        Me.Controls.Add(CreateLabel(New System.Drawing.Point(6, 74), New System.Drawing.Size(42, 13), "Label40", "USt-Kz.:", System.Drawing.ContentAlignment.TopLeft))
        '
        'ucStapelBuchungFilterAccount
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mctrSwapAccounts, Me.mtxtAccountRange, Me.mtxtContraAccountRange, Me.mtxtVatRange})
        Me.ResumeLayout(False)

    End Sub

End Class
