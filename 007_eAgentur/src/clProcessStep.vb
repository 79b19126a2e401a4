' Represents one step of a process, keeps its workflow State, and decides which outgoing action
' fires next. SetDefaults creates a fresh State and clears the cached action list. PossibleActions
' then rebuilds that list lazily from the process's global conditions plus the step's own actions.
' CheckAction asks CheckConditions for the first action whose conditions pass, then uses
' InitTransition to build a transition to the target step. Depending on the action, it prints,
' executes, shows UI and finalizes that transition. PossibleRecipients decides who receives the
' next step.
Imports eAgentur.Fields
Imports eAgentur.Tabellen
Imports eAgentur.xtbl
Imports mimevel.common.Exceptions

#Region "Prozess-Deklaration"
Public Class clProcessStep
	Inherits clRowObjectsBase

#Region "Klassen"

	Public Sub New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Sub New(DataBlock As clDataBlock, strID As String)
		' Loads the step row by its ID from the ZU table under that table's default owner.
		MyBase.New(DataBlock, DataBlock.GetRow(New clRowIdentifier(strID, xtbl.ZU.Table.DefaultOwner(), xtbl.ZU.Table), True, False))
	End Sub

	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock)
	End Sub

	<FieldID("A16A0")>
	Public Property ProcessID As String
	<FieldID("A1800")>
	Public Property IsStarter As Boolean
	<FieldID("A1807")>
	Public Property IsTerminate As Boolean
	<FieldID("A1808")>
	Public Property IsGlobalCondition() As Boolean
	<FieldID("A1801")>
	Public Property Name As String
	<FieldID("A1698")>
	Public Property UserName As String
	<FieldID("A1802")>
	Public Property SpecialForm As String
	<FieldID("A1803")>
	Public Property DesignerInfos As String
	<FieldID("A1804")>
	Public Property DefaultPriority As Integer
	<FieldID("A1805")>
	Public Property UserTable As String
	<FieldID("A1806")>
	Public Property Description As String

	Public Overrides ReadOnly Property TableID As String
		Get
			Return "A1"
		End Get
	End Property

	''' <summary>
	''' Call this before reading PossibleActions or checking conditions, because State is replaced
	''' here and the cached action list is dropped. The new State takes the step's default priority
	''' (A1804) only when a row is loaded; for an empty row it keeps whatever clProcessState sets.
	''' </summary>
	Public Overrides Sub SetDefaults()
		State = New clProcessState(DataBlock)
		If Not Row.IsEmpty Then
			State.Priority = GetFieldData("A1804", Nothing).ValueInteger
		End If
		mPossibleActions = Nothing
	End Sub

	''' <summary>
	''' Nothing means the list must be rebuilt; only PossibleActions fills it, and SetDefaults
	''' resets it.
	''' </summary>
	Private mPossibleActions As clProcessActionList
	Public ReadOnly Property PossibleActions As clProcessActionList
		Get
			If mPossibleActions Is Nothing Then
				mPossibleActions = New clProcessActionList
				' Terminate steps skip the global conditions but still receive their own actions
				' below.
				If Not IsTerminate Then
					'Alle globalen Bedingungen abrufen:
					Dim cons As List(Of clRowData) = DataBlock.Cache.GetCacheEntryOrCreate(Of List(Of clRowData))(ProcessID & "_GlobalConditions", {"A2", "A1"}, Function()
						' Runs only when the cache has no entry under the process-specific key. It
						' reads action rows joined with step rows that are flagged as global
						' (A1808) and belong to the same process (A16A0).
						Dim q As New clSQLQueryNew(xtbl.PA.Table, enSqlFlags.None)
						q.From.AddTable(xtbl.ZU.Table, JOIN_TYPE.INNER_JOIN)
						q.Fields.AddRange(xtbl.PA.Table.Fields)
						'glob. Bedingungen:
						q.Where.AddSimplePart("A1808", True)
						'gleicher Prozess, gleiche Action:
						q.Where.AddSimplePart("A16A0", Me.ProcessID)
						' Leaves out rows whose A2802 equals this step's key.
						q.Where.AddSimplePart("A2802", Me.Key, enClause_Operator.Clause_NotEqual)
						'Nicht zeitverzögert auslösen:
						Dim filtertimeout As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
						filtertimeout.AddSimplePart("A2800", "immediate") 'wrapped in parantheses just because of clean looking sql
						filtertimeout.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("A2804"))
						filtertimeout.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("A2813"))
						q.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(filtertimeout.GetSQL))
						'only triggers and actions
						q.Where.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap.Item("A2800"), New Object() {"timeout", "immediate"}))
						' This order matters because CheckConditions takes the first passing
						' action. Rows are sorted by the step's default priority with nulls last,
						' then by A2816 and A2801.
						q.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("A1804", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))
						q.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("A2816", Nothing, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
						q.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("A2801", Nothing, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
						Return q.GetRowDataList(DataBlock)
					End Function)
					' Global conditions are added before the step's own actions, so they win
					' whenever both pass.
					For Each cond As clRowData In cons
						mPossibleActions.Add(New clProcessAction(DataBlock, cond))
					Next
				End If
				' The step's own actions are the A2 rows whose A26A1 equals this step's ID, sorted
				' by A2816 then A2801. This query is not cached beyond mPossibleActions.
				Dim q_classic As New clSQLQueryNew(enSqlFlags.None)
				q_classic.From.Table = DataBlock.TableMap("A2")
				q_classic.Fields.AddRange(q_classic.From.Table.Fields)
				q_classic.Where.AddSimplePart(DataBlock.FieldMap.Item("A26A1"), Me.ID)
				q_classic.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap.Item("A2816"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
				q_classic.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap.Item("A2801"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
				For Each dr As clRowData In DataBlock.GetDataEngine.GetListNew(q_classic).Rows
					mPossibleActions.Add(New clProcessAction(DataBlock, dr))
				Next
			End If
			Return mPossibleActions
		End Get
	End Property

	''' <summary>
	''' Gibt die gültigen Empfänger zu einem Prozessschritt zurück
	''' </summary>
	''' <param name="oTrans"> Transition aus der die entsprechenden Informationen (vor allem 
	'''   </param>
	''' <returns> Array of string (User) </returns>
	''' <remarks> </remarks>
	Public Shared Function PossibleRecipients(DataBlock As clDataBlock, oTrans As clProcessTransition) As String()
		Return PossibleRecipients(DataBlock, oTrans.Action, oTrans.CurrentStep, oTrans.NextStep)
	End Function

	''' <summary>
	''' Gibt die gültigen Empfänger zu einem Prozessschritt zurück
	''' </summary>
	''' <param name="Action"></param>
	''' <param name="CurrentStep"></param>
	''' <param name="NextStep"></param>
	''' <returns> Array of string (User) </returns>
	''' <remarks> </remarks>
	Public Shared Function PossibleRecipients(DataBlock As clDataBlock, Action As clProcessAction, CurrentStep As clProcessStep, NextStep As clProcessStep) As String()
		' Return sends the next step back to the creator of the current state. Keep leaves the
		' current recipient in place. Fixed splits the next step's UserName on ';' and ','; for
		' example "u1;u2,,u3" gives {"u1","u2","u3"}. Select expands the user group named in
		' UserName into its members.
		Select Case Action.RecipientClass
			Case clProcessAction.enRecipientClass.[return]
				Return {CurrentStep.State.Creator}
			Case clProcessAction.enRecipientClass.keep
				Return {CurrentStep.State.Recipient}
			Case clProcessAction.enRecipientClass.fixed
				If NextStep IsNot Nothing Then
					Return MakeText(NextStep.UserName).Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
				End If
			Case clProcessAction.enRecipientClass.[select]
				If Not NextStep Is Nothing AndAlso NextStep.UserName <> "" Then
					Dim usergroup As New clUser(DataBlock, NextStep.UserName, clUser.enUserType.enUnknown, True) 'throws exception if not exists
					Return usergroup.GetGroupUsers(False)
				End If
		End Select
		' Reached for a fixed class without a next step, a select class with no next step or an
		' empty UserName, and any other class.
		Return {}
	End Function

	Public Property State As clProcessState

	Public ReadOnly Property ID As String
		Get
			Return Key
		End Get
	End Property
	''' <summary>
	''' Prüfung der Erfüllung aller Bedingungen
	''' </summary>
	''' <returns> True, falls die ProcessAction ausgeführt werden kann </returns>
	''' <remarks> </remarks>
	Public Function CheckConditions(oCheckThisActionOnly As clProcessAction) As clProcessAction
		' With no action given, every possible action is tried in list order; otherwise only the
		' given one is tried. The result is the first action that passes, or Nothing.
		Dim actionsToCheck As IEnumerable(Of clProcessAction)
		If oCheckThisActionOnly Is Nothing Then
			actionsToCheck = PossibleActions
		Else
			actionsToCheck = New clProcessAction() {oCheckThisActionOnly}
		End If
		For Each oPA As clProcessAction In actionsToCheck
			If CheckCondition(oPA) Then
				Return oPA
			End If
		Next
		Return Nothing
	End Function
	Public Function CheckCondition(oPA As clProcessAction) As Boolean
		' The attribute check applies to every action type; any type not listed below ends up
		' False.
		If Not oPA.CheckAttribute(State) Then
			Return False
		End If
		Select Case oPA.ActionType
			Case clProcessAction.enActionType.timeout
				'alle timeouts derer, deren Zeitpunkt überschritten wird:
				If State.CreatedDate.HasValue Then
					If State.CreatedDate.Value.AddSeconds(MakeInt(oPA.Value)) < Now Then
						If oPA.CheckScriptCondition(State) Then
							Return True
						End If
					End If
				End If
			Case clProcessAction.enActionType.immediate
				If Not oPA.CheckSQLCondition(State) Then
					Return False
				End If
				Return oPA.CheckScriptCondition(State)
			Case clProcessAction.enActionType.report
				If Not oPA.CheckSQLCondition(State) Then
					Return False
				End If

				If Not oPA.CheckScriptCondition(State) Then
					Return False
				End If

				' A report passes only when it prints immediately; otherwise it stays False even
				' after both conditions pass.
				If oPA.IsPrintImmediately Then
					Return True
				End If
		End Select
		Return False
	End Function

	Public Shared Function IsTerminateStep(strProcessStepId As String, oDataBlock As clDataBlock) As Boolean
		' An empty or missing step ID counts as a terminate step.
		If String.IsNullOrEmpty(strProcessStepId) Then Return True

		' The lookup runs on a clone of the data block created with unique IDs, not on the
		' caller's block. It reads A1807 from the row whose A1000 matches the ID.
		Dim oDB As clDataBlock = oDataBlock.Clone("clProcessStep: Check Terminate Step", clDataBlock.enCloneFlags.UniqueIDs, False)
		Dim result As Object = oDB.GetDomFirst("A1807", New String()() {New String() {"A1000", strProcessStepId}})
		Return MakeBool(result)
	End Function

	''' <summary>
	''' Überprüft den Prozessschritt und löst ggf. die Aktionen aus
	''' </summary>
	''' <param name="bSuppressUI">wenn True, wird keine UI angezeigt</param>
	''' <returns>true, wenn Transition erfolgt ist, false, wenn keine Transition erfolgte
	''' </returns>
	''' <remarks> </remarks>
	Public Function CheckAction(Optional bSuppressUI As Boolean = False, Optional oCheckThisActionOnly As clProcessAction = Nothing) As clProcessTransition
		' Kein CheckAction ausführen, wenn durch die Ausführung die 
		' Beendigung aller Timer dieser Sequenz erfolgt ist
		Dim Info As clDataEngine.clSimpleTransactionInfo = DataBlock.CurrentTransactionInfo
		If TypeOf Info Is clDataEngine.clProcessActionTransactionInfo AndAlso
		 CType(Info, clDataEngine.clProcessActionTransactionInfo).Sequences.Contains(State.SequenceID) Then
			Return Nothing
		Else
			Dim PA As clProcessAction = CheckConditions(oCheckThisActionOnly)
			If PA Is Nothing Then
				Return Nothing
			End If
			Dim trans As clProcessTransition = InitTransition(PA)
			Dim ok As Boolean = True
			' Immediate reports are printed with the current printer and archive setting before
			' anything else. If printing fails, nothing is executed and Nothing is returned.
			If PA.ActionType = clProcessAction.enActionType.report AndAlso PA.IsPrintImmediately Then
				Dim strPrinter As String = CurrentPrinter
				Dim blnArchive As Boolean = CurrentArchiveReport
				ok = trans.Action.ExecuteActionPrint(State, strPrinter, blnArchive, True, Nothing, True, Nothing)
			End If
			If ok Then
				trans.ExecuteAction()
				' The action has already executed at this point. When UI is shown and ShowUI
				' returns False, the transition is not finalized and Nothing is returned.
				If Not bSuppressUI AndAlso Not trans.ShowUI(DataBlock) Then
					Return Nothing
				Else
					Return trans.FinalizeTransition()
				End If
			End If
		End If
		Return Nothing
	End Function

	Public Function InitTransition(strProcessActionID As String) As clProcessTransition
		' Looks up the action by ID among the possible actions and throws when it is absent, so
		' the step's action list must contain it.
		Dim action As clProcessAction = PossibleActions.Item(strProcessActionID)
		If action Is Nothing Then
			Throw New MimevelException("Die Prozessaktion " & strProcessActionID & " konnte nicht in den möglichen Aktionen gefunden werden")
		End If
		Return InitTransition(action)
	End Function
	''' <summary>
	''' Initialisierung einer Transition
	''' </summary>
	''' <param name="oProcessAction"></param>
	''' <returns></returns>
	Public Function InitTransition(oProcessAction As clProcessAction) As clProcessTransition
		Dim NextStep As clProcessStep = Nothing
		' With no target step ID, NextStep stays Nothing and the transition has no following step.
		' Otherwise the next step gets a clone of the current state, with its own ID, its own
		' default priority and this action's key.
		If Not String.IsNullOrEmpty(oProcessAction.TargetProcessStepID) Then
			NextStep = New clProcessStep(DataBlock, oProcessAction.TargetProcessStepID)
			NextStep.State = State.Clone
			NextStep.State.StepID = NextStep.ID
			NextStep.State.Priority = NextStep.DefaultPriority
			NextStep.State.ActionID = oProcessAction.Key
			Dim recip() As String = PossibleRecipients(DataBlock, oProcessAction, Me, NextStep)
			' Only the first possible recipient is stored; when the list is empty, the cloned
			' recipient stays unchanged.
			If recip.Length > 0 Then
				NextStep.State.Recipient = recip(0)
			End If
		End If

		Dim archive As clArchiveManager = Nothing

		' An archive entry is prepared only for actions that define an event type, using the
		' action's event subject.
		If IsNotEmpty(oProcessAction.EventType) Then
			archive = State.GetArchive
			archive.Subject = oProcessAction.EventSubject
			archive.EventType = oProcessAction.EventType
		End If

		Return New clProcessTransition(DataBlock, Me, oProcessAction, NextStep, archive)
	End Function

#End Region

#Region "Unterklassen"
	''' <summary>
	''' Action list with lookup by ID.
	''' </summary>
	Public Class clProcessActionList
		Inherits List(Of clProcessAction)
		''' <summary>
		''' Linear search by ID that returns the first match, or Nothing when no action has that ID.
		''' </summary>
		Default Public ReadOnly Property Item(strID As String) As clProcessAction
			Get
				For Each PA As clProcessAction In Me
					If PA.ID = strID Then
						Return PA
					End If
				Next
				Return Nothing
			End Get
		End Property
	End Class

#End Region


End Class
#End Region
