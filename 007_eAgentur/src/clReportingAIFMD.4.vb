' Shared helpers for AIFMD reporting: validation predicates, builders for optional XML elements,
' and a calculation run for one report header row that refreshes exchange rates, totals assets and
' rebuilds the ranking rows. Each predicate checks the SUPPRESS_AIFMD_VALIDATION debug flag first
' and then reports "no problem": error-style checks return False and validity-style checks return
' True. CalculateAIFMValues drives the calculation. It deletes the old ranking rows, then
' refreshes and saves exchange rates, then queries totals and writes them and the period fields to
' the header row. Deletions, new ranking rows and the header row go into one bulk that is saved
' once at the end.
Imports System.Data.Common
Imports System.Xml.Serialization

Partial Public Class clReportingAIFMD

    ''' <summary>
    ''' Cuts strIn to at most nMaxLength characters and returns shorter strings unchanged; for
    ''' example "ABCDEF" with 4 gives "ABCD". strIn must not be Nothing, because .Length is read
    ''' directly.
    ''' </summary>
    Public Shared Function Limit(strIn As String, nMaxLength As Integer) As String
        If strIn.Length > nMaxLength Then
            Return strIn.Substring(0, nMaxLength)
        Else
            Return strIn
        End If
    End Function

    ''' <summary>
    ''' True means an error: rate type "OTH" has no description to explain it.
    ''' </summary>
    Public Shared Function OtherFXRateNeedsDescription(strFXRate As String, strDescription As String) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return False
        End If

        Return (strFXRate = "OTH") AndAlso IsEmpty(strDescription)
    End Function

    ''' <summary>
    ''' True means an error: a description was given although the rate type is "ECB".
    ''' </summary>
    Public Shared Function FXRateDescriptionForbidden(strFXRate As String, strDescription As String) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return False
        End If

        Return strFXRate = "ECB" AndAlso IsNotEmpty(strDescription)
    End Function

    ''' <summary>
    ''' True when the presence of FX information does not match the currency. USD with no rate gives
    ''' True Xor False = True. EUR with a rate gives False Xor True = True. EUR or an empty currency
    ''' with no rate, or USD with a rate, gives False.
    ''' </summary>
    Public Shared Function ForeignCurrencyFXInformationMissing(strCurrency As String, strFXRateOrType As String) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return False
        End If

        Return IsEmpty(strFXRateOrType) Xor (strCurrency = "EUR" OrElse IsEmpty(strCurrency))
    End Function

    ''' <summary>
    ''' True means an error: AIF type "PEQF" needs a position size.
    ''' </summary>
    Public Shared Function AIFTypeRequiresPositionSize(strAIFType As String, strPositionSize As String) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return False
        End If

        Return strAIFType = "PEQF" AndAlso IsEmpty(strPositionSize)
    End Function

    ''' <summary>
    ''' Nothing entries count as 0, and the sum must equal 100 exactly, so {60, Nothing, 40} passes
    ''' and 99.99 fails. An optional list with no values, including an empty list, passes, while a
    ''' required empty list sums to 0 and fails.
    ''' </summary>
    Public Shared Function AmountsToHundredPercent(oValues As List(Of Decimal?), bIsOptional As Boolean) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return True
        End If

        If bIsOptional Then
            If Not oValues.Exists(Function(oValue) oValue.HasValue) Then
                Return True
            End If
        End If

        Return oValues.Sum(Function(oValue As Decimal?) If(oValue.HasValue, oValue.Value, 0D)) = 100D
    End Function

    ''' <summary>
    ''' Valid when a value is present exactly for NET_DV01/NET_CS01. NET_DV01 with a value gives
    ''' True Xor False = True, and without a value it gives False. Any other type is valid only when
    ''' it has no value.
    ''' </summary>
    Public Shared Function CheckBucket(strRiskMeasureType As String,
                                       nValue As Decimal?) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return True
        End If

        Return strRiskMeasureType.IsAnyOf("NET_DV01", "NET_CS01") Xor Not nValue.HasValue
    End Function

    ''' <summary>
    ''' Nothing passes; otherwise at most 300 characters are allowed.
    ''' </summary>
    Public Shared Function CheckRiskMeasureDescriptionLength(strDescription As String) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return True
        End If

        Return strDescription Is Nothing OrElse Not strDescription.Length > 300
    End Function


    ''' <summary>
    ''' Passes Nothing for the vega and VaR values, so only the first four values take part in the
    ''' zero check.
    ''' </summary>
    <Obsolete("Use different overload instead")>
    Public Shared Function RiskMeasureDescriptionIsValid(strDescription As String,
                                                        nValue As Decimal?,
                                                        nBucketUnder5 As Decimal?,
                                                        nBucket5To15 As Decimal?,
                                                        nBucketOver15 As Decimal?) As Boolean
        Return RiskMeasureDescriptionIsValid(strDescription, nValue, nBucketUnder5, nBucket5To15, nBucketOver15, Nothing, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' A description becomes mandatory as soon as any supplied measure is exactly zero; values that
    ''' are Nothing are ignored.
    ''' </summary>
    Public Shared Function RiskMeasureDescriptionIsValid(strDescription As String,
                                                        nValue As Decimal?,
                                                        nBucketUnder5 As Decimal?,
                                                        nBucket5To15 As Decimal?,
                                                        nBucketOver15 As Decimal?,
                                                        nVegaExposure As Decimal?,
                                                        nLowerVega As Decimal?,
                                                        nHigherVega As Decimal?,
                                                        nVarValue As Decimal?) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return True
        End If
        ' For example, nValue = 0 with an empty description returns False, but the same zero with
        ' any description returns True.
        Dim bHasZeroValue As Boolean = False
        For Each nRiskMeasureValue As Decimal? In {nValue, nBucketUnder5, nBucket5To15, nBucketOver15, nVegaExposure, nLowerVega, nHigherVega, nVarValue}
            If nRiskMeasureValue.HasValue AndAlso nRiskMeasureValue.Value = 0D Then
                bHasZeroValue = True
            End If
        Next
        If bHasZeroValue AndAlso IsEmpty(strDescription) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Only type "VAR" needs both a VaR value and a calculation type; every other type passes.
    ''' </summary>
    Public Shared Function ValueAtRiskIsValid(strType As String, nVAR As Decimal?, strCalcType As String) As Boolean
        If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
            Return True
        End If

        If strType = "VAR" Then
            Return nVAR.HasValue AndAlso IsNotEmpty(strCalcType)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when there is neither a value nor a non-empty default, and LINQ to XML skips
    ''' Nothing content, so the element drops out of an enclosing literal. A Boolean is written in
    ''' XML form ("true"/"false").
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Boolean?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then Return Nothing
        If value.HasValue Then
            Return (<<%= keyword %>><%= value.Value %></>)
        Else
            Return (<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' Same rule as the Boolean overload; the Decimal is written through LINQ to XML's invariant
    ''' conversion, so the decimal separator does not depend on culture.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Decimal?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then Return Nothing
        If value.HasValue Then
            Return (<<%= keyword %>><%= value.Value %></>)
        Else
            Return (<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' Same rule for Double values.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Double?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then Return Nothing
        If value.HasValue Then
            Return (<<%= keyword %>><%= value.Value %></>)
        Else
            Return (<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' Dates are formatted explicitly as yyyy-MM-dd, so no time part is written.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Date?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then Return Nothing
        If value.HasValue Then
            Return (<<%= keyword %>><%= value.Value.ToString("yyyy-MM-dd") %></>)
        Else
            Return (<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' Same rule for Integer values.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Integer?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then Return Nothing
        If value.HasValue Then
            Return (<<%= keyword %>><%= value.Value %></>)
        Else
            Return (<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' A value that IsEmpty rejects falls back to the default, and if the default is also "" no
    ''' element is produced.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As String, Optional defaultvalue As String = "") As XElement
        If IsEmpty(value) AndAlso defaultvalue = "" Then Return Nothing
        If Not IsEmpty(value) Then
            Return (<<%= keyword %>><%= value %></>)
        Else
            Return (<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' Emits the element only when nMonth lies between the term's first and last month numbers; the
    ''' year is not compared. For a term from April to June, nMonth 5 produces the element and 7
    ''' returns Nothing. Inside the range, a missing value with no default also gives Nothing.
    ''' </summary>
    Friend Shared Function ElementByPeriod(keyword As String, value As Decimal?, ByVal term As clCalcTerms, nMonth As Integer, Optional defaultValue As String = "") As XElement
        If term.FirstDate.Month <= nMonth AndAlso term.LastDate.Month >= nMonth Then
            If value.HasValue Then
                Return (<<%= keyword %>><%= value.Value %></>)
            ElseIf defaultValue <> "" Then
                Return (<<%= keyword %>><%= defaultValue %></>)
            End If
        End If
        Return Nothing
    End Function

    Public Shared Sub CalculateAIFMValues(oCurrentRow As clRowData, DataBlock As clDataBlock)
        Dim oBulk As New clRowObjectsBulk

        ' Old M026-M029/M030-M032 rows are queued for deletion in the same bulk as their
        ' replacements, so rerunning does not duplicate the rankings.
        DeletePreviousAIFMValues(oBulk, DataBlock, oCurrentRow)
        ' Must run before GetTotalAUM, because it saves the rates that the total queries read back
        ' from the database.
        UpdateExchangeRates(oCurrentRow, DataBlock)
        ' Q3828 is the EUR total; Q3829 is the same total multiplied by the header's own rate.
        oCurrentRow.SetFieldData("Q3828", GetTotalAUM(False, DataBlock, oCurrentRow))
        oCurrentRow.SetFieldData("Q3829", GetTotalAUM(True, DataBlock, oCurrentRow))
        SetMarketRanking(oBulk, DataBlock, oCurrentRow)
        SetInstrumentRating(oBulk, DataBlock, oCurrentRow)
        ' The term is parsed again from Q3800 to fill the period fields.
        Dim oTerms As New clCalcTerms(oCurrentRow.FieldData("Q3800").ValueString)
        oCurrentRow.SetFieldData("Q3818", oTerms.FirstDate)
        oCurrentRow.SetFieldData("Q3819", oTerms.LastDate)
        ' Takes the first four characters of the term string.
        oCurrentRow.SetFieldData("Q3821", oTerms.Term.Substring(0, 4))
        ' Quarterly and half-yearly terms take characters 5–6 of the term string; every other term
        ' type gets "Y1".
        oCurrentRow.SetFieldData("Q3820", If(oTerms.TermType = clCalcTerms.enCalcTermTypes.enQuarterly OrElse oTerms.TermType = clCalcTerms.enCalcTermTypes.enHalfYearly, oTerms.Term.Substring(4, 2), "Y1"))
        ' The header row joins the shared bulk, so deletions, new rankings and header values are
        ' saved together in one call.
        oCurrentRow.SaveBulk(oBulk)
        oBulk.Save(DataBlock)
    End Sub

    ''' <summary>
    ''' Each matching row is re-fetched through the DataBlock and only marked for deletion in oBulk;
    ''' nothing is removed until the caller saves the bulk.
    ''' </summary>
    Private Shared Sub DeletePreviousAIFMValues(ByRef oBulk As clRowObjectsBulk, DataBlock As clDataBlock, oCurrentRow As clRowData)
        Dim strSQL As String
        strSQL = "SELECT *
FROM AIFM_MI_MeldungsKopfDetails
WHERE MI_MeldungsKopfID = @MeldungskopfID
	AND MI_Group IN ('M026-M029', 'M030-M032')"
        For Each oRow As clRowData In clDataEngine.GetRowDataList(DataBlock, strSQL, {DBLayer.NewParameter("MeldungskopfID", oCurrentRow.FieldData("Q3000").ValueString)})
            DataBlock.QueryRow(New clRowIdentifier(oRow), False).DeleteBulk(oBulk)
        Next
    End Sub

    Private Shared Sub UpdateExchangeRates(ByRef oCurrentRow As clRowData, DataBlock As clDataBlock)
        Dim oBulk As New clRowObjectsBulk
        Dim oTerms As New clCalcTerms(oCurrentRow.FieldData("Q3800").ValueString)
        ' The rate date is the earlier of today and the term's last date, so a past period uses
        ' the rate at its closing date.
        Dim dateFXRate As Date = Date.Now.Date
        If (oTerms.LastDate < dateFXRate) Then dateFXRate = oTerms.LastDate
        Dim oExchangeRate As clExchangeRate

        ' The header rate is fetched only when its source is not "OTH" and its currency is set and
        ' is not EUR. The direction is EUR to that currency, rounded to 4 places.
        If Not oCurrentRow.FieldData("Q3831").ValueString = "OTH" Then
            If Not oCurrentRow.FieldData("Q3830").ValueString = "EUR" Then
                If IsNotEmpty(oCurrentRow.FieldData("Q3830").ValueString) Then
                    oExchangeRate = clExchangeRate.GetOrAddExchangeRateFromECB(DataBlock, dateFXRate, "EUR", oCurrentRow.FieldData("Q3830").ValueString, 0)
                    ' The stored header row is updated for saving, and oCurrentRow gets the same
                    ' values so that later steps in this run see them too.
                    With DataBlock.QueryRow(New clRowIdentifier(oCurrentRow.FieldData("Q3000").ValueString, xtbl.MK.Table), False)
                        .SetFieldData("Q3832", RoundKfmDec(MakeDecimal(oExchangeRate.Rate), 4))
                        oCurrentRow.SetFieldData("Q3832", RoundKfmDec(MakeDecimal(oExchangeRate.Rate), 4))
                        .SetFieldData("Q3831", oExchangeRate.Source)
                        oCurrentRow.SetFieldData("Q3831", oExchangeRate.Source)
                        .SaveBulk(oBulk)
                    End With
                End If
            End If
        End If

        ' Loads the report rows (ML) that belong to this header by joining them to the header
        ' table (MK) on the header key.
        Dim strSQL_FXBC As New clSQLQueryNew(xtbl.MK.Table)
        strSQL_FXBC.From.AddTable(xtbl.ML.Table, JOIN_TYPE.INNER_JOIN)
        strSQL_FXBC.Fields.AddRange(xtbl.ML.Table.NormalFields)
        strSQL_FXBC.Where.AddSimplePart("Q06Q3", oCurrentRow.Key)

        For Each oMLRow As clRowData In strSQL_FXBC.GetRowDataList(DataBlock)
            If Not oMLRow.FieldData("Q0017").ValueString = "EUR" Then
                If IsNotEmpty(oMLRow.FieldData("Q0017").ValueString) Then
                    If Not oMLRow.FieldData("Q0019").ValueString = "OTH" Then
                        ' Report rates run from the report currency to EUR, the opposite direction
                        ' to the header, and are not rounded.
                        oExchangeRate = clExchangeRate.GetOrAddExchangeRateFromECB(DataBlock, dateFXRate, oMLRow.FieldData("Q0017").ValueString, "EUR", 0)
                        oMLRow.SetFieldData("Q0018", oExchangeRate.Rate)
                        oMLRow.SetFieldData("Q0019", oExchangeRate.Source)
                        oMLRow.SaveBulk(oBulk)
                    End If
                End If
            End If
        Next
        ' Saved here rather than in the caller's bulk, so the database holds the new rates before
        ' the totals are queried.
        oBulk.Save(DataBlock)
    End Sub

    ''' <summary>
    ''' Sums each report's base-currency total and converts non-EUR amounts with their stored EUR
    ''' rate; a missing currency counts as EUR. Example: 100 EUR plus 200 USD at 0.9 gives 280. With
    ''' bBaseCurrency and a header rate of 1.1 the result is 308. The factor is 1 when the header is
    ''' EUR or its rate is missing or 0. The result is rounded to whole units.
    ''' </summary>
    Private Shared Function GetTotalAUM(bBaseCurrency As Boolean, DataBlock As clDataBlock, oCurrentRow As clRowData) As Decimal
        Dim strSQL As String
        strSQL = "SELECT 	SUM(
									CASE WHEN IsNull(ML_F049_BCofAIF, 'EUR') = 'EUR' 
									THEN ML_F048_TotalAmountBC 
									ELSE ML_F048_TotalAmountBC * ML_F050_BCEurFXRate 
								END)
" & If(bBaseCurrency, "* (CASE WHEN MAX(MK_M035_BaseCurrency) = 'EUR' OR IsNull(MAX(MK_M037_FXRate), 0) = 0 THEN 1 ELSE MAX(MK_M037_FXRate) END)
", "") & "FROM AIFM_ML_Meldungen
INNER JOIN AIFM_MK_MeldungsKopf ON MK_ID = ML_MeldungsKopfID AND MK_Owner = ML_Owner
WHERE ML_MeldungsKopfID = @MeldungsKopfID"
        Return RoundKfmDec(MakeDouble(DataBlock.GetDataEngine.GetValueFromQuery(strSQL, False, {DBLayer.NewParameter("MeldungsKopfID", oCurrentRow.Key)})), 0)
    End Function

    ''' <summary>
    ''' Groups positive F117 sums by code type and MIC and keeps the five largest. ROW_NUMBER
    ''' numbers them 1 to 5 in descending order, and ties get an arbitrary order. Each group becomes
    ''' a new MI row in group M026-M029, linked to the header through Q56Q3 and queued in oBulk.
    ''' </summary>
    Private Shared Sub SetMarketRanking(ByRef oBulk As clRowObjectsBulk, Datablock As clDataBlock, ByVal oCurrentRow As clRowData)
        Dim strSQL As String
        strSQL = "SELECT Top 5 MD_F114_Ranking = ROW_NUMBER() OVER(ORDER BY MD_F117_Sum DESC)
	, MD_F115_CodeType, MD_F116_MIC, MD_F117_Sum = Convert(Decimal(15,0),MD_F117_Sum)
FROM (SELECT MD_F115_CodeType, MD_F116_MIC, MD_F117_Sum = SUM(MD_F117_Sum)
	FROM AIFM_ML_Meldungen
	INNER JOIN AIFM_MD_MeldungsDetails ON MD_MeldungID = ML_ID AND MD_Owner = ML_Owner
	WHERE ML_MeldungsKopfID = @MeldungsKopfID
		AND IsNull(MD_F117_Sum, 0) > 0
	GROUP BY MD_F115_CodeType, MD_F116_MIC
	) main
ORDER BY MD_F117_Sum DESC"
        For Each oRow As DataRow In Datablock.GetDataEngine.GetDataTableFromQuery(strSQL, True, {DBLayer.NewParameter("MeldungsKopfID", oCurrentRow.Key)}).Rows
            Dim oMIRow As clRowData = Datablock.GetNewRowWithAutocounter(xtbl.MI.Table, xtbl.MI.Table.DefaultOwner)
            oMIRow.SetFieldData("Q5001", oRow("MD_F114_Ranking"))
            oMIRow.SetFieldData("Q5002", oRow("MD_F115_CodeType"))
            ' The SQL has already rounded the sum to a whole number through Decimal(15,0).
            oMIRow.SetFieldData("Q5004", MakeDouble(oRow("MD_F117_Sum")))
            oMIRow.SetFieldData("Q5003", oRow("MD_F116_MIC"))
            oMIRow.SetFieldData("Q5800", "M026-M029")
            oMIRow.SetFieldData("Q56Q3", oCurrentRow.Key)
            oMIRow.SaveBulk(oBulk)
        Next
    End Sub

    ''' <summary>
    ''' Works like SetMarketRanking, but groups positive position values by sub-asset type and
    ''' writes the top five into group M030-M032.
    ''' </summary>
    Private Shared Sub SetInstrumentRating(ByRef oBulk As clRowObjectsBulk, Datablock As clDataBlock, ByVal oCurrentRow As clRowData)
        Dim strSQL As String
        strSQL = "SELECT Top 5 MD_F064_Ranking = ROW_NUMBER() OVER(ORDER BY MD_F076_PositionValue DESC)
	, MD_F065_SubAssetType, MD_F076_PositionValue = Convert(Decimal(15,0), MD_F076_PositionValue)
FROM (SELECT MD_F065_SubAssetType, MD_F076_PositionValue = SUM(MD_F076_PositionValue)
	FROM AIFM_ML_Meldungen
	INNER JOIN AIFM_MD_MeldungsDetails ON MD_MeldungID = ML_ID AND MD_Owner = ML_Owner
	WHERE ML_MeldungsKopfID = @MeldungsKopfID
		AND IsNull(MD_F076_PositionValue, 0) > 0
	GROUP BY MD_F065_SubAssetType
	) main
ORDER BY MD_F076_PositionValue DESC"
        For Each oRow As DataRow In Datablock.GetDataEngine.GetDataTableFromQuery(strSQL, True, {DBLayer.NewParameter("MeldungsKopfID", oCurrentRow.Key)}).Rows
            Dim oMIRow As clRowData = Datablock.GetNewRowWithAutocounter(xtbl.MI.Table, xtbl.MI.Table.DefaultOwner)
            oMIRow.SetFieldData("Q5005", oRow("MD_F064_Ranking"))
            oMIRow.SetFieldData("Q5006", oRow("MD_F065_SubAssetType"))
            oMIRow.SetFieldData("Q5007", MakeDouble(oRow("MD_F076_PositionValue")))
            oMIRow.SetFieldData("Q5800", "M030-M032")
            oMIRow.SetFieldData("Q56Q3", oCurrentRow.Key)
            oMIRow.SaveBulk(oBulk)
        Next
    End Sub

End Class
