' Models a limit record from table S3 that rates plan cell values against either a fixed value or
' a sum taken from another timeseries. It also holds shared helpers that build the limit query,
' derive a limit's status and create new limit records. GetRating on a plan cell picks the source
' of the limit value and passes it to the decimal GetRating. That method applies the Maximum,
' Minimum or Equal test and then an optional tolerance band. GetStatus uses the latest assessment
' for qualitative limits, and for quantitative limits it reuses or builds a clPlanSim and reads
' the first cell's rating.
Imports System.Data.Common
Imports System.Drawing
Imports System.Web
Imports System.Xml.Serialization
Imports eAgentur.mdGlobals

#Region "Limite"

<TableID("S3")>
Public Class clThreshold
    Inherits clRowObjectsBase

    Public Enum enLimitType
        <ComponentModel.Description("Qualitative Anlagegrenzen")>
        enQualitativ = 1
        <ComponentModel.Description("Quantitative Anlagegrenzen")>
        enQuantitativ = 2
    End Enum

    ''' <summary>
    ''' Values rise with severity: 0 within the limit, 50 in the tolerance band, 100 outside. The
    ''' value -1 means no check was made.
    ''' </summary>
    Public Enum enLimitRanking
        <ComponentModel.Description("Keine Prüfung")>
        enNoRank = -1
        <ComponentModel.Description("Innerhalb des Limits")>
        enOk = 0
        <ComponentModel.Description("Im Grenzwert des Limits")>
        enCritical = 50
        <ComponentModel.Description("Außerhalb des Limits")>
        enExceeded = 100
    End Enum

    ''' <summary>
    ''' Type is compared exactly against these strings. Any other non-empty Type makes the decimal
    ''' GetRating return enNoRank.
    ''' </summary>
    Public Const TYPE_MAXIMIMUM = "Maximum"
    Public Const TYPE_MINIMUM = "Minimum"
    Public Const TYPE_EQUAL = "Equal"

    ''' <summary>
    ''' Method is compared exactly against these two values. Any other non-empty Method skips the
    ''' tolerance check and keeps the plain rating.
    ''' </summary>
    Public Const VARIANCE_ABSOLUTE = "absolut"
    Public Const VARIANCE_RELATIV = "relativ"

    <FieldID("S36I2")>
    Public Property TimeseriesItem As String
    <FieldID("S33I2")>
    Public Property LimitTimeseriesItem As String
    <FieldID("S3800")>
    Public Property Name As String
    <FieldID("S3801")>
    Public Property Description As String
    <FieldID("S3802")>
    Public Property Type As String
    <FieldID("S3803")>
    Public Property Value As Decimal?
    <FieldID("S3805")>
    Public Property Toleranz As Decimal?
    <FieldID("S3804")>
    Public Property Method As String ' Berechnungsmodus
    <FieldID("S3806")>
    Public Property LimitTimeseriesItemReason As String
    Public Property Variation As Double

    Public Sub New()

    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    ''' <summary>
    ''' A cell without a value is not rated. If LimitTimeseriesItem is set, the limit comes from
    ''' that series; otherwise the fixed Value is used. nAbsoluteDiff is only written when the value
    ''' is off the limit, so otherwise the caller's value stays as it was.
    ''' </summary>
    Friend Function GetRating(oPlanCell As clPlanCell, ByRef nAbsoluteDiff As Decimal) As enLimitRanking
        If oPlanCell.Value Is Nothing Then Return enLimitRanking.enNoRank
        If mdTools.IsNotEmpty(Me.LimitTimeseriesItem) Then Return GetTimeseriesRating(oPlanCell, nAbsoluteDiff)

        Return GetRating(oPlanCell.Value, Me.Value, nAbsoluteDiff)
    End Function

    Protected Function GetRating(nValue As Decimal, nLimitvalue As Decimal?, ByRef nAbsoluteDiff As Decimal) As enLimitRanking
        ' An empty Type or a missing limit counts as enOk, not as enNoRank.
        If mdTools.IsEmpty(Me.Type) OrElse Not nLimitvalue.HasValue Then Return enLimitRanking.enOk

        Dim nRating = enLimitRanking.enOk
        ' Example: Maximum with limit 100 and value 105 gives enExceeded with a difference of 5. A
        ' value of 95 stays enOk.
        If Me.Type = TYPE_MAXIMIMUM Then
            If nValue > nLimitvalue Then
                nRating = enLimitRanking.enExceeded
                nAbsoluteDiff = nValue - nLimitvalue
            End If
        ElseIf Me.Type = TYPE_MINIMUM Then
            If nValue < nLimitvalue Then
                nRating = enLimitRanking.enExceeded
                nAbsoluteDiff = nLimitvalue - nValue
            End If

        ElseIf Me.Type = TYPE_EQUAL Then
            nAbsoluteDiff = System.Math.Abs(nLimitvalue.Value - nValue)
            ' The zero test uses the difference rounded to 20 places. The difference reported at
            ' the next write is the unrounded one.
            nAbsoluteDiff = System.Math.Round(nAbsoluteDiff, 20)
            If (nAbsoluteDiff <> 0) Then
                nRating = enLimitRanking.enExceeded
                nAbsoluteDiff = System.Math.Abs(nLimitvalue.Value - nValue)
            Else
                Return enLimitRanking.enOk
            End If
        Else
            Return enLimitRanking.enNoRank
        End If

        ' The tolerance band lies above the limit for Maximum, below it for Minimum and on both
        ' sides for Equal. A value inside the band but not equal to the limit is downgraded from
        ' enExceeded to enCritical. Example: Maximum, limit 100, relativ with Toleranz 10 gives
        ' variance 10 and a band from 100 to 110. A value of 105 becomes enCritical with a
        ' difference of 5.
        If (mdTools.IsNotEmpty(Method)) Then 'Varianzprüfung
            If Toleranz IsNot Nothing AndAlso Toleranz <> 0 Then
                Dim nVariance As Decimal
                If Method = VARIANCE_ABSOLUTE Then
                    nVariance = Toleranz
                ElseIf Method = VARIANCE_RELATIV Then
                    ' A relative tolerance is a percentage of the limit, so 10 on a limit of 200
                    ' gives 20.
                    nVariance = nLimitvalue * (Toleranz / 100)
                Else
                    Return nRating
                End If

                Dim nBetween1 = nLimitvalue.Value
                Dim nBetween2 = nLimitvalue.Value
                If (Type = TYPE_MINIMUM OrElse Type = TYPE_EQUAL) Then
                    nBetween1 = nBetween1 - nVariance
                End If
                If (Type = TYPE_MAXIMIMUM OrElse Type = TYPE_EQUAL) Then
                    nBetween2 = nBetween2 + nVariance
                End If

                If mdTools.Between(nValue, nBetween1, nBetween2) AndAlso nValue <> nLimitvalue.Value Then
                    nRating = enLimitRanking.enCritical
                    ' Fills the difference only if no earlier step has set it: the distance
                    ' between value and limit.
                    If (nAbsoluteDiff = 0) Then
                        nAbsoluteDiff = System.Math.Abs(mdTools.Max(nValue, nLimitvalue.Value) - mdTools.Min(nValue, nLimitvalue.Value))
                    End If
                End If
            End If
        End If
        Return nRating
    End Function

    ''' <summary>
    ''' Unlike the decimal overload, a missing limit value here gives enNoRank. Any exception is
    ''' logged and also ends in enNoRank.
    ''' </summary>
    Protected Function GetTimeseriesRating(oPlanCell As clPlanCell, ByRef nAbsoluteDiff As Decimal) As enLimitRanking
        Try

            Dim nLimitValue = GetLimitValue(oPlanCell)

            If Not nLimitValue.HasValue Then Return enLimitRanking.enNoRank

            ' The cell value was already checked for Nothing by the calling GetRating.
            Return GetRating(CType(oPlanCell.Value, Decimal), nLimitValue, nAbsoluteDiff)
        Catch ex As System.Exception
            mdLogger.LogException("clThreshold.GetTimeseriesRating", ex)
        End Try

        Return enLimitRanking.enNoRank

    End Function

    ''' <summary>
    ''' With a limit timeseries, sums that part's values over all of the cell's distribution dates
    ''' and skips empty values. The result stays Nothing if every value is empty. Example: monthly
    ''' values 10, empty, 5 give 15. Without a limit timeseries, the fixed Value is returned.
    ''' </summary>
    Public Function GetLimitValue(oPlanCell As clPlanCell) As Decimal?
        If mdTools.IsNotEmpty(Me.LimitTimeseriesItem) Then
            Dim nLimitValue As Decimal?
            ' Uses the same Anlass as the cell when no reason is set. It also does so when the
            ' reason's index in Reasons equals the cell's Anlass and the cell's own part is not
            ' the limit series.
            If mdTools.IsEmpty(Me.LimitTimeseriesItemReason) OrElse (oPlanCell.PlanPart.Calculator.Intervalls.Reasons.IndexOf(Me.LimitTimeseriesItemReason) = oPlanCell.Anlass AndAlso oPlanCell.PlanPart.Key <> Me.LimitTimeseriesItem) Then
                For Each dDate In oPlanCell.DistributionDates
                    Dim nThresholdValue = oPlanCell.PlanPart.Calculator.FindPart(Me.LimitTimeseriesItem).PSollIstValue(oPlanCell.Anlass, oPlanCell.PlanPart.Calculator.Intervalls.GetDataIndex(dDate))
                    If nThresholdValue.HasValue AndAlso Not nLimitValue.HasValue Then
                        nLimitValue = nThresholdValue
                    ElseIf nThresholdValue.HasValue AndAlso nLimitValue.HasValue Then
                        nLimitValue += nThresholdValue.Value
                    End If
                Next
            ElseIf mdTools.IsNotEmpty(Me.LimitTimeseriesItemReason) AndAlso (oPlanCell.PlanPart.Calculator.Intervalls.Reasons.IndexOf(Me.LimitTimeseriesItemReason) <> oPlanCell.Anlass AndAlso oPlanCell.PlanPart.Calculator.Intervalls.Reasons.IndexOf(Me.LimitTimeseriesItemReason) <> -1) Then
                For Each dDate In oPlanCell.DistributionDates
                    Dim nThresholdValue = oPlanCell.PlanPart.Calculator.FindPart(Me.LimitTimeseriesItem).PSollIstValue(If(oPlanCell.Anlass = clPlanCell.enAnlass.enSoll, clPlanCell.enAnlass.enIst, clPlanCell.enAnlass.enSoll), oPlanCell.PlanPart.Calculator.Intervalls.GetDataIndex(dDate))
                    If nThresholdValue.HasValue AndAlso Not nLimitValue.HasValue Then
                        nLimitValue = nThresholdValue
                    ElseIf nThresholdValue.HasValue AndAlso nLimitValue.HasValue Then
                        nLimitValue += nThresholdValue.Value
                    End If
                Next
            End If
            Return nLimitValue
        End If

        Return Me.Value
    End Function

