''' <summary>
''' Antwort von ShowInfo mit den Auswahlmöglichkeiten in der Reihenfolge Ja, Nein, Abbrechen
''' (ohne eigene Rückgabewerte liefert ShowInfo 1000, 2000, 3000 nach der Position).
''' </summary>
Public Enum enMessageBoxResult
    enYES = mdTools.enButtons.Button1
    enNO = mdTools.enButtons.Button2
    enCancel = mdTools.enButtons.Button3
End Enum
