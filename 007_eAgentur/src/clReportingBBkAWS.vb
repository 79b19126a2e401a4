' Turns one report part, its surrounding report and its product into a single MELDUNG XML element
' for one of four form kinds (K3, K4, Fehl-K3, Fehl-K4), or into Nothing when the kind matches
' none of them. GetMeldung first gathers two detail arrays and the kind string, then builds the
' element as an XML literal. Each branch repeats the same header (flag attributes, identifier
' comment, MELDER block, two dates), so a header change must be made in all four branches. The
' form body differs per kind and draws child elements from the detail objects and from helper
' functions. These Imports put unprefixed literal elements in the default namespace and
' bbk-prefixed elements in the second namespace, while unprefixed attributes stay in no namespace,
' as XML defines.
Imports <xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01">
Imports <xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01">

Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk

    ''' <summary>
    ''' Builds the complete MELDUNG element for MeldungsTeil. MeldungsTeil supplies the flags,
    ''' dates, key figures and free text. Meldung supplies the contact person and the reporting
    ''' period. Produkt supplies the company number and the address read through GetAddress. The
    ''' kind string from GetMeldungsArt alone picks the branch. Callers must handle a Nothing
    ''' result, because an unmatched kind returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetMeldung(MeldungsTeil As clReportingBBkAWS.clBBkAWS_Kx, Meldung As clReportingBBk.clBBk, Produkt As eAgentur.clFonds) As XElement
        ' The Kx details are fetched before the branch is chosen, so GetMeldungsDetailsKx runs
        ' even when the kind matches no branch. All four branches emit elements from this array,
        ' and an empty array adds no child elements.
        Dim mDetailsKx As clReportingBBkAWS.clBBkAWS_Details() = GetMeldungsDetailsKx(MeldungsTeil)
        ' The disposal details are fetched here too, but only the K3 and K4 branches emit them
        ' through GetAbgang. The two Fehl branches ignore this array.
        Dim mDetailsAbgang As clReportingBBkAWS.clBBkAWS_Details() = GetMeldungsDetailsAbgang(MeldungsTeil)
        ' The result is compared with four exact literals below. The first match wins, and any
        ' other value, including an empty string, ends in the final Else.
        Dim sMeldungsart As String = GetMeldungsArt(MeldungsTeil)

        ' K3 output: the shared header, then FORMULAR-K3 holding the industry sector, legal form,
        ' the reporter's key figures, the Konzern element, one buyer element per Kx detail, one
        ' disposal element per disposal detail, and the message text, in that fixed order.
        If sMeldungsart = "AWS_K3" Then
            ' The "T" in the creation-time format is not a format specifier, so it is copied
            ' literally. A creation time of 5 March 2024 14:07:09 becomes "2024-03-05T14:07:09",
            ' with HH giving 24-hour time. The company name is cut by Limit to 80 before FixString
            ' is applied. The Select expressions are enumerated while the literal is built, so
            ' GetKaeufer and GetAbgang run now, and their elements appear in array order. The two
            ' dependency attributes are both derived from the same GroupDependency and KonzernLand
            ' pair, through DomesticallyDependant and InternationallyDependant.
            Dim xMeldung As XElement = <MELDUNG erstellzeit=<%= MeldungsTeil.MeldungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
                                           storno=<%= ConvertBool(MeldungsTeil.Storno) %>
                                           aenderungstammdaten=<%= ConvertBool(MeldungsTeil.AenderungStammDaten) %>
                                           korrekturmeldung=<%= ConvertBool(MeldungsTeil.Korrekturmeldung) %>
                                           nachmeldung=<%= ConvertBool(MeldungsTeil.Nachmeldung) %>>
                                           <%= New XComment("Meldung mimevel://" & MeldungsTeil.Identifier.ToString) %>
                                           <bbk:MELDER>
                                               <FIRMENNR><%= Produkt.BBkFirmenNr %></FIRMENNR>
                                               <bbk:NAME><%= clReporting.FixString(Limit(Produkt.GetAddress.Firma, 80)) %></bbk:NAME>
                                               <bbk:STRASSE><%= clReporting.FixString(Produkt.GetAddress.Strasse) %></bbk:STRASSE>
                                               <bbk:PLZ><%= MakeText(Produkt.GetAddress.PLZ) %></bbk:PLZ>
                                               <bbk:ORT><%= clReporting.FixString(Produkt.GetAddress.Wohnort) %></bbk:ORT>
                                               <bbk:LAND><%= MakeText(Produkt.GetAddress.Land) %></bbk:LAND>
                                               <bbk:KONTAKT>
                                                   <bbk:ANREDE><%= clReporting.FixString(Meldung.InstKontaktAnrede) %></bbk:ANREDE>
                                                   <bbk:VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></bbk:VORNAME>
                                                   <bbk:ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></bbk:ZUNAME>
                                                   <bbk:ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></bbk:ABTEILUNG>
                                                   <bbk:TELEFON><%= Meldung.InstKontaktTel %></bbk:TELEFON>
                                                   <bbk:FAX><%= Meldung.InstKontaktTelefax %></bbk:FAX>
                                                   <bbk:EMAIL><%= Meldung.InstKontaktMail %></bbk:EMAIL>
                                                   <bbk:EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></bbk:EXTRANET-ID>
                                               </bbk:KONTAKT>
                                           </bbk:MELDER>
                                           <MELDETERMIN><%= Meldung.LieferungPeriode %></MELDETERMIN>
                                           <BILANZSTICHTAG><%= MeldungsTeil.Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                                           <FORMULAR-K3>
                                               <WIRTSCHAFTSZWEIG><%= clReporting.FixString(MeldungsTeil.MelderWirtschaftszweig) %></WIRTSCHAFTSZWEIG>
                                               <RECHTSFORM><%= Produkt.GetAddress.Rechtsform %></RECHTSFORM>
                                               <KENNGROESSEN-MELDER von-inlaender-abhaengig=<%= ConvertBool(DomesticallyDependant(MeldungsTeil.GroupDependency, MeldungsTeil.KonzernLand)) %>
                                                   von-auslaender-abhaengig=<%= ConvertBool(InternationallyDependant(MeldungsTeil.GroupDependency, MeldungsTeil.KonzernLand)) %>>
                                                   <UMSATZ einheit="Waehrung" dimension="Mio"><%= ParseMioValue(MeldungsTeil.MelderUmsatz) %></UMSATZ>
                                                   <BESCHAEFTIGTE><%= MeldungsTeil.MelderBeschaeftigte %></BESCHAEFTIGTE>
                                                   <BILANZSUMME einheit="Waehrung" dimension="Mio"><%= ParseMioValue(MeldungsTeil.MelderBilanzsumme) %></BILANZSUMME>
                                               </KENNGROESSEN-MELDER>
                                               <%= GetKonzern(MeldungsTeil) %>
                                               <%= mDetailsKx.Select(Function(md) md.GetKaeufer) %>
                                               <%= mDetailsAbgang.Select(Function(md) md.GetAbgang) %>
                                               <MITTEILUNG><%= clReporting.FixString(RemoveVbCrLf(MeldungsTeil.Mitteilung)) %></MITTEILUNG>
                                           </FORMULAR-K3>
                                       </MELDUNG>
            ' The element returned already holds every child, because all embedded queries were
            ' enumerated during construction.
            Return xMeldung
        ElseIf sMeldungsart = "AWS_K4" Then
            ' K4 output uses the same header but puts neu and selbstaendig attributes on
            ' FORMULAR-K4, and has no key-figure block and no Konzern element. The Kx details are
            ' split by their Mittelbar flag. Details with Mittelbar False go through GetK4D and
            ' details with Mittelbar True go through GetK4I. All direct elements come first,
            ' whatever their position in the array. For details [A direct, B indirect, C direct],
            ' the output is A and C from GetK4D, then B from GetK4I. Each detail appears exactly
            ' once, since the two Where filters test the same Boolean with opposite results. The
            ' neu attribute takes NeuMeldungGrund as it is, without ConvertBool.
            Dim xMeldung As XElement = <MELDUNG erstellzeit=<%= MeldungsTeil.MeldungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
                                           storno=<%= ConvertBool(MeldungsTeil.Storno) %>
                                           aenderungstammdaten=<%= ConvertBool(MeldungsTeil.AenderungStammDaten) %>
                                           korrekturmeldung=<%= ConvertBool(MeldungsTeil.Korrekturmeldung) %>
                                           nachmeldung=<%= ConvertBool(MeldungsTeil.Nachmeldung) %>>
                                           <%= New XComment("Meldung mimevel://" & MeldungsTeil.Identifier.ToString) %>
                                           <bbk:MELDER>
                                               <FIRMENNR><%= Produkt.BBkFirmenNr %></FIRMENNR>
                                               <bbk:NAME><%= clReporting.FixString(Limit(Produkt.GetAddress.Firma, 80)) %></bbk:NAME>
                                               <bbk:STRASSE><%= clReporting.FixString(Produkt.GetAddress.Strasse) %></bbk:STRASSE>
                                               <bbk:PLZ><%= MakeText(Produkt.GetAddress.PLZ) %></bbk:PLZ>
                                               <bbk:ORT><%= clReporting.FixString(Produkt.GetAddress.Wohnort) %></bbk:ORT>
                                               <bbk:LAND><%= MakeText(Produkt.GetAddress.Land) %></bbk:LAND>
                                               <bbk:KONTAKT>
                                                   <bbk:ANREDE><%= clReporting.FixString(Meldung.InstKontaktAnrede) %></bbk:ANREDE>
                                                   <bbk:VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></bbk:VORNAME>
                                                   <bbk:ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></bbk:ZUNAME>
                                                   <bbk:ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></bbk:ABTEILUNG>
                                                   <bbk:TELEFON><%= Meldung.InstKontaktTel %></bbk:TELEFON>
                                                   <bbk:FAX><%= Meldung.InstKontaktTelefax %></bbk:FAX>
                                                   <bbk:EMAIL><%= Meldung.InstKontaktMail %></bbk:EMAIL>
                                                   <bbk:EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></bbk:EXTRANET-ID>
                                               </bbk:KONTAKT>
                                           </bbk:MELDER>
                                           <MELDETERMIN><%= Meldung.LieferungPeriode %></MELDETERMIN>
                                           <BILANZSTICHTAG><%= MeldungsTeil.Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                                           <FORMULAR-K4 neu=<%= MeldungsTeil.NeuMeldungGrund %> selbstaendig=<%= ConvertBool(MeldungsTeil.MelderSelbstaendig) %>>
                                               <WIRTSCHAFTSZWEIG><%= clReporting.FixString(MeldungsTeil.MelderWirtschaftszweig) %></WIRTSCHAFTSZWEIG>
                                               <RECHTSFORM><%= Produkt.GetAddress.Rechtsform %></RECHTSFORM>
                                               <%= mDetailsKx.Where(Function(md) (Not md.Mittelbar)).Select(Function(md) md.GetK4D(MeldungsTeil)) %>
                                               <%= mDetailsKx.Where(Function(md) md.Mittelbar).Select(Function(md) md.GetK4I(MeldungsTeil)) %>
                                               <%= mDetailsAbgang.Select(Function(md) md.GetAbgang) %>
                                               <MITTEILUNG><%= clReporting.FixString(RemoveVbCrLf(MeldungsTeil.Mitteilung)) %></MITTEILUNG>
                                           </FORMULAR-K4>
                                       </MELDUNG>
            Return xMeldung
        ElseIf sMeldungsart = "AWS_Fehl_K3" Then
            ' The check runs before any XML is built, so a part flagged both as payment report and
            ' as below the exemption limit produces no element and raises a MimevelException. The
            ' message text goes through _T. Only this Fehl_K3 branch performs the check.
            If MeldungsTeil.Zahlungsmeldung = True AndAlso MeldungsTeil.Unterfreigrenze = True Then Throw New mimevel.common.Exceptions.MimevelException(_T("Ein Eigen- oder Fremdkapitaltitel darf nicht gleichzeitig als unter der Freigrenze liegend und als Zahlungsmeldung deklariert werden.", Nothing))

            ' Fehl-K3 output: the header, then FORMULAR-FEHL-K3 with five Boolean attributes from
            ' the Fehl_ fields, one buyer element per Kx detail, and the message text. Here the
            ' message text goes into ERLAEUTERUNG instead of MITTEILUNG. The element from
            ' GetVerkaufAusland is placed after ERLAEUTERUNG, so it always comes last in the form.
            ' RemoveVbCrLf is applied before FixString, as in the other branches.
            Dim xMeldung As XElement = <MELDUNG erstellzeit=<%= MeldungsTeil.MeldungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
                                           storno=<%= ConvertBool(MeldungsTeil.Storno) %>
                                           aenderungstammdaten=<%= ConvertBool(MeldungsTeil.AenderungStammDaten) %>
                                           korrekturmeldung=<%= ConvertBool(MeldungsTeil.Korrekturmeldung) %>
                                           nachmeldung=<%= ConvertBool(MeldungsTeil.Nachmeldung) %>>
                                           <%= New XComment("Meldung mimevel://" & MeldungsTeil.Identifier.ToString) %>
                                           <bbk:MELDER>
                                               <FIRMENNR><%= Produkt.BBkFirmenNr %></FIRMENNR>
                                               <bbk:NAME><%= clReporting.FixString(Limit(Produkt.GetAddress.Firma, 80)) %></bbk:NAME>
                                               <bbk:STRASSE><%= clReporting.FixString(Produkt.GetAddress.Strasse) %></bbk:STRASSE>
                                               <bbk:PLZ><%= MakeText(Produkt.GetAddress.PLZ) %></bbk:PLZ>
                                               <bbk:ORT><%= clReporting.FixString(Produkt.GetAddress.Wohnort) %></bbk:ORT>
                                               <bbk:LAND><%= MakeText(Produkt.GetAddress.Land) %></bbk:LAND>
                                               <bbk:KONTAKT>
                                                   <bbk:ANREDE><%= clReporting.FixString(Meldung.InstKontaktAnrede) %></bbk:ANREDE>
                                                   <bbk:VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></bbk:VORNAME>
                                                   <bbk:ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></bbk:ZUNAME>
                                                   <bbk:ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></bbk:ABTEILUNG>
                                                   <bbk:TELEFON><%= Meldung.InstKontaktTel %></bbk:TELEFON>
                                                   <bbk:FAX><%= Meldung.InstKontaktTelefax %></bbk:FAX>
                                                   <bbk:EMAIL><%= Meldung.InstKontaktMail %></bbk:EMAIL>
                                                   <bbk:EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></bbk:EXTRANET-ID>
                                               </bbk:KONTAKT>
                                           </bbk:MELDER>
                                           <MELDETERMIN><%= Meldung.LieferungPeriode %></MELDETERMIN>
                                           <BILANZSTICHTAG><%= MeldungsTeil.Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                                           <FORMULAR-FEHL-K3 beteiligung=<%= ConvertBool(MeldungsTeil.Fehl_Beteiligung) %>
                                               anteil-groessergleich-zehn-prozent=<%= ConvertBool(MeldungsTeil.Fehl_AnteilUeber10) %>
                                               bilanzsumme-groesser-drei-mio=<%= ConvertBool(MeldungsTeil.Fehl_BsUeber3) %>
                                               drei-jahre-meldefrei=<%= ConvertBool(MeldungsTeil.Fehl_DreiJahreMeldeFrei) %>
                                               beteiligung-vorjahr=<%= ConvertBool(MeldungsTeil.Fehl_BeteiligungVorjahr) %>>
                                               <%= mDetailsKx.Select(Function(md) md.GetKaeufer) %>
                                               <ERLAEUTERUNG><%= clReporting.FixString(RemoveVbCrLf(MeldungsTeil.Mitteilung)) %></ERLAEUTERUNG>
                                               <%= GetVerkaufAusland(MeldungsTeil) %>
                                           </FORMULAR-FEHL-K3>
                                       </MELDUNG>
            Return xMeldung
        ElseIf sMeldungsart = "AWS_Fehl_K4" Then
            ' Fehl-K4 output matches Fehl-K3 in its header, its five attributes, its buyer
            ' elements and ERLAEUTERUNG. It differs in the element name FORMULAR-FEHL-K4 and in
            ' having no GetVerkaufAusland element. It also has no payment or exemption-limit check
            ' before construction.
            Dim xMeldung As XElement = <MELDUNG erstellzeit=<%= MeldungsTeil.MeldungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
                                           storno=<%= ConvertBool(MeldungsTeil.Storno) %>
                                           aenderungstammdaten=<%= ConvertBool(MeldungsTeil.AenderungStammDaten) %>
                                           korrekturmeldung=<%= ConvertBool(MeldungsTeil.Korrekturmeldung) %>
                                           nachmeldung=<%= ConvertBool(MeldungsTeil.Nachmeldung) %>>
                                           <%= New XComment("Meldung mimevel://" & MeldungsTeil.Identifier.ToString) %>
                                           <bbk:MELDER>
                                               <FIRMENNR><%= Produkt.BBkFirmenNr %></FIRMENNR>
                                               <bbk:NAME><%= clReporting.FixString(Limit(Produkt.GetAddress.Firma, 80)) %></bbk:NAME>
                                               <bbk:STRASSE><%= clReporting.FixString(Produkt.GetAddress.Strasse) %></bbk:STRASSE>
                                               <bbk:PLZ><%= MakeText(Produkt.GetAddress.PLZ) %></bbk:PLZ>
                                               <bbk:ORT><%= clReporting.FixString(Produkt.GetAddress.Wohnort) %></bbk:ORT>
                                               <bbk:LAND><%= MakeText(Produkt.GetAddress.Land) %></bbk:LAND>
                                               <bbk:KONTAKT>
                                                   <bbk:ANREDE><%= clReporting.FixString(Meldung.InstKontaktAnrede) %></bbk:ANREDE>
                                                   <bbk:VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></bbk:VORNAME>
                                                   <bbk:ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></bbk:ZUNAME>
                                                   <bbk:ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></bbk:ABTEILUNG>
                                                   <bbk:TELEFON><%= Meldung.InstKontaktTel %></bbk:TELEFON>
                                                   <bbk:FAX><%= Meldung.InstKontaktTelefax %></bbk:FAX>
                                                   <bbk:EMAIL><%= Meldung.InstKontaktMail %></bbk:EMAIL>
                                                   <bbk:EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></bbk:EXTRANET-ID>
                                               </bbk:KONTAKT>
                                           </bbk:MELDER>
                                           <MELDETERMIN><%= Meldung.LieferungPeriode %></MELDETERMIN>
                                           <BILANZSTICHTAG><%= MeldungsTeil.Bilanzstichtag.ToString("yyyy-MM-dd") %></BILANZSTICHTAG>
                                           <FORMULAR-FEHL-K4 beteiligung=<%= ConvertBool(MeldungsTeil.Fehl_Beteiligung) %>
                                               anteil-groessergleich-zehn-prozent=<%= ConvertBool(MeldungsTeil.Fehl_AnteilUeber10) %>
                                               bilanzsumme-groesser-drei-mio=<%= ConvertBool(MeldungsTeil.Fehl_BsUeber3) %>
                                               drei-jahre-meldefrei=<%= ConvertBool(MeldungsTeil.Fehl_DreiJahreMeldeFrei) %>
                                               beteiligung-vorjahr=<%= ConvertBool(MeldungsTeil.Fehl_BeteiligungVorjahr) %>>
                                               <%= mDetailsKx.Select(Function(md) md.GetKaeufer) %>
                                               <ERLAEUTERUNG><%= clReporting.FixString(RemoveVbCrLf(MeldungsTeil.Mitteilung)) %></ERLAEUTERUNG>
                                           </FORMULAR-FEHL-K4>
                                       </MELDUNG>
            ' The element is returned to the caller just as it was built, with no further
            ' validation in this method.
            Return xMeldung
        Else
            ' An unrecognised kind is signalled only by this Nothing. The detail arrays built
            ' above are discarded, and no exception tells the caller which kind was received.
            Return Nothing
        End If
    End Function
End Class
