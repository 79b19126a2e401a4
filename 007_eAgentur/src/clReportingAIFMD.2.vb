' Turns the in-memory AIFMD report held by the class members Meldung, Gesellschaft, MeldungsTeile
' and DataBlock into regulatory XML. GetXMLAIFM builds the manager record from the header fields
' and company data. It pulls ranked detail rows through the principal-market and
' principal-instrument helpers and asks HasReports whether the header has any linked rows.
' GetXMLAIF builds the fund document instead, with one child per report part and a root whose
' namespace, version and timestamp format depend on the recipient. Failed consistency checks do
' not throw; they are written into the tree as Error elements carrying a BaFin rule ID and a
' German message, placed right after the field they concern.
Partial Public Class clReportingAIFMD

    ''' <summary>
    ''' The AIFM argument only supplies the detail rows for assumptions, markets and instruments.
    ''' Every other value comes from Meldung and Gesellschaft, so both must be loaded before the
    ''' call.
    ''' </summary>
    Public Function GetXMLAIFM(AIFM As clAIFMD_AIFM) As XElement

        ' Each If(check, Nothing, <Error>) embeds Nothing when the check passes, which adds no
        ' node, so an Error element appears only beside a failing field. The change-obligation
        ' fields M010 to M012 are built inside a throwaway dummy element whose Nodes are spliced
        ' in, so they appear unwrapped and only when M011 is above zero. AIFMEEAFlag is left out
        ' for ESMA_GB. The base-currency block is left out when MakeText of the base currency is
        ' "EUR". AIFMNoReportingFlag is true if M021 is set or HasReports finds no rows. Dates use
        ' escaped hyphens, so 1 January 2024 prints as 2024-01-01.
        Return <AIFMRecordInfo>
                   <!-- M004 -->
                   <%= ElementOrNothing("FilingType", Meldung.M004_FilingType, "") %>
                   <%= If(clAIFMD_AIFM.IsFilingTypeValid(DataBlock, Meldung.M004_FilingType, Meldung.Gesellschaft, Meldung.Empfaenger, Meldung.LieferungTestMeldung, Meldung.M009_PeriodYear), Nothing,
                          <Error BafinID="CAM-001" Info="AIFM - Es existiert bereits ein älterer gemeldeter Datensatz für die Gesellschaft. Der Filing Type 'INIT' ist unzulässig."></Error>
                      ) %>
                   <!-- M005 -->
                   <%= ElementOrNothing("AIFMContentType", Meldung.M005_AIFMContentType, "") %>
                   <%= If(clAIFMD_AIFM.IsAIFMReportingContentsCodeValid(Meldung.M016_ReportCode, Meldung.M005_AIFMContentType), Nothing,
                          <Error BafinID="" Info="AIFM - Der AIFM Report code ist nicht konsistent mit dem AIFM Content type."></Error>
                        ) %>
                   <!-- M006 -->
                   <%= ElementOrNothing("ReportingPeriodStartDate", Meldung.M006_PeriodStartDate.ToString("yyyy\-MM\-dd"), "") %>
                   <%= If(clAIFMD_AIFM.IsReportingStartDateValid(Meldung.M006_PeriodStartDate), Nothing,
                          <Error BafinID="CAM-002" Info="AIFM - 'Period start date' muss der erste Kalendertag eines Quartals sein."></Error>
                          ) %>
                   <!-- M007 -->
                   <%= ElementOrNothing("ReportingPeriodEndDate", Meldung.M007_PeriodEndDate.ToString("yyyy\-MM\-dd"), "") %>
                   <!-- M008 -->
                   <%= ElementOrNothing("ReportingPeriodType", Meldung.M008_PeriodType, "") %>
                   <!-- M009 -->
                   <%= ElementOrNothing("ReportingPeriodYear", Meldung.M009_PeriodYear, "") %>
                   <%= If(Meldung.M011_ChangeContentsCode > 0,
                         (
                             <dummy>
                                 <!-- M010 -->
                                 <%= ElementOrNothing("AIFMReportingObligationChangeFrequencyCode", Meldung.M010_ChangeFrequencyCode, "") %>
                                 <!-- M011 -->
                                 <%= ElementOrNothing("AIFMReportingObligationChangeContentsCode", Meldung.M011_ChangeContentsCode, "") %>
                                 <!-- M012 -->
                                 <%= ElementOrNothing("AIFMReportingObligationChangeQuarter", Meldung.M012_ChangeObligationQuarter, "") %>
                                 <%= If(clAIFMD_AIFM.IsChangeObligationQuarterValid(Meldung.M012_ChangeObligationQuarter, Meldung.M010_ChangeFrequencyCode, Meldung.M011_ChangeContentsCode), Nothing,
                                        <Error BafinID="CAM-004" Info="AIFM - Bei Angabe von ChangeFrequencyCode oder ChangeContentsCode ist die Angabe von ChangeObligationQuarter Pflicht, andernfalls ist die Angabe verboten."></Error>
                                    ) %>
                             </dummy>
                         ).Nodes, Nothing) %>
                   <!-- M013 -->
                   <%= ElementOrNothing("LastReportingFlag", IIf((Not Meldung.M013_LastReportFlag), "false", "true"), "") %>
                   <NotImplemented info="Use Questions in AIF-Reporing">
                       <!-- M014 - M015 -->
                       <Assumptions>
                           <%= From Detail In AIFM.GetDetails("M014-M015") Select
                               <Assumption>
                                   <!-- <QuestionNumber><%= Detail.M014_QuestionNumber.ToString() %></QuestionNumber>
								<AssumptionDescription><%= Detail.M015_AssumptionDesc %></AssumptionDescription> -->
                               </Assumption>
                           %>
                       </Assumptions>
                   </NotImplemented>

                   <!-- M016 -->
                   <%= ElementOrNothing("AIFMReportingCode", Meldung.M016_ReportCode, "") %>
                   <%= If(clAIFMD_AIFM.IsAIFMReportCodeConsistant(Meldung.M016_ReportCode, MeldungsTeile), Nothing,
                          <Error BafinID="CAM-025" Info="AIFM - Der ReportCode in AIFM ist nicht konsistent mit den ReportingCodes der AIFs."></Error>
                          ) %>
                   <!-- M017 -->
                   <%= ElementOrNothing("AIFMJurisdiction", Gesellschaft.Address.Land, "") %>
                   <!-- M018 -->
                   <%= ElementOrNothing("AIFMNationalCode", Gesellschaft.BaFinID, "") %>
                   <!-- M019 -->
                   <%= ElementOrNothing("AIFMName", Gesellschaft.Address.Firma, "") %>
                   <!-- M020 -->
                   <%= If(Meldung.Empfaenger = "ESMA_GB", Nothing, ElementOrNothing("AIFMEEAFlag", True, "")) %>
                   <!-- M021 -->
                   <%= ElementOrNothing("AIFMNoReportingFlag", Meldung.M021_NoReportFlag OrElse Not HasReports(Meldung), "") %>
                   <AIFMCompleteDescription>
                       <!-- AIFM - Identifiers -->
                       <AIFMIdentifier>
                           <!-- M022 -->
                           <%= ElementOrNothing("AIFMIdentifierLEI", Gesellschaft.Address.LegalEntityID, "") %>
                           <NotImplemented info="Data not available, only current Company available">
                               <!-- M023 -->
                               <%= ElementOrNothing("AIFMIdentifierBIC", "", "") %>
                               <%= If(Meldung.Empfaenger = "ESMA_GB", Nothing,
                                      <OldAIFMIdentifierNCA>
                                          <%= ElementOrNothing("ReportingMemberState", Meldung.M021_NoReportFlag, "") %>
                                          <%= ElementOrNothing("AIFMNationalCode", Meldung.M021_NoReportFlag, "") %>
                                      </OldAIFMIdentifierNCA>
                                      ) %>
                           </NotImplemented>
                       </AIFMIdentifier>

                       <!-- Five principal markets in which it trades on behalf of the AIFs it manages -->
                       <!-- M026 - M029  -->
                       <AIFMPrincipalMarkets>
                           <%= From Detail In AIFM.GetDetails("M026-M029", 5) Select GetXMLAIFM_AIFMPrincipalMarkets(Detail) %>
                       </AIFMPrincipalMarkets>

                       <!-- Five principal instruments in which it trades on behalf of the AIFs it manages -->
                       <!-- M030 - M032  -->
                       <AIFMPrincipalInstruments>
                           <%= From Detail In AIFM.GetDetails("M030-M032", 5) Select GetXMLAIFM_AIFMPrincipalInstruments(Detail) %>
                       </AIFMPrincipalInstruments>

                       <!-- Values of assets under management for all AIFs managed, calculated as set out in Article 2 -->
                       <!-- M033 -->
                       <%= ElementOrNothing("AUMAmountInEuro", Meldung.M033_TotalAuMAmountEuro, "") %>
                       <%= If(mdTypes.MakeText(Meldung.M035_BaseCurrency) = "EUR", Nothing,
                              <AIFMBaseCurrencyDescription>
                                  <!-- M035 -->
                                  <%= ElementOrNothing("BaseCurrency", Meldung.M035_BaseCurrency, "") %>
                                  <!-- M034 -->
                                  <%= ElementOrNothing("AUMAmountInBaseCurrency", Meldung.M034_TotalAUMAmountBC, "") %>
                                  <!-- M036 -->
                                  <%= ElementOrNothing("FXEURReferenceRateType", Meldung.M036_FXRefRateType, "") %>
                                  <!-- M037 -->
                                  <%= ElementOrNothing("FXEURRate", Meldung.M037_FXRate, "") %>
                                  <!-- M038 -->
                                  <%= ElementOrNothing("FXEUROtherReferenceRateDescription", Meldung.M038_FXRefRateDescription, "") %>
                                  <%= If(Not OtherFXRateNeedsDescription(Meldung.M036_FXRefRateType, Meldung.M038_FXRefRateDescription), Nothing,
                                         <Error BafinID="CAM-020" Info="AIFM - Für den FX rate type 'other' ist eine Beschreibung erforderlich."></Error>
                                         ) %>
                                  <%= If(Not (FXRateDescriptionForbidden(Meldung.M036_FXRefRateType, Meldung.M038_FXRefRateDescription)), Nothing,
                                         <Error BafinID="CAM-020" Info="AIFM - Für den FX rate type 'ECB' darf keine Beschreibung vorhanden sein."></Error>
                                         ) %>
                              </AIFMBaseCurrencyDescription>
                           ) %>
                   </AIFMCompleteDescription>
               </AIFMRecordInfo>
    End Function

    ''' <summary>
    ''' One of the five principal markets of the AIFM (M026 - M029); an empty rank is numbered by its slot.
    ''' </summary>
    Private Function GetXMLAIFM_AIFMPrincipalMarkets(Detail As KeyValuePair(Of Integer, clAIFMD_AIFM_Details)) As XElement
        ' Detail.Key is the slot number handed in from GetDetails, turned into text as the third
        ' argument for Ranking. MarketCodeType gets the literal "NOT" as its third argument, while
        ' MarketCode and AggregatedValueAmount use the two-argument call with no fallback.
        Return <AIFMFivePrincipalMarket>
                   <%= ElementOrNothing("Ranking", MakeText(Detail.Value.M026_MarketRanking), Detail.Key.ToString) %>
                   <MarketIdentification>
                       <%= ElementOrNothing("MarketCodeType", Detail.Value.M027_MarketCodeType, "NOT") %>
                       <%= ElementOrNothing("MarketCode", Detail.Value.M028_MICCode) %>
                   </MarketIdentification>
                   <%= ElementOrNothing("AggregatedValueAmount", Detail.Value.M029_AggregatedValueMarket) %>
               </AIFMFivePrincipalMarket>
    End Function

    ''' <summary>
    ''' One of the five principal instruments of the AIFM (M030 - M032).
    ''' </summary>
    Private Function GetXMLAIFM_AIFMPrincipalInstruments(Detail As KeyValuePair(Of Integer, clAIFMD_AIFM_Details)) As XElement
        ' Same shape as the market builder: the slot key is the third argument for Ranking, and
        ' SubAssetType is given "NTA_NTA_NOTA" as its third argument. The aggregated value uses
        ' the two-argument call.
        Return <AIFMPrincipalInstrument>
                   <%= ElementOrNothing("Ranking", MakeText(Detail.Value.M030_InstrumentsRanking), Detail.Key.ToString) %>
                   <%= ElementOrNothing("SubAssetType", Detail.Value.M031_SubAssetTypeCode, "NTA_NTA_NOTA") %>
                   <%= ElementOrNothing("AggregatedValueAmount", Detail.Value.M032_AggregatedValueSubAsset) %>
               </AIFMPrincipalInstrument>
    End Function

    ''' <summary>
    ''' Tells GetXMLAIFM whether any row of the xtbl.ML table refers to this header. The answer
    ''' feeds AIFMNoReportingFlag, so a header with zero linked rows is reported as having nothing
    ''' to report even when M021 is false.
    ''' </summary>
    Private Function HasReports(oReportingHeader As clAIFMD_AIFM) As Boolean
        Dim Query As New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)

        ' Matches rows whose Q06Q3 column equals the header's Key. This is the only filter, so
        ' every linked row counts regardless of its other columns.
        Query.Where.AddSimplePart("Q06Q3", oReportingHeader.Key, mdPublicEnums.enClause_Operator.Clause_Equals)

        ' Only emptiness matters here: one matching row or many both give True.
        Return Query.GetRowDataList(DataBlock).Any
    End Function

    ''' <summary>
    ''' Returns Nothing rather than a document when there are no report parts, so callers must check
    ''' for Nothing before saving or sending. Otherwise each entry of MeldungsTeile becomes one
    ''' child of AIFReportingInfo, built by the one-argument GetXMLAIF overload in the order the
    ''' collection yields them.
    ''' </summary>
    Public Function GetXMLAIF() As XDocument

        ' An empty parts list ends here, before Meldung is read, so a report with no parts
        ' produces no XML at all.
        If Not MeldungsTeile.Any Then
            Return Nothing
        End If

        ' The recipient code selects the document layout. Only the exact string "ESMA_GB" takes
        ' the first branch; any other value gets the second.
        Select Case Meldung.Empfaenger
            ' This branch declares a default namespace on the root and sets Version 2.0.
            ' CreationDateAndTime is taken from the local clock at the moment the document is
            ' built.
            Case "ESMA_GB"
                'Header
                'It is recommended that UK firms check the BaFin, EBA and ESMA websites for VATs sets and
                'validation rules before submitting an AIFMD report to the FCA.
                '(https://myaccount.fca.org.uk/-/media/fca/files/guidance/mer/erram-schema-2-0.xml?la=en&hash=BC9CF0D63E7191B0C69172E137E082D9132C40CE)
                Return <?xml version="1.0" encoding="utf-8"?>
                       <!-- AIF Header Section -->
                       <AIFReportingInfo xmlns="urn:fsa-gov-uk:MER:AIF002:2" CreationDateAndTime=<%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ss.sssZ") %> ReportingMemberState=<%= Meldung.ReportingMemberState %> Version="2.0">
                           <%= From Detail In MeldungsTeile
                               Select GetXMLAIF(Detail) %>
                       </AIFReportingInfo>

            ' Every other recipient gets the version 1.2 layout. It has no default namespace and
            ' points to its schema file through xsi:noNamespaceSchemaLocation instead.
            Case Else
                ' Here CreationDateAndTime is written to whole seconds with no fractional part or
                ' zone suffix, for example 2024-03-31T17:05:09. The attributes appear in a
                ' different order than in the first branch, which has no effect on the XML's
                ' meaning.
                Return <?xml version="1.0" encoding="utf-8"?>
                       <!-- AIF Header Section -->
                       <AIFReportingInfo xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" ReportingMemberState=<%= Meldung.ReportingMemberState %> Version="1.2" CreationDateAndTime=<%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ss") %> xsi:noNamespaceSchemaLocation="AIFMD_DATAIF_V1.2.xsd">

                           <%= From Detail In MeldungsTeile
                               Select GetXMLAIF(Detail)
                           %>
                       </AIFReportingInfo>
        End Select
    End Function

End Class
