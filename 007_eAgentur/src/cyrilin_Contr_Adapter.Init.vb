Partial Friend Class cyrilin_Contr_Adapter

    ''' <summary>
    ''' Connects the controller's notifications to this adapter's events, then opens the controller
    ''' for the project, customer and database.
    ''' </summary>
    Public Sub Init(ByVal a_Pj As String, ByVal a_KdID As String, ByVal a_DbServer As String, Optional ByVal a_DbName As String = "", Optional ByVal a_hWnd As Integer = 0) Implements IA2AController.Init
        Try
            AddHandler a2a.Nfy, AddressOf a2a_Nfy
            AddHandler a2a.Nfy_Edit_Tmpl_MnuID, AddressOf a2a_Nfy_Edit_Tmpl_MnuID
            a2a.Init(a_Pj, a_KdID, a_DbServer, a_DbName, a_hWnd)
        Catch ex As Exception
            Throw New clA2AException("Init", ex)
        End Try
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            RemoveHandler a2a.Nfy, AddressOf a2a_Nfy
            RemoveHandler a2a.Nfy_Edit_Tmpl_MnuID, AddressOf a2a_Nfy_Edit_Tmpl_MnuID
            a2a = Nothing
        End If
        disposedValue = True
    End Sub
End Class
