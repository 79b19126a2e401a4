''' <summary>
''' Wraps one or more plan points that share a plan part, view and occasion, and presents them as a
''' single editable grid cell. Points are attached through AddPoint, which merges their comments,
''' files and lock and verification flags and forwards their change events. The Value property reads
''' the last non-empty point for inventory parts and the sum of point values otherwise. Writing a
''' multi-point value spreads the difference over the distribution dates and raises one combined
''' ValueChanged event. Trend, limit and tooltip properties build display text and colour levels
''' from comparison values and the plan part's thresholds.
''' </summary>
Public Class clPlanCell
	''' <summary>Anlass einer Zelle: Index des Anlasses in clPlanIntervalls.Reasons.</summary>
	Public Enum enAnlass
		enSoll = 0
		enIst = 1
	End Enum

	Public Event ValueChanged(sender As clPlanCell, point As clPlanPoint)

	Public PlanPart As clPlanPartUI
	Public ViewIndex As Integer

	Public Anlass As Integer

	Public DistributionDates As DateTime()
	Public DistributionValues As Decimal()

	Public Property [Locked] As Boolean?
	Public Property [PartialLocked] As Boolean
	Public Property [Verified] As Boolean?
	Public Property [PartialVerified] As Boolean
	Public Property [Error] As Boolean
	Public Property Multirows As Boolean
	Public Property Comment As String = ""
	Public Property File As String = ""
	Public Property TrendLevel As Integer
	Public Property TrendFull As String

	Public Property Key As String

	''' <summary>
	''' Snapshot of Value taken whenever Dirty is set to False; while it is still Nothing, the Value
	''' setter redistributes even when the difference is zero.
	''' </summary>
	Private mOldValue As Decimal?
	Private mRowCount As Integer = 0

	Public Property Dirty As Boolean
		Get
			' A cell is dirty as soon as any of its points is dirty.
			For Each point As clPlanPoint In Points
				If point.Dirty Then Return True
			Next

			Return False
		End Get

		Set(value As Boolean)
			For Each point As clPlanPoint In Points
				point.Dirty = value
			Next

			If value = False Then
				mOldValue = Me.Value
			End If
		End Set
	End Property

	Public Property Value As Decimal?
		Get
			' Inventory parts report a stock level, so the newest non-empty point wins instead of
			' a total; the loop walks backwards from the last point and yields Nothing if every
			' point is empty.
			If Me.PlanPart.Inventory Then
				Dim nLast As Decimal? = Points.Last.Value
				If Not nLast.HasValue Then
					Dim nIndex As Integer = Points.Count - 1
					Do While Not nLast.HasValue AndAlso nIndex > -1
						nLast = Points(nIndex).Value
						nIndex -= 1
					Loop
				End If
				Return nLast
			Else
				If Points.Count = 1 Then
					Return Points.First.Value
				Else
					' Starts as Nothing so that a cell whose points are all empty stays empty
					' instead of showing 0.
					Dim nSum As Decimal? = Nothing

					For Each point As clPlanPoint In Points
						Dim nV As Decimal? = point.Value
						If nV.HasValue Then
							If Not nSum.HasValue Then
								nSum = 0
							End If
							nSum += point.Value
						End If
					Next

					Return nSum
				End If
			End If
		End Get
		Set(value As Decimal?)
			If Me.PlanPart.Inventory Then
				' For inventory parts only the last point receives the value; earlier points are
				' left as they are.
				Points.Last.Value = value
			Else
				If Points.Count = 1 Then
					Points.First.Value = value
				Else
					' Only the change against the current total is distributed, rounded to the
					' part's precision (default 2), and an empty value counts as zero through
					' MakeDecimal.
					Dim dblDiffToTotal As Decimal = RoundKfmDec(MakeDecimal(value, Nothing) - MakeDecimal(Me.Value, Nothing), If(PlanPart.Precision, 2))
					If dblDiffToTotal <> 0 OrElse mOldValue Is Nothing Then
						Dim dblDistributed As Decimal = 0
						' Setting the counter to 1 makes each point's change handler count its
						' event instead of raising it, so the whole distribution produces at most
						' one ValueChanged.
						bBlockEvents = 1
						For nIndex As Integer = 0 To DistributionDates.GetUpperBound(0)
							' Each date gets its weighted share of the difference; the last date
							' takes whatever remains so rounding never loses an amount: a
							' difference of 10 with three weights of a third gives 3.33, 3.33 and
							' 10 - 6.66 = 3.34.
							Dim dblDiff As Decimal = RoundKfmDec(dblDiffToTotal * DistributionValues(nIndex), If(Me.PlanPart.Precision, 2))
							If nIndex = DistributionDates.GetUpperBound(0) Then
								dblDiff = dblDiffToTotal - dblDistributed
							End If
							dblDistributed += dblDiff
							If Not dblDiff = 0 Then
								' FindPoint uses LINQ First, so every distribution date must match
								' the Date of an added point or an exception is thrown.
								With FindPoint(DistributionDates(nIndex))
									.Value = MakeDecimal(.Value, Nothing) + dblDiff
								End With
							End If
						Next
						' A counter above 1 means at least one point reported a change while
						' events were blocked, so a single event is raised for the first point.
						If bBlockEvents > 1 Then
							RaiseEvent ValueChanged(Me, Points.First)
						End If
						bBlockEvents = 0
					End If

				End If
			End If
		End Set
	End Property

	Public ReadOnly Property IsCombinedViewCell() As Boolean
		Get
			Return If(ViewIndex = PlanPart.Calculator.CombinedViewViewIndex, True, False)
		End Get
	End Property
	Public ReadOnly Property CombinedViewActive() As Boolean
		Get
			' A missing combined view index counts as 0, which means no combined view.
			Return If(PlanPart.Calculator.CombinedViewViewIndex, 0) > 0
		End Get
	End Property

	Public ReadOnly Property Reason As String
		Get
			' The reason comes from the first point, so it throws if no point has been added.
			Return Points.First.Reason
		End Get
	End Property

	Private Function FindPoint(dDate As DateTime) As clPlanPoint
		Return Points.First(Function(t) t.Date = dDate)
	End Function

	Public ReadOnly Property HasComment As Boolean
		Get
			Return mdTools.IsNotEmpty(Comment)
		End Get
	End Property

	Public ReadOnly Property HasFile As Boolean
		Get
			Return mdTools.IsNotEmpty(File)
		End Get
	End Property

	Public ReadOnly Property HasLimit As Boolean
		Get
			Return Limits.Count > 0
		End Get
	End Property

	Public ReadOnly Property Precision As Integer?
		Get
			Return PlanPart.Precision
		End Get
	End Property

	Public ReadOnly Property Trend As String
		Get
			Try
				' When there is no comparison value, the trend and the cached TrendLevel and
				' TrendFull are cleared.
				Dim nValueFromYear As Decimal? = Me.PlanPart.GetComparisonValue(Me)
				If nValueFromYear Is Nothing Then
					TrendLevel = 0
					TrendFull = ""
					Return ""
				End If

				Dim nValue As Decimal? = Me.Value
				Dim nDiff As Decimal?, nPercent As Double?
				' Example: value 120 against 100 gives a difference of 20, 0.2, then 20 percent,
				' which lands in level 1 (from 10 up to below 50).
				If nValue IsNot Nothing AndAlso nValueFromYear IsNot Nothing AndAlso Not nValueFromYear = 0 Then
					nDiff = Me.Value - nValueFromYear
					nValue = nDiff / nValueFromYear

					nPercent = CType(nValue, Double?)

					nPercent = nPercent * 100

					If nPercent < -50 Then
						TrendLevel = -2
					ElseIf nPercent < -10 Then
						TrendLevel = -1
					ElseIf nPercent < 10 Then
						TrendLevel = 0
					ElseIf nPercent < 50 Then
						TrendLevel = 1
					Else
						TrendLevel = 2
					End If

				Else
					' A comparison value of zero or an empty cell value ends up here: any present
					' value is shown as an unbounded rise with level 2 and the absolute amount in
					' TrendFull.
					If Me.Value IsNot Nothing Then
						TrendLevel = 2
						TrendFull = If(Me.Value > 0, "+", "") & String.Format("{0:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "} " & PlanPart.Currency, Me.Value)

						Return "∞"
					Else
						TrendLevel = 1

						Return ""
					End If
				End If

				' TrendFull joins the signed percentage and the signed absolute difference in the
				' part's currency, e.g. "+20 % / +20.00" followed by the currency.
				Dim arrFull(4) As String
				arrFull(0) = If(nPercent > 0, "+", "")
				arrFull(1) = String.Format("{0:N0} %", nPercent)
				arrFull(2) = " / "
				arrFull(3) = If(Me.Value - nValueFromYear > 0, "+", "")
				arrFull(4) = String.Format("{0:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "} " & PlanPart.Currency, Me.Value - nValueFromYear)
				TrendFull = String.Concat(arrFull)

				Return If(nPercent > 0, "+", "") & String.Format("{0:N0}%", nPercent)

			Catch ex As Exception
				' Any failure while computing the trend shows an empty trend and leaves the cached
				' level and text untouched.
				Return ""
			End Try
		End Get
	End Property

	Private ReadOnly Property Limits As List(Of clThreshold)
		Get
			Return Me.PlanPart.Limits
		End Get
	End Property

	Public ReadOnly Property LimitDesc As String
		Get
			Return EvaluateLimits().Item2
		End Get
	End Property

	Public ReadOnly Property Limit As clThreshold.enLimitRanking
		Get
			Return EvaluateLimits().Item1
		End Get
	End Property

	Public ReadOnly Property Calculated As Boolean
		Get
			' A cell counts as calculated when its reason is fed by a formula or by a source.
			Return Me.PlanPart.HasFormula(Reason) OrElse Me.PlanPart.HasSource(Reason)
		End Get
	End Property

	Public ReadOnly Property ShowTrendAndIcons As Boolean
		Get
			Return Me.PlanPart.ShowTrendAndIcons
		End Get
	End Property

	Public ReadOnly Property ShowLimitLight As Boolean
		Get
			Return Me.PlanPart.ShowLimitLight
		End Get
	End Property

