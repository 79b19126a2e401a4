' Models one transfer process (table 6S) that groups UT rows, each linking a source contract
' (6T620, 6T999) to a target customer (6T610) under this process's Key and Owner. Dialog methods
' fill MgNr and Typ and let the user pick contracts, which AddContract turns into UT rows before
' refreshing requested documents and properties from checklist items. TransferCase reads the UT
' rows per contract and passes dates and targets to clUebertragung.FinalizeContract or
' TransferContract, depending on the category of the type loaded through Transfertype.
' DeleteContract and RemoveUntransferedTransfersAndCloseUebertragungungsVorgang queue deletions in
' one clRowObjectsBulk and save it once at the end. Settings.DBProps.UseCentralEvents switches
' between two storage models for events and properties: EV, EK and archive rows, or event
' references and PJ rows.
Imports System.Data.Common
Imports mimevel.common.csharp
Imports mimevel.common.Exceptions
Imports eAgentur.Meldewesen

<TableID("6S")> _
Public Class clUebertragungsVorgang
	Inherits eAgentur.clRowObjectsBase

	Public Sub New()
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	#Region "Properties"
		''' <summary>
		''' Customer number of the process; used as the 10000 filter when contracts are picked and
		''' as the key of customer-level checklist targets.
		''' </summary>
		<FieldID("6S610")> _
		Public Property MgNr As String

		''' <summary>
		''' Transfer type key; loads Transfertype from table UA, filters checklist items through
		''' 6V66U and is copied onto every new clUebertragung. The value "E" makes AddContract fall
		''' back to dates derived from the customer's death date.
		''' </summary>
		<FieldID("6S66U")> _
		Public Property Typ As String

		<FieldID("6S800")> _
		Public Property Mitteilung As Date

		<FieldID("6S801")> _
		Public Property Individuals As Int32

		<FieldID("6S802")> _
		Public Property Entities As Int32

		<FieldID("6S910")> _
		Public Property Verified As Date?

		<FieldID("6S911")> _
		Public Property VerifiedBy As String

		''' <summary>
		''' Cache for Transfertype, filled on first read and never reset here, so a later change to
		''' Typ still returns the instance loaded first.
		''' </summary>
		Dim mbTransfertype As clTransferType = Nothing

		''' <summary>
		''' Returns the clTransferType instance referenced by 'Typ' of this instance
		''' </summary>
		Public ReadOnly Property Transfertype() As eAgentur.clTransferType
			Get
				' Looks up the UA row whose key is the current Typ, with no owner in the
				' identifier.
				If mbTransfertype Is Nothing Then _
					mbTransfertype = New clTransferType(Me.DataBlock, Me.DataBlock.QueryRow(New clRowIdentifier(Typ, eAgentur.xtbl.UA.Table), False))
				Return mbTransfertype
			End Get
		End Property

#End Region

