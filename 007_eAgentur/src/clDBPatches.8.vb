' Patch steps that migrate an existing database's contents: copying lookup entries into other
' tables, applying FieldMap defaults, adding default lookup entries, rewriting column values and
' adding user, rights and status rows. Each patch works directly on the shared ExecLayer,
' DataEngine, FieldMap and Settings members. The FT-prefixed functions only return Boolean
' conditions read from the schema, FieldMap or data. Within a patch the order matters: new rows
' are written before old ones are deleted, and values are copied before their source field is
' removed.
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports mimevel

Partial Public Class clDBPatches

    ''' <summary>
    ''' Copies every lookup entry of group 'propMitarbeiter' into table tid75. The tidNN/fidNNNNN
    ''' placeholders go through TranslateFIDandTIDs before the SQL runs, and the entry's key,
    ''' caption and owner fill the five listed columns.
    ''' </summary>
    Private Sub Patch_3_04_1005()
        ' If the copy fails, the patch stops before any delete, so the source lookup entries stay
        ' in place.
        If Not ExecLayer.Execute(TranslateFIDandTIDs("INSERT INTO tid75 " &
                                 "(fid75000, fid75801, fid75804, fid75999, fid75900) " &
                                 "SELECT ET_EreignisTyp = LL_Key, ET_IsProperty = 1, ET_Caption = LL_Caption, ET_Owner = LL_Owner, ET_Changed = 1 " &
                                 "FROM crm_LL_LookupListen WHERE LL_Group = 'propMitarbeiter'"), False, -1, True).IsOk Then
            Exit Sub
        End If

        ' Only after a successful copy are the old list rows loaded and deleted, and then the
        ' matching lookup group row, if one exists.
        Dim OldData = DataEngine.GetDataTableFromQuery("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'propMitarbeiter'", True, Nothing, -1).Rows.Cast(Of Object).Select(Function(dr) New clRowData(CType(dr, DataRow))).ToArray
        DataEngine.DeleteData_Patch(OldData, "Patch 3.04.1005")
        Dim OldGroupData = DataEngine.GetRowDataFromQuery("SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group = 'propMitarbeiter'", Nothing)
        If OldGroupData IsNot Nothing Then
            DataEngine.DeleteData_Patch({OldGroupData}, "Patch 3.04.1005")
        End If
    End Sub
    ''' <summary>
    ''' True only when table "75" is mapped and MakeBool of the count of ET_IsProperty = 1 rows is
    ''' false.
    ''' </summary>
    Private Function FT75() As Boolean
        Return mdGlobals.TableMap.ContainsKey("75") AndAlso Not MakeBool(ExecLayer.ExecuteScalar($"SELECT Count(*) FROM {xtbl.ET.Table.SQLTableName} WHERE ET_IsProperty = 1", Nothing, -1, True))
    End Function

    ''' <summary>
    ''' Same steps as Patch_3_04_1005 for group 'propKunden' into tid74: copy first, and delete list
    ''' and group rows only if the insert succeeded.
    ''' </summary>
    Private Sub Patch_3_04_1006()
        If Not ExecLayer.Execute(TranslateFIDandTIDs("INSERT INTO tid74 " &
                                 "(fid74000, fid74801, fid74804, fid74999, fid74900) " &
                                 "SELECT EU_EreignisTyp = LL_Key, EU_IsProperty = 1, EU_Caption = LL_Caption, EU_Owner = LL_Owner, EU_Changed = 1 " &
                                 "FROM crm_LL_LookupListen WHERE LL_Group = 'propKunden'"), False, -1, True).IsOk Then
            Exit Sub
        End If

        Dim OldData = DataEngine.GetDataTableFromQuery("SELECT * FROM crm_LL_LookupListen WHERE LL_Group ='propKunden'", True, Nothing, -1).Rows.Cast(Of Object).Select(Function(dr) New clRowData(CType(dr, DataRow))).ToArray
        DataEngine.DeleteData_Patch(OldData, "Patch 3.04.1006")
        Dim OldGroupData = DataEngine.GetRowDataFromQuery("SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group ='propKunden'", Nothing)
        If OldGroupData IsNot Nothing Then
            DataEngine.DeleteData_Patch({OldGroupData}, "Patch 3.04.1006")
        End If
    End Sub
    ''' <summary>
    ''' True only when table "74" is mapped and MakeBool of the count of EU_IsProperty = 1 rows is
    ''' false.
    ''' </summary>
    Private Function FT74() As Boolean
        Return mdGlobals.TableMap.ContainsKey("74") AndAlso Not MakeBool(ExecLayer.ExecuteScalar($"SELECT Count(*) FROM {xtbl.EU.Table.SQLTableName} WHERE EU_IsProperty = 1", Nothing, -1, True))
    End Function

    Private Function FT2E930(StartUpVersion As Version, CurrentVersion As Version) As Boolean
        ' Both BV and VV tables must already have the UebertrArt column; the check short-circuits
        ' on the first missing one.
        Return CheckFieldExist(xtbl.VV.Table.SQLTableName, "VV_UebertrArt") AndAlso CheckFieldExist(xtbl.BV.Table.SQLTableName, "BV_UebertrArt")
    End Function
    Private Sub Patch_3_4_1194(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("2E930").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_4_1194A(StartUpVersion As Version, CurrentVersion As Version)
        ' Deletes every booking template whose BV_UebertrArt is neither NULL nor empty, one
        ' DeleteData_Patch call per row.
        For Each row As DataRow In DataEngine.GetDataTableFromQuery("SELECT * FROM Fonds_BV_BuchungsVorlagen WHERE IsNull(BV_UebertrArt, '') != ''").Rows
            DataEngine.DeleteData_Patch({New clRowData(row)}, "Patch 3.04.1194")
        Next
    End Sub

    Private Function FT09820(StartUpVersion As Version, CurrentVersion As Version) As Boolean
        ' Only requires the UebertrArt column on the BV table.
        Return CheckFieldExist(xtbl.BV.Table.SQLTableName, "BV_UebertrArt")
    End Function
    Private Sub Patch_3_04_1195(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("09820").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_04_1212(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("B0807").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_5_1233(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("10818").UpdateWithDefaults(ExecLayer)
    End Sub
    Private Function FT10818(StartUpVersion As Version, CurrentVersion As Version) As Boolean
        ' True only while FieldMap has an entry for "10818".
        Return FieldMap.ContainsKey("10818")
    End Function

    Private Sub Patch_3_05_1233_05(StartUpVersion As Version, CurrentVersion As Version)
        ' Looks up the single group row and passes it straight to DeleteData_Patch.
        DataEngine.DeleteData_Patch({DataEngine.GetRowDataFromQuery($"SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group = 'TwoFactorAuthMethods'", Nothing)}, "Patch 3.05.1233_05") 'lookuplistgroup can't be used anymore
    End Sub
    Private Sub Available_3_05_1233(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("6I661").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Not_3_5_3_10(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("GeprueftDurch", "15")
    End Sub

    Private Sub Not_3_05_1410_04(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("B0503").UpdateWithDefaults(ExecLayer)
    End Sub
    Private Sub Not_3_05_1410_06(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("VersandArt", "4")
    End Sub

    Private Sub Patch_3_06_1299_03(StartUpVersion As Version, CurrentVersion As Version)
        ' DISTINCT gives each pattern once; the UPDATE below then rewrites every row that shares
        ' that pattern.
        For Each row As DataRow In DataEngine.GetDataTableFromQuery($"SELECT DISTINCT NR_CounterPattern FROM Agentur_NR_NummerKreise WHERE NR_CounterPattern LIKE '%F%' OR NR_CounterPattern LIKE '%P%'", True, Nothing, -1).Rows
            Dim CounterPattern = MakeText(row("NR_CounterPattern"))
            ' Splits the pattern into runs. At each position a letter followed by '*' wins first,
            ' then a run of F's or P's, then any other text. Matching ignores case.
            Dim AllMatches = Regex.Matches(CounterPattern, "([FP]\*)|F+|P+|[^FP]+", RegexOptions.IgnoreCase)
            ' Puts one '%' before each match that starts with F or P in either case. Example:
            ' "FFF-P*-nn" splits into "FFF", "-", "P*", "-nn" and becomes "%FFF-%P*-nn". "FP"
            ' becomes "%F%P".
            Dim UpdatedCounterPattern = AllMatches.Cast(Of Match)().Select(Function(m) If(IsOneOf(m.Captures(0).Value(0), {"F"c, "f"c, "P"c, "p"c}), "%", "") & m.Captures(0).Value)
            ' Single quotes are doubled in both the new and the old pattern, because both are
            ' written into the SQL text.
            ExecLayer.Execute($"UPDATE Agentur_NR_NummerKreise SET NR_Changed = 1, NR_CounterPattern = '{String.Join("", UpdatedCounterPattern).Replace("'", "''")}' WHERE NR_CounterPattern = '{MakeText(row("NR_CounterPattern")).Replace("'", "''")}'", True, -1, True)
        Next
    End Sub

    Private Sub Patch_3_08_1301_25B(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("DMSTyp", "Protokoll", "Vollmacht", "Satzung", "Eigentümerstruktur", "Vermögensinformationsblatt", "LS-Mandat", "Selbstauskunft", "Unangemessenheitsbestätigung")
    End Sub

    Private Sub Patch_3_08_1301_26(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("VeranstaltungTNStatus", "pruefen")
    End Sub

    Private Sub Patch_3_06_1324()
        ' Clears the import ID on rows with a non-empty UTKennz when another row with an empty
        ' UTKennz has the same import ID. Example: two rows share ID X, one with UTKennz 'A' and
        ' one empty. Only the 'A' row loses X. A cleared row no longer matches the first
        ' condition.
        ExecuteBatchedUpdates("Fonds_BD_Buchungsdaten",
            "BD_Changed = 1, BD_ImportBuchungsID = NULL",
            "IsNull(BD_ImportBuchungsID, '') != '' AND IsNull(BD_UTKennz, '') != '' AND BD_ImportBuchungsID IN (" &
            "SELECT BD_ImportBuchungsID FROM Fonds_BD_Buchungsdaten WHERE IsNull(BD_ImportBuchungsID, '') != '' AND IsNull(BD_UTKennz, '') = '')",
            10000)
    End Sub

    Private Sub Not_3_07_1274_01()
        ' Applies the defaults of three FieldMap entries in a row.
        FieldMap("65619").UpdateWithDefaults(ExecLayer)
        FieldMap("6M619").UpdateWithDefaults(ExecLayer)
        FieldMap("6G619").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_07_1323()
        ' Removes all existing 'FatcaCrsStatus' entries before the defaults for keys 0, 1 and 2
        ' are added again.
        DataEngine.DeleteData_Patch(DataEngine.GetRowDataList($"SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'FatcaCrsStatus'", Nothing, True, True).ToArray, "Patch 3.07.1323")
        AddDefaultLookupListEntries("FatcaCrsStatus", "0", "1", "2")

        If FieldMap.ContainsKey("B0852") Then
            ' Splits the combined status into two fields. 0 gives both 0; 1 gives Fatca 1 and Crs
            ' NULL; 2 gives Crs 1 and Fatca NULL; 3 gives both 1; any other value gives both NULL.
            ' The CASE expressions read the value from before the update, even though the same
            ' statement sets AD_FatcaCrsStatus to NULL. That NULL also takes the row out of the
            ' filter.
            ExecuteBatchedUpdates("Agentur_AD_Adressen",
                vbTab & "AD_Changed = 1  " &
                vbTab & ", AD_StatusCrs = CASE AD_FatcaCrsStatus WHEN 0 THEN 0 WHEN 2 THEN 1 WHEN 3 THEN 1 ELSE NULL END " &
                vbTab & ", AD_StatusFatca = CASE AD_FatcaCrsStatus WHEN 0 THEN 0 WHEN 1 THEN 1 WHEN 3 THEN 1 ELSE NULL END " &
                vbTab & ", AD_FatcaCrsStatus = NULL ", "AD_FatcaCrsStatus IS NOT NULL", 10000)
        End If
    End Sub

    Private Sub Patch_3_08_1336()
        ' Deletes only the 'sonstige' and 'inland' entries of group 'PeP', then adds the four
        ' default keys.
        DataEngine.DeleteData_Patch(DataEngine.GetRowDataList($"SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'PeP' AND LL_Key IN ('sonstige', 'inland')", Nothing, True, True).ToArray, "Patch 3.08.1336")
        AddDefaultLookupListEntries("PeP", "PeP", "sanktioniert", "keine", "unbekannt")

        If FieldMap.ContainsKey("B0839") Then
            ' Addresses still using either removed key are set to 'PeP'. After that they no longer
            ' match the filter.
            ExecuteBatchedUpdates("Agentur_AD_Adressen", "  AD_Changed = 1 , AD_Pep = CASE AD_Pep WHEN 'inland' THEN 'PeP' WHEN 'sonstige' THEN 'PeP' ELSE AD_PeP END ", "AD_Pep IN ('inland' , 'sonstige') ", 10000)
        End If
    End Sub

    Private Sub Patch_3_08_1345(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("TicketKategorie")
    End Sub

    Private Sub Patch_3_08_1368_01(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("Tarifmerkmale")
    End Sub

    Private Sub Not_3_09_1381(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("68812").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_09_1387(StartUpVersion As Version, CurrentVersion As Version)
        FieldMap("68811").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_09_1394_01(StartUpVersion As Version, CurrentVersion As Version)
        ' ExecuteScalar on SELECT * returns Nothing when no client row with the database UID
        ' exists. Only in that case is a row inserted, using the UID as both ID and owner.
        If ExecLayer.ExecuteScalar("SELECT * FROM Agentur_MN_Mandanten WHERE MN_ID=@UID",
                                   {SqlParam("@UID", Settings.DBProps.UID.StringValue)}, -1, True) Is Nothing Then
            ExecLayer.ExecuteWithParameters(
                "INSERT INTO Agentur_MN_Mandanten (MN_ID, MN_Owner, MN_Changed) VALUES(@UID, @UID, 1)",
                {SqlParam("@UID", Settings.DBProps.UID.StringValue)}, True, 0)
        End If
    End Sub

    Private Sub Patch_3_09_1394_02(StartUpVersion As Version, CurrentVersion As Version)
        ' COALESCE treats NULL and '' alike, so every product without a sales value gets the
        ' database UID.
        ExecLayer.ExecuteWithParameters($"UPDATE Agentur_PR_Produkte SET PR_Changed=1, PR_Vertrieb=@UID WHERE COALESCE(PR_Vertrieb,'')=''",
                                        {SqlParam("@UID", Settings.DBProps.UID.StringValue)}, True, 0)
    End Sub

    Private Function FT10948(StartUpVersion As Version, CurrentVersion As Version) As Boolean
        ' Both the checked flag and the checked-by column must exist on the UV table.
        Return CheckFieldExist(xtbl.UV.Table.SQLTableName, "UV_Geprueft") AndAlso CheckFieldExist(xtbl.UV.Table.SQLTableName, "UV_GeprueftVon")
    End Function

    Private Sub Patch_3_09_1398(StartUpVersion As Version, CurrentVersion As Version)
        EncryptAllPasswords(DataEngine)
    End Sub

    Private Sub Patch_3_10_1392_01(StartUpVersion As Version, CurrentVersion As Version)
        ' The ID range is compared as strings, so it covers keys 'V00004700' to 'V00004702' within
        ' group 'LastschriftTyp'.
        For Each row As DataRow In DataEngine.GetDataTableFromQuery($"SELECT * FROM crm_LL_LookupListen WHERE LL_ID BETWEEN 'V00004700' AND 'V00004702' AND LL_Group  = 'LastschriftTyp'").Rows
            Dim RowData = New clRowData(row)
            Dim NewRowData = RowData.Clone
            ' Moves the key by replacing the prefix. For example, V00004701 becomes V00004651.
            NewRowData.Key = RowData.Key.Replace("V0000470", "V0000465")
            NewRowData.Status = clRowData.enRowStatus.enPreparedForAdding
            ' The copy is added before the original is deleted, so the entry exists under one of
            ' the two keys at every step.
            DataEngine.AddNewData_NoLog({NewRowData}, True, "Patch 3.10.1392_01")
            DataEngine.DeleteData_Patch({RowData}, "Patch 3.10.1392_02")
        Next
    End Sub

    Private Sub Not_3_10_1413_05_B(StartUpVersion As Version, CurrentVersion As Version)
        If FieldMap.ContainsKey("10820") Then
            ' Runs only when FieldMap has "10820". It clears every non-empty KU_MTanMethod and
            ' marks the client as changed.
            ExecLayer.Execute($"UPDATE Agentur_KU_Kunden SET KU_MTanMethod = NULL, KU_Changed = 1 WHERE IsNull(KU_MTanMethod, '') != ''", True, -1, True)
        End If
    End Sub

    Private Sub Not_3_11_1421(startUpVersion As Version, currentVersion As Version)
        'Übertragung von Beständen
        ExecuteBatchedUpdates("Fonds_BD_Buchungsdaten",
                "BD_Changed = 1, BD_SollBuchungsID = NULL",
                "BD_SollBuchungsID != '' AND BD_UTKennz != '' AND BD_SollBuchungsID IN (" &
                "SELECT BD_SollBuchungsID FROM Fonds_BD_Buchungsdaten WHERE BD_SollBuchungsID != '' AND IsNull(BD_UTKennz, '') = '')",
                10000)
    End Sub

    Private Sub Patch_3_11_1429(StartUpVersion As Version, CurrentVersion As Version)
        AddDefaultLookupListEntries("StatusVorgang")
    End Sub

    Private Sub Patch_3_11_1432(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("BestellStatus")
    End Sub

    Private Sub Patch_3_11_1432_02(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("MaterialKategorie")
    End Sub

    Private Sub Not_3_11_1435_04(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("DMSTyp", "Aktivierungsschreiben")
    End Sub

    Private Sub Available_3_11_1464_01(StartUpVersion As Version, CurrentVersion As Version)
        Dim supportGroup As String = "mimevel-Support"
        ' A user and rights row are created only when no user in the support group exists yet.
        ' Running the patch again adds nothing.
        If DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Config_US_Users WHERE US_Group = '" & supportGroup & "'") = False Then
            ' The user row's key is the group name itself, owned by the database UID, in table
            ' "98".
            Dim RowIDUser = New clRowIdentifier(supportGroup, Settings.DBProps.UID.Value, "98")
            Dim RowUser = New clRowData(RowIDUser)
            RowUser.Status = clRowData.enRowStatus.enPreparedForAdding
            RowUser.SetFieldData("98801", "mimevel AG")
            ' Optional fields are set only when FieldMap has their entries, so older schemas still
            ' get the row.
            If mdGlobals.FieldMap.ContainsKey("98606") Then RowUser.SetFieldData("98606", "de")
            If mdGlobals.FieldMap.ContainsKey("98816") Then RowUser.SetFieldData("98816", "de-DE")
            RowUser.SetFieldData("98800", "user")
            ' The password is derived from the database password: its hash, lowercased, cut to the
            ' first ten characters, then passed through EncryptPassword.
            RowUser.SetFieldData("98809", EncryptPassword(clCryptoAPI.CreateHash(Settings.DBProps.PWD.Value).ToLower.Substring(0, 10)))

            ' The rights row takes the next counter value of table "99" as its key. It grants the
            ' support group the 'RightAdmin' key with value 2.
            Dim RowIDRights As clRowIdentifier = New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "99"), Settings.DBProps.UID.Value, "99")
            Dim RowRights As New clRowData(RowIDRights)
            RowRights.Status = clRowData.enRowStatus.enPreparedForAdding
            RowRights.SetFieldData("99698", supportGroup)
            RowRights.SetFieldData("99800", "RightAdmin")
            RowRights.SetFieldData("99801", 2)

            ' The user is added first, then its rights row.
            DataEngine.AddNewData_NoLog({RowUser}, True, "Patch 3.11.1435_02")
            DataEngine.AddNewData_NoLog({RowRights}, True, "Patch 3.11.1435_02")
        End If
    End Sub

    Private Sub Patch_3_11_1435_03(StartUpVersion As Version, CurrentVersion As Version)
        ' Deletes the form already stored under the old combined ID before the two renames below.
        DataEngine.DeleteData_Patch(DataEngine.GetRowDataList($"SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'BestellungMaterial_Main'", Nothing, True, True).ToArray, "Patch 3.11.1435_03")

        ' Each rename runs only while no form has the target ID yet, so the rename never produces
        ' a second row with the same CF_ID. The tabs only format the SQL text.
        ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_Changed=1, CF_ID = 'Main_BestellungMaterial_Bestellung'" & vbCrLf &
                          StrDup(10, vbTab) & " WHERE CF_ID = 'Main_Bestellung' AND (SELECT COUNT(*) FROM Config_CF_CustomForms where CF_ID = 'Main_BestellungMaterial_Bestellung') = 0", True, -1, True)

        ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_Changed=1, CF_ID = 'Main_BestellungMaterial_Material'" & vbCrLf &
                          StrDup(10, vbTab) & " WHERE CF_ID = 'Main_Material'  AND (SELECT COUNT(*) FROM Config_CF_CustomForms where CF_ID = 'Main_BestellungMaterial_Material') = 0", True, -1, True)
    End Sub

    Private Sub Patch_3_12_1514(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("Steuermerkmale")
    End Sub

    Private Sub Patch_3_12_1524(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WiedervorlageErinnerungen")
    End Sub

    Private Sub Patch_3_12_1456_03(startUpVersion As Version, currentVersion As Version)
        ' Only rights rows bound to a user name are copied, and the originals stay unchanged.
        For Each RowObsolete As clRowData In DataEngine.GetRowDataList($"SELECT * FROM Config_RS_Rights WHERE RS_Key = 'TabAdresseKiSt' AND IsNull(RS_Username, '') != ''", Nothing, True, True) 'es soll in jedem Fall ein neuer Recht-Tabelle-Datensatz erstellt werden, 
            Dim newRightstableID As String = clCounter.GetInstance.CounterValue(DataEngine, RowObsolete.TableID) 'since the key RowObsolete.Key should be used by the form editor #91179
            ' The copy gets a fresh counter key from the row's own table, and its rights key is
            ' set to 'TabAdresseSteuer'.
            Dim RowForAdd = RowObsolete.CloneForAddNew(newRightstableID)
            RowForAdd.SetFieldData("99800", "TabAdresseSteuer")
            DataEngine.AddNewData_NoLog({RowForAdd}, True, "Patch 3.12.1456_03")
        Next
    End Sub


    Private Sub Patch_3_12_1517_02(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("BerichtHauptgruppe")
    End Sub

    Private Sub Patch_3_12_1525(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_BankhausMartin")
    End Sub

    Private Sub Patch_3_12_1539_02(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_mPAY24")
    End Sub

    Private Sub Patch_3_12_1539_05(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_OpenData")
    End Sub

    Private Sub Not_3_12_1594(startUpVersion As Version, currentVersion As Version)
        FieldMap("68999").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_12_1602(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("BerechnungAnlass")
    End Sub

    Private Sub Patch_3_12_1447(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("Anrede", "Divers")
    End Sub

    Private Sub Patch_3_12_1465_05(startUpVersion As Version, currentVersion As Version)
        If FieldMap.ContainsKey("A0806") Then
            ' Only processes with a non-empty autostart condition are read. The condition text
            ' comes from field A0806.
            For Each ProcessRow As clRowData In DataEngine.GetRowDataList($"SELECT * FROM Agentur_PZ_Prozesse WHERE IsNull(PZ_AutostartCondition, '') != ''", Nothing, True, True)
                Dim cond As String = ProcessRow.FieldData("A0806").ValueString, target As String = Nothing
                'hat der Rueckgabewert das Format A:statusReached,statusChanged;C * F * S * V ??
                If cond.Length > 2 AndAlso cond(1) = ":"c Then
                    target = cond(0)   'A oder C
                    cond = cond.Substring(2)
                End If

                ' Both ',' and ';' separate statuses, and empty entries are kept. Example:
                ' "A:s1,s2;s3" creates three rows, s1, s2 and s3, each with target "A".
                For Each s As String In cond.Split({","c, ";"c})
                    ' Each status gets its own row with a new table "77" counter key. The row is
                    ' linked to the process key, with field 77806 set to True.
                    Dim RowIDStatusZuweisung As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "77"), Settings.DBProps.UID.Value, "77")
                    Dim RowStatusZuweisung = New clRowData(RowIDStatusZuweisung)
                    RowStatusZuweisung.Status = clRowData.enRowStatus.enPreparedForAdding
                    RowStatusZuweisung.SetFieldData("776A0", ProcessRow.Key)
                    RowStatusZuweisung.SetFieldData("77803", target)
                    RowStatusZuweisung.SetFieldData("77802", s)
                    RowStatusZuweisung.SetFieldData("77806", True)
                    DataEngine.AddNewData_NoLog({RowStatusZuweisung}, True, "Patch 3.12.1465_05")
                Next
            Next
        End If
    End Sub

    Private Sub Patch_3_12_1467(startUpVersion As Version, currentVersion As Version)
        ' Applies the defaults of four FieldMap entries, including "10818", which Patch_3_5_1233
        ' also applies.
        FieldMap("10818").UpdateWithDefaults(ExecLayer)
        FieldMap("10819").UpdateWithDefaults(ExecLayer)
        FieldMap("50822").UpdateWithDefaults(ExecLayer)
        FieldMap("50823").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_12_1533_01(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_PostIdent")
    End Sub

    Private Sub Patch_3_12_1533_02(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_IDnow")
    End Sub

    Private Sub Patch_3_12_1533_04(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_secupay")
    End Sub

    Private Sub Patch_3_12_1533_06(startUpVersion As Version, currentVersion As Version)
        FieldMap("8E809").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_12_1539_08(startUpVersion As Version, currentVersion As Version)
        ' Adds defaults for the same lookup group as Patch_3_12_1539_05; Patch_3_12_1539_09 does
        ' the same again.
        AddDefaultLookupListEntries("WS_OpenData")
    End Sub

    Private Sub Patch_3_12_1539_09(startUpVersion As Version, currentVersion As Version)
        AddDefaultLookupListEntries("WS_OpenData")
    End Sub


    Private Sub Patch_3_13_1656(startUpVersion As Version, currentVersion As Version)
        'syncronize WV_Date with WV_DueDate, get rid of WV_DueDate
        If FieldMap.ContainsKey("78822") Then
            ' Every non-empty due date is copied into WV_Date and then cleared, all before the
            ' field is removed.
            ExecuteBatchedUpdates("crm_WV_Wiedervorlage",
                                 "WV_Date = WV_DueDate , WV_DueDate = NULL, WV_Changed = 1",
                                 "IsNull(WV_DueDate, '') != ''", 10000)

            ' The field is deleted inside the Using block, so the alter-table scope is disposed
            ' when the deletion is done. Removing it before the copy would lose the due dates.
            Using alterTables = DataEngine.BeginAlterTables()
                alterTables.DeleteFieldMapField("78822")
            End Using
        End If
    End Sub

End Class
