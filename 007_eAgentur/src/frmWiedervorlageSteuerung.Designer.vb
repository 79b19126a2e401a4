<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWiedervorlageSteuerung
    Inherits frmManagedForm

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
        gridRules = New DataGridView()
        pnlButtons = New FlowLayoutPanel()
        btnClose = New MimevelControlsButton()
        btnExecute = New MimevelControlsButton()
        btnCheckAll = New MimevelControlsButton()
        btnRefresh = New MimevelControlsButton()
        CType(gridRules, System.ComponentModel.ISupportInitialize).BeginInit()
        pnlButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' gridRules
        ' 
        gridRules.AllowUserToAddRows = False
        gridRules.AllowUserToDeleteRows = False
        gridRules.Dock = DockStyle.Fill
        gridRules.MultiSelect = False
        gridRules.Name = "gridRules"
        gridRules.ReadOnly = True
        gridRules.RowHeadersVisible = False
        gridRules.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridRules.TabIndex = 0
        ' 
        ' pnlButtons
        ' 
        pnlButtons.AutoSize = True
        pnlButtons.Controls.Add(btnClose)
        pnlButtons.Controls.Add(btnExecute)
        pnlButtons.Controls.Add(btnCheckAll)
        pnlButtons.Controls.Add(btnRefresh)
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.Name = "pnlButtons"
        pnlButtons.TabIndex = 1
        ' 
        ' btnClose
        ' 
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(100, 23)
        btnClose.TabIndex = 0
        btnClose.Text = "Schließen"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' btnExecute
        ' 
        btnExecute.Name = "btnExecute"
        btnExecute.Size = New Size(100, 23)
        btnExecute.TabIndex = 1
        btnExecute.Text = "Regel ausführen"
        btnExecute.UseVisualStyleBackColor = True
        ' 
        ' btnCheckAll
        ' 
        btnCheckAll.Name = "btnCheckAll"
        btnCheckAll.Size = New Size(100, 23)
        btnCheckAll.TabIndex = 2
        btnCheckAll.Text = "Alle prüfen"
        btnCheckAll.UseVisualStyleBackColor = True
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(100, 23)
        btnRefresh.TabIndex = 3
        btnRefresh.Text = "Aktualisieren"
        btnRefresh.UseVisualStyleBackColor = True
        ' 
        ' frmWiedervorlageSteuerung
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(640, 400)
        Controls.Add(gridRules)
        Controls.Add(pnlButtons)
        Name = "frmWiedervorlageSteuerung"
        CType(gridRules, System.ComponentModel.ISupportInitialize).EndInit()
        pnlButtons.ResumeLayout(False)
        pnlButtons.PerformLayout()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents gridRules As DataGridView
    Friend WithEvents pnlButtons As FlowLayoutPanel
    Friend WithEvents btnClose As MimevelControlsButton
    Friend WithEvents btnExecute As MimevelControlsButton
    Friend WithEvents btnCheckAll As MimevelControlsButton
    Friend WithEvents btnRefresh As MimevelControlsButton
End Class
