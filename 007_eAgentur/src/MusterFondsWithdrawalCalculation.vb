''' <summary>
''' Overrides FondsWithdrawalCalculation with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterFondsWithdrawalCalculation
    Inherits BaseFondsWithdrawalCalculation

    Public Overrides Sub FondsWithdrawalCalculation()

    End Sub

End Class
