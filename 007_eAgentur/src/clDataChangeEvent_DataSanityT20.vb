'Class clDataChangeEvent_DataSanityT20 
'Bereinigt Kontoverbindungen beim Löschen/Verändern eines Datensatzes
'Legt bei KundenNr in Vertrag später eine Beteiligung an
Public Class clDataChangeEvent_DataSanityT20
    Inherits clDataChangeEventMgr.clMessage
    Private Shared gLockCheckBeteiligung As New Object

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Flag 18 takes the delete path only, and the account and customer-number checks are
        ' skipped.
        If mdTools.IsFlagSet(lType, 18) Then
            CheckBeteiligungOnContractDelete(DataBlock, oRowOld)
        Else
            If oRowNew.Fields.Contains(mdGlobals.FieldMap.Item("20610")) Then 'KundenNr in Vertrag
                Dim strKundenNr As String = oRowNew.FieldData("20610", Nothing).ValueString
                If String.IsNullOrEmpty(strKundenNr) Then
                    ' An empty customer number aborts the whole save, so a contract is never
                    ' stored without its customer.
                    Throw New mimevel.common.Exceptions.MimevelException("Fehler: Die KundenNr von Vertrag " & oRowNew.Key & " würde gelöscht werden, die Daten wurden nicht gespeichert." & vbCrLf & "Bitte melden Sie sich bei mimevel und beschreiben Sie ihr Vorgehen. Vielen Dank für Ihre Mithilfe!")
                End If
                Dim strOwningRecordID As String
                If mdGlobals.Settings.DBProps.UseNewAddresses.Value Then
                    strOwningRecordID = "B26B0"
                    ' With new addresses, the contract's customer number is replaced by field
                    ' 106B0 of that customer, because account owners are then stored under
                    ' that value in column B26B0.
                    strKundenNr = mdTypes.MakeText(DataBlock.GetDom("106B0", enDOMFunction.DOMFirst, New clRowIdentifier(strKundenNr, eAgentur.xtbl.KU.Table.DefaultOwner(), eAgentur.xtbl.KU.Table), False))
                Else
                    strOwningRecordID = "B2610" 'Fix Vertrag:VT_KundenNr
                End If
                If Not mdGlobals.Settings.DBProps.UseNewBankAccountUsage.Value Then
                    'üblicherweise hat jedes Kundenprofil eigene Kontoverbindungen und Zweckkontoverbindungen werden im Profil definiert.
                    'Kontoverbindungen für Vertragskonten werden nicht im Vertrag verwaltet.
                    If Not DataBlock.FieldMap.ContainsKey("206B2") Then
                        ' The legacy account field must exist whenever UseNewBankAccountUsage
                        ' is off, otherwise the save fails here.
                        Throw New mimevel.common.Exceptions.MimevelException("DataSanityT20: UseNewBankAccountUsage = false aber das Feld VT_KontoVerbindung (206B2) existiert nicht in der Fieldmap")
                    End If
                    ' The customer number goes into the parameter named strOwningRecordID and
                    ' the owning-record column id into strKV_OwningRecordID_FieldId, so each
                    ' account's owner column is compared with the customer number.
                    CheckKontoVerbindung(DataBlock, lType, oSQL, oRowNew, oRowOld, strKundenNr, strOwningRecordID, "206B2")
                    CheckKontoVerbindung(DataBlock, lType, oSQL, oRowNew, oRowOld, strKundenNr, strOwningRecordID, "20813")
                    CheckKontoVerbindung(DataBlock, lType, oSQL, oRowNew, oRowOld, strKundenNr, strOwningRecordID, "20814")
                End If
            End If

            'Hier muss auch bei Journaleinspielung einer KW geprüft werden, sonst Fehler in der Kreditorenfibu
            If oRowNew.Fields.Contains(mdGlobals.FieldMap.Item("20610")) Then
                CheckBeteiligung(DataBlock, lType, oRowNew)
            End If
        End If

        Return Nothing
    End Function

    <System.Obsolete("VT_Kontoverbindung is obsolete. Use Zweckkontoverbindungen when UseNewBankAccountUsage=true (default since 2017)")>
    Private Shared Sub CheckKontoVerbindung(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oRowNew As clRowData, oRowOld As clRowData, strOwningRecordID As String, strKV_OwningRecordID_FieldId As String, strFieldID As String)
        Dim strKontoverbindung As String = ""
        If oRowNew.Fields.Contains(mdGlobals.FieldMap.Item(strFieldID)) Then
            strKontoverbindung = oRowNew.FieldData(strFieldID, Nothing).ValueString
        ElseIf mdTools.CheckBit(lType, 4) Then 'Delete
            strKontoverbindung = oRowOld.FieldData(strFieldID, Nothing).ValueString
        End If
        If mdTools.IsNotEmpty(strKontoverbindung) Then
            'Nur Kontoverbindungen checken, wenn sie gefüllt sind !
            Dim sqlChk As New clSQLQueryNew(enSqlFlags.None)
            sqlChk.From.Table = eAgentur.xtbl.KV.Table
            sqlChk.Fields.Add(strKV_OwningRecordID_FieldId)
            sqlChk.Where.AddSimplePart("B2000", strKontoverbindung) 'Kontoverbindungen.ID
            Dim strChk As String = oDataBlock.DataEngine.GetStrFromQuery(sqlChk.GetSQL(), False, Nothing)
            ' An empty result also clears the link, because an account ID with no account row,
            ' or with no owner, counts as not belonging to this customer.
            If String.IsNullOrEmpty(strChk) OrElse strChk <> strOwningRecordID Then 'Aktuelle Profilnummer ungleich Profilnummer an Kontoverbindung
                mdTracer.TraceWarn("CheckKontoVerbindung: Die Kontoverbindung mit der ID " & strKontoverbindung & " für den Datensatz " & strKV_OwningRecordID_FieldId.Left(2) & " gehört nicht zum Datensatz " & strOwningRecordID & " und wird daher im Vertrag gelöscht")
                'Die Kontoverbindung wird dann im Vertrag gelöscht !!
                oRowNew.SetFieldData(strFieldID, Nothing, False)
                ' The field is cleared both in the row and in the pending SQL statement, so
                ' the stored contract is written with no account link as well.
                oSQL.AddFieldAndValue(strFieldID, Nothing, clSQLQuery.enExpressionType.NormalField)
            End If
        End If
    End Sub

    Private Shared Sub CheckBeteiligung(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oRowNew As clRowData)
        If mdTools.CheckBit(lType, 8) OrElse mdTools.CheckBit(lType, 4) Then '8=Write 4=Delete
            'Write Vertrag
            Dim strKundenNr As String
            Dim fdKundenNr As clRowData.clFieldData = oRowNew.FieldData("20610", Nothing)
            strKundenNr = fdKundenNr.ValueString
            ' The lock is shared by all instances, so check-then-create in this process cannot
            ' make two participation records for one customer.
            SyncLock gLockCheckBeteiligung
                'synclock, da ein Vertrag, der ja ein Datensatz ist, eine Beteiligung, die ein Vertrag ist, anlegt. 
                'das Prüfen auf der Beteiligung geht nur synchron, damit zwischen Prüfen und Anlegen nicht zwei Vorgänge doppelt eintreten
                If Not oDataBlock.DataEngine.CheckIDExists(New clRowIdentifier(strKundenNr, oRowNew.Owner, eAgentur.xtbl.BN.Table)) Then 'Check ob es einen VTLink in der Beteiligung gibt
                    Dim rdNew As clRowData = clRowData.GetRowForAddNew(oDataBlock, eAgentur.xtbl.BN.Table, oRowNew.Owner)
                    Dim strBetreuer As String = ""
                    oRowNew.TryFieldDataString("20710", strBetreuer)
                    If String.IsNullOrEmpty(strBetreuer) Then
                        ' With no advisor on the contract, the default owner of the customer
                        ' table is used.
                        strBetreuer = eAgentur.xtbl.KU.Table.DefaultOwner()
                    End If
                    rdNew.Key = strKundenNr
                    rdNew.SetFieldData(New clRowData.clFieldData("80710", strBetreuer))
                    rdNew.Save(oDataBlock, Nothing, Nothing)
                End If
            End SyncLock
        End If
    End Sub

    Private Sub CheckBeteiligungOnContractDelete(oDataBlock As clDataBlock, rdVT As clRowData)
        Dim strKundenNr As String
        Dim fdKundenNr As clRowData.clFieldData = rdVT.FieldData("20610", Nothing)
        strKundenNr = fdKundenNr.ValueString
        SyncLock gLockCheckBeteiligung
            'synclock, da ein Vertrag, der ja ein Datensatz ist, eine Beteiligung, die ein Vertrag ist, anlegt. 
            'das Prüfen auf der Beteiligung geht nur synchron, damit zwischen dem Prüfen und anlegen nicht zwei Vorgänge doppelt eintreten
            If Not mdTypes.MakeBool(clDataEngine.GetDom(oDataBlock, "20000", enDOMFunction.DOMCount, mdTools.DomCond(New String() {"20610", strKundenNr, "20999", rdVT.Owner}), Nothing, True, Nothing)) Then
                Dim rdBeteiligung As clRowData = oDataBlock.GetRow(New clRowIdentifier(strKundenNr, rdVT.Owner, eAgentur.xtbl.BN.Table), True, False)
                ' The participation is deleted only if it was actually loaded, so a missing
                ' record is skipped.
                If rdBeteiligung.Status = clRowData.enRowStatus.enReady Then
                    oDataBlock.GetDataEngine().DeleteRecord(oDataBlock, rdBeteiligung, Nothing, Nothing, Nothing)
                End If
            End If
        End SyncLock
    End Sub
End Class
