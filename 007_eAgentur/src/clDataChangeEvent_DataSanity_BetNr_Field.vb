''' <summary>
''' Fills a missing field on new records of tables 60, 65, 68 and G0. Run picks the target field ID
''' by table ID. SetBetNr builds related field IDs from the first two characters of that ID, looks
''' up field 20610 through the data block, and adds the result to the SQL query. Run returns Nothing
''' in every case.
''' </summary>
Public Class clDataChangeEvent_DataSanity_BetNr_Field
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' As a Static local, the flag is read once per instance, not on every call.
        Static Disable_Set_Missing_BetNr As Boolean = IsDebugFlagTrue("DISABLE_SET_MISSING_BETNR", False)
        If Disable_Set_Missing_BetNr Then Return Nothing
        If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.AddNew) Then
            ' Inserts into any other table are left unchanged.
            Select Case oRowNew.Table.TableID
                Case "60" : SetBetNr(DataBlock, oSQL, oRowNew, "60680")
                Case "65" : SetBetNr(DataBlock, oSQL, oRowNew, "65680")
                Case "68" : SetBetNr(DataBlock, oSQL, oRowNew, "68680")
                Case "G0" : SetBetNr(DataBlock, oSQL, oRowNew, "G0680")
            End Select
        End If
        Return Nothing
    End Function

    Private Sub SetBetNr(dataBlock As clDataBlock, oSQL As clSQLQuery, oRowNew As clRowData, strBetNrFieldId As String)
        ' A value the new row already carries is kept and never overwritten.
        If Not oRowNew.ContainsField(strBetNrFieldId) Then
            ' For example, "60680" gives prefix "60", so fields 60620 and 60999 are read.
            Dim strDenglHDNR = oRowNew.FieldData(strBetNrFieldId.Left(2) & "620", Nothing).ValueString
            Dim strDenglOwner = oRowNew.FieldData(strBetNrFieldId.Left(2) & "999", Nothing).ValueString
            ' If the reference value is empty, nothing is added and no error is raised.
            If Not String.IsNullOrEmpty(strDenglHDNR) Then
                ' The owner is required to build the row identifier for the lookup.
                If String.IsNullOrEmpty(strDenglOwner) Then Throw New mimevel.common.Exceptions.MimevelException("Der Datensatz " & oRowNew.FullID & " hat keinen Owner")
                Dim Betnr = MakeText(dataBlock.GetDom("20610", enDOMFunction.DOMFirst, New clRowIdentifier(strDenglHDNR, strDenglOwner, xtbl.VT.Table), False))
                If Not String.IsNullOrEmpty(strBetNrFieldId) Then oSQL.AddFieldAndValue(strBetNrFieldId, Betnr, clSQLQuery.enExpressionType.NormalField)
            End If
        End If
    End Sub

End Class
