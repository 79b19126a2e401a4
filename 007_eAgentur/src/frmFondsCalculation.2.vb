' Event handlers for a pane that edits the calculation items of the current run, moRun, which are
' shown in gridCalcItems. Two extra grid columns let the user edit an item's parameters under a
' row lock and delete its booked transaction set. Locks the user keeps holding are collected in
' mColLocks and released only on navigation or when the form closes. Toolbar buttons run or test
' the calculation, book values, copy items (within the period, from the previous period, or into
' another period and profile), delete and add items, compute statistics and create payment files.
' Most actions refuse to start while mctrDataExplorer is dirty, report edits through
' RaiseChanged(Me, "6F") and redraw with gridCalcItems.Refresh and ShowResults.
Imports eAgentur.Fonds_Controls


Imports MimeKit


Partial Public Class frmFondsCalculation
    Inherits frmDataPaneForm

    Private Sub gridCalcItems_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles gridCalcItems.AddIndividualColumns
        ' Columns are added only in the call where bBefore is False, so they come after the grid's
        ' standard columns.
        If bBefore = False Then
            ' Parameter edit button. It works on a copy of the bound row, so oRes.Row stays
            ' untouched unless the dialog returns OK and the copy really differs.
            gridCalcItems.AddColumn("Param", "Param", Nothing, Sub(oRow As DataGridViewRow)
                                                                   Dim oRes As clFondsCalcItem = oRow.DataBoundItem
                                                                   oRes.SetDataBlock(DataBlock)


                                                                   Dim oClonedCalcItemRow As clRowData = oRes.Row.Clone()
                                                                   ' A second clone goes into DataBlock.Rows under the
                                                                   ' row's table, so the block's entry is a separate
                                                                   ' object from both oRes.Row and the clone the dialog
                                                                   ' fills.
                                                                   DataBlock.Rows.Item(oClonedCalcItemRow.Table) = oClonedCalcItemRow.Clone()

                                                                   Dim oLock As clSessionInfo.clLockAction = Nothing
                                                                   ' The tag identifies one item within the current
                                                                   ' fill basis. For example, basis key "A", row key
                                                                   ' "7" and owner "B" give "A_7_B". Matching tags let
                                                                   ' an edit reuse a lock already held from an earlier
                                                                   ' edit instead of requesting a second one.
                                                                   Dim sTag As String = String.Concat(moFillBasis.Key, "_", oClonedCalcItemRow.Key, "_", oClonedCalcItemRow.Owner)
                                                                   For Each oCurrLock In mColLocks
                                                                       If oCurrLock.Tag.Equals(sTag) Then
                                                                           oLock = oCurrLock
                                                                           Exit For
                                                                       End If
                                                                   Next
                                                                   ' A new lock is created only when no held lock
                                                                   ' matches. It is scoped to the fill basis owner.
                                                                   If oLock Is Nothing Then oLock = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enFondsCalc, moFillBasis.Owner, sTag)

                                                                   ' Requests the lock with argument 8. The result is
                                                                   ' read from oLock.Success below.
                                                                   oLock.LockAction(8)

                                                                   If oLock Is Nothing Then
                                                                       ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
                                                                       Return
                                                                   End If

                                                                   If oLock.Success Then
                                                                       Using SetHourglass(Me)
                                                                           Using oParamDialog As New frmCustomFormDialog(DataBlock, "Berechnung_Parameter", _T(""), "", True, True, Nothing, False, False)
                                                                               ' On OK, the dialog's field values are written into
                                                                               ' the clone. They reach the bound item only if the
                                                                               ' diff finds changed fields.
                                                                               If oParamDialog.ShowAndFill(oClonedCalcItemRow, True, Nothing, Me) = Windows.Forms.DialogResult.OK Then
                                                                                   oClonedCalcItemRow.SetFieldData(oParamDialog.GetFieldData())
                                                                                   ' Compares the edited clone against the original
                                                                                   ' row. An empty diff means nothing changed, so no
                                                                                   ' change event is raised and the item is not
                                                                                   ' refilled.
                                                                                   Dim oDiff As clRowData = oClonedCalcItemRow.Diff(oRes.Row, True, False)
                                                                                   If oDiff.Fields.Count > 0 Then
                                                                                       RaiseChanged(Me, "6F")
                                                                                       oRes.FillObject(oClonedCalcItemRow)
                                                                                       gridCalcItems.Refresh()
                                                                                   End If

                                                                                   ' Rows still prepared for adding have their lock
                                                                                   ' released at once. Otherwise the lock is kept in
                                                                                   ' mColLocks, without duplicates, until navigation or
                                                                                   ' closing.
                                                                                   If oRes.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                                                                                       oLock.ReleaseAction()
                                                                                   Else
                                                                                       If mColLocks.Contains(oLock) = False Then mColLocks.Add(oLock)
                                                                                   End If
                                                                               Else
                                                                                   ' On cancel, the lock is released when the explorer
                                                                                   ' has no unsaved changes, or when the row was never
                                                                                   ' stored. Otherwise the lock stays held.
                                                                                   If mctrDataExplorer.Dirty = False Then
                                                                                       oLock.ReleaseAction()
                                                                                   ElseIf oRes.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                                                                                       oLock.ReleaseAction()
                                                                                   End If
                                                                               End If
                                                                               ShowResults()
                                                                               Return
                                                                           End Using
                                                                       End Using
                                                                   Else
                                                                       ShowInfo(_T(""), oLock.GetWarnMessage(True, True), _T(""), Nothing, Nothing)
                                                                       Return
                                                                   End If
                                                               End Sub, "edit,16", "", 1, "")
            ' Delete button for an item's booked transaction set. The cast to clButtonColumn lets
            ' an Enabled predicate be attached to the new column.
            DirectCast(gridCalcItems.AddColumn("Daten löschen", "DeleteData", Nothing, Sub(oRow As DataGridViewRow)
                                                                                           Dim oCalcItem As clFondsCalcItem = oRow.DataBoundItem
                                                                                           Try
                                                                                               ' mbInDeletion disables this button in every row
                                                                                               ' while a deletion runs. Early Returns still pass
                                                                                               ' through Finally, which clears the flag and
                                                                                               ' redraws.
                                                                                               Me.mbInDeletion = True
                                                                                               If oCalcItem.TransaktionsID Is Nothing Then Return
                                                                                               ' Deletion is refused while the data engine already
                                                                                               ' has a transaction open.
                                                                                               If DataBlock.GetDataEngine.ExecLayer.TransactionRunning Then

                                                                                                   ShowHint(_T(""))
                                                                                                   Return
                                                                                               End If

                                                                                               ' The transaction ID is cleared, the item saved and
                                                                                               ' its statistics recomputed only when
                                                                                               ' DeleteTransactionSet reports success. Otherwise
                                                                                               ' the item keeps its ID.
                                                                                               If clFondsTransactionSet.DeleteTransactionSet(DataBlock, oCalcItem.TransaktionsID.Value, oCalcItem.Owner, True, Me) = True Then
                                                                                                   oCalcItem.TransaktionsID = Nothing
                                                                                                   oCalcItem.Save(Me.DataBlock)
                                                                                                   oCalcItem.CalcStat(Me.DataBlock)
                                                                                               End If

                                                                                           Catch ex As Exception
                                                                                               Throw
                                                                                           Finally
                                                                                               Me.mbInDeletion = False
                                                                                               gridCalcItems.Refresh()
                                                                                               Me.ShowResults()
                                                                                           End Try
                                                                                       End Sub, "delete,16", "", 2, ""), ucDataGridView.clButtonColumn).Enabled = Function(oRow As DataGridViewRow)
                                                                                                                                                                      Dim oCalcItem As clFondsCalcItem = oRow.DataBoundItem
                                                                                                                                                                      ' Parsed as (TransaktionsID Is Nothing) = False. The
                                                                                                                                                                      ' button is enabled only for items that have a
                                                                                                                                                                      ' transaction ID, and only while no deletion is
                                                                                                                                                                      ' running.
                                                                                                                                                                      Return oCalcItem.TransaktionsID Is Nothing = False AndAlso Me.mbInDeletion = False
                                                                                                                                                                  End Function


        End If
    End Sub


    ''' <summary>
    ''' Changing period or filter first releases every held lock, because the tags belong to the
    ''' items previously shown. It then reloads the data if a fill basis is set. Load errors are
    ''' shown and not thrown.
    ''' </summary>
    Private Sub Navigator_Navigated(sender As Object) Handles Navigator.Navigated
        If mColLocks IsNot Nothing Then
            For Each oLock In mColLocks
                oLock.ReleaseAction()
            Next
            mColLocks.Clear()
        End If
        If moFillBasis IsNot Nothing Then
            Try
                LoadData()
            Catch ex As Exception
                ShowError(ex, Nothing, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Releases the same locks on closing, so no item edited in this form stays locked afterwards.
    ''' </summary>
    Private Sub Form_Closing() Handles Me.Closing
        If mColLocks IsNot Nothing Then
            For Each oLock In mColLocks
                oLock.ReleaseAction()
            Next
            mColLocks.Clear()
        End If
    End Sub

    Public Overrides Sub LeavePane()
    End Sub

    ''' <summary>
    ''' On entering the pane with unsaved explorer changes, the user is asked first. Only result
    ''' 1000 saves. Any other answer leaves the changes pending. The count is updated in every case.
    ''' </summary>
    Public Overrides Sub EnterPane()
        If mctrDataExplorer.Dirty Then
            Dim iRes As Integer = ShowInfo(_T(""), _T(""), _T(""), Nothing, {_T(""), _T("")})
            If iRes = 1000 Then
                mctrDataExplorer.Save(True, Nothing)
            End If
        End If
        UpdateCount()
    End Sub

    ''' <summary>
    ''' One handler for the run button and both test buttons. A run counts as a test when either
    ''' test button is the sender.
    ''' </summary>
    Private Sub btRunAction_Click(sender As Object, e As EventArgs) Handles btRunAction.Click, btTestFull.Click, btTestSingleContract.Click
        If mctrDataExplorer.Dirty Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub

        End If
        Dim sCalcProduct As String = ""
        Dim sCalcCompany As String = ""
        ' A single-contract test takes the first checked item's BerechnungsEbene. The explorer's
        ' current selection must match that level, and it supplies the product or company key to
        ' restrict the run to.
        If sender Is btTestSingleContract Then
            If moRun.CheckedItems.Count = 0 Then
                ShowError(_T(""))
                Exit Sub
            End If
            ' Level "20" accepts only a selected item from table "20", whose key becomes the
            ' product.
            If moRun.CheckedItems.First().BerechnungsEbene = "20" Then
                If frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.TableID <> "20" Then
                    ShowError(_T(""))
                    Exit Sub
                End If
                sCalcProduct = frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.Key
            ElseIf moRun.CheckedItems.First().BerechnungsEbene = "80" Then
                If frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.TableID = "20" Then
                    sCalcCompany = MakeText(DataBlock.GetDomFirst("20610", {New String() {"20000", frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.Key}}))
                    sCalcProduct = frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.Key
                    If ShowInfo(_T(""), _T(""), Nothing, Nothing, {_T(""), _T("")}) = 2000 Then
                        Exit Sub
                    End If
                ElseIf frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.TableID = "80" Then
                    sCalcCompany = frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.Key
                Else
                    ShowError(_T(""))
                    Exit Sub
                End If
            End If
        End If
        Using oCallback As New clProgressCallback(1, Me)
            ' The test flag is true for btTestFull and btTestSingleContract, and false for
            ' btRunAction.
            RunAction(oCallback, sCalcProduct, sCalcCompany, sender Is btTestFull OrElse sender Is btTestSingleContract)
        End Using
        gridCalcItems.Refresh()
        ShowResults()
    End Sub

    ''' <summary>
    ''' Booking is blocked while the explorer is dirty. The grid and results are redrawn after the
    ''' progress scope is disposed.
    ''' </summary>
    Private Sub btWerteEinbuchen_Click(sender As Object, e As EventArgs) Handles btWerteEinbuchen.Click
        If mctrDataExplorer.Dirty Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub
        End If
        Using oCallback As New clProgressCallback(1, Me)
            RunBooking(oCallback)
        End Using
        gridCalcItems.Refresh()
        ShowResults()
    End Sub

    ''' <summary>
    ''' Shared by three copy buttons. Only copying to another period demands a clean explorer,
    ''' because that path saves rows and reselects the explorer item.
    ''' </summary>
    Private Sub btCopy_Click(sender As Object, e As EventArgs) Handles btCopy.Click, btCopyPrevPeriod.Click, btCopyOtherPeriod.Click
        If mctrDataExplorer.Dirty AndAlso sender Is btCopyOtherPeriod Then
            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub
        End If


        Dim oColCopy As New List(Of clRowData)
        Dim oCompanies As New List(Of String)
        ' Each selected item becomes an add-new clone carrying a fresh counter value from its
        ' table. The distinct owners are gathered to decide whether a product can be asked for.
        For Each oRow As DataGridViewRow In gridCalcItems.SelectedRows
            Dim oExists As clFondsCalcItem = DirectCast(oRow.DataBoundItem, clFondsCalcItem)
            If oCompanies.Contains(oExists.Owner) = False Then oCompanies.Add(oExists.Owner)

            Dim oCopyRow As clRowData = oExists.Row.CloneForAddNew(oExists.Row.Table.GetCounterValue(DataBlock))
            oColCopy.Add(oCopyRow)
        Next

        ' With nothing selected, btCopyPrevPeriod fetches the latest run of the same profile and
        ' owner whose WirtschaftsPeriode sorts below the current term. The join to Fonds_BR limits
        ' this to runs that have calculations. Single quotes in each value are doubled before
        ' embedding.
        If oColCopy.Count = 0 AndAlso sender Is btCopyPrevPeriod Then
            Dim prevCalcPeriodStaement As String = $"SELECT TOP 1 Agentur_BL_BerechnungsLaeufe.* FROM Agentur_BP_BerechnungsProfile INNER JOIN Agentur_BL_BerechnungsLaeufe ON BL_CalcProfile = BP_ID AND BL_Owner = BP_Owner INNER JOIN Fonds_BR_Berechnungen ON BR_BerechnungsLauf = BL_ID AND BR_Vertrieb = BL_Owner WHERE BP_ID = '{Replace(moFillBasis.Key, "'", "''")}' AND BP_Owner = '{Replace(moFillBasis.Owner, "'", "''")}' AND BL_WirtschaftsPeriode < '{Replace(Navigator.CurrentTerm, "'", "''")}' ORDER BY BL_WirtschaftsPeriode desc"
            Dim prevCalcPeriodRow As clRowData = Nothing
            Try
                prevCalcPeriodRow = DataBlock.GetDataEngine.GetRowDataFromQuery(prevCalcPeriodStaement, Nothing)
            Catch ex As Exception
                ShowError(Me, _T(""))
            End Try

            If prevCalcPeriodRow Is Nothing Then GoTo exitHere


            Dim prevCalcPeriod As clFondsCalcRun = New clFondsCalcRun(DataBlock, New clRowData(prevCalcPeriodRow))
            Dim result As Integer = ShowInfo(_T(""),
                                             _TF("Möchten Sie die {1} Berechnungsläufe aus dem Zeitraum {0} kopieren?", prevCalcPeriod.Period, prevCalcPeriod.Items.Count.ToString()),
                                             Nothing,
                                             Nothing,
                                             {_T(""), _T("")})

            ' Only result 1000 copies. Any other answer leaves oColCopy empty, so the path below
            ' adds nothing.
            If result = 1000 Then
                For Each oExists In prevCalcPeriod.Items
                    Dim oCopyRow As clRowData = oExists.Row.CloneForAddNew(oExists.Row.Table.GetCounterValue(DataBlock))
                    ' The period text inside field 6I803 is replaced by the current term. For
                    ' example, a value "X_P1" copied from period "P1" into term "P2" becomes
                    ' "X_P2".
                    oCopyRow.SetFieldData("6I803", oCopyRow.FieldData("6I803", Nothing).ValueString.Replace(prevCalcPeriod.Period, Navigator.CurrentTerm), False)
                    oColCopy.Add(oCopyRow)
                Next
            End If


        ElseIf oCompanies.Count = 1 Then
            ' When every selected item belongs to one owner, the user picks a product of that
            ' company, and all copies are reassigned to it. Cancelling ends the handler without
            ' adding anything.
            Dim sProduct As String = frmComboBoxBox.AskProduct(DataBlock, ParentForm, oCompanies.First, "")
            If IsNotEmpty(sProduct) = False Then GoTo exitHere
            For Each oExists As clRowData In oColCopy
                oExists.Owner = sProduct

            Next
        End If

        If sender Is btCopyOtherPeriod Then
            Dim sText As String
            ' Zero copies end the handler. One copy and several copies use different prompt texts.
            If oColCopy.Count = 1 Then
                sText = _T("")
            ElseIf oColCopy.Count > 1 Then
                sText = _T("")
            Else
                GoTo exitHere

            End If
            ' The "|code" suffix attached to each button text sets the value ShowInfo returns for
            ' that button, which the Select Case below branches on.
            Dim dres As Integer = ShowInfo(_T(""), sText, Nothing, Nothing, {String.Concat(_T(""), "|1000"),
                                                                String.Concat(_T(""), "|2000"),
                                                                String.Concat(_T(""), "|3000"),
                                                                String.Concat(_T(""), "|9000")})

            ' Both the flag and the term are read from the run's current profile, before the
            ' dialog may switch to another profile. They decide the period handling below
            ' whichever profile is chosen.
            Dim sCalcProfile As String = moRun.CalcProfile
            Dim oProfil As clRowData = DataBlock.GetRow(New clRowIdentifier(sCalcProfile, xtbl.BP.Table), False, False)
            Dim bTermTypeFromProfile As Boolean = oProfil.FieldData("6F806", Nothing).ValueIntegerNullable.HasValue
            Dim sTermFromProfile As String = oProfil.FieldData("6F807", Nothing).ValueString

            Select Case dres
                ' 1000 keeps the current profile.
                Case 1000 'Bereits hier erzeugter Lauf
                ' 2000 lets the user pick an existing profile. Picking the current one keeps the
                ' row already loaded.
                Case 2000 'Neuer Lauf vorhandenem Profil zuweisen
                    Dim newCalcProfile As clRowIdentifier = frmComboBoxBox.AskExRow(DataBlock,
                                                                                    _T(""),
                                                                                    _T(""),
                                                                                    "list,6F|listsort,6F800",
                                                                                    Nothing,
                                                                                    Me,
                                                                                    frmComboBoxBox.enStyle.enCombo,
                                                                                    "")
                    If newCalcProfile Is Nothing Then GoTo exitHere
                    If newCalcProfile.Equals(oProfil.Identifier) Then
                        'nix
                    Else
                        oProfil = DataBlock.QueryRow(newCalcProfile, False)
                    End If
                ' 3000 creates a profile from a user-entered name through the add-new helper. The
                ' result is marked prepared for adding, so an abort below can treat it as unsaved.
                Case 3000 'neues Profil erzeugen
                    Dim sName As String = String.Empty
                    If TextInputBox(Me, _T(""), _T(""), sName, Nothing, Nothing) = DialogResult.OK Then
                        If IsEmpty(sName) Then GoTo exitHere
                        Dim oNewCalcProfile As clRowData = DataBlock.GetNewRowWithAutocounter(xtbl.BP.Table, Nothing)
                        oNewCalcProfile.SetFieldData(New clRowData.clFieldData("6F800", sName))

                        Dim matchUp As clRowIdentifier = clAddNewHelper.AddNewRecord(FindAncestor(Of frmDataExplorerForm)(Me, 100), "6F", oNewCalcProfile)
                        If matchUp Is Nothing Then GoTo exitHere

                        oProfil = New clRowData(matchUp)
                        oProfil.SetFieldData(New clRowData.clFieldData("6F800", sName))

                        oProfil.Status = clRowData.enRowStatus.enPreparedForAdding

                    Else
                        GoTo exitHere
                    End If
                ' Any other result, including the 9000 button, ends the handler without copying.
                Case Else
                    Exit Sub
            End Select


            Dim sPeriod As String = ""
            ' When the profile has a term type, the user enters the target term. An empty 6F806 on
            ' the chosen profile seeds the input with the navigator's term. Otherwise it is seeded
            ' with the stored term type cast to enCalcTermTypes.
            If bTermTypeFromProfile Then
                Dim res As clCalcTerms
                If oProfil.FieldData("6F806", Nothing).Empty Then
                    res = frmCalcTermInput.ShowInputWithAbortResult(Navigator.CurrentTerm, True)
                Else
                    res = frmCalcTermInput.ShowInputWithAbortResult(CType(oProfil.FieldData("6F806", Nothing).ValueInteger, clCalcTerms.enCalcTermTypes), False)
                End If

                ' Aborting the term input discards a newly created profile by clearing the dirty
                ' flag and reselecting the original profile, then ends the handler.
                If res Is Nothing Then
                    If oProfil.Status = clRowData.enRowStatus.enPreparedForAdding Then
                        mctrDataExplorer.Dirty = False
                        mctrDataExplorer.SelectItem(New clRowIdentifier(sCalcProfile, xtbl.BP.Table), False)

                    End If
                    Exit Sub
                End If
                ' A profile without a term type adopts the entered one. Otherwise the period is
                ' the original profile's stored term, written into 6F807 if empty.
                If oProfil.FieldData("6F806", Nothing).Empty Then oProfil.SetFieldData("6F806", MakeInt(res.TermType), False)
                sPeriod = res.Term

            Else
                sPeriod = sTermFromProfile
                If oProfil.FieldData("6F807", Nothing).Empty Then oProfil.SetFieldData("6F807", sPeriod, False)

            End If


            ' The profile is saved before the run lookup, because the run is matched on its key.
            oProfil.Save(DataBlock, Nothing, Nothing)


            ' Finds the run for this profile and period, or creates and saves one, so copies to a
            ' period that already has a run join that run.
            Dim runSelect As clSQLQueryNew = New clSQLQueryNew(xtbl.BL.Table, enSqlFlags.None)
            runSelect.Where.AddSimplePart("6H66F", oProfil.Key)
            runSelect.Where.AddSimplePart("6H62B", sPeriod)
            Dim oRunRow As clRowData = runSelect.GetFirstRowData(DataBlock)
            If oRunRow Is Nothing Then
                oRunRow = DataBlock.GetNewRowWithAutocounter(xtbl.BL.Table, Nothing)
                oRunRow.SetFieldData("6H66F", oProfil.Key, False)
                oRunRow.SetFieldData("6H62B", sPeriod, False)
                oRunRow.Save(DataBlock, Nothing, Nothing)
            End If

            Dim oRun As clFondsCalcRun = New clFondsCalcRun(DataBlock, oRunRow)

            ' Each copy is attached to the target run with the chosen period and saved
            ' immediately. Nothing is left pending in moRun.
            For Each oCopy In oColCopy
                Dim oCopied As clFondsCalcItem = oRun.AddItem(oCopy, sPeriod)
                oCopied.Save(DataBlock)
            Next
            ' Clears dirty and shows the target profile on its first tab. Setting
            ' Navigator.CurrentTerm, or raising Navigated when the term is fixed, reloads the data
            ' and releases held locks.
            mctrDataExplorer.Dirty = False
            mctrDataExplorer.SelectItem(oProfil, False)
            mctrDataExplorer.ActiveTab.ActiveDataPane.ShowTab(mctrDataExplorer.ActiveTab.ActiveDataPane.tabData.TabPages(0), False)

            If bTermTypeFromProfile Then
                Navigator.CurrentTerm = sPeriod
            Else
                Navigator.RaiseNavigatedEvent()
            End If


            Exit Sub

        End If
        ' For btCopy and btCopyPrevPeriod, the copies join the current run under the navigator's
        ' fixed interval. SelectedItem is set on each pass, so the last added item ends up
        ' selected.
        gridCalcItems.ClearSelection()
        For Each oRow In oColCopy
            gridCalcItems.SelectedItem = moRun.AddItem(oRow, Navigator.FixedIntervall)
        Next
        RaiseChanged(Me, "6F")

