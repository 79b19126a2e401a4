''' <summary>
''' Row object for table "8B" holding a date with two optional prices, mapped through FieldID
''' attributes.
''' </summary>
Public Class clSharePrice
    Inherits clRowObjectsBase

    Sub New()
    End Sub


    Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' The table is given by this override rather than by a TableID attribute.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "8B"
        End Get
    End Property

    <FieldID("8B800")>
    Public Property [Date] As DateTime

    <FieldID("8B801")>
    Public Property Price As Decimal?

    <FieldID("8B802")>
    Public Property Price2 As Decimal?

End Class
