''' <summary>
''' Rückgabewerte der Optionen eines ShowInfo-Dialogs (_Option), mit den Werten von DialogResult.
''' </summary>
Public Enum enmDialogResults
    Cancel = DialogResult.Cancel
    Yes = DialogResult.Yes
End Enum
