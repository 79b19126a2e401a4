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

Public Class clHTMLReport
    Inherits clReportBase
    Implements IEmailReport
    Implements IDataAccessor
    Implements IParentReportInfo

    Dim mstrCode As String = ""
    Public ParameterCache As New ReportParameterCache
    Public ReportLevel As Integer = 0
    Private moBaseEmailReportScript As BaseEmailReport = Nothing
    Dim MHTML As New clBLOB
    Dim moData As DataTable = Nothing
    Private _AvailableExportFormats As enExportFormat() = GetSupportedExportFormats()
    Dim moFillBasis As clRowData
    Dim mstrSQL As String
    Private moJob As clPrintJob
    Dim mbDataEmpty As Boolean

    Public Overrides ReadOnly Property ReportType() As enReportType
        Get
            Return enReportType.enRT_HTMLMerge
        End Get
    End Property

    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As IParentReportInfo, bNonInteractive As Boolean, oParameterCache As ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone
        ReportName = MakeText(DataBlock.GetFieldData("90001"))
        TemplateFile = FixPath(MakeText(DataBlock.GetFieldData("90002")))
        QueryString = MakeText(DataBlock.GetFieldData("90003"))
        WhereClause = MakeText(DataBlock.GetFieldData("90004"))
        Dim strTemplateScriptID = DataBlock.Item("90821").ValueString
        ' Without a script ID, a plain BaseEmailReport receives the fill and e-mail hooks.
        If IsNotEmpty(strTemplateScriptID) Then
            moBaseEmailReportScript = ScriptManager.GetScriptInstance(DataBlock, strTemplateScriptID, "clHtmlReport Script", Nothing)
            moBaseEmailReportScript.vb = New clVBA(DataBlock, "clMetaReport")
        Else
            moBaseEmailReportScript = New BaseEmailReport
        End If
        If oParameterCache IsNot Nothing Then
            ParameterCache = oParameterCache
        End If
        ' A parent's cache takes precedence over a passed-in cache. Nesting depth is the parent's
        ' level plus one.
        If oParentReport IsNot Nothing Then
            ParameterCache = oParentReport.ParameterCache
            ReportLevel = oParentReport.ReportLevel + 1
        End If

        ' MHTML stays empty when the row holds no template.
        If DataBlock.GetFieldData("90800") IsNot Nothing Then
            MHTML.MimeType = "mhtml"
            MHTML.HexString = MakeText(DataBlock.GetFieldData("90800"))
        End If
        SetSQL(MakeText(DataBlock.GetFieldData("90003")), MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)

    End Sub

    Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        mstrSQL = BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)
        If IsEmpty(WhereClause) AndAlso IsNotEmpty(QueryString) Then
            ' The DECLARE is added only when there is a query without a where clause, bit 7 or 6
            ' of 90005 is set, and the fill row is itself an HTML merge report.
            If IsBitSet(moFillBasis.FieldData("90005", Nothing).ValueInteger, 7) OrElse IsBitSet(moFillBasis.FieldData("90005", Nothing).ValueInteger, 6) Then
                If moFillBasis.FieldData("90801", Nothing).ValueInteger = MakeInt(enReportType.enRT_HTMLMerge) Then
                    ' Single quotes in the UID are doubled so the value stays inside the T-SQL
                    ' literal. A missing UID becomes an empty string.
                    mstrSQL = $"DECLARE @DistributionOwner AS VARCHAR = '{If(Settings.UID, "").Replace("'", "''")}'" & vbNewLine & mstrSQL
                End If
            End If
        End If

        ' When the user cancels, the check query is not run and the report counts as empty.
        If IsUserCanceled(ParameterCache) Then
            MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
        Else
            mbDataEmpty = IsNothing(DataBlock.GetDataEngine.GetListFromQuery(BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, 1, Nothing, True, moJob.AddressUsage), False, False, Nothing, False, -1))
        End If

    End Sub

    Private Sub Fill()
        moBaseEmailReportScript.BeforeFill(Me, EventArgs.Empty)
        FillHTMLDoc()
        moBaseEmailReportScript.AfterFill(Me, EventArgs.Empty)
    End Sub
    Public Sub SaveAs(ByVal strFileName As String)
        MHTML.SaveFile(strFileName)
    End Sub

    Public Sub SaveAs(ByVal stm As IO.Stream)
        MHTML.SaveStream(stm)
    End Sub

    ''' <summary>
    ''' After Fill, this writes the filled document back to 90800, not the original template.
    ''' </summary>
    Public Sub Save()
        moFillBasis.SetFieldData(DataBlock.FieldMap("90800"), MHTML.HexString)
        clDataEngine.UpdateData(DataBlock, moFillBasis, Nothing, Nothing)
    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function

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

            intDetailStart = strHtmlInput.IndexOf("<detail>", StringComparison.CurrentCultureIgnoreCase)
            ' A template without <detail> is filled as one block, with no repetition per row.
            If intDetailStart > 0 Then
                intDetailEnd = strHtmlInput.IndexOf("</detail>", StringComparison.CurrentCultureIgnoreCase)
                If intDetailEnd < 0 Then
                    ShowError(_T("FillHTMLDoc der Tag ""</detail>"" wurde nicht gefunden.", Nothing))
                End If
                ' 8 and 9 are the lengths of "<detail>" and "</detail>". For example, a start at
                ' 100 and an end at 150 give the detail text from 108 with length 42.
                strDetail = strHtmlInput.Substring(intDetailStart + 8, intDetailEnd - intDetailStart - 8)
                strPageFooter = strHtmlInput.Substring(intDetailEnd + 9)
                strHtmlInput = strHtmlInput.Left(intDetailStart)
            End If

            moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, -1)

            ' With no rows, MHTML keeps the unfilled template, and FileSize and PageCount are not
            ' set.
            If moData.IsInitialized AndAlso moData.Rows.Count > 0 Then
                Dim row As DataRow = moData.Rows(0)

                Dim strHtmlOutput As New Text.StringBuilder
                strHtmlOutput.Append(FillHTMLPart(oVBA, strHtmlInput, moData))

                ' Details
                If Not String.IsNullOrEmpty(strDetail) Then
                    ' The detail section is appended once per result row. Each pass fills it
                    ' through this report's own accessor.
                    For Each oRow As DataRow In moData.Rows
                        strHtmlOutput.Append(FillHTMLPart(oVBA, strDetail, moData))
                    Next
                End If

                strHtmlOutput.Append(FillHTMLPart(oVBA, strPageFooter, moData))
                Dim oHTML As String
                Dim strFooter As String
                Dim strHeader As String
                Dim strStyle As String
                strHeader = MakeText(DataBlock.GetFieldData("90006"))
                strFooter = MakeText(DataBlock.GetFieldData("90007"))
                strStyle = MakeText(DataBlock.GetFieldData("90819"))
                oHTML = strHtmlOutput.ToString

                ' The style block goes before </head>, the header at the body open tag, and the
                ' footer at the body close tag. Each position is searched again in the current
                ' text.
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
                ' The filled document is stored as UTF-8. MHTMLDocument and ExportAsEMail decode
                ' it with the same encoding.
                MHTML.BinaryData = Encoding.UTF8.GetBytes(docHtml.GetMHT())
                ' FileSize is the UTF-8 byte count, and an HTML report always counts as one page.
                FileSize = MHTML.BinaryData.Length
                PageCount = 1
            End If
        Catch ex As Exception
            ' Errors are only traced, and MHTML keeps whatever it held before the failure.
            TraceInfo("Error in HtmlReport.Fill: " & ex.Message)
        End Try
    End Sub

    Private Function InsertHtmlBlockFromHtmlReportAtHead(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPos = strHtmlOutput.IndexOfPattern("\< *BODY.*?\>", False, False) ' open tag; ignore case
        Return InsertHtmlBlockFromHtmlReportBody(oMhtmldoc, strHtmlOutput, strReportID, insertPos)
    End Function

    Private Function InsertHtmlBlockFromHtmlReportAtEnd(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPos = strHtmlOutput.IndexOfPattern("\< */ *BODY\>", False, True) ' close tag; ignore case
        Return InsertHtmlBlockFromHtmlReportBody(oMhtmldoc, strHtmlOutput, strReportID, insertPos)
    End Function


    Private Function InsertHtmlBlockFromHtmlReportInMeta(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPos = strHtmlOutput.IndexOfPattern("\< */ *HEAD\>", False, True) ' close tag; ignore case
        Dim result = InsertHtmlBlockFromHtmlReportMeta(oMhtmldoc, strHtmlOutput, strReportID, insertPos)
        ' The links are inserted at the insertPos computed before the style block went in, so they
        ' land ahead of that block. Each match goes in at the same spot, so the links end up in
        ' reverse order.
        result = InsertHtmlStyleLinksFromHtmlReportInMeta(result, strReportID, insertPos)
        Return result
    End Function

    Private Function InsertHtmlStyleLinksFromHtmlReportInMeta(strHtmlOutput As String, strReportID As String, insertPos As Integer) As String
        Dim oDB = DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)
        Dim oStyleRow = oDB.GetRow(New clRowIdentifier(strReportID, RE.Table()), False, False)
        Dim oStyleReport As clHTMLReport

        Dim lReportType = oStyleRow.FieldData("90801", Nothing).ValueInteger
        If lReportType = enReportType.enRT_GroupHTMLMerge Then
            Dim selRep = New clSelectReportReport(oDB, moFillBasis, moJob, Me, True, ParameterCache)
            oStyleReport = DirectCast(selRep.SelectReportData(moJob.Locale).ReportData.LoadReport(moJob, Me, ParameterCache), clHTMLReport)
        Else
            oStyleReport = New clHTMLReport(oDB, oStyleRow, moJob, Me, True, ParameterCache)
        End If
        Dim headHtml = GetHtmlPart(oStyleReport, "HEAD", True)
        ' '.' stops at line breaks and the pattern is greedy, so a match runs from <link to the
        ' last quote before a > on that line. Several link tags on one line come through as one
        ' match.
        For Each match As Match In Regex.Matches(headHtml, "<link.*""\s*?>")
            If match.Success Then
                strHtmlOutput = strHtmlOutput.Insert(insertPos, match.Value)
            End If
        Next
        Return strHtmlOutput
    End Function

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

        ' If either tag is missing, or the close tag does not follow the open tag, an error is
        ' shown and nothing is inserted.
        If iBodyStart > 0 AndAlso iBodyEnd > iBodyStart Then
            strBodyPart = strOuterPart.Substring(iBodyStart, iBodyEnd - iBodyStart)
        Else
            ShowError(_T("clHtmlReport Header/Footer/Style: could not determine html part for insert", Nothing))
            strBodyPart = ""
        End If
        Return strBodyPart
    End Function

    Private Function InsertHtmlBlockFromHtmlReportBody(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer) As String
        Return InsertHtmlBlockFromHtmlReport(oMhtmldoc, strHtml, strReportID, insertPos, "BODY", False)
    End Function

    Private Function InsertHtmlBlockFromHtmlReportMeta(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer) As String
        Return InsertHtmlBlockFromHtmlReport(oMhtmldoc, strHtml, strReportID, insertPos, "STYLE", True)
    End Function

    Private Function InsertHtmlBlockFromHtmlReport(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer, strOuterElement As String, bWithOuterElement As Boolean) As String
        ' A report used as its own header, footer or style would fill itself again through
        ' RunReport without end.
        If moFillBasis.Key = strReportID Then
            Throw New Exception(_TF("Der Bericht {0} verwendet sich selbst als Kopf-/ Fußzeile oder Briefpaier ", strReportID))
        End If

        ' When the anchor tag is not found, the main HTML is returned unchanged.
        If insertPos <= 0 Then
            ShowError(_T("clHtmlReport Header/Footer/Style: could not determine insert position in main report html", Nothing))
            Return strHtml
        End If

        Dim oDB = DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)
        Dim oBottomRow = oDB.GetRow(New clRowIdentifier(strReportID, RE.Table()), False, False)
        Dim oTPReport As clHTMLReport

        Dim lReportType = oBottomRow.FieldData("90801", Nothing).ValueInteger
        ' Group reports are resolved to a concrete report for the job's locale. DirectCast throws
        ' if that report is not an HTML report.
        If lReportType = enReportType.enRT_GroupHTMLMerge Then
            Dim selRep = New clSelectReportReport(oDB, moFillBasis, moJob, Me, True, ParameterCache)
            oTPReport = DirectCast(selRep.SelectReportData(moJob.Locale).ReportData.LoadReport(moJob, Me, ParameterCache), clHTMLReport)
        Else
            oTPReport = New clHTMLReport(oDB, oBottomRow, moJob, Me, True, ParameterCache)
        End If
        Dim oMime As New clMimeDocument
        Using oStr = New IO.StreamReader(oTPReport.MHTML.Stream)
            oMime.ParseMHT(oStr.ReadToEnd)
        End Using
        ' The part is cut from the referenced template before that report is filled. Its
        ' placeholders are then filled from the referenced report's own first row.
        Dim strOuterPart = GetHtmlPart(oTPReport, strOuterElement, bWithOuterElement)

        oTPReport.RunReport()
        oTPReport.FillHTMLDoc()
        ' If the referenced report's query returned no rows, the %[...]% markers stay in the
        ' inserted text.
        strOuterPart = oTPReport.FillPlaceholders(strOuterPart)

        strHtml = strHtml.Insert(insertPos, strOuterPart)

        Try
            ' Non-HTML parts of the referenced report, such as images, are copied into the main
            ' document so the inserted markup can resolve them. Copy errors are logged and do not
            ' undo the insertion.
            For i = 0 To oMime.PartCount - 1
                Dim att = oMime.GetPart(i)
                If att.ContentType.MediaType <> "text/html" Then
                    Dim altView = TryCast(att, AlternateView)
                    If altView IsNot Nothing Then
                        oMhtmldoc.AddPart(altView.BaseUri.AbsoluteUri, att.ContentStream, att.ContentType.MediaType, IO.Path.GetFileName(altView.BaseUri.AbsolutePath))
                    End If
                End If
            Next
        Catch ex As Exception
            LogException("clHtmlPart.InsertHtmlBlockFromHtmlReport during Attachment copy", ex)
        End Try

        Return strHtml
    End Function

    Friend Overloads Function FillHTMLPart(oVBA As clVBA, htmlOutput As String, oRS As DataTable) As String
        Return FillHTMLPart(DataBlock, oVBA, htmlOutput, oRS, Me, moJob.Language, moJob.DefaultLanguage, moJob.Locale, moJob)
    End Function

    Friend Overloads Shared Function FillHTMLPart(DataBlock As clDataBlock, oVBA As clVBA, htmlOutput As String, oRS As DataTable, oRow As DataRow, Optional strLanguage As String = "de", Optional strDefaultLanguage As String = "de", Optional strLocale As String = "DE") As String
        Return FillHTMLPart(DataBlock, oVBA, htmlOutput, oRS, New DataRowAccessor(oRow), strLanguage, strDefaultLanguage, strLocale, Nothing)
    End Function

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
        ' Translations are replaced before placeholders, so translated text may itself contain
        ' %[...]% fields, which the loop below then fills.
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
            ' Only the text between the first and second colon is kept as the format. For example,
            ' %[Datum:HH:mm]% gives field Datum with format HH.
            If strSegmentName.Contains(":") Then
                strFieldFormat = strSegmentName.Split(":"c)(1)
                strSegmentName = strSegmentName.Split(":"c)(0)
            End If

            Dim splitSegmentName = strSegmentName.ToLower.Split(".")
            ' "table.field" placeholders are matched case-insensitively on friendly names. When
            ' several entries match, the last one wins.
            For Each oEntry In DataBlock.FieldMap
                If splitSegmentName.Length = 2 AndAlso oEntry.Value.Table.FriendlyName.EqualsCI(splitSegmentName(0)) AndAlso oEntry.Value.FriendlyName.EqualsCI(splitSegmentName(1)) Then
                    strNewSegmentName = oEntry.Value.RealFieldName
                End If
            Next

            If strNewSegmentName Is Nothing Then
                ' A field ID is mapped to its real column name only when the result has that
                ' column and not a column named like the ID itself.
                If FieldMap.ContainsKey(strSegmentName) AndAlso oRS.Columns.Contains(FieldMap(strSegmentName).RealFieldName) AndAlso Not oRS.Columns.Contains(strSegmentName) Then
                    strNewSegmentName = FieldMap(strSegmentName).RealFieldName
                Else
                    strNewSegmentName = strSegmentName
                End If
            End If
            If oRS.Columns.Contains(strNewSegmentName) Then
                strCheckValue = oRow(strNewSegmentName)
                Dim strFieldID As String = DataBlock.FieldMap.FieldIDbyRealName(strNewSegmentName)
                Dim strNewFieldFormat = strFieldFormat
                If IsNotEmpty(strFieldID) Then
                    strNewFieldFormat = DataBlock.FieldMap.Item(strFieldID)?.FieldFormat
                End If
                ' A format written in the placeholder wins over the field-map format. Only the
                ' part before the first | is used.
                If strCheckValue IsNot Nothing Then
                    If Not String.IsNullOrEmpty(strFieldFormat) Then
                        strNewFieldFormat = strFieldFormat
                        If strNewFieldFormat.Contains("|") Then
                            strNewFieldFormat = strNewFieldFormat.Split("|"c)(0)
                        End If
                    End If

                    If IsNotEmpty(strLanguage) AndAlso IsNotEmpty(strLocale) AndAlso IsNotEmpty(strNewFieldFormat) Then
                        ' The culture is built from language and locale, e.g. "de" and "DE" give
                        ' "de-DE".
                        strCheckValue = Format(strCheckValue, strNewFieldFormat, $"{strLanguage}-{strLocale}")
                    ElseIf Not String.IsNullOrEmpty(strNewFieldFormat) Then
                        strCheckValue = Format(strCheckValue, strNewFieldFormat, Nothing)
                    End If
                End If
            Else
                If strNewSegmentName.StartsWith("="c) Then
                    strNewSegmentName = clReportEventHandler.FixExpression(strNewSegmentName, "FetchData", Nothing)
                    strCheckValue = EvaluateReportCode(oVBA, strNewSegmentName,
                        Function(f As String) As Object
                            If oRS.Columns.Contains(f) Then
                                Return MakeText(oRow(f))
                            Else
                                ' A missing field yields a quoted marker text, so the expression
                                ' still evaluates instead of failing on the lookup.
                                Return $"""<<Feld {f} nicht gefunden>>"""
                            End If
                        End Function, oPrintJob)
                Else
                    strCheckValue = ""
                    ' AdditionalFillValues is keyed by the whole segment, including any ":format"
                    ' suffix.
                    If oPrintJob?.AdditionalFillValues IsNot Nothing Then
                        If oPrintJob.AdditionalFillValues.ContainsKey(segment) Then
                            strCheckValue = oPrintJob.AdditionalFillValues(segment)
                        End If
                    End If
                End If
            End If

            Dim newSegmentValue As String = Decode(MakeText(strCheckValue))
            ' All occurrences of the segment are replaced at once. A later duplicate from
            ' GetFields then finds nothing left to replace.
            htmlOutput = htmlOutput.Replace($"%[{segment}]%", newSegmentValue)
        Next

        FillHTMLPart = htmlOutput
    End Function

    Public Function FillPlaceholders(text As String) As String
        Try
            Dim oVBA As New clVBA(DataBlock, "clHtmlReport:FillHTMLDoc")

            ' Without data, or on error, the text is returned unfilled.
            If moData IsNot Nothing AndAlso moData.IsInitialized AndAlso moData.Rows.Count > 0 Then
                Dim row As DataRow = moData.Rows(0)
                Return FillHTMLPart(oVBA, text, moData)
            End If
        Catch ex As Exception
            LogException("clMetaReport.FillPlaceholders", ex)
        End Try
        Return text
    End Function

    Private ReadOnly Property moItem(name As String) As Object Implements IDataAccessor.Item
        Get
            ' Field values are always read from the first row of moData, through the script's
            ' GetFieldValue.
            Return moBaseEmailReportScript.GetFieldValue(If(moData IsNot Nothing, moData.Rows(0), Nothing), name)
        End Get
    End Property

    Public Function MHTMLDocument() As clMimeDocument
        Dim oMHTMLDoc As New clMimeDocument
        oMHTMLDoc.ParseMHT(Encoding.UTF8.GetString(MHTML.BinaryData))
        Return oMHTMLDoc
    End Function
    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        Throw New Exception("clHTMLReport: Der Druck von HTML Berichten ist nicht möglich!")
    End Function

    Public Overrides Function RunReport() As Boolean
        Call Fill()
        Return True
    End Function

    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    Public Shared Function GetSupportedExportFormats() As enExportFormat()
        Return {enExportFormat.HTML, enExportFormat.MAIL}
    End Function

    Public Overrides Sub Export(lType As enExportFormat, stm As IO.Stream, eExportIntention As enExportIntention)

        ' MAIL passes this check but throws below, where the error is shown. Mail output goes
        ' through ExportAsEMail.
        If Not AvailableExportFormats.Contains(lType) Then
            Throw New Exception("clHTMLReport: Der Export von HTML Berichten ist ausschließlich als HTML möglich!")
        End If

        Try
            Select Case lType
                Case enExportFormat.HTML
                    SaveAs(stm)
                Case enExportFormat.MAIL
                    Throw New Exception("clHTMLReport: Der Export von HTML Berichten ist ausschließlich als HTML möglich!")
            End Select
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property

    Private ReadOnly Property ParentReportParameterCache As ReportParameterCache Implements IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    Private ReadOnly Property ParentReportLevel As Integer Implements IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

    Public Overrides Function GetImage() As Bitmap
        Return Nothing
    End Function

    ''' <summary>
    ''' After this call MHTML is Nothing, so SaveAs, Export and ExportAsEMail can no longer be used.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        ParameterCache = Nothing
        If MHTML IsNot Nothing Then
            MHTML.Clear()
        End If
        MHTML = Nothing
        moData?.Dispose()
        moData = Nothing
    End Sub

    Public Overrides Function ExportAsEMail() As AlternateView Implements IEmailReport.ExportAsEMail
        Dim docHtml As New clMimeDocument
        docHtml.ParseMHT(Encoding.UTF8.GetString(MHTML.BinaryData))
        ' The script may change docHtml before it is converted. AfterEMailCreated receives the
        ' finished view.
        moBaseEmailReportScript.BeforeCreateEMail(Me, New BaseEmailReport.BeforeEmailCreatedEventArgs(docHtml))
        Dim result = CreateEMailFromMHTDocument(docHtml)
        moBaseEmailReportScript.AfterEMailCreated(Me, New BaseEmailReport.AfterEmailCreatedEventArgs(result))
        Return result
    End Function

    Public Shared Function CreateEMailFromMHTDocument(mhtmlDoc As clMimeDocument) As AlternateView
        Dim oMHTMLDoc = mhtmlDoc
        Dim strHTMLBody = Regex.Replace(
            oMHTMLDoc.GetHtmlPart,
            "(src|href)\s*=""(.*?)""",
            Function(match As Match) As String
                ' Only double-quoted src and href values are rewritten. A value is turned into a
                ' cid: reference when a part's URI ends in "/" plus that value; otherwise it stays
                ' as is. Part 0 is the HTML itself.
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
        Dim iPos = strHTMLBody.IndexOf("""text/html; charset=")
        If iPos > 0 Then
            ' 20 is the length of the searched text ""text/html; charset=". The charset runs up to
            ' the next quote, e.g. windows-1252.
            strCharset = strHTMLBody.Substring(iPos + 20, 50).Split(""""c)(0)
            ' Only these charsets are accepted; anything else falls back to utf-8.
            If Not (strCharset Like "windows-1252" Or strCharset Like "utf-8" Or strCharset Like "iso-8859*" Or strCharset Like "us-ascii") Then
                strCharset = "utf-8"
            End If
        End If


        Dim oMailView As AlternateView = AlternateView.CreateAlternateViewFromString(strHTMLBody, System.Text.Encoding.GetEncoding(strCharset), System.Net.Mime.MediaTypeNames.Text.Html)
        oMailView.TransferEncoding = TransferEncoding.QuotedPrintable

        ' For file: URIs, the folder of the HTML part is the base that linked resources are made
        ' relative to.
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
            linkedImage.ContentId = part.ContentId

            Dim oFullPath = part.BaseUri.AbsoluteUri
            ' These helper files are not attached to the mail view.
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

    Public Class DataRowAccessor
        Implements IDataAccessor
        Private moRow As DataRow

        Public Sub New(oRow As DataRow)
            moRow = oRow
        End Sub

        Public Overridable ReadOnly Property Item(name As String) As Object Implements IDataAccessor.Item
            Get
                Return moRow(name)
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Returns a list of all field names in the passed string 
    ''' Fieldnames are denoted like %[Strassen_und_Anschriftsangaben.Strasse]%
    ''' Field names must not contain < or >
    ''' </summary>
    Public Shared Function GetFields(htmlInput As String) As String()
        Dim itemList As New List(Of String)
        ' The placeholder name may not contain < or >, so a placeholder interrupted by an HTML tag
        ' is not found. Duplicates are returned as often as they occur.
        Dim regex As New Regex("%\[([^<>]+?)\]%")
        For Each reMatch As Match In regex.Matches(htmlInput)

            Dim newValue = reMatch.Groups(0).Value
            If newValue.StartsWith("%[") And newValue.EndsWith("]%") Then
                itemList.Add(newValue.Substring(2, newValue.Length - 4))
            End If
        Next
        Return itemList.ToArray
    End Function

    ''' <summary>
    ''' Returns a list of all i18n tags found in the passed text
    ''' </summary>
    Public Shared Function Geti18nKeys(htmlInput As String) As String()
        Dim itemList = New List(Of String)
        ' The pattern is greedy and '.' stops at line breaks, so two tags on one line form one key
        ' spanning both.
        Dim regex As New Regex("<i18n>.*<\/i18n>")
        For Each reMatch As Match In regex.Matches(htmlInput)
            Dim newValue = reMatch.Groups(0).Value
            If newValue.StartsWith("<i18n>") And newValue.EndsWith("</i18n>") Then
                ' 6 is the length of "<i18n>" and 13 is that plus the length of "</i18n>".
                itemList.Add(newValue.Substring(6, newValue.Length - 13))
            End If
        Next
        Return itemList.ToArray
    End Function

    ''' <summary>
    ''' Replace all i18n tags found in the passed htmlInput
    ''' </summary>
    Public Shared Function Replacei18nTags(oDataBlock As clDataBlock, htmlInput As String, strLanguage As String, strDefaultLanguage As String) As String
        Try
            Dim i18nKeys = Geti18nKeys(htmlInput.ToString)
            If i18nKeys.Length > 0 Then
                Dim oTranslationList = mdLocalizer.GetTranslations(oDataBlock, i18nKeys.ToArray, strLanguage, strDefaultLanguage)
                For Each tag In i18nKeys

                    ' Any exception ends the loop. The catch then returns the text with only the
                    ' replacements made so far.
                    htmlInput = htmlInput.Replace("<i18n>" & tag & "</i18n>", oTranslationList.Item(tag).FieldData("46800", Nothing).ValueString)
                Next
            End If
        Catch ex As Exception
            LogException("clHtmlReport.Replacei18nTags", ex)
        End Try

        Return htmlInput
    End Function
End Class
