' SDK Provisionsberechung Bruttoauszahlung
Public Class SDK_ProvTreeCalculation
	Inherits mdBaseScripts.BaseProvCalculation

	Public Overrides Sub ProvTreeCalculation()
		' Each provision in the tree is processed on its own as a source.
		For Each oSourceProv As clProvision In Me.oProvTree.Tree.Values
			Me.CalcProv(oSourceProv)
		Next
	End Sub

	''' <summary>
	''' For each matching booking of the source carer, walks up the structure chain and pays out the
	''' percentage not yet assigned.
	''' </summary>
	Private Sub CalcProv(ByVal oSourceProv As clProvision)
		Dim arrBuchungen As Object(,)
		Dim strID As String
		Dim rBeSumme As Double
		Dim rSumme As Double

		Dim nTyp As Integer = 2

		' Die betroffenen Provisionen ziehen
		arrBuchungen = vb.GetListFromQuery("select bb_id, bb_buchungssumme from agentur_bb_betreuerbuchungen " &
										   "where bb_benr='" & Replace(oSourceProv.BetreuerNr, "'", "''") & "' " &
										   "and bb_currency ='BEST' " &
										   "and bb_buchungsschluessel ='8000' " &
										   "and bb_buchungsdatum <='" & vb.Format(Me.oStichtag.Value, "dd.MM.yyyy") & "'")

		' Rows are this carer's bookings with currency BEST and key 8000, dated up to the due
		' date; column 0 is the ID and column 1 the sum.
		If Not arrBuchungen Is Nothing Then
			For nRow As Integer = LBound(arrBuchungen, 1) To UBound(arrBuchungen, 1)
				'====================
				rBeSumme = MakeDouble(arrBuchungen(nRow, 1), Nothing)
				strID = vb.Trim(arrBuchungen(nRow, 0))
				' Resetting per booking means each booking hands out at most 100 percent.
				rSumme = 0.0

				Dim oProv As clProvision = oSourceProv
				Do
					Dim oSourceCarer As New clCarer(vb.GetDataBlock(), oProv.BetreuerNr)
					Dim oTargetCarer As New clCarer(vb.GetDataBlock(), oProv.StrukturBetreuerNr)

					' Erkennung ob Quelle und Vertrag eine Struktur
					If MakeInt(oSourceCarer.Status) > MakeInt(oTargetCarer.Status) Then
						' The first qualifying carer in the chain gets 100 - 0 = 100; every later
						' one gets 100 - 100 = 0.
						Dim rProzent As Double = 100.0 - rSumme
						If rProzent < 0.0 Then rProzent = 0.0

						' Die Prozentsumme hochzählen
						rSumme += rProzent

						Me.PayOut(oProv, oSourceProv, rProzent, strID, nTyp)
					End If
					' Moves to the structure carer's provision; the loop ends after processing a
					' provision that names itself as its own structure carer.
					oProv = Me.oProvTree(oProv.StrukturBetreuerNr)

				Loop Until oProv.BetreuerNr = oProv.StrukturBetreuerNr
			Next
		End If

	End Sub

	''' <summary>
	''' Books the passed amount minus what vb.DOM sums as already paid for this booking ID,
	''' structure carer, source carer, type and currency €.
	''' </summary>
	Private Sub PayOut(ByVal oProv As clProvision, ByVal oSource As clProvision, ByVal Auszahlung As Double, ByVal strID As String, ByVal nTyp As Integer)
		Dim rGezahlt As Double
		Dim rDifferenz As Double

		' Prüfen was schon gezahlt wurde
		rGezahlt = MakeDouble(vb.DOM("34800", enDOMFunction.DOMSum, "34660," & strID &
									 "&34650," & oProv.StrukturBetreuerNr &
									 "&34802," & oSource.BetreuerNr &
									 "&34009," & nTyp.ToString & " " &
									 "&34005,€", 0, True, Nothing), Nothing)

		' Wir rechnen positiv
		rDifferenz = Auszahlung - rGezahlt

		' The threshold applies to the requested amount, so a zero share writes no booking.
		If Math.Abs(Auszahlung) >= 0.01 Then
			vb.Trace("gezahlt", rGezahlt.ToString)
			vb.Trace("auszahlung", Auszahlung.ToString)

			' Wir rechnen positiv
			Dim oBuchung As clProvTransaction = Me.oBuchungen.add_Special()

			oBuchung.TransOwner = oProv.Owner ' Der Owner ist die Provision
			oBuchung.QuellBetreuerNr = oSource.BetreuerNr
			oBuchung.BetreuerNr = oProv.BetreuerNr
			oBuchung.ProvisionsID = oProv.lID
			oBuchung.ProvRate = oProv.lID31
			oBuchung.PayUnit = "€"
			oBuchung.ZahlFirma = oProv.ZahlFirma
			' E.g. 100 requested with 60 already paid books 40.
			oBuchung.PayValue = rDifferenz ' Wird nicht stckiert mehr, aber nachberechnet bis sich die Differenzen auflösen
			oBuchung.PayType = nTyp
			oBuchung.AccordingTransaction = strID

		End If
	End Sub


	''' <summary>
	''' Empty override: this class does its work only in ProvTreeCalculation.
	''' </summary>
	Public Overrides Sub PreCalculation()
	End Sub

	Public Overrides Sub ProvCalculation()


	End Sub


End Class
