' Handles change events for address rows. Before an insert or update, it derives B0890 and B0606,
' copies data from a row linked through B0895, and pushes the diff into rows that point back at
' this one. After the save, it recomputes B0813 and B0812 and queues follow-up work. The follow-up
' work runs on one shared background thread, which takes actions from a blocking queue and works
' on its own cloned data block, so geo updates and propagation to the xtbl.PR, AF, GS and MO
' tables happen after the caller's handler has returned. The worker and its block start lazily,
' once a default session data block exists, and StopBackgroundWorker ends the loop by clearing the
' run flag and interrupting the thread.
Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Threading
Imports eAgentur.Meldewesen
Imports eAgentur.clDataChangeEventMgr
Imports Microsoft.Data.SqlClient

Public Class clDataChangeEvent_Address
	Inherits clDataChangeEventMgr.clMessage

	''' <summary>
	''' Shared queue of deferred work fed by every instance of the handler; items come out in the
	''' order added, and Take blocks the worker until one is available.
	''' </summary>
	Private Shared AddressStack As New BlockingCollection(Of Action)

	''' <summary>
	''' Background thread, so it does not keep the process alive; CheckOrInitAddressWorker starts it
	''' only while it is still Unstarted.
	''' </summary>
	Private Shared WithEvents WorkerThread As New Thread(AddressOf AddressWorker) With {.Name = NOTIFICATION_THREAD_NAME, .IsBackground = True}
	Friend Const NOTIFICATION_THREAD_NAME As String = "clDataChangeEvent_Address.Worker"

	''' <summary>
	''' Clone of the default session's data block. Every queued action reads and saves through it
	''' rather than through the caller's block.
	''' </summary>
	Private Shared WorkerDataBlock As clDataBlock = Nothing
	''' <summary>
	''' Cleared by StopBackgroundWorker or by an interrupt in the worker; once False,
	''' CheckOrInitAddressWorker neither creates the data block nor starts the thread.
	''' </summary>
	Friend Shared WorkerThreadRun As Boolean = True

	''' <summary>
	''' Field IDs that clAddress.CopyData must not copy between linked rows, filled per instance in
	''' the constructor.
	''' </summary>
	Private marrExcludeFields As List(Of String)
	''' <summary>
	''' Same list plus B0813 and B0812, used when copying into rows with B0844 set, so those rows
	''' keep their own B0813 and B0812.
	''' </summary>
	Private marrExcludeFieldsWithAddressAndAbwCo As List(Of String)

	''' <summary>
	''' Tries to start the worker when the type is first used; if no default session data block
	''' exists yet, CheckGeoLocation retries later.
	''' </summary>
	Shared Sub New()
		CheckOrInitAddressWorker()
	End Sub

	''' <summary>
	''' Dispatches on combined Before/After and AddNew/Update/Delete flags. When the block has no
	''' transaction info, it installs its own for this call, so nested saves started from here share
	''' the per-row guard.
	''' </summary>
	Public Overrides Function Run(DataBlock As clDataBlock, ByVal lType As enChangeEventMessageType, oSession As clDataChangeEventMgr.clSession) As Object

		Dim oDiffRow As clRowData = oSession.DiffRow
		Dim oRowNew As clRowData = oSession.RowNew
		Dim oRowOld As clRowData = oSession.RowOld
		Dim oSQL As clSQLQuery = oSession.SQL

		Dim oSelfCurrentTransactionInfo As clDataEngine.clSimpleTransactionInfo = Nothing
		Dim oCurrentTransactionInfo As clDataEngine.clSimpleTransactionInfo = TryCast(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo)
		' A transaction info of another type leaves oCurrentTransactionInfo as Nothing, which
		' skips the guard below and creates nothing.
		If oCurrentTransactionInfo Is Nothing AndAlso DataBlock.CurrentTransactionInfo Is Nothing Then
			oSelfCurrentTransactionInfo = New clDataEngine.clSimpleTransactionInfo()
			oCurrentTransactionInfo = oSelfCurrentTransactionInfo
			DataBlock.CurrentTransactionInfo = oSelfCurrentTransactionInfo
		End If
		Dim oIdentifier As clRowIdentifier = mdTools.Coalesce(oDiffRow, oRowNew, oRowOld).Identifier
		If oCurrentTransactionInfo IsNot Nothing AndAlso oIdentifier IsNot Nothing Then
			' Runs at most once per message type and row in a transaction, so saves made
			' inside this handler that raise the same event for the same row return at once.
			' Insert and update for one row are tracked separately.
			If oCurrentTransactionInfo.ContainsChangedRow(CInt(lType), oIdentifier) Then
				Return Nothing
			Else
				oCurrentTransactionInfo.AddChangedRow(CInt(lType), oIdentifier)
			End If
		End If

		Select Case lType

			' Before insert: after deriving B0890 and B0606, if B0895 names another row, that
			' row's data is copied into the new row, except marrExcludeFields.
			Case enChangeEventMessageType.Before Or enChangeEventMessageType.AddNew
				SetSuchname(DataBlock, lType, oDiffRow, oRowNew, oRowOld, oSQL)
				SetLanguage(DataBlock, lType, oDiffRow, oRowNew, oRowOld, oSQL)

				'Hier Adressdaten in die Zeile kopieren wenn eine vorhanden ist.
				If oRowNew.Fields.Contains(FieldMap("B0895")) Then
					If IsNotEmpty(oRowNew.FieldData("B0895", Nothing).ValueString) Then
						' The linked row is looked up with the new row's owner, not the table's
						' default owner.
						Dim oLinkRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(oRowNew.FieldData("B0895", Nothing).ValueString, oRowNew.Owner, xtbl.AD.[Table]), False)
						clAddress.CopyData(oSQL, oLinkRow, oRowNew, marrExcludeFields)
					End If
				End If

			Case enChangeEventMessageType.Before Or enChangeEventMessageType.Update
				SetSuchname(DataBlock, lType, oDiffRow, oRowNew, oRowOld, oSQL)
				SetLanguage(DataBlock, lType, oDiffRow, oRowNew, oRowOld, oSQL)

				'Wenn verlinkter Datensatz:
				If oDiffRow.Fields.Contains(FieldMap("B0807")) OrElse oDiffRow.Fields.Contains(FieldMap("B0809")) OrElse oDiffRow.Fields.Contains(FieldMap("B0810")) OrElse oDiffRow.Fields.Contains(FieldMap("B0808")) Then
					' When any of B0807, B0809, B0810 or B0808 changes and neither B0847 nor B0846
					' was set explicitly, both are cleared in the diff, the new row and the SQL;
					' their current values are first recorded as old values.
					If Not oDiffRow.Fields.Contains(FieldMap("B0847")) AndAlso Not oDiffRow.Fields.Contains(FieldMap("B0846")) Then
						' Recorded only when the old row lacks the field, so an existing old value
						' is not overwritten.
						If Not oRowOld.ContainsField("B0847") Then
							oRowOld.SetFieldData("B0847", GetFieldData(oDiffRow, oRowNew, oRowOld, "B0847"))
							oSQL.AddOldValue(GetFieldData(oDiffRow, oRowNew, oRowOld, "B0847"), "B0847")
						End If
						If Not oRowOld.ContainsField("B0846") Then
							oRowOld.SetFieldData("B0846", GetFieldData(oDiffRow, oRowNew, oRowOld, "B0846"))
							oSQL.AddOldValue(GetFieldData(oDiffRow, oRowNew, oRowOld, "B0846"), "B0846")
						End If
						oDiffRow.SetFieldData("B0847", Nothing)
						oDiffRow.SetFieldData("B0846", Nothing)
						oRowNew.SetFieldData("B0847", Nothing)
						oRowNew.SetFieldData("B0846", Nothing)
						oSQL.AddFieldAndValue("B0847", Nothing)
						oSQL.AddFieldAndValue("B0846", Nothing)
					End If
				End If

				'Change in linked row if one is defined.
				If oDiffRow.Fields.Contains(FieldMap("B0895")) Then
					' Unlike the insert case, the source ID comes from the diff, so data is pulled
					' only when B0895 itself is part of the change.
					If IsNotEmpty(oDiffRow.FieldData("B0895", Nothing).ValueString) Then
						Dim oLinkRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(oDiffRow.FieldData("B0895", Nothing).ValueString, oDiffRow.Owner, xtbl.AD.[Table]), False)
						clAddress.CopyData(oSQL, oLinkRow, oDiffRow, marrExcludeFields)
					End If
				End If

				' The change observer is switched off while linked rows are saved, and Finally
				' restores the previous setting even if a save throws.
				Dim bEnableChangeObserver As Boolean = DataBlock.DataEngine.EnableChangeObserver
				Try
					DataBlock.DataEngine.EnableChangeObserver = False
					' Rows whose B0895 equals this row's key, limited to the table's default
					' owner.
					Dim arrLinkedRows As List(Of clRowData) = FindLinks(DataBlock, oDiffRow.Key)
					For Each oLinkedRow As clRowData In arrLinkedRows
						' B0844 picks the exclusion list. Flagged rows keep their own B0813 and
						' B0812; other rows get them recomputed by SetEtikettForRow. A row is
						' saved only when CopyData returns True.
						If oLinkedRow.FieldData("B0844", Nothing).ValueBoolean Then
							'Es ist ein verlinkter Datensatz:
							If clAddress.CopyData(Nothing, oDiffRow, oLinkedRow, marrExcludeFieldsWithAddressAndAbwCo) Then oLinkedRow.Save(DataBlock, oSession.SaveSession)
						Else
							'Quelldatensatz:
							If clAddress.CopyData(Nothing, oDiffRow, oLinkedRow, marrExcludeFields) Then
								SetEtikettForRow(DataBlock, oLinkedRow)
								oLinkedRow.Save(DataBlock, oSession.SaveSession)
							End If
						End If
					Next
				Finally
					DataBlock.DataEngine.EnableChangeObserver = bEnableChangeObserver
				End Try

			' UpdateEttikett saves synchronously in the caller's save session; the geo check and
			' propagation are only queued and run later on the worker.
			Case enChangeEventMessageType.After Or enChangeEventMessageType.Update
				UpdateEttikett(DataBlock, oRowNew.Key, oSession.SaveSession)
				CheckGeoLocation(DataBlock, oRowNew)
				' Update is passed on after inserts too, so the target tables always see
				' an update.
				UpdateProductOrDistributor(oRowNew, enChangeEventMessageType.Before Or enChangeEventMessageType.Update, oSession.SaveSession)

			Case enChangeEventMessageType.After Or enChangeEventMessageType.AddNew
				UpdateEttikett(DataBlock, oRowNew.Key, oSession.SaveSession)
				' An insert has no diff row: the new row drives the geo check and propagation.
				CheckGeoLocation(DataBlock, oRowNew)
				UpdateProductOrDistributor(oRowNew, enChangeEventMessageType.Before Or enChangeEventMessageType.Update, oSession.SaveSession)

			' Deletes need no work here, but they still pass through the per-row guard and the
			' transaction info cleanup.
			Case enChangeEventMessageType.Before Or enChangeEventMessageType.Delete

			Case enChangeEventMessageType.AddNew, enChangeEventMessageType.After Or enChangeEventMessageType.Delete

		End Select

		' Removes the transaction info only when this call created it and nothing has replaced it
		' since.
		If oSelfCurrentTransactionInfo IsNot Nothing AndAlso oSelfCurrentTransactionInfo Is DataBlock.CurrentTransactionInfo Then
			DataBlock.CurrentTransactionInfo = Nothing
		End If

		Return Nothing

	End Function

	''' <summary>
	''' Builds the query directly and materialises the rows into a list, so the reader can be
	''' disposed by Using before the list is returned.
	''' </summary>
	Private Function FindLinks(DataBlock As clDataBlock, strKey As String) As List(Of clRowData)
		'Verlinkte Datensätze finden (Address):
		Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
		oSQL.From.Table = xtbl.AD.Table
		oSQL.Where.AddSimplePart("B0895", strKey)
		oSQL.Where.AddSimplePart("B0999", xtbl.AD.Table.DefaultOwner)
		Using oDR As System.Data.Common.DbDataReader = DataBlock.GetDataEngine().GetDataReaderFromQuery(oSQL)
			Return clRowData.RowListFromDataReader(xtbl.AD.Table, oDR)
		End Using
	End Function

	''' <summary>
	''' Skipped when B0843 is True. Builds a temporary row from the effective value of every table
	''' field and asks clAddress.GetSuchname for a name. Example: stored "A", computed "B" gives "B"
	''' in the SQL, the new row and the diff; when bit value 4 is set in lType, "A" is also recorded
	''' as the old value. An empty computed name, or one equal to the stored value, writes nothing.
	''' </summary>
	Private Sub SetSuchname(DataBlock As clDataBlock, lType As enChangeEventMessageType, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, oSQL As clSQLQuery)
		If GetFieldData(oDiffRow, oRowNew, oRowOld, "B0843").ValueBoolean = False Then
			Dim oLinkRow As New clRowData(xtbl.AD.Table)
			oLinkRow.Status = oRowNew.Status
			For Each oFieldEntry As mdFieldmap.FieldMap.Entry In xtbl.AD.[Table].Fields
				oLinkRow.SetFieldData(GetFieldData(oDiffRow, oRowNew, oRowOld, oFieldEntry.FieldID))
			Next
			Dim strNewSuchName As String = Trim(clAddress.GetSuchname(DataBlock, oLinkRow))
			If IsNotEmpty(strNewSuchName) Then
				Dim strSuchName As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "B0890").ValueString
				If strNewSuchName <> strSuchName Then
					oSQL.AddFieldAndValue(New clRowData.clFieldData("B0890", strNewSuchName))
					oRowNew.SetFieldData("B0890", strNewSuchName)
					If (CInt(lType) And 4) > 0 Then
						oRowOld.SetFieldData("B0890", strSuchName)
						oSQL.AddOldValue(New clRowData.clFieldData("B0890", strSuchName), "B0890")
					End If
					' The diff row can be Nothing here; GetFieldData handles that case.
					If oDiffRow IsNot Nothing Then
						oDiffRow.SetFieldData("B0890", strNewSuchName)
					End If
				End If
			End If
		End If

	End Sub


	''' <summary>
	''' Runs only when B0606 exists in FieldMap. Takes the first two characters of B0408,
	''' lower-cased, for example "XYZ" becomes "xy". A value shorter than two characters leaves
	''' B0606 untouched. Unlike SetSuchname, it writes even when the value is unchanged.
	''' </summary>
	Private Sub SetLanguage(DataBlock As clDataBlock, lType As enChangeEventMessageType, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, oSQL As clSQLQuery)
		If FieldMap.ContainsKey("B0606") Then
			If GetFieldData(oDiffRow, oRowNew, oRowOld, "B0408").Empty = False Then
				Dim xLanguage As String = GetFieldData(oDiffRow, oRowNew, oRowOld, "B0408").ValueString
				If xLanguage.Length >= 2 Then
					Dim strNewLanguage As String = xLanguage.ToLower.Substring(0, 2)
					oSQL.AddFieldAndValue("B0606", strNewLanguage)
					oRowNew.SetFieldData("B0606", strNewLanguage)
					If oDiffRow IsNot Nothing Then
						oDiffRow.SetFieldData("B0606", strNewLanguage)
					End If
					If (CInt(lType) And 4) > 0 Then
						' When bit value 4 is set, an empty old value is recorded only if the old
						' row has none, so the SQL carries an old value for the field it now sets.
						If Not oRowOld.ContainsField("B0606") Then
							oRowOld.SetFieldData("B0606", Nothing)
							oSQL.AddOldValue(New clRowData.clFieldData("B0606", Nothing), "B0606")
						End If
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Looks the row up under the table's default owner, not the row's own owner. Only rows with
	''' B0844 False get B0813 and B0812 recomputed and saved in the given save session.
	''' </summary>
	Private Sub UpdateEttikett(DataBlock As clDataBlock, strKey As String, oSaveSession As clDataBlock.clSaveSession)
		Dim oRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(strKey, xtbl.AD.Table.DefaultOwner, xtbl.AD.Table), False)
		If oRow.FieldData("B0844", Nothing).ValueBoolean = False Then
			SetEtikett(DataBlock, oRow)
			oRow.Save(DataBlock, oSaveSession)
		End If
	End Sub

	''' <summary>
	''' Computes both values from the stored row by key, passing the names AD_Anschrift and
	''' AD_Briefanrede.
	''' </summary>
	Private Sub SetEtikett(DataBlock As clDataBlock, oRow As clRowData)
		oRow.SetFieldData("B0813", [Trim](clAddress.GetAddress(DataBlock, "AD_Anschrift", oRow.Key)))
		oRow.SetFieldData("B0812", [Trim](clAddress.GetAddress(DataBlock, "AD_Briefanrede", oRow.Key)))
	End Sub

	''' <summary>
	''' Variant that also passes the in-memory row, used in Run for linked rows whose copied data is
	''' not saved yet.
	''' </summary>
	Private Sub SetEtikettForRow(DataBlock As clDataBlock, oRow As clRowData)
		oRow.SetFieldData("B0813", [Trim](clAddress.GetAddressForRow(DataBlock, oRow, "AD_Anschrift", oRow.Key)))
		oRow.SetFieldData("B0812", [Trim](clAddress.GetAddressForRow(DataBlock, oRow, "AD_Briefanrede", oRow.Key)))
	End Sub

	''' <summary>
	''' Ctor
	''' </summary>
	Public Sub New()
		' The second list is preallocated for the two extra IDs added below.
		Me.marrExcludeFields = clAddress.GetAllExcludedFieldsLinkCopy()
		Me.marrExcludeFieldsWithAddressAndAbwCo = New List(Of String)(Me.marrExcludeFields.Count + 2)
		Me.marrExcludeFieldsWithAddressAndAbwCo.AddRange(Me.marrExcludeFields)
		Me.marrExcludeFieldsWithAddressAndAbwCo.Add("B0813")
		Me.marrExcludeFieldsWithAddressAndAbwCo.Add("B0812")
	End Sub

	''' <summary>
	''' Initialises only when WorkerDataBlock is unset, the run flag is set and a default session
	''' data block exists; otherwise it does nothing and a later call retries.
	''' </summary>
	Private Shared Sub CheckOrInitAddressWorker()
		'Check for work block init:
		If WorkerDataBlock Is Nothing AndAlso WorkerThreadRun Then
			If DefaultSessionInfo?.DataBlock IsNot Nothing Then
				' Clone with rows, so the worker operates on its own block instead of the
				' session's.
				WorkerDataBlock = DefaultSessionInfo.DataBlock.Clone("clDataChangeEvent_Address", clDataBlock.enCloneFlags.CloneRows, True)
				' Thread.Start may be called only once, so the state check guards against a second
				' call.
				If WorkerThread.ThreadState = ThreadState.Unstarted Then
					'Start worker thread:
					WorkerThread.Start()
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Queues a geo update only when the row carries any of B0807, B0809, B0810 or B0808. The
	''' action re-reads the row from WorkerDataBlock by identifier instead of using the caller's
	''' object.
	''' </summary>
	Private Sub CheckGeoLocation(oDataBlock As clDataBlock, oAddressRow As clRowData)
		'Check change event:
		If oAddressRow.Fields.Contains(FieldMap("B0807")) OrElse oAddressRow.Fields.Contains(FieldMap("B0809")) OrElse oAddressRow.Fields.Contains(FieldMap("B0810")) OrElse oAddressRow.Fields.Contains(FieldMap("B0808")) Then
			CheckOrInitAddressWorker()
			' The lambda reads WorkerDataBlock when it runs, not when it is queued.
			AddressStackPush(Sub() clAddress.UpdateGeoLocation(WorkerDataBlock, WorkerDataBlock.QueryRow(oAddressRow.Identifier, False)))
		End If
	End Sub

	''' <summary>
	''' Add does not block, because the collection has no bound.
	''' </summary>
	Public Sub AddressStackPush(oAction As Action)
		AddressStack.Add(oAction)
	End Sub

	''' <summary>
	''' Clearing the flag alone does not wake a thread waiting in Take, so an interrupt is needed to
	''' stop it. Any other exception from an action is logged, and the loop continues with the next
	''' action.
	''' </summary>
	Private Shared Sub AddressWorker()
		While WorkerThreadRun
			Try
				AddressStack.Take.Invoke()
			Catch ex As ThreadInterruptedException
				WorkerThreadRun = False
				Exit While
			Catch ex As Exception
				LogException("clDataChangeEvent_Address", ex)
			End Try
		End While
	End Sub

	''' <summary>
	''' Clears the flag, then, while the thread is running or blocked, sleeps 100 ms and interrupts
	''' it. The reference is then dropped; because the flag stays False, CheckOrInitAddressWorker no
	''' longer touches it. Exceptions are swallowed.
	''' </summary>
	Friend Shared Sub StopBackgroundWorker()
		If WorkerThread IsNot Nothing Then
			Try
				WorkerThreadRun = False
				While WorkerThread.ThreadState = ThreadState.Running OrElse WorkerThread.ThreadState = ThreadState.WaitSleepJoin
					Thread.Sleep(100)
					WorkerThread.Interrupt()
				End While
				WorkerThread = Nothing
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
		End If
	End Sub

	''' <summary>
	''' Returns the effective value of a field. With only a new row, it reads the new row; with an
	''' old row, it prefers the diff row when the diff has the field, else the old row; a diff
	''' without an old row gives empty. A missing field yields an empty clFieldData with that ID
	''' rather than Nothing, so callers can read ValueString or ValueBoolean directly. Example: the
	''' diff lacks B0890 and the old row has "X", so the result is "X".
	''' </summary>
	Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
		If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
			If oRowNew.ContainsField(strFieldID) = False Then
				Return New clRowData.clFieldData(strFieldID, Nothing)
			Else
				Return oRowNew.FieldData(strFieldID, Nothing)
			End If
		ElseIf oRowOld IsNot Nothing Then
			If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
				Return oDiffRow.FieldData(strFieldID, Nothing)
			Else
				If oRowOld.ContainsField(strFieldID) = False Then
					Return New clRowData.clFieldData(strFieldID, Nothing)
				Else
					Return oRowOld.FieldData(strFieldID, Nothing)
				End If
			End If
		Else
			Return New clRowData.clFieldData(strFieldID, Nothing)
		End If
	End Function

	''' <summary>
	''' Queues four separate actions that run in this order; each re-reads the row from
	''' WorkerDataBlock when it runs. All are passed Before Or Update, whatever the triggering
	''' message.
	''' </summary>
	Private Sub UpdateProductOrDistributor(oRow As clRowData, lType As enChangeEventMessageType, oSaveSession As clDataBlock.clSaveSession)
		AddressStackPush(Sub() UpdateProduct(WorkerDataBlock, WorkerDataBlock.QueryRow(oRow.Identifier, False), lType, oSaveSession))
		AddressStackPush(Sub() UpdateDistributor(WorkerDataBlock, WorkerDataBlock.QueryRow(oRow.Identifier, False), lType, oSaveSession))
		AddressStackPush(Sub() UpdateIssuer(WorkerDataBlock, WorkerDataBlock.QueryRow(oRow.Identifier, False), lType, oSaveSession))
		AddressStackPush(Sub() UpdateMandator(WorkerDataBlock, WorkerDataBlock.QueryRow(oRow.Identifier, False), lType, oSaveSession))
	End Sub

	''' <summary>
	''' Skipped unless at least one target field of ProductAddressFieldMapping exists in FieldMap.
	''' Each xtbl.PR row matching this address's key and owner gets, for every field the address row
	''' carries, the value under its mapped target, provided that target exists in FieldMap.
	''' </summary>
	Private Shared Sub UpdateProduct(oDataBlock As clDataBlock, oRow As clRowData, lType As enChangeEventMessageType, oSaveSession As clDataBlock.clSaveSession)
		If FieldMap.Keys.Any(Function(strTest As String) ProductAddressFieldMapping.Values.ToList.Contains(strTest)) Then
			'Daten updaten:
			Dim oSQL As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
			oSQL.Where.AddSimplePart("216B0", oRow.Key)
			oSQL.Where.AddSimplePart("21724", oRow.Owner)
			For Each oRowDataUpdate As clRowData In oSQL.GetRowDataList(oDataBlock)
				For Each oField As mdFieldmap.FieldMap.Entry In oRow.Fields
					If ProductAddressFieldMapping.ContainsKey(oField.FieldID) AndAlso FieldMap.ContainsKey(ProductAddressFieldMapping(oField.FieldID)) Then
						oRowDataUpdate.SetFieldData(New clRowData.clFieldData(ProductAddressFieldMapping(oField.FieldID), oRow.FieldData(oField, Nothing)))
					End If
				Next
				' Each save runs under a fresh transaction info that already lists the address row
				' and the target row, so Run returns at once for events on those rows, and the
				' previous info is put back afterwards.
				Dim oOldTransactionInfo As Object = oDataBlock.CurrentTransactionInfo
				Dim oTransactionInfo As New clDataEngine.clSimpleTransactionInfo
				oTransactionInfo.AddChangedRow(lType, oRow)
				oTransactionInfo.AddChangedRow(lType, oRowDataUpdate)
				oDataBlock.CurrentTransactionInfo = oTransactionInfo
				oRowDataUpdate.Save(oDataBlock, oSaveSession)
				oDataBlock.CurrentTransactionInfo = oOldTransactionInfo
			Next
		End If
	End Sub

	''' <summary>
	''' Same steps as UpdateProduct, for xtbl.AF rows matched by key and owner, using
	''' DistributorAddressFieldMapping.
	''' </summary>
	Private Shared Sub UpdateDistributor(oDataBlock As clDataBlock, oRow As clRowData, lType As enChangeEventMessageType, oSaveSession As clDataBlock.clSaveSession)
		If FieldMap.Keys.Any(Function(strTest As String) DistributorAddressFieldMapping.Values.ToList.Contains(strTest)) Then
			'Daten updaten:
			Dim oSQL As New clSQLQueryNew(xtbl.AF.Table, enSqlFlags.None)
			oSQL.Where.AddSimplePart("236B0", oRow.Key)
			oSQL.Where.AddSimplePart("23999", oRow.Owner)
			For Each oRowDataUpdate As clRowData In oSQL.GetRowDataList(oDataBlock)
				For Each oField As mdFieldmap.FieldMap.Entry In oRow.Fields
					If DistributorAddressFieldMapping.ContainsKey(oField.FieldID) AndAlso FieldMap.ContainsKey(DistributorAddressFieldMapping(oField.FieldID)) Then
						oRowDataUpdate.SetFieldData(New clRowData.clFieldData(DistributorAddressFieldMapping(oField.FieldID), oRow.FieldData(oField, Nothing)))
					End If
				Next
				Dim oOldTransactionInfo As Object = oDataBlock.CurrentTransactionInfo
				Dim oTransactionInfo As New clDataEngine.clSimpleTransactionInfo
				oTransactionInfo.AddChangedRow(lType, oRow)
				oTransactionInfo.AddChangedRow(lType, oRowDataUpdate)
				oDataBlock.CurrentTransactionInfo = oTransactionInfo
				oRowDataUpdate.Save(oDataBlock, oSaveSession)
				oDataBlock.CurrentTransactionInfo = oOldTransactionInfo
			Next
		End If
	End Sub

	''' <summary>
	''' Same steps as UpdateProduct, for xtbl.GS rows matched by key only, with no owner condition.
	''' </summary>
	Private Shared Sub UpdateIssuer(oDataBlock As clDataBlock, oRow As clRowData, lType As enChangeEventMessageType, oSaveSession As clDataBlock.clSaveSession)
		If FieldMap.Keys.Any(Function(strTest As String) IssuerAddressFieldMapping.Values.ToList.Contains(strTest)) Then
			'Daten updaten:
			Dim oSQL As New clSQLQueryNew(xtbl.GS.Table, enSqlFlags.None)
			oSQL.Where.AddSimplePart("2A6B0", oRow.Key)
			For Each oRowDataUpdate As clRowData In oSQL.GetRowDataList(oDataBlock)
				For Each oField As mdFieldmap.FieldMap.Entry In oRow.Fields
					If IssuerAddressFieldMapping.ContainsKey(oField.FieldID) AndAlso FieldMap.ContainsKey(IssuerAddressFieldMapping(oField.FieldID)) Then
						oRowDataUpdate.SetFieldData(New clRowData.clFieldData(IssuerAddressFieldMapping(oField.FieldID), oRow.FieldData(oField, Nothing)))
					End If
				Next
				Dim oOldTransactionInfo As Object = oDataBlock.CurrentTransactionInfo
				Dim oTransactionInfo As New clDataEngine.clSimpleTransactionInfo
				oTransactionInfo.AddChangedRow(lType, oRow)
				oTransactionInfo.AddChangedRow(lType, oRowDataUpdate)
				oDataBlock.CurrentTransactionInfo = oTransactionInfo
				oRowDataUpdate.Save(oDataBlock, oSaveSession)
				oDataBlock.CurrentTransactionInfo = oOldTransactionInfo
			Next
		End If
	End Sub

	''' <summary>
	''' Same steps as UpdateProduct, for xtbl.MO rows matched by key only, using
	''' MandatorAddressFieldMapping.
	''' </summary>
	Private Shared Sub UpdateMandator(oDataBlock As clDataBlock, oRow As clRowData, lType As enChangeEventMessageType, oSaveSession As clDataBlock.clSaveSession)
		If FieldMap.Keys.Any(Function(strTest As String) MandatorAddressFieldMapping.Values.ToList.Contains(strTest)) Then
			'Daten updaten:
			Dim oSQL As New clSQLQueryNew(xtbl.MO.Table, enSqlFlags.None)
			oSQL.Where.AddSimplePart("H06B0", oRow.Key)
			For Each oRowDataUpdate As clRowData In oSQL.GetRowDataList(oDataBlock)
				For Each oField As mdFieldmap.FieldMap.Entry In oRow.Fields
					If MandatorAddressFieldMapping.ContainsKey(oField.FieldID) AndAlso FieldMap.ContainsKey(MandatorAddressFieldMapping(oField.FieldID)) Then
						oRowDataUpdate.SetFieldData(New clRowData.clFieldData(MandatorAddressFieldMapping(oField.FieldID), oRow.FieldData(oField, Nothing)))
					End If
				Next
				Dim oOldTransactionInfo As Object = oDataBlock.CurrentTransactionInfo
				Dim oTransactionInfo As New clDataEngine.clSimpleTransactionInfo
				oTransactionInfo.AddChangedRow(lType, oRow)
				oTransactionInfo.AddChangedRow(lType, oRowDataUpdate)
				oDataBlock.CurrentTransactionInfo = oTransactionInfo
				oRowDataUpdate.Save(oDataBlock, oSaveSession)
				oDataBlock.CurrentTransactionInfo = oOldTransactionInfo
			Next
		End If
	End Sub

End Class
