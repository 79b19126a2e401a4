<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAdditionalFunctions
    Inherits frmManagedForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lstFunctions = New ListView()
        colName = New ColumnHeader()
        colDescription = New ColumnHeader()
        btnRun = New Button()
        SuspendLayout()
        ' 
        ' lstFunctions
        ' 
        lstFunctions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lstFunctions.Columns.AddRange(New ColumnHeader() {colName, colDescription})
        lstFunctions.FullRowSelect = True
        lstFunctions.HideSelection = False
        lstFunctions.Location = New Point(12, 12)
        lstFunctions.MultiSelect = False
        lstFunctions.Name = "lstFunctions"
        lstFunctions.Size = New Size(460, 300)
        lstFunctions.TabIndex = 0
        lstFunctions.View = View.Details
        ' 
        ' colName
        ' 
        colName.Text = "Funktion"
        colName.Width = 180
        ' 
        ' colDescription
        ' 
        colDescription.Text = "Beschreibung"
        colDescription.Width = 260
        ' 
        ' btnRun
        ' 
        btnRun.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnRun.Location = New Point(372, 322)
        btnRun.Name = "btnRun"
        btnRun.Size = New Size(100, 23)
        btnRun.TabIndex = 1
        btnRun.Text = "Ausführen"
        ' 
        ' frmAdditionalFunctions
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(484, 357)
        Controls.Add(lstFunctions)
        Controls.Add(btnRun)
        Name = "frmAdditionalFunctions"
        ResumeLayout(False)

    End Sub

    Friend WithEvents lstFunctions As ListView
    Friend WithEvents colName As ColumnHeader
    Friend WithEvents colDescription As ColumnHeader
    Friend WithEvents btnRun As Button
End Class
