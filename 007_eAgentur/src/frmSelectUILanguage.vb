''' <summary>Lets the user choose the language of the program's texts among those in the database.</summary>
Public Class frmSelectUILanguage
    Inherits Form

    Friend WithEvents lstLanguages As ListBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    ''' <summary>
    ''' The languages are copied into the list. The first one is preselected, so OK without another
    ''' choice returns it, while an empty list leaves nothing selected.
    ''' </summary>
    Public Sub New(lstAvailableLanguages As List(Of String))
        InitializeComponent()
        Text = _T("Sprache wählen", Nothing)
        lstLanguages.Items.AddRange(lstAvailableLanguages.ToArray())
        If lstLanguages.Items.Count > 0 Then lstLanguages.SelectedIndex = 0
    End Sub

    ''' <summary>The chosen language, e.g. "de-DE".</summary>
    Public ReadOnly Property Result As String
        Get
            Return MakeText(lstLanguages.SelectedItem)
        End Get
    End Property

    Private Sub lstLanguages_DoubleClick(sender As Object, e As EventArgs) Handles lstLanguages.DoubleClick
        ' A double click sets the result to OK, which ends a modal dialog the same way as btnOK.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub InitializeComponent()
        Me.lstLanguages = New ListBox()
        Me.btnOK = New Button()
        Me.btnCancel = New Button()
        Me.SuspendLayout()
        '
        'lstLanguages
        '
        Me.lstLanguages.Location = New Point(12, 12)
        Me.lstLanguages.Name = "lstLanguages"
        Me.lstLanguages.Size = New Size(240, 150)
        Me.lstLanguages.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = DialogResult.OK
        Me.btnOK.Location = New Point(96, 170)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New Size(75, 25)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.btnCancel.Location = New Point(177, 170)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(75, 25)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmSelectUILanguage
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(264, 207)
        Me.Controls.Add(Me.lstLanguages)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectUILanguage"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub
End Class
