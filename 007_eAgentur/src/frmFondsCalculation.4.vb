' Shows the stored results of the selected fund-calculation items, lets the user edit a value or
' add a new value assignment, and exports or imports calculation configurations as XML files.
' ShowResults is the hub: it builds OR-combined queries from the transaction ID and owner of every
' selected item in moRun, binds the four result grids and then decides whether the add-value
' button is enabled. The events grid is filled lazily by tabResults_TabIndexChanged, which
' ShowResults also calls when that tab is open. btAddNewValue_Click writes through DataBlock and
' calls ShowResults at its end to reload.
Partial Public Class frmFondsCalculation
	Inherits frmDataPaneForm

	''' <summary>
	''' Reloads every result grid from the current selection in gridCalcItems, then recomputes the
	''' state and tooltip of btAddNewValue.
	''' </summary>
	Private Sub ShowResults()

		' While mbBlockUpdates is set, nothing is requeried or rebound and the button state is
		' left unchanged.
		If mbBlockUpdates Then Exit Sub

		Dim laSelIdentifiers() As clRowIdentifier = gridCalcItems.SelectedIdentifiers

		' A null selection is treated as empty, so no filters are added and the Else branch
		' further down clears all grids.
		If laSelIdentifiers Is Nothing Then laSelIdentifiers = {}

		Dim loQuery As New clSQLQueryNew(enSqlFlags.None)

		'QW
		loQuery.From.Table = xtbl.WE.Table
		' The subquery column sums VT_Verssumme over contracts with the same participation and
		' owner. When WE_VertragsNr is null or empty it sums all contracts of that participation.
		' It is aliased to the real field name of field 20006 so it appears as that column.
		loQuery.Fields.AddRange({"G0680", "G0620", "G0930"})
		'Zum Hinzufügen der Verssumme.
		loQuery.Fields.Add(New clSQLQueryNew.clSubQueryField("SELECT SUM(VT_Verssumme) FROM Agentur_VT_Vertraege " &
																				 "WHERE WE_BetNr = VT_MgNr AND WE_Owner = VT_Owner AND " &
																				 "(WE_VertragsNr = VT_VertragsNr OR IsNull(WE_VertragsNr, '') = '')",
																				 FieldMap.Item("20006").RealFieldName))
		loQuery.Fields.AddRange({"G0805", "G0500", "G06G1", "G0811", "G0801", "G0800", "G0804", "G0808", "G0807", "G0812", "G0809", "G0903", "G0904", "G0000", "G0999"})

		' Each selected item adds its own AND filter (transaction ID and owner). OR logic unites
		' them, so one query returns rows for all items. Example: items (5, A) and (7, B) give
		' (G066A=5 AND G0999=A) OR (G066A=7 AND G0999=B).
		loQuery.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
		loQuery.Sort.AddRange({"G066A", "G0620", "G0000"})

		'BD
		Dim loQuery_BD As New clSQLQueryNew(enSqlFlags.None)
		loQuery_BD.From.Table = xtbl.BD.Table
		' Unless SimpleCalculationResults is set, SB and OP are left-joined and their fields
		' added. Left joins keep BD rows that have no match.
		If Not Settings.DBProps.SimpleCalculationResults.Value Then
			loQuery_BD.From.AddTable(xtbl.SB.Table, JOIN_TYPE.LEFT_JOIN)
			loQuery_BD.From.AddTable(xtbl.OP.Table, JOIN_TYPE.LEFT_JOIN)
		End If
		loQuery_BD.Fields.AddRange({"60680", "60620", "60930", "60004", "60664", "60003", "60005", "60661", "60008", "60999",
																"60811", "60364"})
		If Not Settings.DBProps.SimpleCalculationResults.Value Then
			loQuery_BD.Fields.AddRange({"6M801", "6M803", "6M800", "6M804", "6M802", "6M619"})
			loQuery_BD.Fields.AddRange({"65002", "65008", "65007", "65664", "65667"})
		End If
		loQuery_BD.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
		loQuery_BD.Sort.AddRange({"60006", "60620", "60000"})
		'AB
		Dim loQuery_AB As New clSQLQueryNew(enSqlFlags.None)
		loQuery_AB.From.Table = xtbl.AB.Table
		loQuery_AB.Fields.AddRange({"8A680", "8A620", "8A930", "8A802", "8A803", "8A664", "8A801", "8A800", "8A68C", "8A999"})
		loQuery_AB.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
		loQuery_AB.Sort.AddRange({"8A66A", "8A620", "8A000"})

		Dim llstBelege As New clBindingListView(Of clReceipt)
		Dim llstEinladungen As New clBindingListView(Of clEventReference)

		' Each selected identifier is matched against moRun.Items with Compare. Items without a
		' transaction ID add no filter and no receipts.
		For Each loItem As clRowIdentifier In laSelIdentifiers
			For Each loCalcItem As clFondsCalcItem In moRun.Items
				If loCalcItem.Identifier.Compare(loItem) Then
					Dim loTransAktionsID = loCalcItem.TransaktionsID
					If loTransAktionsID.HasValue Then

						Dim loWhere_QW As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
						loWhere_QW.AddSimplePart("G066A", loCalcItem.TransaktionsID)
						loWhere_QW.AddSimplePart("G0999", loCalcItem.Owner)
						loQuery.Where.Parts.Add(loWhere_QW)

						Dim loWhere_BD As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
						loWhere_BD.AddSimplePart("60006", loCalcItem.TransaktionsID)
						loWhere_BD.AddSimplePart("60999", loCalcItem.Owner)
						loQuery_BD.Where.Parts.Add(loWhere_BD)

						Dim loWhere_AB As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
						loWhere_AB.AddSimplePart("8A66A", loCalcItem.TransaktionsID)
						loWhere_AB.AddSimplePart("8A999", loCalcItem.Owner)
						loQuery_AB.Where.Parts.Add(loWhere_AB)

						'Kampagne finden und Belege lesen.
						Dim loQueryKO As New clSQLQueryNew(enSqlFlags.None)
						' Receipts come either from central event references or, without central
						' events, from the PD or VD table depending on the item's mode.
						If Settings.DBProps.UseCentralEvents.Value Then
							loQueryKO = clEventReference.GetQueryForFill()
							loQueryKO.Where.AddSimplePart("7K800", "Beleg")
							loQueryKO.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7L801", {"20", "80", "21"}))
							loQueryKO.Sort.AddRange({"7Q815", "7K804", "7Q000"})
							' Only a positive transaction ID filters the event query. For zero or
							' less the inner loop ends here, after the QW, BD and AB filters have
							' already been added.
							If loCalcItem.TransaktionsID > 0 Then
								loQueryKO.Where.AddSimplePart("7Q816", loCalcItem.TransaktionsID)
							Else
								Exit For
							End If
							For Each loEventReference In loQueryKO.GetHierarchicalRowDataList(Me.DataBlock)
								llstEinladungen.Add(New clEventReference(Me.DataBlock, loEventReference))
							Next
						Else
							' Fund-fee mode reads PD rows filtered by 27812/27999; every other
							' mode reads VD rows filtered by 28812/28999.
							If loCalcItem.Modus = enGewinnMode.enFondsGebuehren Then
								loQueryKO.From.Table = xtbl.PD.Table
								loQueryKO.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
								loQueryKO.Sort.AddRange({"27800", "27804", "27000"})

								Dim loWhereZE As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
								loWhereZE.AddSimplePart("27812", loCalcItem.TransaktionsID)
								loWhereZE.AddSimplePart("27999", loCalcItem.Owner)
								loQueryKO.Where.Parts.Add(loWhereZE)
							Else
								loQueryKO.From.Table = xtbl.VD.Table
								loQueryKO.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
								loQueryKO.Sort.AddRange({"28800", "28680", "28620", "28804", "28000"})

								Dim loWhereZE As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
								loWhereZE.AddSimplePart("28812", loCalcItem.TransaktionsID)
								loWhereZE.AddSimplePart("28999", loCalcItem.Owner)
								loQueryKO.Where.Parts.Add(loWhereZE)
							End If


							' Each row is wrapped with the table ID of the query's From table, so
							' every receipt knows whether it came from PD or VD.
							For Each loRow As DataRow In Me.DataBlock.GetDataEngine().GetDataTableFromQuery(loQueryKO.GetSQL).Rows
								llstBelege.Add(New clReceipt(Me.DataBlock, New clRowData(loQueryKO.From.Table.TableID, loRow)))
							Next
						End If

						' Stops at the first matching calc item for this selected identifier.
						Exit For
					End If
				End If
			Next
		Next

		' Parts exist only if at least one selected item has a transaction ID; otherwise every
		' grid, including events, is emptied.
		If loQuery.Where.Parts.Count > 0 Then
			Using frmIndeterminatedProgress.ShowProgress(Me)
				gridValues.DataSource = Me.DataBlock.GetDataEngine().GetDataTableFromQuery(loQuery.GetSQL)
				gridTrans.DataSource = Me.DataBlock.GetDataEngine().GetDataTableFromQuery(loQuery_BD.GetSQL)
				gridShareTrans.DataSource = Me.DataBlock.GetDataEngine().GetDataTableFromQuery(loQuery_AB.GetSQL)
				If Settings.DBProps.UseCentralEvents.Value Then
					gridReceipt.DataSource = llstEinladungen
				Else
					gridReceipt.DataSource = llstBelege
				End If

				' The events grid is refilled only while its tab is shown; otherwise it is
				' cleared, and the tab's Selected handler fills it later.
				If tabResults.SelectedTab Is tabEvents Then
					tabResults_TabIndexChanged(tabResults, New EventArgs)
				Else
					gridEvents.DataSource = Nothing
				End If


				' Switches tabs only when exactly one of the four grids has rows. Example: only
				' gridTrans filled gives index 1. With several filled or none, the tab stays as it
				' is.
				If gridValues.RowCount > 0 AndAlso gridTrans.RowCount = 0 AndAlso gridShareTrans.RowCount = 0 AndAlso gridReceipt.RowCount = 0 Then
					tabResults.SelectedIndex = 0
				End If
				If gridValues.RowCount = 0 AndAlso gridTrans.RowCount > 0 AndAlso gridShareTrans.RowCount = 0 AndAlso gridReceipt.RowCount = 0 Then
					tabResults.SelectedIndex = 1
				End If
				If gridValues.RowCount = 0 AndAlso gridTrans.RowCount = 0 AndAlso gridShareTrans.RowCount > 0 AndAlso gridReceipt.RowCount = 0 Then
					tabResults.SelectedIndex = 2
				End If
				If gridValues.RowCount = 0 AndAlso gridTrans.RowCount = 0 AndAlso gridShareTrans.RowCount = 0 AndAlso gridReceipt.RowCount > 0 Then
					tabResults.SelectedIndex = 3
				End If

			End Using
		Else
			gridValues.DataSource = Nothing
			gridTrans.DataSource = Nothing
			gridShareTrans.DataSource = Nothing
			gridReceipt.DataSource = Nothing
			gridEvents.DataSource = Nothing
		End If

		' The button is disabled once transactions exist, when there are no items, when nothing is
		' selected, or when the selected item has no transaction ID. It is enabled only after all
		' these checks pass.
		If gridTrans.Rows.Count > 0 Then
			ToolTip.SetToolTip(btAddNewValue, _T(""))
			btAddNewValue.Enabled = False
			Exit Sub
		End If

		If gridCalcItems.Rows.Count = 0 Then
			ToolTip.SetToolTip(btAddNewValue, _T(""""))
			btAddNewValue.Enabled = False
			Exit Sub
		End If

		If gridCalcItems.SelectedRow Is Nothing Then
			ToolTip.SetToolTip(btAddNewValue, _T(""))
			btAddNewValue.Enabled = False
			Exit Sub
		End If

		' Uses the single SelectedRow, not the multi-selection, so adding a value always targets
		' one item.
		Dim loTransAktionsIDSel = DirectCast(gridCalcItems.SelectedRow.DataBoundItem, clFondsCalcItem).TransaktionsID
		If Not loTransAktionsIDSel.HasValue Then
			ToolTip.SetToolTip(btAddNewValue, _T(""))
			btAddNewValue.Enabled = False
			Exit Sub
		End If

		ToolTip.SetToolTip(btAddNewValue, _T(""))
		btAddNewValue.Enabled = True

	End Sub

	''' <summary>
	''' The tooltip is raised from the panel behind the button because a disabled WinForms control
	''' does not raise mouse events. nToolTipShowTime is compared in time-of-day milliseconds and
	''' reset to 0 once it is older than AutomaticDelay.
	''' </summary>
	Private Sub ButtonBackBox_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddNewValueToolTipPanel.MouseEnter
		If nToolTipShowTime + ToolTip.AutomaticDelay < Now.TimeOfDay.TotalMilliseconds Then
			nToolTipShowTime = 0
		End If

		' Shows the tooltip only for a disabled button and only when no recent show time is
		' recorded.
		If Not btAddNewValue.Enabled And nToolTipShowTime = 0 Then
			ToolTip.Show(ToolTip.GetToolTip(btAddNewValue),
			 btAddNewValue,
			 ToolTip.AutomaticDelay)
			ToolTip.Tag = btAddNewValue
		End If
	End Sub

	''' <summary>
	''' Lets the data explorer handle the pending selection change before the navigator moves.
	''' </summary>
	Private Sub Navigator_Navigating(ByVal sender As Object) Handles Navigator.Navigating
		mctrDataExplorer.NotifyBeforeSelChange()
	End Sub

	''' <summary>
	''' Opens the "Vertrag_Werte" form dialog for the double-clicked value row and saves only the
	''' fields the user changed.
	''' </summary>
	Private Sub gridValues_CellMouseDoubleClick(sender As Object, e As EventArgs) Handles gridValues.DoubleClick

		If gridValues.SelectedRow Is Nothing Then Exit Sub

		Try
			Dim loRow = TryCast(gridValues.SelectedRow.DataBoundItem, DataRowView).Row

			' Rereads the row from the database so the diff compares against stored values rather
			' than the grid's copy.
			Dim loRowDBValues = DataBlock.QueryRow(New clRowData(loRow), False)

			' A clone is edited, keeping loRowDBValues untouched as the diff baseline. The clone
			' is registered in DataBlock.Rows under its table.
			Dim loRowData As clRowData = loRowDBValues.Clone
			DataBlock.Rows.Item(loRowData.Table) = loRowData

			Using loFormBox As New frmCustomFormDialog(DataBlock, "Vertrag_Werte", _T(""))
				If loFormBox.ShowAndFill(loRowData, True, , Me) = System.Windows.Forms.DialogResult.OK Then
					loRowData.SetFieldData(loFormBox.GetFieldData)

					Dim loDiff = loRowDBValues.Diff(loRowData, True)

					' With no changed fields nothing is saved or written back.
					If loDiff.Fields.Count = 0 Then
						Exit Sub
					End If

					' G0801 is rounded with the selected calc item's RoundValue and set in both
					' the diff and the row, so the saved value and the grid agree.
					If loDiff.ContainsField("G0801") Then
						Dim lnValue = DirectCast(gridCalcItems.SelectedRow.DataBoundItem, clFondsCalcItem).RoundValue(loDiff.FieldData("G0801", Nothing).ValueDecimal)
						loDiff.SetFieldData("G0801", lnValue, False)
						loRowData.SetFieldData("G0801", lnValue, False)
					End If

					loRowData.Save(DataBlock)

					'diff auf db als rückgabewert schreiben
					'sonst gibts bei Value Neuberechnung dialoge
					loDiff.WriteTo(loRow)

					' Redraws the grid after the diff has been written into the bound DataRow.
					gridValues.Refresh()
				End If
			End Using
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Creates a manual value assignment for the selected calc item, saves it with all existing
	''' values, generates transactions and updates the item's transaction set.
	''' </summary>
	Private Sub btAddNewValue_Click() Handles btAddNewValue.Click

		Try

			'== Neuberechnung erstellen

			Dim loCalcItem As clFondsCalcItem = DirectCast(gridCalcItems.SelectedRow.DataBoundItem, clFondsCalcItem)

			' Refuses to add a value when the item already has stored results.
			Dim lnAnzErg = loCalcItem.QueryErgebnis(DataBlock)
			If lnAnzErg > 0 Then
				ShowError(_T(""))
				Exit Sub
			End If

			' Existing values are reloaded from the database into Werte, so the totals below
			' include them.
			For Each loValueRow As DataGridViewRow In gridValues.Rows
				loCalcItem.Werte.Add(New clFondsValue(DataBlock, DataBlock.QueryRow(New clRowData(DirectCast(loValueRow.DataBoundItem, DataRowView).Row), False)))
			Next

			' TransaktionsID.Value requires a transaction ID; ShowResults enables the button only
			' when one is present.
			loCalcItem.TransaktionsSet = clFondsTransactionSet.GetTransactionSet(DataBlock, loCalcItem.TransaktionsID.Value, loCalcItem.Owner)

			'== Neue Wertzuordnung erstellen

			Dim loNewValue As New clFondsValue(DataBlock)
			Dim loBetIdent As clRowIdentifier = Nothing
			Dim loVertIdent As clRowIdentifier = Nothing

			' Level "20" needs a contract; level "80" accepts either a contract, mapped to its
			' participation, or a participation directly. Any other level shows an error.
			If loCalcItem.BerechnungsEbene = "20" Then

				Dim loAuswahl = New frmStapelBuchungVertragsAuswahl(DataBlock, loCalcItem.GetFonds)
				If loAuswahl.ShowDialogWithPos(Me) = Windows.Forms.DialogResult.OK Then

					If loAuswahl.filtertreeContract.SelectedItem.TableID = "20" Then
						Dim loRowFieldData = DataBlock.QueryRow(loAuswahl.filtertreeContract.SelectedItem, False).FieldData("20610", Nothing)
						' The participation identifier is built from the contract's field 20610,
						' the item owner and table "80".
						loBetIdent = New clRowIdentifier(loRowFieldData.ValueString, loCalcItem.Owner, "80")
						loVertIdent = loAuswahl.filtertreeContract.SelectedItem
					Else
						ShowError(_T("Der hierachische Baum ist nicht korrekt."))
						Exit Sub
					End If

					If loVertIdent Is Nothing Then
						ShowError(_T("Für die Wertzuordnung ist ein Vertrag erforderlich. Dies scheint nicht vorhanden zu sein."))
						Exit Sub
					End If

					Dim loContr As New clContract(DataBlock, loVertIdent)

				Else
					Exit Sub
				End If


			ElseIf loCalcItem.BerechnungsEbene = "80" Then

				Dim loAuswahl = New frmStapelBuchungVertragsAuswahl(DataBlock, loCalcItem.GetFonds)
				If loAuswahl.ShowDialogWithPos(Me) = Windows.Forms.DialogResult.OK Then
					If loAuswahl.filtertreeContract.SelectedItem.TableID = "20" Then
						Dim loRowFieldData = DataBlock.QueryRow(loAuswahl.filtertreeContract.SelectedItem, False).FieldData("20610", Nothing)
						loBetIdent = New clRowIdentifier(loRowFieldData.ValueString, loCalcItem.Owner, "80")
						' A contract picked at participation level is replaced by its
						' participation. When ShowInfo returns 2000, the action is abandoned.
						If ShowInfo(_T(""),
												_TF("Sie haben einen Vertrag ausgewählt. Da diese Berechnung für die Beteiligungsebene konfiguriert, ist wird Wertzuweisung mit der dazugehörigen Beteiligung {0} fortgesetzt.", loBetIdent.Key),
													,,
													{_T(""), _T("")}) = 2000 Then

							Exit Sub
						End If
					Else
						' A node that is not a contract is used directly as the participation
						' identifier.
						loBetIdent = loAuswahl.filtertreeContract.SelectedItem
					End If

				Else
					Exit Sub
				End If

				If loBetIdent Is Nothing Then
					ShowError(_T(""))
					Exit Sub
				End If


			Else
				ShowError(_T(""))
				Exit Sub
			End If

			' A contract number is set only at contract level; the participation number is always
			' set.
			If loVertIdent IsNot Nothing Then
				loNewValue.VertragsNr = loVertIdent.Key
			End If
			loNewValue.Owner = loCalcItem.Owner
			loNewValue.BeteiligungsNr = loBetIdent.Key
			loNewValue.Transaction = loCalcItem.TransaktionsID
			loNewValue.WertArt = loCalcItem.WertArt
			loNewValue.WertArtZusatz = loCalcItem.WertArtZusatz
			loNewValue.Anlass = loCalcItem.Anlass
			loNewValue.BuchungsText = loCalcItem.Name
			loNewValue.BuchungsDatum = loCalcItem.Buchungsdatum
			loNewValue.BewertungStartDatum = loCalcItem.Startdatum
			' A manual value is rated at 100 percent over the item's start and end dates.
			loNewValue.BewertungProzent = 100
			loNewValue.BewertungEndeDatum = loCalcItem.Enddatum
			loNewValue.Periode = loCalcItem.Run.Period

			Dim lnBuchungssumme As Decimal = 0.0
			' The amount is entered through an input box and parsed with Decimal.TryParse under
			' the current culture. Non-numeric input aborts before anything is saved.
			Dim lsBuchungssumme = MakeText(New clVBA(DataBlock, "frmFondsCalculation: AddValue").ParamInputBox(0, _T(""), ""))
			If Not Decimal.TryParse(lsBuchungssumme, lnBuchungssumme) Then
				ShowError(Me, _TF("Der Wert {0} konnte nicht als numerischer Wert eingelesen werden.", lsBuchungssumme))
				Exit Sub
			End If

			' The amount is rounded by the item's rule, and the rating equals the booked sum.
			loNewValue.BuchungsSumme = loCalcItem.RoundValue(lnBuchungssumme)

			loNewValue.Bewertung = loNewValue.BuchungsSumme

			' The new value is saved on its own, then joins Werte. The loop queues every value
			' into BulkSave and totals the sums. Example: existing 100 and 50 plus new 25 gives
			' 175.
			loNewValue.Save(DataBlock)
			loCalcItem.Werte.Add(loNewValue)

			Dim lnSumme As Decimal = 0.0
			For Each loWert In loCalcItem.Werte
				loWert.SaveBulk(loCalcItem.BulkSave)
				lnSumme += loWert.BuchungsSumme
			Next

			Dim loProg As New clProgressCallback(100)
			loProg.Message = _T("")

			' The figure returned by AddTransactions is later passed to the transaction set as its
			' transaction total.
			Dim lnTransactions As Decimal = clFondsCalcMassAction.AddTransactions(DataBlock, loProg.SubProgress(10), loCalcItem, loCalcItem.SofortEinbuchen)

			' BulkSave is written only after the transactions have been generated.
			loCalcItem.BulkSave.Save(DataBlock)

			' The set receives the count of results with a nonzero TransactionValue, the
			' transaction figure, the number of values and their total.
			loCalcItem.TransaktionsSet.UpdateTransactionSet(loCalcItem.TransaktionsID,
																											loCalcItem.Modus,
																											loCalcItem.Owner,
																											loCalcItem.Ergebnis.FindAll(Function(x) x.TransactionValue <> 0).Count,
																											lnTransactions,
																											loCalcItem.Werte.Count,
																											lnSumme)
			loCalcItem.TransaktionsSet.Save()
			loCalcItem.Save()
			loProg.Done()

		Catch ex As Exception

		End Try

		' Runs after completion or after a caught exception. The early Exit Sub paths leave
		' without reloading.
		ShowResults()

	End Sub

	''' <summary>
	''' Exports the selected items' configurations to a chosen folder. Each is a clone with its
	''' owner replaced by "configuration", keyed as field 6I803 plus "_" plus the owner.
	''' </summary>
	Private Sub btExport_Click() Handles btExport.Click
		If gridCalcItems.Rows.Count > 0 Then
			Dim laConfigs As New Dictionary(Of String, String)
			' Export Selected Rows
			For Each Row As DataGridViewRow In gridCalcItems.SelectedRows
				Dim data = DirectCast(Row.DataBoundItem, clFondsCalcItem)
				laConfigs.Add(data.Row.FieldData("6I803", Nothing).ValueString & "_" & data.Row.Owner,
											mdConfigurationManagement.ChangeOwnerInConfigurationRow(data.Row.Clone, "configuration").ToConfigXML)
			Next

			If laConfigs.Count > 0 Then
				Dim loDialog As New clCommonDialog

				Dim lsTarget As String = loDialog.VBGetOpenFolderName()

				If Not mdTools.IsEmpty(lsTarget) Then
					For Each loKey In laConfigs
						Dim lsFilename As String = lsTarget & IO.Path.DirectorySeparatorChar & loKey.Key & ".xml"

						Dim lnCount As Integer = 1
						' Existing files are not overwritten: key.xml, then key_1.xml, key_2.xml,
						' and so on.
						While mdTools.FileExist(lsFilename)
							lsFilename = lsTarget & IO.Path.DirectorySeparatorChar & loKey.Key & "_" & lnCount & ".xml"
							lnCount += 1
						End While

						' Written as UTF-8 bytes, matching the decoding used by import.
						Global.mimevel.common.mdCommonTools.WriteBinaryFile(lsFilename, System.Text.Encoding.UTF8.GetBytes(loKey.Value))
					Next
				End If
			Else
				mdTools.ShowHint(_T("Es wurde keine Konfiguration ausgewählt."))
			End If
		End If
	End Sub

	''' <summary>
	''' Imports one XML configuration as a new calc item in the run for the navigator's current
	''' term.
	''' </summary>
	Private Sub btImport_Click() Handles btImport.Click
		Dim loDialog As New clCommonDialog

		Dim lsFileName As String = Nothing
		If loDialog.VBGetOpenFileName(lsFileName, "", True, False, False, False, "Berechenung (*.xml)|*.xml") Then
			Dim lsConfiguration As String = System.Text.Encoding.UTF8.GetString(mdTools.LoadFile(lsFileName))
			If mdTools.IsNotEmpty(lsConfiguration) Then
				Dim loConfigurationRow As New clRowData(eAgentur.xtbl.BR.Table)
				loConfigurationRow.FromValidXML(lsConfiguration)
				' The owner becomes Settings.UID. If no PR row exists for that owner, the user
				' must pick a product, and cancelling aborts.
				loConfigurationRow = mdConfigurationManagement.ChangeOwnerInConfigurationRow(loConfigurationRow, Settings.UID)
				If Not DataBlock.DataEngine.CheckIDExists(New clRowIdentifier(loConfigurationRow.Owner, loConfigurationRow.Owner, xtbl.PR.Table)) Then
					Dim lsProduct As String = frmComboBoxBox.AskProduct(DataBlock, Me)

					If mdTools.IsEmpty(lsProduct) Then Exit Sub
					loConfigurationRow.Owner = lsProduct
				End If
				' A fresh key from counter "6I" and the prepared-for-adding status make the import
				' a new row, not an overwrite.
				loConfigurationRow.Key = DataBlock.GetDataEngine().CounterValue(DataBlock, "6I")
				loConfigurationRow.Status = clRowData.enRowStatus.enPreparedForAdding

				moRun.AddItem(loConfigurationRow, Navigator.CurrentTerm)
				RaiseChanged(Me, "6I")
			Else
				mdTools.ShowHint(_T(""))
			End If
		End If
	End Sub

	''' <summary>
	''' Fills the events grid on demand, only for selected items that have a campaign.
	''' </summary>
	Private Sub tabResults_TabIndexChanged(sender As Object, e As EventArgs) Handles tabResults.Selected
		If tabResults.SelectedTab Is tabEvents Then
			Using mdHourglass.SetHourglass()
				Dim laSelIdentifiers() As clRowIdentifier = gridCalcItems.SelectedIdentifiers

				If laSelIdentifiers Is Nothing Then laSelIdentifiers = {}
				Dim llstEinladungen As New clBindingListView(Of clEventReference)
				Dim llstVeranstaltungen As New clBindingListView(Of clEvent)
				For Each loItem As clRowIdentifier In laSelIdentifiers
					For Each loCalcItem As clFondsCalcItem In moRun.Items
						If loCalcItem.Identifier.Compare(loItem) AndAlso IsNotEmpty(loCalcItem.Kampagne) Then
							If Settings.DBProps.UseCentralEvents.Value Then
								Dim loKampagneQuery As clSQLQueryNew = clEventReference.GetQueryForFill(, New clRowIdentifier(loCalcItem.Kampagne, xtbl.KP.Table))
								For Each loRow In loKampagneQuery.GetHierarchicalRowDataList(Me.DataBlock)
									llstEinladungen.Add(New clEventReference(Me.DataBlock, loRow))
								Next
							Else
								Dim loEinladungen = New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
								loEinladungen.Where.AddSimplePart("70999", loCalcItem.Owner)
								' Without central events, EV rows are filtered by owner and by the
								' campaign identifier matched through fields 70807, 70808 and
								' 70806.
								loEinladungen.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(loCalcItem.Kampagne, xtbl.KP.Table), "70807", "70808", "70806"))
								For Each loRow In loEinladungen.GetHierarchicalRowDataList(Me.DataBlock)
									llstVeranstaltungen.Add(New clEvent(Me.DataBlock, loRow))
								Next
							End If
						End If
					Next
				Next
				If Settings.DBProps.UseCentralEvents.Value Then
					gridEvents.DataSource = llstEinladungen
				Else
					gridEvents.DataSource = llstVeranstaltungen
				End If
			End Using
		End If
	End Sub

End Class
