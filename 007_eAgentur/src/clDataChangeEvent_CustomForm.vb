' Before a record is added or updated, this code raises a version stamp written inside two text
' fields, so each such save stores a higher revision. Run checks the event flags and calls Patch
' once per field. Patch rewrites the stamp and pushes the new text into the rows and the pending
' SQL statement.
Imports eAgentur.Meldewesen.clDataBlock
Imports eAgentur.Meldewesen.clDataChangeEventMgr
Imports System.Text.RegularExpressions

Public Class clDataChangeEvent_CustomForm
    Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' Group 1 takes an eight-digit value starting with 20 after a quoted version assignment.
    ''' Optional group 2 takes any one character followed by 3 to 8 digits.
    ''' </summary>
    Dim regex As Regex = New Regex("[Vv]ersion.*=.*[""'](20[0-9]{6})(.[0-9]{3,8})?")

#Region "Run Event"
    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        Try
            ' Flags are combined bitwise, so only a Before event that also carries AddNew or
            ' Update reaches Patch.
            If (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then
                If (lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew) > 0 OrElse (lType And clDataChangeEventMgr.enChangeEventMessageType.Update) > 0 Then
                    Patch(oSQL, oDiffRow, oRowNew, "91001")
                    Patch(oSQL, oDiffRow, oRowNew, "91803")
                End If
            End If
        Catch ex As Exception
            ShowError(ex, _T("Error in clDataChangeEvent_Case", Nothing), True)
        End Try

        Return Nothing
    End Function
#End Region

    Private Sub Patch(oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, strFieldID As String)
        Dim row As clRowData = oDiffRow
        ' Reads from the diff row when one is given, and otherwise from the new row.
        If row Is Nothing Then row = oRowNew
        Dim str As String = ""
        If row.TryFieldDataString(strFieldID, str) Then
            Dim mtch As Match = (regex.Match(str))
            If (Not mtch Is Nothing) Then
                If mtch.Groups.Count >= 2 Then
                    Dim strVersion As String = mtch.Groups(1).Value
                    Dim strNewVersion As String = strVersion
                    Dim nInc = 1

                    If mtch.Groups.Count > 2 AndAlso mtch.Groups(2).Value.Length > 0 Then
                        strVersion = strVersion & mtch.Groups(2).Value
                        ' Substring(1) drops the separator, so a suffix of .007 passes 7 to Inc.
                        nInc = Inc(MakeInt(mtch.Groups(2).Value.Substring(1)), 1)
                    End If
                    ' With no suffix nInc stays 1, so 20240115 becomes 20240115.001.
                    strNewVersion = strNewVersion & "." & nInc.ToString("000")
                    ' Replace changes every place the old stamp appears in the text, not only the
                    ' matched one.
                    Dim strNew As String = str.Replace(strVersion, strNewVersion)

                    ' The same text goes to both rows and to the SQL field list, so the saved
                    ' value and the in-memory rows agree.
                    row.SetFieldData(strFieldID, strNew, False)
                    oRowNew.SetFieldData(strFieldID, strNew, False)
                    oSQL.AddFieldAndValue(strFieldID, strNew, clSQLQuery.enExpressionType.NormalField)
                End If
            End If
        End If
    End Sub

End Class
