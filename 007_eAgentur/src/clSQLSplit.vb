' Splits an SQL statement into its top-level clauses, lets callers read, replace or extend each
' clause, and puts the statement back together in a fixed clause order. Assigning SQLInputString
' drives the parse. It reads leading "-- option" lines, cuts off a head block that ends at the
' query-start marker, and cuts off any leading WITH block. It then masks comments, literals and
' bracketed text through GetSearchAbleString and lets NextParam walk the keywords recursively. All
' clause texts live in one clSQLSplitParams list that every property shares, and SQLOutputString
' reads that list back in enSqlParam order. MiniLexer does the character scanning behind
' FindMatchingClosingBracket and IsInsideString.
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports mimevel

Public Class clSQLSplit
    ''' <summary>
    ''' Text up to and including this marker is kept verbatim in the head block and is left out of
    ''' clause parsing.
    ''' </summary>
    Public Const cstrQueryStartMarker As String = "/*Query-Start*/"
    ''' <summary>
    ''' Holds one entry per enSqlParam and is created in Initialize; every clause property reads and
    ''' writes this shared list.
    ''' </summary>
    Private SQLpars As clSQLSplitParams

    ''' <summary>
    ''' SQL-Anweisungen, die vor dem Start der Query stehen, aber dennoch ausgegeben werden sollen
    ''' </summary>
    Private mstrIgnoredHeadBlock As String

    ''' <summary>
    ''' Filled only from the leading "-- option" lines of the input.
    ''' </summary>
    Private mdictMimevelOptions As New Dictionary(Of enMimevelSQLOptions, Boolean)

    ''' <summary>
    ''' The declared order matters twice: NextParam only looks for clauses that come later in this
    ''' order than the current one, and SQLOutputString emits clauses in this order, so input
    ''' clauses are expected to follow it.
    ''' </summary>
    Public Enum enSqlParam
        enDeclare
        enTransform
        enUpdate
        ''' <summary>
        ''' CTE : Common Table Expression
        ''' </summary>
        enWith
        enInsertInto
        enDelete
        enSelect
        enDistinct
        enFrom
        enWhere
        enGroupBy
        enHaving
        enLimit
        enUnion
        enOrderBy
        enPivot
    End Enum

    Public Enum enMimevelSQLOptions
        DisableAutoWhere
    End Enum

    ''' <summary>
    ''' Sorted by enSqlParam, so iterating the list gives enum order. The constructor creates one
    ''' empty entry per clause; adding a clause type twice would throw, because SortedList rejects
    ''' duplicate keys.
    ''' </summary>
    Public Class clSQLSplitParams
        Inherits SortedList(Of enSqlParam, clSQLSplitParam)

        Public Sub New()
            Add("DECLARE", enSqlParam.enDeclare, "")
            Add("TRANSFORM", enSqlParam.enTransform, "")
            Add("UPDATE", enSqlParam.enUpdate, "")
            Add("WITH", enSqlParam.enWith, "")
            Add("INSERT INTO", enSqlParam.enInsertInto, "")
            Add("DELETE", enSqlParam.enDelete, "")
            Add("SELECT", enSqlParam.enSelect, "")
            Add("DISTINCT", enSqlParam.enDistinct, "")
            Add("FROM", enSqlParam.enFrom, "")
            Add("WHERE", enSqlParam.enWhere, "")
            Add("GROUP BY", enSqlParam.enGroupBy, "")
            Add("HAVING", enSqlParam.enHaving, "")
            Add("LIMIT", enSqlParam.enLimit, "")
            Add("UNION", enSqlParam.enUnion, "")
            Add("ORDER BY", enSqlParam.enOrderBy, "")
            Add("PIVOT", enSqlParam.enPivot, "")
        End Sub

        ''' <summary>
        ''' Key holds the literal keyword text. It is the search pattern in NextParam and the clause
        ''' prefix in SQLOutputString, and its length decides where the clause body starts.
        ''' </summary>
        Public Sub Add(strKey As String, lType As enSqlParam, strValue As String)
            Dim oSQLParam = New clSQLSplitParam() With {
                .Index = lType,
                .Key = strKey,
                .Value = strValue
            }

            MyBase.Add(lType, oSQLParam)
        End Sub

        ''' <summary>
        ''' Value is the clause body without its keyword, e.g. "a, b" for "SELECT a, b".
        ''' </summary>
        Public Class clSQLSplitParam
            Public Key As String
            Public Index As enSqlParam
            Public Value As String
        End Class
    End Class

    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Parses at once; the parameterless constructor leaves all clauses empty until SQLInputString
    ''' or the clause properties are set.
    ''' </summary>
    Public Sub New(strSQL As String)
        Me.New()
        SQLInputString = strSQL
    End Sub

    Private Sub Initialize()
        SQLpars = New clSQLSplitParams()
    End Sub

    ''' <summary>
    ''' Write-only entry point that fills the clause slots; read the result back through the clause
    ''' properties or SQLOutputString.
    ''' </summary>
    Public WriteOnly Property SQLInputString As String
        Set(strSQL As String)

            ' Only the option lines at the very start are read, each as space-separated Key=Value
            ' pairs. "-- option DisableAutoWhere=on" sets the option to True, any other value such
            ' as "off" sets it to False, and unknown keys are ignored.
            If strSQL.Trim().StartsWithAnyOfCI({"-- option ", "--option "}) Then
                Dim strParams = strSQL.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim n = 0
                While strParams(n).Trim().StartsWithAnyOfCI({"-- option ", "--option "})
                    Dim strParts = strParams(n).Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                    For Each strPart In strParts
                        If strPart.Contains("=") Then
                            ' Splitting into at most two parts keeps a value that itself contains
                            ' "=" in one piece.
                            Dim strKeyValue = strPart.Split({"="c}, 2)
                            If strKeyValue.Length = 2 Then
                                If strKeyValue(0).EqualsCI(NameOf(enMimevelSQLOptions.DisableAutoWhere)) Then
                                    mdictMimevelOptions(enMimevelSQLOptions.DisableAutoWhere) = strKeyValue(1).EqualsCI("on")
                                End If
                            End If
                        End If
                    Next
                    n += 1
                End While
            End If

            Dim nn As Integer = strSQL.IndexOf(cstrQueryStartMarker)
            If nn > -1 Then
                mstrIgnoredHeadBlock = strSQL.Left(nn + cstrQueryStartMarker.Length)
                strSQL = strSQL.Substring(nn + cstrQueryStartMarker.Length)
            End If

            ' prüfen, ob die Abfrage eine CTE enthält
            ' per Regex das erste "WITH (....) AS (" finden
            Dim xCTEMatch = New Regex("\bWITH\b\s*.*\s*\bAS\b\s*\(", RegexOptions.IgnoreCase).Match(strSQL, 0)
            ' Match index plus length minus one is the "(" that opens the first CTE body. If no
            ' matching ")" is found, nothing is split off and the WITH text is parsed together
            ' with the rest.
            If xCTEMatch.Success Then
                Dim lEnd As Integer = FindMatchingClosingBracket(strSQL, xCTEMatch.Index + xCTEMatch.Length - 1)
                If lEnd > -1 Then
                    ' Text before WITH joins the head block, so it is still emitted ahead of the
                    ' clauses.
                    mstrIgnoredHeadBlock &= strSQL.Substring(0, xCTEMatch.Index)
                    ' suchen, ob es weitere CTEs gibt (nur durch **Komma** getrennt)
                    Do
                        ' When the loop exits, lEnd sits on the first non-blank character after
                        ' the last CTE body, which is where the main statement starts.
                        lEnd += 1
                        ' nach einer Whitespace vorspulen
                        While lEnd < strSQL.Length - 1 AndAlso Char.IsWhiteSpace(strSQL(lEnd))
                            lEnd += 1
                        End While

                        ' Zeichen an Stelle "lEnd" bekannt:
                        ' wenn Komma, dann weitersuchen,
                        ' alles Andere -> raus
                        If strSQL(lEnd) <> "," Then
                            Exit Do
                        End If
                        ' Finds the next "name AS (" after the comma. Its bracket partner becomes
                        ' the new end only if it lies further right; otherwise lEnd stays on the
                        ' comma and the next pass steps past it.
                        Dim match As Match = New Regex(",\s*(.*|\(.*?\))\s*\bAS\b\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Match(strSQL, lEnd)
                        If match.Success Then
                            Dim newEnd = FindMatchingClosingBracket(strSQL, match.Index + match.Length - 1)
                            If newEnd > lEnd Then
                                lEnd = newEnd
                            End If
                        End If
                    Loop

                    ' The offset 5 skips "WITH" plus one character. For "WITH a AS (SELECT 1)
                    ' SELECT * FROM a", the bracket closes at 19 and lEnd stops on the "S" at 21.
                    ' The WITH value becomes "a AS (SELECT 1)" and the remaining text is "SELECT *
                    ' FROM a".
                    SQLpars(enSqlParam.enWith).Value = strSQL.Substring(xCTEMatch.Index + 5, lEnd - 5 - xCTEMatch.Index).Trim()
                    strSQL = strSQL.Substring(lEnd).TrimStart()
                End If

            End If

            strSQL = mdDeEncode.FixCrLf(strSQL)

            ' The masked copy is built to keep each character at its index, so positions found in
            ' it are used to cut clause bodies out of strSQL itself.
            Dim strSearchAbleSql As String = GetSearchAbleString(strSQL)
            NextParam(strSearchAbleSql, strSQL, enSqlParam.enDeclare, -1)
            If Not String.IsNullOrWhiteSpace(SQLpars(enSqlParam.enDistinct).Value) AndAlso
               SQLpars(enSqlParam.enDistinct).Value <> "/**/" Then
                SQLpars(enSqlParam.enSelect).Value = SQLpars(enSqlParam.enDistinct).Value.Trim()
                SQLpars(enSqlParam.enDistinct).Value = "/**/"
            Else
                SQLpars(enSqlParam.enDistinct).Value = ""
            End If
            ' Runs after the DISTINCT move, so a "TOP n" at the start of the moved list is taken
            ' out as well.
            SQLSelectSplit()
        End Set
    End Property

    ''' <summary>
    ''' Also receives the whole text when NextParam finds no clause keyword at all.
    ''' </summary>
    Public Property SQLParameters As String
        Get
            Return SQLpars(enSqlParam.enDeclare).Value
        End Get
        Set(strDeclare As String)
            SQLpars(enSqlParam.enDeclare).Value = strDeclare
        End Set
    End Property

    Public Property SQLUpdate As String
        Get
            Return SQLpars(enSqlParam.enUpdate).Value
        End Get
        Set(strUpdate As String)
            SQLpars(enSqlParam.enUpdate).Value = strUpdate
        End Set
    End Property

    Public Property SQLInsertInto As String
        Get
            Return SQLpars(enSqlParam.enInsertInto).Value
        End Get
        Set(strInsertInto As String)
            SQLpars(enSqlParam.enInsertInto).Value = strInsertInto
        End Set
    End Property

    Public Property SQLDelete As String
        Get
            Return SQLpars(enSqlParam.enDelete).Value
        End Get
        Set(strDelete As String)
            SQLpars(enSqlParam.enDelete).Value = strDelete
        End Set
    End Property

    ''' <summary>
    ''' Stored without the TOP keyword. SQLOutputString never writes a LIMIT clause; it emits "TOP
    ''' n" right after SELECT and DISTINCT.
    ''' </summary>
    Public Property SQLLimit As String
        Get
            Return SQLpars(enSqlParam.enLimit).Value
        End Get
        Set(strLimit As String)
            SQLpars(enSqlParam.enLimit).Value = strLimit
        End Set
    End Property

    ''' <summary>
    ''' Setting this reruns SQLSelectSplit on the current SELECT text; the body is written out after
    ''' the keyword "WITH".
    ''' </summary>
    Public Property SQLWith As String
        Get
            Return SQLpars(enSqlParam.enWith).Value
        End Get
        Set(strWith As String)
            SQLpars(enSqlParam.enWith).Value = strWith
            SQLSelectSplit()
        End Set
    End Property

    ''' <summary>
    ''' Assigning a list that begins with "TOP n" moves n into SQLLimit via SQLSelectSplit.
    ''' </summary>
    Public Property SQLSelect As String
        Get
            Return SQLpars(enSqlParam.enSelect).Value
        End Get
        Set(strSelect As String)
            SQLpars(enSqlParam.enSelect).Value = strSelect
            SQLSelectSplit()
        End Set
    End Property

    Public Property SQLFrom As String
        Get
            Return SQLpars(enSqlParam.enFrom).Value
        End Get
        Set(strFrom As String)
            SQLpars(enSqlParam.enFrom).Value = strFrom
        End Set
    End Property

    Public Property SQLWhere As String
        Get
            Return SQLpars(enSqlParam.enWhere).Value
        End Get
        Set(strWhere As String)
            SQLpars(enSqlParam.enWhere).Value = strWhere
        End Set
    End Property

    Public Property SQLGroupBy As String
        Get
            Return SQLpars(enSqlParam.enGroupBy).Value
        End Get
        Set(strGroupBy As String)
            SQLpars(enSqlParam.enGroupBy).Value = strGroupBy
        End Set
    End Property

    Public Property SQLHaving As String
        Get
            Return SQLpars(enSqlParam.enHaving).Value
        End Get
        Set(strHaving As String)
            SQLpars(enSqlParam.enHaving).Value = strHaving
        End Set
    End Property

    Public Property SQLUnion As String
        Get
            Return SQLpars(enSqlParam.enUnion).Value
        End Get
        Set(strUnion As String)
            SQLpars(enSqlParam.enUnion).Value = strUnion
        End Set
    End Property

    Public Property SQLOrderBy As String
        Get
            Return SQLpars(enSqlParam.enOrderBy).Value
        End Get
        Set
            ' Removes only the first "order by", matched case-insensitively, because
            ' SQLOutputString adds the keyword itself; "ORDER BY a DESC" is stored as " a DESC".
            ' The 8 is the keyword's length.
            Dim nPos = value.IndexOfCI("order by")
            If nPos <> -1 Then
                value = value.Substring(0, nPos) & value.Substring(nPos + 8)
            End If
            SQLpars(enSqlParam.enOrderBy).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the head block first, then each non-empty clause on a new line as keyword, space and
    ''' body, in enSqlParam order. DISTINCT and LIMIT get no line of their own: with SELECT "a",
    ''' DISTINCT set and LIMIT "10", the line reads "SELECT DISTINCT TOP 10 a ".
    ''' </summary>
    Public ReadOnly Property SQLOutputString As String
        Get
            Dim strSQL As New StringBuilder

            If mdTools.IsNotEmpty(mstrIgnoredHeadBlock) Then strSQL.Append(mstrIgnoredHeadBlock)

            For Each lngKey In [Enum].GetValues(GetType(enSqlParam))
                Dim nKey = CType(lngKey, enSqlParam)
                Select Case nKey
                    Case enSqlParam.enDistinct, enSqlParam.enLimit
                        Continue For
                    Case Else
                        If Not String.IsNullOrEmpty(SQLpars(nKey).Value) Then
                            strSQL.AppendLine()
                            strSQL.Append(SQLpars(nKey).Key)
                            strSQL.Append(" "c)

                            If nKey = enSqlParam.enSelect Then
                                If Not String.IsNullOrEmpty(SQLpars(enSqlParam.enDistinct).Value) Then
                                    strSQL.Append("DISTINCT ")
                                End If

                                If Not String.IsNullOrEmpty(SQLpars(enSqlParam.enLimit).Value) Then
                                    strSQL.Append("TOP " & SQLpars(enSqlParam.enLimit).Value)
                                    strSQL.Append(" "c)
                                End If
                            End If

                            strSQL.Append(SQLpars(nKey).Value)
                            strSQL.Append(" "c)
                        End If
                End Select
            Next

            Return strSQL.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Splits a leading "TOP n" off the SELECT text into the LIMIT slot and trims what remains;
    ''' without "TOP " the text is only trimmed.
    ''' </summary>
    Private Sub SQLSelectSplit()
        Dim strRealSQL As String
        Dim lPos As Integer

        strRealSQL = SQLpars(enSqlParam.enSelect).Value
        If strRealSQL <> "" AndAlso strRealSQL.StartsWithCI("TOP ") Then
            Dim strParams = strRealSQL.Substring(4)
            ' The first space in the copy returned by StripChar gives a 1-based cut point in
            ' strParams. Text before it becomes the LIMIT value, and the text from it onward
            ' becomes the select list.
            strRealSQL = clStrUtil.StripChar(strParams, "0123456789", True)

            lPos = 1

            While mdToolsPrivate.Mid(strRealSQL, lPos, 1) <> " "
                lPos += 1
            End While

            SQLpars(enSqlParam.enLimit).Value = mdToolsPrivate.Left(strParams, lPos - 1).Trim()
            strRealSQL = mdToolsPrivate.Mid(strParams, lPos, Integer.MaxValue)
        End If

        SQLpars(enSqlParam.enSelect).Value = strRealSQL.Trim()
    End Sub

    ''' <summary>
    ''' Puts the new columns in front of the existing list, so existing "a" plus "b" gives "b, a".
    ''' An empty argument leaves a non-empty list unchanged. Assigning through SQLSelect reruns the
    ''' TOP extraction.
    ''' </summary>
    Public Sub AppendSQLSelect(strSelect As String)
        Dim strTmpSelect As String

        strTmpSelect = SQLSelect
        If strTmpSelect = "" Then
            strTmpSelect = strSelect
        Else
            If strSelect <> "" Then strTmpSelect = strSelect & ", " & strTmpSelect
        End If
        SQLSelect = strTmpSelect
    End Sub

    ''' <summary>
    ''' Combines conditions with AND. An empty current WHERE takes the argument as it is; otherwise
    ''' a blank argument is ignored. Current "a=1" plus "b=2 OR c=3" gives "(a=1) AND (b=2 OR c=3)",
    ''' and plus "b=2" gives "(a=1) AND b=2".
    ''' </summary>
    Public Sub AppendSQLWhere(strWhere As String)
        If SQLWhere = "" Then
            SQLWhere = strWhere
        Else
            If mdTypes.MakeText(strWhere).Trim() <> "" Then
                ' A line break after any text containing "--" keeps a trailing line comment from
                ' swallowing the ")" or "AND" that follows it.
                If strWhere.Contains("--") Then
                    strWhere &= vbCrLf
                End If
                If SQLWhere.Contains("--") Then
                    SQLWhere &= vbCrLf
                End If

                ' Only " OR " with a space on each side adds brackets around the new condition.
                If strWhere.ContainsCI(" OR ") Then
                    SQLWhere = "(" & SQLWhere & ") AND (" & strWhere & ")"
                Else
                    SQLWhere = "(" & SQLWhere & ") AND " & strWhere
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy in which comments, quoted literals and everything inside brackets become "-",
    ''' and CR, LF and tab become spaces, while the brackets themselves stay. For example, "SELECT
    ''' (SELECT 1) FROM 'x'" becomes "SELECT (--------) FROM ---". Only top-level keywords stay
    ''' visible for NextParam.
    ''' </summary>
    Public Shared Function GetSearchAbleString(strSQL As String) As String

        Dim strTmp As String
        Dim lLevel As Integer
        Dim lIsIn As Boolean

        Dim strReturn As New StringBuilder(strSQL.Length)

        lLevel = 0
        lIsIn = False

        ' erst /*..*/-Kommentare ersetzen
        Dim strTempSql = strSQL
        Dim lStart = 0

        Dim lCommentEnd As Integer
        Dim lDummyIdx = 0
        Dim colsOpenCloseCnt = New List(Of String)()

        If strTempSql.Contains("/*") AndAlso strTempSql.Contains("*/") Then
            While lStart < strTempSql.Length()
                lStart = strTempSql.IndexOf("/*", lStart)
                If lStart < 0 Then Exit While

                'Kommentare in strings ignorieren
                If IsInsideString(strTempSql, lStart) Then
                    lStart += 1
                Else
                    lCommentEnd = strTempSql.IndexOf("*/", lStart)
                    While IsInsideString(strTempSql, lCommentEnd)
                        lCommentEnd = strTempSql.IndexOf("*/", lCommentEnd)
                    End While
                    strTempSql = strTempSql.Substring(0, lStart) & "{" & lDummyIdx & "}" & If(lCommentEnd > 0, strTempSql.Substring(lCommentEnd), String.Empty)
                    colsOpenCloseCnt.Add(CreateDummyComment(lCommentEnd - lStart))
                    lDummyIdx += 1
                End If
            End While
        End If

        Dim strTmpCmnt As String

        If strTempSql.Contains("--") Then
            lStart = 0
            While lStart < strTempSql.Length()
                lStart = strTempSql.IndexOf("--", lStart)
                If lStart < 0 Then Exit While

                If IsInsideString(strTempSql, lStart) Then
                    ' Inside a literal, the search resumes at the next quote, which closes the
                    ' literal, or at the last index if there is none.
                    lStart = strTempSql.IndexOf("'"c, lStart)
                    If lStart = -1 Then lStart = strTempSql.Length() - 1
                Else
                    ' A line comment runs up to the next CRLF or to the end of the text; the CRLF
                    ' itself stays.
                    lCommentEnd = strTempSql.IndexOf(vbCrLf, lStart)

                    If lCommentEnd = -1 Then
                        lCommentEnd = strTempSql.Length()
                    Else
                        'Kommentare in strings ignorieren
                        While IsInsideString(strTempSql, lCommentEnd)
                            lCommentEnd = strTempSql.IndexOf(vbCrLf, lCommentEnd + 1)
                        End While
                    End If

                    strTmpCmnt = strTempSql.Substring(lStart, If(lCommentEnd > 0, lCommentEnd - lStart, 0))
                    strTempSql = strTempSql.Substring(0, lStart) & "{" & lDummyIdx & "}" & If(lCommentEnd > 0, strTempSql.Substring(lCommentEnd), String.Empty)
                    ' The comment text may still hold "{n}" placeholders from block comments, so
                    ' it is formatted first to get the length it will have once every placeholder
                    ' is expanded.
                    colsOpenCloseCnt.Add(CreateDummyComment(String.Format(strTmpCmnt, colsOpenCloseCnt.ToArray()).Length))
                    lDummyIdx += 1
                End If
            End While
        End If

        ' Expands every placeholder into its dash string.
        strTempSql = String.Format(strTempSql, colsOpenCloseCnt.ToArray())

        ' lLevel counts open brackets outside literals, and lIsIn flags a quoted literal. A quote
        ' toggles lIsIn and is masked itself, and any other character is masked while either one
        ' is active.
        For Each strTmp In strTempSql
            If strTmp = vbCr OrElse
               strTmp = vbLf OrElse
               strTmp = vbTab Then
                strTmp = " "
            End If

            If strTmp = "'" Then
                lIsIn = Not lIsIn
                strTmp = "-"
            ElseIf strTmp = "(" Then
                If Not lIsIn Then
                    lLevel += 1
                End If
            ElseIf strTmp = ")" Then
                If Not lIsIn Then
                    lLevel -= 1
                End If
            ElseIf lLevel <> 0 OrElse lIsIn Then

                strTmp = "-"

            End If

            strReturn.Append(strTmp)
        Next

        Return strReturn.ToString()

    End Function

    ''' <summary>
    ''' Builds nLength dashes, or an empty string for zero; a negative length throws.
    ''' </summary>
    Private Shared Function CreateDummyComment(nLength As Integer) As String
        Dim strReturn As String = String.Empty

        If nLength < 0 Then
            Throw New ArgumentException("Length must be greater than 0")
        End If

        For nCnt = 0 To nLength - 1
            strReturn &= "-"
        Next
        Return strReturn
    End Function

    ''' <summary>
    ''' startIdx should point at the "(" to match, and literals and comments are skipped by
    ''' MiniLexer. Returns Position minus one, the ")" that brings the count back to zero, or -1 if
    ''' the text ends first. For "x (a(b)) y" with startIdx 2, the result is 7.
    ''' </summary>
    Public Shared Function FindMatchingClosingBracket(strSQL As String, startIdx As Integer) As Integer
        Dim nBrackets = 0

        Dim oMiniLexer = New MiniLexer(strSQL, startIdx, strSQL.Length())

        While Not oMiniLexer.EOF
            Select Case oMiniLexer.NextChar(True, False)
                Case AscW("(")
                    nBrackets += 1
                Case AscW(")")
                    nBrackets -= 1
                    If nBrackets = 0 Then
                        Return oMiniLexer.Position() - 1
                    End If
            End Select
        End While

        Return -1
    End Function

    ''' <summary>
    ''' Scans from the start up to, but not including, nIdx and toggles on every quote, so an odd
    ''' number of quotes before nIdx means inside. Comments are skipped only while outside a
    ''' literal, and a negative nIdx gives False.
    ''' </summary>
    Public Shared Function IsInsideString(strSQL As String, nIdx As Integer) As Boolean
        Dim bInside = False
        Dim oMiniLexer = New MiniLexer(strSQL, 0, nIdx)

        While Not oMiniLexer.EOF
            If oMiniLexer.NextChar(False, bInside) = AscW("'") Then
                bInside = Not bInside
            End If
        End While

        Return bInside
    End Function

    ''' <summary>
    ''' Recursive clause splitter. From just past the current keyword, it tries each later clause
    ''' type in enum order and takes the first type that occurs anywhere after that point, not the
    ''' nearest match. The recursion fills the later clauses first; the current clause then gets the
    ''' real text between its keyword and the one found. The outermost call (lPos -1) stores nothing
    ''' for the text before its first keyword.
    ''' </summary>
    Private Sub NextParam(strSQL As String, strRealSQL As String, lType As enSqlParam, lPos As Integer)
        Dim lParam As enSqlParam
        Dim lStart As enSqlParam
        Dim newpos As Integer
        Dim lNewParam As Integer
        Dim oMatch As Match

        If lPos >= 0 Then
            ' "GROUP BY" at 20 gives newpos 29: the key length plus one separating character.
            newpos = lPos + SQLpars(lType).Key.Length + 1
            lStart = lType + 1
        Else
            newpos = 0
            lStart = enSqlParam.enDeclare
        End If

        ' WITH is handled earlier in SQLInputString and is never searched for here.
        For lParam = lStart To enSqlParam.enPivot
            If lParam = enSqlParam.enWith Then
                Continue For
            End If

            ' A keyword at the very end of the text leaves its slot unassigned.
            If newpos > strSQL.Length Then
                Return
            End If

            '' da nach '\b' gesucht wird, wird dieser Code auch für VB.NET-Schlüsselwortkollisionen, z.B. Select, Where oder Order geschützt.
            oMatch = New Regex("\b" + UCase(SQLpars(lParam).Key) + "\b", RegexOptions.IgnoreCase).Match(strSQL, newpos)

            ' Each new search starts one key length past the rejected match.
            While IsInsideString(strSQL, oMatch.Index) AndAlso oMatch.Success
                'Nach Schlüsselwort in Strings ignorieren und weitersuchen.'
                oMatch = New Regex("\b" + UCase(SQLpars(lParam).Key) + "\b", RegexOptions.IgnoreCase).Match(strSQL, oMatch.Index + SQLpars(lParam).Key.Length)
            End While

            If oMatch.Success Then
                ' The rejected keyword type is not searched for again; the loop moves on to the
                ' next clause type.
                If oMatch.Index > 1 AndAlso
                   strSQL(oMatch.Index - 1) = "*"c AndAlso
                   strSQL(oMatch.Index - 2) = "/"c Then
                    'Schlüsselwort direkt nach Kommentarbeginn ignorieren
                Else
                    lNewParam = oMatch.Index

                    NextParam(strSQL, strRealSQL, lParam, lNewParam)
                    If lPos < 0 Then
                        Return
                    End If

                    ' For "SELECT a FROM t WHERE x = 1": WHERE gets "x = 1" (from index 22 to the
                    ' end), FROM gets "t" (from 14 up to 16), and SELECT gets "a" (from 7 up to
                    ' 9).
                    SQLpars(lType).Value = strRealSQL.Substring(newpos, lNewParam - newpos).Trim()

                    Return
                End If
            End If

        Next

        ' No later clause was found, so the body runs to the end of the text.
        SQLpars(lType).Value = strRealSQL.Substring(newpos).Trim()

    End Sub

    Friend Shared Sub DoUnitTests()
    End Sub

    ''' <summary>
    ''' Parses originalSql, then reduces both the output and the expected text to one line with
    ''' single spaces before comparing them case-insensitively. Without an expected text, the
    ''' trimmed input is expected back.
    ''' </summary>
    Private Shared Sub DoUnitTest(originalSql As String, Optional expectedResultSql As String = Nothing)
        If expectedResultSql Is Nothing Then expectedResultSql = originalSql.Trim()
        Dim sqlSplit = New clSQLSplit(originalSql)
        Dim resultSql = sqlSplit.SQLOutputString.Trim().Replace(vbCrLf & " " & vbCrLf, vbCrLf).Replace(vbTab, " ").Replace(vbCrLf, " ").Replace(vbCr, "").Replace(vbLf, " ").RegexReplace("  +", " ")
        expectedResultSql = expectedResultSql.Replace(vbCrLf & " ", vbCrLf).Replace(vbTab, " ").Replace(vbCrLf, " ").Replace(vbCr, "").Replace(vbLf, " ").RegexReplace(" +", " ")
        resultSql.EqualsCI(expectedResultSql)
    End Sub

    ''' <summary>
    ''' Returns False for any option that did not appear in the input's option lines.
    ''' </summary>
    Public Function CheckMimevelOption(nOption As enMimevelSQLOptions) As Boolean
        If mdictMimevelOptions.ContainsKey(nOption) Then
            Return mdictMimevelOptions(nOption)
        Else
            Return False
        End If
    End Function

    Public Class MiniLexer
        Friend LastChar As Char = vbNullChar, CurChar As Char = vbNullChar
        Private mstrSql As String
        Private mnLimit As Integer
        Private mnPos As Integer = 0

        Public Sub New(strSql As String, nStart As Integer, nLimit As Integer)
            mnPos = nStart
            mstrSql = strSql
            ' The limit is clamped to the string length; a limit at or below nStart makes EOF true
            ' from the start.
            mnLimit = Math.Min(nLimit, strSql.Length)
        End Sub

        Friend Function NextChar(bSkipString As Boolean, bInsideString As Boolean) As Integer
            If EOF Then Return -1

            AdvanceToNextChar()

            If CurChar = "'" AndAlso bSkipString Then
                If Not SkipUntil("'") Then
                    Return -1
                End If
            End If

            If CurChar = "-"c AndAlso LastChar = "-"c AndAlso Not bInsideString Then
                If Not SkipUntil(vbLf) Then
                    Return -1
                End If
            ElseIf CurChar = "*"c AndAlso LastChar = "/"c AndAlso Not bInsideString Then
                If Not SkipUntil("*/") Then
                    Return -1
                End If
            End If

            Return AscW(CurChar)
        End Function

        ''' <summary>
        ''' Returns True once the marker has been consumed, leaving the position just past it; for a
        ''' two-character marker, LastChar and CurChar must match it together.
        ''' </summary>
        Friend Function SkipUntil(strEndMarker As String) As Boolean
            While Not EOF
                AdvanceToNextChar()

                If strEndMarker.Length = 1 Then
                    If CurChar = strEndMarker(0) Then
                        Return True
                    End If
                Else
                    If CurChar = strEndMarker(1) AndAlso LastChar = strEndMarker(0) Then
                        Return True
                    End If
                End If
            End While
            Return False
        End Function

        Friend ReadOnly Property EOF As Boolean
            Get
                Return (mnPos >= mnLimit)
            End Get
        End Property

        ''' <summary>
        ''' Index of the next unread character, one past CurChar.
        ''' </summary>
        Public ReadOnly Property Position As Integer
            Get
                Return mnPos
            End Get
        End Property

        Friend Sub AdvanceToNextChar()
            If Not EOF Then
                LastChar = CurChar
                CurChar = mstrSql(mnPos)
                mnPos += 1
            End If
        End Sub

    End Class

End Class
