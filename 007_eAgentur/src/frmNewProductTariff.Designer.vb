<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewProductTariff
    Inherits eAgentur.frmManagedForm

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
        Me.components = New System.ComponentModel.Container()
        Me.txtKey = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBoxTableImage = New eAgentur.ucMimevelPictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.sbProduct = New eAgentur.ucSearchBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBoxTableImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtKey
        '
        Me.txtKey.Alignment = HorizontalAlignment.Left
        Me.txtKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtKey.ControlName = Nothing
        Me.txtKey.Data = ""
        Me.txtKey.Format = ""
        Me.txtKey.Location = New System.Drawing.Point(186, 96)
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(447, 20)
        Me.txtKey.TabIndex = 0
        Me.txtKey.ValidatorType = eAgentur.clControlValidatorType.enCustomScript
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 99)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Kürzel:"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(394, 514)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(524, 514)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ButtonShadow
        Me.Panel1.Controls.Add(Me.PictureBoxTableImage)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(645, 61)
        Me.Panel1.TabIndex = 12
        '
        'PictureBoxTableImage
        '
        Me.PictureBoxTableImage.InitialImage = Nothing
        Me.PictureBoxTableImage.Location = New System.Drawing.Point(3, 8)
        Me.PictureBoxTableImage.Name = "PictureBoxTableImage"
        Me.PictureBoxTableImage.Size = New System.Drawing.Size(49, 50)
        Me.PictureBoxTableImage.TabIndex = 11
        Me.PictureBoxTableImage.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(70, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(138, 25)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Tarif anlegen"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 77)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Produkt:"
        '
        'sbProduct
        '
        Me.sbProduct.Alignment = HorizontalAlignment.Left
        Me.sbProduct.CategoryControlName = Nothing
        Me.sbProduct.CategoryFilterFieldID = Nothing
        Me.sbProduct.ControlName = Nothing
        Me.sbProduct.Data = Nothing
        Me.sbProduct.DefaultValue = "DE"
        Me.sbProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbProduct.GroupByField = False
        Me.sbProduct.Location = New System.Drawing.Point(186, 70)
        Me.sbProduct.MaxDropDownItems = 20
        Me.sbProduct.Name = "sbProduct"
        Me.sbProduct.SelectedKey = Nothing
        Me.sbProduct.Size = New System.Drawing.Size(447, 20)
        Me.sbProduct.TabIndex = 8
        Me.sbProduct.Tag = "set,29999|list,21"
        Me.sbProduct.UnselectEnabled = False
        Me.sbProduct.ValidatorErrorMessage = Nothing
        Me.sbProduct.ValidatorRegEx = Nothing
        Me.sbProduct.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(22, 125)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Bezeichnung:"
        '
        'txtName
        '
        Me.txtName.Alignment = HorizontalAlignment.Left
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.ControlName = Nothing
        Me.txtName.Data = ""
        Me.txtName.Format = ""
        Me.txtName.Location = New System.Drawing.Point(186, 122)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(447, 20)
        Me.txtName.TabIndex = 3
        Me.txtName.ValidatorType = eAgentur.clControlValidatorType.enNotEmpty
        '
        'frmNewProductTariff
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 552)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.sbProduct)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtKey)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewProductTariff"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBoxTableImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtKey As ucCustomFormTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdOK As Button
    Friend WithEvents cmdCancel As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBoxTableImage As ucMimevelPictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents sbProduct As ucSearchBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtName As ucCustomFormTextBox
End Class
