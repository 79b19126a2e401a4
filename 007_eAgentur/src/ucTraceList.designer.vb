<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucTraceList
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Erforderlich für den Windows Form-Designer
    Private components As System.ComponentModel.Container

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.txtFilter = New ucCustomFormTextBox()
        Me.chkTrace = New ucCustomFormCheckBox()
        Me.btnClear = New MimevelControlsButton()
        Me.lblSuche = New System.Windows.Forms.Label()
        Me.txtSearchbox = New ucTextBoxWithClearAndTimout()
        Me.ctrCodeEditor = New eAgentur.ucCodeMax()
        Me.btnRunQuery = New MimevelControlsButton()
        Me.lvwList = New eAgentur.ucDataGridView()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Panel1.SuspendLayout()
        CType(Me.lvwList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.lblFilter)
        Me.Panel1.Controls.Add(Me.txtFilter)
        Me.Panel1.Controls.Add(Me.chkTrace)
        Me.Panel1.Controls.Add(Me.btnClear)
        Me.Panel1.Controls.Add(Me.lblSuche)
        Me.Panel1.Controls.Add(Me.txtSearchbox)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(812, 24)
        Me.Panel1.TabIndex = 0
        '
        'lblFilter
        '
        Me.lblFilter.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblFilter.Location = New System.Drawing.Point(226, 0)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(62, 24)
        Me.lblFilter.TabIndex = 11
        Me.lblFilter.Text = "Zeilenfilter"
        Me.lblFilter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtFilter
        '
        Me.txtFilter.Alignment = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtFilter.BackColor = System.Drawing.SystemColors.Window
        Me.txtFilter.ControlName = Nothing
        Me.txtFilter.Data = ""
        Me.txtFilter.Dock = System.Windows.Forms.DockStyle.Right
        Me.txtFilter.Format = ""
        Me.txtFilter.IconColor = System.Drawing.SystemColors.Window
        Me.txtFilter.Location = New System.Drawing.Point(288, 0)
        Me.txtFilter.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(100, 20)
        Me.txtFilter.TabIndex = 12
        '
        'chkTrace
        '
        Me.chkTrace.Caption = "Trace ein/aus"
        Me.chkTrace.Checked = True
        Me.chkTrace.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTrace.ControlName = Nothing
        Me.chkTrace.Data = True
        Me.chkTrace.Dock = System.Windows.Forms.DockStyle.Right
        Me.chkTrace.Location = New System.Drawing.Point(388, 0)
        Me.chkTrace.Name = "chkTrace"
        Me.chkTrace.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.chkTrace.Size = New System.Drawing.Size(124, 24)
        Me.chkTrace.TabIndex = 9
        Me.chkTrace.Text = "Trace ein/aus"
        Me.chkTrace.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkTrace.Value = True
        '
        'btnClear
        '
        Me.btnClear.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnClear.Location = New System.Drawing.Point(512, 0)
        Me.btnClear.MaximumSize = New System.Drawing.Size(124, 20)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(124, 20)
        Me.btnClear.TabIndex = 3
        Me.btnClear.Text = "Liste löschen"
        '
        'lblSuche
        '
        Me.lblSuche.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSuche.Location = New System.Drawing.Point(636, 0)
        Me.lblSuche.Name = "lblSuche"
        Me.lblSuche.Size = New System.Drawing.Size(38, 24)
        Me.lblSuche.TabIndex = 10
        Me.lblSuche.Text = "Suche"
        Me.lblSuche.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSearchbox
        '
        Me.txtSearchbox.BackColor = System.Drawing.SystemColors.Window
        Me.txtSearchbox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtSearchbox.ControlName = Nothing
        Me.txtSearchbox.Data = ""
        Me.txtSearchbox.Dock = System.Windows.Forms.DockStyle.Right
        Me.txtSearchbox.Location = New System.Drawing.Point(674, 0)
        Me.txtSearchbox.Margin = New System.Windows.Forms.Padding(0)
        Me.txtSearchbox.MinimumSize = New System.Drawing.Size(4, 20)
        Me.txtSearchbox.Name = "txtSearchbox"
        Me.txtSearchbox.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.txtSearchbox.Size = New System.Drawing.Size(138, 24)
        Me.txtSearchbox.TabIndex = 0
        '
        'ctrCodeEditor
        '
        Me.ctrCodeEditor.BackColor = System.Drawing.SystemColors.Window
        Me.ctrCodeEditor.ControlName = Nothing
        Me.ctrCodeEditor.Data = ""
        Me.ctrCodeEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctrCodeEditor.Language = Nothing
        Me.ctrCodeEditor.Location = New System.Drawing.Point(0, 0)
        Me.ctrCodeEditor.Modified = False
        Me.ctrCodeEditor.Name = "ctrCodeEditor"
        Me.ctrCodeEditor.ReadOnly = False
        Me.ctrCodeEditor.Size = New System.Drawing.Size(790, 201)
        Me.ctrCodeEditor.TabIndex = 5
        '
        'btnRunQuery
        '
        Me.btnRunQuery.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnRunQuery.Location = New System.Drawing.Point(790, 0)
        Me.btnRunQuery.Name = "btnRunQuery"
        Me.btnRunQuery.Size = New System.Drawing.Size(22, 201)
        Me.btnRunQuery.TabIndex = 4
        Me.btnRunQuery.Text = ">"
        '
        'lvwList
        '
        Me.lvwList.BackgroundColor = System.Drawing.SystemColors.Window
        Me.lvwList.CheckedRows = 0
        Me.lvwList.ColumnHeadersHeight = 20
        Me.lvwList.ColumnHeaderTextStyle = False
        Me.lvwList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwList.GridColor = System.Drawing.SystemColors.Window
        Me.lvwList.Location = New System.Drawing.Point(0, 0)
        Me.lvwList.Name = "lvwList"
        Me.lvwList.Size = New System.Drawing.Size(812, 205)
        Me.lvwList.TabIndex = 10
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lvwList)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.ctrCodeEditor)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnRunQuery)
        Me.SplitContainer1.Size = New System.Drawing.Size(812, 410)
        Me.SplitContainer1.SplitterDistance = 205
        Me.SplitContainer1.TabIndex = 11
        '
        'ucTraceList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel1)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.Name = "ucTraceList"
        Me.Size = New System.Drawing.Size(812, 434)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.lvwList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents Panel1 As System.Windows.Forms.Panel
    Public WithEvents btnClear As MimevelControlsButton
    Public WithEvents chkTrace As ucCustomFormCheckBox
    Public WithEvents txtSearchbox As ucTextBoxWithClearAndTimout
    Public WithEvents btnRunQuery As MimevelControlsButton
    Public WithEvents UcCodeMax1 As eAgentur.ucCodeMax
    Public WithEvents lvwList As eAgentur.ucDataGridView
    Public WithEvents ctrCodeEditor As eAgentur.ucCodeMax
    Friend WithEvents lblSuche As Label
    Friend WithEvents lblFilter As Label
    Friend WithEvents txtFilter As ucCustomFormTextBox
    Friend WithEvents SplitContainer1 As SplitContainer
End Class
