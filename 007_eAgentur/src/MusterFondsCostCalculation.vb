''' <summary>
''' Overrides FondsCostCalculation with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterFondsCostCalculation
    Inherits BaseFondsCostCalculation

    Public Overrides Sub FondsCostCalculation()

    End Sub

End Class
