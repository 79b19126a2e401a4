' Books depreciation for a contract. FondsCalculation goes through the contract's depreciation
' items and reads each item's booked value up to the day before the run start. It then lets the
' item compute its round for the run period and books the resulting depreciation. CheckRun rejects
' parameters that are not on level "20" or not set to code-module evaluation.
Imports eAgentur.mdBaseScripts

Public Class clFondsCalcModuleAbschreibung
    Inherits BaseFondsCalculationModule

    Public Sub New(dictSpecialParams As Dictionary(Of String, Object))
        SpecialParams = dictSpecialParams
    End Sub

    Public Overrides Function CheckRun(oDataBlock As clDataBlock, oParams As clFondsCalcItem) As List(Of String)
        Dim lstErrors As New List(Of String)
        If oParams.BerechnungsEbene <> "20" Then
            lstErrors.Add(_T("Die Abschreibung muss zwingend auf Vertragsebene ablaufen.", Nothing))
        End If
        If oParams.Methode <> mdFondsCalc.enGewinnCalcMode.enCode Then
            lstErrors.Add(_T("Die Bewertungsmethode muss auf ""individuelle Berechnung per Modul"" gestellt sein.", Nothing))
        End If
        Return lstErrors
    End Function

    Public Overrides Function CustomFormName() As String
        Return "BerechnungModul_Abschreibung"
    End Function

    Public Overrides Sub FondsCalculation()
        ' The run's value-type suffix and occasion narrow the depreciation list only when the
        ' matching SpecialParams flag is true; otherwise Nothing is passed for them.
        For Each oDepreciation In oVertrag.GetDepreciations(DataBlock, oParams.WertArt, If(MakeBool(SpecialParams("LimitWertArtZusatz")), oParams.WertArtZusatz, Nothing), If(MakeBool(SpecialParams("LimitAnlass")), oParams.Anlass, Nothing))

            ' The balance is cut off at the day before Startdatum, so bookings inside the period
            ' being calculated don't feed into their own base.
            Dim decValue As Decimal = mdFondsTransactions.GetValueSum(DataBlock, oVertrag.Owner, oDepreciation.WertArt, oParams.Startdatum.Value.AddDays(-1), , oVertrag.VertragsNr, , oDepreciation.WertArtZusatz, oDepreciation.Anlass)
            Dim oRoundResult As clDepreciation.clDepricationRound = oDepreciation.CalcRound(decValue, oParams.Startdatum, oParams.Enddatum)
            ' CalcRound can return Nothing, and then this item gets no booking in this run.
            If Not oRoundResult Is Nothing Then
                AddValue(oParams.WertArt, oParams.RoundValue(oRoundResult.Abschreibung), oParams.Name & " " & oParams.Run.Period, oDepreciation.Basis.Value, oDepreciation.WertArtZusatz, oDepreciation.Anlass,
                     "Restwert: " & oRoundResult.RestWertNachher.ToString("N2"))
            End If
        Next

    End Sub

End Class
