' Declares four classes, ML, MA, MT and MK, each mapping readable names to the string keys of one
' table and exposing that table's mdFieldmap.TableMap.Entry through a shared Table property. The
' property does no work of its own: each access indexes mdGlobals.TableMap with the class's
' TableID, so it returns whatever entry the global map holds at that moment. Every key in a class
' begins with that class's TableID (Q0, Q1, Q2 or Q3), and no two constants in one class share a
' value. Several names recur across classes with different keys, so the class qualifier decides
' which table a field belongs to.
Namespace xtbl

''' <summary>
''' Fields of the Q0 table; apart from a few gaps its keys rise in steps of one from Q0001, so a
''' constant's position in the list tracks its key.
''' </summary>
Public Class ML
  Public Const TableID As String = "Q0"
  ''' <summary>
  ''' The entry is not cached: it is looked up again on every access, so a replaced
  ''' mdGlobals.TableMap is seen on the next read.
  ''' </summary>
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(ML.TableID)
    End Get
  End Property

  ''' <summary>
  ''' Each class's ID key is its TableID followed by 000, e.g. Q0000 here and Q3000 in MK.
  ''' </summary>
  Public Const [ID] As String = "Q0000"
  ''' <summary>
  ''' The three-digit number in the F names does not match the key: F005_ContentType is Q0001 and
  ''' F218_OpenPositionsTotal is Q0101, so a key cannot be computed from the F number.
  ''' </summary>
  Public Const [F005_ContentType] As String = "Q0001"
  Public Const [F006_ReportPeriodStartDate] As String = "Q0002"
  Public Const [F007_ReportPeriodEndDate] As String = "Q0003"
  Public Const [F008_ReportPeriodType] As String = "Q0004"
  Public Const [F009_ReportPeriodYear] As String = "Q0005"
  Public Const [F010_ChangeFrequencyCode] As String = "Q0006"
  Public Const [F011_ChangeContentsCode] As String = "Q0007"
  Public Const [F012_ChangeObligationQuarter] As String = "Q0008"
  Public Const [F013_LastReportFlag] As String = "Q0009"
  Public Const [F020_AIFReportCode] As String = "Q0010"
  Public Const [F023_NoReportingFlag] As String = "Q0011"
  Public Const [F031_OldReportMemberState] As String = "Q0012"
  Public Const [F032_OldNationalCode] As String = "Q0013"
  Public Const [F033_SCFlag] As String = "Q0014"
  Public Const [F041_MasterFeederStatus] As String = "Q0015"
  Public Const [F048_TotalAmountBC] As String = "Q0016"
  Public Const [F049_BCofAIF] As String = "Q0017"
  Public Const [F050_BCEurFXRate] As String = "Q0018"
  Public Const [F051_BCEurFXRefRateType] As String = "Q0019"
  Public Const [F052_BCEurFXRefRateDescription] As String = "Q0020"
  Public Const [F053_TotalNAV] As String = "Q0021"
  Public Const [F054_1stFundingSourceCountry] As String = "Q0022"
  Public Const [F055_2ndFundingSourceCountry] As String = "Q0023"
  Public Const [F056_3rdFundingSourceCountry] As String = "Q0024"
  Public Const [F057_PredominantAIFType] As String = "Q0025"
  Public Const [F062_TransactionsHFT] As String = "Q0026"
  Public Const [F063_MVofBuysSellsHFT] As String = "Q0027"
  ''' <summary>
  ''' The eight regional NAV keys Q0028 to Q0035 and the eight AuM keys Q0036 to Q0043 list the
  ''' regions in the same order, so a region's AuM key is its NAV key plus 8, e.g. Europe is Q0030
  ''' and Q0038.
  ''' </summary>
  Public Const [F078_AfricaNAV] As String = "Q0028"
  Public Const [F079_AsiaPacificNAV] As String = "Q0029"
  Public Const [F080_EuropeNAV] As String = "Q0030"
  Public Const [F081_EuropeEEANAV] As String = "Q0031"
  Public Const [F082_MiddleEastNAV] As String = "Q0032"
  Public Const [F083_NorthAmericaNAV] As String = "Q0033"
  Public Const [F084_SouthAmericaNAV] As String = "Q0034"
  Public Const [F085_SupraNationalNAV] As String = "Q0035"
  Public Const [F086_AfricaAuMValue] As String = "Q0036"
  Public Const [F087_AsiaPacificAuMValue] As String = "Q0037"
  Public Const [F088_EuropeAuMValue] As String = "Q0038"
  Public Const [F089_EuropeEAAAuMValue] As String = "Q0039"
  Public Const [F090_MiddleEastAuMValue] As String = "Q0040"
  Public Const [F091_NorthAmericaAuMValue] As String = "Q0041"
  Public Const [F092_SouthAmericaAuMValue] As String = "Q0042"
  Public Const [F093_SupraNationalAuMValue] As String = "Q0043"
  Public Const [F113_PositionSizeType] As String = "Q0044"
  Public Const [F118_BeneficiallyOwnedPerc] As String = "Q0045"
  Public Const [F119_ICPercProClients] As String = "Q0046"
  Public Const [F120_ICPercRetailInvestors] As String = "Q0047"
  Public Const [F137_ExpectedInvestReturnPA] As String = "Q0048"
  Public Const [F148_PercMVSecuritiesOnRE] As String = "Q0049"
  Public Const [F149_PercMVSecuritiesOnOTC] As String = "Q0050"
  Public Const [F150_PercTVDerivatesOnRE] As String = "Q0051"
  Public Const [F151_PercTVDerivatesOnOTC] As String = "Q0052"
  Public Const [F152_PercTVDerivatesClearedCCP] As String = "Q0053"
  Public Const [F153_PercTVDerivatesClearedBi] As String = "Q0054"
  Public Const [F154_PercMVReposTradesClearedCCP] As String = "Q0055"
  Public Const [F155_PercMVReposTradesClearedBi] As String = "Q0056"
  Public Const [F156_PercMVReposTradesClearedTri] As String = "Q0057"
  Public Const [F157_CollateralCash] As String = "Q0058"
  Public Const [F158_CollateralSecurities] As String = "Q0059"
  Public Const [F159_OtherCollateral] As String = "Q0060"
  Public Const [F172_DirectClearingFlag] As String = "Q0061"
  ''' <summary>
  ''' Portfolio liquidity shares take seven consecutive keys, Q0062 to Q0068, ordered by rising day
  ''' range from 0–1 to over 365; the investor block Q0070 to Q0076 and the financing block Q0093 to
  ''' Q0099 repeat the same seven ranges in the same order.
  ''' </summary>
  Public Const [F178_PercPortLiqui0to1] As String = "Q0062"
  Public Const [F179_PercPortLiqui2to7] As String = "Q0063"
  Public Const [F180_PercPortLiqui8to30] As String = "Q0064"
  Public Const [F181_PercPortLiqui31to90] As String = "Q0065"
  Public Const [F182_PercPortLiqui91to180] As String = "Q0066"
  Public Const [F183_PercPortLiqui181to365] As String = "Q0067"
  Public Const [F184_PercPortLiquiOver365] As String = "Q0068"
  Public Const [F185_UnencumberedCash] As String = "Q0069"
  Public Const [F186_PercInvestLiqui0to1] As String = "Q0070"
  Public Const [F187_PercInvestLiqui2to7] As String = "Q0071"
  Public Const [F188_PercInvestLiqui8to30] As String = "Q0072"
  Public Const [F189_PercInvestLiqui31to90] As String = "Q0073"
  Public Const [F190_PercInvestLiqui91to180] As String = "Q0074"
  Public Const [F191_PercInvestLiqui181to365] As String = "Q0075"
  Public Const [F192_PercInvestLiquiOver365] As String = "Q0076"
  Public Const [F193_WithdrawalRedemptionFlag] As String = "Q0077"
  Public Const [F194_Frequency] As String = "Q0078"
  Public Const [F195_NoticePeriod] As String = "Q0079"
  Public Const [F196_LockUpPeriod] As String = "Q0080"
  Public Const [F197_SidePocketPerc] As String = "Q0081"
  Public Const [F198_GatesPerc] As String = "Q0082"
  Public Const [F199_DealingSuspensionPerc] As String = "Q0083"
  Public Const [F200_OtherArrangementType] As String = "Q0084"
  Public Const [F201_OtherArrangementPerc] As String = "Q0085"
  Public Const [F202_TotalArrangementPerc] As String = "Q0086"
  Public Const [F203_InvestorPTF] As String = "Q0087"
  Public Const [F204_DisclosureTermsPTF] As String = "Q0088"
  Public Const [F205_LiquidityTermsPTF] As String = "Q0089"
  Public Const [F206_FreeTermsPTF] As String = "Q0090"
  Public Const [F207_OtherTermsPTF] As String = "Q0091"
  Public Const [F210_AvailableFinancing] As String = "Q0092"
  Public Const [F211_PercFinancing0to1] As String = "Q0093"
  Public Const [F212_PercFinancing2to7] As String = "Q0094"
  Public Const [F213_PercFinancing8to30] As String = "Q0095"
  Public Const [F214_PercFinancing31to90] As String = "Q0096"
  Public Const [F215_PercFinancing91to180] As String = "Q0097"
  Public Const [F216_PercFinancing181to365] As String = "Q0098"
  Public Const [F217_PercFinancingOver365] As String = "Q0099"
  ''' <summary>
  ''' No constant uses Q0100; the keys step from Q0099 straight to Q0101.
  ''' </summary>
  Public Const [F218_OpenPositionsTotal] As String = "Q0101"
  ''' <summary>
  ''' Each monthly block takes twelve consecutive keys in January-to-December order: gross returns
  ''' Q0102–Q0113, net returns Q0114–Q0125, NAV changes Q0126–Q0137, subscriptions Q0138–Q0149 and
  ''' redemptions Q0150–Q0161. Month n of a block is its January key plus n − 1, e.g. net return for
  ''' March (n = 3) is Q0114 + 2 = Q0116.
  ''' </summary>
  Public Const [F219_GrossInvestReturnJan] As String = "Q0102"
  Public Const [F220_GrossInvestReturnFeb] As String = "Q0103"
  Public Const [F221_GrossInvestReturnMar] As String = "Q0104"
  Public Const [F222_GrossInvestReturnApr] As String = "Q0105"
  Public Const [F223_GrossInvestReturnMay] As String = "Q0106"
  Public Const [F224_GrossInvestReturnJun] As String = "Q0107"
  Public Const [F225_GrossInvestReturnJul] As String = "Q0108"
  Public Const [F226_GrossInvestReturnAug] As String = "Q0109"
  Public Const [F227_GrossInvestReturnSep] As String = "Q0110"
  Public Const [F228_GrossInvestReturnOct] As String = "Q0111"
  Public Const [F229_GrossInvestReturnNov] As String = "Q0112"
  Public Const [F230_GrossInvestReturnDec] As String = "Q0113"
  Public Const [F231_NetInvestReturnJan] As String = "Q0114"
  Public Const [F232_NetInvestReturnFeb] As String = "Q0115"
  Public Const [F233_NetInvestReturnMar] As String = "Q0116"
  Public Const [F234_NetInvestReturnApr] As String = "Q0117"
  Public Const [F235_NetInvestReturnMay] As String = "Q0118"
  Public Const [F236_NetInvestReturnJun] As String = "Q0119"
  Public Const [F237_NetInvestReturnJul] As String = "Q0120"
  Public Const [F238_NetInvestReturnAug] As String = "Q0121"
  Public Const [F239_NetInvestReturnSep] As String = "Q0122"
  Public Const [F240_NetInvestReturnOct] As String = "Q0123"
  Public Const [F241_NetInvestReturnNov] As String = "Q0124"
  Public Const [F242_NetInvestReturnDec] As String = "Q0125"
  Public Const [F243_NAVChangeJan] As String = "Q0126"
  Public Const [F244_NAVChangeFeb] As String = "Q0127"
  Public Const [F245_NAVChangeMar] As String = "Q0128"
  Public Const [F246_NAVChangeApr] As String = "Q0129"
  Public Const [F247_NAVChangeMay] As String = "Q0130"
  Public Const [F248_NAVChangeJun] As String = "Q0131"
  Public Const [F249_NAVChangeJul] As String = "Q0132"
  Public Const [F250_NAVChangeAug] As String = "Q0133"
  Public Const [F251_NAVChangeSep] As String = "Q0134"
  Public Const [F252_NAVChangeOct] As String = "Q0135"
  Public Const [F253_NAVChangeNov] As String = "Q0136"
  Public Const [F254_NAVChangeDec] As String = "Q0137"
  Public Const [F255_SubscriptionsJan] As String = "Q0138"
  Public Const [F256_SubscriptionsFeb] As String = "Q0139"
  Public Const [F257_SubscriptionsMar] As String = "Q0140"
  Public Const [F258_SubscriptionsApr] As String = "Q0141"
  Public Const [F259_SubscriptionsMay] As String = "Q0142"
  Public Const [F260_SubscriptionsJun] As String = "Q0143"
  Public Const [F261_SubscriptionsJul] As String = "Q0144"
  Public Const [F262_SubscriptionsAug] As String = "Q0145"
  Public Const [F263_SubscriptionsSep] As String = "Q0146"
  Public Const [F264_SubscriptionsOct] As String = "Q0147"
  Public Const [F265_SubscriptionsNov] As String = "Q0148"
  Public Const [F266_SubscriptionsDec] As String = "Q0149"
  Public Const [F267_RedemptionsJan] As String = "Q0150"
  Public Const [F268_RedemptionsFeb] As String = "Q0151"
  Public Const [F269_RedemptionsMar] As String = "Q0152"
  Public Const [F270_RedemptionsApr] As String = "Q0153"
  Public Const [F271_RedemptionsMay] As String = "Q0154"
  Public Const [F272_RedemptionsJun] As String = "Q0155"
  Public Const [F273_RedemptionsJul] As String = "Q0156"
  Public Const [F274_RedemptionsAug] As String = "Q0157"
  Public Const [F275_RedemptionsSep] As String = "Q0158"
  Public Const [F276_RedemptionsOct] As String = "Q0159"
  Public Const [F277_RedemptionsNov] As String = "Q0160"
  Public Const [F278_RedemptionsDec] As String = "Q0161"
  Public Const [F279_StressTest15] As String = "Q0162"
  Public Const [F280_StressTest16] As String = "Q0163"
  Public Const [F281_RehypothecationFlag] As String = "Q0164"
  Public Const [F282_RehypothecatedPerc] As String = "Q0165"
  Public Const [F283_UnsecuredBorrowing] As String = "Q0166"
  Public Const [F284_SCBPrimeBroker] As String = "Q0167"
  Public Const [F285_SCBReverseRepo] As String = "Q0168"
  Public Const [F286_SCBOther] As String = "Q0169"
  Public Const [F287_ExTradedDerivatives] As String = "Q0170"
  Public Const [F288_OTCDerivatives] As String = "Q0171"
  Public Const [F289_SPosBorrowedSecuritiesVal] As String = "Q0172"
  ''' <summary>
  ''' The two leverage keys close the F-numbered run, which covers Q0001 to Q0174 with only Q0100
  ''' left out.
  ''' </summary>
  Public Const [F294_LevGrossMethod] As String = "Q0173"
  Public Const [F295_LevCommitmentMethod] As String = "Q0174"
  ''' <summary>
  ''' From here the names carry no F number and the keys continue at Q0175; Q0177, Q0194 and Q0200
  ''' are not assigned, so the count of names is not the count of keys.
  ''' </summary>
  Public Const [AenderungStammdaten] As String = "Q0175"
  Public Const [Bilanzstichtag] As String = "Q0176"
  Public Const [Fehl_AnteilUeber10] As String = "Q0178"
  Public Const [Fehl_Beteiligung] As String = "Q0179"
  Public Const [Fehl_BeteiligungVorjahr] As String = "Q0180"
  Public Const [Fehl_BsUeber3] As String = "Q0181"
  Public Const [Fehl_DreiJahreMeldeFrei] As String = "Q0182"
  Public Const [GroupDependency] As String = "Q0183"
  Public Const [KonzernBeschaeftigte] As String = "Q0184"
  Public Const [KonzernBilanzsumme] As String = "Q0185"
  Public Const [KonzernInterneFNr] As String = "Q0186"
  Public Const [KonzernName] As String = "Q0187"
  Public Const [KonzernSitz] As String = "Q0188"
  Public Const [KonzernUmsatz] As String = "Q0189"
  Public Const [KonzernWirtschaftszweig] As String = "Q0190"
  Public Const [Korrekturmeldung] As String = "Q0191"
  Public Const [MelderBeschaeftigte] As String = "Q0192"
  Public Const [MelderBilanzsumme] As String = "Q0193"
  Public Const [MelderUmsatz] As String = "Q0195"
  Public Const [MelderWirtschaftszweig] As String = "Q0196"
  Public Const [Nachmeldung] As String = "Q0197"
  ''' <summary>
  ''' Referencing an Obsolete member compiles with a warning rather than an error, and the constant
  ''' keeps its key, so giving Q0198 to a new name would leave two names for one key.
  ''' </summary>
  <Obsolete>
  Public Const [NationaleBilanz] As String = "Q0198"
  Public Const [Storno] As String = "Q0199"
  Public Const [MelderSelbstaendig] As String = "Q0201"
  Public Const [NeuMeldungGrund] As String = "Q0202"
  Public Const [Mitteilung] As String = "Q0203"
  Public Const [Unterfreigrenze] As String = "Q0204"
  Public Const [Zahlungsmeldung] As String = "Q0205"
  Public Const [Aenderungsmeldung] As String = "Q0206"
  Public Const [GrundAenderungsmeldung] As String = "Q0207"
  Public Const [GrundErstmeldung] As String = "Q0208"
  Public Const [GesellschaftISIN] As String = "Q0209"
  Public Const [GesellschaftName] As String = "Q0210"
  Public Const [GesellschaftSitzland] As String = "Q0211"
  Public Const [DocType] As String = "Q0212"
  Public Const [NilReport] As String = "Q0213"
  Public Const [Testmeldung] As String = "Q0214"
  Public Const [ConcernedMS] As String = "Q0215"
  Public Const [DAC6_Amount] As String = "Q0216"
  Public Const [DAC6_Type] As String = "Q0217"
  Public Const [DisclosureDescriptionDE] As String = "Q0218"
  Public Const [DisclosureDescriptionEN] As String = "Q0219"
  Public Const [DisclosureImplementingDate] As String = "Q0220"
  Public Const [DisclosureName] As String = "Q0221"
  Public Const [DisclosureReason] As String = "Q0222"
  Public Const [Hallmarks] As String = "Q0223"
  Public Const [HallmarkDescriptionDE] As String = "Q0224"
  Public Const [HallmarkDescriptionEN] As String = "Q0225"
  Public Const [MainBenefitTest] As String = "Q0226"
  Public Const [MarketableArrangement] As String = "Q0227"
  Public Const [Nexus] As String = "Q0228"
  Public Const [ReceivingCountries] As String = "Q0229"
  Public Const [Role] As String = "Q0230"
  Public Const [Unit] As String = "Q0231"
  Public Const [ArrangementID] As String = "Q0232"
  Public Const [DisclosureID] As String = "Q0233"
  Public Const [RefDisclosureID] As String = "Q0234"
  ''' <summary>
  ''' TangibleAssets and PersonnelExpenses are marked the same way and still occupy Q0235 and Q0236
  ''' between the active Q0234 and Q0237.
  ''' </summary>
  <Obsolete>
  Public Const [TangibleAssets] As String = "Q0235"
  <Obsolete>
  Public Const [PersonnelExpenses] As String = "Q0236"
  Public Const [GroupCountry] As String = "Q0237"
  ''' <summary>
  ''' No keys are declared from Q0238 to Q0499; the numbering resumes at Q0500 for six keys, Q0500
  ''' to Q0505.
  ''' </summary>
  Public Const [Produkt] As String = "Q0500"
  Public Const [Typ] As String = "Q0501"
  Public Const [LastFileCreated] As String = "Q0502"
  Public Const [LastFileApproved] As String = "Q0503"
  Public Const [LastFileSubmitted] As String = "Q0504"
  Public Const [BaFinID] As String = "Q0505"
  ''' <summary>
  ''' PlanID and MeldungsKopfID have a letter in the fourth character, unlike the all-digit keys
  ''' around them.
  ''' </summary>
  Public Const [PlanID] As String = "Q06P0"
  Public Const [MeldungsKopfID] As String = "Q06Q3"
  <Obsolete>
  Public Const [Periode] As String = "Q0800"
  ''' <summary>
  ''' Bemerkung is Q0801 and the next constant is Erstmeldung at Q0813, so Q0802 to Q0812 are unused
  ''' in this class.
  ''' </summary>
  Public Const [Bemerkung] As String = "Q0801"
  Public Const [Erstmeldung] As String = "Q0813"
  Public Const [Forms] As String = "Q0814"
  Public Const [ParentFondsRelation] As String = "Q0815"
  Public Const [ParentFondsISIN] As String = "Q0816"
  Public Const [FinalReport] As String = "Q0817"
  ''' <summary>
  ''' The Changed-to-Owner keys end in 900, 901, 903, 904, 907, 908 and 999 in every class, so
  ''' ML.Created is Q0903 while MK.Created is Q3903.
  ''' </summary>
  Public Const [Changed] As String = "Q0900"
  Public Const [Replicationdate] As String = "Q0901"
  Public Const [Created] As String = "Q0903"
  Public Const [CreatedBy] As String = "Q0904"
  Public Const [Modified] As String = "Q0907"
  Public Const [ModifiedBy] As String = "Q0908"
  Public Const [Owner] As String = "Q0999"