#Region "Create and fill"
	Public Sub New(oPart As clPlanPartUI, nAnlass As Integer, nViewindex As Integer, arrSaveDates As DateTime())
		Me.PlanPart = oPart
		Me.ViewIndex = nViewindex
		Me.Anlass = nAnlass
		Me.DistributionDates = arrSaveDates
		' Indexing the plan part with the save dates yields the per-date weights that the Value
		' setter multiplies the difference by.
		Me.DistributionValues = oPart(arrSaveDates)

		' The key combines the part key, the last save date as yyyyMMdd and the occasion number.
		Key = oPart.Key & "|" & arrSaveDates.Last.ToString("yyyyMMdd") & "|" & Me.Anlass.ToString
	End Sub

	Private ReadOnly Points As New List(Of clPlanPoint)
	Public Sub AddPoint(oPoint As clPlanPoint)
		Points.Add(oPoint)

		' While bBlockEvents is above zero, a point change only increments the counter; otherwise
		' it is forwarded as this cell's ValueChanged.
		AddHandler oPoint.ValueChanged, Sub(p As clPlanPoint)
											If bBlockEvents > 0 Then
												Inc(bBlockEvents, 1)
												Return
											End If

											RaiseEvent ValueChanged(Me, p)
										End Sub
		AddHandler oPoint.ErrorOccured, Sub(p As clPlanPoint)
											Me.Error = True
										End Sub

		' Comments of all points are concatenated, separated by a dashed line, and files by line
		' breaks.
		If mdTools.IsNotEmpty(oPoint.Comment) Then
			If mdTools.IsNotEmpty(Me.Comment) Then
				Me.Comment &= vbCrLf & "------------------------" & vbCrLf
			End If
			Me.Comment &= oPoint.Comment
		End If

		If mdTools.IsNotEmpty(oPoint.File) Then
			If mdTools.IsNotEmpty(Me.File) Then
				Me.File &= vbCrLf
			End If
			Me.File &= oPoint.File
		End If

		' The first point seeds Verified and Locked; later points AND their flags in, with a
		' missing flag counting as False through MakeBool.
		If Verified Is Nothing Then
			Verified = oPoint.Verified
		Else
			Verified = Verified.Value AndAlso MakeBool(oPoint.Verified)
		End If

		If Locked Is Nothing Then
			Locked = oPoint.Locked
		Else
			Locked = Locked.Value AndAlso MakeBool(oPoint.Locked)
		End If

		' Partial flags are ORed, so one partially locked or verified point marks the whole cell.
		PartialLocked = PartialLocked OrElse oPoint.PartialLocked
		PartialVerified = PartialVerified OrElse oPoint.PartialVerified

		' Multirows counts transactions across all points, so it becomes True once more than one
		' transaction exists in total.
		mRowCount += oPoint.Transactions.Count
		Multirows = mRowCount > 1
	End Sub

