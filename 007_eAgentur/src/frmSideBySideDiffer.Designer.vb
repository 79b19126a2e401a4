<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSideBySideDiffer
    Inherits frmManagedForm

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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Differ = New ucSideBySideDiffViewer()
        SuspendLayout()
        ' 
        ' Differ
        ' 
        Differ.AccessibleName = "SideBySideDiffViewer Control"
        Differ.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        Differ.LeftText = Nothing
        Differ.Location = New Point(3, 3)
        Differ.Margin = New Padding(6)
        Differ.Name = "Differ"
        Differ.RightText = Nothing
        Differ.Size = New Size(1165, 496)
        Differ.TabIndex = 0
        ' 
        ' frmSideBySideDiffer
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1171, 514)
        Controls.Add(Differ)
        Name = "frmSideBySideDiffer"
        ResumeLayout(False)
    End Sub

    Friend WithEvents Differ As ucSideBySideDiffViewer
End Class
