' Works in one left-to-right pass over regex tokens, appending each to a StringBuilder after
' deciding whether it is whitespace, a keyword or a listed name. The only state carried between
' tokens is the previous word, which keeps compound joins on one line. Line breaks are inserted by
' trimming trailing spaces off the text built so far.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.garveLin.Net.Tools

    ''' <summary>
    ''' Formatiert SQL-Text: Schlüsselwörter groß, bekannte Tabellen- und Feldnamen in ihrer Schreibweise,
    ''' Leerraum zusammengefasst und die Hauptklauseln auf eigenen Zeilen. Texte in Anführungszeichen und
    ''' Kommentare bleiben unverändert.
    ''' </summary>
    Public Class SQLBeautyfier

        ''' <summary>
        ''' Alternatives are tried in order. Quoted strings with doubled quotes, double-quoted and
        ''' bracketed names, and both comment forms become single tokens before \w+ could split
        ''' them; anything else is one character.
        ''' </summary>
        Private Shared ReadOnly moTokens As New Regex("'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]|--[^\n]*|/\*[\s\S]*?\*/|\w+|\s+|.")

        Private Shared ReadOnly mcolKeywords As New HashSet(Of String)({"SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "IS", "NULL", "AS", "ON",
            "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "GROUP", "BY", "ORDER", "HAVING", "UNION", "ALL", "DISTINCT", "TOP",
            "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE", "CASE", "WHEN", "THEN", "ELSE", "END", "LIKE", "BETWEEN", "EXISTS",
            "ASC", "DESC", "LIMIT", "OFFSET", "WITH"})

        ''' <summary> Schlüsselwörter, vor denen eine neue Zeile beginnt. </summary>
        Private Shared ReadOnly mcolClauses As New HashSet(Of String)({"SELECT", "FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "JOIN",
            "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "SET", "VALUES"})

        Public Function Beautify(strSQL As String, colNames As IEnumerable(Of String)) As String
            ' The lookup ignores case, so kunde is written as Kunde if that spelling is listed. A
            ' later duplicate overrides an earlier one.
            Dim dicNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each strName As String In colNames
                If strName IsNot Nothing Then dicNames(strName) = strName
            Next

            Dim colTokens As List(Of String) = moTokens.Matches(If(strSQL, "")).Cast(Of Match).Select(Function(m) m.Value).ToList
            Dim sb As New StringBuilder
            Dim strPrevWord As String = ""
            For nIndex As Integer = 0 To colTokens.Count - 1
                Dim strToken As String = colTokens(nIndex)
                If strToken.Trim.Length = 0 Then
                    ' A whitespace run becomes one space, with none at the start or right after a
                    ' line break: "a \n\t b" gives "a b".
                    If sb.Length > 0 AndAlso sb(sb.Length - 1) <> ControlChars.Lf Then sb.Append(" "c)
                    Continue For
                End If

                Dim strUpper As String = strToken.ToUpperInvariant
                If mcolKeywords.Contains(strUpper) Then
                    ' JOIN nach INNER/LEFT/... und LEFT(...) als Funktion beginnen keine Zeile.
                    Dim strNext As String = colTokens.Skip(nIndex + 1).FirstOrDefault(Function(t) t.Trim.Length > 0)
                    ' This keeps LEFT(name, 3) inline as a function.
                    Dim bFunction As Boolean = strNext = "("
                    ' In LEFT OUTER JOIN only LEFT starts a new line.
                    Dim bAfterJoinPrefix As Boolean = strUpper.IsAnyOf("JOIN", "OUTER") AndAlso strPrevWord.IsAnyOf("INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER")
                    If mcolClauses.Contains(strUpper) AndAlso Not bFunction AndAlso Not bAfterJoinPrefix AndAlso sb.Length > 0 Then
                        Dim strSoFar As String = sb.ToString.TrimEnd(" "c)
                        sb.Clear().Append(strSoFar)
                        ' After a line comment the text already ends with a line break, so no
                        ' second one is added.
                        If Not strSoFar.EndsWith(ControlChars.Lf) Then sb.Append(vbCrLf)
                    End If
                    strToken = strUpper
                ElseIf dicNames.ContainsKey(strToken) Then
                    strToken = dicNames(strToken)
                End If

                sb.Append(strToken)
                ' Ein Zeilenkommentar endet mit der Zeile, sonst würde der folgende Text mit auskommentiert.
                If strToken.StartsWith("--") Then sb.Append(vbCrLf)
                ' Only word tokens update strPrevWord. Whitespace tokens never reach this point,
                ' so in "INNER  JOIN" the previous word is still INNER.
                If Char.IsLetterOrDigit(strToken(0)) OrElse strToken(0) = "_"c Then strPrevWord = strUpper
            Next
            ' Trim drops the line break that a final line comment appended.
            Return sb.ToString.Trim
        End Function

    End Class

End Namespace
