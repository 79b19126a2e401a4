' Propagates a saved or deleted row to other owners when its table has a config group field. Run
' reads that field from the new row, or else the old one, and accepts only "*" or a known field
' ID. It then clones the row for each owner GetFonds returns, except the row's own owner, and
' saves or deletes each clone according to the statement type. A static key list shared by all
' instances stops re-entry for the same row key and table while a propagation for it is running.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports mimevel.Objects
Imports mimevel.common.Exceptions

Public Class clDataChangeEvent_ConfigGroup
  Inherits clDataChangeEventMgr.clMessage
#Region "-- Konstruktoren --------------------------------------------------------"

#End Region

#Region " -- Methods -----------------------------------------------------------------------------"


  ''' <summary>
  ''' The new row wins when it contains the field; otherwise the old row is used, and with neither
  ''' row an empty field data is built.
  ''' </summary>
  Private Function GetFieldData(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As clRowData.clFieldData
    Dim oField As mdFieldmap.FieldMap.Entry = oDataBlock.FieldMap(strFieldID)
    If oRowNew IsNot Nothing AndAlso oRowNew.Fields.Contains(oField) Then
      GetFieldData = oRowNew.FieldData(oField, Nothing)
    ElseIf oRowOld IsNot Nothing Then
      GetFieldData = oRowOld.FieldData(oField, Nothing)
    Else
      GetFieldData = New clRowData.clFieldData(oField, Nothing)
    End If
  End Function

  Private Function FieldEmpty(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As Boolean
    Return String.IsNullOrEmpty(GetFieldData(oDataBlock, oRowOld, oRowNew, strFieldID).ValueString)
  End Function


  Public Overrides Function Run(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, 
                                oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
    Dim oTableMap As mdFieldmap.TableMap.Entry = If(oRowNew, oRowOld).Table
    Dim oRow As clRowData = If(oRowNew, oRowOld)
    ' An empty config group value means the row is not propagated, so the event does nothing.
    Dim strConfigGroupFieldID As String = GetFieldData(oDataBlock, oRowOld, oRowNew, oTableMap.ConfigGroupField.FieldID).ValueString()
    If String.IsNullOrEmpty(strConfigGroupFieldID) Then
      Return Nothing
    End If
    If strConfigGroupFieldID <> "*" AndAlso (Not (mdGlobals.FieldMap.ContainsKey(strConfigGroupFieldID))) Then
      Throw New MimevelException("ConfigGroup: Only * and FieldID allowed.")
    End If

    '  check if we are recursive
    Dim strKey As String = oRow.Key & "_" & oRow.TableID

    ' A Static local lives across calls and is shared by every instance. SyncLock guards each
    ' access, and the key is removed after the loop so that later changes to the same row
    ' propagate again.
    Static ahstrRecCheck As New List(Of String)

    SyncLock ahstrRecCheck
      If ahstrRecCheck.Contains(strKey) Then
        Return Nothing
      End If
      ahstrRecCheck.Add(strKey)
    End SyncLock

    Dim strFonds() As String = GetFonds(oDataBlock, oRow.Owner, strConfigGroupFieldID)
    For Each s As String In strFonds
      If s <> oRow.Owner Then ' don't recheck me
        Dim oThisRow As clRowData = oRow.Clone()
        oThisRow.Owner = s
        ' The clone's status comes from querying it under the target owner rather than from the
        ' source row.
        oThisRow.Status = oDataBlock.QueryRow(oThisRow, False).Status
        ' Statement types other than insert, update or delete leave the clone alone.
        Select Case oSQL.StatementType
          Case clSQLQuery.STATEMENT_TYPE.TYPE_INSERT, clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
            oThisRow.Save(oDataBlock, Nothing, Nothing)
          Case clSQLQuery.STATEMENT_TYPE.TYPE_DELETE
            oThisRow.Delete(oDataBlock)
        End Select
      End If
    Next

    SyncLock ahstrRecCheck
      ahstrRecCheck.Remove(strKey)
    End SyncLock

    Return Nothing

  End Function

#End Region
End Class
