' Builds a report document by handing the report's query result to an external merge component
' (clA2AWrapper) through a global temporary SQL table (## prefix). The constructor reads the
' report definition fields. CreateTempTableQuery wraps the report query into a SELECT … INTO that
' adds row numbers, key, owner and report-id columns, and ExecuteQuery runs it and records whether
' any rows came back. ProcessTempTableImmediately then passes the table name and parameters to
' RunMassMerge and maps each returned document back to a row identifier through _xp_retid.
' RunReport, mass-action printing and template editing all follow this order and share
' mstrTempTableName until DropTempTable clears it. Printing and export work on the bytes held in
' Result, either through a pooled Word automation wrapper or through PDF printing.
Imports mimevel.tools.stdimplementations
Imports mimevel.common.Exceptions
Imports eAgentur.Net.Tools
Imports eAgentur.Net.Tools.WinWordInterop
Imports eAgentur.Net.Tools.WinWordHosting
Imports iTextSharp.text.pdf
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Mail
Imports eAgentur.Net.BankTools.MT940
Imports DocumentFormat.OpenXml.Packaging
Partial Public Class clA2AReport
    Inherits clReportBase
    Implements IParentReportInfo, IReportMassActionResultContainer, IReportMassActionPrinting

    ''' <summary>
    ''' Das Ergebnisdokument (anfangs das gespeicherte RTF aus Feld 90818)
    ''' </summary>
    Public Result As New clBLOB
    ''' <summary>
    ''' Vorlagendefinition (Feld 90800), gelesen über A2ATemplateDeclaration
    ''' </summary>
    Public A2ATemplateDefinitionXml As String
    ''' <summary>
    ''' Der Kombi-Bericht, in dessen Lauf dieser Bericht entsteht
    ''' </summary>
    Public ParentMetafileReport As mdReport.IReport

    ''' <summary>
    ''' Passed unchanged to BuildReportQuery on every InitSql call.
    ''' </summary>
    Private mbNonInteractive As Boolean
    ''' <summary>
    ''' True when field 90811 held text at construction; Save creates a thumbnail only while this is
    ''' False, and InvalidateThumbnail resets it to force one.
    ''' </summary>
    Private mbThumbExists As Boolean
    ''' <summary>
    ''' Nothing while the query has not run yet
    ''' </summary>
    Private Shadows mbDataEmpty As Boolean?
    ''' <summary>
    ''' Created lazily by GetA2AWrapperInstance and set back to Nothing by its own Disposing event,
    ''' so a disposed wrapper is never reused.
    ''' </summary>
    Private moA2AWrapper As clA2AWrapper
    ''' <summary>
    ''' The wrapper that EditReport keeps; the TemplateModified handler is attached only when this
    ''' is first assigned.
    ''' </summary>
    Private moEditReportA2AWrapper As clA2AWrapper
    ''' <summary>
    ''' Filled by ProcessTempTableImmediately, shared with further instances through
    ''' InitSingleInstance and read by GetSingleResult.
    ''' </summary>
    Private moMassActionResultsList As clMassActionResultsList
    ''' <summary>
    ''' Table name without the "##" prefix; set by CreateTempTableQuery and cleared by
    ''' DropTempTable.
    ''' </summary>
    Private mstrTempTableName As String
    ''' <summary>
    ''' Set by EditReport so that DisposeObjects drops the temporary table built for the editor.
    ''' </summary>
    Private mbDropTempTableOnDispose As Boolean
    ''' <summary>
    ''' Incremented with Interlocked so two reports named in the same second by the same process
    ''' still get distinct table names.
    ''' </summary>
    Private Shared sUniqueID As Integer

    ''' <summary>
    ''' Used only by GetSingleResult's object initializer, which creates an instance that has just
    ''' Result and the print job and no data block.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Copies the report definition out of the data block: name (90001), template XML (90800),
    ''' query (90003), WHERE clause (90004) and the stored result bytes (90818). The fill basis is
    ''' cloned, so later changes to the caller's row do not reach Save. The parameter cache is
    ''' replaced only when one is given; otherwise the new cache from the property initializer
    ''' stays.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oFillBasis As clRowData, oJob As clPrintJob, bNonInteractive As Boolean, oParameterCache As ReportParameterCache)
        MyBase.New(oDataBlock)
        moJob = oJob
        moFillBasis = oFillBasis.Clone()
        mbNonInteractive = bNonInteractive
        ReportName = DirectCast(DataBlock.GetFieldData("90001"), String)
        A2ATemplateDefinitionXml = DirectCast(DataBlock.GetFieldData("90800"), String)
        QueryString = DirectCast(DataBlock.GetFieldData("90003"), String)
        WhereClause = DirectCast(DataBlock.GetFieldData("90004"), String)
        mbThumbExists = Not String.IsNullOrEmpty(MakeText(DataBlock.GetFieldData("90811")))
        If oParameterCache IsNot Nothing Then ParameterCache = oParameterCache
        ' The result starts out labelled RTF; ExportPdf accepts it only after RunReport has
        ' replaced Result with a document whose MimeType is "pdf".
        Result.MimeType = "rtf"
        Result.BinaryData = DirectCast(DataBlock.GetFieldData("90818"), Byte())
    End Sub

#Region "Word Interop"


    ''' <summary>
    ''' Returns the cached wrapper or creates one. Because its Disposing handler clears the field, a
    ''' caller that disposes the wrapper (as SelectTemplate does through Using) causes the next call
    ''' to create a fresh one.
    ''' </summary>
    Private Function GetA2AWrapperInstance() As clA2AWrapper
        If moA2AWrapper Is Nothing Then
            moA2AWrapper = clA2AWrapper.CreateInstance(DataBlock, Nothing)
            AddHandler moA2AWrapper.Disposing, AddressOf moA2AWrapper_Disposing
        End If
        Return moA2AWrapper
    End Function

    ''' <summary>
    ''' Detaches itself before clearing the field, so the disposed wrapper keeps no reference back
    ''' to this report.
    ''' </summary>
    Private Sub moA2AWrapper_Disposing(sender As Object, e As EventArgs)
        RemoveHandler moA2AWrapper.Disposing, AddressOf moA2AWrapper_Disposing
        moA2AWrapper = Nothing
    End Sub


    ''' <summary>
    ''' Pool of hidden Word hosts and Word automation objects. CreateInstance takes a pooled item or
    ''' makes a new one, and Dispose returns it through GiveBack, so Word is not started again for
    ''' every print.
    ''' </summary>
    Friend Class clWordWrapper
        Implements IDisposable


        Private Sub New()
        End Sub
        ''' <summary>
        ''' Shared across all reports; every access is under SyncLock on the list itself.
        ''' </summary>
        Private Shared ReadOnly available As New List(Of clWordWrapper)()
        Public Shared Function CreateInstance() As clWordWrapper
            SyncLock available
                Dim it As clWordWrapper = Nothing
                If available.Count = 0 Then
                    it = New clWordWrapper
                Else
                    it = available(0)
                    available.RemoveAt(0)
                End If
                Return it
            End SyncLock
        End Function


        ''' <summary>
        ''' Keeps the pool at five items at most: when five are already stored, the returned item's
        ''' Word application COM object is released and the item is dropped; otherwise it is pooled
        ''' and its host is reset for the next user.
        ''' </summary>
        Friend Shared Sub GiveBack(item As clWordWrapper)
            SyncLock available
                If available.Count > 4 Then
                    If item.moWordApp IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(item.moWordApp)
                        item.moWordApp = Nothing
                    End If
                Else
                    available.Add(item)
                    item.moWordHost.PrepareForReuse()
                End If
            End SyncLock
        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only an explicit Dispose returns the item to the pool; finalization does nothing
            ' here.
            If Not disposedValue Then
                If disposing Then
                    GiveBack(Me)
                End If
            End If
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose (disposing As Boolean) weiter oben ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private disposedValue As Boolean


        Private moWordHost As WordHostingAppFrame
        Private moWordApp As Object = Nothing
        Private moWordApps As Object = Nothing
        Private moWordAppDoc As Object
        ''' <summary>
        ''' Creates the hosting frame once per pooled item, placed far off-screen at 1×1 pixel so it
        ''' never shows; CreateControl forces the window handle to exist without displaying it.
        ''' </summary>
        Public Sub InitHost()
            If moWordHost Is Nothing Then
                moWordHost = New WordHostingAppFrame
                moWordHost.Location = New Point(-31000, -31000)
                moWordHost.Size = New Size(1, 1)
                moWordHost.CreateControl()
            End If
        End Sub

        Public Sub PrintRtf(rtfBytes As Byte(), strPrinter As String)
            InitHost()
            moWordHost.LoadDocType(rtfBytes, "rtf", True)
            ' The RTF is loaded into the host before this check; only printer strings beginning
            ' with "Drucker: " are accepted.
            If Not strPrinter.StartsWith("Drucker: ") Then Throw New MimevelException("clA2AReport.PrintRtf: Drucker " & strPrinter & " ist ungültig. Nur Drucker:xxx ist möglich.")
            Dim prtd As New System.Drawing.Printing.PrintDocument()
            ' SetPrinter resolves the printer string into a PrintDocument. Its printer name, a
            ' duplex flag (True for any duplex mode other than Default) and the colour setting are
            ' then passed to the host.
            clActiveReport.SetPrinter(prtd, strPrinter)
            moWordHost.Print(prtd.PrinterSettings.PrinterName, prtd.PrinterSettings.Duplex <> Duplex.Default, prtd.DefaultPageSettings.Color, -1)
        End Sub

        ''' <summary>
        ''' Converts RTF to PDF by writing the bytes to a temporary .rtf file, opening it through
        ''' late-bound Word automation, exporting to a temporary .pdf file and reading that file
        ''' back. Both temporary files are removed by their Using blocks. The Word application is
        ''' started before the null check on the input.
        ''' </summary>
        Public Function CreatePdf(rtfBytes As Byte()) As Byte()
            mdTracer.TraceInfo("clA2AReport.CreatePdf >InitWordApp")
            InitWordApp()
            mdTracer.TraceInfo("clA2AReport.CreatePdf >app.Documents")
            Dim mydocs = CallByName(moWordApp, "Documents", CallType.Get)
            Dim pdfRtn As Byte() = Nothing


            mdTracer.TraceInfo("clA2AReport.CreatePdf")

            Using tmpRtfFile As New mdTools.clTemporaryFile("rtf", True)
                If rtfBytes Is Nothing Then
                    Throw New MimevelException("clA2AReport.CreatePdf rtfBytes is NULL")
                End If
                mdTracer.TraceInfo("clA2AReport.CreatePdf WriteAllBytes(tmpRtfFile=" & tmpRtfFile.Path & ")")
                IO.File.WriteAllBytes(tmpRtfFile, rtfBytes)
                mdTracer.TraceInfo("clA2AReport.CreatePdf >Documents.Open")
                ' Word's Documents.Open positional arguments: no conversion prompt, read-only, not
                ' added to the recent-files list.
                Dim mydoc = CallByName(mydocs, "Open", CallType.Method, tmpRtfFile, False, True, False, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, True)
                Using tmpPdfFile As New mdTools.clTemporaryFile("pdf", True)
                    mdTracer.TraceInfo("clA2AReport.CreatePdf >Documents.ExportAsFixedFormat")
                    ' Exports the whole document as PDF optimized for print; the From/To values
                    ' 1,1 are ignored because the range is the whole document.
                    CallByName(mydoc, "ExportAsFixedFormat", CallType.Method, tmpPdfFile, WdExportFormat.wdExportFormatPDF, False, WdExportOptimizeFor.wdExportOptimizeForPrint, WdExportRange.wdExportAllDocument, 1, 1, WdExportItem.wdExportDocumentContent, False, True, WdExportCreateBookmarks.wdExportCreateWordBookmarks, True, True, False)
                    pdfRtn = IO.File.ReadAllBytes(tmpPdfFile)
                    If rtfBytes Is Nothing Then
                        Throw New MimevelException("clA2AReport.CreatePdf ReadAllBytes(tmpFile=" & tmpPdfFile.Path & ") returns NULL (result is now NULL)")
                    End If
                    mdTracer.TraceInfo("clA2AReport.CreatePdf <ReadAllBytes")
                End Using
            End Using

            Return pdfRtn
        End Function
        ''' <summary>
        ''' Starts Word once through its COM ProgID and keeps it on this pooled item, so later calls
        ''' reuse it.
        ''' </summary>
        Public Sub InitWordApp()
            If moWordApp Is Nothing Then
                moWordApp = CreateObject("Word.Application")
            End If
        End Sub

    End Class

#End Region

    Partial Public Class clA2ATemplateDeclaration
        Public Property Name As String
        Public Property CtrlParams As String
        Public Property A2ATemplateParams As String

        Public Sub New()

        End Sub
        Public Sub New(strXml As String)
            LoadXml(strXml)
        End Sub


        ''' <summary>
        ''' Name and parameters are found at any depth under a2a_template, but template_parameters
        ''' only as a direct child of a root a2a_template element. An empty string yields an empty
        ''' document, and VB's Value axis property returns Nothing for an empty sequence, so all
        ''' three properties become Nothing.
        ''' </summary>
        Public Sub LoadXml(xml As String)
            Dim moDoc As XDocument = If(String.IsNullOrEmpty(xml), New XDocument(), XDocument.Parse(xml))
            Name = moDoc.Descendants("a2a_template").Descendants("name").Value
            CtrlParams = moDoc.Descendants("a2a_template").Descendants("parameters").Value
            A2ATemplateParams = TranslateLfToCrLf(moDoc.Elements("a2a_template").Elements("template_parameters").Value)
        End Sub

        ''' <summary>
        ''' Writes the template parameters as CDATA so that line breaks and markup in them survive;
        ''' the result can be read back with LoadXml.
        ''' </summary>
        Public Function ToXml() As String
            Dim xda As XDocument = New XDocument(New XElement("a2a_template",
                                                              New XElement("name", Name),
                                                              New XElement("parameters", CtrlParams),
                                                              New XElement("template_parameters", New XCData(MakeText(A2ATemplateParams)))))
            Return xda.ToString
        End Function

    End Class

    Public Overrides ReadOnly Property ReportType As enReportType
        Get
            Return enReportType.enRT_A2A
        End Get
    End Property

    ''' <summary>
    ''' Builds the query with the stored WHERE clause (field 90004).
    ''' </summary>
    Private Function InitSql() As List(Of clRowData.clFieldData)
        Return InitSql(MakeText(DataBlock.GetFieldData("90004")))
    End Function

    ''' <summary>
    ''' Sets mstrSQL from the report query and the given WHERE text, and returns the parameter field
    ''' values that BuildReportQuery collected into lstParamVal.
    ''' </summary>
    Private Function InitSql(strWhere As String) As List(Of clRowData.clFieldData)
        Dim lstParamVal As New List(Of clRowData.clFieldData)
        mstrSQL = mdReport.BuildReportQuery(DataBlock, MakeText(DataBlock.GetFieldData("90003")), strWhere, ParameterCache, moJob.Documentnumber, ReportLevel, mbNonInteractive, -1, lstParamVal, True, moJob.AddressUsage)
        Return lstParamVal
    End Function


    ''' <summary>
    ''' Returns the SQL that fills the temporary table and sets mstrTempTableName. The table ID
    ''' comes from the first selected object, else from the first two characters of a WHERE clause
    ''' longer than two characters, else from GetPrimaryQueryTable. With selected objects outside a
    ''' meta-report run, the stored WHERE clause is used only to learn the parameter fields, and the
    ''' filter is rebuilt from those fields and the objects. With bAsInsertInto False, the INTO
    ''' clause is commented out so the statement only selects.
    ''' </summary>
    Friend Function CreateTempTableQuery(lstObjects As List(Of clRowIdentifier), persistent As Boolean, bAsInsertInto As Boolean) As String
        'Für jeden Report einen eigenen Table erzeugen
        'im erzeugten SQL muss die Verknüpfung mit dem tatsächlichen Select aufgebaut werden.

        Dim strSQLtableID As String
        If Not lstObjects Is Nothing AndAlso lstObjects.Count > 0 Then
            strSQLtableID = lstObjects(0).TableID
        ElseIf MakeText(WhereClause).Length > 2 Then
            strSQLtableID = Left(WhereClause, 2)
        Else
            strSQLtableID = GetPrimaryQueryTable()
        End If


        ' Sorting on owner + '|' + key orders rows by owner text, then key text; the same
        ' expression numbers the rows and orders the outer query.
        Dim strOrderbyRourceLine As String
        If strSQLtableID Is Nothing Then
            strOrderbyRourceLine = ""
        Else
            strOrderbyRourceLine = DataBlock.TableMap(strSQLtableID).OwnerField.RealFieldName &
                " + '|' + " &
                DataBlock.TableMap(strSQLtableID).KeyField.RealFieldName &
                " ASC "
        End If

        If Not IsPartOfMetaReportRun AndAlso Not lstObjects Is Nothing Then
            Dim lstParamVal As New List(Of clRowData.clFieldData)
            ' This first build uses the stored WHERE clause only to collect lstParamVal; mstrSQL
            ' is rebuilt further down.
            lstParamVal = InitSql()

            'auf abbruch prüfen
            If IsUserCanceled(ParameterCache) Then
                MessageBox.Show(_T("Die Abfrage wurde durch den Benutzer abgebrochen", Nothing))
                Me.mbDataEmpty = True
                Return Me.mstrSQL
            Else
                ' Rebuilds the query without a WHERE clause so that the only filters are the ones
                ' appended by the loop below.
                InitSql("")

                Dim fltGlobal As New clSQLSplit
                fltGlobal.SQLInputString = mstrSQL
                fltGlobal.SQLOrderBy = ""

                ' With no parameter fields, the table's key and owner fields are added so that the
                ' loop filters on the selected objects.
                If lstParamVal.Count = 0 AndAlso Not strSQLtableID Is Nothing Then
                    Try
                        lstParamVal.Add(New clRowData.clFieldData(TableMap(strSQLtableID).KeyField, "")) 'erzwinge, dass ein WHERE angehängt wird
                        lstParamVal.Add(New clRowData.clFieldData(TableMap(strSQLtableID).OwnerField, "")) 'dito
                    Catch ex As Exception
                        ShowError(ex, _TF("Fehler beim erzeugen des automatischen Filters für {0}", strSQLtableID), True)
                    End Try
                End If
                ' Each field ID produces at most one condition, including owner IDs consumed
                ' together with their key field.
                Dim lstAddedFieldIds As New List(Of String)
                For Each fldVal As clRowData.clFieldData In lstParamVal
                    Dim strFieldID As String = fldVal.FieldID
                    If Not lstAddedFieldIds.Contains(strFieldID) Then
                        lstAddedFieldIds.Add(strFieldID)
                        Dim strImmediateSQL As String
                        ' Fields of the selected objects' table are filtered by those objects'
                        ' keys; any other field, or any field when the list is empty, goes through
                        ' ParseWhereClause.
                        If lstObjects.Count > 0 AndAlso fldVal.Field.TableID = lstObjects.First.TableID Then
                            'Multiselect checkboxen
                            Dim strFieldIDOwner As String = Left(strFieldID, 2) & "999"
                            If strFieldID.EndsWith("000") AndAlso lstParamVal.FindIndex(Function(o) o.FieldID = strFieldIDOwner) > -1 Then
                                'we have authors and owners of checkboxes

                                lstAddedFieldIds.Add(strFieldIDOwner)

                                Dim strSQLFieldKey = FieldMap(strFieldID).GetSQL
                                Dim strSQLFieldOwner = FieldMap(strFieldIDOwner).GetSQL
                                Dim sbOuter As New Text.StringBuilder(((strSQLFieldKey.Length + strSQLFieldOwner.Length + 35) * lstObjects.Count))
                                sbOuter.Append("("c)
                                For Each rid In lstObjects
                                    ' The buffer already holds "(", so OR is inserted before every
                                    ' pair except the first.
                                    If sbOuter.Length > 1 Then sbOuter.Append(" OR ")
                                    sbOuter.AppendFormat("({0}='{1}' AND {2}='{3}')", strSQLFieldKey, MakeText(rid.Key).Replace("'", "''"), strSQLFieldOwner, MakeText(rid.Owner).Replace("'", "''"))
                                Next
                                sbOuter.Append(")"c)
                                strImmediateSQL = sbOuter.ToString
                            Else
                                ' Keys only, with quotes doubled: keys A'1 and B give field IN
                                ' ('A''1','B').
                                Dim lstKeys As List(Of String) = lstObjects.ConvertAll(Function(fieldValue) MakeText(fieldValue.Key).Replace("'", "''"))
                                Dim strFieldKey = fldVal.Field.GetSQL
                                strImmediateSQL = strFieldKey & " IN ('" & String.Join("','", lstKeys) & "')"
                            End If
                        Else
                            strImmediateSQL = clDataEngine.ParseWhereClause(Me.DataBlock, strFieldID, Nothing, Nothing)
                        End If
                        fltGlobal.AppendSQLWhere(strImmediateSQL)
                    End If
                Next

                mstrSQL = fltGlobal.SQLOutputString
            End If
        Else
            'as a part of mail report, queryset is already present, but
            'it probably contains prikey ASC in FROM   Select expression ORDER BY prikey ASC,fild1 DESC,field2 DESC, prikey ASC 
            '                                                                                            ^^^duplicated^^^
            'this causes a sql error in table-valued functions
            'so we must remmove the ORDER BY from select
            InitSql()
            ' The outer statement supplies its own ORDER BY, so the inner one is removed in this
            ' branch too.
            Dim fltGlobal As New clSQLSplit(mstrSQL)
            fltGlobal.SQLOrderBy = ""
            mstrSQL = fltGlobal.SQLOutputString
        End If
        TraceInfo("clA2AReport: mstrSQL vor InsertInto modifikation: " & mstrSQL)


        Dim strPriTable As String = strSQLtableID
        ' The temporary table needs a known primary table for its key and owner columns, so a
        ' report with no resolvable table is rejected here.
        If String.IsNullOrEmpty(strPriTable) OrElse Not DataBlock.TableMap.ContainsKey(strPriTable) Then Throw New MimevelException("A2A Bericht ohne Filter ist nicht möglich")

        Dim nUniq = Threading.Interlocked.Increment(sUniqueID)
        ' Name format: xp_a2a_data_ (persistent) or xp_a2a_tmp_, table ID, "__", the time as
        ' yyMMdd_HHmmss, the process ID written straight after the seconds, "_" and the counter.
        ' DropTempTable never drops names starting with xp_a2a_data.
        mstrTempTableName = "xp_a2a_" & (If(persistent, "data_", "tmp_")) & strPriTable & "__" & DateTime.Now.ToString("yyMMdd_HHmmss") & System.Diagnostics.Process.GetCurrentProcess.Id & "_" & nUniq
        Dim strAsInsertInto = "   INTO ##" & mstrTempTableName
        If Not bAsInsertInto Then strAsInsertInto = "/*" & strAsInsertInto & "*/"

        Dim strSQLTmp = mstrSQL
        Dim strPersNameSql = "'Unbekannt'"

        ' Parameter declarations are taken off the inner query and emitted once as DECLARE at the
        ' top, because the inner query ends up inside a derived table.
        Dim SqlFilterGrid = New clSQLSplit(strSQLTmp)
        Dim sqlParamNewStatement2 = SqlFilterGrid.SQLParameters 'vars
        SqlFilterGrid.SQLParameters = Nothing
        Try
            Dim tblPers As mdFieldmap.FieldMap.Entry = Nothing
            ' When the table has a field with ID table + "930", its SQL is prepended as the column
            ' _xp_persbez. Any error here is logged and the query is used without that column.
            If FieldMap.TryGetValue(strPriTable & "930", tblPers) Then
                Dim strPersFields As String() = SqlFilterGrid.SQLSelect.Split(",")
                Dim fmtp As Converter(Of String, String) =
                    Function(x)
                        If x.Contains("."c) AndAlso Not Trim(x).EndsWith(".*") Then
                            Return Trim(x).Split("."c)(1)
                        Else
                            Return Trim(x)
                        End If
                    End Function
                strPersFields = Array.ConvertAll(strPersFields, fmtp)

                strPersNameSql = tblPers.GetSQL

                'and add it at the beginning
                SqlFilterGrid.SQLSelect = "_xp_persbez=" & strPersNameSql & "," & SqlFilterGrid.SQLSelect
            End If
            strSQLTmp = SqlFilterGrid.SQLOutputString

        Catch ex As Exception
            LogException("clA2AReport.CreateTempTableQuery bei der Erzeugung der Personenbezeichnung", ex)
        End Try

        ' Result columns: _xp_retid numbered 1..n in owner|key order, _xp_id (key), _xp_owner
        ' (owner), _xp_typ (table ID), every inner column, and _xp_report_id (job's report key,
        ' quotes doubled). The outer ORDER BY repeats the numbering order.
        Dim strResultSql = String.Join("",
                    If(IsEmpty(sqlParamNewStatement2), vbNewLine, "DECLARE " & sqlParamNewStatement2 & vbNewLine),
                    String.Join("", "Select _xp_retid=ROW_NUMBER() OVER (ORDER BY " & strOrderbyRourceLine & ") " & vbNewLine,
                            vbTab & ", _xp_id= " & DataBlock.TableMap(strPriTable).KeyField.RealFieldName & vbNewLine,
                            vbTab & ", _xp_owner=" & DataBlock.TableMap(strPriTable).OwnerField.RealFieldName & vbNewLine,
                            vbTab & ", _xp_typ='" & strPriTable & "', * " & vbNewLine,
                            "   , _xp_report_id='" & moJob.ReportData.Key.Replace("'", "''") & "'" & vbNewLine &
                            strAsInsertInto & vbNewLine &
                            vbTab & "FROM (" & strSQLTmp & vbNewLine &
                            "        ) As _a2atmp" & vbNewLine &
                        " ORDER BY " & strOrderbyRourceLine))

        Return strResultSql
    End Function

    ''' <summary>
    ''' True when the stored template XML has no template name, including when field 90800 is empty.
    ''' </summary>
    Friend Shared Function HasEmptyTemplate(reportData As clReportData) As Boolean
        Dim a2aTemplateXml As String = reportData.GetFieldData("90800", Nothing).ValueString
        Dim a2aTemplate As New clA2ATemplateDeclaration(a2aTemplateXml)
        Return String.IsNullOrEmpty(a2aTemplate.Name)
    End Function

    ''' <summary>
    ''' Führt die Abfrage aus und speichert das Ergebnis als temporäre Table ab.
    ''' </summary>
    Public Sub ExecuteQuery(lstObjects As List(Of clRowIdentifier), persistent As Boolean)

        'Zählen
        Dim strSQLCreateTmpTable = CreateTempTableQuery(lstObjects, persistent, True)
        TraceInfo("clA2AReport: strSQLCreateTmpTable CreateTempTable statement: " & strSQLCreateTmpTable)

        ' Runs the CREATE statement with the configured report query timeout, then counts the rows
        ' in the global table; zero rows sets the data-empty flag that DataEmpty and RunReport
        ' read.
        DataBlock.GetDataEngine.ExecLayer.Execute(strSQLCreateTmpTable, True, Settings.DBProps.ReportQueryTimeOut.Value, True)
        Dim nCount As Integer = MakeInt(DataBlock.GetDataEngine.ExecLayer.ExecuteScalar("select count(*) from ##" & mstrTempTableName, Nothing, -1, True))
        TraceInfo(" count(" & mstrTempTableName & ") = " & nCount.ToString)
        Me.mbDataEmpty = nCount = 0
    End Sub

    ''' <summary>
    ''' Writes the current result bytes unchanged to the given file.
    ''' </summary>
    Public Sub SaveAs(strFileName As String)
        Result.SaveFile(strFileName)
    End Sub

    ''' <summary>
    ''' Writes the template XML and result bytes back to the report row identified by the fill
    ''' basis. Field 90800 is first set to Nothing and overwritten only when a definition exists, so
    ''' an empty definition clears it.
    ''' </summary>
    Public Sub Save()
        Dim rd As New clRowData(moFillBasis.Identifier)

        rd.Status = clRowData.enRowStatus.enReady
        rd.SetFieldData(DataBlock.FieldMap("90800"), Nothing)
        rd.SetFieldData(DataBlock.FieldMap("90818"), Result.BinaryData)

        If Not String.IsNullOrEmpty(A2ATemplateDefinitionXml) Then rd.SetFieldData(DataBlock.FieldMap("90800"), A2ATemplateDefinitionXml)
        clDataEngine.UpdateData(DataBlock, rd, Nothing, Nothing)

        If Not mbThumbExists Then CreateThumb()
    End Sub

    Public Function GetSQL() As String
        Return mstrSQL
    End Function




    ''' <summary>
    ''' With an effective DMS barcode, the result is exported as PDF to memory and sent to the PDF
    ''' printer, which requires Result to be a PDF; otherwise the RTF bytes go to a pooled Word
    ''' wrapper that returns to the pool when the Using ends. Returns True whenever no exception
    ''' occurs.
    ''' </summary>
    Public Overrides Function Print(strPrinter As String, lFirstPages As Integer) As Boolean
        If EffectivePrintBarcode Then
            Using thePdf As New MemoryStream
                ExportPdf(thePdf)
                clPdfPrinter.PrintPdf(thePdf, Nothing, strPrinter, Nothing, lFirstPages)
            End Using
        Else
            Using wrapper = clWordWrapper.CreateInstance()
                If Result.BinaryData Is Nothing Then Throw New MimevelException("clA2AReport.Print: Result.BinaryData is NULL")
                wrapper.PrintRtf(Result.BinaryData, strPrinter)
            End Using
        End If
        Return True
    End Function


    ''' <summary>
    ''' Adds the template path, the control parameters followed by the template parameters, and the
    ''' temporary table name. Archive entries are added only when the job has an archive.
    ''' Dictionary.Add throws on a duplicate key, so callers must pass a fresh dictionary.
    ''' </summary>
    Private Sub PrepareParameters(additionalParameters As Dictionary(Of String, String))
        With additionalParameters
            .Add("template_path", A2ATemplateDeclaration.Name)
            .Add("ctrl_params", A2ATemplateDeclaration.CtrlParams + vbNewLine + MakeText(A2ATemplateDeclaration.A2ATemplateParams))
            .Add("resultset_temp_table_name", mstrTempTableName)
            If moJob.Archive IsNot Nothing Then
                .Add("archive_subject", moJob.Archive.Subject)
                .Add("archive_description", moJob.Archive.Description)
                .Add("archive_dms_type", moJob.Archive.EventType)
                .Add("archive_public", If(moJob.Archive.WebPublic, "true", "false"))
                .Add("archive", If(moJob.Archive.CanArchive, "true", "false"))
            End If
            If IsPartOfMetaReportRun Then .Add("is_meta_report", "true")
        End With
    End Sub

    ''' <summary>
    ''' Three fallbacks in order. A five-character token in the WHERE clause such as "A1001" gives
    ''' "A1". A three-part underscore name in the FROM clause is looked up by full table name.
    ''' Finally, the table of the main form's selected item (or the tab's first table) is used
    ''' unless the WHERE clause is longer than two characters, in which case its first two
    ''' characters are used.
    ''' </summary>
    Private Function GetPrimaryQueryTable() As String
        'Die Suche nach einem SQL-Table-Identifier in der WHERE-Clause ist eine sehr spekulative Lösung und 
        'funktioniert nicht bei allen A2A-Berichten. 
        'Er sollte also nur ausgeführt werden wenn es keine gibt
        If Not String.IsNullOrEmpty(WhereClause) Then
            Dim wcMatch = System.Text.RegularExpressions.Regex.Match(WhereClause, "\b((([0-9][0-9a-zA-Z])|([a-zA-Z][0-9]))[0-9](([0-9][0-9a-zA-Z])|([a-zA-Z][0-9])))\b")
            If wcMatch.Success Then Return Left(wcMatch.Groups(0).Value, 2)
        End If

        'Zuerst  versuchen aus dem SQLFrom eventuell die Wichtigste Tabelle zu holen
        Dim sp As New clSQLSplit(QueryString)
        Dim tableNameMatch = System.Text.RegularExpressions.Regex.Match(sp.SQLFrom, "\b([a-zA-Z0-9]{3,}_[a-zA-Z0-9]{2,}_[a-zA-Z0-9]{3,}\b)")
        If tableNameMatch.Success Then
            Dim tableId = TableMap.TableIDbyFullName(tableNameMatch.Groups(1).Value)
            If Not String.IsNullOrEmpty(tableId) Then
                Return tableId
            End If
        End If


        ' Depends on the running main form having an active explorer tab.
        Dim ridCurrentObject As clRowIdentifier = GetRunningMainForm.DataExplorer.ActiveTab.SelectedItem
        Dim prevBestTable As String = If(ridCurrentObject IsNot Nothing, ridCurrentObject.TableID, GetRunningMainForm.DataExplorer.ActiveTab.TabDef.RealLevels(0)(0).Table)
        Dim strSQLtableID As String = If(String.IsNullOrEmpty(WhereClause) OrElse WhereClause.Length <= 2, prevBestTable, Left(WhereClause, 2))
        Return strSQLtableID
    End Function


