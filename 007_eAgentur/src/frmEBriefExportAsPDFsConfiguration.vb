''' <summary>
''' Zielordner für "Export PDFs to Folder" (clEBriefExportAsPDFs.ExportAsPDFsConfig).
''' </summary>
Public Class frmEBriefExportAsPDFsConfiguration

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Sub New()

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")

        ' The fields start from the shared configuration instance.
        Dim config = clEBriefExportAsPDFs.ExportAsPDFsConfig.Instance
        txtExportPath.Text = config.ExportPath
        chkExportBatchID.Checked = config.ExportBatchID
    End Sub

    Private Sub btnSelectFolder_Click(sender As Object, e As EventArgs) Handles btnSelectFolder.Click
        Using dlg As New FolderBrowserDialog()
            ' Pre-selecting the current text opens the dialog at the folder already configured; on
            ' Cancel the text box keeps its value.
            dlg.SelectedPath = txtExportPath.Text
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtExportPath.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Saving builds a new configuration from the two controls instead of changing the shared
        ' instance, and Save is called on that new object.
        Dim config As New clEBriefExportAsPDFs.ExportAsPDFsConfig With {.ExportPath = txtExportPath.Text, .ExportBatchID = chkExportBatchID.Checked}
        config.Save()
        Me.Close()
    End Sub
End Class
