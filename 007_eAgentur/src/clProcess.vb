' Models a process template row (table A0) and, once a process state is loaded, one running
' instance of it with its current step and state. GetProcess and the constructors resolve or start
' instances: the starting constructor first reuses an open instance when the template's per-target
' limit is reached, then picks the initial step and fills an unsaved state, which StartProcess and
' ModifyProcess later pass to CheckAction and save only if no transition fired. StartWebProcess
' writes the WV row directly and reloads it. A shared list of case IDs, guarded by SyncLock, keeps
' concurrent starts with the same case ID apart until CheckAction moves the case on. Import and
' export copy a template with its sub-rows as configuration XML, and
' BulkCheckImmediateAndTimeoutActions finds open instances whose immediate or timeout actions may
' now fire.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms

Imports mimevel.ericclient.Schema.VollmachtenRead

Imports eAgentur.Fachlichkeiten
Imports eAgentur.Fachlichkeiten.Fachlichkeit_Schadensfälle
Imports eAgentur.Fachlichkeiten.Kundenverwaltung

Imports eAgentur.xtbl.FL, eAgentur.xtbl.VD, eAgentur.xtbl.ZU, eAgentur.xtbl.IK, eAgentur.xtbl.FD, eAgentur.xtbl.SF, eAgentur.xtbl.FI, eAgentur.xtbl.PA, eAgentur.xtbl.ZI, eAgentur.xtbl.PZ, eAgentur.xtbl.WR

Imports mimevel.common.Exceptions

''' <summary>
''' Row object whose fields are mapped from the A0 row through the FieldID attributes by FillObject;
''' CurrentStep is only set for objects built from a process state or started through the starting
''' constructor.
''' </summary>
Public Class clProcess
	Inherits clRowObjectsBase

	''' <summary>
	''' Filled by LoadProcessState or the starting constructor and moved to the transition's
	''' NextStep by CheckAction; stays Nothing for objects built from a template row alone.
	''' </summary>
	Public CurrentStep As clProcessStep
	''' <summary>
	''' Case IDs whose start is in progress across all instances; every access locks the list
	''' itself. Entries are added by the starting constructor and removed there when the case
	''' already exists, or by CheckAction once a transition fires for that SequenceID.
	''' </summary>
	Private Shared mcolCurrentStartingCaseProcesses As New List(Of String)

#Region "Public Enumerations"


	Public Enum enProcessType
		<Description("Annahmeprozess")> enAcceptance = 1
		<Description("Zeichnungsprozess")> enSubscription = 101
		<Description("Verkaufsprozess")> enSell = 111
		<Description("Anlageerfahrung")> enExperience = 121   '<- This TypeID makes the xp-Desktop perform Skoring!
		<Description("Onlineabstimmung")> enPoll = 131
		<Description("Vertragswiderruf")> enContractWithdrawal = 140 'Liste 18.2.10.1
		<Description("Custom Onlineprozess")> enIndividual = 199  'Prozess wird nicht im mimevel-Desktop verwendet. Daher auch kein Setting auf der Oberfläche.
	End Enum


