Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports System.ComponentModel

Partial Public Class clBankAccountUsage
	Inherits clRowObjectsBase

#Region "Constants for accessing the column/field names"

	''' <summary>
	''' Table ID used by the base class to tie this row object to table "19"; the FieldID attributes
	''' below all start with the same prefix.
	''' </summary>
	Public Overrides ReadOnly Property TableID As String
		Get
			Return "19"
		End Get
	End Property

#End Region

#Region "Constructors"

	Public Sub New()
		MyBase.New()

	End Sub

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)

	End Sub

	Public Sub New(oDataBlock As clDataBlock, ri As clRowIdentifier)
		' Loads the row for ri through the data block before handing it to the base class, so this
		' overload gives an object backed by an existing row.
		MyBase.New(oDataBlock, oDataBlock.GetRow(ri, True, False))
	End Sub

	Public Sub New(oDataBlock As clDataBlock, rd As clRowData)
		MyBase.New(oDataBlock, rd)
	End Sub

#End Region

#Region "Properties"
	<FieldID("19610")> Public Property KundenNr As String
	<FieldID("19620")> Public Property VertragsNr As String
	<FieldID("19720")> Public Property Produkt As String
	<FieldID("196B2")> Public Property KontoVerbindung As String
	<FieldID("19800")> Public Property Zweck As Integer
	<FieldID("19801")> Public Property Sperrgrund As String
	<FieldID("19802")> Public Property Quote As Decimal?
	''' <summary>
	''' Raw nullable column behind QuoteTyp; the enum property below reads and writes only through
	''' this one.
	''' </summary>
	<FieldID("19803")> Public Property QuoteTypIntNullable As Integer?
	''' <summary>
	''' Not bound to a field itself; the getter converts the stored nullable integer with MakeInt
	''' and casts it to enQuoteType, and the setter stores the enum back as a nullable integer.
	''' </summary>
	Public Property QuoteTyp As enQuoteType
		Get
			Dim nValue As Integer = MakeInt(QuoteTypIntNullable)
			Return CType(nValue, enQuoteType)
		End Get
		Set(value As enQuoteType)
			QuoteTypIntNullable = MakeIntNullable(value)
		End Set
	End Property
	<FieldID("19804")> Public Property Currency As String
	<FieldID("19812")> Public Property Correspondent As String
	<FieldID("19805")> Public Property Verwendungszweck As String
	<FieldID("19806")> Public Property ValidFrom As Date
	<FieldID("19807")> Public Property ValidUntil As Date
	<FieldID("19808")> Public Property CostCalculationType As Integer?
	<FieldID("19809")> Public Property DebitType As String
	<FieldID("19810")> Public Property MandateReference As String
	<FieldID("19811")> Public Property MandateSigned As Date?

#End Region

