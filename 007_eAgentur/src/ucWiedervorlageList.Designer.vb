<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucWiedervorlageList
    Inherits ucManagedControl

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
        pnlFilter = New FlowLayoutPanel()
        optDone_0 = New WVFilterOption()
        optDone_1 = New WVFilterOption()
        optDone_2 = New WVFilterOption()
        optDone_3 = New WVFilterOption()
        chkOnlyCurrent = New CheckBox()
        chkShowAllUsers = New CheckBox()
        gridWVs = New DataGridView()
        pnlFilter.SuspendLayout()
        CType(gridWVs, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlFilter
        ' 
        pnlFilter.AutoSize = True
        pnlFilter.Controls.Add(optDone_0)
        pnlFilter.Controls.Add(optDone_1)
        pnlFilter.Controls.Add(optDone_2)
        pnlFilter.Controls.Add(optDone_3)
        pnlFilter.Controls.Add(chkOnlyCurrent)
        pnlFilter.Controls.Add(chkShowAllUsers)
        pnlFilter.Dock = DockStyle.Top
        pnlFilter.Name = "pnlFilter"
        pnlFilter.TabIndex = 0
        ' 
        ' optDone_0
        ' 
        optDone_0.AutoSize = True
        optDone_0.Checked = True
        optDone_0.Name = "optDone_0"
        optDone_0.TabIndex = 0
        optDone_0.TabStop = True
        optDone_0.Text = "Fällig"
        ' 
        ' optDone_1
        ' 
        optDone_1.AutoSize = True
        optDone_1.Name = "optDone_1"
        optDone_1.TabIndex = 1
        optDone_1.Text = "Offen"
        ' 
        ' optDone_2
        ' 
        optDone_2.AutoSize = True
        optDone_2.Name = "optDone_2"
        optDone_2.TabIndex = 2
        optDone_2.Text = "Erledigt"
        ' 
        ' optDone_3
        ' 
        optDone_3.AutoSize = True
        optDone_3.Name = "optDone_3"
        optDone_3.TabIndex = 3
        optDone_3.Text = "Alle"
        ' 
        ' chkOnlyCurrent
        ' 
        chkOnlyCurrent.AutoSize = True
        chkOnlyCurrent.Name = "chkOnlyCurrent"
        chkOnlyCurrent.TabIndex = 4
        chkOnlyCurrent.Text = "Nur aktueller Datensatz"
        ' 
        ' chkShowAllUsers
        ' 
        chkShowAllUsers.AutoSize = True
        chkShowAllUsers.Name = "chkShowAllUsers"
        chkShowAllUsers.TabIndex = 5
        chkShowAllUsers.Text = "Alle Benutzer"
        ' 
        ' gridWVs
        ' 
        gridWVs.AllowUserToAddRows = False
        gridWVs.AllowUserToDeleteRows = False
        gridWVs.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridWVs.Dock = DockStyle.Fill
        gridWVs.Name = "gridWVs"
        gridWVs.ReadOnly = True
        gridWVs.RowHeadersVisible = False
        gridWVs.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridWVs.TabIndex = 1
        ' 
        ' ucWiedervorlageList
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(gridWVs)
        Controls.Add(pnlFilter)
        Name = "ucWiedervorlageList"
        Size = New Size(300, 500)
        pnlFilter.ResumeLayout(False)
        pnlFilter.PerformLayout()
        CType(gridWVs, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents pnlFilter As FlowLayoutPanel
    Friend WithEvents optDone_0 As WVFilterOption
    Friend WithEvents optDone_1 As WVFilterOption
    Friend WithEvents optDone_2 As WVFilterOption
    Friend WithEvents optDone_3 As WVFilterOption
    Friend WithEvents chkOnlyCurrent As CheckBox
    Friend WithEvents chkShowAllUsers As CheckBox
    Friend WithEvents gridWVs As DataGridView
End Class
