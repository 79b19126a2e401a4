<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomFormWebFormCodeEditor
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        tcCodeTags = New ucStylableTabControl()
        TabJava = New TabPage()
        TabCSharp = New TabPage()
        tcCodeTags.SuspendLayout()
        SuspendLayout()
        ' 
        ' tcCodeTags
        ' 
        tcCodeTags.Closable = False
        tcCodeTags.Controls.Add(TabJava)
        tcCodeTags.Controls.Add(TabCSharp)
        tcCodeTags.Dock = DockStyle.Fill
        tcCodeTags.Location = New Point(0, 0)
        tcCodeTags.Name = "tcCodeTags"
        tcCodeTags.SelectedIndex = 0
        tcCodeTags.Size = New Size(1067, 554)
        tcCodeTags.TabIndex = 0
        ' 
        ' TabJava
        ' 
        TabJava.Location = New Point(1, 25)
        TabJava.Name = "TabJava"
        TabJava.Size = New Size(1065, 528)
        TabJava.TabIndex = 0
        TabJava.Text = "Java"
        TabJava.UseVisualStyleBackColor = True
        ' 
        ' TabCSharp
        ' 
        TabCSharp.Location = New Point(1, 25)
        TabCSharp.Name = "TabCSharp"
        TabCSharp.Size = New Size(1065, 528)
        TabCSharp.TabIndex = 1
        TabCSharp.Text = "C#"
        TabCSharp.UseVisualStyleBackColor = True
        ' 
        ' frmCustomFormWebFormCodeEditor
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1067, 554)
        Controls.Add(tcCodeTags)
        Name = "frmCustomFormWebFormCodeEditor"
        Text = "WebForm Code-Editor"
        RightToLeft = RightToLeft.No
        tcCodeTags.ResumeLayout(False)
        ResumeLayout(False)

    End Sub

    Friend WithEvents tcCodeTags As ucStylableTabControl
    Friend WithEvents TabJava As TabPage
    Friend WithEvents TabCSharp As TabPage
    Friend WithEvents JavaCodeEditor As frmCustomFormBasicEditor
    Friend WithEvents CSharpCodeEditor As frmCustomFormBasicEditor
End Class
