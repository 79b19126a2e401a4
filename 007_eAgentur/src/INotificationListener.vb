''' <summary>
''' Receives an event name, a sub-event and an argument array.
''' </summary>
Public Interface INotificationListener
    Sub Notify(ByVal strEvent As String, ByVal strSubEvent As String, ByVal arrArgument() As Object)
End Interface
