''' <summary>
''' Synchronisation mit dem Sync-Server: zeigt die Aufgaben der Standard-Sync-Kette (nach der Sammelprüfung
''' vorausgewählt), synchronisiert die angehakten im Hintergrund und meldet den Stand je Aufgabe.
''' </summary>
Public Class frmSync

    ''' <summary>
    ''' Built in Load; each task keeps its ListViewItem, so progress reports can update the task's
    ''' own row.
    ''' </summary>
    Private moTasks As clSyncSystem.clSyncTaskList
    ''' <summary>
    ''' WithEvents attaches the handlers to every new instance that btnStart assigns.
    ''' </summary>
    Private WithEvents moSync As clSyncSystem

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, True)
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Synchronisation", Nothing)
        Initialized = True
    End Sub

    Private Sub frmSync_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Cursor = Cursors.WaitCursor
        Try
            moTasks = clSyncSystem.clSyncTaskList.GetDefaultSyncChain(DataBlock)
            ' SyncPeek runs only when the setting is on, and before the rows are built.
            If Settings.DBProps.UseSyncPeek.Value Then mdEService.SyncPeek(DataBlock, moTasks.ToArray())
            lvTasks.BeginUpdate()
            For Each oTask As clSyncSystem.SyncTask In moTasks
                Dim strTable As String = oTask.TableID
                ' The column shows the table ID, followed by the friendly name when TableMap knows
                ' the table.
                If TableMap.ContainsKey(oTask.TableID) Then strTable &= " " & TableMap(oTask.TableID).FriendlyName
                oTask.ListViewItem = New ListViewItem({strTable, oTask.Owner, oTask.Action.ToString(), If(oTask.CanSkip(), _T("Übertragung unnötig.", Nothing), "")})
                ' Tasks that CanSkip are still listed but unchecked; the user can check them
                ' again.
                oTask.ListViewItem.Checked = Not oTask.CanSkip()
                lvTasks.Items.Add(oTask.ListViewItem)
            Next
        Finally
            lvTasks.EndUpdate()
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' Only checked tasks are synchronised; with none checked, the click does nothing.
        Dim oChecked As clSyncSystem.clSyncTaskList = moTasks.GetChecked()
        If oChecked.Count = 0 Then Return
        ' Every start creates a new clSyncSystem for the tasks checked at that moment.
        moSync = New clSyncSystem(DataBlock, oChecked, True)
        btnStart.Enabled = False
        ' While the sync runs, the close button cancels instead of closing.
        btnClose.Text = _T("Abbrechen", Nothing)
        prgSync.Value = 0
        moSync.RunWorkerAsync()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        If moSync IsNot Nothing AndAlso moSync.IsBusy Then
            ' CancelAsync only asks the worker to stop; RunWorkerCompleted then restores the
            ' buttons.
            moSync.CancelAsync()
        Else
            Close()
        End If
    End Sub

    Private Sub moSync_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles moSync.ProgressChanged
        Dim oReport As clSyncSystem.clStatusReport = TryCast(e.UserState, clSyncSystem.clStatusReport)
        If oReport Is Nothing Then Return
        ' Clamped to the bar's range so that out-of-range percentages cannot make the bar throw.
        prgSync.Value = Math.Max(prgSync.Minimum, Math.Min(prgSync.Maximum, e.ProgressPercentage))
        If oReport.Task IsNot Nothing AndAlso oReport.Task.ListViewItem IsNot Nothing Then
            ' Index 3 is the status column filled in Load.
            oReport.Task.ListViewItem.SubItems(3).Text = oReport.Status
            ' Finished tasks are unchecked, so starting again leaves them out.
            If oReport.Done Then oReport.Task.ListViewItem.Checked = False
        End If
        ' Der Zeilenzähler des Imports wird nur in der Liste gezeigt, nicht protokolliert.
        If oReport.Task Is Nothing OrElse Not IsNumeric(oReport.Status) Then
            txtLog.AppendText(Now.ToString("T") & "  " & If(oReport.Task IsNot Nothing, oReport.Task.TableID & "/" & oReport.Task.Owner & ": ", "") & oReport.Status & vbNewLine)
        End If
    End Sub

    Private Sub moSync_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles moSync.RunWorkerCompleted
        ' A failure is written to the log and also shown; the buttons are restored in every case.
        If e.Error IsNot Nothing Then
            txtLog.AppendText(Now.ToString("T") & "  " & e.Error.Message & vbNewLine)
            ShowError(e.Error, _T("Die Synchronisation ist fehlgeschlagen.", Nothing), True)
        End If
        btnStart.Enabled = True
        btnClose.Text = _T("Schließen", Nothing)
    End Sub

End Class
