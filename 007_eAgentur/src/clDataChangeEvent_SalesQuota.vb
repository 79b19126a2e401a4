''' <summary>
''' Keeps sales-quota usage records in step with table 20 contracts. This applies only when the
''' owner's PR entry has 21893 set. On insert, a usage is booked if 20650 is present and 20021 and
''' 20006 are filled. On update of any of these fields, usages are removed, rebooked or retargeted
''' to the carer's current quota. Before an update of 39804 on table 39, the change is refused while
''' sales-quota links point at the row. On delete, all usages of the row are removed in one bulk.
''' The branches are tried in order, and only the first match runs.
''' </summary>
Public Class clDataChangeEvent_SalesQuota
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew) Then
            ' Daten wurden neu angelegt
            If oRowNew.TableID = "20" Then
                ' Verträge die nicht auf einem Verkaufskontingent Produkt sind, werden nicht berücksichtigt.
                If Not IsSalesQuotaProduct(DataBlock, oRowNew.Owner) Then Return Nothing

                If Not oRowNew.ContainsField("20650") Then Return Nothing

                If Not oRowNew.FieldData("20021", Nothing).Empty AndAlso Not oRowNew.FieldData("20006", Nothing).Empty Then
                    ' Inserts made by a change-or-eliminate transaction whose old ID is also in
                    ' table 20 book no usage.
                    If TypeOf (DataBlock.CurrentTransactionInfo) Is clDataEngine.clChangeOrEleminateRecordTransactionInfo AndAlso DirectCast(DataBlock.CurrentTransactionInfo, clDataEngine.clChangeOrEleminateRecordTransactionInfo).OldId.TableID = "20" Then Return Nothing
                    SetSalesQuotaUsage(DataBlock, New clContract(DataBlock, oRowNew.Identifier))
                End If
            End If

        ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update) Then
            ' Daten wurden geändert
            If oRowNew.TableID = "20" Then
                ' Verträge die nicht auf einem Verkaufskontingent Produkt sind, werden nicht berücksichtigt.
                If Not IsSalesQuotaProduct(DataBlock, oRowNew.Owner) Then Return Nothing

                ' Only changes to 20650, 20006 or 20021 can affect the booking.
                If Not oDiffRow.ContainsField("20650") AndAlso Not oDiffRow.ContainsField("20006") AndAlso Not oDiffRow.ContainsField("20021") Then Return Nothing

                ' Each field takes the new row's value and falls back to the old row's. If any of
                ' the three is empty, every usage of the contract is deleted.
                If FieldEmpty(DataBlock, oRowOld, oRowNew, "20021") OrElse FieldEmpty(DataBlock, oRowOld, oRowNew, "20006") OrElse FieldEmpty(DataBlock, oRowOld, oRowNew, "20650") Then
                    For Each oSQU As clSalesQuotaUsage In clSalesQuotaUsage.GetSalesQuotaUsage(DataBlock, oRowOld.Identifier)
                        oSQU.Delete(DataBlock)
                    Next
                Else
                    Dim alOldSqu As List(Of clSalesQuotaUsage) = clSalesQuotaUsage.GetSalesQuotaUsage(DataBlock, oRowOld.Identifier)
                    If alOldSqu.Count > 1 Then
                        For Each oSQU As clSalesQuotaUsage In clSalesQuotaUsage.GetSalesQuotaUsage(DataBlock, oRowOld.Identifier)
                            oSQU.Delete(DataBlock)
                        Next
                    End If

                    Dim oContract As New clContract(DataBlock, oRowNew.Identifier)
                    ' With no earlier usage, a fresh one is booked. Otherwise the first usage is
                    ' moved to the quota that the carer returns for the current 20021 date, 20006
                    ' amount, contract key and tariff. If no quota is returned, the usage is
                    ' deleted.
                    If alOldSqu.Count = 0 Then
                        ' Vorher war kein Verkaufskontingent verbucht
                        SetSalesQuotaUsage(DataBlock, oContract)
                    Else
                        ' Vorher war ein Verkaufskontingent verbucht
                        Dim oSQU As clSalesQuotaUsage = alOldSqu(0)
                        Dim oCarer As New clCarer(DataBlock, oContract.BetreuerNr)
                        Dim oSQ As clSalesQuota = oCarer.GetSalesQuota(oContract.Owner, GetFieldData(DataBlock, oRowOld, oRowNew, "20021").ValueDate, GetFieldData(DataBlock, oRowOld, oRowNew, "20006").ValueDoubleNullable, oContract.Key, oContract.Tarif)
                        If oSQ IsNot Nothing Then
                            oSQU.SalesQuotaIdentifier = oSQ.Identifier
                            oSQU.Save(DataBlock)
                        Else
                            oSQU.Delete(DataBlock)
                        End If
                    End If
                End If
            End If

        ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Update) Then
            ' The exception below is not caught in Run, so it propagates to the caller. Its
            ' message says that the payment status cannot change because customers would lose
            ' their sales-quota assignment.
            If oRowNew.TableID = "39" Then
                ' Prüfung ob erfolgreiche Lastschriftsätze von Kunden mit einem Verkaufskontingent verbunden sind.
                If Not oDiffRow.ContainsField("39804") Then Return Nothing

                Dim oSQLLink As New clSQLQueryNew(xtbl.LK.Table)
                oSQLLink.Fields.Add(New clSQLQueryNew.clGroupFunctionField("C4000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                oSQLLink.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enSalesQuota)
                oSQLLink.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowNew.Identifier, "C4805", "C4807", "C4806"))

                ' Counts LK links of the sales-quota type whose C4805, C4807 and C4806 identify
                ' this row. A single link is enough to refuse the change.
                If DataBlock.GetDataEngine.GetIntFromQuery(oSQLLink) > 0 Then
                    Throw New mimevel.common.Exceptions.MimevelException(_T("Der Zahlungsstatus kann nicht geändert werden, weil er auf Grund bestehender Verbindungen dazu führen würde, dass Kunden nicht mehr Verkaufskontingenten zugeordnet sind."))
                End If
            End If
        ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Delete) Then
            ' Usages of the deleted row are queued and removed in a single bulk save, whatever
            ' table the row belongs to.
            Dim bulk As New clRowObjectsBulk
            For Each oSQU As clSalesQuotaUsage In clSalesQuotaUsage.GetSalesQuotaUsage(DataBlock, oRowOld.Identifier)
                oSQU.DeleteBulk(bulk)
            Next
            bulk.Save(DataBlock)
        End If
        Return Nothing
    End Function

    Private Function IsSalesQuotaProduct(oDataBlock As clDataBlock, strProduct As String) As Boolean
        Dim oSQL As New clSQLQueryNew(xtbl.PR.Table)
        oSQL.Fields.Add("21893")
        oSQL.Where.AddSimplePart("21999", strProduct)
        Return oDataBlock.GetDataEngine.GetBoolFromQuery(oSQL)
    End Function


    ''' <summary>
    ''' Unsigned contracts book nothing. The quota is chosen by signing date, sum and tariff with no
    ''' contract key, and a usage is created only when a quota is found.
    ''' </summary>
    Private Sub SetSalesQuotaUsage(oDataBlock As clDataBlock, oContract As clContract)
        If oContract.DateSigned Is Nothing Then Return
        Dim oCarer As New clCarer(oDataBlock, oContract.BetreuerNr)
        Dim oSQ As clSalesQuota = oCarer.GetSalesQuota(oContract.Owner, MakeDate(oContract.DateSigned), oContract.VerssummeNullable, Nothing, oContract.Tarif)
        If oSQ IsNot Nothing Then
            Dim oSQU As New clSalesQuotaUsage(oDataBlock) With {.ContractIdentifier = oContract.Identifier, .SalesQuotaIdentifier = oSQ.Identifier}
            oSQU.Save(oDataBlock)
        End If
    End Sub

    ''' <summary>
    ''' If the new row carries the field, its value wins, even when empty. Otherwise the old row's
    ''' value is used, and with no rows an empty field is returned.
    ''' </summary>
    Private Function GetFieldData(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As clRowData.clFieldData
        Dim oFieldmapEntry As mdFieldmap.FieldMap.Entry = oDataBlock.FieldMap(strFieldID)
        If oRowNew IsNot Nothing AndAlso oRowNew.Fields.Contains(oFieldmapEntry) Then Return oRowNew.FieldData(oFieldmapEntry, Nothing)
        If oRowOld IsNot Nothing Then Return oRowOld.FieldData(oFieldmapEntry, Nothing)
        Return New clRowData.clFieldData(oFieldmapEntry, Nothing)
    End Function

    ''' <summary>
    ''' Empty means the value string is null or "".
    ''' </summary>
    Private Function FieldEmpty(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As Boolean
        Return String.IsNullOrEmpty(GetFieldData(oDataBlock, oRowOld, oRowNew, strFieldID).ValueString)
    End Function

End Class
