''' <summary>
''' E-Mail-Spooler: die gespoolten E-Mails je Status (Freigabe erforderlich, bereit, Fehler,
''' abgeschlossen). Gewählte E-Mails können freigegeben, bereite E-Mails versendet werden.
''' </summary>
Public Class frmEMailSpoolerDialog
    Implements clEBriefBase.IProgressReport

    ''' <summary>
    ''' Tab index maps to these statuses: 0 approval pending, 1 ready (Local), 2 error, 3 finished;
    ''' an unselected tab (-1) falls back to the first.
    ''' </summary>
    Private ReadOnly moTypes As clEMailSpooler.BatchStatusType() = {clEMailSpooler.BatchStatusType.AcceptancePending, clEMailSpooler.BatchStatusType.Local, clEMailSpooler.BatchStatusType.Error, clEMailSpooler.BatchStatusType.Finished}
    ''' <summary>
    ''' Replaced on every refresh rather than cleared, so no columns of the previously shown status
    ''' remain.
    ''' </summary>
    Private moEntries As DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        RefreshEntries()
    End Sub

    Private ReadOnly Property SelectedType As clEMailSpooler.BatchStatusType
        Get
            Return moTypes(Math.Max(0, tabStatus.SelectedIndex))
        End Get
    End Property

    ''' <summary>Lädt die Liste des gewählten Status neu; die Spalten hängen vom Status ab.</summary>
    Private Sub RefreshEntries()
        grdEntries.Parent = tabStatus.SelectedTab
        moEntries = New DataTable
        clEMailSpooler.UpdateElementsList(moEntries, SelectedType)
        grdEntries.DataSource = moEntries
        ' SP_OBJ holds the spool entry object behind each row; it stays hidden but is read back by
        ' btnApprove.
        grdEntries.Columns("SP_OBJ").Visible = False
        ' Approval is offered only on the pending tab, and sending only on the ready tab.
        btnApprove.Enabled = SelectedType = clEMailSpooler.BatchStatusType.AcceptancePending
        btnSend.Enabled = SelectedType = clEMailSpooler.BatchStatusType.Local
    End Sub

    Private Sub tabStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabStatus.SelectedIndexChanged
        RefreshEntries()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RefreshEntries()
    End Sub

    ''' <summary>Gibt die gewählten E-Mails zum Versand frei.</summary>
    Private Sub btnApprove_Click(sender As Object, e As EventArgs) Handles btnApprove.Click
        Try
            For Each oRow As DataGridViewRow In grdEntries.SelectedRows
                ' Each row's hidden SP_OBJ cell gives its entry, which is saved one at a time. An
                ' error stops the loop with the earlier rows already saved, and the reload after
                ' the Try then shows their new status.
                Dim oEntry = DirectCast(DirectCast(oRow.DataBoundItem, DataRowView)("SP_OBJ"), clEMailSpooler.clEMailSpoolEntry)
                oEntry.JobStatus = clEMailSpooler.c_strConstJobStatusEMail_110_ReadyForSending
                oEntry.Save()
            Next
        Catch ex As Exception
            ShowError(ex)
        End Try
        RefreshEntries()
    End Sub

    ''' <summary>Versendet alle zum Senden bereiten E-Mails.</summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Try
            ' The form passes itself as the progress report, so the sender writes its counts into
            ' the status label.
            clEMailSpooler.Instance.SubmitSpooledDocuments(Me)
        Catch ex As Exception
            ShowError(ex)
        End Try
        RefreshEntries()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ReportProgress(progress As Integer, total As Integer, Optional text As String = Nothing) Implements clEBriefBase.IProgressReport.ReportProgress
        ' Without text the label shows the counts; for example, progress 3 of total 10 shows "3 /
        ' 10".
        lblStatus.Text = If(text, $"{progress} / {total}")
        ' Refresh repaints the label at once instead of waiting for the next paint.
        lblStatus.Refresh()
    End Sub

    Private Sub Finished() Implements clEBriefBase.IProgressReport.Finished
        lblStatus.Text = ""
    End Sub

    Private ReadOnly Property IsCanceled As Boolean Implements clEBriefBase.IProgressReport.IsCanceled
        Get
            ' The dialog offers no cancel, so this report never asks a running send to stop.
            Return False
        End Get
    End Property
End Class
