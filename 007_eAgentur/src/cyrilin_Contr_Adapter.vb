''' <summary>
''' Wrapper fuer cyrilin.Contr
''' </summary>
Partial Friend Class cyrilin_Contr_Adapter
    Implements IA2AController, IDisposable


    ''' <summary>
    ''' The single wrapped controller instance, created together with the adapter. Every member
    ''' below forwards to this one object, so the adapter keeps no state of its own beyond it.
    ''' </summary>
    Private a2a As New cyrilin.Contr

    Public Sub New()
    End Sub

    Public Property TestMode() As Boolean Implements IA2AController.TestMode
        Get
            ' Every forwarding member follows the same pattern: any exception from the wrapped
            ' controller is rethrown as clA2AException. The label names the failing member, and
            ' the original exception stays attached as InnerException, so callers need to catch
            ' only one exception type.
            Try
                Return a2a.TestMode
            Catch ex As Exception
                Throw New clA2AException("TestMode.Get", ex)
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                a2a.TestMode = False
            Catch ex As Exception
                Throw New clA2AException("TestMode.Set", ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' nfy
    ''' </summary>
    Public Event Nfy(ByVal key As String, ByVal notify_params As Object) Implements IA2AController.Nfy

    Public Event Nfy_Edit_Tmpl_MnuID(ByVal mnuID As Integer) Implements IA2AController.Nfy_Edit_Tmpl_MnuID


    ''' <summary>
    ''' The parameters go through untyped and unchecked. Any type check on a_params happens only
    ''' inside the wrapped controller.
    ''' </summary>
    Public Sub Process(ByVal a_params As Object) Implements IA2AController.Process
        Try
            a2a.Process(a_params)
        Catch ex As Exception
            Throw New clA2AException("Process", ex)
        End Try
    End Sub


    ''' <summary>
    ''' The Boolean comes straight from the wrapped controller. Because the merge result, release
    ''' and cancel are also just forwarded, any call order the controller expects between them
    ''' applies unchanged to users of this adapter.
    ''' </summary>
    Public Function Sync_Merge_Call(ByVal a_tmpl As String, ByVal a_ctrl_params As String, ByVal a_params As Object) As Boolean Implements IA2AController.Sync_Merge_Call
        Try
            Return a2a.Sync_Merge_Call(a_tmpl, a_ctrl_params, a_params)
        Catch ex As Exception
            Throw New clA2AException("Sync_Merge_Call", ex)
        End Try
    End Function

    Public ReadOnly Property Sync_Merge_Result() As Object Implements IA2AController.Sync_Merge_Result
        Get
            Try
                Return a2a.Sync_Merge_Result
            Catch ex As Exception
                Throw New clA2AException("Sync_Merge_Result", ex)
            End Try
        End Get
    End Property

    Public Sub Sync_Release() Implements IA2AController.Sync_Release
        Try
            a2a.Sync_Release()
        Catch ex As Exception
            Throw New clA2AException("Sync_Release", ex)
        End Try
    End Sub

    Public Sub Sync_Cancel() Implements IA2AController.Sync_Cancel
        Try
            a2a.Sync_Cancel()
        Catch ex As Exception
            Throw New clA2AException("Sync_Cancel", ex)
        End Try
    End Sub

    Public Sub Sync_Edit_Tmpl() Implements IA2AController.Sync_Edit_Tmpl
        Try
            a2a.Sync_Edit_Tmpl()
        Catch ex As Exception
            Throw New clA2AException("Sync_Edit_Tmpl", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Editor-Vorlage in A2A vorbereiten. Params muss vom Typ Ctrl_Message_t 
    ''' sein. Bei Errors wird clA2AException geworfen.
    ''' </summary>
    Public Function Sync_Edit_Tmpl_Init(ByVal a_tmpl As String, ByVal a_params As Object) As Boolean Implements IA2AController.Sync_Edit_Tmpl_Init
        Try
            ' The wrapped call's own outcome is not used. The adapter returns True whenever no
            ' exception occurs, so a failure surfaces only as clA2AException and never as False.
            a2a.Sync_Edit_Tmpl_Init(a_tmpl, a_params)
            Return True
        Catch ex As Exception
            ' Unlike most labels in this class, this one carries the "a2a." prefix, so error texts
            ' differ slightly between members.
            Throw New clA2AException("a2a.Sync_Edit_Tmpl_Init", ex)
        End Try
    End Function


    ''' <summary>
    ''' Ermittelt das aktuell benoetigte Template. a_kind muss jeweils A2A_KIND_TMPL_ODT
    ''' oder A2A_KIND_TMPL_HTML eingesetzt werden, je nach Template-Modus. 
    ''' Bei Errors wird clA2AException geworfen.
    ''' </summary>
    Public Function Sync_Query_Tmpl(ByVal a_kind As String, ByRef ret_tmpl As String, ByRef a_ctrl_params As String) As Boolean Implements IA2AController.Sync_Query_Tmpl
        Try
            ' ret_tmpl and a_ctrl_params are ByRef on both sides, so values the wrapped controller
            ' assigns reach the caller directly.
            Return a2a.Sync_Query_Tmpl(a_kind, ret_tmpl, a_ctrl_params)
        Catch ex As Exception
            Throw New clA2AException("Sync_Query_Tmpl", ex)
        End Try
    End Function

    Public Function Sync_Edit_Tmpl_Do(ByVal a_ID As Integer, ByRef a_ctrl_params As String) As Boolean Implements IA2AController.Sync_Edit_Tmpl_Do
        Try
            ' a_ctrl_params is ByRef, so whatever the wrapped controller writes into it is handed
            ' back to the caller.
            Return a2a.Sync_Edit_Tmpl_Do(a_ID, a_ctrl_params)
        Catch ex As Exception
            Throw New clA2AException("Sync_Edit_Tmpl_Do", ex)
        End Try
    End Function

    Public Function Sync_Edit_Tmpl_Menu(ByVal a_hWnd As Integer, Optional ByVal a_xPos As Integer = 0, Optional ByVal a_yPos As Integer = 0) As Boolean Implements IA2AController.Sync_Edit_Tmpl_Menu
        Try
            ' The call goes through the cyrilin.IContr interface, so the interface's
            ' implementation is the one invoked. If the cast fails, that exception is wrapped like
            ' any other. Without explicit positions, both coordinates are 0.
            Return CType(a2a, cyrilin.IContr).Sync_Edit_Tmpl_Menu(a_hWnd, a_xPos, a_yPos)
        Catch ex As Exception
            Throw New clA2AException("Sync_Edit_Tmpl_Menu", ex)
        End Try
    End Function

    Public Class clA2AException
        Inherits Exception

        Public Sub New(ByVal method As String, ByVal ex As Exception)
            ' The message embeds ex.ToString, which includes the exception type, its message and
            ' its stack trace. For example, method "Process" yields text starting "Fehler in A2A
            ' in Methode Process: " followed by that whole dump, so messages can be long.
            MyBase.New("Fehler in A2A in Methode " & method & ": " & ex.ToString, ex)
        End Sub
    End Class

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector that no finalizer run is needed for this object once Dispose
        ' has been called.
        GC.SuppressFinalize(Me)
    End Sub


    Private Sub a2a_Nfy(ByVal key As String, ByVal notify_params As Object)
        Try

            ' Exceptions thrown by subscribers of Nfy are logged here instead of being rethrown,
            ' so a faulty handler does not propagate an error to whoever invoked this method.
            RaiseEvent Nfy(key, notify_params)
        Catch ex As Exception
            mdLogger.LogException("a2a: a2a_Nfy RaiseEvent Nfy handler", ex)
        End Try


    End Sub

    Private Sub a2a_Nfy_Edit_Tmpl_MnuID(ByVal mnuID As Integer)
        Try

            ' Same handling as in a2a_Nfy: a failing subscriber of Nfy_Edit_Tmpl_MnuID is logged
            ' and the exception goes no further.
            RaiseEvent Nfy_Edit_Tmpl_MnuID(mnuID)
        Catch ex As Exception
            mdLogger.LogException("a2a: a2a_Nfy a2a_Nfy_Edit_Tmpl_MnuID Nfy_Edit_Tmpl_MnuID handler", ex)
        End Try
    End Sub
#End Region

    Public Sub EdPan_Init(ByVal a_hWnd As Integer) Implements IA2AController.EdPan_Init
        Try
            ' The window handle is passed as Integer exactly as the caller supplied it. The
            ' adapter does no validation of the handle.
            a2a.EdPan_Init(a_hWnd)
        Catch ex As Exception
            Throw New clA2AException("a2a.EdPan_Init(a_hWnd)", ex)
        End Try
    End Sub

    Public Function EdPan_Close() As Boolean Implements IA2AController.EdPan_Close
        Try
            a2a.EdPan_Close()
            ' As in Sync_Edit_Tmpl_Init, True only means no exception occurred. A failed close
            ' throws clA2AException and never returns False.
            Return True
        Catch ex As Exception
            Throw New clA2AException("EdPan_Close", ex)
        End Try
    End Function

    Public Sub EdPan_SizeChanged() Implements IA2AController.EdPan_SizeChanged
        Try

            ' Forwarded without arguments, so the wrapped controller is responsible for
            ' determining the new size itself.
            a2a.EdPan_SizeChanged()
        Catch ex As Exception
            Throw New clA2AException("EdPan_SizeChanged", ex)
        End Try
    End Sub
End Class
