' Menu handlers of the main data explorer form open dialogs, frames and imports, each usually on a
' fresh data block that the data engine tags with "frmMain:" plus the handler's name. The
' open-items handler is the longest: it gathers the chosen transactions, settles one execution
' date with the user, builds the target transactions and opens one payment dialog per owner. Bank
' import, settings and complaints need user choices, a lock or a right before they act. Button
' choices come back as integer ids: the handler assigns each id to an option and then tests the
' returned value against it.
Imports eAgentur.Net.Tools
Imports eAgentur.Net.Tools.TaskDialog
Imports mimevel.eric

Partial Public Class frmDataExplorerForm
    Inherits frmManagedForm
    Implements IMessageFilter

#Region "Menu Buttons"

    ''' <summary>
    ''' Ruft den Dialog für die Offenen Posten auf
    ''' </summary>
    Public Sub mnuOffenePosten(ByVal sender As Object)

        ' Both Using blocks dispose the block and the selection dialog on every exit path,
        ' including the early Exit Sub returns inside.
        Using oDataBlock As clDataBlock = Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuOffenePosten), True)
            Using FormOposAuswahl As New frmOposAuswahl(oDataBlock)
                ' Work continues only if the dialog ends with OK and at least one transaction was
                ' picked; the current explorer selection is passed in as the starting item.
                If FormOposAuswahl.RunDialog(Me, True, False, DataExplorer.ActiveTab.SelectedItem, Nothing) = DialogResult.OK AndAlso FormOposAuswahl.DataTrans.Count > 0 Then
                    ' Collects each distinct due date of the picked transactions, skipping those
                    ' with no due date, and sorts them ascending, so later buttons appear in date
                    ' order.
                    Dim arrDistinctDates As DateTime() = (
                        From oOposTrans As clOposTransaction In FormOposAuswahl.DataTrans
                        Where oOposTrans.DueDate.HasValue
                        Select oOposTrans.DueDate.Value
                        Distinct
                            ).Order.ToArray
                    ' The date branches below either set this value or return early; it stays
                    ' Nothing only if a date prompt gives no value.
                    Dim dtmADate As DateTime? = Nothing
                    ' No picked transaction carries a due date, so the user must enter the
                    ' execution date.
                    If arrDistinctDates.Length = 0 Then
                        dtmADate = clOpos.AskDueDate
                    ElseIf arrDistinctDates.Length = 1 Then
                        dtmADate = arrDistinctDates(0)
                        ' Only the date parts are compared, so a due date of today counts as
                        ' current and skips this warning.
                        If dtmADate.Value.Date < Date.Today Then
                            ' Buttons 1000, 2000 and 3000 mean new date, keep date and cancel; the
                            ' handler tests the result against those ids.
                            Dim intR = ShowInfo(_T("Ausführungsdatum in der Vergangenheit"),
                                                _TF("Das Ausführungsdatum {0:d}, das sich aus dem Fälligkeitsdatum der offenen Posten ableitet, liegt in der Vergangenheit. Soll ein neues Datum ausgewählt oder das gesetzte verwendet werden?", dtmADate.Value),
                                                Options:={_Option("Neues Datum wählen", 1000),
                                                         _Option("Bisheriges Datum verwenden", 2000),
                                                         _Option("Abbrechen", 3000)})
                            If intR = 3000 Then Exit Sub

                            ' With 2000 the past date is kept as it is and no further prompt
                            ' appears.
                            If intR = 1000 Then
                                dtmADate = clOpos.AskDueDate()
                            End If
                        Else
                            ' A current or future single date is passed to AskDueDate as its
                            ' starting value.
                            dtmADate = clOpos.AskDueDate(dtmADate)
                        End If
                    Else
                        ' mehr als ein Fälligkeitsdatum ausgewählt
                        Dim colChoicesDate As New Dictionary(Of Integer, Date)
                        ' Both dictionaries share the button id as key: dates map ids to values,
                        ' texts feed the option list.
                        Dim colChoicesText As New Dictionary(Of Integer, String)
                        ' Ids step by 1000; for three distinct dates the dates get 1000, 2000 and
                        ' 3000, "other date" gets 4000 and cancel gets 5000.
                        Dim intB = 1000
                        For Each dtmDate As Date In arrDistinctDates
                            colChoicesDate.Add(intB, dtmDate)
                            colChoicesText.Add(intB, dtmDate.ToString("d"))
                            intB += 1000
                        Next
                        ' Records the id of the free-date button before the counter moves on,
                        ' because that id depends on how many dates came before it.
                        Dim intNewDateB = intB
                        colChoicesText.Add(intB, _T("Abweichendes Ausführungsdatum"))
                        intB += 1000
                        Dim intCancelB = intB
                        colChoicesText.Add(intB, _T("Abbrechen"))

                        Dim colOptions As New List(Of String)
                        ' Dictionary enumeration yields the entries in insertion order here, so
                        ' the buttons keep the date order followed by the two fixed choices.
                        For Each colChoice In colChoicesText
                            colOptions.Add(_Option(colChoice.Value, colChoice.Key))
                        Next

                        Dim intR = ShowInfo(_T("Unterschiedliche Fälligkeitsdaten"),
                                            _T("In den gewählten offenen Posten sind unterschiedliche Fälligkeitsdaten hinterlegt." & vbCrLf & "Welches Datum soll als Ausführungsdatum für den Zahlungsverkehr verwendet werden?"),
                                            Options:=colOptions.ToArray)
                        If intR = intCancelB Then
                            Exit Sub
                        Else
                            ' Any result other than cancel or the free-date id is one of the date
                            ' ids, so the lookup below finds a date for it.
                            If intR = intNewDateB Then
                                dtmADate = clOpos.AskDueDate()
                            Else
                                dtmADate = colChoicesDate(intR)
                            End If
                        End If

                    End If

                    ' Stops when a date prompt gave no value, before any transactions are created.
                    If Not dtmADate.HasValue Then Exit Sub

                    ' Collects per-transaction failures, so the valid ones can still be created
                    ' and the faulty ones listed afterwards.
                    Dim oError As New clMassError(Of clOposTransaction)
                    ' Returns the successfully created transactions; an empty array together with
                    ' errors means nothing usable was produced.
                    Dim arrSB = clSollTransactionSet.CreateSollTrans(oDataBlock, Me, oError,
                                                                     dtmADate.Value, FormOposAuswahl.DataTrans)
                    ' The message wording depends on how many valid records survived: none, one,
                    ' or a count.
                    If oError.HasErrors Then
                        Dim strM As String = ""
                        If arrSB.Length = 0 Then
                            strM = _T("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten. Es wurden keine gültigen Daten erzeugt.")
                        ElseIf arrSB.Length = 1 Then
                            strM = _T("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten. Es wurde nur ein gültiger Datensatz erzeugt.")
                        Else
                            strM = _TF("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten. Es wurden {0} gültigen Daten erzeugt.", arrSB.Length)
                        End If
                        ' Button 1000 opens the error list for the chosen date; closing the
                        ' message does nothing more.
                        If ShowInfo(_T("Zahlungsverkehr"), strM, Options:={_Option("Fehlerliste anzeigen", 1000), _Option("Dialog schließen", 2000)}) = 1000 Then
                            clSollTransactionWorker.ShowErrors(DataBlock, Me, dtmADate.Value, oError)
                        End If

                        ' Even after errors, the valid records still get their payment dialogs.
                        If arrSB.Length > 0 Then
                            ' Opens one payment dialog per distinct owner, keyed on that owner in
                            ' the MN table, so two records of the same owner share one dialog.
                            For Each strOwner As String In (From oSB As clSollTransaction In arrSB
                                                            Select oSB.Owner).Distinct

                                Dim FormZahlungsVerkehr As New frmZahlungsVerkehr(DataBlock, New clRowIdentifier(strOwner, xtbl.MN.Table))
                                FormZahlungsVerkehr.RunDialog(dtmADate)
                            Next
                        End If
                    ElseIf arrSB.Length > 0 Then
                        ' Same per-owner loop as the error branch, used when creation ran without
                        ' errors.
                        For Each strOwner As String In (From oSB As clSollTransaction In arrSB
                                                        Select oSB.Owner).Distinct

                            Dim FormZahlungsVerkehr As New frmZahlungsVerkehr(DataBlock, New clRowIdentifier(strOwner, xtbl.MN.Table))
                            FormZahlungsVerkehr.RunDialog(dtmADate)
                        Next
                    Else
                        ' No errors but also no records: the user only gets a short hint.
                        ShowHint(_T("Die Aktion war nicht erfolgreich"))
                    End If
                End If
                ' Leaves before the Using blocks end, so both objects are disposed at this point.
                Exit Sub

            End Using
        End Using

    End Sub
#End Region

#Region "Menü Extras"

    ''' <summary>
    ''' Opening the settings dialog takes a session lock first, so only one holder can open it at a
    ''' time.
    ''' </summary>
    Public Sub mnuExtrasSettings(ByVal sender As Object)

        Dim objLA = mdGlobals.SessionInfo.CreateLockAction(DataBlock.GetDataEngine,
                                                           clSessionInfo.enLockAction.enSetSettings, Settings.UID, "")
        ' The lock call's result decides whether to continue; on False the warning comes from the
        ' lock object itself.
        Dim objR = objLA.LockAction(8)
        If objR = False Then
            objLA.ShowWarnMessage()
            ' Returns before the Try, so a lock that was never obtained is never released.
            Exit Sub
        End If
        Try


            Dim FormSettings As New frmSettings(Me.DataBlock)

            FormSettings.ShowDialogWithPos(Me)

        Catch ex As Exception
            ShowError(ex)
        Finally
            ' Finally releases the lock even when building or showing the dialog throws.
            objLA.ReleaseAction()
        End Try

    End Sub

    Public Sub mnuUserSetting(sender As Object)
        ' Shows a custom form bound to the logged-on user's row in the US table.
        Dim FormBenutzerEinstellung As New frmCustomFormDialog(DataBlock, "Benutzer_Individual", "Benutzereinstellungen", "", True, False, mdGlobals.SoftwareIconName)

        FormBenutzerEinstellung.ShowAndFill(New clRowIdentifier(mdGlobals.User.LogonUserID, xtbl.US.Table))

    End Sub

    Public Sub mnuEditCampaign(ByVal sender As Object)

        ' GetInstance receives a freshly tagged data block; the With block only calls ShowWithPos
        ' on the returned frame.
        With frmFrameCampaign.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuEditCampaign)))
            .ShowWithPos()
        End With

    End Sub

    Public Sub mnuExtrasCustomizeFormDesigner(ByVal sender As Object)

        StartCFDesigner()

    End Sub

    Public Sub mnuExtrasCustomizeProcess(ByVal sender As Object)

        With frmFrameProzesse.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuExtrasCustomizeProcess)))
            .ShowWithPos()
        End With

    End Sub

    Public Sub mnuReportEdit(ByVal sender As Object)

        With frmFrameBerichtsdesigner.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuReportEdit)))
            .ShowWithPos()
        End With

    End Sub

    Public Sub mnuFileProduct(ByVal sender As Object)

        With frmFrameFirmaProdukt.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuFileProduct)))
            ' The same frame class serves products and companies; only the first argument differs
            ' from the company handler ("21" here, "23" there).
            .ShowWithPos("21", -1)
        End With

    End Sub

    Public Sub mnuFileCompany(ByVal sender As Object)

        With frmFrameFirmaProdukt.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuFileCompany)))
            .ShowWithPos("23", -1)
        End With

    End Sub

    Public Sub mnuCalcTerm(ByVal sender As Object)

        SetCalcterm()

    End Sub

    Public Sub mnuIOSynchronisieren(ByVal sender As Object)
        ' Sync opens if at least one of the two sync configurations is valid; the hint appears
        ' only when both are missing.
        If Not clSyncSystem.HasValidJavaStack AndAlso Not clSyncSystem.HasValidMimevelLiveSync() Then
            ShowInfo(_T("Synchronisation"), _T("Die Synchronisation kann ohne korrekte Konfiguration der Synchronisationseinstellungen nicht durchgeführt werden. Bitte hinterlegen Sie die Daten im Einstellungsdialog."))
        Else
            Dim FormSync As New frmSync(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuIOSynchronisieren), True))
            FormSync.ShowWithPos()
        End If
    End Sub

    Public Sub mnuIOImportTransactions(sender As Object)

        ' The same import window serves transactions, customers and all data; the enum argument
        ' picks the import type.
        With frmImport.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock($"frmMain:{NameOf(mnuIOImportTransactions)}", True))
            .ShowImport(frmImport.enImportType.enBuchungen, Me)
        End With

    End Sub

    Public Sub mnuIOImportBank(sender As Object)

        ' The three texts explain how to set up the bank import; they are shown when no target
        ' table exists and again when the import reports a negative result.
        Dim strBankLine1 = _T("Der Import von Buchungen direkt von ihrer Bank ist derzeit nicht eingerichtet.")
        ' Passes a short text and a longer alternative to _T.
        Dim strBankLine2 = _T("Für die direkte Übertragung der Bankbuchungen benötigen Sie einen HBCI/FinTS-Key (Schlüsseldatei) von ihrer Bank.",
                                 "Für die direkte Übertragung der Bankbuchungen benötigen Sie einen HBCI/FinTS-Key (Schlüsseldatei) von ihrer Bank. Im Idealfall beantragen Sie für diese Software eine getrennte Kennung die nur die Berechtigung zum Abholen der Umsatzdaten verfügt.")
        Dim strBankLine3 = _T("Die Einrichtung des Zugangs muss von mimevel durchgeführt werden, bitte wenden Sie sich an Ihren Supportmitarbeiter.",
                                 "Die Einrichtung des Zugangs muss von Beispielsoft durchgeführt werden, bitte wenden Sie sich an Ihren Supportmitarbeiter. Die Schlüsseldatei können wir gerne für Sie erzeugen, Sie müssen lediglich den entsprechenden Zugang bei ihrer Bank anfordern.")

        ' An empty list means bank import is not set up, so only the setup explanation is shown.
        Dim colTables = clFinTSQuery.GetPossibleAccountingTargetTablesForBankImport(Me.DataBlock)

        If colTables.Count = 0 Then
            ShowHint($"{strBankLine1}{vbNewLine}{vbNewLine}{strBankLine2}{vbNewLine}{vbNewLine}{strBankLine3}")
            Exit Sub
        End If

        ' Stays Nothing unless the user limits the run to one table's owners; the import call gets
        ' Nothing in that case.
        Dim arrBuchhalter As String() = Nothing


        ' With exactly the single table "21" there is nothing to choose, so a plain yes or no is
        ' enough; with 2000 the handler returns.
        If colTables.Count = 1 AndAlso colTables(0) = "21" Then

            Dim intR = ShowInfo(_T("Bankrundruf starten"), _T("Möchten Sie einen kompletten Bankrundruf starten?"),
                                           Options:={_Option("Ja", 1000),
                                                   _Option("Nein", 2000)})

            If intR = 2000 Then
                Exit Sub
            End If

        Else

            Dim colOpts As New List(Of String)


            ' Button 1000 means all owners, 2000 means cancel, and table buttons start at 3000.
            colOpts.Add(_Option("Ja, für alle Buchhaltungsmandanten", 1000))
            Dim intTBid As Integer = 3000
            Dim colTB As New Dictionary(Of Integer, String)
            For Each strTable In colTables
                ' Builds the option text by hand in the form text|id; with two tables the buttons
                ' are 3000 and 4000, and colTB maps each id back to its table.
                colOpts.Add(_TF("Ja, für alle {0}|", _T(TableMap(strTable).FriendlyName)) & intTBid)
                colTB.Add(intTBid, strTable)
                intTBid += 1000
            Next
            colOpts.Add(_Option("Abbrechen", 2000))
            Dim intC = ShowInfo(_T("Bankrundruf starten"), _T("Möchten Sie einen kompletten Bankrundruf starten?"),
                                               Options:=colOpts.ToArray)
            If intC = 2000 Then
                Exit Sub
            ElseIf intC > 2000 Then
                ' Limits the run to the owners the rights manager allows for that table; an empty
                ' result stops the import with a hint.
                arrBuchhalter = mdGlobals.RightsManager.GetAllowedAccountingOwners(DataBlock, colTB(intC))
                If arrBuchhalter.Length = 0 Then
                    ShowHint(_T("Es wurden keine passenden Buchhaltungsmandanten gefunden."))
                    Exit Sub
                End If
            Else
                ' alle Buchhalter
            End If

        End If

        Try
            ' Result above zero: that many bookings were imported; zero: nothing new; negative:
            ' the setup explanation is shown again.
            Dim intImportiert = clFinTSQuery.RunBankImport(Me.DataBlock, Me, arrBuchhalter)
            If intImportiert > 0 Then
                ShowInfo(_T("Import der Bankbuchungen erfolgreich"),
                         _TF("Es wurden {0} Buchungen von der Bank abgeholt und importiert.", intImportiert.ToString))
            ElseIf intImportiert = 0 Then
                ShowInfo(_T("Import der Bankbuchungen"),
                         _T("Es sind keine neuen Buchungen vorhanden."))
            Else
                ShowInfo(_T("Import der Bankbuchungen"),
                         strBankLine1, strBankLine2, strBankLine3)
            End If
        Catch ex As Exception
            ' Any exception from the import is shown with a note that the run failed.
            ShowError(ex, _T("Der Rundruf ist fehlgeschlagen."))
        End Try
    End Sub

    Public Sub mnuIOImportKunden(ByVal sender As Object)

        With frmImport.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuIOImportKunden), True))
            .ShowImport(frmImport.enImportType.enKundeVertrag, Me)
        End With

    End Sub

    Public Sub mnuIOImportAllData(ByVal sender As Object)

        With frmImport.GetInstance(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:" & NameOf(mnuIOImportAllData), True))
            .ShowImport(frmImport.enImportType.enAllTables, Me)
        End With

    End Sub

    Public Sub mnuIOImportDalmeRiaData(sender As Object)

        ' Using disposes the dialog once its modal display returns.
        Using CustomForm As New frmCustomFormDialog(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:ImportTemplates", True),
                                                    "Import_DalmeRiaReportingData", _T("Stammdatenimport"), "", False, False, "importdata")
            CustomForm.ShowDialogWithPos(Me)
        End Using

    End Sub

    Public Sub mnuImportTemplates(sender As Object)
        mnuImportTemplatesCoreData(sender)
    End Sub

    Public Sub mnuReportingConfigDataImportTemplatesCoreData(sender As Object)
        mnuImportTemplatesCoreData(sender)
    End Sub

    Public Sub mnuImportTemplatesCoreData(sender As Object)
        Dim strHead = _T("Importvorlagen - Stammdaten")
        Dim strText = _T("Welche Importvorlage soll geöffnet werden ?")


        ' Each button string carries its result id after a "|"; the Select Case below tests for
        ' exactly these ids.
        Dim arrOptions() As String = {
                    _T("Vorlage für Gesellschaften") & "|1000",
                    _T("Vorlage für Produkte") & "|2000",
                    _T("Abbrechen") & "|9000"
        }

        Dim intR = mdTools.ShowInfo(Nothing, strHead, strText, buttons:=arrOptions)

        ' 9000 and any other result do nothing.
        Select Case intR
            Case 1000 : OpenTemplateFile("Import_Gesellschaft_Stammdaten")
            Case 2000 : OpenTemplateFile("Import_Produkt_Stammdaten")

            Case 9000
                'abbrechen
        End Select
    End Sub

    Public Sub mnuSettingsProvTest(sender As Object)
        ' Both test handlers use the same instance getter; only the run type passed to Show
        ' differs.
        frmProvTest.GetInstance(DataBlock).Show(frmProvTest.enRunType.enProvCalc, Me)
    End Sub

    Public Sub mnuSettingsSollstellungTest(sender As Object)
        frmProvTest.GetInstance(DataBlock).Show(frmProvTest.enRunType.enSollstellung, Me)
    End Sub

    Public Sub mnuExtrasAdditionalFunctions(ByVal sender As Object)

        frmAdditionalFunctions.GetInstance(Me.DataBlock).ShowWithPos()

    End Sub

    Public Sub mnuExtrasUpdate(ByVal sender As Object)
        ' Only users with the admin right may open the update dialog; everyone else gets an info
        ' message.
        If mdGlobals.RightsManager.CheckRight("RightAdmin") Then
            Dim FormeXUpdate As New frmExeUpdate(Me.DataBlock)
            FormeXUpdate.ShowDialogWithPos(Me)
        Else
            ShowInfo(_T("Update durchführen"), _T("Das Update darf nur von Administratoren ausgeführt werden."))
        End If

    End Sub

    Public Sub mnuHelpAbout(sender As Object)
        ' The splash is opened as an about box with no progress display.
        Dim FormSplash As New frmSplash(True)
        FormSplash.Progress = Nothing
        ' Once the splash is visible, RunFuncAsync waits 3000 ms and then hides it through
        ' BeginInvoke on this form, so HideAfterLogin runs on the thread that owns the windows.
        AddHandler FormSplash.Shown, Sub()
                                         RunFuncAsync(
                                             Sub()
                                                 Call Threading.Thread.Sleep(3000)
                                                 Me.BeginInvoke(Sub() FormSplash.HideAfterLogin())
                                             End Sub)
                                     End Sub
        ' ShowDialog blocks until the delayed hide closes the splash.
        FormSplash.ShowDialog()
    End Sub

    Public Sub mnuExtrasQueryDesigner(sender As Object)
        Try

            ' A database setting chooses between the new SQL designer and the older query
            ' designer; both get their own tagged data block.
            If Settings.DBProps.UseNewQueryDesigner.Value Then
                Call New frmSqlDesigner(Me.DataBlock.GetDataEngine.GetNewDataBlock($"frmMain:{NameOf(mnuExtrasQueryDesigner)}", True)).Show()
            Else
                Dim FormQueryDesigner As New frmQueryDesigner(Me.DataBlock.GetDataEngine.GetNewDataBlock($"frmMain:{NameOf(mnuExtrasQueryDesigner)}", True))

                FormQueryDesigner.ShowWithPos()
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

#Region "Menü Events"
    Public Sub mnuExtrasBeschwerdebuch(ByRef sender As Object)
        Try

            ' The central-events setting picks both the form layout used here and the right
            ' checked later in SaveComplaints.
            Dim FormBeschwerdeAllgemein As New frmCustomFormDialog(Me.DataBlock, If(Settings.DBProps.UseCentralEvents.Value, "Complaints_General", "Beschwerdebuch_Allgemein"), _T("Beschwerdebuch"), "", True, False, mdGlobals.SoftwareIconName)

            ' Saving is handled when the form closes, not by the form itself.
            AddHandler FormBeschwerdeAllgemein.FormClosed, AddressOf SaveComplaints

            FormBeschwerdeAllgemein.ShowAndFill(DataExplorer.SelectedItem, False, Nothing, Me)

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub SaveComplaints(ByVal sender As Object, ByVal e As FormClosedEventArgs)

        ' Nothing is saved unless the user may save to the table tied to the same setting,
        ' whatever the dialog result.
        If mdGlobals.RightsManager.CheckRightSaveAllow(If(Settings.DBProps.UseCentralEvents.Value, "72", "7T")) Then

            Dim Form As frmCustomFormDialog = CType(sender, frmCustomFormDialog)

            ' OK saves directly; any other close asks first, but only if the form has unsaved
            ' changes and the setting does not discard them silently, and only a result of 1000
            ' saves.
            If Form.DialogResult = DialogResult.OK Then
                Form.Save()
            ElseIf Form.moCF.IsDirty AndAlso Not Settings.DBProps.DiscardWithoutQuestion.Value AndAlso ShowInfo(_T("Ungespeicherte Änderungen"), _T("Die Daten sind nicht gespeichert, soll jetzt gespeichert werden?"), Options:={_T("Ja"), _T("Nein")}) = 1000 Then
                Form.Save()
            End If

        End If
    End Sub

#End Region

#Region "Menü Help"

    Public Sub mnuExtrasLicense(sender As Object)
        Try
            frmLicense.ShowLicense()
            ' Refreshes the main window title, since the license dialog may have changed what it
            ' shows.
            SetFrmMainText()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

#Region "Menü Suche"

    Public Sub mnuQuickFind(ByVal sender As Object)
        Try
            ' This local block hides the form's DataBlock property inside this method, so the
            ' search and the custom form both work on the new block.
            Dim DataBlock As clDataBlock = Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:btnQuickFind", False)
            Dim strCF = Settings.DBProps.QuickFindCustomForm.Value
            ' With no quick-find form configured, the search covers the first table of the first
            ' real level of each explorer tab.
            If String.IsNullOrEmpty(strCF) Then
                Dim colTables As List(Of ucDataExplorer.TabDefinition) = DataExplorer.Config.Tabs
                Dim arrTables As List(Of String) = colTables.ConvertAll(Of String)(Function(t As ucDataExplorer.TabDefinition) t.RealLevels(0)(0).Table)
                Me.mnuSearch(DataBlock, arrTables.ToArray)
            Else
                Dim objF = Use(New frmCustomFormDialog(DataBlock, strCF,
                                                    _T("Suche"), ""))
                objF.ShowAndFill()
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub mnuSearch(ByVal oDataBlock As clDataBlock, ByVal arrTables() As String)
        Dim FormSearch As New frmSearch(oDataBlock, True)
        FormSearch.SearchTables = arrTables

        ' Clicking a search hit selects that row in the explorer.
        AddHandler FormSearch.ItemClicked, Sub(oRi As clRowIdentifier) DataExplorer.SelectItem(oRi)

        FormSearch.ShowWithPos(Me)
    End Sub

#End Region

#Region "Menü Berechnungen"

    Public Sub mnuCalculationsSetCalcTerm(sender As Object)
        SetCalcterm()
    End Sub

#End Region

#Region "Menü Export"

    Public Sub mnuIOExportTransactions(ByVal sender As Object)
        Dim objSB = frmStapelBuchung.CreateInstance(DataBlock, Me, Nothing)
        ' CreateInstance can return Nothing, and in that case no dialog opens.
        If objSB IsNot Nothing Then
            objSB.RunDialog(frmStapelBuchung.enStapelBuchungMode.enExport)
        End If
    End Sub

#End Region

#Region "Menü Report"

    Public Sub mnuReportStapelBuchung(ByVal sender As Object)
        Dim objSB = frmStapelBuchung.CreateInstance(DataBlock, Me, Nothing)
        If objSB IsNot Nothing Then
            objSB.RunDialog(frmStapelBuchung.enStapelBuchungMode.enNew)
        End If
    End Sub

    Public Sub mnuReportVertragsBuchungen(ByVal sender As Object)
        ' Booking search starts only when a row from one of the listed tables is selected;
        ' otherwise the user is asked to select one.
        If DataExplorer.ActiveTab.SelectedItem IsNot Nothing AndAlso IsOneOf(DataExplorer.ActiveTab.SelectedItem.Table.TableID, "80", "20", "10", "B0") Then
            Dim objSB = frmStapelBuchung.CreateInstance(DataBlock, Me, DataExplorer.ActiveTab.SelectedItem)
            If objSB IsNot Nothing Then
                objSB.RunDialog(frmStapelBuchung.enStapelBuchungMode.enSearch)
            End If
        Else
            ShowInfo(_T("Vertragsbuchungen"), _T("Bitte wählen Sie einen Vertrag, eine Beteiligung, einen Kunden oder eine Person aus."))
        End If
    End Sub

    Public Sub mnuReportAgentLedgertransactions(ByVal sender As Object)
        ' Same pattern as contract bookings, limited to the tables "50" and "B0".
        If (DataExplorer.ActiveTab.SelectedItem IsNot Nothing) AndAlso IsOneOf(DataExplorer.ActiveTab.SelectedItem.Table.TableID, "50", "B0") Then
            Dim objSB = frmStapelBuchung.CreateInstance(DataBlock, Me, DataExplorer.ActiveTab.SelectedItem)
            If objSB IsNot Nothing Then
                objSB.RunDialog(frmStapelBuchung.enStapelBuchungMode.enSearch)
            End If
        Else
            ShowInfo(_T("Vermittlerbuchungen"), _T("Bitte wählen Sie einen Vermittler oder eine Person aus."))
        End If
    End Sub

    Public Sub mnuReportStapelWerte(ByVal sender As Object)
        Dim objSB = frmStapelWerte.CreateInstance(DataBlock, Me)
        If objSB IsNot Nothing Then
            objSB.RunDialog(frmStapelWerte.enStapelBuchungMode.enNew)
        End If
    End Sub

#End Region

#Region "Fälligkeiten bearbeiten"

    Public Sub mnuPaymentPlanDueDateRun(ByVal sender As Object)
        Try
            Dim Form = Use(New frmCustomFormDialog(DataBlock, "PaymentPlan_DueDateRun",
                                                _T("Fälligstellungslauf"), "", False, False, "aufbauaktualisieren"))
            ' The due-date run form is filled from the data block's row of the MN table.
            Form.ShowAndFill(DataBlock.GetRow(xtbl.MN.Table))
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    <Obsolete>
    Public Sub mnuPaymentPlanOverview(ByVal sender As Object)
        Try

            ' Works only when the selected explorer row belongs to table "20".
            If DataExplorer.SelectedItem IsNot Nothing AndAlso DataExplorer.SelectedItem.TableID = "20" Then

                Dim oBV As New clContract(Me.DataBlock, DataExplorer.SelectedItem)
                ' A payment plan on the contract's tariff leads to the overview; otherwise the
                ' hint tells whether the tariff is missing or just has no plan.
                If oBV.GetTariffPaymentPlan IsNot Nothing Then
                    clPaymentPlanValue.ShowPaymentPlanOverview(Me.DataBlock, DataExplorer.SelectedItem)
                Else
                    If IsEmpty(oBV.Tarif) Then
                        ShowHint(_T("Es ist kein Tarif im Vertrag hinterlegt."))
                    Else
                        ShowHint(_T("Im Tarif des Vertrags ist kein Zahlungsplan hinterlegt."))
                    End If
                End If
            Else
                ShowHint(_T("Es ist kein Vertrag ausgewählt."))
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

#Region "Reiter Produkt"

    Public Sub mnuTabProduktProvision(ByVal sender As Object)
        ' Switches the explorer to the PR table.
        SelectItem(xtbl.PR.Table)
    End Sub

#End Region

#Region "Reiter Beteiligung"

#End Region
End Class
