' Acts as a change-event message that adjusts the new row and the pending SQL statement together,
' so that both carry the same values. It always sets the distribution field 50803 from the default
' owner and the row key. It clears the diary reference 506B2 when the referenced diary entry
' points to a different document.
Imports eAgentur.DotNet35.Types

Namespace xtbl
Public Class clDataChangeEvent_DataSanityT50
    Inherits clDataChangeEventMgr.clMessage

    Private Const MAX_USERNAME_DISTRIBUTION_LENGTH As Integer = 128

    Public Overrides Function Run(
    ByVal DataBlock As clDataBlock,
    ByVal lType As clDataChangeEventMgr.enChangeEventMessageType,
    ByVal oSQL As clSQLQuery,
    ByVal oDiffRow As clRowData,
    ByVal oRowNew As clRowData,
    ByVal oRowOld As clRowData,
    ByVal strUser As String) As Object

        'Beobachtungen zur Folge kann die obergrenze der Indizierung in Syscontrol bei eClaim zu Laufzeit
        'fehlern führen bei dokumenten mit User/AktenID als Distribution so werden oben zwecks absicherung
        'längen beschränkt  
        Dim distriUsr As String = MakeText(BE.Table.DefaultOwner()).Left(MAX_USERNAME_DISTRIBUTION_LENGTH) + "/" + oRowNew.Key
        ' Example: owner "meier" and key "4711" give "meier/4711". Only the owner part is limited
        ' to 128 characters; the key is not.
        oRowNew.SetFieldData("50803", distriUsr, False)
        oSQL.AddFieldAndValue("50803", distriUsr, clSQLQuery.enExpressionType.NormalField)

        'Check for DocDiaryRef and delete it if Imprint Entry does not belong to Diary
        If Not IsFlagSet(CInt(lType), 512) AndAlso
           oRowNew.Fields.Contains(FieldMap.Item("506B2")) AndAlso
           oRowNew.Fields.Contains(FieldMap.Item("50000")) Then

            Dim diaryRef = oRowNew.FieldData("506B2", Nothing).ValueString
            Dim imprintID = oRowNew.FieldData("50000", Nothing).ValueString

            If Not String.IsNullOrEmpty(diaryRef) Then
                ' Looks up B2650 of the diary record whose B2000 equals the reference.
                Dim getFDocID = New clSQLQueryNew(enSqlFlags.None)
                getFDocID.From.Table = KV.Table
                getFDocID.Fields.Add("B2650")
                getFDocID.Where.AddSimplePart("B2000", diaryRef)

                Dim currentLinkDocId = DataBlock.DataEngine.GetStrFromQuery(getFDocID.GetSQL, False, Nothing)
                Dim changeTransInfo = TryCast(DataBlock.CurrentTransactionInfo, clDataEngine.clChangeOrEleminateRecordTransactionInfo)

                ' The reference stays only if the found value matches the imprint ID or, during a
                ' change-or-eliminate transaction, the old record's key. Without such a
                ' transaction, the null-conditional yields Nothing and only the imprint ID counts.
                If String.IsNullOrEmpty(currentLinkDocId) OrElse Not currentLinkDocId.IsAnyOf(imprintID, changeTransInfo?.OldId.Key) Then
                    oRowNew.SetFieldData("506B2", Nothing, False)
                    oSQL.AddFieldAndValue("506B2", Nothing, clSQLQuery.enExpressionType.NormalField)
                End If
            End If
        End If

        ' The result carries no value; the effects are the changes to the row and the SQL.
        Return Nothing
    End Function

End Class
End Namespace
