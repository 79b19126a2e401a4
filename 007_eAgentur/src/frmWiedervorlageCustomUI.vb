''' <summary>
''' Shows a follow-up dialog for a process state, or hands the state to a case editor instead, and
''' reports closing through DialogClose. ShowActionDialog stores the process, state and lock, then
''' chooses a path. States targeting table "7R", or belonging to the configured case-management
''' process, open a clCase editor whose close callback raises DialogClose. Any other state fills
''' this custom form. On FormClosed, an OK result saves when ShowOKCancel is set, and DialogClose
''' then fires with the stored lock.
''' </summary>
Public Class frmWiedervorlageCustomUI
    Inherits frmCustomFormDialog
    Implements clProcess.IWiedervorlage

    Public Process As clProcess
    Public ProcessState As clProcessState
    ''' <summary>
    ''' Not used here except to pass it back with DialogClose, so whoever handles that event gets
    ''' the lock it handed in.
    ''' </summary>
    Public [Lock] As clSessionInfo.clLockAction

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)

    End Sub

    Public Event DialogClose As clProcess.IWiedervorlage.DialogCloseEventHandler Implements clProcess.IWiedervorlage.DialogClose

    Public Sub ShowActionDialog(oParentControl As Control, oProcess As clProcess, oProcessState As clProcessState, [oLock] As clSessionInfo.clLockAction) Implements clProcess.IWiedervorlage.ShowActionDialog
        Me.Process = oProcess
        Me.ProcessState = oProcessState
        Me.Lock = oLock
        If oProcessState.TargetTableID = "7R" Then
            Dim c As New clCase(Me.DataBlock, Me.DataBlock.QueryRow(oProcessState.Target, False))
            c.ShowEditDialog(Me, False, Sub(f, o) RaiseEvent DialogClose(Me, Lock), oLock)
        ElseIf oProcess.Key = Settings.DBProps.CaseManagementProcessID.Value Then
            ' The case row comes from the state's SequenceID in the CA table, not from its Target.
            Dim c As New clCase(Me.DataBlock, Me.DataBlock.QueryRow(New clRowIdentifier(oProcessState.SequenceID, xtbl.CA.Table), False))
            c.ShowEditDialog(Me, False, Sub(f, o) RaiseEvent DialogClose(Me, Lock), oLock)
        Else
            ShowAndFill(oProcessState.Target)
        End If
    End Sub

    Public Sub New(oDatablock As clDataBlock, strCFName As String)

        MyBase.New(oDatablock, strCFName, "Wiedervorlage")
    End Sub

    Public Sub RaiseDialogClose() Implements clProcess.IWiedervorlage.RaiseDialogClose
        ' A form named "Case_Allgemein" stays open here, so no save or DialogClose follows from
        ' this call.
        If CustomForm = "Case_Allgemein" Then Exit Sub
        Me.Close()
    End Sub

    Private Sub frmWiedervorlageCustomUI_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Closing without OK skips saving, but DialogClose below still fires.
        If DialogResult = DialogResult.OK AndAlso ShowOKCancel Then
            Me.Save()
        End If

        RaiseEvent DialogClose(Me, Lock)
    End Sub

End Class
