<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWiedervorlageCallCenterUI
    Inherits frmManagedForm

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
        Me.ucAlarm = New eAgentur.ucCustomFormDateField()
        Me.txtDescription = New eAgentur.ucCustomFormTextBox()
        Me.txtSubject = New eAgentur.ucCustomFormTextBox()
        Me.frAction = New eAgentur.ucGroupBox()
        Me.pnlActionFlow = New System.Windows.Forms.FlowLayoutPanel()
        Me.lbCreator = New System.Windows.Forms.Label()
        Me.picIcon = New eAgentur.ucMimevelPictureBox()
        Me.cmdSave = New eAgentur.MimevelControlsButton()
        Me.txtAlarm = New eAgentur.ucCustomFormTextBox()
        Me.txtAttribute = New eAgentur.ucCustomFormTextBox()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ucUser = New eAgentur.ucSearchBox()
        Me.ContainerMain = New System.Windows.Forms.SplitContainer()
        Me.ContainerLeft = New System.Windows.Forms.SplitContainer()
        Me.cfCustomer = New eAgentur.ucCustomForm()
        Me.cfHistory = New eAgentur.ucCustomForm()
        Me.frCallDirection = New eAgentur.ucGroupBox()
        Me.radioOutbound = New eAgentur.ucCustomFormRadioButton()
        Me.radioInbound = New eAgentur.ucCustomFormRadioButton()
        Me.Validator = New eAgentur.ucCustomFormValidationResult()
        Me.frSchedule = New eAgentur.ucGroupBox()
        Me.chkImmediate = New eAgentur.ucCustomFormCheckBox()
        Me.Label1_2 = New System.Windows.Forms.Label()
        Me.Label1_0 = New System.Windows.Forms.Label()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.frTodos = New eAgentur.ucGroupBox()
        Me.pnlTodoFlow = New System.Windows.Forms.FlowLayoutPanel()
        Me.ttToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.radioNE = New eAgentur.ucCustomFormRadioButton()
        Me.frAction.SuspendLayout()
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ContainerMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContainerMain.Panel1.SuspendLayout()
        Me.ContainerMain.Panel2.SuspendLayout()
        Me.ContainerMain.SuspendLayout()
        CType(Me.ContainerLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContainerLeft.Panel1.SuspendLayout()
        Me.ContainerLeft.Panel2.SuspendLayout()
        Me.ContainerLeft.SuspendLayout()
        Me.frCallDirection.SuspendLayout()
        Me.frSchedule.SuspendLayout()
        Me.frTodos.SuspendLayout()
        Me.SuspendLayout()
        '
        'ucAlarm
        '
        Me.ucAlarm.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucAlarm.DateValue = Nothing
        Me.ucAlarm.Location = New System.Drawing.Point(191, 18)
        Me.ucAlarm.Name = "ucAlarm"
        Me.ucAlarm.Size = New System.Drawing.Size(79, 20)
        Me.ucAlarm.TabIndex = 2
        Me.ucAlarm.ValidatingType = GetType(Date)
        Me.ucAlarm.Value = Nothing
        '
        'txtDescription
        '
        Me.txtDescription.AcceptsReturn = True
        Me.txtDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDescription.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDescription.Location = New System.Drawing.Point(3, 130)
        Me.txtDescription.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.txtDescription.MaxLength = 0
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDescription.Size = New System.Drawing.Size(321, 104)
        Me.txtDescription.TabIndex = 5
        Me.ToolTip.SetToolTip(Me.txtDescription, "Bemerkung")
        '
        'txtSubject
        '
        Me.txtSubject.AcceptsReturn = True
        Me.txtSubject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSubject.BackColor = System.Drawing.SystemColors.Window
        Me.txtSubject.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSubject.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSubject.Location = New System.Drawing.Point(3, 107)
        Me.txtSubject.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.txtSubject.MaxLength = 0
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSubject.Size = New System.Drawing.Size(321, 20)
        Me.txtSubject.TabIndex = 4
        Me.ToolTip.SetToolTip(Me.txtSubject, "Betreff")
        '
        'frAction
        '
        Me.frAction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frAction.Controls.Add(Me.pnlActionFlow)
        Me.frAction.ForeColor = System.Drawing.SystemColors.WindowText
        Me.frAction.Location = New System.Drawing.Point(3, 358)
        Me.frAction.Name = "frAction"
        Me.frAction.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frAction.Size = New System.Drawing.Size(321, 94)
        Me.frAction.TabIndex = 2
        Me.frAction.TabStop = False
        Me.frAction.Text = "Aktionen"
        '
        'pnlActionFlow
        '
        Me.pnlActionFlow.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlActionFlow.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlActionFlow.Location = New System.Drawing.Point(6, 16)
        Me.pnlActionFlow.Name = "pnlActionFlow"
        Me.pnlActionFlow.Size = New System.Drawing.Size(312, 72)
        Me.pnlActionFlow.TabIndex = 4
        '
        'lbCreator
        '
        Me.lbCreator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbCreator.BackColor = System.Drawing.SystemColors.Window
        Me.lbCreator.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCreator.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCreator.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbCreator.Location = New System.Drawing.Point(68, 9)
        Me.lbCreator.Name = "lbCreator"
        Me.lbCreator.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbCreator.Size = New System.Drawing.Size(256, 58)
        Me.lbCreator.TabIndex = 8
        Me.lbCreator.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picIcon
        '
        Me.picIcon.Cursor = System.Windows.Forms.Cursors.Default
        Me.picIcon.Location = New System.Drawing.Point(3, 9)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(49, 49)
        Me.picIcon.TabIndex = 9
        Me.picIcon.TabStop = False
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(124, 540)
        Me.cmdSave.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(97, 25)
        Me.cmdSave.TabIndex = 10
        Me.cmdSave.Text = "OK"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'txtAlarm
        '
        Me.txtAlarm.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAlarm.Location = New System.Drawing.Point(276, 18)
        Me.txtAlarm.Name = "txtAlarm"
        Me.txtAlarm.Size = New System.Drawing.Size(37, 20)
        Me.txtAlarm.TabIndex = 3
        '
        'txtAttribute
        '
        Me.txtAttribute.AcceptsReturn = True
        Me.txtAttribute.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAttribute.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAttribute.Enabled = False
        Me.txtAttribute.Location = New System.Drawing.Point(3, 237)
        Me.txtAttribute.MaxLength = 0
        Me.txtAttribute.Name = "txtAttribute"
        Me.txtAttribute.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAttribute.Size = New System.Drawing.Size(321, 20)
        Me.txtAttribute.TabIndex = 4
        Me.ToolTip.SetToolTip(Me.txtAttribute, "Attribute die die Prozesssteuerung beeinflussen, nicht änderbar")
        '
        'ucUser
        '
        Me.ucUser.Alignment = 0
        Me.ucUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucUser.ControlName = Nothing
        Me.ucUser.Data = Nothing
        Me.ucUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucUser.GroupByField = False
        Me.ucUser.Location = New System.Drawing.Point(94, 43)
        Me.ucUser.MaxDropDownItems = 30
        Me.ucUser.Name = "ucUser"
        Me.ucUser.SelectedKey = Nothing
        Me.ucUser.ShowAllColumnsInTextbox = False
        Me.ucUser.Size = New System.Drawing.Size(221, 20)
        Me.ucUser.TabIndex = 18
        Me.ToolTip.SetToolTip(Me.ucUser, "Der Verantwortliche für die nächste Bearbeitung kann erst nach der Auswahl der Ak" &
                "tion festgelegt werden.")
        Me.ucUser.UnselectEnabled = True
        '
        'ContainerMain
        '
        Me.ContainerMain.BackColor = System.Drawing.SystemColors.ControlDark
        Me.ContainerMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContainerMain.Location = New System.Drawing.Point(0, 0)
        Me.ContainerMain.Name = "ContainerMain"
        '
        'ContainerMain.Panel1
        '
        Me.ContainerMain.Panel1.Controls.Add(Me.ContainerLeft)
        '
        'ContainerMain.Panel2
        '
        Me.ContainerMain.Panel2.AutoScroll = True
        Me.ContainerMain.Panel2.AutoScrollMinSize = New System.Drawing.Size(280, 0)
        Me.ContainerMain.Panel2.BackColor = System.Drawing.SystemColors.Window
        Me.ContainerMain.Panel2.Controls.Add(Me.frCallDirection)
        Me.ContainerMain.Panel2.Controls.Add(Me.Validator)
        Me.ContainerMain.Panel2.Controls.Add(Me.frSchedule)
        Me.ContainerMain.Panel2.Controls.Add(Me.picIcon)
        Me.ContainerMain.Panel2.Controls.Add(Me.cmdSave)
        Me.ContainerMain.Panel2.Controls.Add(Me.cmdCancel)
        Me.ContainerMain.Panel2.Controls.Add(Me.frTodos)
        Me.ContainerMain.Panel2.Controls.Add(Me.frAction)
        Me.ContainerMain.Panel2.Controls.Add(Me.txtSubject)
        Me.ContainerMain.Panel2.Controls.Add(Me.txtDescription)
        Me.ContainerMain.Panel2.Controls.Add(Me.txtAttribute)
        Me.ContainerMain.Panel2.Controls.Add(Me.lbCreator)
        Me.ContainerMain.Size = New System.Drawing.Size(1057, 745)
        Me.ContainerMain.SplitterDistance = 725
        Me.ContainerMain.TabIndex = 11
        '
        'ContainerLeft
        '
        Me.ContainerLeft.BackColor = System.Drawing.SystemColors.ControlDark
        Me.ContainerLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContainerLeft.Location = New System.Drawing.Point(0, 0)
        Me.ContainerLeft.Name = "ContainerLeft"
        Me.ContainerLeft.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'ContainerLeft.Panel1
        '
        Me.ContainerLeft.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.ContainerLeft.Panel1.Controls.Add(Me.cfCustomer)
        '
        'ContainerLeft.Panel2
        '
        Me.ContainerLeft.Panel2.BackColor = System.Drawing.SystemColors.Window
        Me.ContainerLeft.Panel2.Controls.Add(Me.cfHistory)
        Me.ContainerLeft.Size = New System.Drawing.Size(725, 745)
        Me.ContainerLeft.SplitterDistance = 309
        Me.ContainerLeft.TabIndex = 0
        '
        'cfCustomer
        '
        Me.cfCustomer.AutoScroll = True
        Me.cfCustomer.DesignMode = False
        Me.cfCustomer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cfCustomer.Location = New System.Drawing.Point(0, 0)
        Me.cfCustomer.LogButtonPos = New System.Drawing.Point(0, 0)
        Me.cfCustomer.Name = "cfCustomer"
        Me.cfCustomer.Size = New System.Drawing.Size(725, 309)
        Me.cfCustomer.TabIndex = 0
        '
        'cfHistory
        '
        Me.cfHistory.AutoScroll = True
        Me.cfHistory.DesignMode = False
        Me.cfHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cfHistory.Location = New System.Drawing.Point(0, 0)
        Me.cfHistory.LogButtonPos = New System.Drawing.Point(0, 0)
        Me.cfHistory.Name = "cfHistory"
        Me.cfHistory.Size = New System.Drawing.Size(725, 432)
        Me.cfHistory.TabIndex = 0
        '
        'frCallDirection
        '
        Me.frCallDirection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frCallDirection.Controls.Add(Me.radioNE)
        Me.frCallDirection.Controls.Add(Me.radioOutbound)
        Me.frCallDirection.Controls.Add(Me.radioInbound)
        Me.frCallDirection.Location = New System.Drawing.Point(3, 64)
        Me.frCallDirection.Name = "frCallDirection"
        Me.frCallDirection.Size = New System.Drawing.Size(321, 40)
        Me.frCallDirection.TabIndex = 27
        Me.frCallDirection.TabStop = False
        Me.frCallDirection.Text = "Anrufart"
        '
        'radioOutbound
        '
        Me.radioOutbound.AutoSize = True
        Me.radioOutbound.Location = New System.Drawing.Point(121, 17)
        Me.radioOutbound.Name = "radioOutbound"
        Me.radioOutbound.Size = New System.Drawing.Size(78, 17)
        Me.radioOutbound.TabIndex = 26
        Me.radioOutbound.TabStop = True
        Me.radioOutbound.Text = "ausgehend"
        Me.radioOutbound.UseVisualStyleBackColor = True
        '
        'radioInbound
        '
        Me.radioInbound.AutoSize = True
        Me.radioInbound.Location = New System.Drawing.Point(10, 17)
        Me.radioInbound.Name = "radioInbound"
        Me.radioInbound.Size = New System.Drawing.Size(75, 17)
        Me.radioInbound.TabIndex = 26
        Me.radioInbound.TabStop = True
        Me.radioInbound.Text = "eingehend"
        Me.radioInbound.UseVisualStyleBackColor = True
        '
        'Validator
        '
        Me.Validator.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Validator.BackColor = System.Drawing.Color.Red
        Me.Validator.ControlName = Nothing
        Me.Validator.Data = Nothing
        Me.Validator.Location = New System.Drawing.Point(100, 543)
        Me.Validator.Name = "Validator"
        Me.Validator.Size = New System.Drawing.Size(18, 18)
        Me.Validator.TabIndex = 25
        Me.Validator.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'frSchedule
        '
        Me.frSchedule.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frSchedule.Controls.Add(Me.chkImmediate)
        Me.frSchedule.Controls.Add(Me.ucUser)
        Me.frSchedule.Controls.Add(Me.Label1_2)
        Me.frSchedule.Controls.Add(Me.Label1_0)
        Me.frSchedule.Controls.Add(Me.txtAlarm)
        Me.frSchedule.Controls.Add(Me.ucAlarm)
        Me.frSchedule.Location = New System.Drawing.Point(3, 458)
        Me.frSchedule.Name = "frSchedule"
        Me.frSchedule.Size = New System.Drawing.Size(321, 73)
        Me.frSchedule.TabIndex = 24
        Me.frSchedule.TabStop = False
        Me.frSchedule.Text = "nächste Bearbeitung"
        '
        'chkImmediate
        '
        Me.chkImmediate.AutoSize = True
        Me.chkImmediate.Location = New System.Drawing.Point(94, 20)
        Me.chkImmediate.Name = "chkImmediate"
        Me.chkImmediate.Size = New System.Drawing.Size(54, 17)
        Me.chkImmediate.TabIndex = 27
        Me.chkImmediate.Text = "Sofort"
        Me.chkImmediate.UseVisualStyleBackColor = True
        '
        'Label1_2
        '
        Me.Label1_2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1_2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1_2.Location = New System.Drawing.Point(7, 20)
        Me.Label1_2.Name = "Label1_2"
        Me.Label1_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1_2.Size = New System.Drawing.Size(113, 17)
        Me.Label1_2.TabIndex = 22
        Me.Label1_2.Text = "Zeitpunkt:"
        '
        'Label1_0
        '
        Me.Label1_0.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1_0.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1_0.Location = New System.Drawing.Point(7, 46)
        Me.Label1_0.Name = "Label1_0"
        Me.Label1_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1_0.Size = New System.Drawing.Size(113, 17)
        Me.Label1_0.TabIndex = 19
        Me.Label1_0.Text = "Verantwortlicher:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Window
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Location = New System.Drawing.Point(227, 540)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(97, 25)
        Me.cmdCancel.TabIndex = 23
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'frTodos
        '
        Me.frTodos.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frTodos.Controls.Add(Me.pnlTodoFlow)
        Me.frTodos.ForeColor = System.Drawing.SystemColors.WindowText
        Me.frTodos.Location = New System.Drawing.Point(3, 258)
        Me.frTodos.Name = "frTodos"
        Me.frTodos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frTodos.Size = New System.Drawing.Size(321, 94)
        Me.frTodos.TabIndex = 2
        Me.frTodos.TabStop = False
        Me.frTodos.Text = "Arbeitsaufträge"
        '
        'pnlTodoFlow
        '
        Me.pnlTodoFlow.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlTodoFlow.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlTodoFlow.Location = New System.Drawing.Point(6, 16)
        Me.pnlTodoFlow.Name = "pnlTodoFlow"
        Me.pnlTodoFlow.Size = New System.Drawing.Size(312, 72)
        Me.pnlTodoFlow.TabIndex = 4
        '
        'radioNE
        '
        Me.radioNE.AutoSize = True
        Me.radioNE.Location = New System.Drawing.Point(227, 17)
        Me.radioNE.Name = "radioNE"
        Me.radioNE.Size = New System.Drawing.Size(86, 17)
        Me.radioNE.TabIndex = 26
        Me.radioNE.TabStop = True
        Me.radioNE.Text = "nicht erreicht"
        Me.radioNE.UseVisualStyleBackColor = True
        '
        'frmWiedervorlageCallCenterUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1057, 745)
        Me.Controls.Add(Me.ContainerMain)
        Me.Name = "frmWiedervorlageCallCenterUI"
        Me.frAction.ResumeLayout(False)
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContainerMain.Panel1.ResumeLayout(False)
        Me.ContainerMain.Panel2.ResumeLayout(False)
        Me.ContainerMain.Panel2.PerformLayout()
        CType(Me.ContainerMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContainerMain.ResumeLayout(False)
        Me.ContainerLeft.Panel1.ResumeLayout(False)
        Me.ContainerLeft.Panel2.ResumeLayout(False)
        CType(Me.ContainerLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContainerLeft.ResumeLayout(False)
        Me.frCallDirection.ResumeLayout(False)
        Me.frCallDirection.PerformLayout()
        Me.frSchedule.ResumeLayout(False)
        Me.frSchedule.PerformLayout()
        Me.frTodos.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ucAlarm As ucCustomFormDateField
    Public WithEvents txtDescription As ucCustomFormTextBox
    Public WithEvents txtSubject As ucCustomFormTextBox
    Public WithEvents frAction As ucGroupBox
    Public WithEvents lbCreator As System.Windows.Forms.Label
    Public WithEvents picIcon As ucMimevelPictureBox
    Friend WithEvents cmdSave As MimevelControlsButton
    Friend WithEvents pnlActionFlow As FlowLayoutPanel
    Friend WithEvents txtAlarm As ucCustomFormTextBox
    Public WithEvents txtAttribute As ucCustomFormTextBox
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents ContainerMain As SplitContainer
    Public WithEvents frTodos As ucGroupBox
    Friend WithEvents pnlTodoFlow As FlowLayoutPanel
    Public WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents chkImmediate As ucCustomFormCheckBox
    Public WithEvents ucUser As ucSearchBox
    Public WithEvents Label1_0 As Label
    Public WithEvents Label1_2 As Label
    Friend WithEvents frSchedule As ucGroupBox
    Friend WithEvents ContainerLeft As SplitContainer
    Friend WithEvents cfCustomer As ucCustomForm
    Friend WithEvents cfHistory As ucCustomForm
    Friend WithEvents Validator As ucCustomFormValidationResult
    Friend WithEvents radioOutbound As ucCustomFormRadioButton
    Friend WithEvents radioInbound As ucCustomFormRadioButton
    Friend WithEvents frCallDirection As ucGroupBox
    Friend WithEvents ttToolTip As ToolTip
    Friend WithEvents radioNE As ucCustomFormRadioButton
End Class
