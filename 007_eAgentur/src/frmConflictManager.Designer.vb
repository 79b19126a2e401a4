<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConflictManager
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
        lblMessage = New Label()
        RecordMerge = New ucRecordMerge()
        pnlButtons = New FlowLayoutPanel()
        btnSolve = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        lblCount = New Label()
        chkUseForAll = New CheckBox()
        pnlButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' lblMessage
        ' 
        lblMessage.AutoSize = True
        lblMessage.Dock = DockStyle.Top
        lblMessage.Name = "lblMessage"
        lblMessage.Padding = New Padding(6)
        lblMessage.TabIndex = 0
        ' 
        ' RecordMerge
        ' 
        RecordMerge.Dock = DockStyle.Fill
        RecordMerge.Name = "RecordMerge"
        RecordMerge.TabIndex = 1
        ' 
        ' pnlButtons
        ' 
        pnlButtons.AutoSize = True
        pnlButtons.Controls.Add(btnCancel)
        pnlButtons.Controls.Add(btnSolve)
        pnlButtons.Controls.Add(chkUseForAll)
        pnlButtons.Controls.Add(lblCount)
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.Name = "pnlButtons"
        pnlButtons.TabIndex = 2
        ' 
        ' btnSolve
        ' 
        btnSolve.Name = "btnSolve"
        btnSolve.Size = New Size(100, 23)
        btnSolve.TabIndex = 0
        btnSolve.Text = "Übernehmen"
        btnSolve.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(100, 23)
        btnCancel.TabIndex = 1
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' lblCount
        ' 
        lblCount.AutoSize = True
        lblCount.Name = "lblCount"
        lblCount.Padding = New Padding(0, 6, 0, 0)
        lblCount.TabIndex = 2
        ' 
        ' chkUseForAll
        ' 
        chkUseForAll.AutoSize = True
        chkUseForAll.Name = "chkUseForAll"
        chkUseForAll.Padding = New Padding(0, 4, 0, 0)
        chkUseForAll.TabIndex = 3
        chkUseForAll.Text = "Für alle übernehmen"
        ' 
        ' frmConflictManager
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(800, 500)
        Controls.Add(RecordMerge)
        Controls.Add(lblMessage)
        Controls.Add(pnlButtons)
        Name = "frmConflictManager"
        StartPosition = FormStartPosition.CenterParent
        pnlButtons.ResumeLayout(False)
        pnlButtons.PerformLayout()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblMessage As Label
    Friend WithEvents RecordMerge As ucRecordMerge
    Friend WithEvents pnlButtons As FlowLayoutPanel
    Friend WithEvents btnSolve As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents lblCount As Label
    Friend WithEvents chkUseForAll As CheckBox
End Class
