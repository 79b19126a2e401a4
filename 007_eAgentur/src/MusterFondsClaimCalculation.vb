''' <summary>
''' Overrides FondsClaimCalculation with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterFondsClaimCalculation
    Inherits BaseFondsClaimCalculation

    Public Overrides Sub FondsClaimCalculation()

    End Sub


End Class
