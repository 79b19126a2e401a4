''' <summary>
''' Overrides FondsShareCalculation with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterFondsShareCalculation
    Inherits BaseFondsShareCalculation

    Public Overrides Sub FondsShareCalculation()
    End Sub

End Class
