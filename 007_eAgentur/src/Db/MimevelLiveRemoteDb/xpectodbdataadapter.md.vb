' Adds no behavior beyond the base DbDataAdapter it inherits.
Imports System.Data.Common

Namespace Db.MimevelLiveRemoteDb
    Class MimevelLiveRemoteDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
            MyBase.New()
        End Sub

    End Class
End Namespace
