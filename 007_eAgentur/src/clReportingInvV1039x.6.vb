' Builds the XML sections of the 10391 message in the imported default namespace. Each section
' function calls GetData with its keyword and a set of field codes. It returns Nothing when no
' groups come back. Otherwise it wraps the groups in an element named after the keyword, headed by
' an XComment with the row identifier and product. The bNew2026Scheme flag decides whether a
' GESAMTBETRAG total appears, and in Beteiligung it changes the whole layout. GetNotierung picks
' per-unit or percentage quotation from a fund field.
Imports <xmlns="http://www.bundesbank.de/statistik/invv/v1">

Partial Public Class clReportingInvV1039x

	Partial Public Class clInvV_1039x
		Inherits clRowObjectsBase

		Private Function GetNotierung() As XElement

			' Field 21868 of the fund row selects which quotation variant is emitted.
			Dim oData As clRowData.clFieldData = oFonds.Row.FieldData("21868")

			' Only the exact value "stuecknotiert" takes the per-unit branch; any other value,
			' including an empty one, produces the percentage layout.
			If oData.ValueString = "stuecknotiert" Then
				' Prices are rounded to three places with RoundKfmDec and formatted "F3" under the
				' invariant culture, so the separator is always a point and trailing zeros stay,
				' e.g. 12.5 becomes "12.500".
				Dim oElement As XElement = <NOTIERUNG>
											   <STUECKNOTIERT>
												   <UMLAUF_STUECKZAHL><%= BetragAnzahlAsInt("UMLAUF") %></UMLAUF_STUECKZAHL>
												   <AUSGABE_PREIS><%= RoundKfmDec(GetEURSum("AUSGABE"), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture) %></AUSGABE_PREIS>
												   <RUECKNAHME_PREIS><%= RoundKfmDec(GetEURSum("RUECKNAHME"), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture) %></RUECKNAHME_PREIS>
												   <BRUTTOABSATZ_STUECKZAHL><%= BetragAnzahlAsInt("BRUTTOABSATZ") %></BRUTTOABSATZ_STUECKZAHL>
											   </STUECKNOTIERT>
										   </NOTIERUNG>
				Return oElement
			Else
				' Unlike the per-unit branch, nominal values come from BetragAsInt instead of
				' BetragAnzahlAsInt, and the redemption rate comes from GetRuecknahme rather than
				' GetEURSum("RUECKNAHME").
				Dim oElement As XElement = <NOTIERUNG>
											   <PROZENTNOTIERT>
												   <UMLAUF_NOMINALWERT><%= BetragAsInt("UMLAUF") %></UMLAUF_NOMINALWERT>
												   <AUSGABE_KURS><%= RoundKfmDec(GetEURSum("AUSGABE"), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture) %></AUSGABE_KURS>
												   <RUECKNAHME_KURS><%= RoundKfmDec(GetRuecknahme(), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture) %></RUECKNAHME_KURS>
												   <BRUTTOABSATZ_NOMINALWERT><%= BetragAsInt("BRUTTOABSATZ") %></BRUTTOABSATZ_NOMINALWERT>
											   </PROZENTNOTIERT>
										   </NOTIERUNG>
				Return oElement
			End If

		End Function

		Private Function Bankguthaben(keyword As String, bNew2026Scheme As Boolean) As XElement

			Dim lrGroups As clGroupResult = GetData(keyword, {"60364", "P1608", "P1814", "P1815"}, False)
			' Returning Nothing signals an empty section; an XML literal that embeds Nothing adds
			' no content for it.
			If Not lrGroups.Groups.Any() Then Return Nothing

			' The element name is the namespace plus keyword, so the same function serves any
			' keyword passed in. Under the old scheme a GESAMTBETRAG total precedes the items,
			' while under the new scheme If(...) yields Nothing and the total is left out.
			Dim ocElement As XElement = <<%= GetXmlNamespace() + keyword %>>
											<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
											<%= If(Not bNew2026Scheme,
												<GESAMTBETRAG><%= lrGroups.TEURWert() %></GESAMTBETRAG>,
												Nothing) %>
											<%= lrGroups.Groups.Select(Function(r) <BANKGUTHABEN>
																					   <ANGABEN>
																						   <BETRAG><%= r.TEURWert %></BETRAG>
																						   <ART><%= r.Bankguthaben %></ART>
																					   </ANGABEN>
																				   </BANKGUTHABEN>) %>
										</>

			Return ocElement

		End Function

		Private Function Kryptowerte(keyword As String) As XElement

			' Unlike the other sections there is no scheme flag and no total.
			Dim lrGroups As clGroupResult = GetData(keyword, {"P1808", "8A802"}, False)
			If Not lrGroups.Groups.Any() Then Return Nothing

			' Amounts use RoundToLong on EURWert rather than TEURWert, and each item also carries
			' WaehrungPP and Anzahl.
			Dim ocElement As XElement = <<%= GetXmlNamespace() + keyword %>>
											<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
											<%= lrGroups.Groups.Select(Function(g) <KRYPTOWERTE>
																					   <BETRAG><%= RoundToLong(g.EURWert) %></BETRAG>
																					   <KRYPTOWERT><%= g.WaehrungPP %></KRYPTOWERT>
																					   <STUECKZAHL><%= g.Anzahl %></STUECKZAHL>
																				   </KRYPTOWERTE>) %>
										</>

			Return ocElement

		End Function

		Private Function Forderungen(keyword As String, bNew2026Scheme As Boolean) As XElement

			Dim lrGroups As clGroupResult = GetData(keyword, {"60364", "P1608", "P1814", "P1815", "P1817", "P1839"}, False)
			If Not lrGroups.Groups.Any() Then Return Nothing

			Dim ocElement As XElement = <<%= GetXmlNamespace() + keyword %>>
											<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
											<%= If(Not bNew2026Scheme,
												<GESAMTBETRAG><%= lrGroups.TEURWert() %></GESAMTBETRAG>,
												Nothing) %>
											<%= lrGroups.Groups.Select(Function(g)
																		   ' Each group becomes an ANGABEN block with amount
																		   ' and country, nested inside its own
																		   ' FORDERUNGEN__DRITTLAND_EWR element.
																		   Dim ocAngaben As XElement = <ANGABEN>
																										   <BETRAG><%= g.TEURWert %></BETRAG>
																										   <LAND><%= g.Land %></LAND>
																									   </ANGABEN>

																		   Return <FORDERUNGEN__DRITTLAND_EWR><%= ocAngaben %></FORDERUNGEN__DRITTLAND_EWR>

																	   End Function) %>
										</>

			Return ocElement

		End Function

		Private Function Vermoegen(keyword As String, bNew2026Scheme As Boolean) As XElement

			' Items in this section carry only an amount, with no country.
			Dim lrGroups As clGroupResult = GetData(keyword, {"P1608", "P16H0"}, False)
			If Not lrGroups.Groups.Any() Then Return Nothing

			Dim ocElement As XElement = Nothing

			ocElement = <<%= GetXmlNamespace() + keyword %>>
							<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
							<%= If(Not bNew2026Scheme,
								<GESAMTBETRAG><%= lrGroups.TEURWert() %></GESAMTBETRAG>,
								Nothing) %>
							<%= lrGroups.Groups.Select(Function(g) <VERMOEGEN_VERMOEGENSGEGENST>
																	   <ANGABEN>
																		   <BETRAG><%= g.TEURWert %></BETRAG>
																	   </ANGABEN>
																   </VERMOEGEN_VERMOEGENSGEGENST>) %>
						</>

			Return ocElement

		End Function

		Private Function VermoegenGrundst(keyword As String, bNew2026Scheme As Boolean) As XElement

			' Adds field H0823 to the query, and each item reports LAND next to its amount.
			Dim lrGroups As clGroupResult = GetData(keyword, {"P1608", "P16H0", "H0823"}, False)
			If Not lrGroups.Groups.Any() Then Return Nothing

			Dim ocElement As XElement = <<%= GetXmlNamespace() + keyword %>>
											<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
											<%= If(Not bNew2026Scheme,
												<GESAMTBETRAG><%= lrGroups.TEURWert() %></GESAMTBETRAG>,
												Nothing) %>
											<%= lrGroups.Groups.Select(Function(g) <VERMOEGEN_GRUNDSTUECKE>
																					   <ANGABEN>
																						   <BETRAG><%= g.TEURWert %></BETRAG>
																						   <LAND><%= g.Land %></LAND>
																					   </ANGABEN>
																				   </VERMOEGEN_GRUNDSTUECKE>) %>
										</>

			Return ocElement

		End Function

		Private Function Beteiligung(keyword As String, bNew2026Scheme As Boolean) As XElement
			Dim lrGroups As clGroupResult = GetData(keyword, {"P1608", "P16H0"}, False)
			If Not lrGroups.Groups.Any() Then Return Nothing

			Dim ocElement As XElement = Nothing

			' The new scheme merges groups by MandatorID and emits one BETEILIGUNGEN element with
			' only the LEI per distinct ID.
			If bNew2026Scheme Then

				Dim lrDict As New Dictionary(Of String, clGroup)
				For Each lrGroup As clGroup In lrGroups.Groups
					' A group is dropped with a trace only when it has no MandatorID and a zero
					' value; a group that lacks just one of the two is kept.
					If IsEmpty(lrGroup.MandatorID) AndAlso lrGroup.EURWert = 0 Then
						Trace(_TF("clReportingInvV1039x.Beteiligung({0}): Posten aus Meldung entfernt, da ObjektID fehlt", keyword), "", "")
						Continue For
					End If
					If Not lrDict.ContainsKey(lrGroup.MandatorID) Then
						lrDict.Add(lrGroup.MandatorID, lrGroup)
					Else
						' Duplicates add their value into the first group stored for that ID. For
						' example, 100 and 50 under one ID give a single entry of 150. This
						' changes the clGroup object taken from lrGroups.
						lrDict(lrGroup.MandatorID).EURWert += lrGroup.EURWert
					End If
				Next
				ocElement = <<%= GetXmlNamespace() + keyword %>>
								<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
								<%= lrDict.Values.Select(Function(g) <BETEILIGUNGEN>
																		 <LEI><%= g.MandatorID %></LEI>
																	 </BETEILIGUNGEN>) %>
							</>

			Else

				' The old scheme writes the total followed by ANGABEN elements directly under the
				' keyword element, with no per-item wrapper element.
				ocElement = <<%= GetXmlNamespace() + keyword %>>
								<%= New XComment($"Meldung 10391 {keyword} mimevel://{Row.Identifier} {Produkt}") %>
								<GESAMTBETRAG><%= lrGroups.TEURWert() %></GESAMTBETRAG>
								<%= lrGroups.Groups.Select(Function(g) <ANGABEN>
																		   <BETRAG><%= g.TEURWert %></BETRAG>
																		   <LAND><%= g.Land %></LAND>
																	   </ANGABEN>) %>
							</>

			End If

			Return ocElement

		End Function

	End Class



End Class
