''' <summary>
''' Shared helpers for the address entry form. They create a new person address through a
''' quick-entry dialog, and they warn about duplicate search names or duplicate addresses through
''' database queries. They verify and autocomplete street, ZIP and city through the geocoding
''' service, writing the coordinates into the form's geo text boxes, and they recompute the address
''' block and letter salutation in background tasks. They also change an e-mail address while
''' keeping the matching web logins in step, and run a money-laundering list check whose results are
''' written into the address row. ChangeMail delegates to ChangeMailAddress and then saves, and the
''' form overload of MoneyLaunderingCheck checks or gathers control data before calling the row
''' overload.
''' </summary>
Public Class clAddressTools
    Public Shared Function CreateNewAddressRow(oDataBlock As clDataBlock, bFillAddNewForm As Boolean) As clRowData
        Dim oRowHome As clRowData = clAddress.GetNewAddressRow(oDataBlock, clAddress.enAddressArt.enPerson, True)

        If bFillAddNewForm Then
            ' Copies the field values of the AD row already in oDataBlock into the new row, so the
            ' dialog opens with the caller's current address data instead of empty fields.
            oRowHome.SetFieldData(oDataBlock.Rows(xTbl.AD.Table).ToFieldDataArray)
        End If

        ' The dialog is bound to this clone, whose AD slot is replaced by the new row on the next
        ' line; the AD row of oDataBlock itself is not put into the dialog.
        Dim oDataBlockTemp = oDataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False)
        oDataBlockTemp.Rows(xTbl.AD.Table) = oRowHome

        Dim oFrm As New frmCustomFormDialog(oDataBlockTemp, "Address_SingleAddressQuick", _T("Neuen Adressdatensatz erstellen", Nothing), "", True, False, Nothing, False, False)
        ' ShowAndFill fills the dialog's controls from the row named by oRowHome.Identifier; only
        ' OK returns a row, and any other result returns Nothing.
        If oFrm.ShowAndFill(oRowHome.Identifier, True, Nothing, Nothing) = DialogResult.OK Then
            ' Control values are gathered and saved only while the row still has the
            ' prepared-for-adding status; in any other status the row is returned as it is,
            ' without gathering or saving.
            If oRowHome.Status = clRowData.enRowStatus.enPreparedForAdding Then
                ' The "B0" argument selects which controls' values are gathered into the clone;
                ' they must be gathered before Save or the typed entries would not reach the
                ' stored row.
                oDataBlockTemp.GatherControlDataForUpdate(oFrm.Controls, "B0", False, False, False, Nothing)
                oRowHome.Save(oDataBlockTemp, Nothing, Nothing)
            End If

            Return oRowHome
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Validator callback that leaves oResult at OK, or downgrades it to a warning when another
    ''' address row already holds the same B0890 value.
    ''' </summary>
    Public Shared Sub ValidateSearchName(oDataBlock As clDataBlock,
                                         oResult As clControlValidatorResult,
                                         bEnableValidation As Boolean,
                                         strKey As String,
                                         strSearchName As String)
        ' OK is set first, so an empty search name or disabled validation returns success without
        ' running any query.
        oResult.Result = clControlValidatorResult.enValidationResult.enOK

        If mdTools.IsEmpty(strSearchName) Then Return
        If bEnableValidation = False Then Return

        Dim oQuery As New clSQLQueryNew(xTbl.AD.Table, enSqlFlags.None)
        oQuery.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField("COUNT(DISTINCT AD_ID)", "AD_COUNT"))
        oQuery.Where.AddSimplePart("B0890", strSearchName)
        ' Excluding strKey on B0000 keeps the record being edited from matching itself, so keeping
        ' an unchanged value does not raise the warning.
        oQuery.Where.AddSimplePart("B0000", strKey, mdPublicEnums.enClause_Operator.Clause_NotEqual)

        Dim intCount As Integer
        ' The query returns one COUNT(DISTINCT AD_ID) value, which MakeInt turns into a number;
        ' any count above zero gives enWarn with the message, not an error result.
        intCount = mdTypes.MakeInt(oDataBlock.DataEngine.GetValueFromQuery(oQuery.GetSQL, False, Nothing, True))
        If intCount > 0 Then
            oResult.Result = clControlValidatorResult.enValidationResult.enWarn
            oResult.Message = _T("Suchname existiert bereits bei einem anderen Datensatz", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sends street, ZIP, city and country as one query string to the geocoding service. On an
    ''' answer with status 200 it stores the query and the coordinates, then offers to take over the
    ''' street, ZIP or city values that differ. Otherwise it only reports a full, partial or failed
    ''' verification.
    ''' </summary>
    Public Shared Sub CheckAddress(oForm As mdGlobals.clFormWrapper, strCountry As String, txtStreet As ucCustomFormTextBox, txtZIP As ucCustomFormTextBox, txtCity As ucCustomFormTextBox, txtGeoQuery As ucCustomFormTextBox, txtGeoLat As ucCustomFormTextBox, txtGeoLong As ucCustomFormTextBox)
        Dim strQuery As String
        ' Example: street "Main 1", ZIP "12345", city "Town" and country "DE" give "Main 1,  12345
        ' Town, DE", with two spaces after the first comma; this same string appears in the
        ' messages and in txtGeoQuery.
        strQuery = txtStreet.Text & ",  " & txtZIP.Text & " " & txtCity.Text & ", " & strCountry
        Dim oAnswer As mdEService.clGeoCodeAnswer = mdEService.GetGeoCoding(strQuery)
        ' Only status 200 counts as found; any other status jumps to the not-found message at the
        ' end and leaves every text box unchanged.
        If oAnswer.Status = 200 Then
            Dim strMsg As String = ""
            ' A field is listed only when the answer holds a value for it, so an empty part of the
            ' answer never proposes clearing what the user typed.
            If txtStreet.Text <> oAnswer.Street AndAlso mdTools.IsNotEmpty(oAnswer.Street) Then
                strMsg = strMsg & vbNewLine & "Strasse: " & oAnswer.Street
            End If
            If txtZIP.Text <> oAnswer.Zip AndAlso mdTools.IsNotEmpty(oAnswer.Zip) Then
                strMsg = strMsg & vbNewLine & "PLZ: " & oAnswer.Zip
            End If
            If txtCity.Text <> oAnswer.Town AndAlso mdTools.IsNotEmpty(oAnswer.Town) Then
                strMsg = strMsg & vbNewLine & "Ort: " & oAnswer.Town
            End If
            ' The query text and the coordinates are written on every 200 answer, before the user
            ' is asked and regardless of the choice made.
            txtGeoQuery.Text = strQuery
            txtGeoLat.Data = oAnswer.Latitude
            txtGeoLong.Data = oAnswer.Longitude

            If mdTools.IsNotEmpty(strMsg) Then
                ' Only a result of 1000 applies the proposal; then every non-empty part of the
                ' answer is copied, including parts that already matched.
                If mdTools.ShowInfo(oForm,
                                    _T("Verifikation der Adresse", Nothing),
                                    _TF("Folgende Änderungen übernehmen? {0}", strMsg),
                                    _TF("Gefundene Adresse:" & vbNewLine & "{0}", oAnswer.FullAddress),
                                    Nothing,
                                    New String() {_T("Ja", Nothing), _T("Nein", Nothing)},
                                    garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                    False, -1, -1) = 1000 Then
                    If mdTools.IsNotEmpty(oAnswer.Street) Then
                        txtStreet.Text = oAnswer.Street
                    End If
                    If mdTools.IsNotEmpty(oAnswer.Zip) Then
                        txtZIP.Text = oAnswer.Zip
                    End If
                    If mdTools.IsNotEmpty(oAnswer.Town) Then
                        txtCity.Text = oAnswer.Town
                    End If
                End If
            Else
                ' Reached when nothing differs. If the town came back but the street or the ZIP
                ' did not, a partial verification is reported; an answer without a town, like a
                ' complete one, reports the address as verified.
                If mdTools.IsNotEmpty(oAnswer.Town) AndAlso (Not mdTools.IsNotEmpty(oAnswer.Street) OrElse Not mdTools.IsNotEmpty(oAnswer.Zip)) Then
                    mdTools.ShowInfo(oForm,
                                     _T("Verifikation der Adresse", Nothing),
                                     _T("Adresse verifiziert", Nothing),
                                     Nothing,
                                     _TF("Zur Adresse {0} konnte der Ort erfolgreich verifiziert werden. Die PLZ oder Straße wurde jedoch nicht gefunden.", strQuery),
                                     Nothing,
                                     garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                     False, -1, -1)
                Else
                    mdTools.ShowInfo(oForm,
                                     _T("Verifikation der Adresse", Nothing),
                                     _T("Adresse verifiziert", Nothing),
                                     Nothing,
                                     _TF("Die Adresse {0} wurde erfolgreich verifiziert.", strQuery),
                                     Nothing,
                                     garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                     False, -1, -1)
                End If
            End If
        Else
            mdTools.ShowInfo(oForm,
                             _T("Verifikation der Adresse", Nothing),
                             _T("Adresse verifiziert", Nothing),
                             Nothing,
                             _TF("Die Adresse {0} wurde nicht gefunden.", strQuery),
                             Nothing,
                             garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                             False, -1, -1)
        End If

    End Sub

    ''' <summary>
    ''' Lists existing addresses with the same ZIP and AD_Typ below 50 that also match each
    ''' non-empty name part, and shows them in an information dialog. It returns at once when the
    ''' last name, first name and company are all empty.
    ''' </summary>
    Public Shared Sub CheckDuplicate(oForm As mdGlobals.clFormWrapper, oDataBlock As clDataBlock, strZIP As String, strCompanyName As String, strLastName As String, strFirstName As String)
        If String.IsNullOrEmpty(strLastName) AndAlso String.IsNullOrEmpty(strFirstName) AndAlso String.IsNullOrEmpty(strCompanyName) Then Return

        Dim oDataEngine As clDataEngine
        Dim strSQL As String
        oDataEngine = oDataBlock.DataEngine
        ' Single quotes in each value are doubled before the value goes into the SQL text. Name
        ' conditions are added only for non-empty parts, so a call with only a last name filters
        ' on ZIP, type and last name. The ZIP condition is always present, even for an empty ZIP.
        strSQL = "SELECT AD_ID, AD_Suchname, AD_PLZ, AD_Wohnort" & vbNewLine & "FROM Agentur_AD_Adressen" & vbNewLine & "WHERE AD_PLZ = '" & Replace(strZIP, "'", "''") & "' AND AD_Typ < 50 " & If(mdTools.IsNotEmpty(strLastName), vbNewLine & "AND AD_Nachname = '" & Replace(strLastName, "'", "''") & "'", "") & If(mdTools.IsNotEmpty(strFirstName), vbNewLine & "AND AD_Vorname = '" & Replace(strFirstName, "'", "''") & "'", "") & If(mdTools.IsNotEmpty(strCompanyName), vbNewLine & "AND AD_Firma = '" & Replace(strCompanyName, "'", "''") & "'", "")
        Dim oRS As Object(,)
        Dim bEOF As Boolean

        ' The dialog is built only when a non-Nothing array comes back; otherwise the method ends
        ' silently.
        oRS = oDataEngine.GetListFromQuery(strSQL, False, bEOF, Nothing, True, -1)
        If oRS IsNot Nothing Then
            Dim strText As String
            strText = _T("Doppelter Adressdatensatz:" & vbNewLine, Nothing)
            ' LBound and UBound read the first dimension, the rows. Columns 0 to 3 follow the
            ' SELECT order AD_ID, AD_Suchname, AD_PLZ, AD_Wohnort, giving one line per match such
            ' as "17 - Name, 12345 Town".
            For i As Integer = LBound(oRS) To UBound(oRS)
                strText = strText & mdTypes.MakeText(oRS(i, 0)) & " - " & mdTypes.MakeText(oRS(i, 1)) & ", " & mdTypes.MakeText(oRS(i, 2)) & " " & mdTypes.MakeText(oRS(i, 3)) & vbNewLine
            Next
            mdTools.ShowInfo(oForm,
                             _T("Doppelter Adressdatensatz gefunden", Nothing),
                             _T("Hinweis auf doppelte Adresse gefunden", Nothing),
                             strText,
                             Nothing,
                             Nothing,
                             garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                             False, -1, -1)
        End If

    End Sub

    ''' <summary>
    ''' Builds a detached AD row from the given field values and refreshes the address block and the
    ''' letter salutation boxes in two background tasks, both working from the same row and key.
    ''' </summary>
    Public Shared Sub UpdateAddressField(oDataBlock As clDataBlock, colFieldsData As List(Of clRowData.clFieldData),
                                         strAddressKey As String,
                                         txtAddressField As ucCustomFormTextBox,
                                         txtLetterSalutation As ucCustomFormTextBox)
        Dim oRow As New clRowData
        ' The row is given the full AD field list and the ready status before the given values are
        ' set into it one by one.
        oRow.Fields.AddRange(xTbl.AD.Table.Fields)

        oRow.Status = clRowData.enRowStatus.enReady
        For Each oFieldData As clRowData.clFieldData In colFieldsData
            oRow.SetFieldData(oFieldData)
        Next

        ' Each task gets its target box, a function producing the text, and the numbers 100 or
        ' 250. Both lambdas capture the same oRow, so changing that row after this call would
        ' affect text still being computed.
        StartBackgroundUpdateTask(
            txtAddressField,
            Function()
                Return clAddress.GetAddressForRow(oDataBlock, oRow, "AD_Anschrift", strAddressKey, -2, -1)
            End Function,
            100)
        StartBackgroundUpdateTask(
            txtLetterSalutation,
            Function()
                Return clAddress.GetAddressForRow(oDataBlock, oRow, "AD_Briefanrede", strAddressKey, -2, -1)
            End Function,
            250)
    End Sub

    ''' <summary>
    ''' Entry point for the change-mail action. An existing record with unsaved edits is refused
    ''' with a hint listing the changed fields. Otherwise ChangeMailAddress asks for the new
    ''' address, and on success an existing record is saved at once.
    ''' </summary>
    Public Shared Sub ChangeMail(oForm As ucCustomForm,
                                 strTableID As String,
                                 ByRef strMailAddress As String)
        Dim strAdditional As String
        If oForm.IsDirty AndAlso oForm.IsNewRecord = False Then
            strAdditional = ""
            ' Collects the controls' current values so that each can be compared with the value
            ' still held in the data block.
            Dim colGathered As List(Of clRowData.clFieldData) = clDataBlock.GatherControlDataForUpdate(oForm.Controls, oForm.DataBlock, True, Nothing)

            ' Alle geänderten Felder merken
            Dim colChanged As New List(Of clRowData.clFieldData)
            For Each oField As clRowData.clFieldData In colGathered
                ' A Nothing value counts as changed only when the stored value is not Nothing; any
                ' other value is compared with the stored one through Equals.
                If oField.Value Is Nothing Then
                    If oForm.DataBlock(oField.FieldID).Value IsNot Nothing Then
                        colChanged.Add(oField)
                    End If
                Else
                    If oField.Value.Equals(oForm.DataBlock(oField.Field).Value) = False Then
                        colChanged.Add(oField)
                    End If
                End If
            Next

            ' Info-Text erzeugen
            Dim strChangedInfo As String = mdTools.ChangedDataInformation(oForm.DataBlock, colChanged)
            If mdTools.IsNotEmpty(strChangedInfo) Then
                strAdditional = Chr(13) & Chr(10) & _T("Es wurden folgende Felder geändert", Nothing) & Chr(13) & Chr(10) & strChangedInfo
            End If

            ' Only a hint is shown here: strMailAddress stays unchanged and nothing is saved, so
            ' the user must save or discard the other edits first.
            mdTools.ShowHint(mdGlobals._T("Die Änderung der E-Mail-Adresse ist ein einmaliger Vorgang. Die Änderung darf nicht mit anderen Datenänderungen zusammen durchgeführt werden." & strAdditional, Nothing))

        Else
            ' For a new record the save is skipped, and the new address reaches the caller only
            ' through the ByRef strMailAddress.
            If clAddressTools.ChangeMailAddress(oForm.DataBlock, oForm.FillBase, strTableID, strMailAddress) Then
                If oForm.IsNewRecord = False Then
                    ' Speichern, um die E-Mail-Adresse zu ändern
                    If oForm.DataExplorer IsNot Nothing Then
                        ' With a data explorer present the save targets its selected item; without
                        ' one it uses the form's FillBase.
                        oForm.InvokeSave(oForm.DataExplorer.SelectedItem(), Nothing)
                    Else
                        oForm.InvokeSave(oForm.FillBase, Nothing)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Asks for a new address and returns True with strMailAddress replaced when the change may go
    ''' ahead. It returns False when the address is unchanged, cancelled, invalid or already used as
    ''' a login elsewhere. Web logins that use the old mail can be updated and saved along the way.
    ''' </summary>
    Public Shared Function ChangeMailAddress(oDataBlock As clDataBlock,
                                             riCurrentAddress As clRowIdentifier,
                                             strMailTargetTable As String,
                                             ByRef strMailAddress As String) As Boolean
        Dim bReturn As Boolean
        Dim oQuery As New clSQLQueryNew(xTbl.WL.Table, enSqlFlags.None)
        ' Loads the WL rows whose 45804 field equals the current mail and whose 456B0 field equals
        ' this address's key; how many there are decides which prompts follow.
        oQuery.Where.AddSimplePart("45804", strMailAddress)
        oQuery.Where.AddSimplePart("456B0", riCurrentAddress.Key)
        Dim colWebLogins As List(Of clRowData) = oQuery.GetRowDataList(oDataBlock)

        ' The input box edits strNewMail; strMailAddress is assigned only in the accepting
        ' branches below, so a cancelled input returns False with the old value kept.
        Dim strNewMail As String = mdTypes.MakeText(strMailAddress.Clone())
        If mdTools.TextInputBox(_T("Email-Adresse ändern", Nothing), _T("Bitte geben Sie die neue E-Mail-Adresse ein:", Nothing), strNewMail, Nothing, Nothing) = DialogResult.OK Then
            ' Whatever form is active after the input box closes becomes the owner of the
            ' follow-up dialogs.
            Dim oDialogParent As Form = Form.ActiveForm

            ' prüfen, ob sich die Adressen unterscheiden
            If EqualsCI(strNewMail, strMailAddress) Then
                ' The check ignores case, so changing only the letter case counts as no change and
                ' returns False.
                bReturn = False
            Else
                If String.IsNullOrEmpty(strNewMail) Then
                    ' Clearing the mail needs confirmation only when logins still use the old
                    ' address; 1000 is the Ja option and anything else keeps the old address.
                    If colWebLogins.Count > 0 Then
                        If mdTools.ShowInfo(oDialogParent,
                               _T("Achtung!", Nothing),
                               _TF("Achtung die E-Mail-Adresse {0} wird noch als Loginname im Portal verwendet. Soll die E-Mail wirklich auf ""leer"" gesetzt werden?", strMailAddress),
                               _T("Die E-Mail-Adresse wird von einem bestehenden WebLogin verwendet.", Nothing),
                               Nothing,
                               New String() {_Option("Ja", 1000), _Option("Abbrechen", 2000)},
                               garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                               False, -1, -1) = 1000 Then
                            bReturn = True
                            strMailAddress = strNewMail
                        Else
                            bReturn = False
                        End If
                    Else
                        strMailAddress = strNewMail
                        bReturn = True
                    End If
                ElseIf Not mdEMail.IsValidEMailAddress(strNewMail) Then
                    ' An invalid address only shows a hint, and the method returns False, the
                    ' default value of bReturn.
                    mdTools.ShowHint(_TF("Die E-Mail-Adresse {0} ist nicht gültig", strNewMail))
                ElseIf mdTools.IsEmpty(strMailAddress) AndAlso clWebLogin.IsUniqueLoginName(oDataBlock, strNewMail, strMailTargetTable, Nothing, riCurrentAddress) Then
                    strMailAddress = strNewMail
                    bReturn = True
                ElseIf Not clWebLogin.IsUniqueLoginName(oDataBlock, strNewMail, strMailTargetTable, Nothing, riCurrentAddress) Then
                    bReturn = False
                    mdTools.ShowHint(_TF("Die E-Mail-Adresse {0} darf hier nicht gesetzt werden, da die Mailadresse schon für einen WebLogin verwendet wird.", strNewMail))
                ElseIf colWebLogins.Count = 0 Then
                    strMailAddress = strNewMail
                    bReturn = True
                Else
                    Dim intSuggestion As Integer
                    ' One login gets the singular wording and several get their count in the text;
                    ' both dialogs offer 1000 Ja, 2000 Nein and 3000 Abbrechen.
                    If colWebLogins.Count = 1 Then
                        intSuggestion = mdTools.ShowInfo(oDialogParent,
                                           _T("Achtung!", Nothing),
                                           _TF("Die Mailadresse {0} wird bei einem WebLogin-Datensatz als Anmeldename verwendet" & vbNewLine & "Soll der Anmeldename auch auf {1} geändert werden ?", strMailAddress, strNewMail),
                                           Nothing,
                                           Nothing,
                                           New String() {_Option("Ja", 1000), _Option("Nein", 2000), _Option("Abbrechen", 3000)},
                                           garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                           False, -1, -1)
                    Else
                        intSuggestion = mdTools.ShowInfo(oDialogParent,
                                         _T("Achtung!", Nothing),
                                         _TF("Die Mailadresse {0} wird bei {1} WebLogin-Datensätzen als Anmeldename verwendet" & vbNewLine & "Soll der Anmeldename auch auf {2} geändert werden ?", strMailAddress, colWebLogins.Count, strNewMail),
                                         Nothing,
                                         Nothing,
                                         New String() {_Option("Ja", 1000), _Option("Nein", 2000), _Option("Abbrechen", 3000)},
                                         garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                         False, -1, -1)
                    End If
                    If intSuggestion = 1000 Then
                        For Each oLogin As clRowData In colWebLogins
                            ' 45804 is always set to the new mail; 45802 is changed only when the
                            ' row has that field and it equals the old mail, ignoring case. Each
                            ' login is saved here, independently of the address record.
                            oLogin.SetFieldData("45804", strNewMail, False)
                            If oLogin.ContainsField("45802") Then
                                If EqualsCI(oLogin.FieldData("45802", Nothing).ValueString, strMailAddress) Then
                                    oLogin.SetFieldData("45802", strNewMail, False)
                                End If
                            End If
                            oLogin.Save(oDataBlock, Nothing, Nothing)
                        Next
                        ' strMailAddress is replaced only after the loop, because the 45802
                        ' comparison above still needs the old address.
                        strMailAddress = strNewMail
                        bReturn = True
                    ElseIf intSuggestion = 2000 Then
                        ' ändern
                        strMailAddress = strNewMail
                        ' Nein changes only the address and leaves the logins with the old mail.
                        bReturn = True

                    Else
                        ' Abbrechen, or any other dialog result, keeps the old address and returns
                        ' False.
                        bReturn = False
                        ' Abbrechen
                    End If
                End If
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' When the street box holds comma-separated free text and the city is still empty, it geocodes
    ''' that text and splits it into street, ZIP, city and country, also filling whichever geo boxes
    ''' were passed. In every other case it does nothing.
    ''' </summary>
    Public Shared Sub AutocompleteAddress(
            oDataBlock As clDataBlock,
            cboCountry As ucCustomFormComboBox,
            txtZIP As ucCustomFormTextBox,
            txtCity As ucCustomFormTextBox,
            txtStreet As ucCustomFormTextBox,
            Optional txtGeoQuery As ucCustomFormTextBox = Nothing,
            Optional txtGeoLat As ucCustomFormTextBox = Nothing,
            Optional txtGeoLong As ucCustomFormTextBox = Nothing
        )
        ' Example: the street "Main 1, 12345 Town" with an empty city triggers the lookup, while
        ' "Main 1" without a comma, or a city already filled, does not.
        If txtStreet.IsEmpty = False AndAlso txtStreet.Text.Contains(",") AndAlso txtCity.IsEmpty Then
            ' The progress display lives as long as the Using block, so it also ends on the early
            ' Exit Sub for a non-200 status.
            Using frmIndeterminatedProgress.ShowProgress(txtStreet)
                Dim oAnswer As mdEService.clGeoCodeAnswer = mdEService.GetGeoCoding(txtStreet.Text)
                If oAnswer.Status <> 200 Then
                    Exit Sub
                End If

                If txtGeoQuery IsNot Nothing Then
                    ' The stored query is the street text as typed, taken before the street is
                    ' overwritten below.
                    txtGeoQuery.Text = txtStreet.Text
                End If
                If txtGeoLat IsNot Nothing Then
                    txtGeoLat.Data = oAnswer.Latitude
                End If
                If txtGeoLong IsNot Nothing Then
                    txtGeoLong.Data = oAnswer.Longitude
                End If

                If mdTools.IsNotEmpty(oAnswer.Street) Then
                    txtStreet.Text = oAnswer.Street
                End If
                ' ZIP and city are overwritten even by empty answer values, while the street keeps
                ' the typed text when the answer has none.
                txtZIP.Text = oAnswer.Zip
                txtCity.Text = oAnswer.Town
                If mdTools.IsEmpty(oAnswer.Country) Then
                    ' Without a country key, a DOM lookup on 08000 with the criterion "08801,"
                    ' plus the country name supplies one, and that result is then used as the
                    ' combo box key.
                    oAnswer.Country = mdTypes.MakeText(clDataEngine.GetDom_int(oDataBlock, "08000", enDOMFunction.DOMFirst, Nothing, "08801," & oAnswer.CountryName, Nothing, False))
                End If

                cboCountry.SelectedKey = oAnswer.Country
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Inside a wizard, the control values are gathered into the block, checked without saving and
    ''' written back to the controls. Elsewhere the check is refused while the explorer has unsaved
    ''' changes; otherwise the row is checked and saved, and the explorer item is reselected.
    ''' </summary>
    Public Shared Sub MoneyLaunderingCheck(oForm As ucCustomForm, oDataBlock As clDataBlock)
        If TypeOf oForm.ParentForm Is frmWizard Then
            Using mdHourglass.SetHourglass(Nothing)
                Dim oRow As clRowData = oDataBlock.GetRow(xTbl.AD.Table, False)

                ' The gather runs before the check so that it works with the wizard's current
                ' entries, and FillControls afterwards puts the check's results back into the
                ' controls.
                oDataBlock.GatherControlDataForUpdate(oForm.Controls, "B0", False, False, False, Nothing)
                MoneyLaunderingCheck(oDataBlock, oRow, False)

                oDataBlock.FillControls(oForm.Controls, clDataBlock.enFillMode.enFillAll, oRow.Identifier)
            End Using
        Else
            ' The row overload saves the address here, so unsaved explorer changes must be stored
            ' first or they would be mixed into this save.
            If oForm.DataExplorer.Dirty Then
                mdTools.ShowInfo(_T("Bitte zuerst alle vorhanden Datenänderungen zwischenspeichern", Nothing), _T("Datensatz wurde seit dem letzten Speichern geändert.", Nothing))
            Else

                MoneyLaunderingCheck(oDataBlock, oDataBlock.GetRow(xTbl.AD.Table, False), True)

                oForm.DataExplorer.ReselectItem(True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Queries the money-laundering lists with B0805, B0804, B0870, the date B0833, the row key and
    ''' B0403. With no hits it records a no-hit result; with hits the user picks one in
    ''' frmPepSelection and its values are copied into the row. The row is saved only when
    ''' bSaveChanges is True.
    ''' </summary>
    Public Shared Sub MoneyLaunderingCheck(oDataBlock As clDataBlock, oAddress As clRowData, Optional bSaveChanges As Boolean = True)
        Dim oQueryResult As clMoneyLaundering.clQueryListResult _
            = clMoneyLaundering.QueryList(
                oDataBlock,
                oAddress.FieldData("B0805", Nothing).ValueString,
                oAddress.FieldData("B0804", Nothing).ValueString,
                oAddress.FieldData("B0870", Nothing).ValueString,
                oAddress.FieldData("B0833", Nothing).ValueDateNullable,
                oAddress.Key,
                oAddress.FieldData("B0403", Nothing).ValueString,
                Nothing,
                True,
                Nothing)

        If clMoneyLaundering.WorldCheckOneAvailable() Then
            ' The case ID returned by the query is written back to B0403 only when
            ' WorldCheckOneAvailable reports True.
            oAddress.SetFieldData("B0403", oQueryResult.CaseSystemID, False)
        End If

        If oQueryResult.colResult.Count = 0 Then
            ' Without hits, a row whose B0859 is empty is reset to "keine" with today's date in
            ' B0858, and B0859, B0840, B0404 and B0850 are cleared.
            If mdTools.IsEmpty(oAddress.FieldData("B0859", Nothing).ValueString) Then
                ' Felder leer setzen
                oAddress.SetFieldData("B0839", "keine", False)
                oAddress.SetFieldData("B0859", Nothing, False)
                oAddress.SetFieldData("B0858", Date.Today, False)
                oAddress.SetFieldData("B0840", Nothing, False)
                oAddress.SetFieldData("B0404", Nothing, False)
                oAddress.SetFieldData("B0850", Nothing, False)
            End If
            ' Only when B0839 is "keine" or "unbekannt" and B0859 reads as negative is the first
            ' message shown and the same reset applied. Any other state keeps its values and gets
            ' the EU embargo message.
            If (oAddress.FieldData("B0839", Nothing).ValueString.Equals("keine") OrElse oAddress.FieldData("B0839", Nothing).ValueString.Equals("unbekannt")) AndAlso oAddress.FieldData("B0859", Nothing).ValueInteger < 0 Then
                mdTools.ShowInfo(_T("Verifikation gegen Bilder", Nothing), _T("Adresse verifiziert: keine Auffälligkeiten bekannt, kein Treffer.", Nothing))
                ' Felder leer setzen
                oAddress.SetFieldData("B0839", "keine", False)
                oAddress.SetFieldData("B0859", Nothing, False)
                oAddress.SetFieldData("B0858", Date.Today, False)
                oAddress.SetFieldData("B0840", Nothing, False)
                oAddress.SetFieldData("B0404", Nothing, False)
                oAddress.SetFieldData("B0850", Nothing, False)
            Else
                mdTools.ShowInfo(_T("Verifikation gegen Embargolisten der Europäischen Union", Nothing), _T("Adresse verifiziert: keine Auffälligkeiten bekannt, kein Treffer.", Nothing))
            End If

        Else
            'Query Results Dialog
            Dim oDialog As New frmPepSelection(oQueryResult.colResult, oDataBlock)
            ' A Nothing result from the dialog leaves the row's fields as they were, though the
            ' row may still be saved below.
            Dim oResult As frmPepSelection.clPepResult = oDialog.RunDialog(Date.Today)
            If oResult IsNot Nothing Then
                oAddress.SetFieldData("B0859", oResult.PepProgram, False)
                oAddress.SetFieldData("B0839", oResult.Pep, False)
                ' A GwgSorgfalt of 0 clears B0850 instead of storing 0.
                If oResult.GwgSorgfalt = 0 Then
                    oAddress.SetFieldData("B0850", Nothing, False)
                Else
                    oAddress.SetFieldData("B0850", oResult.GwgSorgfalt, False)
                End If
                oAddress.SetFieldData("B0858", oResult.PepChecked, False)
                oAddress.SetFieldData("B0840", oResult.PepFunktion, False)
                oAddress.SetFieldData("B0404", oResult.PepEntityID, False)
            End If
        End If
        If bSaveChanges Then
            oAddress.Save(oDataBlock, Nothing, Nothing)
        End If
    End Sub

    Public Shared Sub EnableAddressFieldCopy(frmDiffAddress As ucCustomFormGroupBox, txtAddressField As ucCustomFormTextBox)
        Dim bEnable As Boolean = False

        ' Disablen des AdressFeldes wenn auf readonly Dialog oder Tab
        Dim oCtrl As Control = frmDiffAddress.Parent
        ' Walks up through every ancestor of the group box until Parent is Nothing, so a read-only
        ' pane form or tab at any level counts.
        Do While oCtrl IsNot Nothing
            If TypeOf oCtrl Is frmDataPaneForm Then
                ' bEnable can only ever turn True here, so once a read-only ancestor is found,
                ' higher ancestors cannot reset it.
                bEnable = If(CType(oCtrl, frmDataPaneForm).InitializedReadOnly, True, bEnable)
            End If
            If TypeOf oCtrl Is ucDataPane.ucDataPaneTab Then
                bEnable = If(CType(oCtrl, ucDataPane.ucDataPaneTab).ReadOnly, True, bEnable)
            End If
            oCtrl = oCtrl.Parent
        Loop

        ' A read-only context or an unchecked group box makes the address box enabled but
        ' read-only with ShowCopy on; otherwise only ReadOnly is cleared, and Enabled and ShowCopy
        ' keep their earlier values.
        If bEnable OrElse Not frmDiffAddress.Checked Then
            txtAddressField.Enabled = True
            txtAddressField.ReadOnly = True
            txtAddressField.ShowCopy = True
        Else
            txtAddressField.ReadOnly = False
        End If

    End Sub
End Class
