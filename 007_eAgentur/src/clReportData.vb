' Represents a report definition stored as a row of table "90". Its FieldID-tagged properties map
' that row's fields, and it builds the concrete report object that matches the definition's type.
' DataEmpty builds the report query with mdReport.BuildReportQuery and the instance's
' ParameterCache, runs it once and caches whether it returned data. LoadReport may first replace
' that ParameterCache and then passes it to whichever report class it creates. The select-report
' type is resolved recursively: the chosen definition is stored on the print job and loads its own
' report.
Imports System.Runtime.CompilerServices

Public Class clReportData
    Inherits clRowObjectsBase

    Public Const CMS_FILE_MARKER As String = "[CMS_File]_"
    Public Const CMS_CONTEXT_MARKER As String = "[CMS_CONTEXT:"

    ''' <summary>
    ''' Every field ID used on the properties below begins with this table ID "90".
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "90"
        End Get
    End Property

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oReportID As clRowIdentifier)
        MyBase.New(DataBlock, oReportID)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal rdReportData As clRowData)
        MyBase.New(DataBlock, rdReportData)
    End Sub

    ''' <summary>
    ''' The string ID is wrapped in a row identifier for the xtbl.RE table under that table's
    ''' default owner.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strReportID As String)
        MyBase.New(DataBlock, New clRowIdentifier(strReportID, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table))
    End Sub

    Friend Shared Function CreateEmpty() As clReportData
        Return New clReportData()
    End Function

    <FieldID("90001", "")>
    Public Property Name As String

    <FieldID("90003", "")>
    Public Property SQL As String
    <FieldID("90004", "")>
    Public Property Parameter As String

    ''' <summary>
    ''' The values are distinct powers of two, so they combine bitwise. For example, NeverArchive Or
    ''' ArchiveAttachmentFiles gives 12.
    ''' </summary>
    <Flags()>
    Public Enum enReportArchiveFlags
        MakeEventPublic = 1
        MakeEventNonPublic = 2
        NeverArchive = 4
        ArchiveAttachmentFiles = 8
        ArchiveAttachmentReports = 16
    End Enum

    <FieldID("90801", 0)>
    Public Property ReportType As mdReport.enReportType

    <FieldID("90656", 0)>
    Public Property BelegTyp As Integer

#Region "Archivbarer EMail-Versand"
    <FieldID("90802", False)>
    Public Property SMSSend As Boolean
    <FieldID("90820", "")>
    Public Property ArchivEMailFrom As String

    <FieldID("90803", "")>
    Public Property SMSText As String
    <FieldID("90804", False)>
    Public Property EmailSend As Boolean
    <FieldID("90805", "")>
    Public Property EmailSubject As String
    <FieldID("90806", "")>
    Public Property EmailBody As String

    <FieldID("90807", "")>
    Public Property ArchivePrettyFileName As String

    <FieldID("90808", "")>
    Public Property ArchiveSubject As String
    <FieldID("90825", "")>
    Public Property ArchivEMailToFieldId As String

    <FieldID("90826", "")>
    Public Property ArchivEMailCoverId As String
#End Region

    <FieldID("90809", "")>
    Public Property Description As String
    <FieldID("90005", 0)>
    Public Property Category As mdReport.enReportCategory
    ''' <summary>
    ''' Unlike the other field attributes here, this one passes no second argument.
    ''' </summary>
    <FieldID("90814")>
    Public Property CategoryOwners As String

    ''' <summary>
    ''' This property has no FieldID, so it is not one of the row's fields. Each instance starts
    ''' with a fresh cache, which DataEmpty and every report created by LoadReport receive, and
    ''' LoadReport can replace it.
    ''' </summary>
    Public Property ParameterCache As mdReport.ReportParameterCache = New mdReport.ReportParameterCache

    <FieldID("90812", 0)>
    Public Property EServiceExportFormat As mdReport.enExportFormat
    <FieldID("90813", "")>
    Public Property AttachmentReportIDs As String

    <FieldID("90815", 0)>
    Public Property PrintFlags As mdReport.enPrintFlags
    <FieldID("90816", "")>
    Public Property SpecificPrinter As String
    <FieldID("90819", "")>
    Public Property StationaryID As String
    <FieldID("90821", "")>
    Public Property Script As String
    <FieldID("90822", "")>
    Public Property SubCategory As String
    <FieldID("90823", "")>
    Public Property EditablePDFFields As String
    <FieldID("90824", 0)>
    Public Property ArchiveFlags As enReportArchiveFlags
    <FieldID("90827", 0)>
    Public Property Adressverwendung As Integer
    <FieldID("90829", "")>
    Public Property ArchiveTableId As String
    <FieldID("90830", "")>
    Public Property ArchivEMailCcFieldId As String
    <FieldID("90831", "")>
    Public Property ArchivEMailBccFieldId As String
    <FieldID("90832", "")>
    Public Property LetterReason As String
    <FieldID("90833", "")>
    Public Property EBriefBeilagen As String
    <FieldID("90835", "")>
    Public Property ArchivEMailReplyTo As String
    <FieldID("90837", "")>
    Public Property EvaluationTable As String
    <FieldID("90006", "")>
    Public Property Header As String
    <FieldID("90007", "")>
    Public Property Footer As String
    <FieldID("90811", "")>
    Public Property ImageType As String
    <FieldID("90834", "")>
    Public Property EBriefAdditionalConfig As String


    ''' <summary>
    ''' Alle zusätzlichen Objekte, die mit [RowObject:...] angegeben sind
    ''' </summary>
    Public Property ReferencedObjects As List(Of clRowData.clFieldData)

    ''' <summary>
    ''' Caches the result of DataEmpty. UseDefault means not evaluated yet, True means the query
    ''' returned nothing and False means it returned data. Once set, later calls skip the query even
    ''' if they pass a different nAdressVerwendung.
    ''' </summary>
    Private mnIsEmpty As TriState = TriState.UseDefault
    Public Function DataEmpty(Optional nAdressVerwendung As Integer? = Nothing) As Boolean
        If mnIsEmpty = TriState.UseDefault Then
            ' strSQL starts as the raw SQL, so the log entry in the Catch block still shows a
            ' statement if BuildReportQuery itself throws.
            Dim strSQL = SQL
            Try

                strSQL = mdReport.BuildReportQuery(DataBlock, SQL, Parameter, ParameterCache, "", 0, False,
                    1, ReferencedObjects, True,
                                                     nAdressVerwendung)

                ' A user cancel returns True without storing it, so the next call builds the query
                ' again.
                If mdReport.IsUserCanceled(ParameterCache) Then Return True

                ' Only a Nothing result from GetListFromQuery counts as empty. The query timeout
                ' comes from the report query setting in the database properties.
                mnIsEmpty = mdToolsPrivate.IIf(IsNothing(DataBlock.GetDataEngine().GetListFromQuery(strSQL, False, False, Nothing, True, mdGlobals.Settings.DBProps.ReportQueryTimeOut.Value)), TriState.True, TriState.False)
            Catch ex As Exception
                ' After an exception mnIsEmpty stays UseDefault, so this call returns False and
                ' the next call retries. The error is logged every time but shown only when the
                ' user did not cancel.
                mdLogger.LogException($"Error in SQL statement of Report {Identifier.Key}. SQL:{vbCrLf}{strSQL}{vbCrLf}", ex)
                If Not mdReport.IsUserCanceled(ParameterCache) Then mdTools.ShowError(ex, mdGlobals._TF("Fehler beim ausführen der Abfrage: " & vbCrLf & "{0}", strSQL), True)
            End Try
        End If
        Return mnIsEmpty = TriState.True
    End Function
    ''' <summary>
    ''' Marks the report as empty without running any query, and DataEmpty then returns True
    ''' straight from the cache.
    ''' </summary>
    Friend Sub SetDataEmpty()
        mnIsEmpty = TriState.True
    End Sub
    ''' <summary>
    ''' Both short overloads forward Nothing for the omitted parent report and parameter cache.
    ''' </summary>
    Public Function LoadReport(ByVal oJob As clPrintJob) As mdReport.IReport
        Return LoadReport(oJob, Nothing, Nothing)
    End Function

    Public Function LoadReport(ByVal oJob As clPrintJob, ByVal oParentReport As mdReport.IParentReportInfo) As mdReport.IReport
        Return LoadReport(oJob, oParentReport, Nothing)
    End Function

    Public Function LoadReport(ByVal oJob As clPrintJob, ByVal oParentReport As mdReport.IParentReportInfo,
                               ByVal oParameterCache As mdReport.ReportParameterCache) As mdReport.IReport

        ' A Nothing argument keeps the current cache. A given cache replaces it for this and all
        ' later loads of this definition.
        If oParameterCache IsNot Nothing Then
            Me.ParameterCache = oParameterCache
        End If

        Try
            ' A report type not listed below falls through to the final Return Nothing.
            Select Case (Me.ReportType)
                Case mdReport.enReportType.enRT_ActiveReports, mdReport.enReportType.enRT_ActivePageReports
                    Return New clActiveReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                Case mdReport.enReportType.enRT_Word
                    ' Word definitions use one of two report classes, chosen by CanUseWW2007 at
                    ' load time.
                    If ucWinWord2007.CanUseWW2007() Then
                        Return New clWinWord2007Report(DataBlock, Row, oJob, oParentReport, False, Nothing, ParameterCache)
                    Else
                        Return New clWordReport(DataBlock, Row, oJob, oParentReport, False, Nothing, ParameterCache)
                    End If
                Case mdReport.enReportType.enRT_Query
                    Return New clDataReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                Case mdReport.enReportType.enRT_PDFMerge
                    Return New clPDFReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                Case mdReport.enReportType.enRT_HTMLMerge
                    Return New clHTMLReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                Case mdReport.enReportType.enRT_MetaReport
                    Return New clMetaReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                Case mdReport.enReportType.enRT_SimpleRtfOrDocx
                    Return New clSimpleRtfOrDocXReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                Case mdReport.enReportType.enRT_A2A
                    ' Unlike the other report types, the A2A constructor takes no parent report.
                    Return New clA2AReport(DataBlock, Row, oJob, False, ParameterCache)
                Case mdReport.enReportType.enRT_SelectReport
                    ' The selector picks a concrete report definition by the job's language. If it
                    ' finds one, that definition becomes oJob.ReportData and loads itself with the
                    ' original oParameterCache argument. When that argument is Nothing, the chosen
                    ' definition keeps its own cache. If no definition is found, the selector
                    ' object is returned as the report.
                    Dim oSelectReport As New clSelectReportReport(DataBlock, Row, oJob, oParentReport, False, ParameterCache)
                    Dim oReportData = oSelectReport.SelectReportData(oJob.Language).ReportData
                    If oReportData IsNot Nothing Then
                        oJob.ReportData = oReportData
                        Return oReportData.LoadReport(oJob, oParentReport, oParameterCache)
                    End If
                    Return oSelectReport
            End Select
        Catch myException As Exception
            ' Any exception while creating the report is shown to the user, and the method then
            ' returns Nothing.
            Call mdTools.ShowError(myException)
        End Try
        Return Nothing
    End Function

End Class
