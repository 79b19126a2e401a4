''' <summary>
''' Turns a configured query into a report. The constructor reads the name, template, query and
''' where clause from the data block and builds the final SQL once through BuildReportQuery.
''' RunReport loads that SQL into a DataTable, can add a summary row, runs an optional script and
''' can build a header row. Print, Export and FillPlaceholders then render that table, so RunReport
''' has to run first, because Data stays Nothing until then and again after DisposeObjects. The
''' parameter cache and the nesting level are passed on to child reports through IParentReportInfo.
''' </summary>
Public Class clDataReport
    Inherits mdReport.clReportBase

    Implements mdReport.IEmailReport
    Implements mdReport.IParentReportInfo

    ''' <summary>
    ''' The report keeps a clone of the fill basis, and its Key later labels the script instance. A
    ''' parent report's cache replaces a passed-in cache, and the level becomes the parent's level
    ''' plus one.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oFillBasis As clRowData, ByVal oJob As clPrintJob, ByVal oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)
        MyBase.New(oDataBlock)
        moFillBasis = oFillBasis.Clone

        ReportName = DataBlock("90001").Text
        TemplateFile = mdTools.FixPath(DataBlock("90002").Text)
        QueryString = DataBlock("90003").Text
        WhereClause = DataBlock("90004").Text
        moJob = oJob
        mstrCode = DataBlock("90821").Text
        moOptions = clDataReportOptions.Deserialize(DataBlock("90800").Text)
        mbThumbExists = Not String.IsNullOrEmpty(DataBlock("90811").ValueStringNullable)
        If oParameterCache IsNot Nothing Then
            ParameterCache = oParameterCache
        End If
        If oParentReport Is Nothing Then
        Else
            ParameterCache = oParentReport.ParameterCache
            ReportLevel = oParentReport.ReportLevel + 1
        End If
        ' This call has to come last, because SetSQL reads ParameterCache, ReportLevel and moJob,
        ' which are set above. It uses GetFieldData through MakeText rather than the raw Text read
        ' into QueryString and WhereClause.
        SetSQL(MakeText(DataBlock.GetFieldData("90003")), MakeText(DataBlock.GetFieldData("90004")), oJob.Documentnumber, bNonInteractive)
    End Sub

    Public Overrides ReadOnly Property ReportType() As mdReport.enReportType
        Get
            Return mdReport.enReportType.enRT_Query
        End Get
    End Property

    Dim moDataTable As System.Data.DataTable
    Public ReadOnly Property Data As System.Data.DataTable
        Get
            Return moDataTable
        End Get
    End Property

    Private moFillBasis As clRowData, moJob As clPrintJob
    Private mstrSQL As String
    ''' <summary>
    ''' A fresh cache is the default when neither the constructor argument nor a parent report
    ''' supplies one.
    ''' </summary>
    Private ParameterCache As New mdReport.ReportParameterCache
    Private ReportLevel As Integer = 0
    Private mstrCode As String = ""
    Private mbThumbExists As Boolean = False
    ''' <summary>
    ''' Filled from the shared list at construction, so every instance offers the same formats.
    ''' </summary>
    Private _AvailableExportFormats As mdReport.enExportFormat() = GetSupportedExportFormats()
    Private moOptions As clDataReportOptions
    ''' <summary>
    ''' Kopfzeile der Tabellenausgabe: Berichtsname, Benutzer, Datum und Uhrzeit
    ''' </summary>
    Private Header() As String

    ''' <summary>
    ''' mstrSQL is assigned even when the user cancels the parameter prompt. In that case only a
    ''' message appears, and DataEmpty afterwards reports True.
    ''' </summary>
    Private Sub SetSQL(ByVal strSQL As String, ByVal strWhere As String, ByVal strDocumentNumber As String, bNonInteractive As Boolean)
        mstrSQL = mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, False, moJob.AddressUsage)
        If mdReport.IsUserCanceled(ParameterCache) Then
            MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
        End If
    End Sub

    ''' <summary>
    ''' A layout is generated from the loaded table on each call and disposed after printing. The
    ''' result is always True.
    ''' </summary>
    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        Dim oProcessor As clAutoReport = New clAutoReport(DataBlock)
        Dim oReport As clActiveReport = oProcessor.ReportFromRecordset(Data, ReportName)
        oReport.RunWithDataSource(Data)
        oReport.Print(strPrinter, lFirstPages)
        oReport.DisposeObjects()
        oReport.Dispose()
        Return True
    End Function

    Public Overrides Function RunReport() As Boolean
        Dim strSQL As String = mstrSQL
        ' The marker is added only when sums are wanted, and only once, even if the stored query
        ' already contains it.
        If moOptions.ShowSum AndAlso Not strSQL.Contains("/*XQL*/") Then
            strSQL = "/*XQL*/" & vbNewLine & strSQL
        End If

        moDataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(strSQL, True, Nothing, -1)
        If moOptions.ShowSum Then
            ' The cast assumes the data engine returned a clExtendedDataTable, and any other table
            ' type throws InvalidCastException.
            Dim oRow As clExtendedDataTable.clSummaryDataRow = CType(moDataTable, clExtendedDataTable).NewSummaryRow
            For Each oCol As DataColumn In moDataTable.Columns
                ' Only floating-point and Decimal columns get a sum, so integer columns stay empty
                ' in the summary row.
                If oCol.DataType Is GetType(Double) OrElse oCol.DataType Is GetType(Decimal) OrElse oCol.DataType Is GetType(Single) Then
                    oRow.AddSum(oCol.ColumnName, oCol.Caption)
                End If
            Next
            ' The summary row is added before the script runs, so ProcessData sees it as the last
            ' row.
            moDataTable.Rows.Add(oRow)
        End If

        'recordset ungültig oder keine Datensätze?
        If moDataTable.IsInitialized = False OrElse moDataTable.Rows.Count = 0 Then
            Return False
        Else
            If Not String.IsNullOrEmpty(mstrCode) Then
                ' The script runs only when code is stored. Its ProcessData entry gets the live
                ' table and may change it before printing or export.
                Dim Scripting = ScriptManager.GetScriptInstance(DataBlock, mstrCode, "clDataReport.RunReport " & moFillBasis.Key, Nothing)
                Scripting.AddObject("VB", New clVBA(DataBlock, "clVBA:ExecuteScript"))
                Scripting.AddObject("Job", moJob)
                Scripting.Run("ProcessData", moDataTable)
            End If

            If moOptions.ShowHeader Then
                ' The array has at least four cells and otherwise one per column. With 5 columns,
                ' Max(3, 4) = 4 gives indexes 0 to 4: the name goes in 0, the user in 2, the date
                ' in 3 and the time in 4. With 2 columns, Max(3, 1) = 3 gives the name in 0, the
                ' user in 1, the date in 2 and the time in 3.
                ReDim Header(Math.Max(3, moDataTable.Columns.Count - 1))
                Header(0) = ReportName
                Header(Header.Length - 3) = User.UserID
                Header(Header.Length - 2) = Now.ToShortDateString
                Header(Header.Length - 1) = Now.ToShortTimeString
            End If

            ' Assigning to the function name sets the return value, which is True only when data
            ' was loaded.
            RunReport = True
        End If
    End Function

    Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property
    ''' <summary>
    ''' Override the Export function
    ''' </summary>
    Public Overrides Sub Export(lType As mdReport.enExportFormat, stm As IO.Stream, eExportIntention As mdReport.enExportIntention)
        Try
            ' DOC and HTML both write HTML, and XLS is written as CSV. Header stays Nothing unless
            ' ShowHeader was set and RunReport ran, and formats with no case write nothing.
            Select Case lType
                Case mdReport.enExportFormat.DOC
                    Call clCSVImport.GetHTMLFromRecordset(Data, stm)

                Case mdReport.enExportFormat.XLS, mdReport.enExportFormat.CSV
                    Dim converter As New clCSVImport
                    Call converter.GetCsvFromRecordset(Data, stm)

                Case mdReport.enExportFormat.XLSX
                    Dim xlsx As New ExcelDataReader.XLSXWriter
                    xlsx.WriteXLSX(stm, Data, True, Header, False, mdTools.ContainsSensitiveData(Data))

                Case mdReport.enExportFormat.PDF, mdReport.enExportFormat.TIFF
                    Dim oProcessor As clAutoReport = New clAutoReport(DataBlock)
                    Dim oReport As clActiveReport = oProcessor.ReportFromRecordset(Data, ReportName)
                    oReport.RunWithDataSource(Data)
                    oReport.Export(lType, stm, eExportIntention)
                    oReport.DisposeObjects()
                    oReport.Dispose()
                    PageCount = oReport.DocumentExportMetaInformation.PageCount

                Case mdReport.enExportFormat.HTML
                    Call clCSVImport.GetHTMLFromRecordset(Data, stm)

            End Select
            ' FileSize is the stream length after writing, which includes anything that was
            ' already in the stream.
            FileSize = stm.Length
        Catch ex As Exception
            ' Errors are shown and not rethrown, so FileSize keeps its earlier value after a
            ' failure.
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Overrides ReadOnly Property DataEmpty() As Boolean
        Get
            If mdReport.IsUserCanceled(ParameterCache) Then
                Return True
            End If
            ' This runs the SQL again with the configured timeout, separately from RunReport. A
            ' result of Nothing counts as empty.
            Return IsNothing(DataBlock.GetDataEngine().GetListFromQuery(mstrSQL, False, False, Nothing, True, Settings.DBProps.ReportQueryTimeOut.Value))
        End Get
    End Property

    ''' <summary>
    ''' Child reports receive this cache and level through the parent interface, so they share one
    ''' parameter cache.
    ''' </summary>
    Private ReadOnly Property IParentReportInfo_ParameterCache As mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache
        Get
            Return ParameterCache
        End Get
    End Property

    Private ReadOnly Property IParentReportInfo_ReportLevel As Integer Implements mdReport.IParentReportInfo.ReportLevel
        Get
            Return ReportLevel
        End Get
    End Property

    Public Overloads Overrides Function GetImage() As System.Drawing.Bitmap
        Return Nothing
    End Function

    Public Overrides Sub DisposeObjects()
        ' After this, Data returns Nothing until RunReport runs again.
        ParameterCache = Nothing
        moDataTable = Nothing
    End Sub

    Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView
        Return Nothing
    End Function

    Public Shared Function GetSupportedExportFormats() As mdReport.enExportFormat()
        Return {mdReport.enExportFormat.DOC, mdReport.enExportFormat.TIFF, mdReport.enExportFormat.XLS, mdReport.enExportFormat.XLSX, mdReport.enExportFormat.CSV, mdReport.enExportFormat.PDF, mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL}
    End Function

    Public Function GetSQL() As String
        Return mstrSQL
    End Function

    Public Sub Save()
    End Sub

    ''' <summary>
    ''' Placeholders are filled from the first row only, with fixed German language settings.
    ''' </summary>
    Public Function FillPlaceholders(text As String) As String Implements mdReport.IEmailReport.FillPlaceholders
        Try
            Dim fct As New clVBA(DataBlock, "clDataReport:FillPlaceholders")
            If Data IsNot Nothing AndAlso Data.IsInitialized AndAlso Data.Rows.Count > 0 Then
                Dim oRow = Data.Rows(0)
                text = clHTMLReport.FillHTMLPart(DataBlock, fct, text, Data, New clHTMLReport.DataRowAccessor(oRow), "de", "de", "DE", moJob)

            End If
        Catch ex As Exception
            ' On failure the exception is logged and the text comes back unchanged.
            mdLogger.LogException("clDataReport.FillPlaceholders", ex)
        End Try
        Return text
    End Function

    Public Overrides Function MakeExportFilename(lType As mdReport.enExportFormat, strFN As String) As String
        Dim oFN As New clFileName
        Dim strExt As String = clPrintJob.GetExportSuffix(lType, ReportType)
        ' The sensitivity check reads Data, so the table has to be loaded for the marker to be
        ' applied.
        Dim sensitive = mdTools.ContainsSensitiveData(Data)
        Dim marker = mdTools.BeautifyName(Settings.DBProps.SensitiveInformationMarker.Value, True)

        If strFN = "" Then
            ' With no name given, a temporary file name is created, carrying the marker only when
            ' the data is sensitive.
            oFN = mdTemporaryFiles.GetTemporaryFileName(strExt, False, "", If(sensitive, marker, ""))
        Else
            oFN.SplitUp(strFN)
            'ggf extension anpassen
            If Not oFN.FileName.Contains(marker) Then
                If oFN.FileName.StartsWith("~mimevel") Then
                    oFN.FileName = "~mimevel_" & If(sensitive, marker & "_", "") & oFN.FileName.Substring(7)
                Else
                    oFN.FileName = If(sensitive, marker & "_", "") & oFN.FileName
                End If
            End If
            oFN.Extension = strExt
        End If
        Return oFN.BuildUp
    End Function

    <Serializable()>
    Public Class clDataReportOptions
        Public ShowSum As Boolean
        Public ShowHeader As Boolean

        ''' <summary>
        ''' Empty or unreadable XML gives default options, with both flags False, instead of an
        ''' error.
        ''' </summary>
        Public Shared Function Deserialize(strXML As String) As clDataReportOptions
            Dim oSerializer As Xml.Serialization.XmlSerializer = mdGlobals.GetCachedXmlSerializer(GetType(clDataReportOptions))
            Dim oXmlTextReader = New Xml.XmlTextReader(strXML, Xml.XmlNodeType.Document, Nothing)
            Dim oResult As clDataReportOptions = Nothing
            Try
                If mdTools.IsNotEmpty(strXML) Then
                    oResult = TryCast(oSerializer.Deserialize(oXmlTextReader), clDataReportOptions)
                End If
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try
            If oResult Is Nothing Then
                oResult = New clDataReportOptions
            End If
            Return oResult
        End Function

        Public Function ToXml() As String
            Dim mXmlSer As Xml.Serialization.XmlSerializer = mdGlobals.GetCachedXmlSerializer(GetType(clDataReportOptions))
            Dim oStringWriter As New IO.StringWriter
            mXmlSer.Serialize(oStringWriter, Me)
            ' StringWriter declares utf-16 in the XML header, and this replaces that declaration
            ' text with Windows-1252.
            Return mdToolsPrivate.Replace(oStringWriter.ToString, "utf-16", "Windows-1252", StringComparison.InvariantCulture)
        End Function

    End Class

End Class