#Region "SELECT helpers"

	''' <summary>
	''' Builds a query on the ZK table left-joined with KV, so returned rows can already carry bank
	''' account fields such as B2000, which CheckBankAccountFromBankAccountUsage then reuses instead
	''' of loading the account again.
	''' </summary>
	Friend Shared Function GetBankaccountUsagesWithoutRestriction(oDataBlock As clDataBlock, oOposTrans As clOposTransaction) As List(Of clRowData)
		Dim oQuery As New clSQLQueryNew(eAgentur.xtbl.ZK.Table, enSqlFlags.None)
		oQuery.From.AddTable(eAgentur.xtbl.KV.Table, JOIN_TYPE.LEFT_JOIN)

		' Restricts to the default owner of the KU table and to rows whose 19720 field matches the
		' transaction owner.
		oQuery.Where.AddSimplePart("19999", eAgentur.xtbl.KU.Table.DefaultOwner())
		oQuery.Where.AddSimplePart("19720", oOposTrans.Owner)

		' Customer level: 19610 matches BeteiligungsNr and both target fields are empty; 19620 is
		' not filtered, so rows at contract level for that customer come back too.
		If IsNotEmpty(oOposTrans.BeteiligungsNr) AndAlso IsEmpty(oOposTrans.TargetID) AndAlso IsEmpty(oOposTrans.TargetOwner) Then
			oQuery.Where.AddSimplePart("19610", oOposTrans.BeteiligungsNr)
			oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("1966W"))
			oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("1976W"))

		ElseIf IsEmpty(oOposTrans.BeteiligungsNr) AndAlso IsNotEmpty(oOposTrans.TargetID) AndAlso IsNotEmpty(oOposTrans.TargetOwner) Then
			' Target level: customer and contract fields must be empty, and the rows must match
			' both TargetID and TargetOwner.
			oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("19610"))
			oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("19620"))
			oQuery.Where.AddSimplePart("1966W", oOposTrans.TargetID)
			oQuery.Where.AddSimplePart("1976W", oOposTrans.TargetOwner)

		Else
			' Any other mix, for example both BeteiligungsNr and TargetID filled, yields an empty
			' list without querying.
			Return New List(Of clRowData)
		End If

		Return oQuery.GetRowDataList(oDataBlock)
	End Function

	''' <summary>
	''' Called when no usage rows exist; it records on oError why no account could be used, choosing
	''' the link that points the user to the table where data is missing.
	''' </summary>
	Friend Shared Function CheckBankAccountExist(oDataBlock As clDataBlock, oOposTrans As clOposTransaction, oError As clMassError(Of clOposTransaction)) As Boolean
		Dim nNoErrors As Boolean = True

		Dim oQuery As New clSQLQueryNew(eAgentur.xtbl.KV.Table, enSqlFlags.None)
		' Queries the KV table with all of its fields, inner-joined with AD; later branches add
		' joins and filters depending on the transaction.
		oQuery.Fields.AddRange(eAgentur.xtbl.KV.Table.Fields)

		oQuery.From.AddTable(eAgentur.xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)

		' Default error link is the dummy link for table "19"; the target branch may replace it
		' depending on the target's table.
		Dim oErrorLink As clRowIdentifier = clSollTransactionSet.GetDummyLinkId("19")
		If IsNotEmpty(oOposTrans.BeteiligungsNr) Then
			oError.Invalid(oOposTrans, _T("", Nothing), oErrorLink)
			nNoErrors = False

			' With a customer number the accounts are reached through the KU table and filtered on
			' field 10000.
			oQuery.From.AddTable(eAgentur.xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)

			oQuery.Where.AddSimplePart("10000", oOposTrans.BeteiligungsNr)
		ElseIf IsNotEmpty(oOposTrans.TargetID) Then
			' The target must exist as a row of table "6W" with TargetID and TargetOwner;
			' otherwise an entry is recorded and the check ends.
			If Not oDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(oOposTrans.TargetID, oOposTrans.TargetOwner, "6W")) Then
				oError.Invalid(oOposTrans, _T("", Nothing))
				Return False
			End If

			Dim oAccTargetId As clRowIdentifier = oOposTrans.Target

			' Target table "B0" links errors to the dummy link of "B2", table "50" to that of
			' "31"; any other table keeps the link of "19".
			Select Case oAccTargetId.TableID
				Case "B0"
					oErrorLink = clSollTransactionSet.GetDummyLinkId("B2")

				Case "50"
					oErrorLink = clSollTransactionSet.GetDummyLinkId("31")

			End Select

			oError.Invalid(oOposTrans, _T("Für das Buchhaltungsziel '{0}' sind keine Zweck-Bankverbindungen hinterlegt.", oOposTrans.TargetID), oErrorLink)
			nNoErrors = False

			' An empty target identifier cannot be used to filter, so an entry asks the user to
			' check the accounting target.
			If oAccTargetId Is Nothing OrElse oAccTargetId.IsEmpty() Then
				oError.Invalid(oOposTrans, _TF("Der Zieldatensatz vom Buchhaltungsziel '{0}' ist ungültig. Bitte überprüfen Sie das Buchhaltungsziel.", oOposTrans.TargetID))

				Return False
			End If

			oQuery.Where.AddSimplePart(oAccTargetId)

			' Chooses the join that connects the target table to the accounts: KU for table "10",
			' BE for table "50"; other tables get no extra join.
			Select Case oAccTargetId.TableID
				Case "10"
					oQuery.From.AddTable(eAgentur.xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
				Case "50"
					oQuery.From.AddTable(eAgentur.xtbl.BE.Table, JOIN_TYPE.INNER_JOIN)
			End Select
		Else
			' Neither a customer number nor a target ID: an entry links to the dummy link of "B2".
			oError.Invalid(oOposTrans, _T("Für den Buchhaltungsmandanten '{0}' können keine Kontoverbindungen gefunden werden.", oOposTrans.Owner), clSollTransactionSet.GetDummyLinkId("B2"))
			Return False
		End If

		' Only the row count is used: zero rows links the entry to the dummy link of "B2",
		' otherwise to the link chosen above.
		Dim nRows As Integer = oQuery.GetRowDataList(oDataBlock).Count
		If nRows = 0 Then
			oError.Invalid(oOposTrans, _T("", Nothing), clSollTransactionSet.GetDummyLinkId("B2"))
		Else
			oError.Invalid(oOposTrans, _T("", Nothing), oErrorLink)
		End If
		Return False
	End Function

	''' <summary>
	''' Validates the usages for one transaction against the given due date and the usage type of
	''' oOpos; exactly one of VertragsNr and the pair TargetID/TargetOwner must be filled, every
	''' other mix records an entry.
	''' </summary>
	Friend Shared Function CheckExistingBankAccountsAndUsages(oDataBlock As clDataBlock, oOpos As clOpos, oOposTrans As clOposTransaction, dDueDate As Date, oError As clMassError(Of clOposTransaction)) As Boolean
		Dim nNoErrors As Boolean = True

		If (IsNotEmpty(oOposTrans.VertragsNr) AndAlso IsEmpty(oOposTrans.TargetID) AndAlso IsEmpty(oOposTrans.TargetOwner)) _
		OrElse (IsEmpty(oOposTrans.VertragsNr) AndAlso IsNotEmpty(oOposTrans.TargetID) AndAlso IsNotEmpty(oOposTrans.TargetOwner)) Then

			Dim aoBankAccounts As List(Of clRowData) = GetBankaccountUsagesWithoutRestriction(oDataBlock, oOposTrans)

			' Es sind noch keine Zweckkonten erstellt worden.
			If aoBankAccounts.Count = 0 Then
				' No usage rows at all, so CheckBankAccountExist records why; its own result is
				' not used here.
				CheckBankAccountExist(oDataBlock, oOposTrans, oError)

				Return False
			End If

			' Selektion im Sollstellungsdialog ist bereits begrenzt
			oError.Invalid(oOposTrans, _T("", Nothing), clSollTransactionSet.GetDummyLinkId("19"))
			nNoErrors = False

			' Both flags are set together for each usage row without a contract number, and
			' oErrorVertrag keeps only the first such row, so the final entry links to that one.
			Dim bErrBeteiligung As Boolean = False
			Dim bErrVertrag As Boolean = False
			Dim oErrorVertrag As clRowIdentifier = Nothing
			For Each oBankAccount As clRowData In aoBankAccounts

				' Each row is fully checked and records its own entries; the returned value is not
				' used in this loop.
				CheckBankAccountAndUsage(oDataBlock, oBankAccount, oOpos.UsageType.Value, dDueDate, oOposTrans, oError)

				' Wenn alle vertraglichen Zweckkonten nicht in Frage kommen,
				' dann muss für die Beteiligungsbezogene Kontoverbindung ein Fehler ausgegeben werden.
				If IsEmpty(oBankAccount.FieldData("19620", Nothing).ValueString) Then
					If Not bErrVertrag Then
						bErrVertrag = True
						oErrorVertrag = oBankAccount.Identifier
					End If
					If Not bErrBeteiligung Then
						bErrBeteiligung = True
					End If
				End If
			Next

			' At least one row at customer level was found among the rows; the entry is linked to
			' the first such row found in the loop.
			If bErrBeteiligung Then
				If bErrVertrag Then
					oError.Invalid(oOposTrans, _TF("Die Zweck-Bankverbindung auf der Beteiligungsebene kann nicht verwendet werden."), _TF("Grund: Auf der Vertragsebene wurde mindestens ein Zweckkonto hinterlegt."), oErrorVertrag)
					nNoErrors = False
				End If
			End If

		ElseIf (IsNotEmpty(oOposTrans.VertragsNr) AndAlso IsNotEmpty(oOposTrans.TargetID) AndAlso IsNotEmpty(oOposTrans.TargetOwner)) Then
			' Dies ist ungültig
			oError.Invalid(oOposTrans, _T("", Nothing))
			' A contract number together with a target is a combination this method rejects.
			nNoErrors = False
		Else
			' Dies muss verhindert werden
			oError.Invalid(oOposTrans, _T("", Nothing))
			nNoErrors = False
		End If

		Return nNoErrors
	End Function

	''' <summary>
	''' Generic so that the same checks can be used for transaction types other than
	''' clOposTransaction.
	''' </summary>
	Private Shared Function CheckBankAccountFromBankAccountUsage(Of T)(oDataBlock As clDataBlock, oBankAccountUsage As clRowData, oOposTrans As T, oError As clMassError(Of T)) As Boolean
		Dim oBankAccount As clRowData = oBankAccountUsage
		' A row from the KV join already holds B2000 and is checked directly; otherwise the KV row
		' is loaded by the key in 196B2.
		If Not oBankAccount.Fields.Contains(mdGlobals.FieldMap.Item("B2000")) Then
			oBankAccount = oDataBlock.QueryRow(New clRowIdentifier(oBankAccountUsage.FieldData("196B2", Nothing).ValueString, eAgentur.xtbl.KV.Table), False)
		End If

		Return CheckBankAccount(oDataBlock, oBankAccount, oOposTrans, oError)
	End Function


	''' <summary>
	''' Checks the bank account row itself: account data present, IBAN valid or account number and
	''' bank code present, approval and block reason; each problem is recorded on oError, linked to
	''' the account row.
	''' </summary>
	Friend Shared Function CheckBankAccount(Of T)(oDataBlock As clDataBlock, oBankAccountRow As clRowData, oOposTrans As T, oError As clMassError(Of T)) As Boolean
		Dim nNoErrors As Boolean = True

		' Link to the account row built from its key B2000 and owner B2999 in table "B2".
		Dim oLink As New clRowIdentifier(oBankAccountRow.FieldData("B2000", Nothing).ValueString, oBankAccountRow.FieldData("B2999", Nothing).ValueString, "B2")

		Dim sDetails As String = ""

		' When B2802, B2805 and B2804 are all empty there is nothing to validate, so after one
		' entry the GoTo skips straight to the approval and block checks.
		If oBankAccountRow.FieldData("B2802", Nothing).Empty Then
			If oBankAccountRow.FieldData("B2805", Nothing).Empty Then
				If oBankAccountRow.FieldData("B2804", Nothing).Empty Then
					sDetails = _TF("Für folgenden Kontoinhaber: '{0}', welcher am '{1}' erfasst wurde.", oBankAccountRow.FieldData("B2800", Nothing).ValueString, oBankAccountRow.FieldData("B2903", Nothing).ValueString)
					oError.Invalid(oOposTrans, _TF("Bei der Kontoverbindung wurden keine Kontodaten hinterlegt."), sDetails, oLink)
					nNoErrors = False

					' Die weiteren Prüfungen der Kontodaten sind überflüssig
					GoTo CheckApproval
				End If
			End If
		End If

		' An IBAN takes precedence: when B2802 is filled only the IBAN checksum is validated and
		' the other number fields are not looked at.
		If Not oBankAccountRow.FieldData("B2802", Nothing).Empty Then
			sDetails = _TF("Für folgendes Konto - IBAN: '{0}'  BIC: '{1}'", oBankAccountRow.FieldData("B2802", Nothing).ValueString, oBankAccountRow.FieldData("B2801", Nothing).ValueString)
			If Not garveLin.Net.BankTools.clBanks.CheckIBAN(oBankAccountRow.FieldData("B2802", Nothing).ValueString) Then
				oError.Invalid(oOposTrans, _TF("Die IBAN der Personen-Bankverbindung ist fehlerhaft."), sDetails, oLink)
				nNoErrors = False
			End If

		ElseIf oBankAccountRow.FieldData("B2805", Nothing).Empty Then
			If Not oBankAccountRow.FieldData("B2804", Nothing).Empty Then
				sDetails = _TF("Für folgendes Konto - BLZ: '{0}', welches am '{1}' erfasst wurde.", oBankAccountRow.FieldData("B2804", Nothing).ValueString, oBankAccountRow.FieldData("B2903", Nothing).ValueString)
			ElseIf Not oBankAccountRow.FieldData("B2801", Nothing).Empty Then
				sDetails = _TF("Für folgendes Konto - BIC: '{0}', welches am '{1}' erfasst wurde.", oBankAccountRow.FieldData("B2801", Nothing).ValueString, oBankAccountRow.FieldData("B2903", Nothing).ValueString)
			Else
				sDetails = _TF("Für ein Konto, welches am '{0}' erfasst wurde.", oBankAccountRow.FieldData("B2903", Nothing).ValueString)
			End If
			oError.Invalid(oOposTrans, _TF("Die Kontonummer der Personen-Bankverbindung ist nicht hinterlegt."), sDetails, oLink)
			nNoErrors = False
		ElseIf oBankAccountRow.FieldData("B2804", Nothing).Empty Then
			If oBankAccountRow.FieldData("B2801", Nothing).Empty Then
				sDetails = _TF("Für folgendes Konto - KontoNr: '{0}', welches am '{1}' erfasst wurde.", oBankAccountRow.FieldData("B2805", Nothing).ValueString, oBankAccountRow.FieldData("B2903", Nothing).ValueString)
				oError.Invalid(oOposTrans, _TF("Die Bankleitzahl der Personen-Bankverbindung ist nicht hinterlegt."), sDetails, oLink)
				nNoErrors = False
			End If
		End If

' Reached in order or through the GoTo above; sDetails may still be empty at this point.
CheckApproval:
		' With the second-set-of-eyes setting on, an account without an approval date in B2910
		' gets an entry.
		If Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
			If Not oBankAccountRow.FieldData("B2910", Nothing).ValueDateNullable.HasValue Then
				oError.Invalid(oOposTrans, _T("", Nothing), sDetails, oLink)
			End If
		End If

		' A non-empty lookup description for the code in B2808 means the account is blocked; an
		' empty or unknown code gives no description and no entry.
		Dim sDescription As String = LookupList.GetDescription("KontoSperrgrund", oBankAccountRow.FieldData("B2808", Nothing).ValueString)
		If IsNotEmpty(sDescription) Then
			oError.Invalid(oOposTrans, _TF("Die Personen-Bankverbindung ist gesperrt. Sperrgrund: '{0}'", sDescription), sDetails, oLink)
			nNoErrors = False
		End If

		Return nNoErrors
	End Function
	''' <summary>
	''' Checks one usage row against the due date and the usage bit, then its approval, block and
	''' linked account; a failed date window, a missing account key or a failed account check end
	''' the method at once with False.
	''' </summary>
	Public Shared Function CheckBankAccountAndUsage(Of T)(oDataBlock As clDataBlock, ByVal oBankAccountUsage As clRowData, ByVal nUsageType As Integer, ByVal dDueDate As Date, ByVal oOposTrans As T, ByVal oError As clMassError(Of T)) As Boolean
		Dim nNoErrors As Boolean = True

		Dim sDetails As String = ""

		Dim oLink As clRowIdentifier = oBankAccountUsage.Identifier

		' Details for the entries show field 19805 if it is filled; otherwise they list the lookup
		' descriptions of all usage bits set in field 19800.
		If IsNotEmpty(oBankAccountUsage.FieldData("19805", Nothing).ValueString) Then
			sDetails = _TF("Zweckkonto wurde erstellt am: '{0}' und Zahlungstext: {1}", oBankAccountUsage.FieldData("19903", Nothing).ValueString, oBankAccountUsage.FieldData("19805", Nothing).ValueString)
		Else
			Dim nUsageBit As Integer = oBankAccountUsage.FieldData("19800", Nothing).ValueInteger
			Dim aoAvailableUsage As New List(Of String)

			For Each kvp In LookupList.GetList("KontoZweck", False, "")
				' Keys of the KontoZweck lookup are parsed as bit numbers; a key that is not an
				' integer makes Integer.Parse throw.
				Dim n As Integer = Integer.Parse(kvp.Key)
				If IsBitSet(nUsageBit, n) Then
					aoAvailableUsage.Add(LookupList.GetDescription("KontoZweck", n))
				End If
			Next

			sDetails = _TF("Zweckkonto wurde erstellt am: '{0}' und Verwendungszweck(e): {1}", oBankAccountUsage.FieldData("19903", Nothing).ValueString, String.Join(", ", aoAvailableUsage))
		End If

		' The usage is rejected when the due date lies after ValidUntil (19807) or before
		' ValidFrom (19806); Date.MinValue counts as no limit, and a due date equal to either
		' limit passes because both tests are strict.
		If ((oBankAccountUsage.FieldData("19807", Nothing).ValueDateNullable.HasValue AndAlso dDueDate > oBankAccountUsage.FieldData("19807", Nothing).ValueDate AndAlso oBankAccountUsage.FieldData("19807", Nothing).ValueDate > Date.MinValue) _
		 OrElse (oBankAccountUsage.FieldData("19806", Nothing).ValueDateNullable.HasValue AndAlso dDueDate < oBankAccountUsage.FieldData("19806", Nothing).ValueDate AndAlso oBankAccountUsage.FieldData("19806", Nothing).ValueDate > Date.MinValue)) Then

			oError.Invalid(oOposTrans, _T("", Nothing), sDetails, oLink)
			Return False
		Else
			' The usage type must be one of the bits in field 19800; this entry links to the dummy
			' link of "19" rather than to the row.
			If Not IsBitSet(oBankAccountUsage.FieldData("19800", Nothing).ValueInteger, nUsageType) Then
				oError.Invalid(oOposTrans, _T("", Nothing), sDetails, clSollTransactionSet.GetDummyLinkId("19"))
				nNoErrors = False
			End If
		End If

		If Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
			If Not oBankAccountUsage.FieldData("19910", Nothing).ValueDateNullable.HasValue Then
				oError.Invalid(oOposTrans, _T("", Nothing), sDetails, oLink)
				nNoErrors = False
			End If
		End If

		' Kontoverbindung gesperrt
		Dim sDescription As String = LookupList.GetDescription("KontoSperrgrund", oBankAccountUsage.FieldData("19801", Nothing).ValueString)
		If IsNotEmpty(sDescription) Then
			oError.Invalid(oOposTrans, _TF("Die Zweck-Bankverbindung ist gesperrt. Sperrgrund: '{0}'", sDescription), sDetails, oLink)
			nNoErrors = False
		End If

		' Liegt die Kontoverbindung tatsächlich vor
		If IsEmpty(oBankAccountUsage.FieldData("196B2", Nothing).ValueString) Then
			oError.Invalid(oOposTrans, _T("", Nothing), sDetails, oLink)
			Return False
		Else
			' Runs CheckBankAccount on the linked account, which records its own entries; a
			' failure there ends this method with False.
			If Not CheckBankAccountFromBankAccountUsage(oDataBlock, oBankAccountUsage, oOposTrans, oError) Then
				Return False
			End If
		End If

		Return nNoErrors
	End Function
