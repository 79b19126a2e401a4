''' <summary>
''' Scan-Manager: liest die gescannten Dateien (und per E-Mail eingegangene Scans) aus dem
''' Eingangsverzeichnis, erkennt die Barcodes und legt die Dokumente im Archiv beim erkannten
''' Datensatz ab.
''' </summary>
Public Class frmScanManager
    Inherits frmManagedForm

    ''' <summary>
    ''' The one queue behind this window, bound as the grid's data source, so every listing, fetch
    ''' and processing step the handlers start reads from and writes to it.
    ''' </summary>
    Private ReadOnly moQueue As New clDMSTools.clScanQueue

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        InitializeComponent()
        grdJobs.DataSource = moQueue
        txtInbox.Text = Settings.DBProps.InboxPath.FixedPathValue
        TranslateControl(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The first listing waits for OnShown, after the constructor has put the configured inbox
        ' path into txtInbox.
        moQueue.ScanDir(txtInbox.Text)
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        moQueue.ScanDir(txtInbox.Text)
    End Sub

    Private Sub cmdFetchMails_Click(sender As Object, e As EventArgs) Handles cmdFetchMails.Click
        Try
            moQueue.FetchEMails(txtInbox.Text, New clProgressCallback(1))
        Catch ex As Exception
            ShowError(ex)
        End Try
        ' ScanDir runs after the Try block, so the list is read again whether or not fetching the
        ' mails failed.
        moQueue.ScanDir(txtInbox.Text)
    End Sub

    Private Sub cmdProcess_Click(sender As Object, e As EventArgs) Handles cmdProcess.Click
        Try
            Using SetHourglass(Me)
                ' The progress total is the queue's count but at least 1, e.g. 0 entries give 1
                ' and 5 entries give 5; the Using block resets the hourglass even when WorkQueue
                ' throws.
                moQueue.WorkQueue(DataBlock, New clProgressCallback(Math.Max(1, moQueue.Count)))
            End Using
        Catch ex As Exception
            ShowError(ex)
        End Try
        ' As after fetching, the inbox is listed again whether processing succeeded or failed.
        moQueue.ScanDir(txtInbox.Text)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub
End Class
