''' <summary>
''' Lets a caller turn diacritic-tolerant searching on or off.
''' </summary>
Public Interface IConditionSettings
    Sub SetDiacriticTolerantSearching(ByVal bDiacriticTolerantSearching As Boolean)
End Interface
