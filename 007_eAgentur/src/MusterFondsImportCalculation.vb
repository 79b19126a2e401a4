''' <summary>
''' Overrides both FondsImportCalculation and FondsImportCalculation2 with empty bodies, so neither
''' base implementation runs.
''' </summary>
Public Class MusterFondsImportCalculation
    Inherits BaseFondsImportCalculation

    'Vorberechnung: Ausschüttungen / Rückzahlungen etc.
    Public Overrides Sub FondsImportCalculation()
    End Sub

    Public Overrides Sub FondsImportCalculation2()
    End Sub

End Class
