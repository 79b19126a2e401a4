' Builds the payment files for fund fee calculation runs, prints the reports for the checked runs,
' and refreshes the result view when the grid changes. CreateDTAUS follows one of two paths. On
' the legacy path (fee mode with the new-costs setting off) it sums the fee movements per cost
' type into a credit transfer file and shows that file. On the other path the user selects open
' items, and CreateDTAUS_Int turns them into Soll transactions. Both paths share the form field
' mDueDate, which CreateDTAUS sets before CreateDTAUS_Int reads it. PrintTransaction switches the
' form's CurrentTransaction for each run and restores it afterwards.
Option Explicit On

Imports eAgentur.Net.BankTools
Imports eAgentur.Net.BankTools.mdBankToolGlobal

Partial Public Class frmFondsCalculation
	Inherits frmDataPaneForm

	''' <summary>
	''' Erstellt die DTAUS zu Fondsgebühren. Berechnungsgrundlage: Bewegungsdaten gestaffelt nach Kostenart mit Positiven Betrag, TransaktionsID und Fonds in B2.
	''' </summary>
	Public Function CreateDTAUS(oRun As clFondsCalcItem,
		bTestMode As Boolean) As Integer

		' iResult counts the Soll transactions created on the open-item path; the legacy path
		' always returns 0.
		Dim iResult As Integer = 0
		Dim oFonds As New clFonds(DataBlock, oRun.Owner)
		' The file name, message ID and queries below all need the TransaktionsID, so the method
		' stops here. In a function returning Integer, Return Nothing yields 0.
		If oRun.TransaktionsID Is Nothing Then
			ShowHint(_TF("Fehler: Die gewählte Berechnung {0} für Produkt {1} hat keine TransaktionsID eingetragen.",
										oRun.Name, oRun.Owner))
			Return Nothing
		End If

		Dim oPayFle As New clPaymentFile
		With oPayFle
			' For example, mode description "Gebühren", period "Q1", product "ABC" and transaction
			' 17 give "Gebühren_Q1_ABC_17".
			.FileNameIdentifier = mdTools.GetDescription(oRun.Modus) & "_" & oRun.Run.Period & "_" & oFonds.ProductName & "_" & oRun.TransaktionsID.Value.ToString()
			.BatchBooking = Settings.DBProps.SEPABatchBooking.Value
			.WithAddress = Settings.DBProps.SEPAWithAddress.Value
			' Structured addresses are used only when the named debug flag is set; the flag
			' defaults to False.
			.WithStructuredAddress = IsDebugFlagTrue("ENABLE_124796_USE_STRUCTURED_ADDRESS_IN_SEPA_ONLY", False)
			.SepaFormat = Settings.DBProps.SEPAPaymentFormatVersion
		End With

		' Seeding mDueDate from the run means neither path asks for a date when the run already
		' carries one.
		mDueDate = oRun.DueDate
		' Only fee mode with UseNewFondsCosts off takes this branch; every other mode, and fee
		' mode with the setting on, goes to the open-item Else branch.
		If oRun.Modus = enGewinnMode.enFondsGebuehren AndAlso Settings.DBProps.UseNewFondsCosts.Value = False Then
			'OLD_CODE, will no longer be maintained
			'Fertige Sammeldatei erstellen
			If bTestMode Then
				mdTools.ShowInfo(_T("Die unten erstellte Simulationsdatei zu Gebührenbuchungen kann nur gebucht werden, wenn Sie in den Einstellungen unter Fonds die Stellvertreterposition füllen."),
								_T("Bitte erstellen Sie die Umsatzdateien NACH Anzeige der Gebührenliste nur in der Option 'Teilliste drucken' oder rufen den Fonds-Gesamtreport auf, so dass die neuen Gebührenbuchungen dort sichtbar sind!"))
				Return Nothing
			End If

			If mDueDate Is Nothing Then
				'Fälligkeitsdatum eingeben
				mDueDate = Coalesce(mLastDueDate, GetNextPossibleBankWorkDay(Date.Today))
				Dim arg As New mdBaseScripts.clManipulatePaymentDueDateArgs With {.DueDate = mDueDate}
				DataChangeEventMgr.eAgenturEvent(SessionInfo.DataBlock, clDataChangeEventMgr.enAction.enManipulatePaymentDueDate, arg)
				mDueDate = arg.DueDate
				' Cancelling the dialog clears the date, so the check after it returns 0.
				If DateInputBox(Me, _T("Bitte geben Sie das Fälligkeitsdatum der Sammelbuchung ein:"),
																						_T("Fälligkeitsdatum eingeben"), mDueDate) = Windows.Forms.DialogResult.OK Then
					'nichts weiter zu tun
				Else
					mDueDate = Nothing
				End If
			End If
			If mDueDate Is Nothing Then Return iResult

			' Without a Gegenkonto, the debit account is the fund's own account. Otherwise it
			' comes from the BT transaction-type row keyed by the Gegenkonto value.
			oPayFle.BankAccount = If(oRun.Gegenkonto Is Nothing, New clBankAccountLight(oFonds).CreateBankAccount(),
																New clBankAccountLight(DataBlock,
																													New clFondsTransactionType(DataBlock,
																																								 New clRowIdentifier(oRun.Gegenkonto.ToString(), oRun.Owner, xtbl.BT.Table))).CreateBankAccount())
			oPayFle.PaymentType = enZahlungsverkehrsart.DTA_ÜBERWEISUNG
			oPayFle.Zahlungsart = True 'Überweisung (Gutschrift)
			oPayFle.ExecutionDate = mDueDate
			' The message ID repeats the transaction ID, which ties the file to this run.
			oPayFle.MessageId = oRun.TransaktionsID.Value.ToString()
			Dim oSqlQuery As New clSQLQueryNew(enSqlFlags.None)
			With oSqlQuery
				.From.Table = xtbl.FK.Table
				.Fields.AddRange(xtbl.FK.Table.Fields)
				' This loads every FK cost row for the fund's product, sorted by field 63001 in
				' descending order.
				.Where.AddSimplePart(New clRowData.clFieldData("63621", oFonds.ProductName))
				.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("63001", Nothing, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
			End With
			Dim Collection As List(Of clFondsCosts) = DataBlock.GetDataEngine().GetListNew(oSqlQuery).Rows.ConvertAll(Function(rd As clRowData) New clFondsCosts(DataBlock, rd))
			' If there are no cost rows, one empty clFondsCosts is added so the loop runs once.
			' Its CostType is not above 0, so the sum filter below then has no cost-type part.
			If Collection.Count = 0 Then Collection.Add(New clFondsCosts(DataBlock))
			For Each Row As clFondsCosts In Collection
				Dim oBankAcct As clBankAccount = Nothing
				' A Kontoverbindung set on the run overrides the per-row bank account for every
				' transaction in the file.
				If IsNotEmpty(oRun.Kontoverbindung) Then
					oBankAcct = New clBankAccountLight(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oRun.Kontoverbindung, xtbl.KV.Table.DefaultOwner, xtbl.KV.Table), False), oRun.Kontoverbindung, "B2").CreateBankAccount()
				Else
					oBankAcct = New clBankAccountLight(Row).CreateBankAccount()
				End If
				Dim PaymentCol As New Collection
				' PaymentCol holds the field/value filter pairs (transaction ID, cost type when
				' positive, product) that GetDom applies to both the sum and the receipt lookup.
				PaymentCol.Add(New Object() {"60006", CInt(oRun.TransaktionsID.Value)})
				If Row.CostType > 0 Then
					PaymentCol.Add(New Object() {"60661", Row.CostType})
				End If
				PaymentCol.Add(New Object() {"60999", oFonds.ProductName})
				'compute sum
				Dim sum As Decimal = RoundKfmDec(CDec(MakeDouble(DataBlock.GetDom("60004", enDOMFunction.DOMSum, PaymentCol, 0), Nothing)), 2)
				'compute concatenated Belegnummer
				Dim usageText As String = MakeText(DataBlock.GetDom("60808", enDOMFunction.DOMMax, PaymentCol, ""))
				If (IsNotEmpty(usageText)) Then usageText = "Beleg " & usageText
				' Only positive sums become transactions, so zero or negative groups are skipped.
				' If every group is skipped, the file has no transactions and the count check
				' below stops.
				If sum > 0 Then
					' The currency is EUR when the debug flag is set or the mandator currency is
					' empty; otherwise it is the mandator currency.
					Dim TransactionCurrency As String = If(IsDebugFlagTrue("DISABLE_58174_USE_FONDSCURRENCY_FOR_FONDSCOSTS", False) OrElse IsEmpty(oFonds.AccountingMandator.Currency), "EUR", oFonds.AccountingMandator.Currency)
					' The transaction date is Today, while the file's execution date is mDueDate.
					' The three usage lines are the cost text, the fund name and the receipt text.
					Dim Payment As New clPaymentTransaction(oBankAcct, Today, sum, TransactionCurrency,
																		 New String() {MakeText(Row.CostText),
																										"für Fonds: " & oFonds.ProductName,
																										usageText}, Nothing)

					Payment.KostenverrechnungsschlüsselDTAZV = CType(Settings.DBProps.DTAZVCostCalculationType.Value, enKostenverrechnungsschlüsselDTAZV)
					oPayFle.Transactions.Add(Payment)
				End If
			Next
			If oPayFle.Transactions.Count = 0 Then
				MsgBox(_T("Keine Transaktionen, weil keine Kosten vorhanden sind. Die Umsatzdatei kann nicht erstellt werden."))
				Return iResult
			End If
			' The finished file is handed to the payment file dialog; iResult stays 0 on this
			' path.
			frmPaymentFile.LoadDialog(DataBlock, oPayFle, oFonds.Owner)
		Else
			'From here: New code for fonds costs as credit bookings
			Try
				' A test run queries the open items of this transaction and only simulates the
				' payment file, without creating Soll transactions.
				If bTestMode Then
					'Testübermittlung, also Bitte erstellen Sie die Umsatzdateien NACH Anzeige der Gebührenliste oder rufen den Fonds-Gesamtreport auf, 
					'so dass die neuen Gebührenbuchungen dort sichtbar sind!
					Dim oList As List(Of clOposTransaction) = clOposTransaction.QueryOposView(DataBlock, Nothing, oFonds.Identifier, Nothing, True,
																																									oRun.TransaktionsID.Value, Nothing, Nothing, Nothing, Nothing, True, True, oRun.TransaktionsID.Value,
																																									Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing, True)
					If oList.Count = 0 Then
						ShowHint(Me, _TF("Zur Transaktion {0} wurden keine offenen Posten gefunden. Bitte überprüfen Sie, ob die Buchungen schon erstellt worden sind und ob das Konto oder das Gegenkonto der Buchungen ein OPOS-Konto ist.", oRun.TransaktionsID.Value))
						Return Nothing
					End If

					Dim oMassError As clMassError(Of clOposTransaction) = clSollTransactionSet.SimulatePaymentFile(DataBlock, Me, oList)
					If oMassError.HasErrors Then
						If oMassError.Errors.Count > 0 Then
							' The error list is dated with the due date of the first failing item
							' when individual errors exist, and with the navigator date otherwise.
							clSollTransactionWorker.ShowErrors(DataBlock, Me, oMassError.Errors.Keys.First.DueDate.Value, oMassError, False)
						Else
							clSollTransactionWorker.ShowErrors(DataBlock, Me, Navigator.CurrentDate, oMassError, False)
						End If
					Else
						mdTools.ShowInfo(_T("Testzahlungsdatei fehlerfrei angelegt."), _T("Es wurden alle Parameter richtig eingegeben."))
					End If
					Return Nothing
				Else
					Using oPosSelect As New frmOposAuswahl(DataBlock)
						' Only an OK from the open-item selection leads on; the number of Soll
						' transactions returned is added to the result.
						If oPosSelect.RunDialog(Me, True, True, oFonds.Identifier, oRun.TransaktionsID.Value, True) = Windows.Forms.DialogResult.OK Then
							Dim aSollTrans As clSollTransaction() = CreateDTAUS_Int(oRun, oFonds, oPosSelect.DataTrans)
							If aSollTrans IsNot Nothing Then iResult += aSollTrans.Length
						End If
					End Using
				End If
			Catch ex As Exception
				' Any exception is shown, and the count gathered so far is returned.
				ShowError(ex)
			End Try
		End If
		Return iResult
	End Function

	''' <summary>
	''' Asks the user for each missing parameter in turn: due date, currency selector, counter
	''' account(s) and usage type. Each answer is stored on the run with Save before it is checked,
	''' and a cancel at any step returns Nothing. The method then builds the Soll transactions for
	''' the selected open items.
	''' </summary>
	Private Function CreateDTAUS_Int(oRun As clFondsCalcItem,
		oFonds As clFonds,
		oOposTrans As IEnumerable(Of clOposTransaction)) As clSollTransaction()
		' mDueDate may already hold the run's due date or a date entered earlier through the form.
		If mDueDate Is Nothing Then
			'Fälligkeitsdatum eingeben
			mDueDate = clOpos.AskDueDate()
			If mDueDate Is Nothing Then Return Nothing
		End If
		If oRun.ZahlungsWaehrung Is Nothing Then
			oRun.ZahlungsWaehrung = clOpos.AskCurrencySelector(DataBlock, oRun.Owner, Me)
			oRun.Save()
			If oRun.ZahlungsWaehrung Is Nothing Then Return Nothing
		End If
		' Maps owner and currency to the counter account ID that CreateSollTrans_Core uses for
		' that currency.
		Dim oBSTransations As New clDoubleKeyDictionary(Of String, String, Integer)
		If oRun.Gegenkonto Is Nothing Then
			oRun.Gegenkonto = clOpos.AskAccount(DataBlock, oRun.Owner, oFonds.AccountingMandator.Currency, Me)
			oRun.Save()
			If oRun.Gegenkonto Is Nothing Then Return Nothing
		End If
		' The counter account in the fund currency is always registered.
		oBSTransations.Add(oRun.Owner, oFonds.AccountingMandator.Currency, oRun.Gegenkonto.Value)
		' A home-currency counter account is added only when the selector is not the fund currency
		' and a different home currency is set. For example, a fund in USD with home currency EUR
		' yields the keys (owner, USD) and (owner, EUR).
		If oRun.ZahlungsWaehrung.Value <> clOpos.enCurrencySelector.enFondsCurrency AndAlso
			IsNotEmpty(oFonds.AccountingMandator.HomeCurrency) AndAlso
			oFonds.AccountingMandator.HomeCurrency <> MakeText(oFonds.AccountingMandator.Currency) Then
			'Gegenkonto für die Hauswährung hinzufügen
			If oRun.GegenkontoHausWaehrung Is Nothing Then
				oRun.GegenkontoHausWaehrung = clOpos.AskAccount(DataBlock, oRun.Owner, oFonds.AccountingMandator.HomeCurrency, Me)
				oRun.Save()
				If oRun.GegenkontoHausWaehrung Is Nothing Then Return Nothing
			End If
			oBSTransations.Add(oRun.Owner, oFonds.AccountingMandator.HomeCurrency, oRun.GegenkontoHausWaehrung.Value)
		End If
		' The usage type is asked for only outside fee mode; fee mode passes nDefaultUsageBit -1
		' instead.
		If oRun.ZahlungsZweck Is Nothing AndAlso
			 oRun.Modus <> enGewinnMode.enFondsGebuehren Then
			oRun.ZahlungsZweck = clOpos.AskUsageType(DataBlock, oRun.Owner, Me)
			oRun.Save()
			If oRun.ZahlungsZweck Is Nothing AndAlso
				 oRun.Modus <> enGewinnMode.enFondsGebuehren Then
				Return Nothing
			End If
		End If

		'Erstelle Sollbuchungen
		Dim oError As New clMassError(Of clOposTransaction)
		Dim SollTrans As clSollTransaction() = Nothing
		If oRun.Modus = enGewinnMode.enFondsGebuehren Then
			' Fee mode needs the run's Kontoverbindung. Without it, only a hint is shown,
			' SollTrans stays Nothing and the caller counts nothing.
			If IsNotEmpty(oRun.Kontoverbindung) Then
				Dim oBankAcct = New clBankAccountLight(
								 DataBlock,
								 DataBlock.QueryRow(
										 New clRowIdentifier(
														oRun.Kontoverbindung,
														strOwner:=xtbl.KV.Table.DefaultOwner,
														oTable:=xtbl.KV.Table), False),
								 oRun.Kontoverbindung, "B2")
				' Fee credits take their text from the DTATemplateCreditFondsCosts setting and
				' their bank account from the KV row.
				SollTrans = clSollTransactionSet.CreateSollTrans_Core(DataBlock, Me, oError,
										mDueDate.Value, oOposTrans, oBSTransations, nDefaultUsageBit:=-1, nDefaultCurrencySelector:=oRun.ZahlungsWaehrung,
										oBankAccount:=oBankAcct, strTextPattern:=Settings.DBProps.DTATemplateCreditFondsCosts.Value,
										bTestMode:=False)
			Else
				Me.ShowInfo(_T("Die Kontoverbindung für die Gebührenliste wurde nicht in der Freimodul-Schaltfläche hinterlegt. Es wird keine Umsatzdatei erstellt."), _T("Bitte korrigieren Sie die Berechnung in der Freimodul-Schaltfläche mit einer Kontoverbindung, um weiterzufahren."))
			End If
		Else
			SollTrans = clSollTransactionSet.CreateSollTrans_Core(DataBlock, Me, oError,
																				mDueDate.Value, oOposTrans, oBSTransations, oRun.ZahlungsZweck, oRun.ZahlungsWaehrung)
		End If

		' Errors are listed under the due date, and whatever was created is still returned.
		If oError.HasErrors Then clSollTransactionWorker.ShowErrors(DataBlock, Me, mDueDate.Value, oError, False)

		Return SollTrans
	End Function

	''' <summary>
	''' Both print buttons share this handler; the sender decides between list and single reports.
	''' </summary>
	Private Sub btnPrintOut_Click(eventSender As Object,
		eventArgs As EventArgs) Handles btPrintOutSingle.Click, btPrintOutList.Click
		Try
			Dim bHaveReports As Boolean = False
			Dim aIdent As New List(Of clRowIdentifier)
			' The first pass collects the checked run identifiers and notes whether any checked
			' run defines a report of the chosen kind.
			For Each oRun As clFondsCalcItem In moRun.CheckedItems
				aIdent.Add(oRun.Identifier.Clone())
				Dim strRep As String = If(eventSender Is btPrintOutList, oRun.ReportList, oRun.ReportSingle)
				bHaveReports = bHaveReports OrElse IsNotEmpty(strRep)
			Next
			' The early exits here and after the dialog leave the sub before ShowResults runs.
			If aIdent.Count = 0 Then Exit Sub
			Using oFrmPrintOut As New eAgentur.frmFondsCalcPrintOut(DataBlock)
				oFrmPrintOut.Fill(moFillBasis, aIdent.Count, eventSender Is btPrintOutList, bHaveReports)
				If oFrmPrintOut.ShowDialogWithPos() <> DialogResult.OK Then Return
				If oFrmPrintOut.TemplatePrintJob Is Nothing OrElse oFrmPrintOut.TemplatePrintJob.Reports.Length = 0 Then Exit Sub
				Using oProgress As New clProgressCallback(moRun.CheckedItems.Count, Me)
					For Each oRun As clFondsCalcItem In moRun.CheckedItems
						' Each run gets its own clone of the template job, so per-run settings do
						' not carry over to the next run.
						Dim oPrintJob As clPrintReportMassActionRunner.PrintReportRunnerData = oFrmPrintOut.TemplatePrintJob.Clone()
						If bHaveReports Then
							oPrintJob.Reports(0).ReportID = If(eventSender Is btPrintOutList, oRun.ReportList, oRun.ReportSingle)
							Dim oRep As New clReportData(DataBlock, New clRowIdentifier(oPrintJob.Reports(0).ReportID, xtbl.RE.Table))
							' The receipt-number flag of the first report follows whether that
							' report has a BelegTyp above 0.
							If oRep.BelegTyp > 0 Then
								oPrintJob.Reports(0).WithBelegNo = True
							Else
								oPrintJob.Reports(0).WithBelegNo = False
							End If
						End If
						' After that, every report in the job gets WithBelegNo as the inverse of
						' the dialog's TestPrint setting.
						For count As Integer = 0 To oPrintJob.Reports.Length - 1
							oPrintJob.Reports(count).WithBelegNo = Not oFrmPrintOut.TestPrint
						Next
						oPrintJob.Reports(0).DocumentDate = oRun.Buchungsdatum
						PrintTransaction(eventSender Is btPrintOutList, oProgress, oPrintJob, oRun)
					Next
				End Using
			End Using
		Catch ex As Exception
		End Try
		' Exceptions raised in the print loop are caught without a message, and the results are
		' refreshed either way.
		ShowResults()
	End Sub

	''' <summary>
	''' Prints one run's report for its recipients. The run's transaction becomes the form's
	''' CurrentTransaction while the mass action runs, and the previous value is restored on every
	''' path after the switch.
	''' </summary>
	Private Sub PrintTransaction(bList As Boolean, oProgress As clProgressCallback, oPrintJob As clPrintReportMassActionRunner.PrintReportRunnerData, oRun As clFondsCalcItem)
		Dim oFons As New clFonds(DataBlock, oRun.Owner)
		If oRun.TransaktionsID Is Nothing Then
			MsgBox(_TF("Fehler: Die gewählte Berechnung {0} für Produkt {1} hat keine TransaktionsID eingetragen.",
										oRun.Name, oRun.Owner))
			Return
		End If
		Dim lCurTransID As Integer = CurrentTransaction
		CurrentTransaction = oRun.TransaktionsID

		' Registers the fund, the run row and, when present, the address and bank connection as
		' the current unique IDs for the report context.
		DataBlock.SetUniqueID(oFons.Identifier)
		DataBlock.SetUniqueID(oRun.Row)
		If IsNotEmpty(oRun.AddressID) Then
			DataBlock.SetUniqueID(New clRowIdentifier(oRun.AddressID, xtbl.AD.Table.DefaultOwner, xtbl.AD.Table))
		End If
		If IsNotEmpty(oRun.Kontoverbindung) Then
			DataBlock.SetUniqueID(New clRowIdentifier(oRun.Kontoverbindung, xtbl.KV.Table.DefaultOwner, xtbl.KV.Table))
		End If

		'Standardmäßig geben wir die Fonds als einzige Recipients mit. Bei Gebührenlisten sind das die Positionen, für die Fondsgebühren angesetzt wurden
		Dim oRecipients As New List(Of clRowIdentifier)
		If bList Then
			' In list mode the fund is the only recipient, and the suffix carries "_Liste_".
			oPrintJob.Reports(0).Suffix = GetDescription(oRun.Modus) & "_Liste_" & oRun.Run.Period & "_" & oFons.ProductName & "_" & oRun.TransaktionsID.Value.ToString()
			oRecipients.Add(oFons.Identifier)
		Else
			oPrintJob.Reports(0).Suffix = GetDescription(oRun.Modus) & "_" & oRun.Run.Period & "_" & oFons.ProductName & "_" & oRun.TransaktionsID.Value.ToString()
			Select Case oRun.Modus
				' Fee mode creates one recipient per distinct (cost type, product) group booked in
				' BD for this owner and transaction. For example, cost types 3 and 7 give two
				' recipients with suffixes ending in "3" and "7".
				Case enGewinnMode.enFondsGebuehren
					'Abfrage der Gebühren-Gruppierung, die bei der Überweisungs-Erzeugung angelegt wurden.
					'Es kann immer nur eine Gruppierung geben, da man für eine Gebührenart immer nur eine Liste hat.
					Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
					With oQuery
						.Fields.Add("60661")
						.Fields.Add("60999")
						.GroupBy.Add("60661")
						.GroupBy.Add("60999")
						.From.Table = xtbl.BD.Table
						.Where.AddSimplePart("60999", oRun.Owner)
						.Where.AddSimplePart("60006", oRun.TransaktionsID.Value)
						.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("60661", Nothing, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
					End With
					Dim oTable As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(oQuery)
					For Each dr As DataRow In oTable.Rows
						Dim iGKS As Integer = MakeInt(dr(0))
						Dim iGProd As String = MakeText(dr(1))

						Dim Recipient As New clRecipient(oFons.Identifier)
						' Each recipient carries the BT row of its cost type, plus the address row
						' when one is set.
						Recipient.SetIDs.Add(New clRowIdentifier(iGKS.ToString(), Recipient.Owner, xtbl.BT.Table))
						If IsNotEmpty(oRun.AddressID) Then
							Recipient.SetIDs.Add(New clRowIdentifier(oRun.AddressID, xtbl.AD.Table.DefaultOwner, xtbl.AD.Table))
						End If
						Recipient.SuffixAppend = iGKS.ToString()
						oRecipients.Add(Recipient)
					Next
				Case Else
					'Alle Listenpositionen mitgeben, die als Gebührenliste dienen! Immer als Counter
					Dim oSQLQuery As New clSQLQueryNew(enSqlFlags.None)
					With oSQLQuery
						' Other modes take their recipients from the WE rows joined with VT whose
						' G066A equals the transaction, collected as objects of type "20".
						.From.Table = xtbl.WE.Table
						.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
						.Where.AddSimplePart("G066A", oRun.TransaktionsID)
						.Fields.Add("20000")
						.Fields.Add("20999")
						Dim oTab As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(oSQLQuery.GetSQL())
						Dim obj As New clPossibleObjectsList(DataBlock, oTab)
						oRecipients.AddRange(obj.GetObjects("20").Values)
					End With
			End Select
		End If

		' Without recipients nothing is printed, and the previous transaction is restored before
		' leaving.
		If oRecipients.Count = 0 Then
			CurrentTransaction = lCurTransID
			Exit Sub
		End If
		Dim aErrors As New List(Of Exception)
		' The mass action runs with ThrowErrors False, so item errors are collected through this
		' handler and only the first one is shown.
		Dim OnPrintItemFinished As clProgressCallback.ItemFinishedEventHandler = Sub(oID As Object, strMessage As String, ex As Exception, oData As Object)
			If ex IsNot Nothing Then
				aErrors.Add(ex)
			End If
		End Sub
		AddHandler oProgress.ItemFinished, OnPrintItemFinished
		Try
			' The context rows are the run, the fund and the BL row named in the run's field
			' 6I66H.
			Dim oMassAction As New clPrintReportMassAction(DataBlock, oProgress, oRecipients, oPrintJob,
																							New clRowIdentifier() {oRun.Identifier, oFons.Identifier,
																																		 New clRowIdentifier(oRun.Row.FieldData("6I66H").ValueStringNullable, xtbl.BL.Table)})
			oMassAction.ThrowErrors = False
			oMassAction.Start()
			If aErrors.Count > 0 Then
				mdTools.ShowError(aErrors(0), "Fehler bei der Berichtserstellung", True)
			End If
		Catch ex As Exception
			mdTools.ShowError(ex)
		Finally
			' The handler is removed for each run because the same progress object serves every
			' run of the print loop; without this, handlers would pile up and report into earlier
			' error lists.
			RemoveHandler oProgress.ItemFinished, OnPrintItemFinished
			oProgress.Done()
			CurrentTransaction = lCurTransID
		End Try
	End Sub

	''' <summary>
	''' Setzt den Beleginhalt von feld DOKUMENTENNUMMER auf den Textbausteinwert
	''' </summary>
	Private Sub SetDocumentNumber(oRun As clFondsCalcItem, ori As Object, strDocumentNumber As String)
		' Delegates to the shared clFondsCalcItem implementation with this form's DataBlock.
		clFondsCalcItem.SetDocumentNumber(DataBlock, oRun, ori, strDocumentNumber)
	End Sub

	Private Sub gridCalcItems_ItemCheckedChanged(sender As ucDataGridView, oItem As mdColumnStyle.ICheckableRow) Handles gridCalcItems.ItemCheckedChanged
		' A check change updates the count before the results, while a selection change only
		' refreshes the results.
		UpdateCount()
		ShowResults()
	End Sub

	Private Sub gridCalcItems_SelectionChanged(sender As Object, e As EventArgs) Handles gridCalcItems.SelectionChanged
		ShowResults()
	End Sub

End Class
