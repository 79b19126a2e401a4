' Holds, inside the nested clAIFMD_AIF row class that derives from clRowObjectsBase, a flat set of
' report values: exchange-rate data, net asset values by region, percentages by period bucket,
' collateral amounts, redemption terms and yes/no flags. Each value lives in a private backing
' field exposed through a property whose getter returns it and whose setter stores it with no
' check, conversion or side effect. Each property carries a FieldID attribute with a code from
' Q0018 to Q0101. No property reads another, so values can be set in any order, and the nullable
' types keep unset apart from zero.
Partial Public Class clReportingAIFMD
    Partial Public Class clAIFMD_AIF
        Inherits clRowObjectsBase

        ' ============================================================================================================
        ' ================================================== Page 8 ==================================================
        ' ============================================================================================================

#Region "--------------------------------------- Total Assets Under Management ----------------------------------------"

#Region "-- Regional Geographical Split of NAV --"

        ''' <summary>
        ''' Decimal? so an unset rate stays Nothing rather than 0; with VB nullable arithmetic,
        ''' F050_BCEurFXRate * 1000D yields Nothing while the rate is unset, so a calculation that
        ''' uses it produces no value instead of zero.
        ''' </summary>
        Private _F050_BCEurFXRate As Decimal?
        ''' <summary>
        ''' The FieldID attribute only attaches the code Q0018 as metadata; it runs nothing when the
        ''' property is read or written.
        ''' </summary>
        <FieldID("Q0018")>
        Public Property F050_BCEurFXRate As Decimal?
            Get
                ' The getter returns the backing field directly, as every property in this class
                ' does, so reading never fails and never changes state.
                Return _F050_BCEurFXRate
            End Get
            Set(value As Decimal?)
                ' The setter assigns without validation and raises no event, so any range or
                ' consistency rule has to be enforced by whoever sets the value.
                _F050_BCEurFXRate = value
            End Set
        End Property

        ''' <summary>
        ''' String fields start as Nothing; Nothing and an empty string are stored as distinct
        ''' values, and the text is neither trimmed nor checked against a format.
        ''' </summary>
        Private _F051_BCEurFXRefRateType As String
        <FieldID("Q0019")>
        Public Property F051_BCEurFXRefRateType As String
            Get
                Return _F051_BCEurFXRefRateType
            End Get
            Set(value As String)
                _F051_BCEurFXRefRateType = value
            End Set
        End Property

        ''' <summary>
        ''' Related to the rate type above only by position; the description is stored independently
        ''' and may be set while the type is still Nothing.
        ''' </summary>
        Private _F052_BCEurFXRefRateDescription As String
        <FieldID("Q0020")>
        Public Property F052_BCEurFXRefRateDescription As String
            Get
                Return _F052_BCEurFXRefRateDescription
            End Get
            Set(value As String)
                _F052_BCEurFXRefRateDescription = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike its neighbours this total is Double?, not Decimal?, so it is binary floating
        ''' point: a Decimal assigned here widens to Double and keeps only about 15 to 17
        ''' significant digits, and sums can drift in the last digits, as 0.1 + 0.2 gives
        ''' 0.30000000000000004.
        ''' </summary>
        Private _F053_TotalNAV As Double?
        <FieldID("Q0021")>
        Public Property F053_TotalNAV As Double?
            Get
                Return _F053_TotalNAV
            End Get
            Set(value As Double?)
                _F053_TotalNAV = value
            End Set
        End Property

        ''' <summary>
        ''' The three country fields are independent strings; the same text may appear in more than
        ''' one of them, and a later one may be filled while an earlier one is Nothing.
        ''' </summary>
        Private _F054_1stFundingSourceCountry As String
        <FieldID("Q0022")>
        Public Property F054_1stFundingSourceCountry As String
            Get
                Return _F054_1stFundingSourceCountry
            End Get
            Set(value As String)
                _F054_1stFundingSourceCountry = value
            End Set
        End Property

        Private _F055_2ndFundingSourceCountry As String
        <FieldID("Q0023")>
        Public Property F055_2ndFundingSourceCountry As String
            Get
                Return _F055_2ndFundingSourceCountry
            End Get
            Set(value As String)
                _F055_2ndFundingSourceCountry = value
            End Set
        End Property

        Private _F056_3rdFundingSourceCountry As String
        <FieldID("Q0024")>
        Public Property F056_3rdFundingSourceCountry As String
            Get
                Return _F056_3rdFundingSourceCountry
            End Get
            Set(value As String)
                _F056_3rdFundingSourceCountry = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as free text; no list of permitted values is checked here.
        ''' </summary>
        Private _F057_PredominantAIFType As String
        <FieldID("Q0025")>
        Public Property F057_PredominantAIFType As String
            Get
                Return _F057_PredominantAIFType
            End Get
            Set(value As String)
                _F057_PredominantAIFType = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Decimal? lets an unreported value stay Nothing; the setter accepts fractional and
        ''' negative numbers as given.
        ''' </summary>
        Private _F062_TransactionsHFT As Decimal?
        <FieldID("Q0026")>
        Public Property F062_TransactionsHFT As Decimal?
            Get
                Return _F062_TransactionsHFT
            End Get
            Set(value As Decimal?)
                _F062_TransactionsHFT = value
            End Set
        End Property

        ''' <summary>
        ''' A Decimal? value kept apart from F062_TransactionsHFT above; neither is computed from
        ''' the other.
        ''' </summary>
        Private _F063_MVofBuysSellsHFT As Decimal?
        <FieldID("Q0027")>
        Public Property F063_MVofBuysSellsHFT As Decimal?
            Get
                Return _F063_MVofBuysSellsHFT
            End Get
            Set(value As Decimal?)
                _F063_MVofBuysSellsHFT = value
            End Set
        End Property

