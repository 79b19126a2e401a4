''' <summary>
''' Adressverwendung eines Druckauftrags (Werte der Liste FI190). 0 ist der Postausgang an die Originaladresse,
''' den clPrintJob setzt, wenn der Brief mit Vorbrief an die Originaladresse geht.
''' </summary>
Public Enum enAddressUsage
    Original = 0
End Enum
