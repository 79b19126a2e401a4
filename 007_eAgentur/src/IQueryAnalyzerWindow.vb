''' <summary>
''' Reads and writes a window's definition as an XElement.
''' </summary>
Friend Interface IQueryAnalyzerWindow
    Function GetDefinition() As XElement
    Sub SetDefinition(def As XElement)

End Interface
