<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmStapelWerte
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
        Me.data = New eAgentur.ucDataGridView()
        Me.cmdNewRow = New eAgentur.MimevelControlsButton()
        Me.cmdSave = New eAgentur.MimevelControlsButton()
        Me.cmdClose = New eAgentur.MimevelControlsButton()
        CType(Me.data, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'data
        '
        Me.data.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.data.Location = New System.Drawing.Point(12, 12)
        Me.data.Name = "data"
        Me.data.Size = New System.Drawing.Size(860, 360)
        Me.data.TabIndex = 0
        '
        'cmdImport
        '
        Me.cmdNewRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdNewRow.Location = New System.Drawing.Point(12, 382)
        Me.cmdNewRow.Name = "cmdNewRow"
        Me.cmdNewRow.Size = New System.Drawing.Size(130, 24)
        Me.cmdNewRow.TabIndex = 1
        Me.cmdNewRow.Text = "Neue Zeile"
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(692, 382)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(85, 24)
        Me.cmdSave.TabIndex = 2
        Me.cmdSave.Text = "Speichern"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(787, 382)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(85, 24)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "Schließen"
        '
        'frmStapelWerte
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(884, 418)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdNewRow)
        Me.Controls.Add(Me.data)
        Me.Name = "frmStapelWerte"
        CType(Me.data, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents data As eAgentur.ucDataGridView
    Friend WithEvents cmdNewRow As eAgentur.MimevelControlsButton
    Friend WithEvents cmdSave As eAgentur.MimevelControlsButton
    Friend WithEvents cmdClose As eAgentur.MimevelControlsButton
End Class