#Region "Functions"
		''' <summary>
		''' Prompts only while MgNr is empty and stores the chosen customer in MgNr. If a customer
		''' is already set, it shows an error and returns the existing MgNr unchanged.
		''' </summary>
		Public Function AskCustomer(Optional ByVal ParentForm As System.Windows.Forms.Form = Nothing, Optional ByVal strDefault As String = "") As String
			If mdTools.IsEmpty(Me.MgNr) Then
				Me.MgNr = frmComboBoxBox.AskCustomer(DataBlock, [ParentForm], strDefault, "")
			Else
				Call mdTools.ShowError(_T("", Nothing))
			End If

			Return Me.MgNr
		End Function

		''' <summary>
		''' Same guard as AskCustomer but on Typ. When Typ is already set it returns Nothing rather
		''' than the existing value. Otherwise it stores the shared dialog's answer in Typ, which is
		''' an empty string if the user picks the cancel option.
		''' </summary>
		Public Function AskType(Optional ByVal ParentForm As mdGlobals.clFormWrapper = Nothing, Optional ByVal strCancelOption As String = "") As String
			If mdTools.IsEmpty(Me.Typ) Then
				Me.Typ = [AskType](Me.DataBlock, ParentForm, strCancelOption)
				Return Me.Typ
			Else
				Call mdTools.ShowError(_T("", Nothing))
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Lists UA rows with 6U807 false, 6U800 differing from Nothing and category 6U806 equal to
		''' transfer or finalization, shows them as task dialog options and maps the clicked option
		''' back to its 6U000 key. It returns "" when the cancel option is chosen.
		''' </summary>
		Public Shared Function AskType(ByVal oDataBlock As clDataBlock, Optional ByVal ParentForm As mdGlobals.clFormWrapper = Nothing, Optional ByVal strCancelOption As String = "") As String
			Dim strResult As String = ""
			' Key is 6U000 and value is the display text. Keys and Values enumerate in the same
			' order, so a position in liItems is also a position in Keys.
			Dim dctTransTypes As New Dictionary(Of String, String)
			Dim qryDom As New eAgentur.clSQLQueryNew(eAgentur.xtbl.UA.Table, enSqlFlags.None)
			qryDom.Fields.Add("6U000")
			qryDom.Fields.Add("6U800")
			qryDom.Fields.Add("6U801")
			qryDom.Where.AddSimplePart("6U807", False)
			qryDom.Where.AddSimplePart("6U800", Nothing, mdPublicEnums.enClause_Operator.Clause_NotEqual)
			qryDom.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionIn("6U806", New eAgentur.clUebertragung.enTransferCategory() {eAgentur.clUebertragung.enTransferCategory.enTransfer, eAgentur.clUebertragung.enTransferCategory.enFinalization}))
			' The callback fills the dictionary as a side effect, and a repeated 6U000 key would
			' make Add throw. The label is 6U801 when that field is filled, otherwise 6U800.
			qryDom.GetRows(Of String)(oDataBlock, Function(db As clDataBlock, rd As clRowData)
													  dctTransTypes.Add(MakeText(rd.FieldData("6U000", Nothing)), If(rd.FieldData("6U801", Nothing).Empty, MakeText(rd.FieldData("6U800", Nothing)), MakeText(rd.FieldData("6U801", Nothing))))
													  Return MakeText(rd.FieldData("6U000", Nothing))
												  End Function)

			Dim liItems As New List(Of String)(dctTransTypes.Values)
			' The cancel entry is appended last, after all types, so it is the highest-numbered
			' option.
			If Not mdTools.IsEmpty(strCancelOption) Then
				liItems.Add(_T(strCancelOption, Nothing))
			End If

			' The answer is treated as the option's 1-based position times 1000.
			Dim intAns As Integer = mdTools.ShowInfo([ParentForm], _T("", Nothing), _T("", Nothing), Nothing, Nothing, liItems.ToArray, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
			' Example with three types plus a cancel option (Count 4): answer 2000 is below 4000,
			' so the result is Keys(2000/1000 - 1) = Keys(1), the second type. Answer 4000 is the
			' cancel entry and leaves the result "". With no cancel option, every answer is
			' mapped.
			If mdTools.IsEmpty(strCancelOption) OrElse intAns < liItems.Count * 1000 Then
				strResult = dctTransTypes.Keys(MakeInt(intAns / 1000) - 1)
			End If

			Return strResult
		End Function

		''' <summary>
		''' Adds MgNr as a 10000 condition to table "10" and the fixed "20622,&lt;8" condition to
		''' table "20". An existing filter for either table is wrapped in parentheses and joined
		''' with "+". The caller's dictionary is modified in place. Each picked contract goes
		''' through AddContract, and an empty pick returns False.
		''' </summary>
		Public Function AskContracts(Optional ByVal colFilters As Dictionary(Of String, String) = Nothing, Optional ByVal oCase As clCase = Nothing) As Boolean
			If colFilters Is Nothing Then colFilters = New Dictionary(Of String, String)

			' Example: a caller filter "10" = "X" becomes "(X)+" followed by the DomCond text for
			' 10000 = MgNr.
			If colFilters.ContainsKey("10") Then
				colFilters.AddOrSet("10", "(" & colFilters("10") & ")+" & mdTools.DomCond("10000", Me.MgNr))
			Else
				colFilters.Add("10", mdTools.DomCond("10000", Me.MgNr))
			End If

			If colFilters.ContainsKey("20") Then
				colFilters.AddOrSet("20", "(" & colFilters("20") & ")+20622,<8")
			Else
				colFilters.Add("20", "20622,<8")
			End If

			Dim liResult = frmComboBoxBox.AskContracts(Me.DataBlock, mdForm.GetRunningMainForm, New clRowIdentifier(), colFilters, "", True, Nothing)
			If liResult.Count = 0 Then
				Return False
			Else
				For Each oId As clRowIdentifier In liResult
					Call AddContract(oId, oCase)
				Next

				Return True
			End If
		End Function

		''' <summary>
		''' Works like AskContracts but also hides contracts that already have a UT row in this
		''' process, so only new contracts can be picked.
		''' </summary>
		Public Function AskAdditionalContracts(Optional ByVal colFilters As Dictionary(Of String, String) = Nothing, Optional ByVal oCase As clCase = Nothing) As Boolean
			If colFilters Is Nothing Then colFilters = New Dictionary(Of String, String)

			If colFilters.ContainsKey("10") Then
				colFilters.AddOrSet("10", "(" & colFilters("10") & ")+" & mdTools.DomCond("10000", Me.MgNr))
			Else
				colFilters.Add("10", mdTools.DomCond("10000", Me.MgNr))
			End If

			If colFilters.ContainsKey("20") Then
				colFilters.AddOrSet("20", "(" & colFilters("20") & ")+20622,<8")
			Else
				colFilters.Add("20", "20622,<8")
			End If

			Dim liConditions As New List(Of String)
			Dim liContracts As New List(Of clRowIdentifier)
			' Builds one exclusion clause per distinct pair of 6T620 and row Owner. Two UT rows
			' for contract K of owner P, for different targets, yield a single clause
			' "!(20000,K+20999,P)".
			For Each rd As clRowData In Me.GetUTRows
				If liContracts.Find(Function(oId) oId.Key = rd.FieldData("6T620", Nothing).ValueString AndAlso oId.Owner = rd.Owner) Is Nothing Then
					liConditions.Add("!(20000," & rd.FieldData("6T620", Nothing).ValueString & "+20999," & rd.Owner & ")")
					liContracts.Add(New clRowIdentifier(rd.FieldData("6T620", Nothing).ValueString, rd.Owner, "20"))
				End If
			Next
			' Clauses are joined with "&". With no UT rows the string is empty and the filter
			' stays as built above.
			Dim strAddCond As String = String.Join("&", liConditions.ToArray)
			If IsNotEmpty(strAddCond) Then
				If colFilters.ContainsKey("20") Then
					' Appends the exclusions after the status condition that was added to "20"
					' just before.
					colFilters.AddOrSet("20", "(" & colFilters("20") & ")+" & strAddCond)
				Else
					colFilters.Add("20", strAddCond)
				End If
			End If

			' Same dialog and handling as AskContracts; each picked contract is added with the
			' same oCase.
			Dim liResult = frmComboBoxBox.AskContracts(Me.DataBlock, mdForm.GetRunningMainForm, New clRowIdentifier(), colFilters, "", True, Nothing)
			If liResult.Count = 0 Then
				Return False
			Else
				For Each oId As clRowIdentifier In liResult
					Call AddContract(oId, oCase)
				Next

				Return True
			End If
		End Function

		''' <summary>
		''' Deletes the UT rows of this process (6T66S = Key, 6T724 = Owner) whose 6T804 is null.
		''' </summary>
		Public Sub RemoveUntransferedTransfersAndCloseUebertragungungsVorgang()
			Dim qryVorgaenge As New eAgentur.clSQLQueryNew(eAgentur.xtbl.UT.Table, enSqlFlags.None)
			qryVorgaenge.Where.AddSimplePart("6T66S", Me.Key)
			qryVorgaenge.Where.AddSimplePart("6T724", Me.Owner)
			qryVorgaenge.Where.AddSimplePart("6T804", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)

			Dim oBulk As New clRowObjectsBulk
			' Each row is wrapped in clUebertragung so that its own DeleteBulk decides what gets
			' queued.
			For Each oTransfer In qryVorgaenge.GetRows(Of clUebertragung)(Me.DataBlock, Function(db As clDataBlock, rd As clRowData) New clUebertragung(db, rd))
				oTransfer.DeleteBulk(oBulk)
			Next

			' All queued deletions are written by this single save after the loop.
			oBulk.Save(Me.DataBlock, Nothing, Nothing, True, Nothing)
		End Sub

		''' <summary>
		''' Despite the name, returns the most frequent value of strFieldID among UT rows with
		''' UT_Vorgang = strUVID. Rows are grouped by the field, and only groups whose count equals
		''' the largest count are kept. Example: D1 on three rows and D2 on one row gives D1. If
		''' values tie, several rows come back and GetValueFromQuery decides which one is used.
		''' COUNT ignores NULLs, so a NULL group counts 0.
		''' </summary>
		Public Shared Function GetMaxDateForField(ByVal oDataBlock As clDataBlock, ByVal strUVID As String, ByVal strFieldID As String) As Date
			Dim strSQL As String = "SELECT {1} FROM " & vbNewLine &
							"(" & vbNewLine &
							"SELECT {1}, COUNT = COUNT({1})" & vbNewLine &
							"FROM Agentur_UT_Uebertragungen" & vbNewLine &
							"WHERE UT_Vorgang = '{0}'" & vbNewLine &
							"GROUP BY {1}" & vbNewLine &
							") counttbl" & vbNewLine &
							"WHERE counttbl.COUNT = " & vbNewLine &
							"(" & vbNewLine &
							"SELECT MAX(counttbl.COUNT) From " & vbNewLine &
							"(" & vbNewLine &
							"SELECT {1}, COUNT = COUNT({1})" & vbNewLine &
							"FROM Agentur_UT_Uebertragungen" & vbNewLine &
							"WHERE UT_Vorgang = '{0}'" & vbNewLine &
							"GROUP BY {1}" & vbNewLine &
							") counttbl" & vbNewLine &
							")"
			' Single quotes in strUVID are doubled for the string literal, and the field ID is
			' replaced by its real column name from FieldMap before formatting.
			Dim strResult As String = MakeText(oDataBlock.DataEngine.GetValueFromQuery(String.Format(strSQL, Replace(strUVID, "'", "''"), FieldMap.Item(strFieldID).RealFieldName), False, Nothing, True))
			' Nothing as a Date is the default value with Ticks = 0, which AddContract checks to
			' detect a missing date.
			If IsEmpty(strResult) Then Return Nothing
			Return MakeDate(strResult, Nothing)
		End Function

		''' <summary>
		''' Removes one contract from the process. If it is the only contract joined through 6T620,
		''' its UT rows are kept with 6T620 cleared and the customer-level events for the target
		''' 6T610 are also deleted. Otherwise its UT rows are deleted. In both cases the events tied
		''' to each UT row are deleted, after open ones have been moved to another UT when one
		''' exists.
		''' </summary>
		Public Sub DeleteContract(ByVal riContract As clRowIdentifier)
			Dim oBulk As New clRowObjectsBulk
			Dim liRds = GetContracts(True)

			Dim bIsLastTransfer As Boolean = False
			' Example: GetContracts(True) returns one row whose identifier equals riContract, so
			' this is the last transfer. With two contracts, bIsLastTransfer stays False.
			If liRds.Count = 1 AndAlso liRds(0).Identifier.Equals(riContract) Then bIsLastTransfer = True

			' Selects a UT row of the same owner (6T999) whose 6T620 differs from the removed
			' contract. Its first returned value becomes the new source for kept events, and an
			' empty result means nothing is moved.
			Dim qryUts = New clSQLQueryNew(eAgentur.xtbl.UT.Table, enSqlFlags.None)
			qryUts.Where.AddSimplePart("6T999", riContract.Owner)
			qryUts.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("6T620", riContract.Key), mdPublicEnums.enClause_Operator.Clause_NotEqual))
			Dim strNextUvEventSourceId As String = Me.DataBlock.DataEngine.GetStrFromQuery(qryUts.GetSQL(), False, Nothing)

			For Each rdUt As clRowData In Me.GetUTRows
				' Only UT rows of this process whose 6T620 and Owner match the removed contract
				' are handled.
				If rdUt.FieldData("6T620", Nothing).ValueString = riContract.Key AndAlso rdUt.Owner = riContract.Owner Then
					If bIsLastTransfer Then
						' Central events: deletes the event references that point from the target
						' customer to this process, and the PJ rows that link this process
						' (7M808/7M809/7M807) with that customer (7M801/7M802/7M800).
						If Settings.DBProps.UseCentralEvents.Value = True Then
							Dim riKU As New clRowIdentifier(rdUt.FieldData("6T610", Nothing).ValueString, Me.Owner, xtbl.KU.Table)
							Dim qryEvents = clEventReference.GetQueryForFill(riKU, Me.Identifier, clEventReference.enFilesSelect.All)
							For Each rdEv In qryEvents.GetHierarchicalRowDataList(Me.DataBlock)
								Dim oEvv As New clEventReference(Me.DataBlock, rdEv)
								Call oEvv.DeleteBulk(oBulk)
							Next

							Dim qryPJ As New eAgentur.clSQLQueryNew(eAgentur.xtbl.PJ.Table, enSqlFlags.None)
							qryPJ.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionRowIdentifier(Me.Identifier, "7M808", "7M809", "7M807"))
							qryPJ.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionRowIdentifier(riKU, "7M801", "7M802", "7M800"))
							For Each rd In qryPJ.GetRowDataList(Me.DataBlock)
								rd.DeleteBulk(oBulk)
							Next
						Else
							' Without central events, EK rows that reference this process and the
							' target customer through 72610 are deleted instead.
							Dim qryEV As New eAgentur.clSQLQueryNew(eAgentur.xtbl.EK.Table, enSqlFlags.None)
							qryEV.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionRowIdentifier(Me.Identifier, "72807", "72808", "72806"))
							qryEV.Where.AddSimplePart("72610", rdUt.FieldData("6T610", Nothing).ValueString)
							For Each rd In qryEV.GetRowDataList(Me.DataBlock)
								rd.DeleteBulk(oBulk)
							Next
						End If

					End If

					' For the last contract the UT row survives with an empty 6T620, so the
					' process keeps its target customer rows. Other rows are deleted.
					If bIsLastTransfer Then
						rdUt.SetFieldData("6T620", Nothing, False)
						rdUt.SaveBulk(oBulk)
					Else
						rdUt.DeleteBulk(oBulk)
					End If

					If Settings.DBProps.UseCentralEvents.Value = True Then
						Dim qryEV = clEventReference.GetQueryForFill(Nothing, rdUt.Identifier, clEventReference.enFilesSelect.All)
						' Open references (7L800 = "80") get the new source ID and are saved right
						' away. Work on a deep clone leaves qryEV unchanged for the deletion that
						' follows.
						If IsNotEmpty(strNextUvEventSourceId) Then
							Dim qryOpen = qryEV.CloneDeep
							qryOpen.Where.AddSimplePart("7L800", "80")
							For Each rd In qryOpen.GetRowDataList(Me.DataBlock)
								Dim oEvv As New clEventReference(Me.DataBlock, rd)
								oEvv.Event.SourceID = strNextUvEventSourceId
								Call oEvv.Save(Me.DataBlock)
							Next
						End If

						For Each rd In qryEV.GetHierarchicalRowDataList(Me.DataBlock)
							Dim oEvv As New clEventReference(Me.DataBlock, rd)
							Call oEvv.DeleteBulk(oBulk)
						Next

						Dim qryPJ As New eAgentur.clSQLQueryNew(eAgentur.xtbl.PJ.Table, enSqlFlags.None)
						qryPJ.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionRowIdentifier(rdUt.Identifier, "7M808", "7M809", "7M807"))
						If IsNotEmpty(strNextUvEventSourceId) Then
							' Open PJ rows (7M800 = "80") are saved with the new 7M808 before the
							' query below runs, so they no longer carry this UT's key and are not
							' deleted.
							Dim qryOpen = qryPJ.CloneDeep
							qryOpen.Where.AddSimplePart("7M800", "80")
							For Each rd In qryOpen.GetRowDataList(Me.DataBlock)
								rd.SetFieldData("7M808", strNextUvEventSourceId, False)
								rd.Save(Me.DataBlock, Nothing, Nothing)
							Next
						End If

						For Each rd In qryPJ.GetRowDataList(Me.DataBlock)
							Call rd.DeleteBulk(oBulk)
						Next
					Else
						' Non-central: EV rows that reference the UT and match either its contract
						' (70620) or, if set, its target customer (70610).
						Dim qryEV As New eAgentur.clSQLQueryNew(eAgentur.xtbl.EV.Table, enSqlFlags.None)
						qryEV.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionRowIdentifier(rdUt.Identifier, "70807", "70808", "70806"))
						Dim orFilter As New eAgentur.clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
						orFilter.AddSimplePart("70620", rdUt.FieldData("6T620", Nothing).ValueString)
						If Not rdUt.FieldData("6T610", Nothing).Empty Then orFilter.AddSimplePart("70610", rdUt.FieldData("6T610", Nothing).ValueString)
						qryEV.Where.Parts.Add(orFilter)
						' Rows with a 70610 value are saved with 70807 pointing to the other UT
						' before the deletion query runs, so they are not deleted.
						If IsNotEmpty(strNextUvEventSourceId) Then
							Dim qryOpen = qryEV.CloneDeep
							qryOpen.Where.Parts.Add(New eAgentur.clSQLQueryNew.clConditionNotEmpty("70610"))
							For Each rd In qryOpen.GetRowDataList(Me.DataBlock)
								rd.SetFieldData("70807", strNextUvEventSourceId, False)
								rd.Save(Me.DataBlock, Nothing, Nothing)
							Next
						End If

						For Each rd In qryEV.GetRowDataList(Me.DataBlock)
							Call rd.DeleteBulk(oBulk)
						Next
					End If

				End If
			Next

			' All queued deletions and the cleared UT rows are saved together here. The moved
			' events were already saved individually inside the loop.
			oBulk.Save(Me.DataBlock, Nothing, Nothing, True, Nothing)
		End Sub

		''' <summary>
		''' Hinzufügen eines neuen RN oder VT.
		''' </summary>
		Friend Sub AddContract(ByVal riContract As clRowIdentifier, ByVal oCase As clCase)
			' Creates one UT row for riContract per distinct 6T610 target already present in the
			' process. Each row takes its three transfer dates from the most frequent values
			' already used in the process.
			Dim qryTransfers As New eAgentur.clSQLQueryNew(eAgentur.xtbl.UT.Table, enSqlFlags.None)
			qryTransfers.Fields.Add("6T610")
			qryTransfers.Where.AddSimplePart("6T66S", Me.Key)
			qryTransfers.Distinct = True

			' The result is a two-dimensional array with one column. DISTINCT also returns an
			' empty target once, which then produces a row with an empty ZielMgNr.
			Dim oListe = Me.DataBlock.DataEngine.GetListFromQuery(qryTransfers, False, False, Nothing, True, -1)
			' On the first contract there are no UT rows yet, so these dates come back with Ticks
			' = 0.
			Dim dtDATETRANSFER = GetMaxDateForField(Me.DataBlock, Me.Key, "6T800")
			Dim dtDATETRANSFERALLOCATION = GetMaxDateForField(Me.DataBlock, Me.Key, "6T802")
			Dim dtEXTRATIME = GetMaxDateForField(Me.DataBlock, Me.Key, "6T801")

			' The fallback applies only for type "E", only when the customer has a death date, and
			' only to dates that came back empty. Example: death on day D gives D+1 for each empty
			' date.
			If Me.Typ = "E" Then
				Dim oKu As New clCustomer(Me.DataBlock, Me.MgNr)
				If oKu.Address.TodDat.HasValue Then
					Dim dtToDate As Date = ShiftDate(MakeDate(oKu.Address.TodDat, Nothing), 1) ' An dem Tag nach dem Tod können wir am frühesten buchen
					If dtDATETRANSFER.Ticks = 0 Then dtDATETRANSFER = dtToDate
					If dtDATETRANSFERALLOCATION.Ticks = 0 Then dtDATETRANSFERALLOCATION = dtToDate
					If dtEXTRATIME.Ticks = 0 Then dtEXTRATIME = dtToDate
				End If
			End If

			If oListe IsNot Nothing AndAlso oListe.Length > 0 Then
				' LBound and UBound read the first dimension, which is the row index of the list.
				For i As Integer = LBound(oListe) To UBound(oListe)
					' Each row is saved in its own session tied to oCase.
					Call (New clUebertragung(Me.DataBlock) With
					{
					.Owner = riContract.Owner,
					.QuellVertragsNr = riContract.Key,
					.ZielMgNr = MakeText(oListe(i, 0)),
					.Vorgang = Me.Key,
					.Typ = Me.Typ,
					.VertriebsOwner = Me.Owner,
					.VertragsUebergang = dtDATETRANSFER,
					.EntnahmeUebergang = dtDATETRANSFERALLOCATION,
					.ErgebnisUebergang = dtEXTRATIME
					}).Save(Nothing, New clDataBlock.clSaveSession(Nothing, oCase))
				Next
			Else
				' No target exists yet, so the row is saved without ZielMgNr.
				Call (New clUebertragung(Me.DataBlock) With
					{
					.Owner = riContract.Owner,
					.QuellVertragsNr = riContract.Key,
					.Vorgang = Me.Key,
					.Typ = Me.Typ,
					.VertriebsOwner = Me.Owner,
					.VertragsUebergang = dtDATETRANSFER,
					.EntnahmeUebergang = dtDATETRANSFERALLOCATION,
					.ErgebnisUebergang = dtEXTRATIME
					}).Save(Nothing, New clDataBlock.clSaveSession(Nothing, oCase))
			End If

			' Refreshes checklist documents and properties now that the contract is part of the
			' process.
			UpdateMandatoryDocsAndProperties(oCase, riContract, Nothing)
		End Sub

#End Region

#Region "Generate Cases"

		''' <summary>
		''' Processes each contract joined to the process through 6T620 and returns False on any
		''' exception, which is shown to the user. The three dates come from the contract's UT rows.
		''' Finalization types pass them straight on, while transfer types also build one target per
		''' customer whose UT row has an empty 6T320. Contracts whose status starts with a digit of
		''' 8 or more are skipped.
		''' </summary>
		Public Function TransferCase(ByVal strNewStatus As String, Optional ByVal oCase As clCase = Nothing, Optional ByVal oProgress As clProgressCallback = Nothing, Optional ByVal colAdditionalData As Dictionary(Of String, Object) = Nothing) As Boolean
			Dim bResult As Boolean = True

			Try
				' Starts as UseDefault so the bank account question is asked at most once per
				' call. The answer applies to every following contract.
				Dim tsCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount As TriState = TriState.UseDefault

				Dim liRds As List(Of clRowData) = Me.GetContracts(True)
				If oProgress IsNot Nothing Then
					' Adds one progress step per contract, and the loop consumes one step per
					' contract.
					oProgress.ProgressMax += liRds.Count
				End If

				Dim i As Int32 = 1
				For Each rd In liRds
					If oProgress IsNot Nothing Then
						oProgress.Increment(1, _TF("Übertrage Vertrag ({0}/{1})", i, liRds.Count))
					End If
					i += 1

					Dim oContract As New clContract(Me.DataBlock, rd)
					Dim oTransferTargets As New List(Of clTransferTarget)
					Dim oTransfers As New List(Of clRowIdentifier)
					Dim dtPaymentDate As Decimal = oContract.Verkaufspreis
					' Reset for each contract. Each date keeps the first non-Nothing value found
					' among the contract's UT rows.
					Dim dateVERTRAGSUEBERGANG As Date?
					Dim dateERGEBNISUEBERGANG As Date?
					Dim dateENTNAHMEUEBERGANG As Date?

					If Me.Transfertype.Category = clUebertragung.enTransferCategory.enFinalization Then
						Dim oUt = Me.GetUT(oContract.Owner, oContract.Key, Nothing)

						If dateVERTRAGSUEBERGANG Is Nothing Then dateVERTRAGSUEBERGANG = oUt.VertragsUebergang
						If dateERGEBNISUEBERGANG Is Nothing Then dateERGEBNISUEBERGANG = oUt.ERGEBNISUEBERGANG
						If dateENTNAHMEUEBERGANG Is Nothing Then dateENTNAHMEUEBERGANG = oUt.ENTNAHMEUEBERGANG
					Else
						For Each rdRn In Me.GetRNs
							Dim oUt = Me.GetUT(oContract.Owner, oContract.Key, rdRn.Key)
							' Only UT rows with an empty 6T320 become transfer targets; rows that
							' already hold a 6T320 value are skipped.
							If oUt IsNot Nothing AndAlso oUt.FieldIsEmpty("6T320", Nothing) Then
								oTransfers.Add(oUt.Identifier)

								If dateVERTRAGSUEBERGANG Is Nothing Then dateVERTRAGSUEBERGANG = oUt.VertragsUebergang
								If dateERGEBNISUEBERGANG Is Nothing Then dateERGEBNISUEBERGANG = oUt.ERGEBNISUEBERGANG
								If dateENTNAHMEUEBERGANG Is Nothing Then dateENTNAHMEUEBERGANG = oUt.ENTNAHMEUEBERGANG

								Dim ONEW_KUNDE As New clCustomer(Me.DataBlock, rdRn)
								Dim oParams As New clTransferParams()

								Dim oTransferTargetObj As New clTransferTarget(ONEW_KUNDE.Address, ONEW_KUNDE, MakeDecimal(oContract.Verssumme, Nothing), oParams)

								' The constructor gets the contract's Verssumme, but Amount is
								' then overwritten with the UT's ZielSumme.
								oTransferTargetObj.Amount = oUt.ZielSumme

								' A zero target amount is not a transfer target. If the summed
								' 6T803 over this owner, process and target is above zero,
								' documents and properties still move through
								' TransferDocumentsAndProperties with bNoContract set. Example:
								' ZielSumme 0 and a 6T803 sum of 500 moves the documents but adds
								' no target.
								If MakeDecimal(oUt.ZielSumme, Nothing) = 0 Then
									Dim qry As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
									qry.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T803", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
									qry.Where.AddSimplePart("6T999", oUt.Owner)
									qry.Where.AddSimplePart("6T66S", oUt.Vorgang)
									qry.Where.AddSimplePart("6T610", oUt.ZielMgNr)
									If Me.DataBlock.GetDataEngine().GetIntFromQuery(qry, False, Nothing) > 0 Then
										Call Me.TransferDocumentsAndProperties(oUt, oCase, True)
									End If
								Else
									oTransferTargetObj.BeNr = oContract.BetreuerNr
									oTransferTargets.Add(oTransferTargetObj)
								End If
							End If
						Next
					End If

					' Any missing date raises an exception. The catch below turns it into a False
					' result, and the remaining contracts are not processed.
					If dateVERTRAGSUEBERGANG Is Nothing OrElse dateERGEBNISUEBERGANG Is Nothing OrElse dateENTNAHMEUEBERGANG Is Nothing Then
						Throw New MimevelException(_T("", Nothing))
					End If

					' Example: status "8…" gives 8, so the contract is neither finalized nor
					' transferred.
					If MakeInt(oContract.Status.Substring(0, 1)) < 8 Then
						If Me.Transfertype.Category = clUebertragung.enTransferCategory.enFinalization Then
							' AndAlso short-circuits, so once one contract returns False, no later
							' contract is finalized or transferred, although the loop continues.
							bResult = bResult AndAlso clUebertragung.FinalizeContract(Me.DataBlock, oContract, Me.Transfertype.Key, strNewStatus, dateVERTRAGSUEBERGANG, dateERGEBNISUEBERGANG, dateENTNAHMEUEBERGANG, oCase, colAdditionalData)
						Else
							' The question appears only while still undecided and only if
							' clUebertragung reports that the current targets allow it.
							If tsCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount = TriState.UseDefault AndAlso clUebertragung.CanCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount(DataBlock, oTransferTargets.ToArray) Then
								Dim intResponse As Integer = mdTools.ShowInfo(,
									_T("", Nothing),
									_T("", Nothing),
									Nothing,
									Nothing,
									New String() {_Option("Ja", 1000), _Option("Nein", 2000)},
									garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
									False,
									-1,
									-1)

								' 1000 is the value given to the "Ja" option above; any other
								' answer counts as No.
								If intResponse = 1000 Then
									tsCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount = TriState.True
								Else
									tsCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount = TriState.False
								End If
							End If

							If tsCreatePrivatePayOutBankAccountUsagesForOneActiveBankAccount = TriState.True Then
								For Each oTarget In oTransferTargets
									oTarget.CreatePayoutBankAccountUsagesForOneActiveBankAccount = True
								Next
							End If

							bResult = bResult AndAlso clUebertragung.TransferContract(Me.DataBlock, oContract, Me.Transfertype.Key, strNewStatus, dateVERTRAGSUEBERGANG, dateERGEBNISUEBERGANG, dateENTNAHMEUEBERGANG, oTransferTargets.ToArray, Me.Transfertype.TransferPayType, Me.Transfertype.AcquisitionType, oContract.Beteiligungsart, False, oContract.Verkaufspreis, False, oCase, colAdditionalData, 0D)
						End If
					End If
				Next

				' The main form's selection is refreshed only when the loop finishes without an
				' exception.
				Dim frmOpenForm As eAgentur.frmDataExplorerForm = eAgentur.mdForm.GetRunningMainForm
				If frmOpenForm IsNot Nothing Then
					frmOpenForm.DataExplorer.ReselectItem(False)
				End If

			Catch ex As Exception
				Call mdTools.ShowError(ex, _T("", Nothing), True)
				bResult = False
			End Try

			Return bResult
		End Function

#End Region

#Region "Checklist"

		''' <summary>
		''' Required document information, usually derived from da checklist item.
		''' </summary>
		Private Class clRequestedDocumentInformation
			Public Property LegalForm As String
			Public Property RequirementReport As String

			Public Sub New()
			End Sub

			''' <summary>
			''' Copies 6V808 and 6V690 from a checklist item row. A Nothing row leaves both
			''' properties Nothing, and a row from any table other than 6V throws.
			''' </summary>
			Public Sub New(ByVal rdCL As clRowData)
				If rdCL IsNot Nothing Then
					If rdCL.TableID <> "6V" Then Throw New MimevelException("clRequestedDocumentInformation row is not of Table checklistitem")

					Me.LegalForm = rdCL.FieldData("6V808", Nothing).ValueString
					Me.RequirementReport = rdCL.FieldData("6V690", Nothing).ValueString
				End If
			End Sub
		End Class
		''' <summary>
		''' Aktualisiert die Pflichtdokumente und Pflichteigenschaften eine Kunden oder einen BNs.
		''' </summary>
		Public Sub UpdateMandatoryDocsAndProperties(ByVal oCase As clCase, ByVal riCustomerOrContract As clRowIdentifier, Optional ByVal oProgress As clProgressCallback = Nothing)
			' Returns at once when IsDone reports the case completed or the process having 6T69C
			' values.
			If IsDone(oCase) Then
				Return
			End If

			' Reserves seven progress steps, but only the branches actually taken below increment
			' the progress.
			If oProgress IsNot Nothing Then oProgress.ProgressMax += 7

			Dim liKuProducts As New List(Of String)
			Dim liBNs As New List(Of String)

			Dim bCustomerCL As Boolean = False
			Dim bContractCL As Boolean = False

			' For a contract, decides whether the customer-level checklist is needed (no other
			' contract in the process) and whether the product-level one is needed (no other
			' contract of the same owner). Example: the process holds (P1,A) and (P2,C) and C is
			' being added. A exists, so bCustomerCL is False, but P2 has no other contract, so
			' bContractCL is True.
			If riCustomerOrContract.TableID = "20" Then
				Dim qryPr As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
				qryPr.Fields.Add("6T620")
				qryPr.Fields.Add("6T999")

				qryPr.Where.AddSimplePart("6T66S", Me.Key)
				qryPr.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T620"))

				Dim subFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
				subFilter.AddSimplePart("6T999", riCustomerOrContract.Owner)
				subFilter.AddSimplePart("6T620", riCustomerOrContract.Key)

				' NOT around the AND sub-filter excludes exactly the given owner and key pair.
				qryPr.Where.Parts.Add(New clSQLQueryNew.clConditionNOT(subFilter.GetSQL))

				qryPr.Distinct = True
				' A row count of zero makes MakeBool return False, so the flag becomes True.
				bCustomerCL = Not MakeBool(qryPr.GetRows(Me.DataBlock).Count)

				' Reuses the query with its field list and Distinct setting; only the conditions
				' are rebuilt.
				qryPr.Where.Parts.Clear()
				qryPr.Where.AddSimplePart("6T66S", Me.Key)
				qryPr.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T620"))

				qryPr.Where.AddSimplePart("6T999", riCustomerOrContract.Owner)
				qryPr.Where.AddSimplePart("6T620", riCustomerOrContract.Key, mdPublicEnums.enClause_Operator.Clause_NotEqual)

				bContractCL = Not MakeBool(qryPr.GetRows(Me.DataBlock).Count)
			End If

			If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

			If bCustomerCL Then
				' Customer-level items for MgNr, queried with bRV True.
				Dim oKuId As New clRowIdentifier(Me.MgNr, xtbl.KU.Table)
				Call CheckAndCreateDocsAndProperties(oKuId, oCase, GetChecklistItems(oKuId, True, False, Nothing), Nothing)
				If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
			End If

			If bContractCL Then
				If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

				' Product-level items, where the "80" identifier combines MgNr with the contract's
				' owner, followed by customer items restricted to that product.
				Dim oVtKuId As New clRowIdentifier(Me.MgNr, riCustomerOrContract.Owner, "80")
				Call CheckAndCreateDocsAndProperties(oVtKuId, oCase, GetChecklistItems(oVtKuId, True, False, Nothing), Nothing)

				Call CheckAndCreateDocsAndProperties(New clRowIdentifier(Me.MgNr, xtbl.KU.Table), oCase, GetChecklistItemsForProduct(New clRowIdentifier(Me.MgNr, xtbl.KU.Table), True, False, riCustomerOrContract.Owner, Nothing).GetRowDataList(Me.DataBlock), Nothing)
				If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
			End If
			If riCustomerOrContract.TableID = "20" Then
				If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

				' The contract's own checklist, again with bRV True.
				Call CheckAndCreateDocsAndProperties(riCustomerOrContract, oCase, GetChecklistItems(riCustomerOrContract, True, False, Nothing), Nothing)
				If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
			End If

			If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

			' For a customer identifier, the customer's checklist is read with bRV False.
			If riCustomerOrContract.TableID = "10" Then
				Call CheckAndCreateDocsAndProperties(riCustomerOrContract, oCase, GetChecklistItems(riCustomerOrContract, False, False, Nothing), Nothing)
			End If
			If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)

			Dim liContracts = Me.GetContracts(False)
			' No contract reachable through the default UT join, so sources are looked up per
			' product and per 6T620 contract through GetSourceForIdentifiers.
			If liContracts.Count = 0 Then
				If riCustomerOrContract.TableID = "10" Then
					If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

					' For each product, only the source UT rows whose target 6T610 is this
					' customer produce items, and each row becomes the source identifier of its
					' documents.
					Call GetProducts().ForEach(Sub(strProduct As String)
												   Dim oKuProduct As New clRowIdentifier(Me.MgNr, strProduct, "80")
												   Call GetSourceForIdentifiers(oKuProduct).Where(Function(oTestRow) oTestRow.FieldData("6T610", Nothing).ValueString.Equals(riCustomerOrContract.Key)).ToList.ForEach(Sub(oRow As clRowData)
																																														  Call CheckAndCreateDocsAndProperties(oKuProduct, oCase, GetChecklistItems(oKuProduct, False, False, oRow), oRow.Identifier)
																																													  End Sub)
											   End Sub)

					If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
					If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

					Call GetContracts(True).ForEach(Sub(oContract As clRowData)
														Call GetSourceForIdentifiers(oContract.Identifier).Where(Function(oTestRow) oTestRow.FieldData("6T610", Nothing).ValueString.Equals(riCustomerOrContract.Key)).ToList.ForEach(Sub(oRow As clRowData)
																																																 Call CheckAndCreateDocsAndProperties(oContract.Identifier, oCase, GetChecklistItems(oContract.Identifier, False, False, oRow), oRow.Identifier)
																																															 End Sub)
													End Sub)
				Else
					' For a contract, target customers and product-level items are refreshed only
					' when it is the first contract of its owner.
					If bContractCL Then
						For Each rdRN In Me.GetRNs
							Call Me.CheckAndCreateDocsAndProperties(rdRN.Identifier, oCase, Me.GetChecklistItems(rdRN.Identifier, False, False, Nothing), Nothing)
						Next

						Call GetProducts().ForEach(Sub(strProduct As String)
													   Dim oKuProduct As New clRowIdentifier(Me.MgNr, strProduct, "80")
													   Call GetSourceForIdentifiers(oKuProduct).Where(Function(oTestRow) oTestRow.Owner.Equals(riCustomerOrContract.Owner)).ToList.ForEach(Sub(oRow As clRowData)
																																								Call CheckAndCreateDocsAndProperties(oKuProduct, oCase, GetChecklistItems(oKuProduct, False, False, oRow), oRow.Identifier)
																																							End Sub)
												   End Sub)
					End If

					' Contract checklists use the UT rows whose 6T620 equals the given contract
					' key as sources.
					Call GetContracts(True).ForEach(Sub(oContract As clRowData)
														Call GetSourceForIdentifiers(oContract.Identifier).Where(Function(oTestRow) oTestRow.FieldData("6T620", Nothing).ValueString.Equals(riCustomerOrContract.Key)).ToList.ForEach(Sub(oRow As clRowData)
																																																 Call CheckAndCreateDocsAndProperties(oContract.Identifier, oCase, GetChecklistItems(oContract.Identifier, False, False, oRow), oRow.Identifier)
																																															 End Sub)
													End Sub)
				End If

				If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
			Else
				If oProgress IsNot Nothing Then oProgress.Message = _T("", Nothing)

				' Each contract from the default join gets its checklist with bRV False and this
				' process as the source.
				Call liContracts.ForEach(Sub(oContract As clRowData)
											 Call CheckAndCreateDocsAndProperties(oContract.Identifier, oCase, GetChecklistItems(oContract.Identifier, False, False, Nothing), Nothing)
										 End Sub)

				If oProgress IsNot Nothing Then oProgress.Increment(1, Nothing)
			End If
		End Sub

		''' <summary>
		''' Erzeugt bei Bedarf neues Pflichtdokument bzw. aktualisiert Property ohne Löschen des letzten Status
		''' </summary>
		Private Sub CheckAndCreateDocsAndProperties(ByVal oId As clRowIdentifier, oCase As clCase, ByVal oItems As List(Of clRowData), Optional ByVal oSourceIdentifier As clRowIdentifier = Nothing)
			' Without an explicit source, this process is recorded as the document source.
			If oSourceIdentifier Is Nothing Then oSourceIdentifier = Me.Identifier

			#Region "Splitting Pre- and Post-Entitlement RequestedDocuments into separate lists"

				Dim documentTypeIDs As New List(Of Pair(Of String, clRequestedDocumentInformation))
				Dim optionalPostEntitlementDocumentTypeIDs As New List(Of Pair(Of String, clRequestedDocumentInformation))

				' Documents always need to be present before the entitlement of the customer process
				Dim mandatoryPostEntitlementDocumentTypeIDsWithDay As New Dictionary(Of Integer, List(Of Pair(Of String, clRequestedDocumentInformation)))

				Dim optionalPostEntitlementDocumentTypeIDsWithDay As New Dictionary(Of Integer, List(Of Pair(Of String, clRequestedDocumentInformation)))

				Dim propertyFolderIDs As New List(Of String)

				' Rows without 6V805 only contribute a property folder from 6V804. Otherwise 6V806
				' decides mandatory or optional, and a filled 6V3B9 groups the row under that
				' integer, which later becomes the role type. Example: 6V805 "X", 6V806 True and
				' 6V3B9 3 goes to the mandatory dictionary under key 3.
				Call oItems.ForEach(Sub(oRow As clRowData)
										If oRow.FieldData("6V805", Nothing).Empty Then
											If Not oRow.FieldData("6V804", Nothing).Empty Then
												propertyFolderIDs.Add(oRow.FieldData("6V804", Nothing).ValueString)
											End If
											Return
										End If

										If oRow.FieldData("6V806", Nothing).ValueBoolean Then
											' Documents always need to be present before the customer process specifies entitlement
											If oRow.FieldData("6V3B9", Nothing).ValueIntegerNullable.HasValue Then
												If Not mandatoryPostEntitlementDocumentTypeIDsWithDay.ContainsKey(oRow.FieldData("6V3B9", Nothing).ValueInteger) Then
													mandatoryPostEntitlementDocumentTypeIDsWithDay.Add(oRow.FieldData("6V3B9", Nothing).ValueInteger, New List(Of Pair(Of String, clRequestedDocumentInformation)))
												End If

												mandatoryPostEntitlementDocumentTypeIDsWithDay(oRow.FieldData("6V3B9", Nothing).ValueInteger).Add(New Pair(Of String, clRequestedDocumentInformation)(oRow.FieldData("6V805", Nothing).ValueString, New clRequestedDocumentInformation(oRow)))
											Else
												documentTypeIDs.Add(New Pair(Of String, clRequestedDocumentInformation)(oRow.FieldData("6V805", Nothing).ValueString, New clRequestedDocumentInformation(oRow)))
											End If

										Else
											If oRow.FieldData("6V3B9", Nothing).ValueIntegerNullable.HasValue Then
												If Not optionalPostEntitlementDocumentTypeIDsWithDay.ContainsKey(oRow.FieldData("6V3B9", Nothing).ValueInteger) Then
													optionalPostEntitlementDocumentTypeIDsWithDay.Add(oRow.FieldData("6V3B9", Nothing).ValueInteger, New List(Of Pair(Of String, clRequestedDocumentInformation)))
												End If

												optionalPostEntitlementDocumentTypeIDsWithDay(oRow.FieldData("6V3B9", Nothing).ValueInteger).Add(New Pair(Of String, clRequestedDocumentInformation)(oRow.FieldData("6V805", Nothing).ValueString, New clRequestedDocumentInformation(oRow)))
											Else
												optionalPostEntitlementDocumentTypeIDs.Add(New Pair(Of String, clRequestedDocumentInformation)(oRow.FieldData("6V805", Nothing).ValueString, New clRequestedDocumentInformation(oRow)))
											End If
										End If
									End Sub)

			#End Region

			#Region "Creating mandatory contract documents if needed"
					' Order of creation: mandatory without role, optional without role, mandatory
					' per role, then optional per role.
					Call documentTypeIDs.ForEach(Sub(p As Pair(Of String, clRequestedDocumentInformation))
													 Call CheckOrAddRequestedDocument(oId, oCase, p.Key, True, oSourceIdentifier, Nothing, p.Value)
												 End Sub)

					Call optionalPostEntitlementDocumentTypeIDs.ForEach(Sub(p As Pair(Of String, clRequestedDocumentInformation))
																			Call CheckOrAddRequestedDocument(oId, oCase, p.Key, False, oSourceIdentifier, Nothing, p.Value)
																		End Sub)
					For Each kvp As KeyValuePair(Of Integer, List(Of Pair(Of String, clRequestedDocumentInformation))) In mandatoryPostEntitlementDocumentTypeIDsWithDay
						For Each p As Pair(Of String, clRequestedDocumentInformation) In kvp.Value
							Call CheckOrAddRequestedDocument(oId, oCase, p.Key, True, oSourceIdentifier, kvp.Key, p.Value)
						Next
					Next

					For Each kvp As KeyValuePair(Of Integer, List(Of Pair(Of String, clRequestedDocumentInformation))) In optionalPostEntitlementDocumentTypeIDsWithDay
						For Each p As Pair(Of String, clRequestedDocumentInformation) In kvp.Value
							Call CheckOrAddRequestedDocument(oId, oCase, p.Key, False, oSourceIdentifier, kvp.Key, p.Value)
						Next
					Next
			#End Region

			#Region "Creating checklist-items based property folders"
					' Without central events, writes one archive row per property folder unless a
					' row with the same target, source, 801 = 1 and folder already exists.
					If Not Settings.DBProps.UseCentralEvents.Value Then
						Call propertyFolderIDs.ForEach(Sub(strPropertyFolderID As String)
														   Dim oHelpMessagesConfig As New clArchive.clArchiveConfig(oId.TableID)

														   ' Check whether the event has already been set somewhere in the past.
														   Dim qryArchive As New clSQLQueryNew(oHelpMessagesConfig.ArchiveTable, enSqlFlags.None)
														   qryArchive.Fields.Add(New clSQLQueryNew.clGroupFunctionField(oHelpMessagesConfig.KeyFieldID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.KeyFieldID, oId.Key)
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.ArchiveTable.OwnerField, oId.Owner)
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.SourceIDFieldID, oSourceIdentifier.Key)
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.SourceOwnerFieldID, oSourceIdentifier.Owner)
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.SourceTableFieldID, oSourceIdentifier.TableID)
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.ArchiveTable.TableID & "801", 1)
														   qryArchive.Where.AddSimplePart(oHelpMessagesConfig.ArchiveTable.TableID & "802", strPropertyFolderID)
														   ' A count of zero means no matching archive row
														   ' exists yet, so a new one is created and saved at
														   ' once.
														   If MakeInt(Me.DataBlock.DataEngine.GetValueFromQuery(qryArchive, False, Nothing, True)) = 0 Then
															   ' Save property info to archive table.
															   Dim rdArchive As New clRowData(oHelpMessagesConfig.ArchiveTable)
															   rdArchive.Status = clRowData.enRowStatus.enPreparedForAdding
															   rdArchive.SetAutoCounterKey(oHelpMessagesConfig.ArchiveTable, Me.DataBlock)
															   rdArchive.Owner = oId.Owner

															   rdArchive.SetFieldData(oHelpMessagesConfig.EventClassFieldID, clEvent.enEventClass.enProperty, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.KeyFieldID, oId.Key, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.ArchiveTable.TableID & "801", True, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.ArchiveTable.TableID & "802", strPropertyFolderID, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.SourceIDFieldID, oSourceIdentifier.Key, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.SourceOwnerFieldID, oSourceIdentifier.Owner, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.SourceTableFieldID, oSourceIdentifier.TableID, False)
															   rdArchive.SetFieldData(oHelpMessagesConfig.SubjectFieldID, 0, False)
															   rdArchive.Save(Me.DataBlock, Nothing, Nothing)
														   End If
													   End Sub)
					Else
						' With central events, the property is set through clProperty for the
						' target and source.
						Call propertyFolderIDs.ForEach(Sub(strPropertyFolderID As String)
														   Call clProperty.SetPropertyByPropertyID(DataBlock, oId, strPropertyFolderID, Nothing, Nothing, oSourceIdentifier, Nothing)
													   End Sub)
					End If
			#End Region
		End Sub

		''' <summary>
		''' Validates whether a document requesting the given target, type, mandatory state and contact already exists
		''' and creates it if not.
		''' </summary>
		''' <param name="oId">The target the requested document will be bound to.</param>
		''' <param name="oCase">The transfercase the document is created for.</param>
		''' <param name="strDmsType">The type of the requested document.</param>
		''' <param name="bMandatory">Determines whether the document is mandatory or not.</param>
		''' <param name="oSourceIdentifier">The source of the document information, e.g. the row in the contract for which it is requested.</param>
		''' <param name="nRoleType">The role type used to query for contact to create the document for.</param>
		''' <param name="oDocumentInformation">The information needed to create the requested document.</param>
		Private Sub CheckOrAddRequestedDocument(ByVal oId As clRowIdentifier, ByVal oCase As clCase, ByVal strDmsType As String, ByVal bMandatory As Boolean, ByVal oSourceIdentifier As clRowIdentifier, ByVal nRoleType As Nullable(Of Integer), ByVal oDocumentInformation As clRequestedDocumentInformation)
			' With a role type, one document is created per resolved contact that has none yet,
			' and no contacts means no documents. Without a role type, one document is created per
			' target, type and mandatory flag if none exists.
			If nRoleType IsNot Nothing Then
				' For customers and contract we need to find the contact for the role type on the customer.
				Dim oKUId As clRowIdentifier = oId
				' For contract or customer-product targets with a UT source, contacts are resolved
				' from the UT's target customer (6T610). If 6T610 is empty, the target itself is
				' used.
				If oId.TableID.IsAnyOf("20", "80") AndAlso oSourceIdentifier IsNot Nothing AndAlso oSourceIdentifier.TableID = "6T" Then
					Dim strDbrn As String = MakeText(Me.DataBlock.GetDomFirst("6T610", New String()() {New String() {"6T000", oSourceIdentifier.Key}, New String() {"6T999", oSourceIdentifier.Owner}}))
					If mdTools.IsNotEmpty(strDbrn) Then
						oKUId = New clRowIdentifier(strDbrn, xtbl.KU.Table)
					End If
				End If

				For Each oContactIdentifier In Me.GetRolesForTarget(oKUId, nRoleType, 0)
					If Not Me.CheckExistingDocument(oId, oSourceIdentifier, strDmsType, bMandatory, oContactIdentifier) Then
						Dim oRd As clRequestedDocument = Me.CreateRequestedDocument(oId, oCase, strDmsType, bMandatory, oSourceIdentifier, oDocumentInformation)
						oRd.ContactID = oContactIdentifier.Key
						Call oRd.Save(Nothing, New clDataBlock.clSaveSession(oRd.Identifier, oCase))
					End If
				Next
			Else
				If Not Me.CheckExistingDocument(oId, oSourceIdentifier, strDmsType, bMandatory, Nothing) Then
					Dim oRd As clRequestedDocument = Me.CreateRequestedDocument(oId, oCase, strDmsType, bMandatory, oSourceIdentifier, oDocumentInformation)
					Call oRd.Save(Nothing, New clDataBlock.clSaveSession(oRd.Identifier, oCase))
				End If
			End If
		End Sub

		Private Function CreateRequestedDocument(ByVal oId As clRowIdentifier, ByVal oCase As clCase, ByVal strDmsType As String, ByVal bMandatory As Boolean, ByVal oSourceIdentifier As clRowIdentifier, ByVal oDocumentInformation As clRequestedDocumentInformation) As clRequestedDocument
			' Builds a new RD row with an autocounter key but does not save it; callers save it.
			' When the source is a UT row, TargetID is cleared and later filled by
			' TransferDocumentsAndProperties from the UT's target. oCase must be set because its
			' Key is read.
			Dim oRd As New clRequestedDocument(Me.DataBlock, Me.DataBlock.GetNewRowWithAutocounter(xtbl.RD.Table, Nothing))
			oRd.Target = oId
			If oSourceIdentifier.TableID = "6T" Then oRd.TargetID = Nothing
			oRd.TargetObject = oSourceIdentifier
			oRd.Mandatory = bMandatory
			oRd.DMSType = strDmsType
			oRd.CaseID = oCase.Key
			oRd.LegalForm = oDocumentInformation.LegalForm
			oRd.RequirementReport = oDocumentInformation.RequirementReport
			Return oRd
		End Function

		''' <summary>
		''' Creates a list of identifiers describing if they should receive documents or properties.
		''' If a role type is given a list of contacts potentially identifying as the contact person
		''' will be returned.
		''' </summary>
		''' <param name="oId">The identifier to the target the list of tagets is fetched for.</param>
		''' <param name="nRoleType">The role type used to determine whether the target itself or assigned contacts will be returned.</param>
		''' <returns>The targets for the requested documents/properties.</returns>
		''' <remarks>The method is recursive!</remarks>
		Private Function GetRolesForTarget(ByVal oId As clRowIdentifier, ByVal nRoleType As Nullable(Of Integer), Optional ByVal nDepth As Int32 = 0) As List(Of clRowIdentifier)
			' Resolves a target to its AD row: a contract through 20610 and the customer's 106B0,
			' "80" by using its key as a customer, "10" directly, and "B0" as itself. It then
			' returns the B0895 contacts registered for nRoleType. Contacts whose own B0891 is
			' non-zero are expanded recursively. Without a role type the list is empty.
			Dim oResult As New List(Of clRowIdentifier)

			' nDepth starts at 0 and grows by one per level. A call entered with a depth above 20
			' shows an error and adds nothing from that branch.
			If nDepth > 20 Then
				mdTools.ShowError(_T("", Nothing))
				Return oResult
			Else
				nDepth += 1
			End If

			If nRoleType IsNot Nothing Then
				' First, the target needs to be determined because the rolse are saved at the AnsprechpartnerDaten.
				Dim oAD As clRowIdentifier = Nothing
				' Contracts and RNs are linked via customers, so we first need to get to the customer the contract/rn belongs to.
				Select Case oId.TableID
					Case "20"
						oAD = New clRowIdentifier(MakeText(clDataEngine.GetDom(Me.DataBlock, "106B0", enDOMFunction.DOMFirst, New clRowIdentifier(MakeText(clDataEngine.GetDom(Me.DataBlock, "20610", enDOMFunction.DOMFirst, oId, True)), xtbl.KU.Table), True)), xtbl.AD.Table)
					Case "80"
						oAD = New clRowIdentifier(MakeText(clDataEngine.GetDom(Me.DataBlock, "106B0", enDOMFunction.DOMFirst, New clRowIdentifier(oId.Key, xtbl.KU.Table), True)), xtbl.AD.Table)
					Case "10"
						oAD = New clRowIdentifier(MakeText(clDataEngine.GetDom(Me.DataBlock, "106B0", enDOMFunction.DOMFirst, oId, True)), xtbl.AD.Table)
					Case "B0"
						oAD = oId.Clone
				End Select

				' For the actual target there might again be role definitions resulting in specific contacts.
				Dim qryContacts As New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
				qryContacts.Fields.Add("B0895")
				qryContacts.Where.AddSimplePart("B06B0", oAD.Key)
				qryContacts.Where.AddSimplePart("B0891", nRoleType)
				qryContacts.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B0895"))

				Dim oAnsprechpartner As Object(,) = Me.DataBlock.GetDataEngine().GetListFromQuery(qryContacts, False, False, Nothing, True, -1)
				If oAnsprechpartner IsNot Nothing Then

					' For Each visits every element of the two-dimensional result, which here is
					' one B0895 value per row.
					For Each oAnp In oAnsprechpartner
						Dim oAnpRi As New clRowIdentifier(MakeText(oAnp), xtbl.AD.Table)
						If MakeInt(clDataEngine.GetDom(Me.DataBlock, "B0891", enDOMFunction.DOMFirst, oAnpRi, True)) <> 0 Then
							' the found contact offers further levels and needs to be further be iterated to list bottom contacts.
							oResult.AddRange(Me.GetRolesForTarget(oAnpRi, nRoleType, nDepth))
						Else
							' The found contact is a bottom contact and the requested document or property will be created for it.
							oResult.Add(oAnpRi)
						End If
					Next
				End If
			End If

			Return oResult
		End Function

		''' <summary>
		''' Checks whether a document with given criteria, including contact, already exists.
		''' </summary>
		''' <param name="riTarget">The identifier of the target object to filter by.</param>
		''' <param name="riObject">The identifier of the object causing the necessity of the requested document.</param>
		''' <param name="strDMSType">The type of the document to check.</param>
		''' <param name="bMandatory">Whether documents of type strdmsType must be mandatory or not.</param>
		''' <param name="riContact">The identifier of the contact to filter by or nothing if not to validate containing contact.</param>
		Private Function CheckExistingDocument(ByVal riTarget As clRowIdentifier, ByVal riObject As clRowIdentifier, ByVal strDMSType As String, ByVal bMandatory As Boolean, Optional ByVal riContact As clRowIdentifier = Nothing) As Boolean
			' Counts RD rows for the target, source object, DMS type and mandatory flag. A contact
			' is compared only when its table is "B0".
			Dim qryRD As New clSQLQueryNew(xtbl.RD.Table, enSqlFlags.None)
			qryRD.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7U000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
			' For a UT source on a contract or customer-product target, the stored target key
			' 7U805 must be empty, matching the cleared TargetID from CreateRequestedDocument, and
			' the target table is not compared.
			If riObject.TableID = "6T" AndAlso riTarget.TableID.IsAnyOf("20", "80") Then
				qryRD.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7U805"))
				qryRD.Where.AddSimplePart("7U809", riObject.TableID)
				qryRD.Where.AddSimplePart("7U810", riObject.Owner)
			Else
				qryRD.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "7U805", "7U807", "7U806"))
			End If
			qryRD.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riObject, "7U808", "7U810", "7U809"))

			qryRD.Where.AddSimplePart("7U811", strDMSType)
			qryRD.Where.AddSimplePart("7U813", bMandatory)
			If riContact IsNot Nothing AndAlso riContact.TableID = "B0" Then
				qryRD.Where.AddSimplePart("7U6B0", riContact.Key)
			End If

			Return MakeBool(Me.DataBlock.GetDataEngine().GetBoolFromQuery(qryRD, False, Nothing))
		End Function

		''' <summary>
		''' Checks whether the Uebertragungsvorgang is at least activated and thus requested documents
		''' needed for transfer cases are not needed any more.
		''' </summary>
		Private Function IsDone(ByVal oCase As clCase) As Boolean
			' True when the case has a completion date or a completion user, or when 6T69C counts
			' above zero over this process's UT rows.
			Dim qryDone As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
			qryDone.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T69C", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
			qryDone.Where.AddSimplePart("6T66S", Me.Key)
			qryDone.Where.AddSimplePart("6T999", Me.Owner)

			If oCase.Completed IsNot Nothing OrElse Not mdTools.IsEmpty(oCase.CompletedBy) OrElse MakeInt(Me.DataBlock.DataEngine.GetValueFromQuery(qryDone, False, Nothing, True)) > 0 Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Gets the rows to which a given identifier, actually one of Product, Contract or RN, refers to.
		''' </summary>
		Private Function GetSourceForIdentifiers(ByVal oID As clRowIdentifier) As List(Of clRowData)
			' For "80", returns one UT row per target customer (lowest UT_ID) among this process's
			' rows of that owner whose source contract belongs to customer BNId. For "20", returns
			' every UT row with that contract key and owner. Any other table yields a single row
			' for this process.
			Dim strSQL As String = ""
			Dim dbParams As New List(Of DbParameter)
			If oID.TableID = "80" Then
				strSQL = "with FinalDataset as
					(
						SELECT Agentur_UT_Uebertragungen.*, row_number() over(PARTITION BY UT_ZielMgNr ORDER BY UT_ID) AS ROWNUM
						FROM Agentur_UT_Uebertragungen
						INNER JOIN Agentur_VT_Vertraege ON VT_VertragsNr = UT_QuellVertragsNr AND VT_Owner = UT_Owner
						WHERE VT_MgNr = @BNId
						AND UT_Owner = @UTOwner
						AND UT_Vorgang = @UTVorgang
					)
					SELECT * FROM FinalDataset
					WHERE ROWNUM = 1"
				dbParams.Add(DBLayer.NewParameter("UTVorgang", Me.Key))
				dbParams.Add(DBLayer.NewParameter("UTOwner", oID.Owner))
				dbParams.Add(DBLayer.NewParameter("BNId", oID.Key))
			ElseIf oID.TableID = "20" Then
				Dim qryUT As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
				qryUT.Fields.AddRange(xtbl.UT.Table.Fields)
				qryUT.Where.AddSimplePart("6T620", oID.Key)
				qryUT.Where.AddSimplePart("6T999", oID.Owner)
				' The contract case passes no parameters, since the values are built into the
				' generated SQL.
				strSQL = qryUT.GetSQL
			Else
				Return New List(Of clRowData) From {New clRowData(Me.Identifier)}
			End If

			Return clDataEngine.GetRowDataList(Me.DataBlock, strSQL, dbParams.ToArray)
		End Function


		''' <summary>
		''' Collects the items of the checklists of all associated products.
		''' </summary>
		''' <param name="bRequired">If true, only requested documents will be read. Otherwise documents that will not be created for the source table.</param>
		''' <param name="bRV">Indicates whether to query for the checklist of the RV (the new contract) or for an already existing, vorvertraglicher contract. Grifft in param rdSourceUT */</param>
		''' <param name="rdSourceUT">Optionally references the recipient of the transfer which triggered for instance this checklist, usually the 'new' contract.</param>
		Private Function GetChecklistItems(ByVal oId As clRowIdentifier, ByVal bRV As Boolean, ByVal bRequired As Boolean, Optional ByVal rdSourceUT As clRowData = Nothing) As List(Of clRowData)
			' Returns nothing when Typ is empty or the table is not one of B0, 10, 80 or 20.
			' Customer and person targets combine one query per product of the process with UNION
			' ALL. Example: products P1 and P2 give two queries in one statement. Other targets
			' use their own Owner as the product.
			Dim strProducts As List(Of String)

			Dim liResult As New List(Of clRowData)
			If IsEmpty(Me.Typ) Then
				mdTracer.TraceInfo("clUebertragungsvorgang.GetChecklistItems() : Übertragungsart ist leer")
				Return liResult
			End If

			If Not mdTools.IsOneOf(oId.TableID, New String() {"B0", "10", "80", "20"}) Then Return liResult

			Dim strSQL As String = ""
			If oId.TableID = "10" OrElse oId.TableID = "B0" Then
				' In case of a person or the source table being a kunde it will be returned a query which unions the sql definitions of the checklist querys for each product
				' and we use sql to improve performance. If it were to be, especially during the change of product process, that multiple querys would be executed
				' there would be a performance bottleneck.

				strProducts = GetProducts()
				Dim liSQL As New List(Of String)
				For Each str As String In strProducts
					liSQL.Add(GetChecklistItemsForProduct(oId, bRV, bRequired, str, rdSourceUT).GetSQL)
				Next

				strSQL = String.Join(vbNewLine & "UNION ALL" & vbNewLine, liSQL)
			Else
				strSQL = GetChecklistItemsForProduct(oId, bRV, bRequired, oId.Owner, rdSourceUT).GetSQL
			End If

			Return clDataEngine.GetRowDataList(Me.DataBlock, strSQL, Nothing)
		End Function

		''' <summary>
		''' Returns all checklist based items where the order of the english defined filter conditions represents the 'priority'
		''' for the queried items. The query defined here filters and breaks out of processing if a sufficient level is reached.
		''' E.g. contract theoretically offers a valid broker but by having defined customer-contact that is further used.
		''' </summary>
		''' <param name="strProduct">The product for which the query will be create. Needed because of sql performance reasons.</param>
		Private Function GetChecklistItemsForProduct(ByVal oId As clRowIdentifier, ByVal bRV As Boolean, ByVal bRequired As Boolean, ByVal strProduct As String, Optional ByVal rdSourceUT As clRowData = Nothing) As clSQLQueryNew
			' Finds the contact type (B0891) and the participation types (20829) that narrow the
			' checklist. With bRV False and a source UT row, both come from that row's target
			' customer and contract instead of oId.
			Dim qryADTyp As New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
			qryADTyp.Fields.Add("B0891")
			If oId.TableID = "B0" Then
				qryADTyp.Where.AddSimplePart("B0000", oId.Key)
			ElseIf oId.TableID = "10" Then
				qryADTyp.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
				qryADTyp.Where.AddSimplePart("10000", oId.Key)
				qryADTyp.Where.AddSimplePart("10999", oId.Owner)
			ElseIf oId.TableID = "80" Then
				If Not bRV AndAlso rdSourceUT IsNot Nothing Then
					qryADTyp.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
					qryADTyp.Where.AddSimplePart("10000", rdSourceUT.FieldData("6T610", Nothing).ValueString)
					qryADTyp.Where.AddSimplePart("10999", Me.Owner)
				Else
					qryADTyp.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
					qryADTyp.Where.AddSimplePart("10000", oId.Key)
					qryADTyp.Where.AddSimplePart("10999", Me.Owner)
				End If
			ElseIf oId.TableID = "20" Then
				qryADTyp.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
				If Not bRV AndAlso rdSourceUT IsNot Nothing Then
					qryADTyp.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
					qryADTyp.Where.AddSimplePart("10000", rdSourceUT.FieldData("6T610", Nothing).ValueString)
					qryADTyp.Where.AddSimplePart("10999", Me.Owner)
				Else
					qryADTyp.From.AddTable(xtbl.VT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
					qryADTyp.Where.AddSimplePart("20000", oId.Key)
					qryADTyp.Where.AddSimplePart("20999", oId.Owner)
				End If
			End If

			Dim qryBA As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
			qryBA.Fields.Add("20829")
			If oId.TableID = "20" Then
				If Not bRV AndAlso rdSourceUT IsNot Nothing Then
					qryBA.Where.AddSimplePart("20000", rdSourceUT.FieldData("6T620", Nothing).Value)
					qryBA.Where.AddSimplePart("20999", rdSourceUT.Owner)
				Else
					qryBA.Where.AddSimplePart("20000", oId.Key)
					qryBA.Where.AddSimplePart("20999", oId.Owner)
				End If
			ElseIf oId.TableID = "80" Then
				If Not bRV AndAlso rdSourceUT IsNot Nothing Then
					Dim qryNEW_VT_VERTRAG As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
					qryNEW_VT_VERTRAG.Fields.Add("20610")
					qryNEW_VT_VERTRAG.Where.AddSimplePart("20000", rdSourceUT.FieldData("6T620", Nothing).Value)
					qryNEW_VT_VERTRAG.Where.AddSimplePart("20999", rdSourceUT.Owner)
					qryNEW_VT_VERTRAG.MaxRecords = 1

					' For a product target built from a UT source, participation types come from
					' the contracts of the customer that owns the source contract.
					qryBA.Where.AddSimpleInPart("20610", qryNEW_VT_VERTRAG)
					qryBA.Where.AddSimplePart("20999", rdSourceUT.Owner)
				Else
					qryBA.Where.AddSimplePart("20610", oId.Key)
					qryBA.Where.AddSimplePart("20999", oId.Owner)
				End If
			ElseIf oId.TableID = "10" Then
				' For a customer with bRV False, the customer's own contracts are used once any UT
				' row of the process has 6T320 set; until then the process customer MgNr is used.
				If Not bRV Then
					Dim qryVT As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
					qryVT.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
					qryVT.Where.AddSimplePart("6T66S", Me.Key)
					qryVT.Where.AddSimplePart("6T724", Me.Owner)
					qryVT.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T320"))
					If Me.DataBlock.GetDataEngine().GetIntFromQuery(qryVT, False, Nothing) > 0 Then
						qryBA.Where.AddSimplePart("20610", oId.Key)
					Else
						qryBA.Where.AddSimplePart("20610", Me.MgNr)
					End If
				Else
					qryBA.Where.AddSimplePart("20610", oId.Key)
				End If
			End If

			' Without bRV and without a source row, contracts are joined to the process through
			' 6T320; otherwise through 6T620. Either way only this process's UT rows match.
			If Not bRV AndAlso rdSourceUT Is Nothing AndAlso mdTools.IsOneOf(oId.TableID, New String() {"20", "80"}) Then
				qryBA.From.AddTable(xtbl.UT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("6T", "20", "6T320", "20000", "6T999", "20999", Nothing, True, False, True, False, False, False))
			Else
				qryBA.From.AddTable(xtbl.UT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("6T", "20", "6T620", "20000", "6T999", "20999", Nothing, True, False, True, False, False, False))
			End If

			qryBA.Where.AddSimplePart("6T66S", Me.Key)
			qryBA.Where.AddSimplePart("6T724", Me.Owner)

			' The enumerated list of beteiligungsarts, the order of terms is important!
			Dim arrBetArt As Object(,) = Me.DataBlock.GetDataEngine().GetListFromQuery(qryBA, False, False, Nothing, True, -1)
			Dim liBetArt As New List(Of String)
			If arrBetArt IsNot Nothing Then
				' Length counts all elements, which equals the row count because only one field is
				' selected. Empty values are dropped.
				For i As Int32 = 0 To arrBetArt.Length - 1
					If IsNotEmpty(MakeText(arrBetArt(i, 0))) Then liBetArt.Add(MakeText(arrBetArt(i, 0)))
				Next
			End If

			' Only the first value the query returns is used.
			Dim strMaxADTyp As String = Me.DataBlock.GetDataEngine().GetStrFromQuery(qryADTyp, False, Nothing)

			Return Me.CheckListItemsQuery(bRV, bRequired, strProduct, oId.TableID, strMaxADTyp, liBetArt.ToArray)
		End Function

		''' <summary>
		''' Filters CL items by Typ, by 6V801 for bRV or 6V802 otherwise, by 6V806 when bRequired,
		''' by level 6V803 (B0 is treated as 10), by product 6V999 and by 6V807 False. Items with an
		''' empty 6V6B9 or 6V800 always match. Example: an empty strADTyp keeps only items whose
		''' 6V6B9 is empty.
		''' </summary>
		Private Function CheckListItemsQuery(ByVal bRV As Boolean, ByVal bRequired As Boolean, ByVal strProduct As String, ByVal strEbene As String, Optional ByVal strADTyp As String = Nothing, Optional ByVal arrBetArt As String() = Nothing) As clSQLQueryNew
			Dim qryCL As New clSQLQueryNew(xtbl.CL.Table, enSqlFlags.None)
			qryCL.Fields.AddRange(xtbl.CL.Table.Fields)
			qryCL.Where.AddSimplePart("6V66U", Me.Typ)
			If bRV Then
				qryCL.Where.AddSimplePart("6V801", True)
			Else
				qryCL.Where.AddSimplePart("6V802", True)
			End If
			If bRequired Then
				qryCL.Where.AddSimplePart("6V806", True)
			End If
			qryCL.Where.AddSimplePart("6V803", If(strEbene = "B0", "10", strEbene))
			qryCL.Where.AddSimplePart("6V999", strProduct)
			qryCL.Where.AddSimplePart("6V807", False)

			Dim filterADTyp As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
			filterADTyp.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6V6B9"))
			If Not IsEmpty(strADTyp) Then
				filterADTyp.AddSimplePart("6V6B9", strADTyp)
			End If
			qryCL.Where.Parts.Add(filterADTyp)

			Dim filterBeteiligungsart As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
			filterBeteiligungsart.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6V800"))
			If arrBetArt IsNot Nothing AndAlso arrBetArt.Length > 0 Then
				filterBeteiligungsart.Parts.Add(New clSQLQueryNew.clConditionIn("6V800", arrBetArt))
			End If
			qryCL.Where.Parts.Add(filterBeteiligungsart)

			Return qryCL
		End Function

		''' <summary>
		''' Distinct 6T999 owners of the process's UT rows, which are used as product keys; returns
		''' an empty list when there are none.
		''' </summary>
		Private Function GetProducts() As List(Of String)
			Dim qryUT As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
			qryUT.Fields.Add("6T999")
			qryUT.Where.AddSimplePart("6T66S", Me.Key)
			qryUT.Where.AddSimplePart("6T724", Me.Owner)
			qryUT.Distinct = True

			Dim arrResult As String() = Nothing
			Dim oListe = Me.DataBlock.DataEngine.GetListFromQuery(qryUT, False, False, Nothing, True, -1)

			If oListe IsNot Nothing Then
				' Sized from the first dimension, one entry per returned row.
				ReDim arrResult(oListe.GetUpperBound(0))
				For i As Int32 = 0 To arrResult.Length - 1
					arrResult(i) = MakeText(oListe(i, 0))
				Next
			Else
				arrResult = New String() {}
			End If

			Return arrResult.ToList
		End Function

		''' <summary>
		''' With bRV, contracts are matched through 6T620 and 6T999 of the process's UT rows;
		''' otherwise the table's default join to UT is used.
		''' </summary>
		Private Function GetContracts(bRV As Boolean) As List(Of clRowData)
			Dim qryVT As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
			qryVT.Fields.AddRange(xtbl.VT.Table.Fields)

			If bRV Then
				qryVT.From.AddTable(xtbl.UT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("6T", "20", "6T620", "20000", "6T999", "20999", Nothing, True, False, True, False, False, False))
			Else
				qryVT.From.AddTable(xtbl.UT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
			End If

			qryVT.Where.AddSimplePart("6T66S", Me.Key)
			qryVT.Where.AddSimplePart("6T724", Me.Owner)
			qryVT.Distinct = True

			Return qryVT.GetRowDataList(Me.DataBlock)
		End Function

		''' <summary>
		''' Customers whose key appears as 6T610 in this process's UT rows.
		''' </summary>
		Private Function GetRNs() As List(Of clRowData)
			Dim qryRn As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
			qryRn.Fields.Add("6T610")
			qryRn.Where.AddSimplePart("6T66S", Me.Key)
			qryRn.Where.AddSimplePart("6T724", Me.Owner)
			qryRn.Distinct = True

			Dim qryKu As New clSQLQueryNew(xtbl.KU.Table, enSqlFlags.None)
			qryKu.Fields.AddRange(xtbl.KU.Table.Fields)
			qryKu.Where.AddSimpleInPart("10000", qryRn)

			Return qryKu.GetRowDataList(Me.DataBlock)
		End Function

		''' <summary>
		''' Returns the UT rows of this transfer process
		''' </summary>
		Friend Function GetUTRows() As List(Of clRowData)
			' Every UT row of the process, with no filter on target or contract.
			Dim qryUT = New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
			qryUT.Where.AddSimplePart("6T66S", Me.Key)
			qryUT.Where.AddSimplePart("6T724", Me.Owner)

			Return qryUT.GetRowDataList(Me.DataBlock)
		End Function

		''' <summary>
		''' Returns the UT for a given pair of contract and RN
		''' </summary>
		Private Function GetUT(ByVal strOwner As String, ByVal strQuellVertragsNr As String, ByVal strZielMgNr As String) As clUebertragung
			' Takes the first UT row with the given owner and contract, process owner 6T724 =
			' Owner, and a target that is either empty or equal to strZielMgNr. An untargeted row
			' gets strZielMgNr in memory only. Example: a row with empty 6T610 requested for "R1"
			' comes back with ZielMgNr "R1". A row without Vorgang throws.
			Dim strUTID As String = MakeText(Me.DataBlock.GetDom("6T000", enDOMFunction.DOMFirst, "6T999," & strOwner & "&6T620," & strQuellVertragsNr & "&6T724," & Owner & "&(6T610,empty|6T610," & strZielMgNr & ")", Nothing, Nothing, False))
			If IsEmpty(strUTID) Then
				Return Nothing
			Else
				Dim ret As New clUebertragung(Me.DataBlock, Me.DataBlock.QueryRow(New clRowIdentifier(strUTID, strOwner, xtbl.UT.Table), False))
				If IsEmpty(ret.ZielMgNr) Then ret.ZielMgNr = strZielMgNr
				If IsEmpty(ret.Vorgang) Then
					Throw New MimevelException(_TF("Zum Rechtsnachfolger {0} ist bereits ein Übertragungs-Datensatz mit der ID '{1}' vorhanden, der nicht zu diesem Vorgang gehört!", strZielMgNr, strUTID))
				End If
				Return ret
			End If
		End Function

