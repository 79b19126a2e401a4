Public Class clDataChangeEvent_Link
    Inherits clDataChangeEventMgr.clMessage
    ''' <summary>
    ''' GetFieldData
    ''' </summary>
    ''' <param name="oDataBlock">The datablock</param>
    ''' <param name="strFieldID">The fieldid</param>
    ''' <param name="oRowOld">The old row of the data</param>
    ''' <param name="oRowNew">The new row of the data</param>
    Private Function GetFieldData(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As clRowData.clFieldData
        Dim oFieldMap As FieldMap.Entry = oDataBlock.FieldMap(strFieldID)
        If oRowNew IsNot Nothing AndAlso oRowNew.Fields.Contains(oFieldMap) Then
            Return oRowNew.FieldData(oFieldMap, Nothing)
        ElseIf oRowOld IsNot Nothing Then
            Return oRowOld.FieldData(oFieldMap, Nothing)
        Else
            Return New clRowData.clFieldData(oFieldMap, Nothing)
        End If
    End Function

    ''' <summary>
    ''' FieldEmpty
    ''' </summary>
    ''' <param name="oDataBlock">The datablock</param>
    ''' <param name="strFieldID">The fieldid</param>
    ''' <param name="oRowOld">The old row of the data</param>
    ''' <param name="oRowNew">The new row of the data</param>
    Private Function FieldEmpty(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As Boolean
        Dim oVal As String = GetFieldData(oDataBlock, oRowOld, oRowNew, strFieldID).ValueString
        Return String.IsNullOrEmpty(oVal)
    End Function

    ''' <summary>
    ''' Datachange
    ''' </summary>
    ''' <param name="oDataBlock">The datablock</param>
    ''' <param name="oSQL">The SQL object to add/change fields/values</param>
    ''' <param name="oRowOld">The Row before</param>
    ''' <param name="oRowNew">The row after</param>
    ''' <param name="strUser">The user name</param>
    Public Overrides Function Run(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        Dim oStr As New Text.StringBuilder


        If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT OrElse oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE Then
            If GetFieldData(oDataBlock, oRowOld, oRowNew, "C4808").ValueInteger = 3 Then
                If GetFieldData(oDataBlock, oRowOld, oRowNew, "C4805").ValueString = "0" Then
                    oStr.AppendLine(_T("Das Zielkonto ist dasselbe wie das Folgekonto.", Nothing))
                End If
            End If
        End If


        If oStr.Length > 0 Then
            Throw New clLocalizedException("Speichern fehlgeschlagen: {0}", vbCrLf & oStr.ToString)
        End If
        Return Nothing
    End Function
End Class
