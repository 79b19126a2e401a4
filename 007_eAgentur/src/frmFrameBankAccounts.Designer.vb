<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmFrameBankAccounts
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
        Me.lblAccounts = New System.Windows.Forms.Label()
        Me.dataAccounts = New eAgentur.ucDataGridView()
        Me.cmdAssign = New eAgentur.MimevelControlsButton()
        Me.lblUsages = New System.Windows.Forms.Label()
        Me.dataUsages = New eAgentur.ucDataGridView()
        Me.cmdSave = New eAgentur.MimevelControlsButton()
        Me.cmdDelete = New eAgentur.MimevelControlsButton()
        Me.cmdClose = New eAgentur.MimevelControlsButton()
        CType(Me.dataAccounts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataUsages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblAccounts
        '
        Me.lblAccounts.AutoSize = True
        Me.lblAccounts.Location = New System.Drawing.Point(12, 9)
        Me.lblAccounts.Name = "lblAccounts"
        Me.lblAccounts.Text = "Bankverbindungen"
        '
        'dataAccounts
        '
        Me.dataAccounts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataAccounts.Location = New System.Drawing.Point(12, 27)
        Me.dataAccounts.Name = "dataAccounts"
        Me.dataAccounts.Size = New System.Drawing.Size(760, 180)
        Me.dataAccounts.TabIndex = 0
        '
        'cmdAssign
        '
        Me.cmdAssign.Location = New System.Drawing.Point(12, 213)
        Me.cmdAssign.Name = "cmdAssign"
        Me.cmdAssign.Size = New System.Drawing.Size(150, 24)
        Me.cmdAssign.TabIndex = 1
        Me.cmdAssign.Text = "Zuordnen"
        '
        'lblUsages
        '
        Me.lblUsages.AutoSize = True
        Me.lblUsages.Location = New System.Drawing.Point(12, 247)
        Me.lblUsages.Name = "lblUsages"
        Me.lblUsages.Text = "Zuordnungen"
        '
        'dataUsages
        '
        Me.dataUsages.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataUsages.Location = New System.Drawing.Point(12, 265)
        Me.dataUsages.Name = "dataUsages"
        Me.dataUsages.Size = New System.Drawing.Size(760, 200)
        Me.dataUsages.TabIndex = 2
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(12, 473)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(150, 24)
        Me.cmdSave.TabIndex = 3
        Me.cmdSave.Text = "Speichern"
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Location = New System.Drawing.Point(168, 473)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(150, 24)
        Me.cmdDelete.TabIndex = 4
        Me.cmdDelete.Text = "Zuordnung löschen"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(672, 473)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(100, 24)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "Schließen"
        '
        'frmFrameBankAccounts
        '
        Me.ClientSize = New System.Drawing.Size(784, 509)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.dataUsages)
        Me.Controls.Add(Me.lblUsages)
        Me.Controls.Add(Me.cmdAssign)
        Me.Controls.Add(Me.dataAccounts)
        Me.Controls.Add(Me.lblAccounts)
        Me.Name = "frmFrameBankAccounts"
        CType(Me.dataAccounts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataUsages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAccounts As System.Windows.Forms.Label
    Friend WithEvents dataAccounts As eAgentur.ucDataGridView
    Friend WithEvents cmdAssign As eAgentur.MimevelControlsButton
    Friend WithEvents lblUsages As System.Windows.Forms.Label
    Friend WithEvents dataUsages As eAgentur.ucDataGridView
    Friend WithEvents cmdSave As eAgentur.MimevelControlsButton
    Friend WithEvents cmdDelete As eAgentur.MimevelControlsButton
    Friend WithEvents cmdClose As eAgentur.MimevelControlsButton
End Class
