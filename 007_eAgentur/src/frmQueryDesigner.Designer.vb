<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmQueryDesigner
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        Me.FieldTree.ImageList = Nothing
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmQueryDesigner))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel3 = New eAgentur.ucTabManagerPanel()
        Me.Panel2 = New eAgentur.ucTabManagerPanel()
        Me.FieldTree = New System.Windows.Forms.TreeView()
        Me.Panel1 = New eAgentur.ucTabManagerPanel()
        Me.ucQueryDesigner = New eAgentur.ucQueryDesigner()
        Me.ucWizard = New eAgentur.ucTabManager()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.ucWizard.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Window
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label2.Location = New System.Drawing.Point(8, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(105, 17)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Empfängernummer:"
        '
        'Panel3
        '
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(949, 588)
        Me.Panel3.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.FieldTree)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(949, 588)
        Me.Panel2.Style = eAgentur.ucTabManager.enTabStyle.enNormal
        '
        'FieldTree
        '
        Me.FieldTree.CheckBoxes = True
        Me.FieldTree.Location = New System.Drawing.Point(12, 13)
        Me.FieldTree.Name = "FieldTree"
        Me.FieldTree.Size = New System.Drawing.Size(712, 545)
        Me.FieldTree.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ucQueryDesigner)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(949, 588)
        Me.Panel1.Style = eAgentur.ucTabManager.enTabStyle.enFirst
        '
        'ucQueryDesigner
        '
        Me.ucQueryDesigner.AutoSize = True
        Me.ucQueryDesigner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucQueryDesigner.Location = New System.Drawing.Point(3, 3)
        Me.ucQueryDesigner.Name = "ucQueryDesigner"
        Me.ucQueryDesigner.Size = New System.Drawing.Size(943, 582)
        Me.ucQueryDesigner.TabIndex = 1
        '
        'ucWizard
        '
        Me.ucWizard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucWizard.Location = New System.Drawing.Point(0, 0)
        Me.ucWizard.Name = "ucWizard"
        Me.ucWizard.Size = New System.Drawing.Size(949, 588)
        Me.ucWizard.TabIndex = 0
        '
        'frmQueryDesigner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(949, 588)
        Me.Controls.Add(Me.ucWizard)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(965, 626)
        Me.Name = "frmQueryDesigner"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ucWizard.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents Frame1 As eAgentur.ucGroupBox
    Public WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel3 As eAgentur.ucTabManagerPanel
    Public WithEvents Panel2 As eAgentur.ucTabManagerPanel
    Friend WithEvents FieldTree As System.Windows.Forms.TreeView
    Public WithEvents Panel1 As eAgentur.ucTabManagerPanel
    Public WithEvents ucQueryDesigner As eAgentur.ucQueryDesigner
    Public WithEvents ucWizard As eAgentur.ucTabManager
    Friend WithEvents ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
