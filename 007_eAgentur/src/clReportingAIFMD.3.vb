' Turns one AIF data object into the XML fragment of an AIFMD AIF record, using Visual Basic XML
' literals with embedded expressions. Field values come from three places on the AIF: its numbered
' properties, its fund object (oFonds) and its grouped detail rows. Report-wide values come from
' the class's Meldung, Gesellschaft and DataBlock members. Validation results are not thrown. Each
' becomes an <Error> element with a BafinID and German Info text, placed inside the tree beside
' the field it checks. Which sections appear depends on the AIF content type, the no-reporting
' flag and whether the recipient is ESMA_GB.
Imports System.Globalization
Imports Newtonsoft.Json

Partial Public Class clReportingAIFMD
    ''' <summary>
    ''' Builds the whole record in one expression and returns the child nodes of a throwaway
    ''' &lt;dummy&gt; root. The caller therefore receives an XComment followed by the AIFRecordInfo
    ''' element, without the wrapper. Repeating blocks come from AIF.GetDetails with a field-range
    ''' key such as "F058-F061". The overload that also takes a count (5, 10 or 3 here) yields
    ''' key/value pairs. Their key is handed to ElementOrNothing as the third argument beside the
    ''' row's own ranking, and the F103 group uses Coalesce to fall back from the row ranking to
    ''' that key. The "F058-F061" rows are read five times, each time filtered by a different
    ''' strategy-code list.
    ''' </summary>
    Function GetXMLAIF(AIF As clAIFMD_AIF) As IEnumerable(Of XNode)
        ' Inside this With block every leading-dot member reads from AIF, including those written
        ' inside the lambdas. Undotted names such as Meldung, Gesellschaft, DataBlock and the
        ' helper functions belong to the class, while the lambda parameter (Detail or kvp) is the
        ' current detail row. The If(...) operator evaluates only the chosen branch. So when
        ' F023_NoReportingFlag is True, no part of AIFCompleteDescription is built and the record
        ' ends after AIFNoReportingFlag. F137 becomes "NA" when Nothing; otherwise it is formatted
        ' with N2 in en-US, so 1234.5 is written as "1,234.50".
        With AIF
            ' True when the content type is 2 or 4. It gates two blocks: AIFIndividualInfo
            ' (exposures, risk profile, liquidity, historical returns, stress tests) and
            ' AIFLeverageArticle24-2. Worked cases with the flag below: type 2 gives
            ' AIFIndividualInfo and the 24-2 leverage block only. Type 4 gives both leverage
            ' blocks. Type 5 gives only AIFLeverageArticle24-4. Types 1 and 3 give neither, so
            ' AIFLeverageInfo stays an empty element marked Optional="true".
            Dim bAIF2_4Applies As Boolean = IsOneOf(.F005_ContentType, 2, 4)
            ' True when the content type is 4 or 5. It gates AIFLeverageArticle24-4, which lists
            ' up to five ranked borrowing sources from "F296-F301". It also gates the four Error
            ' elements for missing F283 to F286 borrowing amounts. Those errors sit inside the
            ' 24-2 block, which is built only for types 2 and 4. Both conditions therefore hold
            ' together only for type 4: there an absent F284_SCBPrimeBroker yields its Error,
            ' while for type 2 it yields nothing.
            Dim bAIF2_4NoReportingApplies As Boolean = IsOneOf(.F005_ContentType, 4, 5)

            ' An embedded expression that evaluates to Nothing adds no node, which is how
            ' ElementOrNothing and If(..., Nothing) leave elements out. An embedded IEnumerable
            ' from Select is flattened into sibling children. Inner <dummy>...</dummy>.Nodes
            ' splices several siblings in under one condition: the FX fields appear only when the
            ' base currency text is not "EUR", and exposure details only when the asset type is
            ' not "NTA" or "NTA_NTA". For ESMA_GB, F080 becomes UKNAVRate and F081
            ' EuropeNonUKNAVRate, while F089 becomes UKAUMRate and F088 EuropeNonUKAUMRate. Each
            ' geographic group raises an Error unless its eight values sum to exactly 100, e.g.
            ' 30+70+0×6.
            Return <dummy>
                       <%= New XComment("!" & .oFonds.Key.ToString) %>
                       <AIFRecordInfo>
                           <!-- F004 - F013 -->
                           <%= ElementOrNothing("FilingType", Meldung.M004_FilingType) %>
                           <%= ElementOrNothing("AIFContentType", .F005_ContentType) %>
                           <%= ElementOrNothing("ReportingPeriodStartDate", .F006_ReportPeriodStartDate) %>
                           <%= If(clAIFMD_AIF.IsReportingStartDateValid(.F006_ReportPeriodStartDate, Meldung.Key, DataBlock), Nothing, <Error BafinID="CAF-003" Info="AIF - 'Period start date' muss der erste Kalendertag eines Quartals sein."/>) %>
                           <%= ElementOrNothing("ReportingPeriodEndDate", .F007_ReportPeriodEndDate) %>
                           <%= ElementOrNothing("ReportingPeriodType", .F008_ReportPeriodType) %>
                           <%= ElementOrNothing("ReportingPeriodYear", .F009_ReportPeriodYear) %>
                           <%= ElementOrNothing("AIFReportingObligationChangeFrequencyCode", .F010_ChangeFrequencyCode) %>
                           <%= ElementOrNothing("AIFReportingObligationChangeContentsCode", .F011_ChangeContentsCode) %>
                           <%= ElementOrNothing("AIFReportingObligationChangeQuarter", .F012_ChangeObligationQuarter) %>
                           <%= If(clAIFMD_AIFM.IsChangeObligationQuarterValid(.F012_ChangeObligationQuarter, .F010_ChangeFrequencyCode, MakeInt(.F011_ChangeContentsCode)), Nothing, <Error BafinID="CAF-006" Info="AIF - Das Feld 'Change obligation quarter' muss befüllt werden, falls 'Change contents code' oder 'change frequency code' angegeben ist, und ist andernfalls verboten"/>) %>
                           <%= ElementOrNothing("LastReportingFlag", .F013_LastReportFlag) %>
                           <Assumptions Optional="true">
                               <!-- F014 - F015 -->
                               <%= .GetDetails("F014-F015").Select(Function(Detail) Detail.GetAssumption(Meldung.Empfaenger)) %>
                           </Assumptions>
                           <!-- F016 - F023 -->
                           <%= ElementOrNothing("AIFMNationalCode", Gesellschaft.BaFinID) %>
                           <%= ElementOrNothing("AIFNationalCode", .oFonds.BaFinID) %>
                           <%= ElementOrNothing("AIFName", .oFonds.GetAddress.Firma) %>
                           <%= If(Meldung.Empfaenger <> "ESMA_GB", ElementOrNothing("AIFEEAFlag", True), Nothing) %>
                           <%= ElementOrNothing("AIFReportingCode", .F020_AIFReportCode) %>
                           <%= ElementOrNothing("AIFDomicile", MakeText(.oFonds.GetField("21608"))) %>
                           <%= If(clAIFMD_AIF.IsLegalBasisValid(MakeText(.oFonds.GetField("21608"))), <Error Info="AIF - Das Feld 'Rechtsgrundlage' muss einen gültigen Wert enthalten"/>, Nothing) %>
                           <%= ElementOrNothing("InceptionDate", MakeDate(.oFonds.GetField("21861"))) %>
                           <%= ElementOrNothing("AIFNoReportingFlag", .F023_NoReportingFlag) %>
                           <%= If(Not(.F023_NoReportingFlag),
                                  <AIFCompleteDescription>
                                      <!-- F024 - F032 -->
                                      <AIFPrincipalInfo>
                                          <AIFIdentification>
                                              <%= ElementOrNothing("AIFIdentifierLEI", .oFonds.GetAddress.LegalEntityID) %>
                                              <%= ElementOrNothing("AIFIdentifierISIN", MakeText(.oFonds.GetField("21843"))) %>
                                              <%= <NotImplemented comment="fields do not exist">
                                                      <!-- 
									   <%= ElementOrNothing("AIFIdentifierCUSIP", Detail.F044_MNationalCode) %>
									   <%= ElementOrNothing("AIFIdentifierSEDOL", Detail.F044_MNationalCode) %>
									   <%= ElementOrNothing("AIFIdentifierTicker", Detail.F044_MNationalCode) %>
									   <%= ElementOrNothing("AIFIdentifierRIC", Detail.F044_MNationalCode) %>
									   <%= ElementOrNothing("AIFIdentifierECB", Detail.F044_MNationalCode) %>
									   <OldAIFIdentifierNCA>
										   <%= ElementOrNothing("ReportingMemberState", Detail.F044_MNationalCode) %>
										   <%= ElementOrNothing("AIFNationalCode", Detail.F044_MNationalCode) %>
									   </OldAIFIdentifierNCA>
									   -->
                                                  </NotImplemented> %>
                                          </AIFIdentification>
                                          <!-- F033 -->
                                          <%= ElementOrNothing("ShareClassFlag", .F033_SCFlag) %>
                                          <!-- F034 - F040 -->
                                          <ShareClassIdentification Optional="true">
                                              <%= .GetDetails("F034-F040").Select(
                                                      Function(Detail) As XElement
                                                      End Function) %>
                                          </ShareClassIdentification>
                                          <AIFDescription>
                                              <!-- F041 -->
                                              <AIFMasterFeederStatus>
                                                  <%= .F041_MasterFeederStatus %>
                                              </AIFMasterFeederStatus>
                                              <!-- F042 - F044 -->
                                              <MasterAIFsIdentification Optional="true">
                                                  <%= .GetDetails("F042-F044").Select(
                                                          Function(Detail)
                                                              Return <MasterAIFIdentification>
                                                                         <%= ElementOrNothing("AIFName", Detail.F042_MAIFName) %>
                                                                         <AIFIdentifierNCA>
                                                                             <%= ElementOrNothing("ReportingMemberState", Detail.F043_MReportingMemberState) %>
                                                                             <%= ElementOrNothing("AIFNationalCode", Detail.F044_MNationalCode) %>
                                                                         </AIFIdentifierNCA>
                                                                     </MasterAIFIdentification>
                                                          End Function) %>
                                              </MasterAIFsIdentification>
                                              <!-- F044 - F047 -->
                                              <PrimeBrokers Optional="true">
                                                  <%= .GetDetails("F045-F047").Select(
                                                          Function(Detail)
                                                              Return <PrimeBrokerIdentification>
                                                                         <EntityName><%= Detail.F045_PBName %></EntityName>
                                                                         <EntityIdentificationBIC><%= Detail.F047_PBBICCode %></EntityIdentificationBIC>
                                                                         <EntityIdentificationLEI><%= Detail.F046_PBLEICode %></EntityIdentificationLEI>
                                                                     </PrimeBrokerIdentification>
                                                          End Function) %>
                                              </PrimeBrokers>
                                              <!-- F049 - F052 -->
                                              <AIFBaseCurrencyDescription>
                                                  <BaseCurrency>
                                                      <%= .F049_BCofAIF %>
                                                  </BaseCurrency>
                                                  <AUMAmountInBaseCurrency>
                                                      <%= .F048_TotalAmountBC %>
                                                  </AUMAmountInBaseCurrency>
                                                  <%= If(MakeText(.F049_BCofAIF) = "EUR", Nothing,
                                                         <dummy>
                                                             <%= ElementOrNothing("FXEURReferenceRateType", .F051_BCEurFXRefRateType) %>
                                                             <%= ElementOrNothing("FXEURRate", .F050_BCEurFXRate) %>
                                                             <%= ElementOrNothing("FXEUROtherReferenceRateDescription", .F052_BCEurFXRefRateDescription) %>
                                                             <%= If(OtherFXRateNeedsDescription(.F051_BCEurFXRefRateType, .F052_BCEurFXRefRateDescription), <Error BafinID="CAF-" Info="AIF - Für den FX rate type 'other' ist eine Beschreibung erforderlich."/>, Nothing) %>
                                                             <%= If(FXRateDescriptionForbidden(.F051_BCEurFXRefRateType, .F052_BCEurFXRefRateDescription), <Error BafinID="CAF-" Info="AIF - Für den FX rate type 'ECB' darf keine Beschreibung vorhanden sein."/>, Nothing) %>
                                                             <%= If(ForeignCurrencyFXInformationMissing(.F049_BCofAIF, MakeText(.F050_BCEurFXRate)), <Error BafinID="CAF-030" Info="AIF - Die FX rate muss bei anderen Währungen als 'EUR' angegeben werden"/>, Nothing) %>
                                                             <%= If(ForeignCurrencyFXInformationMissing(.F049_BCofAIF, .F051_BCEurFXRefRateType), <Error BafinID="CAF-031" Info="AIF - Der FX rate type muss bei anderen Währungen als 'EUR' angegeben werden"/>, Nothing) %>
                                                         </dummy>.Nodes) %>
                                              </AIFBaseCurrencyDescription>
                                              <!-- F053 -->
                                              <AIFNetAssetValue>
                                                  <%= .F053_TotalNAV %>
                                              </AIFNetAssetValue>
                                              <!-- F054 - F057 -->
                                              <%= ElementOrNothing("FirstFundingSourceCountry", .F054_1stFundingSourceCountry) %>
                                              <%= ElementOrNothing("SecondFundingSourceCountry", .F055_2ndFundingSourceCountry) %>
                                              <%= ElementOrNothing("ThirdFundingSourceCountry", .F056_3rdFundingSourceCountry) %>
                                              <PredominantAIFType>
                                                  <%= .F057_PredominantAIFType %>
                                              </PredominantAIFType>
                                              <!-- F058 - F061 -->
                                              <HedgeFundInvestmentStrategies Optional="true">
                                                  <%= .GetDetails("F058-F061").
                                                          Where(Function(Detail) IsOneOf(
                                                              Detail.F058_InvestStrategyCode, "EQTY_LGBS", "EQTY_LGST", "EQTY_MTNL", "EQTY_STBS", "RELV_FXIA", "RELV_CBAR", "RELV_VLAR", "EVDR_DSRS", "EVDR_RAMA", "EVDR_EYSS", "CRED_LGST", "CRED_ABLG", "MACR_MACR", "MANF_CTAF", "MANF_CTAQ", "MULT_HFND", "OTHR_HFND")).
                                                          Select(Function(Detail)
                                                                     Return <HedgeFundStrategy>
                                                                                <HedgeFundStrategyType><%= Right(Detail.F058_InvestStrategyCode, 9) %></HedgeFundStrategyType>
                                                                                <PrimaryStrategyFlag><%= Detail.F059_PrimaryStrategy %></PrimaryStrategyFlag>
                                                                                <StrategyNAVRate><%= Detail.F060_InvestStrategyNAV %></StrategyNAVRate>
                                                                                <%= ElementOrNothing("StrategyTypeOtherDescription", Detail.F061_OtherStrategyType) %>
                                                                                <%= If(Detail.F058_InvestStrategyCode.Contains("OTHR_") AndAlso IsEmpty(Detail.F061_OtherStrategyType), <Error BafinID="CAF-" Info="Für den InvestStrategyCode 'OTHR' ist eine Beschreibung erforderlich."/>, Nothing) %>
                                                                            </HedgeFundStrategy>
                                                                 End Function) %>
                                              </HedgeFundInvestmentStrategies>
                                              <PrivateEquityFundInvestmentStrategies Optional="true">
                                                  <%= .GetDetails("F058-F061").
                                                          Where(Function(Detail) IsOneOf(
                                                              Detail.F058_InvestStrategyCode, "VENT_CAPL", "GRTH_CAPL", "MZNE_CAPL", "MULT_PEQF", "OTHR_PEQF")).
                                                          Select(Function(Detail)
                                                                     Return <PrivateEquityFundInvestmentStrategy>
                                                                                <PrivateEquityFundStrategyType><%= Right(Detail.F058_InvestStrategyCode, 9) %></PrivateEquityFundStrategyType>
                                                                                <PrimaryStrategyFlag><%= Detail.F059_PrimaryStrategy %></PrimaryStrategyFlag>
                                                                                <StrategyNAVRate><%= Detail.F060_InvestStrategyNAV %></StrategyNAVRate>
                                                                                <%= ElementOrNothing("StrategyTypeOtherDescription", Detail.F061_OtherStrategyType) %>
                                                                                <%= If(Detail.F058_InvestStrategyCode.Contains("OTHR_") AndAlso IsEmpty(Detail.F061_OtherStrategyType), <Error BafinID="CAF-" Info="Für den InvestStrategyCode 'OTHR' ist eine Beschreibung erforderlich."/>, Nothing) %>
                                                                            </PrivateEquityFundInvestmentStrategy>
                                                                 End Function) %>
                                              </PrivateEquityFundInvestmentStrategies>
                                              <RealEstateFundInvestmentStrategies Optional="true">
                                                  <%= .GetDetails("F058-F061").
                                                          Where(Function(Detail) IsOneOf(
                                                              Detail.F058_InvestStrategyCode, "RESL_REST", "COML_REST", "INDL_REST", "MULT_REST", "OTHR_REST")).
                                                          Select(Function(Detail)
                                                                     Return <RealEstateFundStrategy>
                                                                                <RealEstateFundStrategyType><%= Right(Detail.F058_InvestStrategyCode, 9) %></RealEstateFundStrategyType>
                                                                                <PrimaryStrategyFlag><%= Detail.F059_PrimaryStrategy %></PrimaryStrategyFlag>
                                                                                <StrategyNAVRate><%= Detail.F060_InvestStrategyNAV %></StrategyNAVRate>
                                                                                <%= ElementOrNothing("StrategyTypeOtherDescription", Detail.F061_OtherStrategyType) %>
                                                                                <%= If(Detail.F058_InvestStrategyCode.Contains("OTHR_") AndAlso IsEmpty(Detail.F061_OtherStrategyType), <Error BafinID="CAF-" Info="Für den InvestStrategyCode 'OTHR' ist eine Beschreibung erforderlich."/>, Nothing) %>
                                                                            </RealEstateFundStrategy>
                                                                 End Function) %>
                                              </RealEstateFundInvestmentStrategies>
                                              <FundOfFundsInvestmentStrategies Optional="true">
                                                  <%= .GetDetails("F058-F061").
                                                          Where(Function(Detail) IsOneOf(
                                                              Detail.F058_InvestStrategyCode, "FOFS_FHFS", "FOFS_PRIV", "OTHR_FOFS")).
                                                          Select(Function(Detail)
                                                                     Return <FundOfFundsStrategy>
                                                                                <FundOfFundsStrategyType><%= Right(Detail.F058_InvestStrategyCode, 9) %></FundOfFundsStrategyType>
                                                                                <PrimaryStrategyFlag><%= Detail.F059_PrimaryStrategy %></PrimaryStrategyFlag>
                                                                                <StrategyNAVRate><%= Detail.F060_InvestStrategyNAV %></StrategyNAVRate>
                                                                                <%= ElementOrNothing("StrategyTypeOtherDescription", Detail.F061_OtherStrategyType) %>
                                                                                <%= If(Detail.F058_InvestStrategyCode.Contains("OTHR_") AndAlso IsEmpty(Detail.F061_OtherStrategyType), <Error BafinID="CAF-" Info="Für den InvestStrategyCode 'OTHR' ist eine Beschreibung erforderlich."/>, Nothing) %>
                                                                            </FundOfFundsStrategy>
                                                                 End Function) %>
                                              </FundOfFundsInvestmentStrategies>
                                              <OtherFundInvestmentStrategies Optional="true">
                                                  <%= .GetDetails("F058-F061").
                                                          Where(Function(Detail) IsOneOf(
                                                              Detail.F058_InvestStrategyCode, "OTHR_COMF", "OTHR_EQYF", "OTHR_FXIF", "OTHR_INFF", "OTHR_OTHF")).
                                                          Select(Function(Detail)
                                                                     Return <OtherFundStrategy>
                                                                                <OtherFundStrategyType><%= Right(Detail.F058_InvestStrategyCode, 9) %></OtherFundStrategyType>
                                                                                <PrimaryStrategyFlag><%= Detail.F059_PrimaryStrategy %></PrimaryStrategyFlag>
                                                                                <StrategyNAVRate><%= Detail.F060_InvestStrategyNAV %></StrategyNAVRate>
                                                                                <%= ElementOrNothing("StrategyTypeOtherDescription", Detail.F061_OtherStrategyType) %>
                                                                                <%= If(Detail.F058_InvestStrategyCode.Contains("OTHR_") AndAlso IsEmpty(Detail.F061_OtherStrategyType), <Error BafinID="CAF-" Info="Für den InvestStrategyCode 'OTHR' ist eine Beschreibung erforderlich."/>, Nothing) %>
                                                                            </OtherFundStrategy>
                                                                 End Function) %>
                                              </OtherFundInvestmentStrategies>
                                              <!-- F062 -->
                                              <%= ElementOrNothing("HFTTransactionNumber", .F062_TransactionsHFT) %>
                                              <!-- F063 -->
                                              <%= ElementOrNothing("HFTBuySellMarketValue", .F063_MVofBuysSellsHFT) %>
                                          </AIFDescription>
                                          <MainInstrumentsTraded>
                                              <!-- F064 - F077 -->
                                              <%= .GetDetails("F064-F077", 5).Select(
                                                      Function(kvp)
                                                          Return <MainInstrumentTraded Optional="true">
                                                                     <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F064_Ranking), kvp.Key.ToString) %>
                                                                     <%= ElementOrNothing("SubAssetType", kvp.Value.F065_SubAssetType, "NTA_NTA_NOTA") %>
                                                                     <%= If(kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA", ElementOrNothing("InstrumentCodeType", kvp.Value.F066_InstrumentCodeType), Nothing) %>
                                                                     <%= If(kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA", ElementOrNothing("InstrumentName", kvp.Value.F067_InstrumentName), Nothing) %>
                                                                     <%= If(IsNotEmpty(kvp.Value.F068_ISIN) AndAlso kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA",
                                                                            <ISINInstrumentIdentification>
                                                                                <%= kvp.Value.F068_ISIN %>
                                                                            </ISINInstrumentIdentification>,
                                                                            If(IsNotEmpty(kvp.Value.F069_ExchangeCode) AndAlso IsNotEmpty(kvp.Value.F070_ExchangeProductCode) AndAlso
                                                                               IsNotEmpty(kvp.Value.F071_DerivativeType) AndAlso IsNotEmpty(kvp.Value.F072_PutCallIndentifier) AndAlso kvp.Value.F073_EzpiryDeliveryPromptDate > Nothing AndAlso
                                                                               (kvp.Value.F074_StrikePrice IsNot Nothing AndAlso kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA"),
                                                                               <AIIInstrumentIdentification>
                                                                                   <!-- F069 - F074 -->
                                                                                   <%= ElementOrNothing("AIIExchangeCode", kvp.Value.F069_ExchangeCode) %>
                                                                                   <%= ElementOrNothing("AIIProductCode", kvp.Value.F070_ExchangeProductCode) %>
                                                                                   <%= ElementOrNothing("AIIDerivativeType", kvp.Value.F071_DerivativeType) %>
                                                                                   <%= ElementOrNothing("AIIPutCallIdentifier", kvp.Value.F072_PutCallIndentifier) %>
                                                                                   <%= ElementOrNothing("AIIExpiryDate", kvp.Value.F073_EzpiryDeliveryPromptDate) %>
                                                                                   <%= ElementOrNothing("AIIStrikePrice", kvp.Value.F074_StrikePrice) %>
                                                                               </AIIInstrumentIdentification>,
                                                                               Nothing)) %>
                                                                     <%= If(kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA", ElementOrNothing("PositionValue", kvp.Value.F076_PositionValue), Nothing) %>
                                                                     <%= If(kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA", ElementOrNothing("PositionType", kvp.Value.F075_PositionType), Nothing) %>
                                                                     <%= If(kvp.Value.F065_SubAssetType <> "NTA_NTA_NOTA", ElementOrNothing("ShortPositionHedgingRate", kvp.Value.F077_ShortPositionHedging), Nothing) %>
                                                                 </MainInstrumentTraded>
                                                      End Function) %>
                                          </MainInstrumentsTraded>
                                          <!-- F078 - F093 -->
                                          <NAVGeographicalFocus>
                                              <%= ElementOrNothing("AfricaNAVRate", .F078_AfricaNAV) %>
                                              <%= ElementOrNothing("AsiaPacificNAVRate", .F079_AsiaPacificNAV) %>
                                              <%= If(Meldung.Empfaenger <> "ESMA_GB", ElementOrNothing("EuropeNAVRate", .F080_EuropeNAV), ElementOrNothing("UKNAVRate", .F080_EuropeNAV)) %>
                                              <%= If(Meldung.Empfaenger <> "ESMA_GB", ElementOrNothing("EEANAVRate", .F081_EuropeEEANAV), ElementOrNothing("EuropeNonUKNAVRate", .F081_EuropeEEANAV)) %>
                                              <%= ElementOrNothing("MiddleEastNAVRate", .F082_MiddleEastNAV) %>
                                              <%= ElementOrNothing("NorthAmericaNAVRate", .F083_NorthAmericaNAV) %>
                                              <%= ElementOrNothing("SouthAmericaNAVRate", .F084_SouthAmericaNAV) %>
                                              <%= ElementOrNothing("SupraNationalNAVRate", .F085_SupraNationalNAV) %>
                                              <%= If(.F078_AfricaNAV + .F079_AsiaPacificNAV + .F080_EuropeNAV + .F081_EuropeEEANAV + .F082_MiddleEastNAV + .F083_NorthAmericaNAV + .F084_SouthAmericaNAV + .F085_SupraNationalNAV = 100, Nothing, <Error BafinID="CAF-" Info="Die Felder in NAVGeographicalFocus müssen zusammen genau 100% ergeben."/>) %>
                                          </NAVGeographicalFocus>
                                          <AUMGeographicalFocus>
                                              <%= ElementOrNothing("AfricaAUMRate", .F086_AfricaAuMValue) %>
                                              <%= ElementOrNothing("AsiaPacificAUMRate", .F087_AsiaPacificAuMValue) %>
                                              <%= If(Meldung.Empfaenger <> "ESMA_GB", ElementOrNothing("EuropeAUMRate", .F088_EuropeAuMValue), Nothing) %>
                                              <%= If(Meldung.Empfaenger <> "ESMA_GB", ElementOrNothing("EEAAUMRate", .F089_EuropeEAAAuMValue), ElementOrNothing("UKAUMRate", .F089_EuropeEAAAuMValue)) %>
                                              <%= If(Meldung.Empfaenger <> "ESMA_GB", Nothing, ElementOrNothing("EuropeNonUKAUMRate", .F088_EuropeAuMValue)) %>
                                              <%= ElementOrNothing("MiddleEastAUMRate", .F090_MiddleEastAuMValue) %>
                                              <%= ElementOrNothing("NorthAmericaAUMRate", .F091_NorthAmericaAuMValue) %>
                                              <%= ElementOrNothing("SouthAmericaAUMRate", .F092_SouthAmericaAuMValue) %>
                                              <%= ElementOrNothing("SupraNationalAUMRate", .F093_SupraNationalAuMValue) %>
                                              <%= If(.F086_AfricaAuMValue + .F087_AsiaPacificAuMValue + .F088_EuropeAuMValue + .F089_EuropeEAAAuMValue + .F090_MiddleEastAuMValue + .F091_NorthAmericaAuMValue + .F092_SouthAmericaAuMValue + .F093_SupraNationalAuMValue = 100, Nothing, <Error BafinID="CAF-" Info="Die Felder in AUMGeographicalFocus müssen zusammen genau 100% ergeben."/>) %>
                                          </AUMGeographicalFocus>
                                          <PrincipalExposures Optional="true">
                                              <!-- F094 - F102 -->
                                              <%= .GetDetails("F094-F102", 10).Select(
                                                      Function(kvp)
                                                          Return <PrincipalExposure>
                                                                     <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F094_Ranking), kvp.Key.ToString) %>
                                                                     <AssetMacroType><%= Coalesce(kvp.Value.F095_MacroAssetType, "NTA") %></AssetMacroType>
                                                                     <%= If(Coalesce(kvp.Value.F095_MacroAssetType, "NTA") <> "NTA",
                                                                            <dummy>
                                                                                <%= ElementOrNothing("SubAssetType", kvp.Value.F096_SubAssetType) %>
                                                                                <%= ElementOrNothing("PositionType", kvp.Value.F097_PositionType) %>
                                                                                <%= ElementOrNothing("AggregatedValueAmount", kvp.Value.F098_SumValue) %>
                                                                                <%= ElementOrNothing("AggregatedValueRate", kvp.Value.F099_SumValuePerc) %>
                                                                                <%= If(IsNotEmpty(kvp.Value.F100_CounterpartyName),
                                                                                       <CounterpartyIdentification>
                                                                                           <%= ElementOrNothing("EntityName", kvp.Value.F100_CounterpartyName) %>
                                                                                           <%= ElementOrNothing("EntityIdentificationBIC", kvp.Value.F102_CounterpartyBIC) %>
                                                                                           <%= ElementOrNothing("EntityIdentificationLEI", kvp.Value.F101_CounterpartyLEI) %>
                                                                                       </CounterpartyIdentification>,
                                                                                       Nothing) %>
                                                                            </dummy>.Nodes,
                                                                            Nothing) %>
                                                                 </PrincipalExposure>
                                                      End Function) %>
                                          </PrincipalExposures>
                                          <MostImportantConcentration>
                                              <PortfolioConcentrations>
                                                  <!-- F103 - F112 -->
                                                  <%= .GetDetails("F103-F112", 5).Select(
                                                          Function(kvp)
                                                              Return <PortfolioConcentration>
                                                                         <Ranking><%= Coalesce(kvp.Value.F103_Ranking, kvp.Key).ToString %></Ranking>
                                                                         <AssetType><%= Coalesce(kvp.Value.F104_AssetTypeCode, "NTA_NTA") %></AssetType>
                                                                         <%= If(Coalesce(kvp.Value.F104_AssetTypeCode, "NTA_NTA") <> "NTA_NTA",
                                                                                <dummy>
                                                                                    <%= ElementOrNothing("PositionType", kvp.Value.F105_PositionType) %>
                                                                                    <MarketIdentification>
                                                                                        <!-- F106 -->
                                                                                        <MarketCodeType>
                                                                                            <%= kvp.Value.F106_MarketCodeType %>
                                                                                        </MarketCodeType>
                                                                                        <%= ElementOrNothing("MarketCode", kvp.Value.F107_MarketCode) %>
                                                                                    </MarketIdentification>
                                                                                    <%= ElementOrNothing("AggregatedValueAmount", kvp.Value.F108_AssetSum) %>
                                                                                    <%= ElementOrNothing("AggregatedValueRate", kvp.Value.F109_AssetSumPerc) %>
                                                                                    <%= If(MakeText(kvp.Value.F106_MarketCodeType) = "OTC",
                                                                                           <CounterpartyIdentification>
                                                                                               <%= ElementOrNothing("EntityName", kvp.Value.F110_CounterpartyName) %>
                                                                                               <%= ElementOrNothing("EntityIdentificationBIC", kvp.Value.F112_CounterpartyBIC) %>
                                                                                               <%= ElementOrNothing("EntityIdentificationLEI", kvp.Value.F111_CounterpartyLEI) %>
                                                                                           </CounterpartyIdentification>,
                                                                                           Nothing) %>
                                                                                </dummy>.Nodes,
                                                                                Nothing) %>
                                                                     </PortfolioConcentration>
                                                          End Function) %>
                                              </PortfolioConcentrations>
                                              <!-- F113 Typical deal/position size  -->
                                              <%= If(MakeText(.F113_PositionSizeType).ToUpper = "NONE", Nothing, ElementOrNothing("TypicalPositionSize", .F113_PositionSizeType)) %>
                                              <%= If(AIFTypeRequiresPositionSize(.F057_PredominantAIFType, .F113_PositionSizeType), <Error BafinID="CAF-" Info="Die Positionsgröße muss bei AIF type 'PEQF' angegeben werden"/>, Nothing) %>

                                              <AIFPrincipalMarkets>
                                                  <!-- F114 - F117 -->
                                                  <%= .GetDetails("F114-F117", 3).Select(
                                                          Function(kvp)
                                                              Return <AIFPrincipalMarket>
                                                                         <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F114_Ranking), kvp.Key.ToString) %>
                                                                         <MarketIdentification>
                                                                             <%= ElementOrNothing("MarketCodeType", kvp.Value.F115_CodeType, "NOT") %>
                                                                             <%= ElementOrNothing("MarketCode", kvp.Value.F116_MIC) %>
                                                                         </MarketIdentification>
                                                                         <%= ElementOrNothing("AggregatedValueAmount", kvp.Value.F117_Sum) %>
                                                                     </AIFPrincipalMarket>
                                                          End Function) %>
                                              </AIFPrincipalMarkets>
                                              <!-- F118 - F120 -->
                                              <InvestorConcentration>
                                                  <%= ElementOrNothing("MainBeneficialOwnersRate", .F118_BeneficiallyOwnedPerc) %>
                                                  <%= ElementOrNothing("ProfessionalInvestorConcentrationRate", .F119_ICPercProClients) %>
                                                  <%= ElementOrNothing("RetailInvestorConcentrationRate", .F120_ICPercRetailInvestors) %>
                                                  <%= .CheckConcentration %>
                                              </InvestorConcentration>
                                          </MostImportantConcentration>
                                      </AIFPrincipalInfo>
                                      <%= If(bAIF2_4Applies,
                                             <AIFIndividualInfo>
                                                 <IndividualExposure>
                                                     <!-- F121 - F124 -->
                                                     <AssetTypeExposures>
                                                         <%= .GetDetails("F121-F124").Select(
                                                                 Function(Detail)
                                                                     Return <AssetTypeExposure>
                                                                                <%= ElementOrNothing("SubAssetType", Detail.F121_SubAssetTypeCode) %>
                                                                                <%= ElementOrNothing("GrossValue", Detail.F122_GrossValue) %>
                                                                                <%= ElementOrNothing("LongValue", Detail.F123_LongValue) %>
                                                                                <%= ElementOrNothing("ShortValue", Detail.F124_ShortValue) %>
                                                                            </AssetTypeExposure>
                                                                 End Function) %>
                                                     </AssetTypeExposures>
                                                     <!-- F125 - F127 -->
                                                     <AssetTypeTurnovers>
                                                         <%= .GetDetails("F125-F127").Select(
                                                                 Function(Detail)
                                                                     Return <AssetTypeTurnover>
                                                                                <%= ElementOrNothing("TurnoverSubAssetType", Detail.F125_SubAssetTypeCode) %>
                                                                                <%= ElementOrNothing("MarketValue", Detail.F126_MarketValue) %>
                                                                                <%= ElementOrNothing("NotionalValue", Detail.F127_NotionalValue) %>
                                                                            </AssetTypeTurnover>
                                                                 End Function) %>
                                                     </AssetTypeTurnovers>
                                                     <!-- F128 - F130 -->
                                                     <CurrencyExposures Optional="true">
                                                         <%= .GetDetails("F128-F130").Select(
                                                                 Function(Detail)
                                                                     Return <CurrencyExposure>
                                                                                <%= ElementOrNothing("ExposureCurrency", Detail.F128_ExposureCurrency) %>
                                                                                <%= ElementOrNothing("LongPositionValue", Detail.F129_LongPosValue) %>
                                                                                <%= ElementOrNothing("ShortPositionValue", Detail.F130_ShortPosValue) %>
                                                                            </CurrencyExposure>
                                                                 End Function) %>
                                                     </CurrencyExposures>
                                                     <!-- F131 - F136 -->
                                                     <CompaniesDominantInfluence Optional="true">
                                                         <%= .GetDetails("F131-F136").Select(
                                                                 Function(Detail)
                                                                     Return <CompanyDominantInfluence>
                                                                                <CompanyIdentification>
                                                                                    <%= ElementOrNothing("EntityName", Detail.F131_CompanyName) %>
                                                                                    <%= ElementOrNothing("EntityIdentificationBIC", Detail.F133_CompanyBIC) %>
                                                                                    <%= ElementOrNothing("EntityIdentificationLEI", Detail.F132_CompanyLEI) %>
                                                                                </CompanyIdentification>
                                                                                <%= ElementOrNothing("TransactionType", Detail.F134_TransactionType) %>
                                                                                <%= ElementOrNothing("OtherTransactionTypeDescription", Detail.F135_OtherTransacTypeDesc) %>
                                                                                <%= ElementOrNothing("VotingRightsRate", Detail.F136_VotingRightsPerc) %>
                                                                            </CompanyDominantInfluence>
                                                                 End Function) %>
                                                     </CompaniesDominantInfluence>
                                                 </IndividualExposure>
                                                 <RiskProfile>
                                                     <MarketRiskProfile>
                                                         <!-- F137 Measure of risks -->
                                                         <AnnualInvestmentReturnRate><%= If(.F137_ExpectedInvestReturnPA Is Nothing, "NA", (MakeDecimal(.F137_ExpectedInvestReturnPA)).ToString("N2", New CultureInfo("en-US"))) %></AnnualInvestmentReturnRate>
                                                         <!-- F138 - F147 -->
                                                         <MarketRiskMeasures Optional="true">
                                                             <%= .GetDetails("F138-F147").Select(
                                                                     Function(Detail)
                                                                         Return <MarketRiskMeasure Optional="true">
                                                                                    <%= ElementOrNothing("RiskMeasureType", Detail.F138_RiskMeasureType) %>
                                                                                    <%= ElementOrNothing("RiskMeasureValue", Detail.F139_RiskMeasureValue) %>
                                                                                    <%= If(IsEmpty(Detail.F138_RiskMeasureType), <Error BafinID="CAF-" Info="Die Angabe für das feld 'risk measure type' ist für AIFs mit reporting obgliation 24(2) erforderlich"/>, Nothing) %>
                                                                                    <BucketRiskMeasureValues Optional="true">
                                                                                        <%= ElementOrNothing("LessFiveYearsRiskMeasureValue", Detail.F140_RMVBucketUnder5) %>
                                                                                        <%= ElementOrNothing("FifthteenYearsRiskMeasureValue", Detail.F141_RMVBucket5to15) %>
                                                                                        <%= ElementOrNothing("MoreFifthteenYearsRiskMeasureValue", Detail.F142_RMVBucketOver15) %>
                                                                                        <%= If(Not (CheckBucket(Detail.F138_RiskMeasureType, Detail.F140_RMVBucketUnder5) AndAlso
                                                                                                    CheckBucket(Detail.F138_RiskMeasureType, Detail.F141_RMVBucket5to15) AndAlso
                                                                                                    CheckBucket(Detail.F138_RiskMeasureType, Detail.F142_RMVBucketOver15)),
                                                                                               <Error BafinID="CAF-" Info="Für die Typen 'NET_DV01' und 'NET_CS01' ist die Angabe zu den 'measure values' verpflichtend, ansonsten ist die Angabe nicht erlaubt"/>, Nothing) %>
                                                                                    </BucketRiskMeasureValues>
                                                                                    <VegaRiskMeasureValues Optional="true">
                                                                                        <%= ElementOrNothing("CurrentMarketRiskMeasureValue", Detail.F143_RMVVegaExAtMarket) %>
                                                                                        <%= ElementOrNothing("LowerMarketRiskMeasureValue", Detail.F144_RMVVegaExUnderMarket) %>
                                                                                        <%= ElementOrNothing("HigherMarketRiskMeasureValue", Detail.F145_RMVVegaExOverMarket) %>
                                                                                    </VegaRiskMeasureValues>
                                                                                    <VARRiskMeasureValues Optional="true">
                                                                                        <%= ElementOrNothing("VARValue", Detail.F302_VARValue) %>
                                                                                        <%= ElementOrNothing("VARCalculationMethodCodeType", Detail.F146_VARCalcCodeType) %>
                                                                                    </VARRiskMeasureValues>
                                                                                    <%= ElementOrNothing("RiskMeasureDescription", Detail.F147_RiskMeasureDesc) %>
                                                                                    <%= If(Not CheckRiskMeasureDescriptionLength(Detail.F147_RiskMeasureDesc), <Error BafinID="CAF-" Info="Die Angaben im Feld 'risk measure description' übersteigen die zulässige Maximallänge"/>, Nothing) %>
                                                                                    <%= If(Not RiskMeasureDescriptionIsValid(Detail.F147_RiskMeasureDesc, Detail.F139_RiskMeasureValue, Detail.F140_RMVBucketUnder5, Detail.F141_RMVBucket5to15, Detail.F142_RMVBucketOver15, Detail.F143_RMVVegaExAtMarket, Detail.F144_RMVVegaExUnderMarket, Detail.F145_RMVVegaExOverMarket, Detail.F302_VARValue), <Error BafinID="CAF-" Info="Die Angabe im Feld 'description' ist ungültig oder fehlt. Die Beschreibung darf nur bei einem Wert von 0 angegeben werden und ist dann Pflicht."/>, Nothing) %>
                                                                                    <%= If(Not ValueAtRiskIsValid(Detail.F138_RiskMeasureType, Detail.F302_VARValue, Detail.F146_VARCalcCodeType), <Error BafinID="CAF-" Info="Der Typ VAR erfordert die Angabe eines Value At Risk Wertes sowie des Calc Types."/>, Nothing) %>
                                                                                </MarketRiskMeasure>
                                                                     End Function) %>
                                                         </MarketRiskMeasures>
                                                     </MarketRiskProfile>
                                                     <CounterpartyRiskProfile Optional="true" MinNodes="2">
                                                         <!-- F148 - F156 -->
                                                         <TradingClearingMechanism Optional="true">
                                                             <TradedSecurities Optional="true">
                                                                 <%= ElementOrNothing("RegulatedMarketRate", .F148_PercMVSecuritiesOnRE) %>
                                                                 <%= ElementOrNothing("OTCRate", .F149_PercMVSecuritiesOnOTC) %>
                                                             </TradedSecurities>
                                                             <TradedDerivatives Optional="true">
                                                                 <%= ElementOrNothing("RegulatedMarketRate", .F150_PercTVDerivatesOnRE) %>
                                                                 <%= ElementOrNothing("OTCRate", .F151_PercTVDerivatesOnOTC) %>
                                                             </TradedDerivatives>
                                                             <ClearedDerivativesRate Optional="true">
                                                                 <%= ElementOrNothing("CCPRate", .F152_PercTVDerivatesClearedCCP) %>
                                                                 <%= ElementOrNothing("BilateralClearingRate", .F153_PercTVDerivatesClearedBi) %>
                                                             </ClearedDerivativesRate>
                                                             <ClearedReposRate Optional="true">
                                                                 <%= ElementOrNothing("CCPRate", .F154_PercMVReposTradesClearedCCP) %>
                                                                 <%= ElementOrNothing("BilateralClearingRate", .F155_PercMVReposTradesClearedBi) %>
                                                                 <%= ElementOrNothing("TriPartyRepoClearingRate", .F156_PercMVReposTradesClearedTri) %>
                                                             </ClearedReposRate>
                                                         </TradingClearingMechanism>
                                                         <!-- F157 - F159 -->
                                                         <AllCounterpartyCollateral Optional="true">
                                                             <%= ElementOrNothing("AllCounterpartyCollateralCash", .F157_CollateralCash) %>
                                                             <%= ElementOrNothing("AllCounterpartyCollateralSecurities", .F158_CollateralSecurities) %>
                                                             <%= ElementOrNothing("AllCounterpartyOtherCollateralPosted", .F159_OtherCollateral) %>
                                                         </AllCounterpartyCollateral>
                                                         <!-- F160 - F165 -->
                                                         <FundToCounterpartyExposures>
                                                             <%= .GetDetails("F160-F165", 5).Select(
                                                                     Function(kvp)
                                                                         Return <FundToCounterpartyExposure>
                                                                                    <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F160_RankingAIFtoCP), kvp.Key.ToString) %>
                                                                                    <%= ElementOrNothing("CounterpartyExposureFlag", kvp.Value.F161_CPExposureFlag) %>
                                                                                    <CounterpartyIdentification Optional="true">
                                                                                        <%= ElementOrNothing("EntityName", kvp.Value.F162_CPName) %>
                                                                                        <%= ElementOrNothing("EntityIdentificationBIC", kvp.Value.F164_CPBIC) %>
                                                                                        <%= ElementOrNothing("EntityIdentificationLEI", kvp.Value.F163_CPLEI) %>
                                                                                    </CounterpartyIdentification>
                                                                                    <%= ElementOrNothing("CounterpartyTotalExposureRate", kvp.Value.F165_NAVPercExposureVal) %>
                                                                                </FundToCounterpartyExposure>
                                                                     End Function) %>
                                                         </FundToCounterpartyExposures>
                                                         <!-- F166 - F171 -->
                                                         <CounterpartyToFundExposures>
                                                             <%= .GetDetails("F166-F171", 5).Select(
                                                                     Function(kvp)
                                                                         Return <CounterpartyToFundExposure>
                                                                                    <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F166_RankingCPtoAIF), kvp.Key.ToString) %>
                                                                                    <%= ElementOrNothing("CounterpartyExposureFlag", kvp.Value.F167_CPExposureFlag) %>
                                                                                    <CounterpartyIdentification Optional="true">
                                                                                        <%= ElementOrNothing("EntityName", kvp.Value.F168_CPName) %>
                                                                                        <%= ElementOrNothing("EntityIdentificationBIC", kvp.Value.F170_CPBIC) %>
                                                                                        <%= ElementOrNothing("EntityIdentificationLEI", kvp.Value.F169_CPLEI) %>
                                                                                    </CounterpartyIdentification>
                                                                                    <%= ElementOrNothing("CounterpartyTotalExposureRate", kvp.Value.F171_NAVPercExposureVal) %>
                                                                                </CounterpartyToFundExposure>
                                                                     End Function) %>
                                                         </CounterpartyToFundExposures>
                                                         <!-- F172 -->
                                                         <ClearTransactionsThroughCCPFlag>
                                                             <%= .F172_DirectClearingFlag %>
                                                         </ClearTransactionsThroughCCPFlag>
                                                         <!-- F173 - F177 -->
                                                         <%= If(Not .GetDetails("F173-F177").Any, Nothing,
                                                                <CCPExposures Optional="true">
                                                                    <%= .GetDetails("F173-F177", 3).Select(
                                                                            Function(kvp)
                                                                                Return <CCPExposure>
                                                                                           <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F173_RankingCCP), kvp.Key.ToString) %>
                                                                                           <CCPIdentification Optional="true">
                                                                                               <%= ElementOrNothing("EntityName", kvp.Value.F174_CCPName) %>
                                                                                               <%= ElementOrNothing("EntityIdentificationBIC", kvp.Value.F176_CCPBIC) %>
                                                                                               <%= ElementOrNothing("EntityIdentificationLEI", kvp.Value.F175_CCPLEI) %>
                                                                                           </CCPIdentification>
                                                                                           <%= ElementOrNothing("CCPExposureValue", kvp.Value.F177_CCPExposureValue) %>
                                                                                       </CCPExposure>
                                                                            End Function) %>
                                                                </CCPExposures>) %>
                                                     </CounterpartyRiskProfile>
                                                     <LiquidityRiskProfile>
                                                         <!-- F178 - F185 -->
                                                         <PortfolioLiquidityProfile>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays0to1Rate", .F178_PercPortLiqui0to1, "0") %>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays2to7Rate", .F179_PercPortLiqui2to7, "0") %>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays8to30Rate", .F180_PercPortLiqui8to30, "0") %>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays31to90Rate", .F181_PercPortLiqui31to90, "0") %>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays91to180Rate", .F182_PercPortLiqui91to180, "0") %>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays181to365Rate", .F183_PercPortLiqui181to365, "0") %>
                                                             <%= ElementOrNothing("PortfolioLiquidityInDays365MoreRate", .F184_PercPortLiquiOver365, "0") %>
                                                             <%= ElementOrNothing("UnencumberedCash", .F185_UnencumberedCash) %>
                                                             <%= If(AmountsToHundredPercent(New List(Of Nullable(Of Decimal)) From {
                                                                            .F178_PercPortLiqui0to1,
                                                                            .F179_PercPortLiqui2to7,
                                                                            .F180_PercPortLiqui8to30,
                                                                            .F181_PercPortLiqui31to90,
                                                                            .F182_PercPortLiqui91to180,
                                                                            .F183_PercPortLiqui181to365,
                                                                            .F184_PercPortLiquiOver365}, False),
                                                                 Nothing,
                                                                 <Error BafinID="CAF-" Info="Die Felder in PortfolioLiquidityProfile müssen zusammen genau 100% ergeben."/>) %>
                                                         </PortfolioLiquidityProfile>
                                                         <%= If(.F185_UnencumberedCash Is Nothing,
                                                                <Error BafinID="CAF-" Info="Die Angabe für das Feld 'unencumbered cash' ist verpflichtend für AIFs mit reporting obligation 24(2)"/>,
                                                                Nothing) %>
                                                         <!-- F186 - F192 -->
                                                         <InvestorLiquidityProfile Optional="true">
                                                             <%= ElementOrNothing("InvestorLiquidityInDays0to1Rate", .F186_PercInvestLiqui0to1) %>
                                                             <%= ElementOrNothing("InvestorLiquidityInDays2to7Rate", .F187_PercInvestLiqui2to7) %>
                                                             <%= ElementOrNothing("InvestorLiquidityInDays8to30Rate", .F188_PercInvestLiqui8to30) %>
                                                             <%= ElementOrNothing("InvestorLiquidityInDays31to90Rate", .F189_PercInvestLiqui31to90) %>
                                                             <%= ElementOrNothing("InvestorLiquidityInDays91to180Rate", .F190_PercInvestLiqui91to180) %>
                                                             <%= ElementOrNothing("InvestorLiquidityInDays181to365Rate", .F191_PercInvestLiqui181to365) %>
                                                             <%= ElementOrNothing("InvestorLiquidityInDays365MoreRate", .F192_PercInvestLiquiOver365) %>
                                                             <%= If(AmountsToHundredPercent(New List(Of Nullable(Of Decimal)) From {
                                                                            .F186_PercInvestLiqui0to1,
                                                                            .F187_PercInvestLiqui2to7,
                                                                            .F188_PercInvestLiqui8to30,
                                                                            .F189_PercInvestLiqui31to90,
                                                                            .F190_PercInvestLiqui91to180,
                                                                            .F191_PercInvestLiqui181to365,
                                                                            .F192_PercInvestLiquiOver365}, True),
                                                                 Nothing,
                                                                 <Error BafinID="CAF-" Info="Die Felder in InvestorLiquidityProfile müssen zusammen genau 100% ergeben."/>) %>
                                                         </InvestorLiquidityProfile>
                                                         <!-- F193 - F196 -->
                                                         <InvestorRedemption>
                                                             <%= ElementOrNothing("ProvideWithdrawalRightsFlag", .F193_WithdrawalRedemptionFlag, "false") %>
                                                             <%= If(Not (.F193_WithdrawalRedemptionFlag), Nothing, ElementOrNothing("InvestorRedemptionFrequency", .F194_Frequency)) %>
                                                             <%= If(Not (.F193_WithdrawalRedemptionFlag), Nothing, ElementOrNothing("InvestorRedemptionNoticePeriod", .F195_NoticePeriod)) %>
                                                             <%= If(Not (.F193_WithdrawalRedemptionFlag), Nothing, ElementOrNothing("InvestorRedemptionLockUpPeriod", .F196_LockUpPeriod)) %>
                                                         </InvestorRedemption>
                                                         <!-- F197 - F207 -->
                                                         <InvestorArrangement Optional="true">
                                                             <InvestorIlliquidAssetArrangement Optional="true">
                                                                 <%= ElementOrNothing("SidePocketRate", .F197_SidePocketPerc) %>
                                                                 <%= ElementOrNothing("GatesRate", .F198_GatesPerc) %>
                                                                 <%= ElementOrNothing("DealingSuspensionRate", .F199_DealingSuspensionPerc) %>
                                                                 <OtherArrangement Optional="true">
                                                                     <%= ElementOrNothing("OtherArrangementType", .F200_OtherArrangementType) %>
                                                                     <%= ElementOrNothing("OtherArrangementRate", .F201_OtherArrangementPerc) %>
                                                                 </OtherArrangement>
                                                                 <%= ElementOrNothing("TotalArrangementRate", .F202_TotalArrangementPerc) %>
                                                             </InvestorIlliquidAssetArrangement>
                                                             <%= If(Not (.F203_InvestorPTF), Nothing,
                                                                    <InvestorPreferentialTreatment>
                                                                        <%= ElementOrNothing("InvestorPreferentialTreatmentFlag", .F203_InvestorPTF) %>
                                                                        <%= ElementOrNothing("DisclosureTermsPreferentialTreatmentFlag", .F204_DisclosureTermsPTF) %>
                                                                        <%= ElementOrNothing("LiquidityTermsPreferentialTreatmentFlag", .F205_LiquidityTermsPTF) %>
                                                                        <%= ElementOrNothing("FeeTermsPreferentialTreatmentFlag", .F206_FreeTermsPTF) %>
                                                                        <%= ElementOrNothing("OtherTermsPreferentialTreatmentFlag", .F207_OtherTermsPTF) %>
                                                                    </InvestorPreferentialTreatment>) %>
                                                         </InvestorArrangement>
                                                         <!-- F208 - F209 -->
                                                         <InvestorGroups>
                                                             <%= .GetDetails("F208-F209").Select(
                                                                     Function(kvp)
                                                                         Return <InvestorGroup>
                                                                                    <InvestorGroupType>
                                                                                        <%= kvp.F208_InvestorGroupType %>
                                                                                    </InvestorGroupType>
                                                                                    <InvestorGroupRate>
                                                                                        <%= kvp.F209_InvestorGroupNAVPerc %>
                                                                                    </InvestorGroupRate>
                                                                                </InvestorGroup>
                                                                     End Function) %>
                                                         </InvestorGroups>
                                                         <!-- F210 - F217 -->
                                                         <FinancingLiquidityProfile Optional="true">
                                                             <%= ElementOrNothing("TotalFinancingAmount", .F210_AvailableFinancing) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays0to1Rate", .F211_PercFinancing0to1) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays2to7Rate", .F212_PercFinancing2to7) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays8to30Rate", .F213_PercFinancing8to30) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays31to90Rate", .F214_PercFinancing31to90) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays91to180Rate", .F215_PercFinancing91to180) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays181to365Rate", .F216_PercFinancing181to365) %>
                                                             <%= ElementOrNothing("TotalFinancingInDays365MoreRate", .F217_PercFinancingOver365) %>
                                                         </FinancingLiquidityProfile>
                                                     </LiquidityRiskProfile>
                                                     <OperationalRisk>
                                                         <!-- F218 -->
                                                         <%= ElementOrNothing("TotalOpenPositions", .F218_OpenPositionsTotal, "0") %>
                                                         <HistoricalRiskProfile>
                                                             <!-- F219 - F230 -->
                                                             <GrossInvestmentReturnsRate>
                                                                 <%= ElementByPeriod("RateJanuary", .F219_GrossInvestReturnJan, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 1) %>
                                                                 <%= ElementByPeriod("RateFebruary", .F220_GrossInvestReturnFeb, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 2) %>
                                                                 <%= ElementByPeriod("RateMarch", .F221_GrossInvestReturnMar, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 3) %>
                                                                 <%= ElementByPeriod("RateApril", .F222_GrossInvestReturnApr, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 4) %>
                                                                 <%= ElementByPeriod("RateMay", .F223_GrossInvestReturnMay, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 5) %>
                                                                 <%= ElementByPeriod("RateJune", .F224_GrossInvestReturnJun, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 6) %>
                                                                 <%= ElementByPeriod("RateJuly", .F225_GrossInvestReturnJul, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 7) %>
                                                                 <%= ElementByPeriod("RateAugust", .F226_GrossInvestReturnAug, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 8) %>
                                                                 <%= ElementByPeriod("RateSeptember", .F227_GrossInvestReturnSep, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 9) %>
                                                                 <%= ElementByPeriod("RateOctober", .F228_GrossInvestReturnOct, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 10) %>
                                                                 <%= ElementByPeriod("RateNovember", .F229_GrossInvestReturnNov, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 11) %>
                                                                 <%= ElementByPeriod("RateDecember", .F230_GrossInvestReturnDec, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 12) %>
                                                             </GrossInvestmentReturnsRate>
                                                             <!-- F231 - F242 -->
                                                             <NetInvestmentReturnsRate>
                                                                 <%= ElementByPeriod("RateJanuary", .F231_NetInvestReturnJan, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 1) %>
                                                                 <%= ElementByPeriod("RateFebruary", .F232_NetInvestReturnFeb, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 2) %>
                                                                 <%= ElementByPeriod("RateMarch", .F233_NetInvestReturnMar, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 3) %>
                                                                 <%= ElementByPeriod("RateApril", .F234_NetInvestReturnApr, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 4) %>
                                                                 <%= ElementByPeriod("RateMay", .F235_NetInvestReturnMay, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 5) %>
                                                                 <%= ElementByPeriod("RateJune", .F236_NetInvestReturnJun, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 6) %>
                                                                 <%= ElementByPeriod("RateJuly", .F237_NetInvestReturnJul, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 7) %>
                                                                 <%= ElementByPeriod("RateAugust", .F238_NetInvestReturnAug, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 8) %>
                                                                 <%= ElementByPeriod("RateSeptember", .F239_NetInvestReturnSep, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 9) %>
                                                                 <%= ElementByPeriod("RateOctober", .F240_NetInvestReturnOct, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 10) %>
                                                                 <%= ElementByPeriod("RateNovember", .F241_NetInvestReturnNov, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 11) %>
                                                                 <%= ElementByPeriod("RateDecember", .F242_NetInvestReturnDec, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 12) %>
                                                             </NetInvestmentReturnsRate>
                                                             <!-- F243 - F254 -->
                                                             <NAVChangeRate>
                                                                 <%= ElementByPeriod("RateJanuary", .F243_NAVChangeJan, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 1) %>
                                                                 <%= ElementByPeriod("RateFebruary", .F244_NAVChangeFeb, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 2) %>
                                                                 <%= ElementByPeriod("RateMarch", .F245_NAVChangeMar, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 3) %>
                                                                 <%= ElementByPeriod("RateApril", .F246_NAVChangeApr, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 4) %>
                                                                 <%= ElementByPeriod("RateMay", .F247_NAVChangeMay, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 5) %>
                                                                 <%= ElementByPeriod("RateJune", .F248_NAVChangeJun, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 6) %>
                                                                 <%= ElementByPeriod("RateJuly", .F249_NAVChangeJul, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 7) %>
                                                                 <%= ElementByPeriod("RateAugust", .F250_NAVChangeAug, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 8) %>
                                                                 <%= ElementByPeriod("RateSeptember", .F251_NAVChangeSep, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 9) %>
                                                                 <%= ElementByPeriod("RateOctober", .F252_NAVChangeOct, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 10) %>
                                                                 <%= ElementByPeriod("RateNovember", .F253_NAVChangeNov, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 11) %>
                                                                 <%= ElementByPeriod("RateDecember", .F254_NAVChangeDec, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 12) %>
                                                             </NAVChangeRate>
                                                             <!-- F255 - F266 -->
                                                             <Subscription Optional="true">
                                                                 <%= ElementByPeriod("QuantityJanuary", .F255_SubscriptionsJan, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 1) %>
                                                                 <%= ElementByPeriod("QuantityFebruary", .F256_SubscriptionsFeb, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 2) %>
                                                                 <%= ElementByPeriod("QuantityMarch", .F257_SubscriptionsMar, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 3) %>
                                                                 <%= ElementByPeriod("QuantityApril", .F258_SubscriptionsApr, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 4) %>
                                                                 <%= ElementByPeriod("QuantityMay", .F259_SubscriptionsMay, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 5) %>
                                                                 <%= ElementByPeriod("QuantityJune", .F260_SubscriptionsJun, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 6) %>
                                                                 <%= ElementByPeriod("QuantityJuly", .F261_SubscriptionsJul, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 7) %>
                                                                 <%= ElementByPeriod("QuantityAugust", .F262_SubscriptionsAug, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 8) %>
                                                                 <%= ElementByPeriod("QuantitySeptember", .F263_SubscriptionsSep, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 9) %>
                                                                 <%= ElementByPeriod("QuantityOctober", .F264_SubscriptionsOct, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 10) %>
                                                                 <%= ElementByPeriod("QuantityNovember", .F265_SubscriptionsNov, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 11) %>
                                                                 <%= ElementByPeriod("QuantityDecember", .F266_SubscriptionsDec, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 12) %>
                                                             </Subscription>
                                                             <!-- F267 - F278 -->
                                                             <Redemption Optional="true">
                                                                 <%= ElementByPeriod("QuantityJanuary", .F267_RedemptionsJan, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 1) %>
                                                                 <%= ElementByPeriod("QuantityFebruary", .F268_RedemptionsFeb, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 2) %>
                                                                 <%= ElementByPeriod("QuantityMarch", .F269_RedemptionsMar, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 3) %>
                                                                 <%= ElementByPeriod("QuantityApril", .F270_RedemptionsApr, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 4) %>
                                                                 <%= ElementByPeriod("QuantityMay", .F271_RedemptionsMay, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 5) %>
                                                                 <%= ElementByPeriod("QuantityJune", .F272_RedemptionsJun, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 6) %>
                                                                 <%= ElementByPeriod("QuantityJuly", .F273_RedemptionsJul, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 7) %>
                                                                 <%= ElementByPeriod("QuantityAugust", .F274_RedemptionsAug, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 8) %>
                                                                 <%= ElementByPeriod("QuantitySeptember", .F275_RedemptionsSep, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 9) %>
                                                                 <%= ElementByPeriod("QuantityOctober", .F276_RedemptionsOct, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 10) %>
                                                                 <%= ElementByPeriod("QuantityNovember", .F277_RedemptionsNov, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 11) %>
                                                                 <%= ElementByPeriod("QuantityDecember", .F278_RedemptionsDec, New clCalcTerms(.F009_ReportPeriodYear & .F008_ReportPeriodType), 12) %>
                                                             </Redemption>
                                                         </HistoricalRiskProfile>
                                                     </OperationalRisk>
                                                 </RiskProfile>
                                                 <!-- F279 - F280 -->
                                                 <StressTests>
                                                     <%= ElementOrNothing("StressTestsResultArticle15", .F279_StressTest15) %>
                                                     <%= ElementOrNothing("StressTestsResultArticle16", .F280_StressTest16) %>
                                                 </StressTests>
                                             </AIFIndividualInfo>, Nothing) %>
                                      <AIFLeverageInfo Optional="true">
                                          <%= If(Not (bAIF2_4Applies),
                                                 Nothing,
                                                 <AIFLeverageArticle24-2>
                                                     <!-- F281 - F282 -->
                                                     <%= ElementOrNothing("AllCounterpartyCollateralRehypothecationFlag", .F281_RehypothecationFlag) %>
                                                     <%= ElementOrNothing("AllCounterpartyCollateralRehypothecatedRate", .F282_RehypothecatedPerc) %>
                                                     <!-- F283 - F286 -->
                                                     <SecuritiesCashBorrowing>
                                                         <%= ElementOrNothing("UnsecuredBorrowingAmount", .F283_UnsecuredBorrowing) %>
                                                         <%= ElementOrNothing("SecuredBorrowingPrimeBrokerageAmount", .F284_SCBPrimeBroker) %>
                                                         <%= ElementOrNothing("SecuredBorrowingReverseRepoAmount", .F285_SCBReverseRepo) %>
                                                         <%= ElementOrNothing("SecuredBorrowingOtherAmount", .F286_SCBOther) %>
                                                     </SecuritiesCashBorrowing>
                                                     <%= If(.F283_UnsecuredBorrowing Is Nothing AndAlso bAIF2_4NoReportingApplies, <Error BafinID="CAF-" Info="Die Angabe für das Feld 'unsecured borrowing' ist verpflichtend für AIFs mit reporting obligation 24(2) und 24(4)"/>, Nothing) %>
                                                     <%= If(.F284_SCBPrimeBroker Is Nothing AndAlso bAIF2_4NoReportingApplies, <Error BafinID="CAF-" Info="Die Angabe für das Feld 'secured borrowing prime broker' ist verpflichtend für AIFs mit reporting obligation 24(2) und 24(4)"/>, Nothing) %>
                                                     <%= If(.F285_SCBReverseRepo Is Nothing AndAlso bAIF2_4NoReportingApplies, <Error BafinID="CAF-" Info="Die Angabe für das Feld 'secured cash borrowing reverse repo amount' ist verpflichtend für AIFs mit reporting obligation 24(2) und 24(4)"/>, Nothing) %>
                                                     <%= If(.F286_SCBOther Is Nothing AndAlso bAIF2_4NoReportingApplies, <Error BafinID="CAF-" Info="Die Angabe für das Feld 'secured cash borrowing other amount' ist verpflichtend für AIFs mit reporting obligation 24(2) und 24(4)"/>, Nothing) %>
                                                     <!-- F287 - F288 -->
                                                     <FinancialInstrumentBorrowing Optional="true">
                                                         <%= ElementOrNothing("ExchangedTradedDerivativesExposureValue", .F287_ExTradedDerivatives) %>
                                                         <%= ElementOrNothing("OTCDerivativesAmount", .F288_OTCDerivatives) %>
                                                     </FinancialInstrumentBorrowing>
                                                     <!-- F289 -->
                                                     <%= ElementOrNothing("ShortPositionBorrowedSecuritiesValue", .F289_SPosBorrowedSecuritiesVal) %>
                                                     <!-- F290 - F293 -->
                                                     <ControlledStructures Optional="true">
                                                         <%= .GetDetails("F290-F293").Select(
                                                                 Function(Detail)
                                                                     Return <ControlledStructure>
                                                                                <ControlledStructureIdentification>
                                                                                    <%= ElementOrNothing("EntityName", Detail.F290_ControlledStrucName) %>
                                                                                    <%= ElementOrNothing("EntityIdentificationBIC", Detail.F292_ControlledStrucBIC) %>
                                                                                    <%= ElementOrNothing("EntityIdentificationLEI", Detail.F291_ControlledStrucLEI) %>
                                                                                </ControlledStructureIdentification>
                                                                                <%= ElementOrNothing("ControlledStructureExposureValue", Detail.F293_ControlledStrucExposureVal) %>
                                                                            </ControlledStructure>
                                                                 End Function) %>
                                                     </ControlledStructures>
                                                     <!-- F294 - F295 -->
                                                     <LeverageAIF>
                                                         <%= ElementOrNothing("GrossMethodRate", .F294_LevGrossMethod) %>
                                                         <%= ElementOrNothing("CommitmentMethodRate", .F295_LevCommitmentMethod) %>
                                                     </LeverageAIF>
                                                 </AIFLeverageArticle24-2>) %>
                                          <%= If(Not (bAIF2_4NoReportingApplies),
                                                 Nothing,
                                                 <AIFLeverageArticle24-4>
                                                     <!-- F296 - F301 -->
                                                     <%= .GetDetails("F296-F301", 5).Select(
                                                             Function(kvp)
                                                                 Return <BorrowingSource>
                                                                            <%= ElementOrNothing("Ranking", MakeText(kvp.Value.F296_Ranking), kvp.Key.ToString) %>
                                                                            <%= ElementOrNothing("BorrowingSourceFlag", kvp.Value.F297_BorrowingSourceFlag) %>
                                                                            <SourceIdentification Optional="true">
                                                                                <%= ElementOrNothing("EntityName", kvp.Value.F298_LargestSourceName) %>
                                                                                <%= ElementOrNothing("EntityIdentificationBIC", kvp.Value.F300_LargestSourceBIC) %>
                                                                                <%= ElementOrNothing("EntityIdentificationLEI", kvp.Value.F299_LargestSourceLEI) %>
                                                                            </SourceIdentification>
                                                                            <%= ElementOrNothing("LeverageAmount", kvp.Value.F301_ReceivedLevAmount) %>
                                                                        </BorrowingSource>
                                                             End Function) %>
                                                 </AIFLeverageArticle24-4>) %>
                                      </AIFLeverageInfo>
                                  </AIFCompleteDescription>, Nothing) %>
                   </AIFRecordInfo>
               </dummy>.Nodes
        End With
    End Function

End Class
