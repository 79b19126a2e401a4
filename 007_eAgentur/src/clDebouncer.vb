''' <summary>
''' Debounces repeated calls so the action runs once, only after the interval has passed with no
''' further Start; each Start restarts the timer and Stop cancels a pending run. The action defaults
''' to raising the Action event. The timer is created lazily on the first Start. Start, Stop and
''' Tick lock on the instance, and Tick stops the timer before invoking, so each burst of Start
''' calls yields a single run.
''' </summary>
Public Class clDebouncer

    ''' <summary>
    ''' Multiple events, invokes 
    ''' </summary>
    Dim mAction As Action
    Dim mMilliseconds As Integer
    Dim WithEvents mTimer As Timer

    Event Action()

    Sub New(Optional ByVal nMilliseconds As Integer = 500, Optional ByVal fAction As Action = Nothing)
        mAction = fAction
        If mAction Is Nothing Then mAction = Sub() RaiseEvent Action()
        mMilliseconds = nMilliseconds
    End Sub

    Sub Start()
        SyncLock Me
            If mTimer Is Nothing Then
                mTimer = New Timer
                mTimer.Interval = mMilliseconds
            End If
            mTimer.Stop()
            mTimer.Start()
        End SyncLock
    End Sub

    Sub [Stop]()
        SyncLock Me
            If mTimer IsNot Nothing Then mTimer.Stop()
        End SyncLock
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mTimer.Tick
        SyncLock Me
            mTimer.Stop()
            mAction.Invoke()
        End SyncLock
    End Sub

End Class
