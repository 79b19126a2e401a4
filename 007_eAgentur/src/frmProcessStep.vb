''' <summary>
''' Bestätigt einen Prozessübergang: zeigt Schritt, Aktion und Folgeschritt und lässt Bearbeiter,
''' Wiedervorlagedatum und Beschreibung des Folgeschritts festlegen.
''' </summary>
Public Class frmProcessStep

    Private ReadOnly moTransition As clProcessTransition

    Public Sub New(oDataBlock As clDataBlock, oTransition As clProcessTransition)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        moTransition = oTransition
        Me.Initialized = True
    End Sub

    ''' <summary>True, wenn der Übergang bestätigt wurde; die Angaben stehen dann im Zustand des Folgeschritts.</summary>
    Public Function Run() As Boolean
        SetTitle(_T("Prozessschritt"))
        With moTransition
            lblTransition.Text = _TF("{0} → {1} → {2}", .CurrentStep.Name, .Action.Name, .NextStep.Name)
            DataBlock.FillControlList(cboRecipient, New clTagHandler("list,98"), Nothing)
            cboRecipient.SelectedKey = If(IsNotEmpty(.NextStep.State.Recipient), .NextStep.State.Recipient, .NextStep.UserName)
            dtpSchedule.Value = If(.NextStep.State.ScheduleDate, Today)
            txtDescription.Text = If(IsNotEmpty(.Description), .Description, .CurrentStep.State.Description)
        End With
        mdLocalizer.TranslateControl(Me)

        If ShowDialog(GetRunningMainForm()) <> DialogResult.OK Then Return False
        With moTransition
            If IsNotEmpty(cboRecipient.SelectedKey) Then .NextStep.State.Recipient = cboRecipient.SelectedKey
            .NextStep.State.ScheduleDate = dtpSchedule.Value.Date
            .Description = txtDescription.Text
            .NextStep.State.Description = txtDescription.Text
        End With
        Return True
    End Function

End Class
