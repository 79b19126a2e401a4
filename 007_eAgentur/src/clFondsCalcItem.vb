''' <summary>
''' Holds one calculation item of a fund calculation run: its stored settings (value type, period,
''' recipient filters, rounding, calculation type or module) plus the working state of one
''' execution. PrepareRun calls Reset and then either loads the existing transaction set or
''' allocates and saves a new one. QueryRecipients fills Recipients from SQL. Calculation code adds
''' results through AddValue and ResultAdd, which lock Werte or Ergebnis for concurrent callers.
''' ConvertValuesToTransactions turns values into transactions through their value types' booking
''' rules. CheckRun reports an error when a transaction ID already exists outside test mode, whereas
''' PrepareRun assigns a new ID only when none exists.
''' </summary>
<TableID("6I")>
Public Class clFondsCalcItem
	Inherits clCheckableNotifyRowObjectsBase

#Region "New/Init/Dispose"
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oID As clRowIdentifier)
		MyBase.New(oDataBlock, oID)
	End Sub

	Public Overrides Sub SetDefaults()
		MyBase.SetDefaults()

		' LockedHoldings is created only here. Reset and LockHolding call members on it directly,
		' so both depend on this default having run.
		Me.LockedHoldings = New List(Of clHolding)
		Me.DynamischesStartDatum = False
		' Level "20" works on contracts (VT table) and "80" on holdings (BN table).
		' QueryRecipients, QueryPreviousValues and GetOrCreateCampaign branch on this value, and
		' CheckRun accepts no other values.
		Me.BerechnungsEbene = "20"
		Me.BerechnungNurPositiv = True
	End Sub