#End Region

#Region "Public 'static' or 'shared' methods"

	''' <summary>
	''' Returns the usages to apply for a transaction, as rows or as objects built in memory; an
	''' empty list means none was found, and oError is written only on the route for an accounting
	''' target of an unsupported table.
	''' </summary>
	Public Shared Function GetBankAccountUsage(oDataBlock As clDataBlock, nUsageBitNo As Integer, dDue As Date, oOposTrans As clOposTransaction, Optional oError As clMassError(Of clOposTransaction) = Nothing) As List(Of clBankAccountUsage)
		Dim aoBankAccountUsages As New List(Of clBankAccountUsage)

		' This route covers a customer number, or a target whose table is neither "50" nor "24";
		' targets of those two tables go to the next branch.
		If IsNotEmpty(oOposTrans.BeteiligungsNr) OrElse (oOposTrans.Target IsNot Nothing AndAlso oOposTrans.Target.TableID <> "50" AndAlso oOposTrans.Target.TableID <> "24") Then

			If mdGlobals.Settings.DBProps.UseNewBankAccountUsage.Value Then

				' A Static local is built once on first use and then reused for all later calls of
				' this shared method.
				Static sSQL As String =
					<sql>
												SELECT *
												FROM dbo.GetZweckkontenWithTarget(@CustomerNo, @Owner, @UsageBitNo, @DueDate, @Product, @ContractNo, @AccountingTargetNo, @AccountingTargetOwner)
												ORDER BY IsNull(ZK_QuoteTyp, 0), ZK_Quote
										  </sql>.Value
				' Optional values that are empty are passed as DBNull; rows come back ordered by
				' quote type, with a null type sorted as 0, then by quote.
				Dim oDT As DataTable = oDataBlock.GetDataEngine().GetDataTableFromQuery(sSQL, True, {mdGlobals.DBLayer.NewParameter("@CustomerNo", If(IsNotEmpty(oOposTrans.BeteiligungsNr), CObj(oOposTrans.BeteiligungsNr), DBNull.Value)),
																									  mdGlobals.DBLayer.NewParameter("@Owner", xtbl.KU.Table.DefaultOwner()),
																									  mdGlobals.DBLayer.NewParameter("@UsageBitNo", nUsageBitNo),
																									  mdGlobals.DBLayer.NewParameter("@DueDate", dDue),
																									  mdGlobals.DBLayer.NewParameter("@Product", MakeText(oOposTrans.Owner)),
																									  mdGlobals.DBLayer.NewParameter("@ContractNo", If(IsNotEmpty(oOposTrans.VertragsNr), CObj(oOposTrans.VertragsNr), DBNull.Value)),
																									  mdGlobals.DBLayer.NewParameter("@AccountingTargetNo", If(IsNotEmpty(oOposTrans.TargetID), CObj(oOposTrans.TargetID), DBNull.Value)),
																									  mdGlobals.DBLayer.NewParameter("@AccountingTargetOwner", If(IsNotEmpty(oOposTrans.TargetOwner), CObj(oOposTrans.TargetOwner), DBNull.Value))}, -1)
				If oDT IsNot Nothing Then
					If oDT.Rows.Count > 0 Then
						For Each dr As DataRow In oDT.Rows
							Dim oBankAccount As New clBankAccountUsage(oDataBlock, New clRowData(dr))
							aoBankAccountUsages.Add(oBankAccount)
						Next
					End If
				End If
			ElseIf IsNotEmpty(oOposTrans.VertragsNr) Then
				' Without the new lookup, a contract number makes the method build one usage in
				' memory from the contract's own account fields instead of reading usage rows.
				Dim oContract As New clContract(oDataBlock, oOposTrans.VertragsNr, oOposTrans.Owner)

				' Es ist kein Zweckkonto hinterlegt, es wird daher die 
				' Kontoverbindung des Vertrages verwendet (Einzahlungsbeteiligungs) ?
				Dim oBankAccount As New clBankAccountUsage(oDataBlock)
				oBankAccount.KundenNr = oContract.KundenNr
				oBankAccount.Produkt = oContract.Owner
				oBankAccount.VertragsNr = oContract.VertragsNr
				oBankAccount.Zweck = 0

				Dim sKontoverbindung As String = String.Empty
				Dim sZahlschein As String = String.Empty
				Dim sQR As String = String.Empty

				' Each contract field is read only if it exists in the field map; 20813 and 20814
				' fall back to the general account 206B2 through Coalesce.
				If mdGlobals.FieldMap.ContainsKey("206B2") Then sKontoverbindung = mdTypes.MakeText(oContract.GetField("206B2", Nothing))
				If mdGlobals.FieldMap.ContainsKey("20813") Then sZahlschein = Coalesce(Of String)(mdTypes.MakeText(oContract.GetField("20813", Nothing)), sKontoverbindung)
				If mdGlobals.FieldMap.ContainsKey("20814") Then sQR = Coalesce(Of String)(mdTypes.MakeText(oContract.GetField("20814", Nothing)), sKontoverbindung)

				' The range of the requested bit picks the account: bits 0 to 7 take the general
				' account, 8 to 15 the 20813 account, 16 to 23 the 20814 account; any other bit
				' sets none of them.
				If Between(nUsageBitNo, 0, 7) Then oBankAccount.KontoVerbindung = sKontoverbindung
				If Between(nUsageBitNo, 8, 15) Then oBankAccount.KontoVerbindung = sZahlschein ' ZE wird als KeyCode 8 mitgeliefert.
				If Between(nUsageBitNo, 16, 23) Then oBankAccount.KontoVerbindung = sQR

				' Adds one bit for every account that equals the chosen one. Example: bit 3 with
				' all three accounts equal gives 2^3 + 2^8 + 2^16 = 8 + 256 + 65536 = 65800; bit
				' 10 with only the general and 20813 accounts equal gives 2^0 + 2^10 = 1025.
				If oBankAccount.KontoVerbindung = sKontoverbindung Then
					oBankAccount.Zweck += CInt(2 ^ If(Between(nUsageBitNo, 0, 7), nUsageBitNo, 0))
				End If

				If oBankAccount.KontoVerbindung = sZahlschein Then
					oBankAccount.Zweck += CInt(2 ^ If(Between(nUsageBitNo, 8, 15), nUsageBitNo, 8))
				End If

				If oBankAccount.KontoVerbindung = sQR Then
					oBankAccount.Zweck += CInt(2 ^ If(Between(nUsageBitNo, 16, 23), nUsageBitNo, 16))
				End If

				' Called after all properties are set and before Row is written directly below.
				oBankAccount.FillRowFromProperties()

				If mdGlobals.Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
					' Copies the approval fields B2910 and B2911 of the account into 19910 and
					' 19911, which CheckBankAccountAndUsage reads under the same setting.
					Dim oBankaccountLight As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oBankAccount.KontoVerbindung, eAgentur.xtbl.KV.Table), False)
					oBankAccount.Row.SetFieldData("19910", oBankaccountLight.FieldData("B2910", Nothing), False)
					oBankAccount.Row.SetFieldData("19911", oBankaccountLight.FieldData("B2911", Nothing), False)
				End If

				aoBankAccountUsages.Add(oBankAccount)
			Else
				' Built once on first call, so the join chosen by UseNewAddresses at that moment
				' stays in effect for later calls. Accounts must have B2807 = 0, no block reason,
				' and a currency that is empty or matches the transaction.
				Static sSqlUser As String = oDataBlock.GetDataEngine.ReplaceFieldAndTableIDs("SELECT [fidB2000], [fidB2999], [fidB2809], [fid10000]" & vbCrLf &
																				"FROM [tid10]" & vbCrLf &
																				If(mdGlobals.Settings.DBProps.UseNewAddresses.Value, "INNER JOIN [tidB0] ON [fidB0000] = [fid106B0] And [fidB0999] = [fid10999]" & vbCrLf & "INNER JOIN [tidB2] ON [fidB26B0] = [fidB0000] And [fidB2999] = [fidB0999]", "INNER JOIN [tidB2] ON [fidB2610] = [fid10000] And [fidB2999] = [fid10999]") & vbCrLf &
																				"WHERE [fid10000] = @CustomerNo And [fid10999] = @Owner And [fidB2807] = 0 And IsNull([fidB2808], '') = ''" & vbCrLf &
																				"  AND IsNull([fidB2809], '') IN ('', @Currency)", enSqlFlags.None)

				Dim oDT As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery(sSqlUser, True, {mdGlobals.DBLayer.NewParameter("@CustomerNo", mdTypes.MakeText(oOposTrans.BeteiligungsNr)),
																								mdGlobals.DBLayer.NewParameter("@Owner", xtbl.KU.Table.DefaultOwner()),
																								mdGlobals.DBLayer.NewParameter("@Currency", mdTypes.MakeText(oOposTrans.Currency))}, -1)

				' Only a single matching account is used; zero or several matches add nothing.
				If oDT.Rows.Count = 1 Then
					Dim dr As DataRow = oDT.Rows.Item(0)
					Dim oBankAccount As New clBankAccountUsage(oDataBlock)
					oBankAccount.KundenNr = oOposTrans.BeteiligungsNr
					oBankAccount.Owner = mdTypes.MakeText(dr.Item("KV_Owner"))
					oBankAccount.KontoVerbindung = mdTypes.MakeText(dr.Item("KV_ID"))
					oBankAccount.Produkt = oOposTrans.Owner
					' 65535 sets bits 0 through 15, so bit 16 and above are not included.
					oBankAccount.Zweck = 65535

					aoBankAccountUsages.Add(oBankAccount)
				End If
			End If
		ElseIf IsNotEmpty(oOposTrans.TargetID) Then

			' Only targets of table "50" are resolved; an account from a booking position, if
			' valid, replaces the account of the accounting target.
			If oOposTrans.Target.TableID = "50" Then
				Dim oBankAccountUsageQuery As New clSQLQueryNew(eAgentur.xtbl.PB.Table, enSqlFlags.None)
				oBankAccountUsageQuery.Where.AddSimplePart("34623", oOposTrans.Owner)
				' Get all Buchung FIBU transations which are related to Fund Costs (except Kreditorenkonto, which is specific for each transactions)
				If (oOposTrans.FondsTransaction Is Nothing) Then oOposTrans.FondsTransaction = oOposTrans.Opos.GetSourceTrans(oDataBlock)
				' The fund transaction is loaded on first need and stored on the transaction, so
				' later calls reuse it.
				oBankAccountUsageQuery.Where.AddSimplePart("34360", oOposTrans.FondsTransaction.Key)

				Dim oAccountingTarget As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oOposTrans.Target.Key, eAgentur.xtbl.BE.Table), False)

				Dim oBankAccount As clBankAccountLight = Nothing
				If oAccountingTarget.FieldData("506B2", Nothing).Empty = False Then
					Dim oAccountingTargetBankAccount As New clBankAccountLight(oDataBlock, New clRowIdentifier(oAccountingTarget.FieldData("506B2", Nothing).ValueString, eAgentur.xtbl.KV.Table))
					' An account is taken only if it passes IsValidBeBankAccount; otherwise the
					' account found so far is kept.
					If IsValidBeBankAccount(oAccountingTargetBankAccount) Then oBankAccount = oAccountingTargetBankAccount
				End If

				Dim oBuchung As clRowData = oBankAccountUsageQuery.GetFirstRowData(oDataBlock)
				Dim sCurr As String = String.Empty
				If oBuchung IsNot Nothing Then
					If oBuchung.FieldData("34633", Nothing).Empty = False Then
						If oBuchung.FieldData("34631", Nothing).Empty = False Then
							Dim oPosition As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oBuchung.FieldData("34631", Nothing).ValueString, eAgentur.xtbl.PS.Table), False)
							If oPosition.FieldData("316B2", Nothing).Empty = False Then
								Dim oPositionBankAccount As New clBankAccountLight(oDataBlock, New clRowIdentifier(oPosition.FieldData("316B2", Nothing).ValueString, eAgentur.xtbl.KV.Table))
								If IsValidBeBankAccount(oPositionBankAccount) Then oBankAccount = oPositionBankAccount
								' The position's currency is taken whenever the position has an
								' account, even when that account was not valid.
								sCurr = oPosition.FieldData("31664", Nothing).ValueString
							End If
						End If
					End If
				End If

				If oBankAccount IsNot Nothing Then
					Dim oUsage As New clBankAccountUsage(oDataBlock)
					oUsage.KontoVerbindung = oBankAccount.Key
					oUsage.Sperrgrund = oBankAccount.Sperrgrund
					' Only the requested usage bit is set, starting from 0.
					oUsage.Zweck = CInt(SetBit(0, nUsageBitNo))
					If IsNotEmpty(sCurr) Then oUsage.Currency = sCurr
					oUsage.FillRowFromProperties()
					If mdGlobals.Settings.DBProps.SecondSetOfEyesBankAccounts.Value Then
						oUsage.Row.SetFieldData("19910", oBankAccount.GetFieldData("B2910", Nothing), False)
						oUsage.Row.SetFieldData("19911", oBankAccount.GetFieldData("B2911", Nothing), False)
					End If
					aoBankAccountUsages.Add(oUsage)
				End If

			ElseIf oError IsNot Nothing Then
				' For other target tables an entry is recorded only when the caller passed oError.
				oError.Invalid(oOposTrans, _TF("Für ein Buchhaltungsziel der Tabelle {0} kann automatisch keine Kontoverbindung gesetzt werden.", _T(oOposTrans.Target.Table.FriendlyName, Nothing)))
			End If
		Else
			' Fallback without customer number or target ID: reads the account from table "61" for
			' the transaction's account number and owner; both 616B0 and 616B2 must be non-empty.
			Static sSqlTarget As String = oDataBlock.GetDataEngine.ReplaceFieldAndTableIDs("SELECT [fid616B2]" & vbCrLf &
																			"FROM [tid61] " & vbCrLf &
																			"WHERE [fid61000] = @KontoNr AND [fid61999] = @Owner AND [fid616B0] != '' AND [fid616B2] != ''", enSqlFlags.None)

			Dim oDT As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery(sSqlTarget, True, {mdGlobals.DBLayer.NewParameter("@KontoNr", oOposTrans.OposKonto),
																							mdGlobals.DBLayer.NewParameter("@Owner", oOposTrans.Owner)}, -1)

			' As in the customer route, only a single match is used, and it gets all bits 0
			' through 15.
			If oDT.Rows.Count = 1 Then
				Dim dr As DataRow = oDT.Rows(0)
				Dim oBankAccount As New clBankAccountUsage(oDataBlock)
				oBankAccount.Owner = oOposTrans.Owner
				oBankAccount.KontoVerbindung = mdTypes.MakeText(dr.Item("BT_KontoVerbindung"))
				oBankAccount.Produkt = oOposTrans.Owner
				oBankAccount.Zweck = 65535
				oBankAccount.FillRowFromProperties()
				aoBankAccountUsages.Add(oBankAccount)
			End If
		End If

		Return aoBankAccountUsages
	End Function

	''' <summary>
	''' Returns True if the given bank account is usable as Zweckkonto (not blocked and, if the second set of eyes is active, verified)
	''' </summary>
	''' <param name="oBankAccount">Bank account of the accounting target or of the position</param>
	''' <returns>True if the account is usable</returns>
	Private Shared Function IsValidBeBankAccount(oBankAccount As clBankAccountLight) As Boolean
		' A non-empty block reason rules the account out before the approval test.
		If IsNotEmpty(oBankAccount.Sperrgrund) Then Return False
		If mdGlobals.Settings.DBProps.SecondSetOfEyesBankAccounts.Value AndAlso Not oBankAccount.IsVerfied() Then Return False
		Return True
	End Function

	''' <summary>
	''' Sets oResult to a warning when the quote type is percent and the quote lies outside 0 to
	''' 100, otherwise to OK with an empty message. Example: type "1" with quote 120 warns; type "0"
	''' with quote 120 is OK.
	''' </summary>
	Public Shared Sub QuotePercentValidation(ByRef oResult As clControlValidatorResult, strQuoteType As String, nQuote As Double)

		' CInt throws for a non-empty type text that is not numeric; an empty type skips the test.
		If IsNotEmpty(strQuoteType) AndAlso CInt(strQuoteType) = enQuoteType.enPercent AndAlso Not Between(nQuote, 0.0, 100.0) Then
			oResult.Result = clControlValidatorResult.enValidationResult.enWarn
			oResult.Message = _TF("Die Quotierung muss zwischen 0 und 100% liegen.")
		Else
			oResult.Result = clControlValidatorResult.enValidationResult.enOK
			oResult.Message = ""
		End If
	End Sub

#End Region

#Region "Enums"

	''' <summary>
	''' Stored as an integer in field 19803; the Description attributes give the display text of
	''' each value.
	''' </summary>
	Public Enum enQuoteType As Integer
		<Description("Fixbetrag")>
		enAmount = 0
		<Description("Prozentwert")>
		enPercent = 1
	End Enum

	Public Enum enUsageTypeBitNo As Integer
		''' <summary>
		''' Bit number 16 falls in the range 16 to 23, which GetBankAccountUsage maps to the
		''' contract field 20814.
		''' </summary>
		enDepot = 16
	End Enum

#End Region

End Class
