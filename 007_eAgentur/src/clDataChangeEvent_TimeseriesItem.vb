''' <summary>
''' When field I2811 of an item changes between the old and new row, writes the new value into I3809
''' of the item's transactions from clPlanPart.GetTransactions. Only table I3 rows are updated, and
''' all of them are saved in one bulk labelled "clDataChangeEvent_Timeseries".
''' </summary>
Public Class clDataChangeEvent_TimeseriesItem
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        If oRowNew.Fields.Contains(FieldMap("I2811")) AndAlso oRowOld.Fields.Contains(FieldMap("I2811")) Then
            ' Presence and value are checked separately, so a change from null to 0 still counts.
            If oRowNew.FieldData("I2811").ValueIntegerNullable.HasValue <> oRowOld.FieldData("I2811").ValueIntegerNullable.HasValue OrElse oRowNew.FieldData("I2811").ValueInteger <> oRowOld.FieldData("I2811").ValueInteger Then
                'wenn die Zeitreihe geändert wurde, soll die Zeitreihe auch in den Transaktionen geändert werden, von der die Zeitreihe abgeleitet wurde
                Dim oBulk As New clRowObjectsBulk
                For Each rd As clRowData In (New clPlanPart(DataBlock, oRowNew)).GetTransactions
                    ' Transactions from any other table are skipped.
                    If rd.TableID = "I3" Then
                        rd.SetFieldData("I3809", oRowNew.FieldData("I2811").ValueIntegerNullable, False)
                        rd.SaveBulk(oBulk)
                    End If
                Next
                oBulk.Save(DataBlock, "clDataChangeEvent_Timeseries")
            End If
        End If
        Return Nothing
    End Function

End Class
