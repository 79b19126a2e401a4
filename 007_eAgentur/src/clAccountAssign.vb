' Splits one imported bank transaction into split bookings that settle open items, lets an
' optional import script recalculate them, and books the result. The constructor binds the
' transaction, loads its accounting mandator and, when that mandator names an import procedure, a
' script instance. AddOpos and ExplodeDTA gather open items and feed them to AddTransactions,
' which replaces the shared Parts list and preselects which parts are checked. AutoSplit chains
' these steps in priority order and then runs the script and the currency conversion. Save books
' every checked, non-zero part inside one database transaction and marks the import transaction
' done; TryAssign and TryAssignAll run the same chain without a form.
Imports mimevel
Imports mimevel.common.Exceptions

Public Class clAccountAssign
	Public DataBlock As clDataBlock
	''' <summary>
	''' The import transaction being split; almost every method reads its amount, currency, owner
	''' and references, and Save and ExplodeDTA write its done and error state.
	''' </summary>
	Public moCurrentTrans As clAccountTransaction
	Public AllowedFonds() As String
	''' <summary>
	''' The list the split parts live in: AddTransactions replaces its content, AutoSplit,
	''' ExplodeDTA and AddDummyPart add to it, and SaveWorker books from it.
	''' </summary>
	Public Parts As clBindingListView(Of clSplitTransaction)
	''' <summary>
	''' Stays Nothing unless the mandator has an import procedure; every method that uses it checks
	''' for Nothing first.
	''' </summary>
	Public Script As mdBaseScripts.BaseFondsImportCalculation
	''' <summary>
	''' Identifier handed in by the caller and used as the filter for open-item queries and the
	''' selection dialog; AccountingMandator below is loaded from the transaction itself, not from
	''' this value.
	''' </summary>
	Public AccountingMandatorId As clRowIdentifier
	Public AccountingMandator As clAccountingMandator
	Public moExchangeRateManager As clExchangeRateManager
	''' <summary>
	''' Cache keyed by mandator key; a key without a matching row is stored as Nothing, so the
	''' existence check runs once per key.
	''' </summary>
	Private mdictCachedFonds As New Dictionary(Of String, clFonds)

	Public Sub New(oDataBlock As clDataBlock, oParts As clBindingListView(Of clSplitTransaction), oAccountingMandator As clRowIdentifier, oTrans As clAccountTransaction, arrAllowedFonds() As String, oExchangeRateManager As clExchangeRateManager)
		DataBlock = oDataBlock
		moCurrentTrans = oTrans
		Parts = oParts
		AccountingMandatorId = oAccountingMandator
		AllowedFonds = arrAllowedFonds
		' Coalesce takes FondsID when it is set, otherwise Owner, so the mandator comes from the
		' transaction rather than from the oAccountingMandator argument.
		AccountingMandator = New clAccountingMandator(DataBlock, New clRowIdentifier(Coalesce(moCurrentTrans.FondsID, moCurrentTrans.Owner), xtbl.MN.Table))
		moExchangeRateManager = oExchangeRateManager
		If IsNotEmpty(AccountingMandator.ImportProc) Then
			' The script is looked up under the import procedure name prefixed with "62/"; CType
			' throws if the instance is not a BaseFondsImportCalculation.
			Script = CType(ScriptManager.GetScriptInstance(DataBlock, "62/" & AccountingMandator.ImportProc), mdBaseScripts.BaseFondsImportCalculation)
		End If
	End Sub

	''' <summary>
	''' Alias that reads and writes AccountingMandatorId.
	''' </summary>
	<Obsolete("Use Property AccountingMandator instead")>
	Public Property GesellschaftOrProdukt As clRowIdentifier
		Get
			Return AccountingMandatorId
		End Get
		Set(value As clRowIdentifier)
			AccountingMandatorId = value
		End Set
	End Property

	Private Function GetFonds(strAccountingMandtor As String) As clFonds
		' On the first request for a key, checks whether a row with that key exists in table "21"
		' and caches either a clFonds or Nothing.
		If Not mdictCachedFonds.ContainsKey(strAccountingMandtor) Then
			mdictCachedFonds(strAccountingMandtor) = If(DataBlock.GetDataEngine().CheckIDExists(New clRowIdentifier(strAccountingMandtor, strAccountingMandtor, "21")), New clFonds(DataBlock, AccountingMandator.Key), Nothing)
		End If
		Return mdictCachedFonds(strAccountingMandtor)
	End Function

	Shared Function TryAssignAll(ByVal DataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal strOwner As String) As Integer
		' Counts only the transactions that TryAssign actually saved.
		TryAssignAll = 0

		' With an owner given, only that owner's transactions are considered; with an empty owner,
		' every key returned by the query on the PR table is allowed.
		Dim AllowedFonds() As String = {strOwner}
		If String.IsNullOrEmpty(strOwner) Then
			Dim oQuery As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
			oQuery.Fields.Add("21000")
			AllowedFonds = (From rd As clRowData In oQuery.GetRows(DataBlock) Select rd.Key).ToArray
		End If
		' Only unparked transactions are fetched, in the order set by QueryOpenTransactions.
		Dim list = QueryOpenTransactions(DataBlock, False, AllowedFonds, Nothing)

		oProgress.ProgressMax = list.Count
		oProgress.Start()
		For Each oTrans In list
			' A True return from IncrementQuick ends the loop early; each TryAssign saves in its
			' own database transaction, so transactions already saved stay saved.
			If oProgress.IncrementQuick(1) Then
				Exit For
			End If
			If TryAssign(DataBlock, oTrans.Identifier) Then
				TryAssignAll += 1
			End If
		Next
		oProgress.Done(True)
	End Function

	Shared Function TryAssign(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier) As Boolean
		Dim oTrans As New clAccountTransaction(DataBlock, DataBlock.GetRow(oRI, True, False))
		' The owner serves as mandator identifier and as the single allowed fund, and the part
		' list starts empty.
		Dim moAccountAssign As New clAccountAssign(DataBlock, New clBindingListView(Of clSplitTransaction), New clRowIdentifier(oTrans.Owner, oTrans.Owner, xtbl.PR.Table), oTrans, {oTrans.Owner}, New clExchangeRateManager(DataBlock, Nothing))

		' The ObjektID checks below read whatever TryAssignWorker leaves on the transaction.
		oTrans.TryAssignWorker({oTrans.Owner})
		' Only when the object reference points at table "21" is the script asked to find the
		' contract.
		If oTrans.ObjektID IsNot Nothing AndAlso oTrans.ObjektID.TableID = "21" Then
			moAccountAssign.FindContractScript()
		End If
		moAccountAssign.AutoSplit(Nothing)
		' Saving happens only without an object reference or with one in table "20", and only when
		' checked parts add up exactly to the amount; for example amount 150 with checked parts
		' 100 and 50 is saved, while 100 alone returns False and leaves the transaction for manual
		' handling.
		If oTrans.ObjektID Is Nothing OrElse oTrans.ObjektID.TableID = "20" Then
			If moAccountAssign.Parts.Where(Function(p) p.Checked).Sum(Function(p) p.Summe) = oTrans.Amount Then
				moAccountAssign.Save(New clProgressCallback(1))
				Return True
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' Reports a collective direct debit as a transfer when it already has a SollBuchungsID and at
	''' least one possible contract, so AddOpos takes its transfer branches for it; the setter
	''' writes the raw type through.
	''' </summary>
	Private Property Type As clAccountTransaction.enTextCodeType
		Get
			Type = moCurrentTrans.Type
			If Type = clAccountTransaction.enTextCodeType.enSammelLS AndAlso IsNotEmpty(moCurrentTrans.SollBuchungsID) AndAlso moCurrentTrans.PossibleContracts.Length > 0 Then
				Type = clAccountTransaction.enTextCodeType.enUeberweisung
			End If
		End Get
		Set(ByVal value As clAccountTransaction.enTextCodeType)
			moCurrentTrans.Type = value
		End Set
	End Property

	''' <summary>
	''' The AddOpos() function adds the respective OposTransactions to the Parts clMyCollection and sets the Import
	'''  field. If a SollBuchung is already present, THAT and only THAT will be assigned as a starting point.
	'''  If Total is specified via GesellschaftsNr and VertragsNr, then all opos transactions for the applicable contract are used as a starting point.
	'''  If nothing of all of the above is already available, then the maximum unassigned transactions of the applicable type are proposed. The user can then adjust this.
	''' </summary>
	''' <param name='oProgress'></param>
	''' <param name='oForm'></param>
	''' <param name='bRetoure'></param>
	Public Sub AddOpos(oProgress As clProgressCallback, oForm As clFormWrapper, bRetoure As Boolean)
		' Stays Nothing when no branch finds items or the user cancels the dialog; the check at
		' the end handles that.
		Dim listOPOS As IEnumerable(Of clOposTransaction) = Nothing
		If IsNotEmpty(moCurrentTrans.SollBuchungsID) Then
			' The last flag asks for open items on a normal payment and for closed items on a
			' return.
			listOPOS = clOposTransaction.QueryOpos(DataBlock, False, Nothing, AccountingMandatorId, New clRowIdentifier(moCurrentTrans.SollBuchungsID, moCurrentTrans.Owner, xtbl.SB.Table), Nothing, Nothing, Nothing, Nothing, Not bRetoure, Nothing, Nothing)
			' A sign mismatch between the first item's total and the amount switches to return
			' handling, e.g. an item total of -80 against an amount of +80, so AddTransactions
			' negates the part sums.
			If listOPOS.Any AndAlso Math.Sign(listOPOS(0).SummeGesamt) <> Math.Sign(moCurrentTrans.Amount) Then
				bRetoure = True
			End If
		ElseIf moCurrentTrans.ObjektID IsNot Nothing AndAlso IsOneOf(moCurrentTrans.ObjektID.TableID, "20", "80") Then
			If Not bRetoure AndAlso Type = clAccountTransaction.enTextCodeType.enUeberweisung Then
				listOPOS = clOposTransaction.QueryOpos(DataBlock, False, Nothing, moCurrentTrans.ObjektID, Nothing, Nothing, Nothing, Nothing, Nothing, True, moCurrentTrans.TargetID, moCurrentTrans.TargetOwner)
				' The info dialog needs a form, so calls without one, as from AutoSplit and
				' TryAssign, stay silent.
				If oForm IsNot Nothing AndAlso Not listOPOS.Any Then
					ShowInfo(oForm, _T("offene Posten suchen", Nothing), _T("Es sind keine offenen Posten für diese Beteiligung/diesen Vertrag vorhanden.", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
				End If
			ElseIf bRetoure Then
				listOPOS = clOposTransaction.QueryOpos(DataBlock, False, Nothing, moCurrentTrans.ObjektID, Nothing, Nothing, Nothing, Nothing, Nothing, False, moCurrentTrans.TargetID, moCurrentTrans.TargetOwner)
				If oForm IsNot Nothing AndAlso Not listOPOS.Any Then
					ShowInfo(oForm, _T("geschlossene Posten suchen", Nothing), _T("Es sind keine geschlossenen Posten für diese Beteiligung/diesen Vertrag vorhanden.", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
				End If
			End If
		ElseIf moCurrentTrans.ObjektID IsNot Nothing AndAlso IsOneOf(moCurrentTrans.ObjektID.TableID, "6W") Then
			If Not bRetoure AndAlso Type = clAccountTransaction.enTextCodeType.enUeberweisung Then
				listOPOS = clOposTransaction.QueryOpos(DataBlock, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, moCurrentTrans.TargetID, moCurrentTrans.TargetOwner)
				If oForm IsNot Nothing AndAlso Not listOPOS.Any Then
					ShowInfo(oForm, _T("offene Posten suchen", Nothing), _TF("Es sind keine offenen Posten für dieses Buchhaltungsziel vorhanden."), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
				End If
			ElseIf bRetoure Then
				listOPOS = clOposTransaction.QueryOpos(DataBlock, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, moCurrentTrans.TargetID, moCurrentTrans.TargetOwner)
				If oForm IsNot Nothing AndAlso Not listOPOS.Any Then
					ShowInfo(oForm, _T("geschlossene Posten suchen", Nothing), _T("Es sind keine geschlossenen Posten für dieses Buchhaltungsziel vorhanden.", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
				End If
			End If
		ElseIf oForm IsNot Nothing Then
			Dim oOpos As New frmOposAuswahl(DataBlock)
			If oOpos.RunDialog(oForm?.Form, False, False, AccountingMandatorId, Nothing, Not bRetoure, moCurrentTrans.Amount) = DialogResult.OK Then
				listOPOS = From f In oOpos.DataTrans.ToArray Where f.Checked
			End If
		End If

		' An empty list is not passed on, because AddTransactions clears Parts first and would
		' otherwise wipe the current split.
		If listOPOS IsNot Nothing AndAlso listOPOS.FirstOrDefault IsNot Nothing Then
			AddTransactions(oProgress, listOPOS, bRetoure)
		End If
	End Sub

	''' <summary>
	''' Finds and sets the vertrag for a given move. This is needed, to load an appropriate script.
	''' To do this, the SenderText and Konto are searched through the existing contracts and then these fields are set in the buchung object.
	''' </summary>
	Public Sub FindContractScript()
		' Inputs other than the import transaction are cleared so the script searches for the
		' contract from the transaction alone.
		If Script IsNot Nothing Then
			Script.oImportBuchung = moCurrentTrans
			Script.oSplitBuchungen = Nothing
			Script.oBuchungen = Nothing
			Script.oVertrag = Nothing
			Script.FondsImportFindContract()
		End If
	End Sub

	''' <summary>
	''' Adds the transactions from the list to the collection parts of this object. The value oTrans.Amount is processed sequentially and the corresponding values are filled in.
	'''  The function also tries to preselect the maximum number of positions in order, in such a way that they are marked as Checked.
	''' </summary>
	''' <param name='oProgress'></param>
	''' <param name='oList'></param>
	''' <param name='bRetoure'></param>
	Public Sub AddTransactions(oProgress As clProgressCallback, oList As IEnumerable(Of clOposTransaction), bRetoure As Boolean)

		' Clearing first makes this call replace the split rather than extend it.
		Parts.Clear()
		oProgress.ProgressMax = oList.Count

		Dim newParts As New List(Of clSplitTransaction)
		For Each oOposTrans In oList
			oProgress.IncrementQuick(1)
			' Items whose key is already in the new list are skipped, so the first occurrence
			' wins.
			If newParts.FirstOrDefault(Function(s) s.OPOSTrans IsNot Nothing AndAlso s.OPOSTrans.Key = oOposTrans.Key) Is Nothing Then
				'Auszug in Fremdwähung; Umrechnung anpassen
				If moCurrentTrans.Currency <> oOposTrans.Currency AndAlso String.IsNullOrEmpty(oOposTrans.FWCurrency) Then
					oOposTrans.FWCurrency = moCurrentTrans.Currency
					Dim oFonds As New clFonds(DataBlock, moCurrentTrans.Owner)
					Dim oUmrechnung = moExchangeRateManager.GetRate(MakeDate(Coalesce(MakedateNullable(oOposTrans.FWUmrechnung, Nothing), MakedateNullable(oOposTrans.BuchungsDatum, Nothing)), Nothing), oFonds.AccountingMandator.ExchangeRateSource, oFonds.AccountingMandator.Currency, moCurrentTrans.Currency)
					If oUmrechnung IsNot Nothing AndAlso oUmrechnung.Rate > 0 Then
						oOposTrans.SummeFWOffen = oUmrechnung.Convert(oOposTrans.SummeOffen, oOposTrans.FWCurrency)
						oOposTrans.FWKurs = oUmrechnung.Rate
						oOposTrans.FWUmrechnung = oUmrechnung.DateValid
					End If
				End If
				newParts.Add(New clSplitTransaction(DataBlock, oOposTrans, moCurrentTrans.GegenKonto, moCurrentTrans.Currency, bRetoure))
			End If
		Next

		' Holds the part of the amount not yet covered by checked parts.
		Dim dAmountOpen As Decimal = moCurrentTrans.Amount

		If bRetoure Then
			For Each part As clSplitTransaction In newParts
				part.Retoure = bRetoure
				' A return on an item linked to a sollbuchung books the negated sollbuchung value
				' only when the item's sum is zero; otherwise the part is zeroed, unchecked and
				' given a message with the outstanding amount.
				If IsNotEmpty(part.OPOSTrans.SollBuchungsID) Then
					part.OPOSTrans.SollBuchung = New clSollTransaction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(part.OPOSTrans.SollBuchungsID, part.OPOSTrans.Owner, xtbl.SB.Table), False))
					If part.Summe = 0 Then
						part.Summe = -part.OPOSTrans.SollBuchung.TransactionValue
					Else
						part.Text = _TF("Retouren können nur auf vorher ausgeglichene Posten verbucht werden ({0:N2})", -part.Summe)
						part.Summe = 0
						part.Checked = False
					End If
				ElseIf part.OPOSTrans IsNot Nothing Then
					part.Summe = -part.OPOSTrans.SummeGesamt
				End If
			Next
			' Tolerance for bank fees: a percentage of the absolute amount plus a fixed sum, e.g.
			' amount -200 with 1.5 percent and 3 fixed gives 6.
			Dim dFee = Math.Abs(moCurrentTrans.Amount) * Settings.DBProps.ImportAssignFeePercent.Value * 0.01
			dFee += Settings.DBProps.ImportAssignFeeFix.Value
			' Walks the parts from last to first; each checked part is unchecked and rechecked
			' only if it still fits, and parts not reached before an exit keep their previous
			' Checked value.
			For Each oPart As clSplitTransaction In New clReverseIterator(Of clSplitTransaction)(newParts)
				If oPart.Checked Then
					oPart.Checked = False
					If dAmountOpen = 0 Then
						Exit For
					End If
					If Math.Sign(dAmountOpen) <> Math.Sign(oPart.Summe) Then
						Exit For
					End If
					' The first test accepts parts between the open amount and zero, e.g. open
					' -100 and part -60 leaves -40; the second test compares against the open
					' amount shifted by the fee.
					If Between(oPart.Summe, dAmountOpen, 0D) OrElse Between(CDbl(oPart.Summe), 0.0, CDbl(dAmountOpen) + dFee) Then
						' Items booked after the value date are not checked, unless either date is
						' missing.
						If moCurrentTrans.Valutadate Is Nothing OrElse oPart.OPOSTrans Is Nothing OrElse oPart.OPOSTrans.BuchungsDatum <= MakeDate(moCurrentTrans.Valutadate, Nothing) Then
							oPart.Checked = True
							dAmountOpen -= oPart.Summe
						End If
					End If
				End If
			Next
			' A small negative rest within the fee tolerance becomes a checked fee part, e.g. a
			' rest of -4 with a tolerance of 6.
			If Between(CDbl(dAmountOpen), -dFee, -0.01) Then
				Dim oPart As clSplitTransaction = NewTrans(Nothing)
				oPart.Checked = True
				oPart.Summe = dAmountOpen
				oPart.Text = "Gebühren"
				newParts.Add(oPart)
			End If
		Else
			' Greedy pass in list order: a part is checked when it has the amount's sign and fits
			' in the rest, e.g. amount 150 with parts 100, 80, 50 checks 100 and 50 and leaves 80
			' unchecked; zero-sum parts never match the sign.
			For Each oPart As clSplitTransaction In newParts
				If Math.Sign(dAmountOpen) = Math.Sign(oPart.Summe) AndAlso Math.Abs(dAmountOpen) >= Math.Abs(oPart.Summe) Then
					oPart.Checked = True
					dAmountOpen -= oPart.Summe
				Else
					oPart.Checked = False
				End If
			Next
		End If
		Parts.LoadWithArray(newParts)
	End Sub

	''' <summary>
	''' Fills Parts in priority order, each later stage only running while Parts is still empty, and
	''' then lets the import script post-process the result.
	''' </summary>
	Public Sub AutoSplit(oParentForm As clFormWrapper)
		Using oProgress As New clProgressCallback(2000, oParentForm)
			' In simple mode AddOpos always runs first without a form; otherwise it runs only
			' below, when a SollBuchungsID exists.
			If Settings.DBProps.SollTransSimpleMode.Value Then
				AddOpos(oProgress.SubProgress(1000, ""), Nothing, False)
			End If
			'Add opos (only if there is a sollbuchung reference)
			If Parts.Count = 0 AndAlso IsNotEmpty(moCurrentTrans.SollBuchungsID) Then
				'#42694: Sometimes two successively queued transactions are created for one booking; in one of them the contribution is positive and the contract is entered, in the other the contribution is negative and the contract is missing. In these cases, we filter only on opos for this company.
				If Not Settings.DBProps.SollTransSimpleMode.Value Then
					AddOpos(oProgress.SubProgress(1000, ""), Nothing, False)
				End If
				' When no open items were found, the same reference is tried again as a return.
				If Parts.Count = 0 Then
					AddOpos(oProgress.SubProgress(1000, ""), Nothing, True)
				End If
			End If

			' Simple-mode fallback: the sollbuchung is used directly when its value equals the
			' amount with either sign, e.g. 120 matches amount 120 or -120.
			If Settings.DBProps.SollTransSimpleMode.Value AndAlso Parts.Count = 0 AndAlso IsNotEmpty(moCurrentTrans.SollBuchungsID) Then
				Dim oSB = New clSollTransaction(DataBlock, DataBlock.QueryRow(New clRowIdentifier(moCurrentTrans.SollBuchungsID, moCurrentTrans.FondsID, xtbl.SB.Table), False))
				If oSB.TransactionValue = moCurrentTrans.Amount OrElse oSB.TransactionValue = -moCurrentTrans.Amount Then
					Parts.AddRange(clSplitTransaction.Factory(oSB, GetFonds(AccountingMandator.Key), moCurrentTrans.GegenKonto, 0D))
				End If
			End If

			' Last fallback is the collective order set, with bOnlyNewStyle so the old-style path
			' asks before splitting.
			If Parts.Count = 0 AndAlso moCurrentTrans.SollTransactionSet IsNot Nothing Then
				ExplodeDTA(oProgress.SubProgress(1000, ""), oParentForm, moCurrentTrans.SollTransactionSet, True)
			End If
		End Using

		If moCurrentTrans.ObjektID IsNot Nothing AndAlso AccountingMandator.ImportProc <> "" Then
			' The script works on a copy in a local collection that shadows the field; Me.Parts is
			' only replaced once the script and the conversion loop have finished.
			Dim Parts As New clMyCollection(Of clSplitTransaction)(DataBlock)
			Parts.AddRange(Me.Parts)
			If moCurrentTrans.ObjektID.TableID = "20" Then
				Dim oVertrag = New clContract(DataBlock, moCurrentTrans.ObjektID)
			End If

			'This is basically a calculation script
			If Script IsNot Nothing Then
				Script.oImportBuchung = moCurrentTrans
				Script.oSplitBuchungen = Parts
				Script.oBuchungen = Nothing
				Script.SetContract(DataBlock, moCurrentTrans.ObjektID)
				' Without a contract the script's second calculation entry point runs, with a
				' contract the first.
				If Script.oVertrag Is Nothing Then
					Script.FondsImportCalculation2()
				Else
					Script.FondsImportCalculation()
				End If

				'Currency conversion can be done by calculation script only withe nonempty vertragsnr
				For Each oTrans In Parts
					' Parts the script added without an owner get the transaction's defaults.
					If String.IsNullOrEmpty(oTrans.Owner) Then
						SetTransDefaults(oTrans)
					End If
					If String.IsNullOrEmpty(oTrans.Waehrung) Then
						oTrans.Waehrung = moCurrentTrans.Currency
					End If

					' A part in another currency than the mandator's gets a rate from the
					' execution date or else the value date, unless it already carries a foreign
					' sum; a missing rate source is asked from the user with "ECB" preset.
					If oTrans.Waehrung <> AccountingMandator.Currency Then
						If Not oTrans.FremdSumme.HasValue Then
							Dim oFonds As New clFonds(DataBlock, moCurrentTrans.Owner)
							Dim strExchangeRateSource = oFonds.AccountingMandator.ExchangeRateSource
							If IsEmpty(strExchangeRateSource) Then
								ShowHint(_TF("Beim Produkt {0} ist keine Wechselkursquelle hinterlegt. Bitte hinterlegen Sie für die Zukunft einen Wechselkurs bei diesem Produkt", oFonds.Owner))
								strExchangeRateSource = frmComboBoxBox.AskEx(DataBlock, _T("Wechselkursquelle", Nothing), _T("Wechselkursquelle wählen:", Nothing), "lookup,ExchangeRateSource", "ECB", Form.ActiveForm, frmComboBoxBox.enStyle.enCombo, "")
							End If
							Try
								Dim oUmrechnung = moExchangeRateManager.GetRate(MakeDate(Coalesce(MakedateNullable(moCurrentTrans.Executiondate, Nothing), MakedateNullable(moCurrentTrans.Valutadate, Nothing)), Nothing), strExchangeRateSource, oTrans.Waehrung, oFonds.AccountingMandator.Currency)
								' The rate is stored only when it is positive; otherwise the part
								' keeps its previous conversion fields.
								If oUmrechnung IsNot Nothing AndAlso oUmrechnung.Rate > 0 Then
									oTrans.FremdKurs = oUmrechnung.Rate
									oTrans.FremdUmrechnung = oUmrechnung.DateValid
									oTrans.FremdWaehrung = AccountingMandator.Currency
								End If
							Catch ex As ObjectDisposedException
								ShowError(_T("Der Wechselkurs konnte nicht bestimmt werden", Nothing))
							End Try
						End If
					End If
				Next
				Me.Parts.LoadWithArray(Parts)
			End If
		End If
	End Sub

	''' <summary>
	''' Saves the active transaction (incl. all splits) and ejects it from the importing buffer.
	'''  Runs process ProcessID.
	''' </summary>
	''' <returns>the identifiers of the saved transactions when
	'''  the saving was succesfull,
	''' Nothing when there was an error. In this case, DataBlock.LastError can be used to get more detailed Info on the error (e.g. Validation errors)</returns>
	''' <param name='oProgress'></param>
	Public Function Save(oProgress As clProgressCallback) As IEnumerable(Of clRowIdentifier)
		' The process is started only after a successful save and receives the saved identifiers;
		' on failure Nothing is returned and no process runs.
		Dim oNewTrans = SaveWorker(oProgress)
		If IsNotEmpty(moCurrentTrans.ProcessID) AndAlso oNewTrans IsNot Nothing Then
			clProcess.StartProcess(DataBlock, moCurrentTrans.ProcessID,
				moCurrentTrans.ObjektID, moCurrentTrans.ProcessAttribute, oNewTrans, Nothing, Nothing, Nothing, "")
		End If
		Return oNewTrans
	End Function

	''' <summary>
	''' All writes share one database transaction; any exception rolls back everything, shows the
	''' error and returns Nothing.
	''' </summary>
	Private Function SaveWorker(oProgress As clProgressCallback) As List(Of clRowIdentifier)
		Dim oAllTrans As New List(Of clRowIdentifier)
		Dim oSqlTrans As clExecLayer.clSqlTransaction = Nothing
		Try
			oSqlTrans = DataBlock.ExecLayer.TryBeginTrans
			' The transaction is unparked before anything is booked, so a rollback also restores
			' its parked state.
			moCurrentTrans.UnPark()
			oProgress.ProgressMax = Parts.Count
			For Each part In Parts
				oProgress.Increment(1, Nothing)
				' Zero-sum parts are skipped entirely, while every non-zero part, checked or not,
				' must have an account and a counter account or the whole save fails.
				If part.Summe <> 0 Then
					' Cancelling throws, which rolls back the bookings created so far.
					If oProgress.UserTerminated Then
						Throw New MimevelException("Abbruch durch Benutzer.")
					End If
					If MakeInt(part.Konto) = 0 Then
						Throw New MimevelException("Das Konto der Splitbuchung muss erfasst werden.")
					End If
					If MakeInt(part.GegenKonto) = 0 Then
						Throw New MimevelException("Das Gegenkonto der Splitbuchung muss erfasst werden.")
					End If

					If part.Checked Then
						Dim NewTrans = clAccountTransaction.CreateTransaction(DataBlock, AccountingMandator, moCurrentTrans, part, moCurrentTrans.TypeEstimate)
						If NewTrans IsNot Nothing Then
							oAllTrans.Add(NewTrans.Clone)
						End If
					End If
				End If
			Next

			moCurrentTrans.ErrorMsg = clAccountTransaction.enImportErrors.enNoError
			moCurrentTrans.Done = True
			' The import transaction is saved as done with no error before the script runs, inside
			' the same database transaction.
			moCurrentTrans.Save()

			If moCurrentTrans.SollTransactionSet IsNot Nothing Then
				moCurrentTrans.SollTransactionSet.DateBooking = Today
				moCurrentTrans.SollTransactionSet.Save(DataBlock)
			End If
			' The script sees the created identifiers before the commit, so its writes are rolled
			' back together with them on failure.
			If Script IsNot Nothing Then
				Script.oImportBuchung = moCurrentTrans
				Script.oSplitBuchungen = Nothing
				Script.oBuchungen = oAllTrans
				Script.SetContract(DataBlock, moCurrentTrans.ObjektID)
				Script.FondsImportSave()
			End If

			' The import transaction's identifier is put first, followed by the created bookings.
			oAllTrans.Insert(0, moCurrentTrans.Identifier.Clone)

			DataBlock.ExecLayer.CommitTrans(oSqlTrans)
			Return oAllTrans
		Catch ex As Exception
			DataBlock.ExecLayer.RollbackTrans(oSqlTrans)
			ShowError(ex, _T("Die Verbuchung der aktuellen Buchung ist fehlgeschlagen.", Nothing), True)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Attaches the collective order set to the transaction, then splits either by the set's open
	''' items or by its sollbuchungen; any exception is shown and Nothing is returned.
	''' </summary>
	Public Function ExplodeDTA(oProgress As clProgressCallback, oForm As clFormWrapper, oTrans As clSollTransactionSet, bOnlyNewStyle As Boolean) As List(Of clRowData)
		Try
			moCurrentTrans.SollTransactionSet = oTrans

			oProgress.ProgressMax = 200
			Dim SollArr = oTrans.GetSollTransactions(DataBlock, oProgress.SubProgress(100, ""), False)
			Dim REs = oTrans.GetOPOSTransactions(DataBlock)
			If REs.Any() Then
				For Each Re In REs
					' Each open item is linked to the sollbuchung with the same key, or to Nothing
					' when there is none.
					Re.SollBuchung = SollArr.FirstOrDefault(Function(s) s.Key = Re.SollBuchungsID)
				Next
				AddTransactions(oProgress.SubProgress(100, ""), REs, False)
			Else
				Dim dTotal = SollArr.Select(Function(s) s.TransactionValue).Sum()
				' Difference between the amount and the sollbuchung total, e.g. 1000 against 990
				' gives 10; answering Yes to the warning throws and ends with Nothing.
				Dim Diff = moCurrentTrans.Amount - dTotal
				If Diff <> 0 AndAlso MsgBox(_TF("ACHTUNG: Die Aufteilung in die Einzelbuchungen ergab nicht exakt den Gesamtwert!" & vbCrLf & "Fehlbetrag: {0}" & vbCrLf & "Wollen Sie die Aktion abbrechen?", Diff.ToString("n")), vbYesNo + vbCritical, Nothing) = MsgBoxResult.Yes Then
					Throw New MimevelException(_T("Die Aufteilung wurde durch den Benutzer abgebrochen. Die Daten wurden nicht gespeichert.", Nothing))
				End If

				If Settings.DBProps.SollTransSimpleMode.Value Then
					' Simple mode removes dummy parts and any parts already linked to these
					' sollbuchungen before adding fresh parts for them.
					DeleteDummies()
					Dim dAmountOpen = moCurrentTrans.Amount
					For Each oSB In SollArr
						' The matches are copied with ToArray before removal, so Parts is not
						' changed while it is being enumerated.
						For Each oPart As clSplitTransaction In (From oSplitTrans In Parts Where oSplitTrans.SollTrans.Identifier.Equals(oSB.Identifier)).ToArray()
							Parts.Remove(oPart)
						Next
					Next
					For Each oSB In SollArr
						Parts.AddRange(clSplitTransaction.Factory(oSB, GetFonds(AccountingMandator.Key), moCurrentTrans.GegenKonto, dAmountOpen))
					Next
					If dAmountOpen = 0 Then
						Return Nothing
					End If
					ShowInfo(oForm, _T("Sollstellung auflösen", Nothing), _T("Die Summe der gewählten Sollstellung entspricht nicht der Summe der Buchung.", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
				Else
					' Old style asks before splitting only when called with bOnlyNewStyle, then
					' asks whether to book right away.
					If bOnlyNewStyle AndAlso MsgBox(_T("Das System hat den zugehörigen Sammelauftrag gefunden. Möchten Sie die Aufsplittung sofort starten?", Nothing), vbYesNo, Nothing) = MsgBoxResult.No Then
						Return Nothing
					End If
					Dim bBookNow = (MsgBox(_T("Soll die Datei sofort verbucht werden?", Nothing), vbYesNo, Nothing) = MsgBoxResult.Yes)

					Dim oResult = ExplodeDTA_WorkerOldStyle(oProgress.SubProgress(100, ""), oTrans, Diff)

					' Declining immediate booking empties only the returned list; the worker has
					' already committed its changes.
					If bBookNow = False AndAlso oResult IsNot Nothing Then
						oResult.Clear()
					End If

					Return oResult
				End If
			End If
			Return Nothing
		Catch ex As Exception
			ShowError(ex, Nothing, True)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Removes the parts flagged as dummies, such as the one AddDummyPart creates.
	''' </summary>
	Public Sub DeleteDummies()
		'remove dummies
		Dim oDummies = (From p In Parts Where p.Dummy Select p).ToArray
		Parts.Remove(oDummies)
	End Sub

	''' <summary>
	''' Marks every sollbuchung of the set as paid and writes import transactions for them, all in
	''' one database transaction; an already paid sollbuchung aborts and rolls back every earlier
	''' mark.
	''' </summary>
	Private Function ExplodeDTA_WorkerOldStyle(oProgress As clProgressCallback, oTrans As clSollTransactionSet, dDiff As Decimal) As List(Of clRowData)
		Dim NewTransList As New List(Of clRowData)
		Try
			DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)
			oProgress.ProgressMax = 200

			Dim SollArr = oTrans.GetSollTransactions(DataBlock, oProgress.SubProgress(100, ""), True)
			Dim oProgressNew = oProgress.SubProgress(SollArr.Count, "")

			For Each SB In SollArr
				If SB.TransactionState = clSollTransaction.enSollTransactionState.Payed Then
					Throw New MimevelException("Die Lastschriftbuchungen wurden offensichtlich schon verbucht!" & vbCrLf & "Die Buchung " & MakeText(SB.BeteiligungsNr) & "/" & MakeText(SB.VertragsNr) & " steht schon auf Status ""gezahlt""!")
				End If
				SB.TransactionState = clSollTransaction.enSollTransactionState.Payed
				SB.Save()
				' Sollbuchungen with TransactionType 101 are marked paid but get no import
				' transaction.
				If SB.TransactionType <> 101 Then
					NewTransList.Add(SB.SaveToImportTransactions(MakeDate(moCurrentTrans.Executiondate, Nothing), MakeDate(moCurrentTrans.Valutadate, Nothing), moCurrentTrans.Key).Row)
				End If

				oProgressNew.IncrementQuick(1)
				If oProgressNew.UserTerminated Then
					Throw New MimevelException("Abbruch durch Benutzer")
				End If
			Next
			' A difference that is non-zero after rounding to two places becomes a clone of the
			' import transaction with text code 102 and the parent key, left not done so it can be
			' assigned later.
			If RoundKfm(CDbl(dDiff), 2) <> 0 Then
				Dim oTrans1 As clAccountTransaction = moCurrentTrans.Clone
				oTrans1.Amount = dDiff
				oTrans1.AddPurposeLine("Rest der Lastschrift")
				oTrans1.TextCode = 102
				oTrans1.ParentID = moCurrentTrans.Key
				oTrans1.ErrorMsg = clAccountTransaction.enImportErrors.enNoError
				oTrans1.Done = False
				oTrans1.Save()
			End If

			' The import transaction itself is marked as split and done, and its set gets today's
			' booking date.
			Call (Sub(t As clAccountTransaction)
					  t.UnPark()
					  t.ErrorMsg = clAccountTransaction.enImportErrors.enSplit
					  t.Done = True
					  If t.SollTransactionSet IsNot Nothing Then
						  t.SollTransactionSet.DateBooking = Today
						  t.SollTransactionSet.Save(DataBlock)
					  End If
					  t.Save()
				  End Sub)(moCurrentTrans)

			DataBlock.ExecLayer.CommitTrans()
			Return NewTransList
		Catch ex As Exception
			' Rollback only happens if the database transaction is still open.
			If DataBlock.ExecLayer.TransactionRunning Then
				DataBlock.ExecLayer.RollbackTrans()
			End If
			ShowError(ex, Nothing, True)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Creates a new transaction object for this booking and accounting mandator, which will be added to the list
	''' </summary>
	''' <returns>Gibt as New rwTransaction (clSplitTransaction) zurück</returns>
	Public Function NewTrans(Optional oProgress As clProgressCallback = Nothing) As clSplitTransaction
		Dim oTrans As clSplitTransaction
		If moCurrentTrans Is Nothing Then
			Return Nothing
		End If

		oTrans = New clSplitTransaction()
		oTrans.Waehrung = moCurrentTrans.Currency
		oTrans.FremdWaehrung = AccountingMandator.Currency
		If oTrans.Waehrung <> oTrans.FremdWaehrung Then
			Dim oGesellschaft As New clAccountingMandator(DataBlock, moCurrentTrans.Owner)
			' The rate source comes from a mandator loaded from the transaction owner, at the
			' execution date or else the value date.
			Dim oUmrechnung = moExchangeRateManager.GetRate(oProgress, MakeDate(Coalesce(MakedateNullable(moCurrentTrans.Executiondate, Nothing), MakedateNullable(moCurrentTrans.Valutadate, Nothing)), Nothing), oGesellschaft.ExchangeRateSource, oTrans.Waehrung, oTrans.FremdWaehrung)
			If oUmrechnung IsNot Nothing Then
				oTrans.FremdKurs = oUmrechnung.Rate
				oTrans.FremdUmrechnung = oUmrechnung.DateValid
			End If
		Else
			oTrans.FremdWaehrung = Nothing
		End If

		' Defaults overwrite owner, contract and target fields with the transaction's values.
		SetTransDefaults(oTrans)

		Return oTrans
	End Function

	''' <summary>
	''' Creates a dummy part, which only represents the remaining 100% of the importing transaction at that accounting mandator.
	''' </summary>
	Public Sub AddDummyPart(Optional oProgress As clProgressCallback = Nothing)
		' The dummy carries the full amount; its text and account are taken from the fund only
		' when the field map contains the matching field IDs.
		Dim oTrans As clSplitTransaction = NewTrans(oProgress)
		If FieldMap.ContainsKey("21020") Then
			oTrans.Text = MakeText(New clFonds(DataBlock, AccountingMandator.Key).TransTextEZ)
		End If
		' Overrides the owner set by SetTransDefaults, falling back to the mandator key when
		' FondsID is empty.
		oTrans.Owner = Coalesce(moCurrentTrans.FondsID, AccountingMandator.Key)
		oTrans.Summe = moCurrentTrans.Amount
		oTrans.Waehrung = moCurrentTrans.Currency

		oTrans.Dummy = True
		If FieldMap.ContainsKey("21017") Then
			If New clFonds(DataBlock, AccountingMandator.Key).TransTypeEZ IsNot Nothing Then
				oTrans.Konto = New clFonds(DataBlock, AccountingMandator.Key).TransTypeEZ.Value
			End If
		End If
		Parts.Add(oTrans)
	End Sub

	''' <summary>
	''' Keeps an existing counter account but always overwrites owner, contract and participation
	''' numbers and target with the transaction's values.
	''' </summary>
	Private Sub SetTransDefaults(oTrans As clSplitTransaction)
		If oTrans.GegenKonto Is Nothing Then
			oTrans.GegenKonto = moCurrentTrans.GegenKonto
		End If
		oTrans.Owner = moCurrentTrans.FondsID
		oTrans.VertragsNr = moCurrentTrans.VertragsNr
		oTrans.BeteiligungsNr = moCurrentTrans.BeteiligungsNr
		oTrans.TargetID = moCurrentTrans.TargetID
		oTrans.TargetOwner = moCurrentTrans.TargetOwner
	End Sub

	''' <summary>
	''' Lists import transactions of the allowed funds, either those in the parked error state or
	''' those with field 68806 false, optionally limited to one counter account, sorted by execution
	''' date, value date and then field 68000.
	''' </summary>
	Public Shared Function QueryOpenTransactions(DataBlock As clDataBlock, bParked As Boolean, AllowedFonds() As String, strKonto As String) As List(Of clAccountTransactionMini)
		Dim query = New clSQLQueryNew(enSqlFlags.None)
		query.From.Table = xtbl.IB.Table
		query.Fields.AddRange({"68000", "68803", "68803", "68810", "68802", "68664", "68804", "68814", "68661", "68808", "68815", "68812", "68811", "68680", "68620", "68999"})
		query.Where.Parts.Add(New clSQLQueryNew.clConditionIn("68999", AllowedFonds))
		If bParked Then
			query.Where.AddSimplePart("68805", clAccountTransaction.enImportErrors.enParked)
		Else
			query.Where.AddSimplePart("68806", False)
		End If
		If IsNotEmpty(strKonto) Then
			query.Where.AddSimplePart("68661", strKonto)
		End If

		query.Sort.Add("68803", Nothing)
		query.Sort.Add("68804", Nothing)
		query.Sort.Add("68000", Nothing)
		Return query.GetRowDataList(DataBlock).ConvertAll(Function(rd) New clAccountTransactionMini(DataBlock, rd))
	End Function

	''' <summary>
	''' Light view of an import transaction row for lists and grids; each property maps to the field
	''' ID in its attribute, and ColumnStyle sets caption, format and width.
	''' </summary>
	<TableID("68")>
	Public Class clAccountTransactionMini
		Inherits clRowObjectsBase

		Public Sub New()
		End Sub

		Public Sub New(ByVal DataBlock As clDataBlock)
			MyBase.New(DataBlock)
		End Sub

		Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
			MyBase.New(DataBlock, oRow)
		End Sub

		<FieldID("68803")> <ColumnStyle("", "", 80, "")> Public Property Executiondate As Date?
		<FieldID("68810")> <ColumnStyle("", "", 200, "")> Public Property TextContent As String
		<FieldID("68802")> <ColumnStyle("", "N2", 100, "")> Public Property Amount As Decimal
		<FieldID("68664")> <ColumnStyle("", "", 50, "")> Public Property Currency As String
		<FieldID("68804")> <ColumnStyle("", "", 80, "")> Public Property Valutadate As Date?
		<FieldID("68814")> <ColumnStyle("", "N2", 100, "")> Public Property EndSaldo As Decimal
		<FieldID("68661")> Public Property GegenKonto As Integer
		<FieldID("68808")> Public Property TextCode As Integer
		<FieldID("68815")> Public Property TextCode2 As String
		<FieldID("68812")> <ColumnStyle("IBAN/Kontonummer", "IBAN", 140, "")> Public Property IBAN As String
		<FieldID("68811")> <ColumnStyle("BIC/BLZ", "", 80, "")> Public Property BIC As String
		<FieldID("68680")> Public Property BeteiligungsNr As String
		<FieldID("68620")> Public Property VertragsNr As String
	End Class
End Class
