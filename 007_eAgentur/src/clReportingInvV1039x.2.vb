' Builds the Bundesbank investment-fund statistics delivery with LINQ to XML, and decides which
' reporting scheme and first-report rule apply to a period. GetMeldungUntil2026 assembles one
' MELDUNG element from the delivery header, the product's address, an optional group and the
' report parts, whose own methods add the part-specific child elements. IsNewScheme reads the
' period from field Q3800 of a data block, or takes it directly, and selects the new scheme from
' December 2025 onward. CheckErstmeldungAllowed uses the same Q3800 period as the cut-off for a
' database count of earlier submitted deliveries.
Imports System.Xml.Linq
Imports <xmlns="http://www.bundesbank.de/statistik/invv/v1">
Imports <xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01">

Partial Public Class clReportingInvV1039x

    ''' <summary>
    ''' Returns the MELDUNG element: a MELDER block for the reporting product, an optional comment,
    ''' the reporting date, company and optional group data, then the elements supplied by each
    ''' report part in MeldungsTeile. InstKontaktTel and InstKontaktTelefax must not be Nothing,
    ''' because Replace is called on them directly. Konzern may be Nothing, and then no KONZERN
    ''' element is written.
    ''' </summary>
    Public Shared Function GetMeldungUntil2026(ByVal strFonds As String,
                                    ByVal Meldung As clInvV_10389,
                                    ByVal Konzern As clCorporation,
                                    ByVal Produkt As clFonds,
                                    ByVal MeldungsTeile As IEnumerable(Of clInvV_1039x)) As XElement

        ' Unprefixed elements fall into the imported default invv namespace. MELDETERMIN replaces
        ' M with a dash, so "2025M06" becomes "2025-06", and phone numbers lose their spaces, so
        ' "069 12 34" becomes "0691234". Inside KONZERN, LEI and BIC appear only when IsNotEmpty
        ' holds, because an embedded Nothing adds no content. In MELDER the text is cut before
        ' FixString, while the company NAME is cut to 150 characters after it. The final three
        ' queries emit the 10390 output of every part, then all 10391 output, then all 10392
        ' output. The XComments carry source row identifiers.
        Dim oMeldung As XElement = <MELDUNG erstellzeit=<%= Meldung.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>>
                                       <%= New XComment("Allgemein 10389 mimevel://" & Produkt.Row.Identifier.ToString) %>
                                       <bbk:MELDER>
                                           <BBK_INSTITUTS_ID><%= Produkt.BundesbankID %></BBK_INSTITUTS_ID>
                                           <bbk:NAME><%= clReporting.FixString(Limit(Produkt.GetAddress.Firma, 80)) %></bbk:NAME>
                                           <bbk:STRASSE><%= clReporting.FixString(Limit(Produkt.GetAddress.Strasse, 80)) %></bbk:STRASSE>
                                           <bbk:PLZ><%= MakeText(Limit(Produkt.GetAddress.PLZ, 20)) %></bbk:PLZ>
                                           <bbk:ORT><%= clReporting.FixString(Limit(Produkt.GetAddress.Wohnort, 80)) %></bbk:ORT>
                                           <bbk:LAND><%= MakeText(Produkt.GetAddress.Land) %></bbk:LAND>
                                           <bbk:KONTAKT>
                                               <%= New XComment("Kontakt 10389 mimevel://" & Meldung.Row.Identifier.ToString()) %>
                                               <bbk:ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></bbk:ZUNAME>
                                               <bbk:TELEFON><%= Meldung.InstKontaktTel.Replace(" ", "") %></bbk:TELEFON>
                                               <bbk:EMAIL><%= Meldung.InstKontaktMail %></bbk:EMAIL>
                                               <bbk:EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></bbk:EXTRANET-ID>
                                           </bbk:KONTAKT>
                                       </bbk:MELDER>
                                       <%= clInvV_1039x.ElementOrNothing("bbk:KOMMENTAR", clReporting.FixString(Meldung.LieferungKommentar)) %>
                                       <bbk:MELDETERMIN><%= Meldung.LieferungPeriode.Replace("M", "-") %></bbk:MELDETERMIN>
                                       <ALLGEMEIN_GESELLSCHAFT>
                                           <GESELLSCHAFT>
                                               <BBK_INSTITUTS_ID><%= Produkt.BundesbankID %></BBK_INSTITUTS_ID>
                                               <%= clInvV_1039x.ElementOrNothing("BAFIN_ID", Produkt.BaFinID) %>
                                               <%= clInvV_1039x.ElementOrNothing("LEI", Produkt.GetAddress.LegalEntityID) %>
                                               <NAME><%= Limit(clReporting.FixString(Produkt.GetAddress.Firma), 150) %></NAME>
                                               <ANSCHRIFT>
                                                   <STRASSE><%= clReporting.FixString(Produkt.GetAddress.Strasse) %></STRASSE>
                                                   <PLZ><%= Produkt.GetAddress.PLZ %></PLZ>
                                                   <ORT><%= Produkt.GetAddress.Wohnort %></ORT>
                                               </ANSCHRIFT>
                                               <LAND><%= Produkt.GetAddress.Land %></LAND>
                                               <KONTAKTPERSON>
                                                   <%= New XComment("Kontakt 10389 mimevel://" & Meldung.Row.Identifier.ToString()) %>
                                                   <ANREDE><%= clReporting.FixString(Meldung.InstKontaktAnrede) %></ANREDE>
                                                   <VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></VORNAME>
                                                   <ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></ZUNAME>
                                                   <ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></ABTEILUNG>
                                                   <TELEFON><%= Meldung.InstKontaktTel.Replace(" ", "") %></TELEFON>
                                                   <FAX><%= Meldung.InstKontaktTelefax.Replace(" ", "") %></FAX>
                                                   <EMAIL><%= Meldung.InstKontaktMail %></EMAIL>
                                                   <EXTRANET_ID><%= Meldung.InstKontaktExtranetID %></EXTRANET_ID>
                                               </KONTAKTPERSON>
                                           </GESELLSCHAFT>
                                           <%= If(Konzern Is Nothing, Nothing,
                                               <KONZERN>
                                                   <%= New XComment("Konzern 10389 mimevel://" & Konzern.Row.Identifier.ToString()) %>
                                                   <NAME><%= Konzern.Address.Firma %></NAME>
                                                   <%= If(mdTools.IsNotEmpty(Konzern.Address.LegalEntityID), <LEI><%= Konzern.Address.LegalEntityID %></LEI>, Nothing) %>
                                                   <%= If(mdTools.IsNotEmpty(Konzern.BIC), <BIC><%= Konzern.BIC %></BIC>, Nothing) %>
                                                   <LAND><%= Konzern.Address.Land %></LAND>
                                               </KONZERN>) %>
                                       </ALLGEMEIN_GESELLSCHAFT>
                                       <%= From m In MeldungsTeile Select m.GetInvvs_10390(False, Nothing) %>
                                       <%= From m In MeldungsTeile Select m.GetMonatlichInvv_10391(False, Nothing) %>
                                       <%= From m In MeldungsTeile Select m.GetMonatlichBereinigungen_10392() %>
                                   </MELDUNG>

        Return oMeldung

    End Function



    ''' <summary>
    ''' Takes the reporting period from field Q3800 of the data block and decides with the string
    ''' overload.
    ''' </summary>
    Public Shared Function IsNewScheme(oDataBlock As clDataBlock) As Boolean

        Return IsNewScheme(oDataBlock("Q3800").ValueString)

    End Function

    ''' <summary>
    ''' Expects a period such as "2026M01". Nothing or an empty string gives False, and "2025M12"
    ''' gives True. Otherwise any year before 2026 gives False and later years give True, so
    ''' "2025M11" yields False and "2026M03" yields True. A non-empty period shorter than four
    ''' characters, or one that does not start with a number, makes Substring or CInt throw.
    ''' </summary>
    Public Shared Function IsNewScheme(strPeriode As String) As Boolean
        If String.IsNullOrEmpty(strPeriode) Then Return False

        ' "2025M12" is tested before the year because its year alone, 2025, would otherwise select
        ' the old scheme.
        If strPeriode.Equals("2025M12") Then Return True Else If (CInt(strPeriode.Substring(0, 4))) < 2026 Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Returns True when there is no planning row and False for any report type other than
    ''' InvV_10390. Otherwise it returns True only if no submitted delivery exists for the same
    ''' report type and product whose period starts before the Q3800 period.
    ''' </summary>
    Public Shared Function CheckErstmeldungAllowed(oDataBlock As clDataBlock, rdPL As clRowData) As Boolean
        If rdPL Is Nothing Then Return True

        ' P06Q2 holds the report type, which is also passed below as the Meldungstyp parameter.
        If rdPL.FieldData("P06Q2", Nothing).ValueString <> "InvV_10390" Then Return False

        ' A delivery counts only if its file transfer has a non-empty DU_Submitted. A
        ' seven-character period such as "2025M11" becomes '20251101', taken from characters 1–4
        ' and 6–7, and is cast to the date of its first day. TRY_CAST yields NULL for text that is
        ' not a valid date, so such rows fail the comparison and are not counted.
        Dim sqlCmd As String = "SELECT COUNT(*)