#End Region

	Public Function GetTemplateRow() As clRowData
		' The template row is built from the first point only.
		Dim oEntry As clFondsTransactionPlan = Points(0).GetTemplateRow(Nothing)
		oEntry.FillRowFromProperties()
		Return oEntry.Row
	End Function

	Private bBlockEvents As Integer = 0

	Public Sub JournalTransactions(DataBlock As clDataBlock)
		For Each oPoint As clPlanPoint In Points
			oPoint.JournalTransactions(DataBlock)
		Next
		' Locked is only ever set to True here, never reset, once any point reports itself locked
		' after journaling.
		If Me.Points.Where(Function(oPoint) MakeBool(oPoint.Locked)).Any Then
			Locked = True
		End If
	End Sub

	Public Sub ApproveTransactions()
		For Each oPoint As clPlanPoint In Points
			oPoint.ApproveTransactions()
		Next
		If Me.Points.Where(Function(oPoint) MakeBool(oPoint.Verified)).Any Then
			Verified = True
		End If
	End Sub

	Private Out As New List(Of clFondsTransactionPlan)
	Public Function GetTransactions(Optional DataBlock As clDataBlock = Nothing) As List(Of clFondsTransactionPlan)
		Dim Out As New List(Of clFondsTransactionPlan)
		For Each point As clPlanPoint In Points
			' With a data block, points whose reason has source type "ixbeRen" return their
			' original transactions; all others return their stored transactions.
			If point.PlanPart.SourceType(point.Reason) = "ixbeRen" AndAlso DataBlock IsNot Nothing Then
				Out.AddRange(point.GetOrigTransactions(DataBlock, point.Reason))
			Else
				Out.AddRange(point.Transactions)
			End If
		Next
		Return Out
	End Function

	Public Function GetCombinedViewTransactions(Optional DataBlock As clDataBlock = Nothing) As List(Of clFondsTransactionPlan)
		Dim Out As New List(Of clFondsTransactionPlan)
		' When the second reason is formula-driven, one synthetic row per point is built from its
		' template, labelled with both reasons and carrying the point's value; otherwise the
		' ordinary transactions are returned without a data block.
		If EqualsCI(PlanPart.SourceType(PlanPart.GetReason(1)), "formel") Then
			For Each Point As clPlanPoint In Points
				Dim entry As clFondsTransactionPlan = Point.GetTemplateRow(Nothing)
				' calculate
				entry.Reason = PlanPart.GetReason(0) & "/" & PlanPart.GetReason(1)
				entry.Value = Point.Value
				entry.Description &= " (Im Auswertungsmodus berechnet)"
				entry.FillRowFromProperties()
				Out.Add(entry)
			Next
		Else
			Return GetTransactions()
		End If

		Return Out
	End Function

	Friend Function TooltipText() As String
		Dim sVal As String
		If Me.Value Is Nothing Then
			sVal = _T("<kein Wert>", Nothing)
		Else
			Dim dblValue As Decimal = CDec(Me.Value)
			sVal = dblValue.ToString("N" & Coalesce(Me.PlanPart.Precision, 2).ToString) & " " & Me.PlanPart.Currency
		End If
		' TrendFull is only filled by reading Trend, so the trend line appears in the tooltip only
		' after Trend has been evaluated.
		Return sVal &
						If(IsNotEmpty(Me.TrendFull), vbCrLf & "Trend: " & Me.TrendFull, "") &
						If(HasComment, vbCrLf & String.Join(vbCrLf, WordWrap("Kommentar: " & Me.Comment, 80)), "") &
						If(HasFile, vbCrLf & "Datei: " & Me.File, "") &
						If(IsNotEmpty(Me.LimitDesc), vbCrLf & Me.LimitDesc, "")
	End Function

	Friend Function TrendBrush() As Brush
		' The colour follows the TrendLevel cached by the Trend property; unknown levels and level
		' 0 are grey.
		Select Case Me.TrendLevel
			Case -2 : Return Brushes.IndianRed
			Case -1 : Return Brushes.Orange
			Case 1 : Return Brushes.LightGreen
			Case 2 : Return Brushes.DarkGreen
			Case Else : Return Brushes.DarkGray
		End Select
	End Function

	Public Function GetDependentPoints() As IEnumerable(Of clPlanPoint)
		Dim l As New List(Of clPlanPoint)
		For Each oPoint As clPlanPoint In Points
			' Dependent points of all points are concatenated without removing duplicates.
			l.AddRange(oPoint.GetDependentPoints)
		Next
		Return l
	End Function

	Public Sub SaveBulk(oBulkSave As clRowObjectsBulk)
		For Each oPoint As clPlanPoint In Points
			' Only dirty points are added to the bulk save.
			If oPoint.Dirty Then
				oPoint.SaveBulk(oBulkSave)
			End If
		Next
	End Sub

	Private Function EvaluateLimits() As (clThreshold.enLimitRanking, String)
		Dim sLimits As String = String.Empty
		Dim nLimitRank As clThreshold.enLimitRanking = clThreshold.enLimitRanking.enNoRank

		' Without limits or without a value, the rank stays enNoRank and the description stays
		' empty; Limit and LimitDesc each run this evaluation again.
		If Me.PlanPart.Limits.Count > 0 AndAlso Value IsNot Nothing Then
			For Each limit As clThreshold In Limits
				Dim nLimitDiff As Decimal = 0

				Dim nNew As clThreshold.enLimitRanking = limit.GetRating(Me, nLimitDiff)
				' The overall rank is the highest rating of any limit, while each limit rated
				' above -1 appends its own description lines.
				nLimitRank = Max(nLimitRank, nNew)
				If nNew > -1 Then
					Dim nLimitValue As Decimal? = limit.GetLimitValue(Me)
					sLimits &= If(Not IsEmpty(sLimits), vbCrLf, "") & _TF("{0} ({1}): {2} (Grenzwert:{3:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "})", limit.Name, limit.Type, GetDescription(nNew), nLimitValue)
					If nLimitDiff Then
						sLimits &= If(Not IsEmpty(sLimits), vbCrLf, "") & _TF("Abw. (abs.) {0} - {1} = {2:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "}", If(Me.Value > nLimitValue, Me.Value, nLimitValue), If(Me.Value > nLimitValue, nLimitValue, Me.Value), nLimitDiff)
						If nLimitValue IsNot Nothing AndAlso nLimitValue Then
							If limit.Type = "Maximum" OrElse nLimitValue > Me.Value Then
								' For a Maximum limit, or when the limit is above the value, the
								' relative deviation is worded as limit minus value; otherwise as
								' value minus limit, with the same absolute percentage.
								sLimits &= If(Not IsEmpty(sLimits), vbCrLf, "") & _TF("Abw. (rel.) ({1} - {0}) / {1}  = {2:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "}%", Value, nLimitValue, CDec(Math.Abs(CDec(nLimitDiff / nLimitValue))) * 100)
							Else
								sLimits &= If(Not IsEmpty(sLimits), vbCrLf, "") & _TF("Abw. (rel.) ({0} - {1}) / {1}  = {2:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "}%", Value, nLimitValue, CDec(Math.Abs(CDec(nLimitDiff / nLimitValue))) * 100)
							End If
							' The utilisation line always puts the larger of value and limit
							' first, while the percentage is computed as value divided by limit.
							sLimits &= If(Not IsEmpty(sLimits), vbCrLf, "") & _TF("Auslastung {0} / {1} = {2:N" & Coalesce(Me.PlanPart.Precision, 2).ToString & "}%", If(Me.Value > nLimitValue, Me.Value, nLimitValue), If(Me.Value > nLimitValue, nLimitValue, Me.Value), Math.Abs(CDec(Me.Value / nLimitValue)) * 100)
						End If
					End If
				End If
			Next
		Else
			nLimitRank = clThreshold.enLimitRanking.enNoRank
		End If
		Return (nLimitRank, sLimits)
	End Function
End Class
