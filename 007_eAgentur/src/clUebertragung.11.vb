' Checks, before a transfer of the given type runs for one owner's contracts, whether the booking
' rules it needs are in place, and can build missing ones after asking the user. A single async
' function first rejects rules whose flag combination its message calls a configuration error,
' then queries the contract accounts that no rule covers yet. If none are missing or the transfer
' type already has rules, the check passes. Otherwise the transfer category picks a refusal, a
' two-way choice, or dialogs for a booking date and contra account that lead to one rule per
' uncovered account. Each prompt goes through the progress callback when one is given, else
' through modal helpers.
Imports eAgentur.Basics.Text
Imports eAgentur.Skalar
Imports mimevel

Partial Public Class clUebertragung
    Inherits clRowObjectsBase

#Region "Security Checks"
    ''' <summary>
    ''' Returns True when the transfer may proceed, and False on a configuration error, a refusal or
    ''' a cancel. Only the first contract's owner is used for every query, so the array must hold at
    ''' least one element.
    ''' </summary>
    Public Shared Async Function CheckTransRulesAsync(oDataBlock As clDataBlock, oContracts As clContract(), oTransferType As clTransferType, Optional oProgress As clProgressCallback = Nothing) As Task(Of Boolean)


        Dim sOwner = oContracts(0).Owner
        ' Yields the account of any rule for this owner and transfer type with the flag
        ' combination below. A non-empty result is reported as the aggregated versus original-date
        ' conflict named in the message. Quotes are doubled so the values stay inside their SQL
        ' string literals.
        Dim sAccountSteplist = oDataBlock.DataEngine.GetStrFromQuery(oDataBlock.DataEngine.ReplaceFieldAndTableIDs("SELECT [fidG2661] FROM [tidG2] WHERE ([fidG2805] = 0 OR [fidG2806] = 0) AND [fidG2804] = 1 AND [fidG2999] = '" & Replace(sOwner, "'", "''") & "' AND [fidG266U] = '" & Replace(oTransferType.Key, "'", "''") & "'"))


        'Schauen ob für die Konten die Übernahmebuchung gemacht werden muss schon Vorschriften vorhanden sind
        Dim dtTransferAccounts = oDataBlock.DataEngine.GetDataTableFromQuery(oDataBlock.DataEngine.ReplaceFieldAndTableIDs(String.Format("SELECT DISTINCT [fid60661] 
FROM [tid60] INNER JOIN [tid61] ON [fid61000] = [fid60661] AND [fid61999] = [fid60999]
WHERE [fid60999] = '{0}' 
AND [fid60620] IN ('{1}') 
AND IsNull([fid6166B], 0) != {3} 
AND IsNull([fid61010], 0) & {4} = 0 
AND [fid60661] NOT IN 
(
		SELECT DISTINCT [fidG2800] 
		FROM [tidG2] 
		INNER JOIN [tid6U] ON [fid6U000] = [fidG266U] 
		WHERE [fidG2999] = [fid60999] AND [fid6U806] != {5}
		AND [fidG2661] IS NOT NULL
	UNION 
		SELECT [fidG2661] 
		FROM [tidG2] 
		WHERE [fidG2999] = [fid60999] 
		AND [fidG266U] = '{2}'
		AND [fidG2661] IS NOT NULL
)
UNION
SELECT DISTINCT [fid60008] 
FROM [tid60] INNER JOIN [tid61] ON [fid61000] = [fid60008] AND [fid61999] = [fid60999]
WHERE [fid60999] = '{0}' 
AND [fid60620] IN ('{1}') 
AND IsNull([fid6166B], 0) != {3} 
AND IsNull([fid61010], 0) & {4} = 0 
AND [fid60008] NOT IN 
(
		SELECT DISTINCT [fidG2800] 
		FROM [tidG2] INNER JOIN [tid6U] ON [fid6U000] = [fidG266U] 
		WHERE [fidG2999] = [fid60999] 
		AND [fid6U806] != {5}
		AND [fidG2661] IS NOT NULL
	UNION 
		SELECT [fidG2661] 
		FROM [tidG2] 
		WHERE [fidG2999] = [fid60999] 
		AND [fidG266U] = '{2}'
		AND [fidG2661] IS NOT NULL
)",
Replace(sOwner, "'", "''"),
String.Join("','", oContracts.Select(Function(oVT) Replace(oVT.VertragsNr, "'", "''")).ToArray),
Replace(oTransferType.Key, "'", "''"),
140,
MakeInt(5),
MakeInt(enTransferCategory.enFinalization)
), enSqlFlags.None))

        ' The conflict check runs before the coverage check, so a misconfigured rule blocks the
        ' transfer even when every account is covered.
        If IsNotEmpty(sAccountSteplist) Then

            Dim sTitle As String = _T("")
            Dim sMessage As String = _TF("Konfigurations-Fehler bei Konto {0}", sAccountSteplist)
            Dim sDetails As String = _TF("Beim Konto {0} ist in den Übertragungs-Regeln 'Übergang zum ursprünglichen Buchungsdatum' und 'Aggregiert' eingestellt. Aggregierte Buchungen können generell nicht zum ursprünglichen Buchungsdatum erstellt werden!",
                    sAccountSteplist)
            If oProgress IsNot Nothing Then
                Dim oPart As New clUserInteraction.clPart("config_error") With {.Title = sTitle,
                    .Message = sMessage,
                    .Details = sDetails}
                Await oProgress.ShowUserActionAsync(New clUserInteraction With {
                    .Parts = {oPart},
                    .Style = New clUserInteraction.clStyle() With {.Icon = "warn"}})
            Else
                ' Casting Nothing to clFormWrapper selects the ShowInfo overload that takes a form
                ' wrapper.
                mdTools.ShowInfo(CType(Nothing, clFormWrapper), sTitle, sMessage, sDetails)
            End If
            Return False
        End If
        ' dtTransferAccounts holds both account columns of the given contracts' rows joined to
        ' their account records, minus records whose fid6166B is 140 or whose fid61010 shares a
        ' bit with 5. It also leaves out accounts already covered by this transfer type's rules or
        ' by rules of a type whose category field is not finalization. An empty table means
        ' nothing is missing.
        If dtTransferAccounts.Rows.Count = 0 Then
            Return True
        End If

        'Schauen ob es für die Buchungen im Bestand einen Wert gibt
        If MakeBool(clDataEngine.GetDom(oDataBlock, "G2000", enDOMFunction.DOMCount, "G2999," & sOwner & "+G266U," & oTransferType.Key & "+G2661,!null")) Then
            Return True
        End If

        ' Verträge heraussuchen für welch eine Buchungsvorschrift benötigt wird (Bei Ruhensbeiträgen und allen die nicht in Bestand sind) 
        Dim listAccountsWithoutRule = New List(Of String)
        For Each dr As DataRow In dtTransferAccounts.Rows
            ' The account is read by the column name the rewritten query returns.
            Dim sAccountId As String = MakeText(dr.Item("BD_BuchungsSchluessel"))
            listAccountsWithoutRule.Add(sAccountId)
        Next

        ' With several contracts, only a combination transfer may go on without rules. Any other
        ' category is refused here, and the uncovered accounts are listed.
        If oContracts.Length > 1 AndAlso oTransferType.Category <> clUebertragung.enTransferCategory.enCombination AndAlso listAccountsWithoutRule.Count > 0 Then
            Dim sTitle = _T("")
            Dim sMessage = _TF("Zur Übertragungs-Art '{0}' sind keine Buchungs-Vorschriften hinterlegt!", oTransferType.Name)
            Dim sMessageDetails = _T("")
            Dim sDetails = _TF("Zu folgenden Konten ist keine Buchungs-Vorschrift definiert: {0}", String.Join(", ", listAccountsWithoutRule.ToArray))

            If oProgress IsNot Nothing Then
                Dim oPart As New clUserInteraction.clPart("no_action") With {.Title = sTitle,
                    .Message = sMessage,
                    .Details = sMessageDetails & vbNewLine & vbNewLine & sDetails,
                    .PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly}
                Await oProgress.ShowUserActionAsync(New clUserInteraction With {
                    .Parts = {oPart},
                    .Style = New clUserInteraction.clStyle() With {.Icon = "warn"}})
            Else
                mdTools.ShowInfo(Nothing, sTitle, sMessage, sMessageDetails, sDetails)
            End If

            Return False
        End If

        ' Finalization and reduction get a two-option choice. Only the option keyed 1000 lets the
        ' transfer continue, and no rules are built on this path.
        If IsOneOf(oTransferType.Category, enTransferCategory.enFinalization, enTransferCategory.enReduction) Then
            Dim sTitle As String = _T("")
            Dim sMessage As String = _TF("Zur Übertragungs-Art '{0}' sind keine Buchungs-Vorschriften hinterlegt!", oTransferType.Description)
            Dim sMessageDetails As String = _T("")
            Dim sDetails As String = _TF("Zu folgenden Konten ist keine Buchungs-Vorschrift definiert: {0}",
                                         String.Join(", ", listAccountsWithoutRule.ToArray))
            If oProgress IsNot Nothing Then
                Dim oPart As New clUserInteraction.clPart("config_error") With {.Title = sTitle,
                    .Message = sMessage,
                    .Details = sMessageDetails & vbNewLine & vbNewLine & sDetails,
                    .Options = New List(Of KeyValuePair(Of String, String)) From {
                        New KeyValuePair(Of String, String)("1000", _T("")),
                        New KeyValuePair(Of String, String)("2000", _T(""))
                        },
                    .PartType = clUserInteraction.clPart.enInteractionPartType.SelectOptionWithOutCancel}
                Dim oResult = Await oProgress.ShowUserActionAsync(New clUserInteraction() With {
                     .Parts = {oPart},
                    .Style = New clUserInteraction.clStyle() With {.Icon = "warn"}})
                ' A Cancel result still ends the check with False, even though the part is shown
                ' without a cancel option.
                If oResult = System.Windows.Forms.DialogResult.Cancel Then
                    Return False
                End If

                Return oPart.Result = "1000"
            Else
                ' The modal helper returns the numeric value of the chosen option, so 1000 means
                ' the first one.
                Return mdTools.ShowInfo(Nothing, sTitle, sMessage, sMessageDetails, sDetails, {_T(""), _T("")}) = 1000

            End If
        Else
            'Hier fehlen einfache Umbuchungen (Äquivalenzprinzip)
            Dim sTitle = _T("")
            Dim sMessage = _TF("Zur Übertragungs-Art '{0}' sind keine Umbuchungs-Vorschriften hinterlegt!", oTransferType.Description)
            Dim sMessageDetails = _T("")
            Dim sDetails = _TF("Zu folgenden Konten ist keine Umbuchungs-Vorschrift definiert: {0}", String.Join(", ", listAccountsWithoutRule.ToArray))
            Dim iBuchungsdatumIndex As Integer

            ' The order matters: the option keyed n times 1000 maps back to element n minus 1.
            Dim listBuchungdatums As enTransferDate() = {enTransferDate.enOriginalDate, enTransferDate.enContractTransition, enTransferDate.enResultTransition, enTransferDate.enReturnTransition, enTransferDate.enEndOfMonth, enTransferDate.enEndOfYear}
            Dim listOptionsKeyValue As New List(Of KeyValuePair(Of String, String))
            Dim listOptions As New List(Of String)
            Dim i = 1

            For Each Datum As enTransferDate In listBuchungdatums
                Dim iIndex = i * 1000
                ' Each option is keyed by its position times 1000, so the six dates get 1000 to
                ' 6000. The same pairs go into listOptions as "text|value" strings for the modal
                ' helper.
                listOptions.Add(_TF("Umbuchen {0}", GetDescription(Datum)) & "|" & i * 1000)
                listOptionsKeyValue.Add(New KeyValuePair(Of String, String)(MakeText(i * 1000), _TF("Umbuchen {0}", GetDescription(Datum))))
                i += 1
            Next

            ' After the loop i is 7, so this closing option gets the key 7000.
            listOptions.Add(_T("") & "|" & i * 1000)
            listOptionsKeyValue.Add(New KeyValuePair(Of String, String)(MakeText(i * 1000), _T("")))

            If oProgress IsNot Nothing Then
                Dim oPart As New clUserInteraction.clPart("missing_rules") With {.Title = sTitle,
                    .Message = sMessage,
                    .Details = sMessageDetails & vbNewLine & vbNewLine & sDetails,
                    .Options = listOptionsKeyValue,
                    .PartType = clUserInteraction.clPart.enInteractionPartType.SelectOptionWithOutCancel}
                Dim oResult = Await oProgress.ShowUserActionAsync(New clUserInteraction With {
                    .Parts = {oPart},
                    .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

                If oResult = System.Windows.Forms.DialogResult.Cancel Then
                    Return False
                End If

                ' Example: picking 3000 gives 3 minus 1, index 2, which is enResultTransition. The
                ' closing 7000 gives index 6.
                iBuchungsdatumIndex = (MakeInt(oPart.Result) \ 1000) - 1
            Else
                iBuchungsdatumIndex = (mdTools.ShowInfo(Nothing, sTitle, sMessage, sMessageDetails, sDetails, listOptions.ToArray) \ 1000) - 1
            End If

            ' Index 6 comes only from the closing option and ends the check with False before any
            ' rule is built.
            If iBuchungsdatumIndex >= listBuchungdatums.Length Then
                Return False
            End If

            ' The contra account is taken from the owner's record via field 24802. Zero means none
            ' is stored, and the user is then asked to pick one.
            Dim iCredit As Integer = MakeInt(clDataEngine.GetDom(oDataBlock, "24802", enDOMFunction.DOMFirst, "24000," & sOwner))

            If iCredit = 0 Then
                Dim sKontofuehrungIdStep = ""
                Dim sListTitle As String = _T("")
                Dim sListMessage As String = _T("")
                If oProgress IsNot Nothing Then
                    ' The list part offers entries from list 61, and its result is parsed as the
                    ' account number.
                    Dim oPart As New clUserInteraction.clPart("missing_rules") With {.Title = sListTitle,
                    .Message = sListMessage,
                    .List = "list,61000,61001",
                    .PartType = clUserInteraction.clPart.enInteractionPartType.ListOption}
                    Dim oResult = Await oProgress.ShowUserActionAsync(New clUserInteraction With {
                    .Parts = {oPart},
                    .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

                    If oResult = System.Windows.Forms.DialogResult.Cancel Then
                        Return False
                    End If

                    iCredit = MakeInt(oPart.Result)
                Else
                    Dim oComboBox As New frmComboBoxBox(oDataBlock)
                    ' The fallback combo box reuses the outer title and message, and its pick is
                    ' read from sKontofuehrungIdStep once Ask returns True.
                    If oComboBox.Ask(sTitle, sMessage, "list,61", "", sKontofuehrungIdStep, frmComboBoxBox.enComboBoxData.enIsTag, Nothing, frmComboBoxBox.enStyle.enCombo, True, "") Then
                        iCredit = MakeInt(sKontofuehrungIdStep)
                    End If
                End If
            End If
            ' If no contra account was stored or picked, no rules are built and the transfer is
            ' refused.
            If iCredit = 0 Then
                Return False
            End If

            For Each sAccount As String In listAccountsWithoutRule
                ' The contra account itself is skipped so that no rule books an account against
                ' itself.
                If sAccount = iCredit.ToString Then
                    Continue For
                End If
                Dim oRule As New clFondsTransactionRule(oDataBlock)
                oRule.TransferType = oTransferType.Key
                ' The chosen date sets both the document date and the value date of the rule.
                oRule.TransferBeleg = listBuchungdatums(iBuchungsdatumIndex)
                oRule.TransferValuta = listBuchungdatums(iBuchungsdatumIndex)
                oRule.Account = MakeInt(sAccount)
                oRule.ContraAccount = iCredit
                oRule.Owner = sOwner
                ' Each prepared rule goes to GetTransRule together with the transfer type key,
                ' account and owner.
                GetTransRule(oDataBlock, oTransferType.Key, oRule.Account, sOwner, oRule)
            Next


        End If

        ' This point is reached when the rebooking branch has handed every uncovered account to
        ' GetTransRule.
        Return True
    End Function

#End Region

End Class
