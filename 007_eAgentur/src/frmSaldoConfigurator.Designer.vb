<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSaldoConfigurator
    Inherits frmDataPaneForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmbVertragsnr = New ucSearchBox()
        Me.lblVnr = New System.Windows.Forms.Label()
        Me.dgSaldoTest = New ucDataGridView()
        Me.txtValue = New ucCustomFormTextBox()
        Me.lblSaldo = New System.Windows.Forms.Label()
        Me.grpGroups = New ucGroupBox()
        Me.cmdAddGroup = New ucCustomFormPictureButton()
        Me.dgGroups = New ucDataGridView()
        Me.grpSaldoNegiert = New ucGroupBox()
        Me.chkSaldoNegieren = New ucCustomFormCheckBox()
        Me.grpTypes = New ucGroupBox()
        Me.cmdAddType = New ucCustomFormPictureButton()
        Me.dgTypes = New ucDataGridView()
        Me.grpSaldo = New ucGroupBox()
        Me.cmdNewSaldo = New ucCustomFormPictureButton()
        Me.dgSaldos = New ucCustomDataGridView()
        Me.grpSaldoShowAt = New ucGroupBox()
        Me.chkShowAtVermittler = New ucCustomFormCheckBox()
        Me.chkShowAtPerson = New ucCustomFormCheckBox()
        Me.chkShowAtKunde = New ucCustomFormCheckBox()
        Me.chkShowAtFirma = New ucCustomFormCheckBox()
        Me.chkShowAtGesellschaft = New ucCustomFormCheckBox()
        Me.chkShowAtProdukt = New ucCustomFormCheckBox()
        Me.chkShowAtBeteiligung = New ucCustomFormCheckBox()
        Me.chkShowAtVertrag = New ucCustomFormCheckBox()
        Me.dSaldo = New ucCustomFormDateField()
        Me.lblStichtag = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.grpSaldoTest = New ucGroupBox()
        CType(Me.dgSaldoTest, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpGroups.SuspendLayout()
        CType(Me.dgGroups, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSaldoNegiert.SuspendLayout()
        Me.grpTypes.SuspendLayout()
        CType(Me.dgTypes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSaldo.SuspendLayout()
        CType(Me.dgSaldos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSaldoShowAt.SuspendLayout()
        Me.grpSaldoTest.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbVertragsnr
        '
        Me.cmbVertragsnr.Alignment = HorizontalAlignment.Left
        Me.cmbVertragsnr.CategoryControlName = Nothing
        Me.cmbVertragsnr.CategoryFilterFieldID = Nothing
        Me.cmbVertragsnr.ControlName = Nothing
        Me.cmbVertragsnr.Data = Nothing
        Me.cmbVertragsnr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbVertragsnr.GroupByField = False
        Me.cmbVertragsnr.Location = New System.Drawing.Point(140, 25)
        Me.cmbVertragsnr.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.cmbVertragsnr.MaxDropDownItems = 20
        Me.cmbVertragsnr.MouseHovering = False
        Me.cmbVertragsnr.Name = "cmbVertragsnr"
        Me.cmbVertragsnr.SelectedKey = Nothing
        Me.cmbVertragsnr.Size = New System.Drawing.Size(230, 25)
        Me.cmbVertragsnr.TabIndex = 0
        Me.cmbVertragsnr.Tag = "list,20000,20000,20930,20629,20610,20006,20999"
        Me.cmbVertragsnr.UnselectEnabled = False
        Me.cmbVertragsnr.ValidatorErrorMessage = Nothing
        Me.cmbVertragsnr.ValidatorRegEx = Nothing
        Me.cmbVertragsnr.ValidatorType = clControlValidatorType.enNone
        '
        'lblVnr
        '
        Me.lblVnr.BackColor = System.Drawing.SystemColors.Window
        Me.lblVnr.Location = New System.Drawing.Point(8, 29)
        Me.lblVnr.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblVnr.Name = "lblVnr"
        Me.lblVnr.Size = New System.Drawing.Size(124, 21)
        Me.lblVnr.TabIndex = 2
        Me.lblVnr.Text = "für Vertrag:"
        '
        'dgSaldoTest
        '
        Me.dgSaldoTest.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgSaldoTest.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgSaldoTest.ColumnHeaderTextStyle = False
        Me.dgSaldoTest.Location = New System.Drawing.Point(8, 54)
        Me.dgSaldoTest.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.dgSaldoTest.Name = "dgSaldoTest"
        Me.dgSaldoTest.Size = New System.Drawing.Size(1520, 229)
        Me.dgSaldoTest.TabIndex = 3
        '
        'txtValue
        '
        Me.txtValue.Alignment = HorizontalAlignment.Right
        Me.txtValue.BackColor = System.Drawing.SystemColors.Control
        Me.txtValue.Location = New System.Drawing.Point(882, 25)
        Me.txtValue.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.ReadOnly = True
        Me.txtValue.Size = New System.Drawing.Size(123, 23)
        Me.txtValue.TabIndex = 0
        Me.txtValue.Tag = ""
        Me.txtValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblSaldo
        '
        Me.lblSaldo.BackColor = System.Drawing.SystemColors.Window
        Me.lblSaldo.Location = New System.Drawing.Point(750, 29)
        Me.lblSaldo.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblSaldo.Name = "lblSaldo"
        Me.lblSaldo.Size = New System.Drawing.Size(124, 21)
        Me.lblSaldo.TabIndex = 2
        Me.lblSaldo.Text = "Saldo:"
        '
        'grpGroups
        '
        Me.grpGroups.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpGroups.Checked = True
        Me.grpGroups.Controls.Add(Me.cmdAddGroup)
        Me.grpGroups.Controls.Add(Me.dgGroups)
        Me.grpGroups.Location = New System.Drawing.Point(768, 112)
        Me.grpGroups.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpGroups.Name = "grpGroups"
        Me.grpGroups.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpGroups.Readonly = False
        Me.grpGroups.ShowCheckbox = False
        Me.grpGroups.Size = New System.Drawing.Size(771, 279)
        Me.grpGroups.TabIndex = 4
        Me.grpGroups.TabStop = False
        Me.grpGroups.Text = "im ausgewählten Saldo enthaltene Gruppen"
        '
        'cmdAddGroup
        '
        Me.cmdAddGroup.Caption = ""
        Me.cmdAddGroup.ControlName = Nothing
        Me.cmdAddGroup.id = Nothing
        Me.cmdAddGroup.Location = New System.Drawing.Point(10, 22)
        Me.cmdAddGroup.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.cmdAddGroup.Name = "cmdAddGroup"
        Me.cmdAddGroup.Picture = "add,16"
        Me.cmdAddGroup.Size = New System.Drawing.Size(29, 22)
        Me.cmdAddGroup.TabIndex = 7
        Me.cmdAddGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAddGroup.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip.SetToolTip(Me.cmdAddGroup, "Gruppe zuweisen")
        Me.cmdAddGroup.UseCustomPainting = True
        Me.cmdAddGroup.UseVisualStyleBackColor = True
        '
        'dgGroups
        '
        Me.dgGroups.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgGroups.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgGroups.ColumnHeaderTextStyle = False
        Me.dgGroups.Location = New System.Drawing.Point(49, 22)
        Me.dgGroups.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.dgGroups.Name = "dgGroups"
        Me.dgGroups.Size = New System.Drawing.Size(712, 248)
        Me.dgGroups.TabIndex = 3
        '
        'grpSaldoNegiert
        '
        Me.grpSaldoNegiert.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpSaldoNegiert.Checked = True
        Me.grpSaldoNegiert.Controls.Add(Me.chkSaldoNegieren)
        Me.grpSaldoNegiert.Location = New System.Drawing.Point(423, 3)
        Me.grpSaldoNegiert.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldoNegiert.Name = "grpSaldoNegiert"
        Me.grpSaldoNegiert.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldoNegiert.Readonly = False
        Me.grpSaldoNegiert.ShowCheckbox = False
        Me.grpSaldoNegiert.Size = New System.Drawing.Size(1116, 103)
        Me.grpSaldoNegiert.TabIndex = 8
        Me.grpSaldoNegiert.TabStop = False
        Me.grpSaldoNegiert.Text = "Darstellung des Saldos"
        '
        'chkSaldoNegieren
        '
        Me.chkSaldoNegieren.AutoSize = True
        Me.chkSaldoNegieren.Caption = "Saldo-Ergebnis negieren"
        Me.chkSaldoNegieren.ControlName = Nothing
        Me.chkSaldoNegieren.Data = CType(False, Object)
        Me.chkSaldoNegieren.Location = New System.Drawing.Point(10, 22)
        Me.chkSaldoNegieren.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkSaldoNegieren.Name = "chkSaldoNegieren"
        Me.chkSaldoNegieren.Size = New System.Drawing.Size(154, 19)
        Me.chkSaldoNegieren.TabIndex = 4
        Me.chkSaldoNegieren.Text = "Saldo-Ergebnis negieren"
        Me.chkSaldoNegieren.UseVisualStyleBackColor = True
        Me.chkSaldoNegieren.Value = False
        '
        'grpTypes
        '
        Me.grpTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpTypes.Checked = True
        Me.grpTypes.Controls.Add(Me.cmdAddType)
        Me.grpTypes.Controls.Add(Me.dgTypes)
        Me.grpTypes.Location = New System.Drawing.Point(768, 397)
        Me.grpTypes.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpTypes.Name = "grpTypes"
        Me.grpTypes.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpTypes.Readonly = False
        Me.grpTypes.ShowCheckbox = False
        Me.grpTypes.Size = New System.Drawing.Size(771, 272)
        Me.grpTypes.TabIndex = 4
        Me.grpTypes.TabStop = False
        Me.grpTypes.Text = "in diesen Gruppen enthaltene Buchungskonten"
        '
        'cmdAddType
        '
        Me.cmdAddType.Caption = ""
        Me.cmdAddType.ControlName = Nothing
        Me.cmdAddType.id = Nothing
        Me.cmdAddType.Location = New System.Drawing.Point(10, 22)
        Me.cmdAddType.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.cmdAddType.Name = "cmdAddType"
        Me.cmdAddType.Picture = "add,16"
        Me.cmdAddType.Size = New System.Drawing.Size(29, 22)
        Me.cmdAddType.TabIndex = 8
        Me.cmdAddType.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAddType.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip.SetToolTip(Me.cmdAddType, "Buchungskonto hinzufügen")
        Me.cmdAddType.UseCustomPainting = True
        Me.cmdAddType.UseVisualStyleBackColor = True
        '
        'dgTypes
        '
        Me.dgTypes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgTypes.ColumnConfig = "Config_SaldoConfigurator"
        Me.dgTypes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgTypes.ColumnHeaderTextStyle = False
        Me.dgTypes.ColumnsName = "LedgerAccountColumns"
        Me.dgTypes.Location = New System.Drawing.Point(49, 22)
        Me.dgTypes.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.dgTypes.Name = "dgTypes"
        Me.dgTypes.Size = New System.Drawing.Size(712, 240)
        Me.dgTypes.TabIndex = 3
        '
        'grpSaldo
        '
        Me.grpSaldo.Checked = True
        Me.grpSaldo.Controls.Add(Me.cmdNewSaldo)
        Me.grpSaldo.Controls.Add(Me.dgSaldos)
        Me.grpSaldo.Location = New System.Drawing.Point(3, 112)
        Me.grpSaldo.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldo.Name = "grpSaldo"
        Me.grpSaldo.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldo.Readonly = False
        Me.grpSaldo.ShowCheckbox = False
        Me.grpSaldo.Size = New System.Drawing.Size(752, 557)
        Me.grpSaldo.TabIndex = 7
        Me.grpSaldo.TabStop = False
        Me.grpSaldo.Text = "Saldo"
        '
        'cmdNewSaldo
        '
        Me.cmdNewSaldo.Caption = ""
        Me.cmdNewSaldo.ControlName = Nothing
        Me.cmdNewSaldo.id = Nothing
        Me.cmdNewSaldo.Location = New System.Drawing.Point(10, 22)
        Me.cmdNewSaldo.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.cmdNewSaldo.Name = "cmdNewSaldo"
        Me.cmdNewSaldo.Picture = "add,16"
        Me.cmdNewSaldo.Size = New System.Drawing.Size(29, 22)
        Me.cmdNewSaldo.TabIndex = 9
        Me.cmdNewSaldo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdNewSaldo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdNewSaldo.UseCustomPainting = True
        Me.cmdNewSaldo.UseVisualStyleBackColor = True
        '
        'dgSaldos
        '
        Me.dgSaldos.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgSaldos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgSaldos.ColumnHeaderTextStyle = False
        Me.dgSaldos.ControlName = Nothing
        Me.dgSaldos.Location = New System.Drawing.Point(49, 22)
        Me.dgSaldos.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.dgSaldos.Name = "dgSaldos"
        Me.dgSaldos.Size = New System.Drawing.Size(693, 525)
        Me.dgSaldos.TabIndex = 6
        '
        'grpSaldoShowAt
        '
        Me.grpSaldoShowAt.Checked = True
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtVermittler)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtPerson)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtKunde)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtFirma)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtGesellschaft)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtProdukt)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtBeteiligung)
        Me.grpSaldoShowAt.Controls.Add(Me.chkShowAtVertrag)
        Me.grpSaldoShowAt.Location = New System.Drawing.Point(3, 3)
        Me.grpSaldoShowAt.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldoShowAt.Name = "grpSaldoShowAt"
        Me.grpSaldoShowAt.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldoShowAt.Readonly = False
        Me.grpSaldoShowAt.ShowCheckbox = False
        Me.grpSaldoShowAt.Size = New System.Drawing.Size(410, 103)
        Me.grpSaldoShowAt.TabIndex = 7
        Me.grpSaldoShowAt.TabStop = False
        Me.grpSaldoShowAt.Text = "Saldo anzeigen auf Ebene"
        '
        'chkShowAtVermittler
        '
        Me.chkShowAtVermittler.AutoSize = True
        Me.chkShowAtVermittler.Caption = "Vermittler"
        Me.chkShowAtVermittler.ControlName = Nothing
        Me.chkShowAtVermittler.Data = CType(False, Object)
        Me.chkShowAtVermittler.Location = New System.Drawing.Point(275, 47)
        Me.chkShowAtVermittler.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtVermittler.Name = "chkShowAtVermittler"
        Me.chkShowAtVermittler.Size = New System.Drawing.Size(77, 19)
        Me.chkShowAtVermittler.TabIndex = 4
        Me.chkShowAtVermittler.Text = "Vermittler"
        Me.chkShowAtVermittler.UseVisualStyleBackColor = True
        Me.chkShowAtVermittler.Value = False
        '
        'chkShowAtPerson
        '
        Me.chkShowAtPerson.AutoSize = True
        Me.chkShowAtPerson.Caption = "Person"
        Me.chkShowAtPerson.ControlName = Nothing
        Me.chkShowAtPerson.Data = CType(False, Object)
        Me.chkShowAtPerson.Location = New System.Drawing.Point(10, 47)
        Me.chkShowAtPerson.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtPerson.Name = "chkShowAtPerson"
        Me.chkShowAtPerson.Size = New System.Drawing.Size(62, 19)
        Me.chkShowAtPerson.TabIndex = 3
        Me.chkShowAtPerson.Text = "Person"
        Me.chkShowAtPerson.UseVisualStyleBackColor = True
        Me.chkShowAtPerson.Value = False
        '
        'chkShowAtKunde
        '
        Me.chkShowAtKunde.AutoSize = True
        Me.chkShowAtKunde.Caption = "Kunden"
        Me.chkShowAtKunde.ControlName = Nothing
        Me.chkShowAtKunde.Data = CType(False, Object)
        Me.chkShowAtKunde.Location = New System.Drawing.Point(158, 47)
        Me.chkShowAtKunde.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtKunde.Name = "chkShowAtKunde"
        Me.chkShowAtKunde.Size = New System.Drawing.Size(67, 19)
        Me.chkShowAtKunde.TabIndex = 3
        Me.chkShowAtKunde.Text = "Kunden"
        Me.chkShowAtKunde.UseVisualStyleBackColor = True
        Me.chkShowAtKunde.Value = False
        '
        'chkShowAtFirma
        '
        Me.chkShowAtFirma.AutoSize = True
        Me.chkShowAtFirma.Caption = "Abrechnungsfirma"
        Me.chkShowAtFirma.ControlName = Nothing
        Me.chkShowAtFirma.Data = CType(False, Object)
        Me.chkShowAtFirma.Location = New System.Drawing.Point(10, 22)
        Me.chkShowAtFirma.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtFirma.Name = "chkShowAtFirma"
        Me.chkShowAtFirma.Size = New System.Drawing.Size(125, 19)
        Me.chkShowAtFirma.TabIndex = 2
        Me.chkShowAtFirma.Text = "Abrechnungsfirma"
        Me.chkShowAtFirma.UseVisualStyleBackColor = True
        Me.chkShowAtFirma.Value = False
        '
        'chkShowAtGesellschaft
        '
        Me.chkShowAtGesellschaft.AutoSize = True
        Me.chkShowAtGesellschaft.Caption = "Gesellschaft"
        Me.chkShowAtGesellschaft.ControlName = Nothing
        Me.chkShowAtGesellschaft.Data = CType(False, Object)
        Me.chkShowAtGesellschaft.Location = New System.Drawing.Point(158, 22)
        Me.chkShowAtGesellschaft.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtGesellschaft.Name = "chkShowAtGesellschaft"
        Me.chkShowAtGesellschaft.Size = New System.Drawing.Size(89, 19)
        Me.chkShowAtGesellschaft.TabIndex = 2
        Me.chkShowAtGesellschaft.Text = "Gesellschaft"
        Me.chkShowAtGesellschaft.UseVisualStyleBackColor = True
        Me.chkShowAtGesellschaft.Value = False
        '
        'chkShowAtProdukt
        '
        Me.chkShowAtProdukt.AutoSize = True
        Me.chkShowAtProdukt.Caption = "Produkt"
        Me.chkShowAtProdukt.ControlName = Nothing
        Me.chkShowAtProdukt.Data = CType(False, Object)
        Me.chkShowAtProdukt.Location = New System.Drawing.Point(275, 22)
        Me.chkShowAtProdukt.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtProdukt.Name = "chkShowAtProdukt"
        Me.chkShowAtProdukt.Size = New System.Drawing.Size(68, 19)
        Me.chkShowAtProdukt.TabIndex = 2
        Me.chkShowAtProdukt.Text = "Produkt"
        Me.chkShowAtProdukt.UseVisualStyleBackColor = True
        Me.chkShowAtProdukt.Value = False
        '
        'chkShowAtBeteiligung
        '
        Me.chkShowAtBeteiligung.AutoSize = True
        Me.chkShowAtBeteiligung.Caption = "Beteiligung"
        Me.chkShowAtBeteiligung.ControlName = Nothing
        Me.chkShowAtBeteiligung.Data = CType(False, Object)
        Me.chkShowAtBeteiligung.Location = New System.Drawing.Point(158, 73)
        Me.chkShowAtBeteiligung.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtBeteiligung.Name = "chkShowAtBeteiligung"
        Me.chkShowAtBeteiligung.Size = New System.Drawing.Size(86, 19)
        Me.chkShowAtBeteiligung.TabIndex = 1
        Me.chkShowAtBeteiligung.Text = "Beteiligung"
        Me.chkShowAtBeteiligung.UseVisualStyleBackColor = True
        Me.chkShowAtBeteiligung.Value = False
        '
        'chkShowAtVertrag
        '
        Me.chkShowAtVertrag.AutoSize = True
        Me.chkShowAtVertrag.Caption = "Vertrag"
        Me.chkShowAtVertrag.ControlName = Nothing
        Me.chkShowAtVertrag.Data = CType(False, Object)
        Me.chkShowAtVertrag.Location = New System.Drawing.Point(10, 72)
        Me.chkShowAtVertrag.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.chkShowAtVertrag.Name = "chkShowAtVertrag"
        Me.chkShowAtVertrag.Size = New System.Drawing.Size(63, 19)
        Me.chkShowAtVertrag.TabIndex = 0
        Me.chkShowAtVertrag.Text = "Vertrag"
        Me.chkShowAtVertrag.UseVisualStyleBackColor = True
        Me.chkShowAtVertrag.Value = False
        '
        'dSaldo
        '
        Me.dSaldo.ControlName = Nothing
        Me.dSaldo.Data = Nothing
        Me.dSaldo.DateValue = Nothing
        Me.dSaldo.Location = New System.Drawing.Point(512, 25)
        Me.dSaldo.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.dSaldo.Name = "dSaldo"
        Me.dSaldo.Size = New System.Drawing.Size(123, 27)
        Me.dSaldo.TabIndex = 8
        Me.dSaldo.ValidatingType = GetType(Date)
        Me.dSaldo.Value = Nothing
        Me.dSaldo.WithTime = False
        '
        'lblStichtag
        '
        Me.lblStichtag.BackColor = System.Drawing.SystemColors.Window
        Me.lblStichtag.Location = New System.Drawing.Point(380, 29)
        Me.lblStichtag.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblStichtag.Name = "lblStichtag"
        Me.lblStichtag.Size = New System.Drawing.Size(124, 21)
        Me.lblStichtag.TabIndex = 7
        Me.lblStichtag.Text = "Stichtag:"
        '
        'grpSaldoTest
        '
        Me.grpSaldoTest.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpSaldoTest.Checked = True
        Me.grpSaldoTest.Controls.Add(Me.dgSaldoTest)
        Me.grpSaldoTest.Controls.Add(Me.lblVnr)
        Me.grpSaldoTest.Controls.Add(Me.dSaldo)
        Me.grpSaldoTest.Controls.Add(Me.lblSaldo)
        Me.grpSaldoTest.Controls.Add(Me.txtValue)
        Me.grpSaldoTest.Controls.Add(Me.cmbVertragsnr)
        Me.grpSaldoTest.Controls.Add(Me.lblStichtag)
        Me.grpSaldoTest.Location = New System.Drawing.Point(3, 675)
        Me.grpSaldoTest.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldoTest.Name = "grpSaldoTest"
        Me.grpSaldoTest.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.grpSaldoTest.Readonly = False
        Me.grpSaldoTest.ShowCheckbox = False
        Me.grpSaldoTest.Size = New System.Drawing.Size(1536, 291)
        Me.grpSaldoTest.TabIndex = 8
        Me.grpSaldoTest.TabStop = False
        Me.grpSaldoTest.Text = "Saldo 'x' anhand eines Vertrags prüfen"
        '
        'frmSaldoConfigurator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(1542, 968)
        Me.Controls.Add(Me.grpSaldoTest)
        Me.Controls.Add(Me.grpSaldoNegiert)
        Me.Controls.Add(Me.grpGroups)
        Me.Controls.Add(Me.grpSaldo)
        Me.Controls.Add(Me.grpTypes)
        Me.Controls.Add(Me.grpSaldoShowAt)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.Name = "frmSaldoConfigurator"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        CType(Me.dgSaldoTest, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpGroups.ResumeLayout(False)
        CType(Me.dgGroups, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSaldoNegiert.ResumeLayout(False)
        Me.grpSaldoNegiert.PerformLayout()
        Me.grpTypes.ResumeLayout(False)
        CType(Me.dgTypes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSaldo.ResumeLayout(False)
        CType(Me.dgSaldos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSaldoShowAt.ResumeLayout(False)
        Me.grpSaldoShowAt.PerformLayout()
        Me.grpSaldoTest.ResumeLayout(False)
        Me.grpSaldoTest.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmbVertragsnr As ucSearchBox
    Friend WithEvents lblVnr As Label
    Friend WithEvents dgSaldoTest As ucDataGridView
    Friend WithEvents txtValue As ucCustomFormTextBox
    Friend WithEvents lblSaldo As Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents dSaldo As ucCustomFormDateField
    Friend WithEvents lblStichtag As Label
    Friend WithEvents chkShowAtVertrag As ucCustomFormCheckBox
    Friend WithEvents chkShowAtBeteiligung As ucCustomFormCheckBox
    Friend WithEvents chkShowAtProdukt As ucCustomFormCheckBox
    Friend WithEvents chkShowAtKunde As ucCustomFormCheckBox
    Friend WithEvents grpSaldoShowAt As ucGroupBox
    Friend WithEvents chkSaldoNegieren As ucCustomFormCheckBox
    Friend WithEvents grpSaldoNegiert As ucGroupBox
    Friend WithEvents dgSaldos As ucCustomDataGridView
    Friend WithEvents dgGroups As ucDataGridView
    Friend WithEvents grpGroups As ucGroupBox
    Friend WithEvents dgTypes As ucDataGridView
    Friend WithEvents grpTypes As ucGroupBox
    Friend WithEvents grpSaldo As ucGroupBox
    Friend WithEvents grpSaldoTest As ucGroupBox
    Friend WithEvents cmdAddGroup As ucCustomFormPictureButton
    Friend WithEvents cmdNewSaldo As ucCustomFormPictureButton
    Friend WithEvents chkShowAtVermittler As ucCustomFormCheckBox
    Friend WithEvents chkShowAtPerson As ucCustomFormCheckBox
    Friend WithEvents chkShowAtFirma As ucCustomFormCheckBox
    Friend WithEvents chkShowAtGesellschaft As ucCustomFormCheckBox
    Friend WithEvents cmdAddType As ucCustomFormPictureButton
End Class