#End Region


	Public Sub New()
		'For serialization ONLY
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRowId As clRowIdentifier)
		MyBase.New(oDataBlock, oRowId)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	''' <summary>
	''' Builds a running instance: the base gets only the data block and LoadProcessState fills Row,
	''' CurrentStep and its State from the given state ID.
	''' </summary>
	Public Sub New(oDataBlock As clDataBlock, strProcessStateID As String)
		MyBase.New(oDataBlock)
		LoadProcessState(strProcessStateID)
	End Sub

	''' <summary>
	''' Dispatches on the identifier's table: A0 gives the template only, 78 treats the key as a
	''' process state ID, and 7R resolves the key to an open WV row first. Any other table throws.
	''' </summary>
	Public Shared Function GetProcess(oDatablock As clDataBlock, ri As clRowIdentifier) As clProcess
		Select Case ri.TableID
			Case "A0"
				Return New clProcess(oDatablock, ri)
			Case "78"
				Return New clProcess(oDatablock, ri.Key)
			Case "7R"
				' Open here means the first 78000 whose 78810 equals the key and whose 78811 is
				' null.
				Dim strOpenWVID As String = MakeText(clDataEngine.GetDom(oDatablock, "78000", enDOMFunction.DOMFirst, "78810," & ri.Key & "&78811,NULL", Nothing, True, Nothing))
				If String.IsNullOrEmpty(strOpenWVID) Then
					' With no open row, a true 7R913 on this key and owner makes the call return
					' Nothing without checking for closed rows.
					If MakeBool(clDataEngine.GetDom(oDatablock, "7R913", enDOMFunction.DOMFirst, "7R000," & ri.Key & "&7R999," & ri.Owner, Nothing, True, Nothing)) Then
						Return Nothing
					End If
					' Rows with this 78810 exist but none is open, so the whole case was closed
					' and editing it is refused; with no rows at all the result is Nothing.
					If MakeInt(clDataEngine.GetDom(oDatablock, "78000", enDOMFunction.DOMCount, "78810," & ri.Key, Nothing, True, Nothing)) > 0 Then
						Throw New clCaseProcessAlreadyClosedException(_TF("Der Vorgangsprozess für den Vorgang {0} wurde komplett geschlossen. Eine Bearbeitung des Vorgangs kann zu Fehlern führen. Der Prozess muss zuerst vom mimevel-Support wieder geöffnet werden.", ri.Key))
					End If
					Return Nothing
				End If
				' Recurses with an identifier of the WV table so the state-ID branch loads the
				' open row.
				Return GetProcess(oDatablock, New clRowIdentifier(strOpenWVID, xtbl.WV.Table.DefaultOwner, xtbl.WV.Table))
			Case Else
				Throw New MimevelException(String.Format("Fehler bei clProcess.GetProcess für folgende Tabelle: {0}", ri.TableID))
		End Select
	End Function


	''' <summary>
	''' The order matters: the state gives the step ID, the step gives the ProcessID, and only then
	''' can the template row be read and mapped onto this object.
	''' </summary>
	Private Sub LoadProcessState(strProcessStateID As String)

		Dim oProcessState As New clProcessState(DataBlock, strProcessStateID)
		CurrentStep = New clProcessStep(DataBlock, oProcessState.StepID)
		CurrentStep.State = oProcessState

		' Clone is used so this object holds its own row rather than the one GetRow hands out.
		Row = DataBlock.GetRow(New clRowIdentifier(CurrentStep.ProcessID, xtbl.PZ.Table.DefaultOwner, xtbl.PZ.Table), False, False).Clone

		' An empty row means the step points at a template that is missing; the message lists the
		' state, step and template IDs to trace it.
		If Row.Status = clRowData.enRowStatus.enEmpty Then Throw New MimevelException(String.Format("Fehler beim Laden des Prozesszustandes der folgenden Wiedervorlage: WV_ID={0} (ZU_ID={1}, PZ_ID={2})", strProcessStateID, oProcessState.StepID, CurrentStep.ProcessID))

		FillObject(Row)

	End Sub

	''' <summary>
	''' Looks for an open process with same target and if not startes a new one.
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="strProcessTypeID"></param>
	''' <param name="oTargetID"></param>
	''' <param name="strCaseID">if set makes sure no other running case can be started with the same id which would result in a clash.</param>
	''' <remarks></remarks>
	Public Sub New(oDataBlock As clDataBlock, strProcessTypeID As String, oTargetID As clRowIdentifier, Optional strCaseID As String = Nothing, Optional bShowMaxProcessLimitMessage As Boolean = False)
		' The base constructor loads the template by its type ID, so TargetTables and
		' MaxActiveProcessesPerRecipient are already filled for the checks below.
		MyBase.New(oDataBlock, New clRowIdentifier(strProcessTypeID, xtbl.PZ.Table.DefaultOwner, xtbl.PZ.Table))

		'It is possible that InsuranceContract_Objects process should be started for other targettables like participantcontract or customer
		'In this case, determine if the process should be hooked, based on target tables.

		If Not String.IsNullOrWhiteSpace(TargetTables) AndAlso Not TargetTables.Contains(oTargetID.TableID) AndAlso oTargetID.TableID = "20" Then
			If TargetTables.Contains("80") Then
				' Same key and owner, but re-addressed to the BN table.
				oTargetID = New clRowIdentifier(oTargetID.Key, oTargetID.Owner, xtbl.BN.Table)
			ElseIf TargetTables.ContainsAnyOf("10") Then
				' Reads the contract and uses its 20610/20710 values as customer key and owner, so
				' the process hangs on the customer instead.
				Dim rowContract As clRowData = oDataBlock.QueryRow(oTargetID, False)
				Dim sCustomerNr As String = rowContract.FieldData("20610").ValueString
				Dim sCustomerOwner As String = rowContract.FieldData("20710").ValueString
				oTargetID = New clRowIdentifier(sCustomerNr, sCustomerOwner, xtbl.KU.Table)
			End If
		End If

		'Doublette überprüfen
		If MaxActiveProcessesPerRecipient > 0 Then
			' Counts open instances of this type for the possibly redirected target; example:
			' limit 1 and one open instance means the existing state is loaded instead of a new
			' one.
			Dim dtProcessData As DataTable = GetProcessData(oDataBlock, strProcessTypeID, oTargetID)
			If dtProcessData IsNot Nothing Then
				If MaxActiveProcessesPerRecipient <= dtProcessData.Rows.Count Then
					' The instance found first is loaded and the constructor stops, so callers
					' receive a saved state rather than a new one.
					LoadProcessState(MakeText(dtProcessData.Rows(0).Item(0)))   'Ersten Prozesszustand laden
					If bShowMaxProcessLimitMessage Then ShowInfo(_T(""), _T(""))
					Exit Sub
				End If
			End If
		End If

		' Finds the initial step of this template (A1800 true); only the first value of the result
		' is used, and no result throws below.
		Dim oQuery As New clSQLQuery(oDataBlock)
		oQuery.AddField("A1000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
		oQuery.AddSimpleWhereClause("A1800", True)	'IsInitial
		oQuery.AddSimpleWhereClause("A16A0", strProcessTypeID)

		Dim colInit(,) = DataBlock.GetDataEngine().GetListFromQuery(oQuery, False)
		If colInit IsNot Nothing Then
			CurrentStep = New clProcessStep(DataBlock, MakeText(colInit(0, 0)))
			' New empty state; nothing is saved in this constructor, persisting is left to the
			' caller.
			CurrentStep.State = New clProcessState(DataBlock)

			' An empty case ID skips the reservation, which is the default path of StartProcess.
			If IsNotEmpty(strCaseID) Then
				Dim bStartCaseIDAlreadyUsed As Boolean = False
				' Reserves the case ID, or notes that another thread is already starting a process
				' with it.
				SyncLock mcolCurrentStartingCaseProcesses
					If mcolCurrentStartingCaseProcesses.Contains(strCaseID) Then
						bStartCaseIDAlreadyUsed = True
					Else
						mcolCurrentStartingCaseProcesses.Add(strCaseID)
					End If
				End SyncLock

				'Waiting All other starting processes should have a different casename
				While bStartCaseIDAlreadyUsed
					' Polls every 100 ms until the other holder removes the ID, which happens in
					' CheckAction on a transition or in the already-started branch below.
					Thread.Sleep(100)

					SyncLock mcolCurrentStartingCaseProcesses
						If Not mcolCurrentStartingCaseProcesses.Contains(strCaseID) Then
							bStartCaseIDAlreadyUsed = False
						End If
					End SyncLock
				End While

				' Once the wait is over, a WV row already carrying this case ID in 78810 means the
				' other start succeeded; the reservation is dropped and the state keeps its empty
				' fields.
				If MakeInt(oDataBlock.GetDom("78000", enDOMFunction.DOMCount, "78810," & strCaseID)) > 0 Then
					SyncLock mcolCurrentStartingCaseProcesses
						mcolCurrentStartingCaseProcesses.Remove(strCaseID)
					End SyncLock
					Exit Sub 'Process already started!
				End If
			End If
			' From here the state is filled for a fresh start, due today and assigned to the
			' logged-on user.
			CurrentStep.State.SequenceID = strCaseID
			CurrentStep.State.Target = oTargetID
			CurrentStep.State.StepID = CurrentStep.ID
			CurrentStep.State.Recipient = User.LogonUserID
			CurrentStep.State.ScheduleDate = Today
			CurrentStep.State.AlarmDate = Today
		Else
			Throw New MimevelException("clProcess:New: Der initiale Zustand für Prozess " & strProcessTypeID & " wurde nicht gefunden!")
		End If
	End Sub


	''' <summary>
	''' Starts a Process, and at start store the Action based on strAdditionalAttribute.
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="strProcessIDOrProcessname"></param>
	''' <param name="oTargetID"></param>
	''' <param name="strProcessAttribute"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function StartProcess(oDataBlock As clDataBlock, strProcessIDOrProcessname As String, oTargetID As clRowIdentifier, _
		 Optional strProcessAttribute As String = Nothing, Optional AdditionalTargets As IEnumerable(Of clRowIdentifier) = Nothing, _
		 Optional strSourceReminderID As String = Nothing, Optional strDescription As String = Nothing, Optional strReason As String = Nothing, Optional strCaseID As String = "") As clProcess

		' An empty argument starts nothing and returns Nothing.
		If String.IsNullOrEmpty(strProcessIDOrProcessname) Then Return Nothing

		'Beim Start von Prozessen via Webservice wird auch die folgende SQL-Anweisung verwendet, wenn dort eine Änderung nötig ist,
		'bitte auch die StartWebProcess anpassen!!!	'Bitte bereits bestehende Prozessstart-Aufrufe NICHT mehr ändern!

		If oDataBlock.GetRow(strProcessIDOrProcessname, xtbl.PZ.Table.DefaultOwner, "A0", False, False).Status <> 0 Then
			Dim oBestehenderProzess As String = MakeText(oDataBlock.GetDomFirst("A0000", New String()() _
				{New String() {"A0800", strProcessIDOrProcessname}}))
			If IsNotEmpty(oBestehenderProzess) Then strProcessIDOrProcessname = oBestehenderProzess
		End If

		' strCaseID defaults to an empty string, so the case-ID reservation is skipped unless a
		' caller passes one.
		Dim oProcess As New clProcess(oDataBlock, strProcessIDOrProcessname, oTargetID, strCaseID)
		If oProcess.CurrentStep IsNot Nothing AndAlso oProcess.CurrentStep.State IsNot Nothing Then 'Prozess wurde noch nicht gestartet

			Dim oPS As clProcessState = oProcess.CurrentStep.State

			If IsNotEmpty(strSourceReminderID) Then oProcess.CurrentStep.State.SourceID = strSourceReminderID
			If IsNotEmpty(strDescription) Then oProcess.CurrentStep.State.Description = strDescription
			' Reason is cut to its first 250 characters.
			If IsNotEmpty(strReason) Then oProcess.CurrentStep.State.Reason = Left(strReason, 250)

			'Attribute und Targets werden nur bei Prozessstart nachgetragen.
			Dim bChanged As Boolean = False
			' Only attribute and target additions mark the state as changed; SourceID, Description
			' and Reason alone do not trigger a save here.
			If IsNotEmpty(strProcessAttribute) Then 
				oPS.AddAttributes(strProcessAttribute)
				bChanged = True
			End If

			If AdditionalTargets IsNot Nothing Then 
				oPS.AddAdditionalTargets(AdditionalTargets)
				bChanged = True
			End If

			' CheckAction runs without UI; when a transition fires, the step handles persistence,
			' otherwise the state is saved only if attributes or targets were added.
			If Not oProcess.CheckAction(True) Then
				If bChanged Then oPS.Save()
			End If

		End If
		Return oProcess

	End Function

	''' <summary>
	''' Starts a Process, and at start store the Action based on strAdditionalAttribute.
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="strProcessIDOrProcessname"></param>
	''' <param name="oTarget"></param>
	''' <param name="strProcessAttribute"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function StartWebProcess(oDataBlock As clDataBlock, strProcessIDOrProcessname As String, oTarget As clRowIdentifier,
		 Optional strProcessAttribute As String = Nothing, Optional colAdditionalTargets As List(Of clRowIdentifier) = Nothing, Optional bShowMaxProcessLimitMessage As Boolean = False) As clProcess

		' Web processes may only target tables 10, 50, 45 or 20; anything else throws before any
		' lookup.
		If (Not IsOneOf(oTarget.TableID, "10", "50", "45", "20")) Then
			Throw New MimevelException(_TF("Für Tabelle {0} kann kein Web-Prozess gestartet werden.", oTarget.TableID))
		End If

		' Looks the template up by ID first and by name second; an unknown name throws.
		Dim oProzessschablone As clRowData = oDataBlock.QueryRow(New clRowIdentifier(strProcessIDOrProcessname, xtbl.PZ.Table.DefaultOwner, "A0"), False)
		If oProzessschablone.Status <> 0 Then

			' Prozess über Name starten
			Dim oBestehenderProzess As String = MakeText(oDataBlock.GetDomFirst("A0000", New String()() _
				{New String() {"A0800", strProcessIDOrProcessname}}))
			If IsNotEmpty(oBestehenderProzess) Then
				oProzessschablone = oDataBlock.QueryRow(New clRowIdentifier(oBestehenderProzess, xtbl.PZ.Table.DefaultOwner, "A0"), False)
			Else
				Throw New NullReferenceException(_TF("Der Prozess mit dem Namen {0} existiert nicht.", strProcessIDOrProcessname))
			End If
		End If

		Dim oProcess As New clProcess(oDataBlock, oProzessschablone)
		' A0810 holds the template's enProcessFlags, tested with IsBitSet below.
		Dim iProcessFlags As Integer = oProcess.GetFieldData("A0810").ValueInteger

		' Kontaktperson/Kontakt muss auf Kunde übertragen werden, da die Doublettenprüfung nur bei Kunden funktioniert
		Dim riDupCheck As New clRowIdentifier(oTarget)
		If oTarget.TableID = "20" Then

			Dim oQuery As New clSQLQueryNew(xtbl.VT.Table)
			oQuery.Fields.AddRange("20610", "20710")
			oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
			Dim rContract As clRowData = oDataBlock.GetDataEngine().GetRowDataFromQuery(oQuery)
			If rContract Is Nothing Then Throw New MimevelException(_TF("Kundennummer für Vertrag {0} konnte nicht ermittelt werden.", oTarget.Key))
			' For a contract, 78804 becomes the customer's table ID and number, for example
			' customer 4711 gives "<KU table ID>/4711".
			riDupCheck = New clRowIdentifier(rContract.FieldData("20610").ValueString, rContract.FieldData("20710").ValueString, xtbl.KU.Table)

		End If

		'Doublette überprüfen
		If oProcess.MaxActiveProcessesPerRecipient > 0 Then

			Dim oAdditionalDataCheckRI As clRowIdentifier = Nothing
			' With the per-product flag, the first additional target of table 29 narrows the count
			' to instances whose 78815 contains it.
			If IsBitSet(iProcessFlags, enProcessFlags.enLimitPerProduct) AndAlso colAdditionalTargets?.Count > 0 Then
				oAdditionalDataCheckRI = colAdditionalTargets.Find(Function(ri As clRowIdentifier) ri.TableID = "29")
			End If

			Dim dtProcessData As DataTable = GetProcessData(oDataBlock, oProzessschablone.Key, oTarget, oAdditionalDataCheckRI)
			If dtProcessData IsNot Nothing Then
				' Limit reached: the first open instance found is loaded and returned without
				' creating a WV row.
				If oProcess.MaxActiveProcessesPerRecipient <= dtProcessData.Rows.Count Then
					oProcess.LoadProcessState(MakeText(dtProcessData.Rows(0).Item(0)))   'Ersten Prozesszustand laden
					If bShowMaxProcessLimitMessage Then
						ShowInfo(_T(""), _T(""))
					End If
					Return oProcess
				End If
			End If
		End If

		' Builds the WV row directly instead of going through the starting constructor, so no
		' initial CheckAction is run here.
		Dim oNewWiedervorlage As clRowData = clRowData.GetRowForAddNew(oDataBlock, xtbl.WV.Table)

		' Initialwerte für Wiedervorlage setzen - Aus oProcessState.NewProtokollEntry kopiert
		oNewWiedervorlage.SetFieldData("78814", 9, False)
		oNewWiedervorlage.SetFieldData("78803", User.UserID, False)
		oNewWiedervorlage.SetFieldData("78813", Date.Now, False)
		oNewWiedervorlage.SetFieldData("78806", Format(Date.Now, "dd.MM.yyyy"), False)
		' 78810 gets a fresh counter value, the field the starting constructor compares against
		' the case ID.
		oNewWiedervorlage.SetFieldData("78810", oDataBlock.GetDataEngine().CounterValue(oDataBlock, "78810"), False)
		oNewWiedervorlage.SetFieldData("78816", strProcessAttribute, False)
		oNewWiedervorlage.SetFieldData("78804", $"{riDupCheck.TableID}/{riDupCheck.Key}", False)
		oNewWiedervorlage.SetFieldData("78801", oTarget.Key, False)
		oNewWiedervorlage.SetFieldData("78800", oTarget.TableID, False)
		oNewWiedervorlage.SetFieldData("78802", oTarget.Owner, False)
		' 786A1 is the template's initial step for the target's owner.
		oNewWiedervorlage.SetFieldData("786A1", clDataEngine.GetDom_int(oDataBlock, "A1000", enDOMFunction.DOMFirst, Nothing, $"A16A0,{oProzessschablone.Key}&A1999,{oTarget.Owner}&A1800,true"), False)
		oNewWiedervorlage.SetFieldData("78807", oProzessschablone.FieldData("A0800"), False)
		' 78823 mirrors the template's enCritical flag.
		oNewWiedervorlage.SetFieldData("78823", IsBitSet(oProzessschablone.FieldData("A0810").ValueInteger, enProcessFlags.enCritical), False)

		If colAdditionalTargets?.Count > 0 Then oNewWiedervorlage.SetFieldData("78815", clProcessState.GetAdditionalTargets(colAdditionalTargets), False)

		' Saving first gives the row its key, which LoadProcessState then uses to fill CurrentStep
		' and its State.
		oNewWiedervorlage.Save(oDataBlock)
		oProcess.LoadProcessState(oNewWiedervorlage.Key)

		Return oProcess
	End Function


	''' <summary>
	''' Turns a foreign row into one to be inserted: a new key when the key field is an
	''' enAutoCounterXP counter, add status, created and modified stamps for the current user, and
	''' no replication date.
	''' </summary>
	Private Shared Sub ModifyImportRow(oDataBlock As clDataBlock, oRow As clRowData)
		If oRow.Table.KeyField.FieldType = enFieldType.enAutoCounterXP Then
			oRow.SetAutoCounterKey(oRow.Table, oDataBlock)
		End If

		oRow.Status = clRowData.enRowStatus.enPreparedForAdding
		oRow.SetFieldData(oRow.Table.CreatedField, Date.Now)
		oRow.SetFieldData(oRow.Table.CreatedUserField, User.UserID)
		oRow.SetFieldData(oRow.Table.ModifiedField, Date.Now)	
		oRow.SetFieldData(oRow.Table.ModifiedUserField, User.UserID)
		oRow.ReplicationDate = Nothing
		oRow.Changed = True
	End Sub

	''' <summary>
	''' Depth-first over the sub-rows: the identity is captured after the owner reset but before
	''' rekeying, so the map goes from original key with default owner to the new identity. A
	''' repeated identity is neither mapped nor queued again, but its children are still visited.
	''' </summary>
	Private Shared Sub AddSubRowsForImport(oDataBlock As clDataBlock, oRow As clRowData, oChangedFields As Dictionary(Of String, clRowIdentifier), oImportRows As List(Of clRowData))
		If oRow.SubRows Is Nothing Then Exit Sub

		For Each oSubRow As clRowData In oRow.SubRows
			oSubRow.Owner = oSubRow.Table.DefaultOwner
			Dim oSubRowOriginalID As clRowIdentifier = oSubRow.Identifier.Clone

			ModifyImportRow(oDataBlock, oSubRow)

			If Not oChangedFields.ContainsKey(oSubRowOriginalID.FullID) Then
				oChangedFields.Add(oSubRowOriginalID.FullID, oSubRow.Identifier.Clone)
				oImportRows.Add(oSubRow)
			End If

			AddSubRowsForImport(oDataBlock, oSubRow, oChangedFields, oImportRows)
		Next
	End Sub

	''' <summary>
	''' Works in three passes: rekey every row and sub-row while recording old to new identities,
	''' rewrite references between them, then insert rows that pass CheckUniqueID. Returns the last
	''' inserted A0 row, or Nothing when none was inserted.
	''' </summary>
	Public Shared Function ImportProcess(DataBlock As clDataBlock, oRows As IEnumerable(Of clRowData)) As clRowData

		Dim oChangedFields As New Dictionary(Of String, clRowIdentifier)
		Dim oImportRows As New List(Of clRowData)

		For Each oRow As clRowData In oRows
			oRow.Owner = oRow.Table.DefaultOwner
			Dim oOriginalID As clRowIdentifier = oRow.Identifier.Clone

			ModifyImportRow(DataBlock, oRow)

			If Not oChangedFields.ContainsKey(oOriginalID.FullID) Then
				oChangedFields.Add(oOriginalID.FullID, oRow.Identifier.Clone)
				oImportRows.Add(oRow)
			End If

			AddSubRowsForImport(DataBlock, oRow, oChangedFields, oImportRows)
		Next

		' References are rewritten only after all rows were rekeyed, so forward references between
		' rows resolve too.
		For Each oRow In oImportRows
			SetReferences(oRow, oRows, oChangedFields)
		Next

		Dim oRetVal As clRowData = Nothing

		For Each oRow In oImportRows
			If DataBlock.GetDataEngine().CheckUniqueID(oRow) Then
				' The user suffix ";import" marks these inserts.
				clDataEngine.AddNewData(DataBlock, oRow, User.UserID & ";import")
				If oRow.Table.TableID = "A0" Then oRetVal = oRow
			End If
		Next

		Return oRetVal

	End Function


	''' <summary>
	''' Flattens the tree depth-first, each parent before its children.
	''' </summary>
	Private Shared Sub AddSubRowsToList(oRow As clRowData, oList As List(Of clRowData))
		If oRow.SubRows Is Nothing Then Exit Sub
		For Each oSubRow In oRow.SubRows
			oList.Add(oSubRow)

			AddSubRowsToList(oSubRow, oList)
		Next
	End Sub
	''' <summary>
	''' For every original row, recursing through its sub-rows, each join of oRow's table that
	''' points at that row's key and owner fields is checked; if the referenced identity was
	''' rekeyed, the new key and owner are written into oRow.
	''' </summary>
	Private Shared Sub SetReferences(oRow As clRowData, lstOrigRows As IEnumerable(Of clRowData), oChangedFields As Dictionary(Of String, clRowIdentifier))

		For Each oOrigRow In lstOrigRows
			For Each oJoinMap In oRow.Table.JoinMap
				If oJoinMap.Table2 = oOrigRow.Table.TableID AndAlso oJoinMap.Field2 = oOrigRow.Table.KeyField.FieldID AndAlso oJoinMap.Owner2 = oOrigRow.Table.OwnerField.FieldID Then
					Dim oOrigRowIdentifier As New clRowIdentifier(oRow.FieldData(oJoinMap.Field1).ValueString, oRow.FieldData(oJoinMap.Owner1).ValueString, oOrigRow.Table)
					If oChangedFields.ContainsKey(oOrigRowIdentifier.FullID) Then
						Dim oNewID As clRowIdentifier = oChangedFields(oOrigRowIdentifier.FullID)
						oRow.SetFieldData(oJoinMap.Field1, oNewID.Key, False)
						oRow.SetFieldData(oJoinMap.Owner1, oNewID.Owner, False)
					End If
				End If
			Next

			SetReferences(oRow, oOrigRow.SubRows, oChangedFields)      'rekursiv
		Next
	End Sub

	''' <summary>
	''' Reads the element's configuration hierarchy with every row passed through
	''' ChangeOwnerInConfigurationRow, adds the matching WR rows to the first row as sub-rows, and
	''' serialises that first row with its sub-rows to XML. An empty result gives an empty string.
	''' </summary>
	Public Shared Function ExportProcess(DataBlock As clDataBlock, oRI As clRowIdentifier) As String
		Dim qrGroup As clSQLQueryNew
		qrGroup = GetDefaultConfigQuery(oRI.Table, ElementConfigTables(oRI.Table))
		qrGroup.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRI))
		qrGroup.SqlFlags = enSqlFlags.WithNoLock

		Dim colAllRows As New List(Of clRowData)

		For Each rRow In qrGroup.GetHierarchicalRowDataList(DataBlock)
			colAllRows.Add(ChangeOwnerInConfigurationRow(rRow, "configuration"))
		Next
		Dim rpRow As clRowData = Nothing
		If colAllRows IsNot Nothing AndAlso colAllRows.Count > 0 Then
			' Only the first row and its sub-rows reach the XML; further top-level rows are not
			' serialised.
			rpRow = colAllRows.First

			Dim qrWorkflow As New clSQLQueryNew(xtbl.WR.Table)
			' WR rows are matched on the root's key and owner as returned by
			' ChangeOwnerInConfigurationRow, sorted by their key.
			qrWorkflow.Where.AddSimplePart("776A0", rpRow.Key)
			qrWorkflow.Where.AddSimplePart("77999", rpRow.Owner)

			qrWorkflow.Sort.Add(xtbl.WR.Table.KeyField.FieldID)
			For Each rWF In qrWorkflow.GetRowDataList(DataBlock)
				rWF = ChangeOwnerInConfigurationRow(rWF, "configuration")
				rpRow.SubRows.Add(rWF)
			Next

		End If
		If rpRow Is Nothing Then
			Return String.Empty
		Else
			Dim colrpRows As New List(Of clRowData)
			colrpRows.Add(rpRow)
			AddSubRowsToList(rpRow, colrpRows)
			Return clRowData.RowListToConfigXML(colrpRows)

		End If
	End Function


	''' <summary>
	''' Modifies Process and adds/remove an entry for Attributes. Reason and so on
	''' changeprocess is done without a UI.
	''' </summary>
	''' <returns>All the changed processes.</returns>
	''' <remarks></remarks>
	Public Shared Function ModifyProcess(oDataBlock As clDataBlock, strProcessID As String, oTargetID As clRowIdentifier, _
		 Optional strAdditionalProcessAttribute As String = Nothing, Optional AdditionalTargets As IEnumerable(Of clRowIdentifier) = Nothing, _
		 Optional strDeleteProcessAttribute As String = Nothing, Optional strSequence As String = Nothing) As List(Of clProcess)

		' Applies the changes to each open instance of this type on the target, optionally only to
		' the one whose SequenceID equals strSequence. Every matching instance is returned,
		' changed or not; an empty process ID returns Nothing rather than an empty list.
		If String.IsNullOrEmpty(strProcessID) Then Return Nothing

		Dim colChangedProcesses As New List(Of clProcess)
		For Each oProcess In clProcess.GetProcess(oDataBlock, strProcessID, oTargetID)
			If oProcess.CurrentStep IsNot Nothing AndAlso oProcess.CurrentStep.State IsNot Nothing Then
				If String.IsNullOrEmpty(strSequence) OrElse strSequence.Equals(oProcess.CurrentStep.State.SequenceID) Then
					Dim oPS As clProcessState = oProcess.CurrentStep.State

					Dim bChanged As Boolean = False
					' Attribute- und Targets-Updates werden speziell behandelt
					If IsNotEmpty(strAdditionalProcessAttribute) Then
						oPS.AddAttributes(strAdditionalProcessAttribute)
						bChanged = True
					End If
					If IsNotEmpty(strDeleteProcessAttribute) Then
						oPS.DeleteAttributes(strDeleteProcessAttribute)
						bChanged = True
					End If

					If AdditionalTargets IsNot Nothing Then
						oPS.AddAdditionalTargets(AdditionalTargets)
						bChanged = True
					End If


					' Inside a process-action transaction that covers this sequence, additional
					' targets are handed to the transaction info and bChanged is cleared, so none
					' of the changes above are saved here.
					If TypeOf oDataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
						'Make sure that the additional targets are not added in transaction, but are added at the end of the process
						'due to removed performance boost we need that event directly executed on the revised daemon yet.
						Dim oTransactionInfo As clDataEngine.clProcessActionTransactionInfo = oDataBlock.CurrentTransactionInfo
						If oTransactionInfo.Sequences.Contains(oPS.SequenceID) Then
							If AdditionalTargets IsNot Nothing Then oTransactionInfo.AddAddedAdditionalTargets(oPS.SequenceID, AdditionalTargets)
							bChanged = False
						End If
					End If
					' Same rule as in StartProcess: save only when nothing was changed by a fired
					' transition.
					If Not oProcess.CheckAction(True) Then
						If bChanged Then oPS.Save()
					End If
					colChangedProcesses.Add(oProcess)

				End If
			End If
		Next

		Return colChangedProcesses
	End Function


	''' <summary>
	''' Returns False when the open instances for the target have reached the template's A0803
	''' limit; example: limit 2 with 2 open gives False. A limit of 0 or less always allows the
	''' start.
	''' </summary>
	Public Shared Function CheckStartProcessPossible(oDataBlock As clDataBlock, strProcessTypeID As String, oTargetID As clRowIdentifier) As Boolean
		Dim iMaxActiveProcesses As Integer = MakeInt(clDataEngine.GetDom(oDataBlock, "A0803", enDOMFunction.DOMFirst, New clRowIdentifier(strProcessTypeID, xtbl.PZ.Table.DefaultOwner, xtbl.PZ.Table), True))
		If iMaxActiveProcesses > 0 Then
			Dim dtProcessData As DataTable = GetProcessData(oDataBlock, strProcessTypeID, oTargetID)
			If dtProcessData IsNot Nothing Then
				If iMaxActiveProcesses <= dtProcessData.Rows.Count Then
					Return False
				End If
			End If
		End If
		Return True
	End Function

	''' <summary>
	''' Lists open WV IDs (78811 null) of this process type for the exact target table, key and
	''' owner, joining WV to its step through 786A1. A null result is treated by the callers as no
	''' instances.
	''' </summary>
	Public Shared Function GetProcessData(oDataBlock As clDataBlock, strProcessTypeID As String, oTargetID As clRowIdentifier, Optional oAdditionalDataRowIdentifierToCheck As clRowIdentifier = Nothing) As DataTable
		Dim oProzessschablone As New clProcess(oDataBlock, New clRowIdentifier(strProcessTypeID, xtbl.PZ.Table.GetDefaultOwner(), "A0"))
		Dim iProcessFlags As Integer = oProzessschablone.GetFieldData("A0810").ValueInteger
		Dim oQuery As New clSQLQuery(oDataBlock)
		oQuery.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECT
		oQuery.AddField("78000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
		oQuery.AddTable("78", "")
		oQuery.AddTable("A1", "")
		oQuery.SetupJoin("78", "786A1", "A1", "A1000")
		oQuery.AddSimpleWhereClause("A16A0", strProcessTypeID)
		' Without enIncludeTerminated only rows whose step has A1807 false are counted.
		If Not IsBitSet(iProcessFlags, enProcessFlags.enIncludeTerminated) Then oQuery.AddSimpleWhereClause("A1807", False)
		' The serialised identifier is matched by LIKE anywhere inside 78815.
		If IsBitSet(iProcessFlags, enProcessFlags.enLimitPerProduct) AndAlso oAdditionalDataRowIdentifierToCheck IsNot Nothing Then oQuery.AddSimpleWhereClause("78815", "%" & oAdditionalDataRowIdentifierToCheck.Serialize & "%", , , mdPublicEnums.enClause_Operator.Clause_Like)
		oQuery.AddSimpleWhereClause("78811", Nothing, , , mdPublicEnums.enClause_Operator.Clause_IS)
		oQuery.AddSimpleWhereClause("78800", oTargetID.Table.TableID)
		oQuery.AddSimpleWhereClause("78801", oTargetID.Key)
		oQuery.AddSimpleWhereClause("78802", oTargetID.Owner)
		oQuery.AddOrderClause("78000", False)
		Return oDataBlock.GetDataEngine().GetDataTableFromQuery(oQuery, True)
	End Function
	''' <summary>
	''' One running instance per open state ID; an empty process ID gives an empty list.
	''' </summary>
	Public Shared Function GetProcess(oDataBlock As clDataBlock, strProcessID As String, oTargetID As clRowIdentifier) As List(Of clProcess)
		Dim oList As New List(Of clProcess)
		If String.IsNullOrEmpty(strProcessID) Then Return oList
		Dim dt As DataTable = GetProcessData(oDataBlock, strProcessID, oTargetID)
		If dt IsNot Nothing Then
			For Each oRow As DataRow In dt.Rows
				oList.Add(New clProcess(oDataBlock, MakeText(oRow(0))))
			Next
		End If

		Return oList

	End Function

	''' <summary>
	''' Returns rows of PZ joined with ZU and PA where A2809 holds the process key or, when given,
	''' the name, within the process owner. A missing or non-existing riProcess gives an empty list.
	''' </summary>
	Public Shared Function GetProcessUsage(oDataBlock As clDataBlock, riProcess As clRowIdentifier, strProcessName As String) As List(Of clProcess)
		Dim lstRet As New List(Of clProcess)
		If riProcess IsNot Nothing AndAlso oDataBlock.GetDataEngine().CheckIDExists(riProcess) Then
			Dim oQuery As New clSQLQueryNew(xtbl.PZ.Table)
			oQuery.Fields.AddRange(xtbl.PZ.Table.Fields)

			oQuery.From.AddTable(xtbl.ZU.Table, JOIN_TYPE.INNER_JOIN)
			oQuery.From.AddTable(xtbl.PA.Table, JOIN_TYPE.LEFT_JOIN)

			'Serialize("ProcessType") As String, strProcessName is used for backwards comp.
			Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
			oFilter.AddSimplePart("A2809", riProcess.Key)
			If IsNotEmpty(strProcessName) Then
				oFilter.AddSimplePart("A2809", strProcessName)
			End If

			oQuery.Where.Parts.Add(oFilter)
			oQuery.Where.AddSimplePart("A2999", riProcess.Owner)
			lstRet.AddRange(oQuery.GetRows(oDataBlock, Function(db, rd) New clProcess(db, rd)))
		End If
		Return lstRet
	End Function