#Region "-- Geographical Distribution of Investments for Investment Strategy --"

        ''' <summary>
        ''' The fields in this region are plain Decimal, not Decimal?, so a new instance reads 0 for
        ''' each, and an unset value cannot be told apart from an explicit 0 by reading the
        ''' property.
        ''' </summary>
        Private _F078_AfricaNAV As Decimal
        <FieldID("Q0028")>
        Public Property F078_AfricaNAV As Decimal
            Get
                Return _F078_AfricaNAV
            End Get
            Set(value As Decimal)
                _F078_AfricaNAV = value
            End Set
        End Property

        Private _F079_AsiaPacificNAV As Decimal
        <FieldID("Q0029")>
        Public Property F079_AsiaPacificNAV As Decimal
            Get
                Return _F079_AsiaPacificNAV
            End Get
            Set(value As Decimal)
                _F079_AsiaPacificNAV = value
            End Set
        End Property

        Private _F080_EuropeNAV As Decimal
        <FieldID("Q0030")>
        Public Property F080_EuropeNAV As Decimal
            Get
                Return _F080_EuropeNAV
            End Get
            Set(value As Decimal)
                _F080_EuropeNAV = value
            End Set
        End Property

        ''' <summary>
        ''' F081_EuropeEEANAV is a separate field from F080_EuropeNAV; setting one leaves the other
        ''' unchanged, and no rule here relates their sizes.
        ''' </summary>
        Private _F081_EuropeEEANAV As Decimal
        <FieldID("Q0031")>
        Public Property F081_EuropeEEANAV As Decimal
            Get
                Return _F081_EuropeEEANAV
            End Get
            Set(value As Decimal)
                _F081_EuropeEEANAV = value
            End Set
        End Property

        Private _F082_MiddleEastNAV As Decimal
        <FieldID("Q0032")>
        Public Property F082_MiddleEastNAV As Decimal
            Get
                Return _F082_MiddleEastNAV
            End Get
            Set(value As Decimal)
                _F082_MiddleEastNAV = value
            End Set
        End Property

        Private _F083_NorthAmericaNAV As Decimal
        <FieldID("Q0033")>
        Public Property F083_NorthAmericaNAV As Decimal
            Get
                Return _F083_NorthAmericaNAV
            End Get
            Set(value As Decimal)
                _F083_NorthAmericaNAV = value
            End Set
        End Property

        Private _F084_SouthAmericaNAV As Decimal
        <FieldID("Q0034")>
        Public Property F084_SouthAmericaNAV As Decimal
            Get
                Return _F084_SouthAmericaNAV
            End Get
            Set(value As Decimal)
                _F084_SouthAmericaNAV = value
            End Set
        End Property

        ''' <summary>
        ''' Last NAV field of the region set; like the rest it defaults to 0 and takes any Decimal.
        ''' </summary>
        Private _F085_SupraNationalNAV As Decimal
        <FieldID("Q0035")>
        Public Property F085_SupraNationalNAV As Decimal
            Get
                Return _F085_SupraNationalNAV
            End Get
            Set(value As Decimal)
                _F085_SupraNationalNAV = value
            End Set
        End Property

        ''' <summary>
        ''' The AuM value fields repeat the regions of the NAV fields above by name, but each is
        ''' stored separately and no property derives one from the other.
        ''' </summary>
        Private _F086_AfricaAuMValue As Decimal
        <FieldID("Q0036")>
        Public Property F086_AfricaAuMValue As Decimal
            Get
                Return _F086_AfricaAuMValue
            End Get
            Set(value As Decimal)
                _F086_AfricaAuMValue = value
            End Set
        End Property

        Private _F087_AsiaPacificAuMValue As Decimal
        <FieldID("Q0037")>
        Public Property F087_AsiaPacificAuMValue As Decimal
            Get
                Return _F087_AsiaPacificAuMValue
            End Get
            Set(value As Decimal)
                _F087_AsiaPacificAuMValue = value
            End Set
        End Property

        Private _F088_EuropeAuMValue As Decimal
        <FieldID("Q0038")>
        Public Property F088_EuropeAuMValue As Decimal
            Get
                Return _F088_EuropeAuMValue
            End Get
            Set(value As Decimal)
                _F088_EuropeAuMValue = value
            End Set
        End Property

        ''' <summary>
        ''' The property is named F089_EuropeEAAAuMValue as written, and code that binds to it by
        ''' name must use that exact spelling.
        ''' </summary>
        Private _F089_EuropeEAAAuMValue As Decimal
        <FieldID("Q0039")>
        Public Property F089_EuropeEAAAuMValue As Decimal
            Get
                Return _F089_EuropeEAAAuMValue
            End Get
            Set(value As Decimal)
                _F089_EuropeEAAAuMValue = value
            End Set
        End Property

        Private _F090_MiddleEastAuMValue As Decimal
        <FieldID("Q0040")>
        Public Property F090_MiddleEastAuMValue As Decimal
            Get
                Return _F090_MiddleEastAuMValue
            End Get
            Set(value As Decimal)
                _F090_MiddleEastAuMValue = value
            End Set
        End Property

        Private _F091_NorthAmericaAuMValue As Decimal
        <FieldID("Q0041")>
        Public Property F091_NorthAmericaAuMValue As Decimal
            Get
                Return _F091_NorthAmericaAuMValue
            End Get
            Set(value As Decimal)
                _F091_NorthAmericaAuMValue = value
            End Set
        End Property

        Private _F092_SouthAmericaAuMValue As Decimal
        <FieldID("Q0042")>
        Public Property F092_SouthAmericaAuMValue As Decimal
            Get
                Return _F092_SouthAmericaAuMValue
            End Get
            Set(value As Decimal)
                _F092_SouthAmericaAuMValue = value
            End Set
        End Property

        ''' <summary>
        ''' Last AuM field of the region set; no property in this class sums the region values, so a
        ''' total has to be built from the individual fields.
        ''' </summary>
        Private _F093_SupraNationalAuMValue As Decimal
        <FieldID("Q0043")>
        Public Property F093_SupraNationalAuMValue As Decimal
            Get
                Return _F093_SupraNationalAuMValue
            End Get
            Set(value As Decimal)
                _F093_SupraNationalAuMValue = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Holds a type as text; no set of values is enforced.
        ''' </summary>
        Private _F113_PositionSizeType As String
        <FieldID("Q0044")>
        Public Property F113_PositionSizeType As String
            Get
                Return _F113_PositionSizeType
            End Get
            Set(value As String)
                _F113_PositionSizeType = value
            End Set
        End Property

        ''' <summary>
        ''' Non-nullable Decimal, so it defaults to 0; the setter does not limit it to a percentage
        ''' range, and 150 or -5 are stored unchanged.
        ''' </summary>
        Private _F118_BeneficiallyOwnedPerc As Decimal
        <FieldID("Q0045")>
        Public Property F118_BeneficiallyOwnedPerc As Decimal
            Get
                Return _F118_BeneficiallyOwnedPerc
            End Get
            Set(value As Decimal)
                _F118_BeneficiallyOwnedPerc = value
            End Set
        End Property

#Region "-- Main categories of assets in which the AIF is currently invested --"

        ''' <summary>
        ''' The two investor-category percentages are plain Decimal and start at 0; they are set
        ''' independently and nothing here relates one to the other.
        ''' </summary>
        Private _F119_ICPercProClients As Decimal
        <FieldID("Q0046")>
        Public Property F119_ICPercProClients As Decimal
            Get
                Return _F119_ICPercProClients
            End Get
            Set(value As Decimal)
                _F119_ICPercProClients = value
            End Set
        End Property

        Private _F120_ICPercRetailInvestors As Decimal
        <FieldID("Q0047")>
        Public Property F120_ICPercRetailInvestors As Decimal
            Get
                Return _F120_ICPercRetailInvestors
            End Get
            Set(value As Decimal)
                _F120_ICPercRetailInvestors = value
            End Set
        End Property

        ''' <summary>
        ''' Decimal?, unlike the two fields before it, so this one can be left unset as Nothing.
        ''' </summary>
        Private _F137_ExpectedInvestReturnPA As Decimal?
        <FieldID("Q0048")>
        Public Property F137_ExpectedInvestReturnPA As Decimal?
            Get
                Return _F137_ExpectedInvestReturnPA
            End Get
            Set(value As Decimal?)
                _F137_ExpectedInvestReturnPA = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' The percentage fields from here on are Decimal?, and each is independent: setting
        ''' F148_PercMVSecuritiesOnRE does not adjust F149_PercMVSecuritiesOnOTC.
        ''' </summary>
        Private _F148_PercMVSecuritiesOnRE As Decimal?
        <FieldID("Q0049")>
        Public Property F148_PercMVSecuritiesOnRE As Decimal?
            Get
                Return _F148_PercMVSecuritiesOnRE
            End Get
            Set(value As Decimal?)
                _F148_PercMVSecuritiesOnRE = value
            End Set
        End Property

        Private _F149_PercMVSecuritiesOnOTC As Decimal?
        <FieldID("Q0050")>
        Public Property F149_PercMVSecuritiesOnOTC As Decimal?
            Get
                Return _F149_PercMVSecuritiesOnOTC
            End Get
            Set(value As Decimal?)
                _F149_PercMVSecuritiesOnOTC = value
            End Set
        End Property

        ''' <summary>
        ''' The two derivatives percentages are stored on their own; neither is calculated from the
        ''' securities percentages above.
        ''' </summary>
        Private _F150_PercTVDerivatesOnRE As Decimal?
        <FieldID("Q0051")>
        Public Property F150_PercTVDerivatesOnRE As Decimal?
            Get
                Return _F150_PercTVDerivatesOnRE
            End Get
            Set(value As Decimal?)
                _F150_PercTVDerivatesOnRE = value
            End Set
        End Property

        Private _F151_PercTVDerivatesOnOTC As Decimal?
        <FieldID("Q0052")>
        Public Property F151_PercTVDerivatesOnOTC As Decimal?
            Get
                Return _F151_PercTVDerivatesOnOTC
            End Get
            Set(value As Decimal?)
                _F151_PercTVDerivatesOnOTC = value
            End Set
        End Property

        ''' <summary>
        ''' F152_PercTVDerivatesClearedCCP and F153_PercTVDerivatesClearedBi are separate fields,
        ''' and neither is computed from the other.
        ''' </summary>
        Private _F152_PercTVDerivatesClearedCCP As Decimal?
        <FieldID("Q0053")>
        Public Property F152_PercTVDerivatesClearedCCP As Decimal?
            Get
                Return _F152_PercTVDerivatesClearedCCP
            End Get
            Set(value As Decimal?)
                _F152_PercTVDerivatesClearedCCP = value
            End Set
        End Property

        Private _F153_PercTVDerivatesClearedBi As Decimal?
        <FieldID("Q0054")>
        Public Property F153_PercTVDerivatesClearedBi As Decimal?
            Get
                Return _F153_PercTVDerivatesClearedBi
            End Get
            Set(value As Decimal?)
                _F153_PercTVDerivatesClearedBi = value
            End Set
        End Property

        ''' <summary>
        ''' The three repo percentages are separate Decimal? fields, and this class has no combined
        ''' total property for them.
        ''' </summary>
        Private _F154_PercMVReposTradesClearedCCP As Decimal?
        <FieldID("Q0055")>
        Public Property F154_PercMVReposTradesClearedCCP As Decimal?
            Get
                Return _F154_PercMVReposTradesClearedCCP
            End Get
            Set(value As Decimal?)
                _F154_PercMVReposTradesClearedCCP = value
            End Set
        End Property

        Private _F155_PercMVReposTradesClearedBi As Decimal?
        <FieldID("Q0056")>
        Public Property F155_PercMVReposTradesClearedBi As Decimal?
            Get
                Return _F155_PercMVReposTradesClearedBi
            End Get
            Set(value As Decimal?)
                _F155_PercMVReposTradesClearedBi = value
            End Set
        End Property

        Private _F156_PercMVReposTradesClearedTri As Decimal?
        <FieldID("Q0057")>
        Public Property F156_PercMVReposTradesClearedTri As Decimal?
            Get
                Return _F156_PercMVReposTradesClearedTri
            End Get
            Set(value As Decimal?)
                _F156_PercMVReposTradesClearedTri = value
            End Set
        End Property

        ''' <summary>
        ''' Collateral amounts are Decimal?, so Nothing and 0 stay distinct and a reader can tell a
        ''' zero amount from one never given.
        ''' </summary>
        Private _F157_CollateralCash As Decimal?
        <FieldID("Q0058")>
        Public Property F157_CollateralCash As Decimal?
            Get
                Return _F157_CollateralCash
            End Get
            Set(value As Decimal?)
                _F157_CollateralCash = value
            End Set
        End Property

        Private _F158_CollateralSecurities As Decimal?
        <FieldID("Q0059")>
        Public Property F158_CollateralSecurities As Decimal?
            Get
                Return _F158_CollateralSecurities
            End Get
            Set(value As Decimal?)
                _F158_CollateralSecurities = value
            End Set
        End Property

        ''' <summary>
        ''' Third collateral amount, independent of the cash and securities amounts.
        ''' </summary>
        Private _F159_OtherCollateral As Decimal?
        <FieldID("Q0060")>
        Public Property F159_OtherCollateral As Decimal?
            Get
                Return _F159_OtherCollateral
            End Get
            Set(value As Decimal?)
                _F159_OtherCollateral = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean, not Boolean?, so a new instance reads False and an unset flag looks the same as
        ''' an explicit False.
        ''' </summary>
        Private _F172_DirectClearingFlag As Boolean
        <FieldID("Q0061")>
        Public Property F172_DirectClearingFlag As Boolean
            Get
                Return _F172_DirectClearingFlag
            End Get
            Set(value As Boolean)
                _F172_DirectClearingFlag = value
            End Set
        End Property

#End Region

#Region "--------------------------------- Portfolio and Leverage Information -----------------------------------------"

#Region "-- Portfolio liquidity profile --"

        ''' <summary>
        ''' First of seven period-bucket percentages; the ranges appear only in the property names,
        ''' and the class stores each bucket independently without checking them against each other.
        ''' </summary>
        Private _F178_PercPortLiqui0to1 As Decimal?
        <FieldID("Q0062")>
        Public Property F178_PercPortLiqui0to1 As Decimal?
            Get
                Return _F178_PercPortLiqui0to1
            End Get
            Set(value As Decimal?)
                _F178_PercPortLiqui0to1 = value
            End Set
        End Property

        Private _F179_PercPortLiqui2to7 As Decimal?
        <FieldID("Q0063")>
        Public Property F179_PercPortLiqui2to7 As Decimal?
            Get
                Return _F179_PercPortLiqui2to7
            End Get
            Set(value As Decimal?)
                _F179_PercPortLiqui2to7 = value
            End Set
        End Property

        Private _F180_PercPortLiqui8to30 As Decimal?
        <FieldID("Q0064")>
        Public Property F180_PercPortLiqui8to30 As Decimal?
            Get
                Return _F180_PercPortLiqui8to30
            End Get
            Set(value As Decimal?)
                _F180_PercPortLiqui8to30 = value
            End Set
        End Property

        Private _F181_PercPortLiqui31to90 As Decimal?
        <FieldID("Q0065")>
        Public Property F181_PercPortLiqui31to90 As Decimal?
            Get
                Return _F181_PercPortLiqui31to90
            End Get
            Set(value As Decimal?)
                _F181_PercPortLiqui31to90 = value
            End Set
        End Property

        Private _F182_PercPortLiqui91to180 As Decimal?
        <FieldID("Q0066")>
        Public Property F182_PercPortLiqui91to180 As Decimal?
            Get
                Return _F182_PercPortLiqui91to180
            End Get
            Set(value As Decimal?)
                _F182_PercPortLiqui91to180 = value
            End Set
        End Property

        Private _F183_PercPortLiqui181to365 As Decimal?
        <FieldID("Q0067")>
        Public Property F183_PercPortLiqui181to365 As Decimal?
            Get
                Return _F183_PercPortLiqui181to365
            End Get
            Set(value As Decimal?)
                _F183_PercPortLiqui181to365 = value
            End Set
        End Property

        ''' <summary>
        ''' Last bucket of the portfolio series; like the others it accepts Nothing.
        ''' </summary>
        Private _F184_PercPortLiquiOver365 As Decimal?
        <FieldID("Q0068")>
        Public Property F184_PercPortLiquiOver365 As Decimal?
            Get
                Return _F184_PercPortLiquiOver365
            End Get
            Set(value As Decimal?)
                _F184_PercPortLiquiOver365 = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' A single Decimal? amount placed between the portfolio and investor bucket series; no
        ''' code links it to either series.
        ''' </summary>
        Private _F185_UnencumberedCash As Decimal?
        <FieldID("Q0069")>
        Public Property F185_UnencumberedCash As Decimal?
            Get
                Return _F185_UnencumberedCash
            End Get
            Set(value As Decimal?)
                _F185_UnencumberedCash = value
            End Set
        End Property

