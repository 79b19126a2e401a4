''' <summary>
''' Reacts to data changes on its table. After an update or insert whose archive state 7R807 is
''' "7T", it copies field 7R801 into field 7T804 of the row referenced by 7R808 and saves that row.
''' Before an insert, it keeps 7R811 set when the old row had it set. Errors are shown to the user
''' and swallowed, and the method returns Nothing in every case.
''' </summary>
Public Class clDataChangeEvent_Case
  Inherits clDataChangeEventMgr.clMessage
  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType,
                                oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

    Try
      If (lType And clDataChangeEventMgr.enChangeEventMessageType.After) > 0 Then
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Update) > 0 OrElse
         (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 Then
          Dim strArchiveState As String = ""
          ' Falls back to the old row when the new row does not carry the archive state.
          If Not oRowNew.TryFieldDataString("7R807", strArchiveState) Then
            If oRowOld IsNot Nothing Then
              oRowOld.TryFieldDataString("7R807", strArchiveState)
            End If
          End If

          If Not strArchiveState.Equals("7T") Then
            ' Exit Try also skips the Before handling below; the After branch returns through it
            ' too.
            Exit Try
          End If

          Dim oTag As clRowData
          oTag = DataBlock.QueryRow(New clRowIdentifier(oRowNew.FieldData("7R808", Nothing).ValueString,
                                                           xtbl.CM.Table), False)

          oTag.SetFieldData("7T804", oRowNew.FieldData("7R801", Nothing).Value, False)
          oTag.Save(DataBlock, Nothing, Nothing)
          Exit Try
        End If
      End If

      If (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 Then
          ' If the effective value is false but the old row held true, the flag is added to the
          ' pending SQL so it stays true.
          If Not GetFieldData(oDiffRow, oRowNew, oRowOld, "7R811").ValueBoolean AndAlso oRowOld IsNot Nothing Then
            If oRowOld.FieldData("7R811", Nothing).ValueBoolean Then
              oSQL.AddFieldAndValue(New clRowData.clFieldData("7R811", True))
            End If
          End If
        End If
      End If

    Catch ex As Exception
      mdTools.ShowError(ex, _T("Error in clDataChangeEvent_Case", Nothing), True)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Priority for the value: the new row when no diff or old row exists; otherwise the diff row if
  ''' it has the field, else the old row. A missing field yields field data with a Nothing value
  ''' instead of failing.
  ''' </summary>
  Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
    If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
      If Not oRowNew.ContainsField(strFieldID) Then
        Return New clRowData.clFieldData(strFieldID, Nothing)
      End If
      Return oRowNew.FieldData(strFieldID, Nothing)
    ElseIf oRowOld IsNot Nothing Then
      If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
        Return oDiffRow.FieldData(strFieldID, Nothing)
      ElseIf Not oRowOld.ContainsField(strFieldID) Then
        Return New clRowData.clFieldData(strFieldID, Nothing)
      End If
      Return oRowOld.FieldData(strFieldID, Nothing)
    End If
    Return New clRowData.clFieldData(strFieldID, Nothing)
  End Function

End Class
