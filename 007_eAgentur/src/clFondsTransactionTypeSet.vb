''' <summary>
''' The account types (table 61) of one fund owner, as the batch booking export maps account
''' numbers to them.
''' </summary>
Public Class clFondsTransactionTypeSet

    Public ReadOnly Transactiontypes As List(Of clFondsTransactionType)

    Public Sub New(oDataBlock As clDataBlock, strOwner As String)
        Dim oSQL As New clSQLQueryNew(xtbl.BT.Table)
        oSQL.Where.AddSimplePart("61999", strOwner)
        Transactiontypes = oSQL.GetRows(Of clFondsTransactionType)(oDataBlock, Function(db, rd) New clFondsTransactionType(db, rd))
    End Sub

    Public ReadOnly Property TransactionTypeCount As Integer
        Get
            Return Transactiontypes.Count
        End Get
    End Property

End Class
