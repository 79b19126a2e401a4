' Builds the data for moving fund contracts to a successor customer. GetAggregTransactions and
' CanAggregate decide which bookings of a source contract, up to the transition date, can be
' netted per account and currency. CreateTargetContract prepares an unsaved target contract,
' either empty or cloned from a source and scaled by the participant's share.
' GetOrCreateUebertragung reuses or creates the transfer record that links source and target.
' CombineContracts_int merges several source contracts into one new target: it checks the rules,
' then inside one database transaction saves the target and runs one sub-interaction per source,
' all sharing one transaction set number, and commits only at the end.
Imports Microsoft.VisualBasic.FileIO
Imports mimevel.common.Exceptions

Imports Block = eAgentur.clDataBlock

Partial Public Class clUebertragung
	Inherits clRowObjectsBase

#Region "Properties"

#End Region

#Region "functions and subs"

	#Region "Aggregation"

	''' <summary>
	''' Nets the contract's bookings per account and currency up to dUebergangVertrag, counting only
	''' accounts that the transfer type's rows in tidG2 flag with 1. A booking counts positive for
	''' its account column and negative for its counter account, so a 500 booking between two such
	''' accounts A and B yields +500 for A and -500 for B. Groups whose absolute sum is 0.001 or
	''' less are dropped, so a fully offset account produces no entry.
	''' </summary>
	Private Shared Function GetAggregTransactions(ByVal oDataBlock As clDataBlock,
												  ByVal oContract As clContract, ByVal strTransferType As String, ByVal dUebergangVertrag As Date) As clFondsTransactionCollection

		Dim oAggregTransactions As New clFondsTransactionCollection(oDataBlock)

		Dim lParams As New List(Of Data.Common.DbParameter)
		lParams.Add(DBLayer.NewParameter("owner", oContract.Owner))
		lParams.Add(DBLayer.NewParameter("contractno", oContract.VertragsNr))
		lParams.Add(DBLayer.NewParameter("transfertype", strTransferType))
		lParams.Add(DBLayer.NewParameter("date", dUebergangVertrag))

		Dim dtTemp As DataTable = oDataBlock.DataEngine.GetDataTableFromQuery(oDataBlock.DataEngine.ReplaceFieldAndTableIDs(<sql><![CDATA[
		 SELECT Currency, Kto, SUM(Betrag) AS Betrag, MAX(ID) AS ID FROM (
			 SELECT [fid60664] AS Currency, [fid60661] AS Kto,  [fid60004] AS Betrag, [fid60000] AS ID FROM [tid60]
		     WHERE [fid60620] = @contractno AND [fid60999] = @owner AND [fid60005] <= @date AND [fid60800] <= @date AND IsNull([fid60811], 0) = 0 AND [fid60661] IN (
				 SELECT [fidG2661] FROM [tidG2] WHERE [fidG2999] = [fid60999] AND [fidG266U] = @transfertype AND [fidG2804] = 1)
		             AND IsNull((SELECT [fid6M800] FROM [tid6M] WHERE [fid6M999] = [fid60999] AND [fid6M000] = [fid6066M]), 0) = 0
		     UNION ALL
		     SELECT [fid60664] AS Currency, [fid60008] AS Kto, -[fid60004] AS Betrag, [fid60000] AS ID FROM [tid60]
		     WHERE [fid60620] = @contractno AND [fid60999] = @owner AND [fid60005] <= @date AND [fid60800] <= @date AND IsNull([fid60811], 0) = 0 AND [fid60008] IN (
		         SELECT [fidG2661] FROM [tidG2] WHERE [fidG2999] = [fid60999] AND [fidG266U] = @transfertype AND [fidG2804] = 1)
		             AND IsNull((SELECT [fid6M800] FROM [tid6M] WHERE [fid6M999] = [fid60999] And [fid6M000] = [fid6066M]), 0) = 0
		 ) tmp GROUP BY Currency, Kto HAVING Abs(SUM(Betrag)) > 0.001
		 ]]></sql>.Value, enSqlFlags.None), True, lParams.ToArray)
		For Each dr As DataRow In dtTemp.Rows
			' MAX(ID) picks one real booking per group as a template: its row is loaded from table
			' 60, then Account, Value and Currency are replaced by the group's key and net sum, so
			' the other fields keep that single booking's values.
			Dim rd As clRowData = oDataBlock.QueryRow(New clRowIdentifier(dr("ID").ToString, oContract.Owner, "60"), False)
			Dim oBD As New clFondsTransaction_new(oDataBlock, rd)
			oBD.Account = MakeInt(dr("Kto"))
			oBD.Value = MakeDecimal(dr("Betrag"))
			oBD.Currency = MakeText(dr("Currency"))
			oAggregTransactions.Add(oBD)
		Next dr

		Return oAggregTransactions
	End Function

	''' <summary>
	''' A booking may be aggregated only when its rule allows aggregation, both its document and
	''' valuta dates are set and not after the transition date, it carries no nonzero foreign
	''' amount, and its open item has nothing left open.
	''' </summary>
	Private Shared Function CanAggregate(ByVal oDataBlock As clDataBlock,
										 ByVal oBD As clFondsTransaction_new, ByVal oRule As clFondsTransactionRule, ByVal dUebergangVertrag As Date) As Boolean

		If oRule Is Nothing OrElse Not oRule.Aggregated Then Return False
		' The date comparisons are guarded against Nothing here; a missing date still ends in
		' False at the explicit null check below.
		If oBD.DocumentDate IsNot Nothing AndAlso oBD.DocumentDate.Value > dUebergangVertrag Then Return False
		If oBD.ValutaDate IsNot Nothing AndAlso oBD.ValutaDate.Value > dUebergangVertrag Then Return False
		If oBD.ForeignValue IsNot Nothing AndAlso oBD.ForeignValue.Value <> 0 Then Return False
		If oBD.DocumentDate Is Nothing OrElse oBD.ValutaDate Is Nothing Then Return False
		' The open item is loaded by OposID and owner, so a booking whose item still has 0.01 open
		' stays an individual booking.
		Dim oOPOS As New clOpos(oDataBlock, oBD.OposID, oBD.Owner)
		If oOPOS.OpenAmount <> 0 Then Return False
		Return True
	End Function

	#End Region

	''' <summary>
	''' Builds, but does not save, the target contract for a successor. The new number comes from
	''' the default key for table 20 and strOwner. With a source contract the source row is cloned
	''' under that number and the amounts become oTP's share of the source values; without one the
	''' contract starts fresh and every amount is zero, so a caller can add totals itself.
	''' </summary>
	Friend Shared Function CreateTargetContract(ByVal oDataBlock As clDataBlock, ByVal oCustomer As clCustomer,
												ByVal oTransferType As clTransferType,
												ByVal dUebergangVertrag As Date, ByVal dUebergangErgebnis As Date, ByVal dUebergangEntnahme As Date,
												ByVal oTP As clTransferParticipant, ByVal strOwner As String, ByVal strBeNr As String,
												ByVal strShareType As String, ByVal bHREintrag As Boolean,
												Optional ByVal oSourceContract As clContract = Nothing) As clContract

		Dim strNewContractNo As String = oDataBlock.GetDefaultKey("20", strOwner)

		Dim oTarget As clContract

		' Initialisierung von oTarget
		If oSourceContract Is Nothing Then
			oTarget = New clContract(oDataBlock)
			oTarget.VertragsNr = strNewContractNo
			oTarget.Owner = strOwner
		Else
			oTarget = New clContract(oDataBlock, oSourceContract.Row.CloneForAddNew(strNewContractNo))
		End If

		' Felder die unabhängig vom Rechtsnachfolger befühlt werden
		oTarget.KundenNr = oCustomer.KundenNr
		oTarget.KuOwner = oCustomer.Owner
		oTarget.BetreuerNr = strBeNr
		oTarget.BeOwner = oCustomer.Owner

		' The sum insured is reset to zero even for a clone; CombineContracts_int adds up the
		' sources' sums afterwards.
		oTarget.Verssumme = 0
		' With no source the If short-circuits to zero before GetShare, so oTP is not consulted;
		' Beitrag and Agio are assigned through CDbl as Double values.
		oTarget.Beitrag = CDbl(If(oSourceContract Is Nothing, Decimal.Zero, oTP.GetShare(oSourceContract.GetFieldData("20004").ValueDecimal)))
		oTarget.Sonderzahlung = If(oSourceContract Is Nothing, Decimal.Zero, oTP.GetShare(oSourceContract.GetFieldData("20012").ValueDecimal))
		oTarget.Agio = CDbl(If(oSourceContract Is Nothing, Decimal.Zero, oTP.GetShare(oSourceContract.GetFieldData("20809").ValueDecimal)))
		oTarget.AgioerlassVP = If(oSourceContract Is Nothing, Decimal.Zero, oTP.GetShare(oSourceContract.GetFieldData("20833").ValueDecimal))
		oTarget.AgioerlassGS = If(oSourceContract Is Nothing, Decimal.Zero, oTP.GetShare(oSourceContract.GetFieldData("20835").ValueDecimal))

		oTarget.DateVertragsBeginn = dUebergangVertrag
		oTarget.DateErgebnisBeginn = dUebergangErgebnis
		oTarget.DateEntnahmeBeginn = dUebergangEntnahme

		'' get new transervaluestype (from transferType) and Erwerbsart

		oTarget.Herkunft = oTransferType.Key
		oTarget.Entgeltlichkeit = oTransferType.TransferPayType
		oTarget.ErwerbsArt = oTransferType.AcquisitionType
		oTarget.HREintrag = bHREintrag

		' An empty share type keeps whatever Beteiligungsart the clone or the new contract already
		' holds.
		If IsNotEmpty(strShareType) Then
			oTarget.Beteiligungsart = strShareType
		End If

		' These fields are cleared only when the field map knows them, so a cloned contract starts
		' without these values.
		If FieldMap.ContainsKey("206B2") Then oTarget.SetField("206B2", Nothing) ' Nominale Anteilssum Gesellschaft
		If FieldMap.ContainsKey("20813") Then oTarget.SetField("20813", Nothing)
		If FieldMap.ContainsKey("20814") Then oTarget.SetField("20814", Nothing)
		If FieldMap.ContainsKey("20816") Then oTarget.SetField("20816", Nothing)

		Return oTarget
	End Function

	''' <summary>
	''' Looks up transfer records for the same owner, source contract and target customer (owner and
	''' number). Any record of another type aborts with an exception naming that type, read from
	''' table 6U, even if a matching record also exists. A record of the same type is reused when
	''' its target contract number is empty or equals the target's, and its target, transaction,
	''' dates, target sum and quota are overwritten. If several match, the last one read wins; with
	''' none, a new record is built. Nothing is saved here.
	''' </summary>
	Private Shared Function GetOrCreateUebertragung(ByVal oDataBlock As clDataBlock, ByVal oContract As clContract, ByVal strType As String, ByVal nTrans As Integer,
													ByVal dUebergangVertrag As Date, ByVal dUebergangErgebnis As Date, ByVal dUebergangEntnahme As Date,
													ByVal oTargetContract As clContract, ByVal nZielSumme As Decimal, ByVal nQuote As Double) As clUebertragung

		' Auf Vorhandensein prüfen:
		Dim strTargetSQL As New clSQLQueryNew(enSqlFlags.None)
		strTargetSQL.From.Table = xtbl.UT.Table
		strTargetSQL.Where.AddSimplePart(xtbl.UT.Owner, oContract.Owner)
		strTargetSQL.Where.AddSimplePart(xtbl.UT.QuellVertragsNr, oContract.VertragsNr)
		strTargetSQL.Where.AddSimplePart(xtbl.UT.Vertrieb, oTargetContract.KuOwner)
		strTargetSQL.Where.AddSimplePart(xtbl.UT.ZielMgNr, oTargetContract.KundenNr)
		Dim nResult As clUebertragung = Nothing

		For Each oTargetRow As clRowData In From dr In oDataBlock.DataEngine.GetDataTableFromQuery(strTargetSQL.GetSQL, True).Rows.Cast(Of DataRow) _
										 Select New clRowData(dr)
			If Not oTargetRow.FieldData(xtbl.UT.Typ).ValueString.EqualsCI(strType) Then
				Dim oTransfertype As New clTransferType(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(oTargetRow.FieldData(xtbl.UT.Typ).ValueString, oContract.GetCustomer.Owner, "6U"), False))
				Throw New MimevelException(_TF("Zum Rechtsnachfolger {0} ist für den Vertrag {1}/{2} bereits ein Übertragungs-Datensatz mit dem Typ '{3}' ({4}) vorhanden!", oTargetContract.KundenNr, oContract.Owner, oContract.VertragsNr, oTransfertype.Key, oTransfertype.Description))
			Else
				If Not oTargetRow.FieldData(xtbl.UT.ZielVertragsNr).Empty Then
					If oTargetRow.FieldData(xtbl.UT.ZielVertragsNr).ValueString <> oTargetContract.VertragsNr Then
						Continue For
					End If

				End If
				nResult = New clUebertragung(oDataBlock, oTargetRow)
				nResult.ZielVertragsNr = oTargetContract.VertragsNr
				nResult.Transaction = nTrans

				nResult.VertragsUebergang = dUebergangVertrag
				nResult.ErgebnisUebergang = dUebergangErgebnis
				nResult.EntnahmeUebergang = dUebergangEntnahme

				nResult.ZielSumme = nZielSumme
				nResult.Quote = nQuote
			End If
		Next

		If nResult Is Nothing Then
			nResult = New clUebertragung(oDataBlock, oContract, strType, nTrans, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, oTargetContract, nZielSumme, nQuote)
		End If

		Return nResult

	End Function

	' ACHTUNG: Geänderte Version, welche mehrere Verträge auf 1 Neuen mappt!
	Private Shared Function CombineContracts_int(ByVal oTransferInteraction As clTransferContractInteraction) As Boolean
		' Each source contract is resolved once; the same array drives the duplicate check, the
		' rule check and the per-source runs.
		Dim oSources() As clContract = oTransferInteraction.TransferSources.Select(Function(oSource) oSource.GetContract()).ToArray

		For Each oSourceContract As clContract In oSources
			Dim nTransfers As Integer = 0
			' Check if the contract was already transfered
			If CheckContractIsAlreadyTransfered(oTransferInteraction.DataBlock, oSourceContract.Identifier) Then
				oTransferInteraction.Progress.AddError(_TF("Der Vetrag ""{0}"" vom Produkt ""{1}"" wurde bereits übertragen.", oSourceContract.Key, oSourceContract.Owner))
			End If
			If nTransfers > 0 Then
				Return False
			End If

		Next

		' InitCache runs before the rule check; CheckTransRulesAsync is waited on synchronously
		' through Result, and a failed check returns before any transaction begins.
		InitCache()

		If Not CheckTransRulesAsync(oTransferInteraction.DataBlock, oSources, oTransferInteraction.TransferType).Result Then Return False

		Try
			' Everything from here up to CommitTrans belongs to one database transaction, so the
			' target contract and all per-source transfers are committed together.
			oTransferInteraction.DataBlock.ExecLayer.BeginTrans()

			' One transaction set number is reserved for the whole merge, handed to each
			' sub-interaction as CombinedTransaction and stored as a set at the end.
			Dim nCombinedTransaction As Integer = clFondsTransactionSet.GetNextTransactionSetNumber(oTransferInteraction.DataBlock)

			Dim nFesteHaftung As Decimal = 0D
			Dim nFesteStimmen As Decimal = 0D

			Dim oSource As clTransferSource = oTransferInteraction.TransferSources(0)
			' The first source only supplies the participant and the target's owner; passing
			' Nothing as the source contract makes every amount start at zero, so the loop can sum
			' all sources, e.g. contributions of 100 and 250 give a target Beitrag of 350.
			Dim oTarget As clContract = CreateTargetContract(oTransferInteraction.DataBlock, oTransferInteraction.TargetCustomer, oTransferInteraction.TransferType, oTransferInteraction.Transition.Value, oTransferInteraction.TransitionResult.Value, oTransferInteraction.TransitionWithdrawal.Value, oSource, oSource.Owner, oTransferInteraction.AgentID, oTransferInteraction.ShareType, oTransferInteraction.CommercialRegisterEntry, Nothing)
			For Each oSource In oTransferInteraction.TransferSources
				Dim oSourceContract As clContract = oSource.GetContract()
				oTarget.Verssumme += oSourceContract.Verssumme
				oTarget.Beitrag += oSourceContract.Beitrag
				oTarget.Sonderzahlung = MakeDecimal(oTarget.Sonderzahlung) + MakeDecimal(oSourceContract.Sonderzahlung)
				oTarget.Agio += oSourceContract.Agio
				oTarget.AgioerlassVP = MakeDecimal(oTarget.AgioerlassVP) + MakeDecimal(oSourceContract.AgioerlassVP)
				oTarget.AgioerlassGS = MakeDecimal(oTarget.AgioerlassGS) + MakeDecimal(oSourceContract.AgioerlassGS)
				' Only positive liabilities and set fixed votes are summed: liabilities of 1000
				' and 0 give 1000, and votes of Nothing and 5 give 5.
				If oSource.Liability > 0 Then
					nFesteHaftung += oSource.Liability
				End If
				If oSourceContract.FesteStimmen IsNot Nothing Then
					nFesteStimmen += oSourceContract.FesteStimmen.Value
				End If
			Next
			' A total of zero leaves the target's field as created instead of writing 0.
			If nFesteHaftung <> 0 Then oTarget.FesteHaftung = nFesteHaftung
			If nFesteStimmen <> 0 Then oTarget.FesteStimmen = nFesteStimmen
			' Built after the loop, so the single transfer target shared by all sub-interactions
			' carries the combined sum insured of every source.
			Dim oTargetTarget As New clTransferTarget(oTransferInteraction.TargetCustomer.Address, oTransferInteraction.TargetCustomer, MakeDecimal(oTarget.Verssumme), Nothing)
			Dim oSession As New clDataBlock.clSaveSession(oTarget.Identifier, oTransferInteraction.TransferCase)
			' The target is saved before the per-source runs, which receive it as TargetContract
			' and so book onto the saved contract.
			oTarget.Save(oTransferInteraction.DataBlock, Nothing, oSession)
			For Each oContract As clContract In oSources
				' Each source gets its own interaction with a one-step sub-progress, copying the
				' status, dates, case and options of the outer one; the Using block disposes it
				' after Run.
				Dim oTaskInteraction As New clTransferContractInteraction(oTransferInteraction.Progress.SubProgress(1, _TF("Beende Vertrag {0}", oContract.Key)), New clRowIdentifier(oTransferInteraction.TransferType.Key, xtbl.UA.Table)) With {
							.DataBlock = oTransferInteraction.DataBlock,
							.SourceContract = oContract,
							.NewStatus = oTransferInteraction.NewStatus,
							.Transition = oTransferInteraction.Transition,
							.TransitionResult = oTransferInteraction.TransitionResult,
							.TransitionWithdrawal = oTransferInteraction.TransitionWithdrawal,
							.TransferCase = oTransferInteraction.TransferCase,
							.AdditionalData = oTransferInteraction.AdditionalData,
							.TransferTargets = New Generic.List(Of clTransferTarget) From {oTargetTarget},
							.ShareType = oTransferInteraction.ShareType,
							.CommercialRegisterEntry = oTransferInteraction.CommercialRegisterEntry,
							.OnlyOpos = oTransferInteraction.OnlyOpos,
							.TargetContract = oTarget,
							.CombinedTransaction = nCombinedTransaction
							}
				Using oTaskInteraction
					oTaskInteraction.Run()
					If oTaskInteraction.Progress.Success IsNot Nothing Then
						If oTaskInteraction.Progress.Success.Value = False Then
							oTransferInteraction.DataBlock.ExecLayer.RollbackTrans()
						End If
					Else
						' A run that leaves Success unset counts as a failure: the whole
						' transaction is rolled back and the merge returns False.
						oTransferInteraction.DataBlock.ExecLayer.RollbackTrans()
						Return False
					End If
				End Using
			Next

			' The set number is stored with the target's owner inside the same transaction, just
			' before the commit.
			clFondsTransactionSet.StoreTransactionSet(oTransferInteraction.DataBlock, nCombinedTransaction, 16, oTarget.Owner)
			oTransferInteraction.DataBlock.ExecLayer.CommitTrans()
			Return True
		Catch ex As Exception
			' Any exception inside the Try is logged on the progress, the transaction is rolled
			' back and False is returned.
			oTransferInteraction.Progress.AddException(ex)
			oTransferInteraction.Progress.AddError(_T(""))
			oTransferInteraction.DataBlock.ExecLayer.RollbackTrans()
			Return False
		End Try
	End Function

#End Region

End Class
