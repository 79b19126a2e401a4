' Wraps an NExt REST client built from one web setting. Files are uploaded or validated as bytes
' under a name that carries their file type. Status and submission lookups are sent as filter
' strings made of a bracketed operator token followed by the value. The shared GetNExtAccess picks
' the active NExt setting, asking the user when several exist, and its result is what the
' constructor expects.
Imports mimevel.apiclient.next

Public Class clNExtAPI

	Private moApiClient As mimevel.apiclient.next.NExtClient
	Private moWebSettings As clSettings.clWebSetting
	Private DataBlock As clDataBlock

	Public Sub New(oDataBlock As clDataBlock, oWebSetting As clSettings.clWebSetting)
		Me.DataBlock = oDataBlock
		Me.moWebSettings = oWebSetting
		Me.moApiClient = GetRestClient(Of mimevel.apiclient.next.NExtClient)(oWebSetting)
	End Sub

	''' <summary>
	''' Only the member names reach the server, via ToString, as the bracketed operator token; the
	''' Description texts are for display.
	''' </summary>
	Public Enum enNExtQueryOperator
		<ComponentModel.Description("equal")> eq
		<ComponentModel.Description("not equal")> nq
		<ComponentModel.Description("greater than")> gt
		<ComponentModel.Description("smaller than")> lt
		<ComponentModel.Description("greater or equal")> gte
		<ComponentModel.Description("smaller or equal")> lte
		<ComponentModel.Description("like")> [like]
		<ComponentModel.Description("like right (param%)")> liker
		<ComponentModel.Description("like left (%param)")> likel
		<ComponentModel.Description("not like")> nlike
		<ComponentModel.Description("not like right (param%)")> nliker
		<ComponentModel.Description("not like left (%param)")> nlikel
		<ComponentModel.Description("in (a,b)")> [in]
		<ComponentModel.Description("not in (a,b)")> nin
		<ComponentModel.Description("between (yyyy-mm-dd,yyyy-mm-dd")> btw
		<ComponentModel.Description("not between (yyyy-mm-dd,yyyy-mm-dd")> nbtw
	End Enum

	Public Function Upload(oFile As clFile) As String
		Dim strFileName = oFile.Designation
		' The type is appended unless the name already ends with it: Designation "report" with
		' FileType "xml" becomes "report.xml", and "report.xml" stays unchanged.
		If Not strFileName.EndsWith("." & oFile.FileType) Then
			strFileName = strFileName & "." & oFile.FileType
		End If
		Return moApiClient.Upload(oFile.GetBytes, strFileName)
	End Function

	Public Function Validate(oFile As clFile) As mimevel.apiclient.next.upload.post.Response
		Dim strFileName = oFile.Designation
		' Unlike Upload, any dot counts as an extension here, so "v1.2" with FileType "xml" is
		' sent as "v1.2".
		If Not strFileName.Contains(".") Then
			strFileName = strFileName & "." & oFile.FileType
		End If
		Return moApiClient.Validate(oFile.GetBytes, strFileName)
	End Function

	Public Function GetStatus() As mimevel.apiclient.next.status.get.Response()
		Return moApiClient.GetStatus()
	End Function

	Public Function GetStatusByCorrelationId(strCorrelationId As String, Optional oOperator As enNExtQueryOperator = enNExtQueryOperator.eq) As mimevel.apiclient.next.status.get.Response()
		Dim strQueryOperator = oOperator.ToString
		' With strCorrelationId "abc" and oOperator liker the query is "[liker]abc"; the value is
		' added without escaping.
		Dim strQuery = "[" & strQueryOperator & "]" & strCorrelationId
		Return moApiClient.GetStatusByCorrelationId(strQuery)
	End Function

	Public Function GetUploadedFiles() As mimevel.apiclient.next.einreichung.get.Response()
		Return moApiClient.GetEinreichungen()
	End Function

	Public Function GetUploadedFileByCorrelationId(strCorrelationId As String, Optional oOperator As enNExtQueryOperator = enNExtQueryOperator.eq) As mimevel.apiclient.next.einreichung.get.Response()
		Dim strQueryOperator = oOperator.ToString
		Dim strQuery = "[" & strQueryOperator & "]" & strCorrelationId

		Return moApiClient.GetEinreichungByCorrelationId(strQuery)
	End Function

	Public Function GetUploadedFileByBusinessKey(strBusinessKey As String, Optional oOperator As enNExtQueryOperator = enNExtQueryOperator.eq) As mimevel.apiclient.next.einreichung.get.Response()
		Dim strQueryOperator = oOperator.ToString
		Dim strQuery = "[" & strQueryOperator & "]" & strBusinessKey
		Return moApiClient.GetEinreichungByBusinessKey(strQuery)
	End Function

	Public Shared Function GetNExtAccess() As clSettings.clWebSetting
		Dim l = clSettings.clWebSettings.GetWebSettings()
		' Only settings in category "NExt" that are not deactivated are offered.
		Dim lLocal = l.Where(Function(oSetting) oSetting.Category = "NExt" AndAlso oSetting.Deactivated = False).ToList
		If lLocal.Count = 0 Then
			ShowHint(_T("Es wurde keine NExt-Verbindung gefunden. Bitte legen Sie zuerst in den Einstellungen die entsprechende Verbindung an!"))
			' Nothing means no connection is available; the user has already been told.
			Return Nothing
		ElseIf lLocal.Count = 1 Then
			Return lLocal.Item(0)
		Else
			Dim lDisplay As List(Of String) = New List(Of String)
			For Each oItem In lLocal
				lDisplay.Add(oItem.Name & If(oItem.TestsystemUsed, " (Test)", ""))
			Next
			' The cancel entry is always last, so its position equals lLocal.Count.
			lDisplay.Add(_T("Abbrechen"))
			' The dialog result is divided by 1000, rounded by MakeInt and decremented to a
			' zero-based index; with two settings a result of 3000 gives index 2, the cancel
			' entry.
			Dim intResult As Integer = MakeInt(ShowInfo(Nothing, _T("Bitte wählen Sie das gewünschte Verriegelungspostfach"), _T("Programmeinstellung wählen:"), Nothing, Nothing, lDisplay.ToArray) / 1000) - 1
			' Any index at or past the end, including the cancel entry, returns Nothing, just as
			' when no connection exists.
			If lLocal.Count <= intResult Then Return Nothing
			Return lLocal.Item(intResult)
		End If
	End Function

End Class
