''' <summary>
''' Checks if data that belongs to another table (Address or AccountingMandator) are modified in the current tabnle as well.
''' </summary>
Public Class clDataChangeEvent_DataSanity_AddressFields_T21_T23_T2A_TH0 : Inherits clDataChangeEventMgr.clMessage


    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        ' Replacing a convention client and direct imports bypass both checks.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.ChangeIDReferenceUpdate) > 0 Then 'no Check 
            Return Nothing
        End If

        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) > 0 Then 'no Check 
            Return Nothing
        End If


        ' For any other change type oRow stays Nothing, and both checks below are skipped.
        Dim oRow As clRowData = Nothing
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 Then
            ' On insert every field of the new row is checked; on change only the changed fields
            ' are.
            oRow = oRowNew
        ElseIf (lType And clDataChangeEventMgr.enChangeEventMessageType.Update) > 0 Then
            oRow = oDiffRow
        End If


        ' Retrieve the current transaction-info. If there is one, check if it holds any table entries. If not, we break early.
        Dim oTransactionInfo = TryCast(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo)

        If oRow IsNot Nothing Then
            ' The address reference field is the table ID plus "6B0", e.g. "7D" gives "7D6B0".
            Dim oAdressRI = GetFieldData(oDiffRow, oRowNew, oRowOld, oRow.TableID & "6B0")
            Dim strAdressID = oAdressRI.ValueString

            ' A row without an address link may carry these fields freely.
            If IsEmpty(strAdressID) Then
                Return Nothing
            End If

            ' Check if any of the adressfields are requested to change in the current row.
            For Each oField In ObsoleteAddressFields(oRow.TableID)
                If oRow.ContainsField(oField) Then

                    ' Continue only if the transaction-info contains information (making this safe for imports,
                    ' which are allowed to edit accounting data directly)
                    If oTransactionInfo Is Nothing OrElse Not oTransactionInfo.ContainsChangedRow(lType, oRow) OrElse Not oTransactionInfo.ContainsChangedRow(
                               lType, New clRowData(New clRowIdentifier(strAdressID, xtbl.AD.Table))) Then
                        Throw New mimevel.common.Exceptions.MimevelException(_TF("Das Feld {0} mit der FieldID {1} darf nicht geändert werden. Das Feld muss im dazugehörigen Adressdatensatz gepflegt werden.",
                                                                               FieldMap.Item(oField).RealFieldName, oField))
                    End If
                End If
            Next
        End If

        If oRow IsNot Nothing Then
            ' The accounting mandator is looked up by this row's own key value, so the MN row
            ' shares its key.
            Dim strMandatorID = GetFieldData(oDiffRow, oRowNew, oRowOld, oRow.Table.KeyField.FieldID).ValueString
            ' Check if any of the acounting-mandator fields are requested to change in the current row.
            For Each oField In ObsoleteAccountingMandatorFields(oRow.TableID)
                If oRow.ContainsField(oField) Then

                    ' Continue only if the transaction-info contains information (making this safe for imports,
                    ' which are allowed to edit accounting data directly)
                    If oTransactionInfo Is Nothing OrElse Not oTransactionInfo.ContainsChangedRow(lType, oRow) OrElse Not oTransactionInfo.ContainsChangedRow(
                               lType, New clRowData(New clRowIdentifier(strMandatorID, xtbl.MN.Table))) Then
                        Throw New mimevel.common.Exceptions.MimevelException(_TF("Das Feld {0} mit der FieldID {1} darf nicht geändert werden. Das Feld muss im dazugehörigen Buchhaltungsmandantendatensatz gepflegt werden.",
                                                                               FieldMap.Item(oField).RealFieldName, oField))
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Functions that retrieved the Fielddata from oDiffRow, the new row or the old row
    ''' </summary>
    ''' <param name="oDiffRow"></param>
    ''' <param name="oRowNew"></param>
    ''' <param name="oRowOld"></param>
    ''' <param name="strFieldID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
        ' Precedence is diff, then old row; the new row is used only when there is neither a diff
        ' nor an old row. Missing data gives an empty field data object rather than Nothing, so
        ' callers can always read ValueString.
        If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then

            ' We are only dealing with a new row - either from insert or replace or additional tables - check for the existence of the field
            If oRowNew.ContainsField(strFieldID) Then
                Return oRowNew.FieldData(strFieldID, Nothing)
            Else
                ' The current row does not contain the address-fieldid. Therefore, no values are set, and insertion is allowed.
                Return New clRowData.clFieldData(strFieldID, Nothing)
            End If

        ElseIf Not oRowOld Is Nothing Then

            ' We are dealing with a change, check first if the diff tells us anything about the change we are trying to make.
            If Not oDiffRow Is Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then

                ' First check if the current row gives us any data.
                Return oDiffRow.FieldData(strFieldID, Nothing)

            ElseIf Not oRowOld.ContainsField(strFieldID) Then
                Return New clRowData.clFieldData(strFieldID, Nothing)
            Else
                ' If not, use the old data. If the AddressID hasn't changed, we are fine anyway.
                Return oRowOld.FieldData(strFieldID, Nothing)
            End If

        End If

        Return New clRowData.clFieldData(strFieldID, Nothing)

    End Function

End Class
