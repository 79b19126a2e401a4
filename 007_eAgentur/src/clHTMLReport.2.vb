' Fills an MHTML report template with query data, and turns MHTML documents into HTML mail views.
' FillHTMLDoc parses the stored MHTML and splits its HTML at the detail tags into a header, a
' per-row template and a trailing part. It fills each of these through the shared FillHTMLPart
' against the table that mstrSQL returns, adds optional style, head and end blocks, and writes the
' result back as UTF-8 MHTML. FillHTMLPart replaces placeholders written as %[name]% or
' %[name:format]% with column values, report expressions or extra print-job values.
' CreateEMailFromMHTDocument points resource links at cid: references and attaches the other MIME
' parts as linked resources.
Imports System
Imports System.Text.RegularExpressions
Imports System.Net.Mime
Imports System.ComponentModel
Imports System.IO.Compression

Imports System.Text
Imports eAgentur.ZUGFeRD
Imports iTextSharp.text.pdf
Imports System.Net.Mail
Imports eAgentur.Net.Tools
Imports eAgentur.ZUGFeRD.service

Partial Public Class clHTMLReport
    Inherits clReportBase
    Implements IEmailReport
    Implements IDataAccessor
    Implements IParentReportInfo
    ''' <summary>
    ''' SQL text that FillHTMLDoc runs to fetch the rows for the template, so it must be set before
    ''' that call.
    ''' </summary>
    Dim mstrSQL As String
    Dim mbDataEmpty As Boolean

    Public Sub FillHTMLDoc()
        Try
            Dim strHtmlInput As String
            Dim strDetail As String
            Dim strDetailFormat As String
            Dim strPageFooter As String
            Dim intDetailStart As Integer
            Dim intDetailEnd As Integer
            Dim oStream As New System.IO.StreamReader(MHTML.Stream)
            Dim docHtml As New clMimeDocument
            docHtml.ParseMHT(oStream.ReadToEnd)
            oStream.Close()
            oStream = Nothing

            Dim oVBA As New clVBA(DataBlock, "clHtmlReport:FillHTMLDoc")
            strHtmlInput = docHtml.GetHtmlPart
            strDetail = String.Empty
            strPageFooter = String.Empty

            ' The tag counts only when it is found after position 0. The text before it becomes
            ' the header, the text between the tags becomes the row template, and the rest becomes
            ' the trailing part.
            intDetailStart = strHtmlInput.IndexOf("<detail>", StringComparison.CurrentCultureIgnoreCase)
            If intDetailStart > 0 Then
                intDetailEnd = strHtmlInput.IndexOf("</detail>", StringComparison.CurrentCultureIgnoreCase)
                If intDetailEnd < 0 Then
                    ' Execution goes on after the error is shown. With intDetailEnd at -1, the
                    ' Substring below throws, and the Catch at the end only traces the message.
                    ShowError(_T("FillHTMLDoc der Tag ""</detail>"" wurde nicht gefunden.", Nothing))
                End If
                ' 8 and 9 are the lengths of "<detail>" and "</detail>", so both tags are left out
                ' of the output.
                strDetail = strHtmlInput.Substring(intDetailStart + 8, intDetailEnd - intDetailStart - 8)
                strPageFooter = strHtmlInput.Substring(intDetailEnd + 9)
                strHtmlInput = strHtmlInput.Left(intDetailStart)
            End If

            moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, -1)

            ' Nothing is written back when the query returns no rows, so the stored MHTML,
            ' FileSize and PageCount keep their previous values.
            If moData.IsInitialized AndAlso moData.Rows.Count > 0 Then
                Dim row As DataRow = moData.Rows(0)

                Dim strHtmlOutput As New Text.StringBuilder
                strHtmlOutput.Append(FillHTMLPart(oVBA, strHtmlInput, moData))

                ' Details
                If Not String.IsNullOrEmpty(strDetail) Then
                    ' The detail template is filled and appended once per row, so three rows give
                    ' three copies.
                    For Each oRow As DataRow In moData.Rows
                        strHtmlOutput.Append(FillHTMLPart(oVBA, strDetail, moData))
                    Next
                End If

                strHtmlOutput.Append(FillHTMLPart(oVBA, strPageFooter, moData))
                Dim oHTML As String
                Dim strFooter As String
                Dim strHeader As String
                Dim strStyle As String
                ' Header, footer and style come from the data block's fields 90006, 90007 and
                ' 90819, and each is inserted only when it is not empty.
                strHeader = MakeText(DataBlock.GetFieldData("90006"))
                strFooter = MakeText(DataBlock.GetFieldData("90007"))
                strStyle = MakeText(DataBlock.GetFieldData("90819"))
                oHTML = strHtmlOutput.ToString

                If IsNotEmpty(strStyle) Then
                    oHTML = InsertHtmlBlockFromHtmlReportInMeta(docHtml, oHTML, strStyle)
                End If

                If IsNotEmpty(strHeader) Then
                    oHTML = InsertHtmlBlockFromHtmlReportAtHead(docHtml, oHTML, strHeader)
                End If

                If IsNotEmpty(strFooter) Then
                    oHTML = InsertHtmlBlockFromHtmlReportAtEnd(docHtml, oHTML, strFooter)
                End If
                docHtml.SetHtmlPart(oHTML)
                ' The MHTML is encoded as UTF-8 and its size is taken from those bytes. The report
                ' always counts as one page.
                MHTML.BinaryData = Encoding.UTF8.GetBytes(docHtml.GetMHT())
                FileSize = MHTML.BinaryData.Length
                PageCount = 1
            End If
        Catch ex As Exception
            ' Any failure, including a bad query or template, ends in a trace message only, and
            ' the caller gets no exception.
            TraceInfo("Error in HtmlReport.Fill: " & ex.Message)
        End Try
    End Sub


    Private Function InsertHtmlBlockFromHtmlReportInMeta(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        ' The position is found once in the unmodified output and passed to both helpers.
        Dim insertPos = strHtmlOutput.IndexOfPattern("\< */ *HEAD\>", False, True) ' close tag; ignore case
        Dim result = InsertHtmlBlockFromHtmlReportMeta(oMhtmldoc, strHtmlOutput, strReportID, insertPos)
        result = InsertHtmlStyleLinksFromHtmlReportInMeta(result, strReportID, insertPos)
        Return result
    End Function

    ''' <summary>
    ''' Reads the given report's MHTML and returns the text between the opening and closing tags of
    ''' strOuterElement. The flag goes to the opening search as it is and to the closing search
    ''' inverted. A match at position 0, or an end that is not after the start, shows an error and
    ''' gives an empty string.
    ''' </summary>
    Private Function GetHtmlPart(oHtmlReport As clHTMLReport, strOuterElement As String, bWithOuterElement As Boolean) As String
        Dim oMime As New clMimeDocument
        Dim strOuterPart As String
        Dim strBodyPart As String
        Using oStr = New IO.StreamReader(oHtmlReport.MHTML.Stream)
            oMime.ParseMHT(oStr.ReadToEnd)
        End Using
        strOuterPart = oMime.GetHtmlPart

        Dim iBodyStart = strOuterPart.IndexOfPattern($"\< *{strOuterElement}.*?\>", False, bWithOuterElement)
        Dim iBodyEnd = strOuterPart.IndexOfPattern($"\< */ *{strOuterElement}\>", False, Not bWithOuterElement)

        If iBodyStart > 0 AndAlso iBodyEnd > iBodyStart Then
            strBodyPart = strOuterPart.Substring(iBodyStart, iBodyEnd - iBodyStart)
        Else
            ShowError(_T("clHtmlReport Header/Footer/Style: could not determine html part for insert", Nothing))
            strBodyPart = ""
        End If
        Return strBodyPart
    End Function

    ''' <summary>
    ''' Replaces each placeholder in htmlOutput with a value from oRow, formatted by field or
    ''' placeholder format. It resolves table.field friendly names through the data block's field
    ''' map, evaluates "=" expressions, and otherwise falls back to the print job's extra values or
    ''' an empty string.
    ''' </summary>
    Friend Overloads Shared Function FillHTMLPart(DataBlock As clDataBlock, oVBA As clVBA, htmlOutput As String, oRS As DataTable, oRow As IDataAccessor, Optional strLanguage As String = "de", Optional strDefaultLanguage As String = "de", Optional strLocale As String = "DE", Optional oPrintJob As clPrintJob = Nothing) As String

        If String.IsNullOrEmpty(htmlOutput) Then
            Return String.Empty
        End If
        If oRS Is Nothing Then
            Throw New Exception("FillHTMLPart: oRS is Nothing")
        End If
        If oRS.Columns Is Nothing Then
            Throw New Exception("FillHTMLPart: oRS is Nothing")
        End If
        ' i18n tags are resolved with strLocale when it is set, otherwise with strLanguage, and
        ' strDefaultLanguage serves as the fallback.
        htmlOutput = Replacei18nTags(DataBlock, htmlOutput, Coalesce(Of String)(strLocale, strLanguage), strDefaultLanguage)
        If oRS.Columns Is Nothing Then
            Throw New Exception($"FillHTMLPart: htmlOutput is Nothing after Replacei18nTags with strLanguage={strLanguage} strDefaultLanguage={strDefaultLanguage}")
        End If
        Dim textSegements As String() = GetFields(htmlOutput)
        For Each segment In textSegements

            Dim strCheckValue As Object
            Dim strSegmentName As String
            Dim strFieldFormat As String
            Dim strNewSegmentName As String
            If String.IsNullOrEmpty(segment) Then
                Continue For
            End If

            strNewSegmentName = Nothing
            strSegmentName = segment
            strFieldFormat = Nothing
            ' Only the text between the first and second colon is kept as the format, so
            ' "Preis:0.00" gives the name Preis and the format 0.00.
            If strSegmentName.Contains(":") Then
                strFieldFormat = strSegmentName.Split(":"c)(1)
                strSegmentName = strSegmentName.Split(":"c)(0)
            End If

            ' A two-part name such as "kunde.name" is compared, ignoring case, with each entry's
            ' table and field friendly names. When several entries match, the last one wins.
            Dim splitSegmentName = strSegmentName.ToLower.Split(".")
            For Each oEntry In DataBlock.FieldMap
                If splitSegmentName.Length = 2 AndAlso oEntry.Value.Table.FriendlyName.EqualsCI(splitSegmentName(0)) AndAlso oEntry.Value.FriendlyName.EqualsCI(splitSegmentName(1)) Then
                    strNewSegmentName = oEntry.Value.RealFieldName
                End If
            Next

            If strNewSegmentName Is Nothing Then
                ' The real field name is used only when it is a column and the raw name is not, so
                ' a column named exactly like the segment takes precedence.
                If FieldMap.ContainsKey(strSegmentName) AndAlso oRS.Columns.Contains(FieldMap(strSegmentName).RealFieldName) AndAlso Not oRS.Columns.Contains(strSegmentName) Then
                    strNewSegmentName = FieldMap(strSegmentName).RealFieldName
                Else
                    strNewSegmentName = strSegmentName
                End If
            End If
            If oRS.Columns.Contains(strNewSegmentName) Then
                strCheckValue = oRow(strNewSegmentName)
                ' The field's registered format is the default. A format given in the placeholder
                ' overrides it and is cut at the first "|", so "0.00|x" formats with "0.00".
                Dim strFieldID As String = DataBlock.FieldMap.FieldIDbyRealName(strNewSegmentName)
                Dim strNewFieldFormat = strFieldFormat
                If IsNotEmpty(strFieldID) Then
                    strNewFieldFormat = DataBlock.FieldMap.Item(strFieldID)?.FieldFormat
                End If
                ' A Nothing value skips formatting and is passed to MakeText as it is.
                If strCheckValue IsNot Nothing Then
                    If Not String.IsNullOrEmpty(strFieldFormat) Then
                        strNewFieldFormat = strFieldFormat
                        If strNewFieldFormat.Contains("|") Then
                            strNewFieldFormat = strNewFieldFormat.Split("|"c)(0)
                        End If
                    End If

                    ' With both language and locale set, the culture is built as, for example,
                    ' "de-DE". Otherwise the format is applied without a culture.
                    If IsNotEmpty(strLanguage) AndAlso IsNotEmpty(strLocale) AndAlso IsNotEmpty(strNewFieldFormat) Then
                        strCheckValue = Format(strCheckValue, strNewFieldFormat, $"{strLanguage}-{strLocale}")
                    ElseIf Not String.IsNullOrEmpty(strNewFieldFormat) Then
                        strCheckValue = Format(strCheckValue, strNewFieldFormat, Nothing)
                    End If
                End If
            Else
                ' Names starting with "=" are report expressions. Because the name was cut at the
                ' first colon, an expression containing a colon is evaluated only up to it.
                If strNewSegmentName.StartsWith("="c) Then
                    strNewSegmentName = clReportEventHandler.FixExpression(strNewSegmentName, "FetchData", Nothing)
                    strCheckValue = EvaluateReportCode(oVBA, strNewSegmentName,
                        Function(f As String) As Object
                            ' Each field the expression references resolves to the row's text, or
                            ' to a quoted not-found marker so that the expression still evaluates.
                            If oRS.Columns.Contains(f) Then
                                Return MakeText(oRow(f))
                            Else
                                Return $"""<<Feld {f} nicht gefunden>>"""
                            End If
                        End Function, oPrintJob)
                Else
                    strCheckValue = ""
                    If oPrintJob?.AdditionalFillValues IsNot Nothing Then
                        ' Extra values are looked up by the full segment text, including any
                        ' format part.
                        If oPrintJob.AdditionalFillValues.ContainsKey(segment) Then
                            strCheckValue = oPrintJob.AdditionalFillValues(segment)
                        End If
                    End If
                End If
            End If

            Dim newSegmentValue As String = Decode(MakeText(strCheckValue))
            ' Replace substitutes every occurrence, so a segment that appears more than once is
            ' completely filled on its first pass.
            htmlOutput = htmlOutput.Replace($"%[{segment}]%", newSegmentValue)
        Next

        FillHTMLPart = htmlOutput
    End Function

    ''' <summary>
    ''' Builds an HTML AlternateView from the MHTML's HTML part, with every non-HTML part attached
    ''' as a linked resource under its own content ID.
    ''' </summary>
    Public Shared Function CreateEMailFromMHTDocument(mhtmlDoc As clMimeDocument) As AlternateView
        Dim oMHTMLDoc = mhtmlDoc
        Dim strHTMLBody = Regex.Replace(
            oMHTMLDoc.GetHtmlPart,
            "(src|href)\s*=""(.*?)""",
            Function(match As Match) As String
                ' A src or href value is linked to a part whose base URI ends with "/" plus that
                ' value. The search starts at part 1, and references with no match stay unchanged.
                Dim refPathRight As String = $"/{match.Groups(2).Value}"
                For i = 1 To oMHTMLDoc.PartCount - 1
                    Dim part As AlternateView = oMHTMLDoc.GetPart(i)
                    If (part.BaseUri.OriginalString.EndsWith(refPathRight)) Then
                        Return $"{match.Groups(1).Value}=""cid:{part.ContentId}"""
                    End If
                Next
                Return match.Value
            End Function)

        Dim strCharset = "utf-8"
        ' 20 is the length of the searched marker. Up to 50 following characters are read and cut
        ' at the closing quote, so at least 50 characters must follow the marker. Any value other
        ' than windows-1252, utf-8, an iso-8859 variant or us-ascii falls back to utf-8.
        Dim iPos = strHTMLBody.IndexOf("""text/html; charset=")
        If iPos > 0 Then
            strCharset = strHTMLBody.Substring(iPos + 20, 50).Split(""""c)(0)
            If Not (strCharset Like "windows-1252" Or strCharset Like "utf-8" Or strCharset Like "iso-8859*" Or strCharset Like "us-ascii") Then
                strCharset = "utf-8"
            End If
        End If


        Dim oMailView As AlternateView = AlternateView.CreateAlternateViewFromString(strHTMLBody, System.Text.Encoding.GetEncoding(strCharset), System.Net.Mime.MediaTypeNames.Text.Html)
        oMailView.TransferEncoding = TransferEncoding.QuotedPrintable

        ' The base folder comes from part 0's URI, and for file URIs the last path segment is
        ' removed.
        Dim folderPath = oMHTMLDoc.GetAlternateViewPart(0).BaseUri.AbsoluteUri
        If folderPath.StartsWith("file:") Then
            folderPath = folderPath.Left(folderPath.LastIndexOf("/"c))
        End If

        For i = 1 To oMHTMLDoc.PartCount - 1
            Dim part As AlternateView = oMHTMLDoc.GetPart(i)

            ' WORKAROUND: LinkedResource hat einen Bug, daher wird der .MediaType doppelt zugewiesen: 
            ' This LinkedResource("", "") is a crude workaround for a bug in .NET: (see http://stackoverflow.com/a/1888640)
            Dim linkedImage As New LinkedResource(part.ContentStream, part.ContentType.MediaType.ToString)
            linkedImage.ContentType.MediaType = linkedImage.ContentType.MediaType.ToString()
            ' Copying the part's ContentId keeps the cid: references written into the HTML above
            ' pointing at this resource.
            linkedImage.ContentId = part.ContentId

            Dim oFullPath = part.BaseUri.AbsoluteUri
            ' Theme, color-scheme and file-list parts are not attached.
            If oFullPath.EndsWith("/themedata.thmx") Or
                    oFullPath.EndsWith("/colorschememapping.xml") Or
                    oFullPath.EndsWith("/filelist.xml") Then
                Continue For
            Else
                If oFullPath.StartsWith("file:") Then
                    If oFullPath.StartsWith(folderPath) Then
                        oFullPath = oFullPath.Substring(folderPath.Length + 1)
                    Else
                        oFullPath = oFullPath.Substring(oFullPath.LastIndexOf(":/") + 2)
                    End If
                End If

            End If
            ' This next requires .Net framework 4.5.1 to keep the content ID. 
            linkedImage.ContentLink = New Uri(oFullPath, UriKind.RelativeOrAbsolute)
            oMailView.LinkedResources.Add(linkedImage)
        Next

        Return oMailView
    End Function
End Class
