' Builds the XML fragments of Meldung 10391 under the imported default namespace, which every
' element literal here picks up. Each builder reads grouped amounts through GetData using a
' keyword path and, when bNew2026Scheme is set, writes EUR values rounded with RoundToLong;
' otherwise it writes TEUR values. SonstVermoegen, SonstigeVerbindlichkeiten, ErloeseVermpos and
' BetragOpt return Nothing when they find no data, so the caller can leave the element out. Betrag
' and BetragAnzahl always emit an element. ErloeseVermpos merges groups per MandatorID before
' output, and BetragOpt splits the new-scheme output by country.
Imports <xmlns="http://www.bundesbank.de/statistik/invv/v1">

Partial Public Class clReportingInvV1039x

    Partial Public Class clInvV_1039x
        Inherits clRowObjectsBase

#Region "Meldung"
#Region "Aufgeschluesselt nach Meldungen fuer den INVV"

        ''' <summary>
        ''' Four sources feed this element, but SONSTIGE appears only inside GESAMTBETRAG, and the
        ''' other three also get their own child elements.
        ''' </summary>
        Private Function SonstVermoegen(ByVal keyword As String, ByVal bNew2026Scheme As Boolean) As XElement
            Dim gdSonst As clInvV_1039x.clGroupResult = GetData("SONSTIGES_VERMOEGEN/SONSTIGE", New String() {}, False)
            Dim gdZinsenGuh As clInvV_1039x.clGroupResult = GetData("SONSTIGES_VERMOEGEN/ZINSEN_EINLAGEN", New String() {}, False)
            Dim gdZinsenWpa As clInvV_1039x.clGroupResult = GetData("SONSTIGES_VERMOEGEN/ZINSEN_WERTPAPIERE", New String() {}, False)
            Dim gdFo As clInvV_1039x.clGroupResult = GetData("SONSTIGES_VERMOEGEN/FORDERUNGEN", New String() {}, False)

            ' Nothing is returned only when all four sources are empty, so a single non-empty
            ' source produces the element with zeros for the rest.
            If gdSonst.Groups.Count + gdZinsenGuh.Groups.Count + gdZinsenWpa.Groups.Count + gdFo.Groups.Count = 0 Then
                Return Nothing
            End If

            ' The XComment names the keyword, the row identifier and Produkt so the output can be
            ' traced back to its row. In the new scheme GESAMTBETRAG is rounded once from the
            ' summed EUR values, not built from the rounded parts, so it can differ from the sum
            ' of the child elements.
            Dim o As XElement = <<%= GetXmlNamespace() + keyword %>>
                                    <%= New XComment("Meldung 10391 " & keyword & " mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                                    <GESAMTBETRAG><%= If(bNew2026Scheme,
                                                          CDec(RoundToLong(CDbl(gdSonst.EURWert() + gdZinsenGuh.EURWert() + gdZinsenWpa.EURWert() + gdFo.EURWert()))),
                                                          gdSonst.TEURWert() + gdZinsenGuh.TEURWert() + gdZinsenWpa.TEURWert() + gdFo.TEURWert()) %></GESAMTBETRAG>
                                    <ZINSEN_EINLAGEN><%= If(bNew2026Scheme, CDec(RoundToLong(CDbl(gdZinsenGuh.EURWert()))), gdZinsenGuh.TEURWert()) %></ZINSEN_EINLAGEN>
                                    <ZINSEN_WERTPAPIERE><%= If(bNew2026Scheme, CDec(RoundToLong(CDbl(gdZinsenWpa.EURWert()))), gdZinsenWpa.TEURWert()) %></ZINSEN_WERTPAPIERE>
                                    <FORDERUNGEN><%= If(bNew2026Scheme, CDec(RoundToLong(CDbl(gdFo.EURWert()))), gdFo.TEURWert()) %></FORDERUNGEN>
                                </>
            Return o
        End Function

        ''' <summary>
        ''' Follows the same pattern as SonstVermoegen with two sources, and only the accrued
        ''' interest is reported as its own child element.
        ''' </summary>
        Private Function SonstigeVerbindlichkeiten(ByVal keyword As String, ByVal bNew2026Scheme As Boolean) As XElement
            Dim gdSons As clInvV_1039x.clGroupResult = GetData("SONSTIGE_VERBINDLICHKEITEN/SONSTIGE", New String() {}, False)
            Dim gdZinsen As clInvV_1039x.clGroupResult = GetData("SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN", New String() {}, False)

            If gdSons.Groups.Count + gdZinsen.Groups.Count = 0 Then
                Return Nothing
            End If

            Dim o As XElement = <<%= GetXmlNamespace() + keyword %>>
                                    <%= New XComment("Meldung 10391 " & keyword & " mimevel://" & Row.Identifier.ToString & " " & Produkt) %>
                                    <GESAMTBETRAG><%= If(bNew2026Scheme,
                                                          CDec(RoundToLong(CDbl(gdSons.EURWert() + gdZinsen.EURWert()))),
                                                          gdSons.TEURWert() + gdZinsen.TEURWert()) %></GESAMTBETRAG>
                                    <ZINSEN_AUFGELAUFEN><%= If(bNew2026Scheme, CDec(RoundToLong(CDbl(gdZinsen.EURWert()))), gdZinsen.TEURWert()) %></ZINSEN_AUFGELAUFEN>
                                </>
            Return o
        End Function


        'siehe ID 7029
        Private Function ErloeseVermpos() As XElement
            ' Only groups matching the two given codes are read.
            Dim lgr As clInvV_1039x.clGroupResult = GetData("ERLOESE_VERMPOS", {"P16H0", "H0822"}, False)
            If lgr.Groups.Any = False Then Return Nothing

            'ERLOESE_VERMPOS Accumulate
            Dim dicErloeseVermpos As New Dictionary(Of String, clInvV_1039x.clGroup)

            ' A group with an empty MandatorID and a zero value is traced and dropped, and any
            ' other zero-value group is dropped silently. A group with an empty MandatorID but a
            ' non-zero value passes through and is keyed like any other.
            For Each g As clInvV_1039x.clGroup In lgr.Groups
                If IsEmpty(g.MandatorID) AndAlso g.EURWert = 0 Then
                    Call mdTracer.Trace(_T("clReportingInvV1039x.ErloeseVermpos(): Posten aus Meldung entfernt, da ObjektID fehlt", Nothing), "", "")
                ElseIf g.EURWert = 0 Then
                    'nix
                Else
                    ' The first group for a MandatorID is stored as is, and later ones add their
                    ' EURWert into that stored object, so its Vermoegensposition wins. Example:
                    ' A=100, A=50.5, B=0 gives one entry A=150.5, and B is dropped.
                    If Not dicErloeseVermpos.ContainsKey(g.MandatorID) Then
                        dicErloeseVermpos.Add(g.MandatorID, g)
                    Else
                        'accumulate
                        dicErloeseVermpos(g.MandatorID).EURWert += g.EURWert
                    End If
                End If
            Next g

            'vergleiche 7533
            If dicErloeseVermpos.Count = 0 Then Return Nothing

            ' Emits one ANGABEN per MandatorID, and BETRAG is rounded only after accumulation.
            Dim eMelden As XElement = <ERLOESE_VERMPOS>
                                          <%= From g In dicErloeseVermpos.Values
                                              Select <ANGABEN>
                                                         <BETRAG><%= RoundToLong(CDbl(g.EURWert)) %></BETRAG>
                                                         <OBJEKTID><%= GetObjektID(g.MandatorID, "ERLOESE_VERMPOS") %></OBJEKTID>
                                                         <VERMOEGENSPOSITION><%= g.Vermoegensposition %></VERMOEGENSPOSITION>
                                                     </ANGABEN> %>
                                      </ERLOESE_VERMPOS>
            Return eMelden
        End Function


        ''' <summary>
        ''' Any NullReferenceException that is not handled inside ends in the outer Catch, which
        ''' reports the error and then falls out of the function, so the result is Nothing.
        ''' </summary>
        Private Function BetragOpt(ByVal keyword As String, ByVal bNew2026Scheme As Boolean, ByRef lstErrors As List(Of String)) As XElement
            Try
                If bNew2026Scheme Then
                    Dim gr As New clInvV_1039x.clGroupResult
                    Try
                        ' If the three-code query throws a NullReferenceException, the query is
                        ' retried with only P1608 and the exception is swallowed.
                        gr = GetData(keyword, {"P1608", "8A802", "8A803"}, False)
                    Catch ex As NullReferenceException
                        gr = GetData(keyword, {"P1608"}, False)
                        SilentlyIgnoreException(ex)
                    End Try

                    ' Groups are then merged by Land into one ANGABEN each, and each group is
                    ' rounded before summing, so two DE groups of 10.4 and 20.4 may not equal the
                    ' rounding of 30.8. TRANSAKTIONEN_VOLUMEN sums the rounded WPAnzahl times
                    ' WPPreis per group.
                    If gr.Groups.Any = False Then
                        Return Nothing
                    End If

                    'Nach Ländern aufgeteilt, border case ist genau ein Land
                    Dim e As XElement = <<%= GetXmlNamespace() + keyword %>>
                                            <%= From g In gr.Groups
                                                Group By strCountry = g.Land Into grp = Group
                                                Select <ANGABEN>
                                                           <BETRAG><%= grp.Sum(Function(oGroup) RoundToLong(CDbl(oGroup.EURWert))) %></BETRAG>
                                                           <TRANSAKTIONEN_VOLUMEN><%= If(grp.Sum(Function(oGroup) RoundToLong(CDbl(oGroup.WPAnzahl * oGroup.WPPreis))) = 0,
                                                                                          0,
                                                                                          grp.Sum(Function(oGroup) RoundToLong(CDbl(oGroup.WPAnzahl * oGroup.WPPreis)))) %></TRANSAKTIONEN_VOLUMEN>
                                                           <LAND><%= strCountry %></LAND>
                                                       </ANGABEN> %>
                                        </>
                    Return e
                Else
                    'TEUR Liste
                    Dim gr As clInvV_1039x.clGroupResult = GetData(keyword, New String() {}, False)
                    ' The old scheme yields a single TEUR value with no per-country breakdown.
                    If Not gr.Groups.Any Then Return Nothing
                    Return <<%= GetXmlNamespace() + keyword %>><%= gr.TEURWert() %></>
                End If

            Catch ex As NullReferenceException
                ' When the caller passes a list, errors are collected there so the run can
                ' continue. Without a list, a dialog is shown instead.
                If lstErrors IsNot Nothing Then
                    lstErrors.Add(_TF("Bei Meldung ""{0}"" für das Produkt ""{1}"" fehlt Anzahl oder Preis bei einem Derivat.", Key, Produkt))
                Else
                    ShowError(Nothing, _TF("Bei Meldung ""{0}"" für das Produkt ""{1}"" fehlt Anzahl oder Preis bei einem Derivat.", Key, Produkt), String.Empty, _T("Fehlerhafter Datensatz", Nothing), Nothing)
                End If
                mdTracer.Trace("clReportingInvV1039x.BetragOpt NullReferenceException: " & ex.Message, "", "")
            End Try
        End Function

        ''' <summary>
        ''' The tag name defaults to keyword through Coalesce. There is no empty check, so the
        ''' element is always emitted. NOMINALWERT is the only tag written in TEUR, and every other
        ''' tag gets rounded EUR.
        ''' </summary>
        Private Function BetragAnzahl(ByVal keyword As String, Optional strTagName As String = Nothing) As XElement
            Dim gr As clInvV_1039x.clGroupResult = GetData(keyword, New String() {}, False)
            If strTagName = "NOMINALWERT" Then
                Return <<%= GetXmlNamespace() + Coalesce(strTagName, keyword) %>><%= gr.TEURWert() %></>
            Else
                Return <<%= GetXmlNamespace() + Coalesce(strTagName, keyword) %>><%= RoundToLong(CDbl(gr.EURWert)) %></>
            End If
        End Function
        ''' <summary>
        ''' Delegates unchanged to BetragAsInt.
        ''' </summary>
        Private Function BetragAnzahlAsInt(ByVal keyword As String) As Long
            Return BetragAsInt(keyword)
        End Function
        ''' <summary>
        ''' Unlike SonstVermoegen, this always returns an element even when GetData finds no groups.
        ''' </summary>
        Private Function Betrag(ByVal keyword As String, ByVal bNew2026Scheme As Boolean, Optional ByVal strTagName As String = Nothing) As XElement
            Dim e As clInvV_1039x.clGroupResult = GetData(keyword, New String() {}, False)
            Return <<%= GetXmlNamespace() + Coalesce(strTagName, keyword) %>><%= If(bNew2026Scheme,
                                                                                  CDec(RoundToLong(CDbl(e.EURWert))),
                                                                                  e.TEURWert()) %></>
        End Function
        ''' <summary>
        ''' Returns the rounded EUR total as a number instead of XML, for use in calculations.
        ''' </summary>
        Private Function BetragAsInt(ByVal keyword As String) As Long
            Return RoundToLong(CDbl(GetData(keyword, New String() {}, False).EURWert()))
        End Function

        ''' <summary>
        ''' Field 21868 decides the output. When its value is "stuecknotiert", the AUSGABE sum is
        ''' rounded with RoundKfmDec to 3 places and written as PREIS with pattern "0.00". Any other
        ''' value, including an empty one, writes KURS rounded to 4 places with pattern "0.000".
        ''' </summary>
        Private Function KursPreis(ByVal keyword As String) As XElement
            Dim o As clRowData.clFieldData = oFonds.Row.FieldData("21868", Nothing)
            If o.ValueString = "stuecknotiert" Then
                Return <<%= GetXmlNamespace() + keyword %>>
                           <PREIS><%= FormatNumberGerman(RoundKfmDec(GetEURSum("AUSGABE"), 3), "0.00") %></PREIS>
                       </>
            Else
                Return <<%= GetXmlNamespace() + keyword %>>
                           <KURS><%= FormatNumberGerman(RoundKfmDec(GetEURSum("AUSGABE"), 4), "0.000") %></KURS>
                       </>

            End If
        End Function
#End Region
#End Region

    End Class
End Class
