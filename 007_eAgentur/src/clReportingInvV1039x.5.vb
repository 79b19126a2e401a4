' Builds the XML elements for Bundesbank InvV fund reports from one report row, using VB XML
' literals in the invv/v1 namespace. Each report builder first checks MeldungTyp and returns
' Nothing for any other report type, so a caller can ask every builder and an embedded Nothing
' adds no element. GetInvvs_10390 assembles the general data and takes its parent-fund block from
' GetParentFonds, while GetMonatlichInvv_10391 assembles the monthly positions in either the older
' or the 2026 layout. CreateXml packs the 2026-layout 10391 element together with the 10392
' element. All builders read the same row state, such as oFonds, Produkt and Row.Identifier.
Partial Public Class clReportingInvV1039x

    Partial Public Class clInvV_1039x
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Allgemeine Angaben 10390 eines Fonds: Kennung, Art der Meldung mit Grund, Gesellschaft,
        ''' übergeordneter Fonds und Master-Feeder-Status. Andere Meldungsarten liefern Nothing.
        ''' </summary>
        Public Function GetInvvs_10390(bNew2026Scheme As Boolean, ByRef lstErrors As List(Of String)) As XElement
            ' Any other report type yields Nothing, which leaves no trace when the result is
            ' embedded in a larger XML literal.
            If Not MeldungTyp = "InvV_10390" Then Return Nothing

            ' The fund is identified by its ISIN when one is set, otherwise by its BundesbankID as
            ' INTERNE_KNR, unpadded unlike the older 10391 layout. The first, change and last
            ' report flags are checked independently, so each set flag adds its own element, and a
            ' GRUND child appears only when ElementOrNothing yields one. GESELLSCHAFT is written
            ' when a company name or ISIN is present; a Sitzland alone does not create it. The
            ' leading XComment records the row identifier and product for tracing.
            Return <ALLGEMEIN_INVV xmlns="http://www.bundesbank.de/statistik/invv/v1">
                       <%= New XComment("Allgemein 10390 mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                       <BBK_INSTITUTS_ID><%= MakeText(oFonds.BundesbankID) %></BBK_INSTITUTS_ID>
                       <INVV_NAME><%= clReporting.FixString(MakeText(oFonds.GetAddress.Firma)) %></INVV_NAME>
                       <%= If(IsNotEmpty(oFonds.ISIN), <ISIN><%= oFonds.ISIN %></ISIN>, <INTERNE_KNR><%= MakeText(oFonds.BundesbankID) %></INTERNE_KNR>) %>
                       <%= If(Erstmeldung, <ERSTMELDUNG><%= ElementOrNothing("GRUND", GrundErstmeldung) %></ERSTMELDUNG>, Nothing) %>
                       <%= If(Aenderungsmeldung, <AENDERUNGSMELDUNG><%= ElementOrNothing("GRUND", GrundAenderungsmeldung) %></AENDERUNGSMELDUNG>, Nothing) %>
                       <%= If(Letztmeldung, <LETZTMELDUNG/>, Nothing) %>
                       <%= If(IsNotEmpty(GesellschaftName) OrElse IsNotEmpty(GesellschaftISIN),
                           <GESELLSCHAFT>
                               <%= ElementOrNothing("ISIN", GesellschaftISIN) %>
                               <%= ElementOrNothing("NAME", clReporting.FixString(GesellschaftName)) %>
                               <%= ElementOrNothing("SITZLAND", GesellschaftSitzland) %>
                           </GESELLSCHAFT>, Nothing) %>
                       <%= GetParentFonds() %>
                       <%= ElementOrNothing("MASTER_FEEDER_STATUS", MasterFeederStatus) %>
                   </ALLGEMEIN_INVV>
        End Function

        ''' <summary>
        ''' Teile einer Meldung im Schema ab 2026 nach den allgemeinen Angaben: 10391 (sammelt Fehler in
        ''' lstErrors) und 10392.
        ''' </summary>
        Public Function CreateXml(lstErrors As List(Of String)) As IEnumerable(Of XElement)
            ' Always passes True, so 10391 is built in the 2026 layout; since that builder returns
            ' Nothing for rows not of type InvV_10391, the returned two-entry array can hold
            ' Nothing entries.
            Return {GetMonatlichInvv_10391(True, lstErrors), GetMonatlichBereinigungen_10392()}
        End Function

        Private Function GetParentFonds() As XElement
            ' If either the relation or the parent ISIN is empty, the explicit marker for "no
            ' parent fund" is sent instead of leaving UEBERGEORDNET out.
            If IsEmpty(ParentFondsRelation) OrElse IsEmpty(ParentFondsISIN) Then
                'Kein übergeordneter Fonds vorhanden
                Return <UEBERGEORDNET xmlns="http://www.bundesbank.de/statistik/invv/v1">
                           <KEIN_UEBERGEORDNETER_FONDS_VORHANDEN/>
                       </UEBERGEORDNET>
            Else
                ' The three recognised relation values each wrap the same identifier choice in a
                ' child element named after the relation: the parent ISIN if set, otherwise
                ' KonzernInterneFNr.
                Select Case ParentFondsRelation
                    Case "Anteilklasse"
                        Return <UEBERGEORDNET xmlns="http://www.bundesbank.de/statistik/invv/v1">
                                   <ANTEILKLASSE>
                                       <%= If(Not String.IsNullOrEmpty(ParentFondsISIN), <UEBERGEORDNETE_ISIN><%= ParentFondsISIN %></UEBERGEORDNETE_ISIN>, <UEBERGEORDNETE_INTERNE_KNR><%= KonzernInterneFNr %></UEBERGEORDNETE_INTERNE_KNR>) %>
                                   </ANTEILKLASSE>
                               </UEBERGEORDNET>
                    Case "TeilInvV"
                        Return <UEBERGEORDNET xmlns="http://www.bundesbank.de/statistik/invv/v1">
                                   <TEILINVV>
                                       <%= If(Not String.IsNullOrEmpty(ParentFondsISIN), <UEBERGEORDNETE_ISIN><%= ParentFondsISIN %></UEBERGEORDNETE_ISIN>, <UEBERGEORDNETE_INTERNE_KNR><%= KonzernInterneFNr %></UEBERGEORDNETE_INTERNE_KNR>) %>
                                   </TEILINVV>
                               </UEBERGEORDNET>
                    Case "Objektgesellschaft"
                        Return <UEBERGEORDNET xmlns="http://www.bundesbank.de/statistik/invv/v1">
                                   <OBJEKTGESELLSCHAFT>
                                       <%= If(Not String.IsNullOrEmpty(ParentFondsISIN), <UEBERGEORDNETE_ISIN><%= ParentFondsISIN %></UEBERGEORDNETE_ISIN>, <UEBERGEORDNETE_INTERNE_KNR><%= KonzernInterneFNr %></UEBERGEORDNETE_INTERNE_KNR>) %>
                                   </OBJEKTGESELLSCHAFT>
                               </UEBERGEORDNET>
                    ' An unrecognised relation, for example "Dachfonds", shows an error dialog
                    ' naming the report key, the product and the relation value; nothing is added
                    ' to any error list here.
                    Case Else
                        ShowError(GetRunningMainForm,
                                  _T("Fehlerhafter Datensatz", Nothing),
                                  _TF("Die Meldung ""{0}"" für das Produkt ""{1}"" enthält für den übergeordneten Fonds den fehlerhaften Beziehungstypen ""{2}""", Key, Produkt, ParentFondsRelation),
                                  Nothing,
                                  Nothing)
                        ' Returning Nothing lets the 10390 element still be built, just without an
                        ' UEBERGEORDNET block.
                        Return Nothing
                End Select

            End If
        End Function


        ''' <summary>
        ''' Builds the monthly 10391 report; bNew2026Scheme picks between the older layout and the
        ''' 2026 layout, changing which sections appear, their order and the identification format,
        ''' and lstErrors is handed on only to the BetragOpt calls for the derivative amounts.
        ''' </summary>
        Public Function GetMonatlichInvv_10391(bNew2026Scheme As Boolean, ByRef lstErrors As List(Of String)) As XElement
            ' Rows of any other report type give Nothing, which is why CreateXml can call this for
            ' every row.
            If Not MeldungTyp = "InvV_10391" Then Return Nothing

            ' In the older layout the ISIN sits in the bbk namespace and the internal number is
            ' left-padded with zeros to 12 characters, so BundesbankID 4711 becomes 000000004711;
            ' PadLeft leaves longer values untouched. The 2026 layout writes both unprefixed and
            ' unpadded, splits securities into sections with and without ISIN, adds KRYPTOWERTE,
            ' and moves DERIVATE_AKTIVA from after the receivables to after the participations.
            ' Only the older layout uses GetTEURFondsVermoegen, prices and UMLAUF/BRUTTOABSATZ,
            ' counted as STUECKZAHL when fund field 21868 is "stuecknotiert", else NOMINALWERT.
            Return <MONATLICH_INVV xmlns="http://www.bundesbank.de/statistik/invv/v1">
                       <%= New XComment("Monatliche Meldung 10391 mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                       <BBK_INSTITUTS_ID><%= MakeText(oFonds.BundesbankID) %></BBK_INSTITUTS_ID>
                       <INVV_NAME><%= clReporting.FixString(MakeText(oFonds.GetAddress.Firma)) %></INVV_NAME>
                       <%= If(IsNotEmpty(oFonds.ISIN),
                           If(Not bNew2026Scheme, <bbk:ISIN xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01"><%= oFonds.ISIN %></bbk:ISIN>, <ISIN><%= oFonds.ISIN %></ISIN>),
                           If(Not bNew2026Scheme, <invv:INTERNE_KNR xmlns:invv="http://www.bundesbank.de/statistik/invv/v1"><%= MakeText(oFonds.BundesbankID).PadLeft(12, "0"c) %></invv:INTERNE_KNR>, <INTERNE_KNR><%= MakeText(oFonds.BundesbankID) %></INTERNE_KNR>)) %>
                       <%= If(bNew2026Scheme, Wertpapiere("WERTPAPIERE_MIT_ISIN", bNew2026Scheme), Wertpapiere("WERTPAPIERE", bNew2026Scheme)) %>
                       <%= If(bNew2026Scheme, Wertpapiere("WERTPAPIERE_OHNE_ISIN", bNew2026Scheme), Nothing) %>
                       <%= Bankguthaben("BANKGUTHABEN", bNew2026Scheme) %>
                       <%= If(bNew2026Scheme, Kryptowerte("KRYPTOWERTE"), Nothing) %>
                       <%= Forderungen("DARL_IMMO_GES", bNew2026Scheme) %>
                       <%= Forderungen("SCHULDSCHEINDARLEHEN", bNew2026Scheme) %>
                       <%= Forderungen("UNVERBR_DARL_FORD", bNew2026Scheme) %>
                       <%= Forderungen("FORD_WP_LEIH_GESCH", bNew2026Scheme) %>
                       <%= Forderungen("SONST_FORDERUNGEN", bNew2026Scheme) %>
                       <%= If(bNew2026Scheme, Nothing, BetragOpt("DERIVATE_AKTIVA", bNew2026Scheme, lstErrors)) %>
                       <%= Vermoegen("GRUNDSTUECKE_UNBEBAUT", bNew2026Scheme) %>
                       <%= VermoegenGrundst("GRUNDSTUECKE_BEBAUT", bNew2026Scheme) %>
                       <%= Vermoegen("SCHIFFE", bNew2026Scheme) %>
                       <%= Vermoegen("CONTAINER", bNew2026Scheme) %>
                       <%= Vermoegen("LUFTFAHRZEUGE", bNew2026Scheme) %>
                       <%= Vermoegen("ENERGIE_ANLAGEN", bNew2026Scheme) %>
                       <%= Vermoegen("SONSTIGE_NF_VERM", bNew2026Scheme) %>
                       <%= Beteiligung("BETEILIGUNG_IMMOGESELLSCHAFT", bNew2026Scheme) %>
                       <%= Beteiligung("BETEILIGUNG_OEPP", bNew2026Scheme) %>
                       <%= Beteiligung("BETEILIGUNG_SONST", bNew2026Scheme) %>
                       <%= If(bNew2026Scheme, BetragOpt("DERIVATE_AKTIVA", bNew2026Scheme, lstErrors), Nothing) %>
                       <%= SonstVermoegen("SONSTIGES_VERMOEGEN", bNew2026Scheme) %>
                       <%= Verbindlichkeiten("KREDITE", bNew2026Scheme) %>
                       <%= Verbindlichkeiten("VERB_WP_LEIH_GESCH", bNew2026Scheme) %>
                       <%= BetragOpt("DERIVATE_PASSIVA", bNew2026Scheme, lstErrors) %>
                       <%= SonstigeVerbindlichkeiten("SONSTIGE_VERBINDLICHKEITEN", bNew2026Scheme) %>
                       <FONDSVERMOEGEN><%= If(Not bNew2026Scheme, GetTEURFondsVermoegen, GetFondsVermoegen) %></FONDSVERMOEGEN>
                       <%= If(bNew2026Scheme, GetNotierung(), Nothing) %>
                       <%= If(bNew2026Scheme, Nothing, <UMLAUF xmlns="http://www.bundesbank.de/statistik/invv/v1">
                                                           <%= If(oFonds.Row.FieldData("21868", Nothing).ValueString = "stuecknotiert", BetragAnzahl("UMLAUF", "STUECKZAHL"), BetragAnzahl("UMLAUF", "NOMINALWERT")) %>
                                                       </UMLAUF>) %>
                       <%= If(Not bNew2026Scheme, KursPreis("AUSGABE"), Nothing) %>
                       <%= If(Not bNew2026Scheme, KursPreis("RUECKNAHME"), Nothing) %>
                       <%= If(bNew2026Scheme, Nothing, <BRUTTOABSATZ xmlns="http://www.bundesbank.de/statistik/invv/v1">
                                                           <%= If(oFonds.Row.FieldData("21868", Nothing).ValueString = "stuecknotiert", BetragAnzahl("BRUTTOABSATZ", "STUECKZAHL"), BetragAnzahl("BRUTTOABSATZ", "NOMINALWERT")) %>
                                                       </BRUTTOABSATZ>) %>
                       <%= Betrag("MITTELZUFLUESSE", bNew2026Scheme, Nothing) %>
                       <%= MittelAbfluesse("MITTELABFLUESSE", bNew2026Scheme) %>
                       <%= Betrag("ERTRAGSAUSSCHUETTUNG", bNew2026Scheme, Nothing) %>
                       <%= If(bNew2026Scheme, ErloeseVermpos(), Nothing) %>
                       <%= If(bNew2026Scheme, Betrag("GEBUEHREN", bNew2026Scheme, Nothing), Nothing) %>
                       <%= If(bNew2026Scheme, Betrag("EINNAHMEN_VERMOEGEN", bNew2026Scheme, Nothing), Nothing) %>
                   </MONATLICH_INVV>
        End Function


    End Class

End Class
