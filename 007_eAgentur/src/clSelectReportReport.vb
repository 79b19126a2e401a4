''' <summary>
''' Acts as a variant report: it produces no output itself, but picks which stored report to run for
''' a print job. The constructor reads the report name, query and where clause from the data block
''' and takes its parameter cache and nesting level from the parent report when there is one. It
''' then parses the XML definition and builds the SQL. SelectReportData runs an optional user
''' script, then the query, and maps a condition value to one of the definition's items to yield the
''' chosen report's data. Save writes the edited definition back as XML, and print job status
''' changes are forwarded to the script's hooks.
''' </summary>
Public Class clSelectReportReport
    Inherits mdReport.clReportBase
    Implements mdReport.IParentReportInfo

    Private moJob As clPrintJob
    Private moFillBasis As clRowData
    Private Shared tracer As New clTracer("clSelectReportReport")
    Public Property Result As clBLOB

    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, oParentReport As mdReport.IParentReportInfo, bNonInteractive As Boolean, oParameterCache As mdReport.ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone()
        ReportName = mdTypes.MakeText(DataBlock.GetFieldData("90001"))
        QueryString = mdTypes.MakeText(DataBlock.GetFieldData("90003"))
        WhereClause = mdTypes.MakeText(DataBlock.GetFieldData("90004"))
        If oParameterCache IsNot Nothing Then
            ' The parent report's cache assigned below replaces this one, so an explicit cache
            ' only takes effect for a top-level variant report.
            ParameterCache = oParameterCache
        End If
        If oParentReport IsNot Nothing Then
            ParameterCache = oParentReport.ParameterCache
            ' Nesting depth grows by one per parent, so a variant report run directly from a
            ' top-level report gets level 1.
            ReportLevel = oParentReport.ReportLevel + 1
        End If
        ' The definition must be loaded before any script or selection step, because InitScript
        ' and SelectReportData both read doc.
        LoadDefinition(mdTypes.MakeText(DataBlock.GetFieldData("90800")))
        SetSQL(mdTypes.MakeText(DataBlock.GetFieldData("90003")), mdTypes.MakeText(DataBlock.GetFieldData("90004")), moJob.Documentnumber, bNonInteractive)
    End Sub

    Private Sub SetSQL(strSQL As String, strWhere As String, strDocumentNumber As String, bNonInteractive As Boolean)
        ' The built query is kept in mstrSQL and run later by ExecuteQuery; GetSQL returns the
        ' same text.
        mstrSQL = mdReport.BuildReportQuery(DataBlock, strSQL, strWhere, ParameterCache, strDocumentNumber, ReportLevel, bNonInteractive, -1, Nothing, True, moJob.AddressUsage)
    End Sub

    Public Sub ExecuteQuery()

        moData = DataBlock.GetDataEngine.GetDataTableFromQuery(mstrSQL, True, Nothing, mdGlobals.Settings.DBProps.ReportQueryTimeOut.Value)

        ' Zero rows marks the data as empty, which DataEmpty reports and SelectReportData treats
        ' as no selection.
        mbDataEmpty = moData.Rows.Count < 1

    End Sub

    Public Overrides ReadOnly Property ReportType As mdReport.enReportType
        Get
            ' Identifies this object to report-handling code as a variant report rather than a
            ' printable layout.
            Return mdReport.enReportType.enRT_SelectReport
        End Get
    End Property


    Public Sub SaveAs(strFileName As String)
    End Sub

    Public Sub Save()

        ' The definition is serialized with Save, so a stored document always carries Version 1
        ' whatever version it was loaded with.
        Dim xml As String = doc.Save()
        Me.moFillBasis.SetFieldData(mdGlobals.FieldMap.Item("90800"), xml)

        ' Persists the updated fill-basis row, whose definition field now holds the new XML.
        clDataEngine.UpdateData(DataBlock, Me.moFillBasis, Nothing, Nothing)

    End Sub


    Public Function GetSQL() As String

        Return mstrSQL 'Documentation, NOT for executing

    End Function


    ''' <summary>
    ''' Replaced by LoadDefinition during construction, so an empty or unparsable definition still
    ''' leaves an empty, usable object.
    ''' </summary>
    Dim doc As New clSelectReportReportDefinitions

    Private Sub LoadDefinition(xml As String)
        doc = New clSelectReportReportDefinitions()
        ' Empty XML keeps the default definition: no items, condition field SelectReportValue, not
        ' optional.
        If mdTools.IsNotEmpty(xml) Then
            Try
                doc.Load(xml)
            Catch ex As Exception
                ' A parse error is shown rather than rethrown, so construction continues with
                ' whatever the definition object held when parsing stopped.
                mdTools.ShowError(ex, Nothing, True)
            End Try
        End If
    End Sub

    Private Sub InitScript()

        Dim strScript As String = GetDoc.Script

        If mdTools.IsNotEmpty(strScript) Then
            ' A non-empty script takes over selection; the instance receives the data block, the
            ' query result, the print job and a status handler.
            Me.moScript = mdGlobals.ScriptManager.GetScriptInstance(DataBlock, strScript, "clSelectReportReport.SelectReportData", Nothing)
            Me.moScript.vb = New clVBA(DataBlock, "clSelectReportReport")
            ' moData may still be Nothing here; SelectReportData assigns the result again after
            ' running the query.
            Me.moScript.QueryResult = Me.moData
            Me.moScript.PrintJob = Me.moJob
            AddHandler Me.moScript.PrintJob.StatusChanged, AddressOf PrintJobStateChanged
            Return
        End If
        ' Without script text, a base selector is used and no status handler is attached.
        Me.moScript = New mdBaseScripts.BaseSelectReport()

    End Sub

#Region "InteropScriptcalls"
    Private Sub PrintJobStateChanged(sender As clPrintJob, e As EventArgs)
        ' Maps print job states to script hooks: loaded runs BeforeRunReport, finished runs
        ' AfterRunReport, archived runs AfterArchive.
        Select Case sender.Status
            Case clPrintJob.enPrintJobStatus.enLoaded
                Me.moScript.BeforeRunReport(Me, Me.moJob)
            Case clPrintJob.enPrintJobStatus.enFinished
                Me.moScript.AfterRunReport(Me, EventArgs.Empty)
            Case clPrintJob.enPrintJobStatus.enArchived
                Me.moScript.AfterArchive(Me, EventArgs.Empty)
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' ReportData stays Nothing when IsOptionalForAttachments is set, so callers must check the
    ''' flag first.
    ''' </summary>
    Friend Class clSelectResult
        Friend Property ReportData As clReportData
        Friend Property IsOptionalForAttachments As Boolean = False
    End Class
    'STARTUP EVENT-Zusatzmethode
    Friend Function SelectReportData(strLocale As String) As clSelectResult
        ' Selection order: the script's answer, then the ReportID column when there are no items,
        ' then a lookup of the condition value among the items.
        Dim result As New clSelectResult
        Dim SelectedRowID As clRowIdentifier

        InitScript()

        ' The query runs only once; data already loaded through DataEmpty is reused.
        If Me.moData Is Nothing Then
            Me.ExecuteQuery()
        End If
        Me.moScript.QueryResult = Me.moData

        Dim strReportID As String = moScript.SelectReport(Me, EventArgs.Empty)
        ' A non-Nothing answer from the script is used directly and skips every check below,
        ' including the self-reference guard.
        If strReportID IsNot Nothing Then
            SelectedRowID = New clRowIdentifier(strReportID, eAgentur.xtbl.RE.Table)
        Else

            If moData.Rows.Count = 0 Then
                ' No rows returns Nothing, unlike the optional case, which returns a result
                ' object.
                Return Nothing
            End If

            If doc.Items.Count = 0 Then
                ' With no items, the first row's ReportID column names the report directly; later
                ' rows are ignored.
                If Not moData.Columns.Contains("ReportID") Then
                    Throw New mdGlobals.clLocalizedException("Bei Variantenbericht ohne Auswahlliste muss das Feld ReportID in der Abfrage benutzt werden")
                End If
                strReportID = mdTypes.MakeText(moData.Rows(0)("ReportID"))
                If mdTools.IsEmpty(strReportID) Then
                    Throw New mdGlobals.clLocalizedException("Der Auswahlwert {0} konnte nicht als Ergebnis der Abfrage gefunden werden", New String() {doc.ConditionField})
                End If
                SelectedRowID = New clRowIdentifier(strReportID, eAgentur.xtbl.RE.Table)
            Else
                Dim strConditionValue As String = "", item As clSelectReportReportDefinitions.Item

                ' For internationalized reports the condition value is the caller's locale rather
                ' than any data field.
                If doc.I18nReport Then
                    strConditionValue = strLocale
                Else
                    ' Portal mapping looks up the job's portal_url among FrontendURL web settings,
                    ' comparing PortalURL without regard to case, and uses the matching setting's
                    ' name as the condition value.
                    If doc.ConditionField.EqualsCI("portal_domain_mapping") Then
                        Dim strPortalURL As String = Nothing
                        ' If moJob is Nothing the test is not true, so this path throws as if
                        ' portal_url were missing.
                        If moJob?.AdditionalFillValues.ContainsKey("portal_url") Then
                            strPortalURL = mdTypes.MakeText(moJob.AdditionalFillValues("portal_url"))
                        Else
                            Throw New mdGlobals.clLocalizedException("Der Auswahlwert 'portal_url' ist nicht in den Daten enthalten. Es konnte kein passender Bericht für den Auswahlwert gefunden werden.")
                        End If

                        Dim frontendURLEntries = clSettings.clWebSettings.GetWebSettingsOfCategory("FrontendURL")
                        Dim foundEntry As clSettings.clWebSetting = frontendURLEntries.Find(Function(setting As clSettings.clWebSetting) setting.GetSetting("PortalURL").EqualsCI(strPortalURL))

                        If foundEntry Is Nothing Then
                            Throw New mdGlobals.clLocalizedException("Das Webserversetting für den Auswahlwert '{0}' konnte nicht gefunden werden.", New String() {strPortalURL})
                        Else
                            strConditionValue = mdTypes.MakeText(foundEntry.Name)
                        End If
                    Else
                        Dim conditionFieldName As String = doc.ConditionField
                        Dim conditionFieldValue As Object = Nothing
                        ' A query column takes precedence over the job's additional fill values;
                        ' only the first row is read.
                        If moData.Columns.Contains(conditionFieldName) Then
                            strConditionValue = mdTypes.MakeText(moData.Rows(0)(conditionFieldName))
                        ElseIf moJob?.AdditionalFillValues.TryGetValue(conditionFieldName, conditionFieldValue) Then
                            strConditionValue = mdTypes.MakeText(conditionFieldValue)
                        Else
                            Throw New mdGlobals.clLocalizedException("Das Feld Auswahlwert {0} konnte werder im Ergebnis der Abfrage noch in den AdditionalFillValues gefunden werden", New String() {doc.ConditionField})
                        End If
                    End If
                End If
                ' Matching is exact and case-sensitive; the first matching item wins, so duplicate
                ' condition values are shadowed.
                item = doc.Items.Where(Function(x) x.ConditionValue = strConditionValue).FirstOrDefault
                ' A locale such as de-CH with no exact match is retried with Left(2), giving de.
                If item Is Nothing AndAlso doc.I18nReport AndAlso strConditionValue.Contains("-"c) Then
                    strConditionValue = strConditionValue.Left(2)
                    item = doc.Items.Where(Function(x) x.ConditionValue = strConditionValue).FirstOrDefault
                End If
                ' The default item is the last resort before the optional-attachment case or an
                ' error.
                If item Is Nothing Then item = doc.Items.Where(Function(x) x.IsDefault).FirstOrDefault

                If item Is Nothing AndAlso doc.IsOptionalForReportAttachements Then
                    result.IsOptionalForAttachments = True
                    Return result
                End If

                If item Is Nothing Then
                    Throw New mdGlobals.clLocalizedException("Der Variantenbericht konnte keinen passenden Bericht für den Auswahlwert {0} finden", New String() {strConditionValue})
                End If
                SelectedRowID = New clRowIdentifier(item.ReportID, eAgentur.xtbl.RE.Table)

            End If

            ' Prevents a variant report from choosing itself, which would recurse without end.
            If SelectedRowID = Me.moFillBasis Then
                Throw New mimevel.common.Exceptions.MimevelException("Ein Variantenbericht darf sich nicht selbst als Unterbericht enthalten da dies eine Endlosschleife erzeugen würde")
            End If

        End If
        Dim reportData As New clReportData(Me.DataBlock, SelectedRowID)
        ' A chosen report without its own parameters inherits this report's cache so prompted
        ' values carry over.
        If reportData.ParameterCache Is Nothing OrElse reportData.ParameterCache.IsEmpty Then
            reportData.ParameterCache = Me.ParameterCache
        End If
        result.ReportData = reportData

        Return result

    End Function
    'ENDUP EVENT-Zusatzmethode



    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        ' A variant report has no layout to print, so every output method throws or returns
        ' nothing.
        Throw New NotImplementedException(mdGlobals._T("Diese Funktion ist bei einem Variantenbericht nicht implementiert", Nothing))
    End Function

    Public Overrides Function RunReport() As Boolean
        Throw New NotImplementedException(mdGlobals._T("Diese Funktion ist bei einem Variantenbericht nicht implementiert", Nothing))
    End Function


    Public Overrides ReadOnly Property AvailableExportFormats As mdReport.enExportFormat()
        Get
            Return _AvailableExportFormats
        End Get
    End Property

    ''' <summary>
    ''' A bound of -1 creates an empty array, so no export formats are offered.
    ''' </summary>
    Private ReadOnly _AvailableExportFormats(-1) As mdReport.enExportFormat


    Public Overrides Sub Export(lType As mdReport.enExportFormat, oStream As System.IO.Stream, eExportIntention As mdReport.enExportIntention)

        Throw New NotImplementedException(mdGlobals._T("Diese Funktion ist bei einem Variantenbericht nicht implementiert", Nothing))
    End Sub


    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            ' Reading DataEmpty runs the query on demand, which also fills moData for later
            ' selection.
            If moData Is Nothing Then
                Me.ExecuteQuery()
            End If
            Return mbDataEmpty
        End Get
    End Property

    ''' <summary>
    ''' Starts as a fresh cache and is replaced in the constructor by a passed or parent cache.
    ''' </summary>
    Private ReadOnly Property ParameterCache As mdReport.ReportParameterCache = New mdReport.ReportParameterCache Implements mdReport.IParentReportInfo.ParameterCache

    Private ReadOnly Property ReportLevel As Integer = 0 Implements mdReport.IParentReportInfo.ReportLevel

    Public Overrides Function GetImage() As System.Drawing.Bitmap
        Return Nothing
    End Function

    Public Overrides Sub DisposeObjects()
    End Sub

    Public Overrides Function ExportAsEMail() As System.Net.Mail.AlternateView

        Throw New NotImplementedException(mdGlobals._T("Diese Funktion ist bei einem Variantenbericht nicht implementiert", Nothing))

    End Function


    Dim mstrCode As String = ""
    Dim moScript As mdBaseScripts.BaseSelectReport = Nothing

    Public Function GetDoc() As clSelectReportReportDefinitions
        Return doc
    End Function

    Friend Function LoadAndRunReport() As mdReport.IReport
        ' Rebuilds the script before running, so the script decides which report is loaded and
        ' returned.
        InitScript()
        Return moScript.RunReport(Me, EventArgs.Empty)
    End Function


    <Serializable()>
    Public Class clSelectReportReportDefinitions

        ''' <summary>
        ''' Version, items and flags mirror the XML elements read by Load and written by Save.
        ''' </summary>
        Property Version As Double = 1.0
        Property Items As New List(Of Item)
        ''' <summary>
        ''' The default name applies only until Load runs, which overwrites it even if the element
        ''' is missing.
        ''' </summary>
        Property ConditionField As String = "SelectReportValue"
        Property IsOptionalForReportAttachements As Boolean = False
        Property I18nReport As Boolean
        Property Script As String

        <Serializable()>
        Public Class Item

            Property ConditionValue As String
            Property ReportID As String
            Property IsDefault As Boolean

        End Class


        Public Sub Load(xml As String)

            Dim doc = XDocument.Parse(xml)

            ' Missing elements give Nothing from Value, so each setting is passed through the
            ' conversion helpers or left as Nothing.
            Me.ConditionField = doc.<Document>.<ConditionField>.Value
            Me.Version = mdTypes.MakeDouble(doc.<Document>.<Version>.Value, Nothing)

            ' Versions below 1.0 are rejected; the check runs after ConditionField is already set.
            If Me.Version < 1.0 Then
                Throw New mimevel.common.Exceptions.MimevelException("unknown version " & Me.Version)
            End If

            ' Items are gathered from every descendant Item element, with ReportID, ConditionValue
            ' and Default read from attributes.
            For Each child In doc...<Document>...<Item>
                Dim item As New Item
                item.ReportID = child.@ReportID
                item.ConditionValue = child.@ConditionValue
                item.IsDefault = mdTypes.MakeBool(child?.@Default)
                Me.Items.Add(item)
            Next
            Me.I18nReport = mdTypes.MakeBool(doc.<Document>.<i18nReport>?.Value)
            Me.IsOptionalForReportAttachements = mdTypes.MakeBool(doc.<Document>.<IsOptionalForReportAttachements>.Value)

            Me.Script = doc.<Document>.<Script>.Value
        End Sub


        ''' <summary>
        ''' Writes Version as 1, boolean flags as their text, one Item element per entry and the
        ''' script wrapped in CDATA so its code survives unescaped.
        ''' </summary>
        Function Save() As String

            Dim doc = _
                <?xml version="1.0"?>
                    <Document>
                        <Version>1</Version>
                        <ConditionField><%= Me.ConditionField %></ConditionField>
                        <i18nReport><%= Me.I18nReport %></i18nReport>
                        <IsOptionalForReportAttachements><%= Me.IsOptionalForReportAttachements %></IsOptionalForReportAttachements>
                        <%= From child In Me.Items
                            Select
                            <Item ReportID=<%= child.ReportID %> ConditionValue=<%= child.ConditionValue %> Default=<%= child.IsDefault %>></Item>
                        %>
                        <Script><%= New XCData(Me.Script) %></Script>
                    </Document>

            Return doc.ToString

        End Function

    End Class

End Class
