' Renames report recipients, report types, custom forms, lookup groups and field names in the
' database, with each private method of clDBPatches issuing SQL through ExecLayer or
' ExecuteBatchedUpdates. Within a method, later statements often select rows by identifiers that
' earlier statements have just written, so the order of statements inside each method matters.
' Several methods set a *_Changed flag along with the rename. The field-map methods act only on
' IDs present in FieldMap and pass the shared ExecLayer to that entry's UpdateWithDefaults.
Option Explicit On

Partial Public Class clDBPatches

    ''' <summary>
    ''' Moves every report header in AIFM_MK_MeldungsKopf whose recipient is 'BBk' to 'BBk_InvV' and
    ''' sets MK_Changed on it. The work goes through ExecuteBatchedUpdates with 10000 as the batch
    ''' size rather than through a single ExecLayer statement.
    ''' </summary>
    Private Sub P41495_1()
        ExecuteBatchedUpdates("AIFM_MK_MeldungsKopf", "MK_Changed=1, MK_Empfaenger = 'BBk_InvV'", "MK_Empfaenger = 'BBk'", 10000)
    End Sub

    ''' <summary>
    ''' Renames the lookup key in the 'MeldungsEmpfaenger' group from 'BBk' to 'BBk_InvV'. This is
    ''' the same value P41495_1 writes into MK_Empfaenger, so header rows and the lookup list keep
    ''' using one recipient key.
    ''' </summary>
    Private Sub P41495_2()
        ExecLayer.Execute("UPDATE crm_LL_LookupListen
SET LL_Key = 'BBk_InvV'
WHERE LL_Group = 'MeldungsEmpfaenger' AND LL_Key = 'BBk'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Renames the Bbk custom forms to their InvV IDs and then rewrites the references inside the
    ''' forms' XML. Each of the four rename statements also replaces the class declaration text in
    ''' CF_XML, so the ID and the embedded class name change in one UPDATE.
    ''' </summary>
    Private Sub P41495_3()
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_Kopfdaten', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_Kopfdaten'", True, -1, True)
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_Bestandteile', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_Bestandteile'", True, -1, True)
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_InvV_Assets', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_Asssets'", True, -1, True)
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_AssetDaten', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_AssetDaten'", True, -1, True)

        ' Filters on the new ID 'MeldungInvV_AssetDaten', so it finds the row only after the
        ' rename above has run. The quotes are doubled because the text sits in a VB string
        ' literal: the SQL receives CustomForm="MeldungBbk_Assets".
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, 'CustomForm=""MeldungBbk_Assets""','CustomForm=""MeldungInvV_Assets""')
WHERE CF_ID = 'MeldungInvV_AssetDaten'", True, -1, True)

        ' The main form is renamed before the REPLACE statements below because all of them select
        ' CF_ID = 'Main_MeldungenBbkInvV'. If they ran earlier they would match no row and change
        ' nothing.
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_ID = 'Main_MeldungenBbkInvV'
WHERE CF_ID = 'Main_MeldungenBbk'", True, -1, True)

        ' CF_XML stores nested markup with escaped entities. Search strings have to use the
        ' &lt;/&gt; form to find anything.
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMainMeldungenBbk&lt;/Name&gt;','&lt;Name&gt;TabMainMeldungenInvV&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'", True, -1, True)
        ' Tab names and the CustomForm references inside those tabs are rewritten in pairs, so
        ' each renamed tab points at the form renamed earlier in this method.
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMeldungBbkKopfdaten&lt;/Name&gt;','&lt;Name&gt;TabMeldungInvVKopfdaten&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'", True, -1, True)
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;CustomForm&gt;MeldungBbk_Kopfdaten&lt;/CustomForm&gt;','&lt;CustomForm&gt;MeldungInvV_Kopfdaten&lt;/CustomForm&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'", True, -1, True)

        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMeldungBbkBestandteile&lt;/Name&gt;','&lt;Name&gt;TabMeldungInvVBestandteile&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'", True, -1, True)
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;CustomForm&gt;MeldungBbk_Bestandteile&lt;/CustomForm&gt;','&lt;CustomForm&gt;MeldungInvV_Bestandteile&lt;/CustomForm&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'", True, -1, True)
        ' Changes only the value after the comma in the static filter, from BBk to BBk_InvV, so
        ' the main form filters on the recipient value P41495_1 writes to the header rows; the
        ' Q3815 part is kept as is.
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;StaticFilter&gt;Q3815,BBk&lt;/StaticFilter&gt;','&lt;StaticFilter&gt;Q3815,BBk_InvV&lt;/StaticFilter&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Renames the Esma AIF form to its AIFMD ID and class name, then updates the tab name and form
    ''' reference inside 'Main_MeldungenEsma'. Unlike P41495_3, the main form keeps its ID here, so
    ''' those two statements can filter on it directly.
    ''' </summary>
    Private Sub P39081_2()
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungAIFMD_AIF', CF_XML = REPLACE(CF_XML, 'Public Class MeldungEsma_AIF','Public Class MeldungAIFMD_AIF')
WHERE CF_ID = 'MeldungEsma_AIF'", True, -1, True)

        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMeldungAIF&lt;/Name&gt;','&lt;Name&gt;TabMeldungAIFMD&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenEsma'", True, -1, True)
        ExecLayer.Execute("UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;CustomForm&gt;MeldungEsma_AIF&lt;/CustomForm&gt;','&lt;CustomForm&gt;MeldungAIFMD_AIF&lt;/CustomForm&gt;')
WHERE CF_ID = 'Main_MeldungenEsma'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Moves the 'EsmaAIF' report type to 'AIFMD' across report types, plans, plan names and report
    ''' layouts. Each step goes through ExecuteBatchedUpdates with a batch size of 10000.
    ''' </summary>
    Private Sub P39081_3()
        ExecuteBatchedUpdates("UPDATE AIFM_MT_MeldungsTypen", "MT_ID = 'AIFMD'", "MT_ID = 'EsmaAIF'", 10000)
        ExecuteBatchedUpdates("AIFM_PL_Planungen", "PL_Changed=1, PL_MeldungsTyp = 'AIFMD'", "PL_MeldungsTyp = 'EsmaAIF'", 10000)
        ' The condition picks only plan names that start with 'EsmaAIF', but REPLACE rewrites
        ' every occurrence within such a name, so 'EsmaAIF Fonds A' becomes 'AIFMD Fonds A'.
        ExecuteBatchedUpdates("AIFM_PL_Planungen", "PL_Changed = 1, PL_Name = Replace(PL_Name, 'EsmaAIF', 'AIFMD')", "PL_Name Like 'EsmaAIF%' ", 10000)
        ExecuteBatchedUpdates("AIFM_MA_MeldungsAufbau", "MA_Changed=1, MA_Typ = 'AIFMD'", "MA_Typ = 'EsmaAIF'", 10000)
    End Sub

    ''' <summary>
    ''' Renames the report types 'BBk10390' and 'BBk10391' to 'InvV_10390' and 'InvV_10391'. The
    ''' rename covers layouts, plans and plan names first and the type table last, and each touched
    ''' row is marked as changed.
    ''' </summary>
    Private Sub P41780_1()
        ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau
SET MA_Changed = 1, MA_Typ = 'InvV_10390' 
WHERE MA_Typ = 'BBk10390' ", True, -1, True)

        ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau
SET MA_Changed = 1, MA_Typ = 'InvV_10391' 
WHERE MA_Typ = 'BBk10391' ", True, -1, True)

        ExecLayer.Execute("UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_MeldungsTyp = 'InvV_10390' 
WHERE PL_MeldungsTyp = 'BBk10390' ", True, -1, True)

        ExecLayer.Execute("UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_MeldungsTyp = 'InvV_10391' 
WHERE PL_MeldungsTyp = 'BBk10391' ", True, -1, True)

        ' LIKE 'BBk10390%' selects plan names with that prefix, and REPLACE then swaps the code
        ' wherever it appears, so 'BBk10390 Fonds A' becomes 'InvV_10390 Fonds A'.
        ExecLayer.Execute("UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_Name = Replace(PL_Name, 'BBk10390', 'InvV_10390') 
WHERE PL_Name Like 'BBk10390%' ", True, -1, True)

        ExecLayer.Execute("UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_Name = Replace(PL_Name, 'BBk10391', 'InvV_10391')
WHERE PL_Name Like 'BBk10391%' ", True, -1, True)

        ' The type row is renamed together with its display name, an MT_Frist of 5 and the
        ' recipient 'BBk_InvV'. That recipient is the same key P41495_2 puts into the
        ' 'MeldungsEmpfaenger' lookup list.
        ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen SET MT_Changed = 1, MT_ID = 'InvV_10390', MT_Name = 'Bundesbank - Statistik für Investmentvermögen - 10390', MT_Frist = 5, MT_Empfaenger = 'BBk_InvV' WHERE MT_ID = 'BBk10390'", True, -1, True)

        ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen SET MT_Changed = 1, MT_ID = 'InvV_10391', MT_Name = 'Bundesbank - Statistik für Investmentvermögen - 10391', MT_Frist = 5, MT_Empfaenger = 'BBk_InvV' WHERE MT_ID = 'BBk10391'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Moves each Esma lookup list into an AIFMD group with the same suffix and calls
    ''' AddDefaultLookupListEntries for each new group with an empty array. At the end it deletes
    ''' the old Esma group rows from crm_LG_LookupGruppen.
    ''' </summary>
    Private Sub P4_07_0345_4()
        ' Only LL_Group is changed, and LL_Changed marks the rows; keys and all other columns of
        ' the entries stay as they were. If a group has no rows under its old name, the statement
        ' changes nothing.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAssetType' WHERE LL_Group = 'EsmaAssetType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDAssetType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetType' WHERE LL_Group = 'EsmaSubAssetType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDSubAssetType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFundStrategy' WHERE LL_Group = 'EsmaFundStrategy'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDFundStrategy", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIFM' WHERE LL_Group = 'EsmaGroupAIFM'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDGroupAIFM", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIF' WHERE LL_Group = 'EsmaGroupAIF'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDGroupAIF", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifReportCode' WHERE LL_Group = 'EsmaAifReportCode'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDAifReportCode", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifType' WHERE LL_Group = 'EsmaAifType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDAifType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDChangeQuarter' WHERE LL_Group = 'EsmaChangeQuarter'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDChangeQuarter", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentChange' WHERE LL_Group = 'EsmaContentChange'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDContentChange", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentType' WHERE LL_Group = 'EsmaContentType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDContentType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifContentType' WHERE LL_Group = 'EsmaAifContentType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDAifContentType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDDerivativeType' WHERE LL_Group = 'EsmaDerivativeType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDDerivativeType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFillingType' WHERE LL_Group = 'EsmaFillingType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDFillingType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFrequencyChange' WHERE LL_Group = 'EsmaFrequencyChange'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDFrequencyChange", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInstrumentCode' WHERE LL_Group = 'EsmaInstrumentCode'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDInstrumentCode", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInvestorGroupType' WHERE LL_Group = 'EsmaInvestorGroupType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDInvestorGroupType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDLetzteMeldung' WHERE LL_Group = 'EsmaLetzteMeldung'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDLetzteMeldung", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMacroAssetType' WHERE LL_Group = 'EsmaMacroAssetType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDMacroAssetType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMarktTyp' WHERE LL_Group = 'EsmaMarktTyp'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDMarktTyp", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMasterFeederStatus' WHERE LL_Group = 'EsmaMasterFeederStatus'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDMasterFeederStatus", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPeriodType' WHERE LL_Group = 'EsmaPeriodType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDPeriodType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionSizeType' WHERE LL_Group = 'EsmaPositionSizeType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDPositionSizeType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionType' WHERE LL_Group = 'EsmaPositionType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDPositionType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPutCall' WHERE LL_Group = 'EsmaPutCall'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDPutCall", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_10' WHERE LL_Group = 'EsmaRanking1_10'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDRanking1_10", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_3' WHERE LL_Group = 'EsmaRanking1_3'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDRanking1_3", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_5' WHERE LL_Group = 'EsmaRanking1_5'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDRanking1_5", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRedempPeriod' WHERE LL_Group = 'EsmaRedempPeriod'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDRedempPeriod", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportCode' WHERE LL_Group = 'EsmaReportCode'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDReportCode", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportFlag' WHERE LL_Group = 'EsmaReportFlag'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDReportFlag", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRiskMeasureType' WHERE LL_Group = 'EsmaRiskMeasureType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDRiskMeasureType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDTransactionType' WHERE LL_Group = 'EsmaTransactionType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDTransactionType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDVarCalcType' WHERE LL_Group = 'EsmaVarCalcType'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDVarCalcType", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWaehrungen3Stellen' WHERE LL_Group = 'EsmaWaehrungen3Stellen'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDWaehrungen3Stellen", New String() {})

        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWechselkursArt' WHERE LL_Group = 'EsmaWechselkursArt'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDWechselkursArt", New String() {})

        ' SubAssetTurnover comes last both here and in the IN list below. Adding or removing a
        ' group means editing both places, otherwise an old group definition is either left behind
        ' or deleted without its entries being moved.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetTurnover' WHERE LL_Group = 'EsmaSubAssetTurnover'", True, -1, True)
        AddDefaultLookupListEntries("AIFMDSubAssetTurnover", New String() {})

        ' Loads the full rows of the old group definitions and wraps each one in clRowData for
        ' DeleteData_Patch. The query runs only after all the renames, and its IN list names
        ' exactly the groups renamed above.
        Dim rowsToDelete = DataEngine.GetDataTableFromQuery("SELECT *
From crm_LG_LookupGruppen
Where LG_Group In ('EsmaAssetType', 'EsmaSubAssetType', 'EsmaFundStrategy', 'EsmaGroupAIFM', 'EsmaGroupAIF', 'EsmaAifReportCode', 'EsmaAifType', 'EsmaChangeQuarter', 'EsmaContentChange', 'EsmaContentType', 'EsmaAifContentType', 'EsmaDerivativeType', 'EsmaFillingType', 'EsmaFrequencyChange', 'EsmaInstrumentCode', 'EsmaInvestorGroupType', 'EsmaLetzteMeldung', 'EsmaMacroAssetType', 'EsmaMarktTyp', 'EsmaMasterFeederStatus', 'EsmaPeriodType', 'EsmaPositionSizeType', 'EsmaPositionType', 'EsmaPutCall', 'EsmaRanking1_10', 'EsmaRanking1_3', 'EsmaRanking1_5', 'EsmaRedempPeriod', 'EsmaReportCode', 'EsmaReportFlag', 'EsmaRiskMeasureType', 'EsmaTransactionType', 'EsmaVarCalcType', 'EsmaWaehrungen3Stellen', 'EsmaWechselkursArt', 'EsmaSubAssetTurnover')", True, Nothing, -1).Rows.Cast(Of DataRow)().Select(Function(dr As DataRow) New clRowData(dr)).ToArray()

        ' The second argument labels the deletion with this method's number; when no old group
        ' rows exist, the array passed here is empty.
        DataEngine.DeleteData_Patch(rowsToDelete, "Patch 4.07.0345_04")
    End Sub

    ''' <summary>
    ''' Renames field '21886' to 'PR_AIFMDFondsStrategie' in Config_FL_Fieldmap, then calls
    ''' UpdateWithDefaults on the FieldMap entry with the same ID. The ContainsKey guard skips both
    ''' steps when the ID is not in FieldMap, so the SQL never runs for a field the map does not
    ''' hold.
    ''' </summary>
    Private Sub P4_07_0345_5()
        If FieldMap.ContainsKey("21886") Then
            ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'PR_AIFMDFondsStrategie' WHERE FL_FieldID = '21886'", True, -1, True)
            FieldMap("21886").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    'Default für AZ_AIFMDAssetType
    Private Sub P4_07_0345_6()
        ' Same pattern as P4_07_0345_5: the SQL rename and the UpdateWithDefaults call happen only
        ' when P7806 is in FieldMap, and both use the same ID string.
        If FieldMap.ContainsKey("P7806") Then
            ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'AZ_AIFMDAssetType' WHERE FL_FieldID = 'P7806'", True, -1, True)
            FieldMap("P7806").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    'Default für AZ_AIFMDSubAssetType
    Private Sub P4_07_0345_7()
        ' The FL_FieldID in the SQL and the FieldMap key must name the same field. Changing one
        ' without the other would rename one field and then refresh a different entry.
        If FieldMap.ContainsKey("P7807") Then
            ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'AZ_AIFMDSubAssetType' WHERE FL_FieldID = 'P7807'", True, -1, True)
            FieldMap("P7807").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the methods above, these methods issue no SQL of their own. Each one only calls
    ''' UpdateWithDefaults for a single field ID and does nothing when that ID is absent from
    ''' FieldMap.
    ''' </summary>
    Private Sub Patch22_04_26_01()

        ' ContainsKey is checked before the indexer, so a missing ID is never read from FieldMap.
        If FieldMap.ContainsKey("Q0001") Then
            FieldMap("Q0001").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_02()

        If FieldMap.ContainsKey("Q0004") Then
            FieldMap("Q0004").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_03()

        If FieldMap.ContainsKey("Q0006") Then
            FieldMap("Q0006").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_04()

        If FieldMap.ContainsKey("Q0007") Then
            FieldMap("Q0007").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_05()

        If FieldMap.ContainsKey("Q0008") Then
            FieldMap("Q0008").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_06()

        ' The IDs in this Q00xx run are not consecutive (Q0001, Q0004, Q0006 and so on), so each
        ' method names its ID explicitly.
        If FieldMap.ContainsKey("Q0010") Then
            FieldMap("Q0010").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_07()

        If FieldMap.ContainsKey("Q0015") Then
            FieldMap("Q0015").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_08()

        If FieldMap.ContainsKey("Q0017") Then
            FieldMap("Q0017").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_09()

        If FieldMap.ContainsKey("Q0019") Then
            FieldMap("Q0019").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_10()

        If FieldMap.ContainsKey("Q0025") Then
            FieldMap("Q0025").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_11()

        If FieldMap.ContainsKey("Q0044") Then
            FieldMap("Q0044").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_12()

        If FieldMap.ContainsKey("Q0078") Then
            FieldMap("Q0078").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' From here the IDs run from Q3816 to Q3826 without gaps, one per method.
    ''' </summary>
    Private Sub Patch22_04_26_13()

        If FieldMap.ContainsKey("Q3816") Then
            FieldMap("Q3816").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_14()

        If FieldMap.ContainsKey("Q3817") Then
            FieldMap("Q3817").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_15()

        If FieldMap.ContainsKey("Q3818") Then
            FieldMap("Q3818").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_16()

        If FieldMap.ContainsKey("Q3819") Then
            FieldMap("Q3819").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_17()

        If FieldMap.ContainsKey("Q3820") Then
            FieldMap("Q3820").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' As with every method in this run, the order against the other methods is not set here, since
    ''' each one touches only its own FieldMap entry.
    ''' </summary>
    Private Sub Patch22_04_26_18()

        If FieldMap.ContainsKey("Q3821") Then
            FieldMap("Q3821").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_19()

        If FieldMap.ContainsKey("Q3822") Then
            FieldMap("Q3822").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_20()

        If FieldMap.ContainsKey("Q3823") Then
            FieldMap("Q3823").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_21()

        If FieldMap.ContainsKey("Q3824") Then
            FieldMap("Q3824").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch22_04_26_22()

        If FieldMap.ContainsKey("Q3825") Then
            FieldMap("Q3825").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Q3826 ends the run; like the methods before it, this one changes nothing when the ID is
    ''' missing.
    ''' </summary>
    Private Sub Patch22_04_26_23()

        If FieldMap.ContainsKey("Q3826") Then
            FieldMap("Q3826").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
End Class
