''' <summary>
''' Row object bound to table "6B", mapping an integer ID, a name and a read-only flag to their
''' field IDs; its constructors pass an optional data block and row on to clRowObjectsBase.
''' </summary>
Public Class clFondsTransactionTypeGroup
    Inherits clRowObjectsBase

    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "6B"
        End Get
    End Property

    Sub New()
    End Sub
    Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub
    Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("6B000")>
    Public Property ID As Integer
    <FieldID("6B800")>
    Public Property Name As String
    <FieldID("6B906")>
    Public Property [ReadOnly] As Boolean

End Class