#Region "DB-Abfrage"

    ''' <summary>
    ''' Selects every field of TH, TI and LT and groups by all of them. This collapses several LA
    ''' assessment rows per limit into one row. GetStatus reads the two added fields: the aggregated
    ''' assessment date S6801 and the latest LA_Status as S6800.
    ''' </summary>
    Public Shared Function CreateThresholdDataQuery() As clSQLQueryNew
        Dim lstTables As New List(Of mdFieldmap.TableMap.Entry)
        lstTables.AddRange({xtbl.TH.Table, xtbl.TI.Table, xtbl.LT.Table})

        Dim xQuery As New clSQLQueryNew(xtbl.TH.Table, enSqlFlags.None)
        For Each xFieldmap In lstTables
            xQuery.Fields.AddRange(xFieldmap.Fields)
            xQuery.GroupBy.AddRange(xFieldmap.Fields)
        Next
        xQuery.From.AddTable(xtbl.LT.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
        xQuery.From.AddTable(xtbl.TI.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
        ' LA is joined only to feed the aggregated date field; none of its columns are selected
        ' directly.
        xQuery.From.AddTable(xtbl.LA.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)

        Dim xMaxDateField As New clSQLQueryNew.clGroupFunctionField("S6801", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, mdGlobals.FieldMap("S6801").RealFieldName)
        ' Takes the status of the most recent assessment for the same threshold and owner, ordered
        ' by LA_Date.
        Dim xStatusField As New clSQLQueryNew.clAdvancedSubqueryField("SELECT TOP 1 LA_Status FROM AIFM_LA_LimitAssessment WHERE LA_Threshold = TH_ID AND LA_Owner = TH_Owner ORDER BY LA_Date DESC", mdGlobals.FieldMap("S6800").RealFieldName)
        xQuery.Fields.Add(xMaxDateField)
        xQuery.Fields.Add(xStatusField)

        Return xQuery

    End Function

#End Region

#Region "Status"


    ''' <summary>
    ''' Die Status des Limits aus Sicht eines Investmentobjektes bestimmen. 
    ''' Allerdings werden ausserhalb Limits mit Ranking &lt; gefundene status ignoriert.
    ''' </summary>
    Public Shared Function GetStatus(rdThreshold As clRowData, dDate As Date?, oDataBlock As clDataBlock, bIncludeLimits As Boolean, Optional ByRef oCalc As clPlanSim = Nothing) As enLimitRanking
        ' Without a date, the current time decides the period that oCalcTerms covers. The term
        ' type comes from S3807.
        If dDate Is Nothing Then dDate = Now
        Dim oCalcTerms = New clCalcTerms(CType(rdThreshold.FieldData("S3807").ValueInteger, clCalcTerms.enCalcTermTypes), dDate, 0)

        Dim oThreshold As clThreshold
        ' Rows from other tables are reloaded as the S3 row through their S3000 and S3999 key
        ' fields.
        If rdThreshold.TableID = "S3" Then
            oThreshold = New clThreshold(oDataBlock, rdThreshold)
        Else
            oThreshold = New clThreshold(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(rdThreshold.FieldData("S3000").ValueString, rdThreshold.FieldData("S3999").ValueString, xtbl.TH.Table), False))
        End If
        ' Limit types are recognised by comparing S5800 with the Description text of the enum
        ' value.
        If rdThreshold.FieldData("S5800").ValueString = GetEnumDescription("clThreshold.enLimitType", enLimitType.enQualitativ) Then
            ' A qualitative limit is only rated when its latest assessment date falls within the
            ' term period.
            If Not mdTools.Between(Of Date)(rdThreshold.FieldData("S6801").ValueDate, oCalcTerms.FirstDate, oCalcTerms.LastDate) Then Return enLimitRanking.enNoRank
            ' Status codes 1, 2 and 3 map to exceeded, critical and ok. Any other code falls
            ' through to enNoRank.
            Select Case rdThreshold.FieldData("S6800").ValueInteger
                Case 1
                    Return enLimitRanking.enExceeded
                Case 2
                    Return enLimitRanking.enCritical
                Case 3
                    Return enLimitRanking.enOk
            End Select
        ElseIf IsNotEmpty(rdThreshold.FieldData("S36I2").ValueString) AndAlso (bIncludeLimits OrElse rdThreshold.FieldData("S5800").ValueString = GetEnumDescription("clThreshold.enLimitType", enLimitType.enQuantitativ)) Then
            Dim idTimeseries As New clRowIdentifier(rdThreshold.FieldData("I2000").ValueString, rdThreshold.FieldData("I2999").ValueString, xtbl.TI.Table)

            Dim oTimeseries As clPlanPartUI = Nothing
            ' A simulation passed in by the caller is reused when it already contains the
            ' timeseries part.
            If oCalc IsNot Nothing AndAlso oCalc.Parts.Count > 0 Then
                oTimeseries = oCalc.Parts.Find(Function(p) p.Key = idTimeseries.Key AndAlso p.Owner = idTimeseries.Owner)
            End If
            If oTimeseries Is Nothing Then
                Dim xQuery As New clSQLQueryNew(xtbl.TI.Table, enSqlFlags.None)
                xQuery.From.AddTable(xtbl.TU.Table, JOIN_TYPE.INNER_JOIN)
                xQuery.From.AddTable(xtbl.TE.Table, JOIN_TYPE.INNER_JOIN)
                xQuery.Where.AddSimplePart("I2000", idTimeseries.Key)
                xQuery.Where.AddSimplePart("I2999", idTimeseries.Owner)
                xQuery.Fields.AddRange(xtbl.TE.Table.Fields)
                Dim rdPlanPart = xQuery.GetFirstRowData(oDataBlock)
                If rdPlanPart Is Nothing Then Return enLimitRanking.enNoRank

                ' Builds an actual-value (IST) simulation from the period's first date. Because
                ' oCalc is ByRef, the caller gets it back and can reuse it on later calls.
                oCalc = New clPlanSim(oDataBlock, Nothing, rdPlanPart.Identifier, oCalcTerms.TermType, oCalcTerms.TermType, oCalcTerms.FirstDate, clPlanCell.enAnlass.enIst, "IST")
                oTimeseries = oCalc.Parts.Find(Function(p) p.Key = idTimeseries.Key AndAlso p.Owner = idTimeseries.Owner)

            End If
            ' The rating is the Limit of the part's first cell. It is only read when the part has
            ' limits and cells.
            If oTimeseries IsNot Nothing AndAlso oTimeseries.Limits.Count > 0 AndAlso oTimeseries.Cells.Length > 0 Then
                Return oTimeseries.GetCell(0, 0).Limit
            End If

        End If

        Return enLimitRanking.enNoRank
    End Function

#End Region

    ''' <summary>
    ''' Erzeugt einen Datensatz in S3 und bei Bedarf einen neuen Datensatz in S5 für ein Limit und erstellt die Verknüpfung
    ''' </summary>
    ''' <param name="strMandator">das Zielmandant</param>
    ''' <param name="strName">Der Name des Limits</param>
    ''' <param name="strType">Der Type des Limits</param>
    ''' <returns>Der Identifier des erstellten Limits</returns>
    Public Shared Function AddLimit(DataBlock As clDataBlock, strMandator As String, strName As String, strType As String) As clRowIdentifier
        ' All rows are collected in Package and written together at the end.
        Dim Package As New clRowObjectsBulk

        Dim row As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.TH.Table, strMandator)
        row.SetFieldData("S3800", strName)

        Dim s5Row As clRowData
        Dim s5Query As New clSQLQueryNew(xtbl.LT.Table, enSqlFlags.None)
        s5Query.Where.AddSimplePart("S5999", strMandator)
        s5Query.Where.AddSimplePart("S5800", strType)
        ' An existing S5 type record for the same mandator and type is reused, so each type text
        ' gets only one S5 row per mandator.
        If s5Query.GetFirstRowData(DataBlock) IsNot Nothing Then
            s5Row = s5Query.GetFirstRowData(DataBlock)
        Else
            s5Row = clRowData.GetRowForAddNew(DataBlock, xtbl.LT.Table, strMandator)
            s5Row.SetFieldData("S5800", strType)
            s5Row.SaveBulk(Package)
        End If

        ' Links the new limit to the S5 record through its key before the bulk save.
        row.SetFieldData("S36S5", s5Row.Key)
        row.SaveBulk(Package)
        Package.Save(DataBlock)

        Return row.Identifier
    End Function

End Class

#End Region
