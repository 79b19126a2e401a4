''' <summary>
''' When a new payment plan row is being saved and 6R806 is still unset, it takes a number from
''' clPaymentPlanValue.GetNextNumber. The number is for the VT row named in 6R620 and is written
''' into both the row and the pending SQL.
''' </summary>
Public Class clDataChangeEvent_PaymentPlan : Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As eAgentur.clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType,
                                 oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 Then
            ' A missing 6R806 field and an empty one are handled alike; an existing value is kept.
            If Not oRowNew.ContainsField("6R806") OrElse oRowNew.FieldData("6R806", Nothing).Empty Then

                'Add ID if not set yet
                If oRowNew.ContainsField("6R620") AndAlso Not oRowNew.FieldData("6R620", Nothing).Empty Then
                    ' The VT row identifier is built from 6R620's value and the new row's owner.
                    Dim nID = clPaymentPlanValue.GetNextNumber(DataBlock, New clRowIdentifier(oRowNew.FieldData("6R620", Nothing).ValueString, oRowNew.Owner, xtbl.VT.Table))
                    oRowNew.SetFieldData("6R806", nID, False)
                    ' The number is also added as a field to oSQL, the query that saves this row,
                    ' besides oRowNew.
                    oSQL.AddFieldAndValue(New clRowData.clFieldData("6R806", nID)) ' Speichern!

                End If
            End If

        End If
        Return Nothing
    End Function
End Class
