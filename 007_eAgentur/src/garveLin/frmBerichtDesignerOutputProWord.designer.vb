Imports eAgentur
Namespace Global.garveLin
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBerichtDesignerOutputProWord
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
    Public WithEvents lvwFields_ColumnHeader As System.Windows.Forms.ColumnHeader
    Public WithEvents lvwFields As System.Windows.Forms.ListView
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Public ToolTip As System.Windows.Forms.ToolTip

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBerichtDesignerOutputProWord))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lvwFields = New System.Windows.Forms.ListView()
        Me.lvwFields_ColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.scMain = New System.Windows.Forms.SplitContainer()
        Me.frmFields = New eAgentur.ucCustomFormGroupBox()
        Me.btnAddCheck = New eAgentur.ucCustomFormPictureButton()
        Me.btnAddTable = New eAgentur.ucCustomFormPictureButton()
        Me.btnAddLoop = New eAgentur.ucCustomFormPictureButton()
        Me.btnAddCode = New eAgentur.ucCustomFormPictureButton()
        Me.lblSubTable = New eAgentur.ucCustomFormLabel()
        Me.lblSearch = New eAgentur.ucCustomFormLabel()
        Me.cboSubTable = New eAgentur.ucCustomFormComboBox()
        Me.lblFormat = New eAgentur.ucCustomFormLabel()
        Me.cboFormat = New eAgentur.ucCustomFormComboBox()
        Me.txtSearch = New eAgentur.ucTextBoxWithClearAndTimout()
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scMain.Panel1.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.frmFields.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvwFields
        '
        Me.lvwFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvwFields.BackColor = System.Drawing.SystemColors.Window
        Me.lvwFields.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.lvwFields_ColumnHeader, Me.ColumnHeader})
        Me.lvwFields.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvwFields.FullRowSelect = True
        Me.lvwFields.Location = New System.Drawing.Point(3, 145)
        Me.lvwFields.Margin = New System.Windows.Forms.Padding(12, 3, 12, 3)
        Me.lvwFields.MultiSelect = False
        Me.lvwFields.Name = "lvwFields"
        Me.lvwFields.Size = New System.Drawing.Size(344, 349)
        Me.lvwFields.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwFields.TabIndex = 2
        Me.lvwFields.UseCompatibleStateImageBehavior = False
        Me.lvwFields.View = System.Windows.Forms.View.Details
        '
        'lvwFields_ColumnHeader
        '
        Me.lvwFields_ColumnHeader.Text = "Feld-Name"
        Me.lvwFields_ColumnHeader.Width = 172
        '
        'ColumnHeader
        '
        Me.ColumnHeader.Text = "interner Feldname"
        Me.ColumnHeader.Width = 150
        '
        'scMain
        '
        Me.scMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.scMain.Location = New System.Drawing.Point(0, 0)
        Me.scMain.Margin = New System.Windows.Forms.Padding(6, 3, 6, 3)
        Me.scMain.Name = "scMain"
        '
        'scMain.Panel1
        '
        Me.scMain.Panel1.Controls.Add(Me.frmFields)
        Me.scMain.Size = New System.Drawing.Size(900, 500)
        Me.scMain.SplitterDistance = 350
        Me.scMain.SplitterWidth = 3
        Me.scMain.TabIndex = 3
        '
        'frmFields
        '
        Me.frmFields.BackColor = System.Drawing.SystemColors.Window
        Me.frmFields.Caption = "Platzhalter"
        Me.frmFields.Checked = True
        Me.frmFields.ControlName = Nothing
        Me.frmFields.Controls.Add(Me.btnAddCheck)
        Me.frmFields.Controls.Add(Me.btnAddTable)
        Me.frmFields.Controls.Add(Me.btnAddLoop)
        Me.frmFields.Controls.Add(Me.btnAddCode)
        Me.frmFields.Controls.Add(Me.lblSubTable)
        Me.frmFields.Controls.Add(Me.lvwFields)
        Me.frmFields.Controls.Add(Me.lblSearch)
        Me.frmFields.Controls.Add(Me.cboSubTable)
        Me.frmFields.Controls.Add(Me.lblFormat)
        Me.frmFields.Controls.Add(Me.cboFormat)
        Me.frmFields.Controls.Add(Me.txtSearch)
        Me.frmFields.Data = True
        Me.frmFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.frmFields.Location = New System.Drawing.Point(0, 0)
        Me.frmFields.Name = "frmFields"
        Me.frmFields.Readonly = False
        Me.frmFields.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.frmFields.ShowCheckbox = False
        Me.frmFields.Size = New System.Drawing.Size(350, 500)
        Me.frmFields.TabIndex = 9
        Me.frmFields.TabStop = False
        Me.frmFields.Text = "Platzhalter"
        '
        'btnAddCheck
        '
        Me.btnAddCheck.Caption = "Bedingung"
        Me.btnAddCheck.ControlName = Nothing
        Me.btnAddCheck.Data = "Bedingung"
        Me.btnAddCheck.id = Nothing
        Me.btnAddCheck.Location = New System.Drawing.Point(92, 22)
        Me.btnAddCheck.Name = "btnAddCheck"
        Me.btnAddCheck.Picture = Nothing
        Me.btnAddCheck.Size = New System.Drawing.Size(80, 25)
        Me.btnAddCheck.TabIndex = 12
        Me.btnAddCheck.Text = "Bedingung"
        Me.btnAddCheck.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.btnAddCheck.ToolTipText = "Eine neue Bedingung hinzufügen "
        Me.btnAddCheck.UseCustomPainting = True
        Me.btnAddCheck.UseVisualStyleBackColor = True
        '
        'btnAddTable
        '
        Me.btnAddTable.Caption = "Tabelle"
        Me.btnAddTable.ControlName = Nothing
        Me.btnAddTable.Data = "Tabelle"
        Me.btnAddTable.id = Nothing
        Me.btnAddTable.Location = New System.Drawing.Point(264, 22)
        Me.btnAddTable.Name = "btnAddTable"
        Me.btnAddTable.Picture = Nothing
        Me.btnAddTable.Size = New System.Drawing.Size(80, 25)
        Me.btnAddTable.TabIndex = 11
        Me.btnAddTable.Text = "Tabelle"
        Me.btnAddTable.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.btnAddTable.ToolTipText = "Eine neue Tabelle hinzufügen "
        Me.btnAddTable.UseCustomPainting = True
        Me.btnAddTable.UseVisualStyleBackColor = True
        '
        'btnAddLoop
        '
        Me.btnAddLoop.Caption = "Schleife"
        Me.btnAddLoop.ControlName = Nothing
        Me.btnAddLoop.Data = "Schleife"
        Me.btnAddLoop.id = Nothing
        Me.btnAddLoop.Location = New System.Drawing.Point(178, 22)
        Me.btnAddLoop.Name = "btnAddLoop"
        Me.btnAddLoop.Picture = Nothing
        Me.btnAddLoop.Size = New System.Drawing.Size(80, 25)
        Me.btnAddLoop.TabIndex = 10
        Me.btnAddLoop.Text = "Schleife"
        Me.btnAddLoop.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.btnAddLoop.ToolTipText = "Eine neue Schleife hinzufügen "
        Me.btnAddLoop.UseCustomPainting = True
        Me.btnAddLoop.UseVisualStyleBackColor = True
        '
        'btnAddCode
        '
        Me.btnAddCode.Caption = "Code"
        Me.btnAddCode.ControlName = Nothing
        Me.btnAddCode.Data = "Code"
        Me.btnAddCode.id = Nothing
        Me.btnAddCode.Location = New System.Drawing.Point(6, 22)
        Me.btnAddCode.Name = "btnAddCode"
        Me.btnAddCode.Picture = Nothing
        Me.btnAddCode.Size = New System.Drawing.Size(80, 25)
        Me.btnAddCode.TabIndex = 9
        Me.btnAddCode.Text = "Code"
        Me.btnAddCode.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.btnAddCode.ToolTipText = "Ein neues Code-Element hinzufügen"
        Me.btnAddCode.UseCustomPainting = True
        Me.btnAddCode.UseVisualStyleBackColor = True
        '
        'lblSubTable
        '
        Me.lblSubTable.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSubTable.BackColor = System.Drawing.SystemColors.Window
        Me.lblSubTable.Caption = "Untertabelle"
        Me.lblSubTable.ControlName = Nothing
        Me.lblSubTable.Data = "Untertabelle"
        Me.lblSubTable.Location = New System.Drawing.Point(6, 84)
        Me.lblSubTable.Margin = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.lblSubTable.Name = "lblSubTable"
        Me.lblSubTable.Size = New System.Drawing.Size(100, 25)
        Me.lblSubTable.TabIndex = 6
        Me.lblSubTable.Text = "Untertabelle"
        '
        'lblSearch
        '
        Me.lblSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSearch.BackColor = System.Drawing.SystemColors.Window
        Me.lblSearch.Caption = "Suche"
        Me.lblSearch.ControlName = Nothing
        Me.lblSearch.Data = "Suche"
        Me.lblSearch.Location = New System.Drawing.Point(6, 114)
        Me.lblSearch.Margin = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(100, 25)
        Me.lblSearch.TabIndex = 8
        Me.lblSearch.Text = "Suche"
        '
        'cboSubTable
        '
        Me.cboSubTable.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSubTable.CategoryControlName = Nothing
        Me.cboSubTable.CategoryFilterFieldID = Nothing
        Me.cboSubTable.EditEntriesDelegate = Nothing
        Me.cboSubTable.ItemHeight = 19
        Me.cboSubTable.Location = New System.Drawing.Point(126, 84)
        Me.cboSubTable.Margin = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.cboSubTable.MaxDropDownItems = 30
        Me.cboSubTable.Name = "cboSubTable"
        Me.cboSubTable.ShowAllColumnsInTextbox = False
        Me.cboSubTable.Size = New System.Drawing.Size(221, 25)
        Me.cboSubTable.TabIndex = 3
        Me.cboSubTable.UnselectEnabled = True
        Me.cboSubTable.ValidatorErrorMessage = Nothing
        Me.cboSubTable.ValidatorRegEx = Nothing
        Me.cboSubTable.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'lblFormat
        '
        Me.lblFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFormat.BackColor = System.Drawing.SystemColors.Window
        Me.lblFormat.Caption = "Format"
        Me.lblFormat.ControlName = Nothing
        Me.lblFormat.Data = "Format"
        Me.lblFormat.Location = New System.Drawing.Point(6, 53)
        Me.lblFormat.Margin = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.lblFormat.Name = "lblFormat"
        Me.lblFormat.Size = New System.Drawing.Size(100, 25)
        Me.lblFormat.TabIndex = 7
        Me.lblFormat.Text = "Format"
        '
        'cboFormat
        '
        Me.cboFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFormat.CategoryControlName = Nothing
        Me.cboFormat.CategoryFilterFieldID = Nothing
        Me.cboFormat.EditEntriesDelegate = Nothing
        Me.cboFormat.ItemHeight = 19
        Me.cboFormat.Location = New System.Drawing.Point(126, 53)
        Me.cboFormat.Margin = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.cboFormat.MaxDropDownItems = 30
        Me.cboFormat.Name = "cboFormat"
        Me.cboFormat.ShowAllColumnsInTextbox = False
        Me.cboFormat.Size = New System.Drawing.Size(221, 25)
        Me.cboFormat.TabIndex = 4
        Me.cboFormat.UnselectEnabled = True
        Me.cboFormat.ValidatorErrorMessage = Nothing
        Me.cboFormat.ValidatorRegEx = Nothing
        Me.cboFormat.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.BackColor = System.Drawing.SystemColors.Window
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearch.ControlName = Nothing
        Me.txtSearch.Location = New System.Drawing.Point(126, 113)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.txtSearch.MinimumSize = New System.Drawing.Size(40, 22)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Padding = New System.Windows.Forms.Padding(0, 0, 16, 0)
        Me.txtSearch.Size = New System.Drawing.Size(221, 28)
        Me.txtSearch.TabIndex = 5
        '
        'frmBerichtDesignerOutputProWord
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 500)
        Me.Controls.Add(Me.scMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Location = New System.Drawing.Point(4, 30)
        Me.Margin = New System.Windows.Forms.Padding(6, 3, 6, 3)
        Me.Name = "frmBerichtDesignerOutputProWord"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.scMain.Panel1.ResumeLayout(False)
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scMain.ResumeLayout(False)
        Me.frmFields.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents scMain As System.Windows.Forms.SplitContainer
    Friend WithEvents ctlWord As ucWinWord
    Public WithEvents ColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents cboSubTable As ucCustomFormComboBox
    Friend WithEvents lblFormat As ucCustomFormLabel
    Friend WithEvents lblSubTable As ucCustomFormLabel
    Friend WithEvents txtSearch As ucTextBoxWithClearAndTimout
    Friend WithEvents cboFormat As ucCustomFormComboBox
    Friend WithEvents lblSearch As ucCustomFormLabel
    Friend WithEvents frmFields As ucCustomFormGroupBox
    Friend WithEvents btnAddCode As ucCustomFormPictureButton
    Friend WithEvents btnAddTable As ucCustomFormPictureButton
    Friend WithEvents btnAddLoop As ucCustomFormPictureButton
    Friend WithEvents btnAddCheck As ucCustomFormPictureButton
End Class
End Namespace
