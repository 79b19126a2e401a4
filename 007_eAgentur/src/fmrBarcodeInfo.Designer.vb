<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmrBarcodeInfo
    Inherits frmManagedForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnCancel = New MimevelControlsButton
        Me.btnOK = New MimevelControlsButton
        Me.GroupBox1 = New ucGroupBox
        Me.txtBarCode = New ucCustomFormTextBox
        Me.dDate = New ucSftDate
        Me.txtOwner = New ucCustomFormTextBox
        Me.txtSubject = New ucCustomFormTextBox
        Me.txtTyp = New ucCustomFormTextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Barcode"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(150, 172)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(231, 172)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.dDate)
        Me.GroupBox1.Controls.Add(Me.txtOwner)
        Me.GroupBox1.Controls.Add(Me.txtSubject)
        Me.GroupBox1.Controls.Add(Me.txtTyp)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 38)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(294, 128)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        '
        'txtBarCode
        '
        Me.txtBarCode.Alignment = 0
        Me.txtBarCode.ControlName = Nothing
        Me.txtBarCode.Data = ""
        Me.txtBarCode.Format = ""
        Me.txtBarCode.Location = New System.Drawing.Point(101, 12)
        Me.txtBarCode.Name = "txtBarCode"
        Me.txtBarCode.Size = New System.Drawing.Size(205, 20)
        Me.txtBarCode.TabIndex = 0
        Me.txtBarCode.ValidatorType = clControlValidatorType.enCustomScript
        '
        'dDate
        '
        Me.dDate.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.dDate.DateValue = Nothing
        Me.dDate.Location = New System.Drawing.Point(103, 71)
        Me.dDate.Name = "dDate"
        Me.dDate.ReadOnly = True
        Me.dDate.Size = New System.Drawing.Size(185, 20)
        Me.dDate.TabIndex = 5
        Me.dDate.ValidatingType = GetType(Date)
        Me.dDate.Value = Nothing
        '
        'txtOwner
        '
        Me.txtOwner.Location = New System.Drawing.Point(103, 97)
        Me.txtOwner.Name = "txtOwner"
        Me.txtOwner.ReadOnly = True
        Me.txtOwner.Size = New System.Drawing.Size(185, 20)
        Me.txtOwner.TabIndex = 6
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(103, 45)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.ReadOnly = True
        Me.txtSubject.Size = New System.Drawing.Size(185, 20)
        Me.txtSubject.TabIndex = 7
        '
        'txtTyp
        '
        Me.txtTyp.Location = New System.Drawing.Point(103, 19)
        Me.txtTyp.Name = "txtTyp"
        Me.txtTyp.ReadOnly = True
        Me.txtTyp.Size = New System.Drawing.Size(185, 20)
        Me.txtTyp.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(25, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Typ"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 100)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(44, 13)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "Zuordnung"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 74)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(38, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Datum"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Betreff"
        '
        'frmScanManagerBarcode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(313, 201)
        Me.Controls.Add(Me.txtBarCode)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmScanManagerBarcode"
        Me.Text = "Barcode manuell erfassen"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents GroupBox1 As ucGroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtOwner As ucCustomFormTextBox
    Friend WithEvents txtSubject As ucCustomFormTextBox
    Friend WithEvents txtTyp As ucCustomFormTextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents dDate As ucSftDate
    Friend WithEvents txtBarCode As ucCustomFormTextBox
End Class
