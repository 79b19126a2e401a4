' Registers the database and configuration upgrades for the risk, reporting, planning and lookup
' areas, each as a clPatchList entry. An entry pairs an ID with either a SQL string or a lambda,
' and some also carry a condition. Nothing runs while the list is built. The lambdas use the
' class's shared FieldMap, TableMap, ExecLayer, DBLayer and DataEngine, so each one sees the
' schema and configuration left by the patches that ran before it. Many entries depend on earlier
' ones, for example a field-map rename followed by the matching column rename, or a key renamed
' twice in two later patches.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools
Imports Newtonsoft.Json
Imports mimevel.crypto
Imports mimevel.Validator
Imports SI = mdTypes.clTypedStackItems

Partial Public Class clDBPatches

  ''' <summary>
  ''' Creates a new clPatchList on every call and fills it with AddPatch calls. The order of those
  ''' calls is the order in which the list receives the entries, and the list is returned at the
  ''' end.
  ''' </summary>
  Private Function GetPatchesAIF() As clPatchList
    Dim oPatches As clPatchList = New clPatchList

    ' Fills RU_StufenFaktor from the RN row with the same ID and owner, scaled by 100, so an
    ' RN_Faktor of 0.35 becomes 35. The IS NULL filter leaves rows that already have a factor
    ' untouched. The lambda passed as third argument reports whether RU_StufenID and RN_Faktor
    ' exist, because the UPDATE refers to both columns.
    oPatches.AddPatch(
      "4.01.0160_01",
      "UPDATE AIFM_RU_RisikoBewertung SET RU_StufenFaktor = (SELECT RN_Faktor * 100 FROM AIFM_RN_RisikoStufen WHERE RN_ID = RU_StufenID AND RN_Owner = RU_Owner) WHERE RU_StufenFaktor IS NULL",
      Function() CheckFieldExist(xtbl.RU.Table.SQLTableName, "RU_StufenID") AndAlso CheckFieldExist(xtbl.RN.Table.SQLTableName, "RN_Faktor"))

    ' Applies the same scaling to RU_WahrschFaktor from RW_Faktor, so 0.8 becomes 80. Rows with a
    ' non-NULL factor are again skipped.
    oPatches.AddPatch(
      "4.01.0160_02",
      "UPDATE AIFM_RU_RisikoBewertung SET RU_WahrschFaktor = (Select RW_Faktor * 100 FROM AIFM_RW_RisikoWahrscheinlichkeiten WHERE RW_ID = RU_WahrschID And RW_Owner = RU_Owner) WHERE RU_WahrschFaktor IS NULL",
      Function() CheckFieldExist(xtbl.RU.Table.SQLTableName, "RU_WahrschID") AndAlso CheckFieldExist(xtbl.RN.Table.SQLTableName, "RN_Faktor"))

    ' Patches 0160_03 to 0160_07 give the five RN levels the contiguous integer bands 0–20, 21–40,
    ' 41–60, 61–80 and 81–100. Patch 4.03.0254_04 later matches RU_StufenFaktor against these
    ' bands with BETWEEN, so a factor of 35 falls into RN_ID 2. A level whose RN_FaktorAb is
    ' already set keeps its band.
    oPatches.AddPatch(
      "4.01.0160_03",
      "UPDATE AIFM_RN_RisikoStufen SET RN_FaktorAb = 00, RN_FaktorBis = 20 WHERE RN_ID = 1 AND RN_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_04",
      "UPDATE AIFM_RN_RisikoStufen SET RN_FaktorAb = 21, RN_FaktorBis = 40 WHERE RN_ID = 2 AND RN_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_05",
      "UPDATE AIFM_RN_RisikoStufen SET RN_FaktorAb = 41, RN_FaktorBis = 60 WHERE RN_ID = 3 AND RN_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_06",
      "UPDATE AIFM_RN_RisikoStufen SET RN_FaktorAb = 61, RN_FaktorBis = 80 WHERE RN_ID = 4 AND RN_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_07",
      "UPDATE AIFM_RN_RisikoStufen SET RN_FaktorAb = 81, RN_FaktorBis =100 WHERE RN_ID = 5 AND RN_FaktorAb IS NULL")

    ' Writes the same five bands for the RW probability levels, keyed by RW_ID 1 to 5. Patch
    ' 4.03.0254_04 matches RU_WahrschFaktor against them, so a probability factor of 80 lands in
    ' RW_ID 4 (61–80).
    oPatches.AddPatch(
      "4.01.0160_08",
      "UPDATE AIFM_RW_RisikoWahrscheinlichkeiten SET RW_FaktorAb = 00, RW_FaktorBis = 20 WHERE RW_ID = 1 AND RW_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_09",
      "UPDATE AIFM_RW_RisikoWahrscheinlichkeiten SET RW_FaktorAb = 21, RW_FaktorBis = 40 WHERE RW_ID = 2 AND RW_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_10",
      "UPDATE AIFM_RW_RisikoWahrscheinlichkeiten SET RW_FaktorAb = 41, RW_FaktorBis = 60 WHERE RW_ID = 3 AND RW_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_11",
      "UPDATE AIFM_RW_RisikoWahrscheinlichkeiten SET RW_FaktorAb = 61, RW_FaktorBis = 80 WHERE RW_ID = 4 AND RW_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_12",
      "UPDATE AIFM_RW_RisikoWahrscheinlichkeiten SET RW_FaktorAb = 81, RW_FaktorBis =100 WHERE RW_ID = 5 AND RW_FaktorAb IS NULL")

    oPatches.AddPatch(
      "4.01.0160_13",
      "UPDATE AIFM_RW_RisikoWahrscheinlichkeiten SET RW_FaktorAb = 81, RW_FaktorBis =100 WHERE RW_ID = 5 AND RW_FaktorAb IS NULL")

    ' This patch and the next two call FieldMap.Item without a ContainsKey test, so they rely on
    ' the keys R7509, R7503 and R8815 being present in the field map. UpdateWithDefaults writes
    ' the entry through ExecLayer.
    oPatches.AddPatch("4.01.0160_24",
                      Sub()
                        FieldMap.Item("R7509").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.01.0160_25",
                      Sub()
                        FieldMap.Item("R7503").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.01.0160_26",
                      Sub()
                        FieldMap.Item("R8815").UpdateWithDefaults(ExecLayer)
                      End Sub)

    ' Drops View_RI_Risiko. The second string is a check query that returns the view's object ID,
    ' or 0 when OBJECT_ID finds no such object, which ties the drop to the view existing.
    oPatches.AddPatch(
      "4.01.0160_27",
      "DROP VIEW View_RI_Risiko",
      "SELECT IsNull(OBJECT_ID('View_RI_Risiko'), 0)")

    ' Uses the same drop-with-existence-query pair for View_RO_RisikoObjekte and, in the next
    ' patch, for View_OB_ObjektBeziehungen.
    oPatches.AddPatch(
      "4.01.0160_28",
      "DROP VIEW View_RO_RisikoObjekte",
      "SELECT IsNull(OBJECT_ID('View_RO_RisikoObjekte'), 0)")

    oPatches.AddPatch(
      "4.01.0160_29",
      "DROP VIEW View_OB_ObjektBeziehungen",
      "SELECT IsNull(OBJECT_ID('View_OB_ObjektBeziehungen'), 0)")


    ' R7509 is refreshed from its defaults a second time here, after 4.01.0160_24. The following
    ' patches refresh R7508, R8807, R7805 and R7806 the same way, also without a key test.
    oPatches.AddPatch("4.02.0198_07",
                      Sub()
                        FieldMap.Item("R7509").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.02.0198_08",
                      Sub()
                        FieldMap.Item("R7508").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.02.0198_10",
                      Sub()
                        FieldMap.Item("R8807").UpdateWithDefaults(ExecLayer)
                      End Sub)


    oPatches.AddPatch("4.02.0198_11",
                      Sub()
                        FieldMap.Item("R7805").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.02.0198_12",
                      Sub()
                        FieldMap.Item("R7806").UpdateWithDefaults(ExecLayer)
                      End Sub)

    ' The three 4.02.0199 patches replace AIFM_PL_Planunungen with AIFM_PL_Planungen in this
    ' order. First the Config_FL_Fieldmap rows change, then the physical table is renamed through
    ' DBLayer.RenameDbTable, and finally the cached TableMap entry changes.
    oPatches.AddPatch(
      "4.02.0199_01",
      "UPDATE Config_FL_Fieldmap SET FL_TableName='AIFM_PL_Planungen' WHERE FL_TableName='AIFM_PL_Planunungen'")

    oPatches.AddPatch(
      "4.02.0199_03",
      Sub() DBLayer.RenameDbTable("AIFM_PL_Planunungen", "AIFM_PL_Planungen"))

    ' Changes only the cached TableMap entry P0, which is why _01 updated Config_FL_Fieldmap
    ' separately. SQL that later code in the same run builds from this entry then names the
    ' renamed table.
    oPatches.AddPatch(
      "4.02.0199_04",
      Sub()
        Dim oTbl = TableMap("P0")
        oTbl.SQLTableName = "AIFM_PL_Planungen"
      End Sub)

    ' Adds default MeldungsEmpfaenger entries with the extra argument "BZSt". Later patches call
    ' the same list without a second argument.
    oPatches.AddPatch("4.02.0207_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MeldungsEmpfaenger, "BZSt")
                      End Sub)

    ' Matches on both LL_ID and the old key 'OTHER', so the update finds no row once it has been
    ' applied. This patch writes LL_Changed = -1, while the 4.02.0226 patches write 1.
    oPatches.AddPatch(
      "4.02.0208_01",
      "UPDATE crm_LL_LookupListen SET LL_Key='OTHR', LL_Changed=-1 WHERE LL_ID = 'V00005405' AND LL_Key='OTHER'")

    ' Patches 0226_01 to 0226_03 recode the three FatcaCrsKlassen entries from text keys to the
    ' numeric keys '1', '2' and '3'. Each entry is matched by ID, group and old key.
    oPatches.AddPatch(
      "4.02.0226_01",
      "UPDATE crm_LL_LookupListen SET LL_Key = '1', LL_Changed=1  where LL_ID='V0000AC01' and LL_Group='FatcaCrsKlassen' AND LL_Key='FE'")

    oPatches.AddPatch(
      "4.02.0226_02",
      "UPDATE crm_LL_LookupListen SET LL_Key = '2', LL_Changed=1  where LL_ID='V0000AC02' and LL_Group='FatcaCrsKlassen' AND LL_Key='NFE Aktiv' ")

    oPatches.AddPatch(
      "4.02.0226_03",
      "UPDATE crm_LL_LookupListen SET LL_Key = '3', LL_Changed=1  where LL_ID='V0000AC03' and LL_Group='FatcaCrsKlassen' AND LL_Key='NVE Passiv'")


    ' Refreshes every field of the ML, MK, MD and MI tables from its defaults by walking each
    ' table's Fields list in turn.
    oPatches.AddPatch("4.03.0241",
                      Sub()
                        For Each oTable In {xtbl.ML.Table, xtbl.MK.Table, xtbl.MD.Table, xtbl.MI.Table}
                          oTable.Fields.ForEach(Sub(fld As FieldMap.Entry) fld.UpdateWithDefaults(ExecLayer))
                        Next
                      End Sub)


    ' Removes field R8500 from the field map.
    oPatches.AddPatch(
      "4.03.0254_01",
      "DELETE FROM Config_FL_Fieldmap WHERE FL_FieldID = 'R8500'")


    ' Adds the RU_RisikoKlasse column only while the field map does not yet know R8815. Patches
    ' _02 to _04 form a sequence: create the column, refresh the R8815 field-map entry in _03,
    ' then fill the column in _04.
    oPatches.AddPatch("4.03.0254_02",
                      Sub()
                        If FieldMap.ContainsKey("R8815") Then Exit Sub
                        ExecLayer.Execute("ALTER TABLE dbo.AIFM_RU_RisikoBewertung ADD RU_RisikoKlasse INTEGER NULL")

                      End Sub)

    oPatches.AddPatch("4.03.0254_03",
                      Sub()
                        FieldMap.Item("R8815").UpdateWithDefaults(ExecLayer)

                      End Sub)

    ' Computes RU_RisikoKlasse for every row, since the statement has no outer WHERE. The class is
    ' 0 when RU_KeinRisiko is nonzero. Otherwise it is the first class whose threshold
    ' RN_Klasse1..4 is not below RW_ID, and 5 if none is. The subquery picks the RN band
    ' containing RU_StufenFaktor and the RW band containing RU_WahrschFaktor for the same owner.
    ' With thresholds 2, 3, 4 and 5 and RW_ID 3, the result is 2. A row with no matching bands
    ' gets NULL from the scalar subquery.
    oPatches.AddPatch(
      "4.03.0254_04",
      "UPDATE AIFM_RU_RisikoBewertung SET RU_RisikoKlasse = (SELECT CASE WHEN RU_KeinRisiko != 0 THEN 0 WHEN RW_ID<=RN_Klasse1 THEN 1 WHEN RW_ID<=RN_Klasse2 THEN 2 WHEN RW_ID<=RN_Klasse3 THEN 3 WHEN RW_ID<=RN_Klasse4 THEN 4 ELSE 5 END FROM AIFM_RN_RisikoStufen, AIFM_RW_RisikoWahrscheinlichkeiten WHERE RU_StufenFaktor BETWEEN RN_FaktorAb AND RN_FaktorBis AND RN_Owner = RU_Owner AND RU_WahrschFaktor BETWEEN RW_FaktorAb AND RW_FaktorBis AND RW_Owner = RU_Owner)")

    oPatches.AddPatch("4.03.0254_05",
                      Sub()
                        FieldMap.Item("R7503").UpdateWithDefaults(ExecLayer)

                      End Sub)


    oPatches.AddPatch("4.03.0254_06",
                      Sub()
                        FieldMap.Item("Q0005").UpdateWithDefaults(ExecLayer)

                      End Sub)


    ' Sets FL_Parameters to 'Informational' for four fields, replacing whatever parameter text
    ' they held. Patches 4.04.0288 and 4.05.0304_01 do the same for C66C6 and C6802.
    oPatches.AddPatch(
      "4.03.0273",
      "UPDATE Config_FL_Fieldmap  SET FL_Parameters = 'Informational' WHERE FL_FieldID IN ('C6804', 'C6805', 'C6806', 'C6807')")


    oPatches.AddPatch(
      "4.04.0288",
      "UPDATE Config_FL_Fieldmap  SET FL_Parameters = 'Informational' WHERE FL_FieldID IN ('C66C6')")


    ' Inserts a 'Meldung' event type with ES_Changed = 1 for each product row whose owner has
    ' none. The NOT IN subquery excludes owners that already carry that event type.
    oPatches.AddPatch(
      "4.04.0289",
      "INSERT INTO crm_ES_EreignisTypenVertrag(ES_EreignisTyp, ES_Owner, ES_Changed) SELECT ES_EreignisTyp = 'Meldung', ES_Owner = PR_Owner, ES_Changed = 1 FROM Agentur_PR_Produkte WHERE PR_Owner Not IN (SELECT ES_Owner FROM crm_ES_EreignisTypenVertrag WHERE ES_EreignisTyp = 'Meldung')")

    ' Clears the stored BbkAccountConfiguration value. Patch 4.07.0345_83 later copies this key's
    ' value into BbkInvVAccountConfiguration and deletes the key.
    oPatches.AddPatch("4.05.0289_01",
                      "UPDATE config_PM_Parameters SET PM_Value = NULL WHERE PM_Key = 'BbkAccountConfiguration'")

    ' The order of _02 and _03 matters. First every decimal field (FL_FieldType 6) of Q4 gets
    ' 'N2', then four of them are raised to 'N4'. Swapping the two patches would leave those four
    ' fields at N2.
    oPatches.AddPatch("4.05.0289_02",
                      "UPDATE Config_FL_Fieldmap SET FL_Format = 'N2' WHERE FL_TableID = 'Q4' AND FL_FieldType = 6")

    oPatches.AddPatch(
      "4.05.0289_03",
      "UPDATE Config_FL_Fieldmap SET FL_Format = 'N4' WHERE FL_TableID = 'Q4' AND FL_FieldType = 6 AND FL_FieldID IN ( 'Q4030', 'Q4033', 'Q4095', 'Q4102' )")

    ' Gives all decimal fields of table Q0 the 'N2' format, matching what _02 does for Q4.
    oPatches.AddPatch("4.05.0289_04",
                      "UPDATE Config_FL_Fieldmap SET FL_Format = 'N2' WHERE FL_TableID = 'Q0' AND FL_FieldType = 6")

    oPatches.AddPatch("4.05.0304_01",
                      "UPDATE Config_FL_Fieldmap SET FL_Parameters = 'Informational' WHERE FL_FieldID = 'C6802'")

    ' Touches only rights rows whose RS_Username is empty or NULL, so user-specific rows for
    ' fnStartUp keep their element.
    oPatches.AddPatch("4.05.0307",
                      "UPDATE Config_RS_Rights SET RS_Element = '§Funktion/ixbeRen starten' WHERE RS_Key = 'fnStartUp' AND (RS_Username ='' OR RS_Username IS null)")

    ' The 4.06.0307 patches move GS_AwsMeldenummer and PR_AwsMeldenummer to the ...BBkFirmenNr
    ' names. In each pair, the field-map row changes first and the physical column is renamed
    ' second, and the FL_FieldName written here must equal the new column name. Patches
    ' 4.06.0325_01 and _02 refresh both entries afterwards.
    oPatches.AddPatch("4.06.0307_01",
                      "UPDATE Config_FL_Fieldmap SET FL_FieldName = 'GS_BBkFirmenNr', FL_FriendlyName = 'Bundesbank Firmen-Nr'WHERE FL_TableID = '2A' AND FL_FieldID = '2A804'")

    oPatches.AddPatch("4.06.0307_02",
                      Sub()
                        ' DBLayer.RenameDbColumn renames the column in place, so the data stays in
                        ' the table under the name the field map already carries from _01.
                        DBLayer.RenameDbColumn("Agentur_GS_Gesellschaften", "GS_AwsMeldenummer", "GS_BBkFirmenNr")
                      End Sub)

    oPatches.AddPatch("4.06.0307_03",
                      "UPDATE Config_FL_Fieldmap SET FL_FieldName = 'PR_BBkFirmenNr', FL_FriendlyName = 'Bundesbank Firmen-Nr'WHERE FL_TableID = '21' AND FL_FieldID = '21897'")

    oPatches.AddPatch("4.06.0307_04",
                      Sub()
                        DBLayer.RenameDbColumn("Agentur_PR_Produkte", "PR_AwsMeldenummer", "PR_BBkFirmenNr")
                      End Sub)

    ' Each AddDefaultLookupListEntries call names one lookup list through a LookupListEntries
    ' member. Several lists are added again in later patches, MeldungsEmpfaenger alone five times
    ' after 4.02.0207_01.
    oPatches.AddPatch("4.06.0321_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.WiedervorlageErinnerungen)
                      End Sub)

    ' Stores a SQL expression in FL_Parameters for field P0500. The expression returns the newest
    ' BD_Modified among bookings whose booking key is the PP_IstKto of a plan post linked through
    ' PN_PlanAufbau to the current plan, limited to the owners of those posts. It refers to PL_ID
    ' and PL_Owner without a table name, so it can only be evaluated where those plan columns are
    ' in scope.
    oPatches.AddPatch(
      "4.06.0322_01",
      "UPDATE Config_FL_Fieldmap SET FL_Parameters = '(SELECT MAX( BD_Modified) FROM Fonds_BD_Buchungsdaten WHERE BD_BuchungsSchluessel IN (SELECT AIFM_PP_PlanPosten.PP_IstKto FROM AIFM_PP_PlanPosten LEFT JOIN AIFM_PN_PlanAufbau ON AIFM_PP_PlanPosten.PP_ID = AIFM_PN_PlanAufbau.PN_PlanPostenID AND AIFM_PP_PlanPosten.PP_Owner = AIFM_PN_PlanAufbau.PN_PlanPostenOwner WHERE ( ( AIFM_PN_PlanAufbau.PN_PlanID = PL_ID AND AIFM_PN_PlanAufbau.PN_Owner = PL_Owner ))) AND BD_Owner IN (SELECT AIFM_PP_PlanPosten.PP_Owner FROM AIFM_PP_PlanPosten LEFT JOIN AIFM_PN_PlanAufbau ON AIFM_PP_PlanPosten.PP_ID = AIFM_PN_PlanAufbau.PN_PlanPostenID AND AIFM_PP_PlanPosten.PP_Owner = AIFM_PN_PlanAufbau.PN_PlanPostenOwner WHERE ( ( AIFM_PN_PlanAufbau.PN_PlanID = PL_ID AND AIFM_PN_PlanAufbau.PN_Owner = PL_Owner ))))' WHERE FL_FieldID = 'P0500'")

    ' Clears P1819's parameters only while they still read 'Lookup,MeldungDatenQuelle'. That
    ' lookup's entries and group are deleted later, in 4.07.0345_85.
    oPatches.AddPatch(
      "4.06.0322_02",
      "UPDATE Config_FL_Fieldmap SET FL_Parameters = '' WHERE FL_FieldID = 'P1819' AND FL_Parameters = 'Lookup,MeldungDatenQuelle'")

    oPatches.AddPatch("4.06.0323_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.BerichtHauptgruppe)
                      End Sub)

    ' COALESCE maps NULL to '', so report groups with a NULL main group and those with an empty
    ' one both become 'Allgemein'.
    oPatches.AddPatch(
      "4.06.0323_02",
      "UPDATE Config_RG_ReportGroups SET RG_Changed=1, RG_MainGroup='Allgemein' WHERE COALESCE(RG_MainGroup,'')=''")

    ' Unlike the unguarded refreshes above, this one checks ContainsKey, so a database without
    ' R17P1 skips the refresh.
    oPatches.AddPatch("4.06.0323_03",
                      Sub()
                        If FieldMap.ContainsKey("R17P1") Then FieldMap.Item("R17P1").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.06.0323_04",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.BerechnungAnlass)
                      End Sub)

    ' In VB this line calls the DSN property's setter with its current value. Only the setter's
    ' side effects count, so the line must stay a property assignment.
    oPatches.AddPatch("4.06.0323_05",
                      Sub()
                        'special: nach änderung der DB-Struktur, um entsprechende Aktualisierungen (Typdefinitionen) durchzuführen
                        Settings.DSN = Settings.DSN
                      End Sub)

    ' Fills an empty PP_Currency with the BD_FWCurrency of the most recently created booking on
    ' the post's actual account (PP_IstKto, same owner). The ELSE branch writes non-empty
    ' currencies back unchanged. Posts with an empty PP_Typ or a type starting with 'Z' are
    ' excluded, and a post without any booking gets NULL.
    oPatches.AddPatch(
      "4.06.0325",
      "UPDATE AIFM_PP_PlanPosten SET PP_Currency = (CASE WHEN IsNull(PP_Currency, '') = '' THEN (SELECT TOP 1 BD_FWCurrency FROM Fonds_BD_Buchungsdaten WHERE BD_BuchungsSchluessel = PP_IstKto And BD_Owner = PP_Owner ORDER BY BD_Created DESC) Else PP_Currency End) WHERE IsNull(PP_Typ, '') <> '' And Not PP_Typ Like 'Z%'")

    ' Refreshes the entries 21897 and 2A804, whose field names and columns were changed in the
    ' 4.06.0307 patches.
    oPatches.AddPatch("4.06.0325_01",
                      Sub()
                        FieldMap.Item("21897").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.06.0325_02",
                      Sub()
                        FieldMap.Item("2A804").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.06.0325_03",
                      Sub()
                        FieldMap.Item("Q3835").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.06.0325_04",
                      Sub()
                        FieldMap.Item("21858").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.06.0325_05",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MeldungsEmpfaenger)
                      End Sub)

    ' Gives fourteen listed Q-fields the integer format 'N0' in Config_FL_Fieldmap, overriding the
    ' 'N2' written by 4.05.0289_04 for any Q0 decimal field among them.
    oPatches.AddPatch(
      "4.06.0325_06",
      "UPDATE Config_FL_Fieldmap SET FL_Format = 'N0' WHERE FL_FieldID IN ('Q3829', 'Q3828', 'Q5007', 'Q5004', 'Q4038', 'Q4048', 'Q4058', 'Q4059', 'Q4060', 'Q4062', 'Q4063', 'Q4065', 'Q4066', 'Q4106')")

    oPatches.AddPatch("4.06.0325_07",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.AWWirtschaftszweige)
                      End Sub)

    oPatches.AddPatch("4.06.0325_08",
                      Sub()
                        FieldMap.Item("2A801").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.06.0325_09",
                      Sub()
                        FieldMap.Item("Q4055").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.07.0323",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.EsmaFundStrategy)
                      End Sub)

    oPatches.AddPatch("4.07.0324",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.AbfragenHauptgruppe)
                      End Sub)

    ' Replaces the export path stored under PM_Key 'ExportPath' with the placeholder
    ' '%ExportPath%\' in DU_DocumentPath, DU_History and MK_Datei. Only values that start with
    ' that path are touched. ExecuteBatchedUpdates receives the table, the SET clause, the WHERE
    ' clause and 10000 as its last argument. With an ExportPath of 'D:\Export\', the value
    ' 'D:\Export\a.xml' becomes '%ExportPath%\a.xml'. REPLACE changes every occurrence inside a
    ' value, not just the leading one.
    oPatches.AddPatch("4.07.0344_01",
                      Sub()
                        ExecuteBatchedUpdates("Config_DU_DateiUebertragung",
                                              "DU_Changed=1, DU_DocumentPath = REPLACE(DU_DocumentPath,  " +
                                              "(SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath'),'%ExportPath%\')",
                                              "DU_DocumentPath LIKE ((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath')+'%')",
                                              10000)

                        ExecuteBatchedUpdates("Config_DU_DateiUebertragung",
                                              "DU_Changed=1, DU_History = REPLACE(DU_History,  " +
                                              "(SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath'),'%ExportPath%\')",
                                              "DU_History LIKE ((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath')+'%')",
                                              10000)

                        ExecuteBatchedUpdates("AIFM_MK_MeldungsKopf",
                                              "MK_Changed=1, MK_Datei = REPLACE(MK_Datei,  " +
                                              "(SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath'),'%ExportPath%\')",
                                              "MK_Datei LIKE ((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath')+'%')",
                                              10000)

                      End Sub)

    ' Interpolates clReporting.BBk_InvV into the SET clause for headers whose recipient is 'BBk'.
    ' Patch 0344_03 renames the matching lookup key to 'BBk_InvV', keeping the headers and the
    ' MeldungsEmpfaenger list in step.
    oPatches.AddPatch("4.07.0344_02",
                      Sub()
                        ExecuteBatchedUpdates("AIFM_MK_MeldungsKopf",
                                              $"MK_Changed=1, MK_Empfaenger = '{clReporting.BBk_InvV}'",
                                              "MK_Empfaenger = 'BBk'",
                                              10000)

                      End Sub)

    oPatches.AddPatch("4.07.0344_03",
                      Sub()
                        ' The interpolated string spans several lines, and its line breaks become
                        ' whitespace inside the SQL text.
                        Dim SQL As String = $"UPDATE crm_LL_LookupListen
SET LL_Key = 'BBk_InvV'
WHERE LL_Group = 'MeldungsEmpfaenger' AND LL_Key = 'BBk'"


                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' Moves the BBk report forms in Config_CF_CustomForms to InvV names. Each statement changes
    ' CF_ID and, where needed, replaces class names or embedded references inside CF_XML. The
    ' later XML replacements select the new IDs 'MeldungInvV_AssetDaten' and
    ' 'Main_MeldungenBbkInvV', so they only match rows after the renaming statements above them
    ' have run.
    oPatches.AddPatch("4.07.0344_04",
                      Sub()
                        Dim SQL As String

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_Kopfdaten', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_Kopfdaten'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_Bestandteile', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_Bestandteile'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_InvV_Assets', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_Asssets'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungInvV_AssetDaten', CF_XML = REPLACE(CF_XML, 'Public Class MeldungBbk','Public Class MeldungInvV')
WHERE CF_ID = 'MeldungBbk_AssetDaten'"
                        ExecLayer.Execute(SQL, True)

                        ' The doubled quotes in the VB literal become single double-quote
                        ' characters in the SQL, so REPLACE searches CF_XML for
                        ' CustomForm="MeldungBbk_Assets".
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, 'CustomForm=""MeldungBbk_Assets""','CustomForm=""MeldungInvV_Assets""')
WHERE CF_ID = 'MeldungInvV_AssetDaten'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_ID = 'Main_MeldungenBbkInvV'
WHERE CF_ID = 'Main_MeldungenBbk'"

                        ExecLayer.Execute(SQL, True)
                        ' Tab and form names are stored HTML-escaped inside CF_XML
                        ' (&lt;Name&gt;...&lt;/Name&gt;), so the search and replacement strings
                        ' carry the escaped form as well. An unescaped pattern would match
                        ' nothing.
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMainMeldungenBbk&lt;/Name&gt;','&lt;Name&gt;TabMainMeldungenInvV&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'"

                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMeldungBbkKopfdaten&lt;/Name&gt;','&lt;Name&gt;TabMeldungInvVKopfdaten&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'"

                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;CustomForm&gt;MeldungBbk_Kopfdaten&lt;/CustomForm&gt;','&lt;CustomForm&gt;MeldungInvV_Kopfdaten&lt;/CustomForm&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'"

                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMeldungBbkBestandteile&lt;/Name&gt;','&lt;Name&gt;TabMeldungInvVBestandteile&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;CustomForm&gt;MeldungBbk_Bestandteile&lt;/CustomForm&gt;','&lt;CustomForm&gt;MeldungInvV_Bestandteile&lt;/CustomForm&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'"

                        ExecLayer.Execute(SQL, True)

                        ' Changes the overview form's static filter on Q3815 from 'BBk' to
                        ' 'BBk_InvV', the recipient value written to MK_Empfaenger by 0344_02.
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;StaticFilter&gt;Q3815,BBk&lt;/StaticFilter&gt;','&lt;StaticFilter&gt;Q3815,BBk_InvV&lt;/StaticFilter&gt;')
WHERE CF_ID = 'Main_MeldungenBbkInvV'"

                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' Renames the form MeldungEsma_AIF to MeldungAIFMD_AIF, including its class name. It then
    ' rewrites the tab name and the CustomForm reference inside Main_MeldungenEsma, whose own
    ' CF_ID stays unchanged.
    oPatches.AddPatch("4.07.0345_01",
                      Sub()
                        Dim SQL As String

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_ID = 'MeldungAIFMD_AIF', CF_XML = REPLACE(CF_XML, 'Public Class MeldungEsma_AIF','Public Class MeldungAIFMD_AIF')
WHERE CF_ID = 'MeldungEsma_AIF'"

                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;Name&gt;TabMeldungAIF&lt;/Name&gt;','&lt;Name&gt;TabMeldungAIFMD&lt;/Name&gt;')
WHERE CF_ID = 'Main_MeldungenEsma'"

                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_XML = REPLACE(CF_XML, '&lt;CustomForm&gt;MeldungEsma_AIF&lt;/CustomForm&gt;','&lt;CustomForm&gt;MeldungAIFMD_AIF&lt;/CustomForm&gt;')
WHERE CF_ID = 'Main_MeldungenEsma'"

                        ExecLayer.Execute(SQL, True)
                      End Sub)

    ' Moves the report type EsmaAIF to AIFMD in MT, in the plans' type column, in plan names and
    ' in MA structure rows, using batches with limit 10000. The PL_Name update selects names
    ' starting with 'EsmaAIF' via LIKE, but REPLACE changes every occurrence within such a name.
    oPatches.AddPatch("4.07.0345_02",
                      Sub()
                        ExecuteBatchedUpdates("UPDATE AIFM_MT_MeldungsTypen",
                                              "MT_ID = 'AIFMD'",
                                              "MT_ID = 'EsmaAIF'",
                                              10000)

                        ExecuteBatchedUpdates("AIFM_PL_Planungen",
                                              "PL_Changed=1, PL_MeldungsTyp = 'AIFMD'",
                                              "PL_MeldungsTyp = 'EsmaAIF'",
                                              10000)

                        ExecuteBatchedUpdates("AIFM_PL_Planungen",
                                              "PL_Changed = 1, PL_Name = Replace(PL_Name, 'EsmaAIF', 'AIFMD')",
                                              "PL_Name Like 'EsmaAIF%' ",
                                              10000)

                        ExecuteBatchedUpdates("AIFM_MA_MeldungsAufbau",
                                              "MA_Changed=1, MA_Typ = 'AIFMD'",
                                              "MA_Typ = 'EsmaAIF'",
                                              10000)


                      End Sub)

    ' Renames BBk10390 and BBk10391 to InvV_10390 and InvV_10391. The MA rows, PL types and PL
    ' names change first. The MT rows change last, where the name, the deadline MT_Frist = 5 and
    ' the recipient 'BBk_InvV' are also set.
    oPatches.AddPatch("4.07.0345_03",
                      Sub()
                        Dim SQL As String


                        SQL = $"UPDATE AIFM_MA_MeldungsAufbau
SET MA_Changed = 1, MA_Typ = 'InvV_10390' 
WHERE MA_Typ = 'BBk10390' "
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE AIFM_MA_MeldungsAufbau
SET MA_Changed = 1, MA_Typ = 'InvV_10391' 
WHERE MA_Typ = 'BBk10391' "
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_MeldungsTyp = 'InvV_10390' 
WHERE PL_MeldungsTyp = 'BBk10390' "
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_MeldungsTyp = 'InvV_10391' 
WHERE PL_MeldungsTyp = 'BBk10391' "
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_Name = Replace(PL_Name, 'BBk10390', 'InvV_10390') 
WHERE PL_Name Like 'BBk10390%' "
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE AIFM_PL_Planungen
SET PL_Changed = 1, PL_Name = Replace(PL_Name, 'BBk10391', 'InvV_10391')
WHERE PL_Name Like 'BBk10391%' "
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE AIFM_MT_MeldungsTypen SET MT_Changed = 1, MT_ID = 'InvV_10390', MT_Name = 'Bundesbank - Statistik für Investmentvermögen - 10390', MT_Frist = 5, MT_Empfaenger = 'BBk_InvV' WHERE MT_ID = 'BBk10390'"
                        ExecLayer.Execute(SQL, True)


                        SQL = $"UPDATE AIFM_MT_MeldungsTypen SET MT_Changed = 1, MT_ID = 'InvV_10391', MT_Name = 'Bundesbank - Statistik für Investmentvermögen - 10391', MT_Frist = 5, MT_Empfaenger = 'BBk_InvV' WHERE MT_ID = 'BBk10391'"
                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' For each former Esma lookup group, the entries are first moved into the matching AIFMD group
    ' by renaming LL_Group, and then that group's defaults are added. The existing entries
    ' therefore already sit in the new group when the defaults arrive.
    oPatches.AddPatch("4.07.0345_04",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAssetType' WHERE LL_Group = 'EsmaAssetType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAssetType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetType' WHERE LL_Group = 'EsmaSubAssetType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDSubAssetType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFundStrategy' WHERE LL_Group = 'EsmaFundStrategy'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDFundStrategy)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIFM' WHERE LL_Group = 'EsmaGroupAIFM'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDGroupAIFM)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIF' WHERE LL_Group = 'EsmaGroupAIF'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDGroupAIF)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifReportCode' WHERE LL_Group = 'EsmaAifReportCode'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAifReportCode)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifType' WHERE LL_Group = 'EsmaAifType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAifType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDChangeQuarter' WHERE LL_Group = 'EsmaChangeQuarter'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDChangeQuarter)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentChange' WHERE LL_Group = 'EsmaContentChange'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDContentChange)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentType' WHERE LL_Group = 'EsmaContentType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDContentType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifContentType' WHERE LL_Group = 'EsmaAifContentType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAifContentType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDDerivativeType' WHERE LL_Group = 'EsmaDerivativeType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDDerivativeType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFillingType' WHERE LL_Group = 'EsmaFillingType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDFillingType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFrequencyChange' WHERE LL_Group = 'EsmaFrequencyChange'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDFrequencyChange)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInstrumentCode' WHERE LL_Group = 'EsmaInstrumentCode'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDInstrumentCode)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInvestorGroupType' WHERE LL_Group = 'EsmaInvestorGroupType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDInvestorGroupType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDLetzteMeldung' WHERE LL_Group = 'EsmaLetzteMeldung'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDLetzteMeldung)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMacroAssetType' WHERE LL_Group = 'EsmaMacroAssetType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDMacroAssetType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMarktTyp' WHERE LL_Group = 'EsmaMarktTyp'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDMarktTyp)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMasterFeederStatus' WHERE LL_Group = 'EsmaMasterFeederStatus'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDMasterFeederStatus)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPeriodType' WHERE LL_Group = 'EsmaPeriodType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPeriodType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionSizeType' WHERE LL_Group = 'EsmaPositionSizeType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPositionSizeType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionType' WHERE LL_Group = 'EsmaPositionType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPositionType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPutCall' WHERE LL_Group = 'EsmaPutCall'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPutCall)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_10' WHERE LL_Group = 'EsmaRanking1_10'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDRanking1_10)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_3' WHERE LL_Group = 'EsmaRanking1_3'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDRanking1_3)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_5' WHERE LL_Group = 'EsmaRanking1_5'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDRanking1_5)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRedempPeriod' WHERE LL_Group = 'EsmaRedempPeriod'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDRedempPeriod)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportCode' WHERE LL_Group = 'EsmaReportCode'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDReportCode)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportFlag' WHERE LL_Group = 'EsmaReportFlag'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDReportFlag)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRiskMeasureType' WHERE LL_Group = 'EsmaRiskMeasureType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDRiskMeasureType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDTransactionType' WHERE LL_Group = 'EsmaTransactionType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDTransactionType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDVarCalcType' WHERE LL_Group = 'EsmaVarCalcType'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDVarCalcType)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWaehrungen3Stellen' WHERE LL_Group = 'EsmaWaehrungen3Stellen'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDWaehrungen3Stellen)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWechselkursArt' WHERE LL_Group = 'EsmaWechselkursArt'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDWechselkursArt)

                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetTurnover' WHERE LL_Group = 'EsmaSubAssetTurnover'"
                        ExecLayer.Execute(SQL, True)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDSubAssetTurnover)

                        ' Once all entries are moved, reads the old Esma group rows from
                        ' crm_LG_LookupGruppen and removes them through DeleteData_Patch, tagged
                        ' with the patch name. The IN list must name the same groups as the
                        ' renames above.
                        Dim dt = DataEngine.GetDataTableFromQuery(
                          "SELECT *
From crm_LG_LookupGruppen
Where LG_Group In ('EsmaAssetType', 'EsmaSubAssetType', 'EsmaFundStrategy', 'EsmaGroupAIFM', 'EsmaGroupAIF', 'EsmaAifReportCode', 'EsmaAifType', 'EsmaChangeQuarter', 'EsmaContentChange', 'EsmaContentType', 'EsmaAifContentType', 'EsmaDerivativeType', 'EsmaFillingType', 'EsmaFrequencyChange', 'EsmaInstrumentCode', 'EsmaInvestorGroupType', 'EsmaLetzteMeldung', 'EsmaMacroAssetType', 'EsmaMarktTyp', 'EsmaMasterFeederStatus', 'EsmaPeriodType', 'EsmaPositionSizeType', 'EsmaPositionType', 'EsmaPutCall', 'EsmaRanking1_10', 'EsmaRanking1_3', 'EsmaRanking1_5', 'EsmaRedempPeriod', 'EsmaReportCode', 'EsmaReportFlag', 'EsmaRiskMeasureType', 'EsmaTransactionType', 'EsmaVarCalcType', 'EsmaWaehrungen3Stellen', 'EsmaWechselkursArt', 'EsmaSubAssetTurnover')",
                          True, Nothing, -1).Rows

                        ' Wraps each DataRow in a clRowData, because DeleteData_Patch takes an
                        ' array of those. Cast(Of Object) is needed because DataRowCollection is
                        ' not generically typed.
                        Dim oRows = dt.Cast(Of Object)().Select(Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()
                        DataEngine.DeleteData_Patch(oRows, "Patch 4.07.0345_04")

                      End Sub)

    ' The column renames in _06, _08 and _10 each come before the patch (_07, _09, _11) that
    ' points FL_FieldName at the new column and refreshes the entry. Those follow-up patches act
    ' only when their field ID exists in FieldMap.
    oPatches.AddPatch("4.07.0345_06",
                      Sub()
                        DBLayer.RenameDbColumn("Agentur_PR_Produkte", "PR_EsmaFondsStrategie", "PR_AIFMDFondsStrategie")

                      End Sub)

    oPatches.AddPatch("4.07.0345_07",
                      Sub()
                        ' Writes the new column name into Config_FL_Fieldmap and then refreshes
                        ' the cached entry 21886. The refresh follows the SQL update so that the
                        ' entry works with the renamed column.
                        If FieldMap.ContainsKey("21886") Then
                          ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'PR_AIFMDFondsStrategie' WHERE FL_FieldID = '21886'")
                          FieldMap.Item("21886").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_08",
                      Sub()
                        DBLayer.RenameDbColumn("AIFM_AZ_Assets", "AZ_EsmaAssetType", "AZ_AIFMDAssetType")

                      End Sub)

    oPatches.AddPatch("4.07.0345_09",
                      Sub()
                        If FieldMap.ContainsKey("P7806") Then
                          ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'AZ_AIFMDAssetType' WHERE FL_FieldID = 'P7806'")
                          FieldMap.Item("P7806").UpdateWithDefaults(ExecLayer)
                        End If

                      End Sub)

    oPatches.AddPatch("4.07.0345_10",
                      Sub()
                        DBLayer.RenameDbColumn("AIFM_AZ_Assets", "AZ_EsmaSubAssetType", "AZ_AIFMDSubAssetType")

                      End Sub)

    oPatches.AddPatch("4.07.0345_11",
                      Sub()
                        If FieldMap.ContainsKey("P7807") Then
                          ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'AZ_AIFMDSubAssetType' WHERE FL_FieldID = 'P7807'")
                          FieldMap.Item("P7807").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    ' Patches 0345_12 to 0345_73 each refresh one Q-field from its defaults. Each first checks
    ' that the key exists, so a field absent from the field map is skipped instead of looked up.
    oPatches.AddPatch("4.07.0345_12",
                      Sub()
                        If FieldMap.ContainsKey("Q0001") Then
                          FieldMap.Item("Q0001").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_13",
                      Sub()
                        If FieldMap.ContainsKey("Q0004") Then
                          FieldMap.Item("Q0004").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_14",
                      Sub()
                        If FieldMap.ContainsKey("Q0006") Then
                          FieldMap.Item("Q0006").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_15",
                      Sub()
                        If FieldMap.ContainsKey("Q0007") Then
                          FieldMap.Item("Q0007").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_16",
                      Sub()
                        If FieldMap.ContainsKey("Q0008") Then
                          FieldMap.Item("Q0008").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_17",
                      Sub()
                        If FieldMap.ContainsKey("Q0010") Then
                          FieldMap.Item("Q0010").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_18",
                      Sub()
                        If FieldMap.ContainsKey("Q0015") Then
                          FieldMap.Item("Q0015").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_19",
                      Sub()
                        If FieldMap.ContainsKey("Q0017") Then
                          FieldMap.Item("Q0017").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_20",
                      Sub()
                        If FieldMap.ContainsKey("Q0019") Then
                          FieldMap.Item("Q0019").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_21",
                      Sub()
                        If FieldMap.ContainsKey("Q0025") Then
                          FieldMap.Item("Q0025").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_22",
                      Sub()
                        If FieldMap.ContainsKey("Q0044") Then
                          FieldMap.Item("Q0044").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_23",
                      Sub()
                        If FieldMap.ContainsKey("Q0078") Then
                          FieldMap.Item("Q0078").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_24",
                      Sub()
                        If FieldMap.ContainsKey("Q3816") Then
                          FieldMap.Item("Q3816").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_25",
                      Sub()
                        If FieldMap.ContainsKey("Q3817") Then
                          FieldMap.Item("Q3817").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_26",
                      Sub()
                        If FieldMap.ContainsKey("Q3818") Then
                          FieldMap.Item("Q3818").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_27",
                      Sub()
                        If FieldMap.ContainsKey("Q3819") Then
                          FieldMap.Item("Q3819").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_28",
                      Sub()
                        If FieldMap.ContainsKey("Q3820") Then
                          FieldMap.Item("Q3820").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_29",
                      Sub()
                        If FieldMap.ContainsKey("Q3821") Then
                          FieldMap.Item("Q3821").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_30",
                      Sub()
                        If FieldMap.ContainsKey("Q3822") Then
                          FieldMap.Item("Q3822").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_31",
                      Sub()
                        If FieldMap.ContainsKey("Q3823") Then
                          FieldMap.Item("Q3823").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_32",
                      Sub()
                        If FieldMap.ContainsKey("Q3824") Then
                          FieldMap.Item("Q3824").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_33",
                      Sub()
                        If FieldMap.ContainsKey("Q3825") Then
                          FieldMap.Item("Q3825").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_34",
                      Sub()
                        If FieldMap.ContainsKey("Q3826") Then
                          FieldMap.Item("Q3826").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_35",
                      Sub()
                        If FieldMap.ContainsKey("Q3827") Then
                          FieldMap.Item("Q3827").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_36",
                      Sub()
                        If FieldMap.ContainsKey("Q3828") Then
                          FieldMap.Item("Q3828").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_37",
                      Sub()
                        If FieldMap.ContainsKey("Q3829") Then
                          FieldMap.Item("Q3829").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_38",
                      Sub()
                        If FieldMap.ContainsKey("Q3830") Then
                          FieldMap.Item("Q3830").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_39",
                      Sub()
                        If FieldMap.ContainsKey("Q3831") Then
                          FieldMap.Item("Q3831").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_40",
                      Sub()
                        If FieldMap.ContainsKey("Q3832") Then
                          FieldMap.Item("Q3832").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_41",
                      Sub()
                        If FieldMap.ContainsKey("Q3833") Then
                          FieldMap.Item("Q3833").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_42",
                      Sub()
                        If FieldMap.ContainsKey("Q4016") Then
                          FieldMap.Item("Q4016").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_43",
                      Sub()
                        If FieldMap.ContainsKey("Q4020") Then
                          FieldMap.Item("Q4020").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_44",
                      Sub()
                        If FieldMap.ContainsKey("Q4021") Then
                          FieldMap.Item("Q4021").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_45",
                      Sub()
                        If FieldMap.ContainsKey("Q4022") Then
                          FieldMap.Item("Q4022").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_46",
                      Sub()
                        If FieldMap.ContainsKey("Q4027") Then
                          FieldMap.Item("Q4027").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_47",
                      Sub()
                        If FieldMap.ContainsKey("Q4028") Then
                          FieldMap.Item("Q4028").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_48",
                      Sub()
                        If FieldMap.ContainsKey("Q4031") Then
                          FieldMap.Item("Q4031").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_49",
                      Sub()
                        If FieldMap.ContainsKey("Q4034") Then
                          FieldMap.Item("Q4034").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_50",
                      Sub()
                        If FieldMap.ContainsKey("Q4035") Then
                          FieldMap.Item("Q4035").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_51",
                      Sub()
                        If FieldMap.ContainsKey("Q4036") Then
                          FieldMap.Item("Q4036").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_52",
                      Sub()
                        If FieldMap.ContainsKey("Q4037") Then
                          FieldMap.Item("Q4037").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_53",
                      Sub()
                        If FieldMap.ContainsKey("Q4043") Then
                          FieldMap.Item("Q4043").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_54",
                      Sub()
                        If FieldMap.ContainsKey("Q4044") Then
                          FieldMap.Item("Q4044").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_55",
                      Sub()
                        If FieldMap.ContainsKey("Q4045") Then
                          FieldMap.Item("Q4045").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_56",
                      Sub()
                        If FieldMap.ContainsKey("Q4053") Then
                          FieldMap.Item("Q4053").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_57",
                      Sub()
                        If FieldMap.ContainsKey("Q4054") Then
                          FieldMap.Item("Q4054").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_58",
                      Sub()
                        If FieldMap.ContainsKey("Q4057") Then
                          FieldMap.Item("Q4057").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_59",
                      Sub()
                        If FieldMap.ContainsKey("Q4060") Then
                          FieldMap.Item("Q4060").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_60",
                      Sub()
                        If FieldMap.ContainsKey("Q4064") Then
                          FieldMap.Item("Q4064").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_61",
                      Sub()
                        If FieldMap.ContainsKey("Q4070") Then
                          FieldMap.Item("Q4070").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_62",
                      Sub()
                        If FieldMap.ContainsKey("Q4073") Then
                          FieldMap.Item("Q4073").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_63",
                      Sub()
                        If FieldMap.ContainsKey("Q4082") Then
                          FieldMap.Item("Q4082").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_64",
                      Sub()
                        If FieldMap.ContainsKey("Q4084") Then
                          FieldMap.Item("Q4084").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_65",
                      Sub()
                        If FieldMap.ContainsKey("Q4090") Then
                          FieldMap.Item("Q4090").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_66",
                      Sub()
                        If FieldMap.ContainsKey("Q4096") Then
                          FieldMap.Item("Q4096").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_67",
                      Sub()
                        If FieldMap.ContainsKey("Q4101") Then
                          FieldMap.Item("Q4101").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_68",
                      Sub()
                        If FieldMap.ContainsKey("Q4800") Then
                          FieldMap.Item("Q4800").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_69",
                      Sub()
                        If FieldMap.ContainsKey("Q5001") Then
                          FieldMap.Item("Q5001").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_70",
                      Sub()
                        If FieldMap.ContainsKey("Q5002") Then
                          FieldMap.Item("Q5002").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_71",
                      Sub()
                        If FieldMap.ContainsKey("Q5005") Then
                          FieldMap.Item("Q5005").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.07.0345_72",
                      Sub()
                        If FieldMap.ContainsKey("Q5006") Then
                          FieldMap.Item("Q5006").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_73",
                      Sub()
                        If FieldMap.ContainsKey("Q5800") Then
                          FieldMap.Item("Q5800").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    ' Renames the Esma start right to fnStartAIFMD with a new menu text. Patch 0345_86 renames
    ' this key again to fnStartDalmeRiaAIFMD, so it depends on this patch having run first.
    oPatches.AddPatch("4.07.0345_74",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartAIFMD', RS_Element= '§Meldewesen AIFMD starten' WHERE RS_Key = 'fnStartEsma'"
                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' The query adds a computed CF_Angepasst column: 0 when CF_XML contains 'version value=', 1
    ' otherwise. The rows are then split on the boolean of field 91500. Rows where it is false are
    ' deleted, and rows where it is true are kept and listed for the user.
    oPatches.AddPatch("4.07.0345_75",
                      Sub()
                        'Alle Oberflächen betroffen, die auf diese Custom-Forms verweisen
                        Dim dtCF = DataEngine.GetDataTableFromQuery(
                          "SELECT *, CF_Angepasst= (/*CF_Angepasst*/ (CASE WHEN CF_XML LIKE '%version value=%' THEN 0 ELSE 1 END))
From Config_CF_CustomForms
WHERE CF_ID IN ('MeldungEsma_AIFM','MeldungEsma_AIF','MeldungEsma_Bestandteile','MeldungEsma_Kopfdaten','MeldungEsma_F014','MeldungEsma_F034','MeldungEsma_F042','MeldungEsma_F045','MeldungEsma_F058','MeldungEsma_F064','MeldungEsma_F094','MeldungEsma_F103','MeldungEsma_F114','MeldungEsma_F121','MeldungEsma_F125','MeldungEsma_F128','MeldungEsma_F131','MeldungEsma_F138','MeldungEsma_F160','MeldungEsma_F166','MeldungEsma_F173','MeldungEsma_F208','MeldungEsma_F290','MeldungEsma_F296','MeldungEsma_M026','MeldungEsma_M030')",
                          True, Nothing, -1)

                        ' Each DataRow is wrapped in a new clRowData twice, once in the filter and
                        ' once in the projection. The two filters are exact complements, so each
                        ' selected row ends up in exactly one of oRows and oRows1.
                        Dim oRows = dtCF.Rows.Cast(Of Object)().Where(
                          Function(dr As Object) Not New clRowData(DirectCast(dr, DataRow)).FieldData("91500").ValueBoolean).Select(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()

                        Dim oRows1 = dtCF.Rows.Cast(Of Object)().Where(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow)).FieldData("91500").ValueBoolean).Select(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()

                        DataEngine.DeleteData_Patch(oRows, "Patch 4.07.0345_75")

                        ' Builds a CRLF-separated key list, so two kept forms A and B give "A",
                        ' CRLF, "B", CRLF. The message is shown only when at least one form was
                        ' kept.
                        Dim oText As String = ""

                        For Each row In oRows1
                          oText &= row.Key & vbCrLf
                        Next
                        If oRows1.Length > 0 Then ShowInfo(Nothing, _T(""), _T(""), _TF("Folgende Oberflächen sind betroffen: " & vbCrLf & "{0}", oText))

                      End Sub)

    oPatches.AddPatch("4.07.0345_76",
                      Sub()
                        If FieldMap.ContainsKey("B0838") Then
                          FieldMap.Item("B0838").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_77",
                      Sub()
                        If FieldMap.ContainsKey("P1814") Then
                          FieldMap.Item("P1814").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_78",
                      Sub()
                        If FieldMap.ContainsKey("P1815") Then
                          FieldMap.Item("P1815").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_79",
                      Sub()
                        If FieldMap.ContainsKey("P1816") Then
                          FieldMap.Item("P1816").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_80",
                      Sub()
                        If FieldMap.ContainsKey("P1817") Then
                          FieldMap.Item("P1817").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.07.0345_81",
                      Sub()
                        If FieldMap.ContainsKey("P7805") Then FieldMap.Item("P7805").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.07.0345_82",
                      Sub()
                        If FieldMap.ContainsKey("P7809") Then FieldMap.Item("P7809").UpdateWithDefaults(ExecLayer)
                      End Sub)

    ' Copies the old account configuration into BbkInvVAccountConfiguration and only then deletes
    ' the old parameter row. Reversing the two steps would copy NULL. If the old key is missing,
    ' the scalar subquery also sets the new value to NULL.
    oPatches.AddPatch("4.07.0345_83",
                      Sub()
                        Dim SQL As String

                        SQL = $"UPDATE config_PM_Parameters SET PM_Changed = 1, PM_Value = (SELECT PM_Value FROM Config_PM_Parameters WHERE PM_Key = 'BbkAccountConfiguration') WHERE PM_Key = 'BbkInvVAccountConfiguration'"
                        ExecLayer.Execute(SQL, True)
                        ' Reads the row through GetRowDataList so it can be removed with
                        ' DeleteData_Patch under this patch's tag instead of a plain DELETE.
                        Dim oRows = DataEngine.GetRowDataList($"SELECT * FROM Config_PM_Parameters WHERE PM_Key = 'BbkAccountConfiguration'", Nothing, True)
                        DataEngine.DeleteData_Patch(oRows.ToArray(), "Patch 4.07.0345_83")

                      End Sub)

    ' Repeats the split-and-delete of 4.07.0345_75 for the planning, AW, CRS and overview forms
    ' listed in the IN clause.
    oPatches.AddPatch("4.07.0345_84",
                      Sub()
                        'Alle Oberflächen betroffen, die auf diese Custom-Forms verweisen
                        Dim dtCF = DataEngine.GetDataTableFromQuery(
                          "SELECT *, CF_Angepasst= (/*CF_Angepasst*/ (CASE WHEN CF_XML LIKE '%version value=%' THEN 0 ELSE 1 END))
From Config_CF_CustomForms
WHERE CF_ID IN ('MeldungPlan_Allgemein', 'MeldungPlan_Aufbau', 'MeldungAW_Kopfdaten', 'MeldungAW_Fehl', 'MeldungAW_Details', 'MeldungAW_Bestandteile', 'MeldungAW_Abgang', 'Main_MeldungenBbk', 'Main_Meldungen_Typen', 'Meldung_Werte', 'MeldungDetailCrs_Adresse', 'MeldungDetailCrs_AdresseBevollmaechtigte', 'MeldungDetailCrs_AdresseKontoinhaber', 'MeldungDetailCrs_Bestandteile', 'MeldungDetailCrs_Kopfdaten', 'MeldungPlan_AufbauAIFMD')",
                          True, Nothing, -1)

                        Dim oRows = dtCF.Rows.Cast(Of Object)().Where(
                          Function(dr As Object) Not New clRowData(DirectCast(dr, DataRow)).FieldData("91500").ValueBoolean).Select(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()
                        Dim oRows1 = dtCF.Rows.Cast(Of Object)().Where(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow)).FieldData("91500").ValueBoolean).Select(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()


                        DataEngine.DeleteData_Patch(oRows, "Patch 4.07.0345_84")

                        Dim oText As String = ""

                        For Each row In oRows1
                          oText &= row.Key & vbCrLf
                        Next

                        If oRows1.Length > 0 Then ShowInfo(Nothing, _T(""), _T(""), _TF("Folgende Oberflächen sind betroffen: " & vbCrLf & "{0}", oText))

                      End Sub)

    ' Removes the MeldungDatenQuelle lookup entries first and the group row second. In both steps,
    ' rows whose 91500 flag is true are kept.
    oPatches.AddPatch("4.07.0345_85",
                      Sub()
                        Dim dt = DataEngine.GetDataTableFromQuery(
                          "SELECT *
From crm_LL_LookupListen
WHERE LL_Group = 'MeldungDatenQuelle'", True, Nothing, -1)

                        Dim oRows = dt.Rows.Cast(Of Object)().Where(
                          Function(dr As Object) Not New clRowData(DirectCast(dr, DataRow)).FieldData("91500").ValueBoolean).Select(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()

                        DataEngine.DeleteData_Patch(oRows, "Patch 4.07.0345_85")

                        Dim dtEntry = DataEngine.GetDataTableFromQuery(
                          "SELECT *
From crm_LG_LookupGruppen
WHERE LG_Group = 'MeldungDatenQuelle'", True, Nothing, -1)

                        Dim oRowsEntry = dtEntry.Rows.Cast(Of Object)().Where(
                          Function(dr As Object) Not New clRowData(DirectCast(dr, DataRow)).FieldData("91500").ValueBoolean).Select(
                          Function(dr As Object) New clRowData(DirectCast(dr, DataRow))).ToArray()

                        DataEngine.DeleteData_Patch(oRowsEntry, "Patch 4.07.0345_85")


                      End Sub)

    ' Renames the start rights to the DalmeRia prefix, which turns fnStartAIFMD from 4.07.0345_74
    ' into fnStartDalmeRiaAIFMD. The last two statements split that key by RS_Username. Rows
    ' without a user get the menu text, and user-specific rows get an empty RS_Element.
    ' IsNull(RS_Username,'') treats NULL and '' alike.
    oPatches.AddPatch("4.07.0345_86",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaRisikomanagement' WHERE RS_Key = 'fnStartRisikomanagement'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaMeldewesen' WHERE RS_Key = 'fnStartMeldewesen'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaINVV' WHERE RS_Key = 'fnStartBundesbankINVV'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAWS' WHERE RS_Key = 'fnStartBundesbankAWS'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaZBS' WHERE RS_Key = 'fnStartBundesbankZBS'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAIFMD' WHERE RS_Key = 'fnStartAIFMD'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaCRS' WHERE RS_Key = 'fnStartCRS'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaPortfoliomanagement' WHERE RS_Key = 'fnStartPortfoliomanagement'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaLiquiditaetsmanagement' WHERE RS_Key = 'fnStartLiquiditaetsmanagement'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '§Meldewesen AIFMD starten' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') = ''"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') != ''"
                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' Recipient values change over several patches. Here headers go from 'BZSt' to 'BzSt', and _02
    ' does the same for lookup entry V00003E03. Later, 4.09.0399_10 maps 'BZSt' headers to
    ' 'BZSt_CRS', and 4.20.0526 maps 'BZSt_CRS' to 'CRS_DE'. Whether 'BzSt' and 'BZSt' compare as
    ' equal depends on the database collation.
    oPatches.AddPatch("4.08.0356_01",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = 'BzSt', MK_Changed = 1 WHERE MK_Empfaenger = 'BZSt'"
                        ExecLayer.Execute(SQL, True)

                      End Sub)

    oPatches.AddPatch("4.08.0356_02",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Key = 'BzSt', LL_Caption = 'BzSt', LL_Changed = 1 WHERE LL_ID = 'V00003E03'"
                        ExecLayer.Execute(SQL, True)
                      End Sub)
    ' Changes only the caption of entry V00005B04, so the key that data refers to stays the same.
    oPatches.AddPatch("4.08.0357",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Caption = 'Collective Investment Undertakings', LL_Changed = 1 WHERE LL_ID = 'V00005B04'"
                        ExecLayer.Execute(SQL, True)
                      End Sub)

    oPatches.AddPatch("4.08.0358_01",
                      Sub()
                        If FieldMap.ContainsKey("Q4061") Then
                          FieldMap.Item("Q4061").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.08.0358_02",
                      Sub()
                        If FieldMap.ContainsKey("Q4107") Then
                          FieldMap.Item("Q4107").UpdateWithDefaults(ExecLayer)
                        End If

                      End Sub)

    ' Loads the default entries for enOwnerVertrieb. For each row of table Q2, it copies field
    ' Q2804 into MT_Description of the report type with the same key, but only where the
    ' description is NULL or empty. Single quotes are doubled in both literals, so Fund's becomes
    ' Fund''s.
    oPatches.AddPatch("4.08.0360_01",
                      Sub()
                        For Each oEntry In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
                          For Each oRow In oEntry.Rows
                            If oRow.TableID = "Q2" Then
                              ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen SET MT_Description = '" & Replace(oRow.FieldData("Q2804").ValueString, "'", "''") & "', MT_Changed = 1 WHERE MT_ID = '" & Replace(oRow.Key, "'", "''") & "' AND IsNull(MT_Description,'') = ''", True)
                            End If
                          Next
                        Next
                      End Sub)


    ' Adds the defaults again for twenty AIFMD lists that 4.07.0345_04 had renamed and filled.
    oPatches.AddPatch("4.08.0360_02",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAssetType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDSubAssetType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDFundStrategy)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDContentType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAifContentType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPeriodType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDReportCode)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDMarktTyp)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDAifType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPositionSizeType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDRedempPeriod)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDInstrumentCode)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDDerivativeType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPutCall)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDPositionType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDMacroAssetType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDTransactionType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDInvestorGroupType)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDWaehrungen3Stellen)
                        AddDefaultLookupListEntries(LookupListEntries.AIFMDSubAssetTurnover)
                      End Sub)

    oPatches.AddPatch("4.08.0360_03",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.ZBSBelegarten)
                      End Sub)

    oPatches.AddPatch("4.08.0360_04",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MeldungsEmpfaenger)
                      End Sub)


    ' The N prefix makes the literals Unicode strings. MT_Empfaenger 'BZSt' for CRS is later
    ' changed to 'BZSt_CRS' by 4.09.0399_11 and to 'CRS' by 4.20.0527.
    oPatches.AddPatch("4.08.0360_05",
                      Sub()
                        ExecLayer.Execute($"UPDATE AIFM_MT_MeldungsTypen SET MT_Name = N'BZSt - Common Reporting Standard' , MT_Empfaenger = N'BZSt', MT_Changed = 1 WHERE MT_ID = N'CRS'", True)
                      End Sub)



    oPatches.AddPatch("4.09.0393_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.PostenDatenQuelle)
                      End Sub)


    oPatches.AddPatch("4.09.0397_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MandatorTypes)
                        AddDefaultLookupListEntries(LookupListEntries.AgreementStatus)
                        AddDefaultLookupListEntries(LookupListEntries.AgreementTypes)
                        AddDefaultLookupListEntries(LookupListEntries.TimeseriesType)
                      End Sub)

    ' Each of the three refreshes has its own key test, so one missing field does not stop the
    ' others.
    oPatches.AddPatch("4.09.0397_02",
                      Sub()
                        If FieldMap.ContainsKey("I2811") Then FieldMap.Item("I2811").UpdateWithDefaults(ExecLayer)
                        If FieldMap.ContainsKey("I3809") Then FieldMap.Item("I3809").UpdateWithDefaults(ExecLayer)
                        If FieldMap.ContainsKey("I0801") Then FieldMap.Item("I0801").UpdateWithDefaults(ExecLayer)
                      End Sub)

    oPatches.AddPatch("4.09.0397_03",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.PostenDatenQuelle)
                      End Sub)

    ' Left-pads PG_Sort to three characters when field P6803 is mapped. The value '7' becomes
    ' '0007' and RIGHT keeps '007', while '12' gives '012'. The LEN filter leaves values of three
    ' or more characters alone.
    oPatches.AddPatch("4.09.0398_01",
                      Sub()
                        If FieldMap.ContainsKey("P6803") Then ExecLayer.Execute("UPDATE AIFM_PG_PostenKennzahlen SET PG_Sort = RIGHT('000' + PG_Sort,3) WHERE LEN(PG_Sort) <= 2")
                      End Sub)


    oPatches.AddPatch("4.09.0399_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.TimeseriesReason)
                      End Sub)

    oPatches.AddPatch("4.09.0399_02",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.ZBSKennzeichen)
                      End Sub)

    ' Sets RI_RisikoKategorieID by following the risk's base risk (RB) to its category (RK),
    ' matching owners at each step. Because of the LEFT JOIN and the missing WHERE, every risk row
    ' is updated, and a risk without a base risk or category gets NULL.
    oPatches.AddPatch("4.09.0399_04",
                      Sub()
                        ExecLayer.Execute(
                          "UPDATE AIFM_RI_Risiko
SET RI_RisikoKategorieID = Risiko.RISIKOKATEGORIE
FROM AIFM_RI_Risiko
Left Join(
	SELECT  RISIKOKATEGORIE = RK_ID , ID = RI_ID, Owner = RI_Owner
	FROM AIFM_RI_Risiko 
	INNER JOIN AIFM_RB_RisikoBasis ON RB_ID = RI_BasisRisikoID AND RB_Owner = RI_Owner
	INNER JOIN AIFM_RK_RisikoKategorien ON RK_ID = RB_KategorieID AND RK_Owner = RB_Owner
) AS Risiko ON AIFM_RI_Risiko.RI_ID = Risiko.ID AND AIFM_RI_Risiko.RI_Owner = Risiko.Owner")
                      End Sub)

    ' Drops View_RI_Risiko a second time, with the same existence query as 4.01.0160_27, after
    ' 0399_04 has changed the risk categories.
    oPatches.AddPatch(
      "4.09.0399_05",
      "DROP VIEW View_RI_Risiko",
      "SELECT IsNull(OBJECT_ID('View_RI_Risiko'), 0)")

    oPatches.AddPatch("4.09.0399_06",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.FatcaFiFilerCategory)
                      End Sub)

    oPatches.AddPatch("4.09.0399_07",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.FatcaSponsorFilerCategory)
                      End Sub)

    oPatches.AddPatch("4.09.0399_08",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.FatcaAcctHolderType)
                      End Sub)


    oPatches.AddPatch("4.09.0399_09",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MeldungsEmpfaenger)
                      End Sub)

    ' Moves BZSt headers to 'BZSt_CRS'. Patch 0399_11 does the same for the CRS report type, and
    ' 4.10.0460_04 renames the lookup key, so headers, type and lookup end up matching.
    oPatches.AddPatch("4.09.0399_10",
                      Sub()
                        ExecLayer.Execute($"UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = 'BZSt_CRS', MK_Changed = 1 WHERE MK_Empfaenger = 'BZSt'", True)

                      End Sub)

    oPatches.AddPatch("4.09.0399_11",
                      Sub()
                        ExecLayer.Execute($"UPDATE AIFM_MT_MeldungsTypen SET MT_Empfaenger = 'BZSt_CRS', MT_Changed = 1 WHERE MT_ID = 'CRS'", True)

                      End Sub)

    oPatches.AddPatch("4.09.0402_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MandatorCategories)
                      End Sub)
    ' Resets LG_Flags to 0 for the six groups filled in 4.09.0397_01, 4.09.0399_01 and
    ' 4.09.0402_01.
    oPatches.AddPatch("4.10.0458_01",
                      Sub()
                        ExecLayer.Execute(
                          "UPDATE crm_LG_LookupGruppen SET LG_Flags = 0, LG_Changed = 1 WHERE LG_Group IN  ('MandatorTypes','MandatorCategories','AgreementStatus','AgreementTypes','TimeseriesType','TimeseriesReason')",
                          True)

                      End Sub)

    ' Requires table R1 to be mapped. If AIFM_RA_RisikoAuswirkungen still holds rows, ShowInfo is
    ' called and the seven fields stay. Otherwise they are removed from the field map inside the
    ' object returned by BeginAlterTables, which the Using block disposes after the last delete.
    oPatches.AddPatch("4.10.0458_02",
                      Sub()
                        If Not TableMap.ContainsKey("R1") Then Exit Sub
                        If MakeInt(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM AIFM_RA_RisikoAuswirkungen", Nothing, -1, True)) <> 0 Then
                          ShowInfo(Nothing, _T(""), _T(""), Nothing)
                        Else
                          Using oTr = DataEngine.BeginAlterTables()
                            oTr.DeleteFieldMapField("R16R7")
                            oTr.DeleteFieldMapField("R16P1")
                            oTr.DeleteFieldMapField("R17P1")
                            oTr.DeleteFieldMapField("R1800")
                            oTr.DeleteFieldMapField("R1801")
                            oTr.DeleteFieldMapField("R1802")
                            oTr.DeleteFieldMapField("R1803")
                          End Using
                        End If

                      End Sub)

    ' Renames group key F208_F209 to F208-F209 in the lookup entry and in the MI and MD data rows.
    ' The defaults are added afterwards, so an entry under the old key is not left next to them.
    oPatches.AddPatch("4.10.0459_01",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE crm_LL_LookupListen SET LL_Key = 'F208-F209', LL_Caption = 'F208-F209', LL_Changed = 1 WHERE LL_Key = 'F208_F209' AND LL_Group = 'AIFMDGroupAIF'"

                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE AIFM_MI_MeldungsKopfDetails SET MI_Group = 'F208-F209', MI_Changed = 1 WHERE MI_Group = 'F208_F209'"

                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE AIFM_MD_MeldungsDetails SET MD_Group = 'F208-F209', MD_Changed = 1 WHERE MD_Group = 'F208_F209'"

                        ExecLayer.Execute(SQL, True)

                        AddDefaultLookupListEntries(LookupListEntries.AIFMDGroupAIF)

                      End Sub)

    oPatches.AddPatch("4.10.0459_02",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MeldungsEmpfaenger)
                      End Sub)

    oPatches.AddPatch("4.10.0460_01",
                      Sub()
                        If FieldMap.ContainsKey("Q0182") Then
                          FieldMap.Item("Q0182").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)

    ' Changes the format on the cached entry and writes it with Update instead of
    ' UpdateWithDefaults. Patch _03 does the same for Q4072 with 'N2'.
    oPatches.AddPatch("4.10.0460_02",
                      Sub()
                        If FieldMap.ContainsKey("Q4001") Then
                          FieldMap.Item("Q4001").FieldFormat = "N0"
                          FieldMap.Item("Q4001").Update(ExecLayer)
                        End If
                      End Sub)

    oPatches.AddPatch("4.10.0460_03",
                      Sub()
                        If FieldMap.ContainsKey("Q4072") Then
                          FieldMap.Item("Q4072").FieldFormat = "N2"
                          FieldMap.Item("Q4072").Update(ExecLayer)
                        End If
                      End Sub)

    ' Renames the lookup key to 'BZSt_CRS' while the caption stays 'BZSt', matching the headers
    ' and the type changed in 4.09.0399_10 and _11.
    oPatches.AddPatch("4.10.0460_04",
                      Sub()
                        ExecLayer.Execute($"UPDATE crm_LL_LookupListen SET LL_Key = 'BZSt_CRS', LL_Caption = 'BZSt', LL_Changed = 1 WHERE LL_Key = 'BZSt' AND LL_Group = 'MeldungsEmpfaenger'", True)
                      End Sub)


    ' Renames the recipient 'ESMA' to 'ESMA_DE' in report headers, marking each row as changed.
    oPatches.AddPatch("4.12.0510_01",
                      Sub()
                        ExecLayer.Execute($"UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = 'ESMA_DE', MK_Changed = 1 WHERE MK_Empfaenger = 'ESMA'", True)
                      End Sub)

    ' Makes the current database UID from Settings.DBProps the owner of every row in the
    ' timeseries structure table, since the statement has no WHERE.
    oPatches.AddPatch("4.12.0511_01",
                      Sub()
                        ExecLayer.Execute("UPDATE AIFM_TU_TimeseriesStructure SET TU_Owner = '" & Settings.DBProps.UID.Value & "', TU_Changed = 1", True)
                      End Sub)

#Region "Patch 4.12.0512_01"
    ' Copies the impact fields of each RA risk into a new S3 row. The row is keyed by counter
    ' S3000, takes the risk's owner and gets the status enPreparedForAdding. Fields R1698, R16I2
    ' and R1804–R1809 go to S3698, S36I2 and S3800–S3805.
    oPatches.AddPatch("4.12.0512_01",
                      Sub()
                        'Zum Zeitpunkt des Patches gab es nur 1 Auswirkung, das vereinfacht die Migration da es immer auf 1 mappt
                        Try
                          If Not TableMap.ContainsKey("R1") Then Exit Sub

                          Dim oRiskWithoutImpact As New List(Of clRowData)
                          Dim oSql As New clSQLQueryNew(xtbl.RA.Table, enSqlFlags.None)

                          For Each oRisk In DataEngine.GetRowDataList(oSql.GetSQL(), Nothing)
                            Dim oImpact = New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "S3000"), oRisk.Owner, "S3"))
                            oImpact.Status = clRowData.enRowStatus.enPreparedForAdding

                            oImpact.SetFieldData("S3698", oRisk.FieldData("R1698"))
                            oImpact.SetFieldData("S36I2", oRisk.FieldData("R16I2"))
                            oImpact.SetFieldData("S3800", oRisk.FieldData("R1804"))
                            oImpact.SetFieldData("S3801", oRisk.FieldData("R1805"))
                            oImpact.SetFieldData("S3802", oRisk.FieldData("R1806"))
                            oImpact.SetFieldData("S3803", oRisk.FieldData("R1807"))
                            oImpact.SetFieldData("S3804", oRisk.FieldData("R1808"))
                            oImpact.SetFieldData("S3805", oRisk.FieldData("R1809"))
                            oRiskWithoutImpact.Add(oImpact)
                          Next
                          ' Adds all collected rows in one call. Because the Catch swallows any
                          ' exception, a failure before this line adds nothing and the patch still
                          ' returns normally.
                          DataEngine.AddNewData_NoLog(oRiskWithoutImpact.ToArray(), True, "Patch 4.12.0512_01")
                        Catch ex As Exception
                          SilentlyIgnoreException(ex)
                        End Try
                      End Sub)
#End Region

    oPatches.AddPatch("4.12.0512_02",
    Sub()
      AddDefaultLookupListEntries(LookupListEntries.LimitType)
    End Sub)

    oPatches.AddPatch("4.12.0512_03",
    Sub()
      AddDefaultLookupListEntries(LookupListEntries.LimitVarianceMethod)
    End Sub)


    ' Starts the ZBS-to-AWZEL move. Header recipients 'BBk_ZBS' get clReporting.BBk_AWZEL, and the
    ' following patches change the lookup key, custom forms, parameters, report type, plans,
    ' resubmissions and structure rows.
    oPatches.AddPatch("4.12.0514_01",
                      Sub()
                        ExecuteBatchedUpdates("AIFM_MK_MeldungsKopf",
                                              $"MK_Changed=1, MK_Empfaenger = '{clReporting.BBk_AWZEL}'",
                                              "MK_Empfaenger = 'BBk_ZBS'",
                                              10000)

                      End Sub)

    oPatches.AddPatch("4.12.0514_02",
                      Sub()
                        Dim SQL As String = $"UPDATE crm_LL_LookupListen
SET LL_Key = 'BBk_AWZEL'
WHERE LL_Group = 'MeldungsEmpfaenger' AND LL_Key = 'BBk_ZBS'"

                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' Renames each ZBS form to its AWZEL ID, including the class name in CF_XML. The follow-up
    ' replacements select the new ID, so they run after the rename in each block. Lookup
    ' references such as ZBSKennzeichen and ZBSBelegarten are pointed at the AWZEL groups.
    oPatches.AddPatch("4.12.0514_03",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_ID = 'MeldungAWZEL_Werte', CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_Werte','Public Class MeldungAWZEL_Werte')
WHERE CF_ID = 'MeldungZBS_Werte'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'lookup,ZBSKennzeichen', 'lookup,AWZELKennzeichen')
WHERE CF_ID = 'MeldungAWZEL_Werte'"
                        ExecLayer.Execute(SQL, True)

                        ' Inside the SQL literal, ''ZBSBelegarten'' stands for 'ZBSBelegarten', so
                        ' REPLACE looks for the form code text LL_Group = 'ZBSBelegarten'.
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'LL_Group = ''ZBSBelegarten''', 'LL_Group = ''AWZELBelegarten''')
WHERE CF_ID = 'MeldungAWZEL_Werte'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_ID = 'MeldungAWZEL_PlanAufbau', CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_PlanAufbau','Public Class MeldungAWZEL_PlanAufbau')
WHERE CF_ID = 'MeldungZBS_PlanAufbau'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'MeldungZBS_Werte', 'MeldungAWZEL_Werte')
WHERE CF_ID = 'MeldungAWZEL_PlanAufbau'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, '&quot;ZBSBelegarten&quot;', '&quot;AWZELBelegarten&quot;')
WHERE CF_ID = 'MeldungAWZEL_PlanAufbau'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_ID = 'MeldungAWZEL_PlanAllgemein', CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_PlanAllgemein','Public Class MeldungAWZEL_PlanAllgemein')
WHERE CF_ID = 'MeldungZBS_PlanAllgemein'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_ID = 'MeldungAWZEL_Kopfdaten', CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_Kopfdaten','Public Class MeldungAWZEL_Kopfdaten')
WHERE CF_ID = 'MeldungZBS_Kopfdaten'"
                        ExecLayer.Execute(SQL, True)

                        ' Replaces the fixed BBk_ZBS inbox folder in the Kopfdaten form code with
                        ' a path expression that uses clReporting.BBk_AWZEL. The doubled quotes
                        ' become single double quotes in the stored code.
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'Dim oArchiveFilePath As String = FixPath(vb.Settings.DBProps.ExportPath.Value) & ""\Inbox\BBk_ZBS\""','Dim oArchiveFilePath As String = FixPath(vb.Settings.DBProps.ExportPath.Value) & ""\Inbox\"" & clReporting.BBk_AWZEL & "" \ ""')
WHERE CF_ID = 'MeldungAWZEL_Kopfdaten'"
                        ExecLayer.Execute(SQL, True)
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_ID = 'MeldungAWZEL_Bestandteile', CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_Bestandteile','Public Class MeldungAWZEL_Bestandteile')
WHERE CF_ID = 'MeldungZBS_Bestandteile'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'P06Q2,ZBS', 'P06Q2,AWZEL')
WHERE CF_ID = 'MeldungAWZEL_Bestandteile'"
                        ExecLayer.Execute(SQL, True)
                      End Sub)

    ' Renames Main_MeldungenBbkZBS to Main_MeldungenBbkAWZEL and then rewrites the new row's
    ' CF_XML: the recipient filter on Q3815, the type filter on Q2000, the form prefix
    ' MeldungZBS_, and the tab and ribbon names.
    oPatches.AddPatch("4.12.0514_04",
                      Sub()
                        Dim SQL As String
                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_ID = 'Main_MeldungenBbkAWZEL', CF_XML = REPLACE(CF_XML, 'TabMeldungAWZEL','TabMeldungZBS')
WHERE CF_ID = 'Main_MeldungenBbkZBS'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'Q3815,BBk_ZBS','Q3815,BBk_AWZEL')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)


                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'TabMeldungZBS','TabMeldungAWZEL')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)


                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'MeldungZBS_','MeldungAWZEL_')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'TabMeldungZBSVDefinition','TabMeldungAWZELDefinition')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'Q2000,ZBS','Q2000,AWZEL')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)

                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'ribTabMainMeldungZBSDefinition','ribTabMainMeldungAWZELDefinition')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)


                        SQL = $"UPDATE Config_CF_CustomForms
