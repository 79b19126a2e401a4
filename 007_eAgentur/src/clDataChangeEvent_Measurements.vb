''' <summary>
''' Copies R76H0 from the first RI row whose R7000 equals the new row's S06R7 into S06H0 and saves
''' the row. It acts only when the row has S06R7, the block maps S06H0 and a matching row exists.
''' </summary>
Public Class clDataChangeEvent_Measurements
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        Dim oRI As clSQLQueryNew
        Dim oFirstRIRow As clRowData


If oRowNew.Fields.Contains(FieldMap("S06R7")) AndAlso DataBlock.FieldMap.ContainsKey("S06H0") Then
oRI = New clSQLQueryNew(xtbl.RI.Table)
oRI.Where.AddSimplePart("R7000", oRowNew.FieldData("S06R7").ValueString)
oFirstRIRow = oRI.GetFirstRowData(DataBlock)

If oFirstRIRow IsNot Nothing Then
	oRowNew.SetFieldData("S06H0", oFirstRIRow.FieldData("R76H0").ValueString)
	oRowNew.Save(DataBlock)
End If
End If

        Return Nothing
    End Function
End Class
