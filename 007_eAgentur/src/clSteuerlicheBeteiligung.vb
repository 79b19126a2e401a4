''' <summary>
''' Bundles nullable amounts with a Steuermerkmale record; KiStSatz forwards that record's rate and
''' yields 0, not Nothing, when no record is attached.
''' </summary>
Public Class clSteuerlicheBeteiligung
    Public BeteiligungProzentAnteile As Decimal?
    Public BeteiligungSumme As Decimal?
    Public Freibetrag As Decimal?
    Public Steuermerkmale As clSteuermerkmale
    Public IstHauptSteuerpflichtiger As Boolean = False

    Public ReadOnly Property KiStSatz As Decimal?
        Get
            If Steuermerkmale IsNot Nothing Then
                Return Steuermerkmale.KiStSatz
            End If
            Return 0D
        End Get
    End Property
End Class
