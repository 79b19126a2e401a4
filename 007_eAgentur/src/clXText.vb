''' <summary>
''' Turns a template string into the text of a VB expression. The template is plain text mixed with
''' bracketed field references such as [ABC12] and @(...) formulas. Scanner tries one regular
''' expression per TokenType at its current position and keeps the longest match. Parser is a
''' recursive-descent parser with one Parse method per grammar rule; each method builds ParseNode
''' children and records problems in the tree's Errors list instead of throwing. Parser.ProcessNodes
''' then walks the finished tree and emits code such as FetchData("ABC12") calls joined with &amp;.
''' ParseTree, ParseNode and Token hold the result, and ParseNode.Eval dispatches per node type to
''' overridable Eval methods.
''' </summary>
Public Class clXText
    ''' <summary>
    ''' Kinds of tokens and tree nodes. Declaration order matters: when two patterns in
    ''' Scanner.LookAhead match the same number of characters, the member declared earlier here
    ''' wins, so reordering members changes how the same input is split. Members from Start through
    ''' Atom name grammar rules, and each member from SIGN onward is a terminal with its own regular
    ''' expression in the Scanner constructor.
    ''' </summary>
    Enum TokenType
        ''' <summary>
        ''' _NONE_ and _UNDETERMINED_ are the two types that LookAhead will not serve from its
        ''' cache. _UNDETERMINED_ is the default Type of every new Token and stays on a lookahead
        ''' result when none of the expected patterns match.
        ''' </summary>
        _NONE_
        _UNDETERMINED_

        ''' <summary>
        ''' Nonterminals: each Parse method stamps one of these on the token of the node it creates,
        ''' and both ParseNode.Eval and ProcessNodes select their behaviour by them.
        ''' </summary>
        Start
        Formula
        Func
        Field
        Trim
        SubString
        Lower
        Upper
        Contains
        InFunc
        Replace
        IsEmpty
        Iif
        CaseExpr
        Calc
        CalcExp
        Cond
        VB
        FORMAT
        SHIFTDATE

        ''' <summary>
        ''' Operat wraps a single SIGN token; Atom wraps one operand, which is a literal, a field, a
        ''' bracketed calculation or a nested function.
        ''' </summary>
        Operat
        Atom

        ''' <summary>
        ''' Single symbols and brackets. SIGN covers the arithmetic, comparison and logical
        ''' operators, and LINEBREAK and TAB stand for the two-character escapes written into
        ''' templates.
        ''' </summary>
        SIGN
        LINEBREAK
        TAB
        BROPEN
        BRCLOSE
        SQUAREOPEN
        SQUARECLOSE
        CURLYOPEN
        CURLYCLOSE

        ''' <summary>
        ''' Ties here decide common cases: INT precedes FLOAT and SIMPLESTRING, so "12" becomes INT
        ''' where all three are expected, and FIELDID precedes FIELDNAME, so a five-character name
        ''' like ABC12 becomes FIELDID.
        ''' </summary>
        EOF
        INT
        FLOAT
        QUOTESTRING
        SIMPLESTRING
        AT
        FIELDID
        FIELDNAME
        TRIMCHAR
        ''' <summary>
        ''' Function openers, each a "(" followed by a marker; ParseFunc picks the function from
        ''' whichever opener the scanner returns.
        ''' </summary>
        SUBSTROPEN
        LOWEROPEN
        UPPEROPEN
        LIKEOPEN
        TRIMOPEN
        TRIMCLOSE
        INOPEN
        REPLACEOPEN
        ISEMPTYOPEN
        IFOPEN
        CASEOPEN
        ''' <summary>
        ''' DOUBLEPOINT (":") separates function arguments; IFCHAR ("?") separates a condition or
        ''' case value from what follows it.
        ''' </summary>
        DOUBLEPOINT
        IFCHAR
        CALCSTART
        VBOPEN
        SDOPEN

        ''' <summary>
        ''' OUTERTEXT is literal text outside fields and formulas. WHITESPACE is the only member of
        ''' the scanner's skip list and is consumed silently between other tokens.
        ''' </summary>
        OUTERTEXT
        WHITESPACE
    End Enum
    ''' <summary>
    ''' Recursive-descent parser plus ProcessNodes, which turns a parsed tree into VB expression
    ''' text. Each ParseX method appends one node named after its rule to the given parent and
    ''' consumes that rule's tokens. After a success it widens the parent's range to cover its own.
    ''' On a missing token it adds a ParseError and returns early, but its caller carries on, so one
    ''' bad template can produce several errors and a partial tree.
    ''' </summary>
    Public Class Parser
        ''' <summary>
        ''' Shared by all Parse methods and holding the read position, so rules must be called
        ''' strictly in input order.
        ''' </summary>
        Private m_scanner As Scanner
        ''' <summary>
        ''' Tree of the current Parse call; every error found anywhere in the descent is appended to
        ''' its Errors list.
        ''' </summary>
        Private m_tree As ParseTree
        Public Sub New(ByVal scanner As Scanner)
            MyBase.New()
            m_scanner = scanner
        End Sub
        ''' <summary>
        ''' Parses into a fresh ParseTree. The result's Errors list has to be checked, because no
        ''' Parse method throws on malformed input.
        ''' </summary>
        Public Function Parse(ByVal input As String) As ParseTree
            m_tree = New ParseTree
            Return Parse(input, m_tree)
        End Function
        ''' <summary>
        ''' Resets the scanner first, so one Parser can parse several inputs one after another. A
        ''' tree passed in by the caller becomes the parent of the Start node, so its CreateNode
        ''' override decides that node's type. Skipped receives whatever whitespace tokens the
        ''' scanner has collected since it handed out its last non-skipped token.
        ''' </summary>
        Public Function Parse(ByVal input As String, ByVal tree As ParseTree) As ParseTree
            m_scanner.Init(input)
            m_tree = tree
            ParseStart(m_tree)
            m_tree.Skipped = m_scanner.Skipped
            Return m_tree
        End Function
        ''' <summary>
        ''' Start: any sequence of fields, formulas and outer text, then the end of input. A single
        ''' lookahead token picks among the three alternatives, and the loop ends when none of them
        ''' fits. For "Dear [ABC12]!" the Start node gets the children OUTERTEXT 'Dear ', Field,
        ''' OUTERTEXT '!' and EOF.
        ''' </summary>
        Private Sub ParseStart(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            ' The Start node's token is created with zero length at the current position. It is
            ' widened by UpdateRange as each child is consumed, so in the end it spans everything
            ' this rule read.
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Start), "Start")
            parent.Nodes.Add(node1)
            ' OUTERTEXT cannot begin at "[" or "@(", so these three candidates never compete for
            ' the same position except by length.
            token1 = m_scanner.LookAhead(TokenType.SQUAREOPEN, TokenType.AT, TokenType.OUTERTEXT)
            Do While token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.AT Or
                token1.Type = TokenType.OUTERTEXT
                ' This repeats the probe made just before the loop test. The scanner returns its
                ' cached token, so no input is read twice.
                token1 = m_scanner.LookAhead(TokenType.SQUAREOPEN, TokenType.AT, TokenType.OUTERTEXT)
                Select Case token1.Type
                    Case TokenType.SQUAREOPEN
                        ParseField(node1)
                    Case TokenType.AT
                        ParseFormula(node1)
                    Case TokenType.OUTERTEXT
                        ' Outer text runs lazily up to the next "[", the next "@(" or the end. An
                        ' "@" that is not followed by "(" therefore stays part of the text:
                        ' "mail@x [A]" gives OUTERTEXT 'mail@x ' and then a field.
                        token1 = m_scanner.Scan(TokenType.OUTERTEXT)
                        node2 = node1.CreateNode(token1, token1.ToString())
                        node1.Token.UpdateRange(token1)
                        node1.Nodes.Add(node2)
                        If token1.Type <> TokenType.OUTERTEXT Then
                            ' Code 4097 marks a missing expected token and code 2 a token that
                            ' fits none of the alternatives. Every call in this class passes 0 as
                            ' the line and StartPos as both column and position. In VB strings a
                            ' backslash is no escape, so Replace("\n", "") removes the two
                            ' characters backslash and n from the quoted text, not a newline.
                            m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.OUTERTEXT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                            Return
                        End If
                    Case Else
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found.", 2, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                End Select
                token1 = m_scanner.LookAhead(TokenType.SQUAREOPEN, TokenType.AT, TokenType.OUTERTEXT)
            Loop
            ' The loop has ended because the next token is none of its three alternatives. Only
            ' the end of input is accepted at that point, and the EOF token becomes the Start
            ' node's last child.
            token1 = m_scanner.Scan(TokenType.EOF)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.EOF Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.EOF.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ' Runs only on success. Every rule widens its parent the same way, so ranges grow
            ' bottom-up from the leaves.
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Formula is the "@" marker followed by exactly one Func. AT matches "@" only when "("
        ''' follows it, and leaves that bracket in the input to begin the function opener.
        ''' </summary>
        Private Sub ParseFormula(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            ' GetToken reads no input; it only gives the new nonterminal node a typed, zero-length
            ' token at the current position.
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Formula), "Formula")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.AT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.AT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.AT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseFunc(node1)
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Func picks the function from a single lookahead token. A plain "(" is not in this list,
        ''' so "@(" followed by an unknown marker records a code-2 error and leaves the Func node
        ''' without children.
        ''' </summary>
        Private Sub ParseFunc(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Func), "Func")
            parent.Nodes.Add(node1)
            ' Because LookAhead keeps the longest match, "(L" comes back as LOWEROPEN and "(VB" as
            ' VBOPEN. The bracket never arrives as a separate token here.
            token1 = m_scanner.LookAhead(
                TokenType.TRIMOPEN,
                TokenType.SUBSTROPEN,
                TokenType.REPLACEOPEN,
                TokenType.ISEMPTYOPEN,
                TokenType.IFOPEN,
                TokenType.CASEOPEN,
                TokenType.CALCSTART,
                TokenType.LOWEROPEN,
                TokenType.UPPEROPEN,
                TokenType.LIKEOPEN,
                TokenType.INOPEN,
                TokenType.VBOPEN,
                TokenType.SDOPEN)
            Select Case token1.Type
                Case TokenType.TRIMOPEN
                    ParseTrim(node1)
                Case TokenType.SUBSTROPEN
                    ParseSubString(node1)
                Case TokenType.REPLACEOPEN
                    ParseReplace(node1)
                Case TokenType.ISEMPTYOPEN
                    ParseIsEmpty(node1)
                Case TokenType.IFOPEN
                    ParseIif(node1)
                Case TokenType.CASEOPEN
                    ParseCaseExpr(node1)
                Case TokenType.CALCSTART
                    ParseCalc(node1)
                Case TokenType.LOWEROPEN
                    ParseLower(node1)
                Case TokenType.UPPEROPEN
                    ParseUpper(node1)
                Case TokenType.LIKEOPEN
                    ParseContains(node1)
                Case TokenType.INOPEN
                    ParseInFunc(node1)
                Case TokenType.VBOPEN
                    ParseVB(node1)
                Case TokenType.SDOPEN
                    ParseSHIFTDATE(node1)
                Case Else
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found.", 2, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
            End Select
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' A field reference: square brackets around an identifier, with an optional {format}
        ''' before the closing bracket. When the FORMAT node is present it is the second-to-last
        ''' child, which ProcessNodes relies on.
        ''' </summary>
        Private Sub ParseField(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Field), "Field")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.SQUAREOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.SQUAREOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.SQUAREOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ' The identifier alternatives overlap. For ABC12 both patterns match five characters
            ' and FIELDID wins the tie; ABC123 (longer) or abc12 (lower case) become FIELDNAME.
            token1 = m_scanner.LookAhead(TokenType.FIELDID, TokenType.FIELDNAME)
            Select Case token1.Type
                Case TokenType.FIELDID
                    token1 = m_scanner.Scan(TokenType.FIELDID)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.FIELDID Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.FIELDID.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case TokenType.FIELDNAME
                    token1 = m_scanner.Scan(TokenType.FIELDNAME)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.FIELDNAME Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.FIELDNAME.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case Else
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found.", 2, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
            End Select
            ' Only a "{" right after the identifier starts a format. Any other character falls
            ' through to the SQUARECLOSE scan and is reported there.
            token1 = m_scanner.LookAhead(TokenType.CURLYOPEN)
            If token1.Type = TokenType.CURLYOPEN Then
                ParseFORMAT(node1)
            End If
            token1 = m_scanner.Scan(TokenType.SQUARECLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.SQUARECLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.SQUARECLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Trim: one or more atoms between "(§" and "§)". SIMPLESTRING stops at "§", so in "x§)"
        ''' the last atom ends just before the closing marker.
        ''' </summary>
        Private Sub ParseTrim(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Trim), "Trim")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.TRIMOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.TRIMOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.TRIMOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ' At least one atom is required. The loop set is the same set of starting tokens
            ' ParseAtom probes, so whitespace-separated words become separate atoms: "a b" yields
            ' two SIMPLESTRING atoms and the space is not kept.
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            ' If the atom loop stopped on anything other than "§)", the offending token is
            ' reported here.
            token1 = m_scanner.Scan(TokenType.TRIMCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.TRIMCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.TRIMCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' SubString, opened by "($": one or more atoms for the text, a colon, a start atom, a
        ''' colon, a second atom and ")". This rule requires both colons.
        ''' </summary>
        Private Sub ParseSubString(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.SubString), "SubString")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.SUBSTROPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.SUBSTROPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.SUBSTROPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            ' No atom can start with ":", so the text atoms end there and the colon leads to the
            ' start value.
            token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.DOUBLEPOINT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            ' The second colon and its atom complete the fixed layout, which leaves the closing
            ' bracket as the last child.
            token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.DOUBLEPOINT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Lower: "(L", one or more atoms and ")". ProcessNodes joins the atoms with &amp; and
        ''' lower-cases the joined string.
        ''' </summary>
        Private Sub ParseLower(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Lower), "Lower")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.LOWEROPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.LOWEROPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.LOWEROPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Same shape as ParseLower with "(U" as the opener; "@(U hello world)" parses into two
        ''' SIMPLESTRING atoms.
        ''' </summary>
        Private Sub ParseUpper(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Upper), "Upper")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.UPPEROPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.UPPEROPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.UPPEROPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Contains, opened by "(~": one or more atoms for the text, then one or more
        ''' colon-separated atoms. ProcessNodes uses the number of colons to choose between
        ''' Contains, StartsWith and EndsWith.
        ''' </summary>
        Private Sub ParseContains(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Contains), "Contains")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.LIKEOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.LIKEOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.LIKEOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            ' At least one colon is required. The loop stops as soon as the token after an atom is
            ' not ":".
            Do
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            Loop While token1.Type = TokenType.DOUBLEPOINT
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' InFunc, opened by "(IN": exactly one atom for the value, then one or more
        ''' colon-separated candidate atoms, as in "(IN [A]:x:y)".
        ''' </summary>
        Private Sub ParseInFunc(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.InFunc), "InFunc")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.INOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.INOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.INOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            Do
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            Loop While token1.Type = TokenType.DOUBLEPOINT
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Replace, opened by "(&gt;": three atoms separated by two colons, namely source, search
        ''' text and replacement. This fixed layout puts them at child indexes 1, 3 and 5, which
        ''' ProcessNodes reads directly.
        ''' </summary>
        Private Sub ParseReplace(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Replace), "Replace")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.REPLACEOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.REPLACEOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.REPLACEOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.DOUBLEPOINT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.DOUBLEPOINT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' IsEmpty, opened by "(0": one atom to test, a colon, then one or more fallback atoms.
        ''' Wherever an atom may start, a bracket directly followed by the digit zero is read as
        ''' this opener, because its two-character match beats the one-character BROPEN.
        ''' </summary>
        Private Sub ParseIsEmpty(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.IsEmpty), "IsEmpty")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.ISEMPTYOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.ISEMPTYOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.ISEMPTYOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.DOUBLEPOINT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Iif, opened by "(?": a Cond, then "?", one or more atoms for the true branch, optionally
        ''' ":" and atoms for the false branch, an optional {format} and ")". IFOPEN needs the
        ''' bracket in front of it, which keeps the opener apart from the separating "?".
        ''' </summary>
        Private Sub ParseIif(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Iif), "Iif")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.IFOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.IFOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.IFOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseCond(node1)
            token1 = m_scanner.Scan(TokenType.IFCHAR)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.IFCHAR Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.IFCHAR.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            Do
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
            Loop While token1.Type = TokenType.FLOAT Or
                token1.Type = TokenType.INT Or
                token1.Type = TokenType.SQUAREOPEN Or
                token1.Type = TokenType.TRIMOPEN Or
                token1.Type = TokenType.SUBSTROPEN Or
                token1.Type = TokenType.REPLACEOPEN Or
                token1.Type = TokenType.ISEMPTYOPEN Or
                token1.Type = TokenType.IFOPEN Or
                token1.Type = TokenType.CASEOPEN Or
                token1.Type = TokenType.CALCSTART Or
                token1.Type = TokenType.LOWEROPEN Or
                token1.Type = TokenType.UPPEROPEN Or
                token1.Type = TokenType.LIKEOPEN Or
                token1.Type = TokenType.INOPEN Or
                token1.Type = TokenType.VBOPEN Or
                token1.Type = TokenType.SDOPEN Or
                token1.Type = TokenType.BROPEN Or
                token1.Type = TokenType.SIMPLESTRING Or
                token1.Type = TokenType.QUOTESTRING Or
                token1.Type = TokenType.TAB Or
                token1.Type = TokenType.LINEBREAK
            ' The false branch is optional. Without it the node has no DOUBLEPOINT child, which is
            ' how ProcessNodes tells the two forms apart.
            token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            If token1.Type = TokenType.DOUBLEPOINT Then
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                Do
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
                Loop While token1.Type = TokenType.FLOAT Or
                    token1.Type = TokenType.INT Or
                    token1.Type = TokenType.SQUAREOPEN Or
                    token1.Type = TokenType.TRIMOPEN Or
                    token1.Type = TokenType.SUBSTROPEN Or
                    token1.Type = TokenType.REPLACEOPEN Or
                    token1.Type = TokenType.ISEMPTYOPEN Or
                    token1.Type = TokenType.IFOPEN Or
                    token1.Type = TokenType.CASEOPEN Or
                    token1.Type = TokenType.CALCSTART Or
                    token1.Type = TokenType.LOWEROPEN Or
                    token1.Type = TokenType.UPPEROPEN Or
                    token1.Type = TokenType.LIKEOPEN Or
                    token1.Type = TokenType.INOPEN Or
                    token1.Type = TokenType.VBOPEN Or
                    token1.Type = TokenType.SDOPEN Or
                    token1.Type = TokenType.BROPEN Or
                    token1.Type = TokenType.SIMPLESTRING Or
                    token1.Type = TokenType.QUOTESTRING Or
                    token1.Type = TokenType.TAB Or
                    token1.Type = TokenType.LINEBREAK
            End If
            ' A format given here sits just before ")", so it is the Iif node's second-to-last
            ' child.
            token1 = m_scanner.LookAhead(TokenType.CURLYOPEN)
            If token1.Type = TokenType.CURLYOPEN Then
                ParseFORMAT(node1)
            End If
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' CaseExpr, opened by "(#": a Cond with the value to test, then one or more "?" match ":"
        ''' result groups, an optional ":" default atom, an optional {format} and ")". In
        ''' "(#[A]?1:one?2:two:other)" the pairs are 1/one and 2/two and the default is other.
        ''' </summary>
        Private Sub ParseCaseExpr(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.CaseExpr), "CaseExpr")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.CASEOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.CASEOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.CASEOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseCond(node1)
            ' Each pass handles one match/result pair. The result atoms end at "?" or ":", since
            ' neither can start an atom, and a following "?" starts the next pair.
            Do
                token1 = m_scanner.Scan(TokenType.IFCHAR)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.IFCHAR Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.IFCHAR.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                ParseAtom(node1)
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                Do
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.FLOAT, TokenType.INT, TokenType.SQUAREOPEN, TokenType.TRIMOPEN, TokenType.SUBSTROPEN, TokenType.REPLACEOPEN, TokenType.ISEMPTYOPEN, TokenType.IFOPEN, TokenType.CASEOPEN, TokenType.CALCSTART, TokenType.LOWEROPEN, TokenType.UPPEROPEN, TokenType.LIKEOPEN, TokenType.INOPEN, TokenType.VBOPEN, TokenType.SDOPEN, TokenType.BROPEN, TokenType.SIMPLESTRING, TokenType.QUOTESTRING, TokenType.TAB, TokenType.LINEBREAK)
                Loop While token1.Type = TokenType.FLOAT Or
                    token1.Type = TokenType.INT Or
                    token1.Type = TokenType.SQUAREOPEN Or
                    token1.Type = TokenType.TRIMOPEN Or
                    token1.Type = TokenType.SUBSTROPEN Or
                    token1.Type = TokenType.REPLACEOPEN Or
                    token1.Type = TokenType.ISEMPTYOPEN Or
                    token1.Type = TokenType.IFOPEN Or
                    token1.Type = TokenType.CASEOPEN Or
                    token1.Type = TokenType.CALCSTART Or
                    token1.Type = TokenType.LOWEROPEN Or
                    token1.Type = TokenType.UPPEROPEN Or
                    token1.Type = TokenType.LIKEOPEN Or
                    token1.Type = TokenType.INOPEN Or
                    token1.Type = TokenType.VBOPEN Or
                    token1.Type = TokenType.SDOPEN Or
                    token1.Type = TokenType.BROPEN Or
                    token1.Type = TokenType.SIMPLESTRING Or
                    token1.Type = TokenType.QUOTESTRING Or
                    token1.Type = TokenType.TAB Or
                    token1.Type = TokenType.LINEBREAK
                token1 = m_scanner.LookAhead(TokenType.IFCHAR)
            Loop While token1.Type = TokenType.IFCHAR
            ' A ":" left after the last pair introduces a single default atom.
            token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            If token1.Type = TokenType.DOUBLEPOINT Then
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                ParseAtom(node1)
            End If
            token1 = m_scanner.LookAhead(TokenType.CURLYOPEN)
            If token1.Type = TokenType.CURLYOPEN Then
                ParseFORMAT(node1)
            End If
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Calc, opened by "(=": an atom, then any number of groups made of one or more SIGN
        ''' operators and another atom, an optional {format} and ")". A run of signs such as "* -"
        ''' becomes successive Operat nodes.
        ''' </summary>
        Private Sub ParseCalc(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Calc), "Calc")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.CALCSTART)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.CALCSTART Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.CALCSTART.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            ' Operators are probed with SIGN alone, but operands come through ParseAtom, whose
            ' SIMPLESTRING pattern accepts sign characters. So "2 * [A]" gives INT, Operat and
            ' Field, while "2*[A]" reads "2*" as one SIMPLESTRING, which at two characters
            ' outranks INT.
            token1 = m_scanner.LookAhead(TokenType.SIGN)
            Do While token1.Type = TokenType.SIGN
                Do
                    ParseOperat(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                Loop While token1.Type = TokenType.SIGN
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.SIGN)
            Loop
            token1 = m_scanner.LookAhead(TokenType.CURLYOPEN)
            If token1.Type = TokenType.CURLYOPEN Then
                ParseFORMAT(node1)
            End If
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' CalcExp is a bracketed sub-calculation, reached from ParseAtom on a plain "(". The loop
        ''' calls ParseOperat before its first exit test, so the group needs at least one operator:
        ''' "(1 + 2)" parses, while "(5)" records an Expected SIGN error.
        ''' </summary>
        Private Sub ParseCalcExp(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.CalcExp), "CalcExp")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.BROPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BROPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BROPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            ' After each operator, another SIGN means a further operator follows directly.
            ' Otherwise an atom is read, and the group ends when no SIGN follows that atom.
            Do
                ParseOperat(node1)
                token1 = m_scanner.LookAhead(TokenType.SIGN)
                If token1.Type <> TokenType.SIGN Then
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    If token1.Type <> TokenType.SIGN Then
                        Exit Do
                    End If
                End If
            Loop
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Cond is the test of Iif and CaseExpr: an atom followed by groups of one or more
        ''' operators and another atom. Alternatively it is a leading SIGN with a single atom. The
        ''' cases below differ only in which starting token was seen.
        ''' </summary>
        Private Sub ParseCond(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Cond), "Cond")
            parent.Nodes.Add(node1)
            ' Same set of starting tokens as ParseAtom, plus SIGN so that a condition may begin
            ' with an operator.
            token1 = m_scanner.LookAhead(TokenType.FLOAT,
                    TokenType.INT,
                    TokenType.SQUAREOPEN,
                    TokenType.TRIMOPEN,
                    TokenType.SUBSTROPEN,
                    TokenType.REPLACEOPEN,
                    TokenType.ISEMPTYOPEN,
                    TokenType.IFOPEN,
                    TokenType.CASEOPEN,
                    TokenType.CALCSTART,
                    TokenType.LOWEROPEN,
                    TokenType.UPPEROPEN,
                    TokenType.LIKEOPEN,
                    TokenType.INOPEN,
                    TokenType.VBOPEN,
                    TokenType.SDOPEN,
                    TokenType.BROPEN,
                    TokenType.SIMPLESTRING,
                    TokenType.QUOTESTRING,
                    TokenType.TAB,
                    TokenType.LINEBREAK,
                    TokenType.SIGN)
            Select Case token1.Type
                Case TokenType.FLOAT
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.INT
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.SQUAREOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.TRIMOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.SUBSTROPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.REPLACEOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.ISEMPTYOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.IFOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.CASEOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.CALCSTART
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.LOWEROPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.UPPEROPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.LIKEOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.INOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.VBOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.SDOPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.BROPEN
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.SIMPLESTRING
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.QUOTESTRING
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.TAB
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                Case TokenType.LINEBREAK
                    ParseAtom(node1)
                    token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Do While token1.Type = TokenType.SIGN
                        Do
                            ParseOperat(node1)
                            token1 = m_scanner.LookAhead(TokenType.SIGN)
                        Loop While token1.Type = TokenType.SIGN
                        ParseAtom(node1)
                        token1 = m_scanner.LookAhead(TokenType.SIGN)
                    Loop
                ' A condition that begins with an operator, such as "! [A]", allows just that one
                ' operator and one operand, with no further chain.
                Case TokenType.SIGN
                    ParseOperat(node1)
                    ParseAtom(node1)
                Case Else
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found.", 2, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
            End Select
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' VB, opened by "(VB": a function-name atom, a colon, one argument atom, any further
        ''' colon/argument pairs, an optional {format} and ")". ProcessNodes turns "(VB Left:[A]:3)"
        ''' into vb.Left(FetchData("A"),3).
        ''' </summary>
        Private Sub ParseVB(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.VB), "VB")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.VBOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.VBOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.VBOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.DOUBLEPOINT Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            ' Extra arguments come as colon/atom pairs, which keeps every argument at an odd child
            ' index: 3, 5, 7 and so on.
            token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            Do While token1.Type = TokenType.DOUBLEPOINT
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                ParseAtom(node1)
                token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            Loop
            token1 = m_scanner.LookAhead(TokenType.CURLYOPEN)
            If token1.Type = TokenType.CURLYOPEN Then
                ParseFORMAT(node1)
            End If
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' FORMAT is a single atom between curly braces, entered only after a caller has seen "{".
        ''' "{#0.00}" yields a SIMPLESTRING atom, but "{0.00}" yields FLOAT: both match four
        ''' characters and FLOAT is declared first.
        ''' </summary>
        Private Sub ParseFORMAT(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.FORMAT), "FORMAT")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.CURLYOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.CURLYOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.CURLYOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.Scan(TokenType.CURLYCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.CURLYCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.CURLYCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' SHIFTDATE, opened by "(SD": one atom, optionally a colon and a second atom, an optional
        ''' {format} and ")". ProcessNodes passes the atoms at indexes 1 and 3 to vb.ShiftDate.
        ''' </summary>
        Private Sub ParseSHIFTDATE(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.SHIFTDATE), "SHIFTDATE")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.SDOPEN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.SDOPEN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.SDOPEN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            ParseAtom(node1)
            token1 = m_scanner.LookAhead(TokenType.DOUBLEPOINT)
            If token1.Type = TokenType.DOUBLEPOINT Then
                token1 = m_scanner.Scan(TokenType.DOUBLEPOINT)
                node2 = node1.CreateNode(token1, token1.ToString())
                node1.Token.UpdateRange(token1)
                node1.Nodes.Add(node2)
                If token1.Type <> TokenType.DOUBLEPOINT Then
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.DOUBLEPOINT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                    Return
                End If
                ParseAtom(node1)
            End If
            token1 = m_scanner.LookAhead(TokenType.CURLYOPEN)
            If token1.Type = TokenType.CURLYOPEN Then
                ParseFORMAT(node1)
            End If
            token1 = m_scanner.Scan(TokenType.BRCLOSE)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.BRCLOSE Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRCLOSE.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Operat holds exactly one SIGN token; runs of operators come from the callers looping
        ''' over this method.
        ''' </summary>
        Private Sub ParseOperat(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Operat), "Operat")
            parent.Nodes.Add(node1)
            token1 = m_scanner.Scan(TokenType.SIGN)
            node2 = node1.CreateNode(token1, token1.ToString())
            node1.Token.UpdateRange(token1)
            node1.Nodes.Add(node2)
            If token1.Type <> TokenType.SIGN Then
                m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.SIGN.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                Return
            End If
            parent.Token.UpdateRange(node1.Token)
        End Sub
        ''' <summary>
        ''' Atom is one operand. Its lookahead set is repeated verbatim in the atom loops of the
        ''' function rules, so a new kind of operand must be added to every copy. Function openers
        ''' go to ParseFunc, a plain "(" to ParseCalcExp and "[" to ParseField, while literal tokens
        ''' become leaf children.
        ''' </summary>
        Private Sub ParseAtom(ByVal parent As ParseNode)
            Dim token1 As Token
            Dim node1 As ParseNode
            Dim node2 As ParseNode
            node1 = parent.CreateNode(m_scanner.GetToken(TokenType.Atom), "Atom")
            parent.Nodes.Add(node1)
            token1 = m_scanner.LookAhead(
                TokenType.FLOAT,
                TokenType.INT,
                TokenType.SQUAREOPEN,
                TokenType.TRIMOPEN,
                TokenType.SUBSTROPEN,
                TokenType.REPLACEOPEN,
                TokenType.ISEMPTYOPEN,
                TokenType.IFOPEN,
                TokenType.CASEOPEN,
                TokenType.CALCSTART,
                TokenType.LOWEROPEN,
                TokenType.UPPEROPEN,
                TokenType.LIKEOPEN,
                TokenType.INOPEN,
                TokenType.VBOPEN,
                TokenType.SDOPEN,
                TokenType.BROPEN,
                TokenType.SIMPLESTRING,
                TokenType.QUOTESTRING,
                TokenType.TAB,
                TokenType.LINEBREAK)
            ' Ties between literal patterns follow declaration order. "12" is INT, "12.5" is FLOAT
            ' because it ties SIMPLESTRING at four characters, and "12.5kg" is SIMPLESTRING
            ' because that match is longer.
            Select Case token1.Type
                Case TokenType.FLOAT
                    token1 = m_scanner.Scan(TokenType.FLOAT)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.FLOAT Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.FLOAT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case TokenType.INT
                    token1 = m_scanner.Scan(TokenType.INT)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.INT Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.INT.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                ' Every nested function goes through ParseFunc, so it gets the same Atom, Func and
                ' rule nesting as a top-level formula, just without a Formula node.
                Case TokenType.SQUAREOPEN
                    ParseField(node1)
                Case TokenType.TRIMOPEN
                    ParseFunc(node1)
                Case TokenType.SUBSTROPEN
                    ParseFunc(node1)
                Case TokenType.REPLACEOPEN
                    ParseFunc(node1)
                Case TokenType.ISEMPTYOPEN
                    ParseFunc(node1)
                Case TokenType.IFOPEN
                    ParseFunc(node1)
                Case TokenType.CASEOPEN
                    ParseFunc(node1)
                Case TokenType.CALCSTART
                    ParseFunc(node1)
                Case TokenType.LOWEROPEN
                    ParseFunc(node1)
                Case TokenType.UPPEROPEN
                    ParseFunc(node1)
                Case TokenType.LIKEOPEN
                    ParseFunc(node1)
                Case TokenType.INOPEN
                    ParseFunc(node1)
                Case TokenType.VBOPEN
                    ParseFunc(node1)
                Case TokenType.SDOPEN
                    ParseFunc(node1)
                Case TokenType.BROPEN
                    ParseCalcExp(node1)
                Case TokenType.SIMPLESTRING
                    token1 = m_scanner.Scan(TokenType.SIMPLESTRING)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.SIMPLESTRING Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.SIMPLESTRING.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case TokenType.QUOTESTRING
                    token1 = m_scanner.Scan(TokenType.QUOTESTRING)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.QUOTESTRING Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.QUOTESTRING.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case TokenType.TAB
                    token1 = m_scanner.Scan(TokenType.TAB)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.TAB Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.TAB.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case TokenType.LINEBREAK
                    token1 = m_scanner.Scan(TokenType.LINEBREAK)
                    node2 = node1.CreateNode(token1, token1.ToString())
                    node1.Token.UpdateRange(token1)
                    node1.Nodes.Add(node2)
                    If token1.Type <> TokenType.LINEBREAK Then
                        m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found. Expected " & TokenType.LINEBREAK.ToString, 4097, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
                        Return
                    End If
                Case Else
                    m_tree.Errors.Add(New ParseError("Unexpected token '" & token1.Text.Replace("\n", "") & "' found.", 2, 0, token1.StartPos, token1.StartPos, token1.EndPos - token1.StartPos))
            End Select
            parent.Token.UpdateRange(node1.Token)
        End Sub

        ''' <summary>
        ''' Decides whether a new piece of code must be joined with " &amp; ". That happens only
        ''' when the code built so far ends in a double quote or a closing parenthesis, as a string
        ''' literal or a FetchData(...) call does. For an empty string nothing is added, so the
        ''' first piece of an expression gets no leading &amp;.
        ''' </summary>
        Private Function GetConcatSymbol(ByVal strXText As String) As String
            If strXText.Length > 0 AndAlso (strXText.Chars(strXText.Length - 1) = """"c OrElse strXText.Chars(strXText.Length - 1) = ")") Then
                Return " & "
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Translates the children of oNode into VB expression text and returns it. strXText is
        ''' ByRef: the Formula and Cond cases pass the caller's string down so that nested output
        ''' lands in it directly. Most other cases call this method with the default empty string
        ''' and splice in the returned text. Opener tokens, brackets, EOF, FORMAT and Start nodes
        ''' have no case and add nothing. For the Start node of "Dear [ABC12]" the result is "Dear "
        ''' &amp; FetchData("ABC12").
        ''' </summary>
        Public Function ProcessNodes(ByVal oNode As ParseNode, Optional ByRef strXText As String = "") As String
            Dim intNode As ParseNode
            Dim strQuote As String
            Dim strField As String, strSource As String, strSearch As String, strReplacement As String
            Dim iIsEmpty As Integer, iTrim As Integer, iLower As Integer, iUpper As Integer
            Dim strText As String, strStartWith As String, strEndWith As String
            Dim intColon As Integer, intColonCount As Integer, iCount As Integer, iContains As Integer
            Dim nodeType As TokenType
            Dim iIn As Integer, iSub As Integer, iCase As Integer, iDp As Integer, iTrue As Integer, iFalse As Integer
            Dim intFirstColon As Integer
            Dim bStart As Boolean, bEnd As Boolean
            Dim strSubText As String, strStartPos As String, strEndPos As String
            Dim vbString As String

            ' One double-quote character, used to wrap literal text in VB string syntax.
            strQuote = """"c

            For Each intNode In oNode.Nodes
                Select Case intNode.Token.Type
                    Case TokenType.FIELDID, TokenType.FIELDNAME
                        ' Field identifiers become a FetchData call with the identifier as a
                        ' string literal; FIELDID and FIELDNAME are handled alike.
                        strXText = strXText & "FetchData(" & strQuote & intNode.Token.Text & strQuote & ")"
                    Case TokenType.OUTERTEXT
                        ' Outer text is emitted as a quoted literal. It is joined with & when a
                        ' literal or a call comes before it, so "[A]b" gives FetchData("A") & "b".
                        strXText = strXText & GetConcatSymbol(strXText) & strQuote & intNode.Token.Text & strQuote
                    Case TokenType.SIMPLESTRING
                        ' A bare word gets quotes but no joining &; the enclosing function case
                        ' adds separators between its atoms.
                        strXText = strXText & strQuote & intNode.Token.Text & strQuote
                    Case TokenType.QUOTESTRING
                        ' QUOTESTRING text already carries its quotes, with inner quotes doubled
                        ' just as VB expects, so it is copied unchanged.
                        strXText = strXText & intNode.Token.Text
                    ' Both argument separators become ", ", so ":" between function arguments and
                    ' "?" after a case value both turn into list commas.
                    Case TokenType.DOUBLEPOINT
                        strXText = strXText & ", "
                    Case TokenType.IFCHAR
                        strXText = strXText & ", "
                    Case TokenType.Formula
                        ' Formula passes the accumulating string ByRef, so its Func child sees
                        ' what precedes it and can choose a joining &.
                        Call ProcessNodes(intNode, strXText)
                    Case TokenType.Func
                        ' The function body is translated into a fresh string. The Trim, Iif,
                        ' CaseExpr and other cases below therefore start from empty and can wrap
                        ' their whole strXText in vb.Format without touching text outside the
                        ' function.
                        strXText = strXText & GetConcatSymbol(strXText) & ProcessNodes(intNode)
                    Case TokenType.Cond
                        Call ProcessNodes(intNode, strXText)
                    Case TokenType.Field
                        strXText = strXText & GetConcatSymbol(strXText)
                        ' Only the FIELDID or FIELDNAME child contributes text here, because the
                        ' bracket and FORMAT nodes have no case.
                        strField = ProcessNodes(intNode)
                        ' Children are "[", the identifier, an optional FORMAT and "]", so a
                        ' format is always second to last. "[ABC12{#0.00}]" gives
                        ' vb.Format(FetchData("ABC12"), "#0.00").
                        If intNode.Nodes(intNode.Nodes.Count - 2).Token.Type = TokenType.FORMAT Then
                            strField = "vb.Format(" & strField & ", " & ProcessNodes(intNode.Nodes(intNode.Nodes.Count - 2)) & ")"
                        End If
                        strXText = strXText & strField
                    ' Reads the fixed child positions set by ParseReplace: "(>[A]:-:/)" becomes
                    ' (FetchData("A")).Replace("-", "/").
                    Case TokenType.Replace
                        strSource = ProcessNodes(intNode.Nodes(1))
                        strSearch = ProcessNodes(intNode.Nodes(3))
                        strReplacement = ProcessNodes(intNode.Nodes(5))
                        strXText = strXText & "(" & strSource & ").Replace(" & strSearch & ", " & strReplacement & ")"
                    ' Index 1 is the tested atom, and from index 3 on come the fallback atoms,
                    ' concatenated with &. "(0[A]:n/a)" becomes Coalesce(FetchData("A"), "n/a").
                    Case TokenType.IsEmpty
                        strXText = strXText & "Coalesce(" & ProcessNodes(intNode.Nodes(1)) & ", "
                        For iIsEmpty = 3 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iIsEmpty).Token.Type = TokenType.Atom Then
                                strXText = strXText & ProcessNodes(intNode.Nodes(iIsEmpty))
                                If Not iIsEmpty = intNode.Nodes.Count - 1 Then strXText = strXText & " & "
                            End If
                        Next
                        ' In a complete parse the last child is the closing bracket, never an
                        ' atom. Every atom therefore got a trailing " & ", and removing three
                        ' characters drops the last one.
                        strXText = strXText.Remove(strXText.Length - 3)
                        strXText = strXText & ")"
                    ' Trim wraps all of its atoms, joined with &, in vb.Trim; the "(§" and "§)"
                    ' nodes are filtered out by the Atom type test.
                    Case TokenType.Trim
                        strXText = strXText & "vb.Trim("
                        For iTrim = 0 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iTrim).Token.Type = TokenType.Atom Then
                                strXText = strXText & ProcessNodes(intNode.Nodes(iTrim))
                                If Not iTrim = intNode.Nodes.Count - 1 Then strXText = strXText & " & "
                            End If
                        Next
                        strXText = strXText.Remove(strXText.Length - 3)
                        strXText = strXText & ")"
                    ' Lower joins its atoms and lower-cases the joined string, so "@(L [NAME])"
                    ' becomes (FetchData("NAME")).ToLower().
                    Case TokenType.Lower
                        strXText = strXText & "("
                        For iLower = 0 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iLower).Token.Type = TokenType.Atom Then
                                strXText = strXText & ProcessNodes(intNode.Nodes(iLower))
                                If Not iLower = intNode.Nodes.Count - 1 Then strXText = strXText & " & "
                            End If
                        Next
                        strXText = strXText.Remove(strXText.Length - 3)
                        strXText = strXText & ").ToLower()"
                    ' Mirrors Lower: "@(U hello world)" gives ("hello" & "world").ToUpper(). The
                    ' space between the words is not kept, because the scanner skipped it.
                    Case TokenType.Upper
                        strXText = strXText & "("
                        For iUpper = 0 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iUpper).Token.Type = TokenType.Atom Then
                                strXText = strXText & ProcessNodes(intNode.Nodes(iUpper))
                                If Not iUpper = intNode.Nodes.Count - 1 Then strXText = strXText & " & "
                            End If
                        Next
                        strXText = strXText.Remove(strXText.Length - 3)
                        strXText = strXText & ").ToUpper()"
                    ' Builds one of three calls on the text to search. The atom after the first
                    ' colon is the start argument, and with two or more colons the atom after the
                    ' last colon is the end argument. "(~[A]:x)" becomes
                    ' (FetchData("A")).Contains("x").
                    Case TokenType.Contains
                        strText = String.Empty
                        strStartWith = String.Empty
                        strEndWith = String.Empty
                        intColon = 0
                        intColonCount = 0
                        ' The total number of colons is needed before the main loop, which must
                        ' recognise the last colon while walking forward.
                        For iCount = 0 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iCount).Token.Type = TokenType.DOUBLEPOINT Then
                                intColonCount += 1
                            End If
                        Next
                        For iContains = 0 To intNode.Nodes.Count - 1
                            nodeType = intNode.Nodes(iContains).Token.Type
                            Select Case nodeType
                                Case TokenType.Atom
                                    ' Nodes with an index less than 3 are treated as first string
                                    If iContains < intColon OrElse iContains < 3 Then
                                        strText = strText & ProcessNodes(intNode.Nodes(iContains))
                                        strText = strText & " & "
                                    End If
                                Case TokenType.DOUBLEPOINT
                                    ' intColon counts the colons seen so far. At 1 the following
                                    ' node is the start text, and when it reaches the total the
                                    ' following node is the end text; with only one colon, only
                                    ' the start is set.
                                    intColon += 1
                                    If intColon = 1 Then
                                        strStartWith = ProcessNodes(intNode.Nodes(iContains + 1))
                                    Else
                                        If intColon = intColonCount Then
                                            strEndWith = ProcessNodes(intNode.Nodes(iContains + 1))
                                        End If
                                    End If
                            End Select
                        Next
                        ' Removes the " & " left after the last text atom.
                        strText = strText.Remove(strText.Length - 3)
                        ' With one colon and a start text the call is Contains. With more colons a
                        ' start text still wins and gives StartsWith, and EndsWith is used only
                        ' when no start text is present. If mdTools.IsNotEmpty accepts neither,
                        ' nothing is appended for this node.
                        If mdTools.IsNotEmpty(strStartWith) AndAlso String.IsNullOrEmpty(strEndWith) AndAlso intColonCount = 1 Then
                            strXText = strXText & "(" & strText & ").Contains(" & strStartWith & ")"
                        ElseIf mdTools.IsNotEmpty(strStartWith) Then
                            strXText = strXText & "(" & strText & ").StartsWith(" & strStartWith & ")"
                        ElseIf mdTools.IsNotEmpty(strEndWith) Then
                            strXText = strXText & "(" & strText & ").EndsWith(" & strEndWith & ")"
                        End If
                    ' The value and each candidate are turned into strings before mdTools.IsOneOf
                    ' receives them: "(IN [A]:x:y)" becomes
                    ' mdTools.IsOneOf((FetchData("A")).ToString(), ("x").ToString(),
                    ' ("y").ToString()).
                    Case TokenType.InFunc
                        strXText = strXText & "mdTools.IsOneOf((" & ProcessNodes(intNode.Nodes(1)) & ").ToString(), "
                        For iIn = 3 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iIn).Token.Type = TokenType.Atom Then
                                strXText = strXText & "(" & ProcessNodes(intNode.Nodes(iIn)) & ").ToString()"
                                If Not iIn = intNode.Nodes.Count - 1 Then strXText = strXText & ", "
                            End If
                        Next
                        ' Removes the ", " appended after the last candidate, which is never the
                        ' final child.
                        strXText = strXText.Remove(strXText.Length - 2)
                        strXText = strXText & ")"
                    ' The atoms before the first colon form the text, the atom after the first
                    ' colon is the start value, and the atom after the second colon is the second
                    ' value.
                    Case TokenType.SubString
                        strSubText = String.Empty
                        bStart = False
                        bEnd = False
                        strStartPos = String.Empty
                        strEndPos = String.Empty
                        intFirstColon = 0

                        ' Starts at index 1 to pass over the "($" opener, and leaves the loop
                        ' right after reading the second value.
                        For iSub = 1 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iSub).Token.Type = TokenType.Atom AndAlso intFirstColon = 0 Then
                                strSubText = strSubText & ProcessNodes(intNode.Nodes(iSub))
                                If Not iSub = intNode.Nodes.Count - 1 Then strSubText = strSubText & " & "
                            End If
                            If intNode.Nodes(iSub).Token.Type = TokenType.DOUBLEPOINT Then
                                If intFirstColon = 0 Then
                                    ' First colon: save its index, the next atom is the start position
                                    intFirstColon = iSub
                                    strStartPos = ProcessNodes(intNode.Nodes(iSub + 1))
                                Else
                                    ' Second colon: the next atom is the end position
                                    If iSub <= intFirstColon Then
                                        Exit For
                                    End If
                                    strEndPos = ProcessNodes(intNode.Nodes(iSub + 1))
                                    Exit For
                                End If
                            End If
                        Next
                        ' Each text atom comes before a colon, so each received a trailing " & ";
                        ' this removes the last one.
                        strSubText = strSubText.Remove(strSubText.Length - 3)
                        If mdTools.IsNotEmpty(strStartPos) Then bStart = True
                        If mdTools.IsNotEmpty(strEndPos) Then bEnd = True
                        ' The second argument of String.Substring is a length, not an end index:
                        ' "($[A]:2:3)" becomes (FetchData("A")).Substring(2, 3), three characters
                        ' from index 2. With only a start value, Substring(0, n) takes the first n
                        ' characters. With only a second value, the Length-based form takes the
                        ' last n characters.
                        If bStart = True And bEnd = True Then
                            strXText = strXText & "(" & strSubText & ").Substring(" & strStartPos & ", " & strEndPos & ")"
                        ElseIf bStart = True Then
                            strXText = strXText & "(" & strSubText & ").Substring(0, " & strStartPos & ")"
                        ElseIf bEnd = True Then
                            strXText = strXText & "(" & strSubText & ").Substring((" & strSubText & ").Length - (" & strEndPos & "))"
                        Else
                            strXText = strXText & strSubText
                        End If
                    ' Emits a call CaseExpr(value, match1, result1, ..., default) whose arguments
                    ' are the Cond and Atom children in order. "(#[A]?1:one?2:two:other)" yields
                    ' CaseExpr(FetchData("A"),1,"one",2,"two","other").
                    Case TokenType.CaseExpr
                        strXText = strXText & "CaseExpr("
                        For iCase = 0 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iCase).Token.Type = TokenType.Atom Or
                                intNode.Nodes(iCase).Token.Type = TokenType.Cond Then
                                strXText = strXText & ProcessNodes(intNode.Nodes(iCase))
                                If Not iCase = intNode.Nodes.Count - 1 Then
                                    ' A comma follows an operand when the next child is a
                                    ' separator, the closing bracket or the format. Two atoms in a
                                    ' row belong to the same argument and are joined with & when
                                    ' the text so far ends in a quote or a parenthesis.
                                    If intNode.Nodes(iCase + 1).Token.Type = TokenType.IFCHAR Or
                                        intNode.Nodes(iCase + 1).Token.Type = TokenType.DOUBLEPOINT Or
                                        intNode.Nodes(iCase + 1).Token.Type = TokenType.BRCLOSE Or
                                        intNode.Nodes(iCase + 1).Token.Type = TokenType.FORMAT Then
                                        strXText = strXText & ","
                                    Else
                                        strXText = strXText & GetConcatSymbol(strXText)
                                    End If
                                End If
                            End If
                        Next
                        ' The last operand also received a comma, because the closing bracket or
                        ' the format follows it; TrimEnd removes that comma.
                        strXText = strXText.TrimEnd(","c)
                        strXText = strXText & ")"
                        ' The Func case hands this method an empty string, so wrapping the whole
                        ' strXText in vb.Format wraps only this CaseExpr call.
                        If intNode.Nodes(intNode.Nodes.Count - 2).Token.Type = TokenType.FORMAT Then
                            strXText = "vb.Format(" & strXText & ", " & ProcessNodes(intNode.Nodes(intNode.Nodes.Count - 2)) & ")"
                        End If

                    ' Emits IIF(condition, true part, false part), with each branch's atoms joined
                    ' by &. "(?[A]=1?yes:no)" becomes IIF(FetchData("A")=1, "yes", "no").
                    Case TokenType.Iif
                        strXText = strXText & "IIF("
                        ' Walks the Cond node's children, operands and operators alike, one by
                        ' one. A single ProcessNodes call on the Cond node itself would return at
                        ' its first Atom child.
                        For Each IIFNode As ParseNode In intNode.Nodes(1).Nodes
                            strXText = strXText & ProcessNodes(IIFNode)
                        Next
                        ' DPPos is the index of the first ":", where the false branch begins, or
                        ' -1 when there is no false branch.
                        Dim DPPos As Integer = -1
                        For iDp = 0 To intNode.Nodes.Count - 1
                            If intNode.Nodes(iDp).Token.Type = TokenType.DOUBLEPOINT Then
                                DPPos = iDp
                                Exit For
                            End If
                        Next
                        strXText = strXText & ", "
                        Dim DPPosKnown As Integer
                        If DPPos = -1 Then
                            DPPosKnown = intNode.Nodes.Count - 2
                        Else
                            DPPosKnown = DPPos
                        End If
                        ' True-branch atoms start at index 3, after the opener, the Cond and the
                        ' "?". In "(?[A]=1?yes:no)" DPPos is 4, so only index 3 ("yes") is taken.
                        For iTrue = 3 To DPPosKnown - 1
                            strXText = strXText & ProcessNodes(intNode.Nodes(iTrue))
                            If Not iTrue = DPPosKnown - 1 Then strXText = strXText & " & "
                        Next

                        ' False-branch atoms run from just after the colon up to the
                        ' second-to-last child; in the example that is index 5 ("no") of seven
                        ' children.
                        If DPPos <> -1 Then
                            strXText = strXText & ", "
                            For iFalse = DPPos + 1 To intNode.Nodes.Count - 2
                                strXText = strXText & ProcessNodes(intNode.Nodes(iFalse))
                                If Not iFalse = intNode.Nodes.Count - 2 Then strXText = strXText & " & "
                            Next
                        End If
                        strXText = strXText & ")"
                        If intNode.Nodes(intNode.Nodes.Count - 2).Token.Type = TokenType.FORMAT Then
                            strXText = "vb.Format(" & strXText & ", " & ProcessNodes(intNode.Nodes(intNode.Nodes.Count - 2)) & ")"
                        End If
                    ' Emits the operands and operators in order, directly next to each other, and
                    ' stops at the FORMAT node. oNode here is the Func node whose single child is
                    ' this Calc node, so oNode.Nodes(0).Nodes are the Calc node's own children.
                    ' "(= [A] * 2 {#0.00})" becomes vb.Format(FetchData("A")*2, "#0.00").
                    Case TokenType.Calc
                        For Each CalcNode As ParseNode In oNode.Nodes(0).Nodes
                            If CalcNode.Token.Type = TokenType.FORMAT Then
                                Exit For
                            End If
                            strXText = strXText & ProcessNodes(CalcNode)
                        Next
                        If intNode.Nodes(intNode.Nodes.Count - 2).Token.Type = TokenType.FORMAT Then
                            strXText = "vb.Format(" & strXText & ", " & ProcessNodes(intNode.Nodes(intNode.Nodes.Count - 2)) & ")"
                        End If
                    ' Reached while processing an Atom whose only child is this CalcExp, so
                    ' oNode.Nodes(0) is the CalcExp node. "(1 + 2)" comes out as (1+2).
                    Case TokenType.CalcExp
                        strXText = strXText & "("
                        For Each CalcNode As ParseNode In oNode.Nodes(0).Nodes
                            strXText = strXText & ProcessNodes(CalcNode)
                        Next
                        strXText = strXText & ")"
                    ' Atom and Operat return at once, with their translation appended to strXText,
                    ' so siblings after them are not visited; Iif, CaseExpr and Calc loop over
                    ' children themselves for that reason. An Atom without children, which a parse
                    ' error can leave behind, becomes the literal Nothing.
                    Case TokenType.Atom
                        If intNode.Nodes.Count = 0 Then
                            Return "Nothing"
                        Else
                            Return ProcessNodes(intNode, strXText)
                        End If
                    Case TokenType.Operat
                        If intNode.Nodes.Count = 0 Then
                            Return "Nothing"
                        Else
                            Return ProcessNodes(intNode, strXText)
                        End If
                    Case TokenType.SIGN
                        ' C-style operators are mapped to VB: "&" to And, "&&" to AndAlso, "|" to
                        ' Or, "||" to OrElse, "!=" to <>, "!" or "~" to Not, and "%" or MOD to
                        ' Mod. Signs spelled the same in VB, such as +, =, <> or >=, are copied as
                        ' they are, without surrounding spaces.
                        Select Case intNode.Token.Text
                            Case "%", "MOD"
                                strXText = strXText & " Mod "
                            Case "&"
                                strXText = strXText & " And "
                            Case "&&"
                                strXText = strXText & " AndAlso "
                            Case "|"
                                strXText = strXText & " Or "
                            Case "||"
                                strXText = strXText & " OrElse "
                            Case "!="
                                strXText = strXText & " <> "
                            Case "!", "~"
                                strXText = strXText & " Not "
                            Case Else
                                strXText = strXText & intNode.Token.Text
                        End Select
                    Case TokenType.INT
                        strXText = strXText & intNode.Token.Text
                    Case TokenType.FLOAT
                        strXText = strXText & intNode.Token.Text
                    ' The scanner matched the two characters backslash-n or backslash-t in the
                    ' template; here they become the VB constants vbCrLf and vbTab, padded with
                    ' spaces.
                    Case TokenType.LINEBREAK
                        strXText = strXText & " vbCrLf "
                    Case TokenType.TAB
                        strXText = strXText & " vbTab "
                    Case TokenType.VB
                        ' The first atom names the function. It arrives as a quoted SIMPLESTRING
                        ' and is stripped of its quotes, giving vb.<name>(.
                        vbString = "vb." & ProcessNodes(intNode.Nodes(1)).Trim(""""c) & "("
                        ' Arguments sit at odd indexes 3, 5 and so on, with colons between them.
                        ' Without a format, Count - 2 is the last argument and is included. With a
                        ' format, Count - 2 is the FORMAT node at an even index, which the step of
                        ' 2 passes over. For "(VB Left:[A]:3)" the children run from 0 to 6, and
                        ' indexes 3 and 5 are used.
                        For vbInt As Integer = 3 To intNode.Nodes.Count - 2 Step 2
                            If vbInt = 3 Then
                                vbString &= ProcessNodes(intNode.Nodes(vbInt))
                            Else
                                vbString &= "," & ProcessNodes(intNode.Nodes(vbInt))
                            End If
                        Next
                        strXText = strXText & vbString & ")"
                        If intNode.Nodes(intNode.Nodes.Count - 2).Token.Type = TokenType.FORMAT Then
                            strXText = "vb.Format(" & strXText & ", " & ProcessNodes(intNode.Nodes(intNode.Nodes.Count - 2)) & ")"
                        End If

                    Case TokenType.SHIFTDATE
                        ' A SHIFTDATE node only ever appears as the child of a Func node, which
                        ' the Func case processes with an empty string, so assigning here loses no
                        ' earlier text. "(SD [A]:7)" has five children, and indexes 1 and 3 give
                        ' vb.ShiftDate(FetchData("A"), 7).
                        strXText = "vb.ShiftDate("
                        For intArg As Integer = 1 To intNode.Nodes.Count - 2 Step 2
                            If intArg = 1 Then
                                strXText = strXText & ProcessNodes(intNode.Nodes(intArg))
                            Else
                                strXText = strXText & ", " & ProcessNodes(intNode.Nodes(intArg))
                            End If
                        Next
                        strXText = strXText & ")"
                        If intNode.Nodes(intNode.Nodes.Count - 2).Token.Type = TokenType.FORMAT Then
                            strXText = "vb.Format(" & strXText & ", " & ProcessNodes(intNode.Nodes(intNode.Nodes.Count - 2)) & ")"
                        End If
                End Select
            Next
            ' The returned text is the same text the ByRef argument now holds.
            Return strXText
        End Function
    End Class
    ''' <summary>
    ''' Errors collected during one parse; marked serializable along with the tree that holds them.
    ''' </summary>
    <Serializable()>
    Public Class ParseErrors
        Inherits List(Of ParseError)
    End Class
    ''' <summary>
    ''' One parse problem: a message, a numeric code (4097 or 2 from Parser) and position data
    ''' counted in characters from the start of the input.
    ''' </summary>
    <Serializable()>
    Public Class ParseError
        Private m_message As String
        Private m_code As Integer
        Private m_line As Integer
        Private m_col As Integer
        Private m_pos As Integer
        Private m_length As Integer
        Public ReadOnly Property Code() As Integer
            Get
                Return m_code
            End Get
        End Property
        Public ReadOnly Property Line() As Integer
            Get
                Return m_line
            End Get
        End Property
        Public ReadOnly Property Column() As Integer
            Get
                Return m_col
            End Get
        End Property
        Public ReadOnly Property Position() As Integer
            Get
                Return m_pos
            End Get
        End Property
        Public ReadOnly Property Length() As Integer
            Get
                Return m_length
            End Get
        End Property
        Public ReadOnly Property Message() As String
            Get
                Return m_message
            End Get
        End Property
        ''' <summary>
        ''' Builds an error spanning a node's token. The line is 0, and both column and position
        ''' take the token's StartPos, matching what Parser passes.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal code As Integer, ByVal node As ParseNode)
            Me.New(message, code, 0, node.Token.StartPos, node.Token.StartPos, node.Token.Length)
        End Sub
        Public Sub New(ByVal message As String, ByVal code As Integer, ByVal line As Integer, ByVal col As Integer, ByVal pos As Integer, ByVal length As Integer)
            MyBase.New()
            m_message = message
            m_code = code
            m_line = line
            m_col = col
            m_pos = pos
            m_length = length
        End Sub
    End Class
    ''' <summary>
    ''' Root of a parse: a node whose own token is Start with the text "Root", holding the errors
    ''' and the skipped tokens of the run. Parser.ParseStart adds the real Start node beneath it.
    ''' </summary>
    <Serializable()>
    Public Class ParseTree
        Inherits ParseNode
        ''' <summary>
        ''' Filled by Parser; a list with no entries means no Parse method met an unexpected token.
        ''' </summary>
        Public Errors As ParseErrors
        Public Skipped As List(Of Token)
        Public Sub New()
            MyBase.New(New Token, "ParseTree")
            Token.Type = TokenType.Start
            Token.Text = "Root"
            Skipped = New List(Of Token)
            Errors = New ParseErrors
        End Sub
        ''' <summary>
        ''' Renders the tree with one node per line, indented two spaces per level and showing each
        ''' node's Text. Leaf lines read like FIELDID 'ABC12'.
        ''' </summary>
        Public Function PrintTree() As String
            Dim sb As New System.Text.StringBuilder
            Dim indent As Integer = 0
            PrintNode(sb, Me, indent)
            Return sb.ToString
        End Function
        ''' <summary>
        ''' Recursion depth sets the indent: root at 0, the Start node at 2, its children at 4.
        ''' </summary>
        Private Sub PrintNode(ByVal sb As System.Text.StringBuilder, ByVal node As ParseNode, ByVal indent As Integer)
            Dim strIndent As String
            strIndent = String.Empty.PadLeft(indent, " "c)
            sb.Append(strIndent)
            sb.AppendLine(node.Text)
            Dim child As ParseNode
            For Each child In node.Nodes
                PrintNode(sb, child, indent + 2)
            Next
        End Sub
        ''' <summary>
        ''' Evaluates the Start node, not the root, passing this tree as context. The base EvalStart
        ''' only returns a message, so useful results need a subclass that overrides the Eval
        ''' methods.
        ''' </summary>
        Public Overloads Function Eval(ByVal ParamArray paramlist() As Object) As Object
            Return Me.Nodes(0).Eval(Me, paramlist)
        End Function
    End Class
    ''' <summary>
    ''' Tree node: a Token carrying type, text and source range, a display Text, an ordered child
    ''' list and a link back to the parent.
    ''' </summary>
    <Serializable()>
    <System.Xml.Serialization.XmlInclude(GetType(ParseTree))>
    Public Class ParseNode
        Protected m_text As String
        Protected m_nodes As List(Of ParseNode)
        ''' <summary>
        ''' Excluded from XML serialization, because each child refers back to its parent and
        ''' XmlSerializer cannot write such cycles.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Public Parent As ParseNode
        Public Token As Token
        Public ReadOnly Property Nodes() As List(Of ParseNode)
            Get
                Return m_nodes
            End Get
        End Property
        <System.Xml.Serialization.XmlIgnore()>
        Public Property Text() As String
            Get
                Return m_text
            End Get
            Set(ByVal Value As String)
                m_text = Value
            End Set
        End Property
        ''' <summary>
        ''' Overridable factory. Every node below the root that Parser creates comes from its
        ''' parent's CreateNode, which also sets Parent, so an override decides the type of each
        ''' node built beneath it.
        ''' </summary>
        Public Overridable Function CreateNode(ByVal token As Token, ByVal text As String) As ParseNode
            Return New ParseNode(token, text) With {.Parent = Me}
        End Function
        Protected Sub New(ByVal [token] As Token, ByVal text As String)
            MyBase.New()
            Me.Token = token
            m_text = text
            m_nodes = New List(Of ParseNode)
        End Sub
        ''' <summary>
        ''' Evaluates the index-th child of the given type, counting from 0. The index goes to
        ''' GetValueByRef as this method's own copy, so the caller's variable is unchanged.
        ''' </summary>
        Protected Function GetValue(ByVal tree As ParseTree, ByVal type As TokenType, ByVal index As Integer) As Object
            Return GetValueByRef(tree, type, index:=index)
        End Function
        ''' <summary>
        ''' Counts index down once for each child of the requested type and evaluates the child at
        ''' which it drops below zero, so 0 selects the first match and 1 the second. Afterwards
        ''' index holds its start value minus the matches visited. A negative index, or too few
        ''' matches, yields Nothing.
        ''' </summary>
        Protected Function GetValueByRef(ByVal tree As ParseTree, ByVal type As TokenType, ByRef index As Integer) As Object
            Dim child As ParseNode
            Dim item As Object = Nothing
            If index < 0 Then Return item
            For Each child In Me.Nodes
                If child.Token.Type = type Then
                    Math.Max(System.Threading.Interlocked.Decrement(index), index + 1)
                    If index < 0 Then
                        item = child.Eval(tree)
                        Exit For
                    End If
                End If
            Next
            Return item
        End Function
        ''' <summary>
        ''' Dispatches on the node's token type to the matching overridable Eval method. Leaf tokens
        ''' fall to Case Else and evaluate to their text.
        ''' </summary>
        Friend Function Eval(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Dim result As Object = Nothing
            Select Case Token.Type
                Case TokenType.Start
                    result = EvalStart(tree, paramlist)
                Case TokenType.Formula
                    result = EvalFormula(tree, paramlist)
                Case TokenType.Func
                    result = EvalFunc(tree, paramlist)
                Case TokenType.Field
                    result = EvalField(tree, paramlist)
                Case TokenType.Trim
                    result = EvalTrim(tree, paramlist)
                Case TokenType.SubString
                    result = EvalSubString(tree, paramlist)
                Case TokenType.Lower
                    result = EvalLower(tree, paramlist)
                Case TokenType.Upper
                    result = EvalUpper(tree, paramlist)
                Case TokenType.Contains
                    result = EvalContains(tree, paramlist)
                Case TokenType.InFunc
                    result = EvalInFunc(tree, paramlist)
                Case TokenType.Replace
                    result = EvalReplace(tree, paramlist)
                Case TokenType.IsEmpty
                    result = EvalIsEmpty(tree, paramlist)
                Case TokenType.Iif
                    result = EvalIif(tree, paramlist)
                Case TokenType.CaseExpr
                    result = EvalCaseExpr(tree, paramlist)
                Case TokenType.Calc
                    result = EvalCalc(tree, paramlist)
                Case TokenType.CalcExp
                    result = EvalCalcExp(tree, paramlist)
                Case TokenType.Cond
                    result = EvalCond(tree, paramlist)
                Case TokenType.VB
                    result = EvalVB(tree, paramlist)
                Case TokenType.FORMAT
                    result = EvalFORMAT(tree, paramlist)
                Case TokenType.SHIFTDATE
                    result = EvalSHIFTDATE(tree, paramlist)
                Case TokenType.Operat
                    result = EvalOperat(tree, paramlist)
                Case TokenType.Atom
                    result = EvalAtom(tree, paramlist)
                Case Else
                    result = Token.Text
            End Select
            Return result
        End Function
        ''' <summary>
        ''' The base version returns a message string rather than throwing.
        ''' </summary>
        Protected Overridable Function EvalStart(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Return "Could not interpret input; no semantics implemented."
        End Function
        ''' <summary>
        ''' Every rule-specific Eval in this base class throws NotImplementedException, so a
        ''' subclass must override each one that the trees it evaluates contain.
        ''' </summary>
        Protected Overridable Function EvalFormula(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalFunc(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalField(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalTrim(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalSubString(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalLower(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalUpper(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalContains(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalInFunc(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalReplace(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalIsEmpty(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalIif(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalCaseExpr(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalCalc(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalCalcExp(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalCond(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalVB(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalFORMAT(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalSHIFTDATE(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalOperat(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
        Protected Overridable Function EvalAtom(ByVal tree As ParseTree, ByVal ParamArray paramlist() As Object) As Object
            Throw New NotImplementedException
        End Function
    End Class
    ''' <summary>
    ''' Regex-based tokenizer. The constructor registers one pattern per terminal. LookAhead tries
    ''' the expected patterns at StartPos, keeps the longest match (ties go to the earlier
    ''' TokenType), consumes WHITESPACE silently and caches the result until Scan consumes it.
    ''' Positions are character offsets into Input.
    ''' </summary>
    Public Class Scanner
        Public Input As String
        ''' <summary>
        ''' Where the next token search begins. Scan moves it to the end of the token it consumes,
        ''' which is before any whitespace that follows.
        ''' </summary>
        Public StartPos As Integer = 0
        ''' <summary>
        ''' Equal to StartPos after each Scan; a new lookahead token uses it as its provisional end
        ''' until a match is found.
        ''' </summary>
        Public EndPos As Integer = 0
        Public CurrentLine As Integer
        Public CurrentColumn As Integer
        Public CurrentPosition As Integer
        ''' <summary>
        ''' Maps each terminal type to its compiled expression. LookAhead looks patterns up by type,
        ''' so every type handed to LookAhead needs an entry here.
        ''' </summary>
        Public Patterns As New Dictionary(Of TokenType, System.Text.RegularExpressions.Regex)
        ''' <summary>
        ''' All registered terminal types, used as the candidate list when LookAhead is called
        ''' without arguments.
        ''' </summary>
        Private Tokens As New List(Of TokenType)
        ''' <summary>
        ''' Result of the last LookAhead, reused until Scan clears it. It is returned whatever types
        ''' the next caller expects, so a probe followed by a Scan for another type yields the
        ''' probed token, and the caller's type check reports the mismatch.
        ''' </summary>
        Private LookAheadToken As Token = Nothing
        ''' <summary>
        ''' Whitespace tokens skipped since the last non-skipped token. They are handed to that
        ''' token's Skipped property, and a new list is started.
        ''' </summary>
        Public Skipped As List(Of Token) = New List(Of Token)
        ''' <summary>
        ''' Types that LookAhead consumes without returning them; this list is appended to every
        ''' explicit list of expected types.
        ''' </summary>
        Private SkipList As List(Of TokenType)
        Public Sub New()
            MyBase.New()
            SkipList = New List(Of TokenType)
            SkipList.Add(TokenType.WHITESPACE)
            Dim r As System.Text.RegularExpressions.Regex
            ' .NET tries alternatives left to right and takes the first that matches. That is why
            ' the two-character forms "<>", "!=", ">=", "<=", "&&" and "||" come before their
            ' one-character prefixes. No pattern here uses IgnoreCase, so MOD, like every marker,
            ' must be written in upper case.
            r = New System.Text.RegularExpressions.Regex("(\+|\-|\*|\/|\^|=|\<\>|\\|%|MOD|!=|!|~|\>=|\<=|\>|\<|&&|&|\|\||\|)", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.SIGN, r)
            Tokens.Add(TokenType.SIGN)
            ' Matches a backslash followed by n, the two characters written in the template, not a
            ' newline character; the TAB pattern below does the same for backslash-t.
            r = New System.Text.RegularExpressions.Regex("\\n", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.LINEBREAK, r)
            Tokens.Add(TokenType.LINEBREAK)
            r = New System.Text.RegularExpressions.Regex("\\t", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.TAB, r)
            Tokens.Add(TokenType.TAB)
            r = New System.Text.RegularExpressions.Regex("\(", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.BROPEN, r)
            Tokens.Add(TokenType.BROPEN)
            r = New System.Text.RegularExpressions.Regex("\)", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.BRCLOSE, r)
            Tokens.Add(TokenType.BRCLOSE)
            r = New System.Text.RegularExpressions.Regex("\[", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.SQUAREOPEN, r)
            Tokens.Add(TokenType.SQUAREOPEN)
            r = New System.Text.RegularExpressions.Regex("\]", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.SQUARECLOSE, r)
            Tokens.Add(TokenType.SQUARECLOSE)
            r = New System.Text.RegularExpressions.Regex("\{", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.CURLYOPEN, r)
            Tokens.Add(TokenType.CURLYOPEN)
            r = New System.Text.RegularExpressions.Regex("\}", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.CURLYCLOSE, r)
            Tokens.Add(TokenType.CURLYCLOSE)
            ' Succeeds at offset 0 only on an empty remainder, apart from the .NET rule that $
            ' also matches before a final newline. This zero-length match is how the end of input
            ' is recognised.
            r = New System.Text.RegularExpressions.Regex("^$", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.EOF, r)
            Tokens.Add(TokenType.EOF)
            ' INT and FLOAT overlap on leading digits. For "3.5", INT matches one character and
            ' FLOAT three, so FLOAT wins. FLOAT also accepts a leading dot, as in ".5".
            r = New System.Text.RegularExpressions.Regex("[0-9]+", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.INT, r)
            Tokens.Add(TokenType.INT)
            r = New System.Text.RegularExpressions.Regex("[0-9]*\.[0-9]+", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.FLOAT, r)
            Tokens.Add(TokenType.FLOAT)
            ' A double-quoted literal in which two double quotes stand for one, the same
            ' convention VB uses, so ProcessNodes can copy it through unchanged.
            r = New System.Text.RegularExpressions.Regex("\""(\""\""|[^\""])*\""", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.QUOTESTRING, r)
            Tokens.Add(TokenType.QUOTESTRING)
            ' Bare words: a run of any characters except space, @, ?, :, the brackets ( ) { [, the
            ' double quote and §. Operator characters and dots are not excluded, so "a+b" and
            ' "12.5kg" are each a single SIMPLESTRING.
            r = New System.Text.RegularExpressions.Regex("[^ @?:(){}[""§]+", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.SIMPLESTRING, r)
            Tokens.Add(TokenType.SIMPLESTRING)
            ' Matches "@" only when "(" follows it; the lookahead group does not consume the
            ' bracket, which then begins the function opener.
            r = New System.Text.RegularExpressions.Regex("@(?=\()", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.AT, r)
            Tokens.Add(TokenType.AT)
            ' Exactly five upper-case letters or digits. FIELDNAME also matches such text with the
            ' same length, and FIELDID wins that tie; a longer identifier, or one with a
            ' lower-case letter or underscore among its first five characters, becomes FIELDNAME.
            r = New System.Text.RegularExpressions.Regex("[0-9A-Z][0-9A-Z][0-9A-Z][0-9A-Z][0-9A-Z]", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.FIELDID, r)
            Tokens.Add(TokenType.FIELDID)
            r = New System.Text.RegularExpressions.Regex("[_0-9A-Za-z]+", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.FIELDNAME, r)
            Tokens.Add(TokenType.FIELDNAME)
            r = New System.Text.RegularExpressions.Regex("\§", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.TRIMCHAR, r)
            Tokens.Add(TokenType.TRIMCHAR)
            ' Function openers are "(" plus a marker: "($" substring, "(L" lower, "(U" upper, "(~"
            ' contains, "(§" trim, "(IN", "(>" replace, "(0" is-empty, "(?" if, "(#" case, "(="
            ' calc, "(VB" and "(SD". Each beats the one-character BROPEN by length wherever both
            ' are expected.
            r = New System.Text.RegularExpressions.Regex("\(\$", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.SUBSTROPEN, r)
            Tokens.Add(TokenType.SUBSTROPEN)
            r = New System.Text.RegularExpressions.Regex("\(L", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.LOWEROPEN, r)
            Tokens.Add(TokenType.LOWEROPEN)
            r = New System.Text.RegularExpressions.Regex("\(U", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.UPPEROPEN, r)
            Tokens.Add(TokenType.UPPEROPEN)
            r = New System.Text.RegularExpressions.Regex("\(~", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.LIKEOPEN, r)
            Tokens.Add(TokenType.LIKEOPEN)
            r = New System.Text.RegularExpressions.Regex("\(\§", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.TRIMOPEN, r)
            Tokens.Add(TokenType.TRIMOPEN)
            ' Trim is closed by "§)" instead of a plain ")".
            r = New System.Text.RegularExpressions.Regex("\§\)", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.TRIMCLOSE, r)
            Tokens.Add(TokenType.TRIMCLOSE)
            r = New System.Text.RegularExpressions.Regex("\(IN", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.INOPEN, r)
            Tokens.Add(TokenType.INOPEN)
            r = New System.Text.RegularExpressions.Regex("\(\>", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.REPLACEOPEN, r)
            Tokens.Add(TokenType.REPLACEOPEN)
            r = New System.Text.RegularExpressions.Regex("\(0", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.ISEMPTYOPEN, r)
            Tokens.Add(TokenType.ISEMPTYOPEN)
            r = New System.Text.RegularExpressions.Regex("\(\?", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.IFOPEN, r)
            Tokens.Add(TokenType.IFOPEN)
            r = New System.Text.RegularExpressions.Regex("\(\#", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.CASEOPEN, r)
            Tokens.Add(TokenType.CASEOPEN)
            r = New System.Text.RegularExpressions.Regex(":", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.DOUBLEPOINT, r)
            Tokens.Add(TokenType.DOUBLEPOINT)
            ' The bare "?" separator; with a "(" directly in front, the longer IFOPEN match takes
            ' the text instead.
            r = New System.Text.RegularExpressions.Regex("\?", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.IFCHAR, r)
            Tokens.Add(TokenType.IFCHAR)
            r = New System.Text.RegularExpressions.Regex("\(\=", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.CALCSTART, r)
            Tokens.Add(TokenType.CALCSTART)
            r = New System.Text.RegularExpressions.Regex("\(VB", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.VBOPEN, r)
            Tokens.Add(TokenType.VBOPEN)
            r = New System.Text.RegularExpressions.Regex("\(SD", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.SDOPEN, r)
            Tokens.Add(TokenType.SDOPEN)
            ' Outer text: one or more characters, not starting at "[" or "@(", taken lazily up to
            ' the next "[", the next "@(" or the end.
            r = New System.Text.RegularExpressions.Regex("(?!\[)(?!@\().+?(?=(\[|@\(|$))", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.OUTERTEXT, r)
            Tokens.Add(TokenType.OUTERTEXT)
            ' WHITESPACE is part of every candidate list, explicit or not, so spaces, tabs and
            ' newlines between tokens are consumed before the wanted token.
            r = New System.Text.RegularExpressions.Regex("\s+", System.Text.RegularExpressions.RegexOptions.Compiled)
            Patterns.Add(TokenType.WHITESPACE, r)
            Tokens.Add(TokenType.WHITESPACE)
        End Sub
        ''' <summary>
        ''' Prepares for a new input: positions go back to 0, and the cache and the list of skipped
        ''' tokens are emptied.
        ''' </summary>
        Public Sub Init(ByVal input As String)
            Me.Input = input
            StartPos = 0
            EndPos = 0
            CurrentLine = 0
            CurrentColumn = 0
            CurrentPosition = 0
            Skipped = New List(Of Token)
            LookAheadToken = Nothing
        End Sub
        ''' <summary>
        ''' Creates a zero-length token at the current position for a nonterminal node; it reads no
        ''' input, and UpdateRange widens the token later.
        ''' </summary>
        Public Function GetToken(ByVal type As TokenType) As Token
            Dim t As New Token(StartPos, EndPos)
            t.Type = type
            Return t
        End Function
        ''' <summary>
        ''' Consumes the next token: looks ahead or takes the cached token, clears the cache, and
        ''' moves StartPos and EndPos to the token's end. A token that matched nothing ends at the
        ''' old EndPos, so the position does not move past unreadable input.
        ''' </summary>
        Public Function Scan(ByVal ParamArray expectedtokens() As TokenType) As Token
            Dim t As Token
            t = LookAhead(expectedtokens)
            LookAheadToken = Nothing
            StartPos = t.EndPos
            EndPos = t.EndPos
            Return t
        End Function
        ''' <summary>
        ''' Returns the next token without consuming it. Every pattern is matched against the
        ''' remaining input, and only matches at offset 0 count. Skipped whitespace is recorded, and
        ''' the search repeats after it.
        ''' </summary>
        Public Function LookAhead(ByVal ParamArray expectedtokens() As TokenType) As Token
            Dim i As Integer
            Dim scanPos As Integer
            Dim maxlen As Integer
            Dim [next] As TokenType
            Dim str As String
            Dim m As System.Text.RegularExpressions.Match
            Dim result As Token = Nothing
            Dim tokenList As List(Of TokenType)

            scanPos = Me.StartPos

            ' Served from the cache regardless of expectedtokens. Undetermined results are not
            ' reused, so a failed probe, such as LookAhead(SIGN) before an operand, does not block
            ' a later probe for other types.
            If Not (Me.LookAheadToken Is Nothing) AndAlso
                    Not Me.LookAheadToken.Type = TokenType._UNDETERMINED_ AndAlso
                    Not Me.LookAheadToken.Type = TokenType._NONE_ Then
                Return Me.LookAheadToken
            End If

            ' Create token-list..
            If expectedtokens.Length = 0 Then
                tokenList = Me.Tokens
            Else
                ' A copy is made, so adding the skip types leaves the caller's array untouched.
                tokenList = New List(Of TokenType)(expectedtokens)
                tokenList.AddRange(SkipList)
            End If

            Do

                ' Initialize...
                maxlen = -1
                ' Starting above every real member means the first successful match always
                ' replaces this value.
                [next] = CType(Integer.MaxValue, TokenType)
                ' Regex.Match searches the whole remainder, so it may return a hit further along;
                ' the offset test below discards any such hit.
                str = Me.Input.Substring(scanPos)
                ' The token starts at scanPos, after any skipped whitespace, with the scanner's
                ' EndPos as its provisional end. Without a match it keeps that end and the
                ' _UNDETERMINED_ type.
                result = New Token(scanPos, Me.EndPos)

                ' Find longest match..
                For i = 0 To tokenList.Count - 1
                    m = Patterns.Item(tokenList(i)).Match(str)
                    If m.Success AndAlso m.Index = 0 Then
                        ' Longer matches win, and on equal length the smaller TokenType value
                        ' wins. For the remainder "12.5}" with INT, FLOAT and SIMPLESTRING
                        ' expected, the lengths are 2, 4 and 4, and FLOAT beats SIMPLESTRING
                        ' because it is declared earlier.
                        If (m.Length > maxlen) OrElse
                                (tokenList(i) < [next] AndAlso m.Length = maxlen) Then
                            maxlen = m.Length
                            [next] = tokenList(i)
                        End If
                    End If
                Next

                ' A zero-length match still counts, since maxlen 0 passes this test; that is how
                ' EOF is produced on an empty remainder.
                If CInt([next]) >= 0 AndAlso maxlen >= 0 Then
                    ' Symbol...
                    result.EndPos = scanPos + maxlen
                    result.Text = Me.Input.Substring(result.StartPos, maxlen)
                    result.Type = [next]
                Else
                    ' Error...
                    If result.StartPos < result.EndPos - 1 Then
                        result.Text = Me.Input.Substring(result.StartPos, 1)
                    End If
                End If

                ' Whitespace is logged and scanning resumes after it. Any other result takes the
                ' logged whitespace with it, and a fresh list starts for the next token.
                If SkipList.Contains(result.Type) Then
                    scanPos = result.EndPos
                    Skipped.Add(result)
                Else
                    result.Skipped = Skipped
                    Skipped = New List(Of Token)
                End If
            Loop While SkipList.Contains(result.Type)

            ' Cached even when undetermined; the guard at the top of this method ignores such an
            ' entry.
            Me.LookAheadToken = result
            Return result
        End Function
    End Class
    ''' <summary>
    ''' A lexical token, or the synthetic token of a nonterminal: a type, the matched text and a
    ''' half-open character range from StartPos up to, but not including, EndPos.
    ''' </summary>
    Public Class Token
        Private m_startPos As Integer
        Private m_endPos As Integer
        Private m_text As String
        Private m_value As Object
        Private m_skipped As List(Of Token)
        ''' <summary>
        ''' Serialized as an XML attribute. A new token keeps _UNDETERMINED_ until the scanner or
        ''' GetToken assigns a type.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute()>
        Public Type As TokenType = TokenType._UNDETERMINED_
        Public Property StartPos() As Integer
            Get
                Return m_startPos
            End Get
            Set(ByVal Value As Integer)
                m_startPos = Value
            End Set
        End Property
        Public Property EndPos() As Integer
            Get
                Return m_endPos
            End Get
            Set(ByVal Value As Integer)
                m_endPos = Value
            End Set
        End Property
        ''' <summary>
        ''' End minus start, which is 0 for EOF and for a nonterminal token before any child widens
        ''' it.
        ''' </summary>
        Public ReadOnly Property Length() As Integer
            Get
                Return m_endPos - m_startPos
            End Get
        End Property
        Public Property Text() As String
            Get
                Return m_text
            End Get
            Set(ByVal Value As String)
                m_text = Value
            End Set
        End Property
        ''' <summary>
        ''' Whitespace tokens the scanner skipped just before this token. It stays Nothing for
        ''' tokens LookAhead never returned, such as nonterminal tokens made by GetToken.
        ''' </summary>
        Public Property Skipped() As List(Of Token)
            Get
                Return m_skipped
            End Get
            Set(ByVal Value As List(Of Token))
                m_skipped = Value
            End Set
        End Property
        Public Property Value() As Object
            Get
                Return m_value
            End Get
            Set(ByVal Value As Object)
                m_value = Value
            End Set
        End Property
        Public Sub New()
            Me.New(0, 0)
        End Sub
        Public Sub New(ByVal start As Integer, ByVal endPos As Integer)
            MyBase.New()
            m_startPos = start
            m_endPos = endPos
            Text = ""
            Value = Nothing
        End Sub
        ''' <summary>
        ''' Grows this range to include the given token's range and never shrinks it. A
        ''' nonterminal's token starts at the end of the previous token, so its final range can
        ''' include whitespace that precedes its first child.
        ''' </summary>
        Public Sub UpdateRange(ByVal token As Token)
            If (token.StartPos < m_startPos) Then m_startPos = token.StartPos
            If (token.EndPos > m_endPos) Then m_endPos = token.EndPos
        End Sub
        ''' <summary>
        ''' Produces "TYPE 'text'" for PrintTree, or only the type when Text is empty. VB's &lt;&gt;
        ''' on strings treats Nothing and "" as equal, so both fall to the type-only form.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.Text <> Nothing Then
                Return Me.Type.ToString + " '" + Me.Text + "'"
            Else
                Return Me.Type.ToString
            End If
        End Function
    End Class
End Class
