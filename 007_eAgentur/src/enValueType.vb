''' <summary>
''' Art eines Vergleichswerts in clSQLStringBuilder-Bedingungen: enValue ist ein fester Wert.
''' </summary>
Public Enum enValueType
    enValue = 0
End Enum
