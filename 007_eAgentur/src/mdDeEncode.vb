' Converts text between plain form and XML-entity form for the database and the middleware,
' doubles quotes for SQL literals, normalizes line breaks to CRLF, and maps color strings to
' colors. The XmlEncodeDatabaseFields flag decides whether database text is entity-encoded. The
' middleware variants act only when the database does not already hold encoded text and
' MwNeedsXmlEncodedValues asks for encoding. Encode and DecodeHtml share one replacement table,
' walked forward to encode and backward to decode, and both finish with FixCrLf. EncodeEx splits
' the input around CDATA sections before calling Encode.
Imports System.Text

Public Module mdDeEncode

    ''' <summary>
    ''' Order matters: &amp; is replaced first when encoding, so the ampersands of entities added
    ''' later are not escaped again. It is replaced last when decoding, so "&amp;amp;lt;" becomes
    ''' "&amp;lt;" rather than "&lt;".
    ''' </summary>
    Private strEncodeOrder(,) As String = New String(,) { _
                                            {"&", "&amp;"}, _
                                            {"'", "&apos;"}, _
                                            {"""", "&quot;"}, _
                                            {">", "&gt;"}, _
                                            {"<", "&lt;"}}

    <Runtime.CompilerServices.Extension>
    Public Function Decode(ByVal strIn As String) As String
        ' With encoding switched off, stored text is returned as is.
        If String.IsNullOrEmpty(strIn) OrElse Not XmlEncodeDatabaseFields Then
            Return strIn
        End If
        Return DecodeHtml(strIn)
    End Function

    Public Function DecodeHtml(ByVal strIn As String) As String
        ' Text without & holds no entity, so the copy and replacements are skipped.
        If String.IsNullOrEmpty(strIn) OrElse Not strIn.Contains("&"c) Then
            Return strIn
        End If

        Dim sb As StringBuilder = New StringBuilder(strIn)
        For i = strEncodeOrder.GetLength(0) - 1 To 0 Step -1
            sb = sb.Replace(strEncodeOrder(i, 1), strEncodeOrder(i, 0))
        Next
        ' Decoded text gets CRLF line breaks, the same as encoded text.
        FixCrLf(sb)
        Return sb.ToString()
    End Function

    Public Function Encode(ByVal strIn As String) As String
        If String.IsNullOrEmpty(strIn) OrElse Not XmlEncodeDatabaseFields Then
            Return strIn
        End If

        Dim sb As StringBuilder = New StringBuilder(strIn)
        For i = 0 To strEncodeOrder.GetLength(0) - 1
            ' For "a<b&c", & is handled first, giving "a<b&amp;c", and then < is handled, giving
            ' "a&lt;b&amp;c".
            sb = sb.Replace(strEncodeOrder(i, 0), strEncodeOrder(i, 1))
        Next
        FixCrLf(sb)
        Return sb.ToString()
    End Function

    Public Function QuoteSqlValue(ByVal strIn As String) As String
        ' Doubles single quotes for a SQL string literal, so it's becomes it''s.
        Return strIn.Replace("'", "''")
    End Function

    Public Function EncodeForSQL(ByVal strIn As String) As String
        ' Encode turns ' into &apos;, so encoded values need no quote doubling.
        If XmlEncodeDatabaseFields Then
            Return Encode(strIn)
        End If

        Return QuoteSqlValue(strIn)
    End Function

    Public Function EncodeForSQLEx(ByVal strIn As String) As String
        If XmlEncodeDatabaseFields Then
            ' With encoding on, CDATA sections go through EncodeEx; otherwise this falls back to
            ' quote doubling.
            Return EncodeEx(strIn, False)
        End If

        Return EncodeForSQL(strIn)
    End Function

    Friend ReadOnly Property MwNeedsXmlEncodedValues As Boolean
        Get
            ' Encoded database fields force encoding, and so does a false
            ' MwSupportsNonXmlEncodedValues. Otherwise the middleware setting decides, with "True"
            ' supplied through Coalesce.
            If Settings.DBProps.XmlEncodeDatabaseFields Then
                Return True
            End If
            If Not MwSupportsNonXmlEncodedValues.Value Then
                Return True
            End If
            Return MakeBool(Coalesce(GetMwSetting("use-xml-encoded-field-values"), "True"))
        End Get
    End Property

    Public Function DecodeFromMiddlewareEx(ByVal strIn As String) As String
        ' When the database already stores encoded text, or the middleware wants plain values, the
        ' value passes through unchanged.
        If XmlEncodeDatabaseFields OrElse Not MwNeedsXmlEncodedValues Then
            Return strIn
        End If
        Return DecodeHtml(strIn)
    End Function

    Public Function EncodeForMiddlewareEx(ByVal strIn As String) As String
        If XmlEncodeDatabaseFields OrElse Not MwNeedsXmlEncodedValues Then
            Return strIn
        End If
        ' bAlways True gets past EncodeEx's own XmlEncodeDatabaseFields check, which is off on
        ' this path.
        Return EncodeEx(strIn, True)
    End Function

    Public Function EncodeSqlValueForMiddlewareEx(ByVal strIn As String) As String
        If XmlEncodeDatabaseFields OrElse Not MwNeedsXmlEncodedValues Then
            ' On the pass-through path quotes still need doubling; on the encoding path &apos;
            ' covers them.
            Return QuoteSqlValue(strIn)
        End If
        Return EncodeEx(strIn, True)
    End Function

    ''' <summary>
    ''' Works in a single pass and allocates only when a replacement is found. The untouched prefix
    ''' is copied once, and from then on each character or its replacement is appended. With nothing
    ''' to replace, the input instance itself is returned. A lone LF becomes CRLF, and &amp; is not
    ''' among the replaced characters. For "a&lt;b" the builder starts at index 1 with "a" and gives
    ''' "a&amp;lt;b".
    ''' </summary>
    Public Function Encode_Quick(value As String) As String
        Dim builder As StringBuilder = Nothing
        Dim copyFrom As Integer = 0
        Dim chars As Char() = value.ToCharArray()
        For I As Integer = 0 To chars.Length - 1
            Dim item As Char = chars(I)
            Dim replace As String = Nothing
            Select Case item
                Case ControlChars.Lf
                    If I = 0 OrElse chars(I - 1) <> ControlChars.Cr Then
                        replace = vbCrLf
                    End If
                Case "<"c
                    replace = "&lt;"
                Case ">"c
                    replace = "&gt;"
                Case "'"c
                    replace = "&apos;"
                Case """"c
                    replace = "&quot;"
            End Select
            If replace IsNot Nothing Then
                If builder Is Nothing Then
                    builder = New StringBuilder(value.Length * 4)
                    builder.Append(value, copyFrom, I)
                End If
                builder.Append(replace)
            ElseIf builder IsNot Nothing Then
                builder.Append(item)
            End If
        Next
        If builder IsNot Nothing Then
            Return builder.ToString()
        End If
        Return value
    End Function

    Public Function EncodeEx(ByVal strIn As String, Optional ByVal bAlways As Boolean = False) As String

        If Not XmlEncodeDatabaseFields AndAlso Not bAlways Then Return strIn

        ' Text without a CDATA opener is encoded whole.
        Dim nPosCData As Integer = strIn.IndexOf("<![CDATA[", 0)
        If nPosCData = -1 Then
            Return Encode(strIn)
        End If
        Try
            Dim strResult = ""
            Dim nCopyPos As Integer = 0
            Dim nEndPos As Integer = 0

            ' Each round encodes the text before the opener and then the section up to its "]]>",
            ' which stays at the start of the next chunk. An opener without a closer stops the
            ' loop, and the rest is encoded in one piece.
            While nPosCData > 0
                'Finisherposition finden
                nEndPos = strIn.IndexOf("]]>", nPosCData)
                If nEndPos < 0 Then
                    ' Corrupter Tag
                    Exit While
                End If
                'Text vor Beginn des CData-Bereichs kopieren
                strResult &= Encode(strIn.Substring(nCopyPos, nPosCData - nCopyPos))
                If nPosCData > 0 AndAlso nEndPos > 0 Then
                    strResult &= Encode(strIn.Substring(nPosCData, nEndPos - nPosCData))
                    nCopyPos = nEndPos
                End If
                'naechste Startposition finden
                nPosCData = strIn.IndexOf("<![CDATA[", nCopyPos)
            End While

            strResult &= Encode(strIn.Substring(nCopyPos))
            Return strResult

        Catch ex As Exception
            ' Any exception during splitting falls back to encoding the whole input.
            Return Encode(strIn)
        End Try

    End Function


    Public Function HtmlToColor(ByVal strColor As String) As System.Drawing.Color
        ' The name "control" is matched case-insensitively before any number parsing.
        Select Case strColor.ToLower()
            'https://msdn.microsoft.com/de-de/library/system.drawing.systemcolors%28v=vs.110%29.aspx
            Case "control"
                Return System.Drawing.SystemColors.Control
        End Select

        Dim lColor As Long = MakeLong(strColor)
        ' Values with the high bit set select system colors, with the low bits indexing the list
        ' below; other values go on to the HTML parser.
        Select Case lColor
            Case &H80000000L : Return System.Drawing.SystemColors.ScrollBar
            Case &H80000001L : Return System.Drawing.SystemColors.Desktop
            Case &H80000002L : Return System.Drawing.SystemColors.ActiveCaption
            Case &H80000003L : Return System.Drawing.SystemColors.InactiveCaption
            Case &H80000004L : Return System.Drawing.SystemColors.Menu
            Case &H80000005L : Return System.Drawing.SystemColors.Window
            Case &H80000006L : Return System.Drawing.SystemColors.WindowFrame
            Case &H80000007L : Return System.Drawing.SystemColors.MenuText
            Case &H80000008L : Return System.Drawing.SystemColors.WindowText
            Case &H80000009L : Return System.Drawing.SystemColors.ActiveCaptionText
            Case &H8000000AL : Return System.Drawing.SystemColors.ActiveBorder
            Case &H8000000BL : Return System.Drawing.SystemColors.InactiveBorder
            Case &H8000000CL : Return System.Drawing.SystemColors.AppWorkspace
            Case &H8000000DL : Return System.Drawing.SystemColors.Highlight
            Case &H8000000EL : Return System.Drawing.SystemColors.HighlightText
            Case &H8000000FL : Return System.Drawing.SystemColors.Control
            Case &H80000010L : Return System.Drawing.SystemColors.ControlDark
            Case &H80000011L : Return System.Drawing.SystemColors.GrayText
            Case &H80000012L : Return System.Drawing.SystemColors.ControlText
            Case &H80000013L : Return System.Drawing.SystemColors.InactiveCaptionText
            Case &H80000014L : Return System.Drawing.SystemColors.ControlLightLight
            Case &H80000015L : Return System.Drawing.SystemColors.ControlDarkDark
            Case &H80000016L : Return System.Drawing.SystemColors.ControlLight
            Case &H80000017L : Return System.Drawing.SystemColors.InfoText
            Case &H80000018L : Return System.Drawing.SystemColors.Info
        End Select

        Try
            ' Text that ColorTranslator cannot parse is logged and shown as red.
            Return Drawing.ColorTranslator.FromHtml(strColor)
        Catch ex As Exception
            LogException("Invalid color: " & strColor, ex)
            Return Drawing.Color.Red
        End Try
    End Function

    ''' <summary>
    ''' Turns each lone CR or lone LF into CRLF and leaves CRLF pairs alone. The builder is created
    ''' at the first lone break and takes the text before it. If nStart is still 0 afterwards,
    ''' nothing changed and the input is returned. For "a" LF "b", "a" and CRLF are appended, nStart
    ''' becomes 2, and "b" is added after the loop.
    ''' </summary>
    Public Function FixCrLf(ByVal strIn As String) As String
        Dim sb As StringBuilder = Nothing
        Dim nStart As Integer = 0
        For I As Integer = 0 To strIn.Length - 1
            If strIn(I) = ControlChars.Lf OrElse strIn(I) = ControlChars.Cr Then
                If strIn(I) = ControlChars.Cr Then
                    If I < strIn.Length - 1 AndAlso strIn(I + 1) = ControlChars.Lf Then
                        I = I + 1
                    Else
                        If sb Is Nothing Then sb = New StringBuilder((strIn.Length + 16 + strIn.Length) >> 6)
                        sb.Append(strIn, nStart, I - nStart)
                        nStart = I + 1
                        sb.Append(vbCrLf)
                    End If
                ElseIf strIn(I) = ControlChars.Lf Then
                    If sb Is Nothing Then sb = New StringBuilder((strIn.Length + 16 + strIn.Length) >> 6)
                    sb.Append(strIn, nStart, I - nStart)
                    nStart = I + 1
                    sb.Append(vbCrLf)
                End If
            End If
        Next

        If nStart = 0 Then
            Return strIn
        End If

        If nStart < strIn.Length Then sb.Append(strIn, nStart, strIn.Length - nStart)
        Return sb.ToString()
    End Function

    Public Sub FixCrLf(ByVal strIn As StringBuilder)
        ' Long content is rebuilt through the string overload instead of being edited with Insert,
        ' which shifts all following text on each call.
        If strIn.Length > 4000 Then
            Dim s As String = FixCrLf(strIn.ToString())
            strIn.Clear()
            strIn.Append(s)
            Return
        End If

        For I As Integer = 0 To strIn.Length - 1
            If strIn(I) = ControlChars.Lf OrElse strIn(I) = ControlChars.Cr Then
                ' Applies the same rule in place: an LF is inserted after a lone CR, and a CR is
                ' inserted before a lone LF.
                If strIn(I) = ControlChars.Cr Then
                    If I < strIn.Length - 1 AndAlso strIn(I + 1) = ControlChars.Lf Then
                        I = I + 1
                    Else
                        strIn.Insert(I + 1, vbLf)
                        I = I + 2
                    End If
                ElseIf strIn(I) = ControlChars.Lf Then
                    strIn.Insert(I, vbCr)
                    I = I + 2
                End If
            End If
        Next
    End Sub

End Module
