<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmComboBoxBox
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
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblText = New Label()
        cboData = New ucSftCombo()
        clbMulti = New CheckedListBox()
        lblDetail = New Label()
        txtDetail = New TextBox()
        btnOK = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' lblText
        ' 
        lblText.AutoSize = True
        lblText.Location = New Point(12, 12)
        lblText.Name = "lblText"
        lblText.Size = New Size(0, 13)
        lblText.TabIndex = 0
        ' 
        ' cboData
        ' 
        cboData.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        cboData.Location = New Point(12, 32)
        cboData.Name = "cboData"
        cboData.Size = New Size(360, 21)
        cboData.TabIndex = 1
        ' 
        ' clbMulti
        ' 
        clbMulti.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        clbMulti.CheckOnClick = True
        clbMulti.Location = New Point(12, 32)
        clbMulti.Name = "clbMulti"
        clbMulti.Size = New Size(360, 184)
        clbMulti.TabIndex = 2
        clbMulti.Visible = False
        ' 
        ' lblDetail
        ' 
        lblDetail.AutoSize = True
        lblDetail.Location = New Point(12, 62)
        lblDetail.Name = "lblDetail"
        lblDetail.Size = New Size(0, 13)
        lblDetail.TabIndex = 3
        ' 
        ' txtDetail
        ' 
        txtDetail.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtDetail.Location = New Point(12, 80)
        txtDetail.Multiline = True
        txtDetail.Name = "txtDetail"
        txtDetail.ReadOnly = True
        txtDetail.Size = New Size(360, 136)
        txtDetail.TabIndex = 4
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(216, 226)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 5
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(297, 226)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 6
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmComboBoxBox
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(384, 261)
        Controls.Add(lblText)
        Controls.Add(cboData)
        Controls.Add(clbMulti)
        Controls.Add(lblDetail)
        Controls.Add(txtDetail)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        MinimizeBox = False
        MaximizeBox = False
        Name = "frmComboBoxBox"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents lblText As Label
    Friend WithEvents cboData As ucSftCombo
    Friend WithEvents clbMulti As CheckedListBox
    Friend WithEvents lblDetail As Label
    Friend WithEvents txtDetail As TextBox
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
End Class
