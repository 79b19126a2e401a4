<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWordFormOutputProFieldOptions
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWordFormOutputProFieldOptions))
        txtValue = New ucCodeMax()
        cboValue = New ucCustomFormComboBox()
        lblValue = New ucCustomFormLabel()
        frmElementProperties = New ucCustomFormGroupBox()
        btnApply = New ucCustomFormPictureButton()
        btnOK = New ucCustomFormPictureButton()
        btnCancel = New ucCustomFormPictureButton()
        frmElementProperties.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtValue
        ' 
        txtValue.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtValue.ControlName = Nothing
        txtValue.Data = ""
        txtValue.Language = Nothing
        txtValue.Location = New Point(6, 50)
        txtValue.Modified = False
        txtValue.Name = "txtValue"
        txtValue.ReadOnly = False
        txtValue.Size = New Size(671, 360)
        txtValue.TabIndex = 0
        ' 
        ' cboValue
        ' 
        cboValue.CategoryControlName = Nothing
        cboValue.CategoryFilterFieldID = Nothing
        cboValue.EditEntriesDelegate = Nothing
        cboValue.ItemHeight = 19
        cboValue.Location = New Point(87, 19)
        cboValue.MaxDropDownItems = 30
        cboValue.Name = "cboValue"
        cboValue.ShowAllColumnsInTextbox = False
        cboValue.Size = New Size(250, 25)
        cboValue.TabIndex = 1
        cboValue.UnselectEnabled = True
        cboValue.ValidatorErrorMessage = Nothing
        cboValue.ValidatorRegEx = Nothing
        cboValue.ValidatorType = clControlValidatorType.enNone
        ' 
        ' lblValue
        ' 
        lblValue.BackColor = SystemColors.Window
        lblValue.Caption = "Text"
        lblValue.ControlName = Nothing
        lblValue.Data = "Text"
        lblValue.Location = New Point(6, 19)
        lblValue.Name = "lblValue"
        lblValue.Size = New Size(75, 23)
        lblValue.TabIndex = 2
        lblValue.Text = "Text"
        ' 
        ' frmElementProperties
        ' 
        frmElementProperties.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        frmElementProperties.BackColor = SystemColors.Window
        frmElementProperties.Caption = "Feldeigenschaften"
        frmElementProperties.Checked = True
        frmElementProperties.ControlName = Nothing
        frmElementProperties.Controls.Add(btnApply)
        frmElementProperties.Controls.Add(lblValue)
        frmElementProperties.Controls.Add(txtValue)
        frmElementProperties.Controls.Add(cboValue)
        frmElementProperties.Data = CObj(True)
        frmElementProperties.Location = New Point(0, 0)
        frmElementProperties.Name = "frmElementProperties"
        frmElementProperties.Readonly = False
        frmElementProperties.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        frmElementProperties.ShowCheckbox = False
        frmElementProperties.Size = New Size(683, 416)
        frmElementProperties.TabIndex = 5
        frmElementProperties.TabStop = False
        frmElementProperties.Text = "Feldeigenschaften"
        ' 
        ' btnApply
        ' 
        btnApply.Caption = ""
        btnApply.ControlName = Nothing
        btnApply.id = Nothing
        btnApply.Location = New Point(343, 19)
        btnApply.Name = "btnApply"
        btnApply.Picture = "ok,16"
        btnApply.Size = New Size(30, 25)
        btnApply.TabIndex = 3
        btnApply.TextImageRelation = TextImageRelation.ImageBeforeText
        btnApply.UseCustomPainting = True
        btnApply.UseVisualStyleBackColor = True
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.Caption = "Ok"
        btnOK.ControlName = Nothing
        btnOK.Data = "Ok"
        btnOK.id = Nothing
        btnOK.Location = New Point(490, 422)
        btnOK.Name = "btnOK"
        btnOK.Picture = Nothing
        btnOK.Size = New Size(88, 27)
        btnOK.TabIndex = 6
        btnOK.Text = "Ok"
        btnOK.TextImageRelation = TextImageRelation.ImageBeforeText
        btnOK.UseCustomPainting = True
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.Caption = "Abbrechen"
        btnCancel.ControlName = Nothing
        btnCancel.Data = "Abbrechen"
        btnCancel.id = Nothing
        btnCancel.Location = New Point(584, 422)
        btnCancel.Name = "btnCancel"
        btnCancel.Picture = Nothing
        btnCancel.Size = New Size(88, 27)
        btnCancel.TabIndex = 7
        btnCancel.Text = "Abbrechen"
        btnCancel.TextImageRelation = TextImageRelation.ImageBeforeText
        btnCancel.UseCustomPainting = True
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmWordFormOutputProFieldOptions
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(684, 461)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(frmElementProperties)
        MinimumSize = New Size(400, 300)
        Name = "frmWordFormOutputProFieldOptions"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "frmOutputProWordFormFieldOptions"
        frmElementProperties.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents txtValue As ucCodeMax
    Friend WithEvents cboValue As ucCustomFormComboBox
    Friend WithEvents lblValue As ucCustomFormLabel
    Friend WithEvents frmElementProperties As ucCustomFormGroupBox
    Friend WithEvents btnOK As ucCustomFormPictureButton
    Friend WithEvents btnCancel As ucCustomFormPictureButton
    Friend WithEvents btnApply As ucCustomFormPictureButton
End Class
