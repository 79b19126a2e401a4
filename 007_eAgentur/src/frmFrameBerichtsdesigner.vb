''' <summary>
''' Hosts the report designer as a data-explorer form: LoadDataExplorer builds tree tabs for
''' reports, optional saved queries, address templates, text modules and individual letters, each
''' bound to a table and its editor pages. Selecting a report resets OutputProService and, for
''' OutputPro query types, creates its default data; Save persists through the base class, then
''' refreshes address-template UDFs and saves the OutputPro configuration. Reports move in and out
''' as XML through the menu handlers. A developer-only package export, reached from its menu or from
''' the Ctrl+Shift+S shortcut that InitToolbar registers and Save detects, writes the XML into local
''' repository folders. AddNewRecord routes new records by tab, prompting for a query type or a
''' main-group name.
''' </summary>
Public Class frmFrameBerichtsdesigner
    Inherits frmDataExplorerForm

    Private Const SYSTEM_CONFIG_TAB_HEADER As String = "Systemkonfiguration"
    Private Const SYSTEM_CONFIG_CUSTOM_FORM As String = "Report_Config"

    Public Sub New(DataBlock As clDataBlock)

        MyBase.New(DataBlock)

        ' Turned on before the base form uses the block, so the block queries its data
        ' automatically rather than waiting for an explicit request.
        DataBlock.AutoQueryData = True

        SetTitle(mdGlobals._T("Berichte und Textbausteine"))
        Initialized = True
        CloseOnEscape = False

        ' Created before Init() runs; ItemSelected and Save dereference OutputProService without a
        ' null check, so it must exist before any selection or save can happen.
        OutputProService = New clOutputProService(DataBlock)

        Call Init()

        Me.Icon = mimevel.res.Instances.Icon("ReportPreview")

        Try
            ' Window grouping is cosmetic, so any failure here is logged silently instead of
            ' aborting construction of the form.
            clWindows7Helpers.SetWindowGroup(Me.Handle, "ReportDesigner")
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameBerichtsdesigner
        ' Returns the single open designer if one exists, otherwise builds one with DataBlock as
        ' the constructor argument; the cast is needed because the helper returns a general form
        ' instance.
        Return CType(mdForm.GetSingletonFormInstance(GetType(frmFrameBerichtsdesigner), New Object() {DataBlock}, False), frmFrameBerichtsdesigner)
    End Function

    Public Sub frmFrameBerichtsdesigner_ItemSelected(Sender As ucDataExplorer, e As clRowIdentifier) Handles Me.ItemSelected
        ' Reselecting the report that OutputProService already holds does nothing; only clRowData
        ' carries the field values needed below, so bare identifiers are ignored.
        If Not e.Equals(OutputProService.ReportID) AndAlso TypeOf e Is clRowData Then
            Dim D = CType(e, clRowData)

            'Reset output pro service if we have a new report
            If D.Fields.Contains(mdGlobals.FieldMap("90801")) Then
                OutputProService.ResetService()
                ' Field 90801 holds the report type as an integer and is compared against
                ' mdReport.enReportType here, in Save, and in the row styler.
                Dim ReportType As Integer = D.FieldData("90801").ValueInteger
                If ReportType = mdReport.enReportType.enRT_OutputProQuery Then
                    'Report is set to OutputPro, so we need to create the default report data
                    OutputProService.CreateReportData()
                End If
            End If
        End If
    End Sub

    Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        ' Key state is read before MyBase.Save runs; it is true only while S, Shift and Ctrl are
        ' all held, which is the shortcut InitToolbar adds when DeveloperExportDefaultConfig is
        ' set.
        Dim bExportOnSave As Boolean = (KeyIsDown(Keys.S) AndAlso KeyIsDown(Keys.ShiftKey) AndAlso KeyIsDown(Keys.ControlKey))

        MyBase.Save(oSaveSession)

        ' Export happens after the base save so the exported XML reflects the stored record; both
        ' the key combination and the developer setting are required.
        If bExportOnSave AndAlso DeveloperExportDefaultConfig Then
            ExportReportForPackage()
        End If

        ' Address template rows (table B1) need their user-defined fields refreshed after every
        ' save.
        Select Case DataExplorer.ActiveTab.SelectedItem.Table.TableID
            Case "B1"
                clAddressTemplates.UpdateUDF(DataBlock, Me)
        End Select

        ' The OutputPro configuration is only written back for reports whose type field equals
        ' enRT_OutputProQuery, matching the condition under which ItemSelected created it.
        If DataBlock.Rows(xtbl.RE.Table).FieldData("90801").ValueInteger = mdReport.enReportType.enRT_OutputProQuery Then
            OutputProService.SaveConfiguration()
        End If
    End Sub

#Region "DataExplorer und Toolbar"
    Protected Overrides Sub LoadDataExplorer(ctrDataExplorer As ucDataExplorer)
        Try
            ' Layout settings stored in the custom form "Main_ReportDesigner" are applied first;
            ' the tab structure itself is always built in code below.
            Dim loadedConfig As ucDataExplorer.Configuration = ucDataExplorer.Configuration.Deserialize(mdCustomForm.GetCustomForm(DataBlock, "Main_ReportDesigner").XML)
            If loadedConfig.Config IsNot Nothing Then
                SetConfiguration(loadedConfig.Config)
            End If

            Dim config As New ucDataExplorer.Configuration()
            'Berichte und Briefe
            Dim NewTab As New ucDataExplorer.TabDefinition()
            NewTab.Text = "Berichte"
            NewTab.EnableLazyFill = False

            ' Level one lists main groups from table 73; the static filter restricts it to rows
            ' whose field 73679 is "BerichtHauptgruppe", the same value AddNewRecord writes for
            ' groups created outside the queries tab.
            Dim l1 As New ucDataExplorer.TabLevel
            l1.Header = "BerichtsHauptgruppe_Kopfzeile"
            l1.Fields = New String() {"73801", "73802"}
            l1.Table = "73"
            l1.Icon = xtbl.RG.Table.Icon
            l1.StaticFilter = "73679,BerichtHauptgruppe"
            l1.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtHauptgruppe", "Allgemein", "BerichtsHauptgruppe_Allgemein", Nothing))

            Dim l2 As New ucDataExplorer.TabLevel
            l2.Header = "Berichtsgruppe_Kopfzeile"
            l2.Fields = New String() {"97000", "97001"}
            l2.Table = "97"
            l2.Icon = xtbl.RG.Table.Icon
            l2.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtGruppe", "Allgemein", "Berichtsgruppe_Allgemein", Nothing))
            ' Links report groups (table 97) under their main group by matching 73801 to 97801 and
            ' 73999 to 97999.
            l2.Join = New mdFieldmap.JoinMapEntry("73", "97", "73801", "97801", "73999", "97999", Nothing, True, False, True, True, True, False)

            Dim l3 As New ucDataExplorer.TabLevel()
            l3.Header = "Bericht_Kopfzeile"
            l3.Fields = New String() {"90001", "90000", "90801"}
            l3.Table = "90"
            l3.Icon = xtbl.RE.Table.Icon
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtAllgemein", "Allgemein", "Bericht_Allgemein", Nothing))
            ' Pages are either custom forms addressed by name or arbitrary forms given by form
            ' name or by a ready instance, as frmBerichtKopfFuss is, which receives the explorer
            ' it lives in.
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabBerichtEntwurf", "Entwurf", "frmBerichtEntwurf"))
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabBerichtAbfrage", "Abfrage", "frmBerichtAbfrage"))
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabBerichtKopfFuss", "Unterberichte", New frmBerichtKopfFuss(ctrDataExplorer)))
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtGruppe", "Versandoptionen", "Bericht_Archiv", Nothing))
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabReportAttachments", "Anhänge", "Report_Attachments", Nothing))
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabReportProcessCaseConfig", "Prozesse/Vorgänge", "Report_Process_Case", Nothing))
            ' The system configuration page shares its header and custom form with the queries tab
            ' through the two constants.
            l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabReportConfig", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))

            ' Complements the queries tab filter on the same type field: types 11 and 13 shown
            ' there are excluded here with "!", while rows with no type match both tabs.
            l3.StaticFilter = "90801,null|90801,!10,11,13"

            NewTab.Levels = {l1, l2, l3}
            NewTab.PopUpKeyField = Nothing
            NewTab.PopUpField = Nothing
            NewTab.PopUpFilterField = Nothing
            NewTab.IsDefault = False
            ' Only this assignment takes effect; the False set when the tab was created is
            ' overwritten before the tab is added.
            NewTab.EnableLazyFill = True
            NewTab.Name = "TabMainBerichte"

            config.Tabs.Add(NewTab)

            'Suchabfragen
            If Settings.DBProps.UseNewQueryDesigner.Value Then
                NewTab = New ucDataExplorer.TabDefinition()
                NewTab.Text = "Abfragen"
                NewTab.EnableLazyFill = False

                l1 = New ucDataExplorer.TabLevel
                l1.Header = "BerichtsHauptgruppe_Kopfzeile"
                l1.Fields = New String() {"73801", "73802"}
                l1.Table = "73"
                l1.Icon = xtbl.RG.Table.Icon
                ' Uses its own main-group marker "AbfragenHauptgruppe" so report groups and query
                ' groups stay in separate trees while sharing table 73.
                l1.StaticFilter = "73679,AbfragenHauptgruppe"
                l1.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtHauptgruppe", "Allgemein", "BerichtsHauptgruppe_Allgemein", Nothing))

                l2 = New ucDataExplorer.TabLevel
                l2.Header = "Berichtsgruppe_Kopfzeile"
                l2.Fields = New String() {"97000", "97001"}
                l2.Table = "97"
                l2.Icon = xtbl.RG.Table.Icon
                l2.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabSavedQueriesGruppe", "Allgemein", "Abfragegruppe_Allgemein", Nothing))
                l2.Join = New mdFieldmap.JoinMapEntry("73", "97", "73801", "97801", "73999", "97999", Nothing, True, False, True, True, True, False)

                l3 = New ucDataExplorer.TabLevel()
                l3.Header = "Bericht_Kopfzeile"
                l3.Fields = New String() {"90001", "90000", "90801"}
                l3.Table = "90"
                l3.Icon = xtbl.RE.Table.Icon
                l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtAllgemein", "Allgemein", "Abfrage_Allgemein", Nothing))
                ' The query designer panel is passed as a live instance bound to the same explorer
                ' control.
                l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabBerichtKopfFuss", "Entwurf", New frmSqlDesignerPanel(ctrDataExplorer)))
                l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabBerichtAbfrage", "Abfrage", "frmBerichtAbfrage"))
                l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBerichtUnterabfragen", "Unterabfragen", "Report_SubQueriesEditor", Nothing))
                l3.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabQueryConfig", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))

                l3.StaticFilter = "90801,11|90801,13|90801,null"

                NewTab.Levels = {l1, l2, l3}
                NewTab.PopUpKeyField = Nothing
                NewTab.PopUpField = Nothing
                NewTab.PopUpFilterField = Nothing
                NewTab.IsDefault = False
                NewTab.EnableLazyFill = True
                NewTab.Name = "TabMainQueries"

                config.Tabs.Add(NewTab)
            End If

            'Adressmuster
            NewTab = New ucDataExplorer.TabDefinition()
            NewTab.Text = "Adressmuster"

            ' Single-level tabs configure the level that a new TabDefinition already contains
            ' instead of assigning Levels.
            NewTab.RealLevels(0)(0).Header = "Adressmuster_Kopfzeile"
            NewTab.RealLevels(0)(0).Fields = New String() {"B1000", "B1800"}
            NewTab.RealLevels(0)(0).Table = "B1"
            NewTab.RealLevels(0)(0).Icon = xtbl.AM.Table.Icon
            NewTab.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabAdressmusterAllgemein", "Allgemein", "Adressmuster_Allgemein", Nothing))

            NewTab.Name = "TabMainAdressMuster"
            config.Tabs.Add(NewTab)

            'Textbausteine
            NewTab = New ucDataExplorer.TabDefinition()
            NewTab.Text = "Textbausteine"

            NewTab.RealLevels(0)(0).Header = "Textbaustein_Kopfzeile"
            NewTab.RealLevels(0)(0).Fields = New String() {"7F000", "7F800"}
            NewTab.RealLevels(0)(0).Table = "7F"
            NewTab.RealLevels(0)(0).Icon = xtbl.TB.Table.Icon
            NewTab.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabTextbausteinAllgemein", "Allgemein", "Textbaustein_Allgemein", Nothing))

            NewTab.Name = "TabMainTextbausteine"
            config.Tabs.Add(NewTab)

            'Schreiben
            NewTab = New ucDataExplorer.TabDefinition()
            NewTab.Text = "Individuelle Schreiben"

            NewTab.RealLevels(0)(0).Header = "Schreiben_Kopfzeile"
            NewTab.RealLevels(0)(0).Fields = New String() {"7E000", "7E903", "7E904"}
            NewTab.RealLevels(0)(0).Table = "7E"
            NewTab.RealLevels(0)(0).Icon = xtbl.SI.Table.Icon
            NewTab.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabSchreibenAllgemein", "Allgemein", "Schreiben_Allgemein", Nothing))

            NewTab.Name = "TabMainSchreiben"
            config.Tabs.Add(NewTab)

            ' Runs per grid row; only report rows (table 90) get an icon, chosen from their type
            ' field, and null rows are skipped.
            DataExplorer.RowStyler = Sub(oRow As DataGridViewRow)
                                         If oRow IsNot Nothing Then
                                             ' The cast assumes every row handed to the styler is
                                             ' a tree node of the flying grid.
                                             Dim c As ucFlyGrid.clTreeNode = DirectCast(oRow, ucFlyGrid.clTreeNode)
                                             If c.Row.TableID = "90" Then
                                                 'Icons für Berichte
                                                 c.ImageKey = mdReport.GetIconName(CType(c.Row.FieldData("90801").ValueInteger, mdReport.enReportType))
                                             End If
                                         End If
                                     End Sub

            ' InitTree receives the fully built configuration; any exception while building is
            ' shown to the user rather than propagated.
            ctrDataExplorer.InitTree(config)
        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Translation runs after the base load so the controls it walks already exist.
        Call mdLocalizer.TranslateControl(Me)
    End Sub

    Protected Overrides Sub InitToolbar()
        Const MNU_REPORT_EXPORT_FOR_PACKAGE = "mnuExportReportForPackage"
        Const MNU_NEW_REPORTGROUP = "mnuFileNewNachschlagslisten"

        MyBase.InitToolbar()

        'Add handler for save with export for package
        If DeveloperExportDefaultConfig Then
            ' Maps Ctrl+Shift+S to the normal save action; Save itself recognises the held keys
            ' and then also exports for the package.
            Shortcuts.Add(Keys.S Or Keys.Control Or Keys.Shift, "mnuFileSave")
        End If

        'Only show export for package menu if it's enabled in settings
        If Actions.ContainsKey(MNU_REPORT_EXPORT_FOR_PACKAGE) Then
            Actions(MNU_REPORT_EXPORT_FOR_PACKAGE).Visible = DeveloperExportDefaultConfig
        End If
        If Actions.ContainsKey(MNU_NEW_REPORTGROUP) Then
            ' The shared new-lookup-list menu entry is relabelled because in this designer it
            ' creates main groups.
            Actions(MNU_NEW_REPORTGROUP).Text = mdGlobals._T("Berichtshauptgruppen")
        End If

        Const MNU_NEW_QUERY_DESIGNER As String = "mnuNewQuery"
        If Actions.ContainsKey(MNU_NEW_QUERY_DESIGNER) Then
            Actions(MNU_NEW_QUERY_DESIGNER).Visible = Settings.DBProps.UseNewQueryDesigner.Value

        End If
    End Sub

    Public Overrides Sub AddNewRecord(strTableID As String, strTabName As String, Optional oDefaultValues As clRowData = Nothing)
        ' Branches on the tab name rather than the table, because the reports and queries tabs
        ' share tables 73, 97 and 90.
        Select Case strTabName
            Case "TabMainQueries"
                Dim oReport As clRowData = DataBlock.GetNewRowWithAutocounter(xtbl.RE.Table, Nothing)

                ' The new report row is selected first because the following SetFieldData calls
                ' take no row and act on the data block's current record.
                Call DataExplorer.SelectItemNoThrow(oReport.Identifier, True)
                DataExplorer.DataBlock.SetFieldData("90697", "Abfragen")

                Dim ResultQueryType As Integer = ShowInfo(mdGlobals._T("Auswahl Abfragentyp"), mdGlobals._TF("Welchen Typ von Abfrage möchten Sie erstellen?"), Nothing, Nothing, {mdGlobals._T("Serienbrief"), mdGlobals._T("allgemeine Abfrage")})
                Dim ReportType As Integer

                ' Only a result of 1000 yields enRT_SavedQueryDesigner; every other answer,
                ' including dismissing the dialog, yields enRT_ActiveReports, and the row already
                ' exists at that point.
                Select Case ResultQueryType
                    Case 1000
                        ReportType = mdReport.enReportType.enRT_SavedQueryDesigner
                    Case Else
                        ReportType = mdReport.enReportType.enRT_ActiveReports
                End Select

                DataExplorer.DataBlock.SetFieldData("90801", ReportType)

            Case Else
                If strTableID = "73" Then
                    Dim oRow As clRowData = Me.DataBlock.GetNewRowWithAutocounter(xtbl.LL.Table, Nothing)

                    ' The marker written into 73679 must match the active tab's static filter,
                    ' otherwise the new main group would not appear in the tree it was created
                    ' from.
                    If mctrDataExplorer.ActiveTab.TabDef.Name = "TabMainQueries" Then
                        oRow.SetFieldData("73679", "AbfragenHauptgruppe", False)
                    Else
                        oRow.SetFieldData("73679", "BerichtHauptgruppe", False)
                    End If

                    Dim WFN As New frmNewRecord(Me.DataBlock)
                    Dim vba As New clVBA(Me.DataBlock, NameOf(frmFrameBerichtsdesigner) & ": " & NameOf(AddNewRecord))
                    ' The row is only stored and selected when the user confirms with Ok; the
                    ' entered key becomes both 73801 and 73802.
                    If WFN.ShowInputBox(mdGlobals._T("Bitte geben Sie den Namen der neuen Hauptgruppe ein:"), strTableID) = MsgBoxResult.Ok Then
                        oRow.SetFieldData("73801", WFN.Key, False)
                        oRow.SetFieldData("73802", WFN.Key, False)
                        DataExplorer.SelectItemNoThrow(clAddNewHelper.AddNewRecord(Me, "73", oRow), False)

                    End If
                Else
                    ' Everything other than a main group in a non-query tab falls through to the
                    ' base implementation.
                    MyBase.AddNewRecord(strTableID, oDefaultValues)
                End If
        End Select
    End Sub

    Private Function ExportReportForPackage() As String
        ' Passing True requests the sanitised file name; a null result means no report was
        ' selected and the user has already been told.
        Dim ReportFile = GetFileNameWithContent(True)
        If Not ReportFile.HasValue Then
            Return Nothing
        End If

        Dim possiblePaths As List(Of String) = New List(Of String)
        ' Only these two hard-coded local checkout folders are candidates, and each is used only
        ' if it exists on disk.
        Dim localDevPath As String = "C:\src\apps\xpectolive.apps\reports\"
        Dim mimevelLiveWebDevPath As String = "C:\src\apps\mimevelLive.frontend\src\apps\reports\"

        'Get possible Reposotory folders for reports
        If (IO.File.Exists(localDevPath) OrElse IO.Directory.Exists(localDevPath)) Then
            possiblePaths.Add(localDevPath)
        End If
        If (IO.File.Exists(mimevelLiveWebDevPath) OrElse IO.Directory.Exists(mimevelLiveWebDevPath)) Then
            possiblePaths.Add(mimevelLiveWebDevPath)
        End If

        ' Without any checkout nothing is written; the hint lists both expected paths.
        If possiblePaths.Count = 0 Then
            ShowHint(mdGlobals._T("Der Bericht der Live-App kann nicht gespeichert werden da das mimevelLive.Apps Repository lokal nicht vorhanden ist. Clonen Sie das Repository bitte in einen der folgenden Pfade:" & ControlChars.NewLine & localDevPath & ControlChars.NewLine & mimevelLiveWebDevPath))
            Return Nothing
        End If

        ' The same XML is written into every existing checkout, each under a subfolder derived
        ' from the file name.
        possiblePaths.ForEach(Sub(strPathPrefix As String)
                                  'Get folder name from report
                                  Dim indexOfFirstDash As Integer = ReportFile.Value.Key.IndexOf("-"c)
                                  Dim indexOfFirstUnderscore As Integer = ReportFile.Value.Key.IndexOf("_"c)
                                  ' The folder is the file name up to the first dash when that
                                  ' dash lies before the first underscore, else up to the first
                                  ' underscore. A report named "Rechnung Kunde" becomes
                                  ' "Rechnung_Kunde.xml", which has no dash, so the cut at index 8
                                  ' gives folder "Rechnung".
                                  Dim folderNameCutIndex As Integer = If(indexOfFirstDash > 0 AndAlso indexOfFirstDash < indexOfFirstUnderscore, indexOfFirstDash, indexOfFirstUnderscore)
                                  Dim folderName As String = strPathPrefix + ReportFile.Value.Key.Substring(0, folderNameCutIndex)
                                  If Not (IO.File.Exists(folderName) OrElse IO.Directory.Exists(folderName)) Then
                                      IO.Directory.CreateDirectory(folderName)
                                  End If

                                  WriteBinaryFile(folderName & System.IO.Path.DirectorySeparatorChar & ReportFile.Value.Key, System.Text.Encoding.UTF8.GetBytes(ReportFile.Value.Value))
                              End Sub)
        ' The file name is returned so mnuExportReportForPackage can report it; Nothing signals
        ' that nothing was exported.
        Return ReportFile.Value.Key
    End Function

    Private Function GetFileNameWithContent(Optional bExportForPackage As Boolean = False) As KeyValuePair(Of String, String)?
        Const ERR_EXPORT As String = "Bericht exportieren"
        ' Only report rows (table 90) can be exported; any other selection shows a message and
        ' returns null.
        If DataExplorer.ActiveTab.SelectedItem.Table.TableID <> "90" Then
            ShowInfo(mdGlobals._T(ERR_EXPORT), mdGlobals._T("Bitte wählen Sie einen Bericht für den Export aus!"), Nothing, Nothing, Nothing)
            Return Nothing
        End If

        Dim rCurrent As clRowData = DataBlock.GetRow(DataExplorer.ActiveTab.SelectedItem, True, False)
        Dim ReportConfig As String = String.Empty
        Dim FileExportName As String

        ' Inside one specific DNS domain, or when Shift is held, the row is cloned and re-owned as
        ' "configuration" before conversion to configuration XML; cloning keeps the displayed row
        ' unchanged. Otherwise the plain row XML is used.
        If Environment.GetEnvironmentVariable("USERDNSDOMAIN").EqualsCI("MIMEVEL.LOCAL") OrElse KeyIsDown(Keys.ShiftKey) Then
            ReportConfig = mdConfigurationManagement.ChangeOwnerInConfigurationRow(rCurrent.Clone(), "configuration").ToConfigXML()
        Else
            ReportConfig = rCurrent.ToXML(False, False, False, False)
        End If

        If bExportForPackage Then
            FileExportName = ReplaceUmlaute(rCurrent.FieldData(FieldMap("90001")).ValueStringNullable)
            ' Umlauts are replaced first, then line breaks, path separators, dots, wildcards,
            ' quotes, pipes, spaces, parentheses, ampersands and HTML entities become underscores.
            ' Entities precede the bare "&" in the alternation, so "&amp;" turns into a single
            ' underscore.
            FileExportName = FileExportName.RegexReplace("(\n|\\|\t|\/|\.|/|\?|\*|%|:|<|>|\""|\|| |&amp;|&lt;|&gt;|&quot;|&|\)|\()", "_") & ".xml"
        Else
            ' The ordinary export name is field 90697 and the report name joined by an underscore,
            ' unsanitised; a query created here with name "Liste" gives "Abfragen_Liste.xml".
            FileExportName = rCurrent.FieldData(FieldMap("90697")).ValueStringNullable & "_" & rCurrent.FieldData(FieldMap("90001")).ValueStringNullable & ".xml"
        End If

        Return New KeyValuePair(Of String, String)(FileExportName, ReportConfig)
    End Function

    Private Sub CreateNewQuery()
        ' Unlike AddNewRecord, the type is asked before any row is created, and the third option
        ' (10000) or any unexpected answer returns without creating a row.
        Dim ReportTypeAnswer As Integer = ShowInfo(mdGlobals._T("Neue Abfrage"), mdGlobals._T("Bitte wählen Sie den Typ der Abfrage aus:"), Nothing, Nothing, {mdGlobals._Option(mdGlobals._T("Standard Abfrage"), 1000), mdGlobals._Option(mdGlobals._T("OutputPro Abfrage"), 2000), mdGlobals._Option(mdGlobals._T("Abbrechen"), 10000)})
        Dim ReportType As Integer
        Select Case ReportTypeAnswer
            Case 1000
                ReportType = mdReport.enReportType.enRT_SavedQueryDesigner
            Case 2000
                ReportType = mdReport.enReportType.enRT_OutputProQuery
            Case Else
                Return
        End Select

        ' Same order as the queries branch of AddNewRecord: create, select, then set fields on the
        ' selected record.
        Dim oReport As clRowData = DataBlock.GetNewRowWithAutocounter(xtbl.RE.Table, Nothing)

        Call DataExplorer.SelectItemNoThrow(oReport.Identifier, True)
        DataExplorer.DataBlock.SetFieldData("90697", "Abfragen")

        DataExplorer.DataBlock.SetFieldData("90801", ReportType)
    End Sub

    ''' <summary>
    ''' Owned by this form; created in the constructor, reset on report selection and saved in Save.
    ''' </summary>
    Property OutputProService As clOutputProService

