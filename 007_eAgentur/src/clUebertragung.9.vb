' Guards and carries out the undoing of a contract transfer recorded in Agentur_UT_Uebertragungen.
' CheckRevokeTargetContract runs a series of queries and throws a MimevelException at the first
' condition that makes the undo impossible. It and the deletion helpers build their SQL through
' GetDataSource, which adds a join only when that table's column prefix occurs in the select list
' or filter. The revoke helpers delete unjournaled transfer bookings and follow-up entries, clear
' end dates that match the source contract's end date, reverse commission records and cancel a
' target contract. They report through LogProgress, which appends to the shared LogText, and
' record target contract numbers they could not clean up in a HashSet the caller passes to each of
' them.
Imports eAgentur.Core
Imports eAgentur.Fonds
Imports mimevel.common.Exceptions
Imports eAgentur.Controls

Partial Public Class clUebertragung
  Inherits clRowObjectsBase

#Region " public Konstanten"
#End Region

#Region "Storno-Übertragung prüfen"
  ''' <summary>
  ''' Returns True only when none of the checks below throws; it never returns False, so callers
  ''' learn the reason from the exception text. The source contract is used only by the last check,
  ''' where it supplies the owner filter.
  ''' </summary>
  Private Shared Function CheckRevokeTargetContract(oDataBlock As clDataBlock, oSourceContract As clContract, oTargetContract As clContract) As Boolean

    'zwischen beiden Verträgen während bestehender Übertragung wurden Zusammenführungen durchgeführt:
    Dim oDataTable = GetDataSource(oDataBlock, oTargetContract, True, Nothing,
                                   $"UT_QuellVertragsNr = '{Replace(oTargetContract.Key, "'", "''")}' AND " &
                                   "UT_ZielVertragsNr IN (SELECT UT_ZielVertragsNr FROM Agentur_UT_Uebertragungen " &
                                                         $"WHERE UT_Owner = '{Replace(oTargetContract.Owner, "'", "''")}' " &
                                                         "GROUP BY UT_ZielVertragsNr HAVING COUNT(*) > 1)",
                                   "UT_QuellVertragsNr")
    ' The query above uses the default field list. It finds transfers whose source is the target
    ' contract and whose target number occurs more than once among the owner's transfers, so
    ' several transfers lead into the same contract. Item(0) of a hit is the first default column,
    ' the target contract number.
    If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count > 0 Then
      Throw New MimevelException(_TF("Zusammenführungen von Verträgen können aktuell nicht rückgängig gemacht werden!", oDataTable.Rows(0).Item(0)))
    End If

    'nach erfolgter Übertragung eine weitere Übertragung angelegt:
    oDataTable = GetDataSource(oDataBlock, oTargetContract, True, "TOP 1 UT_QuellVertragsNr",
                               $"UT_QuellVertragsNr IN (SELECT UT_ZielVertragsNr FROM Agentur_UT_Uebertragungen " &
                                                       $"WHERE UT_Owner = '{Replace(oTargetContract.Owner, "'", "''")}' AND " &
                                                             $"UT_QuellVertragsNr = '{Replace(oTargetContract.Key, "'", "''")}' AND " &
                                                             "UT_ZielVertragsNr != '')", "UT_QuellVertragsNr")
    ' Follows the chain two steps. The subquery collects the targets of transfers that start at
    ' the target contract, and any transfer starting at one of those targets is reported by its
    ' source number. Transfers with an empty target number are kept out of the subquery.
    If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count > 0 Then
      Throw New MimevelException(_TF("Ziel-Vertrag '{0}' wurde bereits erneut übertragen!", oDataTable.Rows(0).Item(0)))
    End If

    'wurden in Folgejahren Buchungen manuell zurückgesetzt:
    oDataTable = GetDataSource(oDataBlock, oTargetContract, True, "DISTINCT UT_Transaction", Nothing, "UT_Transaction")
    ' With no filter, GetDataSource restricts to transfers whose target is this contract. Each
    ' distinct transaction number is loaded as a fonds transaction set, and the check fails as
    ' soon as one of them reports IsJournaled(True).
    For Each oRow As DataRow In oDataTable.Rows
      Dim oTS = clFondsTransactionSet.GetTransactionSet(oDataBlock, MakeInt(oRow(0)), oTargetContract.Owner)
      If (oTS IsNot Nothing) AndAlso oTS.IsJournaled(True) Then Throw New MimevelException(_T("Transaktion wurde bereits zurückgesetzt und erneut festgeschrieben!", Nothing))
    Next

    'nachträgliche Rückübertragung:
    oDataTable = GetDataSource(oDataBlock, oTargetContract, True, "TOP 1 BD_VertragsNr, BD_BelegDatum",
                               $"UT_QuellVertragsNr = '{Replace(oTargetContract.Key, "'", "''")}' AND " &
                               $"IsNull(BD_Transaction, 0) != UT_Transaction AND BD_JournalDatum IS NOT NULL AND BD_UTKennz = '{KENNZ_RN}'", "BD_VertragsNr, BD_BelegDatum")
    ' A booking whose transaction differs from the transfer's own and that has a journal date
    ' counts as a later posting. The TOP 1 row holds contract number and document date, and the
    ' message prints the date first. The BD join uses the target side because bRN is True.
    If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count > 0 Then
      Throw New MimevelException(_TF("Nachträgliche Übertragungs-Buchung zum {0} bei Ziel-Vertrag '{1}' bereits festgeschrieben!", MakeDate(oDataTable.Rows(0).Item(1), Nothing), oDataTable.Rows(0).Item(0)))
    End If
    ' Mirror check on the other side: bRN False joins the bookings on the transfer's source number
    ' and looks for journaled bookings flagged KENNZ_VE, KENNZ_KH or KENNZ_RV. The outer owner
    ' filter comes from the source contract.
    oDataTable = GetDataSource(oDataBlock, oSourceContract, False, "TOP 1 BD_VertragsNr, BD_BelegDatum",
                               $"UT_QuellVertragsNr = '{Replace(oTargetContract.Key, "'", "''")}' AND " &
                               $"IsNull(BD_Transaction, 0) != UT_Transaction AND BD_JournalDatum IS NOT NULL AND BD_UTKennz IN ('{KENNZ_VE}', '{KENNZ_KH}', '{KENNZ_RV}')", "BD_BelegDatum")
    If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count > 0 Then
      Throw New MimevelException(_TF("Nachträgliche Übertragungs-Buchung zum {0} bei Quell-Vertrag '{1}' bereits festgeschrieben!", MakeDate(oDataTable.Rows(0).Item(1), Nothing), oDataTable.Rows(0).Item(0)))
    End If
    Return True
  End Function

  ''' <summary>
  ''' bRN picks the transfer side: True uses UT_ZielVertragsNr for the default filter, the default
  ''' sort and the VT, BD and WV joins, while False uses UT_QuellVertragsNr. A non-empty strWhere
  ''' replaces only the contract-number filter; the owner filter on oContract.Owner is always added.
  ''' Caller text goes into the SQL as is, so literals in strWhere must double their single quotes,
  ''' as done for Key and Owner here.
  ''' </summary>
  Private Shared Function GetDataSource(oDataBlock As clDataBlock, oContract As clContract, bRN As Boolean, Optional strFields As String = Nothing,
                                        Optional strWhere As String = Nothing, Optional strSort As String = Nothing) As DataTable

    ' The default list gives columns display headings and differs by side: successor name and
    ' purchase price for True, predecessor name and sale proceeds for False. Because it mentions
    ' VT_, UA_ and AD_ columns, the default always pulls in the contract, transfer type, customer
    ' and address joins.
    If IsEmpty(strFields) Then strFields = vbCrLf & "     " & If(bRN, "[Ziel-Vertrag] = UT_ZielVertragsNr", "[Quell-Vertrag] = UT_QuellVertragsNr") &
                                                 vbCrLf & "   , " & If(bRN, "[Rechtsnachfolger]", "Rechtsvorgänger") & " = AD_Suchname" &
                                                 vbCrLf & vbTab & ", [Tr.-Nr] = UT_Transaction" &
                                                 vbCrLf & vbTab & ", [Übertr.-Art] = IsNull(UA_Name, UT_Typ)" &
                                                 vbCrLf & vbTab & ", [Erstellt am] = UT_Created" &
                                                 vbCrLf & vbTab & ", [Erstellt von] = UT_CreatedBy" &
                                                 vbCrLf & vbTab & ", [Vertrags-Überg.] = UT_VertragsUebergang" &
                                                 vbCrLf & vbTab & ", [Ergebnis-Überg.] = UT_ErgebnisUebergang" &
                                                 vbCrLf & vbTab & ", [Entnahme-Überg.] = UT_EntnahmeUebergang" &
                                                 vbCrLf & vbTab & ", [Zeichn.-Sum.] = VT_VersSumme" &
                                             vbCrLf & "   , " & If(bRN, "[Kaufpreis] = VT_Kaufpreis", "[Verkaufserlös] = VT_Verkaufspreis")

    ' Each join is added by a UseTable prefix check. The customer join is tied to the AD token but
    ' reads VT_MgNr, so a field list or filter using AD_ columns also needs the VT join, which the
    ' default fields provide. BD and WV are inner joins, so a transfer without a matching booking
    ' or follow-up row drops out; the other joins are outer and keep it.
    Dim strSQL = "SELECT " & strFields & vbCrLf &
                   "FROM Agentur_UT_Uebertragungen" & vbCrLf &
                        IIf(UseTable("VT", strFields, strWhere), "LEFT OUTER JOIN Agentur_VT_Vertraege ON VT_Owner = UT_Owner AND VT_VertragsNr = " & If(bRN, "UT_ZielVertragsNr", "UT_QuellVertragsNr") & vbCrLf, "") &
                        IIf(UseTable("UA", strFields, strWhere), "LEFT OUTER JOIN Agentur_UA_UebertragungsArten ON UA_Owner = UT_Vertrieb AND UA_ID = UT_Typ" & vbCrLf, "") &
                        IIf(UseTable("AD", strFields, strWhere), "LEFT OUTER JOIN Agentur_KU_Kunden ON KU_Owner = UT_Vertrieb AND KU_MgNr = VT_MgNr" & vbCrLf, "") &
                        IIf(UseTable("AD", strFields, strWhere), "LEFT OUTER JOIN Agentur_AD_Adressen ON AD_Owner = KU_Owner AND AD_ID = KU_AddressID" & vbCrLf, "") &
                        IIf(UseTable("BD", strFields, strWhere), "INNER JOIN Fonds_BD_BuchungsDaten ON BD_Owner = UT_Owner AND BD_VertragsNr != '' AND BD_VertragsNr = " & If(bRN, "UT_ZielVertragsNr", "UT_QuellVertragsNr") & vbCrLf, "") &
                        IIf(UseTable("WV", strFields, strWhere), "INNER JOIN crm_WV_Wiedervorlage ON WV_TargetTable = '20' AND WV_TargetOwner = UT_Owner AND WV_TargetID = " & If(bRN, "UT_ZielVertragsNr", "UT_QuellVertragsNr") & vbCrLf, "") &
                  "WHERE UT_Owner = '" & Replace(oContract.Owner, "'", "''") & "' AND " & IIf(IsNotEmpty(strWhere), strWhere, If(bRN, "UT_ZielVertragsNr", "UT_QuellVertragsNr") & " = '" & Replace(oContract.Key, "'", "''") & "'") & vbCrLf &
                  "ORDER BY " & IIf(IsNotEmpty(strSort), strSort, If(bRN, "UT_ZielVertragsNr", "UT_QuellVertragsNr"))
    ' Rows follow the ORDER BY: strSort when given, otherwise the chosen side's contract number.
    Return oDataBlock.GetDataEngine().GetDataTableFromQuery(strSQL, True, Nothing, -1)
  End Function

  ''' <summary>
  ''' This is a plain substring test for the token plus an underscore. A table name such as
  ''' Fonds_BD_Buchungsdaten.* therefore triggers the BD join just like a BD_ column. strWhere goes
  ''' through MakeText because several callers pass Nothing for it.
  ''' </summary>
  Private Shared Function UseTable(strToken As String, strFields As String, strWhere As String) As Boolean
    Return strFields.Contains($"{strToken}_") OrElse MakeText(strWhere).Contains($"{strToken}_")
  End Function

#End Region

#Region "Util und Meldungen"
  ''' <summary>
  ''' Each call advances the progress callback by one step and appends the message to the shared
  ''' LogText. A line break is added only when LogText already holds text. LogText is not cleared
  ''' here, so it grows with every call.
  ''' </summary>
  Private Shared Sub LogProgress(strMsg As String, oLog As Object, oProgress As clProgressCallback)
    If oProgress IsNot Nothing Then oProgress.Increment(1, strMsg)
    LogText &= IIf(IsNotEmpty(LogText), vbCrLf, "") & strMsg
    ' A text box target is refreshed with the whole accumulated log, not just the new line; any
    ' other oLog object is ignored.
    If TypeOf oLog Is ucCustomFormTextBox Then DirectCast(oLog, ucCustomFormTextBox).Text = LogText
  End Sub

  ''' <summary>
  ''' Looks up one transfer by source number, target number and owner.
  ''' </summary>
  Private Shared Function GetUT(oDataBlock As clDataBlock, strSourceVTNr As String, strZielVTNr As String, strOwner As String) As clUebertragung
    Dim oSelect As New clSQLQueryNew(xtbl.UT.Table, enSqlFlags.None)
    oSelect.Where.AddSimplePart("6T620", strSourceVTNr)
    ' An empty target number is matched with an empty-or-NULL condition instead of equality, so
    ' transfers without a target can be found.
    If IsEmpty(strZielVTNr) Then
      oSelect.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6T320"))
    Else
      oSelect.Where.AddSimplePart("6T320", strZielVTNr)
    End If
    oSelect.Where.AddSimplePart("6T999", strOwner)
    ' Only the first matching row is turned into the transfer object; further matches are ignored.
    Return New clUebertragung(oDataBlock, oSelect.GetFirstRowData(oDataBlock))
  End Function

  ''' <summary>
  ''' The first two characters of the strWhere template plus "000" give the lookup ID; for example,
  ''' a template starting with "XY" queries "XY000". Placeholder {0} receives the transfer owner and
  ''' {1} its target contract number. A non-empty first result marks the target contract as
  ''' blocking, and strDesc names the kind of record in the hint.
  ''' </summary>
  Private Shared Sub CheckBlockingVTs(oDataBlock As clDataBlock, oUT As clUebertragung, oLog As Object, oProgress As clProgressCallback,
                                      oBlockingVTs As HashSet(Of String), strWhere As String, strDesc As String)
    Dim strOwnerDomID = strWhere.Left(2) & "000"
    If IsNotEmpty(MakeText(oDataBlock.GetDom(strOwnerDomID, enDOMFunction.DOMFirst, String.Format(strWhere, oUT.Owner, oUT.ZielVertragsNr), Nothing, Nothing, False))) Then
      LogProgress(_TF("Hinweis: {0} beim Ziel-Vertrag vorhanden!", strDesc), oLog, oProgress)
      If Not oBlockingVTs.Contains(oUT.ZielVertragsNr) Then oBlockingVTs.Add(oUT.ZielVertragsNr)
    End If
  End Sub
#End Region

#Region "Rücksetzung verarbeiten"
  ''' <summary>
  ''' Without a transfer object it works on the source side of oContract and deletes bookings
  ''' flagged KENNZ_VE, KENNZ_KH or KENNZ_RV. With oUT it works on the target side of
  ''' oUT.ZielVertragsNr and deletes KENNZ_RN bookings. Either way, only bookings under the
  ''' transfer's own transaction that have no journal date qualify. That is the counterpart of the
  ''' CheckRevokeTargetContract checks, which look at journaled bookings under other transactions.
  ''' </summary>
  Private Shared Sub DeleteDurchbuchungen(oDataBlock As clDataBlock, oUT As clUebertragung, oContract As clContract, oLog As Object, oProgress As clProgressCallback,
                                          oBlockingVTs As HashSet(Of String))

    Dim strWhere As String = If(oUT Is Nothing,
                                $"UT_QuellVertragsNr = '{Replace(oContract.Key, "'", "''")}' AND IsNull(BD_Transaction, 0) = UT_Transaction AND IsNull(BD_JournalDatum, '') = '' AND BD_UTKennz IN ('{KENNZ_VE}', '{KENNZ_KH}', '{KENNZ_RV}')",
                                $"UT_ZielVertragsNr = '{Replace(oUT.ZielVertragsNr, "'", "''")}' AND IsNull(BD_Transaction, 0) = UT_Transaction AND IsNull(BD_JournalDatum, '') = '' AND BD_UTKennz = '{KENNZ_RN}'")

    ' Selecting Fonds_BD_Buchungsdaten.* both triggers the BD join and returns every booking
    ' column, so each row can be wrapped as a full BD record for DeleteRecord.
    Dim oDataTable = GetDataSource(oDataBlock, oContract, (oUT IsNot Nothing), "Fonds_BD_Buchungsdaten.*", strWhere, "BD_BelegDatum")
    If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count > 0 Then
      LogProgress(_TF("Nachträgliche Übertragungs-Buchungen löschen ({0} Buchungen)", oDataTable.Rows.Count), oLog, oProgress)
      For Each oRow As DataRow In oDataTable.Rows
        ' Records are deleted one at a time, and a failure does not stop the loop. It is logged
        ' with booking ID and date, and on the target side it also marks the target contract as
        ' blocking; source-side failures are only logged.
        If oDataBlock.DataEngine.DeleteRecord(oDataBlock, New clRowData(xtbl.BD.Table, oRow), Nothing, Nothing, Nothing) <> clDataEngine.enDataChangeResult.enDataChangeOK Then
          LogProgress(_TF("Fehler: Buchung {0} zum {1} konnte nicht gelöscht werden!", oRow("BD_ID"), oRow("BD_BelegDatum")), oLog, oProgress)
          If (oUT IsNot Nothing) AndAlso Not oBlockingVTs.Contains(oUT.ZielVertragsNr) Then oBlockingVTs.Add(oUT.ZielVertragsNr)
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Loads the follow-up entries linked to the target side of the contract's transfers, ordered by
  ''' owner and sequence with the newest first. WV_MaxClosed is the highest ID of a still-open entry
  ''' in the same owner and sequence. The unqualified WV_ClosedDate inside the subquery resolves to
  ''' the inner alias wv.
  ''' </summary>
  Private Shared Sub DeleteWVs(oDataBlock As clDataBlock, oUT As clUebertragung, oTargetContract As clContract, oLog As Object, oProgress As clProgressCallback,
                               oBlockingVTs As HashSet(Of String))
    Dim oDataTable = GetDataSource(oDataBlock, oTargetContract, True, "WV_Owner, WV_ID, WV_ZUID, WV_Reason, WV_Sequence, WV_ClosedDate, " &
                                                                      "WV_MaxClosed = (SELECT MAX(wv.WV_ID) FROM crm_WV_Wiedervorlage wv WHERE wv.WV_Owner = crm_WV_Wiedervorlage.WV_Owner AND wv.WV_Sequence = crm_WV_Wiedervorlage.WV_Sequence AND WV_ClosedDate IS NULL)",
                                                                      Nothing, "WV_Owner, WV_Sequence, WV_Created DESC")
    If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count > 0 Then
      LogProgress(_TF("Wiedervorlagen löschen ({0} Einträge)", oDataTable.Rows.Count), oLog, oProgress)
      For Each oRow As DataRow In oDataTable.Rows
        Dim strError As String = Nothing
        ' An entry is deleted only when its sequence still has an open entry. Otherwise it is
        ' kept: it is reported as not yet done when its own closed date is not a valid date, and
        ' skipped silently when it is.
        If IsEmpty(MakeText(oRow("WV_MaxClosed"))) Then
          If Not IsValidDate(MakeText(oRow("WV_ClosedDate"))) Then strError = "Hinweis: Wiedervorlage '{0}' ist noch nicht erledigt und wurde nicht gelöscht!"
        ElseIf oDataBlock.DataEngine.DeleteRecord(oDataBlock, New clRowData(xtbl.WV.Table, oRow), Nothing, Nothing, Nothing) <> clDataEngine.enDataChangeResult.enDataChangeOK Then
          strError = "Fehler: Wiedervorlage '{0}' konnte nicht gelöscht werden!"
        End If
        If IsNotEmpty(strError) Then
          Dim strReason = MakeText(oRow("WV_Reason"))
          ' Without a stored reason, the text comes from a DOM lookup built from the entry's
          ' WV_ZUID and owner.
          If IsEmpty(strReason) Then strReason = MakeText(oDataBlock.GetDom("A0800", enDOMFunction.DOMFirst, "A0000,{DOM,A16A0,DFIRST,A1000," & MakeText(oRow("WV_ZUID")) & "&A1999," & MakeText(oRow("WV_Owner")) & "}&A0999," & MakeText(oRow("WV_Owner")), Nothing, Nothing, False))
          LogProgress(_TF(strError, strReason), oLog, oProgress)
          ' oUT is dereferenced here without a check, so this helper needs a transfer object
          ' whenever an entry is reported.
          If Not oBlockingVTs.Contains(oUT.ZielVertragsNr) Then oBlockingVTs.Add(oUT.ZielVertragsNr)
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Only depreciations of the source contract whose end date equals the contract's end date get
  ''' that end cleared; entries ending on any other date keep it. Changes are queued in one bulk and
  ''' written by a single Save, whose result count drives the log line. The initial -1 is always
  ''' overwritten.
  ''' </summary>
  Private Shared Sub RevokeDepreciations(oDataBlock As clDataBlock, oSourceContract As clContract, oLog As Object, oProgress As clProgressCallback)
    Dim vVor = -1

    'Gesammelte Abschreibungen updaten:
    Dim oSelect As New clSQLQueryNew(xtbl.AN.Table, enSqlFlags.None)
    oSelect.Where.AddSimplePart("6N620", oSourceContract.Key)
    oSelect.Where.AddSimplePart("6N999", oSourceContract.Owner)
    Dim oBulk As New clRowObjectsBulk
    For Each oDepreciation In oSelect.GetRows(Of clDepreciation)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clDepreciation(db, rd))
      ' For example, an entry ending on the contract's end day is reopened, while one ending a day
      ' earlier keeps its end.
      If oDepreciation.AfAEnde.HasValue AndAlso oDepreciation.AfAEnde.Value.Equals(MakeDate(oSourceContract.DateVertragsEnde, Nothing)) Then
        oDepreciation.AfAEnde = Nothing
        oDepreciation.SaveBulk(oBulk)
      End If
    Next
    vVor = oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing).Count()
    If vVor > 0 Then
      LogProgress(_TF("Abschreibungen zurücksetzen ({0} Einträge)", vVor), oLog, oProgress)
    End If
  End Sub

  ''' <summary>
  ''' Follows the same pattern as RevokeDepreciations, but for the source contract's share bookings.
  ''' A ValidUntil equal to the contract end date is cleared, and all changes go through one bulk
  ''' save. Here DateVertragsEnde is compared directly, without MakeDate.
  ''' </summary>
  Private Shared Sub RevokeShareTransactions(oDataBlock As clDataBlock, oSourceContract As clContract, oLog As Object, oProgress As clProgressCallback)
    Dim vVor = -1

    'Anteils-Buchungen updaten
    Dim oSelect As New clSQLQueryNew(xtbl.AB.Table, enSqlFlags.None)
    oSelect.Where.AddSimplePart("8A620", oSourceContract.Key)
    oSelect.Where.AddSimplePart("8A999", oSourceContract.Owner)
    Dim oBulk As New clRowObjectsBulk
    For Each oAnteilsbuchung In oSelect.GetRows(Of clShareTransaction)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clShareTransaction(db, rd))
      If oAnteilsbuchung.ValidUntil.HasValue AndAlso oAnteilsbuchung.ValidUntil.Value.Equals(oSourceContract.DateVertragsEnde) Then
        oAnteilsbuchung.ValidUntil = Nothing
        oAnteilsbuchung.SaveBulk(oBulk)
      End If
    Next
    vVor = oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing).Count()
    If vVor > 0 Then
      LogProgress(_TF("Anteilsbuchungen zurücksetzen ({0} Einträge)", vVor), oLog, oProgress)
    End If
  End Sub

  ''' <summary>
  ''' Marks the contract as cancelled today with status "9.1 storno", clears its begin, acceptance,
  ''' signing, result-start and withdrawal-start dates and its subscription sum, then saves it once.
  ''' DateVertragsBeginn is cleared on the passed object, so a step that matches on it, such as
  ''' DeleteTargetDepreciations, would see the cleared value if run afterwards on the same object.
  ''' </summary>
  Private Shared Sub CancelBlockingTargetContract(oDataBlock As clDataBlock, oBlockingContract As clContract, oLog As Object, oProgress As clProgressCallback)
    oBlockingContract.DateVertragsBeginn = Nothing
    oBlockingContract.DateAccepted = Nothing
    oBlockingContract.DateSigned = Nothing
    oBlockingContract.VerssummeNullable = Nothing
    oBlockingContract.DateStorno = Date.Today
    oBlockingContract.DateErgebnisBeginn = Nothing
    oBlockingContract.DateEntnahmeBeginn = Nothing
    oBlockingContract.Status = "9.1 storno"
    oBlockingContract.Save(oDataBlock)
    ' The two log calls advance the progress callback by two steps.
    LogProgress(_TF("Vertragsstatus vom Vertrag {0} auf storno setzten", oBlockingContract.Key), oLog, oProgress)
    LogProgress(_TF("Annahmedatum, Abschlussdatum Vertragsbeginn und Zeichnugnssumme vom Vertrag {0} löschen", oBlockingContract.Key), oLog, oProgress)
  End Sub

  ''' <summary>
  ''' Reverses commission records on the target contract. Each of its provisions with a non-empty
  ''' field 30630 is deleted, together with its PB bookings on the target, and the provision
  ''' referenced by its lIDPrevious gets field 30009 set to True. When oTargetContract is Nothing,
  ''' nothing happens and nothing is logged. All changes go into one bulk that a single Save writes,
  ''' so every lookup in the loop still reads unchanged data.
  ''' </summary>
  Private Shared Sub RevokeProvs(oDataBlock As clDataBlock, oSourceContract As clContract, oTargetContract As clContract, oLog As Object, oProgress As clProgressCallback)
    Dim nCount As Integer = 0
    If oTargetContract IsNot Nothing Then
      Dim oSelect As New clSQLQueryNew(xtbl.PV.Table, enSqlFlags.None)
      oSelect.Where.AddSimplePart("30620", oTargetContract.Key)
      oSelect.Where.AddSimplePart("30720", oTargetContract.Owner)
      oSelect.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("30630"))

      Dim oBulk As New clRowObjectsBulk()
      Dim oProvs As List(Of clProvision) = oSelect.GetRows(Of clProvision)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clProvision(db, rd))
      For Each oProv In oProvs
        ' The previous provision is read as a raw row so its update can join the same bulk.
        Dim oNewProv As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oProv.lIDPrevious, xtbl.PV.Table), False)
        oNewProv.SetFieldData("30009", True, False)
        oNewProv.SaveBulk(oBulk)

        'PB-Buchungen löschen:
        Dim oPBSelect As clSQLQueryNew = New clSQLQueryNew(xtbl.PB.Table, enSqlFlags.None)
        oPBSelect.Where.AddSimplePart("34630", oProv.lID)
        oPBSelect.Where.AddSimplePart("34620", oTargetContract.Key)
        oPBSelect.Where.AddSimplePart("34720", oTargetContract.Owner)
        For Each oRow In oPBSelect.GetRowDataList(oDataBlock)
          oRow.DeleteBulk(oBulk)

          'Neue Provision der alten Vertragsnummer zuordnen:
          Dim oPBSelect2 As clSQLQueryNew = New clSQLQueryNew(xtbl.PB.Table, enSqlFlags.None)
          oPBSelect2.Where.AddSimplePart("34630", oNewProv.Key)
          oPBSelect2.Where.AddSimplePart("34620", oSourceContract.Key)
          oPBSelect2.Where.AddSimplePart("34720", oSourceContract.Owner)
          ' For each deleted target booking, a counter booking on the previous provision and the
          ' source contract is searched by the negated field 34800 value; for example, a deleted
          ' 150.0 looks for -150.0. Only the first match with a non-empty field 34634 is deleted,
          ' and finding none is not an error.
          oPBSelect2.Where.AddSimplePart("34800", -oRow.FieldData("34800", Nothing).ValueDouble)
          oPBSelect2.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("34634"))

          Dim oNewRate As clRowData = oPBSelect2.GetFirstRowData(oDataBlock)
          If oNewRate IsNot Nothing Then oNewRate.DeleteBulk(oBulk)
        Next

        'Provision löschen:
        oProv.GetRow().DeleteBulk(oBulk)
      Next
      nCount = oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing).Count()
    End If
    If nCount > 0 Then LogProgress(_TF("Provisionen zurücksetzen ({0} Einträge)", nCount), oLog, oProgress)
  End Sub

  ''' <summary>
  ''' Deletes the target contract's depreciations whose start equals the contract's begin date; all
  ''' others stay. AfAEnde is cleared on each match before its delete is queued.
  ''' </summary>
  Private Shared Sub DeleteTargetDepreciations(oDataBlock As clDataBlock, oUT As clUebertragung, oTargetContract As clContract, oLog As Object, oProgress As clProgressCallback)

    Dim oSelect As New clSQLQueryNew(xtbl.AN.Table, enSqlFlags.None)
    oSelect.Where.AddSimplePart("6N620", oTargetContract.Key)
    oSelect.Where.AddSimplePart("6N999", oTargetContract.Owner)
    Dim oDepreciations As List(Of clDepreciation) = oSelect.GetRows(Of clDepreciation)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clDepreciation(db, rd))
    Dim oBulk As New clRowObjectsBulk
    For Each oDepreciation As clDepreciation In oDepreciations
      If oDepreciation.AfABeginn.HasValue AndAlso oDepreciation.AfABeginn.Value.Equals(MakeDate(oTargetContract.DateVertragsBeginn, Nothing)) Then
        oDepreciation.AfAEnde = Nothing
        oDepreciation.DeleteBulk(oBulk)
      End If
    Next
    ' The count comes from the bulk's delete list before saving, and Save is skipped when nothing
    ' matched.
    If oBulk.DeleteList.Count > 0 Then
      LogProgress(_TF("Übertragene Abschreibungen löschen ({0} Einträge)", oBulk.DeleteList.Count), oLog, oProgress)
      oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
    End If

  End Sub

#End Region

End Class
