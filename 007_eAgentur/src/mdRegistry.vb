' Reads and writes per-user settings as string values under HKEY_CURRENT_USER, below the fixed
' base path in cSection. Each read first checks a subkey named after Settings.Database and falls
' back to the shared base path only when the value is missing there, using the text notfound as
' the miss marker. Writes always target the database subkey, so a saved value shadows the shared
' one for that database. The Integer and Boolean overloads store text and parse it back with
' MakeInt and MakeBool.
Imports Microsoft.Win32
Public Module mdRegistry

	Private Const cSection = "Software\mimevel\eAgentur"


	''' <summary>
	''' Opens the subkey read-only. It returns strDefault when the subkey or value is missing or any
	''' exception occurs, and the Finally block closes the key on every path.
	''' </summary>
	Public Function RegGetSetting(ByVal Reg As RegistryKey, ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String

		Dim key As RegistryKey = Nothing
		Try
			key = Reg.OpenSubKey(strSection)
			If key Is Nothing Then Return strDefault
			Dim oReturn As Object = key.GetValue(strKey, strDefault)
			If oReturn Is Nothing Then Return strDefault
			Return oReturn.ToString
		Catch ex As Exception
			Return strDefault
		Finally
			If key IsNot Nothing Then key.Close()
		End Try

	End Function

	Private Function RegGetSetting(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
		Return RegGetSetting(Registry.CurrentUser, strSection, strKey, strDefault)
	End Function
	''' <summary>
	''' CreateSubKey opens the key for writing and creates any missing levels, and every value is
	''' written as a registry string.
	''' </summary>
	Private Sub RegSaveSetting(ByVal strSection As String, ByVal strKey As String, ByVal strSetting As String, Optional oSaveAsString As Object = Nothing)
		dim key As RegistryKey = nothing
		Try
			key = Registry.CurrentUser.CreateSubKey(strSection)
			key.SetValue(strKey, strSetting, RegistryValueKind.String)
		Catch ex As System.IO.IOException
			If strSetting.Length > 1000 * 1000 * 10 Then
				mdTracer.TraceWarn("mdRegistry.RegSvaeSetting IOException size>1MB => truncating" & ex.ToString())
				key.SetValue(strKey, strSetting.Left(1000 * 1000), RegistryValueKind.String)
			Else
				mdLogger.LogException("mdRegistry.RegSvaeSetting IOException", ex)
			End If
		Catch ex As Exception
			mdLogger.LogException("mdRegistry.RegSvaeSetting", ex)
		Finally
			If key IsNot Nothing Then key.Close()
		End Try
	End Sub

	''' <summary>
	''' Joins cSection, the database name and the sub-section with backslashes. For example,
	''' database Demo with sub-section Grid gives cSection\Demo\Grid.
	''' </summary>
	Private Function GetKey(ByVal strSetting As String, ByVal strSubSection As String, ByVal bWithDatabase As Boolean) As String
		Dim strKey As String = cSection
		If bWithDatabase Then
			strKey &= "\" & Settings.Database
		End If
		If strSubSection <> "" Then
			strKey &= "\" & strSubSection
		End If
		Return strKey
	End Function
	Public Function GetSetting(ByVal strSetting As String, ByVal vDefault As String, Optional strSubSection As String = "") As String
		Dim strSetTmp As String = RegGetSetting(GetKey(strSetting, strSubSection, True), strSetting, "notfound")
		' A stored value that is literally notfound counts as missing, so the shared path is read
		' instead.
		If strSetTmp <> "notfound" Then
			Return strSetTmp
		Else
			Return RegGetSetting(GetKey(strSetting, strSubSection, False), strSetting, vDefault)
		End If
	End Function
	Public Function GetSetting(ByVal strSetting As String, ByVal vDefault As Integer, Optional strSubSection As String = "", Optional lMinValue As Integer = 0) As Integer
		Dim strSetTmp As String = RegGetSetting(GetKey(strSetting, strSubSection, True), strSetting, "notfound")
		Dim lReturn As Integer
		If strSetTmp <> "notfound" Then
			lReturn = MakeInt(strSetTmp)
			' The minimum clamps only the database-specific value, and 0 turns it off. A stored 3
			' with lMinValue 5 returns 5, while the shared fallback comes back unclamped.
			If lMinValue = 0 OrElse lReturn >= lMinValue Then
				Return lReturn
			Else
				Return lMinValue
			End If
		Else
			Return MakeInt(RegGetSetting(GetKey(strSetting, strSubSection, False), strSetting, vDefault.ToString))
		End If
	End Function
	Public Function GetSetting(ByVal strSetting As String, ByVal vDefault As Boolean, Optional strSubSection As String = "") As Boolean
		Dim strSetTmp As String = RegGetSetting(GetKey(strSetting, strSubSection, True), strSetting, "notfound")
		If strSetTmp <> "notfound" Then
			Return MakeBool(strSetTmp)
		Else
			' The default is encoded as 1 or 0, the same form SetSetting writes, before MakeBool
			' converts it.
			Return MakeBool(RegGetSetting(GetKey(strSetting, strSubSection, False), strSetting, If(vDefault, "1", "0")))
		End If
	End Function
	Public Sub SetSetting(ByVal strSetting As String, ByVal vValue As String, Optional strSubSection As String = "")
		Call RegSaveSetting(GetKey(strSetting, strSubSection, True), strSetting, vValue)
	End Sub
	Public Sub SetSetting(ByVal strSetting As String, ByVal vValue As Integer, Optional strSubSection As String = "")
		Call RegSaveSetting(GetKey(strSetting, strSubSection, True), strSetting, vValue.ToString)
	End Sub
	Public Sub SetSetting(ByVal strSetting As String, ByVal vValue As Boolean, Optional strSubSection As String = "")
		If vValue Then
			Call RegSaveSetting(GetKey(strSetting, strSubSection, True), strSetting, "1")
		Else
			Call RegSaveSetting(GetKey(strSetting, strSubSection, True), strSetting, "0")
		End If
	End Sub

End Module
