Namespace fmCustomization
''' <summary>
''' Namen zu Referenzfeldern: das Feld mit dem Anzeigewert einer Referenz trägt den Namen des Felds mit REFERENCE_SUFFIX.
''' </summary>
Public Module mdDataReference
    Public Const REFERENCE_SUFFIX As String = "_Ref"
End Module
End Namespace
