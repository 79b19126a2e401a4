' Holds one plan value for a reason index and a date index of a plan part, backed by plan
' transactions whose summed values are its booked value. AddTrans loads transactions and derives
' the value, comment, file list and lock and verify flags from them. SetValue edits the value and
' tracks Dirty against the last clean value. ClearTransactions moves unjournaled transactions into
' DeletedTransactions, and SaveBulk then queues those deletions and writes the gap between the
' edited value and the transaction sum as an adjustment. GetOrigTransactions reads booking rows
' for the point's period, and GetDependentPoints gathers points of formula-driven parts that
' depend on this one.
Imports eAgentur.Fonds
Public Class clPlanPoint
	Public Event ValueChanged(sender As clPlanPoint)
	Public Event ErrorOccured(sender As clPlanPoint)

	Public Transactions As New List(Of clFondsTransactionPlan)
	''' <summary>
	''' Collects transactions removed by ClearTransactions until SaveBulk queues them for deletion
	''' and empties the list.
	''' </summary>
	Public DeletedTransactions As New List(Of clFondsTransactionPlan)
	Public PlanPart As clPlanPartUI
	Public DataIndex As Integer
	Public ReasonIndex As Integer
	Public [Date] As Date
	Private mDirty As Boolean = False
	''' <summary>
	''' Sum of the loaded transaction values; SaveBulk subtracts it from the edited value to get the
	''' amount still to be booked.
	''' </summary>
	Private mTransValue As Decimal = 0
	Private mValue As Decimal?
	''' <summary>
	''' Value at the moment Dirty was last set to False; SetValue compares against it to decide
	''' whether the point is dirty.
	''' </summary>
	Private mOldValue As Decimal?
	Property Dirty As Boolean
		Get
			Return mDirty
		End Get
		Set(value As Boolean)
			mDirty = value
			If Not value Then
				mOldValue = mValue
			End If
		End Set
	End Property


	Property Value As Decimal?
		Get
			Return mValue
		End Get
		Set(oVal As Decimal?)
			SetValue(oVal, True, Nothing)
		End Set
	End Property

	Public Sub SetValue(oVal As Decimal?, bRaiseChanged As Boolean, oError As clMassError(Of clPlanPoint))
		If oVal.HasValue Then
			' Rounds to the plan part's precision, or 2 decimals when none is set, before
			' comparing, so differences below that precision are not treated as a change.
			oVal = mdTools.RoundKfmDec(oVal.Value, PlanPart.Precision.GetValueOrDefault(2))
		End If
		' A change is either exactly one side being Nothing (e.g. Nothing to 0) or two values that
		' differ.
		Dim oDelta As Boolean = (oVal.HasValue Xor mValue.HasValue) OrElse oVal.HasValue AndAlso mValue.HasValue AndAlso oVal.Value <> mValue.Value
		' A locked point keeps its old value on a real change and only shows a notice and writes a
		' trace; assigning the same value still passes through to the else branch.
		If oDelta AndAlso Locked.GetValueOrDefault() Then
			mdTools.ShowInfoOnce(Nothing, mdGlobals._T("", Nothing))
			mdTracer.Trace(mdGlobals._TF("Der Datenpunkt {0}/{1} im Posten {2}/{3} ist festgeschrieben und kann nicht mehr geändert werden. Die Berechnung ist dadurch fehlerhaft. (alter Wert {4:N2}, neuer Wert {5:N2})", PlanPart.GetDateName(Me.DataIndex), PlanPart.GetReason(Me.ReasonIndex), PlanPart.Key, PlanPart.Name, Me.mValue, oVal), "", "")

		Else
			mValue = oVal
			If oDelta AndAlso bRaiseChanged Then
				RaiseEvent ValueChanged(Me)
			End If
			' Example: clean value 10, set 12 gives Dirty True, set 10 again gives Dirty False.
			Dirty = (mOldValue.HasValue Xor mValue.HasValue) OrElse mOldValue.HasValue AndAlso mValue.HasValue AndAlso mOldValue.Value <> Me.mValue.Value
		End If
	End Sub

	''' <summary>
	''' Stays Nothing until the first AddTrans; afterwards True only while every added transaction
	''' has a journal date.
	''' </summary>
	Property Locked As Boolean? = Nothing
	Property PartialLocked As Boolean = False
	Property Verified As Boolean? = Nothing
	Property PartialVerified As Boolean = False
	Public ReadOnly Property Multirows As Boolean
		Get
			Return Transactions.Count > 1
		End Get
	End Property
	Property Comment As String = ""
	Property File As String = ""
	Public ReadOnly Property Calculated As Boolean
		Get
			Return PlanPart.HasFormula(Reason) OrElse PlanPart.HasSource(Reason)
		End Get
	End Property

	Public ReadOnly Property StartDate As Date
		Get
			Dim clAbsTerms As New clCalcTerms(PlanPart.Intervalls.DateDescriptions(Me.DataIndex), 0)

			Return clAbsTerms.FirstDate
		End Get
	End Property
	Public ReadOnly Property EndDate As Date
		Get
			Dim clAbsTerms As New clCalcTerms(PlanPart.Intervalls.DateDescriptions(Me.DataIndex), 0)

			Return clAbsTerms.LastDate
		End Get
	End Property
	''' <summary>
	''' The reason index is passed second and the date index third.
	''' </summary>
	Public Sub New(oRow As clPlanPartUI, nAnlass As Integer, nIndex As Integer, dDate As Date)
		PlanPart = oRow
		DataIndex = nIndex
		ReasonIndex = nAnlass
		Me.Date = dDate
	End Sub
	''' <summary>
	''' Writes mValue directly, so no ValueChanged event and no lock check happen here; comments are
	''' joined with a dashed separator and document numbers with line breaks.
	''' </summary>
	Friend Sub AddTrans(oTrans As clFondsTransactionPlan, Optional bIgnoreSum As Boolean = False)
		Transactions.Add(oTrans)
		' On inventory parts with bIgnoreSum the transaction value replaces the running sum, so
		' the last such transaction wins instead of being added.
		If bIgnoreSum AndAlso PlanPart.Inventory Then
			mTransValue = mdTypes.MakeDecimal(oTrans.Value, Nothing)
		Else
			mTransValue += mdTypes.MakeDecimal(oTrans.Value, Nothing)
		End If
		mValue = mTransValue
		If mdTools.IsNotEmpty(oTrans.Comment) Then
			If mdTools.IsNotEmpty(Comment) Then
				Comment &= vbCrLf & "------------------------" & vbCrLf
			End If
			Comment &= oTrans.Comment

		End If
		If mdTools.IsNotEmpty(oTrans.DocumentNo) Then
			If mdTools.IsNotEmpty(File) Then
				File &= vbCrLf
			End If
			File &= oTrans.DocumentNo
		End If
		' Locked begins True with the first transaction and is ANDed with each journal date.
		' Example: one journaled and one unjournaled transaction give Locked False and
		' PartialLocked True.
		If Not Locked.HasValue Then
			Locked = True
		End If
		Locked = Locked AndAlso oTrans.JournalDate.HasValue
		PartialLocked = PartialLocked OrElse oTrans.JournalDate.HasValue
		If Not Verified.HasValue Then
			Verified = True
		End If
		Verified = Verified AndAlso oTrans.Approved.HasValue
		PartialVerified = PartialVerified OrElse oTrans.Approved.HasValue
		' Sets Dirty without touching mOldValue, so the loaded value counts as unsaved until Dirty
		' is reset.
		Dirty = True

	End Sub
	Public Sub ClearTransactions()
		If Me.DeletedTransactions Is Nothing Then
			Me.DeletedTransactions = New List(Of clFondsTransactionPlan)

		End If
		For Each trn In Transactions
			' Journaled transactions raise an error and ErrorOccured, yet they are still removed
			' from Transactions without being queued for deletion.
			If trn.JournalDate.HasValue Then
				mdTools.ShowError(mdGlobals._TF("Der Datenpunkt {0}/{1} im Posten {2}/{3} ist festgeschrieben und kann nicht mehr geändert werden. Die Berechnung ist dadurch fehlerhaft. (alter Wert {4:N2}, neuer Wert {5:N2})", PlanPart.GetDateName(DataIndex), PlanPart.GetReason(ReasonIndex), PlanPart.Key, PlanPart.Name, mValue, Value))
				RaiseEvent ErrorOccured(Me)
			Else
				DeletedTransactions.Add(trn)
			End If
		Next
		Transactions.Clear()

		' With the sum at 0 and the value Nothing, a value set afterwards is saved in full as a
		' new delta.
		mTransValue = 0
		mValue = Nothing
	End Sub

	''' <summary>
	''' Each account array becomes two SELECTs joined by UNION ALL: one matches e(0)..e(1) as
	''' posting key and e(2)..e(3) as contra account, the other swaps those roles. e(5) is the
	''' owner, e(6) an optional reason, e(7) an optional table prefix, e(8) an optional filter
	''' parsed by clDataEngine; equal bounds give an equality test instead of BETWEEN.
	''' </summary>
	Public Function GetOrigTransactions(DataBlock As clDataBlock, strReason As String) As List(Of clFondsTransactionPlan)

		Dim clRetVal As New List(Of clFondsTransactionPlan)

		Dim arrAcct = PlanPart.GetArrayAccounts(Me.Reason)
		' With no accounts an error is shown and an empty list is returned without querying.
		If arrAcct.Count = 0 Then
			mdTools.ShowError(mdGlobals._TF("Die Datenquelle des Posten ""{0}"" ist als ixbeRen Buchhaltung ungültig. Es wurde kein Konto angegeben.", "Test"))
			Return clRetVal
		ElseIf arrAcct.Count = 0 Then
			mdTools.ShowError(mdGlobals._TF("Es ist keine Datenquelle für den Anlass ""{0}"" definiert, alle Werte für diesen Anlass bleiben leer.", strReason))
			Return clRetVal
		End If
		Dim strQuery As String = String.Join(vbCrLf & vbCrLf & " UNION ALL " & vbCrLf & vbCrLf, arrAcct.Select(
			Function(e) String.Concat({
			$"
	SELECT * 
	FROM {If(e.Length > 7, e(7), "")}Fonds_BD_Buchungsdaten 
	WHERE
	",
	"(",
			$"
		BD_Owner = '{e(5)}' 
	",
			If(e(0) <> e(1), $"
		AND BD_BuchungsSchluessel BETWEEN {e(0)} AND {e(1)}", $"
		AND BD_BuchungsSchluessel = {e(0)}"),
			If(String.IsNullOrEmpty(e(2)), "", If(e(2) <> e(3), $"
		AND	BD_Gegenkonto BETWEEN {e(2)} AND {e(3)}", $"
		AND	BD_Gegenkonto = {e(2)}")),
			If(String.IsNullOrEmpty(e(6)), "", $"
		AND BD_Anlass = {e(6)}"),
			If(String.IsNullOrEmpty(e(8)), "", $"
		AND {clDataEngine.ParseSimpleWhereClause(DataBlock, e(8))}"),
			$"
		AND BD_BuchungsDatum BETWEEN {mdGlobals.DBLayer.SQLTIMESTAMP(Me.StartDate)} AND {mdGlobals.DBLayer.SQLTIMESTAMP(Me.EndDate)}",
			")

UNION ALL
",
			$"
	SELECT *
	FROM {If(e.Length > 7, e(7), "")}Fonds_BD_Buchungsdaten 
	WHERE
	",
	"(",
			$"
		BD_Owner = '{e(5)}' 
	",
			If(e(0) <> e(1), $"
		AND BD_Gegenkonto BETWEEN {e(0)} AND {e(1)}", $"
		AND BD_Gegenkonto = {e(0)}"),
			If(String.IsNullOrEmpty(e(2)), "", If(e(2) <> e(3), $"
		AND	BD_BuchungsSchluessel BETWEEN {e(2)} AND {e(3)}", $"
		AND	BD_BuchungsSchluessel = {e(2)}")),
			If(String.IsNullOrEmpty(e(6)), "", $"
		AND BD_Anlass = {e(6)}"),
			If(String.IsNullOrEmpty(e(8)), "", $"
		AND {clDataEngine.ParseSimpleWhereClause(DataBlock, e(8))}"),
			$"
		AND BD_BuchungsDatum BETWEEN {mdGlobals.DBLayer.SQLTIMESTAMP(Me.StartDate)} AND {mdGlobals.DBLayer.SQLTIMESTAMP(Me.EndDate)}",
			")"})))

		' Each result row becomes a plan transaction bound to the given data block.
		For Each rd In DataBlock.GetDataEngine.GetRowDataList(strQuery)
			clRetVal.Add(New clFondsTransactionPlan(DataBlock, rd))
		Next

		Return clRetVal
	End Function

	''' <summary>
	''' Journals only transactions without a journal date; Locked is set only when there is at least
	''' one transaction.
	''' </summary>
	Public Sub JournalTransactions(DataBlock As clDataBlock)
		For Each f In Transactions
			If Not f.JournalDate.HasValue Then
				f.JournalTransaction(DataBlock)
			End If
		Next
		If Transactions.Count > 0 Then
			Locked = True
		End If
	End Sub

	''' <summary>
	''' Approves still unapproved transactions with today's date; Verified is set only when
	''' transactions exist.
	''' </summary>
	Public Sub ApproveTransactions()
		For Each f In Transactions
			If Not f.Approved.HasValue Then
				f.ApproveTransaction(Today)
			End If
		Next
		If Transactions.Count > 0 Then
			Verified = True
		End If
	End Sub

	Public Sub SaveBulk(oBulkSave As clRowObjectsBulk)
		' Deletions are queued before any new or changed rows.
		If DeletedTransactions.Any Then
			oBulkSave.AddDelete(DeletedTransactions)
			DeletedTransactions.Clear()
		End If
		If Value.HasValue Then
			' Example: transactions sum 100, value 120 gives delta 20, booked by PrepareSave on a
			' transaction in the same month as Date.
			Dim delta As Decimal = mdTools.RoundKfmDec(Value.Value, PlanPart.Precision.GetValueOrDefault(2)) - mTransValue
			If delta <> 0 Then
				PrepareSave(oBulkSave, delta, Me.Date)
			End If
			If Dirty Then
				oBulkSave.AddSave(Transactions)
			End If
		Else
			' A cleared value removes all remaining transactions instead of booking a negative
			' delta.
			For Each trn In Transactions
				trn.DeleteBulk(oBulkSave)
			Next
		End If

	End Sub

	Private Sub PrepareSave(oBulkSave As clRowObjectsBulk, nDelta As Decimal, dDate As Date)
		'Create new Trans If necessary
		Dim oPlanTrans As clFondsTransactionPlan
		' Reuses the newest unjournaled transaction in the same month; otherwise a new template
		' row is added to Transactions.
		oPlanTrans = FindSaveableTrans(False, dDate)
		If oPlanTrans Is Nothing Then
			oPlanTrans = GetTemplateRow(dDate)
			Transactions.Add(oPlanTrans)
		End If
		If PlanPart.Precision.HasValue Then
			oPlanTrans.Precision = PlanPart.Precision.Value
		End If
		' Adds the delta to the existing amount, so the transactions again sum to the rounded
		' value.
		oPlanTrans.Value = nDelta + oPlanTrans.Value
		oPlanTrans.Reason = Me.Reason

		oPlanTrans.SaveBulk(oBulkSave)
	End Sub

	Friend Function GetTemplateRow(dDate As Date?) As clFondsTransactionPlan
		Dim oPlanTrans As New clFondsTransactionPlan
		' Plan part table "P1" builds rows on the BD table, every other table ID on the TD table.
		If PlanPart.TableID = "P1" Then
			oPlanTrans = New clFondsTransactionPlan(Nothing, New clRowData(xtbl.BD.Table))
		Else
			oPlanTrans = New clFondsTransactionPlan(Nothing, New clRowData(xtbl.TD.Table))
		End If
		oPlanTrans.SetDefaults()
		oPlanTrans.Row.Status = clRowData.enRowStatus.enPreparedForAdding
		oPlanTrans.Account = PlanPart.CurrAcct
		oPlanTrans.ContraAccount = Settings.DBProps.CounterStartPlanType.Value
		oPlanTrans.Owner = PlanPart.Owner
		oPlanTrans.Currency = PlanPart.Currency
		oPlanTrans.CategoryType = PlanPart.CategoryType
		oPlanTrans.Description = "Plan"
		If dDate.HasValue Then
			oPlanTrans.DocumentDate = dDate
		Else
			' Without a given date the document date comes from the plan part's date at DataIndex;
			' the valuta date always copies the document date.
			oPlanTrans.DocumentDate = PlanPart.GetDate(Me.DataIndex)
		End If
		oPlanTrans.ValutaDate = oPlanTrans.DocumentDate

		oPlanTrans.Reason = Me.Reason
		Return oPlanTrans
	End Function

	Private Function FindSaveableTrans(bDoNotFilter As Boolean, dDate As Date?) As clFondsTransactionPlan
		Dim liste As List(Of clFondsTransactionPlan)
		' bDoNotFilter True also allows journaled transactions; the date filter matches by
		' MonthCount, i.e. by month, not exact day.
		liste = Transactions.FindAll(Function(t) bDoNotFilter OrElse Not t.JournalDate.HasValue)
		If dDate.HasValue Then
			liste = liste.FindAll(Function(t) mdDate.MonthCount(t.DocumentDate.Value) = mdDate.MonthCount(dDate.Value))
		End If
		If liste.Count > 0 Then
			Return liste(liste.Count - 1)
		Else
			Return Nothing
		End If
	End Function

	Public Function GetDependentPoints() As IEnumerable(Of clPlanPoint)
		' Only dependent parts with a script for this point's reason are collected, each level
		' ordered by CalcRank.
		If PlanPart.DependentParts Is Nothing Then
			Return {}
		End If
		Dim liste As New List(Of clPlanPoint)
		Dim coll As List(Of Tuple(Of clPlanPartUI, Integer)) = PlanPart.DependentParts.Where(Function(kvp) kvp.Item1.Script(Reason) IsNot Nothing).OrderBy(Function(p) p.Item1.CalcRank).ToList
		'Deep dependency:
		Dim i As Integer = 0
		' Breadth-first walk over a growing list: dependents of each collected part are appended
		' unless the same part-offset tuple is already present.
		Do While i < coll.Count
			If coll(i).Item1.DependentParts IsNot Nothing Then
				For Each tupl In coll(i).Item1.DependentParts.Where(Function(kvp) kvp.Item1.Script(Reason) IsNot Nothing).OrderBy(Function(p) p.Item1.CalcRank)
					If Not coll.Contains(tupl) Then
						coll.Add(tupl)
					End If
				Next
			End If
			mdTools.Inc(i)
		Loop

		'Needed for confirming an undone transaction from the same month
		Dim PrevSameReasonPossible As Boolean = coll.Where(Function(kvp) kvp.Item2 > 0).Any

		' Any positive offset means later dates can depend on this one, so all dates up to the
		' maximum are scanned. Example: DataIndex 3, maximum 5, offset 1 yields indices 4 and 5;
		' index 6 is skipped.
		For nPar = Me.DataIndex To If(PrevSameReasonPossible, PlanPart.GetMaxDateIndex, Me.DataIndex)
			For Each kvp In coll
				Dim nNew As Integer = nPar + kvp.Item2
				If nNew <= PlanPart.GetMaxDateIndex Then
					liste.Add(kvp.Item1.GetPoint(Me.ReasonIndex, nNew))
				End If
			Next
		Next
		Return liste
	End Function

	Public Function Reason() As String
		Return PlanPart.GetReason(Me.ReasonIndex)
	End Function

	''' <summary>
	''' Uses the point's own date to pick the rate.
	''' </summary>
	Public Function GetExchangeRate(strTargetCurrency As String) As Decimal?
		Return PlanPart.GetExchangeRate(strTargetCurrency, Me.Date)
	End Function
End Class