#Region "Properties"

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "A0"
		End Get
	End Property

	'ProzessID
	<FieldID("A0000")> Public Property ProcessTypeID As String

	'strProcess
	<FieldID("A0812")> Public Property FrontdeskRightName As String
	<FieldID("A0800")> Public Property ProcessName As String
	<FieldID("A0801")> Public Property ProcessType As String

	<FieldID("A0802")> Public Property DesignerInfos As String

	''' <summary>
	''' Zero or less disables the limit checks in the constructor, StartWebProcess and
	''' CheckStartProcessPossible.
	''' </summary>
	<FieldID("A0803")> Public Property MaxActiveProcessesPerRecipient As Integer


	<FieldID("A0804")> Public Property PossibleAttributes As String

	''' <summary>
	''' Read as a comma- or semicolon-separated list in the bulk check; the starting constructor
	''' tests it by substring.
	''' </summary>
	<FieldID("A0807")> Public Property TargetTables As String

	''' <summary>
	''' Objects with Web skip the bulk check.
	''' </summary>
	<FieldID("A0808")> Public Property Processor As enProcessor
#End Region

	''' <summary>
	''' Needs CurrentStep, so it cannot run on an object built from a template row alone. On a
	''' transition it frees the case-ID reservation so waiting starters continue, moves to the next
	''' step and returns True.
	''' </summary>
	Public Function CheckAction(Optional bSuppressUI As Boolean = False, Optional oCheckThisActionOnly As clProcessAction = Nothing) As Boolean
		Dim oTransitions As clProcessTransition = CurrentStep.CheckAction(bSuppressUI, oCheckThisActionOnly)

		If oTransitions IsNot Nothing Then
			SyncLock mcolCurrentStartingCaseProcesses
				If mcolCurrentStartingCaseProcesses.Contains(CurrentStep.State.SequenceID) Then mcolCurrentStartingCaseProcesses.Remove(CurrentStep.State.SequenceID)
			End SyncLock
			CurrentStep = oTransitions.NextStep
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' All ZU steps of this template, sorted by A1000.
	''' </summary>
	Public Function PossibleSteps() As List(Of clProcessStep)
		Dim possibleStates As New List(Of clProcessStep)

		' Get the State list from the SQL Table
		Dim oQuery As New clSQLQueryNew()
		oQuery.From.Table = xtbl.ZU.Table
		oQuery.Fields.AddRange(oQuery.From.Table.Fields)
		oQuery.Where.AddSimplePart(FieldMap("A16A0"), ProcessTypeID)	'PZ ID for FLSchablone
		oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap("A1000"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

		For Each oRow As clRowData In DataBlock.GetDataEngine().GetListNew(oQuery).Rows
			possibleStates.Add(New clProcessStep(DataBlock, oRow))
		Next
		Return possibleStates
	End Function

	''' <summary>
	''' checks for immediate and timeout process transitions
	''' </summary>
	''' <param name="oProgress">progress interface for ui bound tasks</param>
	''' <remarks></remarks>
	Public Sub BulkCheckImmediateAndTimeoutActions(oProgress As clProgressCallback)
		' Collects SQL queries for open WV rows of this type that have actions, runs them one
		' after another and, for each row found, locks it, checks its actions without UI and
		' releases the lock.
		If Processor <> enProcessor.Web Then

			' NULL processor counts as Everywhere; with the enum values this gives " AND
			' COALESCE(PZ_Processor,0) IN (0,1) ".
			Dim strProcessorClause As String = " AND COALESCE(PZ_Processor," & enProcessor.Everywhere & ") IN (" & enProcessor.Everywhere & "," & enProcessor.IxbeRen & ") "
			' Single quotes are doubled because the ID is embedded in the SQL text.
			Dim strProcessTypeIDSql As String = If(ProcessTypeID, "").Replace("'", "''")

			Dim bulkSqlQuery As String = "SELECT DISTINCT WV_ID, WV_Owner FROM crm_WV_Wiedervorlage INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = WV_ZUID AND ZU_Owner = WV_Owner AND ZU_PZID = '{0}' AND WV_ClosedDate IS NULL " +
												"INNER JOIN Agentur_PA_ProzessAktionen ON PA_ZUID = WV_ZUID AND PA_Owner = WV_Owner " +
												"INNER JOIN Agentur_PZ_Prozesse ON PZ_ID = ZU_PZID AND PZ_Owner = ZU_Owner  {1}  "
			Dim lstQuerys As New List(Of String)

			'SQL query list of all Workflows managed by this processtype that own an immediate timeout action and that timeout is reached
			lstQuerys.Add(String.Format(bulkSqlQuery, strProcessTypeIDSql, "AND PA_Type = 'timeout'   AND IsNumeric(PA_Value)!=0 WHERE DateAdd(S, CONVERT(Integer, PA_Value), WV_Created) <= GetDate()" + strProcessorClause))
			'SQL query list of all Workflows managed by this processtype that own an immediate processaction with no condition or a condition that is true
			lstQuerys.Add(String.Format(bulkSqlQuery, strProcessTypeIDSql, "AND PA_Type = 'immediate' AND IsNull(PA_Condition, '') = ''" + strProcessorClause))

			'SQL query list of all Workflows managed by this processtype that own an immediate processaction with a condition
			lstQuerys.Add(String.Format(bulkSqlQuery, strProcessTypeIDSql, strProcessorClause))

			' Immediate actions with a non-empty condition (A2813), sorted by A2816 and A2801.
			Dim oPAQuery As New clSQLQueryNew()
			oPAQuery.From.Table = xtbl.ZU.Table
			oPAQuery.From.AddTable(xtbl.PA.Table, JOIN_TYPE.INNER_JOIN)
			oPAQuery.Fields.AddRange(xtbl.PA.Table.Fields)
			oPAQuery.Where.AddSimplePart("A16A0", ProcessTypeID)	'PZ ID for FLSchablone
			oPAQuery.Where.AddSimplePart("A2813", "", mdPublicEnums.enClause_Operator.Clause_NotEqual)
			oPAQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("A2800", New String() {"immediate"}))
			oPAQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap("A2816"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
			oPAQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap("A2801"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
			For Each oRow As clRowData In DataBlock.GetDataEngine().GetListNew(oPAQuery).Rows
				' Conditions need target tables; with none set, an error is shown and the whole
				' check stops before any query runs.
				If String.IsNullOrEmpty(TargetTables) Then
					ShowError(_TF("Einige Prozessübergänge im gewählten Prozess haben SQL-Bedingungen. Bitte füllen Sie das Feld ""Mögliche Zieltabellen"" (PZ_TargetTables) in den Stammdaten des Prozesses. ({0}/{1})", MakeText(ProcessName), Key))
					Exit Sub
				End If
				Dim oProcessAction = New clProcessAction(DataBlock, New clRowIdentifier(oRow.FieldData("A2000").ValueString, oRow.FieldData("A2999").ValueString, xtbl.PA.Table))
				Dim lstTargetTables As String() = MakeText(TargetTables).Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
				For Each strTargetTable In lstTargetTables
					Dim oQuery As New clSQLQueryNew
					oQuery.From.Table = TableMap(strTargetTable)
					oQuery.Fields.Add(oQuery.From.Table.KeyField)
					oQuery.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
					' Correlates the target table's key and owner with the WV row's 78801/78802,
					' so the EXISTS tests the condition against that row's own target.
					oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oQuery.From.Table.KeyField.GetSQL, FieldMap("78801").GetSQL, mdPublicEnums.enClause_Operator.Clause_Equals))
					oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oQuery.From.Table.OwnerField.GetSQL, FieldMap("78802").GetSQL, mdPublicEnums.enClause_Operator.Clause_Equals))

					Dim strCondition As String = MakeProcessActionCondition(DataBlock, oProcessAction.Condition)
					oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(strCondition))
					lstQuerys.Add(String.Format(bulkSqlQuery, strProcessTypeIDSql, "AND PA_ID = '" & If(oProcessAction.Key, "").Replace("'", "''") & "' AND WV_TargetTable = '" & strTargetTable.Replace("'", "''") & "' AND ( EXISTS (" & oQuery.GetSQL & ") )"))
				Next
			Next

			For i = 1 To lstQuerys.Count
				Dim dtResult As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(lstQuerys(i - 1), True)
				' Progress restarts for each query, with its maximum set to that query's row
				' count.
				oProgress.ProgressMax = dtResult.Rows.Count
				oProgress.SetProgress(0, _TF("Prüfe Prozess {0}/{1}", i, lstQuerys.Count))
				Try
					For Each oResultRow As DataRow In dtResult.Rows
						' A True result from IncrementQuick stops the whole bulk check.
						If oProgress.IncrementQuick(1) Then Exit Sub
						Dim strOpenWVID As String = MakeText(oResultRow(0))	'WV_ID
						Dim strOpenWVOwner As String = MakeText(oResultRow(1))	'WV_Owner

						Dim oWV As clProcessStep = clProcessState.GetStep(DataBlock, strOpenWVID)
						Dim oLock As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine(), clSessionInfo.enLockAction.enWiedervorlage, strOpenWVOwner, strOpenWVID)
						' Rows whose lock cannot be taken are skipped; Finally releases the lock
						' also when CheckAction fails.
						If oLock.LockAction(8) Then
							Try
								If Not oWV.State.Closed Then oWV.CheckAction(True)
							Catch ex As Exception
								SilentlyIgnoreException(ex) 'This workflow is possibly in timeout and no longer exists, preserve workflow state in database
							Finally
								oLock.ReleaseAction()
							End Try
						End If
					Next
				Catch ex As Exception
				End Try
			Next
		End If
	End Sub

	''' <summary>
	''' Makes a SQL-Expression out of a condition string.
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="strCondition">the processactions condition string</param>
	''' <returns>the condition transformerd into a where expression string</returns>
	''' <remarks></remarks>
	Public Shared Function MakeProcessActionCondition(oDataBlock As clDataBlock, strCondition As String) As String
		' Turns a stored action condition into SQL. "t-sql," passes the rest raw, a leading
		' bracket splits into top-level groups joined by & (AND) or | (OR), anything else is one
		' unit. Example: "(a=1)|(b=2)" gives "(a=1) OR (b=2)".
		If String.IsNullOrEmpty(strCondition) Then Return Nothing
		If strCondition.StartsWith("t-sql,") Then
			Return strCondition.Substring(6)
		ElseIf strCondition.StartsWith("("c) Then
			Dim nIdxStart As Integer = 0
			Dim strRetVal As String = ""
			Dim strOperator As String = Nothing
			While nIdxStart > -1
				Dim nIdxEnd As Integer = FindClosingBracket(strCondition, nIdxStart)
				' FindClosingBracket returns -1 for an unbalanced group, which yields a condition
				' that matches nothing.
				If nIdxEnd > nIdxStart Then
					Dim strUnit As String = MakeSingleProcessActionCodition(oDataBlock, strCondition.Substring(nIdxStart + 1, nIdxEnd - nIdxStart - 1))
					If IsEmpty(strRetVal) Then
						strRetVal = "(" & strUnit & ")"
					Else
						strRetVal &= If(strOperator = "|", " OR (", " AND (") & strUnit & ")"
					End If
					strOperator = Nothing
					nIdxStart = -1
					' Characters after a group's closing bracket are copied until an operator
					' followed by more text; an operator as the last character is copied as text.
					While nIdxEnd + 1 < strCondition.Length
						nIdxEnd += 1
						If strCondition(nIdxEnd).IsAnyOf("&"c, "|"c) AndAlso nIdxEnd + 1 < strCondition.Length Then
							strOperator = strCondition(nIdxEnd)
							' With no further opening bracket, IndexOf gives -1 and the outer loop
							' ends.
							nIdxStart = strCondition.IndexOf("("c, nIdxEnd + 1)
							Exit While
						Else
							strRetVal &= strCondition(nIdxEnd)
						End If
					End While
				Else
					Return "1=0 /* Fehlende schließende Klammer */"
				End If
			End While
			Return strRetVal
		Else
			Return MakeSingleProcessActionCodition(oDataBlock, strCondition)
		End If
	End Function

	''' <summary>
	''' "dom," units, case-insensitive and optionally in one bracket pair, are parsed by
	''' ParseDomStatement; "saldo,N rest" becomes a dbo.Saldo call over VT_VertragsNr and VT_Owner,
	''' for example "saldo,5 &gt; 0" gives "dbo.Saldo(VT_VertragsNr, VT_Owner, 5, GetDate(),
	''' NULL)&gt; 0". "$" units never match, and anything else is returned as SQL.
	''' </summary>
	Private Shared Function MakeSingleProcessActionCodition(oDataBlock As clDataBlock, strCondition As String) As String

		If strCondition.StartsWithCI("dom,") Then
			Return clDataEngine.ParseDomStatement(oDataBlock, strCondition, True)
		ElseIf strCondition.StartsWithCI("(dom,") Then
			Return clDataEngine.ParseDomStatement(oDataBlock, strCondition.Substring(1, strCondition.Length - 2), True)
		ElseIf strCondition.StartsWithCI("saldo,") Then
			Dim strParts As String() = strCondition.Split(" "c, 2)
			Return "dbo.Saldo(VT_VertragsNr, VT_Owner, " & strParts(0).Substring(6) & ", GetDate(), NULL)" & If(strParts.Length > 1, strParts(1), "")
		ElseIf strCondition.StartsWith("$"c) Then
			Return "1=0 /* currently not supported on windows */"
		Else
			Return strCondition
		End If

	End Function

	''' <summary>
	''' Counts bracket depth from nIdxStart, ignoring brackets inside single-quoted literals, and
	''' returns the index where depth drops back to zero or -1; example: "(x=')')" gives 6.
	''' </summary>
	Private Shared Function FindClosingBracket(strCondition As String, nIdxStart As Integer) As Integer
		Dim bInString As Boolean = False
		Dim nIdxEnd As Integer = -1
		Dim nOpenBrackets As Integer = 0
		For i = nIdxStart To strCondition.Length - 1
			Dim c As Char = strCondition(i)
			If bInString Then
				If c = "'"c Then bInString = Not bInString
			Else
				If c = "("c Then
					nOpenBrackets += 1
				ElseIf c = ")"c Then
					nOpenBrackets -= 1
					If nOpenBrackets = 0 Then
						nIdxEnd = i
						Exit For
					End If
				ElseIf c = "'"c Then
					bInString = Not bInString
				End If
			End If
		Next
		Return nIdxEnd
	End Function

	''' <summary>
	''' Contract for a dialog that shows a state's actions while holding its lock and hands the lock
	''' back through DialogClose.
	''' </summary>
	Public Interface IWiedervorlage

		Event DialogClose(oSender As IWiedervorlage, oLock As clSessionInfo.clLockAction)
		Sub ShowActionDialog(oParentControl As Control, oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction)
		Sub RaiseDialogClose()


	End Interface

	''' <summary>
	''' The A0810 flags tested by IsBitSet here are enCritical, enLimitPerProduct and
	''' enIncludeTerminated.
	''' </summary>
	Public Enum enProcessFlags
		<Description("Kritisch")> enCritical = 0
		<Description("Limit je Tarif (Produkt)")> enLimitPerProduct = 1
		<Description("Beendete Prozesse in Limitierung einbeziehen")> enIncludeTerminated = 2
		<Description("Prozess ist nicht durch den Endbenutzer schließbar")> enNotClosableByUser = 3
		<Description("Direkter Start durch Endbenutzer via Frontdesk-API (/task/start/<process>)")> enAllowDirectUserStart = 4
	End Enum

	''' <summary>
	''' The bulk check treats a NULL PZ_Processor as Everywhere and handles only Everywhere and
	''' IxbeRen.
	''' </summary>
	Public Enum enProcessor
		<Description("")> Everywhere = 0	'Gilt für ixbeRen, mimevel6 und WebApi
		<Description("ixbeRen")> IxbeRen = 1
		<Description("Web")> Web = 2
	End Enum

End Class
