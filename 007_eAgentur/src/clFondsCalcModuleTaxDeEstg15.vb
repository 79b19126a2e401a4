''' <summary>
''' Splits a period's result for one contract or one participation into a recognized part (ANERG)
''' and a loss carryforward change (VV), following the EStG §15a or §15b option, and books both.
''' FondsCalculation reads its options from SpecialParams. QueryData and QueryDataVV then load the
''' value sums into the public fields, Calc derives the results from those fields, and AddValue
''' writes them back. With heritage handling, a transfer list cached in the SpecialParams dictionary
''' under SyncLock links predecessor and successor contracts. A successor is deferred until its
''' predecessor has split its carryforward among its successors and removed its transfers from that
''' list. UnitTest replays yearly result series through Calc and traces any mismatch with the
''' expected figures.
''' </summary>
Public Class clFondsCalcModuleTaxDeEstg15
	Inherits mdBaseScripts.BaseFondsCalculationModule

	Public Sub New(dictSpecialParams As Dictionary(Of String, Object))
		' The dictionary itself is kept, not a copy, so every module built on it shares the
		' "Uebertragungen" list that FondsCalculation caches there.
		Me.SpecialParams = dictSpecialParams
	End Sub

	Public Overrides Function CheckRun(oDataBlock As clDataBlock, oParams As clFondsCalcItem) As List(Of String)
		' All problems are collected rather than stopping at the first one; an empty list lets the
		' run proceed.
		Dim errors As New List(Of String)
		If oParams.Methode <> mdFondsCalc.enGewinnCalcMode.enCode Then errors.Add(_T("Die Bewertungsmethode muss auf ""individuelle Berechnung per Modul"" gestellt sein."))

		' Heritage handling is accepted only together with Option15b.
		If Not GetSpecialParamBool("Option15b") AndAlso GetSpecialParamBool("OptionErbfallbehandlung") Then errors.Add(_T("Die Methode EStG §15a kann nicht zusammen mit der Erbfallbehandlung genutzt werden."))
		If GetSpecialParamBool("OptionErbfallbehandlung") AndAlso String.IsNullOrEmpty(GetSpecialParamText("WertArtVVUebertrag")) Then errors.Add(_T("Bei der Erbfallbehandlung muss eine WertArt für den VV-Übertrag angegeben werden."))
		Return errors
	End Function

	Public Overrides Function CustomFormName() As String
		Return "BerechnungModul_TaxDeEstg15"
	End Function

	''' <summary>
	''' Working state: QueryData/QueryDataVV fill the sums, Calc fills ANERG and VV, and TestRoutine
	''' sets the fields directly.
	''' </summary>
	Public KKSUM As Decimal
	Public ERG As Decimal
	Public VVSUM As Decimal
	Public VVSUM10 As Decimal
	Public VV As Decimal
	Public ANERG As Decimal

	''' <summary>
	''' Results of Calc: KKSUM_NEW = KKSUM + ANERG and VVSUM_NEW = VVSUM + VV.
	''' </summary>
	Public KKSUM_NEW As Decimal
	Public VVSUM_NEW As Decimal
	Public Estg15b As Boolean
	Public HandleHeritage As Boolean
	Public WA_ERG As String
	Public WA_KK As String
	Public WA_VV As String
	Public WA_VVStand As String
	Public WA_VVUebertrag As String
	Public TX_VV As String
	Public TX_VVStand As String
	Public TX_VVUebertrag As String


	Public Overrides Sub FondsCalculation()
		Estg15b = GetSpecialParamBool("Option15b")
		HandleHeritage = GetSpecialParamBool("OptionErbfallbehandlung")
		WA_VV = GetSpecialParamText("WertArtVV")
		WA_VVStand = GetSpecialParamText("WertArtVVStand")
		WA_VVUebertrag = GetSpecialParamText("WertArtVVUebertrag")
		WA_KK = GetSpecialParamText("WertArtenKK")
		WA_ERG = GetSpecialParamText("WertArtenERG")
		TX_VV = GetSpecialParamText("TextVV")
		TX_VVStand = GetSpecialParamText("TextVVStand")
		TX_VVUebertrag = GetSpecialParamText("TextVVUebertrag")

		Dim lstQuellUebertragungen As IEnumerable(Of clUebertragung) = Nothing
		' Heritage handling must settle pending transfers before any sums are read, because the
		' successor's VVSUM includes transfer bookings made by its predecessor.
		If (HandleHeritage) Then

			' The lock makes the check and the fill one step, so the list is built only once per
			' dictionary even when runs on it overlap.
			SyncLock (Me.SpecialParams)
				If (Not Me.SpecialParams.ContainsKey("Uebertragungen")) Then
					' The list covers every contract in BewertungsCacheVT and keeps transfers
					' whose VertragsUebergang lies within Startdatum..Enddatum (both ends
					' inclusive) and whose type is a non-paid transfer type.
					Me.SpecialParams("Uebertragungen") = clUebertragung.GetUebertragungen(Me.DataBlock, Me.oParams.BewertungsCacheVT.Values.Select(Function(v) v.Contract.Identifier), True, True).Where(Function(u) u.VertragsUebergang >= oParams.Startdatum.Value AndAlso u.VertragsUebergang <= oParams.Enddatum.Value AndAlso u.Typ.IsAnyOf(clUebertragung.GetTransferTypes(DataBlock, clUebertragung.enTransferPayType.enNonPayed).ToArray())).ToList()
				End If
			End SyncLock

			Dim Vertraege As IEnumerable(Of clContract)

			' In contract mode only this contract counts; in participation mode every cached
			' contract with this BetNr counts.
			If oVertrag IsNot Nothing Then
				Vertraege = {oVertrag}
			Else
				Vertraege = (From v As clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue In oParams.BewertungsCacheVT.Values Where v.BeteiligungsNr = oBeteiligung.BetNr Select v.Contract)
			End If
			Dim vertragsNummern = Vertraege.Select(Function(s) s.VertragsNr).ToArray()
			lstQuellUebertragungen = GetUebertragungenQuell(vertragsNummern)
			Dim lstZielUebertragungen As List(Of clUebertragung) = GetUebertragungenZiel(vertragsNummern)
			' A transfer into these contracts that is still in the shared list means its
			' predecessor has not finished, because predecessors remove their transfers once they
			' have booked them. If the predecessor is outside this calculation it can never
			' finish, so the run fails; otherwise it is retried later.
			If (lstZielUebertragungen.Count > 0) Then
				Dim nextUebertragung As clUebertragung = lstZielUebertragungen(0)
				If (Not oParams.BewertungsCacheVT.ContainsKey(nextUebertragung.QuellVertragsNr)) Then
					Throw New mimevel.common.Exceptions.MimevelException(_TF("Der Vorgängervertrag {0} ist für die Berechnung des Nachfolgers {1} innerhalb der Berechnung notwendig, wenn die Übertragung innerhalb des Berechnungszeitraumes geschehen ist.", nextUebertragung.QuellVertragsNr, nextUebertragung.ZielVertragsNr))
				Else
					Throw New MassActionProcessLaterException()
				End If
			End If
		End If


		' Both queries must run before the checks and Calc, which read the fields they fill.
		QueryData(WA_KK, WA_ERG)
		QueryDataVV(WA_VV, WA_VVUebertrag)

		'The total sum of VVs in the past 10 years must not be positive
		If VVSUM10 > 0 Then
			VVSUM10 = 0
		End If

		If (VVSUM > 0) Then
			'The sum of all VV must not be positive.
			Throw New mimevel.common.Exceptions.MimevelException(_TF("Die Summe aller Verlustvorträge darf nicht positiv werden.") & vbNewLine & mdTypes.MakeText(oVertrag?.VertragsNr) & "/" & mdTypes.MakeText(oBeteiligung?.BetNr))
		End If

		Calc()

		AddValue(oParams.WertArt, ANERG, oParams.Name & " " & oParams.Run.Period, ERG, oParams.WertArtZusatz, oParams.Anlass, Nothing, Nothing)
		AddValue(WA_VV, VV, TX_VV & " " & oParams.Run.Period, ERG, oParams.WertArtZusatz, oParams.Anlass, Nothing, Nothing)

		' With outgoing transfers, the carryforward leaves this contract: its stand is booked as 0
		' and VVSUM_NEW is distributed to the successors.
		If (HandleHeritage AndAlso lstQuellUebertragungen.Any()) Then
			If IsNotEmpty(WA_VVStand) Then AddValue(WA_VVStand, 0, TX_VVStand & " " & oParams.Run.Period, ERG, oParams.WertArtZusatz, oParams.Anlass, Nothing, Nothing)


			' Every outgoing transfer needs a target contract; all offending transfers are listed
			' in one message.
			If lstQuellUebertragungen.Where(Function(oUebertragung) IsEmpty(oUebertragung.ZielVertragsNr)).Any Then
				Dim vertragsnrn As String = ""
				For Each v As clUebertragung In lstQuellUebertragungen.Where(Function(oUebertragung) IsEmpty(oUebertragung.ZielVertragsNr))
					vertragsnrn = vertragsnrn & _TF("QuellVertrag: {0}, Zielkunde {1} (Übertragungsdatensatz: {2})", v.QuellVertragsNr, v.ZielMgNr, v.Key) & vbNewLine
				Next
				Throw New mimevel.common.Exceptions.MimevelException(_TF("Es sind Verträge mit Übertragungen zur Berechnung hinzugefügt worden, die keinen Nachfolger haben:") & vbNewLine & vertragsnrn)
			End If

			' Each successor is looked up in BewertungsCacheVT by its target contract number.
			Dim Nachfolger = lstQuellUebertragungen.Select(Function(v) oParams.BewertungsCacheVT(v.ZielVertragsNr).Contract)

			' The successors' summed Verssumme and VVSUM_NEW go into the split; the result is read
			' per successor by VertragsNr.
			Dim shares As Dictionary(Of String, Decimal) = clUebertragung.GetShareOfValue(Nachfolger.Sum(Function(v) v.Verssumme), Nachfolger.ToArray(), VVSUM_NEW)
			For Each oNachfolger As clContract In Nachfolger
				Dim oAbtretung As clUebertragung = lstQuellUebertragungen.Where(Function(oUebertragung As clUebertragung) oUebertragung.ZielVertragsNr = oNachfolger.VertragsNr).FirstOrDefault

				Dim rate As Decimal = shares(oNachfolger.VertragsNr)

				' Each successor gets a pair of bookings: -rate for the source and +rate for the
				' successor, so the transfers cancel across the two contracts.
				Dim vRemove As clFondsValue = AddValue(WA_VVUebertrag, Decimal.Negate(rate), TX_VVUebertrag & " " & oParams.Run.Period & " an " & oNachfolger.VertragsNr, ERG, oParams.WertArtZusatz, oParams.Anlass, Nothing, Nothing)
				Dim vAdd As clFondsValue = AddValue(WA_VVUebertrag, rate, TX_VVUebertrag & " " & oParams.Run.Period & " von " & oAbtretung.QuellVertragsNr, ERG, oParams.WertArtZusatz, oParams.Anlass, Nothing, Nothing)


				' The removal is moved to the source contract and the addition to the successor,
				' so the successor's QueryDataVV finds it in oParams.Werte by VertragsNr or by
				' BeteiligungsNr (set to the KundenNr).
				If oVertrag IsNot Nothing Then
					vRemove.VertragsNr = oAbtretung.QuellVertragsNr
					vAdd.BeteiligungsNr = oNachfolger.KundenNr
					vAdd.VertragsNr = oNachfolger.VertragsNr
				End If
				If oBeteiligung IsNot Nothing Then
					vRemove.VertragsNr = oAbtretung.QuellVertragsNr
					vAdd.BeteiligungsNr = oNachfolger.KundenNr
					vAdd.VertragsNr = oNachfolger.VertragsNr
				End If
			Next

			' The processed transfers are removed from the shared list so that successors no
			' longer see a pending transfer and stop deferring.
			VVSUM_NEW = 0
			SyncLock (Me.SpecialParams)
				Dim lstUebertragungen As List(Of clUebertragung) = CType(Me.SpecialParams("Uebertragungen"), List(Of clUebertragung))

				For Each oUebertrag As clUebertragung In lstQuellUebertragungen
					lstUebertragungen.Remove(oUebertrag)
				Next
			End SyncLock
		Else
			' Without outgoing transfers, the new carryforward stand stays on this contract.
			If IsNotEmpty(WA_VVStand) Then AddValue(WA_VVStand, VVSUM_NEW, TX_VVStand & " " & oParams.Run.Period, ERG, oParams.WertArtZusatz, oParams.Anlass, Nothing, Nothing)
		End If


	End Sub

	Private Function GetUebertragungenQuell(arrVertragsNr As String()) As List(Of clUebertragung)
		' Transfers whose source is one of the given contracts, taken from the shared list;
		' FondsCalculation must have cached it first.
		Return CType(Me.SpecialParams("Uebertragungen"), List(Of clUebertragung)).Where(Function(u) u.QuellVertragsNr.IsAnyOf(arrVertragsNr)).ToList()
	End Function

	Private Function GetUebertragungenZiel(arrVertragsNr As String()) As List(Of clUebertragung)
		' Transfers whose target is one of the given contracts; a non-empty result means a
		' predecessor is still pending.
		Return CType(Me.SpecialParams("Uebertragungen"), List(Of clUebertragung)).Where(Function(u) u.ZielVertragsNr.IsAnyOf(arrVertragsNr)).ToList()
	End Function


	''' <summary>
	''' Both sums cover the calculation period, with Enddatum and Startdatum passed in that order.
	''' If both oVertrag and oBeteiligung are set, the participation values win because they are
	''' read last.
	''' </summary>
	Sub QueryData(ByVal strWertArtenKK As String, strWertArtenERG As String)

		If oVertrag IsNot Nothing Then
			KKSUM = oVertrag.GetValueSum(strWertArtenKK, oParams.Enddatum.Value, oParams.Startdatum.Value, Nothing, Nothing)
			ERG = oVertrag.GetValueSum(strWertArtenERG, oParams.Enddatum.Value, oParams.Startdatum.Value, Nothing, Nothing)
		End If
		If oBeteiligung IsNot Nothing Then
			KKSUM = oBeteiligung.GetValueSum(strWertArtenKK, oParams.Enddatum.Value, oParams.Startdatum.Value, Nothing, Nothing)
			ERG = oBeteiligung.GetValueSum(strWertArtenERG, oParams.Enddatum.Value, oParams.Startdatum.Value, Nothing, Nothing)
		End If

	End Sub


	Sub QueryDataVV(ByVal strWertArtVV As String, strWertArtVVUebertrag As String)

		If oVertrag IsNot Nothing Then
			' The two value types are passed as one newline-separated list. The sum has no lower
			' date bound and ends the day before the period starts.
			VVSUM = oVertrag.GetValueSum(strWertArtVV & vbNewLine & strWertArtVVUebertrag, oParams.Startdatum.Value.AddDays(-1), Nothing, Nothing, Nothing)
			If (HandleHeritage) Then
				SyncLock (oParams.Ergebnis)
					' Contract mode adds only the first matching transfer value; participation
					' mode below sums every match.
					Dim oUebertragsWert As clFondsValue = oParams.Werte.FirstOrDefault(Function(w) w.VertragsNr = oVertrag.VertragsNr AndAlso w.WertArt = WA_VVUebertrag)
					If (oUebertragsWert IsNot Nothing) Then
						VVSUM += oUebertragsWert.BuchungsSumme
					End If
				End SyncLock
			End If
			' The ten-year window counts only WA_VV bookings, not transfers: for example, a start
			' of 1 Jan gives 1 Jan ten years earlier through 31 Dec of the previous year.
			VVSUM10 = oVertrag.GetValueSum(strWertArtVV, oParams.Startdatum.Value.AddDays(-1), oParams.Startdatum.Value.AddYears(-10), Nothing, Nothing)
		End If
		If oBeteiligung IsNot Nothing Then
			VVSUM = oBeteiligung.GetValueSum(strWertArtVV & vbNewLine & strWertArtVVUebertrag, oParams.Startdatum.Value.AddDays(-1), Nothing, Nothing, Nothing)
			If (HandleHeritage) Then
				SyncLock (oParams.Ergebnis)
					Dim oUebertragsWerte As List(Of clFondsValue) = oParams.Werte.FindAll(Function(w) w.BeteiligungsNr = oBeteiligung.BetNr AndAlso w.WertArt = WA_VVUebertrag)
					If (oUebertragsWerte IsNot Nothing AndAlso oUebertragsWerte.Count > 0) Then
						VVSUM += oUebertragsWerte.Sum(Function(w) w.BuchungsSumme)
					End If
				End SyncLock
			End If
			VVSUM10 = oBeteiligung.GetValueSum(strWertArtVV, oParams.Startdatum.Value.AddDays(-1), oParams.Startdatum.Value.AddYears(-10), Nothing, Nothing)
		End If

	End Sub


	''' <summary>
	''' Calc works only on the fields, with no data access, so TestRoutine can drive it directly.
	''' ANERG is not reset here: in the surplus branch it keeps its previous value when the sum is
	''' not positive.
	''' </summary>
	Private Sub Calc()

		' A loss is never recognized under Option15b. Otherwise, with Option15b off and KKSUM =
		' 10000 and ERG = -15000, the loss exceeds KKSUM, so ANERG = -10000, VV = -5000 and
		' KKSUM_NEW = 0.
		If ERG < 0.0D Then
			If Estg15b Then
				ANERG = 0
			Else
				If KKSUM > 0.0D Then
					If -1 * ERG > KKSUM Then
						ANERG = -1 * KKSUM
					Else
						ANERG = ERG
					End If
				Else
					ANERG = 0
				End If
			End If
		Else ' Überschuss
			' A surplus is first offset against the carryforward. With Option15b on and ERG =
			' 8000, VVSUM = -5000: ANERG = 3000, VV = 5000, VVSUM_NEW = 0. With ERG = 3000 the sum
			' is -2000, so ANERG stays 0 and VV = 3000.
			If Estg15b Then
				If ERG + VVSUM > 0.0D Then ANERG = ERG + VVSUM
			Else
				If ERG + VVSUM10 > 0.0D Then ANERG = ERG + VVSUM10
			End If
		End If

		' VV is the part of the result not recognized: negative adds to the carryforward, positive
		' uses it up.
		VV = ERG - ANERG
		KKSUM_NEW = KKSUM + ANERG
		VVSUM_NEW = VVSUM + VV

	End Sub

	''' <summary>
	''' Each series is treated as consecutive periods for one contract, with KKSUM constant at the
	''' start. Each series is run with Option15b both off and on.
	''' </summary>
	Shared Sub UnitTest()

		Const KKSUM As Decimal = 10000
		Const ESTG As Boolean = False

		Dim arrLast As Double() = New Double() {-2500, -2500, 1666.67, 8333.33, -16666.67, 4166.67, -7833.33, 8500}
		Dim arrVVSumNeuAlt As Double() = New Double() {-2500, -2500, 1666.67, 8333.33, -15000, 2500, -2500, 3166.67}
		Dim arrANERGAlt = New Double() {0, 0, 0, 0, -1666.67, 1666.67, -5333.33, 5333.33}
		Dim arrVVAlt = New Double() {0, 0, 0, 0, -1666.67, 0, -5333.33, 0}

		'vor Estg 15b
		TestRoutine(arrLast, arrVVAlt, arrVVSumNeuAlt, arrANERGAlt, KKSUM, ESTG)

		'nach EStG 15b	
		Dim arrLastNEU As Double() = New Double() {0, 0, 0, 5000, 0, 0, 0, 0}
		Dim arrVVSumNeuNeu As Double() = New Double() {-2500, -2500, 1666.67, 3333.33, -16666.67, 4166.67, -7833.33, 8500}
		Dim arrVVNeu As Double() = New Double() {-2500, -5000, -3333.33, 0, -16666.67, -12500, -20333.33, -11833.33}
		TestRoutine(arrLast, arrVVNeu, arrLastNEU, arrVVSumNeuNeu, KKSUM, True)

		Const KKSUM2 As Decimal = 30000
		Dim arrLast2 As Double() = New Double() {-7500, -7500, 5000, 25000, 50000, 12500, -23500, 25500}
		Dim arrVVSumNeuAlt2 As Double() = New Double() {-7500, -2500, 0, 25000, 50000, 12500, -23500, 25500}
		Dim arrANERGAlt2 = New Double() {0, -5000, 5000, 0, 0, 0, 0, 0}
		Dim arrVVAlt2 = New Double() {0, -5000, 0, 0, 0, 0, 0, 0}

		'vor Estg 15b
		TestRoutine(arrLast2, arrVVAlt2, arrVVSumNeuAlt2, arrANERGAlt2, KKSUM, ESTG)

		Dim arrLast2NEU As Double() = New Double() {-7500, -7500, 5000, 25000, 50000, 12500, -23500, 25500}
		Dim arrVVLeer2(7) As Double
		Dim arrANERGLeer2(7) As Double
		TestRoutine(arrLast2, arrANERGLeer2, arrLast2NEU, arrVVLeer2, KKSUM2, ESTG)

		'nach EStG 15b	
		Dim arrVVSumNeuNeu2 As Double() = New Double() {0, 0, 0, 15000, 50000, 12500, 0, 2000}
		Dim arrANERGNeu2 As Double() = New Double() {-7500, -7500, 5000, 10000, 0, 0, -23500, 23500}
		Dim arrVVNeu2 As Double() = New Double() {-7500, -15000, -10000, 0, 0, 0, -23500, 0}
		TestRoutine(arrLast2, arrVVNeu2, arrVVSumNeuNeu2, arrANERGNeu2, KKSUM2, True)

	End Sub


	Private Shared Sub TestRoutine(arrErg As Double(), arrVVSumNeuTest As Double(), arrANERGTest As Double(), arrVVTest As Double(), decKKSUM As Decimal, bEstg15b As Boolean)
		' One instance is reused across the whole series, so each period starts from the previous
		' period's totals.
		Dim ArrayCalc As New clFondsCalcModuleTaxDeEstg15(New Dictionary(Of String, Object)) With {.KKSUM = decKKSUM}
		For i2 As Integer = 0 To arrErg.GetUpperBound(0)
			ArrayCalc.ERG = CType(arrErg(i2), Decimal)
			ArrayCalc.Estg15b = bEstg15b
			' ANERG is reset because Calc leaves it unchanged on a surplus that the carryforward
			' fully absorbs.
			ArrayCalc.ANERG = 0

			ArrayCalc.Calc()

			mdTracer.Trace(
			String.Format("KKSUM:{0:N2}" & vbTab & "ERG:{1:N2}" & vbTab & "VVSUM:{2:N2}" & vbTab & "VVSUM10:{3:N2} " & vbTab & vbTab & "==" & vbTab & "KKSUMNeu:{4:N2}" & vbTab & "ANERG:{5:N2}" & vbTab & "VV:{6:N2}" & vbTab & "VVNeu:{7:N2}",
			 ArrayCalc.KKSUM, ArrayCalc.ERG, ArrayCalc.VVSUM, ArrayCalc.VVSUM10, ArrayCalc.KKSUM_NEW,
			  ArrayCalc.ANERG, ArrayCalc.VV, ArrayCalc.VVSUM_NEW), "", "")

			' Mismatches are only traced as errors; the test does not stop or throw.
			If CDbl(ArrayCalc.VVSUM_NEW) <> arrVVSumNeuTest(i2) Then
				mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Error, _T("VVSUMNEU Test nicht bestanden"), "", "")
			End If

			If CDbl(ArrayCalc.ANERG) <> arrANERGTest(i2) Then
				mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Error, _T("ANERG Test nicht bestanden"), "", "")
			End If

			If CDbl(ArrayCalc.VV) <> arrVVTest(i2) Then
				mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Error, _T("VV Test nicht bestanden"), "", "")
			End If

			ArrayCalc.KKSUM = ArrayCalc.KKSUM_NEW
			ArrayCalc.VVSUM = ArrayCalc.VVSUM_NEW
			' VVSUM10 simply follows the running total here, so the test does not model the
			' ten-year window cutting off older losses.
			ArrayCalc.VVSUM10 = ArrayCalc.VVSUM_NEW
		Next
	End Sub

End Class
