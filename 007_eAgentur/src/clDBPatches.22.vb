' Database patch steps for a partial class, each a private Sub that changes the field map, lookup
' lists, clone-ignore lists, user groups or table rows through the shared FieldMap, ExecLayer and
' DataEngine members. The Boolean functions cje, cjl, cjp and cjr each test the field-map entry
' that the Sub just before them changes. Many steps check FieldMap.ContainsKey or add a WHERE on
' the current value first, so that a missing field or a value already changed is left alone. New
' rows get keys from clCounter and are inserted with AddNewData_NoLog under a patch label. The
' payment, partner and content-system steps build those rows field by field.
Imports System.Data.Common
Imports eAgentur.Fields
Imports eAgentur.Pipeline
Imports eAgentur.Selections
Imports eAgentur.Transactions
Imports eAgentur.Vermittlung
Imports eAgentur.Fonds
Imports eAgentur.Preise
Imports eAgentur.Kontakte
Imports eAgentur.Kernel
Imports eAgentur.Allgemein
Imports eAgentur.Fonds.KVG
Imports TXTextControl
Imports mimevel.crypto
Imports mimevel.ericclient
Imports mimevel.soapclients
Imports eAgentur.Agenturverwaltung

Partial Public Class clDBPatches

#Region " *** DB-Patches *** "

    ''' <summary>
    ''' Patch für { xtbl.B0.Table.SQLTableName }
    ''' </summary>
    Private Sub cif()
        ' The defaults are applied only while the field exists and its friendly name is still
        ' exactly "Tariff"; a renamed field is left as it is.
        If FieldMap.ContainsKey("2I629") AndAlso FieldMap("2I629").FriendlyName = "Tariff" Then FieldMap("2I629").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.PT.Table.SQLTableName }
    ''' </summary>
    Private Sub cig()
        ' Same pattern as cif, but the friendly name must be "Vertrag" for field 6Q620 of the PT
        ' table.
        If FieldMap.ContainsKey("6Q620") AndAlso FieldMap("6Q620").FriendlyName = "Vertrag" Then FieldMap("6Q620").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.PT.Table.SQLTableName }
    ''' </summary>
    Private Sub cih()
        If FieldMap.ContainsKey("6R620") AndAlso FieldMap("6R620").FriendlyName = "Vertrag" Then FieldMap("6R620").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cij()
        AddDefaultLookupListEntries("ProductConfigTypes", "DocumentTree")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.TF.Table.SQLTableName }
    ''' </summary>
    Private Sub cik()
        If FieldMap.ContainsKey("29844") Then
            ' Has no WHERE, so the column behind field 29844 becomes 1 on every TF row, and each
            ' row is flagged through TF_Changed; the physical column name is taken from
            ' RealFieldName rather than written as a literal.
            ExecLayer.Execute(String.Format("UPDATE {0} SET {1} = 1, TF_Changed = 1", xtbl.TF.Table.SQLTableName, mdGlobals.FieldMap("29844").RealFieldName))
        End If
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cil()
        AddDefaultLookupListEntries("CrsFatcaFICategory")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.KF.Table.SQLTableName }
    ''' </summary>
    Private Sub cim()
        AddIgnoreFieldForCloning("21401")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cin()
        ' Each caption is rewritten by fixed key and group and starts with its key plus an
        ' underscore, e.g. key '3' gets '3_...'; an UPDATE for a key not yet in the table matches
        ' no row and changes nothing.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = '1_24(1)+(2)+(4) to 24(1)+(2)' WHERE LL_Key = '1' AND LL_Group = 'AIFMDContentChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = '2_24(1)+(2)+(4) to 24(1)' WHERE LL_Key = '2' AND LL_Group = 'AIFMDContentChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = '3_24(1)+(2)+(4) to 3(3d)' WHERE LL_Key = '3' AND LL_Group = 'AIFMDContentChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = '4_24(1)+(2)+(4) to 24(1)+(4)' WHERE LL_Key = '4' AND LL_Group = 'AIFMDContentChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = '5_24(1)+(2) to 24(1)+(2)+(4)' WHERE LL_Key = '5' AND LL_Group = 'AIFMDContentChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = '6_24(1)+(2) to 24(1)' WHERE LL_Key = '6' AND LL_Group = 'AIFMDContentChange'")

        ' Frequency-change captions follow the same key-prefix pattern, e.g. 'HQ' becomes 'HQ_Half
        ' yearly to Quarterly'.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'NQ_N/A to Quarterly' WHERE LL_Key = 'NQ' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'HQ_Half yearly to Quarterly' WHERE LL_Key = 'HQ' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'HY_Half yearly to Yearly' WHERE LL_Key = 'HY' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'NH_N/A to Half yearly' WHERE LL_Key = 'NH' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'NY_N/A to Yearly' WHERE LL_Key = 'NY' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'QH_Quartely to Half yearly' WHERE LL_Key = 'QH' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'QY_Quartely to Yearly' WHERE LL_Key = 'QY' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'YH_Yearly to Half yearly' WHERE LL_Key = 'YH' AND LL_Group = 'AIFMDFrequencyChange'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'YQ_Yearly to Quarterly' WHERE LL_Key = 'YQ' AND LL_Group = 'AIFMDFrequencyChange'")

        ' Filing-type captions for the two keys INIT and AMND.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'INIT_Initial' WHERE LL_Key = 'INIT' AND LL_Group = 'AIFMDFillingType'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'AMND_Amendment' WHERE LL_Key = 'AMND' AND LL_Group = 'AIFMDFillingType'")

        ' Default entries for the three groups are added only after the caption updates have run.
        AddDefaultLookupListEntries("AIFMDContentChange")
        AddDefaultLookupListEntries("AIFMDFrequencyChange")
        AddDefaultLookupListEntries("AIFMDFillingType")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.FL.Table.SQLTableName }
    ''' </summary>
    Private Sub cio()
        ' The enum parameter string is written only while the field's Parameters are empty, so a
        ' value set earlier is kept; each field gets its own BeginAlterTables scope, which the
        ' Using block disposes at End Using.
        If mdGlobals.FieldMap.ContainsKey("9T803") AndAlso mdTools.IsEmpty(mdGlobals.FieldMap("9T803").Parameters) Then
            Using autx = Me.DataEngine.BeginAlterTables
                autx.ChangeFieldmapField("9T803", , , , , , , , "Enum,clTicket.enPriority")
            End Using
        End If
        If mdGlobals.FieldMap.ContainsKey("9T804") AndAlso mdTools.IsEmpty(mdGlobals.FieldMap("9T804").Parameters) Then
            Using autx = Me.DataEngine.BeginAlterTables
                autx.ChangeFieldmapField("9T804", , , , , , , , "Enum,clTicket.enStatus")
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.ZV.Table.SQLTableName }
    ''' </summary>
    Private Sub cip()
        ' No fields or conditions are added to the query, so the loop below reads every payment
        ' row.
        Dim sqlPayments As New clSQLQueryNew(xtbl.ZV.Table)

        For Each rcOrigin In Me.DataEngine.GetRowDataList(sqlPayments.GetSQL)
            ' Both lists and the SQL text are rebuilt for each payment row, so files and
            ' parameters from one payment never reach another.
            Dim lstRowsToLog As New List(Of clRowData)
            Dim lstParams As New List(Of DbParameter)
            Dim strSQL As String = ""

            ' TransactionID and Owner are used only in the WHERE clause added at the end, which
            ' limits the UPDATE to this one payment row.
            lstParams.Add(DBLayer.NewParameter("TransactionID", MakeInt(rcOrigin.Key)))
            lstParams.Add(DBLayer.NewParameter("Owner", rcOrigin.Owner))
            strSQL = "UPDATE Fonds_ZV_Zahlungsverkehr SET ZV_Changed = 1 "

            ' A value containing a dot is treated as a file path and moved into a new 7Q file row,
            ' and the payment field is then set to that row's key; a value without a dot, such as
            ' a key written by an earlier run, is skipped.
            If Not rcOrigin.FieldData("6J802").Empty Then
                Dim strBelegDatei = rcOrigin.FieldData("6J802").ValueString
                If strBelegDatei.Contains(".") Then
                    ' The identifier and 7Q813 each get their own CounterValue call; the payment
                    ' field receives the 7Q813 value (see the parameter below).
                    Dim rid As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7Q"), Settings.DBProps.UID.Value, "7Q")
                    Dim rcPaymentFile As New clRowData(rid)

                    rcPaymentFile.Status = clRowData.enRowStatus.enPreparedForAdding
                    rcPaymentFile.SetFieldData("7Q813", clCounter.GetInstance.CounterValue(DataEngine, "7Q"))
                    ' clFileName splits the path into name and extension, and 7Q801 keeps the full
                    ' original string.
                    rcPaymentFile.SetFieldData("7Q800", New clFileName(strBelegDatei).FileName)
                    rcPaymentFile.SetFieldData("7Q802", New clFileName(strBelegDatei).Extension)
                    rcPaymentFile.SetFieldData("7Q801", strBelegDatei)
                    ' 7Q811, 7Q810 and 7Q812 link the file row back to the payment's key, table
                    ' and owner.
                    rcPaymentFile.SetFieldData("7Q811", rcOrigin.Key)
                    rcPaymentFile.SetFieldData("7Q810", rcOrigin.TableID)
                    rcPaymentFile.SetFieldData("7Q812", rcOrigin.Owner)
                    ' 7Q806 records which payment field the file came from: PaymentFile here,
                    ' PaymentFileCSV and PaymentTransactionNote in the two blocks below.
                    rcPaymentFile.SetFieldData("7Q806", "PaymentFile")
                    rcPaymentFile.SetFieldData("7Q899", True)

                    lstRowsToLog.Add(rcPaymentFile)

                    lstParams.Add(DBLayer.NewParameter("PaymentFile", rcPaymentFile.FieldData("7Q813").ValueString))
                    ' Each fragment starts with a comma after "ZV_Changed = 1 ", so with two files
                    ' the statement reads "SET ZV_Changed = 1 , colA = @PaymentFile , colB =
                    ' @PaymentFileCSV WHERE ...".
                    strSQL = strSQL & ", " & mdGlobals.FieldMap("6J802").RealFieldName & " = @PaymentFile "
                End If
            End If

            ' Same conversion for field 6J811, tagged PaymentFileCSV.
            If Not rcOrigin.FieldData("6J811").Empty Then
                Dim strBelegDatei = rcOrigin.FieldData("6J811").ValueString
                If strBelegDatei.Contains(".") Then
                    Dim rid As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7Q"), Settings.DBProps.UID.Value, "7Q")
                    Dim rcPaymentFile As New clRowData(rid)

                    rcPaymentFile.Status = clRowData.enRowStatus.enPreparedForAdding
                    rcPaymentFile.SetFieldData("7Q813", clCounter.GetInstance.CounterValue(DataEngine, "7Q"))
                    rcPaymentFile.SetFieldData("7Q800", New clFileName(strBelegDatei).FileName)
                    rcPaymentFile.SetFieldData("7Q802", New clFileName(strBelegDatei).Extension)
                    rcPaymentFile.SetFieldData("7Q801", strBelegDatei)
                    rcPaymentFile.SetFieldData("7Q811", rcOrigin.Key)
                    rcPaymentFile.SetFieldData("7Q810", rcOrigin.TableID)
                    rcPaymentFile.SetFieldData("7Q812", rcOrigin.Owner)
                    rcPaymentFile.SetFieldData("7Q806", "PaymentFileCSV")
                    rcPaymentFile.SetFieldData("7Q899", True)

                    lstRowsToLog.Add(rcPaymentFile)

                    lstParams.Add(DBLayer.NewParameter("PaymentFileCSV", rcPaymentFile.FieldData("7Q813").ValueString))
                    strSQL = strSQL & ", " & mdGlobals.FieldMap("6J811").RealFieldName & " = @PaymentFileCSV "
                End If
            End If

            ' Same conversion for field 6J810, tagged PaymentTransactionNote.
            If Not rcOrigin.FieldData("6J810").Empty Then
                Dim strBelegDatei = rcOrigin.FieldData("6J810").ValueString
                If strBelegDatei.Contains(".") Then
                    Dim rid As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7Q"), Settings.DBProps.UID.Value, "7Q")
                    Dim rcPaymentFile As New clRowData(rid)

                    rcPaymentFile.Status = clRowData.enRowStatus.enPreparedForAdding
                    rcPaymentFile.SetFieldData("7Q813", clCounter.GetInstance.CounterValue(DataEngine, "7Q"))
                    rcPaymentFile.SetFieldData("7Q800", New clFileName(strBelegDatei).FileName)
                    rcPaymentFile.SetFieldData("7Q802", New clFileName(strBelegDatei).Extension)
                    rcPaymentFile.SetFieldData("7Q801", strBelegDatei)
                    rcPaymentFile.SetFieldData("7Q811", rcOrigin.Key)
                    rcPaymentFile.SetFieldData("7Q810", rcOrigin.TableID)
                    rcPaymentFile.SetFieldData("7Q812", rcOrigin.Owner)
                    rcPaymentFile.SetFieldData("7Q806", "PaymentTransactionNote")
                    rcPaymentFile.SetFieldData("7Q899", True)

                    lstRowsToLog.Add(rcPaymentFile)

                    ' The parameter name only has to match the @PaymentFilePDF placeholder in the
                    ' fragment below.
                    lstParams.Add(DBLayer.NewParameter("PaymentFilePDF", rcPaymentFile.FieldData("7Q813").ValueString))
                    strSQL = strSQL & ", " & mdGlobals.FieldMap("6J810").RealFieldName & " = @PaymentFilePDF "
                End If
            End If

            ' If no field held a dotted path, the half-built SQL, which still has no WHERE, is
            ' discarded, and the payment row is neither updated nor flagged.
            If lstRowsToLog.Count > 0 Then
                strSQL = strSQL & "WHERE ZV_TransactionID = @TransactionID AND ZV_Owner = @Owner"

                ExecLayer.ExecuteWithParameters(strSQL, lstParams.ToArray)
                ' The file rows are inserted only after the payment row has been updated, labelled
                ' "Patch_1.27.0337".
                DataEngine.AddNewData_NoLog(lstRowsToLog.ToArray, False, "Patch_1.27.0337")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub ciq()
        AddDefaultLookupListEntries("DMSTyp")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.CO.Table.SQLTableName }
    ''' </summary>
    Private Sub cir()
        ' Passes three 7C00x fields and four 7C8xx fields to AddIgnoreFieldForCloning.
        AddIgnoreFieldForCloning("7C002")
        AddIgnoreFieldForCloning("7C003")
        AddIgnoreFieldForCloning("7C005")

        AddIgnoreFieldForCloning("7C801")
        AddIgnoreFieldForCloning("7C802")
        AddIgnoreFieldForCloning("7C817")
        AddIgnoreFieldForCloning("7C820")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cis()
        AddDefaultLookupListEntries("EigenschaftGruppe")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.UC.Table.SQLTableName }
    ''' </summary>
    Private Sub cit()
        ' Fields 61808 to 61814 are passed on only when they exist in the field map, while 61815
        ' below is passed without a check.
        If mdGlobals.FieldMap.ContainsKey("61808") Then AddIgnoreFieldForCloning("61808")
        If mdGlobals.FieldMap.ContainsKey("61810") Then AddIgnoreFieldForCloning("61810")
        If mdGlobals.FieldMap.ContainsKey("61811") Then AddIgnoreFieldForCloning("61811")
        If mdGlobals.FieldMap.ContainsKey("61812") Then AddIgnoreFieldForCloning("61812")
        If mdGlobals.FieldMap.ContainsKey("61813") Then AddIgnoreFieldForCloning("61813")
        If mdGlobals.FieldMap.ContainsKey("61814") Then AddIgnoreFieldForCloning("61814")

        AddIgnoreFieldForCloning("61815")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.FL.Table.SQLTableName }
    ''' </summary>
    Private Sub ciu()
        If FieldMap.ContainsKey("21843") Then
            ' The friendly name is changed only while it still reads 'ISIN / WKN', so a name set
            ' by the user is not overwritten.
            ExecLayer.Execute(String.Format("UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'ISIN' WHERE FL_FieldID = '{0}' AND FL_FriendlyName = 'ISIN / WKN'", "21843"))
        End If
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.ST.Table.SQLTableName }
    ''' </summary>
    Private Sub civ()
        If mdGlobals.FieldMap.ContainsKey("22801") Then
            ' Maps each German status code to an English state key, e.g. '1.2 unvollständig'
            ' becomes 'registered' and '8.3 beendet' becomes 'refunded'; any other status gets ''.
            ' Only rows whose target column is NULL or '' are touched, so values already set are
            ' kept.
            ExecLayer.Execute("UPDATE Agentur_ST_Status SET " & mdGlobals.FieldMap("22801").RealFieldName &
                              " = " & vbCrLf &
                              "CASE WHEN ST_Status = '0.1 erfassung' THEN 'created'" & vbCrLf &
                              vbTab & " WHEN ST_Status IN ('1.1 eingereicht', '1.2 unvollständig', '1.3 vollständig') THEN 'registered'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '1.4 intern ok' THEN 'compliant'" & vbCrLf &
                              vbTab & " WHEN ST_Status IN ('2.1 prüfung extern', '2.2 nacharbeitung', '2.3 prüfung negativ', '2.4 freigegeben', '2.5 reserviert') THEN 'registered'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '3.1 angenommen' THEN 'accepted'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '3.2 aktiv' THEN 'active'" & vbCrLf &
                              vbTab & " WHEN ST_Status IN ('7.1 warten', '7.2 zurückgestellt', '7.3 gestört') THEN 'registered'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '8.1 übertragen' THEN 'transferred'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '8.2 gekündigt' THEN 'canceled'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '8.3 beendet' THEN 'refunded'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '8.4 reduziert' THEN 'transferred'" & vbCrLf &
                              vbTab & " WHEN ST_Status = '9.1 storno' THEN 'canceled'" & vbCrLf &
                              vbTab & " WHEN ST_Status IN ('9.2 widerruf', '9.3 abgelehnt', '9.4 annahmestop') THEN 'refused'" & vbCrLf &
                              vbTab & "ELSE ''" & vbCrLf &
                              "END, ST_Changed = 1" & vbCrLf &
                              "WHERE IsNull(" & mdGlobals.FieldMap("22801").RealFieldName & ", '') = ''"
            )
        End If
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub ciw()
        AddDefaultLookupListEntries("RegisterType")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cix()
        AddDefaultLookupListEntries("FatcaCrsStatus", "3")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub ciy()
        AddDefaultLookupListEntries("KindOfShare")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.PR.Table.SQLTableName }
    ''' </summary>
    Private Sub ciz()
        ' Counts the products whose 2162A link is empty or NULL; these are the rows the final
        ' UPDATE fills.
        Dim sqlProductWithoutGS As New clSQLQueryNew(xtbl.PR.Table)

        sqlProductWithoutGS.Fields.Add(New clSQLQueryNew.clGroupFunctionField("21000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        sqlProductWithoutGS.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("2162A"))
        Dim lngProductsWithoutGS = Me.DataEngine.GetIntFromQuery(sqlProductWithoutGS)

        Dim sqlGesellschafter As New clSQLQueryNew(xtbl.GS.Table)
        ' Counts all GS rows; this count decides below whether a default GS is created and which
        ' key the products receive.
        sqlGesellschafter.Fields.Add(New clSQLQueryNew.clGroupFunctionField("2A000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        Dim lngGSCount = Me.DataEngine.GetIntFromQuery(sqlGesellschafter)

        Dim strNewGSKey As String
        ' A default GS is created when orphan products exist and there is not exactly one GS, or
        ' when there is no GS at all. Example: 5 orphans and 3 GS creates one; 5 orphans and 1 GS
        ' reuses that one; 0 orphans and 0 GS creates one; 0 orphans and 2 GS does nothing.
        If (lngProductsWithoutGS > 0 AndAlso lngGSCount <> 1) OrElse (lngGSCount = 0) Then
            ' The new GS uses Settings.UID as its key, and it is created only when CheckUniqueID
            ' returns True for that identifier.
            Dim ridGSKey As New clRowIdentifier(Settings.UID, Settings.DBProps.UID.Value, "2A")

            If DataEngine.CheckUniqueID(ridGSKey) Then
                ' The partner row is built first, with a counter key, so that its key can be
                ' stored in the GS row; its name "Standard-Gesellschaft " plus the UID is also
                ' copied into B0890.
                Dim ridPartnerKey As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "B0"), Settings.DBProps.UID.Value, "B0")
                Dim rowPartner_NEW As New clRowData(ridPartnerKey)
                rowPartner_NEW.Status = clRowData.enRowStatus.enPreparedForAdding
                rowPartner_NEW.SetFieldData("B0891", 1)
                rowPartner_NEW.SetFieldData("B0892", 63)
                rowPartner_NEW.SetFieldData("B0870", "Standard-Gesellschaft " & Settings.UID)
                rowPartner_NEW.SetFieldData("B0890", rowPartner_NEW.FieldData("B0870").ValueString)

                Dim rowGS_NEW As New clRowData(ridGSKey)
                rowGS_NEW.Status = clRowData.enRowStatus.enPreparedForAdding
                ' 2A6B0 links the GS to the partner; 2A800 gets the partner name only when that
                ' field exists.
                rowGS_NEW.SetFieldData("2A6B0", rowPartner_NEW.Key)
                If FieldMap.ContainsKey("2A800") Then rowGS_NEW.SetFieldData("2A800", rowPartner_NEW.FieldData("B0870").ValueString)

                ' Partner and GS are inserted together in one call, partner first, labelled
                ' "Patch_1.27.0350".
                DataEngine.AddNewData_NoLog({rowPartner_NEW, rowGS_NEW}, True, "Patch_1.27.0350")
            End If
        End If

        ' The key defaults to Settings.UID, the key of the GS created above; with exactly one
        ' existing GS, that GS's own key is read instead.
        strNewGSKey = Settings.UID
        If lngGSCount = 1 Then
            Dim sqlNewGSKey As New clSQLQueryNew(xtbl.GS.Table)
            sqlNewGSKey.Fields.Add("2A000")
            sqlNewGSKey.MaxRecords = 1
            strNewGSKey = DataEngine.GetStrFromQuery(sqlNewGSKey)
        End If

        ' Only products with an empty or NULL 2162A receive the key, and 21900 is set to 1 on the
        ' same rows; GetSQL provides the column expressions.
        ExecLayer.ExecuteWithParameters(String.Format("UPDATE {0} SET {1} = @NewPrGSKey , {2} = 1 WHERE IsNull({1}, '') = ''",
                                                       xtbl.PR.Table.SQLTableName,
                                                       mdGlobals.FieldMap("2162A").GetSQL,
                                                       mdGlobals.FieldMap("21900").GetSQL),
                                        {DBLayer.NewParameter("NewPrGSKey", strNewGSKey)})
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.CK.Table.SQLTableName }
    ''' </summary>
    Private Sub cja()
        ' Runs only when table 9R is in the table map.
        If mdGlobals.TableMap.ContainsKey("9R") Then
            Dim strSQLCS As String
            ' Selects each distinct key, target and type combination in CS that has no matching CK
            ' row. Coalesce lets NULLs match, e.g. CS (K1, NULL, NULL) matches CK (K1, '', 0).
            ' GROUP BY keeps duplicates in CS from producing two CK rows.
            strSQLCS = "SELECT CS_Key, Coalesce(CS_TargetTable, '') AS TargetTable, Coalesce(CS_Type, 0) AS Type" & vbCrLf &
                       "FROM Config_CS_ContentSystem" & vbCrLf &
                       "WHERE NOT EXISTS (SELECT 1 FROM Config_CK_ContentSystemKey WHERE CK_Key = CS_Key AND Coalesce(CK_TargetTable, '') = Coalesce(CS_TargetTable, '') AND Coalesce(CK_Type, 0) = Coalesce(CS_Type, 0) )" & vbCrLf &
                       "GROUP BY CS_Key, Coalesce(CS_TargetTable, ''), Coalesce(CS_Type, 0)"

            For Each drCS As DataRow In Me.DataEngine.GetDataTableFromQuery(strSQLCS).Rows
                ' One CK row per missing combination, keyed from the 9R counter and inserted
                ' separately on each pass through the loop.
                Dim ridCK As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "9R"), Settings.DBProps.UID.Value, xtbl.CK.Table)
                Dim rowCK As New clRowData(ridCK)

                rowCK.Status = clRowData.enRowStatus.enPreparedForAdding
                rowCK.SetFieldData("9R800", MakeText(drCS("CS_Key")))
                rowCK.SetFieldData("9R802", MakeText(drCS("TargetTable")))
                rowCK.SetFieldData("9R801", MakeInt(drCS("Type")))
                rowCK.SetFieldData("9R803", mdTools.SetBit(0, 0))

                DataEngine.AddNewData_NoLog(New clRowData() {rowCK}, True, "Patch_1.27.0351")
            Next
        End If
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.UG.Table.SQLTableName }
    ''' </summary>
    Private Sub cjb()
        ' Takes the group name, a German description and the version string "1.27.0352".
        AddUserGroup("SysNotification-TransparencyRegisterFileDownload-Users", "Systembenachrichtigungsgruppe für heruntergeladene Dokumente vom Transparenzregister", "1.27.0352")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjc()
        AddDefaultLookupListEntries("Laenderzugehoerigkeit")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.PP.Table.SQLTableName }
    ''' </summary>
    Private Sub cjd()
        ' Resets the B0414 field settings to their defaults.
        FieldMap("B0414").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.PP.Table.SQLTableName }
    ''' </summary>
    Private Function cje() As Boolean
        ' True whenever the stored B0414 parameters differ from the default parameters.
        Return FieldMap("B0414").Parameters <> FieldMap("B0414").GetDefaultParameters
    End Function
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjf()
        AddDefaultLookupListEntries("EreignisTyp", "TransparenzregisterEinsicht")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjg()
        AddDefaultLookupListEntries("InvVParentFondsRelation")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjh()
        AddDefaultLookupListEntries("ContractStateGroup")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cji()
        ' Sets the same QY caption as cin, as a step of its own.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'QY_Quartely to Yearly' WHERE LL_Key = 'QY' AND LL_Group = 'AIFMDFrequencyChange'")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjj()
        AddDefaultLookupListEntries("WS_OpenData", "addressDetailUsage")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.XX.Table.SQLTableName }
    ''' </summary>
    Private Sub cjk()
        FieldMap("B2807").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.XX.Table.SQLTableName }
    ''' </summary>
    Private Function cjl() As Boolean
        ' True while field B2807 has no parameters, the field that cjk resets.
        Return mdTools.IsEmpty(FieldMap("B2807").Parameters)
    End Function
    ''' <summary>
    ''' Patch für { xtbl.RG.Table.SQLTableName }
    ''' </summary>
    Private Sub cjm()
        ' The group is renamed only when no row already uses the new name.
        ExecLayer.Execute("UPDATE Config_RG_ReportGroups SET RG_Group = 'Zeitreihen_Portfoliomanagement', RG_Changed = 1 WHERE RG_Group = 'Zeitreihen_Portfolio' AND 'Zeitreihen_Portfoliomanagement' NOT IN (SELECT RG_Group FROM Config_RG_ReportGroups)")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.UG.Table.SQLTableName }
    ''' </summary>
    Private Sub cjn()
        AddUserGroup("SysNotification-FrontdeskPrintjobFailed-Users", "Systembenachrichtigungsgruppe für Fehler beim Berichtsdruck im Frontdesk", "1.28.0364")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.FL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjo()
        FieldMap("9R803").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.FL.Table.SQLTableName }
    ''' </summary>
    Private Function cjp() As Boolean
        ' cjo reads FieldMap("9R803") without a check of its own; this function reports whether
        ' that entry exists.
        Return FieldMap.ContainsKey("9R803")
    End Function
    ''' <summary>
    ''' Patch für { xtbl.FL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjq()
        FieldMap("9G802").UpdateWithDefaults(ExecLayer)
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.FL.Table.SQLTableName }
    ''' </summary>
    Private Function cjr() As Boolean
        ' The friendly name must match this exact stored text, spelling included, for the result
        ' to be True.
        Return FieldMap.ContainsKey("9G802") AndAlso FieldMap.FriendlyName("9G802") = "Vewendungslimit"
    End Function
    ''' <summary>
    ''' Patch für { xtbl.LL.Table.SQLTableName }
    ''' </summary>
    Private Sub cjs()
        AddDefaultLookupListEntries("CouponDiscountType")
    End Sub
    ''' <summary>
    ''' Patch für { xtbl.MC.Table.SQLTableName }
    ''' </summary>
    Private Sub cjt()
        ' Field 9G813 only gates the two updates, which write fixed discount types to the
        ' campaigns named EKErlass and AgioErlass and flag them changed.
        If FieldMap.ContainsKey("9G813") Then
            ExecLayer.Execute("UPDATE Agentur_MC_MarketingAktionen SET MC_DiscountType = 'EK', MC_Changed = 1 WHERE MC_Name = 'EKErlass'")
            ExecLayer.Execute("UPDATE Agentur_MC_MarketingAktionen SET MC_DiscountType = 'Agio', MC_Changed = 1 WHERE MC_Name = 'AgioErlass'")
        End If
    End Sub
#End Region

End Class
