' Extends the base MSSQL parser so that a script body can be a sequence of DECLARE statements,
' SELECT, UPDATE or parenthesised queries, directives and EXEC/EXECUTE calls, each optionally
' followed by a semicolon. ParseUnitBody dispatches on the current token. ParseDeclare builds a
' declaration node and keeps it on SyntaxTree while its parts are parsed. ParseArgumentList wraps
' a parenthesised expression list in a node of kind 71.
Imports Veldevik.Syntax
Imports Veldevik.Syntax.Parsers.Advanced
Friend Class clVeldevikMsSqlParserEx
    Inherits Veldevik.Syntax.Parsers.Advanced.MSSQLParser

    Protected Overrides Function ParseUnitBody() As Boolean
        ' The result is the outcome of the last statement parser that ran; a successful directive
        ' leaves the previous value unchanged.
        Dim b As Boolean = True
        While Not Eof
            Select Case CType(Token, MsSqlLexerToken)
                Case MsSqlLexerToken.tkDeclare
                    b = ParseDeclare()
                Case MsSqlLexerToken.tkSelect, MsSqlLexerToken.tkUpdate, MsSqlLexerToken.tkLParen
                    b = ParseSelectQuery()
                Case MsSqlLexerToken.tkDirective
                    If Not ParseDirective() Then b = False
                Case MsSqlLexerToken.tkExec, MsSqlLexerToken.tkExecute
                    b = ParseExecProc()
                Case Else
                    b = False
                    ' An unexpected token is reported and skipped, so the loop always advances
                    ' past it.
                    SyntaxError()
                    MoveNext()
            End Select

            If Token = MsSqlLexerToken.tkSemi Then MoveNext()
        End While
        Return b
    End Function

    Private Function ParseDeclare() As Boolean
        Dim b As Boolean = True
        Dim node As ISyntaxNode = New SyntaxNode(TokenPosition, TokenString.ToUpper, 1000)
        AddNode(node)
        ' While the node is pushed, nodes created during the declaration attach under it; the
        ' Finally pops it even on an exception, keeping the stack balanced.
        SyntaxTree.Push(node)
        Try
            MoveNext()
            Dim oInitVal As ISyntaxNode = Nothing
            Dim posName = TokenPosition
            Dim strVarName As String = Nothing
            If ParseIdentifier(strVarName) Then
                node = CreateExpressionNode(TokenPosition, TokenString, 91, node)
                node.Name = strVarName
                Dim DBType As String = Nothing
                ' The type's parse result is not checked; only the initialiser can make the result
                ' false.
                ParseType(DBType)

                If Token = MsSqlLexerToken.tkEqual Then
                    NextValidToken()
                    oInitVal = Nothing
                    If Not ParsePrimaryExpression(oInitVal) Then b = False
                End If
            End If
        Finally
            SyntaxTree.Pop()
        End Try
        ' When an identifier was parsed, node now refers to the variable's expression node, so
        ' that node's range is the one closed at the previous token.
        node.Range.EndPoint = prevPosition
        Return b
    End Function

    Protected Overrides Function ParseArgumentList(ByRef node As ISyntaxNode) As Boolean
        node = New SyntaxNode(TokenPosition, TokenString, 71)
        Dim b As Boolean
        Dim argList As ISyntaxNode = Nothing

        b = MyBase.Expected(MsSqlLexerToken.tkLParen)
        ' An empty "()" skips ParseExpressionList and adds no child; the value returned is the
        ' result of the check for ")".
        If Token <> MsSqlLexerToken.tkRParen Then
            If b Then
                b = ParseExpressionList(argList)
            End If
        End If
        b = MyBase.Expected(MsSqlLexerToken.tkRParen)
        If argList IsNot Nothing Then
            node.AddChild(argList)
        End If
        node.Range.EndPoint = prevPosition
        Return b
    End Function
End Class
