''' <summary>
''' Overrides Promotion with an empty body, so the base implementation never runs.
''' </summary>
Public Class MusterPromotionCalculation
    Inherits BasePromotionCalculation


    Public Overrides Sub Promotion()

    End Sub

End Class
