' SDK Provisionsberechung Bruttoauszahlung
Public Class SDK_ProvCalculation_CashInCashOut
	Inherits mdBaseScripts.BaseProvCalculation

	''' <summary>
	''' Field ID read from each transaction as a date. While that date is on or after the cutoff
	''' date, transactions that were already paid are recalculated.
	''' </summary>
	Const strFIDKorrekturBis As String = "60052" ' Korrektur bis

	''' <summary>
	''' Turns cumulative CalcValues into increments in list order. Each PayValue is the
	''' CalcValue minus all earlier PayValues, floored at zero. For example, 3, 5, 4 gives 3, 2,
	''' 0, so the total never exceeds the highest CalcValue.
	''' </summary>
	Public Overrides Sub PreCalculation()
		Dim rSumme As Double
		vb.Trace("Begin PreCalculation")
		' Beschneiden auf Vertragsnehmerdatum
		Me.oShaper.ReduceToValidDate(Me.oProvisionListe, Me.oVertrag.DateSigned)

		' ================================================================================================
		' Der Rest ist immer gleich !
		' Ausnahme nur wenn auf einem Teilbetrag kalkuliert wird !
		' ================================================================================================
		' Werte übertragen
		rSumme = 0.0

		For Each oProv As clProvision In Me.oProvisionListe.List
			' Eingestellt wird der Wert, der dann abgerechnet wird
			oProv.PayValue = Max(New Double() {0, oProv.CalcValue - rSumme})

			' Die Einheit kommt 1:1 aus der Kalkulation
			oProv.PayUnit = oProv.CalcUnit

			' Storno
			oProv.StornoValue = 0
			' Cancellation is reset on every run, so nothing from an earlier run carries over.
			oProv.StornoUnit = "%"

			' Solange er immer setzen, denn er kann sich geändert haben, wenn sich der Vertrag ändert !
			oProv.VertragsNr = Me.oVertrag.VertragsNr

			' Every provision in the list is released for booking.
			oProv.Go = True
			oProv.OK = True

			' Die bereits auszuzahlende Provision hochzählen
			' BUT: Wenn Storno immer wieder über Null gekapped wird sorgt es trotzdem dafür das die Werte (gezahlt) Rückläufig sind
			rSumme = rSumme + oProv.PayValue
		Next

		vb.Trace("PreCalculation finished")
	End Sub


	Public Overrides Sub ProvCalculation()
		Dim oTransaktionsliste As clMyCollection(Of clFondsTransaction)
		Dim rSollprov As Double, rAuszahlung As Double, rBereitsAbgerechnet As Double
		Dim nTransType As Integer, nPayType As Integer
		Dim dtStichtag As Date, strMainType As String

		vb.Trace("-- Begin ProvCalculation für Vertrag", Me.oVertrag.VertragsNr)

		' An empty provision list produces no bookings.
		If Me.oProvisionListe.Count <> 0 Then
			' Stichtag festlegen
			dtStichtag = vb.ShiftDate(Me.oStichtag.Value, 0)

			' Begin
			strMainType = Me.oProvisionListe(0).ProvType

			' Debug-Information
			vb.Trace("-- Begin ProvCalculation Typ: " & Me.oProvisionListe(0).ProvType)

			'Buchungskonto und Provisionsart bestimmen
			nTransType = -1
			nPayType = -1

			' Only the first provision's type decides the account and pay type used for all
			' provisions. For an unknown type, the code shows the message and continues with
			' -1 for both.
			Select Case strMainType
				Case "AP"
					nTransType = 1000
					nPayType = 0
				Case "BP"
					nTransType = 1100
					nPayType = 10 ' Provision einsperren auf Laufzeit
				Case "SG" ' Strukturgeldprovision
					nTransType = 1200
					nPayType = 20
				Case Else
					MsgBox(_TF("Der Provisionstyp {0} wird derzeit nicht unterstützt!", strMainType))
			End Select

			' Die Buchungen sortiert nach dem VK holen macht Performance, erleichtert die Arbeit des Programms
			' Aber Vorsicht die Sortierreihenfolge ist wichtig, wenn zum selben Tag mehrere Buchungen vorliegen!!!
			oTransaktionsliste = CType(Me.oVertrag.GetTransactions(nTransType, dtStichtag, Nothing, Nothing, clContract.enBalanceModus.enAlle).GetBaseCollection(), clMyCollection(Of clFondsTransaction))

			' Kalkulation Provisionen (sind ja pro Betreuer auf Blöcke eingebrochgen)
			For Each oProv As clProvision In Me.oProvisionListe.List

				' Debug-Information
				vb.Trace(" Start " & oProv.BetreuerNr)

				' Die Provision wird wiederholt auf diesem Konto gebucht
				For Each oTrans As clFondsTransaction In oTransaktionsliste.List
					' Die Bemessungsgrundlage des aktuellen Kontos : BWS
					' -------------------------------------------------
					Dim rProzent As Double
					rProzent = vb.ToDouble(oTrans.TransactionProvision)

					' PayValue is a percentage of the transaction's TransactionProvision. For
					' example, 3 on 2000 gives 60.
					rSollprov = oProv.PayValue * 0.01 * rProzent

					' Achtung "Bug im System": Hintergrund: Seit März 2020 bzw. dem Update von XA auf XA 2020 sind die Provisionen
					' bis einschließlich Februar zurückgesetzt. Des wegen hat die Rückinterpolation diese Beträge wieder online aufgebaut.
					' Problem: Diese Beträge "sollen" erst im April 2020 in den April-Prozess einfließen. Somit wurden sie doppelt abgerechnet.
					' Der Bug wurde im System und in der Buchhlatung behoben. In der Rückinterpolation wurde das Datum "Korrekturbis" definiert.
					' Bis zu diesem Datum werden die Beträge aus dem Februar ignortiert. Der Übertrags wird direkt ausbezahlt. (Gerade Neuanlagen).
					' Änderung: Grildlage war ein Vertrag, bei dem alles aus Februar 2020 ignortiert wurde und nicht direkt ausbezahlt(ein Betreuermodell).
					' ----------------

					rBereitsAbgerechnet = oProv.PayedValue(nPayType, oTrans.TransactionID)
					' Books only when nothing has been paid yet for this pay type and
					' transaction, or when the correction date is still current. Otherwise
					' paid transactions are left as they are.
					If rBereitsAbgerechnet = 0 OrElse vb.ShiftDate(oTrans.GetField(strFIDKorrekturBis), 0) >= dtStichtag Then
						' Only the difference to what was already paid is booked, so a rerun
						' adds just the change. For example, a target of 60 with 45 paid books
						' 15.
						rAuszahlung = rSollprov - rBereitsAbgerechnet

						' Info in den Abrechnungsrahmencode
						vb.Trace("  Eingang: " & oTrans.TransactionID.ToString & " BWS: " & oTrans.TransactionValue.ToString("n") & " Prov: " & rProzent.ToString("n"))
						vb.Trace("   SollProv:   " & rSollprov.ToString("n") & " = " & rProzent.ToString("n") & " * " & oProv.PayValue.ToString("n") & "%")
						vb.Trace("   Auszahlung: " & rAuszahlung.ToString("n") & " = " & rSollprov.ToString("n") & " - " & rBereitsAbgerechnet.ToString("n") & "%")

						' A zero difference writes no booking.
						If rAuszahlung <> 0 Then
							' Provisionsbuchung anlegen
							' -------------------------
							With Me.oBuchungen.add_Special()
								' Zuerst wird die Nummer des A gesetzt!
								.TransOwner = oProv.Owner
								.VertragsNr = oProv.VertragsNr
								.BetreuerNr = oProv.BetreuerNr
								.ProvisionsID = oProv.lID
								.ProvRate = oProv.lID31
								.ZahlFirma = oProv.ZahlFirma
								.PayValue = rAuszahlung
								.PayUnit = "€"
								.PayType = nPayType

								.CalcValue = oProv.PayValue
								.CalcUnit = "%"

								' Die Transaktion, die die Grunlage war
								.AccordingTransaction = oTrans.TransactionID
							End With

						End If

					End If

				Next

			Next

		End If
	End Sub


	''' <summary>
	''' No structure distribution for this calculation.
	''' </summary>
	Public Overrides Sub ProvTreeCalculation()
	End Sub
End Class
