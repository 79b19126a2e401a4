Imports mimevel
Imports mimevel.interfaces
Imports mimevel.interfaces.util
Imports mimevel.crypto
Imports mimevel.common.csharp
Imports mimevel.einvoice
Imports System.Runtime.InteropServices
Imports eAgentur.frmIndeterminatedProgress

Public Class UIBusyWaitHelper
    Implements IDisposable

    Private token As ProgressAutoHideToken

    Private Property previousCursor As Cursor
    Private Property parentForm As Form

    Public Sub New(parent As Form)
        Me.parentForm = parent
        ' The cursor is read before ShowProgress runs, so Dispose restores the cursor the form had
        ' before the busy state.
        previousCursor = parent.Cursor
        token = ShowProgress(parent)
    End Sub

    Public Shared Function Start(parent As Form) As UIBusyWaitHelper
        Return New UIBusyWaitHelper(parent)
    End Function

    ''' <summary>
    ''' Accepts Nothing, so cleanup code can call it even when Start never returned a helper.
    ''' </summary>
    Public Shared Sub Close(helper As UIBusyWaitHelper)
        If helper IsNot Nothing Then
            helper.Dispose()
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second Dispose finds disposedValue set and does nothing, so the cursor is restored and
        ' the token disposed only once.
        If Not Me.disposedValue Then
            If disposing Then
                parentForm.Cursor = previousCursor
                token.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
