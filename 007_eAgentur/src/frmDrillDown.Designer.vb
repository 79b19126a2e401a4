<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDrillDown
    Inherits eAgentur.frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        DataGrid = New ucDataGridView()
        cbAllRecords = New ucCustomFormCheckBox()
        lblDisplayedRecords = New Label()
        CType(DataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' DataGrid
        ' 
        DataGrid.AllowUserToResizeRows = False
        DataGrid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DataGrid.AutoGenerateColumns = False
        DataGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGrid.Location = New Point(0, 0)
        DataGrid.Name = "DataGrid"
        DataGrid.Size = New Size(1015, 190)
        DataGrid.TabIndex = 0
        ' 
        ' cbAllRecords
        ' 
        cbAllRecords.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cbAllRecords.AutoSize = True
        cbAllRecords.Caption = "Alle Datensätze anzeigen"
        cbAllRecords.ControlName = Nothing
        cbAllRecords.Data = False
        cbAllRecords.Location = New Point(864, 196)
        cbAllRecords.Name = "cbAllRecords"
        cbAllRecords.Size = New Size(141, 17)
        cbAllRecords.TabIndex = 1
        cbAllRecords.Text = "Alle Datensätze anzeigen"
        cbAllRecords.UseVisualStyleBackColor = True
        cbAllRecords.Value = False
        ' 
        ' lblDisplayedRecords
        ' 
        lblDisplayedRecords.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblDisplayedRecords.AutoSize = True
        lblDisplayedRecords.Location = New Point(3, 198)
        lblDisplayedRecords.Name = "lblDisplayedRecords"
        lblDisplayedRecords.Size = New Size(193, 13)
        lblDisplayedRecords.TabIndex = 3
        lblDisplayedRecords.Text = "0 von 1 Datensätzen werden angezeigt"
        ' 
        ' frmDrillDown
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1017, 216)
        Controls.Add(DataGrid)
        Controls.Add(cbAllRecords)
        Controls.Add(lblDisplayedRecords)
        Name = "frmDrillDown"
        Icon = Drawing.Icon.FromHandle(mimevel.res.Icons.drilldown_32.GetHicon)
        CType(DataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents DataGrid As ucDataGridView
    Friend WithEvents lblDisplayedRecords As Windows.Forms.Label
    Friend WithEvents cbAllRecords As ucCustomFormCheckBox
End Class
