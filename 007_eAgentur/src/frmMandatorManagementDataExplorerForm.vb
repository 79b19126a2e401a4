' Mandator-management and risk explorer form: it assigns tree icons to grid rows by table and
' field values, and provides menu handlers that open custom-form dialogs, run reports, fetch
' exchange rates, copy risk assessments, mass-update addresses and capture the structure tree as a
' picture. Most handlers first compare the name of the active data pane's inner tab with an
' expected value and show a hint or error if it does not match. They then cast that tab's child
' form and call ExecuteAction with a named action. The inherited DataBlock holds the globally
' active rows whose fields the handlers read. dicThresholds caches limit rankings between
' row-styling calls.
Imports System.Security.Principal
Imports eAgentur.xtbl
Imports eAgentur.fdo.Evaluation

Public Class frmMandatorManagementDataExplorerForm
    Inherits frmStyledDataExplorerForm

    Public MetaReportsGroup As String = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Passes every argument to the base form unchanged, then sets font-based autoscaling against a
    ''' 6 x 13 baseline; the parameterless constructor above leaves scaling as inherited.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, Optional strConfigurationName As String = "", Optional bWithWiedervorlage As Boolean = False, Optional bInitialFill As Boolean = True)
        MyBase.New(DataBlock, strConfigurationName, bWithWiedervorlage, bInitialFill)

        MyBase.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        MyBase.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    End Sub

    ''' <summary>
    ''' The row styler is assigned before the base loader runs, so it is already in place when the
    ''' base class fills the explorer.
    ''' </summary>
    Protected Overrides Sub LoadDataExplorer(ctrDataExplorer As ucDataExplorer)
        LoadAifDataExplorerIcons(DataBlock, ctrDataExplorer)
        MyBase.LoadDataExplorer(ctrDataExplorer)
    End Sub

    Private Sub LoadAifDataExplorerIcons(DataBlock As clDataBlock, oDataExplorer As ucDataExplorer)
        ' The lambda captures the DataBlock argument for the S3 limit lookup. Each TableID test is
        ' independent, and rows of any other table keep whatever ImageKey they already had.
        ' Nothing rows are skipped.
        oDataExplorer.RowStyler = Sub(oRow As DataGridViewRow)
                                      If Not oRow Is Nothing Then
                                          ' CType throws InvalidCastException if the grid hands
                                          ' over a row that is not a clTreeNode.
                                          Dim oTreeNode = CType(oRow, ucFlyGrid.clTreeNode)
                                          If oTreeNode.Row.TableID = "R7" Then
                                              ' R7 rows take their icon from the nullable integer
                                              ' in R7503, mapped by GetIconName.
                                              oTreeNode.ImageKey = GetIconName(oTreeNode.Row.FieldData("R7503").ValueIntegerNullable)
                                          End If
                                          If oTreeNode.Row.TableID = "S0" Then
                                              oTreeNode.ImageKey = GetIconNameRM(oTreeNode.Row)
                                          End If
                                          If oTreeNode.Row.TableID = "R0" Then
                                              ' R0 rows only switch between the heavy and light
                                              ' single-risk icons, depending on the boolean R0805.
                                              oTreeNode.ImageKey = If(oTreeNode.Row.FieldData("R0805").ValueBoolean, "risikoeinzelheavy", "risikoeinzellight")
                                          End If
                                          If oTreeNode.Row.TableID = "S1" Then
                                              ' S1 rows reuse the class icons: True gives
                                              ' risikoklasse1 and False gives risikoklasse5.
                                              oTreeNode.ImageKey = If(oTreeNode.Row.FieldData("S1807").ValueBoolean, "risikoklasse1", "risikoklasse5")
                                          End If
                                          If oTreeNode.Row.TableID = "S3" Then
                                              ' S3 icons come from a threshold ranking. The first
                                              ' styling of a given threshold can run a query, and
                                              ' later ones are served from the cache.
                                              oTreeNode.ImageKey = GetIconLimit(DataBlock, oTreeNode.Row)
                                          End If
                                      End If
                                  End Sub
    End Sub

    ''' <summary>
    ''' Nothing gives risikoklassenull, and 1 to 5 map to the icons of the same number. Any other
    ''' value, for example 0 or 7, falls back to the generic "risiko" key.
    ''' </summary>
    Private Function GetIconName(nClass As Integer?) As String
        If Not nClass.HasValue Then Return "risikoklassenull"
        Select Case nClass.Value
            Case 1
                Return "risikoklasse1"
            Case 2
                Return "risikoklasse2"
            Case 3
                Return "risikoklasse3"
            Case 4
                Return "risikoklasse4"
            Case 5
                Return "risikoklasse5"
            Case Else
                Return "risiko"
        End Select
    End Function

    ''' <summary>
    ''' The checks run in order, and the first match wins. If S0804 lies after today, the result is
    ''' 4. If S0804 lies before today and S0805 is empty or after today, the result is 1. If S0805
    ''' lies before today, the result is 5. Everything else gives 3. Dates equal to today match no
    ''' strict comparison; for example, S0804 = today with S0805 empty ends at risikoklasse3, as do
    ''' two empty fields. Each text-emptiness test comes first, so ValueDate is only compared when
    ''' the field holds text.
    ''' </summary>
    Private Function GetIconNameRM(oRow As clRowData) As String
        If Not String.IsNullOrEmpty(oRow.FieldData("S0804").ValueString) AndAlso oRow.FieldData("S0804").ValueDate > Today Then
            Return "risikoklasse4"
        End If
        If Not String.IsNullOrEmpty(oRow.FieldData("S0804").ValueString) AndAlso oRow.FieldData("S0804").ValueDate < Today AndAlso (String.IsNullOrEmpty(oRow.FieldData("S0805").ValueString) OrElse oRow.FieldData("S0805").ValueDate > Today) Then
            Return "risikoklasse1"
        End If
        If Not String.IsNullOrEmpty(oRow.FieldData("S0805").ValueString) AndAlso oRow.FieldData("S0805").ValueDate < Today Then
            Return "risikoklasse5"
        End If
        Return "risikoklasse3"
    End Function

    ''' <summary>
    ''' Cache of computed rankings for the lifetime of the form, created on first use. A new
    ''' clThreshold is built on every call, so a lookup hits only if clThreshold's Equals and
    ''' GetHashCode treat two instances built from the same row as equal.
    ''' </summary>
    Private dicThresholds As Dictionary(Of clThreshold, clThreshold.enLimitRanking)
    Private Function GetIconLimit(DataBlock As clDataBlock, oRow As clRowData) As String
        If dicThresholds Is Nothing Then dicThresholds = New Dictionary(Of clThreshold, clThreshold.enLimitRanking)

        Dim oThreshold = New clThreshold(DataBlock, oRow)
        If dicThresholds.ContainsKey(oThreshold) Then
            Return GetThresholdIconFromRanking(dicThresholds(oThreshold))
        End If

        ' On a cache miss, the threshold's data row is loaded by filtering S3000 on the threshold
        ' key and taking the first result.
        Dim qrySql = clThreshold.CreateThresholdDataQuery()
        qrySql.Where.AddSimplePart("S3000", oThreshold.Key)
        Dim oRowResult = qrySql.GetFirstRowData(DataBlock)
        ' The as-of date for the status is not the current date itself. It is the LastDate of a
        ' clCalcTerms built from the row's S3807 integer, the current time and -1.
        Dim oTerms = New clCalcTerms(oRowResult.FieldData("S3807").ValueInteger, Date.Now, -1)
        Dim dateAsof = oTerms.LastDate
        ' AddOrSet stores the ranking, so the return below and later calls for the same threshold
        ' read it from the cache.
        dicThresholds.AddOrSet(oThreshold, clThreshold.GetStatus(oRowResult, dateAsof, DataBlock, True))

        Return GetThresholdIconFromRanking(dicThresholds(oThreshold))
    End Function
    ''' <summary>
    ''' Critical maps to risikoklasse3, Ok to risikoklasse1 and Exceeded to risikoklasse5; any other
    ''' ranking gets the generic "risiko" icon.
    ''' </summary>
    Private Function GetThresholdIconFromRanking(oThreshold As clThreshold.enLimitRanking) As String
        Select Case oThreshold
            Case clThreshold.enLimitRanking.enCritical
                Return "risikoklasse3"
            Case clThreshold.enLimitRanking.enOk
                Return "risikoklasse1"
            Case clThreshold.enLimitRanking.enExceeded
                Return "risikoklasse5"
            Case Else
                Return "risiko"
        End Select
    End Function

    ''' <summary>
    ''' Builds the assessment identifier from the given key plus the R7999 value of the currently
    ''' active row, so the matching risk row must already be active in DataBlock.
    ''' </summary>
    Public Sub ShowBewertung(strID As String)
        ShowBewertung(DataBlock.QueryRow(New clRowIdentifier(strID, DataBlock("R7999").ValueString, RU.Table)))
    End Sub

    Public Sub ShowBewertung(oRow As clRowData)
        ' Opens the assessment template as a dialog that allows multiple adds. Nothing is written
        ' unless the user confirms with OK.
        Dim oBewertung = New frmCustomFormDialog(DataBlock, strCFTemplateID:="Risiko_Bewertung",
                                                strTitle:=_T("Bearbeitung/Anzeige einer Bewertung"), allowMultipleAdd:=True)

        DataBlock.Rows(oRow.Table) = oRow 'Herstellen global aktiver Zeile
        ' On OK, the dialog's field values are copied into the row, which is saved before the
        ' surrounding master-detail view is requeried. This makes the new or changed row part of
        ' the reloaded list.
        If oBewertung.ShowAndFill(oRow, True) = DialogResult.OK Then
            oRow.SetFieldData(oBewertung.GetFieldData)
            oRow.Save(DataBlock)

            ' Assumes the active inner tab hosts a frmMasterDetail; with any other child form the
            ' cast throws and is not caught here.
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.Requery()

            ' Selecting the saved row is best effort: a failure only writes a trace message and
            ' the save stands.
            Try
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.SelectRow(oRow.Identifier)
            Catch ex As Exception
                mdTracer.Trace(_T("Neuer Datensatz konnte nicht selektiert werden."))
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Asks for a period and a currency pair through a parameter form, then pulls exchange rates
    ''' for that range.
    ''' </summary>
    Public Sub mnuMandatorManagementToolsCurrencyRateUpdate(sender As Object)
        Dim oParamCache = New clVBA(DataBlock, "", New mdReport.ReportParameterCache)
        Dim oParameterForm = New frmParameter(DataBlock, oParamCache, "Parameter festlegen")

        ' Each @@vb.Param...@@ placeholder becomes one input. The answer is stored in the cache
        ' under "Kind:5:" plus the translated label, for example "ParamInputBox:5:" &
        ' _T("Startdatum"). That is why the lookups below must use exactly the same kind, number
        ' and label. The source currency defaults to EUR, while the target currency has no
        ' default.
        Dim strFormula = "@@vb.ParamInputBox(5, _T(""Startdatum""))@@ @@vb.ParamInputBox(5, _T(""Endedatum""))@@ @@vb.ParamSearchBox(5, _T(""Währung""), ""list,64|distinct,64000"", ""EUR"")@@ @@vb.ParamSearchBox(5, _T(""Zielwährung""), ""list,64|distinct,64000"")@@"
        ' Any dialog result other than Cancel continues with the values entered.
        If oParameterForm.ShowAndProcessSQL(strFormula) <> DialogResult.Cancel Then
            Dim dateStart = mdTypes.MakeDate(oParamCache.ReportParamCache.Item("ParamInputBox:5:" & _T("Startdatum")))
            Dim dateEnd = mdTypes.MakeDate(oParamCache.ReportParamCache.Item("ParamInputBox:5:" & _T("Endedatum")))
            Dim strCurrency = mdTypes.MakeText(oParamCache.ReportParamCache.Item("ParamSearchBox:5:" & _T("Währung")))
            Dim strForeignCurrency = mdTypes.MakeText(oParamCache.ReportParamCache.Item("ParamSearchBox:5:" & _T("Zielwährung")))

            ' Both currencies are required; if either is empty, the method shows an error and
            ' stops before any rate is fetched.
            If mdTools.IsEmpty(strCurrency) OrElse mdTools.IsEmpty(strForeignCurrency) Then
                mdTools.ShowError(_T("Währung oder Fremdwährung ist leer. Die Wechselkurse können nicht abgeholt werden."))
                Return
            End If

            ' The Using block disposes the progress callback as soon as the update returns or
            ' throws. Afterwards, the explorer item is reselected to show the new rates.
            Using oCallback = New clProgressCallback(-1, Me)
                clExchangeRateManager.UpdateRatesDataFeed(DataBlock, oCallback, dateStart, dateEnd, strCurrency, strForeignCurrency, True)
            End Using

            DataExplorer.ReselectItem(True)
        End If
    End Sub

    ''' <summary>
    ''' Runs only on the Reports tab and only with a non-empty active RE row. CreateReport runs
    ''' before LoadReports so that the reloaded list already contains the new report.
    ''' </summary>
    Public Sub mnuMandatorManagementToolsCreateReport(sender As Object)
        If IsValidReportingTab() Then
            If Not DataBlock.Rows.ContainsKey(xtbl.RE.Table) OrElse DataBlock.GetRow(xtbl.RE.Table).IsEmpty Then
                mdTools.ShowHint(_T("Es wurde kein gültiger Bericht ausgewählt."))
                Return
            End If

            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("CreateReport")
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("LoadReports")
        End If
    End Sub

    ''' <summary>
    ''' Each of the following report handlers applies the same tab check and then forwards a single
    ''' named action to the tab's custom form.
    ''' </summary>
    Public Sub mnuMandatorManagementToolsApproveReport(sender As Object)
        If IsValidReportingTab() Then
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("ApproveFile")
        End If
    End Sub

    Public Sub mnuMandatorManagementToolsUploadReport(sender As Object)
        If IsValidReportingTab() Then
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("Upload")
        End If
    End Sub

    Public Sub mnuMandatorManagementToolsInvalidateReport(sender As Object)
        If IsValidReportingTab() Then
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("InvalidateFile")
        End If
    End Sub

    ''' <summary>
    ''' The null-conditional chain yields Nothing when any level is missing. VB compares a Nothing
    ''' string as empty, so a missing tab also fails the test and shows the hint.
    ''' </summary>
    Private Function IsValidReportingTab() As Boolean
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "Reports" Then
            mdTools.ShowHint(_T("Die Aktion kann nur im Reiter ""Reporting"" durchgeführt werden."))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Two tab layouts are accepted: the structure page nested in TabMandatorData, and the
    ''' standalone TabMandatorStructure.
    ''' </summary>
    Public Sub mnuMandatorManagementToolsExportMandatorStructure(sender As Object)
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabMandatorData" Then
            Dim oControls = DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab.Controls.Find("MandatorDynamicData", True)
            ' Refuses only when the MandatorDynamicData control is found, its active control is a
            ' data pane, and that pane is not showing frmMandatorStruktur. If the control is not
            ' found, the capture proceeds.
            If oControls.Length = 1 AndAlso TypeOf oControls(0) Is ucCustomFormTabDefControl Then
                Dim oCFTDC = CType(oControls(0), ucCustomFormTabDefControl)
                If oCFTDC.ActiveControl IsNot Nothing AndAlso TypeOf oCFTDC.ActiveControl Is ucDataPane Then
                    If TypeOf CType(oCFTDC.ActiveControl, ucDataPane).ActiveControl IsNot frmMandatorStruktur Then
                        mdTools.ShowHint(_T("Diese Funktion kann nur im Tab ""Struktur"" genutzt werden."))
                        Return
                    End If
                End If
            End If
        ElseIf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMandatorStructure" Then
            mdTools.ShowHint(_T("Diese Funktion kann nur im Tab ""Struktur"" genutzt werden."))
            Return
        End If

        Try
            ' Of all matching structure forms, the one with the latest SortDate is used. An empty
            ' list makes Last throw, which the Catch below turns into an error message.
            Dim lstFormFrameTab = mdForm.FindForms(Of frmMandatorStruktur)(False, True) 'alle potentiellen Formen, mit ContainerCtrl nicht berücksichtigen
            Dim oForm = lstFormFrameTab.OrderBy(Function(x) x.SortDate).ToList().Last()

            Dim treStructure = oForm.treStructure
            Dim lstBmp As New List(Of Bitmap)
            Dim nScrollTrigger = 0 'breite des vertikalen Scrollbalkens
            ' When the tree can scroll, the scrollbar width is removed from every strip so that
            ' the picture holds only content.
            If treStructure.Scrollable Then
                nScrollTrigger = SystemInformation.VerticalScrollBarWidth
            End If

            ' Menü so lange wie möglich aufnehmen
            Dim bmp As New Bitmap(oForm.Width - nScrollTrigger, treStructure.Top)
            ' The first strip is the part of the form above the tree, with a height equal to the
            ' tree's Top offset.
            oForm.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            lstBmp.Add(bmp)

            ' The tree is captured page by page. Each pass moves kvpCurr forward by up to
            ' VisibleCount - 1 visible nodes, counting the steps in Value. It then scrolls that
            ' node into view, repaints, and copies the strip that starts at kvpLast from the
            ' screen. For example, with VisibleCount 20, nIdx runs 0 to 18, so a pass advances 19
            ' nodes.
            If treStructure.Nodes.Count > 0 Then
                Dim kvpLast = New KeyValuePair(Of TreeNode, Int32)(treStructure.Nodes(0), 0)
                Dim kvpCurr = kvpLast
                Do 'das Baumstrukturdiagramm Node für Node abgreifen
                    For nIdx = 0 To Math.Min(treStructure.VisibleCount - 2, treStructure.GetNodeCount(True))
                        If kvpCurr.Key.NextVisibleNode IsNot Nothing Then kvpCurr = New KeyValuePair(Of TreeNode, Int32)(kvpCurr.Key.NextVisibleNode, kvpCurr.Value + 1)
                    Next

                    ' bruch im struktur baum abfangen
                    If kvpCurr.Key.NextVisibleNode Is Nothing Then
                        ' At the last node, the count is raised by one so that the final row
                        ' itself is included in the strip. For example, when 3 rows remain, two
                        ' steps reach the end and the +1 makes the strip three rows high.
                        kvpCurr = New KeyValuePair(Of TreeNode, Int32)(kvpCurr.Key, kvpCurr.Value + 1)
                    End If

                    ' Fokus setzen
                    kvpCurr.Key.EnsureVisible()

                    ' neu zeichnen
                    treStructure.Refresh()
                    ' Strip height is one node's height times the number of rows covered, for
                    ' example 16 px x 19 = 304 px.
                    Dim bmpPart = New Bitmap(oForm.Width - nScrollTrigger, kvpLast.Key.Bounds.Height * (kvpCurr.Value - kvpLast.Value))
                    Using g = Graphics.FromImage(bmpPart)
                        ' CopyFromScreen reads real screen pixels, so the tree must be visible on
                        ' screen while this runs. The source X is the tree's left edge on screen,
                        ' and Y is the top of kvpLast. The block copied is the tree's full size,
                        ' but only the part within the strip bitmap's height is kept.
                        g.CopyFromScreen(New Point(treStructure.PointToScreen(treStructure.Bounds.Location).X - treStructure.Location.X, treStructure.PointToScreen(kvpLast.Key.Bounds.Location).Y), Point.Empty, treStructure.Bounds.Size)
                    End Using
                    lstBmp.Add(bmpPart)
                    ' The next strip starts at the node where this one ended; the loop stops once
                    ' that node has no visible successor.
                    kvpLast = kvpCurr
                Loop While kvpLast.Key.NextVisibleNode IsNot Nothing
            End If

            ' The result is as wide as the strips and as tall as their summed heights. Each strip
            ' is drawn directly below the previous one, in capture order.
            Dim bmpResult As New Bitmap(oForm.Width - nScrollTrigger, lstBmp.Sum(Function(bmpFrame) bmpFrame.Height)) 'Bild in neues Bitmapobjekt malen
            Dim gResult As Graphics = Graphics.FromImage(bmpResult)
            Dim nHeight = 0
            For Each bmpFrame In lstBmp
                gResult.DrawImage(bmpFrame, New Point(0, nHeight))
                nHeight += bmpFrame.Height
            Next
            gResult.Dispose()

            My.Computer.Clipboard.SetImage(bmpResult) 'in die Zwischenablage kopieren
            ' Scrolls the tree back to its first node after capturing, since the paging loop left
            ' it scrolled to the end.
            If treStructure.Nodes.Count > 0 Then treStructure.Nodes(0).EnsureVisible()
            ShowInfo(_T("Strukturbaum"), _T("Strukturbaum wurde erfolgreich als Bild in die Zwischenablage gespeichert."))
        Catch ex As Exception
            ' Any failure during search or capture is reported with the exception details, and the
            ' clipboard is left unchanged.
            ShowError(ex, _T("Der aktuelle Frame konnte nicht erkannt oder aufgenommen werden."), True)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the structure table report with the current settings of the structure form, or shows a
    ''' hint on any other tab.
    ''' </summary>
    Public Sub mnuMandatorManagementToolsMandatorStructureReport(sender As Object)
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabMandatorStructure" Then
            Dim oFormFrameTab = mdForm.FindForms(Of frmMandatorStruktur)(True, True)(0)
            ' This exception is not caught in this method and propagates to the caller.
            If oFormFrameTab Is Nothing Then Throw New ArgumentException(_T("Es konnte kein gültiger Strukturbaum gefunden werden."))

            Dim dicParams = New Dictionary(Of String, Object)
            Dim AsOfDate = If(oFormFrameTab.ucDate.DateValue.HasValue, oFormFrameTab.ucDate.DateValue.Value, Nothing)
            dicParams.Add("Shareholder_Structure_Date", AsOfDate)
            ' The report level is one above the form's trackLevel value, so a slider at 0 requests
            ' level 1.
            dicParams.Add("Shareholder_Structure_Level", oFormFrameTab.trackLevel.Value + 1)
            dicParams.Add("Shareholder_Structure_Types", oFormFrameTab.mvTypes.SelectedValues)
            dicParams.Add("Shareholder_Structure_Reasons", oFormFrameTab.mvReasons.SelectedValues)
            BerichtAnzeigen("Beteiligungen_Struktur_Tabelle", dicParams)
        Else
            mdTools.ShowHint(_T("Diese Funktion kann nur im Tab ""Struktur"" genutzt werden."))
        End If
    End Sub

    ''' <summary>
    ''' Opens a fixed report without parameters; the handler below works the same way with a
    ''' different report.
    ''' </summary>
    Public Sub mnuMandatorManagementToolsDataCheck(sender As Object)
        BerichtAnzeigen("Beteiligungen_Check_Stammdaten", Nothing)
    End Sub

    Public Sub mnuMandatorManagementToolsShowChanges(sender As Object)
        BerichtAnzeigen("Beteiligungen_Check_Veraenderungen", Nothing)
    End Sub

    Public Sub mnuMandatorManagementToolsWiedervorlageSteuerung(sender As Object)
        ' The dialog gets a fresh DataBlock from the data engine, so its active rows are
        ' independent of the explorer's rows.
        Dim oDataBlock = DataBlock.GetDataEngine().GetNewDataBlock("frmMandatorManagementDataExplorerForm:mnuMandatorManagementToolsExtrasWiedervorlageSteuerung")
        Dim oDialog = New frmWiedervorlageSteuerung(oDataBlock, Nothing, Nothing)
        oDialog.ShowWithPos()
    End Sub

    ''' <summary>
    ''' Requires an active, non-empty MO row, which is wrapped in clMandator so it can be edited.
    ''' </summary>
    Public Sub mnuMandatorManagementMasterDataEditMandator(sender As Object)
        If DataBlock.GetRow(xtbl.MO.Table) Is Nothing OrElse DataBlock.GetRow(xtbl.MO.Table).IsEmpty Then
            ShowInfo(_T("Mandantendaten ändern"), _T("Bitte wählen Sie einen Mandanten aus"))
            Exit Sub
        End If

        Dim oMandator = New clMandator(DataBlock, DataBlock.GetRow(xtbl.MO.Table))
        oMandator.AlterMandator()
    End Sub

    Public Sub mnuMandatorManagementMasterDataProductSync(sender As Object)
        ' The product synchronisation dialog is opened without a start row.
        Dim oForm = New frmCustomFormDialog(DataBlock, "Mandator_MergeProduct", _T("Mandanten-Produkt Synchronisation"), allowMultipleAdd:=True)
        oForm.ShowAndFill()
    End Sub

    ''' <summary>
    ''' Opens the dashboard for the selected explorer item with an empty parameter dictionary and
    ''' this form as the last argument. The assessment list below differs only in its template and
    ''' in passing False as the second argument.
    ''' </summary>
    Public Sub mnuRisikoGesamtDashboard(sender As Object)
        Dim oForm = New frmCustomFormDialog(DataBlock, "Risiko_Dashboard", _T("Risiko - Dashboard"))

        Dim dicParams = New Dictionary(Of String, Object)
        oForm.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, dicParams, Me)
    End Sub

    Public Sub mnuRisikoGesamtBewertungen(sender As Object)
        Dim oForm = New frmCustomFormDialog(DataBlock, "Risiko_BewertungFreigabe", _T("Risiko - Bewertungen"))

        Dim dicParams = New Dictionary(Of String, Object)
        oForm.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, False, dicParams, Me)
    End Sub

    Public Sub mnuRiskStartBewertung(sender As Object)
        StartNewRiskAssessment()
    End Sub

    ''' <summary>
    ''' Requires a selected R7 row without an open assessment in R7507. A new RU row is prepared and
    ''' linked through R86R7 to the risk's R7000 key, and the logged-on user is stored in R8698. If
    ''' R7506 names a previous assessment, its R8807 and R8808 values are carried over.
    ''' ShowBewertung then saves the row only if the dialog is confirmed.
    ''' </summary>
    Public Sub StartNewRiskAssessment()
        If DataExplorer.ActiveTab?.SelectedItem.TableID <> "R7" Then
            ShowError(_T("Für die Bewertungen muss ein Risiko-Datensatz ausgewählt sein."))
            Exit Sub
        End If

        If IsNotEmpty(DataBlock("R7507").ValueString) Then
            ShowError(_T("Für das Risiko existiert bereits eine offene Bewertung"))
            Exit Sub
        End If

        'StartBewertung
        Dim oRow = clRowData.GetRowForAddNew(DataBlock, xtbl.RU.Table)
        oRow.SetFieldData("R86R7", DataBlock("R7000").ValueString)
        oRow.SetFieldData("R8698", User.LogonUserID)

        If IsNotEmpty(DataBlock("R7506").ValueString) Then
            Dim oRowLastAssessment = DataBlock.QueryRow(New clRowIdentifier(DataBlock("R7506").ValueString, DataBlock("R7999").ValueString, RU.Table))
            oRow.SetFieldData("R8807", oRowLastAssessment.FieldData("R8807").ValueInteger)
            oRow.SetFieldData("R8808", oRowLastAssessment.FieldData("R8808").ValueInteger)
        End If

        ShowBewertung(oRow)

    End Sub

    ''' <summary>
    ''' Shows the open assessment whose key is stored in R7507 of the selected risk.
    ''' </summary>
    Public Sub mnuRiskOpenAssessment(sender As Object)
        If DataExplorer.ActiveTab?.SelectedItem.TableID <> "R7" Then
            ShowError(_T("Für die Bewertungen muss ein Risiko-Datensatz ausgewählt sein."))
            Exit Sub
        End If

        If IsEmpty(DataBlock("R7507").ValueString) Then
            ShowInfo(_T("Offene Bewertung anzeigen"), _T("Für das gewählte Risiko ist aktuell keine offene Bewertung vorhanden."))
            Exit Sub
        End If

        'StartBewertung
        ShowBewertung(DataBlock("R7507").ValueString)
    End Sub

    ''' <summary>
    ''' Shows the assessment whose key is stored in R7506, mirroring the handler above.
    ''' </summary>
    Public Sub mnuRiskLastAssessment(sender As Object)
        If DataExplorer.ActiveTab?.SelectedItem.TableID <> "R7" Then
            ShowError(_T("Für die Bewertungen muss ein Risiko-Datensatz ausgewählt sein."))
            Exit Sub
        End If

        If IsEmpty(DataBlock("R7506").ValueString) Then
            ShowInfo(_T("Aktuelle Bewertung anzeigen"), _T("Für das gewählte Risiko ist aktuell keine Bewertung vorhanden."))
            Exit Sub
        End If

        'StartBewertung
        ShowBewertung(DataBlock("R7506").ValueString)
    End Sub

    ''' <summary>
    ''' Copies the newest assessment of the active RI row to other chosen RI rows. Newest means the
    ''' RU row linked through R86R7 with the highest R8903, because the sort is descending and only
    ''' the first row is read.
    ''' </summary>
    Public Sub mnuRiskCopyAssessment(sender As Object)
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabRisikoBewertungen" Then
            mdTools.ShowError(_T("Diese Funktion kann nur im Tab ""Bewertungen"" genutzt werden."))
            Return
        End If

        Dim oRowRI = DataBlock.GetRow(xtbl.RI.Table)

        Dim oSortCondtion = New clSQLQueryNew.clSortList.clSortListEntry()
        oSortCondtion.Field = DataBlock.FieldMap("R8903")
        oSortCondtion.SortAsc = False

        Dim qrySql = New clSQLQueryNew(xtbl.RU.Table)
        qrySql.Where.AddSimplePart("R86R7", oRowRI.Identifier.Key)
        qrySql.Sort.Add(oSortCondtion)
        Dim oRowRU = qrySql.GetFirstRowData(DataBlock)

        If oRowRU Is Nothing Then
            mdTools.ShowError(_T("Es existiert keine zu kopierende Bewertung"))
            Return
        End If

        ' The buttons return 1000 for yes and 2000 for no. The outer test excludes only 2000, but
        ' the copy runs only for 1000, so any other result ends without action.
        Dim nRes = ShowInfo(_T("Letze Bewertung kopieren"), _T("Soll die aktuellste Bewertung kopiert werden ?" & vbCrLf), Nothing, Nothing, {_T("Ja") & "|1000", _T("Nein") & "|2000"})
        If nRes <> 2000 Then

            Dim qrySqlRI = New clSQLQueryNew(xtbl.RI.Table)

            If nRes = 1000 Then
                Dim oTable = xtbl.RI.Table
                Dim dicDominanceRules = New Dictionary(Of String, String)
                ' Target selection is limited to RI rows whose R76R0 equals the active row's
                ' R76R0.
                dicDominanceRules.Add(oTable.TableID, mdTools.DomCond({"R76R0", DataBlock("R76R0").ValueString}))

                ' A single-level picker tab over the RI table lists the five given fields as
                ' columns.
                Dim Tabs(0) As ucDataExplorer.TabLevel
                Dim TabLevel = New ucDataExplorer.TabLevel With {.Table = oTable.TableID}
                TabLevel.Icon = mdGlobals.TableMap(TabLevel.Table).Icon
                TabLevel.Fields = {"R7000", "R76H0", "R7810", "R2800", "R0800"}
                Tabs(0) = TabLevel
                Dim oBewertungen = frmComboBoxBox.AskMultiIdentifiersEx(DataBlock, _T("Bewertungen wählen"), Tabs, New clRowIdentifier, Nothing, oTable.TableID, dicDominanceRules)

                If oBewertungen.Count = 0 Then
                    ShowInfo(_T("Letze Bewertung kopieren"), _T("Es wurde kein Ziel ausgewählt"))
                    Return
                End If

                ' The chosen identifiers are joined with OR, so one query loads every selected
                ' target row.
                Dim oFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                For Each oIdentifier In oBewertungen
                    oFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oIdentifier))
                Next
                qrySqlRI.Where.Parts.Add(oFilter)

                Dim lstAllRI = qrySqlRI.GetRows(DataBlock)

                Using oProgress As New clProgressCallback(lstAllRI.Count * 10)
                    oProgress.ShowDialog()
                    oProgress.Start()

                    oProgress.SubMessage = _T("Bewertungen kopieren")
                    Dim oBulk = New clRowObjectsBulk()
                    For Each oRowNewRI In lstAllRI
                        ' Each target gets its own clone of the source assessment with a new
                        ' auto-counter key. R86R7 is re-pointed to the target's R7000 so the copy
                        ' belongs to that target.
                        Dim CloneRowRU = oRowRU.CloneRowForAddNew(DataBlock)
                        CloneRowRU.Status = clRowData.enRowStatus.enPreparedForAdding

                        CloneRowRU.SetAutoCounterKey(RU.Table, DataBlock)
                        CloneRowRU.SetFieldData("R86R7", oRowNewRI.FieldData("R7000").ValueString)
                        CloneRowRU.SaveBulk(oBulk)

                        oProgress.Increment()
                    Next

                    ' All clones are queued in one bulk object and written with a single save
                    ' after the loop.
                    oBulk.Save(DataBlock)

                End Using

                ShowInfo(_T("Letzte Bewertung kopieren"), _T("Kopieren der letzten Bewertung wurde abgeschlossen."))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the text list dialog for the selected item, with an empty parameter dictionary.
    ''' </summary>
    Public Sub mnuRisikoTexteListe(sender As Object)
        Dim oForm = New frmCustomFormDialog(DataBlock, "Textbausteine_Allgemein_AIF", _T("Risiko - Liste aller Texte"))

        Dim dicParams = New Dictionary(Of String, Object)
        oForm.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, dicParams, Me)
    End Sub

    ''' <summary>
    ''' Available only on TabRisikoBewertungen; approval is delegated to the master-detail view as
    ''' the ApproveAssessment action.
    ''' </summary>
    Public Sub mnuRiskApproveAssessment(sender As Object)
        If Not mdTypes.MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name).Equals("TabRisikoBewertungen") Then
            mdTools.ShowError(_T("Für die Freigabe muss ein Risikobewertungs-Datensatz ausgewählt sein."))
            Exit Sub
        End If
        CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.ExecuteAction("ApproveAssessment")
    End Sub

    ''' <summary>
    ''' Both copy handlers use the same template. The CopyToMandator flag chooses between copying
    ''' into mandators (True) and copying into the next period (False, below).
    ''' </summary>
    Public Sub mnuRiskActionsAssessmentsCopyToTarget(sender As Object)
        Dim oForm = New frmCustomFormDialog(DataBlock, strCFTemplateID:="Risk_AssessmentCopy", strTitle:=_T("Bewertungen in Mandanten kopieren"))
        Dim dicParams = New Dictionary(Of String, Object)
        dicParams.AddOrSet("CopyToMandator", True)
        oForm.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, dicParams, Me)
    End Sub

    Public Sub mnuRiskActionsAssessmentsCopyNextPeriod(sender As Object)
        Dim oForm = New frmCustomFormDialog(DataBlock, strCFTemplateID:="Risk_AssessmentCopy", strTitle:=_T("Bewertungen in nächsten Zeitraum kopieren"))

        Dim dicParams = New Dictionary(Of String, Object)
        dicParams.AddOrSet("CopyToMandator", False)

        oForm.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, dicParams, Me)
    End Sub

    ''' <summary>
    ''' Limited to the four listed risk tabs. The Checked state of the mnuTabRisikoFullView action
    ''' decides whether the mandator structure view is switched on or off.
    ''' </summary>
    Public Sub mnuTabRisikoFullView(sender As Object)
        If Not DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name.IsAnyOf({"TabRisikoObjektDashboard", "TabRiskSingleRisks", "TabRiskMeasures", "TabRiskDamageCases"}) Then
            mdTools.ShowError(_T("Diese Funktion kann nur im Tab ""Risiken"" unter ""Dashboard"", ""Einzelrisiken"", ""Maßnahmen"" oder ""Schadensfälle"" genutzt werden."))
            Exit Sub
        End If

        If Actions("mnuTabRisikoFullView").Checked Then
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("EnableMandatorStructureView")
        Else
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("DisableMandatorStructureView")
        End If
    End Sub

    ''' <summary>
    ''' Copies the mandator's address fields into addresses the user selects. The dialog writes its
    ''' selection into the "lstAddress" entry of dicParams, which is read again after OK.
    ''' </summary>
    Public Sub mnuMandatorManagementMassAdressChange(sender As Object)
        Try
            Dim oForm = New frmCustomFormDialog(DataBlock, "Address_Massprocessing", "Adressen auswählen", allowMultipleAdd:=True)

            Dim dicParams = New Dictionary(Of String, Object)
            Dim lstSelectedItems As New List(Of Object)
            dicParams.Add("lstAddress", lstSelectedItems)

            If Not DataBlock.Rows.ContainsKey(xtbl.MO.Table) Then
                mdTools.ShowHint(_T("Es muss ein gültiger Mandant ausgewählt werden"))
                Exit Sub
            End If

            ' If the mandator has no H06B0 address yet, a new asset address is saved and linked to
            ' the mandator first. This gives the dialog an existing row to open.
            If DataBlock("H06B0").Empty Then
                Dim oAddresRow = clAddress.GetNewAddressRow(DataBlock, clAddress.enAddressArt.enAsset)
                oAddresRow.Save(DataBlock)

                Dim oMandatorRow = DataBlock.GetRow(xtbl.MO.Table)
                oMandatorRow.SetFieldData("H06B0", oAddresRow.Key)
                oMandatorRow.Save(DataBlock)
            End If

            Dim oAddressIdentifier = New clRowIdentifier(DataBlock("H06B0").ValueString, xtbl.AD.Table)

            ' Only on OK: the dialog is saved before the mandator address is queried again, so the
            ' copied values include the edits made in the dialog.
            If oForm.ShowAndFill(oAddressIdentifier, True, dicParams, Me) = DialogResult.OK Then
                lstSelectedItems = dicParams.Item("lstAddress")
                oForm.Save()
                'Mandantenaddresse wird immer überschrieben

                Dim oRowMandant = DataBlock.QueryRow(oAddressIdentifier)
                ' These six fields are copied as strings from the mandator address to every
                ' selected address; all other fields are left alone.
                Dim lstFieldsToSet = New List(Of String)
                lstFieldsToSet.AddRange({"B0807", "B0809", "B0810", "B0808", "B0806", "B0872"})

                Dim oBulkObject = New clRowObjectsBulk()
                For Each objEntry In lstSelectedItems
                    Dim oRowAdress = DataBlock.QueryRow(New clRowIdentifier(mdTypes.MakeText(objEntry), xtbl.AD.Table))
                    For Each strEntry In lstFieldsToSet
                        oRowAdress.SetFieldData(strEntry, oRowMandant.FieldData(strEntry).ValueString)
                    Next
                    oRowAdress.SaveBulk(oBulkObject)
                Next
                ' All changed addresses are written in one bulk save, after which the explorer
                ' item is reselected without the flag used elsewhere.
                oBulkObject.Save(DataBlock)

                DataExplorer.ReselectItem(False)

                ShowInfo(_T("Adressänderung"), _T("Die Adressen wurden erfolgreich angepasst"))
            End If

        Catch ex As Exception
            ' Any exception in this handler shows only a generic message without details.
            ShowError(_T("Es ist ein Fehler beim ändern der Adresse aufgetreten"))
        End Try

    End Sub

    Public Sub mnuTimeseriesSuSaImport(sender As Object)
        Try
            ' Builds the custom form for the given template and runs its import action; failures
            ' show the exception along with a setup hint.
            ucCustomForm.Factory(DataBlock, "Zusatzfunktionen_SuSaImport").ExecuteAction("SuSaImport")
        Catch ex As Exception
            ShowError(ex, _T("Die Funktion muss bei Bedarf korrekt vom dalmeRia-Support für die Nutzung eingerichtet werden."), True)
        End Try
    End Sub
End Class
