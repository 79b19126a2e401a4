Imports System.Collections.Concurrent

Public Class clDataChangeEvent_CheckAccountingMandator
	Inherits clDataChangeEventMgr.clMessage

	Public Overrides Function Run(ByVal DataBlock As clDataBlock, ByVal lType As clDataChangeEventMgr.enChangeEventMessageType, ByVal oSQL As clSQLQuery, ByVal oDiffRow As clRowData, ByVal oRowNew As clRowData, ByVal oRowOld As clRowData, ByVal strUser As String) As Object
		' When bit 512 of lType is set, nothing is done.
		If (lType And 512) = 0 Then
			If mdTools.IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew) Then
				Dim riMandator = New clRowIdentifier(oRowNew.Key, xtbl.MN.Table)
				' The MN record uses the same key as the mandator, keeping the two in step.
				If DataBlock.GetDataEngine.CheckUniqueID(riMandator) Then
					'Mandator record does not exist for the currently added mandator ID.
					'In order to ensure that the user can create AccountingItems immediately, create a mandator entry with all default settings:
					Dim rowMandator = New clRowData(riMandator)
					rowMandator.Status = clRowData.enRowStatus.enPreparedForAdding
					rowMandator.Save(DataBlock, Nothing, Nothing)
				End If
			ElseIf mdTools.IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Delete) Then
				' The MN record is removed while the mandator is being deleted, and only if it
				' exists.
				If DataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(oRowOld.Key, xtbl.MN.Table)) Then
					Dim rowMandator As clRowData = DataBlock.QueryRow(New clRowIdentifier(oRowOld.Key, xtbl.MN.Table), False)
					DataBlock.GetDataEngine.DeleteRecord(DataBlock, rowMandator, Nothing, Nothing, Nothing)
				End If
			End If
			Return Nothing
		Else
			Return Nothing
		End If

	End Function

End Class
