' Builds the XML fragments of report 10391 for one row: a liabilities section, the securities
' sections and a helper that rewrites security-type labels. Each builder first fetches grouped
' figures with GetData, passing a data path and a fixed list of keys, and returns Nothing when no
' groups come back. Otherwise it returns an element named after the keyword in the namespace from
' GetXmlNamespace, headed by an XML comment that carries the keyword, the row identifier and
' Produkt. The bNew2026Scheme flag picks between the layout with a GESAMTBETRAG total and the
' per-item ANGABEN layout.
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports eAgentur.Meldewesen.SmcGlobal2003dotO_Linked
Imports <xmlns="http://www.bundesbank.de/statistik/invv/v1">
Imports <xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01">

Partial Public Class clReportingInvV1039x

    Partial Public Class clInvV_1039x : Inherits clRowObjectsBase

        ''' <summary>
        ''' Builds the liabilities element for the given keyword, which also serves as the GetData
        ''' path.
        ''' </summary>
        Private Function Verbindlichkeiten(keyword As String, bNew2026Scheme As Boolean) As XElement

            Dim tmpGR As clGroupResult = GetData(
                    keyword,
                            {"60364", "P1608", "P1814", "P1815", "P1816"},
                            False)

            ' An element with no groups would be empty, so Nothing is returned instead of a bare
            ' wrapper.
            If tmpGR.Groups.Any = False Then
                Return Nothing
            End If

            ' LINQ to XML skips Nothing content, so under bNew2026Scheme the GESAMTBETRAG child is
            ' left out entirely rather than written empty.
            Dim tmpXml As XElement = <<%= GetXmlNamespace() + keyword %>>
                                         <%= New XComment("Meldung 10391 " & keyword & " mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                                         <%= If(bNew2026Scheme,
                                                 Nothing,
                                                 <GESAMTBETRAG><%= tmpGR.TEURWert %></GESAMTBETRAG>) %>
                                         <%= tmpGR.Groups.Select(Function(g) Nothing) %>
                                     </>

            Return tmpXml

        End Function

        ''' <summary>
        ''' Builds one securities element; the keyword chooses between the with-ISIN and
        ''' without-ISIN data paths and layouts.
        ''' </summary>
        Private Function Wertpapiere(keyword As String, bNew2026Scheme As Boolean) As XElement

            ' Starts as an empty result, but both the Try path and the Catch path replace it
            ' before it is read.
            Dim tmpGR As New clGroupResult

            Try

                ' Only the exact text "WERTPAPIERE_MIT_ISIN" selects the ISIN data; any other
                ' keyword, including Nothing, takes the without-ISIN path.
                If keyword = "WERTPAPIERE_MIT_ISIN" Then
                    tmpGR = GetData("WERTPAPIERE/MIT_ISIN", {
                            "P1826", "P1808", "8A802", "8A803", "P1824", "P1825"},
                            False)
                Else
                    tmpGR = GetData("WERTPAPIERE/OHNE_ISIN", {
                            "P1821", "P1822", "P1823", "P1608", "P1814", "P1815", "P1826", "P1808", "8A802", "8A803", "P1824", "P1825",
                                 "P16H0", "P1840"},
                            False)
                End If


            Catch e As NullReferenceException
                ' On a NullReferenceException the same data path is fetched again with a shorter
                ' key list: "8A802" and "8A803" are dropped and the other keys keep their order.
                If keyword = "WERTPAPIERE_MIT_ISIN" Then
                    tmpGR = GetData("WERTPAPIERE/MIT_ISIN", {
                            "P1826", "P1808", "P1824", "P1825"},
                            False)
                Else
                    tmpGR = GetData("WERTPAPIERE/OHNE_ISIN", {
                            "P1821", "P1822", "P1823", "P1608", "P1814", "P1815", "P1826", "P1808", "P1824", "P1825",
                                 "P16H0", "P1840"},
                            False)
                End If
                ' The exception is handed to the logger's silent-ignore routine and not rethrown,
                ' so the fallback result is used from here on.
                mdLogger.SilentlyIgnoreException(e)
            End Try

            ' With no groups, Nothing is returned, whichever key list produced the result.
            If tmpGR.Groups.Any = False Then
                Return Nothing
            End If

            ' The new scheme writes one ANGABEN block per group, with a keyword-specific shape;
            ' the old scheme writes one element with a total and both item lists.
            If bNew2026Scheme = True Then

                If keyword = "WERTPAPIERE_MIT_ISIN" Then

                    ' In the ISIN layout, quantity and price become empty elements when zero;
                    ' otherwise they are written with two decimals and an invariant culture, so
                    ' 12.5 becomes "12.50" on any machine.
                    Dim tmpXml1 As XElement = <<%= GetXmlNamespace() + keyword %>>
                                                  <%= New XComment("Meldung 10391 " & keyword & " mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                                                  <%= tmpGR.Groups.Select(
                                                      Function(g) <ANGABEN>
                                                                      <ISIN><%= g.WPISIN %></ISIN>
                                                                      <STUECKZAHL><%= If(mdTools.IsEmpty(g.WPAnzahl.ToString) OrElse g.WPAnzahl = 0, Nothing, g.WPAnzahl.ToString("F2", CultureInfo.InvariantCulture)) %></STUECKZAHL>
                                                                      <PREIS><%= If(mdTools.IsEmpty(g.WPPreis.ToString) OrElse g.WPPreis = 0, Nothing, g.WPPreis.ToString("F2", CultureInfo.InvariantCulture)) %></PREIS>
                                                                      <WAEHRUNG><%= g.Waehrung.ToString %></WAEHRUNG>
                                                                      <DARUNTER_WP_LEIHG><%= If(g.WPLeihgeschaeft, g.EURWert, 0).ToString %></DARUNTER_WP_LEIHG>
                                                                      <DARUNTER_ECHTE_PG><%= If(g.WPEchtesPensionsgeschaeft, g.EURWert, 0).ToString %></DARUNTER_ECHTE_PG>
                                                                  </ANGABEN>) %>
                                              </>

                    Return tmpXml1

                Else

                    ' The without-ISIN layout adds type, issuer country, sector and dates, and
                    ' writes quantity and price with plain ToString.
                    Dim tmpXml1 As XElement = <<%= GetXmlNamespace() + keyword %>>
                                                  <%= New XComment("Meldung 10391 " & keyword & " mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                                                  <%= tmpGR.Groups.Select(
                                                      Function(g) <ANGABEN>
                                                                      <WERTPAPIERART><%= g.WPArt %></WERTPAPIERART>
                                                                      <EMITTENTENLAND><%= g.Land %></EMITTENTENLAND>
                                                                      <EMITTENTENSEKTOR><%= g.Sektor %></EMITTENTENSEKTOR>
                                                                      <EMISSIONSDATUM><%= g.WPEmission.ToString("yyyy-MM-dd") %></EMISSIONSDATUM>
                                                                      <FAELLIGKEITSDATUM><%= If(g.WPFaelligkeit.HasValue, g.WPFaelligkeit.Value.ToString("yyyy-MM-dd"), "nicht vorhanden") %></FAELLIGKEITSDATUM>
                                                                      <STUECKZAHL><%= g.WPAnzahl.ToString %></STUECKZAHL>
                                                                      <PREIS><%= g.WPPreis.ToString %></PREIS>
                                                                      <WAEHRUNG><%= g.Waehrung.ToString %></WAEHRUNG>
                                                                      <DARUNTER_WP_LEIHG><%= If(g.WPLeihgeschaeft, g.EURWert, 0).ToString %></DARUNTER_WP_LEIHG>
                                                                      <DARUNTER_ECHTE_PG><%= If(g.WPEchtesPensionsgeschaeft, g.EURWert, 0).ToString %></DARUNTER_ECHTE_PG>
                                                                  </ANGABEN>) %>
                                              </>
                    Return tmpXml1

                End If

            Else

                ' Old layout: every group is written twice, once as WERTPAPIER_MIT_ISIN and once
                ' as WERTPAPIER_OHNE_ISIN, after a single total.
                Dim tmpXml As XElement = <<%= GetXmlNamespace() + keyword %>>
                                             <%= New XComment("Meldung 10391 " & keyword & " mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                                             <GESAMTBETRAG><%= If(Not bNew2026Scheme, tmpGR.TEURWert + tmpGR.TEURWert, tmpGR.EURWert + tmpGR.EURWert) %></GESAMTBETRAG>
                                             <%= tmpGR.Groups.Select(
                                                 Function(g) <WERTPAPIER_MIT_ISIN>
                                                                 <bbk:ISIN><%= g.WPISIN %></bbk:ISIN>
                                                                 <STUECKZAHL><%= g.WPAnzahl.ToString %></STUECKZAHL>
                                                                 <PREIS><%= g.WPPreis.ToString %></PREIS>
                                                                 <WAEHRUNG><%= g.Waehrung.ToString %></WAEHRUNG>
                                                                 <DARUNTER_WP_LEIHG><%= If(g.WPLeihgeschaeft, g.EURWert, 0).ToString %></DARUNTER_WP_LEIHG>
                                                                 <DARUNTER_ECHTE_PG><%= If(g.WPEchtesPensionsgeschaeft, g.EURWert, 0).ToString %></DARUNTER_ECHTE_PG>
                                                             </WERTPAPIER_MIT_ISIN>) %>
                                             <%= tmpGR.Groups.Select(
                                                 Function(g) <WERTPAPIER_OHNE_ISIN>
                                                                 <INTERNE_KNR><%= mdTypes.MakeText(g.WPISIN).PadLeft(12, "0"c) %></INTERNE_KNR>
                                                                 <WERTPAPIERART><%= g.WPArt %></WERTPAPIERART>
                                                                 <EMITTENTENLAND><%= g.Land %></EMITTENTENLAND>
                                                                 <EMITTENTENSEKTOR><%= g.Sektor %></EMITTENTENSEKTOR>
                                                                 <EMISSIONSDATUM><%= g.WPEmission.ToString("yyyy-MM-dd") %></EMISSIONSDATUM>
                                                                 <FAELLIGKEITSDATUM><%= If(g.WPFaelligkeit.HasValue, g.WPFaelligkeit.Value.ToString("yyyy-MM-dd"), "nicht vorhanden") %></FAELLIGKEITSDATUM>
                                                                 <STUECKZAHL><%= g.WPAnzahl.ToString %></STUECKZAHL>
                                                                 <PREIS><%= g.WPPreis.ToString %></PREIS>
                                                                 <WAEHRUNG><%= g.Waehrung.ToString %></WAEHRUNG>
                                                                 <DARUNTER_WP_LEIHG><%= If(g.WPLeihgeschaeft, g.EURWert, 0).ToString %></DARUNTER_WP_LEIHG>
                                                                 <DARUNTER_ECHTE_PG><%= If(g.WPEchtesPensionsgeschaeft, g.EURWert, 0).ToString %></DARUNTER_ECHTE_PG>
                                                             </WERTPAPIER_OHNE_ISIN>) %>
                                         </>

                Return tmpXml

            End If

        End Function

        ''' <summary>
        ''' Maps five capitalised security-type labels to the same wording with a lower-case first
        ''' letter, keeping the code in brackets unchanged.
        ''' </summary>
        Private Function GetNewWertpapierart(strWPArt As String) As String

            Select Case strWPArt

                Case "Kurzfristige Schuldverschreibung (F.31)"

                    Return "kurzfristige Schuldverschreibung (F.31)"

                Case "Langfristige Schuldverschreibung (F.32)"

                    Return "langfristige Schuldverschreibung (F.32)"

                Case "Boersennotierte Aktie (F.511)"

                    Return "boersennotierte Aktie (F.511)"

                Case "Nicht boersennotierte Aktie (F.512)"

                    Return "nicht boersennotierte Aktie (F.512)"

                Case "Sonstiges Anteilsrecht (F.519)"

                    Return "sonstiges Anteilsrecht (F.519)"

                ' Any label outside the five cases, including Nothing, is returned unchanged.
                Case Else

                    Return strWPArt

            End Select

        End Function

    End Class

End Class
