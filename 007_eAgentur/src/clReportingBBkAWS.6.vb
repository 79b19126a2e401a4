' Builds the XML fragments for one detail row of a reporting document: the K4I company block, the
' ABGANG (disposal) block and the optional KAEUFER (buyer) block. Each method reads only the row's
' own properties and returns a standalone XElement for the caller to place into the larger report.
' The default namespace imported here applies to every unprefixed XML literal below, so all
' returned elements and their children share it. Each block carries an XComment holding the row's
' Identifier.FullID, so any output element can be traced back to the row that produced it.
Imports <xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01">

Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk

    Partial Public Class clBBkAWS_Details
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Builds one K4I element whose shape depends on Meldeart. The firm, holding-type and
        ''' key-figure parts are the same in both branches, and only the full variant adds BILANZ.
        ''' Optional children come from ElementOrNothing, and an embedded Nothing adds no node, so
        ''' those tags are simply left out rather than written empty.
        ''' </summary>
        Friend Function GetK4I(MeldungsTeil As clReportingBBkAWS.clBBkAWS_Kx) As XElement
            ' "wird-nachgereicht" marks balance data to be supplied later, so this variant omits
            ' the whole BILANZ block. Any other Meldeart value, including an empty one, falls
            ' through to the full element.
            If Meldeart = "wird-nachgereicht" Then
                ' ANTEIL turns the decimal comma into a dot, so an entry of "25,5" is written as
                ' "25.5". The UMSATZ attributes declare the value as a currency amount in
                ' thousands.
                Dim Result = <K4I lfdnr=<%= LfdNummer %>
                                 meldeart=<%= Meldeart %>>
                                 <%= New XComment("K4I mimevel://" & Identifier.FullID) %>
                                 <FIRMA>
                                     <NAME><%= clReporting.FixString(FirmaName) %></NAME>
                                     <SITZ><%= clReporting.FixString(FirmaSitz) %></SITZ>
                                     <WIRTSCHAFTSZWEIG><%= FirmaWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                                     <INTERNEFNR><%= FirmaInterneFNr %></INTERNEFNR>
                                 </FIRMA>
                                 <%= ElementOrNothing("RECHTSFORM", Rechtsform) %>
                                 <BETEILIGUNGSART unmittelbar-beteiligt=<%= ConvertBool(Unmittelbar) %>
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
                                 </KENNGROESSEN>
                             </K4I>

            ' Returns the short variant, so the balance fields below are never read for deferred
            ' reports.
            Return Result
            End If

            ' This literal repeats the short variant's content and then appends BILANZ, so any
            ' change to the shared part has to be made in both literals. BILANZSTICHTAG is
            ' formatted as yyyy-MM-dd, so it is always year, month and day with zero padding.
            ' Free-text fields pass through RemoveVbCrLf before FixString, so line breaks entered
            ' by users do not reach the element text.
            Dim Result2 = <K4I lfdnr=<%= LfdNummer %>
                              meldeart=<%= Meldeart %>>
                              <%= New XComment("K4I mimevel://" & Identifier.FullID) %>
                              <FIRMA>
                                  <NAME><%= clReporting.FixString(FirmaName) %></NAME>
                                  <SITZ><%= clReporting.FixString(FirmaSitz) %></SITZ>
                                  <WIRTSCHAFTSZWEIG><%= FirmaWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                                  <INTERNEFNR><%= FirmaInterneFNr %></INTERNEFNR>
                              </FIRMA>
                              <%= ElementOrNothing("RECHTSFORM", Rechtsform) %>
                              <BETEILIGUNGSART unmittelbar-beteiligt=<%= ConvertBool(Unmittelbar) %>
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
                              </KENNGROESSEN>
                              <BILANZ nationalebilanz=<%= ConvertBool(NationaleBilanz) %>>
                                  <BILANZSTICHTAG><%= Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                                  <%= GetBilanzEintrag("P10", P10_UmbFirmaAnteilP08) %>
                                  <%= GetBilanzEintrag("P11", P11_Sachanlagen) %>
                                  <%= GetBilanzEintrag("P12", P12_Finanzanlagen) %>
                                  <%= GetBilanzEintrag("P13", P13_AnteileBeteiligungen) %>
                                  <%= GetBilanzEintrag("P15", P15_MelderAnteilP50) %>
                                  <%= GetBilanzEintrag("P17", P17_Umlaufvermögen) %>
                                  <%= GetBilanzEintrag("P19", P19_MelderAnteilP52) %>
                                  <%= GetBilanzEintrag("P21", P21_UebrigeAktiva) %>
                                  <%= GetBilanzEintrag("P22", P22_NichtEKgedeckterFehlbetrag) %>
                                  <%= GetBilanzEintrag("P23", P23_Kommanditkapital) %>
                                  <%= GetBilanzEintrag("P25", P25_UmbFirmaAnteilP23) %>
                                  <%= GetBilanzEintrag("P29", P29_Kaptialruecklagen) %>
                                  <%= GetBilanzEintrag("P30", P30_Gewinnruecklagen) %>
                                  <%= GetBilanzEintrag("P31", P31_GewinnVerlustVortrag) %>
                                  <%= GetBilanzEintrag("P32", P32_JahresUeberschussFehlbetrag) %>
                                  <%= GetBilanzEintrag("P33", P33_Verbindlichkeiten) %>
                                  <%= GetBilanzEintrag("P35", P35_VeAusland) %>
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
                                  <VORABAUSSCHUETTUNG><%= clReporting.FixString(RemoveVbCrLf(Vorabausschuettung)) %></VORABAUSSCHUETTUNG>
                                  <ERLAEUTERUNG><%= clReporting.FixString(RemoveVbCrLf(Erlaeuterung)) %></ERLAEUTERUNG>
                              </BILANZ>
                          </K4I>

            ' BILANZ entries are emitted in ascending position-code order, from P10 through P54.
            Return Result2

        End Function

        ''' <summary>
        ''' Builds the ABGANG element for a firm that left the holding. The reason code goes into
        ''' the alt attribute, and the block otherwise mirrors FIRMA with name, seat, sector and
        ''' internal number.
        ''' </summary>
        Friend Function GetAbgang() As XElement
            ' No field here is checked for empty input, so an empty row still produces an ABGANG
            ' element, just with empty children.
            Dim Result = <ABGANG alt=<%= Abgangsgrund %>>
                             <%= New XComment("Abgang mimevel://" & Identifier.FullID) %>
                             <NAME><%= clReporting.FixString(AbgangName) %></NAME>
                             <SITZ><%= clReporting.FixString(AbgangSitz) %></SITZ>
                             <WIRTSCHAFTSZWEIG><%= AbgangWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                             <INTERNEFNR><%= AbgangInterneFNr %></INTERNEFNR>
                         </ABGANG>

            ' Unlike GetKaeufer, this method returns an element in every case, so deciding whether
            ' a disposal applies is left to the caller.
            Return Result
        End Function

        ''' <summary>
        ''' Builds the optional KAEUFER (buyer) block with the same four child elements as ABGANG.
        ''' </summary>
        Friend Function GetKaeufer() As XElement
            ' An empty or missing buyer name suppresses the whole block, even if the other buyer
            ' fields are filled. A caller that embeds the result in a literal then gets no KAEUFER
            ' node at all.
            If String.IsNullOrEmpty(KaeuferName) Then Return Nothing

            ' The buyer's seat, sector and internal number are written as they stand, so only the
            ' name decides whether the block is produced.
            Dim Result = <KAEUFER>
                             <%= New XComment("Kaeufer mimevel://" & Identifier.FullID) %>
                             <NAME><%= clReporting.FixString(KaeuferName) %></NAME>
                             <SITZ><%= clReporting.FixString(KaeuferSitz) %></SITZ>
                             <WIRTSCHAFTSZWEIG><%= KaeuferWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                             <INTERNEFNR><%= KaeuferInterneFNr %></INTERNEFNR>
                         </KAEUFER>

            ' Returns a new element on every call, so the caller owns it and can attach it
            ' anywhere.
            Return Result
        End Function


    End Class

End Class
