<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProvPrintOut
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProvPrintOut))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkUploadBelegDruck = New eAgentur.ucCustomFormCheckBox()
        Me.tcMain = New eAgentur.ucStylableTabControl()
        Me.tpPrintProv = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.groupTestDruck = New eAgentur.ucGroupBox()
        Me.cmdRunTestDruck = New MimevelControlsButton()
        Me.comboPrinterTestDruck = New eAgentur.ucPrinterCombo()
        Me.txtNumPagesTestDruck = New eAgentur.ucCustomFormTextBox()
        Me.UcCustomFormLabel1 = New eAgentur.ucCustomFormLabel()
        Me.chkOpenMasterFileTestDruck = New eAgentur.ucCustomFormCheckBox()
        Me.chkOpenFilesTestDruck = New eAgentur.ucCustomFormCheckBox()
        Me.chkPrintPagesTestDruck = New eAgentur.ucCustomFormCheckBox()
        Me.groupBelegDruck = New eAgentur.ucGroupBox()
        Me.dateUploadDeferred = New eAgentur.ucCustomFormDateField()
        Me.cmdRunBelegDruck = New MimevelControlsButton()
        Me.comboPrinterBelegDruck = New eAgentur.ucPrinterCombo()
        Me.txtNumPagesBelegDruck = New eAgentur.ucCustomFormTextBox()
        Me.UcCustomFormLabel2 = New eAgentur.ucCustomFormLabel()
        Me.chkOpenMasterFileBelegDruck = New eAgentur.ucCustomFormCheckBox()
        Me.chkOpenFilesBelegDruck = New eAgentur.ucCustomFormCheckBox()
        Me.chkUploadDeferred = New eAgentur.ucCustomFormCheckBox()
        Me.chkPrintPagesBelegDruck = New eAgentur.ucCustomFormCheckBox()
        Me.comboReport = New eAgentur.ucCustomFormComboBox()
        Me.lbl1 = New eAgentur.ucCustomFormLabel()
        Me.tcMain.SuspendLayout()
        Me.tpPrintProv.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.groupTestDruck.SuspendLayout()
        Me.groupBelegDruck.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolTip
        '
        Me.ToolTip.IsBalloon = True
        '
        'chkUploadBelegDruck
        '
        Me.chkUploadBelegDruck.AutoSize = True
        Me.chkUploadBelegDruck.Caption = "PDF Upload in Vermittler Posteingang"
        Me.chkUploadBelegDruck.ControlName = Nothing
        Me.chkUploadBelegDruck.Data = False
        Me.chkUploadBelegDruck.Location = New System.Drawing.Point(118, 149)
        Me.chkUploadBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkUploadBelegDruck.Name = "chkUploadBelegDruck"
        Me.chkUploadBelegDruck.Size = New System.Drawing.Size(224, 19)
        Me.chkUploadBelegDruck.TabIndex = 4
        Me.chkUploadBelegDruck.Text = "PDF Upload in Vermittler Posteingang"
        Me.ToolTip.SetToolTip(Me.chkUploadBelegDruck, "Der Upload in das Vermittlerportal kann optional gewählt werden. Das PDF enthält " & _
                "immer ALLE Seiten auch wenn oben nur x-Seiten gewählt wurden.")
        Me.chkUploadBelegDruck.UseVisualStyleBackColor = True
        Me.chkUploadBelegDruck.Value = False
        '
        'tcMain
        '
        Me.tcMain.Controls.Add(Me.tpPrintProv)
        Me.tcMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcMain.Location = New System.Drawing.Point(0, 0)
        Me.tcMain.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(984, 367)
        Me.tcMain.TabIndex = 7
        '
        'tpPrintProv
        '
        Me.tpPrintProv.Controls.Add(Me.TableLayoutPanel2)
        Me.tpPrintProv.Controls.Add(Me.comboReport)
        Me.tpPrintProv.Controls.Add(Me.lbl1)
        Me.tpPrintProv.Location = New System.Drawing.Point(4, 24)
        Me.tpPrintProv.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tpPrintProv.Name = "tpPrintProv"
        Me.tpPrintProv.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tpPrintProv.Size = New System.Drawing.Size(976, 339)
        Me.tpPrintProv.TabIndex = 0
        Me.tpPrintProv.Text = "Abrechnungen"
        Me.tpPrintProv.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.groupTestDruck, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.groupBelegDruck, 1, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(4, 38)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(965, 292)
        Me.TableLayoutPanel2.TabIndex = 5
        '
        'groupTestDruck
        '
        Me.groupTestDruck.Checked = True
        Me.groupTestDruck.Controls.Add(Me.cmdRunTestDruck)
        Me.groupTestDruck.Controls.Add(Me.comboPrinterTestDruck)
        Me.groupTestDruck.Controls.Add(Me.txtNumPagesTestDruck)
        Me.groupTestDruck.Controls.Add(Me.UcCustomFormLabel1)
        Me.groupTestDruck.Controls.Add(Me.chkOpenMasterFileTestDruck)
        Me.groupTestDruck.Controls.Add(Me.chkOpenFilesTestDruck)
        Me.groupTestDruck.Controls.Add(Me.chkPrintPagesTestDruck)
        Me.groupTestDruck.Dock = System.Windows.Forms.DockStyle.Fill
        Me.groupTestDruck.Location = New System.Drawing.Point(4, 3)
        Me.groupTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupTestDruck.Name = "groupTestDruck"
        Me.groupTestDruck.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupTestDruck.Readonly = False
        Me.groupTestDruck.ShowCheckbox = False
        Me.groupTestDruck.Size = New System.Drawing.Size(474, 286)
        Me.groupTestDruck.TabIndex = 0
        Me.groupTestDruck.TabStop = False
        Me.groupTestDruck.Text = "Testdruck"
        '
        'cmdRunTestDruck
        '
        Me.cmdRunTestDruck.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRunTestDruck.Location = New System.Drawing.Point(5, 247)
        Me.cmdRunTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdRunTestDruck.Name = "cmdRunTestDruck"
        Me.cmdRunTestDruck.Size = New System.Drawing.Size(463, 32)
        Me.cmdRunTestDruck.TabIndex = 4
        Me.cmdRunTestDruck.Text = "Testdruck"
        Me.cmdRunTestDruck.UseVisualStyleBackColor = True
        '
        'comboPrinterTestDruck
        '
        Me.comboPrinterTestDruck.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.comboPrinterTestDruck.CategoryControlName = Nothing
        Me.comboPrinterTestDruck.CategoryFilterFieldID = Nothing
        Me.comboPrinterTestDruck.ControlName = Nothing
        Me.comboPrinterTestDruck.Data = Nothing
        Me.comboPrinterTestDruck.EditEntriesDelegate = Nothing
        Me.comboPrinterTestDruck.ItemHeight = 19
        Me.comboPrinterTestDruck.Location = New System.Drawing.Point(118, 22)
        Me.comboPrinterTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.comboPrinterTestDruck.MaxDropDownItems = 30
        Me.comboPrinterTestDruck.Name = "comboPrinterTestDruck"
        Me.comboPrinterTestDruck.ShowAllColumnsInTextbox = False
        Me.comboPrinterTestDruck.Size = New System.Drawing.Size(349, 25)
        Me.comboPrinterTestDruck.TabIndex = 0
        Me.comboPrinterTestDruck.UnselectEnabled = False
        Me.comboPrinterTestDruck.ValidatorErrorMessage = Nothing
        Me.comboPrinterTestDruck.ValidatorRegEx = Nothing
        Me.comboPrinterTestDruck.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'txtNumPagesTestDruck
        '
        Me.txtNumPagesTestDruck.Alignment = 1
        Me.txtNumPagesTestDruck.Data = "1"
        Me.txtNumPagesTestDruck.Enabled = False
        Me.txtNumPagesTestDruck.Location = New System.Drawing.Point(201, 50)
        Me.txtNumPagesTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtNumPagesTestDruck.Name = "txtNumPagesTestDruck"
        Me.txtNumPagesTestDruck.Size = New System.Drawing.Size(23, 23)
        Me.txtNumPagesTestDruck.TabIndex = 2
        Me.txtNumPagesTestDruck.Text = "1"
        Me.txtNumPagesTestDruck.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'UcCustomFormLabel1
        '
        Me.UcCustomFormLabel1.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormLabel1.Caption = "Drucker"
        Me.UcCustomFormLabel1.ControlName = Nothing
        Me.UcCustomFormLabel1.Data = "Drucker"
        Me.UcCustomFormLabel1.Location = New System.Drawing.Point(26, 25)
        Me.UcCustomFormLabel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcCustomFormLabel1.Name = "UcCustomFormLabel1"
        Me.UcCustomFormLabel1.Size = New System.Drawing.Size(52, 21)
        Me.UcCustomFormLabel1.TabIndex = 4
        Me.UcCustomFormLabel1.Text = "Drucker"
        '
        'chkOpenMasterFileTestDruck
        '
        Me.chkOpenMasterFileTestDruck.AutoSize = True
        Me.chkOpenMasterFileTestDruck.Caption = "Sammeldatei öffnen"
        Me.chkOpenMasterFileTestDruck.ControlName = Nothing
        Me.chkOpenMasterFileTestDruck.Data = False
        Me.chkOpenMasterFileTestDruck.Location = New System.Drawing.Point(118, 106)
        Me.chkOpenMasterFileTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkOpenMasterFileTestDruck.Name = "chkOpenMasterFileTestDruck"
        Me.chkOpenMasterFileTestDruck.Size = New System.Drawing.Size(133, 19)
        Me.chkOpenMasterFileTestDruck.TabIndex = 3
        Me.chkOpenMasterFileTestDruck.Text = "Sammeldatei öffnen"
        Me.chkOpenMasterFileTestDruck.UseVisualStyleBackColor = True
        Me.chkOpenMasterFileTestDruck.Value = False
        '
        'chkOpenFilesTestDruck
        '
        Me.chkOpenFilesTestDruck.AutoSize = True
        Me.chkOpenFilesTestDruck.Caption = "Einzeldateien öffnen"
        Me.chkOpenFilesTestDruck.ControlName = Nothing
        Me.chkOpenFilesTestDruck.Data = False
        Me.chkOpenFilesTestDruck.Location = New System.Drawing.Point(118, 80)
        Me.chkOpenFilesTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkOpenFilesTestDruck.Name = "chkOpenFilesTestDruck"
        Me.chkOpenFilesTestDruck.Size = New System.Drawing.Size(133, 19)
        Me.chkOpenFilesTestDruck.TabIndex = 3
        Me.chkOpenFilesTestDruck.Text = "Einzeldateien öffnen"
        Me.chkOpenFilesTestDruck.UseVisualStyleBackColor = True
        Me.chkOpenFilesTestDruck.Value = False
        '
        'chkPrintPagesTestDruck
        '
        Me.chkPrintPagesTestDruck.AutoSize = True
        Me.chkPrintPagesTestDruck.Caption = "nur erste             Seiten drucken"
        Me.chkPrintPagesTestDruck.ControlName = Nothing
        Me.chkPrintPagesTestDruck.Data = False
        Me.chkPrintPagesTestDruck.Location = New System.Drawing.Point(118, 53)
        Me.chkPrintPagesTestDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkPrintPagesTestDruck.Name = "chkPrintPagesTestDruck"
        Me.chkPrintPagesTestDruck.Size = New System.Drawing.Size(189, 19)
        Me.chkPrintPagesTestDruck.TabIndex = 1
        Me.chkPrintPagesTestDruck.Text = "nur erste             Seiten drucken"
        Me.chkPrintPagesTestDruck.UseVisualStyleBackColor = True
        Me.chkPrintPagesTestDruck.Value = False
        '
        'groupBelegDruck
        '
        Me.groupBelegDruck.Checked = True
        Me.groupBelegDruck.Controls.Add(Me.dateUploadDeferred)
        Me.groupBelegDruck.Controls.Add(Me.cmdRunBelegDruck)
        Me.groupBelegDruck.Controls.Add(Me.comboPrinterBelegDruck)
        Me.groupBelegDruck.Controls.Add(Me.txtNumPagesBelegDruck)
        Me.groupBelegDruck.Controls.Add(Me.UcCustomFormLabel2)
        Me.groupBelegDruck.Controls.Add(Me.chkOpenMasterFileBelegDruck)
        Me.groupBelegDruck.Controls.Add(Me.chkOpenFilesBelegDruck)
        Me.groupBelegDruck.Controls.Add(Me.chkUploadDeferred)
        Me.groupBelegDruck.Controls.Add(Me.chkUploadBelegDruck)
        Me.groupBelegDruck.Controls.Add(Me.chkPrintPagesBelegDruck)
        Me.groupBelegDruck.Dock = System.Windows.Forms.DockStyle.Fill
        Me.groupBelegDruck.Location = New System.Drawing.Point(486, 3)
        Me.groupBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupBelegDruck.Name = "groupBelegDruck"
        Me.groupBelegDruck.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.groupBelegDruck.Readonly = False
        Me.groupBelegDruck.ShowCheckbox = False
        Me.groupBelegDruck.Size = New System.Drawing.Size(475, 286)
        Me.groupBelegDruck.TabIndex = 1
        Me.groupBelegDruck.TabStop = False
        Me.groupBelegDruck.Text = "Belegdruck (inkl. Belegnummern erzeugen und Belege archivieren)"
        '
        'dateUploadDeferred
        '
        Me.dateUploadDeferred.ControlName = Nothing
        Me.dateUploadDeferred.Data = Nothing
        Me.dateUploadDeferred.DateValue = CType(Nothing, Date?)
        Me.dateUploadDeferred.Enabled = False
        Me.dateUploadDeferred.Location = New System.Drawing.Point(162, 202)
        Me.dateUploadDeferred.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dateUploadDeferred.Name = "dateUploadDeferred"
        Me.dateUploadDeferred.Size = New System.Drawing.Size(151, 22)
        Me.dateUploadDeferred.TabIndex = 6
        Me.dateUploadDeferred.ValidatingType = GetType(Date)
        Me.dateUploadDeferred.Value = Nothing
        Me.dateUploadDeferred.WithTime = True
        '
        'cmdRunBelegDruck
        '
        Me.cmdRunBelegDruck.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRunBelegDruck.Location = New System.Drawing.Point(7, 247)
        Me.cmdRunBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdRunBelegDruck.Name = "cmdRunBelegDruck"
        Me.cmdRunBelegDruck.Size = New System.Drawing.Size(461, 32)
        Me.cmdRunBelegDruck.TabIndex = 8
        Me.cmdRunBelegDruck.Text = "Belegdruck"
        Me.cmdRunBelegDruck.UseVisualStyleBackColor = True
        '
        'comboPrinterBelegDruck
        '
        Me.comboPrinterBelegDruck.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.comboPrinterBelegDruck.CategoryControlName = Nothing
        Me.comboPrinterBelegDruck.CategoryFilterFieldID = Nothing
        Me.comboPrinterBelegDruck.ControlName = Nothing
        Me.comboPrinterBelegDruck.Data = Nothing
        Me.comboPrinterBelegDruck.EditEntriesDelegate = Nothing
        Me.comboPrinterBelegDruck.ItemHeight = 19
        Me.comboPrinterBelegDruck.Location = New System.Drawing.Point(118, 22)
        Me.comboPrinterBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.comboPrinterBelegDruck.MaxDropDownItems = 30
        Me.comboPrinterBelegDruck.Name = "comboPrinterBelegDruck"
        Me.comboPrinterBelegDruck.ShowAllColumnsInTextbox = False
        Me.comboPrinterBelegDruck.Size = New System.Drawing.Size(346, 25)
        Me.comboPrinterBelegDruck.TabIndex = 0
        Me.comboPrinterBelegDruck.UnselectEnabled = False
        Me.comboPrinterBelegDruck.ValidatorErrorMessage = Nothing
        Me.comboPrinterBelegDruck.ValidatorRegEx = Nothing
        Me.comboPrinterBelegDruck.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'txtNumPagesBelegDruck
        '
        Me.txtNumPagesBelegDruck.Alignment = 1
        Me.txtNumPagesBelegDruck.Data = "1"
        Me.txtNumPagesBelegDruck.Enabled = False
        Me.txtNumPagesBelegDruck.Location = New System.Drawing.Point(193, 51)
        Me.txtNumPagesBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtNumPagesBelegDruck.Name = "txtNumPagesBelegDruck"
        Me.txtNumPagesBelegDruck.Size = New System.Drawing.Size(23, 23)
        Me.txtNumPagesBelegDruck.TabIndex = 2
        Me.txtNumPagesBelegDruck.Text = "1"
        Me.txtNumPagesBelegDruck.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'UcCustomFormLabel2
        '
        Me.UcCustomFormLabel2.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormLabel2.Caption = "Drucker"
        Me.UcCustomFormLabel2.ControlName = Nothing
        Me.UcCustomFormLabel2.Data = "Drucker"
        Me.UcCustomFormLabel2.Location = New System.Drawing.Point(26, 25)
        Me.UcCustomFormLabel2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcCustomFormLabel2.Name = "UcCustomFormLabel2"
        Me.UcCustomFormLabel2.Size = New System.Drawing.Size(52, 21)
        Me.UcCustomFormLabel2.TabIndex = 4
        Me.UcCustomFormLabel2.Text = "Drucker"
        '
        'chkOpenMasterFileBelegDruck
        '
        Me.chkOpenMasterFileBelegDruck.AutoSize = True
        Me.chkOpenMasterFileBelegDruck.Caption = "Sammeldatei öffnen"
        Me.chkOpenMasterFileBelegDruck.ControlName = Nothing
        Me.chkOpenMasterFileBelegDruck.Data = False
        Me.chkOpenMasterFileBelegDruck.Location = New System.Drawing.Point(118, 106)
        Me.chkOpenMasterFileBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkOpenMasterFileBelegDruck.Name = "chkOpenMasterFileBelegDruck"
        Me.chkOpenMasterFileBelegDruck.Size = New System.Drawing.Size(133, 19)
        Me.chkOpenMasterFileBelegDruck.TabIndex = 3
        Me.chkOpenMasterFileBelegDruck.Text = "Sammeldatei öffnen"
        Me.chkOpenMasterFileBelegDruck.UseVisualStyleBackColor = True
        Me.chkOpenMasterFileBelegDruck.Value = False
        '
        'chkOpenFilesBelegDruck
        '
        Me.chkOpenFilesBelegDruck.AutoSize = True
        Me.chkOpenFilesBelegDruck.Caption = "Einzeldateien öffnen"
        Me.chkOpenFilesBelegDruck.ControlName = Nothing
        Me.chkOpenFilesBelegDruck.Data = False
        Me.chkOpenFilesBelegDruck.Location = New System.Drawing.Point(118, 81)
        Me.chkOpenFilesBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkOpenFilesBelegDruck.Name = "chkOpenFilesBelegDruck"
        Me.chkOpenFilesBelegDruck.Size = New System.Drawing.Size(133, 19)
        Me.chkOpenFilesBelegDruck.TabIndex = 3
        Me.chkOpenFilesBelegDruck.Text = "Einzeldateien öffnen"
        Me.chkOpenFilesBelegDruck.UseVisualStyleBackColor = True
        Me.chkOpenFilesBelegDruck.Value = False
        '
        'chkUploadDeferred
        '
        Me.chkUploadDeferred.AutoSize = True
        Me.chkUploadDeferred.Caption = "zeitversetzt veröffentlichen"
        Me.chkUploadDeferred.ControlName = Nothing
        Me.chkUploadDeferred.Data = False
        Me.chkUploadDeferred.Enabled = False
        Me.chkUploadDeferred.Location = New System.Drawing.Point(136, 175)
        Me.chkUploadDeferred.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkUploadDeferred.Name = "chkUploadDeferred"
        Me.chkUploadDeferred.Size = New System.Drawing.Size(167, 19)
        Me.chkUploadDeferred.TabIndex = 5
        Me.chkUploadDeferred.Text = "zeitversetzt veröffentlichen"
        Me.chkUploadDeferred.UseVisualStyleBackColor = True
        Me.chkUploadDeferred.Value = False
        '
        'chkPrintPagesBelegDruck
        '
        Me.chkPrintPagesBelegDruck.AutoSize = True
        Me.chkPrintPagesBelegDruck.Caption = "nur erste             Seiten drucken"
        Me.chkPrintPagesBelegDruck.ControlName = Nothing
        Me.chkPrintPagesBelegDruck.Data = False
        Me.chkPrintPagesBelegDruck.Location = New System.Drawing.Point(118, 53)
        Me.chkPrintPagesBelegDruck.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkPrintPagesBelegDruck.Name = "chkPrintPagesBelegDruck"
        Me.chkPrintPagesBelegDruck.Size = New System.Drawing.Size(189, 19)
        Me.chkPrintPagesBelegDruck.TabIndex = 1
        Me.chkPrintPagesBelegDruck.Text = "nur erste             Seiten drucken"
        Me.chkPrintPagesBelegDruck.UseVisualStyleBackColor = True
        Me.chkPrintPagesBelegDruck.Value = False
        '
        'comboReport
        '
        Me.comboReport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.comboReport.CategoryControlName = Nothing
        Me.comboReport.CategoryFilterFieldID = Nothing
        Me.comboReport.EditEntriesDelegate = Nothing
        Me.comboReport.ItemHeight = 19
        Me.comboReport.Location = New System.Drawing.Point(125, 7)
        Me.comboReport.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.comboReport.MaxDropDownItems = 30
        Me.comboReport.Name = "comboReport"
        Me.comboReport.ShowAllColumnsInTextbox = False
        Me.comboReport.Size = New System.Drawing.Size(832, 25)
        Me.comboReport.TabIndex = 0
        Me.comboReport.Tag = "list,90000,90001,97000|sort,90001"
        Me.comboReport.UnselectEnabled = False
        Me.comboReport.ValidatorErrorMessage = Nothing
        Me.comboReport.ValidatorRegEx = Nothing
        Me.comboReport.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'lbl1
        '
        Me.lbl1.BackColor = System.Drawing.SystemColors.Window
        Me.lbl1.Caption = "Bericht"
        Me.lbl1.ControlName = Nothing
        Me.lbl1.Data = "Bericht"
        Me.lbl1.Location = New System.Drawing.Point(8, 12)
        Me.lbl1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(47, 20)
        Me.lbl1.TabIndex = 4
        Me.lbl1.Text = "Bericht"
        '
        'frmProvPrintOut
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 367)
        Me.Controls.Add(Me.tcMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProvPrintOut"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.tcMain.ResumeLayout(False)
        Me.tpPrintProv.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.groupTestDruck.ResumeLayout(False)
        Me.groupTestDruck.PerformLayout()
        Me.groupBelegDruck.ResumeLayout(False)
        Me.groupBelegDruck.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents comboReport As eAgentur.ucCustomFormComboBox
    Friend WithEvents lbl1 As eAgentur.ucCustomFormLabel
    Friend WithEvents UcCustomFormLabel1 As eAgentur.ucCustomFormLabel
    Friend WithEvents txtNumPagesTestDruck As eAgentur.ucCustomFormTextBox
    Friend WithEvents chkPrintPagesTestDruck As eAgentur.ucCustomFormCheckBox
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents tcMain As eAgentur.ucStylableTabControl
    Friend WithEvents tpPrintProv As System.Windows.Forms.TabPage
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents groupTestDruck As eAgentur.ucGroupBox
    Friend WithEvents groupBelegDruck As eAgentur.ucGroupBox
    Friend WithEvents comboPrinterTestDruck As eAgentur.ucPrinterCombo
    Friend WithEvents cmdRunBelegDruck As MimevelControlsButton
    Friend WithEvents comboPrinterBelegDruck As eAgentur.ucPrinterCombo
    Friend WithEvents txtNumPagesBelegDruck As eAgentur.ucCustomFormTextBox
    Friend WithEvents UcCustomFormLabel2 As eAgentur.ucCustomFormLabel
    Friend WithEvents chkUploadBelegDruck As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkPrintPagesBelegDruck As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkOpenFilesTestDruck As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkOpenFilesBelegDruck As eAgentur.ucCustomFormCheckBox
    Friend WithEvents cmdRunTestDruck As MimevelControlsButton
    Friend WithEvents chkUploadDeferred As eAgentur.ucCustomFormCheckBox
    Friend WithEvents dateUploadDeferred As eAgentur.ucCustomFormDateField
    Friend WithEvents chkOpenMasterFileTestDruck As eAgentur.ucCustomFormCheckBox
    Friend WithEvents chkOpenMasterFileBelegDruck As eAgentur.ucCustomFormCheckBox
End Class
