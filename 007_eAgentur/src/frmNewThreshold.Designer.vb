<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewThreshold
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
        Me.txtName = New eAgentur.ucCustomFormTextBox()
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
        Me.cbType = New eAgentur.ucCustomFormComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cbMandator = New eAgentur.ucCustomFormComboBox()
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.txtName.Location = New System.Drawing.Point(186, 102)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(447, 20)
        Me.txtName.TabIndex = 0
        Me.txtName.ValidatorType = eAgentur.clControlValidatorType.enCustomScript
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 105)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Name:"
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
        Me.cboForms.Alignment = System.Windows.Forms.HorizontalAlignment.Left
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
        Me.cboForms.ValidatorType = eAgentur.clControlValidatorType.enNone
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
        Me.PictureBox1.Location = New System.Drawing.Point(25, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(80, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(228, 25)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Anlagegrenze anlegen"
        '
        'cbType
        '
        Me.cbType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbType.CategoryControlName = Nothing
        Me.cbType.CategoryFilterFieldID = Nothing
        Me.cbType.EditEntriesDelegate = Nothing
        Me.cbType.Location = New System.Drawing.Point(186, 128)
        Me.cbType.MaxDropDownItems = 30
        Me.cbType.Name = "cbType"
        Me.cbType.ShowAllColumnsInTextbox = False
        Me.cbType.Size = New System.Drawing.Size(447, 21)
        Me.cbType.TabIndex = 1
        Me.cbType.Tag = ""
        Me.cbType.UnselectEnabled = False
        Me.cbType.ValidatorErrorMessage = Nothing
        Me.cbType.ValidatorRegEx = Nothing
        Me.cbType.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 131)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Anlagegrenze:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(22, 77)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Mandant:"
        '
        'cbMandator
        '
        Me.cbMandator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbMandator.CategoryControlName = Nothing
        Me.cbMandator.CategoryFilterFieldID = Nothing
        Me.cbMandator.EditEntriesDelegate = Nothing
        Me.cbMandator.Location = New System.Drawing.Point(186, 75)
        Me.cbMandator.MaxDropDownItems = 30
        Me.cbMandator.Name = "cbMandator"
        Me.cbMandator.ShowAllColumnsInTextbox = False
        Me.cbMandator.Size = New System.Drawing.Size(447, 21)
        Me.cbMandator.TabIndex = 9
        Me.cbMandator.Tag = "list,H0000"
        Me.cbMandator.UnselectEnabled = False
        Me.cbMandator.ValidatorErrorMessage = Nothing
        Me.cbMandator.ValidatorRegEx = Nothing
        Me.cbMandator.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'frmNewThreshold
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 552)
        Me.Controls.Add(Me.cbMandator)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbType)
        Me.Controls.Add(Me.txtName)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewThreshold"
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As eAgentur.ucMimevelPictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboForms As ucSearchBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents cbType As ucCustomFormComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbEmpty As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As Label
    Friend WithEvents cbMandator As ucCustomFormComboBox
End Class
