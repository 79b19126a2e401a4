<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCalculateSelectEditor
    Inherits eAgentur.frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ControlPanel = New Panel()
        btnTakeOver = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        SuspendLayout()
        ' 
        ' ControlPanel
        ' 
        ControlPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ControlPanel.Location = New Point(12, 9)
        ControlPanel.Margin = New Padding(0)
        ControlPanel.Name = "ControlPanel"
        ControlPanel.Size = New Size(295, 265)
        ControlPanel.TabIndex = 0
        ' 
        ' btnTakeOver
        ' 
        btnTakeOver.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnTakeOver.Location = New Point(143, 277)
        btnTakeOver.Name = "btnTakeOver"
        btnTakeOver.Size = New Size(83, 23)
        btnTakeOver.TabIndex = 1
        btnTakeOver.Text = "Übernehmen"
        btnTakeOver.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.Location = New Point(232, 277)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 2
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmCalculateSelectEditor
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(316, 312)
        Controls.Add(btnCancel)
        Controls.Add(btnTakeOver)
        Controls.Add(ControlPanel)
        Name = "frmCalculateSelectEditor"
        Text = "Formel Editor"
        ResumeLayout(False)
    End Sub

    Friend WithEvents ControlPanel As Panel
    Friend WithEvents btnTakeOver As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
End Class
