''' <summary>
''' Blocks deleting a property-value row while rows in table PJ still refer to it. The check runs
''' only on after-delete events for rows whose "7P67N" is non-empty. It counts PJ rows whose
''' "7M67N", "7M803" and "7M999" equal the deleted row's "7P67N", key and owner, and throws a
''' MimevelException when any remain.
''' </summary>
Public Class clDataChangeEvent_PropertyValue
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        ' lType is a bit set; both the Delete and After bits must be present.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.After) > 0 AndAlso oRowOld.ContainsField("7P67N") AndAlso Not oRowOld.FieldData("7P67N").Empty Then
            Dim qPV As New clSQLQueryNew(xtbl.PJ.Table)
            qPV.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7M000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            qPV.Where.AddSimplePart("7M67N", oRowOld.FieldData("7P67N").ValueString)
            qPV.Where.AddSimplePart("7M803", oRowOld.Key)
            qPV.Where.AddSimplePart("7M999", oRowOld.Owner)
            Dim cnt As Integer = DataBlock.GetDataEngine().GetIntFromQuery(qPV)
            If cnt > 0 Then
                ' The count fills placeholder {0} and the row's "7P800" text fills {1}.
                Throw New mimevel.common.Exceptions.MimevelException(_TF("Es gibt noch referenzierte Datensätze in der Tabelle PJ. Bitte löschen sie diese bevor {1} gelöscht werden kann. Alternativ kann der Eigenschaftswert auf ""Versteckt"" gesetzt werden.", cnt, oRowOld.FieldData("7P800").ValueString))
            End If
        End If

        Return Nothing
    End Function
End Class
