''' <summary>
''' Computes commissions for one contract in two passes over oProvisionListe. PreCalculation sets
''' each provision's full PayValue from either a per-unit euro rate or a percentage of Verssumme,
''' reduced by the sum of the positive amounts already assigned to earlier provisions.
''' ProvCalculation reads those PayValues, scales them by the paid-in share that CalcPayedInPercent
''' returns for the key date, and adds a transaction to oBuchungen for the difference to what each
''' provision has already paid. Both passes stop at once when the contract has no signing date.
''' </summary>
Public Class MusterProvCalculation
    Inherits BaseProvCalculation

    Const nKulanzZeitraum As Integer = 0

    ''' <summary>
    ''' Returns the signing date passed through ShiftDate with the offset nKulanzZeitraum, which is
    ''' 0 here.
    ''' </summary>
    Public Overrides Function GetProvShaperDate() As Date
        Return ShiftDate(oVertrag.DateSigned, nKulanzZeitraum)
    End Function

    Public Overrides Sub ProvTreeCalculation()
    End Sub

    Public Overrides Sub PreCalculation()
        'Bei Beginn der Provisionsberechnung, bevor irgendwas berechnet wird 
        Trace("Provisions-Eigenberechnung", "Abstandsprovision (Muster: 55 €)")
        Dim nFesteAuszahlung As Double = 0
        ' The unit count serves as the multiplier for provisions given in €.
        Dim nPreis As Double = oVertrag.GetUnits()

        ' This check comes before the loop, so without a signing date no provision gets a
        ' VertragsNr, Go or PayValue.
        If oVertrag.DateSigned Is Nothing Then
            Trace("Abbruch: kein Unterschriftsdatum", "")
            Exit Sub
        End If

        ' nFesteAuszahlung collects every positive PayValue, and each later provision gets only
        ' what exceeds that running total. Example with € amounts 100, 150 and 120: the first gets
        ' 100 and the total becomes 100; the second gets 150 - 100 = 50 and the total becomes 150;
        ' the third gets 120 - 150 = -30, which is clamped to 0 and marked not OK.
        For Each oP As clProvision In oProvisionListe
            oP.VertragsNr = oVertrag.VertragsNr
            oP.Go = True
            If oP.CalcUnit = "€" Then
                ' Example: CalcValue 2 with 50 units gives 100, minus the running total.
                oP.PayValue = oP.CalcValue * CDbl(nPreis) - nFesteAuszahlung
                oP.PayUnit = "€"
            ElseIf oP.CalcUnit = "%" Then
                ' CalcValue is read as a percent, so 3 on a Verssumme of 10000 gives 300, minus
                ' the running total.
                oP.PayValue = oVertrag.Verssumme * (oP.CalcValue / 100) - nFesteAuszahlung
                oP.PayUnit = "€"
            Else
                ' For any other unit PayValue keeps whatever it held before, and the checks below
                ' still evaluate that value.
                ShowError(_TF("Achtung, die Provisionsberechnung hat einen Fehler gefunden:" + vbNewLine + "Beim Vermittler {0} wurde Provision in der Einheit {1} angegeben !" + vbNewLine + "Die Berechnung kann nicht durchgeführt werden!", oP.BetreuerNr, oP.CalcUnit))
            End If
            ' A negative result is clamped to 0, which then counts as not OK and adds nothing to
            ' the running total.
            If oP.PayValue < 0 Then
                oP.PayValue = 0
            End If

            If oP.PayValue > 0 Then
                oP.OK = True
                nFesteAuszahlung += oP.PayValue
            Else
                oP.OK = False
            End If
        Next
    End Sub

    Public Overrides Sub ProvCalculation()

        If oVertrag.DateSigned Is Nothing Then
            Trace("Abbruch: kein Unterschriftsdatum", "")
            Exit Sub
        End If
        Dim dStichtag As Date
        Dim nEinzahlung As Double
        Dim nStatus As Integer
        Dim nKundenZahlung As Double  'wird für VP function CalcPayedInPercent benötigt

        ' oStichtag.Value must be convertible by CDate, and the key date is shifted by 0 through
        ' ShiftDate.
        dStichtag = ShiftDate(CDate(oStichtag.Value), 0)
        ' The saldo without Agio up to the key date is negated, so nEinzahlung is positive only
        ' when that saldo is negative. Only then can a transaction be created below.
        nEinzahlung = oVertrag.GetSaldo(clContract.enSaldoArt.enEinzahlungOhneAgio, dStichtag, Nothing, "PRC") * -1

        ' Only the first character of Status is used. Statuses 3 and 5 are the only ones that lead
        ' to bookings.
        nStatus = vb.ToInt(Left(oVertrag.Status, 1))
        Trace("Vertrag", oVertrag.VertragsNr)
        Trace("Status", nStatus.ToString)
        Trace("Einzahlung", nEinzahlung.ToString("N2"))

        Dim nAnteilEinzahlung As Double = 0.0
        ' nAnteilEinzahlung stays 0 unless money was paid in and the status is 3 or 5.
        If nEinzahlung > 0 Then
            If nStatus = 3 OrElse nStatus = 5 Then
                nAnteilEinzahlung = CalcPayedInPercent(nStatus, nEinzahlung, dStichtag)
            End If
        Else
            nAnteilEinzahlung = 0.0
        End If
        Trace("_______________________________________________________________________________________________", "")
        ' The loop repeats the same payment and status tests, so in every other case it creates no
        ' transaction.
        For Each oP As clProvision In oProvisionListe
            If nEinzahlung > 0 Then
                If nStatus = 3 OrElse nStatus = 5 Then
                    ' nValue is what the provision has earned so far, and subtracting
                    ' PayedValue(-1, Nothing) books only the difference, which turns negative when
                    ' earlier payouts exceed it. Example: PayValue 300 with a share of 0.4 and 100
                    ' already paid gives nValue 120 and nPayValue 20.
                    Dim nValue As Double = oP.PayValue * nAnteilEinzahlung
                    Dim nPayValue As Double = nValue - oP.PayedValue(-1, Nothing)
                    Trace("VP ", oP.BetreuerNr.ToString)
                    Trace("Provision Gesamt | bereits bezahlt | akt. Auszahlung", nValue.ToString("N2") + " | " + oP.PayedValue(-1, Nothing).ToString("N2") + " | " + nPayValue.ToString("N2"))
                    Trace("_______________________________________________________________________________________________", "")
                    ' Differences under one cent in either direction create no booking.
                    If Math.Abs(nPayValue) >= 0.01 Then
                        Dim oProvTrans As clProvTransaction
                        ' add_Special returns the new transaction, which is then filled field by
                        ' field from the provision.
                        oProvTrans = oBuchungen.add_Special()
                        oProvTrans.TransOwner = oP.Owner
                        oProvTrans.VertragsNr = oP.VertragsNr
                        oProvTrans.BetreuerNr = oP.BetreuerNr
                        oProvTrans.ProvisionsID = oP.lID
                        oProvTrans.ProvRate = oP.lID31
                        oProvTrans.ProvType = oP.ProvType
                        oProvTrans.ZahlFirma = oP.ZahlFirma
                        oProvTrans.PayValue = nPayValue
                        oProvTrans.PayUnit = Coalesce(oP.PayUnit, "€")
                        ' The share factor, such as 0.4, is stored as CalcValue together with the
                        ' unit %.
                        oProvTrans.CalcValue = nAnteilEinzahlung
                        oProvTrans.CalcUnit = "%"
                        oProvTrans.PayType = 0
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the fraction of the provision that has been earned: paid-in amount divided by
    ''' Verssumme, capped at 1, and reduced by field 21803 while the cutoff has not yet passed. The
    ''' cutoff is the signing date shifted by field 21804 through vb.ShiftDateM. Status 5 yields 0
    ''' unless a cutoff is set and the cancellation falls on or after it, in which case it is
    ''' handled like status 3.
    ''' </summary>
    Public Function CalcPayedInPercent(nStatus As Integer, nEinzahlung As Double, dStichtag As Date) As Double
        Dim oPdt As clFonds = oVertrag.GetFonds()

        '' Abstandsprovision
        Dim nAbstandsProv As Double = vb.ToDouble(oPdt.GetField("21803", Nothing), Nothing)
        ' Field 21803 acts as a fraction subtracted from 1 below, while field 21804 is the offset
        ' from the signing date.
        Dim nAbstandBis As Integer = vb.ToInt(oPdt.GetField("21804", Nothing))
        Dim nAnteilEinzahlung As Double = 0.0

        If nStatus = 5 Then
            nAnteilEinzahlung = 0.0
            ' Without a cutoff, status 5 never becomes 3 and the result stays 0. With a cutoff but
            ' no cancellation date, the function returns 0 at once.
            If nAbstandBis > 0 Then
                If Trim(oVertrag.DateStorno) = "" Then
                    Trace("Abbruch: kein Stornodatum", "")
                    Return 0.0
                End If
                ' nStatus is passed ByVal, so switching it to 3 affects only this call.
                If vb.ShiftDateM(oVertrag.DateSigned, nAbstandBis) <= ShiftDate(oVertrag.DateStorno, 0) Then
                    nStatus = 3
                End If
            End If
        End If

        If nStatus = 3 Then
            ' Example: 4000 paid on a Verssumme of 10000 gives 0.4, and 12000 paid is capped at 1.
            nAnteilEinzahlung = Min(nEinzahlung / oVertrag.Verssumme, 1.0)
            '' Abstandsprovision
            If nAbstandBis > 0 And nAbstandsProv > 0 _
                            AndAlso vb.ShiftDateM(oVertrag.DateSigned, nAbstandBis) > dStichtag Then
                ' This applies while the cutoff is still after the key date. A share of 0.4 with
                ' field 21803 = 0.1 becomes 0.36.
                nAnteilEinzahlung *= 1.0 - nAbstandsProv
            End If
        End If

        Return nAnteilEinzahlung
    End Function

End Class
