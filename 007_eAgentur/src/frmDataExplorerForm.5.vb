' Menu handlers and helpers for the data explorer form. They resolve archive recipients from the
' active tab's selection, refresh currency rates, create missing risks and reassign risk owners.
' They also open interface and calendar dialogs, export timeseries data to xlsx, and set the title
' and print reports. Most handlers follow one path: read the selection from
' DataExplorer.ActiveTab, collect input through a frmParameter/clVBA prompt or a frmComboBoxBox
' picker, and pass the work to a shared manager such as clExchangeRateManager or clRisk inside a
' clProgressCallback Using block. They then reselect or requery the explorer.
' GetRecipientForArchive is shared by GetPossibleRecipientsForArchive and DoPrintReport, so a
' change there affects both the context menu and printing.
Imports TallComponents.PDF
Imports TallComponents.PDF.Rasterizer
Imports TallComponents.PDF.Rasterizer.Tools
Imports System.Drawing.Imaging
Imports eAgentur.Net.Tools

Imports mimevel.common
Imports mimevel.soapclients
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports mimevel.interfaces
Imports mimevel.ericclient
Imports Veldevik.Syntax

Imports ExcelDataReader
Imports System.Security.Claims
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens
Imports System.Security.Cryptography
Imports eAgentur.DocumentImporter
Imports Newtonsoft.Json
Imports eAgentur.eEinspeisung
Imports mimevel.crypto
Imports OutputPro.Core
Imports eAgentur.BankTools
Imports mimevel.TinyS3Client

Imports Nethereum.RPC
Imports System.Numerics

Partial Public Class frmDataExplorerForm
   Inherits frmManagedForm
   Implements System.Windows.Forms.IMessageFilter

#Region "Menu"


#Region "Allgemein"

