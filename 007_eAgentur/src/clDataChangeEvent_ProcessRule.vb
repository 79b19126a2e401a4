''' <summary>
''' Keeps the clDataChangeEvent_StartProcess instance, either fetched from the manager or newly
''' created, in step with changes to rules (table 77) and processes (table A0); synchronizing
''' messages are skipped. A new or updated rule queues an action that starts its process on new rows
''' of its target table, once the automatic, not-processing, special-condition and system-char
''' checks pass. Rule updates and deletes first remove the rule's existing action. Process changes
''' add attribute actions per attribute and target table, so "update7L" maps to after-update on
''' table 7L; updates add only new combinations and remove dropped ones. Each table and message pair
''' is registered at most once, and the live client's cache is refreshed when a client exists.
''' </summary>
Public Class clDataChangeEvent_ProcessRule
	Inherits clDataChangeEventMgr.clMessage

	Public Overrides Function Run(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
		' wenn der request cancelt wurde, dann haben wir hier nichts mehr zu suchen
		If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) Then Return Nothing

		Try
			If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso oRowNew.TableID = "77" Then
				HandleAddNewWR(oDataBlock, oRowNew)
			End If
			If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oRowNew.TableID = "77" Then
				HandleUpdateWR(oDataBlock, oDiffRow, oRowNew, oRowOld)
			End If
			If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso oRowOld.TableID = "77" Then
				HandleDeleteWR(oDataBlock, oRowOld)
			End If
			If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.AddNew) AndAlso oRowNew.TableID = "A0" Then
				HandleAddNewPZ(oDataBlock, oRowNew)
			End If
			If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Update) AndAlso oRowNew.TableID = "A0" Then
				HandleUpdatePZ(oDataBlock, oDiffRow, oRowNew, oRowOld)
			End If

			If MimevelLiveClient IsNot Nothing Then
				MimevelLiveClient.RefreshCache(mimevel.apiclient.mimevelLive.backoffice.api.v1.system.cache.RefreshCacheType.ProcessRule)
			End If
		Catch ex As Exception
			ShowError(ex, _T("Error in clDataChangeEvent_ProcessRule"))
		End Try
		Return Nothing
	End Function

	Public Sub HandleAddNewWR(oDataBlock As clDataBlock, oRowNew As clRowData)
		Dim addProcessAction As clDataChangeEvent_StartProcess.clProcessStartEvent
		Dim DCEStartProcess As clDataChangeEvent_StartProcess
		Dim oPZ As clSQLQueryNew
		Dim oFirstRow As clRowData
		Dim SystemChar As Char

		' Zuerst im Condition-String nach SPCO Constants suchen
		Dim strCondition As String = oRowNew.FieldData("77800").ValueString
		For Each oEnum In [Enum].GetValues(GetType(clWiederVorlageRegel.enSpecialConditions))
			If strCondition.StartsWith(oEnum.ToString() & ",") Then
				' suche nicht, wenn in der Condition eine SpecialCondition (SPCOXXX) ist
				Return
			End If
		Next

		If Not (oRowNew.ContainsField("77805") AndAlso oRowNew.ContainsField("77806") AndAlso oRowNew.ContainsField("776A0") AndAlso oRowNew.ContainsField("77999") AndAlso oRowNew.ContainsField("77802")) Then Return

		If oRowNew.FieldData("77805").ValueBoolean Then Return		' do not start if still in processing
           If Not oRowNew.FieldData("77806").ValueBoolean Then Return	' do not start if not set to automatic

		If oRowNew.FieldData("776A0").Empty Then Return
		If oRowNew.FieldData("77999").Empty Then Return
		If oRowNew.FieldData("77802").Empty Then Return

		oPZ = New clSQLQueryNew(xtbl.PZ.Table)
		oPZ.Where.AddSimplePart("A0000", oRowNew.FieldData("776A0").ValueString)
		oPZ.Where.AddSimplePart("A0999", oRowNew.FieldData("77999").ValueString)
		oFirstRow = oPZ.GetFirstRowData(oDataBlock)

		If oFirstRow.FieldData("A0808").ValueInteger <> clProcess.enProcessor.Web Then
			Dim strActionKey = oRowNew.FieldData("77800").ValueString
			For Each oEnum In [Enum].GetValues(GetType(clWiederVorlageRegel.enSpecialConditions))
				If strActionKey.StartsWith(oEnum.ToString() & ",") Then
					Return
				End If
			Next
		End If

		If oRowNew.ContainsField("77803") AndAlso Not String.IsNullOrEmpty(oRowNew.FieldData("77803").ValueString) Then
			SystemChar = Settings.DBProps.SystemChar.StringValue(0)
			If oRowNew.FieldData("77803").ValueString <> SystemChar Then Return
		End If

		addProcessAction = New clDataChangeEvent_StartProcess.clProcessStartEvent()
		' run if the selection is empty or contains the correct system char
		addProcessAction.Task = clDataChangeEvent_StartProcess.enTask.enStartProcess
		addProcessAction.Message = clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew
		addProcessAction.TableID = oRowNew.FieldData("77802").ValueString
		addProcessAction.Condition = oRowNew.FieldData("77800").ValueString
		addProcessAction.ProcessID = oRowNew.FieldData("776A0").ValueString
		addProcessAction.RuleID = oRowNew.Key

		DCEStartProcess = DataChangeEventMgr.GetDataChangeEvent(Of clDataChangeEvent_StartProcess)()
		If DCEStartProcess Is Nothing Then
			DCEStartProcess = New clDataChangeEvent_StartProcess(oDataBlock)
		End If

		DCEStartProcess.AddAction(addProcessAction)
		If Not DataChangeEventMgr.IsEventRegistered(Of clDataChangeEvent_StartProcess)(addProcessAction.TableID, addProcessAction.Message) Then
			DataChangeEventMgr.RegisterMessage2(addProcessAction.TableID, addProcessAction.Message, DCEStartProcess)
		End If
	End Sub

	Public Sub HandleUpdateWR(oDataBlock As clDataBlock, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData)
		Dim addProcessAction As clDataChangeEvent_StartProcess.clProcessStartEvent
		Dim DCEStartProcess As clDataChangeEvent_StartProcess
		Dim oPZ As clSQLQueryNew
		Dim oFirstRow As clRowData
		Dim NeedSystemChar As Boolean
		Dim SystemChar As Char

		DCEStartProcess = DataChangeEventMgr.GetDataChangeEvent(Of clDataChangeEvent_StartProcess)()
		If DCEStartProcess Is Nothing Then DCEStartProcess = New clDataChangeEvent_StartProcess(oDataBlock)

		DCEStartProcess.RemoveRuleAction(oDiffRow.Key)

		If GetFieldData(oDiffRow, oRowNew, oRowOld, "77805").ValueBoolean Then Return			' do not start if still in processing
		If Not GetFieldData(oDiffRow, oRowNew, oRowOld, "77806").ValueBoolean Then Return		' do not start if not set to automatic

		If GetFieldData(oDiffRow, oRowNew, oRowOld, "776A0").Empty Then Return

		oPZ = New clSQLQueryNew(xtbl.PZ.Table)
		oPZ.Where.AddSimplePart("A0000", GetFieldData(oDiffRow, oRowNew, oRowOld, "776A0").ValueString)
		oPZ.Where.AddSimplePart("A0999", GetFieldData(oDiffRow, oRowNew, oRowOld, "77999").ValueString)
		oFirstRow = oPZ.GetFirstRowData(oDataBlock)

		Dim blRuleMatches = True
		' Unlike the add path, a special condition prefix only blocks the rule while the A0
		' process does not run on the web.
		If oFirstRow.FieldData("A0808").ValueInteger <> clProcess.enProcessor.Web Then
			Dim strActionKey = GetFieldData(oDiffRow, oRowNew, oRowOld, "77800").ValueString
			For Each oEnum In [Enum].GetValues(GetType(clWiederVorlageRegel.enSpecialConditions))
				If strActionKey.StartsWith(oEnum.ToString() & ",") Then
					blRuleMatches = False
				End If
			Next
		End If

		If Not blRuleMatches Then Return

		SystemChar = String.Empty
		If Not String.IsNullOrEmpty(GetFieldData(oDiffRow, oRowNew, oRowOld, "77803").ValueString) Then
			NeedSystemChar = True
			SystemChar = Settings.DBProps.SystemChar.StringValue(0)
		End If

		If NeedSystemChar AndAlso GetFieldData(oDiffRow, oRowNew, oRowOld, "77803").ValueString <> SystemChar Then Return

		addProcessAction = New clDataChangeEvent_StartProcess.clProcessStartEvent()
		' run if the selection is empty or contains the correct system char
		addProcessAction.Task = clDataChangeEvent_StartProcess.enTask.enStartProcess
		addProcessAction.Message = clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew
		addProcessAction.TableID = GetFieldData(oDiffRow, oRowNew, oRowOld, "77802").ValueString
		addProcessAction.Condition = GetFieldData(oDiffRow, oRowNew, oRowOld, "77800").ValueString
		addProcessAction.ProcessID = GetFieldData(oDiffRow, oRowNew, oRowOld, "776A0").ValueString
		addProcessAction.RuleID = oRowNew.Key

		DCEStartProcess.AddAction(addProcessAction)
		If Not DataChangeEventMgr.IsEventRegistered(Of clDataChangeEvent_StartProcess)(addProcessAction.TableID, addProcessAction.Message) Then
			DataChangeEventMgr.RegisterMessage2(addProcessAction.TableID, addProcessAction.Message, DCEStartProcess)
		End If
	End Sub

	Public Sub HandleDeleteWR(oDataBlock As clDataBlock, oRowOld As clRowData)
		Dim DCEStartProcess As clDataChangeEvent_StartProcess

		DCEStartProcess = DataChangeEventMgr.GetDataChangeEvent(Of clDataChangeEvent_StartProcess)()
		If DCEStartProcess Is Nothing Then DCEStartProcess = New clDataChangeEvent_StartProcess(oDataBlock)

		DCEStartProcess.RemoveRuleAction(oRowOld.Key)
	End Sub

	Public Sub HandleAddNewPZ(oDataBlock As clDataBlock, oRowNew As clRowData)
		Dim DCEStartProcess As clDataChangeEvent_StartProcess
		Dim arrProcessAttributes As String()

		If Not (oRowNew.ContainsField("A0804") AndAlso oRowNew.ContainsField("A0807")) Then Return
		If oRowNew.FieldData("A0804").Empty Then Return
		If oRowNew.FieldData("A0807").Empty Then Return

		DCEStartProcess = DataChangeEventMgr.GetDataChangeEvent(Of clDataChangeEvent_StartProcess)()
		If DCEStartProcess Is Nothing Then DCEStartProcess = New clDataChangeEvent_StartProcess(oDataBlock)

		' bei der Regel die Attributvalue nicht auswerten sondern nur für bestehende Attribute einen Automatischen Start einrichten (Target Table = Attributtabellenid)
		arrProcessAttributes = MakeText(oRowNew.FieldData("A0804").ValueString).Split(","c, StringSplitOptions.RemoveEmptyEntries)

		For Each strProcessAttribute In arrProcessAttributes
			For Each strTargetTable In MakeText(oRowNew.FieldData("A0807").ValueString).Split(","c, StringSplitOptions.RemoveEmptyEntries)
				' only add actions for valid tableids
				If TableMap.ContainsKey(strTargetTable) Then
					If strProcessAttribute.Length > 2 AndAlso strProcessAttribute(1) = ":"c Then
						If strProcessAttribute(0) <> Settings.DBProps.SystemChar.StringValue(0) Then
							TraceInfo(String.Format("Ignoriere Autostart Bedingung in PZ_PossibleAttributes {0}", strProcessAttribute))
							Continue For
						End If
						strProcessAttribute = strProcessAttribute.Substring(2)
					End If
					AddProcessAttributeAction(DCEStartProcess, oRowNew.Key, strProcessAttribute, strTargetTable)
				End If
			Next
		Next
	End Sub

	Public Sub HandleUpdatePZ(oDataBlock As clDataBlock, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData)
		Dim strOldProcessAttribute As String()
		Dim strOldTargetTable As String()
		Dim strNewProcessAttribute As String()
		Dim strNewTargetTable As String()
		Dim strRemovedProcessAttribute As String()
		Dim strRemovedTargetTable As String()
		Dim DCEStartProcess As clDataChangeEvent_StartProcess

		If Not (oDiffRow.ContainsField("A0804") OrElse oDiffRow.ContainsField("A0807")) Then Return

		strOldProcessAttribute = oRowOld.FieldData("A0804").ValueString.Split(","c, StringSplitOptions.RemoveEmptyEntries)
		strOldTargetTable = oRowOld.FieldData("A0807").ValueString.Split(","c, StringSplitOptions.RemoveEmptyEntries)
		strNewProcessAttribute = GetFieldData(oDiffRow, oRowNew, oRowOld, "A0804").ValueString.Split(","c, StringSplitOptions.RemoveEmptyEntries)
		strNewTargetTable = GetFieldData(oDiffRow, oRowNew, oRowOld, "A0807").ValueString.Split(","c, StringSplitOptions.RemoveEmptyEntries)
		strRemovedProcessAttribute = strOldProcessAttribute.Except(strNewProcessAttribute).ToArray
		strRemovedTargetTable = strOldTargetTable.Except(strNewTargetTable).ToArray

		DCEStartProcess = DataChangeEventMgr.GetDataChangeEvent(Of clDataChangeEvent_StartProcess)()
		If DCEStartProcess Is Nothing Then DCEStartProcess = New clDataChangeEvent_StartProcess(oDataBlock)

		If Not GetFieldData(oDiffRow, oRowNew, oRowOld, "A0804").Empty AndAlso Not GetFieldData(oDiffRow, oRowNew, oRowOld, "A0807").Empty Then
			Dim strAddedProcessAttribute As String()
			Dim strAddedTargetTable As String()

			strAddedTargetTable = strNewTargetTable.Except(strOldTargetTable).ToArray
			strAddedProcessAttribute = strNewProcessAttribute.Except(strOldProcessAttribute).ToArray

			For Each strTargetTable In strAddedTargetTable
				For Each strProcessAttribute In strNewProcessAttribute
					AddProcessAttributeAction(DCEStartProcess, oDiffRow.Key, strProcessAttribute, strTargetTable)
				Next
			Next
			For Each strTargetTable In strNewTargetTable.Except(strAddedTargetTable)
				For Each strProcessAttribute In strAddedProcessAttribute
					AddProcessAttributeAction(DCEStartProcess, oDiffRow.Key, strProcessAttribute, strTargetTable)
				Next
			Next
		End If

		For Each strProcessAttribute In strRemovedProcessAttribute
			DCEStartProcess.RemoveProcesAttributeAction(oDiffRow.Key, strProcessAttribute, String.Empty)
		Next
		For Each strProcessTargetTable In strRemovedTargetTable
			DCEStartProcess.RemoveProcesAttributeAction(oDiffRow.Key, String.Empty, strProcessTargetTable)
		Next

	End Sub

	Private Sub AddProcessAttributeAction(oProcessStarter As clDataChangeEvent_StartProcess, strProcessId As String, strAttribute As String, strTargetTable As String)
		Dim oProcessStartAction As clDataChangeEvent_StartProcess.clProcessStartEvent
		Dim strAction As String

		If Not (IsNotEmpty(strProcessId) AndAlso IsNotEmpty(strAttribute) AndAlso IsNotEmpty(strTargetTable)) Then Return
           For Each enumMessage As clDataChangeEventMgr.enChangeEventMessageType In {clDataChangeEventMgr.enChangeEventMessageType.AddNew, clDataChangeEventMgr.enChangeEventMessageType.Update, clDataChangeEventMgr.enChangeEventMessageType.Delete}
               strAction = enumMessage.ToString().ToLower
			If strAttribute.ToLower.StartsWithAnyOf(strAction) AndAlso strAttribute.Length = strAction.Length + 2 Then
				' wir brauchen mind. eine aktion Attribute+TableID
				oProcessStartAction = New clDataChangeEvent_StartProcess.clProcessStartEvent()
				oProcessStartAction.TableID = strAttribute.Substring(strAction.Length, 2)
				oProcessStartAction.TargetTableID = strTargetTable
				oProcessStartAction.Task = clDataChangeEvent_StartProcess.enTask.enAddAttribute
				oProcessStartAction.ProcessID = strProcessId
				oProcessStartAction.Attribute = strAttribute
				oProcessStartAction.Message = clDataChangeEventMgr.enChangeEventMessageType.After Or enumMessage
				oProcessStarter.AddAction(oProcessStartAction)

				If Not DataChangeEventMgr.IsEventRegistered(Of clDataChangeEvent_StartProcess)(oProcessStartAction.TableID, oProcessStartAction.Message) Then
					DataChangeEventMgr.RegisterMessage2(oProcessStartAction.TableID, oProcessStartAction.Message, oProcessStarter)
				End If
			End If
		Next
	End Sub

	Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
		If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
			If Not oRowNew.ContainsField(strFieldID) Then
				Return New clRowData.clFieldData(strFieldID, Nothing)
			Else
				Return oRowNew.FieldData(strFieldID)
			End If
		ElseIf oRowOld IsNot Nothing Then
			' für den richtigen vergleich brauchen wir den diffrow UND die oldrow
			If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
				Return oDiffRow.FieldData(strFieldID)
			ElseIf Not oRowOld.ContainsField(strFieldID) Then
				Return New clRowData.clFieldData(strFieldID, Nothing)
			Else
				Return oRowOld.FieldData(strFieldID)
			End If
		End If
		Return (New clRowData.clFieldData(strFieldID, Nothing))
	End Function

End Class
