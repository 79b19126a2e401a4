''' <summary>
''' When field I0801 of a time-series row changes between the old and new row, copies the new I0801
''' value into I2811 of every item returned by clTimeSeries.GetItems. All items are saved in one
''' bulk.
''' </summary>
Public Class clDataChangeEvent_Timeseries
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Both rows must carry I0801. Otherwise nothing is compared.
        If oRowNew.Fields.Contains(FieldMap("I0801")) AndAlso oRowOld.Fields.Contains(FieldMap("I0801")) Then
            ' Presence and value are compared separately. Example: old null and new 0 have equal
            ' ValueInteger, but HasValue differs, so the change is detected.
            If oRowNew.FieldData("I0801").ValueIntegerNullable.HasValue <> oRowOld.FieldData("I0801").ValueIntegerNullable.HasValue OrElse oRowNew.FieldData("I0801").ValueInteger <> oRowOld.FieldData("I0801").ValueInteger Then
                ' Wenn die Einnahmen-/Ausgabenart-Verknüpfung geändert wurde, sollen die Zuordnung zu der Zeitreihe aktualisiert werden
                Dim oBulk As New clRowObjectsBulk
                For Each oPP In (New clTimeSeries(DataBlock, oRowNew)).GetItems
                    oPP.SetField("I2811", oRowNew.FieldData("I0801").ValueIntegerNullable)
                    oPP.SaveBulk(oBulk)
                Next
                oBulk.Save(DataBlock, "clDataChangeEvent_Timeseries")
            End If
        End If
        Return Nothing
    End Function

End Class
