' Builds the XML fragment that describes one reported company holding within a detail row of the
' report. The element carries company data, the kind of participation and the key figures. A
' balance-sheet block is added only when the row is not marked as a later submission. All elements
' come from XML literals, so they take the default XML namespace imported at the top of the file.
' Values are read from the row's own fields and passed through shared conversion helpers
' (ConvertBool, ParseThousandValue, ElementOrNothing, MakeText, FixString, GetBilanzEintrag)
' before they are embedded.
#Disable Warning BC42105, BC42106, BC42107, BC42016, BC42024, BC42025, BC42029, BC42036, BC42049, BC42309, BC42353, BC42354

Imports Renci.SshNet
Imports System.Xml.Schema
Imports Microsoft.Identity.Client
Imports mimevel.crypto
Imports Newtonsoft.Json.Linq
Imports eAgentur.Meldewesen.TypeDefs
Imports <xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01">

Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk



    Partial Public Class clBBkAWS_Details
        Inherits clRowObjectsBase

        Friend Function GetK4D(MeldungsTeil As clBBkAWS_Kx) As XElement
            ' Only the exact value "wird-nachgereicht" selects the short form. Any other Meldeart
            ' value, including Nothing or an empty string, fails this comparison and falls through
            ' to the full form with the balance sheet. The same Meldeart value is also written
            ' into the meldeart attribute in both branches.
            If Me.Meldeart = "wird-nachgereicht" Then
                ' K4D für nicht veröffentlichte hinzufügen
                Dim K4D As XElement = <K4D lfdnr=<%= Me.LfdNummer %> meldeart=<%= Me.Meldeart %>><%= New XComment("K4D mimevel://" & Me.Identifier.FullID) %>
                                          <FIRMA>
                                              <NAME><%= clReporting.FixString(Me.FirmaName) %></NAME>
                                              <SITZ><%= clReporting.FixString(Me.FirmaSitz) %></SITZ>
                                              <WIRTSCHAFTSZWEIG><%= Me.FirmaWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                                              <INTERNEFNR><%= Me.FirmaInterneFNr %></INTERNEFNR>
                                              <LAND><%= Me.FirmaLand %></LAND>
                                              <SELBSTAENDIG><%= ConvertBool(Me.FirmaSelbststaendig) %></SELBSTAENDIG>
                                              <LAND-ENDEIGENTUEMER><%= Me.FirmaLandOwner %></LAND-ENDEIGENTUEMER>
                                          </FIRMA>
                                          <BETEILIGUNGSART unmittelbar-beteiligt=<%= ConvertBool(Me.Unmittelbar) %> mittelbar-beteiligt=<%= ConvertBool(Me.Mittelbar) %> unmittelbar-bsnotiert=<%= ConvertBool(Me.UnmittelbarBsNotiert) %>>
                                              <%= ElementOrNothing("P47", ParseThousandValue(Me.P47_Boersenwert)) %>
                                              <%= ElementOrNothing("ISIN", MakeText(Me.ISINBet)) %>
                                              <%= ElementOrNothing("ANTEIL", MakeText(Me.Anteil).Replace(","c, "."c)) %>
                                          </BETEILIGUNGSART>
                                          <KENNGROESSEN>
                                              <UMSATZ einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(Me.Umsatz) %></UMSATZ>
                                              <BESCHAEFTIGTE><%= Me.Beschaeftigte %></BESCHAEFTIGTE>
                                          </KENNGROESSEN>
                                      </K4D>
                ' In the short form, the element ends after KENNGROESSEN. No BILANZ element is
                ' produced, so the balance-sheet fields of this row (Bilanzstichtag, the P11 to
                ' P54 values, Vorabausschuettung and Erlaeuterung) are not read on this path.
                Return K4D
            Else
                ' K4D für veröffentlichte hinzufügen
                Dim K4D As XElement = <K4D lfdnr=<%= Me.LfdNummer %> meldeart=<%= Me.Meldeart %>><%= New XComment("K4D mimevel://" & Me.Identifier.FullID) %>
                                          <FIRMA>
                                              <NAME><%= clReporting.FixString(Me.FirmaName) %></NAME>
                                              <SITZ><%= clReporting.FixString(Me.FirmaSitz) %></SITZ>
                                              <WIRTSCHAFTSZWEIG><%= Me.FirmaWirtschaftszweig %></WIRTSCHAFTSZWEIG>
                                              <INTERNEFNR><%= Me.FirmaInterneFNr %></INTERNEFNR>
                                              <LAND><%= Me.FirmaLand %></LAND>
                                              <SELBSTAENDIG><%= ConvertBool(Me.FirmaSelbststaendig) %></SELBSTAENDIG>
                                              <LAND-ENDEIGENTUEMER><%= Me.FirmaLandOwner %></LAND-ENDEIGENTUEMER>
                                          </FIRMA>
                                          <BETEILIGUNGSART unmittelbar-beteiligt=<%= ConvertBool(Me.Unmittelbar) %> mittelbar-beteiligt=<%= ConvertBool(Me.Mittelbar) %> unmittelbar-bsnotiert=<%= ConvertBool(Me.UnmittelbarBsNotiert) %>>
                                              <%= ElementOrNothing("P47", ParseThousandValue(Me.P47_Boersenwert)) %>
                                              <%= ElementOrNothing("ISIN", MakeText(Me.ISINBet)) %>
                                              <%= ElementOrNothing("ANTEIL", MakeText(Me.Anteil).Replace(","c, "."c)) %>
                                          </BETEILIGUNGSART>
                                          <KENNGROESSEN>
                                              <UMSATZ einheit="Waehrung" dimension="Tsd"><%= ParseThousandValue(Me.Umsatz) %></UMSATZ>
                                              <BESCHAEFTIGTE><%= Me.Beschaeftigte %></BESCHAEFTIGTE>
                                          </KENNGROESSEN>
                                          <BILANZ nationalebilanz=<%= ConvertBool(Me.NationaleBilanz) %>>
                                              <BILANZSTICHTAG><%= Me.Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                                              <%= GetBilanzEintrag("P11", Me.P11_Sachanlagen) %>
                                              <%= GetBilanzEintrag("P12", Me.P12_Finanzanlagen) %>
                                              <%= GetBilanzEintrag("P13", Me.P13_AnteileBeteiligungen) %>
                                              <%= GetBilanzEintrag("P15", Me.P15_MelderAnteilP50) %>
                                              <%= GetBilanzEintrag("P17", Me.P17_Umlaufvermögen) %>
                                              <%= GetBilanzEintrag("P19", Me.P19_MelderAnteilP52) %>
                                              <%= GetBilanzEintrag("P21", Me.P21_UebrigeAktiva) %>
                                              <%= GetBilanzEintrag("P22", Me.P22_NichtEKgedeckterFehlbetrag) %>
                                              <%= GetBilanzEintrag("P23", Me.P23_Kommanditkapital) %>
                                              <%= GetBilanzEintrag("P24", Me.P24_MelderAnteilP23) %>
                                              <%= GetBilanzEintrag("P29", Me.P29_Kaptialruecklagen) %>
                                              <%= GetBilanzEintrag("P30", Me.P30_Gewinnruecklagen) %>
                                              <%= GetBilanzEintrag("P31", Me.P31_GewinnVerlustVortrag) %>
                                              <%= GetBilanzEintrag("P32", Me.P32_JahresUeberschussFehlbetrag) %>
                                              <%= GetBilanzEintrag("P33", Me.P33_Verbindlichkeiten) %>
                                              <%= GetBilanzEintrag("P35", Me.P35_VeAusland) %>
                                              <%= GetBilanzEintrag("P37", Me.P37_VeInland) %>
                                              <%= GetBilanzEintrag("P38", Me.P38_MelderAnteilP37) %>
                                              <%= GetBilanzEintrag("P39", Me.P39_UebrigePassiva) %>
                                              <%= GetBilanzEintrag("P40", Me.P40_Bilanzsumme) %>
                                              <%= GetBilanzEintrag("P49", Me.P49_AusleihungenAusland) %>
                                              <%= GetBilanzEintrag("P50", Me.P50_AusleihungenInland) %>
                                              <%= GetBilanzEintrag("P51", Me.P51_FoAusland) %>
                                              <%= GetBilanzEintrag("P52", Me.P52_FoInland) %>
                                              <%= GetBilanzEintrag("P53", Me.P53_K3_EkVeraenderungen) %>
                                              <%= GetBilanzEintrag("P54", Me.P54_MelderAnteilP13) %>
                                              <VORABAUSSCHUETTUNG><%= clReporting.FixString(RemoveVbCrLf(Me.Vorabausschuettung)) %></VORABAUSSCHUETTUNG>
                                              <ERLAEUTERUNG><%= clReporting.FixString(RemoveVbCrLf(Me.Erlaeuterung)) %></ERLAEUTERUNG>
                                          </BILANZ>
                                      </K4D>
                ' The full form adds BILANZ after KENNGROESSEN. The nationalebilanz flag goes
                ' through ConvertBool, and the balance-sheet date is formatted with the pattern
                ' "yyyy-MM-dd": four-digit year, then two-digit month and day. The P-numbered
                ' entries are emitted through GetBilanzEintrag in ascending order from P11 to P54,
                ' so their order in the output follows the order of these lines. The two free-text
                ' fields pass first through RemoveVbCrLf and then through FixString before they
                ' become the last two children.
                Return K4D
            End If

        End Function
    End Class

End Class
