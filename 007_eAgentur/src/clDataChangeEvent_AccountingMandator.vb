' Copies fields from changed rows into matching product (PR) and distributor (AF) rows on one
' shared background thread. Run reacts only to After|Update and After|AddNew messages and queues
' one product update and one distributor update for each such row. A static worker thread takes
' these actions off a BlockingCollection one at a time. It runs them against WorkerDataBlock, a
' clone of the default session DataBlock. Each update saves under a fresh transaction info that
' lists both rows, and Run skips a row already listed for the same message type, which stops saves
' from re-entering this handler.
Imports System.Threading
Imports System.Collections.Concurrent

Public Class clDataChangeEvent_AccountingMandator
	Inherits clDataChangeEventMgr.clMessage

	Friend Const NOTIFICATION_THREAD_NAME As String = "clDataChangeEvent_AccountingMandator.Worker"
	''' <summary>
	''' BlockingCollection uses a ConcurrentQueue by default, so actions run in the order they were
	''' added. Take blocks the worker while the queue is empty.
	''' </summary>
	Shared MandatorStack As New BlockingCollection(Of Action)
	Private Shared WithEvents WorkerThread As New Threading.Thread(AddressOf MandatorWorker) With {.Name = NOTIFICATION_THREAD_NAME, .IsBackground = True}
	Shared WorkerDataBlock As clDataBlock = Nothing
	''' <summary>
	''' Once this is False, CheckOrInitMandatorWorker no longer starts the worker.
	''' </summary>
	Friend Shared WorkerThreadRun As Boolean = True

	''' <summary>
	''' This runs once, before first use. If no default session DataBlock exists yet, the thread is
	''' never started and queued actions stay in the queue.
	''' </summary>
	Shared Sub New()
		CheckOrInitMandatorWorker()
	End Sub

	Public Overrides Function Run(ByVal DataBlock As clDataBlock, ByVal lType As clDataChangeEventMgr.enChangeEventMessageType, ByVal oSQL As clSQLQuery, ByVal oDiffRow As clRowData, ByVal oRowNew As clRowData, ByVal oRowOld As clRowData, ByVal strUser As String) As Object
		Dim oTrans As clDataEngine.clSimpleTransactionInfo = Nothing
		Dim oSTI As clDataEngine.clSimpleTransactionInfo = TryCast(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo)
		' A temporary transaction info is created only when none exists. A non-simple one leaves
		' oSTI Nothing, which disables the recursion guard.
		If oSTI Is Nothing AndAlso DataBlock.CurrentTransactionInfo Is Nothing Then
			oTrans = New clDataEngine.clSimpleTransactionInfo
			oSTI = oTrans
			DataBlock.CurrentTransactionInfo = oTrans
		End If

		Dim ri = mdTools.Coalesce(oDiffRow, oRowNew, oRowOld).Identifier
		If oSTI IsNot Nothing AndAlso ri IsNot Nothing Then
			If oSTI.ContainsChangedRow(lType, ri) Then
				' Row is already in scope. Return Nothing to avoid recursion
				Return Nothing
			End If

			oSTI.AddChangedRow(lType, ri)
		End If

		Select Case lType
			' Only these exact flag combinations match, so any other message type queues nothing.
			Case clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update
				UpdateProductOrDistributor(oDiffRow, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update)
			Case clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew
				' For AddNew the new row is queued, since there is no diff row to use.
				UpdateProductOrDistributor(oRowNew, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update)
		End Select

		' The temporary info is cleared only if it is still the current one.
		If oTrans IsNot Nothing AndAlso oTrans Is DataBlock.CurrentTransactionInfo Then
			' Remove the temporary transaction info
			DataBlock.CurrentTransactionInfo = Nothing
		End If

		Return Nothing
	End Function

	Private Shared Sub CheckOrInitMandatorWorker()
		If WorkerDataBlock Is Nothing AndAlso WorkerThreadRun Then
			If DefaultSessionInfo?.DataBlock IsNot Nothing Then
				' The cloned rows give the worker its own DataBlock, separate from the session's.
				WorkerDataBlock = DefaultSessionInfo.DataBlock.Clone("clDataChangeEvent_AccountingMandator", clDataBlock.enCloneFlags.CloneRows, True)
				If WorkerThread.ThreadState = Threading.ThreadState.Unstarted Then
					WorkerThread.Start()
				End If
			End If
		End If
	End Sub

	Sub MandatorStackPush(ByVal oAction As Action)
		MandatorStack.Add(oAction)
	End Sub

	''' <summary>
	''' A failing action is logged and the loop goes on. An interrupt during a blocked Take ends the
	''' thread.
	''' </summary>
	Private Shared Sub MandatorWorker()
		While WorkerThreadRun
			Try
				Dim oAct As Action = MandatorStack.Take()
				oAct.Invoke()
			Catch ti As Threading.ThreadInterruptedException
				WorkerThreadRun = False
				Exit While
			Catch ex As Exception
				LogException("clDataChangeEvent_AccountingMandator", ex)
				Continue While
			End Try
		End While
	End Sub

	Friend Shared Sub StopBackgroundWorker()
		If WorkerThread IsNot Nothing Then
			Try
				WorkerThreadRun = False

				' Keeps interrupting every 100 ms until the thread is neither waiting nor running.
				While WorkerThread.ThreadState = Threading.ThreadState.WaitSleepJoin OrElse WorkerThread.ThreadState = Threading.ThreadState.Running
					Threading.Thread.Sleep(100)
					WorkerThread.Interrupt()
				End While
				WorkerThread = Nothing
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
		End If
	End Sub

	Private Sub UpdateProductOrDistributor(oRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
		' The row is read again by its identifier when the action runs, so values come from
		' WorkerDataBlock, not from the row passed in.
		MandatorStackPush(Sub() UpdateProduct(WorkerDataBlock, WorkerDataBlock.QueryRow(oRow.Identifier, False), lType))
		MandatorStackPush(Sub() UpdateDistributor(WorkerDataBlock, WorkerDataBlock.QueryRow(oRow.Identifier, False), lType))
	End Sub


	Private Shared Sub UpdateProduct(oDataBlock As clDataBlock, oRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
		' Nothing is done unless at least one mapping target field exists in the global field map.
		If mdGlobals.FieldMap.Keys.Any(Function(strTest) mdFieldmap.ProductAccountingFieldMapping.Values.ToList.Contains(strTest)) Then
			Dim oSql As New clSQLQueryNew(xtbl.PR.Table)
			oSql.Where.AddSimplePart(xtbl.PR.Produktname, oRow.Key)
			oSql.Where.AddSimplePart(xtbl.PR.Owner, oRow.Key)
			For Each oRowItem In oSql.GetRowDataList(oDataBlock)
				For Each oFieldData In oRow.Fields
					' A source field is copied only if it has a mapping and its target is in the
					' field map. For example, a field mapped to Y writes its value into Y of every
					' matching row.
					If mdFieldmap.ProductAccountingFieldMapping.ContainsKey(oFieldData.FieldID) Then
						If mdGlobals.FieldMap.ContainsKey(mdFieldmap.ProductAccountingFieldMapping(oFieldData.FieldID)) Then
							oRowItem.SetFieldData(New clRowData.clFieldData(mdFieldmap.ProductAccountingFieldMapping(oFieldData.FieldID), oRow.FieldData(oFieldData)))
						End If
					End If
				Next

				' The fresh transaction info lists source and target, so handlers fired by Save
				' treat both as handled. The caller's info is restored afterwards.
				Dim oTransOld = oDataBlock.CurrentTransactionInfo
				Dim oTransNew As New clDataEngine.clSimpleTransactionInfo
				oTransNew.AddChangedRow(lType, oRow)
				oTransNew.AddChangedRow(lType, oRowItem)
				oDataBlock.CurrentTransactionInfo = oTransNew
				oRowItem.Save(oDataBlock)
				oDataBlock.CurrentTransactionInfo = oTransOld
			Next
		End If
	End Sub

	Private Shared Sub UpdateDistributor(oDataBlock As clDataBlock, oRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
		' Same pattern as UpdateProduct, for the distributor (AF) row whose key is the accounting mandator's.
		If mdGlobals.FieldMap.Keys.Any(Function(strTest) mdFieldmap.DistributorAccountingFieldMapping.Values.ToList.Contains(strTest)) Then
			Dim oSql As New clSQLQueryNew(xtbl.AF.Table)
			' Distributor rows are matched by FirmaID equal to the source row's key.
			oSql.Where.AddSimplePart(xtbl.AF.FirmaID, oRow.Key)
			For Each oRowItem In oSql.GetRowDataList(oDataBlock)
				For Each oFieldData In oRow.Fields
					If mdFieldmap.DistributorAccountingFieldMapping.ContainsKey(oFieldData.FieldID) Then
						If mdGlobals.FieldMap.ContainsKey(mdFieldmap.DistributorAccountingFieldMapping(oFieldData.FieldID)) Then
							oRowItem.SetFieldData(New clRowData.clFieldData(mdFieldmap.DistributorAccountingFieldMapping(oFieldData.FieldID), oRow.FieldData(oFieldData)))
						End If
					End If
				Next

				Dim oTransOld = oDataBlock.CurrentTransactionInfo
				Dim oTransNew As New clDataEngine.clSimpleTransactionInfo
				oTransNew.AddChangedRow(lType, oRow)
				oTransNew.AddChangedRow(lType, oRowItem)
				oDataBlock.CurrentTransactionInfo = oTransNew
				oRowItem.Save(oDataBlock)
				oDataBlock.CurrentTransactionInfo = oTransOld
			Next
		End If
	End Sub

End Class
