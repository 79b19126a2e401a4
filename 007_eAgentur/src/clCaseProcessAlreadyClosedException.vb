''' <summary>
''' Exception type that carries only a message, which is passed unchanged to the base Exception.
''' </summary>
Public Class clCaseProcessAlreadyClosedException : Inherits Exception

  Public Sub New(strMessage As String)
    MyBase.New(strMessage)
  End Sub

End Class
