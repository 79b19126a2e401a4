Public Class frmWiedervorlageChangeRequest
    Inherits frmManagedForm
    Implements clProcess.IWiedervorlage

#Region " Member "

    Public moProcess As clProcess
    Public moProcessState As clProcessState
    Public Lock As clSessionInfo.clLockAction
    Private mstrClickedActionId As String = Nothing
    Private moMergeResult As clMergeConflict.MergeResult = Nothing

#End Region

#Region " Konstruktoren "

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        Initialized = True
    End Sub

#End Region

#Region " Event - Handling "

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
    End Sub

#End Region

#Region " Public Interface (clProcess.IWiedervorlage) "

    Public Event DialogClose(sender As clProcess.IWiedervorlage, Lock As clSessionInfo.clLockAction) Implements clProcess.IWiedervorlage.DialogClose

    Public Sub ShowActionDialog(ByVal oParentControl As System.Windows.Forms.Control, ByVal oProcess As clProcess, ByVal oProcessState As clProcessState, ByVal oLock As clSessionInfo.clLockAction) Implements clProcess.IWiedervorlage.ShowActionDialog
        'Arbeitsschritte zugreifbar machen
        moProcess = oProcess
        moProcessState = oProcessState
        Lock = oLock

        'Abbildschirmmasken mit Daten füllen
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillAll, oProcessState.Target)

        Dim oTargetIdentifier As clRowIdentifier = oProcessState.Target
        If oProcessState.AdditionalTargets.Count > 0 Then
            oTargetIdentifier = oProcessState.AdditionalTargets(0)
        End If

        If IsValidIdentifier(oTargetIdentifier) Then
            'oVersionsstand des Folders, der die Änderungen beinhält 
            Dim oDownConvertedData As clRowData = DataBlock.GetRow(oTargetIdentifier)
            'current data

            Dim oServerData As clRowData = New clRowData
            oServerData.FromOldGermanXML(oProcessState.AdditionalData)
            'server data

            Dim oLocalData As clRowData = oDownConvertedData.Clone()
            For Each o As FieldMap.Entry In oServerData.Fields
                If Not o.FieldID.EndsWith("999") AndAlso Not o.FieldID.EndsWith("000") Then
                    oLocalData.SetFieldData(oServerData.FieldData(o, Nothing))
                End If
            Next

            ucRecordMerge.EditResultEnables = True
            ucRecordMerge.ShowConflict(New clMergeConflict(DataBlock, oDownConvertedData, oLocalData, clMergeConflict.enConflictType.enMergeForChangeRequest))

            'hier muss jetzt ein Merge Form angezeigt werden
            'mit dem Unterschieden und Vorschlägen als Default Auswahlkriterium;
            '- Wenn die actionShowCheckModifyNext hat, dann kann es keine geänderten Daten geben und in diesem Fall sind einfach die neuen vom Server zu nehmen. Man kann hier auch die Dialogbox nicht anzeigen, oder aber die geänderten Felder in einer Auflistung, ohne dass die Möglichkeit besteht, die Daten zu verwerfen.
            '- Wenn die actionDiscard haben, dann kann es auch geänderte Daten geben. Hier sollte von den Client die Möglichkeit bestehen, die eigenen Daten zu behalten.
            '- Es kann hier sein, dass ggf. 2 Actions in einem Schritt vorhanden sind. 
            Dim nPossibleActions As Integer = 0
            For Each oPossibleAction As clProcessAction In moProcess.CurrentStep.PossibleActions
                If oPossibleAction.ExternalCondition AndAlso oPossibleAction.CheckExternalConditions(moProcessState) Then
                    'Aktionsknöfe
                    Dim oButton As MimevelControlsButton
                    If nPossibleActions = 0 Then
                        oButton = btnAcceptChanges
                    Else
                        'add Button
                        oButton = New MimevelControlsButton()
                        With oButton
                            .Location = New Point(btnAcceptChanges.Left + (nPossibleActions * (btnAcceptChanges.Width + 4)), btnAcceptChanges.Top)
                            .Size = btnAcceptChanges.Size
                            .Name = "Button" & CStr(nPossibleActions)
                        End With
                        AddHandler oButton.Click, New System.EventHandler(AddressOf btnAcceptChanges_Click)
                        Controls.Add(oButton)
                    End If
                    If Not String.IsNullOrEmpty(oPossibleAction.AddAttributes) AndAlso oPossibleAction.AddAttributes.Contains("DISCARD") Then
                        oButton.DialogResult = DialogResult.No
                    Else
                        oButton.DialogResult = DialogResult.OK
                    End If
                    oButton.Text = Coalesce(oPossibleAction.Value, oPossibleAction.Name)
                    oButton.Tag = oPossibleAction.ID
                    nPossibleActions += 1
                End If
            Next
            Dim oResultClicked = ShowDialogWithPos(oParentControl.FindForm)
            If oResultClicked = DialogResult.OK _
            AndAlso moMergeResult.Row IsNot Nothing _
            AndAlso mstrClickedActionId IsNot Nothing Then
                'Arbeitsschritte durchführen
                moProcess.CurrentStep = WorkSteps(moProcess.CurrentStep, mstrClickedActionId)
                'neuen versionsstand resp. RowData in DB speichern
                moMergeResult.Row.Save(DataBlock)
            ElseIf oResultClicked = DialogResult.No Then
                'die eigenen Daten sind beim Merge (gegen die zentralen Daten) verworfen worden
                'nur Arbeitsschritte durchführen
                moProcess.CurrentStep = WorkSteps(moProcess.CurrentStep, mstrClickedActionId)
            End If
        Else
            'keine target gefunden
            ShowInfo(_T(""), _T(""))
        End If

        'abschließen, falls gegeben
        RaiseEvent DialogClose(Me, oLock)
    End Sub

    Public Sub RaiseDialogClose() Implements clProcess.IWiedervorlage.RaiseDialogClose
        Close()
    End Sub

    Private Shared Function WorkSteps(oCurrentStep As clProcessStep, strActionId As String) As clProcessStep
        Dim oTransition As clProcessTransition = oCurrentStep.InitTransition(strActionId)

        If oTransition.Action.CheckExternalConditions(oCurrentStep.State) Then
            'ExternalConditions erfüllt
            If oTransition.Archive IsNot Nothing Then
                oTransition.Archive.InBound = True
            End If
            oTransition.Description = _T("")

            '''''''''''''''''''''''''
            'eCallCenter-Sonderlösung
            '''''''''''''''''''''''''
            Select Case oTransition.Action.ActionType
                Case clProcessAction.enActionType.report
                    oTransition.Action.ExecuteActionPrint(oCurrentStep.State, CurrentPrinter, CurrentArchiveReport, True, Nothing, False, Nothing)
            End Select
            oTransition.ExecuteAction()

            Dim oResultingTransition As clProcessTransition = oTransition.FinalizeTransition
            If oResultingTransition.NextStep IsNot Nothing Then
                oCurrentStep = oResultingTransition.NextStep
            End If
        Else
            'ExternalConditions nicht erfüllt !!!
            ShowError(_TF("frmWiedervorlageCallCenterUI: Fehlerhafte Konfiguration bei Prozess {0}. Die Action {1} hat falsche Attribute für die direkte Ausführung.", oCurrentStep.ProcessID, strActionId))
        End If
        Return oCurrentStep
    End Function

#End Region

#Region " Dialog - Handling "

    Private Sub btnAcceptChanges_Click(sender As Object, e As System.EventArgs) Handles btnAcceptChanges.Click
        moMergeResult = ucRecordMerge.GetResult()
        'moMergeResult.Row ist das Referenzfeld, das kopiert werden soll (entweder Server Daten oder lokale Daten)
        mstrClickedActionId = MakeText(DirectCast(sender, Windows.Forms.Button).Tag)
    End Sub

#End Region

End Class
