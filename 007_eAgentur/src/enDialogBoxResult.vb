''' <summary>
''' Rückgabewerte für ShowInfo-Auswahlmöglichkeiten der Form "Text|Wert" (Werte ab 1000, siehe _TextWithValue).
''' </summary>
Public Enum enDialogBoxResult
    enOK = mdTools.enButtons.Button1
    enCancel = mdTools.enButtons.Button2
End Enum
