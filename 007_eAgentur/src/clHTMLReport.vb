' Builds an HTML report as an MHTML document from a report record: the constructor reads the
' record's name, template, query and where clause, chooses a script object and prepares the SQL,
' which also decides whether any data exists. RunReport calls the script's BeforeFill hook, then
' FillHTMLDoc, then AfterFill; the result lives in the MHTML blob, which SaveAs, Save, Export and
' ExportAsEMail read. Headers, footers, stationery and style links come from other report records:
' each is loaded as a child report sharing this report's ParameterCache at ReportLevel + 1,
' filled, and spliced into this HTML at a tag position, and its non-HTML MIME parts are copied
' along. i18n tags and %[field]% placeholders are resolved against translation rows and the
' report's data.
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Text
Imports mimevel.common
Imports System.IO
Imports eAgentur.mdReport
Imports mimevel.common.Exceptions


Partial Public Class clHTMLReport
    Inherits clReportBase
    Implements IEmailReport, IDataAccessor, IParentReportInfo

    ''' <summary>
    ''' Works on the Clone of oFillBasis rather than the passed row, so Save's SetFieldData writes
    ''' to that clone before UpdateData persists it.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As IParentReportInfo, bNonInteractive As Boolean, oParameterCache As ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone

        Me.ReportName = mdTypes.MakeText(DataBlock.GetFieldData("90001"))
        Me.TemplateFile = mdTools.FixPath(mdTypes.MakeText(DataBlock.GetFieldData("90002")))
        Me.QueryString = mdTypes.MakeText(DataBlock.GetFieldData("90003"))
        Me.WhereClause = mdTypes.MakeText(DataBlock.GetFieldData("90004"))

        ' Both branches assign moBaseEmailReportScript, so Fill, ExportAsEMail and Item can call
        ' its hooks without a Nothing check; a named script also gets its own clVBA.
        Dim strScriptName As String = DataBlock("90821").ValueString

        If strScriptName.IsNotEmpty Then
            moBaseEmailReportScript = mdGlobals.ScriptManager.GetScriptInstance(DataBlock, strScriptName, "clHtmlReport Script", Nothing)
            moBaseEmailReportScript.vb = New clVBA(DataBlock, "clMetaReport")
        Else
            moBaseEmailReportScript = New mdBaseScripts.BaseEmailReport
        End If

        If oParameterCache IsNot Nothing Then
            Me.ParameterCache = oParameterCache
        End If

        ' The parent's cache is assigned after oParameterCache, so when both are given the
        ' parent's wins. A top-level report keeps level 0, and a header inserted into it gets
        ' level 1.
        If oParentReport IsNot Nothing Then
            Me.ParameterCache = oParentReport.ParameterCache
            Me.ReportLevel = oParentReport.ReportLevel + 1
        End If

        ' A stored MHTML in field 90800 is loaded as hex text into the blob; Save writes the same
        ' field back, so the two form a round trip.
        If DataBlock.GetFieldData("90800") IsNot Nothing Then
            MHTML.MimeType = "mhtml"
            MHTML.HexString = mdTypes.MakeText(DataBlock.GetFieldData("90800"))
        End If

        ' SetSQL gets the raw field values, not the QueryString and WhereClause properties set
        ' above.
        SetSQL(mdTypes.MakeText(DataBlock.GetFieldData("90003")), mdTypes.MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
    End Sub

    Public Overrides ReadOnly Property ReportType As enReportType
        Get
            Return enReportType.enRT_HTMLMerge
        End Get
    End Property

    Protected mstrCode As String = ""

    ''' <summary>
    ''' A fresh cache for a top-level report; the constructor replaces it when a cache or parent is
    ''' passed.
    ''' </summary>
    Protected ParameterCache As ReportParameterCache = New ReportParameterCache

    Protected ReportLevel As Integer = 0

    ''' <summary>
    ''' Builds the report query twice through BuildReportQuery: the first result, built with -1, is
    ''' kept in mstrSQL for GetSQL; the second, built with 1, is run only to learn whether any data
    ''' comes back.
    ''' </summary>
    Private Overloads Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)

        mstrSQL = BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)

        ' Only with a query but no where clause, and when fill-basis field 90005 has bit 7 or 6
        ' set and field 90801 equals the HTML-merge type, is the query prefixed with a DECLARE of
        ' @DistributionOwner. The UID has its quotes doubled, so ab'c becomes 'ab''c', keeping the
        ' literal intact.
        If mdTools.IsEmpty(WhereClause) AndAlso mdTools.IsNotEmpty(QueryString) Then
            If mdTools.IsBitSet(moFillBasis.FieldData("90005", Nothing).ValueInteger, 7) OrElse mdTools.IsBitSet(moFillBasis.FieldData("90005", Nothing).ValueInteger, 6) Then
                ' 7 -> Dokument Papierkorb
                ' 6 -> Dokument Archiv
                If moFillBasis.FieldData("90801", Nothing).ValueInteger = mdTypes.MakeInt(enReportType.enRT_HTMLMerge) Then
                    mstrSQL = $"DECLARE @DistributionOwner AS VARCHAR(MAX) = '{mdGlobals.Settings.UID.Replace("'", "''")}'{vbNewLine}{mstrSQL}"
                End If
            End If
        End If

        ' On a user cancel the probe query is skipped and the report counts as empty; otherwise it
        ' is empty exactly when GetListFromQuery returns Nothing.
        If (mdReport.IsUserCanceled(ParameterCache)) Then
            MessageBox.Show(mdGlobals._T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
        Else
            mbDataEmpty = IsNothing(DataBlock.GetDataEngine.GetListFromQuery(BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, 1, Nothing, True, moJob.AddressUsage), False, False, Nothing, True, -1))
        End If

    End Sub


    ''' <summary>
    ''' The script hooks wrap FillHTMLDoc, so BeforeFill can change state that the fill reads and
    ''' AfterFill sees the finished document.
    ''' </summary>
    Private Sub Fill()
        moBaseEmailReportScript.BeforeFill(Me, EventArgs.Empty)

        FillHTMLDoc()

        moBaseEmailReportScript.AfterFill(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Read by FillPlaceholders and Item, both of which use only its first row, and disposed in
    ''' DisposeObjects.
    ''' </summary>
    Dim moData As DataTable = Nothing

    Public Sub SaveAs(strFileName As String)
        MHTML.SaveFile(strFileName)
    End Sub
    Public Sub SaveAs(stm As System.IO.Stream)
        MHTML.SaveStream(stm)
    End Sub
    ''' <summary>
    ''' Stores the current blob as hex into field 90800 of the fill-basis clone and writes that row
    ''' back through the data engine.
    ''' </summary>
    Public Sub Save()

        moFillBasis.SetFieldData(DataBlock.FieldMap("90800"), MHTML.HexString)

        clDataEngine.UpdateData(DataBlock, moFillBasis, Nothing, Nothing)
    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function

    ''' <summary>
    ''' Inserts at the position IndexOfPattern reports for the opening BODY tag;
    ''' InsertHtmlBlockFromHtmlReport rejects positions of 0 or below.
    ''' </summary>
    Private Function InsertHtmlBlockFromHtmlReportAtHead(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPosition As Integer = strHtmlOutput.IndexOfPattern("\< *BODY.*?\>", False, False)
        Return InsertHtmlBlockFromHtmlReportBody(oMhtmldoc, strHtmlOutput, strReportID, insertPosition)
    End Function

    ''' <summary>
    ''' Same as the head variant, but uses the position reported for the closing BODY tag.
    ''' </summary>
    Private Function InsertHtmlBlockFromHtmlReportAtEnd(oMhtmldoc As clMimeDocument, strHtmlOutput As String, strReportID As String) As String
        Dim insertPosition As Integer = strHtmlOutput.IndexOfPattern("\< */ *BODY\>", False, True)
        Return InsertHtmlBlockFromHtmlReportBody(oMhtmldoc, strHtmlOutput, strReportID, insertPosition)
    End Function

    ''' <summary>
    ''' Loads the referenced report the same way InsertHtmlBlockFromHtmlReport does and copies every
    ''' &lt;link ...&gt; match from its HEAD into strHtmlOutput. All matches go to the same
    ''' insertPos, so links A then B end up as B A.
    ''' </summary>
    Private Function InsertHtmlStyleLinksFromHtmlReportInMeta(strHtmlOutput As String, strReportID As String, insertPos As Integer) As String
        Dim oReportBlock As clDataBlock = DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)

        Dim oRow As clRowData = oReportBlock.GetRow(New clRowIdentifier(strReportID, eAgentur.xtbl.RE.Table), False, False)

        Dim oHTMLReport As clHTMLReport
        Dim oReport As clRowData.clFieldData = oRow.FieldData("90801", Nothing)

        ' A select-report record only selects the real report: the generator resolves it for the
        ' job locale, and LoadReport returns the report that gets used.
        If oReport.ValueInteger = enReportType.enRT_SelectReport Then
            Dim oGenerator As New clSelectReportReport(oReportBlock, moFillBasis, moJob, Me, True, Me.ParameterCache)
            Dim oSelectReportData = oGenerator.SelectReportData(moJob.Locale).ReportData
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

    ''' <summary>
    ''' Inserts the inner content of the child report's BODY, without the BODY tags themselves.
    ''' </summary>
    Private Function InsertHtmlBlockFromHtmlReportBody(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer) As String
        Return InsertHtmlBlockFromHtmlReport(oMhtmldoc, strHtml, strReportID, insertPos, "BODY", False)
    End Function

    ''' <summary>
    ''' Inserts the child report's STYLE element including its tags.
    ''' </summary>
    Private Function InsertHtmlBlockFromHtmlReportMeta(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer) As String
        Return InsertHtmlBlockFromHtmlReport(oMhtmldoc, strHtml, strReportID, insertPos, "STYLE", True)
    End Function

    ' Die Funktion nimmt die existierende HTML-Ausgabe und ein MHT-Objekt und das Insert-Template.
    ' Es synthetisiert ein HTML für den Inhalt und fügt es an der angegebenen Stelle ein
    ' Rückgabe ist der in das Template integrierte Inhalt
    Private Function InsertHtmlBlockFromHtmlReport(oMhtmldoc As clMimeDocument, strHtml As String, strReportID As String, insertPos As Integer, strOuterElement As String, bWithOuterElement As Boolean) As String

        ' Stops a report from inserting its own record, which would otherwise create child reports
        ' without end.
        If moFillBasis.Key = strReportID Then
            ' Schutz vor einer rekursiven Aktion

            Throw New MimevelException(mdGlobals._TF("Der Bericht {0} verwendet sich selbst als Kopf-/ Fußzeile oder Briefpaier ", strReportID))

        End If

        ' Without a usable position the error is shown and the HTML is returned unchanged rather
        ' than inserted at the start.
        If insertPos <= 0 Then

            mdTools.ShowError(mdGlobals._T("clHtmlReport Header/Footer/Style: could not determine insert position in main report html", Nothing))
            Return strHtml

        End If


        ' The child report is loaded from a clone of the data block with unique IDs, and the row
        ' is looked up by strReportID in the RE table.
        Dim oReportBlock As clDataBlock = DataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)

        Dim oRow As clRowData = oReportBlock.GetRow(New clRowIdentifier(strReportID, eAgentur.xtbl.RE.Table), False, False)

        Dim oHTMLReport As clHTMLReport

        If oRow.FieldData("90801", Nothing).ValueInteger = enReportType.enRT_SelectReport Then
            Dim oGenerator As New clSelectReportReport(oReportBlock, moFillBasis, moJob, Me, True, Me.ParameterCache)
            Dim oSelectReportData = oGenerator.SelectReportData(moJob.Locale).ReportData
            oHTMLReport = oSelectReportData.LoadReport(moJob, Me, ParameterCache)
        Else
            oHTMLReport = New clHTMLReport(oReportBlock, oRow, moJob, Me, True, Me.ParameterCache)
        End If

        ' Parses the child report's stored MHTML so its resources, such as images, can be copied
        ' below.
        Dim oPartMhtmldoc As New clMimeDocument

        Using oMhtml As New IO.StreamReader(oHTMLReport.MHTML.Stream)
            oPartMhtmldoc.ParseMHT(oMhtml.ReadToEnd())
        End Using

        ' The element is taken from the child report before it runs; after RunReport and
        ' FillHTMLDoc its placeholders are filled from the child report's own data, not from this
        ' report's.
        Dim part As String = GetHtmlPart(oHTMLReport, strOuterElement, bWithOuterElement)

        oHTMLReport.RunReport()

        oHTMLReport.FillHTMLDoc()

        part = oHTMLReport.FillPlaceholders(part)

        strHtml = strHtml.Insert(insertPos, part)

        Try

            ' Copies each non-HTML part that is an AlternateView, keyed by its base URI and named
            ' after the file name in that URI's path. A failure here is only logged, so the merged
            ' HTML is still returned.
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


    ''' <summary>
    ''' Passes Me as the data accessor together with the job's language, default language, locale
    ''' and the job itself.
    ''' </summary>
    Friend Overloads Function FillHTMLPart(oVBA As clVBA, htmlOutput As String, oRS As DataTable) As String
        Return FillHTMLPart(DataBlock, oVBA, htmlOutput, oRS, Me, moJob.Language, moJob.DefaultLanguage, moJob.Locale, moJob)
    End Function

    ''' <summary>
    ''' Built HTML from template and data set
    ''' </summary>
    Friend Overloads Shared Function FillHTMLPart(DataBlock As clDataBlock,
                                        oVBA As clVBA,
                                        htmlOutput As String,
                                        oRS As DataTable,
                                        oRow As DataRow,
                                        Optional ByVal strLanguage As String = "de",
                                        Optional ByVal strDefaultLanguage As String = "de",
                                        Optional ByVal strLocale As String = "DE") As String
        ' Wraps the DataRow in a DataRowAccessor and passes no job.
        Return FillHTMLPart(DataBlock, oVBA, htmlOutput, oRS, (New DataRowAccessor(oRow)), strLanguage, strDefaultLanguage, strLocale, Nothing)
    End Function

    ''' <summary>
    ''' Text changes only when moData exists, is initialized and has at least one row. If
    ''' FillHTMLPart throws, the exception is logged and the input text comes back unchanged.
    ''' </summary>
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

    ''' <summary>
    ''' Lets the script resolve a field name against the first data row, or against Nothing when no
    ''' data table is set.
    ''' </summary>
    Private ReadOnly Property Item(name As String) As Object Implements IDataAccessor.Item
        Get
            Return moBaseEmailReportScript.GetFieldValue(If(moData IsNot Nothing, moData.Rows(0), Nothing), name)
        End Get
    End Property

    ''' <summary>
    ''' Decodes the blob bytes as UTF-8 and parses them into a new document on each call, so changes
    ''' to the result do not reach the blob.
    ''' </summary>
    Public Function MHTMLDocument() As clMimeDocument
        Dim oMhtmldoc As New clMimeDocument
        oMhtmldoc.ParseMHT(Encoding.UTF8.GetString(MHTML.BinaryData))
        Return oMhtmldoc
    End Function


    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        Throw New MimevelException("clHTMLReport: Der Druck von HTML Berichten ist nicht möglich!")
    End Function

    ''' <summary>
    ''' Always reports success; the outcome of the fill is in the blob, and DataEmpty tells whether
    ''' there was data.
    ''' </summary>
    Public Overrides Function RunReport() As Boolean
        Fill()

        Return True
    End Function

    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    ''' <summary>
    ''' Also sets the instance's _AvailableExportFormats.
    ''' </summary>
    Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
        Return {mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL}
    End Function

    ''' <summary>
    ''' A format outside the list throws to the caller. Exceptions inside the Try, including the one
    ''' for MAIL, are shown through ShowError and not rethrown.
    ''' </summary>
    Public Overrides Sub Export(lType As enExportFormat, stm As IO.Stream, eExportIntention As enExportIntention)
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

    ''' <summary>
    ''' Child reports created with Me as parent take this cache and this level through these two
    ''' members.
    ''' </summary>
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
    ''' Clears the blob, disposes the data table and sets both fields and the cache to Nothing.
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

    ''' <summary>
    ''' The script may change the parsed document before it becomes an AlternateView and may change
    ''' the view afterwards; the blob itself is not modified here.
    ''' </summary>
    Public Overrides Function ExportAsEMail() As AlternateView
        Dim oMhtmldoc As New clMimeDocument
        oMhtmldoc.ParseMHT(Encoding.UTF8.GetString(Me.MHTML.BinaryData))


        moBaseEmailReportScript.BeforeCreateEMail(Me, New mdBaseScripts.BaseEmailReport.BeforeEmailCreatedEventArgs(oMhtmldoc))

        Dim oView = CreateEMailFromMHTDocument(oMhtmldoc)

        moBaseEmailReportScript.AfterEMailCreated(Me, New mdBaseScripts.BaseEmailReport.AfterEmailCreatedEventArgs(oView))

        Return oView
    End Function

    ''' <summary>
    ''' The lazy pattern keeps adjacent placeholders apart and does not allow &lt; or &gt; inside,
    ''' so "%[Name]% %[City]%" yields Name and City. Duplicates are kept.
    ''' </summary>
    Public Shared Function GetFields(htmlInput As String) As String()
        Dim results = New List(Of String)

        Dim regexPlaceHolder As Regex = New Regex("%\[([^<>]+?)\]%")

        For Each match As Match In regexPlaceHolder.Matches(htmlInput)
            Dim value = match.Groups(0).Value
            If value.StartsWith("%[") AndAlso value.EndsWith("]%") Then
                results.Add(value.Substring(2, value.Length - 4))
            End If
        Next

        Return results.ToArray()
    End Function

    ''' <summary>
    ''' Strips the 6-character opening tag and the 7-character closing tag:
    ''' "&lt;i18n&gt;Hello&lt;/i18n&gt;" has length 18, and Substring(6, 18 - 13) gives Hello.
    ''' </summary>
    Public Shared Function Geti18nKeys(htmlInput As String) As String()
        Dim results = New List(Of String)

        Dim regex18Start As Regex = New Regex("<i18n>.*<\/i18n>")

        For Each match As Match In regex18Start.Matches(htmlInput)
            Dim value = match.Groups(0).Value
            If value.StartsWith("<i18n>") AndAlso value.EndsWith("</i18n>") Then
                results.Add(value.Substring(6, value.Length - 13))
            End If
        Next

        Return results.ToArray()
    End Function

    ''' <summary>
    ''' Each tag is replaced by field 46800 of its translation row. An exception, such as from a key
    ''' with no row in either language, is logged, and the text replaced so far is returned.
    ''' </summary>
    Public Shared Function Replacei18nTags(oDataBlock As clDataBlock, htmlInput As String, strLanguage As String, strDefaultLanguage As String) As String
        Try
            Dim mdKeys = Geti18nKeys(htmlInput.ToString)

            If mdKeys.Length > 0 Then
                Dim oTranslations = GetTranslations(oDataBlock, mdKeys.ToArray(), strLanguage, strDefaultLanguage)
                For Each strKey In mdKeys
                    htmlInput = htmlInput.Replace("<i18n>" + strKey + "</i18n>", oTranslations(strKey).FieldData("46800", Nothing).ValueString)
                Next
            End If
        Catch ex As Exception
            mdLogger.LogException("clHtmlReport.Replacei18nTags", ex)
        End Try

        Return htmlInput
    End Function

    ''' <summary>
    ''' Die Übersetzungszeilen (Tabelle IN) zu arrKeys: je Schlüssel die der Sprache strLanguage oder,
    ''' fehlt sie, die der Sprache strDefaultLanguage.
    ''' </summary>
    Private Shared Function GetTranslations(oDataBlock As clDataBlock, arrKeys As String(), strLanguage As String, strDefaultLanguage As String) As Dictionary(Of String, clRowData)
        ' One query fetches rows whose ID is in arrKeys and whose language is either of the two
        ' languages; the lookup then prefers strLanguage. Distinct prevents ToDictionary from
        ' throwing on repeated keys, and a key found in neither language maps to Nothing.
        Dim oSQL As New clSQLQueryNew(xtbl.IN.Table, enSqlFlags.None)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.IN.ID, arrKeys))
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.IN.Language, {strLanguage, strDefaultLanguage}))
        Dim colRows = oDataBlock.GetDataEngine.GetListNew(oSQL).Rows
        Dim GetRow = Function(strKey As String, strLang As String) colRows.FirstOrDefault(Function(r) r.FieldData(xtbl.IN.ID, Nothing).ValueString = strKey AndAlso r.FieldData(xtbl.IN.Language, Nothing).ValueString = strLang)
        Return arrKeys.Distinct().ToDictionary(Function(strKey) strKey, Function(strKey) If(GetRow(strKey, strLanguage), GetRow(strKey, strDefaultLanguage)))
    End Function

    ''' <summary>
    ''' Adapts a plain DataRow to IDataAccessor by column-name lookup.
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


    ''' <summary>
    ''' Holds the report's MHTML document; the constructor loads it, and it is read for saving,
    ''' export, e-mail and copying resources into parent reports.
    ''' </summary>
    Protected Friend MHTML As clBLOB = New clBLOB


    ''' <summary>
    ''' Exposed through AvailableExportFormats and checked first in Export.
    ''' </summary>
    Protected _AvailableExportFormats As enExportFormat() = GetSupportedExportFormats()


End Class