End Class

''' <summary>
''' Fields of the Q1 table; besides the common Changed-to-Owner endings it adds ConfigHash and
''' ConfigPath at Q1914 and Q1917, as MT does at Q2914 and Q2917.
''' </summary>
Public Class MA
  Public Const TableID As String = "Q1"
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(MA.TableID)
    End Get
  End Property

  Public Const [ID] As String = "Q1000"
  ''' <summary>
  ''' PostenTypNeg and PostenTyp differ only in the third character (Q13P5 and Q16P5); only
  ''' PostenTypNeg is Obsolete, so code that references it gets a warning.
  ''' </summary>
  <Obsolete>
  Public Const [PostenTypNeg] As String = "Q13P5"
  Public Const [PostenTyp] As String = "Q16P5"
  Public Const [Typ] As String = "Q16Q2"
  Public Const [Keyword] As String = "Q1800"
  Public Const [Datamodel] As String = "Q1801"
  Public Const [Pflichtfelder] As String = "Q1802"
  Public Const [Pflichtangabe] As String = "Q1803"
  Public Const [Sort] As String = "Q1804"
  ''' <summary>
  ''' The three Obsolete constants still occupy Q1805 to Q1807, between Sort at Q1804 and IstKto at
  ''' Q1808.
  ''' </summary>
  <Obsolete>
  Public Const [Berechnung] As String = "Q1805"
  <Obsolete>
  Public Const [Bezeichnung] As String = "Q1806"
  <Obsolete>
  Public Const [Feld] As String = "Q1807"
  Public Const [IstKto] As String = "Q1808"
  Public Const [Description] As String = "Q1809"
  Public Const [Format] As String = "Q1810"
  Public Const [Period] As String = "Q1811"
  Public Const [DataType] As String = "Q1812"
  Public Const [Tag] As String = "Q1813"
  Public Const [Path] As String = "Q1814"
  Public Const [History] As String = "Q1815"
  Public Const [Changed] As String = "Q1900"
  Public Const [Replicationdate] As String = "Q1901"
  Public Const [Created] As String = "Q1903"
  Public Const [CreatedBy] As String = "Q1904"
  Public Const [Modified] As String = "Q1907"
  Public Const [ModifiedBy] As String = "Q1908"
  Public Const [ConfigHash] As String = "Q1914"
  Public Const [ConfigPath] As String = "Q1917"
  Public Const [Owner] As String = "Q1999"
