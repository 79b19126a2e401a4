''' <summary>
''' Exception that passes only the given message to the base Exception.
''' </summary>
Public Class clSqlDesignerRightsException
    Inherits Exception
    Public Sub New(strErrorMessage As String)
        MyBase.New(strErrorMessage)

    End Sub
End Class
