' Keeps a cache that maps user ids to display names. The constructor fills it once from distinct
' rows of the US table, leaving out rows where field 98800 is one of the four API entries. Field
' 98801 is used as the name, or the id when that field is empty. GetFullUserName reads from this
' cache and queries the table for any id it lacks, so the cache grows as lookups happen.
Imports eAgentur.mdTypes

Public Class clUserInformation

	Private mDataBlock As clDataBlock
	Private mDictUsers As New Dictionary(Of String, String)

	Public Sub New(oDataBlock As clDataBlock)
		mDataBlock = oDataBlock
		InitList()
	End Sub

	Private Sub InitList()

		Dim oQ As New clSQLQueryNew(xtbl.US.Table, enSqlFlags.None)
		oQ.Fields.Add("98000")
		oQ.Fields.Add("98801")
		oQ.Where.AddSimplePart("98800", "mimevelOnlineAPI", mdPublicEnums.enClause_Operator.Clause_NotEqual)
		oQ.Where.AddSimplePart("98800", "API-Backoffice", mdPublicEnums.enClause_Operator.Clause_NotEqual)
		oQ.Where.AddSimplePart("98800", "API-Frontdesk", mdPublicEnums.enClause_Operator.Clause_NotEqual)
		oQ.Where.AddSimplePart("98800", "API-OpenData", mdPublicEnums.enClause_Operator.Clause_NotEqual)
		oQ.Distinct = True
		Dim objUsers(,) As Object = mDataBlock.GetDataEngine().GetListFromQuery(oQ, False, False, Nothing, True, -1)
		For i As Integer = 0 To UBound(objUsers)
			' A repeated id keeps the first row's name, because calling Add with an existing key
			' would throw.
			If Not mDictUsers.ContainsKey(mdTypes.MakeText(objUsers(i, 0))) Then
				mDictUsers.Add(mdTypes.MakeText(objUsers(i, 0)), mdTools.Coalesce(mdTypes.MakeText(objUsers(i, 1)), mdTypes.MakeText(objUsers(i, 0))))
			End If
		Next

	End Sub

	Public Function GetFullUserName(strUserId As String) As String
		If mdGlobals.Settings.DBProps.ShowFullUserName.Value Then
			' An empty id returns "" without touching the cache.
			If mdTools.IsEmpty(strUserId) = True Then Return ""
			If Not mDictUsers.ContainsKey(strUserId) Then
				Dim oQ As New clSQLQueryNew(xtbl.US.Table, enSqlFlags.None)
				oQ.Where.AddSimplePart("98000", strUserId)
				oQ.MaxRecords = 1
				Dim strName As String = mDataBlock.GetDataEngine().GetStrFromQuery(oQ, False, Nothing)
				' An empty result falls back to the id, and that fallback is cached too, so later
				' calls for the same id skip the query.
				mDictUsers.Add(strUserId, mdTools.Coalesce(strName, strUserId))
			End If
			Return mDictUsers.Item(strUserId)
		Else
			' With the setting off, ids pass through unchanged and the cache is not used.
			Return strUserId
		End If
	End Function

End Class
