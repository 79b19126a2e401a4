<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewRisk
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
        Me.components = New System.ComponentModel.Container()
        Me.txtAdditionalName = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboForms = New eAgentur.ucSearchBox()
        Me.gridDefaults = New eAgentur.ucDataGridView()
        Me.tbEmpty = New System.Windows.Forms.TabPage()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboBaseRisk = New eAgentur.ucCustomFormComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cbResponsible = New eAgentur.ucCustomFormComboBox()
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtAdditionalName
        '
        Me.txtAdditionalName.Alignment = HorizontalAlignment.Left
        Me.txtAdditionalName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAdditionalName.ControlName = Nothing
        Me.txtAdditionalName.Data = ""
        Me.txtAdditionalName.Format = ""
        Me.txtAdditionalName.IconColor = System.Drawing.SystemColors.Window
        Me.txtAdditionalName.Location = New System.Drawing.Point(182, 73)
        Me.txtAdditionalName.Name = "txtAdditionalName"
        Me.txtAdditionalName.Size = New System.Drawing.Size(447, 20)
        Me.txtAdditionalName.TabIndex = 0
        Me.txtAdditionalName.ValidatorType = Global.eAgentur.clControlValidatorType.enCustomScript
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(103, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Zusatzbezeichnung:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(0, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 23)
        Me.Label4.TabIndex = 0
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(0, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 23)
        Me.Label6.TabIndex = 0
        '
        'cboForms
        '
        Me.cboForms.Alignment = HorizontalAlignment.Left
        Me.cboForms.CategoryControlName = Nothing
        Me.cboForms.CategoryFilterFieldID = Nothing
        Me.cboForms.ControlName = Nothing
        Me.cboForms.Data = Nothing
        Me.cboForms.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboForms.GroupByField = False
        Me.cboForms.Location = New System.Drawing.Point(0, 0)
        Me.cboForms.MaxDropDownItems = 20
        Me.cboForms.MouseHovering = False
        Me.cboForms.Name = "cboForms"
        Me.cboForms.SelectedKey = Nothing
        Me.cboForms.Size = New System.Drawing.Size(100, 20)
        Me.cboForms.TabIndex = 0
        Me.cboForms.UnselectEnabled = False
        Me.cboForms.ValidatorErrorMessage = Nothing
        Me.cboForms.ValidatorRegEx = Nothing
        Me.cboForms.ValidatorType = Global.eAgentur.clControlValidatorType.enNone
        '
        'gridDefaults
        '
        Me.gridDefaults.CheckedRows = 0
        Me.gridDefaults.Location = New System.Drawing.Point(0, 0)
        Me.gridDefaults.Name = "gridDefaults"
        Me.gridDefaults.Size = New System.Drawing.Size(240, 150)
        Me.gridDefaults.TabIndex = 0
        '
        'tbEmpty
        '
        Me.tbEmpty.Location = New System.Drawing.Point(0, 0)
        Me.tbEmpty.Name = "tbEmpty"
        Me.tbEmpty.Size = New System.Drawing.Size(200, 100)
        Me.tbEmpty.TabIndex = 0
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(394, 514)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 2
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
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label3)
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
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(70, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(154, 25)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Risiko anlegen"
        '
        'cboBaseRisk
        '
        Me.cboBaseRisk.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboBaseRisk.CategoryControlName = Nothing
        Me.cboBaseRisk.CategoryFilterFieldID = Nothing
        Me.cboBaseRisk.EditEntriesDelegate = Nothing
        Me.cboBaseRisk.Location = New System.Drawing.Point(182, 98)
        Me.cboBaseRisk.MaxDropDownItems = 30
        Me.cboBaseRisk.Name = "cboBaseRisk"
        Me.cboBaseRisk.ShowAllColumnsInTextbox = False
        Me.cboBaseRisk.Size = New System.Drawing.Size(447, 21)
        Me.cboBaseRisk.TabIndex = 1
        Me.cboBaseRisk.Tag = "set,R76R0"
        Me.cboBaseRisk.UnselectEnabled = False
        Me.cboBaseRisk.ValidatorErrorMessage = Nothing
        Me.cboBaseRisk.ValidatorRegEx = Nothing
        Me.cboBaseRisk.ValidatorType = Global.eAgentur.clControlValidatorType.enNone
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Basisrisiko:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(18, 128)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(86, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Verantwortlicher:"
        '
        'cbResponsible
        '
        Me.cbResponsible.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbResponsible.CategoryControlName = Nothing
        Me.cbResponsible.CategoryFilterFieldID = Nothing
        Me.cbResponsible.EditEntriesDelegate = Nothing
        Me.cbResponsible.Location = New System.Drawing.Point(182, 124)
        Me.cbResponsible.MaxDropDownItems = 30
        Me.cbResponsible.Name = "cbResponsible"
        Me.cbResponsible.ShowAllColumnsInTextbox = False
        Me.cbResponsible.Size = New System.Drawing.Size(447, 21)
        Me.cbResponsible.TabIndex = 9
        Me.cbResponsible.Tag = "set,R7698|list,98|listfilter,98800,!mimevelOnlineAPI+98800,!API-Backoffice+98800," &
    "!API-Frontdesk+98800,!API-OpenData"
        Me.cbResponsible.UnselectEnabled = False
        Me.cbResponsible.ValidatorErrorMessage = Nothing
        Me.cbResponsible.ValidatorRegEx = Nothing
        Me.cbResponsible.ValidatorType = Global.eAgentur.clControlValidatorType.enNotEmpty
        '
        'frmNewRisk
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 552)
        Me.Controls.Add(Me.cbResponsible)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboBaseRisk)
        Me.Controls.Add(Me.txtAdditionalName)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewRisk"
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtAdditionalName As ucCustomFormTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cboForms As ucSearchBox
    Friend WithEvents Label6 As Label
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents cboBaseRisk As ucCustomFormComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents tbEmpty As TabPage
    Friend WithEvents Label5 As Label
    Friend WithEvents cbResponsible As ucCustomFormComboBox
End Class
