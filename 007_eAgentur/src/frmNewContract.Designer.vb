<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewContract
    Inherits eAgentur.frmManagedForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNewContract))
        Me.txtNumber = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.FilterTreeProduct = New eAgentur.ucFilterTree()
        Me.checkOldProducts = New eAgentur.ucCustomFormCheckBox()
        Me.lblTariffHint = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtNumber
        '
        Me.txtNumber.BackColor = System.Drawing.Color.DarkOrange
        Me.txtNumber.Location = New System.Drawing.Point(173, 389)
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.Size = New System.Drawing.Size(361, 20)
        Me.txtNumber.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 392)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "VertragsNr"
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(295, 420)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(425, 420)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(546, 61)
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.ImageAutoDispose = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(12, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(70, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(170, 25)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Vertrag erstellen"
        '
        'FilterTreeProduct
        '
        Me.FilterTreeProduct.InitialSearchCount = 100
        Me.FilterTreeProduct.Location = New System.Drawing.Point(12, 67)
        Me.FilterTreeProduct.Name = "FilterTreeProduct"
        Me.FilterTreeProduct.ReadOnly = False
        Me.FilterTreeProduct.Size = New System.Drawing.Size(522, 305)
        Me.FilterTreeProduct.TabIndex = 5
        '
        'checkOldProducts
        '
        Me.checkOldProducts.AutoSize = True
        Me.checkOldProducts.Location = New System.Drawing.Point(12, 428)
        Me.checkOldProducts.Name = "checkOldProducts"
        Me.checkOldProducts.Size = New System.Drawing.Size(210, 17)
        Me.checkOldProducts.TabIndex = 2
        Me.checkOldProducts.Text = "veraltete Produkte und Tarife anzeigen"
        Me.checkOldProducts.UseVisualStyleBackColor = True
        '
        'lblTariffHint
        '
        Me.lblTariffHint.AutoSize = True
        Me.lblTariffHint.ForeColor = System.Drawing.Color.Red
        Me.lblTariffHint.Location = New System.Drawing.Point(9, 412)
        Me.lblTariffHint.Name = "lblTariffHint"
        Me.lblTariffHint.Size = New System.Drawing.Size(182, 13)
        Me.lblTariffHint.TabIndex = 6
        Me.lblTariffHint.Text = "Es muss ein Tarif ausgewählt werden"
        '
        'frmNewContract
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(546, 458)
        Me.Controls.Add(Me.lblTariffHint)
        Me.Controls.Add(Me.checkOldProducts)
        Me.Controls.Add(Me.FilterTreeProduct)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtNumber)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmNewContract"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtNumber As eAgentur.ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As eAgentur.MimevelControlsButton
    Friend WithEvents cmdCancel As eAgentur.MimevelControlsButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As eAgentur.ucMimevelPictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents FilterTreeProduct As eAgentur.ucFilterTree
    Friend WithEvents checkOldProducts As eAgentur.ucCustomFormCheckBox
    Friend WithEvents lblTariffHint As System.Windows.Forms.Label
End Class
