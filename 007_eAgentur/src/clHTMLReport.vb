Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Text
Imports mimevel.common
Imports System.IO
Imports eAgentur.mdReport
Imports mimevel.common.Exceptions


''' <summary>
''' Report that fills an MHTML template from the report query and stores the result in MHTML.
''' Other reports can supply its header, footer and styles, and it can be saved, exported as
''' HTML or turned into an e-mail body.
''' </summary>
Public Class clHTMLReport
    Inherits clReportBase
    Implements IEmailReport, IDataAccessor, IParentReportInfo

    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As IParentReportInfo, bNonInteractive As Boolean, oParameterCache As ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone

        Me.ReportName = mdTypes.MakeText(DataBlock.GetFieldData("90001"))
        Me.TemplateFile = mdTools.FixPath(mdTypes.MakeText(DataBlock.GetFieldData("90002")))
        Me.QueryString = mdTypes.MakeText(DataBlock.GetFieldData("90003"))
        Me.WhereClause = mdTypes.MakeText(DataBlock.GetFieldData("90004"))

        Dim strScriptName As String = DataBlock("90821").ValueString

        ' Without a configured script, the base script is used, so the Before/After hooks can
        ' always be called.
        If strScriptName.IsNotEmpty Then
            moBaseEmailReportScript = mdGlobals.ScriptManager.GetScriptInstance(DataBlock, strScriptName, "clHtmlReport Script", Nothing)
            moBaseEmailReportScript.vb = New clVBA(DataBlock, "clMetaReport")
        Else
            moBaseEmailReportScript = New mdBaseScripts.BaseEmailReport
        End If

        If oParameterCache IsNot Nothing Then
            Me.ParameterCache = oParameterCache
        End If

        If oParentReport IsNot Nothing Then
            ' A parent report's cache replaces any cache passed in, so nested reports share
            ' one cache. Each nesting step raises ReportLevel by one.
            Me.ParameterCache = oParentReport.ParameterCache
            Me.ReportLevel = oParentReport.ReportLevel + 1
        End If

        ' The template is only loaded when field 90800 has data. Otherwise MHTML stays an
        ' empty blob.
        If DataBlock.GetFieldData("90800") IsNot Nothing Then
            MHTML.MimeType = "mhtml"
            MHTML.HexString = mdTypes.MakeText(DataBlock.GetFieldData("90800"))
        End If

        SetSQL(mdTypes.MakeText(DataBlock.GetFieldData("90003")), mdTypes.MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
    End Sub

    Public Overrides ReadOnly Property ReportType As enReportType
        Get
            Return enReportType.enRT_HTMLMerge
        End Get
    End Property

    Protected mstrCode As String = ""

    Protected ParameterCache As ReportParameterCache = New ReportParameterCache

    Protected ReportLevel As Integer = 0

    Private Overloads Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)

        mstrSQL = BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)

        If mdTools.IsEmpty(WhereClause) AndAlso mdTools.IsNotEmpty(QueryString) Then
            If mdTools.IsBitSet(moFillBasis.FieldData("90005", Nothing).ValueInteger, 7) OrElse mdTools.IsBitSet(moFillBasis.FieldData("90005", Nothing).ValueInteger, 6) Then
                ' 7 -> Dokument Papierkorb
                ' 6 -> Dokument Archiv
                If moFillBasis.FieldData("90801", Nothing).ValueInteger = mdTypes.MakeInt(enReportType.enRT_HTMLMerge) Then
                    ' The user ID is embedded as a T-SQL string literal. Doubling single
                    ' quotes keeps it inside the literal. This prefix is only added for
                    ' trashed or archived documents of HTML-merge type when no WHERE clause is
                    ' configured.
                    mstrSQL = $"DECLARE @DistributionOwner AS VARCHAR(MAX) = '{mdGlobals.Settings.UID.Replace("'", "''")}'{vbNewLine}{mstrSQL}"
                End If
            End If
        End If

        If (mdReport.IsUserCanceled(ParameterCache)) Then
            MessageBox.Show(mdGlobals._T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
        Else
            ' The empty check runs its own separately built query. DataEmpty is true when that
            ' query returns Nothing or the user cancelled.
            mbDataEmpty = IsNothing(DataBlock.GetDataEngine.GetListFromQuery(BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, 1, Nothing, True, moJob.AddressUsage), False, False, Nothing, True, -1))
        End If

    End Sub


    Private Sub Fill()
        moBaseEmailReportScript.BeforeFill(Me, EventArgs.Empty)

        FillHTMLDoc()

        moBaseEmailReportScript.AfterFill(Me, EventArgs.Empty)
    End Sub

    Dim moData As DataTable = Nothing

    Public Sub SaveAs(strFileName As String)
        MHTML.SaveFile(strFileName)
    End Sub
    Public Sub SaveAs(stm As System.IO.Stream)
        MHTML.SaveStream(stm)
    End Sub
    Public Sub Save()

        ' This writes the current MHTML back into field 90800 of the fill basis row before
        ' updating it.
        moFillBasis.SetFieldData(DataBlock.FieldMap("90800"), MHTML.HexString)

        clDataEngine.UpdateData(DataBlock, moFillBasis, Nothing, Nothing)
    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function


    Public Sub FillHTMLDoc()
        Try
            Dim oMhtml As New System.IO.StreamReader(MHTML.Stream)
            Dim oMhtmldoc As New clMimeDocument()
            oMhtmldoc.ParseMHT(oMhtml.ReadToEnd)

            oMhtml.Close()
            oMhtml = Nothing

            Dim oVBA As New clVBA(DataBlock, "clHtmlReport:FillHTMLDoc")

            Dim htmlOutput As String = oMhtmldoc.GetHtmlPart()

            Dim strDetailTemplate As String = String.Empty
            Dim strFooterTemplate As String = String.Empty

            Dim lDetailStart As Integer = htmlOutput.IndexOf("<detail>", StringComparison.CurrentCultureIgnoreCase)

            If lDetailStart > 0 Then
                Dim lDetailEnd As Integer = htmlOutput.IndexOf("</detail>", StringComparison.CurrentCultureIgnoreCase)
                If lDetailEnd < 0 Then
                    mdTools.ShowError(mdGlobals._T("FillHTMLDoc der Tag ""</detail>"" wurde nicht gefunden.", Nothing))
                End If

                ' The offsets 8 and 9 are the lengths of "<detail>" and "</detail>". For
                ' example, with "<detail>" at 100 and "</detail>" at 150, the detail template
                ' is characters 108 to 149 and the footer template starts at 159.
                strDetailTemplate = htmlOutput.Substring(lDetailStart + 8, lDetailEnd - lDetailStart - 8)
                strFooterTemplate = htmlOutput.Substring(lDetailEnd + 9)
                htmlOutput = htmlOutput.Left(lDetailStart)
            End If

            moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, -1)

            ' Nothing is written unless the query returned at least one row. With no rows,
            ' MHTML keeps the unfilled template and FileSize is left unchanged.
            If moData.IsInitialized Then
                If moData.Rows.Count > 0 Then
                    Dim oRow = moData.Rows(0)

                    Dim out As New System.Text.StringBuilder()

                    out.Append(FillHTMLPart(oVBA, htmlOutput, moData))

                    If Not String.IsNullOrEmpty(strDetailTemplate) Then
                        For Each oRow In moData.Rows
                            out.Append(FillHTMLPart(oVBA, strDetailTemplate, moData))
                        Next
                    End If

                    out.Append(FillHTMLPart(oVBA, strFooterTemplate, moData))

                    Dim strHeader As String = mdTypes.MakeText(DataBlock.GetFieldData("90006"))
                    Dim strFooter As String = mdTypes.MakeText(DataBlock.GetFieldData("90007"))
                    Dim strMetaID As String = mdTypes.MakeText(DataBlock.GetFieldData("90819"))

                    Dim html = out.ToString()

                    ' The order is styles into HEAD, then header after the BODY opening tag,
                    ' then footer before the closing tag. Each step searches the output of the
                    ' previous one.
                    If strMetaID.IsNotEmpty Then
                        html = InsertHtmlBlockFromHtmlReportInMeta(oMhtmldoc, html, strMetaID)
                    End If

                    If strHeader.IsNotEmpty Then
                        html = InsertHtmlBlockFromHtmlReportAtHead(oMhtmldoc, html, strHeader)
                    End If

                    If strFooter.IsNotEmpty Then
                        html = InsertHtmlBlockFromHtmlReportAtEnd(oMhtmldoc, html, strFooter)
                    End If

                    oMhtmldoc.SetHtmlPart(html)

                    ' Stored as UTF-8. MHTMLDocument and ExportAsEMail decode with UTF-8, so
                    ' both sides must keep the same encoding.
                    MHTML.BinaryData = Encoding.UTF8.GetBytes(oMhtmldoc.GetMHT())

                    ' HTML output always counts as one page.
                    FileSize = MHTML.BinaryData.Length
                    PageCount = 1
                End If
            End If
        Catch ex As Exception
            mdTracer.TraceInfo("Error in HtmlReport.Fill: " & ex.Message)
        End Try
    End Sub

    Private Function InsertHtmlBlockFromHtmlReportAtHead(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPosition As Integer = strHtmlOutput.IndexOfPattern("\< *BODY.*?\>", False, False)
        Return InsertHtmlBlockFromHtmlReportBody(oMhtmldoc, strHtmlOutput, strReportID, insertPosition)
    End Function

    Private Function InsertHtmlBlockFromHtmlReportAtEnd(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPosition As Integer = strHtmlOutput.IndexOfPattern("\< */ *BODY\>", False, True)
        Return InsertHtmlBlockFromHtmlReportBody(oMhtmldoc, strHtmlOutput, strReportID, insertPosition)
    End Function

    Private Function InsertHtmlBlockFromHtmlReportInMeta(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPosition As Integer = strHtmlOutput.IndexOfPattern("\< */ *HEAD\>", False, True)
        ' The STYLE block is inserted first and the link tags are then inserted at the same
        ' position. They end up in front of it, and each later link lands before the earlier
        ' ones.
        Return InsertHtmlStyleLinksFromHtmlReportInMeta(InsertHtmlBlockFromHtmlReportMeta(oMhtmldoc, strHtmlOutput, strReportID, insertPosition), strReportID, insertPosition)
    End Function

    Private Function InsertHtmlStyleLinksFromHtmlReportInMeta(strHtmlOutput As String, strReportID As String, insertPos As Integer) As String
        Dim oReportBlock As clDataBlock = DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)

        Dim oRow As clRowData = oReportBlock.GetRow(New clRowIdentifier(strReportID, eAgentur.xtbl.RE.Table), False, False)

        Dim oHTMLReport As clHTMLReport
        Dim oReport As clRowData.clFieldData = oRow.FieldData("90801", Nothing)

        If oReport.ValueInteger = enReportSubTypes.enRST_Select Then
            Dim oGenerator As New clSelectReportReport(oReportBlock, moFillBasis, moJob, Me, True, Me.ParameterCache)
            Dim oSelectReportData = oGenerator.SelectReportData(moJob.Locale).ReportData
            ' Select-type reports resolve the report to use for the job's locale before
            ' loading it.
            oHTMLReport = oSelectReportData.LoadReport(moJob, Me, ParameterCache)
        Else
            oHTMLReport = New clHTMLReport(oReportBlock, oRow, moJob, Me, True, Me.ParameterCache)
        End If

        Dim strHead = GetHtmlPart(oHTMLReport, "HEAD", True)
        For Each oThing As Match In Regex.Matches(strHead, "<link.*""\s*?>")
            If oThing.Success Then
                strHtmlOutput = strHtmlOutput.Insert(insertPos, oThing.Value)
            End If
        Next

        Return strHtmlOutput
    End Function

    Private Function GetHtmlPart(oHtmlReport As clHTMLReport, strOuterElement As String, bWithOuterElement As Boolean) As String
        Dim oMhtmldoc As New clMimeDocument

        Using oMhtml As New IO.StreamReader(oHtmlReport.MHTML.Stream)
            oMhtmldoc.ParseMHT(oMhtml.ReadToEnd())
        End Using

        Dim strHtml As String = oMhtmldoc.GetHtmlPart()

        Dim startInsertPos = strHtml.IndexOfPattern("\< *" + strOuterElement + ".*?\>", False, bWithOuterElement)
        Dim endInsertPos = strHtml.IndexOfPattern("\< */ *" + strOuterElement + "\>", False, Not bWithOuterElement)

        Dim strPart As String

        ' Both tags must be found and in order. Otherwise an error is shown and an empty part
        ' is returned, so nothing visible is inserted.
        If startInsertPos > 0 AndAlso endInsertPos > startInsertPos Then
            strPart = strHtml.Substring(startInsertPos, endInsertPos - startInsertPos)
        Else
            mdTools.ShowError(mdGlobals._T("clHtmlReport Header/Footer/Style: could not determine html part for insert", Nothing))
            strPart = ""
        End If
        Return strPart
    End Function

    Private Function InsertHtmlBlockFromHtmlReportBody(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer) As String
        Return InsertHtmlBlockFromHtmlReport(oMhtmldoc, strHtml, strReportID, insertPos, "BODY", False)
    End Function

    Private Function InsertHtmlBlockFromHtmlReportMeta(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer) As String
        Return InsertHtmlBlockFromHtmlReport(oMhtmldoc, strHtml, strReportID, insertPos, "STYLE", True)
    End Function

    ' Die Funktion nimmt die existierende HTML-Ausgabe und ein MHT-Objekt und das Insert-Template.
    ' Es synthetisiert ein HTML für den Inhalt und fügt es an der angegebenen Stelle ein
    ' Rückgabe ist der in das Template integrierte Inhalt
    Private Function InsertHtmlBlockFromHtmlReport(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer, strOuterElement As String, bWithOuterElement As Boolean) As String

        ' This stops a report from using itself as header, footer or stationery. Only direct
        ' self-reference is detected.
        If moFillBasis.Key = strReportID Then
            ' Schutz vor einer rekursiven Aktion

            Throw New MimevelException(mdGlobals._TF("Der Bericht {0} verwendet sich selbst als Kopf-/ Fußzeile oder Briefpaier ", strReportID))

        End If

        ' A position of zero or below counts as not found. The HTML is then returned
        ' unchanged.
        If insertPos <= 0 Then

            mdTools.ShowError(mdGlobals._T("clHtmlReport Header/Footer/Style: could not determine insert position in main report html", Nothing))
            Return strHtml

        End If


        Dim oReportBlock As clDataBlock = DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)

        Dim oRow As clRowData = oReportBlock.GetRow(New clRowIdentifier(strReportID, eAgentur.xtbl.RE.Table), False, False)

        Dim oHTMLReport As clHTMLReport

        If oRow.FieldData("90801", Nothing).ValueInteger = enReportSubTypes.enRST_Select Then
            Dim oGenerator As New clSelectReportReport(oReportBlock, moFillBasis, moJob, Me, True, Me.ParameterCache)
            Dim oSelectReportData = oGenerator.SelectReportData(moJob.Locale).ReportData
            oHTMLReport = oSelectReportData.LoadReport(moJob, Me, ParameterCache)
        Else
            oHTMLReport = New clHTMLReport(oReportBlock, oRow, moJob, Me, True, Me.ParameterCache)
        End If

        Dim oPartMhtmldoc As New clMimeDocument

        Using oMhtml As New IO.StreamReader(oHTMLReport.MHTML.Stream)
            oPartMhtmldoc.ParseMHT(oMhtml.ReadToEnd())
        End Using

        Dim part As String = GetHtmlPart(oHTMLReport, strOuterElement, bWithOuterElement)

        ' The part above comes from the unfilled template. Running the sub-report loads its
        ' data, which FillPlaceholders needs: it fills nothing while moData is Nothing.
        oHTMLReport.RunReport()

        oHTMLReport.FillHTMLDoc()

        part = oHTMLReport.FillPlaceholders(part)

        strHtml = strHtml.Insert(insertPos, part)

        Try

            ' Non-HTML parts of the sub-report, such as images, are copied into the main
            ' document so the inserted HTML can reference them. A failure here is logged and
            ' the inserted HTML is kept.
            For j As Integer = 0 To oPartMhtmldoc.PartCount - 1

                Dim origPart = oPartMhtmldoc.GetPart(j)

                If origPart.ContentType.MediaType <> "text/html" Then
                    Dim oMimePart As AlternateView = TryCast(origPart, AlternateView)
                    If Not oMimePart Is Nothing Then

                        oMhtmldoc.AddPart(oMimePart.BaseUri.AbsoluteUri, origPart.ContentStream, origPart.ContentType.MediaType, Path.GetFileName(oMimePart.BaseUri.AbsolutePath))

                    End If

                End If

            Next

        Catch ex As Exception

            mdLogger.LogException("clHtmlPart.InsertHtmlBlockFromHtmlReport during Attachment copy", ex)

        End Try


        Return strHtml

    End Function


    Friend Function FillHTMLPart(oVBA As clVBA, htmlOutput As String, oRS As DataTable) As String
        Return FillHTMLPart(DataBlock, oVBA, htmlOutput, oRS, Me, moJob.Language, moJob.DefaultLanguage, moJob.Locale, moJob)
    End Function

    ''' <summary>
    ''' Built HTML from template and data set
    ''' </summary>
    Friend Shared Function FillHTMLPart(DataBlock As clDataBlock,
                                        oVBA As clVBA,
                                        htmlOutput As String,
                                        oRS As DataTable,
                                        oRow As DataRow,
                                        Optional ByVal strLanguage As String = "de",
                                        Optional ByVal strDefaultLanguage As String = "de",
                                        Optional ByVal strLocale As String = "DE") As String
        Return FillHTMLPart(DataBlock, oVBA, htmlOutput, oRS, (New DataRowAccessor(oRow)), strLanguage, strDefaultLanguage, strLocale, Nothing)
    End Function

    ''' <summary>
    ''' Built HTML from template and data set
    ''' </summary>
    Friend Shared Function FillHTMLPart(DataBlock As clDataBlock,
                                        oVBA As clVBA,
                                        htmlOutput As String,
                                        oRS As DataTable,
                                        oRow As mdReport.IDataAccessor,
                                        Optional ByVal strLanguage As String = "de",
                                        Optional ByVal strDefaultLanguage As String = "de",
                                        Optional ByVal strLocale As String = "DE",
                                        Optional ByVal oPrintJob As clPrintJob = Nothing) As String
        ' An empty template yields an empty string before the table is checked.
        If String.IsNullOrEmpty(htmlOutput) Then
            Return String.Empty
        End If

        If oRS Is Nothing Then
            Throw New MimevelException("FillHTMLPart: oRS is Nothing")
        End If

        If oRS.Columns Is Nothing Then
            Throw New MimevelException("FillHTMLPart: oRS is Nothing")
        End If

        htmlOutput = Replacei18nTags(DataBlock, htmlOutput, mdTools.Coalesce(strLocale, strLanguage), strDefaultLanguage)

        If oRS.Columns Is Nothing Then
            Throw New MimevelException($"FillHTMLPart: htmlOutput is Nothing after Replacei18nTags with strLanguage={strLanguage} strDefaultLanguage={strDefaultLanguage}")
        End If

        For Each strPlaceholder In GetFields(htmlOutput)
            If Not String.IsNullOrEmpty(strPlaceholder) Then
                Dim strActualFieldname As String = Nothing
                Dim strActualFieldFormat As String = Nothing
                Dim strPlaceholderWithoutFormat = strPlaceholder
                ' Only the text between the first and second colon is used as the format. For
                ' example, "Price:N2" gives field "Price" with format "N2".
                If strPlaceholderWithoutFormat.Contains(":") Then
                    strActualFieldFormat = strPlaceholderWithoutFormat.Split(":"c)(1)
                    strPlaceholderWithoutFormat = strPlaceholderWithoutFormat.Split(":"c)(0)
                End If

                'Von einem Platzhalter ohne Tabelle ausgegangen und nun noch versucht eine Tabelle mit Spaltenangabe zu finden
                Dim parts = strPlaceholderWithoutFormat.ToLower().Split(".")
                For Each item In DataBlock.FieldMap
                    ' A "table.field" placeholder is matched case-insensitively against
                    ' friendly names. If several map entries match, the last one wins.
                    If parts.Length = 2 Then
                        If item.Value.Table.FriendlyName.EqualsCI(parts(0)) AndAlso item.Value.FriendlyName.EqualsCI(parts(1)) Then
                            strActualFieldname = item.Value.RealFieldName
                        End If
                    End If
                Next

                If strActualFieldname Is Nothing Then
                    ' A placeholder that is a field ID maps to its real column name only when
                    ' that column exists and the placeholder is not itself a column name.
                    If FieldMap.ContainsKey(strPlaceholderWithoutFormat) AndAlso oRS.Columns.Contains(FieldMap(strPlaceholderWithoutFormat).RealFieldName) AndAlso Not oRS.Columns.Contains(strPlaceholderWithoutFormat) Then
                        strActualFieldname = FieldMap(strPlaceholderWithoutFormat).RealFieldName
                    Else
                        strActualFieldname = strPlaceholderWithoutFormat
                    End If
                End If

                Dim value As Object
                If oRS.Columns.Contains(strActualFieldname) Then
                    value = oRow(strActualFieldname)
                    Dim id = DataBlock.FieldMap.FieldIDbyRealName(strActualFieldname)
                    Dim strFormat As String = strActualFieldFormat 'Kann aus dem Platzhalter definiert werden
                    If mdTools.IsNotEmpty(id) Then
                        ' A format from the field definition replaces the placeholder's format
                        ' here. Below, a non-empty placeholder format wins again once a value
                        ' exists.
                        strFormat = DataBlock.FieldMap(id)?.FieldFormat 'Wird aus der Definition des Positionsfeldes verwendet
                    End If
                    If value IsNot Nothing Then
                        'Bei einer Definition mit dem Symbol | wird nur der Teil vor dem Symbol als Format verwendet
                        If Not String.IsNullOrEmpty(strActualFieldFormat) Then
                            strFormat = strActualFieldFormat
                            If strFormat.Contains("|") Then
                                ' For example, "N2|x" uses just "N2".
                                strFormat = strFormat.Split("|"c)(0)
                            End If
                        End If

                        If mdTools.IsNotEmpty(strLanguage) AndAlso mdTools.IsNotEmpty(strLocale) AndAlso mdTools.IsNotEmpty(strFormat) Then
                            ' The culture is built from language and locale, for example "de"
                            ' and "DE" give "de-DE".
                            value = Format(value, strFormat, $"{strLanguage}-{strLocale}")
                        ElseIf Not String.IsNullOrEmpty(strFormat) Then
                            value = Format(value, strFormat, Nothing)
                        End If
                    End If
                ElseIf strActualFieldname.StartsWith("="c) Then
                    strActualFieldname = clReportEventHandler.FixExpression(strActualFieldname, "FetchData", Nothing)
                    ' Expression placeholders starting with "=" are evaluated as report code.
                    ' A referenced field that is not a column becomes a quoted text stating it
                    ' was not found.
                    value = mdReport.EvaluateReportCode(oVBA, strActualFieldname, Function(f) If(oRS.Columns.Contains(f), mdTypes.MakeText(oRow(f)), $"""<<Feld {f} nicht gefunden>>"""), oPrintJob)
                Else
                    value = ""
                    'Handelt es sich um ein zusätzliches Feld?
                    If oPrintJob IsNot Nothing AndAlso oPrintJob.AdditionalFillValues IsNot Nothing AndAlso oPrintJob.AdditionalFillValues.ContainsKey(strPlaceholder) Then
                        value = oPrintJob.AdditionalFillValues(strPlaceholder)
                    End If
                End If

                Dim replace As String = mdDeEncode.Decode(mdTypes.MakeText(value))
                ' This replaces every occurrence of the placeholder, so repeated placeholders
                ' in the template all get the same value.
                htmlOutput = htmlOutput.Replace("%[" + strPlaceholder + "]%", replace)
            End If
        Next

        Return htmlOutput
    End Function

    Public Function FillPlaceholders(text As String) As String Implements IEmailReport.FillPlaceholders
        Try
            Dim oVBA As New clVBA(DataBlock, "clHtmlReport:FillHTMLDoc")
            If moData IsNot Nothing Then
                If moData.IsInitialized Then
                    If moData.Rows.Count > 0 Then
                        Dim oRow = moData.Rows(0)
                        text = FillHTMLPart(oVBA, text, moData)
                    End If
                End If
            End If
        Catch ex As Exception
            mdLogger.LogException("clMetaReport.FillPlaceholders", ex)
        End Try

        Return text
    End Function

    Private ReadOnly Property Item(name As String) As Object Implements IDataAccessor.Item
        Get
            ' Field values come from the script, using row 0. The row is Nothing before
            ' FillHTMLDoc has loaded data.
            Return moBaseEmailReportScript.GetFieldValue(If(moData IsNot Nothing, moData.Rows(0), Nothing), name)
        End Get
    End Property

    Public Function MHTMLDocument() As clMimeDocument
        Dim oMhtmldoc As New clMimeDocument
        oMhtmldoc.ParseMHT(Encoding.UTF8.GetString(MHTML.BinaryData))
        Return oMhtmldoc
    End Function


    ''' <summary>
    ''' HTML reports cannot be printed. This always throws.
    ''' </summary>
    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        Throw New MimevelException("clHTMLReport: Der Druck von HTML Berichten ist nicht möglich!")
    End Function

    Public Overrides Function RunReport() As Boolean
        Fill()

        Return True
    End Function

    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
        Return {mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL}
    End Function

    Public Overrides Sub Export(lType As enExportFormat, stm As IO.Stream, eExportIntention As enExportIntention)
        ' MAIL counts as available but is rejected below. E-mail output goes through
        ' ExportAsEMail instead. Errors are shown, not rethrown.
        If Not AvailableExportFormats.Contains(lType) Then
            Throw New MimevelException("clHTMLReport: Der Export von HTML Berichten ist ausschließlich als HTML möglich!")
        End If

        Try
            Select Case lType
                Case mdReport.enExportFormat.HTML
                    SaveAs(stm)
                Case mdReport.enExportFormat.MAIL
                    Throw New MimevelException("clHTMLReport: Der Export von HTML Berichten ist ausschließlich als HTML möglich!")
            End Select
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property

    Private ReadOnly Property IParentReportInfo_ParameterCache As ReportParameterCache Implements IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    Private ReadOnly Property IParentReportInfo_ReportLevel As Integer Implements IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

    Public Overrides Function GetImage() As Bitmap
        Return Nothing
    End Function

    ''' <summary>
    ''' After this, MHTML is Nothing, so saving, exporting or reading the document no longer
    ''' works.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        ParameterCache = Nothing

        If MHTML IsNot Nothing Then
            MHTML.Clear()
        End If
        MHTML = Nothing

        If moData IsNot Nothing Then
            moData.Dispose()
        End If
        moData = Nothing
    End Sub

    Protected moBaseEmailReportScript As mdBaseScripts.BaseEmailReport = Nothing

    Public Overrides Function ExportAsEMail() As AlternateView
        Dim oMhtmldoc As New clMimeDocument
        oMhtmldoc.ParseMHT(Encoding.UTF8.GetString(Me.MHTML.BinaryData))


        ' The script may change the parsed document before the e-mail view is built from it.
        moBaseEmailReportScript.BeforeCreateEMail(Me, New mdBaseScripts.BaseEmailReport.BeforeEmailCreatedEventArgs(oMhtmldoc))

        Dim oView = CreateEMailFromMHTDocument(oMhtmldoc)

        moBaseEmailReportScript.AfterEMailCreated(Me, New mdBaseScripts.BaseEmailReport.AfterEmailCreatedEventArgs(oView))

        Return oView
    End Function

    Public Shared Function CreateEMailFromMHTDocument(mhtmlDoc As clMimeDocument) As AlternateView
        Dim en As String = "utf-8"

        ' A double-quoted src or href is rewritten to "cid:" when a resource part's base URI
        ' ends with "/" plus the link target. Part 0 is the HTML itself, so the search starts
        ' at 1. Links with no matching part are left unchanged.
        Dim str = Regex.Replace(mhtmlDoc.GetHtmlPart(), "(src|href)\s*=""(.*?)""", Function(match As Match)
                                                                                       Dim strLinktarget = "/" & match.Groups(2).Value

                                                                                       For i = 1 To mhtmlDoc.PartCount - 1
                                                                                           Dim oPart As AlternateView = CType(mhtmlDoc.GetPart(i), Global.System.Net.Mail.AlternateView)

                                                                                           If oPart.BaseUri.OriginalString.EndsWith(strLinktarget) Then
                                                                                               Return match.Groups(1).Value & "=""cid:" & oPart.ContentId & """"
                                                                                           End If
                                                                                       Next

                                                                                       Return match.Value
                                                                                   End Function)

        ' The offset 20 is the length of the quoted text "text/html; charset=". The charset
        ' name runs up to the next double quote. Any name outside the listed patterns falls
        ' back to utf-8.
        Dim nEncIndex = str.IndexOf("""text/html; charset=")

        If nEncIndex > 0 Then
            en = str.Substring(nEncIndex + 20, 50).Split(""""c)(0)

            If Not (en Like "windows-1252" OrElse
                    en Like "utf-8" OrElse
                    en Like "iso-8859*" OrElse
                    en Like "us-ascii") Then

                'Ungültiger Zeichensatz
                en = "utf-8"

            End If
        End If

        Dim view = AlternateView.CreateAlternateViewFromString(str, Encoding.GetEncoding(en), "text/html")
        ' Quoted-printable keeps the HTML body mostly readable and keeps line lengths within
        ' mail limits.
        view.TransferEncoding = Net.Mime.TransferEncoding.QuotedPrintable

        Dim basePath = mhtmlDoc.GetAlternateViewPart(0).BaseUri.AbsoluteUri

        ' For file URIs the base is cut back to its directory, so resource keys below can be
        ' made relative to the HTML part.
        If basePath.StartsWith("file:") Then
            basePath = basePath.Left(basePath.LastIndexOf("/"c))
        End If

        For i = 1 To mhtmlDoc.PartCount - 1
            Dim oPart As AlternateView = CType(mhtmlDoc.GetPart(i), Global.System.Net.Mail.AlternateView)

            Dim resource As New LinkedResource(oPart.ContentStream, oPart.ContentType.MediaType.ToString)
            resource.ContentType.MediaType = resource.ContentType.MediaType.ToString
            resource.ContentId = oPart.ContentId

            Dim strKey = oPart.BaseUri.AbsoluteUri

            ' These three helper files are never attached as linked resources.
            If Not strKey.EndsWith("/themedata.thmx") AndAlso 'PowerPoint Bug 
               Not strKey.EndsWith("/colorschememapping.xml") AndAlso 'PowerPoint Bug 
               Not strKey.EndsWith("/filelist.xml") Then 'PowerPoint Bug 

                If strKey.StartsWith("file:") Then
                    If strKey.StartsWith(basePath) Then
                        ' The +1 also drops the slash after the base path, so the key becomes
                        ' a relative path under it.
                        strKey = strKey.Substring(basePath.Length + 1)
                    Else
                        strKey = strKey.Substring(strKey.LastIndexOf(":/") + 2)
                    End If
                End If

                resource.ContentLink = New Uri(strKey, UriKind.RelativeOrAbsolute)

                view.LinkedResources.Add(resource)
            End If
        Next

        Return view
    End Function

    ''' <summary>
    ''' Returns each placeholder's inner text, including any ":format" suffix.
    ''' </summary>
    Public Shared Function GetFields(htmlInput As String) As String()
        Dim results = New List(Of String)

        ' The match is lazy and excludes "<" and ">", so a placeholder split by markup is not
        ' recognised.
        Dim regexPlaceHolder As Regex = New Regex("%\[([^<>]+?)\]%")

        For Each match As Match In regexPlaceHolder.Matches(htmlInput)
            Dim value = match.Groups(0).Value
            If value.StartsWith("%[") AndAlso value.EndsWith("]%") Then
                ' This strips the two-character delimiters on each side. Duplicates are kept.
                results.Add(value.Substring(2, value.Length - 4))
            End If
        Next

        Return results.ToArray()
    End Function

    Public Shared Function Geti18nKeys(htmlInput As String) As String()
        Dim results = New List(Of String)

        Dim regex18Start As Regex = New Regex("<i18n>.*<\/i18n>")

        For Each match As Match In regex18Start.Matches(htmlInput)
            Dim value = match.Groups(0).Value
            If value.StartsWith("<i18n>") AndAlso value.EndsWith("</i18n>") Then
                ' The 6 and 13 are the lengths of "<i18n>" and of both tags together. For
                ' example, "<i18n>Total</i18n>" yields "Total".
                results.Add(value.Substring(6, value.Length - 13))
            End If
        Next

        Return results.ToArray()
    End Function

    Public Shared Function Replacei18nTags(oDataBlock As clDataBlock, htmlInput As String, strLanguage As String, strDefaultLanguage As String) As String
        Try
            Dim mdKeys = Geti18nKeys(htmlInput.ToString)

            If mdKeys.Length > 0 Then
                Dim oTranslations = GetTranslations(oDataBlock, mdKeys.ToArray(), strLanguage, strDefaultLanguage)
                For Each strKey In mdKeys
                    ' Any exception while translating is logged, and the text is returned with
                    ' the replacements made so far.
                    htmlInput = htmlInput.Replace("<i18n>" + strKey + "</i18n>", oTranslations(strKey).FieldData("46800", Nothing).ValueString)
                Next
            End If
        Catch ex As Exception
            mdLogger.LogException("clHtmlReport.Replacei18nTags", ex)
        End Try

        Return htmlInput
    End Function

    ''' <summary>
    ''' Wraps a DataRow so the shared FillHTMLPart can read fields by column name.
    ''' </summary>
    Public Class DataRowAccessor
        Implements IDataAccessor
        Dim moRow As DataRow
        Public Sub New(oRow As DataRow)
            moRow = oRow
        End Sub

        Public Overridable ReadOnly Property Item(name As String) As Object Implements IDataAccessor.Item
            Get
                Return moRow.Item(name)
            End Get
        End Property
    End Class


    Protected moJob As clPrintJob


    Protected moFillBasis As clRowData


    Protected MHTML As clBLOB = New clBLOB


    Protected _AvailableExportFormats As enExportFormat() = GetSupportedExportFormats()


End Class
