''' <summary>
''' Führt einen Prozess der Wiedervorlage aus: StartProcessNow führt die sofort fälligen Übergänge aus,
''' Visible zeigt den Aktionsdialog des aktuellen Schritts in einem eigenen Fenster.
''' </summary>
Public Class clProcessRunner

    Public Enum enCancel
        ''' <summary> Schließen ohne Aktion speichert den Prozessstatus.</summary>
        enCancelAndSave
        ''' <summary> Schließen ohne Aktion speichert nichts.</summary>
        enCancelAndDontSave
    End Enum

    Public CancelMode As enCancel = enCancel.enCancelAndSave
    Public ReadOnly oApiProcess As clApiProcess

    Public Sub New(oDataBlock As clDataBlock, oProcess As clProcess)
        oApiProcess = New clApiProcess(Me, oDataBlock, oProcess)
    End Sub

    Public Class clApiProcess
        Private ReadOnly moRunner As clProcessRunner
        Private ReadOnly moDataBlock As clDataBlock
        Private ReadOnly moProcess As clProcess
        Private mfrmDialog As Form

        Friend Sub New(oRunner As clProcessRunner, oDataBlock As clDataBlock, oProcess As clProcess)
            moRunner = oRunner
            moDataBlock = oDataBlock
            moProcess = oProcess
        End Sub

        ''' <summary> Führt die sofort fälligen Übergänge des aktuellen Schritts ohne Rückfragen aus und gibt den Prozess zurück.</summary>
        Public Function StartProcessNow() As clProcess
            moProcess.CheckAction(True)
            Return moProcess
        End Function

        Public Property Visible As Boolean
            Get
                Return mfrmDialog IsNot Nothing
            End Get
            Set(value As Boolean)
                If Not value Then
                    mfrmDialog?.Close()
                ElseIf mfrmDialog Is Nothing AndAlso moProcess.CurrentStep?.State IsNot Nothing Then
                    ShowActionDialog()
                End If
            End Set
        End Property

        Private Sub ShowActionDialog()
            Dim oState As clProcessState = moProcess.CurrentStep.State
            Dim oStepBefore As clProcessStep = moProcess.CurrentStep
            Dim oUI As New ucWiedervorlageSimpleUI(moDataBlock)
            mfrmDialog = New Form With {.Text = moProcess.ProcessName, .StartPosition = FormStartPosition.CenterParent, .Size = New Size(600, 400)}
            AddHandler oUI.DialogClose, Sub() mfrmDialog?.Close()
            ' Ohne ausgeführte Aktion bleibt der Schritt derselbe: dann entscheidet CancelMode, ob der Status gespeichert wird.
            AddHandler mfrmDialog.FormClosed, Sub()
                                                  If moProcess.CurrentStep Is oStepBefore AndAlso moRunner.CancelMode = enCancel.enCancelAndSave Then oState.Save()
                                                  mfrmDialog = Nothing
                                              End Sub
            oUI.ShowActionDialog(mfrmDialog, moProcess, oState, Nothing)
            mfrmDialog.Show(GetRunningMainForm())
        End Sub
    End Class

End Class
