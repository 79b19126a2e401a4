<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmZahlungsVerkehr
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.dtpDate = New System.Windows.Forms.DateTimePicker()
        Me.chkOnlyOpen = New System.Windows.Forms.CheckBox()
        Me.dataSoll = New eAgentur.ucDataGridView()
        Me.cmdCheck = New eAgentur.MimevelControlsButton()
        Me.cmdSave = New eAgentur.MimevelControlsButton()
        Me.cmdRapid = New eAgentur.MimevelControlsButton()
        Me.cmdDelete = New eAgentur.MimevelControlsButton()
        Me.dataFiles = New eAgentur.ucDataGridView()
        Me.cmdSubmit = New eAgentur.MimevelControlsButton()
        Me.cmdFolder = New eAgentur.MimevelControlsButton()
        Me.cmdDeleteFile = New eAgentur.MimevelControlsButton()
        Me.cmdClose = New eAgentur.MimevelControlsButton()
        CType(Me.dataSoll, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblDate
        '
        Me.lblDate.AutoSize = True
        Me.lblDate.Location = New System.Drawing.Point(12, 15)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Text = "Fälligkeit"
        '
        'dtpDate
        '
        Me.dtpDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDate.Location = New System.Drawing.Point(90, 12)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(120, 20)
        Me.dtpDate.TabIndex = 0
        '
        'chkOnlyOpen
        '
        Me.chkOnlyOpen.AutoSize = True
        Me.chkOnlyOpen.Checked = True
        Me.chkOnlyOpen.Location = New System.Drawing.Point(230, 14)
        Me.chkOnlyOpen.Name = "chkOnlyOpen"
        Me.chkOnlyOpen.TabIndex = 1
        Me.chkOnlyOpen.Text = "nur nicht übermittelte Dateien"
        '
        'dataSoll
        '
        Me.dataSoll.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataSoll.Location = New System.Drawing.Point(12, 40)
        Me.dataSoll.Name = "dataSoll"
        Me.dataSoll.Size = New System.Drawing.Size(860, 250)
        Me.dataSoll.TabIndex = 2
        '
        'cmdCheck
        '
        Me.cmdCheck.Location = New System.Drawing.Point(12, 296)
        Me.cmdCheck.Name = "cmdCheck"
        Me.cmdCheck.Size = New System.Drawing.Size(130, 24)
        Me.cmdCheck.TabIndex = 3
        Me.cmdCheck.Text = "Prüfen"
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(148, 296)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(130, 24)
        Me.cmdSave.TabIndex = 4
        Me.cmdSave.Text = "Dateien erstellen"
        '
        'cmdRapid
        '
        Me.cmdRapid.Location = New System.Drawing.Point(284, 296)
        Me.cmdRapid.Name = "cmdRapid"
        Me.cmdRapid.Size = New System.Drawing.Size(130, 24)
        Me.cmdRapid.TabIndex = 5
        Me.cmdRapid.Text = "Eilüberweisung"
        '
        'cmdDelete
        '
        Me.cmdDelete.Location = New System.Drawing.Point(420, 296)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(150, 24)
        Me.cmdDelete.TabIndex = 6
        Me.cmdDelete.Text = "Sollstellungen löschen"
        '
        'dataFiles
        '
        Me.dataFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataFiles.Location = New System.Drawing.Point(12, 330)
        Me.dataFiles.Name = "dataFiles"
        Me.dataFiles.Size = New System.Drawing.Size(860, 190)
        Me.dataFiles.TabIndex = 7
        '
        'cmdSubmit
        '
        Me.cmdSubmit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSubmit.Location = New System.Drawing.Point(12, 526)
        Me.cmdSubmit.Name = "cmdSubmit"
        Me.cmdSubmit.Size = New System.Drawing.Size(130, 24)
        Me.cmdSubmit.TabIndex = 8
        Me.cmdSubmit.Text = "An Bank übermitteln"
        '
        'cmdFolder
        '
        Me.cmdFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdFolder.Location = New System.Drawing.Point(148, 526)
        Me.cmdFolder.Name = "cmdFolder"
        Me.cmdFolder.Size = New System.Drawing.Size(130, 24)
        Me.cmdFolder.TabIndex = 9
        Me.cmdFolder.Text = "Ordner öffnen"
        '
        'cmdDeleteFile
        '
        Me.cmdDeleteFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteFile.Location = New System.Drawing.Point(284, 526)
        Me.cmdDeleteFile.Name = "cmdDeleteFile"
        Me.cmdDeleteFile.Size = New System.Drawing.Size(130, 24)
        Me.cmdDeleteFile.TabIndex = 10
        Me.cmdDeleteFile.Text = "Datei löschen"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(772, 526)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(100, 24)
        Me.cmdClose.TabIndex = 11
        Me.cmdClose.Text = "Schließen"
        '
        'frmZahlungsVerkehr
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(884, 562)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdDeleteFile)
        Me.Controls.Add(Me.cmdFolder)
        Me.Controls.Add(Me.cmdSubmit)
        Me.Controls.Add(Me.dataFiles)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdRapid)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdCheck)
        Me.Controls.Add(Me.dataSoll)
        Me.Controls.Add(Me.chkOnlyOpen)
        Me.Controls.Add(Me.dtpDate)
        Me.Controls.Add(Me.lblDate)
        Me.Name = "frmZahlungsVerkehr"
        CType(Me.dataSoll, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkOnlyOpen As System.Windows.Forms.CheckBox
    Friend WithEvents dataSoll As eAgentur.ucDataGridView
    Friend WithEvents cmdCheck As eAgentur.MimevelControlsButton
    Friend WithEvents cmdSave As eAgentur.MimevelControlsButton
    Friend WithEvents cmdRapid As eAgentur.MimevelControlsButton
    Friend WithEvents cmdDelete As eAgentur.MimevelControlsButton
    Friend WithEvents dataFiles As eAgentur.ucDataGridView
    Friend WithEvents cmdSubmit As eAgentur.MimevelControlsButton
    Friend WithEvents cmdFolder As eAgentur.MimevelControlsButton
    Friend WithEvents cmdDeleteFile As eAgentur.MimevelControlsButton
    Friend WithEvents cmdClose As eAgentur.MimevelControlsButton
End Class
