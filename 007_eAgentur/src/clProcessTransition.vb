' Moves a process from its current step to a next step through an action, tracking in-flight state
' sequences in a process-action transaction info held on the data block. A caller builds the
' transition, may call ShowUI, then ExecuteAction, which runs the action script, applies attribute
' changes to the next state, guards against cycles and starts any foreign process.
' FinalizeTransition then archives, marks the current state done, saves both states and may chain
' into an automatic follow-up transition. Both methods push a user action suffix and pop the same
' string in Finally. The transaction info is removed from the data block once its sequence list
' becomes empty.
Imports Microsoft.VisualBasic.Collection

Imports eAgentur.Core.DB
Imports eAgentur.Core.clDataEngine

Imports mimevel.core.Macros
Imports mimevel.common.Exceptions

Public Class clProcessTransition
    Public CurrentStep As clProcessStep = Nothing
    Public Action As clProcessAction = Nothing
    Public NextStep As clProcessStep = Nothing
    Public Archive As clArchiveManager = Nothing
    Private moDataBlock As clDataBlock
    Public Description As String

    Public Sub New(ByVal oCurrentStep As clProcessStep, ByVal oAction As clProcessAction, ByVal oNextStep As clProcessStep, ByVal oArchive As clArchiveManager)
        Me.New(Nothing, oCurrentStep, oAction, oNextStep, oArchive)
    End Sub

    Friend Sub New(ByVal oDataBlock As clDataBlock, ByVal oCurrentStep As clProcessStep, ByVal oAction As clProcessAction, ByVal oNextStep As clProcessStep, ByVal oArchive As clArchiveManager)
        ' Starts a transaction info for the current sequence when none exists, or registers the
        ' sequence once in an existing process-action info; any other kind of transaction info is
        ' left as it is, and the sequence is not tracked in it.
        If oDataBlock.CurrentTransactionInfo Is Nothing Then
            ' ProcessActionTransactionInfo wird nur im Prozesskontext verwendet, siehe MarkAttributeAsDeleted
            oDataBlock.CurrentTransactionInfo = New clDataEngine.clProcessActionTransactionInfo(oCurrentStep.State.SequenceID)
        ElseIf TypeOf oDataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
            With DirectCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
                If Not .Sequences.Contains(oCurrentStep.State.SequenceID) Then
                    .AddSequence(oCurrentStep.State.SequenceID)
                End If
            End With
        End If
        Me.moDataBlock = oDataBlock
        CurrentStep = oCurrentStep
        Action = oAction
        NextStep = oNextStep
        Archive = oArchive
    End Sub

    Public Function ShowUI(ByVal DataBlock As clDataBlock) As Boolean
        ' No dialog is shown when the transition ends the process, either with no next step or a
        ' terminating one, and the result counts as confirmed.
        If NextStep Is Nothing OrElse NextStep.IsTerminate Then
            ShowUI = True
        Else
            Dim oFrmProcessStep As frmProcessStep = New frmProcessStep(DataBlock, Me)
            ShowUI = oFrmProcessStep.Run
        End If
    End Function

    Public Sub ExecuteAction()
        ' The suffix is the PA entity joined to the action key with a colon. The same string is
        ' added here and removed in Finally, so the two calls always match up, even when a call in
        ' between throws.
        Dim strUserActionSuffix = xtbl.PA.Table.Entity & ":" & Action.Key
        Try
            SessionInfo.User.AddUserActionSuffix(strUserActionSuffix)
            If Action.ExecutesScript Then Action.ExecuteActionScript(Me)
            If Not NextStep Is Nothing AndAlso Not NextStep.State Is Nothing Then
                ' Aktion wurde bereits für Batch ausgeführt
                If TypeOf moDataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
                    With DirectCast(moDataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
                        ' Cycle guard on the target sequence. The first pass sees a count of 0 and
                        ' records 1. The seventh pass with the same key sees 6, which is more than
                        ' 5, so it throws. Before throwing, it clears the whole sequence and drops
                        ' an emptied info, so later transitions start fresh. The message takes the
                        ' process name from field A0800 of the PZ row.
                        If .ProcessedActions(NextStep.State.SequenceID).FindAll(Function(strActionID) Action.Key.Equals(strActionID)).Count > 5 Then
                            .RemoveSequenceComplete(NextStep.State.SequenceID)
                            If .Sequences.Length = 0 Then moDataBlock.CurrentTransactionInfo = Nothing
                            Throw New MimevelException(_TF("Processtransaction Cycle Detected in Process ""{0}"" ({1})", moDataBlock.GetRow(New clRowIdentifier(Me.CurrentStep.ProcessID, xtbl.PZ.Table), False, False).FieldData("A0800", Nothing).ValueString, Me.CurrentStep.ProcessID))
                        End If
                        ' The action is recorded only after it has passed the guard, so the count
                        ' reflects the executions that were allowed.
                        .ProcessedActions(NextStep.State.SequenceID).Add(Action.Key)
                        ' When the target sequence is already tracked, the deletions, additions
                        ' and extra targets collected for it earlier are reapplied to the next
                        ' state before the action's own changes.
                        If .Sequences.Contains(NextStep.State.SequenceID) Then
                            ' Müsste eigentlich auch vorher der Fall sein. Die Sequence ist also schon als Zielstatus bekannt ...
                            NextStep.State.DeleteAttributes(String.Join(",", .DeletedAttributes(NextStep.State.SequenceID)))
                            NextStep.State.AddAttributes(String.Join(",", .AddedAttributes(NextStep.State.SequenceID)))
                            NextStep.State.AddAdditionalTargets(.AddedAdditionalTargets(NextStep.State.SequenceID))
                        End If
                    End With
                End If
                ' The action's own attribute lists are applied last, deletions before additions.
                If IsNotEmpty(Action.DeleteAttributes) Then NextStep.State.DeleteAttributes(Action.DeleteAttributes)
                If IsNotEmpty(Action.AddAttributes) Then NextStep.State.AddAttributes(Action.AddAttributes)
            End If
            ' Runs even when there is no next step.
            Action.StartForeignProcess(Me)
        Finally
            SessionInfo.User.RemoveUserActionSuffix(strUserActionSuffix)
        End Try
    End Sub

    Public Function FinalizeTransition() As clProcessTransition
        Dim strUserActionSuffix = xtbl.PA.Table.Entity & ":" & Action.Key
        Try
            SessionInfo.User.AddUserActionSuffix(strUserActionSuffix)
            If Not Archive Is Nothing Then
                ' The current state's description is used only when the archive has none of its
                ' own.
                If String.IsNullOrEmpty(Archive.Description) Then Archive.Description = CurrentStep.State.Description
                Archive.Archive()
            End If
            CurrentStep.State.Done(Action.Key)
            CurrentStep.State.Save()
            ' ProcessActionTransactionInfo wird nur im Prozesskontext verwendet, siehe MarkAttributeAsDeleted
            If Not moDataBlock.CurrentTransactionInfo Is Nothing AndAlso TypeOf moDataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
                With DirectCast(moDataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
                    ' Uses RemoveSequence, not RemoveSequenceComplete, for the finished sequence.
                    ' The complete removal happens only once the chain ends.
                    If .Sequences.Contains(CurrentStep.State.SequenceID) Then .RemoveSequence(CurrentStep.State.SequenceID)
                End With
            End If
            ' The terminate hook runs in both ending cases. Only a missing next step returns
            ' early; a terminating next step is still saved and checked below.
            If NextStep Is Nothing OrElse NextStep.IsTerminate Then OnTerminate()
            If NextStep Is Nothing Then
                If TypeOf moDataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
                    With DirectCast(moDataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
                        If .Sequences.Length = 0 Then moDataBlock.CurrentTransactionInfo = Nothing
                    End With
                End If
                Return Me
            End If
            NextStep.State.Save()
            ' Proof: Nächsten Schritt möglicherweise gleich abarbeiten
            Dim oNextTransition As clProcessTransition = Coalesce(NextStep.CheckAction(True, Nothing), Me)
            ' When the chain stops, the current sequence is fully cleared. While chaining goes on,
            ' the info is kept so the next transition's cycle guard still sees the recorded
            ' actions.
            If oNextTransition Is Me AndAlso TypeOf moDataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
                With DirectCast(moDataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
                    .RemoveSequenceComplete(CurrentStep.State.SequenceID)
                    If .Sequences.Length = 0 Then moDataBlock.CurrentTransactionInfo = Nothing
                End With
            End If
            Return oNextTransition
        Finally
            SessionInfo.User.RemoveUserActionSuffix(strUserActionSuffix)
        End Try
    End Function

    Private Sub OnTerminate()
        ' Only for states that have a SourceID. The query looks for one WV row with 78811 empty or
        ' null and 78810 equal to that SourceID, taking the first row by the 78813 sort.
        If IsNotEmpty(CurrentStep.State.SourceID) Then
            ' Eingereichte Versionen eines Format- bzw. Medienprozesses
            Dim oSQL As New clSQLQueryNew(xtbl.WV.Table, enSqlFlags.None)
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("78811"))
            oSQL.Where.AddSimplePart("78810", CurrentStep.State.SourceID)
            oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("78813", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
            oSQL.MaxRecords = 1
            Dim dr As clRowData = oSQL.GetFirstRowData(moDataBlock)
            If Not dr Is Nothing Then
                Dim oProcessState As New clProcessState(moDataBlock, dr)
                Dim oSQLSourceTarget As New clSQLQueryNew(xtbl.ZU.Table, enSqlFlags.None)
                oSQLSourceTarget.Fields.Add("A16A0")
                ' The ZU row for the found state's StepID supplies A16A0 as the target ID. That
                ' process is then changed with this action's attribute lists and the current
                ' SourceID.
                oSQLSourceTarget.Where.AddSimplePart("A1000", oProcessState.StepID)
                Dim strTargetID = MakeText(moDataBlock.DataEngine.GetValueFromQuery(oSQLSourceTarget.GetSQL(), False, Nothing, True))
                clProcess.ModifyProcess(moDataBlock, strTargetID, oProcessState.Target, Action.AddAttributes, Nothing, Action.DeleteAttributes, CurrentStep.State.SourceID)
            End If
        End If
    End Sub
End Class
