Namespace xtbl
Public Class MD
    ''' <summary>
    ''' Every code in this class begins with this value, so changing it means changing all of them
    ''' together. MS.MeldungsDetailID (Q66Q4) ends in these same two characters. These are Const
    ''' values, so the compiler copies them into every calling assembly. After a change, those
    ''' assemblies keep the old code until they are rebuilt.
    ''' </summary>
    Public Const TableID As String = "Q4"
    ''' <summary>
    ''' TableID followed by "000". Every table in these files has an ID of this shape except RL,
    ''' whose R5000 belongs to Name.
    ''' </summary>
    Public Const ID As String = "Q4000"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' Question Number
    ''' </summary>
    Public Const F014_QuestionNumber As String = "Q4001"
    ''' <summary>
    ''' Assumption Desc
    ''' </summary>
    Public Const F015_AssumptionDesc As String = "Q4002"
    ''' <summary>
    ''' Nat Code
    ''' </summary>
    Public Const F034_SCNatCode As String = "Q4003"
    ''' <summary>
    ''' ISIN Code
    ''' </summary>
    Public Const F035_SCISINCode As String = "Q4004"
    ''' <summary>
    ''' SEDOL Code
    ''' </summary>
    Public Const F036_SCSEDOLCode As String = "Q4005"
    ''' <summary>
    ''' CUSIP Code
    ''' </summary>
    Public Const F037_SCCUSIPCode As String = "Q4006"
    ''' <summary>
    ''' Bloomberg Code
    ''' </summary>
    Public Const F038_SCBloombergCode As String = "Q4007"
    ''' <summary>
    ''' Reuters Code
    ''' </summary>
    Public Const F039_SCReutersCode As String = "Q4008"
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Const F040_SCName As String = "Q4009"
    ''' <summary>
    ''' AIFM Name
    ''' </summary>
    Public Const F042_MAIFName As String = "Q4010"
    ''' <summary>
    ''' Reporting Member State
    ''' </summary>
    Public Const F043_MReportingMemberState As String = "Q4011"
    ''' <summary>
    ''' National Code
    ''' </summary>
    Public Const F044_MNationalCode As String = "Q4012"
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Const F045_PBName As String = "Q4013"
    ''' <summary>
    ''' LEI Code
    ''' </summary>
    Public Const F046_PBLEICode As String = "Q4014"
    ''' <summary>
    ''' BIC Code
    ''' </summary>
    Public Const F047_PBBICCode As String = "Q4015"
    ''' <summary>
    ''' Invest.Strateg. Code
    ''' </summary>
    Public Const F058_InvestStrategyCode As String = "Q4016"
    ''' <summary>
    ''' Primary Strategy
    ''' </summary>
    Public Const F059_PrimaryStrategy As String = "Q4017"
    ''' <summary>
    ''' Invest.Strateg. NAV
    ''' </summary>
    Public Const F060_InvestStrategyNAV As String = "Q4018"
    ''' <summary>
    ''' Other Strategy Type
    ''' </summary>
    Public Const F061_OtherStrategyType As String = "Q4019"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F064_Ranking As String = "Q4020"
    ''' <summary>
    ''' Sub Asset Type Code
    ''' </summary>
    Public Const F065_SubAssetType As String = "Q4021"
    ''' <summary>
    ''' Instrument Code Type
    ''' </summary>
    Public Const F066_InstrumentCodeType As String = "Q4022"
    ''' <summary>
    ''' Instrument Name
    ''' </summary>
    Public Const F067_InstrumentName As String = "Q4023"
    ''' <summary>
    ''' ISIN
    ''' </summary>
    Public Const F068_ISIN As String = "Q4024"
    ''' <summary>
    ''' Exchange Code
    ''' </summary>
    Public Const F069_ExchangeCode As String = "Q4025"
    ''' <summary>
    ''' Exchange Product Code
    ''' </summary>
    Public Const F070_ExchangeProductCode As String = "Q4026"
    ''' <summary>
    ''' Derivative Type
    ''' </summary>
    Public Const F071_DerivativeType As String = "Q4027"
    ''' <summary>
    ''' Put/Call Indentifier
    ''' </summary>
    Public Const F072_PutCallIndentifier As String = "Q4028"
    ''' <summary>
    ''' Expiry/Delivery Prompt Date
    ''' </summary>
    Public Const F073_EzpiryDeliveryPromptDate As String = "Q4029"
    ''' <summary>
    ''' Strike Price
    ''' </summary>
    Public Const F074_StrikePrice As String = "Q4030"
    ''' <summary>
    ''' Position Type
    ''' </summary>
    Public Const F075_PositionType As String = "Q4031"
    ''' <summary>
    ''' Position Value
    ''' </summary>
    Public Const F076_PositionValue As String = "Q4032"
    ''' <summary>
    ''' Short Position Hedging
    ''' </summary>
    Public Const F077_ShortPositionHedging As String = "Q4033"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F094_Ranking As String = "Q4034"
    ''' <summary>
    ''' Macro Asset Type
    ''' </summary>
    Public Const F095_MacroAssetType As String = "Q4035"
    ''' <summary>
    ''' Sub Asset Type Code
    ''' </summary>
    Public Const F096_SubAssetType As String = "Q4036"
    ''' <summary>
    ''' Position Type
    ''' </summary>
    Public Const F097_PositionType As String = "Q4037"
    ''' <summary>
    ''' Sum Value
    ''' </summary>
    Public Const F098_SumValue As String = "Q4038"
    ''' <summary>
    ''' Sum Value %
    ''' </summary>
    Public Const F099_SumValuePerc As String = "Q4039"
    ''' <summary>
    ''' Counterparty Name
    ''' </summary>
    Public Const F100_CounterpartyName As String = "Q4040"
    ''' <summary>
    ''' Counterparty LEI
    ''' </summary>
    Public Const F101_CounterpartyLEI As String = "Q4041"
    ''' <summary>
    ''' Counterparty BIC
    ''' </summary>
    Public Const F102_CounterpartyBIC As String = "Q4042"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F103_Ranking As String = "Q4043"
    ''' <summary>
    ''' Asset Type Code
    ''' </summary>
    Public Const F104_AssetTypeCode As String = "Q4044"
    ''' <summary>
    ''' Position Type
    ''' </summary>
    Public Const F105_PositionType As String = "Q4045"
    ''' <summary>
    ''' Market Code Type
    ''' </summary>
    Public Const F106_MarketCodeType As String = "Q4046"
    ''' <summary>
    ''' Market Code
    ''' </summary>
    Public Const F107_MarketCode As String = "Q4047"
    ''' <summary>
    ''' Asset Sum
    ''' </summary>
    Public Const F108_AssetSum As String = "Q4048"
    ''' <summary>
    ''' Asset Sum %
    ''' </summary>
    Public Const F109_AssetSumPerc As String = "Q4049"
    ''' <summary>
    ''' Counterparty Name
    ''' </summary>
    Public Const F110_CounterpartyName As String = "Q4050"
    ''' <summary>
    ''' Counterparty LEI
    ''' </summary>
    Public Const F111_CounterpartyLEI As String = "Q4051"
    ''' <summary>
    ''' Counterparty BIC
    ''' </summary>
    Public Const F112_CounterpartyBIC As String = "Q4052"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F114_Ranking As String = "Q4053"
    ''' <summary>
    ''' Code Type
    ''' </summary>
    Public Const F115_CodeType As String = "Q4054"
    ''' <summary>
    ''' MIC
    ''' </summary>
    Public Const F116_MIC As String = "Q4055"
    ''' <summary>
    ''' Sum
    ''' </summary>
    Public Const F117_Sum As String = "Q4056"
    ''' <summary>
    ''' Sub Asset Type Code
    ''' </summary>
    Public Const F121_SubAssetTypeCode As String = "Q4057"
    ''' <summary>
    ''' Gross Value
    ''' </summary>
    Public Const F122_GrossValue As String = "Q4058"
    ''' <summary>
    ''' Long Value
    ''' </summary>
    Public Const F123_LongValue As String = "Q4059"
    ''' <summary>
    ''' Short Value
    ''' </summary>
    Public Const F124_ShortValue As String = "Q4060"
    ''' <summary>
    ''' Sub Asset Type Code
    ''' </summary>
    Public Const F125_SubAssetTypeCode As String = "Q4061"
    ''' <summary>
    ''' Market Value
    ''' </summary>
    Public Const F126_MarketValue As String = "Q4062"
    ''' <summary>
    ''' Notional Value
    ''' </summary>
    Public Const F127_NotionalValue As String = "Q4063"
    ''' <summary>
    ''' Exposure Currency
    ''' </summary>
    Public Const F128_ExposureCurrency As String = "Q4064"
    ''' <summary>
    ''' Long Positive Value
    ''' </summary>
    Public Const F129_LongPosValue As String = "Q4065"
    ''' <summary>
    ''' Short Positive Value
    ''' </summary>
    Public Const F130_ShortPosValue As String = "Q4066"
    ''' <summary>
    ''' Company Name
    ''' </summary>
    Public Const F131_CompanyName As String = "Q4067"
    ''' <summary>
    ''' Company LEI
    ''' </summary>
    Public Const F132_CompanyLEI As String = "Q4068"
    ''' <summary>
    ''' Company BIC
    ''' </summary>
    Public Const F133_CompanyBIC As String = "Q4069"
    ''' <summary>
    ''' Transaction Type
    ''' </summary>
    Public Const F134_TransactionType As String = "Q4070"
    ''' <summary>
    ''' Other Transac Type Desc
    ''' </summary>
    Public Const F135_OtherTransacTypeDesc As String = "Q4071"
    ''' <summary>
    ''' Voting Rights %
    ''' </summary>
    Public Const F136_VotingRightsPerc As String = "Q4072"
    ''' <summary>
    ''' Risk Measure Type
    ''' </summary>
    Public Const F138_RiskMeasureType As String = "Q4073"
    ''' <summary>
    ''' Risk Measure Value
    ''' </summary>
    Public Const F139_RiskMeasureValue As String = "Q4074"
    ''' <summary>
    ''' Risk Measure Bucket Value &lt;5%
    ''' </summary>
    Public Const F140_RMVBucketUnder5 As String = "Q4075"
    ''' <summary>
    ''' RMV 5% bis 15%
    ''' </summary>
    Public Const F141_RMVBucket5to15 As String = "Q4076"
    ''' <summary>
    ''' RMV Bucket &gt;15%
    ''' </summary>
    Public Const F142_RMVBucketOver15 As String = "Q4077"
    ''' <summary>
    ''' +5% Vega, ex at the market underlyings
    ''' </summary>
    Public Const F143_RMVVegaExAtMarket As String = "Q4078"
    ''' <summary>
    ''' -5% Vega, ex under the market underlyings
    ''' </summary>
    Public Const F144_RMVVegaExUnderMarket As String = "Q4079"
    ''' <summary>
    ''' -5% Vega exp over the market underlyings
    ''' </summary>
    Public Const F145_RMVVegaExOverMarket As String = "Q4080"
    ''' <summary>
    ''' VAR Value
    ''' </summary>
    Public Const F302_VARValue As String = "Q4081"
    ''' <summary>
    ''' VAR Calculation type
    ''' </summary>
    Public Const F146_VARCalcCodeType As String = "Q4082"
    ''' <summary>
    ''' Risk Measure Description
    ''' </summary>
    Public Const F147_RiskMeasureDesc As String = "Q4083"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F160_RankingAIFtoCP As String = "Q4084"
    ''' <summary>
    ''' CP Exposure Flag
    ''' </summary>
    Public Const F161_CPExposureFlag As String = "Q4085"
    ''' <summary>
    ''' CP Name
    ''' </summary>
    Public Const F162_CPName As String = "Q4086"
    ''' <summary>
    ''' CP LEI
    ''' </summary>
    Public Const F163_CPLEI As String = "Q4087"
    ''' <summary>
    ''' CP BIC
    ''' </summary>
    Public Const F164_CPBIC As String = "Q4088"
    ''' <summary>
    ''' NAV % Exposure val
    ''' </summary>
    Public Const F165_NAVPercExposureVal As String = "Q4089"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F166_RankingCPtoAIF As String = "Q4090"
    ''' <summary>
    ''' CP Exposure Flag
    ''' </summary>
    Public Const F167_CPExposureFlag As String = "Q4091"
    ''' <summary>
    ''' CP Name
    ''' </summary>
    Public Const F168_CPName As String = "Q4092"
    ''' <summary>
    ''' CP LEI
    ''' </summary>
    Public Const F169_CPLEI As String = "Q4093"
    ''' <summary>
    ''' CP BIC
    ''' </summary>
    Public Const F170_CPBIC As String = "Q4094"
    ''' <summary>
    ''' NAV % Exposure val
    ''' </summary>
    Public Const F171_NAVPercExposureVal As String = "Q4095"
    ''' <summary>
    ''' Ranking CCP
    ''' </summary>
    Public Const F173_RankingCCP As String = "Q4096"
    ''' <summary>
    ''' CCP Name
    ''' </summary>
    Public Const F174_CCPName As String = "Q4097"
    ''' <summary>
    ''' CCP LEI
    ''' </summary>
    Public Const F175_CCPLEI As String = "Q4098"
    ''' <summary>
    ''' CCP BIC
    ''' </summary>
    Public Const F176_CCPBIC As String = "Q4099"
    ''' <summary>
    ''' Investor Group Type
    ''' </summary>
    Public Const F208_InvestorGroupType As String = "Q4101"
    ''' <summary>
    ''' Investor Group NAV %
    ''' </summary>
    Public Const F209_InvestorGroupNAVPerc As String = "Q4102"
    ''' <summary>
    ''' Controlled Structure Name
    ''' </summary>
    Public Const F290_ControlledStrucName As String = "Q4103"
    ''' <summary>
    ''' Controlled Structure LEI
    ''' </summary>
    Public Const F291_ControlledStrucLEI As String = "Q4104"
    ''' <summary>
    ''' Controlled Structure BIC
    ''' </summary>
    Public Const F292_ControlledStrucBIC As String = "Q4105"
    ''' <summary>
    ''' Controlled Structure Exposure Value
    ''' </summary>
    Public Const F293_ControlledStrucExposureVal As String = "Q4106"
    ''' <summary>
    ''' Ranking
    ''' </summary>
    Public Const F296_Ranking As String = "Q4107"
    ''' <summary>
    ''' Borrowing Source Flag
    ''' </summary>
    Public Const F297_BorrowingSourceFlag As String = "Q4108"
    ''' <summary>
    ''' Largest Source Name
    ''' </summary>
    Public Const F298_LargestSourceName As String = "Q4109"
    ''' <summary>
    ''' Largest Source LEI
    ''' </summary>
    Public Const F299_LargestSourceLEI As String = "Q4110"
    ''' <summary>
    ''' Largest Source BIC
    ''' </summary>
    Public Const F300_LargestSourceBIC As String = "Q4111"
    ''' <summary>
    ''' Received Lev. Amount
    ''' </summary>
    Public Const F301_ReceivedLevAmount As String = "Q4112"
    ''' <summary>
    ''' Old ID
    ''' </summary>
    Public Const CRS_OldID As String = "Q4113"
    ''' <summary>
    ''' Account Number
    ''' </summary>
    Public Const CRS_AccountNo As String = "Q4114"
    ''' <summary>
    ''' Account Undocumented
    ''' </summary>
    Public Const CRS_AccountUndocumented As String = "Q4115"
    ''' <summary>
    ''' Account Closed
    ''' </summary>
    Public Const CRS_AccountClosed As String = "Q4116"
    ''' <summary>
    ''' Account Dormant
    ''' </summary>
    Public Const CRS_AccountDormant As String = "Q4117"
    ''' <summary>
    ''' Account Balance
    ''' </summary>
    Public Const CRS_AccountBalance As String = "Q4118"
    ''' <summary>
    ''' Account Currency
    ''' </summary>
    Public Const CRS_AccountCurrency As String = "Q4119"
    ''' <summary>
    ''' Account Dividend
    ''' </summary>
    Public Const CRS_AccountDividend As String = "Q4120"
    ''' <summary>
    ''' Account Interest
    ''' </summary>
    Public Const CRS_AccountInterest As String = "Q4121"
    ''' <summary>
    ''' Account Other
    ''' </summary>
    Public Const CRS_AccountOther As String = "Q4122"
    ''' <summary>
    ''' Account Redemption
    ''' </summary>
    Public Const CRS_AccountRedemption As String = "Q4123"
    ''' <summary>
    ''' Abgang Interne FNr
    ''' </summary>
    Public Const AbgangInterneFNr As String = "Q4124"
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Const AbgangName As String = "Q4125"
    ''' <summary>
    ''' Abgangsgrund
    ''' </summary>
    Public Const Abgangsgrund As String = "Q4126"
    ''' <summary>
    ''' Sitz
    ''' </summary>
    Public Const AbgangSitz As String = "Q4127"
    ''' <summary>
    ''' Wirtschaftszweig
    ''' </summary>
    Public Const AbgangWirtschaftszweig As String = "Q4128"
    ''' <summary>
    ''' Anteil %
    ''' </summary>
    Public Const Anteil As String = "Q4129"
    ''' <summary>
    ''' Beschäftigte
    ''' </summary>
    Public Const Beschaeftigte As String = "Q4130"
    ''' <summary>
    ''' Bilanzstichtag
    ''' </summary>
    Public Const Bilanzstichtag As String = "Q4131"
    ''' <summary>
    ''' Firma Interne FNr.
    ''' </summary>
    Public Const FirmaInterneFNr As String = "Q4132"
    ''' <summary>
    ''' Firma Land
    ''' </summary>
    Public Const FirmaLand As String = "Q4133"
    ''' <summary>
    ''' Firma Land Owner
    ''' </summary>
    Public Const FirmaLandOwner As String = "Q4134"
    ''' <summary>
    ''' Firma Name
    ''' </summary>
    Public Const FirmaName As String = "Q4135"
    ''' <summary>
    ''' Selbstständig
    ''' </summary>
    Public Const FirmaSelbststaendig As String = "Q4136"
    ''' <summary>
    ''' Firma Sitz
    ''' </summary>
    Public Const FirmaSitz As String = "Q4137"
    ''' <summary>
    ''' Wirtschaftszweig
    ''' </summary>
    Public Const FirmaWirtschaftszweig As String = "Q4138"
    ''' <summary>
    ''' Käufer Interne FNr.
    ''' </summary>
    Public Const KaeuferInterneFNr As String = "Q4139"
    ''' <summary>
    ''' Käufer Name
    ''' </summary>
    Public Const KaeuferName As String = "Q4140"
    ''' <summary>
    ''' Käufer Sitz
    ''' </summary>
    Public Const KaeuferSitz As String = "Q4141"
    ''' <summary>
    ''' Käufer Wirtschaftszweig
    ''' </summary>
    Public Const KaeuferWirtschaftszweig As String = "Q4142"
    ''' <summary>
    ''' Lfd. Nummer
    ''' </summary>
    Public Const LfdNummer As String = "Q4143"
    ''' <summary>
    ''' Meldeart
    ''' </summary>
    Public Const Meldeart As String = "Q4144"
    ''' <summary>
    ''' Mittelbar
    ''' </summary>
    Public Const Mittelbar As String = "Q4145"
    ''' <summary>
    ''' Neumeldung Grund
    ''' </summary>
    Public Const NeuMeldungGrund As String = "Q4146"
    ''' <summary>
    ''' Ausstehende Einlagen ausgewiesen in der Bilanz
    ''' </summary>
    Public Const P08_AusstehendeEinlagen As String = "Q4147"
    ''' <summary>
    ''' Anteil an P 08 (100%) - von Melder
    ''' </summary>
    Public Const P09_MelderAnteilP08 As String = "Q4148"
    ''' <summary>
    ''' Anteil an P 08 (100%) b.zu berücksichtigende Tochterunternehmen
    ''' </summary>
    Public Const P10_UmbFirmaAnteilP08 As String = "Q4149"
    ''' <summary>
    ''' Sachanlagen u.immat.Verm.
    ''' </summary>
    Public Const P11_Sachanlagen As String = "Q4150"
    ''' <summary>
    ''' Finanzanlagen u.Beteiligungen ausser P 13
    ''' </summary>
    Public Const P12_Finanzanlagen As String = "Q4151"
    ''' <summary>
    ''' Anteile an Beteiligungen
    ''' </summary>
    Public Const P13_AnteileBeteiligungen As String = "Q4152"
    ''' <summary>
    ''' Anteil an P 50 (100%) - von Melder
    ''' </summary>
    Public Const P15_MelderAnteilP50 As String = "Q4153"
    ''' <summary>
    ''' Anteil an P 50, P 51, P 52 (49%) b.zu berücksichtigende Tochterunternehmen
    ''' </summary>
    Public Const P16_UmbFirmaAnteilP49 As String = "Q4154"
    ''' <summary>
    ''' Umlaufvermögen u.aktive RAP
    ''' </summary>
    Public Const P17_Umlaufvermögen As String = "Q4155"
    ''' <summary>
    ''' Anteil an P 52 (100%) - von Melder
    ''' </summary>
    Public Const P19_MelderAnteilP52 As String = "Q4156"
    ''' <summary>
    ''' Anteil an P 50, P 52, P 52 (51%) b.zu berücksichtigende Tochterunternehmen
    ''' </summary>
    Public Const P20_UmbFirmaAnteilP51 As String = "Q4157"
    ''' <summary>
    ''' Übrige Aktiva
    ''' </summary>
    Public Const P21_UebrigeAktiva As String = "Q4158"
    ''' <summary>
    ''' Nicht eigenkapitalgedeckter Fehlbetrag
    ''' </summary>
    Public Const P22_NichtEKgedeckterFehlbetrag As String = "Q4159"
    ''' <summary>
    ''' Kommanditkapital
    ''' </summary>
    Public Const P23_Kommanditkapital As String = "Q4160"
    ''' <summary>
    ''' Anteile an P 23 (100%) - von Melder
    ''' </summary>
    Public Const P24_MelderAnteilP23 As String = "Q4161"
    ''' <summary>
    ''' Anteil an P 23 (100%) b.zu berücksichtigende Tochterunternehmen
    ''' </summary>
    Public Const P25_UmbFirmaAnteilP23 As String = "Q4162"
    ''' <summary>
    ''' Kapital- u.Gewinnrücklagen
    ''' </summary>
    Public Const P29_Kaptialruecklagen As String = "Q4163"
    ''' <summary>
    ''' Kapital- u.Gewinnrücklagen
    ''' </summary>
    Public Const P30_Gewinnruecklagen As String = "Q4164"
    ''' <summary>
    ''' Gewinn-/Verlustvortrag
    ''' </summary>
    Public Const P31_GewinnVerlustVortrag As String = "Q4165"
    ''' <summary>
    ''' Jahresüberschuss/-fehlbetrag
    ''' </summary>
    Public Const P32_JahresUeberschussFehlbetrag As String = "Q4166"
    ''' <summary>
    ''' Verbindlichkeiten,passive RAP,Steuerrückl.usw.
    ''' </summary>
    Public Const P33_Verbindlichkeiten As String = "Q4167"
    ''' <summary>
    ''' Anteil an P 52 (100%) - Ausland
    ''' </summary>
    Public Const P35_VeAusland As String = "Q4168"
    ''' <summary>
    ''' Anteil an P 50, P 51, P 52 (49%) b.zu berücksichtigende Tochterunternehmen
    ''' </summary>
    Public Const P36_UmbFirmaAnteilP35 As String = "Q4169"
    ''' <summary>
    ''' Anteil an P 52 (100%) - von Melder
    ''' </summary>
    Public Const P37_VeInland As String = "Q4170"
    ''' <summary>
    ''' Anteile an P 52 (100%) - von Melder
    ''' </summary>
    Public Const P38_MelderAnteilP37 As String = "Q4171"
    ''' <summary>
    ''' Übrige Passiva
    ''' </summary>
    Public Const P39_UebrigePassiva As String = "Q4172"
    ''' <summary>
    ''' Bilanzsumme
    ''' </summary>
    Public Const P40_Bilanzsumme As String = "Q4173"
    ''' <summary>
    ''' Börsenwert
    ''' </summary>
    Public Const P47_Boersenwert As String = "Q4174"
    ''' <summary>
    ''' Ao. Ergebnis
    ''' </summary>
    Public Const P48_AoErgebnis As String = "Q4175"
    ''' <summary>
    ''' Ausleihungen gegenübder Mutterunternehmen im Ausland
    ''' </summary>
    Public Const P49_AusleihungenAusland As String = "Q4176"
    ''' <summary>
    ''' Ausleihungen gegenüber Mutterunternehmen im Inland
    ''' </summary>
    Public Const P50_AusleihungenInland As String = "Q4177"
    ''' <summary>
    ''' Ertrag aus Gewinngemeinschaft usw.im Ausland
    ''' </summary>
    Public Const P51_FoAusland As String = "Q4178"
    ''' <summary>
    ''' Ertrag aus Gewinngemeinschaft usw.im Inland
    ''' </summary>
    Public Const P52_FoInland As String = "Q4179"
    ''' <summary>
    ''' Ek-Veränderungen
    ''' </summary>
    Public Const P53_K3_EkVeraenderungen As String = "Q4180"
    ''' <summary>
    ''' Anteil an P 13 (100%)
    ''' </summary>
    Public Const P54_MelderAnteilP13 As String = "Q4181"
    ''' <summary>
    ''' Anteil an P 13 (100%) unmittelbar/mittelbar einem anderen TU.
    ''' </summary>
    Public Const P55_UmbFirmaAnteilP13 As String = "Q4182"
    ''' <summary>
    ''' Interne Firmennummer beteiligtes Tochterunternehmen
    ''' </summary>
    Public Const UmbFirmaInterneFNr As String = "Q4183"
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Const UmbFirmaName As String = "Q4184"
    ''' <summary>
    ''' Sitz
    ''' </summary>
    Public Const UmbFirmaSitz As String = "Q4185"
    ''' <summary>
    ''' Wirtschaftszweig
    ''' </summary>
    Public Const UmbFirmaWirtschaftszweig As String = "Q4186"
    ''' <summary>
    ''' Umsatz
    ''' </summary>
    Public Const Umsatz As String = "Q4187"
    ''' <summary>
    ''' Unmittelbar
    ''' </summary>
    Public Const Unmittelbar As String = "Q4188"
    ''' <summary>
    ''' mittelbar über BS notiert
    ''' </summary>
    Public Const UnmittelbarBsNotiert As String = "Q4189"
    ''' <summary>
    ''' Währung
    ''' </summary>
    Public Const Waehrung As String = "Q4191"
    ''' <summary>
    ''' Ist Abgang des TU´s bei mindestens einer Beteiligung
    ''' </summary>
    Public Const IstAbgang As String = "Q4193"
    ''' <summary>
    ''' ISIN Code Beteiligungsinstrument
    ''' </summary>
    Public Const ISINBet As String = "Q4194"
    ''' <summary>
    ''' CCP Exposure Value
    ''' </summary>
    Public Const F177_CCPExposureValue As String = "Q4195"
    ''' <summary>
    ''' eEntitlement: Vorabausschüttung ja/nein
    ''' </summary>
    Public Const Vorabausschuettung As String = "Q4196"
    ''' <summary>
    ''' Festgestellte Rechnungslegung des Unternehmens
    ''' </summary>
    Public Const Rechnungslegung As String = "Q4197"
    ''' <summary>
    ''' eEntitlement: Erläuterungen zu den Anteilen
    ''' </summary>
    Public Const Erlaeuterung As String = "Q4198"
    ''' <summary>
    ''' eEntitlement: Rechtsform
    ''' </summary>
    Public Const Rechtsform As String = "Q4199"
    ''' <summary>
    ''' Ist Meldung eine Fehlmeldung ?
    ''' </summary>
    Public Const IstFehlMeldung As String = "Q4201"
    ''' <summary>
    ''' Nil Report ?
    ''' </summary>
    <Obsolete> Public Const NilReport As String = "Q4202"
    ''' <summary>
    ''' Old ID
    ''' </summary>
    Public Const FATCA_OldID As String = "Q4203"
    ''' <summary>
    ''' Account Number
    ''' </summary>
    Public Const FATCA_AccountNumber As String = "Q4204"
    ''' <summary>
    ''' Account Closed
    ''' </summary>
    Public Const FATCA_AccountClosed As String = "Q4205"
    ''' <summary>
    ''' Account Balance
    ''' </summary>
    Public Const FATCA_AccountBalance As String = "Q4206"
    ''' <summary>
    ''' Account Currency
    ''' </summary>
    Public Const FATCA_AccountCurrency As String = "Q4207"
    ''' <summary>
    ''' Account Dividend
    ''' </summary>
    Public Const FATCA_AccountDividend As String = "Q4208"
    ''' <summary>
    ''' Account Interest
    ''' </summary>
    Public Const FATCA_AccountInterest As String = "Q4209"
    ''' <summary>
    ''' Account Redemption
    ''' </summary>
    Public Const FATCA_AccountRedemption As String = "Q4210"
    ''' <summary>
    ''' Account Other
    ''' </summary>
    Public Const FATCA_AccountOther As String = "Q4211"
    ''' <summary>
    ''' Provision Country
    ''' </summary>
    Public Const ProvisionCountry As String = "Q4212"
    ''' <summary>
    ''' ReportableExemptions
    ''' </summary>
    Public Const DAC6_Type As String = "Q4213"
    ''' <summary>
    ''' Sachanlagen
    ''' </summary>
    Public Const P56_TangibleAssets As String = "Q4214"
    ''' <summary>
    ''' Personalaufwand
    ''' </summary>
    Public Const P57_PersonnelExpenses As String = "Q4215"
    ''' <summary>
    ''' Gruppenmeldung
    ''' </summary>
    Public Const Group As String = "Q4800"
    ''' <summary>
    ''' Fremdwährungs-Sonderkosten (FSAK) in Wert &amp; Hwr.
    ''' </summary>
    Public Const FSAK_Amount As String = "Q4802"
    ''' <summary>
    ''' Storno
    ''' </summary>
    Public Const Storno As String = "Q4803"
    ''' <summary>
    ''' nationale Bilanz
    ''' </summary>
    Public Const NationaleBilanz As String = "Q4804"
    ''' <summary>
    ''' MeldungsID
    ''' </summary>
    Public Const MeldungID As String = "Q46Q0"
    ''' <summary>
    ''' Address id
    ''' </summary>
    Public Const AddressID As String = "Q46B0"
#End Region

#Region "Administration"
    ''' <summary>
    ''' Geändert
    ''' </summary>
    Public Const Changed As String = "Q4900"
    ''' <summary>
    ''' Replikationsdatum
    ''' </summary>
    Public Const Replicationdate As String = "Q4901"
    ''' <summary>
    ''' Angelegt
    ''' </summary>
    Public Const Created As String = "Q4903"
    ''' <summary>
    ''' Angelegt von
    ''' </summary>
    Public Const CreatedBy As String = "Q4904"
    ''' <summary>
    ''' Veränderung
    ''' </summary>
    Public Const Modified As String = "Q4907"
    ''' <summary>
    ''' Geändert von
    ''' </summary>
    Public Const ModifiedBy As String = "Q4908"
    ''' <summary>
    ''' Logs
    ''' </summary>
    Public Const HideLog As String = "Q4913"
    ''' <summary>
    ''' eindeutigen Bezeichner erzeugen
    ''' </summary>
    Public Const Bezeichner As String = "Q4930"
    ''' <summary>
    ''' Rohdaten
    ''' </summary>
    Public Const Owner As String = "Q4999"
#End Region

    ''' <summary>
    ''' Looks up this table's entry in mdGlobals.TableMap on every access; nothing is cached in this
    ''' class. A table code missing from that map is handled only by TableMap itself, since this
    ''' property adds no check of its own.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            ' The key is MD.TableID, not a literal, so the lookup follows any change to the table
            ' code.
            Return mdGlobals.TableMap(MD.TableID)
        End Get
    End Property

End Class
End Namespace
