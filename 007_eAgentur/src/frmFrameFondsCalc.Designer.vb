<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFrameFondsCalc
    Inherits frmDataExplorerForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Public WithEvents ctrDataExplorer As ucDataExplorer
    Public WithEvents asMain As System.Windows.Forms.Panel

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        asMain = New Panel()
        ctrDataExplorer = New ucDataExplorer()
        asMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' asMain
        ' 
        asMain.AutoSize = True
        asMain.BackColor = SystemColors.Window
        asMain.Controls.Add(ctrDataExplorer)
        asMain.Location = New Point(0, 26)
        asMain.Name = "asMain"
        asMain.Size = New Size(992, 656)
        asMain.TabIndex = 2
        ' 
        ' ctrDataExplorer
        ' 
        ctrDataExplorer.ActiveTab = Nothing
        ctrDataExplorer.Dirty = False
        ctrDataExplorer.Location = New Point(1, 1)
        ctrDataExplorer.Name = "ctrDataExplorer"
        ctrDataExplorer.Size = New Size(984, 648)
        ctrDataExplorer.SplitterPos = 403
        ctrDataExplorer.TabIndex = 4
        ' 
        ' frmFrameFondsCalc
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(992, 699)
        Cursor = Cursors.Default
        HelpButton = True
        Location = New Point(4, 30)
        Name = "frmFrameFondsCalc"
        RightToLeft = System.Windows.Forms.RightToLeft.No
        asMain.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
