''' <summary>
''' A data pane that hosts two code editors, one for Java and one for C#, each docked into its own
''' tab when the form loads. Entering, saving and leaving the pane are passed on to both editors,
''' Java first. Changes from either editor are raised again as this pane's own change. The editors
''' are created in OnLoad, so these forwarding methods rely on the form having loaded first.
''' </summary>
Public Class frmCustomFormWebFormCodeEditor
    Inherits frmDataPaneForm

    ''' <summary>
    ''' a designer-capable ctor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True 'jede form muss das am ende haben.
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Each editor shares this pane's data explorer, and CodeType sets the language it edits.
        JavaCodeEditor = New frmCustomFormBasicEditor(mctrDataExplorer)
        JavaCodeEditor.Location = New Point(0, 0)
        JavaCodeEditor.Name = "JavaCodeEditor"
        JavaCodeEditor.CodeType = "Java"
        JavaCodeEditor.TabIndex = 0
        JavaCodeEditor.Dock = DockStyle.Fill
        JavaCodeEditor.LoadAsSubControl(TabJava, True)

        CSharpCodeEditor = New frmCustomFormBasicEditor(mctrDataExplorer)
        CSharpCodeEditor.Location = New Point(0, 0)
        CSharpCodeEditor.Name = "CSharpCodeEditor"
        CSharpCodeEditor.CodeType = "C#"
        CSharpCodeEditor.TabIndex = 0
        CSharpCodeEditor.Dock = DockStyle.Fill
        CSharpCodeEditor.LoadAsSubControl(TabCSharp, True)

        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Overrides Sub EnterPane()
        JavaCodeEditor.EnterPane()
        CSharpCodeEditor.EnterPane()
    End Sub

    ''' <summary>
    ''' If the Java save throws, the C# editor is never saved.
    ''' </summary>
    Public Overloads Sub Save()
        JavaCodeEditor.Save()
        CSharpCodeEditor.Save()
    End Sub

    Public Overrides Sub LeavePane()
        JavaCodeEditor.LeavePane()
        CSharpCodeEditor.LeavePane()
    End Sub

    ''' <summary>
    ''' The original sender is passed on, so listeners can tell which editor changed.
    ''' </summary>
    Private Sub JavaCodeEditor_EAChange(Sender As Object, e As clRowData.clFieldData) Handles JavaCodeEditor.EA_Changed
        RaiseChanged(Sender, e)
    End Sub

    Private Sub CSharpCodeEditor_EAChange(Sender As Object, e As clRowData.clFieldData) Handles CSharpCodeEditor.EA_Changed
        RaiseChanged(Sender, e)
    End Sub
End Class
