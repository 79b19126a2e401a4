' Turns a stored word-processing template into a filled report document, then prints, exports,
' saves or thumbnails it. The constructor reads the report settings and stored document content
' from a fill-basis row and loads that content into a clWordFileHandler. It then runs the report
' query once into a data table, and the first row of that table supplies every value. RunReport
' fills merge fields, barcodes and sub-report frames from that row, attaches stationary pages and
' snapshots the document bytes. Sub-reports are produced by running further report jobs with this
' object as parent, which passes on its parameter cache and a report level one higher; their
' output comes back as RTF and is loaded into fields or frames.
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools
Imports TXTextControl

Public Class clWordReport
    Inherits clReportBase
    Implements IEmailReport, IExportPagesAsPdf, IReEditableDocument, IParentReportInfo

    ''' <summary>
    ''' The steps run in a fixed order. The report type is read before the document-loading Select
    ''' uses ReportType, and ParameterCache and ReportLevel are set before SetSQL so the query sees
    ''' the parent's parameters. Passing bSkipSetSQL leaves moData at Nothing.
    ''' </summary>
    Sub New(oDataBlock As clDataBlock,
            oFillBasis As clRowData,
            oJob As clPrintJob,
            oParentReport As IParentReportInfo,
            bNonInteractive As Boolean,
            oWordControl As clWordFileHandler,
            oParameterCache As ReportParameterCache,
            Optional bSkipSetSQL As Boolean = False,
            Optional oOutputProReport As OutputPro.Core.Template.TemplateSettings = Nothing)

        MyBase.New(oDataBlock)

        ' An explicit handler wins. A sub-report whose parent is a Word report gets a handler
        ' built on its own text control from TextControlFactory(True), and every other case gets a
        ' default handler.
        If Not oWordControl Is Nothing Then
            moWord = oWordControl
        ElseIf oParentReport IsNot Nothing AndAlso GetType(clWordReport).IsAssignableFrom(oParentReport.GetType) Then
            moWord = New clWordFileHandler(clTextControl.TextControlFactory(True))
        Else
            moWord = New clWordFileHandler
        End If

        moJob = oJob
        ' Only a copy of the row's identifier is kept; Save and CreateThumb later write back to
        ' the row it names.
        moFillBasis = oFillBasis.Identifier.Clone

        ReportName = MakeText(oFillBasis.FieldData("90001").ValueString)
        moReportType = oFillBasis.FieldData("90801").ValueInteger
        TemplateFile = FixPath(MakeText(oFillBasis.FieldData("90002").ValueString))
        QueryString = MakeText(oFillBasis.FieldData("90003").ValueString)
        WhereClause = MakeText(oFillBasis.FieldData("90004").ValueString)

        ' A stored thumbnail is detected by a non-empty field 90811, which is where CreateThumb
        ' writes the image MIME type, so RunReport skips thumbnail creation once one has been
        ' saved.
        mbThumbExists = Not String.IsNullOrEmpty(MakeText(oFillBasis.FieldData("90811").ValueString))

        ' A stationary ID already set on the job takes precedence over the one stored in field
        ' 90006.
        If IsEmpty(moJob.ReportStationaryID) Then
            moJob.ReportStationaryID = MakeText(oFillBasis.FieldData("90006").ValueString)
        End If

        ' When a parent is given, its cache replaces any passed oParameterCache, so a sub-report
        ' shares the parent's cached parameters. The level rises by one per nesting step; for
        ' example, a parent at level 0 gives 1.
        If Not oParameterCache Is Nothing Then ParameterCache = oParameterCache
        If Not oParentReport Is Nothing Then
            ParameterCache = oParentReport.ParameterCache
            ReportLevel = oParentReport.ReportLevel + 1
        End If

        ' Content is chosen in this order. With both 90800 and 90818 empty, the template file is
        ' opened. With binary content in 90818, that blob is loaded, and 90800 is read as XML
        ' settings if it starts with "<". Otherwise 90800 is loaded as a hex string.
        If oFillBasis.FieldData("90800").Empty AndAlso
           oFillBasis.FieldData("90818").Empty Then

            ' no data yet, open base document
            moWord.FileOpen(TemplateFile)
        Else
            If Not oFillBasis.FieldData("90818").Empty Then
                Dim oBlob As New clBLOB With {
                    .BinaryData = oFillBasis.FieldData("90818").RawValue
                }
                moWord.DocumentBlob = oBlob
                If Not oFillBasis.FieldData("90800").RawValue Is Nothing AndAlso oFillBasis.FieldData("90800").ValueString.StartsWith("<"c) Then

                    Try
                        Select Case ReportType
                            Case enReportType.enRT_Word
                                Dim doc = XDocument.Parse(oFillBasis.FieldData("90800").ValueString)

                                ' For compatibility with old word reports, which do not yet contain the hyphenation settings
                                Dim isHyphenationEnabled As Boolean = False
                                ' Only the HyphenationEnabled child of the root is read; a missing
                                ' or unparsable value turns hyphenation off, which keeps documents
                                ' saved without this element loading.
                                If Boolean.TryParse(doc.Root.<HyphenationEnabled>.Value, isHyphenationEnabled) Then
                                    moWord.IsHyphenationEnabled = isHyphenationEnabled
                                Else
                                    moWord.IsHyphenationEnabled = False
                                End If

                            ' OutputPro templates take hyphenation from the passed settings
                            ' object; without one, the handler keeps its current setting.
                            Case enReportType.enRT_OutputProTemplate
                                moOutputProReport = oOutputProReport
                                If moOutputProReport Is Nothing Then
                                    Exit Select
                                End If
                                moWord.IsHyphenationEnabled = moOutputProReport.IsHyphenationEnabled
                        End Select
                    Catch ex As Exception
                        ' Any parse or settings error is swallowed, so malformed XML still leaves
                        ' the blob loaded, with the handler's current hyphenation state.
                        SilentlyIgnoreException(ex)
                    End Try
                End If
            Else
                moWord.DocumentHexString = MakeText(oFillBasis.FieldData("90800").ValueString)
            End If
        End If

        If Not bSkipSetSQL Then
            SetSQL(MakeText(oFillBasis.FieldData("90003").ValueString), MakeText(oFillBasis.FieldData("90004").ValueString), moJob.Documentnumber, bNonInteractive)
        End If

        For Each o As clWordDocumentField In moWord.GetFields
        Next
    End Sub

    Public Overrides ReadOnly Property ReportType As enReportType
        Get
            Return moReportType
        End Get
    End Property

    Private moReportType As enReportType

    ''' <summary>
    ''' Disposes the current handler before taking the new one, so ownership of value passes to this
    ''' report, which disposes it again in DisposeObjects.
    ''' </summary>
    Friend Sub SetFileHandler(value As clWordFileHandler)
        moWord?.Dispose()
        moWord = value
    End Sub

    Private moWord As clWordFileHandler
    Private mstrCode As String = ""
    Private mstrLastExportFileName As String = String.Empty
    Private mbThumbExists As Boolean = False

    ''' <summary>
    ''' Holds the report query result; only its first row is ever read. It stays Nothing when the
    ''' query is skipped or canceled.
    ''' </summary>
    Private moData As DataTable = Nothing

    ''' <summary>
    ''' Replaced by the parent's cache in the constructor and handed on to sub-reports through
    ''' IParentReportInfo.
    ''' </summary>
    Public Property ParameterCache As ReportParameterCache = New ReportParameterCache
    Public Property ReportLevel As Integer = 0

    ''' <summary>
    ''' Builds the final SQL from the stored query and where clause through BuildReportQuery, which
    ''' receives bNonInteractive, the cache and the report level. If the user cancels there, a
    ''' message is shown and the report is marked empty without running the query. Otherwise the
    ''' query runs with the report timeout from settings, and DataEmpty becomes true for a Nothing
    ''' table or for zero rows.
    ''' </summary>
    Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        mstrSQL = BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber,
                                   ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)
        If IsUserCanceled(ParameterCache) Then
            MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
            Exit Sub
        End If
        moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, Settings.DBProps.ReportQueryTimeOut.Value)
        mbDataEmpty = IsNothing(moData) OrElse moData.Rows.Count = 0
    End Sub

    Public Sub AddNewLine()
        moWord.TextControl.Selection.Text = ControlChars.NewLine
    End Sub

    ''' <summary>
    ''' Raw document bytes straight from the handler; DocumentBytes of IReEditableDocument passes
    ''' through here.
    ''' </summary>
    Public Property DocumentInternal As Byte()
        Get
            Return moWord.DocumentInternal
        End Get
        Set(value As Byte())
            moWord.DocumentInternal = value
        End Set
    End Property
    ''' <summary>
    ''' Snapshot of the document taken at the end of RunReport; RunReport clears it first so each
    ''' run produces a fresh snapshot.
    ''' </summary>
    Private runReportResult As Byte() = Nothing

    ''' <summary>
    ''' Returns the snapshot from the last RunReport. If there is none yet, the current document
    ''' bytes are captured now and returned on every later call until the next run resets the
    ''' snapshot.
    ''' </summary>
    Public Function GetRunReportResult() As Byte()

        If runReportResult Is Nothing Then
            runReportResult = DocumentInternal
        End If

        Return runReportResult

    End Function

    Private Sub Fill()
        FillWordDoc()
    End Sub

    Public Sub InsertFormField(strFriendlyName As String, strFieldName As String, lFieldType As Integer)

        moWord.AddField(strFriendlyName, strFieldName)

    End Sub

    ''' <summary>
    ''' Any exception while reading the field at the current position is turned into Nothing, so
    ''' callers only need a null check.
    ''' </summary>
    Public Function GetSelectedField() As clWordDocumentField

        Try
            Return moWord.GetField()
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Property IsDirty As Boolean
        Get
            Return moWord.IsDirty
        End Get
        Set(value As Boolean)
            moWord.IsDirty = value
        End Set
    End Property

    Public Property ActivePrinter As String
        Get
            Return moWord.Printer
        End Get
        Set(value As String)
            moWord.Printer = value
        End Set
    End Property

    Public Sub SaveAs(strFileName As String)
        moWord.FileSave(strFileName)
    End Sub

    Public Sub SaveAs(stream As Stream, strFileName As String)
        moWord.FileSave(stream, strFileName)
    End Sub

    ''' <summary>
    ''' Writes the edited document back to the row named by the fill basis, with status ready. For
    ''' Word reports, field 90800 receives a WordDocXml element holding a HyphenationEnabled child
    ''' with True or False, which the constructor parses on the next load. OutputPro reports only
    ''' push the hyphenation flag into their settings object. The binary document always goes to
    ''' field 90818.
    ''' </summary>
    Public Sub Save()

        Dim oRow As New clRowData(moFillBasis)
        oRow.Status = clRowData.enRowStatus.enReady

        Dim strData As String = ""
        Select Case ReportType
            Case enReportType.enRT_Word
                Dim xmlTempalte As New XElement("WordDocXml",
                                                New XElement("HyphenationEnabled", moWord.IsHyphenationEnabled))
                strData = xmlTempalte.ToString
                oRow.SetFieldData("90800", strData, False)
            Case enReportType.enRT_OutputProTemplate
                If Not moOutputProReport Is Nothing Then
                    moOutputProReport.IsHyphenationEnabled = moWord.IsHyphenationEnabled
                End If
        End Select

        oRow.SetFieldData(FieldMap("90818"), moWord.DocumentBlob.BinaryData)

        clDataEngine.UpdateData(DataBlock, oRow, Nothing, Nothing)
    End Sub

    Public Function GetSQL() As String

        Return mstrSQL

    End Function

    ''' <summary>
    ''' Replaces each merge field that has a formula with its value from GetValueForField, then
    ''' evaluates barcode formulas and fills sub-report frames. Fields are handled only when the
    ''' query returned rows, while barcodes and frames are processed in any case. Undo is switched
    ''' off for the bulk edits and restored in Finally, even when an exception is logged and
    ''' swallowed.
    ''' </summary>
    Public Sub FillWordDoc()
        Dim oVBA As New clVBA(DataBlock, "clWordReport:FillWordDoc")
        Try
            If moData.IsInitialized AndAlso moData.Rows.Count > 0 Then

                ' The query row can supply the stationary ID through a dedicated column, but only
                ' when neither the stored report nor the job provided one.
                If moData.Columns.Contains(cstrConst_ReportStationaryID) AndAlso String.IsNullOrEmpty(moJob.ReportStationaryID) Then
                    moJob.ReportStationaryID = MakeText(moData.Rows(0)(cstrConst_ReportStationaryID))
                End If
                moWord.AllowUndo = False
                For Each oField As clWordDocumentField In moWord.GetFields
                    Dim strFormula = oField.Formula
                    Dim bDeleteNextSpace = False

                    If Not String.IsNullOrEmpty(strFormula) Then
                        Dim objResult As Object

                        Dim lDataType As enFieldType
                        objResult = GetValueForField(oVBA, strFormula, lDataType, bDeleteNextSpace)

                        ' Boolean columns render as "x" when true and as an empty default
                        ' otherwise, so a field can act as a check mark.
                        Select Case lDataType
                            Case enFieldType.enBool
                                If MakeBool(objResult) Then
                                    oField.Default = "x"
                                Else
                                    oField.Default = ""
                                End If

                            Case Else

                                Dim strValue As String = Decode(MakeText(objResult))
                                ' An empty value removes the field entirely and then tidies the
                                ' gap. intPosition is the zero-based spot where the field began,
                                ' because Start is one-based, so after removal the character at
                                ' that spot is inspected.
                                If String.IsNullOrEmpty(strValue) Then
                                    Dim intPosition = oField.Field.Start - 1
                                    If oField.Section IsNot Nothing Then
                                        Dim oTextFrame As TextFrame = TryCast(oField.Section, TextFrame)
                                        ' In text frames, and in headers or footers below, the
                                        ' cleanup always runs. A following space is deleted;
                                        ' otherwise, if the text around the gap reads as two line
                                        ' breaks, it is collapsed into one, so an emptied field on
                                        ' its own line leaves no blank line.
                                        If oTextFrame IsNot Nothing Then
                                            ReplaceFieldWithValue(oTextFrame, oField, "")
                                            oTextFrame.Selection = New Selection(intPosition, 1)
                                            If oTextFrame.Selection.Text = " " Then
                                                oTextFrame.Selection.Text = ""
                                            Else
                                                If 0 <= intPosition - 1 AndAlso
                                                   intPosition + 1 <= oTextFrame.TextChars.Count Then
                                                    oTextFrame.Selection = New Selection(intPosition - 1, 2)
                                                    If oTextFrame.Selection.Text = ControlChars.NewLine & ControlChars.NewLine Then
                                                        oTextFrame.Selection.Text = ControlChars.NewLine
                                                    End If
                                                End If
                                            End If
                                        ElseIf TypeOf oField.Section Is TXTextControl.HeaderFooter Then
                                            Dim textContainer As TXTextControl.HeaderFooter = TryCast(oField.Section, TXTextControl.HeaderFooter)
                                            ReplaceFieldWithValue(textContainer, oField, "")
                                            textContainer.Selection = New Selection(intPosition, 1)
                                            If textContainer.Selection.Text = " " Then
                                                textContainer.Selection.Text = ""
                                            Else
                                                If 0 <= intPosition - 1 AndAlso
                                                   intPosition + 1 <= textContainer.TextChars.Count Then
                                                    textContainer.Selection = New Selection(intPosition - 1, 2)
                                                    If textContainer.Selection.Text = ControlChars.NewLine & ControlChars.NewLine Then
                                                        textContainer.Selection.Text = ControlChars.NewLine
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' In the main text, the field is replaced by the empty
                                        ' value, but the space and blank-line cleanup runs only
                                        ' when bDeleteNextSpace was set. GetValueForField sets it
                                        ' only for an empty string from a data column, so empty
                                        ' formula results keep the surrounding whitespace.
                                        ReplaceFieldWithValue(moWord.TextControl.FormattedTextObject, oField, strValue)
                                        If bDeleteNextSpace AndAlso intPosition <= moWord.TextControl.TextChars.Count Then
                                            moWord.TextControl.Select(intPosition, 1)

                                            If moWord.TextControl.Selection.Text = " " Then
                                                moWord.TextControl.Selection.Text = ""
                                            Else
                                                If 0 <= intPosition - 1 AndAlso
                                                   intPosition + 1 <= moWord.TextControl.Text.Length Then

                                                    moWord.TextControl.Select(intPosition - 1, 2)

                                                    If moWord.TextControl.Selection.Text = ControlChars.NewLine & ControlChars.NewLine Then
                                                        moWord.TextControl.Selection.Text = ControlChars.NewLine
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                Else
                                    ' A non-empty value in a text frame is written as plain text
                                    ' into the frame, and clearing oField stops the next branch
                                    ' from also setting Default.
                                    If TypeOf oField.Section Is TXTextControl.TextFrame Then
                                        ReplaceFieldWithValue(oField.Section, oField, strValue)
                                        oField = Nothing
                                    End If
                                    If Not oField Is Nothing Then
                                        ' A plain value becomes the field's displayed default. A
                                        ' value starting with "{\rtf1" is treated as RTF: its own
                                        ' bracket placeholders are filled by ReplaceRtfFields, and
                                        ' it is loaded as formatted text in place of the field.
                                        If strValue Is Nothing OrElse Not strValue.StartsWith("{\rtf1") Then
                                            oField.Default = strValue
                                        Else
                                            Dim intPosition = oField.Field.Start
                                            Dim intLength = oField.Field.Length
                                            Dim loadSettings As New LoadSettings
                                            strValue = ReplaceRtfFields(oVBA, strValue)

                                            Dim textContainer As TXTextControl.HeaderFooter = TryCast(oField.Section, TXTextControl.HeaderFooter)
                                            ' In a header or footer, the field is removed and the
                                            ' RTF is loaded at the field's old start. In the main
                                            ' text, the field is removed while keeping its text,
                                            ' and that text range is selected and overwritten by
                                            ' the RTF.
                                            If textContainer IsNot Nothing Then
                                                ReplaceFieldWithValue(textContainer, oField, "")
                                                textContainer.Selection = New Selection(intPosition, 1)
                                                textContainer.Selection.Load(strValue, StringStreamType.RichTextFormat, loadSettings)
                                            Else
                                                moWord.TextControl.ApplicationFields.Remove(oField.Field, True)
                                                moWord.TextControl.Select(Math.Max(intPosition - 1, 0), intLength)
                                                moWord.TextControl.Selection.Load(strValue, StringStreamType.RichTextFormat, loadSettings)
                                            End If
                                            oField = Nothing
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                Next

            End If

            ' Barcodes whose text starts with "=" are treated as expressions, and the result
            ' passes through PrepareQRCodeString before becoming the barcode text; other barcodes
            ' stay unchanged.
            For Each oBarcode As TXTextControl.Barcode.TXBarcodeControl In moWord.GetBarcodes
                If oBarcode.Text.StartsWith("="c) Then
                    Dim strText As String = MakeText(GetValueForField(oVBA, oBarcode.Text, enFieldType.enString, False))
                    clWordFileHandler.SetBarcodeText(oBarcode, clActiveReport.PrepareQRCodeString(strText))
                End If
            Next oBarcode

            ' Runs after field filling and replaces whole frame contents, so any field values
            ' placed inside a sub-report frame are overwritten.
            FillSubReports()
        Catch ex As Exception
            LogException("clWordReport.FillWordDoc", ex)
        Finally
            moWord.AllowUndo = True
        End Try
    End Sub

    ''' <summary>
    ''' Removes the application field while keeping its visible text, then selects that text and
    ''' overwrites it with strValue. Start is one-based, so one is subtracted for the zero-based
    ''' selection, clamped at 0; for example, a field with Start 12 and Length 5 selects positions
    ''' 11 to 15.
    ''' </summary>
    Private Shared Sub ReplaceFieldWithValue(textContainer As TXTextControl.IFormattedText, oField As clWordDocumentField, strValue As String)
        Dim intPosition = oField.Field.Start
        Dim intLength = oField.Field.Length

        textContainer.ApplicationFields.Remove(oField.Field, True)
        textContainer.Selection = New Selection(Math.Max(intPosition - 1, 0), intLength)
        textContainer.Selection.Text = strValue
    End Sub

    ''' <summary>
    ''' Resolves a field formula in a fixed order: a "Subreport:" prefix, then an exact data column
    ''' name, then an expression or script, then the job's additional fill values, and finally an
    ''' empty string. lDataType tells the caller whether to render a boolean. bDeleteNextSpace is
    ''' only ever set to True here, so callers must start it at False.
    ''' </summary>
    Private Function GetValueForField(oVBA As clVBA, strCode As String, ByRef lDataType As enFieldType, ByRef bDeleteNextSpace As Boolean) As Object
        Dim objResult As Object = Nothing

        ' Wenn wir eine Subreport Steuersequenz haben, dann verarbeiten wir diese
        If strCode.StartsWith("Subreport:", StringComparison.CurrentCultureIgnoreCase) Then


            ' The text after the 10-character "Subreport:" prefix, trimmed, is the sub-report name
            ' or ID; for example, "Subreport: Positions" yields "Positions".
            Dim strSubReport = GetSubReportRtf(DataBlock, strCode.Substring(10).Trim, Me)

            ' The sub-report RTF is reloaded into a fresh server text control so its page margins
            ' and page size can be reset, and the RTF saved from that control's selection replaces
            ' strSubReport.
            Dim oTextControl As clWordFileHandler.ITextControl = clTextControl.TextControlFactory(True)
            oTextControl.Load(strSubReport, StringStreamType.RichTextFormat, New LoadSettings())
            Dim oSaveSettings As New SaveSettings
            DirectCast(oTextControl, clWordFileHandler.TxServerTextControlWrapper).tx.ResetPageMargins()
            DirectCast(oTextControl, clWordFileHandler.TxServerTextControlWrapper).tx.ResetPageSize()
            oTextControl.Selection.Save(strSubReport, StringStreamType.RichTextFormat, oSaveSettings)
            objResult = strSubReport
            lDataType = enFieldType.enString

        ElseIf moData.Columns.Contains(strCode) Then

            ' Columns are matched by exact name against the first row. If the field map knows the
            ' column and defines a format for it, the value is formatted with that format.
            objResult = moData.Rows(0)(strCode)
            Dim strFieldID = FieldMap.FieldIDbyRealName(strCode)
            If Not objResult Is Nothing AndAlso Not strFieldID = "" Then
                Dim strFormat As String
                strFormat = FieldMap(strFieldID).FieldFormat
                If Not String.IsNullOrEmpty(strFormat) Then
                    objResult = Format(objResult, strFormat, Nothing)
                End If
            End If

            ' Boolean columns report enBool so FillWordDoc prints "x" or nothing; every other
            ' column type is handled as a string.
            lDataType = IIf(moData.Columns(strCode).DataType Is GetType(Boolean), enFieldType.enBool, enFieldType.enString)
            If lDataType = enFieldType.enString AndAlso String.IsNullOrEmpty(MakeText(objResult)) Then
                bDeleteNextSpace = True
            End If

        ElseIf strCode.StartsWith("="c) OrElse strCode.ToLower.EndsWith("end function") Then

            ' Functions in scripts must in Code look like:
            'Function VBA_Function_Name(param1 as string, param2 as integer)
            '   ...some code...
            '   VBA_Function_Name = strResults
            'end function

            strCode = clReportEventHandler.FixExpression(strCode, "FetchData", Nothing)

            ' Expressions start with "=", and whole script functions are recognised by ending in
            ' "end function". Field references inside them are resolved by the callback from the
            ' first data row: a Nothing value gives "", and an unknown name gives a quoted
            ' not-found text instead of an error.
            Try
                objResult = EvaluateReportCode(oVBA, strCode, Function(f As String) As Object
                                                                  If moData.Columns.Contains(f) Then
                                                                      Return If(moData.Rows(0)(f), "")
                                                                  Else
                                                                      Return """<<Feld " & f & " nicht gefunden>>"""
                                                                  End If
                                                              End Function, moJob)
            Catch ex As clScriptException
                ' On a script error, the document shows the message of the first entry in
                ' ex.Errors. If reading that fails as well, a fatal-error text with the second
                ' exception's message is used instead.
                Try
                    objResult = ex.Message
                    LogException("clWordReport.GetValueForField", ex)
                    objResult = ex.Errors(0).Message
                Catch eex As Exception
                    objResult = "***fatal error in errorhandling*** " & eex.Message
                    LogException("clWordReport.GetValueForField", eex)
                End Try
            End Try
            lDataType = enFieldType.enString
        Else
            ' Anything else is looked up as a key in the job's additional fill values; without a
            ' job, a dictionary or the key, the field becomes empty.
            objResult = ""
            If Not moJob Is Nothing AndAlso
               Not moJob.AdditionalFillValues Is Nothing AndAlso
               moJob.AdditionalFillValues.ContainsKey(strCode) Then

                objResult = MakeText(moJob.AdditionalFillValues(strCode))
            End If
            lDataType = enFieldType.enString
        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Fills bracket placeholders inside RTF text. The pattern takes either "[=" followed by the
    ''' shortest text up to "]", or 4 to 50 letters, digits, German umlauts, ß, underscores or
    ''' hyphens; for example, "[Name]" matches while "[ID]" is too short. Each value has CRLF turned
    ''' into \par breaks and goes through ConvertToRtfText. String.Replace then swaps every
    ''' occurrence of that placeholder, so repeated placeholders are all handled on the first match.
    ''' </summary>
    Friend Function ReplaceRtfFields(oVBA As clVBA, strRTF As String) As String
        Dim oMatches As MatchCollection
        Dim lDataType As enFieldType
        Dim bDeleteNextSpace As Boolean

        oMatches = Regex.Matches(strRTF, "\[(=.*?|[0-9A-Za-zäöüÄÖÜß_-]{4,50})\]")
        For Each oMatch As Match In oMatches
            Dim strValue As String = MakeText(GetValueForField(oVBA, oMatch.Value.Substring(1, oMatch.Value.Length - 2), lDataType, bDeleteNextSpace)).Replace(vbCrLf, "\par" & vbCrLf)
            strValue = clReportEventHandler.ConvertToRtfText(strValue)
            strRTF = strRTF.Replace(oMatch.Value, strValue)
        Next

        Return strRTF

    End Function

    ''' <summary>
    ''' A text frame counts as a sub-report when up to 100 of its characters, with control
    ''' characters dropped, start with "Subreport:". Everything after the prefix, trimmed, names the
    ''' report, so the name has to fit within those characters. The whole frame content is then
    ''' selected and replaced by the sub-report RTF, or by a notice RTF when none was produced.
    ''' </summary>
    Private Sub FillSubReports()

        Dim oFrame As FrameBase
        Dim oTextFrame As TextFrame

        For Each oFrame In moWord.TextControl.Frames
            If TypeOf oFrame Is TextFrame Then
                oTextFrame = oFrame
                ' Ist die erste Zeile des Frames ein Subreport Steuerzeichen?
                Dim iChars As TextCharCollection = oTextFrame.TextChars
                Dim oSB As New StringBuilder
                For ix As Integer = 1 To Math.Min(100, iChars.Count)
                    Dim oChar As TextChar = iChars(ix)
                    If Not oChar Is Nothing Then
                        If oChar.Char >= " "c Then
                            oSB.Append(oChar.Char)
                        End If
                    End If
                Next

                If oSB.ToString.StartsWith("Subreport:", StringComparison.CurrentCultureIgnoreCase) Then
                    ' Der Frame beginnt mir einem Suhbericht.
                    ' Daher ersetzen wir den ganzen Rahmeninhalt mit dem Results des Subreports
                    Dim strSubReport = GetSubReportRtf(DataBlock, oSB.ToString.Substring(10).Trim, Me)

                    oTextFrame.Selection.Start = 0
                    oTextFrame.Selection.Length = oTextFrame.TextChars.Count

                    Dim loadSettings As New LoadSettings
                    If strSubReport Is Nothing Then
                        strSubReport = PlainTextToRtf("*** strRtf is nothing * ")
                    End If
                    oTextFrame.Selection.Load(strSubReport, StringStreamType.RichTextFormat, loadSettings)
                End If
            End If
        Next

    End Sub

    ' Return the filled rtf-code in a PartialText 
    Friend Shared Function GetSubReportRtf(oDataBlock As clDataBlock,
                                           strReportNameOrId As String,
                                           oParentReport As IParentReportInfo) As String
        ' Do we have another report file?
        ' if yes, start again with new datablock based on the new report file.
        Dim strResult As String = Nothing
        ' Runs another report as a child of oParentReport and returns its output as RTF. Unknown
        ' IDs, run errors and exceptions come back as RTF text describing the problem, so the
        ' caller can load them like any result. Report types other than Word, ActiveReports and
        ' ActivePageReports leave the result Nothing. The child report is disposed in Finally once
        ' its RTF has been taken.
        Dim oReport As IReport = Nothing
        Try
            Dim oIdentifier = GetReportIdentifierFromNameOrID(oDataBlock, strReportNameOrId)

            If oIdentifier Is Nothing OrElse Not oDataBlock.GetDataEngine.CheckIDExists(oIdentifier) Then
                Return PlainTextToRtf($"Der angegebene Subreport konnte nicht gefunden werden:{strReportNameOrId}")
            End If

            Dim JOB = New clPrintJob(oDataBlock, oIdentifier)
            If JOB.ReportData.ReportType.IsAnyOf(enReportType.enRT_Word, enReportType.enRT_ActiveReports, enReportType.enRT_ActivePageReports) Then
                JOB.Output = "Datei: Word Export"

                ' The parent is passed to the run, so a Word child picks up the parent's cache and
                ' a level one higher through the constructor.
                Dim strError As String = JOB.LoadAndRunSubReport(oParentReport, Nothing, Nothing)

                oReport = JOB.Report

                If Not String.IsNullOrEmpty(strError) Then
                    strResult = PlainTextToRtf(strError)
                    Exit Try
                End If


                If TypeOf JOB.Report Is clWordReport Then

                    With DirectCast(JOB.Report, clWordReport)
                        ' A Word child has its merge fields removed, keeping their text, and then
                        ' the whole document is saved as RTF into strResult.
                        .moWord.RemoveAllFields()
                        Dim settings = New SaveSettings()
                        .moWord.TextControl.Save(strResult, StringStreamType.RichTextFormat, settings)
                    End With

                ElseIf TypeOf JOB.Report Is clActiveReport Then
                    strResult = DirectCast(JOB.Report, clActiveReport).GetRtf
                Else
                    YetToImplement()
                End If
            End If

        Catch ex As Exception
            strResult = PlainTextToRtf(ex.Message)
        Finally
            If oReport IsNot Nothing Then
                oReport.DisposeObjects()
            End If
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Wraps text in a fixed one-paragraph RTF document with a Calibri font table; strText is
    ''' inserted unchanged between the header and the closing \par}.
    ''' </summary>
    Public Shared Function PlainTextToRtf(strText As String) As String
        Return "{\rtf1\ansi\ansicpg1252\deff0\nouicompat\deflang1031{\fonttbl{\f0\fnil\fcharset0 Calibri;}}{\viewkind4\uc1 \pard\sa200\sl276\slmult1\f0\fs22\lang7 " & strText & "\par}"
    End Function

    ''' <summary>
    ''' Hides field display, then prints by one of two routes, chosen by whether the
    ''' PrintTroughPdfRenderer setting contains "Word". The PDF route exports to a temporary file,
    ''' stamps the DMS barcode on page 1, prints that PDF and deletes the file in Finally, even on
    ''' failure. The direct route prints the text control through a controller that draws stationary
    ''' behind each page and stamps the barcode at page end; ActivePrinter is switched for the job
    ''' and restored afterwards.
    ''' </summary>
    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean

        moWord.SetShowAllFields(False, False)

        If Settings.DBProps.PrintTroughPdfRenderer.StringValue.Contains("Word") Then
            Dim tempFileName As String = GetTemporaryFileName("pdf", True, "", "").BuildUp
            Try
                moWord.ExportPDF(tempFileName)

                ' Stamping rewrites the file in place, so it is opened read-write and closed
                ' before its bytes are read back for printing.
                Using pdfStream As New FileStream(tempFileName, FileMode.Open, FileAccess.ReadWrite)
                    StampBarcodeToPdf(pdfStream)
                End Using

                clPdfPrinter.PrintPdf(New MemoryStream(File.ReadAllBytes(tempFileName)),
                                      {New QRBarcodeLocation()},
                                      strPrinter,
                                      moJob,
                                      lFirstPages,
                                      True)
            Finally
                File.Delete(tempFileName)
            End Try
        Else
            Dim ActPrinter = ActivePrinter
            Dim PrintDoc As New PrintDocument

            ' If the requested printer can't be set, nothing is printed and False is returned.
            If Not clActiveReport.SetPrinter(PrintDoc, strPrinter) Then Return False
            PrintDoc.PrintController = New clWordAddStationaryBackdropPrintController(stationary)

            AddHandler DirectCast(PrintDoc.PrintController, clActiveReport.MimevelPrintController).EndPage, AddressOf printDocument1_EndPage
            ActivePrinter = PrintDoc.PrinterSettings.PrinterName
            moWord.TextControl.Print(PrintDoc)
            If ActivePrinter <> ActPrinter Then ActivePrinter = ActPrinter
        End If
        Return True
    End Function

    ''' <summary>
    ''' Print controller that paints the matching stationary PDF page onto each printed page before
    ''' the document draws on it, so the stationary acts as a backdrop. Pages are counted from 1 per
    ''' controller instance.
    ''' </summary>
    Private Class clWordAddStationaryBackdropPrintController
        Inherits clActiveReport.MimevelPrintController

        Sub New(stationary As clStationaryPdfPages)
            stationaryDpi = Settings.DBProps.WordReportsPDFExportImageResolution.Value
            Me.stationary = stationary
            ' The rendering resolution comes from the PDF export image resolution setting, and
            ' values below 75 fall back to 150 dpi.
            If stationaryDpi < 75 Then
                stationaryDpi = 150
            End If
        End Sub
        Dim currentPageNumber As Integer = 0
        Dim stationary As clStationaryPdfPages
        Dim stationaryDpi As Integer

        Public Overrides Function OnStartPage(document As PrintDocument, e As PrintPageEventArgs) As Graphics
            Dim aResult As Graphics
            aResult = MyBase.OnStartPage(document, e)

            ' The counter is raised before drawing, so the first printed page draws stationary
            ' page 1.
            currentPageNumber += 1
            If Not stationary Is Nothing Then
                stationary.DrawToGraphics(aResult, currentPageNumber, stationaryDpi, e.PageSettings.PaperSize)
            End If

            Return aResult
        End Function
    End Class

    ''' <summary>
    ''' Draws the DMS QR code at the bottom right of the page. Page units are hundredths of an inch,
    ''' so millimetres are scaled by 100/25.4; for example, a 20 mm code is about 78.7 units wide.
    ''' The printable-area offsets are subtracted because drawing starts at the printable origin.
    ''' </summary>
    Private Sub printDocument1_EndPage(sender As Object, e As PrintPageEventArgs)

        Dim oGraphics As Graphics = e.Graphics

        If moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then
            If (moJob.ReportData.PrintFlags And enPrintFlags.DontPrintDMSBarcode) = 0 Then

                Dim imageSize As Single = Settings.DBProps.DMSBarCodeSizeMM.Value * 100 / 25.4D
                Dim marginRight As Single = Settings.DBProps.DMSBarCodeMarginMMRight.Value * 100 / 25.4D
                Dim marginBottom As Single = Settings.DBProps.DMSBarCodeMarginMMBottom.Value * 100 / 25.4D

                oGraphics.DrawImage(clActiveReport.GetQRCode(moJob.DMSBarCodeKey),
                                    e.PageSettings.PaperSize.Width - e.PageSettings.PrintableArea.Left - imageSize - marginRight,
                                    e.PageSettings.PaperSize.Height - e.PageSettings.PrintableArea.Top - imageSize - marginBottom,
                                    imageSize, imageSize
                                    )
            End If

            ' The handler detaches itself after the first page on which a barcode is wanted, so at
            ' most that first page gets the code.
            RemoveHandler DirectCast(DirectCast(sender, PrintDocument).PrintController, clActiveReport.MimevelPrintController).EndPage, AddressOf printDocument1_EndPage
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless the job wants a barcode, has a key, and the report flags allow it. The
    ''' page size from GetPageSize(0) is used in millimetres. x is the width minus the code size
    ''' minus the right margin, and the y passed works out to height minus (height minus size minus
    ''' bottom margin) minus size, which is just the bottom margin. For example, with a 210 x 297 mm
    ''' page, a 20 mm code and 10 mm margins, x = 180 mm ≈ 510.2 pt and y = 10 mm ≈ 28.3 pt.
    ''' </summary>
    Private Sub StampBarcodeToPdf(oStream As Stream, Optional pageNo As Integer = 1)
        If (moJob.ReportData.PrintFlags And enPrintFlags.DontPrintDMSBarcode) <> 0 OrElse Not moJob.PrintBarcode OrElse String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then
            Exit Sub
        End If

        If (moJob.ReportData.PrintFlags And enPrintFlags.DontPrintDMSBarcode) <> 0 OrElse Not moJob.PrintBarcode OrElse String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then Exit Sub


        Dim pageSize As Size = moWord.GetPageSize(0)
        Dim imageSizeMM As Single = Settings.DBProps.DMSBarCodeSizeMM.Value
        Dim marginRightMM As Single = Settings.DBProps.DMSBarCodeMarginMMRight.Value
        Dim marginBottomMM As Single = Settings.DBProps.DMSBarCodeMarginMMBottom.Value

        Dim posistionRightMM As Single = pageSize.Width - imageSizeMM - marginRightMM
        Dim positionButtomMM As Single = pageSize.Height - imageSizeMM - marginBottomMM

        oStream.Position = 0

        Dim codeStream As New MemoryStream()
        PdfFormFiller.AddQRBarcode(oStream,
                                   codeStream,
                                   clActiveReport.GetQRCode(moJob.DMSBarCodeKey),
                                   {
                                        New QRBarcodeLocation(
                                            pageNo,
                                            New RectangleF(MmToPoint(posistionRightMM), MmToPoint(pageSize.Height - positionButtomMM - imageSizeMM), MmToPoint(imageSizeMM), MmToPoint(imageSizeMM)))})

        oStream.Position = 0

        Dim r() As Byte = codeStream.ToArray()

        oStream.Write(r, 0, r.Length)

        ' The stamped PDF is written from position 0, and truncating at the end position drops
        ' leftover bytes when it is shorter than the original.
        oStream.SetLength(oStream.Position)
    End Sub

    ''' <summary>
    ''' One inch is 25.4 mm.
    ''' </summary>
    Private Shared Function MmToInch(mm As Single) As Single
        Return mm / 25.4!
    End Function

    ''' <summary>
    ''' One inch is 72 points, so 25.4 mm gives 72 and 10 mm gives about 28.35.
    ''' </summary>
    Private Shared Function MmToPoint(mm As Single) As Single
        Return mm / 25.4! * 72
    End Function

    ''' <summary>
    ''' Builds the stationary pages once, from the stationary report linked to the job's stationary
    ''' ID, and hands them to the handler; later runs, prints and exports reuse the same object.
    ''' </summary>
    Private Sub AddStationaryImageToPages()
        If stationary Is Nothing Then
            Dim stationaryReportId = GetStationaryReportIdFromReportID(DataBlock, moJob.ReportStationaryID)
            stationary = CreateStationaryFromReportID(DataBlock, stationaryReportId)
        End If

        moWord.Stationary = stationary
    End Sub

    Public Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As clStationaryPdfPages Implements IExportPagesAsPdf.CreateStationaryPagesPdf
        Return moWord.CreateStationaryPagesPdf(nFirstPage, nMaxLastPage)
    End Function

    ''' <summary>
    ''' Fills placeholders in mail text from the first data row through the HTML report filler, with
    ''' German language settings. With no rows, or on an error (which is only logged), the text
    ''' comes back unchanged.
    ''' </summary>
    Public Function FillPlaceholders(text As String) As String Implements IEmailReport.FillPlaceholders
        Try
            Dim VBA As New clVBA(DataBlock, "clMetaReport:FillPlaceholders")
            If Not moData Is Nothing AndAlso moData.IsInitialized AndAlso moData.Rows.Count > 0 Then
                Dim oRowData = moData.Rows(0)

                text = clHTMLReport.FillHTMLPart(DataBlock, VBA, text, moData, oRowData, "de", "de", "DE")
            End If
        Catch ex As Exception
            LogException("clMetaReport.FillPlaceholders", ex)
        End Try
        Return text
    End Function

    Public Property DocumentBytes As Byte() Implements IReEditableDocument.DocumentBytes
        Get
            Return DocumentInternal
        End Get
        Set(value As Byte())
            DocumentInternal = value
        End Set
    End Property

    ''' <summary>
    ''' These explicit implementations expose the cache and level to child reports, since
    ''' GetSubReportRtf receives this object as the parent.
    ''' </summary>
    ReadOnly Property ParameterCacheIParentReportInfoImplementation As ReportParameterCache Implements IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    ReadOnly Property ReportLevelIParentReportImplementation As Integer Implements IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

    ''' <summary>
    ''' Order matters here. Fields are filled before stationary is attached, the thumbnail is
    ''' rendered from the filled document, and the byte snapshot is taken last so GetRunReportResult
    ''' returns the finished document. A thumbnail is made only when none is stored and the process
    ''' is not running in a container.
    ''' </summary>
    Public Overrides Function RunReport() As Boolean
        runReportResult = Nothing


        Fill()

        AddStationaryImageToPages()


        If Not mbThumbExists Then
            If Not RunningInContainer Then CreateThumb()
        End If

        runReportResult = DocumentInternal

        PageCount = moWord.TextControl.Pages
        Return True
    End Function

    ''' <summary>
    ''' Computed once per instance from the shared format list.
    ''' </summary>
    Private _AvailableExportFormats() As enExportFormat = GetSupportedExportFormats()
    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    ''' <summary>
    ''' Exports are cached in a file. A new file is written only when none exists yet or when the
    ''' last file's extension differs from the suffix for lType; otherwise the previous file is
    ''' reused, even if the document changed since. Either way, the file's bytes are then copied
    ''' into oStream. Write errors are reported through ShowError, and the file is still read
    ''' afterwards.
    ''' </summary>
    Public Overrides Sub Export(lType As enExportFormat, oStream As Stream, eExportIntention As enExportIntention)
        moWord.Stationary = stationary

        Dim ext = clPrintJob.GetExportSuffix(lType, enReportType.enRT_Word)
        If IsEmpty(mstrLastExportFileName) OrElse
           Not ext.EqualsCI(Path.GetExtension(mstrLastExportFileName).TrimStart("."c)) Then
            mstrLastExportFileName = MakeExportFilename(lType, mstrLastExportFileName)
            moWord.SetShowAllFields(False, False)

            Try
                Using oFile As New FileStream(mstrLastExportFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.None)

                    Select Case lType
                        Case enExportFormat.DOC
                            moWord.Export(lType, oFile, eExportIntention)
                        Case enExportFormat.TIFF
                            ' TIFF export renders the pages through GetImage and saves them as a
                            ' multi-page TIFF.
                            clImaging.SaveMultiPageTiff(GetImage, oFile)

                        Case enExportFormat.XLS, enExportFormat.CSV, enExportFormat.XLSX
                            moWord.ExportExcel(oFile)
                        Case enExportFormat.PDF
                            moWord.ExportPDF(oFile)
                            ' The PDF is stamped inside the open file stream, which
                            ' StampBarcodeToPdf rewinds and truncates itself.
                            StampBarcodeToPdf(oFile)

                        Case enExportFormat.HTML
                            moWord.ExportHtml(oFile)
                    End Select
                End Using

            Catch ex As Exception
                ShowError(ex, Nothing, True)
            End Try
        End If
        Using oResultStream As New MemoryStream(clArchiveStorage.ReadAllBytes(mstrLastExportFileName))
            oResultStream.CopyTo(oStream)
        End Using
    End Sub

    Private mbDataEmpty As Boolean
    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property


    ''' <summary>
    ''' Prints the document into a preview controller and packs the preview pages into one
    ''' multi-frame TIFF in memory. The first page starts the file, later pages are appended with
    ''' SaveAdd, and the last page flushes it; a single page is both first and last. Each page is
    ''' drawn over a white background. The returned image is read from memStream, which therefore
    ''' stays open for the image's lifetime.
    ''' </summary>
    Public Overrides Function GetImage() As System.Drawing.Bitmap

        Dim PrintDoc As New PrintDocument
        Dim PrintController As New PreviewPrintController()
        PrintDoc.PrintController = PrintController

        AddHandler PrintDoc.EndPrint, AddressOf printDocument1_EndPrint
        moWord.TextControl.Print(PrintDoc)

        Dim pp() As PreviewPageInfo = PrintController.GetPreviewPageInfo()
        Dim resultBmp As Bitmap = Nothing

        Dim memStream As MemoryStream = New System.IO.MemoryStream()

        For i As Integer = 0 To pp.Length - 1
            ' Convert this previewpage to a bitmap
            If i = 0 Then
                resultBmp = New System.Drawing.Bitmap(pp(0).PhysicalSize.Width, pp(0).PhysicalSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)

                Dim previewGraphics As Graphics
                previewGraphics = Graphics.FromImage(resultBmp)
                ' erase preview with white
                previewGraphics.FillRectangle(Brushes.White, New Rectangle(New Point(0, 0), resultBmp.Size))
                previewGraphics.DrawImage(pp(0).Image, 0, 0)

                Dim tifEncoderParams As EncoderParameters = New EncoderParameters(2)

                tifEncoderParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, EncoderValue.MultiFrame)

                tifEncoderParams.Param(1) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, EncoderValue.CompressionRle)
                resultBmp.Save(memStream, clImaging.GetImageEncoder("tiff"), tifEncoderParams)
            Else
                Dim bmp As Bitmap = New System.Drawing.Bitmap(pp(i).PhysicalSize.Width, pp(i).PhysicalSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                Dim previewGraphics As Graphics
                previewGraphics = Graphics.FromImage(bmp)
                ' erase preview with white
                previewGraphics.FillRectangle(Brushes.White, New Rectangle(New Point(0, 0), bmp.Size))
                previewGraphics.DrawImage(pp(i).Image, 0, 0)

                Dim tifEncoderParams As EncoderParameters = New EncoderParameters(2)

                Const EncoderValueFrameDimensionPage As Long = 23
                tifEncoderParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, EncoderValueFrameDimensionPage)
                tifEncoderParams.Param(1) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, EncoderValue.CompressionRle)
                resultBmp.SaveAdd(bmp, tifEncoderParams)
            End If
            If i = pp.Length - 1 Then
                ' if is last page flush
                Dim tifEncoderParams As EncoderParameters = New EncoderParameters(2)

                tifEncoderParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, EncoderValue.Flush)
                tifEncoderParams.Param(1) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, EncoderValue.LastFrame)
                resultBmp.SaveAdd(tifEncoderParams)
            End If
        Next
        Return System.Drawing.Image.FromStream(memStream)

    End Function


    Private Sub printDocument1_EndPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        e.Cancel = False

    End Sub

    ''' <summary>
    ''' Releases the data table and the handler and drops the cache reference; the cache object
    ''' itself may be shared with a parent and is not disposed here. Afterwards, moWord is Nothing.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        If Not moData Is Nothing Then moData.Dispose()
        moData = Nothing
        ParameterCache = Nothing
        moWord?.Dispose()
        moWord = Nothing
    End Sub

    ''' <summary>
    ''' Field display is switched off through SetShowAllFields before the mail view is built, as is
    ''' also done before printing and file export.
    ''' </summary>
    Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView
        moWord.SetShowAllFields(False, False)
        Return moWord.ExportAsEMail
    End Function

    ''' <summary>
    ''' Shared, so callers can query the formats without a report instance; it also seeds
    ''' AvailableExportFormats.
    ''' </summary>
    Public Shared Function GetSupportedExportFormats() As enExportFormat()
        Return {enExportFormat.DOC, enExportFormat.TIFF, enExportFormat.XLS, enExportFormat.XLSX, enExportFormat.CSV, enExportFormat.PDF, enExportFormat.HTML, enExportFormat.MAIL}
    End Function

    ''' <summary>
    ''' Writes a JPEG thumbnail of the rendered pages to field 90810 and its MIME type "jpg" to
    ''' field 90811, but only if the stored row exists. The filled 90811 is what the constructor
    ''' later checks to skip this step. Failures are logged and do not stop the report run.
    ''' </summary>
    Private Sub CreateThumb()
        ' Do only it the entry in the datarows exists in datablock
        Try
            If DataBlock.GetDataEngine().CheckIDExists(moFillBasis) Then
                Dim img As System.Drawing.Image = clImaging.CreateThumbnail(GetImage, Nothing, False)
                Dim memstream As New MemoryStream()
                img.Save(memstream, ImageFormat.Jpeg)
                Dim oBlob As New clBLOB
                oBlob.MimeType = "jpg"
                oBlob.Stream = memstream

                Dim oRow = DataBlock.GetRow(moFillBasis, True, False)

                oRow.SetFieldData(FieldMap("90810"), oBlob)
                oRow.SetFieldData(FieldMap("90811"), oBlob.MimeType)
                clDataEngine.UpdateData(DataBlock, oRow, Nothing, Nothing)
            End If

        Catch ex As Exception
            LogException("clWordReport", "Fehler bei Erstellung von Thumbnail abgefangen", ex)

        End Try

    End Sub

    Private moFillBasis As clRowIdentifier
    ''' <summary>
    ''' The print job supplies the stationary ID, the DMS barcode settings, the print flags and the
    ''' additional fill values used throughout filling and output.
    ''' </summary>
    Private moJob As clPrintJob
    Private moOutputProReport As OutputPro.Core.Template.TemplateSettings

    ''' <summary>
    ''' Built lazily by AddStationaryImageToPages and shared by the print controller and by exports.
    ''' </summary>
    Dim stationary As clStationaryPdfPages = Nothing
End Class
