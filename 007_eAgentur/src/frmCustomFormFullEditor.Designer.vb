<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFormFullEditor
    Inherits frmDataPaneForm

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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        ctrCodeMax = New ucCodeMax()
        SuspendLayout()
        ' 
        ' ctrCodeMax
        ' 
        ctrCodeMax.Dock = DockStyle.Fill
        ctrCodeMax.Location = New Point(0, 0)
        ctrCodeMax.Name = "ctrCodeMax"
        ctrCodeMax.Size = New Size(1067, 554)
        ctrCodeMax.TabIndex = 0
        ' 
        ' frmCustomFormFullEditor
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1067, 554)
        Controls.Add(ctrCodeMax)
        Name = "frmCustomFormFullEditor"
        Text = "Editor"
        ResumeLayout(False)

    End Sub

    Friend WithEvents ctrCodeMax As ucCodeMax
End Class
