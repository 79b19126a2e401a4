' Handles a data-change message by regenerating the user-defined fields of the address templates
' for the changed data block. This happens only for certain synchronizing event types. Any
' exception is shown to the user instead of being raised, and Run always returns Nothing.
Option Strict On
Option Explicit On

Public Class clDataChangeEvent_AddressmusterRegenerate
	Inherits clDataChangeEventMgr.clMessage

	Private vb as clVBA
	Public Sub New()

	End Sub
	Public Sub New(vb as clVBA)
		Me.vb = vb
	End Sub
  Public Overrides Function Run(ByVal DataBlock As clDataBlock, ByVal lType As clDataChangeEventMgr.enChangeEventMessageType, ByVal oSQL As clSQLQuery, ByVal oDiffRow As clRowData, ByVal oRowNew As clRowData, ByVal oRowOld As clRowData, ByVal strUser As String) As Object
    Try
      ' The test passes only when lType shares some, but not all, of the bits in Synchronizing.
      If (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) <> 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) <> clDataChangeEventMgr.enChangeEventMessageType.Synchronizing Then
        clAddressTemplates.UpdateUDF(DataBlock, Nothing)
      End If
    Catch ex As Exception
      ShowError(ex, _T("AddressmusterRegenerate"), True)
    End Try
    Return Nothing
  End Function
End Class
