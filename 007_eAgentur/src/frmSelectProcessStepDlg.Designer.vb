<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectProcessStepDlg
    Inherits frmManagedForm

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
        GroupBox1 = New ucGroupBox()
        searchboxZustand = New ucSearchBox()
        btnOK = New MimevelControlsButton()
        btnCancel = New MimevelControlsButton()
        searchboxBearbeiter = New ucSearchBox()
        Label1 = New Label()
        Label2 = New Label()
        GroupBox1.SuspendLayout()
        SuspendLayout()
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(Label2)
        GroupBox1.Controls.Add(Label1)
        GroupBox1.Controls.Add(searchboxBearbeiter)
        GroupBox1.Controls.Add(searchboxZustand)
        GroupBox1.Location = New Point(12, 12)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(319, 73)
        GroupBox1.TabIndex = 0
        GroupBox1.TabStop = False
        GroupBox1.Text = "Bitte wählen Sie den neuen Zustand und Bearbeiter"
        ' 
        ' searchboxZustand
        ' 
        searchboxZustand.Alignment = StringAlignment.Near
        searchboxZustand.ControlName = Nothing
        searchboxZustand.Data = Nothing
        searchboxZustand.DataQuery = Nothing
        searchboxZustand.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        searchboxZustand.GroupByField = False
        searchboxZustand.Location = New Point(69, 20)
        searchboxZustand.MaxDropDownItems = 20
        searchboxZustand.Name = "searchboxZustand"
        searchboxZustand.SelectedKey = Nothing
        searchboxZustand.Size = New Size(244, 20)
        searchboxZustand.TabIndex = 0
        searchboxZustand.Tag = ""
        searchboxZustand.UnselectEnabled = False
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(13, 97)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 1
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(257, 97)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 1
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' searchboxBearbeiter
        ' 
        searchboxBearbeiter.Alignment = StringAlignment.Near
        searchboxBearbeiter.ControlName = Nothing
        searchboxBearbeiter.Data = Nothing
        searchboxBearbeiter.DataQuery = Nothing
        searchboxBearbeiter.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        searchboxBearbeiter.GroupByField = False
        searchboxBearbeiter.Location = New Point(69, 44)
        searchboxBearbeiter.MaxDropDownItems = 20
        searchboxBearbeiter.Name = "searchboxBearbeiter"
        searchboxBearbeiter.SelectedKey = Nothing
        searchboxBearbeiter.Size = New Size(244, 20)
        searchboxBearbeiter.TabIndex = 0
        searchboxBearbeiter.Tag = "list,98"
        searchboxBearbeiter.UnselectEnabled = False
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(7, 47)
        Label1.Name = "Label1"
        Label1.Size = New Size(58, 13)
        Label1.TabIndex = 1
        Label1.Text = "Bearbeiter:"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(7, 23)
        Label2.Name = "Label2"
        Label2.Size = New Size(49, 13)
        Label2.TabIndex = 1
        Label2.Text = "Zustand:"
        ' 
        ' frmSelectProcessStepDlg
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(344, 124)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(GroupBox1)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "frmSelectProcessStepDlg"
        StartPosition = FormStartPosition.CenterScreen
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents GroupBox1 As ucGroupBox
    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents searchboxZustand As ucSearchBox
    Friend WithEvents searchboxBearbeiter As ucSearchBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
End Class
