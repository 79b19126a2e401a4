''' <summary>
''' Handles data-change events by resetting fields on change-report rows whose key matches the
''' changed record. It keeps a list of report rows from a join of ML, PL, PR and MK, with AD
''' left-joined, filtered on "P06Q2" = "InvV_10390". It rebuilds that list only when the table map
''' has "Q0" and the list is empty or over a minute old. When a diff on table "21" or "B0" contains
''' any core-data field from clReportingInvV1039x, every matching report is updated and saved.
''' </summary>
Public Class clDataChangeEvent_ChangeReport
    Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' Kept on the instance between Run calls; dLastRequery starts at Date.MinValue, so the first
    ''' qualifying call always queries.
    ''' </summary>
    Private lstRows As List(Of clRowData)
    Private dLastRequery As Date
    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        If DataBlock.TableMap.ContainsKey("Q0") Then

            ' Example: a list loaded at 10:00:00 is reused by a call at 10:00:30, and a call at
            ' 10:01:05 rebuilds it.
            If lstRows Is Nothing OrElse lstRows.Count <= 0 OrElse dLastRequery < Date.Now.AddMinutes(-1) Then

                Dim qCR As New clSQLQueryNew(xtbl.ML.Table)
                qCR.From.AddTable(xtbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                qCR.From.AddTable(xtbl.PR.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                qCR.From.AddTable(xtbl.MK.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                qCR.From.AddTable(xtbl.AD.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
                qCR.Where.AddSimplePart("P06Q2", "InvV_10390")
                lstRows = qCR.GetRowDataList(DataBlock)

                dLastRequery = Date.Now
            End If

        End If

        If lstRows Is Nothing Then Return Nothing

        Dim lstThisRowChangeReports As List(Of clRowData) = Nothing
        Select Case oDiffRow.TableID
            Case "21"
                ' Matching compares the key field as a string against the old row's value.
                lstThisRowChangeReports = lstRows.FindAll(Function(oRow) oRow.FieldData("21000").ValueString = oRowOld.FieldData("21000").ValueString)
            Case "B0"
                lstThisRowChangeReports = lstRows.FindAll(Function(oRow) oRow.FieldData("B0000").ValueString = oRowOld.FieldData("B0000").ValueString)
        End Select

        If lstThisRowChangeReports Is Nothing OrElse lstThisRowChangeReports.Count = 0 Then Return Nothing

        ' The field lists for both tables are checked whatever table changed; the first field
        ' found in the diff triggers the updates, and Exit For keeps each report to one save per
        ' event.
        For Each strField As String In clReportingInvV1039x.GetChangeReportCoreDataFieldsToCheck("21").Concat(clReportingInvV1039x.GetChangeReportCoreDataFieldsToCheck("B0"))
            If oDiffRow.ContainsField(strField) Then
                For Each oChangeReport As clRowData In lstThisRowChangeReports
                    oChangeReport.SetFieldData("Q0813", False)
                    oChangeReport.SetFieldData("Q0208", DBNull.Value)
                    oChangeReport.SetFieldData("Q0206", True)
                    ' "Q0207" is written only under the old scheme; under the new one it keeps its
                    ' value.
                    If clReportingInvV1039x.IsNewScheme(DataBlock) = False Then
                        oChangeReport.SetFieldData("Q0207", "Sonstiges")
                    End If
                    oChangeReport.Save(DataBlock)
                Next
                Exit For
            End If
        Next

        Return Nothing
    End Function


End Class
