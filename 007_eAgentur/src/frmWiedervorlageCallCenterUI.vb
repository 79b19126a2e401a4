Imports Microsoft.VisualBasic
Imports OutputPro.Core

Partial Public Class frmWiedervorlageCallCenterUI
    Inherits frmManagedForm
    Implements clProcess.IWiedervorlage
    Public Event DialogClose As clProcess.IWiedervorlage.DialogCloseEventHandler Implements clProcess.IWiedervorlage.DialogClose
    Private Class ucActionRadio
        Inherits RadioButton
        Public ActionKey As String
        Public Terminates As Boolean
    End Class
    Private Class ucTodoButton
        Inherits CheckBox
        Public ActionKey As String
        Public StartProcess As String
        Public CommentNewProcess As String
    End Class
    Private ReadOnly Property Target As clRowIdentifier
        Get
            Return moProcessState.Target
        End Get
    End Property
    Private cmdAction As New List(Of Button)


    Private moProcessState As clProcessState
    Private moProcess As clProcess
    Private moAlarmDate As TimestampController
    Private moLock As clSessionInfo.clLockAction
    Private moCFChanges As New List(Of clRowData.clFieldData)

    ''' <summary>
    ''' Nachdem die Form fertig geladen ist alle Meldungen und Texte nochmal von der lokalisierung "übersetzen".
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)

        SetTitle(_T(""))
    End Sub

    Private moRow As clRowData
    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, True)
        InitializeComponent()
        Initialized = True

        moAlarmDate = New TimestampController(ucAlarm, New IWindowlessTextBoxAdapter.ForTextBox(txtAlarm))
    End Sub

    ''' <summary>
    ''' Dialog initieren. Dabei die vorhandenen Prozessdaten anzeigen und die Aktionsbuttons erzeugen.
    ''' </summary>
    ''' <param name="oParentControl"></param>
    ''' <param name="oProcess"></param>
    ''' <param name="oProcessState"></param>
    ''' <remarks></remarks>
    Public Sub ShowActionDialog(ByVal oParentControl As Control, ByVal oProcess As clProcess, ByVal oProcessState As clProcessState, oLock As clSessionInfo.clLockAction) Implements clProcess.IWiedervorlage.ShowActionDialog
        moProcessState = oProcessState
        moProcess = oProcess
        moLock = oLock

        Dim strCaption As String = DataBlock.GetRecordCaption(Target)
        SetTitle(_TF(" - Callcenter - {0} - {1}", moProcess.CurrentStep.Name, strCaption))

        picIcon.Image = IconStore.GetImage(Target.Table.Icon, 48, clIconStore.enIconState.NormalIcon)

        radioOutbound.Checked = True

        RemoveActionButtons()
        For Each oAction As clProcessAction In moProcess.CurrentStep.PossibleActions
            ' Check if the action is only possible based on individual software and formula.
            If oAction.ExternalCondition AndAlso oAction.CheckExternalConditions(moProcessState) = True Then
                ' Check if action is start to DO or REACHED
                If oAction.TargetProcessStepID = oAction.ProcessStepID Then
                    AddToDoButton(oAction.Value, oAction.ID, oAction.StartProcessID)
                Else
                    ' Normal processing
                    AddActionButton(oAction.Value, oAction.ID, oAction.TargetProcessStepID)
                End If
            End If
        Next
        txtSubject.Text = moProcessState.Reason
        txtDescription.Text = ""
        txtAttribute.Text = moProcessState.Attributes
        moAlarmDate.Timestamp = moProcessState.AlarmDate

        lbCreator.Text = moProcess.CurrentStep.Name & vbNewLine & strCaption

        cfCustomer.LoadXML(DataBlock, "Callcenter_Allgemein", Target.Table.TableID)
        ContainerLeft.Panel1.AutoScrollMinSize = cfCustomer.NeededScaledSize

        cfHistory.LoadXML(DataBlock, "Callcenter_Historie", Target.Table.TableID)
        ContainerLeft.Panel2.AutoScrollMinSize = cfHistory.NeededScaledSize

        ' Alle Steuerelemente auf der Form mit Daten füllen.
        ' FillControls nur noch für DockPanel mit Eingabedaten aufrufen.
        ' Und LoadXML für den Container ContainerLeft.Panel2,
        ' in dem alle angezeigte Daten liegen
        DataBlock.FillControls(ContainerMain.Panel1.Controls, clDataBlock.enFillMode.enFillAll, Target)
        DataBlock.FillControls(ContainerLeft.Panel2.Controls, clDataBlock.enFillMode.enFillAll, Target)

        moRow = DataBlock.GetRow(Target, False, False).Clone

        Validator.ValidationResult = New clControlValidatorResult(clControlValidatorResult.enValidationResult.enNotChecked)
        cmdSave.Enabled = False
        ucUser.Enabled = False
        ShowDialogWithPos(oParentControl.FindForm())
    End Sub

    ''' <summary>
    ''' Alle akt. Aktionsbuttons entfernen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveActionButtons()
        pnlActionFlow.Controls.Clear()
        pnlTodoFlow.Controls.Clear()
    End Sub

    ''' <summary>
    ''' Einen Aktionsbutton hinzufügen.
    ''' </summary>
    ''' <param name="strCaption">Beschriftung des Buttons</param>
    ''' <param name="strKey">Key in der Listentabelle</param>
    ''' <remarks></remarks>
    Private Sub AddActionButton(ByVal strCaption As String, ByVal strKey As String, ByVal strTargetProcessStepID As String)
        Dim oActionRadio As New ucActionRadio
        oActionRadio.ActionKey = strKey
        oActionRadio.Terminates = clProcessStep.IsTerminateStep(strTargetProcessStepID, DataBlock)
        oActionRadio.Text = strCaption
        oActionRadio.Width = pnlActionFlow.ClientSize.Width \ 2
        oActionRadio.Margin = New Padding(3, 0, 0, 0)
        pnlActionFlow.Controls.Add(oActionRadio)
        AddHandler oActionRadio.CheckedChanged, AddressOf cmdAction_CheckedChanged
    End Sub

    Private Sub AddToDoButton(ByVal strCaption As String, ByVal strKey As String, ByVal strProcessID As String)
        Dim oTodoButton As New ucTodoButton
        oTodoButton.ActionKey = strKey
        oTodoButton.Text = strCaption
        oTodoButton.StartProcess = strProcessID
        oTodoButton.Width = pnlActionFlow.ClientSize.Width \ 2
        oTodoButton.Margin = New Padding(3, 0, 0, 0)
        pnlTodoFlow.Controls.Add(oTodoButton)
        AddHandler oTodoButton.CheckedChanged, AddressOf cmdToDo_CheckedChanged
    End Sub

    ''' <summary>
    ''' Button für Aktion gedrückt
    ''' </summary>
    ''' <param name="eventSender">The WinForms.Button that was clicked .</param>
    ''' <param name="eventArgs">An empty EventArgs structure.</param>
    ''' <remarks>Bei Terminationsschritten die Planung der nächsten Bearbeitung sperren.
    ''' Bei anderen Schritten nur die Eingabe aktivieren</remarks>
    Private Sub cmdAction_CheckedChanged(eventSender As Object, eventArgs As EventArgs)
        Dim oSender As ucActionRadio = eventSender
        Dim strAction As String = oSender.ActionKey

        cmdSave.Enabled = oSender.Checked
        frSchedule.Enabled = Not oSender.Terminates

        ' get initial user
        Dim oTransInit = moProcess.CurrentStep.InitTransition(strAction)
        Dim strTag As String = "list,98"
        Dim arrRecipients As String() = clProcessStep.PossibleRecipients(DataBlock, oTransInit)
        If arrRecipients.Length > 0 Then strTag &= "|listfilter,98000," & String.Join(",", arrRecipients)
        ucUser.Tag = strTag

        DataBlock.FillControlList(ucUser, ucUser.Extension.TagHandler, Nothing)
        ucUser.SelectedKey = If(oTransInit.NextStep Is Nothing, Nothing, oTransInit.NextStep.State.Recipient)

        ucUser.Enabled = True
    End Sub

    Private Sub cmdToDo_CheckedChanged(eventSender As Object, eventArgs As EventArgs)
        ' Diesen Schalter sperren wenn die Aktion "gelöst" angeklickt wurde.
        ' In diesem Fall zeigt der Aktionsknopf nicht mehr an, dass er beim Speichern
        ' gedrückt wird!!!

        Dim cmbAction = CType(pnlActionFlow.Controls(0), ucActionRadio)
        cmbAction.Enabled = GetToDos.Count = 0

        Dim oTodo As ucTodoButton = eventSender
        If cmbAction.Checked = True Then
            ' "Gelöst" gedrückt: Abbrechen, entschemmen
            cmbAction.Checked = False
            cmdSave.Enabled = False
        ElseIf oTodo.Checked = True AndAlso IsNotEmpty(oTodo.StartProcess) Then
            ' Dialog Kommentar zum neuen Prozess abfragen
            ' Es dürfen nur Prozesse gestartet werden, wenn eine Kontaktmöglichkeit für
            ' die betroffenen Personen vorhanden ist
            If clProcess.CheckStartProcessPossible(DataBlock, oTodo.StartProcess, moRow.Identifier) Then
                Dim oForm As New frmCustomFormDialog(DataBlock, "Callcenter_ArbeitsAuftrag", _T(""), "", True, False, Nothing, False, False)
                Dim oFormData = New Dictionary(Of String, Object)()
                oFormData("Comment") = oTodo.CommentNewProcess
                If oForm.ShowAndFill(moRow.Identifier, True, oFormData, Me) = DialogResult.OK Then
                    oTodo.CommentNewProcess = MakeText(oForm.GetControlData("Comment"))
                    ttToolTip.SetToolTip(oTodo, oTodo.CommentNewProcess)
                Else
                    ' Abgebrochen!
                    oTodo.Checked = False
                End If
            Else
                ' Meldung Prozess kann nicht gestartet werden
                ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
                oTodo.Checked = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' Dialog bestätigen. Aktion ausführen
    ''' </summary>
    ''' <param name="eventSender">The WinForms.Button that was clicked .</param>
    ''' <param name="eventArgs">An empty EventArgs structure.</param>
    ''' <remarks></remarks>
    Private Sub cmdSave_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdSave.Click
        Dim strAction As String = ""

        For Each ctl In pnlActionFlow.Controls
            Dim chk As ucActionRadio = ctl
            If chk.Checked Then
                strAction = chk.ActionKey
                Exit For
            End If
        Next


        If Not String.IsNullOrEmpty(strAction) Then
            ' Save customer data
            If moCFChanges.Count > 0 Then DataBlock.SaveForms({ContainerMain.Panel1}, Target, Nothing, False, Nothing)


            moProcessState.Reason = txtSubject.Text

            Dim strDirectionText As String = ""
            If radioInbound.Checked Then strDirectionText = "eingehendes Telefonat"
            If radioOutbound.Checked Then strDirectionText = "ausgehendes Telefonat"
            If radioNE.Checked Then strDirectionText = "nicht erreicht"

            moProcessState.Description = strDirectionText & vbNewLine & txtDescription.Text
            ' Liste mit allen gecheckten ToDos erzeugen
            Dim lstToDos = GetToDos()
            ' Hauptaktion hinzufügen
            lstToDos.Add({strAction, moProcessState.Description})

            ' Schritt(e) anwenden
            moProcess.CurrentStep = WorkSteps(moProcess.CurrentStep, _
                                              strAction, _
                                              lstToDos, _
                                              radioInbound.Checked, _
                                              moAlarmDate.Timestamp, _
                                              ucUser.SelectedKey)
            RaiseDialogClose()
        End If
    End Sub
    ''' <summary>
    ''' Schritt durchführen und rekursiv weitere Schritt ausführen.
    ''' </summary>
    ''' <param name="oCurrentStep"></param>
    ''' <param name="strCompletedAction"></param>
    ''' <param name="arrItems">Array von String-Arrays, die ActionKey und Kommentar enthalten</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function WorkSteps(ByVal oCurrentStep As clProcessStep, ByVal strCompletedAction As String, ByVal arrItems As List(Of String()), bInbound As Boolean, ByVal dAlarmDate As Nullable(Of DateTime), ByVal strRecipient As String) As clProcessStep
        ' Die Ausgelöste Aktion entspricht dem ersten Element des Arrays
        ' Darauf folgende Aktionen sind Aktionen die ausgelöst werden sollen
        ' Diese müssen nicht mit der Haupaktion über einstimmen
        ' WF-Phasen
        For Each arrItem As String() In arrItems
            ' Da der Prozess durch aktion #0 selbst geändert wird, muss dies bei jeder Aktion neu initialisiert werden
            Dim oTransition As clProcessTransition = oCurrentStep.InitTransition(arrItem(0))
            If oTransition.Action.CheckExternalConditions(oCurrentStep.State) Then
                If oTransition.Archive IsNot Nothing Then
                    oTransition.Archive.InBound = bInbound
                End If
                oTransition.Description = arrItem(1)
                If oTransition.NextStep IsNot Nothing AndAlso strCompletedAction = arrItem(0) Then
                    oTransition.NextStep.State.AlarmDate = dAlarmDate

                    ' get current user from dialog
                    oTransition.NextStep.State.Recipient = strRecipient
                End If
                Select Case oTransition.Action.ActionType
                    Case clProcessAction.enActionType.report
                        Dim strCurrentPrinter As String = CurrentPrinter
                        Dim bCurrentArchiveReport As Boolean = CurrentArchiveReport
                        oTransition.Action.ExecuteActionPrint(oCurrentStep.State, strCurrentPrinter, bCurrentArchiveReport, True, Nothing, False, Nothing)
                End Select
                oTransition.ExecuteAction()
                Dim oNewTransition = oTransition.FinalizeTransition()
                If oNewTransition.NextStep IsNot Nothing Then
                    oCurrentStep = oNewTransition.NextStep
                End If
            Else
                ShowError(_TF("frmWiedervorlageCallCenterUI: Fehlerhafte Konfiguration bei Prozess {0}. Die Action {1} hat falsche Attribute für die direkte Ausführung.", oCurrentStep.ProcessID, arrItem(0)))
            End If
        Next

        Return oCurrentStep
    End Function

    Private Function GetToDos() As List(Of String())
        Dim lstToDos As New List(Of String())
        For Each oTodo As ucTodoButton In pnlTodoFlow.Controls
            If oTodo.Checked Then
                ' Dann noch alle anderen gecheckten Todos durchgehen und hinzufügen

                lstToDos.Add({oTodo.ActionKey, oTodo.CommentNewProcess})
            End If
        Next
        Return lstToDos

    End Function

    ''' <summary>
    ''' Dialog abbrechen. Keine Aktion ausführen. Dialog schließen
    ''' </summary>
    ''' <param name="sender">The WinForms.Button that was clicked .</param>
    ''' <param name="e">An empty EventArgs structure.</param>
    ''' <remarks></remarks>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        If moCFChanges.Count > 0 AndAlso ShowInfo(_T(""), _T(""), Nothing, Nothing, {_T(""), _T("")}) = 2000 Then
            ' Abbrechen ausgewählt
            Return
        End If

        RaiseDialogClose()
    End Sub

    ''' <summary>
    ''' Schließen des Dialogs und der eventuell angezeigten Funktionsleiste
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RaiseDialogClose() Implements clProcess.IWiedervorlage.RaiseDialogClose
        Me.Close()
    End Sub

    ''' <summary>
    ''' Event feuern wenn daten  im right panel geändert wurden.
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cfCustomer_EA_Changed(ByVal Sender As Object, ByVal e As clRowData.clFieldData) Handles cfCustomer.EA_Changed
        Dim strMessage As String = "Geänderte Daten werden gespeichert wenn Sie OK klicken."
        For i As Integer = moCFChanges.Count - 1 To 0 Step -1
            Dim oChangedField As clRowData.clFieldData = moCFChanges(i)
            If oChangedField.FieldID = e.FieldID Then moCFChanges.RemoveAt(i) ' remove old changes to this field
        Next
        moCFChanges.Add(e)
        For i As Integer = moCFChanges.Count - 1 To 0 Step -1
            Dim oChangedField As clRowData.clFieldData = moCFChanges(i)
            If String.Equals(oChangedField.Text, moRow.FieldData(oChangedField.FieldID, Nothing).Text) Then
                moCFChanges.RemoveAt(i) ' remove changes not changed in end
            End If
        Next
        For Each oChange As clRowData.clFieldData In moCFChanges
            strMessage &= vbNewLine & mdGlobals.FieldMap(oChange.FieldID).FriendlyHeader & "(" & oChange.FieldID & ") = " & If(oChange.FormattedText.Length > 128, oChange.FormattedText.Left(125) & "...", oChange.FormattedText)
        Next
        If moCFChanges.Count = 0 Then
            Validator.ValidationResult = New clControlValidatorResult(clControlValidatorResult.enValidationResult.enNotChecked) ' trigger event to save ucontrols state
        Else
            Validator.ValidationResult = New clControlValidatorResult(strMessage, clControlValidatorResult.enValidationResult.enInfo) ' trigger event to save ucontrols state
        End If
    End Sub

    ''' <summary>
    ''' Positionen abspeichern beim Schließen des Fensters.
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Form_Closing(ByVal Sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        mdFormPosition.SaveSplitter(ContainerLeft, Me, Me.ContainerLeft.Name)
        mdFormPosition.SaveSplitter(ContainerMain, Me, Me.ContainerMain.Name)
        RaiseEvent DialogClose(Me, moLock)
    End Sub

    Private Sub frmWiedervorlageCallCenterUI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mdFormPosition.LoadSplitter(ContainerLeft, Me, Me.ContainerLeft.Name)
        mdFormPosition.LoadSplitter(ContainerMain, Me, Me.ContainerMain.Name)
    End Sub

    Private Sub chkImmediate_CheckedChanged(sender As Object, e As EventArgs) Handles chkImmediate.CheckedChanged
        moAlarmDate.Timestamp = Now
        moAlarmDate.Enabled = Not chkImmediate.Checked
    End Sub
End Class
