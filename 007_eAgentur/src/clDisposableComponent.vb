''' <summary>
''' Component that disposes the object it holds together with its container, e.g. a data block
''' made for one form, added to the form's components, lives as long as the form.
''' </summary>
Public Class clDisposableComponent
    Inherits System.ComponentModel.Component

    Private moObject As IDisposable

    Public Sub New(oObject As IDisposable)
        moObject = oObject
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            moObject?.Dispose()
            moObject = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
