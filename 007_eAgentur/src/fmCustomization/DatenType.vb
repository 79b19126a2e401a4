Namespace fmCustomization
''' <summary>
''' Datentyp eines benutzerdefinierten Felds (ZZ), nach mdFieldmap.enFieldType.
''' </summary>
Public Enum DatenType
    Text = mdFieldmap.enFieldType.enString
End Enum
End Namespace
