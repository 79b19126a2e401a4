' Wraps one carer record as a row object and attaches the carer's lookups to it: balances, target
' provisions, properties, documents, career history, sales quotas and care agreements. Every
' SetCarer overload ends in the clRowData overload. That overload drops the cached Address and
' BankAccount helpers and resets CalcTerm before filling the fields, so the lazy accessors are
' rebuilt for each newly bound row. Most query methods filter on BetreuerNr or Key together with
' Owner, so a carer must be bound before they are called. Settings.DBProps flags switch property
' handling between clProperty and the older per-row store, and they disable GetBalance under the
' new booking system.
Imports eAgentur.Core
Imports eAgentur.Interfaces
Imports mimevel
Imports mimevel.common.csharp
Imports mimevel.common
Imports System.Xml.XPath
Imports mimevel.common.Exceptions

Public Class clCarer
	Inherits clRowObjectsBase

	''' <summary>
	''' Backing fields for the FieldID-tagged properties below. Status and Eintrittsdatum are typed
	''' Object rather than a value type, so they are not forced to a typed default.
	''' </summary>
	Dim _BetreuerNr As String
	Dim _Status As Object
	Dim _Eintrittsdatum As Object
	Dim _KarrierestufeOhneHistorie As Integer
	Dim _VAT As Boolean
	Dim _Versteckt As Boolean
	Dim _StrukturBetreuer As String
	Dim _AddressID As String
	Dim _Name2 As String

	''' <summary>
	''' Supplies the date window used by GetCalcTermBalance. SetCarer resets it to the current term
	''' whenever a row is bound.
	''' </summary>
	Public CalcTerm As New clCalcTerms()

	Overrides ReadOnly Property TableID As String
		Get
			' Uses the same table as SetCarer, CurrentCarer and GetCarerForTarget, so identifiers
			' built there match this object.
			Return xtbl.BE.Table.TableID
		End Get
	End Property

	''' <summary>
	''' Leaves the object unbound: BetreuerNr and Owner stay empty until SetCarer or CurrentCarer is
	''' called.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)

	End Sub

	''' <summary>
	''' Binds by carer number through SetCarer(String), which assumes the table's default owner.
	''' </summary>
	Public Sub New(ByVal oDataBlock As clDataBlock, strBeNr As String)
		MyBase.New(oDataBlock)
		SetCarer(strBeNr)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, oRI As clRowIdentifier)
		MyBase.New(oDataBlock)
		SetCarer(oRI)
	End Sub

	''' <summary>
	''' Binds an already loaded row through the base constructor instead of through SetCarer.
	''' </summary>
	Public Sub New(ByVal oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)

	End Sub

	Public Overrides Sub SetDefaults()
		MyBase.SetDefaults()

		' Sets the same default owner that SetCarer(String) and GetStrukturCarer assume when they
		' build identifiers.
		Me.SetField(xtbl.BE.Owner, xtbl.BE.Table.DefaultOwner)
	End Sub

	<FieldID(xtbl.BE.BeNr)> _
	Public Property BetreuerNr() As String
		Get
			Return Me._BetreuerNr
		End Get
		Set(ByVal Value As String)
			Me._BetreuerNr = Value
		End Set
	End Property

	<FieldID(xtbl.BE.Status)> _
	Public Property Status() As Object
		Get
			Return Me._Status
		End Get
		Set(ByVal Value As Object)
			Me._Status = Value
		End Set
	End Property

	<FieldID(xtbl.BE.Eintritt)> _
	Public Property Eintrittsdatum() As Object
		Get
			Return Me._Eintrittsdatum
		End Get
		Set(ByVal Value As Object)
			Me._Eintrittsdatum = Value
		End Set
	End Property

	<FieldID(xtbl.BE.Karriere)> _
	Public Property KarrierestufeOhneHistorie() As Integer
		Get
			Return Me._KarrierestufeOhneHistorie
		End Get
		Set(ByVal Value As Integer)
			Me._KarrierestufeOhneHistorie = Value
		End Set
	End Property

	<FieldID(xtbl.BE.USt)> _
	Public Property VAT() As Boolean
		Get
			Return Me._VAT
		End Get
		Set(ByVal Value As Boolean)
			Me._VAT = Value
		End Set
	End Property

	<FieldID(xtbl.BE.Versteckt)> _
	Public Property Versteckt() As Boolean
		Get
			Return Me._Versteckt
		End Get
		Set(ByVal Value As Boolean)
			Me._Versteckt = Value
		End Set
	End Property

	<FieldID(xtbl.BE.StrukturBeNr)> _
	Public Property StrukturBetreuer() As String
		Get
			Return Me._StrukturBetreuer
		End Get
		Set(ByVal Value As String)
			Me._StrukturBetreuer = Value
		End Set
	End Property

	<FieldID(xtbl.BE.AddressID)> _
	Public Property AddressID() As String
		Get
			Return Me._AddressID
		End Get
		Set(ByVal Value As String)
			Me._AddressID = Value
		End Set
	End Property

	<Obsolete("NICHT MEHR BENUTZEN!! .Name2 ist jetzt .Address.FirmaZusatz")>
	<FieldID(xtbl.BE.Name2)>
	Public Property Name2() As String
		Get
			Return Me._Name2
		End Get
		Set(ByVal Value As String)
			Me._Name2 = Value
		End Set
	End Property

	'Festlegen der Persönlichen Daten hinzufügen

	<Obsolete(".Address benutzen")> _
	Public Function Anrede() As String
		' Each obsolete accessor forwards to Address. The first call therefore creates the cached
		' clAddress, and after SetCarer clears the cache these accessors read from the newly bound
		' carer.
		Return Me.Address.Anrede
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function Titel() As String
		Return Me.Address.Titel
	End Function

	<Obsolete(".Address benutzen")> _
	Function Nachname() As String
		Return Me.Address.Nachname
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function Vorname() As String
		Return Me.Address.Vorname
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function Strasse() As String
		Return Me.Address.Strasse
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function PLZ() As String
		Return Me.Address.PLZ
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function Land() As String
		Return Me.Address.Land
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function Wohnort() As String
		Return Me.Address.Wohnort
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function EMail() As String
		' Maps to the first e-mail slot, EMail1, and to no other address field.
		Return Me.Address.EMail1
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function Firma() As String
		Return Me.Address.Firma
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function FirmaZusatz() As String
		Return Me.Address.FirmaZusatz
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function FirmaSitz() As String
		Return Me.Address.FirmaSitz
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function FirmaGruendung() As String
		Return Me.Address.FirmaGruendung
	End Function

	<Obsolete(".Address benutzen")> _
	Public Function RegisterNr() As String
		Return Me.Address.RegisterNr
	End Function

	<Obsolete(".Address benutzen")> _
	Function Registergericht() As String
		Return Me.Address.Registergericht
	End Function

	Public Sub CurrentCarer()
		' Binds whichever row the data block currently holds for the carer table, through the same
		' path as the other overloads.
		Me.SetCarer(DataBlock.GetRow(xtbl.BE.Table.TableID, False))
	End Sub

	Public Sub SetCarer(ByVal strBeNr As String)
		' Always uses the table's default owner. A carer stored under another owner must be bound
		' through the clRowIdentifier overload.
		Me.SetCarer(New clRowIdentifier(strBeNr, xtbl.BE.Table.DefaultOwner, xtbl.BE.Table))
	End Sub

	Public Sub SetCarer(ByVal oRI As clRowIdentifier)
		' Loads the row for the identifier and passes it on, so all overloads share one binding
		' path.
		Me.SetCarer(DataBlock.QueryRow(oRI, False))
	End Sub

	''' <summary>
	''' Bindet des Zeilenobjekt an
	''' </summary>
	''' <param name="oRow">Das Zeilen-Objekt</param>
	''' <remarks></remarks>
	Public Sub SetCarer(ByVal oRow As clRowData)
		' Both helpers were built for the previous row. Clearing them makes Address and
		' BankAccount recreate them for the new row on their next access.
		moAddress = Nothing
		moBankAccount = Nothing

		' Resets CalcTerm to the current term, so a term chosen while another carer was bound does
		' not carry over.
		CalcTerm.SetByTerm(CurrentCalcTerm.Term, False)

		' Runs last, after the caches have been cleared and the term has been reset.
		Me.FillObject(oRow)

	End Sub
	''' <summary>
	''' Lazily created cache behind Address. SetCarer sets it back to Nothing.
	''' </summary>
	Dim moAddress As clAddress = Nothing

	Public ReadOnly Property Address() As clAddress
		Get
			' Built on first access from the data block and this carer, then reused until the next
			' SetCarer call.
			If moAddress Is Nothing Then
				moAddress = New clAddress(Me.DataBlock, Me)
			End If
			Return moAddress
		End Get
	End Property

	''' <summary>
	''' Lazily created cache behind BankAccount. Like moAddress, SetCarer clears it.
	''' </summary>
	Private moBankAccount As clBankAccountLight = Nothing

	Public ReadOnly Property BankAccount() As clBankAccountLight
		Get
			If moBankAccount Is Nothing Then
				moBankAccount = New clBankAccountLight(Me.DataBlock, Me)
			End If
			Return moBankAccount
		End Get
	End Property

	''' <summary>
	''' Without a reference date, returns the stored level. With a date, returns the level from the
	''' career history entry that covers that date, falling back to the stored level.
	''' </summary>
	Public Property Karrierestufe(Optional ByVal dStichtag As Date = Nothing) As Integer
		Get
			' An omitted Date equals Date.MinValue, so omitting the argument or passing MinValue
			' skips the history lookup.
			If dStichtag = Nothing Then
				Return Me.KarrierestufeOhneHistorie
			Else
				Dim oGetListData = Me.GetCareerHistoryForPeriod(dStichtag, dStichtag)
				If oGetListData.Rows.Count Then
					Dim iVal = oGetListData.Rows(0).FieldData(xtbl.KH.Karriere).ValueInteger
				Else
					Dim iVal = Me.KarrierestufeOhneHistorie
				End If

				' The left join keeps the carer row even when no history entry covers the date;
				' IsNull then falls back to BE_Karriere. Missing bounds are widened to 1900-01-01
				' and 2100-12-31. KH_ID DESC picks the newest matching entry. Example: entry 5
				' (from 2020-01-01, open, level 3) and entry 7 (from 2022-01-01, open, level 4)
				' both cover 2023-06-01, and level 4 from entry 7 is returned.
				Return Me.DataBlock.DataEngine.GetIntFromQuery("SELECT TOP 1 IsNull(KH_Karriere, BE_Karriere) " & vbCrLf &
					"FROM Agentur_BE_Betreuer " & vbCrLf &
					"LEFT OUTER JOIN Agentur_KH_KarriereHistorie ON KH_BeNr = BE_BeNr " & vbCrLf &
					"   AND " & mdGlobals.DBLayer.SQLDateParameterObject(dStichtag) & " BETWEEN IsNull(KH_ValidFrom, '" & New Date(1900, 1, 1).ToString("yyyyMMdd") & "') AND IsNull(KH_ValidUntil, '" & New Date(2100, 12, 31).ToString("yyyyMMdd") & "') " & vbCrLf &
					"WHERE BE_BeNr = '" & Replace(Me.BetreuerNr, "'", "''") & "' " & vbCrLf &
					"ORDER BY BE_BeNr, KH_ID DESC", False, Nothing)
			End If
		End Get
		Set(value As Integer)
			' The setter ignores dStichtag and always writes the stored level.
			Me.KarrierestufeOhneHistorie = value
		End Set
	End Property

	Public Function GetStrukturCarer() As clCarer
		' The structure carer is bound by number only, so it resolves under the table's default
		' owner.
		Return New clCarer(DataBlock, StrukturBetreuer)
	End Function

	Public Function CheckPromotion(ByVal DoIt As Boolean) As clMyCollection(Of clPromotion)
		YetToImplement()

	End Function

	Public Function GetCalcTermBalance(Optional ByVal lType As Object = -1, Optional ByVal strCurrency As String = "", Optional ByVal bCalcExclVAT As Boolean = True) As Decimal
		Dim decCalcTermBalance As Decimal
		' Restricts GetBalance to the inclusive date window of the bound CalcTerm.
		decCalcTermBalance = GetBalance(lType, strCurrency, bCalcExclVAT, CalcTerm.FirstDate, CalcTerm.LastDate)
		Return decCalcTermBalance
	End Function

	Public Function GetBalance(Optional ByVal lType As Object = -1, Optional ByVal strCurrency As String = "", Optional ByVal bCalcExclVAT As Boolean = True, Optional ByVal dFromDate As Object = Nothing, Optional ByVal dToDate As Object = Nothing, Optional ByVal strZahlfirma As String = Nothing) As Decimal
		' With the new booking system enabled, this method always throws, before any query is
		' built.
		If Settings.DBProps.UseNewProvBookingSystem.Value Then
			Throw New NotSupportedException("clCarer.GetBalance is for the new ProvBookingSystem not implemented, configure a saldo for the requested acccountingtype and use the saldo function.")
		Else
			Dim iCount As Integer

			Dim objVBs(,) As Object

			Dim vBuchungsart As Object
			Dim dBuchungSumme As Decimal
			Dim dUStSatz As Decimal

			Dim oSQLQuery As clSQLQuery
			oSQLQuery = New clSQLQuery(Me.DataBlock)

			' Sums the booking amounts grouped by VAT rate, so each result row holds one rate and
			' its total.
			oSQLQuery.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
			oSQLQuery.AddTable(xtbl.BB.TableID, "")
			oSQLQuery.AddField(xtbl.BB.BuchungsSumme, "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, clSQLQuery.enExpressionType.NormalField, "")
			oSQLQuery.AddField(xtbl.BB.VAT, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

			' An array of booking keys adds one equality clause per key inside an OR sub-group, so
			' bookings with any listed key are counted.
			If IsArray(lType) Then
				For Each vBuchungsart In lType
					oSQLQuery.AddSimpleWhereClause(xtbl.BB.BuchungsSchluessel, vBuchungsart, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
				Next
			Else
				' The default -1 means no booking-key filter: every key is summed.
				If mdTypes.MakeInt(lType) <> -1 Then
					oSQLQuery.AddSimpleWhereClause(xtbl.BB.BuchungsSchluessel, lType, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
				End If
			End If

			' Both date bounds are inclusive, and each bound is applied only when it is given.
			If Not dFromDate Is Nothing Then
				oSQLQuery.AddSimpleWhereClause(xtbl.BB.BuchungsDatum, dFromDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorGreater, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			End If

			If Not dToDate Is Nothing Then
				oSQLQuery.AddSimpleWhereClause(xtbl.BB.BuchungsDatum, dToDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorLess, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			End If

			If mdTools.IsNotEmpty(strZahlfirma) Then
				oSQLQuery.AddSimpleWhereClause(xtbl.BB.Zahlfirma, strZahlfirma, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			End If

			' An empty currency adds no currency filter, so amounts in every currency are added
			' together.
			If strCurrency <> "" Then
				oSQLQuery.AddSimpleWhereClause(xtbl.BB.Currency, strCurrency, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			End If

			' The query is always limited to this carer's number and owner, whatever else is
			' filtered.
			oSQLQuery.AddSimpleWhereClause(xtbl.BB.BeNr, Me.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.BB.Owner, Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

			' Column 0 holds the summed amount and column 1 the VAT rate of that group. A Nothing
			' result leaves the balance at 0.
			objVBs = Me.DataBlock.GetDataEngine.GetListFromQuery(oSQLQuery)

			If Not objVBs Is Nothing Then
				For iCount = LBound(objVBs) To UBound(objVBs)
					' A group with no VAT rate is treated as rate 0, which makes its net factor 1.
					dUStSatz = mdToolsPrivate.IIf(objVBs(iCount, 1) Is Nothing, 0, mdTypes.MakeDecimal(objVBs(iCount, 1)))
					' Converts gross to net when bCalcExclVAT is set. Example: a group totalling
					' 119 at rate 19 adds 119 × 100 / 119 = 100. Groups with different rates are
					' converted separately and then summed.
					dBuchungSumme += mdTypes.MakeDecimal(objVBs(iCount, 0)) * mdToolsPrivate.IIf(bCalcExclVAT, 100 / (100 + dUStSatz), 1)
				Next
			End If

			GetBalance = dBuchungSumme
		End If

	End Function

	Public Sub Archive(ByVal vEvent As Object, ByVal vSubject As Object, Optional ByVal vDescription As Object = Nothing,
								 Optional ByVal vFileName As Object = Nothing, Optional ByVal clAdditional As Collection = Nothing)
		Dim strEvent As String = mdTypes.MakeText(vEvent)
		Dim strSubject As String = mdTypes.MakeText(vSubject)
		Dim strDescription As String = mdTypes.MakeText(vDescription)
		Dim strDocName As String = mdTypes.MakeText(vFileName)

		' An empty subject or event makes the call return without archiving anything and without
		' raising an error.
		If strSubject = "" Then
			Exit Sub
		End If

		If strEvent = "" Then
			Exit Sub
		End If

		' Links the archive entry to this carer's identifier. The optional argument between the
		' identifier and the collection is left at its default.
		clArchiveManager.Archive(Me.DataBlock, strDocName, strEvent, strSubject, strDescription, Me.Identifier, , clAdditional)
	End Sub

	Public Function GetSollProvision(ByVal oContract As clContract, ByVal strProvType As String, Optional ByVal dDate As Date = Nothing) As clProvision
		'Neue Sollprovision von der Bearbeitung her emulieren
		Dim oProv As clProvision
		Dim oSollProv As mdProvision.clSollProv
		Dim dSigned As Date

		' An omitted dDate is recognised by comparing it with mdDate.ShiftDate(Nothing, 0). In
		' that case the contract's signing date is used instead.
		dSigned = mdToolsPrivate.IIf(dDate = mdDate.ShiftDate(Nothing, 0), mdTypes.MakeDate(oContract.DateSigned), dDate)

		' Builds a target provision set for this carer, the contract's product and tariff, and the
		' requested provision type, then shapes it for the chosen date.
		oSollProv = mdProvision.clSollProv.GetNewSollProv(Me.DataBlock, Me.Owner, Me.BetreuerNr, oContract.ProduktName, oContract.Tarif, strProvType)
		oSollProv(strProvType).ProvShape(dSigned)

		' Only the first shaped entry of the requested type is returned, or Nothing when shaping
		' produced no entries.
		If oSollProv(strProvType).Count > 0 Then
			oProv = oSollProv(strProvType)(0)
		Else
			oProv = Nothing
		End If

		Return oProv
	End Function

	Public Function GetSollProvList(ByVal oContract As clContract, ByVal strProvType As String, Optional ByVal dDate As Date = Nothing) As clMyProvCollection
		' Uses the same rule for an omitted date as GetSollProvision, then leaves building the
		' list to clProvShaper.
		Dim dSigned As Date = mdToolsPrivate.IIf(dDate = mdDate.ShiftDate(Nothing, 0), mdTypes.MakeDate(oContract.DateSigned), dDate)

		Return clProvShaper.GetProvList(Me.DataBlock, oContract, Me.BetreuerNr, strProvType, dSigned)
	End Function

	Public Sub SetProperty(ByVal strProperty As String, Optional ByVal dVon As Date = Nothing, Optional ByVal dBis As Date = Nothing, Optional oValue As Object = Nothing)
		' A property is written only when it is present at neither dVon nor dBis. A non-Nothing
		' oValue forces the write regardless. With both dates omitted, HasProperty checks without
		' any date filter, so any existing entry blocks a new one.
		If (Not Me.HasProperty(strProperty, dVon) AndAlso Not Me.HasProperty(strProperty, dBis)) OrElse oValue IsNot Nothing Then
			' With central events enabled, the write goes entirely to clProperty, including the
			' value.
			If Settings.DBProps.UseCentralEvents.Value Then
				clProperty.SetProperty(DataBlock, Identifier, strProperty, dVon, dBis, , oValue)
			Else
				' The older per-row store has no field for a value here, so passing one raises an
				' error instead of dropping it.
				If oValue IsNot Nothing Then Throw New clArchiveManager.clUsedOldEventModelException("Beim alten Ereignismodell darf direkt kein Wert für eine Eigenschaft übergeben werden.")
				Dim oRowData As clRowData = New clRowData(xtbl.EB.Table)
				' The new row is marked for adding and gets its key from the table's auto counter
				' before any fields are set.
				oRowData.Status = clRowData.enRowStatus.enPreparedForAdding

				oRowData.SetAutoCounterKey(xtbl.EB.Table, Me.DataBlock)
				oRowData.Owner = Me.Owner

				' Links the entry to this carer by Key and flags it as a property rather than an
				' ordinary event.
				oRowData.SetFieldData(xtbl.EB.Key, Me.Key, False)
				oRowData.SetFieldData(xtbl.EB.IsProperty, True, False)
				oRowData.SetFieldData(xtbl.EB.[Property], strProperty, False)

				' An omitted bound leaves that side of the validity window empty, and HasProperty
				' treats an empty side as open.
				If dVon <> Nothing Then
					oRowData.SetFieldData(xtbl.EB.TerminBeginn, dVon, False)
				End If

				If dBis <> Nothing Then
					oRowData.SetFieldData(xtbl.EB.TerminEnde, dBis, False)
				End If

				oRowData.Save(Me.DataBlock)
			End If
		End If
	End Sub

	Public Function HasProperty(strProperty As String, Optional dStichtag As Date = Nothing) As Boolean
		If Settings.DBProps.UseCentralEvents.Value Then
			' With central events enabled, only clProperty is consulted.
			Return clProperty.HasProperty(DataBlock, Identifier, strProperty, dStichtag)
		Else
			Dim oSQLQuery As clSQLQuery
			oSQLQuery = New clSQLQuery(Me.DataBlock)

			' Matches property entries for this carer and owner by name.
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.Key, Me.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.Owner, Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.IsProperty, True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.[Property], strProperty, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			' With a reference date, an entry counts when it starts on or before the date and ends
			' on or after it. An empty start or end counts as open.
			If dStichtag <> Nothing Then
				oSQLQuery.AddSimpleWhereClause(xtbl.EB.TerminBeginn, dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorLessorNull, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
				oSQLQuery.AddSimpleWhereClause(xtbl.EB.TerminEnde, dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorGreaterorNull, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			End If

			oSQLQuery.AddField(xtbl.EB.ID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

			Dim oListData = Me.DataBlock.DataEngine.GetListFromQuery(oSQLQuery, True)

			' Returns True when the older store has a matching entry or clProperty reports the
			' property. The older store is not the only source even in this branch.
			Return oListData IsNot Nothing OrElse clProperty.HasProperty(DataBlock, Identifier, strProperty, dStichtag)
		End If
	End Function

	Public Function GetPropertyValue(strProperty As String, Optional dStichtag As Date = Nothing) As String
		If Settings.DBProps.UseCentralEvents.Value Then
			' With central events enabled, the value comes only from clProperty.
			Return clProperty.GetPropertyValue(DataBlock, Identifier, strProperty, dStichtag)
		Else
			Dim oSQLQuery As clSQLQuery
			oSQLQuery = New clSQLQuery(Me.DataBlock)

			oSQLQuery.AddSimpleWhereClause(xtbl.EB.Key, Me.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.Owner, Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.IsProperty, True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.[Property], strProperty, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			If dStichtag <> Nothing Then
				oSQLQuery.AddSimpleWhereClause(xtbl.EB.TerminBeginn, dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorLessorNull, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
				oSQLQuery.AddSimpleWhereClause(xtbl.EB.TerminEnde, dStichtag, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualorGreaterorNull, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			End If

			' The property value is read from the Bemerkung field of the matching entry.
			oSQLQuery.AddField(xtbl.EB.Bemerkung, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

			' Takes the first value the query returns. When several entries match, no sort order
			' is applied to choose between them.
			Dim strBemerkung As String = DataBlock.ExecLayer.ExecuteScalar(oSQLQuery.SQL)
			' An empty or missing remark falls through to clProperty, so a value stored there is
			' still found.
			If String.IsNullOrEmpty(strBemerkung) Then
				Return clProperty.GetPropertyValue(DataBlock, Identifier, strProperty, dStichtag)
			Else
				Return strBemerkung
			End If
		End If
	End Function

	''' <summary>
	''' Returns a comma-separated list of property names.
	''' </summary>
	Public Function GetProperties() As String
		If Settings.DBProps.UseCentralEvents.Value Then
			' With central events enabled, only the clProperty list is returned.
			Return clProperty.GetProperties(DataBlock, Identifier)
		Else

			Dim oSQLQuery As clSQLQuery
			oSQLQuery = New clSQLQuery(Me.DataBlock)

			Dim objVBs(,) As Object
			Dim iCount As Integer

			Dim strOldProperties, strNewProperties, strProperties As String
			strOldProperties = ""
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.Key, Me.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.Owner, Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			oSQLQuery.AddSimpleWhereClause(xtbl.EB.IsProperty, True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
			' Lists the property names of every flagged entry for this carer, without a date
			' filter.
			oSQLQuery.AddField(xtbl.EB.[Property], "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

			objVBs = Me.DataBlock.DataEngine.GetListFromQuery(oSQLQuery, True)

			If Not objVBs Is Nothing Then
				For iCount = LBound(objVBs) To UBound(objVBs)
					' Each name is prefixed with ", ", which produces a leading separator, for
					' example ", A, B".
					strOldProperties = strOldProperties & ", " & mdTypes.MakeText(objVBs(iCount, 0))
				Next
				' Cuts off the leading separator by starting at character 3. Example: ", A, B"
				' becomes "A, B".
				strOldProperties = mdToolsPrivate.Mid(strOldProperties, Len(", ") + 1, Integer.MaxValue)
			Else
				strOldProperties = ""
			End If

			' Property names from clProperty are merged with those from the older store.
			strNewProperties = clProperty.GetProperties(DataBlock, Identifier)

			' Joins both lists when both are non-empty. Otherwise it returns whichever list is
			' non-empty, or the clProperty result when the older store had none.
			If Not mdTools.IsEmpty(strOldProperties) AndAlso Not mdTools.IsEmpty(strNewProperties) Then
				strProperties = strOldProperties & ", " & strNewProperties
			ElseIf String.IsNullOrEmpty(strOldProperties) Then
				strProperties = strNewProperties
			Else
				strProperties = strOldProperties
			End If

			Return strProperties

		End If
	End Function

	Public Sub AddTransaction(ByVal lKonto As Integer, ByVal dSumme As Double, ByVal dDAte As Date, ByVal strCompany As String,
							 Optional ByVal dVAT As Double = 0, Optional ByVal strCurrency As String = "EUR", Optional ByVal strDescription As String = "", Optional ByVal strDocumentID As String = "")
		Dim oCarerTransaction As clCarerTransaction = New clCarerTransaction(Me.DataBlock)
		oCarerTransaction.Company = strCompany
		oCarerTransaction.AutoGenerated = True

		oCarerTransaction.BetreuerNr = Me.BetreuerNr
		oCarerTransaction.TransactionCurrency = strCurrency

		oCarerTransaction.TransactionDate = dDAte
		oCarerTransaction.TransactionType = lKonto

		oCarerTransaction.VAT = dVAT
		' The same VAT value is stored as both the current and the original rate.
		oCarerTransaction.VAT_Original = dVAT

		oCarerTransaction.DocumentID = strDocumentID

		' An empty description leaves TransactionText at whatever clCarerTransaction already
		' holds.
		If strDescription <> "" Then
			oCarerTransaction.TransactionText = strDescription
		End If

		oCarerTransaction.TransactionValue = dSumme

		oCarerTransaction.Save()
	End Sub

	Public Function GetDocuments(Optional ByVal dDAte As Object = Nothing) As Object
		' Name: 	GetDocuments
		' Input:	dDAte		the date of the documents (optional)
		' Output:	casted array with documentnames, fileservers, fileshares, folders
		' Purpose:	Returns the documents of the carer

		Dim oCustomerDocuments As New clSQLQuery(Me.DataBlock)
		' The columns of the returned array follow the order of these AddField calls: 0 Name, 1
		' BetreuerNr, 2 DKUrl, 3 Pfad, 4 DateiSpeicherSNR, 5 DateiSpeicherShare, 6
		' DateiSpeicherFolder, 7 DokumentenDatum, 8 DokumentenID, 9 wmDocGUID.
		oCustomerDocuments.AddField(xtbl.DK.Name, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.DKUrl, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.Pfad, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.DateiSpeicherSNR, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.DateiSpeicherShare, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.DateiSpeicherFolder, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.DokumentenDatum, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.DokumentenID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		oCustomerDocuments.AddField(xtbl.DK.wmDocGUID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

		oCustomerDocuments.AddSimpleWhereClause(xtbl.DK.BetreuerNr, Me.BetreuerNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
		oCustomerDocuments.AddSimpleWhereClause(xtbl.DK.Owner, Me.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
		' A missing or unusable date adds no date filter. A usable date must match DokumentenDatum
		' exactly.
		If Not mdTypes.IsBad(dDAte) Then
			oCustomerDocuments.AddSimpleWhereClause(xtbl.DK.DokumentenDatum, dDAte, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
		End If

		GetDocuments = Me.DataBlock.GetDataEngine.GetListFromQuery(oCustomerDocuments)
	End Function

	''' <summary>
	''' Returns every history row of this carer and owner whose validity overlaps the given period.
	''' A row qualifies when it starts on or before GueltigBis and ends on or after GueltigAb, and
	''' empty bounds count as open. An omitted bound drops its condition. Example: for 2024-03-01 to
	''' 2024-06-30, a row from 2024-06-30 to 2024-12-31 overlaps because the end day touches it.
	''' </summary>
	Private Function GetCareerHistoryForPeriod(ByVal GueltigAb As Date, ByVal GueltigBis As Date) As clDataEngine.clGetListData
		Dim oSQLQuery = New clSQLQueryNew(enSqlFlags.None)
		oSQLQuery.From.Table = xtbl.KH.Table
		oSQLQuery.Fields.AddRange(xtbl.KH.Table.Fields)
		oSQLQuery.Where.AddSimplePart(New clRowData.clFieldData(xtbl.KH.BeNr, Me.BetreuerNr))
		oSQLQuery.Where.AddSimplePart(New clRowData.clFieldData(xtbl.KH.Owner, Me.Owner))
		If GueltigBis <> Nothing Then
			oSQLQuery.Where.AddSimplePart(New clRowData.clFieldData(xtbl.KH.ValidFrom, GueltigBis), mdPublicEnums.enClause_Operator.Clause_EqualorLessorNull)
		End If
		If GueltigAb <> Nothing Then
			oSQLQuery.Where.AddSimplePart(New clRowData.clFieldData(xtbl.KH.ValidUntil, GueltigAb), mdPublicEnums.enClause_Operator.Clause_EqualorGreaterorNull)
		End If

		Return Me.DataBlock.GetDataEngine.GetListNew(oSQLQuery)
	End Function

	''' <summary>
	''' Writes a career level for the period GueltigAb to GueltigBis; a Nothing bound means open
	''' on that side. A row with exactly the same bounds is updated in place. An open-ended row
	''' starting before GueltigAb is closed the day before GueltigAb. Any other overlapping row
	''' raises an MimevelException, and so do duplicates of either kind.
	''' </summary>
	Public Function SetCareer(ByVal strStrukturBeNr As String, ByVal nKarriereStufe As Integer, ByVal GueltigAb As Date, ByVal GueltigBis As Date) As String
		' Both bounds must be set for the order check to apply. An open bound on either side is
		' never rejected here.
		If GueltigAb <> Nothing AndAlso GueltigBis <> Nothing AndAlso GueltigBis < GueltigAb Then Throw New MimevelException("clCarer.SetCareer: GueltigBis muss nach GueltigAb liegen")

		Dim oGetListData = Me.GetCareerHistoryForPeriod(GueltigAb, GueltigBis)

		Dim oPrevRow As clRowData = Nothing
		Dim oRow As clRowData = Nothing

		' Every row that overlaps the requested period is classified. Any row that is neither an
		' exact match nor an open-ended predecessor aborts the whole call before anything is
		' saved.
		For Each oRowData In oGetListData.Rows
			Dim ValidFrom = oRowData.FieldData(xtbl.KH.ValidFrom).ValueDate
			Dim ValidUntil = oRowData.FieldData(xtbl.KH.ValidUntil).ValueDate
			If GueltigAb = ValidFrom AndAlso GueltigBis = ValidUntil Then
				If oRow Is Nothing Then
					oRow = oRowData
				Else
					Throw New MimevelException($"clCarer.SetCareer: Die Karrierhistorie für Betreuer {BetreuerNr} hat mehrfache Einträge im Zeitbereich {GueltigAb:d} - {GueltigBis:d}")
				End If
			ElseIf GueltigAb <> Nothing AndAlso ValidUntil = Nothing AndAlso ValidFrom < GueltigAb Then
				If oPrevRow Is Nothing Then
					oPrevRow = oRowData
				Else
					Throw New MimevelException($"clCarer.SetCareer: Die Karrierhistorie für Betreuer {BetreuerNr} hat mehrfache Einträge ohne Gültig-bis Datum")
				End If
			Else
				' The three errors only describe the kind of overlap. Any remaining overlapping
				' row is rejected in every case.
				If GueltigAb <> Nothing AndAlso (ValidUntil > GueltigAb OrElse ValidUntil = Nothing) Then
					Throw New MimevelException($"clCarer.SetCareer: Die Karrierhistorie für Betreuer {BetreuerNr} hat bereits einen Eintrag nach dem {GueltigAb:d}")
				ElseIf GueltigBis <> Nothing AndAlso ValidFrom < GueltigBis Then
					Throw New MimevelException($"clCarer.SetCareer: Die Karrierhistorie für Betreuer {BetreuerNr} hat bereits einen Eintrag, der vor dem {GueltigBis:d} beginnt")
				Else
					Throw New MimevelException($"clCarer.SetCareer: Die Karrierhistorie für Betreuer {BetreuerNr} überschneidet sich im Zeitbereich {GueltigAb:d} - {GueltigBis:d}")

				End If
			End If
		Next

		Dim oCareerHistory As clCareerHistory

		' The predecessor is saved first. Example: a row from 2023-01-01 with no end is closed on
		' 2023-12-31 when the new period starts on 2024-01-01.
		If oPrevRow IsNot Nothing Then
			oCareerHistory = New clCareerHistory(Me.DataBlock, oPrevRow)
			oCareerHistory.ValidUntil = ShiftDate(GueltigAb, -1)
			oCareerHistory.Save()
		End If

		' An exact match is updated in place. Otherwise a new row is created with only the bounds
		' that were given.
		If oRow IsNot Nothing Then
			oCareerHistory = New clCareerHistory(Me.DataBlock, oRow)
		Else
			oCareerHistory = New clCareerHistory(Me.DataBlock)
			oCareerHistory.BetreuerNr = Me.BetreuerNr
			If GueltigAb <> Nothing Then
				oCareerHistory.ValidFrom = GueltigAb
			End If
			If GueltigBis <> Nothing Then
				oCareerHistory.ValidUntil = GueltigBis
			End If
		End If

		' An empty strStrukturBeNr falls back to the carer's current structure carer.
		oCareerHistory.StrukturBeNr = Coalesce(strStrukturBeNr, Me.StrukturBetreuer)
		oCareerHistory.Karrierestufe = nKarriereStufe

		' Returns whatever Save returns for the written history row.
		Return oCareerHistory.Save
	End Function

	Public Function GetSalesQuota(strProduct As String, dDateSold As Date?, Optional nRequiredSum As Double? = Nothing, Optional strVertragsNr As String = Nothing, Optional strTarif As String = Nothing) As clSalesQuota
		Dim oSQLQuery = New clSQLQueryNew(xtbl.KO.Table, enSqlFlags.None)

		oSQLQuery.Fields.AddRange(xtbl.KO.Table.Fields)
		oSQLQuery.From.AddTable(xtbl.BE.Table, JOIN_TYPE.INNER_JOIN)
		If dDateSold IsNot Nothing Then
			oSQLQuery.Where.AddSimplePart(xtbl.KO.ValidUntil, dDateSold, enClause_Operator.Clause_EqualorLessorNull)
			oSQLQuery.Where.AddSimplePart(xtbl.KO.ValidFrom, dDateSold, enClause_Operator.Clause_EqualorGreaterorNull)
		End If
		' Quotas must match the product, and the tariff must either equal strTarif or be empty.
		oSQLQuery.Where.AddSimplePart(xtbl.KO.Produkt, strProduct)
		Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
		oFilter.AddSimplePart(xtbl.KO.Tariff, strTarif)
		oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.KO.Tariff))
		oSQLQuery.Where.Parts.Add(oFilter)
		' A quota qualifies when it belongs to this carer. It also qualifies when it belongs to
		' one of the carers above this carer in the structure and passes the additional Versteckt
		' condition.
		Dim oFilterField = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
		oFilterField.AddSimplePart(xtbl.KO.BeNr, Me.Key)
		Dim strCarerStructure = Me.GetStructureCarerCondition()
		If strCarerStructure.Count > 0 Then
			Dim oFilterStruct As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
			oFilterStruct.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.KO.BeNr, strCarerStructure.ToArray))
			oFilterStruct.AddSimplePart(xtbl.BE.Versteckt, Nothing, enClause_Operator.Clause_NotEqual)
			oFilterField.Parts.Add(oFilterStruct)
		End If
		oSQLQuery.Where.Parts.Add(oFilterField)
		' Quotas are sorted by ValidUntil with empty values last. Within that order, this carer's
		' own quotas come before structure quotas, then lower-sorting career levels come first.
		oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.KO.ValidUntil, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))
		oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clComplexSortListEntry($"CASE WHEN {FieldMap(xtbl.KO.BeNr).GetSQL} = '{Replace(Key, "'", "''")}' THEN 1 ELSE 2 END, {FieldMap(xtbl.BE.Karriere).GetSQL} "))

		' With a required sum, the first quota in sort order is returned when its remaining amount
		' covers the sum or it does not enforce a limit. Example: for a required sum of 500, an
		' enforced quota with 300 left is skipped and the next one with 800 left is returned.
		If nRequiredSum IsNot Nothing Then
			For Each objQuota In oSQLQuery.GetRowDataList(DataBlock).ConvertAll(Function(r) New clSalesQuota(DataBlock, r))
				If Convert.ToDouble(objQuota.CheckRemainingQuota(strVertragsNr)) >= nRequiredSum.Value OrElse Not objQuota.EnforceSalesQuota Then
					Return objQuota
				End If
			Next
		Else
			Return oSQLQuery.GetRowDataList(DataBlock).ConvertAll(Function(r) New clSalesQuota(DataBlock, r)).FirstOrDefault()
		End If

		' Also reached when a required sum was given but no quota met it.
		Return Nothing
	End Function

	Public Function GetSalesQuotas(strProduct As String, Optional strTarif As String = Nothing) As List(Of clSalesQuota)
		' Unlike GetSalesQuota, this applies no date filter and no Versteckt condition, and it
		' returns every match.
		Dim oSQLQuery = New clSQLQueryNew(enSqlFlags.None)
		oSQLQuery.From.Table = xtbl.KO.Table
		oSQLQuery.Fields.AddRange(xtbl.KO.Table.Fields)
		oSQLQuery.Where.AddSimplePart(xtbl.KO.Produkt, strProduct)
		Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
		oFilter.AddSimplePart(xtbl.KO.Tariff, strTarif)
		oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.KO.Tariff))
		oSQLQuery.Where.Parts.Add(oFilter)
		Dim oFilterField = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
		oFilterField.AddSimplePart(xtbl.KO.BeNr, Me.Key)
		Dim strCarerStructure = Me.GetStructureCarerCondition()
		If strCarerStructure.Count > 0 Then
			oFilterField.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.KO.BeNr, strCarerStructure.ToArray))
		End If
		oSQLQuery.Where.Parts.Add(oFilterField)
		' Sorted by ValidFrom, then ValidUntil with empty values last, then Summe.
		oSQLQuery.Sort.Add(xtbl.KO.ValidFrom)
		oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.KO.ValidUntil, True, True, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))
		oSQLQuery.Sort.Add(xtbl.KO.Summe)
		Return oSQLQuery.GetRowDataList(DataBlock).ConvertAll(Function(r) New clSalesQuota(DataBlock, r))
	End Function

	Private Function GetStructureCarerCondition() As List(Of String)
		' The recursive query walks up the StrukturBeNr chain from this carer. It stops at rows
		' that point to themselves and returns each ancestor once. Example: A points to B, and B
		' points to C, which points to itself. The result is {B, C}. Single quotes in Key are
		' doubled for the literal.
		Dim strQueryText = <SQL>
					Declare @BeNr VARCHAR(50) = '<%= Replace(Key, "'", "''") %>';

				WITH TempStruktur(SK_BeNr, SK_StrukturBeNr, SK_Level)
				AS
				(
					SELECT BE_BeNr, BE_StrukturBeNr, 0
					FROM Agentur_BE_Betreuer
					Where BE_BeNr = @BeNr And BE_StrukturBeNr != BE_BeNr

					UNION ALL

					SELECT BE_BeNr, BE_StrukturBeNr, SK_Level + 1
					FROM Agentur_BE_Betreuer
					INNER JOIN TempStruktur ON BE_BeNr  = SK_StrukturBeNr 
					AND BE_StrukturBeNr != BE_BeNr
				)

					Select Distinct SK_StrukturBeNr From TempStruktur
				</SQL>.Value

		Dim strCarerStructure = New List(Of String)
		' The query has one column, so each element of the result is one carer number. A Nothing
		' result yields an empty list.
		Dim objDataList = Me.DataBlock.GetDataEngine().GetListFromQuery(strQueryText)
		If objDataList IsNot Nothing Then
			For Each oBeNr In objDataList
				strCarerStructure.Add(mdTypes.MakeText(oBeNr))
			Next
		End If

		Return strCarerStructure
	End Function

	Public Sub ExportCarerToOutlookContacts()
		' The contact is keyed by "Owner/Key", so exporting the same carer again targets the same
		' contact.
		Dim externFolderId As String = $"{Identifier.Owner}/{Identifier.Key}"
		Dim properties As New Dictionary(Of String, String)

		properties.Add("FirstName", Address.Vorname)
		properties.Add("LastName", Address.Nachname)
		properties.Add("Email1Address", Address.EMail1)

		' Only ApplicationException is caught and shown to the user. Any other exception reaches
		' the caller.
		Try
			clOutlook.CreateOrUpdateOutlookContact(externFolderId, properties)
		Catch ex As ApplicationException
			mdTools.ShowError(ex, mdGlobals._T("Der Kontakt konnte nicht in Outlook angelegt werden"), True)
		End Try
	End Sub

	Public Function HasCareAgreement(riCustomer As clRowIdentifier, Optional dStichtag As Date? = Nothing) As Boolean
		' Checks the bound carer through the shared overload.
		Return HasCareAgreement(DataBlock, Identifier, riCustomer, dStichtag)
	End Function

	Public Shared Function HasCareAgreement(oDataBlock As clDataBlock, riCarer As clRowIdentifier, riCustomer As clRowIdentifier, Optional dStichtag As Date? = Nothing) As Boolean
		' A missing reference date defaults to the current moment.
		If dStichtag Is Nothing Then dStichtag = Date.Now

		Dim oQuery = clCareAgreement.GetCareAgreementQuery(riCarer, riCustomer, dStichtag)

		' Adds a count of matching agreement IDs, and the result is read as a Boolean.
		oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.SC.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, "SCEntryExists"))


		Return oDataBlock.DataEngine.GetBoolFromQuery(oQuery)
	End Function

	Public Shared Function GetCareAgreements(oDataBlock As clDataBlock, riCarer As clRowIdentifier, riCustomer As clRowIdentifier, Optional dStichtag As Date? = Nothing) As List(Of clCareAgreement)
		' Uses the same filter and default date as HasCareAgreement, but returns the matching
		' agreements themselves.
		If dStichtag Is Nothing Then dStichtag = Date.Now
		Dim oQuery = clCareAgreement.GetCareAgreementQuery(riCarer, riCustomer, dStichtag)

		Return oQuery.GetRows(Of clCareAgreement)(oDataBlock, Function(db, rd) New clCareAgreement(db, rd))
	End Function

	Public Shared Function GetCarerForTarget(oDataBlock As clDataBlock, riTarget As clRowIdentifier) As clRowIdentifier
		' An empty or missing target yields Nothing without any query.
		If riTarget Is Nothing OrElse riTarget.IsEmpty Then Return Nothing

		Dim strBeNr As String

		Select Case riTarget.TableID
			Case xtbl.KU.Table.TableID
				' Reads the carer number stored on the matching KU row, looked up by MgNr and
				' owner.
				strBeNr = mdTypes.MakeText(oDataBlock.GetDomFirst(xtbl.KU.BeNr, New String()() {
					New String() {xtbl.KU.MgNr, riTarget.Key},
					New String() {xtbl.KU.Owner, riTarget.Owner}
					}))
				' When that row has no carer, the number is taken from the most recent contract
				' for the target. Beginn descending comes first, then VertragsNr descending, with
				' empty values last.
				If mdTools.IsEmpty(strBeNr) Then
					Dim oQuery2 As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
					oQuery2.Fields.Add(xtbl.VT.BeNr)	'Name des Beraters aus dem Vertrag noch ermitteln
					oQuery2.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, xtbl.VT.MgNr, xtbl.VT.t20t10owner))
					'Order by (So können Verträge bei verschiedenen Beratern mit selber KdNr existieren (5-stellige KDnr als Vorschlag))
					'	a. DatumVon DESC	(neuester Kunde wird bevorzugt (falls mehrere aktive (ohne DatumBis))
					'	b. VT_ID DESC	(neuester Vertrag wird bevorzugt)
					oQuery2.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.VT.Beginn, False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enEmptyLast))
					oQuery2.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.VT.VertragsNr, False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enEmptyLast))
					oQuery2.MaxRecords = 1

					strBeNr = oDataBlock.DataEngine.GetStrFromQuery(oQuery2)

				End If
			Case xtbl.VT.Table.TableID
				' Contracts are looked up directly by contract number and owner. This branch
				' returns on its own instead of falling through.
				strBeNr = mdTypes.MakeText(oDataBlock.GetDomFirst(xtbl.VT.BeNr, New String()() {
					New String() {xtbl.VT.VertragsNr, riTarget.Key},
					New String() {xtbl.VT.Owner, riTarget.Owner}
					}))
				If mdTools.IsNotEmpty(strBeNr) Then
					Return New clRowIdentifier(strBeNr, xtbl.BE.Table)
				Else
					Return Nothing
				End If

			Case xtbl.BN.Table.TableID
				' Joins contracts to the BN table, restricted to the current Settings.UID context,
				' and takes the carer of the most recent contract in the same order as above.
				Dim oQuery As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
				oQuery.From.AddTable(xtbl.BN.Table, JOIN_TYPE.INNER_JOIN)
				oQuery.Fields.Add(xtbl.VT.BeNr)      'Name des Veranstalters aus dem Vertrag noch ermitteln
				oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, xtbl.BN.BetNr, xtbl.BN.Owner))
				oQuery.Where.AddSimplePart(xtbl.BN.Kontext, Settings.UID)
				'Order by (So können Verträge bei verschiedenen Veranstaltern mit selber KdNr existieren (8-stellige KdNr als Vorschlag))
				'	a. DatumVon DESC	(neuester Kunde wird bevorzugt (falls mehrere aktive (ohne DatumBis))
				'	b. VT_ID DESC	(neuester Vertrag wird bevorzugt)
				oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.VT.Beginn, False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enEmptyLast))
				oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.VT.VertragsNr, False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enEmptyLast))
				oQuery.MaxRecords = 1

				strBeNr = oDataBlock.DataEngine.GetStrFromQuery(oQuery)
			Case Else
				' An unsupported table is only logged, and the method returns Nothing.
				mdLogger.LogInfo($"{NameOf(clInboxItem)} - {NameOf(GetCarerForTarget)}", $"Unknown TargetTable '{riTarget.TableID}' specified.")
				Return Nothing
		End Select

		' The identifier is built from the carer number and the carer table only, without the
		' target's owner.
		If mdTools.IsNotEmpty(strBeNr) Then
			Return New clRowIdentifier(strBeNr, xtbl.BE.Table)
		Else
			Return Nothing
		End If

	End Function
End Class
