' Builds the XML element for one K3 report part from the fields of the current details row, using
' VB XML literals with embedded expressions. The single function picks between two templates
' depending on the report type. Both templates share the same header attributes, company block,
' participation block and key figures; only the full report adds the balance-sheet block.
' Formatting of values is delegated to helpers such as FixString, ParseThousandValue, ConvertBool,
' MakeText, ElementOrNothing, GetUmbFirma and GetBilanzEintrag, which this code relies on but does
' not define.
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Imports eAgentur.clReportingBBkAWS
Imports eAgentur.clReportingBBkAWS.clBBkAWS_Details
Imports eAgentur.clReportingBBk.clBBkExporte
Imports eAgentur.Meldewesen.clReportingBBkAWS.clMeldungAuslandKap
Imports mimevel

Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk

    Partial Public Class clBBkAWS_Details
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Erzeugt XML für eine K3-Meldung
        ''' - aus Details_Q4(Q1.2) und ihren verknüpften Rekords 
        ''' </summary>
        Friend Function GetK3(MeldungsTeil As clBBkAWS_Kx) As XElement

            ' A report whose type is exactly the string "wird-nachgereicht" gets the short
            ' template without the BILANZ section, since the balance figures follow later. The
            ' comparison is case-sensitive and exact, so any other spelling or value falls through
            ' to the full template. The two templates repeat their common parts verbatim, so any
            ' change to the header, FIRMA, BETEILIGUNGSART or KENNGROESSEN must be made in both
            ' branches to keep the outputs consistent.
            If Me.Meldeart = "wird-nachgereicht" Then

                ' The default xmlns on the root is inherited by every literal child element, so
                ' all nested elements land in the same namespace while the attributes stay
                ' unqualified. The embedded XComment carries the row's full identifier into the
                ' output so a generated element can be traced back to its source record. Where an
                ' embedded expression yields Nothing, the XML literal simply omits it, which is
                ' how optional children such as P47, ISIN or ANTEIL can be absent. ANTEIL swaps
                ' the decimal comma for a dot, so a text of "12,5" is written as "12.5".
                Dim xgroup As XElement =
                    <K3 xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"
                        lfdnr=<%= LfdNummer %>
                        meldeart=<%= Meldeart %>
                        neu=<%= NeuMeldungGrund %>>
                        <%= New XComment("K3 mimevel://" & Identifier.FullID) %>
                        <FIRMA>
                            <NAME><%= clReporting.FixString(FirmaName) %></NAME>
                            <SITZ><%= clReporting.FixString(FirmaSitz) %></SITZ>
                            <WIRTSCHAFTSZWEIG><%= FirmaWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                            <INTERNEFNR><%= FirmaInterneFNr %></INTERNEFNR>
                            <LAND><%= FirmaLand %></LAND>
                            <SELBSTAENDIG><%= ConvertBool(FirmaSelbststaendig) %></SELBSTAENDIG>
                        </FIRMA>
                        <BETEILIGUNGSART
                            unmittelbar-beteiligt=<%= ConvertBool(Unmittelbar) %>
                            mittelbar-beteiligt=<%= ConvertBool(Mittelbar) %>
                            unmittelbar-bsnotiert=<%= ConvertBool(UnmittelbarBsNotiert) %>>
                            <%= ElementOrNothing("P47", ParseThousandValue(P47_Boersenwert)) %>
                            <%= ElementOrNothing("ISIN", MakeText(ISINBet)) %>
                            <%= ElementOrNothing("ANTEIL", MakeText(Anteil).Replace(","c, "."c)) %>
                            <%= GetUmbFirma() %>
                        </BETEILIGUNGSART>
                        <KENNGROESSEN>
                            <UMSATZ einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(Umsatz) %></UMSATZ>
                            <BESCHAEFTIGTE><%= Beschaeftigte %></BESCHAEFTIGTE>
                            <SACHANLAGEN einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(P56_TangibleAssets) %></SACHANLAGEN>
                            <PERSONALAUFWAND einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(P57_PersonnelExpenses) %></PERSONALAUFWAND>
                        </KENNGROESSEN>
                    </K3>
                ' The short variant ends after KENNGROESSEN; callers receive a K3 element with no
                ' BILANZ child.
                Return xgroup
            Else
                ' The full variant repeats the short template and then appends BILANZ. The balance
                ' date is formatted with the invariant pattern yyyy-MM-dd rather than a
                ' culture-dependent format. Each position is emitted through GetBilanzEintrag with
                ' its position code, in fixed code order from P11 to P55, so output element order
                ' follows the order of these lines. The three free-text fields have line breaks
                ' removed before FixString is applied, which keeps each text on a single line
                ' within its element.
                Dim xgroup As XElement =
                    <K3 xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"
                        lfdnr=<%= LfdNummer %>
                        meldeart=<%= Meldeart %>
                        neu=<%= NeuMeldungGrund %>>
                        <%= New XComment("K3 mimevel://" & Identifier.FullID) %>
                        <FIRMA>
                            <NAME><%= clReporting.FixString(FirmaName) %></NAME>
                            <SITZ><%= clReporting.FixString(FirmaSitz) %></SITZ>
                            <WIRTSCHAFTSZWEIG><%= FirmaWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                            <INTERNEFNR><%= FirmaInterneFNr %></INTERNEFNR>
                            <LAND><%= FirmaLand %></LAND>
                            <SELBSTAENDIG><%= ConvertBool(FirmaSelbststaendig) %></SELBSTAENDIG>
                        </FIRMA>
                        <BETEILIGUNGSART
                            unmittelbar-beteiligt=<%= ConvertBool(Unmittelbar) %>
                            mittelbar-beteiligt=<%= ConvertBool(Mittelbar) %>
                            unmittelbar-bsnotiert=<%= ConvertBool(UnmittelbarBsNotiert) %>>
                            <%= ElementOrNothing("P47", ParseThousandValue(P47_Boersenwert)) %>
                            <%= ElementOrNothing("ISIN", MakeText(ISINBet)) %>
                            <%= ElementOrNothing("ANTEIL", MakeText(Anteil).Replace(","c, "."c)) %>
                            <%= GetUmbFirma() %>
                        </BETEILIGUNGSART>
                        <KENNGROESSEN>
                            <UMSATZ einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(Umsatz) %></UMSATZ>
                            <BESCHAEFTIGTE><%= Beschaeftigte %></BESCHAEFTIGTE>
                            <SACHANLAGEN einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(P56_TangibleAssets) %></SACHANLAGEN>
                            <PERSONALAUFWAND einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(P57_PersonnelExpenses) %></PERSONALAUFWAND>
                        </KENNGROESSEN>
                        <BILANZ nationalebilanz=<%= ConvertBool(NationaleBilanz) %>>
                            <BILANZSTICHTAG><%= Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                            <WAEHRUNG><%= Waehrung %></WAEHRUNG>
                            <%= GetBilanzEintrag("P11", P11_Sachanlagen) %>
                            <%= GetBilanzEintrag("P12", P12_Finanzanlagen) %>
                            <%= GetBilanzEintrag("P13", P13_AnteileBeteiligungen) %>
                            <%= GetBilanzEintrag("P15", P15_MelderAnteilP50) %>
                            <%= GetBilanzEintrag("P16", P16_UmbFirmaAnteilP49) %>
                            <%= GetBilanzEintrag("P17", P17_Umlaufvermögen) %>
                            <%= GetBilanzEintrag("P19", P19_MelderAnteilP52) %>
                            <%= GetBilanzEintrag("P20", P20_UmbFirmaAnteilP51) %>
                            <%= GetBilanzEintrag("P21", P21_UebrigeAktiva) %>
                            <%= GetBilanzEintrag("P22", P22_NichtEKgedeckterFehlbetrag) %>
                            <%= GetBilanzEintrag("P23", P23_Kommanditkapital) %>
                            <%= GetBilanzEintrag("P24", P24_MelderAnteilP23) %>
                            <%= GetBilanzEintrag("P25", P25_UmbFirmaAnteilP23) %>
                            <%= GetBilanzEintrag("P29", P29_Kaptialruecklagen) %>
                            <%= GetBilanzEintrag("P30", P30_Gewinnruecklagen) %>
                            <%= GetBilanzEintrag("P31", P31_GewinnVerlustVortrag) %>
                            <%= GetBilanzEintrag("P32", P32_JahresUeberschussFehlbetrag) %>
                            <%= GetBilanzEintrag("P33", P33_Verbindlichkeiten) %>
                            <%= GetBilanzEintrag("P35", P35_VeAusland) %>
                            <%= GetBilanzEintrag("P36", P36_UmbFirmaAnteilP35) %>
                            <%= GetBilanzEintrag("P37", P37_VeInland) %>
                            <%= GetBilanzEintrag("P38", P38_MelderAnteilP37) %>
                            <%= GetBilanzEintrag("P39", P39_UebrigePassiva) %>
                            <%= GetBilanzEintrag("P40", P40_Bilanzsumme) %>
                            <%= GetBilanzEintrag("P49", P49_AusleihungenAusland) %>
                            <%= GetBilanzEintrag("P50", P50_AusleihungenInland) %>
                            <%= GetBilanzEintrag("P51", P51_FoAusland) %>
                            <%= GetBilanzEintrag("P52", P52_FoInland) %>
                            <%= GetBilanzEintrag("P53", P53_K3_EkVeraenderungen) %>
                            <%= GetBilanzEintrag("P54", P54_MelderAnteilP13) %>
                            <%= GetBilanzEintrag("P55", P55_UmbFirmaAnteilP13) %>
                            <VORABAUSSCHUETTUNG><%= clReporting.FixString(RemoveVbCrLf(Vorabausschuettung)) %></VORABAUSSCHUETTUNG>
                            <RECHNUNGSLEGUNG><%= clReporting.FixString(RemoveVbCrLf(Rechnungslegung)) %></RECHNUNGSLEGUNG>
                            <ERLAEUTERUNG><%= clReporting.FixString(RemoveVbCrLf(Erlaeuterung)) %></ERLAEUTERUNG>
                        </BILANZ>
                    </K3>

                ' The element is returned detached; the caller is responsible for attaching it to
                ' the surrounding report document.
                Return xgroup
            End If

        End Function
    End Class

End Class
