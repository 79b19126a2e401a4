<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPlanEingabe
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
        Me.pnlTop = New System.Windows.Forms.FlowLayoutPanel()
        Me.Navigator = New eAgentur.ucDateNavigator()
        Me.lblAnsicht = New System.Windows.Forms.Label()
        Me.AnsichtsIntervall = New System.Windows.Forms.ComboBox()
        Me.lblPeriods = New System.Windows.Forms.Label()
        Me.txtPeriods = New System.Windows.Forms.NumericUpDown()
        Me.lblReason1 = New System.Windows.Forms.Label()
        Me.cboReason1 = New eAgentur.ucSftCombo()
        Me.lblReason2 = New System.Windows.Forms.Label()
        Me.cboReason2 = New eAgentur.ucSftCombo()
        Me.chkShowLimit = New System.Windows.Forms.CheckBox()
        Me.DataGrid = New eAgentur.ucDataGridView()
        Me.pnlTop.SuspendLayout()
        CType(Me.txtPeriods, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.Navigator)
        Me.pnlTop.Controls.Add(Me.lblAnsicht)
        Me.pnlTop.Controls.Add(Me.AnsichtsIntervall)
        Me.pnlTop.Controls.Add(Me.lblPeriods)
        Me.pnlTop.Controls.Add(Me.txtPeriods)
        Me.pnlTop.Controls.Add(Me.lblReason1)
        Me.pnlTop.Controls.Add(Me.cboReason1)
        Me.pnlTop.Controls.Add(Me.lblReason2)
        Me.pnlTop.Controls.Add(Me.cboReason2)
        Me.pnlTop.Controls.Add(Me.chkShowLimit)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(782, 30)
        Me.pnlTop.TabIndex = 0
        '
        'Navigator
        '
        Me.Navigator.Name = "Navigator"
        Me.Navigator.Size = New System.Drawing.Size(160, 22)
        Me.Navigator.TabIndex = 0
        '
        'lblAnsicht
        '
        Me.lblAnsicht.AutoSize = True
        Me.lblAnsicht.Margin = New System.Windows.Forms.Padding(3, 6, 0, 0)
        Me.lblAnsicht.Name = "lblAnsicht"
        Me.lblAnsicht.TabIndex = 1
        Me.lblAnsicht.Text = "Ansicht"
        '
        'AnsichtsIntervall
        '
        Me.AnsichtsIntervall.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AnsichtsIntervall.Name = "AnsichtsIntervall"
        Me.AnsichtsIntervall.Size = New System.Drawing.Size(100, 21)
        Me.AnsichtsIntervall.TabIndex = 2
        '
        'lblPeriods
        '
        Me.lblPeriods.AutoSize = True
        Me.lblPeriods.Margin = New System.Windows.Forms.Padding(3, 6, 0, 0)
        Me.lblPeriods.Name = "lblPeriods"
        Me.lblPeriods.TabIndex = 3
        Me.lblPeriods.Text = "Perioden"
        '
        'txtPeriods
        '
        Me.txtPeriods.Maximum = New Decimal(New Integer() {240, 0, 0, 0})
        Me.txtPeriods.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtPeriods.Name = "txtPeriods"
        Me.txtPeriods.Size = New System.Drawing.Size(50, 20)
        Me.txtPeriods.TabIndex = 4
        Me.txtPeriods.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'lblReason1
        '
        Me.lblReason1.AutoSize = True
        Me.lblReason1.Margin = New System.Windows.Forms.Padding(3, 6, 0, 0)
        Me.lblReason1.Name = "lblReason1"
        Me.lblReason1.TabIndex = 5
        Me.lblReason1.Text = "Anlass"
        '
        'cboReason1
        '
        Me.cboReason1.Name = "cboReason1"
        Me.cboReason1.Size = New System.Drawing.Size(100, 21)
        Me.cboReason1.TabIndex = 6
        '
        'lblReason2
        '
        Me.lblReason2.AutoSize = True
        Me.lblReason2.Margin = New System.Windows.Forms.Padding(3, 6, 0, 0)
        Me.lblReason2.Name = "lblReason2"
        Me.lblReason2.TabIndex = 7
        Me.lblReason2.Text = "Vergleich"
        '
        'cboReason2
        '
        Me.cboReason2.Name = "cboReason2"
        Me.cboReason2.Size = New System.Drawing.Size(100, 21)
        Me.cboReason2.TabIndex = 8
        '
        'chkShowLimit
        '
        Me.chkShowLimit.AutoSize = True
        Me.chkShowLimit.Checked = True
        Me.chkShowLimit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowLimit.Name = "chkShowLimit"
        Me.chkShowLimit.TabIndex = 9
        Me.chkShowLimit.Text = "Limits anzeigen"
        '
        'DataGrid
        '
        Me.DataGrid.AllowUserToAddRows = False
        Me.DataGrid.AllowUserToDeleteRows = False
        Me.DataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGrid.Location = New System.Drawing.Point(0, 30)
        Me.DataGrid.Name = "DataGrid"
        Me.DataGrid.Size = New System.Drawing.Size(782, 427)
        Me.DataGrid.TabIndex = 1
        '
        'frmPlanEingabe
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(782, 457)
        Me.Controls.Add(Me.DataGrid)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "frmPlanEingabe"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        CType(Me.txtPeriods, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTop As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Navigator As eAgentur.ucDateNavigator
    Friend WithEvents lblAnsicht As System.Windows.Forms.Label
    Friend WithEvents AnsichtsIntervall As System.Windows.Forms.ComboBox
    Friend WithEvents lblPeriods As System.Windows.Forms.Label
    Friend WithEvents txtPeriods As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblReason1 As System.Windows.Forms.Label
    Friend WithEvents cboReason1 As eAgentur.ucSftCombo
    Friend WithEvents lblReason2 As System.Windows.Forms.Label
    Friend WithEvents cboReason2 As eAgentur.ucSftCombo
    Friend WithEvents chkShowLimit As System.Windows.Forms.CheckBox
    Friend WithEvents DataGrid As eAgentur.ucDataGridView
End Class
