' Connects the data explorer window's toolbar actions to operations on the record currently
' selected in the explorer. Each registration method stores a clAction in a button list and points
' its Intent at a click handler, so ShowSaveDeleteRight can later switch whole lists on or off
' through ItemsEnable. Most operations follow the same path: they read
' DataExplorer.ActiveTab.SelectedItem, fetch and clone the row from DataBlock, hand it to the data
' engine or a helper, and then remove or reselect the item in the explorer. The shared GetForm
' chooses which frame window serves a table ID. SelectItemWithSubTab and SelectItemWithSubItem
' navigate to a record and then to a sub tab or sub record.
Partial Public Class frmDataExplorerForm
    Inherits frmManagedForm
    Implements Global.System.Windows.Forms.IMessageFilter

    ''' <summary>
    ''' The action is kept in moAddToCampaignButton, and its Intent calls the click handler with the
    ''' action itself as sender and Nothing as event args. The other Add...Button methods below
    ''' follow the same pattern with their own lists.
    ''' </summary>
    Public Sub AddAddToCampaignButton(oItem As clAction)

        moAddToCampaignButton.Add(oItem)

        oItem.Intent = Sub(sender) AddToCampaignButton_Click(sender, Nothing)

    End Sub

#Region "Delete Button"
    ''' <summary>
    ''' Keeping the action in moDeleteButtons is what lets ShowSaveDeleteRight enable or disable it
    ''' according to the delete right.
    ''' </summary>
    Public Sub AddDeleteButton(oItem As clAction)

        moDeleteButtons.Add(oItem)

        oItem.Intent = Sub(sender) DeleteButton_Click(sender, Nothing)

    End Sub

    Public Sub AddAnonymiseButton(oItem As clAction)

        moAnonymiseButtons.Add(oItem)

        oItem.Intent = Sub(sender) AnonymiseButton_Click(sender, Nothing)

    End Sub

    Public Sub AddCopyButton(oItem As clAction)

        moCopyButtons.Add(oItem)

        oItem.Intent = Sub(sender) CopyButton_Click(sender, Nothing)

    End Sub
#End Region

    Private Sub SaveButton_Click(sender As Object, e As EventArgs)
        ' Builds a save session from the explorer's selected item and passes it to the overridden
        ' Save below, which hands it on to DataExplorer.Save.
        Me.Save(New clDataBlock.clSaveSession(DataExplorer.SelectedItem))
    End Sub

    Private Sub ExitButton_Click(sender As Object, e As EventArgs)

        ' NotifyBeforeSelChange runs before the form closes, just as it runs before a new record
        ' is added or a record ID is changed.
        mctrDataExplorer.NotifyBeforeSelChange()
        Me.Close()

    End Sub

    Private Sub NewButton_Click(sender As Object, e As EventArgs)
        mctrDataExplorer.NotifyBeforeSelChange()

        SplitTupel(DirectCast(sender, clAction).Table, ";"c)

        ' If the active tab's index is none of the action's Indexes, a tab for the action's table
        ' is opened first, at the first of those indexes and with the action's TabName. Indexes
        ' must hold at least one entry, because First throws on an empty sequence.
        If (DataExplorer.ActiveTab.TabIndex.IsAnyOf(DirectCast(sender, clAction).Indexes.ToArray) = False) Then
            'Tab existiert nicht
            DataExplorer.ShowTab(DirectCast(sender, clAction).Table, DirectCast(sender, clAction).Indexes.First, DirectCast(sender, clAction).TabName)
        End If

        ' The three-argument overload drops the tab name and calls the two-argument AddNewRecord
        ' without default values.
        Me.AddNewRecord(DirectCast(sender, clAction).Table, DirectCast(sender, clAction).TabName, Nothing)

    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As EventArgs)
        ' The order matters: empty the engine cache, re-initialise settings from the engine,
        ' reload the current user's rights, and only then reselect the item so it is read again
        ' with fresh data and rights.
        DataBlock.GetDataEngine().EmptyCache(Nothing)
        Settings.InitDB(DataBlock.GetDataEngine)
        mdGlobals.RightsManager.Reload(mdGlobals.User)

        mctrDataExplorer.ReselectItem(True)
    End Sub

    Private Sub ChangeIDButton_Click(sender As Object, e As EventArgs)
        Me.ChangeActiveRecordID()
    End Sub

    Private Sub AddToCampaignButton_Click(sender As Object, e As EventArgs)
        Me.AddToCampaign()
    End Sub
    Private Sub DeleteButton_Click(sender As Object, e As EventArgs)
        Me.Delete()
    End Sub

    Private Sub AnonymiseButton_Click(sender As Object, e As EventArgs)
        AnonymisePerson()
    End Sub

    Private Sub CopyButton_Click(sender As Object, e As EventArgs)
        CopyActiveRecord()
    End Sub

    Public Sub DynamicMenuButton_Click(sender As Object, Menu As ucDataExplorer.MenuDefinition)
        ' The work is done in the shared ExecuteDynamicMenuButtonClick, which takes the data block
        ' and the selection as parameters rather than reading them from a form.
        ExecuteDynamicMenuButtonClick(DataBlock, DataExplorer.ActiveTab.SelectedItem, Menu)
    End Sub

    Friend Shared Sub ExecuteDynamicMenuButtonClick(DataBlock As clDataBlock,
                                                    ridSelected As clRowIdentifier,
                                                    Menu As ucDataExplorer.MenuDefinition)
        ' A null menu does nothing. Form takes precedence over Script: when both are set only the
        ' dialog is shown, and when neither is set nothing happens.
        If (Not Menu Is Nothing) Then
            Try
                If (IsNotEmpty(Menu.Form)) Then
                    'Eingabeformular für Zusatzfunktion anzeigen
                    Dim o = New frmCustomFormDialog(DataBlock, Menu.Form, _TF("Zusatzfunktionen {0}", Menu.Name), "")
                    ' The dialog is filled from the selected row and is shown modally or not,
                    ' according to Menu.Modal.
                    o.ShowAndFill(ridSelected, Menu.Modal)
                ElseIf (IsNotEmpty(Menu.Script)) Then
                    ' Runs Menu.Script from Menu.Module through a clVBA instance bound to
                    ' DataBlock; the string argument is a fixed caller label.
                    Call (New clVBA(DataBlock, "frmMain.DynamicMenuButton_click")).ExecuteScript(Menu.Module, Menu.Script)
                End If
            Catch ex As Exception
                ' Exceptions from either path are caught here and shown with the menu name, so
                ' they do not leave the handler.
                ShowError(ex, _TF("Die Zusatzfunktion {0} konnte nicht gestartet werden.", Menu.Name))
            End Try
        End If
    End Sub

    Private Sub ShowSaveDeleteRight()

        ' Rights are applied only when an active tab, its filter tree and a selected filter-tree
        ' item all exist; otherwise the button states stay as they are.
        If Not Me.DataExplorer.ActiveTab Is Nothing AndAlso
           Not Me.DataExplorer.ActiveTab.FilterTree Is Nothing AndAlso
           Not Me.DataExplorer.ActiveTab.FilterTree.SelectedItem Is Nothing Then

            For Each oButton In Me.moNewButtons

                ' Each new-button is checked against the save right of its own table.
                Dim bPermission As Boolean = mdGlobals.RightsManager.CheckRightSaveAllow(oButton.Table)

                ' Only buttons that are currently enabled are touched. A disabled new-button
                ' therefore stays disabled, and an enabled one becomes disabled when its save
                ' right is missing.
                If oButton.Enabled Then
                    ItemsEnable({oButton}, bPermission)
                End If
            Next

            ' All delete buttons share one state. Both the delete right on the filter-tree item's
            ' table and the general mnuEditDelete right must hold for them to be enabled.
            ItemsEnable(Me.moDeleteButtons, mdGlobals.RightsManager.CheckRightDeleteAllow(Me.DataExplorer.ActiveTab.FilterTree.SelectedItem.Table.TableID) _
                                            AndAlso mdGlobals.RightsManager.CheckRight("mnuEditDelete"))

        End If

    End Sub

    Private Sub ItemsEnable(oItems As IEnumerable(Of clAction), bEnabled As Boolean)

        ' When called from another thread, the call is marshalled to the UI thread. The invoked
        ' lambda re-enters this method, which then takes the Else branch.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() ItemsEnable(oItems, bEnabled)))
        Else
            For Each oItem In oItems
                oItem.Enabled = bEnabled
            Next
        End If

    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)

        ' oSaveSession is Nothing when Save is called without an argument.
        Me.DataExplorer.Save(True, oSaveSession)

    End Sub

    Public Sub SetFocusToFilter()

        ' The filter text is selected before the box gets focus, so anything typed replaces it. An
        ' active tab with a filter tree must exist.
        Me.DataExplorer.ActiveTab.FilterTree.txtFilter.SelectAll()
        Me.DataExplorer.ActiveTab.FilterTree.txtFilter.Focus()

    End Sub

    Public Overridable Sub AddNewRecord(strTableID As String, strTabName As String, Optional oDefaultValues As clRowData = Nothing)

        Me.AddNewRecord(strTableID, oDefaultValues)

    End Sub

    Public Overridable Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)

        ' A True result blocks the creation and only shows an info message. The base
        ' CheckTagActionAddNew always returns False, so creation goes ahead unless a derived form
        ' overrides it.
        If CheckTagActionAddNew(strTableID, oDefaultValues) Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
        Else
            ' oDefaultValues is either Nothing or, when CopyActiveRecord calls, a cloned row whose
            ' values seed the new record.
            clAddNewHelper.AddNewRecord(Me, strTableID, oDefaultValues)
        End If

    End Sub

    Private Sub ChangeActiveRecordID()

        Dim ridNew As clRowIdentifier
        Dim rdNew As clRowData
        Dim ridToChange As clRowIdentifier

        Me.DataExplorer.ActiveTab.FilterTree.Focus()

        ridToChange = Me.DataExplorer.ActiveTab.SelectedItem

        ' With MLMModus on, a selection in table "10" is switched to xtbl.BE's table before any
        ' check, so the ID change runs against that table.
        If Settings.DBProps.MLMModus.Value Then
            If Not ridToChange Is Nothing AndAlso ridToChange.Table.TableID = "10" Then
                ridToChange.Table = xtbl.BE.Table        'CB und BE haben dieselben Keys
            End If
        End If

        ' Guard chain: no selection or an empty key, table "80", table "23" while
        ' UseNewProvBookingSystem is set, and tables "2A", "21" and "24" each end with an info
        ' message and no change.
        If ridToChange Is Nothing OrElse ridToChange.Key = "" Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub
        ElseIf ridToChange.TableID = "80" Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub
        ElseIf (ridToChange.TableID = "23" AndAlso Settings.DBProps.UseNewProvBookingSystem.Value) _
            OrElse ridToChange.TableID.IsAnyOf("2A", "21", "24") Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub
        End If

        Me.DataExplorer.NotifyBeforeSelChange()

        ' The row is cloned, and ChangeRecordIDEx receives the clone rather than the row object
        ' GetRow returned.
        rdNew = Me.DataBlock.GetRow(ridToChange, False, False).Clone

        ' GetDefaultKey, derived from the table and the owner, supplies the initial text of the
        ' input box.
        Dim strDefaultKey As String = Me.DataBlock.GetDefaultKey(ridToChange.Table.TableID, ridToChange.Owner)

        If TextInputBox(Me, _T(""),
                        _TF("Geben Sie eine neue ID für den Datensatz '{0}' ein:", ridToChange.Key),
                        strDefaultKey) = DialogResult.OK Then

            ' An empty key ends without any change. Otherwise the key is trimmed, so " 123 "
            ' becomes "123".
            If Not String.IsNullOrEmpty(strDefaultKey) Then

                ' The new identifier is built from the old one and then gets the new key.
                ridNew = New clRowIdentifier(ridToChange)
                ridNew.Key = Trim(strDefaultKey)

                Dim oResult As clDataEngine.clDataChangeResult = clDataEngine.ChangeRecordIDEx(Me.DataBlock, rdNew, ridNew)
                ' On success the old item is removed, the new one is selected and the main form is
                ' told that the current record changed. When the change is refused, when the ID
                ' already exists, or when the target is dirty in the deleted table, a message is
                ' shown and the old record is reselected.
                Select Case oResult.ChangeResult
                    Case clDataEngine.enDataChangeResult.enDataChangeOK
                        Me.DataExplorer.RemoveItem(ridToChange)
                        Me.DataExplorer.SelectItem(ridNew, False)
                        GetRunningMainForm().OnCurrentRecordChanged()
                        Exit Sub

                    Case clDataEngine.enDataChangeResult.enCannotChangeID
                        ShowInfo(_T(""), _T(""), oResult.ErrorMessage, Nothing, Nothing)
                        Me.DataExplorer.SelectItem(ridToChange, False)

                    Case clDataEngine.enDataChangeResult.enIDAlreadyExists
                        ShowError(_TF("Ein Datensatz mit der ID '{0}' ist bereits vorhanden.", ridNew.Key))
                        Me.DataExplorer.SelectItem(ridToChange, False)
                        Exit Sub

                    Case clDataEngine.enDataChangeResult.enPreviousRecordDirtyInDeletedTable

                    Case clDataEngine.enDataChangeResult.enTargetRecordDirtyInDeletedTable
                        ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
                        Me.DataExplorer.SelectItem(ridToChange, False)
                        Exit Sub

                End Select
            End If
        End If

    End Sub

    Public Overridable Sub AddToCampaign()

        Try
            Dim oSelection As clRowIdentifier = Me.DataExplorer.ActiveTab.SelectedItem

            ' Same substitution of table "10" under MLMModus as for ID change, delete and copy.
            If Settings.DBProps.MLMModus.Value AndAlso
                Not oSelection Is Nothing AndAlso
                oSelection.Table.TableID = "10" Then
                oSelection.Table = xtbl.BE.Table
            End If

            ' A missing selection or an empty key aborts with a message before any campaign code
            ' runs.
            If oSelection Is Nothing OrElse oSelection.Key = "" Then
                MsgBox(_T("Es ist kein Datensatz ausgewählt. Der Vorgang wurde abgebrochen."), MsgBoxStyle.Information)
                Exit Sub
            End If

            Dim oRecords As New List(Of clRowIdentifier)
            ' AddItemToStaticCampaign takes a list of identifiers, so a one-element list is built
            ' here.
            oRecords.Add(Me.DataExplorer.ActiveTab.SelectedItem)
            clCampaign.AddItemToStaticCampaign(Me, Me.DataBlock, oRecords)
        Catch ex As Exception
            ShowError(ex, _T("Beim Hinzufügen der Datensätze zu einer Aktion trat leider ein Fehler auf."))
        End Try

    End Sub

    Public Overridable Function CheckTagActionView() As Boolean

        Dim oCheckResult As clTagAction.clTagActionCheckAccessResult

        ' First pass: if the show-info tag check fails, each matching tag becomes one line "-
        ' Sperrhinweis" with its type name and comment, and the lines are shown together. This
        ' pass only informs and does not block.
        If Me.DataExplorer.SelectedItem.CheckTagAccess(Me.DataBlock, clTagAction.enTagActionBitNo.enAccessShowInfo).CheckFailed Then
            Dim oTagResult As clTagResult = New clTagResult(Me.DataBlock,
                                                            Me.DataExplorer.SelectedItem,
                                                             nAction:=clTagAction.enTagActionBitNo.enAccessShowInfo)

            ShowInfo(_T("Achtung beachten!"),
                            _T("Folgende Hinweise mit Anzeigeverpflichtung sind für diesen Datensatz vorhanden:" & vbCrLf &
                               String.Join(vbCrLf,
                                           oTagResult.Tags.
                                           Select(Function(Tag) _TF("- Sperrhinweis {0} {1}", Tag.TypeName, Tag.Comment)).
                                           ToArray)))
        End If

        ' Second pass: the blocked check. Only when this check fails and the interactive check
        ' against this form also fails is the access logged as Viewed for the current user. The
        ' selection is then replaced by an identifier with an empty key, the same owner and the
        ' same table, and True is returned.
        oCheckResult = Me.DataExplorer.SelectedItem.CheckTagAccess(Me.DataBlock, clTagAction.enTagActionBitNo.enAccessBlocked)
        If oCheckResult.CheckFailed AndAlso
           oCheckResult.InteractiveCheckFailed(Me) Then

            clDataChangeEvent_Logger.LogEvent(Me.DataBlock.ExecLayer,
                    Me.DataExplorer.SelectedItem,
                    clDataChangeEventMgr.enChangeEventMessageType.Viewed,
                    User.FullName,
                    Nothing,
                    Nothing,
                    Now, Nothing)

            Me.DataExplorer.SelectItem(New clRowIdentifier("", Me.DataExplorer.SelectedItem.Owner, Me.DataExplorer.SelectedItem.Table), True)

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Base hook that never blocks. Delete treats a True from an override the same way as a
    ''' read-only row.
    ''' </summary>
    Public Overridable Function CheckTagActionDelete() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Base hook that never blocks a save; derived forms may override it.
    ''' </summary>
    Public Overridable Function CheckTagActionSave() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Base hook used by AddNewRecord; returning False lets the new record be created.
    ''' </summary>
    Public Overridable Function CheckTagActionAddNew(strTableID As String, rd As clRowData) As Boolean

        Return False

    End Function

    Public Overridable Sub Delete()

        Dim rid As clRowIdentifier
        Dim rd As clRowData

        ' Without a selection, Delete does nothing.
        If Not Me.DataExplorer.ActiveTab.SelectedItem Is Nothing Then

            Me.DataExplorer.ActiveTab.FilterTree.Focus()

            rid = Me.DataExplorer.ActiveTab.SelectedItem()

            If Settings.DBProps.MLMModus.Value Then
                If rid.Table.TableID = "10" Then
                    rid.Table = xtbl.BE.Table        'CB und BE haben dieselben Keys
                End If
            End If

            ' The row is fetched and cloned. Its ReadOnly flag, together with
            ' CheckTagActionDelete, decides whether the deletion is refused with a message box.
            rd = Me.DataBlock.GetRow(rid, False, False).Clone

            If rd.ReadOnly OrElse CheckTagActionDelete Then

                MsgBox(_T("Es ist kein Datensatz ausgewählt. Der Vorgang wurde abgebrochen."), MsgBoxStyle.Information)

            ElseIf MsgBox(_TF("Wollen Sie den Datensatz '{0}' (in Tabelle {1}) wirklich löschen?" & vbCrLf & vbCrLf &
                             "ACHTUNG: Alle mit diesem Datensatz zusammenhängenden Daten werden ebenfalls gelöscht!",
                              rid.Key, rid.Table.FriendlyName), CType(vbYesNo + vbExclamation + vbDefaultButton2, MsgBoxStyle)) = MsgBoxResult.Yes Then

                ' The confirmation defaults to No (vbDefaultButton2). The progress callback is
                ' created with 2 and this form as its parent, and Using disposes it whether the
                ' delete returns or throws.
                Using oProgress As New clProgressCallback(2, New clFormWrapper.clWinformsParentForm(Me))
                    oProgress.Message = _T("Datensatz wird gelöscht...")

                    ' A return of 0 counts as success: the dirty flag is cleared before the item
                    ' is removed, and then the main form is notified. Any other return reselects
                    ' the record.
                    If Me.DataBlock.GetDataEngine.DeleteRecordShowError(Me.DataBlock, rd, oProgress:=oProgress) = 0 Then

                        Me.DataExplorer.Dirty = False
                        Me.DataExplorer.RemoveItem(rid)

                        GetRunningMainForm.OnCurrentRecordChanged()
                    Else
                        Me.DataExplorer.SelectItem(rid, False)
                    End If
                End Using
            End If
        End If

    End Sub

    Public Overridable Sub AnonymisePerson()

        If Not Me.DataExplorer.ActiveTab.SelectedItem Is Nothing Then

            Dim rid As clRowIdentifier = Me.DataExplorer.ActiveTab.SelectedItem
            Dim rdPers As clRowData
            Dim adrPerson As clAddress

            ' The person's address is resolved per table. Rows of "B0" are used directly, "10" and
            ' "50" go through clCustomer and clCarer, and "13" follows field 136B0 to a "B0" row
            ' of the same owner. Any other table aborts with a message.
            Select Case rid.TableID
                Case "B0"
                    rdPers = Me.DataBlock.GetRow(rid, False, False)
                    adrPerson = New clAddress(Me.DataBlock, rdPers)

                Case "10"
                    Dim kunde As New clCustomer(Me.DataBlock, Me.DataBlock.GetRow(rid, False, False))
                    adrPerson = kunde.Address

                Case "50"
                    Dim bma As New clCarer(Me.DataBlock, Me.DataBlock.GetRow(rid, False, False))
                    adrPerson = bma.Address

                Case "13"
                    rdPers = Me.DataBlock.GetRow(rid, False, False)
                    Dim laRid As New clRowIdentifier(rdPers.FieldData("136B0").ValueString, rdPers.Owner, "B0")
                    adrPerson = New clAddress(Me.DataBlock, Me.DataBlock.GetRow(laRid, False, False))

                Case Else
                    MsgBox(_T("Der Vorgang wurde abgebrochen."))
                    Exit Sub

            End Select

            ' The confirmation defaults to No. Only after Yes is the address anonymised, and the
            ' same record is then selected again.
            If MsgBox(_T("Wollen Sie den Namen und die Adresse der Person wirklich anonymisieren?"),
                        CType(vbYesNo + vbExclamation + vbDefaultButton2, MsgBoxStyle)) = MsgBoxResult.Yes Then

                adrPerson.Anonymise()
                Me.DataExplorer.SelectItem(rid, False)
            End If
        End If

    End Sub

    Private Sub CopyActiveRecord()

        Dim ridParent As clRowIdentifier
        Dim rdNew As clRowData

        If Not Me.DataExplorer.ActiveTab.SelectedItem Is Nothing Then

            ridParent = Me.DataExplorer.ActiveTab.SelectedItem()

            If Settings.DBProps.MLMModus.Value Then
                If ridParent.Table.TableID = "10" Then
                    ridParent.Table = xtbl.BE.Table        'CB und BE haben dieselben Keys
                End If
            End If

            ' Copying is refused for table "21" with an info message.
            If ridParent.TableID = "21" Then
                ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
                Exit Sub
            End If

            ' The clone serves as default values for the new record, so the copy starts with the
            ' source's field values.
            rdNew = Me.DataBlock.GetRow(ridParent, False, False).Clone

            ' When the table has read-only columns, the clone's ReadOnly flag is cleared before it
            ' is used as the template.
            If rdNew.Table.ContainsReadOnlyColumn Then
                rdNew.ReadOnly = False
            End If

            ' Copying goes through the two-argument AddNewRecord, so CheckTagActionAddNew can
            ' still block it.
            Me.AddNewRecord(ridParent.Table.TableID, rdNew)

        End If

    End Sub

    ''' <summary>
    ''' Passes the explorer's Saved and ShowForm events on as this form's own events, with the same
    ''' arguments.
    ''' </summary>
    Private Sub mctrDataExplorer_Saved(Sender As ucDataExplorer, oItem As clRowIdentifier) Handles mctrDataExplorer.Saved
        RaiseEvent Saved(Sender, oItem)
    End Sub

    Private Sub mctrDataExplorer_ShowForm(Sender As ucDataExplorer, frmNew As frmDataPaneForm) Handles mctrDataExplorer.ShowForm
        RaiseEvent ShowForm(Sender, frmNew)
    End Sub

    ''' <summary>
    ''' Exceptions from AdditionalFunctionClick handlers are caught here and shown, so they do not
    ''' leave the toolbar event.
    ''' </summary>
    Private Sub mctrToolbar_AdditionalFunctionClick(sender As Object, e As System.EventArgs) Handles mctrToolbar.AdditionalFunctionClick
        Try
            RaiseEvent AdditionalFunctionClick(sender, e)
        Catch ex As Exception
            ShowError(ex, _T("Bei hinzufügen der Aktion ist ein Fehler aufgetreten."))
        End Try
    End Sub

    Private Sub mctrDataExplorer_SplitterChanged(Sender As ucDataExplorer) Handles mctrDataExplorer.SplitterChanged
        SaveSplitter(Me)
    End Sub

    ''' <summary>
    ''' Empty base hook for derived forms.
    ''' </summary>
    Friend Overridable Sub SelectSubItem(riSub As clRowIdentifier)
    End Sub

    Public Overrides Function GetPrintInfo() As clPrintInfo
        Dim pi As New clPrintInfo
        ' The print image is the active data pane tab's child form drawn to a metafile, printed at
        ' that form's size.
        pi.mf = Me.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.DrawToMetafile
        pi.currentPage = 0
        pi.Size = Me.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.Size
        ' The header is the software name and the database, plus the record caption when a
        ' selection exists. The footer keeps the [date], [page] and [totalpages] placeholders as
        ' literal text.
        pi.Header = SoftwareName & " - " & Settings.Database
        If Not Me.DataExplorer Is Nothing AndAlso
           Not Me.DataExplorer.ActiveTab Is Nothing AndAlso
           Not Me.DataExplorer.ActiveTab.SelectedItem Is Nothing Then
            pi.Header += " - " & DataBlock.GetRecordCaption(Me.DataExplorer.ActiveTab.SelectedItem)
        End If
        pi.Footer = "[date] - Seite [page] von [totalpages]"
        Return pi
    End Function

    Public Shared Function GetForm(DataBlock As clDataBlock, strTableID As String) As frmDataExplorerForm
        Dim frm As frmDataExplorerForm = Nothing
        ' Table IDs are tested in order and the first matching branch wins. Each frame is obtained
        ' with a new data block from the engine labelled "clVBA:SetSelectedRecord", and any table
        ' not listed falls back to the running main form.
        If strTableID.IsAnyOf("21", "23", "2A", "29") Then
            frm = frmFrameFirmaProdukt.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("A0", "98", "9D") Then
            frm = frmFrameProzesse.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("91") Then
            frm = frmFrameCustomForms.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("97", "90", "B1", "7F", "7E") Then
            frm = frmFrameBerichtsdesigner.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("9E", "9G") Then
            frm = frmFrameCampaign.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"), False)
        ElseIf strTableID.IsAnyOf("6F", "6A") Then
            frm = frmFrameFondsCalc.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("99", "6A") Then
            frm = frmFrameFondsCalc.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("R7", "R6") Then
            frm = frmFrameRisiko.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("P0") Then
            frm = frmFramePlan.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("89") Then
            frm = frmFrameCommon.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("8E", "8F") Then
            ' This branch depends on a licence check. Without the licence an info message is shown
            ' and frm stays Nothing, so Nothing is returned; the "7S" branch works the same way.
            If LicenseCheckPositive(enLicenseTask.StartIxbeRenMaterialManagement) Then
                frm = frmFrameMaterialManagement.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
            Else
                mdTools.ShowInfo(_T(""), Nothing)
            End If
        ElseIf strTableID.IsAnyOf("2F", "2G") Then
            frm = frmFrameTag.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        ElseIf strTableID.IsAnyOf("7S") Then
            If LicenseCheckPositive(enLicenseTask.StartIxbeRenCaseManagement) Then
                frm = frmFrameCase.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
            Else
                mdTools.ShowInfo(_T(""), Nothing)
            End If
        ElseIf strTableID.IsAnyOf("08", "06", "64", "7M", "79", "02", "01", "04", "07") Then
            frm = frmFrameCommon.GetInstance(DataBlock.GetDataEngine().GetNewDataBlock("clVBA:SetSelectedRecord"))
        Else
            frm = GetRunningMainForm()
        End If
        Return frm
    End Function

    Public Sub SelectItemWithSubItem(oIdentifier As clRowIdentifier, oSubIdentifier As clRowIdentifier)
        Dim result = SelectItemWithSubTab(oIdentifier, oSubIdentifier.TableID)
        If result Then
            ' The sub record is selected in the active tab of the data pane only after
            ' SelectItemWithSubTab has shown the record and the sub tab.
            Dim oDataPaneTab = (DirectCast(Me.DataExplorer.tabList.SelectedTab, ucDataExplorer.ucDataExplorerTab)).ActiveDataPane.ActiveTab
            If Not oSubIdentifier Is Nothing Then
                oDataPaneTab.SelectSubItem(oSubIdentifier)
            End If
        End If
    End Sub


    Public Function SelectItemWithSubTab(oIdentifier As clRowIdentifier, strTableId As String) As Boolean
        ' Selects the record, then works on the active data pane of the selected explorer tab. If
        ' the record's own table is requested, for example "10" for a record in "10", the pane's
        ' first tab (index 0) is shown. Otherwise a tab with that table ID is tried, and if none
        ' is found a hint is shown and False is returned.
        Me.DataExplorer.SelectItem(oIdentifier)
        Dim oDataPane = (DirectCast(Me.DataExplorer.tabList.SelectedTab, ucDataExplorer.ucDataExplorerTab)).ActiveDataPane
        If oIdentifier.TableID.Equals(strTableId) Then
            oDataPane.ShowTab(0)
            Return True
        ElseIf oDataPane.TryShowTabWithTableId(strTableId) Then
            Return True
        End If
        ShowHint(_TF("Für die Tabelle {0} konnte kein Tab gefunden werden.", strTableId))
        Return False
    End Function

End Class
