' Moves lookup-list entries from groups prefixed Esma to matching groups prefixed AIFMD. It also
' seeds default entries, sets sort keys, captions and descriptions, and deletes outdated group and
' entry records. Each change lives in its own private Sub named after a patch number. The Subs
' either run SQL through ExecLayer, read rows with DataEngine and pass them to
' DataEngine.DeleteData_Patch under a patch label, or call AddDefaultLookupListEntries. Every
' UPDATE here also sets LL_Changed or LG_Changed to 1 on the rows it touches.
Partial Public Class clDBPatches

  ''' <summary>
  ''' Each block below repeats three steps: rename the entries of one Esma group, count the rows now
  ''' under the AIFMD name, and seed defaults if MakeBool turns that count into True. The rename
  ''' must come before the count, because until then the AIFMD group may hold none of the moved rows
  ''' and the default call would see an empty group. After every group is renamed, the old group
  ''' records are deleted from crm_LG_LookupGruppen. On a second run no Esma rows are left, so the
  ''' UPDATE statements match nothing.
  ''' </summary>
  Private Sub Patch_3_16_1997_01()

    ' Only LL_Group is rewritten, so the key, caption and sort value of each entry move with the
    ' row unchanged, and LL_Changed = 1 flags every moved row.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAssetType' WHERE LL_Group = 'EsmaAssetType'")
    ' The scalar is a row count, so the branch depends on how MakeBool judges that number. For
    ' example, three renamed rows give 3, while a group that never held entries under either name
    ' gives 0.
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAssetType'"))) Then
      AddDefaultLookupListEntries("AIFMDAssetType")
    End If

    ' The old and new names differ only in their prefix. Every Esma name renamed here must also
    ' appear in the IN list further down so that its group record is removed as well.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetType' WHERE LL_Group = 'EsmaSubAssetType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDSubAssetType'"))) Then
      AddDefaultLookupListEntries("AIFMDSubAssetType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFundStrategy' WHERE LL_Group = 'EsmaFundStrategy'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDFundStrategy'"))) Then
      AddDefaultLookupListEntries("AIFMDFundStrategy")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIFM' WHERE LL_Group = 'EsmaGroupAIFM'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDGroupAIFM'"))) Then
      AddDefaultLookupListEntries("AIFMDGroupAIFM")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIF' WHERE LL_Group = 'EsmaGroupAIF'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDGroupAIF'"))) Then
      AddDefaultLookupListEntries("AIFMDGroupAIF")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifReportCode' WHERE LL_Group = 'EsmaAifReportCode'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAifReportCode'"))) Then
      AddDefaultLookupListEntries("AIFMDAifReportCode")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifType' WHERE LL_Group = 'EsmaAifType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAifType'"))) Then
      AddDefaultLookupListEntries("AIFMDAifType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDChangeQuarter' WHERE LL_Group = 'EsmaChangeQuarter'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDChangeQuarter'"))) Then
      AddDefaultLookupListEntries("AIFMDChangeQuarter")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentChange' WHERE LL_Group = 'EsmaContentChange'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDContentChange'"))) Then
      AddDefaultLookupListEntries("AIFMDContentChange")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentType' WHERE LL_Group = 'EsmaContentType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDContentType'"))) Then
      AddDefaultLookupListEntries("AIFMDContentType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifContentType' WHERE LL_Group = 'EsmaAifContentType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAifContentType'"))) Then
      AddDefaultLookupListEntries("AIFMDAifContentType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDDerivativeType' WHERE LL_Group = 'EsmaDerivativeType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDDerivativeType'"))) Then
      AddDefaultLookupListEntries("AIFMDDerivativeType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFillingType' WHERE LL_Group = 'EsmaFillingType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDFillingType'"))) Then
      AddDefaultLookupListEntries("AIFMDFillingType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFrequencyChange' WHERE LL_Group = 'EsmaFrequencyChange'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDFrequencyChange'"))) Then
      AddDefaultLookupListEntries("AIFMDFrequencyChange")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInstrumentCode' WHERE LL_Group = 'EsmaInstrumentCode'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDInstrumentCode'"))) Then
      AddDefaultLookupListEntries("AIFMDInstrumentCode")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInvestorGroupType' WHERE LL_Group = 'EsmaInvestorGroupType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDInvestorGroupType'"))) Then
      AddDefaultLookupListEntries("AIFMDInvestorGroupType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDLetzteMeldung' WHERE LL_Group = 'EsmaLetzteMeldung'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDLetzteMeldung'"))) Then
      AddDefaultLookupListEntries("AIFMDLetzteMeldung")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMacroAssetType' WHERE LL_Group = 'EsmaMacroAssetType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDMacroAssetType'"))) Then
      AddDefaultLookupListEntries("AIFMDMacroAssetType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMarktTyp' WHERE LL_Group = 'EsmaMarktTyp'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDMarktTyp'"))) Then
      AddDefaultLookupListEntries("AIFMDMarktTyp")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMasterFeederStatus' WHERE LL_Group = 'EsmaMasterFeederStatus'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDMasterFeederStatus'"))) Then
      AddDefaultLookupListEntries("AIFMDMasterFeederStatus")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPeriodType' WHERE LL_Group = 'EsmaPeriodType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPeriodType'"))) Then
      AddDefaultLookupListEntries("AIFMDPeriodType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionSizeType' WHERE LL_Group = 'EsmaPositionSizeType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPositionSizeType'"))) Then
      AddDefaultLookupListEntries("AIFMDPositionSizeType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionType' WHERE LL_Group = 'EsmaPositionType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPositionType'"))) Then
      AddDefaultLookupListEntries("AIFMDPositionType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPutCall' WHERE LL_Group = 'EsmaPutCall'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPutCall'"))) Then
      AddDefaultLookupListEntries("AIFMDPutCall")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_10' WHERE LL_Group = 'EsmaRanking1_10'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRanking1_10'"))) Then
      AddDefaultLookupListEntries("AIFMDRanking1_10")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_3' WHERE LL_Group = 'EsmaRanking1_3'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRanking1_3'"))) Then
      AddDefaultLookupListEntries("AIFMDRanking1_3")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_5' WHERE LL_Group = 'EsmaRanking1_5'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRanking1_5'"))) Then
      AddDefaultLookupListEntries("AIFMDRanking1_5")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRedempPeriod' WHERE LL_Group = 'EsmaRedempPeriod'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRedempPeriod'"))) Then
      AddDefaultLookupListEntries("AIFMDRedempPeriod")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportCode' WHERE LL_Group = 'EsmaReportCode'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDReportCode'"))) Then
      AddDefaultLookupListEntries("AIFMDReportCode")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportFlag' WHERE LL_Group = 'EsmaReportFlag'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDReportFlag'"))) Then
      AddDefaultLookupListEntries("AIFMDReportFlag")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRiskMeasureType' WHERE LL_Group = 'EsmaRiskMeasureType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRiskMeasureType'"))) Then
      AddDefaultLookupListEntries("AIFMDRiskMeasureType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDTransactionType' WHERE LL_Group = 'EsmaTransactionType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDTransactionType'"))) Then
      AddDefaultLookupListEntries("AIFMDTransactionType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDVarCalcType' WHERE LL_Group = 'EsmaVarCalcType'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDVarCalcType'"))) Then
      AddDefaultLookupListEntries("AIFMDVarCalcType")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWaehrungen3Stellen' WHERE LL_Group = 'EsmaWaehrungen3Stellen'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDWaehrungen3Stellen'"))) Then
      AddDefaultLookupListEntries("AIFMDWaehrungen3Stellen")
    End If

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWechselkursArt' WHERE LL_Group = 'EsmaWechselkursArt'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDWechselkursArt'"))) Then
      AddDefaultLookupListEntries("AIFMDWechselkursArt")
    End If

    ' This is the last rename block; a group added to this pattern needs both the rename block and
    ' an entry in the IN list that follows.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetTurnover' WHERE LL_Group = 'EsmaSubAssetTurnover'")
    If (MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDSubAssetTurnover'"))) Then
      AddDefaultLookupListEntries("AIFMDSubAssetTurnover")
    End If

    ' This query reads crm_LG_LookupGruppen, not the entry table, so the entries renamed above are
    ' kept and only the group records under the old Esma names are selected. The list matches the
    ' renamed groups one for one.
    Dim grd = DataEngine.GetDataTableFromQuery("SELECT *
From crm_LG_LookupGruppen
Where LG_Group In ('EsmaAssetType', 'EsmaSubAssetType', 'EsmaFundStrategy', 'EsmaGroupAIFM', 'EsmaGroupAIF', 'EsmaAifReportCode', 'EsmaAifType', 'EsmaChangeQuarter', 'EsmaContentChange', 'EsmaContentType', 'EsmaAifContentType', 'EsmaDerivativeType', 'EsmaFillingType', 'EsmaFrequencyChange', 'EsmaInstrumentCode', 'EsmaInvestorGroupType', 'EsmaLetzteMeldung', 'EsmaMacroAssetType', 'EsmaMarktTyp', 'EsmaMasterFeederStatus', 'EsmaPeriodType', 'EsmaPositionSizeType', 'EsmaPositionType', 'EsmaPutCall', 'EsmaRanking1_10', 'EsmaRanking1_3', 'EsmaRanking1_5', 'EsmaRedempPeriod', 'EsmaReportCode', 'EsmaReportFlag', 'EsmaRiskMeasureType', 'EsmaTransactionType', 'EsmaVarCalcType', 'EsmaWaehrungen3Stellen', 'EsmaWechselkursArt', 'EsmaSubAssetTurnover')", True)
    ' Each DataRow is wrapped in clRowData for DataEngine. If none of the old group records exist,
    ' the array is empty.
    Dim grda = (From dr As DataRow In grd.Rows Select New clRowData(dr)).ToArray
    ' The label gives the patch number in dotted form, matching the Sub name.
    DataEngine.DeleteData_Patch(grda, "Patch 3.16.1997_01")


  End Sub
  ''' <summary>
  ''' Seeds the FamStand and BilStand defaults, then sets fixed sort values so that LD leads
  ''' FamStand and the BilStand keys run KA, HS, RS, Abi, Stu. LL_Sort is written as a two-digit
  ''' string, so a text comparison orders '01' before '02' just as numbers would, whereas '1' and
  ''' '10' would sort together.
  ''' </summary>
  Private Sub Patch_3_16_1998_01()


    AddDefaultLookupListEntries("FamStand")
    ' Runs after the defaults call, so an LD entry created by that call is also covered. If no row
    ' has key LD, the UPDATE changes nothing.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '01' WHERE LL_Group = 'FamStand' AND LL_Key = 'LD' ")

    AddDefaultLookupListEntries("BilStand")
    ' KA through Stu get '01' to '05' in this order. Other BilStand keys, such as NA, which
    ' Patch_3_16_2000_01 recaptions, keep their current sort value.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '01' WHERE LL_Group = 'BilStand' AND LL_Key = 'KA' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '02' WHERE LL_Group = 'BilStand' AND LL_Key = 'HS' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '03' WHERE LL_Group = 'BilStand' AND LL_Key = 'RS' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '04' WHERE LL_Group = 'BilStand' AND LL_Key = 'Abi' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '05' WHERE LL_Group = 'BilStand' AND LL_Key = 'Stu' ")

  End Sub
  ''' <summary>
  ''' Seeds the Vorbrief group unconditionally, without first counting its rows.
  ''' </summary>
  Private Sub Patch_3_16_1998_02()

    AddDefaultLookupListEntries("Vorbrief")

  End Sub
  ''' <summary>
  ''' Rewrites several captions and group descriptions and moves two WS_Opendata entries to sort
  ''' positions '14' and '15'. All values are inlined into single-quoted SQL literals, so any
  ''' apostrophe in new text would have to be doubled to keep the statement valid.
  ''' </summary>
  Private Sub Patch_3_16_2000_01()

    ' KA and NA in BilStand and unbekannt in PeP get German captions. The sort value given to KA
    ' by Patch_3_16_1998_01 is left unchanged.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'kein Abschluss' WHERE LL_Group = 'BilStand' AND LL_Key = 'KA' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'keine Angabe' WHERE LL_Group = 'BilStand' AND LL_Key = 'NA' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'keine Angabe' WHERE LL_Group = 'PeP' AND LL_Key = 'unbekannt' ")
    ' This statement targets the group table, so it sets LG_Changed and LG_Desc instead of the LL
    ' columns.
    ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Changed = 1, LG_Desc = 'Tabellennamen mit Key = TableID und Text' WHERE LG_Group = 'TableNames' ")
    ' vbCrLf is concatenated into the literal, so the stored description holds a line break
    ' between its first word and the rest of the text.
    ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Changed = 1, LG_Desc = 'OpenData" & vbCrLf & "AuthMethod beschreibt die Methode mit der Daten an externe Server eingeliefert werden können. Folgende Werte sind möglich: Script' WHERE LG_Group = 'WS_Opendata' ")
    ' Both WS_Opendata entries get LL_AdditionalText '3', and their sort strings keep the
    ' two-digit form used elsewhere, so text ordering still places '14' before '15'.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '14', LL_AdditionalText='3' WHERE LL_Group = 'WS_Opendata' AND LL_Key = 'ohneKontoVerbindungen' ")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '15',  LL_AdditionalText='3' WHERE LL_Group = 'WS_Opendata' AND LL_Key = 'nurVertragsKontodaten' ")


  End Sub
  ''' <summary>
  ''' Seeds VeranstaltungTNStatus unconditionally, whatever entries the group already has.
  ''' </summary>
  Private Sub Patch_3_16_1701_04()

    AddDefaultLookupListEntries("VeranstaltungTNStatus")

  End Sub
  ''' <summary>
  ''' The only step is one AddDefaultLookupListEntries call for VerhaeltnisZuWB.
  ''' </summary>
  Private Sub Patch_3_16_1702_01()

    ' Unlike the single-argument calls elsewhere, this call passes "DR" as a second argument after
    ' the group name.
    AddDefaultLookupListEntries("VerhaeltnisZuWB", "DR")

  End Sub
  ''' <summary>
  ''' The only step is one AddDefaultLookupListEntries call for GeprueftDurch.
  ''' </summary>
  Private Sub Patch_3_16_1702_04()

    ' Passes "6" as the second argument, a string like the "DR" in Patch_3_16_1702_01.
    AddDefaultLookupListEntries("GeprueftDurch", "6")

  End Sub
  ''' <summary>
  ''' Removes the memberId entry of WS_WorldCheckOne by reading the row first and passing it to
  ''' DataEngine.DeleteData_Patch, rather than with a direct DELETE statement.
  ''' </summary>
  Private Sub Patch_3_16_1702_01_2()

    ' Both the group and the key must match, so memberId entries in other groups are not selected.
    Dim grd = DataEngine.GetDataTableFromQuery("SELECT *
From crm_LL_LookupListen
Where LL_Group = 'WS_WorldCheckOne' AND LL_Key = 'memberId'", True)
    ' If the entry is already gone, the query returns no rows and an empty array is passed on.
    Dim grda = (From dr As DataRow In grd.Rows Select New clRowData(dr)).ToArray
    ' The label reads "Patch 3.16.1702_01", the same number as Patch_3_16_1702_01, without the _2
    ' suffix of this Sub's name.
    DataEngine.DeleteData_Patch(grda, "Patch 3.16.1702_01")


  End Sub
  ''' <summary>
  ''' Reseeds WS_WorldCheckOne defaults only when the group already has entries, so a database
  ''' without this group gets nothing from this patch.
  ''' </summary>
  Private Sub Patch_3_16_1702_08()

    ' Uses the same COUNT-then-MakeBool test as the rename blocks in Patch_3_16_1997_01. A count
    ' of 0 for this group means no default entries are added here.
    If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'WS_WorldCheckOne'")) Then
      AddDefaultLookupListEntries("WS_WorldCheckOne")
    End If

  End Sub
End Class