FROM AIFM_ML_Meldungen
INNER JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner
INNER JOIN AIFM_MK_MeldungsKopf ON MK_ID = ML_MeldungsKopfID AND MK_Owner = ML_Owner
INNER JOIN Config_DU_DateiUebertragung ON DU_MeldungsKopfID = MK_ID AND DU_Owner = MK_Owner
WHERE PL_MeldungsTyp = @Meldungstyp AND PL_Produkt = @Produkt AND IsNull(DU_Submitted, '') <> ''
AND (CASE WHEN LEN(MK_Periode) = 7 THEN TRY_CAST(SubString(MK_Periode, 1, 4) + SubString(MK_Periode, 6, 2) + '01' AS DATE) ELSE '' END) < @StartDate"

        Dim sqlDbParams As New List(Of System.Data.Common.DbParameter)
        sqlDbParams.Add(DBLayer.NewParameter("Meldungstyp", rdPL.FieldData("P06Q2", Nothing).ValueString))
        sqlDbParams.Add(DBLayer.NewParameter("Produkt", rdPL.FieldData("P0621", Nothing).ValueString))
        ' StartDate is the FirstDate that clCalcTerms derives from the Q3800 period. Only
        ' deliveries whose period begins strictly before it are counted.
        sqlDbParams.Add(DBLayer.NewParameter("StartDate", New clCalcTerms(oDataBlock("Q3800").ValueString, 0).FirstDate))
        sqlDbParams.Add(DBLayer.NewParameter("Gesellschaft", oDataBlock("Q362A").ValueString))
        ' A count of zero means no earlier submitted delivery exists, which returns True. Any
        ' positive count returns False.
        Return oDataBlock.DataEngine.GetIntFromQuery(sqlCmd, False, sqlDbParams.ToArray) = 0

    End Function



End Class
