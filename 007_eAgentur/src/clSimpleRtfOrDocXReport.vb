' Fills a Word-style form-letter report from an RTF or DOCX template kept in the report's data
' block. The constructor loads the template bytes and report settings, picks a field replacer by
' checking the first bytes, and builds the report query. RunReport then runs the query and works
' out each template field's text from the first result row, an "=" expression, or extra values
' carried by the print job. It hands the field list to the replacer, and the filled document is
' stored back into rtfOrDocX. Print, Save, Export and Result all read that output. The RTF
' replacer uses a small built-in parser to find `{\field` groups and the character offsets of
' their display text, so Fill can splice new text into the raw RTF; the DOCX replacer passes the
' work to DocXTools.
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools
Imports eAgentur.Net.Tools.WinWordHosting
Imports iTextSharp.text.pdf
Imports mimevel.common.Exceptions

''' <summary>
''' Through IParentReportInfo, child reports built with this one as parent share its ParameterCache
''' and get ReportLevel + 1, as the constructor below does for its own parent.
''' </summary>
Public Class clSimpleRtfOrDocXReport
    Inherits mdReport.clReportBase
    Implements mdReport.IParentReportInfo

    Private mstrCode As String = ""
    ''' <summary>
    ''' Full report query built by SetSQL; FillRtfOrDocX runs it and GetSQL returns it. It stays
    ''' Nothing when the template has no bytes.
    ''' </summary>
    Private mstrSQL As String
    Private moFillBasis As clRowData
    Private moJob As clPrintJob
    ''' <summary>
    ''' Set when the user cancels the parameter prompt, or when the probe query in SetSQL returns
    ''' Nothing.
    ''' </summary>
    Private mbDataEmpty As Boolean
    Public Property ParameterCache As New mdReport.ReportParameterCache
    Public Property ReportLevel As Integer = 0
    ''' <summary>
    ''' Chosen by InitReplacer from the template's leading bytes; it stays Nothing until a template
    ''' is present.
    ''' </summary>
    Private moReplacer As IFieldReplacer
    ''' <summary>
    ''' Set from whether field 90811 has text; Save creates a thumbnail only while this is False.
    ''' </summary>
    Private mbThumbExists As Boolean = False
    ''' <summary>
    ''' Holds the template bytes at first; after a successful fill it holds the replacer's output
    ''' stream.
    ''' </summary>
    Public Property rtfOrDocX As New clBLOB

    ''' <summary>
    ''' Contract used by FillRtfOrDocX: GetFields lists the template fields, the caller sets each
    ''' Text, Fill writes them, and Result returns the filled document. The RTF Fill splices by
    ''' offsets, so it needs the fields in the order GetFields returned them.
    ''' </summary>
    Friend Interface IFieldReplacer
        Function GetFields() As List(Of WinWord2007DocumentFieldDescription)
        Sub Fill(oList As List(Of WinWord2007DocumentFieldDescription))
        Function Result() As MemoryStream
        Function GetExportSuffix() As String
    End Interface

    Public Overrides ReadOnly Property ReportType As mdReport.enReportType
        Get
            Return mdReport.enReportType.enRT_SimpleRtfOrDocx
        End Get
    End Property

    ''' <summary>
    ''' The fill basis is cloned, so later changes by the caller do not reach Save. MimeType is
    ''' always set to "rtf" here; the real format is decided only by the replacer's byte check.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone
        Me.ReportName = DirectCast(DataBlock.GetFieldData("90001"), String)
        Me.TemplateFile = mdTools.FixPath(DirectCast(DataBlock.GetFieldData("90002"), String))
        Me.QueryString = DirectCast(DataBlock.GetFieldData("90003"), String)
        Me.WhereClause = DirectCast(DataBlock.GetFieldData("90004"), String)
        mbThumbExists = Not String.IsNullOrEmpty(mdTypes.MakeText(DataBlock.GetFieldData("90811")))

        ' When both a cache and a parent are given, the parent's cache wins because it is assigned
        ' second.
        If oParameterCache IsNot Nothing Then
            ParameterCache = oParameterCache
        End If
        If oParentReport IsNot Nothing Then
            ParameterCache = oParentReport.ParameterCache
            ReportLevel = oParentReport.ReportLevel + 1
        End If

        rtfOrDocX.MimeType = "rtf"
        rtfOrDocX.BinaryData = DataBlock.GetFieldData("90818")
        ' Without template bytes, no replacer is created and no query is built. With bytes,
        ' InitReplacer throws for anything that is neither RTF nor a zip package, so construction
        ' fails.
        If rtfOrDocX.BinaryData IsNot Nothing Then
            InitReplacer(False)
            Me.SetSQL(mdTypes.MakeText(DataBlock.GetFieldData("90003")),
                  mdTypes.MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
        End If

    End Sub


    ''' <summary>
    ''' Builds the query twice with the same arguments except -1 versus 1. The -1 version is stored
    ''' for filling; the 1 version is run only to set mbDataEmpty.
    ''' </summary>
    Private Sub SetSQL(ByVal strSQL As String, ByVal strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        Me.mstrSQL = mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, Me.ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)
        ' Cancelling during query building (for example at the parameter prompt) shows a message
        ' and marks the report empty, and the probe query is skipped.
        If mdReport.IsUserCanceled(ParameterCache) Then
            MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
            Return
        End If

        mbDataEmpty = IsNothing(Me.DataBlock.GetDataEngine().GetListFromQuery(mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, Me.ReportLevel, bNonInteractive, 1, Nothing, True, moJob.AddressUsage), False, False, Nothing, True, -1))
    End Sub

    Private Sub Fill()
        FillRtfOrDocX(True)
    End Sub

    Public Sub SaveAs(ByVal strFileName As String)
        rtfOrDocX.SaveFile(strFileName)
    End Sub

    ''' <summary>
    ''' Writes a new row for the fill basis identifier: field 90800 is cleared, 90818 gets the
    ''' current bytes, and 90002 gets the template name.
    ''' </summary>
    Public Sub Save()
        Dim row As New clRowData(moFillBasis.Identifier)
        row.Status = clRowData.enRowStatus.enReady
        row.SetFieldData(DataBlock.FieldMap("90800"), Nothing)
        row.SetFieldData(DataBlock.FieldMap("90818"), rtfOrDocX.BinaryData)
        If Not String.IsNullOrEmpty(TemplateFile) Then
            row.SetFieldData(DataBlock.FieldMap("90002"), TemplateFile)
        Else
            ' When no template name is set, the name is taken from the row and ".pdf" is appended
            ' unless it already ends with it in any case. For example, "offer" becomes
            ' "offer.pdf", while "OFFER.PDF" stays as it is.
            TemplateFile = row.FieldData("90002", Nothing).ValueString
            If Not TemplateFile.EndsWith(".pdf", StringComparison.CurrentCultureIgnoreCase) Then
                TemplateFile &= ".pdf"
            End If
            row.SetFieldData(DataBlock.FieldMap("90002"), TemplateFile)
        End If

        clDataEngine.UpdateData(DataBlock, row, Nothing, Nothing)

        ' InvalidateThumbnail resets the flag, so the next Save creates the thumbnail again.
        If Not mbThumbExists Then
            CreateThumb()
        End If
    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function

    ''' <summary>
    ''' RTF is tested first by its "{\rtf1" header, then DOCX by the "PK" zip signature. Both tests
    ''' rewind the stream to 0. Pass force to rebuild the replacer after rtfOrDocX has new content.
    ''' </summary>
    Public Sub InitReplacer(Optional force As Boolean = False)
        If moReplacer Is Nothing OrElse force Then
            If clSimpleRtfDocumentFieldReplacer.CanRead(rtfOrDocX) Then
                moReplacer = New clSimpleRtfDocumentFieldReplacer(rtfOrDocX)
            ElseIf clSimpleDocXDocumentFieldReplacer.CanRead(rtfOrDocX) Then
                moReplacer = New clSimpleDocXDocumentFieldReplacer(rtfOrDocX)
            Else
                Throw New MimevelException("Unsupported format")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first row of the query result is used, and an empty result leaves the document
    ''' unchanged. Every exception is silently swallowed, so a failed fill leaves rtfOrDocX holding
    ''' the unfilled template.
    ''' </summary>
    Public Sub FillRtfOrDocX(Optional flattenFields As Boolean = True)
        Try
            InitReplacer(False)
            Dim moVBA As New clVBA(DataBlock, "clWordReport:FillWordDoc")
            Dim itl = DataBlock.GetDataEngine().GetDataTableFromQuery(mstrSQL, True, Nothing, -1)
            If itl.IsInitialized AndAlso itl.Rows.Count > 0 Then

                Dim lstFields As New List(Of WinWord2007DocumentFieldDescription)
                ' Fields with an empty formula are not added to lstFields, so the RTF Fill copies
                ' their original display text through unchanged.
                For Each oWfld As WinWord2007DocumentFieldDescription In moReplacer.GetFields()
                    Dim strFormula = oWfld.Formula
                    If Not String.IsNullOrEmpty(strFormula) Then
                        If Not String.IsNullOrEmpty(strFormula) Then
                            Dim lValue As Object
                            Dim lFieldType As mdFieldmap.enFieldType
                            ' A formula is resolved in this order: a result column with the same
                            ' name, then an expression starting with "=", then the job's
                            ' AdditionalFillValues, and otherwise an empty string.
                            If itl.Columns.Contains(strFormula) Then

                                'NULL-Werte ' und invalid werte ignorieren/belassen
                                lValue = itl.Rows(0)(strFormula)
                                ' A value is formatted only when its column maps to a field ID
                                ' whose FieldFormat is not empty.
                                Dim fieldId As String = DataBlock.FieldMap.FieldIDbyRealName(strFormula)
                                If (lValue IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(fieldId)) Then
                                    Dim fieldFormat = DataBlock.FieldMap(fieldId).FieldFormat
                                    If Not String.IsNullOrEmpty(fieldFormat) Then
                                        lValue = mdToolsPrivate.Format(lValue, fieldFormat, Nothing)
                                    End If
                                End If

                                ' Boolean columns are later rendered as "x" or an empty string;
                                ' every other column is treated as a string.
                                lFieldType = mdToolsPrivate.IIf(itl.Columns(strFormula).DataType Is GetType(Boolean), mdFieldmap.enFieldType.enBool, mdFieldmap.enFieldType.enString)
                            ElseIf strFormula.StartsWith("="c) Then
                                ' Column names in the expression are resolved through the callback
                                ' below. A missing column gives a quoted placeholder text, so the
                                ' script still evaluates instead of failing.
                                strFormula = clReportEventHandler.FixExpression(strFormula, "FetchData", Nothing)
                                Try
                                    lValue = mdReport.EvaluateReportCode(moVBA, strFormula,
                                                                         Function(f As String) As Object
                                                                             If itl.Columns.Contains(f) Then
                                                                                 Return mdTypes.MakeText(itl.Rows(0)(f))
                                                                             Else
                                                                                 Return """<<Feld " & f & " nicht gefunden>>"""
                                                                             End If
                                                                         End Function, Me.moJob)
                                Catch clse As mdScriptEngine.clScriptException
                                    Try
                                        lValue = clse.Message
                                        mdLogger.LogException("clSimpleRtfOrDocXReport.FillRtfOrDocX", clse)
                                        lValue = clse.Errors(0).Message
                                    Catch ex As Exception
                                        lValue = "***fatal error in errorhandling*** " & ex.Message
                                        mdLogger.LogException("clSimpleRtfOrDocXReport.FillRtfOrDocX", ex)
                                    End Try
                                End Try
                                lFieldType = mdFieldmap.enFieldType.enString
                            Else
                                ' An unknown name with no extra value gives an empty string, which
                                ' clears that field's display text.
                                lValue = ""

                                'long value from clMetareport, e.g. $multiline_text$ (was passed while bundling print requests in print job)
                                If Me.moJob IsNot Nothing AndAlso Me.moJob.AdditionalFillValues IsNot Nothing AndAlso Me.moJob.AdditionalFillValues.ContainsKey(strFormula) Then
                                    lValue = mdTypes.MakeText(moJob.AdditionalFillValues(strFormula))
                                End If

                                lFieldType = mdFieldmap.enFieldType.enString
                            End If

                            If lFieldType = mdFieldmap.enFieldType.enBool Then
                                If mdTypes.MakeBool(lValue) Then
                                    oWfld.Text = "x"
                                Else
                                    oWfld.Text = ""
                                End If
                            Else
                                ' Non-Boolean values are converted to text and passed through
                                ' mdDeEncode.Decode before they become the field text.
                                Dim xxx As String = mdDeEncode.Decode(mdTypes.MakeText(lValue))
                                oWfld.Text = xxx
                            End If
                        End If
                        lstFields.Add(oWfld)
                    End If
                Next

                itl = Nothing

                ' Fill must run before Result. Storing the result in rtfOrDocX is what lets
                ' SaveAs, Save and Print see the filled document.
                moReplacer.Fill(lstFields)
                rtfOrDocX.Stream = moReplacer.Result()
            End If
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current bytes to a temporary file whose suffix comes from the replacer, or "rtf"
    ''' when there is no replacer, and hands it to the viewer. It returns False on every path.
    ''' </summary>
    Public Overrides Function Print(ByVal strPrinter As String, ByVal lFirstPages As Integer) As Boolean
        Dim fn = mdTemporaryFiles.GetTemporaryFileName(If(moReplacer IsNot Nothing, moReplacer.GetExportSuffix(), "rtf"), True, "", "").BuildUp()
        IO.File.WriteAllBytes(fn, rtfOrDocX.BinaryData)
        ucSimpeRtfOrDocXViewerDummyViewer.Print(fn, strPrinter, lFirstPages)
        Return False
    End Function

    ''' <summary>
    ''' Returns True even when FillRtfOrDocX swallowed an error.
    ''' </summary>
    Public Overrides Function RunReport() As Boolean
        Fill()
        Return True
    End Function

    ''' <summary>
    ''' Computed once per instance through the shared function, which is why that function has to be
    ''' Shared.
    ''' </summary>
    Private ReadOnly _AvailableExportFormats As mdReport.enExportFormat() = GetSupportedExportFormats()

    Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    ''' <summary>
    ''' DOC output takes the replacer's suffix, so RTF templates get "rtf" and DOCX templates
    ''' "docx". For example, "C:\out\letter.txt" exported as DOC from a DOCX template becomes
    ''' "C:\out\letter.docx". An empty name gives a temporary file name instead.
    ''' </summary>
    Public Overrides Function MakeExportFilename(lType As mdReport.enExportFormat, ByVal strFN As String) As String
        Dim oFN As New clFileName
        Dim extension = clPrintJob.GetExportSuffix(lType, mdReport.enReportType.enRT_SimpleRtfOrDocx)
        If lType = mdReport.enExportFormat.DOC Then
            extension = moReplacer.GetExportSuffix()
        End If


        If strFN = "" Then
            oFN = mdTemporaryFiles.GetTemporaryFileName(extension, False, "", "")
        Else
            oFN.SplitUp(strFN)
            oFN.Extension = extension
        End If
        Return oFN.BuildUp()
    End Function

    ''' <summary>
    ''' Accepts only DOC, PDF and HTML. Every branch reads moReplacer.Result(), which for DOCX is
    ''' Nothing until Fill has run. Errors are shown to the user and not rethrown, so PageCount and
    ''' FileSize may keep their old values.
    ''' </summary>
    Public Overrides Sub Export(lType As mdReport.enExportFormat, oOutStream As IO.Stream, eExportIntention As mdReport.enExportIntention)
        If Not AvailableExportFormats.Contains(lType) Then Throw New MimevelException("clMetaReport: Der Export von PDF Berichten ist ausschließlich als PDF möglich!")

        Try
            Select Case lType
                Case mdReport.enExportFormat.PDF
                    DocXTools.CreatePDFFromWord(moReplacer.Result(), oOutStream, -1)
                    Dim oPDFR As New PdfReader(oOutStream, True)
                    If Not oPDFR Is Nothing Then PageCount = oPDFR.NumberOfPages

                Case mdReport.enExportFormat.HTML
                    DocXTools.CreateHtml(moReplacer.Result(), oOutStream)
                    PageCount = 1

                Case mdReport.enExportFormat.DOC
                    Global.mimevel.common.mdCommonTools.CopyStream(moReplacer.Result(), oOutStream)

                    ' Reopens the written output as a Word package, read-only, to take the page
                    ' count from the Pages text in the extended file properties.
                    Dim odoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(oOutStream, False)
                    PageCount = mdTypes.MakeInt(odoc.ExtendedFilePropertiesPart.Properties.Pages.Text)

                Case Else
                    Throw New MimevelException("clSimpleRtfOrDocXReport: Der Export von PDF Berichten ist ausschließlich als RTF bzw DOCX möglich!")
            End Select

            ' Needs an output stream that supports Length.
            FileSize = oOutStream.Length
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property

    Public Overrides Function GetImage() As System.Drawing.Bitmap
        Return CreateImage(1, 210, 297)
    End Function

    Private Function CreateImage(page As Integer, width As Integer, height As Integer) As Bitmap
        Return Nothing
    End Function

    Private Sub CreateThumb()
    End Sub

    ''' <summary>
    ''' Clears the blob and drops references. Afterwards rtfOrDocX is Nothing, so Print, SaveAs and
    ''' Save can no longer be used.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        ParameterCache = Nothing
        If rtfOrDocX IsNot Nothing Then
            rtfOrDocX.Clear()
        End If
        rtfOrDocX = Nothing
    End Sub

    Public Overrides Function ExportAsEMail() As AlternateView
        Return Nothing
    End Function

    Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
        Return {mdReport.enExportFormat.DOC, mdReport.enExportFormat.PDF, mdReport.enExportFormat.HTML}
    End Function

    Public Sub InvalidateThumbnail()
        mbThumbExists = False
    End Sub

    ''' <summary>
    ''' Lists the names of fields that have a non-empty Name; RTF fields without a name already
    ''' carry their formula as the name. On error the message is shown and an empty list is
    ''' returned.
    ''' </summary>
    Public Function GetFields() As List(Of String)
        Dim oResults As List(Of String)
        Try
            InitReplacer(False)
            oResults = New List(Of String)
            If moReplacer IsNot Nothing Then
                moReplacer.GetFields().ForEach(Sub(fld)
                                                   If Not String.IsNullOrEmpty(fld.Name) Then
                                                       oResults.Add(fld.Name)
                                                   End If
                                               End Sub)
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
            oResults = New List(Of String)
        End Try
        Return oResults
    End Function

    ''' <summary>
    ''' Calls Result twice. For RTF each call builds a new stream from the current text. For DOCX it
    ''' returns the stream from the last Fill, and calling ToArray before any Fill fails because
    ''' that stream is Nothing.
    ''' </summary>
    Public ReadOnly Property Result() As Byte()
        Get
            If moReplacer.Result() Is Nothing Then
                Return Nothing
            Else
                Return moReplacer.Result().ToArray()
            End If

        End Get
    End Property

