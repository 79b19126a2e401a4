''' <summary>
''' Handles writes to rows that carry 60661, 60008 and 60004 and are not yet bound to an OPOS
''' through 6066M. If 60810 is empty, the two transaction types read from 60661 and 60008 are looked
''' up. When either type is marked OPOS, a clOpos is built from the row and saved together with the
''' transaction. If 60810 names another BD row, the current row is attached to that row's OPOS and
''' the open amount is recomputed. If the named row was the OPOS source, the source moves to the
''' earliest unlinked BD row of that OPOS. GetFieldData chooses which row a value is read from, and
''' GetFondsTransactionType serves types from a per-owner cache.
''' </summary>
Public Class clDataChangeEvent_FondsTransaction
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        If oRowNew.ContainsField("60661") AndAlso oRowNew.ContainsField("60008") AndAlso oRowNew.ContainsField("60004") Then
            ' The value goes through GetFieldData, so on an update a 6066M held only in the diff
            ' or old row also counts.
            If Not GetFieldData(oDiffRow, oRowNew, oRowOld, "6066M").Empty Then Return Nothing

            ' Transactions running under the skip-OPOS-auto-update info are left alone.
            If TypeOf (DataBlock.CurrentTransactionInfo) Is clDataEngine.clSkipOposAutoUpdateTransactionInfo Then
                Return Nothing
            End If

            If GetFieldData(oDiffRow, oRowNew, oRowOld, "60810").Empty Then
                Dim oFTS As clFondsTransactionType = GetFondsTransactionType(DataBlock, oRowNew.Owner, GetFieldData(oDiffRow, oRowNew, oRowOld, "60661").ValueIntegerNullable)
                Dim oFTD As clFondsTransactionType = GetFondsTransactionType(DataBlock, oRowNew.Owner, GetFieldData(oDiffRow, oRowNew, oRowOld, "60008").ValueIntegerNullable)

                ' Either type is enough. A type is Nothing when its field has no value or no
                ' cached type matches.
                If (oFTD IsNot Nothing AndAlso oFTD.OPOS) OrElse (oFTS IsNot Nothing AndAlso oFTS.OPOS) Then
                    Dim oNew1 As New clFondsTransaction_new(DataBlock, oRowNew)
                    Dim oOPOS1 As clOpos = oNew1.GetOpos(DataBlock)
                    ' Nothing is saved unless GetOpos returns an OPOS. When it does, the OPOS is
                    ' saved before the transaction.
                    If oOPOS1 IsNot Nothing Then
                        oOPOS1.Save(DataBlock)
                        oNew1.Save(DataBlock)
                    End If
                End If
                Return Nothing
            End If

            'Neue Transaktion ist zu einer alten gebunden
            Dim oNew As New clFondsTransaction_new(DataBlock, DataBlock.QueryRow(New clRowIdentifier(GetFieldData(oDiffRow, oRowNew, oRowOld, "60810").ValueString, oRowNew.Owner, xtbl.BD.Table), False))
            ' oNew wraps the earlier BD row named by 60810, looked up under the current row's
            ' owner. If it has neither an OPOS type nor an OposID, there is nothing to attach to.
            If oNew.GetOposType(DataBlock) Is Nothing AndAlso Not IsNotEmpty(oNew.OposID) Then Return Nothing

            Dim oOpos As clOpos = oNew.GetOpos(DataBlock)
            If oOpos IsNot Nothing Then
                ' The current row receives the key of the referenced transaction's OPOS as its
                ' OposID.
                Dim o As New clFondsTransaction_new(DataBlock, oRowNew.Identifier) With {.OposID = oOpos.Key}
                o.Save(DataBlock)
                ' The OPOS is saved here only when UpdateOpenAmount reports a change.
                If oOpos.UpdateOpenAmount() Then oOpos.Save()

                ' The replacement source is the first same-owner BD row with 6066M equal to the
                ' OPOS key and an empty or null 60810, ordered by 60005. If no such row exists,
                ' the source stays unchanged.
                If oOpos.SourceTransactionID = oNew.Key Then
                    Dim oSQL1 As New clSQLQueryNew(xtbl.BD.Table)
                    oSQL1.Where.AddSimplePart("60999", oNew.Owner)
                    oSQL1.Where.AddSimplePart("6066M", oOpos.Key)
                    oSQL1.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("60810"))
                    oSQL1.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("60005", True))
                    oSQL1.MaxRecords = 1
                    Dim rd As clRowData = oSQL1.GetFirstRowData(DataBlock)
                    If rd IsNot Nothing Then
                        oOpos.SourceTransactionID = rd.Key
                        oOpos.Save()
                    End If
                End If
            End If

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns field data in this order of precedence. When only the new row is given, as on an
    ''' insert, its value is used. Otherwise the diff row wins over the old row, and the new row is
    ''' ignored. A missing field yields empty field data, so callers can test .Empty without null
    ''' checks. Example: on an update whose diff holds 60810 "X", the result is "X"; without it, the
    ''' old row's value is returned.
    ''' </summary>
    Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
        If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
            If Not oRowNew.ContainsField(strFieldID) Then Return New clRowData.clFieldData(strFieldID, Nothing)
            Return oRowNew.FieldData(strFieldID, Nothing)

        ElseIf oRowOld IsNot Nothing Then
            If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then Return oDiffRow.FieldData(strFieldID, Nothing)
            If Not oRowOld.ContainsField(strFieldID) Then Return New clRowData.clFieldData(strFieldID, Nothing)
            Return oRowOld.FieldData(strFieldID, Nothing)
        End If

        Return New clRowData.clFieldData(strFieldID, Nothing)
    End Function

    ''' <summary>
    ''' Null input returns Nothing. On a cache miss, all BT rows with 61999 equal to the owner are
    ''' loaded into a list, cached under the owner, a tab and the BT entity. The first entry whose
    ''' integer key equals the type is returned, and Nothing when none matches. Example: type 3
    ''' matches key "3".
    ''' </summary>
    Private Shared Function GetFondsTransactionType(oDataBlock As clDataBlock, strOwner As String, nTransactionType As Integer?) As clFondsTransactionType
        If nTransactionType Is Nothing Then Return Nothing
        Return oDataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of List(Of clFondsTransactionType))(strOwner + vbTab + xtbl.BT.Table.Entity, {"61"}, Function()
                                                                                                                                                        Dim oSQL As New clSQLQueryNew(xtbl.BT.Table)
                                                                                                                                                        oSQL.Where.AddSimplePart("61999", strOwner)
                                                                                                                                                        Return oSQL.GetRows(Of clFondsTransactionType)(oDataBlock, Function(db, rd) New clFondsTransactionType(db, rd))
                                                                                                                                                    End Function).Find(Function(oFondsTransactionType As clFondsTransactionType) MakeInt(oFondsTransactionType.Key) = nTransactionType.Value)
    End Function

End Class
