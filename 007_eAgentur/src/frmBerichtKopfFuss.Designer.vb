Partial Class frmBerichtKopfFuss

    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents cboHeader As System.Windows.Forms.ComboBox
    Friend WithEvents lblFooter As System.Windows.Forms.Label
    Friend WithEvents cboFooter As System.Windows.Forms.ComboBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.cboHeader = New System.Windows.Forms.ComboBox()
        Me.lblFooter = New System.Windows.Forms.Label()
        Me.cboFooter = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Location = New System.Drawing.Point(10, 18)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Text = "Kopfzeilen-Bericht"
        '
        'cboHeader
        '
        Me.cboHeader.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHeader.Location = New System.Drawing.Point(160, 14)
        Me.cboHeader.Name = "cboHeader"
        Me.cboHeader.Size = New System.Drawing.Size(320, 23)
        Me.cboHeader.TabIndex = 0
        '
        'lblFooter
        '
        Me.lblFooter.AutoSize = True
        Me.lblFooter.Location = New System.Drawing.Point(10, 47)
        Me.lblFooter.Name = "lblFooter"
        Me.lblFooter.Text = "Fußzeilen-Bericht"
        '
        'cboFooter
        '
        Me.cboFooter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFooter.Location = New System.Drawing.Point(160, 43)
        Me.cboFooter.Name = "cboFooter"
        Me.cboFooter.Size = New System.Drawing.Size(320, 23)
        Me.cboFooter.TabIndex = 1
        '
        'frmBerichtKopfFuss
        '
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.cboHeader)
        Me.Controls.Add(Me.lblFooter)
        Me.Controls.Add(Me.cboFooter)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
