''' <summary>
''' Verknüpfungsart einer Filterbedingung (drittes Element einer GetDom-Bedingung).
''' </summary>
Public Enum xtblMaskType
    DISJUNCTIVE = 0
End Enum
