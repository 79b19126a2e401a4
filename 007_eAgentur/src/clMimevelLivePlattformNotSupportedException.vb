' Exception for members the MimevelLivePlattform does not support; the parameterless constructor
' names the calling method in its message and logs itself.
Imports System.Reflection

Public Class clMimevelLivePlattformNotSupportedException
    Inherits System.Exception

    Sub New()
        MyBase.New(getBaseExceptionText)

        mdLogger.LogException("clMimevelLivePlattformNotSupportedException", Me)
        Exit Sub
    End Sub


    Sub New(strErrorMessage As String)
        MyBase.New(strErrorMessage)
    End Sub

    Private Shared Function getBaseExceptionText() As String
        Dim objCaller As MethodBase

        ' Frame 0 is this function and frame 1 the constructor, so frame 2 is the method raising
        ' the exception.
        objCaller = (New StackTrace).GetFrame(2).GetMethod

        Return _TF("Die Methode {0} der Klasse {1} wird von der MimevelLivePlattform nicht unterstützt", objCaller.Name, objCaller.DeclaringType.FullName)
    End Function
End Class
