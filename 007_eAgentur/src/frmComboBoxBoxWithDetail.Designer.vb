<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmComboBoxBoxWithDetail

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        btnDetail = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' btnDetail
        ' 
        btnDetail.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnDetail.Enabled = False
        btnDetail.Location = New Point(12, 226)
        btnDetail.Name = "btnDetail"
        btnDetail.Size = New Size(75, 23)
        btnDetail.TabIndex = 7
        btnDetail.Text = "Details"
        btnDetail.UseVisualStyleBackColor = True
        ' 
        ' frmComboBoxBoxWithDetail
        ' 
        Controls.Add(btnDetail)
        Name = "frmComboBoxBoxWithDetail"
        ResumeLayout(False)

    End Sub

    Friend WithEvents btnDetail As MimevelControlsButton
End Class
