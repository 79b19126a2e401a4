<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucCustomFormHtmlEditBox
    Inherits ucManagedControl


    'Hinweis: Folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich. Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(495, 292)
        Me.WebBrowser1.TabIndex = 0
        '
        'ucCustomFormHtmlEditBox
        '
        Me.Controls.Add(Me.WebBrowser1)
        Me.Name = "ucCustomFormHtmlEditBox"
        Me.Size = New System.Drawing.Size(495, 292)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser

End Class