#Region "Private Interface of IPrentReport "

    ''' <summary>
    ''' Private explicit implementations that forward to the public properties, so a child report
    ''' sees the same cache and level.
    ''' </summary>
    Private ReadOnly Property ParameterCache2 As mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache
        Get
            Return Me.ParameterCache
        End Get
    End Property


    Private ReadOnly Property ReportLevel2 As System.Int32 Implements mdReport.IParentReportInfo.ReportLevel
        Get
            Return Me.ReportLevel
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Keeps the whole RTF document as a string: GetFields parses it, Fill rewrites it by splicing
    ''' at offsets, and Result encodes it back into bytes.
    ''' </summary>
    Friend Class clSimpleRtfDocumentFieldReplacer
        Implements IFieldReplacer

        ''' <summary>
        ''' Rewinds the blob stream and reads it with StreamReader's default encoding.
        ''' </summary>
        Sub New(rtf As clBLOB)
            rtf.Stream.Position = 0
            Dim oReader As New IO.StreamReader(rtf.Stream)

            Me.rtf = oReader.ReadToEnd()
        End Sub

        Private Shared ReadOnly regexRtfQuotedChars As New Regex("(\'[0-9A-Fa-f]{2})")

        ''' <summary>
        ''' Turns each `\'` plus two hex digits into one character through Chr, which uses the
        ''' current ANSI code page; Substring(2) drops the `\'`. For example, `\'e4` becomes
        ''' Chr(&amp;HE4). Null or empty input returns "".
        ''' </summary>
        Public Shared Function DecodeRtfQuotedChars(rtfText As String) As String
            If String.IsNullOrEmpty(rtfText) Then Return ""

            Return regexRtfQuotedChars.Replace(rtfText, Function(match As Match) Chr(Integer.Parse(match.Captures(0).Value.Substring(2), Globalization.NumberStyles.HexNumber)))
        End Function

        ''' <summary>
        ''' Characters below 128 are copied as they are. Characters from 128 to 255 become `\'` with
        ''' two lowercase hex digits, so 'ä' (228) becomes `\'e4`. Higher code points become `\'u`
        ''' with the decimal value, so 'ő' (337) becomes `\'u337`.
        ''' </summary>
        Public Shared Function EncodeRtfQuotedChars(rtfText As String) As String
            If String.IsNullOrEmpty(rtfText) Then Return ""

            Dim oStr As New StringBuilder

            For Each c In rtfText
                Dim i As Integer = AscW(c)
                If i < 128 Then
                    oStr.Append(c)
                ElseIf i <= 255 Then
                    oStr.Append("\'")
                    oStr.Append(i.ToString("x2"))
                Else
                    oStr.Append("\'u")
                    oStr.Append(i)
                End If
            Next

            Return oStr.ToString
        End Function


        Private rtf As String
        ''' <summary>
        ''' One description per top-level `{\field` group. Name comes from the ffname parameter and
        ''' Formula from ffformat, and Name falls back to Formula. Ids are assigned through
        ''' IncAfter, starting from n = 1.
        ''' </summary>
        Public Function GetFields() As List(Of WinWord2007DocumentFieldDescription) Implements IFieldReplacer.GetFields
            Dim oList As New List(Of WinWord2007DocumentFieldDescription)

            Dim oRegex As New Regex("{\\field")
            Dim p As New SimpleRtfFieldParser
            Dim l = p.ParseFields(rtf)

            Dim n As Integer = 1


            For Each top In l
                Dim description As New RtfFieldDescription
                description.Name = top.FindAttributeValue("ffname")
                description.Formula = top.FindAttributeValue("ffformat")
                If String.IsNullOrEmpty(description.Name) Then
                    description.Name = description.Formula
                End If

                description.id = mdTools.IncAfter(n, 1)


                ' Display text is found only when fldrslt's first child is a plain group with
                ' non-empty text; otherwise the indices stay at -1.
                Dim itm = top.FindAttribute("fldrslt")
                'Display-Text im Field aufspüren
                If itm IsNot Nothing AndAlso itm.subitems.Count >= 1 AndAlso itm.subitems(0).keyword = "{**BLOCK**}" Then
                    itm = itm.subitems(0)
                    If itm.text <> "" Then
                        description.DisplayTextStartIndex = itm.textStartIndex
                        ' Uses the parsed closing-brace index when it is past the start, otherwise
                        ' start plus text length. For example, "Name" starting at 120 with
                        ' endIndex 124 gives 124.
                        description.DisplayTextEndIndex = If(itm.endIndex > itm.textStartIndex, itm.endIndex, itm.textStartIndex + itm.text.Length)
                        description.DefaultText = itm.text
                        description.Text = itm.text
                    End If
                End If

                oList.Add(description)
            Next
            Return oList
        End Function

        ''' <summary>
        ''' Copies the source up to each field's start, appends the field's encoded text, and
        ''' resumes copying at the field's end. Fields must be in ascending order, must not overlap,
        ''' and need valid indices; a -1 start makes the Append count negative and throws. Example:
        ''' with length 200 and one field from 120 to 124, it copies 0 to 119, appends the text,
        ''' then copies 124 to 199.
        ''' </summary>
        Public Sub Fill(oList As List(Of WinWord2007DocumentFieldDescription)) Implements IFieldReplacer.Fill
            Dim oStr As New StringBuilder

            Dim n = 0
            For Each dsc As RtfFieldDescription In oList
                oStr.Append(rtf, n, dsc.DisplayTextStartIndex - n)
                n = dsc.DisplayTextEndIndex

                oStr.Append(EncodeRtfQuotedChars(dsc.Text))
            Next

            oStr.Append(rtf, n, rtf.Length - n)

            rtf = oStr.ToString()
        End Sub

        Public Sub SetQrBarcode(barcodeImage As Bitmap)

        End Sub


        ''' <summary>
        ''' Each call returns a new stream positioned at 0. ASCII encoding turns non-ASCII
        ''' characters into '?', which is why Fill escapes field text with EncodeRtfQuotedChars.
        ''' </summary>
        Public Function Result() As MemoryStream Implements IFieldReplacer.Result
            Dim ostm As New MemoryStream
            Dim buf = Encoding.ASCII.GetBytes(rtf)
            ostm.Write(buf, 0, buf.Length)
            ostm.Position = 0
            Return ostm
        End Function

        ''' <summary>
        ''' Start and end of -1 mean no display text was found for the field.
        ''' </summary>
        Public Class RtfFieldDescription
            Inherits WinWord2007DocumentFieldDescription
            Public Sub New()
                Me.DisplayTextStartIndex = -1
                Me.DisplayTextEndIndex = -1
            End Sub
        End Class

        Public Function GetExportSuffix() As String Implements IFieldReplacer.GetExportSuffix
            Return "rtf"
        End Function

        ''' <summary>
        ''' Minimal recursive parser that builds a tree of RtfElement nodes: groups get the keyword
        ''' "{**BLOCK**}", and control words get their letters as keyword with an optional param.
        ''' </summary>
        Friend Class SimpleRtfFieldParser
            <DebuggerDisplay("RtfElement {keyword} subcnt={subitems.Count}")>
            Friend Class RtfElement
                Public Sub New()
                End Sub
                ''' <summary>
                ''' Offset in the source of the current text run inside a group. It is reset to -1
                ''' whenever a subgroup or control word interrupts, so only the last run counts.
                ''' </summary>
                Public textStartIndex As Int32 = -1
                ''' <summary>
                ''' Called after the backslash has been read. For "\fs24" the param is "24", because
                ''' with no stop character ReadParam stops at the first non-digit. For "\ffname
                ''' Kunde}" the space sends it to ReadParam("}"), which gives "Kunde". For "\fldrslt
                ''' {X}" the following group becomes a child. A directly following "{" is left for
                ''' the caller.
                ''' </summary>
                Public Function ParseRtfKeyword(reader As RtfStreamReader) As Int32
                    startIndex = reader.CurrentIndex
                    keyword = reader.ReadKeyword()

                    Dim ch = reader.PeekNextChar()
                    Select Case ch
                        Case "\"
                            Return reader.CurrentIndex
                        Case " ", vbCrLf
                            reader.NextChar()
                            ch = reader.PeekNextChar()
                            If ch = vbCrLf Then
                                reader.NextChar()
                                ch = reader.PeekNextChar()
                            End If
                            Select Case ch
                                Case "\"
                                Case "{"
                                    Dim r As New RtfElement
                                    reader.NextChar()
                                    r.ParseRtfGroup(reader)
                                    Me.subitems.Add(r)
                                Case "}"
                                Case Else
                                    param = reader.ReadParam("}")
                            End Select
                        Case "{"
                        Case Else
                            param = reader.ReadParam(Nothing)
                    End Select

                    endIndex = reader.CurrentIndex
                    Return reader.CurrentIndex
                End Function

                Public text As String = ""
                ''' <summary>
                ''' Called after the opening "{" has been read. Subgroups recurse, "}" ends the
                ''' group, control words are parsed and one following space or CRLF is consumed, and
                ''' other characters build up the text. It returns the index after "}", or -1 if the
                ''' input ends first.
                ''' </summary>
                Public Function ParseRtfGroup(reader As RtfStreamReader) As Int32
                    If Me.keyword Is Nothing Then
                        Me.keyword = "{**BLOCK**}"
                    End If

                    While True
                        ' NextChar has already decoded escapes: `\'xx` arrives as one character,
                        ' and `\{`, `\}`, `\\` arrive as two-character strings. These match no
                        ' case below, so they count as text rather than structure.
                        Dim ch = reader.NextChar()
                        If ch Is Nothing Then Return -1

                        Select Case ch
                            Case "{"
                                Dim r As New RtfElement
                                r.ParseRtfGroup(reader)
                                Me.subitems.Add(r)
                                Me.textStartIndex = -1
                                Me.param = ""
                            Case "}"
                                Exit While
                            Case "\"
                                'Parse Keyword
                                Dim r As New RtfElement
                                r.ParseRtfKeyword(reader)
                                If IsSpace(reader.PeekNextChar()) Then
                                    reader.NextChar()
                                End If
                                Me.subitems.Add(r)
                                Me.textStartIndex = -1
                                Me.param = ""
                            Case Else
                                If Me.textStartIndex = -1 Then Me.textStartIndex = reader.CurrentIndex - 1
                                Me.param &= ch
                        End Select
                    End While
                    Me.text = Me.param
                    ' endIndex is the position of the closing brace, so the display range runs up
                    ' to but not including "}".
                    Me.endIndex = reader.CurrentIndex - 1
                    Return reader.CurrentIndex
                End Function
                ''' <summary>
                ''' Depth-first search that returns the first element whose keyword matches exactly,
                ''' checking this element before its children.
                ''' </summary>
                Public Function FindAttribute(name As String) As RtfElement
                    If Me.keyword = name Then
                        Return Me
                    Else
                        For Each itm In subitems
                            Dim res = itm.FindAttribute(name)
                            If res IsNot Nothing Then Return res
                        Next
                        Return Nothing
                    End If
                End Function

                Public Function FindAttributeValue(name As String) As String
                    Dim itm = FindAttribute(name)
                    If itm IsNot Nothing Then
                        Return itm.param
                    Else
                        Return Nothing
                    End If
                End Function

                ''' <summary>
                ''' vbCrLf counts as a space because NextChar folds CR LF into one string.
                ''' </summary>
                Private Shared Function IsSpace(ch As String) As Boolean
                    Return ch = " " OrElse ch = vbCrLf
                End Function

                ''' <summary>
                ''' Cursor over the whole RTF string. Its indices are offsets into the original
                ''' text, which is what lets Fill splice by position.
                ''' </summary>
                Friend Class RtfStreamReader
                    Public Sub New(rtf As String, idx As Int32)
                        Me.rtf = rtf
                        Me.idx = idx
                    End Sub
                    Private rtf As String
                    Private idx As Int32
                    Public ReadOnly Property CurrentIndex As Int32
                        Get
                            Return idx
                        End Get
                    End Property
                    ''' <summary>
                    ''' Returns one logical character as a string, or Nothing at the end. A `\'`
                    ''' with two hex digits is decoded into one character and the cursor moves past
                    ''' all four source characters. If decoding fails, only a trace is written and
                    ''' the backslash is returned.
                    ''' </summary>
                    Public Function NextChar() As String
                        If idx >= rtf.Length Then Return Nothing
                        Dim res As String = rtf(idx)
                        idx += 1


                        If res = "\" AndAlso idx < rtf.Length Then
                            ' idx + 2 < Length makes sure both hex digits exist before they are
                            ' read.
                            If idx + 2 < rtf.Length AndAlso rtf(idx) = "'"c Then
                                Try
                                    If rtf(idx + 1) = "'"c & "u"c Then
                                        idx += 2
                                        Dim d = ""
                                        While idx < rtf.Length AndAlso Char.IsDigit(rtf(idx))
                                            d &= rtf(idx)
                                            idx += 1
                                        End While
                                        res = ChrW(Integer.Parse(d))
                                        If idx + 4 < rtf.Length AndAlso rtf(idx) = "\"c AndAlso rtf(idx + 1) = "\'" Then
                                            idx += 4
                                        End If
                                    Else
                                        res = Chr(Integer.Parse(rtf(idx + 1) & rtf(idx + 2), Globalization.NumberStyles.HexNumber))
                                        idx += 3
                                    End If
                                Catch ex As Exception
                                    mdTracer.TraceWarn("error in rtf parser in NextChar() while parsing \'dd character")
                                End Try
                            ElseIf rtf(idx) = "\"c OrElse rtf(idx) = "{"c OrElse rtf(idx) = "}"c Then
                                res &= rtf(idx)
                                idx += 1
                            End If
                        ElseIf res = ChrW(13) AndAlso idx < rtf.Length AndAlso rtf(idx) = ChrW(10) Then
                            res = vbCrLf
                            idx += 1
                        End If
                        Return res
                    End Function
                    ''' <summary>
                    ''' Lookahead that restores the cursor afterwards, so it decodes the same way
                    ''' NextChar does.
                    ''' </summary>
                    Public Function PeekNextChar() As String
                        Dim oldidx = Me.idx
                        Dim res = NextChar()
                        Me.idx = oldidx
                        Return res
                    End Function
                    ''' <summary>
                    ''' Collects ASCII letters and pushes back the first non-letter; "\fldrslt{"
                    ''' gives "fldrslt" and leaves "{". If no letter has been read and the character
                    ''' compares &gt;= "*", that single character becomes the keyword, so "\*" gives
                    ''' "*".
                    ''' </summary>
                    Public Function ReadKeyword() As String
                        Dim res As String = ""
                        While True
                            Dim oldidx = Me.idx
                            Dim ch = NextChar()
                            If ch Is Nothing Then Exit While
                            If (ch < "A"c OrElse ch > "Z"c) AndAlso (ch < "a"c OrElse ch > "z"c) Then
                                If ch >= "*"c AndAlso res = "" Then
                                    res = ch
                                Else
                                    Me.idx = oldidx
                                End If
                                Exit While
                            End If
                            res &= ch
                        End While
                        Return res
                    End Function
                    ''' <summary>
                    ''' Reads until a non-digit that matches the stop character, or any non-digit
                    ''' when stopChar is Nothing, and pushes that character back. At the end of
                    ''' input it returns what it has read so far.
                    ''' </summary>
                    Public Function ReadParam(stopChar As String) As String
                        Dim res = ""
                        Dim oldidx As Int32
                        While True
                            oldidx = Me.idx
                            Dim ch = NextChar()
                            If ch Is Nothing Then Return res
                            If (ch < "0"c OrElse ch > "9"c) AndAlso (stopChar Is Nothing OrElse ch = stopChar) Then
                                Exit While
                            End If
                            res &= ch
                        End While
                        Me.idx = oldidx
                        Return res
                    End Function


                End Class

                Public keyword As String
                Public param As String
                Public subitems As New List(Of RtfElement)
                Public startIndex As Int32
                Public endIndex As Int32
            End Class

            ''' <summary>
            ''' The reader starts just after "{", so each group's tree includes its "\field"
            ''' keyword. The search resumes after the group's closing brace, so fields nested inside
            ''' a field group are not reported separately.
            ''' </summary>
            Public Function ParseFields(rtf As String) As List(Of RtfElement)
                Dim oList As New List(Of RtfElement)

                Dim idx = 0
                While True
                    idx = rtf.IndexOf("{\field", idx)
                    If idx = -1 Then Exit While

                    Dim reader As New RtfElement.RtfStreamReader(rtf, idx + 1)

                    Dim e As New RtfElement
                    oList.Add(e)

                    idx = e.ParseRtfGroup(reader)
                End While
                Return oList
            End Function

        End Class
        ''' <summary>
        ''' Reads the first six bytes and rewinds. ReadExactly throws if the stream holds fewer than
        ''' six bytes.
        ''' </summary>
        Public Shared Function CanRead(rtfOrDocX As clBLOB) As Boolean
            Dim buf As Byte() = New Byte(5) {}
            rtfOrDocX.Stream.ReadExactly(buf, 0, 6)
            rtfOrDocX.Stream.Position = 0

            If System.Text.Encoding.ASCII.GetString(buf) = "{\rtf1" Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' Keeps a reference to the blob, not a copy. GetFields and Fill read its stream, and Result
    ''' stays Nothing until Fill has run.
    ''' </summary>
    Public Class clSimpleDocXDocumentFieldReplacer
        Implements IFieldReplacer

        Dim docxBlob As clBLOB
        Dim resultStm As MemoryStream
        Sub New(docX As clBLOB)
            docxBlob = docX
        End Sub

        ''' <summary>
        ''' Any zip package passes this check, which is why InitReplacer runs the RTF check first.
        ''' </summary>
        Public Shared Function CanRead(rtfOrDocX As clBLOB) As Boolean
            Dim buf As Byte() = New Byte(1) {}
            rtfOrDocX.Stream.ReadExactly(buf, 0, 2)
            rtfOrDocX.Stream.Position = 0

            If System.Text.Encoding.ASCII.GetString(buf) = "PK" Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function GetFields() As List(Of WinWord2007DocumentFieldDescription) Implements IFieldReplacer.GetFields
            Return DocXTools.GetAllFields(docxBlob.Stream)
        End Function

        ''' <summary>
        ''' Each call creates a new result stream, so Result always reflects the latest Fill.
        ''' </summary>
        Public Sub Fill(oFields As List(Of WinWord2007DocumentFieldDescription)) Implements IFieldReplacer.Fill
            resultStm = New MemoryStream()
            DocXTools.CreateFilledWordDoc(docxBlob.Stream, oFields, resultStm)
        End Sub

        Public Sub SetQrBarcode(barcodeImage As Bitmap)

        End Sub

        Public Function Result() As MemoryStream Implements IFieldReplacer.Result
            Return resultStm
        End Function

        Public Function GetExportSuffix() As String Implements IFieldReplacer.GetExportSuffix
            Return "docx"
        End Function

    End Class
End Class
