Option Explicit On
Option Strict On

Partial Class ucListView
    Inherits eAgentur.ucManagedControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        Me.FlyGrid.Images = Nothing
        Me.FlyGrid.Dispose()
        Me.FlyGrid = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Public WithEvents FlyGrid As ucFlyGrid

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.FlyGrid = New eAgentur.ucFlyGrid()
        CType(Me.FlyGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FlyGrid
        '
        Me.FlyGrid.AllowUserToAddRows = False
        Me.FlyGrid.AllowUserToDeleteRows = False
        Me.FlyGrid.AllowUserToResizeRows = False
        Me.FlyGrid.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.FlyGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.FlyGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlyGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FlyGrid.ImageList = Nothing
        Me.FlyGrid.Images = Nothing
        Me.FlyGrid.Location = New System.Drawing.Point(0, 0)
        Me.FlyGrid.MultiSelect = False
        Me.FlyGrid.Name = "FlyGrid"
        Me.FlyGrid.RowHeadersVisible = False
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(1, 0, 1, 0)
        Me.FlyGrid.RowsDefaultCellStyle = DataGridViewCellStyle1
        Me.FlyGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FlyGrid.Size = New System.Drawing.Size(281, 432)
        Me.FlyGrid.TabIndex = 0
        Me.FlyGrid.UseMimevelComparer = True
        '
        'ucListView
        '
        Me.Controls.Add(Me.FlyGrid)
        Me.Name = "ucListView"
        Me.Size = New System.Drawing.Size(281, 432)
        CType(Me.FlyGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
