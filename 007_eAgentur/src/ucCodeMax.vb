''' <summary>
''' The code editor of the program's forms (scripts, SQL, XML, HTML): a ucSyntaxEdit on the editor
''' core, usable as a custom form control whose Data is its text.
''' </summary>
Public Class ucCodeMax
    Inherits UserControl
    Implements ICustomFormControl

    ''' <summary>Reserved words of VB.NET; a control name equal to one must be bracketed in code.</summary>
    Public Shared ReadOnly glstVBNetKeywords As String() = {"AddHandler", "AddressOf", "Alias", "And", "AndAlso", "As", "Boolean", "ByRef", "Byte", "ByVal", "Call", "Case", "Catch", "CBool", "CByte", "CChar", "CDate", "CDbl", "CDec", "Char", "CInt", "Class", "CLng", "CObj", "Const", "Continue", "CSByte", "CShort", "CSng", "CStr", "CType", "CUInt", "CULng", "CUShort", "Date", "Decimal", "Declare", "Default", "Delegate", "Dim", "DirectCast", "Do", "Double", "Each", "Else", "ElseIf", "End", "EndIf", "Enum", "Erase", "Error", "Event", "Exit", "False", "Finally", "For", "Friend", "Function", "Get", "GetType", "GetXMLNamespace", "Global", "GoSub", "GoTo", "Handles", "If", "Implements", "Imports", "In", "Inherits", "Integer", "Interface", "Is", "IsNot", "Let", "Lib", "Like", "Long", "Loop", "Me", "Mod", "Module", "MustInherit", "MustOverride", "MyBase", "MyClass", "NameOf", "Namespace", "Narrowing", "New", "Next", "Not", "Nothing", "NotInheritable", "NotOverridable", "Object", "Of", "On", "Operator", "Option", "Optional", "Or", "OrElse", "Overloads", "Overridable", "Overrides", "ParamArray", "Partial", "Private", "Property", "Protected", "Public", "RaiseEvent", "ReadOnly", "ReDim", "REM", "RemoveHandler", "Resume", "Return", "SByte", "Select", "Set", "Shadows", "Shared", "Short", "Single", "Static", "Step", "Stop", "String", "Structure", "Sub", "SyncLock", "Then", "Throw", "To", "True", "Try", "TryCast", "TypeOf", "UInteger", "ULong", "UShort", "Using", "Variant", "Wend", "When", "While", "Widening", "With", "WithEvents", "WriteOnly", "Xor"}

    ''' <summary>Raised when the text changes.</summary>
    Public Event Change(Sender As Object, e As EventArgs)
    ''' <summary>A key pressed in the editor (query analyser shortcuts); Handled stops the editor's own action.</summary>
    Public Shadows Event KeyPress(sender As Object, e As KeyEventArgs)

    ''' <summary>
    ''' The single child control. Text, selection, lexer, read-only flag and focus all forward to
    ''' it, so Text and Data always reflect the editor's current buffer.
    ''' </summary>
    Public WithEvents ctrCodeEditor As New ucSyntaxEdit With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Holds this control's custom-form name and properties. ControlName reads and writes its Name,
    ''' so a form finds this editor by that name.
    ''' </summary>
    Private ReadOnly moExtension As New clCustomFormControlExtension(Me)
    ''' <summary>
    ''' Kept exactly as assigned, so the getter returns the caller's spelling and case. The lexer
    ''' choice and Check each interpret it on their own.
    ''' </summary>
    Private mstrLanguage As String

    ''' <summary>Status line of the editor's last run (query analyser).</summary>
    Public Property LastMessage As String
    Public Property ShowSyntaxErrors As Boolean

    ''' <summary>
    ''' Adding the editor is the only setup. No lexer is set until Language is assigned, so a new
    ''' control edits plain text.
    ''' </summary>
    Public Sub New()
        Controls.Add(ctrCodeEditor)
    End Sub

    Public ReadOnly Property CodeMax As ucSyntaxEdit
        Get
            Return ctrCodeEditor
        End Get
    End Property

    ''' <summary>
    ''' The same source object whose ReadOnly flag the ReadOnly property below reads and writes.
    ''' </summary>
    Public ReadOnly Property TextSource As Veldevik.Editor.TextSource.ITextSource
        Get
            Return ctrCodeEditor.Source
        End Get
    End Property

    ''' <summary>
    ''' Overrides the control's own Text so that reading and writing always go to the editor buffer.
    ''' Data, the line helpers, DoReplace and AppendText all go through this property.
    ''' </summary>
    Public Overrides Property Text As String
        Get
            Return ctrCodeEditor.Text
        End Get
        Set(value As String)
            ctrCodeEditor.Text = value
        End Set
    End Property

    Public Property Modified As Boolean
        Get
            Return ctrCodeEditor.Modified
        End Get
        Set(value As Boolean)
            ctrCodeEditor.Modified = value
        End Set
    End Property

    ''' <summary>
    ''' Bracketed because ReadOnly is a VB keyword. It sets the flag on the editor's text source,
    ''' not on the control.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return ctrCodeEditor.Source.ReadOnly
        End Get
        Set(value As Boolean)
            ctrCodeEditor.Source.ReadOnly = value
        End Set
    End Property

    Public Sub ReplaceSelectionBlock(strText As String)
        ctrCodeEditor.ReplaceSelectionBlock(strText)
    End Sub

    ''' <summary>SQL and XML/HTML get their parser; any other language is edited as plain text.</summary>
    Public Property Language As String
        Get
            Return mstrLanguage
        End Get
        Set(value As String)
            mstrLanguage = value
            ' The value is upper-cased with the invariant culture, so "sql", "Sql" and "SQL" all
            ' pick the SQL parser.
            Select Case MakeText(value).ToUpperInvariant()
                Case "SQL"
                    ctrCodeEditor.Lexer = New Veldevik.Syntax.Parsers.Advanced.MSSQLParser()
                Case "XML", "HTML"
                    ctrCodeEditor.Lexer = New Veldevik.Syntax.XmlParser()
                Case Else
                    ' Any other value, including VB.NET or C# script code, leaves the editor with
                    ' no lexer at all.
                    ctrCodeEditor.Lexer = Nothing
            End Select
        End Set
    End Property

    Private Sub ctrCodeEditor_SourceStateChanged(sender As Object, e As Veldevik.Editor.TextSource.NotifyEventArgs) Handles ctrCodeEditor.SourceStateChanged
        ' State is a set of flags. Only the modified-text bit raises Change, once per
        ' notification, even when other bits are set with it.
        If (e.State And Veldevik.Editor.TextSource.NotifyState.ModifiedText) <> 0 Then RaiseEvent Change(Me, EventArgs.Empty)
    End Sub

    Private Sub ctrCodeEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles ctrCodeEditor.KeyDown
        ' The editor's own KeyEventArgs object is passed on, so what a handler sets on it reaches
        ' the editor's key handling.
        RaiseEvent KeyPress(Me, e)
    End Sub

#Region "ICustomFormControl"
    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            ' Always the editor text as a String, whatever type was assigned.
            Return Text
        End Get
        Set(value As Object)
            ' MakeText turns any assigned value into text before it becomes the editor content.
            Text = MakeText(value)
        End Set
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            ' The type name under which the custom-form code knows this control.
            Return "CodeMax"
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return moExtension.Name
        End Get
        Set(value As String)
            moExtension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        ctrCodeEditor.Focus()
    End Sub
#End Region

#Region "Lines"
    Private Function GetLines() As List(Of String)
        ' CRLF is folded to LF first, so each line break splits exactly once. For example "a" CRLF
        ' "b" LF gives "a", "b" and an empty last entry.
        Return Text.Replace(vbCrLf, vbLf).Split(ChrW(10)).ToList()
    End Function

    Private Sub SetLines(colLines As List(Of String))
        ' Lines are joined back with CRLF, so a text that used bare LF comes back with CRLF after
        ' any line edit.
        Text = String.Join(vbCrLf, colLines)
    End Sub

    ''' <summary>Index of the first line that holds strPattern or matches it as a Like pattern; -1 if none.</summary>
    Public Function FindLine(strPattern As String) As Integer
        Dim colLines = GetLines()
        For i As Integer = 0 To colLines.Count - 1
            ' Two tests: plain substring on the raw line, or a VB Like match on the trimmed line.
            ' Pattern "Sub *" matches "    Sub Main()" through Like, and "Main" matches through
            ' Contains.
            If colLines(i).Contains(strPattern) OrElse colLines(i).Trim() Like strPattern Then Return i
        Next
        Return -1
    End Function

    Public Function GetLine(nLine As Integer) As String
        Dim colLines = GetLines()
        ' An index outside the lines gives Nothing instead of throwing.
        Return If(nLine >= 0 AndAlso nLine < colLines.Count, colLines(nLine), Nothing)
    End Function

    Public Sub InsertLine(nLine As Integer, strText As String)
        Dim colLines = GetLines()
        ' The index is clamped into 0..Count. With three lines, -5 inserts at the top and 99
        ' appends as the fourth line.
        colLines.Insert(Math.Min(Math.Max(nLine, 0), colLines.Count), strText)
        SetLines(colLines)
    End Sub

    ''' <summary>Replaces the whole text.</summary>
    Public Sub DoReplace(strText As String)
        Text = strText
    End Sub

    ''' <summary>Replaces line nLine, or appends it after the last line.</summary>
    Public Sub DoReplace(nLine As Integer, strText As String)
        Dim colLines = GetLines()
        ' Only the upper end is checked. With three lines, nLine 10 appends a fourth line instead
        ' of replacing one.
        If nLine < colLines.Count Then colLines(nLine) = strText Else colLines.Add(strText)
        SetLines(colLines)
    End Sub

    Public Sub AppendText(strText As String)
        ' Appended as is; no line break is added before strText.
        Text &= strText
    End Sub

    Public Function GetSelectedText() As String
        Return ctrCodeEditor.Selection.SelectedText
    End Function

    Public Sub SelectAll()
        ctrCodeEditor.Selection.SelectAll()
    End Sub

    ''' <summary>Puts the caret on line nLine (0-based) at column nStart (0 with -1) and shows it.</summary>
    Public Sub SelectLine(nLine As Integer, nStart As Integer, nLength As Integer)
        ' The editor position takes the column as X and the line as Y. Negative values for either
        ' become 0.
        ctrCodeEditor.Position = New Point(Math.Max(nStart, 0), Math.Max(nLine, 0))
        ctrCodeEditor.MakeVisible(ctrCodeEditor.Position, True)
    End Sub
#End Region

    ''' <summary>Compiles the text as a script of its language; the compile errors, or Nothing.</summary>
    Public Function Check(oDataBlock As clDataBlock) As mdScriptEngine.clScriptException
        ' Any language text containing "C#", ignoring case, compiles as C#. Every other value,
        ' including SQL or an empty language, compiles as VB.NET.
        Dim nLanguage As mdScriptEngine.enLanguage = If(MakeText(mstrLanguage).ContainsCI("C#"), mdScriptEngine.enLanguage.CSharp, mdScriptEngine.enLanguage.VBNet)
        Try
            ' Setting the source compiles it. The CodeType string is derived from the same choice
            ' as nLanguage, so the two always agree.
            mdScriptEngine.clScript.GetScript(nLanguage, "ucCodeMax.Check").SetSource(oDataBlock, New clCodeItems.clCode() With {.Name = "Check", .Code = Text, .Filled = True, .CodeType = If(nLanguage = mdScriptEngine.enLanguage.CSharp, "C#", "VB.NET")})
            Return Nothing
        Catch ex As mdScriptEngine.clScriptException
            ' Only script exceptions come back as the result; any other exception reaches the
            ' caller.
            Return ex
        End Try
    End Function

End Class
