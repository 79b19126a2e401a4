' Gives one thread at a time exclusive use of the wrapped object: ReceiveLock enters its monitor
' and returns a handle whose Dispose exits it, so a Using block pairs both.
Imports System.Threading

Partial Public Class clExecLayer

    ''' <summary>
    ''' Ein Objekt, das nur ein Thread zur Zeit benutzt: Using oRes.ReceiveLock ... End Using.
    ''' </summary>
    Public Class clLockedResource
        Public ReadOnly Resource As Object

        Public Sub New(ByVal oResource As Object)
            Resource = oResource
        End Sub

        Public Function ReceiveLock() As IDisposable
            ' Blocks until no other thread holds the monitor; the same thread may enter again but
            ' needs one Dispose per entry.
            Monitor.Enter(Resource)
            Return New clRelease(Resource)
        End Function

        Private Class clRelease
            Implements IDisposable
            Private moResource As Object

            Public Sub New(ByVal oResource As Object)
                moResource = oResource
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Must run on the thread that called ReceiveLock, or Monitor.Exit throws.
                If moResource IsNot Nothing Then Monitor.Exit(moResource)
                ' Clearing the reference makes a repeated Dispose do nothing, so each handle exits
                ' the monitor at most once.
                moResource = Nothing
            End Sub
        End Class
    End Class

End Class
