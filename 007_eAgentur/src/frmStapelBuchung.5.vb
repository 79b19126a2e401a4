' Handles events of a batch-booking form: a journal-history context menu, requerying when a filter
' checkbox changes, enabling buttons as fields are edited, fetching and applying an exchange rate,
' maintaining booking templates, and binding the grid once loading completes. The handlers share
' form state: Fonds, SelectedAccountingMandator, mTransactions, and the flags
' mbSuppressChangedEvents and mbAllowFilterUpdates. The load handler must run Requery before it
' binds the grid, the navigator and the foreign-currency columns.
Partial Public Class frmStapelBuchung
    Inherits frmManagedForm

    Public Enum enStapelBuchungMode
        enNew = 0
        enSearch = 1
        enJournal = 2
        enExport = 3
    End Enum


    ''' <summary>
    ''' By default the history is filtered on field 24804 by the selected accounting mandator. If
    ''' funds exist, the first fund's key is used instead, and when FieldMap knows 21823 the fund's
    ''' own identifier is filtered on 21823. With no funds, the mandator switches to 21823 only if
    ''' its TableID is "21". clLogReader receives the empty menu to fill.
    ''' </summary>
    Private Sub cmdShowJournalHistory_MouseDown(sender As Object, e As MouseEventArgs) Handles cmdShowJournalHistory.MouseDown
        Dim oMenu As New ContextMenuStrip()

        Dim oFilterObject As clRowIdentifier = New clRowIdentifier(SelectedAccountingMandator.Key, xtbl.MN.Table)
        Dim strField As String = "24804"

        If Me.Fonds IsNot Nothing AndAlso Me.Fonds.Count > 0 Then
            oFilterObject = New clRowIdentifier(Me.Fonds(0).Identifier.Key, xtbl.MN.Table)
            If mdGlobals.FieldMap.ContainsKey("21823") Then
                oFilterObject = Me.Fonds(0).Identifier
                strField = "21823"
            End If
        Else
            Using mdHourglass.SetHourglass(Nothing)
                If SelectedAccountingMandator.TableID = "21" AndAlso mdGlobals.FieldMap.ContainsKey("21823") Then
                    oFilterObject = SelectedAccountingMandator
                    strField = "21823"
                End If
            End Using
        End If

        Using mdHourglass.SetHourglass(Nothing)
            Dim oLogReader As New clLogReader(oFilterObject, Nothing, Me, oMenu, strField)
            oLogReader.FilterFieldID = strField
        End Using

        ' e.Location is relative to the pressed button, so the menu opens at the click point.
        oMenu.Show(sender, e.Location)
    End Sub

    Private Sub chkShowOnly1000_CheckStateChanged(sender As Object, e As EventArgs) Handles chkShowOnly1000.CheckStateChanged
        ' Checkbox changes made before initialization, or while filter updates are blocked, do not
        ' trigger a query.
        If Me.Initialized AndAlso mbAllowFilterUpdates Then
            Requery()
        End If
    End Sub

    Private Sub ctl_Changed(sender As Object, e As EventArgs) Handles ctlAccount.SelectedIndexChanged, ctlContraAccount.SelectedIndexChanged, ctlCurrency.TextChanged, ctlVertragsNr.TextChanged, ctlBeteiligungsNr.TextChanged, ctlTargetID.TextChanged, ctlVAT.SelectedIndexChanged, ctlDocumentDate.TextChanged, ctlValutaDate.TextChanged, ctlComment.TextChanged, ctlDescription.TextChanged, ctlDocumentNo.TextChanged, ctlValue.TextChanged, ctlForeignTrade.Changed, ctlForeignRate.TextChanged, ctlForeignCurrency.SelectedIndexChanged, ctlForeignValue.TextChanged, ctlForeignSource.SelectedIndexChanged, ctlIsForeignValue.CheckedChanged
        If Not Me.mbSuppressChangedEvents Then
            ' Save is allowed only with a current transaction, unsaved edits and an editable
            ' details group. Bulk loads set mbSuppressChangedEvents to skip this.
            Me.cmdSave.Enabled = (Me.CurrentTrans IsNot Nothing AndAlso Me.IsDirty AndAlso Me.groupDetails.Enabled)
            cmdGetExchangeRate.Enabled = Me.groupForeignCurrency.Enabled AndAlso ctlForeignTrade.DateValue.HasValue
        End If
    End Sub

    Private Sub cmdGetExchangeRate_Click(sender As Object, e As EventArgs) Handles cmdGetExchangeRate.Click
        If Me.ctlForeignTrade.DateValue.HasValue Then
            ' The fund is matched by Owner against the fund ID text. If no fund matches, or the
            ' fund has no mandator, a mandator is built from that text for its currency.
            Dim oFonds As clFonds = Fonds.Find(Function(oTestFonds As clFonds) oTestFonds.Owner = ctlFondsID.Text)
            Dim oAccountingMandator As clAccountingMandator = If(oFonds Is Nothing, Nothing, oFonds.AccountingMandator)

            If oAccountingMandator Is Nothing Then
                oAccountingMandator = New clAccountingMandator(Me.DataBlock, ctlFondsID.Text)
            End If

            Dim strFromCurrency As String = oAccountingMandator.Currency
            Dim strToCurrency As String = Me.ctlForeignCurrency.SelectedKey
            ' An empty or zero amount counts as foreign input. For example, amount 0, foreign
            ' value 100 and rate 1.1 reverse the lookup direction and set the amount to 110.00.
            Dim bIsForeignValue As Boolean = (MakeDecimal(ctlValue.Data, Nothing) = 0) OrElse ctlIsForeignValue.Checked

            If bIsForeignValue Then
                Dim strTemp As String = strFromCurrency
                strFromCurrency = strToCurrency
                strToCurrency = strTemp
            End If
            Dim oRate As clExchangeRate = clExchangeRate.GetExchangeRate(Me.DataBlock, Me.ctlForeignTrade.DateValue.Value, ctlForeignSource.SelectedKey, strFromCurrency, strToCurrency, 0)

            If oRate Is Nothing Then
                ' If no rate is stored, choosing the first button ("Ja") calls AddRate. That
                ' result can still be Nothing.
                If Me.ShowInfo(mdGlobals._T("Kein passender Wechselkurs hinterlegt", Nothing),
                            mdGlobals._TF("Es ist kein passender Wechselkurs von {0} nach {1} für das Datum {2} für die Quelle {3} hinterlegt. Möchten Sie einen Wechselkurs anlegen?",
                                        New Object() {strFromCurrency, strToCurrency,
                                                      Me.ctlForeignTrade.DateValue.Value.ToShortDateString,
                                                      mdGlobals._T(mdGlobals.LookupList.GetDescription("ExchangeRateSource", ctlForeignSource.SelectedKey), Nothing)}),
                                        Nothing, Nothing, {mdGlobals._T("Ja", Nothing), mdGlobals._T("Nein", Nothing)}) = enButtons.Button1 Then
                    oRate = clExchangeRate.AddRate(Me.DataBlock, Me, Me.ctlForeignTrade.DateValue, ctlForeignSource.SelectedKey, strFromCurrency, strToCurrency)
                End If

            End If
            ' A missing or zero rate leaves all fields unchanged, so amounts are never overwritten
            ' with zero.
            If oRate IsNot Nothing AndAlso oRate.Rate <> 0 Then
                ' Uses the display format of field 60812 when one is set, otherwise six decimals.
                Me.ctlForeignRate.Data = oRate.Rate.ToString(If(mdTools.IsNotEmpty(mdGlobals.FieldMap("60812").FieldFormat), mdGlobals.FieldMap("60812").FieldFormat, "N6"))
                If bIsForeignValue Then
                    Me.ctlValue.Data = (MakeDecimal(ctlForeignValue.Data, Nothing) * oRate.Rate).ToString("N2")
                Else
                    Me.ctlForeignValue.Data = (MakeDecimal(ctlValue.Data, Nothing) * oRate.Rate).ToString("N2")
                End If

                ' The currency combo is re-synced from the returned rate, taking Currency or
                ' ForeignCurrency according to the direction used.
                If bIsForeignValue Then
                    Me.ctlForeignCurrency.SelectedKey = oRate.Currency
                Else
                    Me.ctlForeignCurrency.SelectedKey = oRate.ForeignCurrency
                End If
                Me.ctlForeignSource.SelectedKey = oRate.Source
            End If
        End If
    End Sub

    Private Sub cmdManageTemplates_Click(sender As Object, e As EventArgs) Handles cmdManageTemplates.Click
        Dim oTargetPackage As New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabProduktBuchungsVorlagen", "Buchungsvorlagen pflegen", "Produkt_BuchungsVorlagen", "6L", "6L800,6L661,6L361,6L801", "6L802,6L800", Nothing, Nothing, False, Nothing, Nothing, -1)
        Dim oTemplateForm As New frmDataPaneDialog(Me.DataBlock, mdGlobals._T("Buchungsvorlagen pflegen", Nothing), oTargetPackage, True)
        ' Requires at least one entry in Fonds, since the dialog is filled for the first fund.
        If oTemplateForm.ShowAndFill(Me.Fonds(0).Identifier, True, Nothing, Me) = DialogResult.OK Then
            oTemplateForm.Save(Nothing)

            ' Refills the template combo after saving so that changed templates become selectable.
            Me.DataBlock.FillControlList(Me.comboTemplate, Me.Fonds(0).Identifier)
        End If

    End Sub

    Private Sub frmStapelBuchung_LoadCompleted(sender As Object, e As EventArgs) Handles Me.LoadCompleted
        ' Requery runs before the grid is bound to mTransactions.
        Me.Requery()

        Me.gridTrans.DataSource = mTransactions

        ' Preselects the requested transaction only once. Clearing the field and Exit For stop at
        ' the first matching row.
        If mSelectTransactionAtLoad IsNot Nothing Then
            For Each oRow As DataGridViewRow In Me.gridTrans.Rows
                If CType(oRow.DataBoundItem, clFondsTransaction_new).Identifier.Equals(mSelectTransactionAtLoad) Then
                    Me.gridTrans.SelectedRow = oRow
                    mSelectTransactionAtLoad = Nothing
                    Exit For
                End If
            Next
        End If

        ' The navigator shares the grid's binding source, so navigation and row selection stay in
        ' step.
        Me.BindingNavigator.BindingSource = Me.gridTrans.BindingSource

        Me.ShowForeignCurrencyColumns()
    End Sub

End Class
