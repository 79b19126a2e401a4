' Splits one imported fund transfer into split bookings on the contract, by overriding the base
' import calculation. Only transfer-type imports are handled. The amount is divided between
' deposit, special deposit, agio and the intSollKto account, and each non-zero part is written
' through GetNextBuchung. That method reuses entries already in oSplitBuchungen in order before it
' appends new ones, so mlCount has to be reset at the start of each calculation.
Imports eAgentur.FondsImport
Imports mdBaseScripts

Public Class SDK_FondsImportCalculation
    Inherits BaseFondsImportCalculation


    ''' <summary>
    ''' Cursor into oSplitBuchungen that counts the split lines handed out in the current run.
    ''' </summary>
    Private mlCount As Integer = 0

    Public Overrides Sub FondsImportCalculation()

        ' Resetting the cursor makes the run start reusing from the first existing split.
        mlCount = 0


        Dim intSollKto As Integer = 6855
        Dim intAgioKto As Integer = 1331
        Dim intEinzahlungkto As Integer = 82
        Dim intSonderEinzahlungkto As Integer = 81

        Dim strRL As String = "Einzahlung"
        Dim strAgio As String = "Agio"

        ' Agio ratio is field 20052 divided by the insured sum; for example, 300 / 10000 gives
        ' 0.03.
        Dim agioPercentReference As Decimal = CDbl(oVertrag.GetField("20052", Nothing)) / CDbl(oVertrag.Verssumme)

        Dim sonderZahlung As Decimal = CDbl(oVertrag.GetField("20012", Nothing))
        ' This paid total is only written to the trace.
        Dim gezahlt As Decimal = CDbl(oVertrag.GetBalance({81, 2050}, Date.MinValue, Date.MinValue, -1, -1, clContract.enBalanceModus.enAlle))

        trace("Sonderzahlung", sonderZahlung.ToString)
        trace("Sonderzahlung gezahlt", gezahlt.ToString)

        trace("Agio", agioPercentReference.ToString)


        If oImportBuchung.Type = clAccountTransaction.enTextCodeType.enUeberweisung Then
            Dim einzahlung As Decimal = 0
            Dim AgioAbzug As Decimal = 0
            Dim AgioAn6000 As Decimal = 0
            Dim sonderzahlungAbzug As Decimal = 0

            ' Example for code 9 with Amount -120, Beitrag 100 and ratio 0.03: einzahlung is -100,
            ' agio is -3 and the rest, -120 + 100 + 3 = -17, goes to intSollKto.
            If oImportBuchung.TextCode = 9 Then

                einzahlung = -oVertrag.Beitrag
                AgioAbzug = agioPercentReference * einzahlung
                AgioAn6000 = oImportBuchung.Amount - einzahlung - AgioAbzug

                ' Numbered from the count of transactions already on intSollKto, so four existing
                ' ones give "5. Rückl."; the agio line uses the same text.
                strRL = CStr(oVertrag.GetTransactions(intSollKto, Date.MinValue, Nothing, Date.MinValue, clContract.enBalanceModus.enAlle, False).Count + 1) & ". Rückl."
                strAgio = strRL

            Else
                ' The match is case-insensitive. A start amount goes half to agio and half to
                ' deposit; any other text goes wholly to special deposit.
                If InStr(LCase(oImportBuchung.TextContent), "startbetrag") > 0 Then
                    sonderzahlungAbzug = 0
                    AgioAbzug = oImportBuchung.Amount * 0.5
                    einzahlung = oImportBuchung.Amount * 0.5

                Else
                    sonderzahlungAbzug = oImportBuchung.Amount
                    AgioAbzug = 0
                    einzahlung = 0
                End If

            End If

            trace("Gesamtsumme", oImportBuchung.Amount.ToString)
            trace("Einzahlung", einzahlung.ToString)
            trace("SonderEinzahlung", sonderzahlungAbzug.ToString)
            trace("Agio", AgioAbzug.ToString)
            trace("RL", AgioAn6000.ToString)

            ' The 0.01 threshold skips parts that are zero or nearly zero. The order of these
            ' blocks decides which existing split each part reuses.
            If Math.Abs(sonderzahlungAbzug) >= 0.01 Then
                Dim oBuchung As clSplitTransaction = GetNextBuchung()
                oBuchung.Summe = sonderzahlungAbzug
                oBuchung.Konto = intSonderEinzahlungkto
                ' A reused split keeps its own non-empty text, whereas the agio blocks always
                ' overwrite theirs.
                oBuchung.Text = IIf(oBuchung.Text = "", strRL, oBuchung.Text)
                trace("auf Sonderzahlung gebucht", oBuchung.Summe.ToString)
            End If
            If Math.Abs(einzahlung) >= 0.01 Then
                Dim oBuchung As clSplitTransaction = GetNextBuchung()
                oBuchung.Summe = einzahlung
                oBuchung.Konto = intEinzahlungkto
                oBuchung.Text = IIf(oBuchung.Text = "", strRL, oBuchung.Text)
                trace("auf Einzahlung gebucht", oBuchung.Summe.ToString)
            End If
            If Math.Abs(AgioAbzug) >= 0.01 Then
                Dim oBuchung As clSplitTransaction = GetNextBuchung()
                oBuchung.Summe = AgioAbzug
                oBuchung.Konto = intAgioKto
                oBuchung.Text = strAgio
                trace("auf Agio gebucht", oBuchung.Summe.ToString)
            End If
            If Math.Abs(AgioAn6000) >= 0.01 Then
                Dim oBuchung As clSplitTransaction = GetNextBuchung()
                oBuchung.Summe = AgioAn6000
                oBuchung.Konto = intSollKto
                oBuchung.Text = strRL
                trace("auf Agio gebucht", oBuchung.Summe.ToString)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the next split line, reusing existing ones by position before creating new ones.
    ''' </summary>
    Public Function GetNextBuchung() As clSplitTransaction

        mlCount += 1
        If oSplitBuchungen.Count >= mlCount Then
            GetNextBuchung = oSplitBuchungen(mlCount - 1)
        Else

            ' Once the existing splits are used up, a new one is appended so later calls index
            ' past it.
            GetNextBuchung = New clSplitTransaction() : oSplitBuchungen.Add(GetNextBuchung)
        End If

    End Function

End Class
