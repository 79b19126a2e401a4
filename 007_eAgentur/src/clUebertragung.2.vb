' Runs contract combinations, finalizations, reductions, transfers and revocations by filling and
' running interaction objects, and builds the fund-value and booking rows those transfers write.
' Each public entry point except RevokeTransfer first validates the transfer type with
' CheckTransferType. The entry points then use a progress callback, fill a
' clTransferContractInteraction or clRevokeTransferInteraction, run it and turn its nullable
' success into a Boolean. The Friend overloads that take an interaction only forward to
' TransferOrFinalizeContract or CombineContracts_int. CreateTransferFondsValue and
' CreateTransferTransaction clone source rows into new ones and read and fill the shared
' collections soTransferedValues, soTransferTransactionTypes and
' soMissingTransferTransactionTypes.
Imports System.Data.Common

Partial Public Class clUebertragung

	Inherits clRowObjectsBase

#Region "Member"

#Region "Consts"

#End Region 'Consts


#End Region 'Member

#Region "Shared Methods"
	''' <summary>
	''' Combines several source contracts into one target customer: the sources arrive as an Object
	''' array and the type must pass CheckTransferType for the combination category with the given
	''' pay and acquisition types.
	''' </summary>
	Public Shared Function CombineContracts(oDataBlock As clDataBlock, oCustomer As clCustomer, strTransferType As String, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrSources As Object(), nTransferPayType As enTransferPayType, nAcquisitionType As enAcquisitionType, strShareType As String, bHREintrag As Boolean, strBeNr As String, bNurOffeneOP As Boolean, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing) As Boolean

		' CheckTransferType returning Nothing means the type does not fit the category, so nothing
		' is run and no progress window is created.
		If CheckTransferType(oDataBlock, strTransferType, enTransferCategory.enCombination, nTransferPayType, nAcquisitionType) Is Nothing Then Return False

		' The progress callback is parented to the active form and disposed together with the
		' interaction when the Using blocks end, whatever Run does.
		Using oProgress As New clProgressCallback(0, clProgressCallback.GetActiveFormAsCallbackParent())
			' The interaction is keyed by the transfer type ID in the xtbl.UA table; every setting
			' below must be assigned before Run, which reads them.
			Using oInteraction As New clTransferContractInteraction(oProgress, New clRowIdentifier(strTransferType, xtbl.UA.Table))
				oInteraction.TargetCustomer = oCustomer
				oInteraction.NewStatus = strStatus
				oInteraction.Transition = dUebergangVertrag
				oInteraction.TransitionResult = dUebergangErgebnis
				oInteraction.TransitionWithdrawal = dUebergangEntnahme
				oInteraction.ShareType = strShareType
				oInteraction.CommercialRegisterEntry = bHREintrag
				oInteraction.AgentID = strBeNr
				oInteraction.OnlyOpos = bNurOffeneOP
				oInteraction.TransferCase = oCase
				oInteraction.AdditionalData = colAdditionalData
				' The array cast succeeds only if arrSources was created as a clTransferSource
				' array (or a derived type); a plain Object array throws InvalidCastException even
				' if every element is a clTransferSource. The list is a copy, so later changes to
				' the array are not seen.
				oInteraction.TransferSources = New List(Of clTransferSource)(CType(arrSources, clTransferSource()))

				oInteraction.Run()

				' Success is nullable; a run that never sets it counts as failure, so callers only
				' see True when the interaction explicitly reported success.
				If oInteraction.Progress.Success.HasValue Then
					Return oInteraction.Progress.Success.Value
				Else
					Return False
				End If
			End Using
		End Using

	End Function

	''' <summary>
	''' Abschließen von Verträgen. Es wird kein Vertrag angelegt.
	''' Die Entnahmemodalitäten und Zugangsdaten werden auch nicht übertragen
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="oContract"></param>
	''' <param name="strTransferType">Übertragungstyp (hier Endtyp)</param>
	''' <param name="strStatus">Status der Verträge im Produkt</param>
	''' <param name="dEndVertrag">Enddatum Vertrag</param>
	''' <param name="dEndErgebnis">Enddatum Ergebnis</param>
	''' <param name="dEndEntnahme">Enddatum Entnahme</param>
	''' <param name="oCase">Gibt optional einen Vorgang an, an den die Maßnahme gebunden wird.</param>
	''' <returns></returns>
	Public Shared Function FinalizeContract(oDataBlock As clDataBlock, oContract As clContract, strTransferType As String, strStatus As String, dEndVertrag As Date, dEndErgebnis As Date, dEndEntnahme As Date, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing) As Boolean

		' Finalization is always checked with the predecessor pay and acquisition types, so a
		' transfer type configured for other types is rejected here.
		If CheckTransferType(oDataBlock, strTransferType, enTransferCategory.enFinalization, enTransferPayType.enPredecessor, enAcquisitionType.enPredecessor) Is Nothing Then Return False

		Using oProgress As New clProgressCallback(0, clProgressCallback.GetActiveFormAsCallbackParent())
			Using oInteraction As New clTransferContractInteraction(oProgress, New clRowIdentifier(strTransferType, xtbl.UA.Table))
				' Only the source contract and dates are set; no targets, share type or agent are
				' passed, unlike the other entry points.
				oInteraction.SourceContract = oContract
				oInteraction.NewStatus = strStatus
				oInteraction.Transition = dEndVertrag
				oInteraction.TransitionResult = dEndErgebnis
				oInteraction.TransitionWithdrawal = dEndEntnahme
				oInteraction.TransferCase = oCase
				oInteraction.AdditionalData = colAdditionalData

				oInteraction.Run()

				If oInteraction.Progress.Success.HasValue Then
					Return oInteraction.Progress.Success.Value
				Else
					Return False
				End If
			End Using
		End Using

	End Function

	''' <summary>
	''' Reduzierung von Verträgen. Es wird kein Vertrag angelegt.
	''' Die Entnahmemodalitäten und Zugangsdaten werden auch nicht übertragen
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="oContract"></param>
	''' <param name="strTransferType">Übertragungstyp (hier Endtyp)</param>
	''' <param name="strStatus">Status der Verträge im Produkt</param>
	''' <param name="arrTargets">Zu übertragende Bedarfseinheiten im Zielbestand, mit prozentualen Anteilen</param>
	''' <param name="dUebergangVertrag">Enddatum Vertrag</param>
	''' <param name="dUebergangErgebnis">Enddatum Ergebnis</param>
	''' <param name="dUebergangEntnahme">Enddatum Entnahme</param>
	''' <returns></returns>
	Public Shared Function ReduceContract(oDataBlock As clDataBlock, oContract As clContract, strTransferType As String, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrTargets() As clTransferTarget, strShareType As String, bHREintrag As Boolean, bNurOffeneOP As Boolean, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing) As Boolean

		' This check repeats inside the overload called below; doing it here returns False before
		' a progress window is opened.
		If CheckTransferType(oDataBlock, strTransferType, enTransferCategory.enReduction, enTransferPayType.enPredecessor, enAcquisitionType.enPredecessor) Is Nothing Then Return False

		' An empty status is replaced by the first domain value GetDom finds for a filter built
		' from the contract owner; this filter differs from the one TransferContract uses at the
		' same step.
		If String.IsNullOrEmpty(strStatus) Then
			strStatus = MakeText(oDataBlock.GetDom("22000", enDOMFunction.DOMFirst, "22000,~8.4%+22999," & oContract.Owner,,, False))
		End If

		' Only the progress callback is created here; the overload below owns the interaction but
		' leaves disposing the callback to this Using block.
		Using oProgress As New clProgressCallback(0, clProgressCallback.GetActiveFormAsCallbackParent())
			Return ReduceContract(oDataBlock, oProgress, oContract, strTransferType, strStatus, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, arrTargets, strShareType, bHREintrag, bNurOffeneOP, oCase, colAdditionalData)
		End Using
	End Function

	''' <summary>
	''' Reduzierung von Verträgen. Es wird kein Vertrag angelegt.
	''' Die Entnahmemodalitäten und Zugangsdaten werden auch nicht übertragen
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="oContract"></param>
	''' <param name="strTransferType">Übertragungstyp (hier Endtyp)</param>
	''' <param name="strStatus">Status der Verträge im Produkt</param>
	''' <param name="arrTargets">Zu übertragende Bedarfseinheiten im Zielbestand, mit prozentualen Anteilen</param>
	''' <param name="dUebergangVertrag">Enddatum Vertrag</param>
	''' <param name="dUebergangErgebnis">Enddatum Ergebnis</param>
	''' <param name="dUebergangEntnahme">Enddatum Entnahme</param>
	''' <returns></returns>
	Public Shared Function ReduceContract(oDataBlock As clDataBlock, oProgress As clProgressCallback, oContract As clContract, strTransferType As String, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrTargets() As clTransferTarget, strShareType As String, bHREintrag As Boolean, bNurOffeneOP As Boolean, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing) As Boolean

		' This overload can be called directly with a caller-owned progress callback, so it
		' validates the type and defaults the status again itself.
		If CheckTransferType(oDataBlock, strTransferType, enTransferCategory.enReduction, enTransferPayType.enPredecessor, enAcquisitionType.enPredecessor) Is Nothing Then Return False

		If String.IsNullOrEmpty(strStatus) Then
			strStatus = MakeText(oDataBlock.GetDom("22000", enDOMFunction.DOMFirst, "22000,~8.4%+22999," & oContract.Owner,,, False))
		End If

		' The interaction is disposed here, but oProgress belongs to the caller and stays open
		' after return.
		Using oInteraction As New clTransferContractInteraction(oProgress, New clRowIdentifier(strTransferType, xtbl.UA.Table))
			oInteraction.SourceContract = oContract
			oInteraction.NewStatus = strStatus
			oInteraction.Transition = dUebergangVertrag
			oInteraction.TransitionResult = dUebergangErgebnis
			oInteraction.TransitionWithdrawal = dUebergangEntnahme
			oInteraction.TransferCase = oCase
			oInteraction.AdditionalData = colAdditionalData
			' Copies arrTargets into a new list; the percentage shares per target travel inside
			' each clTransferTarget.
			oInteraction.TransferTargets = New List(Of clTransferTarget)(arrTargets)
			oInteraction.ShareType = strShareType
			oInteraction.CommercialRegisterEntry = bHREintrag
			oInteraction.OnlyOpos = bNurOffeneOP

			oInteraction.Run()

			If oInteraction.Progress.Success.HasValue Then
				Return oInteraction.Progress.Success.Value
			Else
				Return False
			End If
		End Using

	End Function

	''' <summary>
	''' Convenience overload: creates a progress callback parented to the active form and disposes
	''' it after the full overload below returns.
	''' </summary>
	Public Shared Function TransferContract(oDataBlock As clDataBlock, oContract As clContract, strTransferType As String, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrTargets() As clTransferTarget, nTransferPayType As enTransferPayType, nAcquisitionType As enAcquisitionType, strShareType As String, bHREintrag As Boolean, nPrice As Decimal, bNurOffeneOP As Boolean, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing, Optional nAdditionalCostsSeller As Decimal = 0) As Boolean
		Using oProgress As New clProgressCallback(0, clProgressCallback.GetActiveFormAsCallbackParent())
			Return TransferContract(oDataBlock, oProgress, oContract, strTransferType, strStatus, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, arrTargets, nTransferPayType, nAcquisitionType, strShareType, bHREintrag, nPrice, bNurOffeneOP, oCase, colAdditionalData, nAdditionalCostsSeller)
		End Using
	End Function

	''' <summary>
	''' Full transfer path: validates against the transfer category, defaults the status, then
	''' additionally passes the sell price and the seller's additional costs to the interaction.
	''' </summary>
	Public Shared Function TransferContract(oDataBlock As clDataBlock, oProgress As clProgressCallback, oContract As clContract, strTransferType As String, strStatus As String, dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date, arrTargets() As clTransferTarget, nTransferPayType As enTransferPayType, nAcquisitionType As enAcquisitionType, strShareType As String, bHREintrag As Boolean, nPrice As Decimal, bNurOffeneOP As Boolean, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing, Optional nAdditionalCostsSeller As Decimal = 0) As Boolean

		If CheckTransferType(oDataBlock, strTransferType, enTransferCategory.enTransfer, nTransferPayType, nAcquisitionType) Is Nothing Then Return False

		If String.IsNullOrEmpty(strStatus) Then
			' Same default-status lookup as in ReduceContract but with a different filter, so an
			' empty status yields a transfer-specific value.
			strStatus = MakeText(oDataBlock.GetDom("22000", enDOMFunction.DOMFirst, "22000,~8.1%+22999," & oContract.Owner,,, False))
		End If

		Using oInteraction As New clTransferContractInteraction(oProgress, New clRowIdentifier(strTransferType, xtbl.UA.Table))
			oInteraction.SourceContract = oContract
			oInteraction.NewStatus = strStatus
			oInteraction.Transition = dUebergangVertrag
			oInteraction.TransitionResult = dUebergangErgebnis
			oInteraction.TransitionWithdrawal = dUebergangEntnahme
			oInteraction.TransferCase = oCase
			oInteraction.AdditionalData = colAdditionalData
			oInteraction.TransferTargets = New List(Of clTransferTarget)(arrTargets)
			oInteraction.ShareType = strShareType
			oInteraction.CommercialRegisterEntry = bHREintrag
			oInteraction.OnlyOpos = bNurOffeneOP
			oInteraction.AdditionalCostsSeller = nAdditionalCostsSeller
			' nPrice and nAdditionalCostsSeller are only stored on the interaction here; how they
			' are booked is decided by the interaction.
			oInteraction.SellPrice = nPrice

			oInteraction.Run()

			If oInteraction.Progress.Success.HasValue Then
				Return oInteraction.Progress.Success.Value
			Else
				Return False
			End If
		End Using
	End Function

	''' <summary>
	''' Reverses an earlier transfer from the source contract; no transfer-type check is made.
	''' Target contracts, log, case and extra data are passed through unchanged to the revoke
	''' interaction.
	''' </summary>
	Public Shared Function RevokeTransfer(oDataBlock As clDataBlock, oSourceContract As clContract, Optional colTargetContracts As List(Of clContract) = Nothing, Optional oLog As Object = Nothing, Optional oProgress As clProgressCallback = Nothing, Optional oCase As clCase = Nothing, Optional colAdditionalData As Dictionary(Of String, Object) = Nothing) As Boolean
		' Remembers whether the callback is created here, so only a locally created callback is
		' disposed and one passed in by the caller survives the call.
		Dim blnFreeProgress As Boolean = (oProgress Is Nothing)
		If blnFreeProgress Then oProgress = New clProgressCallback(0, clProgressCallback.GetActiveFormAsCallbackParent())

		Try
			Using oRevokeInteraction As New clRevokeTransferInteraction(oProgress, oSourceContract.Identifier, colTargetContracts, oLog, oCase, colAdditionalData)
				oRevokeInteraction.Run()

				If oRevokeInteraction.Progress.Success.HasValue Then
					Return oRevokeInteraction.Progress.Success.Value
				Else
					Return False
				End If
			End Using
		Finally
			' The Finally block disposes the local callback even when Run throws, after the
			' interaction's own Using has already ended.
			If blnFreeProgress Then oProgress.Dispose()
		End Try
	End Function

	''' <summary>
	''' Prüft ob der Vertrag mit Übertragungen das Anlegen von privaten Auszahlkonto mit Nutzung hat oder nicht.
	''' In diesem Fall, kann der Vertrag ohne Anlage von privaten Auszahlkonto mit Nutzung übertragen werden - alle Zahlungen werden zum Zahlungsempfänger erfolgen.
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="arrTargets">Übertragungsziele.</param>
	''' <returns></returns>
	Public Shared Function CanCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount(oDataBlock As clDataBlock, arrTargets() As clTransferTarget) As Boolean
		' When this debug flag is set the check is switched off and the method reports False for
		' every input.
		If IsDebugFlagTrue("DISABLE_107170_CreatePrivatePayOutBankAccountUsagesAtContractTransfer", False) Then Return False

		' A null target array skips the loop and returns False; an empty array does the same.
		If arrTargets IsNot Nothing Then

			For Each oTarget In arrTargets
				' One count query per target against xtbl.KV, filtered by the target's address ID,
				' the current Settings.UID, B2807 = 0 and an empty or null B2808.
				Dim oQuery As New clSQLQueryNew(xtbl.KV.Table, enSqlFlags.None)
				With oQuery
					.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B2000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
					.Where.AddSimplePart("B26B0", oTarget.AddressID)
					.Where.AddSimplePart("B2999", Settings.UID)
					.Where.AddSimplePart("B2807", 0)
					.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("B2808"))
					' With the second-set-of-eyes setting on, rows must also have a non-empty
					' B2911 and pass an extra B2910 condition, so fewer rows can match.
					If Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
						.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B2911"))
						.Where.AddSimplePart("B2910", Nothing, CType(1031, mdPublicEnums.enClause_Operator))
					End If
					' Only a count of exactly one qualifies: zero or two or more rows move on to
					' the next target. Example: counts 2 then 1 return True at the second target;
					' counts 0 and 3 end in False.
					If oDataBlock.GetDataEngine.GetIntFromQuery(oQuery, False, Nothing) = 1 Then
						Return True
					End If
				End With
			Next
		End If

		Return False
	End Function

	''' <summary>
	''' Liefert alle Verträge mit Zweckkonto-Verwendungen welche für einen bestimmten Vorgängerverträge noch nicht für eine Übertragung angelegt sind.
	''' </summary>
	''' <param name="oDataBlock"></param>
	''' <param name="oSourceContract">Der Vorgängervertrag.</param>
	''' <returns></returns>
	Public Shared Function GetContractsWithMissingBankAccountUsages(oDataBlock As clDataBlock, oSourceContract As clContract) As List(Of clContract)
		' Collects contracts whose transfer rows exist but for which GetZweckkontenList returns no
		' rows; the result is empty if all have entries.
		Dim colContracts As New List(Of clContract)

		' Reads the xtbl.UT rows pointing at the source contract number and owner, keeping only
		' rows where both the target contract number (6T320) and 6T610 are filled.
		With New clSQLQueryNew(xtbl.UT.Table)
			.Where.AddSimplePart("6T620", oSourceContract.VertragsNr)
			.Where.AddSimplePart("6T999", oSourceContract.Owner)
			.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T320"))
			.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T610"))

			For Each oRow In .GetRowDataList(oDataBlock)
				With New List(Of DbParameter)
					.Add(DBLayer.NewParameter("@MgNr", oRow.FieldData("6T610").ValueString))
					' The owner falls back to Settings.UID when 6T724 on the row is empty;
					' Coalesce picks the first non-empty value.
					.Add(DBLayer.NewParameter("@Owner", Coalesce(oRow.FieldData("6T724").ValueString, Settings.UID)))
					.Add(DBLayer.NewParameter("@Produkt", oRow.Owner))
					.Add(DBLayer.NewParameter("@VertragsNr", oRow.FieldData("6T320").ValueString))
					' The values go in as DbParameters instead of being joined into the SQL text,
					' so the table function receives them as typed parameters.
					Const strSQLQuery As String = "SELECT COUNT(ZK_ID) FROM GetZweckkontenList(@MgNr, @Owner, @Produkt, @VertragsNr)"
					' A count of zero means no entries exist for that target; the contract is
					' built from 6T320 and the row's owner.
					If oDataBlock.GetDataEngine.GetIntFromQuery(strSQLQuery,, .ToArray) = 0 Then
						colContracts.Add(New clContract(oDataBlock, oRow.FieldData("6T320").ValueString, oRow.Owner))
					End If
				End With
			Next
		End With
		Return colContracts
	End Function
