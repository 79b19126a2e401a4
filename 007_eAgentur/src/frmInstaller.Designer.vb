<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInstaller
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lvFiles = New ListView()
        colFile = New ColumnHeader()
        colVersion = New ColumnHeader()
        colStatus = New ColumnHeader()
        progress = New ProgressBar()
        pnlButtons = New FlowLayoutPanel()
        btnClose = New Button()
        btnInstall = New Button()
        pnlButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' lvFiles
        ' 
        lvFiles.Columns.AddRange(New ColumnHeader() {colFile, colVersion, colStatus})
        lvFiles.Dock = DockStyle.Fill
        lvFiles.FullRowSelect = True
        lvFiles.Name = "lvFiles"
        lvFiles.TabIndex = 0
        lvFiles.View = View.Details
        colFile.Text = "Datei"
        colFile.Width = 220
        colVersion.Text = "Version"
        colVersion.Width = 120
        colStatus.Text = "Status"
        colStatus.Width = 200
        ' 
        ' progress
        ' 
        progress.Dock = DockStyle.Bottom
        progress.Name = "progress"
        progress.TabIndex = 1
        ' 
        ' pnlButtons
        ' 
        pnlButtons.AutoSize = True
        pnlButtons.Controls.Add(btnClose)
        pnlButtons.Controls.Add(btnInstall)
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.Name = "pnlButtons"
        pnlButtons.TabIndex = 2
        ' 
        ' btnClose
        ' 
        btnClose.DialogResult = DialogResult.Cancel
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(100, 23)
        btnClose.TabIndex = 1
        btnClose.Text = "Schließen"
        ' 
        ' btnInstall
        ' 
        btnInstall.Name = "btnInstall"
        btnInstall.Size = New Size(100, 23)
        btnInstall.TabIndex = 0
        btnInstall.Text = "Laden"
        ' 
        ' frmInstaller
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnClose
        ClientSize = New Size(600, 350)
        Controls.Add(lvFiles)
        Controls.Add(progress)
        Controls.Add(pnlButtons)
        Name = "frmInstaller"
        StartPosition = FormStartPosition.CenterParent
        Text = "Dateien aktualisieren"
        pnlButtons.ResumeLayout(False)
        pnlButtons.PerformLayout()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lvFiles As ListView
    Friend WithEvents colFile As ColumnHeader
    Friend WithEvents colVersion As ColumnHeader
    Friend WithEvents colStatus As ColumnHeader
    Friend WithEvents progress As ProgressBar
    Friend WithEvents pnlButtons As FlowLayoutPanel
    Friend WithEvents btnClose As Button
    Friend WithEvents btnInstall As Button
End Class
