''' <summary>
''' Produktklassen der Anlageerfahrung: der Wert ist die Bitnummer im Bitfeld 15801
''' (AE_Produktklassen).
''' </summary>
Public Enum enOpenDataInvestmentType
    enProductClass00 = 0
    enProductClass01 = 1
    enProductClass02 = 2
    enProductClass03 = 3
    enProductClass04 = 4
    enProductClass05 = 5
    enProductClass06 = 6
    enProductClass07 = 7
    enProductClass08 = 8
    enProductClass09 = 9
    enProductClass10 = 10
    enProductClass11 = 11
    enProductClass12 = 12
    enProductClass13 = 13
    enProductClass14 = 14
    enProductClass15 = 15
    enProductClass16 = 16
    enProductClass17 = 17
End Enum
