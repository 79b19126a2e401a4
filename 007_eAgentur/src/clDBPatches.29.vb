' Patch steps that bring an existing database up to a newer schema and data state. Each private
' sub rewrites configuration or business rows, mostly behind a check that the relevant table or
' field ID is present in TableMap or FieldMap. The subs build SQL by joining logical field IDs,
' resolved to physical column names through FieldMap.Item(...).RealFieldName, with literal values.
' They then run it through ExecLayer.Execute, or load rows with DataEngine.GetRowDataList and hand
' them to DataEngine.DeleteData_Patch with a patch label. Each sub is self-contained and shares
' only those class members.
Partial Public Class clDBPatches

#Region " Patches 1.32 "

  ''' <summary>
  ''' Rewrites defaults on rows of the MA table that belong to offering 'InvV_10391' (column Q16Q2).
  ''' It runs a fixed series of independent UPDATE statements, each matched on the posting type held
  ''' in column Q16P5. Every statement also sets MA_Changed = 1, so each row it touches is flagged
  ''' as changed. Rows of other offerings, and posting types named in none of the WHERE clauses,
  ''' keep their current values.
  ''' </summary>
  Private Sub P013_2_0572()
    ' The guard only checks that table "Q1" is mapped. The field IDs Q1800 to Q1808, Q16P5 and
    ' Q16Q2 are looked up with FieldMap.Item without a ContainsKey check of their own.
    If mdGlobals.TableMap.ContainsKey("Q1") Then
      'Fixing default for derivate of offering InvV_10391
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1802").RealFieldName & " = '60004,P1608', " & FieldMap.Item("Q1801").RealFieldName & " = 'derivate', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " IN ('DERIVATE_AKTIVA', 'DERIVATE_PASSIVA') AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)

      'Changing default form field type for SONSTIGES_VERMOEGEN/SONSTIGE/ZINSEN_EINLAGEN/ZINSEN_WERTPAPIERE/FORDERUNGEN/SONSTIGE_VERBINDLICHKEITEN for transaction posts of offering InvV_10391
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1801").RealFieldName & " = 'integer15pos', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " IN ('SONSTIGES_VERMOEGEN/SONSTIGE', 'SONSTIGES_VERMOEGEN/ZINSEN_EINLAGEN', 'SONSTIGES_VERMOEGEN/ZINSEN_WERTPAPIERE', 'SONSTIGES_VERMOEGEN/FORDERUNGEN', 'SONSTIGE_VERBINDLICHKEITEN/SONSTIGE', 'SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN', 'MITTELZUFLUESSE', 'MITTELABFLUESSE/SONSTIGE', 'MITTELABFLUESSE/SUBSTANZKAPITAL', 'ERTRAGSAUSSCHUETTUNG', 'EINNAHMEN_VERMOEGEN', 'GEBUEHREN') AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)

      'Changing default form field type for TRANSAKTIONEN_VOLUMEN Transactionposts of offering InvV_10391
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1801").RealFieldName & " = 'integer15', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " IN ('TRANSAKTIONEN_VOLUMEN', 'FONDSVERMOEGEN') AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)

      'Fixing linear order of applied postings
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1800").RealFieldName & " = '011_WERTPAPIERE/MIT_ISIN', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'WERTPAPIERE/MIT_ISIN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ' Q1800 receives the posting type prefixed with a three-digit number. Under plain string
      ' ordering '011_WERTPAPIERE/MIT_ISIN' sorts before '012_WERTPAPIERE/OHNE_ISIN', whatever the
      ' text after the prefix is.
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1800").RealFieldName & " = '012_WERTPAPIERE/OHNE_ISIN', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'WERTPAPIERE/OHNE_ISIN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)

      'Applying default balancing account for Q16P5 postings of offering InvV_10391
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1020', " & FieldMap.Item("Q1808").RealFieldName & " = '700000020', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'BANKGUTHABEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ' Each statement from here on pairs a four-digit code in Q1804 with a nine-digit code in
      ' Q1808 for one posting type. In most pairs the nine-digit code is 700000000 plus the
      ' four-digit code minus 1000. For example, 1031 gives 700000031 and 1205 gives 700000205.
      ' Because every statement has its own WHERE clause, the order of these statements does not
      ' change the result.
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1031', " & FieldMap.Item("Q1808").RealFieldName & " = '700000031', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'DARL_IMMO_GES' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1032', " & FieldMap.Item("Q1808").RealFieldName & " = '700000032', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SCHULDSCHEINDARLEHEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1033', " & FieldMap.Item("Q1808").RealFieldName & " = '700000033', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'UNVERBR_DARL_FORD' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1034', " & FieldMap.Item("Q1808").RealFieldName & " = '700000034', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'FORD_WP_LEIH_GESCH' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1035', " & FieldMap.Item("Q1808").RealFieldName & " = '700000035', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONST_FORDERUNGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1040', " & FieldMap.Item("Q1808").RealFieldName & " = '700000040', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'DERIVATE_AKTIVA' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1051', " & FieldMap.Item("Q1808").RealFieldName & " = '700000051', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'GRUNDSTUECKE_UNBEBAUT' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1052', " & FieldMap.Item("Q1808").RealFieldName & " = '700000052', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'GRUNDSTUECKE_BEBAUT' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1053', " & FieldMap.Item("Q1808").RealFieldName & " = '700000053', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SCHIFFE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1054', " & FieldMap.Item("Q1808").RealFieldName & " = '700000054', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'CONTAINER' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1055', " & FieldMap.Item("Q1808").RealFieldName & " = '700000055', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'LUFTFAHRZEUGE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1056', " & FieldMap.Item("Q1808").RealFieldName & " = '700000056', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'ENERGIE_ANLAGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1057', " & FieldMap.Item("Q1808").RealFieldName & " = '700000057', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGE_NF_VERM' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1061', " & FieldMap.Item("Q1808").RealFieldName & " = '700000061', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'BETEILIGUNG_IMMOGESELLSCHAFT' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1062', " & FieldMap.Item("Q1808").RealFieldName & " = '700000062', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'BETEILIGUNG_OEPP' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1063', " & FieldMap.Item("Q1808").RealFieldName & " = '700000063', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'BETEILIGUNG_SONST' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1070', " & FieldMap.Item("Q1808").RealFieldName & " = '700000070', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGES_VERMOEGEN/SONSTIGE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1071', " & FieldMap.Item("Q1808").RealFieldName & " = '700000071', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGES_VERMOEGEN/ZINSEN_EINLAGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1072', " & FieldMap.Item("Q1808").RealFieldName & " = '700000072', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGES_VERMOEGEN/ZINSEN_WERTPAPIERE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1073', " & FieldMap.Item("Q1808").RealFieldName & " = '700000073', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGES_VERMOEGEN/FORDERUNGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1081', " & FieldMap.Item("Q1808").RealFieldName & " = '700000081', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'KREDITE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1082', " & FieldMap.Item("Q1808").RealFieldName & " = '700000082', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'VERB_WP_LEIH_GESCH' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1090', " & FieldMap.Item("Q1808").RealFieldName & " = '700000090', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'DERIVATE_PASSIVA' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1100', " & FieldMap.Item("Q1808").RealFieldName & " = '700000100', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGE_VERBINDLICHKEITEN/SONSTIGE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1101', " & FieldMap.Item("Q1808").RealFieldName & " = '700000101', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1200', " & FieldMap.Item("Q1808").RealFieldName & " = '700000200', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'FONDSVERMOEGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1205', " & FieldMap.Item("Q1808").RealFieldName & " = '700000205', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'MITTELZUFLUESSE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1206', " & FieldMap.Item("Q1808").RealFieldName & " = '700000206', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'MITTELABFLUESSE/SONSTIGE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1207', " & FieldMap.Item("Q1808").RealFieldName & " = '700000207', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'MITTELABFLUESSE/SUBSTANZKAPITA' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1280', " & FieldMap.Item("Q1808").RealFieldName & " = '700000208', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'ERTRAGSAUSSCHUETTUNG' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ' The two security posting types get 1011 and 1012 here. These match the 011_ and 012_
      ' prefixes written into Q1800 for the same types above.
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1011', " & FieldMap.Item("Q1808").RealFieldName & " = '700000011', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'WERTPAPIERE/MIT_ISIN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1012', " & FieldMap.Item("Q1808").RealFieldName & " = '700000012', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'WERTPAPIERE/OHNE_ISIN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1209', " & FieldMap.Item("Q1808").RealFieldName & " = '700000209', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'EINNAHMEN_VERMOEGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1210', " & FieldMap.Item("Q1808").RealFieldName & " = '700000210', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'ERLOESE_VERMPOS' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1211', " & FieldMap.Item("Q1808").RealFieldName & " = '700000211', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'GEBUEHREN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1212', " & FieldMap.Item("Q1808").RealFieldName & " = '700000212', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'KRYPTOWERT' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
      ' TRANSAKTIONEN_VOLUMEN and FONDSVERMOEGEN were also given the field type 'integer15' above.
      ' This statement adds the 1213 / 700000213 code pair for the first of them.
      ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1804").RealFieldName & " = '1213', " & FieldMap.Item("Q1808").RealFieldName & " = '700000213', MA_Changed = 1 WHERE " & FieldMap.Item("Q16P5").RealFieldName & " = 'TRANSAKTIONEN_VOLUMEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'", True, -1, True)
    End If

  End Sub

  ''' <summary>
  ''' Calls the shared lookup-list helper for the group "TimeseriesReason" with an empty key array.
  ''' P013_2_0577, by contrast, passes one key.
  ''' </summary>
  Private Sub P013_2_0573()
    AddDefaultLookupListEntries("TimeseriesReason", New String() {})
  End Sub

  ''' <summary>
  ''' Replaces the SQL expression stored in FL_Parameters of field S0502. The expression is stored
  ''' as text and evaluated elsewhere. Inside the outer literal every quote is doubled, so ''immo''
  ''' is stored as 'immo'. If the RisikoMassnahmenArt lookup category of RM_Art is 'immo', the
  ''' status comes from the AIFM_RT_Tender rows with the same RM_ID and owner. Otherwise it comes
  ''' from RM_BeginExecution and RM_EndExecution only: 'in progress' when only the begin is set,
  ''' 'done' when both are set, 'open' otherwise.
  ''' </summary>
  Private Sub P013_2_0575()
    ' Without field S0502 in the map, the configuration row is left unchanged.
    If FieldMap.ContainsKey("S0502") Then
      ' SQL CASE takes the first WHEN that matches, so the order of the tender checks decides the
      ' status. Take two accepted tenders where only one has an acceptance date and the other's
      ' execution end has passed. 'completed' fails because the counts are 1 and 2, so the result
      ' is 'overdue'. With no accepted tenders, MIN(RT_DateExecutionStart) is NULL and its
      ' comparison is not true, so 'execution' cannot match. Tenders whose RT_Status is NULL are
      ' not counted by the != 'accepted' test, because a comparison with NULL is not true.
      ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_Parameters = '(CASE WHEN (SELECT TOP 1 LL_Category FROM crm_LL_LookupListen WHERE LL_Key = RM_Art AND LL_Group = ''RisikoMassnahmenArt'') = ''immo'' THEN (CASE " &
"/* Abgeschlossen */ " &
"WHEN (SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') > 0 " &
"AND (SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') = (SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'' AND RT_AcceptanceDate IS NOT NULL) " &
"THEN ''completed'' " &
"/* Verzug */ " &
"WHEN (SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'' AND RT_AcceptanceDate IS NULL AND RT_DateExecutionEnd <= GetDate()) >= 1 " &
"THEN ''overdue'' " &
"/* Ausführung */ " &
"WHEN (SELECT MIN(RT_DateExecutionStart) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') &lt;= GetDate() " &
"THEN ''execution'' " &
"/* Vergabe */ " &
"WHEN (SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') >= 1 " &
"THEN ''awarded'' " &
"/* Angebotseinholung */ " &
"WHEN (SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status != ''accepted'') >= 1 " &
"THEN ''tendering'' " &
"/* In Planung */ " &
"ELSE ''planning'' END) " &
"ELSE (CASE " &
"WHEN RM_BeginExecution IS NOT NULL AND RM_EndExecution IS NULL THEN ''in progress'' " &
"WHEN RM_BeginExecution IS NOT NULL AND RM_EndExecution IS NOT NULL THEN ''done'' " &
"ELSE ''open'' END) END)'" & vbCrLf &
"WHERE FL_FieldID = 'S0502'", True, -1, True)
    End If

  End Sub

  ''' <summary>
  ''' Removes rows keyed by 'TRANSAKTIONEN_VOLUMEN' from two tables. The matching rows are first
  ''' loaded as full row lists and then passed as an array to DataEngine.DeleteData_Patch together
  ''' with a patch label. When nothing matches, an empty array is passed.
  ''' </summary>
  Private Sub P013_2_0576()
    ' Delete deprecated postings
    If FieldMap.ContainsKey("Q16P5") Then
      ' The MA table is filtered on the physical column MA_PostenTyp directly rather than through
      ' a FieldMap lookup. The Q16P5 check only decides whether the deletion runs.
      DataEngine.DeleteData_Patch(DataEngine.GetRowDataList("SELECT * FROM " & xtbl.MA.Table.SQLTableName & " WHERE MA_PostenTyp = 'TRANSAKTIONEN_VOLUMEN'", Nothing, True, True).ToArray, "Patch 1.32.0572")
    End If
    ' This is an independent guard. The PY deletion runs whenever P5000 is mapped, whether or not
    ' the MA deletion above ran.
    If FieldMap.ContainsKey("P5000") Then
      ' Matches on PY_ID, so only the PY row whose key is exactly 'TRANSAKTIONEN_VOLUMEN' is
      ' selected.
      DataEngine.DeleteData_Patch(DataEngine.GetRowDataList("SELECT * FROM " & xtbl.PY.Table.SQLTableName & " WHERE PY_ID = 'TRANSAKTIONEN_VOLUMEN'", Nothing, True, True).ToArray, "Patch 1.32.0572")
    End If
  End Sub

  ''' <summary>
  ''' Passes the single key "17" for the "KontoZweck" lookup group to the shared lookup-list helper.
  ''' </summary>
  Private Sub P013_2_0577()
    AddDefaultLookupListEntries("KontoZweck", {"17"})
  End Sub

  ''' <summary>
  ''' Has no table or field guard, so the delete is attempted on every run of this step. Only rows
  ''' whose key is exactly '-' in the two named groups are selected. Other keys in those groups stay
  ''' untouched.
  ''' </summary>
  Private Sub P013_2_0579()

    'Workaround for Ownership in the old versions: removing the "-" entries.
    DataEngine.DeleteData_Patch(DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group IN ('Immo_Ownership', 'Immo_Status') AND LL_Key = '-'", Nothing, True, True).ToArray, "Patch 1.33.0574")

  End Sub

  ''' <summary>
  ''' Renames the label of immo field 8A803. The change is applied both to the Config_FL_Fieldmap
  ''' row and to the FieldMap entry already loaded in memory.
  ''' </summary>
  Private Sub P013_2_0580()
    'Change immo field 8A803 description
    If FieldMap.ContainsKey("8A803") Then
      ' The extra FL_FriendlyName condition limits the statement to the row that still carries
      ' that exact name. A row whose label was already changed to something else is not matched.
      ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Kaufpreis' WHERE FL_FieldID = '8A803' AND FL_FriendlyName = 'Kaufpreis'", True, -1, True)
      ' Sets the friendly name on the already loaded FieldMap entry. Code that reads FieldMap
      ' later in the same run sees "Preis" without the map being reloaded from the database.
      FieldMap.Item("8A803").FriendlyName = "Preis"
    End If
  End Sub

#End Region

End Class
