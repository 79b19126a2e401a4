Partial Public Class clExecLayer

    ''' <summary>
    ''' Eine Transaktion von BeginTrans oder TryBeginTrans. IsOwner ist False, wenn sie an einer
    ''' schon laufenden Transaktion nur teilnimmt.
    ''' </summary>
    Public Class clSqlTransaction
        Public ReadOnly ExecLayer As clExecLayer
        Public ReadOnly IsOwner As Boolean
        ' Set by CommitTrans: a later RollbackTrans of the same part (as in a Finally) does nothing.
        Friend Committed As Boolean

        Friend Sub New(ByVal oExecLayer As clExecLayer, ByVal bIsOwner As Boolean)
            ExecLayer = oExecLayer
            IsOwner = bIsOwner
        End Sub
    End Class

End Class
