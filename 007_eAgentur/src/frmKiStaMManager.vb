''' <summary>
''' Queue of the church-tax attribute queries (KiStAM) at the BZSt: the batches by state and the
''' persons of the selected batch. Sends the queued queries, fetches and processes the answers
''' and opens the access data.
''' </summary>
Public Class frmKiStaMManager
    Implements clEBriefBase.IProgressReport

    ''' <summary>
    ''' Both tables are kept and refilled in place by the spooler on each refresh.
    ''' </summary>
    Private ReadOnly mdtBatches As New DataTable
    Private ReadOnly mdtElements As New DataTable

    ''' <summary>
    ''' The open manager window, or Nothing; questions of the spooler are shown over it.
    ''' </summary>
    Public Shared ReadOnly Property Instance As frmKiStaMManager
        Get
            ' The first open window of this type, or Nothing when none is open.
            Return Application.OpenForms.OfType(Of frmKiStaMManager)().FirstOrDefault()
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        Text = _T("Kirchensteuermerkmale (KiStAM)")
        ' The combo holds the enum values, so SelectedItem can be cast back to the status.
        cboStatus.DataSource = [Enum].GetValues(GetType(clKiStAMSpooler.BatchStatusType))
    End Sub

    Private ReadOnly Property SelectedStatus As clKiStAMSpooler.BatchStatusType
        Get
            Return CType(cboStatus.SelectedItem, clKiStAMSpooler.BatchStatusType)
        End Get
    End Property

    ''' <summary>
    ''' Runs for the refresh button and for each status change; the spool object column is hidden,
    ''' then the persons of the selected batch are reloaded.
    ''' </summary>
    Private Sub RefreshBatches() Handles btnRefresh.Click, cboStatus.SelectedIndexChanged
        clKiStAMSpooler.UpdateBatchList(mdtBatches, SelectedStatus, Nothing)
        dgvBatches.DataSource = mdtBatches
        dgvBatches.Columns(clBaseSpooler.c_strColumnSpoolObject).Visible = False
        RefreshElements()
    End Sub

    Private Sub RefreshElements() Handles dgvBatches.SelectionChanged
        If dgvBatches.CurrentRow Is Nothing Then
            mdtElements.Clear()
        Else
            ' The batch is taken from the first cell of the current row and filtered by the same
            ' status; with no row, the person list is emptied.
            clKiStAMSpooler.UpdateElementsList(mdtElements, MakeText(dgvBatches.CurrentRow.Cells(0).Value), SelectedStatus)
        End If
        dgvElements.DataSource = mdtElements
        ' Checked first, since an emptied table may not contain that column.
        If dgvElements.Columns.Contains(clBaseSpooler.c_strColumnSpoolObject) Then dgvElements.Columns(clBaseSpooler.c_strColumnSpoolObject).Visible = False
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        ' The window is passed as the progress report for the sending.
        clKiStAMSpooler.Instance.SubmitSpooledDocuments(Me)
        RefreshBatches()
    End Sub

    Private Sub btnFetchResponses_Click(sender As Object, e As EventArgs) Handles btnFetchResponses.Click
        Try
            Using oDataBlock = clDataEngine.GetNewDataBlock("frmKiStaMManager")
                ' A data block of its own is used and disposed; responses are fetched, converted
                ' and then processed in that order, errors are shown, and the list is refreshed
                ' either way.
                Dim oManager As New clKiStAMManager(oDataBlock, clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing).KiStAvDL_AccountID)
                oManager.ProcessResponses(oManager.ProcessElma5Responses(oManager.FetchElma5Responses(Nothing)))
            End Using
        Catch ex As Exception
            ShowError(ex)
        End Try
        RefreshBatches()
    End Sub

    Private Sub btnConfiguration_Click(sender As Object, e As EventArgs) Handles btnConfiguration.Click
        clKiStAMManager.ShowConfiguration()
    End Sub

    Public Sub ReportProgress(progress As Integer, total As Integer, Optional text As String = Nothing) Implements clEBriefBase.IProgressReport.ReportProgress
        ' Maximum is at least 1 and the value is clamped: progress 12 of total 10 shows 10, a
        ' negative value shows 0.
        prgProgress.Maximum = Math.Max(total, 1)
        prgProgress.Value = Math.Min(Math.Max(progress, 0), prgProgress.Maximum)
        If text IsNot Nothing Then lblProgress.Text = text
        Application.DoEvents()
    End Sub

    Public Sub Finished() Implements clEBriefBase.IProgressReport.Finished
        prgProgress.Value = 0
        lblProgress.Text = ""
    End Sub

    Public ReadOnly Property IsCanceled As Boolean Implements clEBriefBase.IProgressReport.IsCanceled
        Get
            ' Always False: no running action can be cancelled from this window.
            Return False
        End Get
    End Property

End Class
