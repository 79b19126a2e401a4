''' <summary>
''' Antworten des Upload-Fehlerdialogs. Die Werte sind die Rückgabewerte von ShowInfo für die
''' Auswahl an Position 1, 2 und 3 (1000, 2000, 3000); 1500 liefert der Dialog nach Ablauf der Zeit.
''' </summary>
Public Enum enTaskAnswers As Integer
    RetryQuestion = 1000
    VerifyQuestion = 1500
    DontSendQuestion = 2000
    CancelQuestion = 3000
End Enum
