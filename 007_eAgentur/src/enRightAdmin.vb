''' <summary>
''' Wert des Rechts RightAdmin (Feld 99801): enCanDoAnything gibt dem Benutzer alle Rechte.
''' </summary>
Public Enum enRightAdmin
    enCanDoAnything = clRightsManagement.enRightsState.enAllow
End Enum
