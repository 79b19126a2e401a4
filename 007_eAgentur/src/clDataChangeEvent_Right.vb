''' <summary>
''' After any change to a rights row, reloads rights through MimevelLiveClient for the ID in field
''' "99698". The reload runs on a separate thread and only when a user name was given and the client
''' exists. GetFieldData chooses which row version supplies the ID.
''' </summary>
Public Class clDataChangeEvent_Right
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        If (lType And clDataChangeEventMgr.enChangeEventMessageType.After) > 0 Then
            ' The value is read once here, so the thread uses the ID as it stood at event time.
            Dim curID = GetFieldData(oDiffRow, oRowNew, oRowOld, "99698").ValueString
            If mdTools.IsNotEmpty(strUser) AndAlso MimevelLiveClient IsNot Nothing Then
                mdTools.StartInThread(Sub() MimevelLiveClient.ReloadRights(curID))
            End If
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' For an insert, where only oRowNew is given, it reads the new row; otherwise it prefers the
    ''' diff when that holds the field, then the old row. A missing field or missing rows give an
    ''' empty clFieldData, never Nothing, so callers can read ValueString directly; when oRowOld
    ''' exists, oRowNew is never consulted.
    ''' </summary>
    Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
        If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
            If Not oRowNew.ContainsField(strFieldID) Then
                Return New clRowData.clFieldData(strFieldID, Nothing)
            Else
                Return oRowNew.FieldData(strFieldID, Nothing)
            End If
        ElseIf oRowOld IsNot Nothing Then
            If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
                Return oDiffRow.FieldData(strFieldID, Nothing)
            Else
                If Not oRowOld.ContainsField(strFieldID) Then
                    Return New clRowData.clFieldData(strFieldID, Nothing)
                Else
                    Return oRowOld.FieldData(strFieldID, Nothing)
                End If
            End If
        Else
            Return New clRowData.clFieldData(strFieldID, Nothing)
        End If
    End Function

End Class
