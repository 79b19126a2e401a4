Partial Class frmFramePrintHistory
    Inherits eAgentur.frmManagedForm

    Protected Overrides Sub Dispose(Disposing As Boolean)
        MyBase.Dispose(Disposing)
        If moAddressCache IsNot Nothing Then
            moAddressCache.Dispose()
        End If
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.dgvPrintedList = New ucDataGridView()
        Me.cmdClose = New MimevelControlsButton()
        Me.ucGroupDruck = New ucCustomFormGroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbPreletter = New ucSearchBox()
        Me.btnPrint = New MimevelControlsButton()
        Me.chkCollateByRecipient = New ucCustomFormCheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbPrinter = New ucPrinterCombo()
        Me.grpFilter = New ucCustomFormGroupBox()
        Me.btnRefresh = New ucCustomFormPictureButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.cbType = New ucCustomFormComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btCheckAll = New MimevelControlsButton()
        Me.btUncheckAll = New MimevelControlsButton()
        Me.UcCustomFormGroupBox1 = New ucCustomFormGroupBox()
        CType(Me.dgvPrintedList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ucGroupDruck.SuspendLayout()
        Me.grpFilter.SuspendLayout()
        Me.UcCustomFormGroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvPrintedList
        '
        Me.dgvPrintedList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvPrintedList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPrintedList.Location = New System.Drawing.Point(12, 67)
        Me.dgvPrintedList.MultiSelect = True
        Me.dgvPrintedList.Name = "dgvPrintedList"
        Me.dgvPrintedList.Size = New System.Drawing.Size(947, 371)
        Me.dgvPrintedList.TabIndex = 0
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdClose.Location = New System.Drawing.Point(860, 508)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(99, 32)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'ucGroupDruck
        '
        Me.ucGroupDruck.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ucGroupDruck.BackColor = System.Drawing.SystemColors.Window
        Me.ucGroupDruck.Caption = "Druck"
        Me.ucGroupDruck.Checked = True
        Me.ucGroupDruck.ControlName = Nothing
        Me.ucGroupDruck.Controls.Add(Me.Label2)
        Me.ucGroupDruck.Controls.Add(Me.cbPreletter)
        Me.ucGroupDruck.Controls.Add(Me.btnPrint)
        Me.ucGroupDruck.Controls.Add(Me.chkCollateByRecipient)
        Me.ucGroupDruck.Controls.Add(Me.Label1)
        Me.ucGroupDruck.Controls.Add(Me.cbPrinter)
        Me.ucGroupDruck.Data = True
        Me.ucGroupDruck.Location = New System.Drawing.Point(12, 444)
        Me.ucGroupDruck.Name = "ucGroupDruck"
        Me.ucGroupDruck.ShowCheckbox = False
        Me.ucGroupDruck.Size = New System.Drawing.Size(444, 96)
        Me.ucGroupDruck.TabIndex = 10
        Me.ucGroupDruck.TabStop = False
        Me.ucGroupDruck.Text = "Druck"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(128, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Zusätzliches Anschreiben"
        '
        'cbPreletter
        '
        Me.cbPreletter.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.cbPreletter.ControlName = Nothing
        Me.cbPreletter.Data = Nothing
        Me.cbPreletter.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbPreletter.GroupByField = False
        Me.cbPreletter.Location = New System.Drawing.Point(140, 69)
        Me.cbPreletter.MaxDropDownItems = 20
        Me.cbPreletter.Name = "cbPreletter"
        Me.cbPreletter.SelectedKey = Nothing
        Me.cbPreletter.Size = New System.Drawing.Size(185, 20)
        Me.cbPreletter.TabIndex = 13
        Me.cbPreletter.Tag = "list,90"
        Me.cbPreletter.UnselectEnabled = True
        '
        'btnPrint
        '
        Me.btnPrint.Location = New System.Drawing.Point(331, 12)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(107, 78)
        Me.btnPrint.TabIndex = 12
        Me.btnPrint.Text = "Drucken"
        Me.btnPrint.UseVisualStyleBackColor = True
        '
        'chkCollateByRecipient
        '
        Me.chkCollateByRecipient.AutoSize = True
        Me.chkCollateByRecipient.Location = New System.Drawing.Point(6, 19)
        Me.chkCollateByRecipient.Name = "chkCollateByRecipient"
        Me.chkCollateByRecipient.Size = New System.Drawing.Size(180, 17)
        Me.chkCollateByRecipient.TabIndex = 11
        Me.chkCollateByRecipient.Text = "Pro Empfänger zusammenfassen"
        Me.chkCollateByRecipient.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 47)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Drucker"
        '
        'cbPrinter
        '
        Me.cbPrinter.ControlName = Nothing
        Me.cbPrinter.Data = Nothing
        Me.cbPrinter.Location = New System.Drawing.Point(140, 42)
        Me.cbPrinter.MaxDropDownItems = 30
        Me.cbPrinter.Name = "cbPrinter"
        Me.cbPrinter.ShowAllColumnsInTextbox = False
        Me.cbPrinter.Size = New System.Drawing.Size(185, 21)
        Me.cbPrinter.TabIndex = 9
        Me.cbPrinter.Tag = "printers"
        Me.cbPrinter.UnselectEnabled = False
        '
        'grpFilter
        '
        Me.grpFilter.BackColor = System.Drawing.SystemColors.Window
        Me.grpFilter.Caption = "Filter"
        Me.grpFilter.Checked = True
        Me.grpFilter.ControlName = Nothing
        Me.grpFilter.Controls.Add(Me.btnRefresh)
        Me.grpFilter.Controls.Add(Me.Label3)
        Me.grpFilter.Controls.Add(Me.Label4)
        Me.grpFilter.Controls.Add(Me.dateTo)
        Me.grpFilter.Controls.Add(Me.dateFrom)
        Me.grpFilter.Controls.Add(Me.cbType)
        Me.grpFilter.Controls.Add(Me.Label7)
        Me.grpFilter.Data = True
        Me.grpFilter.Location = New System.Drawing.Point(12, 12)
        Me.grpFilter.Name = "grpFilter"
        Me.grpFilter.ShowCheckbox = False
        Me.grpFilter.Size = New System.Drawing.Size(530, 49)
        Me.grpFilter.TabIndex = 11
        Me.grpFilter.TabStop = False
        Me.grpFilter.Text = "Filter"
        '
        'btnRefresh
        '
        Me.btnRefresh.Caption = ""
        Me.btnRefresh.ControlName = Nothing
        Me.btnRefresh.Data = Nothing
        Me.btnRefresh.id = Nothing
        Me.btnRefresh.Location = New System.Drawing.Point(489, 18)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Picture = "refresh,16"
        Me.btnRefresh.Size = New System.Drawing.Size(29, 23)
        Me.btnRefresh.TabIndex = 10
        Me.btnRefresh.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRefresh.ToolTipText = Nothing
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(209, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Zeitraum:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(368, 20)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(10, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "-"
        '
        'dateTo
        '
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dateTo.Location = New System.Drawing.Point(384, 18)
        Me.dateTo.MinDate = New Date(2017, 10, 1, 0, 0, 0, 0)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(99, 20)
        Me.dateTo.TabIndex = 15
        '
        'dateFrom
        '
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dateFrom.Location = New System.Drawing.Point(263, 18)
        Me.dateFrom.MinDate = New Date(2017, 9, 1, 0, 0, 0, 0)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(99, 20)
        Me.dateFrom.TabIndex = 16
        '
        'cbType
        '
        Me.cbType.Location = New System.Drawing.Point(36, 18)
        Me.cbType.MaxDropDownItems = 30
        Me.cbType.Name = "cbType"
        Me.cbType.ShowAllColumnsInTextbox = False
        Me.cbType.Size = New System.Drawing.Size(168, 21)
        Me.cbType.TabIndex = 12
        Me.cbType.UnselectEnabled = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(7, 21)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(23, 13)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "Art:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(108, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 13)
        Me.Label5.TabIndex = 34
        Me.Label5.Text = "Keine"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(42, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(24, 13)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "Alle"
        '
        'btCheckAll
        '
        Me.btCheckAll.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCheckAll.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckAll.Location = New System.Drawing.Point(6, 16)
        Me.btCheckAll.Name = "btCheckAll"
        Me.btCheckAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckAll.Size = New System.Drawing.Size(30, 25)
        Me.btCheckAll.TabIndex = 32
        Me.btCheckAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btCheckAll.UseVisualStyleBackColor = True
        '
        'btUncheckAll
        '
        Me.btUncheckAll.BackColor = System.Drawing.SystemColors.Window
        Me.btUncheckAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.btUncheckAll.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btUncheckAll.Location = New System.Drawing.Point(72, 15)
        Me.btUncheckAll.Name = "btUncheckAll"
        Me.btUncheckAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btUncheckAll.Size = New System.Drawing.Size(30, 25)
        Me.btUncheckAll.TabIndex = 33
        Me.btUncheckAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btUncheckAll.UseVisualStyleBackColor = True
        '
        'UcCustomFormGroupBox1
        '
        Me.UcCustomFormGroupBox1.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormGroupBox1.Caption = "Auswahl"
        Me.UcCustomFormGroupBox1.Checked = True
        Me.UcCustomFormGroupBox1.ControlName = Nothing
        Me.UcCustomFormGroupBox1.Controls.Add(Me.btCheckAll)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label5)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.btUncheckAll)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label6)
        Me.UcCustomFormGroupBox1.Data = True
        Me.UcCustomFormGroupBox1.Location = New System.Drawing.Point(806, 12)
        Me.UcCustomFormGroupBox1.Name = "UcCustomFormGroupBox1"
        Me.UcCustomFormGroupBox1.ShowCheckbox = False
        Me.UcCustomFormGroupBox1.Size = New System.Drawing.Size(153, 49)
        Me.UcCustomFormGroupBox1.TabIndex = 36
        Me.UcCustomFormGroupBox1.TabStop = False
        Me.UcCustomFormGroupBox1.Text = "Auswahl"
        '
        'frmFramePrintHistory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(971, 552)
        Me.Controls.Add(Me.UcCustomFormGroupBox1)
        Me.Controls.Add(Me.grpFilter)
        Me.Controls.Add(Me.ucGroupDruck)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.dgvPrintedList)
        Me.Name = "frmFramePrintHistory"
        CType(Me.dgvPrintedList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ucGroupDruck.ResumeLayout(False)
        Me.ucGroupDruck.PerformLayout()
        Me.grpFilter.ResumeLayout(False)
        Me.grpFilter.PerformLayout()
        Me.UcCustomFormGroupBox1.ResumeLayout(False)
        Me.UcCustomFormGroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvPrintedList As ucDataGridView
    Friend WithEvents cmdClose As MimevelControlsButton
    Friend WithEvents ucGroupDruck As ucCustomFormGroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbPreletter As ucSearchBox
    Friend WithEvents btnPrint As MimevelControlsButton
    Friend WithEvents chkCollateByRecipient As ucCustomFormCheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbPrinter As ucPrinterCombo
    Friend WithEvents grpFilter As ucCustomFormGroupBox
    Friend WithEvents btnRefresh As ucCustomFormPictureButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents btCheckAll As MimevelControlsButton
    Public WithEvents btUncheckAll As MimevelControlsButton
    Friend WithEvents UcCustomFormGroupBox1 As ucCustomFormGroupBox
    Friend WithEvents Label7 As Windows.Forms.Label
    Friend WithEvents cbType As ucCustomFormComboBox
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents Label4 As Windows.Forms.Label
    Friend WithEvents dateTo As Windows.Forms.DateTimePicker
    Friend WithEvents dateFrom As Windows.Forms.DateTimePicker
End Class
