''' <summary>Answer values of ShowInfo's options (_Option); the same numbers as DialogResult.</summary>
Public Enum enDialogResult
    None = 0
    OK = 1
    Cancel = 2
    Abort = 3
    Retry = 4
    Ignore = 5
    Yes = 6
    No = 7
End Enum
