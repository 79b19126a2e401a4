Namespace fmCustomization
''' <summary>
''' Art einer Tabelle in der Tabellenbeschreibung ZB (Feld ZB010): Fremd ist eine benutzerdefinierte Tabelle.
''' </summary>
Public Enum Tabelle
    Fremd = 0
End Enum
End Namespace
