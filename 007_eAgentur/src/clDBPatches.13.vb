' Holds one batch of database patch steps for clDBPatches, each a parameterless private Sub. Most
' steps look up a field key in FieldMap and, when it is present, have that entry rewrite itself
' with its defaults through ExecLayer. The others run SQL through ExecLayer.Execute to rename
' right keys, move a parameter value or correct lookup and recipient spellings. A few load
' configuration rows through DataEngine, split them on the boolean value of field "91500", delete
' the False rows with DeleteData_Patch under a patch label, and list the True rows to the user in
' an information dialog. RenameDalmeRiaRights renames the 'fnStartAIFMD' key that
' RenameRightEsmaToAifmd writes, so an ESMA right only ends up under 'fnStartDalmeRiaAIFMD' if the
' ESMA rename runs first.
Imports eAgentur.Net.Tools

Partial Public Class clDBPatches


    ''' <summary>
    ''' Every UpdateDefaults_ method follows this shape. The ContainsKey check means a key that
    ''' FieldMap does not hold is skipped silently instead of reaching the indexer. The actual
    ''' default-writing is left to the entry's UpdateWithDefaults, which receives ExecLayer for its
    ''' database work.
    ''' </summary>
    Private Sub UpdateDefaults_Q3827()
        If FieldMap.ContainsKey("Q3827") Then
            FieldMap("Q3827").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    ''' <summary>
    ''' The same guarded default update, for key Q3828. Each of these methods touches only its own
    ''' key, so they do not depend on one another's order.
    ''' </summary>
    Private Sub UpdateDefaults_Q3828()
        If FieldMap.ContainsKey("Q3828") Then
            FieldMap("Q3828").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q3829()
        If FieldMap.ContainsKey("Q3829") Then
            FieldMap("Q3829").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q3830()
        If FieldMap.ContainsKey("Q3830") Then
            FieldMap("Q3830").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q3831()
        If FieldMap.ContainsKey("Q3831") Then
            FieldMap("Q3831").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q3832()
        If FieldMap.ContainsKey("Q3832") Then
            FieldMap("Q3832").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q3833()
        If FieldMap.ContainsKey("Q3833") Then
            FieldMap("Q3833").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    ''' <summary>
    ''' The key sequence jumps from Q3833 to Q4016 here. Only keys that have their own method below
    ''' get their defaults refreshed.
    ''' </summary>
    Private Sub UpdateDefaults_Q4016()
        If FieldMap.ContainsKey("Q4016") Then
            FieldMap("Q4016").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4020()
        If FieldMap.ContainsKey("Q4020") Then
            FieldMap("Q4020").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4021()
        If FieldMap.ContainsKey("Q4021") Then
            FieldMap("Q4021").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4022()
        If FieldMap.ContainsKey("Q4022") Then
            FieldMap("Q4022").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4027()
        If FieldMap.ContainsKey("Q4027") Then
            FieldMap("Q4027").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4028()
        If FieldMap.ContainsKey("Q4028") Then
            FieldMap("Q4028").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4031()
        If FieldMap.ContainsKey("Q4031") Then
            FieldMap("Q4031").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4034()
        If FieldMap.ContainsKey("Q4034") Then
            FieldMap("Q4034").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4035()
        If FieldMap.ContainsKey("Q4035") Then
            FieldMap("Q4035").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4036()
        If FieldMap.ContainsKey("Q4036") Then
            FieldMap("Q4036").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4037()
        If FieldMap.ContainsKey("Q4037") Then
            FieldMap("Q4037").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4043()
        If FieldMap.ContainsKey("Q4043") Then
            FieldMap("Q4043").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4044()
        If FieldMap.ContainsKey("Q4044") Then
            FieldMap("Q4044").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4045()
        If FieldMap.ContainsKey("Q4045") Then
            FieldMap("Q4045").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4053()
        If FieldMap.ContainsKey("Q4053") Then
            FieldMap("Q4053").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4054()
        If FieldMap.ContainsKey("Q4054") Then
            FieldMap("Q4054").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4057()
        If FieldMap.ContainsKey("Q4057") Then
            FieldMap("Q4057").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4060()
        If FieldMap.ContainsKey("Q4060") Then
            FieldMap("Q4060").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4064()
        If FieldMap.ContainsKey("Q4064") Then
            FieldMap("Q4064").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4070()
        If FieldMap.ContainsKey("Q4070") Then
            FieldMap("Q4070").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4073()
        If FieldMap.ContainsKey("Q4073") Then
            FieldMap("Q4073").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4082()
        If FieldMap.ContainsKey("Q4082") Then
            FieldMap("Q4082").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4084()
        If FieldMap.ContainsKey("Q4084") Then
            FieldMap("Q4084").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4090()
        If FieldMap.ContainsKey("Q4090") Then
            FieldMap("Q4090").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4096()
        If FieldMap.ContainsKey("Q4096") Then
            FieldMap("Q4096").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q4101()
        If FieldMap.ContainsKey("Q4101") Then
            FieldMap("Q4101").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    ''' <summary>
    ''' Same guarded pattern for Q4800; the Q5xxx keys follow unchanged.
    ''' </summary>
    Private Sub UpdateDefaults_Q4800()
        If FieldMap.ContainsKey("Q4800") Then
            FieldMap("Q4800").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q5001()
        If FieldMap.ContainsKey("Q5001") Then
            FieldMap("Q5001").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q5002()
        If FieldMap.ContainsKey("Q5002") Then
            FieldMap("Q5002").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q5005()
        If FieldMap.ContainsKey("Q5005") Then
            FieldMap("Q5005").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q5006()
        If FieldMap.ContainsKey("Q5006") Then
            FieldMap("Q5006").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub UpdateDefaults_Q5800()
        If FieldMap.ContainsKey("Q5800") Then
            FieldMap("Q5800").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    ''' <summary>
    ''' Renames every 'fnStartEsma' right row to 'fnStartAIFMD', sets its caption and marks it with
    ''' RS_Changed = 1. After one run no row matches the WHERE clause any more, so running it again
    ''' changes nothing.
    ''' </summary>
    Private Sub RenameRightEsmaToAifmd()
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartAIFMD', RS_Element= '§Meldewesen AIFMD starten' WHERE RS_Key = 'fnStartEsma'", True, -1, True)
    End Sub

    ''' <summary>
    ''' The query adds a computed CF_Angepasst column to each listed custom form. It is 0 when
    ''' CF_XML contains 'version value=' and 1 otherwise. The split into deleted and kept rows below
    ''' does not read that column; it uses field "91500". Form IDs not present in
    ''' Config_CF_CustomForms simply produce no row.
    ''' </summary>
    Private Sub DeleteUnchangedEsmaForms()
        'Nicht angepasste AIF_ESMA Dialoge löschen
        Dim dt As DataTable = DataEngine.GetDataTableFromQuery("SELECT *, CF_Angepasst= (/*CF_Angepasst*/ (CASE WHEN CF_XML LIKE '%version value=%' THEN 0 ELSE 1 END))
From Config_CF_CustomForms
WHERE CF_ID IN ('MeldungEsma_AIFM','MeldungEsma_AIF','MeldungEsma_Bestandteile','MeldungEsma_Kopfdaten','MeldungEsma_F014','MeldungEsma_F034','MeldungEsma_F042','MeldungEsma_F045','MeldungEsma_F058','MeldungEsma_F064','MeldungEsma_F094','MeldungEsma_F103','MeldungEsma_F114','MeldungEsma_F121','MeldungEsma_F125','MeldungEsma_F128','MeldungEsma_F131','MeldungEsma_F138','MeldungEsma_F160','MeldungEsma_F166','MeldungEsma_F173','MeldungEsma_F208','MeldungEsma_F290','MeldungEsma_F296','MeldungEsma_M026','MeldungEsma_M030')", True, Nothing, -1)
        'Nicht angepasste Daten übernehmen; Sicherheitshalber auch eigene Daten behalten.
        Dim daten() = (From dr As DataRow In dt.Rows Where Not New clRowData(dr).FieldData("91500", Nothing).ValueBoolean).Select(Function(dr) New clRowData(dr)).ToArray
        ' daten and daten_FK cover complementary rows. For example, if 26 forms come back and 3
        ' read True for field 91500, 23 are deleted and 3 are only reported.
        Dim daten_FK() = (From dr As DataRow In dt.Rows Where New clRowData(dr).FieldData("91500", Nothing).ValueBoolean).Select(Function(dr) New clRowData(dr)).ToArray
        ' The label string is passed along with the rows to DeleteData_Patch. An empty daten array
        ' still makes the call.
        DataEngine.DeleteData_Patch(daten, "Patch 4.07.0345_75")
        ' Each kept form's key is followed by a CRLF, so the list in the dialog ends with a line
        ' break.
        Dim strKeys As String = ""
        For Each dr In daten_FK
            strKeys &= dr.Key & vbCrLf
        Next

        ' The dialog appears only when at least one form was kept, and it is purely informational.
        ' The deletion above has already run by the time it is shown.
        If daten_FK.Length > 0 Then ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), _TF("Folgende Oberflächen sind betroffen: " & vbCrLf & "{0}", strKeys), Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
    End Sub

    ''' <summary>
    ''' Same guarded default refresh, for key B0838.
    ''' </summary>
    Private Sub UpdateDefaults_B0838()
        'Edifact-Versionsnummer 11 statt S01
        If FieldMap.ContainsKey("B0838") Then
            FieldMap("B0838").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' The P18xx and P78xx methods below repeat the guarded pattern for their own keys.
    ''' </summary>
    Private Sub UpdateDefaults_P1814()
        If FieldMap.ContainsKey("P1814") Then
            FieldMap("P1814").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub UpdateDefaults_P1815()
        If FieldMap.ContainsKey("P1815") Then
            FieldMap("P1815").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub UpdateDefaults_P1816()
        If FieldMap.ContainsKey("P1816") Then
            FieldMap("P1816").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub UpdateDefaults_P1817()
        If FieldMap.ContainsKey("P1817") Then
            FieldMap("P1817").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub UpdateDefaults_P7805()
        If FieldMap.ContainsKey("P7805") Then
            FieldMap("P7805").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub UpdateDefaults_P7809()
        If FieldMap.ContainsKey("P7809") Then
            FieldMap("P7809").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' The UPDATE must run before the source row is deleted, otherwise the subquery finds nothing.
    ''' If no 'BbkAccountConfiguration' row exists, the scalar subquery yields NULL and the target
    ''' PM_Value becomes NULL. Under SQL Server, more than one matching source row makes the
    ''' statement fail.
    ''' </summary>
    Private Sub CopyBbkAccountConfiguration()
        ExecLayer.Execute("UPDATE config_PM_Parameters SET PM_Changed = 1, PM_Value = (SELECT PM_Value FROM Config_PM_Parameters WHERE PM_Key = 'BbkAccountConfiguration') WHERE PM_Key = 'BbkInvVAccountConfiguration'", True, -1, True)
        ' Reloads the source parameter row as row data so it can go through DeleteData_Patch
        ' rather than a plain SQL DELETE.
        Dim dataClear = DataEngine.GetRowDataList("SELECT * FROM Config_PM_Parameters WHERE PM_Key = 'BbkAccountConfiguration'", Nothing, True, True)
        DataEngine.DeleteData_Patch(dataClear.ToArray, "Patch 4.07.0345_83")
    End Sub

    ''' <summary>
    ''' Works like DeleteUnchangedEsmaForms, only for the listed Bundesbank reporting forms and
    ''' under its own patch label. Forms whose field 91500 reads True are kept and named in the
    ''' dialog; all others returned by the query are deleted.
    ''' </summary>
    Private Sub DeleteUnchangedBbkForms()
        'Nicht angepasste BBK Dialoge löschen
        Dim dt As DataTable = DataEngine.GetDataTableFromQuery("SELECT *, CF_Angepasst= (/*CF_Angepasst*/ (CASE WHEN CF_XML LIKE '%version value=%' THEN 0 ELSE 1 END))
From Config_CF_CustomForms
WHERE CF_ID IN ('MeldungPlan_Allgemein', 'MeldungPlan_Aufbau', 'MeldungAW_Kopfdaten', 'MeldungAW_Fehl', 'MeldungAW_Details', 'MeldungAW_Bestandteile', 'MeldungAW_Abgang', 'Main_MeldungenBbk', 'Main_Meldungen_Typen', 'Meldung_Werte', 'MeldungDetailCrs_Adresse', 'MeldungDetailCrs_AdresseBevollmaechtigte', 'MeldungDetailCrs_AdresseKontoinhaber', 'MeldungDetailCrs_Bestandteile', 'MeldungDetailCrs_Kopfdaten', 'MeldungPlan_AufbauAIFMD')", True, Nothing, -1)
        'Nicht angepasste Daten übernehmen; Sicherheitshalber auch eigene Daten behalten.
        Dim daten() = (From dr As DataRow In dt.Rows Where Not New clRowData(dr).FieldData("91500", Nothing).ValueBoolean).Select(Function(dr) New clRowData(dr)).ToArray
        ' These are the rows that survive the patch, and only their keys reach the dialog.
        Dim daten_FK() = (From dr As DataRow In dt.Rows Where New clRowData(dr).FieldData("91500", Nothing).ValueBoolean).Select(Function(dr) New clRowData(dr)).ToArray
        DataEngine.DeleteData_Patch(daten, "Patch 4.07.0345_84")
        Dim strKeys As String = ""
        For Each dr In daten_FK
            strKeys &= dr.Key & vbCrLf
        Next

        If daten_FK.Length > 0 Then ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), _TF("Folgende Oberflächen sind betroffen: " & vbCrLf & "{0}", strKeys), Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
    End Sub

    ''' <summary>
    ''' Lookup lists and then lookup groups of the 'MeldungDatenQuelle' group are removed when field
    ''' 91500 reads False. Unlike the form methods, rows reading True are kept without any message
    ''' to the user.
    ''' </summary>
    Private Sub DeleteDataSourceLookups()
        'Nur die Namedi Liste löschen, die Unterlisten werden anhand der LL_Group zurückgeholt.
        Dim daten() = (From dr As DataRow In DataEngine.GetDataTableFromQuery("SELECT *
From crm_LL_LookupListen
WHERE LL_Group = 'MeldungDatenQuelle'", True, Nothing, -1).Rows Where Not New clRowData(dr).FieldData("91500", Nothing).ValueBoolean).Select(Function(dr) New clRowData(dr)).ToArray
        ' Both deletions share one patch label, so the list and group removals are recorded under
        ' the same patch.
        DataEngine.DeleteData_Patch(daten, "Patch 4.07.0345_85")
        ' daten is reused for the lookup groups. The list rows were already handed to
        ' DeleteData_Patch above, so overwriting the array loses nothing.
        daten = (From dr As DataRow In DataEngine.GetDataTableFromQuery("SELECT *
From crm_LG_LookupGruppen
WHERE LG_Group = 'MeldungDatenQuelle'", True, Nothing, -1).Rows Where Not New clRowData(dr).FieldData("91500", Nothing).ValueBoolean).Select(Function(dr) New clRowData(dr)).ToArray
        ' An empty result for either table just passes an empty array to DeleteData_Patch.
        DataEngine.DeleteData_Patch(daten, "Patch 4.07.0345_85")
    End Sub

    ''' <summary>
    ''' Each UPDATE moves one old right key to a distinct 'fnStartDalmeRia…' key. No target key is
    ''' the source of another statement, so their order among themselves does not change the result.
    ''' The 'fnStartAIFMD' rename picks up rows produced by RenameRightEsmaToAifmd if that step ran
    ''' earlier.
    ''' </summary>
    Private Sub RenameDalmeRiaRights()
        'FN Rights anpassen 'fnStartRisikomanagement' -> 'fnStartDalmeRiaRisikomanagement'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaRisikomanagement' WHERE RS_Key = 'fnStartRisikomanagement'", True, -1, True)
        'FN Rights anpassen 'fnStartMeldewesen' -> 'fnStartDalmeRiaMeldewesen'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaMeldewesen' WHERE RS_Key = 'fnStartMeldewesen'", True, -1, True)
        'FN Rights anpassen 'fnStartBundesbankINVV' -> 'fnStartDalmeRiaINVV'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaINVV' WHERE RS_Key = 'fnStartBundesbankINVV'", True, -1, True)
        'FN Rights anpassen 'fnStartBundesbankAWS' -> 'fnStartDalmeRiaAWS'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAWS' WHERE RS_Key = 'fnStartBundesbankAWS'", True, -1, True)
        'FN Rights anpassen 'fnStartBundesbankZBS' -> 'fnStartDalmeRiaZBS'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaZBS' WHERE RS_Key = 'fnStartBundesbankZBS'", True, -1, True)
        'FN Rights anpassen 'fnStartAIFMD' -> 'fnStartDalmeRiaAIFMD'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAIFMD' WHERE RS_Key = 'fnStartAIFMD'", True, -1, True)
        'FN Rights anpassen 'fnStartCRS' -> 'fnStartDalmeRiaCRS'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaCRS' WHERE RS_Key = 'fnStartCRS'", True, -1, True)
        'FN Rights anpassen 'fnStartPortfoliomanagement' -> 'fnStartDalmeRiaPortfoliomanagement'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaPortfoliomanagement' WHERE RS_Key = 'fnStartPortfoliomanagement'", True, -1, True)
        'FN Rights anpassen 'fnStartLiquiditaetsmanagement' -> 'fnStartDalmeRiaLiquiditaetsmanagement'
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaLiquiditaetsmanagement' WHERE RS_Key = 'fnStartLiquiditaetsmanagement'", True, -1, True)
        'FN Rights Administratoren anlegen
        'fnStartDalmeRiaAIFMD
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '§Meldewesen AIFMD starten' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') = ''", True, -1, True)
        ' Together with the statement above, this splits the renamed AIFMD rights by RS_Username,
        ' with NULL and empty treated alike through IsNull. Rows without a user get the
        ' '§Meldewesen AIFMD starten' caption and rows with a user get an empty caption, so only
        ' the user-less rows carry the element text.
        ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') != ''", True, -1, True)
    End Sub

    ''' <summary>
    ''' Rewrites the recipient spelling 'BZSt' to 'BzSt' and flags the row with MK_Changed. Under a
    ''' case-insensitive collation the WHERE clause also matches rows already spelled 'BzSt'. Those
    ''' rows are rewritten unchanged but still get MK_Changed = 1.
    ''' </summary>
    Private Sub FixRecipientBzSt()
        ExecLayer.Execute("UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = 'BzSt', MK_Changed = 1 WHERE MK_Empfaenger = 'BZSt'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Targets one lookup row by LL_ID and sets both key and caption to the 'BzSt' spelling that
    ''' FixRecipientBzSt writes into MK_Empfaenger. If no row has that ID, nothing changes.
    ''' </summary>
    Private Sub FixLookupBzSt()
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'BzSt', LL_Caption = 'BzSt', LL_Changed = 1 WHERE LL_ID = 'V00003E03'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Only the caption of the single lookup row with this ID changes; its key stays as it is.
    ''' </summary>
    Private Sub FixLookupCollectiveInvestment()
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = 'Collective Investment Undertakings', LL_Changed = 1 WHERE LL_ID = 'V00005B04'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Same guarded default refresh, for key Q4061. Here the check names mdGlobals.FieldMap
    ''' explicitly, while the lookup uses FieldMap.
    ''' </summary>
    Private Sub UpdateDefaults_Q4061()
        If mdGlobals.FieldMap.ContainsKey("Q4061") Then
            FieldMap("Q4061").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Same guarded default refresh for key Q4107, written in the same form as Q4061.
    ''' </summary>
    Private Sub UpdateDefaults_Q4107()
        If mdGlobals.FieldMap.ContainsKey("Q4107") Then
            FieldMap("Q4107").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

End Class
