''' <summary>
''' Before a new payment is added, counts ZV rows whose 6J000 equals the new row's key parsed as an
''' integer. If any exist, it rejects the insert with a localized exception.
''' </summary>
Public Class clDataChangeEvent_Payment : Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As eAgentur.clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType,
                                 oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Both the Before and AddNew flags must be set; updates and after-events fall through to
        ' return Nothing.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 Then
            Dim oVerifySQL = New clSQLQueryNew(xtbl.ZV.Table, enSqlFlags.None)
            oVerifySQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6J000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))

            ' Individual fields to check for equality
            oVerifySQL.Where.AddSimplePart("6J000", Integer.Parse(oRowNew.Key))

            ' Any count above zero means the id is taken; the key is inserted into the message at
            ' {0}.
            If (DataBlock.GetDataEngine.GetIntFromQuery(oVerifySQL, False, Nothing) > 0) Then

                Throw New mdGlobals.clLocalizedException("Es gibt schon einen Zahlungsverkehr mit der ID {0}. Versuchen Sie es nochmal, die ID wurde schon von einem anderen Nutzer verwendet.", oRowNew.Key)
            End If

        End If
        Return Nothing
    End Function
End Class
