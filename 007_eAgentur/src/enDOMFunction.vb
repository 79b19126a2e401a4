''' <summary>
''' Domain functions of GetDom. Sum to Max and Count index the function names in
''' clDataEngine.GetSqlFromDom, so their values follow that list. DOMNegate is a flag above all
''' others that is ORed onto a function.
''' </summary>
Public Enum enDOMFunction
    DOMSum = 0
    DOMMin = 1
    DOMMax = 2
    DOMFirst = 3
    DOMCount = 4
    DOMLast = 5
    DOMAll = 6
    DOMCsv = 7
    DOMCountDistinct = 8
    DOMNegate = &H100
End Enum
