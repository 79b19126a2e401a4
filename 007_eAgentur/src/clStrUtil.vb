Option Explicit On
Imports System.Text.RegularExpressions
''' <summary>
''' Hilfsklasse für Strings und Operationen bezogen auf Strings (Arrays...)
''' </summary>
''' <remarks></remarks>
Public Class clStrUtil

    Public ReadOnly Property AlignLeft() As enAlignment
        Get
            Return enAlignment.enAlignLeft
        End Get
    End Property

    Public ReadOnly Property AlignCenter() As enAlignment
        Get
            Return enAlignment.enAlignCenter
        End Get
    End Property

    Public ReadOnly Property AlignRight() As enAlignment
        Get
            Return enAlignment.enAlignRight
        End Get
    End Property

    ''' <summary>
    ''' enthält die Ausrichtung des Strings innerhalb dieses String-Segments
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enAlignment
        enAlignLeft     'linksbündig
        enAlignCenter   'zentriert
        enAlignRight    'Rechtsbündig, mit führenden Leerzeichen auffüllen
    End Enum

    ''' <summary>
    ''' Kürze oder fülle einen einen Text bis auf die vorgegebene Länge
    ''' </summary>
    ''' <param name="strText">Text egal welchen Typs, Nothing wird als Leerstring behandelt</param>
    ''' <param name="strFiller">Einzelnes Zeichen zum zum Auffüllen</param>
    ''' <param name="nLength">Länge des Textes inkl Auffüllzeichen</param>
    ''' <param name="nAlignment">Ausrichtung des Strings innerhalb dieses Segments</param>
    ''' <param name="bTrimToLength">bei True wird ein zu langer String auf die Länge abgeschnitten</param>
    ''' <remarks>Bsp FixedLen(sName,SP, 15, clStrUtil.enAlignment.enAlignLeft)</remarks>
    ''' <version>0.4.2.2</version>
    Public Shared Function FixedLen(ByVal strText As Object, ByVal strFiller As String, ByVal nLength As Integer, _
                                    Optional ByVal nAlignment As enAlignment = enAlignment.enAlignRight, Optional ByVal bTrimToLength As Boolean = True) As String

        Dim strResult As String = CStr(If(strText, String.Empty))

        ' With bTrimToLength False an overlong text comes back unchanged and longer than nLength.
        ' When cutting, left alignment keeps the start of the text and right alignment keeps the
        ' end.
        If strResult.Length > nLength Then
            If bTrimToLength Then
                Select Case nAlignment
                    Case enAlignment.enAlignLeft
                        strResult = mdToolsPrivate.Left(strResult, nLength)
                    Case enAlignment.enAlignRight
                        strResult = mdToolsPrivate.Right(strResult, nLength)
                    Case Else
                        strResult = mdToolsPrivate.Mid(strResult, (strResult.Length - nLength) \ 2, nLength)
                End Select
            End If

        End If
        FixedLen = strResult
        If strResult.Length < nLength Then
            'Auffüllen
            strFiller = mdToolsPrivate.Left(strFiller, 1)
            Select Case nAlignment
                Case enAlignment.enAlignLeft
                    FixedLen = strResult & New String(strFiller(0), nLength - strResult.Length)
                Case enAlignment.enAlignRight
                    FixedLen = New String(strFiller(0), nLength - strResult.Length) & strResult
                Case Else
                    ' Centred padding puts the rounded-down half on the left and the rest on the
                    ' right, so "ab" padded to 7 gets two fillers before and three after.
                    FixedLen = New String(strFiller(0), (nLength - strResult.Length) \ 2) & strResult
                    FixedLen = FixedLen & New String(strFiller(0), nLength - FixedLen.Length)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Teile einen String in Feldern. 
    ''' Format standadisert nach RFC4180
    ''' </summary>
    ''' <param name="strLine">Dsv-Zeile</param>
    ''' <param name="strDelims">Trennzeichen</param>
    ''' <param name="strQuote">Quote-Zeichen</param>
    ''' <param name="strFirstElement">1. Element (falls der Trenner bereits gelesen (konsumiert) worden ist)</param>
    ''' <returns>Felder</returns>
    ''' <remarks>https://stackoverflow.com/questions/12970284/split-dynamic-delimiter-upon-a-string</remarks>
    Public Shared Function SplitWithDelimAndQuote(ByVal strLine As String, ByVal strDelims As String, ByVal strQuote As String, _
                                                  Optional ByVal strFirstElement As String = Nothing) As String()

        Dim oRegEx As Regex
        If strLine Is Nothing Then Return New String() {}
        If String.IsNullOrEmpty(strQuote) Then
            'unterstützung für falsches Format
            '2020-02-27, Klammer war nicht korrekt: [^\r\n]*) abgelöst durch [^\r\n]*
            oRegEx = New Regex("((?<field>[^" & strDelims & "\r\n]*))([" & strDelims & "]|(?<rowbreak>\r\n|\n|$))")
        Else
            ' strDelims and strQuote are placed inside character classes without escaping, so
            ' characters such as ], \, ^ or - change the pattern instead of being taken literally.
            oRegEx = New Regex("((?<field>[^" & strQuote & strDelims & "\r\n]*)|" & strQuote & _
                    "(?<field>([^" & strQuote & "]|" & strQuote & strQuote & ")*)" & strQuote & ")([" & strDelims & "]|(?<rowbreak>\r\n|\n|$))")
            'RFC4180:
            '    (?<rowbreak>\r\n|\n)
            'Alle Aussagen gelten für CRLF-terminated files.
            'Andernfalls LF-terminated files
            '2020-04-24, ist ein Problem bei allen CRLF-terminied Files in denen keine Leerzeichen auftauchen
            'deshalb in [^\r\n]*) bzw [^\r\n]*|auch \r und \n ausschließen
            '!Aber im Bereich   ([^"")*)" + strQuote + ")    dürfen sie wieder verwendet werden.
        End If
        SplitWithDelimAndQuote = SplitWithDelimAndQuote(strLine, oRegEx, strQuote, strFirstElement)

    End Function

    ''' <summary>
    ''' Teile einen String in Feldern. 
    ''' </summary>
    ''' <param name="strLine">Dsv-Zeile</param>
    ''' <param name="oRegEx">Regularexpression zum Parsen der Zeile</param>
    ''' <param name="strQuote">Quote-Zeichen</param>
    ''' <param name="strFirstElement">1. Element (falls der Trenner bereits gelesen (konsumiert) worden ist)</param>
    ''' <returns>Felder</returns>
    ''' <remarks>https://stackoverflow.com/questions/12970284/split-dynamic-delimiter-upon-a-string</remarks>
    Public Shared Function SplitWithDelimAndQuote(ByVal strLine As String, _
                                                         ByVal oRegEx As Regex, _
                                                         Optional ByVal strQuote As String = """", _
                                                         Optional ByVal strFirstElement As String = Nothing) As String()

        ' Trimming removes leading and trailing whitespace before matching, so with a tab
        ' delimiter trailing empty fields are lost. strLine must not be Nothing here, because only
        ' the other overload checks for it.
        Dim oMatches As MatchCollection = oRegEx.Matches(strLine.Trim)
        Dim nOffset As Integer = mdToolsPrivate.IIf(strFirstElement Is Nothing, 0, 1)
        ' The array has one slot fewer than matches plus offset, because the pattern also matches
        ' an empty field at the very end of the string. For "a;b" there are three matches and two
        ' fields, and an empty line gives an empty array.
        Dim strElements(oMatches.Count + nOffset - 2) As String

        If strFirstElement IsNot Nothing Then strElements(0) = strFirstElement

        For Each oMatch As Match In oMatches
            If nOffset = strElements.Length Then Exit For
            If oMatch.Groups.Count > 0 Then
                strElements(nOffset) = CType(oMatch.Groups("field"), Capture).Value
                If strElements(nOffset) IsNot Nothing AndAlso Not String.IsNullOrEmpty(strQuote) Then
                    ' Doubled quotes are collapsed in every field, including unquoted ones.
                    strElements(nOffset) = strElements(nOffset).Replace(strQuote & strQuote, strQuote)
                End If
                nOffset += 1
            End If
        Next

        Return strElements

    End Function


    ''' <summary>
    ''' Ersetzt str. Case sensitiv. Inkrementelle Suche, wie von VB6 bekannt
    ''' </summary>
    ''' <param name="str"></param>
    ''' <param name="strToReplace">Suchstring</param>
    ''' <param name="strReplacement">Ersatzstring</param>
    ''' <returns></returns>
    ''' <remarks>Nach http://www.codeproject.com/KB/string/StringReplace.aspx</remarks>
    ''' <version>3.7.4.6 | 03.01.2008</version>
    Public Shared Function [Replace](ByVal str As String, ByVal strToReplace As String, ByVal strReplacement As String) As String
        ' Nothing or empty input returns an empty string, never Nothing.
        If String.IsNullOrEmpty(str) Then Return String.Empty
        If String.IsNullOrEmpty(strToReplace) Then Return str

        Dim index As Integer = 0

        Dim iFound As Integer = str.IndexOf(strToReplace, StringComparison.Ordinal)
        Dim result As New Text.StringBuilder

        ' The search resumes after the inserted replacement, so matches never overlap and a
        ' replacement containing the search text cannot loop. Replace("aaa", "aa", "b") gives
        ' "ba".
        While iFound >= 0
            result.Append(str.Substring(index, iFound - index))
            result.Append(strReplacement)

            index = iFound + strToReplace.Length
            iFound = str.IndexOf(strToReplace, index, StringComparison.Ordinal)
        End While

        result.Append(str.Substring(index))

        Return result.ToString
    End Function

    ''' <summary>
    ''' Ersetzt paarweise: Suchstring, Ersatzstring, Suchstring, Ersatzstring, ...
    ''' Fehlt zum letzten Suchstring der Ersatzstring, wird er entfernt.
    ''' </summary>
    ''' <param name="str"></param>
    ''' <param name="arrReplace"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function [Replace](ByVal str As String, ByVal ParamArray arrReplace() As String) As String
        If String.IsNullOrEmpty(str) Then Return String.Empty

        ' Pairs are applied in order, each on the result of the previous one, so a later pair also
        ' sees text inserted by an earlier one. An empty search string skips its pair.
        For i As Integer = 0 To arrReplace.GetUpperBound(0) Step 2
            If Not String.IsNullOrEmpty(arrReplace(i)) Then
                str = Replace(str, arrReplace(i), If(i < arrReplace.GetUpperBound(0), arrReplace(i + 1), ""))
            End If
        Next

        Return str
    End Function

    ''' <summary>
    ''' Löscht alle Leerräume aus dem String
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <version>2.1.4.0 | 21.08.2006</version>
    ''' <history></history>
    Public Shared Function StripSpaces(ByVal strText As String) As String
        ' Only the space character is removed; tabs and line breaks stay.
        Return Replace(strText, " ", "")
    End Function

    ''' <summary>
    ''' Ersetze alle Zeichen, die nicht in strAllowedChars enthalten sind mit einem Leerzeichen
    ''' </summary>
    ''' <param name="str">String aus dem Zeichen entfernt oder ersetzt werden sollen</param>
    ''' <param name="strAllowedChars">Erlaubte Zeichen</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <version>2.1.3.2 | 04.07.2005</version>
    Public Shared Function StripChar(ByVal str As String, ByVal strAllowedChars As String, Optional ByVal bReplacementWithSpace As Boolean = True) As String

        Dim sbResult As New Text.StringBuilder

        ' str must not be Nothing. When bReplacementWithSpace is False, disallowed characters are
        ' dropped instead of replaced.
        For i As Integer = 0 To str.Length - 1
            If InStr(1, strAllowedChars, str(i)) > 0 Then
                sbResult.Append(str(i))
            ElseIf bReplacementWithSpace Then
                sbResult.Append(" "c)
            End If
        Next

        Return sbResult.ToString

    End Function
    ''' <summary>
    ''' Trimme strText, auch für nicht-Blank-Characters
    ''' </summary>
    ''' <param name="str">Wert, der getrimmt werden soll.
    ''' Für Nothing oder DBNull wird ein Leerstring retourniert!
    ''' </param>
    ''' <returns>Getrimmter String</returns>
    ''' <remarks>str kann auch ein Integer oder DateTime-Wert sein, er wird in einen String konvertiert.
    ''' Entfernt werden am Anfang und Ende alle Zeichen bis einschließlich Leerzeichen (Code 32) sowie das geschützte Leerzeichen (Code 160).
    ''' </remarks>
    ''' <version>0.1.2.4 | 02.02.2006</version>
    Public Shared Function Trim(ByVal str As Object) As String

        If IsDBNull(str) OrElse str Is Nothing Then Return String.Empty
        If TypeOf str Is String AndAlso String.IsNullOrEmpty(DirectCast(str, String)) Then Return String.Empty

        ' Numbers and dates are converted with CStr, which follows the current culture.
        Dim input As String = CStr(str)
        Dim len As Integer = input.Length

        Dim st As Integer = 0
        Dim ed As Integer = len - 1
        Dim chr As UInt16

        'Start bestimmen
        While (st < len)
            chr = Convert.ToUInt16(input(st))
            If (chr < 0 OrElse chr > 32) AndAlso chr <> 160 Then
                Exit While
            End If
            st += 1
        End While

        'Ende bestimmen
        If st < len Then
            ' ed cannot pass st because input(st) is already known to be non-blank, so at least
            ' one character remains.
            While (ed > st)
                chr = Convert.ToUInt16(input(ed))
                If (chr < 0 OrElse chr > 32) AndAlso chr <> 160 Then
                    Exit While
                End If
                ed -= 1
            End While

            'get
            If st > 0 OrElse ed < len - 1 Then
                Return input.Substring(st, ed - st + 1)
            End If

            ' The same instance is returned when nothing was trimmed. For example, " " & vbTab &
            ' "ab" & ChrW(160) gives "ab".
            Return input
        Else
            'Leerstring
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Get the SoundEX of a given string
    ''' </summary>
    ''' <param name="strName">string that should be estimated</param>
    ''' <returns>SoundEX of the string</returns>
    ''' <remarks>Use SoundEX(s) = SoundEX(t) for comparison</remarks>
    Public Shared Function SoundEX(ByVal strName As String) As String
        ' strName must hold at least one character, because strName(0) is read without a check.
        Dim S As New System.Text.StringBuilder, C As Char = "", precC As Char = ""
        strName = UCase(strName)
        ' ß must become S before the street check so that "Straße" also shortens to "STR".
        strName = Replace(strName, "ß", "S")
        strName = Replace(strName, "STRASE", "STR")
        Select Case strName(0)
            ' Umlauts are mapped to plain vowels only for the first letter.
            Case "Ä"c : S.Append("A"c)
            Case "Ö"c : S.Append("O"c)
            Case "Ü"c : S.Append("U"c)
            Case Else : S.Append(strName(0))
        End Select
        For i As Integer = 1 To strName.Length - 1
            ' Characters without a code (vowels, H, W, Y, umlauts after the first letter) leave C
            ' unchanged, so they neither appear nor separate equal codes. "Meier" and "Mayer" both
            ' give "M6", and "Schmidt" and "Schmitt" both give "S253". The result is not cut or
            ' padded to a fixed length.
            Select Case (strName(i))
                Case "B"c, "F"c, "P"c, "V"c
                    C = "1"c
                Case "C"c, "G"c, "J"c, "K"c, "Q"c, "S"c, "X"c, "Z"c
                    C = "2"c
                Case "D"c, "T"c
                    C = "3"c
                Case "L"c
                    C = "4"c
                Case "M"c, "N"c
                    C = "5"c
                Case "R"c
                    C = "6"c
            End Select
            ' The first letter is never compared, so "Pfeiffer" gives "P16" and keeps the 1 for
            ' the F right after the P.
            If precC <> C Then
                S.Append(C)
            End If
            precC = C
        Next
        Return S.ToString()
    End Function

    ''' <summary>
    ''' Bricht einen Text in Zeilen der gewünschten Länge um
    ''' </summary>
    ''' <param name="input">String in dem der Umbruch ausgeführt werden soll</param>
    ''' <param name="nLineLength">Zeilenlänge</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Enthält der Text kein Leerzeichen, wird er in Stücke der Zeilenlänge gekappt.
    ''' </remarks>
    Public Shared Function WordWrap(ByVal input As String, ByVal nLineLength As Integer) As List(Of String)
        WordWrap = New List(Of String)

        ' nLineLength must be positive. "ABCDEFG" with length 3 gives "ABC", "DEF", "G", and an
        ' empty input gives an empty list.
        If Not input.Contains(" ") Then
            'Kein Leerzeichen --> kein Wortumbruch --> nur kappen
            Dim n As Integer = 0
            While n < input.Length
                WordWrap.Add(input.Substring(n, Math.Min(nLineLength, input.Length - n)))
                n += nLineLength
            End While
            Exit Function
        End If

        Dim words As String() = input.Split(CType(" ", Char))
        Dim line As String = ""

        For Each word As String In words
            ' line carries a trailing space, so this length equals the joined line with one
            ' separating space. A word longer than nLineLength is not cut.
            If (line + word).Length > nLineLength Then
                WordWrap.Add(line.Trim())
                line = ""
            End If

            line += String.Format("{0} ", word)
        Next

        If line.Length > 0 Then
            WordWrap.Add(line.Trim())
        End If
    End Function

    ''' <summary>
    ''' Replace variables in a string
    ''' </summary>
    ''' <param name="input">Input string</param>
    ''' <param name="GetValue">Function that gets the value for a certain variable</param>
    ''' <returns></returns>
    Public Shared Function ReplaceVariables(ByVal input As String, ByVal GetValue As Func(Of String, String)) As String
        ' The lazy match takes the shortest span between percent signs, so "%A%B%" replaces only
        ' %A% and leaves "B%". Names cannot span a line break.
        Return System.Text.RegularExpressions.Regex.Replace(
        input,
        "%(.+?)%",
        Function(m) GetValue(m.Groups(1).Value))
    End Function

    ''' <summary>
    ''' Replace environment variables in a string
    ''' </summary>
    ''' <param name="input">Input string</param>
    ''' <returns></returns>
    Public Shared Function ReplaceEnvVariables(ByVal input As String) As String
        ' Variables that are not set give Nothing and are replaced by an empty string.
        Return ReplaceVariables(input, Function([var]) Environment.GetEnvironmentVariable([var]))
    End Function

End Class
