<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewPlan
    Inherits frmManagedForm

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.tpCopy = New System.Windows.Forms.TabPage()
        Me.chkNewAccounts = New eAgentur.ucCustomFormCheckBox()
        Me.lblForms = New System.Windows.Forms.Label()
        Me.cboPlans = New eAgentur.ucSearchBox()
        Me.tpEmptyReport = New System.Windows.Forms.TabPage()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.lblChoice = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboProduct = New eAgentur.ucCustomFormComboBox()
        Me.tpCopy.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Alignment = 0
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.ControlName = Nothing
        Me.txtName.Data = ""
        Me.txtName.Format = ""
        Me.txtName.IconColor = System.Drawing.SystemColors.Window
        Me.txtName.Location = New System.Drawing.Point(182, 73)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(332, 20)
        Me.txtName.TabIndex = 0
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(18, 76)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(110, 13)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "Name für neuen Plan:"
        '
        'tpCopy
        '
        Me.tpCopy.Controls.Add(Me.chkNewAccounts)
        Me.tpCopy.Controls.Add(Me.lblForms)
        Me.tpCopy.Controls.Add(Me.cboPlans)
        Me.tpCopy.Location = New System.Drawing.Point(4, 22)
        Me.tpCopy.Name = "tpCopy"
        Me.tpCopy.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCopy.Size = New System.Drawing.Size(489, 307)
        Me.tpCopy.TabIndex = 1
        Me.tpCopy.Text = "Kopie eines bestehenden Plans"
        Me.tpCopy.UseVisualStyleBackColor = True
        '
        'chkNewAccounts
        '
        Me.chkNewAccounts.AutoSize = True
        Me.chkNewAccounts.Caption = "neue Ist-Konten vergeben"
        Me.chkNewAccounts.ControlName = Nothing
        Me.chkNewAccounts.Data = False
        Me.chkNewAccounts.Location = New System.Drawing.Point(33, 117)
        Me.chkNewAccounts.Name = "chkNewAccounts"
        Me.chkNewAccounts.Size = New System.Drawing.Size(149, 17)
        Me.chkNewAccounts.TabIndex = 3
        Me.chkNewAccounts.Text = "neue Ist-Konten vergeben"
        Me.chkNewAccounts.UseVisualStyleBackColor = True
        Me.chkNewAccounts.Value = False
        '
        'lblForms
        '
        Me.lblForms.AutoSize = True
        Me.lblForms.Location = New System.Drawing.Point(30, 52)
        Me.lblForms.Name = "lblForms"
        Me.lblForms.Size = New System.Drawing.Size(206, 13)
        Me.lblForms.TabIndex = 2
        Me.lblForms.Text = "Wählen Sie den zu kopierenden Plan aus:"
        '
        'cboPlans
        '
        Me.cboPlans.Alignment = 0
        Me.cboPlans.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboPlans.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.cboPlans.CategoryControlName = Nothing
        Me.cboPlans.CategoryFilterFieldID = Nothing
        Me.cboPlans.ControlName = Nothing
        Me.cboPlans.Data = Nothing
        Me.cboPlans.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPlans.GroupByField = False
        Me.cboPlans.Location = New System.Drawing.Point(33, 78)
        Me.cboPlans.MaxDropDownItems = 30
        Me.cboPlans.MouseHovering = False
        Me.cboPlans.Name = "cboPlans"
        Me.cboPlans.SelectedKey = Nothing
        Me.cboPlans.ShowAllColumnsInTextbox = False
        Me.cboPlans.Size = New System.Drawing.Size(342, 20)
        Me.cboPlans.TabIndex = 0
        Me.cboPlans.Tag = "list,P0000,P0800,P0621|filter,P06Q2,empty"
        Me.cboPlans.UnselectEnabled = False
        Me.cboPlans.ValidatorErrorMessage = Nothing
        Me.cboPlans.ValidatorRegEx = Nothing
        Me.cboPlans.ValidatorType = clControlValidatorType.enNone
        '
        'tpEmptyReport
        '
        Me.tpEmptyReport.Location = New System.Drawing.Point(4, 22)
        Me.tpEmptyReport.Name = "tpEmptyReport"
        Me.tpEmptyReport.Padding = New System.Windows.Forms.Padding(3)
        Me.tpEmptyReport.Size = New System.Drawing.Size(489, 307)
        Me.tpEmptyReport.TabIndex = 0
        Me.tpEmptyReport.Text = "leerer Plan"
        Me.tpEmptyReport.UseVisualStyleBackColor = True
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpEmptyReport)
        Me.tcOptions.Controls.Add(Me.tpCopy)
        Me.tcOptions.Location = New System.Drawing.Point(21, 175)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(497, 333)
        Me.tcOptions.TabIndex = 2
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(279, 514)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(409, 514)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblChoice
        '
        Me.lblChoice.AutoSize = True
        Me.lblChoice.Location = New System.Drawing.Point(18, 156)
        Me.lblChoice.Name = "lblChoice"
        Me.lblChoice.Size = New System.Drawing.Size(190, 13)
        Me.lblChoice.TabIndex = 1
        Me.lblChoice.Text = "Wie soll der neue Plan erstellt werden?"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.lblHeader)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(530, 61)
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
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(70, 20)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(143, 25)
        Me.lblHeader.TabIndex = 1
        Me.lblHeader.Text = "Plan erstellen"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 106)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(119, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Produkt für neuen Plan:"
        '
        'cboProduct
        '
        Me.cboProduct.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboProduct.CategoryControlName = Nothing
        Me.cboProduct.CategoryFilterFieldID = Nothing
        Me.cboProduct.EditEntriesDelegate = Nothing
        Me.cboProduct.Location = New System.Drawing.Point(182, 106)
        Me.cboProduct.MaxDropDownItems = 30
        Me.cboProduct.Name = "cboProduct"
        Me.cboProduct.ShowAllColumnsInTextbox = False
        Me.cboProduct.Size = New System.Drawing.Size(332, 21)
        Me.cboProduct.TabIndex = 9
        Me.cboProduct.Tag = "list,21"
        Me.cboProduct.UnselectEnabled = False
        Me.cboProduct.ValidatorErrorMessage = Nothing
        Me.cboProduct.ValidatorRegEx = Nothing
        Me.cboProduct.ValidatorType = clControlValidatorType.enNone
        '
        'frmNewPlan
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 552)
        Me.Controls.Add(Me.cboProduct)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.lblChoice)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewPlan"
        Me.tpCopy.ResumeLayout(False)
        Me.tpCopy.PerformLayout()
        Me.tcOptions.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents tpCopy As System.Windows.Forms.TabPage
    Friend WithEvents tpEmptyReport As System.Windows.Forms.TabPage
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents lblChoice As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents cboPlans As eAgentur.ucSearchBox
    Friend WithEvents lblForms As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboProduct As eAgentur.ucCustomFormComboBox
    Friend WithEvents chkNewAccounts As ucCustomFormCheckBox
End Class
