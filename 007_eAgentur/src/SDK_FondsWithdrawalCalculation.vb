' SDK Entnahmeberechnung
Public Class SDK_FondsWithdrawalCalculation
	Inherits mdBaseScripts.BaseFondsWithdrawalCalculation

	''' <summary>
	''' Account number used both as the balance source and as the TransactionType of every booking
	''' written here; the constructor sets it to 3501.
	''' </summary>
	Private nKonto As Integer

	Sub New()
		nKonto = 3501
	End Sub

	Public Overrides Sub FondsWithdrawalCalculation()
		vb.Trace("  >Entnahmeberechung")

		' Das Datum normalisieren
		Dim dtStichtag As Date = vb.ShiftDate(Me.oStichtag.Value, 0)
		' Status is the first character of the contract status as an integer; it is only traced
		' and not used in the calculation.
		Dim nStatus As Integer = vb.ToInt(Left(Me.oVertrag.Status, 1))

		vb.Trace("   VertragsNr:      " & Me.oVertrag.VertragsNr)
		vb.Trace("   Status:          " & nStatus)
		vb.Trace("   Stichtag:        " & dtStichtag)
		vb.Trace("   Text:            " & CStr(Me.oText.Value))

		' Zinsen kalkulieren
		Dim dbWithdrawal As Decimal = -Me.oVertrag.GetBalance(nKonto, dtStichtag, Nothing)

		' Die Umsatzsteuerregelung berücksichtigen
		Select Case vb.Trim(Me.oVertrag.GetCustomer.Address.Land)
			Case "AT"
				' The tax is 25% of the negated balance, rounded to 2 decimals; e.g. a balance of
				' -1000.00 gives 1000.00, tax 250.00 and a net payout of 750.00 in the final
				' booking.
				Dim nQuellensteuer As Decimal = vb.RoundKfmDec(0.25 * dbWithdrawal, 2)
				dbWithdrawal -= nQuellensteuer

				' KEST als eigene Buchung
				With Me.oFondsBuchungen.add_Special()
					' The country tax bookings differ only in text, rate and contra account (4000,
					' 4001, 4002).
					.VertragsNr = Me.oVertrag.VertragsNr
					.TransactionType = nKonto
					' The text ends in the shifted date's month, zero-padded to two digits (3
					' becomes 03), then a slash and the year.
					.TransactionText = "KeSt AT " & clStrUtil.FixedLen(Month(dtStichtag), "0", 2, clStrUtil.enAlignment.enAlignRight, True) & "/" & Year(dtStichtag)
					.TransactionValue = nQuellensteuer
					' The date keeps the raw Stichtag value, while the texts use the shifted date.
					.TransactionDate = Me.oStichtag.Value
					.TransactionFonds = Me.oVertrag.ProduktName
					.TransactionContraAccount = 4000
				End With


			Case "DE"
				' DE and CH both withhold 20% instead of 25%.
				Dim nQuellensteuer As Decimal = vb.RoundKfmDec(0.2 * dbWithdrawal, 2)
				dbWithdrawal -= nQuellensteuer

				' Quellensteuer als eigene Buchung
				With Me.oFondsBuchungen.add_Special()
					.VertragsNr = Me.oVertrag.VertragsNr
					.TransactionType = nKonto
					.TransactionText = "Quellensteuer DE " & clStrUtil.FixedLen(Month(dtStichtag), "0", 2, clStrUtil.enAlignment.enAlignRight, True) & "/" & Year(dtStichtag)
					.TransactionValue = nQuellensteuer
					.TransactionDate = Me.oStichtag.Value
					.TransactionFonds = Me.oVertrag.ProduktName
					.TransactionContraAccount = 4001
				End With


			Case "CH"
				Dim nQuellensteuer As Decimal = vb.RoundKfmDec(0.2 * dbWithdrawal, 2)
				dbWithdrawal -= nQuellensteuer

				' Quellensteuer als eigene Buchung
				With Me.oFondsBuchungen.add_Special()
					.VertragsNr = Me.oVertrag.VertragsNr
					.TransactionType = nKonto
					.TransactionText = "Quellensteuer EU Ausland " & clStrUtil.FixedLen(Month(dtStichtag), "0", 2, clStrUtil.enAlignment.enAlignRight, True) & "/" & Year(dtStichtag)
					.TransactionValue = nQuellensteuer
					.TransactionDate = Me.oStichtag.Value
					.TransactionFonds = Me.oVertrag.ProduktName
					.TransactionContraAccount = 4002
				End With

			' An empty country code only shows a warning; any code other than AT, DE, CH or empty
			' matches no case, so no tax is withheld and the full amount is booked.
			Case ""
				MsgBox(_TF("Der Kunde von Vertrag {1} hat kein eingetragenes Länderkennzeichen!", Me.oVertrag.VertragsNr))
		End Select

		' Buchungsposition schreiben
		With Me.oFondsBuchungen.add_Special()
			' This net payout booking is written in every case, after any tax booking.
			.VertragsNr = Me.oVertrag.VertragsNr
			.TransactionType = nKonto
			.TransactionText = "Zinsauszahlung " & clStrUtil.FixedLen(Month(dtStichtag), "0", 2, clStrUtil.enAlignment.enAlignRight, True) & "/" & Year(dtStichtag)
			.TransactionValue = dbWithdrawal
			.TransactionDate = Me.oStichtag.Value
			.TransactionFonds = Me.oVertrag.ProduktName
			.TransactionContraAccount = 1800
		End With
	End Sub

End Class
