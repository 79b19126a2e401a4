<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDMSLabel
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
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDMSLabel))
        ToolTip = New System.Windows.Forms.ToolTip(components)
        btnUncheckAllPublic = New MimevelControlsButton()
        btnUncheckAllTypes = New MimevelControlsButton()
        txtDescription = New ucCustomFormTextBox()
        btnCheckAllPublic = New MimevelControlsButton()
        btnCheckAllTypes = New MimevelControlsButton()
        GridLabels = New ucDataGridView()
        lblDatum = New System.Windows.Forms.Label()
        lblDescription = New System.Windows.Forms.Label()
        cmdCancel = New MimevelControlsButton()
        btnSaveSelection = New MimevelControlsButton()
        cmdOK = New MimevelControlsButton()
        dCreate = New ucSftDate()
        cmdVisitObject = New MimevelControlsButton()
        picIcon = New ucMimevelPictureBox()
        CType(GridLabels, ComponentModel.ISupportInitialize).BeginInit()
        CType(picIcon, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' btnUncheckAllPublic
        ' 
        btnUncheckAllPublic.BackColor = SystemColors.Window
        btnUncheckAllPublic.Cursor = Cursors.Default
        btnUncheckAllPublic.ForeColor = SystemColors.WindowText
        btnUncheckAllPublic.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btnUncheckAllPublic.Location = New Point(538, 31)
        btnUncheckAllPublic.Name = "btnUncheckAllPublic"
        btnUncheckAllPublic.RightToLeft = RightToLeft.No
        btnUncheckAllPublic.Size = New Size(31, 26)
        btnUncheckAllPublic.TabIndex = 43
        btnUncheckAllPublic.TextAlign = ContentAlignment.MiddleCenter
        ToolTip.SetToolTip(btnUncheckAllPublic, "Entfernt die getroffene Auswahl.")
        btnUncheckAllPublic.UseVisualStyleBackColor = False
        ' 
        ' btnUncheckAllTypes
        ' 
        btnUncheckAllTypes.BackColor = SystemColors.Window
        btnUncheckAllTypes.Cursor = Cursors.Default
        btnUncheckAllTypes.ForeColor = SystemColors.WindowText
        btnUncheckAllTypes.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btnUncheckAllTypes.Location = New Point(44, 31)
        btnUncheckAllTypes.Name = "btnUncheckAllTypes"
        btnUncheckAllTypes.RightToLeft = RightToLeft.No
        btnUncheckAllTypes.Size = New Size(31, 26)
        btnUncheckAllTypes.TabIndex = 38
        btnUncheckAllTypes.TextAlign = ContentAlignment.MiddleCenter
        ToolTip.SetToolTip(btnUncheckAllTypes, "Entfernt die getroffene Auswahl.")
        btnUncheckAllTypes.UseVisualStyleBackColor = False
        ' 
        ' txtDescription
        ' 
        txtDescription.AcceptsReturn = True
        txtDescription.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtDescription.BackColor = SystemColors.Window
        txtDescription.Cursor = Cursors.IBeam
        txtDescription.ForeColor = SystemColors.WindowText
        txtDescription.Location = New Point(7, 589)
        txtDescription.MaxLength = 0
        txtDescription.Multiline = True
        txtDescription.Name = "txtDescription"
        txtDescription.RightToLeft = RightToLeft.No
        txtDescription.Size = New Size(562, 59)
        txtDescription.TabIndex = 12
        ToolTip.SetToolTip(txtDescription, "Diese Bemerkung wird bei allen Dokumenten eingetragen. Die Bemerkung ist später in den Ereignissen sichtbar.")
        ' 
        ' btnCheckAllPublic
        ' 
        btnCheckAllPublic.BackColor = SystemColors.Window
        btnCheckAllPublic.Cursor = Cursors.Default
        btnCheckAllPublic.ForeColor = SystemColors.WindowText
        btnCheckAllPublic.Image = mimevel.res.Instances.Image("check_checked_16")
        btnCheckAllPublic.Location = New Point(501, 31)
        btnCheckAllPublic.Name = "btnCheckAllPublic"
        btnCheckAllPublic.RightToLeft = RightToLeft.No
        btnCheckAllPublic.Size = New Size(31, 26)
        btnCheckAllPublic.TabIndex = 44
        btnCheckAllPublic.TextAlign = ContentAlignment.MiddleCenter
        btnCheckAllPublic.UseVisualStyleBackColor = False
        ' 
        ' btnCheckAllTypes
        ' 
        btnCheckAllTypes.BackColor = SystemColors.Window
        btnCheckAllTypes.Cursor = Cursors.Default
        btnCheckAllTypes.ForeColor = SystemColors.WindowText
        btnCheckAllTypes.Image = mimevel.res.Instances.Image("check_checked_16")
        btnCheckAllTypes.Location = New Point(7, 31)
        btnCheckAllTypes.Name = "btnCheckAllTypes"
        btnCheckAllTypes.RightToLeft = RightToLeft.No
        btnCheckAllTypes.Size = New Size(31, 26)
        btnCheckAllTypes.TabIndex = 42
        btnCheckAllTypes.TextAlign = ContentAlignment.MiddleCenter
        btnCheckAllTypes.UseVisualStyleBackColor = False
        ' 
        ' GridLabels
        ' 
        GridLabels.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        GridLabels.BindingSource = Nothing
        GridLabels.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        GridLabels.Location = New Point(7, 63)
        GridLabels.Name = "GridLabels"
        GridLabels.RowHeadersVisible = False
        GridLabels.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        GridLabels.Size = New Size(562, 495)
        GridLabels.TabIndex = 16
        ' 
        ' lblDatum
        ' 
        lblDatum.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        lblDatum.BackColor = SystemColors.Window
        lblDatum.Location = New Point(399, 567)
        lblDatum.Name = "lblDatum"
        lblDatum.Size = New Size(60, 17)
        lblDatum.TabIndex = 17
        lblDatum.Text = "Datum:"
        ' 
        ' lblDescription
        ' 
        lblDescription.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblDescription.BackColor = SystemColors.Window
        lblDescription.Location = New Point(7, 567)
        lblDescription.Name = "lblDescription"
        lblDescription.Size = New Size(245, 17)
        lblDescription.TabIndex = 17
        lblDescription.Text = "zusätzliche Bemerkung:"
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        cmdCancel.Location = New Point(429, 654)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(140, 32)
        cmdCancel.TabIndex = 15
        cmdCancel.Text = "Abbrechen"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' btnSaveSelection
        ' 
        btnSaveSelection.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnSaveSelection.Location = New Point(7, 654)
        btnSaveSelection.Name = "btnSaveSelection"
        btnSaveSelection.Size = New Size(140, 32)
        btnSaveSelection.TabIndex = 1
        btnSaveSelection.Text = "Auswahl speichern"
        btnSaveSelection.UseVisualStyleBackColor = True
        ' 
        ' cmdOK
        ' 
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        cmdOK.Enabled = False
        cmdOK.Location = New Point(283, 654)
        cmdOK.Name = "cmdOK"
        cmdOK.Size = New Size(140, 32)
        cmdOK.TabIndex = 1
        cmdOK.Text = "OK"
        cmdOK.UseVisualStyleBackColor = True
        ' 
        ' dCreate
        ' 
        dCreate.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        dCreate.DateValue = Nothing
        dCreate.Location = New Point(465, 564)
        dCreate.Name = "dCreate"
        dCreate.Size = New Size(104, 20)
        dCreate.TabIndex = 13
        dCreate.ValidatingType = GetType(Date)
        dCreate.Value = Nothing
        ' 
        ' cmdVisitObject
        ' 
        cmdVisitObject.BackColor = SystemColors.Window
        cmdVisitObject.Cursor = Cursors.Default
        cmdVisitObject.ForeColor = SystemColors.WindowText
        cmdVisitObject.Location = New Point(136, 8)
        cmdVisitObject.Name = "cmdVisitObject"
        cmdVisitObject.RightToLeft = RightToLeft.No
        cmdVisitObject.Size = New Size(359, 49)
        cmdVisitObject.TabIndex = 10
        cmdVisitObject.UseVisualStyleBackColor = False
        ' 
        ' picIcon
        ' 
        picIcon.Cursor = Cursors.Default
        picIcon.Location = New Point(81, 8)
        picIcon.Name = "picIcon"
        picIcon.Size = New Size(49, 49)
        picIcon.TabIndex = 14
        picIcon.TabStop = False
        ' 
        ' frmDMSLabel
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(576, 694)
        Controls.Add(btnCheckAllPublic)
        Controls.Add(btnUncheckAllPublic)
        Controls.Add(btnCheckAllTypes)
        Controls.Add(btnUncheckAllTypes)
        Controls.Add(GridLabels)
        Controls.Add(lblDatum)
        Controls.Add(lblDescription)
        Controls.Add(cmdCancel)
        Controls.Add(btnSaveSelection)
        Controls.Add(cmdOK)
        Controls.Add(dCreate)
        Controls.Add(txtDescription)
        Controls.Add(cmdVisitObject)
        Controls.Add(picIcon)
        MaximizeBox = False
        MaximumSize = New Size(592, 32000)
        MinimumSize = New Size(592, 500)
        Name = "frmDMSLabel"
        CType(GridLabels, ComponentModel.ISupportInitialize).EndInit()
        CType(picIcon, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Public WithEvents dCreate As ucSftDate
    Public WithEvents txtDescription As ucCustomFormTextBox
    Public WithEvents cmdVisitObject As MimevelControlsButton
    Public WithEvents picIcon As ucMimevelPictureBox
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents GridLabels As ucDataGridView
    Friend WithEvents lblDescription As Label
    Friend WithEvents lblDatum As Label
    Friend WithEvents ToolTip As ToolTip
    Public WithEvents btnUncheckAllTypes As MimevelControlsButton
    Public WithEvents btnCheckAllTypes As MimevelControlsButton
    Public WithEvents btnCheckAllPublic As MimevelControlsButton
    Public WithEvents btnUncheckAllPublic As MimevelControlsButton
    Friend WithEvents btnSaveSelection As MimevelControlsButton

End Class
