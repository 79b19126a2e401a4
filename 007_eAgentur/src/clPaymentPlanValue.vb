''' <summary>
''' Represents one value row of a payment plan and books it into the contract's fund transactions.
''' The row constructor can pre-fill the cached contract and payment plan item from nested sub-rows.
''' GetContract and GetPaymentPlanItem otherwise load them lazily on first use. The booking rule is
''' always reached through the payment plan item. The account-side properties, ForeCastPostingText
''' and BookPaymentPlanValue all derive their sign, accounts and text from that rule. The flag-based
''' properties read single bits of Flags, and a non-empty FondsTransactionKey marks the value as
''' booked.
''' </summary>
<TableID("6R")>
Public Class clPaymentPlanValue
	Inherits clCheckableNotifyRowObjectsBase
	Public Sub New()
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
		MyBase.New(oDataBlock, oRI)
	End Sub


	''' <summary>
	''' Only the first sub-row is examined. It either holds the item directly ("6Q") or holds a
	''' contract ("20") whose own first sub-row may hold the item, so later getters need no extra
	''' query.
	''' </summary>
	Public Sub New(ByVal oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)

		If Not oRow.SubRows Is Nothing AndAlso oRow.SubRows.Count > 0 Then
			Select Case oRow.SubRows(0).TableID
				Case "6Q"
					mPaymentPlanItem = New clPaymentPlanItem(oDataBlock, oRow.SubRows(0))
				Case "20"
					Dim oVSRow As clRowData = oRow.SubRows(0)

					mContract = New clContract(oDataBlock, oVSRow)
					If Not oVSRow.SubRows Is Nothing AndAlso oVSRow.SubRows.Count > 0 AndAlso oVSRow.SubRows(0).TableID = "6Q" Then
						mPaymentPlanItem = New clPaymentPlanItem(oDataBlock, oVSRow.SubRows(0))
					End If
			End Select

		End If
	End Sub

	<FieldID("6R66Q")>
	Public Property PaymentPlanItemID As String

	<FieldID("6R620")>
	Public Property ContractId As String

	<FieldID("6R66R")>
	Public Property ParentID As String

	<FieldID("6R802")>
	Public Property PostingText As String

	''' <summary>
	''' Index and Number map to the same field ID, which is also the field GetNextNumber reads its
	''' maximum from.
	''' </summary>
	<FieldID("6R806")>
	Public Property Index As Int32?

	<FieldID("6R804")>
	Public Property Purpose As Integer?

	<FieldID("6R805")>
	Public Property PaymentMethod As String

	Public ReadOnly Property TransactionAccount As Integer
		Get
			Return GetTransactionRule.Account
		End Get
	End Property

	''' <summary>
	''' A multiplier of 0 counts as 1. With multiplier -1 and Amount 100 the product is -100, giving
	''' "H" here and "S" on the contra side. A zero or missing amount also gives "H", because the
	''' test is strictly greater than zero.
	''' </summary>
	Public ReadOnly Property SollHabenAccount As String
		Get
			Return If(Convert.ToDouble(If(GetTransactionRule.Multiplikator <> 0, GetTransactionRule.Multiplikator, 1)) * GetTransactionAmount() > 0, "S"c, "H"c)
		End Get
	End Property

	Public ReadOnly Property TransactionContraAccount As Integer
		Get
			Return GetTransactionRule.ContraAccount
		End Get
	End Property

	Public ReadOnly Property SollHabenContraAccount As String
		Get
			' Uses the exact complement of the account-side test, so the two sides always differ.
			Return If(Convert.ToDouble(If(GetTransactionRule.Multiplikator <> 0, GetTransactionRule.Multiplikator, 1)) * GetTransactionAmount() <= 0, "S"c, "H"c)
		End Get
	End Property

	Public ReadOnly Property ForeCastPostingText As String
		Get
			' Uses the same text fallback that BookPaymentPlanValue passes to AddTransaction.
			Return If(Not mdTools.IsEmpty(PostingText), PostingText, GetTransactionRule.TransactionText)
		End Get
	End Property

	<FieldID("6R800")>
	Public Property Amount As Double?

	<FieldID("6R801")>
	Public Property Valuta As DateTime?

	<FieldID("6R803")>
	Public Property Flags As Integer?

	<FieldID("6R806")>
	Public Property Number As Integer?

	<FieldID("6R660")>
	Public Property FondsTransactionKey As String

	<FieldID("6R66A")>
	Public Property Transaction As Integer?

	Public ReadOnly Property AccelerationLocked As Boolean
		Get
			' An unset lock bit still yields True when the value is already transferred, so a
			' transferred value always counts as locked.
			Return If(Flags.HasValue AndAlso IsBitSet(Flags.Value, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.AccelerationLocked)), True, AlreadyTransferred)
		End Get
	End Property

	Public ReadOnly Property AutoUpdateLocked As Boolean
		Get
			Return If(Flags.HasValue AndAlso IsBitSet(Flags.Value, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.AutoUpdateLocked)), True, False)
		End Get
	End Property

	Public ReadOnly Property AlreadyTransferred As Boolean
		Get
			Return If(Flags.HasValue AndAlso IsBitSet(Flags.Value, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.AlreadyTransferred)), True, False)
		End Get
	End Property

	Public ReadOnly Property Booked As Boolean
		Get
			Return IsNotEmpty(FondsTransactionKey)
		End Get
	End Property

	Public ReadOnly Property Correction As Boolean
		Get
			Return If(Flags.HasValue AndAlso IsBitSet(Flags.Value, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.Correction)), True, False)
		End Get
	End Property

	Public ReadOnly Property Discarded As Boolean
		Get
			Return If(Flags.HasValue AndAlso IsBitSet(Flags.Value, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.Discarded)), True, False)
		End Get
	End Property

	Public ReadOnly Property ChargeBack As Boolean
		Get
			Return If(Flags.HasValue AndAlso IsBitSet(Flags.Value, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.ChargeBack)), True, False)
		End Get
	End Property
	''' <summary>
	''' Sagt aus, ob der Zahlungsplanwert durch das Programm gelöcht werden darf
	''' </summary>
	Public ReadOnly Property IsProgramModifiable As Boolean
		Get
			' A value that is already booked is never modifiable. A null or zero Flags counts as
			' modifiable. Any other Flags value is accepted only when the Correction bit is the
			' sole bit set.
			If Not IsEmpty(FondsTransactionKey) Then Return False
			If Flags.HasValue AndAlso Flags.Value <> 0 Then Return Flags.Value = SetBit(0, MakeInt(mdPaymentPlanForecast.enPaymentPlanOverviewFlags.Correction))

			Return True

		End Get
	End Property

	''' <summary>
	''' Returns an empty string on success, otherwise a localized message explaining why booking was
	''' refused. When oBulk is given, every save goes into that bulk instead of being written
	''' immediately.
	''' </summary>
	Public Function BookPaymentPlanValue(Optional ByVal nTransaction? As Integer = Nothing, Optional ByVal oBulk As clRowObjectsBulk = Nothing) As String
		Dim oContract As clContract = GetContract()

		If Not oContract Is Nothing AndAlso Amount.HasValue AndAlso Valuta.HasValue AndAlso Not Booked AndAlso
		 Not AccelerationLocked AndAlso Not AlreadyTransferred Then

			If GetTransactionRule() Is Nothing Then
				Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Im Zahlungsplanelement ist keine Verbuchungsvorschrift hinterlegt.", Key, Valuta)
			End If

			' Checks whether the booking tag action is permitted on the contract before anything
			' is written.
			Dim oResBulk As New clTagResultBulk(DataBlock, {oContract.Identifier}, clTagAction.enTagAction.enBookPaymentplanValue)
			Dim oRes As clTagAction.clTagActionCheckAccessResult = oResBulk.CheckAccess(New clTagAction.clTagActionEventArgs() With {
				.Target = oContract.Identifier,
				.Action = clTagAction.enTagActionBitNo.enBookPaymentplanValue
			})

			If oRes.CheckFailed Then
				Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Das Zahl-Tableau ist für die Fälligstellung gesperrt.", Key, Valuta)
			End If

			' The multiplier (0 treated as 1) scales the amount, so multiplier 2 and Amount 50
			' books 100. A zero result is rejected below.
			Dim dAmount As Decimal = CDec(If(Convert.ToDouble(GetTransactionRule().Multiplikator) <> 0, GetTransactionRule().Multiplikator, 1)) * MakeDecimal(Amount.Value, Nothing)
			If Convert.ToDouble(dAmount) = 0 Then
				Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Ein Betrag vom Wert 0 kann nicht verbucht werden.", Key, Valuta)
			End If

			Dim oFondsTransaction As clFondsTransaction = oContract.AddTransaction(
			 GetPaymentPlanItem().GetTransactionRule().Account, dAmount, Valuta.Value,
			 oContract.GetFonds().AccountingMandator.Currency, If(IsNotEmpty(PostingText), PostingText, GetTransactionRule().TransactionText),
			 GetPaymentPlanItem().GetTransactionRule().ContraAccount, -1, -1,
			 If(nTransaction.HasValue, nTransaction.Value, 0), DateTime.MinValue, Nothing)


			If Not oFondsTransaction Is Nothing Then
				' When the new transaction has an open item, that item receives defaults only for
				' fields it does not already have. It is then saved the same way as this value.
				If IsNotEmpty(oFondsTransaction.OposID) Then
					Dim oOpos As New clOpos(DataBlock, New clRowIdentifier(oFondsTransaction.OposID, oFondsTransaction.Owner, xtbl.OP.Table))

					If Not oOpos.UsageType.HasValue Then
						oOpos.UsageType = Purpose
					End If

					If Not oOpos.CurrencySelector.HasValue Then
						oOpos.CurrencySelector = clOpos.enCurrencySelector.enOposCurrency
					End If

					If Not oBulk Is Nothing Then
						oOpos.SaveBulk(oBulk)
					Else
						oOpos.Save()
					End If
				End If

				' Storing the key makes Booked true, so a second call is refused.
				FondsTransactionKey = oFondsTransaction.Key

				If nTransaction.HasValue Then
					Transaction = nTransaction.Value
				End If

				If Not Amount.HasValue Then
					Amount = oFondsTransaction.TransactionValue
				End If

				' Flags is normalised to 0 so a booked value has a concrete flag state.
				If Not Flags.HasValue Then
					Flags = 0
				End If

				If Not oBulk Is Nothing Then
					SaveBulk(oBulk)
				Else
					Save()
				End If

				Return String.Empty

			End If
		End If

		' Reports the first failing precondition in this order. AlreadyTransferred is tested
		' before AccelerationLocked because the lock property is also true for transferred values,
		' and this order keeps the more specific message.
		If Not Amount.HasValue Then
			Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Im Zahlungsplanelement ist kein Wert hinterlegt.", Key, Valuta)
		ElseIf Not Valuta.HasValue Then
			Return mdGlobals._TF("Der Zahl-Tableau-Wert {0}. Im Zahlungsplanelement ist kein Valutadatum hinterlegt.", Key, Valuta)
		ElseIf Booked Then
			Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Das Zahlplanelement ist schon gebucht.", Key, Valuta)
		ElseIf AlreadyTransferred Then
			Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Das Zahlungsplanelement ist übertragen worden.", Key, Valuta)
		ElseIf AccelerationLocked Then
			Return mdGlobals._TF("Der Zahl-Tableau-Wert {0} vom {1:d} konnte nicht verbucht werden. Das Zahlungsplanelement ist für die Fälligstellung gesperrt.", Key, Valuta)
		Else
			Return String.Empty
		End If

	End Function

	Public Sub EditValue()
		' Passes Booked to the dialog together with the record identifier.
		Dim oDlg As New frmCustomFormDialog(DataBlock, "PaymentPlanValue_General", "Zahlungplanvorschau Detail", "", True, True, Nothing, Booked, False)

		If oDlg.ShowAndFill(Identifier, True, Nothing, Nothing) = DialogResult.OK Then
			oDlg.Save(CType(Nothing, clDataBlock.clSaveSession))

			' After saving, the row is re-read and both caches are cleared so the contract and
			' item are reloaded from possibly changed IDs. FillObject then refreshes the
			' properties from the new row.
			Dim oNRow As clRowData = DataBlock.QueryRow(Identifier, False)

			Row = oNRow
			mContract = Nothing
			mPaymentPlanItem = Nothing

			FillObject()
		End If
	End Sub

	Public Shared Sub ShowPaymentPlanOverview(oDataBlock As clDataBlock, riTarget As clRowIdentifier)
		Try

			Call New frmCustomFormDialog(oDataBlock, "PaymentPlan_Forecast", _T("Zahl-Tableau", Nothing), "", False, False, "berichtanzeigen", False, False).ShowAndFill(riTarget, False, Nothing, Nothing)

		Catch ex As Exception
			' Errors are shown to the user and not rethrown.
			ShowError(ex, Nothing, True)
		End Try
	End Sub
	''' <summary>
	''' Takes the maximum of the number field over the contract's values and adds one, never
	''' returning less than 1. For example, a maximum of 4 yields 5, and a query result of 0 yields
	''' 1.
	''' </summary>
	Public Shared Function GetNextNumber(oDataBlock As clDataBlock, riContract As clRowIdentifier) As Integer
		Dim oQuery As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
		oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6R806", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, ""))
		oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riContract, "6R620", "6R999"))

		Return Max(1, oDataBlock.GetDataEngine.GetIntFromQuery(oQuery, False, Nothing) + 1)
	End Function

	Public Shared Function GetOpenItems(oDataBlock As clDataBlock, dUntil As DateTime, riProduct As clRowIdentifier) As List(Of clPaymentPlanValue)
		Dim oRetList As New List(Of clPaymentPlanValue)

		Return oRetList
	End Function

	''' <summary>
	''' Gibt den zugehörigen Vertrag zurück
	''' </summary>
	Public Function GetContract() As clContract
		' The cache may already be filled by the row constructor. Otherwise the contract is loaded
		' once from ContractId and Owner.
		If mContract Is Nothing Then
			mContract = New clContract(Me.DataBlock, Me.ContractId, Me.Owner)
		End If

		Return mContract
	End Function

	''' <summary>
	''' Not cached itself, so each call goes through GetPaymentPlanItem. The sign properties call it
	''' several times.
	''' </summary>
	Friend Function GetTransactionRule() As clFondsTransactionRule
		Return GetPaymentPlanItem().GetTransactionRule
	End Function

	Friend Function GetPaymentPlanItem() As clPaymentPlanItem
		' Queries the item row by PaymentPlanItemID and Owner only on first use or after EditValue
		' clears the cache.
		If mPaymentPlanItem Is Nothing Then
			mPaymentPlanItem = New clPaymentPlanItem(DataBlock, DataBlock.QueryRow(New clRowIdentifier(PaymentPlanItemID, Owner, xtbl.ZI.Table), False))
		End If
		Return mPaymentPlanItem
	End Function


	''' <summary>
	''' A missing amount counts as 0.
	''' </summary>
	Friend Function GetTransactionAmount() As Double
		Return If(Amount.HasValue, Amount.Value, 0)

	End Function

	Private mContract As clContract = Nothing
	Private mPaymentPlanItem As clPaymentPlanItem = Nothing

	''' <summary>
	''' Pure data holder for account, contra account and amount totals, with no logic of its own.
	''' </summary>
	Public Class clPaymentPlanValueSumItem
		Public Sub New()
		End Sub

		Public Property Account As Integer

		Public Property ContraAccount As Integer

		Public Property PaymentPlanValueAmount As Double

		Public Property ReferenceAmout As Double

		Public Property ReferenceDesignation As String
	End Class
End Class
