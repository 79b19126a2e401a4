<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmImportAssign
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
        Me.dataImport = New eAgentur.ucDataGridView()
        Me.cmdAutoAssign = New eAgentur.MimevelControlsButton()
        Me.cmdAssign = New eAgentur.MimevelControlsButton()
        Me.chkRetoure = New System.Windows.Forms.CheckBox()
        Me.cmdPark = New eAgentur.MimevelControlsButton()
        Me.dataParts = New eAgentur.ucDataGridView()
        Me.lblParts = New System.Windows.Forms.Label()
        Me.cmdSave = New eAgentur.MimevelControlsButton()
        Me.cmdClose = New eAgentur.MimevelControlsButton()
        CType(Me.dataImport, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataParts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dataImport
        '
        Me.dataImport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataImport.Location = New System.Drawing.Point(12, 12)
        Me.dataImport.Name = "dataImport"
        Me.dataImport.Size = New System.Drawing.Size(860, 240)
        Me.dataImport.TabIndex = 0
        '
        'cmdAutoAssign
        '
        Me.cmdAutoAssign.Location = New System.Drawing.Point(12, 258)
        Me.cmdAutoAssign.Name = "cmdAutoAssign"
        Me.cmdAutoAssign.Size = New System.Drawing.Size(150, 24)
        Me.cmdAutoAssign.TabIndex = 1
        Me.cmdAutoAssign.Text = "Automatisch zuweisen"
        '
        'cmdAssign
        '
        Me.cmdAssign.Location = New System.Drawing.Point(168, 258)
        Me.cmdAssign.Name = "cmdAssign"
        Me.cmdAssign.Size = New System.Drawing.Size(150, 24)
        Me.cmdAssign.TabIndex = 2
        Me.cmdAssign.Text = "Offene Posten suchen"
        '
        'chkRetoure
        '
        Me.chkRetoure.AutoSize = True
        Me.chkRetoure.Location = New System.Drawing.Point(326, 262)
        Me.chkRetoure.Name = "chkRetoure"
        Me.chkRetoure.TabIndex = 3
        Me.chkRetoure.Text = "Rücklastschrift"
        '
        'cmdPark
        '
        Me.cmdPark.Location = New System.Drawing.Point(440, 258)
        Me.cmdPark.Name = "cmdPark"
        Me.cmdPark.Size = New System.Drawing.Size(120, 24)
        Me.cmdPark.TabIndex = 4
        Me.cmdPark.Text = "Parken"
        '
        'lblParts
        '
        Me.lblParts.AutoSize = True
        Me.lblParts.Location = New System.Drawing.Point(12, 292)
        Me.lblParts.Name = "lblParts"
        Me.lblParts.Text = "Aufteilung"
        '
        'dataParts
        '
        Me.dataParts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataParts.Location = New System.Drawing.Point(12, 310)
        Me.dataParts.Name = "dataParts"
        Me.dataParts.Size = New System.Drawing.Size(860, 200)
        Me.dataParts.TabIndex = 5
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(12, 518)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(150, 24)
        Me.cmdSave.TabIndex = 6
        Me.cmdSave.Text = "Zuweisung speichern"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(772, 518)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(100, 24)
        Me.cmdClose.TabIndex = 7
        Me.cmdClose.Text = "Schließen"
        '
        'frmImportAssign
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(884, 554)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.dataParts)
        Me.Controls.Add(Me.lblParts)
        Me.Controls.Add(Me.cmdPark)
        Me.Controls.Add(Me.chkRetoure)
        Me.Controls.Add(Me.cmdAssign)
        Me.Controls.Add(Me.cmdAutoAssign)
        Me.Controls.Add(Me.dataImport)
        Me.Name = "frmImportAssign"
        CType(Me.dataImport, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataParts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dataImport As eAgentur.ucDataGridView
    Friend WithEvents cmdAutoAssign As eAgentur.MimevelControlsButton
    Friend WithEvents cmdAssign As eAgentur.MimevelControlsButton
    Friend WithEvents chkRetoure As System.Windows.Forms.CheckBox
    Friend WithEvents cmdPark As eAgentur.MimevelControlsButton
    Friend WithEvents lblParts As System.Windows.Forms.Label
    Friend WithEvents dataParts As eAgentur.ucDataGridView
    Friend WithEvents cmdSave As eAgentur.MimevelControlsButton
    Friend WithEvents cmdClose As eAgentur.MimevelControlsButton
End Class