#Region "IReportMassActionPrinting"
    ''' <summary>
    ''' The same instance serves both preparation and result creation.
    ''' </summary>
    Friend Function PrepareMassActionRun(oPrintJob As clPrintJob, lstRIds As List(Of clRowIdentifier), oProgress As clProgressCallback) As IReportPrepareMassActionRun Implements IReportPrepareMassActionRun.PrepareMassActionRun
        Return Me
    End Function

    ''' <summary>
    ''' Later instances reuse the result list built by the prepared instance instead of building
    ''' their own.
    ''' </summary>
    Friend Sub IReportPrepareMassActionRun_InitSingleInstance(oMassResults As IReportPrepareMassActionRun) Implements IReportPrepareMassActionRun.InitSingleInstance
        moMassActionResultsList = DirectCast(oMassResults, clA2AReport).moMassActionResultsList
    End Sub

    ''' <summary>
    ''' The table is created under a tmp_ name (Not persistent), while ProcessTempTableImmediately
    ''' receives True. It therefore writes to the temporary path and drops the table afterwards,
    ''' with no limit on results (-1).
    ''' </summary>
    Friend Function CreateAllResults(oPrintJob As clPrintJob, strPrinter As String, lstRIds As List(Of clRowIdentifier), oProgress As clProgressCallback) As clMassActionResultsList Implements IReportMassActionPrinting.CreateAllResults
        Dim persistent As Boolean = True
        ExecuteQuery(lstRIds, Not persistent) 'hier wird in mstrTempTableName der neue name gespeichert

        Dim strPADTableId = If(lstRIds IsNot Nothing AndAlso lstRIds.Count > 0, lstRIds(0).TableID, GetPrimaryQueryTable())

        Return ProcessTempTableImmediately(oPrintJob, strPrinter, oProgress, lstRIds, persistent, strPADTableId, -1)
    End Function

    ''' <summary>
    ''' Returns Nothing when no document was produced for the recipient; otherwise it returns a
    ''' minimal report holding only that document and the job.
    ''' </summary>
    Public Function GetSingleResult(ridRecipient As clRowIdentifier, oPrintJob As clPrintJob, oProgress As clProgressCallback) As IReport Implements IReportMassActionResultContainer.GetSingleResult
        Dim docInfoBlob = moMassActionResultsList.GetSingleResultDocInfo(ridRecipient)

        Return If(docInfoBlob Is Nothing, Nothing, New clA2AReport With {.Result = docInfoBlob.GetAsClBlob, .moJob = oPrintJob})
    End Function

    ''' <summary>
    ''' Muss ausgeführt werden nachdem die Temporäre Tabelle durch Verwendung der Funktion ExecuteQuery erstellt wurde
    ''' </summary>
    Friend Function ProcessTempTableImmediately(oPrintJob As clPrintJob, Printer As String, oProgress As clProgressCallback, lstRIds As List(Of clRowIdentifier), processImmediately As Boolean, strRunTableId As String, nMaxResults As Integer) As clMassActionResultsList
        ' Requires ExecuteQuery to have set mstrTempTableName. processImmediately True uses the
        ' temporary directory as the archive path; False initializes the job's archive manager,
        ' creating one if needed, and uses the folder of its RTF file name. The merge component
        ' reads ##table, and its reply lines are collected into per-object and overall tables.
        ' Each per-object row becomes one result document.
        moJob = oPrintJob
        Dim additionalParameters As New Dictionary(Of String, String)
        PrepareParameters(additionalParameters)

        Dim archivePath As String
        If processImmediately Then
            archivePath = Settings.DBProps.TempPath.FixedPathValue
        Else
            If moJob.Archive Is Nothing Then moJob.Archive = New clArchiveManager(DataBlock, strRunTableId)
            moJob.Archive.Init()
            archivePath = IO.Path.GetDirectoryName(moJob.Archive.GetFileName("rtf", ""))
        End If

        moMassActionResultsList = New clMassActionResultsList With {.ReportMassActionReport = Me}

        Using a2w = clA2AWrapper.CreateInstance(DataBlock, Nothing)
            Dim lstErrors As New List(Of clRowIdentifier)

            Dim tmplt As New clA2ATemplateDeclaration(A2ATemplateDefinitionXml)

            Dim ridSourceObj = oPrintJob.ReportMassActionSource?.SourceID
            Dim arlA2AParams = New List(Of Object)

            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("archive_path", archivePath))
            'Daten direkt drucken
            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("cmd", "SyncMergeCall"))
            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("src_data", "sqltbl:##" & mstrTempTableName))
            ' The processImmediately flag is what the merge component receives as is_meta_report.
            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("is_meta_report", processImmediately))
            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("want_vg_vars", "vorg_bez"))
            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("want_ds_vars", "gesellschaftsnr,kategorie,categ,doc,is_path,ext,doc_bez,_ret_pers_id,_xp_id,_xp_test"))
            Dim calling_module = "Report"
            ' A missing source or any other source type leaves "Report".
            Select Case oPrintJob.ReportMassActionSource?.SourceType
                Case enPrintJobSource.IsReport
                    calling_module = "Report"
                Case enPrintJobSource.IsCampaign
                    calling_module = "Kampagne"
                Case enPrintJobSource.IsProvision
                    calling_module = "Provisionen"
                Case enPrintJobSource.IsWiedervorlage
                    calling_module = "Wiedervorlage"
            End Select
            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("calling_module", calling_module))

            arlA2AParams.Add(clA2AWrapper.GetA2AKeyValuePair("mimevel_templ_param", MakeText(A2ATemplateDeclaration.A2ATemplateParams)))
            arlA2AParams.ToArray()

            Dim a2aResults = a2w.RunMassMerge(tmplt, arlA2AParams, oProgress, lstRIds)
            Dim dtOverallVariables As New DataTable
            Dim dtPerObjectVariables As New DataTable
            If a2aResults IsNot Nothing Then
                For Each resLine As Object() In a2aResults
                    Dim erg As String = resLine(0).ToString
                    ' Each reply line is a tag followed by its payload. ds_desc/ds_data describe
                    ' and fill the per-object table, vg_desc/vg_data the overall table, and
                    ' arch_dir replaces the archive path used for file names below.
                    Select Case erg
                        Case "cnt"
                            Dim nCount As Integer = CInt(resLine(1))
                        Case "ds_desc"
                            ' all descriptors for the result table
                            For Each ds_desc In CType(resLine(1), Object()).ToList.ConvertAll(Function(x) clA2AWrapper.GetKeyValuePairFromA2A(Of String)(x)).ToArray

                                Dim strColName As String = ds_desc.Key
                                ' A repeated column name gets the current column count as suffix:
                                ' a second "doc" arriving when three columns exist becomes
                                ' "doc_3".
                                If dtPerObjectVariables.Columns.Contains(ds_desc.Key) Then
                                    strColName = ds_desc.Key & "_" & dtPerObjectVariables.Columns.Count
                                End If
                                dtPerObjectVariables.Columns.Add(strColName, clA2AWrapper.GetColTypeFromA2AType(ds_desc.Value))
                            Next
                        Case "ds_data"
                            For Each zeile As Object() In clA2AWrapper.ConvertA2AObjectToArray(resLine(1))
                                dtPerObjectVariables.Rows.Add(zeile)
                            Next
                        Case "vg_desc"
                            For Each vg_desc In CType(resLine(1), Object()).ToList.ConvertAll(Function(x) clA2AWrapper.GetKeyValuePairFromA2A(Of String)(x)).ToArray

                                dtOverallVariables.Columns.Add(vg_desc.Key, clA2AWrapper.GetColTypeFromA2AType(vg_desc.Value))
                            Next
                        Case "vg_data"
                            dtOverallVariables.Rows.Add(clA2AWrapper.ConvertA2AObjectToArray(resLine(1)))
                        Case "arch_dir"
                            archivePath = MakeText(resLine(1))
                        Case Else
                            Diagnostics.Trace.WriteLine(erg)
                    End Select
                Next

                Dim oMapRetIdToRowId As New Dictionary(Of Long, clRowIdentifier)
                Dim pt = DataBlock.TableMap(strRunTableId)
                ' Reads back row number, key and owner; _XP_RETID comes from ROW_NUMBER, which
                ' yields bigint, hence GetInt64.
                Using dr As IDataReader = DataBlock.GetDataEngine().ExecLayer.ExecuteDataReader("SELECT _XP_RETID, " & pt.KeyField.RealFieldName & "," & pt.OwnerField.RealFieldName & " FROM ##" & mstrTempTableName, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
                    While dr.Read()
                        oMapRetIdToRowId.Add(dr.GetInt64(0), New clRowIdentifier(MakeText(dr.GetString(1)), MakeText(dr.GetString(2)), pt))
                    End While
                End Using
                TraceInfo("clA2AReport: after RunMassMerge: archivePath=" & archivePath)
                TraceInfo("clA2AReport: after RunMassMerge: oMapRetIdToRowId.Count=" & oMapRetIdToRowId.Count)

                ' Each row needs the columns retid, doc_ext and doc_base. An extension ".PDF"
                ' becomes "pdf", and the file name is archivePath followed directly by doc_base
                ' with no separator added. A retid missing from the table is traced and asserted,
                ' and the document is still added without a recipient.
                For Each drResult As DataRow In dtPerObjectVariables.Rows
                    Dim retid = MakeInt(drResult!retid)
                    Dim pdfPath = MakeText(drResult!doc_ext)
                    Dim docPath = MakeText(drResult!doc_base)
                    mdTracer.Trace("a2a result retid=" & retid & " docPath=" & docPath & " ext=" & pdfPath, "", "")

                    Dim docinfo As New clMassActionResultDocInfo
                    pdfPath = pdfPath.TrimStart("."c)
                    docinfo.moResultDocType = pdfPath.ToLower()
                    docinfo.moFileName = archivePath & docPath
                    docinfo.moInputTableRowIndex = retid
                    If lstRIds IsNot Nothing Then
                        Dim ridx As clRowIdentifier = Nothing
                        If oMapRetIdToRowId.TryGetValue(retid, ridx) Then
                            'We must ensure that the clRowIdentifier is the same instance to make it possible to achieve documents via the skipForPrinting
                            docinfo.moRecipient = TryCast(lstRIds.Find(Function(x) x.CompareTo(ridx) = 0), clPossibleObjectsList.clRecipient)
                        Else
                            mdTracer.Trace("a2a _xp_id Not found In table For retid= " & retid.ToString, "", "")
                            Diagnostics.Trace.Assert(False, "a2a _xp_id Not found In table For retid=" & retid.ToString)
                        End If
                    End If
                    moMassActionResultsList.Add(docinfo)

                    ' RunReport passes 1 here, so only the first document is kept; -1 means no
                    ' limit.
                    If nMaxResults > -1 AndAlso moMassActionResultsList.Count >= nMaxResults Then Exit For
                Next
            End If

            ' The table is dropped only in immediate mode and when the A2AKeepTempTables debug
            ' flag is not set; otherwise it stays for later processing.
            If processImmediately AndAlso Not MakeBool(mdTools.GetDebugFlag("A2AKeepTempTables")) Then DropTempTable()
        End Using

        Return moMassActionResultsList
    End Function

#End Region

    ''' <summary>
    ''' True only when the parent report is a clMetaReport; CreateTempTableQuery then skips the
    ''' object-based filter.
    ''' </summary>
    Public ReadOnly Property IsPartOfMetaReportRun As Boolean
        Get
            Return ParentMetafileReport IsNot Nothing AndAlso TypeOf ParentMetafileReport Is clMetaReport
        End Get
    End Property

    'returns true if the report is not empty
    Public Overrides Function RunReport() As Boolean
        ' Order matters: parameters and archive are prepared, ExecuteQuery builds a tmp_ table
        ' without selected objects, and the first produced document replaces Result. The return
        ' value comes from the row count, with an unknown count treated as empty.
        Dim primaryQueryTable As String = GetPrimaryQueryTable()
        Dim additionalParameters As New Dictionary(Of String, String)
        PrepareParameters(additionalParameters)

        If moJob.Archive IsNot Nothing Then moJob.Archive.Init()

        ExecuteQuery(Nothing, False)

        Dim executeResult As List(Of clMassActionResultDocInfo) = ProcessTempTableImmediately(moJob, moJob.Output, Nothing, Nothing, True, primaryQueryTable, 1)
        If executeResult IsNot Nothing AndAlso executeResult.Count > 0 Then
            Result = executeResult(0).GetAsClBlob()
        End If

        Return Not mbDataEmpty.GetValueOrDefault(True)
    End Function

    ''' <summary>
    ''' Evaluated once by the property initializer from the shared format list.
    ''' </summary>
    Public Overrides ReadOnly Property AvailableExportFormats As enExportFormat() = GetSupportedExportFormats()

    ''' <summary>
    ''' PDF gets extension pdf and every other format rtf. An empty name yields a temporary file
    ''' name; otherwise only the extension is replaced, so "rep.doc" exported as PDF becomes
    ''' "rep.pdf".
    ''' </summary>
    Public Overrides Function MakeExportFilename(lType As enExportFormat, strFN As String) As String
        Dim fn As New clFileName
        Dim strExt As String = If(lType = enExportFormat.PDF, "pdf", "rtf")
        If strFN = "" Then
            fn = mdTemporaryFiles.GetTemporaryFileName(strExt, False, "", "")
        Else
            fn.SplitUp(strFN)
            fn.Extension = strExt
        End If
        Return fn.BuildUp()
    End Function

    ''' <summary>
    ''' DOC writes the result bytes and then reads the page count from the Open XML extended file
    ''' properties of the same stream. Any failure, including an unsupported format, is shown
    ''' through ShowError and not rethrown, so FileSize stays unchanged.
    ''' </summary>
    Public Overrides Sub Export(lmode As enExportFormat, stm As Stream, eExportIntention As enExportIntention)
        Try
            Select Case lmode
                Case enExportFormat.PDF
                    ExportPdf(stm)
                Case enExportFormat.DOC
                    If Result.BinaryData Is Nothing Then Throw New MimevelException("clA2AReport.Export(enExportFormat.DOC): Result.BinaryData ist NULL")
                    stm.Write(Result.BinaryData, 0, Result.BinaryData.Length)
                    Dim doc As WordprocessingDocument
                    doc = WordprocessingDocument.Open(stm, False)
                    PageCount = MakeInt(doc.ExtendedFilePropertiesPart.Properties.Pages.Text)
                Case Else
                    Throw New MimevelException("clA2AReport: Der Export von A2A Berichten ist ausschließlich als RTF möglich!")
            End Select
            FileSize = stm.Length
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only a result labelled "pdf", writes its bytes to the stream and reads the page
    ''' count from it with iTextSharp's PdfReader.
    ''' </summary>
    Private Sub ExportPdf(stm As Stream)
        If Result.MimeType <> "pdf" Then
            Throw New NotImplementedException("only Pdf works, TODO jdoe")
        End If

        If Result.BinaryData Is Nothing Then Throw New MimevelException("clA2AReport.ExportPdf (Result.MimeType=pdf): Result.BinaryData ist NULL")

        stm.Write(Result.BinaryData, 0, Result.BinaryData.Length)
        Dim pr As New PdfReader(stm, True)
        If pr IsNot Nothing Then
            PageCount = pr.NumberOfPages
        End If
    End Sub

    ''' <summary>
    ''' Requires all three: the report's print flags allow the DMS barcode, the job asks for one,
    ''' and a barcode key exists.
    ''' </summary>
    Private ReadOnly Property EffectivePrintBarcode As Boolean
        Get
            Return Not IsBitSet(moJob.ReportData.PrintFlags, enPrintFlags.DontPrintDMSBarcode) AndAlso moJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moJob.DMSBarCodeKey)
        End Get
    End Property

    ''' <summary>
    ''' Copies the PDF to a temporary file and rewrites the original with a QR code stamped on page
    ''' 1. Millimetres become points by ×72/25.4: a 20 mm code is 56.7 pt, and with a 10 mm right
    ''' margin x is −28.3 − 56.7 = −85.0. The negative x and y place the code by its right and
    ''' bottom margins.
    ''' </summary>
    Private Sub AddBarcodeToPdf(strFN As String)
        If EffectivePrintBarcode Then
            Dim stmPdf As New IO.MemoryStream
            Using tmpFile As New mdTools.clTemporaryFile(Result.MimeType, True)
                IO.File.Copy(strFN, tmpFile.Path, True)
                Dim qrCode As Bitmap = clActiveReport.GetQRCode(moJob.DMSBarCodeKey)
                Using stmIn As New FileStream(tmpFile.Path, FileMode.Open)
                    Using stmOut As New FileStream(strFN, FileMode.Create)

                        Dim mmLocBar = (72 * Settings.DBProps.DMSBarCodeSizeMM.Value) / 25.4F
                        Dim rect As New RectangleF(-72 * Settings.DBProps.DMSBarCodeMarginMMRight.Value / 25.4F - mmLocBar, -72 * Settings.DBProps.DMSBarCodeMarginMMBottom.Value / 25.4F, mmLocBar, mmLocBar)

                        Dim oLocations = {New QRBarcodeLocation(1, rect)}
                        PdfFormFiller.AddQRBarcode(stmIn, stmOut, qrCode, oLocations)
                    End Using
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reading this before any query has run executes the query, which creates a temporary table as
    ''' a side effect.
    ''' </summary>
    Public Overrides ReadOnly Property DataEmpty As Boolean
        Get
            If Not Me.mbDataEmpty.HasValue Then ExecuteQuery(Nothing, False) 'in case this item is without UI, the excute query has to be forced
            Return Me.mbDataEmpty.Value
        End Get
    End Property

    ''' <summary>
    ''' Defaults to a new cache; the constructor replaces it only when a cache is passed in.
    ''' </summary>
    Friend Property ParameterCache As ReportParameterCache = New ReportParameterCache() Implements IParentReportInfo.ParameterCache
    Friend ReadOnly Property ReportLevel As Integer Implements IParentReportInfo.ReportLevel


    Public Overrides Function GetImage() As Bitmap
        'disabled, because no PDFs will be created in this code path
        Return CreateImage(1, 210, 297)
    End Function

    Private Function CreateImage(page As Integer, width As Integer, height As Integer) As Bitmap
        Return Nothing
    End Function

    Private Sub CreateThumb()
    End Sub

    ''' <summary>
    ''' Drops an editor table first, then closes the editor, which drops any remaining table when a
    ''' wrapper exists. Disposing the wrapper also clears moA2AWrapper through its Disposing
    ''' handler. Result is cleared and released last.
    ''' </summary>
    Public Overrides Sub DisposeObjects()
        If mbDropTempTableOnDispose Then DropTempTable()
        ClosingEditor()
        If moA2AWrapper IsNot Nothing Then moA2AWrapper.Dispose()
        moA2AWrapper = Nothing
        ParameterCache = Nothing
        If Result IsNot Nothing Then Result.Clear()
        Result = Nothing
    End Sub

    Public Overrides Function ExportAsEMail() As AlternateView
        Return Nothing
    End Function

    Public Shared Function GetSupportedExportFormats() As enExportFormat()
        ' es gibt keine Print-Formate
        Return {enExportFormat.DOC, enExportFormat.PDF}
    End Function

    Public Sub InvalidateThumbnail()
        mbThumbExists = False 'neuen Thumb erzwingen
    End Sub

    Public Function GetFields() As List(Of String)

        Try
            Dim strFields As New List(Of String)

            Return strFields
        Catch ex As Exception
            ShowError(ex, Nothing, True)
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Parses the stored XML on every read, so changes made to the returned object are not kept
    ''' unless written back to A2ATemplateDefinitionXml.
    ''' </summary>
    Public ReadOnly Property A2ATemplateDeclaration As clA2ATemplateDeclaration

        Get
            Return New clA2ATemplateDeclaration(A2ATemplateDefinitionXml)
        End Get
    End Property

    ''' <summary>
    ''' The Using disposes the cached wrapper after selection; its Disposing handler clears
    ''' moA2AWrapper so the next call creates a new one.
    ''' </summary>
    Public Function SelectTemplate() As clA2ATemplateDeclaration
        Using a2w = GetA2AWrapperInstance()
            Return a2w.SelectTemplate("")
        End Using
    End Function

    ''' <summary>
    ''' Raised with the template's XML whenever the editor wrapper reports a modified template.
    ''' </summary>
    Public Event TemplateModified(Sender As Object, templateXml As String)


    ''' <summary>
    ''' Parses the template, aligns the data block with the main form's selected item, and builds a
    ''' tmp_ table for the editor to preview. That table is marked for dropping on dispose. The
    ''' editor receives no table name when the query returned no rows. Errors are shown as a message
    ''' and not rethrown.
    ''' </summary>
    Public Sub EditReport(oButton As Control, oWordEditPanel As Panel, ByRef templateXml As String)
        Dim a2aTemplate As New clA2ATemplateDeclaration
        a2aTemplate.LoadXml(templateXml)
        Try

            If frmMain.GetInstance IsNot Nothing AndAlso frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem IsNot Nothing Then
                DataBlock.SetUniqueID(frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem)
            End If
            ExecuteQuery(Nothing, False) 'Query temporäre Table vorbereiten, noch keine Results erzeugen
            mbDropTempTableOnDispose = True 'Es besteht kein Grund die Temporäre Tabelle beim xplog_temp zu speichern
            If moEditReportA2AWrapper Is Nothing Then
                moEditReportA2AWrapper = GetA2AWrapperInstance()
                AddHandler moEditReportA2AWrapper.TemplateModified,
                    Sub(sender, template) RaiseEvent TemplateModified(Me, template.ToXml())
            End If
            ' DataEmpty already has a value from the ExecuteQuery above, so reading it here runs
            ' no second query.
            moEditReportA2AWrapper.EditReport(oButton, Nothing, a2aTemplate, If(DataEmpty, Nothing, mstrTempTableName))
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a cached wrapper; otherwise it closes the editor panel and drops the
    ''' temporary table.
    ''' </summary>
    Public Sub ClosingEditor()
        If moA2AWrapper IsNot Nothing Then
            moA2AWrapper.CloseWordEditorPanel()
            DropTempTable()
        End If
    End Sub

    ''' <summary>
    ''' Tables named with the persistent xp_a2a_data prefix are never dropped. Clearing the name
    ''' afterwards makes a second call a no-op.
    ''' </summary>
    Private Sub DropTempTable()
        If Not mstrTempTableName Is Nothing AndAlso Not mstrTempTableName.StartsWith("xp_a2a_data") Then
            DataBlock.GetDataEngine.ExecLayer.Execute("DROP TABLE ##" & mstrTempTableName, False, -1, True)
            mstrTempTableName = Nothing
        End If
    End Sub

End Class
