' Drives a batch-booking editor: a grid bound to the transaction list mTransactions and a detail
' pane whose controls map onto CurrentTrans properties by their "ctl" name prefix. Moving the grid
' selection offers to save pending edits, then loads the newly selected transaction through
' ShowCurrent. Save validates the form, writes control values back by the same naming rule,
' reconciles the linked import booking and open-item amount, and redisplays. Delete runs a delete
' interaction and applies the changes it reports to the in-memory list. EnableActions and
' EnableActions2 derive button and label states from CurrentTrans and the user's rights, with
' mbSuppressChangedEvents raised while controls are filled.
Imports eAgentur.Fonds
Imports eAgentur.Fonds.clAccountTransaction_imp.enDocumentType
Imports eAgentur.Fonds.clOpos.enOPOSTransactionType
Imports eAgentur.Fonds.clAccountTransaction_exp
Imports eAgentur.Fonds.clFondsTransaction_new
Imports eAgentur.Fonds.clFonds.enFondsType

Partial Public Class frmStapelBuchung
    Inherits frmManagedForm

    ''' <summary>
    ''' Selects the grid's last row and puts the cursor into the document date field; any exception
    ''' is shown to the user instead of being passed on.
    ''' </summary>
    Private Sub SelectLastRow()
        Try
            Me.gridTrans.SelectLastRow(True)

            Me.ctlDocumentDate.SetFocus()
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    Private Sub cmdDeleteTransaction_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteTransaction2.Click, cmdDeleteTransaction.Click
        ' The delete interaction reports transactions by identifier, so each one is matched here
        ' against mTransactions with a linear Identifier.Compare search; the instance found is the
        ' one the grid shows, and Nothing (no match) makes the loops below skip that entry.
        Dim pFindTrans As New Func(Of clFondsTransaction_new, clFondsTransaction_new)(
            Function(t As clFondsTransaction_new) As clFondsTransaction_new
                For Each trans As clFondsTransaction_new In Me.mTransactions
                    If trans.Identifier.Compare(t.Identifier) Then
                        Return trans
                    End If
                Next

                Return Nothing
            End Function)

        Try
            ' ShowInfo returns the code of the chosen option, so only 1000 ("Ja") goes on to
            ' delete; 2000 or closing the prompt does nothing.
            If ShowInfo(_T("Löschen einer Buchung", Nothing), _T("Möchten Sie die ausgewählte Buchung löschen?", Nothing), Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Nein", 2000)}) = 1000 Then
                CType(sender, Control).Enabled = False

                ' Reloads the controls from the stored values of CurrentTrans and recomputes the
                ' button states before the deletion runs.
                ShowCurrent()

                ' The position is remembered before any removal so the selection can later move to
                ' the row now at that place, kept within the rows that remain.
                Dim indexCurrent As Integer = Me.gridTrans.SelectedRow.Index
                Dim trans As clFondsTransaction_new

                ' The Using block disposes the interaction once its result lists have been
                ' applied, on success and on failure alike.
                Using del As New clFondsTransactionDeleteInteraction(New clProgressCallback(0, Me), Me.CurrentTrans.Identifier)
                    del.Run()

                    ' On success, three lists returned by the interaction are applied to the local
                    ' objects: open-item links to clear, reversal parent links to clear, and extra
                    ' transactions to drop.
                    If del.Progress.Success Then
                        'clear oposID from all changed opos transactions
                        For Each t As clFondsTransaction_new In del.ClearOpos
                            Dim c As clFondsTransaction_new = pFindTrans(t)

                            If Not c Is Nothing Then
                                c.OposID = Nothing
                            End If
                        Next t

                        'clear parentID from all changed Parent Storno transactions
                        For Each t As clFondsTransaction_new In del.ClearParentID
                            Dim c As clFondsTransaction_new = pFindTrans(t)

                            If Not c Is Nothing Then
                                c.ParentID = Nothing
                            End If
                        Next t

                        'Remove deleted transaction(s)
                        For Each t As clFondsTransaction_new In del.RemoveTrans
                            Dim c As clFondsTransaction_new = pFindTrans(t)

                            If Not c Is Nothing Then
                                Me.mTransactions.Remove(c)
                            End If
                        Next t

                        ' CurrentTrans is set to Nothing before its removal, so if the removal
                        ' moves the grid selection, GridTrans_SelectionChanged skips its save
                        ' prompt for the deleted object.
                        trans = Me.CurrentTrans

                        Me.CurrentTrans = Nothing

                        Me.mTransactions.Remove(trans)
                    Else
                        ' On failure, the interaction's error text is shown and mTransactions
                        ' stays as it was.
                        ShowInfo(_T("Löschen einer Buchung", Nothing), _T("Die Löschung ist fehlgeschlagen.", Nothing), del.Progress.GetErrorMessage, Nothing, Nothing)
                    End If
                End Using

                ' Runs after both outcomes; with an empty list the grid is disabled, otherwise the
                ' remembered index is clamped, e.g. deleting index 4 of 5 rows leaves 4 rows and
                ' MinMax(4, 0, 3) selects index 3.
                If Me.mTransactions.Count = 0 Then
                    Me.gridTrans.Enabled = False
                Else
                    Me.gridTrans.SelectedRow = Me.gridTrans.Rows(MinMax(indexCurrent, 0, Me.gridTrans.Rows.Count - 1))
                End If
            End If
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub
    ''' <summary>
    ''' The button stays disabled during Save; the Finally enables it again only while IsDirty still
    ''' finds differences, so it ends up off after a successful save and on after a validation
    ''' failure.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Try
            CType(sender, Control).Enabled = False

            Save()
        Finally
            CType(sender, Control).Enabled = IsDirty()
        End Try
    End Sub
    ''' <summary>
    ''' Collects every validation failure into one message before saving anything; with any failure
    ''' nothing is written.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Try
            Dim sbMessage As New Text.StringBuilder

            ' The account is required in every mode; the other required fields below apply only
            ' when GOBSModus is on.
            If String.IsNullOrEmpty(Me.ctlAccount.SelectedKey) Then
                sbMessage.AppendLine(_T("- Konto ist ein Pflichtfeld", Nothing))
            End If

            If Settings.DBProps.GOBSModus.Value Then
                If String.IsNullOrEmpty(Me.ctlDocumentDate.Value) Then
                    sbMessage.AppendLine(_T("- Belegdatum ist ein Pflichtfeld", Nothing))
                End If

                ' When account and contra account are both empty they compare equal, so this
                ' message appears together with the two required-field messages.
                If Me.ctlAccount.SelectedKey = Me.ctlContraAccount.SelectedKey Then
                    sbMessage.AppendLine(_T("- Konto und Gegenkonto dürfen nicht identisch sein", Nothing))
                End If

                If String.IsNullOrEmpty(Me.ctlContraAccount.SelectedKey) Then
                    sbMessage.AppendLine(_T("- Gegenkonto ist ein Pflichtfeld", Nothing))
                End If

                If String.IsNullOrEmpty(Me.ctlCurrency.SelectedKey) Then
                    sbMessage.AppendLine(_T("- Währung ist ein Pflichtfeld", Nothing))
                End If

                If String.IsNullOrEmpty(Me.ctlDescription.Text) Then
                    sbMessage.AppendLine(_T("- Buchungstext ist ein Pflichtfeld", Nothing))
                End If
            End If

            ' Applies regardless of GOBSModus; the entered text is converted with MakeDouble and
            ' an amount of 0 blocks saving.
            If Settings.DBProps.GOBSEnforceAmountNonZero.Value AndAlso MakeDouble(Me.ctlValue.Text, Nothing) = 0 Then
                sbMessage.AppendLine(_T("- Betrag darf nicht 0 sein", Nothing))
            End If

            'wenn einer der opionalen Eingabefelder einen nicht gültigen Wert eingegeben wurde: 
            If sbMessage.Length > 0 Then
                ' Lists each collected failure on its own line and leaves without touching
                ' CurrentTrans.
                MsgBox(_T("Speichern fehlgeschlagen:", Nothing) & vbNewLine & sbMessage.ToString, MsgBoxStyle.Exclamation, _T("Stapelbuchung", Nothing))
                Exit Sub
            End If

            ' An already stored transaction (status enReady) whose fund field now differs from its
            ' Owner is moved: a clone with the new owner is built, the old row is deleted, and the
            ' clone's row is taken over.
            If Me.CurrentTrans.Row.Status = clRowData.enRowStatus.enReady _
                                   AndAlso Me.ctlFondsID.Text <> Me.CurrentTrans.Owner Then

                'special case: change owner of transaction => 
                'save existing transactions (delete and add new)
                With Me.CurrentTrans.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForNormalAddNew)
                    .Owner = Me.ctlFondsID.Text
                    ' The import booking ID is copied explicitly onto the clone so the import
                    ' reconciliation below still finds its booking.
                    .ImportbuchungsID = Me.CurrentTrans.ImportbuchungsID

                    'copy current data / row for new row
                    .FillRowFromProperties()

                    'delete current storno row
                    Me.CurrentTrans.Delete()
                    ' CurrentTrans keeps its object identity (the instance held in mTransactions
                    ' and shown in the grid) but now points at the clone's row, and FillObject
                    ' reloads its properties from that row.
                    Me.CurrentTrans.Row = .Row

                    'assign storno row to buchung object with correct owner
                    Me.CurrentTrans.FillObject(.Row)
                End With
            End If

            'fill form values into current datablock
            Dim dOriginalValue As Decimal = MakeDecimal(CurrentTrans.Value, Nothing)

            ' dOriginalValue above holds the amount before the form is applied, for the open-item
            ' check after saving. Each direct child of the three groups named "ctl" plus a
            ' property name sets that property, e.g. ctlDocumentDate sets "DocumentDate"; such a
            ' control must implement ICustomFormControl or the cast throws and ShowError handles
            ' it.
            For Each c As Control In {groupDetails, groupDetails2, groupForeignCurrency}
                For Each ccc As Control In c.Controls
                    If ccc.Name.StartsWith("ctl") Then
                        Dim strName As String = ccc.Name.Substring(3)

                        CurrentTrans.SetPropertyByName(strName, CType(ccc, ICustomFormControl).Data)
                    End If
                Next ccc
            Next c

            ' Only transactions created from an import booking take part in the reconciliation of
            ' the contract and participation references.
            If IsNotEmpty(CurrentTrans.ImportbuchungsID) Then
                'aktualisiere ggf. die Zuordnung der Importbuchung 

                Dim rImportbuchung As clRowData = Me.DataBlock.QueryRow(New clRowIdentifier(Me.CurrentTrans.ImportbuchungsID, Me.CurrentTrans.Owner, "68"), False)

                ' The import booking is looked up without creating it; if it no longer has status
                ' enReady, no question is asked and saving continues.
                If rImportbuchung.Status = clRowData.enRowStatus.enReady Then
                    'wenn die alte Importbuchung noch vorhanden ist
                    Dim tImportbuchung As New clAccountTransaction(DataBlock, rImportbuchung)
                    ' -1 means no question was asked, so neither branch after the prompts applies
                    ' and saving goes on.
                    Dim iMsgRes As Integer = -1

                    ' Three cases lead to a prompt. Example: the transaction has VertragsNr "V1"
                    ' and no BeteiligungsNr, and the import booking has "V1" and "B1"; the first
                    ' test fails, the import lacks neither number, and the third test fires
                    ' because the BeteiligungsNr values differ.
                    If IsEmpty(Me.CurrentTrans.VertragsNr) AndAlso IsEmpty(Me.CurrentTrans.BeteiligungsNr) Then
                        'zum FONDS zuordnen (keine Beteiligung bzw. Vertrag ausgewählt)
                        If IsNotEmpty(tImportbuchung.VertragsNr) OrElse IsNotEmpty(tImportbuchung.BeteiligungsNr) Then
                            'soll die Änderung in den Importbuchungen nachgetragen werden?
                            iMsgRes = ShowInfo(_T("Importbuchung mit abweichender Zuordnung", Nothing), _T("Zur Importbuchung dieser Fondsbuchung wurde ursprünglich eine Beteiligung oder ein Vertrag zugeordnet. Soll diese Referenz aus der Importbuchung entfernt werden?", Nothing), Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Referenz nicht aktualisieren", 2000), _Option("Abbrechen", 3000)})
                        End If
                    ElseIf IsEmpty(tImportbuchung.VertragsNr) OrElse IsEmpty(tImportbuchung.BeteiligungsNr) Then
                        'Vertrag bzw. Beteiligung ausgewählt 
                        iMsgRes = ShowInfo(_T("Importbuchung mit abweichender Zuordnung", Nothing), _T("Zur Importbuchung dieser Buchung wurde ursprünglich der Fonds zugeordnet. Soll die Beteiligung/der Vertrag der Buchung in der Importbuchung als Referenz gesetzt werden?", Nothing), Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Referenz nicht aktualisieren", 2000), _Option("Abbrechen", 3000)})
                    ElseIf Not Me.CurrentTrans.VertragsNr = tImportbuchung.VertragsNr OrElse Not Me.CurrentTrans.BeteiligungsNr = tImportbuchung.BeteiligungsNr Then
                        'anderer Vertrag bzw. Beteiligung ausgewählt 
                        iMsgRes = ShowInfo(_T("Importbuchung mit abweichender Zuordnung", Nothing), _T("Zur Importbuchung dieser Buchung wurde ursprünglich ein anderer Vertrag/eine andere Beteiligung zugeordnet. Soll die Beteiligung/der Vertrag der Buchung in der Importbuchung als Referenz gesetzt werden?", Nothing), Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Referenz nicht aktualisieren", 2000), _Option("Abbrechen", 3000)})
                    End If

                    ' "Ja" copies both numbers, empty ones included, onto the import booking and
                    ' saves it before the transaction itself is saved.
                    If iMsgRes = 1000 Then
                        tImportbuchung.VertragsNr = Me.CurrentTrans.VertragsNr
                        tImportbuchung.BeteiligungsNr = Me.CurrentTrans.BeteiligungsNr

                        tImportbuchung.Save(DataBlock)
                    ElseIf iMsgRes = 3000 Then
                        ' "Abbrechen" throws away the form values just written by reloading
                        ' CurrentTrans from its stored row, then redisplays and returns without
                        ' saving.
                        Me.CurrentTrans.FillObject(DataBlock.QueryRow(Me.CurrentTrans.Identifier, False))

                        Me.gridTrans.Refresh()
                        ShowCurrent()
                        Exit Sub
                    End If
                End If
            End If

            ' The transaction is saved only after the import booking question has been settled.
            Me.CurrentTrans.Save()

            ' The open item is recalculated only when the amount changed and a link exists, e.g.
            ' 100.00 changed to 120.00 with an OposID set; it is saved only when UpdateOpenAmount
            ' returns True.
            If dOriginalValue <> MakeDecimal(Me.CurrentTrans.Value, Nothing) AndAlso IsNotEmpty(Me.CurrentTrans.OposID) Then
                Dim tOpos As New clOpos(DataBlock, CurrentTrans.OposID, CurrentTrans.Owner)

                If tOpos.UpdateOpenAmount(Nothing) Then
                    tOpos.Save()
                End If
            End If

            Me.gridTrans.Refresh()
            ShowCurrent()
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Works out which record the target dialog opens on: the accounting target ID or mandator when
    ''' they apply, otherwise the contract, then the participation, then the fund, each keyed by the
    ''' fund field. FillRelatedCurrencys runs at the end even if the dialog is cancelled.
    ''' </summary>
    Private Sub cmdChooseObject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdChooseObject.Click
        Dim selectedRowID As clRowIdentifier = Nothing   'Fondsschlüssel 

        If Not SelectedAccountingMandator Is Nothing Then
            ' With a mandator of TableID "21" and no target ID, selectedRowID stays Nothing and
            ' the fallback chain below is used.
            If SelectedAccountingMandator.TableID <> "21" OrElse IsNotEmpty(Me.ctlTargetID.Text) Then
                If IsNotEmpty(Me.ctlTargetID.Text) Then
                    selectedRowID = New clRowIdentifier(Me.ctlTargetID.Text, xtbl.BZ.Table)
                Else
                    selectedRowID = SelectedAccountingMandator
                End If
            End If
        End If

        If selectedRowID Is Nothing Then
            If IsNotEmpty(Me.ctlVertragsNr.Text) Then
                selectedRowID = New clRowIdentifier(Me.ctlVertragsNr.Text, Me.ctlFondsID.Text, xtbl.VT.Table)
            ElseIf IsNotEmpty(Me.ctlBeteiligungsNr.Text) Then
                selectedRowID = New clRowIdentifier(Me.ctlBeteiligungsNr.Text, Me.ctlFondsID.Text, xtbl.BN.Table)
            Else
                selectedRowID = New clRowIdentifier(Me.ctlFondsID.Text, Me.ctlFondsID.Text, xtbl.PR.Table)
            End If
        End If

        Dim frmSelect As New frmSelectAccountingTarget(Me.DataBlock, selectedRowID, SelectedAccountingMandator, Fonds)

        If frmSelect.ShowDialogWithPos(Me) = DialogResult.OK Then
            ' Which fields are filled depends on the TableID of the chosen tree item; for any
            ' other table the accounting target is resolved, and a Nothing result leaves the
            ' fields untouched.
            If frmSelect.radioAccountingTarget.Checked Then
                If frmSelect.filterTreeTarget.SelectedItem.TableID = "20" Then
                    Dim rHauptBeteiligung As clRowData = Me.DataBlock.QueryRow(frmSelect.filterTreeTarget.SelectedItem, False)

                    ' For TableID "20" the participation number is read from field "20610" of that
                    ' row, while the item's own key becomes the contract number and its owner the
                    ' fund.
                    Me.ctlBeteiligungsNr.Text = rHauptBeteiligung.FieldData("20610", Nothing).ValueString
                    Me.ctlVertragsNr.Text = frmSelect.filterTreeTarget.SelectedItem.Key
                    Me.ctlFondsID.Text = frmSelect.filterTreeTarget.SelectedItem.Owner
                ElseIf frmSelect.filterTreeTarget.SelectedItem.TableID = "80" Then
                    Me.ctlBeteiligungsNr.Text = frmSelect.filterTreeTarget.SelectedItem.Key
                    Me.ctlVertragsNr.Text = String.Empty
                    Me.ctlFondsID.Text = frmSelect.filterTreeTarget.SelectedItem.Owner
                Else
                    Dim aTar As clAccountingTarget = clAccountingTarget.GetAccountingTarget(Me.DataBlock, frmSelect.filterTreeTarget.SelectedItem, Nothing)

                    If Not aTar Is Nothing Then
                        Me.ctlTargetID.Text = aTar.Key
                        Me.ctlTargetOwner.Text = aTar.Owner
                        Me.txtAccountingTargetTargetID.Text = aTar.TargetID
                        Me.txtAccountingTargetRecordCaption.Text = aTar.SearchName
                    End If
                End If
            ElseIf frmSelect.radioAccountingMandator.Checked Then
                ' Choosing the mandator clears the target fields when the current mandator is not
                ' of TableID "21"; otherwise it clears contract and participation and picks the
                ' fund.
                If Not Me.SelectedAccountingMandator Is Nothing AndAlso _
                            SelectedAccountingMandator.TableID <> "21" Then
                    'other accounting target was selected => 
                    'a new accounting object must be selected!
                    Me.ctlTargetID.Text = String.Empty
                    Me.ctlTargetOwner.Text = String.Empty
                    Me.txtAccountingTargetTargetID.Text = String.Empty
                    Me.txtAccountingTargetRecordCaption.Text = String.Empty
                Else
                    Me.ctlBeteiligungsNr.Text = String.Empty
                    Me.ctlVertragsNr.Text = String.Empty

                    ' The user is asked for a fund only when there is more than one; with a single
                    ' fund it is taken directly.
                    If Me.Fonds.Count > 1 Then
                        Me.ctlFondsID.Text = frmComboBoxBox.AskProduct(Me.DataBlock, Nothing, Me.Fonds.Item(0).ProductName, "filter,2162A," & Me.Fonds(0).Gesellschaft)
                    Else
                        Me.ctlFondsID.Text = Me.Fonds(0).ProductName
                    End If
                End If
            End If
        End If
        'update foreign currency for new fond / contract
        FillRelatedCurrencys(Me.ctlFondsID.Text)
    End Sub

    ''' <summary>
    ''' mbSuppressChangedEvents is raised while the controls are filled. The currency lists are
    ''' refreshed for the transaction's owner first, so the currency controls hold that owner's
    ''' entries when their values are assigned.
    ''' </summary>
    Private Sub ShowCurrent()
        Try
            Me.mbSuppressChangedEvents = True

            Me.FillRelatedCurrencys(CurrentTrans.Owner)

            'Daten anzeigen

            For Each c As Control In {groupDetails, groupDetails2, groupForeignCurrency}
                ' The reverse of the mapping in Save: each "ctl" control receives the property of
                ' the same name.
                For Each ccc As Control In c.Controls
                    If ccc.Name.StartsWith("ctl") Then
                        Dim strName As String = ccc.Name.Substring(3)

                        CType(ccc, ICustomFormControl).Data = CurrentTrans.GetPropertyByName(strName)
                    End If
                Next ccc
            Next c

            ' The numeric fields are then formatted again, amounts with two decimals, e.g. 1234.5
            ' as "1,234.50" in an English culture; the rate uses the field format of field "60812"
            ' if it has one, else "N6".
            If CurrentTrans.Value.HasValue Then
                Me.ctlValue.Data = CurrentTrans.Value.Value.ToString("N2")
            End If

            If CurrentTrans.ForeignRate.HasValue Then
                Me.ctlForeignRate.Data = CurrentTrans.ForeignRate.Value.ToString(If(IsNotEmpty(FieldMap.Item("60812").FieldFormat), FieldMap.Item("60812").FieldFormat, "N6"))
            End If

            If CurrentTrans.ForeignValue.HasValue Then
                Me.ctlForeignValue.Data = CurrentTrans.ForeignValue.Value.ToString("N2")
            End If

            'accounting target
            If IsNotEmpty(CurrentTrans.TargetID) Then
                Dim aTar As clAccountingTarget = CurrentTrans.GetAccountingTarget

                If Not aTar Is Nothing Then
                    Me.txtAccountingTargetTargetID.Text = aTar.TargetID
                    Me.txtAccountingTargetRecordCaption.Text = aTar.SearchName
                Else
                    ' A fixed marker text is shown when the stored target ID no longer resolves.
                    Me.txtAccountingTargetTargetID.Text = "ACCOUNTING TARGET NOT FOUND"
                    Me.txtAccountingTargetRecordCaption.Text = "ACCOUNTING TARGET NOT FOUND"
                End If
            End If

            ' The order matters: EnableActions hides lblStorno and EnableActions2 may show it
            ' again.
            Me.EnableActions()
            Me.EnableActions2()

            Me.mbSuppressChangedEvents = False
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only when a transaction is loaded, the selected mandator has TableID "21", and its
    ''' owner differs from strOwner; it then switches the mandator to the fund with that owner and
    ''' resets the currency fields from its accounting mandator. SelectedAccountingMandator must be
    ''' set whenever CurrentTrans is.
    ''' </summary>
    Private Sub FillRelatedCurrencys(ByVal strOwner As String)
        'update foreign currency for new fond / contract
        If (Not Me.CurrentTrans Is Nothing) AndAlso Me.SelectedAccountingMandator.TableID = "21" AndAlso Me.SelectedAccountingMandator.Owner <> strOwner Then
            'a new accounting mandator must be chosen and the foreign currency must be adopted to the new accounting mandator
            Me.DataBlock.SetUniqueID(New clRowIdentifier(strOwner, xtbl.MN.Table))

            ' The fund list is searched by owner to get the mandator identifier, whose row is then
            ' loaded into the data block.
            Me.SelectedAccountingMandator = Me.Fonds.Find(Function(x) x.Owner = strOwner).Identifier
            Me.DataBlock.GetRow(Me.SelectedAccountingMandator, True, False)

            Me.ctlCurrency.Requery(Me.DataBlock, Me.SelectedAccountingMandator)
            ' The main currency comes from the new mandator, the foreign currency is cleared, and
            ' the rate source follows the mandator's default.
            Me.ctlCurrency.Data = Me.Fonds.Find(Function(x) x.Owner = Me.SelectedAccountingMandator.Owner).AccountingMandator.Currency

            Me.ctlForeignCurrency.Requery(Me.DataBlock, Me.SelectedAccountingMandator)
            Me.ctlForeignCurrency.Data = Nothing

            Me.ctlForeignSource.SelectedKey = Me.Fonds.Find(Function(x) x.Owner = Me.SelectedAccountingMandator.Owner).AccountingMandator.ExchangeRateSource
        End If
    End Sub
    ''' <summary>
    ''' The form counts as dirty whenever GetChanges finds at least one differing property.
    ''' </summary>
    Private Function IsDirty() As Boolean
        Return IsNotEmpty(GetChanges)
    End Function

    ''' <summary>
    ''' Writes the control values into a fresh transaction and compares each property's trimmed text
    ''' with CurrentTrans, so values are compared as the property setters store them. Controls in
    ''' groupDetails2 are not compared. Each difference adds a line of tab, property name and old
    ''' value.
    ''' </summary>
    Private Function GetChanges() As String
        Dim sChanges As String = ""
        Dim cNew As New clFondsTransaction_new(DataBlock)
        Dim oGroups As Control() = {groupDetails, groupForeignCurrency}

        For Each c As Control In oGroups
            For Each ccc As Control In c.Controls
                If ccc.Name.StartsWith("ctl") Then
                    Dim strName As String = ccc.Name.Substring(3)

                    cNew.SetPropertyByName(strName, CType(ccc, ICustomFormControl).Data)

                    If Not Equals(Trim(MakeText(cNew.GetPropertyByName(strName))), Trim(MakeText(CurrentTrans.GetPropertyByName(strName)))) Then
                        sChanges &= vbNewLine & vbTab & strName & " " & MakeText(CurrentTrans.GetPropertyByName(strName))
                    End If
                End If
            Next
        Next

        Return sChanges
    End Function


    ''' <summary>
    ''' An empty valuta date is prefilled with the document date when the field gets the focus.
    ''' </summary>
    Private Sub ctlValutaDate_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlValutaDate.GotFocus
        If Not Me.ctlValutaDate.DateValue.HasValue Then
            Me.ctlValutaDate.Value = Me.ctlDocumentDate.Value
        End If
    End Sub

    ''' <summary>
    ''' Before the new row is loaded, pending edits or a not yet saved new transaction
    ''' (enPreparedForAdding) lead to a save prompt about the previous transaction.
    ''' </summary>
    Private Sub GridTrans_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridTrans.SelectionChanged
        If Not Me.CurrentTrans Is Nothing Then
            'When changing to a different row in the grid OR closing / storing:
            'If any dirty elements or the CurrentTrans is marked as new (and unsaved yet)...
            If Me.gridTrans.SelectedItem IsNot Nothing AndAlso (IsDirty() OrElse (Me.CurrentTrans.Row.Status = clRowData.enRowStatus.enPreparedForAdding)) Then
                ' In debug mode the list of changed fields is appended to the question. Save may
                ' stop on validation errors; the selection still moves on.
                If MsgBox(_T("Möchten Sie die Änderungen speichern?", Nothing) & IIf(DebugMode(True), Me.GetChanges(), ""), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Save()
                Else
                    ' Declining drops a new, never saved transaction from the list; edits to a
                    ' stored one are simply discarded.
                    If Me.CurrentTrans.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                        Me.mTransactions.Remove(Me.CurrentTrans)
                    End If
                End If
            End If
        End If

        ' TryCast gives Nothing for an empty selection or a row of another type.
        Me.CurrentTrans = TryCast(Me.gridTrans.SelectedItem, clFondsTransaction_new)

        If Me.CurrentTrans Is Nothing Then
            ' ShowEmpty clears the pane only when the list is empty; otherwise it just removes the
            ' placeholder text.
            Me.ShowEmpty(Me.mTransactions.Count = 0)
            Exit Sub
        End If

        Me.ShowCurrent()
    End Sub

    ' Placeholder shown in the description field while the list holds no booking.
    Private ReadOnly mcNoTransaction As String = _T("(keine Buchung)", Nothing)

    ''' <summary>
    ''' With bEmpty every field is cleared and the description shows the placeholder; otherwise only
    ''' a leftover placeholder is removed so it is not taken as real text.
    ''' </summary>
    Private Sub ShowEmpty(ByVal bEmpty As Boolean)
        Try
            Me.mbSuppressChangedEvents = True

            If bEmpty Then
                Me.ctlAccount.SelectedKey = Nothing
                Me.ctlComment.Text = Nothing
                Me.ctlContraAccount.SelectedKey = Nothing
                Me.ctlCreatedDate.Text = Nothing
                Me.ctlCreatedUser.Text = Nothing
                Me.ctlCurrency.SelectedKey = Nothing
                Me.ctlDescription.Text = mcNoTransaction
                Me.ctlDocumentDate.Value = Nothing
                Me.ctlDocumentNo.Text = Nothing
                Me.ctlExportDate.Text = Nothing
                Me.ctlExportUser.Text = Nothing
                Me.ctlFondsID.Text = Nothing
                Me.ctlIndex.Text = Nothing
                Me.ctlJournalDate.Text = Nothing
                Me.ctlJournalUser.Text = Nothing
                Me.ctlTransaction.Text = Nothing
                Me.ctlValue.Text = Nothing
                Me.ctlValutaDate.Value = Nothing
                Me.ctlVAT.SelectedKey = Nothing
                Me.ctlVertragsNr.Text = Nothing
                Me.ctlForeignValue.Text = Nothing
                Me.ctlForeignCurrency.SelectedKey = Nothing
                Me.ctlForeignRate.Text = Nothing
                Me.ctlForeignTrade.Text = Nothing
                Me.ctlForeignSource.SelectedKey = Nothing

                ' The document date validator is forced to OK so the cleared date does not appear
                ' as an error.
                Dim vdr As New clControlValidatorResult()
                vdr.Result = clControlValidatorResult.enValidationResult.enOK

                Me.valDocumentDate.ValidationResult = vdr
                Me.valDocumentDate.Refresh()
            ElseIf Me.ctlDescription.Text.Equals(mcNoTransaction) Then
                Me.ctlDescription.Text = ""
            End If

            Me.EnableActions()
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    ''' <summary>
    ''' With no current transaction, bSelection also makes bStorno and bJournaled true, so details,
    ''' delete and reversal are disabled. Details are editable only for a transaction that is
    ''' neither a reversal nor journaled, and only with the save right.
    ''' </summary>
    Private Sub EnableActions()
        Try
            Dim bSelection As Boolean = Me.CurrentTrans Is Nothing
            Dim bStorno As Boolean = (bSelection OrElse IsNotEmpty(Me.CurrentTrans.ParentID))
            Dim bJournaled As Boolean = (bSelection OrElse Me.CurrentTrans.JournalDate.HasValue)

            Me.groupDetails.Enabled = (Not bStorno AndAlso Not bJournaled AndAlso RightsManager.CheckRight("transSaveTransaction", ""))
            Me.ctlVertragsNr.Enabled = False
            Me.ctlBeteiligungsNr.Enabled = False
            Me.ctlFondsID.Enabled = False

            If Not bSelection Then Me.gridTrans.Enabled = True

            ' cmdSave starts disabled here; in this code only the Finally of cmdSave_Click turns
            ' it on again, when IsDirty holds.
            Me.cmdSave.Enabled = False

            Me.cmdDeleteTransaction2.Enabled = (Not bJournaled AndAlso RightsManager.CheckRight("transSaveTransaction", ""))
            Me.cmdDeleteTransaction.Enabled = (Not bJournaled AndAlso RightsManager.CheckRight("transSaveTransaction", ""))

            Dim bAddTransaction As Boolean = RightsManager.CheckRight("transAddNewTransaction", "")

            Me.cmdNewTransaction.Enabled = bAddTransaction
            Me.cmdNewTransaction2.Enabled = bAddTransaction

            Me.cmdStorno.Enabled = (Not bStorno AndAlso RightsManager.CheckRight("transStornoTransaction", ""))
            Me.cmdJournalTransactions.Enabled = (Not bSelection AndAlso RightsManager.CheckRight("transJournalTransaction", ""))

            Me.cmdExportTransactionsTest.Enabled = (Not bSelection AndAlso RightsManager.CheckRight("transExportTransaction", ""))
            ' Real export additionally requires the journaled filter and its inner journaled check
            ' box to be checked.
            Me.cmdExportTransactions.Enabled = (Me.cmdExportTransactionsTest.Enabled AndAlso Me.filter_export_Journaled.Checked AndAlso Me.filter_export_Journaled.mctrJournaled.Checked)

            Me.cmdResetJournalingPeriod.Enabled = RightsManager.CheckRight("transSetJournalingPeriod", "")
            Me.cmdSetJournalingPeriod.Enabled = Me.cmdResetJournalingPeriod.Enabled

            Me.lblStorno.Visible = False

            ' The foreign currency group follows the details group and needs at least one foreign
            ' currency entry.
            Me.groupForeignCurrency.Enabled = Me.groupDetails.Enabled AndAlso Me.ctlForeignCurrency.Count > 0
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Picks the reversal label: a ParentID equal to the transaction's own Key marks a reversed
    ''' booking, a parent number of 0 a reversal without a number, otherwise the label names that
    ''' number. Like EnableActions, it swallows any exception.
    ''' </summary>
    Private Sub EnableActions2()
        Try
            If Me.CurrentTrans Is Nothing Then Exit Sub

            If IsNotEmpty(Me.CurrentTrans.ParentID) Then
                If Me.CurrentTrans.ParentID = Me.CurrentTrans.Key Then
                    Me.lblStorno.Text = _T("Buchung wurde storniert", Nothing)
                ElseIf Me.CurrentTrans.GetParentNumber = 0 Then
                    Me.lblStorno.Text = _T("Stornobuchung", Nothing)
                Else
                    Me.lblStorno.Text = _TF("Stornobuchung zu Buchung Nr. {0}", Me.CurrentTrans.GetParentNumber.ToString)
                End If

                Me.lblStorno.Visible = True
            End If

            ' The document date validator is reset to OK for every transaction shown.
            Dim vdr As New clControlValidatorResult()
            vdr.Result = clControlValidatorResult.enValidationResult.enOK

            Me.valDocumentDate.ValidationResult = vdr
            Me.valDocumentDate.Refresh()

        Catch ex As Exception
        End Try
    End Sub


End Class
