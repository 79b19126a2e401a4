' An editor control built on the library's SyntaxEdit that drops some default key bindings,
' supplies its own context menu and sends search and replace through one shared dialog. Menu
' commands act on Selection and Source directly, except Paste Special, AI repair and AI review,
' which are raised as events for the host form to handle. The Code Info submenu is rebuilt from
' the parser's syntax tree with GetNodeList, and each entry moves the caret to its node through
' MoveToContext. DisplaySearchDialog and DisplayReplaceDialog call InitSearchDialog before the
' base class shows the dialog.
Imports Veldevik.Syntax
Imports eAgentur.Classes.Models

Imports Veldevik.Syntax.CodeCompletion
Imports Veldevik.Editor
Imports Veldevik.Editor.Dialogs

Public Class ucSyntaxEdit
    Inherits Veldevik.Editor.SyntaxEdit
    ''' <summary>
    ''' Shared, so every editor instance reuses one search dialog and its settings; InitSearchDialog
    ''' creates it on first use.
    ''' </summary>
    Private Shared moSearchDialog As Veldevik.Editor.Dialogs.SearchDialog = Nothing
    ''' <summary>
    ''' Starts from the base bindings and removes Ctrl+M, Ctrl+E, Ctrl+R and Ctrl+L, so these keys
    ''' no longer run their default commands in this editor.
    ''' </summary>
    Protected Overrides Function CreateKeyList() As IKeyList

        Dim oKeyList As IKeyList = MyBase.CreateKeyList()

        oKeyList.Remove(Keys.Control Or Keys.M, 0)
        oKeyList.Remove(Keys.Control Or Keys.E, 0)
        oKeyList.Remove(Keys.Control Or Keys.R, 0)
        oKeyList.Remove(Keys.Control Or Keys.L, -1)

        Return oKeyList

    End Function