SET CF_Changed = 1, CF_XML = REPLACE(CF_XML, 'ribTabMainMeldungZBS','ribTabMainMeldungAWZEL')
WHERE CF_ID = 'Main_MeldungenBbkAWZEL'"
                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' Copies the value of BbkZBSAccountConfiguration into BbkAWZELAccountConfiguration. Unlike
    ' 4.07.0345_83, the old parameter row is kept.
    oPatches.AddPatch("4.12.0514_05",
                      Sub()
                        Dim SQL As String = $"UPDATE config_PM_Parameters
SET PM_Changed = 1, PM_Value = (SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'BbkZBSAccountConfiguration')
WHERE PM_Key = 'BbkAWZELAccountConfiguration'"
                        ExecLayer.Execute(SQL, True)

                      End Sub)

    ' Renames report type ZBS to AWZEL with the recipient 'BBk_AWZEL'. The condition passed after
    ' the lambda is the negation of MakeBool applied to the number of rows that already carry
    ' MT_ID 'AWZEL'.
    oPatches.AddPatch("4.12.0514_06",
                      Sub()
                        ExecLayer.Execute(
                          $"UPDATE AIFM_MT_MeldungsTypen 
SET MT_Changed = 1, MT_ID = 'AWZEL', MT_Empfaenger = 'BBk_AWZEL'
WHERE MT_ID = 'ZBS'", True)

                      End Sub,
                      Function() Not MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM AIFM_MT_MeldungsTypen WHERE MT_ID = 'AWZEL'")))

    oPatches.AddPatch("4.12.0514_07",
                      Sub()
                        ExecLayer.Execute(
                          $"UPDATE AIFM_PL_Planungen 
SET PL_Changed = 1, PL_MeldungsTyp = 'AWZEL'
WHERE PL_MeldungsTyp = 'ZBS'", True)

                      End Sub)
    ' Changes only resubmissions that point at table Q2, so a 'ZBS' target ID in another table is
    ' left alone.
    oPatches.AddPatch("4.12.0514_08",
                      Sub()
                        ExecLayer.Execute(
                          $"UPDATE crm_WV_Wiedervorlage 
SET WV_Changed = 1, WV_TargetID = 'AWZEL'
WHERE WV_TargetID = 'ZBS' AND WV_TargetTable = 'Q2'", True)

                      End Sub)

    oPatches.AddPatch("4.12.0514_09",
                      Sub()
                        ExecLayer.Execute(
                          $"UPDATE AIFM_MA_MeldungsAufbau 
SET MA_Changed = 1, MA_Typ = 'AWZEL'
WHERE MA_Typ = 'ZBS'", True)
                      End Sub)
    ' Requires table P7 to be mapped. For each AZ asset, BeautifyName of P7800 gives the key of a
    ' new H0 row, passed as both first and second identifier argument. The row is prepared only if
    ' CheckUniqueID accepts it, and otherwise an info entry is logged. All new rows are added
    ' together after the loop.
    oPatches.AddPatch("4.12.0516",
                      Sub()
                        Try
                          If Not TableMap.ContainsKey("P7") Then Exit Sub

                          Dim oSql As New clSQLQueryNew(xtbl.AZ.Table, enSqlFlags.None)
                          Dim oRows As New List(Of clRowData)
                          For Each oAsset In DataEngine.GetRowDataList(oSql.GetSQL(), Nothing)
                            Dim sAsset = BeautifyName(oAsset.FieldData("P7800").ValueString)
                            Dim oIdentifier = New clRowIdentifier(sAsset, sAsset, "H0")
                            If DataEngine.CheckUniqueID(oIdentifier) Then
                              Dim oRow = New clRowData(oIdentifier)
                              oRow.Status = clRowData.enRowStatus.enPreparedForAdding

                              oRow.SetFieldData("H0801", oAsset.FieldData("P7800").ValueString)
                              oRow.SetFieldData("H0824", oAsset.FieldData("P7804").ValueString)
                              oRow.SetFieldData("H0823", oAsset.FieldData("P7805").ValueString)
                              oRow.SetFieldData("H0822", oAsset.FieldData("P7809").ValueString)
                              oRows.Add(oRow)
                            Else
                              LogInfo("clDBPatches.InfoAssetUmstellung", "Patch-Info", "Asset " & oAsset.FieldData("P7800").ValueString & " konnte nicht automatisch umgestellt werden.")
                            End If

                            ' Runs whether or not the H0 row could be created. It points PP rows
                            ' whose P16P7 column holds the asset key at sAsset through P16H0.
                            ' Column names come from RealFieldName, and quotes are doubled in both
                            ' literals. If an exception stops the loop, updates already executed
                            ' stay while no H0 rows are added.
                            Dim sql As String = "UPDATE " & xtbl.PP.Table.SQLTableName & " SET " & FieldMap.Item("P16H0").RealFieldName & " = '" & Replace(sAsset, "'", "''") & "' , PP_Changed = 1 WHERE " & FieldMap.Item("P16P7").RealFieldName & " = '" & Replace(oAsset.Key, "'", "''") & "'"
                            ExecLayer.Execute(sql, True)

                          Next
                          DataEngine.AddNewData_NoLog(oRows.ToArray(), True, "Patch_4.12.0516")
                        Catch ex As Exception
                          SilentlyIgnoreException(ex)
                        End Try

                      End Sub)

    ' Rewrites the Q1802 value for the structure row '052_GRUNDSTUECKE_BEBAUT' of InvV_10391, but
    ' only while it still holds '0004,P1608,P7805'. The new value refers to H0823, which 4.12.0516
    ' filled from P7805.
    oPatches.AddPatch("4.12.0519",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1802").RealFieldName & "= '60004,P1608,H0823', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '052_GRUNDSTUECKE_BEBAUT' AND " & FieldMap.Item("Q1802").RealFieldName & " = '0004,P1608,P7805' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391'"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)

    ' Patches 4.19.0515_01 to _07 set the Q1808 code for seven InvV_10391 positions, each
    ' identified by Q1800 and Q16P5. Only rows where Q1808 is NULL are filled, so
    ' '200_FONDSVERMOEGEN' gets '700000200' once, and a value already present is kept.
    oPatches.AddPatch("4.19.0515_01",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000200', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '200_FONDSVERMOEGEN' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'FONDSVERMOEGEN' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)
    oPatches.AddPatch("4.19.0515_02",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000201', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '201_UMLAUF' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'UMLAUF' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)
    oPatches.AddPatch("4.19.0515_03",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000202', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '202_AUSGABE' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'AUSGABE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)
    oPatches.AddPatch("4.19.0515_04",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000203', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '203_RUECKNAHME' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'RUECKNAHME' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)
    oPatches.AddPatch("4.19.0515_05",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000205', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '205_MITTELZUFLUESSE' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'MITTELZUFLUESSE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)
    oPatches.AddPatch("4.19.0515_06",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000206', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '206_MITTELABFLUESSE/SONSTIGE' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'MITTELABFLUESSE/SONSTIGE' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)
    oPatches.AddPatch("4.19.0515_07",
                      Sub()
                        If TableMap.ContainsKey("Q1") Then
                          Dim sql As String = "UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000208', MA_Changed = 1 WHERE " & FieldMap.Item("Q1800").RealFieldName & " = '208_ERTRAGSAUSSCHUETTUNG' AND " & FieldMap.Item("Q16P5").RealFieldName & " = 'ERTRAGSAUSSCHUETTUNG' AND " & FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)

    ' Replaces the currency code 'KAD' with 'CAD' in Q0017, and _09 does the same in Q3830. Each
    ' patch requires its table to be mapped, and the column names come from the field map.
    oPatches.AddPatch("4.19.0515_08",
                      Sub()
                        If TableMap.ContainsKey("Q0") Then
                          Dim sql As String = "UPDATE " & xtbl.ML.Table.SQLTableName & " SET " & FieldMap.Item("Q0017").RealFieldName & "= 'CAD', ML_Changed = 1 WHERE " & FieldMap.Item("Q0017").RealFieldName & " = 'KAD'"
                          ExecLayer.Execute(sql, True)
                        End If

                      End Sub)
    oPatches.AddPatch("4.19.0515_09",
                      Sub()
                        If TableMap.ContainsKey("Q3") Then
                          Dim sql As String = "UPDATE " & xtbl.MK.Table.SQLTableName & " SET " & FieldMap.Item("Q3830").RealFieldName & "= 'CAD', MK_Changed = 1 WHERE " & FieldMap.Item("Q3830").RealFieldName & " = 'KAD'"
                          ExecLayer.Execute(sql, True)
                        End If
                      End Sub)

    oPatches.AddPatch("4.19.0525",
    Sub()
      AddDefaultLookupListEntries(LookupListEntries.AUSWIFormulare)
    End Sub)

    ' Moves 'BZSt_CRS' headers to 'CRS_DE' and, in the next patch, the type recipient to 'CRS',
    ' continuing the renames from 4.09.0399_10 and _11.
    oPatches.AddPatch("4.20.0526",
                      $"UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = 'CRS_DE', MK_Changed = 1 WHERE MK_Empfaenger = 'BZSt_CRS'")

    oPatches.AddPatch("4.20.0527",
                      $"UPDATE AIFM_MT_MeldungsTypen SET MT_Empfaenger = 'CRS', MT_Changed = 1 WHERE MT_Empfaenger = 'BZSt_CRS'")

    oPatches.AddPatch("4.21.0534_01",
                      Sub()
                        If FieldMap.ContainsKey("C6808") Then FieldMap.Item("C6808").UpdateWithDefaults(ExecLayer)

                      End Sub)

    ' Requires table R8 to be mapped. It first copies RU_Ende into a missing RU_Approved, then
    ' sets RU_ApprovedBy to the patch name where an approval exists but no approver does. The
    ' second step must follow the first so that approvals derived a moment earlier also get an
    ' approver. The SQL Server branch tests with IsNull(...,'') and the Postgres branch with IS
    ' NULL, and each statement runs only when its field is mapped.
    oPatches.AddPatch("4.22.0534_02",
                      Sub()
                        If Not TableMap.ContainsKey("R8") Then Exit Sub


                        If DBLayer.SQLServer Then
                          If FieldMap.ContainsKey("R8910") Then
                            ExecLayer.Execute($"UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1,  RU_Approved = RU_Ende WHERE IsNull(RU_Approved, '') = '' AND IsNull(RU_Ende, '') <> ''", True)
                          End If

                          If FieldMap.ContainsKey("R8911") Then
                            ExecLayer.Execute($"UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1, RU_ApprovedBy = 'Patch 4.22.0534_02' WHERE IsNull(RU_ApprovedBy, '') = '' AND IsNull(RU_Approved, '') <> ''", True)
                          End If

                        ElseIf DBLayer.Postgres Then
                          If FieldMap.ContainsKey("R8910") Then
                            ExecLayer.Execute($"UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1,  RU_Approved = RU_Ende WHERE RU_Approved IS Null AND RU_Ende IS NOT Null", True)
                          End If

                          If FieldMap.ContainsKey("R8911") Then
                            ExecLayer.Execute($"UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1, RU_ApprovedBy = 'Patch 4.22.0534_02' WHERE IsNull(RU_ApprovedBy, '') = '' AND RU_Approved IS NOT Null", True)
                          End If

                        End If


                      End Sub)

    ' Ends without changes when table S4 is unmapped or when the RC query already returns any row.
    ' Only an empty result rebuilds the S4 matrix from the RN levels.
    oPatches.AddPatch("4.22.0534_03",
                      Sub()
                        Dim oSql As clSQLQueryNew

                        'Liste aller Risiken bei denen keine invalide Stufe vorliegt
                        If TableMap.ContainsKey("S4") Then
                          oSql = New clSQLQueryNew(xtbl.RC.Table, enSqlFlags.None)

                        Else
                          Exit Sub
                        End If

                        If DataEngine.GetRowDataList(oSql.GetSQL(), Nothing).Count > 0 Then
                          Exit Sub
                        End If


                        'User hat einen fehler, die invalide Stufe liegt vor. Beheben

                        oSql = New clSQLQueryNew(xtbl.RN.Table, enSqlFlags.None)

                        ' For each RN row and each field R3801–R3804 holding a value v, the keys
                        ' formed from R3000 followed by i, for i from v down to 1, receive the
                        ' number taken from that field's real column name. The first entry for a
                        ' key wins. With R3000 = 2 and R3801 = 3, the keys 23, 22 and 21 are added
                        ' unless already present.
                        Dim oFields = New List(Of String)() From {"R3801", "R3802", "R3803", "R3804"}

                        Dim oValid As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
                        For Each oRn In DataEngine.GetRowDataList(oSql.GetSQL(), Nothing)

                          For Each sField As String In oFields

                            'In diesem bereich liegt eine fehlerhafte Bewertung vor

                            If Not IsEmpty(oRn.FieldData(sField).ValueString) Then
                              For i As Integer = oRn.FieldData(sField).ValueInteger To 1 Step -1

                                If Not oValid.ContainsKey(MakeInt(oRn.FieldData("R3000").ValueInteger & i)) Then

                                  ' The value is MakeInt of the real column name with every
                                  ' non-digit replaced by a space, so a name whose only digit is 3
                                  ' leaves just that digit among spaces.
                                  oValid.Add(MakeInt(oRn.FieldData("R3000").ValueInteger & i),
                                             MakeInt(Regex.Replace(FieldMap.Item(sField).RealFieldName, "[^\d]", " ")))
                                End If
                              Next
                            End If


                          Next
                        Next

                        'beim dictionary die fehlenden Stufen auffüllen
                        For iR As Integer = 1 To 5
                          ' Fills the remaining cells of the 5 by 5 grid. Any key from 11 to 55
                          ' built as [iF] followed by iR that is still missing gets 5.
                          For [iF] As Integer = 1 To 5

                            If Not oValid.ContainsKey(MakeInt([iF] & iR)) Then
                              oValid.Add(MakeInt([iF] & iR), 5)
                            End If
                          Next


                        Next


                        Dim oRows = New List(Of clRowData)

                        ' Turns each dictionary entry into a new S4 row with a fresh S4 counter
                        ' value and the database UID as owner. The first digit of the key goes to
                        ' S46R3 and the second to S46R4, so key 34 gives '3' and '4', and the
                        ' value goes to S4800.
                        For Each dic In oValid

                          Dim oRowIdentifier As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "S4"), Settings.DBProps.UID.Value, "S4")
                          Dim oRowRiskPotential = New clRowData(oRowIdentifier)
                          oRowRiskPotential.Status = clRowData.enRowStatus.enPreparedForAdding

                          oRowRiskPotential.SetFieldData("S46R3", dic.Key.ToString.Substring(0, 1))
                          oRowRiskPotential.SetFieldData("S46R4", dic.Key.ToString.Substring(1, 1))
                          oRowRiskPotential.SetFieldData("S4800", dic.Value)
                          oRows.Add(oRowRiskPotential)
                        Next

                        DataEngine.AddNewData_NoLog(oRows.ToArray(), True, "4.22.0534_03")
                      End Sub)

    ' Requires table R3 to be mapped. It replaces a non-numeric RN_Name with the LL_Key of the
    ' RiskImpact lookup entry whose caption equals that name, or with RN_ID when no entry matches.
    ' Names that are already numeric are skipped. The Postgres branch casts LL_Key to INTEGER and
    ' the COALESCE result back to TEXT, so both operands share a type.
    oPatches.AddPatch("4.22.0534_04",
                      Sub()
                        If Not TableMap.ContainsKey("R3") Then Exit Sub

                        Dim sql As String

                        If DBLayer.SQLServer Then
                          sql = $"UPDATE AIFM_RN_RisikoStufen SET RN_Name = COALESCE((SELECT LL_Key FROM crm_LL_LookupListen WHERE LL_Group = 'RiskImpact' AND LL_Caption = RN_Name), RN_ID), RN_Changed = 1, RN_Modified = CURRENT_TIMESTAMP, RN_ModifiedBy = 'Patch_4.22.0534_04' WHERE IsNumeric(RN_Name) = 0"
                          ExecLayer.Execute(sql, True)

                        ElseIf DBLayer.Postgres Then
                          sql = $"UPDATE AIFM_RN_RisikoStufen SET RN_Name = COALESCE((SELECT LL_Key::INTEGER FROM crm_LL_LookupListen WHERE LL_Group = 'RiskImpact' AND LL_Caption = RN_Name), RN_ID)::TEXT, RN_Changed = 1, RN_Modified = CURRENT_TIMESTAMP, RN_ModifiedBy = 'Patch_4.22.0534_04' WHERE IsNumeric(RN_Name) = 0"
                          ExecLayer.Execute(sql, True)
                        End If

                      End Sub)
    ' Downloads the public data set "08" into a separate data engine and data block, both disposed
    ' by Using. Errors are logged, not rethrown, so the patch returns normally even when the
    ' download fails. The same pattern recurs in 4.26.0553_01, 4.28.0557_01 and, with "P6",
    ' 4.29.0570_01.
    oPatches.AddPatch("4.22.0535_01",
    Sub()
      Try
        Using oDataEngine As clDataEngine = DataEngineFactory("Patch_4.22.0535_01")
          Using oData As New clDataBlock(oDataEngine, New clCache(), "Patch_4.22.0535_01")
            DownloadPublicDataFromMimevelServer(oData, "08")
          End Using
        End Using
      Catch ex As Exception
        LogException("Patch_4.22.0535_01", ex)
      End Try
    End Sub)
    ' Registers four Q38 fields through AddFieldToAnonymise, one call per field.
    oPatches.AddPatch("4.23.0535_02",
                      Sub()
                        AddFieldToAnonymise("Q3806")
                        AddFieldToAnonymise("Q3807")
                        AddFieldToAnonymise("Q3808")
                        AddFieldToAnonymise("Q3812")
                      End Sub)


    ' Requires table S4 to be mapped. It deletes the field-map rows S4801 and S4802 when they map
    ' to the same real column as S46R3 and S46R4, leaving one field per column.
    oPatches.AddPatch("4.23.0535_03",
                      Sub()
                        If Not TableMap.ContainsKey("S4") Then Exit Sub

                        If FieldMap.ContainsKey("S4801") AndAlso FieldMap.Item("S4801").RealFieldName = FieldMap.Item("S46R3").RealFieldName Then
                          ExecLayer.Execute("DELETE FROM Config_FL_Fieldmap where FL_FieldID = 'S4801'")
                        End If
                        If FieldMap.ContainsKey("S4802") AndAlso FieldMap.Item("S4802").RealFieldName = FieldMap.Item("S46R4").RealFieldName Then
                          ExecLayer.Execute("DELETE FROM Config_FL_Fieldmap where FL_FieldID = 'S4802'")
                        End If
                      End Sub)

    oPatches.AddPatch("4.23.0536_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.AWZELWarencodes)
                      End Sub)

    ' Creates up to four RG rows: Zeitreihen_Risikomanagement, _Meldewesen, _Portfolio and
    ' _Controlling. Before each check, oRow is replaced by CloneForAddNew with the next key. Field
    ' 97001 is set only for a row that passes CheckUniqueID, and that row is then added on its
    ' own.
    oPatches.AddPatch("4.23.0537_01",
                      Sub()
                        Dim oRow = New clRowData(New clRowIdentifier("Zeitreihen_Risikomanagement", xtbl.RG.Table))
                        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                        oRow.SetFieldData("97801", "dalmeRia_Vorlagen")

                        oRow.SetFieldData("97800", False)

                        If DataEngine.CheckUniqueID(oRow) Then
                          oRow.SetFieldData("97001", "Zeitreihen-Vorlagen Risikomanagement")
                          DataEngine.AddNewData_NoLog({oRow}, True, "Patch_4.23.0537_01")
                        End If
                        oRow = oRow.CloneForAddNew("Zeitreihen_Meldewesen")
                        If DataEngine.CheckUniqueID(oRow) Then
                          oRow.SetFieldData("97001", "Zeitreihen-Vorlagen Meldewesen")
                          DataEngine.AddNewData_NoLog({oRow}, True, "Patch_4.23.0537_01")
                        End If

                        oRow = oRow.CloneForAddNew("Zeitreihen_Portfolio")
                        If DataEngine.CheckUniqueID(oRow) Then
                          oRow.SetFieldData("97001", "Zeitreihen-Vorlagen Portfolio")
                          DataEngine.AddNewData_NoLog({oRow}, True, "Patch_4.23.0537_01")
                        End If

                        oRow = oRow.CloneForAddNew("Zeitreihen_Controlling")
                        If DataEngine.CheckUniqueID(oRow) Then
                          oRow.SetFieldData("97001", "Zeitreihen-Vorlagen Controlling")
                          DataEngine.AddNewData_NoLog({oRow}, True, "Patch_4.23.0537_01")
                        End If

                      End Sub)

    ' Shows a message offering two options with return codes 1000 and 2000. Only 1000 runs
    ' UpdateConfigElementRecords for enAifConfig in a separate engine and block. Any other answer
    ' skips it, and errors go to ShowError instead of propagating.
    oPatches.AddPatch(
      "4.23.0538_01",
      Sub()
        Try
          If ShowInfo(Nothing, _T("Es stehen neue Reports für Bereich 1 und 2 zur Verfügung."), _T("Es stehen neue Reports für Bereich 1 und 2 zur Verfügung."), _T("Fonds-, Controlling- und RM-Berichte wurden um die Schlüssel Portfoliomanagement und Liquiditätsmanagement ergänzt."),
                      Nothing, {_Option("Datensätze sofort aktualisieren", 1000), _Option("Datensätze später aktualisieren", 2000)}) = 1000 Then
            Using oDataEngine As clDataEngine = DataEngineFactory("Patch_4.23.0538_01")
              Using oData As New clDataBlock(oDataEngine, New clCache(), "Patch_4.23.0538_01")

                UpdateConfigElementRecords(oData, StartupProgress, enConfigType.enAifConfig)
              End Using
            End Using
          End If
        Catch ex As Exception
          ShowError(ex, _T("Fehler beim Ausführen des Patches: Oberflächen aktualisieren"))
        End Try

      End Sub)

    oPatches.AddPatch("4.25.0549_01",
                      Sub()
                        AddDefaultLookupListEntries(LookupListEntries.MandatorStructureType)
                      End Sub)

    ' When table L3 is mapped, saves the default element 'Mietkonditionsarten' through
    ' clDefaultEntries.SaveFullElement. A failure is shown to the user and does not propagate.
    oPatches.AddPatch("4.25.0550_01",
    Sub()
      Try
        If TableMap.ContainsKey("L3") Then
          Using oDataEngine As clDataEngine = DataEngineFactory("Patch_4.25.0550_01")
            Using oData As New clDataBlock(oDataEngine, New clCache(), "Patch_4.25.0550_01")
              clDefaultEntries.SaveFullElement(oData, "Mietkonditionsarten")

            End Using
          End Using
        End If
      Catch ex As Exception
        ShowError(ex, _TF("Die Standardeinträge für die Tabelle {0} ({1}) konnten nicht hinzugefügt werden", xtbl.IY.Table.SQLTableName, "L3"))
      End Try
    End Sub)

    oPatches.AddPatch("4.25.0550_02",
                Sub()
                  AddDefaultLookupListEntries(LookupListEntries.LeaseIndex)
                End Sub)

    ' Renames the FATCA recipient in headers to 'FATCA_DE' and, in the next patch, in report types
    ' to 'FATCA', mirroring the CRS renames.
    oPatches.AddPatch("4.25.0550_03",
                      $"UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = 'FATCA_DE', MK_Changed = 1 WHERE MK_Empfaenger = 'BZSt_FATCA'")

    oPatches.AddPatch("4.25.0550_04",
                      $"UPDATE AIFM_MT_MeldungsTypen SET MT_Empfaenger = 'FATCA', MT_Changed = 1 WHERE MT_Empfaenger = 'BZSt_FATCA'")

    oPatches.AddPatch("4.25.0553_01",
                      Sub()
                        If FieldMap.ContainsKey("R7503") Then
                          FieldMap.Item("R7503").UpdateWithDefaults(ExecLayer)
                        End If
                      End Sub)
    oPatches.AddPatch("4.26.0553_01",
     Sub()
       Try
         Using oDataEngine As clDataEngine = DataEngineFactory("Patch_4.26.0553_01")
           Using oData As New clDataBlock(oDataEngine, New clCache(), "Patch_4.26.0553_01")
             DownloadPublicDataFromMimevelServer(oData, "08")
           End Using
         End Using
       Catch ex As Exception
         LogException("Patch_4.26.0553_01", ex)
       End Try
     End Sub)

    ' Runs only when both Q86Q0 and Q76Q0 are mapped. It copies TX_MeldungID into DG_MeldungID
    ' through an inner join on the group ID and owner, so DG rows without TX data stay unchanged.
    oPatches.AddPatch("4.27.0554_01",
                      Sub()
                        If FieldMap.ContainsKey("Q86Q0") AndAlso FieldMap.ContainsKey("Q76Q0") Then
                          ExecLayer.Execute("UPDATE AIFM_DG_TaxDeclarationDataGroup SET DG_MeldungID = TX_MeldungID, DG_Changed = 1 FROM AIFM_DG_TaxDeclarationDataGroup INNER JOIN AIFM_TX_TaxDeclarationData ON TX_GroupID = DG_ID AND TX_Owner = DG_Owner", True)
                        End If
                      End Sub)

    oPatches.AddPatch("4.27.0554_02",
    Sub()
      AddDefaultLookupListEntries(LookupListEntries.PostenDatenQuelle)
    End Sub)


    oPatches.AddPatch("4.28.0557_01",
     Sub()
       Try
         Using oDataEngine As clDataEngine = DataEngineFactory("Patch_4.28.0557_01")
           Using oData As New clDataBlock(oDataEngine, New clCache(), "Patch_4.28.0557_01")
             DownloadPublicDataFromMimevelServer(oData, "08")
           End Using
         End Using
       Catch ex As Exception
         LogException("Patch_4.28.0557_01", ex)
       End Try
     End Sub)

    oPatches.AddPatch("4.29.0570_01",
          Sub()
            Try
              Using oDataEngine As clDataEngine = DataEngineFactory("Patch_4.29.0570_01")
                Using oData As New clDataBlock(oDataEngine, New clCache(), "Patch_4.29.0570_01")
                  DownloadPublicDataFromMimevelServer(oData, "P6")
                End Using
              End Using
            Catch ex As Exception
              LogException("Patch_4.29.0570_01", ex)
            End Try
          End Sub)

    ' Requires table L3 to be mapped. For L3 rows of the default element 'Mietkonditionsarten', it
    ' updates IY_AdjustmentDefault and IY_Category of the matching IY_ID only where one of them
    ' differs. Quotes in all literals are doubled. A NULL column makes its <> test unknown, so a
    ' row whose two columns are both NULL is not updated.
    oPatches.AddPatch("4.30.0568_01",
    Sub()
      If Not TableMap.ContainsKey("L3") Then Exit Sub
      For Each oEntry In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
        If oEntry.Description = "Mietkonditionsarten" Then
          For Each oRow In oEntry.Rows
            If oRow.TableID = "L3" Then
              ExecLayer.Execute("UPDATE Asset_IY_LeaseRateType SET IY_Changed = 1, IY_AdjustmentDefault = '" & Replace(oRow.FieldData("L3802").ValueString, "'", "''") & "', IY_Category = '" & Replace(oRow.FieldData("L3803").ValueString, "'", "''") & "' WHERE IY_ID = '" & Replace(oRow.Key, "'", "''") & "' AND (IY_AdjustmentDefault <> '" & Replace(oRow.FieldData("L3802").ValueString, "'", "''") & "' OR IY_Category <> '" & Replace(oRow.FieldData("L3803").ValueString, "'", "''") & "')", True)
            End If
          Next
        End If
      Next

    End Sub)


    Return oPatches
  End Function

End Class
