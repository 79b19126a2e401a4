' Binds a section-based report to a compiled VB.NET script and drives that script from report and
' section events. InitEventHandling builds the script source: the report's own script, plus
' generated per-section subs that evaluate the "=" expressions on labels and text boxes. It then
' compiles the source through the script manager and attaches the section events. Each event then
' runs a script function with a matching name, if one exists. Section formatting also fills
' placeholders in rich text boxes and loads subreports, which can redirect the data block's row
' identifiers until ReportEnd restores them. InitEventHandling must run before the report starts,
' and DisposeObjects releases the script instance and any replaced subreports.
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Text
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.SectionReportModel
Imports mimevel.common.Exceptions

Public Class clReportEventHandler
    Inherits clManagedClass

    Private moJob As clPrintJob
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses in the event region bind to this report; setting
    ''' it to Nothing in DisposeObjects detaches them, and RunScript does nothing while it is
    ''' Nothing.
    ''' </summary>
    Private WithEvents moReport As clActiveReport
    ''' <summary>
    ''' Compiled script instance; RunScript looks up event function names on it by string.
    ''' </summary>
    Private WithEvents moSC As mdBaseScripts.BaseReport
    Private moVBA As clVBA
    ''' <summary>
    ''' Full generated script source, kept so compile and runtime errors can be shown against the
    ''' exact code that ran.
    ''' </summary>
    Private mstrCode As String
    Private mstrReportName As String
    ''' <summary>
    ''' Prefix of the generated per-section subs, which keeps them apart from user-written
    ''' "&lt;Section&gt;_Format" handlers so that SectionEvent_Format can run both.
    ''' </summary>
    Private Const cstrAutoCodePrefix As String = "Autocode_"

    ''' <summary>
    ''' Maps a table ID to its row identifier as it was before the first subreport redirected it.
    ''' Later redirects of the same table keep that first snapshot, so ReportEnd restores the value
    ''' from before the report ran.
    ''' </summary>
    Dim moChangedIDs As New Dictionary(Of String, clRowIdentifier)

    Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    ''' <summary>
    ''' Overwritten at the start of every section Format event, before any script runs.
    ''' </summary>
    Public FormatingSection As Section 'zur direkten Behandlung des aktuell formatierenden Bereichs
    ''' <summary>
    ''' Raised as the last step of ReportEnd so the owner can release this handler.
    ''' </summary>
    Public Event DisposeMe()

    ''' <summary>
    ''' Setzt das EventHandling ein
    ''' </summary>
    Public Sub InitEventHandling(ByVal oReport As clActiveReport, ByVal oJob As clPrintJob)

        ' Passing True clears the expression texts on the controls and empties oReport.Script. A
        ' second call on the same report would therefore rebuild only an empty skeleton, so this
        ' must happen once per report instance.
        mstrCode = GetReportCode(oReport, True) 'Laden
        moReport = oReport
        moJob = oJob
        mstrReportName = oReport.Name

        ' Exposed to the script as "VB"; the generated autocode calls vb.IIF and vb.Format on it.
        moVBA = New clVBA(DataBlock, "clReportEventHandler:InitEventHandling")

        ' Section handlers are attached only for ActiveReports-type reports; report-level events
        ' come through the WithEvents field regardless.
        Select Case oReport.ReportType
            Case mdReport.enReportType.enRT_ActiveReports
                For Each oSection As Section In oReport.SectionReport.Sections    'Eventhandler wieder einklinken
                    AddHandler oSection.Format, AddressOf SectionEvent_Format
                    AddHandler oSection.AfterPrint, AddressOf SectionEvent_AfterPrint
                    AddHandler oSection.BeforePrint, AddressOf SectionEvent_BeforePrint
                Next
        End Select

        Try
            ' Compile errors arrive as clScriptException and are shown together with the source;
            ' any other failure is shown generically. Both are rethrown so the caller does not run
            ' the report without its script.
            moSC = mdGlobals.ScriptManager.GetScriptInstance(DataBlock, mstrCode, $"clReportEventHandler:InitEventHandling. Report = {mstrReportName}", Nothing)
            ' These global names are what the script code refers to; the generated autocode uses
            ' "rpt" and "vb", which match because VB.NET identifiers ignore case.
            moSC.AddObject("VB", moVBA)
            moSC.AddObject("RPT", oReport)
            moSC.AddObject("JOB", oJob)
        Catch ex As Exception
            If TypeOf ex Is mdScriptEngine.clScriptException Then
                mdScripting.ShowScriptError(DataBlock, mstrCode, DirectCast(ex, mdScriptEngine.clScriptException), mstrReportName)

            Else
                mdTools.ShowError(ex, Nothing, True)
            End If
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Produces a minimal VB.NET script: options, imports, and a class named after the report with
    ''' the suffix "_ReportScript" that inherits BaseReport. GetReportCode relies on the
    ''' ".BaseReport" text in it to place the generated module directly after the Inherits line.
    ''' </summary>
    Public Shared Function GetEmptyReportCode(ByVal strReportName As String) As String
        Return String.Concat($"'VB.NET{vbCrLf}Option Explicit{vbCrLf}Option Strict Off{vbCrLf}{vbCrLf}Imports eAgentur{vbCrLf}Imports System{vbCrLf}Imports System.Text{vbCrLf}Imports System.Collections{vbCrLf}Imports Microsoft.VisualBasic{vbCrLf}{vbCrLf}Public Class {mdTools.BeautifyName(strReportName, True)}_ReportScript{vbCrLf}{vbTab}Inherits eAgentur.mdBaseScripts.BaseReport{vbCrLf}", vbCrLf & "End Class")
    End Function

    ''' <summary>
    ''' Reads and then empties the report script and locates ".BaseReport" case-insensitively,
    ''' inserting the generated autocode module right after it. If the marker is missing, the whole
    ''' script is replaced by GetEmptyReportCode. Fixed text rewrites then map older names onto the
    ''' current ones.
    ''' </summary>
    Public Shared Function GetReportCode(ByVal oReport As clActiveReport, ByVal bClearFields As Boolean) As String
        Dim strCode As String = ""
        Dim nLanguage As mdScriptEngine.enLanguage = mdScriptEngine.enLanguage.VBNet
        ' The module must be generated from the control texts before anything else reads them,
        ' because with bClearFields set this call blanks those texts.
        Dim strModule As String = CreateInlineCodeModule(oReport, nLanguage, bClearFields)
        strCode = $"{oReport.Script}{vbCrLf}{vbCrLf}"
        oReport.Script = "" 'Script leeren, so kann ein nachträgliches Auslesen nicht zum Überschreiben der inlineCodeModule führen

        If nLanguage = mdScriptEngine.enLanguage.VBNet Then
            Dim nPos As Integer = strCode.IndexOfCI(".BaseReport")
            ' Without the marker, the report's own script text is discarded and only the skeleton
            ' plus the generated module remain.
            If nPos = -1 Then
                strCode = GetEmptyReportCode(oReport.Name)
                nPos = strCode.IndexOfCI(".BaseReport")
            End If
            If mdTools.IsNotEmpty(strModule) Then
                ' Insertion only happens at a positive position; otherwise the exception stops
                ' script setup.
                If nPos > 0 Then
                    strCode = strCode.Insert(nPos + Len(".BaseReport"), $"{vbCrLf}{strModule}{vbCrLf}")
                Else
                    Throw New MimevelException($"{NameOf(clReportEventHandler)}:{NameOf(InitEventHandling)}    Das Script der Berichtselemente konnte nicht in das Reportscript integriert werden. "".BaseReport"" wurde nicht gefunden.")
                End If
            End If
        End If

        ' Turns field access of the form rpt.Fields("Name") into GetField("Name"), ignoring case.
        strCode = mdToolsPrivate.Replace(strCode, "rpt.fields", "GetField", StringComparison.OrdinalIgnoreCase)
        ' Older ActiveReports namespace prefixes are rewritten to the GrapeCity.ActiveReports
        ' names this code references.
        strCode = mdToolsPrivate.Replace(strCode, "DataDynamics.ActiveReports", "GrapeCity.ActiveReports", StringComparison.OrdinalIgnoreCase)
        strCode = mdToolsPrivate.Replace(strCode, "ActiveReports.ActiveReport", "ActiveReports.SectionReportModel", StringComparison.OrdinalIgnoreCase)
        ' A script reference to the chart assembly file is redirected to the file name of the
        ' chart assembly actually loaded in this process.
        Dim strAssembly As String = IO.Path.GetFileName(GetType(GrapeCity.ActiveReports.Chart.ChartArea).Assembly.Location)
        strCode = mdToolsPrivate.Replace(strCode, "ActiveReports.Chart.dll", strAssembly, StringComparison.OrdinalIgnoreCase)

        Return strCode
    End Function

    ''' <summary>
    ''' For every section, collects the labels and text boxes whose text starts with "=" or ends
    ''' with "end function". Each one becomes a statement that evaluates the text into strTmp and
    ''' assigns the result to the control's Text through rpt.GetControl, and all of a section's
    ''' statements go into a Sub named Autocode_&lt;Section&gt;_Format. Example: a text box "Total"
    ''' in section "Detail" with "=[Price]*2" yields "strTmp = rpt.GetField("Price")*2" followed by
    ''' an assignment of vb.IIF(IsNull(strTmp), "", strTmp).
    ''' </summary>
    Private Shared Function CreateInlineCodeModule(ByVal oReport As clActiveReport, ByVal lang As mdScriptEngine.enLanguage, ByVal bClearFields As Boolean) As String
        Dim strRet As String = ""

        Select Case oReport.ReportType
            Case mdReport.enReportType.enRT_ActiveReports
                For Each oSection As Section In oReport.SectionReport.Sections
                    Dim strName As String = mdTools.BeautifyName(oSection.Name, True)
                    ' The local is typed As String only for VB.NET; other languages get an untyped
                    ' Dim.
                    Dim strCode As String = $"{vbTab}Dim strTmp{mdToolsPrivate.IIf(lang = mdScriptEngine.enLanguage.VBNet, " As String", "")}{vbCrLf}"
                    Dim strSectionCode As String = ""
                    For Each Ctrl As Object In oSection.Controls
                        If TypeOf Ctrl Is Label Then
                            Dim oItem As Label = CType(Ctrl, Label)
                            Dim strText As String = MakeText(oItem.Text)
                            ' The same two conditions decide in FixExpression whether the text is
                            ' wrapped as an invoked function.
                            If strText.StartsWith("="c) OrElse strText.ToLower.EndsWith("end function") Then
                                strSectionCode &= $"{vbTab}' Bericht:{oReport.Name} Section:{strName} Label:{oItem.Name}{vbCrLf}"
                                strSectionCode &= $"{vbTab}strTmp = {FixExpression(strText, "rpt.GetField", Nothing)}{vbCrLf}"
                                strSectionCode &= $"{vbTab}CType(rpt.GetControl(""{strName}"", ""{oItem.Name}""),GrapeCity.ActiveReports.SectionReportModel.Label).Text = "

                                strSectionCode &= $"vb.IIF(IsNull(strTmp), """", strTmp){vbCrLf}{vbCrLf}"

                                ' Blanking DataField and Text stops the control from binding or
                                ' printing the raw formula itself; the generated sub fills it at
                                ' Format time instead.
                                If bClearFields Then
                                    oItem.DataField = ""
                                    oItem.Text = ""
                                End If
                            End If

                        ElseIf TypeOf Ctrl Is TextBox Then
                            Dim oItem As TextBox = CType(Ctrl, TextBox)
                            Dim strText As String = MakeText(oItem.Text)
                            If strText.StartsWith("="c) OrElse strText.ToLower.EndsWith("end function") Then
                                strSectionCode &= $"{vbTab}' Bericht:{oReport.Name} Section:{strName} Label:{oItem.Name}{vbCrLf}"
                                strSectionCode &= $"{vbTab}strTmp = {FixExpression(strText, "rpt.GetField", Nothing)}{vbCrLf}"
                                strSectionCode &= $"{vbTab}CType(rpt.GetControl(""{strName}"", ""{oItem.Name}""),GrapeCity.ActiveReports.SectionReportModel.TextBox).Text = "
                                ' With an OutputFormat set, the format string is copied into a
                                ' vb.Format call; a null result then skips the IsNull fallback
                                ' used in the other branch.
                                If oItem.OutputFormat <> "" Then
                                    strSectionCode &= $"vb.Format(strTmp, ""{oItem.OutputFormat}""){vbCrLf}{vbCrLf}"
                                Else
                                    strSectionCode &= $"vb.IIF(IsNull(strTmp), """", strTmp){vbCrLf}{vbCrLf}"
                                End If

                                If bClearFields Then
                                    'Prevent automatic data binding
                                    oItem.OutputFormat = ""
                                    oItem.DataField = ""
                                    oItem.Text = ""
                                End If
                            End If
                        End If
                    Next

                    ' Sections without expression controls produce no sub, so RunScript finds no
                    ' autocode function for them and skips them.
                    If Not String.IsNullOrEmpty(strSectionCode) Then
                        ' strCode already holds the strTmp declaration, which becomes the first
                        ' line of the sub.
                        strCode = $"Sub {cstrAutoCodePrefix}{strName}_Format(){vbCrLf}{strCode}{vbCrLf}{strSectionCode}End Sub{vbCrLf}"
                        strRet &= $"{strCode}{vbCrLf}"
                    End If
                Next
                If String.IsNullOrEmpty(strRet) Then
                    Return String.Empty

                Else
                    If lang = mdScriptEngine.enLanguage.VBNet Then
                        ' Every line of the collected subs is indented by one tab and wrapped in a
                        ' region for VB.NET, or between comment markers for other languages.
                        Return $"{vbCrLf}#Region ""Autocode Section""{vbCrLf}{vbTab}{mdToolsPrivate.Replace(strRet, vbCrLf, $"{vbCrLf}{vbTab}", StringComparison.Ordinal)}{vbCrLf}#End Region{vbCrLf}"
                    Else
                        Return $"{vbCrLf}'----- AutoCode Section START{vbCrLf}{vbTab}{mdToolsPrivate.Replace(strRet, vbCrLf, $"{vbCrLf}{vbTab}", StringComparison.Ordinal)}{vbCrLf}'----- AutoCode Section END{vbCrLf}"
                    End If
                End If

            Case Else
                Return Nothing
        End Select


    End Function


    ''' <summary>
    ''' Walks the text one character at a time in three modes: 0 for code, 1 inside a string
    ''' literal, and 2 inside square brackets. Bracketed names outside literals become calls to
    ''' strFetchFunctionName, and they are collected in arrFields when a list is passed. Example:
    ''' "=[A] &amp; ""[B]""" with "FetchData" gives FetchData("A") &amp; "[B]", because the brackets
    ''' inside the quotes stay literal text.
    ''' </summary>
    Public Shared Function FixExpression(ByVal strIn As String, ByVal strFetchFunctionName As String, Optional ByVal arrFields As List(Of String) = Nothing) As String
        Dim strFormula As String, strTmp As String, strOut As String
        Dim nPos As Integer, nMode As Integer, nLastPos As Integer, nLen As Integer

        ' The "=" is removed before the "end function" test, so a leading "=" never reaches the
        ' output.
        If strIn.StartsWith("="c) Then strIn = strIn.Substring(1) ' AR ganz kleinen Sonderfall ausschließen.
        Dim bIsFunction As Boolean = strIn.ToLower.EndsWith("end function")

        ' CRLF is replaced before LF, because otherwise each CRLF would become two CR breaks;
        ' afterwards every break is a single CR.
        strFormula = mdToolsPrivate.Replace(strIn, vbCrLf, vbCr, StringComparison.Ordinal)
        strFormula = mdToolsPrivate.Replace(strFormula, vbLf, vbCr, StringComparison.Ordinal)
        strOut = ""
        ' nLastPos is the 1-based start of text not yet copied to strOut; Mid is 1-based as well.
        nLastPos = 1
        nMode = 0
        nLen = Len(strFormula)
        For nPos = 1 To nLen
            strTmp = mdToolsPrivate.Mid(strFormula, nPos, 1)
            Select Case nMode
                Case 0 'Default
                    If strTmp = """" Then
                        nMode = 1

                    ElseIf strTmp = "[" Then
                        nMode = 2
                        ' Text before the bracket is flushed, and the bracket itself is skipped by
                        ' moving nLastPos past it.
                        strOut &= mdToolsPrivate.Mid(strFormula, nLastPos, nPos - nLastPos)
                        nLastPos = nPos + 1

                    ElseIf strTmp = vbCr Then
                        ' Outside literals a break becomes a space, so the expression stays on one
                        ' line, except for function text, where it stays a real line break.
                        strOut &= mdToolsPrivate.Mid(strFormula, nLastPos, nPos - nLastPos) & If(bIsFunction, vbCrLf, $" ")
                        nLastPos = nPos + 1

                    End If

                Case 1 'String
                    If strTmp = """" Then
                        nMode = 0

                    ElseIf strTmp = vbCr Then
                        strOut &= mdToolsPrivate.Mid(strFormula, nLastPos, nPos - nLastPos) & If(bIsFunction, vbCrLf, $" ")
                        ' Inside a literal, the string is closed, vbCrLf is concatenated and the
                        ' string is reopened. Example for non-function text: "a<CR>b" in quotes
                        ' becomes "a " & vbCrLf & "b".
                        strOut &= """ & vbCrLf & """
                        nLastPos = nPos + 1

                    End If

                ' Bracket mode only waits for "]", handled below; quotes and breaks inside
                ' brackets are copied as part of the field name.
                Case 2

            End Select

            ' The first "]" ends the name, so brackets do not nest. Example: for "[Price]",
            ' nLastPos points at "P" and the name is "Price".
            If nMode = 2 AndAlso strTmp = "]" Then
                nMode = 0
                strTmp = mdToolsPrivate.Mid(strFormula, nLastPos, nPos - nLastPos)
                arrFields?.Add(strTmp)
                strTmp = $"{strFetchFunctionName}(""{strTmp}"")"
                strOut &= strTmp
                nLastPos = nPos + 1
            End If
        Next

        ' Copies the remaining tail; if a "[" was never closed, the text after it is appended
        ' without the bracket.
        strOut &= mdToolsPrivate.Mid(strFormula, nLastPos, nLen + 1 - nLastPos)
        ' Multi-line function text becomes an expression that is invoked in place.
        If bIsFunction Then strOut = $"({strOut}).Invoke()"

        Return strOut

    End Function

    ''' <summary>
    ''' Section reports detached from SubReport controls when a new subreport is attached;
    ''' DisposeObjects disposes them.
    ''' </summary>
    Private mlstDisposableSubReports As New List(Of clActiveReport)

    ''' <summary>
    ''' Runs on every Format of a section, handling each SubReport control in it. Without a Tag, an
    ''' already set report only gets its text boxes unbound from fields the parent lacks. A Tag such
    ''' as "VT_BeNr,50" redirects the target table's current row to keys read from the parent
    ''' record. The report named by ReportName is then loaded and attached, or the control is
    ''' cleared when there is nothing to show.
    ''' </summary>
    Private Sub LoadSubReports(ByVal oSection As Section)
        Dim ctrl As Object
        For Each ctrl In oSection.Controls
            If TypeOf ctrl Is SubReport Then
                Dim oSub As SubReport = DirectCast(ctrl, SubReport)
                Dim strTag As String = MakeText(oSub.Tag)

                If oSub.Report IsNot Nothing AndAlso String.IsNullOrEmpty(strTag) Then
                    'Dataselektion postfiltern!!!
                    For Each oSubSection As Section In oSub.Report.Sections
                        For Each oField As TextBox In EnumerateTextBoxes(oSubSection)
                            ' Only text boxes whose DataField is missing from the parent report's
                            ' field collection are unbound.
                            If Not String.IsNullOrEmpty(oField.DataField) AndAlso Not moReport.SectionReport.Fields.Contains(oField.DataField) Then
                                oField.DataField = Nothing
                            End If
                        Next
                    Next
                    ' A designed subreport without a Tag is used as it is, and nothing is loaded
                    ' by name.
                    Continue For
                End If

                If Not String.IsNullOrEmpty(strTag) Then
                    Dim arrMatchData As String() = strTag.Split(","c)
                    If arrMatchData.Length >= 2 Then
                        ' The first two characters of the first tag part select the source table
                        ' by its shortcut, for example "VT" from "VT_BeNr".
                        Dim sourceEntry As mdFieldmap.TableMap.Entry = DataBlock.TableMap(DataBlock.TableMap.TableIDbyShortCut(arrMatchData(0).Left(2)))
                        Dim strKey1 As String = mdTypes.MakeText(moReport.GetField(arrMatchData(0)))
                        Dim strKey2 As String
                        Dim targetEntry As mdFieldmap.TableMap.Entry
                        ' The two-part form takes the second key from the source table's owner
                        ' field; the three-part form names that field explicitly. More than three
                        ' parts throw.
                        If arrMatchData.Length = 2 Then
                            strKey2 = mdTypes.MakeText(moReport.GetField(sourceEntry.OwnerField.RealFieldName))
                            targetEntry = DataBlock.TableMap(arrMatchData(1).Left(2))
                        ElseIf arrMatchData.Length = 3 Then
                            strKey2 = mdTypes.MakeText(moReport.GetField(arrMatchData(1)))
                            targetEntry = DataBlock.TableMap(arrMatchData(2).Left(2))
                        Else
                            Throw New MimevelException($"Subreport with Tag {strTag}: invalid number of arguments")
                        End If
                        ' Only the first snapshot per table is stored, so repeated Format calls
                        ' cannot overwrite the original value.
                        If Not moChangedIDs.ContainsKey(targetEntry.TableID) Then
                            moChangedIDs.Add(targetEntry.TableID, DataBlock.GetRowIdentifier(targetEntry).Clone)
                        End If
                        ' Points the data block's current row for the target table at the two keys
                        ' read from the parent record; ReportEnd restores the saved identifier.
                        DataBlock.SetUniqueID(New clRowIdentifier(strKey1, strKey2, targetEntry))
                    Else
                        ' A malformed tag is only traced, and loading by ReportName still
                        ' continues below.
                        mdTracer.Trace($"LoadSubReports: Bei SubReport ""{oSub.Name}"" hat der Tag das falsche Format (korrekt=""VT_BeNr,50""): {strTag}", "", "")
                    End If
                End If

                ' ReportName may be a report name or ID. As a fallback it is treated as a key in
                ' the BE table and is accepted only if that row exists; if neither resolves, the
                ' control is left unchanged.
                Dim oRepInfo As clRowIdentifier = mdReport.GetReportIdentifierFromNameOrID(DataBlock, oSub.ReportName)
                If oRepInfo Is Nothing Then
                    oRepInfo = New clRowIdentifier(oSub.ReportName, eAgentur.xtbl.BE.Table)
                    If Not DataBlock.DataEngine.CheckIDExists(oRepInfo) Then
                        oRepInfo = Nothing
                    End If
                End If

                If oRepInfo Is Nothing Then
                    Continue For
                End If

                ' The subreport shares the parent's parameter cache.
                Dim oData As New clReportData(DataBlock, oRepInfo) With {
                    .ParameterCache = moReport.ParameterCache
                }
                Dim oSubReport As mdReport.IReport = oData.LoadReport(moJob, moReport)
                If TypeOf oSubReport Is clActiveReport Then
                    Dim oar As clActiveReport = DirectCast(oSubReport, clActiveReport)
                    ' A subreport without data is disposed and removed from the control, so
                    ' nothing prints for it.
                    If oar.DataEmpty Then
                        oar.DisposeObjects()
                        oSub.Report = Nothing
                        Continue For
                    End If
                    oar.PrepareRun()

                    Try
                        ' The previously attached report is wrapped and kept for DisposeObjects;
                        ' any failure here is ignored, so attaching still proceeds.
                        If oSub.Report IsNot Nothing Then
                            Dim oTmp As New clActiveReport(DataBlock) With {
                                .SectionReport = oSub.Report
                            }
                            oSub.Report = Nothing
                            mlstDisposableSubReports.Add(oTmp)
                        End If
                    Catch ex As Exception

                    End Try

                    oSub.Report = oar.SectionReport

                ElseIf TypeOf oData.LoadReport(moJob, moReport) Is clWordReport Then
                    Dim strRTF As String = clWordReport.GetSubReportRtf(DataBlock, oRepInfo.Key, TryCast(oSubReport, mdReport.IParentReportInfo))
                    If String.IsNullOrEmpty(strRTF) Then
                        oSub.Report = Nothing

                    Else
                        Try
                            oSub.Report = New SectionReport
                            Dim box As New RichTextBox() With {
                                .RTF = strRTF
                            }
                            oSub.Report.Sections.Add(GrapeCity.ActiveReports.Document.Section.SectionType.Detail, "Detail")
                            oSub.Report.Sections(0).Controls.Add(box)

                        Catch ex As Exception
                        End Try
                    End If
                End If

                Continue For
            End If
        Next
    End Sub

#Region " EVENT HANDLING "

    ''' <summary>
    ''' Report-level events run fixed script functions named ActiveReport_&lt;Event&gt;; RunScript
    ''' skips any the script does not define.
    ''' </summary>
    Private Sub moReport_DataInitialize(ByVal sender As Object, ByVal e As System.EventArgs) Handles moReport.DataInitialize
        RunScript("ActiveReport_DataInitialize")
    End Sub

    Private Sub moReport_PageEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles moReport.PageEnd
        RunScript("ActiveReport_PageEnd")
    End Sub

    Private Sub moReport_PageStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles moReport.PageStart
        RunScript("ActiveReport_PageStart")
    End Sub

    ''' <summary>
    ''' The script runs while the redirected row identifiers still apply; only afterwards are the
    ''' saved ones restored and the owner told to dispose.
    ''' </summary>
    Private Sub moReport_ReportEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles moReport.ReportEnd
        RunScript("ActiveReport_ReportEnd")
        If moChangedIDs.Count > 0 Then
            For Each oID As clRowIdentifier In moChangedIDs.Values
                DataBlock.SetUniqueID(oID)
            Next
        End If
        RaiseEvent DisposeMe()
    End Sub

    Private Sub moReport_ReportStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles moReport.ReportStart
        RunScript("ActiveReport_ReportStart")
    End Sub

    ''' <summary>
    ''' Section events run a script function named from the beautified section name plus the event
    ''' suffix.
    ''' </summary>
    Private Sub SectionEvent_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs)
        RunScript(mdTools.BeautifyName(CType(sender, Section).Name, True) & "_AfterPrint")
    End Sub
    Private Sub SectionEvent_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs)
        RunScript(mdTools.BeautifyName(CType(sender, Section).Name, True) & "_BeforePrint")
    End Sub

    ''' <summary>
    ''' Order per Format: remember the section, patch text boxes, fill rich text, run the user's
    ''' Format handler, then the generated autocode sub, then load subreports. Because the autocode
    ''' runs after the user handler, its assignments are the ones left on expression controls, and
    ''' subreports read the keys of the record being formatted.
    ''' </summary>
    Private Sub SectionEvent_Format(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim oSection As Section = CType(sender, Section)
        FormatingSection = oSection 'Für direkten Zugriff merken

        If moReport IsNot Nothing Then
            'ActiveReports leert TextFields, deren DataField nicht in der Datenquelle enthalten ist
            'Somit wird das Datafield bei Formeln, die fehlschlagen, in der Anzeige als Text dargestellt
            'In diesem Fall wird der Text auf DataField gesetzt.
            For Each oField As TextBox In EnumerateTextBoxes(oSection)
                If String.IsNullOrEmpty(oField.Text) AndAlso Not String.IsNullOrEmpty(oField.DataField) AndAlso Not moReport.SectionReport.Fields.Contains(oField.DataField) Then
                    oField.Text = oField.DataField
                End If
            Next
        End If

        FillRichtextFields(oSection) 'Automatische Rtf-Felder füllen

        RunScript(mdTools.BeautifyName(oSection.Name, True) & "_Format") 'Originalevent

        RunScript(cstrAutoCodePrefix & mdTools.BeautifyName(oSection.Name, True) & "_Format") 'Codeevent Bereichsproperty
        LoadSubReports(oSection)
    End Sub

    ''' <summary>
    ''' Returns a new list of the TextBox controls placed directly in the section, skipping all
    ''' other control types; both the Format patch and the subreport filter use it.
    ''' </summary>
    Public Function EnumerateTextBoxes(ByVal section As Section) As IEnumerable(Of TextBox)
        Dim retVal As New List(Of TextBox)
        For Each oCtrl As ARControl In section.Controls
            Dim textbox As TextBox = TryCast(oCtrl, TextBox)
            If textbox IsNot Nothing Then
                retVal.Add(textbox)
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' For each RichTextBox, user parameters are resolved first, and then bracketed placeholders
    ''' are replaced. "[=expr]" is evaluated as code, and "[Field]" is replaced by the field value.
    ''' Every replacement is escaped for RTF. An exception is shown once, and the remaining boxes in
    ''' the section are left unprocessed.
    ''' </summary>
    Private Sub FillRichtextFields(ByVal oSection As Section)
        Try

            For Each oField As Object In oSection.Controls
                If TypeOf oField Is RichTextBox Then
                    Dim strRTF As String = mdReport.ParseUserParameters(DataBlock, moVBA, DirectCast(oField, RichTextBox).RTF, True, Nothing)

                    ' Matches an outer bracket pair whose content mixes single characters with one
                    ' level of inner bracket groups, so "[=[A]+[B]]" is matched as a whole rather
                    ' than ending at the first "]".
                    strRTF = Regex.Replace(strRTF, "\[(\[[^\]]*\]|[^\]])+\]",
                        Function(oMatch As Match) As String
                            Dim strTmp As String
                            If oMatch.Value.StartsWith("[=") Then
                                ' Strips the leading "[=" and the trailing "]". Example:
                                ' "[=[Qty]*2]" has length 10, and Substring(2, 7) gives "[Qty]*2".
                                strTmp = oMatch.Value.Substring(2, oMatch.Value.Length - 3)
                                ' Names of 4 to 50 of the listed characters become FetchData calls
                                ' here; any other bracketed names are still converted by
                                ' FixExpression in EvalFunction.
                                strTmp = Regex.Replace(strTmp, "\[([0-9A-Za-zäöüÄÖÜß_-]{4,50})\]", "FetchData(""$1"")")

                                strTmp = EvalFunction(strTmp)
                            Else
                                strTmp = MakeText(moReport.GetField(oMatch.Value.Substring(1, oMatch.Value.Length - 2))).Replace(vbCrLf, "\par" & vbCrLf)
                            End If
                            ' Both evaluated results and plain field values pass through the RTF
                            ' escaping before they are put back into the document.
                            strTmp = ConvertToRtfText(strTmp)

                            Return strTmp
                        End Function)
                    DirectCast(oField, RichTextBox).RTF = strRTF
                End If
            Next

        Catch ex As Exception
            mdTools.ShowError(ex, mdGlobals._T("Fehler beim Verarbeiten der eAgentur Felder einer RichTextBox", Nothing), True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts bracketed names to FetchData calls and evaluates the code with a fetch delegate
    ''' that returns RTF-escaped field text. A script error is logged and its message returned as
    ''' the result, so it appears in the document instead of aborting; other exceptions reach the
    ''' handler in FillRichtextFields.
    ''' </summary>
    Private Function EvalFunction(ByVal strCode As String) As String

        strCode = FixExpression(strCode, "FetchData", Nothing)

        'Feldliste wird nicht aufgenommen, da nur eine Übersetzung.

        'Daten holen
        Try
            Return MakeText(mdReport.EvaluateReportCode(New clVBA(DataBlock, "EvalFunction"), strCode, Function(strField As String) ConvertToRtfText(MakeText(moReport.GetField(strField))), moJob))

        Catch ex As mdScriptEngine.clScriptException
            Try
                mdLogger.LogException("clReportEventHandler.EvalFunction", ex)
                Return ex.Message
            Catch ex1 As Exception
                Return $"***fatal error in errorhandling*** {ex1.Message}"
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Counts script runtime errors across all events of this handler; only the first one opens the
    ''' editor, and later ones are only counted.
    ''' </summary>
    Dim mnErrorCount As Integer = 0
    ''' <summary>
    ''' Vorbereiten des Handlings und starten des Codes
    ''' </summary>
    ''' <remarks>Dieser Code protokolliert keine Fehler, da vorher geklärt sein muss, dass der Code existiert.</remarks>
    Private Sub RunScript(ByVal strFunction As String)
        If moReport IsNot Nothing Then
            Try
                ' The existence check lets events without a matching function pass silently.
                If moSC.FunctionExists(strFunction) Then moSC.Run(strFunction)

            Catch Ex As mdScriptEngine.clScriptException
                mnErrorCount += 1
                If mnErrorCount <= 1 Then
                    'Nur einmal melden
                    Dim oEditor As New frmEditor(DataBlock)
                    ' The editor opens at the line of the first reported error; an exception
                    ' without error entries shows nothing.
                    If Ex.Errors.Length > 0 Then
                        oEditor.EditSimple(mstrCode, "VB.NET", $"ActiveReport Event Handler Script Fehler in {mstrReportName}", Ex.Errors(0).Line, $"Fehler {Ex.Errors(0).Err} in VBScript:{vbCrLf}{Ex.Errors(0).Message}")
                    End If
                End If

            Catch ex As Exception
                ' Other exceptions are shown every time, unlike script errors.
                mdTools.ShowError(ex, Nothing, True)
            End Try
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Replaced subreports are disposed first, and failures there are logged and ignored so the
    ''' rest of the cleanup still runs. Dropping moReport detaches the WithEvents handlers and makes
    ''' RunScript a no-op, and moChangedIDs ends as Nothing, so the handler cannot be reused after
    ''' this call.
    ''' </summary>
    Public Sub DisposeObjects()
        Try
            For Each oSub As clActiveReport In mlstDisposableSubReports
                oSub.DisposeObjects()
            Next
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try

        moReport = Nothing
        If moSC IsNot Nothing Then
            moSC.Dispose()
            moSC = Nothing
        End If
        mstrCode = Nothing
        mstrReportName = Nothing
        moChangedIDs.Clear()
        moChangedIDs = Nothing
    End Sub

    ''' <summary>
    ''' Wandelt Unicode-Text in rtf-kompatible Zeichen um.
    ''' </summary>
    Friend Shared Function ConvertToRtfText(ByVal strVal As String) As String
        ' ASCII encoding turns every non-ASCII character into "?", so a mismatch with the original
        ' character marks a non-ASCII one.
        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(strVal)

        Dim sabuilder As StringBuilder = Nothing
        For idx As Integer = 0 To Bytes.Length - 1
            Dim chrIn As Char = strVal(idx)
            Select Case chrIn
                Case "{"c, "}"c
                Case Else
                    If chrIn.ToString <> "\" Then
                        If Chr(Bytes(idx)) = chrIn Then
                            GoTo add
                        End If
                    End If
            End Select

            If sabuilder Is Nothing Then
                sabuilder = New StringBuilder
                ' The builder is created only at the first character that needs changing, copying
                ' the unchanged prefix before it; if no character needs changing, the original
                ' string is returned.
                sabuilder.Append(strVal, 0, idx)
            End If

            If Chr(Bytes(idx)) <> chrIn Then
                ' substitute a symbol for extended unicode
                Dim chrOut As Char = "?"c
                ' Canonical decomposition splits a letter from its combining marks, and the last
                ' character that is not a mark becomes the fallback, for example "u" for "ü";
                ' otherwise the fallback stays "?".
                Dim substring As String = chrIn.ToString.Normalize(NormalizationForm.FormD)
                For Each c As Char In substring
                    Dim category As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(c)
                    If category <> UnicodeCategory.NonSpacingMark Then
                        chrOut = c.ToString.Normalize(NormalizationForm.FormC).Chars(0)
                    End If
                Next

                sabuilder.AppendFormat("\u{0}{1}", AscW(chrIn), chrOut)
            Else
                sabuilder.Append($"\{chrIn}")
            End If

            Continue For
' Target for unchanged characters, which are appended only once the builder exists.
add:
            sabuilder?.Append(chrIn)
        Next

        If sabuilder IsNot Nothing Then
            Return sabuilder.ToString.ToString
        End If

        Return strVal
    End Function

End Class
