' Forecasts the monthly rent of every unit below a real-estate asset and stores the results as
' forecast time-series values. The mass action first deletes earlier forecast values from the
' start date on. It then fills per-owner caches in one shared clRentForecastItem: time-series
' headers, adopted rent-calculation results and lease rates. Runners then walk each unit month by
' month from StartDate to EndDate. For each month they pick an adjustment method, apply locking
' periods and rent caps, and append clTempTimeseriesValue records under a lock. FinalStep turns
' all collected values into TD rows and saves them in one bulk. PrepareStep has to complete before
' any runner works, because WorkItem reads the caches with dictionary indexers that throw on a
' missing owner or unit.
Imports System.Data.Common
Imports eAgentur.Fields
Imports eAgentur.Enumerations
Imports mimevelDataTools
Imports mimevel.common.Exceptions

''' <summary>
''' Mass action over unit identifiers. Its AdditionalInfos object is one clRentForecastItem that
''' every runner shares: it holds the input dates and caches, and it collects all forecast values
''' until FinalStep writes them.
''' </summary>
Public Class clRentForecastCalcMassAction
	Inherits clMassAction(Of clRentForecastCalcMassAction.clRentForecastItem)

	''' <summary>
	''' Months after the last rate update during which WorkItem keeps the current rent for leases
	''' that are neither graduated nor modernization rents. For example, after an update in month 0,
	''' months 1 to 11 only repeat the rent and month 12 may calculate again.
	''' </summary>
	Public Const LockingPeriod As Integer = 12
	''' <summary>
	''' Months added to the first of the current month in GetNextRentIncreaseDate, so a rent-index
	''' increase is never forecast earlier than three months after the month in which the run
	''' happens.
	''' </summary>
	Public Const ConsiderationPeriod As Integer = 3
	Public Const ConsiderationPeriod_Indexed As Integer = 2
	''' <summary>
	''' Length in months of the rent-cap window. SetKappungsgrenze inserts it into its SQL, and
	''' WorkItem uses it to find the capping base rate and to hold back increases within this window
	''' after that base.
	''' </summary>
	Public Const CappingLimit As Integer = 36
	''' <summary>
	''' Currency labels for results. DefaultCurrencyEUR is the value the calculation functions store
	''' in clCalcResult.Currency.
	''' </summary>
	Public Const DefaultCurrencyEURsqm As String = "€/m²"
	Public Const DefaultCurrencyEUR As String = "€"

	''' <summary>
	''' These three keys lie inside the 600002000 to 600002999 range that FinalStep accepts and
	''' DeleteOldForecastValues clears. WorkItem treats a result carrying any of them as "no new
	''' rate": it writes a zero entry plus the unchanged current rent.
	''' </summary>
	Public Const DataKeyModernization As Integer = 600002400
	Public Const DataKeyError As Integer = 600002800
	Public Const DataKeyInfo As Integer = 600002900

	''' <summary>
	''' Tolerance for treating a Double as zero or for comparing two Doubles. It is used instead of
	''' exact equality in all index, rent-cap and value checks.
	''' </summary>
	Public Const EpsilonForFloatCheck As Single = 0.0001F

	''' <summary>
	''' Passes the shared clRentForecastItem to the base class as AdditionalInfos. The number of
	''' threads comes from the RentForecastCalcMaxThreads setting, so several runners can work on
	''' units at the same time.
	''' </summary>
	Public Sub New(oDataBlock As clDataBlock, oProgress As clProgressCallback, oList As IEnumerable(Of clRowIdentifier), oAdditionalInfos As clRentForecastItem, bTestMode As Boolean, oSetIDs As clRowIdentifier())
		MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, bTestMode, 100, mdGlobals.Settings.DBProps.RentForecastCalcMaxThreads.Value, oSetIDs)
	End Sub

	''' <summary>
	''' Every runner gets the same AdditionalInfos instance, so the caches and the Values list are
	''' shared across threads. Writes to Values therefore go through AddTimeseriesValue and its
	''' lock.
	''' </summary>
	Public Overrides Function RunnerFactory(lNumber As Integer, oSetIDs As clRowIdentifier()) As clMassActionGeneric(Of clRowIdentifier, clRentForecastItem).clMassActionRunner
		Return New clRentForecastCalcMassActionRunner(Me, Me.AdditionalInfos, lNumber, oSetIDs)
	End Function

	''' <summary>
	''' The order of the steps matters. Old forecast rows are deleted and saved before the caches
	''' are loaded, and all three caches must exist before WorkItem runs, because WorkItem indexes
	''' them by owner and by unit without checking for missing keys.
	''' </summary>
	Public Overrides Sub PrepareStep(oList As IEnumerable(Of clRowIdentifier))
		Trace("Prepare Step")

		Dim oBulk As New clRowObjectsBulk

		' delete all historically forecasted values
		For Each oAssetId As clRowIdentifier In oList
			' Deletes by the owner of each unit identifier. Only rows in the forecast key range
			' dated on or after StartDate are removed; the rows are queued in the bulk, not
			' deleted yet.
			DeleteOldForecastValues(oBulk, oAssetId.Owner, Me.AdditionalInfos.StartDate)
		Next

		' The deletions are written in one round trip before new values are calculated, so
		' FinalStep later adds rows without clashing with stale forecasts from an earlier run.
		oBulk.Save(Me.DataBlock)

		' Maps each unit to its time-series header (TE row). Units without one get a new header
		' saved at once, so every later CacheCalcTimeSeries lookup in WorkItem finds an entry.
		clRentForecastCalcMassActionRunner.GetUnitTimeSeries(Me.DataBlock, Me.AdditionalInfos, oList)

		' Loads earlier rent-calculation results per owner. WorkItem uses them to hold back or to
		' adopt values up to the date of the last calculation.
		clRentForecastCalcMassActionRunner.GetRentCalcData(Me.DataBlock, Me.AdditionalInfos, oList)

		' Loads the lease rates per owner. WorkItem filters this list for every month and also
		' appends forecast rates to it, so later months build on earlier forecasts.
		clRentForecastCalcMassActionRunner.GetLeaseData(Me.DataBlock, Me.AdditionalInfos, oList)

		Trace("Prepare Step - end")

	End Sub

	''' <summary>
	''' Turns every collected value into a new TD row. A value dated before StartDate or outside the
	''' forecast key range throws MimevelException. The bulk is only saved after the loop, so such a
	''' value stops the step before any row from it is written.
	''' </summary>
	Public Overrides Sub FinalStep()

		Dim oAdditionalInfos As clRentForecastItem = Me.AdditionalInfos
		Dim oBulk As New clRowObjectsBulk

		For Each oForecastValue As clTempTimeseriesValue In oAdditionalInfos.Values

			' The variable is declared inside the loop, so it is Nothing on every pass and the If
			' below always builds a fresh row; each forecast value becomes its own TD row.
			Dim oTDRow As clRowData = Nothing

			' only dates after start date and desired key range
			If oForecastValue.Date < Me.AdditionalInfos.StartDate OrElse Between(oForecastValue.DataKey, 600002000, 600002999) = False Then
				Throw New MimevelException("Zu speichernde Werte sind früher als das Startdatum oder in der falschen Key Range")
			Else
				If oTDRow Is Nothing Then
					oTDRow = New clRowData(xtbl.TD.Table)
					oTDRow.Status = clRowData.enRowStatus.enPreparedForAdding
					oTDRow.Owner = oForecastValue.Owner
					oTDRow.SetFieldData(xtblTD.Text, oForecastValue.Text)
					oTDRow.SetFieldData(xtblTD.Reason, oForecastValue.Reason)
					oTDRow.SetFieldData(xtblTD.DataKey, oForecastValue.DataKey)
					oTDRow.SetFieldData(xtblTD.Type, oForecastValue.Type)
					oTDRow.SetFieldData(xtblTD.ExtId, oForecastValue.ExtId)
					oTDRow.SetFieldData(xtblTD.Comment, oForecastValue.Comment)
				End If

				' Value, date and unit are set outside the block that creates the row, while the
				' descriptive fields are set only when a row is created.
				oTDRow.SetFieldData(xtblTD.Value, oForecastValue.Value)
				oTDRow.SetFieldData(xtblTD.Date, oForecastValue.Date)
				oTDRow.SetFieldData(xtblTD.Unit, oForecastValue.Unit)

				' Only queues the row; nothing reaches the database until the bulk save below.
				oTDRow.SaveBulk(oBulk)
			End If
		Next

		' The progress maximum is raised by the number of values so the bulk save can report one
		' step per row.
		Progress.ProgressMax += oAdditionalInfos.Values.Count
		Progress.Message = _T("Speichere Werte")
		oBulk.Save(DataBlock, , Progress)
	End Sub

	''' <summary>
	''' Queues deletion of every TD row for one owner whose data key is in the forecast range and
	''' whose date is on or after dDeleteFrom. ID and Owner are the only fields loaded because they
	''' are enough to delete a row.
	''' </summary>
	Private Sub DeleteOldForecastValues(oBulk As clRowObjectsBulk, strOwner As String, dDeleteFrom As Date)
		Dim sql As New clSQLQueryNew(xtbl.TD.Table, enSqlFlags.None)
		sql.Fields.AddRange({xtblTD.ID, xtblTD.Owner})
		sql.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtblTD.DataKey, 600002000, 600002999))
		sql.Where.AddSimplePart(xtblTD.Owner, strOwner)
		' Values before the start date are kept, so forecasts for months that have already been
		' calculated stay as history.
		sql.Where.AddSimplePart(xtblTD.Date, dDeleteFrom, enClause_Operator.Clause_EqualorGreater)

		Dim oValues As List(Of clRowData) = sql.GetRowDataList(Me.DataBlock)

		For Each oRow In oValues
			oRow.DeleteBulk(oBulk)
		Next
	End Sub

	''' <summary>
	''' Runs the forecast for one real estate. It loads the rent caps and the units below the asset,
	''' then starts a mass action with bTestMode False. The unit identifiers are passed both as the
	''' work list and as the set IDs.
	''' </summary>
	Public Shared Sub RunSingleForecast(oDataBlock As clDataBlock, oProgress As clProgressCallback, oRealEstate As clAssetImmo, dStartDate As Date, dEndDate As Date)

		Dim calc As New clRentForecastItem With {.Id = oRealEstate.Key, .Owner = oRealEstate.Owner, .StartDate = dStartDate, .EndDate = dEndDate}

		' RentCaps is only filled here. A mass action built any other way keeps the empty default
		' dictionary; WorkItem then gets the default Date from FirstOrDefault and passes it to
		' IsValidDate before it reads any cap.
		calc.RentCaps = GetRentcaps(oDataBlock, calc.RealEstate)

		Dim oUnits As Dictionary(Of String, clCalcableAsset) = GetUnits(oDataBlock, calc.RealEstate)
		' Only the identifiers of the units are needed as work items; each runner rebuilds a
		' clCalcableAsset from its identifier.
		Dim oAssets As List(Of clRowIdentifier) = oUnits.Select(Of clRowIdentifier)(Function(oUnit) oUnit.Value.Identifier).ToList

		Dim Calculation As New clRentForecastCalcMassAction(oDataBlock, oProgress, oAssets, calc, False, oAssets.ToArray)
		Calculation.Start()

	End Sub

	''' <summary>
	''' Finds rent-cap datafeed rows for the asset's address: DF_Unit2 must equal the postcode and
	''' DF_Source must be 'rentcap_' followed by the country. It returns them keyed by date. If the
	''' query returns no rows, the dictionary is empty.
	''' </summary>
	Private Shared Function GetRentcaps(oDataBlock As clDataBlock, riAsset As clRowIdentifier) As Dictionary(Of Date, Double)
		Dim strQuery As String = "
			SELECT IA_ID, IA_Owner, IA_Projektname, AD_PLZ, AD_Land, DF_Date, DF_Value, DF_Unit2, DF_Source 
			FROM Asset_IA_ImmoAsset 
			INNER JOIN Agentur_MO_Mandator ON IA_Owner = MO_ID AND IA_Owner = MO_ID 
			INNER JOIN Agentur_AD_Adressen ON MO_AddressID = AD_ID AND MO_Vertrieb = AD_Owner 
			INNER JOIN Agentur_DF_Datafeed ON DF_Unit2 = AD_PLZ AND DF_Source = CONCAT('rentcap_', AD_Land) 
			WHERE IA_ID = @assetId 
			  AND IA_Owner = @assetOwner 
			ORDER BY DF_Date ASC "

		Dim parms As New List(Of DbParameter) From {mdGlobals.DBLayer.NewParameter("@assetId", riAsset.Key), mdGlobals.DBLayer.NewParameter("@assetOwner", riAsset.Owner)}

		Dim retVal As New Dictionary(Of Date, Double)

		For Each dtRow As DataRow In oDataBlock.GetDataEngine().GetDataTableFromQuery(strQuery, True, parms.ToArray).Rows
			' Rows arrive in ascending date order. When several feeds share a date, the first row
			' read wins and the others are ignored.
			Dim dStart As Date = MakeDate(dtRow("DF_Date"))
			If Not retVal.ContainsKey(dStart) Then
				retVal(dStart) = MakeDouble(dtRow("DF_Value"))
			End If
		Next

		Return retVal

	End Function

	''' <summary>
	''' Walks the asset tree with a recursive CTE. It starts at the given asset and follows children
	''' whose IA_ImmoAssetID points to a parent IA_ID. Street, address, SPV and fund are copied down
	''' from the root row. Pos counts the depth, and only rows typed 'unit' are returned, keyed by
	''' unit key.
	''' </summary>
	Private Shared Function GetUnits(oDataBlock As clDataBlock, riAsset As clRowIdentifier) As Dictionary(Of String, clCalcableAsset)
		' The SPV designation has '&amp;' turned back into '&' before it appears in calculation
		' details.
		Dim strQuery As String = "
			WITH tblAssets AS
				(
				SELECT Pos = 0, IA_ID, IA_Owner, IA_Projektname, IA_ImmoAssetID, IA_AssetType, IA_AssetSubType, IA_Area
					, Street = AD_Strasse
					, Address = CONCAT(AD_PLZ, ' ', AD_Wohnort, ' ', AD_Land)
							 , SPV    = REPLACE(tblSPV.MO_Designation, '&amp;', '&')
							 , Fonds    = tblSPV.MO_Product
				FROM Asset_IA_ImmoAsset
				INNER JOIN Agentur_MO_Mandator ON MO_ID = IA_Owner AND MO_ID = IA_Owner
				INNER JOIN Agentur_AD_Adressen ON AD_ID = MO_AddressID AND AD_Owner = MO_Vertrieb

				OUTER APPLY (
					SELECT spv.MO_Designation, spv.MO_Product
					FROM Agentur_MU_MandatorStructure 
					INNER JOIN Agentur_MO_Mandator spv ON spv.MO_ID = MU_Owner 
					WHERE MU_MandatorID = IA_Owner
					) tblSPV

				WHERE IA_ID = @assetId
				  AND IA_Owner = @assetOwner

				UNION ALL 

				SELECT Pos = tblAssets.Pos + 1, ia.IA_ID, ia.IA_Owner, ia.IA_Projektname, ia.IA_ImmoAssetID, ia.IA_AssetType, ia.IA_AssetSubType, ia.IA_Area
					, Street	= tblAssets.Street
					, Address	= tblAssets.Address
					, SPV		= tblAssets.SPV
					, Fonds		= tblAssets.Fonds
				FROM Asset_IA_ImmoAsset ia
				INNER JOIN Agentur_MO_Mandator ON MO_ID = ia.IA_Owner AND MO_ID = ia.IA_Owner
				INNER JOIN Agentur_AD_Adressen ad ON ad.AD_ID = MO_AddressID AND ad.AD_Owner = MO_Vertrieb
				INNER JOIN tblAssets ON tblAssets.IA_ID = ia.IA_ImmoAssetID
				)

			SELECT * 
			FROM tblAssets 
			WHERE IA_AssetType = 'unit' "

		Dim parms As New List(Of DbParameter) From {mdGlobals.DBLayer.NewParameter("@assetId", riAsset.Key), mdGlobals.DBLayer.NewParameter("@assetOwner", riAsset.Owner)}

		Dim retVal As New Dictionary(Of String, clCalcableAsset)

		For Each dtRow As DataRow In oDataBlock.GetDataEngine().GetDataTableFromQuery(strQuery, True, parms.ToArray).Rows
			' This constructor reads the Fonds, SPV, Street and Address columns, which is why the
			' query has to provide them for every row.
			Dim oUnit As New clCalcableAsset(oDataBlock, dtRow)

			' A unit reached through more than one path appears more than once; only its first row
			' is kept.
			If Not retVal.ContainsKey(oUnit.Key) Then
				retVal(oUnit.Key) = oUnit
			End If
		Next

		Return retVal

	End Function