#End Region

		''' <summary>
		''' Transfers all documents of this trasfercase.
		''' </summary>
		Public Sub TransferDocumentsAndProperties(oUebertragung As clUebertragung, Optional ByVal oCase As clCase = Nothing, Optional ByVal bNoContract As Boolean = False)
			' Alle Dokumentanforderungen des Vorgangs übertragen
			Dim qryRd = New clSQLQueryNew(xtbl.RD.Table, enSqlFlags.None)
			' Moves the requested documents that point to this UT row or to its process onto the
			' real targets, then re-points the UT's events or PJ rows. With bNoContract,
			' contract-level rows are excluded.
			qryRd.Fields.AddRange(xtbl.RD.Table.Fields)

			' Dokumente müssen entweder auf die konkrete Uebertragung zeigen...
			qryRd.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
			Dim filRd As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
			filRd.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUebertragung.Identifier, "7U808", "7U810", "7U809"))
			' oder auf den die Uebertragung durchführenden Trasfervorgang...
			filRd.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oUebertragung.Vorgang, xtbl.UV.Table), "7U808", "7U810", "7U809"))
			qryRd.Where.Parts.Add(filRd)

			If bNoContract Then
				' 7U806 is the target table in the row-identifier condition, so contract targets
				' are left out.
				qryRd.Where.AddSimplePart("7U806", 20, mdPublicEnums.enClause_Operator.Clause_NotEqual)
			End If

			' Dokumente müssen ein Ziel haben
			qryRd.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7U67Q"))
			' das Ziel muss ein Kunde sein
			qryRd.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q801"))

			For Each rdRd As clRowData In qryRd.GetRowDataList(Me.DataBlock)
				Dim orRd As New clRequestedDocument(Me.DataBlock, rdRd)
				' Rows created from a UT source have an empty TargetID; it is filled from the UT's
				' target contract or customer, depending on the target table.
				If orRd.TargetObjectTable = "6T" AndAlso IsEmpty(orRd.TargetID) Then
					If orRd.TargetTable = "20" Then
						orRd.TargetID = oUebertragung.ZielVertragsNr
					ElseIf orRd.TargetTable = "80" Then
						orRd.TargetID = oUebertragung.ZielMgNr
					Else
						Throw New mimevel.common.Exceptions.MimevelException("Wrong SourceTableID in Property of Transfercase for Tansfertarget")
					End If
					Call orRd.Save(Nothing, New clDataBlock.clSaveSession(rdRd.Identifier, oCase))
				End If

				' An invalid target throws. Rows handled in earlier iterations have already been
				' saved.
				If orRd.Target IsNot Nothing AndAlso mdTools.IsValidIdentifier(orRd.Target) Then
					Call orRd.CreateEvent()
				Else
					Throw New MimevelException(String.Format("Invalid target for requested document {0} ot this case.", Me.Key))
				End If
			Next

			If Settings.DBProps.UseCentralEvents.Value = False Then
				' Alle Ereignis der UT übertragen
				Dim qryEv As New clSQLQueryNew(xtbl.EV.Table, enSqlFlags.None)
				qryEv.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUebertragung.Identifier, "70807", "70808", "70806"))
				' With bNoContract, only EV rows that have a 70620 value are kept.
				If bNoContract Then
					qryEv.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("70620"))
				End If
				qryEv.Where.AddSimplePart("70801", True)

				For Each rdEv As clRowData In qryEv.GetRowDataList(Me.DataBlock)
					' Rows without a contract move to the target customer (70610), and all other
					' rows move to the target contract (70620).
					If rdEv.FieldData("70620", Nothing).Empty Then
						Dim oEv As New clEvent(Me.DataBlock, rdEv)
						oEv.SetField("70610", oUebertragung.ZielMgNr)
						Call oEv.Save(Nothing, New clDataBlock.clSaveSession(oEv.Identifier, oCase))
					Else
						Dim oEVV As New clEvent(Me.DataBlock, rdEv)
						oEVV.SetField("70620", oUebertragung.ZielVertragsNr)
						Call oEVV.Save(Nothing, New clDataBlock.clSaveSession(oEVV.Identifier, oCase))
					End If
				Next
			Else
				Dim qryPJ = New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
				qryPJ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oUebertragung.Identifier, "7M808", "7M809", "7M807"))
				If bNoContract Then
					' With bNoContract, PJ rows whose 7M800 is 20 are skipped.
					qryPJ.Where.AddSimplePart("7M800", 20, mdPublicEnums.enClause_Operator.Clause_NotEqual)
				End If
				For Each rdPJ In qryPJ.GetRowDataList(Me.DataBlock)
					' 7M800 decides the new 7M801: the target contract for "20", the target
					' customer for "80". Any other value throws, and earlier rows stay saved.
					If rdPJ.FieldData("7M800", Nothing).ValueString = "20" Then
						rdPJ.SetFieldData("7M801", oUebertragung.ZielVertragsNr, False)
					ElseIf rdPJ.FieldData("7M800", Nothing).ValueString = "80" Then
						rdPJ.SetFieldData("7M801", oUebertragung.ZielMgNr, False)
					Else
						Throw New MimevelException("Wrong SourceTableID in Property of Transfercase for Tansfertarget")
					End If
					Call rdPJ.Save(Me.DataBlock, Nothing, Nothing)
				Next
			End If
		End Sub
	End Class
