<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAuthenticatorListEditor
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
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.PanelMain = New System.Windows.Forms.Panel()
        Me.panelGroupTop = New System.Windows.Forms.Panel()
        Me.PanelRight = New System.Windows.Forms.Panel()
        Me.txtDesc = New eAgentur.ucCustomFormTextBox()
        Me.grpDetails = New eAgentur.ucGroupBox()
        Me.LabelName = New System.Windows.Forms.Label()
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.LabelAAGUID = New System.Windows.Forms.Label()
        Me.txtAAGUID = New eAgentur.ucCustomFormTextBox()
        Me.LabelSecretAllowed = New System.Windows.Forms.Label()
        Me.chkSecretAllowed = New System.Windows.Forms.CheckBox()
        Me.PanelLeft = New System.Windows.Forms.Panel()
        Me.PanelLeftFill = New System.Windows.Forms.Panel()
        Me.gridAuthenticators = New eAgentur.ucCustomDataGridView()
        Me.PanelLeftTop = New System.Windows.Forms.Panel()
        Me.btnAdd = New eAgentur.ucCustomFormPictureButton()
        Me.btnDelete = New eAgentur.ucCustomFormPictureButton()
        Me.btnOK = New eAgentur.MimevelControlsButton()
        Me.btnCancel = New eAgentur.MimevelControlsButton()
        Me.PanelMain.SuspendLayout()
        Me.panelGroupTop.SuspendLayout()
        Me.PanelRight.SuspendLayout()
        Me.grpDetails.SuspendLayout()
        Me.PanelLeft.SuspendLayout()
        Me.PanelLeftFill.SuspendLayout()
        CType(Me.gridAuthenticators, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelLeftTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelMain
        '
        Me.PanelMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.PanelMain.Controls.Add(Me.panelGroupTop)
        Me.PanelMain.Location = New System.Drawing.Point(10, 10)
        Me.PanelMain.Name = "PanelMain"
        Me.PanelMain.Size = New System.Drawing.Size(700, 360)
        Me.PanelMain.TabIndex = 0
        '
        'panelGroupTop
        '
        Me.panelGroupTop.Controls.Add(Me.PanelRight)
        Me.panelGroupTop.Controls.Add(Me.PanelLeft)
        Me.panelGroupTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelGroupTop.Location = New System.Drawing.Point(0, 0)
        Me.panelGroupTop.Name = "panelGroupTop"
        Me.panelGroupTop.Size = New System.Drawing.Size(700, 360)
        Me.panelGroupTop.TabIndex = 0
        '
        'PanelRight
        '
        Me.PanelRight.Controls.Add(Me.txtDesc)
        Me.PanelRight.Controls.Add(Me.grpDetails)
        Me.PanelRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelRight.Location = New System.Drawing.Point(350, 0)
        Me.PanelRight.Name = "PanelRight"
        Me.PanelRight.Padding = New System.Windows.Forms.Padding(8)
        Me.PanelRight.Size = New System.Drawing.Size(350, 360)
        Me.PanelRight.TabIndex = 1
        '
        'txtDesc
        '
        Me.txtDesc.BackColor = System.Drawing.SystemColors.Control
        Me.txtDesc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDesc.Location = New System.Drawing.Point(8, 143)
        Me.txtDesc.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.ReadOnly = True
        Me.txtDesc.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDesc.Size = New System.Drawing.Size(334, 209)
        Me.txtDesc.TabIndex = 6
        Me.txtDesc.Text = "Wenn die Liste leer ist, sind alle Authentifikatoren erlaubt. Andernfalls sind nu" & 
    "r die konfigurierten gültig. Ein ""*"" im AAGUID-Feld erlaubt ebenfalls alle Authe" & 
    "ntifikatoren."
        '
        'grpDetails
        '
        Me.grpDetails.Checked = True
        Me.grpDetails.Controls.Add(Me.LabelName)
        Me.grpDetails.Controls.Add(Me.txtName)
        Me.grpDetails.Controls.Add(Me.LabelAAGUID)
        Me.grpDetails.Controls.Add(Me.txtAAGUID)
        Me.grpDetails.Controls.Add(Me.LabelSecretAllowed)
        Me.grpDetails.Controls.Add(Me.chkSecretAllowed)
        Me.grpDetails.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpDetails.Enabled = False
        Me.grpDetails.Location = New System.Drawing.Point(8, 8)
        Me.grpDetails.Name = "grpDetails"
        Me.grpDetails.Padding = New System.Windows.Forms.Padding(6)
        Me.grpDetails.Readonly = False
        Me.grpDetails.ShowCheckbox = False
        Me.grpDetails.Size = New System.Drawing.Size(334, 135)
        Me.grpDetails.TabIndex = 0
        Me.grpDetails.TabStop = False
        Me.grpDetails.Text = "Selected Authenticator"
        '
        'LabelName
        '
        Me.LabelName.Location = New System.Drawing.Point(12, 28)
        Me.LabelName.Name = "LabelName"
        Me.LabelName.Size = New System.Drawing.Size(50, 23)
        Me.LabelName.TabIndex = 0
        Me.LabelName.Text = "Name"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(72, 26)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(250, 23)
        Me.txtName.TabIndex = 1
        '
        'LabelAAGUID
        '
        Me.LabelAAGUID.Location = New System.Drawing.Point(12, 62)
        Me.LabelAAGUID.Name = "LabelAAGUID"
        Me.LabelAAGUID.Size = New System.Drawing.Size(50, 23)
        Me.LabelAAGUID.TabIndex = 2
        Me.LabelAAGUID.Text = "AAGUID"
        '
        'txtAAGUID
        '
        Me.txtAAGUID.Location = New System.Drawing.Point(72, 60)
        Me.txtAAGUID.Name = "txtAAGUID"
        Me.txtAAGUID.Size = New System.Drawing.Size(250, 23)
        Me.txtAAGUID.TabIndex = 3
        '
        'LabelSecretAllowed
        '
        Me.LabelSecretAllowed.Location = New System.Drawing.Point(9, 99)
        Me.LabelSecretAllowed.Name = "LabelSecretAllowed"
        Me.LabelSecretAllowed.Size = New System.Drawing.Size(197, 23)
        Me.LabelSecretAllowed.TabIndex = 4
        Me.LabelSecretAllowed.Text = "Verwendung für 'secret' erlauben"
        '
        'chkSecretAllowed
        '
        Me.chkSecretAllowed.Location = New System.Drawing.Point(212, 96)
        Me.chkSecretAllowed.Name = "chkSecretAllowed"
        Me.chkSecretAllowed.Size = New System.Drawing.Size(15, 23)
        Me.chkSecretAllowed.TabIndex = 5
        '
        'PanelLeft
        '
        Me.PanelLeft.Controls.Add(Me.PanelLeftFill)
        Me.PanelLeft.Controls.Add(Me.PanelLeftTop)
        Me.PanelLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelLeft.Location = New System.Drawing.Point(0, 0)
        Me.PanelLeft.Name = "PanelLeft"
        Me.PanelLeft.Size = New System.Drawing.Size(350, 360)
        Me.PanelLeft.TabIndex = 0
        '
        'PanelLeftFill
        '
        Me.PanelLeftFill.Controls.Add(Me.gridAuthenticators)
        Me.PanelLeftFill.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelLeftFill.Location = New System.Drawing.Point(0, 39)
        Me.PanelLeftFill.Name = "PanelLeftFill"
        Me.PanelLeftFill.Size = New System.Drawing.Size(350, 321)
        Me.PanelLeftFill.TabIndex = 1
        '
        'gridAuthenticators
        '
        Me.gridAuthenticators.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridAuthenticators.ColumnHeaderTextStyle = False
        Me.gridAuthenticators.ControlName = Nothing
        Me.gridAuthenticators.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridAuthenticators.Location = New System.Drawing.Point(0, 0)
        Me.gridAuthenticators.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.gridAuthenticators.Name = "gridAuthenticators"
        Me.gridAuthenticators.Size = New System.Drawing.Size(350, 321)
        Me.gridAuthenticators.TabIndex = 0
        '
        'PanelLeftTop
        '
        Me.PanelLeftTop.Controls.Add(Me.btnAdd)
        Me.PanelLeftTop.Controls.Add(Me.btnDelete)
        Me.PanelLeftTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelLeftTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelLeftTop.Name = "PanelLeftTop"
        Me.PanelLeftTop.Size = New System.Drawing.Size(350, 39)
        Me.PanelLeftTop.TabIndex = 0
        '
        'btnAdd
        '
        Me.btnAdd.Caption = ""
        Me.btnAdd.ControlName = Nothing
        Me.btnAdd.id = Nothing
        Me.btnAdd.Location = New System.Drawing.Point(8, 8)
        Me.btnAdd.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Picture = Nothing
        Me.btnAdd.Size = New System.Drawing.Size(24, 24)
        Me.btnAdd.TabIndex = 1
        Me.btnAdd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnAdd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnAdd.UseCustomPainting = True
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Caption = ""
        Me.btnDelete.ControlName = Nothing
        Me.btnDelete.id = Nothing
        Me.btnDelete.Location = New System.Drawing.Point(40, 8)
        Me.btnDelete.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Picture = Nothing
        Me.btnDelete.Size = New System.Drawing.Size(24, 24)
        Me.btnDelete.TabIndex = 2
        Me.btnDelete.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDelete.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnDelete.UseCustomPainting = True
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(540, 388)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 27)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(632, 388)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 27)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        '
        'frmAuthenticatorListEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(720, 430)
        Me.Controls.Add(Me.PanelMain)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmAuthenticatorListEditor"
        Me.Text = "Authenticator List Editor"
        Me.PanelMain.ResumeLayout(False)
        Me.panelGroupTop.ResumeLayout(False)
        Me.PanelRight.ResumeLayout(False)
        Me.PanelRight.PerformLayout()
        Me.grpDetails.ResumeLayout(False)
        Me.grpDetails.PerformLayout()
        Me.PanelLeft.ResumeLayout(False)
        Me.PanelLeftFill.ResumeLayout(False)
        CType(Me.gridAuthenticators, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelLeftTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelMain As Panel
    Friend WithEvents panelGroupTop As Panel
    Friend WithEvents PanelLeft As Panel
    Friend WithEvents PanelLeftTop As Panel
    Friend WithEvents PanelLeftFill As Panel
    Friend WithEvents PanelRight As Panel
    Friend WithEvents gridAuthenticators As ucCustomDataGridView
    Friend WithEvents btnAdd As ucCustomFormPictureButton
    Friend WithEvents btnDelete As ucCustomFormPictureButton
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents grpDetails As ucGroupBox
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents txtAAGUID As ucCustomFormTextBox
    Friend WithEvents chkSecretAllowed As CheckBox
    Friend WithEvents txtDesc As ucCustomFormTextBox
    Friend WithEvents LabelName As Label
    Friend WithEvents LabelAAGUID As Label
    Friend WithEvents LabelSecretAllowed As Label
End Class