#Region "-- Percentage of investor liquidity per range --"

        ''' <summary>
        ''' The investor buckets follow the same seven ranges as the portfolio buckets by name, but
        ''' the two series share no code, so changing one does not touch the other.
        ''' </summary>
        Private _F186_PercInvestLiqui0to1 As Decimal?
        <FieldID("Q0070")>
        Public Property F186_PercInvestLiqui0to1 As Decimal?
            Get
                Return _F186_PercInvestLiqui0to1
            End Get
            Set(value As Decimal?)
                _F186_PercInvestLiqui0to1 = value
            End Set
        End Property

        Private _F187_PercInvestLiqui2to7 As Decimal?
        <FieldID("Q0071")>
        Public Property F187_PercInvestLiqui2to7 As Decimal?
            Get
                Return _F187_PercInvestLiqui2to7
            End Get
            Set(value As Decimal?)
                _F187_PercInvestLiqui2to7 = value
            End Set
        End Property

        Private _F188_PercInvestLiqui8to30 As Decimal?
        <FieldID("Q0072")>
        Public Property F188_PercInvestLiqui8to30 As Decimal?
            Get
                Return _F188_PercInvestLiqui8to30
            End Get
            Set(value As Decimal?)
                _F188_PercInvestLiqui8to30 = value
            End Set
        End Property

        Private _F189_PercInvestLiqui31to90 As Decimal?
        <FieldID("Q0073")>
        Public Property F189_PercInvestLiqui31to90 As Decimal?
            Get
                Return _F189_PercInvestLiqui31to90
            End Get
            Set(value As Decimal?)
                _F189_PercInvestLiqui31to90 = value
            End Set
        End Property

        Private _F190_PercInvestLiqui91to180 As Decimal?
        <FieldID("Q0074")>
        Public Property F190_PercInvestLiqui91to180 As Decimal?
            Get
                Return _F190_PercInvestLiqui91to180
            End Get
            Set(value As Decimal?)
                _F190_PercInvestLiqui91to180 = value
            End Set
        End Property

        Private _F191_PercInvestLiqui181to365 As Decimal?
        <FieldID("Q0075")>
        Public Property F191_PercInvestLiqui181to365 As Decimal?
            Get
                Return _F191_PercInvestLiqui181to365
            End Get
            Set(value As Decimal?)
                _F191_PercInvestLiqui181to365 = value
            End Set
        End Property

        ''' <summary>
        ''' Last investor bucket; its range is open-ended by name only.
        ''' </summary>
        Private _F192_PercInvestLiquiOver365 As Decimal?
        <FieldID("Q0076")>
        Public Property F192_PercInvestLiquiOver365 As Decimal?
            Get
                Return _F192_PercInvestLiquiOver365
            End Get
            Set(value As Decimal?)
                _F192_PercInvestLiquiOver365 = value
            End Set
        End Property

#End Region

#Region "-- Withdrawal and Redemption of investors --"

        ''' <summary>
        ''' Boolean flag defaulting to False; the frequency and period fields that follow are
        ''' neither cleared nor required when it changes.
        ''' </summary>
        Private _F193_WithdrawalRedemptionFlag As Boolean
        <FieldID("Q0077")>
        Public Property F193_WithdrawalRedemptionFlag As Boolean
            Get
                Return _F193_WithdrawalRedemptionFlag
            End Get
            Set(value As Boolean)
                _F193_WithdrawalRedemptionFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Frequency is free text, stored as given.
        ''' </summary>
        Private _F194_Frequency As String
        <FieldID("Q0078")>
        Public Property F194_Frequency As String
            Get
                Return _F194_Frequency
            End Get
            Set(value As String)
                _F194_Frequency = value
            End Set
        End Property

        ''' <summary>
        ''' Int32? holds whole numbers from -2,147,483,648 to 2,147,483,647, or Nothing; no unit is
        ''' stored with the number, so its meaning depends on the caller.
        ''' </summary>
        Private _F195_NoticePeriod As Int32?
        <FieldID("Q0079")>
        Public Property F195_NoticePeriod As Int32?
            Get
                Return _F195_NoticePeriod
            End Get
            Set(value As Int32?)
                _F195_NoticePeriod = value
            End Set
        End Property

        ''' <summary>
        ''' Same Int32? shape as the notice period, with Nothing meaning not set.
        ''' </summary>
        Private _F196_LockUpPeriod As Int32?
        <FieldID("Q0080")>
        Public Property F196_LockUpPeriod As Int32?
            Get
                Return _F196_LockUpPeriod
            End Get
            Set(value As Int32?)
                _F196_LockUpPeriod = value
            End Set
        End Property

#End Region

#Region "-- Other arrangements --"

        ''' <summary>
        ''' The percentages under other arrangements are each Decimal?; the total field below is
        ''' stored on its own, not summed from them.
        ''' </summary>
        Private _F197_SidePocketPerc As Decimal?
        <FieldID("Q0081")>
        Public Property F197_SidePocketPerc As Decimal?
            Get
                Return _F197_SidePocketPerc
            End Get
            Set(value As Decimal?)
                _F197_SidePocketPerc = value
            End Set
        End Property

        Private _F198_GatesPerc As Decimal?
        <FieldID("Q0082")>
        Public Property F198_GatesPerc As Decimal?
            Get
                Return _F198_GatesPerc
            End Get
            Set(value As Decimal?)
                _F198_GatesPerc = value
            End Set
        End Property

        Private _F199_DealingSuspensionPerc As Decimal?
        <FieldID("Q0083")>
        Public Property F199_DealingSuspensionPerc As Decimal?
            Get
                Return _F199_DealingSuspensionPerc
            End Get
            Set(value As Decimal?)
                _F199_DealingSuspensionPerc = value
            End Set
        End Property

        ''' <summary>
        ''' Describes the other arrangement as text; its percentage is held in the next field.
        ''' </summary>
        Private _F200_OtherArrangementType As String
        <FieldID("Q0084")>
        Public Property F200_OtherArrangementType As String
            Get
                Return _F200_OtherArrangementType
            End Get
            Set(value As String)
                _F200_OtherArrangementType = value
            End Set
        End Property

        Private _F201_OtherArrangementPerc As Decimal?
        <FieldID("Q0085")>
        Public Property F201_OtherArrangementPerc As Decimal?
            Get
                Return _F201_OtherArrangementPerc
            End Get
            Set(value As Decimal?)
                _F201_OtherArrangementPerc = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the value last set, never a sum of F197 through F201, so after
        ''' setting F197 to 10 and F198 to 5 this still reads Nothing until it is set itself.
        ''' </summary>
        Private _F202_TotalArrangementPerc As Decimal?
        <FieldID("Q0086")>
        Public Property F202_TotalArrangementPerc As Decimal?
            Get
                Return _F202_TotalArrangementPerc
            End Get
            Set(value As Decimal?)
                _F202_TotalArrangementPerc = value
            End Set
        End Property

