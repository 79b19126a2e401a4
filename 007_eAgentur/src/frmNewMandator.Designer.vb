<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewMandator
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
        Me.txtOwner = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gridDefaults = New eAgentur.ucDataGridView()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboType = New eAgentur.ucCustomFormComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboAddressType = New eAgentur.ucCustomFormComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtOwner
        '
        Me.txtOwner.Alignment = HorizontalAlignment.Left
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
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Mandant:"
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
        Me.Label3.Size = New System.Drawing.Size(203, 25)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Mandanten anlegen"
        '
        'cboType
        '
        Me.cboType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboType.CategoryControlName = Nothing
        Me.cboType.CategoryFilterFieldID = Nothing
        Me.cboType.EditEntriesDelegate = Nothing
        Me.cboType.Location = New System.Drawing.Point(182, 99)
        Me.cboType.MaxDropDownItems = 30
        Me.cboType.Name = "cboType"
        Me.cboType.ShowAllColumnsInTextbox = False
        Me.cboType.Size = New System.Drawing.Size(447, 21)
        Me.cboType.TabIndex = 1
        Me.cboType.Tag = "set,H0817"
        Me.cboType.UnselectEnabled = False
        Me.cboType.ValidatorErrorMessage = Nothing
        Me.cboType.ValidatorRegEx = Nothing
        Me.cboType.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Mandantentyp:"
        '
        'cboAddressType
        '
        Me.cboAddressType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboAddressType.CategoryControlName = Nothing
        Me.cboAddressType.CategoryFilterFieldID = Nothing
        Me.cboAddressType.EditEntriesDelegate = Nothing
        Me.cboAddressType.Location = New System.Drawing.Point(182, 124)
        Me.cboAddressType.MaxDropDownItems = 30
        Me.cboAddressType.Name = "cboAddressType"
        Me.cboAddressType.ShowAllColumnsInTextbox = False
        Me.cboAddressType.Size = New System.Drawing.Size(447, 21)
        Me.cboAddressType.TabIndex = 1
        Me.cboAddressType.Tag = "set,B0891|list,B9000,B9800|listfilter,B9805,0&B9812,1"
        Me.cboAddressType.UnselectEnabled = False
        Me.cboAddressType.ValidatorErrorMessage = Nothing
        Me.cboAddressType.ValidatorRegEx = Nothing
        Me.cboAddressType.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 124)
        Me.Label4.Name = "Label5"
        Me.Label4.Size = New System.Drawing.Size(78, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Adresstyp:"
        '
        'frmNewMandator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 552)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cboAddressType)
        Me.Controls.Add(Me.txtOwner)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewMandator"
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtOwner As ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents cboType As ucCustomFormComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboAddressType As ucCustomFormComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
End Class
