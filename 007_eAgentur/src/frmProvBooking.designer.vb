<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProvBooking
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProvBooking))
        Me.Image1_0 = New ucMimevelPictureBox()
        Me.Picture1 = New System.Windows.Forms.Panel()
        Me.tbSteps = New ucCustomFormTextBox()
        Me.SplitContainerMain = New System.Windows.Forms.SplitContainer()
        Me.UcCustomFormGroupBox1 = New ucCustomFormGroupBox()
        Me.btnReferesh = New MimevelControlsButton()
        Me.chkDeadLine = New MimevelControlsCheckBox()
        Me.sbAgent = New ucSearchBox()
        Me.sbContract = New ucSearchBox()
        Me.sbProduct = New ucSearchBox()
        Me.mvbProvType = New ucCustomFormMultiValueBox()
        Me.mvbDistributors = New ucCustomFormMultiValueBox()
        Me.txtTransactionNumber = New ucCustomFormTextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.DeadLine = New ucDateNavigator()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.UcCustomFormGroupBox2 = New ucCustomFormGroupBox()
        Me.btnPartialSkipBack = New MimevelControlsButton()
        Me.btnPartialSkip = New MimevelControlsButton()
        Me.btCheckAllProv = New MimevelControlsButton()
        Me.txtPartialStop = New ucCustomFormTextBox()
        Me.txtPartialStart = New ucCustomFormTextBox()
        Me.UcCustomFormWindowlessLabel4 = New System.Windows.Forms.Label()
        Me.btCheckPartProv = New MimevelControlsButton()
        Me.UcCustomFormWindowlessLabel3 = New System.Windows.Forms.Label()
        Me.btUnCheckAllProv = New MimevelControlsButton()
        Me.lblUncheckAll = New System.Windows.Forms.Label()
        Me.lblCheckAll = New System.Windows.Forms.Label()
        Me.GridProvData = New ucDataGridView()
        Me.frmActions = New ucGroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnDeleteProvs = New ucCustomFormPictureButton()
        Me.txtDueDate = New ucCustomFormDateField()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnBookProv = New ucCustomFormPictureButton()
        Me.frmProvData = New ucCustomFormGroupBox()
        Me.txtSearchProv = New ucTextBoxWithClearAndTimout()
        Me.chkShowBookedProvisionValues = New MimevelControlsCheckBox()
        CType(Me.Image1_0, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Picture1.SuspendLayout()
        CType(Me.SplitContainerMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerMain.Panel1.SuspendLayout()
        Me.SplitContainerMain.Panel2.SuspendLayout()
        Me.SplitContainerMain.SuspendLayout()
        Me.UcCustomFormGroupBox1.SuspendLayout()
        Me.UcCustomFormGroupBox2.SuspendLayout()
        CType(Me.GridProvData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.frmActions.SuspendLayout()
        Me.frmProvData.SuspendLayout()
        Me.SuspendLayout()
        '
        'Image1_0
        '
        Me.Image1_0.ImageAutoDispose = CType(resources.GetObject("Image1_0.Image"), System.Drawing.Image)
        Me.Image1_0.Location = New System.Drawing.Point(0, -2)
        Me.Image1_0.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.Image1_0.Name = "Image1_0"
        Me.Image1_0.Size = New System.Drawing.Size(61, 58)
        Me.Image1_0.TabIndex = 4
        Me.Image1_0.TabStop = False
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Window
        Me.Picture1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Picture1.Controls.Add(Me.tbSteps)
        Me.Picture1.Controls.Add(Me.Image1_0)
        Me.Picture1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Picture1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Picture1.Location = New System.Drawing.Point(0, 0)
        Me.Picture1.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(1185, 58)
        Me.Picture1.TabIndex = 47
        Me.Picture1.TabStop = True
        '
        'tbSteps
        '
        Me.tbSteps.AcceptsReturn = True
        Me.tbSteps.Alignment = HorizontalAlignment.Center
        Me.tbSteps.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSteps.BackColor = System.Drawing.SystemColors.Window
        Me.tbSteps.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tbSteps.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbSteps.Data = "erstellte Provisionen bearbeiten, verbuchen und auszahlen"
        Me.tbSteps.Enabled = False
        Me.tbSteps.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbSteps.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbSteps.Location = New System.Drawing.Point(85, 12)
        Me.tbSteps.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.tbSteps.MaxLength = 0
        Me.tbSteps.Name = "tbSteps"
        Me.tbSteps.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbSteps.Size = New System.Drawing.Size(1060, 24)
        Me.tbSteps.TabIndex = 3
        Me.tbSteps.Text = "erstellte Provisionen bearbeiten, verbuchen und auszahlen"
        Me.tbSteps.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'SplitContainerMain
        '
        Me.SplitContainerMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainerMain.Location = New System.Drawing.Point(2, 130)
        Me.SplitContainerMain.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.SplitContainerMain.Name = "SplitContainerMain"
        '
        'SplitContainerMain.Panel1
        '
        Me.SplitContainerMain.Panel1.Controls.Add(Me.UcCustomFormGroupBox1)
        Me.SplitContainerMain.Panel1MinSize = 593
        '
        'SplitContainerMain.Panel2
        '
        Me.SplitContainerMain.Panel2.Controls.Add(Me.UcCustomFormGroupBox2)
        Me.SplitContainerMain.Panel2MinSize = 407
        Me.SplitContainerMain.Size = New System.Drawing.Size(1176, 176)
        Me.SplitContainerMain.SplitterDistance = 747
        Me.SplitContainerMain.SplitterWidth = 5
        Me.SplitContainerMain.TabIndex = 48
        '
        'UcCustomFormGroupBox1
        '
        Me.UcCustomFormGroupBox1.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormGroupBox1.Caption = "Filter"
        Me.UcCustomFormGroupBox1.Checked = True
        Me.UcCustomFormGroupBox1.ControlName = Nothing
        Me.UcCustomFormGroupBox1.Controls.Add(Me.chkShowBookedProvisionValues)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.btnReferesh)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.chkDeadLine)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.sbAgent)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.sbContract)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.sbProduct)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.mvbProvType)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.mvbDistributors)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.txtTransactionNumber)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label8)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.DeadLine)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label4)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label5)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label6)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label3)
        Me.UcCustomFormGroupBox1.Controls.Add(Me.Label2)
        Me.UcCustomFormGroupBox1.Data = True
        Me.UcCustomFormGroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcCustomFormGroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.UcCustomFormGroupBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcCustomFormGroupBox1.Name = "UcCustomFormGroupBox1"
        Me.UcCustomFormGroupBox1.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcCustomFormGroupBox1.Readonly = False
        Me.UcCustomFormGroupBox1.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.UcCustomFormGroupBox1.ShowCheckbox = False
        Me.UcCustomFormGroupBox1.Size = New System.Drawing.Size(747, 176)
        Me.UcCustomFormGroupBox1.TabIndex = 0
        Me.UcCustomFormGroupBox1.TabStop = False
        Me.UcCustomFormGroupBox1.Text = "Filter"
        '
        'btnReferesh
        '
        Me.btnReferesh.BackColor = System.Drawing.SystemColors.Window
        Me.btnReferesh.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnReferesh.Location = New System.Drawing.Point(657, 22)
        Me.btnReferesh.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.btnReferesh.Name = "btnReferesh"
        Me.btnReferesh.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnReferesh.Size = New System.Drawing.Size(28, 28)
        Me.btnReferesh.TabIndex = 65
        Me.btnReferesh.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnReferesh.UseVisualStyleBackColor = False
        '
        'chkDeadLine
        '
        Me.chkDeadLine.AutoSize = True
        Me.chkDeadLine.Checked = True
        Me.chkDeadLine.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDeadLine.Location = New System.Drawing.Point(12, 27)
        Me.chkDeadLine.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkDeadLine.Name = "chkDeadLine"
        Me.chkDeadLine.Size = New System.Drawing.Size(69, 19)
        Me.chkDeadLine.TabIndex = 71
        Me.chkDeadLine.Text = "Stichtag"
        Me.chkDeadLine.UseVisualStyleBackColor = True
        '
        'sbAgent
        '
        Me.sbAgent.Alignment = HorizontalAlignment.Left
        Me.sbAgent.CategoryControlName = Nothing
        Me.sbAgent.CategoryFilterFieldID = Nothing
        Me.sbAgent.ControlName = Nothing
        Me.sbAgent.Data = Nothing
        Me.sbAgent.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.sbAgent.GroupByField = False
        Me.sbAgent.Location = New System.Drawing.Point(467, 116)
        Me.sbAgent.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.sbAgent.MaxDropDownItems = 20
        Me.sbAgent.MouseHovering = False
        Me.sbAgent.Name = "sbAgent"
        Me.sbAgent.SelectedKey = Nothing
        Me.sbAgent.Size = New System.Drawing.Size(218, 22)
        Me.sbAgent.TabIndex = 70
        Me.sbAgent.Tag = "list,50"
        Me.sbAgent.UnselectEnabled = True
        Me.sbAgent.ValidatorErrorMessage = Nothing
        Me.sbAgent.ValidatorRegEx = Nothing
        Me.sbAgent.ValidatorType = clControlValidatorType.enNone
        '
        'sbContract
        '
        Me.sbContract.Alignment = HorizontalAlignment.Left
        Me.sbContract.CategoryControlName = Nothing
        Me.sbContract.CategoryFilterFieldID = Nothing
        Me.sbContract.ControlName = Nothing
        Me.sbContract.Data = Nothing
        Me.sbContract.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.sbContract.GroupByField = False
        Me.sbContract.Location = New System.Drawing.Point(467, 88)
        Me.sbContract.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.sbContract.MaxDropDownItems = 20
        Me.sbContract.MouseHovering = False
        Me.sbContract.Name = "sbContract"
        Me.sbContract.SelectedKey = Nothing
        Me.sbContract.Size = New System.Drawing.Size(218, 22)
        Me.sbContract.TabIndex = 69
        Me.sbContract.Tag = "list,20"
        Me.sbContract.UnselectEnabled = True
        Me.sbContract.ValidatorErrorMessage = Nothing
        Me.sbContract.ValidatorRegEx = Nothing
        Me.sbContract.ValidatorType = clControlValidatorType.enNone
        '
        'sbProduct
        '
        Me.sbProduct.Alignment = HorizontalAlignment.Left
        Me.sbProduct.CategoryControlName = Nothing
        Me.sbProduct.CategoryFilterFieldID = Nothing
        Me.sbProduct.ControlName = Nothing
        Me.sbProduct.Data = Nothing
        Me.sbProduct.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.sbProduct.GroupByField = False
        Me.sbProduct.Location = New System.Drawing.Point(466, 57)
        Me.sbProduct.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.sbProduct.MaxDropDownItems = 20
        Me.sbProduct.MouseHovering = False
        Me.sbProduct.Name = "sbProduct"
        Me.sbProduct.SelectedKey = Nothing
        Me.sbProduct.Size = New System.Drawing.Size(218, 22)
        Me.sbProduct.TabIndex = 68
        Me.sbProduct.Tag = "list,21"
        Me.sbProduct.UnselectEnabled = True
        Me.sbProduct.ValidatorErrorMessage = Nothing
        Me.sbProduct.ValidatorRegEx = Nothing
        Me.sbProduct.ValidatorType = clControlValidatorType.enNone
        '
        'mvbProvType
        '
        Me.mvbProvType.BackColor = System.Drawing.Color.Transparent
        Me.mvbProvType.BitFieldMode = False
        Me.mvbProvType.CategoryControlName = Nothing
        Me.mvbProvType.CategoryFilterFieldID = Nothing
        Me.mvbProvType.ControlName = Nothing
        Me.mvbProvType.Data = ""
        Me.mvbProvType.DropdownButtonVisible = True
        Me.mvbProvType.DroppedDown = False
        Me.mvbProvType.HiddenTags = Nothing
        Me.mvbProvType.Location = New System.Drawing.Point(160, 113)
        Me.mvbProvType.Margin = New System.Windows.Forms.Padding(0)
        Me.mvbProvType.Name = "mvbProvType"
        Me.mvbProvType.Padding = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.mvbProvType.SelectedValues = ""
        Me.mvbProvType.Size = New System.Drawing.Size(189, 25)
        Me.mvbProvType.TabIndex = 67
        Me.mvbProvType.Tag = "list,33"
        Me.mvbProvType.UnselectEnabled = True
        '
        'mvbDistributors
        '
        Me.mvbDistributors.BackColor = System.Drawing.Color.Transparent
        Me.mvbDistributors.BitFieldMode = False
        Me.mvbDistributors.CategoryControlName = Nothing
        Me.mvbDistributors.CategoryFilterFieldID = Nothing
        Me.mvbDistributors.ControlName = Nothing
        Me.mvbDistributors.Data = ""
        Me.mvbDistributors.DropdownButtonVisible = True
        Me.mvbDistributors.DroppedDown = False
        Me.mvbDistributors.HiddenTags = Nothing
        Me.mvbDistributors.Location = New System.Drawing.Point(160, 83)
        Me.mvbDistributors.Margin = New System.Windows.Forms.Padding(0)
        Me.mvbDistributors.Name = "mvbDistributors"
        Me.mvbDistributors.Padding = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.mvbDistributors.SelectedValues = ""
        Me.mvbDistributors.Size = New System.Drawing.Size(189, 25)
        Me.mvbDistributors.TabIndex = 66
        Me.mvbDistributors.Tag = "list,23"
        Me.mvbDistributors.UnselectEnabled = True
        '
        'txtTransactionNumber
        '
        Me.txtTransactionNumber.AcceptsReturn = True
        Me.txtTransactionNumber.Alignment = HorizontalAlignment.Left
        Me.txtTransactionNumber.BackColor = System.Drawing.SystemColors.Window
        Me.txtTransactionNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTransactionNumber.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTransactionNumber.Location = New System.Drawing.Point(186, 56)
        Me.txtTransactionNumber.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.txtTransactionNumber.MaxLength = 0
        Me.txtTransactionNumber.Name = "txtTransactionNumber"
        Me.txtTransactionNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTransactionNumber.Size = New System.Drawing.Size(162, 23)
        Me.txtTransactionNumber.TabIndex = 65
        Me.txtTransactionNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(359, 59)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(49, 15)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Produkt"
        '
        'DeadLine
        '
        Me.DeadLine.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.DeadLine.EnableInfinityButton = False
        Me.DeadLine.FilterEnabled = True
        Me.DeadLine.FixedIntervall = ""
        Me.DeadLine.Location = New System.Drawing.Point(90, 22)
        Me.DeadLine.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.DeadLine.MaximumSize = New System.Drawing.Size(27222, 31)
        Me.DeadLine.MinimumSize = New System.Drawing.Size(545, 31)
        Me.DeadLine.Name = "DeadLine"
        Me.DeadLine.RunsOnTerms = False
        Me.DeadLine.Size = New System.Drawing.Size(545, 31)
        Me.DeadLine.SlaveNavigator = Nothing
        Me.DeadLine.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 119)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(75, 15)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Provisionsart"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(359, 91)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(44, 15)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Vertrag"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 91)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(58, 15)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Zahlfirma"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(359, 119)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 15)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Vermittler"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 60)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(119, 15)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Transaktionsnummer"
        '
        'UcCustomFormGroupBox2
        '
        Me.UcCustomFormGroupBox2.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormGroupBox2.Caption = "Auswahl"
        Me.UcCustomFormGroupBox2.Checked = True
        Me.UcCustomFormGroupBox2.ControlName = Nothing
        Me.UcCustomFormGroupBox2.Controls.Add(Me.btnPartialSkipBack)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.btnPartialSkip)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.btCheckAllProv)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.txtPartialStop)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.txtPartialStart)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.UcCustomFormWindowlessLabel4)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.btCheckPartProv)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.UcCustomFormWindowlessLabel3)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.btUnCheckAllProv)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.lblUncheckAll)
        Me.UcCustomFormGroupBox2.Controls.Add(Me.lblCheckAll)
        Me.UcCustomFormGroupBox2.Data = True
        Me.UcCustomFormGroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcCustomFormGroupBox2.Location = New System.Drawing.Point(0, 0)
        Me.UcCustomFormGroupBox2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcCustomFormGroupBox2.Name = "UcCustomFormGroupBox2"
        Me.UcCustomFormGroupBox2.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcCustomFormGroupBox2.Readonly = False
        Me.UcCustomFormGroupBox2.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.UcCustomFormGroupBox2.ShowCheckbox = False
        Me.UcCustomFormGroupBox2.Size = New System.Drawing.Size(424, 176)
        Me.UcCustomFormGroupBox2.TabIndex = 1
        Me.UcCustomFormGroupBox2.TabStop = False
        Me.UcCustomFormGroupBox2.Text = "Auswahl"
        '
        'btnPartialSkipBack
        '
        Me.btnPartialSkipBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPartialSkipBack.Location = New System.Drawing.Point(377, 22)
        Me.btnPartialSkipBack.Margin = New System.Windows.Forms.Padding(6, 3, 6, 3)
        Me.btnPartialSkipBack.Name = "btnPartialSkipBack"
        Me.btnPartialSkipBack.Size = New System.Drawing.Size(40, 28)
        Me.btnPartialSkipBack.TabIndex = 63
        Me.btnPartialSkipBack.Text = "<<"
        Me.btnPartialSkipBack.UseVisualStyleBackColor = True
        '
        'btnPartialSkip
        '
        Me.btnPartialSkip.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPartialSkip.Location = New System.Drawing.Point(377, 52)
        Me.btnPartialSkip.Margin = New System.Windows.Forms.Padding(6, 3, 6, 3)
        Me.btnPartialSkip.Name = "btnPartialSkip"
        Me.btnPartialSkip.Size = New System.Drawing.Size(40, 28)
        Me.btnPartialSkip.TabIndex = 64
        Me.btnPartialSkip.Text = ">>"
        Me.btnPartialSkip.UseVisualStyleBackColor = True
        '
        'btCheckAllProv
        '
        Me.btCheckAllProv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCheckAllProv.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckAllProv.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckAllProv.Image = CType(resources.GetObject("btCheckAllProv.Image"), System.Drawing.Image)
        Me.btCheckAllProv.Location = New System.Drawing.Point(17, 20)
        Me.btCheckAllProv.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.btCheckAllProv.Name = "btCheckAllProv"
        Me.btCheckAllProv.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckAllProv.Size = New System.Drawing.Size(28, 28)
        Me.btCheckAllProv.TabIndex = 55
        Me.btCheckAllProv.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btCheckAllProv.UseVisualStyleBackColor = False
        '
        'txtPartialStop
        '
        Me.txtPartialStop.AcceptsReturn = True
        Me.txtPartialStop.Alignment = HorizontalAlignment.Left
        Me.txtPartialStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPartialStop.BackColor = System.Drawing.SystemColors.Window
        Me.txtPartialStop.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPartialStop.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPartialStop.Location = New System.Drawing.Point(292, 54)
        Me.txtPartialStop.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.txtPartialStop.MaxLength = 0
        Me.txtPartialStop.Name = "txtPartialStop"
        Me.txtPartialStop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPartialStop.Size = New System.Drawing.Size(81, 23)
        Me.txtPartialStop.TabIndex = 62
        Me.txtPartialStop.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtPartialStart
        '
        Me.txtPartialStart.AcceptsReturn = True
        Me.txtPartialStart.Alignment = HorizontalAlignment.Left
        Me.txtPartialStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPartialStart.BackColor = System.Drawing.SystemColors.Window
        Me.txtPartialStart.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPartialStart.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPartialStart.Location = New System.Drawing.Point(292, 24)
        Me.txtPartialStart.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.txtPartialStart.MaxLength = 0
        Me.txtPartialStart.Name = "txtPartialStart"
        Me.txtPartialStart.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPartialStart.Size = New System.Drawing.Size(81, 23)
        Me.txtPartialStart.TabIndex = 57
        Me.txtPartialStart.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'UcCustomFormWindowlessLabel4
        '
        Me.UcCustomFormWindowlessLabel4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcCustomFormWindowlessLabel4.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormWindowlessLabel4.Location = New System.Drawing.Point(254, 54)
        Me.UcCustomFormWindowlessLabel4.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.UcCustomFormWindowlessLabel4.Name = "UcCustomFormWindowlessLabel4"
        Me.UcCustomFormWindowlessLabel4.Size = New System.Drawing.Size(35, 22)
        Me.UcCustomFormWindowlessLabel4.TabIndex = 61
        Me.UcCustomFormWindowlessLabel4.Text = "bis"
        Me.UcCustomFormWindowlessLabel4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btCheckPartProv
        '
        Me.btCheckPartProv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCheckPartProv.BackColor = System.Drawing.SystemColors.Window
        Me.btCheckPartProv.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btCheckPartProv.Image = CType(resources.GetObject("btCheckPartProv.Image"), System.Drawing.Image)
        Me.btCheckPartProv.Location = New System.Drawing.Point(171, 22)
        Me.btCheckPartProv.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.btCheckPartProv.Name = "btCheckPartProv"
        Me.btCheckPartProv.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCheckPartProv.Size = New System.Drawing.Size(28, 28)
        Me.btCheckPartProv.TabIndex = 56
        Me.btCheckPartProv.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btCheckPartProv.UseVisualStyleBackColor = False
        '
        'UcCustomFormWindowlessLabel3
        '
        Me.UcCustomFormWindowlessLabel3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcCustomFormWindowlessLabel3.BackColor = System.Drawing.SystemColors.Window
        Me.UcCustomFormWindowlessLabel3.Location = New System.Drawing.Point(200, 24)
        Me.UcCustomFormWindowlessLabel3.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.UcCustomFormWindowlessLabel3.Name = "UcCustomFormWindowlessLabel3"
        Me.UcCustomFormWindowlessLabel3.Size = New System.Drawing.Size(89, 22)
        Me.UcCustomFormWindowlessLabel3.TabIndex = 60
        Me.UcCustomFormWindowlessLabel3.Text = "auswählen von"
        Me.UcCustomFormWindowlessLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btUnCheckAllProv
        '
        Me.btUnCheckAllProv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btUnCheckAllProv.BackColor = System.Drawing.SystemColors.Window
        Me.btUnCheckAllProv.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btUnCheckAllProv.Image = CType(resources.GetObject("btUnCheckAllProv.Image"), System.Drawing.Image)
        Me.btUnCheckAllProv.Location = New System.Drawing.Point(17, 50)
        Me.btUnCheckAllProv.Margin = New System.Windows.Forms.Padding(7, 3, 7, 3)
        Me.btUnCheckAllProv.Name = "btUnCheckAllProv"
        Me.btUnCheckAllProv.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btUnCheckAllProv.Size = New System.Drawing.Size(28, 28)
        Me.btUnCheckAllProv.TabIndex = 54
        Me.btUnCheckAllProv.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btUnCheckAllProv.UseVisualStyleBackColor = False
        '
        'lblUncheckAll
        '
        Me.lblUncheckAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUncheckAll.BackColor = System.Drawing.SystemColors.Window
        Me.lblUncheckAll.Location = New System.Drawing.Point(49, 54)
        Me.lblUncheckAll.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblUncheckAll.Name = "lblUncheckAll"
        Me.lblUncheckAll.Size = New System.Drawing.Size(109, 22)
        Me.lblUncheckAll.TabIndex = 59
        Me.lblUncheckAll.Text = "Alle abwählen"
        '
        'lblCheckAll
        '
        Me.lblCheckAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCheckAll.BackColor = System.Drawing.SystemColors.Window
        Me.lblCheckAll.Location = New System.Drawing.Point(49, 25)
        Me.lblCheckAll.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblCheckAll.Name = "lblCheckAll"
        Me.lblCheckAll.Size = New System.Drawing.Size(109, 22)
        Me.lblCheckAll.TabIndex = 58
        Me.lblCheckAll.Text = "Alle auswählen"
        '
        'GridProvData
        '
        Me.GridProvData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GridProvData.ColumnHeadersHeight = 24
        Me.GridProvData.ColumnHeaderTextStyle = False
        Me.GridProvData.Location = New System.Drawing.Point(12, 56)
        Me.GridProvData.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GridProvData.Name = "GridProvData"
        Me.GridProvData.Size = New System.Drawing.Size(1158, 136)
        Me.GridProvData.TabIndex = 49
        '
        'frmActions
        '
        Me.frmActions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmActions.Checked = True
        Me.frmActions.Controls.Add(Me.Label1)
        Me.frmActions.Controls.Add(Me.btnDeleteProvs)
        Me.frmActions.Controls.Add(Me.txtDueDate)
        Me.frmActions.Controls.Add(Me.Label7)
        Me.frmActions.Controls.Add(Me.btnBookProv)
        Me.frmActions.Location = New System.Drawing.Point(2, 64)
        Me.frmActions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmActions.Name = "frmActions"
        Me.frmActions.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmActions.Readonly = False
        Me.frmActions.ShowCheckbox = False
        Me.frmActions.Size = New System.Drawing.Size(1176, 60)
        Me.frmActions.TabIndex = 51
        Me.frmActions.TabStop = False
        Me.frmActions.Text = "Aktionen"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Window
        Me.Label1.Location = New System.Drawing.Point(684, 17)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(127, 34)
        Me.Label1.TabIndex = 65
        Me.Label1.Text = "Fälligkeit"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnDeleteProvs
        '
        Me.btnDeleteProvs.Caption = "Provisionen löschen"
        Me.btnDeleteProvs.ControlName = Nothing
        Me.btnDeleteProvs.Data = "Provisionen löschen"
        Me.btnDeleteProvs.id = Nothing
        Me.btnDeleteProvs.Location = New System.Drawing.Point(347, 20)
        Me.btnDeleteProvs.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnDeleteProvs.Name = "btnDeleteProvs"
        Me.btnDeleteProvs.Picture = Nothing
        Me.btnDeleteProvs.Size = New System.Drawing.Size(327, 34)
        Me.btnDeleteProvs.TabIndex = 6
        Me.btnDeleteProvs.Text = "Provisionen löschen"
        Me.btnDeleteProvs.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnDeleteProvs.UseCustomPainting = True
        Me.btnDeleteProvs.UseVisualStyleBackColor = True
        '
        'txtDueDate
        '
        Me.txtDueDate.ControlName = Nothing
        Me.txtDueDate.Data = Nothing
        Me.txtDueDate.DateValue = CType(Nothing, System.Nullable(Of Date))
        Me.txtDueDate.Location = New System.Drawing.Point(821, 24)
        Me.txtDueDate.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtDueDate.Name = "txtDueDate"
        Me.txtDueDate.Size = New System.Drawing.Size(111, 26)
        Me.txtDueDate.TabIndex = 5
        Me.txtDueDate.ValidatingType = GetType(Date)
        Me.txtDueDate.Value = Nothing
        Me.txtDueDate.WithTime = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(684, 27)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(0, 15)
        Me.Label7.TabIndex = 4
        '
        'btnBookProv
        '
        Me.btnBookProv.Caption = "Provisionen verbuchen"
        Me.btnBookProv.ControlName = Nothing
        Me.btnBookProv.Data = "Provisionen verbuchen"
        Me.btnBookProv.id = Nothing
        Me.btnBookProv.Location = New System.Drawing.Point(12, 20)
        Me.btnBookProv.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnBookProv.Name = "btnBookProv"
        Me.btnBookProv.Picture = Nothing
        Me.btnBookProv.Size = New System.Drawing.Size(327, 34)
        Me.btnBookProv.TabIndex = 0
        Me.btnBookProv.Text = "Provisionen verbuchen"
        Me.btnBookProv.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBookProv.UseCustomPainting = True
        Me.btnBookProv.UseVisualStyleBackColor = True
        '
        'frmProvData
        '
        Me.frmProvData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmProvData.BackColor = System.Drawing.SystemColors.Window
        Me.frmProvData.Caption = "Provisionen"
        Me.frmProvData.Checked = True
        Me.frmProvData.ControlName = Nothing
        Me.frmProvData.Controls.Add(Me.txtSearchProv)
        Me.frmProvData.Controls.Add(Me.GridProvData)
        Me.frmProvData.Data = True
        Me.frmProvData.Location = New System.Drawing.Point(2, 312)
        Me.frmProvData.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmProvData.Name = "frmProvData"
        Me.frmProvData.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.frmProvData.Readonly = False
        Me.frmProvData.RightsStateCreate = clRightsManagement.enRightsState.enAllow
        Me.frmProvData.ShowCheckbox = False
        Me.frmProvData.Size = New System.Drawing.Size(1176, 199)
        Me.frmProvData.TabIndex = 52
        Me.frmProvData.TabStop = False
        Me.frmProvData.Text = "Provisionen"
        '
        'txtSearchProv
        '
        Me.txtSearchProv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchProv.BackColor = System.Drawing.SystemColors.Window
        Me.txtSearchProv.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtSearchProv.ControlName = Nothing
        Me.txtSearchProv.Location = New System.Drawing.Point(933, 25)
        Me.txtSearchProv.Margin = New System.Windows.Forms.Padding(0)
        Me.txtSearchProv.MinimumSize = New System.Drawing.Size(40, 22)
        Me.txtSearchProv.Name = "txtSearchProv"
        Me.txtSearchProv.Padding = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.txtSearchProv.Size = New System.Drawing.Size(237, 26)
        Me.txtSearchProv.TabIndex = 50
        '
        'chkShowBookedProvisionValues
        '
        Me.chkShowBookedProvisionValues.AutoSize = True
        Me.chkShowBookedProvisionValues.Checked = True
        Me.chkShowBookedProvisionValues.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.chkShowBookedProvisionValues.Location = New System.Drawing.Point(12, 145)
        Me.chkShowBookedProvisionValues.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkShowBookedProvisionValues.Name = "chkShowBookedProvisionValues"
        Me.chkShowBookedProvisionValues.Size = New System.Drawing.Size(250, 19)
        Me.chkShowBookedProvisionValues.TabIndex = 72
        Me.chkShowBookedProvisionValues.Text = "bereits gebuchte Provisionswerte anzeigen"
        Me.chkShowBookedProvisionValues.UseVisualStyleBackColor = True
        '
        'frmProvBooking
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1185, 519)
        Me.Controls.Add(Me.frmProvData)
        Me.Controls.Add(Me.frmActions)
        Me.Controls.Add(Me.SplitContainerMain)
        Me.Controls.Add(Me.Picture1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "frmProvBooking"
        Me.Text = "frmProvBooking"
        CType(Me.Image1_0, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Picture1.ResumeLayout(False)
        Me.Picture1.PerformLayout()
        Me.SplitContainerMain.Panel1.ResumeLayout(False)
        Me.SplitContainerMain.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerMain.ResumeLayout(False)
        Me.UcCustomFormGroupBox1.ResumeLayout(False)
        Me.UcCustomFormGroupBox1.PerformLayout()
        Me.UcCustomFormGroupBox2.ResumeLayout(False)
        Me.UcCustomFormGroupBox2.PerformLayout()
        CType(Me.GridProvData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.frmActions.ResumeLayout(False)
        Me.frmActions.PerformLayout()
        Me.frmProvData.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents Image1_0 As ucMimevelPictureBox
    Public WithEvents Picture1 As Panel
    Public WithEvents tbSteps As ucCustomFormTextBox
    Friend WithEvents SplitContainerMain As SplitContainer
    Friend WithEvents UcCustomFormGroupBox1 As ucCustomFormGroupBox
    Friend WithEvents UcCustomFormGroupBox2 As ucCustomFormGroupBox
    Friend WithEvents btnPartialSkipBack As MimevelControlsButton
    Friend WithEvents btnPartialSkip As MimevelControlsButton
    Public WithEvents btCheckAllProv As MimevelControlsButton
    Public WithEvents txtPartialStop As ucCustomFormTextBox
    Public WithEvents txtPartialStart As ucCustomFormTextBox
    Friend WithEvents UcCustomFormWindowlessLabel4 As Label
    Public WithEvents btCheckPartProv As MimevelControlsButton
    Friend WithEvents UcCustomFormWindowlessLabel3 As Label
    Public WithEvents btUnCheckAllProv As MimevelControlsButton
    Friend WithEvents lblUncheckAll As Label
    Friend WithEvents lblCheckAll As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents GridProvData As ucDataGridView
    Friend WithEvents frmActions As ucGroupBox
    Friend WithEvents btnBookProv As ucCustomFormPictureButton
    Friend WithEvents btnDeleteProvs As ucCustomFormPictureButton
    Friend WithEvents txtDueDate As ucCustomFormDateField
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents DeadLine As ucDateNavigator
    Public WithEvents txtTransactionNumber As ucCustomFormTextBox
    Friend WithEvents frmProvData As ucCustomFormGroupBox
    Friend WithEvents txtSearchProv As ucTextBoxWithClearAndTimout
    Friend WithEvents sbAgent As ucSearchBox
    Friend WithEvents sbContract As ucSearchBox
    Friend WithEvents sbProduct As ucSearchBox
    Friend WithEvents mvbProvType As ucCustomFormMultiValueBox
    Friend WithEvents mvbDistributors As ucCustomFormMultiValueBox
    Friend WithEvents chkDeadLine As MimevelControlsCheckBox
    Public WithEvents btnReferesh As MimevelControlsButton
    Friend WithEvents Label1 As Label
    Friend WithEvents chkShowBookedProvisionValues As MimevelControlsCheckBox
End Class
