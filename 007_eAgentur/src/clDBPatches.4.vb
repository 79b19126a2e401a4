' GetPatchesXPro builds an ordered list of keyed database patches. Each entry pairs a key with
' either a SQL string or a Sub that works through ExecLayer, DataEngine, FieldMap and the
' settings, and some entries also carry a check, given either as a Boolean lambda or as a SQL
' count query. Most entries backfill or move column values, rename or re-seed lookup lists, adjust
' field map rows and custom form XML, or add missing default rows. Many of them guard their WHERE
' clause on the old value, so a repeated run finds nothing left to change. Related entries are
' added in dependency order, for example creating a new lookup group before moving entries into it
' and deleting the old group last.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports eAgentur.Net
Imports eAgentur.Net.Tools


Partial Public Class clDBPatches


    ''' <summary>
    ''' Creates one clPatchList, appends the entries in source order and returns it. The lambdas are
    ''' only captured here; their bodies run when they are invoked later. String SQL, the two If
    ''' blocks around single entries, and values concatenated into SQL text (such as DefaultOwner
    ''' and the UID setting) are evaluated while the list is built. Source order and key order
    ''' differ in places: 3.04.1255 follows 3.05.1250, and 3.08.1342_02 follows 3.08.1345_01.
    ''' </summary>
    Private Function GetPatchesXPro() As clPatchList

        Dim clp As New clPatchList

        ' Plain DELETE of four field map rows by ID. A repeated run finds nothing to delete and
        ' changes nothing.
        clp.AddPatch("3.04.1000", "DELETE FROM Config_FL_FieldMap WHERE FL_FieldID IN ('21800', '21801','68010', 'G0501')")		        '! INSERTED BY GENNERATES
        ' Copies the old *_DateCreated and *_UserCreated values into *_Created and *_CreatedBy for
        ' the three document tables, then drops six field map rows. The trailing check tests only
        ' whether PD_DateCreated exists; the VD and DO updates each carry their own column test
        ' inside the Sub.
        clp.AddPatch("3.04.1001",
              Sub()
                  ' Each table is guarded separately because one table may already lack its old
                  ' column while another still has it. An UPDATE that names a missing column fails
                  ' the whole statement.
                  If CheckFieldExist(xtbl.PD.Table.SQLTableName, "PD_DateCreated") Then
                      ' Only rows whose new column is still NULL and whose old column has a value
                      ' are touched, so data already written to PD_Created is never overwritten.
                      ' PD_Changed = 1 marks each touched row as modified.
                      ExecLayer.Execute("  UPDATE Fonds_PD_ProduktDokumente  SET PD_Created = PD_DateCreated, PD_CreatedBy = PD_UserCreated, PD_Changed = 1 WHERE PD_Created IS NULL AND PD_DateCreated IS NOT NULL")
                  End If
                  If CheckFieldExist(xtbl.VD.Table.SQLTableName, "VD_DateCreated") Then
                      ExecLayer.Execute("  UPDATE Fonds_VD_VertragsDokumente SET VD_Created = VD_DateCreated, VD_CreatedBy = VD_UserCreated, VD_Changed = 1 WHERE VD_Created IS NULL AND VD_DateCreated IS NOT NULL")
                  End If
                  ' The DO statement is written with a line continuation but follows the same rule
                  ' as the PD and VD updates: copy only into NULL targets from non-NULL sources.
                  If CheckFieldExist(xtbl.DO.Table.SQLTableName, "DO_DateCreated") Then
                      ExecLayer.Execute( _
                    "UPDATE Agentur_DO_Dokumente       SET DO_Created = DO_DateCreated, DO_CreatedBy = DO_UserCreated, DO_Changed = 1 WHERE DO_Created IS NULL AND DO_DateCreated IS NOT NULL")
                  End If

                  ' Runs on every invocation of this Sub, after the three copies, whichever of the
                  ' old columns exist.
                  ExecLayer.Execute("DELETE FROM Config_FL_FieldMap WHERE FL_FieldID IN ('27805', '27806', '28805', '28806', '55805', '55806')")
              End Sub,
              Function() CheckFieldExist(xtbl.PD.Table.SQLTableName, "PD_DateCreated"))

        ' The check compares the stored Parameters of field 60930 with GetDefaultParameters. It is
        ' True only when they differ, which is the only case in which UpdateWithDefaults has
        ' something to change.
        clp.AddPatch("3.04.1002",
            Sub()
                FieldMap("60930").UpdateWithDefaults(ExecLayer)
            End Sub,
            Function() FieldMap("60930").Parameters <> FieldMap("60930").GetDefaultParameters())

        ' Three field map entries are reset together. The check looks only at B0893 and is True
        ' when its FriendlyName is still 'optionale Verw.'.
        clp.AddPatch("3.04.1003",
            Sub()
                FieldMap("B0893").UpdateWithDefaults(ExecLayer)
                FieldMap("B0889").UpdateWithDefaults(ExecLayer)
                FieldMap("B0896").UpdateWithDefaults(ExecLayer)
            End Sub,
            Function() FieldMap("B0893").FriendlyName = "optionale Verw.")

        ' Table-driven column migration. Each row of arr holds {field ID, old column, new column},
        ' and the SQL table comes from TableMap keyed by the first two characters of the field ID.
        ' For example, 'G0610'.Left(2) gives 'G0'.
        clp.AddPatch("3.04.1004",
              Sub()
                  ' Holds a single triple. Further triples in the same shape are processed by the
                  ' loop without other changes.
                  Dim arr()() As String = _
                         {
                             New String() {"G0610", "WE_MgNr", "WE_BetNr"}
                         }
                  For intIndex As Int32 = 0 To arr.Length - 1
                      ' Looks the table up per row, so triples belonging to different tables can
                      ' share this array.
                      Dim strTable As String = TableMap.Item(arr(intIndex)(0).Left(2)).SQLTableName
                      ' Skips the row entirely when the old column is already gone. This makes a
                      ' repeated run after the DROP below a no-op.
                      If CheckFieldExist(strTable, arr(intIndex)(1)) Then
                          ' The field map row for the field ID is deleted first, then the data is
                          ' copied, then the column is dropped.
                          ExecLayer.Execute(String.Format("DELETE FROM Config_FL_FieldMap WHERE FL_FieldID = '{0}'", arr(intIndex)(0)))
                          ' For the one triple, this produces "UPDATE <table> SET WE_BetNr =
                          ' WE_MgNr, WE_Changed = 1 WHERE WE_MgNr != '' AND IsNull(WE_BetNr, '') =
                          ' ''". Only empty targets are filled, so a WE_BetNr that already has a
                          ' value keeps it.
                          ExecLayer.Execute(String.Format("UPDATE {0} SET {2} = {1}, WE_Changed = 1 WHERE {1} != '' AND IsNull({2}, '') = ''", strTable, arr(intIndex)(1), arr(intIndex)(2)))
                          ' Must stay last: the UPDATE above still reads the old column. Once the
                          ' column is dropped, the CheckFieldExist guard skips this row on later
                          ' runs.
                          ExecLayer.Execute(String.Format("ALTER TABLE {0} DROP COLUMN {1}", strTable, arr(intIndex)(1)))
                      End If
                  Next
              End Sub)

        ' Moves the 'propMitarbeiter' lookup entries into table 75 as property rows, then deletes
        ' the source lookup rows and their group. The check is True only when TableMap contains
        ' "75" and the count of rows with ET_IsProperty = 1, taken as a Boolean, is False.
        clp.AddPatch("3.04.1005",
              Sub()
                  ' TranslateFIDandTIDs rewrites the tid/fid placeholders before execution. INSERT
                  ' ... SELECT maps values by position, so the aliases in the SELECT list only
                  ' document the targets. Reordering the SELECT list without reordering the column
                  ' list would put values into the wrong columns.
                  Dim strSQL As String = _
                          TranslateFIDandTIDs("INSERT INTO tid75 (fid75000, fid75801, fid75804, fid75999, fid75900) " & _
                                              "SELECT ET_EreignisTyp = LL_Key, ET_IsProperty = 1, ET_Caption = LL_Caption, ET_Owner = LL_Owner, ET_Changed = 1 " & _
                                              "FROM crm_LL_LookupListen " & _
                                              "WHERE LL_Group = 'propMitarbeiter'")
                  ' The source rows are deleted only when the insert result reports IsOk. If the
                  ' insert fails, the lookup entries stay in place and nothing is lost.
                  If ExecLayer.Execute(strSQL, False).IsOk Then
                      ' Loads every lookup row of the group as clRowData so that all of them are
                      ' handed to DeleteData_Patch in one call, labelled with this patch key.
                      Dim arr() As clRowData = _
                              (From ll As DataRow In DataEngine.GetDataTableFromQuery("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'propMitarbeiter'").Rows _
                               Select New clRowData(ll)).ToArray
                      DataEngine.DeleteData_Patch(arr, "Patch 3.04.1005")
                      ' The group row is fetched separately and deleted only when the query
                      ' returns a row.
                      Dim rd As clRowData = DataEngine.GetRowDataFromQuery("SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group = 'propMitarbeiter'")
                      If rd IsNot Nothing Then
                          DataEngine.DeleteData_Patch({rd}, "Patch 3.04.1005")
                      End If
                  End If
              End Sub,
              Function() TableMap.ContainsKey("75") AndAlso Not MakeBool(ExecLayer.ExecuteScalar(String.Format("SELECT Count(*) FROM {0} WHERE ET_IsProperty = 1", xtbl.ET.Table.SQLTableName))))

        ' Same three-step migration as 3.04.1005, this time for 'propKunden' into table 74 with EU
        ' columns. The check tests TableMap for "74" and counts rows with EU_IsProperty = 1.
        clp.AddPatch("3.04.1006",
              Sub()
                  Dim strSQL As String = _
                          TranslateFIDandTIDs("INSERT INTO tid74 (fid74000, fid74801, fid74804, fid74999, fid74900) " & _
                                              "SELECT EU_EreignisTyp = LL_Key, EU_IsProperty = 1, EU_Caption = LL_Caption, EU_Owner = LL_Owner, EU_Changed = 1 " & _
                                              "FROM crm_LL_LookupListen " & _
                                              "WHERE LL_Group = 'propKunden'")
                  ' As in 3.04.1005, the deletion of the source lookup rows and group depends on
                  ' the insert's IsOk result.
                  If ExecLayer.Execute(strSQL, False).IsOk Then
                      Dim arr() As clRowData = _
                              (From ll As DataRow In DataEngine.GetDataTableFromQuery("SELECT * FROM crm_LL_LookupListen WHERE LL_Group ='propKunden'").Rows _
                               Select New clRowData(ll)).ToArray
                      DataEngine.DeleteData_Patch(arr, "Patch 3.04.1006")
                      Dim rd As clRowData = DataEngine.GetRowDataFromQuery("SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group ='propKunden'")
                      If rd IsNot Nothing Then
                          DataEngine.DeleteData_Patch({rd}, "Patch 3.04.1006")
                      End If
                  End If
              End Sub,
              Function() TableMap.ContainsKey("74") AndAlso Not MakeBool(ExecLayer.ExecuteScalar(String.Format("SELECT Count(*) FROM {0} WHERE EU_IsProperty = 1", xtbl.EU.Table.SQLTableName))))

        ' For report type 2, moves RE_ReportData into RE_Script and empties RE_ReportData. This
        ' applies only where the data is non-empty, does not begin with '&lt' after left trimming,
        ' and the script is still empty. The casts to VARCHAR(MAX) let != and LEFT work on the
        ' column as a plain string.
        clp.AddPatch("3.04.1100",
            "UPDATE Config_RE_Reports " & _
            "SET RE_Changed = 1, RE_Script = RE_ReportData, RE_ReportData = '' " & _
            "WHERE RE_ReportType = 2 AND Cast(RE_ReportData AS VARCHAR(MAX)) != '' AND LEFT(LTrim(Cast(RE_ReportData AS VARCHAR(MAX))),3) != '&lt' AND IsNull(RE_Script, '') = ''")  '! INSERTED BY GENNERATES
        ' Re-keys the 'Vorbrief' entries V00004700 to V00004709 by replacing the prefix 'V000047'
        ' with 'V0000A3', so V00004703 becomes V0000A303. NOT EXISTS skips any row whose target ID
        ' is already taken, which prevents duplicate LL_IDs. Clearing LL_ReplicationDate goes
        ' together with LL_Changed.
        clp.AddPatch("3.04.1150",
                     "UPDATE crm_LL_LookupListen " & _
                     "SET LL_Changed = 1, LL_ReplicationDate = NULL, LL_ID = REPLACE(LL_ID, 'V000047', 'V0000A3') " & _
                     "WHERE LL_Group = 'Vorbrief' " & _
                     "AND LL_ID BETWEEN 'V00004700' AND 'V00004709' " & _
                     "AND NOT EXISTS (SELECT ll.LL_ID FROM crm_LL_LookupListen ll WHERE ll.LL_ID = REPLACE(crm_LL_LookupListen.LL_ID, 'V000047', 'V0000A3'))")
        ' Clears the read-only flag on every booking type group that has it. A repeated run
        ' matches no rows.
        clp.AddPatch("3.04.1156",
            "UPDATE Fonds_BG_BuchungsTypenGruppen " & _
            "SET BG_Changed = 1, BG_ReadOnly = 0 " & _
            "WHERE BG_ReadOnly = 1")  '! INSERTED BY GENNERATES
        ' Besides clearing SA_ReadOnly, this sets SA_ShowAt to -1, but only on rows that were
        ' read-only.
        clp.AddPatch("3.04.1157",
            "UPDATE Fonds_SA_SaldoArten " & _
            "SET SA_Changed = 1, SA_ReadOnly = 0, SA_ShowAt = -1 " & _
            "WHERE SA_ReadOnly = 1")  '! INSERTED BY GENNERATES
        clp.AddPatch("3.04.1158",
            "UPDATE Fonds_SG_SaldoArtenGruppen " & _
            "SET SG_Changed = 1, SG_ReadOnly = 0 " & _
            "WHERE SG_ReadOnly = 1")  '! INSERTED BY GENNERATES
        ' Derives UA_Category from UA_KeinRN (1 gives 9, anything else gives 0) for rows whose
        ' category is NULL or 0. The count query is non-zero only when field map row '6U805'
        ' exists.
        clp.AddPatch("3.04.1159",
            "UPDATE Agentur_UA_UebertragungsArten " & _
            "SET UA_Changed = 1, UA_Category = CASE UA_KeinRN WHEN 1 THEN 9 ELSE 0 END " & _
            "WHERE IsNull(UA_Category, 0) = 0",
            "SELECT COUNT(*) FROM Config_FL_Fieldmap WHERE FL_FieldID = '6U805'")  '! INSERTED BY GENNERATES
        ' Seeds transfer type 'R'. TOP 1 borrows UA_Owner from an arbitrary existing row, so an
        ' empty table gets no insert. The check returns 1 only while no 'R' row exists.
        clp.AddPatch("3.04.1166",
            "INSERT INTO Agentur_UA_UebertragungsArten (UA_ID, UA_Name, UA_Description, UA_ErwerbsArt, UA_Entgeltlichkeit, UA_Category, UA_Changed, UA_Owner) " & _
            "SELECT TOP 1 'R', 'Reduktion', 'Kapitalreduktion', 9, 1, 5, 1, UA_Owner " & _
            "FROM Agentur_UA_UebertragungsArten",
            "SELECT CASE WHEN NOT EXISTS (SELECT * FROM Agentur_UA_UebertragungsArten WHERE UA_ID = 'R') THEN 1 ELSE 0 END")  '! BK 4.11.2013  2.23.1166
        ' Sets category 5 on the 'R' row only when it still has category 0.
        clp.AddPatch("3.04.1167",
            "UPDATE Agentur_UA_UebertragungsArten " & _
            "SET UA_Changed = 1, UA_Category = 5 " & _
            "WHERE UA_ID = 'R' AND UA_Name = 'Reduktion' AND UA_Category = 0") '! BK 4.11.2013  2.23.1167
        ' BR_BerechnungsTyp becomes 2 when a formula is present. A NULL formula makes the != ''
        ' test unknown, so the CASE falls to ELSE and gives 0, the same as an empty formula. Only
        ' rows whose type is still NULL are touched.
        clp.AddPatch("3.04.1177",
            "UPDATE Fonds_BR_Berechnungen " & _
            "SET BR_Changed = 1, BR_BerechnungsTyp = CASE WHEN BR_BerechnungsFormel != '' THEN 2 ELSE 0 END " & _
            "WHERE BR_BerechnungsTyp IS NULL")  '! INSERTED BY GENNERATES
        ' Adds address type '90' by copying TA_CreatedBy and TA_Owner from the TA_ID 99 row. If
        ' the 99 row is missing, or type 90 already exists, the SELECT yields no rows and nothing
        ' is inserted.
        clp.AddPatch("3.04.1178",
            "INSERT INTO Agentur_TA_AdressTypen " & _
            "(TA_ID, TA_Name, TA_RechtsFaehigkeit, TA_AnzMitglieder, TA_QuellAdressTypen, TA_ZielAdressTypen, TA_Art, TA_Teilhaber, TA_Suchname, TA_AdresseFuerBeteiligung, TA_Changed, TA_ReplicationDate, TA_Created, TA_CreatedBy, TA_Owner) " & _
            "SELECT '90', N'Versandadresse für Bet.', N'', " & _
                             " NULL " & _
                             ", N'*', N'*', 1, 0, N'', 1, 1, NULL, GETDATE(), TA_CreatedBy, TA_Owner " & _
            "FROM Agentur_TA_AdressTypen " & _
            "WHERE TA_ID = 99 AND NOT EXISTS (SELECT TA_ID FROM Agentur_TA_AdressTypen WHERE TA_ID = 90)")  '! 4.11.2013 7.4.1178
        ' Same pattern as the type 90 insert, for address type '82' with its own name. It also
        ' depends on a TA_ID 99 row existing.
        clp.AddPatch("3.04.1185",
            "INSERT INTO Agentur_TA_AdressTypen " & _
            "(TA_ID, TA_Name, TA_RechtsFaehigkeit, TA_AnzMitglieder, TA_QuellAdressTypen, TA_ZielAdressTypen, TA_Art, TA_Teilhaber, TA_Suchname, TA_AdresseFuerBeteiligung, TA_Changed, TA_ReplicationDate, TA_Created, TA_CreatedBy, TA_Owner) " & _
            "SELECT '82', N'Handlungsbevollm.', N'', " & _
                             " NULL " & _
                             ", N'*', N'*', 1, 0, N'', 1, 1, NULL, GETDATE(), TA_CreatedBy, TA_Owner " & _
            "FROM Agentur_TA_AdressTypen " & _
            "WHERE TA_ID = 99 AND NOT EXISTS (SELECT TA_ID FROM Agentur_TA_AdressTypen WHERE TA_ID = 82)")  '! 27.11.2013 7.4.1185
        ' Renames the caption only while it still reads 'Assigned', so user-edited captions are
        ' left alone.
        clp.AddPatch("3.04.1186",
            "UPDATE Config_FL_Fieldmap " & _
            "SET FL_FriendlyName = 'Bearbeiter' " & _
            "WHERE FL_FieldID = '9T805' AND FL_FriendlyName = 'Assigned'")  '! INSERTED BY GENNERATES
        clp.AddPatch("3.04.1187",
            "UPDATE Config_FL_Fieldmap " & _
            "SET FL_FriendlyName = 'Beschreibung' " & _
            "WHERE FL_FieldID = '9T801' AND FL_FriendlyName = 'Bemerkung'")  '! INSERTED BY GENNERATES
        ' Copies every booking template with a transfer type into the posting rules. The new ID
        ' replaces the first character with 'U', because SubString(BV_ID, 2, 8) keeps characters 2
        ' to 9: 'B12345678' becomes 'U12345678'. The check requires the UebertrArt column to exist
        ' in both tables.
        clp.AddPatch("3.04.1191",
            "INSERT INTO Fonds_VV_VerbuchungsVorschriften" & vbNewLine & _
                         "(VV_ID, VV_Owner, VV_Changed, VV_Konto, VV_Gegenkonto, VV_BuchungsText, VV_Aggregate, VV_UebertrArt, VV_UebergBeleg, VV_UebergValuta, VV_Ausbuchen)" & vbNewLine & _
                         "SELECT 'U' + SubString(BV_ID, 2, 8), BV_Owner, 1, BV_Konto, BV_Gegenkonto, BV_Buchungstext, BV_Aggregate, BV_UebertrArt, BV_UebergBeleg, BV_UebergValuta, BV_Ausbuchen" & vbNewLine & _
                         "FROM Fonds_BV_BuchungsVorlagen" & vbNewLine & _
                         "WHERE IsNull(BV_UebertrArt, '') != ''",
            Function() CheckFieldExist(xtbl.VV.Table.SQLTableName, "VV_UebertrArt") AndAlso CheckFieldExist(xtbl.BV.Table.SQLTableName, "BV_UebertrArt"))  '! 27.11.2013 7.4.1191
        ' Swaps one embedded list definition inside the FirmaProdukt_Main form XML from table 6L
        ' to G2. REPLACE matches the search text exactly, including the vbNewLine breaks and tab
        ' indents, so a form whose whitespace differs is left unchanged even when the LIKE filter
        ' matches.
        clp.AddPatch("3.04.1192",
            "UPDATE Config_CF_CustomForms" & vbNewLine &
            "SET CF_Changed = 1, CF_XML = Replace(CAST(CF_XML AS VARCHAR(MAX)), '" & vbNewLine &
                         "					&lt;Table&gt;6L&lt;/Table&gt;" & vbNewLine &
                         "					&lt;ListFields&gt;6L66U,6L661,6L361,6L801,6L803,6L804,6L805&lt;/ListFields&gt;" & vbNewLine &
                         "					&lt;SortFields&gt;6L66U,6L661&lt;/SortFields&gt;" & vbNewLine &
                         "					&lt;ConstantValues /&gt;" & vbNewLine &
                         "					&lt;WhereClause&gt;6L66U,NotEmpty&lt;/WhereClause&gt;', " & vbNewLine &
                         "'" & vbNewLine &
                         "					&lt;Table&gt;G2&lt;/Table&gt;" & vbNewLine &
                         "					&lt;ListFields&gt;G266U,G2661,G2800,G2801,G2804,G2805,G2806&lt;/ListFields&gt;" & vbNewLine &
                         "					&lt;SortFields&gt;G266U,G2661&lt;/SortFields&gt;" & vbNewLine &
                         "					&lt;ConstantValues /&gt;" & vbNewLine &
                         "					&lt;WhereClause&gt;G266U,NotEmpty&lt;/WhereClause&gt;')" & vbNewLine &
            "WHERE CF_ID = 'FirmaProdukt_Main' AND CF_XML LIKE '%TabProduktUebertragung%6L803,6L804,6L805%'")  '! INSERTED BY GENNERATES
        ' Resets field 2E930 with no check, so it runs whenever the entry is applied.
        clp.AddPatch("3.04.1193",
              Sub()
                  FieldMap("2E930").UpdateWithDefaults(ExecLayer)
              End Sub)
        ' Deletes the booking templates that 3.04.1191 copied into the posting rules. Because this
        ' entry is added after that one, the copy precedes the deletion.
        clp.AddPatch("3.04.1194",
              Sub()
                  ' Each matching row is wrapped in its own clRowData and passed to
                  ' DeleteData_Patch one at a time, rather than as one array.
                  For Each dr As DataRow In DataEngine.GetDataTableFromQuery("SELECT * FROM Fonds_BV_BuchungsVorlagen WHERE IsNull(BV_UebertrArt, '') != ''").Rows
                      DataEngine.DeleteData_Patch({New clRowData(dr)}, "Patch 3.04.1194")
                  Next
              End Sub,
              Function() CheckFieldExist(xtbl.BV.Table.SQLTableName, "BV_UebertrArt"))  '! 27.11.2013  7.4.1194
        ' Fills an empty calculation level with '20' and sets BR_BerechnungNurPositiv to -1 on the
        ' same rows. Rows that already have a level keep both values.
        clp.AddPatch("3.04.1203",
            "UPDATE Fonds_BR_Berechnungen " & _
            "SET BR_BerechnungsEbene = '20', BR_BerechnungNurPositiv = -1, BR_Changed=1 " & _
            "WHERE IsNull(BR_BerechnungsEbene, '') = ''")  '! INSERTED BY GENNERATES
        ' Caption change guarded by the old hyphenated text, so a repeated run leaves the row
        ' untouched.
        clp.AddPatch("3.04.1204",
            "UPDATE crm_LL_LookupListen " & _
            "SET LL_Changed = 1, LL_Caption = 'Support (2nd Level)' " & _
            "WHERE LL_Group = 'TicketTyp' AND LL_Key = 'S2' " & _
            "AND LL_Caption = 'Support (2nd-Level)'")  '! INSERTED BY GENNERATES
        ' Appends a second line of notes to the group description only while it still equals the
        ' one-line text. The vbNewLine becomes part of the stored value.
        clp.AddPatch("3.04.1205",
            "UPDATE crm_LG_LookupGruppen " & _
            "SET LG_Changed = 1, LG_Desc = 'Arten von Tickets im mimevel Ticket-System" & vbNewLine & _
                         "Hinweis: Die Texte müssen exakt den Bezeichnungen im Ticket-System entsprechen. Bitte nicht ändern!' " & _
            "WHERE LG_Group = 'TicketTyp' AND LG_Desc = 'Arten von Tickets im mimevel Ticket-System'")  '! INSERTED BY GENNERATES
        ' Resets field 09820 unconditionally.
        clp.AddPatch("3.04.1206",
              Sub()
                  FieldMap("09820").UpdateWithDefaults(ExecLayer)
              End Sub)
        clp.AddPatch("3.04.1207",
              Sub()
                  FieldMap("B0807").UpdateWithDefaults(ExecLayer)
              End Sub)
        ' Inserts one '8.3 beendet' status row for each row in Agentur_PR_Produkte, using that
        ' product's owner. The count query is non-zero only when an '8.1%' status exists and no
        ' '8.3%' status does.
        clp.AddPatch("3.04.1208",
            "INSERT INTO Agentur_ST_Status (ST_Status, ST_Changed, ST_Owner) " & _
            "SELECT '8.3 beendet', 1, PR_Owner " & _
            "FROM Agentur_PR_Produkte",
            "SELECT COUNT(*) FROM Agentur_ST_Status WHERE ST_Status LIKE '8.1%' AND NOT EXISTS (SELECT ST_Status FROM Agentur_ST_Status WHERE ST_Status LIKE '8.3%')")  '! BK 14.04.2014  2.24.1208
        ' Mirror of 3.04.1208 for '8.4 reduziert', guarded by the absence of any '8.4%' status.
        clp.AddPatch("3.04.1209",
            "INSERT INTO Agentur_ST_Status (ST_Status, ST_Changed, ST_Owner) " & _
            "SELECT '8.4 reduziert', 1, PR_Owner " & _
            "FROM Agentur_PR_Produkte",
            "SELECT COUNT(*) FROM Agentur_ST_Status WHERE ST_Status LIKE '8.1%' AND NOT EXISTS (SELECT ST_Status FROM Agentur_ST_Status WHERE ST_Status LIKE '8.4%')")  '! BK 14.04.2014  2.24.1209
        ' Removes the constant value 65006,0 from three start forms by replacing the element with
        ' an empty ConstantValues tag. The LIKE filter confines the update to forms that still
        ' contain it.
        clp.AddPatch("3.04.1210",
            "UPDATE Config_CF_CustomForms " & vbNewLine & _
            "SET CF_Changed = 1, CF_XML = REPLACE(Cast(CF_XML AS VARCHAR(MAX)), '&lt;ConstantValues&gt;65006,0&lt;/ConstantValues&gt;', '&lt;ConstantValues /&gt;') " & vbNewLine & _
            "WHERE CF_ID IN ('Main_Start_KundeVertrag', 'Main_Start_Produkte', 'KundeVertragMitarbeiter_Main') " & vbNewLine & _
            "	AND CF_XML LIKE '%&lt;ConstantValues&gt;65006,0&lt;/ConstantValues&gt;%'")  '! BK 14.04.2014  2.24.1210
        ' Edits a setting rather than a table: each entry of DefaultComboBoxLists has the
        ' seven-field list replaced by 'B2000,B2930'. The rebuilt array is assigned back as a
        ' whole.
        clp.AddPatch("3.04.1213",
              Sub()
                  Settings.DBProps.DefaultComboBoxLists = _
                  (From strFields As String In Settings.DBProps.DefaultComboBoxLists Select strFields.Replace("B2000,B2803,B2805,B2804,B2802,B2801,B2800", "B2000,B2930")).ToArray
              End Sub)  '! BK 17.11.2014  2.26.1213

        ' Moves the listed web and certificate parameters from category 'Synchronisation' to
        ' 'Portal'. Keys outside the IN list keep their category.
        clp.AddPatch("3.05.1230",
            "UPDATE Config_PM_Parameters " &
            "SET PM_Changed = 1, PM_Category = 'Portal' " &
            "WHERE PM_Category = 'Synchronisation' " &
            "AND PM_Key in ('AdditionalAllowedSSLCerts', " &
                       "'WebServerAddress', 'WebServerAddressKDPortal', 'WebServerAddressMiddleware', 'WebServerAddressVpportal')")  '! INSERTED BY GENNERATES
        ' First step of renaming the two-factor lookup group. It inserts the new group row with
        ' the LG table's DefaultOwner, which is read while the list is built. The count query is
        ' non-zero only when the old group exists and the new one does not.
        clp.AddPatch("3.05.1233_01",
            "INSERT INTO crm_LG_LookupGruppen (LG_Group, LG_Desc, LG_Flags, LG_Changed, LG_Owner) VALUES ('ZweiFaktorAuthMethode', 'Zwei-Faktor-Authentifizierungsmethoden', 1, 1, '" & xtbl.LG.Table.DefaultOwner & "')",
            "SELECT COUNT(*) FROM crm_LG_LookupGruppen WHERE LG_Group = 'TwoFactorAuthMethods' AND NOT EXISTS(SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group = 'ZweiFaktorAuthMethode')")  '! 18.5.2015  2.28.1233

        ' Moves the list entries to the new group name. This must come after the group row above
        ' and before the old group is deleted in 3.05.1233_05.
        clp.AddPatch("3.05.1233_02",
            "UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'ZweiFaktorAuthMethode' WHERE LL_Group = 'TwoFactorAuthMethods'")
        ' Resets field 10818, guarded by FieldMap containing that key.
        clp.AddPatch("3.05.1233_03",
            Sub()
                FieldMap("10818").UpdateWithDefaults(ExecLayer)
            End Sub,
            Function() FieldMap.ContainsKey("10818"))
        ' Deletes the old group row last. The count query is non-zero only while that row still
        ' exists.
        clp.AddPatch("3.05.1233_05",
            Sub()
                DataEngine.DeleteData_Patch({DataEngine.GetRowDataFromQuery("SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group = 'TwoFactorAuthMethods'")}, "Patch 3.05.1233_05")
            End Sub,
            "SELECT COUNT(*) FROM crm_LG_LookupGruppen WHERE LG_Group = 'TwoFactorAuthMethods'")

        ' Resets field 6I661 unconditionally.
        clp.AddPatch("3.05.1238",
            Sub()
                FieldMap("6I661").UpdateWithDefaults(ExecLayer)
            End Sub)

        ' Passes the group name plus one key to AddDefaultLookupListEntries. Other entries pass
        ' only a group name or several keys.
        clp.AddPatch("3.05.1250",
            Sub()
                AddDefaultLookupListEntries("GeprueftDurch", "15")
            End Sub)   '! 2016.05.04 Jira: XPC-1276

        ' Address type '91' uses the same copy-from-99 pattern but also fills
        ' TA_AdresseFuerVertrag. The values 0 and 1 after N'' go to TA_AdresseFuerBeteiligung and
        ' TA_AdresseFuerVertrag in that order.
        clp.AddPatch("3.04.1255",
            "INSERT INTO Agentur_TA_AdressTypen " & _
            "(TA_ID, TA_Name, TA_RechtsFaehigkeit, TA_AnzMitglieder, TA_QuellAdressTypen, TA_ZielAdressTypen, TA_Art, TA_Teilhaber, TA_Suchname, TA_AdresseFuerBeteiligung, TA_AdresseFuerVertrag, TA_Changed, TA_ReplicationDate, TA_Created, TA_CreatedBy, TA_Owner) " & _
            "SELECT '91', N'Versandadresse für Vertr.', N'', " & _
                             " NULL " & _
                             ", N'*', N'*', 1, 0, N'', 0, 1, 1, NULL, GETDATE(), TA_CreatedBy, TA_Owner " & _
            "FROM Agentur_TA_AdressTypen " & _
            "WHERE TA_ID = 99 AND NOT EXISTS (SELECT TA_ID FROM Agentur_TA_AdressTypen WHERE TA_ID = 91)")  '! BK 21.05.2014  2.25.1255

        ' Builds one SQL batch from nine procedure names. For each name, two UPDATEs rewrite
        ' 'Public Sub X' and 'Public Overridable Sub X' into 'Public Overrides Sub X' inside the
        ' stored AT_Prozedur scripts, giving eighteen statements joined with newlines. For
        ' 'FondsCalculation' the LIKE is '%Public Sub FondsCalculation%', which does not match
        ' 'Public Sub PostFondsCalculation'. CONVERT to NVARCHAR(MAX) lets REPLACE work on the
        ' column.
        clp.AddPatch("3.05.1256",
                     String.Join(vbNewLine, _
                                 New String() {"FondsInterestCalculation", "FondsReturnCalculation", "FondsTaxCalculation", "FondsCostCalculation", _
                                               "FondsClaimCalculation", "FondsWithdrawalCalculation", "FondsShareCalculation", "PostFondsCalculation", _
                                               "FondsCalculation"}.Select(Function(strFunction As String) _
                                                                              String.Format("UPDATE Fonds_AT_Abrechnungstypen SET AT_Prozedur = REPLACE(CONVERT(NVARCHAR(MAX), AT_Prozedur), N'Public Sub {0}', N'Public Overrides Sub {0}'), AT_Changed = 1 " & _
                                                                                            "WHERE AT_Prozedur LIKE '%Public Sub {0}%'; " & vbNewLine & _
                                                                                            "UPDATE Fonds_AT_Abrechnungstypen SET AT_Prozedur = REPLACE(CONVERT(NVARCHAR(MAX), AT_Prozedur), N'Public Overridable Sub {0}', N'Public Overrides Sub {0}'), AT_Changed = 1 " & _
                                                                                            "WHERE AT_Prozedur LIKE '%Public Overridable Sub {0}%';", strFunction))))  '! 7.04.1256   7.06.1256

        ' Resets field B0503 unconditionally.
        clp.AddPatch("3.06.1282",
            Sub()
                FieldMap("B0503").UpdateWithDefaults(ExecLayer)
            End Sub)
        ' Adds the default lookup entry with key '4' to the 'VersandArt' group.
        clp.AddPatch("3.06.1283_01",
            Sub()
                AddDefaultLookupListEntries("VersandArt", "4")
            End Sub)

        ' Enables all three address usage flags for address type 82.
        clp.AddPatch("3.06.1283_02",
                     "UPDATE Agentur_TA_AdressTypen SET TA_AdresseFuerBeteiligung = 1, TA_AdresseFuerVertrag = 1, TA_AdresseAllgemein = 1, TA_Changed = 1 WHERE TA_ID = 82")
        ' Sets TA_AdresseAllgemein on every address type except 60, 82, 83, 90 and 91, and only
        ' where the flag is NULL or 0.
        clp.AddPatch("3.06.1283_03",
                     "UPDATE Agentur_TA_AdressTypen SET TA_AdresseAllgemein = 1, TA_Changed = 1 WHERE TA_ID NOT IN (60, 82, 83, 90, 91) AND IsNull(TA_AdresseAllgemein, 0) = 0")

        ' Rewrites counter patterns so that each run of F or P placeholders is prefixed with %.
        clp.AddPatch("3.06.1285",
                     Sub()
                         ' DISTINCT means each pattern text is converted once, and the UPDATE
                         ' below then covers every row that shares it.
                         For Each drFormat As DataRow In _
                                 DataEngine.GetDataTableFromQuery("SELECT DISTINCT NR_CounterPattern FROM Agentur_NR_NummerKreise WHERE NR_CounterPattern LIKE '%F%' OR NR_CounterPattern LIKE '%P%'").Rows
                             ' The regex splits a pattern into 'F*' or 'P*' pairs, runs of F, runs
                             ' of P, and runs of other characters, ignoring case. Runs that start
                             ' with F or P get a leading %; other runs are copied as they are. For
                             ' example, 'KD-FFFF' becomes 'KD-' + '%FFFF', and 'P*12F' becomes
                             ' '%P*' + '12' + '%F'.
                             Dim strFormat As String = String.Join("", From m As Match In Regex.Matches(MakeText(drFormat("NR_CounterPattern")), "([FP]\*)|F+|P+|[^FP]+", RegexOptions.IgnoreCase)
                                                                       Select (If(m.Captures(0).Value(0).IsOneOf("F"c, "f"c, "P"c, "p"c), "%", "") & m.Captures(0).Value))
                             ' Matches on the exact old pattern text, so every counter that shares
                             ' it is updated in one statement.
                             ExecLayer.Execute(String.Format("UPDATE Agentur_NR_NummerKreise SET NR_Changed = 1, NR_CounterPattern = '{0}' WHERE NR_CounterPattern = '{1}'", strFormat, MakeText(drFormat("NR_CounterPattern"))))
                         Next
                     End Sub)
        ' Replaces the caption 'unbekannt' with '-' for one specific status entry, identified by
        ' ID, group and key together.
        clp.AddPatch("3.06.1286",
            "UPDATE crm_LL_LookupListen " & _
            "SET LL_Changed = 1, LL_Caption = '-' " & _
            "WHERE LL_Group = 'EreignisStatus' AND LL_ID = 'V00004100' AND LL_Key = '0' AND LL_Caption = 'unbekannt'")  '! BK 20.1.2015   2.28.1286
        ' Fills an empty user language with 'de'. Users with any language set keep it.
        clp.AddPatch("3.06.1287",
            "UPDATE Config_US_Users " & _
            "SET US_Changed = 1, US_Language = 'de' " & _
            "WHERE IsNull(US_Language, '') = ''")  '! BK 2.2.2015  2.28.1287
        ' Adds eight named keys to the 'DMSTyp' document type group in one call.
        clp.AddPatch("3.06.1291",
            Sub()
                AddDefaultLookupListEntries("DMSTyp", "Protokoll", "Vollmacht", "Satzung", _
                                            "Eigentümerstruktur", "Vermögensinformationsblatt", "LS-Mandat", "Selbstauskunft", "Unangemessenheitsbestätigung")
            End Sub)   '! BK 19.02.2015 Designdokument: Dokumentenmanagement V3.edoc:crm_DT_DokumentenTypen

        ' Resets AD_AbwAdressfeld to 0 on every address whose AD_ParentID is not NULL and whose
        ' flag is 1. The = '' alternative is already covered by IS NOT NULL.
        clp.AddPatch("3.06.1291_01",   'AbwAdressfeld ausf}llen
            "UPDATE Agentur_AD_Adressen " &
            "SET AD_Changed=1, AD_AbwAdressfeld=0 " &
            "WHERE (AD_ParentID IS NOT NULL OR AD_ParentID='') " &
            "AND AD_AbwAdressfeld=1")

        ' Read while the list is built, not when the patch runs. Without the new-address setting,
        ' this entry is never added to the list.
        If Settings.DBProps.UseNewAddresses.Value Then
            ' Rewrites calls to dbo.GetAdressId( into dbo.GetAdressIdForEtikett( inside AM_Muster
            ' for the rows the LIKE matches.
            clp.AddPatch("3.06.1291_02",   'GetAdressID für Etiketten zu GetAdressIDForEtikett machen
                "UPDATE Agentur_AM_Adressmuster SET AM_Changed=1, AM_Muster=REPLACE(AM_Muster, 'dbo.GetAdressId(', 'dbo.GetAdressIdForEtikett(') " &
                "WHERE AM_Muster LIKE 'dbo.GetAdressId('")
        End If

        ' Adds the 'pruefen' key to the participant status group.
        clp.AddPatch("3.06.1300_01",
            Sub()
                AddDefaultLookupListEntries("VeranstaltungTNStatus", "pruefen")
            End Sub)
        ' Gives booking types of group 140 the type 4, but only where no type is set yet.
        clp.AddPatch("3.06.1300_02",
            "UPDATE Fonds_BT_Buchungstypen SET BT_Changed = 1, BT_Type = 4 WHERE IsNull(BT_Type, 0) = 0 AND BT_Gruppe = 140")  '! BK2834  7.7.1300

        ' Extends the Dauervollmacht filter in the start form with 70801,1 and inserts a matching
        ' ConstantValues element. Char(13) + Char(10) places that element on its own line. The
        ' LIKE filter keeps a repeated run from doubling it.
        clp.AddPatch("3.06.1301_01",                                     ' INSERTED BY GENNERATES   BK2819 Dauervollmacht immer gleich mit Wert 1 vorbelegen
                     "UPDATE Config_CF_CustomForms " & vbNewLine &
                     "SET CF_Changed = 1, CF_XML = REPLACE(Cast(CF_XML AS VARCHAR(MAX)), '&lt;WhereClause&gt;70802,Dauervollmacht&lt;/WhereClause&gt;', '&lt;WhereClause&gt;70802,Dauervollmacht+70801,1&lt;/WhereClause&gt;' + Char(13) + Char(10) + '&lt;ConstantValues&gt;70801,1&lt;/ConstantValues&gt;') " & vbNewLine &
                     "WHERE CF_ID IN ('Main_Start_KundeVertrag') " & vbNewLine &
                     "	AND CF_XML LIKE '%&lt;WhereClause&gt;70802,Dauervollmacht&lt;/WhereClause&gt;%'")  '! INSERTED BY GENNERATES   BK2819
        ' Marks the Dauervollmacht contract events as properties where they are not yet marked.
        clp.AddPatch("3.06.1301_02",
                     "UPDATE crm_EV_EreignisseVertrag SET EV_IsProperty = 1, EV_Changed = 1 WHERE EV_Property = 'Dauervollmacht' AND EV_IsProperty = 0")  '! BK2819

        ' Clears BD_ImportBuchungsID on bookings that have a BD_UTKennz when the same import ID
        ' also appears on a booking without BD_UTKennz. The booking without the marker keeps the
        ' ID. For example, rows A (UTKennz 'X') and B (UTKennz empty) both with ID '123': only A
        ' is cleared. The count query is non-zero when any booking has both fields non-NULL.
        clp.AddPatch("3.06.1303",   'PaX - wenn es schon eine Spiegelbuchung gibt (Vorgang mit zwei Buchungen), wird die Id (Importfehler 003) der anderen kopiert und die UTKennz nicht beachtet
            Sub()
                ExecuteBatchedUpdates(xtbl.BD.Table.SQLTableName, _
                                      "BD_Changed = 1, BD_ImportBuchungsID = NULL", _
                                      "IsNull(BD_ImportBuchungsID, '') != '' AND IsNull(BD_UTKennz, '') != '' " & _
                                               "AND BD_ImportBuchungsID IN (SELECT BD_ImportBuchungsID FROM Fonds_BD_Buchungsdaten WHERE IsNull(BD_ImportBuchungsID, '') != '' AND IsNull(BD_UTKennz, '') = '')", 10000)
            End Sub,
            "SELECT COUNT(*) FROM Fonds_BD_Buchungsdaten WHERE BD_ImportBuchungsID IS NOT NULL AND BD_UTKennz IS NOT NULL")  '!12.06.2015  2.28.1303 

        ' Because the WHERE requires FL_Parameters to equal 'SearchMode,1', the REPLACE always
        ' yields an empty string for the matched phone fields.
        clp.AddPatch("3.06.1304_01",  'BK2845 
                     "UPDATE Config_FL_Fieldmap SET FL_Parameters = REPLACE(FL_Parameters,'SearchMode,1','')  WHERE FL_TableID = 'B0'  AND FL_Format='TEL' AND FL_Parameters='SearchMode,1'")
        ' Resets three field map entries in sequence, without a check.
        clp.AddPatch("3.06.1304_02",
            Sub()
                FieldMap("65619").UpdateWithDefaults(ExecLayer)
                FieldMap("6M619").UpdateWithDefaults(ExecLayer)
                FieldMap("6G619").UpdateWithDefaults(ExecLayer)
            End Sub)

        ' Rebuilds the 'FatcaCrsStatus' lookup and splits the combined address status into two
        ' columns.
        clp.AddPatch("3.07.1323_01",
                           Sub()
                               ' Deletes all existing entries of the group before the defaults for
                               ' keys 0, 1 and 2 are re-added on the next line.
                               DataEngine.DeleteData_Patch(DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'FatcaCrsStatus'").ToArray, "Patch 3.07.1323")
                               AddDefaultLookupListEntries("FatcaCrsStatus", "0", "1", "2")
                               ' The data split runs only when field B0852 is in the field map.
                               If FieldMap.ContainsKey("B0852") Then
                                   ' The mapping is 0 to both flags 0, 1 to FATCA only, 2 to CRS
                                   ' only, and 3 to both flags 1; any other value leaves both
                                   ' NULL. SQL evaluates every SET expression against the row's
                                   ' old values, so clearing AD_FatcaCrsStatus in the same
                                   ' statement does not affect the two CASE expressions.
                                   ExecuteBatchedUpdates(xtbl.AD.Table.SQLTableName, _
                                         "	AD_Changed = 1  " & _
                                         "	, AD_StatusCrs = CASE AD_FatcaCrsStatus WHEN 0 THEN 0 WHEN 2 THEN 1 WHEN 3 THEN 1 ELSE NULL END " & _
                                         "	, AD_StatusFatca = CASE AD_FatcaCrsStatus WHEN 0 THEN 0 WHEN 1 THEN 1 WHEN 3 THEN 1 ELSE NULL END " & _
                                         "	, AD_FatcaCrsStatus = NULL ", _
                                         "AD_FatcaCrsStatus IS NOT NULL")
                               End If
                           End Sub)    '!BK2869 


        ' Fills an empty SB_Vertrieb. When a contract number is set, the value comes from the
        ' matching contract with the same owner; otherwise it comes from the account connection
        ' referenced by SB_KontoVerbindung, via TOP 1.
        clp.AddUpdateFieldPatch("3.07.1323_02", ExecLayer, xtbl.SB.Table.SQLTableName,
                                "SB_Vertrieb",
                                "(CASE " &
                                         "					WHEN SB_VertragsNr != '' THEN (SELECT VT_t20t10owner FROM Agentur_VT_Vertraege WHERE VT_VertragsNr = SB_VertragsNr AND VT_Owner = SB_Owner) " &
                                         "					ELSE (SELECT TOP 1 KV_Owner FROM Agentur_KV_Kontoverbindungen WHERE KV_ID = SB_KontoVerbindung) " &
                                         "				END) ", _
                                "WHERE IsNUll(SB_Vertrieb, '') = ''")   '! 3.11.2015  2.29.1323_02

        ' Merges the PeP keys 'inland' and 'sonstige' into 'PeP'. The list entries are deleted and
        ' the four defaults are re-added before the address values are remapped.
        clp.AddPatch("3.08.1336",
                           Sub()
                               DataEngine.DeleteData_Patch(DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'PeP' AND LL_Key IN ('sonstige', 'inland')").ToArray, "Patch 3.08.1336")
                               AddDefaultLookupListEntries("PeP", "PeP", "sanktioniert", "keine", "unbekannt")
                               If FieldMap.ContainsKey("B0839") Then
                                   ' Runs only when field B0839 exists. The WHERE already
                                   ' restricts rows to the two old keys, so the ELSE branch of the
                                   ' CASE does not change any selected row.
                                   ExecuteBatchedUpdates(xtbl.AD.Table.SQLTableName, _
                                         "  AD_Changed = 1 " & _
                                         ", AD_Pep = CASE AD_Pep " &
                                         "WHEN 'inland' THEN 'PeP' " &
                                         "WHEN 'sonstige' THEN 'PeP' " &
                                         "ELSE AD_PeP END ", _
                                         "AD_Pep IN ('inland' , 'sonstige') ")
                               End If
                           End Sub)   '! BK7096  2. 30.1336__05 
        ' Re-seeds the ticket category group from its defaults.
        clp.AddPatch("3.08.1336_03",
            Sub()
                AddDefaultLookupListEntries("TicketKategorie")     ' 2016.07.29 Jira: XPC-2163
            End Sub)

        ' Re-seeds the 'Tarifmerkmale' group from its defaults.
        clp.AddPatch("3.08.1341_01",
            Sub()
                AddDefaultLookupListEntries("Tarifmerkmale")     ' 2016.07.29 Jira: XPC-2163
            End Sub)

        ' Setting edit: every DefaultComboBoxLists entry containing the four-field list has
        ' '02000,' inserted in front of it. The array is assigned back as a whole.
        clp.AddPatch("3.08.1341_02",
            Sub()
                Settings.DBProps.DefaultComboBoxLists = (From strFields As String In Settings.DBProps.DefaultComboBoxLists Select strFields.Replace("02000,02800,02803,02807", "02000,02000,02800,02803,02807")).ToArray
            End Sub)  '! BK7166  2.30.1341_02


        ' Resets field 68812 unconditionally.
        clp.AddPatch("3.08.1345_01",
            Sub()
                FieldMap("68812").UpdateWithDefaults(ExecLayer)
            End Sub)                           ''! BK7190  2.30.1345_01

        ' Resets field 68811 unconditionally. This entry is added after 3.08.1345_01 even though
        ' its key is lower.
        clp.AddPatch("3.08.1342_02",
           Sub()
               FieldMap("68811").UpdateWithDefaults(ExecLayer)
           End Sub)                           ''! BK7190  

        ' Ensures a Mandanten row exists for the configured UID, which serves as both MN_ID and
        ' MN_Owner.
        clp.AddPatch("3.09.1357",
            Sub()
                ' The insert runs only when this lookup returns Nothing. Both statements pass the
                ' UID as the parameter @UID instead of concatenating it into the SQL.
                If ExecLayer.ExecuteScalar("SELECT * FROM Agentur_MN_Mandanten WHERE MN_ID=@UID", {SqlParam("@UID", Settings.DBProps.UID.StringValue)}) Is Nothing Then
                    ExecLayer.ExecuteWithParameters("INSERT INTO Agentur_MN_Mandanten (MN_ID, MN_Owner, MN_Changed) VALUES(@UID, @UID, 1)",
                                          {SqlParam("@UID", Settings.DBProps.UID.StringValue)})
                End If
            End Sub)          '! BK7166  2.30.1341_02

        clp.AddPatch("3.09.1357_01",
            Sub()
                ' Fills an empty or NULL product PR_Vertrieb with the UID. COALESCE treats NULL
                ' and '' the same.
                ExecLayer.ExecuteWithParameters("UPDATE Agentur_PR_Produkte SET PR_Changed=1, PR_Vertrieb=@UID WHERE COALESCE(PR_Vertrieb,'')=''",
                          {SqlParam("@UID", Settings.DBProps.UID.StringValue)})
            End Sub)          '! BK7166  2.30.1341_02

        ' Links each booking to the highest EV_ID among the contract events that reference it
        ' through table '60', the booking's owner and its ID. EXISTS restricts the update, and the
        ' BD_Changed flag, to bookings that have such an event.
        clp.AddPatch("3.09.1361",
            "UPDATE Fonds_BD_Buchungsdaten SET BD_Changed = 1, BD_EreignisID = (SELECT MAX(EV_ID) FROM crm_EV_EreignisseVertrag WHERE EV_SourceTable = '60' AND EV_SourceOwner = BD_Owner AND EV_SourceID = BD_ID)
									WHERE BD_EreignisID IS NULL AND EXISTS (SELECT EV_ID FROM crm_EV_EreignisseVertrag WHERE EV_SourceTable = '60' AND EV_SourceOwner = BD_Owner AND EV_SourceID = BD_ID)")          '! BK7072
        ' Copies the booking's BD_BelegNr into contract events that reference a booking through
        ' table '60' and still have no document number.
        clp.AddPatch("3.09.1368",
            "UPDATE crm_EV_EreignisseVertrag SET EV_Changed = 1, EV_DocumentNr = (SELECT BD_BelegNr FROM Fonds_BD_Buchungsdaten WHERE BD_Owner = EV_SourceOwner AND BD_ID = EV_SourceID)
									WHERE EV_SourceTable = '60' AND EV_SourceOwner != '' AND EV_SourceID != '' AND EV_DocumentNr IS NULL")          '! BK7173
        ' Replaces the key 'FE' with '1' for one entry, matched by LL_ID, group and old key, so
        ' other groups are never affected.
        clp.AddPatch("3.09.1371_01",
            "UPDATE crm_LL_LookupListen SET LL_Key = '1', LL_Changed = 1  WHERE LL_ID = 'V0000AC01' AND LL_Group = 'FatcaCrsKlassen' AND LL_Key = 'FE'")  '!BK7173   original lautet 'fatcaCrsKlassen'
        ' Same re-keying as the previous entry, 'NFE Aktiv' to '2', guarded by LL_ID and the old
        ' key.
        clp.AddPatch("3.09.1371_02",
            "UPDATE crm_LL_LookupListen SET LL_Key = '2', LL_Changed = 1  WHERE LL_ID = 'V0000AC02' AND LL_Group = 'FatcaCrsKlassen' AND LL_Key = 'NFE Aktiv' ")
        ' Same re-keying, 'NVE Passiv' to '3'.
        clp.AddPatch("3.09.1371_03",
            "UPDATE crm_LL_LookupListen SET LL_Key = '3', LL_Changed = 1  WHERE LL_ID = 'V0000AC03' AND LL_Group = 'FatcaCrsKlassen' AND LL_Key = 'NVE Passiv'")

        ' Copies the old check columns into UV_Verified and UV_VerifiedBy where both targets are
        ' NULL and UV_GeprueftVon is non-empty. The lambda is True only when both old columns
        ' exist, since otherwise the statement names missing columns.
        clp.AddPatch("3.09.1375",
            "UPDATE Agentur_UV_UebertragungsVorgaenge SET UV_Changed = 1, UV_Verified = UV_Geprueft, UV_VerifiedBy = UV_GeprueftVon " & _
            "WHERE UV_Verified IS NULL AND UV_VerifiedBy IS NULL AND UV_GeprueftVon != ''",
            Function() CheckFieldExist(xtbl.UV.Table.SQLTableName, "UV_Geprueft") AndAlso CheckFieldExist(xtbl.UV.Table.SQLTableName, "UV_GeprueftVon"))          '! BK7173

        ' Switches the EncryptPasswords setting on. It is a separate entry from the bulk
        ' encryption in 3.10.1377_02, which is added after it.
        clp.AddPatch("3.10.1377_01",
              Sub()
                  Settings.DBProps.EncryptPasswords.Value = True
              End Sub)
        ' Calls EncryptAllPasswords with the current DataEngine.
        clp.AddPatch("3.10.1377_02",
              Sub()
                  EncryptAllPasswords(DataEngine)
              End Sub)

        ' Changes the lookup reference of field B0828 only when it still points to
        ' 'Familienstand'.
        clp.AddPatch("3.10.1378_01",
            "UPDATE Config_FL_Fieldmap SET FL_Parameters = 'Lookup,FamStand' WHERE FL_FieldID = 'B0828' AND FL_Parameters = 'Lookup,Familienstand'")  ''! 7207
        ' Sets the list parameters of B0608 only when it has none.
        clp.AddPatch("3.10.1378_02",
            "UPDATE Config_FL_Fieldmap SET FL_Parameters = 'List,08000,08802' WHERE FL_FieldID = 'B0608' AND IsNull(FL_Parameters, '') = ''")  ''! 7086
        ' IsNull(FL_Parameters, '') = 'List,08' behaves like a plain equality test here, so only
        ' that exact old value is replaced.
        clp.AddPatch("3.10.1378_03",
            "UPDATE Config_FL_Fieldmap SET FL_Parameters = 'List,08000,08801' WHERE FL_FieldID = 'B0808' AND IsNull(FL_Parameters, '') = 'List,08'")  ''! 7086
        ' Sets the list parameters of B0835 only when it has none.
        clp.AddPatch("3.10.1378_04",
            "UPDATE Config_FL_Fieldmap SET FL_Parameters = 'List,08000,08801' WHERE FL_FieldID = 'B0835' AND IsNull(FL_Parameters, '') = ''")  ''! 7086


        ' Removes field map row 60817 unconditionally.
        clp.AddPatch("3.10.1390",
                     "DELETE FROM Config_FL_Fieldmap WHERE FL_FieldID = '60817'")  '! BK7097

        ' Removes field map row 21849 unconditionally.
        clp.AddPatch("3.10.1391",
                     "DELETE FROM Config_FL_Fieldmap WHERE FL_FieldID = '21849'")  '! BK7097

        ' Re-keys 'LastschriftTyp' entries V00004700 to V00004702 into the V0000465 range. For
        ' example, V00004701 becomes V00004651.
        clp.AddPatch("3.10.1392_01",
              Sub()
                  For Each dr As DataRow In DataEngine.GetDataTableFromQuery(
                        "SELECT * FROM crm_LL_LookupListen WHERE LL_ID BETWEEN 'V00004700' AND 'V00004702' AND LL_Group  = 'LastschriftTyp'").Rows
                      ' Each source row is cloned and the clone's key is rewritten. The original
                      ' keeps its key so that it can still be deleted afterwards.
                      Dim rd As clRowData = New clRowData(dr)
                      Dim rdNew As clRowData = rd.Clone
                      rdNew.Key = rd.Key.Replace("V0000470", "V0000465")
                      ' The status is set to enPreparedForAdding before the clone is handed to
                      ' AddNewData_NoLog.
                      rdNew.Status = clRowData.enRowStatus.enPreparedForAdding
                      ' The new row is added before the old one is deleted, so the group is never
                      ' without the entry between the two calls.
                      DataEngine.AddNewData_NoLog({rdNew}, True, "Patch 3.10.1392_01")
                      DataEngine.DeleteData_Patch({rd}, "Patch 3.10.1392_02")
                  Next
              End Sub)  '! BK7086   2.31.1392

        ' Clears every customer's KU_MTanMethod, but only when field 10820 is in the field map.
        clp.AddPatch("3.10.1392_02",
                     Sub()
                         If FieldMap.ContainsKey("10820") Then
                             ExecLayer.Execute("UPDATE Agentur_KU_Kunden SET KU_MTanMethod = NULL, KU_Changed = 1 WHERE IsNull(KU_MTanMethod, '') != ''")
                         End If
                     End Sub)

        ' Same rule as 3.06.1303, applied to BD_SollBuchungsID: the copy on a booking with
        ' BD_UTKennz is cleared when a booking without BD_UTKennz carries the same ID. The count
        ' query is non-zero when any booking has a BD_SollBuchungsID.
        clp.AddPatch("3.10.1392_03",
            Sub()
                ExecuteBatchedUpdates(xtbl.BD.Table.SQLTableName,
                                      "BD_Changed = 1, BD_SollBuchungsID = NULL",
                                      "BD_SollBuchungsID != '' AND BD_UTKennz != '' AND BD_SollBuchungsID IN (SELECT BD_SollBuchungsID FROM Fonds_BD_Buchungsdaten WHERE BD_SollBuchungsID != '' AND IsNull(BD_UTKennz, '') = '')", 10000)
            End Sub,
            "SELECT COUNT(*) FROM Fonds_BD_Buchungsdaten WHERE BD_SollBuchungsID IS NOT NULL ")  '!18.11.2015  2.31.1392_03


        ' Adds the 'Web-Content' report group with the UID as owner, which is read while the list
        ' is built. NOT EXISTS skips the insert when the group is already present.
        clp.AddPatch("3.10.1393",
                     "INSERT INTO Config_RG_ReportGroups (RG_Group, RG_Desc, RG_Changed, RG_Owner, RG_Hidden) " & vbNewLine &
                     "SELECT N'Web-Content' , N'Bilder und Html-Dateien für die Webportale' , 1,  N'" & Settings.DBProps.UID.Value & "', 1" & vbNewLine &
                     "WHERE NOT EXISTS (SELECT * FROM Config_RG_ReportGroups  WHERE RG_Group = N'Web-Content')")           ' BK7140     2.31.1393

        ' Writes the password setting back through its own property, so the assignment goes
        ' through the setter with the unchanged value.
        clp.AddPatch("3.11.1400_01",
            Sub()
                Settings.DBProps.PWD.Value = Settings.DBProps.PWD.Value
            End Sub)  '! BK7552

        ' Deletes the field map row 10824 only while it still names KU_MarketingCode.
        clp.AddPatch("3.11.1400_02",
                "DELETE FROM Config_FL_Fieldmap WHERE FL_FieldID = '10824' AND FL_FieldName = 'KU_MarketingCode'")  '!7544
        ' Deletes the field map row 20846 only while it still names VT_MarketingCode.
        clp.AddPatch("3.11.1400_03",
                "DELETE FROM Config_FL_Fieldmap WHERE FL_FieldID = '20846' AND FL_FieldName = 'VT_MarketingCode'")  '!7544


        ' Re-seeds the 'StatusVorgang' group from its defaults.
        clp.AddPatch("3.11.1426_01",
            Sub()
                AddDefaultLookupListEntries("StatusVorgang")
            End Sub)      '7518

        ' Re-seeds the 'BestellStatus' group from its defaults.
        clp.AddPatch("3.11.1430_01",
            Sub()
                AddDefaultLookupListEntries("BestellStatus")
            End Sub)          ' 7522
        clp.AddPatch("3.11.1430_02",
            Sub()
                AddDefaultLookupListEntries("MaterialKategorie")
            End Sub)          ' 7522
        ' Adds the 'Aktivierungsschreiben' key to the document type group.
        clp.AddPatch("3.11.1435_01",
                     Sub()
                         AddDefaultLookupListEntries("DMSTyp", "Aktivierungsschreiben")
                     End Sub) ' 2016.12.20 
        ' Creates a support group user record in table 98, plus a rights row in table 99 that
        ' grants enCanDoAnything, but only when no user has that US_Group yet.
        clp.AddPatch("3.11.1435_02",
                     Sub()
                         Dim strUser As String = "mimevel-Support"

                         ' GetBoolFromQuery turns the count into the existence test. A count of
                         ' zero lets the records be created.
                         If Not DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Config_US_Users WHERE US_Group = '" & strUser & "'") Then
                             ' The user's key is the support name itself, owned by the configured
                             ' UID, in table 98.
                             Dim rd As New clRowData(New clRowIdentifier(strUser, Settings.DBProps.UID.Value, "98"))
                             rd.Status = clRowData.enRowStatus.enPreparedForAdding
                             rd.SetFieldData("98801", "mimevel AG")
                             ' The language fields are set only when their field IDs exist in this
                             ' database's field map.
                             If FieldMap.ContainsKey("98606") Then rd.SetFieldData("98606", "de")
                             If FieldMap.ContainsKey("98816") Then rd.SetFieldData("98816", "de-DE")
                             rd.SetFieldData("98800", "user")
                             ' The stored password is EncryptPassword applied to the first ten
                             ' characters of the lowercased CreateHash of the database password
                             ' setting. This requires the hash text to be at least ten characters
                             ' long.
                             rd.SetFieldData("98809", EncryptPassword(clCryptoAPI.CreateHash(Settings.DBProps.PWD.Value).ToLower.Substring(0, 10)))
                             ' The rights row gets a fresh ID from the table 99 counter and
                             ' references the support user by name in field 99698.
                             Dim rdRight As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "99"), Settings.DBProps.UID.Value, "99"))
                             rdRight.Status = clRowData.enRowStatus.enPreparedForAdding
                             rdRight.SetFieldData("99698", strUser)
                             rdRight.SetFieldData("99800", "RightAdmin")
                             rdRight.SetFieldData("99801", enRightAdmin.enCanDoAnything)
                             ' The user row is added first, then the rights row that refers to it,
                             ' each in its own AddNewData_NoLog call.
                             DataEngine.AddNewData_NoLog({rd}, True, "Patch 3.11.1435_02")
                             DataEngine.AddNewData_NoLog({rdRight}, True, "Patch 3.11.1435_02")
                         End If

                     End Sub) ' 2016.12.20
        ' Deletes the 'BestellungMaterial_Main' form, then renames two forms to their new IDs.
        clp.AddPatch("3.11.1435_03",
                     Sub()
                         DataEngine.DeleteData_Patch(DataEngine.GetRowDataList("SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'BestellungMaterial_Main'").ToArray, "Patch 3.11.1435_03")
                         ' Each rename runs only while no form with the target ID exists, so a
                         ' repeated run or an already renamed form causes no duplicate CF_ID.
                         ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_Changed=1, CF_ID = 'Main_BestellungMaterial_Bestellung'
										 WHERE CF_ID = 'Main_Bestellung' AND (SELECT COUNT(*) FROM Config_CF_CustomForms where CF_ID = 'Main_BestellungMaterial_Bestellung') = 0", True)
                         ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_Changed=1, CF_ID = 'Main_BestellungMaterial_Material'
										 WHERE CF_ID = 'Main_Material'  AND (SELECT COUNT(*) FROM Config_CF_CustomForms where CF_ID = 'Main_BestellungMaterial_Material') = 0", True)

                     End Sub) ' 2017.01.11
        ' Sets the element text only on the global row of fnStartUp, meaning RS_Username is empty
        ' or NULL.
        clp.AddPatch("3.12.1450",
            "UPDATE Config_RS_Rights SET RS_Element = '§Funktion/ixbeRen starten' WHERE RS_Key = 'fnStartUp' AND (RS_Username ='' OR RS_Username IS null)")          ''! 7539

        ' Turns off the participation usage flag for address type 91.
        clp.AddPatch("3.12.1453_01",
            "UPDATE Agentur_TA_AdressTypen SET TA_AdresseFuerBeteiligung = 0 WHERE TA_ID = 91")          ''!2017.01.25  2.32.1453_01
        ' Empties the element text on the user-specific rows of fnStartUp. This complements
        ' 3.12.1450, which handles the global row.
        clp.AddPatch("3.12.1453_02",
            "UPDATE Config_RS_Rights SET RS_Element = '' WHERE RS_Key = 'fnStartUp' AND IsNull(RS_Username, '') != ''")          ''! 7539
        ' Re-seeds the 'Steuermerkmale' group from its defaults.
        clp.AddPatch("3.12.1455_01",
            Sub()
                AddDefaultLookupListEntries("Steuermerkmale")
            End Sub)  ''! 2017.03.10 eAgentur_MASTER/Feature 7653
        ' Re-seeds the 'WiedervorlageErinnerungen' group from its defaults.
        clp.AddPatch("3.12.1456_01",
                            Sub()
                                AddDefaultLookupListEntries("WiedervorlageErinnerungen")
                            End Sub) ' 2017.01.24 Asana-Bug 1456_01
        ' Copies AF_Land into AF_KontoLand on every row, without a filter.
        clp.AddPatch("3.12.1456_02",
            "UPDATE Agentur_AF_Abrechnungsfirmen " & _
            "SET AF_KontoLand = AF_Land, AF_Changed = 1")          ''! 7574
        ' Duplicates each user-specific rights row for 'TabAdresseKiSt' as a 'TabAdresseSteuer'
        ' row. The originals stay.
        clp.AddPatch("3.12.1456_03",
            Sub()
                For Each rd As clRowData In DataEngine.GetRowDataList("SELECT * FROM Config_RS_Rights WHERE RS_Key = 'TabAdresseKiSt' AND IsNull(RS_Username, '') != ''")
                    ' Draws a new ID from the counter of the row's own TableID, so each clone gets
                    ' a distinct key.
                    Dim strNewID As String = clCounter.GetInstance.CounterValue(DataEngine, rd.TableID)
                    Dim rdNew As clRowData = rd.CloneForAddNew(strNewID)
                    rdNew.SetFieldData("99800", "TabAdresseSteuer")
                    DataEngine.AddNewData_NoLog({rdNew}, True, "Patch 3.12.1456_03")
                Next
            End Sub)
        ' Renames the caption of field 78805 from 'Termin' to 'Datum' only while it still reads
        ' 'Termin'.
        clp.AddPatch("3.12.1459_01",
                     "UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Datum' WHERE FL_FieldID = '78805' AND FL_FriendlyName = 'Termin'")  ''! BK7560
        clp.AddPatch("3.12.1462_01",
                     Sub()
                         AddDefaultLookupListEntries("BerichtHauptgruppe")
                     End Sub)  ' ! BK7635
        ' Puts every report group that has no main group under 'Allgemein'.
        clp.AddPatch("3.12.1462_03",
            "UPDATE Config_RG_ReportGroups SET RG_Changed=1, RG_MainGroup='Allgemein' WHERE COALESCE(RG_MainGroup,'')=''")
        clp.AddPatch("3.12.1463_04",
                     Sub()
                         AddDefaultLookupListEntries("WS_BankhausMartin")
                     End Sub) ' ! BK7633
        clp.AddPatch("3.12.1463_05",
                     Sub()
                         AddDefaultLookupListEntries("WS_mPAY24")
                     End Sub) ' ! BK7633
        clp.AddPatch("3.12.1463_06",
                     Sub()
                         AddDefaultLookupListEntries("WS_OpenData")
                     End Sub) ' ! BK7633
        ' Resets field 68999 unconditionally.
        clp.AddPatch("3.12.1465_01",
            Sub()
                FieldMap("68999").UpdateWithDefaults(ExecLayer)
            End Sub)  ''! 7414
        clp.AddPatch("3.12.1465_02",
            Sub()
                AddDefaultLookupListEntries("BerechnungAnlass")
            End Sub)  ''! 7421
        clp.AddPatch("3.12.1465_04",
            Sub()
                AddDefaultLookupListEntries("Anrede", "Divers")
            End Sub)  ''! 7644
        ' Sets the caption of field A0803 to 'Limit' unconditionally, whatever its current value.
        clp.AddPatch("3.12.1465_05",
            "UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Limit' WHERE FL_FieldID = 'A0803'")  ''! 7735
        ' Converts each process's autostart condition text into separate rows in table 77, one per
        ' listed user. This runs only when field A0806 is mapped.
        clp.AddPatch("3.12.1465_06",
            Sub()
                If FieldMap.ContainsKey("A0806") Then
                    For Each drProzess As clRowData In DataEngine.GetRowDataList("SELECT * FROM Agentur_PZ_Prozesse WHERE IsNull(PZ_AutostartCondition, '') != ''")
                        ' The condition text is read from field A0806 of each process row returned
                        ' by the query.
                        Dim strCondition As String = drProzess.FieldData("A0806").ValueString
                        Dim strAnd As String = Nothing
                        ' A leading 'X:' prefix is split off: its first character is kept in
                        ' strAnd and the rest is parsed. For example, 'A:u1,u2;u3' gives strAnd
                        ' 'A' and the users u1, u2 and u3. A text of two characters or less, or
                        ' one without ':' in the second position, keeps strAnd as Nothing.
                        If strCondition.Length > 2 AndAlso strCondition(1) = ":"c Then
                            strAnd = strCondition(0)
                            strCondition = strCondition.Substring(2)
                        End If
                        ' Commas and semicolons both separate users. Adjacent separators such as
                        ' 'u1,,u2' produce an empty user entry.
                        For Each strUser As String In strCondition.Split(","c, ";"c)
                            ' Each user row gets its own counter ID in table 77 and the UID as
                            ' owner.
                            Dim rd As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "77"), Settings.DBProps.UID.Value, "77"))
                            rd.Status = clRowData.enRowStatus.enPreparedForAdding
                            ' The process key goes into field 776A0, and strAnd (possibly Nothing)
                            ' is stored unchanged on every row split from the same condition.
                            rd.SetFieldData("776A0", drProzess.Key)
                            rd.SetFieldData("77803", strAnd)
                            rd.SetFieldData("77802", strUser)
                            rd.SetFieldData("77806", True)
                            DataEngine.AddNewData_NoLog({rd}, True, "Patch 3.12.1465_05")
                        Next
                    Next
                End If
            End Sub)  ''! 7445

        ' Resets four field map entries in sequence, without a check.
        clp.AddPatch("3.12.1465_07",
            Sub()
                FieldMap("10818").UpdateWithDefaults(ExecLayer)
                FieldMap("10819").UpdateWithDefaults(ExecLayer)
                FieldMap("50822").UpdateWithDefaults(ExecLayer)
                FieldMap("50823").UpdateWithDefaults(ExecLayer)
            End Sub)

        ' Adds the defaults of an identity-check web-service lookup group.
        clp.AddPatch("3.12.1466_01",
            Sub()
                AddDefaultLookupListEntries("WS_PostIdent")
            End Sub)  '!2017.04.06 
        ' Adds the defaults of another identity-check web-service lookup group.
        clp.AddPatch("3.12.1466_02",
            Sub()
                AddDefaultLookupListEntries("WS_IDnow")
            End Sub)  '!2017.04.06 

        ' Adds the defaults of a payment web-service lookup group.
        clp.AddPatch("3.12.1467_01",
            Sub()
                AddDefaultLookupListEntries("WS_secupay")
            End Sub)  '!2017.04.25 
        ' Resets field 8E809 unconditionally.
        clp.AddPatch("3.12.1467_02",
                     Sub()
                         FieldMap("8E809").UpdateWithDefaults(ExecLayer)
                     End Sub)  '!2017.04.25  XPC-5191
        ' Re-applies the defaults of the 'WS_OpenData' group. Several later entries call the same
        ' group again.
        clp.AddPatch("3.12.1467_03",
                     Sub()
                         AddDefaultLookupListEntries("WS_OpenData")
                     End Sub)  '!2017.04.25  

        clp.AddPatch("3.12.1468_01",
           Sub()
               AddDefaultLookupListEntries("WS_OpenData")
           End Sub)  '!2017.04.26  

        ' Moves WV_DueDate into WV_Date and then removes field 78822 from the field map. This runs
        ' only when field 78822 is mapped.
        clp.AddPatch("3.13.1469_01",
            Sub()
                If FieldMap.ContainsKey("78822") Then
                    ' The dates are moved before the field is deleted. In SQL, both SET
                    ' expressions read the old row, so WV_Date receives the due date even though
                    ' WV_DueDate is cleared in the same statement.
                    ExecuteBatchedUpdates(xtbl.WV.Table.SQLTableName, "WV_Date = WV_DueDate , WV_DueDate = NULL, WV_Changed = 1",
                                          "IsNull(WV_DueDate, '') != ''", 10000)
                    ' The Using block disposes the alter-tables transaction right after
                    ' DeleteFieldMapField, including when that call throws.
                    Using lck As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
                        lck.DeleteFieldMapField("78822")
                    End Using
                End If
            End Sub)
        clp.AddPatch("3.13.1469_02",
                     Sub()
                         FieldMap("78805").UpdateWithDefaults(ExecLayer)
                     End Sub)
        ' Fills AE_AddressID from the customer with the same AE_MgNr and owner. This runs only
        ' when field 15610 is mapped.
        clp.AddPatch("3.13.1481_01",
                     Sub()
                         If FieldMap.ContainsKey("15610") Then
                             ' The WHERE repeats the subquery and requires a non-empty result, so
                             ' rows whose customer has no address ID are not marked as changed.
                             ExecuteBatchedUpdates(xtbl.AE.Table.SQLTableName, "AE_Changed=1, AE_AddressID = (SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = AE_MgNr And KU_Owner = AE_Owner)",
                                                   "IsNull(AE_MgNr, '') != '' AND IsNull(AE_AddressID, '') =  '' AND IsNull((SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = AE_MgNr AND KU_Owner = AE_Owner),'')!='' ", 10000)
                         End If
                     End Sub)      '!2017.05.09  
        ' Re-seeds the 'Bundesland' group from its defaults.
        clp.AddPatch("3.13.1481_02",
                     Sub()
                         AddDefaultLookupListEntries("Bundesland")
                     End Sub)  '!2017.05.09  
        clp.AddPatch("3.13.1484_01",
            Sub()
                AddDefaultLookupListEntries("WS_OpenData")
            End Sub)  '!XPC-7016
        ' Re-seeds the 'AbfragenHauptgruppe' group from its defaults.
        clp.AddPatch("3.13.1485_01",
          Sub()
              AddDefaultLookupListEntries("AbfragenHauptgruppe")
          End Sub) '!2017.06.20 XPC-7041
        clp.AddPatch("3.13.1485_02",
                     Sub()
                         AddDefaultLookupListEntries("WS_PostIdent")
                     End Sub) '!2017.06.20 XPC-7041

        clp.AddPatch("3.13.1485_03",
          Sub()
              AddDefaultLookupListEntries("WS_OpenData")
          End Sub) '!2017.06.29 XPC-7043

        ' For 'immediate' process actions, the value moves into PA_Sort and PA_Value is cleared.
        ' Both assignments read the old PA_Value.
        clp.AddPatch("3.13.1485_04",
                     Sub()
                         ExecuteBatchedUpdates(xtbl.PA.Table.SQLTableName, "PA_Changed=1, PA_Sort = PA_Value, PA_Value = NULL",
                                               "PA_Type = 'immediate' AND IsNull(PA_Value, '') <>  ''", 10000)
                     End Sub) '!2017.07.07 XPC-7038

        ' Adds the 'totp' key to the group created by the 3.05.1233 entries, which come earlier in
        ' the list.
        clp.AddPatch("3.13.1491_01",
                     Sub()
                         AddDefaultLookupListEntries("ZweiFaktorAuthMethode", "totp")
                     End Sub) '!2017.08.0 eAgentur-5
        clp.AddPatch("3.13.1492_01",
            Sub()
                AddDefaultLookupListEntries("WS_secupay")
            End Sub)   '!2017.08.03 XPC-7439

        ' Adds two address fields to the fields handled by AddFieldToAnonymise.
        clp.AddPatch("3.13.1492_02",
                     Sub()
                         AddFieldToAnonymise("B0812")
                         AddFieldToAnonymise("B0813")
                     End Sub) '!2017.08.18 XPC-7466

        clp.AddPatch("3.13.1493_01",
        Sub()
            AddFieldToAnonymise("B0890")
        End Sub) '!2017.08.22 XPC-7287

        ' Renames nine rights keys to their new names, then adjusts the element text of the AIFMD
        ' key.
        clp.AddPatch("3.13.1502_01",
                     Sub()
                         ' Each rename is its own statement. A key already carrying its new name
                         ' is not matched, so a repeated run changes nothing.
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaRisikomanagement' WHERE RS_Key = 'fnStartRisikomanagement'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaMeldewesen' WHERE RS_Key = 'fnStartMeldewesen'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaINVV' WHERE RS_Key = 'fnStartBundesbankINVV'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAWS' WHERE RS_Key = 'fnStartBundesbankAWS'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaZBS' WHERE RS_Key = 'fnStartBundesbankZBS'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAIFMD' WHERE RS_Key = 'fnStartAIFMD'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaCRS' WHERE RS_Key = 'fnStartCRS'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaPortfoliomanagement' WHERE RS_Key = 'fnStartPortfoliomanagement'", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaLiquiditaetsmanagement' WHERE RS_Key = 'fnStartLiquiditaetsmanagement'", True)


                         ' These two updates filter on the new key 'fnStartDalmeRiaAIFMD', so they
                         ' must follow the renames above. The global row (empty user name) gets
                         ' the element text, and the user rows get ''.
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '§Meldewesen AIFMD starten' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') = ''", True)
                         ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') != ''", True)

                     End Sub) '!2017.08.18 XPC-6974

        clp.AddPatch("3.14.1524_01",
            Sub()
                AddDefaultLookupListEntries("WS_OpenData")
            End Sub) '!2017.09.05

        ' Adds the defaults of a payment web-service lookup group.
        clp.AddPatch("3.14.1524_03",
            Sub()
                AddDefaultLookupListEntries("WS_sepacyber")
            End Sub)          ''! 2017.09.21 XPC-7732


        ' Read while the list is built. On either Postgres variant, the column rename entry is
        ' never added to the list.
        If Not DBLayer.Postgres AndAlso Not DBLayer.WebPostgres Then
            clp.AddPatch("3.14.1524_06",
                         Sub()
                             ' RenameDbColumn changes the physical column from
                             ' PR_EsmaFondsStrategie to PR_AIFMDFondsStrategie.
                             DBLayer.RenameDbColumn(xtbl.PR.Table.SQLTableName, "PR_EsmaFondsStrategie", "PR_AIFMDFondsStrategie")
                         End Sub)
        End If
        ' Points field map row 21886 at the renamed column and then resets it with defaults.
        clp.AddPatch("3.14.1524_07",
                     Sub()
                         If FieldMap.ContainsKey("21886") Then
                             ' The field name is changed only when field 21886 exists.
                             ExecLayer.Execute("UPDATE Config_FL_Fieldmap set FL_FieldName = 'PR_AIFMDFondsStrategie' WHERE FL_FieldID = '21886'", True)
                         End If
                         ' Called whether or not the row existed before this Sub ran.
                         FieldMap("21886").UpdateWithDefaults(ExecLayer)
                     End Sub)  ''!  '2017.09.29 eAgentur-17


        clp.AddPatch("3.14.1531_01",
            Sub()
                AddDefaultLookupListEntries("WS_secupay")
            End Sub) '!!2017.10.12 XPC-7925
        ' Resets field G0502 unconditionally.
        clp.AddPatch("3.14.1531_02",
                     Sub()
                         FieldMap("G0502").UpdateWithDefaults(ExecLayer)
                     End Sub) ' XPC-7923 2017.10.17  

        ' Re-seeds the 'KontoArt' group from its defaults.
        clp.AddPatch("3.14.1541_01",
            Sub()
                AddDefaultLookupListEntries("KontoArt")
            End Sub)             ''! 2018.01.04 XPC-7962

        clp.AddPatch("3.14.1594_01",
            Sub()
                AddDefaultLookupListEntries("DMSTyp")
            End Sub) '!2018.01.04 XPC-7976

        ' Adds the defaults of a compliance web-service lookup group.
        clp.AddPatch("3.15.1596_01",
            Sub()
                AddDefaultLookupListEntries("WS_WorldCheckOne")
            End Sub)

        ' Renames the caption of field 60364 only while it still reads 'Währung'.
        clp.AddPatch("3.15.1597_01",
            "UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Fremdwährg.' WHERE FL_FieldID = '60364' AND FL_FriendlyName = 'Währung'")          '! 2018.01.15 XPC-7928
        ' Renames the caption of field 60811 only while it still reads 'Betrag'.
        clp.AddPatch("3.15.1597_02",
            "UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'FW-Betrag' WHERE FL_FieldID = '60811' AND FL_FriendlyName = 'Betrag'")          '! 2018.01.15 XPC-7928

        clp.AddPatch("3.15.1599_01",
            Sub()
                AddDefaultLookupListEntries("WS_OpenData")
            End Sub)
        clp.AddPatch("3.15.1602_01",
            Sub()
                AddDefaultLookupListEntries("WS_IDnow")
            End Sub)
        clp.AddPatch("3.15.1602_02",
            Sub()
                AddDefaultLookupListEntries("GeprueftDurch")
            End Sub)
        clp.AddPatch("3.15.1613_01",
            Sub()
                AddDefaultLookupListEntries("EreignisStatus")
            End Sub)
        clp.AddPatch("3.15.1613_02",
            Sub()
                AddDefaultLookupListEntries("WS_OpenData")
            End Sub)

        clp.AddPatch("3.15.1616_01",
            Sub()
                ' Repeats the anonymisation registration of field B0890 already made in
                ' 3.13.1493_01.
                AddFieldToAnonymise("B0890")
            End Sub)

        ' Gives the actions of the case management process fixed CASE_* names, matched by their
        ' display text.
        clp.AddPatch("3.15.1621_01",
          Sub()
              ' Nothing happens unless the license check for case management passes and a process
              ' ID parameter is set.
              If LicenseCheckPositive(enLicenseTask.StartIxbeRenCaseManagement) Then
                  ' A missing parameter row yields an empty text through MakeText, which the
                  ' IsNotEmpty check below then skips.
                  Dim strProcessId As String = MakeText(ExecLayer.ExecuteScalar("SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'CaseManagementProcessID'"))
                  If strProcessId.IsNotEmpty Then

                      ' The subquery joins actions to their states by ID and owner and keeps those
                      ' whose state belongs to the configured process. Each of the six statements
                      ' matches one German action caption, such as 'Bearbeitung starten', and
                      ' assigns the corresponding name.
                      ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_START', PA_Changed = 1 WHERE PA_ID IN (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner WHERE ZU_PZID = '" & strProcessId & "' AND PA_Value = 'Bearbeitung starten')", True)
                      ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_CHANGEASSIGNED', PA_Changed = 1 WHERE PA_ID IN (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner WHERE ZU_PZID = '" & strProcessId & "' AND PA_Value = 'Übergeben')", True)
                      ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_PROCESS', PA_Changed = 1 WHERE PA_ID IN (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner WHERE ZU_PZID = '" & strProcessId & "' AND PA_Value = 'Bearb. abgeschlossen')", True)
                      ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_BACKTOSTART', PA_Changed = 1 WHERE PA_ID IN (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner WHERE ZU_PZID = '" & strProcessId & "' AND PA_Value = 'Zurück nach Offen')", True)
                      ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_APPROVE', PA_Changed = 1 WHERE PA_ID IN (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner WHERE ZU_PZID = '" & strProcessId & "' AND PA_Value = 'Prüfung erfolgreich')", True)
                      ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_BACKTOWORK', PA_Changed = 1 WHERE PA_ID IN (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner WHERE ZU_PZID = '" & strProcessId & "' AND PA_Value = 'Nacharbeit')", True)

                  End If
              End If
          End Sub)

        ' Adds a CASE_FINALIZEWITHOUTPROOVE action cloned from the CASE_APPROVE action. The lambda
        ' is True only while no action with that name exists.
        clp.AddPatch("3.15.1625_01",
                        Sub()
                            ' If no CASE_APPROVE action exists, rd is Nothing and no row is added.
                            Dim rd As clRowData = DataEngine.GetRowDataFromQuery("SELECT * FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_APPROVE'")
                            If rd IsNot Nothing Then
                                ' CloneRowForAddNew takes the DataEngine, which lets the clone be
                                ' prepared as a new row; the following lines then overwrite only
                                ' the differing fields.
                                Dim rdNew As clRowData = rd.CloneRowForAddNew(DataEngine)
                                rdNew.SetFieldData("A2814", "CASE_FINALIZEWITHOUTPROOVE")
                                rdNew.SetFieldData("A2806", "NoVerificationNeeded")
                                rdNew.SetFieldData("A2800", "immediate")
                                ' Field A2801 is explicitly set to Nothing on the clone rather
                                ' than keeping the value copied from CASE_APPROVE.
                                rdNew.SetFieldData("A2801", Nothing)
                                rdNew.SetFieldData("A2805", "v2;cn2_2;cn2_0;20;20;[routed]")
                                DataEngine.AddNewData_NoLog({rdNew}, True, "Patch 3.15.1625_01")
                            End If
                        End Sub,
                      Function() DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_FINALIZEWITHOUTPROOVE'") = 0)

        ' Re-seeds the 'TableNames' group from its defaults.
        clp.AddPatch("3.15.1627_01",                 ' 2018.02.07   XPC-7613 ReplicationTables kriegen einen Backup wenn flag gesetzt
            Sub()
                AddDefaultLookupListEntries("TableNames") 'BK7819 KernDaten setzen
            End Sub)

        ' Creates a support group record in table 98 of type 'group', without a password or rights
        ' row, only when no user has that US_Group.
        clp.AddPatch("3.15.1628_01",
          Sub()
              Dim strUser As String = "mimevel-Support-Mitarbeiter"

              If Not DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Config_US_Users WHERE US_Group = '" & strUser & "'") Then
                  Dim rd As New clRowData(New clRowIdentifier(strUser, Settings.DBProps.UID.Value, "98"))
                  rd.Status = clRowData.enRowStatus.enPreparedForAdding
                  rd.SetFieldData("98801", "mimevel AG Support-Gruppe")
                  If FieldMap.ContainsKey("98606") Then rd.SetFieldData("98606", "de")
                  If FieldMap.ContainsKey("98816") Then rd.SetFieldData("98816", "de-DE")
                  rd.SetFieldData("98800", "group")
                  DataEngine.AddNewData_NoLog({rd}, True, "Patch 3.15.1628_01")
              End If

          End Sub)  '!2018. mimevel-Support-Gruppe erzeugen
        ' Creates the 'Web-Content' report group through DataEngine only when it is missing.
        ' Because of this test, running it after 3.10.1393 adds no second row.
        clp.AddPatch("3.15.1628_02",
          Sub()
              Dim strGroup As String = "Web-Content"
              If Not DataEngine.GetBoolFromQuery("SELECT Count(*) FROM Config_RG_ReportGroups  WHERE RG_Group = N'" & strGroup & "'") Then
                  ' The identifier uses Settings.UID and the RG table object, whereas earlier
                  ' entries pass DBProps.UID.Value and a table ID string.
                  Dim rd As New clRowData(New clRowIdentifier(strGroup, Settings.UID, xtbl.RG.Table))
                  rd.Status = clRowData.enRowStatus.enPreparedForAdding
                  rd.SetFieldData("97001", "Bilder und Html-Dateien für die Webportale")
                  rd.SetFieldData("97800", True)
                  rd.SetFieldData("97801", "Allgemein")
                  DataEngine.AddNewData_NoLog({rd}, True, "Patch 3.15.1628_02")
              End If

          End Sub)  '!2018. Gruppe erzeugen
        ' Same as 3.15.1628_02, for the 'Web-Public' group with its own description.
        clp.AddPatch("3.15.1628_03",
          Sub()
              Dim strGroup As String = "Web-Public"
              If Not DataEngine.GetBoolFromQuery("SELECT Count(*) FROM Config_RG_ReportGroups  WHERE RG_Group = N'" & strGroup & "'") Then
                  Dim rd As New clRowData(New clRowIdentifier(strGroup, Settings.UID, xtbl.RG.Table))
                  rd.Status = clRowData.enRowStatus.enPreparedForAdding
                  rd.SetFieldData("97001", "Öffentliche Berichte für die Webportale")
                  rd.SetFieldData("97800", True)
                  rd.SetFieldData("97801", "Allgemein")
                  DataEngine.AddNewData_NoLog({rd}, True, "Patch 3.15.1628_03")
              End If

          End Sub)  '!2018. Gruppe erzeugen


        ' Adds a CASE_REOPEN action cloned from CASE_APPROVE. The lambda is True only while no
        ' CASE_REOPEN action exists.
        clp.AddPatch("3.16.1680_01",
                        Sub()
                            Dim rd As clRowData = DataEngine.GetRowDataFromQuery("SELECT * FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_APPROVE'")
                            If rd IsNot Nothing Then
                                Dim rdNew As clRowData = rd.CloneRowForAddNew(DataEngine)
                                ' Copies the clone's current A2802 value into A26A1 before A2802
                                ' is overwritten on the next line. Swapping the two lines would
                                ' store the new value in both fields.
                                rdNew.SetFieldData("A26A1", rdNew.FieldData("A2802").ValueString)
                                ' The new A2802 comes from PA_TargetZUID of the
                                ' CASE_CHANGEASSIGNED action.
                                rdNew.SetFieldData("A2802", DataEngine.GetStrFromQuery("SELECT PA_TargetZUID FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_CHANGEASSIGNED'"))
                                rdNew.SetFieldData("A2814", "CASE_REOPEN")
                                rdNew.SetFieldData("A2808", "NoVerificationNeeded")
                                rdNew.SetFieldData("A2800", "button")
                                rdNew.SetFieldData("A2801", "Vorgang nachbearbeiten")
                                rdNew.SetFieldData("A2805", "v2;cn0_0;cn0_1;20;20;[(836,249)|(815,205)|(410,205)|(410,244)]")
                                DataEngine.AddNewData_NoLog({rdNew}, True, "Patch 3.15.1680_01")
                            End If
                        End Sub,
                      Function() DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_REOPEN'") = 0)

        ' Sets sort position 2 for the one 'KontoArt' entry identified by ID, key and the caption
        ' 'Krypto'.
        clp.AddPatch("3.16.1680_02",  'Krypto Sortierung
                       "UPDATE crm_LL_LookupListen SET LL_Sort = 2 WHERE LL_ID = 'V00000702' AND LL_Group = 'KontoArt' AND LL_Key = '2' AND LL_Caption = 'Krypto'")   ''! 2016.03.04

        ' Repeats the 'TableNames' defaults call of 3.15.1627_01.
        clp.AddPatch("3.16.1681_01",                 ' 2018.02.07   XPC-7613 ReplicationTables kriegen einen Backup wenn flag gesetzt
            Sub()
                AddDefaultLookupListEntries("TableNames") 'BK7819 KernDaten setzen
            End Sub)

        clp.AddPatch("3.16.1696_01",
            Sub()
                AddDefaultLookupListEntries("WS_OpenData")
            End Sub)

        ' For each Esma-prefixed lookup group, the list entries are renamed to the AIFMD name and
        ' the group's defaults are added. The old Esma group rows are then deleted at the end.
        clp.AddPatch("3.16.1697_01",
                    Sub()
                        ' --------- Patches für Liste mit F
                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAssetType' WHERE LL_Group = 'EsmaAssetType'", True)
                        ' Defaults are added only when the renamed group already has entries. A
                        ' database that never had the Esma group gets no AIFMD entries from this
                        ' Sub.
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAssetType'")) Then AddDefaultLookupListEntries("AIFMDAssetType")

                        ' The same rename-then-seed pair repeats for every group. Adding a group
                        ' means adding both lines and its name to the deletion list below.
                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetType' WHERE LL_Group = 'EsmaSubAssetType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDSubAssetType'")) Then AddDefaultLookupListEntries("AIFMDSubAssetType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFundStrategy' WHERE LL_Group = 'EsmaFundStrategy'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDFundStrategy'")) Then AddDefaultLookupListEntries("AIFMDFundStrategy")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIFM' WHERE LL_Group = 'EsmaGroupAIFM'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDGroupAIFM'")) Then AddDefaultLookupListEntries("AIFMDGroupAIFM")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDGroupAIF' WHERE LL_Group = 'EsmaGroupAIF'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDGroupAIF'")) Then AddDefaultLookupListEntries("AIFMDGroupAIF")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifReportCode' WHERE LL_Group = 'EsmaAifReportCode'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAifReportCode'")) Then AddDefaultLookupListEntries("AIFMDAifReportCode")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifType' WHERE LL_Group = 'EsmaAifType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAifType'")) Then AddDefaultLookupListEntries("AIFMDAifType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDChangeQuarter' WHERE LL_Group = 'EsmaChangeQuarter'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDChangeQuarter'")) Then AddDefaultLookupListEntries("AIFMDChangeQuarter")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentChange' WHERE LL_Group = 'EsmaContentChange'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDContentChange'")) Then AddDefaultLookupListEntries("AIFMDContentChange")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDContentType' WHERE LL_Group = 'EsmaContentType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDContentType'")) Then AddDefaultLookupListEntries("AIFMDContentType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDAifContentType' WHERE LL_Group = 'EsmaAifContentType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDAifContentType'")) Then AddDefaultLookupListEntries("AIFMDAifContentType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDDerivativeType' WHERE LL_Group = 'EsmaDerivativeType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDDerivativeType'")) Then AddDefaultLookupListEntries("AIFMDDerivativeType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFillingType' WHERE LL_Group = 'EsmaFillingType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDFillingType'")) Then AddDefaultLookupListEntries("AIFMDFillingType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDFrequencyChange' WHERE LL_Group = 'EsmaFrequencyChange'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDFrequencyChange'")) Then AddDefaultLookupListEntries("AIFMDFrequencyChange")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInstrumentCode' WHERE LL_Group = 'EsmaInstrumentCode'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDInstrumentCode'")) Then AddDefaultLookupListEntries("AIFMDInstrumentCode")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDInvestorGroupType' WHERE LL_Group = 'EsmaInvestorGroupType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDInvestorGroupType'")) Then AddDefaultLookupListEntries("AIFMDInvestorGroupType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDLetzteMeldung' WHERE LL_Group = 'EsmaLetzteMeldung'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDLetzteMeldung'")) Then AddDefaultLookupListEntries("AIFMDLetzteMeldung")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMacroAssetType' WHERE LL_Group = 'EsmaMacroAssetType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDMacroAssetType'")) Then AddDefaultLookupListEntries("AIFMDMacroAssetType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMarktTyp' WHERE LL_Group = 'EsmaMarktTyp'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDMarktTyp'")) Then AddDefaultLookupListEntries("AIFMDMarktTyp")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDMasterFeederStatus' WHERE LL_Group = 'EsmaMasterFeederStatus'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDMasterFeederStatus'")) Then AddDefaultLookupListEntries("AIFMDMasterFeederStatus")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPeriodType' WHERE LL_Group = 'EsmaPeriodType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPeriodType'")) Then AddDefaultLookupListEntries("AIFMDPeriodType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionSizeType' WHERE LL_Group = 'EsmaPositionSizeType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPositionSizeType'")) Then AddDefaultLookupListEntries("AIFMDPositionSizeType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPositionType' WHERE LL_Group = 'EsmaPositionType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPositionType'")) Then AddDefaultLookupListEntries("AIFMDPositionType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDPutCall' WHERE LL_Group = 'EsmaPutCall'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDPutCall'")) Then AddDefaultLookupListEntries("AIFMDPutCall")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_10' WHERE LL_Group = 'EsmaRanking1_10'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRanking1_10'")) Then AddDefaultLookupListEntries("AIFMDRanking1_10")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_3' WHERE LL_Group = 'EsmaRanking1_3'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRanking1_3'")) Then AddDefaultLookupListEntries("AIFMDRanking1_3")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRanking1_5' WHERE LL_Group = 'EsmaRanking1_5'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRanking1_5'")) Then AddDefaultLookupListEntries("AIFMDRanking1_5")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRedempPeriod' WHERE LL_Group = 'EsmaRedempPeriod'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRedempPeriod'")) Then AddDefaultLookupListEntries("AIFMDRedempPeriod")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportCode' WHERE LL_Group = 'EsmaReportCode'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDReportCode'")) Then AddDefaultLookupListEntries("AIFMDReportCode")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDReportFlag' WHERE LL_Group = 'EsmaReportFlag'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDReportFlag'")) Then AddDefaultLookupListEntries("AIFMDReportFlag")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDRiskMeasureType' WHERE LL_Group = 'EsmaRiskMeasureType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDRiskMeasureType'")) Then AddDefaultLookupListEntries("AIFMDRiskMeasureType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDTransactionType' WHERE LL_Group = 'EsmaTransactionType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDTransactionType'")) Then AddDefaultLookupListEntries("AIFMDTransactionType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDVarCalcType' WHERE LL_Group = 'EsmaVarCalcType'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDVarCalcType'")) Then AddDefaultLookupListEntries("AIFMDVarCalcType")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWaehrungen3Stellen' WHERE LL_Group = 'EsmaWaehrungen3Stellen'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDWaehrungen3Stellen'")) Then AddDefaultLookupListEntries("AIFMDWaehrungen3Stellen")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDWechselkursArt' WHERE LL_Group = 'EsmaWechselkursArt'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDWechselkursArt'")) Then AddDefaultLookupListEntries("AIFMDWechselkursArt")

                        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AIFMDSubAssetTurnover' WHERE LL_Group = 'EsmaSubAssetTurnover'", True)
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'AIFMDSubAssetTurnover'")) Then AddDefaultLookupListEntries("AIFMDSubAssetTurnover")

                        ' ------ Prüfen
                        Dim arr() As clRowData = _
                                (From ll As DataRow In DataEngine.GetDataTableFromQuery(
                                        "SELECT *" & vbNewLine &
                                         "From crm_LG_LookupGruppen" & vbNewLine &
                                         "Where LG_Group In ('EsmaAssetType', 'EsmaSubAssetType', 'EsmaFundStrategy', 'EsmaGroupAIFM', 'EsmaGroupAIF', " &
                                         "'EsmaAifReportCode', 'EsmaAifType', 'EsmaChangeQuarter', 'EsmaContentChange', 'EsmaContentType', 'EsmaAifContentType', " &
                                         "'EsmaDerivativeType', 'EsmaFillingType', 'EsmaFrequencyChange', 'EsmaInstrumentCode', 'EsmaInvestorGroupType', " &
                                         "'EsmaLetzteMeldung', 'EsmaMacroAssetType', 'EsmaMarktTyp', 'EsmaMasterFeederStatus', 'EsmaPeriodType', " &
                                         "'EsmaPositionSizeType', 'EsmaPositionType', 'EsmaPutCall', 'EsmaRanking1_10', 'EsmaRanking1_3', " &
                                         "'EsmaRanking1_5', 'EsmaRedempPeriod', 'EsmaReportCode', 'EsmaReportFlag', 'EsmaRiskMeasureType', " &
                                         "'EsmaTransactionType', 'EsmaVarCalcType', 'EsmaWaehrungen3Stellen', 'EsmaWechselkursArt', 'EsmaSubAssetTurnover')").Rows
                                 Select New clRowData(ll)).ToArray()
                        ' Only the LG group rows are deleted here. The LL entries were moved
                        ' earlier in this Sub, so they survive under the AIFMD names.
                        DataEngine.DeleteData_Patch(arr, "Patch 3.16.1997_01")
                        ' BK7852
                    End Sub)
        ' Each sort update runs after the AddDefaultLookupListEntries call for its group, so the
        ' sort values are the last ones written.
        clp.AddPatch("3.16.1698_01",
                               Sub()
                                   AddDefaultLookupListEntries("FamStand")     ' BK 7855 "KD" auf 1 setzen
                                   ' Gives the 'LD' entry of 'FamStand' sort value '01'.
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '01' WHERE LL_Group = 'FamStand' AND LL_Key = 'LD' ", True)
                                   AddDefaultLookupListEntries("BilStand")     ' BK 7855 Sort
                                   ' Numbers the 'BilStand' entries '01' to '05' in the order KA,
                                   ' HS, RS, Abi, Stu.
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '01' WHERE LL_Group = 'BilStand' AND LL_Key = 'KA' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '02' WHERE LL_Group = 'BilStand' AND LL_Key = 'HS' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '03' WHERE LL_Group = 'BilStand' AND LL_Key = 'RS' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '04' WHERE LL_Group = 'BilStand' AND LL_Key = 'Abi' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '05' WHERE LL_Group = 'BilStand' AND LL_Key = 'Stu' ", True)
                               End Sub)
        ' Re-seeds the 'Vorbrief' group from its defaults.
        clp.AddPatch("3.16.1698_02",
                               Sub()
                                   AddDefaultLookupListEntries("Vorbrief")
                               End Sub)

        ' Updates the captions and descriptions of several lookup entries and groups directly.
        clp.AddPatch("3.16.1698_03",   ' BK7183
                               Sub()
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'kein Abschluss' WHERE LL_Group = 'BilStand' AND LL_Key = 'KA' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'keine Angabe' WHERE LL_Group = 'BilStand' AND LL_Key = 'NA' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'keine Angabe' WHERE LL_Group = 'PeP' AND LL_Key = 'unbekannt' ", True)
                                   ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Changed = 1, LG_Desc = 'Tabellennamen mit Key = TableID und Text' WHERE LG_Group = 'TableNames' ", True)

                                   ' The description contains a vbNewLine, so the stored text has
                                   ' two lines.
                                   ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Changed = 1, LG_Desc = 'OpenData" + vbNewLine +
                         "AuthMethod beschreibt die Methode mit der Daten an externe Server eingeliefert werden können. Folgende Werte sind möglich: Script' WHERE LG_Group = 'WS_Opendata' ", True)
                                   ' Sets the sort value and LL_AdditionalText '3' on two entries
                                   ' of the 'WS_Opendata' group.
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '14', LL_AdditionalText='3' WHERE LL_Group = 'WS_Opendata' AND LL_Key = 'ohneKontoVerbindungen' ", True)
                                   ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '15',  LL_AdditionalText='3' WHERE LL_Group = 'WS_Opendata' AND LL_Key = 'nurVertragsKontodaten' ", True)
                               End Sub)

        ' Re-seeds the 'VeranstaltungTNStatus' group from its defaults.
        clp.AddPatch("3.16.1699_01",
                    Sub()
                        AddDefaultLookupListEntries("VeranstaltungTNStatus")     ' BK 7868
                    End Sub)

        ' Adds the 'DR' key to the 'VerhaeltnisZuWB' group.
        clp.AddPatch("3.16.1700_01",
                               Sub()
                                   AddDefaultLookupListEntries("VerhaeltnisZuWB", "DR")
                               End Sub)
        ' Adds the '6' key to the 'GeprueftDurch' group.
        clp.AddPatch("3.16.1700_02",
                               Sub()
                                   AddDefaultLookupListEntries("GeprueftDurch", "6")
                               End Sub)

        ' Deletes the 'memberId' entry of the compliance web-service group. Every matching row
        ' goes into a single DeleteData_Patch call.
        clp.AddPatch("3.16.1702_01",
            Sub()
                Dim arr() As clRowData =
                     (From ll As DataRow In DataEngine.GetDataTableFromQuery(
                             "SELECT *" & vbNewLine &
                              "From crm_LL_LookupListen" & vbNewLine &
                              "Where LL_Group = 'WS_WorldCheckOne' AND LL_Key = 'memberId'").Rows
                      Select New clRowData(ll)).ToArray()
                DataEngine.DeleteData_Patch(arr, "Patch 3.16.1702_01")

            End Sub)  '! BK7923

        ' Re-seeds that group only when it still has entries.
        clp.AddPatch("3.16.1702_02",
                    Sub()
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'WS_WorldCheckOne'")) Then AddDefaultLookupListEntries("WS_WorldCheckOne")   ' BK8090
                    End Sub)


        ' Creates one event and one event relation for each file linked to a case but not yet to
        ' an event, and stores the new event ID on the file. Files sharing the same 7Q813 value
        ' share one event.
        clp.AddPatch("3.18.1755_01",
            Sub()
                ' Maps a 7Q813 value to the event key created for it during this run only. It
                ' starts empty on each invocation.
                Dim dictKonvert As New Dictionary(Of String, String)

                '------------------------------------------------

                Dim sql As New clSQLQueryNew(xtbl.FI.Table)
                ' The query selects files with a non-empty 7Q67R, an empty or NULL 7Q67K, and
                ' 7Q999 equal to the UID setting.
                sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q67R"))
                sql.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7Q67K"))
                sql.Where.AddSimplePart("7Q999", Settings.DBProps.UID.Value)

                For Each rdFile As clRowData In DataEngine.GetRowDataList(sql.GetSQL)

                    ' With 'R1' on two files, the first file creates event E1 and records 'R1' to
                    ' E1, and the second file only receives FI_EventID = E1. Files with an empty
                    ' 7Q813 always get their own event.
                    If Not rdFile.FieldData("7Q813").Empty Then

                        ' Example: RecordAddress
                        If dictKonvert.ContainsKey(rdFile.FieldData("7Q813").ValueString) Then

                            Dim Sql1 As String = String.Format("UPDATE crm_FI_Files SET FI_EventID = '{0}', FI_Changed = 1 " &
                                      " WHERE FI_ID = '{1}' AND FI_Owner ='{2}'",
                                      dictKonvert(rdFile.FieldData("7Q813").ValueString),
                                      rdFile.Key, rdFile.Owner)
                            DataEngine.ExecLayer.Execute(Sql1, True)

                            ' Skips event creation for this file.
                            Continue For
                        End If
                    End If

                    ' The 7Q67R value is used as the case ID for the relation target and for the
                    ' event source.
                    Dim strCaseID As String = rdFile.FieldData("7Q67R").ValueString
                    ' The event and the relation each draw a key from their own table's counter.
                    ' The relation's 7L67K points at the event key.
                    Dim rdIdEvent As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, xtbl.EE.TableID), Settings.DBProps.UID.Value, xtbl.EE.Table)
                    Dim rdEvent As New clRowData(rdIdEvent)
                    rdEvent.Status = clRowData.enRowStatus.enPreparedForAdding

                    Dim rdIdEvU As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, xtbl.ER.TableID), Settings.DBProps.UID.Value, xtbl.ER.Table)
                    Dim rdEvU As New clRowData(rdIdEvU)
                    rdEvU.Status = clRowData.enRowStatus.enPreparedForAdding
                    rdEvU.SetFieldData("7L67K", rdIdEvent.Key)
                    rdEvU.SetFieldData(xtbl.ER.TargetID, strCaseID)
                    rdEvU.SetFieldData(xtbl.ER.TargetTable, xtbl.CA.Table.TableID)
                    rdEvU.SetFieldData(xtbl.ER.TargetOwner, rdFile.Owner)

                    rdEvent.SetFieldData(xtbl.EE.SourceID, strCaseID)
                    rdEvent.SetFieldData(xtbl.EE.SourceTable, xtbl.CA.Table.TableID)
                    rdEvent.SetFieldData(xtbl.EE.SourceOwner, rdFile.Owner)
                    ' Takes the event subject from the linked case's CA_Subject, looked up by ID
                    ' and the file's owner.
                    rdEvent.SetFieldData(xtbl.EE.Subject, DataEngine.GetValueFromQuery(String.Format("SELECT CA_Subject FROM crm_CA_Cases WHERE CA_ID = '{0}' AND CA_Owner = '{1}'", strCaseID, rdFile.Owner)))
                    rdEvent.SetFieldData(xtbl.EE.Public, rdFile.FieldData(xtbl.FI.Public).ValueBoolean)
                    rdEvent.SetFieldData(xtbl.EE.Event, "DMS")
                    rdEvent.SetFieldData(xtbl.EE.DateBegin, rdFile.FieldData(xtbl.FI.Created).ValueDate)

                    ' The file is updated with the new event key before the event rows are added
                    ' in the next step.
                    Dim strUpdateSQL As String = String.Format("UPDATE crm_FI_Files SET FI_EventID = '{0}', FI_Changed = 1 " &
                                               " WHERE FI_ID = '{1}' AND FI_Owner ='{2}'",
                                                rdIdEvent.Key,
                                                rdFile.Key, rdFile.Owner)
                    DataEngine.ExecLayer.Execute(strUpdateSQL, True)

                    ' The event and its relation are added together in one AddNewData_NoLog call.
                    DataEngine.AddNewData_NoLog({rdEvent, rdEvU}, True, "Patch 3.18.1755_01")

                    ' Example: RecordAddress
                    If Not rdFile.FieldData("7Q813").Empty Then
                        ' Registers the value only after its event exists. A later file with the
                        ' same value then takes the Continue For path.
                        dictKonvert.Add(rdFile.FieldData("7Q813").ValueString, rdIdEvent.Key)
                    End If
                Next

            End Sub)

        ' For each EU event row whose source table is '70', loads the referenced LZ row, clones it
        ' as a new entry and moves the event row's identity onto it. The lambda is True only when
        ' TableMap contains both "72" and "70".
        clp.AddPatch("3.18.1756_01",
            Sub()

                ' Returns every EU row with EU_SourceTable '70'. A Nothing result skips the whole
                ' loop.
                Dim rowsrecorde As Collections.Generic.List(Of clRowData) = DataEngine.GetRowDataList(String.Format("SELECT * FROM crm_EU_ereignisseuser where EU_SourceTable = '70' "))
                If rowsrecorde IsNot Nothing Then
                    For Each rowrecorde As clRowData In rowsrecorde
                        ' Loads the LZ row by the event's document ID and owner and clones it with
                        ' CloneRowForAddNew.
                        Dim rowRecord As clRowData = DataEngine.GetRowDataFromQuery(String.Format("SELECT * FROM crm_LZ_LogZeilen where LZ_ID = '{0}' and LZ_Owner = '{1}' ",
                                                                                                  rowrecorde.FieldData(xtbl.EU.DocumentID).ValueString,
                                                                                                  rowrecorde.Owner)).CloneRowForAddNew(DataEngine)
                        ' MakeValidForNewEntry prepares the cloned row for insertion before its
                        ' source table and sub-document ID are set from the LZ record fields.
                        DataEngine.MakeValidForNewEntry(rowRecord)
                        ' Die originale columnname entsprechen Type in der Query
                        rowRecord.SetFieldData(xtbl.EU.FieldNametoFormID(xtbl.EU.SourceTable), rowRecord.FieldData(xtbl.LZ.Field(xtbl.LZ.RecordTable), Nothing).ValueString)

                        '' DS-252
                        rowRecord.SetFieldData(xtbl.EU.FieldNametoFormID(xtbl.EU.SubDocumentID), rowRecord.FieldData(xtbl.LZ.Field(xtbl.LZ.RecordID), Nothing).ValueString)
                        ' Replaces references to the event row's table and key with those of the
                        ' cloned row, after the clone's fields are set.
                        DataEngine.ReplaceDataID(rowrecorde.TableID, rowrecorde.Key, rowRecord.TableID, rowRecord.Key)

                        ' Update Columns of rowrecorde
                        rowrecorde.SetFieldData(xtbl.EU.FieldNametoFormID(xtbl.EU.SourceTable), rowRecord.FieldData(xtbl.LZ.Field(xtbl.LZ.RecordTable), Nothing).ValueString)
                        ' The event row receives the same two values as the clone, read from the
                        ' clone's LZ fields.
                        rowrecorde.SetFieldData(xtbl.EU.FieldNametoFormID(xtbl.EU.SubDocumentID), rowRecord.FieldData(xtbl.LZ.Field(xtbl.LZ.RecordID), Nothing).ValueString)

                        ' Save the original records
                        DataEngine.AddNewData_NoLog(New clRowData() {rowrecorde}, True, "Patch 3.18.1756_01")

                        ' Writes an enChanged log entry for the event row after it has been passed
                        ' to AddNewData_NoLog.
                        DataEngine.WriteLogEntry(rowrecorde, clDataEngine.enLogType.enChanged, True)
                    Next rowrecorde
                End If
            End Sub, Function() TableMap.ContainsKey("72") AndAlso TableMap.ContainsKey("70"))

        clp.AddPatch("3.18.1756_02",
            Sub()
                AddDefaultLookupListEntries("RequestedDocumentState")
            End Sub)

        ' Sets EM_Type to 0 on every recipient, without a filter.
        clp.AddPatch("3.18.1765", "UPDATE crm_EM_Empfaenger SET EM_Type = 0, EM_Changed = 1")      '! BK8241

        ' Re-seeds the compliance web-service group only when it still has entries.
        clp.AddPatch("3.18.1767",
                    Sub()
                        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'WS_WorldCheckOne'")) Then AddDefaultLookupListEntries("WS_WorldCheckOne")   ' BK8201
                    End Sub)

        ' Changes the type of the 'Config_Main' form from 3 to 1, only where it is 3.
        clp.AddPatch("3.18.1769",
             "UPDATE Config_CF_CustomForms SET CF_Changed=1 , CF_Type=1 WHERE CF_ID = 'Config_Main' AND CF_Type = 3")  '! BK XPC-9236
        'kein Patch für Liste Liste "Mitarbeiter im DMS" Grund: doppelt

        clp.AddPatch("3.19.1773_01",
            Sub()
                ' Adds the 'applyResultData' key to an identity-check web-service group.
                AddDefaultLookupListEntries("WS_PostIdent", "applyResultData")
            End Sub)  '!2019.- XPC-9366
        clp.AddPatch("3.19.1773_02",
Sub()
    ' Adds the 'suppressUserData' key to the same group.
    AddDefaultLookupListEntries("WS_PostIdent", "suppressUserData")
End Sub)  '!2019.- XPC-9366
        ' Collects every LL entry and the LG group row named 'WS_SMPT' and deletes them in one
        ' call.
        clp.AddPatch("3.19.1820_01",
            Sub()
                Dim listSQL As List(Of clSQLQueryNew) = New List(Of clSQLQueryNew)
                Dim listRowdData As List(Of clRowData) = New List(Of clRowData)

                ' Builds one query per table through clSQLQueryNew with an equality condition on
                ' the group field. Both queries are then run in the loop below.
                Dim sql As New clSQLQueryNew(xtbl.LL.Table)
                sql.Where.AddSimplePart(xtbl.LL.Group, "WS_SMPT")
                listSQL.Add(sql)

                Dim sql2 As New clSQLQueryNew(xtbl.LG.Table)
                sql2.Where.AddSimplePart(xtbl.LG.Group, "WS_SMPT")
                listSQL.Add(sql2)

                ' The results of both queries are gathered into one list before the single delete.
                For Each sqlquery As clSQLQueryNew In listSQL
                    For Each drData As clRowData In DataEngine.GetRowDataList(sqlquery.GetSQL)
                        listRowdData.Add(drData)
                    Next
                Next

                ' The label passed to DeleteData_Patch is the empty string.
                DataEngine.DeleteData_Patch(listRowdData.ToArray, "")
            End Sub)  '!2019.  XPC-9506
        ' Seeds the 'WS_SMTP' group. The rename of the key 'ServerAddress' to 'Server' follows in
        ' the next entry.
        clp.AddPatch("3.19.1821_01",
Sub()
    AddDefaultLookupListEntries("WS_SMTP")
End Sub)  '!2019. XPC-9619
        ' Renames the key only where it is still 'ServerAddress'.
        clp.AddPatch("3.19.1821_02",
"UPDATE crm_LL_LookupListen SET LL_Key = 'Server', LL_Changed=1  where LL_Group='WS_SMTP' AND LL_Key='ServerAddress'")  '!2019. XPC-9619
        clp.AddPatch("3.20.1823_01",
Sub()
    ' Counts calculations that have both the individual interest flag and percentages set. This
    ' entry changes no data.
    Dim cnt As Int32 = MakeInt(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM Fonds_BR_Berechnungen WHERE BR_IndividuellerZinssatz = 1 AND BR_Prozente IS NOT NULL"))
    If cnt > 0 Then
        ' The message, built with _TF, is shown only when the count is above zero, with the count
        ' filled in as {0}.
        ShowInfo(Nothing, _T(""), _TF("Beim Update wurde festgestellt, dass bei {0} Berechnungen sowohl das Flag Individueller Zinssatz gesetzt ist, als auch Prozente für die Berechnung festgelegt sind.", cnt), _T(""))
    End If
End Sub)  '! 2019.1.27 XPC-9391
        ' Adds the defaults of a payment web-service lookup group.
        clp.AddPatch("3.20.1824_01",
            Sub()
                AddDefaultLookupListEntries("WS_Cashlink")
            End Sub)  ' 2019 XPC-9564
        ' Re-seeds the 'RegistrarProvider' group from its defaults.
        clp.AddPatch("3.20.1824_02",
            Sub()
                AddDefaultLookupListEntries("RegistrarProvider")
            End Sub)  ' 2019 XPC-9564
        ' Fills a missing UT_TransferDate in two passes, first for transfers without a Vorgang and
        ' then for those with one.
        clp.AddPatch("3.20.1831_01",
            Sub()
                ' A transfer without a Vorgang takes its creation time as the transfer date.
                ExecLayer.Execute("UPDATE Agentur_UT_Uebertragungen " &
                                  "SET UT_TransferDate = UT_Created, UT_Changed = 1 " &
                                  "WHERE UT_TransferDate IS NULL AND IsNull(UT_Vorgang, '') = ''", True)
                ' A transfer with a Vorgang takes CA_Verified from the case that targets that
                ' Vorgang in table '6S'. That case must be owned by UT_Vertrieb, or by the UID
                ' when UT_Vertrieb is NULL. For example, a transfer with Vorgang 'V1' and no
                ' Vertrieb uses the UID-owned case. The repeated subquery in the WHERE skips
                ' transfers whose case is not verified.
                ExecLayer.Execute("UPDATE Agentur_UT_Uebertragungen " & vbNewLine &
                                         "										 SET UT_TransferDate = (SELECT CA_Verified FROM crm_CA_Cases WHERE CA_TargetID = UT_Vorgang AND CA_TargetTable = '6S' AND CA_TargetOwner = IsNull(UT_Vertrieb, '" & Settings.UID & "'))" & vbNewLine &
                                         "										 , UT_Changed = 1 " & vbNewLine &
                                         "										 WHERE " & vbNewLine &
                                         "										 UT_TransferDate IS NULL " & vbNewLine &
                                         "										 AND " & vbNewLine &
                                         "										 IsNull(UT_Vorgang, '') != '' " & vbNewLine &
                                         "										 AND " & vbNewLine &
                                         "										 (SELECT CA_Verified FROM crm_CA_Cases WHERE CA_TargetID = UT_Vorgang AND CA_TargetTable = '6S' AND CA_TargetOwner = IsNull(UT_Vertrieb, '" & Settings.UID & "')) IS NOT NULL", True)

            End Sub)
        ' Adds the defaults of the 'WS_Wallet' lookup group.
        clp.AddPatch("3.21.1867_01",
            Sub()
                AddDefaultLookupListEntries("WS_Wallet")
            End Sub)  ' 2020.05.07 XPC-9916

        ' Adds a state row with ID 9 and description 'vorbereitet' for every SS owner that has
        ' none.
        clp.AddPatch("3.22.1874_01",
            Sub()
                Dim rowData As New List(Of clRowData)
                ' Selects owners that have SollStates but no row with ID 9. Owners without any
                ' SollStates row get nothing.
                Dim arr As Object(,) = DataEngine.GetListFromQuery("SELECT DISTINCT SS_Owner FROM Fonds_SS_SollStates WHERE SS_Owner NOT IN (SELECT DISTINCT SS_Owner FROM Fonds_SS_SollStates WHERE SS_ID = 9)")
                If arr IsNot Nothing Then
                    ' For Each over the two-dimensional result visits every element. With the
                    ' single selected column, that is one owner per row.
                    For Each owner In arr
                        Dim rd As New clRowData(New clRowIdentifier(9, owner, xtbl.SS.Table))
                        rd.Status = clRowData.enRowStatus.enPreparedForAdding
                        rd.SetFieldData(xtbl.SS.Description, "vorbereitet")
                        rd.SetFieldData(xtbl.SS.Changed, True)
                        rowData.Add(rd)
                    Next
                End If
                ' AddNewData_NoLog is called only when at least one owner needed the row, and then
                ' with all new rows at once.
                If rowData.Count > 0 Then
                    DataEngine.AddNewData_NoLog(rowData.ToArray(), True, "Patch_3.22.1874_01")
                End If
            End Sub)   '! BK9838

        ' Adds the defaults of the 'WS_CashlinkRegistrar' lookup group.
        clp.AddPatch("3.23.1884_01",
            Sub()
                AddDefaultLookupListEntries("WS_CashlinkRegistrar")
            End Sub)  ' 2020.08.04 XPC-9682

        ' Returns the filled list.
        Return clp

    End Function


End Class
