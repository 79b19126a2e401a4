''' <summary>
''' Overrides ProvCostCalculation with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterProvCostCalculation
    Inherits BaseProvCostCalculation

    Public Overrides Sub ProvCostCalculation()

    End Sub

End Class
