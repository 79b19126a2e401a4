''' <summary>
''' Kompakte Anzeige einer Wiedervorlage in der Wiedervorlagen-Leiste: Symbol, Name, Grund und
''' Ziel. "Bearbeiten" sperrt die Wiedervorlage und fordert den Aktionsdialog an (OpenActionDialog),
''' eine Schnellaktion führt die einzige Aktion des Schritts direkt aus (ActionFired), "×" blendet
''' die Wiedervorlage aus (Closed).
''' </summary>
Public Class ucWiedervorlageEasyView

    Public Event ActionFired(oSender As ucWiedervorlageEasyView)
    Public Event Closed(oSender As ucWiedervorlageEasyView)
    Public Event OpenActionDialog(oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction)

    Private ReadOnly moWV As clWiedervorlage

    Public Sub New(oDataBlock As clDataBlock, oWV As clWiedervorlage, bFullWidth As Boolean)
        MyBase.New(oDataBlock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        moWV = oWV
        picIcon.Image = oWV.Icon
        lblName.Text = oWV.Name
        lblReason.Text = oWV.ReasonForList
        If oWV.Target IsNot Nothing Then lblTarget.Text = oDataBlock.GetRecordCaption(oWV.Target)
        If bFullWidth Then Dock = DockStyle.Top
        btnEdit.Enabled = Not oWV.Closed AndAlso Not oWV.Locked
        btnQuickAction.Enabled = btnEdit.Enabled
    End Sub

    ''' <summary>Sperrt die Wiedervorlage für diesen Benutzer; Nothing, wenn sie gerade bearbeitet wird.</summary>
    Private Function LockWV() As clSessionInfo.clLockAction
        Dim oLock = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enWiedervorlage, moWV.Owner, moWV.Sequence)
        If oLock.LockAction(3) Then Return oLock
        ShowInfo(_T("Wiedervorlage"), _T("Die Wiedervorlage wird gerade bearbeitet."))
        Return Nothing
    End Function

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Dim oLock = LockWV()
        If oLock Is Nothing Then Return
        Try
            Dim oProcess As New clProcess(DataBlock, moWV.Key)
            RaiseEvent OpenActionDialog(oProcess, oProcess.CurrentStep.State, oLock)
        Catch ex As Exception
            oLock.ReleaseAction()
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>Führt die Aktion des Schritts aus, wenn er genau eine hat; sonst wie "Bearbeiten".</summary>
    Private Sub btnQuickAction_Click(sender As Object, e As EventArgs) Handles btnQuickAction.Click
        Dim oLock = LockWV()
        If oLock Is Nothing Then Return
        Try
            Dim oProcess As New clProcess(DataBlock, moWV.Key)
            Dim colActions = oProcess.CurrentStep.PossibleActions.Cast(Of clProcessAction).ToList
            If colActions.Count <> 1 Then
                RaiseEvent OpenActionDialog(oProcess, oProcess.CurrentStep.State, oLock)
                Return
            End If
            oProcess.CheckAction(False, colActions(0))
            oLock.ReleaseAction()
            RaiseEvent ActionFired(Me)
        Catch ex As Exception
            oLock.ReleaseAction()
            ShowError(ex)
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        RaiseEvent Closed(Me)
    End Sub

End Class