#Region "Funktion"

   ''' <summary>
   ''' Adressat des Empfängers (Identifier) wenn existent anzeigen
   ''' Wenn der Adressat nicht existiert nichts zeigen
   ''' </summary>
   ''' <returns></returns>
   Public Overridable Function GetRecipientForArchive() As clRowIdentifier
      ' In MLM mode a selected row of table "10" is redirected: a new identifier is built with the
      ' same key and owner but on the xtbl.BE table. AndAlso short-circuits, so SelectedItem is
      ' checked for Nothing before its Table is read.
      If Settings.DBProps.MLMModus.Value AndAlso DataExplorer.ActiveTab.SelectedItem IsNot Nothing AndAlso DataExplorer.ActiveTab.SelectedItem.Table.TableID = "10" Then
         Return New clRowIdentifier(DataExplorer.ActiveTab.SelectedItem.Key, DataExplorer.ActiveTab.SelectedItem.Owner, xtbl.BE.Table)
      Else
         ' Otherwise a Clone of the selection is returned, not the selection object itself; with
         ' nothing selected the null-conditional yields Nothing.
         Return DataExplorer.ActiveTab.SelectedItem?.Clone
      End If
   End Function

   ''' <summary>
   ''' Zulässige Empfänger einer Archivierung, wird im Datenexplorer Kontextmenu benötigt
   ''' </summary>
   ''' <returns></returns>
   Public Overridable Function GetPossibleRecipientsForArchive() As List(Of clRowIdentifier)
      ' The list is filled from the active tab's level lines, and the default recipient marks
      ' where each line's walk stops.
      Dim liRecipientList As New List(Of clRowIdentifier)
      Dim defaultRecipient = GetRecipientForArchive()
      ' No selection means no recipients, so an empty list is returned rather than Nothing.
      If defaultRecipient Is Nothing Then
         Return liRecipientList
      End If
      ' Each non-null level is inserted at index 0, so every line's levels end up reversed in
      ' front of what was added before. The walk of a line stops after the first level whose
      ' TableID equals the default recipient's. Example: line [A on X, B on Y, C on Z] with the
      ' default on Y gives [B, A]. Exit For leaves only the inner loop, so later lines are still
      ' walked and prepended.
      For Each levelLine In DataExplorer.ActiveTab.SelectedItemLevels
         If levelLine IsNot Nothing Then
            For Each level In levelLine
               If level IsNot Nothing Then
                  liRecipientList.Insert(0, level)
                  If defaultRecipient.TableID = level.TableID Then
                     Exit For
                  End If
               End If
            Next
         End If
      Next
      Return liRecipientList
   End Function

   ''' <summary>
   ''' Builds one new identifier per row in DataBlock.Rows, in the order of the collection's values;
   ''' without a DataBlock the result is an empty list, never Nothing.
   ''' </summary>
   Public Overridable Function GetSelectedRIDs() As List(Of clRowIdentifier)
      If DataBlock Is Nothing Then
         Return New List(Of clRowIdentifier)
      Else
         Return DataBlock.Rows.Values.Select(Function(rd) New clRowIdentifier(rd.Identifier)).ToList
      End If
   End Function
#End Region

   ''' <summary>
   ''' Opens the import-assignment dialog with this form as parent, optionally preset to an owner.
   ''' </summary>
   Public Sub mnuIOImportAssign_Help(Optional strOwner As String = Nothing)
      frmImportAssign.StartDialog(Me, strOwner)
   End Sub

   Public Sub mnuProductCurrencyRateUpdate(sender As Object)
      Dim vba As New clVBA(DataBlock, "", New mdReport.ReportParameterCache())
      Dim frmParam As New frmParameter(DataBlock, vba, "Titel")
      Dim dMinDate As Date
      Dim dMaxDate As Date

      ' Cancelling the dialog leaves before any rate is touched.
      If frmParam.ShowAndProcessSQL("@@vb.ParamInputBox(5, ""Startdatum"")@@ @@vb.ParamInputBox(5, ""Endedatum"")@@", False) = Windows.Forms.DialogResult.Cancel Then
         Exit Sub
      End If
      dMinDate = MakeDate(vba.ReportParamCache.Item("ParamInputBox:5:Startdatum"))
      dMaxDate = MakeDate(vba.ReportParamCache.Item("ParamInputBox:5:Endedatum"))
      ' The Using block disposes the progress callback even if the update throws; the value string
      ' of DataBlock field "21999" is passed along with the date range.
      Using pcb As New clProgressCallback(1, Me)
         clExchangeRateManager.UpdateRatesGlobal(Me.DataBlock, pcb, Me.DataBlock("21999").ValueString, dMinDate, dMaxDate, True)
      End Using
      ' Reselects the current item so the explorer shows data read after the update.
      DataExplorer.ReselectItem(True)

   End Sub

   <System.Obsolete("frmMandatorManagementDataExplorer.mnuMandatorManagementToolsCurrencyRateUpdate verwenden")>
   Public Sub mnuCurrencyRateUpdate(sender As Object)
      Dim vba As New clVBA(DataBlock, "", New mdReport.ReportParameterCache())
      Dim frmParam As New frmParameter(DataBlock, vba, "Parameter festlegen")
      Dim dMinDate As Date
      Dim dMaxDate As Date
      Dim sCurrency As String
      Dim sForeignCurrency As String
      If frmParam.ShowAndProcessSQL("@@vb.ParamInputBox(5, ""Startdatum"")@@ @@vb.ParamInputBox(5, ""Endedatum"")@@ @@vb.ParamSearchBox(5, _T(""Währung""), ""list,64|distinct,64000"", ""EUR"")@@ @@vb.ParamSearchBox(5, _T(""Zielwährung""), ""list,64|distinct,64000"")@@", False) = Windows.Forms.DialogResult.Cancel Then
         Exit Sub
      End If

      dMinDate = MakeDate(vba.ReportParamCache.Item("ParamInputBox:5:Startdatum"))
      dMaxDate = MakeDate(vba.ReportParamCache.Item("ParamInputBox:5:Endedatum"))
      ' The search-box answers are looked up under lower-case keys, while the input-box keys keep
      ' the label's case.
      sCurrency = MakeText(vba.ReportParamCache.Item("ParamSearchBox:5:währung"))
      sForeignCurrency = MakeText(vba.ReportParamCache.Item("ParamSearchBox:5:zielwährung"))


      ' Both currencies must be non-empty; otherwise an error is shown and nothing is fetched.
      If IsEmpty(sCurrency) OrElse IsEmpty(sForeignCurrency) Then
         ShowError(_T("Währung oder Fremdwährung ist leer. Die Wechselkurse können nicht abgeholt werden."))
         Exit Sub
      End If

      Using pcb As New clProgressCallback(1, Me)
         ' Rates for the currency pair and date range are fetched from the "ECB" data feed.
         clExchangeRateManager.UpdateRatesDataFeed(Me.DataBlock, pcb, dMinDate, dMaxDate, sCurrency, sForeignCurrency, True, "ECB")
      End Using

      DataExplorer.ReselectItem(True)
   End Sub

   <Obsolete(".mnuRiskUpdateRisks verwenden")>
   Public Sub mnuRiskUpdateSingleRisk(sender As Object)
      ' Single quotes in LogonUserID are doubled before being placed in the SQL literal. Wrapping
      ' both level lists in commas makes LIKE match whole entries only: RB_Ebene "A,BC" becomes
      ' ",A,BC,", which matches "%,BC,%" but not "%,B,%". The LEFT JOIN with RI_ID IS NULL keeps
      ' only base-risk/object pairs that have no risk row yet.
      Dim strSql = String.Format("SELECT RI_BasisRisikoID = RB_ID, RI_Username = '{0}', RI_ObjektID = RO_ID, RI_RisikoKategorieID = RK_ID, RI_Owner = RB_Owner, RI_Wesentlich = RB_Wesentlich, RI_Inaktiv = RB_Inaktiv, RI_Intervall = RB_Intervall, RI_Passiv = RB_Passiv
FROM AIFM_RB_RisikoBasis
INNER JOIN AIFM_RO_RisikoObjekte ON ',' + RB_Ebene + ',' LIKE '%,' + RO_Ebene + ',%' AND RB_Owner = RO_Owner
LEFT JOIN AIFM_RI_Risiko ON RI_BasisRisikoID = RB_ID AND RI_Owner = RB_Owner AND RI_ObjektID = RO_ID
LEFT JOIN AIFM_RK_RisikoKategorien ON RK_ID = RB_KategorieID AND RK_Owner = RB_Owner
WHERE RI_ID IS NULL", Replace(User.LogonUserID, "'", "''"))
      Dim dtRisks As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(strSql, True, Nothing, -1)

      ' Creates rows for every pair the query returned.
      clRisk.UpdateRisks(DataBlock, dtRisks, New clProgressCallback(1))
   End Sub

   ''' <summary>
   ''' The button codes returned by ShowInfo follow the button order: 2000 is "Auswahl" and 3000 is
   ''' "Abbruch". "Alle Mandanten" falls through with liMandator empty, so an empty key array is
   ''' passed on.
   ''' </summary>
   Public Sub mnuRiskUpdateRisks(sender As Object)
      Dim liMandator As New List(Of clRowIdentifier)
      Dim selectedMandators() As String
      Dim dtRisks As DataTable

      Select Case mdTools.ShowInfo(
         mdForm.GetRunningMainForm(),
         _T("Fehlende Risiken erstellen"), _T("Für welche Mandanten sollen Risiken angelegt werden?"),
         Nothing, Nothing,
         New String() {"Alle Mandanten", "Auswahl", "Abbruch"},
         TaskDialog.TaskDialogIcon.Information, False, -1, -1)
         Case 2000
            ' The picker offers a single level on table "H0" with its default list fields and
            ' icon.
            Dim frmBox As New frmComboBoxBox(DataBlock)
            Dim tabLevels(0) As ucDataExplorer.TabLevel
            Dim tabLevel As New ucDataExplorer.TabLevel
            tabLevel.Table = "H0"
            tabLevel.Fields = Settings.DBProps.DefaultListFields(tabLevel.Table, True)
            tabLevel.Icon = TableMap(tabLevel.Table).Icon

            ' Under frmFrameThirdParties the pickable rows get a static filter. The filter is
            ' built from LL rows whose "73679" equals "Mandatortypes" and whose "73806" is
            ' "thirdparty" or "any" (an OR group).
            If TypeOf mdForm.GetRunningMainForm() Is frmFrameThirdParties Then
               Dim stmtThirdParty As New clSQLQueryNew(xtbl.LL.Table, enSqlFlags.None)
               stmtThirdParty.Where.AddSimplePart("73679", "Mandatortypes")
               Dim conThirdParties As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
               conThirdParties.AddSimplePart("73806", "thirdparty", mdPublicEnums.enClause_Operator.Clause_Equals)
               conThirdParties.AddSimplePart("73806", "any", mdPublicEnums.enClause_Operator.Clause_Equals)
               stmtThirdParty.Where.Parts.Add(conThirdParties)
               Dim staticFilter As String = ""
               For Each drLL As clRowData In stmtThirdParty.GetRowDataList(DataBlock)
                  ' The "|" separator is added only between entries; for example, 73801 values a
                  ' and b give "H0817,a|H0817,b".
                  If IsNotEmpty(staticFilter) Then
                     staticFilter &= "|"
                  End If
                  staticFilter &= $"H0817,{drLL.FieldData("73801").ValueString}"
               Next
               tabLevel.StaticFilter = staticFilter
            End If
            tabLevels(0) = tabLevel
            ' AskMultiIdentifiers fills liMandator in place; an empty list after the dialog aborts
            ' the run.
            frmBox.AskMultiIdentifiers(DataBlock, _T("Mandanten wählen"), tabLevels, New Dictionary(Of String, String), Nothing, liMandator, mdForm.GetRunningMainForm(), "H0", True)
            If liMandator.Count = 0 Then
               ShowError(_T("Mindestens ein Mandant muss ausgewählt werden. Verarbeitung abgebrochen."))
               Exit Sub
            End If
         Case 3000
            Exit Sub
      End Select

      ' Only the keys of the chosen rows are passed on; their owners are dropped.
      selectedMandators = liMandator.Select(Function(riMandator) riMandator.Key).ToArray
      dtRisks = clRisk.GetMissingRisksDataTable(DataBlock, selectedMandators, TypeOf mdForm.GetRunningMainForm() Is frmFrameThirdParties)
      ' If no risk is missing, the user is told so and nothing is created.
      If dtRisks.Rows.Count = 0 Then
         ShowInfo(_T("Alle Risiken vorhanden"), _T("Es sind aktuell alle Risiken vorhanden."))
         Exit Sub
      End If

      ' 1000 is the code of the first button, "Ja"; any other answer leaves without creating
      ' anything.
      If ShowInfo(_T("Fehlende Risiken erzeugen"), _TF("Möchten Sie die fehlenden {0} Risiken erzeugen?", dtRisks.Rows.Count), Nothing, Nothing, New String() {_T("Ja"), _T("Nein")}) = 1000 Then
         ' The progress total is the number of missing risk rows.
         Using pcb As New clProgressCallback(dtRisks.Rows.Count, Me)
            clRisk.UpdateRisks(DataBlock, dtRisks, pcb)
         End Using
      Else
         Exit Sub
      End If
      ShowInfo(_T("Fehlende Risiken erzeugt"), _T("Es wurden alle fehlenden Risiken erzeugt."))
      ' Requery reloads the explorer so the new risks appear.
      DataExplorer.Requery()
   End Sub

   ''' <summary>
   ''' The picker offers table "R7" with fixed display and search fields; each chosen risk then gets
   ''' field "R7698" set to the selected user.
   ''' </summary>
   Public Sub mnuRiskChangeUser(sender As Object)
      Dim liRisks As New List(Of clRowIdentifier)
      Dim frmBox As New frmComboBoxBox(DataBlock)
      Dim tabLevels(0) As ucDataExplorer.TabLevel
      Dim tabLevel As New ucDataExplorer.TabLevel
      tabLevel.Table = "R7"
      tabLevel.Fields = New String() {"R7000", "R7930", "R76H0", "R7810", "R7698"}
      tabLevel.SearchFields = New String() {"R7930", "R76H0", "R7810", "R7698"}
      tabLevel.Icon = TableMap(tabLevel.Table).Icon
      tabLevels(0) = tabLevel

      frmBox.AskMultiIdentifiers(DataBlock, _T("Risikoverantwortlichen ändern"), tabLevels, New Dictionary(Of String, String), Nothing, liRisks, mdForm.GetRunningMainForm(), "R7", True)
      If liRisks.Count = 0 Then
         ShowError(_T("Mindestens ein Risiko muss ausgewählt werden. Verarbeitung abgebrochen."))
         Exit Sub
      End If

      Dim vba As New clVBA(DataBlock, "frmDataExplorerForm.Menu.mnuRiskChangeUser")
      Dim result As String = ""
      ' After the earlier exit this is always true. The combo box answer is trimmed, and an empty
      ' answer (cancelled or blank) shows an abort message and changes nothing.
      If liRisks.Count > 0 Then
         result = mdToolsPrivate.Trim(vba.ParamComboBox(_T("Risikoverantwortlichen ändern"), _T("Bitte wählen Sie den Verantwortlichen aus"), "get,R7698|set,R7698|list,98|listfilter,98800,!mimevelOnlineAPI", ""))
      End If
      If IsNotEmpty(result) Then
         UpdateUsernameForRisks(result, liRisks)
         ' The success message is singular or plural depending on how many risks were chosen.
         If liRisks.Count > 1 Then
            ShowInfo(_T("Risikoverantwortlichen ändern"), _T("Die Risikoverantwortlichen wurden erfolgreich aktualisiert."))
         Else
            ShowInfo(_T("Risikoverantwortlichen ändern"), _T("Der Risikoverantwortliche wurde erfolgreich aktualisiert."))
         End If
      Else
         ShowError(_T("Verarbeitung abgebrochen."))
      End If
   End Sub

   ''' <summary>
   ''' Each risk row is loaded and its "R7698" field set. The row is then handed to liRowO through
   ''' SaveBulk, and one liRowO.Save after the loop writes the collected rows together.
   ''' </summary>
   Private Sub UpdateUsernameForRisks(username As String, liRisks As List(Of clRowIdentifier))
      Dim liRowO As New clRowObjectsBulk

      For Each riRisk As clRowIdentifier In liRisks
         Dim drRisks = DataBlock.QueryRow(riRisk, False)
         drRisks.SetFieldData("R7698", username, False)
         drRisks.SaveBulk(liRowO)
      Next

      liRowO.Save(DataBlock, Nothing, Nothing, True)
   End Sub

   Public Sub mnuBankAccountAssign(sender As Object)
      ' A selection with an empty key counts as no selection.
      If DataExplorer.ActiveTab.SelectedItem Is Nothing OrElse DataExplorer.ActiveTab.SelectedItem.Key = "" Then
         MsgBox(_T("Es ist kein Datensatz ausgewählt !"), MsgBoxStyle.Information)
         Exit Sub
      End If
      ' The bank-account frame gets a new data block named "frmMain:mnuBankAccountAssign",
      ' separate from this form's DataBlock.
      Dim frm As frmFrameBankAccounts = frmFrameBankAccounts.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuBankAccountAssign", True))
      ' The indeterminate progress indicator stays up while ShowWithPos runs and is disposed by
      ' the Using block.
      Using frmIndeterminatedProgress.Show()
         frm.ShowWithPos(DataExplorer.ActiveTab.SelectedItem)
      End Using
   End Sub

   Public Sub mnuAppointmentsCalendar(sender As Object)
      Dim strFilter As String = ""
      ' One filter line is built per non-null level across all tabs, as "<table>|<static filter>."
      ' plus a newline. For example, a level on "H0" with filter "F" adds "H0|F." and a line
      ' break.
      For Each tabDef In DataExplorer.Config.Tabs
         For Each tabLevels In tabDef.RealLevels
            For Each tabLevel In tabLevels
               If tabLevel IsNot Nothing Then
                  Dim tbl = tabLevel.Table
                  Dim flt = tabLevel.StaticFilter
                  strFilter &= $"{tbl}|{flt}.{vbNewLine}"
               End If
            Next
         Next
      Next

      Dim frmDlg As New frmCustomFormDialog(DataBlock, "Kalender_Allgemein", _T("Kalender"), strFilter, False, False, Nothing, False, False)
      ' The calendar is filled from the active tab's selected root-level item, not from the
      ' selected item itself.
      frmDlg.ShowAndFill(DataExplorer.ActiveTab.SelectedRootLevelItem, False)
   End Sub

   Public Sub mnuExtrasOpenData(sender As Object)
      Dim frmDlg As New frmCustomFormDialog(DataBlock, "OpenData_Allgemein", _T("OpenData"), "", True, False, mdOpenData.OpenDataIconName, False, False)
      ' OpenData is filled from the explorer's selected item and opened with this form as parent.
      frmDlg.ShowAndFill(DataExplorer.SelectedItem(), False, Nothing, Me)
   End Sub

   Public Sub mnuWebAPICredentials(sender As Object)
      Dim frmDlg As New frmWebServerKonfigurationDialog(DataBlock)
      frmDlg.ShowDialog()
   End Sub

   Public Sub mnuMimevelOnlineAPIConfiguration(sender As Object)
      Dim frmDlg As New frmMimevelOnlineAPIConfigurationEditor(DataBlock)
      frmDlg.ShowDialog()
   End Sub

   Public Sub mnuInterfaceLogs(sender As Object)
      Dim frmDlg As New frmCustomFormDialog(DataBlock, "Interface_Logs", _T("Schnittstellen-Log"), "", True, False, "apiprotocol", False, False)
      ' Like the webhook and identification dialogs, the log dialog is filled from the DataBlock's
      ' MN row.
      frmDlg.ShowAndFill(DataBlock.GetRow(xtbl.MN.Table, False), False, Nothing, Me)
   End Sub

   Public Sub mnuInterfaceWebhooks(sender As Object)
      Dim frmDlg As New frmCustomFormDialog(DataBlock, "Interface_WebhookConfig", _T("Webhook-Konfiguration"), "", True, False, "webhook", False, False)
      frmDlg.ShowAndFill(DataBlock.GetRow(xtbl.MN.Table, False), False, Nothing, Me)
   End Sub

   Public Sub mnuInterfaceIdentifications(sender As Object)
      Dim bProviderFound As Boolean = False
      ' The loop stops at the first possible provider that has web settings; if none has any, only
      ' a hint is shown.
      For Each strProvider As String In clIdentificationService.PossibleProviders
         If clSettings.clWebSettings.GetWebSettingsOfCategory(strProvider).Count > 0 Then
            bProviderFound = True
            Exit For
         End If
      Next
      If bProviderFound Then
         Dim frmDlg As New frmCustomFormDialog(DataBlock, "Interface_Identprovider", _T("Identifikationen"), "", True, False, "identification", False, False)
         frmDlg.ShowAndFill(DataBlock.GetRow(xtbl.MN.Table, False), False, Nothing, Me)
      Else
         ShowHint(_T("Es sind keine Legitimationsdienstleister hinterlegt."))
      End If
   End Sub

   <Obsolete("frmMandatorManagementDataExplorer.mnuMandatorManagementMasterDataEditMandator verwenden")>
   Public Sub mnuMandatorProductSync(sender As Object)
      Dim frmDlg As New frmCustomFormDialog(DataBlock, "Mandator_MergeProduct", _T("Mandanten-Produkt Synchronisation"), "", True, False, Nothing, False, False)
      ' The sync dialog is filled with no row.
      frmDlg.ShowAndFill(Nothing, False)
   End Sub

   Public Sub mnuRegulatory(sender As Object)
      Dim frmDlg As New frmCustomFormDialog(DataBlock, "System_Regulatory", _T("System-Auswertungen"), "", False, False, Nothing, False, False)
      ' The dialog is filled from the DataBlock's row of table "24".
      frmDlg.ShowAndFill(DataBlock.GetRow("24", False), False)
   End Sub

   <Obsolete("frmMandatorManagementDataExplorer.mnuMandatorManagementMasterDataProductSync verwenden")>
   Public Sub mnuEditMandator(sender As Object)
      ' An MO row must exist in the DataBlock; the same GetRow call then supplies the row to
      ' clMandator.
      If DataBlock.GetRow(xtbl.MO.Table, False) Is Nothing Then
         ShowInfo(_T("Mandantendaten ändern"), _T("Bitte wählen Sie einen Mandanten aus"))
         Exit Sub
      End If
      Dim mandator As New clMandator(DataBlock, DataBlock.GetRow(xtbl.MO.Table, False))
      mandator.AlterMandator()
   End Sub

   Public Sub mnuDefaultEntriesOverview(sender As Object)
      Dim frmDlg As New frmCustomFormDialog(DataBlock, "DefaultEntries_Overview", _T("Standardeinträge"), "", False, False, Nothing, False, False)
      frmDlg.ShowAndFill(DataBlock.GetRow(xtbl.MN.Table, False), False)
   End Sub

   Public Sub mnuTimeseriesExport(sender As Object)
      ' The behaviour is chosen by the name of the active inner tab. The null-conditional chain
      ' makes any missing level compare as Nothing, which matches no name and ends in the error
      ' branch.
      If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabTimeseries_Edit" Then
         ' The edit tab exports only when an "I0" row is selected and the child form is a
         ' frmPlanEingabe; otherwise it does nothing without a message.
         If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "I0" Then
            If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmPlanEingabe Then
               DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).Export(sender)
            End If
         End If
      ElseIf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabTimeseries_Structure" Then
         Dim strFileName As String = Nothing
         Dim liHeader As New List(Of String)
         Dim riBase As clRowIdentifier = DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.FillBase
         Dim strPath As String = FixPath(Settings.DBProps.ExportPath.FixedPathValue & "Pläne\")
         Dim drBase As clRowData = DataBlock.QueryRow(riBase, False)
         CheckPath(strPath, True)
         Dim nCounter As Integer = -1
         ' The file name is "<I0000>_<I0999>.xlsx" in the "Pläne\" export folder. With nCounter
         ' starting at -1, the first pass has no suffix, and later passes try "(1)", "(2)", and so
         ' on until the name is unused.
         Do
            strFileName = strPath & drBase.FieldData("I0000").ValueString & "_" & drBase.FieldData("I0999").ValueString & If(Inc(nCounter, 1) > 0, String.Format("({0})", nCounter), "") & ".xlsx"
         Loop While FileExist(strFileName)
         ' Five header lines precede the data: key, "I0800" and owner, the timeseries date, the
         ' values date, the export time and the exporting user.
         liHeader.AddRange(New String() {
            drBase.Key & " | " & drBase.FieldData("I0800").ValueString & " | " & drBase.Owner,
            "Zeitreihe vom " & drBase.FieldData("I0501", DataBlock).ValueString,
            "Werte vom " & drBase.FieldData("I0500", DataBlock).ValueString,
            "Export am " & Now.ToString("dd.MM.yyyy HH:mm:ss"),
            "Export von " & User.UserID})
         ' The master-detail grid of the structure tab is written to the chosen file together with
         ' the header lines.
         DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.ExportDataXlsx(strFileName, True, DataBlock, liHeader)
      ElseIf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabTimeseries_Threshold" Then
         Dim riBase As clRowIdentifier = DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.FillBase
         Dim fnExport As clFileName
         Dim xlsxWriter As New ExcelDataReader.XLSXWriter
         Dim drBase As clRowData = DataBlock.QueryRow(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.FillBase, False)
         Dim liHeader As New List(Of String)
         ' The threshold export uses four header lines; the values date line is left out.
         liHeader.AddRange(New String() {
            drBase.Key & " | " & drBase.FieldData("I0800").ValueString & " | " & drBase.Owner,
            "Zeitreihe vom " & drBase.FieldData("I0501", DataBlock).ValueString,
            "Export am " & Now.ToString("dd.MM.yyyy HH:mm:ss"),
            "Export von " & User.UserID})
         ' The limits come from TH inner-joined with TI, TU and TE, restricted to the base row's
         ' key ("I0000") and owner ("I0999").
         Dim stmtLimits As New clSQLQueryNew(xtbl.TH.Table, enSqlFlags.None)
         stmtLimits.Fields.AddRange(New String() {"S3000", "S36I2", "S33I2", "S3806", "S3698", "S36S5", "S3800", "S3801", "S3802", "S3803", "S3804", "S3805", "S3807", "S3999"})
         stmtLimits.From.AddTable(xtbl.TI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
         stmtLimits.From.AddTable(xtbl.TU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
         stmtLimits.From.AddTable(xtbl.TE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
         stmtLimits.Where.AddSimplePart("I0000", drBase.Key)
         stmtLimits.Where.AddSimplePart("I0999", drBase.Owner)
         Dim strPath As String
         Dim strFileName As String
         Dim nCounter As Integer
         ' On a real file system the file is written directly under a "_Limits" name with the same
         ' counter loop. Otherwise it is written to a temp file named after the storage file name,
         ' moved into archive storage, and opened through its Windows file access path.
         If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
            strPath = FixPath(Settings.DBProps.ExportPath.FixedPathValue & "Pläne\")
            nCounter = -1
            Do
               strFileName = strPath & drBase.FieldData("I0000").ValueString & "_" & drBase.FieldData("I0999").ValueString & "_Limits" & If(Inc(nCounter, 1) > 0, String.Format("({0})", nCounter), "") & ".xlsx"
            Loop While FileExist(strFileName)
            fnExport = New clFileName(strFileName)
            xlsxWriter.WriteXLSX(fnExport.BuildUp(), DataBlock.DataEngine.GetDataTableFromQuery(stmtLimits.GetSQL(), True, Nothing, -1), True, liHeader?.ToArray(), True, False)
            ShellExecute("OPEN", fnExport.BuildUp())
         Else
            fnExport = New clFileName(clArchiveStorage.FormatFinalStorageFileName(riBase, riBase.Owner & "_Limits", "xlsx"))
            Dim strTempFile As String = TempPath & fnExport.FileName & "." & fnExport.Extension
            xlsxWriter.WriteXLSX(strTempFile, DataBlock.DataEngine.GetDataTableFromQuery(stmtLimits.GetSQL(), True, Nothing, -1), True, liHeader?.ToArray(), True, False)
            clArchiveStorage.Move(strTempFile, fnExport.BuildUp(), True)
            ShellExecute("OPEN", CStr(clArchiveStorage.DefaultStorage.AccessAsWindowsFile(fnExport.BuildUp(), Nothing)))
         End If
      Else
         ShowError(_T("Export nicht möglich"))
      End If
   End Sub

#End Region

#End Region

#Region "Methoden"

   Public Sub SetFrmMainText()
      ' The title is reset first, so the license notice never stacks on an earlier one; license
      ' states other than the two below leave it plain.
      SetTitle("")
      Select Case mdLicense.LicenseCheck(mdLicense.enLicenseTask.StartIxbeRenProvCalculation, False)
         Case mdLicense.enLicense.enLicExpiresSoon
            SetTitle(" " & _T("( Lizenz läuft innerhalb der nächsten Tage ab! )"))
         Case mdLicense.enLicense.enLicExpired
            SetTitle(" " & _T("( Lizenz ist abgelaufen! )"))
      End Select
      ' " DEBUGMODE" is appended to Text after the license suffix is set.
      If DebugMode(True) Then
         Text = Text & " DEBUGMODE"
      End If
   End Sub

   Private Sub DoPrintReport(bPreview As Boolean)
      Dim actReports As clAction = Actions("mnuReports")
      ' The report comes from the "mnuReports" action; identifiers not on table "90" are skipped
      ' without a message.
      If actReports.SelectedItem Is Nothing Then
         MsgBox(_T("Es wurde kein Bericht ausgewählt !"), MsgBoxStyle.Information)
         Exit Sub
      End If
      Dim riReport As clRowIdentifier = actReports.SelectedItem.Identifier
      If riReport IsNot Nothing AndAlso riReport.Table.TableID = "90" Then
         Dim printJob As New clPrintJob(DataBlock, riReport)
         printJob.Output = CurrentPrinter
         ' The archive recipient comes from GetRecipientForArchive, the same rule the explorer's
         ' context menu uses.
         printJob.Recipient = GetRecipientForArchive()
         printJob.ArchiveReport = CurrentArchiveReport
         printJob.ShowFile = True
         printJob.FirstPages = 0
         If Not bPreview Then
            ' Reports with a BelegTyp above zero are numbered. Their suffix is "SP_" plus the
            ' current calc term, with "_<owner>" added when the recipient's table is owned by a
            ' product.
            If printJob.ReportData.BelegTyp > 0 Then
               printJob.WithBelegNo = True
               printJob.Suffix = "SP_" & CurrentCalcTerm.Term & If(printJob.Recipient.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt, "_" & printJob.Recipient.Owner, "")
            End If
            Dim strError As String = printJob.LoadAndRunReport(False)
            ' A non-empty error string from LoadAndRunReport is shown and stops the run before
            ' printing, so the printer choice is not saved either.
            If Not String.IsNullOrEmpty(strError) Then
               MsgBox(strError, MsgBoxStyle.Information)
               Exit Sub
            End If
            printJob.PrintReport(False)
            printJob.DisposeReport(False)
         Else
            frmPrintPreview.GetInstance(DataBlock).ShowReport(printJob)
         End If
         ' After printing or previewing, the selected printer key is stored under
         ' "MainDlgPrinter".
         mdRegistry.SetSetting("MainDlgPrinter", Actions("mnuPrinters").SelectedKey(), "")
      End If
   End Sub

#End Region

End Class
