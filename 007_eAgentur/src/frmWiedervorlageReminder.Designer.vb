<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWiedervorlageReminder
    Inherits eAgentur.frmManagedForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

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
		Me.gridWVs = New eAgentur.ucDataGridView()
		Me.colIcon = New System.Windows.Forms.DataGridViewImageColumn()
		Me.colAlarmDatum = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colTermin = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colNr = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colGrund = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colErsteller = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colZugewiesen = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.colPrioritaet = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.lblReminderDesc = New eAgentur.ucCustomFormLabel()
		Me.cbReminderDate = New eAgentur.ucCustomFormComboBox()
		Me.UcCustomFormPictureBox1 = New eAgentur.ucCustomFormPictureBox()
		Me.cmdCloseWV = New eAgentur.ucCustomFormButton()
		Me.cmdRemindLater = New eAgentur.ucCustomFormButton()
		Me.cmdChangeUser = New eAgentur.ucCustomFormButton()
		Me.searchUser = New eAgentur.ucSearchBox()
		Me.txtBez = New eAgentur.ucCustomFormTextBox()
		Me.txtReason = New eAgentur.ucCustomFormTextBox()
		Me.cmdRemindAllLater = New eAgentur.ucCustomFormButton()
		CType(Me.gridWVs, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'gridWVs
		'
		Me.gridWVs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
				Or System.Windows.Forms.AnchorStyles.Left) _
				Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gridWVs.CheckedRows = eAgentur.clBindingListView(Of eAgentur.clWiedervorlage).enmChecked.None
		Me.gridWVs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.gridWVs.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colIcon, Me.colAlarmDatum, Me.colTermin, Me.colNr, Me.colName, Me.colGrund, Me.colErsteller, Me.colZugewiesen, Me.colPrioritaet})
		Me.gridWVs.Location = New System.Drawing.Point(6, 60)
		Me.gridWVs.Name = "gridWVs"
		Me.gridWVs.Size = New System.Drawing.Size(773, 210)
		Me.gridWVs.TabIndex = 0
		'
		'colIcon
		'
		Me.colIcon.DataPropertyName = "Icon"
		Me.colIcon.HeaderText = ""
		Me.colIcon.Name = "colIcon"
		Me.colIcon.ReadOnly = True
		Me.colIcon.Width = 20
		'
		'colAlarmDatum
		'
		Me.colAlarmDatum.DataPropertyName = "AlarmDate"
		Me.colAlarmDatum.HeaderText = "Alarmdatum"
		Me.colAlarmDatum.Name = "colAlarmDatum"
		Me.colAlarmDatum.ReadOnly = True
		Me.colAlarmDatum.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		Me.colAlarmDatum.Width = 80
		'
		'colTermin
		'
		Me.colTermin.DataPropertyName = "ScheduleDate"
		Me.colTermin.HeaderText = "Termin"
		Me.colTermin.Name = "colTermin"
		Me.colTermin.ReadOnly = True
		Me.colTermin.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		Me.colTermin.Width = 65
		'
		'colNr
		'
		Me.colNr.DataPropertyName = "TargetID"
		Me.colNr.HeaderText = "Nr"
		Me.colNr.Name = "colNr"
		Me.colNr.ReadOnly = True
		Me.colNr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		Me.colNr.Width = 60
		'
		'colName
		'
		Me.colName.DataPropertyName = "Name"
		Me.colName.HeaderText = "Name"
		Me.colName.Name = "colName"
		Me.colName.ReadOnly = True
		Me.colName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		'
		'colGrund
		'
		Me.colGrund.DataPropertyName = "ReasonForList"
		Me.colGrund.HeaderText = "Grund"
		Me.colGrund.Name = "colGrund"
		Me.colGrund.ReadOnly = True
		Me.colGrund.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		Me.colGrund.Width = 160
		'
		'colErsteller
		'
		Me.colErsteller.DataPropertyName = "Creator"
		Me.colErsteller.HeaderText = "Ersteller"
		Me.colErsteller.Name = "colErsteller"
		Me.colErsteller.ReadOnly = True
		Me.colErsteller.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		'
		'colZugewiesen
		'
		Me.colZugewiesen.DataPropertyName = "Assigned"
		Me.colZugewiesen.HeaderText = "Zugewiesen"
		Me.colZugewiesen.Name = "colZugewiesen"
		Me.colZugewiesen.ReadOnly = True
		Me.colZugewiesen.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		'
		'colPrioritaet
		'
		Me.colPrioritaet.DataPropertyName = "Priority"
		Me.colPrioritaet.HeaderText = "Priorität"
		Me.colPrioritaet.Name = "colPrioritaet"
		Me.colPrioritaet.ReadOnly = True
		Me.colPrioritaet.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
		'
		'lblReminderDesc
		'
		Me.lblReminderDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblReminderDesc.BackColor = System.Drawing.SystemColors.Window
		Me.lblReminderDesc.Caption = "Klicken Sie auf ""Erneut erinnern"", um erneut erinnert zu werden:"
		Me.lblReminderDesc.ControlName = "lblReminderDesc"
		Me.lblReminderDesc.Data = "Klicken Sie auf ""Erneut erinnern"", um erneut erinnert zu werden:"
		Me.lblReminderDesc.Location = New System.Drawing.Point(6, 276)
		Me.lblReminderDesc.Name = "lblReminderDesc"
		Me.lblReminderDesc.Size = New System.Drawing.Size(354, 23)
		Me.lblReminderDesc.TabIndex = 3
		Me.lblReminderDesc.Text = "Klicken Sie auf ""Erneut erinnern"", um erneut erinnert zu werden:"
		'
		'cbReminderDate
		'
		Me.cbReminderDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cbReminderDate.CategoryControlName = Nothing
		Me.cbReminderDate.CategoryFilterFieldID = Nothing
		Me.cbReminderDate.EditEntriesDelegate = Nothing
		Me.cbReminderDate.Location = New System.Drawing.Point(6, 305)
		Me.cbReminderDate.MaxDropDownItems = 30
		Me.cbReminderDate.Name = "cbReminderDate"
		Me.cbReminderDate.ShowAllColumnsInTextbox = False
		Me.cbReminderDate.Size = New System.Drawing.Size(261, 21)
		Me.cbReminderDate.TabIndex = 4
		Me.cbReminderDate.Tag = "lookup,WiedervorlageErinnerungen"
		Me.cbReminderDate.UnselectEnabled = False
		Me.cbReminderDate.ValidatorErrorMessage = Nothing
		Me.cbReminderDate.ValidatorRegEx = Nothing
		Me.cbReminderDate.ValidatorType = eAgentur.clControlValidatorType.enNone
		'
		'UcCustomFormPictureBox1
		'
		Me.UcCustomFormPictureBox1.ControlName = Nothing
		Me.UcCustomFormPictureBox1.Data = Nothing
		Me.UcCustomFormPictureBox1.Image = Nothing
		Me.UcCustomFormPictureBox1.Location = New System.Drawing.Point(6, 6)
		Me.UcCustomFormPictureBox1.Name = "UcCustomFormPictureBox1"
		Me.UcCustomFormPictureBox1.Picture = Nothing
		Me.UcCustomFormPictureBox1.Size = New System.Drawing.Size(48, 48)
		Me.UcCustomFormPictureBox1.TabIndex = 6
		Me.UcCustomFormPictureBox1.ToolTipText = Nothing
		'
		'cmdCloseWV
		'
		Me.cmdCloseWV.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCloseWV.Caption = "Wiedervorlage schließen"
		Me.cmdCloseWV.ControlName = Nothing
		Me.cmdCloseWV.Data = "Wiedervorlage schließen"
		Me.cmdCloseWV.Location = New System.Drawing.Point(581, 276)
		Me.cmdCloseWV.Name = "cmdCloseWV"
		Me.cmdCloseWV.Size = New System.Drawing.Size(198, 23)
		Me.cmdCloseWV.TabIndex = 7
		Me.cmdCloseWV.Text = "Wiedervorlage schließen"
		Me.cmdCloseWV.UseVisualStyleBackColor = True
		'
		'cmdRemindLater
		'
		Me.cmdRemindLater.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cmdRemindLater.Caption = "Erneut erinnern"
		Me.cmdRemindLater.ControlName = Nothing
		Me.cmdRemindLater.Data = "Erneut erinnern"
		Me.cmdRemindLater.Location = New System.Drawing.Point(145, 332)
		Me.cmdRemindLater.Name = "cmdRemindLater"
		Me.cmdRemindLater.Size = New System.Drawing.Size(122, 23)
		Me.cmdRemindLater.TabIndex = 8
		Me.cmdRemindLater.Text = "Erneut erinnern"
		Me.cmdRemindLater.UseVisualStyleBackColor = True
		'
		'cmdChangeUser
		'
		Me.cmdChangeUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdChangeUser.Caption = "Benutzer ändern"
		Me.cmdChangeUser.ControlName = Nothing
		Me.cmdChangeUser.Data = "Benutzer ändern"
		Me.cmdChangeUser.Location = New System.Drawing.Point(581, 332)
		Me.cmdChangeUser.Name = "cmdChangeUser"
		Me.cmdChangeUser.Size = New System.Drawing.Size(198, 23)
		Me.cmdChangeUser.TabIndex = 9
		Me.cmdChangeUser.Text = "Benutzer ändern"
		Me.cmdChangeUser.UseVisualStyleBackColor = True
		'
		'searchUser
		'
		Me.searchUser.Alignment = System.Windows.Forms.HorizontalAlignment.Left
		Me.searchUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.searchUser.CategoryControlName = Nothing
		Me.searchUser.CategoryFilterFieldID = Nothing
		Me.searchUser.ControlName = Nothing
		Me.searchUser.Data = Nothing
		Me.searchUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.searchUser.GroupByField = False
		Me.searchUser.Location = New System.Drawing.Point(390, 334)
		Me.searchUser.MaxDropDownItems = 20
		Me.searchUser.MouseHovering = False
		Me.searchUser.Name = "searchUser"
		Me.searchUser.SelectedKey = Nothing
		Me.searchUser.Size = New System.Drawing.Size(185, 20)
		Me.searchUser.TabIndex = 10
		Me.searchUser.Tag = "list,98"
		Me.searchUser.UnselectEnabled = True
		Me.searchUser.ValidatorErrorMessage = Nothing
		Me.searchUser.ValidatorRegEx = Nothing
		Me.searchUser.ValidatorType = eAgentur.clControlValidatorType.enNone
		'
		'txtBez
		'
		Me.txtBez.Alignment = System.Windows.Forms.HorizontalAlignment.Left
		Me.txtBez.BackColor = System.Drawing.SystemColors.Window
		Me.txtBez.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.txtBez.ControlName = Nothing
		Me.txtBez.Data = ""
		Me.txtBez.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtBez.Format = ""
		Me.txtBez.IconColor = System.Drawing.SystemColors.Window
		Me.txtBez.Location = New System.Drawing.Point(61, 6)
		Me.txtBez.Name = "txtBez"
		Me.txtBez.ReadOnly = True
		Me.txtBez.Size = New System.Drawing.Size(711, 23)
		Me.txtBez.TabIndex = 11
		'
		'txtReason
		'
		Me.txtReason.Alignment = System.Windows.Forms.HorizontalAlignment.Left
		Me.txtReason.BackColor = System.Drawing.SystemColors.Window
		Me.txtReason.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.txtReason.ControlName = Nothing
		Me.txtReason.Data = ""
		Me.txtReason.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtReason.Format = ""
		Me.txtReason.IconColor = System.Drawing.SystemColors.Window
		Me.txtReason.Location = New System.Drawing.Point(61, 35)
		Me.txtReason.Name = "txtReason"
		Me.txtReason.ReadOnly = True
		Me.txtReason.Size = New System.Drawing.Size(711, 15)
		Me.txtReason.TabIndex = 12
		'
		'cmdRemindAllLater
		'
		Me.cmdRemindAllLater.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cmdRemindAllLater.Caption = "Alle erneut erinnern"
		Me.cmdRemindAllLater.ControlName = Nothing
		Me.cmdRemindAllLater.Data = "Alle erneut erinnern"
		Me.cmdRemindAllLater.Location = New System.Drawing.Point(6, 332)
		Me.cmdRemindAllLater.Name = "cmdRemindAllLater"
		Me.cmdRemindAllLater.Size = New System.Drawing.Size(133, 23)
		Me.cmdRemindAllLater.TabIndex = 13
		Me.cmdRemindAllLater.Text = "Alle erneut erinnern"
		Me.cmdRemindAllLater.UseVisualStyleBackColor = True
		'
		'frmWiedervorlageReminder
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(784, 361)
		Me.Controls.Add(Me.cmdRemindAllLater)
		Me.Controls.Add(Me.txtReason)
		Me.Controls.Add(Me.txtBez)
		Me.Controls.Add(Me.searchUser)
		Me.Controls.Add(Me.cmdChangeUser)
		Me.Controls.Add(Me.cmdRemindLater)
		Me.Controls.Add(Me.cmdCloseWV)
		Me.Controls.Add(Me.UcCustomFormPictureBox1)
		Me.Controls.Add(Me.cbReminderDate)
		Me.Controls.Add(Me.lblReminderDesc)
		Me.Controls.Add(Me.gridWVs)
		Me.MinimumSize = New System.Drawing.Size(800, 385)
		Me.Name = "frmWiedervorlageReminder"
		Me.Text = "Wiedervorlagen"
		CType(Me.gridWVs, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents gridWVs As eAgentur.ucDataGridView
	Friend WithEvents colPrioritaet As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colZugewiesen As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colErsteller As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colGrund As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colNr As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colTermin As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colAlarmDatum As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents colIcon As System.Windows.Forms.DataGridViewImageColumn
	Friend WithEvents lblReminderDesc As eAgentur.ucCustomFormLabel
	Friend WithEvents cbReminderDate As eAgentur.ucCustomFormComboBox
	Friend WithEvents UcCustomFormPictureBox1 As eAgentur.ucCustomFormPictureBox
	Friend WithEvents cmdCloseWV As eAgentur.ucCustomFormButton
	Friend WithEvents cmdRemindLater As eAgentur.ucCustomFormButton
	Friend WithEvents cmdChangeUser As eAgentur.ucCustomFormButton
	Friend WithEvents searchUser As eAgentur.ucSearchBox
	Friend WithEvents txtBez As eAgentur.ucCustomFormTextBox
	Friend WithEvents txtReason As eAgentur.ucCustomFormTextBox
	Friend WithEvents cmdRemindAllLater As eAgentur.ucCustomFormButton
End Class