#Region "Menu Handler"
    Sub mnuImportReport(ByVal sender As Object)
        Try
            Dim CmnDlg As New clCommonDialog

            Dim FileNames() As String = Nothing
            ' Several files may be chosen; each is read as UTF-8 and parsed into a new
            ' report-table row.
            If CmnDlg.VBGetOpenFileNames(FileNames, "", True, True, False, False, "Report (*.xml)|*.xml", 1, "", "", Nothing) Then
                Dim rImportedReport As clRowData = Nothing
                For Each XMLFile As String In FileNames
                    Dim XML As String = System.Text.Encoding.UTF8.GetString(LoadFile(XMLFile))
                    Dim oReport As New clRowData(xtbl.RE.Table)
                    Call oReport.FromValidXML(XML)

                    ' Each report is imported individually; an exception in any file aborts the
                    ' remaining ones and is shown to the user.
                    Call frmNewReport.ImportForeignReport(Me.DataBlock, oReport)
                    rImportedReport = oReport
                Next

                ' The tree search is rerun so imported reports become visible, then only the last
                ' imported report is selected.
                Call Me.DataExplorer.ActiveTab.FilterTree.Search()
                DataExplorer.SelectItem(rImportedReport, False)
            End If
        Catch ex As Exception
            mdTools.ShowError(ex)

        End Try
    End Sub

    Sub mnuExportReport(ByVal sender As Object)
        Try
            Dim CmnDlg As New clCommonDialog()
            ' A null result means no report is selected; the suggested file name seeds the save
            ' dialog.
            Dim result = GetFileNameWithContent()
            If Not result.HasValue Then
                Return
            End If

            Dim fileName As String = result.Value.Key
            If CmnDlg.VBGetSaveFileName(fileName, "", True, "Report (*.xml)|*.xml", 1, "", "", "") Then
                ' Content is written as UTF-8 bytes, the same encoding mnuImportReport expects
                ' when reading.
                WriteBinaryFile(fileName, System.Text.Encoding.UTF8.GetBytes(result.Value.Value))
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Sub mnuExportReportForPackage(ByVal sender As Object)
        Try
            Dim fileName = ExportReportForPackage()
            ' Covers both the no-report and no-checkout cases, in which the user has already been
            ' informed.
            If IsEmpty(fileName) Then
                Return
            End If

            Call ShowInfo(mdGlobals._T("Bericht exportieren"), mdGlobals._TF("Der Bericht '{0}' wurde exportiert", fileName), Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Sub mnuNewQuery(ByVal sender As Object)
        ' The handler name matches the action key whose visibility InitToolbar ties to the
        ' new-query-designer setting.
        CreateNewQuery()
    End Sub
#End Region


#End Region
End Class
