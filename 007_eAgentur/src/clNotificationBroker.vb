''' <summary>
''' Verteilt Benachrichtigungen innerhalb des Programms: Listener (INotificationListener oder eine
''' Aktion) melden sich für ein Ereignis an und bekommen jede Notify-Meldung dieses Ereignisses mit
''' Unterereignis und Argumenten.
''' </summary>
Public NotInheritable Class clNotificationBroker

    Private Shared ReadOnly moListeners As New Dictionary(Of String, List(Of Object))

    Private Sub New()
    End Sub

    Public Shared Sub Register(strEvent As String, oListener As INotificationListener)
        Add(strEvent, oListener)
    End Sub

    ''' <summary>Die Aktion bekommt bei jeder Meldung des Ereignisses Ereignis, Unterereignis und Argumente.</summary>
    Public Shared Sub Register(strEvent As String, oAction As Action(Of String, String, Object()))
        Add(strEvent, oAction)
    End Sub

    Private Shared Sub Add(strEvent As String, oListener As Object)
        SyncLock moListeners
            If Not moListeners.ContainsKey(strEvent) Then moListeners.Add(strEvent, New List(Of Object))
            If Not moListeners(strEvent).Contains(oListener) Then moListeners(strEvent).Add(oListener)
        End SyncLock
    End Sub

    Public Shared Sub Unregister(strEvent As String, oListener As Object)
        SyncLock moListeners
            If moListeners.ContainsKey(strEvent) Then moListeners(strEvent).Remove(oListener)
        End SyncLock
    End Sub

    ''' <summary>Meldet das Ereignis an alle angemeldeten Listener; der Fehler eines Listeners hält die anderen nicht auf.</summary>
    Public Shared Sub Notify(strEvent As String, strSubEvent As String, ParamArray arrArgument() As Object)
        Dim arrListeners As Object()
        SyncLock moListeners
            If Not moListeners.ContainsKey(strEvent) Then Return
            arrListeners = moListeners(strEvent).ToArray()
        End SyncLock
        For Each oListener In arrListeners
            Try
                If TypeOf oListener Is INotificationListener Then
                    DirectCast(oListener, INotificationListener).Notify(strEvent, strSubEvent, arrArgument)
                Else
                    DirectCast(oListener, Action(Of String, String, Object())).Invoke(strEvent, strSubEvent, arrArgument)
                End If
            Catch ex As Exception
                LogException("clNotificationBroker.Notify " & strEvent, ex)
            End Try
        Next
    End Sub

End Class
