''' <summary>
''' Versandzeitpunkt für Uploads ins Online-Archiv: sofort oder später zu einem Datum. Eine Instanz
''' je Prozess (mdGlobals.GetArchiveSendForm); der Druckauftrag liest bSendLater und dSendDate.
''' </summary>
Public Class frmArchiveSendForm
    Inherits Form

    Public bSendLater As Boolean
    Public dSendDate As Date = Today

    Public Sub New()
        InitializeComponent()
        dtpSendDate.Value = dSendDate
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        bSendLater = chkSendLater.Checked
        dSendDate = dtpSendDate.Value.Date
    End Sub

    Private Sub chkSendLater_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendLater.CheckedChanged
        dtpSendDate.Enabled = chkSendLater.Checked
    End Sub
End Class
