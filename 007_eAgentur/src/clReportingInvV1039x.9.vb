' Builds parts of a monthly fund statistics XML report from booking data grouped by item keyword:
' net asset totals, outflow elements and per-item valuation adjustments. GetData is the core. It
' finds the structure row for a keyword in arrAufbau, runs each of its sub rows through
' CalcTransactions and merges the results into one clGroup per group key. When the field map
' contains Q13P5, it also adds the rows under the ERLOES keyword with their sign flipped.
' GetEURSum and GetTEURSum add several keywords through GetData, and the XML builders embed those
' totals in elements that carry a comment with the row identifier and product.
Imports System.Collections.Generic
Imports System.Text
Imports System.Globalization
Imports System.Xml.Linq
Imports eAgentur.DB

Imports eAgentur.BB.Contracts

Imports <xmlns="http://www.bundesbank.de/statistik/invv/v1">
Imports <xmlns:invv="http://www.bundesbank.de/statistik/invv/v1">
Imports <xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01">

Partial Public Class clReportingInvV1039x
    Partial Public Class clInvV_1039x
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Net asset value in EUR: the asset keywords are summed, the liability keywords are
        ''' subtracted, and the difference goes through RoundToLong once. For example, assets of
        ''' 1,000,500.40 and liabilities of 200.00 pass 1,000,300.40 to RoundToLong.
        ''' </summary>
        Private Function GetFondsVermoegen() As Decimal
            ' When the debug flag BBK_INVV_NAV_MANUAL is set (default False), the calculation is
            ' skipped and the value booked under the FONDSVERMOEGEN keyword is used instead.
            If mdTools.IsDebugFlagTrue("BBK_INVV_NAV_MANUAL", False) Then
                Return mdTools.RoundToLong(GetEURSum("FONDSVERMOEGEN"))
            End If

            ' Both keyword lists must match those in GetTEURFondsVermoegen, otherwise the EUR and
            ' TEUR net asset values describe different positions.
            Return mdTools.RoundToLong(GetEURSum(
                       "WERTPAPIERE/MIT_ISIN", "WERTPAPIERE/OHNE_ISIN", "BANKGUTHABEN", "DARL_IMMO_GES",
                       "SCHULDSCHEINDARLEHEN", "UNVERBR_DARL_FORD", "FORD_WP_LEIH_GESCH", "SONST_FORDERUNGEN",
                       "DERIVATE_AKTIVA", "GRUNDSTUECKE_UNBEBAUT", "GRUNDSTUECKE_BEBAUT", "SCHIFFE", "CONTAINER",
                       "LUFTFAHRZEUGE", "ENERGIE_ANLAGEN", "SONSTIGE_NF_VERM", "BETEILIGUNG_IMMOGESELLSCHAFT",
                       "BETEILIGUNG_OEPP", "BETEILIGUNG_SONST", "SONSTIGES_VERMOEGEN/SONSTIGE", "SONSTIGES_VERMOEGEN/ZINSEN_EINLAGEN", "SONSTIGES_VERMOEGEN/ZINSEN_WERTPAPIERE", "SONSTIGES_VERMOEGEN/FORDERUNGEN") _
                          - GetEURSum("KREDITE", "VERB_WP_LEIH_GESCH",
                           "DERIVATE_PASSIVA", "SONSTIGE_VERBINDLICHKEITEN/SONSTIGE", "SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN"))
        End Function

        ''' <summary>
        ''' Same net asset calculation in TEUR, with the same manual-flag shortcut. Each keyword's
        ''' own TEUR value is added, so the rounding of every single item goes into the total, and
        ''' no further rounding happens here.
        ''' </summary>
        Private Function GetTEURFondsVermoegen() As Decimal
            If mdTools.IsDebugFlagTrue("BBK_INVV_NAV_MANUAL", False) Then
                Return GetTEURSum("FONDSVERMOEGEN")
            End If

            Return GetTEURSum(
                       "WERTPAPIERE/MIT_ISIN", "WERTPAPIERE/OHNE_ISIN", "BANKGUTHABEN", "DARL_IMMO_GES",
                       "SCHULDSCHEINDARLEHEN", "UNVERBR_DARL_FORD", "FORD_WP_LEIH_GESCH", "SONST_FORDERUNGEN",
                       "DERIVATE_AKTIVA", "GRUNDSTUECKE_UNBEBAUT", "GRUNDSTUECKE_BEBAUT", "SCHIFFE", "CONTAINER",
                       "LUFTFAHRZEUGE", "ENERGIE_ANLAGEN", "SONSTIGE_NF_VERM", "BETEILIGUNG_IMMOGESELLSCHAFT",
                       "BETEILIGUNG_OEPP", "BETEILIGUNG_SONST", "SONSTIGES_VERMOEGEN/SONSTIGE", "SONSTIGES_VERMOEGEN/ZINSEN_EINLAGEN", "SONSTIGES_VERMOEGEN/ZINSEN_WERTPAPIERE", "SONSTIGES_VERMOEGEN/FORDERUNGEN") _
                          - GetTEURSum("KREDITE", "VERB_WP_LEIH_GESCH", "DERIVATE_PASSIVA", "SONSTIGE_VERBINDLICHKEITEN/SONSTIGE", "SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN")
        End Function

        ''' <summary>
        ''' Outflow element named by keyword, filled from the two keywords MITTELABFLUESSE/SONSTIGE
        ''' and MITTELABFLUESSE/SUBSTANZKAPITAL. With the scheme flag set, the element holds only
        ''' the rounded EUR sum of both. Otherwise it holds a TEUR total and the substance-capital
        ''' part as separate child elements.
        ''' </summary>
        Private Function MittelAbfluesse(keyword As String, bNew2026Scheme As Boolean) As XElement
            Dim riMittelAbfluesse = GetData("MITTELABFLUESSE/SONSTIGE", {})
            Dim riSubstanzkapital = GetData("MITTELABFLUESSE/SUBSTANZKAPITAL", {})

            If bNew2026Scheme Then
                'invv:MITTELABFLUESSE
                Dim xeMITTELABFLUESSE As New XElement(GetXmlNamespace() + keyword)
                ' Both EUR values are added before rounding. For example, 1,200.40 plus 300.10
                ' passes 1,500.50 to RoundToLong.
                xeMITTELABFLUESSE.Add(mdTools.RoundToLong(riMittelAbfluesse.EURWert() + riSubstanzkapital.EURWert()))
                Return xeMITTELABFLUESSE
            Else
                'invv:MITTELABFLUESSE
                Dim xeMITTELABFLUESSE As XElement = <<%= GetXmlNamespace() + keyword %>>
                                                        <%= New XComment(String.Concat("Meldung 10391 ", keyword, " mimevel://", Row.Identifier.ToString(), " ", Produkt)) %>
                                                        <GESAMTBETRAG><%= riMittelAbfluesse.TEURWert + riSubstanzkapital.TEURWert %></GESAMTBETRAG>
                                                        <SUBSTANZ_KAPITAL><%= If(bNew2026Scheme, CType(mdTools.RoundToLong(riSubstanzkapital.EURWert), Decimal), riSubstanzkapital.TEURWert) %></SUBSTANZ_KAPITAL>
                                                    </>

                Return xeMITTELABFLUESSE
            End If
        End Function

        ''' <summary>
        ''' Prüft, ob Bewertungsänderungen (BA-Übersicht invv:BEREINIGUNGEN) als Meldung mit übermittelt 
        ''' werden müssen oder nicht.
        ''' </summary>
        Public Function GetMonatlichBereinigungen_10392() As XElement
            ' Only the report type InvV_10391 gets an adjustments block, and every other
            ' MeldungTyp yields Nothing. The block identifies the fund by ISIN if one is set,
            ' otherwise by its ID padded to 12 characters with leading zeros ("4711" becomes
            ' "000000004711"). Items whose AenderungBewertung returns Nothing add nothing to the
            ' element, so only changed items appear.
            If Not MeldungTyp = "InvV_10391" Then
                Return Nothing
            End If

            'invv:BEREINIGUNGEN
            Dim xeBEREINIGUNGEN As XElement = <BEREINIGUNGEN>
                                                      <%= New XComment(String.Concat("Bereinigungen 10392 mimevel://", Row.Identifier.ToString(), " ", Produkt)) %>
                                                      <BBK_INSTITUTS_ID><%= mdTypes.MakeText(oFonds.BundesbankID) %></BBK_INSTITUTS_ID>
                                                      <INVV_NAME><%= mdTypes.MakeText(oFonds.GetAddress.Firma) %></INVV_NAME>
                                                      <%= If(Not mdTools.IsNotEmpty(oFonds.ISIN), <invv:INTERNE_KNR><%= mdTypes.MakeText(oFonds.BundesbankID).PadLeft(12, "0"c) %></invv:INTERNE_KNR>, <bbk:ISIN><%= oFonds.ISIN %></bbk:ISIN>) %>
                                                      <%= AenderungBewertung("GRUNDSTUECKE_UNBEBAUT") %>
                                                      <%= AenderungBewertung("GRUNDSTUECKE_BEBAUT") %>
                                                      <%= AenderungBewertung("SCHIFFE") %>
                                                      <%= AenderungBewertung("CONTAINER") %>
                                                      <%= AenderungBewertung("LUFTFAHRZEUGE") %>
                                                      <%= AenderungBewertung("ENERGIE_ANLAGEN") %>
                                                      <%= AenderungBewertung("SONSTIGE_NF_VERM") %>
                                                      <%= AenderungBewertung("BETEILIGUNG_IMMOGESELLSCHAFT") %>
                                                      <%= AenderungBewertung("BETEILIGUNG_OEPP") %>
                                                      <%= AenderungBewertung("BETEILIGUNG_SONST") %>
                                                  </BEREINIGUNGEN>

            ' The element is returned without a namespace prefix of its own. It picks up the
            ' default namespace imported at the top of the file.
            Return xeBEREINIGUNGEN
        End Function

        ''' <summary>Änderung einer Gruppe zum Vormonat (TEUR) mit ihrem Land.</summary>
        Private Function GetGroupXml(g As clGroup) As XElement
            ' Change against the previous period in TEUR. A current value of 520 and a previous
            ' value of 500 give BETRAG 20. A falling value gives a negative amount.
            Return <ANGABEN>
                       <BETRAG><%= g.TEURWert - g.TEURWertVorPeriode %></BETRAG>
                       <LAND><%= g.Land %></LAND>
                   </ANGABEN>
        End Function

        ''' <summary>
        ''' Liefert Differenz im aktuellen Monat für den Markwert im Vergleich zum Vormonat 
        ''' ausgehend von Bewertungen
        ''' </summary>
        ''' <param name="keyword">Posten</param>
        Private Function AenderungBewertung(keyword As String) As XElement
            ' GetData runs with the group filter P1608 and the previous-month query enabled, so
            ' TEURWertVorPeriode is filled. Only groups whose TEUR value changed and whose
            ' Kennzeichen is empty are kept.
            Dim arrGroups = GetData(keyword, {"P1608"}, True).Groups.Where(Function(g As clGroup) g.TEURWert <> g.TEURWertVorPeriode AndAlso mdTools.IsEmpty(g.Kennzeichen))
            ' With no changed group, Nothing is returned so that the item is left out of
            ' BEREINIGUNGEN entirely.
            If Not arrGroups.Any() Then
                Return Nothing
            End If

            ' GESAMTBETRAG equals the sum of the BETRAG values of the ANGABEN children below it.
            ' For example, groups changing by +20 and -5 give 15.
            Dim nDifferenz = arrGroups.Sum(Function(g) g.TEURWert - g.TEURWertVorPeriode)

            Dim xeMITTELABFLUESSE As XElement = <<%= GetXmlNamespace() + keyword %>>
                                                    <%= New XComment("Meldung 10392 " & keyword & " mimevel://" & Row.Identifier.ToString() & " " & Produkt) %>
                                                    <GESAMTBETRAG><%= nDifferenz.ToString %></GESAMTBETRAG>
                                                    <%= From rg In arrGroups Select GetGroupXml(rg) %>
                                                </>

            Return xeMITTELABFLUESSE
        End Function

        ''' <summary>
        ''' Redemption value in EUR. A booked RUECKNAHME total is used as it stands. Only a zero
        ''' total triggers the derivation from net assets and units in circulation.
        ''' </summary>
        Private Function GetRuecknahme() As Decimal
            Dim nRuecknahme = GetEURSum("RUECKNAHME")
            If nRuecknahme = 0 Then
                Dim nUmlauf = GetEURSum("UMLAUF")
                Dim nFondsvermögen = GetFondsVermoegen()

                ' Units or net assets that are zero or negative leave the result at 0, which also
                ' prevents a division by zero.
                If nUmlauf > 0 AndAlso nFondsvermögen > 0 Then
                    ' Net assets of 5,000,000 and 250,000 units give 100 * 20 = 2,000.
                    nRuecknahme = 100 * (nFondsvermögen / nUmlauf)
                End If
            End If
            Return nRuecknahme
        End Function

        Private Function FormatNumberGerman(ByVal nNumber As Decimal, ByVal strFormat As String) As String
            ' The "de" culture uses a comma as decimal separator and a dot for grouping. For
            ' example, 1234.5 with format "N2" becomes "1.234,50".
            Return nNumber.ToString(strFormat, New Globalization.CultureInfo("de"))
        End Function

        Private Function GetObjektID(strMandatorID As String, keyword As String) As String
            ' A missing object ID shows an info message naming product and keyword and returns
            ' Nothing, which callers must handle. Otherwise the ID is upper-cased and stripped of
            ' every character outside A-Z and 0-9, so " ab-12 x" becomes "AB12X".
            If mdTools.IsEmpty(strMandatorID) Then
                mdTools.ShowInfo(mdGlobals._TF("Für das Produkt {0} fehlt beim Posten {1} die Objekt-ID.", oFonds.ProductName, keyword), mdGlobals._TF("Verlinken Sie in den Definitionen beim Produkt {0} den Posten {1} mit einem Objekt.", oFonds.ProductName, keyword))
                Return Nothing
            Else
                ' alle Zeichen entfernen, die kein alphanumerisches Zeichen sind
                Return System.Text.RegularExpressions.Regex.Replace(strMandatorID.ToUpper().Replace(" ", ""), "[^A-Z0-9]", "")
            End If
        End Function

        ''' <summary>
        ''' Berechnet die Summe der angeforderten Posten für die Lieferung
        ''' </summary>
        ''' <param name="arrKeywords">Posten(texte)</param>
        Private Function GetEURSum(ParamArray arrKeywords As String()) As Decimal
            ' Each keyword is resolved separately through GetData. A keyword listed twice is
            ' counted twice.
            Dim total As Decimal = 0
            For Each keyword In arrKeywords
                Dim riPosten = GetData(keyword, {})
                If Not riPosten Is Nothing Then
                    total += riPosten.EURWert
                End If
            Next
            Return total
        End Function

        ''' <summary>
        ''' Berechnet die Summe der angeforderten Posten für die Lieferung
        ''' </summary>
        ''' <param name="arrKeywords">Posten(texte)</param>
        Private Function GetTEURSum(ParamArray arrKeywords As String()) As Decimal
            ' TEUR counterpart of GetEURSum. It adds each keyword's TEUR value, as delivered by
            ' GetData.
            Dim total As Decimal = 0
            For Each keyword In arrKeywords
                Dim riPosten = GetData(keyword, {})
                If Not riPosten Is Nothing Then
                    total += riPosten.TEURWert
                End If
            Next
            Return total
        End Function

        ''' <summary>
        ''' Collects the transactions of one keyword into a clGroupResult whose Groups hold one
        ''' merged clGroup per key. arrGroup is passed on to CalcGroup. With
        ''' bIncludeQueryPreviousMonth, previous-month transactions are added into the same groups
        ''' as previous-period values.
        ''' </summary>
        Private Function GetData(keyword As String, arrGroup As String(), Optional bIncludeQueryPreviousMonth As Boolean = False) As clGroupResult
            Dim riPosten As New clGroupResult

            Dim itemsKeyword = New Dictionary(Of String, clGroup)

            ' Only the first structure row with a matching keyword is used. If none matches, only
            ' the ERLOES part below can fill the result.
            Dim rdPP = arrAufbau.Where(Function(r As clRowData) r.FieldData(xtbl.MA.Keyword).ValueString = keyword).FirstOrDefault()
            Dim nFilterToSign As Integer? = Nothing
            If Not rdPP Is Nothing Then
                ' When the field map contains Q13P5 and the row has a value in that field, only
                ' positive transactions of this keyword are kept.
                If mdGlobals.FieldMap.ContainsKey("Q13P5") Then
                    ' Sonderbehandlung für Einzahlungen in oder Auszahlungen aus geschlossenen Fonds:
                    ' Anschaffungskosten gewichten mit dem Wert des Erlöses
                    Dim fEREIGNIS As clRowData.clFieldData = rdPP.FieldData("Q13P5", Nothing)
                    If mdTools.IsNotEmpty(fEREIGNIS.ValueStringNullable) Then
                        nFilterToSign = 1 ' darstellung immer positiv, auch wenn die Buchung negativ ist, i.e. Rückzahlung KG
                    End If
                End If

                ' Each sub row is processed twice. First with its own sub rows as current-period
                ' data, then, if requested, with transactions queried for the delivery period
                ' shifted back by one. Passing Nothing for bNegateValues means False, so values
                ' keep their sign.
                For Each rd As clRowData In rdPP.SubRows
                    ' Suche in den Buchungssätzen - noch OHNE Filter zur Periode!
                    CalcTransactions(arrGroup, riPosten, False, Nothing, nFilterToSign, itemsKeyword, rd, rd.SubRows)
                    If bIncludeQueryPreviousMonth Then
                        CalcTransactions(arrGroup, riPosten, True, Nothing, nFilterToSign, itemsKeyword, rd, QueryTransactions(DataBlock, rd, New clCalcTerms(LieferungZeitraum.ShiftedTerm(-1), 0)))
                    End If
                Next
            End If

            ' Behandlung Erlöse
            ' ==========================
            ' Sonderbehandlung für Einzahlungen in oder Auszahlungen aus geschlossenen Fonds:
            ' Erlös (als negativer Anteil zu gewichten)

            Dim rßPP As clRowData = Nothing
            ' The ERLOES rows are only read when the field map contains Q13P5.
            If mdGlobals.FieldMap.ContainsKey("Q13P5") Then
                rßPP = arrAufbau.Where(Function(r As clRowData) r.FieldData(xtbl.MA.Keyword).ValueString = "ERLOES").FirstOrDefault()
            End If

            If Not rßPP Is Nothing Then
                ' The filter value -1 keeps only negative transactions. CalcTransactions tests the
                ' sign before negating, so a booking of -300 is added as +300.
                nFilterToSign = -1

                For Each rsPP As clRowData In rßPP.SubRows
                    CalcTransactions(arrGroup, riPosten, False, True, nFilterToSign, itemsKeyword, rsPP, rsPP.SubRows)
                    If bIncludeQueryPreviousMonth Then
                        CalcTransactions(arrGroup, riPosten, True, True, nFilterToSign, itemsKeyword, rsPP, QueryTransactions(DataBlock, rsPP, New clCalcTerms(LieferungZeitraum.ShiftedTerm(-1), 0)))
                    End If
                Next
            End If

            ' NEU - Ergebnis ist jetzt eine Gruppierung nach Schlüssel
            riPosten.Groups = itemsKeyword.Values

            ' Always returns a result object, also when nothing matched, in which case Groups is
            ' empty.
            Return riPosten
        End Function

        ''' <summary>
        ''' Summiert alle relevanten Buchungssätze für gegebene Postendefinitionen
        ''' </summary>
        Private Sub CalcTransactions(arrGroup As String(), out As clGroupResult, bVorMonat As Boolean, bNegateValues As Boolean, nFilterToSign As Integer?,
                                     items As Dictionary(Of String, clGroup), rdPP As clRowData, arrBD As List(Of clRowData))
            ' Each transaction becomes a clGroup via CalcGroup. The sign filter, the optional
            ' negation and the merge by key are then applied to it in that order.
            For Each rsPP2 As clRowData In arrBD
                Dim riDetail = CalcGroup(arrGroup, rdPP, rsPP2, bVorMonat)
                If nFilterToSign.HasValue Then
                    ' The previous-month pass tests the previous-period EUR value, the current
                    ' pass tests the current one. A zero value has sign 0 and is dropped whenever
                    ' a filter is set.
                    Dim nSign As Integer = Math.Sign(If(bVorMonat, riDetail.EURWertVorPeriode, riDetail.EURWert))
                    If nSign <> nFilterToSign Then
                        Continue For
                    End If
                End If

                If bNegateValues Then
                    ' EUR, previous-period EUR, raw value and TEUR are all flipped together so
                    ' that they stay consistent. TEURWertVorPeriode is not touched here.
                    riDetail.EURWert = riDetail.EURWert * -1
                    riDetail.EURWertVorPeriode = riDetail.EURWertVorPeriode * -1

                    riDetail.Wert = riDetail.Wert * -1
                    riDetail.TEURWert = riDetail.TEURWert * -1
                End If
                ' Transactions with the same key are merged through Add. This joins current and
                ' previous-month passes and ERLOES rows into one group. The first transaction for
                ' a key is stored as the group object itself.
                If items.ContainsKey(riDetail.Key) Then
                    items(riDetail.Key).Add(riDetail)
                Else
                    items(riDetail.Key) = riDetail
                End If
            Next
        End Sub

        ''' <summary>
        ''' Ermittelt den korrespondierenden Anfangsbestand (AB) vom Bestandsdatum (BD) 
        ''' </summary>
        ''' <param name="rdBD">Buchungssatz mit Bestandsdatum</param>
        ''' <returns>Buchungssatz mit Anfangsbestand</returns>
        Private Function GetAB(rdBD As clRowData) As clRowData
            ' Reads the first matching ID from DataBlock, using a filter built from the row's Key
            ' and Owner. An empty result means there is no starting-balance row, and Nothing is
            ' returned.
            Dim stID = mdTypes.MakeText(DataBlock.GetDom("8A000", enDOMFunction.DOMFirst, "8A660," + rdBD.Key + "&8A999," + rdBD.Owner, Nothing, Nothing, False))
            If String.IsNullOrEmpty(stID) Then
                Return Nothing
            End If
            ' The ID is combined with the same Owner to load the row from the AB table.
            Return DataBlock.QueryRow(New clRowIdentifier(stID, rdBD.Owner, xtbl.AB.Table), False)
        End Function
    End Class
End Class