#End Region

#Region "-- Preferential treatment --"

        ''' <summary>
        ''' The preferential-treatment flags are five independent Booleans defaulting to False;
        ''' setting a detail flag does not set F203_InvestorPTF, and clearing F203 does not clear
        ''' the details.
        ''' </summary>
        Private _F203_InvestorPTF As Boolean
        <FieldID("Q0087")>
        Public Property F203_InvestorPTF As Boolean
            Get
                Return _F203_InvestorPTF
            End Get
            Set(value As Boolean)
                _F203_InvestorPTF = value
            End Set
        End Property

        Private _F204_DisclosureTermsPTF As Boolean
        <FieldID("Q0088")>
        Public Property F204_DisclosureTermsPTF As Boolean
            Get
                Return _F204_DisclosureTermsPTF
            End Get
            Set(value As Boolean)
                _F204_DisclosureTermsPTF = value
            End Set
        End Property

        Private _F205_LiquidityTermsPTF As Boolean
        <FieldID("Q0089")>
        Public Property F205_LiquidityTermsPTF As Boolean
            Get
                Return _F205_LiquidityTermsPTF
            End Get
            Set(value As Boolean)
                _F205_LiquidityTermsPTF = value
            End Set
        End Property

        Private _F206_FreeTermsPTF As Boolean
        <FieldID("Q0090")>
        Public Property F206_FreeTermsPTF As Boolean
            Get
                Return _F206_FreeTermsPTF
            End Get
            Set(value As Boolean)
                _F206_FreeTermsPTF = value
            End Set
        End Property

        ''' <summary>
        ''' Last of the five flags; like the others it reads False until set.
        ''' </summary>
        Private _F207_OtherTermsPTF As Boolean
        <FieldID("Q0091")>
        Public Property F207_OtherTermsPTF As Boolean
            Get
                Return _F207_OtherTermsPTF
            End Get
            Set(value As Boolean)
                _F207_OtherTermsPTF = value
            End Set
        End Property

