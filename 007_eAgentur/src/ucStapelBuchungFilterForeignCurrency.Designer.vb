Partial Class ucStapelBuchungFilterForeignCurrency
    Inherits ucStapelBuchungFilter

    Friend WithEvents mcboForeignCurrency As ucCustomFormComboBox
    Friend WithEvents mcboExchangeRateSource As ucCustomFormComboBox
    Friend WithEvents mtxtForeignTrade As ucCustomFormDateField

    Private Sub InitializeComponent()

        Me.mcboForeignCurrency = New eAgentur.ucCustomFormComboBox
        Me.mcboExchangeRateSource = New eAgentur.ucCustomFormComboBox
        Me.mtxtForeignTrade = CreateDateBox(New Point(110, 72), New Size(81, 20), "mtxtForeignTrade", 24)
        Me.SuspendLayout()
        '
        'mcboForeignCurrency
        '
        Me.mcboForeignCurrency.FormattingEnabled = True
        Me.mcboForeignCurrency.Location = New System.Drawing.Point(110, 19)
        Me.mcboForeignCurrency.Name = "mcboForeignCurrency"
        Me.mcboForeignCurrency.Size = New System.Drawing.Size(81, 20)
        Me.mcboForeignCurrency.TabIndex = 25
        Me.mcboForeignCurrency.UnselectEnabled = True
        Me.mcboForeignCurrency.ShowAllColumnsInTextbox = True
        '
        'mcboExchangeRateSource
        '
        Me.mcboExchangeRateSource.FormattingEnabled = True
        Me.mcboExchangeRateSource.Location = New System.Drawing.Point(110, 45)
        Me.mcboExchangeRateSource.Name = "mcboExchangeRateSource"
        Me.mcboExchangeRateSource.Size = New System.Drawing.Size(81, 20)
        Me.mcboExchangeRateSource.TabIndex = 26
        Me.mcboExchangeRateSource.UnselectEnabled = True
        Me.mcboExchangeRateSource.Tag = "lookup,ExchangeRateSource"
        '
        'Labels
        '
        Me.Controls.Add(Me.CreateLabel(New Point(3, 22), New Size(39, 13), "Label44", "Fremdwährung:", ContentAlignment.TopLeft))
        Me.Controls.Add(Me.CreateLabel(New Point(3, 48), New Size(39, 13), "Label45", "Wechselkurs:", ContentAlignment.TopLeft))
        Me.Controls.Add(Me.CreateLabel(New Point(3, 75), New Size(39, 13), "Label46", "Umrechnungs Dat.:", ContentAlignment.TopLeft))
        '
        'Controls
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.mcboForeignCurrency, Me.mcboExchangeRateSource, Me.mtxtForeignTrade})
        Me.ResumeLayout(False)

    End Sub

End Class