#Region "ContextMenu"

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind each menu item's handler without AddHandler
    ''' calls.
    ''' </summary>
    Private WithEvents moMenu As System.Windows.Forms.ContextMenuStrip
    Private WithEvents oUndo As ToolStripMenuItem
    Private WithEvents oRedo As ToolStripMenuItem

    Private WithEvents oDelim As ToolStripSeparator

    Private WithEvents oCut As ToolStripMenuItem
    Private WithEvents oCopy As ToolStripMenuItem
    Private WithEvents oPaste As ToolStripMenuItem
    Private WithEvents oPasteSpecial As ToolStripMenuItem
    Private WithEvents oDelete As ToolStripMenuItem

    Private WithEvents oDelim2 As ToolStripSeparator

    Private WithEvents oSelectAll As ToolStripMenuItem

    Private WithEvents oDelim3 As ToolStripSeparator

    Private WithEvents oCodeInfo As ToolStripMenuItem
    Private WithEvents oSnippets As ToolStripMenuItem

    Private WithEvents oAIRepair As ToolStripMenuItem
    Private WithEvents oAIReview As ToolStripMenuItem

    ''' <summary>
    ''' The editor passes itself so the handler can read the text and write a result back, for
    ''' example through ReplaceSelectionBlock.
    ''' </summary>
    Public Event PasteSpecial(ByVal Editor As ucSyntaxEdit)
    Public Event RepairCode(ByVal Editor As ucSyntaxEdit)
    Public Event ReviewCode(ByVal Editor As ucSyntaxEdit)

    ''' <summary>
    ''' Runs just before the menu appears, so Undo, Redo, Cut, Copy and Paste match the current
    ''' history and selection; Paste Special, Delete and Select All keep their state.
    ''' </summary>
    Private Sub moMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles moMenu.Opening

        oUndo.Enabled = Source.CanUndo()
        oRedo.Enabled = Source.CanRedo()

        oCut.Enabled = Selection.CanCut()
        oPaste.Enabled = Selection.CanPaste()
        oCopy.Enabled = Selection.CanCopy()

    End Sub

    Private Sub oCopy_Click(sender As Object, e As EventArgs) Handles oCopy.Click

        Selection.Copy()

    End Sub

    Private Sub oPaste_Click(sender As Object, e As EventArgs) Handles oPaste.Click

        Selection.Paste()

    End Sub

    Private Sub oPasteSpecial_Click(sender As Object, e As EventArgs) Handles oPasteSpecial.Click

        RaiseEvent PasteSpecial(Me)

    End Sub

    Private Sub oCut_Click(sender As Object, e As EventArgs) Handles oCut.Click

        Selection.Cut()

    End Sub

    Private Sub oDelete_Click(sender As Object, e As EventArgs) Handles oDelete.Click

        Selection.Delete()

    End Sub

    Private Sub oUnDo_Click(sender As Object, e As EventArgs) Handles oUndo.Click

        Source.Undo(False)

    End Sub

    Private Sub oReDo_Click(sender As Object, e As EventArgs) Handles oRedo.Click

        Source.Redo()

    End Sub

    Private Sub oSelectAll_Click(sender As Object, e As EventArgs) Handles oSelectAll.Click

        Selection.SelectAll()

    End Sub

    Private Sub oCodeInfo_MouseEnter(sender As Object, e As EventArgs) Handles oCodeInfo.MouseEnter

        ' The submenu is rebuilt on every mouse enter, so the old entries are cleared first to
        ' keep them from piling up.
        oCodeInfo.DropDownItems.Clear()

        ' A syntax tree exists only when the lexer is also a parser; with any other lexer the
        ' submenu stays empty.
        If TypeOf Lexer Is Veldevik.Syntax.ISyntaxParser Then

            ' GetNodeList searches the whole tree, so nested types are included. If class A
            ' contains class B with method M, the menu shows both "A.M" and "B.M", because the
            ' inner search from A also descends into B.
            For Each oNode As Veldevik.Syntax.ISyntaxNode In GetNodeList(CType(Lexer, Veldevik.Syntax.ISyntaxParser).SyntaxTree.Root, {NetNodeType.ClassDeclaration, NetNodeType.StructDeclaration})
                ' Types without a name are skipped, so no entry begins with a bare dot.
                If Not String.IsNullOrEmpty(oNode.Name) Then
                    For Each oSubNode As Veldevik.Syntax.ISyntaxNode In GetNodeList(oNode, {NetNodeType.MethodDeclaration, NetNodeType.ConstructorDeclaration, NetNodeType.PropertyDeclaration, NetNodeType.VariableDeclaration, NetNodeType.IntegerType, NetNodeType.BooleanType})

                        Dim oItem As New ToolStripMenuItem(oNode.Name & "." & oSubNode.Name)
                        oCodeInfo.DropDownItems.Add(oItem)
                        oItem.Tag = oSubNode
                        AddHandler oItem.Click, AddressOf CodeNode_Click
                    Next oSubNode
                End If
            Next oNode
        End If

    End Sub

    Private Sub CodeNode_Click(sender As Object, e As EventArgs)
        ' Checks both the sender and its Tag before casting, so a click from any other source does
        ' nothing.
        If (TypeOf sender Is ToolStripMenuItem) AndAlso (TypeOf CType(sender, ToolStripMenuItem).Tag Is Veldevik.Syntax.ISyntaxNode) Then
            MoveToContext(CType(CType(sender, ToolStripMenuItem).Tag, Veldevik.Syntax.ISyntaxNode))
        End If
    End Sub

    ''' <summary>
    ''' Ersetzen eines Codeblocks durch einen neuen
    ''' </summary>
    Public Sub ReplaceSelectionBlock(ByVal newText As String)

        ' BeginUpdate and EndUpdate bracket the delete and the insert, so the editor processes the
        ' replacement as one edit.
        Source.BeginUpdate(TextSource.UpdateReason.Edit)

        Selection.Delete()

        Source.InsertBlock(newText, False)

        Source.EndUpdate()

    End Sub


    ''' <summary>
    ''' Prepares the shared dialog before the base class opens it. Because this method is not an
    ''' override, a call made through a SyntaxEdit reference runs the base version and skips
    ''' InitSearchDialog.
    ''' </summary>
    Public Sub DisplaySearchDialog()
        InitSearchDialog()
        MyBase.DisplaySearchDialog()
    End Sub

    ''' <summary>
    ''' Get the selected text as the text to search for
    ''' </summary>
    Public Overrides Function GetTextToSearchAtCursor() As String

        Return Selection.SelectedText

    End Function

    Public Sub DisplayReplaceDialog()
        InitSearchDialog()
        MyBase.DisplayReplaceDialog()
    End Sub

    Protected Sub InitSearchDialog()
        If (moSearchDialog Is Nothing) Then
            moSearchDialog = New Veldevik.Editor.Dialogs.SearchDialog()
            SearchDialog.SearchSettings.SearchOptions = SearchDialog.SearchSettings.SearchOptions Or TextSource.SearchOptions.PromptOnReplace
        End If
        ' The shared instance is assigned to this editor on every call. The search flags are added
        ' with Or, so calling this again keeps them set and never clears other options.
        SearchDialog = moSearchDialog
        SearchDialog.SearchSettings.SearchOptions = SearchDialog.SearchSettings.SearchOptions Or (TextSource.SearchOptions.FindSelectedText Or TextSource.SearchOptions.FindTextAtCursor)

    End Sub

    ''' <summary>
    ''' The Modifiers test is an exact match, so Ctrl+Shift+V falls through. Ctrl+V replaces the
    ''' selection with the clipboard text through ReplaceSelectionBlock instead of the default
    ''' paste, and Ctrl+W is swallowed.
    ''' </summary>
    Private Sub ucSyntaxEdit_KeyDown(sender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.V AndAlso e.Modifiers = Keys.Control Then
            e.SuppressKeyPress = True
            ReplaceSelectionBlock(System.Windows.Forms.Clipboard.GetText())
        End If

        If e.KeyCode = Keys.W AndAlso e.Modifiers = Keys.Control Then
            e.SuppressKeyPress = True
        End If

    End Sub

    ''' <summary>
    ''' Collects errors depth-first. A node's own errors come before those of its children, in child
    ''' order. A null root gives an empty list.
    ''' </summary>
    Private Function GetErrorList(root As Veldevik.Syntax.ISyntaxNode) As System.Collections.Generic.IList(Of Veldevik.Syntax.ISyntaxError)
        Dim list As New List(Of Veldevik.Syntax.ISyntaxError)

        If root IsNot Nothing Then

            If root.HasErrors Then
                For Each oError In root.Errors
                    list.Add(oError)
                Next oError
            End If

            If root.HasChildren Then
                For Each oChild In root.ChildList
                    list.AddRange(Me.GetErrorList(oChild))
                Next oChild
            End If

        End If

        Return list

    End Function

    ''' <summary>
    ''' Pre-order walk: a matching node is added before its descendants, and the search still
    ''' continues inside it. Exit For adds a node only once, even if its type appears twice in the
    ''' types array.
    ''' </summary>
    Private Function GetNodeList(root As Veldevik.Syntax.ISyntaxNode, types As Veldevik.Syntax.CodeCompletion.NetNodeType()) As System.Collections.Generic.IList(Of Veldevik.Syntax.ISyntaxNode)
        Dim list As New List(Of Veldevik.Syntax.ISyntaxNode)

        If root IsNot Nothing Then

            For Each typ In types
                If root.NodeType = typ Then
                    list.Add(root)
                    Exit For
                End If
            Next typ
            If root.HasChildren Then
                For Each oChild In root.ChildList
                    list.AddRange(Me.GetNodeList(oChild, types))
                Next oChild
            End If

        End If

        Return list

    End Function

    ''' <summary>
    ''' A null node is ignored. Focus returns keyboard input to the editor after a click on the
    ''' menu.
    ''' </summary>
    Private Sub MoveToContext(node As Veldevik.Syntax.ISyntaxNode)

        If node IsNot Nothing Then
            Me.Position = node.Position
            Me.Focus()
        End If

    End Sub

    Private Sub InitializeComponent()
        Me.SuspendLayout()

        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Inserts the snippet form's code into the text only when the form returns OK; Cancel leaves
    ''' the text unchanged.
    ''' </summary>
    Private Sub oSnippets_Click(sender As Object, e As EventArgs) Handles oSnippets.Click

        Dim oFrm As frmNewCodeSnippet = New frmNewCodeSnippet()

        Dim sTitle = "Template"

        If oFrm.ShowInputBox(sTitle) = System.Windows.Forms.DialogResult.OK Then
            InsertBlock(oFrm.GetCode(), False)
        End If

    End Sub

    ''' <summary>
    ''' Repair and review are left to the host's event handlers; the editor does not change any text
    ''' here.
    ''' </summary>
    Private Sub oAIRepair_Click(sender As Object, e As EventArgs) Handles oAIRepair.Click

        RaiseEvent RepairCode(Me)

    End Sub

    Private Sub oAIReview_Click(sender As Object, e As EventArgs) Handles oAIReview.Click

        RaiseEvent ReviewCode(Me)

    End Sub


    ''' <summary>
    ''' Ensures that the quick info is displayed on top of the text if it is available.
    ''' </summary>
    ''' <param name="provider"></param>
    ''' <param name="pt"></param>
    ''' <param name="startPoint"></param>
    ''' <param name="endPoint"></param>
    ''' <param name="displayPoint"></param>
    ''' <param name="keepActive"></param>
    ''' <param name="acceptOnTab"></param>
    ''' <param name="lexer"></param>
    ''' <param name="customPainter"></param>
    Protected Overrides Sub ShowCodeCompletionHint(provider As ICodeCompletionProvider,
        pt As System.Drawing.Point,
        startPoint As System.Drawing.Point,
        endPoint As System.Drawing.Point,
        displayPoint As System.Drawing.Point,
        keepActive As Boolean,
        acceptOnTab As Boolean,
        Optional lexer As Veldevik.Syntax.Lexer.ILexer = Nothing,
        Optional customPainter As ICustomPaint = Nothing)

        ' The first provider item decides where the hint is placed. A quick-info hint is lifted by
        ' its own height plus 1.2 line heights, and any other hint by 2.2 line heights. With a
        ' font height of 16 and a hint height of 40, a Y of 300 becomes 300 - 40 - 19 = 241 for
        ' quick info, or 300 - 35 = 265 otherwise.
        If TypeOf provider(0) Is QuickInfoItem Then

            ' Set the data source
            CodeCompletionHint.Provider = provider

            ' Change location of call-tip depending on if it is a QuickInfo
            pt.Y = pt.Y - CodeCompletionHint.Size.Height - CInt(Painter.FontHeight * 1.2)
        Else
            pt.Y = pt.Y - CInt(Painter.FontHeight * 2.2)
        End If

        MyBase.ShowCodeCompletionHint(provider,
             pt,
             startPoint,
             endPoint,
             displayPoint,
             keepActive,
             acceptOnTab,
             lexer,
             customPainter)

    End Sub


#End Region
End Class