End Class

''' <summary>
''' Fields of the Q2 table: a short run from Q2800 to Q2804, plus the common Changed-to-Owner
''' endings and the same ConfigHash and ConfigPath endings as MA.
''' </summary>
Public Class MT
  Public Const TableID As String = "Q2"
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(MT.TableID)
    End Get
  End Property

  Public Const [ID] As String = "Q2000"
  Public Const [Name] As String = "Q2800"
  Public Const [Intervall] As String = "Q2801"
  Public Const [Frist] As String = "Q2802"
  Public Const [Empfaenger] As String = "Q2803"
  Public Const [Description] As String = "Q2804"
  Public Const [Changed] As String = "Q2900"
  Public Const [Replicationdate] As String = "Q2901"
  Public Const [Created] As String = "Q2903"
  Public Const [CreatedBy] As String = "Q2904"
  Public Const [Modified] As String = "Q2907"
  Public Const [ModifiedBy] As String = "Q2908"
  Public Const [ConfigHash] As String = "Q2914"
  Public Const [ConfigPath] As String = "Q2917"
  Public Const [Owner] As String = "Q2999"
End Class

''' <summary>
''' Fields of the Q3 table; names also found in ML map to different keys here, e.g.
''' MK.LastFileCreated is Q3503 while ML.LastFileCreated is Q0502.
''' </summary>
Public Class MK
  Public Const TableID As String = "Q3"
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(MK.TableID)
    End Get
  End Property

  Public Const [ID] As String = "Q3000"
  ''' <summary>
  ''' Konzern and Gesellschaft end in a letter (Q332A, Q362A), unlike the numeric keys in the rest
  ''' of MK.
  ''' </summary>
  Public Const [Konzern] As String = "Q332A"
  Public Const [Gesellschaft] As String = "Q362A"
  ''' <summary>
  ''' The three Files keys Q3500–Q3502 and the three LastFile keys Q3503–Q3505 list Created,
  ''' Approved and Submitted in the same order, so each LastFile key is its Files key plus 3.
  ''' </summary>
  Public Const [FilesCreated] As String = "Q3500"
  Public Const [FilesApproved] As String = "Q3501"
  Public Const [FilesSubmitted] As String = "Q3502"
  Public Const [LastFileCreated] As String = "Q3503"
  Public Const [LastFileApproved] As String = "Q3504"
  Public Const [LastFileSubmitted] As String = "Q3505"
  ''' <summary>
  ''' Periode at Q3800 through Submitter at Q3837 form an unbroken run of 38 keys.
  ''' </summary>
  Public Const [Periode] As String = "Q3800"
  Public Const [Bemerkung] As String = "Q3801"
  Public Const [Testmeldung] As String = "Q3802"
  Public Const [Dateinummer] As String = "Q3803"
  Public Const [Datei] As String = "Q3804"
  Public Const [ErstellerPortalID] As String = "Q3805"
  Public Const [ErstellerName] As String = "Q3806"
  Public Const [ErstellerTelefon] As String = "Q3807"
  Public Const [ErstellerMail] As String = "Q3808"
  Public Const [ErstellerTelefax] As String = "Q3809"
  Public Const [ErstellerAbteilung] As String = "Q3810"
  Public Const [ErstellerAnrede] As String = "Q3811"
  Public Const [ErstellerVorname] As String = "Q3812"
  Public Const [Schlussmeldung] As String = "Q3813"
  Public Const [Art] As String = "Q3814"
  Public Const [Empfaenger] As String = "Q3815"
  ''' <summary>
  ''' The M-prefixed names have their own numbering, which does not match the key either:
  ''' M004_FilingType is Q3816 and M038_FXRefRateDescription is Q3833.
  ''' </summary>
  Public Const [M004_FilingType] As String = "Q3816"
  Public Const [M005_AIFMContentType] As String = "Q3817"
  Public Const [M006_PeriodStartDate] As String = "Q3818"
  Public Const [M007_PeriodEndDate] As String = "Q3819"
  Public Const [M008_PeriodType] As String = "Q3820"
  Public Const [M009_PeriodYear] As String = "Q3821"
  Public Const [M010_ChangeFrequencyCode] As String = "Q3822"
  Public Const [M011_ChangeContentsCode] As String = "Q3823"
  Public Const [M012_ChangeObligationQuarter] As String = "Q3824"
  Public Const [M013_LastReportFlag] As String = "Q3825"
  Public Const [M016_ReportCode] As String = "Q3826"
  Public Const [M021_NoReportFlag] As String = "Q3827"
  Public Const [M033_TotalAuMAmountEuro] As String = "Q3828"
  Public Const [M034_TotalAUMAmountBC] As String = "Q3829"
  Public Const [M035_BaseCurrency] As String = "Q3830"
  Public Const [M036_FXRefRateType] As String = "Q3831"
  Public Const [M037_FXRate] As String = "Q3832"
  Public Const [M038_FXRefRateDescription] As String = "Q3833"
  Public Const [Korrekturmeldung] As String = "Q3834"
  Public Const [Storno] As String = "Q3835"
  Public Const [DocType] As String = "Q3836"
  Public Const [Submitter] As String = "Q3837"
  Public Const [Changed] As String = "Q3900"
  Public Const [Replicationdate] As String = "Q3901"
  Public Const [Created] As String = "Q3903"
  Public Const [CreatedBy] As String = "Q3904"
  Public Const [Modified] As String = "Q3907"
  Public Const [ModifiedBy] As String = "Q3908"
  ''' <summary>
  ''' The ending 913 appears only in MK among these classes; MA and MT use 914 and 917 instead.
  ''' </summary>
  Public Const [HideLog] As String = "Q3913"
  Public Const [Owner] As String = "Q3999"
End Class

End Namespace
