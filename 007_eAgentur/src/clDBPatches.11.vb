' Upgrade steps on the partial class clDBPatches that migrate data, add default lookup list
' entries, refresh field definitions with their defaults and rewrite stored export paths. Two
' steps do real data migration: one gives files that point at a case but have no event a generated
' event, and one builds event and file rows for archived transfer and event records. The rest hand
' their work to helpers such as AddDefaultLookupListEntries, FieldMap(...).UpdateWithDefaults and
' ExecuteBatchedUpdates, or run SQL through ExecLayer. New rows get IDs from clCounter together
' with Settings.DBProps.UID and are inserted through DataEngine.AddNewData_NoLog with a patch tag.
Imports eAgentur.Core.Payment
Imports System.Diagnostics.CodeAnalysis
Imports TallComponents.PDF.Rasterizer.Streams
Imports System.IO
Imports eAgentur.Interfaces
Imports System.Xml.Serialization
Imports System.Security.Claims
Imports System.Runtime
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports Nethereum.RPC.Eth
Imports Veldevik.Syntax.Parsers.Advanced.v9
Imports Veldevik.Syntax.Parsers
Imports eAgentur.eIDAS
Imports SkiaSharp


Partial Public Class clDBPatches


    ''' <summary>
    ''' Files owned by this database's UID that have a TargetID but no EventID each get an event row
    ''' (7K) plus a link row (7L) to their case. Files that share a Sequence value share one event.
    ''' For example, if files A and B both have Sequence "S1", A creates event E1 and B is only
    ''' updated to FI_EventID = E1.
    ''' </summary>
    Private Sub ApplyArchivePatch_migrate_first_time_assigned_cases_20241211_01()
        ' Maps a Sequence value to the event key made for the first file seen with that Sequence
        ' in this run. Files with an empty Sequence are never stored here, so each of them gets
        ' its own event.
        Dim FirstFI As New Dictionary(Of String, String)()
        Dim sql As New clSQLQueryNew(xtbl.FI.Table)


        sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.FI.TargetID))
        sql.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.FI.EventID))
        sql.Where.AddSimplePart(xtbl.FI.Owner, Settings.DBProps.UID.Value)

        For Each fileRow In DataEngine.GetRowDataList(sql.GetSQL)

            ' A Sequence seen before reuses the stored event key, and Continue For skips building
            ' new rows for this file.
            If Not fileRow.FieldData(xtbl.FI.Sequence, Nothing).Empty AndAlso FirstFI.ContainsKey(fileRow.FieldData(xtbl.FI.Sequence).ValueString) Then
                Dim firstFIUpdateSql = String.Format("UPDATE crm_FI_Files SET FI_EventID = '{0}', FI_Changed = 1  WHERE FI_ID = '{1}' AND FI_Owner ='{2}'",
                                    FirstFI(fileRow.FieldData(xtbl.FI.Sequence).ValueString),
                                    fileRow.Key,
                                    fileRow.Owner)

                DataEngine.ExecLayer.Execute(firstFIUpdateSql)
                Continue For
            End If

            Dim targetCaseID = fileRow.FieldData(xtbl.FI.TargetID).ValueString

            ' The event ID and the link row ID each take a counter value for their own table code,
            ' with this database's UID as owner.
            Dim eventId = New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7K"), Settings.DBProps.UID.Value, "7K")
            Dim eventRow = New clRowData(eventId)
            eventRow.Status = clRowData.enRowStatus.enPreparedForAdding

            Dim dmsEventId = New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7L"), Settings.DBProps.UID.Value, "7L")
            Dim dmsEventRow = New clRowData(dmsEventId)
            dmsEventRow.Status = clRowData.enRowStatus.enPreparedForAdding



            ' The link row ties the new event key to the case in table 7R, under the file's owner.
            dmsEventRow.SetFieldData(xtbl.ER.EventID, eventId.Key)
            dmsEventRow.SetFieldData(xtbl.ER.TargetID, targetCaseID)
            dmsEventRow.SetFieldData(xtbl.ER.TargetTable, "7R")
            dmsEventRow.SetFieldData(xtbl.ER.TargetOwner, fileRow.Owner)

            ' The event row points at the same case, its table code and owner as the link row
            ' above.
            eventRow.SetFieldData("7K802", targetCaseID)
            eventRow.SetFieldData("7K801", "7R")
            eventRow.SetFieldData("7K803", fileRow.Owner)


            ' Copies the case subject into the event, looking up the case by its ID and the file's
            ' owner.
            eventRow.SetFieldData("7K804", DataEngine.GetValueFromQuery(String.Format("SELECT CA_Subject FROM crm_CA_Cases WHERE CA_ID = '{0}' AND CA_Owner = '{1}'", targetCaseID, fileRow.Owner)))
            eventRow.SetFieldData("7K808", fileRow.FieldData(xtbl.FI.Public).ValueBoolean)
            eventRow.SetFieldData("7K800", "DMS")
            eventRow.SetFieldData("7K806", fileRow.FieldData(xtbl.FI.Created).ValueDate)


            ' Writes the new event key onto the file and sets FI_Changed = 1. The file's ID and
            ' owner are used as the key.
            Dim fstFIUpdateSql = String.Format("UPDATE crm_FI_Files SET FI_EventID = '{0}', FI_Changed = 1  WHERE FI_ID = '{1}' AND FI_Owner ='{2}'",
                                               eventId.Key,
                                               fileRow.Key,
                                               fileRow.Owner)

            DataEngine.ExecLayer.Execute(fstFIUpdateSql)

            ' Both new rows are inserted in one call, tagged with the patch name.
            DataEngine.AddNewData_NoLog(
                {eventRow,
                dmsEventRow},
                True, "Patch 3.18.1755_01")

            ' Registration comes only after the event is created. Dictionary.Add throws on a
            ' duplicate key, but a Sequence already in FirstFI never reaches this line because of
            ' the check at the top of the loop.
            If Not fileRow.FieldData(xtbl.FI.Sequence, Nothing).Empty Then FirstFI.Add(fileRow.FieldData(xtbl.FI.Sequence).ValueString, eventId.Key)

        Next

    End Sub


    ''' <summary>
    ''' Reads two archive sources: EK rows whose 72806 is "6S" and EV rows whose 70806 is "6S" or
    ''' "6T", each with a status field of 0 or 3. For every row whose case can be resolved, it
    ''' inserts an event row (7U), plus a file row (7Q) when the archive row holds a file. It then
    ''' points the source fields of the matching crm_EV_EreignisseVertrag row at the new event.
    ''' </summary>
    Private Sub ApplyArchivePatch_AddDMSEventToDMSTransfers_20241212_01()
        ' Serves both as the insert tag and inside the EV_ModifiedBy and 7U911 texts.
        Dim Version As String = "3.18.1756_01"

        Dim archiveSQLQueries As New List(Of clSQLQueryNew)

        Dim transferSql As New clSQLQueryNew(xtbl.EK.Table)
        transferSql.Where.AddSimplePart("72806", "6S")
        transferSql.Where.Parts.Add(New clSQLQueryNew.clConditionIn("72811", New Integer() {0, 3}))

        archiveSQLQueries.Add(transferSql)

        Dim eventsSql As New clSQLQueryNew(xtbl.EV.Table)
        eventsSql.Where.Parts.Add(New clSQLQueryNew.clConditionIn("70806", New String() {"6S", "6T"}))
        eventsSql.Where.Parts.Add(New clSQLQueryNew.clConditionIn("70811", New Integer() {0, 3}))

        archiveSQLQueries.Add(eventsSql)


        For Each archiveSQL In archiveSQLQueries

            For Each archiveRow In DataEngine.GetRowDataList(archiveSQL.GetSQL)
                Dim dmsRows = New List(Of clRowData)

                ' clArchiveConfig is built from the row's TableID, so the same field lookups below
                ' work for both the EK and the EV table.
                Dim archiveConf = New clArchive.clArchiveConfig(archiveRow.TableID)
                Dim sourceId = archiveRow.FieldData(archiveConf.SourceIDFieldID).ValueString
                Dim sourceTable = archiveRow.FieldData(archiveConf.SourceTableFieldID).ValueString
                Dim caseID As String
                ' For source table 6S the source ID is the case itself. Otherwise it is a
                ' transfer, whose UT_Vorgang is read using the source ID and source owner.
                If sourceTable = "6S" Then
                    caseID = sourceId
                Else
                    caseID = MakeText(DataEngine.GetValueFromQuery(String.Format("SELECT UT_Vorgang FROM Agentur_UT_Uebertragungen WHERE UT_ID = '{0}' AND UT_Owner = '{1}'", sourceId, archiveRow.FieldData(archiveConf.SourceOwnerFieldID).ValueString)))
                End If

                ' Finds the case record whose target is that case in 6S under the default owner of
                ' the UV table. Rows with no such case are skipped with no insert or update.
                Dim userVerId = MakeText(DataEngine.GetValueFromQuery(String.Format("SELECT CA_ID FROM crm_CA_Cases WHERE CA_TargetID = '{0}' AND CA_TargetTable = '{1}' AND CA_TargetOwner = '{2}'", caseID, "6S", xtbl.UV.Table.DefaultOwner)))

                If Not IsEmpty(userVerId) Then
                    Dim eventId = New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7U"), Settings.DBProps.UID.Value, "7U")
                    Dim eventRow = New clRowData(eventId)
                    eventRow.Status = clRowData.enRowStatus.enPreparedForAdding

                    eventRow.SetFieldData("7U67R", userVerId)

                    ' Only status values 2, 3, 4 and 9 set date fields, and any other status sets
                    ' none. For example, status 4 stamps both 7U801 and 7U803 with the current
                    ' time, and status 9 also writes the deletion-style fields 7U910 and 7U911
                    ' with the patch text.
                    Select Case archiveRow.FieldData(archiveConf.StatusFieldID).ValueInteger
                        Case 2
                            eventRow.SetFieldData("7U802", DateTime.Now)

                        Case 3
                            eventRow.SetFieldData("7U801", DateTime.Now)

                        Case 4
                            eventRow.SetFieldData("7U801", DateTime.Now)
                            eventRow.SetFieldData("7U803", DateTime.Now)
                        Case 9
                            eventRow.SetFieldData("7U802", DateTime.Now)
                            eventRow.SetFieldData("7U910", DateTime.Now)
                            eventRow.SetFieldData("7U911", "Patch_" & Version)
                    End Select


                    ' Takes the assigned user from the case found above.
                    eventRow.SetFieldData("7U800", DataEngine.GetValueFromQuery(String.Format("SELECT CA_AssignedTo FROM crm_CA_Cases WHERE CA_ID = '{0}' AND CA_TargetOwner = '{1}'", userVerId, xtbl.CA.Table.DefaultOwner)))
                    ' The table decides 7U806. EK rows (72) use the KU table. EV rows use the BN
                    ' table when 70620 is empty and the VT table otherwise. 7U805 is copied for EK
                    ' rows always, but for EV rows only when their source is 6S.
                    If archiveRow.TableID = "72" Then
                        eventRow.SetFieldData("7U805", archiveRow.FieldData("72610").ValueString)
                        eventRow.SetFieldData("7U806", xtbl.KU.Table.TableID)
                    ElseIf archiveRow.TableID = "70" Then
                        If archiveRow.FieldData("70620").Empty Then
                            If sourceTable = "6S" Then
                                eventRow.SetFieldData("7U805", archiveRow.FieldData("70610").ValueString)
                            End If

                            eventRow.SetFieldData("7U806", xtbl.BN.Table.TableID)
                        Else
                            If sourceTable = "6S" Then
                                eventRow.SetFieldData("7U805", archiveRow.FieldData("70620").ValueString)
                            End If

                            eventRow.SetFieldData("7U806", xtbl.VT.Table.TableID)
                        End If

                    End If
                    eventRow.SetFieldData("7U807", archiveRow.Owner)

                    eventRow.SetFieldData("7U808", archiveRow.FieldData(archiveConf.SourceIDFieldID).ValueString)
                    eventRow.SetFieldData("7U809", archiveRow.FieldData(archiveConf.SourceTableFieldID).ValueString)
                    eventRow.SetFieldData("7U810", archiveRow.FieldData(archiveConf.SourceOwnerFieldID).ValueString)
                    eventRow.SetFieldData("7U811", archiveRow.FieldData(archiveConf.DMSTypFieldID).ValueString)
                    eventRow.SetFieldData("7U813", MakeBool(archiveRow.FieldData(archiveConf.EventClassFieldID).ValueInteger = 3))
                    eventRow.SetFieldData("7U812", archiveRow.FieldData(archiveConf.DescriptionFieldID).ValueString)

                    ' A file row is made only when the archive row has a file. Its 7Q813 value
                    ' takes another counter value for 7Q, and the event references that value
                    ' through 7U67Q rather than the file row's key.
                    If Not archiveRow.FieldData(archiveConf.FileFieldID).Empty Then
                        Dim FMRowId = New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7Q"), Settings.DBProps.UID.Value, "7Q")
                        Dim FMRow = New clRowData(FMRowId)
                        FMRow.Status = clRowData.enRowStatus.enPreparedForAdding

                        FMRow.SetFieldData("7Q801", archiveRow.FieldData(archiveConf.FileFieldID).ValueString)
                        FMRow.SetFieldData("7Q813", clCounter.GetInstance.CounterValue(DataEngine, "7Q"))
                        eventRow.SetFieldData("7U67Q", FMRow.FieldData("7Q813"))

                        FMRow.SetFieldData("7Q67R", userVerId)
                        FMRow.SetFieldData("7Q806", archiveRow.FieldData(archiveConf.DMSTypFieldID).ValueString)
                        FMRow.SetFieldData("7Q808", archiveRow.FieldData(archiveConf.WebPublicFieldID).ValueBoolean)
                        FMRow.SetFieldData("7Q805", archiveRow.FieldData(archiveConf.ScanDateFieldID).Value)
                        FMRow.SetFieldData("7Q804", archiveRow.FieldData(archiveConf.ScanIDFieldID).Value)

                        ' This runs after the status switch, so for rows with a file the scan date
                        ' replaces any current time set on 7U802 for status 2 or 9.
                        eventRow.SetFieldData("7U802", archiveRow.FieldData(archiveConf.ScanDateFieldID).Value)

                        dmsRows.Add(FMRow)
                    End If


                    ' The event is appended after the file row, so the file row comes first in the
                    ' insert array.
                    dmsRows.Add(eventRow)

                    DataEngine.AddNewData_NoLog(dmsRows.ToArray, True, Version)

                    ' Stores the new event's key, table and owner as the source of the EV row
                    ' whose ID and owner equal the archive row's. It also marks that row changed
                    ' and modified by this patch.
                    DataEngine.ExecLayer.Execute(
                        String.Format("UPDATE crm_EV_EreignisseVertrag SET EV_SourceID = '{0}', EV_SourceTable= '{1}', EV_SourceOwner= '{2}', EV_Changed = 1, EV_Modified = CURRENT_TIMESTAMP, EV_ModifiedBy = 'Patch_{3}' WHERE EV_ID = '{4}' AND EV_Owner = '{5}'",
                                      eventRow.Key,
                                      eventRow.TableID,
                                      eventRow.Owner,
                                      Version,
                                      archiveRow.Key,
                                      archiveRow.Owner),
                    True)
                End If
            Next

        Next


    End Sub


    Private Sub Patch_3_18_1765_01()
        AddDefaultLookupListEntries("RequestedDocumentState")
    End Sub

    Private Sub Patch_3_18_1785_01()

        ' Adds the WorldCheckOne defaults only when crm_LL_LookupListen already holds entries of
        ' that group, as judged by MakeBool on the row count.
        If MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'WS_WorldCheckOne'")) Then AddDefaultLookupListEntries("WS_WorldCheckOne")
    End Sub

    Private Sub Patch_3_19_1821_01()
        ' The two PostIdent steps use the same group but pass a different second argument each.
        AddDefaultLookupListEntries("WS_PostIdent", "applyResultData")

    End Sub

    Private Sub Patch_3_19_1821_02()

        AddDefaultLookupListEntries("WS_PostIdent", "suppressUserData")
    End Sub

    Private Sub Patch_3_19_1829_01()
        'Delete obsolete lookup list entries of the group WS_SMPT
        Dim EAPSqls As New List(Of clSQLQueryNew)
        ' Collects matching rows from both the LL and the LG table so that one DeleteData_Patch
        ' call removes them together.
        Dim EAPRows As New List(Of clRowData)

        Dim sql As New clSQLQueryNew(xtbl.LL.Table)
        sql.Where.AddSimplePart(xtbl.LL.Group, "WS_SMPT")
        EAPSqls.Add(sql)

        sql = New clSQLQueryNew(xtbl.LG.Table)
        sql.Where.AddSimplePart(xtbl.LG.Group, "WS_SMPT")

        EAPSqls.Add(sql)

        For Each EAPSql In EAPSqls
            For Each rUT In DataEngine.GetRowDataList(EAPSql.GetSQL)
                EAPRows.Add(rUT)
            Next
        Next

        ' The call runs even when no rows matched, in which case it gets an empty array.
        DataEngine.DeleteData_Patch(EAPRows.ToArray, "Patch 3.19.1829_01")
    End Sub

    Private Sub Patch_3_19_1829_02()
        ' Runs after the deletion of the WS_SMPT group and adds defaults under the group name
        ' WS_SMTP.
        AddDefaultLookupListEntries("WS_SMTP")
    End Sub

    Private Sub Patch_3_20_1844_01()
        ' Counts calculations that have the individual rate flag set and also have percentages.
        ' The step changes no data and only reports that count.
        Dim BerechnungenIndividuellerZinssatz = MakeInt(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM Fonds_BR_Berechnungen WHERE BR_IndividuellerZinssatz = 1 AND BR_Prozente IS NOT NULL"))

        If BerechnungenIndividuellerZinssatz > 0 Then
            ' The dialog shows only when at least one such calculation exists, with the count
            ' filled into the message.
            ShowInfo(Nothing, _T(""), _TF("Beim Update wurde festgestellt, dass bei {0} Berechnungen sowohl das Flag Individueller Zinssatz gesetzt ist, als auch Prozente für die Berechnung festgelegt sind.", BerechnungenIndividuellerZinssatz), _T(""), Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)

        End If
    End Sub


    Private Sub Patch_3_20_1852_01()

        AddDefaultLookupListEntries("WS_Cashlink")
    End Sub

    Private Sub Patch_3_20_1854_01()

        AddDefaultLookupListEntries("RegistrarProvider")
    End Sub

    Private Sub Patch_3_20_1869_01()
        ' The two statements cover disjoint rows. Transfers with an empty UT_Vorgang take their
        ' creation date. Transfers with a UT_Vorgang take the Verified date of the case that
        ' targets it in 6S, owned by UT_Vertrieb or Settings.UID when that is null. Rows whose
        ' case has no Verified date keep a null TransferDate.
        ExecLayer.Execute("UPDATE Agentur_UT_Uebertragungen SET UT_TransferDate = UT_Created, UT_Changed = 1 WHERE UT_TransferDate IS NULL AND IsNull(UT_Vorgang, '') = ''", True)
        ExecLayer.Execute($"UPDATE Agentur_UT_Uebertragungen 
										 SET UT_TransferDate = (SELECT CA_Verified FROM crm_CA_Cases WHERE CA_TargetID = UT_Vorgang AND CA_TargetTable = '6S' AND CA_TargetOwner = IsNull(UT_Vertrieb, '{Settings.UID}'))
										 , UT_Changed = 1 
										 WHERE 
										 UT_TransferDate IS NULL 
										 AND 
										 IsNull(UT_Vorgang, '') != '' 
										 AND 
										 (SELECT CA_Verified FROM crm_CA_Cases WHERE CA_TargetID = UT_Vorgang AND CA_TargetTable = '6S' AND CA_TargetOwner = IsNull(UT_Vertrieb, '{Settings.UID}')) IS NOT NULL", True)
    End Sub

    Private Sub Patch_3_20_1870_01()

        AddDefaultLookupListEntries("WS_Wallet")
    End Sub

    Private Sub Patch_3_22_1874_01()
        Dim toInsert = New List(Of clRowData)
        ' Lists owners that have target states but none with ID 9. Each of them gets an ID 9 row
        ' in table 67, owned by that owner, with text "vorbereitet" and 67900 set to True. Nothing
        ' is inserted when the list is Nothing or empty.
        Dim newIDs = DataEngine.GetListFromQuery("SELECT DISTINCT SS_Owner FROM Fonds_SS_SollStates WHERE SS_Owner NOT IN (SELECT DISTINCT SS_Owner FROM Fonds_SS_SollStates WHERE SS_ID = 9)")

        If newIDs IsNot Nothing Then
            For Each newID In newIDs
                Dim sollStateRow = New clRowData(New clRowIdentifier(9, newID, "67"))
                sollStateRow.Status = clRowData.enRowStatus.enPreparedForAdding
                sollStateRow.SetFieldData("67001", "vorbereitet")
                sollStateRow.SetFieldData("67900", True)
                toInsert.Add(sollStateRow)
            Next
        End If

        If toInsert.Count > 0 Then DataEngine.AddNewData_NoLog(toInsert.ToArray, True, "Patch_3.22.1874_01")

    End Sub

    Private Sub Patch_3_22_1876_01()
        AddDefaultLookupListEntries("WS_CashlinkRegistrar")
    End Sub

    ''' <summary>
    ''' True only when both columns exist. AndAlso skips the second check once the first one fails.
    ''' </summary>
    Private Function CheckRiskProfileHistoryStep_ColumnsExists() As Boolean
        Return CheckFieldExist(xtbl.RU.Table.SQLTableName, "RU_StufenID") AndAlso CheckFieldExist(xtbl.RN.Table.SQLTableName, "RN_Faktor")


    End Function

    ''' <summary>
    ''' Same check as above, but with RU_WahrschID as the RU column.
    ''' </summary>
    Private Function CheckRiskProfileHistory_ColumnsExists() As Boolean
        Return CheckFieldExist(xtbl.RU.Table.SQLTableName, "RU_WahrschID") AndAlso CheckFieldExist(xtbl.RN.Table.SQLTableName, "RN_Faktor")

    End Function

    Private Sub Patch_3_26_1952_01()
        ' Refreshes field R7509 from its defaults. R7509, R7503 and R8815 are each refreshed by
        ' two separate steps in this class.
        FieldMap("R7509").UpdateWithDefaults(ExecLayer)

    End Sub

    Private Sub Patch_3_26_1952_02()
        FieldMap("R7503").UpdateWithDefaults(ExecLayer)

    End Sub

    Private Sub Patch_3_26_1957_01()
        FieldMap("R8815").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_26_1957_02()
        FieldMap("R7509").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_26_1957_03()
        FieldMap("R7508").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_26_1957_04()
        FieldMap("R8807").UpdateWithDefaults(ExecLayer)

    End Sub

    Private Sub Patch_3_26_1957_05()
        FieldMap("R7805").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_26_1957_06()
        FieldMap("R7806").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_26_1957_07()
        ' Only sets the SQL table name on the P0 entry of the table map. It runs no SQL itself.
        TableMap("P0").SQLTableName = "AIFM_PL_Planungen"
    End Sub

    Private Sub Patch_3_26_1962_01()

        ' Passes an array with the single entry "BZSt" as the second argument. A later step calls
        ' the same group without it.
        AddDefaultLookupListEntries("MeldungsEmpfaenger", {"BZSt"})
    End Sub


    Private Sub Patch_3_26_1967_01()
        ' Refreshes every field of these four tables from its defaults, one UpdateWithDefaults
        ' call per field.
        Dim tablesToRefresh As mdFieldmap.TableMap.Entry() = {xtbl.ML.Table, xtbl.MK.Table, xtbl.MD.Table, xtbl.MI.Table}

        For Each table In tablesToRefresh
            table.Fields.ForEach(Sub(fld) fld.UpdateWithDefaults(ExecLayer))

        Next
    End Sub


    Private Sub Patch_3_27_1989_01()
        ' The column RU_RisikoKlasse is added only when the field map has no R8815 entry. The next
        ' step then refreshes R8815.
        If Not mdGlobals.FieldMap.ContainsKey("R8815") Then
            ExecLayer.Execute($"ALTER TABLE dbo.AIFM_RU_RisikoBewertung ADD RU_RisikoKlasse INTEGER NULL")
        End If
    End Sub

    Private Sub Patch_3_27_1989_02()
        FieldMap("R8815").UpdateWithDefaults(ExecLayer)

    End Sub

    Private Sub Patch_3_27_1989_3()
        FieldMap("R7503").UpdateWithDefaults(ExecLayer)

    End Sub


    Private Sub Patch_3_27_1989_04()
        FieldMap("Q0005").UpdateWithDefaults(ExecLayer)
    End Sub


    Private Sub Patch_3_27_1995_01()

        AddDefaultLookupListEntries("WiedervorlageErinnerungen")
    End Sub

    Private Sub Patch_3_27_2014_01()


        AddDefaultLookupListEntries("BerichtHauptgruppe")
    End Sub

    Private Sub Patch_3_27_2016_01()
        ' Unlike the neighbouring steps, this one checks that the field exists first, so it does
        ' nothing when R17P1 is missing.
        If FieldMap.ContainsKey("R17P1") Then
            FieldMap("R17P1").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch_3_27_2016_02()
        AddDefaultLookupListEntries("BerechnungAnlass")

    End Sub

    Private Sub Patch_3_27_2016_03()

        FieldMap("21897").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_27_2016_05()
        FieldMap("2A804").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_27_2016_06()
        FieldMap("Q3835").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_27_2016_07()
        FieldMap("21858").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_27_2016_08()
        AddDefaultLookupListEntries("MeldungsEmpfaenger")
    End Sub

    Private Sub Patch_3_27_2016_09()
        AddDefaultLookupListEntries("AWWirtschaftszweige")
    End Sub

    Private Sub Patch_3_27_2016_10()
        FieldMap("2A801").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_27_2016_11()
        FieldMap("Q4055").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_3_27_2016_12()

        AddDefaultLookupListEntries("EsmaFundStrategy")
    End Sub

    Private Sub Patch_3_27_2016_13()
        AddDefaultLookupListEntries("AbfragenHauptgruppe")
    End Sub

    Private Sub Patch_3_27_2016_14()
        'Replace the stored export path with the %ExportPath% placeholder
        ExecuteBatchedUpdates("Config_DU_DateiUebertragung",
                              "DU_Changed=1, DU_DocumentPath = REPLACE(DU_DocumentPath,  (SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath'),'%ExportPath%\')",
                              "DU_DocumentPath LIKE ((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath')+'%')",
                              10000)

        ' History values are rewritten in their own call because they have their own LIKE
        ' condition.
        ExecuteBatchedUpdates("Config_DU_DateiUebertragung",
                              "DU_Changed=1, DU_History = REPLACE(DU_History,  (SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath'),'%ExportPath%\')",
                              "DU_History LIKE ((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath')+'%')",
                              10000)

        ' Applies the same path rewrite to the report file names in the report header table.
        ExecuteBatchedUpdates("AIFM_MK_MeldungsKopf",
                      "MK_Changed=1, MK_Datei = REPLACE(MK_Datei,  (SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath'),'%ExportPath%\')",
                      "MK_Datei LIKE ((SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'ExportPath')+'%')",
                      10000)
    End Sub


End Class
