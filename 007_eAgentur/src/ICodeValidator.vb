''' <summary>
''' Checks a code string in the context of the given data block.
''' </summary>
Public Interface ICodeValidator
    Sub ValidateCode(ByVal oDataBlock As clDataBlock, ByVal strCode As String)
End Interface
