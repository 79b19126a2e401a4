' Builds a Word 2007 report from a report-definition row: the constructor reads the name, template
' path, query and where clause from fixed field IDs, loads the document from a stored hex string
' or from the template file, and prepares the report SQL. RunReport calls FillWordDoc, which runs
' that SQL once, copies the first row's values into the document's fields and keeps the filled
' copy in resultWordDoc. Print, Export, ExportAsEMail and GetResult work on resultWordDoc, which
' only FillWordDoc sets. The designer methods forward to the file handler, and Save writes the
' edited document back into the definition row. Nested reports share a parameter cache and a
' nesting level through IParentReportInfo.
Imports eAgentur.Net.Tools

Public Class clWinWord2007Report
    Inherits mdReport.clReportBase
    Implements mdReport.IParentReportInfo

    ''' <summary>
    ''' Holds the Word document being designed or filled; when the constructor receives a handler it
    ''' uses that instance instead of creating its own.
    ''' </summary>
    Private moWordFileHandler As clWinWord2007FileHandler
    Private moJob As clPrintJob
    Private mstrSql As String, mstrCode As String = ""
    ''' <summary>
    ''' Only the identifier of the definition row is kept, so Save can build a new row that targets
    ''' the same record.
    ''' </summary>
    Private moFillBasis As clRowIdentifier
    ''' <summary>
    ''' The constructor can replace this cache twice; the parent report's cache is assigned last, so
    ''' it wins over an explicitly passed cache.
    ''' </summary>
    Protected ParameterCache As New mdReport.ReportParameterCache
    ''' <summary>
    ''' Zero for a top-level report; each child gets its parent's level plus one, and the level is
    ''' passed into BuildReportQuery.
    ''' </summary>
    Protected ReportLevel As Integer = 0
    Private mbThumbExists As Boolean = False

    ''' <summary>
    ''' True when the user cancelled the parameter query or the one-row probe in SetSql returned
    ''' nothing; exposed through DataEmpty.
    ''' </summary>
    Private mbDataEmpty As Boolean

    Public Overrides ReadOnly Property ReportType() As mdReport.enReportType
        Get
            Return mdReport.enReportType.enRT_Word
        End Get
    End Property

    Public Sub SetFileHandler(ByVal value As clWinWord2007FileHandler)
        moWordFileHandler = value

    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oFillBasis As clRowData, oJob As clPrintJob, oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oWordControl As clWinWord2007FileHandler, oParameterCache As mdReport.ReportParameterCache)
        MyBase.New(oDataBlock)
        If oWordControl IsNot Nothing Then
            moWordFileHandler = oWordControl
        Else
            moWordFileHandler = New clWinWord2007FileHandler
        End If

        moJob = oJob
        moFillBasis = oFillBasis.Identifier.Clone

        ' READ REQUIRED BASIC INFO FROM REPORT DEFINITION
        ReportName = MakeText(DataBlock.GetFieldData("90001"))

        'set templatefile
        TemplateFile = mdTools.FixPath(MakeText(DataBlock.GetFieldData("90002")))
        'set sql and code
        QueryString = MakeText(DataBlock.GetFieldData("90003"))
        WhereClause = MakeText(DataBlock.GetFieldData("90004"))
        mbThumbExists = Not String.IsNullOrEmpty(MakeText(DataBlock.GetFieldData("90811")))

        If oParameterCache IsNot Nothing Then
            Me.ParameterCache = oParameterCache
        End If

        If oParentReport IsNot Nothing Then
            Me.ParameterCache = oParentReport.ParameterCache
            Me.ReportLevel = oParentReport.ReportLevel + 1
        End If

        ' Field 90800 is where Save stores the document as a hex string; only when that field is
        ' Nothing is the template file opened from disk.
        If DataBlock.GetFieldData("90800") Is Nothing Then
            moWordFileHandler.FileOpen(TemplateFile)
        Else
            moWordFileHandler.DocumentHexString = MakeText(DataBlock.GetFieldData("90800"))
        End If

        ' Must run after ParameterCache and ReportLevel are settled, because both feed
        ' BuildReportQuery.
        SetSql(MakeText(DataBlock.GetFieldData("90003")), MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
    End Sub


    Private Sub SetSql(ByVal strSql As String, ByVal strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        ' The full query kept for FillWordDoc and GetSQL; the probe below differs only in passing
        ' 1 instead of -1.
        mstrSql = mdReport.BuildReportQuery(DataBlock, strSql, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)
        ' Cancellation is read from the cache after the first build, and in that case the probe
        ' query is never run.
        If mdReport.IsUserCanceled(ParameterCache) Then
            MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
            mbDataEmpty = True
        Else
            ' Teste ob Daten vorhanden...
            mbDataEmpty = IsNothing(DataBlock.GetDataEngine().GetListFromQuery(mdReport.BuildReportQuery(DataBlock, strSql, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, 1, Nothing, True, moJob.AddressUsage), False, False, Nothing, True, mdGlobals.Settings.DBProps.ReportQueryTimeOut.Value))
        End If

    End Sub

    Public Property DocumentInternal() As Byte()
        Get
            Return moWordFileHandler.DocumentInternal
        End Get
        Set(ByVal Value As Byte())
            moWordFileHandler.DocumentInternal = Value
        End Set
    End Property

    ''' <summary>
    ''' FillWordDoc reads this blob's stream as the unfilled source document, so it stays unchanged
    ''' by filling.
    ''' </summary>
    Public Property DocumentBlob() As clBLOB
        Get
            Return moWordFileHandler.DocumentBlob
        End Get
        Set(ByVal Value As clBLOB)
            moWordFileHandler.DocumentBlob = Value
        End Set
    End Property

    Private Sub Fill()
        FillWordDoc()
    End Sub

#Region "Report Designer Functionality"

    Public Sub InsertFormField(ByVal strFriendlyName As String, ByVal strFieldName As String)
        moWordFileHandler.AddField(strFriendlyName, strFieldName)
    End Sub

    Public Sub UpdateFormField(ByVal strFriendlyName As String, ByVal strFieldName As String)
        moWordFileHandler.UpdateCurrentField(strFriendlyName, strFieldName)
    End Sub

    ''' <summary>
    ''' Any exception from the handler becomes Nothing, so callers cannot distinguish "no field
    ''' selected" from a failed lookup.
    ''' </summary>
    Public Function GetSelectedField() As clWinWord2007DocumentField
        Try
            Return moWordFileHandler.GetSelectedField
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Property IsDirty() As Boolean
        Get
            Return moWordFileHandler.IsDirty
        End Get
        Set(ByVal Value As Boolean)
            moWordFileHandler.IsDirty = Value
        End Set
    End Property

    Public Sub SaveAs(ByVal strFileName As String)
        moWordFileHandler.FileSave(strFileName)
    End Sub

    Public Sub Save()
        ' Only field 90800 is set on the new row, so the update writes just the document; the next
        ' construction then loads it instead of the template.
        Dim ReportData As New clRowData(moFillBasis)

        ReportData.Status = clRowData.enRowStatus.enReady
        ReportData.SetFieldData(DataBlock.FieldMap.Item("90800"), moWordFileHandler.DocumentHexString)

        clDataEngine.UpdateData(DataBlock, ReportData, Nothing, Nothing)

    End Sub

#End Region
    Public Function GetSQL() As String
        Return mstrSql
    End Function

    ''' <summary>
    ''' Stays Nothing until FillWordDoc finds at least one row; export, mail and XPS output all read
    ''' it.
    ''' </summary>
    Private resultWordDoc As clBLOB = Nothing

    Public Sub FillWordDoc()
        Dim WordField As clWinWord2007DocumentField
        Dim TextField As String
        Dim value As Object
        Dim ft As mdFieldmap.enFieldType
        Dim bRemove As Boolean
        Dim vba As New clVBA(DataBlock, "clWinWord2007Report:FillWordDoc")
        Dim existingDT As DataTable
        Try
            ' Only row 0 of the result is ever used to fill fields.
            existingDT = DataBlock.GetDataEngine().GetDataTableFromQuery(mstrSql, True, Nothing, -1)
            If existingDT.IsInitialized AndAlso existingDT.Rows.Count > 0 Then
                Dim newFields As New List(Of garveLin.Net.Tools.WinWordHosting.WinWord2007DocumentFieldDescription)
                ' Each field's Formula selects its source: a result column of the same name, an
                ' expression starting with "=", or an entry in the job's AdditionalFillValues;
                ' fields with an empty formula are left unchanged.
                For Each WordField In moWordFileHandler.GetFields
                    ' Teste, ob der Name des Controls im Recordset vorliegt
                    ' Wenn ja, dann füllen..
                    TextField = WordField.Formula
                    bRemove = False
                    If Not String.IsNullOrEmpty(TextField) Then
                        If existingDT.Columns.Contains(TextField) Then
                            value = existingDT.Rows(0)(TextField)
                            ' Layout...
                            Dim strKey As String = DataBlock.FieldMap.FieldIDbyRealName(TextField)
                            If (value IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(strKey)) Then
                                Dim strMask As String = DataBlock.FieldMap.Item(strKey).FieldFormat
                                If Not String.IsNullOrEmpty(strMask) Then
                                    value = mdToolsPrivate.Format(value, strMask, Nothing)
                                End If
                            End If
                            ' Boolean columns are treated as flags and every other type as text;
                            ' bRemove marks text columns whose value is empty after formatting.
                            ft = mdToolsPrivate.IIf(Of mdFieldmap.enFieldType)(existingDT.Columns(TextField).DataType Is GetType(Boolean), mdFieldmap.enFieldType.enBool, mdFieldmap.enFieldType.enString)
                            If ft = mdFieldmap.enFieldType.enString Then
                                If String.IsNullOrEmpty(MakeText(value)) Then
                                    bRemove = True
                                End If
                            End If
                        ElseIf TextField.StartsWith("="c) Then
                            ' Hidden feature used in tree view - Direct formula value
                            TextField = clReportEventHandler.FixExpression(TextField, "FetchData", Nothing)
                            ' The lambda hands column values to the expression; a missing column
                            ' yields a quoted placeholder string, so evaluation still produces
                            ' text.
                            value = mdReport.EvaluateReportCode(vba, TextField, Function(f) If(existingDT.Columns.Contains(f), If(existingDT.Rows(0)(f), ""), """<<Feld " & f & " nicht gefunden>>"""), moJob)
                            ft = mdFieldmap.enFieldType.enString
                        Else
                            ' Without a matching fill value the text stays empty, and since
                            ' bRemove is False the field keeps its existing text.
                            value = ""
                            If moJob IsNot Nothing AndAlso moJob.AdditionalFillValues IsNot Nothing AndAlso moJob.AdditionalFillValues.ContainsKey(TextField) Then
                                value = MakeText(moJob.AdditionalFillValues(TextField))
                            End If
                            ft = mdFieldmap.enFieldType.enString
                        End If
                        If ft = mdFieldmap.enFieldType.enBool Then
                            ' A true flag renders as "x" and a false one as an empty field.
                            If MakeBool(value) Then
                                WordField.Text = "x"
                            Else
                                WordField.Text = ""
                            End If
                        Else
                            Dim valtext As String = MakeText(value)
                            ' Only non-empty decoded text overwrites the field; empty text clears
                            ' it only for string columns, where Text is set to Nothing.
                            valtext = mdDeEncode.Decode(valtext)
                            If String.IsNullOrEmpty(valtext) Then
                                If bRemove Then
                                    WordField.Text = Nothing
                                End If
                            Else
                                WordField.Text = valtext
                            End If
                        End If
                    End If
                    ' Every field, changed or not, goes into the list, so CreateFilledWordDoc
                    ' receives all fields returned by GetFields.
                    newFields.Add(WordField.Field)
                Next
                existingDT.Dispose()
                existingDT = Nothing
                resultWordDoc = New clBLOB
                Dim ms As New IO.MemoryStream
                ' The filled document is written to a fresh memory stream; the source blob keeps
                ' the unfilled template.
                garveLin.Net.Tools.DocXTools.CreateFilledWordDoc(DocumentBlob.Stream, newFields, ms)
                resultWordDoc.Stream = ms

            End If
        Catch ex As Exception
            ' Any failure is swallowed, so RunReport still reports success.
            SilentlyIgnoreException(ex)
        End Try

    End Sub

    Public Overrides Function Print(ByVal strPrinter As String, ByVal lFirstPages As Integer) As Boolean
        ' Barcode printing needs the DontPrintDMSBarcode flag clear, PrintBarcode set and a
        ' non-empty key; both branches return True.
        If (moJob.ReportData.PrintFlags And mdReport.enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso
           moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) Then
            ' Converts millimetres to hundredths of an inch: 20 mm gives 20 * 100 / 25.4 = 78.74.
            Dim barCodeSize As Single = (mdGlobals.Settings.DBProps.DMSBarCodeSizeMM.Value * 100) / 25.4
            Dim marginRight As Single = (mdGlobals.Settings.DBProps.DMSBarCodeMarginMMRight.Value * 100) / 25.4
            Dim marginBottom As Single = (mdGlobals.Settings.DBProps.DMSBarCodeMarginMMBottom.Value * 100) / 25.4
            Dim barcodeImg As Bitmap = clActiveReport.GetQRCode(moJob.DMSBarCodeKey)
            If resultWordDoc IsNot Nothing Then
                Dim viewer As XPSViewer.WinformsXpsViewerControl = New XPSViewer.WinformsXpsViewerControl
                Using xpsDoc As garveLin.Net.Tools.TemporaryFile = garveLin.Net.Tools.DocXTools.CreateXPSFromWord(resultWordDoc.Stream, -1)
                    ' Strips the "Drucker: " display prefix so only the printer name reaches the
                    ' viewer.
                    If strPrinter.StartsWith("Drucker: ") Then strPrinter = strPrinter.Substring("Drucker: ".Length)
                    ' Each offset is the negated sum of barcode size and margin; with a size of
                    ' 78.74 and a right margin of 39.37, x is -118.11.
                    viewer.PrintDocumentWithBarcode(strPrinter, xpsDoc.FileName, barcodeImg, New Point(-barCodeSize - marginRight, -barCodeSize - marginBottom), New Size(barCodeSize, barCodeSize))
                End Using
            End If
            Return True
        End If
        Return True
    End Function

    Public Overrides Function RunReport() As Boolean
        Fill()
        Return True
    End Function

    Private ReadOnly _AvailableExportFormats As mdReport.enExportFormat() = GetSupportedExportFormats()
    Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    Public Overrides Sub Export(ByVal lmode As mdReport.enExportFormat, ByVal stm As System.IO.Stream, eExportIntention As mdReport.enExportIntention)

        Dim barCodeImg As Bitmap
        ' Unlike Print, Export also requires UseWord2007AsReportEditor; otherwise a 1x1 white
        ' bitmap is passed to UpdateDMSBarcodeObject in place of the QR code.
        If (moJob.ReportData.PrintFlags And mdReport.enPrintFlags.DontPrintDMSBarcode) = 0 AndAlso
           moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey) AndAlso mdGlobals.Settings.DBProps.UseWord2007AsReportEditor.Value Then
            barCodeImg = clActiveReport.GetQRCode(moJob.DMSBarCodeKey)
        Else
            barCodeImg = New Bitmap(1, 1, Imaging.PixelFormat.Format24bppRgb)
            barCodeImg.SetPixel(0, 0, Color.White)
        End If

        Try
            Dim msDoc As IO.MemoryStream = New IO.MemoryStream
            ' The bytes are copied into a new stream and rewound before the update, and that
            ' stream then replaces resultWordDoc's stream, so every format below includes the
            ' barcode change.
            msDoc.Write(resultWordDoc.BinaryData, 0, resultWordDoc.BinaryData.Length)
            msDoc.Position = 0
            garveLin.Net.Tools.DocXTools.UpdateDMSBarcodeObject(msDoc, barCodeImg)
            resultWordDoc.Stream = msDoc
        Catch ex As Exception
            ShowError(ex, _T("Word 2007/2010 Export Fehler bei der Barcodeersetzung", Nothing), True)
        End Try
        barCodeImg.Dispose()

        Try
            ' DOC writes the filled stream unchanged, PDF and HTML convert it, TIFF and the Excel
            ' formats throw and are reported by the handler below, and MAIL matches no case, so
            ' nothing is written for it.
            Select Case lmode
                Case mdReport.enExportFormat.DOC
                    Me.resultWordDoc.SaveStream(stm)
                Case mdReport.enExportFormat.TIFF
                    Throw New mimevel.common.Exceptions.MimevelException("clWinword2007Report: WinWord2007/2010 Berichte können nicht nach TIFF exportiert werden!")
                Case mdReport.enExportFormat.XLS, mdReport.enExportFormat.CSV, mdReport.enExportFormat.XLSX
                    Throw New mimevel.common.Exceptions.MimevelException("clWinword2007Report: WinWord2007/2010 Berichte können nicht nach Excel exportiert werden!")
                Case mdReport.enExportFormat.PDF
                    garveLin.Net.Tools.DocXTools.CreatePDFFromWord(Me.resultWordDoc.Stream, stm, -1)
                Case mdReport.enExportFormat.HTML
                    garveLin.Net.Tools.DocXTools.CreateHtml(Me.resultWordDoc.Stream, stm)
            End Select
            ' Skipped when a case throws, because control jumps straight to the Catch.
            Me.FileSize = stm.Length
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Overrides ReadOnly Property DataEmpty() As Boolean
        Get
            Return mbDataEmpty
        End Get
    End Property


    ''' <summary>
    ''' Privately implemented, so a child report sees this cache and level only through the
    ''' IParentReportInfo passed to its constructor.
    ''' </summary>
    Private ReadOnly Property myParameterCache As mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    Private ReadOnly Property myReportLevel As Integer Implements mdReport.IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

    Public Overrides Function GetImage() As Bitmap
        Throw New NotImplementedException()
    End Function


    Public Overrides Sub DisposeObjects()
        ' Only drops references; neither the cache nor the handler is disposed here.
        ParameterCache = Nothing
        moWordFileHandler = Nothing
    End Sub

    Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView
        Return moWordFileHandler.ExportAsEMail(Me.resultWordDoc)
    End Function

    Public Function GetResult() As TemporaryFile
        ' Converts the filled document into a temporary XPS file, which the caller receives
        ' through TemporaryFile.
        Return garveLin.Net.Tools.DocXTools.CreateXPSFromWord(resultWordDoc.Stream, 1)
    End Function

    ''' <summary>
    ''' Shared, so the list can initialize _AvailableExportFormats as each instance is created.
    ''' </summary>
    Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
        Return {mdReport.enExportFormat.DOC, mdReport.enExportFormat.CSV, mdReport.enExportFormat.PDF, mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL}
    End Function
End Class
