''' <summary>
''' Overrides FondsSollCalculation with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterFondsSollCalculation
    Inherits BaseFondsSollCalculation

    Public Overrides Sub FondsSollCalculation()
    End Sub

End Class
