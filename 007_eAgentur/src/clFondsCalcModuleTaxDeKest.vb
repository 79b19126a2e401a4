' Books Kapitalertragssteuer, Solidaritätszuschlag and Kirchensteuer on an income sum for a
' contract or a holding. FondsCalculation sums the income value type named in SpecialParams over
' the run period and, when the sum is non-zero, hands it to AbgeltungDE with the three target
' value types. AbgeltungDE splits the sum over the persons returned by KiStSaetze for the booking
' date and gives the rounding rest to one main person. It then reduces each share by an NV
' certificate or the remaining FSA allowance and books the allowance and three taxes per person.
' Finally it books the payout net of all deductions.
Imports eAgentur.mdBaseScripts

Public Class clFondsCalcModuleTaxDeKest
    Inherits BaseFondsCalculationModule

    Public Sub New(dictSpecialParams As Dictionary(Of String, Object))
        SpecialParams = dictSpecialParams
    End Sub

    Public Overrides Function CheckRun(oDataBlock As clDataBlock, oParams As clFondsCalcItem) As List(Of String)
        Dim lstErrors As New List(Of String)
        If oParams.Methode <> mdFondsCalc.enGewinnCalcMode.enCode Then
            lstErrors.Add(_T("Die Bewertungsmethode muss auf ""individuelle Berechnung per Modul"" gestellt sein.", Nothing))
        End If
        Return lstErrors
    End Function

    Public Overrides Function CustomFormName() As String
        Return "BerechnungModul_TaxDeKest"
    End Function

    Public Overrides Sub FondsCalculation()

        'Bezugsgröße bereitstellen
        Dim nBezugsgroesse As Decimal = 0
        Dim strWertArtErtrag As String = MakeText(SpecialParams("WertArtErtrag"))
        ' Level "80" reads the income from the holding; every other level reads it from the
        ' contract, so oVertrag must be set then.
        If oParams.BerechnungsEbene = "80" Then
            nBezugsgroesse = oBeteiligung.GetValueSum(strWertArtErtrag, oParams.Enddatum, oParams.Startdatum)
        Else    'enVertrag
            nBezugsgroesse = oVertrag.GetValueSum(strWertArtErtrag, oParams.Enddatum, oParams.Startdatum)
        End If

        ' A zero income sum books nothing at all, not even zero-valued tax entries.
        If nBezugsgroesse <> 0 Then

            Dim strWertArtKest As String = MakeText(SpecialParams("WertArtKest"))
            Dim strWertArtSoli As String = MakeText(SpecialParams("WertArtSoli"))
            Dim strWertArtKist As String = MakeText(SpecialParams("WertArtKist"))

            AbgeltungDE(nBezugsgroesse, strWertArtKest, strWertArtSoli, strWertArtKist)
        End If

    End Sub

    ''' <summary>
    ''' Works in three passes over the same per-person dictionary: split the base into shares, place
    ''' the rounding rest, then tax each share. The second and third passes depend on
    ''' BeteiligungSumme values written by the first.
    ''' </summary>
    Public Sub AbgeltungDE(nBezugsgroesse As Decimal, strKontoKest As String, strKontoSoli As String, strKontoKist As String)

        Dim Customer = oBeteiligung.GetCustomer
        Dim Address = Customer.Address
        ' Church tax is charged only for the two address types listed; for any other type the rate
        ' becomes 0 further down, which zeroes the church-tax factor.
        Dim KiStPflicht As Boolean = vb.IsOneOf(Address.Typ, clAddress.enAddressType.enPerson, clAddress.enAddressType.enNichtVeranlagung)
        Dim colKiStSatz As Dictionary(Of clRowIdentifier, clSteuerlicheBeteiligung) = Customer.KiStSaetze(oParams.Buchungsdatum)

        vb.Trace("Berechnung clFondsCalcModuleTaxDeKest")
        vb.Trace("   Beteiligung:          " & oBeteiligung.Key)
        vb.Trace("   Vertrag:              " & oVertrag?.Key)
        vb.Trace("   AddressID:            " & Address.Key)
        vb.Trace("   Anteile gesamt:       " & colKiStSatz.Count)
        vb.Trace("   Bezugsgroesse gesamt: " & nBezugsgroesse)
        vb.Trace("   Kirchensteuer fällig: " & KiStPflicht)

        If colKiStSatz.Count <> 0 Then
            ' The message box only warns; the calculation still runs for all persons.
            If KiStPflicht AndAlso colKiStSatz.Count > 2 Then
                Call MsgBox(_TF("Achtung die Berechung der Kirchensteuer kann nicht auf mehr als 2 Personen je Beteiligung erfolgen. Bitte die Beteiligung {0} prüfen.", oBeteiligung.BetNr), MsgBoxStyle.OkOnly, _T("Fehler in der Berechnung", Nothing))
            End If

            'Aufteilung der Bezugsgröße nach Personenanteilen
            Dim nBezugsgroesseRest As decimal = nBezugsgroesse
            For Each kvp In colKiStSatz
                Dim oSteuerlicheBeteiligung As clSteuerlicheBeteiligung = kvp.Value
                ' BeteiligungProzentAnteile is a percentage, and the share is truncated to whole
                ' cents. Example: 100.01 at 50 gives Floor(5000.5) = 5000, so 50.00 per person,
                ' leaving a rest of 0.01.
                oSteuerlicheBeteiligung.BeteiligungSumme = Math.Floor(CDec(nBezugsgroesse * oSteuerlicheBeteiligung.BeteiligungProzentAnteile)) / 100
                nBezugsgroesseRest = nBezugsgroesseRest - oSteuerlicheBeteiligung.BeteiligungSumme
            Next

            'Rest zuweisen
            If nBezugsgroesseRest <> 0 Then
                ' The rest goes to the person flagged as main taxpayer, else to the entry keyed by
                ' the customer's own address, else to the first entry. First cannot fail here
                ' because the dictionary is known to be non-empty.
                Dim oMainCalcIndex As clSteuerlicheBeteiligung = (From f In colKiStSatz.Values Where f.IstHauptSteuerpflichtiger).FirstOrDefault
                If oMainCalcIndex Is Nothing Then colKiStSatz.TryGetValue(Address.Identifier, oMainCalcIndex)
                If oMainCalcIndex Is Nothing Then oMainCalcIndex = colKiStSatz.First.Value
                oMainCalcIndex.BeteiligungSumme += nBezugsgroesseRest
            End If

            'Steuern auf Personenanteile
            Dim nAbzuege As Decimal = 0
            For Each kvp In colKiStSatz
                Dim oTaxKey As clRowIdentifier = kvp.Key
                Dim oSteuerlicheBeteiligung As clSteuerlicheBeteiligung = kvp.Value

                vb.Trace("")
                vb.Trace("   Person:               " & oTaxKey.Key)
                vb.Trace("   Anteil Person:        " & oSteuerlicheBeteiligung.BeteiligungProzentAnteile)
                vb.Trace("   Bezugsgroesse Person: " & oSteuerlicheBeteiligung.BeteiligungSumme)

                ' An NV entry valid on the booking date sets the taxable amount to zero and skips
                ' the allowance branch, so no FSA is booked for that person.
                Dim nKENet As Decimal = vb.RoundKfmDec(oSteuerlicheBeteiligung.BeteiligungSumme, 2)
                If Not clSteuermerkmale.FindEntry(DataBlock, "NV", oTaxKey, oParams.Buchungsdatum.Value) Is Nothing Then

                    vb.Trace("")
                    vb.Trace(vbTab & ">>Nichtveranlagungsbescheinigung vorhanden")
                    nKENet = 0

                Else
                    Dim oSteuermerkmale As clSteuermerkmale = Nothing
                    Dim entrys = clSteuermerkmale.FindEntrys(DataBlock, "FSA", oTaxKey, oParams.Buchungsdatum.Value)
                    If entrys.Count > 0 Then

                        ' An entry without a product is taken only while nothing has been chosen
                        ' yet. An entry whose product equals the holding's owner replaces the
                        ' current choice unless it starts earlier. Entries for other products are
                        ' never chosen, but their products are collected for the query below.
                        Dim oBestEntry As clSteuermerkmale = Nothing
                        Dim lstProduceWildcard As New List(Of String)
                        For Each entry In entrys
                            If IsNotEmpty(entry.Product) Then lstProduceWildcard.Add(entry.Product)
                            If Not oBestEntry Is Nothing Then
                                If (oBestEntry.ValidFrom > entry.ValidFrom) Then Continue For
                            End If
                            If oBestEntry Is Nothing AndAlso IsEmpty(entry.Product) Then oBestEntry = entry
                            If entry.Product = oBeteiligung.Owner Then oBestEntry = entry
                        Next

                        'Freibetragsberechnung
                        If Not oBestEntry Is Nothing AndAlso oBestEntry.GetValue > 0 Then
                            ' The NOT IN condition covers the products that have their own FSA
                            ' entries. FSA already used under those products is therefore not
                            ' counted against this generic or owner-specific allowance.
                            Dim conFondsProduct As New clSQLQueryNew.clConditionNotIn("G0999", lstProduceWildcard.ToArray)
                            ' Sums FSA bookings for this person in the booking date's calendar
                            ' year, limited to owners outside the collected product list or equal
                            ' to this holding's owner.
                            Dim strSQL As String = "SELECT SUM(WE_BuchungsSumme) " &
                                "FROM Fonds_WE_Werte " &
                                "WHERE WE_WertArt = @Typ " & vbTab &
                                    "AND WE_AddressID = @AddressId " & vbTab &
                                    "AND WE_BuchungsDatum BETWEEN convert(DATETIME,'" & oParams.Buchungsdatum.Value.Year & "-01-01 00:00:00',120) " &
                                    "AND convert(DATETIME,'" & oParams.Buchungsdatum.Value.Year & "-12-31 00:00:00',120) " & vbTab &
                                    "AND (" & If(conFondsProduct.GetSQL Is Nothing, "WE_Owner = @Product", conFondsProduct.GetSQL & " OR WE_Owner = @Product") & ")"

                            Dim dbParams As New List(Of System.Data.Common.DbParameter)
                            dbParams.Add(DBLayer.NewParameter("Typ", "FSA"))
                            dbParams.Add(DBLayer.NewParameter("AddressId", oTaxKey.Key))
                            dbParams.Add(DBLayer.NewParameter("Product", oBeteiligung.Owner))
                            Dim decFreibetragVerbraucht As Decimal = vb.RoundKfmDec(DataBlock.GetDataEngine.GetDblFromQuery(strSQL, False, dbParams.ToArray), 2)
                            'Es werden nur von der Berechnungsperiode unsaubere Freibeträge hinzuaddiert (könnten Übertragsbuchungen sein)
                            SyncLock oParams.Werte
                                ' FSA values produced in the current run are added to the database
                                ' total. The lock serializes access to the shared Werte list with
                                ' other code that locks on it.
                                For Each oFondsValue In oParams.Werte.Where(Function(x) x.WertArt = "FSA" AndAlso x.Address.Key = oTaxKey.Key AndAlso x.Owner = oBeteiligung.Owner)
                                    decFreibetragVerbraucht += oFondsValue.BuchungsSumme
                                Next
                            End SyncLock

                            ' The remaining allowance is the entry's value rounded to cents minus
                            ' what has already been used this year.
                            oSteuerlicheBeteiligung.Freibetrag = vb.RoundKfmDec(oBestEntry.GetValue().GetValueOrDefault(), 2) - decFreibetragVerbraucht
                        End If
                    End If

                    'Bezugsgröße
                    nKENet = vb.RoundKfmDec(oSteuerlicheBeteiligung.BeteiligungSumme - oSteuerlicheBeteiligung.Freibetrag.GetValueOrDefault(), 2)
                    ' If the allowance exceeds the share, the taxable amount is clamped to 0 and
                    ' only the consumed part is kept as Freibetrag. Example: share 300, allowance
                    ' 500 gives -200, so nKENet becomes 0 and 300 is booked as FSA.
                    If nKENet < 0 Then
                        nKENet = 0
                        oSteuerlicheBeteiligung.Freibetrag = oSteuerlicheBeteiligung.BeteiligungSumme
                    End If

                    'Freibetrag zuweisen
                    If oSteuerlicheBeteiligung.Freibetrag > 0 Then
                        ' The allowance is booked per person (oTaxKey), which makes it visible to
                        ' the Werte scan of later calculations in the same run.
                        AddValue("FSA", vb.RoundKfmDec(oSteuerlicheBeteiligung.Freibetrag, 2), "FSA " & oParams.Run.Period, oSteuerlicheBeteiligung.BeteiligungSumme.Value, oParams.WertArtZusatz, oParams.Anlass, , oTaxKey)
                        vb.Trace("")
                        vb.Trace("   Freibetrag:           " & (oSteuerlicheBeteiligung.Freibetrag))
                    End If

                End If
                Dim nKiStSatz As Decimal = If(KiStPflicht, MakeDecimal(oSteuerlicheBeteiligung.KiStSatz), 0)


                'steuerlich relevanter Bruchteil für die Steueranteile
                Dim nKEStFactor As Decimal = 100 / (400 + nKiStSatz)
                Dim nSoliFactor As Decimal = 5.5D / (400 + nKiStSatz)
                Dim nKiStFactor As Decimal = nKiStSatz / (400 + nKiStSatz)

                'Steuern zuweisen
                Dim nKESteuer As Decimal = vb.RoundKfmDec(nKENet * nKEStFactor, 2)
                ' Zero amounts are booked as well when WerteNurMitBewertung is False; otherwise
                ' only positive taxes produce entries. The same rule applies to Soli and church
                ' tax.
                If (nKESteuer > 0) OrElse (oParams.WerteNurMitBewertung = False) Then AddValue(strKontoKest, nKESteuer, "Kapitalertragssteuer " & oParams.Run.Period, oSteuerlicheBeteiligung.BeteiligungSumme.Value, oParams.WertArtZusatz, oParams.Anlass, , oTaxKey)

                Dim nSoliSteuer As Decimal = vb.RoundKfmDec(nKENet * nSoliFactor, 2)
                If (nSoliSteuer > 0) OrElse (oParams.WerteNurMitBewertung = False) Then AddValue(strKontoSoli, nSoliSteuer, "Solidaritätszuschlag " & oParams.Run.Period, oSteuerlicheBeteiligung.BeteiligungSumme.Value, oParams.WertArtZusatz, oParams.Anlass, , oTaxKey)

                Dim nKiStSteuer As Decimal = vb.RoundKfmDec(nKENet * nKiStFactor, 2)
                ' The description carries the rate with one decimal and the church organisation's
                ' lookup text, or a note when the person has no tax attributes.
                If (nKiStSteuer > 0) OrElse (oParams.WerteNurMitBewertung = False) Then AddValue(strKontoKist, nKiStSteuer, "Kirchensteuer " & vb.Format(nKiStSatz, "#,##0.0") & "% " & oParams.Run.Period & " " & If(oSteuerlicheBeteiligung.Steuermerkmale Is Nothing, "(Keine Kirchensteuermerkmale hinterlegt)", LookupList.GetDescription("KistOrg", oSteuerlicheBeteiligung.Steuermerkmale.KiStOrg)), oSteuerlicheBeteiligung.BeteiligungSumme.Value, oParams.WertArtZusatz, oParams.Anlass, , oTaxKey)

                ' The deductions of all persons are summed here for the single payout booking
                ' after the loop.
                nAbzuege += nKESteuer + nSoliSteuer + nKiStSteuer

                vb.Trace("")
                vb.Trace("   Kirchensteuermerkmal: " & nKiStSatz)
                vb.Trace("")
                vb.Trace("   nKEStSatz:            " & (nKEStFactor * 100))
                vb.Trace("   nSoliSatz:            " & (nSoliFactor * 100))
                vb.Trace("   nKiStSatz:            " & (nKiStFactor * 100))
                vb.Trace("")
                vb.Trace("   nKEStBetrag:          " & (nKESteuer))
                vb.Trace("   nSoliBetrag:          " & (nSoliSteuer))
                vb.Trace("   nKiStBetrag:          " & (nKiStSteuer))
                vb.Trace("   >>Abzuege:            " & (nKESteuer + nSoliSteuer + nKiStSteuer))
            Next

            'Auszahlungsbetrag
            Dim nAuszahlung As Decimal = vb.RoundKfmDec(nBezugsgroesse - nAbzuege, 2)
            If nAuszahlung > 0 Then AddValue(oParams.WertArt, nAuszahlung, oParams.Name & " " & oParams.Run.Period, nBezugsgroesse, oParams.WertArtZusatz, oParams.Anlass)

            vb.Trace("---------------------------------------------")
            vb.Trace("   >>>Abzuege gesamt:    " & nAbzuege)
            vb.Trace("   >>>Auszahlung gesamt: " & nAuszahlung)
        End If

    End Sub

End Class
