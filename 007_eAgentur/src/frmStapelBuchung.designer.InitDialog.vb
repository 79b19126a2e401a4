' Opens and drives a batch-posting dialog over a list of fund transactions. CreateInstance works
' out which accounting mandator or mandators the form covers, asking the user when the arguments
' do not settle it. InitDialog then loads the mandator rows, sets up the journal and edit tabs and
' seeds every filter control through FillFilter. Requery combines an owner restriction with the
' checked filter controls of the selected tab to refill mTransactions. New rows come from AddNew,
' and the exchange-rate command recalculates every listed row inside one database transaction
' under a session lock. SelectedAccountingMandator, Fonds, mTransactions, CurrentTrans and
' mbAllowDataChecks are the state these members share.
Partial Public Class frmStapelBuchung
    Inherits frmManagedForm

    ''' <summary>
    ''' Returns a new form, or Nothing after an info message when no mandator can be settled. An
    ''' explicit riAccountingMandator is used first. Failing that, an oID from tables 20, 80 or 21
    ''' supplies its Owner. Otherwise the user picks a mandator in frmChooseAccountingMandator.
    ''' </summary>
    Public Shared Function CreateInstance(ByVal oDataBlock As clDataBlock, ByVal oParent As Form,
                                          Optional ByVal oID As clRowIdentifier = Nothing,
                                          Optional riAccountingMandator As clRowIdentifier = Nothing) As frmStapelBuchung

        ' The chooser appears only when neither argument can supply a mandator: no explicit one,
        ' and oID is missing or from another table.
        If riAccountingMandator Is Nothing AndAlso
           (oID Is Nothing OrElse
           Not oID.TableID.IsAnyOf("20", "80", "21")) Then

            Dim dlgSelectAccountingMandator As frmChooseAccountingMandator = New frmChooseAccountingMandator(oDataBlock, oID)
            If dlgSelectAccountingMandator.ShowDialog = Windows.Forms.DialogResult.OK Then
                riAccountingMandator = dlgSelectAccountingMandator.SelectedAccountingMandator
            Else
                ' Cancelling the chooser ends creation here, so no form is built without a
                ' mandator.
                mdTools.ShowInfo(_T("TXT|1518|Kein Buchungsmandant ausgewählt", Nothing), Nothing)
                Return Nothing
            End If
        End If

        ' This is the complement of the first test. The row's Owner becomes both key and owner of
        ' an identifier in xtbl.PR.Table.
        If riAccountingMandator Is Nothing AndAlso
           oID IsNot Nothing AndAlso
           oID.TableID.IsAnyOf("20", "80", "21") Then

            riAccountingMandator = New clRowIdentifier(oID.Owner, oID.Owner, xtbl.PR.Table)
        End If

        ' Multi-product mode applies only when the database setting is on and the mandator is not
        ' a table 23 row. It tries to open one form over several mandators at once.
        If riAccountingMandator IsNot Nothing AndAlso Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
            If riAccountingMandator?.TableID <> "23" Then
                Dim accountingMandatorList As New List(Of clRowIdentifier)

                ' A table 21 mandator is replaced by the company row of its clFonds. That row is
                ' built from the fund's Company in xtbl.GS.Table, so the 2A test below can then
                ' collect its products.
                If riAccountingMandator.TableID = "21" Then
                    Dim foundProduct As clFonds = New clFonds(oDataBlock, riAccountingMandator.Owner)
                    riAccountingMandator = New clRowIdentifier(foundProduct.Company, xtbl.GS.Table)
                End If

                ' For a 2A mandator, every row of xtbl.PR.Table whose field 2162A equals the 2A
                ' key is queried, reading only field 21000.
                If riAccountingMandator.TableID = "2A" Then
                    Dim qProducts = New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                    qProducts.Fields.Add("21000")
                    qProducts.Where.AddSimplePart("2162A", riAccountingMandator.Key)
                    Dim productRows As Object(,) = oDataBlock.GetDataEngine.GetListFromQuery(qProducts, False, False, Nothing, True, -1)
                    If productRows IsNot Nothing Then
                        ' For Each over the two-dimensional result visits every cell. With the
                        ' single queried field, each cell is one row's value.
                        For Each row In productRows
                            accountingMandatorList.Add(New clRowIdentifier(MakeText(row), MakeText(row), xtbl.PR.Table))
                        Next
                    End If
                    ' The 2A identifier itself is appended after its products. The list therefore
                    ' holds at least one entry whenever this branch runs.
                    accountingMandatorList.Add(riAccountingMandator)
                End If

                ' An empty list means the identifier was not of table 2A. The hint below names the
                ' product from oID when there is one. Execution then continues to the
                ' single-mandator return after this block.
                If accountingMandatorList.Count > 0 Then
                    Return New frmStapelBuchung(oDataBlock, accountingMandatorList.ToArray, oID)
                Else
                    If oID?.Owner IsNot Nothing Then
                        mdTools.ShowInfo(_T("Hinweis", Nothing),
                         _TF("Der Gesellschaftsmodus ist aktiviert. Der Dialog kann nicht geöffnet werden, weil beim Produkt {0} keine Gesellschaft gesetzt ist.",
                             oID.Owner))
                    Else
                        mdTools.ShowInfo(_T("Hinweis", Nothing),
                         _T("Der Gesellschaftsmodus ist aktiviert. Der Dialog kann nicht geöffnet werden, weil bei keinem Produkt eine Gesellschaft gesetzt wurde.", Nothing))
                    End If
                End If
            End If
        End If

        ' Single-mandator path: the form is given a one-element mandator array.
        If riAccountingMandator IsNot Nothing Then
            Return New frmStapelBuchung(oDataBlock, New clRowIdentifier() {riAccountingMandator}, oID)
        Else
            mdTools.ShowInfo(_T("TXT|1518|Kein Buchungsmandant ausgewählt", Nothing), Nothing)
        End If

    End Function

    ''' <summary>
    ''' oRI is the row the dialog was opened from. oRIAccountingTarget, when given, replaces it only
    ''' for filter seeding. The progress indicator closes when the Using block ends, even on an
    ''' exception.
    ''' </summary>
    Public Sub InitDialog(Optional oRI As clRowIdentifier = Nothing, Optional oRIAccountingTarget As clRowIdentifier = Nothing)
        Using frmIndeterminatedProgress.ShowProgress(Me)

            ' The template combo gets a list source and sort order only when the database property
            ' 6L differs from 6L000.
            If Settings.DBProps("6L", False, False) <> "6L000" Then
                comboTemplate.Tag = "list," & Settings.DBProps("6L", False, True) & "|sort,6L802,6L800"
            End If

            ' Load global data
            If oRI IsNot Nothing AndAlso IsOneOf(oRI.TableID, "20", "80", "21") Then
                ' The opening row decides the mandator. Rows of tables 20, 80 or 21 map to their
                ' Owner as a 21 row, 23 maps to its key in xtbl.AF.Table, and 2A maps to its key
                ' in xtbl.GS.Table. For any other row, or no row, the value already in
                ' SelectedAccountingMandator is kept.
                Me.SelectedAccountingMandator = New clRowIdentifier(oRI.Owner, oRI.Owner, "21") ' Finde Produkt der Beteiligung

            ElseIf oRI IsNot Nothing AndAlso IsOneOf(oRI.TableID, "23") Then
                Me.SelectedAccountingMandator = New clRowIdentifier(oRI.Key, xtbl.AF.Table) ' Buchungsmandant ist eigene Produktart

            ElseIf oRI IsNot Nothing AndAlso IsOneOf(oRI.TableID, "2A") Then
                Me.SelectedAccountingMandator = New clRowIdentifier(oRI.Key, xtbl.GS.Table)
            End If

            ' Both reads need SelectedAccountingMandator to be set. The second read loads the row
            ' with the same key from xtbl.MN.Table, which InitDialogTabJournal also reads when
            ' there are no funds.
            Me.DataBlock.GetRow(Me.SelectedAccountingMandator, True, False)
            Me.DataBlock.GetRow(New clRowIdentifier(Me.SelectedAccountingMandator.Key, xtbl.MN.Table), True, False)
            ' List controls are filled against the selected mandator before the tabs are set up,
            ' so the later steps see populated lists.
            Me.DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillLists, Me.SelectedAccountingMandator)

            'JOURNAL TAB
            InitDialogTabJournal()

            'EDIT TAB
            gridTrans.ColumnConfiguration = Configuration.GetConfig("MainColumns")
            ' The column configuration is assigned first because InitDialogTabEdit reads column
            ' visibility to decide whether to show the foreign-currency filter.
            InitDialogTabEdit()

            ' Fill filter
            FillFilter(If(oRIAccountingTarget IsNot Nothing, oRIAccountingTarget, oRI))

            ' If this dialog is called from a product, disable export and journal tab
            If oRI IsNot Nothing Then
                ' The tab pages are removed only after FillFilter, so their filter controls have
                ' already been filled and stay usable through their fields.
                tabMain.TabPages.Remove(tabExport)
                tabMain.TabPages.Remove(tabJournal)
            End If


            'Hide in Team 10, Sprint 1 (Bugfix)
            ctlTargetID.IsVisible = IsDebugFlagTrue("ENABLE_105523_SHOW_ACCOUNTING_TARGET_FIELDS", False)
            ' Both target fields stay hidden unless the named debug flag is set; the flag defaults
            ' to False.
            ctlTargetOwner.IsVisible = IsDebugFlagTrue("ENABLE_105523_SHOW_ACCOUNTING_TARGET_FIELDS", False)
        End Using
    End Sub

    ''' <summary>
    ''' Works out the next and current journal periods and uses them to label and show the close and
    ''' reopen buttons. With funds, each value is DateMin over all funds' mandators; without funds,
    ''' it comes from the selected mandator's row in xtbl.MN.Table.
    ''' </summary>
    Public Sub InitDialogTabJournal()

        Dim firstTransactionDate As Date = Nothing

        If Me.Fonds IsNot Nothing AndAlso Me.Fonds.Count > 0 Then
            mNextJournalPeriod = DateMin((From f As clFonds In Me.Fonds Select f.AccountingMandator.GetNextJournalPeriod).ToArray)
            ' A mandator with no JournalUntil contributes Nothing, which for a Date is
            ' Date.MinValue, to the DateMin input.
            mCurrentJournalPeriod = DateMin((From f As clFonds In Me.Fonds Select If(Not f.AccountingMandator.JournalUntil.HasValue, Nothing, f.AccountingMandator.JournalUntil.Value)).ToArray)

            firstTransactionDate = DateMin((From f As clFonds In Me.Fonds Select f.AccountingMandator.GetFirstTransactionDate).ToArray)
        Else
            ' This needs SelectedAccountingMandator, as set up in InitDialog.
            Dim oAccountingMandator As clAccountingMandator = New clAccountingMandator(Me.DataBlock, New clRowIdentifier(Me.SelectedAccountingMandator.Key, xtbl.MN.Table))
            mNextJournalPeriod = oAccountingMandator.GetNextJournalPeriod
            mCurrentJournalPeriod = If(oAccountingMandator.JournalUntil.HasValue, oAccountingMandator.JournalUntil.Value, Nothing)
            firstTransactionDate = oAccountingMandator.GetFirstTransactionDate
        End If

        ' The month is padded to two digits, so month 4 reads as 04 in the label.
        cmdSetJournalingPeriod.Text = _TF("Buchungsperiode {0}/{1} schließen", Year(mNextJournalPeriod).ToString, Month(mNextJournalPeriod).ToString("00"))
        cmdResetJournalingPeriod.Text = _TF("Buchungsperiode {0}/{1} öffnen", Year(mCurrentJournalPeriod).ToString, Month(mCurrentJournalPeriod).ToString("00"))

        ' Nothing compared as a Date is Date.MinValue. The close button therefore shows only when
        ' a real next period exists.
        cmdSetJournalingPeriod.Visible = (mNextJournalPeriod > Nothing)
        ' Reopening is offered only when the current period is after the first transaction date
        ' and is not Date.MaxValue.
        cmdResetJournalingPeriod.Visible = (mCurrentJournalPeriod > firstTransactionDate AndAlso mCurrentJournalPeriod < Date.MaxValue)

    End Sub '<-- InitDialogTabJournal

    ''' <summary>
    ''' Hides every column whose name starts with foreign, ignoring case, when the database setting
    ''' for foreign-currency fields is off. It never makes a column visible.
    ''' </summary>
    Public Sub ShowForeignCurrencyColumns()
        For Each Column As DataGridViewColumn In gridTrans.Columns
            If Column.Name.StartsWithCI("foreign") AndAlso
               Not Settings.DBProps.ShowForeignCurrencyFields.Value Then

                Column.Visible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' The foreign-currency filter shows if at least one foreign column is visible. The loop stops
    ''' at the first match, and with no such column the filter is hidden.
    ''' </summary>
    Public Sub InitDialogTabEdit()
        Dim hasVisibleForeignCurrencyColumn As Boolean = False

        For Each Column As DataGridViewColumn In gridTrans.Columns
            If Column.Name.StartsWithCI("foreign") AndAlso
               Column.Visible Then

                hasVisibleForeignCurrencyColumn = True
                Exit For
            End If
        Next
        filter_edit_ForeignCurrency.Visible = hasVisibleForeignCurrencyColumn
    End Sub

    ''' <summary>
    ''' Rebuilds the transaction list from the owner restriction and the active filters. Data checks
    ''' are off while the list is refilled.
    ''' </summary>
    Public Sub Requery()
        Dim oTableMap As TableMap.Entry

        Try
            mbAllowDataChecks = False

            Using frmIndeterminatedProgress.ShowProgress(Me)
                oTableMap = xtbl.BD.Table

                ' Komplette Where-Bedingung
                Dim FilterAll As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

                ' Filter um die Mandanten auf denen die Buchungsliste geöffnet wurde
                If Me.Fonds.Count > 0 Then
                    ' With funds, the owner field must be one of the fund owners. Otherwise it
                    ' must equal the mandator key. With neither, a hint is shown and the list is
                    ' left unchanged.
                    FilterAll.Parts.Add(New clSQLQueryNew.clConditionIn(oTableMap.OwnerField, (From f As clFonds In Me.Fonds Select f.Owner).ToArray))
                Else
                    If SelectedAccountingMandator IsNot Nothing Then
                        FilterAll.AddSimplePart(oTableMap.OwnerField, SelectedAccountingMandator.Key)
                    Else
                        ShowHint(_T("TXT|4707|Es wurden kein Buchungsmandant oder keine Beteiligung gefunden.", Nothing))
                        Return
                    End If
                End If

                ' Filter, den der Benutzer festgelegt hat
                For Each Filter As Control In tabMain.SelectedTab.Controls
                    ' Only filter controls placed directly on the selected tab count. A control is
                    ' used when checked, or always when it is filter_new_Created, and only if its
                    ' SQL is non-empty. The control itself is added as a filter part.
                    If TypeOf Filter Is ucStapelBuchungFilter Then
                        With CType(Filter, ucStapelBuchungFilter)
                            If .Checked OrElse Filter Is filter_new_Created Then
                                If Not String.IsNullOrEmpty(.GetSQL) Then
                                    FilterAll.Parts.Add(CType(Filter, ucStapelBuchungFilter))
                                End If
                            End If
                        End With
                    End If
                Next

                ' Sortierung
                Dim Sort As New clSQLQueryNew.clSortList
                ' The rows are ordered by fields 60800, 60809 and 60903, in that order.
                Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap.Item("60800"), False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault)) 'Reihenfolgenummer?
                Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap.Item("60809"), False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault)) ' nach Quelle
                Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(FieldMap.Item("60903"), False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault)) ' nach Belegnummer

                ' SQL ausführen
                mTransactions.Fill(FilterAll, Sort, IIf(chkShowOnly1000.Checked, 1000, -1))
                ' The 1000-row cap applies only while the checkbox is ticked; -1 is passed
                ' otherwise.
                mTransactions.ResetBindings()
                ' AndAlso binds tighter than OrElse. The handler re-runs when the grid's selection
                ' differs from CurrentTrans by key, or when there is no CurrentTrans.
                If gridTrans.SelectedItem IsNot Nothing AndAlso
                   (Me.CurrentTrans IsNot Nothing AndAlso CType(gridTrans.SelectedItem, clFondsTransaction_new).Key <> Me.CurrentTrans.Key OrElse Me.CurrentTrans Is Nothing) Then
                    GridTrans_SelectionChanged(Nothing, Nothing)
                End If
                ' The handler also runs when the list is empty, so the detail view follows an
                ' empty result.
                If Me.mTransactions.Count = 0 Then
                    GridTrans_SelectionChanged(Nothing, Nothing)
                End If
            End Using
        Finally
            mbAllowDataChecks = True
        End Try
    End Sub

    ''' <summary>
    ''' Fills the filter controls of all four tabs from the funds, or from the single mandator when
    ''' there are none, and then sets tab-specific defaults. InitDialog calls it before it may
    ''' remove tabs.
    ''' </summary>
    Public Sub FillFilter(oRI As clRowIdentifier)

        For Each oTab As TabPage In {tabEditDelete, tabCreate, tabJournal, tabExport}
            For Each Filter As Control In oTab.Controls
                If TypeOf Filter Is ucStapelBuchungFilter Then
                    With CType(Filter, ucStapelBuchungFilter)
                        If Me.Fonds IsNot Nothing AndAlso Me.Fonds.Count > 0 Then
                            .Fill(Me.Fonds.ToArray)
                        Else
                            .Fill(Me.SelectedAccountingMandator)
                        End If
                        ' Edit and create filters start from the current time and the logged-on
                        ' user.
                        If oTab Is tabEditDelete Then .SetValues(Now, User.LogonUserID)
                        If oTab Is tabCreate Then .SetValues(Now, User.LogonUserID)
                    End With
                End If
            Next
        Next

        ' Without an opening row, the export filters default to journaled, not exported and not
        ' external. With a row, the edit Created filter is unchecked and both contract filters are
        ' bound to that row as accounting target.
        If oRI Is Nothing Then
            filter_export_Journaled.SetJournaled(True)
            filter_export_Exported.SetExported(False)
            filter_export_AccountType.SetExtern(False)
        Else
            filter_edit_Created.Checked = False
            filter_edit_Contract.SetAccountingTarget(oRI)
            filter_journal_Contract.SetAccountingTarget(oRI)
        End If

    End Sub

    ''' <summary>
    ''' Both new-row buttons share this handler. It builds preset field values and hands them to
    ''' AddNew, which applies them in list order. cmdNewTransaction reads field 60999 from the
    ''' journal tab's contract filter; the other button reads it from the edit tab's filter.
    ''' </summary>
    Private Sub cmdNewTransaction_Click(sender As Object, e As EventArgs) Handles cmdNewTransaction.Click, cmdNewTransaction2.Click

        ' Unsaved changes block a new row, so the current edit is not lost.
        If CurrentTrans IsNot Nothing AndAlso IsDirty() Then
            ShowHint(_T("TXT|4708|Es wurden nicht alle Änderungen gespeichert. Bitte speichern Sie die Änderungen bevor Sie einen neue Zeile anlegen.", Nothing))
            Exit Sub
        End If
        Dim lTemplateFields As List(Of clRowData.clFieldData) = New List(Of clRowData.clFieldData)
        ' Field 60724 is preset to Settings.UID before any template fields are appended.
        lTemplateFields.Add(New clRowData.clFieldData("60724", Settings.UID))
        If IsNotEmpty(comboTemplate.SelectedKey) Then
            Dim oTemplate As clFondsTransactionTemplate = New clFondsTransactionTemplate(Me.DataBlock, comboTemplate.SelectedIdentifier)
            lTemplateFields.AddRange(oTemplate.TemplateFields)
        End If

        If sender Is cmdNewTransaction Then

            lTemplateFields.Add(New clRowData.clFieldData("60999", filter_journal_Contract.mctrAccountingOwner.Text))

            ' Store in accounting target?
            If Me.SelectedAccountingMandator IsNot Nothing AndAlso
               Me.SelectedAccountingMandator.TableID <> "21" Then

                If filter_edit_Contract.AccountingTarget Is Nothing Then
                    lTemplateFields.Add(New clRowData.clFieldData("6066W", filter_edit_Contract.mctrHolding.Text))
                    If IsNotEmpty(filter_edit_Contract.mctrHolding.Text) Then
                        lTemplateFields.Add(New clRowData.clFieldData("6076W", xtbl.BZ.Table.DefaultOwner()))
                    End If
                Else
                    lTemplateFields.Add(New clRowData.clFieldData("6066W", filter_edit_Contract.AccountingTarget.Key))
                    lTemplateFields.Add(New clRowData.clFieldData("6076W", filter_edit_Contract.AccountingTarget.Owner))
                End If

            Else

                If filter_edit_Contract.AccountingTarget Is Nothing Then
                    lTemplateFields.Add(New clRowData.clFieldData("60680", filter_journal_Contract.mctrHolding.Text))
                    lTemplateFields.Add(New clRowData.clFieldData("60620", filter_journal_Contract.mctrContract.Text))
                Else
                    lTemplateFields.Add(New clRowData.clFieldData("6066W", filter_edit_Contract.AccountingTarget.Key))
                    lTemplateFields.Add(New clRowData.clFieldData("6076W", filter_edit_Contract.AccountingTarget.Owner))
                End If

            End If

        Else
            lTemplateFields.Add(New clRowData.clFieldData("60999", filter_edit_Contract.mctrAccountingOwner.Text))

            ' Store in accounting target?
            If Me.SelectedAccountingMandator IsNot Nothing AndAlso
               Me.SelectedAccountingMandator.TableID <> "21" Then

                If filter_edit_Contract.AccountingTarget Is Nothing Then
                    lTemplateFields.Add(New clRowData.clFieldData("6066W", filter_edit_Contract.mctrHolding.Text))
                    If IsNotEmpty(filter_edit_Contract.mctrHolding.Text) Then
                        lTemplateFields.Add(New clRowData.clFieldData("6076W", xtbl.BZ.Table.DefaultOwner()))
                    End If
                Else
                    lTemplateFields.Add(New clRowData.clFieldData("6066W", filter_edit_Contract.AccountingTarget.Key))
                    lTemplateFields.Add(New clRowData.clFieldData("6076W", filter_edit_Contract.AccountingTarget.Owner))
                End If

            Else

                If filter_edit_Contract.AccountingTarget Is Nothing Then
                    lTemplateFields.Add(New clRowData.clFieldData("60680", filter_edit_Contract.mctrHolding.Text))
                    lTemplateFields.Add(New clRowData.clFieldData("60620", filter_edit_Contract.mctrContract.Text))
                Else
                    lTemplateFields.Add(New clRowData.clFieldData("6066W", filter_edit_Contract.AccountingTarget.Key))
                    lTemplateFields.Add(New clRowData.clFieldData("6076W", filter_edit_Contract.AccountingTarget.Owner))
                End If

            End If

        End If

        ' AddNew may return Nothing when no product can be found. SelectLastRow runs in any case,
        ' targeting the row just appended on success.
        AddNew(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForNormalAddNew, lTemplateFields.ToArray)

        SelectLastRow()
    End Sub

    ''' <summary>
    ''' Recalculates exchange rates for every listed transaction after the user confirms. It needs a
    ''' current transaction and no unsaved changes.
    ''' </summary>
    Private Sub cmdExchangeRate_Click(sender As Object, e As EventArgs) Handles cmdExchangeRate.Click
        If CurrentTrans Is Nothing Then Return

        If IsDirty() Then
            ShowInfo(_T("Hinweis", Nothing),
                           _T("TXT|100103|Die Änderungen müssen erst gespeichert werden, bevor die Berechnungen von Wechselkursen durchgeführt werden können.", Nothing),
                           Nothing, Nothing, Nothing)
            Return
        End If

        Dim oRes As Integer
        If ShowInfo(_T("Fremdwährung setzen", Nothing),
                    _TF("Soll die Währungsumrechnung bei allen angezeigeten {0} Buchungen angepasst werden ?",
                        mTransactions.Count.ToString),
                    Nothing, Nothing,
                    {_T("TXT|2765|Ja", Nothing), _T("TXT|2766|Nein", Nothing)}) <> enMessageBoxResult.enYES Then
            Return
        End If

        Dim oLockAction As clSessionInfo.clLockAction = Nothing
        ' The lock is keyed on the company of the first fund when several funds are shown, on the
        ' first fund's owner for one fund, or on the mandator key when there are none.
        If Me.Fonds IsNot Nothing AndAlso Me.Fonds.Count > 0 Then
            oLockAction = SessionInfo.CreateLockAction(Me.DataBlock.GetDataEngine,
                                                                   clSessionInfo.enLockAction.enFondsCalc,
                                                                   If(Me.Fonds.Count > 1, Me.Fonds(0).Gesellschaft, Me.Fonds(0).Owner),
                                                                   "")
        Else
            oLockAction = SessionInfo.CreateLockAction(Me.DataBlock.GetDataEngine,
                                                                   clSessionInfo.enLockAction.enFondsCalc,
                                                                   Me.SelectedAccountingMandator.Key,
                                                                   "")
        End If
        ' Returning here skips the Try block. No lock is held, so nothing needs releasing.
        If Not oLockAction.LockAction(8) Then
            oLockAction.ShowWarnMessage(Nothing)
            Return
        End If

        ' Every Return inside this Try, such as a cancelled or incomplete parameter dialog, still
        ' passes through Finally. That releases the lock and requeries, but skips ShowCurrent at
        ' the end.
        Try
            Dim _Date As Date = DateTime.Now
            ' The defaults for the parameter dialog come from the first fund's mandator: its
            ' exchange-rate source and its HomeCurrency as the preset currency.
            Dim _source As String = Fonds(0).AccountingMandator.ExchangeRateSource
            Dim foreignCurrency As String = Fonds(0).AccountingMandator.HomeCurrency

            Dim VBA As New clVBA(Me.DataBlock, "frmStapelBuchung:cmdExchangeRate.Click", New mdReport.ReportParameterCache)

            Dim dlgParam As New frmParameter(Me.DataBlock, VBA, "Umrechnungsparameter")
            ' The dialog definition has three inputs: conversion date, rate source and currency.
            ' Their answers are read back from the report parameter cache by the keys used below.
            Dim sDCTXT1 As String = "@@vb.ParamInputBox(5, ""Umrechnungsdatum"", """ & _Date.ToShortDateString & """)@@ " &
                    "@@vb.ParamComboBox(5, _T(""Wechselkursquelle""), ""lookup,ExchangeRateSource"", """ & _source & """)@@ " &
                    "@@vb.ParamComboBox(5, _T(""Fremdwährung""), ""list,64|distinct,64000"", """ & foreignCurrency & """)@@ "
            If dlgParam.ShowAndProcessSQL(sDCTXT1, False, Nothing) = Windows.Forms.DialogResult.Cancel Then Return
            _Date = MakeDate(VBA.ReportParamCache.Item("ParamInputBox:5:Umrechnungsdatum", Nothing), Nothing)
            _source = MakeText(VBA.ReportParamCache.Item("ParamComboBox:5:wechselkursquelle", Nothing))
            foreignCurrency = MakeText(VBA.ReportParamCache.Item("ParamComboBox:5:fremdwährung", Nothing))
            ' A missing source, date or currency ends the command before any data changes.
            If IsEmpty(_source) Then Return
            If _Date = Nothing Then Return
            If IsEmpty(foreignCurrency) Then Return

            Using mdHourglass.SetHourglass(Nothing)
                ' All row saves run inside one database transaction, committed after the loop or
                ' rolled back on an exception.
                DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)
                Using oProg As New clProgressCallback(mTransactions.Count, Me)
                    oRes = -1

                    For Each m As clFondsTransaction_new In mTransactions
                        oProg.Increment(1, Nothing)


                        ' The fund currency comes from the fund whose Owner equals the row's
                        ' FondsID.
                        Dim homeCurrency As String = Fonds.Find(Function(o) o.Owner = m.FondsID).AccountingMandator.Currency
                        Dim transactionCurrency As String = m.ForeignCurrency
                        ' A row with no value or a zero value counts as foreign-entered.
                        Dim isForeignValue As Boolean = If(m.Value.HasValue AndAlso m.Value.Value <> 0, m.IsForeignValue, True)

                        ' A currency mismatch is asked about once; oRes = -1 marks that no answer
                        ' has been given yet. That answer then applies to every later mismatch. No
                        ' skips the row, the first button converts it to the chosen currency, and
                        ' any other answer rolls back and leaves the loop.
                        If Not isForeignValue AndAlso foreignCurrency <> transactionCurrency Then
                            If oRes = -1 Then
                                oRes = ShowInfo(_T("TXT|3271|Fremdwährung setzen", Nothing), _TF("Die Fremdwährung {0} entspricht nicht der Fremdwährung {1} einer Buchung (Vertrag: {2}, Beteiligung: {3}, Buchungdatum: {4})" & vbNewLine &
                                                                                        "Was soll bei Buchungen mit abweichenden Fremdwährungen passieren?",
                                                                                        foreignCurrency, transactionCurrency, m.VertragsNr, m.BeteiligungsNr, If(m.ValutaDate.HasValue, m.ValutaDate.Value.ToShortDateString(), "")),
                                                    Nothing, Nothing,
                                                    {_TF("{0} als Fremdwährung setzen", foreignCurrency), _T("TXT|2766|Nein", Nothing), _T("TXT|954|Abbrechen", Nothing)})
                            End If
                            If oRes = enMessageBoxResult.enNO Then Continue For
                            If oRes <> enMessageBoxResult.enYES Then
                                DataBlock.ExecLayer.RollbackTransIfTransRunning()
                                Exit For
                            End If
                        End If

                        ' Foreign-entered rows swap the pair so the rate runs from the row's
                        ' currency to the fund currency. Other rows convert from the fund currency
                        ' into the chosen currency. Example: Value 100 at rate 1.1 gives
                        ' ForeignValue 110.
                        If isForeignValue Then
                            Dim tmpCurrency As String = homeCurrency
                            homeCurrency = transactionCurrency
                            transactionCurrency = tmpCurrency
                        Else
                            transactionCurrency = foreignCurrency
                        End If

                        Dim oRate As clExchangeRate = clExchangeRate.GetExchangeRate(Me.DataBlock,
                                                                                     _Date,
                                                                                     _source,
                                                                                     homeCurrency,
                                                                                     transactionCurrency,
                                                                                     0)

                        ' Thanks to AndAlso, the add-rate prompt appears only when no rate was
                        ' found. It is asked again for each row lacking a rate.
                        If oRate Is Nothing AndAlso
                           ShowInfo(_T("Wechselkurs hinzufügen", Nothing),
                                      _TF("Es ist kein passender Wechselkurs von {0} nach {1} für das Datum {2} für die Quelle {3} hinterlegt. Möchten Sie einen Wechselkurs anlegen?",
                                            homeCurrency,
                                            transactionCurrency,
                                            _Date.ToShortDateString,
                                            _T(mdGlobals.LookupList.GetDescription("ExchangeRateSource", _source), Nothing)),
                                      Nothing, Nothing,
                                      {_T("TXT|2765|Ja", Nothing), _T("TXT|2766|Nein", Nothing)}) = enMessageBoxResult.enYES Then

                            oRate = clExchangeRate.AddRate(Me.DataBlock, Me, _Date, _source, homeCurrency, transactionCurrency)
                        End If

                        ' A row with no rate, or a zero rate, is left unchanged and not saved.
                        If oRate IsNot Nothing AndAlso Not oRate.Rate = 0 Then
                            m.ForeignRate = oRate.Rate

                            If isForeignValue Then
                                m.Value = MakeDecimal(m.ForeignValue, Nothing) * oRate.Rate
                            Else
                                m.ForeignValue = MakeDecimal(m.Value, Nothing) * oRate.Rate
                            End If

                            If isForeignValue Then
                                m.ForeignCurrency = oRate.Currency
                            Else
                                m.ForeignCurrency = oRate.ForeignCurrency
                            End If

                            m.ForeignTrade = _Date
                            m.ForeignSource = oRate.Source
                            m.Save()
                            ' Cancellation in the progress window is checked only after a row is
                            ' saved. The rows saved so far are then committed.
                            If oProg.UserTerminated Then
                                Exit For
                            End If
                        End If

                    Next
                End Using
                DataBlock.ExecLayer.CommitTrans()
            End Using

        Catch ex As Exception
            DataBlock.ExecLayer.RollbackTransIfTransRunning()
            ShowError(ex, Nothing, True)
        Finally
            oLockAction.ReleaseAction()
            ' The list is reloaded whatever the outcome, so it shows the saved or rolled-back
            ' state.
            Requery()
        End Try


        ShowCurrent()
    End Sub

    ''' <summary>
    ''' Creates a transaction, appends it to mTransactions and returns it. With a CurrentTrans, the
    ''' new row is a clone made by lMode. Otherwise it is a fresh row for the resolved product. The
    ''' optional fields are applied to the result in array order.
    ''' </summary>
    Public Function AddNew(ByVal lMode As clFondsTransaction_new.enFondsTransactionCloneMode, Optional fields() As clRowData.clFieldData = Nothing) As clFondsTransaction_new
        Dim oTrans As clFondsTransaction_new = Nothing

        If CurrentTrans IsNot Nothing Then
            oTrans = CurrentTrans.CloneSpecial(lMode)
            ' A negative storno clone sets the clone's ParentID onto the original, which is saved
            ' right away.
            If lMode = clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoNegative Then
                CurrentTrans.ParentID = oTrans.ParentID
                Me.Save(Nothing)
            End If
        Else
            Dim sProduktID As String = String.Empty

            ' The product is the mandator key, or else the first fund's ProductName. If both are
            ' empty, a hint is shown and Nothing is returned.
            If SelectedAccountingMandator IsNot Nothing Then
                sProduktID = SelectedAccountingMandator.Key
            Else
                If Me.Fonds IsNot Nothing AndAlso Me.Fonds.Count > 0 Then
                    sProduktID = Me.Fonds(0).ProductName
                End If
            End If

            If IsEmpty(sProduktID) Then ' Bugfix 0018282 ->  Exception MsgBox als Info - beim Klick auf Neuen Buchungssatz hinzufügen
                ShowHint(_T("TXT|60761|Es ist kein Buchungsmandant gesetzt. Bitte wählen Sie einen Buchungsmandant oder eine Beteiligung aus.", Nothing))
                Return Nothing
            End If

            If fields IsNot Nothing Then
                For Each fieldData In fields
                    ' The first field 60999 in the array replaces the product. This happens after
                    ' the emptiness check, so an empty 60999 value still passes through.
                    If fieldData.FieldID = "60999" Then
                        sProduktID = fieldData.ValueString
                        Exit For
                    End If
                Next
            End If

            oTrans = New clFondsTransaction_new(Me.DataBlock) With {.FondsID = sProduktID}
            ' A fresh row also goes through CloneSpecial, so the clone mode shapes it in the same
            ' way as a copied row.
            oTrans = oTrans.CloneSpecial(lMode)
        End If

        ' Sollen Datenfelder noch mit Informationen versehen werden?
        If fields IsNot Nothing Then
            For Each field In fields
                oTrans.SetField(field)
            Next
        End If

        ' Neue Zeile zur Liste hinzufügen
        Me.mTransactions.Add(oTrans)

        Return oTrans
    End Function

End Class  'frmStapelBuchung
