' Handlers for the data explorer main form's menu commands. Each takes a sender that it ignores,
' checks its preconditions, and then opens a dialog, report or custom form. Most work against the
' form's DataBlock, the DataExplorer selection and Settings.DBProps. Several instead request a
' fresh named data block from the data engine, so the new window gets its own block. Errors are
' usually caught and shown with ShowError. The exceptions are the license dialog, which swallows
' them, and a few handlers that have no Try block at all.
Imports eAgentur.Interfaces
Imports mimevelCrypto
Imports mimevel
Imports eAgentur.xtbl
Imports Newtonsoft.Json.Linq
Imports eAgentur.Agenda
Imports eAgentur.Controls.ucDataPanes
Imports eAgentur.Doms
Imports TXTextControl
Imports EricClient
Imports System.ServiceModel
Imports eAgentur.Fo
Imports OutputPro
Imports FoSI
Imports eAgentur.Deliveries
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class frmDataExplorerForm
    Inherits frmManagedForm
    Implements IMessageFilter

    ''' <summary>
    ''' Picks one of three paths from two inputs: whether a configuration type is set, and
    ''' IsAvailable. Configuration type set without IsAvailable gives an error. No type and no
    ''' IsAvailable gives a plain check-in through clRevisionControl. With IsAvailable, a set type
    ''' opens configuration management; an empty type gives an error.
    ''' </summary>
    Public Sub mnuHelpRevisionControl(sender As Object)
        Try
            If IsNotEmpty(Settings.DBProps.ConfigurationType.Value) AndAlso Not IsAvailable Then
                ShowError(Me, _T("Es ist ein Konfigurationstyp konfiguriert." & vbCrLf &
                                 "Das Konfigurationsmanagement kann nicht geöffnet werden, da keine Lizenz verfügbar ist." &
                                 " Zum Checkin in die Versionskontrolle muss der Konfigurationstyp leer sein." &
                                 " Falls eine Nutzung des Konfigurationsmangements gewünscht ist, muss beim mimevel-Support eine Lizenz beantragt werden."))
            ElseIf IsEmpty(Settings.DBProps.ConfigurationType.Value) AndAlso Not IsAvailable Then
                Dim strResult As String = String.Empty
                ' An empty or cancelled change reason ends the handler without any message.
                If TextInputBox(Me, _T("mimevel Versionskontrolle, Checkin"), _T("Bitte geben Sie den Änderungsgrund ein:"), strResult) = DialogResult.OK Then
                    If String.IsNullOrEmpty(strResult) = False Then
                        Dim strResultUpload As String = ""
                        ' The Using block closes the progress display before the result dialog
                        ' appears.
                        Using frmIndeterminatedProgress.ShowProgress(Me)
                            Dim oRevisionControl As New clRevisionControl(DataBlock, False)
                            strResultUpload = oRevisionControl.Submit(strResult)
                        End Using
                        ' Success is judged only by the text Submit returns. Only a result
                        ' starting with that error prefix counts as a failure, and the returned
                        ' text is shown in both cases.
                        If strResultUpload.StartsWith("Es ist ein Fehler ") = False Then
                            ShowInfo(_TF("{0} Codeverwaltung", SoftwareName),
                                           _T("Der in der Datenbank enthaltene Code wurde exportiert."),
                                           _T("Die Übertragung war erfolgreich."),
                                           strResultUpload
                                          )
                        Else
                            ShowInfo(_TF("{0} Codeverwaltung", SoftwareName),
                                           _T("Der in der Datenbank enthaltene Code konnte NICHT exportiert werden."),
                                           _T("Fehler bei der Übertragung"),
                                           strResultUpload
                                          )
                        End If
                    End If
                End If
            Else
                If IsNotEmpty(Settings.DBProps.ConfigurationType.Value) Then

                    ' The web script sync runs only when the debug flag does not skip it and the
                    ' transfer server reports a version above 0.0.0. A sync failure is shown but
                    ' does not stop configuration management from opening.
                    If Not IsDebugFlagTrue("CONFIG_MGMT_SKIP_WEBSCRIPTSYNC", DebugMode()) Then
                        If GetXmlTransferServerVersion() > New Version(0, 0, 0) Then
                            Using oProgress As New clProgressCallback(10, Me)
                                Try
                                    oProgress.Message = _T("Synchronisiere WebScripte")
                                    oProgress.Increment(1)
                                    clSyncSystem.DoFullSync(DataBlock, "9H", "", "", "")
                                Catch ex As Exception
                                    ShowError(ex, _T("Fehler beim Synchronisieren der Webscripte"))
                                Finally
                                    ' Done runs in Finally, so the progress display ends whether
                                    ' or not DoFullSync throws.
                                    oProgress.Done()
                                End Try
                            End Using
                        End If
                    End If

                    ' The lock action is tied to the configuration management action and the
                    ' current user's UID. If LockAction fails, its own warning is shown and the
                    ' form is not opened.
                    Dim oLockAction As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine(),
                                                                                                       clSessionInfo.enLockAction.enConfigurationManagement,
                                                                                                       Settings.UID
                                                                                                      )

                    If Not oLockAction.LockAction(8) Then

                        oLockAction.ShowWarnMessage()
                        Exit Sub

                    End If
                    ' The lock passes to the form through its LockAction property. This method
                    ' releases it only when creating or showing the form throws.
                    Try
                        Dim oFormCfgMgmt As New frmConfigurationManagement(DataBlock)
                        oFormCfgMgmt.LockAction = oLockAction
                        oFormCfgMgmt.ShowWithPos()
                    Catch ex As Exception
                        ShowError(ex)
                        oLockAction.ReleaseAction()
                    End Try
                Else
                    ShowError(Me,
                               _T("Es ist kein Konfigurationstyp konfiguriert." &
                                  " Bitte zuerst den Konfigurationstyp in " &
                                  "den Einstellungen unter ""Konfigurationsmanagement"" " &
                                  "einstellen.")
                               )
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub mnuEBriefStatus(sender As Object)
        Try
            clEBriefBase.Instance.ShowExtendedSettingsDialog()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub mnuEMailSpooler(sender As Object)
        Try
            frmEMailSpoolerDialog.Show()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub mnuExtrasBackup(sender As Object)
        If RightsManager.CheckRight("fnBackup") Then
            Dim frmBackup As New frmBackupDB(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuExtrasBackup"))
            frmBackup.ShowWithPos()
        Else
            ShowInfo(_T("Backup starten"), _T("Die Backupfunktion darf nur von Administratoren ausgeführt werden."))
        End If
    End Sub

    Public Sub mnuExtrasOptimizer(sender As Object)
        Dim frmDBtools As New frmDBtools(DataBlock)
        frmDBtools.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Builds the list of tables that can get a new record. Each non-empty pane level of the active
    ''' tab contributes the table ids whose tab level allows add-new. From each level, the handler
    ''' takes at most one table: for the first enabled button in moNewButtons that matches any id of
    ''' that level, it adds that id.
    ''' </summary>
    Public Sub mnuFileNew(sender As Object)
        mctrDataExplorer.NotifyBeforeSelChange()
        Dim lstButtons = New List(Of String)
        For Each arrSubobjects In From oLevel In DataExplorer.ActiveTab.DataPaneLevels Where oLevel IsNot Nothing Select (From oSameLevel In oLevel Where Not oSameLevel.TabLevel.SuppressAddNew Select oSameLevel.TableId).ToArray
            Dim bFound As Boolean = False
            For Each oNewButton In moNewButtons
                For Each strSub In arrSubobjects
                    If oNewButton.Table = strSub AndAlso oNewButton.Enabled Then
                        lstButtons.Add(strSub)
                        bFound = True
                        Exit For
                    End If
                Next
                ' bFound stops the button loop once the inner loop has matched, so one level never
                ' adds two entries.
                If bFound Then Exit For
            Next
        Next

        ' With exactly one candidate the record is created directly, with no chooser. With none,
        ' the chooser offers only the cancel button.
        If lstButtons.Count = 1 Then
            AddNewRecord(lstButtons(0))
        Else

            Dim lstButtonNames As List(Of String) = (From strTable In lstButtons Select TableMap(strTable).FriendlyName).ToList
            Dim bShowQuickRec As Boolean = False
            Dim strButtonQucikRec As String = "mnuNewQuickRecord"
            ' The quick-entry command defaults to mnuNewQuickRecord. mnuFileNewData is used only
            ' when that is the one registered in Actions.
            If Actions.ContainsKey("mnuNewQuickRecord") = False _
              AndAlso Actions.ContainsKey("mnuFileNewData") = True Then
                strButtonQucikRec = "mnuFileNewData"
            End If
            ' Quick entry is offered only when table "20" is among the candidates and the user
            ' holds the right for the chosen command.
            If lstButtons.Contains("20") AndAlso RightsManager.CheckRight(strButtonQucikRec) Then
                lstButtonNames.Add("Schnellerfassung (Kunde + Vertrag)")
                bShowQuickRec = True
            End If
            lstButtonNames.Add("Abbruch")

            ' Button captions are translated into an array sized exactly to the names. Table
            ' buttons come first, then the optional quick-entry button, then cancel.
            Dim arrButtonNames(lstButtonNames.Count - 1) As String
            Dim nIndex As Integer = 0
            For Each strItem In lstButtonNames
                arrButtonNames(nIndex) = _T(strItem)
                nIndex += 1
            Next

            ' The chooser's result, integer-divided by 1000 and minus one, is used as the
            ' zero-based button index. For example, with two tables plus quick entry, a result of
            ' 3000 gives 3 - 1 = 2. That index equals lstButtons.Count, so it selects quick entry.
            Dim nButton = ShowInfo(_T("Neuer Datensatz"), _T("Bitte wählen Sie den gewünschten Datensatztyp aus."), Nothing, Nothing, arrButtonNames) \ 1000 - 1
            If Between(nButton, 0, lstButtons.Count - 1) Then AddNewRecord(lstButtons(nButton))
            ' Indexes 0 to Count-1 are table buttons, and index Count is quick entry only when it
            ' was added. Without quick entry, index Count is cancel, and bShowQuickRec keeps it
            ' from doing anything.
            If bShowQuickRec AndAlso nButton = lstButtons.Count Then
                Select Case strButtonQucikRec
                    Case "mnuNewQuickRecord" : mnuNewQuickRecord(Me)
                    Case "mnuFileNewData" : mnuFileNewData(Me)
                End Select
            End If
        End If
        Return
    End Sub

    Public Sub mnuFileNewData(sender As Object)
        Try
            ' The dialog works on its own data block. After OK, the row that block holds for the
            ' VT table is selected in the explorer.
            Dim oDataBlock As clDataBlock = DataBlock.GetDataEngine.GetNewDataBlock("frmMain:btnFileNewData", False)

            Dim oNewData As New frmNewData(oDataBlock)
            If oNewData.ShowDialogWithPos(Me) = DialogResult.OK Then
                DataExplorer.SelectItem(oDataBlock.GetRowIdentifier(xtbl.VT.Table))
            End If
            ' Dispose runs only when no exception was thrown before it.
            oNewData.Dispose()
        Catch ex As Exception
            ShowError(ex, _T("Fehler bei der Schnellerfassung"))
        End Try

    End Sub

    Public Sub mnuNewQuickRecord(sender As Object)
        Call mdQuickRecord.NewQuickRecord(Me)
    End Sub
    ''' <summary>
    ''' Finds the row for the smart contract form. A selected table "21" row is used as is. For a
    ''' "80" or "20" row, a PR identifier is built from the row's Owner. Any other table gets a hint
    ''' and stops.
    ''' </summary>
    Public Sub mnuSmartContract(sender As Object)
        Dim oContract3 As clRowIdentifier = Nothing

        Select Case DataExplorer.SelectedItem().TableID
            Case "21"
                oContract3 = DataExplorer.SelectedItem
            Case "80", "20"
                oContract3 = New clRowIdentifier(DataExplorer.SelectedItem.Owner, DataExplorer.SelectedItem.Owner, xtbl.PR.Table)
        End Select
        If oContract3 Is Nothing Then
            ShowHint(_T("Bitte wählen Sie ein Produkt, eine Beteiligung oder einen Vertrag aus."))
            Exit Sub
        End If
        Call New frmCustomFormDialog(DataBlock, "Crypto_Smartcontract", _T("Werkzeuge für Smartcontract / TokenSale")) _
            .ShowAndFill(
                         oContract3,
                         False, Nothing, GetRunningMainForm
                        )
        ' After the form call, the current selection is reselected.
        DataExplorer.ReselectItem()
    End Sub
    Public Sub mnuHelpLicense(sender As Object)
        Try
            ' Any error from the license dialog is ignored without a message.
            Call (New frmShowLicense).ShowDialog(Me)
        Catch ex As Exception
            Call SilentlyIgnoreException(ex)
        End Try
    End Sub

    Public Sub mnuDuplikate(sender As Object)
        Try
            Use(New frmCustomFormDialog(DataBlock, "Dubletten_Suche", _T("Dublettenprüfung"))) _
                .ShowAndFill(DataExplorer.ActiveTab.SelectedItem)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub mnuAlleFensterAufAktuellenBildschirmHolen(sender As Object)
        Call New MoveAllWindowsToMainFormMonitor().Execute()
    End Sub

    Public Sub mnuKirchensteuermerkmale(sender As Object)
        Call frmKiStaMManager.Show()
    End Sub

    Public Sub mnuTransparenzregister(sender As Object)

        ' Requires exactly one stored web setting in the Transparenzregister category. Zero or
        ' several only give a hint.
        Select Case clSettings.clWebSettings.GetWebSettingsOfCategory("Transparenzregister").Count


            Case 0
                ShowHint(_T("Es wurden keine Zugangsdaten für die Einsichtnahme in das Transparenzregister gefunden."))
                Exit Sub

            Case 1
                Call New frmCustomFormDialog(DataBlock, "Zusatzfunktionen_Transparenzregister", _T("Einsicht in das Transparenzregister"), IconName:="transparencyregister").ShowAndFill(DataExplorer.ActiveTab.SelectedItem)

            Case Else
                ShowHint(_T("Es wurden mehrere Zugangsdaten für die Einsichtnahme in das Transparenzregister hinterlegt. Es darf allerdings nur ein aktiver Zugang erfasst werden."))
                Exit Sub

        End Select

    End Sub

    Public Sub mnuZugangsdatenBzst(sender As Object)
        clKiStAMManager.ShowConfiguration()
    End Sub

    ''' <summary>
    ''' The Boolean passed to DoPrintAndPreview and DoPrintReport selects preview (True) or direct
    ''' printing (False).
    ''' </summary>
    Public Sub mnuFilePrint(sender As Object)
        DoPrintAndPreview(False)
    End Sub

    Public Sub mnuFilePrintPreview(sender As Object)
        DoPrintAndPreview(True)
    End Sub

    Public Sub mnuPrintReport(sender As Object)
        DoPrintReport(False)
    End Sub

    Public Sub mnuPrintPreview(sender As Object)
        DoPrintReport(True)
    End Sub

    ''' <summary>
    ''' Opens the bank import form modally and acts only on OK. The import id comes from the first
    ''' cell of the selected row in "Liste". The accounting mandator type comes from its combo box.
    ''' Either stays Nothing if the form data lacks that key.
    ''' </summary>
    Public Sub mnuIOImportAssign(sender As Object)
        Try
            Dim oFrmCustomForm As New frmCustomFormDialog(DataBlock, "Custom_BankImport", _T("Buchungen zuweisen"), bModal:=True)
            Dim oResult As DialogResult = oFrmCustomForm.ShowAndFill(DataExplorer.ActiveTab.SelectedItem, True)
            If oResult = DialogResult.OK Then
                oFrmCustomForm.GetControlData()

                Dim strImportDataId As String = Nothing
                Dim strAccountingMandator As String = Nothing

                If oFrmCustomForm.GetControlData.ContainsKey("Liste") Then
                    strImportDataId = MakeText(TryCast(oFrmCustomForm.GetControlData()("Liste"), DataGridViewRow).Cells(0).Value)
                End If

                If oFrmCustomForm.GetControlData.ContainsKey("cboAccountingMandatorType") Then
                    strAccountingMandator = TryCast(oFrmCustomForm.GetControlData()("cboAccountingMandatorType"), String)
                End If

                ' When either multi-product import setting is on and the mandator type is not
                ' "23", the import id is replaced by the first DOM result for that id. A Nothing
                ' type also compares unequal to "23" here.
                If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value OrElse Settings.DBProps.ImportAssignForMultipleProductsAtOnceOnly.Value Then
                    If strAccountingMandator <> "23" Then
                        strImportDataId = MakeText(DataBlock.GetDom("21999", enDOMFunction.DOMFirst, "2162A," & strImportDataId))
                    End If
                End If

                ' GetMainForm?.Form passes Nothing as the owner when no main form is running.
                frmImportAssign.StartDialog(GetMainForm?.Form, strImportDataId, strAccountingMandator)

            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub mnuExportReceipt(sender As Object)
        Try
            Use(New frmCustomFormDialog(DataBlock, "Custom_Belege", _T("Belege exportieren"))) _
                .ShowAndFill(DataExplorer.ActiveTab.SelectedItem, True)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    Public Sub mnuExportEvent(sender As Object)
        Try
            Use(New frmCustomFormDialog(DataBlock, "Zusatzfunktionen_EreignisExport", _T("Ereignisse exportieren"))) _
                .ShowAndFill(Nothing, True)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the quick-contact recipient in this order. A VT row resolves to the customer whose
    ''' id is in its field 20610. A BN row's own key is used as a KU id. KU, BE and AD rows are used
    ''' directly. Failing all of these, the root-level item is used if it belongs to one of those
    ''' three tables.
    ''' </summary>
    Public Sub mnuExtrasSchnellKontakt(sender As Object)
        If DataExplorer.ActiveTab.SelectedItem Is Nothing Then Exit Sub
        Try
            If IsOneOf(DataExplorer.ActiveTab.SelectedItem.Table, xtbl.VT.Table) Then
                Use(New frmCustomFormDialog(DataBlock, "Schnellkontakt_Allgemein", _T("Schnellkontakt"), IconName:="writemail")) _
                    .ShowAndFill(New clRowIdentifier((DataExplorer.DataBlock.GetRow(DataExplorer.ActiveTab.SelectedItem)).FieldData("20610").ValueString, xtbl.KU.Table), True)
            ElseIf IsOneOf(DataExplorer.ActiveTab.SelectedItem.Table, xtbl.BN.Table) Then
                Use(New frmCustomFormDialog(DataBlock, "Schnellkontakt_Allgemein", _T("Schnellkontakt"), IconName:="writemail")) _
                    .ShowAndFill(New clRowIdentifier(DataExplorer.ActiveTab.SelectedItem.Key, xtbl.KU.Table), True)
            ElseIf IsOneOf(DataExplorer.ActiveTab.SelectedItem.Table, xtbl.KU.Table, xtbl.BE.Table, xtbl.AD.Table) Then
                Use(New frmCustomFormDialog(DataBlock, "Schnellkontakt_Allgemein", _T("Schnellkontakt"), IconName:="writemail")) _
                    .ShowAndFill(DataExplorer.ActiveTab.SelectedItem, True)
            ElseIf IsOneOf(DataExplorer.ActiveTab.SelectedRootLevelItem.Table, xtbl.KU.Table, xtbl.BE.Table, xtbl.AD.Table) Then
                Use(New frmCustomFormDialog(DataBlock, "Schnellkontakt_Allgemein", _T("Schnellkontakt"), IconName:="writemail")) _
                    .ShowAndFill(DataExplorer.ActiveTab.SelectedRootLevelItem, True)
            Else
                ShowInfo(_T("Schnellkontakt"), _T("Bitte wählen Sie einen gültigen Empfänger aus."))
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try

    End Sub

    Public Sub mnuExtrasCases(sender As Object)
        If DataExplorer.ActiveTab.SelectedItem Is Nothing Then Exit Sub
        Try
            ' Keeps a single Case_Manager window. An existing one is brought to the front if
            ' visible, and the handler returns. Errors while inspecting any one form are ignored
            ' so the search can continue.
            For Each oForm In FindForms(Of frmCustomFormDialog)(True, True)
                Try
                    If oForm.CustomForm = "Case_Manager" Then
                        If oForm.Visible Then oForm.BringToFront()

                        Exit Sub

                    End If
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            Next

            ' The new case manager works on a clone of the form's data block, made with the
            ' UniqueIDs flag, rather than on the shared block.
            Use(New frmCustomFormDialog(DataBlock.Clone("mnuExtrasCases", clDataBlock.enCloneFlags.UniqueIDs, False), "Case_Manager", _T("Vorgangsliste"), IconName:="kanban")) _
                .ShowAndFill(DataExplorer.SelectedItem())
        Catch ex As Exception
            ShowError(ex)
        End Try

    End Sub
    Public Sub mnuExtrasPackages(sender As Object)
        Dim oDlg As New frmSoftwareModulePackages(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuExtrasPackages"))
        Call oDlg.ShowWithPos()
    End Sub

    Public Sub mnuSupportTicketNew(sender As Object)
        ' Opens the ticket list in "AddNew" mode. The next handler opens the same list non-modally
        ' without that mode.
        Use(New frmCustomFormDialog(DataBlock, "Ticket_Liste", _T("Ticket-System"), "AddNew", False, False, SoftwareIconName)).ShowAndFill()
    End Sub
    Public Sub mnuSupportTicketList(sender As Object)
        Use(New frmCustomFormDialog(DataBlock, "Ticket_Liste", _T("Ticket-System"), bModal:=False, IconName:=SoftwareIconName)).ShowAndFill()
    End Sub

    ''' <summary>
    ''' Each search handler uses a fresh data block and restricts mnuSearch to a single table id.
    ''' </summary>
    Public Sub mnuSearchCustomer(sender As Object)
        mnuSearch(DataBlock.DataEngine.GetNewDataBlock("frmMain:btnQuickFind", False), {"10"})
    End Sub
    Public Sub mnuSearchCarer(sender As Object)
        mnuSearch(DataBlock.DataEngine.GetNewDataBlock("frmMain:btnQuickFind", False), {"50"})
    End Sub
    Public Sub mnuSearchEvent(sender As Object)
        mnuSearch(DataBlock.DataEngine.GetNewDataBlock("frmMain:btnQuickFind", False), {"7C"})
    End Sub
    Public Sub mnuSearchPerson(sender As Object)
        mnuSearch(DataBlock.DataEngine.GetNewDataBlock("frmMain:btnQuickFind", False), {"B0"})
    End Sub
    Public Sub mnuSearchProspect(sender As Object)
        mnuSearch(DataBlock.DataEngine.GetNewDataBlock("frmMain:btnQuickFind", False), {"13"})
    End Sub

    Public Sub StartProvPayOut(strAccountingMandator As String)
        Try
            ' Gets the payout form for the given accounting mandator and sets its unique ID to the
            ' MN row of Settings.UID before showing it.
            Dim oFrmProvPayOut As frmProvPayOut = frmProvPayOut.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuReportProvPayOut_Click"), strAccountingMandator)
            oFrmProvPayOut.DataBlock.SetUniqueID(New clRowIdentifier(Settings.UID, xtbl.MN.Table))
            oFrmProvPayOut.ShowWithPos()

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Works only with the new provision booking system. The filter takes the optional transaction
    ''' and distributor, which may be Nothing, plus the last date of the current calculation term.
    ''' </summary>
    Public Sub StartProvBooking(Optional nTransaction As Integer? = Nothing, Optional strDistributorID As String = Nothing)
        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            Dim oFrmProvBooking As frmProvBooking = frmProvBooking.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuProvBooking_Click"))
            oFrmProvBooking.SetFilter(nTransaction, CurrentCalcTerm.LastDate, strDistributorID)
            oFrmProvBooking.ShowWithPos()
            Exit Sub
        End If
        ShowHint(_T("Diese Funktion steht nur bei der Verwendung des neuen Provisionsbuchungssystems zur Verfügung."))
    End Sub

    Public Sub mnuReportSollstellung_Help(Optional strOwner As String = Nothing, Optional bAllowMultiSelect As Boolean = False)

        Dim oRepFrm As frmZahlungsVerkehr

        ' Without an owner, the mandators must come from the multi-select chooser. If
        ' bAllowMultiSelect is False, arrID stays Nothing, so the handler shows the
        ' missing-selection message and exits.
        If IsEmpty(strOwner) Then
            Dim arrID() As String = Nothing

            If bAllowMultiSelect Then
                Dim bASelectA As New frmChooseAccountingMandator(DataBlock, Nothing)
                bASelectA.AllowMultiSelect = True
                bASelectA.ShowOpenSolltransactionCount = True
                If bASelectA.ShowDialog = DialogResult.OK Then

                    arrID = bASelectA.SelectedAccountingMandators.Select(Function(oID) oID.Key).ToArray
                End If
            End If
            If arrID Is Nothing OrElse arrID.Length = 0 Then
                ShowInfo(_T("Fehlende Auswahl eines Buchhaltungsmandanten"),
                         _T("Es wurde kein Buchhaltungsmandant ausgewählt. Um den gewünschten Menüpunkt aufzurufen, ist es aber zwingend erforderlich einen Buchhaltungsmandanten zu wählen."))
                Exit Sub
            End If
            ' The first selected mandator becomes the form's row, and the full selection is passed
            ' alongside it.
            oRepFrm = New frmZahlungsVerkehr(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuReportSollstellung_Help"), New clRowIdentifier(arrID(0), xtbl.MN.Table), arrID)
        Else
            oRepFrm = New frmZahlungsVerkehr(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuReportSollstellung_Help"), New clRowIdentifier(strOwner, xtbl.MN.Table))
        End If
        oRepFrm.RunDialog()

    End Sub

    Public Sub SetCalcterm()
        ' The term from the input box, with the current term as its starting value, becomes the
        ' new current calculation term.
        SetCurrentCalcTerm(frmCalcTermInput.ShowInputBox(CurrentCalcTerm, True).Term)
    End Sub

End Class
