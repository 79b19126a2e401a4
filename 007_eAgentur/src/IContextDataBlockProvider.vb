''' <summary>
''' Exposes the clDataBlock an object works with to its consumers.
''' </summary>
Public Interface IContextDataBlockProvider
    ReadOnly Property DataBlock As clDataBlock
End Interface