#End Region 'Shared Methods

#Region "Shared Methods"

	''' <summary>
	''' interne Aufrufe bei TransferInteraction
	''' </summary>
	''' <param name="oTransferInteraction"></param>
	''' <returns></returns>
	Friend Shared Function CombineContracts(oTransferInteraction As clTransferContractInteraction) As Boolean
		' Forwards to CombineContracts_int and turns its result into a Boolean with MakeBool.
		Return MakeBool(CombineContracts_int(oTransferInteraction))
	End Function

	''' <summary>
	''' interne Aufrufe bei TransferInteraction
	''' </summary>
	''' <param name="oTransferInteraction"></param>
	''' <returns></returns>
	Friend Shared Function ReduceContract(oTransferInteraction As clTransferContractInteraction) As Boolean
		' Reduction, finalization and transfer all share TransferOrFinalizeContract; the three
		' Friend methods differ only in name.
		Return MakeBool(TransferOrFinalizeContract(oTransferInteraction))
	End Function
	''' <summary>
	''' interne Aufrufe bei TransferInteraction
	''' </summary>
	''' <param name="oTransferInteraction"></param>
	''' <returns></returns>
	Friend Shared Function FinalizeContract(oTransferInteraction As clTransferContractInteraction) As Boolean
		Return MakeBool(TransferOrFinalizeContract(oTransferInteraction))
	End Function
	''' <summary>
	''' interne Aufrufe bei TransferInteraction
	''' </summary>
	''' <param name="oTransferInteraction"></param>
	''' <returns></returns>
	Friend Shared Function TransferContract(oTransferInteraction As clTransferContractInteraction) As Boolean
		Return MakeBool(TransferOrFinalizeContract(oTransferInteraction))
	End Function

	''' <summary>
	''' Clones one fund value into up to two new rows, one per enabled case, and saves them in a
	''' single bulk call; the saved rows are returned.
	''' </summary>
	Public Shared Function CreateTransferFondsValue(oDataBlock As clDataBlock, oFondsValue As clFondsValue, nValue As Decimal, oUT As clUebertragung, oRule As clFondsTransactionRule, Optional oTargetContract As clContract = Nothing) _
			As IEnumerable(Of clRowData)
		Dim colRows = New List(Of clRowData)

		Dim oRowObjBulk As New clRowObjectsBulk

		'Kopie C1KG mit Aktion 0 = zum Contract anlegen
		If oTargetContract IsNot Nothing Then
			' Target copy: linked to the source via ParentID, moved to the target contract and its
			' customer number, carrying the positive amount.
			With New clFondsValue(oDataBlock, oFondsValue.Row.CloneForAddNew(Nothing))
				.ParentID = oFondsValue.Key
				.VertragsNr = oTargetContract.Key
				.BeteiligungsNr = oTargetContract.KundenNr
				.Transaction = oUT.Transaction
				' The booking date is derived from the source's date with the rule's value-date
				' setting; a null source date throws here, because .Value is read.
				.BuchungsDatum = oUT.GetTransferDate(oFondsValue.BuchungsDatum.Value, oRule.TransferValuta, False, False)
				.BuchungsSumme = nValue
				.SaveBulk(oRowObjBulk)
			End With
		End If

		'Kopie C1KG mit Aktion 1 = aus Contract buchen mit negativem Vorzeichen
		If oRule.BookOut Then
			' Book-out copy: stays on the source contract and carries the negated amount, so with
			' nValue 500 the target gets +500 and the source −500.
			With New clFondsValue(oDataBlock, oFondsValue.Row.CloneForAddNew(Nothing))
				.Transaction = oUT.Transaction
				' The value type is replaced only when the rule defines a second one; otherwise
				' the cloned value type remains.
				If IsNotEmpty(oRule.ValueType2) Then .WertArt = oRule.ValueType2
				.BuchungsDatum = oUT.GetTransferDate(oFondsValue.BuchungsDatum.Value, oRule.TransferValuta, False, False)
				.BuchungsSumme = Decimal.Negate(nValue)
				.ParentID = oFondsValue.Key

				.SaveBulk(oRowObjBulk)
			End With
		End If

		' Both copies are collected in one bulk object and written by a single Save; if neither
		' case applies, that Save runs with no queued rows.
		colRows.AddRange(oRowObjBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing))

		Return colRows
	End Function

	''' <summary>
	''' Clones one booking (oBD) into a new transfer booking, picks flag and text from the case,
	''' maps accounts, clears OPOS links where the accounts do not allow them, saves, then may
	''' relink the target's OPOS.
	''' </summary>
	Public Shared Function CreateTransferTransaction(oDataBlock As clDataBlock, oBD As clFondsTransaction_new, nValue As Decimal, nForeignValue As Decimal, oUT As clUebertragung, oRule As clFondsTransactionRule, Optional oTargetContract As clContract = Nothing, Optional bContraAccount2 As Boolean = False) As _
		IEnumerable(Of clRowData)
		Dim colRows = New List(Of clRowData)

		Dim oIOp = New clFondsTransaction_new(oDataBlock, oBD.Row.CloneForAddNew(Nothing)) With {
			.Gespiegelt = False
		}

		' An empty target contract number on the transfer selects the blnVerkauf case, which also
		' changes how the document and value dates are derived below.
		Dim blnVerkauf As Boolean = String.IsNullOrEmpty(oUT.ZielVertragsNr)
		Dim strText As String = MakeText(oBD.Description)
		' Strips an existing prefix before new text is built. Example: "Ü KH Miete" becomes "KH
		' Miete" and then "Miete", so prefixes do not pile up over repeated transfers.
		If strText.StartsWith("Ü ") Then strText = strText.Substring(2)
		If strText.StartsWith("KH ") Then strText = strText.Substring(3)

		If (blnVerkauf) Then
			oIOp.TransferFlag = KENNZ_VE
			' A rule text, when present, replaces the generated text entirely; otherwise "VE " is
			' put in front of the stripped text.
			oIOp.Description = If(Not String.IsNullOrEmpty(oRule.TransactionText), oRule.TransactionText, clFondsTransaction_new.FixTransactionText("VE ", strText))
		ElseIf (bContraAccount2) Then
			oIOp.TransferFlag = KENNZ_KH
			oIOp.Description = If(Not String.IsNullOrEmpty(oRule.TransactionText), oRule.TransactionText, clFondsTransaction_new.FixTransactionText("KH ", strText))
		ElseIf oTargetContract Is Nothing Then
			oIOp.TransferFlag = KENNZ_RV
			oIOp.Description = "Übertragung an " & oUT.ZielVertragsNr
		Else
			' Target case: the row moves to the target contract and customer, and the text ends
			' with " von " plus the source contract number.
			oIOp.TransferFlag = KENNZ_RN
			oIOp.Description = clFondsTransaction_new.FixTransactionText("", If(Not String.IsNullOrEmpty(oRule.TransactionText), oRule.TransactionText, "Ü " & strText), " von " & oUT.QuellVertragsNr)
			oIOp.VertragsNr = oTargetContract.VertragsNr
			oIOp.BeteiligungsNr = oTargetContract.KundenNr

			' When the source booking points at a fund value, the clone is pointed at the copy of
			' that value on the target, if one can be found.
			If IsNotEmpty(oBD.WertID) Then
				Dim oTransferedFondsValueGlobal = New clRowIdentifier(oBD.WertID, oBD.Owner, xtbl.WE.Table)
				' Fund values copied earlier in this run are looked up in soTransferedValues
				' first; if several copies match the target key, the last one in the loop wins.
				If soTransferedValues.Count > 0 AndAlso soTransferedValues.ContainsKey(oTransferedFondsValueGlobal) Then
					For Each oCopiedFondsValueRow In soTransferedValues(oTransferedFondsValueGlobal)
						If oCopiedFondsValueRow.FieldData("G0620").ValueString.Equals(oTargetContract.Key) Then oIOp.WertID = oCopiedFondsValueRow.Key
					Next
				Else
					' Without a cached entry, the database is asked for the fund value whose
					' parent is oBD.WertID, with the same owner, on the target contract; an empty
					' answer leaves WertID unchanged.
					With New clSQLQueryNew(xtbl.WE.Table)
						.Fields.Add("G0000")
						.Where.AddSimplePart("G06G0", oBD.WertID)
						.Where.AddSimplePart("G0999", oBD.Owner)
						.Where.AddSimplePart("G0620", oTargetContract.VertragsNr)
						Dim strFondsValueID As String = oDataBlock.GetDataEngine().GetStrFromQuery(.ToString())
						If IsNotEmpty(strFondsValueID) Then oIOp.WertID = strFondsValueID
					End With
				End If
			End If
		End If

		oIOp.Account = oRule.Account
		' bContraAccount2 selects the rule's second contra account, matching the KH branch above.
		oIOp.ContraAccount = If(bContraAccount2, oRule.ContraAccount2, oRule.ContraAccount)

		Dim oTargetAccountGlobalID As New clRowIdentifier(CStr(oIOp.Account), oRule.Owner, xtbl.BT.Table)
		Dim oTargetContraAccountGlobalID As New clRowIdentifier(CStr(oIOp.ContraAccount), oRule.Owner, xtbl.BT.Table)
		' When the type cache holds entries, both accounts must be in it; a missing ID is recorded
		' once in soMissingTransferTransactionTypes and the booking is skipped without saving,
		' returning an empty list.
		If soTransferTransactionTypes.Any AndAlso Not soTransferTransactionTypes.ContainsKey(oTargetAccountGlobalID) Then
			If Not soMissingTransferTransactionTypes.Contains(oTargetAccountGlobalID) Then soMissingTransferTransactionTypes.Add(oTargetAccountGlobalID)
			Return colRows ' skip transfer
		ElseIf soTransferTransactionTypes.Any AndAlso Not soTransferTransactionTypes.ContainsKey(oTargetContraAccountGlobalID) Then
			If Not soMissingTransferTransactionTypes.Contains(oTargetContraAccountGlobalID) Then soMissingTransferTransactionTypes.Add(oTargetContraAccountGlobalID)
			Return colRows ' skip transfer
		End If

		' These lookups cannot fail: the checks above have already returned for any account
		' missing from a non-empty cache.
		If soTransferTransactionTypes.Any Then oIOp.AccountType = soTransferTransactionTypes(oTargetAccountGlobalID)
		If soTransferTransactionTypes.Any Then oIOp.ContraAccountType = soTransferTransactionTypes(oTargetContraAccountGlobalID)

		' A cloned OPOS ID is kept only if one of the accounts can carry open items; otherwise it
		' is cleared before saving.
		If IsNotEmpty(oIOp.OposID) Then
			If soTransferTransactionTypes.Any Then
				' From the cache: cleared only if neither type is OPOS, neither has an OPOS contra
				' account, and no cached type's Account equals the account type's OPOS contra
				' account.
				If Not oIOp.AccountType.OPOS AndAlso (oIOp.AccountType.OPOSContraAccount Is Nothing AndAlso (Not oIOp.ContraAccountType.OPOS AndAlso (oIOp.ContraAccountType.OPOSContraAccount Is Nothing AndAlso soTransferTransactionTypes.Values.ToList.Find(Function(oValue) oValue.Account = oIOp.AccountType.OPOSContraAccount) Is Nothing))) Then oIOp.OposID = Nothing
			Else

				' Muss darf immer gesetzt bleiben. Kann aber einen DB Constraint verletzen. Deshalb der Check auf BT_Mussfeld. 
				' "OposID darf nur für Opos relevante Buchungskonten gefüllt sein."
				Dim oCheckIfOPOSAccount As New clSQLQueryNew(xtbl.BT.Table)
				' Counts xtbl.BT rows for the two accounts of this owner that are flagged in 61816
				' or have 61817 differing from the default value.
				oCheckIfOPOSAccount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("61000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
				oCheckIfOPOSAccount.Where.AddSimplePart("61999", oBD.Owner)
				oCheckIfOPOSAccount.Where.Parts.Add(New clSQLQueryNew.clConditionIn("61000", {oIOp.Account, oIOp.ContraAccount}))
				Dim oSubClause = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
				oSubClause.AddSimplePart("61816", True)
				oSubClause.AddSimplePart("61817",, enClause_Operator.Clause_NotEqual)
				oCheckIfOPOSAccount.Where.Parts.Add(oSubClause)

				' Neu. Wenn die Buchungsart auch Offene Posten Gegenkonten hat, dann auch hier die Prüfung:
				Dim oCheckIfHasOPOSContraAccount As New clSQLQueryNew(xtbl.BT.Table)
				' Second count: xtbl.BT rows whose 61817 names one of the two accounts.
				oCheckIfHasOPOSContraAccount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("61000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
				oCheckIfHasOPOSContraAccount.Where.AddSimplePart("61999", oBD.Owner)
				oCheckIfHasOPOSContraAccount.Where.Parts.Add(New clSQLQueryNew.clConditionIn("61817", {oIOp.Account, oIOp.ContraAccount}))

				' Only when both counts are zero is the OPOS ID cleared; one hit in either query
				' keeps it.
				If oDataBlock.GetDataEngine.GetIntFromQuery(oCheckIfOPOSAccount,, Nothing) = 0 AndAlso oDataBlock.GetDataEngine.GetIntFromQuery(oCheckIfHasOPOSContraAccount,, Nothing) = 0 Then oIOp.OposID = Nothing
			End If
		End If

		oIOp.Value = nValue
		' Foreign amounts under one cent count as none. Example: 0.004 stores Nothing, while −0.02
		' is kept, since Math.Abs gives 0.02.
		If Math.Abs(nForeignValue) >= 0.01 Then
			oIOp.ForeignValue = nForeignValue
		Else
			oIOp.ForeignValue = Nothing
		End If
		' Both dates are required; a missing one throws with a message naming the booking and
		' product instead of the bare error .Value would give.
		If oBD.DocumentDate Is Nothing Then Throw New NullReferenceException(_TF("Das Belegdatum (Feld BD_Belegdatum) der Buchung {0} vom Produkt {1} ist leer. Das Datum muss für die Übertragung gesetzt sein.", oBD.Key, oBD.Owner))
		' The document date passes True as the last argument and the value date False, so
		' GetTransferDate can treat the two dates differently.
		oIOp.DocumentDate = oUT.GetTransferDate(oBD.DocumentDate.Value, oRule.TransferBeleg, blnVerkauf, True)
		If oBD.ValutaDate Is Nothing Then Throw New NullReferenceException(_TF("Das Valutadaum (Feld BD_Buchungsdatum) der Buchung {0} vom Produkt {1} ist leer. Das Datum muss für die Übertragung gesetzt sein.", oBD.Key, oBD.Owner))
		oIOp.ValutaDate = oUT.GetTransferDate(oBD.ValutaDate.Value, oRule.TransferValuta, blnVerkauf, False)

		' Export, journal, index, parent, import and target-booking links from the source are
		' cleared so the clone starts fresh; SourceID points back at oBD.
		oIOp.Transaction = oUT.Transaction
		oIOp.ExportDate = Nothing
		oIOp.ExportUser = Nothing
		oIOp.JournalDate = Nothing
		oIOp.JournalUser = Nothing
		oIOp.Index = Nothing
		oIOp.ParentID = Nothing
		oIOp.SourceID = oBD.Key
		oIOp.ImportbuchungsID = Nothing
		oIOp.SollBuchungsID = Nothing

		' The booking is saved on its own bulk object here, before the OPOS step below, which
		' needs the saved row.
		Using oRowObjBulk As New clRowObjectsBulk
			oIOp.SaveBulk(oRowObjBulk)
			colRows.AddRange(oRowObjBulk.Save(oDataBlock))
		End Using

		' OPOS relinking happens only for target bookings whose source had an OPOS ID and an OPOS
		' type or compensation type.
		If oTargetContract IsNot Nothing AndAlso IsNotEmpty(oBD.OposID) Then
			Dim oOldOposType = oBD.GetOposType(oDataBlock)
			Dim oOldOposCompensationType = oBD.GetOposCompensationType(oDataBlock)

			If oOldOposType IsNot Nothing OrElse oOldOposCompensationType IsNot Nothing Then
				oIOp.OposID = oBD.OposID
				' GetTargetOposID starts from the source's OPOS ID placed on the clone just
				' before, so the source ID is its input.
				oIOp.OposID = GetTargetOposID(oDataBlock, oIOp)

				If IsNotEmpty(oIOp.OposID) Then
					' A new target OPOS gets the source OPOS's currency, due date, lock state,
					' lock reason and usage type before it is saved.
					If oBD.OposID <> oIOp.OposID Then
						Dim oOldOp As New clOpos(oDataBlock, oBD.OposID, oBD.Owner)
						With New clOpos(oDataBlock, oIOp.OposID, oBD.Owner) With {
							.CurrencySelector = oOldOp.CurrencySelector,
							.DueDate = oOldOp.DueDate,
							.LockReason = oOldOp.LockReason,
							.Locked = oOldOp.Locked,
							.UsageType = oOldOp.UsageType
						}
							.Save(oDataBlock)
						End With
					End If
					' The booking is saved a second time so the stored row carries the OPOS ID
					' found above; this runs even when the ID is unchanged.
					oIOp.Save()
				End If
			End If
		End If

		' Holds the rows from the first bulk save; the later OPOS save adds nothing to this list.
		Return colRows
	End Function

#End Region 'Shared Methods

End Class
