<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmNewProduct
    Inherits eAgentur.frmManagedForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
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

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.txtOwner = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tpCopy = New System.Windows.Forms.TabPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.sbProducts = New eAgentur.ucSearchBox()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.tpNew = New System.Windows.Forms.TabPage()
        Me.gridDefaults = New eAgentur.ucDataGridView()
        Me.tbEmpty = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tbTemplate = New System.Windows.Forms.TabPage()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cboTemplates = New eAgentur.ucCustomFormComboBox()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.sbIssuer = New eAgentur.ucSearchBox()
        Me.tpCopy.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.tpNew.SuspendLayout()
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbEmpty.SuspendLayout()
        Me.tbTemplate.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtOwner
        '
        Me.txtOwner.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtOwner.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOwner.ControlName = Nothing
        Me.txtOwner.Data = ""
        Me.txtOwner.Format = ""
        Me.txtOwner.IconColor = System.Drawing.SystemColors.Window
        Me.txtOwner.Location = New System.Drawing.Point(182, 73)
        Me.txtOwner.Name = "txtOwner"
        Me.txtOwner.Size = New System.Drawing.Size(447, 20)
        Me.txtOwner.TabIndex = 0
        Me.txtOwner.ValidatorType = eAgentur.clControlValidatorType.enCustomScript
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(75, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Produktkürzel:"
        '
        'tpCopy
        '
        Me.tpCopy.BackColor = System.Drawing.SystemColors.Window
        Me.tpCopy.Controls.Add(Me.Label4)
        Me.tpCopy.Controls.Add(Me.Label6)
        Me.tpCopy.Controls.Add(Me.sbProducts)
        Me.tpCopy.Location = New System.Drawing.Point(4, 22)
        Me.tpCopy.Name = "tpCopy"
        Me.tpCopy.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCopy.Size = New System.Drawing.Size(613, 287)
        Me.tpCopy.TabIndex = 1
        Me.tpCopy.Text = "Kopie eines bestehenden Produkts"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(30, 133)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(354, 56)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Es werden alle Produkteinstellungen und alle Stammdaten des Produkts kopiert und ü" &
    "bernommen. Bitte prüfen Sie die Daten des neuen Produkts genau."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(30, 52)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(215, 13)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Wählen Sie das zu kopierende Produkt aus:"
        '
        'sbProducts
        '
        Me.sbProducts.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.sbProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sbProducts.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.sbProducts.CategoryControlName = Nothing
        Me.sbProducts.CategoryFilterFieldID = Nothing
        Me.sbProducts.ControlName = Nothing
        Me.sbProducts.Data = Nothing
        Me.sbProducts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbProducts.GroupByField = False
        Me.sbProducts.Location = New System.Drawing.Point(33, 78)
        Me.sbProducts.MaxDropDownItems = 30
        Me.sbProducts.MouseHovering = False
        Me.sbProducts.Name = "sbProducts"
        Me.sbProducts.SelectedKey = Nothing
        Me.sbProducts.ShowAllColumnsInTextbox = False
        Me.sbProducts.Size = New System.Drawing.Size(351, 20)
        Me.sbProducts.TabIndex = 0
        Me.sbProducts.Tag = "list,21|listall,1|hideold"
        Me.sbProducts.UnselectEnabled = False
        Me.sbProducts.ValidatorErrorMessage = Nothing
        Me.sbProducts.ValidatorRegEx = Nothing
        Me.sbProducts.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpNew)
        Me.tcOptions.Controls.Add(Me.tpCopy)
        Me.tcOptions.Controls.Add(Me.tbEmpty)
        Me.tcOptions.Controls.Add(Me.tbTemplate)
        Me.tcOptions.Location = New System.Drawing.Point(12, 195)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(621, 313)
        Me.tcOptions.TabIndex = 2
        '
        'tpNew
        '
        Me.tpNew.BackColor = System.Drawing.SystemColors.Window
        Me.tpNew.Controls.Add(Me.gridDefaults)
        Me.tpNew.Location = New System.Drawing.Point(4, 22)
        Me.tpNew.Name = "tpNew"
        Me.tpNew.Padding = New System.Windows.Forms.Padding(3)
        Me.tpNew.Size = New System.Drawing.Size(613, 287)
        Me.tpNew.TabIndex = 6
        Me.tpNew.Text = "Neu"
        '
        'gridDefaults
        '
        Me.gridDefaults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridDefaults.CheckedRows = 0
        Me.gridDefaults.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridDefaults.Location = New System.Drawing.Point(6, 6)
        Me.gridDefaults.Name = "gridDefaults"
        Me.gridDefaults.RowHeadersWidth = 51
        Me.gridDefaults.Size = New System.Drawing.Size(601, 275)
        Me.gridDefaults.TabIndex = 7
        '
        'tbEmpty
        '
        Me.tbEmpty.BackColor = System.Drawing.SystemColors.Window
        Me.tbEmpty.Controls.Add(Me.Label7)
        Me.tbEmpty.Location = New System.Drawing.Point(4, 22)
        Me.tbEmpty.Name = "tbEmpty"
        Me.tbEmpty.Padding = New System.Windows.Forms.Padding(3)
        Me.tbEmpty.Size = New System.Drawing.Size(613, 287)
        Me.tbEmpty.TabIndex = 4
        Me.tbEmpty.Text = "leeres Produkt"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(30, 52)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(523, 119)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Es wird ein neues Produkt ohne jegliche Einstellungen und Parameter angelegt."
        '
        'tbTemplate
        '
        Me.tbTemplate.BackColor = System.Drawing.SystemColors.Window
        Me.tbTemplate.Controls.Add(Me.Label9)
        Me.tbTemplate.Controls.Add(Me.Label10)
        Me.tbTemplate.Controls.Add(Me.cboTemplates)
        Me.tbTemplate.Location = New System.Drawing.Point(4, 22)
        Me.tbTemplate.Name = "tbTemplate"
        Me.tbTemplate.Padding = New System.Windows.Forms.Padding(3)
        Me.tbTemplate.Size = New System.Drawing.Size(613, 287)
        Me.tbTemplate.TabIndex = 4
        Me.tbTemplate.Text = "vordefiniertes Produkt"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(30, 133)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(354, 56)
        Me.Label9.TabIndex = 5
        Me.Label9.Text = "Das neue Produkt wird auf Basis der Vorlage neu angelegt. Sie können später alle D" &
    "aten individuell anpassen."
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(30, 52)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(141, 13)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Wählen Sie die Vorlage aus:"
        '
        'cboTemplates
        '
        Me.cboTemplates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTemplates.CategoryControlName = Nothing
        Me.cboTemplates.CategoryFilterFieldID = Nothing
        Me.cboTemplates.EditEntriesDelegate = Nothing
        Me.cboTemplates.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTemplates.Location = New System.Drawing.Point(33, 78)
        Me.cboTemplates.MaxDropDownItems = 30
        Me.cboTemplates.Name = "cboTemplates"
        Me.cboTemplates.ShowAllColumnsInTextbox = False
        Me.cboTemplates.Size = New System.Drawing.Size(351, 21)
        Me.cboTemplates.TabIndex = 3
        Me.cboTemplates.UnselectEnabled = False
        Me.cboTemplates.ValidatorErrorMessage = Nothing
        Me.cboTemplates.ValidatorRegEx = Nothing
        Me.cboTemplates.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(394, 514)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 4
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
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 169)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(279, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Welche Konfigurationsdaten sollen übernommen werden?"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(645, 61)
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(21, 8)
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
        Me.Label5.Size = New System.Drawing.Size(169, 25)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Produkt anlegen"
        '
        'txtName
        '
        Me.txtName.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.ControlName = Nothing
        Me.txtName.Data = ""
        Me.txtName.Format = ""
        Me.txtName.IconColor = System.Drawing.SystemColors.Window
        Me.txtName.Location = New System.Drawing.Point(182, 99)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(447, 20)
        Me.txtName.TabIndex = 1
        Me.txtName.ValidatorType = eAgentur.clControlValidatorType.enNotEmpty
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(102, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Produktname (lang):"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(19, 132)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(68, 13)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "Gesellschaft:"
        '
        'sbIssuer
        '
        Me.sbIssuer.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.sbIssuer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sbIssuer.CategoryControlName = Nothing
        Me.sbIssuer.CategoryFilterFieldID = Nothing
        Me.sbIssuer.ControlName = Nothing
        Me.sbIssuer.Data = Nothing
        Me.sbIssuer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbIssuer.GroupByField = False
        Me.sbIssuer.Location = New System.Drawing.Point(182, 126)
        Me.sbIssuer.MaxDropDownItems = 3
        Me.sbIssuer.MouseHovering = False
        Me.sbIssuer.Name = "sbIssuer"
        Me.sbIssuer.SelectedKey = Nothing
        Me.sbIssuer.Size = New System.Drawing.Size(447, 20)
        Me.sbIssuer.TabIndex = 9
        Me.sbIssuer.Tag = "list,2A"
        Me.sbIssuer.UnselectEnabled = False
        Me.sbIssuer.ValidatorErrorMessage = Nothing
        Me.sbIssuer.ValidatorRegEx = Nothing
        Me.sbIssuer.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'frmNewProduct
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(645, 552)
        Me.Controls.Add(Me.sbIssuer)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.txtOwner)
        Me.MinimumSize = New System.Drawing.Size(645, 552)
        Me.Name = "frmNewProduct"
        Me.tpCopy.ResumeLayout(False)
        Me.tpCopy.PerformLayout()
        Me.tcOptions.ResumeLayout(False)
        Me.tpNew.ResumeLayout(False)
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbEmpty.ResumeLayout(False)
        Me.tbTemplate.ResumeLayout(False)
        Me.tbTemplate.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtOwner As ucCustomFormTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents tpCopy As TabPage
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Label3 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label5 As Label
    Friend WithEvents sbProducts As ucSearchBox
    Friend WithEvents Label6 As Label
    Friend WithEvents tpNew As TabPage
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents tbEmpty As TabPage
    Friend WithEvents tbTemplate As TabPage
    Friend WithEvents Label8 As Label
    Friend WithEvents sbIssuer As ucSearchBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents cboTemplates As ucCustomFormComboBox
End Class
