''' <summary>
''' During the Before stage of an update to a row of table 70, 71, 72, 7A or 7K, reads that table's
''' own field from the old and new row. When the new value is non-empty and differs from the old
''' one, every EM row linked to the changed row whose 7J809 still holds the old value gets the new
''' value. The link is matched through the 7J800, 7J801 and 7J802 fields. For 7K rows the link runs
''' through the ER rows that point at the 7K row. Any exception is logged and Run returns Nothing.
''' </summary>
Public Class clDataChangeEvent_Event
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Both flags must be present, because each one is tested separately with a bitwise And.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Update) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then
            Try

                Dim strOldID As String = Nothing
                Dim strNewID As String = Nothing
                Dim strTermindaterFieldID As String = Nothing

                ' All EM fields are selected. The link condition is added per table below, and the
                ' 7J809 filter is added only once a real change is confirmed.
                Dim oSQLNew = New clSQLQueryNew(xtbl.EM.Table)
                oSQLNew.Fields.AddRange(xtbl.EM.Table.Fields)

                Select Case (oDiffRow.TableID)
                    Case "70"
                        strTermindaterFieldID = "70005"
                        ' Matches EM rows whose 7J800, 7J801 and 7J802 hold the key, owner and
                        ' table ID of the changed row. The cases for 70, 72, 71 and 7A differ only
                        ' in the field ID.
                        oSQLNew.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oDiffRow.Key, oDiffRow.Owner, oDiffRow.TableID), "7J800", "7J801", "7J802"))
                    Case "72"
                        strTermindaterFieldID = "72005"
                        oSQLNew.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oDiffRow.Key, oDiffRow.Owner, oDiffRow.TableID), "7J800", "7J801", "7J802"))
                    Case "71"
                        strTermindaterFieldID = "71005"
                        oSQLNew.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oDiffRow.Key, oDiffRow.Owner, oDiffRow.TableID), "7J800", "7J801", "7J802"))
                    Case "7A"
                        strTermindaterFieldID = "7A005"
                        oSQLNew.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oDiffRow.Key, oDiffRow.Owner, oDiffRow.TableID), "7J800", "7J801", "7J802"))
                    Case "7K"
                        ' 7K rows are not linked directly. EM rows must point, with 7J802 "7L" and
                        ' the ER default owner, at an ER key (7L000) whose 7L67K and 7L999 name
                        ' this 7K row.
                        strTermindaterFieldID = "7K804"

                        Dim oSQLExc As New clSQLQueryNew(xtbl.ER.Table)
                        oSQLExc.Fields.Add("7L000")
                        oSQLExc.Where.AddSimplePart("7L67K", oDiffRow.Key)
                        oSQLExc.Where.AddSimplePart("7L999", oDiffRow.Owner)
                        oSQLNew.Where.AddSimpleInPart("7J800", oSQLExc)
                        oSQLNew.Where.AddSimplePart("7J802", "7L")
                        oSQLNew.Where.AddSimplePart("7J801", xtbl.ER.Table.DefaultOwner)
                End Select

                ' Any other table leaves the field ID unset, so the event does nothing.
                If IsEmpty(strTermindaterFieldID) Then
                    Return Nothing
                End If


                strOldID = oRowOld.FieldData(strTermindaterFieldID, Nothing).ValueString

                ' If the new row does not carry the field, there is no new value to propagate.
                If Not oRowNew.ContainsField(strTermindaterFieldID) Then
                    Return Nothing
                End If

                strNewID = oRowNew.FieldData(strTermindaterFieldID, Nothing).ValueString
                ' Example: old "A" and new "B" turn 7J809 "A" into "B" on the linked EM rows.
                ' Clearing the field gives an empty new value, so the EM rows are left unchanged.
                If IsNotEmpty(strNewID) AndAlso strNewID <> strOldID Then
                    oSQLNew.Where.AddSimplePart("7J809", strOldID)
                    Dim bulk As New clRowObjectsBulk
                    ' Each row is changed in memory and queued in the bulk. All of them are
                    ' written in a single save after the loop.
                    For Each oRD In oSQLNew.GetRowDataList(DataBlock)
                        oRD.SetFieldData("7J809", strNewID, False)
                        oRD.SaveBulk(bulk)
                    Next
                    bulk.Save(DataBlock, Nothing, Nothing, True)
                End If

            Catch ex As Exception
                ' The exception is swallowed here, so Run returns Nothing instead of throwing.
                LogException("clDataChangeEvent_Event:Run", ex)
            End Try
        End If
        Return Nothing

    End Function

End Class