exitHere:

    End Sub

    ''' <summary>
    ''' All selected items are checked before any is removed. One item with a transaction ID aborts
    ''' the whole deletion, so either every selected item goes or none does.
    ''' </summary>
    Private Sub btDelete_Click(sender As Object, e As EventArgs) Handles btDelete.Click
        Dim oColDelete As New List(Of clFondsCalcItem)
        For Each oRow As DataGridViewRow In gridCalcItems.SelectedRows
            Dim oExists As clFondsCalcItem = DirectCast(oRow.DataBoundItem, clFondsCalcItem)
            oColDelete.Add(oExists)
            If oExists.TransaktionsID IsNot Nothing Then
                ShowError(_TF("Die Berechnung {0}/{1} hat bereits berechnete Werte. Transaktionen müssen getrennt gelöscht werden.", oExists.Name, oExists.TransaktionsID.Value))
                Exit Sub
            End If
        Next
        ' Items are only removed from moRun.Items here. RaiseChanged marks the pane as changed
        ' rather than saving.
        For Each oRow In oColDelete
            moRun.Items.Remove(oRow)
        Next
        RaiseChanged(Me, "6F")
    End Sub

    Private Sub btAddNew_Click(sender As Object, e As EventArgs) Handles btAddNew.Click
        ' Adding needs either an enabled filter or a fixed interval. Otherwise the user is
        ' informed and nothing is added.
        If Navigator.FilterEnabled = False AndAlso String.IsNullOrEmpty(Navigator.FixedIntervall) Then

            ShowInfo(_T(""), _T(""), Nothing, Nothing, Nothing)
            Exit Sub
        End If
        ' Each product or company returned by the picker becomes a new item for the current term.
        ' An empty selection adds nothing.
        For Each sProduct In frmComboBoxBox.AskProductOrCompany(DataBlock, Me.ParentForm, Nothing, Nothing)
            moRun.AddItem(sProduct, Navigator.CurrentTerm)
            RaiseChanged(Me, "6F")
        Next
    End Sub

    Private Sub btCalcStats_Click(sender As Object, e As EventArgs) Handles btCalcStats.Click
        ' The progress total equals the grid row count, and each item's owner is shown while its
        ' statistics are computed.
        Using oCallback As New clProgressCallback(gridCalcItems.Rows.Count, Me)
            For Each oRow As DataGridViewRow In gridCalcItems.Rows
                Dim oItem As clFondsCalcItem = DirectCast(oRow.DataBoundItem, clFondsCalcItem)
                oCallback.Increment(1, oItem.Owner)
                oItem.CalcStat(DataBlock)
            Next
            ' After the computation, the three statistic columns are shown at width 120.
            For Each sHideField As String In {"StatValueSum", "StatOposSum", "StatPaymentSum"}
                gridCalcItems.Columns(sHideField).Width = 120
                gridCalcItems.Columns(sHideField).Visible = True
            Next

            gridCalcItems.Refresh()
        End Using
    End Sub

    Private Sub btnSimulatePaymentFile_Click(sender As Object, e As EventArgs) Handles btnSimulatePaymentFile.Click
        ' Runs the payment file path in test mode. btnDTAUS runs the same path for real.
        CreateOrTestDTAUS(True)
    End Sub

    Private Sub btnDTAUS_Click(sender As Object, e As EventArgs) Handles btnDTAUS.Click
        CreateOrTestDTAUS()
    End Sub

    Private Sub CreateOrTestDTAUS(Optional bTestMode As Boolean = False)
        Try
            Cursor = Cursors.WaitCursor
            ' The previous due date is moved to mLastDueDate and mDueDate is cleared. Only a value
            ' assigned after this point can serve as the fallback below.
            mLastDueDate = mDueDate
            mDueDate = Nothing

            'Trivialversion
            Dim iCreatedAccounts As Integer = 0
            Using oCallback As New clProgressCallback(moRun.CheckedItems.Count, Me)
                ' CreateDTAUS returns a count per checked item, which is summed. If the user
                ' cancels, the method exits at once. Using disposes the progress callback, and
                ' Finally restores the cursor.
                For Each oItem As clFondsCalcItem In moRun.CheckedItems
                    oCallback.IncrementQuick(1)
                    iCreatedAccounts += CreateDTAUS(oItem, bTestMode)
                    If oCallback.UserTerminated Then Exit Sub
                Next
            End Using

            ' The payment dialog follows only when at least one account was created.
            If iCreatedAccounts > 0 Then
                Dim oCompanies As New List(Of String)

                Dim sDueDate As Date?

                ' The due date comes from the first checked item that has one. mDueDate is used
                ' only when no checked item has a due date. Without either, a hint is shown and no
                ' dialog opens.
                For Each oItem In moRun.CheckedItems
                    If oItem.DueDate.HasValue Then
                        sDueDate = oItem.DueDate.Value
                        Exit For
                    End If
                Next
                For Each oItem In moRun.CheckedItems
                    If oCompanies.Contains(oItem.Owner) = False Then oCompanies.Add(oItem.Owner)
                Next

                If sDueDate Is Nothing AndAlso mDueDate Is Nothing Then
                    ShowHint(_T(""))
                    Exit Sub
                End If

                ' One payment dialog opens per distinct owner of the checked items. Each is
                ' identified with the company key as both key and owner in table PR.
                For Each sCompany In oCompanies
                    Dim oFrm As New frmZahlungsVerkehr(DataBlock, New clRowIdentifier(sCompany, sCompany, xtbl.PR.Table))
                    oFrm.RunDialog(If(sDueDate.HasValue, sDueDate.Value, mDueDate.Value))
                Next
            End If
        Catch ex As Exception
            ShowError(ex, _T(""), True)
        Finally
            Cursor = Cursors.Default

        End Try
    End Sub

End Class
