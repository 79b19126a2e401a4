''' <summary>
''' Adds no behaviour of its own: each constructor passes its arguments unchanged to the matching
''' clFondsTransaction_new constructor.
''' </summary>
Public Class clAccountingTransaction
    Inherits clFondsTransaction_new

    Public Sub New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.new(oDataBlock, oRow)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.new(oDataBlock, oRI)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.new(oDataBlock)
    End Sub

End Class
