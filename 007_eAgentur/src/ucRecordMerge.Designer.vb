<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucRecordMerge
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        pnlTop = New FlowLayoutPanel()
        optLocal = New RadioButton()
        btnShowLeft = New MimevelControlsButton()
        optServer = New RadioButton()
        btnShowRight = New MimevelControlsButton()
        optMerge = New RadioButton()
        gridFields = New DataGridView()
        colField = New DataGridViewTextBoxColumn()
        colLocal = New DataGridViewTextBoxColumn()
        colServer = New DataGridViewTextBoxColumn()
        colResult = New DataGridViewTextBoxColumn()
        pnlTop.SuspendLayout()
        CType(gridFields, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlTop
        ' 
        pnlTop.AutoSize = True
        pnlTop.Controls.Add(optLocal)
        pnlTop.Controls.Add(btnShowLeft)
        pnlTop.Controls.Add(optServer)
        pnlTop.Controls.Add(btnShowRight)
        pnlTop.Controls.Add(optMerge)
        pnlTop.Dock = DockStyle.Top
        pnlTop.Name = "pnlTop"
        pnlTop.TabIndex = 0
        ' 
        ' optLocal
        ' 
        optLocal.AutoSize = True
        optLocal.Checked = True
        optLocal.Name = "optLocal"
        optLocal.TabIndex = 0
        optLocal.TabStop = True
        optLocal.Text = "Links"
        ' 
        ' btnShowLeft
        ' 
        btnShowLeft.Name = "btnShowLeft"
        btnShowLeft.Size = New Size(60, 23)
        btnShowLeft.TabIndex = 1
        btnShowLeft.Text = "Zeigen"
        btnShowLeft.UseVisualStyleBackColor = True
        ' 
        ' optServer
        ' 
        optServer.AutoSize = True
        optServer.Name = "optServer"
        optServer.TabIndex = 2
        optServer.Text = "Rechts"
        ' 
        ' btnShowRight
        ' 
        btnShowRight.Name = "btnShowRight"
        btnShowRight.Size = New Size(60, 23)
        btnShowRight.TabIndex = 3
        btnShowRight.Text = "Zeigen"
        btnShowRight.UseVisualStyleBackColor = True
        ' 
        ' optMerge
        ' 
        optMerge.AutoSize = True
        optMerge.Name = "optMerge"
        optMerge.TabIndex = 4
        optMerge.Text = "Zusammenführen"
        ' 
        ' gridFields
        ' 
        gridFields.AllowUserToAddRows = False
        gridFields.AllowUserToDeleteRows = False
        gridFields.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridFields.Columns.AddRange(New DataGridViewColumn() {colField, colLocal, colServer, colResult})
        gridFields.Dock = DockStyle.Fill
        gridFields.Name = "gridFields"
        gridFields.RowHeadersVisible = False
        gridFields.TabIndex = 1
        ' 
        ' colField
        ' 
        colField.HeaderText = "Feld"
        colField.Name = "colField"
        colField.ReadOnly = True
        ' 
        ' colLocal
        ' 
        colLocal.HeaderText = "Links"
        colLocal.Name = "colLocal"
        colLocal.ReadOnly = True
        ' 
        ' colServer
        ' 
        colServer.HeaderText = "Rechts"
        colServer.Name = "colServer"
        colServer.ReadOnly = True
        ' 
        ' colResult
        ' 
        colResult.HeaderText = "Ergebnis"
        colResult.Name = "colResult"
        colResult.ReadOnly = True
        ' 
        ' ucRecordMerge
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(gridFields)
        Controls.Add(pnlTop)
        Name = "ucRecordMerge"
        Size = New Size(600, 400)
        pnlTop.ResumeLayout(False)
        pnlTop.PerformLayout()
        CType(gridFields, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents pnlTop As FlowLayoutPanel
    Friend WithEvents optLocal As RadioButton
    Friend WithEvents btnShowLeft As MimevelControlsButton
    Friend WithEvents optServer As RadioButton
    Friend WithEvents btnShowRight As MimevelControlsButton
    Friend WithEvents optMerge As RadioButton
    Friend WithEvents gridFields As DataGridView
    Friend WithEvents colField As DataGridViewTextBoxColumn
    Friend WithEvents colLocal As DataGridViewTextBoxColumn
    Friend WithEvents colServer As DataGridViewTextBoxColumn
    Friend WithEvents colResult As DataGridViewTextBoxColumn
End Class
