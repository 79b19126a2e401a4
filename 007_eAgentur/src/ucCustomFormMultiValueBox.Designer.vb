Partial Class ucCustomFormMultiValueBox
    Inherits ucMultiValueBox

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucCustomFormMultiValueBox))
        SuspendLayout()
        '
        'ucCustomFormMultiValueBox
        '
        Name = "ucCustomFormMultiValueBox"
        Size = New Size(205, 26)
        ResumeLayout(False)

    End Sub

End Class
