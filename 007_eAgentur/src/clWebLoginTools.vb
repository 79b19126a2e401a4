' Static helpers behind a web-login screen: they create and delete web logins and impersonation
' rows, fill three grids, open a portal session in the browser, show a login's history and start
' an activation-code process. Almost every entry point branches on the target's table ID, handling
' only "10" (joined to Agentur_KU_Kunden) and "50" (joined to Agentur_BE_Betreuer) and showing a
' message for any other value. LoadLogins fills the main grid first and then feeds a filter taken
' from its selected row into LoadImpersonations, so the two grids below depend on the main grid
' being bound. ExecuteLogin checks a per-table right and then picks one of two browser-login
' routes depending on whether the live server address setting is blank.
Option Strict On
Option Explicit On
Option Infer Off

Imports eAgentur.Net.Tools

Public Class clWebLoginTools

	''' <summary>
	''' Lets the user search for or add an address; only when one is chosen is a web login created
	''' linking it to riTarget. A Nothing parent form reaches the search as Nothing through the
	''' null-conditional.
	''' </summary>
	Public Shared Function AddLogin(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riTarget As clRowIdentifier) As Boolean
		Dim riAddress As clRowIdentifier = frmSearch.SearchAddressWithAddNew(oParentForm?.Form, oVB.GetDataBlock, _T(""))

		If Not riAddress Is Nothing Then
			oVB.CreateWebLogin(riAddress, riTarget)
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Only option value 1000 ("Ja") deletes; any other dialog result, including "Nein" (2000),
	''' leaves the login in place and returns False.
	''' </summary>
	Public Shared Function DeleteLogin(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riWebLogin As clRowIdentifier, strSearchName As String) As Boolean
		Dim res As Integer = ShowInfo(oParentForm, _T(""), _TF("Sind Sie sicher, dass Sie den Login {0} - {1} löschen wollen?", riWebLogin.Key, strSearchName), , , {_Option("Ja", 1000), _Option("Nein", 2000)}, TaskDialog.TaskDialogIcon.Information)
		If res = 1000 Then
			oVB.DeleteWebLogin(riWebLogin)
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Asks for a customer or carer depending on the target table, working on a clone of the data
	''' block with unique IDs, then writes one WL row linking the chosen ID to this login.
	''' </summary>
	Public Shared Function AddImpersonation(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riWebLogin As clRowIdentifier, riTarget As clRowIdentifier) As Boolean
		Dim strTargetId As String
		Select Case riTarget.TableID
			Case "10"
				strTargetId = frmComboBoxBox.AskCustomer(oVB.GetDataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False), oParentForm.Form, "",
														"listfilter,10000,!" & riTarget.Key)
			Case "50"
				strTargetId = frmComboBoxBox.AskCarer(oVB.GetDataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False), oParentForm.Form, "",
													"listfilter,50000,!" & riTarget.Key)
			Case Else
				ShowInfo(_T(""), _TF("Datensätze mit Tabellen-ID {0} sind nicht zulässig für diese Aktion.", riTarget.TableID))
				Return False
		End Select

		' A WL row that already has this ID in field 45807 and this login's key in 45810 means the
		' pairing exists, so no second row is written.
		Dim existsSQL As New clSQLQueryNew(xtbl.WL.Table)
		existsSQL.Where.AddSimplePart("45807", strTargetId)
		existsSQL.Where.AddSimplePart("45810", riWebLogin.Key)
		If existsSQL.GetFirstRowData(oVB.GetDataBlock) IsNot Nothing Then
			ShowInfo(_T(""), _TF("{0} darf bereits handeln.", strTargetId))
			Return False
		End If

		' An empty ID from the picker ends here before any row is created.
		If IsEmpty(strTargetId) Then
			Return False
		End If

		' The row ID comes from the autocounter; all three fields must be set before Save.
		Dim rowData As clRowData = oVB.GetDataBlock().GetNewRowWithAutocounter(xtbl.WL.Table)
		rowData.SetFieldData("45807", strTargetId)
		rowData.SetFieldData("45803", riTarget.TableID)
		rowData.SetFieldData("45810", riWebLogin.Key)
		rowData.Save(oVB.GetDataBlock())

		Return True
	End Function


	''' <summary>
	''' Same confirmation pattern as DeleteLogin; strTargetId is used only in the message text, and
	''' the call receives riWebLogin.
	''' </summary>
	Public Shared Function DeleteImpersonation(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riWebLogin As clRowIdentifier, strTargetId As String) As Boolean
		Dim res As Integer = ShowInfo(oParentForm, _T(""), _TF("Sind Sie sicher, dass Sie die Login-Rolle {0} - für {1} löschen wollen?", riWebLogin.Key, strTargetId), , , {_Option("Ja", 1000), _Option("Nein", 2000)}, TaskDialog.TaskDialogIcon.Information)
		If res = 1000 Then
			oVB.DeleteWebLogin(riWebLogin)
			Return True
		End If

		Return False
	End Function

	Public Shared Sub LoadLogins(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riTarget As clRowIdentifier, dgvLogins As ucDataGridView, dgvImpersonationLogins As ucDataGridView, dgvImpersonationAllowedFor As ucDataGridView)
		Dim strJoins As String
		Select Case riTarget.TableID
			Case "10"
				strJoins =
"			INNER JOIN Agentur_KU_Kunden ON KU_MgNr = WLImpersonations.WL_TargetKey AND KU_Owner = WLImpersonations.WL_Owner AND WLImpersonations.WL_TargetTable = '10'
			INNER JOIN Agentur_AD_Adressen ON AD_ID = KU_AddressID AND AD_Owner = KU_Owner
"
			Case "50"
				strJoins =
"			INNER JOIN agentur_BE_Betreuer ON BE_BeNr = WLImpersonations.WL_TargetKey AND BE_Owner = WLImpersonations.WL_Owner AND WLImpersonations.WL_TargetTable = '50' 
			INNER JOIN Agentur_AD_Adressen ON AD_ID = BE_AddressID AND AD_Owner = BE_Owner
"
			Case Else
				ShowInfo(_T(""), _TF("Datensätze mit Tabellen-ID {0} sind nicht zulässig für diese Aktion.", riTarget.TableID))
				Return
		End Select

		' Lists only top-level logins: WL_TargetKey equals the target's key and
		' WL_ImpersonationFor is null or empty. The Impersonations column counts rows pointing at
		' each login through WL_ImpersonationFor, but the inner joins above drop rows whose target
		' has no matching KU or BE record of the same owner. Quotes in the key are doubled, e.g.
		' O'Neil becomes O''Neil.
		Dim strSQL As String = _
"SELECT WL_ID, WL_Owner, AD_Suchname = dbo.UnHtml(AD_Suchname), WL_LoginName, WL_ActivationRequired, WL_WebGesperrt, WL_ForceChangePassword, WL_Created, WL_CreatedBy " & vbNewLine &
" 	, Impersonations = (
			SELECT IsNull(COUNT(WLImpersonations.WL_ID), 0)
			FROM Agentur_WL_WebLogins AS WLImpersonations
" & strJoins & "			WHERE WLImpersonations.WL_ImpersonationFor = Agentur_WL_WebLogins.WL_ID ) 
FROM Agentur_WL_WebLogins
INNER JOIN Agentur_AD_Adressen ON WL_AddressId = AD_ID AND WL_Owner = AD_Owner
WHERE WL_TargetKey = '" & Replace(riTarget.Key, "'", "''") & "'
	AND IsNull(WL_ImpersonationFor, '') = ''"

		Dim dtLogins As DataTable = oVB.GetDataTableFromQuery(strSQL)

		dgvLogins.DataSource = dtLogins
		' Columns are hidden by position, so 0 and 1 are WL_ID and WL_Owner only as long as the
		' SELECT keeps that order.
		dgvLogins.Columns(0).Visible = False
		dgvLogins.Columns(1).Visible = False
		For Each oColumn As DataGridViewColumn In dgvLogins.Columns
			' Columns named after the listed actions keep their own sizing; every other column is
			' sized to its header.
			If Not oColumn.Name.ContainsAnyOf({"EditData", "GenerateData", "ExecuteLogin", "ViewHistory"}) Then
				oColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
			End If
		Next

		' With a selected row, the impersonation grids are limited to that login; with none, the
		' condition stays empty and impersonations of every login of the target are loaded.
		Dim strImpersonationFor As String = ""
		If dgvLogins.SelectedRow IsNot Nothing AndAlso dgvLogins.SelectedRow.Cells("ID").Value IsNot Nothing Then
			strImpersonationFor = " AND WL_ID = '" & Replace(MakeText(dgvLogins.SelectedRow.Cells("ID").Value), "'", "''") & "'"
		End If

		LoadImpersonations(oParentForm, oVB, riTarget, strImpersonationFor, dgvImpersonationLogins, dgvImpersonationAllowedFor)
	End Sub

	''' <summary>
	''' strImpersonationForCondition is appended verbatim inside the subquery's WHERE, so it must
	''' start with " AND " and be already escaped; an empty string adds no filter.
	''' </summary>
	Public Shared Sub LoadImpersonations(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riTarget As clRowIdentifier, strImpersonationForCondition As String, dgvImpersonationLogins As ucDataGridView, dgvImpersonationAllowedFor As ucDataGridView)
		Dim strJoinsImp As String
		Dim strJoins As String
		Select Case riTarget.TableID
			Case "10"
				' The first join set is unqualified for the first query; the second uses the alias
				' WL, the parent login in the second query.
				strJoinsImp = "INNER JOIN Agentur_KU_Kunden ON KU_MgNr = WL_TargetKey AND KU_Owner = WL_Owner AND WL_TargetTable = '10'" & vbNewLine &
							"LEFT OUTER JOIN Agentur_AD_Adressen ON AD_ID = KU_AddressID AND AD_Owner = KU_Owner" & vbNewLine
				strJoins = "INNER JOIN Agentur_KU_Kunden ON KU_MgNr = WL.WL_TargetKey AND KU_Owner = WL.WL_Owner AND WL.WL_TargetTable = '10'" & vbNewLine &
							"LEFT OUTER JOIN Agentur_AD_Adressen ON AD_ID = KU_AddressID AND AD_Owner = KU_Owner" & vbNewLine
			Case "50"
				strJoinsImp = "INNER JOIN Agentur_BE_Betreuer ON BE_BeNr = WL_TargetKey AND BE_Owner = WL_Owner AND WL_TargetTable = '50' " & vbNewLine &
							"LEFT OUTER JOIN Agentur_AD_Adressen ON AD_ID = BE_AddressID AND AD_Owner = BE_Owner" & vbNewLine
				strJoins = "INNER JOIN Agentur_BE_Betreuer ON BE_BeNr = WL.WL_TargetKey AND BE_Owner = WL.WL_Owner AND WL.WL_TargetTable = '50'" & vbNewLine &
							"LEFT OUTER JOIN Agentur_AD_Adressen ON AD_ID = BE_AddressID AND AD_Owner = BE_Owner" & vbNewLine
			Case Else
				ShowInfo(_T(""), _TF("Datensätze mit Tabellen-ID {0} sind nicht zulässig für diese Aktion.", riTarget.TableID))
				Return
		End Select

		' First grid: rows whose WL_ImpersonationFor is the ID of a login of this target key. The
		' key column is headed "Kunden-Nr" for table "10" and "Betreuer-Nr" otherwise.
		Dim strSQL As String = ("SELECT WL_ID, WL_Owner, AD_Suchname = dbo.UnHtml(AD_Suchname), [" & oVB.Trim(IIf(riTarget.TableID = "10", "Kunden-Nr", "Betreuer-Nr")) & "] = WL_TargetKey, WL_WebGesperrt" & vbNewLine &
"FROM Agentur_WL_WebLogins" & vbNewLine &
strJoinsImp &
"WHERE WL_ImpersonationFor IN (" & vbNewLine &
"	SELECT WL_ID " & vbNewLine &
"		FROM Agentur_WL_WebLogins" & vbNewLine &
"		LEFT OUTER JOIN Agentur_AD_Adressen ON WL_AddressId = AD_ID AND WL_Owner = AD_Owner" & vbNewLine &
"		WHERE WL_TargetKey = '" & Replace(oVB.Trim(riTarget.Key), "'", "''") & "'" & strImpersonationForCondition & ")")
		dgvImpersonationLogins.DataSource = oVB.GetDataTableFromQuery(strSQL)

		' Unlike LoadLogins, columns are addressed by name here, so the names must exist in the
		' bound table or the lookup fails.
		dgvImpersonationLogins.Columns("ID").Visible = False
		dgvImpersonationLogins.Columns("Owner").Visible = False
		dgvImpersonationLogins.Columns(FieldMap("45808").FriendlyName).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader

		' Second grid, the reverse direction: impersonation rows whose own key and table are this
		' target, joined to the parent login they point to. Name and number therefore come from
		' the parent login's target.
		Dim strSQLWithImp As String = "SELECT AD_Suchname = dbo.UnHtml(AD_Suchname), [" & oVB.Trim(IIf(riTarget.TableID = "10", "Kunden-Nr] = KU_MgNr", "Betreuer-Nr] = BE_BeNr")) & ", WLImpersonation.WL_WebGesperrt" & vbNewLine &
"FROM Agentur_WL_WebLogins AS WLImpersonation" & vbNewLine &
"INNER JOIN Agentur_WL_WebLogins AS WL ON WL.WL_ID = WLImpersonation.WL_ImpersonationFor AND WL.WL_TargetTable = WLImpersonation.WL_TargetTable" & vbNewLine &
strJoins &
"WHERE WLImpersonation.WL_TargetKey = '" & Replace(oVB.Trim(riTarget.Key), "'", "''") & "' " & vbNewLine &
"	AND WLImpersonation.WL_TargetTable = '" & Replace(oVB.Trim(riTarget.TableID), "'", "''") & "'" & vbNewLine &
"	AND IsNull(WLImpersonation.WL_ImpersonationFor, '') != ''"
		dgvImpersonationAllowedFor.DataSource = oVB.GetDataTableFromQuery(strSQLWithImp)
		dgvImpersonationAllowedFor.Columns(FieldMap("45808").FriendlyName).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
	End Sub

	''' <summary>
	''' The right checked depends on the table; without it a hint is shown and nothing opens.
	''' </summary>
	Public Shared Sub ExecuteLogin(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riTarget As clRowIdentifier, riWebLogin As clRowIdentifier)
		Dim hasRight As Boolean = False
		Select Case riTarget.TableID
			Case "10"
				hasRight = RightsManager.CheckRight("Kunde/AnmeldungImPortal")
			Case "50"
				hasRight = RightsManager.CheckRight("Vermittler/AnmeldungImPortal")
			Case Else
				ShowInfo(_T(""), _TF("Datensätze mit Tabellen-ID {0} sind nicht zulässig für diese Aktion.", riTarget.TableID))
				Return
		End Select
		If Not hasRight Then
			ShowHint(_T(""))
			Return
		End If

		Dim oWebLogin As New clWebLogin(oVB.GetDataBlock, riWebLogin)
		' A non-blank live server address sends every login through the one-time-token route;
		' otherwise a link is built locally.
		If Not String.IsNullOrWhiteSpace(Settings.DBProps.MimevelLiveServerAddress.Value) Then
			ExecuteLoginMimevelLive(oParentForm, oWebLogin)
		Else
			ExecuteLoginEAgenturWeb(oParentForm, oVB, oWebLogin)
		End If
	End Sub

	''' <summary>
	''' If field 45810 is filled, the record acts for another login. Its own key becomes the
	''' impersonating UID, and the UID and login key (45805) come from the login referenced there.
	''' Example: a row with key 7 and 45810 = 3 builds a link for UID 3 with impersonating UID 7.
	''' </summary>
	Private Shared Sub ExecuteLoginEAgenturWeb(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, oWebLogin As clWebLogin)
		Dim strUID As String = oWebLogin.Key
		Dim strLoginKey As String = oWebLogin.GetFieldData("45805").ValueString
		Dim strImpersonatingUID As String = ""
		If Not oWebLogin.GetFieldData("45810").Empty Then
			strImpersonatingUID = strUID
			strUID = oWebLogin.GetFieldData("45810").ValueString

			strLoginKey = MakeText(oVB.DOM("45805", enDOMFunction.DOMFirst, New clRowIdentifier(strUID, xtbl.WL.Table)))
		End If

		Dim strHash As String = ""
		' The builder follows the web login's own target table, not riTarget.
		Select Case oWebLogin.TargetTableID
			Case "10"
				strHash = GetEAgenturKundenWebLink(strUID, strLoginKey, True, strImpersonatingUID)
			Case "50"
				strHash = GetEAgenturWebLinkNeu(strUID, "", strLoginKey, True, strImpersonatingUID)
			Case Else
				ShowInfo(oParentForm, _T(""), _TF("Datensätze mit Tabellen-ID {0} sind nicht zulässig für diese Aktion.", oWebLogin.TargetTableID))
				Return
		End Select

		Try
			' An empty link produces a message instead of opening; errors raised while opening are
			' shown rather than passed on.
			If IsNotEmpty(strHash) Then
				ShellExecute("open", strHash)
			Else
				ShowInfo(oParentForm, _T(""), _T(""))
			End If
		Catch ex As Exception
			ShowError(ex, _T(""))
		End Try
	End Sub

	Private Shared Sub ExecuteLoginMimevelLive(oParentForm As mdGlobals.clFormWrapper, oWebLogin As clWebLogin)
		' Without a token nothing is opened.
		Dim treffToken As String = MimevelLiveClient.GetFrontdeskOtpLoginToken(oWebLogin.Key)
		If IsEmpty(treffToken) Then
			ShowInfo(oParentForm, _T(""), _T(""))
			Return
		End If

		Dim oWebSetting As clSettings.clWebSetting = Nothing
		Dim lstWebSettings As List(Of clSettings.clWebSetting) = clSettings.clWebSettings.GetWebSettingsOfCategory("FrontendURL")
		' First choice is a FrontendURL setting whose PortalURL host matches the login's
		' PortalDomain, compared case-insensitively; UriBuilder also accepts URLs without a
		' scheme.
		If Not String.IsNullOrWhiteSpace(oWebLogin.PortalDomain) Then
			oWebSetting = lstWebSettings.Find(Function(x) New UriBuilder(x.GetSetting("PortalURL")).Host.EqualsCI(oWebLogin.PortalDomain))
		End If
		If oWebSetting Is Nothing Then
			' Fallback by portal type: "vpportal" for table "50", "kdportal" for anything else.
			' One match is used directly, several are offered to the user with the list index as
			' option value, and none leaves the setting Nothing.
			Dim strTypePart As String = If(oWebLogin.TargetTableID = "50", "vpportal", "kdportal")
			Dim lstWebSettings2 As System.Collections.Generic.List(Of eAgentur.clSettings.clWebSetting) = lstWebSettings.FindAll(Function(x) x.GetSetting("PortalType").ContainsCI(strTypePart))
			If lstWebSettings2.Count = 1 Then
				oWebSetting = lstWebSettings2(0)
			ElseIf lstWebSettings2.Count > 1 Then
				Dim oIndex As Integer = ShowInfo(oParentForm, _T(""), _T(""), , , lstWebSettings2.Select(Function(x, index) _Option(x.GetSetting("PortalURL"), index).ToString).ToArray(), TaskDialog.TaskDialogIcon.Information)
				' A result outside the list's range gives Nothing, which the next check turns into
				' a message.
				oWebSetting = lstWebSettings2.ElementAtOrDefault(oIndex)
			End If
		End If
		If oWebSetting Is Nothing Then
			ShowInfo(oParentForm, _T(""), _T(""))
			Return
		End If
		Try
			Dim strUrl As String = oWebSetting.GetSetting("PortalURL").TrimEnd("/"c) & "/otp-login?token=" & treffToken
			If Not strUrl.StartsWithCI("http") Then
				strUrl = "https://" & strUrl
			End If
			ShellExecute("open", strUrl)
		Catch ex As Exception
			ShowError(ex, _T(""))
		End Try
	End Sub

	''' <summary>
	''' Shows the login's user logins in a fill-docked, full-row-select grid configured from
	''' "Config_WebLogin"/"MainColumns". The dialog's own controls are cleared first, and Show keeps
	''' it non-modal.
	''' </summary>
	Public Shared Sub ShowLoginHistory(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riWebLogin As clRowIdentifier)
		Dim oWebLogin As New clWebLogin(oVB.GetDataBlock, riWebLogin)
		Dim oDgvLogins As New ucDataGridView()
		With oDgvLogins
			.AllowUserToResizeColumns = False
			.AllowUserToResizeRows = False
			.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
			.SelectionMode = DataGridViewSelectionMode.FullRowSelect
			.Dock = DockStyle.Fill

			.AddColumnConfiguration(oVB.GetDataBlock, "Config_WebLogin", "MainColumns")
		End With

		oDgvLogins.DataSource = New clBindingListView(Of clUserLogin)(oWebLogin.GetUserLogins(Nothing))

		Dim oForm As New frmCustomFormDialog(oVB.GetDataBlock, "", _T(""), "", False, False, Nothing, True)
		With oForm
			.Controls.Clear()
			.Controls.Add(oDgvLogins)
			.MinimumSize = New Size(960, 480)
			.Show()
		End With
	End Sub

	Public Shared Function StartActivationCodeProcess(oParentForm As mdGlobals.clFormWrapper, oVB As clVBA, riTarget As clRowIdentifier, riWebLogin As clRowIdentifier, Optional strProcessName As String = "Send_ActivationCode") As Boolean
		Dim oWebLogin As New clWebLogin(oVB.GetDataBlock(), riWebLogin)

		' Only tables "10" and "50" may start the process.
		If Not riTarget.TableID.IsAnyOf({"10", "50"}) Then
			ShowInfo(_T(""), _TF("Datensätze mit Tabellen-ID {0} sind nicht zulässig für diese Aktion.", riTarget.TableID))
			Return False
		End If

		' The process ID is looked up by strProcessName; without it nothing starts.
		Dim id As String = MakeText(oVB.DOM("A0000", enDOMFunction.DOMFirst, "A0800," & strProcessName))
		If String.IsNullOrEmpty(id) Then
			ShowInfo(_T(""), _TF("Prozess {0} konnte nicht gefunden werden.", strProcessName))
			Return False
		End If

		'Prüfen ob bereits eine ausstehende Wiedervorlage existiert
		Dim intExistingReminders As Integer = oVB.GetDataBlock.GetDataEngine.GetIntFromQuery("SELECT COUNT(WV_ID)
FROM crm_WV_Wiedervorlage
INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = WV_ZUID AND ZU_Owner = WV_Owner
INNER JOIN Agentur_PZ_Prozesse ON PZ_ID = ZU_PZID AND PZ_Owner = ZU_Owner
INNER JOIN Agentur_WL_WebLogins ON WV_AdditionalTargets LIKE '45	' + WL_Owner +  '	' + WL_ID
WHERE WV_TargetID = N'" & Replace(riTarget.Key, "'", "''") & "'
	AND WV_TargetTable = N'" & Replace(riTarget.TableID, "'", "''") & "'
	AND WV_TargetOwner = N'" & Replace(riTarget.Owner, "'", "''") & "'
	AND WL_ID = '" & Replace(oWebLogin.Key, "'", "''") & "'
	AND PZ_ID = '" & Replace(id, "'", "''") & "'
	AND ZU_IsTerminate != 1
	AND IsNull(WV_ClosedUser, '') = ''")
		If intExistingReminders > 0 Then
			ShowInfo(_T(""), _T(""))
			Return False
		End If

		' The address from field 456B0 supplies the Suchname for both the prompt and the process
		' title.
		Dim oAddressData As New clAddress(oVB.GetDataBlock, oWebLogin.GetFieldData("456B0").ValueString)

		Select Case ShowInfo(oParentForm, _T(""), _TF("Sollen für {0} neue Aktivierungsdaten generiert werden?", oAddressData.Suchname), , , {_Option("Ja", 1000), _Option("Nein", 2000)}, TaskDialog.TaskDialogIcon.Information)
			Case 1000
				' The web login goes in as an additional target, which is what the reminder check
				' above matches; the main form's reminder list is then refreshed.
				clProcess.StartProcess(oVB.GetDataBlock, id, riTarget, Nothing, {riWebLogin}, Nothing, "Zugang für " & oAddressData.Suchname)
				frmMain.WiedervorlageRequery()

				Return True
			Case Else
				Return False
		End Select
	End Function

End Class
