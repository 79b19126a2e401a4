''' <summary>
''' Exception that carries only a message about a control failing validation.
''' </summary>
Public Class ControlValidationException
    Inherits Exception

    Public Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub


End Class
