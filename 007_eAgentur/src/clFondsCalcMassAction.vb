' Runs a fund profit calculation as a multi-threaded mass action over contracts or holdings, then
' distributes the profit and books the results. PrepareStep fills the contract and holding
' valuation caches on the shared clFondsCalcItem, first through GetBewertungsValues and CalcValues
' and then through GetUebertragungen. Each runner's WorkItem turns one cached valuation into fund
' values and transactions. FinalStep runs the post-calculation module, distributes GewinnWert over
' the values, saves them and calls AddTransactions to book them and create clOpos records. The
' clFondsCalcItem passed as AdditionalInfos carries the parameters, caches, result lists and the
' BulkSave, so these steps depend on running in this order.
Imports eAgentur.xtbl
Imports Veldevik.Syntax
Imports mimevel.common
Imports eAgentur.Net.Tools
Imports Veldevik.Syntax.Parsers.Advanced

''' <summary>
''' The overrides supply the runner factory, the fixed progress share, and the preparatory and final
''' steps around the per-item work of the base mass action.
''' </summary>
Public Class clFondsCalcMassAction
	Inherits clMassAction(Of clFondsCalcItem)


	''' <summary>
	''' Backing store for StaticProgress; the constructor sets it to 80.
	''' </summary>
	Private _StaticProgress As Integer

	Public Sub New(ByVal oDataBlock As clDataBlock, oProgress As clProgressCallback, oList As IEnumerable(Of clRowIdentifier), ByVal oAdditionalInfos As clFondsCalcItem, bTestMode As Boolean, oSetIDs() As clRowIdentifier)
		MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, bTestMode, 100, Settings.DBProps.FondsCalcMaxThreads.Value, oSetIDs)
		' 80 equals the fixed increments reported later: 20 + 10 in PrepareStep, plus 20 + 10 + 10
		' and a 10-unit sub-progress for AddTransactions in FinalStep.
		StaticProgress = 80
	End Sub

	''' <summary>
	''' Every runner gets the same clFondsCalcItem, so the caches filled in PrepareStep, the result
	''' lists and the BulkSave are shared by all threads.
	''' </summary>
	Public Overrides Function RunnerFactory(lNumber As Integer, oSetIDs() As clRowIdentifier) As clMassActionGeneric(Of clRowIdentifier, clFondsCalcItem).clMassActionRunner
		Return New clFondsCalcMassActionRunner(Me, AdditionalInfos, lNumber, oSetIDs)
	End Function

	''' <summary>
	''' Runs one complete mass action per calculation row that matches the period, each restricted
	''' to the identifiers of that row's owner. Each run therefore has its own dates, caches and
	''' bulk saver.
	''' </summary>
	Public Shared Sub RunFondsCalcPerObjectForPeriod(ByVal DataBlock As clDataBlock, oProgress As clProgressCallback, arrRI() As clRowIdentifier, strCalcPeriod As String)

		Dim aAllFondsTrans As New List(Of clFondsTransaction)
		Dim aAllFondsWerte As New List(Of clFondsValue)

		' -- folgender code ist für die Berechnung von mehreren Fonds in einer Periode.
		' 1. alle fonds
		Dim objSelect As New clSQLQueryNew(enSqlFlags.None)
		objSelect.From.Table = xtbl.BR.Table
		objSelect.From.AddTable(xtbl.BL.Table, JOIN_TYPE.INNER_JOIN)

		' Only rows whose field 6H62B equals strCalcPeriod are selected; each joined row becomes
		' its own clFondsCalcItem.
		objSelect.Where.AddSimplePart("6H62B", strCalcPeriod)
		Dim arrPeriods As List(Of clFondsCalcItem) = objSelect.GetRows(Of clFondsCalcItem)(DataBlock, Function(db, row) New clFondsCalcItem(db, row))

		' One progress unit per row: a skipped row increments it directly, and a processed row
		' covers it through a sub-progress sized by its identifier count.
		oProgress.ProgressMax += arrPeriods.Count
		For Each oDetails As clFondsCalcItem In arrPeriods

			' The query is deferred, so Any and Count each evaluate it again over arrRI.
			Dim arrRIFonds = From ri In arrRI Where ri.Owner = oDetails.Owner
			If Not arrRIFonds.Any() Then
				oProgress.Increment(1, Nothing)
				Continue For
			End If

			' Start, end and booking date are all set to today before CalcDateDiffs is called, so
			' that call sees these dates.
			oDetails.Startdatum = BaseScript.Today
			oDetails.Enddatum = BaseScript.Today
			oDetails.Buchungsdatum = BaseScript.Today
			oDetails.CalcDateDiffs()

			Dim oMassAction As New clFondsCalcMassAction(DataBlock, oProgress.SubProgress(arrRIFonds.Count, ""), arrRIFonds, oDetails, False, Nothing)
			' AppendResults is set after construction but before PrepareRun and Start. With it
			' set, WorkItem refuses items already present in Werte, and AddTransactions passes
			' only contracts from this run's cache to the tax module.
			oDetails.AppendResults = True

			oDetails.PrepareRun(Nothing)
			oMassAction.Start()

			' -- Ergebnis sammeln
			For Each oFondsTrans In oDetails.Ergebnis
				aAllFondsTrans.Add(oFondsTrans)
			Next

			For Each oFondsWert In oDetails.Werte
				aAllFondsWerte.Add(oFondsWert)
			Next

		Next

	End Sub

	Public Overrides Property StaticProgress As Integer
		Get
			Return _StaticProgress
		End Get
		Set(value As Integer)
			_StaticProgress = value
		End Set
	End Property

	''' <summary>
	''' Runs before the per-item work. It fills the valuation caches, then loads the transfers, and
	''' lets the user abort when warnings were collected.
	''' </summary>
	Public Overrides Sub PrepareStep(oList As IEnumerable(Of clRowIdentifier))
		Dim oDetails As clFondsCalcItem = AdditionalInfos

		'BuKorInfos
		Progress.Increment(20, _T("Salden berechnen", Nothing))

		' GetUebertragungen reads BewertungsCacheVT, so it has to run after GetBewertungsValues
		' has stored the caches.
		clFondsCalcMassActionRunner.GetBewertungsValues(DataBlock, oDetails, oList)
		clFondsCalcMassActionRunner.GetUebertragungen(DataBlock, oDetails, oList)

		If oDetails.Warnings.Count > 0 Then
			Dim strError = _T("Bei der Berechnung der Berechnungsgrundlage sind Warnungen aufgetreten.", Nothing)
			' Each warning line shows the warning key in quotes, followed by the Coalesce of
			' holding number and contract number for every affected valuation.
			Dim strWarnings = oDetails.Warnings.Select(Function(x) """" & x.Key & """ " & _T("bei ", Nothing) & String.Join(", ", x.Value.Select(Function(t) Coalesce(t.BeteiligungsNr, t.VertragsNr)).ToArray))
			' When the dialog returns 2000, the run aborts with a MimevelException; any other
			' result continues despite the warnings.
			If ShowInfo(GetMainForm, _T("Berechnungen", Nothing), _T("Problem bei der Berechnung", Nothing), strError, String.Join(vbCrLf, strWarnings), {_T("Berechnung trotzdem durchführen", Nothing), _T("Berechnung abbrechen", Nothing)}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 2000 Then
				Throw New mimevel.common.Exceptions.MimevelException(_T("Abbruch durch Benutzer wegen Berechnungsfehler.", Nothing))
			End If

		End If

		'Berechnung
		Progress.Increment(10, _T("Berechnung", Nothing))

	End Sub

	''' <summary>
	''' Runs once after all WorkItem calls. It runs the post-calculation module, optionally
	''' distributes the profit, saves the values, books them through AddTransactions and, outside
	''' test mode, updates the transaction-set summary.
	''' </summary>
	Public Overrides Sub FinalStep()

		Dim oDetails As clFondsCalcItem = AdditionalInfos

		Progress.Increment(20, _T("Spezielle Berechnung ausführen", Nothing))

		' -- Wenn Berechnung Brutto sind, dann wurden noch nicht alle für den Fonds benötigten Transaktionsdaten aufbereitet
		' -- Bitte gestalten sie die Schnittstelle "RunPostFondsCalculation" so, dass die aufbereiteten Daten als letzter 
		' -- Parameter mitgegeben werden, damit sie die Schnittstelle besser definieren kann.
		Dim oFonds = New clFonds(DataBlock, oDetails.Owner)


		' With a module, its output is completed by FixTransactions, queued outside test mode and
		' appended to the results.
		Dim oModule = oDetails.GetModule(DataBlock)
		If oModule IsNot Nothing Then
			Dim oFondsValues As New clMyCollection(Of clFondsValue)(DataBlock)
			Dim oFondsTransactions As New clMyCollection(Of clFondsTransaction)(DataBlock)
			Dim oShareTransactions As New clMyCollection(Of clShareTransaction)(DataBlock)

			'Call zu RunPostFondsCalculation
			If Not TestMode Then oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing) ' -- Transaktion speichern, damit beim Modul Ergebnis klar ist, welche auch tatsaechlich gespeichert wurden
			oModule.RunPostFondsCalculation(DataBlock, oDetails, Nothing, Nothing, oFondsValues, oFondsTransactions, Nothing, oShareTransactions, Nothing)

			FixTransactions(oDetails, oFondsValues, oFondsTransactions, oShareTransactions, Not TestMode)

			' Flushes the rows that FixTransactions queued before the module output is added to
			' the result lists.
			If Not TestMode Then oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)
			oDetails.ResultAdd(oFondsTransactions)
			oDetails.ResultAdd(oFondsValues)
		End If

		'GewinnVerteilung
		Progress.Increment(10, _T("Gewinnverteilung", Nothing))
		' Distribution needs a profit amount and automatic distribution. Otherwise each value
		' keeps the BuchungsSumme set in WorkItem or by the module.
		If oDetails.GewinnWert IsNot Nothing AndAlso oDetails.AutomatischeVerteilung Then
			Dim nSum As Decimal = 0
			Dim dictDivisorSequence As New Dictionary(Of Decimal, dHondt)
			' nOneCentStep is the sign of the profit, or 1 when the profit is zero. nStep is one
			' rounding unit in that direction: an unset RundungStelle or 2 gives 0.01, so a profit
			' of -500 gives -0.01, and RundungStelle 0 gives 1.
			Dim nOneCentStep As Decimal = Math.Sign(MakeDecimal(oDetails.GewinnWert, Nothing))
			If nOneCentStep = 0 Then nOneCentStep = 1
			Dim nStep As Decimal = MakeDecimal(Math.Pow(10, 0 - If(oDetails.RundungStelle Is Nothing, 2, oDetails.RundungStelle.Value)), Nothing) * nOneCentStep

			Dim nFinalNominator As Decimal = 0
			Dim nGewinnWert As Decimal = MakeDecimal(oDetails.GewinnWert, Nothing)

			' In equalization mode each value carries an old amount, made of earlier booked values
			' plus amounts moved by transfers in this run. That old amount decides whether and how
			' the value takes part in the distribution.
			If oDetails.Gleichstellung Then
				'x1 aufbereitung
				Dim oPreviousContractFonds As Tuple(Of Dictionary(Of String, Decimal), Dictionary(Of String, Decimal)) = CalcFormerFondsValues(DataBlock, oDetails)
				' Holds the amounts moved by transfers in this run, keyed like the earlier values.
				' Every cached contract and holding starts at zero so later lookups always find
				' their key.
				Dim ztGleichstellung As Tuple(Of Dictionary(Of String, Decimal), Dictionary(Of String, Decimal)) = New Tuple(Of Dictionary(Of String, Decimal), Dictionary(Of String, Decimal))(New Dictionary(Of String, Decimal), New Dictionary(Of String, Decimal))


				For Each sContractNr As String In oDetails.BewertungsCacheVT.Keys
					ztGleichstellung.Item1(sContractNr) = 0
				Next

				For Each sHoldingNr As String In oDetails.BewertungsCacheBN.Keys
					ztGleichstellung.Item2(sHoldingNr) = 0
				Next

				' Transfers are handled in the order of GetUbertragungenSequenced. A source's
				' amount includes what earlier transfers in this loop moved to it, so chained
				' transfers pass values on.
				If oDetails.GleichstellungVorvertraege Then
					'Übertragene Vorverträge gleichstellen

					Dim aTransfers As List(Of clUebertragung) = oDetails.GetUbertragungenSequenced()

					While aTransfers.Count > 0
						Dim oActiveTransfer As clUebertragung = aTransfers.Item(0)

						Dim oSourceContract As clContract = Nothing

						' A source missing from the valuation cache gets a contract built from the
						' transfer and zero running entries. CalcFormerFondsValues already gives
						' every transfer source a key in Item1.
						If oDetails.BewertungsCacheVT.ContainsKey(oActiveTransfer.QuellVertragsNr) Then
							oSourceContract = oDetails.BewertungsCacheVT(oActiveTransfer.QuellVertragsNr).Contract
						Else
							' in Ub-Before-Fonds nicht gefunden. Also neu anlegen.
							oSourceContract = New clContract(DataBlock, oActiveTransfer.QuellVertragsNr, oActiveTransfer.Owner)
							' Dann kommt dieser aus später am gleichen Tag eingehangenen VorvertragsUbertragungen. Alt-Bewertung: 0
							If Not ztGleichstellung.Item1.ContainsKey(oSourceContract.VertragsNr) Then
								ztGleichstellung.Item1(oSourceContract.VertragsNr) = 0
							End If
							If Not ztGleichstellung.Item2.ContainsKey(oSourceContract.KundenNr) Then
								ztGleichstellung.Item2(oSourceContract.KundenNr) = 0
							End If
						End If

						' nOldBew is the source's earlier booked amount plus what this run moved
						' to it. A zero amount has nothing to pass on, so the transfer is only
						' dropped.
						Dim nOldBew As Decimal = oPreviousContractFonds.Item1.Item(oSourceContract.VertragsNr) + ztGleichstellung.Item1(oSourceContract.VertragsNr)

						If nOldBew = 0 Then
							aTransfers.RemoveAt(0)
						Else
							' All transfers from the same source are handled together.
							' GetShareOfValue splits nOldBew over their target contracts, using
							' the sum of the targets' Verssumme.
							Dim aClUebertragung() As clUebertragung = (From Uebertragung As clUebertragung In oDetails.Uebertragungen Where Uebertragung.QuellVertragsNr = oSourceContract.VertragsNr).ToArray

							Dim aRecContracts() As clContract = (From oUebertragung As clUebertragung In aClUebertragung Select oDetails.BewertungsCacheVT(oUebertragung.ZielVertragsNr).Contract).ToArray
							Dim aValuests As Dictionary(Of String, Decimal) = clUebertragung.GetShareOfValue(aRecContracts.Sum(Function(v) v.Verssumme), aRecContracts, nOldBew)

							' Each share is written as a pair of WertArtUebertragung values,
							' negative on the source and positive on the target. The running
							' dictionaries move by the same amount, and each handled transfer
							' leaves aTransfers, which ends the While loop once it is empty.
							For Each oClUebertragung As clUebertragung In aClUebertragung
								Dim oTargetContract As clContract = oDetails.BewertungsCacheVT(oClUebertragung.ZielVertragsNr).Contract
								Dim nValuetsHet As Decimal = aValuests(oTargetContract.VertragsNr)

								'SollEinbuchen, dann unten in Einbuchen Transaktion.
								oDetails.AddValue(oDetails.WertArtUebertragung, oSourceContract, -nValuetsHet, "Übertrag " & oDetails.WertArt & " an " & oTargetContract.VertragsNr, "")
								ztGleichstellung.Item1(oSourceContract.VertragsNr) -= nValuetsHet
								ztGleichstellung.Item2(oSourceContract.KundenNr) -= nValuetsHet

								oDetails.AddValue(oDetails.WertArtUebertragung, oTargetContract, nValuetsHet, "Übertrag " & oDetails.WertArt & " von " & oSourceContract.VertragsNr, "")
								ztGleichstellung.Item1(oTargetContract.VertragsNr) += nValuetsHet
								ztGleichstellung.Item2(oTargetContract.KundenNr) += nValuetsHet

								aTransfers.Remove(oClUebertragung)
							Next
						End If
					End While
				End If

				' nRound is +1 or -1. Multiplying ratios by it reverses the ordering and the
				' comparisons when the profit is negative.
				Dim nRound As Double = Convert.ToDouble(nOneCentStep)

				Dim nFinanziertNeu As Decimal = 0
				Dim nGesamtNeu As Decimal = nGewinnWert
				' Only values of the run's WertArt with a non-zero Bewertung take part. They are
				' ordered by old amount per Bewertung (ascending for a positive profit), then
				' larger Bewertung first, then contract number. The old amount is taken per
				' contract or per holding, depending on BerechnungsEbene.
				Dim aSortedValues = oDetails.Werte.Where(Function(x) x.WertArt = oDetails.WertArt AndAlso x.Bewertung.HasValue AndAlso x.Bewertung.Value <> 0).
													OrderBy(Function(x) Convert.ToDouble(If(oDetails.BerechnungsEbene = "20", oPreviousContractFonds.Item1(x.VertragsNr), oPreviousContractFonds.Item2(x.BeteiligungsNr)) +
																						If(oDetails.BerechnungsEbene = "20", ztGleichstellung.Item1(x.VertragsNr), ztGleichstellung.Item2(x.BeteiligungsNr))) / Convert.ToDouble(x.Bewertung.Value) * nRound).
													ThenBy(Function(x) -x.Bewertung).
													ThenBy(Function(x) x.VertragsNr)
				Dim nCount As Integer = 0
				Dim sCurrency As String = oDetails.GetFonds().AccountingMandator.Currency

				' nFinanziertNeu and nGesamtNeu are running totals over the values processed so
				' far: the sum of their Bewertung, and the profit plus their old amounts.
				For Each oFondsValue As clFondsValue In aSortedValues

					' -- Ein Kunde kann mit unterschiedlichen Vertragsnummern einzahlen.
					nFinanziertNeu += oFondsValue.Bewertung.Value

					Dim nAlt As Decimal
					Dim sAppendCurrentSum As String = ""

					If oDetails.BerechnungsEbene = "20" Then
						nAlt = oPreviousContractFonds.Item1(oFondsValue.VertragsNr)
					Else
						nAlt = oPreviousContractFonds.Item2(oFondsValue.BeteiligungsNr)
					End If
					sAppendCurrentSum = ""

					' With transfer equalization, amounts moved in this run count as part of the
					' old amount and are named in the remark.
					If oDetails.GleichstellungVorvertraege Then
						Dim nVVNeuRunning As Decimal
						If oDetails.BerechnungsEbene = "20" Then
							nVVNeuRunning = ztGleichstellung.Item1(oFondsValue.VertragsNr)
						Else
							nVVNeuRunning = ztGleichstellung.Item2(oFondsValue.BeteiligungsNr)
						End If

						If nVVNeuRunning <> 0 Then
							sAppendCurrentSum = _TF("(davon aus Vorverträgen {0:N2}{1}) ", nVVNeuRunning, sCurrency)

							nAlt += nVVNeuRunning

						End If
					End If

					nGesamtNeu += nAlt

					' Compares the running total per financed unit with this value's own old
					' amount per unit of Bewertung.
					Dim nProzentGesamtNeu As Double = Convert.ToDouble(nGesamtNeu) / Convert.ToDouble(nFinanziertNeu)
					Dim nProzentFinanziertNeu As Double = Convert.ToDouble(nAlt) / Convert.ToDouble(oFondsValue.Bewertung.Value)
					Dim sAppendWay As String = ""

					Select Case oDetails.GleichstellungModus
						Case enEqualizingMode.enTotal

							sAppendWay = _TF("Gleichvereilung (Gesamt): #{0} Alt {2:N2}{1} {5}= {3:N4}% (lfd. {4:N4} % )", Inc(nCount, 1), sCurrency, nAlt, nProzentFinanziertNeu * 100, nProzentGesamtNeu * 100, sAppendCurrentSum)

							' In total mode a value joins only while the running ratio exceeds its
							' own. Example: profit 100; A has Bewertung 1000 and old amount 0; B
							' has Bewertung 1000 and old amount 50. For A, 100/1000 > 0, so it
							' joins. For B, 150/2000 = 0.075 > 0.05, so it joins: its
							' BuchungsSumme drops by 50, the pool becomes 150 and the denominator
							' 2000. Each later gets 75, so B nets 25.
							If nProzentGesamtNeu * nRound > nProzentFinanziertNeu * nRound Then
								sAppendWay += ": Beteiligung nötig"
								' -- Dieser Wert wird zur Verteilung herangezogen
								oFondsValue.BuchungsSumme -= nAlt
								nGewinnWert += nAlt
								nFinalNominator += MakeDecimal(oFondsValue.Bewertung, Nothing)

							Else
								sAppendWay += ": keine Beteiligung"
								' A value that does not join gets Bewertung 0 and stays out of the
								' denominator, so the later distribution gives it a share of 0.
								oFondsValue.Bewertung = 0
							End If

						Case enEqualizingMode.enYearByYear
							' -- Immer den aktuellen Beitrag als Entscheidungsgrundlage nehmen.
							' -- Nicht auf dem Gesamtanteil aufbauen.
							' -- Praktisch ein Startsaldo mit jedem Jahr 0, aber der Gesamtanteil steht in der SQL und wird NUR als Startsaldo bei alle Neuen verwendet.
							sAppendWay = _TF("Gleichvereilung (Jahr): #{0} Alt {2:N2}{1} {5}= {3:N4}% (lfd. {4:N4} % )", Inc(nCount, 1), sCurrency, nAlt, nProzentFinanziertNeu * 100, nProzentGesamtNeu * 100, sAppendCurrentSum)

							' Year-by-year mode always lets the value join, with the same pool and
							' denominator changes as a joining value in total mode.
							sAppendWay += ": Beteiligung nötig"
							' -- Dieser Wert wird zur Verteilung herangezogen
							oFondsValue.BuchungsSumme -= nAlt
							nGewinnWert += nAlt
							nFinalNominator += MakeDecimal(oFondsValue.Bewertung, Nothing)
					End Select
					oFondsValue.Bemerkung = sAppendWay

				Next

			Else

				' Without equalization, the denominator is Nenner when it is set and non-zero,
				' else the sum of all Bewertungen, and the pool is the plain profit.
				If oDetails.Nenner.HasValue AndAlso oDetails.Nenner.Value <> 0 Then
					nFinalNominator = oDetails.Nenner.Value
				Else
					'Ohne Gleichstellung, ist nennen =0 -> nehme einfache addition 
					For Each oFondsWert As clFondsValue In oDetails.Werte
						nFinalNominator += MakeDecimal(oFondsWert.Bewertung, Nothing)
					Next
				End If
				nGewinnWert = oDetails.GewinnWert.Value
			End If

			' A zero denominator skips the distribution, leaving every BuchungsSumme unchanged.
			If nFinalNominator <> 0 Then
				' -- Es wird zuerst die Verteilung normal nach kaufmännischen runden berechnet
				' -- Darüber wird dann die Gesamtdivision gegen gestellt um bei einer Diskrepanz nachzujustieren (siehe *$**)

				For Each oCalcWert As clFondsValue In oDetails.Werte
					Dim nSummeBrutto As Decimal

					' Each share is rounded on its own, so the shares can miss the pool by a few
					' rounding units. Example: a pool of 100 over three equal Bewertungen gives
					' 33.33 each, totalling 99.99.
					nSummeBrutto = oDetails.RoundValue(((MakeDecimal(oCalcWert.Bewertung, Nothing) / nFinalNominator) * nGewinnWert))

					'Memo: Gewinnverteilung in BuchungsSumme schreiben
					oCalcWert.BuchungsSumme += nSummeBrutto
					nSum += nSummeBrutto

					' Exact mode groups values by rounded Bewertung, and correction steps are
					' later given to a whole group at once.
					If oDetails.ExakteBerechnung Then

						' -- Bei der Exakten Berechnung, wird d'Hondt angewandt
						' -- Es wird zwar oben noch immer eine Verteilung nach den kaufmännischen Runden gemacht.
						' -- Darauf wird dann erst im Anschluss eine Nachberechnung nach Wichtung (Steps) gemacht.

						Dim nGewichtung = oDetails.RoundValue(MakeDecimal(oCalcWert.Bewertung, Nothing))

						' PreCalculatedSteps is the first value's share counted in rounding units,
						' for example 33.33 / 0.01 = 3333.
						If Not dictDivisorSequence.ContainsKey(nGewichtung) Then dictDivisorSequence.Add(nGewichtung, New dHondt With {.SortValueFull = nGewichtung, .PreCalculatedSteps = CLng(nSummeBrutto / nStep)})

						dictDivisorSequence(nGewichtung).Trans.Add(oCalcWert)

					End If
				Next

				' -----------------------------------------------------------------------------------------------------
				' -- *$**
				Dim nRest As Decimal = (nGewinnWert - nSum)

				' nRest is what the rounded shares missed, 0.01 in the example above. When it
				' points the same way as nStep, steps are added to groups; otherwise steps are
				' taken away.
				Dim bUseBiggestFirst As Boolean = (Math.Sign(nRest) = Math.Sign(nStep))

				' A remainder is only corrected in exact mode, and that correction requires
				' RundungStelle to be set.
				If oDetails.ExakteBerechnung AndAlso nRest <> 0 Then
					If oDetails.RundungStelle Is Nothing Then
						Throw New mimevel.common.Exceptions.MimevelException("Die exakte Verteilung kann nur bei eingeschalteter Rundung sinnvoll berechnet werden.")
					End If

					' Each pass of the While loop gives or takes one step from the first group
					' that fits. A successful pass lowers the counter again, so only passes in
					' which no group fits move it toward the limit.
					Dim nEmergencyLoop As Integer = 0

					' -- Pro durchgang der While Loop wird ein Step verteilt. Ein Step wird wohl mehrere Personen durchlaufen.
					While nRest <> 0 AndAlso Inc(nEmergencyLoop, 1) <= 3 ' -- Drei Durchgänge heift, es fehlt irgendwo eine Stelle. Dann steht dort wohl eine Personen auf Rundung 2. Sollte eigentlich nie so weit kommen.
						If bUseBiggestFirst Then
							' Adding follows d'Hondt: groups rank by weight divided by (correction
							' steps + 1). Example: weights 300 and 100, remainder 0.02, step 0.01.
							' First 300/1 wins; then 300/2 = 150 still beats 100/1, so the 300
							' group gets both steps.
							For Each oDh As dHondt In dictDivisorSequence.Values.OrderByDescending(Function(v) v.SortValueForIncrement)

								Dim nPossibleStep = (CDec(oDh.Trans.Count) * nStep)

								' A group fits only if one step for each of its values does not
								' exceed the remainder. Three equal values in one group need 0.03,
								' so a remainder of 0.01 never fits and stays after the loop.
								If Math.Abs(nPossibleStep) <= Math.Abs(nRest) Then
									oDh.Steps += 1
									nRest -= nPossibleStep
									nEmergencyLoop -= 1
									Exit For
								End If
							Next
						Else
							' Taking away ranks groups by weight per step already held
							' (precalculated plus correction), smallest first. A group holding no
							' steps gets Decimal.MaxValue and is tried last.
							For Each oDh As dHondt In dictDivisorSequence.Values.OrderBy(Function(v) v.SortValueForDecrement)

								Dim nPossibleStep = (CDec(oDh.Trans.Count) * nStep)

								If Math.Abs(nPossibleStep) <= Math.Abs(nRest) Then
									oDh.Steps -= 1
									nRest += nPossibleStep
									nEmergencyLoop -= 1
									Exit For
								End If
							Next
						End If
					End While

					' Corrections are applied only after the loop. Each value of a group gets
					' Steps × nStep as KorrekturSumme, which is added to its BuchungsSumme; groups
					' without steps are untouched.
					For Each kvp In dictDivisorSequence
						Dim oValue As dHondt = kvp.Value
						If oValue.Steps = 0 Then Continue For

						For Each oFondsValue In kvp.Value.Trans
							oFondsValue.KorrekturSumme = (oValue.Steps * nStep)

							oFondsValue.BuchungsSumme += oFondsValue.KorrekturSumme.Value
						Next
					Next

					' A remainder the loop could not place is reported to the user, and the
					' calculation continues.
					If nRest <> 0 Then
						ShowError(_TF("Die exakte Verteilung von {0:0.00##########} konnte nicht vollständig berechnet werden. Es verbleibt ein Rest von {1:0.00##########}.", nGewinnWert, nRest))
					End If

				End If
			End If

			' -----------------------------------------------------------------------------------------------------

		End If

		'Finish
		Progress.Increment(10, _T("Ergebnis Speichern", Nothing))

		' nSaveSum totals BuchungsSumme over all values, even in test mode, and feeds the
		' transaction-set summary.
		Dim nSaveSum As Decimal = 0
		For Each oFondsValue In oDetails.Werte
			If Not TestMode Then oFondsValue.SaveBulk(oDetails.BulkSave)
			nSaveSum += oFondsValue.BuchungsSumme
		Next

		' AddTransactions books only outside test mode and with SofortEinbuchen; otherwise it
		' still converts the values and may run the tax module.
		Progress.Message = _T("Abschließende Berechnung", Nothing)

		'für fast jede Vertragsberechnung... immer
		Dim nAddedSum As Decimal = AddTransactions(DataBlock, Progress.SubProgress(10, ""), oDetails, Not TestMode AndAlso oDetails.SofortEinbuchen)
		'Zeilen im Setmanager hinzufügen
		If Not TestMode Then
			' Outside test mode the pending rows are saved first. The transaction set then records
			' the count of non-zero result transactions, the booked sum, the value count and
			' nSaveSum.
			oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)
			oDetails.TransaktionsSet.UpdateTransactionSet(oDetails.TransaktionsID.Value, CType(oDetails.Modus, clFondsTransactionSet.enTransactionSetType), oDetails.Owner, oDetails.Ergebnis.FindAll(Function(x) x.TransactionValue <> 0).Count, nAddedSum, oDetails.Werte.Count, nSaveSum, Nothing, Nothing)
			oDetails.TransaktionsSet.Save()
			oDetails.Save()
		End If

	End Sub

	''' <summary>
	''' Sums earlier booked values (type WertArt or WertArtUebertragung, not outdated, booked before
	''' Startdatum) per contract in Item1 and per holding in Item2. Both start with zero for every
	''' cached key, and for contracts also every transfer source, so callers can index them
	''' directly.
	''' </summary>
	Public Shared Function CalcFormerFondsValues(ByVal DataBlock As clDataBlock, ByVal oDetails As clFondsCalcItem) As Tuple(Of Dictionary(Of String, Decimal), Dictionary(Of String, Decimal))
		Dim aParameter As New List(Of Data.Common.DbParameter)
		aParameter.Add(DBLayer.NewParameter("@Owner", oDetails.Owner))
		' Without a Startdatum a fixed early cutoff date is used; the query compares with a strict
		' less-than.
		aParameter.Add(DBLayer.NewParameter("@UntilDate", If(oDetails.Startdatum, #1/1/1900#)))
		aParameter.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayHoldingNo", oDetails.BewertungsCacheBN.Keys))
		' The contract filter includes transfer sources, so their earlier values are available to
		' the transfer equalization in FinalStep.
		aParameter.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayContractNo", oDetails.BewertungsCacheVT.Keys.Union(oDetails.Uebertragungen.Select(Function(oUT) oUT.QuellVertragsNr))))
		aParameter.Add(DBLayer.NewParameter("ValueType", mdTypes.MakeText(oDetails.WertArt)))
		aParameter.Add(DBLayer.NewParameter("ValueTypeHeritage", mdTypes.MakeText(oDetails.WertArtUebertragung)))
		aParameter.Add(DBLayer.NewParameter("ValueTypeExt", mdTypes.MakeText(oDetails.WertArtZusatz)))
		' The filters for WertArtZusatz and Anlass are added to the query only when those are set.
		' The level filter follows BerechnungsEbene.
		aParameter.Add(DBLayer.NewParameter("ValueEvent", mdTypes.MakeText(oDetails.Anlass)))

		' -- Bei Ausgangsübertragungen, werden die Buchungen des Senders nicht angeschaut, nur bei Eingangsübertragungen
		Dim strSQL = <sql>
						SELECT WE_VertragsNr, WE_BetNr, WE_BuchungsSumme = SUM(WE_BuchungsSumme)
						FROM Fonds_WE_Werte WITH (NOLOCK)  
						<%= If(oDetails.BerechnungsEbene <> "20",
							<where>
						WHERE WE_BetNr IN (SELECT Id FROM @ArrayHoldingNo) 
							</where>,
							<where>
						WHERE WE_VertragsNr IN (SELECT Id FROM @ArrayContractNo) 
							</where>
							) %>
							AND WE_Owner =  @Owner  
							AND WE_Wertart IN ( @ValueType , @ValueTypeHeritage )
						<%= If(IsNotEmpty(oDetails.WertArtZusatz),
							<where>
							AND WE_WertArtZusatz = @ValueTypeExt
							</where>, Nothing) %>
						<%= If(IsNotEmpty(oDetails.Anlass),
							<where>
							AND WE_Anlass = @ValueEvent
							</where>, Nothing) %>
							AND WE_Veraltet = 0 
							AND WE_BuchungsDatum &lt; @UntilDate 
						GROUP BY WE_VertragsNr, WE_BetNr
					 </sql>.Value

		Dim dictFormerFondsValueCache = New Dictionary(Of String, Decimal)
		For Each sVertragsNr In oDetails.BewertungsCacheVT.Keys
			dictFormerFondsValueCache(sVertragsNr) = 0
		Next
		For Each sQuellVertragsNr As String In oDetails.Uebertragungen.Select(Function(oUT) oUT.QuellVertragsNr)
			dictFormerFondsValueCache(sQuellVertragsNr) = 0
		Next

		Dim dictFormerFondsValueSumCache = New Dictionary(Of String, Decimal)
		For Each sHoldingNr In oDetails.BewertungsCacheBN.Keys
			dictFormerFondsValueSumCache(sHoldingNr) = 0
		Next

		' ------------------------------------------------------------------------------------------------
		Using Reader As Data.Common.DbDataReader = DataBlock.ExecLayer.ExecuteDataReader(strSQL, aParameter, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
			' Each row adds its sum to the contract entry and to its holding entry; a holding not
			' prefilled is added on first sight.
			While Reader.Read
				Dim sContractNr As String = mdTypes.MakeText(Reader.GetValue(0))
				Dim sHoldingNr As String = mdTypes.MakeText(Reader.GetValue(1))
				Dim nSum As Decimal = MakeDecimal(Reader.GetValue(2), Nothing)

				dictFormerFondsValueCache(sContractNr) += nSum

				If Not dictFormerFondsValueSumCache.ContainsKey(sHoldingNr) Then
					dictFormerFondsValueSumCache(sHoldingNr) = 0
				End If

				dictFormerFondsValueSumCache(sHoldingNr) += nSum

			End While
		End Using

		Return New Tuple(Of Dictionary(Of String, Decimal), Dictionary(Of String, Decimal))(dictFormerFondsValueCache, dictFormerFondsValueSumCache)

	End Function

	''' <summary>
	''' Converts the calculated values into transactions in Ergebnis and optionally books them with
	''' clOpos records and a payment currency. At contract level it then runs the tax module per
	''' contract. Returns the sum of booked TransactionValue, or 0 when nothing is booked or the
	''' user refuses zero bookings.
	''' </summary>
	Public Shared Function AddTransactions(DataBlock As clDataBlock, oProgress As clProgressCallback, oDetails As clFondsCalcItem, bEinbuchen As Boolean) As Decimal
		Dim nSum As Decimal = 0
		' Transaction types keyed by number. A booked transaction whose type or contra account
		' appears here later gets a clOpos.
		Dim oSollTrans As Dictionary(Of Integer, clFondsTransactionType) = GetFonds(DataBlock, oDetails.Owner).GetTransactionTypes(True, Nothing)

		' Flushes anything already queued before new rows are added.
		oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)

		If oDetails.Typ Is Nothing Then
			Throw New Exception(_T("Die Aktion kann nicht ausgeführt werden, es sind Fehler bei der Initialisierung aufgetreten." & vbCrLf &
									"Es wurde kein Abrechnungstyp (Feld/Saldo/Formel) gewählt.", Nothing))
		End If

		Dim oModule As BaseFondsCalculation = oDetails.GetModule(DataBlock)
		' Without booking and without a module there is nothing to do, and the values are not
		' converted.
		If Not bEinbuchen AndAlso oModule Is Nothing Then
			Return nSum
		End If

		'Kumulativbrechnung wird von enFirstRun durch Query abgerufen, und wird von enFirstRun IN enLastRun umgewandelt
		If oDetails.KumulativBuchen OrElse oDetails.KumulativBuchenNurZuwaechse Then
			oDetails.QueryPreviousValues(DataBlock)
		End If

		clFondsCalcItem.ConvertValuesToTransactions(DataBlock, oDetails.Run, oDetails, oDetails.Werte, oDetails.Ergebnis, Nothing)

		' 300 covers the three sub-progress blocks of 100 below.
		oProgress.ProgressMax = 300

		If bEinbuchen Then
			Dim aTransForEvent As New List(Of clFondsTransaction)

			Using oProg = oProgress.SubProgress(100, "")
				oProg.ProgressMax = oDetails.Ergebnis.Count
				Dim terminate As TriState = TriState.UseDefault
				For Each oFondsTransaction As clFondsTransaction In oDetails.Ergebnis

					oProg.IncrementQuick(1)

					' A transaction is booked when it has a value, when zero bookings are
					' requested, or when GOBSEnforceAmountNonZero is off and it carries neither a
					' holding nor a contract number.
					If oFondsTransaction.TransactionValue <> 0 OrElse oDetails.NullBuchungenEinbuchen OrElse (Not Settings.DBProps.GOBSEnforceAmountNonZero.Value AndAlso Not IsNotEmpty(oFondsTransaction.BeteiligungsNr) AndAlso Not IsNotEmpty(oFondsTransaction.VertragsNr)) Then

						' Zero bookings requested while the setting forbids them: the user is
						' asked once, and terminate keeps the answer. Option 1000 skips only the
						' zero transactions. The other choice removes every queued row of table 60
						' from the bulk saver and returns 0, so nothing of this run is booked.
						If oFondsTransaction.TransactionValue = 0 _
								AndAlso oDetails.NullBuchungenEinbuchen AndAlso Settings.DBProps.GOBSEnforceAmountNonZero.Value Then

							If terminate = TriState.UseDefault Then

								If ShowInfo(oProgress?.Parent,
											_T("Ungültige Parameterkonfiguration", Nothing),
											_T("Es ist in den System-Einstellungen hinterlegt, das Nuller Buchungen nicht erstellt werden dürfen (GOBS-Modus)." & vbCrLf & "In der Berechnung ist gewählt, dass Nuller gebucht werden sollen." & vbCrLf & "Sollen diese Buchungen übersprungen werden oder gar nichts gebucht weren ?", Nothing),
											Nothing,
											Nothing,
											{_Option("Buchungen überspringen", 1000), _Option("Nicht einbuchen", 2000)},
											TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
									terminate = TriState.True
								Else
									terminate = TriState.False
								End If
							End If

							If terminate = TriState.True Then
								Continue For
							Else
								nSum = 0
								oDetails.BulkSave.DeDupe.RemoveAll(Function(rd) rd.TableID = "60")
								oDetails.BulkSave.AddNewList.RemoveAll(Function(kvp) kvp.Item1.TableID = "60")
								oDetails.BulkSave.UpdateList.RemoveAll(Function(kvp) kvp.Item1.TableID = "60")

								Return nSum
							End If
						Else

							nSum += oFondsTransaction.TransactionValue

							oFondsTransaction.FillRowFromProperties()

							' Field 60724 gets Settings.UID when it is empty, as FixTransactions
							' also does.
							If oFondsTransaction.FieldIsEmpty("60724", Nothing) Then oFondsTransaction.SetField(New clRowData.clFieldData("60724", Settings.UID))

							oFondsTransaction.SaveBulk(oDetails.BulkSave)

							' Collected for the second block, which creates or completes a clOpos
							' for each.
							If oSollTrans.ContainsKey(oFondsTransaction.TransactionType) OrElse oSollTrans.ContainsKey(oFondsTransaction.TransactionContraAccount) Then aTransForEvent.Add(oFondsTransaction)
						End If
					End If
				Next

				' When no transaction info is active, a clSkipOposAutoUpdateTransactionInfo is
				' installed for this save. The Finally block restores the previous value because
				' Save changes it. Saved rows of table 60 not yet in Ergebnis, compared by
				' Identifier, are added afterwards.
				Dim oRowData = DataBlock.CurrentTransactionInfo
				Dim aOSRows As IEnumerable(Of clRowData)

				Try
					If oRowData Is Nothing Then DataBlock.CurrentTransactionInfo = New clDataEngine.clSkipOposAutoUpdateTransactionInfo

					aOSRows = oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)

					'-- oDetails.BulkSave.Save veraendert DataBlock.CurrentTransactionInfo
				Finally
					DataBlock.CurrentTransactionInfo = oRowData
				End Try

				'-- Ergebnis frisch erfassen
				oDetails.Ergebnis.AddRange((From oRow As clRowData In aOSRows Where oRow.TableID = "60" AndAlso Not oDetails.Ergebnis.Exists(Function(f) f.Identifier = oRow.Identifier) Select New clFondsTransaction(DataBlock, oRow)))

			End Using

			Using oProg = oProgress.SubProgress(100, "")
				oProg.ProgressMax = aTransForEvent.Count
				For Each oFondsTransaction As clFondsTransaction In aTransForEvent
					' A transaction without OposID gets a new clOpos from the factory. It uses the
					' type matched by TransactionType, or else by contra account, and the run's
					' usage type, currency selector and due date. The transaction is queued again
					' after its clOpos.
					If IsEmpty(oFondsTransaction.OposID) Then

						oProg.IncrementQuick(1)

						Dim oTransType As clFondsTransactionType = Nothing
						If Not oSollTrans.TryGetValue(oFondsTransaction.TransactionType, oTransType) Then
							oSollTrans.TryGetValue(oFondsTransaction.TransactionContraAccount, oTransType)
						End If

						Dim oOpos = clOpos.Factory(DataBlock, oFondsTransaction, oTransType)

						oOpos.UsageType = oDetails.ZahlungsZweck

						oOpos.CurrencySelector = oDetails.ZahlungsWaehrung
						oOpos.DueDate = oDetails.DueDate

						oOpos.SaveBulk(oDetails.BulkSave)

						oFondsTransaction.SaveBulk(oDetails.BulkSave)
					Else
						' An existing clOpos only gets usage type, currency selector and due date
						' where those are still empty.
						Dim oOpos = New clOpos(DataBlock, oFondsTransaction.OposID, oFondsTransaction.Owner)

						If Not oOpos.UsageType.HasValue Then oOpos.UsageType = oDetails.ZahlungsZweck

						If Not oOpos.CurrencySelector.HasValue Then oOpos.CurrencySelector = oDetails.ZahlungsWaehrung
						If Not oOpos.DueDate.HasValue Then oOpos.DueDate = oDetails.DueDate

						oOpos.SaveBulk(oDetails.BulkSave)
					End If
				Next

				Dim aEvenRows = oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)

				'-- Ergebnis frisch erfassen
				oDetails.Ergebnis.AddRange((From oRow As clRowData In aEvenRows Where oRow.TableID = "60" AndAlso Not oDetails.Ergebnis.Exists(Function(f) f.Identifier = oRow.Identifier) Select New clFondsTransaction(DataBlock, oRow)))

				' For the two selectors ending in CalcExchangeRate, every saved row of table 6M
				' gets a fixed currency selector in field 6M804, decided by the currencies of its
				' bank account usages.
				If oDetails.ZahlungsWaehrung.HasValue Then
					If oDetails.ZahlungsWaehrung.Value.IsAnyOf(clOpos.enCurrencySelector.enCustomerAndFondsAndCalcExchangeRate, clOpos.enCurrencySelector.enCustomerAndHomeAndCalcExchangeRate) Then
						Dim oFonds As clFonds = GetFonds(DataBlock, oDetails.Owner)
						Dim oBulkrowObjects As New clRowObjectsBulk
						Dim nUsageTyp As Integer = 0

						If Not oDetails.ZahlungsZweck.HasValue Then
							' The asynchronous question is awaited synchronously through Result.
							nUsageTyp = clOpos.AskUsageTypeAsync(DataBlock, oProgress, oFonds.Owner, Nothing).Result.Value
						Else
							nUsageTyp = oDetails.ZahlungsZweck.Value
						End If


						For Each oOposTransactionRow In aEvenRows.Where(Function(rd) rd.TableID = "6M")

							Dim oOposTransaction As New clOposTransaction(DataBlock, oOposTransactionRow)
							Dim oOpos As clOpos = oOposTransaction.GetOpos(DataBlock)

							' -- Bei NC verwenden immer die Auszahlung, da heisst, dass der Waehrungsselector auf Auszahlung gestellt werden muss!!!! 
							' -- Laut Anforderung ENT-13836
							If Not oOpos.UsageType.HasValue Then
								' The usage type is written both to the clOpos object and to field
								' 6M802 of the row that is saved below.
								oOpos.UsageType = nUsageTyp
								oOposTransactionRow.SetFieldData("6M802", nUsageTyp, False)
							End If

							Dim aCurrencyAsked As List(Of clBankAccountUsage) = clBankAccountUsage.GetBankAccountUsage(DataBlock, oOpos.UsageType.Value, Date.Today, oOposTransaction, Nothing)

							Dim sCurrencyList As New List(Of String)

							For Each oAskedCurrency In aCurrencyAsked
								Dim currency = oOpos.GetCurrency(DataBlock, oAskedCurrency)

								'Add Uniq currency
								If Not sCurrencyList.Contains(currency) Then sCurrencyList.Add(currency)
							Next

							' No currency found: the selector becomes fonds currency or home
							' currency, following the configured selector. Exactly one currency:
							' home currency maps to enHomeCurrency and the fonds currency to
							' enFondsCurrency. Any other single currency, or two or more
							' currencies, aborts with an exception.
							If sCurrencyList.Count = 0 Then
								'The payment has no BUS with currency - than use predefinded.

								If oDetails.ZahlungsWaehrung.Value = clOpos.enCurrencySelector.enCustomerAndFondsAndCalcExchangeRate Then
									oOposTransactionRow.SetFieldData("6M804", MakeInt(clOpos.enCurrencySelector.enFondsCurrency), False)
								ElseIf oDetails.ZahlungsWaehrung.Value = clOpos.enCurrencySelector.enCustomerAndHomeAndCalcExchangeRate Then
									oOposTransactionRow.SetFieldData("6M804", MakeInt(clOpos.enCurrencySelector.enHomeCurrency), False)
								End If

							ElseIf sCurrencyList.Count = 1 Then
								'There is a BUS with a uniq currency.
								If sCurrencyList.First.Equals(oFonds.AccountingMandator.HomeCurrency) Then
									oOposTransactionRow.SetFieldData("6M804", MakeInt(clOpos.enCurrencySelector.enHomeCurrency), False)
								ElseIf sCurrencyList.First.Equals(oFonds.AccountingMandator.Currency) Then
									oOposTransactionRow.SetFieldData("6M804", MakeInt(clOpos.enCurrencySelector.enFondsCurrency), False)
								Else
									'vv All other mandator currency
									Throw New mimevel.common.Exceptions.MimevelException("Bei fixiertem Wechselkurs darf die Auszahlung nur in Fonds oder Hauswährung erfolgen.")
								End If
							Else
								Throw New mimevel.common.Exceptions.MimevelException("Bei fixiertem Wechselkurs darf die Auszahlung nicht in zwei Währungen erfolgen.")
							End If

							' Rows are marked as not new and saved through their own
							' clRowObjectsBulk, separate from oDetails.BulkSave.
							oOposTransactionRow.WasNewRow = False
							oOposTransactionRow.SaveBulk(oBulkrowObjects)
						Next

						oBulkrowObjects.Save(DataBlock, Nothing, Nothing, True, Nothing)
					End If
				End If

			End Using
		End If

		Using oProg = oProgress.SubProgress(100, "")
			' The tax step runs only when BerechnungsEbene is "20" and a module exists. It uses
			' result transactions that have a contract number and a row status of ready or
			' prepared for adding, grouped per contract.
			If oDetails.BerechnungsEbene = "20" AndAlso Not oModule Is Nothing Then

				' -- Aktuell geht die Abrechnung von Einnahmen und Ausgaben nur an oberstem Vertragswert (Bandbreite Bestand bis Bestand)
				' -- Da das UG in Ihrer Vergangenheit für oberste Ebene Verlust eine Einnahme jährlich über mehrere Jahre
				' -- buchten, sind die Steuer Ausgaben auch ab dem Zeitpunkt gefordert. Aus diesem Grund ist es wichtig,
				' -- dass die Einnahmen, welche auf die Vorjahre Aufgefüllt werden, bereits einen eigenen Vertrag erhalten.
				Dim oContractTrans As New Dictionary(Of String, List(Of clFondsTransaction))
				Dim arrHoldings As New List(Of String)

				For Each oFondsTrans In oDetails.Ergebnis
					If Not String.IsNullOrEmpty(oFondsTrans.VertragsNr) AndAlso IsOneOf(oFondsTrans.Row.Status, clRowData.enRowStatus.enReady, clRowData.enRowStatus.enPreparedForAdding) Then
						If Not oContractTrans.ContainsKey(oFondsTrans.VertragsNr) Then
							oContractTrans.Add(oFondsTrans.VertragsNr, New List(Of clFondsTransaction)({oFondsTrans}))
						Else
							oContractTrans(oFondsTrans.VertragsNr).Add(oFondsTrans)
						End If

						If Not arrHoldings.Contains(oFondsTrans.BeteiligungsNr) Then arrHoldings.Add(oFondsTrans.BeteiligungsNr)
					End If


				Next

				' One progress unit per contract group.
				oProg.ProgressMax = oContractTrans.Count

				Dim oVBA = New clVBA(DataBlock, "clFondsCalcMassAction:TaxCalc")

				For Each oContractTransaction As KeyValuePair(Of String, List(Of clFondsTransaction)) In oContractTrans
					oProg.IncrementQuick(1)

					' -- Dont sort old Values and transactions, it is res-usefull for the module. They contains the new computed values.
					Dim oFondsValues As New clMyCollection(Of clFondsValue)(DataBlock)
					Dim oFondsTransaction As New clMyCollection(Of clFondsTransaction)(DataBlock)
					Dim oContractTransactions As New clMyCollection(Of clFondsTransaction)(DataBlock)

					oContractTransactions.AddRange(oContractTransaction.Value)

					' With AppendResults, contracts not in this run's cache are skipped.
					If Not oDetails.AppendResults OrElse oDetails.BewertungsCacheVT.ContainsKey(oContractTransaction.Key) Then
						' A module result of 1 or more stops the loop and removes the group count
						' from the outer progress. Otherwise the module output is completed by
						' FixTransactions, queued when booking, and appended to the results; a
						' user termination also ends the loop.
						If oModule.RunFondsTaxCalculation(DataBlock, oDetails, oDetails.GetContract(DataBlock, oContractTrans.Keys, oContractTransaction.Key), oDetails.GetHolding(DataBlock, arrHoldings, oDetails.GetContract(DataBlock, oContractTrans.Keys, oContractTransaction.Key).KundenNr), oFondsValues, oContractTransactions, oFondsTransaction, Nothing, Nothing) >= 1 Then
							oProgress.ProgressMax -= oContractTrans.Count
							Exit For
						Else
							oProgress.IncrementQuick(1)

							If oProgress.UserTerminated Then Exit For

							FixTransactions(oDetails, oFondsValues, oFondsTransaction, Nothing, bEinbuchen)

							oDetails.ResultAdd(oFondsValues)
							oDetails.ResultAdd(oFondsTransaction)
						End If
					End If

				Next

				' When booking, saves the tax output and adds new table 60 rows to Ergebnis.
				If bEinbuchen Then
					Dim aEvenRows = oDetails.BulkSave.Save(DataBlock, Nothing, Nothing, True, Nothing)
					oDetails.Ergebnis.AddRange((From oRow As clRowData In aEvenRows Where oRow.TableID = "60" AndAlso Not oDetails.Ergebnis.Exists(Function(f) f.Identifier = oRow.Identifier) Select New clFondsTransaction(DataBlock, oRow)))
				End If

			Else
				oProg.Done(True)
			End If
		End Using

		Return nSum
	End Function

	''' <summary>
	''' Completes module output with defaults: transaction set, dates from Buchungsdatum, owner, VAT
	''' 0, currency EUR, reason from Anlass, and the Settings.UID stamp. Only with bSave does it
	''' queue rows: transactions if non-zero or zero bookings are allowed, share transactions with a
	''' non-zero ShareCount, and every value. oFondsTransactions must not be Nothing; each caller
	''' here passes a new collection.
	''' </summary>
	Public Shared Sub FixTransactions(ByVal oDetails As clFondsCalcItem, oFondsValues As clMyCollection(Of clFondsValue), oFondsTransactions As clMyCollection(Of clFondsTransaction), oShareTransactions As clMyCollection(Of clShareTransaction), bSave As Boolean)

		If Not oFondsTransactions.IsEmpty Then
			For i = oFondsTransactions.myLBound To oFondsTransactions.myUBound
				Dim oFondsTransaction As clFondsTransaction = oFondsTransactions(i)

				oFondsTransaction.TransactionSet = oDetails.TransaktionsID
				If oFondsTransaction.TransactionDate Is Nothing Then oFondsTransaction.TransactionDate = oDetails.Buchungsdatum
				If oFondsTransaction.DocumentDate Is Nothing Then oFondsTransaction.DocumentDate = oDetails.Buchungsdatum
				If mdTypes.MakeText(oFondsTransaction.TransactionFonds) = "" Then oFondsTransaction.TransactionFonds = oDetails.Owner
				'GetMwStSatz
				If MakeInt(oFondsTransaction.VAT) = 0 Then oFondsTransaction.VAT = 0
				If String.IsNullOrEmpty(oFondsTransaction.TransactionCurrency) Then oFondsTransaction.TransactionCurrency = "EUR"

				' Reason always ends up equal to the run's Anlass.
				If Not oDetails.Anlass = oFondsTransaction.Reason Then oFondsTransaction.Reason = oDetails.Anlass

				oFondsTransaction.FillRowFromProperties()
				If oFondsTransaction.FieldIsEmpty("60724", Nothing) Then oFondsTransaction.SetField(New clRowData.clFieldData("60724", Settings.UID))

				If bSave Then

					If oFondsTransaction.TransactionValue <> 0 OrElse oDetails.NullBuchungenEinbuchen Then oFondsTransaction.SaveBulk(oDetails.BulkSave)
				End If
			Next
		End If

		' Share transactions are optional and may be Nothing.
		If oShareTransactions IsNot Nothing AndAlso Not oShareTransactions.IsEmpty Then
			For i = oShareTransactions.myLBound To oShareTransactions.myUBound
				Dim oShareTransaction As clShareTransaction = oShareTransactions(i)

				oShareTransaction.TransactionSet = oDetails.TransaktionsID
				If oShareTransaction.TransactionDate Is Nothing Then oShareTransaction.TransactionDate = oDetails.Buchungsdatum
				If mdTypes.MakeText(oShareTransaction.Owner) = "" Then oShareTransaction.Owner = oDetails.Owner

				oShareTransaction.FillRowFromProperties()
				If oShareTransaction.FieldIsEmpty("8A724", Nothing) Then oShareTransaction.SetField(New clRowData.clFieldData("8A724", Settings.UID))

				If bSave AndAlso If(oShareTransaction.ShareCount, 0) <> 0 Then oShareTransaction.SaveBulk(oDetails.BulkSave)
			Next
		End If

		If oFondsValues IsNot Nothing AndAlso Not oFondsValues.IsEmpty Then
			For i = oFondsValues.myLBound To oFondsValues.myUBound
				Dim oFondsValue As clFondsValue = oFondsValues(i)

				oFondsValue.Transaction = oDetails.TransaktionsID
				If oFondsValue.BuchungsDatum Is Nothing Then oFondsValue.BuchungsDatum = oDetails.Buchungsdatum
				If mdTypes.MakeText(oFondsValue.Owner) = "" Then oFondsValue.Owner = oDetails.Owner

				oFondsValue.FillRowFromProperties()
				If oFondsValue.FieldIsEmpty("G07B0", Nothing) Then oFondsValue.SetField(New clRowData.clFieldData("G07B0", Settings.UID))

				If bSave Then oFondsValue.SaveBulk(oDetails.BulkSave)
			Next
		End If

	End Sub

	''' <summary>
	''' Correction bucket for exact distribution: values sharing one rounded Bewertung, that weight,
	''' the precalculated rounding steps and the correction steps applied so far.
	''' </summary>
	Private Class dHondt
		Public SortValueFull As Decimal
		Public Steps As Integer = 0

		Public Trans As New List(Of clFondsValue)

		Public PreCalculatedSteps As Long

		''' <summary>
		''' Increment rank: weight divided by (correction steps + 1), the d'Hondt divisor sequence.
		''' </summary>
		Public Function SortValueForIncrement() As Decimal
			Return Math.Abs(SortValueFull) / (Math.Abs(Steps) + 1)
		End Function
		Public Function SortValueForDecrement() As Decimal
			' Decrement rank: weight per step held. Zero held steps returns Decimal.MaxValue, so
			' such a group comes last in the ascending order.
			If PreCalculatedSteps + Steps = 0 Then Return Decimal.MaxValue
			Return Math.Abs(SortValueFull) / Math.Abs(PreCalculatedSteps + Steps)
		End Function
	End Class

	''' <summary>
	''' Processes one identifier per WorkItem call. All runners share the clFondsCalcItem with its
	''' caches, result lists and BulkSave.
	''' </summary>
	Public Class clFondsCalcMassActionRunner
		Inherits clMassActionGeneric(Of clRowIdentifier, clFondsCalcItem).clMassActionRunner

		Private oDetails As clFondsCalcItem
		Private oFonds As clFonds
		Private oFondsCosts As clMyCollection(Of clFondsCosts)
		Private CalcScript As Func(Of BaseScript.FetchDataDelegate, Object)
		Private ModulParameter As Dictionary(Of String, Object)

		''' <summary>
		''' The formula script is built only for formula type with a non-empty formula; otherwise
		''' CalcScript stays Nothing and WorkItem skips CalcFormula. The fund and its costs are
		''' loaded once per runner.
		''' </summary>
		Public Sub New(oMassAction As clFondsCalcMassAction, oAdditionalInfos As clFondsCalcItem, lNumber As Integer, Optional oSetIds() As clRowIdentifier = Nothing)
			MyBase.New(oMassAction, lNumber, False, oSetIds)

			oDetails = oAdditionalInfos
			If IsNotEmpty(oDetails.BerechnungsFormel) Then
				If oDetails.Typ.Value = enGewinnCalcType.enFormula Then
					Dim oScript = New clSingleLineScript(New clVBA(Datablock, "clContract:GetBewertungsValue"), clReportEventHandler.FixExpression(oDetails.BerechnungsFormel, "FetchData", Nothing), "", "eAgentur.mdBaseScripts.BaseScript")
					CalcScript = Function(FetchData As BaseScript.FetchDataDelegate) oScript.Execute(Datablock, FetchData)
				End If
			End If
			oFonds = GetFonds(Datablock, oDetails.Owner)
			oFondsCosts = oFonds.GetFondsCosts()
		End Sub

		''' <summary>
		''' Returns the item's transaction collection, an empty one for skipped items, or Nothing
		''' when the module reports a non-zero result.
		''' </summary>
		Public Overrides Function WorkItem(oItem As clRowIdentifier) As Object

			Dim oValues As New clMyCollection(Of clFondsValue)(Datablock)
			Dim oFondsTransaction As New clMyCollection(Of clFondsTransaction)(Datablock)
			Dim oShareTransaction As New clMyCollection(Of clShareTransaction)(Datablock)
			Dim oBew As clBewertungsValue = Nothing

			' The cache is chosen by BerechnungsEbene. A missing key is tolerated only for import
			' type and is rethrown otherwise.
			Try
				If oDetails.BerechnungsEbene = "20" Then
					oBew = oDetails.BewertungsCacheVT(oItem.Key)
				Else
					oBew = oDetails.BewertungsCacheBN(oItem.Key)
				End If
			Catch ex As System.Collections.Generic.KeyNotFoundException
				If oDetails.Typ.Value = enGewinnCalcType.enImport Then
					Return oFondsTransaction
				Else
					Throw
				End If
			End Try

			' With AppendResults, an item whose owner and contract or holding number already
			' appear in Werte is refused.
			If oDetails.AppendResults AndAlso oDetails.Werte.Exists(Function(v) v.Owner = oItem.Owner AndAlso ((oItem.TableID = "20" AndAlso v.VertragsNr = oItem.Key) OrElse oItem.TableID = "80" AndAlso v.BeteiligungsNr = oItem.Key)) Then
				Throw New mimevel.common.Exceptions.MimevelException("AppendResults is only allowed for contracts which are not already in result")
			End If

			' The holding stays locked for the whole item and is unlocked in Finally, also on
			' early returns.
			oDetails.LockHolding(oBew.Holding)
			Try
				' Rebinds the cached holding and contract, which GetBewertungsValues created
				' without a data block, to this runner's Datablock.
				oBew.SetDataBlock(Datablock)

				' With Methode enCode no value is built here, and only the module produces output.
				If oDetails.Methode <> enGewinnCalcMode.enCode Then

					' -- Resultat zu Transaction umschreiben.
					If oBew.StartDate IsNot Nothing Then
						' The formula result is recorded before CalcZinsTage, so it counts.
						' Without a StartDate neither runs and Value is not recalculated.
						If CalcScript IsNot Nothing Then oBew.CalcFormula(Datablock, CalcScript, oDetails, oValues, oFondsTransaction, oShareTransaction)
						oBew.CalcZinsTage(oDetails.Enddatum.Value, oDetails.Methode, oDetails.BerechnungNurPositiv)
					End If

					' WerteNurMitBewertung drops an item with zero Bewertung before any value is
					' created.
					If oDetails.WerteNurMitBewertung AndAlso oBew.Value = 0 Then Return oFondsTransaction

					Dim oFondsValue As clFondsValue = oValues.add_Special
					With oFondsValue
						.Bewertung = oBew.Value
						.VertragsNr = oBew.VertragsNr
						.BeteiligungsNr = oBew.BeteiligungsNr
						.Owner = oDetails.Owner
						.BuchungsDatum = oDetails.Buchungsdatum
						.WertArt = oDetails.WertArt
						.WertArtZusatz = oDetails.WertArtZusatz
						.Anlass = oDetails.Anlass
						.BewertungStartDatum = oBew.StartDate
						.BewertungEndeDatum = oBew.StopDate
						If oDetails.Run IsNot Nothing Then .Periode = oDetails.Run.Period

						' The remark marks items without a start date, and dynamic start dates
						' earlier than Startdatum as a recalculation from contract start or from
						' that date.
						If oBew.StartDate Is Nothing Then
							.BuchungsText = oDetails.Name & " (nicht berechnet, leeres Startdatum)"
						ElseIf oDetails.DynamischesStartDatum AndAlso oBew.StartDate < oDetails.Startdatum Then
							.BuchungsText = oDetails.Name & " (Nachberechnung ab " & If(oBew.FirstCalculation, "Vertragsbeginn", oBew.StartDate.Value.ToString("dd.MM.yyyy")) & ")"
						Else
							.BuchungsText = oDetails.Name
						End If

						.Transaction = oDetails.TransaktionsID

						If oDetails.ZinsSatz IsNot Nothing Then .BewertungProzent = oDetails.ZinsSatz

						' A contract's individual rate wins; without one, the general ZinsSatz is
						' kept.
						If oDetails.IndividuellerZinssatz Then
							.BewertungProzent = oDetails.GetZinsSatzNullable(oBew.Contract)
							If Not .BewertungProzent.HasValue AndAlso oDetails.ZinsSatz IsNot Nothing Then .BewertungProzent = oDetails.ZinsSatz
						End If

						' The rate is scaled to the period and applied per interest day. With
						' ZinsSatz 5, ZinsTageGesamt 180 and ZinsTageJahr 360 it becomes 2.5, and
						' a Bewertung of 1,800,000 yields 1,800,000 × 2.5 × 0.01 / 180 = 250.
						If .BewertungProzent IsNot Nothing Then
							.BewertungProzent = (.BewertungProzent.Value * oDetails.ZinsTageGesamt) / oDetails.ZinsTageJahr
							.BuchungsSumme = oDetails.RoundValue(((MakeDecimal(.Bewertung, Nothing)) * .BewertungProzent.Value * 0.01D) / oDetails.ZinsTageGesamt)
						ElseIf oDetails.Typ.Value = enGewinnCalcType.enTransaction Then
							.BewertungProzent = 100
						ElseIf oDetails.Typ.Value = enGewinnCalcType.enImport Then
							.BuchungsSumme = .Bewertung.Value
							.BewertungProzent = 100
						End If

					End With

				End If

				Dim oModule = oDetails.GetModule(Datablock)
				' A non-zero module result drops this item: nothing is completed, queued or added
				' to the results.
				If oModule IsNot Nothing AndAlso oModule.RunFondsCalculation(Datablock, oDetails, oBew.Contract, oBew.Holding, oValues, oFondsTransaction, Nothing, oShareTransaction, oFondsCosts) <> 0 Then
					Return Nothing
				End If

				' Defaults are filled and, outside test mode, rows are queued before the item's
				' output joins the shared results.
				FixTransactions(oDetails, oValues, oFondsTransaction, oShareTransaction, Not TestMode)

				'zu Ergebnis übertragen..
				oDetails.ResultAdd(oFondsTransaction)
				oDetails.ResultAdd(oValues)

			Finally
				oDetails.UnlockHolding(oBew.Holding)
			End Try

			Return oFondsTransaction

		End Function

		''' <summary>
		''' Day-weighted valuation of one contract or one holding. CalcZinsTage folds the dated
		''' records into Value. A holding's Contracts list holds its contract valuations, whose
		''' Values are added to the holding's own.
		''' </summary>
		Public Class clBewertungsValue

			'Eine Bewertung
			'Memo: Contract nun voll qualifiziert


			Public StartDate As Date?
			Public FirstCalculation As Boolean = False
			Public StopDate As Date


			Public Value As Decimal


			''' <summary>
			''' With UseLimit set, ordinary records no longer raise the limit balance; only limit
			''' records do, and the effective balance is the smaller of the two.
			''' </summary>
			Public UseLimit As Boolean
			Private List As New List(Of Record)
			Friend Contract As clContract
			Friend Holding As clHolding
			Public VertragsNr As String
			Public BeteiligungsNr As String

			Public Contracts As New List(Of clBewertungsValue)

			Private Class Record
				Public [Date] As Date
				Public Value As Decimal
				Public Limit As Boolean
			End Class

			''' <summary>
			''' Runs the formula with a FetchData function that answers reserved object names, or
			''' field IDs from contract, holding, details or run. The result is recorded at
			''' StartDate, which must be set.
			''' </summary>
			Friend Sub CalcFormula(DataBlock As clDataBlock, CalcScript As Func(Of BaseScript.FetchDataDelegate, Object), oDetails As clFondsCalcItem, oFondsValues As clMyCollection(Of clFondsValue), oFondsTransactions As clMyCollection(Of clFondsTransaction), oShareTransactions As clMyCollection(Of clShareTransaction))
				' die funktion FetchData wird an das Script übergeben. Die übergebene Funktion wird aus einers anderen Sicht ausgeführt. Zusätzliche Parameter können somit zur Steuerung nicht übergeben werden.
				' Das geht nur über felder die zuvor zugewiesen wurden (StopDate....)

				Dim oData = Function(f As String) As Object
								Select Case f.ToLower

									Case "overtrag"
										Return Contract
									Case "obet"
										Return Holding
									Case "obeteiligung"
										Return Holding
									Case "oparams"
										Return oDetails
									Case "odetails"
										Return oDetails
									Case "ovalue"
										Return Me
									Case "ofondsvalues"
										Return oFondsValues
									Case "ofondstransactions"
										Return oFondsTransactions
									Case "osharetransactions"
										Return oShareTransactions
									Case Else
										' Other names are looked up as fields. Unknown names abort
										' the run, and fields of other tables return Nothing.
										Dim oField As mdFieldmap.FieldMap.Entry = FieldMap.FieldLookup(f)
										If oField Is Nothing Then Throw New mimevel.common.Exceptions.MimevelException("mdFondsCalc: Feld " & f & " in oDetails.BerechnungsFormel wurde nicht gefunden. Formel: " & vbCrLf & oDetails.BerechnungsFormel & vbCrLf)
										Select Case oField.Table.TableID
											Case "20"
												Return Contract.GetField(oField.FieldID, DataBlock)
											Case "80"
												Return Holding.GetField(oField.FieldID, DataBlock)
											Case "6I"
												Return oDetails.GetField(oField.FieldID, DataBlock)
											Case "6H"
												Return oDetails.Run.GetField(oField.FieldID, DataBlock)
											Case Else
												Return Nothing
										End Select
								End Select
							End Function

				Dim nValue As Decimal = MakeDecimal(CalcScript(oData), Nothing)
				Me.AddRecord(nValue, Me.StartDate.Value, False)

			End Sub

			Friend Sub AddRecord(ByVal nValue As Decimal, ByVal dDate As Date, bLimit As Boolean)
				List.Add(New Record With {.Value = nValue, .Date = dDate, .Limit = bLimit})
			End Sub

			''' <summary>
			''' Value is the sum of balance changes × DateDiffForFondsCalc(change date, StartDate,
			''' period end, method). Without limit, +1000 then +500 give 1000×d1 + 500×d2. With
			''' UseLimit, ordinary 1000 then limit 600 give min(1000,0) = 0 first, which is skipped,
			''' then 600×d2.
			''' </summary>
			Public Sub CalcZinsTage(ByVal dPeriodeEnde As Date, ByVal lMethod As enGewinnCalcMode,
									bOnlyPositive As Boolean)
				Dim nTage As Decimal = 0
				Dim nMinDecimalLimit As Decimal = 0
				Dim nAddMaxDecimalLimitForVz As Decimal = 0
				Dim nLastTagMax As Decimal = 0

				For Each oRecord In From oV In List Order By oV.Date

					If oRecord.Limit Then
						nMinDecimalLimit += oRecord.Value
					Else
						nAddMaxDecimalLimitForVz += oRecord.Value
						If Not UseLimit Then nMinDecimalLimit += oRecord.Value
					End If

					Dim nMaxDecimalLimit As Decimal = Math.Min(nAddMaxDecimalLimitForVz, nMinDecimalLimit)

					' bOnlyPositive clamps the balance at zero, so negative balances contribute
					' nothing.
					If bOnlyPositive Then nMaxDecimalLimit = Math.Max(0, nMaxDecimalLimit)

					Dim nDayValue = nMaxDecimalLimit - nLastTagMax

					nLastTagMax = nMaxDecimalLimit
					If nDayValue = 0 Then Continue For

					nTage += nDayValue * DateDiffForFondsCalc(oRecord.Date, StartDate.Value, dPeriodeEnde, lMethod)
				Next
				' If the valuation stops before the period end, the last balance is taken off
				' again from the day after StopDate.
				If StopDate < dPeriodeEnde Then
					nTage += (-nLastTagMax) * DateDiffForFondsCalc(StopDate.AddDays(1), StartDate.Value, dPeriodeEnde, lMethod)
				End If
				Value = nTage

				' Child valuations are recalculated with the same arguments and added to this
				' Value.
				If Contracts IsNot Nothing Then
					For Each oValueDetail In Contracts
						oValueDetail.CalcZinsTage(dPeriodeEnde, lMethod, bOnlyPositive)
						Value += oValueDetail.Value
					Next
				End If
			End Sub

			Friend Sub SetDataBlock(ByVal DataBlock As clDataBlock)
				If Holding IsNot Nothing Then
					Holding.SetDataBlock(DataBlock)
				End If

				If Contract IsNot Nothing Then
					Contract.SetDataBlock(DataBlock)
				End If

			End Sub

		End Class

		''' <summary>
		''' Loads holdings and contracts of the selected keys with their computed start and end
		''' dates, builds one valuation per holding and per contract, fills their records per
		''' calculation type, and stores both dictionaries on oDetails.
		''' </summary>
		Friend Shared Sub GetBewertungsValues(ByVal DataBlock As clDataBlock, oDetails As clFondsCalcItem, ByVal arrRI As IEnumerable(Of clRowIdentifier))

			'Haupt Select
			Dim HValue_VtrNr As New Dictionary(Of String, clBewertungsValue)
			Dim HValue_BetNr As New Dictionary(Of String, clBewertungsValue)

			' Start and stop come from the configured fields. Without a start field a fixed
			' literal is used; without a stop field NULL is used, which the CASE below replaces
			' with @UntilDate.
			Dim sStartValue As String = If(oDetails.FieldStart Is Nothing, "'19000101'", oDetails.FieldStart.GetSQL)
			Dim sStopValue As String = If(oDetails.FieldStop Is Nothing, "NULL", oDetails.FieldStop.GetSQL)

			Dim allHoldingFields As New clSQLQueryNew.clFieldList(xtbl.BN.Table.Fields)
			Dim allContractFields As New clSQLQueryNew.clFieldList(xtbl.VT.Table.Fields)


			' End date is the earlier of the stop value and @UntilDate. Start is the later of the
			' start field and either @FromDate or, with DynamischesStartDatum, the day after the
			' last booking of this WertArt per holding or per contract; no earlier booking sets
			' the flag column to -1. The ordering by holding then contract is what the reader loop
			' relies on.
			Dim sql = <sql>
					SELECT <%= allHoldingFields.GetSQL %>, <%= allContractFields.GetSQL %>
						, BR_EndDatum              = (CASE WHEN <%= sStopValue %> &lt; @UntilDate THEN <%= sStopValue %> ELSE @UntilDate END) -- Min, override NULL

					<%= If(Not oDetails.DynamischesStartDatum,
						<fields>
						, BR_StartDatum            = (CASE WHEN @FromDate        >= <%= sStartValue %> THEN @FromDate        ELSE <%= sStartValue %> END) -- Max, preserve NULL
						, BR_DynamischesStartDatum = 0
						</fields>,
						<fields info="wenn der letzte Lauf vorhanden ist und nach dem Vertragsstart liegt, dann nimmt man den Tag nach dem letzten Lauf, FirstRun kommt nur 1x">
  						, BR_StartDatum            = (CASE WHEN WE_BuchungsDatum >= <%= sStartValue %> THEN WE_BuchungsDatum ELSE <%= sStartValue %> END) -- Max, preserve NULL
						, BR_DynamischesStartDatum = (CASE WHEN WE_BuchungsDatum IS NULL THEN -1 ELSE 0 END) -- First Calculation
						</fields>) %>

					FROM Fonds_BN_Beteiligungen WITH (NOLOCK)
					INNER JOIN Agentur_VT_Vertraege WITH (NOLOCK) ON VT_MgNr = BN_BetNr AND VT_Owner = BN_Owner

					<%= If(Not oDetails.DynamischesStartDatum, Nothing,
						   If(oDetails.BerechnungsEbene <> "20",
									<join info="bei Beteiligungen wird das dyn. Startdatum immer für die gesamte Beteiligung gezogen">
					LEFT JOIN (SELECT WE_BetNr     , WE_Owner, WE_BuchungsDatum = MAX(WE_BuchungsDatum) + 1 FROM Fonds_WE_Werte WITH (NOLOCK) WHERE WE_Owner = @Owner And WE_WertArt = @ValueType GROUP BY WE_BetNr     , WE_Owner) Fonds_WE_Werte_BN ON WE_BetNr = BN_BetNr           AND WE_Owner = BN_Owner
							</join>,
									<join info="bei Verträgen wird das dyn. Startdatum für jeden Vertrag getrennt gezogen">
					LEFT JOIN (SELECT WE_VertragsNr, WE_Owner, WE_BuchungsDatum = MAX(WE_BuchungsDatum) + 1 FROM Fonds_WE_Werte WITH (NOLOCK) WHERE WE_Owner = @Owner AND WE_WertArt = @ValueType GROUP BY WE_VertragsNr, WE_Owner) Fonds_WE_Werte_VT ON WE_VertragsNr = VT_VertragsNr AND WE_Owner = VT_Owner
							</join>
							)) %>
					<%= If(oDetails.BerechnungsEbene <> "20",
									<where>
					WHERE BN_Owner = @Owner AND VT_Owner = @Owner AND BN_BetNr IN (SELECT Id FROM @ArrayID)
							</where>,
									<where>
					WHERE BN_Owner = @Owner AND VT_Owner = @Owner AND VT_VertragsNr IN (SELECT Id FROM @ArrayID)
							</where>
						) %>
					<%= If(oDetails.Typ.HasValue AndAlso oDetails.Typ.Value = enGewinnCalcType.enTransaction AndAlso oDetails.QuellTransaktion.HasValue,
						   If(oDetails.BerechnungsEbene <> "20",
									<transaction>
					AND BN_BetNr IN (SELECT WE_BetNr FROM Fonds_WE_Werte WHERE WE_Owner = @Owner AND WE_Transaction = @Transaction)
								</transaction>,
									<transaction>
					AND VT_VertragsNr IN (SELECT WE_VertragsNR FROM Fonds_WE_Werte WHERE WE_Owner = @Owner AND WE_Transaction = @Transaction)
								</transaction>
							),
									<transaction></transaction>
						) %>

					ORDER BY BN_BetNr, VT_VertragsNr
				</sql>.Value

			Dim aParameter As New List(Of Data.Common.DbParameter)
			aParameter.Add(DBLayer.NewParameter("@Owner", oDetails.Owner))
			aParameter.Add(DBLayer.NewParameter("@FromDate", oDetails.Startdatum.Value))
			aParameter.Add(DBLayer.NewParameter("@UntilDate", oDetails.Enddatum.Value))
			aParameter.Add(DBLayer.NewParameter("@ValueType", oDetails.WertArt))
			' @ArrayID carries holding or contract keys, depending on BerechnungsEbene.
			aParameter.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayID", From ri In arrRI Select ri.Key))
			If oDetails.Typ.HasValue AndAlso oDetails.Typ.Value = enGewinnCalcType.enTransaction AndAlso oDetails.QuellTransaktion.HasValue Then aParameter.Add(DBLayer.NewParameter("@Transaction", oDetails.QuellTransaktion.Value))

			Using oReader = DataBlock.ExecLayer.ExecuteDataReader(sql, aParameter, Nothing, True, True, -1, CommandBehavior.SequentialAccess)

				Dim oValues(oReader.FieldCount - 1) As Object
				Dim allFields As New clRowData.clFieldList
				' Columns are split by table: holding fields up to the first table 20 column,
				' contract fields up to the first 6I column, helper columns after that. The helper
				' columns are read as 6I805 start, 6I807 stop and 6I806 first-calculation flag.
				allFields.AddRange(oReader)

				Dim nContractStartFieldsIndex As Integer = allFields.FindIndex(Function(f) f IsNot Nothing AndAlso f.TableID = "20")
				Dim nHelperStartFieldsIndex As Integer = allFields.FindIndex(Function(f) f IsNot Nothing AndAlso f.TableID = "6I")

				Dim holdingFields As New clRowData.clFieldList
				Dim contractFields As New clRowData.clFieldList
				Dim helperFields As New clRowData.clFieldList

				holdingFields.AddRange(allFields.ToArray, 0, nContractStartFieldsIndex)
				contractFields.AddRange(allFields.ToArray, nContractStartFieldsIndex, nHelperStartFieldsIndex - nContractStartFieldsIndex)
				helperFields.AddRange(allFields.ToArray, nHelperStartFieldsIndex, allFields.Count - nHelperStartFieldsIndex)

				Dim ArrayCop = Function(arr As Object(), nStart As Integer, nCount As Integer) As Object()
								   Dim ArrOut(nCount - 1) As Object
								   Array.Copy(arr, nStart, ArrOut, 0, nCount)
								   Return ArrOut
							   End Function

				Dim oLastBeteiligung As clBewertungsValue = Nothing
				Dim oNewVertrag As clBewertungsValue

				While oReader.Read

					oReader.GetValues(oValues)

					Dim oHoldingRow = New clRowData(holdingFields, ArrayCop(oValues, 0, nContractStartFieldsIndex))
					Dim oContractRow = New clRowData(contractFields, ArrayCop(oValues, nContractStartFieldsIndex, nHelperStartFieldsIndex - nContractStartFieldsIndex))
					Dim oHelperRow = New clRowData(helperFields, ArrayCop(oValues, nHelperStartFieldsIndex, oReader.FieldCount - nHelperStartFieldsIndex))

					' A new holding valuation starts whenever the holding number changes between
					' consecutive rows; Add throws on a repeated holding or contract number.
					If oLastBeteiligung Is Nothing OrElse oLastBeteiligung.BeteiligungsNr <> oHoldingRow.Key Then

						oLastBeteiligung = New clBewertungsValue
						oLastBeteiligung.Holding = New clHolding(Nothing, oHoldingRow)
						oLastBeteiligung.BeteiligungsNr = oLastBeteiligung.Holding.BetNr
						oLastBeteiligung.StartDate = oHelperRow.FieldData("6I805", Nothing).ValueDateNullable
						oLastBeteiligung.StopDate = oHelperRow.FieldData("6I807", Nothing).ValueDate
						oLastBeteiligung.FirstCalculation = True

						HValue_BetNr.Add(oLastBeteiligung.BeteiligungsNr, oLastBeteiligung)
					End If

					oNewVertrag = New clBewertungsValue
					oNewVertrag.Holding = oLastBeteiligung.Holding
					oNewVertrag.BeteiligungsNr = oLastBeteiligung.Holding.BetNr

					oNewVertrag.Contract = New clContract(Nothing, oContractRow)
					oNewVertrag.VertragsNr = oNewVertrag.Contract.VertragsNr
					oNewVertrag.StartDate = oHelperRow.FieldData("6I805", Nothing).ValueDateNullable
					oNewVertrag.StopDate = oHelperRow.FieldData("6I807", Nothing).ValueDate
					oNewVertrag.FirstCalculation = oHelperRow.FieldData("6I806", Nothing).ValueBoolean

					HValue_VtrNr.Add(oNewVertrag.VertragsNr, oNewVertrag)
					' The holding's range spans its contracts: earliest start, latest stop, and
					' FirstCalculation only while every contract is a first calculation.
					oLastBeteiligung.Contracts.Add(oNewVertrag)

					'Value von der Beteiligung muss die größte Start Range haben, alle Verträge müssen die Gleiche Start- und Stopprange haben.
					'Start
					If oLastBeteiligung.StartDate Is Nothing OrElse oLastBeteiligung.StartDate > oNewVertrag.StartDate Then
						oLastBeteiligung.StartDate = oNewVertrag.StartDate
					End If

					'Stop
					'Die StopDate ist auf Beteiligungsebene die spätese Date aus allen Verträgen.
					If oLastBeteiligung.StopDate < oNewVertrag.StopDate Then
						oLastBeteiligung.StopDate = oNewVertrag.StopDate
					End If

					If Not oNewVertrag.FirstCalculation Then oLastBeteiligung.FirstCalculation = oNewVertrag.FirstCalculation

				End While

			End Using

			' Records are filled per type. Saldo adds a second pass with limit records when
			' SaldoLimitType is positive.
			Select Case oDetails.Typ.Value
				Case enGewinnCalcType.enField
					CalcValues(DataBlock, oDetails, HValue_BetNr, HValue_VtrNr, False, Nothing, Nothing)
				Case enGewinnCalcType.enSaldo
					CalcValues(DataBlock, oDetails, HValue_BetNr, HValue_VtrNr, False, oDetails.SaldoType.Value, Nothing)
					If oDetails.SaldoLimitType.HasValue AndAlso oDetails.SaldoLimitType.Value > 0 Then CalcValues(DataBlock, oDetails, HValue_BetNr, HValue_VtrNr, True, oDetails.SaldoLimitType.Value, Nothing)
				Case enGewinnCalcType.enValues, enGewinnCalcType.enTransaction
					CalcValues(DataBlock, oDetails, HValue_BetNr, HValue_VtrNr, False, Nothing, Nothing)
				Case enGewinnCalcType.enShareType
					CalcValues(DataBlock, oDetails, HValue_BetNr, HValue_VtrNr, False, Nothing, oDetails.ShareType)
				Case enGewinnCalcType.enImport
					' Import asks for values in a dialog on a fresh data block. Each imported
					' amount is recorded at Startdatum on its contract, or on its holding when the
					' contract is unknown.
					Dim oImportDlg As frmWerteFondsCalcImport = frmWerteFondsCalcImport.CreateInstance(New clDataBlock(DataEngineFactory("clFondCalcMassAction"), New clCache, "clFondCalcMassAction"), Form.ActiveForm, New clRowIdentifier(oDetails.Owner, oDetails.Owner, xtbl.PR.Table), oDetails, HValue_BetNr.Keys.ToList, HValue_VtrNr.Keys.ToList)
					If oImportDlg Is Nothing Then
						If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
							Throw New mimevel.common.Exceptions.MimevelException($"Fehler beim Erstellen des WerteImportDialogs. Es ist der Gesellschaftsmodus aktiviert. Ist beim Produkt {oDetails.Owner} keine Gesellschaft gespeichert?")
						Else
							Throw New mimevel.common.Exceptions.MimevelException("Fehler beim Erstellen des WerteImportDialogs.")

						End If
					End If
					oImportDlg.RunDialog()

					For Each oImportBewertung In oImportDlg.mTransactions.BaseList
						Dim sHoldingNr As String = oImportBewertung.BeteiligungsNr
						' An imported holding number missing from HValue_BetNr throws
						' KeyNotFoundException.
						Dim oBewertung As clBewertungsValue = HValue_BetNr(sHoldingNr)
						oBewertung.UseLimit = False

						If oImportBewertung IsNot Nothing Then
							Dim sContractNr As String = mdTypes.MakeText(oImportBewertung.VertragsNr)
							If IsNotEmpty(sContractNr) Then
								Dim oContractBewertung As clBewertungsValue = Nothing
								If HValue_VtrNr.TryGetValue(sContractNr, oContractBewertung) Then
									oContractBewertung.UseLimit = False
									oBewertung = oContractBewertung
								End If
							End If

							If oBewertung.StartDate IsNot Nothing Then
								If Not (oBewertung.StopDate < oBewertung.StartDate) Then
									' -- Bei sehr alten Werten bricht die Import Berechnung, weil StartDate der Holding vorverlegt wird
									Dim nValuesed As Decimal = oImportBewertung.BuchungsSumme.Value
									Dim nStartDate As Date = oDetails.Startdatum.Value
									oBewertung.AddRecord(nValuesed, nStartDate, False)
								End If
							End If
						End If
					Next

			End Select

			' These caches replace any earlier ones; GetUebertragungen, WorkItem and FinalStep
			' read them.
			oDetails.BewertungsCacheVT = HValue_VtrNr
			oDetails.BewertungsCacheBN = HValue_BetNr

		End Sub

		''' <summary>
		''' Works only when BerechnungsEbene is "20". It loads transfers of the cached contracts
		''' within the period and separates the unpaid ones.
		''' </summary>
		Friend Shared Sub GetUebertragungen(ByVal dataBlock As clDataBlock, oDetails As clFondsCalcItem, ByVal oList As IEnumerable(Of clRowIdentifier))

			If oDetails.BerechnungsEbene = "20" Then
				Dim sfo As String = "6T800"
				Dim sat As String = "6T800"

				' The transfer date fields compared with Startdatum and Enddatum follow FIDStart
				' and FIDStop, and default to 6T800 for both sides.
				If "20822".Equals(oDetails.FIDStart) Then
					sfo = "6T801"
				ElseIf "20823".Equals(oDetails.FIDStart) Then
					sfo = "6T802"
				End If

				If "20807".Equals(oDetails.FIDStop) Then
					sat = "6T801"
				ElseIf "20824".Equals(oDetails.FIDStop) Then
					sat = "6T802"
				End If

				oDetails.Uebertragungen = clUebertragung.GetUebertragungen(dataBlock, oDetails.BewertungsCacheVT.Values.Select(Function(v) v.Contract.Identifier), True, True).Where(Function(u) u.GetFieldData(sfo, Nothing).ValueDate >= oDetails.Startdatum.Value AndAlso u.GetFieldData(sat, Nothing).ValueDate <= oDetails.Enddatum.Value).ToList
				oDetails.UebertragungenUnentgeltlich = oDetails.Uebertragungen.Where(Function(u) IsOneOf(u.Typ, clUebertragung.GetTransferTypes(dataBlock, clUebertragung.enTransferPayType.enNonPayed).ToArray)).ToList()
			End If
		End Sub

		''' <summary>
		''' Adds dated records to the valuations, using one query per calculation type. Every query
		''' returns holding number, contract number, amount, date and a warning column;
		''' FetchSumValueFromReader gives the factor for each row.
		''' </summary>
		Private Shared Sub CalcValues(ByVal DataBlock As clDataBlock, oDetails As clFondsCalcItem,
									  ByVal dictBN As Dictionary(Of String, clBewertungsValue),
									  ByVal dictVT As Dictionary(Of String, clBewertungsValue),
									  bLimit As Boolean, nSaldo As clContract.enSaldoArt, strShareType As String)
			Dim aParameter As New List(Of Data.Common.DbParameter)

			'nicht dynamisch errechnen, da immer von Fremdquelle immer alle bis UntilDate errechnet werden müssen.
			aParameter.Add(DBLayer.NewParameter("@Owner", oDetails.Owner))
			' Fixed early and late fallback dates apply when Startdatum or Enddatum is empty.
			aParameter.Add(DBLayer.NewParameter("@StartDate", If(oDetails.Startdatum, #1/1/1900#)))
			aParameter.Add(DBLayer.NewParameter("@UntilDate", If(oDetails.Enddatum, #12/31/2999#)))

			aParameter.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayHoldingNo", dictBN.Keys))
			aParameter.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayContractNo", dictVT.Keys))

			Dim sSumSql As String = ""
			Dim FetchSumValueFromReader As Func(Of Data.Common.DbDataReader, Decimal) = Nothing
			' The warning sits in column 4, or in column 5 when the query also returns WE_WertArt.
			Dim nRow As Integer = 4

			Select Case oDetails.Typ.Value
				Case enGewinnCalcType.enSaldo

					' The accounts are the booking keys of the saldo group. Bookings on them count
					' negative and bookings against them as contra account count positive, one row
					' per holding, contract and date. {0} is the amount, {1} the warning and {2}
					' extra grouping columns.
					sSumSql = <sql>
								WITH Konten(id)
								AS 	(
									SELECT BT_BuchungsSchluessel 
									FROM Fonds_BT_Buchungstypen 
									INNER JOIN Fonds_SG_SaldoArtenGruppen ON SG_SaldoArt = @Saldo AND SG_Owner = @Owner AND BT_Gruppe = SG_Gruppe AND BT_Owner = SG_Owner
								)	

								SELECT BD_BetNr, BD_VertragsNr, BD_BuchungsSumme = -SUM({0}), BD_BuchungsDatum, Warning = {1}
								FROM Fonds_BD_Buchungsdaten WITH (NOLOCK)  
								<%= If(oDetails.BerechnungsEbene <> "20",
									<where>
								WHERE BD_BetNr IN (SELECT Id FROM @ArrayHoldingNo) 
									</where>,
									<where>
								WHERE BD_VertragsNr IN (SELECT Id FROM @ArrayContractNo) 
									</where>
								) %>
									AND BD_Owner =  @Owner  
									AND BD_BuchungsSchluessel IN (SELECT id FROM Konten)  
									AND BD_BuchungsDatum &lt;= @UntilDate 
									AND BD_BuchungsSumme != 0
								GROUP BY BD_BetNr, BD_VertragsNr, BD_BuchungsDatum{2}

								UNION ALL 

								SELECT BD_BetNr, BD_VertragsNr, BD_BuchungsSumme = +SUM({0}), BD_BuchungsDatum, Warning = {1}
								FROM Fonds_BD_Buchungsdaten WITH (NOLOCK)  
								<%= If(oDetails.BerechnungsEbene <> "20",
									<where>
								WHERE BD_BetNr IN (SELECT Id FROM @ArrayHoldingNo) 
									</where>,
									<where>
								WHERE BD_VertragsNr IN (SELECT Id FROM @ArrayContractNo) 
									</where>
								) %>
									AND BD_Owner =  @Owner  
									AND BD_Gegenkonto IN (SELECT id FROM Konten)  
									AND BD_BuchungsDatum &lt;= @UntilDate 
									AND BD_BuchungsSumme != 0
								GROUP BY BD_BetNr, BD_VertragsNr, BD_BuchungsDatum{2}						
							</sql>.Value

					aParameter.Add(DBLayer.NewParameter("@Saldo", nSaldo))

					' With fund currency or none, the plain amount of field 60004 is used without
					' a warning. With another currency, only foreign amounts in that currency
					' count, and the warning names rows with a missing or different currency or an
					' empty foreign amount.
					If String.IsNullOrEmpty(oDetails.SaldoCurrency) OrElse oDetails.SaldoCurrency = oDetails.GetFonds().AccountingMandator.Currency Then
						' -- Wenn gar kein WAherung gesetzt ist (WERTANLAGEN Kontrollfrage) oder HOME.
						sSumSql = String.Format(sSumSql, FieldMap("60004").RealFieldName, "''", "")
					Else
						' -- Über BD_FWBuchungssumme damit die Konten im Rahmen von Welle1 "negieren" ankreuzen können
						' -- und damit nur die Werte in Fremdwährung als Summen zählen. Spalte BD_FWBuchungsSumme muss also mit Value gefüllt sein
						aParameter.Add(DBLayer.NewParameter("@FWCurrency", oDetails.SaldoCurrency))
						sSumSql = String.Format(sSumSql, "(CASE WHEN IsNull(BD_FWCurrency, '') = @FWCurrency THEN BD_FWBuchungsSumme ELSE 0 END)",
						"(CASE WHEN IsNull(BD_FWCurrency, '') = '' THEN " &
						"'Keine Fremdwährung angegeben' " &
						"WHEN IsNull(BD_FWCurrency, '') != @FWCurrency THEN " &
						"'Fehlerhafte Fremdwährung (' + IsNull(BD_FWCurrency, '') + ')' " &
						"WHEN BD_FWBuchungsSumme IS NULL THEN 'Fremdwährungswert nicht befüllt' " &
						"ELSE '' " &
						"END)",
						", IsNull(BD_FWCurrency, ''), BD_FWBuchungssumme")
					End If

					Dim oSaldoItem As New clSaldo(DataBlock, nSaldo, oDetails.Owner)
					Dim nSaldoFaktor As Decimal = 1

					' Negieren flips the sign of every saldo amount through the row factor.
					If oSaldoItem.Negieren Then
						nSaldoFaktor *= -1
					End If

					FetchSumValueFromReader = Function(oRead As Data.Common.DbDataReader) nSaldoFaktor
				Case enGewinnCalcType.enField
					Dim sGewinnSqlField As String = Nothing
					If IsNotEmpty(oDetails.BerechnungsFeld) Then sGewinnSqlField = FieldMap(oDetails.BerechnungsFeld).GetSQL()


					' One row per contract, with VT_MgNr serving as holding number as in the main
					' join. The amount is the configured field and is recorded at the valuation's
					' StartDate, not at the returned date.
					sSumSql = <sql>
								SELECT VT_MgNr, VT_VertragsNr, <%= sGewinnSqlField %>, VT_DateVertrag, Warning = ''
								FROM Agentur_VT_Vertraege
								WHERE VT_Owner = @Owner AND VT_VertragsNr IN (SELECT Id FROM @ArrayContractNo) 
					 </sql>.Value
					FetchSumValueFromReader = Function(oRead As Data.Common.DbDataReader) 1
				Case enGewinnCalcType.enValues
					sSumSql = <sql>
								SELECT WE_BetNr, WE_VertragsNr, WE_BuchungsSumme = SUM(WE_BuchungsSumme), WE_BuchungsDatum, WE_WertArt, Warning = '' 
								FROM Fonds_WE_Werte WITH (NOLOCK)  
								<%= If(oDetails.BerechnungsEbene <> "20",
									<where>
								WHERE WE_BetNr IN (SELECT Id FROM @ArrayHoldingNo) 
									</where>,
									<where>
								WHERE WE_VertragsNr IN (SELECT Id FROM @ArrayContractNo) 
									</where>
								) %>
									AND WE_Owner =  @Owner  
									AND WE_Wertart IN (SELECT id FROM @ArrayValueType)  
								 <%= If(IsNotEmpty(oDetails.BerechnungsWertArtZusatz),
									<where>
									AND WE_WertArtZusatz = @ValueTypeExt
									</where>, Nothing) %>
								<%= If(IsNotEmpty(oDetails.BerechnungsWertAnlass),
									<where>
									AND WE_Anlass = @ValueEvent
									</where>, Nothing) %>
									AND WE_Veraltet = 0 
									AND WE_BuchungsDatum BETWEEN @StartDate AND @UntilDate 
								GROUP BY WE_BetNr, WE_VertragsNr, WE_BuchungsDatum, WE_WertArt								
							</sql>.Value
					' ValueTypeParser maps value types to factors. The row's WE_WertArt selects
					' its factor, and unmapped types get 0 from TryGetValue.
					Dim oHelper = ValueTypeParser(oDetails.BerechnungsWertArt)
					aParameter.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayValueType", oHelper.Keys))
					aParameter.Add(DBLayer.NewParameter("ValueTypeExt", mdTypes.MakeText(oDetails.BerechnungsWertArtZusatz)))
					aParameter.Add(DBLayer.NewParameter("ValueEvent", mdTypes.MakeText(oDetails.BerechnungsWertAnlass)))

					FetchSumValueFromReader = Function(oReader As Data.Common.DbDataReader) As Decimal
												  Dim newValuesList As Decimal = 0
												  oHelper.TryGetValue(mdTypes.MakeText(oReader.GetValue(4)), newValuesList)
												  Return newValuesList
											  End Function
					nRow = 5
				Case enGewinnCalcType.enTransaction
					If Not oDetails.QuellTransaktion.HasValue Then Throw New mimevel.common.Exceptions.MimevelException(_T("Es wurde keine Transaktionsnummer angegeben.", Nothing))
					' The source transaction number goes into the SQL text directly. Its values
					' within the dates count with factor 1.
					sSumSql = <sql>
								SELECT WE_BetNr, WE_VertragsNr, WE_BuchungsSumme = SUM(WE_BuchungsSumme), WE_BuchungsDatum, WE_WertArt, Warning = ''
								FROM Fonds_WE_Werte WITH (NOLOCK)  
								WHERE WE_Transaction  = <%= oDetails.QuellTransaktion.Value %>
								AND WE_Veraltet = 0 
								AND WE_BuchungsDatum BETWEEN @StartDate AND @UntilDate 
								GROUP BY WE_BetNr, WE_VertragsNr, WE_BuchungsDatum, WE_WertArt								
							</sql>.Value
					aParameter.Add(DBLayer.NewParameter("ValueTypeExt", mdTypes.MakeText(oDetails.BerechnungsWertArtZusatz)))
					aParameter.Add(DBLayer.NewParameter("ValueEvent", mdTypes.MakeText(oDetails.BerechnungsWertAnlass)))

					FetchSumValueFromReader = Function(oReader As Data.Common.DbDataReader) 1
					nRow = 5

				Case enGewinnCalcType.enShareType

					' Share counts of the given type, booked up to @UntilDate and valid over the
					' whole period.
					sSumSql = <sql>
								SELECT AB_BetNr, AB_VertragsNr, AB_Anzahl = +SUM({0}),  AB_BuchungsDatum, Warning = {1}
								FROM Fonds_AB_AnteilsBuchungen WITH (NOLOCK)  
								<%= If(oDetails.BerechnungsEbene <> "20",
									<where>
								WHERE AB_BetNr IN (SELECT Id FROM @ArrayHoldingNo) 
									</where>,
									<where>
								WHERE AB_VertragsNr IN (SELECT Id FROM @ArrayContractNo) 
									</where>
								) %>
									AND AB_Owner =  @Owner  
									AND AB_AnteilsArt = @ShareType
									AND AB_BuchungsDatum &lt;= @UntilDate
									AND (AB_ValidFrom &lt;= @StartDate OR AB_ValidFrom IS NULL)
									And (AB_ValidUntil >= @UntilDate OR AB_ValidUntil IS NULL)
									And AB_Anzahl != 0
								GROUP BY AB_BetNr, AB_VertragsNr, AB_BuchungsDatum{2}						
							</sql>.Value
					aParameter.Add(DBLayer.NewParameter("@ShareType", strShareType))

					sSumSql = String.Format(sSumSql, FieldMap("8A802").RealFieldName, "''", "")

					FetchSumValueFromReader = Function(oRead As Data.Common.DbDataReader) 1
			End Select

			Using oReader = DataBlock.ExecLayer.ExecuteDataReader(sSumSql, aParameter, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
				While oReader.Read()
					Dim sHoldingNr As String = mdTypes.MakeText(oReader.GetValue(0))
					Dim sContractNr As String = mdTypes.MakeText(oReader.GetValue(1))

					' Every row's holding must belong to the calculation, otherwise the run
					' aborts; rows with an unknown contract are skipped.
					If Not dictBN.ContainsKey(sHoldingNr) Then Throw New mimevel.common.Exceptions.MimevelException(_TF("Im ausgewählten Saldo ist eine Buchung mit der Beteiligungs-NR {0} (Vertrags-NR: {1}) vorhanden, die nicht in den Beteiligungsnummern der Berechnung enthalten ist.", sHoldingNr, sContractNr))

					Dim oBewertung As clBewertungsValue = dictBN(sHoldingNr)
					' The last pass sets UseLimit, so the saldo limit pass leaves it True.
					oBewertung.UseLimit = bLimit

					If IsNotEmpty(sContractNr) Then
						Dim oContractBewertung As clBewertungsValue = Nothing
						If Not dictVT.TryGetValue(sContractNr, oContractBewertung) Then Continue While
						oContractBewertung.UseLimit = bLimit
						oBewertung = oContractBewertung
					End If

					' Records are kept only with a start date and a stop date not before it.
					If oBewertung.StartDate IsNot Nothing Then
						If Not (oBewertung.StopDate < oBewertung.StartDate) Then
							Dim nValuesed As Decimal = MakeDecimal(oReader.GetValue(2), Nothing)
							Dim nBuchungsDatum As Date = MakeDate(oReader.GetValue(3), Nothing)

							' -- Wenn der Wert bereitss um die FW-Korrektur verändert wurde (Im fall von ValueBetsanddaPrevvalue)
							nValuesed *= FetchSumValueFromReader(oReader)

							Dim sWarning As String = mdTypes.MakeText(oReader.GetValue(nRow))

							If oDetails.Typ.Value = enGewinnCalcType.enField Then
								oBewertung.AddRecord(nValuesed, oBewertung.StartDate.Value, bLimit)
							Else
								oBewertung.AddRecord(nValuesed, nBuchungsDatum, bLimit)
							End If

							' Warnings collect on oDetails, and PrepareStep shows them.
							If IsNotEmpty(sWarning) Then oDetails.AddWarning(oBewertung, sWarning)
						End If
					End If
				End While
			End Using


		End Sub

	End Class

End Class
