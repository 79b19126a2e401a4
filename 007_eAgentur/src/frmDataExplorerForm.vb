Imports System.Runtime.InteropServices

Partial Public Class frmDataExplorerForm
    Inherits frmManagedForm
    Implements IMessageFilter


#Region " Declarations "

    <DllImport("user32.dll")>
    Public Shared Function WindowFromPoint(ByVal pt As Point) As IntPtr
    End Function

    Public WithEvents mctrDataExplorer As ucDataExplorer

    Public ConfigurationName As String


    Friend WithEvents mctrToolbar As ucToolbar
    Private mctrMainContainer As ToolStripContainer
    ''' <summary>
    '''     Zuletzt ausgewählter Datensatz
    ''' </summary>
    ''' <remarks></remarks>
    Private moSelectedRecord As clRowIdentifier


    Private moTimer As Timer 'Timer used to autocommit GDV changes
    Private moWVTimer As Timer
    Friend WithEvents sbStatusbar As mimevelStatusStrip

    Private moNFTimer As Timer

    Private moWiedervorlageDropdownButton As ucWiedervorlageSeitenleisteDropdownlist

    ''' <summary>
    '''  Die letzte RowID die in der Liste angeklickt wurde
    ''' </summary>
    Private mridLastTimeItemSelectedRowIdentifier As clRowIdentifier

#End Region

#Region "ShowForm"

    ''' <summary>
    '''  Benötigt für die ClickafterSave Funktion, sonst könnte man die BestehendeFunktion MeasureNew verwenden.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ShowForm As ShowFormEventHandler

    Public Event AdditionalFunctionClick As AdditionalFunctionClickEventHandler


#End Region

#Region "Saved Feuern für Permanenter TabRefresh-Timer"

    Public Event Saved As SavedEventHandler

#End Region

    ''' <summary>
    ''' Beim Aufruf des DataExplorer-Formulars wird eine Auswahl der in den Favoriten enthaltenen
    ''' Reports mit aufgelistet (wie bei einer Meldung oder Sparte zum Beispiel anzeigeformulare).
    ''' </summary>
    ''' <param name="oIdentifier"></param>
    ''' <param name="bForce"></param>
    Public Sub FillReportsList(ByVal oIdentifier As clRowIdentifier, Optional ByVal bForce As Boolean = False)
        ' VB keeps a Static local per form instance across calls. It starts at -1, and the reload
        ' check below compares it together with the tag and bForce, so a record switch or a forced
        ' call still reloads.
        Static nLastCardinalityKey As Integer = -1

        'Beim Dossier-Fenster werden keine Berichte angezeigt (#63684)
        If (oIdentifier Is Nothing) OrElse Not Actions.ContainsKey("mnuReports") Then Exit Sub
        Dim tblRE As mdFieldmap.TableMap.Entry = xtbl.RE.Table
        'Das oIdentifier Feld für die Owner eines anzeigeformulars soll den xproc bzw. klasse dieses anzeigeformulars enthalten

        Dim flReportsForIdentifier As New clSQLQueryNew.clFieldList
        Dim flReportsForIdentifierFavourites As mdFieldmap.FieldMap.Entry = FieldMap("90001") 'xprot
        Dim flReportsForIdentifierShow As mdFieldmap.FieldMap.Entry = FieldMap("90814") 'csText2

        flReportsForIdentifier.Add(tblRE.KeyField)
        flReportsForIdentifier.Add(flReportsForIdentifierFavourites)
        flReportsForIdentifier.Add(flReportsForIdentifierShow)

        Dim flReportsFilterOuter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        ' The filter is built as AND and then switched to OR. A report is listed if it matches the
        ' optional bit-flag block or the favourites subquery.
        flReportsFilterOuter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
        Dim flReportsFilterInner As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

        Dim sFavSubQuery As New clSQLQueryNew(xtbl.LK.Table, enSqlFlags.WithNoLock)
        sFavSubQuery.Fields.Add("C4805") 'targetkey
        ' The subquery selects the target keys of links owned by the logged-on user's user row,
        ' with link type 90 and the report table's default owner.
        sFavSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(User.LogonUserID, xtbl.US.Table), "C4800", "C4802", "C4801"))
        sFavSubQuery.Where.AddSimplePart("C4806", "90") ' Reportfav
        sFavSubQuery.Where.AddSimplePart("C4807", xtbl.RE.Table.DefaultOwner())

        Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        ' A link with an empty concern key applies to every table. Otherwise it must name this
        ' record's table ID.
        oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("C4803")) 'concerntKey ist leer so gilt er für alle
        oFilter.AddSimplePart("C4803", oIdentifier.Table.TableID)
        sFavSubQuery.Where.Parts.Add(oFilter)

        ' #86509: Favoriten und bisherige Listenanzeige sollen als temporäre Lösung gemischt funktionieren.
        If IsDebugFlagTrue("FEATURE_#86509_MIX_OLD_AND_NEW_REPORT_FAVOURITES", False) Then
            Dim additionalOuter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
            additionalOuter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR

            additionalOuter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 16, True))

            Select Case oIdentifier.Table.TableID
                ' MODUL Meldung
                ' nur die Reports anzeigen, die im Modul Verwaltung Favoriten als Favoriten markiert sind
                ' aber Preview anbieten für Meldung, Sparte sowie Meldungen
                Case "10" '  TID_MELDUNGEN
                    additionalOuter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 33, True)) '133

                Case "20" ' TID_POLIZZEN
                    additionalOuter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 34, True)) '134

                Case "50" ' TID_STUNDENSAETZE
                    additionalOuter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 36, True)) '136

                Case "13" ' TID_ANGEBOTE
                    additionalOuter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 40, True)) '140

                Case "80"
                    additionalOuter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("90005"), 8388640, True)) ' 8388640 = Auswahlmöglichkeit Meldedatensätze + Nachmeldung

            End Select
            flReportsFilterOuter.Parts.Add(additionalOuter)
        End If

        ' The report key field must be one of the favourite target keys returned by the subquery.
        flReportsFilterInner.AddSimpleInPart("90000", sFavSubQuery)
        flReportsFilterOuter.Parts.Add(flReportsFilterInner)

        ' The OR block is wrapped in an AND filter so that the rights condition added next
        ' restricts the whole result. Without the wrapper it would become just another OR
        ' alternative.
        Dim flReportsFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        flReportsFilter.Parts.Add(flReportsFilterOuter)

        RightsManager.AddFilterConditionToFilter(Me.DataBlock, "90", flReportsFilter)

        Dim slSort As New clSQLQueryNew.clSortList
        slSort.Add(New clSQLQueryNew.clSortList.clSortListEntry(flReportsForIdentifierFavourites, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

        Dim nCardinalityKey As Integer = -1
        ' Empties the data engine cache first so a forced reload does not return the favourites
        ' list as it was before a change.
        If bForce Then DataBlock.GetDataEngine.EmptyCache(Nothing)
        Dim oRows As clDataEngine.clGetListData = DataBlock.GetDataEngine.GetListNew(tblRE, Nothing, flReportsForIdentifier, Nothing, flReportsFilter, slSort, -1, nCardinalityKey, False)

        Dim sReportsTag As String = FormatReportsTag(oIdentifier)

        Dim oActReports As clAction = Actions.Item("mnuReports")

        'Die Liste wird nur neu geladen, wenn sich die Favoriten geändert haben.
        If nCardinalityKey <> nLastCardinalityKey OrElse MakeText(oActReports.Tag) <> sReportsTag OrElse bForce Then

            Dim oRowList As New List(Of clRowData)
            Dim oRowDataForLastReport As clRowData = Nothing
            ' The last used report is remembered per tag, so each owner (and table 20 separately)
            ' has its own preselection.
            Dim sLastReport As String = mdRegistry.GetSetting("MainDlgReport" & sReportsTag, "", "")
            For Each oRowData As clRowData In oRows.Rows
                ' The field is a comma-separated owner list, lower-cased with spaces removed. For
                ' example, "Kfz, Haus" becomes "kfz,haus" and matches owner "Haus". For tables 20
                ' and 80, a non-empty list that lacks the record's owner hides the report. An
                ' empty list shows it for every owner.
                Dim sOwner As String = MakeText(oRowData.FieldData(flReportsForIdentifierShow, Nothing).Text).ToLower.Replace(" ", "")

                'Use empty key for "no concern"-folder
                'at least one row has no information for "concern" (additional to filter)
                If oIdentifier.Table.TableID.IsAnyOf({"20", "80"}) AndAlso
                   IsNotEmpty(sOwner) AndAlso Not IsOneOf(oIdentifier.Owner.ToLower, sOwner.Split(","c)) Then
                    'nothing to BE DONE
                Else
                    oRowList.Add(oRowData)

                    ' If several rows carry the same text, the last one in sort order becomes the
                    ' preselected report.
                    If (oRowData.Col1Text = sLastReport) Then
                        'Ist der zuletzt verwendete Bericht, der wird markiert und kann dann geöffnet werden.
                        oRowDataForLastReport = oRowData
                    End If

                End If

            Next

            ' Store the key before loading, so the next call compares against the list now shown.
            nLastCardinalityKey = nCardinalityKey
            Call oActReports.LoadWithArray(oRowList)
            oActReports.Tag = sReportsTag

            ' Set only after LoadWithArray so the selection refers to a loaded row. It is Nothing
            ' when the remembered report is no longer listed.
            oActReports.SelectedItem = oRowDataForLastReport

        End If
    End Sub


    Public Function FormatReportsTag(ByVal oIdentifier As clRowIdentifier) As String
        'Für eine Meldungsauswahl
        If (oIdentifier.Table.TableID = "20") Then
            ' The "20_" prefix keeps the tag and registry key for table 20 apart from other tables
            ' with the same owner. For example, owner "ABC" gives "20_ABC".
            Return "20_" & oIdentifier.Owner
        Else
            Return oIdentifier.Owner
        End If
    End Function


    Public Sub UpdateFavorite(ByVal oIdentifier As clRowIdentifier)
        If Actions.ContainsKey("mnuFileFavorites") Then
            ' A record counts as a favourite only through a type 4 link whose concern is the
            ' record and whose target is the logged-on user's user row.
            If (Not oIdentifier Is Nothing) AndAlso FAVList.Find(Function(oLink As clLink) _
                                                                         oLink.ConcernIdentifier IsNot Nothing _
                                                                         AndAlso
                                                                         oLink.ConcernIdentifier.Equals(oIdentifier) _
                                                                         AndAlso oLink.Typ = 4 _
                                                                         AndAlso oLink.TargetIdentifier.Equals(
                                                                             New clRowIdentifier(User.LogonUserID,
                                                                                                 xtbl.US.Table))) _
                IsNot Nothing Then
                Actions.Item("mnuFileFavorites").Icon = "favoritesset"
            Else
                Actions.Item("mnuFileFavorites").Icon = "favorites"
            End If
        End If
    End Sub


    ''' <summary>
    ''' Prüft ob es neue/aktualisierte Benachrichtigungen  in der NotificationList gibt und 
    ''' aktualisiert das Icon in der Toolbar. 
    ''' </summary>
    ''' <remarks>Diese Methode wird bei Timer-Events in zentralen Modul-Tabs aufgerufen</remarks>
    Public Sub UpdateNotifications()
        If Actions.ContainsKey("mnuNotifications") Then
            ' Runs from timer events, so errors are only logged. The previous badge stays shown
            ' when the update fails.
            Try
                NotificationList.Update(DataBlock)

                UpdateNotificationsBadge(NotificationList.GetBadgeCount(DataBlock))
            Catch ex As Exception
                LogException("frmDataExplorerForm.Menu:UpdateNotifications", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Aktualisiert das Icon mit der übergebenen Zahl
    ''' Diese Übergabe wurde extra für das Hauptformular/frmFrameMeldungen erstellt
    ''' das dort extra eine zentrale Update-Methode hat
    ''' </summary>
    ''' <param name="nBadgeCount"></param>
    Public Sub UpdateNotificationsBadge(nBadgeCount As Integer)
        ' May be called from timer code, and toolbar items must only be touched on the UI thread.
        Me.InvokeIfRequired(Sub()
                                Dim oToolbarBadge As ToolStripMenuItem = GetToolbarSubMenuItemByName("mnuNotifications", "applinkBadge", AddressOf mnuNotifications)
                                If oToolbarBadge IsNot Nothing Then
                                    'Für die kleine App
                                    If CType(oToolbarBadge, xtToolstripMenuItem).Image Is Nothing Then
                                        oToolbarBadge.Image = iof.BadgeBubble(nBadgeCount, 12, 12)
                                    Else
                                        oToolbarBadge.Image = iof.BadgeBubble(0, 0, 0)
                                    End If

                                    'Und für Windows 11
                                    Dim oToolbarBadge11 As ToolStripMenuItem = GetToolbarSubMenuItemByName("mnuNotifications", "applinkBadge11", AddressOf mnuNotifications)

                                    ' The Windows 11 item mirrors the first badge image and is
                                    ' only updated when that first item exists.
                                    If oToolbarBadge11 IsNot Nothing Then oToolbarBadge11.Image = oToolbarBadge.Image
                                End If

                                If Actions.ContainsKey("mnuNotifications") Then
                                    ' The action's badge number is set even when neither toolbar
                                    ' badge item exists.
                                    Actions("mnuNotifications").Badge = nBadgeCount
                                Else
                                    LogError("frmDataExplorerForm.Menu:UpdateNotificationsBadge", "mnuNotifications does not exist - couldn't update", "")
                                End If
                            End Sub)
    End Sub

    ''' <summary>
    ''' The item strItemName in the drop-down of the action strActionKey; it is added there, running
    ''' fnHandler on click, when it is missing. Nothing when the action has no drop-down.
    ''' </summary>
    Private Function GetToolbarSubMenuItemByName(strActionKey As String, strItemName As String, fnHandler As Action(Of Object)) As ToolStripMenuItem
        If Not Actions.ContainsKey(strActionKey) Then Return Nothing
        For Each oElement In Actions(strActionKey).Elements.OfType(Of clAction.clToolStripElement)
            Dim oDropDown As ToolStripDropDownItem = TryCast(oElement.BaseElement, ToolStripDropDownItem)
            If oDropDown Is Nothing Then Continue For
            Dim oItem As ToolStripMenuItem = TryCast(oDropDown.DropDownItems(strItemName), ToolStripMenuItem)
            If oItem Is Nothing Then
                oItem = New xtToolstripMenuItem With {.Name = strItemName}
                AddHandler oItem.Click, Sub(sender, e) fnHandler(sender)
                oDropDown.DropDownItems.Add(oItem)
            End If
            Return oItem
        Next
        Return Nothing
    End Function

    Public Sub UpdateWatcher(ByVal oIdentifier As clRowIdentifier)
        If Actions.ContainsKey("mnuObserver") Then
            ' A link without a concern identifier matches every record, so such a link shows the
            ' watch icon for any selection.
            If (Not oIdentifier Is Nothing) AndAlso ObserverList.Find(Function(oLink As clLink) _
                                                                          oLink.ConcernIdentifier Is Nothing OrElse
                                                                          oLink.ConcernIdentifier.Equals(
                                                                              oIdentifier)) _
                IsNot Nothing Then
                Actions.Item("mnuObserver").Icon = "observeactive"
            Else
                Actions.Item("mnuObserver").Icon = "observe"
            End If
        End If
    End Sub


    Public Sub BerichtAnzeigen(ByVal strName As String, Optional ByVal dictData As Dictionary(Of String, Object) = Nothing, Optional ByVal riRecipient As clRowIdentifier = Nothing)
        ' übergebener Parameter dictData wurde hinzugefügt um z.B. einem KST Bericht einen Datumsfilter (#50722) mitzugeben
        Dim ri As clRowIdentifier = GetReportIdentifierFromName(DataBlock, strName)

        If ri Is Nothing Then
            If ShowInfo(_T("Bericht anzeigen", Nothing), _TF("Der Bericht ""{0}"" wurde nicht gefunden, möchten Sie den Bericht herunterladen?", strName), Nothing, Nothing, {_T("Ja", Nothing), _T("Nein", Nothing)}) = 1000 Then
                ri = frmNewReport.DownloadReport(DataBlock, strName)

                If ri Is Nothing Then
                    ShowError(_TF("Der Bericht konnte nicht erstellt werden. Es wurde kein Bericht ""{0}"" gefunden." & vbNewLine & "Sie können diesen Bericht ""{0}"" im Dialog ""neuen Bericht erstellen"" mit dem Reiter ""mimevel Vorlagen"" herunterladen.", strName))
                    Return
                End If
            Else
                Return
            End If
        End If
        Dim job As New clPrintJob(DataBlock, ri)
        Try
            ' The default recipient is the first item of the first selection level of the active
            ' tab. A passed riRecipient replaces it.
            job.Recipient = mctrDataExplorer.ActiveTab.SelectedItemLevels(0)(0)

            If riRecipient IsNot Nothing Then
                job.Recipient = riRecipient
            End If


            If job.Recipient Is Nothing Then
                ShowError(_T("Es wurde kein gültiger Datensatz ausgewählt", Nothing))
                Return
            End If

            Dim sToken As String
            Dim sFileName As String

            '#50722
            If dictData IsNot Nothing Then
                For Each oItem As KeyValuePair(Of String, Object) In dictData
                    ' The parameters are placed in the job's parameter cache before the report is
                    ' shown or archived, so the report can read them.
                    job.ReportData.ParameterCache.Add(oItem.Key, Nothing, oItem.Value)

                Next
            End If


            ' Outside frmFrameMeldungen the report always opens in the print preview. Inside it,
            ' the preview is used only when report field 90801 is 2. Otherwise the report is
            ' archived as a PDF and that file is opened.
            If Not TypeOf GetRunningMainForm() Is frmFrameMeldungen OrElse
               DataBlock.QueryRow(ri, False).FieldData("90801", Nothing).ValueInteger = 2 Then
                frmPrintPreview.GetInstance(DataBlock).ShowReport(job)
                frmPrintPreview.GetInstance(DataBlock).BringToFront()
            Else
                'Begin SendToClient

                ' Get Token
                sToken = String.Empty
                sToken = CType(GetRunningMainForm(), frmFrameMeldungen).Token

                ' The file name is built as date (yyyy-MM-dd), then "_<token>_Bericht" only when a
                ' token exists, then each non-empty Q field with a leading underscore, then
                ' ".pdf". For example, with token "T1" and only Q3800 = "123", the name is
                ' "<date>_T1_Bericht_123.pdf".
                sFileName = Now.ToString("yyyy-MM-dd")

                '"<DateStamp>_<Token>_Bericht_<BNRFeld_Sparte_VorgangsnummerFIrma>.pdf'
                If IsNotEmpty(sToken) Then sFileName += $"_{sToken}_Bericht"
                If IsNotEmpty(DataBlock("Q3800").ValueString) Then sFileName += $"_{DataBlock("Q3800").ValueString}"
                If IsNotEmpty(DataBlock("Q362A").ValueString) Then sFileName += $"_{DataBlock("Q362A").ValueString}"
                If IsNotEmpty(DataBlock("Q0500").ValueString) Then sFileName += $"_{DataBlock("Q0500").ValueString}"
                If IsNotEmpty(DataBlock("Q3815").ValueString) Then sFileName += $"_{DataBlock("Q3815").ValueString}"

                sFileName += ".pdf"

                'End SendToClient

                ShowFile(clReporting.ArchiveReport(DataBlock, job.Recipient, sFileName, strName, Nothing).File)
            End If
        Catch ex As Exception
            ' Any failure, including a missing recipient row or an archive error, ends here with
            ' the full exception text.
            ShowError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' An elementary item of a recently used objects's back-history was selected. 
    ''' </summary>
    ''' <param name="sender">the selected item within a particular mru-history</param>
    Public Sub mnuFileRecentObjects_SelectionChanged(ByVal sender As clAction)
        Try
            Dim oSelectedItem = sender.SelectedItem
            clMRUList.Navigate(Me.DataBlock, oSelectedItem)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub


    Public Sub mnuFileRecentObjects(ByVal sender As Object)
        ' The history is keyed by software name plus form type, so each form type navigates its
        ' own history.
        MRUList(SoftwareName & Me.GetType.Name).NavigateBack(Me.DataBlock)
    End Sub

    Public Sub mnuFileFavorites(ByVal sender As Object)
        Dim oIdentifier As clRowIdentifier = Me.moSelectedRecord
        If Not oIdentifier Is Nothing Then

            If FAVList.Find(Function(oCurLink As clLink) Not oCurLink.ConcernIdentifier Is Nothing AndAlso oCurLink.ConcernIdentifier.Equals(oIdentifier) AndAlso oCurLink.Typ = 4 AndAlso oCurLink.TargetIdentifier.Equals(New clRowIdentifier(User.LogonUserID, xtbl.US.Table))) IsNot Nothing Then
                For Each oCurLink As clLink In FAVList.FindAll(Function(oFindLink As clLink) oFindLink.ConcernIdentifier.Equals(oIdentifier) AndAlso oFindLink.Typ = 4 AndAlso oFindLink.TargetIdentifier.Equals(New clRowIdentifier(User.LogonUserID, xtbl.US.Table)))
                    oCurLink.Delete()
                Next

                ' This removes every cached entry whose concern is this record, whatever its type
                ' or target. Entries with a null concern would throw here.
                FAVList.RemoveAll(Function(oCurLink As clLink) oCurLink.ConcernIdentifier.Equals(oIdentifier))
            Else
                Dim oLink As New clLink(DataBlock)
                oLink.Typ = 4
                oLink.ConcernIdentifier = oIdentifier
                oLink.TargetIdentifier = New clRowIdentifier(User.LogonUserID, xtbl.US.Table)

                oLink.Save(Me.DataBlock)
                ' Inserted into the cached list right after saving so that UpdateFavorite below
                ' finds the new link without reloading.
                FAVList.Insert(0, oLink)
            End If

            ' The icon is derived from FAVList, so it must be refreshed after the list changes.
            UpdateFavorite(oIdentifier)

        End If
    End Sub

    Public Sub mnuNotifications(ByVal sender As Object)
        Dim frmDialog As New frmCustomFormDialog(DataBlock, "Notification_List",
                                                 _T("Benachrichtigungen", Nothing), "",
                                                 False, False,
                                                 "notification",
                                                 False, False)
        ' The notification dialog is always filled for the logged-on user's row, not for the
        ' selected record.
        frmDialog.ShowAndFill(New clRowIdentifier(User.LogonUserID, xtbl.US.Table), False, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' If there is no link between user and selected record, add desired link (watch)
    ''' else delete link (unwatch)
    ''' </summary>
    ''' <param name="sender"></param>
    Public Sub mnuObserver(ByVal sender As Object)
        Dim oIdentifier As clRowIdentifier = Me.moSelectedRecord
        If oIdentifier Is Nothing Then
            ShowError(_T("Kein Datensatz ausgewählt", Nothing))
            Exit Sub
        End If

        'Get the watch link between the selected item and the logged on user, if any
        If ObserverList.Find(Function(oCurLink As clLink) oCurLink.ConcernIdentifier Is Nothing OrElse oCurLink.ConcernIdentifier.Equals(oIdentifier)) IsNot Nothing Then
            ' The same match as in UpdateWatcher, so unwatching a record also deletes links that
            ' have no concern identifier.
            For Each oCurLink As clLink In ObserverList.FindAll(Function(cur As clLink) cur.ConcernIdentifier Is Nothing OrElse cur.ConcernIdentifier.Equals(oIdentifier))
                oCurLink.Delete()
            Next
            ObserverList.RemoveAll(Function(oCurLink As clLink) oCurLink.ConcernIdentifier Is Nothing OrElse oCurLink.ConcernIdentifier.Equals(oIdentifier))
        Else
            Dim oLink As New clLink(Me.DataBlock)
            oLink.Typ = 9 ' OBSERVER
            oLink.ConcernIdentifier = oIdentifier
            oLink.TargetIdentifier = New clRowIdentifier(User.UserID, xtbl.US.Table)
            oLink.Save(Me.DataBlock)

            ObserverList.Insert(0, oLink)
        End If

        UpdateWatcher(oIdentifier)
    End Sub

    ''' <summary>
    ''' A row for the drop-down list of a menu action: the record with its caption as first column.
    ''' </summary>
    Private Function ActionListRow(ByVal oIdentifier As clRowIdentifier, ByVal strCaption As String) As clRowData
        Dim rd As New clRowData(oIdentifier.Table) With {.Key = oIdentifier.Key}
        rd.SetFieldData(DummyTable.KeyField, strCaption)
        rd.Owner = oIdentifier.Owner
        Return rd
    End Function

    ''' <summary>
    ''' A report of the report list was chosen: it is remembered for this kind of record, and the
    ''' print and preview buttons take it (DoPrintReport).
    ''' </summary>
    Public Sub mnuReports_SelectionChanged(ByVal sender As clAction)
        Try
            If sender.SelectedItem Is Nothing OrElse moSelectedRecord Is Nothing Then Exit Sub
            mdRegistry.SetSetting("MainDlgReport" & FormatReportsTag(moSelectedRecord), sender.SelectedItem.Col1Text, "")
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the printer list of the toolbar with the printers of this machine and preselects the
    ''' one used last. Runs on its own thread; the list is filled on the window's thread.
    ''' </summary>
    Private Sub InitAvailableReports()
        Dim arrPrinters As New List(Of String)
        For Each strPrinter As String In Drawing.Printing.PrinterSettings.InstalledPrinters
            arrPrinters.Add(strPrinter)
        Next
        Dim strLast As String = mdRegistry.GetSetting("MainDlgPrinter", New Drawing.Printing.PrinterSettings().PrinterName, "")
        Me.InvokeIfRequired(Sub()
                                Dim oAction As clAction = Actions("mnuPrinters")
                                Dim colRows = arrPrinters.Select(Function(s) ActionListRow(New clRowIdentifier(s, "", DummyTable), s)).ToList
                                oAction.LoadWithArray(colRows)
                                oAction.SelectedItem = colRows.FirstOrDefault(Function(r) r.Key = strLast)
                                CurrentPrinter = oAction.SelectedKey()
                                AddHandler oAction.SelectionChanged, Sub(a As clAction) CurrentPrinter = a.SelectedKey()
                            End Sub)
    End Sub

    ''' <summary>
    ''' Switches the archiving of printed reports and keeps the choice for the next start.
    ''' </summary>
    Private Sub ArchiveReport(ByVal sender As clAction)
        CurrentArchiveReport = Not CurrentArchiveReport
        sender.Checked = CurrentArchiveReport
        mdRegistry.SetSetting("frmMain_archive", If(CurrentArchiveReport, "1", "0"), "")
    End Sub

    Private moLiveSearchMenu As ContextMenuStrip

    ''' <summary>
    ''' Searches the text of the live-search box (three characters or more) on the server and lists
    ''' the hits under the box; a chosen hit opens in its explorer.
    ''' </summary>
    Public Sub mnuLiveSearch_TextChanged(ByVal sender As clAction)
        If moLiveSearchMenu Is Nothing Then moLiveSearchMenu = New ContextMenuStrip
        moLiveSearchMenu.Close()
        moLiveSearchMenu.Items.Clear()
        Dim strText As String = MakeText(sender.Text)
        Dim oItem As ToolStripItem = sender.ToolbarElement?.BaseElement
        If strText.Length < 3 OrElse oItem Is Nothing OrElse oItem.Owner Is Nothing Then Exit Sub
        For Each oResult In MimevelLiveClient.Search(strText)
            Dim oRI As clRowIdentifier = oResult.RowIdentifier
            moLiveSearchMenu.Items.Add(oResult.title, Nothing, Sub() clMRUList.Navigate(Me.DataBlock, oRI))
        Next
        If moLiveSearchMenu.Items.Count > 0 Then moLiveSearchMenu.Show(oItem.Owner, New Point(oItem.Bounds.Left, oItem.Bounds.Bottom))
    End Sub

    ''' <summary>
    ''' Reads the follow-ups again and reminds of the due ones.
    ''' </summary>
    Private Sub WiedervorlageTimerElapsed(sender As Object, e As EventArgs)
        moWiedervorlageList.BeginAsynchronousRequery(False)
        ShowReminder()
    End Sub

    ''' <summary>
    ''' The mouse wheel scrolls the control under the mouse pointer in this window, not only the one
    ''' with the focus: the message is handed on to that control.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If m.Msg <> Win32.WM_MOUSEWHEEL OrElse Not Visible OrElse Form.ActiveForm IsNot Me Then Return False
        Dim oTarget As Control = Me
        Dim oChild As Control = oTarget.GetChildAtPoint(oTarget.PointToClient(Cursor.Position), GetChildAtPointSkip.Invisible)
        While oChild IsNot Nothing
            oTarget = oChild
            oChild = oTarget.GetChildAtPoint(oTarget.PointToClient(Cursor.Position), GetChildAtPointSkip.Invisible)
        End While
        If oTarget IsNot Me AndAlso oTarget.IsHandleCreated AndAlso m.HWnd <> oTarget.Handle Then m.HWnd = oTarget.Handle
        Return False
    End Function

    Public Sub mnuFileRecentObjects_DropDownOpening(ByVal sender As clAction)
        sender.LoadWithArray(MRUList(SoftwareName & Me.GetType.Name).GetList(Me.DataBlock))
    End Sub

    Public Sub mnuFileFavorites_DropDownOpening(ByVal sender As clAction)
        Dim oUser As New clRowIdentifier(User.LogonUserID, xtbl.US.Table)
        sender.LoadWithArray(FAVList.Where(Function(oLink As clLink) oLink.Typ = 4 AndAlso oLink.ConcernIdentifier IsNot Nothing AndAlso oLink.TargetIdentifier.Equals(oUser)) _
                                    .Select(Function(oLink As clLink) ActionListRow(oLink.ConcernIdentifier, DataBlock.GetRecordCaption(oLink.ConcernIdentifier))).ToList)
    End Sub

    ''' <summary>
    ''' Opens the chosen favourite in its explorer.
    ''' </summary>
    Public Sub mnuFileFavorites_SelectionChanged(ByVal sender As clAction)
        Try
            clMRUList.Navigate(Me.DataBlock, sender.SelectedItem)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub mnuObserver_DropDownOpening(ByVal sender As clAction)
        sender.LoadWithArray(ObserverList.Where(Function(oLink As clLink) oLink.ConcernIdentifier IsNot Nothing) _
                                    .Select(Function(oLink As clLink) ActionListRow(oLink.ConcernIdentifier, DataBlock.GetRecordCaption(oLink.ConcernIdentifier))).ToList)
    End Sub

    ''' <summary>
    ''' Opens the chosen observed record in its explorer.
    ''' </summary>
    Public Sub mnuObserver_SelectionChanged(ByVal sender As clAction)
        Try
            clMRUList.Navigate(Me.DataBlock, sender.SelectedItem)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the notifications of the user, unread ones marked with "*".
    ''' </summary>
    Public Sub mnuNotifications_DropDownOpening(ByVal sender As clAction)
        UpdateNotifications()
        sender.LoadWithArray(NotificationList.Items.Select(Function(n As clNotification) ActionListRow(n.Row, If(n.IsRead, "", "* ") & n.Subject)).ToList)
    End Sub

    ''' <summary>
    ''' Opens the target of the chosen notification, which marks it read.
    ''' </summary>
    Public Sub mnuNotifications_SelectionChanged(ByVal sender As clAction)
        Try
            Dim oNotification As clNotification = NotificationList.Find(sender.SelectedItem)
            If oNotification Is Nothing Then Exit Sub
            oNotification.ShowTarget()
            UpdateNotificationsBadge(NotificationList.GetBadgeCount(DataBlock))
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' A right click on a notification switches it between read and unread.
    ''' </summary>
    Public Sub mnuNotifications_DropDownCheckBoxRightClick(ByVal sender As clAction)
        Try
            Dim oNotification As clNotification = NotificationList.Find(sender.SelectedItem)
            If oNotification Is Nothing Then Exit Sub
            If oNotification.IsRead Then oNotification.SetUnRead() Else oNotification.SetRead(Now)
            UpdateNotificationsBadge(NotificationList.GetBadgeCount(DataBlock))
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub mnuFileExit(ByVal sender As Object)
        Me.Close()
    End Sub

    Public Sub mnuReportShow(ByVal sender As Object)
        frmPrintPreview.GetInstance(Me.DataBlock).ShowWithPos()
    End Sub

    Public Sub mnuReportFonds(ByVal sender As Object)
        Try
            With frmFrameFondsCalc.GetInstance(Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuReportFonds", False))
                .ShowWithPos()
            End With
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub mnuReportProv(ByVal sender As Object)
        Try
            With frmProvision.GetInstance(Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuReportProv", True))
                ' The commission dialog is shown only when CheckLock returns True.
                If .CheckLock Then .ShowWithPos()
            End With
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub mnuReportProvPayOut(ByVal sender As Object)
        StartProvPayOut(Nothing)
    End Sub

    Public Sub mnuProvBooking(ByVal sender As Object)
        Dim Mandator As String = ""
        'Check if a Mandator has been defined in the ManDef Table
        Dim ChooseMandatorForm As New frmChooseAccountingMandator(Me.DataBlock, New clRowIdentifier("Dummy", xtbl.BE.Table))
        'Choose a Mandator and then Show the Accounts
        If ChooseMandatorForm.ShowDialog() = DialogResult.OK Then
            ' Cancelling the mandator choice shows an info message and stops before
            ' StartProvBooking.
            Mandator = ChooseMandatorForm.SelectedAccountingMandator.Key

        Else
            mdTools.ShowInfo(_T("Der Verbuchungsdialog für die Provisionen kann nicht geöffnet werden. Es wurde keine Abrechnungsfirma ausgewählt.", Nothing), Nothing)
            Return
        End If
        StartProvBooking(Nothing, Mandator) 'FinancialsByDay und Assigning werden bestimmt durch Aufruf aus frmFrameMeldungen

    End Sub

    Public Sub mnuReportSollstellung(ByVal sender As Object)
        Call mnuReportSollstellung_Help(Nothing, True)
    End Sub


    Public Sub mnuPaymentDiff(ByVal sender As Object)
        ' The mandator choice is started from the record currently selected in the explorer.
        Dim frmChoose As New frmChooseAccountingMandator(DataBlock, DataExplorer.SelectedItem)
        Dim riAccountingMandator As clRowIdentifier

        If frmChoose.ShowDialog() = DialogResult.OK Then
            riAccountingMandator = frmChoose.SelectedAccountingMandator
            'Hier soll jetzt ein Dialog erscheinen (#46547)
            Dim frmDialog As New frmCustomFormDialog(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuPaymentDiff", True), "Payment_Diff", _T("Sammlervergleich", Nothing), "", False, False, "aufbauaktualisieren", False, False)
            ' The dialog gets its own data block and is filled with the mandator row built from
            ' the chosen key.
            frmDialog.ShowAndFill(New clRowIdentifier(riAccountingMandator.Key, xtbl.MN.Table), False, Nothing, Nothing)

        Else
            mdTools.ShowInfo(_T("Der OPOS Verarbeitungs-Dialog kann nicht geöffnet werden. Es wurde kein Buchhaltungsmandant ausgewählt.", Nothing), Nothing)
            Exit Sub
        End If
    End Sub

End Class