#Region "Runner"

	''' <summary>
	''' Shared input and output of one forecast run: the asset, the date range, the rent caps, the
	''' caches filled by PrepareStep, and the list of values written by FinalStep.
	''' </summary>
	Public Class clRentForecastItem
		Public Property Id As String
		Public Property Owner As String
		Public Property StartDate As Date
		Public Property EndDate As Date
		''' <summary>
		''' All runners append to this list at the same time, so values must only be added through
		''' AddTimeseriesValue.
		''' </summary>
		Public Property Values As New List(Of clTempTimeseriesValue)
		''' <summary>
		''' Rent-cap percentages keyed by the date from which each applies. WorkItem uses the latest
		''' key that is not after the month being calculated.
		''' </summary>
		Public Property RentCaps As New Dictionary(Of Date, Double)

		''' <summary>
		''' Builds a new identifier from Id and Owner on every access; it is not cached.
		''' </summary>
		Public ReadOnly Property RealEstate As clRowIdentifier
			Get
				Return New clRowIdentifier(Id, Owner, xtbl.IA.Table)
			End Get
		End Property

		' calc data

		Public Property CacheCalcTimeSeries As New Dictionary(Of clRowIdentifier, clRowIdentifier)
		''' <summary>
		''' CacheCalcTimeSeries maps a unit to its TE header. The other two caches are keyed by
		''' owner string. GetRentCalcData and GetLeaseData create an empty list for each unit owner
		''' first, so lookups in WorkItem find an entry even when the owner has no data.
		''' </summary>
		Public Property CacheRentCalcData As New Dictionary(Of String, List(Of clRentFromCalc))
		Public Property CacheLeaseData As New Dictionary(Of String, List(Of clLeaseData))

		''' <summary>
		''' The lock is taken on the list itself because List(Of T) cannot take concurrent Add calls
		''' from several runners.
		''' </summary>
		Public Sub AddTimeseriesValue(oValue As clTempTimeseriesValue)
			SyncLock Values
				Me.Values.Add(oValue)
			End SyncLock
		End Sub
	End Class

	''' <summary>
	''' Calculates the forecast for one unit per WorkItem call. It reads and extends the shared
	''' caches and adds the results to the shared Values list.
	''' </summary>
	Public Class clRentForecastCalcMassActionRunner
		Inherits clMassActionGeneric(Of clRowIdentifier, clRentForecastItem).clMassActionRunner

		''' <summary>
		''' This is the same object as AdditionalInfos. It is used when a forecast rate is appended
		''' to the lease cache.
		''' </summary>
		Private oDetails As clRentForecastItem

		Public Sub New(oMassAction As clRentForecastCalcMassAction, oAdditionalInfos As clRentForecastItem, lNumber As Integer, Optional oSetIds As clRowIdentifier() = Nothing)
			MyBase.New(oMassAction, lNumber, False, oSetIds)

			Me.oDetails = oAdditionalInfos
		End Sub

		''' <summary>
		''' Returns the latest-ending rate of the same agreement and category that ended before the
		''' current rate started and has a different value, or Nothing if none exists. The current
		''' rate must have a start date, because .Value is read on it.
		''' </summary>
		Private Function GetPreviousLease(oCurrentLease As clLeaseData, strOwner As String) As clLeaseData

			Return Me.AdditionalInfos.CacheLeaseData(strOwner).Where(Function(lease) lease.LeaseRateEnd.HasValue AndAlso lease.AgreementId = oCurrentLease.AgreementId AndAlso lease.LeaseRateEnd.Value < oCurrentLease.LeaseRateStart.Value AndAlso lease.LeaseRateValue <> oCurrentLease.LeaseRateValue AndAlso lease.LeaseRateTypeCategory = oCurrentLease.LeaseRateTypeCategory).OrderByDescending(Function(lease) lease.LeaseRateEnd.Value).Select(Function(lease) lease).FirstOrDefault

		End Function

		''' <summary>
		''' Walks one unit month by month from StartDate to EndDate. Of the leases current in each
		''' month, only the last one in list order is calculated; the earlier ones only set the main
		''' tenant, the parking add-on and the rate timeline. Returns Nothing, because all results
		''' go into the shared Values list.
		''' </summary>
		Public Overrides Function WorkItem(oItem As clRowIdentifier) As Object

			' AddMonths keeps the day of the month, so every month is calculated on the same day
			' number as StartDate, clamped in shorter months.
			Dim calcDate As Date = Me.AdditionalInfos.StartDate

			' Start dates mapped to base-rent values for the current main tenant. TryAdd keeps the
			' first value seen for each date. The timeline is cleared when the agreement changes,
			' so rent caps are measured only against the same tenant's history.
			Dim timelineLeaseRates As New Dictionary(Of Date, Double)
			' Results of this unit in month order. Later months read the last one to carry forward
			' the rent that was forecast most recently.
			Dim calculationResults As New List(Of clCalcResult)
			Dim lastRentCalcDate As Date? = Nothing

			' The list was filled in query order, by TD_Date ascending, so its last element
			' belongs to the latest adopted calculation; lastRentCalcDate is that latest date.
			Dim oCalculation As clRentFromCalc = Me.AdditionalInfos.CacheRentCalcData(oItem.Owner).LastOrDefault()
			If oCalculation IsNot Nothing Then
				lastRentCalcDate = Me.AdditionalInfos.CacheRentCalcData(oItem.Owner).Select(Function(oRentCalc) oRentCalc.Date).Max()
			End If

			Dim oCalculatableUnit As New clCalcableAsset(Me.Datablock, oItem)
			' This throws KeyNotFoundException if the unit has no entry, which GetUnitTimeSeries
			' prevents by adding or creating one for every unit in the work list.
			Dim timeseriesKey As clRowIdentifier = Me.AdditionalInfos.CacheCalcTimeSeries(oCalculatableUnit.Identifier)
			Dim mainTenant As String = ""

			While calcDate <= (Me.AdditionalInfos.EndDate)

				Dim oForecast As New clCalcResult(oCalculatableUnit, calcDate)
				' Returns references to the cached lease objects. Changes made to them in this
				' loop therefore stay visible in later months.
				Dim calcLeases As List(Of clLeaseData) = GetCurrentLeases(Me.AdditionalInfos.CacheLeaseData(oItem.Owner), calcDate)

				' Example: with caps keyed at month 1 and month 7 and a calcDate in month 3, the
				' month-1 cap applies. With no earlier key the cap is 0.
				Dim amendedCapDate As Date = Me.AdditionalInfos.RentCaps.Keys.Where(Function(k) k <= calcDate).OrderByDescending(Function(k) k).FirstOrDefault()
				Dim amendedCap As Double = If(IsValidDate(amendedCapDate), Me.AdditionalInfos.RentCaps(amendedCapDate), 0)
				Dim additionalParkingSpaceCost As Double = 0

				If calcLeases.Count > 0 Then

					' Every lease of the month is visited, but only the last index reaches the
					' calculation block. Earlier leases only feed the main tenant, the parking
					' add-on and the timeline.
					For LeaseIndex As Integer = 0 To calcLeases.Count - 1
						Dim currentLease As clLeaseData = calcLeases(LeaseIndex)

						If String.IsNullOrEmpty(mainTenant) Then
							mainTenant = currentLease.AgreementId
						End If

						' A change of agreement means a new tenant, so the old rate history must
						' not count toward the new tenant's rent cap.
						If mainTenant <> currentLease.AgreementId Then
							timelineLeaseRates.Clear()
							mainTenant = currentLease.AgreementId
						End If


						' A parking-space rate on a unit that is not itself a parking unit is not
						' forecast on its own; it is carried as an add-on cost next to the main
						' rent.
						If currentLease.LeaseRateTypeCategory = "parkingSpace" AndAlso oCalculatableUnit.AssetSubType <> "parking" Then

							' The cost is taken when the rate still runs at calcDate or has no
							' valid end date.
							If currentLease.LeaseRateEnd >= calcDate Or Not IsValidDate(currentLease.LeaseRateEnd.Value) Then
								additionalParkingSpaceCost = currentLease.LeaseRateValue
							End If

						Else
							' Only genuine positive base rents go into the timeline. Modernization
							' rents and zero values are left out so they do not distort the
							' capping base.
							If currentLease.LeaseRateAdjustmentType <> "modernization" AndAlso currentLease.LeaseRateTypeCategory = "baseRent" AndAlso IsValidDate(currentLease.LeaseRateStart) AndAlso MakeDouble(currentLease.LeaseRateValue) - 0 > EpsilonForFloatCheck Then
								timelineLeaseRates.TryAdd(currentLease.LeaseRateStart, currentLease.LeaseRateValue)
							End If
						End If

						' From here on the calculation runs for the last current lease only.
						If LeaseIndex >= calcLeases.Count - 1 Then

							' On the last lease the particpant must be resolved to make sure an adjustment in the past wasn't forgotten

							Dim oLastLeaseRate As clLeaseData = Me.AdditionalInfos.CacheLeaseData(oItem.Owner).Where(Function(lease) lease.LeaseRateStart.HasValue And lease.AgreementId = currentLease.AgreementId And lease.LeaseRateTypeCategory = currentLease.LeaseRateTypeCategory).OrderByDescending(Function(lease) lease.LeaseRateStart.Value).FirstOrDefault
							Dim lastLeaseRateUpdate As Date? = oLastLeaseRate.LeaseRateStart
							Dim previousLeaseRate As clLeaseData = GetPreviousLease(currentLease, oItem.Owner)

							If currentLease.LeaseLastAdjustment Is Nothing Then
								' If no last adjustment is known, the start of the previous rate
								' is used, or else the start of the current rate. The locking
								' checks in CheckLockingPeriodExpired and GetNextRentIncreaseDate
								' count from this date.
								currentLease.LeaseLastAdjustment = If(previousLeaseRate?.LeaseRateStart, currentLease.LeaseRateStart)
							End If

							Dim currency As String = "EUR"

							' No adjustment limit, exceed percentage or explicit rate start is
							' given, so AdjustmentLimit and ExceedTargetRent are 0 and
							' LeaseRateStart equals calcDate. The month's cap is passed as the
							' rent cap, and the constructor queries the capping base value at
							' once.
							Dim oCalcItem As New clCalcItem(Me.Datablock, oCalculatableUnit, currentLease, calcDate, "", Nothing, Nothing, Nothing, False, False, amendedCap)

							' Add-on parking costs below one cent are ignored so they don't
							' produce empty time-series entries.
							If additionalParkingSpaceCost >= 0.01 Then
								oCalcItem.AdditionalParkingSpaceCost = additionalParkingSpaceCost
								oForecast.AdditionalParkingSpaceCost = additionalParkingSpaceCost
							End If

							' An agreement that ended before this month gets no entry at all for
							' the month.
							If oCalcItem.Lease.AgreementEnd IsNot Nothing AndAlso calcDate > oCalcItem.Lease.AgreementEnd Then
								Continue For
							End If

							If IsValidDate(oLastLeaseRate.LeaseRateStart.Value) Then

								' Handles an existing stored rate that is the latest one and
								' starts in this very month, is not a parking rate and is not a
								' graduated rent. It is reported as a stock rate with its real
								' values instead of being calculated.
								If MonthCount(currentLease.LeaseRateStart) <= MonthCount(oLastLeaseRate.LeaseRateStart) AndAlso MonthCount(calcDate) = MonthCount(currentLease.LeaseRateStart) And currentLease.LeaseRateTypeCategory <> "parkingSpace" And Not IsOneOf(currentLease.LeaseRateAdjustmentType, "graduatedRent_557b") Then

									' Without an earlier rate of a different value there is
									' nothing to compare with, so the month continues to the
									' regular checks further down.
									If previousLeaseRate IsNot Nothing Then

										If String.IsNullOrEmpty(oCalcItem.Lease.LeaseRateAdjustmentType) Then
											oCalcItem.Lease.LeaseRateAdjustmentType = "rentalIndex_558c"
										End If

										' lease rate has all values accepted and potential localy cappedd from minor (locked) adjustment(s)

										oForecast.CalcItem = oCalcItem
										oForecast.DataKey = clCalcResult.GetDataKeyByMethod(currentLease.LeaseRateAdjustmentType)

										' to keep history

										oForecast.DueDate = calcDate
										' Share of the cap used, in percent above the capping
										' base; for example, 1100 against a base of 1000 gives 10.
										oForecast.RentCapUsed = RoundKfm(currentLease.LeaseRateValue / oCalcItem.RentCapStartValue * 100 - 100)

										oForecast.InitialValue = previousLeaseRate.LeaseRateValue
										' Falls back to total divided by area when no
										' per-square-metre value is stored; for example, 900 over
										' 75 m² gives 12.
										oForecast.InitialValueSqm = If(previousLeaseRate.LeaseRateValueSqm = 0 AndAlso oCalculatableUnit.Area > 0, RoundKfm(previousLeaseRate.LeaseRateValue / oCalculatableUnit.Area), previousLeaseRate.LeaseRateValueSqm)

										oForecast.ValueCalculated = currentLease.LeaseRateValue
										oForecast.ValueCalculatedSqm = If(currentLease.LeaseRateValueSqm = 0 AndAlso oCalculatableUnit.Area > 0, RoundKfm(currentLease.LeaseRateValue / oCalculatableUnit.Area), currentLease.LeaseRateValueSqm)

										' Percentage change from the previous rate; for example,
										' 900 to 990 gives 10.
										oForecast.CalcValue = RoundKfm(oForecast.ValueCalculated / oForecast.InitialValue * 100 - 100)
										oForecast.CalcUnit = "%"

										oForecast.ValueApproved = oForecast.ValueCalculated

										' The locking period of twelve months now counts from this
										' month.
										lastLeaseRateUpdate = oForecast.DueDate

										oForecast.CalculationDetails &= String.Format("Bestandsrate - keine Berechnung" & Environment.NewLine &
																								  "ID Vorgänge: {0}" & Environment.NewLine &
																								  "alte Miete: {1} € " & Environment.NewLine &
																								  "alte Miete: {2} €/m² " & Environment.NewLine &
																								  "neue Miete: {3} € " & Environment.NewLine &
																								  "neue Miete: {4} €/m² " & Environment.NewLine &
																								  Environment.NewLine &
																								  "Mieter: {5} " & Environment.NewLine &
																								  "Adresse: {6} " & Environment.NewLine &
																								  "{7}" & Environment.NewLine &
																								  "SPV: {8} " & Environment.NewLine &
																								  "Fonds: {9} ",
																								  previousLeaseRate.LeaseRateId,
																								  oForecast.InitialValue.ToString("N2"),
																								  oForecast.InitialValueSqm.ToString("N2"),
																								  oForecast.ValueCalculated.ToString("N2"),
																								  oForecast.ValueCalculatedSqm.ToString("N2"),
																								  oCalcItem.Lease.Tenants,
																								  oCalcItem.Asset.Street,
																								  oCalcItem.Asset.Address,
																								  oCalcItem.Asset.SPV,
																								  oCalcItem.Asset.Fonds
																								 )

										' The previous rate value is passed as the old rent, so
										' the difference entry shows the real stored step.
										AddPositiveResults(oForecast, timeseriesKey, oCalcItem.Lease.AgreementIdentifier, oForecast.InitialValue, currentLease.LeaseRateValue, currency)

										calculationResults.Add(oForecast)
										Continue For

									End If

								ElseIf MonthCount(calcDate) < MonthCount(oLastLeaseRate.LeaseRateStart) Then

									' lease rate has rates with different delay and isn't checked for the current month yet

									AddNoUpdateResults(oForecast, oCalcItem, calcDate, timeseriesKey, currency)
									' A later-starting rate of this agreement exists, so until its
									' month the current rent is repeated with an info entry.
									Continue For

								End If

							End If

							' Adopted results from an earlier rent calculation take precedence
							' over new forecasts up to their date.
							If lastRentCalcDate IsNot Nothing Then

								' Before the last calculation date nothing is forecast, so the
								' rent stays unchanged.
								If calcDate < lastRentCalcDate Then

									AddNoUpdateResults(oForecast, oCalcItem, calcDate, timeseriesKey, currency)
									Continue For

								ElseIf MonthCount(calcDate) = MonthCount(lastRentCalcDate.Value) Then

									' take over results
									oForecast = GetResultFromAdoptedValues(oCalcItem, oCalculation)
									' In the month of the last calculation its sums are adopted
									' instead of calculating. The adopted row is the owner's
									' latest one, which is exactly the row dated in this month.
									oForecast.DueDate = calcDate
									calculationResults.Add(oForecast)

									oForecast.CalcItem = oCalcItem
									lastLeaseRateUpdate = oForecast.DueDate

									Dim newRateValue As Double = oForecast.ValueCalculated
									' For a graduated rent the old amount is the result's initial
									' value; otherwise it is the lease's current rate value.
									Dim rateHistory As Double = If(currentLease.LeaseRateAdjustmentType = "graduatedRent_557b", oForecast.InitialValue, oCalcItem.Lease.LeaseRateValue)
									timelineLeaseRates.TryAdd(oForecast.DueDate, newRateValue)

									AddPositiveResults(oForecast, timeseriesKey, oCalcItem.Lease.AgreementIdentifier, rateHistory, newRateValue, currency)

									' The forecast rate is stored as a new cached lease, so
									' GetCurrentLeases and the latest-rate lookup see it in later
									' months.
									Dim forecastedLeaseRate As New clLeaseData(currentLease, oForecast)

									oDetails.CacheLeaseData(currentLease.AgreementPartyMandatorID).Add(forecastedLeaseRate)

									Continue For
								ElseIf oCalcItem.Lease.LeaseRateStart < lastRentCalcDate Then
									' Rates that started before the last calculation take that
									' calculation's cap usage and new sum when these are non-zero.
									' The calculation date becomes the last adjustment, so the
									' locking periods count from it.
									oCalcItem.RentCapUsed = If(Math.Abs(MakeDouble(oCalculation.KappungUsed.Value)) > EpsilonForFloatCheck, oCalculation.KappungUsed.Value, oCalcItem.RentCapUsed)
									oCalcItem.Lease.LeaseRateValue = If(Math.Abs(MakeDouble(oCalculation.SumNew.Value)) > EpsilonForFloatCheck, oCalculation.SumNew.Value, oCalcItem.Lease.LeaseRateValue)
									oCalcItem.Lease.LeaseLastAdjustment = lastRentCalcDate
								End If

							End If

							' no valid values for the current month
							' check for next in time

							If calcDate.Month = oCalcItem.Lease.AgreementEnd?.Month AndAlso calcDate.Year = oCalcItem.Lease.AgreementEnd?.Year Then

								' end of contract - remove from timeline

								If oCalculatableUnit.AssetSubType = "parking" Then
									' In the month the agreement ends, a negative entry dated the
									' following month removes the rent from the timeline. The key
									' is the parking cancellation key for parking units and the
									' rent cancellation key for all others.
									Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002751, 6, timeseriesKey, -oCalcItem.Lease.LeaseRateValue, oCalcItem.Lease.LeaseRateCurrency, calcDate.AddMonths(1), oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
								Else
									Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002750, 6, timeseriesKey, -oCalcItem.Lease.LeaseRateValue, oCalcItem.Lease.LeaseRateCurrency, calcDate.AddMonths(1), oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))

									' The add-on parking cost of a non-parking unit is removed as
									' well, so the cancellation covers both amounts.
									If oCalcItem.Lease.LeaseRateTypeCategory <> "parkingSpace" And oForecast.AdditionalParkingSpaceCost > 0.01 Then
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002751, 6, timeseriesKey, -oForecast.AdditionalParkingSpaceCost, currency, calcDate.AddMonths(1), oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
									End If
								End If


								' SUMmarize of LeasRate and parkingspace has to be considered for leasecancellation

								Dim leaseRateValueTotal As Double = oCalcItem.Lease.LeaseRateValue
								' If the last result belongs to this agreement, its calculated
								' value replaces the stored rate. This month then shows the
								' forecast rent that is being cancelled rather than the original
								' one.
								If calculationResults.Count > 0 Then

									Dim lastCalcResult As clCalcResult = calculationResults.Last()
									If lastCalcResult.AgreementId = oCalcItem.Lease.AgreementId Then
										leaseRateValueTotal = RoundKfm(lastCalcResult.ValueCalculated)
									End If

									If oCalculatableUnit.AssetSubType = "parking" Then
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, timeseriesKey, leaseRateValueTotal, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
									Else
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, timeseriesKey, leaseRateValueTotal, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
										If oCalcItem.Lease.LeaseRateTypeCategory <> "parkingSpace" And oForecast.AdditionalParkingSpaceCost > 0.01 Then
											Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, timeseriesKey, oForecast.AdditionalParkingSpaceCost, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
										End If
									End If

								Else

									' Without earlier results, the stored rate value is the rent
									' for the final month.
									If oCalculatableUnit.AssetSubType = "parking" Then
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, timeseriesKey, oCalcItem.Lease.LeaseRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
									Else
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, timeseriesKey, oCalcItem.Lease.LeaseRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
										If oCalcItem.Lease.LeaseRateTypeCategory <> "parkingSpace" And oForecast.AdditionalParkingSpaceCost > 0.01 Then
											Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, timeseriesKey, oForecast.AdditionalParkingSpaceCost, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
										End If
									End If

								End If

								' The rest of the checks are skipped for the cancellation month.
								Continue For

							ElseIf oCalcItem.Lease.AgreementStatus = "vacancy" Then

								' A vacancy with earlier results takes the last approved value as
								' the rate, last adjustment and capping base. It then continues to
								' the regular adjustment checks below.
								If calculationResults.Any Then

									Dim lastCalcResult As clCalcResult = calculationResults.Last
									oCalcItem.Lease.LeaseRateValue = RoundKfm(lastCalcResult.ValueApproved)
									oCalcItem.Lease.LeaseRateStart = lastCalcResult.CalcDate
									oCalcItem.Lease.LeaseLastAdjustment = lastCalcResult.CalcDate
									oCalcItem.RentCapStartValue = oCalcItem.Lease.LeaseRateValue
									oCalcItem.RentCapStartDate = oCalcItem.Lease.LeaseRateStart

								Else

									' vacancy - update rate object from plan

									Dim oTDPlanRecord As clRowData = Me.GetCurrentPlanValue(oCalculatableUnit, calcDate)

									' With no plan value on or after this date, a zero entry under
									' the "Leerstand ohne Anpassung" key marks the month.
									If oTDPlanRecord Is Nothing Then
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002999, 6, timeseriesKey, 0, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
										Continue For
									Else
										' The plan record is the first one dated on or after
										' calcDate. It only takes effect in its own month; in
										' other months the code falls through to the regular
										' checks.
										Dim rateChangeDate As Date = oTDPlanRecord.FieldData(xtblTD.Date).ValueDate

										If MonthCount(calcDate) = MonthCount(rateChangeDate) Then
											' vacancy - lease rate object gets updated with value from plan

											Dim newRateValue As Double
											Dim newRateValueSqm As Double
											' Plan values in eur_sqm are multiplied by the area;
											' for example, 12 on 75 m² gives 900. Total values are
											' divided by the area for the per-square-metre figure
											' when the area is at least 0.01.
											If oTDPlanRecord.FieldData(xtblTD.Unit).ValueString = "eur_sqm" Then
												newRateValue = RoundKfm(oTDPlanRecord.FieldData(xtblTD.Value).ValueDouble * oCalculatableUnit.Area)
												newRateValueSqm = oTDPlanRecord.FieldData(xtblTD.Value).ValueDouble
											Else
												newRateValue = oTDPlanRecord.FieldData(xtblTD.Value).ValueDouble
												newRateValueSqm = If(oCalculatableUnit.Area >= 0.01, RoundKfm(oTDPlanRecord.FieldData(xtblTD.Value).ValueDouble / oCalculatableUnit.Area), 0)
											End If

											If oCalculatableUnit.AssetSubType = "parking" Then
												Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, timeseriesKey, newRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
											Else
												Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, timeseriesKey, newRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
											End If

											' A new letting is written both as the current rent
											' and under the "Neuvermietung" key.
											Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002760, 6, timeseriesKey, newRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
											If newRateValueSqm >= 0.01 Then
												' The per-square-metre plan value is stored only
												' when it is at least 0.01, under the "Leerstand
												' Plankosten" key.
												Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002990, 6, timeseriesKey, newRateValueSqm, "eur_sqm", calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
											End If

											' currentLease is the cached object, so the plan rate
											' replaces its values for all later months of this
											' unit.
											currentLease.LeaseRateStart = rateChangeDate
											currentLease.LeaseRateValue = newRateValue
											currentLease.LeaseRateValueSqm = newRateValueSqm
											currentLease.LeaseRateCurrency = currency
											currentLease.LeaseLastAdjustment = rateChangeDate
											currentLease.LeaseRateAdjustmentAllowed = True
											currentLease.IsForecastItem = True

											' A parking unit's rate becomes a parking-space rate
											' with no adjustment, so later months go through
											' AddNoUpdateResults.
											If oCalculatableUnit.AssetSubType = "parking" Then
												currentLease.LeaseRateTypeCategory = "parkingSpace"
												currentLease.LeaseRateAdjustmentAllowed = False
											Else
												timelineLeaseRates.TryAdd(currentLease.LeaseRateStart, currentLease.LeaseRateValue)
											End If

											' A first letting has no previous rent, so the initial
											' values are zero and the change is recorded as 100 %.
											oForecast.RentCapUsed = 0
											oForecast.InitialValue = 0
											oForecast.InitialValueSqm = 0
											oForecast.ValueCalculated = newRateValue
											oForecast.ValueCalculatedSqm = newRateValueSqm
											oForecast.CalcValue = 100
											oForecast.CalcUnit = "%"
											oForecast.Currency = currency

											CalcVAT(oForecast)

											' oCalcItem.Lease is currentLease, which now holds
											' newRateValue. The approved value is therefore the
											' VAT-adjusted one whenever the new rate is at least
											' 0.01.
											oForecast.ValueApproved = If(oCalcItem.Lease.LeaseRateValue >= 0.01, oForecast.ValueInclVAT, oForecast.ValueCalculated)
											oForecast.ValueApprovedSqm = If(oCalculatableUnit.Area >= 0.01, RoundKfm(oForecast.ValueApproved / oCalculatableUnit.Area, 2), 0)

											' The result counts as the last result for later
											' months; its time-series entries have already been
											' written above.
											calculationResults.Add(oForecast)

											Continue For
										End If
									End If

								End If
							End If

							' Rates whose type doesn't allow adjustment only repeat the current
							' rent.
							If currentLease.LeaseRateAdjustmentAllowed = False Then

								AddNoUpdateResults(oForecast, oCalcItem, calcDate, timeseriesKey, currency)
								Continue For

							ElseIf MonthCount(calcDate) = MonthCount(oCalcItem.Lease.AgreementStart) Then

								' In the month the agreement starts, the rent is recorded as a new
								' letting and as the current rent, without any calculation.
								Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002760, 6, timeseriesKey, oCalcItem.Lease.LeaseRateValue, oCalcItem.Lease.LeaseRateCurrency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
								Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, timeseriesKey, oCalcItem.Lease.LeaseRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
								AddAdditionalParkingSpaceCosts(oForecast, timeseriesKey, oCalcItem.Lease.AgreementIdentifier, currency, calcDate)
								Continue For

							ElseIf Not IsOneOf(currentLease.LeaseRateAdjustmentType, "graduatedRent_557b", "modernization") Then

								' Example: with the last update in month 0, every calcDate before
								' month 12 stays within the locking period.
								If lastLeaseRateUpdate IsNot Nothing AndAlso calcDate < lastLeaseRateUpdate.Value.AddMonths(LockingPeriod) Then

									' locking period not yet over - keep the current rent

									Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(DataKeyInfo, 6, timeseriesKey, 0, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))

									' The carried-forward rent is the last result of the same
									' agreement if there is one, otherwise the stored rate.
									Dim leaseRateValueCurrent As Double = oCalcItem.Lease.LeaseRateValue
									If calculationResults.Count > 0 Then
										Dim previousCalcResult As clCalcResult = calculationResults.Last()
										If previousCalcResult.AgreementId = oCalcItem.Lease.AgreementId Then
											leaseRateValueCurrent = RoundKfm(previousCalcResult.ValueCalculated)
										End If
									End If

									' The parking key is used only when both the unit and the rate
									' are parking; every other case writes the current rent plus
									' any parking add-on.
									If oCalculatableUnit.AssetSubType = "parking" And oCalcItem.Lease.LeaseRateTypeCategory = "parkingSpace" Then
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, timeseriesKey, leaseRateValueCurrent, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
									Else
										Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, timeseriesKey, leaseRateValueCurrent, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
										AddAdditionalParkingSpaceCosts(oForecast, timeseriesKey, oCalcItem.Lease.AgreementIdentifier, currency, calcDate)
									End If
									Continue For

								End If

								' ok - heavy adjustment (graduated, comparing, rental index) are accepted for a factor of 10 and adjustment limits

								If lastLeaseRateUpdate IsNot Nothing AndAlso calcDate >= lastLeaseRateUpdate.Value.AddMonths(LockingPeriod) AndAlso IsOneOf(currentLease.LeaseRateAdjustmentType, "", "rentalIndex_558c", "comparativeRent_558") Then
									' Capping base is the latest timeline entry at least 36 months
									' before calcDate. If there is none, FirstOrDefault returns
									' the default pair, with the default Date and 0.
									Dim oAmendedCap As KeyValuePair(Of Date, Double) = timelineLeaseRates.Where(Function(kvp) kvp.Key <= calcDate.AddMonths(-CappingLimit)).OrderByDescending(Function(kvp) kvp.Key).FirstOrDefault
									If calculationResults.Any Then

										' Comparing with Nothing tests for the default pair, so
										' the cap fields change only when a real base was found.
										If oAmendedCap.Key <> Nothing OrElse oAmendedCap.Value <> Nothing Then
											' Example: the last approved 1050 against a base of
											' 1000 gives 5 % of the cap used.
											oCalcItem.RentCapUsed = RoundKfm(calculationResults.Last.ValueApproved / oAmendedCap.Value * 100 - 100)
											oCalcItem.RentCapStartDate = oAmendedCap.Key
											oCalcItem.RentCapStartValue = oAmendedCap.Value
										End If

										' The last result replaces the stored rate as the starting
										' point, keeping the old dates when the result has no due
										' date.
										oCalcItem.Lease.LeaseRateValue = RoundKfm(calculationResults.Last.ValueApproved)
										oCalcItem.Lease.LeaseRateStart = If(calculationResults.Last.DueDate, oCalcItem.Lease.LeaseRateStart)
										oCalcItem.Lease.LeaseLastAdjustment = If(calculationResults.Last.DueDate, oCalcItem.Lease.LeaseLastAdjustment)
									End If

									' The last adjustment is never earlier than the last forecast
									' update, so the locking checks in the calculation functions
									' see the newest change.
									If oCalcItem.Lease.LeaseLastAdjustment < lastLeaseRateUpdate Then oCalcItem.Lease.LeaseLastAdjustment = lastLeaseRateUpdate

									' O2 not pass rent cap
									If oCalcItem.RentCapFree < 0.01 Then
										' The first timeline entry after the base marks the
										' increase that used up the cap. Until 36 months after it,
										' no further increase is allowed and the current rent is
										' repeated.
										Dim oCalcedAmendedCap As KeyValuePair(Of Date, Double) = timelineLeaseRates.Where(Function(kvp) kvp.Key > oAmendedCap.Key).OrderBy(Function(kvp) kvp.Key).FirstOrDefault()
										If calcDate < (oCalcedAmendedCap.Key.AddMonths(CappingLimit)) Then

											AddNoUpdateResults(oForecast, oCalcItem, calcDate, timeseriesKey, currency)
											Continue For

										End If
									End If
								End If

							End If


							' Every calculation function needs a per-square-metre rate. It is
							' derived from the total and the area, and without an area the month
							' is recorded as an error.
							If oCalcItem.Lease.LeaseRateValueSqm <= 0.01 Then
								If MakeDouble(oCalcItem.Asset.Area) >= 0.01 Then
									oCalcItem.Lease.LeaseRateValueSqm = RoundKfm(oCalcItem.Lease.LeaseRateValue / oCalcItem.Asset.Area)
								Else
									oForecast.DataKey = DataKeyError
									oForecast.CalculationDetails &= "Fehler: Quadratmeterpreis kann nicht ermittelt werden. Objekt hat keine Flächenangabe und/oder Quadratmeterpreis."
									AddNoUpdateResults(oForecast, oCalcItem, calcDate, timeseriesKey, currency)
									Continue For
								End If
							End If

							' The result's key follows the adjustment type. The calculation
							' functions replace it with the info or error key when no new rate
							' comes out.
							oForecast.DataKey = clCalcResult.GetDataKeyByMethod(currentLease.LeaseRateAdjustmentType)

							' decide which forecast function to be used
							' 600002000 - Indexmiete
							' 600002100 - Staffelmiete
							' 600002200 - Mietspiegelmiete
							' 600002300 - Vergleichsmiete
							Select Case currentLease.LeaseRateAdjustmentType
								Case "indexedRent_557a"
									oForecast.CalculationDetails &= "Info: Berechnung nach Indexmiete."
									oForecast = CalcIndexedRent(oCalcItem, oForecast)
								Case "graduatedRent_557b"
									oForecast.CalculationDetails &= "Info: Berechnung nach Staffelmiete."
									oForecast = CalcGraduatedRent(oCalcItem, oForecast)
								Case "rentalIndex_558c"
									oForecast.CalculationDetails &= "Info: Berechnung nach Mietspiegel."
									oForecast = CalcRentIndex(oCalcItem, oForecast)
								Case "comparativeRent_558"
									oForecast.CalculationDetails &= "Info: Berechnung nach Vergleichsmiete."
									oForecast = CalcRentIndex(oCalcItem, oForecast)
								' These types run no calculation; the result keeps the key
								' GetDataKeyByMethod gave it, which is the modernization key or 0.
								Case "mutualAgreementRequired", "noRentIncreaseAllowed", "modernization"
								Case Else
									' An unrecognised adjustment type is overwritten on the lease
									' itself, so later months calculate it as a rent index as
									' well.
									oCalcItem.Lease.LeaseRateAdjustmentType = "rentalIndex_558c"
									oForecast.CalculationDetails &= "Info: Erhöhungsart nicht erkannt." & Environment.NewLine &
																		 "Info: Berechnung nach Mietspiegel (§ 558c)."
									oForecast = CalcRentIndex(oCalcItem, oForecast)
							End Select

							' Info, error and modernization results write a zero entry under their
							' key plus the unchanged current rent and parking add-on; no new rate
							' is stored.
							If oForecast.DataKey.IsAnyOf(DataKeyInfo, DataKeyError, DataKeyModernization) Then
								Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(oForecast.DataKey, 6, timeseriesKey, 0, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
								Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, timeseriesKey, oCalcItem.Lease.LeaseRateValue, currency, calcDate, oCalcItem.Lease.AgreementIdentifier, oForecast.CalculationDetails))
								AddAdditionalParkingSpaceCosts(oForecast, timeseriesKey, oCalcItem.Lease.AgreementIdentifier, currency, calcDate)
							Else
								' Every other result is a new rate: it becomes the last update for
								' the locking periods, enters the timeline, writes its detail
								' entries and is appended to the lease cache.
								calculationResults.Add(oForecast)

								oForecast.CalcItem = oCalcItem
								lastLeaseRateUpdate = oForecast.DueDate

								Dim newRateValue As Double = oForecast.ValueCalculated
								' For a graduated rent the old amount is the result's initial
								' value; otherwise it is the lease's current rate value.
								Dim rateHistory As Double = If(currentLease.LeaseRateAdjustmentType = "graduatedRent_557b", oForecast.InitialValue, oCalcItem.Lease.LeaseRateValue)
								timelineLeaseRates.TryAdd(oForecast.DueDate, newRateValue)

								AddPositiveResults(oForecast, timeseriesKey, oCalcItem.Lease.AgreementIdentifier, rateHistory, newRateValue, currency)

								Dim forecastedLeaseRate As New clLeaseData(currentLease, oForecast)

								' The cache is keyed by the agreement party's mandator, which is
								' the same string as the unit owner used when the cache was read.
								oDetails.CacheLeaseData(currentLease.AgreementPartyMandatorID).Add(forecastedLeaseRate)
							End If

						End If
					Next

				Else

					' rent forecast "informational" item for the unit contracts

					oForecast.DataKey = DataKeyError
					' No current lease means an error result, but it is not added to Values or to
					' the results, so the month leaves no stored entry.
					oForecast.CalculationDetails &= "Fehler keine gültigen Verträge gefunden."
					oForecast.CalcDate = Nothing
				End If


				' Months advance until calcDate passes EndDate, so EndDate itself is included when
				' its day number matches.
				calcDate = calcDate.AddMonths(1)

			End While

			Return Nothing

		End Function

		''' <summary>
		''' Writes the add-on parking cost under the parking key when it is above one cent; smaller
		''' amounts are skipped.
		''' </summary>
		Private Sub AddAdditionalParkingSpaceCosts(oCalcResult As clCalcResult, riTE As clRowIdentifier, riAgreement As clRowIdentifier, strCurrency As String, dDueDate As Date)
			If oCalcResult.AdditionalParkingSpaceCost > 0.01 Then
				Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, riTE, oCalcResult.AdditionalParkingSpaceCost, strCurrency, dDueDate, riAgreement, oCalcResult.CalculationDetails))
			End If
		End Sub

		''' <summary>
		''' Records a month without change: a zero info entry, then the current rent. The parking
		''' key is used only when both the unit and the rate are parking; otherwise the rent key is
		''' used plus any add-on.
		''' </summary>
		Private Sub AddNoUpdateResults(oCalcResult As clCalcResult, oCalcItem As clCalcItem, dCurrentDate As Date, riTE As clRowIdentifier, strCurrency As String)
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(DataKeyInfo, 6, riTE, 0, strCurrency, dCurrentDate, oCalcItem.Lease.AgreementIdentifier, oCalcResult.CalculationDetails))

			If oCalcItem.Asset.AssetSubType <> "parking" Or oCalcItem.Lease.LeaseRateTypeCategory <> "parkingSpace" Then
				Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, riTE, oCalcItem.Lease.LeaseRateValue, strCurrency, dCurrentDate, oCalcItem.Lease.AgreementIdentifier, oCalcResult.CalculationDetails))
				AddAdditionalParkingSpaceCosts(oCalcResult, riTE, oCalcItem.Lease.AgreementIdentifier, strCurrency, dCurrentDate)
			Else
				Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002708, 6, riTE, oCalcItem.Lease.LeaseRateValue, strCurrency, dCurrentDate, oCalcItem.Lease.AgreementIdentifier, oCalcResult.CalculationDetails))
			End If
		End Sub

		''' <summary>
		''' Writes the full detail of a new rate, all dated on the due date. First come the method
		''' key with the new per-square-metre value and the old and new per-square-metre values.
		''' Then the old, new and difference totals, the current total, cap used, the increase in
		''' percent and any add-on. Example: old 900 and new 990 give a difference of 90.
		''' </summary>
		Private Sub AddPositiveResults(oCalcResult As clCalcResult, riTE As clRowIdentifier, riAgreement As clRowIdentifier, nOldRent As Double, nNewRent As Double, strCurrency As String)

			Dim nRentDif As Double = nNewRent - nOldRent

			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(oCalcResult.DataKey, 6, riTE, oCalcResult.ValueCalculatedSqm, "eur_sqm", oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))

			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002700, 6, riTE, oCalcResult.InitialValueSqm, "eur_sqm", oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002701, 6, riTE, oCalcResult.ValueCalculatedSqm, "eur_sqm", oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002702, 6, riTE, nOldRent, strCurrency, oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002703, 6, riTE, nNewRent, strCurrency, oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002704, 6, riTE, nRentDif, strCurrency, oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002705, 6, riTE, nNewRent, strCurrency, oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002706, 6, riTE, oCalcResult.RentCapUsed, "%", oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			Me.AdditionalInfos.AddTimeseriesValue(New clTempTimeseriesValue(600002707, 6, riTE, oCalcResult.CalcValue, "%", oCalcResult.DueDate, riAgreement, oCalcResult.CalculationDetails))
			AddAdditionalParkingSpaceCosts(oCalcResult, riTE, riAgreement, strCurrency, oCalcResult.DueDate)

		End Sub

		''' <summary>
		''' Keeps leases whose agreement covers dCurrent and whose rate has started. A missing start
		''' or end counts as open, so a rate with no start date is always included.
		''' </summary>
		Private Function GetCurrentLeases(oLeases As List(Of clLeaseData), dCurrent As Date) As List(Of clLeaseData)

			Dim retVal As New List(Of clLeaseData)

			For Each Lease As clLeaseData In oLeases
				If (Lease.AgreementStart <= dCurrent OrElse Lease.AgreementStart Is Nothing) AndAlso (Lease.AgreementEnd >= dCurrent OrElse Lease.AgreementEnd Is Nothing) AndAlso (Lease.LeaseRateStart <= dCurrent OrElse Lease.LeaseRateStart Is Nothing) Then
					retVal.Add(Lease)
				End If
			Next

			Return retVal

		End Function

		''' <summary>
		''' Reads one plan record of the owner with data key 600000200 and type 6, dated on or after
		''' dCurrentDate, sorted by date. Returns Nothing when there is none.
		''' </summary>
		Private Function GetCurrentPlanValue(oAsset As clCalcableAsset, dCurrentDate As Date) As clRowData

			Dim sql As New clSQLQueryNew(xtbl.TD.Table, enSqlFlags.None)
			sql.MaxRecords = 1
			sql.Fields.AddRange({xtblTD.ID, xtblTD.Owner, xtblTD.Value, xtblTD.DataKey, xtblTD.Unit, xtblTD.Date})
			sql.Where.AddSimplePart(xtblTD.DataKey, 600000200)
			sql.Where.AddSimplePart(xtblTD.Type, 6)
			sql.Where.AddSimplePart(xtblTD.Owner, oAsset.Owner)
			sql.Where.AddSimplePart(xtblTD.Date, dCurrentDate, enClause_Operator.Clause_EqualorGreater)
			sql.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtblTD.Date, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

			Return sql.GetFirstRowData(Me.Datablock)

		End Function

		''' <summary>
		''' Handles a graduated rent only in the month its rate starts. The new rent is the
		''' per-square-metre rate times the area, for example 12 on 75 m² gives 900. The previous
		''' step is read from the database to fill in the old values and the percentage change.
		''' Success means a value of at least 0.01.
		''' </summary>
		Private Function CalcGraduatedRent(oCalcItem As clCalcItem, oResult As clCalcResult) As clCalcResult

			Dim rentText As String
			Dim rent As Double
			Dim totalRent As Double

			' Without a valid start date, or outside the start month, the result is only
			' informational and no new step is written.
			If IsValidDate(oCalcItem.Lease.LeaseRateStart.Value) = False Then

				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= "Keine neue Staffel in diesem Monat."
				Return oResult

			ElseIf MonthCount(oCalcItem.CalcDate) <> MonthCount(oCalcItem.Lease.LeaseRateStart) Then

				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= "Keine neue Staffel in diesem Monat."
				Return oResult

			End If

			rent = oCalcItem.Lease.LeaseRateValueSqm
			totalRent = rent * oCalcItem.Asset.Area

			' Due date is the first of the calc month, so every step falls on a month boundary.
			oResult.DueDate = New Date(oCalcItem.CalcDate.Year, oCalcItem.CalcDate.Month, 1)
			oResult.ValueCalculated = totalRent
			oResult.ValueCalculatedSqm = rent
			oResult.Currency = DefaultCurrencyEUR
			oResult.ValueApproved = oResult.ValueCalculated
			oResult.ValueApprovedSqm = oResult.ValueCalculatedSqm

			' The previous step is the latest rate of this lease, mandator, type and adjustment
			' type that ended before the current rate's start; a missing end counts as far in the
			' future.
			rentText = "
				SELECT IE_ID, IE_Value, IE_ValueSqm, IE_DurationStart, IE_DurationEnd, IE_AdjustmentType 
				FROM AIFM_AG_Agreements 
				INNER JOIN AIFM_AI_AgreementParties ON AI_AgreementID = AG_ID And AI_Owner = AG_Owner And AI_PartyType = 'rentedItem' 
				INNER JOIN Asset_IV_Lease ON IV_AgreementPartyID = AI_ID And IV_Owner = AI_Owner 
				INNER JOIN Asset_IE_LeaseRate ON IE_LeaseID = IV_ID And IE_Owner = IV_Owner 
				WHERE IE_LeaseID = @LeaseId 
				  AND AI_MandatorID = @MandatorId 
				  AND Convert(Date, IsNull(IE_DurationEnd, '21001231')) < Convert(DATE, @LeaseRateStart) 
				  AND IE_Type = @LeaseRateType 
				  AND IE_AdjustmentType = @AdjustmentType 
				ORDER BY IE_DurationStart DESC "

			Dim rentParms As New List(Of DbParameter) From {
				mdGlobals.DBLayer.NewParameter("@LeaseId", oCalcItem.Lease.LeaseId),
				mdGlobals.DBLayer.NewParameter("@MandatorId", oCalcItem.Lease.AgreementPartyMandatorID),
				mdGlobals.DBLayer.NewParameter("@LeaseRateStart", oCalcItem.Lease.LeaseRateStart.Value),
				mdGlobals.DBLayer.NewParameter("@LeaseRateType", oCalcItem.Lease.LeaseRateType),
				mdGlobals.DBLayer.NewParameter("@AdjustmentType", oCalcItem.Lease.LeaseRateAdjustmentType)}

			Dim rate As DataTable = Me.Datablock.GetDataEngine().GetDataTableFromQuery(rentText, True, rentParms.ToArray)
			If rate.Rows.Count > 0 Then

				Dim rateRow As DataRow = rate.Rows(0)

				Dim oldRentValue As Double = MakeDouble(rateRow("IE_Value"))
				Dim oldRentValueSqm As Double = MakeDouble(rateRow("IE_ValueSqm"))

				' A missing per-square-metre value is derived from the total and the area when the
				' area is not zero.
				If Math.Abs(oldRentValueSqm - 0) < EpsilonForFloatCheck AndAlso Math.Abs(oCalcItem.Asset.Area - 0) > EpsilonForFloatCheck Then
					oldRentValueSqm = oldRentValue / oCalcItem.Asset.Area
				End If

				Dim oldPriceStart As Date? = If(rateRow("IE_DurationStart") Is DBNull.Value, CType(Nothing, Date?), Convert.ToDateTime(rateRow("IE_DurationStart")))
				Dim oldPriceEnd As Date? = If(rateRow("IE_DurationEnd") Is DBNull.Value, CType(Nothing, Date?), Convert.ToDateTime(rateRow("IE_DurationEnd")))

				oResult.InitialValue = oldRentValue
				oResult.InitialValueSqm = oldRentValueSqm
				' Example: a new 900 against an old 850 gives RoundKfm of 5.88 and more decimals.
				oResult.CalcValue = RoundKfm(totalRent / oldRentValue * 100 - 100)
				oResult.CalcUnit = "%"

				oResult.CalculationDetails &= String.Format(Environment.NewLine &
																   "alte Staffel: {0} € " & Environment.NewLine &
																   "alte Staffel: {1} €/m² " & Environment.NewLine &
																   "alte Staffel von: {2} " & Environment.NewLine &
																   "alte Staffel bis: {3} " & Environment.NewLine &
																   "neue Staffel: {4} € " & Environment.NewLine &
																   "neue Staffel: {5} €/m² " & Environment.NewLine &
																   "neue Staffel von: {6} " & Environment.NewLine &
																   "neue Staffel bis: {7} " & Environment.NewLine &
																   "bewertete Fläche: {8} m²" & Environment.NewLine &
																   "Mieter: {9} " & Environment.NewLine &
																   "Adresse: {10} " & Environment.NewLine &
																   "{11}" & Environment.NewLine &
																   "SPV: {12} " & Environment.NewLine &
																   "Fonds: {13} ",
																   oldRentValue.ToString("N2"),
																   oldRentValueSqm.ToString("N2"),
																   oldPriceStart.Value.ToShortDateString,
																   oldPriceEnd.Value.ToShortDateString,
																   totalRent.ToString("N2"),
																   rent.ToString("N2"),
																   oCalcItem.Lease.LeaseRateStart.Value.ToShortDateString,
																   oCalcItem.Lease.LeaseRateEnd.Value.ToShortDateString,
																   oCalcItem.Asset.Area.ToString("N2"),
																   oCalcItem.Lease.Tenants,
																   oCalcItem.Asset.Street,
																   oCalcItem.Asset.Address,
																   oCalcItem.Asset.SPV,
																   oCalcItem.Asset.Fonds)

				' VAT is an integer percentage, so this block runs for any VAT of 1 or more.
				If oCalcItem.Lease.LeaseRateVAT >= 0.01 Then
					oResult.CalculationDetails &= String.Format("MwSt ist inklusive {0} " & Environment.NewLine &
																				 "MwSt: {1} " & Environment.NewLine &
																				 "Wert final: {2} €",
																				 If(oResult.VATincl = True, "Ja", "nein"),
																				 oResult.VAT.ToString("N2"),
																				 oResult.ValueApproved.ToString("N2"))
				End If

			End If

			oResult.Success = oResult.ValueCalculated >= 0.01

			Return oResult
		End Function

		''' <summary>
		''' Calculates an indexed rent. The index published on or before CalcDate is compared with
		''' the one published before the rate's start. Only the forwarded share of the change is
		''' applied, and only after the locking check and the adjustment threshold pass. Example:
		''' index 110 against 100 gives 10 %; with 80 % forwarding that is 8 %, so 1000 becomes
		''' 1080.
		''' </summary>
		Private Function CalcIndexedRent(oCalcItem As clCalcItem, oResult As clCalcResult) As clCalcResult

			If CheckLockingPeriodExpired(oCalcItem) = False Then

				' only informational
				' Sperrfrist ist noch nicht abgelaufen. Warte auf keine neuer Forecast Berechnung

				oResult.Success = True
				' Only with a known last adjustment is the result marked as info; otherwise it
				' keeps its method key.
				If oCalcItem.Lease.LeaseLastAdjustment IsNot Nothing Then
					oResult.DataKey = DataKeyInfo
					oResult.CalculationDetails &= String.Format("Letzte Anpassung " & oCalcItem.Lease.LeaseLastAdjustment.Value.ToShortDateString & Environment.NewLine &
																							  Environment.NewLine &
																							  "Ist-Miete: {0} € " & Environment.NewLine &
																							  "Mieter: {1} " & Environment.NewLine &
																							  "Adresse: {2} " & Environment.NewLine &
																							  "{3}" & Environment.NewLine &
																							  "SPV: {4} " & Environment.NewLine &
																							  "Fonds: {5} ",
																							  oCalcItem.Lease.LeaseRateValueSqm.ToString("N2"),
																							  oCalcItem.Lease.Tenants,
																							  oCalcItem.Asset.Street,
																							  oCalcItem.Asset.Address,
																							  oCalcItem.Asset.SPV,
																							  oCalcItem.Asset.Fonds)
				End If

				Return oResult

			End If

			' Takes the first row, so the lease rate referenced by the calc item must exist.
			Dim oData As DataRow = GetIndexValue(oCalcItem)

			' Due date is the first of the calc month.
			Dim dueDate As Date? = GetDueDate(oCalcItem.CalcDate)

			If dueDate IsNot Nothing Then
				oResult.DueDate = dueDate
			End If

			Dim CurrentIndexValue As Double = MakeDouble(oData("indexCurrValue"))
			Dim CurrentIndexDate As Date = If(oData("indexCurrDate") IsNot DBNull.Value, Convert.ToDateTime(oData("indexCurrDate")), Nothing)
			Dim oldIndexValue As Double = MakeDouble(oData("indexOldValue"))
			Dim OldIndexDate As Date = If(oData("indexOldDate") IsNot DBNull.Value, Convert.ToDateTime(oData("indexOldDate")), Nothing)

			' A missing current or old index value gives an info result rather than a division by
			' zero.
			If Math.Abs((CurrentIndexValue - 0)) < EpsilonForFloatCheck OrElse Math.Abs((oldIndexValue - 0)) < EpsilonForFloatCheck Then

				' only informational
				' check for the rate end

				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= Environment.NewLine & "Kein Indexwert gefunden."

				Return oResult
			End If

			Dim currentRentCold As Double = oCalcItem.Lease.LeaseRateValue
			Dim currentRentSQM As Double = oCalcItem.Lease.LeaseRateValueSqm
			Dim rateCalcIndexChange As Double = RoundKfm(CurrentIndexValue / oldIndexValue * 100 - 100)

			If Math.Abs((rateCalcIndexChange - 0)) < EpsilonForFloatCheck Then

				' only informational
				' index has no change, no rate adjustemnt

				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= Environment.NewLine & "Keine Änderung an den Index-Werten, daher keine Berechnung."

				Return oResult
			End If

			' Example: with a threshold of 5 and an index change of 4, no adjustment is made. The
			' threshold applies only when it is above 0.01.
			If oCalcItem.Lease.LeaseRateIndexAdjustment > 0.01 And rateCalcIndexChange - oCalcItem.Lease.LeaseRateIndexAdjustment < EpsilonForFloatCheck Then

				' only informational
				' The index adjustment is small, than the threshold for a new rate adjamentb

				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= Environment.NewLine & "Die Indexerhöhung ist kleiner als die festgelegte Anpassungsgrenze."

				Return oResult

			End If

			' The applied increase is the index change times the forwarding percentage; for
			' example, 10 % at 80 % gives 8.
			Dim rateAdjustment As Double = RoundKfm(rateCalcIndexChange / 100 * oCalcItem.Lease.LeaseRateIndexForwadingPercent)
			Dim newRentCold As Double = RoundKfm(currentRentCold / 100 * rateAdjustment + currentRentCold)
			Dim newRentNKM As Double = newRentCold

			' The per-square-metre value is derived only when the area is positive; otherwise the
			' total stays in that field.
			If oCalcItem.Asset.Area > 0 Then
				' don't forward any adjustment to max decimal places, so less is better
				newRentNKM = RoundKfm(newRentCold / oCalcItem.Asset.Area)
			End If

			oResult.InitialValue = currentRentCold
			oResult.InitialValueSqm = currentRentSQM
			oResult.ValueCalculated = newRentCold
			oResult.ValueCalculatedSqm = newRentNKM
			oResult.CalcValue = rateAdjustment
			oResult.CalcUnit = "%"
			oResult.Currency = DefaultCurrencyEUR
			' For results built with the asset constructor VAT is 0, so the multiplicator is 1 and
			' the VAT-adjusted value equals the calculated one.
			CalcVAT(oResult)
			oResult.ValueApproved = If(oCalcItem.Lease.LeaseRateVAT >= 0.01, oResult.ValueInclVAT, oResult.ValueCalculated)
			' The id of the current index datafeed row is kept on the result and appears in the
			' details.
			oResult.DataFeed = MakeText(oData("indexCurrId"))

			oResult.CalculationDetails &= String.Format("alter Index vom [{0}] {1} " & Environment.NewLine &
																					  "neuer Index vom [{2}]: {3} " & Environment.NewLine &
																					  "neuer Index: {4} " & Environment.NewLine &
																					  "Index - Anpassung: {5} " & Environment.NewLine &
																					  "Index - Anpassung: {6} % " & Environment.NewLine &
																					  "Index Weitergabe: {7} % " & Environment.NewLine &
																					  "Erhöhung aus Index: {8} % " & Environment.NewLine &
																					  "Maximale Erhöhung: {9} " & Environment.NewLine &
																					  "alte Miete: {10} € " & Environment.NewLine &
																					  "alte Miete: {11} €/m² " & Environment.NewLine &
																					  "neue Miete: {12} € " & Environment.NewLine &
																					  "neue Miete: {13} €/m² " & Environment.NewLine &
																					  "bewertete Fläche: {14} m² " & Environment.NewLine &
																					  "Mieter: {15} " & Environment.NewLine &
																					  "Adresse: {16} " & Environment.NewLine &
																					  "{17}" & Environment.NewLine &
																					  "SPV: {18} " & Environment.NewLine &
																					  "Fonds: {19} ",
																					  OldIndexDate.ToShortDateString(),
																					  oldIndexValue.ToString("N1"),
																					  CurrentIndexDate.ToShortDateString(),
																					  CurrentIndexValue.ToString("N1"),
																					  oResult.DataFeed,
																					  (CurrentIndexValue - oldIndexValue).ToString("N1"),
																					  rateCalcIndexChange.ToString("N2"),
																					  oCalcItem.Lease.LeaseRateIndexForwadingPercent.ToString("N2"),
																					  rateAdjustment.ToString("N2"),
																					  oCalcItem.AdjustmentLimit.ToString("N2"),
																					  oCalcItem.Lease.LeaseRateValue.ToString("N2"),
																					  oCalcItem.Lease.LeaseRateValueSqm.ToString("N2"),
																					  newRentCold.ToString("N2"),
																					  newRentNKM.ToString("N2"),
																					  oCalcItem.Asset.Area.ToString("N2"),
																					  oCalcItem.Lease.Tenants,
																					  oCalcItem.Asset.Street,
																					  oCalcItem.Asset.Address,
																					  oCalcItem.Asset.SPV,
																					  oCalcItem.Asset.Fonds
																					 )

			If oCalcItem.Lease.LeaseRateVAT >= 0.01 Then
				oResult.CalculationDetails &= String.Format("MwSt ist inklusive {0} " & Environment.NewLine &
																			 "MwSt: {1} " & Environment.NewLine &
																			 "Wert final: {2} € ",
																			 If(oResult.VATincl = True, "Ja", "nein"),
																			 oResult.VAT.ToString("N2"),
																			 oResult.ValueApproved.ToString("N2"))
			End If

			oResult.Success = oResult.ValueCalculated >= 0.01

			Return oResult

		End Function

		''' <summary>
		''' Handles rent-index and comparative-rent increases. Before the next allowed increase date
		''' the result is informational. After it, the target rent sets the upper limit; without one
		''' the result is an error. Otherwise the increase is the free rent cap, or the smaller
		''' adjustment limit, applied to the capping base and clipped at the target rent plus the
		''' allowed excess.
		''' </summary>
		Public Function CalcRentIndex(oCalcItem As clCalcItem, oResult As clCalcResult) As clCalcResult


			' The date is based on today and on the last adjustment, not on the month being
			' calculated, so months before it always stop here.
			Dim nextRentIncreaseDate As Date? = GetNextRentIncreaseDate(oCalcItem)

			' Mietspiegel/Vergleichsmiete

			If nextRentIncreaseDate IsNot Nothing AndAlso nextRentIncreaseDate > oCalcItem.CalcDate Then

				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= Environment.NewLine &
														"Keine Mietberechnung in diesem Monat " &
														String.Concat(Environment.NewLine, Environment.NewLine, "nächstes MH-Datum: {0} ", Environment.NewLine) &
														Environment.NewLine &
														"Ist-Miete {1} € " & Environment.NewLine &
														"Mieter: {2} " & Environment.NewLine &
														"Adresse: {3} " & Environment.NewLine &
														"{4}" & Environment.NewLine &
														"SPV: {5} " & Environment.NewLine &
														"Fonds: {6} "
				' The text is appended first and formatted afterwards, so any earlier details that
				' contain braces would also go through String.Format.
				oResult.CalculationDetails = String.Format(oResult.CalculationDetails,
																			nextRentIncreaseDate.Value.ToString("dd.MM.yyyy"),
																			oCalcItem.Lease.LeaseRateValueSqm.ToString("N2"),
																			oCalcItem.Lease.Tenants,
																			oCalcItem.Asset.Street,
																			oCalcItem.Asset.Address,
																			oCalcItem.Asset.SPV,
																			oCalcItem.Asset.Fonds
					)
				oResult.Success = True
				Return oResult

			End If

			' GetNextRentIncreaseDate always returns a value, and past the check above it is not
			' later than CalcDate. So the forecast date is CalcDate when the increase date is
			' earlier, and otherwise equals the increase date.
			Dim forecastDate As Date? = If(nextRentIncreaseDate IsNot Nothing And nextRentIncreaseDate < oCalcItem.CalcDate, oCalcItem.CalcDate, nextRentIncreaseDate)
			oResult.CalcDate = forecastDate

			Dim dueDate As Date? = Me.GetDueDate(forecastDate)

			If dueDate IsNot Nothing Then
				oResult.DueDate = dueDate
			End If

			' Needs a due date, because GetTargetRent reads .Value on it.
			Dim targetRent As Double = GetTargetRent(oCalcItem.Asset, dueDate)

			If targetRent < EpsilonForFloatCheck Then

				' With no target rent the result is an error, and no new rate is calculated;
				' Success then comes out False because ValueCalculated stays 0.
				oResult.DataKey = DataKeyError
				oResult.CalculationDetails &= Environment.NewLine &
														"Keine Zielmiete definiert. " &
														String.Concat(Environment.NewLine, Environment.NewLine & "Ist-Miete {0} € " & Environment.NewLine) &
														"Ziel-Miete: {1} € " & Environment.NewLine &
														"Mieter: {2} " & Environment.NewLine &
														"Adresse: {3} " & Environment.NewLine &
														"{4}" & Environment.NewLine &
														"SPV: {5} " & Environment.NewLine &
														"Fonds: {6} "
				oResult.CalculationDetails = String.Format(oResult.CalculationDetails,
																			oCalcItem.Lease.LeaseRateValueSqm.ToString("N2"),
																			targetRent.ToString("N2"),
																			oCalcItem.Lease.Tenants,
																			oCalcItem.Asset.Street,
																			oCalcItem.Asset.Address,
																			oCalcItem.Asset.SPV,
																			oCalcItem.Asset.Fonds
															)

			ElseIf oCalcItem.Lease.LeaseRateValueSqm >= targetRent And targetRent > 0.01 Then
				' When the current per-square-metre rent is at or above the target, no increase is
				' made.
				oResult.DataKey = DataKeyInfo
				oResult.CalculationDetails &= Environment.NewLine &
														"Zielmiete bereits erreicht " &
														String.Concat(Environment.NewLine, Environment.NewLine & "Ist-Miete {0} € " & Environment.NewLine) &
														"Ziel-Miete: {1} € " & Environment.NewLine &
														"Mieter: {2} " & Environment.NewLine &
														"Adresse: {3} " & Environment.NewLine &
														"{4}" & Environment.NewLine &
														"SPV: {5} " & Environment.NewLine &
														"Fonds: {6} "
				oResult.CalculationDetails = String.Format(oResult.CalculationDetails,
																			oCalcItem.Lease.LeaseRateValueSqm.ToString("N2"),
																			targetRent.ToString("N2"),
																			oCalcItem.Lease.Tenants,
																			oCalcItem.Asset.Street,
																			oCalcItem.Asset.Address,
																			oCalcItem.Asset.SPV,
																			oCalcItem.Asset.Fonds
					)
				oResult.Success = True
			Else

				' target rent is to scan for comparisons

				If oCalcItem.Lease.LeaseRateAdjustmentType = "comparativeRent_558" Then
					' Vergleichsmiete

					Dim sqlComparisons As String = "
						SELECT * 
						FROM Asset_CO_ComparativeAssets 
						LEFT OUTER JOIN Asset_IA_ImmoAsset ON CO_ReferenceID = IA_ID And CO_ReferenceOwner = IA_Owner And CO_ReferenceTable = 'L0' 
						LEFT OUTER JOIN Agentur_MO_Mandator ON MO_ID = IA_Owner And MO_ID = IA_Owner 
						LEFT OUTER JOIN Agentur_AD_Adressen ON AD_ID = MO_AddressID And AD_Owner = MO_Vertrieb 
						LEFT OUTER JOIN Asset_EA_ExternalAssets ON CO_ReferenceID = EA_ID And CO_ReferenceOwner = EA_Owner And CO_ReferenceTable = 'K2' 
						WHERE CO_ImmoAssetID = @AssetId 
						  AND CO_Owner = @AssetOwner 
						  AND Convert(DATE, @IncreaseDate) BETWEEN IsNull(CO_ValidFrom, Convert(DATE, '1900-01-01')) AND IsNull(CO_ValidUntil, Convert(DATE, '2100-12-31')) "

					Dim comparisonParms As New List(Of DbParameter) From {
						mdGlobals.DBLayer.NewParameter("@AssetId", oCalcItem.Asset.Key),
						mdGlobals.DBLayer.NewParameter("@AssetOwner", oCalcItem.Asset.Owner),
						mdGlobals.DBLayer.NewParameter("@IncreaseDate", nextRentIncreaseDate.Value)}

					Dim comparisons As DataTable = Me.Datablock.GetDataEngine().GetDataTableFromQuery(sqlComparisons, True, comparisonParms.ToArray)

					If comparisons.Rows.Count() > 0 Then
						For Each comparison As DataRow In comparisons.Rows
							Dim compObject As New clComparativeObject(comparison)

							oResult.CalculationDetails &= String.Format("Vergleichsobjekt: {0} " & Environment.NewLine &
																					  "Vergleichsobjekt Ref: {1} " & Environment.NewLine &
																					  "Vergleichsobjekt ID: {2} " & Environment.NewLine,
																					  compObject.TypText,
																					  New clRowIdentifier(compObject.TargetId, compObject.TargetOwner, compObject.TargetTable).ToString(),
																					  New clRowIdentifier(compObject.Id, compObject.Owner, "K1").ToString()
																					 )
						Next
					Else
						oResult.CalculationDetails &= Environment.NewLine & "Vergleichsobjekte: keine gefunden." & Environment.NewLine
					End If

				End If

				' Example: a cap of 20 with 5 used leaves 15 free. WorkItem passes no adjustment
				' limit, so it is 0 and the full 15 is used.
				Dim availibleRentCap As Double = If(oCalcItem.AdjustmentLimit > EpsilonForFloatCheck AndAlso oCalcItem.AdjustmentLimit < oCalcItem.RentCapFree, oCalcItem.AdjustmentLimit, oCalcItem.RentCapFree)
				Dim currentRentCold As Double = oCalcItem.Lease.LeaseRateValue
				' The increase is measured on the capping base, or on the current rent when there
				' is no base; for example, 15 % of 1000 gives 150 on top of the current rent.
				Dim rateAdjustment As Double = RoundKfm(If(oCalcItem.RentCapStartValue >= EpsilonForFloatCheck, oCalcItem.RentCapStartValue, currentRentCold) * (availibleRentCap / 100))
				Dim newRentCold As Double = oCalcItem.Lease.LeaseRateValue + rateAdjustment

				Dim currentRentSQM As Double = oCalcItem.Lease.LeaseRateValueSqm
				' Per-square-metre base from the capping base and the area, falling back to the
				' current per-square-metre rent when that comes out as zero.
				Dim oldPriceSqm As Double = RoundKfm(oCalcItem.RentCapStartValue / oCalcItem.Asset.Area, 2)
				oldPriceSqm = If(oldPriceSqm >= EpsilonForFloatCheck, oldPriceSqm, currentRentSQM)
				Dim rateAdjustmentSqm As Double = RoundKfm(oldPriceSqm * (availibleRentCap / 100))
				Dim newRentNKM As Double = oCalcItem.Lease.LeaseRateValueSqm + rateAdjustmentSqm

				' Upper limit is the target rent plus the allowed excess percentage; for example,
				' 13 plus 10 % gives 14.3 per m². Over 90 m² that is a total of 1287.
				Dim newAmendedRent As Double = RoundKfm(targetRent + (targetRent * (oCalcItem.ExceedTargetRent / 100)))
				Dim newAmendedTotalRent As Double = RoundKfm(newAmendedRent * oCalcItem.Asset.Area)

				' Both the per-square-metre and the total values are clipped at that limit
				' independently.
				newRentNKM = If(newRentNKM > newAmendedRent, newAmendedRent, newRentNKM)
				newRentCold = If(newRentCold > newAmendedTotalRent, newAmendedTotalRent, newRentCold)

				' Change against the current rent, for example 1170 against 1050 gives about
				' 11.43.
				Dim calculatedAdjustment As Double = RoundKfm(newRentCold / currentRentCold * 100 - 100)
				Dim oldPriceTotal As Double = oCalcItem.RentCapStartValue
				' Total cap use against the capping base. The details show the part used now as
				' this value minus what was already used.
				Dim amendedAdjustment As Double = RoundKfm(newRentCold / oCalcItem.RentCapStartValue * 100 - 100)
				oResult.RentCapUsed = amendedAdjustment
				oResult.InitialValue = currentRentCold
				oResult.InitialValueSqm = currentRentSQM
				oResult.ValueCalculated = newRentCold
				oResult.ValueCalculatedSqm = newRentNKM
				oResult.CalcValue = calculatedAdjustment
				oResult.CalcUnit = "%"
				oResult.Currency = DefaultCurrencyEUR
				CalcVAT(oResult)
				oResult.ValueApproved = If(oCalcItem.Lease.LeaseRateVAT >= 0.01, oResult.ValueInclVAT, oResult.ValueCalculated)
				' Rounded to two decimals; it divides by the area without a check.
				oResult.ValueApprovedSqm = RoundKfm(oResult.ValueApproved / oCalcItem.Asset.Area, 2)

				oResult.CalculationDetails &= String.Format("Kappungsgrenze: {0} % " & Environment.NewLine &
																		  "Kapp-G. bereits verwendet: {1} % " & Environment.NewLine &
																		  "Kapp-G. bereits frei: {2} % " & Environment.NewLine &
																		  "Kapp-G. jetzt verwendet: {17} % " & Environment.NewLine &
																		  "Kapp-G. Gesamt verwendet: {18} % " & Environment.NewLine &
																		  "Kapp-G. Ausgangswert: {16} € " & Environment.NewLine &
																		  "Anpassungslimit Berechnung: {3} € " & Environment.NewLine &
																		  "Zielmiete: {4} € " & Environment.NewLine &
																		  "alte Miete: {5} € " & Environment.NewLine &
																		  "alte Miete: {6} €/m² " & Environment.NewLine &
																		  "neue Miete: {7} € " & Environment.NewLine &
																		  "neue Miete: {8} €/m² " & Environment.NewLine &
																		  "Erhöhung: {9} " & Environment.NewLine &
																		  "bewertete Fläche: {10} m² " & Environment.NewLine &
																		  Environment.NewLine &
																		  "Mieter: {11} " & Environment.NewLine &
																		  "Adresse: {12} " & Environment.NewLine &
																		  "{13}" & Environment.NewLine &
																		  "SPV: {14} " & Environment.NewLine &
																		  "Fonds: {15} ",
																		  oCalcItem.RentCap.ToString("N2"),
																		  oCalcItem.RentCapUsed.ToString("N2"),
																		  oCalcItem.RentCapFree.ToString("N2"),
																		  oCalcItem.AdjustmentLimit.ToString("N2"),
																		  targetRent.ToString("N2"),
																		  oCalcItem.Lease.LeaseRateValue.ToString("N2"),
																		  currentRentSQM.ToString("N2"),
																		  newRentCold.ToString("N2"),
																		  newRentNKM.ToString("N2"),
																		  oResult.CalcValue.ToString("N2") & oResult.CalcUnit,
																		  oCalcItem.Asset.Area.ToString("N2"),
																		  oCalcItem.Lease.Tenants,
																		  oCalcItem.Asset.Street,
																		  oCalcItem.Asset.Address,
																		  oCalcItem.Asset.SPV,
																		  oCalcItem.Asset.Fonds,
																		  oldPriceTotal.ToString("N2"),
																		  (amendedAdjustment - oCalcItem.RentCapUsed).ToString("N2"),
																		  amendedAdjustment.ToString("N2")
																		 )
				If oCalcItem.Lease.LeaseRateVAT >= 0.01 Then
					oResult.CalculationDetails &= String.Format("MwSt ist inklusive: {0} " & Environment.NewLine &
																				 "MwSt: {1} " & Environment.NewLine &
																				 "Wert final: {2} € ",
																				 If(oResult.VATincl = True, "Ja", "nein"),
																				 oResult.VAT.ToString("N2"),
																				 oResult.ValueApproved.ToString("N2"))
				End If
			End If

			' Success needs a calculated value above the epsilon, so error and info results are
			' not successful unless a value was set.
			oResult.Success = oResult.ValueCalculated >= EpsilonForFloatCheck

			Return oResult

		End Function

		''' <summary>
		''' The lock ends 15 months after the last adjustment. For example, an adjustment on the 1st
		''' of a month expires on the 1st fifteen months later. Without a last adjustment the lock
		''' never counts as expired.
		''' </summary>
		Private Shared Function CheckLockingPeriodExpired(oCalcItem As clCalcItem) As Boolean

			' Sperrfrist ist noch nicht vorbei - es gibt nichts zu berechnen

			Dim dLastDate As Date? = oCalcItem.Lease.LeaseLastAdjustment
			If dLastDate IsNot Nothing AndAlso dLastDate.Value.AddMonths(15) <= oCalcItem.CalcDate Then

				Return True

			End If

			Return False

		End Function

		''' <summary>
		''' bLayim is fixed True, so the month offset is 0 and the result is the first of the given
		''' month. A Nothing input returns Nothing.
		''' </summary>
		Private Shared Function GetDueDate(dCalcDate As Date?) As Date?

			Dim dRetVal As Date? = Nothing
			Dim bLayim As Boolean = True

			If dCalcDate IsNot Nothing Then

				dRetVal = dCalcDate.Value.AddMonths(If(bLayim, 0, 3))
				dRetVal = New Date(dRetVal.Value.Year, dRetVal.Value.Month, 1)

			End If

			Return dRetVal

		End Function

		''' <summary>
		''' Reads the latest value with data key 600000001 on or before the date from the owner's
		''' time series of type 6; dCalcDate must have a value.
		''' </summary>
		Private Function GetTargetRent(oAsset As clCalcableAsset, dCalcDate As Date?) As Double

			Dim Sql As New clSQLQueryNew(xtbl.TE.Table, enSqlFlags.None)
			Sql.Fields.Add(xtblTD.Value)
			Sql.From.AddTable(xtbl.TU.Table, JOIN_TYPE.INNER_JOIN)
			Sql.From.AddTable(xtbl.TI.Table, JOIN_TYPE.INNER_JOIN)
			Sql.From.AddTable(xtbl.TD.Table, JOIN_TYPE.INNER_JOIN)
			Sql.Where.AddSimplePart(xtblTE.Owner, oAsset.Owner)
			Sql.Where.AddSimplePart(xtblTE.Type, 6)
			Sql.Where.AddSimplePart(xtblTD.DataKey, 600000001)
			Sql.Where.AddSimplePart(xtblTD.Date, dCalcDate.Value, enClause_Operator.Clause_EqualorLess)
			Sql.Sort.Add(xtblTD.Date, False)
			Sql.MaxRecords = 1

			Return Me.Datablock.GetDataEngine().GetDblFromQuery(Sql.GetSQL)

		End Function

		''' <summary>
		''' The current index is the latest datafeed value of the rate's index on or before
		''' CalcDate. The old index is the latest one strictly before the item's LeaseRateStart.
		''' WorkItem builds items without an explicit rate start, so that date equals CalcDate.
		''' </summary>
		Private Function GetIndexValue(oCalcItem As clCalcItem) As DataRow

			Dim sqlBuilder As XElement = <sql>
											<%= "
							SELECT indexNew.*, indexOld.*
							FROM Asset_IE_LeaseRate 
 
							OUTER APPLY ( 
								SELECT TOP 1 
									  indexCurrId		= DF_ID 
									, indexCurrValue	= DF_Value 
									, indexCurrSource	= DF_Source 
									, indexCurrUnit		= DF_Unit 
									, indexCurrDate		= DF_Date 
								FROM Agentur_DF_Datafeed 
								WHERE DF_Source = IE_Index 
								  AND DF_Date <= Convert(DATE, @CalcDate) 
								ORDER BY DF_Date DESC 
								  ) indexNew 
 
							OUTER APPLY(
                                SELECT TOP 1 
									  indexOldId		= DF_ID
									, indexOldValue		= DF_Value 
									, indexOldSource	= DF_Source 
									, indexOldUnit		= DF_Unit 
									, indexOldDate		= DF_Date 
								FROM Agentur_DF_Datafeed
                                WHERE DF_Source = IE_Index
								  AND DF_Date < Convert(DATE, @LeaseRateStart) 
								ORDER BY DF_Date DESC 
								  ) indexOld 
 
							WHERE IE_ID = @LeaseRateId 
                              AND IE_Owner = @LeaseRateOwner
						 " %>
                    	</sql>

			Dim parms As New List(Of DbParameter) From {
				mdGlobals.DBLayer.NewParameter("@CalcDate", oCalcItem.CalcDate),
				mdGlobals.DBLayer.NewParameter("@LeaseRateId", oCalcItem.Lease.LeaseRateId),
				mdGlobals.DBLayer.NewParameter("@LeaseRateOwner", oCalcItem.Lease.LeaseRateOwner),
				mdGlobals.DBLayer.NewParameter("@LeaseRateStart", oCalcItem.LeaseRateStart)}

			' Indexes Rows(0) directly, so the rate must be found by id and owner.
			Return Me.Datablock.GetDataEngine.GetDataTableFromQuery(sqlBuilder.Value, True, parms.ToArray).Rows(0)
		End Function

		''' <summary>
		''' The next increase may happen no earlier than three months after the first of the current
		''' month and no earlier than 15 months after the last adjustment. The later of the two is
		''' used, moved to the first of its month.
		''' </summary>
		Private Function GetNextRentIncreaseDate(calc As clCalcItem) As Date?

			Dim dLastDate As Date? = calc.Lease.LeaseLastAdjustment?.AddMonths(15)
			Dim dToday As Date = Date.Today
			Dim dNextDate As Date = New Date(dToday.Year, dToday.Month, 1).AddMonths(ConsiderationPeriod)
			If dLastDate IsNot Nothing Then
				Dim dCandidate As Date = If(dLastDate.Value < dNextDate, dNextDate, dLastDate.Value)
				dNextDate = New Date(dCandidate.Year, dCandidate.Month, 1)
			End If

			Return dNextDate
		End Function

		''' <summary>
		''' VATincl is set False just before, so the value is always multiplied; for example, VAT 19
		''' turns 1000 into 1190.
		''' </summary>
		Private Shared Sub CalcVAT(oResult As clCalcResult)

			Dim multiplicator As Double = 1 + (oResult.VAT / 100)

			oResult.VATincl = False
			oResult.ValueInclVAT = If(oResult.VATincl, oResult.ValueCalculated / multiplicator, oResult.ValueCalculated * multiplicator)

		End Sub

		''' <summary>
		''' Loads the type-6 time-series headers that target a unit ('L0') and belong to the unit's
		''' owner, passing the units as a table parameter. Units without a header get a new one at
		''' once. Dictionary.Add throws if two headers target the same unit.
		''' </summary>
		Friend Shared Sub GetUnitTimeSeries(oDataBlock As clDataBlock, oDetails As clRentForecastItem, arrID As IEnumerable(Of clRowIdentifier))
			Dim parms As New List(Of DbParameter) From {mdGlobals.DBLayer.CreateIdOwnerListSqlDataRecord("@Units", arrID)}

			Dim sql As New clSQLQueryNew(xtbl.TE.Table, enSqlFlags.None)
			sql.Fields.AddRange({xtblTE.ID, xtblTE.Owner, xtblTE.TargetID, xtblTE.TargetOwner})
			sql.Where.AddSimplePart(xtblTE.Type, 6)
			sql.Where.AddSimplePart(xtblTE.TargetTable, "L0")
			sql.From.SpecialJoins = " INNER JOIN (SELECT Id, Owner FROm @Units) units ON TE_TargetID = units.Id AND TE_TargetOwner = units.Owner AND TE_Owner = units.owner "

			For Each oRowTE As clRowData In clDataEngine.GetRowDataList(oDataBlock, sql.GetSQL(), parms.ToArray)
				oDetails.CacheCalcTimeSeries.Add(New clRowIdentifier(oRowTE.FieldData(xtblTE.TargetID).ValueString, oRowTE.FieldData(xtblTE.TargetOwner).ValueString, xtbl.IA.Table), oRowTE.Identifier)
			Next

			' The new headers are saved immediately, not queued in a bulk, so they already exist
			' before any runner writes values for them.
			For Each riUnit As clRowIdentifier In arrID.Except(oDetails.CacheCalcTimeSeries.Keys)
				oDetails.CacheCalcTimeSeries.Add(riUnit, CreateNewTimeseries(oDataBlock, riUnit))
			Next
		End Sub

		''' <summary>
		''' Turns the latest adopted rent calculation into a result. The sums become the initial,
		''' calculated and approved values, and the cap used becomes both CalcValue and RentCapUsed.
		''' The SUM columns use ELSE 0, so each field has a value for every grouped row.
		''' </summary>
		Private Shared Function GetResultFromAdoptedValues(oCalcItem As clCalcItem, oLastRentFromCalculation As clRentFromCalc) As clCalcResult
			Dim oCalculationResult As New clCalcResult(oCalcItem)
			oCalculationResult.CalculationDetails &= "Übernahme aus Mietberechnung"
			oCalculationResult.InitialValue = oLastRentFromCalculation.SumOld
			oCalculationResult.InitialValueSqm = oLastRentFromCalculation.SumOldSqm
			oCalculationResult.ValueCalculated = oLastRentFromCalculation.SumNew
			oCalculationResult.ValueCalculatedSqm = oLastRentFromCalculation.SumNewSqm
			oCalculationResult.ValueApproved = oLastRentFromCalculation.SumNew
			oCalculationResult.ValueApprovedSqm = oLastRentFromCalculation.SumNewSqm
			oCalculationResult.CalcValue = oLastRentFromCalculation.KappungUsed
			oCalculationResult.CalcUnit = "%"
			oCalculationResult.Currency = DefaultCurrencyEUR
			oCalculationResult.RentCapUsed = oLastRentFromCalculation.KappungUsed
			oCalculationResult.AdditionalParkingSpaceCost = oCalcItem.AdditionalParkingSpaceCost
			' The keys match GetDataKeyByMethod for the four known methods. Any other type,
			' including modernization, is treated as a rent index and written back to the lease.
			Select Case oCalcItem.Lease.LeaseRateAdjustmentType
				Case "comparativeRent_558"
					oCalculationResult.DataKey = 600002300
					oCalculationResult.CalculationDetails &= "Info: Berechnung nach Vergleichsmiete."
				Case "graduatedRent_557b"
					oCalculationResult.DataKey = 600002100
					oCalculationResult.CalculationDetails &= "Info: Berechnung nach Staffelmiete."
				Case "indexedRent_557a"
					oCalculationResult.DataKey = 600002000
					oCalculationResult.CalculationDetails &= "Info: Berechnung nach Indexmiete."
				Case "rentalIndex_558c"
					oCalculationResult.DataKey = 600002200
					oCalculationResult.CalculationDetails &= "Info: Berechnung nach Mietspiegel."
				Case Else
					oCalculationResult.DataKey = 600002200
					oCalcItem.Lease.LeaseRateAdjustmentType = "rentalIndex_558c"
					oCalculationResult.CalculationDetails &= "Info: Erhöhungsart nicht erkannt." & Environment.NewLine &
																					 "Info: Berechnung nach Mietspiegel."
			End Select
			oCalculationResult.Success = True

			Return oCalculationResult
		End Function

		''' <summary>
		''' Creates and saves a type-6 planning time-series header for the unit, named
		''' "Assetmanagement - " followed by the DOM text. The name is cut to 200 characters.
		''' </summary>
		Private Shared Function CreateNewTimeseries(oDataBlock As clDataBlock, riAsset As clRowIdentifier) As clRowIdentifier

			' create timeseries for asset
			Dim oTE As clRowData = clRowData.GetRowForAddNew(oDataBlock, xtbl.TE.Table, riAsset.Owner)

			oTE.SetFieldData(xtblTE.Type, 6)
			oTE.SetFieldData(xtblTE.TargetID, riAsset.Key)
			oTE.SetFieldData(xtblTE.TargetOwner, riAsset.Owner)
			oTE.SetFieldData(xtblTE.TargetTable, riAsset.TableID)
			oTE.SetFieldData(xtblTE.TargetType, 4)
			oTE.SetFieldData(xtblTE.Scenario, 2)
			oTE.SetFieldData(xtblTE.DataSource, "Planung")
			oTE.SetFieldData(xtblTE.Active, 1)

			Dim strText = "Assetmanagement - " & MakeText(oDataBlock.GetDom("L0800", enDOMFunction.DOMFirst, "L0000," & riAsset.Key & "&L0999," & riAsset.Owner)).Trim
			strText = If(strText.Length > 200, strText.Substring(0, 200), strText)
			oTE.SetFieldData(xtblTE.Name, strText)

			oTE.Save(oDataBlock)

			Return oTE.Identifier
		End Function

		''' <summary>
		''' Pivots the TD rows of all unit owners into one row per owner, date and transaction. The
		''' data keys come from the settings, and the range runs from the indexed-rent key to the
		''' new-rent key. Each row goes into the owner's list in the cache.
		''' </summary>
		Friend Shared Sub GetRentCalcData(oDataBlock As clDataBlock, oDetails As clRentForecastItem, arrID As IEnumerable(Of clRowIdentifier))
			Dim parms As New List(Of DbParameter)

			parms.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@Assetowner", arrID.Select(Function(oId) oId.Owner)))

			Dim sqlCalcRentCompare As XElement = <sql><%= $"
							SELECT
								  {xtblTD.Owner.QuotedVariable}				= TD_Owner
								, {xtblTD.Date.QuotedVariable}			= TD_Date
								, {clField.GetAlias(xtblTD.Transaction, "TransactionNumber")}		= TD_Transaction
								, Indexmiete		= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyIndexedRent.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, Staffelmiete		= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyGraduatedRent.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, Mietspiegel		= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyRentalIndex.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, Vergleichsmiete	= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyComparativeRent.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)

								, SumOldSqm			= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeySumOldSqm.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, SumNewSqm			= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeySumNewSqm.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, SumOld			= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeySumOld.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, SumNew			= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeySumNew.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, DiffOldNew		= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyDifferenceSqm.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, NewRent			= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyNewRent.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)
								, KappungUsed		= SUM(CASE WHEN {xtblTD.DataKey.FullName} = {Settings.ForecastAndPlanningDBProps.TSDataKeyRentCap.Value} THEN {xtblTD.Value.FullName} ELSE 0 END)

							FROM {xtbl.TD.Table} 
							INNER JOIN (SELECT Id FROM @Assetowner) assetowner ON TD_Owner = assetowner.Id
							WHERE TD_DataKey BETWEEN {Settings.ForecastAndPlanningDBProps.TSDataKeyIndexedRent.Value} AND {Settings.ForecastAndPlanningDBProps.TSDataKeyNewRent.Value} 

							GROUP BY TD_Owner, TD_Date, TD_Transaction
							ORDER BY TD_Date, TD_Owner DESC
						 " %></sql>

			' Every owner gets an empty list first, so owners without earlier calculations still
			' have an entry when WorkItem reads the cache.
			For Each riMandator In arrID
				oDetails.CacheRentCalcData(riMandator.Owner) = New List(Of clRentFromCalc)
			Next

			' Rows are ordered by date, so each owner's list ends with its latest calculation.
			For Each dtRow As DataRow In oDataBlock.GetDataEngine.GetDataTableFromQuery(sqlCalcRentCompare.Value, True, parms.ToArray).Rows
				Dim oCalculation As New clRentFromCalc(dtRow)
				oDetails.CacheRentCalcData(oCalculation.Owner).Add(oCalculation)
			Next
		End Sub

		''' <summary>
		''' Loads the lease rates of all rented-item agreement parties whose mandator is a unit
		''' owner, limited to agreements that overlap the forecast range. Only default base-rent
		''' rates and parking-space rates are kept, and only those whose start lies before their
		''' end. Results are stored per mandator.
		''' </summary>
		Friend Shared Sub GetLeaseData(oDataBlock As clDataBlock, oDetails As clRentForecastItem, arrID As IEnumerable(Of clRowIdentifier))
			Dim parms As New List(Of DbParameter) From {mdGlobals.DBLayer.CreateIdListSqlDataRecord("@Assetowner", arrID.Select(Function(oId) oId.Owner)), mdGlobals.DBLayer.NewParameter("@StartDate", oDetails.StartDate), mdGlobals.DBLayer.NewParameter("@EndDate", oDetails.EndDate)}

			' Abfrage der Mieten orientiert an clImmoAsset.LoadLeases
			Dim sql As XElement = <sql><%= $"
					SELECT 
						  Sort = Row_Number() Over (PARTITION BY {xtblAG.ID.FullName} ORDER BY (CASE WHEN {xtblIY.Category.FullName} = 'parkingSpace' THEN 1 ELSE 2 END), {xtblAG.DurationStart.FullName}, {xtblIE.DurationStart.FullName})
						, {xtblAG.ID.FullName}, {xtblAG.Owner.FullName}, {xtblAG.DurationStart.FullName}, {xtblAG.DurationEnd.FullName}, {xtblAG.Status.FullName}  
						, {xtblAI.ID.FullName}, {xtblAI.Owner.FullName}, {xtblAI.PartyType.FullName}, {xtblAI.MandatorID.FullName}  

						, leaseData.*

						, tenants	= (SELECT STRING_AGG({xtblAD.Suchname.FullName}, '; ')  
										FROM {xtbl.AD.Table}  
										INNER JOIN {xtbl.MO.Table} ON {xtblMO.AddressID.FullName} = {xtblAD.ID.FullName} AND {xtblMO.Vertrieb.FullName} = {xtblAD.Owner.FullName}  
										INNER JOIN {xtbl.AI.Table} aiTenant ON aiTenant.{xtblAI.MandatorID.Value} = {xtblMO.ID.Value} AND aiTenant.{xtblAI.MandatorID.Value} = {xtblMO.ID.Value}  
										WHERE aiTenant.{xtblAI.AgreementID.Value} = {xtblAG.ID.FullName}  
										  AND aiTenant.{xtblAI.Owner.Value} = {xtblAG.Owner.FullName}  
										  AND aiTenant.{xtblAI.PartyType.Value} = 'tenant' )  
		
					FROM {xtbl.AG.Table}  
					INNER JOIN {xtbl.AI.Table} ON {xtblAI.AgreementID.FullName} = {xtblAG.ID.FullName} AND {xtblAI.Owner.FullName} = {xtblAG.Owner.FullName}  
					INNER JOIN {xtbl.IA.Table} ON {xtblIA.ID.FullName} = {xtblAI.MandatorID.FullName} AND {xtblIA.ID.FullName} = {xtblAI.MandatorID.FullName}
					INNER JOIN (SELECT Id FROM @Assetowner) tblAssetOwner ON {xtblAI.MandatorID.FullName} = tblAssetOwner.Id
					OUTER APPLY (
						SELECT 
							  {xtblIV.ID.FullName}, {xtblIV.Owner.FullName}  
							, {xtblIE.ID.FullName}, {xtblIE.Owner.FullName}, {xtblIE.Type.FullName}, {xtblIE.AdjustmentType.FullName}, {xtblIE.Currency.FullName}, {xtblIE.DurationStart.FullName}, {xtblIE.DurationEnd.FullName}, {xtblIE.PreviousAdjustment.FullName}  
							, {xtblIE.Value.FullName}, {xtblIE.ValueSqm.FullName}, {xtblIE.ValueType.FullName}, {xtblIE.VAT.FullName}, {xtblIE.Index.FullName}, {xtblIE.IndexAdjustment.FullName}, {xtblIE.IndexForwardingPercent.FullName}  
							, {xtblIY.Name.FullName}, {xtblIY.Category.FullName}, {xtblIY.IsDefaultLeaseRateType.FullName}
						FROM {xtbl.IV.Table} 
						LEFT OUTER JOIN {xtbl.IE.Table} ON {xtblIE.LeaseID.FullName} = {xtblIV.ID.FullName} AND {xtblIE.Owner.FullName} = {xtblIV.Owner.FullName} 
						LEFT OUTER JOIN {xtbl.IY.Table} ON {xtblIY.ID.FullName} = {xtblIE.Type.FullName} AND {xtblIY.Owner.FullName} = {xtblIE.Owner.FullName} 
						WHERE {xtblIV.AgreementPartyID.FullName} = {xtblAI.ID.FullName} 
						  AND {xtblIV.Owner.FullName} = {xtblAI.Owner.FullName} 
						  AND (		({xtblIY.IsDefaultLeaseRateType.FullName} != 0 AND {xtblIY.Category.FullName} = 'baseRent')
									OR	({xtblIY.Category.FullName} = 'parkingSpace') )

						  -- ungültige Raten haben ein Endedatum einen Tag vor dem Startdatum
						  AND NOT Convert(DATE, IsNull({xtblIE.DurationStart.FullName}, '19000101')) >= Convert(DATE, IsNull({xtblIE.DurationEnd.FullName}, '21001231'))
						) leaseData
    
					WHERE {xtblAI.PartyType.FullName} = 'rentedItem'  
					  AND Convert(DATE, IsNull({xtblAG.DurationEnd.FullName}, '21001231')) > @StartDate
					  AND Convert(DATE, IsNull({xtblAG.DurationStart.FullName}, '19000101')) < @EndDate
					ORDER BY {xtblAI.MandatorID.FullName}, Sort  ASC
						 " %></sql>

			' Every owner gets an empty list first, so units without leases reach the "no valid
			' contracts" branch in WorkItem instead of throwing.
			For Each riMandator In arrID
				oDetails.CacheLeaseData(riMandator.Owner) = New List(Of clLeaseData)
			Next

			For Each dtRow As DataRow In oDataBlock.GetDataEngine.GetDataTableFromQuery(sql.Value, True, parms.ToArray).Rows
				Dim currentLease As New clLeaseData(dtRow)
				' Rows are ordered by mandator, then by the per-agreement sequence (parking first,
				' then agreement start, then rate start). The last current lease in a month is
				' therefore the one WorkItem calculates.
				oDetails.CacheLeaseData(currentLease.AgreementPartyMandatorID).Add(currentLease)
			Next
		End Sub

	End Class

	''' <summary>
	''' Row object for a unit (table 'L0'). The attributed properties are bound to IA fields, and
	''' the read-only address texts are only filled by the DataRow constructor.
	''' </summary>
	Public Class clCalcableAsset
		Inherits clRowObjectsBase

		Public Overrides ReadOnly Property TableID As String
			Get
				Return "L0"
			End Get
		End Property

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(oDataBlock As clDataBlock)
			MyBase.New(oDataBlock)
		End Sub

		Public Sub New(oDataBlock As clDataBlock, oId As clRowIdentifier)
			MyBase.New(oDataBlock, oId)
		End Sub


		Public Sub New(oDataBlock As clDataBlock, rdRow As clRowData)
			MyBase.New(oDataBlock, rdRow)
		End Sub

		''' <summary>
		''' Expects the columns Fonds, SPV, Street and Address, which GetUnits adds to each row.
		''' </summary>
		Public Sub New(oDataBlock As clDataBlock, oRow As DataRow)
			MyBase.New(oDataBlock, New clRowData("L0", oRow))

			mstrFonds = MakeText(oRow("Fonds"))
			mstrSPV = MakeText(oRow("SPV"))
			mstrStreet = MakeText(oRow("Street"))
			mstrAddress = MakeText(oRow("Address"))
		End Sub

		<FieldID(xtblIA.AssetType)>
		Public Property AssetType As String

		<FieldID(xtblIA.AssetSubType)>
		Public Property AssetSubType As String

		<FieldID(xtblIA.Area)>
		Public Property Area As Double

		<FieldID(xtblIA.Projektname)>
		Public Property Projektname As String


		Private mstrFonds As String
		Public ReadOnly Property Fonds As String
			Get
				Return mstrFonds
			End Get
		End Property

		Private mstrSPV As String
		Public ReadOnly Property SPV As String
			Get
				Return mstrSPV
			End Get
		End Property

		Private mstrStreet As String
		Public ReadOnly Property Street As String
			Get
				Return mstrStreet
			End Get
		End Property

		Private mstrAddress As String
		Public ReadOnly Property Address As String
			Get
				Return mstrAddress
			End Get
		End Property
	End Class

	''' <summary>
	''' Reads one comparison row. The address and display text come from the IA/AD join for 'L0'
	''' references and from the external-asset columns for 'K2'. Any other table leaves the address
	''' fields and TypText unset and marks the type as unknown.
	''' </summary>
	Public Class clComparativeObject

		Public Sub New(oRow As DataRow)
			Id = MakeText(oRow("CO_ID"))
			Owner = MakeText(oRow("CO_Owner"))
			TargetId = MakeText(oRow("CO_ReferenceID"))
			TargetOwner = MakeText(oRow("CO_ReferenceOwner"))
			TargetTable = MakeText(oRow("CO_ReferenceTable"))

			If TargetTable = "L0" Then
				' immo unit
				Street = MakeText(oRow("AD_Strasse"))
				ZIP = MakeText(oRow("AD_PLZ"))
				City = MakeText(oRow("AD_Wohnort"))
				Country = MakeText(oRow("AD_Land"))
				Typ = enComparativeObjectType.portfolioObject
				Dim strPName As String = MakeText(oRow("IA_ProjektName"))

				TypText = "Bestandsobjekt " & strPName & " - " & Street & ", " & ZIP & " " & City
			ElseIf TargetTable = "K2" Then
				' external compare
				Street = MakeText(oRow("EA_Street"))
				ZIP = MakeText(oRow("EA_ZIP"))
				City = MakeText(oRow("EA_City"))
				Country = MakeText(oRow("EA_Country"))
				Typ = enComparativeObjectType.externalObject
				TypText = "externes Objekt " & TargetId & " - " & Street & ", " & ZIP & " " & City
			Else
				Typ = enComparativeObjectType.unknown
			End If

			Description = MakeText(oRow("CO_Description"))
			ValueType = MakeText(oRow("CO_ValueType"))
			ValueSqm = MakeDouble(oRow("CO_ValueSqm"))
			Area = MakeDouble(oRow("CO_Area"))

			ValidFrom = If(oRow("CO_ValidFrom") Is DBNull.Value, CType(Nothing, Date?), Convert.ToDateTime(oRow("CO_ValidFrom")))
			ValidUntil = If(oRow("CO_ValidUntil") Is DBNull.Value, CType(Nothing, Date?), Convert.ToDateTime(oRow("CO_ValidUntil")))
		End Sub

		Public Enum enComparativeObjectType
			portfolioObject = 0
			externalObject = 1
			unknown = 9
		End Enum

		Public Property Id As String
		Public Property Owner As String
		Public Property TargetId As String
		Public Property TargetOwner As String
		Public Property TargetTable As String
		Public Property Typ As enComparativeObjectType
		Public Property TypText As String
		Public Property Street As String
		Public Property ZIP As String
		Public Property City As String
		Public Property Country As String
		Public Property Description As String
		Public Property ValueType As String
		Public Property ValueSqm As Double
		Public Property Area As Double
		Public Property ValidFrom As Date?
		Public Property ValidUntil As Date?

	End Class

	''' <summary>
	''' One adopted rent-calculation row. Its column constants must match the aliases produced by
	''' the GetRentCalcData query.
	''' </summary>
	Public Class clRentFromCalc

		Public Const ColumnOwner As String = "Owner"
		Public Const ColumnDate As String = "Date"
		Public Const ColumnTransaction As String = "TransactionNumber"
		Public Const ColumnIndexmiete As String = "Indexmiete"
		Public Const ColumnStaffelmiete As String = "Staffelmiete"
		Public Const ColumnMietspiegel As String = "Mietspiegel"
		Public Const ColumnVergleichsmiete As String = "Vergleichsmiete"
		Public Const ColumnSumNewSqm As String = "SumNewSqm"
		Public Const ColumnSumNew As String = "SumNew"
		Public Const ColumnSumOldSqm As String = "SumOldSqm"
		Public Const ColumnSumOld As String = "SumOld"
		Public Const ColumnDiffOldNew As String = "DiffOldNew"
		Public Const ColumnNewRent As String = "NewRent"
		Public Const ColumnKappungUsed As String = "KappungUsed"

		Public Sub New()

		End Sub

		''' <summary>
		''' All sums are read as nullable values, so a missing column value stays Nothing instead of
		''' 0.
		''' </summary>
		Public Sub New(oDataRow As DataRow)
			Owner = MakeText(oDataRow(ColumnOwner))
			Me.Date = MakeDate(oDataRow(ColumnDate))
			Transaction = MakeIntNullable(oDataRow(ColumnTransaction))
			IndexMiete = MakeDoubleNullable(oDataRow(ColumnIndexmiete))
			Staffelmiete = MakeDoubleNullable(oDataRow(ColumnStaffelmiete))
			Mietspiegel = MakeDoubleNullable(oDataRow(ColumnMietspiegel))
			Vergleichsmiete = MakeDoubleNullable(oDataRow(ColumnVergleichsmiete))
			SumNewSqm = MakeDoubleNullable(oDataRow(ColumnSumNewSqm))
			SumNew = MakeDoubleNullable(oDataRow(ColumnSumNew))
			SumOldSqm = MakeDoubleNullable(oDataRow(ColumnSumOldSqm))
			SumOld = MakeDoubleNullable(oDataRow(ColumnSumOld))
			DiffOldNew = MakeDoubleNullable(oDataRow(ColumnDiffOldNew))
			NewRent = MakeDoubleNullable(oDataRow(ColumnNewRent))
			KappungUsed = MakeDoubleNullable(oDataRow(ColumnKappungUsed))
		End Sub

		Public Owner As String
		Public [Date] As Date
		Public Property Transaction As Integer?

		Public Property IndexMiete As Double?
		Public Property Staffelmiete As Double?
		Public Property Mietspiegel As Double?
		Public Property Vergleichsmiete As Double?

		Public Property SumNewSqm As Double?
		Public Property SumNew As Double?

		Public Property SumOldSqm As Double?
		Public Property SumOld As Double?

		Public Property DiffOldNew As Double?
		Public Property NewRent As Double?

		Public Property KappungUsed As Double?
	End Class

	''' <summary>
	''' One lease rate together with its agreement and agreement party. It is built either from a
	''' GetLeaseData row or as a forecast copy of an existing rate.
	''' </summary>
	Public Class clLeaseData

		Public Sub New(oDataRow As DataRow)

			AgreementId = MakeText(oDataRow("AG_ID"))
			AgreementOwner = MakeText(oDataRow("AG_Owner"))
			AgreementStart = MakedateNullable(oDataRow("AG_DurationStart"))
			AgreementEnd = MakedateNullable(oDataRow("AG_DurationEnd"))
			AgreementStatus = MakeText(oDataRow("AG_Status"))
			' The agreement identifier is formed with table "J1" and is passed as the agreement
			' reference on every time-series value.
			AgreementIdentifier = New clRowIdentifier(AgreementId, AgreementOwner, "J1")
			AgreementPartyId = MakeText(oDataRow("AI_ID"))
			AgreementPartyOwner = MakeText(oDataRow("AI_Owner"))
			AgreementPartyMandatorID = MakeText(oDataRow("AI_MandatorID"))
			AgreementPartyType = MakeText(oDataRow("AI_PartyType"))

			LeaseId = MakeText(oDataRow("IV_ID"))
			LeaseOwner = MakeText(oDataRow("IV_Owner"))

			LeaseRateId = MakeText(oDataRow("IE_ID"))
			LeaseRateOwner = MakeText(oDataRow("IE_Owner"))
			LeaseRateType = MakeInt(oDataRow("IE_Type"))
			LeaseRateTypeCategory = MakeText(oDataRow("IY_Category"))
			LeaseRateTypeName = MakeText(oDataRow("IY_Name"))
			LeaseRateAdjustmentType = MakeText(oDataRow("IE_AdjustmentType"))
			LeaseRateCurrency = MakeText(oDataRow("IE_Currency"))
			LeaseRateValue = MakeDouble(oDataRow("IE_Value"))
			LeaseRateValueSqm = MakeDouble(oDataRow("IE_ValueSqm"))
			LeaseRateValueType = MakeText(oDataRow("IE_ValueType"))
			LeaseRateVAT = MakeInt(oDataRow("IE_VAT"))
			LeaseRateIndex = MakeText(oDataRow("IE_Index"))
			LeaseRateIndexAdjustment = MakeDouble(oDataRow("IE_IndexAdjustment"))
			LeaseRateIndexForwadingPercent = MakeDouble(oDataRow("IE_IndexForwardingPercent"))

			LeaseRateStart = MakeDate(oDataRow("IE_DurationStart"))
			LeaseRateEnd = MakeDate(oDataRow("IE_DurationEnd"))

			LeaseRateAdjustmentAllowed = MakeBool(oDataRow("IY_AdjustmentDefault"))
			Tenants = MakeText(oDataRow("tenants"))

		End Sub

		''' <summary>
		''' Creates the forecast successor of a rate. It takes the approved value, VAT and calc date
		''' from the result, has no rate id, end date or last adjustment, and copies the remaining
		''' fields from the current lease. LeaseRateTypeCategory is not copied.
		''' </summary>
		Public Sub New(oCurrentLease As clLeaseData, oCalcResult As clCalcResult)
			' build rate object for timeseries keys (new imaginary calc)
			IsForecastItem = True
			AgreementId = oCurrentLease.AgreementId
			AgreementOwner = oCurrentLease.AgreementOwner
			AgreementStart = oCurrentLease.AgreementStart
			AgreementEnd = oCurrentLease.AgreementEnd
			AgreementStatus = oCurrentLease.AgreementStatus
			AgreementIdentifier = oCurrentLease.AgreementIdentifier
			AgreementPartyId = oCurrentLease.AgreementPartyId
			AgreementPartyOwner = oCurrentLease.AgreementPartyOwner
			AgreementPartyMandatorID = oCurrentLease.AgreementPartyMandatorID
			AgreementPartyType = oCurrentLease.AgreementPartyType

			LeaseId = oCurrentLease.LeaseId
			LeaseOwner = oCurrentLease.LeaseOwner

			LeaseRateId = Nothing
			LeaseRateOwner = Nothing
			LeaseRateType = oCurrentLease.LeaseRateType
			LeaseRateTypeName = oCurrentLease.LeaseRateTypeName
			LeaseRateAdjustmentType = oCurrentLease.LeaseRateAdjustmentType
			LeaseRateCurrency = oCurrentLease.LeaseRateCurrency
			' The approved value, not the calculated one, becomes the rate that later months build
			' on.
			LeaseRateValue = oCalcResult.ValueApproved
			LeaseRateValueSqm = oCalcResult.ValueApprovedSqm
			LeaseRateValueType = oCurrentLease.LeaseRateValueType
			LeaseRateVAT = oCalcResult.VAT
			LeaseRateIndex = oCurrentLease.LeaseRateIndex
			LeaseRateIndexAdjustment = oCurrentLease.LeaseRateIndexAdjustment
			LeaseRateIndexForwadingPercent = oCurrentLease.LeaseRateIndexForwadingPercent

			LeaseRateStart = oCalcResult.CalcDate
			LeaseRateEnd = Nothing

			LeaseRateAdjustmentAllowed = oCurrentLease.LeaseRateAdjustmentAllowed
			Tenants = oCurrentLease.Tenants
		End Sub

		Public Property AgreementId As String
		Public Property AgreementOwner As String
		Public Property AgreementStart As Date?
		Public Property AgreementEnd As Date?
		Public Property AgreementStatus As String
		Public Property AgreementIdentifier As clRowIdentifier
		Public Property AgreementPartyId As String
		Public Property AgreementPartyOwner As String
		Public Property AgreementPartyMandatorID As String
		Public Property AgreementPartyType As String
		Public Property LeaseId As String
		Public Property LeaseOwner As String
		Public Property LeaseRateId As String
		Public Property LeaseRateOwner As String
		Public Property LeaseRateType As Integer
		Public Property LeaseRateTypeCategory As String
		Public Property LeaseRateTypeName As String
		Public Property LeaseRateAdjustmentType As String
		Public Property LeaseRateCurrency As String
		Public Property LeaseRateStart As Date?
		Public Property LeaseRateEnd As Date?
		Public Property LeaseLastAdjustment As Date?
		Public Property LeaseRateValue As Double
		Public Property LeaseRateValueSqm As Double
		Public Property LeaseRateValueType As String
		Public Property LeaseRateVAT As Integer
		Public Property LeaseRateIndex As String
		Public Property LeaseRateIndexAdjustment As Double
		Public Property LeaseRateIndexForwadingPercent As Double
		Public Property LeaseRateAdjustmentAllowed As Boolean = False
		Public Property Tenants As String
		Public Property IsForecastItem As Boolean = False
	End Class

	Public Class clCalcResult

		Public Sub New()
		End Sub

		''' <summary>
		''' Starts an empty result for the unit and the month. VAT stays 0 and DataKey stays 0 until
		''' a calculation sets them.
		''' </summary>
		Public Sub New(oCalcableAsset As clCalcableAsset, dCalcDate As Date)
			Type = "rentIncrease"
			TargetId = oCalcableAsset.Key
			TargetOwner = oCalcableAsset.Owner
			TargetTable = oCalcableAsset.TableID
			CalcDate = dCalcDate
		End Sub

		''' <summary>
		''' Takes method, VAT and data key from the calc item's lease; the target table is always
		''' 'L0'.
		''' </summary>
		Public Sub New(oCalcItem As clCalcItem)
			Type = "rentIncrease"
			TargetId = oCalcItem.Asset.Key
			TargetOwner = oCalcItem.Asset.Owner
			TargetTable = "L0"
			AgreementId = oCalcItem.Lease.AgreementId
			AgreementPartyId = oCalcItem.Lease.AgreementPartyId
			Method = oCalcItem.Lease.LeaseRateAdjustmentType
			VAT = oCalcItem.Lease.LeaseRateVAT
			CalcDate = oCalcItem.CalcDate

			DataKey = GetDataKeyByMethod(oCalcItem.Lease.LeaseRateAdjustmentType)

		End Sub

		Public Property Success As Boolean = False
		Public Property Transaction As Integer
		Public Property AgreementPartyId As String
		Public Property AgreementId As String
		Public Property DataFeed As String
		Public Property TargetId As String
		Public Property TargetOwner As String
		Public Property TargetTable As String
		Public Property Type As String
		Public Property CalcDate As Date?
		Public Property DueDate As Date?
		Public Property Method As String

		Public Property DataKey As Integer
		Public Property Currency As String
		Public Property ValueCalculated As Double
		Public Property ValueCalculatedSqm As Double
		Public Property ValueApproved As Double
		Public Property ValueApprovedSqm As Double
		Public Property ValueInclVAT As Double
		Public Property InitialValue As Double
		Public Property InitialValueSqm As Double
		Public Property VAT As Integer
		''' <summary>
		''' VAT included
		''' </summary>
		Public Property VATincl As Boolean
		Public Property CalcValue As Double
		Public Property CalcUnit As String
		Public Property CalculationDetails As String

		Public Property RentCapUsed As Double
		Public Property CalcItem As clCalcItem

		Public Property AdditionalParkingSpaceCost As Double

		''' <summary>
		''' Maps an adjustment type to its forecast key. Unknown types get the rent-index key, and
		''' the two no-increase types get 0.
		''' </summary>
		Public Shared Function GetDataKeyByMethod(strMethod As String) As Integer
			Select Case strMethod
				Case "indexedRent_557a"
					Return 600002000
				Case "graduatedRent_557b"
					Return 600002100
				Case "rentalIndex_558c"
					Return 600002200
				Case "comparativeRent_558"
					Return 600002300
				Case "modernization"
					Return DataKeyModernization
				Case "mutualAgreementRequired"
					Return 0
				Case "noRentIncreaseAllowed"
					Return 0
				Case Else
					Return 600002200
			End Select
		End Function
	End Class

	''' <summary>
	''' Bundles asset, lease and month for one calculation, together with the rent-cap figures that
	''' SetKappungsgrenze derives when the item is constructed.
	''' </summary>
	Public Class clCalcItem

		''' <summary>
		''' Every construction runs a database query, so WorkItem costs one query per unit and month
		''' that reaches the calculation block.
		''' </summary>
		Public Sub New(oDataBlock As clDataBlock, oAsset As clCalcableAsset, oLease As clLeaseData, dCalcDate As Date, strAdjustmentType As String, dAdjustmentLimit As Double?, dExceedTargetRent As Double?, dLeaseRateStart As Date?, bUsedRentCapLimit As Boolean, bAddRentCapMonths As Boolean, nRentCap As Double)
			Me.Asset = oAsset
			Me.Lease = oLease
			Me.CalcDate = dCalcDate
			Me.AdjustmentType = strAdjustmentType
			Me.AdjustmentLimit = dAdjustmentLimit.GetValueOrDefault()
			Me.ExceedTargetRent = dExceedTargetRent.GetValueOrDefault()
			Me.LeaseRateStart = If(dLeaseRateStart, Me.CalcDate)
			Me.UsedRentCapLimit = bUsedRentCapLimit
			Me.RentCap = nRentCap
			SetKappungsgrenze(oDataBlock, bAddRentCapMonths)
		End Sub

		''' <summary>
		''' Looks up the capping base. The window starts CappingLimit months before the calc date,
		''' or before calc date plus three months when addRentCapMonths is set. The earliest
		''' adjustable, non-modernization rate of this agreement and lease that overlaps the window
		''' gives KapStartValue. The share of the cap used follows from it; for example, 1080
		''' against 1000 gives 8.
		''' </summary>
		Private Sub SetKappungsgrenze(oDataBlock As clDataBlock, addRentCapMonths As Boolean)

			Dim sqlBuilder As XElement = <sql>
				DECLARE @STICHTAG DATE = Convert(DATE, @CalcDate) 
				DECLARE @KAPPUNG_START DATE = DateAdd(Month, -{0}, (<%= If(addRentCapMonths, " DateAdd(Month, 3, @STICHTAG) ", " @STICHTAG ") %>));

				WITH kapData AS ( 
				SELECT * 
					, Steigerung	= Round((IE_Value / PrevValue * 100) - 100, 2) 
				FROM ( 
					SELECT TOP 1000 
						  Sort			= Row_Number() Over (ORDER BY IE_DurationStart ASC, IE_DurationEnd ASC) 
						, Stichtag		= @STICHTAG 
						, KappungStart	= @KAPPUNG_START 
						, PrevValue	= IsNull(Lag(IE_Value) Over (ORDER BY IE_DurationStart ASC, IE_DurationEnd ASC), IE_Value) 
 
						, AG_ID, AG_Owner, AG_Name, AG_DurationStart, AG_DurationEnd, AG_Status 
						, IV_ID, IV_Owner, IV_DurationStart, IV_DurationEnd 
						, IY_Name, IY_AdjustmentDefault 
						, IE_ID, IE_Owner, IE_Type, IE_Value, IE_Currency, IE_DurationStart, IE_DurationEnd, IE_AdjustmentType 
 
					FROM AIFM_AG_Agreements 
					INNER JOIN Asset_IV_Lease ON IV_AgreementID = AG_ID AND IV_Owner = AG_Owner 
					INNER JOIN Asset_IE_LeaseRate ON IE_LeaseID = IV_ID AND IE_Owner = IV_Owner 
					INNER JOIN Asset_IY_LeaseRateType ON IY_ID = IE_Type AND IY_Owner = IE_Owner 
					WHERE AG_ID = @AgreementId 
					  AND IV_ID = @LeaseId 
					  AND IY_AdjustmentDefault != 0 
					  AND IE_DurationStart &lt;= Convert(DATE, @LeaseRateStart) 
					  AND IsNull(IE_DurationEnd, Convert(DATE, '2100-12-31')) >= @KAPPUNG_START 
					  AND IsNull(IE_DurationEnd, Convert(DATE, '2100-12-31')) > IsNull(IE_DurationStart, Convert(DATE, '1900-01-01'))

					-- Mod-Mieten dürfen nicht zur regulären Kappungsgrenze dazugezählt werden
					  AND IsNull(IE_AdjustmentType, '') != 'modernization'

					ORDER BY IE_DurationStart ASC, IE_DurationEnd ASC 
					) tmp 
				) 
 
			SELECT TOP 1 KapStartValue = IE_Value 
			FROM kapData Where Sort = 1
						 </sql>

			Dim parms As New List(Of DbParameter) From {
				mdGlobals.DBLayer.NewParameter("@CalcDate", Me.CalcDate),
				mdGlobals.DBLayer.NewParameter("@AgreementId", Me.Lease.AgreementId),
				mdGlobals.DBLayer.NewParameter("@LeaseId", Me.Lease.LeaseId),
				mdGlobals.DBLayer.NewParameter("@LeaseRateStart", Me.LeaseRateStart)}

			' String.Format inserts CappingLimit for {0}, so any other brace in this SQL would
			' need doubling. The Value of the XML literal turns &lt; back into <.
			Dim dtTemp As DataTable = oDataBlock.GetDataEngine.GetDataTableFromQuery(String.Format(sqlBuilder.Value, CappingLimit), True, parms.ToArray)

			' Only a single result row sets the base; with no row, both the base value and the cap
			' used are 0.
			If dtTemp.Rows.Count = 1 Then
				Dim datRow As DataRow = dtTemp.Rows(0)

				RentCapStartValue = MakeDouble(datRow("KapStartValue"))
				RentCapUsed = RoundKfm(Me.Lease.LeaseRateValue / RentCapStartValue * 100 - 100)
			Else
				RentCapUsed = 0
				RentCapStartValue = 0
			End If

		End Sub

		Public Property Asset As clCalcableAsset
		Public Property Lease As clLeaseData
		Public Property CalcDate As Date
		Public Property AdjustmentType As String
		Public Property AdjustmentLimit As Double
		Public Property ExceedTargetRent As Double
		Public Property RentCap As Double
		Public Property RentCapUsed As Double
		Public Property RentCapStartValue As Double
		Public Property RentCapStartDate As Date
		Public Property LeaseRateStart As Date
		Public Property UsedRentCapLimit As Boolean

		Public Property AdditionalParkingSpaceCost As Double

		''' <summary>
		''' Never negative; for example, a cap of 15 with 20 already used leaves 0.
		''' </summary>
		Public ReadOnly Property RentCapFree As Double
			Get
				Return Math.Max(0R, RentCap - RentCapUsed)
			End Get
		End Property
	End Class

	''' <summary>
	''' One forecast value waiting to become a TD row in FinalStep. Owner comes from the time-series
	''' header, and the reason is always "Forecast".
	''' </summary>
	Public Class clTempTimeseriesValue

		Public Sub New(nDataKey As Integer, nTimeseriesType As Integer, riTE As clRowIdentifier, nValue As Double, strUnit As String, dValidFrom As Date, riAgreement As clRowIdentifier, strComment As String)
			Me.Owner = riTE.Owner
			Me.ExtId = riTE.Key

			Me.Reason = "Forecast"

			Me.DataKey = nDataKey
			Me.Text = GetTimeseriesDataText(Me.DataKey)
			Me.Type = nTimeseriesType
			' This overwrites the header key assigned above, so ExtId holds the agreement
			' identifier's string and the header is reflected only through Owner.
			Me.ExtId = riAgreement.ToString

			Me.Comment = strComment
			Me.Value = nValue
			Me.Date = dValidFrom
			Me.Unit = strUnit
		End Sub

		Public Property Owner As String
		Public Property DataKey As Integer
		Public Property Text As String
		Public Property Reason As String
		Public Property Type As Integer
		Public Property ExtId As String
		Public Property Comment As String
		Public Property Value As Double
		Public Property [Date] As Date
		Public Property Unit As String

		''' <summary>
		''' Display text for each forecast key. Unknown keys, including 0, get an empty text.
		''' </summary>
		Private Shared Function GetTimeseriesDataText(dataKey As Integer) As String
			Select Case dataKey
				Case 600002000 : Return "Forecast - Mietanpassung - Indexmiete"
				Case 600002100 : Return "Forecast - Mietanpassung - Staffelmiete"
				Case 600002200 : Return "Forecast - Mietanpassung - Mietspiegel"
				Case 600002300 : Return "Forecast - Mietanpassung - Vergleichsmiete"
				Case 600002400 : Return "Forecast - Mietanpassung - Modernisierung"

				Case 600002700 : Return "Forecast - alter Wert in €/m²"
				Case 600002701 : Return "Forecast - neuer Wert in €/m²"
				Case 600002702 : Return "Forecast - Gesamtmiete Alt"
				Case 600002703 : Return "Forecast - Gesamtmiete Neu"
				Case 600002704 : Return "Forecast - Gesamtmiete Anpassung"
				Case 600002705 : Return "Forecast - Ist-Miete Gesamt"
				Case 600002706 : Return "Forecast - genutzte Kappungsgrenze in %"
				Case 600002707 : Return "Forecast - Mieterhöhung in %"
				Case 600002708 : Return "Forecast - Ist-Stellplatzmiete"
				Case 600002750 : Return "Forecast - Wegfall Miete wegen Kündigung"
				Case 600002751 : Return "Forecast - Wegfall Stellplatz wegen Kündigung"
				Case 600002760 : Return "Forecast - Neuvermietung"

				Case 600002800 : Return "Forecast - Berechnungsfehler"
				Case 600002900 : Return "Forecast - keine Anpassung"
				Case 600002990 : Return "Forecast - Leerstand Plankosten"
				Case 600002999 : Return "Forecast - Leerstand ohne Anpassung"

				Case Else : Return String.Empty
			End Select
		End Function

	End Class

#End Region

End Class
