<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewTaxOffice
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
        Me.components = New System.ComponentModel.Container()
        Me.txtKey = New ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboForms = New ucSearchBox()
        Me.gridDefaults = New ucDataGridView()
        Me.tbEmpty = New System.Windows.Forms.TabPage()
        Me.cmdOK = New MimevelControlsButton()
        Me.cmdCancel = New MimevelControlsButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New ucMimevelPictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.sbCountry = New ucSearchBox()
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.txtKey.IconColor = System.Drawing.SystemColors.Window
        Me.txtKey.Location = New System.Drawing.Point(182, 73)
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(447, 20)
        Me.txtKey.TabIndex = 0
        Me.txtKey.ValidatorType = clControlValidatorType.enCustomScript
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(95, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Finanzamtnummer:"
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
        Me.cboForms.ValidatorType = clControlValidatorType.enNone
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
        Me.Label3.Size = New System.Drawing.Size(195, 25)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Finanzamt anlegen"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Land:"
        '
        'sbCountry
        '
        Me.sbCountry.Alignment = HorizontalAlignment.Left
        Me.sbCountry.CategoryControlName = Nothing
        Me.sbCountry.CategoryFilterFieldID = Nothing
        Me.sbCountry.ControlName = Nothing
        Me.sbCountry.Data = Nothing
        Me.sbCountry.DefaultValue = "DE"
        Me.sbCountry.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbCountry.GroupByField = False
        Me.sbCountry.Location = New System.Drawing.Point(182, 95)
        Me.sbCountry.MaxDropDownItems = 20
        Me.sbCountry.MouseHovering = False
        Me.sbCountry.Name = "sbCountry"
        Me.sbCountry.SelectedKey = Nothing
        Me.sbCountry.Size = New System.Drawing.Size(447, 20)
        Me.sbCountry.TabIndex = 8
        Me.sbCountry.Tag = "set,02608|list,08"
        Me.sbCountry.UnselectEnabled = False
        Me.sbCountry.ValidatorErrorMessage = Nothing
        Me.sbCountry.ValidatorRegEx = Nothing
        Me.sbCountry.ValidatorType = clControlValidatorType.enNone
        '
        'frmNewTaxOffice
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 552)
        Me.Controls.Add(Me.sbCountry)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtKey)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewTaxOffice"
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtKey As ucCustomFormTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cboForms As ucSearchBox
    Friend WithEvents Label6 As Label
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents Label2 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents tbEmpty As TabPage
    Friend WithEvents sbCountry As ucSearchBox
End Class