#End Region

#End Region

#Region "----------------------------------- Percentage of Portfolio Financed by Borrowing --------------------------------------"
#Region "-- Available financing --"

        ''' <summary>
        ''' Decimal? amount; the seven percentages that follow are stored separately and are not
        ''' derived from it.
        ''' </summary>
        Private _F210_AvailableFinancing As Decimal?
        <FieldID("Q0092")>
        Public Property F210_AvailableFinancing As Decimal?
            Get
                Return _F210_AvailableFinancing
            End Get
            Set(value As Decimal?)
                _F210_AvailableFinancing = value
            End Set
        End Property

        ''' <summary>
        ''' The financing buckets repeat the seven ranges of the liquidity series by name; each is
        ''' independent and accepts Nothing, negatives or values above 100.
        ''' </summary>
        Private _F211_PercFinancing0to1 As Decimal?
        <FieldID("Q0093")>
        Public Property F211_PercFinancing0to1 As Decimal?
            Get
                Return _F211_PercFinancing0to1
            End Get
            Set(value As Decimal?)
                _F211_PercFinancing0to1 = value
            End Set
        End Property

        Private _F212_PercFinancing2to7 As Decimal?
        <FieldID("Q0094")>
        Public Property F212_PercFinancing2to7 As Decimal?
            Get
                Return _F212_PercFinancing2to7
            End Get
            Set(value As Decimal?)
                _F212_PercFinancing2to7 = value
            End Set
        End Property

        Private _F213_PercFinancing8to30 As Decimal?
        <FieldID("Q0095")>
        Public Property F213_PercFinancing8to30 As Decimal?
            Get
                Return _F213_PercFinancing8to30
            End Get
            Set(value As Decimal?)
                _F213_PercFinancing8to30 = value
            End Set
        End Property

        Private _F214_PercFinancing31to90 As Decimal?
        <FieldID("Q0096")>
        Public Property F214_PercFinancing31to90 As Decimal?
            Get
                Return _F214_PercFinancing31to90
            End Get
            Set(value As Decimal?)
                _F214_PercFinancing31to90 = value
            End Set
        End Property

        Private _F215_PercFinancing91to180 As Decimal?
        <FieldID("Q0097")>
        Public Property F215_PercFinancing91to180 As Decimal?
            Get
                Return _F215_PercFinancing91to180
            End Get
            Set(value As Decimal?)
                _F215_PercFinancing91to180 = value
            End Set
        End Property

        Private _F216_PercFinancing181to365 As Decimal?
        <FieldID("Q0098")>
        Public Property F216_PercFinancing181to365 As Decimal?
            Get
                Return _F216_PercFinancing181to365
            End Get
            Set(value As Decimal?)
                _F216_PercFinancing181to365 = value
            End Set
        End Property

        ''' <summary>
        ''' Last financing bucket; it accepts Nothing like the rest of the series.
        ''' </summary>
        Private _F217_PercFinancingOver365 As Decimal?
        <FieldID("Q0099")>
        Public Property F217_PercFinancingOver365 As Decimal?
            Get
                Return _F217_PercFinancingOver365
            End Get
            Set(value As Decimal?)
                _F217_PercFinancingOver365 = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Its FieldID is Q0101; lookups by code must use that exact string, since the attribute
        ''' codes are set by hand and are not derived from the order of the properties.
        ''' </summary>
        Private _F218_OpenPositionsTotal As Decimal?
        <FieldID("Q0101")>
        Public Property F218_OpenPositionsTotal As Decimal?
            Get
                Return _F218_OpenPositionsTotal
            End Get
            Set(value As Decimal?)
                _F218_OpenPositionsTotal = value
            End Set
        End Property

#End Region

    End Class
End Class
