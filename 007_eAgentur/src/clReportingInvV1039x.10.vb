' Builds grouped totals for an investment statistics report and writes single values as XML
' elements. CalcGroup reads one position row, its booking row and, when needed, a share booking or
' mandator row, and turns them into a clGroup holding the chosen grouping fields plus current and
' prior-period amounts. A clGroup's Key joins its grouping fields so that matching rows can be
' merged with Add. clGroupResult sums the amounts over a set of groups. ToThousand and
' ElementOrNothing format values for output in thousands and as namespaced elements.
Partial Public Class clReportingInvV1039x


   Partial Public Class clInvV_1039x
      Inherits clRowObjectsBase

      ''' <summary>
      ''' One aggregation bucket. Only the fields named in the grouping array are filled, so unused
      ''' fields keep these defaults and still take part in Key.
      ''' </summary>
      Private Class clGroup
         Public Land As String = ""
         Public Waehrung As String = ""
         Public WaehrungPP As String = ""
         Public Sektor As String = ""
         Public Fristigkeit As String = ""
         Public VerbundUnternehmen As Boolean = False
         Friend Nutzungsart As String = ""
         Friend InhaberOffen As String = ""
         Public Wert As Decimal = 0
         Public EURWert As Decimal = 0
         Public EURWertVorPeriode As Decimal = 0
         Public TEURWert As Decimal = 0
         Public TEURWertVorPeriode As Decimal = 0
         ''' <summary>
         ''' Starts at 1 so that each merged row adds one to the count when no AnzahlKey is present.
         ''' </summary>
         Public Anzahl As Integer = 1
         Public AnzahlKey As String = String.Empty
         Public Kennzeichen As String = String.Empty
         Friend MindestReservePfl As Boolean = False
         Public Vermoegensposition As String = ""
         Public LeveragedLoan As Boolean = False

         Public WPISIN As String = ""
         Public WPArt As String = ""
         Public WPEmission As DateTime = Nothing
         Public WPFaelligkeit As DateTime? = Nothing
         Public WPLeihgeschaeft As Boolean = False
         Public WPEchtesPensionsgeschaeft As Boolean = False
         Public WPPreis As Decimal = 0
         Public WPAnzahl As Decimal = 0
         Public WPZinssatz As Decimal = 0

         Public MandatorID As String = ""

         Public Kryptowert As String = ""

         ''' <summary>Art eines Bankguthabens (ART): seine Fristigkeit (P1815).</summary>
         Public ReadOnly Property Bankguthaben As String
            Get
               Return Fristigkeit
            End Get
         End Property

         ''' <summary>
         ''' Rounds the EUR value to whole thousands with RoundKfmDec, e.g. 12,600 EUR gives 12.6
         ''' and then 13.
         ''' </summary>
         Friend Function GetTEURWert() As Decimal
            Return RoundKfmDec(EURWert / 1000, 0)
         End Function

         ''' <summary>
         ''' Groups built from equal grouping fields give equal strings. WaehrungPP,
         ''' Vermoegensposition, LeveragedLoan, WPZinssatz, InhaberOffen, Kennzeichen and Kryptowert
         ''' are not part of the key.
         ''' </summary>
         Public Function Key() As String
            Return $"{Land},{Waehrung},{Sektor},{Fristigkeit},{VerbundUnternehmen.ToString},{Nutzungsart},{MindestReservePfl.ToString},{WPISIN},{WPArt},{MakeDate(WPEmission, Nothing).ToString},{MakeDate(WPFaelligkeit, Nothing).ToString},{WPLeihgeschaeft.ToString},{WPEchtesPensionsgeschaeft.ToString},{WPAnzahl.ToString},{WPPreis.ToString},{MandatorID}"
         End Function

         ''' <summary>
         ''' Merges another bucket into this one. The thousands value is taken from the other
         ''' bucket's rounded EUR value, while the prior-period thousands are summed as stored.
         ''' </summary>
         Public Sub Add(a As clGroup)
            Wert += a.Wert
            EURWert += a.EURWert
            EURWertVorPeriode += a.EURWertVorPeriode
            TEURWert += a.GetTEURWert
            TEURWertVorPeriode += a.TEURWertVorPeriode
            Anzahl += a.Anzahl
            ' AnzahlKey collects distinct keys as a comma list, so repeated keys are counted once
            ' by GetAnzahl. The check is a substring test on the whole list.
            If IsNotEmpty(a.AnzahlKey) Then
               If IsNotEmpty(AnzahlKey) Then
                  If Not AnzahlKey.Contains(a.AnzahlKey) Then
                     AnzahlKey &= $",{a.AnzahlKey}"
                  End If
               Else
                  AnzahlKey = a.AnzahlKey
               End If
            End If
         End Sub

         ''' <summary>
         ''' With keys present, the count is the number of non-empty comma entries, e.g. "A,B" gives
         ''' 2. Without keys it falls back to the summed Anzahl.
         ''' </summary>
         Public Function GetAnzahl() As Integer
            If IsNotEmpty(AnzahlKey) Then
               Return AnzahlKey.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Length
            Else
               Return Anzahl
            End If
         End Function

      End Class

      Private Class clGroupResult
         Public Groups As IEnumerable(Of clGroup)

         ''' <summary>
         ''' Each of these sums uses the function's own name as the accumulator and returns it
         ''' implicitly. With no groups each returns 0, and Groups must not be Nothing.
         ''' </summary>
         Public Function EURWert() As Decimal
            EURWert = 0
            For Each g As clGroup In Groups
               EURWert += g.EURWert
            Next
         End Function

         Public Function EURWertVorperiode() As Decimal
            EURWertVorperiode = 0
            For Each g As clGroup In Groups
               EURWertVorperiode += g.EURWertVorPeriode
            Next
         End Function

         Public Function TEURWert() As Decimal
            TEURWert = 0
            For Each g As clGroup In Groups
               TEURWert += g.TEURWert
            Next
         End Function

         Public Function TEURWertVorperiode() As Decimal
            TEURWertVorperiode = 0
            For Each g As clGroup In Groups
               TEURWertVorperiode += g.TEURWertVorPeriode
            Next
         End Function

      End Class


      ''' <summary>
      ''' Fills only the fields listed in arrGroup, reading position fields from rdPP and currency
      ''' and amounts from rdBD. With bVorMonat the amounts are moved into the prior-period fields,
      ''' so that current and prior rows can be merged into one bucket.
      ''' </summary>
      Private Function CalcGroup(arrGroup() As String, rdPP As clRowData, rdBD As clRowData, bVorMonat As Boolean) As clGroup
         Dim g As New clGroup


         Dim rdAB As clRowData = Nothing
         ' The share booking is looked up only when some grouping field starts with "8A". A
         ' missing booking is an error only when the booking carries a non-zero EUR value.
         If arrGroup.Where(Function(strFieldID) strFieldID.StartsWith("8A")).Any() Then
            rdAB = GetAB(rdBD)
            If rdBD.FieldData("60004").ValueInteger <> 0 AndAlso rdAB Is Nothing Then Throw New NullReferenceException(_TF("Für den Schlüssel {0} ist keine Anteilsbuchung vorhanden.", rdBD.FieldData("60661").ValueString))

         End If
         For Each strGroupField As String In arrGroup
            Select Case strGroupField
               Case "P1608" : g.Land = rdPP.FieldData(strGroupField).ValueString
               Case "P1814" : g.Sektor = rdPP.FieldData(strGroupField).ValueString
               Case "P1830" : g.InhaberOffen = rdPP.FieldData(strGroupField).ValueString
               Case "P1815" : g.Fristigkeit = rdPP.FieldData(strGroupField).ValueString
               Case "P1817" : g.VerbundUnternehmen = rdPP.FieldData(strGroupField).ValueBoolean
               Case "P1816" : g.MindestReservePfl = rdPP.FieldData(strGroupField).ValueBoolean

               Case "P1821" : g.WPArt = rdPP.FieldData(strGroupField).ValueString
               Case "P1822" : g.WPEmission = rdPP.FieldData(strGroupField).ValueDate
               Case "P1823" : g.WPFaelligkeit = rdPP.FieldData(strGroupField).ValueDateNullable
               Case "P1824" : g.WPLeihgeschaeft = rdPP.FieldData(strGroupField).ValueBoolean
               Case "P1825" : g.WPEchtesPensionsgeschaeft = rdPP.FieldData(strGroupField).ValueBoolean
               Case "P1826" : g.WPISIN = rdPP.FieldData(strGroupField).ValueString

               Case "P16H0" : g.MandatorID = rdPP.FieldData(strGroupField).ValueString
               Case "P1840" : g.WPZinssatz = rdPP.FieldData(strGroupField).ValueDecimal

               Case "P1841"
                  g.Vermoegensposition = rdPP.FieldData(strGroupField).ValueString
               Case "P1808" : g.WaehrungPP = rdPP.FieldData(strGroupField).ValueString
               Case "P1839" : g.LeveragedLoan = rdPP.FieldData(strGroupField).ValueBoolean

               Case "60364" : g.Waehrung = rdBD.FieldData(strGroupField).ValueString
               Case "8A802"
                  g.WPAnzahl = If(rdAB IsNot Nothing, rdAB.FieldData(strGroupField).ValueDecimal, 0D)
               Case "8A803"
                  g.WPPreis = If(rdAB IsNot Nothing, rdAB.FieldData(strGroupField).ValueDecimal, 0D)
               Case "H0823"
                  ' The mandator row is looked up by the position's P16H0 value, and the result is
                  ' used without a null check.
                  Dim rd As clRowData = DataBlock.QueryRow(New clRowIdentifier(rdPP.FieldData("P16H0").ValueString, eAgentur.xtbl.MO.Table), False)
                  g.Nutzungsart = rd.FieldData(strGroupField).ValueString

               Case "H0822"
                  Dim rd As clRowData = DataBlock.QueryRow(New clRowIdentifier(rdPP.FieldData("P16H0").ValueString, eAgentur.xtbl.MO.Table), False)
                  g.Vermoegensposition = rd.FieldData(strGroupField).ValueString
            End Select
         Next
         g.AnzahlKey = rdPP.FieldData("P16P7").ValueString

         g.Wert = rdBD.FieldData("60811").ValueDecimal
         g.EURWert = rdBD.FieldData("60004").ValueDecimal
         g.Kennzeichen = rdBD.FieldData("60912").ValueString
         g.TEURWert = g.GetTEURWert
         ' Fills a missing EUR value from the foreign amount. The rate comes from field 60812, or
         ' else from the rate list for the date in 60813, falling back to 60005. For example, Wert
         ' 1,100 at rate 1.1 gives EURWert 1,000. A rate of zero or less leaves EURWert at 0.
         If g.EURWert = 0 AndAlso g.Wert <> 0 AndAlso IsNotEmpty(g.Waehrung) Then
            Dim nKurs As Decimal = rdBD.FieldData("60812").ValueDecimal
            If nKurs = 0 Then nKurs = clExchangeRatesList.GetRates(Coalesce(rdBD.FieldData("60813").ValueDate, rdBD.FieldData("60005").ValueDate), g.Waehrung)
            If nKurs > 0 Then
               g.EURWert = g.Wert / nKurs
            End If
         End If
         ' Without a currency the amount is treated as euros, so Wert is overwritten with the EUR
         ' value.
         If String.IsNullOrEmpty(g.Waehrung) Then
            g.Waehrung = "EUR"
            g.Wert = g.EURWert
         End If

         ' Prior-month rows contribute no count, no keys and no current amounts, only their values
         ' in the prior-period fields.
         If bVorMonat Then
            g.Anzahl = 0
            g.AnzahlKey = String.Empty
            g.Wert = 0
            g.EURWertVorPeriode = g.EURWert
            g.EURWert = 0
            g.TEURWertVorPeriode = g.TEURWert
            g.TEURWert = 0
         End If


         Return g
      End Function

      ''' <summary>
      ''' Gives the same rounding as GetTEURWert, but returns text for output.
      ''' </summary>
      Friend Shared Function ToThousand(nValue As Decimal) As String
         Return RoundKfmDec(nValue / 1000, 0).ToString
      End Function

      ''' <summary>
      ''' Returns Nothing for null or empty text, so an element added from it adds nothing to its
      ''' parent.
      ''' </summary>
      Friend Shared Function ElementOrNothing(keyword As String, value As String) As XElement
         If String.IsNullOrEmpty(value) Then Return Nothing

         ' A keyword with this prefix is placed in the shared namespace under the part after the
         ' last colon. Any other keyword is used unchanged in the report's own namespace.
         If keyword.StartsWithCI("bbk:") Then
            Dim result1 As New XElement(XNamespace.Get("http://www.bundesbank.de/xmw/2003-01-01") + keyword.Split(":"c).Last)
            result1.Add(value)
            Return result1
         End If

         Dim result2 As New XElement(XNamespace.Get("http://www.bundesbank.de/statistik/invv/v1") + keyword)
         result2.Add(value)
         Return result2
      End Function


   End Class


End Class
