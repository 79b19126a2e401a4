''' <summary>
''' Einfache Bearbeitung eines Prozessschritts, eingebettet in ein Panel: zeigt Schritt, Grund und
''' Beschreibung der Wiedervorlage und je möglicher Aktion einen Knopf. Eine Aktion führt den
''' Übergang aus; danach oder mit "Schließen" meldet das Steuerelement DialogClose.
''' </summary>
Public Class ucWiedervorlageSimpleUI
    Implements clProcess.IWiedervorlage

    ''' <summary>
    ''' Set by ShowActionDialog and used by the button handlers. The lock is not released here; it
    ''' is handed back through DialogClose, whose receiver owns it.
    ''' </summary>
    Private moProcess As clProcess
    Private moLock As clSessionInfo.clLockAction

    Public Event DialogClose As clProcess.IWiedervorlage.DialogCloseEventHandler Implements clProcess.IWiedervorlage.DialogClose

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    Public Sub ShowActionDialog(oParentControl As Control, oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction) Implements clProcess.IWiedervorlage.ShowActionDialog
        moProcess = oProcess
        moLock = oLock
        lblStep.Text = oProcess.CurrentStep.Name & " – " & DataBlock.GetRecordCaption(oProcessState.Target)
        txtReason.Text = oProcessState.Reason & If(IsNotEmpty(oProcessState.Description), vbCrLf & oProcessState.Description, "")
        ' The dialog can be shown again: only buttons of earlier actions, tagged with a
        ' clProcessAction, are removed, and controls from the designer stay.
        For Each oOld In pnlActions.Controls.OfType(Of Control).Where(Function(c) TypeOf c.Tag Is clProcessAction).ToList
            pnlActions.Controls.Remove(oOld)
        Next
        For Each oAction As clProcessAction In oProcess.CurrentStep.PossibleActions
            ' An action with an external condition appears only if that condition holds for this
            ' state.
            If oAction.ExternalCondition AndAlso Not oAction.CheckExternalConditions(oProcessState) Then Continue For
            Dim btnAction As New MimevelControlsButton With {.Text = oAction.Value, .Tag = oAction, .AutoSize = True}
            AddHandler btnAction.Click, AddressOf btnAction_Click
            pnlActions.Controls.Add(btnAction)
        Next
        Dock = DockStyle.Fill
        oParentControl.Controls.Add(Me)
        mdLocalizer.TranslateControl(Me)
    End Sub

    Private Sub btnAction_Click(sender As Object, e As EventArgs)
        Try
            ' A failed action is shown as an error, and DialogClose is raised either way, so the
            ' lock still reaches the receiver.
            moProcess.CheckAction(False, CType(CType(sender, Control).Tag, clProcessAction))
        Catch ex As Exception
            ShowError(ex)
        End Try
        RaiseDialogClose()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        RaiseDialogClose()
    End Sub

    Public Sub RaiseDialogClose() Implements clProcess.IWiedervorlage.RaiseDialogClose
        RaiseEvent DialogClose(Me, moLock)
    End Sub

End Class
