' Holds one detail row of AIF report data as typed properties, each tagged with a FieldID
' attribute carrying a code from Q4017 upward. The class is nested in clReportingAIFMD and derives
' from clRowObjectsBase, so anything that handles rows through that base works with these
' properties. There is no logic: values are only stored and returned, and each field's code is the
' attribute string, not the property name or its F-number prefix.
Imports eAgentur.Net

Partial Public Class clReportingAIFMD

    Partial Public Class clAIFMD_AIF_Details
        Inherits clRowObjectsBase

        ''' <summary>
        ''' A non-nullable Boolean has no absent state, so an unset row reads False where the
        ''' Nullable properties read Nothing. F161 and F167 behave the same way.
        ''' </summary>
        <FieldID("Q4017")> Public Property F059_PrimaryStrategy As Boolean
        ''' <summary>
        ''' A Nullable(Of Integer) starts as Nothing, which keeps a missing figure distinct from
        ''' zero. Reading .Value without checking HasValue throws InvalidOperationException.
        ''' </summary>
        <FieldID("Q4018")> Public Property F060_InvestStrategyNAV As System.Nullable(Of Integer)
        <FieldID("Q4019")> Public Property F061_OtherStrategyType As String
        ''' <summary>
        ''' Each ranking field (F064, F094, F103, F114, F160, F166, F173) is a Nullable Integer, so
        ''' an unranked row holds Nothing rather than 0.
        ''' </summary>
        <FieldID("Q4020")> Public Property F064_Ranking As System.Nullable(Of Integer)
        <FieldID("Q4021")> Public Property F065_SubAssetType As String
        <FieldID("Q4022")> Public Property F066_InstrumentCodeType As String
        <FieldID("Q4023")> Public Property F067_InstrumentName As String
        <FieldID("Q4024")> Public Property F068_ISIN As String
        <FieldID("Q4025")> Public Property F069_ExchangeCode As String
        <FieldID("Q4026")> Public Property F070_ExchangeProductCode As String
        <FieldID("Q4027")> Public Property F071_DerivativeType As String
        <FieldID("Q4028")> Public Property F072_PutCallIndentifier As String
        ''' <summary>
        ''' A plain Date that is never assigned holds Date.MinValue rather than an empty value. Code
        ''' that treats this date as blank must test for that value explicitly.
        ''' </summary>
        <FieldID("Q4029")> Public Property F073_EzpiryDeliveryPromptDate As Date
        <FieldID("Q4030")> Public Property F074_StrikePrice As System.Nullable(Of Decimal)
        <FieldID("Q4031")> Public Property F075_PositionType As String
        <FieldID("Q4032")> Public Property F076_PositionValue As System.Nullable(Of Decimal)
        <FieldID("Q4033")> Public Property F077_ShortPositionHedging As System.Nullable(Of Decimal)
        <FieldID("Q4034")> Public Property F094_Ranking As System.Nullable(Of Integer)
        <FieldID("Q4035")> Public Property F095_MacroAssetType As String
        <FieldID("Q4036")> Public Property F096_SubAssetType As String
        <FieldID("Q4037")> Public Property F097_PositionType As String
        <FieldID("Q4038")> Public Property F098_SumValue As System.Nullable(Of Decimal)
        <FieldID("Q4039")> Public Property F099_SumValuePerc As System.Nullable(Of Decimal)
        <FieldID("Q4040")> Public Property F100_CounterpartyName As String
        <FieldID("Q4041")> Public Property F101_CounterpartyLEI As String
        <FieldID("Q4042")> Public Property F102_CounterpartyBIC As String
        <FieldID("Q4043")> Public Property F103_Ranking As System.Nullable(Of Integer)
        <FieldID("Q4044")> Public Property F104_AssetTypeCode As String
        <FieldID("Q4045")> Public Property F105_PositionType As String
        <FieldID("Q4046")> Public Property F106_MarketCodeType As String
        <FieldID("Q4047")> Public Property F107_MarketCode As String
        <FieldID("Q4048")> Public Property F108_AssetSum As System.Nullable(Of Decimal)
        <FieldID("Q4049")> Public Property F109_AssetSumPerc As System.Nullable(Of Decimal)
        <FieldID("Q4050")> Public Property F110_CounterpartyName As String
        <FieldID("Q4051")> Public Property F111_CounterpartyLEI As String
        <FieldID("Q4052")> Public Property F112_CounterpartyBIC As String
        <FieldID("Q4053")> Public Property F114_Ranking As System.Nullable(Of Integer)
        <FieldID("Q4054")> Public Property F115_CodeType As String
        <FieldID("Q4055")> Public Property F116_MIC As String
        ''' <summary>
        ''' This field uses Double where neighbouring amounts use Decimal, so it stores binary
        ''' floating point. For example, 0.1 + 0.2 held here is not exactly 0.3, and converting to
        ''' or from the Decimal fields can round.
        ''' </summary>
        <FieldID("Q4056")> Public Property F117_Sum As System.Nullable(Of Double)
        <FieldID("Q4057")> Public Property F121_SubAssetTypeCode As String
        <FieldID("Q4058")> Public Property F122_GrossValue As System.Nullable(Of Decimal)
        <FieldID("Q4059")> Public Property F123_LongValue As System.Nullable(Of Decimal)
        <FieldID("Q4060")> Public Property F124_ShortValue As System.Nullable(Of Decimal)
        <FieldID("Q4061")> Public Property F125_SubAssetTypeCode As String
        <FieldID("Q4062")> Public Property F126_MarketValue As System.Nullable(Of Decimal)
        <FieldID("Q4063")> Public Property F127_NotionalValue As System.Nullable(Of Decimal)
        <FieldID("Q4064")> Public Property F128_ExposureCurrency As String
        <FieldID("Q4065")> Public Property F129_LongPosValue As System.Nullable(Of Decimal)
        <FieldID("Q4066")> Public Property F130_ShortPosValue As System.Nullable(Of Decimal)
        <FieldID("Q4067")> Public Property F131_CompanyName As String
        <FieldID("Q4068")> Public Property F132_CompanyLEI As String
        <FieldID("Q4069")> Public Property F133_CompanyBIC As String
        <FieldID("Q4070")> Public Property F134_TransactionType As String
        <FieldID("Q4071")> Public Property F135_OtherTransacTypeDesc As String
        <FieldID("Q4072")> Public Property F136_VotingRightsPerc As System.Nullable(Of Decimal)
        <FieldID("Q4073")> Public Property F138_RiskMeasureType As String
        <FieldID("Q4074")> Public Property F139_RiskMeasureValue As System.Nullable(Of Decimal)
        <FieldID("Q4075")> Public Property F140_RMVBucketUnder5 As System.Nullable(Of Decimal)
        <FieldID("Q4076")> Public Property F141_RMVBucket5to15 As System.Nullable(Of Decimal)
        <FieldID("Q4077")> Public Property F142_RMVBucketOver15 As System.Nullable(Of Decimal)
        <FieldID("Q4078")> Public Property F143_RMVVegaExAtMarket As System.Nullable(Of Decimal)
        <FieldID("Q4079")> Public Property F144_RMVVegaExUnderMarket As System.Nullable(Of Decimal)
        <FieldID("Q4080")> Public Property F145_RMVVegaExOverMarket As System.Nullable(Of Decimal)
        <FieldID("Q4081")> Public Property F302_VARValue As System.Nullable(Of Decimal)
        <FieldID("Q4082")> Public Property F146_VARCalcCodeType As String
        <FieldID("Q4083")> Public Property F147_RiskMeasureDesc As String
        ''' <summary>
        ''' F160 to F165 and F166 to F171 form two groups with the same shape: a ranking, a Boolean
        ''' flag, a name, an LEI, a BIC and a NAV percentage. Changing the types in one group
        ''' without the other makes them diverge.
        ''' </summary>
        <FieldID("Q4084")> Public Property F160_RankingAIFtoCP As System.Nullable(Of Integer)
        <FieldID("Q4085")> Public Property F161_CPExposureFlag As Boolean
        <FieldID("Q4086")> Public Property F162_CPName As String
        <FieldID("Q4087")> Public Property F163_CPLEI As String
        <FieldID("Q4088")> Public Property F164_CPBIC As String
        <FieldID("Q4089")> Public Property F165_NAVPercExposureVal As System.Nullable(Of Decimal)
        <FieldID("Q4090")> Public Property F166_RankingCPtoAIF As System.Nullable(Of Integer)
        <FieldID("Q4091")> Public Property F167_CPExposureFlag As Boolean
        <FieldID("Q4092")> Public Property F168_CPName As String
        <FieldID("Q4093")> Public Property F169_CPLEI As String
        <FieldID("Q4094")> Public Property F170_CPBIC As String
        <FieldID("Q4095")> Public Property F171_NAVPercExposureVal As System.Nullable(Of Decimal)
        <FieldID("Q4096")> Public Property F173_RankingCCP As System.Nullable(Of Integer)
        <FieldID("Q4097")> Public Property F174_CCPName As String
        <FieldID("Q4098")> Public Property F175_CCPLEI As String
        <FieldID("Q4099")> Public Property F176_CCPBIC As String
        ''' <summary>
        ''' Its code Q4195 falls outside the consecutive run, which has Q4099 before and Q4101
        ''' after. A lookup by code must use Q4195 for this property.
        ''' </summary>
        <FieldID("Q4195")> Public Property F177_CCPExposureValue As System.Nullable(Of Decimal)
        <FieldID("Q4101")> Public Property F208_InvestorGroupType As String
        ''' <summary>
        ''' This is a plain Decimal, so an unset value reads 0 rather than Nothing, and a missing
        ''' percentage cannot be told from a zero one.
        ''' </summary>
        <FieldID("Q4102")> Public Property F209_InvestorGroupNAVPerc As Decimal
        ''' <summary>
        ''' The same name/LEI/BIC string triple appears at F100, F110, F131, F162, F168 and F174.
        ''' These strings start as Nothing, and this class applies no format checks to them.
        ''' </summary>
        <FieldID("Q4103")> Public Property F290_ControlledStrucName As String
        <FieldID("Q4104")> Public Property F291_ControlledStrucLEI As String
        <FieldID("Q4105")> Public Property F292_ControlledStrucBIC As String
        ''' <summary>
        ''' This closes the group begun at F290, pairing its three identifying strings with a
        ''' nullable exposure amount.
        ''' </summary>
        <FieldID("Q4106")> Public Property F293_ControlledStrucExposureVal As System.Nullable(Of Decimal)

    End Class

End Class
