''' <summary>
''' Holds shared helpers for a receipt form: linking a sender address, creating bank connections and
''' booking-type accounts from an e-invoice, keeping the open-items (OPOS) list and its totals in
''' step with the address, assigning scan numbers, running the scanner import, building a single
''' payment, and adding tags. Each method takes the form controls and the calling form (oMe) as
''' parameters and works on oMe.DataBlock, so the helpers share state only through that DataBlock
''' and the controls. Control passes from AddAdresse and ListOpos_RowAdded to CreateKV and
''' GetOrCreateKonto; CreateKV can also be reached from GetOrCreateKonto. UpdateOpos and
''' EnableAddress derive totals and lock state from the current OPOS rows, so they need to run again
''' whenever those rows or the address change.
''' </summary>
Public Class clReceiptTools
    Public Shared Sub AddAdresse(ByVal arrFilter As String(),
                                 ByVal AdressID As ucSearchBox,
                                 ByVal oMe As mdBaseScripts.BaseCustomForm,
                                 Optional ByRef oInvoice As mimevel.einvoice.Invoice = Nothing,
                                 Optional ByRef oMainForm As ucCustomForm = Nothing)

        ' The last two flags go to the search dialog, whose name says it also offers adding a new
        ' address; arrFilter narrows the search.
        Dim FoundAddress = frmSearch.SearchAddressWithAddNew(oMe.Form.ParentForm, oMe.DataBlock,
                _T("Adresse verknüpfen - Adresse suchen und per Doppelclick auswählen (Platzhalter = *)"),
                arrFilter, False, True)

        ' No address chosen: if a link already exists, the user is asked whether to drop it. The
        ' second button ("Verknüpfung entfernen") returns 2000 and clears the link; if there was
        ' no link, Data is simply set to Nothing.
        If FoundAddress Is Nothing OrElse IsEmpty(FoundAddress.Key) Then
            If AdressID.Data Is Nothing OrElse oMe.ShowInfo(_T("Verknüpfung löschen"),
                                                 _T("Soll die existierende Verknüpfung gelöscht werden?"),
                                                 Nothing, Nothing, _T("Verknüpfung beibehalten"), _T("Verknüpfung entfernen")) = 2000 Then
                ' Soll gelöscht werden
                AdressID.Data = Nothing
            End If
            Return
        End If

        Dim oSeller As New clAddress(oMe.DataBlock, FoundAddress)
        Dim bExists As Boolean = False

        ' An address is refused if it or its parent is the record being edited. When a main form
        ' is given, its record key is checked instead of this form's.
        If oMainForm Is Nothing Then
            bExists = IsOneOf(oMe.Form.FillBase.Key, oSeller.Key, oSeller.ParentID)
        Else
            bExists = IsOneOf(oMainForm.FillBase.Key, oSeller.Key, oSeller.ParentID)
        End If

        If bExists Then
            ShowError(_T("Die gewählte Adresse ist bereits im Datensatz vorhanden. Die Verknüpfung wird nicht übernommen."))
            Return
        End If

        ' The link is stored before the field copy, so later steps such as the payment loop can
        ' read AdressID.
        AdressID.Data = FoundAddress.Key

        ' Copies every field of the chosen address into the form except those in
        ' clAddress.ExcludeFieldsForLinkCopy.
        oMe.Form.SetFieldData(oSeller.Row.ToFieldDataArray.Where(
                                                    Function(f) Not IsOneOf(f.FieldID,
                                                                clAddress.ExcludeFieldsForLinkCopy)).ToArray())

        If oInvoice Is Nothing Then Return

        ' For each invoice payment, counts bank-connection rows that match both this address
        ' (B26B0) and the payment IBAN (B2802); a bank connection is offered only when the IBAN is
        ' not empty and the count is zero.
        For Each oPayment As mimevel.einvoice.Payment In oInvoice.Payments
            Dim bExistsKV As Boolean = MakeInt(oMe.vb.DOM("B2802", enDOMFunction.DOMCount,
                                                        DomCond("B26B0", AdressID.SelectedKey, "B2802", oPayment.Iban))) > 0

            If oPayment.Iban <> "" AndAlso Not bExistsKV Then ' KV zu AD anlegen
                CreateKV(oInvoice, oPayment, AdressID, oMe)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prepares a new bank-connection row from a payment and the invoice, then shows it in an edit
    ''' dialog. It returns Nothing when there is no invoice or the user does not pick the first
    ''' button. Otherwise it returns the row identifier, whether or not the dialog was confirmed or
    ''' saved.
    ''' </summary>
    Public Shared Function CreateKV(ByVal oInvoice As mimevel.einvoice.Invoice, ByVal oPayment As mimevel.einvoice.Payment, ByVal AdressID As ucSearchBox, ByVal oMe As mdBaseScripts.BaseCustomForm) As clRowIdentifier
        If oInvoice Is Nothing Then Return Nothing

        Dim sIBAN As String = oPayment.Iban
        Dim sBIC As String = oPayment.Bic
        Dim sWaehrung As String = oInvoice.Details.Currency

        ' Only the first button ("Neue Kontoverbindung erstellen"), which returns 1000, goes on;
        ' cancelling or closing leaves nothing created.
        If oMe.ShowInfo(_T("Keine Kontoverbindung gefunden"),
                        _T("Es konnte keine bestehende Kontoverbindung, die mit der in der Rechnung angegebenen IBAN übereinstimmt, gefunden werden"),
                        Nothing, Nothing, _T("Neue Kontoverbindung erstellen"), _T("Abbrechen")) <> 1000 Then
            Return Nothing
        End If

        Dim row = clRowData.GetRowForAddNew(oMe.DataBlock, xtbl.KV.Table)
        row.Status = clRowData.enRowStatus.enPreparedForAdding

        row.SetFieldData("B26B0", AdressID.Data)
        row.SetFieldData("B2802", sIBAN)
        row.SetFieldData("B2800", oInvoice.Seller.Name)
        row.SetFieldData("B2801", sBIC)

        ' The country code is taken from the IBAN first, because the BIC lookup and the bank-name
        ' lookup below both need it.
        Dim sLand = clBankAccountTools.GetCountryCodeFromIBAN("", sIBAN)
        row.SetFieldData("B2806", sLand)
        If IsEmpty(sBIC) Then
            sBIC = garveLin.Net.BankTools.AccountChecker(sLand).GetBIC(sIBAN, sLand)
        End If

        ' B2801 is written again because the BIC may have been filled in by the lookup just above.
        row.SetFieldData("B2801", sBIC)

        ' The bank name is first read from stored bank data, matching field 01804 to the BIC and
        ' 01805 to the country. AccountChecker is asked only when that finds nothing and a country
        ' is known.
        Dim sBankname As String = MakeText(oMe.DataBlock.GetDom("01803", enDOMFunction.DOMFirst,
                                                                    "01804," & sBIC & "&01805," & sLand))
        If IsEmpty(sBankname) AndAlso IsNotEmpty(sLand) Then
            sBankname = garveLin.Net.BankTools.AccountChecker(sLand).GetBankName(sBIC)
        End If

        row.SetFieldData("B2803", sBankname)

        ' Currency falls back from the invoice to the form's own B2809 value and then to the
        ' database default for bank accounts.
        If IsEmpty(sWaehrung) Then
            sWaehrung = Coalesce(
                MakeText(oMe.vb.FieldValue("B2809")),
                oMe.vb.Settings().DBProps.BankAccountDefaultCurrency.Value
                )
        End If

        row.SetFieldData("B2809", sWaehrung)
        ' The row is registered in the DataBlock before the dialog opens.
        oMe.DataBlock.Rows(xtbl.KV.Table) = row

        Dim oDialog As New frmCustomFormDialog(oMe.DataBlock, "Adresse_Kontoverbindungen",
                                               _T("Neue Kontoverbingung anlegen"),
                                               "", True, False, SoftwareIconName)

        If oDialog.ShowAndFill(row) = DialogResult.OK Then
            ' The save prompt appears only after OK, only when unsaved changes may not be
            ' discarded silently, and only when the user has save rights. The right code checked
            ' depends on whether central events are used.
            If Not Settings.DBProps.DiscardWithoutQuestion.Value Then
                If RightsManager.CheckRightSaveAllow(If(Settings.DBProps.UseCentralEvents.Value, "72", "7T")) Then
                    If oMe.ShowInfo(_T("Ungespeicherte Anderungen"),
                                    _T("Die Daten sind nicht gespeichert, soll jetzt gespeichert werden?"),
                                    Nothing, Nothing, _T("Ja"), _T("Nein")) = 1000 Then
                        oDialog.Save()
                    End If
                End If
            End If
        End If

        Return row.Identifier
    End Function

    ''' <summary>
    ''' Ermittelt zu einer OpenPayers-Ausgabe oder Einnahme das zugehörige passende Konto aus der Buchungstabelle
    ''' </summary>
    ''' <param name="bOnlyWithTagREorGS">Falls GS/RE nicht im Tag enthalten ist, Kein Konto auslesen, 0 zurückgeben</param>
    ''' <returns>Bestehende lfd. Kontonummer</returns>
    Public Shared Function GetOrCreateKonto(ByVal oInvoice As mimevel.einvoice.Invoice, ByVal bEingehend As Boolean, ByVal Tags As ucCustomFormMultiValueBox, ByVal AdressID As ucSearchBox,
            ByVal oListOpos As ucCustomFormMasterDetail, ByVal strMandator As String, ByVal oMe As mdBaseScripts.BaseCustomForm,
            Optional ByVal bOnlyWithTagREorGS As Boolean = False) As Integer

        ' If any OPOS row already carries an account in field 60661, that account is reused and
        ' nothing else is looked up or created.
        For Each Row In oListOpos.Rows.Values
            If Row.FieldData("60661").ValueInteger > 0 Then Return Row.FieldData("60661").ValueInteger
        Next

        ' The tag list is wrapped in commas so that only whole tags match; for example,
        ' "Rechnung,Gutschrift" becomes ",Rechnung,Gutschrift,". The match ignores case.
        Dim sTags As String = "," & Tags.SelectedValues & ","
        Dim bIsRechnung As Boolean = sTags.ContainsCI(",Rechnung,")
        Dim bIsGutschrift As Boolean = sTags.ContainsCI(",Gutschrift,")

        If bOnlyWithTagREorGS AndAlso Not bIsRechnung AndAlso Not bIsGutschrift Then
            ' Nothing converts to 0 for an Integer return, so callers see "no account".
            Return Nothing

        Else
            ' Incoming receipts are booked as creditor, outgoing ones as debitor.
            Dim iBuchungsart As Integer = If(bEingehend, clFondsTransactionType.enAccountingType.enCreditor, clFondsTransactionType.enAccountingType.enDebitor)
            Dim iKonto As Integer
            Dim sIBAN As String = ""

            ' With no invoice, or no payment that has an IBAN, the account is looked up by owner,
            ' booking type and address only. The bank value then comes from the address's
            ' bank-connection rows.
            If oInvoice Is Nothing OrElse oInvoice.Payments.Find(
                                                                             Function(oPayment As mimevel.einvoice.Payment) IsNotEmpty(oPayment.Iban)) Is Nothing Then

                iKonto = MakeInt(oMe.vb.DOM("61000", enDOMFunction.DOMFirst,
                                      DomCond("61999", oMe.Form.FillBase.Owner,
                                              "61010", "bit" & iBuchungsart.ToString,
                                              "616B0", AdressID.SelectedKey)))

                sIBAN = MakeText(oMe.vb.DOM("B2000", enDOMFunction.DOMFirst,
                                          DomCond("B26B0", AdressID.SelectedKey, "B2808")))

            Else
                ' Takes the B2000 value of the first bank-connection row of this address whose
                ' IBAN matches any invoice payment. That value, not the IBAN itself, is what later
                ' goes into 616B2.
                For Each oPayment As mimevel.einvoice.Payment In oInvoice.Payments
                    sIBAN = MakeText(oMe.vb.DOM("B2000", enDOMFunction.DOMFirst,
                                              DomCond("B26B0", AdressID.SelectedKey, "B2802", oPayment.Iban)))
                    If IsNotEmpty(sIBAN) Then Exit For
                Next

                ' No matching bank connection: one is offered through CreateKV, and its key is
                ' used. If the user declines, any bank connection of the address is used. iKonto
                ' stays 0 on this path.
                If IsEmpty(sIBAN) Then
                    Dim oKV As mimevel.einvoice.Payment = oInvoice.Payments.Find(
                                                                             Function(oPaymentInformation As mimevel.einvoice.Payment) IsNotEmpty(oPaymentInformation.Iban))
                    sIBAN = CreateKV(oInvoice, oKV, AdressID, oMe)?.Key

                    If IsEmpty(sIBAN) Then sIBAN = MakeText(oMe.vb.DOM("B2000", enDOMFunction.DOMFirst,
                                                                     DomCond("B26B0", AdressID.SelectedKey)))
                Else
                    ' An account is searched that also matches the bank value in 616B2.
                    iKonto = MakeInt(oMe.vb.DOM("61000", enDOMFunction.DOMFirst,
                                      DomCond("61999", oMe.Form.FillBase.Owner,
                                              "61010", "bit" & iBuchungsart.ToString,
                                              "616B0", AdressID.SelectedKey, "616B2", sIBAN)))

                    ' If none matches, the first button (1000) takes the account found without the
                    ' bank condition and writes the bank value into it with a direct update. The
                    ' second button leaves iKonto at 0, so a new account is created below.
                    If iKonto = 0 AndAlso oMe.ShowInfo(_T("Kein Buchungstyp gefunden"),
                                    _T("Es konnte kein Buchungstyp mit dieser IBAN gefunden werden"),
                                    Nothing, Nothing, _T("Bestehenden Buchungstyp aktualisieren"), _T("Neuen Buchungstyp anlegen")) = 1000 Then

                        Dim MakeSQL As New clSQLQuery(oMe.DataBlock)

                        iKonto = MakeInt(oMe.vb.DOM("61000", enDOMFunction.DOMFirst,
                                              DomCond("61999", oMe.Form.FillBase.Owner,
                                                      "61010", "bit" & iBuchungsart.ToString,
                                                      "616B0", AdressID.SelectedKey)))

                        MakeSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                        MakeSQL.AddTable(xtbl.BT.Table.TableID)
                        MakeSQL.AddFieldAndValue("616B2", sIBAN)
                        MakeSQL.AddSimpleWhereClause("61000", iKonto)
                        MakeSQL.Execute()
                    End If
                End If
            End If

            ' A creditor receipt tagged only as a credit note (Gutschrift, not Rechnung) lets the
            ' user choose between booking it as creditor or as debitor. Any existing accounts of
            ' both kinds are shown in the message and button titles.
            If iBuchungsart = clFondsTransactionType.enAccountingType.enCreditor AndAlso bIsGutschrift AndAlso Not bIsRechnung Then
                Dim iKonto2 As Integer = MakeInt(oMe.vb.DOM("61000", enDOMFunction.DOMFirst,
                                      DomCond("61999", "selralia",
                                              "61010", "bit" & CStr(MakeInt(clFondsTransactionType.enAccountingType.enDebitor)),
                                              "616B0", AdressID.SelectedKey)))

                Dim sTitel1 As String = oMe.vb.IIF(Of String)(iKonto > 0, _TF("Auf Kreditor {0} buchen", iKonto), "Neues Kreditor-Konto anlegen")  'Kreditor: Neuer Titel als IIF eigenen Funktion übergben
                Dim sTitel2 As String = oMe.vb.IIF(Of String)(iKonto2 > 0, _TF("Auf Debitor {0} buchen", iKonto2), "Neues Debitor-Konto anlegen")  'Debitor: Neuer Titel als IIF eigenen Funktion übergben

                Dim sMessage As String = Nothing
                If iKonto > 0 AndAlso iKonto2 > 0 Then
                    sMessage = _TF("Für den Beleg-Absender ist bereits ein Kreditor ({0}) und ein Debitor ({1}) vorhanden", iKonto, iKonto2)
                ElseIf iKonto > 0 Then
                    sMessage = _TF("Für den Beleg-Absender ist bereits ein Kreditor ({0}), aber noch kein Debitor-Konto vorhanden", iKonto)
                ElseIf iKonto2 > 0 Then
                    sMessage = _TF("Für den Beleg-Absender ist bereits ein Debitor ({0}), aber noch kein Kreditor-Konto vorhanden", iKonto2)
                Else
                    sMessage = _T("Für den Beleg-Absender ist noch kein Kreditor- oder Debitor-Konto vorhanden")
                End If

                If oMe.ShowInfo(_T("OPOS-Konto anlegen"),
                                   _T("Beleg kreditorisch oder debitorisch buchen?"),
                                   _T("Es handelt sich um einen Gutschrifts-Beleg. Soll dieser deshalb debitorisch, oder trotzdem kreditorisch verbucht werden?"),
                                   sMessage, sTitel1, sTitel2) = 2000 Then

                    ' With the second button, iKonto takes the debitor account, which may be 0 and
                    ' then leads to creating a new debitor account.
                    iBuchungsart = clFondsTransactionType.enAccountingType.enDebitor
                    iKonto = iKonto2
                End If


            End If
            If iKonto = 0 Then

                ' A new account gets the next number after the highest one for this mandator and
                ' booking type. If none exists yet, DOMMax gives 0, the sum is 1, and numbering
                ' starts at 70000 for creditors or 10000 for debitors. For example, an existing
                ' highest debitor 10004 gives 10005.
                iKonto = MakeInt(oMe.vb.DOM("61000", enDOMFunction.DOMMax,
                                  DomCond("61999", strMandator, "61010", "bit" & CStr(iBuchungsart)))) + 1
                If iKonto = 1 Then iKonto = If(iBuchungsart = clFondsTransactionType.enAccountingType.enCreditor, 70000, 10000)

                Dim row = clRowData.GetRowForAddNew(oMe.DataBlock, xtbl.BT.Table, strMandator)
                ' The key is set to the account number so the saved row can be found by it.
                row.Key = iKonto.ToString
                row.SetFieldData("616B0", AdressID.SelectedKey)
                row.SetFieldData("61000", iKonto)    'Laufnummer
                ' The account name is the booking type followed by the address search name, for
                ' example "Kreditor " plus that name.
                row.SetFieldData("61001", If(iBuchungsart = clFondsTransactionType.enAccountingType.enCreditor, "Kreditor", "Debitor") & " " & Use(New clAddress(oMe.DataBlock, AdressID.SelectedKey)).Suchname)
                'B.1816 benutzer beim Fibu_OP/SB/Journal
                row.SetFieldData("61816", True)
                row.SetFieldData("61818", True)
                row.SetFieldData("61724", xtbl.AD.Table.DefaultOwner)
                row.SetFieldData("61010", iBuchungsart)
                row.SetFieldData("616B2", sIBAN)
                ' The row is saved at once, not left pending in the form, so that the returned
                ' number refers to a stored account.
                row.Save(oMe.DataBlock)
            End If

            Return iKonto
        End If

    End Function

    ''' <summary>
    ''' Enables the OPOS list only for the event type "Beleg" with an address set, then recomputes
    ''' the open-amount total and the total of linked payment bookings.
    ''' </summary>
    Public Shared Sub UpdateOpos(ByVal strEreignisTyp As String,
                            ByVal txtSumOP As ucCustomFormTextBox, ByVal txtSumSB As ucCustomFormTextBox,
                            ByVal AdressID As ucSearchBox, ByVal oListOpos As ucCustomFormMasterDetail,
                            ByVal txtTargetOwner As String, ByVal oMe As mdBaseScripts.BaseCustomForm)

        oListOpos.Enabled = strEreignisTyp = "Beleg" AndAlso Not AdressID.IsEmpty

        ' Clearing a disabled list makes both totals below come out empty.
        If Not oListOpos.Enabled Then oListOpos.Clear()

        txtSumSB.Text = ""

        If oListOpos.Rows.Count > 0 Then
            Dim sbSB As New Text.StringBuilder
            Dim hsProcessedOPOSIDs As New HashSet(Of String)
            Dim dSumOpen As Decimal = 0

            ' Ready OPOS rows add their open amount once per OposID, even when several rows share
            ' it; other rows subtract their full total. For example, two rows of one OPOS with 100
            ' open plus a new row of 30 give 70.
            For Each rowID As clRowIdentifier In oListOpos.Rows.Keys
                Dim oOpos As New clOposTransaction(oMe.DataBlock, rowID)

                If IsNotEmpty(oOpos.OposID) AndAlso oOpos.Opos.Row.Status = clRowData.enRowStatus.enReady Then
                    ' Builds a comma-prefixed list of payment booking IDs, for example ",12,15".
                    ' Appended after "&65000", it becomes the ID list of the condition for the
                    ' sum.
                    If IsNotEmpty(oOpos.FondsTransaction.SollBuchungsID) Then sbSB.Append(","c).Append(oOpos.FondsTransaction.SollBuchungsID)

                    If Not hsProcessedOPOSIDs.Contains(oOpos.OposID) Then dSumOpen += oOpos.SummeOffen
                    hsProcessedOPOSIDs.Add(oOpos.OposID)
                Else
                    dSumOpen -= oOpos.SummeGesamt
                End If
            Next

            txtSumOP.Text = oMe.vb.Format(dSumOpen, "N2")

            If sbSB.Length > 0 Then
                txtSumSB.Text = oMe.vb.Format(MakeDecimal(
                                              oMe.vb.DOM("65007", enDOMFunction.DOMSum,
                                                  DomCond("65999", txtTargetOwner) & "&65000" & sbSB.ToString)), "N2")
            End If
        Else
            txtSumOP.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Replaces any value under the key; removing first avoids the exception Add would raise on a
    ''' duplicate key.
    ''' </summary>
    Public Shared Sub AddControlData(ByVal oDict As Dictionary(Of String, Object), ByVal key As String, ByVal obj As Object)
        oDict.Remove(key)
        oDict.Add(key, obj)
    End Sub

    ''' <summary>
    ''' Proposes the next scan number only when the barcode settings contain "number". The first
    ''' digit of this workstation's numbering stamp is kept in the registry and asked for once if
    ''' missing or not positive.
    ''' </summary>
    Public Shared Function GetScanID(ByVal oMe As mdBaseScripts.BaseCustomForm, Optional ByRef bOldEventSystem As Boolean = False) As String
        If Not MakeText(oMe.vb.Settings().DBProps.DMSBarcodeScannerAdditionalBarcodeTypes.Value).ContainsCI("number") Then Return Nothing

        Dim SettingName As String = "NumberCodeSequence"
        Dim iSeqPrefix As Integer = mdRegistry.GetSetting(SettingName, -1, "", 0)

        If iSeqPrefix <= 0 Then
            iSeqPrefix = MakeInt(InputBox("Bitte geben Sie die erste Ziffer des Nummerierstempels für ihren Arbeitsplatz an."))
            mdRegistry.SetSetting(SettingName, iSeqPrefix, "")
        End If

        ' A cancelled or non-numeric entry gives 0, so no number is proposed; that 0 has already
        ' been stored, so the question comes back next time.
        If iSeqPrefix <= 0 Then Return Nothing

        ' The field that holds scan numbers depends on the event system in use.
        Dim txtFieldname As String = mdToolsPrivate.IIf(Of String)(bOldEventSystem, "70810", "7Q804")

        ' Takes the highest stored number matching the prefix followed by five placeholder
        ' characters.
        Dim i As Integer = oMe.vb.ToInt(oMe.vb.DOM(txtFieldname, enDOMFunction.DOMMax, txtFieldname & ",~" & iSeqPrefix.ToString & "_____"))

        ' Next number is the highest plus one; otherwise numbering starts at prefix times 100000.
        ' For example, prefix 3 gives 300000, and an existing 300041 gives 300042.
        Return If(i > 0, i + 1, 100000 * iSeqPrefix).ToString
    End Function

    ''' <summary>
    ''' Once an address is chosen, it is locked while OPOS rows exist, so booked items cannot move
    ''' to another address. The add-address button follows the same state.
    ''' </summary>
    Public Shared Sub EnableAddress(ByVal AdressID As ucSearchBox, ByVal oListOpos As ucCustomFormMasterDetail, ByVal btnAddAdresse As ucCustomFormPictureButton)
        If AdressID.SelectedKey IsNot Nothing Then
            AdressID.Enabled = oListOpos.Rows.Count = 0
        Else
            AdressID.Enabled = True
        End If
        btnAddAdresse.Enabled = AdressID.Enabled
    End Sub

    Public Shared Sub ListOpos_RowAdded(ByVal oInvoice As mimevel.einvoice.Invoice, ByVal bEingehend As Boolean, ByVal oRow As ucMultiRowControl.clMasterDetailRow,
                                        ByVal AdressID As ucSearchBox, ByVal txtEingang As ucCustomFormDateField,
                                        ByVal mvbTags As ucCustomFormMultiValueBox,
                                        ByVal oListOpos As ucCustomFormMasterDetail, ByVal strMandator As String, ByVal oMe As mdBaseScripts.BaseCustomForm)

        ' Only freshly added rows are prefilled, so reopening existing rows does not overwrite
        ' them.
        If oRow.Status <> clRowData.enRowStatus.enPreparedForAdding Then Return
        Dim datInvoice As Date

        ' Mandator, linked address and address owner come from the current context.
        oRow.SetFieldData(New clRowData.clFieldData("60007", oRow.Owner))   'MandantenNr
        oRow.SetFieldData(New clRowData.clFieldData("606B0", AdressID.Data))
        oRow.SetFieldData(New clRowData.clFieldData("60724", xtbl.AD.Table.DefaultOwner))

        ' --- Was hier später stehen muss, übernimmt der Skript wert aus der Kalendar-Eingagbefeld: Datum Eingang beim Nummerstempel
        oRow.SetFieldData(New clRowData.clFieldData("60005", txtEingang.DateValue))  'b.60005 Eingangsdatum aus b.2003
        ' ---


        If Not oInvoice Is Nothing Then
            ' Datum
            Date.TryParseExact(oInvoice.CrossIndustryInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeDelivery?.ActualDeliverySupplyChainEvent?.OccurrenceDateTime?.DateTimeString?.Text, "yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None, datInvoice)
            oRow.SetFieldData(New clRowData.clFieldData("60800", datInvoice))
            'Rechnung/Gutschrift Nummer
            oRow.SetFieldData(New clRowData.clFieldData("60808", oInvoice.ReceiptNumber))
            ' Betrag
            oRow.SetFieldData(New clRowData.clFieldData("60004", MakeDouble(oInvoice.Details.DuePayableAmount, LocaleEnglish)))
            'Währung
            oRow.SetFieldData(New clRowData.clFieldData("60664", oInvoice.Details.Currency))
        End If

        ' The last argument restricts creation to receipts tagged Rechnung or Gutschrift;
        ' otherwise 0 comes back and the row gets no account.
        Dim iAccountNo As Integer = GetOrCreateKonto(oInvoice, bEingehend, mvbTags, AdressID, oListOpos, strMandator, oMe, True)

        If iAccountNo > 0 Then oRow.SetFieldData(New clRowData.clFieldData("60661", iAccountNo))

    End Sub

    ''' <summary>
    ''' Looks up the customer record for the selected address and owner and selects it in MgNr; if
    ''' none is found, MgNr is cleared. Single quotes in the key and owner are doubled before they
    ''' are placed in the SQL text.
    ''' </summary>
    Public Shared Sub AdressIDChanged(ByVal AdressID As ucSearchBox, ByVal MgNr As ucSearchBox, ByVal oMe As mdBaseScripts.BaseCustomForm)
        If AdressID.IsEmpty Then Return

        Dim row As clRowData = oMe.vb.GetRowDataFromQuery("SELECT * FROM Agentur_KU_Kunden WHERE KU_AddressID = '" & If(AdressID.SelectedKey, "").Replace("'", "''") & "' AND KU_Owner = '" & If(AdressID.SelectedRow.Owner, "").Replace("'", "''") & "'")

        If row Is Nothing Then
            MgNr.Clear()
            Return
        End If

        MgNr.SelectedKey = row.Key
    End Sub

    ''' <summary>
    ''' Runs the scanner import behind a progress dialog: it fetches from the inbox path, scans that
    ''' directory, then works through the queue into the DataBlock.
    ''' </summary>
    Public Shared Sub OpenScaner(ByVal Scan As ucCustomFormPictureButton, ByVal oMe As mdBaseScripts.BaseCustomForm)
        Dim oScanQueue As New clDMSTools.clScanQueue
        Dim frmPreScan As New clProgressCallback(1)

        Try
            Scan.Enabled = False

            frmPreScan.ShowDialog(oMe.Form.ParentForm)
            frmPreScan.Start()

            oScanQueue.FetchPop(oMe.vb.Settings.DBProps.InboxPath.FixedPathValue, frmPreScan)

            oScanQueue.ScanDir(oMe.vb.Settings.DBProps.InboxPath.FixedPathValue)

            oScanQueue.WorkQueue(oMe.DataBlock, frmPreScan)

        Catch ex As Exception
            ShowError(ex, _T("Der Scanvorgang wurde abgebrochen."), True)
        Finally
            Scan.Enabled = True
            frmPreScan.Done(True)

            oMe.vb.ReselectRecord()
        End Try

    End Sub

    Public Shared Sub ScanChanged(ByVal txtScanID As ucCustomFormTextBox, ByVal oMe As mdBaseScripts.BaseCustomForm)
        ' Typing exactly "t" fills in the first five characters of the highest scan ID starting
        ' with "t" for this owner and places the cursor at the end.
        If txtScanID.Text <> "t" Then Return

        Dim iMax As String = MakeText(oMe.vb.DOM("70810", enDOMFunction.DOMMax,
                                               DomCond("70999", oMe.Form.FillBase.Owner, "70810", "~t%")))

        If Not IsNotEmpty(iMax) Then Exit Sub

        txtScanID.Text = iMax.Left(5)
        txtScanID.SelectionStart = txtScanID.Text.Length
        txtScanID.SelectionLength = 0

    End Sub

    Public Shared Sub ZahlungErstellen(ByVal AdressID As ucSearchBox, ByVal ListOpos As ucCustomFormMasterDetail,
                                       ByVal mvbTags As ucCustomFormMultiValueBox, ByVal oMe As mdBaseScripts.BaseCustomForm)

        ' Payment creation works only on saved data with at least one OPOS row.
        If oMe.Form.DataExplorer.Dirty Then
            ShowInfo(_T("Zahlungsverkehr erzeugen"), _T("Bitte speichern Sie zuerst."))
            Return
        End If

        If ListOpos.RowCount < 1 Then
            ShowInfo(_T("Zahlungsverkehr erzeugen"), _T("Es sind keine Buchungen vorhanden."))
            Return
        End If

        ' Erst alle OPs, die dafür infrage kommen speichern um sicher zu gehen, dass alle Zahlungen enthalten sind
        For Each rowID As clRowIdentifier In ListOpos.Rows.Keys
            Dim oOpos As New clOposTransaction(oMe.DataBlock, rowID)
            If IsNotEmpty(oOpos.OposID) AndAlso oOpos.Opos.Row.Status = clRowData.enRowStatus.enReady AndAlso oOpos.Opos.UpdateOpenAmount() Then
                oOpos.Opos.Save()
            End If
        Next

        'Die Opos (nur diese und keine Combietrans) zusammenziehen.
        Dim firstOpos = ListOpos.Rows.First.Key
        Dim otherOpos = ListOpos.Rows.Keys.Where(Function(ri) ri <> firstOpos).Select(Function(ri) ri)
        Dim SammelOpos As clOposTransaction = clOposClearing.MergeOpos(oMe.DataBlock, firstOpos, otherOpos)

        ' A combined OPOS that already has a payment booking is not paid again.
        If IsNotEmpty(SammelOpos.FondsTransaction.SollBuchungsID) Then
            ShowInfo(_T("Zahlungsverkehr erzeugen"), _T("Für den OP wurde bereits ein Zahlungsverkehr erzeugt."))
            Return
        Else

            Dim colAccountUsages As List(Of clBankAccountUsage) = clBankAccountUsage.GetBankAccountUsage(
                    oMe.DataBlock, 65535, Date.Today, SammelOpos)

            ' The first bank-account usage found is passed on, or Nothing when there is none.
            Dim newTrans = SammelOpos.CreateSollTrans(oMe.DataBlock, AdressID.SelectedRow, Nothing,
                                                      If(colAccountUsages Is Nothing OrElse colAccountUsages.Count = 0,
                                                                            Nothing, colAccountUsages.First))

            Dim FM As New frmCustomFormDialog(oMe.DataBlock, "Opos_Einzelzahlung", _T("Einzelzahlung bearbeiten"),
                                              "", True, False)

            ' Einzelzahlung und keine Sammelzahlung!
            newTrans.Row.SetFieldData("65806", 8)

            ' The new booking row is registered in the DataBlock before the dialog opens.
            oMe.DataBlock.Rows(xtbl.SB.Table) = newTrans.Row

            ' After OK, the dialog values are copied back. A missing target bank connection
            ' (656B2) or counter account (65661) stops without saving.
            If FM.ShowAndFill(newTrans.Row, True, Nothing, oMe.Form.ParentForm) = DialogResult.OK Then
                newTrans.Row.SetFieldData(FM.GetFieldData)

                If String.IsNullOrEmpty(newTrans.Row.FieldData("656B2").ValueString) Then
                    ShowInfo(_T("Zahlungsverkehr erzeugen"), _T("Für den Zahlungsverkehr wurde keine Zielbankverbindung angegeben."))
                    Return
                End If

                If newTrans.Row.FieldData("65661").ValueInteger = 0 Then
                    ShowInfo(_T("Zahlungsverkehr erzeugen"), _T("Für den Zahlungsverkehr wurde kein Gegenkonto angegeben."))
                    Return
                End If

                ' Saves the booking, then the combined OPOS, then its fund transaction.
                newTrans.Row.Save(oMe.DataBlock)
                SammelOpos.Opos.Save(oMe.DataBlock)
                SammelOpos.FondsTransaction.Save(oMe.DataBlock)

                ' The tags "bezahlen" and "freigegeben" are removed once payment exists, and the
                ' form is saved. The payment-traffic dialog then opens for the mandator, with the
                ' booking date from 65002.
                If ("," & mvbTags.SelectedValues & ",").ContainsAnyOf({",bezahlen,", ",freigegeben,"}) Then
                    mvbTags.RemoveItem("bezahlen")
                    mvbTags.RemoveItem("freigegeben")

                    oMe.Form.DataExplorer.Save(True)
                End If

                Use(New frmZahlungsVerkehr(oMe.DataBlock, New clRowIdentifier(newTrans.Row.Owner, xtbl.MN.Table))).RunDialog(newTrans.Row.FieldData("65002").ValueDateNullable)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for a new tag and its sort group, adds it to the lookup list behind the tag box, and
    ''' selects it.
    ''' </summary>
    Public Shared Sub AddTag(ByVal mvbTags As ucCustomFormMultiValueBox, ByVal oMe As mdBaseScripts.BaseCustomForm)
        Dim sTagText As String = String.Empty
        If TextInputBox(oMe.Form, _T("Neues Tag anlegen"), _T("Bitte geben Sie den neuen Begriff ein:"), sTagText) = DialogResult.OK AndAlso
            Not IsEmpty(sTagText) Then

            ' The chosen button's result is divided by 1000 to give sort groups 1 to 9, matching
            ' the numbered labels; for example, a result of 3000 gives group 3.
            Dim iSort As Integer = MakeInt(oMe.ShowInfo(_T("Sortierung"), _T("Sortierung festlegen"), Nothing, Nothing,
                                                       _T("1  Haupt-Objekt (z.B. Rechnung, Angebot, Vollmacht, Mitteilung)"),
                                                       _T("2  Unter-Objekt (z.B. Vertrag, Unterlagen)"),
                                                       _T("3  Subjekt (Dritte)"),
                                                       _T("4  Kategorie (z.B. Hardware, Software, Support, Schulung)"),
                                                       _T("5  Betreff-Objekt (z.B. Kaffeemaschine, Hotel)"),
                                                       _T("6  Subjekt (Kunde)"),
                                                       _T("7  Zusatzinfo (z.B. SEPA, Geldwäsche, Insolvenz, Marken)"),
                                                       _T("8  Mitarbeiter (Namen)"),
                                                       _T("9  ID/Nummer (z.B. Bankkonten)")) / 1000)

            LookupList.AddItem(oMe.DataBlock, mvbTags.Extension.TagHandler("Lookup"), sTagText, sTagText, MakeText(iSort))
            mvbTags.AddItem(sTagText)
        End If

    End Sub

End Class
