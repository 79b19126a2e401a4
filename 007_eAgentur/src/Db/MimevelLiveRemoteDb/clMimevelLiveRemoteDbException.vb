' A DbException carrying only a message, which EndExecuteReader rethrows from faulted tasks.
Imports System.Data.Common

Namespace Db.MimevelLiveRemoteDb
    Class clMimevelLiveRemoteDbException
        Inherits DbException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