#End Region

	''' <summary>
	''' RunIdentifier is the persisted link to the run row; the Run property builds the run object
	''' from it on demand.
	''' </summary>
	<FieldJoin("6I66H", "6I724", "6H")>
	Public Property RunIdentifier As clRowIdentifier

	Private moRun As clFondsCalcRun

	''' <summary>
	''' The getter keeps the cached run consistent with RunIdentifier. For example, after
	''' RunIdentifier is pointed at another run, the next read loads that run's row anew. It returns
	''' Nothing while both the cache and the identifier are empty.
	''' </summary>
	Public Property Run As clFondsCalcRun
		Get
			' A cached run whose FullID no longer matches the identifier is replaced by a fresh
			' load.
			If moRun IsNot Nothing AndAlso moRun.Identifier.FullID <> RunIdentifier.FullID Then
				moRun = New clFondsCalcRun(Me.DataBlock, Me.DataBlock.GetRow(RunIdentifier, True, False))
			End If

			' This is the first access after construction or after the identifier was set
			' directly: the run row is loaded lazily.
			If moRun Is Nothing AndAlso RunIdentifier IsNot Nothing Then
				moRun = New clFondsCalcRun(Me.DataBlock, Me.DataBlock.GetRow(RunIdentifier, True, False))
			End If

			Return moRun
		End Get
		Set(value As clFondsCalcRun)
			moRun = value
			' The identifier is set together with the cache so that the next get finds matching
			' FullIDs and does not reload the row.
			RunIdentifier = If(value Is Nothing, Nothing, value.Identifier)
		End Set
	End Property

	''' <summary>
	''' The override only attaches field ID 6I999 and passes through to the base. Owner scopes
	''' nearly every query and every value this item creates.
	''' </summary>
	<FieldID("6I999")> Public Overrides Property Owner As String
		Get
			Return MyBase.Owner
		End Get
		Set(ByVal value As String)
			MyBase.Owner = value
		End Set
	End Property

	<FieldID("6I833")> Public Property Anlass As String

	''' <summary>
	''' This is read from the DOM field G1802 of the value type row identified by WertArt and Owner
	''' in the WA table. It is Nothing when no WertArt is set or the item has no DataBlock.
	''' </summary>
	<ColumnStyleAttribute()>
	Public ReadOnly Property WertKategorie As String
		Get
			If String.IsNullOrEmpty(WertArt) OrElse DataBlock Is Nothing Then
				Return Nothing
			Else
				Return MakeText(DataBlock.GetDom("G1802", enDOMFunction.DOMFirst, New clRowIdentifier(WertArt, Me.Owner, xtbl.WA.Table)))
			End If
		End Get
	End Property

	<FieldID("6I6G1")> Public Property WertArt As String
	<FieldID("6I825")> Public Property WertArtUebertragung As String
	<FieldID("6I840")> Public Property WertArtZusatz As String

	<FieldID("6I803")> Public Property Name As String
	<FieldID("6I800")> Public Property GewinnWert As Decimal?
	<FieldID("6I801")> Public Property Nenner As Decimal?
	<FieldID("6I802")> Public Property ZinsSatz As Decimal?
	<FieldID("6I819")> Public Property ZinsGueltigkeit As mdFondsCalc.enZinsZeitraum?
	<FieldID("6I66A")> Public Property TransaktionsID As Integer?
	Public Property TransaktionsSet As clFondsTransactionSet
	Public Property ExchangeRateManager As clExchangeRateManager

	<FieldID("6I804")> Public Property Beschreibung As String
	<FieldID("6I66E")> Public Property Modus As mdFondsCalc.enGewinnMode
	<FieldID("6I805")> Public Property Startdatum As Date?
	<FieldID("6I806")> Public Property DynamischesStartDatum As Boolean
	<FieldID("6I807")> Public Property Enddatum As Date?
	<FieldID("6I808")> Public Property Buchungsdatum As Date?
	<FieldID("6I842")> Public Property Typ As mdFondsCalc.enGewinnCalcType?
	<FieldID("6I811")> Public Property Methode As mdFondsCalc.enGewinnCalcMode
	<FieldID("6I812")> Public Property ExakteBerechnung As Boolean
	<FieldID("6I823")> Public Property Gleichstellung As Boolean
	<FieldID("6I824")> Public Property GleichstellungVorvertraege As Boolean
	<FieldID("6I826")> Public Property GleichstellungModus As mdFondsCalc.enEqualizingMode?
	<FieldID("6I814")> Public Property SofortEinbuchen As Boolean
	<FieldID("6I855")> Public Property NullBuchungenEinbuchen As Boolean
	<FieldID("6I815")> Public Property IndividuellerZinssatz As Boolean
	<FieldID("6I844")> Public Property WerteNurMitBewertung As Boolean
	<FieldID("6I817")> Public Property RundungModus As mdFondsCalc.enRundungsMode?
	<FieldID("6I816")> Public Property RundungStelle As Integer?
	<FieldID("6I818")> Public Property KumulativBuchen As Boolean
	<FieldID("6I838")> Public Property KumulativBuchenNurZuwaechse As Boolean
	<FieldID("6I662")> Public Property Prozedur As String
	<FieldID("6I36A")> Public Property QuellTransaktion As Integer?

	''' <summary>
	''' For the module type, it returns a new built-in module chosen by BerechnungsModul and fed
	''' with the deserialized module parameters. For other types, when Prozedur is set, it returns a
	''' script instance from the ScriptManager keyed by Prozedur in the AT table. It yields Nothing
	''' otherwise, including when BerechnungsModul matches none of the four cases. Typ.Value is read
	''' directly, so Typ must be set before calling.
	''' </summary>
	Public Function GetModule(DataBlock As clDataBlock) As mdBaseScripts.BaseFondsCalculation
		If Typ.Value = mdFondsCalc.enGewinnCalcType.enModule Then
			Select Case BerechnungsModul
				Case mdFondsCalc.enCalcModule.enModuleTaxDeEstg15
					Return New clFondsCalcModuleTaxDeEstg15(Me.BerechnungsModulParameter)
				Case mdFondsCalc.enCalcModule.enModuleTaxDeKeSt
					Return New clFondsCalcModuleTaxDeKest(Me.BerechnungsModulParameter)
				Case mdFondsCalc.enCalcModule.enModuleDepreciation
					Return New clFondsCalcModuleAbschreibung(Me.BerechnungsModulParameter)
				Case mdFondsCalc.enCalcModule.enModuleSharePurchase
					Return New clFondsCalcModuleSharePurchase(Me.BerechnungsModulParameter)
			End Select
		ElseIf mdTools.IsNotEmpty(Prozedur) Then
			Return mdGlobals.ScriptManager.GetScriptInstance(DataBlock, New clRowIdentifier(Prozedur, xtbl.AT.Table), Nothing)
		End If

		Return Nothing
	End Function

	<FieldID("6I809")> Public Property FIDStart As String
	<FieldID("6I810")> Public Property FIDStop As String
	<FieldID("6I629")> Public Property FilterTarif As String
	<FieldID("6I62D")> Public Property FilterTranche As String
	<FieldID("6I831")> Public Property FilterAbfrage As String
	<FieldID("6I830")> Public Property FilterVertragsNr As String
	<FieldID("6I832")> Public Property FilterNotVertragsNr As String
	<FieldID("6I852")> Public Property FilterBeteiligungsNr As String
	''' <summary>
	''' Builds a value for one contract that carries this item's owner, booking date, transaction,
	''' value type suffix and occasion, together with the run's period. BeteiligungsNr comes from
	''' the contract's KundenNr. A null contract leaves both numbers unset. Reading Run.Period
	''' requires the run to be resolvable.
	''' </summary>
	Friend Function AddValue(ByVal WertArt As String, ByVal oContract As clContract, ByVal nValue As Decimal, ByVal strText As String, ByVal strBemerkung As String) As clFondsValue
		Dim oNewWert As New clFondsValue()
		If oContract IsNot Nothing Then
			oNewWert.VertragsNr = oContract.VertragsNr
			oNewWert.BeteiligungsNr = oContract.KundenNr
		End If
		oNewWert.Owner = Me.Owner
		oNewWert.BuchungsDatum = Buchungsdatum
		oNewWert.Transaction = Me.TransaktionsID
		oNewWert.Periode = Run.Period
		oNewWert.BuchungsText = strText
		oNewWert.BuchungsSumme = nValue
		oNewWert.WertArt = WertArt
		oNewWert.WertArtZusatz = Me.WertArtZusatz
		oNewWert.Anlass = Me.Anlass
		oNewWert.Bemerkung = strBemerkung

		' The lock is on the Werte list itself, the same object that ResultAdd locks, so value
		' additions from parallel workers are serialised.
		SyncLock Werte
			Werte.Add(oNewWert)
		End SyncLock

		Return oNewWert
	End Function
	<FieldID("6I853")> Public Property FilterNotBeteiligungsNr As String
	<FieldID("6I854")> Public Property FilterBeteiligungsart As String
	<FieldID("6I843")> Public Property FilterNurAktiv As Boolean
	<FieldID("6I66C")> Public Property SaldoType As clContract.enSaldoArt?
	<FieldID("6I813")> Public Property SaldoLimitType As clContract.enSaldoArt?
	<FieldID("6I68C")> Public Property ShareType As String
	<FieldID("6I822")> Public Property SaldoCurrency As String
	<FieldID("6I837")> Public Property BerechnungsFormel As String
	<FieldID("6I841")> Public Property BerechnungsFeld As String
	<FieldID("6I6B0")> Public Property AddressID As String
	<FieldID("6I6B2")> Public Property Kontoverbindung As String
	<FieldID("6I821")> Public Property ReportList As String
	<FieldID("6I820")> Public Property ReportSingle As String
	<FieldID("6I834")> Public Property AktivAlle As Boolean
	<FieldID("6I835")> Public Property AktivNeue As Boolean
	<FieldID("6I836")> Public Property ZahlungsZweck As Integer?
	<FieldID("6I839")> Public Property ZahlungsWaehrung As clOpos.enCurrencySelector?
	<FieldID("6I661")> Public Property Gegenkonto As Integer?
	<FieldID("6I361")> Public Property GegenkontoHausWaehrung As Integer?
	<FieldID("6I845")> Public Property BerechnungsEbene As String
	<FieldID("6I846")> Public Property BerechnungNurPositiv As Boolean
	<FieldID("6I847")> Public Property BerechnungsWertArt As String
	<FieldID("6I850")> Public Property BerechnungsWertArtZusatz As String
	<FieldID("6I851")> Public Property BerechnungsWertAnlass As String
	<FieldID("6I848")> Public Property BerechnungsModulKonfiguration As String
	<FieldID("6I69E")> Public Property Kampagne As String

	<FieldID("6I856")> Public Property ExchangeRateSource As String
	<FieldID("6I857")> Public Property DueDate As Date?

	''' <summary>
	''' The XML configuration is deserialized on first access and then cached. Reset clears the
	''' cache so the next run reads the configuration again. Changing BerechnungsModulKonfiguration
	''' without Reset keeps returning the old dictionary.
	''' </summary>
	Public ReadOnly Property BerechnungsModulParameter As Dictionary(Of String, Object)
		Get
			If mModuleParams Is Nothing Then
				mModuleParams = clSerializer.DeserializeDictionaryStringObjectXml(BerechnungsModulKonfiguration)
			End If
			Return mModuleParams
		End Get
	End Property
	Private mModuleParams As Dictionary(Of String, Object) = Nothing
	<FieldID("6I849")> Public Property BerechnungsModul As mdFondsCalc.enCalcModule?

	''' <summary>
	''' These three sums are filled by CalcStat from the stored results of TransaktionsID. They are
	''' Nothing when the item has no transaction.
	''' </summary>
	Public Property StatValueSum As Decimal?
	Public Property StatOposSum As Decimal?
	Public Property StatPaymentSum As Decimal?

	Public AutomatischeVerteilung As Boolean = True

	Public Property Recipients As IEnumerable(Of clRowIdentifier)

	Public Property BulkSave As clRowObjectsBulk = New clRowObjectsBulk

	''' <summary>
	''' In append mode, PrepareRun reloads the stored values and transactions.
	''' ConvertValuesToTransactions then skips values that already have a transaction in Ergebnis.
	''' </summary>
	Public Property AppendResults As Boolean
	Public Waehrung As String
	''' <summary>
	''' ZinsTageGesamt and ZinsTageJahr are computed by CalcDateDiffs from the period, Methode and
	''' ZinsGueltigkeit.
	''' </summary>
	Public ZinsTageGesamt As Integer
	Public ZinsTageJahr As Integer

	Public Werte As New List(Of clFondsValue)
	''' <summary>
	''' This maps each value to the amounts already booked for it by earlier transactions, keyed by
	''' booking rule identifier. It is Nothing until QueryPreviousValues runs and again after Reset.
	''' </summary>
	Public PreviousValues As Dictionary(Of clFondsValue, Dictionary(Of clRowIdentifier, Decimal)) = Nothing
	Public Ergebnis As New List(Of clFondsTransaction)
	Private LockedHoldings As List(Of clHolding)

	''' <summary>
	''' Clears all per-run state so the same item can be executed again. Fonds and the module
	''' parameters are dropped so they are re-read lazily. PreviousValues is set back to Nothing
	''' rather than left empty.
	''' </summary>
	Friend Sub Reset()
		LockedHoldings.Clear()

		BewertungsCacheVT.Clear()
		BewertungsCacheBN.Clear()
		Ergebnis.Clear()
		Werte.Clear()
		If Me.PreviousValues IsNot Nothing Then
			Me.PreviousValues.Clear()
			Me.PreviousValues = Nothing
		End If
		Me.ExchangeRateManager = Nothing
		Fonds = Nothing
		mModuleParams = Nothing
	End Sub


	''' <summary>
	''' These caches are keyed by holding number and by contract number. When they hold entries,
	''' GetHolding and GetContract read from them instead of loading rows.
	''' </summary>
	Friend BewertungsCacheBN As New Dictionary(Of String, clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue)
	Friend BewertungsCacheVT As New Dictionary(Of String, clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue)

	''' <summary>
	''' Marks a holding as in process for this item. A second lock on the same holding throws
	''' MassActionProcessLaterException, so the caller can defer that work. Each successful lock
	''' needs a matching UnlockHolding, otherwise the holding stays locked until Reset clears the
	''' list.
	''' </summary>
	Public Sub LockHolding(oHolding As clHolding)
		SyncLock LockedHoldings
			If LockedHoldings.Contains(oHolding) Then
				Throw New MassActionProcessLaterException
			Else
				LockedHoldings.Add(oHolding)
			End If
		End SyncLock
	End Sub

	Public Sub UnlockHolding(oHolding As clHolding)
		SyncLock LockedHoldings
			' Removing a holding that is not locked does nothing.
			LockedHoldings.Remove(oHolding)
		End SyncLock
	End Sub

	Friend Uebertragungen As List(Of clUebertragung)
	Friend UebertragungenUnentgeltlich As List(Of clUebertragung)

	''' <summary>
	''' Builds the recipient SQL from the stored FilterAbfrage, or else from a default
	''' contract-holding join. It then ANDs the owner scope and every configured filter onto the
	''' query and runs it. The rows are reduced to identifiers at BerechnungsEbene, stored in
	''' Recipients, and their count is returned. Both optional limits are comma-separated key lists.
	''' </summary>
	Public Function QueryRecipients(Optional strLimitVertrag As String = Nothing, Optional strLimitBeteiligung As String = Nothing) As Integer
		' The level is needed below to pick filters and to tell GetObjects which objects to
		' extract.
		If Me.BerechnungsEbene Is Nothing Then Throw New mimevel.common.Exceptions.MimevelException("BerechnungsEbene is nothing")
		Dim oSqlDesigner As clSqlDesigner = Nothing
		Dim oParser As New clSQLSplit()
		Dim strSource As String
		If mdTools.IsNotEmpty(FilterAbfrage) Then
			strSource = FilterAbfrage
			' A query saved by the V2 designer carries its designer model as XML after the marker
			' comment. With the new designer enabled, that model is rebuilt instead of the SQL
			' text being used.
			If mdGlobals.Settings.DBProps.UseNewQueryDesigner.Value AndAlso FilterAbfrage.Contains("--GeneratedBySqlDesignerV2") Then
				oSqlDesigner = New clSqlDesigner(DataBlock)
				' Everything after the marker is the XML. For example, "SELECT
				' ...--GeneratedBySqlDesignerV2<x/>" yields "<x/>".
				Dim strXml As String = FilterAbfrage.Substring(FilterAbfrage.IndexOf("--GeneratedBySqlDesignerV2") + "--GeneratedBySqlDesignerV2".Length)
				oSqlDesigner.LoadFromXml(xmlDoc:=XDocument.Parse(strXml))
				Dim htFoundAliases As Boolean = False
				Dim btFoundAliases As Boolean = False
				' The first pass only detects whether some instance of table 20 or 80 already
				' carries its SQL table name as alias. It must finish before the second pass so
				' that an existing alias is not given to a second instance.
				For Each stbl In oSqlDesigner.GetSelectedTableList
					If stbl.moTable.TableID = "20" Then '2000
						If Not htFoundAliases Then
							If MakeText(stbl.GetCustomAlias).Equals(xtbl.VT.Table.SQLTableName) Then
								htFoundAliases = True
							End If
						End If
					ElseIf stbl.moTable.TableID = "80" Then '8000
						If Not btFoundAliases Then
							If MakeText(stbl.GetCustomAlias).Equals(xtbl.BN.Table.SQLTableName) Then
								btFoundAliases = True
							End If
						End If
					End If
				Next

				' When no instance has the alias, the first instance of each table receives it.
				' This lets the FROM check and the owner and filter fields below resolve against
				' that table.
				For Each stbl In oSqlDesigner.GetSelectedTableList
					If stbl.moTable.TableID = "20" Then '2000
						If Not htFoundAliases Then
							stbl.SetCustomAlias(xtbl.VT.Table.SQLTableName)
							htFoundAliases = True
						End If
					ElseIf stbl.moTable.TableID = "80" Then '8000
						If Not btFoundAliases Then
							stbl.SetCustomAlias(xtbl.BN.Table.SQLTableName)
							btFoundAliases = True
						End If
					End If
				Next

				strSource = oSqlDesigner.GetAsSql
				oParser.SQLInputString = strSource
			Else
				' Hand-written SQL may contain @@ user parameters. These are replaced before the
				' text is parsed.
				If strSource.Contains("@@") Then
					strSource = mdReport.ParseUserParameters(DataBlock, New clVBA(DataBlock, "clFondsCalcItem.QueryRecipients"), strSource)
				End If
				oParser.SQLInputString = strSource
			End If
		Else
			'Abfrage bilden
			Dim oStdSql As New clSQLQueryNew
			' The default source is contracts inner-joined to holdings, sorted by owner, holding
			' and contract, with both key and owner columns selected.
			oStdSql.From.Table = xtbl.VT.Table
			oStdSql.Fields.Add("20000")
			oStdSql.Fields.Add("20999")
			oStdSql.From.AddTable(xtbl.BN.Table, JOIN_TYPE.INNER_JOIN)
			oStdSql.Fields.Add("80000")
			oStdSql.Fields.Add("80999")
			oStdSql.Sort.Add("20999")
			oStdSql.Sort.Add("80000")
			oStdSql.Sort.Add("20000")
			oParser.SQLInputString = oStdSql.GetSQL()
		End If

		Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
		' Owner conditions are added only for tables that appear in the FROM part, compared
		' case-insensitively.
		If oParser.SQLFrom.ContainsCI(xtbl.VT.Table.SQLTableName.ToLower) Then oFilter.AddSimplePart("20999", Me.Owner)
		If oParser.SQLFrom.ContainsCI(xtbl.BN.Table.SQLTableName.ToLower) Then oFilter.AddSimplePart("80999", Me.Owner)

		' When neither table is present, no owner restriction can be applied, so the method throws
		' instead of running an unscoped query.
		If oFilter.Parts.Count = 0 Then
			Throw New mimevel.common.Exceptions.MimevelException(mdGlobals._T("67589"))
		End If

		' The call limit and the stored holding filter become separate IN conditions joined by
		' AND, so a holding must be in both lists. For example, limit "1,2" with filter "2,3"
		' leaves only 2.
		If mdTools.IsNotEmpty(strLimitBeteiligung) Then
			oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("80000", mdTools.ParamSplit(strLimitBeteiligung, ",")))
		End If
		If mdTools.IsNotEmpty(FilterBeteiligungsNr) Then
			oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("80000", mdTools.ParamSplit(FilterBeteiligungsNr, ",")))
		End If

		If mdTools.IsNotEmpty(FilterNotBeteiligungsNr) Then
			oFilter.Parts.Add(New clSQLQueryNew.clConditionNotIn("80000", mdTools.ParamSplit(FilterNotBeteiligungsNr, ",")))
		End If
		' Contract-number limits and filters apply only at contract level. At level "80" they are
		' ignored.
		If Me.BerechnungsEbene = "20" Then

			If mdTools.IsNotEmpty(strLimitVertrag) Then
				oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("20000", mdTools.ParamSplit(strLimitVertrag, ",")))
			End If
			If mdTools.IsNotEmpty(FilterVertragsNr) Then
				oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("20000", mdTools.ParamSplit(FilterVertragsNr, ",")))
			End If
			If mdTools.IsNotEmpty(FilterNotVertragsNr) Then
				oFilter.Parts.Add(New clSQLQueryNew.clConditionNotIn("20000", mdTools.ParamSplit(FilterNotVertragsNr, ",")))
			End If
		End If

		If mdTools.IsNotEmpty(FilterTarif) Then
			oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("20629", mdTools.ParamSplit(FilterTarif, ",")))
		End If
		If mdTools.IsNotEmpty(FilterTranche) Then
			oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("2062D", mdTools.ParamSplit(FilterTranche, ",")))
		End If

		If mdTools.IsNotEmpty(FilterBeteiligungsart) Then
			oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("20829", mdTools.ParamSplit(FilterBeteiligungsart, ",")))
		End If
		' Keeps recipients whose configured start/stop fields overlap the period: stop on or after
		' Startdatum (or empty), and start on or before Enddatum. For a period 01.01.15–31.12.15,
		' a stop of 30.06.14 is excluded. Startdatum.Value and Enddatum.Value are read, so the
		' dates must be set when these fields are configured.
		If FilterNurAktiv Then
			If FieldStop() IsNot Nothing Then
				oFilter.AddSimplePart(New clRowData.clFieldData(FieldStop, Startdatum.Value), mdpublicenums.enClause_Operator.Clause_EqualorGreaterorNull)
			End If
			If FieldStart() IsNot Nothing Then
				oFilter.AddSimplePart(New clRowData.clFieldData(FieldStart, Enddatum.Value), mdpublicenums.enClause_Operator.Clause_EqualorLess)
			End If
		End If
		If Me.Typ IsNot Nothing Then
			If Me.Typ = enGewinnCalcType.enTransaction Then
				' For the transaction type with a source transaction, recipients are limited to
				' those with values in the WE table under that transaction for this owner. The
				' subquery column and the compared field depend on the level.
				If Me.QuellTransaktion IsNot Nothing Then
					Dim oTransSql As New clSQLQueryNew(xtbl.WE.Table, enSqlFlags.None)
					oTransSql.Where.AddSimplePart("G0999", Me.Owner)
					oTransSql.Where.AddSimplePart("G066A", Me.QuellTransaktion)
					If Me.BerechnungsEbene = "20" Then
						oTransSql.Fields.Add("G0620")
						oFilter.AddSimpleInPart("20000", oTransSql)
					Else
						oTransSql.Fields.Add("G0680")
						oFilter.AddSimpleInPart("60680", oTransSql)
					End If
				End If
			End If
		End If

		' The combined filter is appended to the parsed WHERE part of the source SQL.
		oParser.AppendSQLWhere(oFilter.GetSQL())

		' The returned count is the number of entries in the resulting dictionary, not the number
		' of query rows.
		Dim oObjectList As Dictionary(Of String, clRowIdentifier) = New clPossibleObjectsList(DataBlock, DataBlock.GetDataEngine.GetDataTableFromQuery(oParser.SQLOutputString, True)).GetObjects(Me.BerechnungsEbene)
		Me.Recipients = oObjectList.Values
		Return oObjectList.Count
	End Function

	''' <summary>
	''' Resolves FIDStart to its field map entry. An empty setting yields Nothing, which drops that
	''' half of the active-period filter in QueryRecipients.
	''' </summary>
	Friend Function FieldStart() As mdFieldmap.FieldMap.Entry
		If mdTools.IsNotEmpty(Me.FIDStart) Then
			Return mdGlobals.FieldMap(Me.FIDStart)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' FIDStop works the same way for the stop side of the active-period filter.
	''' </summary>
	Friend Function FieldStop() As mdFieldmap.FieldMap.Entry
		If mdTools.IsNotEmpty(Me.FIDStop) Then
			Return mdGlobals.FieldMap(Me.FIDStop)
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' The contract's own Zinssatz wins, and GetInterestRate is the fallback. Without a contract
	''' the result is zero. The item's own ZinsSatz is not consulted here.
	''' </summary>
	Public Function GetZinsSatz(Optional oVertrag As clContract = Nothing) As Decimal
		If oVertrag IsNot Nothing Then
			If oVertrag.Zinssatz IsNot Nothing Then
				Return oVertrag.Zinssatz.Value
			Else
				Return oVertrag.GetInterestRate
			End If
		Else
			Return Decimal.Zero
		End If
	End Function


	''' <summary>
	''' This follows the same order as GetZinsSatz but returns Nothing when no contract is given, so
	''' callers can tell "no rate" apart from a rate of zero.
	''' </summary>
	Public Function GetZinsSatzNullable(Optional oVertrag As clContract = Nothing) As Decimal?
		If oVertrag IsNot Nothing Then
			If oVertrag.Zinssatz IsNot Nothing Then
				Return oVertrag.Zinssatz.Value
			Else
				Return oVertrag.GetInterestRateNullable
			End If
		Else
			Return Nothing
		End If
	End Function

	Private Fonds As clFonds = Nothing

	''' <summary>
	''' The fund for Owner is loaded once and cached until Reset clears it.
	''' </summary>
	Public Function GetFonds() As clFonds
		If Fonds Is Nothing Then
			Fonds = mdSollTransactions.GetFonds(DataBlock, Owner)
		End If
		Return Fonds
	End Function

	''' <summary>
	''' Appends a batch of values under the same lock that AddValue uses.
	''' </summary>
	Public Sub ResultAdd(oList As clMyCollection(Of clFondsValue))
		SyncLock Werte
			Werte.AddRange(oList)
		End SyncLock
	End Sub
	''' <summary>
	''' Appends a batch of transactions under a lock on Ergebnis.
	''' </summary>
	Public Sub ResultAdd(oList As clMyCollection(Of clFondsTransaction))
		SyncLock Ergebnis
			Ergebnis.AddRange(oList)
		End SyncLock
	End Sub

	''' <summary>
	''' Appends validation messages to errors and returns a count. Only the general checks raise the
	''' count. Messages from the type-specific checks and from the modules are added without raising
	''' it, so a return of 0 can still come with entries in errors. The warnings list is not used.
	''' </summary>
	Public Function CheckRun(bTestMode As Boolean, warnings As List(Of String), errors As List(Of String)) As Integer

		'''''' Konsistenzen checken
		Dim nCount As Integer = 0

		If Not mdTools.IsOneOf(Me.BerechnungsEbene, "20", "80") Then
			errors.Add(_T("67611"))
			mdTools.Inc(nCount, 1)
		End If

		If Me.Startdatum Is Nothing Then
			errors.Add(_T("67502"))
			mdTools.Inc(nCount, 1)
		End If
		If Me.Enddatum Is Nothing Then
			errors.Add(_T("67503"))
			mdTools.Inc(nCount, 1)
		End If
		If Me.Buchungsdatum Is Nothing Then
			errors.Add(_T("67504"))
			mdTools.Inc(nCount, 1)
		End If

		If String.IsNullOrEmpty(WertArt) Then
			errors.Add(_T("67576"))
			mdTools.Inc(nCount, 1)

		End If

		' Outside test mode, an existing transaction means results already exist for this period;
		' the message asks for that transaction to be deleted first.
		If Not bTestMode Then
			If TransaktionsID IsNot Nothing Then
				errors.Add(_TF("Bei der Berechnung {0}/{1} wurde für diesen Zeitraum schon eine Transaktion ({2}) erstellt. Bitte löschen Sie diese Transaktion zuerst.", Me.Owner, MakeText(Me.Name), TransaktionsID.Value.ToString))
				mdTools.Inc(nCount, 1)
			End If

		End If


		If Me.Typ IsNot Nothing Then
			If Me.Typ = enGewinnCalcType.enField Then
				If String.IsNullOrEmpty(Me.BerechnungsFeld) Then
					errors.Add(_T("67572"))
				End If
			End If
			If Me.Typ = enGewinnCalcType.enSaldo Then
				' A SaldoType of 0 counts as not set.
				If Me.SaldoType Is Nothing OrElse SaldoType = 0 Then
					errors.Add(_T("67568"))
				End If
			End If
			If Me.Typ = enGewinnCalcType.enFormula Then
				If String.IsNullOrEmpty(Me.BerechnungsFormel) Then
					errors.Add(_T("67571"))
				End If
			End If
			If Me.Typ = enGewinnCalcType.enValues Then
				If String.IsNullOrEmpty(Me.BerechnungsWertArt) Then
					errors.Add(_T("67579"))
				End If
			End If
			If Me.Typ = enGewinnCalcType.enShareType Then
				If String.IsNullOrEmpty(Me.ShareType) Then
					errors.Add(_T("67548"))
				End If
			End If
			If Me.Typ = enGewinnCalcType.enModule Then
				If String.IsNullOrEmpty(Me.BerechnungsModulKonfiguration) Then
					errors.Add(_T("67593"))
				End If

				' Each calculation module validates its own parameters against this item, and its
				' messages are added to errors.
				Select Case BerechnungsModul
					Case mdFondsCalc.enCalcModule.enModuleTaxDeEstg15
						errors.AddRange(New clFondsCalcModuleTaxDeEstg15(Me.BerechnungsModulParameter).CheckRun(DataBlock, Me))
					Case mdFondsCalc.enCalcModule.enModuleTaxDeKeSt
						errors.AddRange(New clFondsCalcModuleTaxDeKest(Me.BerechnungsModulParameter).CheckRun(DataBlock, Me))
					Case mdFondsCalc.enCalcModule.enModuleDepreciation
						errors.AddRange(New clFondsCalcModuleAbschreibung(Me.BerechnungsModulParameter).CheckRun(DataBlock, Me))
					Case mdFondsCalc.enCalcModule.enModuleSharePurchase
						errors.AddRange(New clFondsCalcModuleSharePurchase(Me.BerechnungsModulParameter).CheckRun(DataBlock, Me))
				End Select
			End If
		Else
			' An item with no Typ at all is rejected.
			errors.Add(_T("67496"))
		End If

		' Equalisation for prior contracts needs equalisation itself, a transfer value type, and a
		' transfer value type that differs from WertArt.
		If GleichstellungVorvertraege AndAlso Not Gleichstellung Then
			errors.Add(_T("67614"))
			mdTools.Inc(nCount, 1)
		End If
		If GleichstellungVorvertraege AndAlso (mdTools.IsEmpty(WertArtUebertragung)) Then
			errors.Add(_T("67627"))
			mdTools.Inc(nCount, 1)
		End If
		If GleichstellungVorvertraege AndAlso (MakeText(WertArtUebertragung) = MakeText(WertArt)) Then
			errors.Add(_T("67628"))
			mdTools.Inc(nCount, 1)
		End If
		Return nCount
	End Function
	''' <summary>
	''' ZinsTageGesamt is the day count from Startdatum to Enddatum under Methode. ZinsTageJahr is
	''' the yearly base: for yearly validity it equals the period days. For period validity, an
	''' exact one-year span (for example 05.04.15–04.04.16) uses that span, and any other span uses
	''' the calendar year of Startdatum (01.03.15–30.06.15 uses 01.01.15–31.12.15). Other validities
	''' leave ZinsTageJahr unchanged.
	''' </summary>
	Public Sub CalcDateDiffs()
		Me.ZinsTageGesamt = DateDiffForFondsCalc(True, New Date(1900, 1, 1), Me.Startdatum, Me.Enddatum, Me.Methode)
		If ZinsGueltigkeit = enZinsZeitraum.enYearly Then ' pro Jahr
			ZinsTageJahr = ZinsTageGesamt
		ElseIf ZinsGueltigkeit = enZinsZeitraum.enPeriod Then ' pro Zeitraum

			' The condition is true only when Enddatum is one day before the anniversary of
			' Startdatum.
			If New Date(Startdatum.Value.AddYears(1).AddDays(-1).Ticks) = Enddatum.Value Then
				Me.ZinsTageJahr = DateDiffForFondsCalc(True, New Date(1900, 1, 1), Me.Startdatum, Me.Enddatum, Me.Methode)
			Else
				Me.ZinsTageJahr = DateDiffForFondsCalc(True, New Date(1900, 1, 1), New Date(Startdatum.Value.Year, 1, 1), New Date(Startdatum.Value.Year, 12, 31), Me.Methode)

				'Wenn der Jahreswechsel auf einem Schaltjahr liegt, funktioniert die Berechnung nicht.
				If Startdatum.Value.Year <> Enddatum.Value.Year AndAlso Me.Methode = 0 Then
					' With method 0 and a rate in use, a span over a year boundary throws if any
					' year from the start year to the end year satisfies (year − 2000) Mod 4 = 0.
					' For example, 2015..2016 throws because of 2016, while 2013..2014 passes.
					If Me.ZinsSatz IsNot Nothing OrElse Me.IndividuellerZinssatz Then
						For iYear = Startdatum.Value.Year To Enddatum.Value.Year
							If (iYear - 2000) Mod 4 = 0 Then
								Throw New mimevel.common.Exceptions.MimevelException("Bei täglicher Verzinsung darf der Zeitraum nicht über Schaltjahre und normale Jahre reichen. Der Jahreszinssatz kann in diesem Fall nicht eindeutig ermittelt werden. Sie haben folgende Möglichkeiten: 1. Teilen Sie die Berechnung auf mehrere Berechnungen auf. 2. Geben Sie eine andere Zinsgültigkeit an.  3. Geben Sie als Zeitraum ein komplettes Jahr an (z.B. 05.04.15 - 04.04.16).")
							End If
						Next

					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Werte is emptied, and an item without a transaction returns 0. Otherwise the stored WE rows
	''' for this transaction and owner are loaded, sorted by key. Werte receives a new list, so
	''' references to the previous list do not see the loaded rows.
	''' </summary>
	Public Function QueryValues(ByVal oDataBlock As clDataBlock) As Integer
		Me.Werte.Clear()

		If Me.TransaktionsID Is Nothing Then Return 0

		Dim oSql As New clSQLQueryNew(enSqlFlags.None)

		oSql.From.Table = xtbl.WE.Table

		oSql.Where.AddSimplePart("G066A", Me.TransaktionsID)
		oSql.Where.AddSimplePart("G0999", Me.Owner)

		oSql.Sort.Add("G0000")
		Me.Werte = clDataEngine.clRowStream.RowFactory(Of clFondsValue)(oDataBlock, oSql, Function(d, r) New clFondsValue(d, r))

		Return Werte.Count
	End Function

	''' <summary>
	''' For every value already in Werte, this sums what earlier transactions of the same
	''' calculation profile and value type booked. The sums are grouped by booking rule and by
	''' contract or holding. Werte must be loaded first, and Run must be resolvable. The return
	''' value counts values with entries, not rows.
	''' </summary>
	Public Function QueryPreviousValues(ByVal oDataBlock As clDataBlock) As Integer
		PreviousValues = New Dictionary(Of clFondsValue, Dictionary(Of clRowIdentifier, Decimal))

		If Me.TransaktionsID Is Nothing Then Return 0

		'Alle Transaktionen durchsuchen, die vor der aktuellen Transaktion liegen UND in dieser Berechnung vorkommen.
		'Beim Laden diese jeweils sortieren, denn die höchste aufzunehmenede SollTrans gewinnt

		Dim oSql As New clSQLQueryNew(xtbl.VV.Table, enSqlFlags.None)

		' The rows are read by position further down: 0 rule key, 1 rule owner, 2 contract or
		' holding number, 3 summed amount. The order in which fields are added must stay as it is.
		oSql.Fields.AddRange("G2000", "G2999")

		If Me.BerechnungsEbene = "20" Then
			oSql.Fields.Add("60620")
		ElseIf Me.BerechnungsEbene = "80" Then
			oSql.Fields.Add("60680")
		End If
		oSql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("60004", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
		' BD is joined to VV on 60661 = G2661 and 60999 = G2999.
		oSql.From.AddTable(xtbl.BD.Table, JOIN_TYPE.INNER_JOIN, New JoinMapEntry("60", "G2", "60661", "G2661", "60999", "G2999", Nothing, False, False, False, False, False, False))
		oSql.From.AddTable(xtbl.TR.Table, JOIN_TYPE.INNER_JOIN)

		oSql.Where.AddSimplePart("6A66F", Me.Run.CalcProfile)
		oSql.Where.AddSimplePart("G26G1", Me.WertArt)
		' The two columns are compared by their real names, so this is a column-to-column
		' condition rather than a parameter.
		oSql.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(mdGlobals.FieldMap("60008").RealFieldName & " = " & mdGlobals.FieldMap("G2800").RealFieldName))
		' Only transactions with a lower ID than this item's transaction count as previous.
		oSql.Where.AddSimplePart("6A800", Me.TransaktionsID, enClause_Operator.Clause_LessThan)
		oSql.Where.AddSimplePart("G2999", Me.Owner)

		oSql.GroupBy.AddRange("G2000", "G2999")

		If Me.BerechnungsEbene = "20" Then
			oSql.GroupBy.Add("60620")
		ElseIf Me.BerechnungsEbene = "80" Then
			oSql.GroupBy.Add("60680")
		End If
		oSql.Sort.Add("G2000")
		oSql.Sort.Add("60620")

		Dim oValueType As New clFondsValueType(oDataBlock, Me.WertArt, Me.Owner)

		Dim oDt As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery(oSql)

		For Each oRow As DataRow In oDt.Rows
			'Finde den hinzugehörigen FondsWert

			Dim oFoundValue As clFondsValue = Nothing
			If Me.BerechnungsEbene = "20" Then
				Dim strVtNr As String = MakeText(oRow(2))
				' Find returns the first value for the contract, so when several values share a
				' recipient only the first receives the previous sums.
				oFoundValue = Werte.Find(Function(oFondsValue) oFondsValue.VertragsNr = strVtNr)
			ElseIf Me.BerechnungsEbene = "80" Then
				Dim strBtNr As String = MakeText(oRow(2))
				oFoundValue = Werte.Find(Function(oFondsValue) oFondsValue.BeteiligungsNr = strBtNr)
			End If

			If oFoundValue IsNot Nothing Then

				' Finde den hinzugehörigen Verbuchungswert (sollten mehrere sein)
				If Not Me.PreviousValues.ContainsKey(oFoundValue) Then
					Me.PreviousValues.Add(oFoundValue, New Dictionary(Of clRowIdentifier, Decimal))
				End If
				Dim strKey As String = MakeText(oRow(0))
				Dim strOwner As String = MakeText(oRow(1))

				' Rows whose rule is not among the value type's booking rules are dropped.
				Dim oBookingRule As clFondsTransactionRule = oValueType.BookingRules.Find(Function(oTransRule) oTransRule.Key = strKey AndAlso oTransRule.Owner = strOwner)
				If oBookingRule IsNot Nothing Then
					' Dictionary.Add throws if the same rule identifier arrives twice for one
					' value. The GROUP BY on rule and recipient gives one row per pair.
					Me.PreviousValues(oFoundValue).Add(oBookingRule.Identifier, MakeDecimal(oRow(3)))
				End If

			End If

		Next

		Return PreviousValues.Count
	End Function

	''' <summary>
	''' When the holding cache has entries, the key is looked up there directly, and a missing key
	''' throws. Otherwise the holdings for arrKeys are loaded once into a Static array kept for this
	''' item's lifetime, and the first with a matching BetNr is returned. First throws when none
	''' matches. arrKeys is used only on that first uncached call, and Reset does not clear the
	''' array.
	''' </summary>
	Friend Function GetHolding(DataBlock As clDataBlock, arrKeys As IEnumerable(Of String), key As String) As clHolding
		Dim VT As clHolding = Nothing
		If BewertungsCacheBN IsNot Nothing AndAlso BewertungsCacheBN.Count > 0 Then
			VT = BewertungsCacheBN(key).Holding
		Else
			Static allHoldings As clHolding() = Nothing
			If allHoldings Is Nothing Then
				allHoldings = clHolding.GetHoldings(DataBlock,
					(From kvp In arrKeys Select New clRowIdentifier(kvp, Me.Owner, "80")).ToArray)
			End If

			VT = allHoldings.First(Function(oVt) oVt.BetNr = key)
		End If
		If VT IsNot Nothing Then VT.SetDataBlock(DataBlock) 'Wird von der Klasse intern zur sicherheit geleputzt
		Return VT
	End Function

	''' <summary>
	''' This works like GetHolding but for contracts, matched on VertragsNr, with its own Static
	''' array.
	''' </summary>
	Friend Function GetContract(DataBlock As clDataBlock, arrKeys As IEnumerable(Of String), key As String) As clContract
		Dim VT As clContract = Nothing
		If BewertungsCacheVT IsNot Nothing AndAlso BewertungsCacheVT.Count > 0 Then
			VT = BewertungsCacheVT(key).Contract
		Else
			Static allContracts As clContract() = Nothing
			If allContracts Is Nothing Then
				allContracts = clContract.GetContracts(DataBlock,
					(From kvp In arrKeys Select New clRowIdentifier(kvp, Me.Owner, "20")).ToArray)
			End If

			VT = allContracts.First(Function(oVt) oVt.VertragsNr = key)
		End If
		If VT IsNot Nothing Then VT.SetDataBlock(DataBlock) 'Wird von der Klasse intern zur sicherheit geleputzt
		Return VT
	End Function

	''' <summary>
	''' Ergebnis is emptied, and an item without a transaction returns 0. Otherwise the stored BD
	''' rows whose 60006 equals the transaction for this owner are loaded, sorted by key, into a new
	''' list.
	''' </summary>
	Public Function QueryErgebnis(ByVal clDataBlock As clDataBlock) As Integer
		Me.Ergebnis.Clear()

		If Me.TransaktionsID Is Nothing Then Return 0

		Dim oSql As New clSQLQueryNew(enSqlFlags.None)

		oSql.From.Table = xtbl.BD.Table

		oSql.Where.AddSimplePart("60006", Me.TransaktionsID)
		oSql.Where.AddSimplePart("60999", Me.Owner)

		oSql.Sort.Add("60000")
		Me.Ergebnis = clDataEngine.clRowStream.RowFactory(Of clFondsTransaction)(DataBlock, oSql, Function(d, r) New clFondsTransaction(d, r))

		Return Ergebnis.Count
	End Function

	''' <summary>
	''' Returns False with a message when no value type is set or the value type has no booking
	''' rules. Callers that omit strError get only the Boolean.
	''' </summary>
	Public Function CheckBookingRules(ByVal oDataBlock As clDataBlock, Optional ByRef strError As String = Nothing) As Boolean
		If mdTools.IsEmpty(Me.WertArt) Then
			strError = _TF("Bei der Berechnung {0} ({1}|{2}) ist keine Wertart hinterlegt", Me.Name, Me.Key, Me.Owner)
			Return False
		End If

		Dim oValueType As New clFondsValueType(oDataBlock, New clRowIdentifier(Me.WertArt, Me.Owner, xtbl.WA.Table))
		If oValueType.BookingRules.Count = 0 Then
			strError = _TF("Es sind bei der Berechnung {0} ({1}|{2}) keine Verbuchungsvorschriften bei der Wertart {3} hinterlegt.", Me.Name, Me.Key, Me.Owner, Me.WertArt)
		End If
		Return (oValueType.BookingRules.Count) > 0
	End Function


	''' <summary>
	''' Each value is expanded into transactions by its own value type, and its amount is added to a
	''' running sum. The item's value type then adds aggregated transactions for that sum. The
	''' result is appended to oTransactions only when it is a clMyCollection or a List of
	''' clFondsTransaction. A user cancellation returns before anything is appended, so all
	''' transactions computed so far are dropped.
	''' </summary>
	Public Shared Sub ConvertValuesToTransactions(
	ByVal DataBlock As clDataBlock,
	ByVal oRun As clFondsCalcRun,
	ByVal oItem As clFondsCalcItem,
	ByVal oValues As IEnumerable(Of clFondsValue),
	ByVal oTransactions As Object,
	ByVal oProgress As clProgressCallback
	)
		' This Static cache in a Shared method is shared by all calls and items. It holds value
		' types keyed by their serialized row identifier, using the 20-second span, and loads them
		' through DefaultSessionInfo.DataBlock rather than the DataBlock parameter.
		Static vtValues As New clObjectCache(Of clFondsValueType)(New TimeSpan(0, 0, 20),
																  Function(strKey As String) New clFondsValueType(DefaultSessionInfo.DataBlock,
																  clRowIdentifier.DeSerialize(strKey)))

		Dim nSumme As Decimal = 0

		Dim oTrans As New List(Of clFondsTransaction) 'Liste, die alle Transaktionen aufzeichnet.
		For Each oWert As clFondsValue In oValues
			If oProgress IsNot Nothing Then
				oProgress.IncrementQuick()
				If oProgress.UserTerminated Then
					Return
				End If
			End If

			' A value without a value type cannot be matched to booking rules and stops the whole
			' conversion.
			If oWert.WertArt Is Nothing Then Throw New mimevel.common.Exceptions.MimevelException("Die Wertart ist nicht festgelegt. Die Werte können deshalb nicht verbucht werden.")

			'Sind die Werte in der Nachlese. Also nix neu berechnen. Dann einfach reingeben
			If oItem.AppendResults AndAlso oItem.Ergebnis.Exists(Function(t) t.ValueID = oWert.Key AndAlso t.Owner = oWert.Owner) Then
			Else
				'Da die ValueTypes einen RowBond und Rowset benötigen, können wir ihn nun nicht verwenden. Müssen also zu DOM synchron bleiben
				oTrans.AddRange(vtValues(New clRowIdentifier(oWert.WertArt, oWert.Owner, xtbl.WA.Table).Serialize).CalcTransactions(oWert, oItem, oRun))
				' Only values converted here count toward the aggregate. Values skipped in append
				' mode because Ergebnis already holds their transaction are left out of the sum.
				nSumme = Decimal.Add(nSumme, oWert.BuchungsSumme)
			End If
		Next
		' Aggregated transactions use the item's WertArt, whatever the values' own types were.
		' This also runs when no value was converted, with a sum of 0.
		oTrans.AddRange(vtValues(New clRowIdentifier(oItem.WertArt, oItem.Owner, xtbl.WA.Table).Serialize).CalcAggregatedTransactions(nSumme, oItem, oRun))

		If TypeOf oTransactions Is clMyCollection(Of clFondsTransaction) Then
			DirectCast(oTransactions, clMyCollection(Of clFondsTransaction)).AddRange(oTrans)
		ElseIf TypeOf oTransactions Is List(Of clFondsTransaction) Then
			DirectCast(oTransactions, List(Of clFondsTransaction)).AddRange(oTrans)
		End If
	End Sub

	''' <summary>
	''' Rounds to RundungStelle places: normal mode uses RoundKfmDec, ceiling uses FloorCeiling with
	''' False, and floor uses FloorCeiling with True. With no place set, or with a mode that is
	''' unset or unmatched, the value comes back unchanged.
	''' </summary>
	Public Function RoundValue(nWert As Decimal) As Decimal
		If RundungStelle IsNot Nothing Then
			If RundungModus = enRundungsMode.enNormal Then
				Return mdTools.RoundKfmDec(nWert, RundungStelle.Value)
			ElseIf RundungModus = enRundungsMode.enCeiling Then
				Return mdTools.FloorCeiling(nWert, RundungStelle.Value, False)
			ElseIf RundungModus = enRundungsMode.enFloor Then
				Return mdTools.FloorCeiling(nWert, RundungStelle.Value, True)
			End If
		End If

		Return nWert
	End Function

	Public Sub CalcStat(Datablock As clDataBlock)
		If TransaktionsID IsNot Nothing Then
			' The sum of stored value amounts for this transaction and owner is read with a
			' parameterised query. The open OPOS sum and payments come from clOposTransaction.
			StatValueSum = MakeDecimal(Datablock.ExecLayer.ExecuteScalar(<sql>
											SELECT SUM(WE_BuchungsSumme)
											FROM Fonds_WE_Werte
											WHERE WE_Transaction = @Transaction AND WE_Owner = @Owner
									  </sql>.Value,
																			New System.Data.Common.DbParameter() {
																				mdGlobals.DBLayer.NewParameter("Transaction", TransaktionsID),
																				mdGlobals.DBLayer.NewParameter("Owner", Owner)}))
			StatOposSum = clOposTransaction.QueryOposOpenSum(Datablock, TransaktionsID.Value, Owner)
			StatPaymentSum = clOposTransaction.QueryOposPayment(Datablock, TransaktionsID.Value, Owner)
		Else
			StatValueSum = Nothing
			StatOposSum = Nothing
			StatPaymentSum = Nothing
		End If

	End Sub

	''' <summary>
	''' Warnings are grouped by message text. Each entry lists every target that produced that
	''' message, so repeated messages share one list.
	''' </summary>
	Public Warnings As New Dictionary(Of String, List(Of clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue))
	Friend Sub AddWarning(oTarget As clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue, strWarning As String)
		If Not Warnings.ContainsKey(strWarning) Then
			Warnings(strWarning) = New List(Of clFondsCalcMassAction.clFondsCalcMassActionRunner.clBewertungsValue)
		End If
		Warnings(strWarning).Add(oTarget)
	End Sub

	''' <summary>
	''' Resets the item and then, outside test mode, either loads the existing transaction set or
	''' allocates a new transaction ID and saves a new set for it. In append mode the stored results
	''' are reloaded. An exchange rate manager is created in every case, test mode included. In test
	''' mode TransaktionsID is left as it is.
	''' </summary>
	Public Sub PrepareRun(Optional frmParentForm As mdGlobals.clFormWrapper = Nothing)
		Reset()
		If Not Run.TestMode Then
			If TransaktionsID IsNot Nothing Then
				Me.TransaktionsSet = clFondsTransactionSet.GetTransactionSet(Me.DataBlock, TransaktionsID.Value, Me.Owner)

				' The count comparisons report nothing. What matters is that QueryErgebnis and
				' QueryValues run, filling Ergebnis and Werte with the stored rows that append
				' mode relies on.
				If AppendResults Then

					'checks prüfen
					If TransaktionsSet.TransactionCount <> Me.QueryErgebnis(Me.DataBlock) Then
						'Keine Fehlermeldung für Transaktionen machen, weil der Kunde es so nutzen sohe sollte, das er in der Tabelle nachsehen kann
					End If

					If TransaktionsSet.ValueCount <> Me.QueryValues(Me.DataBlock) Then
						'Keine Fehlermeldung für Werte machen, weil der Kunde es so nutzen sohe sollte, das er in der Tabelle nachsehen kann
					End If
				End If
			Else
				' Without an existing transaction, a new set ID is allocated and the set is stored
				' at once, before any results exist.
				Me.TransaktionsID = mdFondsTransactions.GetNextTransactionSet(DataBlock)

				'Transaktionsset schon anlegen, erstmal ohne Sollinfos
				Me.TransaktionsSet = clFondsTransactionSet.StoreTransactionSet(DataBlock, TransaktionsID.Value, Me.Modus, Owner)
				' Profile and period are set before Save so that GetFondsCalcItem can later find
				' the run from the stored set.
				Me.TransaktionsSet.CalcProfile = Run.CalcProfile
				Me.TransaktionsSet.CalcTerm = Run.Period

				Me.TransaktionsSet.Save()

				' The run's period is registered for this owner.
				clPeriod.AddPeriod(Me.DataBlock, Run.Period, Me.Owner)
			End If
		End If
		Me.ExchangeRateManager = New clExchangeRateManager(DataBlock, frmParentForm)
	End Sub

	''' <summary>
	''' Orders transfers so that a transfer into a contract comes before transfers out of it. Each
	''' round takes the transfers whose source is empty or is not the target of any remaining
	''' transfer, then removes them. For example, A→B and B→C give A→B in round one and B→C in round
	''' two. UebertragungenUnentgeltlich must be assigned before calling.
	''' </summary>
	Friend Function GetUbertragungenUnentgeltlichSequenced() As List(Of clUebertragung)
		Dim oUebertragungen As New List(Of clUebertragung)(UebertragungenUnentgeltlich)
		Dim result As New List(Of clUebertragung)
		Do While oUebertragungen.Count > 0
			Dim oNext As New List(Of clUebertragung)
			For Each oUebertragung In oUebertragungen
				If Not IsNotEmpty(oUebertragung.QuellVertragsNr) OrElse Not oUebertragungen.Exists(Function(Vorgaenger As clUebertragung) Vorgaenger.ZielVertragsNr = oUebertragung.QuellVertragsNr) Then
					oNext.Add(oUebertragung)
					result.Add(oUebertragung)
				End If
			Next
			For Each oUebertragung In oNext
				oUebertragungen.Remove(oUebertragung)
			Next
		Loop
		Return result
	End Function

	''' <summary>
	''' This uses the same round-based ordering as GetUbertragungenUnentgeltlichSequenced, applied
	''' to Uebertragungen, which must be assigned before calling.
	''' </summary>
	Friend Function GetUbertragungenSequenced() As List(Of clUebertragung)
		Dim oUebertragungen As New List(Of clUebertragung)(Uebertragungen)
		Dim result As New List(Of clUebertragung)
		Do While oUebertragungen.Count > 0
			Dim oNext As New List(Of clUebertragung)
			For Each oUebertragung In oUebertragungen
				If Not IsNotEmpty(oUebertragung.QuellVertragsNr) OrElse Not oUebertragungen.Exists(Function(Vorgaenger As clUebertragung) Vorgaenger.ZielVertragsNr = oUebertragung.QuellVertragsNr) Then
					oNext.Add(oUebertragung)
					result.Add(oUebertragung)
				End If
			Next
			For Each oUebertragung In oNext
				oUebertragungen.Remove(oUebertragung)
			Next
		Loop
		Return result
	End Function

	''' <summary>
	''' Finds the item that produced a value. It loads the value's transaction set, finds the run
	''' row (BL table) by that set's profile and term, and returns the first item of that run with
	''' the same transaction ID. It returns Nothing when the set has no profile, no run row exists,
	''' or no item matches. oFondsValue.Transaction must be set.
	''' </summary>
	Friend Shared Function GetFondsCalcItem(oDataBlock As clDataBlock, oFondsValue As clFondsValue) As clFondsCalcItem

		'Erst einmal die Transaction holen
		Dim oTransactionset As clFondsTransactionSet = clFondsTransactionSet.GetTransactionSet(oDataBlock, oFondsValue.Transaction.Value, oFondsValue.Owner)
		If IsNotEmpty(oTransactionset.CalcProfile) Then
			'Jetzt den Berechnungslauf
			Dim sql As New clSQLQueryNew(xtbl.BL.Table, enSqlFlags.None)
			sql.Where.AddSimplePart("6H66F", oTransactionset.CalcProfile)
			sql.Where.AddSimplePart("6H62B", oTransactionset.CalcTerm)

			Dim oRowData As clRowData = sql.GetFirstRowData(oDataBlock)

			If oRowData IsNot Nothing Then
				Dim oCalcRun As New clFondsCalcRun(oDataBlock, oRowData)

				For Each oCalcItem As clFondsCalcItem In oCalcRun.Items
					If oCalcItem.TransaktionsID = oFondsValue.Transaction.Value Then
						Return oCalcItem
					End If
				Next
			End If
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Writes the document number and sets flag 60900/G0900 on the BD and WE rows of the item's
	''' transaction. A string oRI selects rows that already carry that number. In fee mode, a
	''' clRecipient selects BD rows by its first set ID and owner, but WE rows only by owner. Any
	''' other object in fee mode selects by owner alone. Outside fee mode, rows are selected by
	''' contract key and owner.
	''' </summary>
	Public Shared Sub SetDocumentNumber(oDataBlock As clDataBlock, oRun As clFondsCalcItem, oRI As Object, strDocumentNumber As String)
		Dim oSql As New clSQLQuery(oDataBlock)
		oSql.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE

		If TypeOf oRI Is String Then
			oSql.AddSimpleWhereClause("60808", oRI)
		Else
			If oRun.Modus = enGewinnMode.enFondsGebuehren Then
				If TypeOf oRI Is clRecipient Then
					oSql.AddSimpleWhereClause("60661", DirectCast(oRI, clRecipient).SetIDs(0).Key)
					oSql.AddSimpleWhereClause("60999", DirectCast(oRI, clRecipient).Owner)
				Else
					oSql.AddSimpleWhereClause("60999", DirectCast(oRI, clRowIdentifier).Owner)
				End If
			Else
				oSql.AddSimpleWhereClause("60620", DirectCast(oRI, clRowIdentifier).Key)
				oSql.AddSimpleWhereClause("60999", DirectCast(oRI, clRowIdentifier).Owner)
			End If
		End If
		oSql.AddSimpleWhereClause("60006", oRun.TransaktionsID)
		oSql.AddFieldAndValue("60808", strDocumentNumber)
		oSql.AddFieldAndValue("60900", True)
		oSql.Execute()

		Dim oSql2 As New clSQLQuery(oDataBlock)
		oSql2.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
		If TypeOf oRI Is String Then
			oSql2.AddSimpleWhereClause("G0803", oRI)
		Else
			If oRun.Modus = enGewinnMode.enFondsGebuehren Then
				If TypeOf oRI Is clRecipient Then
					oSql2.AddSimpleWhereClause("G0999", DirectCast(oRI, clRecipient).Owner)
				Else
					oSql2.AddSimpleWhereClause("G0999", DirectCast(oRI, clRowIdentifier).Owner)
				End If
			Else
				oSql2.AddSimpleWhereClause("G0620", DirectCast(oRI, clRowIdentifier).Key)
				oSql2.AddSimpleWhereClause("G0999", DirectCast(oRI, clRowIdentifier).Owner)
			End If
		End If
		oSql2.AddSimpleWhereClause("G066A", oRun.TransaktionsID)
		oSql2.AddFieldAndValue("G0803", strDocumentNumber)
		oSql2.AddFieldAndValue("G0900", True)
		oSql2.Execute()

	End Sub

	''' <summary>
	''' Rejects fee mode and items without a transaction. It builds the recipient SQL over this
	''' transaction's values, joined to the level table, KU, AD, BE and, at contract level, BN.
	''' Without a linked campaign it creates one. Otherwise it loads the linked one and updates its
	''' settings. The campaign is saved, and its key is stored on the item and saved, so later calls
	''' reuse it.
	''' </summary>
	Public Function GetOrCreateCampaign(Optional oForm As clFormWrapper = Nothing) As clCampaign
		If Modus = enGewinnMode.enFondsGebuehren Then
			Throw New mimevel.common.Exceptions.MimevelException(_T("Für Fondsgebühren können keine Kampagnen erstellt werden."))
		ElseIf Me.TransaktionsID Is Nothing Then
			Throw New mimevel.common.Exceptions.MimevelException(_T("Für unberechnete Werte können keine Kampagnen erstellt werden."))
		End If
		Dim oSql As New clSQLQueryNew(enSqlFlags.None)
		If BerechnungsEbene = "20" Then
			oSql.From.Table = xtbl.VT.Table
			oSql.Fields.AddRange("20000", "20999", "20930")
			oSql.Sort.Add("20000", True)
		Else
			oSql.From.Table = xtbl.BN.Table
			oSql.Fields.AddRange("80000", "80999", "80930")
			oSql.Sort.Add("80000", True)
		End If
		' G0801 is selected under the alias ZusInfo_Summe.
		oSql.Fields.Add(New clSQLQueryNew.clAdvancedField(DataBlock.FieldMap("G0801"), "ZusInfo_Summe"))
		If BerechnungsEbene = "20" Then
			' At contract level the holding columns are selected too. They depend on the BN join
			' added further down, so the two additions must stay paired.
			oSql.Fields.AddRange("80000", "80999", "80930")
		End If
		oSql.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
		oSql.Fields.AddRange("10000", "10999", "10930")
		oSql.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
		oSql.Fields.AddRange("B0000", "B0999", "B0890")
		oSql.From.AddTable(xtbl.WE.Table, JOIN_TYPE.INNER_JOIN)
		If BerechnungsEbene = "20" Then
			oSql.From.AddTable(xtbl.BN.Table, JOIN_TYPE.INNER_JOIN)
		End If
		oSql.From.AddTable(xtbl.BE.Table, JOIN_TYPE.INNER_JOIN)
		oSql.Fields.AddRange("50000", "50999", "50930")
		oSql.Where.AddSimplePart("G066A", Me.TransaktionsID)
		oSql.Where.AddSimplePart("G0999", Me.Owner)
		oSql.Sort.Add("B0890", True)


		Dim oCamp As clCampaign
		If IsEmpty(Me.Kampagne) Then
			oCamp = New clCampaign(DataBlock)
			oCamp.Action = clCampaign.enCampaignAction.enPrintTransaction
			oCamp.Name = "Berechnungsschreiben - " & New clFondsCalcProfile(DataBlock, DataBlock.QueryRow(New clRowIdentifier(Run.CalcProfile, xtbl.BP.Table))).Name & " - " & Run.Period & " - " & Name & ": " & Owner
			' An empty level falls back to "80" as the recipient table.
			oCamp.RecipientTable = If(IsNotEmpty(Me.BerechnungsEbene), BerechnungsEbene, "80")
			With New clCampaign.clMiscSettings(Nothing)
				.Berechnung = Key
				.BerechnungsProfil = Run.CalcProfile
				.Transaction = TransaktionsID.Value
				.ChargeReport = ReportSingle
				oCamp.MiscSettings = .GetXml
			End With
		Else
			oCamp = New clCampaign(DataBlock, DataBlock.QueryRow(New clRowIdentifier(Kampagne, xtbl.KP.Table)))
			' The existing settings are kept, and only transaction, report and profile are
			' overwritten. The stored Berechnung value is left as it was.
			With New clCampaign.clMiscSettings(oCamp.MiscSettings)
				.Transaction = TransaktionsID.Value
				.ChargeReport = ReportSingle
				.BerechnungsProfil = Run.CalcProfile
				oCamp.MiscSettings = .GetXml
			End With
		End If
		oCamp.RecipientSource = clCampaign.enRecipientSource.SQL
		oCamp.RecipientQuery = oSql.GetSQL
		oCamp.Save()
		Me.Kampagne = oCamp.Key
		' Saving the item persists the new Kampagne link.
		Save()
		Return oCamp
	End Function

End Class
