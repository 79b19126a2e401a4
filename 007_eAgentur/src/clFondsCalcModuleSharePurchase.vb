''' <summary>
''' Converts the balance of a configured account group for one contract into shares of one share
''' type, priced at the nominal price or at the dated price, and sells instead when reversals are
''' allowed and the balance is negative. CheckRun validates the configuration beforehand and returns
''' all problems as messages rather than throwing. FondsCalculation copies the special parameters
''' into the public fields, computes and truncates the share count and, only when it is non-zero,
''' creates three linked records in order: a fund value, a booking pointing to that value's key, and
''' a share transaction pointing to the booking's ID.
''' </summary>
Public Class clFondsCalcModuleSharePurchase
    Inherits mdBaseScripts.BaseFondsCalculationModule

    Public Anteilsart As clShareType
    Public KaufSaldo As Integer
    Public KaufZuNominal As Boolean
    Public KaufNurGanzeAnteile As Boolean
    Public RueckbuchungenErlauben As Boolean
    Public Wertart As clFondsValueType

    ''' <summary>
    ''' Only keeps the module-specific parameter dictionary; the required entries are checked by
    ''' CheckRun, not here.
    ''' </summary>
    Sub New(ByVal dictSpecialParams As Dictionary(Of String, Object))
        Me.SpecialParams = dictSpecialParams
    End Sub

    ''' <summary>
    ''' Collects every configuration problem instead of stopping at the first, so an empty list
    ''' means all checks passed; the checks mirror what FondsCalculation later relies on.
    ''' </summary>
    Public Overrides Function CheckRun(ByVal oDataBlock As clDataBlock, ByVal oParams As clFondsCalcItem) As List(Of String)

        Dim lstReport As New List(Of String)

        ' The level is compared as the string "20", which the message calls contract level.
        If (oParams.BerechnungsEbene <> "20") Then
            lstReport.Add(_T("Der Kauflauf muss zwingend auf Vertragsebene ablaufen."))
        End If

        If (oParams.Methode <> enGewinnCalcMode.enCode) Then
            lstReport.Add(_T("Die Bewertungsmethode muss auf ""individuelle Berechnung per Modul"" gestellt sein."))
        End If

        If (String.IsNullOrEmpty(GetSpecialParamText("AnteilsArt"))) Then
            lstReport.Add(_T("Die zu kaufende Anteilsart muss gesetzt werden."))
        Else
            Dim oShareType As New clShareType(oDataBlock, GetSpecialParamText("AnteilsArt"), oParams.Owner)

            ' Checks the same price source FondsCalculation will use: the nominal price when
            ' buying at nominal, otherwise the dated price at Enddatum.
            If (CBool(GetSpecialParamBool("KaufZuNominal"))) Then
                If (Not oShareType.NominalPrice.HasValue) Then
                    lstReport.Add(_TF("Der Nominalkurs für die Anteilsart ""{0}"" muss gesetzt gesetzt sein.", GetSpecialParamText("AnteilsArt")))
                End If
            Else
                If (Not oShareType.GetPrice(oParams.Enddatum.Value).Price.HasValue) Then
                    lstReport.Add(_TF("Der Kurs zum {1} für die Anteilsart ""{0}"" ist nicht verfügbar.", GetSpecialParamText("AnteilsArt"), oParams.Enddatum.Value))
                End If
            End If
        End If

        If (String.IsNullOrEmpty(GetSpecialParamText("KaufSaldo"))) Then
            lstReport.Add(_T("Der Kaufsaldo muss gesetzt gesetzt sein."))
        Else
            Dim oWertart As New clFondsValueType(oDataBlock, oParams.WertArt, oParams.Owner)
            Dim oSaldo As New clSaldo(oDataBlock, GetSpecialParamInteger("KaufSaldo"), oParams.Owner)
            ' Account numbers that make up the purchase balance, used below to make sure the
            ' booking account feeds that balance.
            Dim lstTransactionAccounts As List(Of Integer) = oSaldo.GetTransactionTypes()

            ' Exactly one booking rule is required because FondsCalculation always reads
            ' BookingRules(0) for account, contra account and text; the ElseIf means the account
            ' test only runs once that holds.
            If (oWertart.BookingRules.Count <> 1) Then
                lstReport.Add(_TF("Es muss genau eine Verbuchungsvorschrift in der Wertart ""{0}"" gesetzt sein.", oParams.WertArt))
            ElseIf (Not lstTransactionAccounts.Contains(oWertart.BookingRules(0).Account)) Then
                lstReport.Add(_TF("Die Verbuchungsvorschrift für die Wertart ""{0}"" muss den Kaufsaldo {1}/{2} reduzieren, hierfür muss das Konto der Verbuchungsvorschrift im Saldo enthalten sein.", oParams.WertArt, oSaldo.ID.ToString(), oSaldo.Name))
            End If
        End If

        If (oParams.SofortEinbuchen) Then
            lstReport.Add(_T("Die Option ""sofort einbuchen"" darf nicht gesetzt sein."))
        End If

        Return lstReport
    End Function

    Public Overrides Function CustomFormName() As String
        Return "BerechnungModul_Anteilskauf"
    End Function

    Public Overrides Sub FondsCalculation()

        ' All special parameters are read into the public fields first; the rest of the method
        ' works only from these fields.
        Me.Wertart = New clFondsValueType(Me.DataBlock, Me.oParams.WertArt, Me.oParams.Owner)
        Me.Anteilsart = New clShareType(Me.DataBlock, GetSpecialParamText("AnteilsArt"), Me.oParams.Owner)
        Me.KaufSaldo = GetSpecialParamInteger("KaufSaldo")
        Me.KaufZuNominal = CBool(GetSpecialParamBool("KaufZuNominal"))
        Me.KaufNurGanzeAnteile = CBool(GetSpecialParamBool("KaufNurGanzeAnteile"))
        Me.RueckbuchungenErlauben = CBool(GetSpecialParamBool("RueckbuchungenErlauben"))

        ' Key date is Enddatum, falling back to Buchungsdatum when Enddatum has no value; the
        ' balance, the previous share stock and the dated price are all taken at this date.
        Dim dtStichtag As Date = Me.oParams.Enddatum.GetValueOrDefault(Me.oParams.Buchungsdatum.Value)

        ' A negative balance passes through to a negative share count below, which is treated as a
        ' sale.
        Dim nKapital As Decimal = Me.oVertrag.GetSaldo(Me.KaufSaldo, dtStichtag, Date.MinValue, "PRC")
        Dim nAnteileVorher As Decimal = Me.oVertrag.GetShares(Me.Anteilsart.ID, dtStichtag, Date.MinValue, clContract.enBalanceModus.enAlle)

        Dim nKurs As Decimal = 0
        If Me.KaufZuNominal Then
            nKurs = Me.Anteilsart.NominalPrice.Value
        Else
            nKurs = Me.Anteilsart.GetPrice(dtStichtag).Price.Value
        End If

        vb.Trace("Anteilsberechnung", "")
        vb.Trace("Vertrag         " & Me.oVertrag.VertragsNr)
        vb.Trace("Anteilsart      " & Me.Anteilsart.ID)
        vb.Trace("Bestand (vorher)" & nAnteileVorher.ToString("N6"))
        vb.Trace("")
        vb.Trace("Stichtag        " & dtStichtag.ToString("dd.MM.yyyy"))
        vb.Trace("Kapitalstand    " & nKapital.ToString("N2"))
        vb.Trace("Kurs            " & nKurs.ToString("N6"))
        vb.Trace("")

        ' Without reversals, capital under one cent ends the run with only a trace entry and no
        ' records; with reversals allowed, negative capital continues.
        If (Not Me.RueckbuchungenErlauben AndAlso nKapital < 0.01) Then
            vb.Trace("Fehler        Kapitalstand zu gering")
            Exit Sub
        End If

        ' A price under 0.01 counts as missing and also keeps the division below away from zero.
        If (nKurs < 0.01) Then
            vb.Trace("Fehler        Kein Kurs zum Stichtag " & dtStichtag)
            Exit Sub
        End If

        ' Example: capital 1000.00 at price 30.000000 gives 33.333333 shares after commercial
        ' rounding to six places.
        Dim nAnteile As Decimal = vb.RoundKfmDec(nKapital / nKurs, 6)

        ' Truncation works on the absolute value and restores the sign, so counts always move
        ' toward zero: -2.7 becomes -2, and with Precision 2 the value 33.333333 becomes
        ' Floor(3333.3333) / 100 = 33.33.
        If Me.KaufNurGanzeAnteile Then
            nAnteile = Math.Floor(Math.Abs(nAnteile)) * Math.Sign(nAnteile)
        ElseIf Me.Anteilsart.Precision.HasValue Then
            Dim nPrecisionFactor As Decimal = MakeDecimal(10 ^ Me.Anteilsart.Precision.Value)
            nAnteile = Math.Floor(Math.Abs(nAnteile * nPrecisionFactor)) / nPrecisionFactor * Math.Sign(nAnteile)
        End If

        Dim strBuchungstext As String = "Kauf"
        ' A negative count means a sale; a sale that would take the stock to zero or below is
        ' capped at the whole previous stock, e.g. stock 10 with -12 computed becomes -10, a full
        ' sale.
        If nAnteile < 0 Then
            If Not Me.RueckbuchungenErlauben Then
                nAnteile = 0
                vb.Trace("Fehler        Rückbuchung nicht erlaubt")
                Exit Sub
            Else
                If nAnteile + nAnteileVorher <= 0 Then
                    nAnteile = -nAnteileVorher
                    strBuchungstext = "Verkauf (komplett)"
                Else
                    strBuchungstext = "Verkauf (anteilig)"
                End If
            End If
        End If

        ' The amount is recomputed from the truncated count, not taken from the capital: 33.33
        ' shares at 30 give 999.90, leaving 0.10 of capital unspent.
        Dim nSumme As Decimal = vb.RoundKfmDec(nAnteile * nKurs, 2)

        ' Shared text for all three records: optional booking-rule text with a separator, then the
        ' action, share type description, share count and price.
        Dim strBuchungstext2 As String = If(IsNotEmpty(Me.Wertart.BookingRules(0).TransactionText), $"{Me.Wertart.BookingRules(0).TransactionText} | ", "") & $"{strBuchungstext} {Me.Anteilsart.Description} | {nAnteile:N6}  Anteile, per Kurs {nKurs:N4}"

        vb.Trace("Anteile         " & nAnteile.ToString("N6"))
        vb.Trace("Kaufpreis       " & nSumme.ToString("N2"))
        vb.Trace("")
        vb.Trace("Aktion          " & strBuchungstext)
        vb.Trace("Kap. nach Kauf  " & (nKapital - nSumme).ToString("N2"))
        vb.Trace("Bestand (nachh.)" & (nAnteileVorher + nAnteile).ToString("N6"))
        vb.Trace("")

        ' Nothing is written when the count is zero, e.g. when whole shares only are bought and
        ' the capital is below one share's price.
        If Not nAnteile = 0 Then
            vb.Trace("neue Daten    " & strBuchungstext2)

            ' The right-hand side is the final, possibly truncated or capped count, so it need not
            ' equal the quotient exactly.
            Dim strBemerkung As String = nKapital.ToString("N2") & " / " & nKurs.ToString("N6") & " = " & nAnteile.ToString("N6")

            ' Order matters: the value's Key must exist before the booking links to it, and the
            ' booking's TransactionID before the share transaction links to it.
            Dim oWE As clFondsValue = Me.AddNew_WE(nSumme, strBuchungstext2, Me.Anteilsart.ID, strBemerkung)
            Dim oBuchung As clFondsTransaction = Me.AddNew_BD(Wertart.BookingRules(0).Account, Wertart.BookingRules(0).ContraAccount, strBuchungstext2, nSumme, strBemerkung)
            oBuchung.ValueID = oWE.Key
            Me.AddNew_AB(nAnteile, nSumme, strBuchungstext2, Me.Anteilsart.ID).TransactionID = oBuchung.TransactionID
        End If
    End Sub

    ''' <summary>
    ''' Fills the fund value with the amount, the start, end and booking dates of the run, the
    ''' contract's numbers and the share type as WertArtZusatz.
    ''' </summary>
    Private Function AddNew_WE(ByVal nSumme As Decimal,
                       ByVal strBuchungstext As String,
                       ByVal strAnteilsArt As String,
                       ByVal strBemerkung As String) As clFondsValue

        Dim oFondsWert As clFondsValue = oFondsWerte.add_Special()

        oFondsWert.Owner = oVertrag.Owner
        ' Key comes from the table's counter in the data block, so each call yields a new value
        ' record.
        oFondsWert.Key = oFondsWert.Table.GetCounterValue(DataBlock)
        oFondsWert.BuchungsSumme = nSumme
        oFondsWert.BewertungEndeDatum = Me.oParams.Enddatum.Value
        oFondsWert.BewertungStartDatum = Me.oParams.Startdatum.Value
        oFondsWert.BuchungsDatum = Me.oParams.Buchungsdatum.Value
        oFondsWert.BuchungsText = strBuchungstext
        oFondsWert.Periode = vb.ShiftTerm(oParams.Buchungsdatum.Value, clCalcTerms.enCalcTermTypes.enDaily, 0).Term
        oFondsWert.Veraltet = False
        oFondsWert.WertArt = oParams.WertArt
        oFondsWert.WertArtZusatz = strAnteilsArt
        oFondsWert.VertragsNr = oVertrag.VertragsNr
        oFondsWert.BeteiligungsNr = oVertrag.KundenNr
        oFondsWert.Bemerkung = strBemerkung

        vb.Trace("-> Wert       " & oFondsWert.WertArt & " - " & oFondsWert.WertArtZusatz & " | Buchungssumme " & oFondsWert.BuchungsSumme.ToString("0.00##########") & " | Bewertung " & oFondsWert.Bewertung.ToString)
        Return oFondsWert
    End Function

    ''' <summary>
    ''' The booking posts from nKto to nGKto in the fund's accounting currency, with no VAT and the
    ''' booking date as both document and transaction date.
    ''' </summary>
    Private Function AddNew_BD(ByVal nKto As Integer,
                         ByVal nGKto As Integer,
                         ByVal strBuchungstext As String,
                         ByVal nBuchungssumme As Decimal,
                         ByVal strBemerkung As String) As clFondsTransaction

        Dim oBuchung As clFondsTransaction = oFondsBuchungen.add_Special()

        oBuchung.TransactionID = oBuchung.Table.GetCounterValue(DataBlock)
        oBuchung.Owner = oVertrag.Owner
        oBuchung.DocumentDate = Me.oParams.Buchungsdatum.Value
        oBuchung.TransactionDate = Me.oParams.Buchungsdatum.Value
        oBuchung.TransactionType = nKto
        oBuchung.TransactionContraAccount = nGKto
        oBuchung.TransactionCurrency = Me.oParams.GetFonds.AccountingMandator.Currency
        oBuchung.TransactionText = strBuchungstext
        oBuchung.TransactionValue = nBuchungssumme
        oBuchung.VAT = 0
        oBuchung.VertragsNr = Me.oVertrag.VertragsNr
        oBuchung.BeteiligungsNr = Me.oVertrag.KundenNr
        oBuchung.TransactionFonds = Me.oVertrag.Owner
        oBuchung.TransactionComment = strBemerkung

        vb.Trace("-> Buchung    " & oBuchung.TransactionText & " | Konto " & oBuchung.TransactionType & " | Gegenkonto " & oBuchung.TransactionContraAccount)
        Return oBuchung
    End Function

    ''' <summary>
    ''' SharePrice receives nKaufpreis, which FondsCalculation passes as the total amount nSumme
    ''' rather than a unit price.
    ''' </summary>
    Private Function AddNew_AB(ByVal nAnteile As Decimal,
                         ByVal nKaufpreis As Decimal,
                         ByVal strBuchungstext As String,
                         ByVal strAnteilsArt As String) As clShareTransaction

        Dim oAnteil As clShareTransaction = oAnteilsBuchungen.add_Special()

        oAnteil.Key = oAnteil.Table.GetCounterValue(DataBlock)
        oAnteil.Owner = oVertrag.Owner
        oAnteil.ShareType = strAnteilsArt
        oAnteil.ShareCount = nAnteile
        oAnteil.SharePrice = nKaufpreis
        oAnteil.Description = strBuchungstext
        oAnteil.TransactionDate = Me.oParams.Buchungsdatum.Value
        oAnteil.Currency = Me.oParams.GetFonds.AccountingMandator.Currency
        oAnteil.VertragsNr = oVertrag.VertragsNr
        oAnteil.BeteiligungsNr = Me.oVertrag.KundenNr

        vb.Trace("-> Anteil     " & oAnteil.ShareType & " | Anteile " & oAnteil.ShareCount.ToString & " | Kaufpreis " & oAnteil.SharePrice)
        Return oAnteil
    End Function

End Class
