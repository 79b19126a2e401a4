' Enforces booking rules when rows of tables "60" and "61" are written, and updates related data
' afterwards. Run is called with flags that mark the call as before or after the write. Before the
' write, problems are collected in a StringBuilder and raised together as one clLocalizedException
' at the end. After the write, it updates the open amount of a referenced clOpos record, or offers
' to create balance rows in the SG table. GetFieldData resolves each field from the new row, then
' the old row, so checks on partial updates still see stored values.
Imports Microsoft.Extensions.Logging

Public Class clDataChangeEvent_GOBS_Security
    Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' Resolves a field by preferring the new row, but only when it actually carries that field;
    ''' otherwise it uses the old row. For example, an update that sends only 60004 still reads
    ''' 60003 from the old row. If both rows are Nothing, it returns a field holding Nothing, so
    ''' callers can read ValueString or ValueInteger without null checks.
    ''' </summary>
    Private Function GetFieldData(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As clRowData.clFieldData
        Dim oFM = oDataBlock.FieldMap(strFieldID)
        Dim oFD As clRowData.clFieldData
        If Not oRowNew Is Nothing AndAlso oRowNew.Fields.Contains(oFM) Then
            oFD = oRowNew.FieldData(oFM)
        ElseIf Not oRowOld Is Nothing Then
            oFD = oRowOld.FieldData(oFM)
        Else
            oFD = New clRowData.clFieldData(oFM, Nothing)
        End If
        Return oFD
    End Function

    ''' <summary>
    ''' Returns True when the resolved field's string value is Nothing or empty, using the same
    ''' new-then-old precedence as GetFieldData.
    ''' </summary>
    Private Function FieldEmpty(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As Boolean
        Dim oFD = GetFieldData(oDataBlock, oRowOld, oRowNew, strFieldID)
        Return String.IsNullOrEmpty(oFD.ValueString)
    End Function

    Public Overrides Function Run(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' If takes oRowNew unless it is Nothing, so the table is found whether only the new row,
        ' only the old row or both are supplied.
        Dim oTbl = If(oRowNew, oRowOld).Table
        Dim sError As New System.Text.StringBuilder
        ' Messages before the write get the checks, messages after it the export follow-up.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then
            ' Checks are chosen by table ID; tables other than "60" and "61" pass through without
            ' checks.
            Select Case oTbl.TableID
                Case "60"
                    ' Mandatory-field rules apply to inserts and updates only. Each failure is
                    ' appended rather than thrown, so the user sees every problem at once.
                    If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT OrElse oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE Then
                        Dim intKonto = GetFieldData(oDataBlock, oRowOld, oRowNew, "60661").ValueInteger
                        Dim intGegenkonto = GetFieldData(oDataBlock, oRowOld, oRowNew, "60008").ValueInteger
                        ' An account value of 0 counts as missing, because ValueInteger gives 0
                        ' for an empty field.
                        If intKonto = 0 Then
                            sError.AppendLine(_T("- Konto ist ein Pflichtfeld"))
                        End If
                        If intGegenkonto = 0 Then
                            sError.AppendLine(_T("- Gegenkonto ist ein Pflichtfeld"))
                        End If
                        ' The intKonto <> 0 guard stops a second message when both accounts are 0,
                        ' since both were already reported as missing.
                        If intKonto <> 0 AndAlso intKonto = intGegenkonto Then
                            sError.AppendLine(_T("- Konto und Gegenkonto dürfen nicht identisch sein"))
                        End If

                        If String.IsNullOrEmpty(GetFieldData(oDataBlock, oRowOld, oRowNew, "60003").ValueString) Then
                            sError.AppendLine(_T("- Buchungstext ist ein Pflichtfeld"))
                        End If
                        If String.IsNullOrEmpty(GetFieldData(oDataBlock, oRowOld, oRowNew, "60664").ValueString) Then
                            sError.AppendLine(_T("- Währung ist ein Pflichtfeld"))
                        End If

                        ' A nullable value separates a missing amount from 0. Zero is rejected
                        ' only while the GOBSEnforceAmountNonZero setting is on.
                        Dim dAmount = GetFieldData(oDataBlock, oRowOld, oRowNew, "60004").ValueDecimalNullable
                        If Not dAmount.HasValue Then
                            sError.AppendLine(_T("- Betrag ist ein Pflichtfeld"))
                        ElseIf Settings.DBProps.GOBSEnforceAmountNonZero.Value AndAlso dAmount.Value = 0 Then
                            sError.AppendLine(_T("- Betrag darf nicht 0 sein"))
                        End If

                        'GOBS prüfung auf geschloßene Periode
                        Dim strProduct = If(oRowNew, oRowOld).Owner
                        Dim dDatum = GetFieldData(oDataBlock, oRowOld, oRowNew, "60800").ValueDateNullable
                        ' The closing date is cached per owner under the key
                        ' "<owner>_JournalUntil". clAccountingMandator is created only when the
                        ' cache has no entry for that key.
                        Dim oJLock = oDataBlock.GetDataEngine.Cache.GetCacheEntryOrCreate(Of Date?)(String.Format("{0}_JournalUntil", strProduct), {"24"}, Function() New clAccountingMandator(oDataBlock, strProduct).JournalUntil)
                        ' Date.MinValue is treated the same as a missing date.
                        If Not dDatum.HasValue OrElse (dDatum.HasValue AndAlso dDatum.Value = DateTime.MinValue) Then
                            sError.AppendLine(_T("- Belegdatum ist ein Pflichtfeld"))
                        ElseIf oJLock.HasValue AndAlso oJLock > DateTime.MinValue AndAlso dDatum <= oJLock AndAlso oSQL.Fields.Exists("60800") Then
                            ' Updates are always checked. Inserts are checked only when the raw
                            ' 60000 value starts with the SystemChar setting.
                            If Not (oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT AndAlso Not oSQL.GetRawValue("60000").StartsWith(Settings.DBProps.SystemChar.Value)) Then
                                ' When DebugMode(True) is true, the closed-period message is not
                                ' added, so such writes go through.
                                If Not mdTools.DebugMode(True) Then
                                    sError.AppendLine(_TF("- Belegdatum liegt in einer geschlossenen Periode, Produkt '{0}' geschlossen bis zum {1}", strProduct, oJLock.Value.ToShortDateString))
                                End If
                            End If
                        End If
                    End If
                    ' A non-empty 60801 in the old row marks a fixed booking. It is read from the
                    ' old row directly, so it reflects the stored state and not the incoming
                    ' change.
                    If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE AndAlso Not oRowOld Is Nothing Then
                        Dim dtmJournalisiert As Date? = oRowOld.FieldData("60801").ValueDateNullable
                        If Not dtmJournalisiert Is Nothing Then
                            'Festgeschriebene Buchung -> Verboten
                            Dim lstFields As String() = {"60620", "60661", "60003", "60004", "60006", "60664", "60008", "60668", "60800", "60801", "60802", "60807", "60808", "60809", "60999"}
                            For Each strFieldID In lstFields
                                Dim oFM = FieldMap(strFieldID)
                                ' Only fields present in the diff row are reported, so an update
                                ' to a fixed booking that touches none of the listed fields still
                                ' succeeds. Each changed listed field adds its own line.
                                If oDiffRow.Fields.Contains(oFM) Then
                                    sError.AppendLine(_T("- Das Feld " & oFM.FriendlyName & " darf in festgeschriebenen Buchungen nicht verändert werden"))
                                End If
                            Next
                        End If
                    ElseIf oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE AndAlso Not oRowOld Is Nothing Then
                        ' Deleting a fixed booking is rejected through the error collected below.
                        ' The later steps of this branch still run before that error is thrown.
                        Dim dtmJournalisiert As Date? = oRowOld.FieldData("60801").ValueDateNullable
                        If Not dtmJournalisiert Is Nothing Then
                            'Festgeschriebene Buchung -> Verboten
                            sError.AppendLine(_T("- Buchung ist bereits festgeschrieben"))
                        End If

                        ' During a fonds-transaction-set delete, this branch returns Nothing
                        ' immediately for the row matching the transaction number and owner, or
                        ' for any identifier in AdditionalDeleteTransactionsIds. That skips the
                        ' remaining steps and the final throw, including a fixed-booking error
                        ' appended just above.
                        Dim oTransInfo = TryCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clDeleteFondsTransactionSetTransactionInfo)
                        If Not oTransInfo Is Nothing Then
                            Dim iTANr = oRowOld.FieldData("60006").ValueInteger
                            If iTANr = MakeInt(oTransInfo.TransactionNumber) AndAlso oRowOld.Owner = oTransInfo.TransactionId.Owner Then
                                Return Nothing
                            End If
                            If oTransInfo.AdditionalDeleteTransactionsIds.Contains(oRowOld.Identifier) Then
                                Return Nothing
                            End If
                        End If

                        ' A non-empty result means the open items could not be adjusted
                        ' automatically for this deletion. The returned entries are added to the
                        ' message text.
                        Dim lstDummies = clFondsTransactionDeleteInteraction.UpdateOposForTransactionDeleteNonActive(oDataBlock, oRowOld.Identifier)
                        If lstDummies.Count > 0 Then
                            ' In a normal delete this throws at once, bypassing the collected
                            ' errors. While synchronizing, it only logs and lets the delete
                            ' continue.
                            If (lType And clDataChangeEventMgr.enChangeEventMessageType.Synchronizing) = clDataChangeEventMgr.enChangeEventMessageType.NoFlags Then
                                Throw New clLocalizedException("Löschen fehlgeschlagen: " & vbCrLf & "Die Buchung muss über den Stapelbuchungsdialog gelöscht werden." & vbCrLf & "{0}", String.Join(vbCrLf, lstDummies.ToArray()))
                            Else
                                mdTracer.Trace(LogLevel.Information, "clDataChangeEvent_GOBS_Security:Import deleted transaction from sync", _TF("Import einer gelöschten Buchung {0} aus dem Sync, bei dem die offenen Posten nicht automtisch angepasst werden können." & vbCrLf & "{1}", oRowOld.Identifier.WebFullID, String.Join(vbCrLf, lstDummies.ToArray())))
                            End If
                        End If

                        ' Clears 34360 on every PB row whose 34360 holds this row's key and whose
                        ' 34623 holds its owner. All changes go into one bulk, which is saved
                        ' after the loop.
                        Dim oSQLRem As New clSQLQueryNew(xtbl.PB.Table)
                        oSQLRem.Where.AddSimplePart("34360", oRowOld.Key)
                        oSQLRem.Where.AddSimplePart("34623", oRowOld.Owner)
                        Dim oBulk As New clRowObjectsBulk
                        For Each oRow In oSQLRem.GetRowDataList(oDataBlock)
                            oRow.SetFieldData("34360", Nothing)
                            oRow.SaveBulk(oBulk)
                        Next
                        oBulk.Save(oDataBlock)
                    End If
                Case "61"
                    If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE Then
                        'prüfung auf Buchungen zu einen gelöschen Stammdaten
                        If Not String.IsNullOrEmpty(mdTypes.MakeText(oDataBlock.GetDom("60000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"60999", oRowOld.Owner}, New String() {"60661", oRowOld.Key}}), ""))) Then
                            sError.AppendLine("- Es sind Buchungen mit diesem Konto vorhanden")
                        End If
                        If Not String.IsNullOrEmpty(mdTypes.MakeText(oDataBlock.GetDom("60000", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory(New String()() {New String() {"60999", oRowOld.Owner}, New String() {"60008", oRowOld.Key}}), ""))) Then
                            sError.AppendLine("- Es sind Buchungen mit diesem Gegenkonto vorhanden")
                        End If
                    End If
            End Select
        ElseIf (lType And clDataChangeEventMgr.enChangeEventMessageType.After) > 0 Then
            Select Case oTbl.TableID
                Case "60"
                    ' After an insert, the open amount is recalculated only when the amount and
                    ' 6066M are set and the referenced clOpos identifier exists. Each failed
                    ' condition leaves the Select with Exit Select.
                    If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT Then
                        Dim dAmount = GetFieldData(oDataBlock, oRowOld, oRowNew, "60004")
                        If dAmount.Empty Then Exit Select
                        Dim oOpos = GetFieldData(oDataBlock, oRowOld, oRowNew, "6066M")
                        If oOpos.Empty Then Exit Select
                        Dim oClOpos = New clOpos(oDataBlock, GetFieldData(oDataBlock, oRowOld, oRowNew, "6066M").ValueString, oRowNew.Owner)
                        If Not oDataBlock.GetDataEngine.CheckIDExists(oClOpos.Identifier) Then Exit Select
                        'Zahlart pruefen
                        Dim iBuchungARF = GetFieldData(oDataBlock, oRowOld, oRowNew, "60814")
                        ' When 60814 is set, the update is skipped if 60660 is also set. When
                        ' 60814 is empty, 60660 is not consulted.
                        If Not iBuchungARF.Empty Then
                            Dim iAutomatischeZahlung = GetFieldData(oDataBlock, oRowOld, oRowNew, "60660")
                            If Not iAutomatischeZahlung.Empty Then Exit Select
                        End If
                        ' Save is called only when UpdateOpenAmount returns True.
                        If Not oClOpos.UpdateOpenAmount Then Exit Select
                        oClOpos.Save()
                    ElseIf oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE AndAlso oDiffRow.ContainsField("60004") Then
                        Dim oOpos = GetFieldData(oDataBlock, oRowOld, oRowNew, "6066M")
                        If oOpos.Empty Then Exit Select
                        Dim oClOpos = New clOpos(oDataBlock, GetFieldData(oDataBlock, oRowOld, oRowNew, "6066M").ValueString, oDiffRow.Owner)
                        If Not oDataBlock.GetDataEngine.CheckIDExists(oClOpos.Identifier) Then Exit Select
                        If Not oClOpos.UpdateOpenAmount Then Exit Select
                        oClOpos.Save()
                    End If
                Case "61"
                    Select Case oSQL.StatementType
                        Case clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                            ' Nothing is done while the ApplyConfig flag is set, so the dialog
                            ' below is not shown then.
                            If (lType And clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig) = clDataChangeEventMgr.enChangeEventMessageType.NoFlags Then
                                Dim iOldBuchungsGruppeId = oRowOld.FieldData("6166B").ValueInteger
                                Dim iNewBuchungsGruppeId = oRowNew.FieldData("6166B").ValueInteger
                                ' Runs only when 6166B differs between the old and new row. A
                                ' change to or from an empty value also counts, since empty reads
                                ' as 0.
                                If iOldBuchungsGruppeId <> iNewBuchungsGruppeId Then
                                    'Komfortfunktion: Wurde die Buchungsgruppe am Konto geändert, fragen wir nach ob wir auch online die (im Konto) bisher zugewiesenen Salden aktualisieren sollen auf die neu zugewiesene Buchungsgruppe

                                    Dim sqlSaldenDerAlten = New clSQLQueryNew(xtbl.SG.Table)
                                    ' The subquery returns the distinct 6D66C values whose rows
                                    ' use the old group. The outer query loads every SG row of the
                                    ' same owner for those values, whatever their group.
                                    sqlSaldenDerAlten.Distinct = True
                                    sqlSaldenDerAlten.Fields.Add("6D66C")
                                    sqlSaldenDerAlten.Where.AddSimplePart("6D999", oRowOld.Owner)
                                    sqlSaldenDerAlten.Where.AddSimplePart("6D66B", iOldBuchungsGruppeId)
                                    Dim sqlDieSalden = New clSQLQueryNew(xtbl.SG.Table)
                                    sqlDieSalden.Where.AddSimplePart("6D999", oRowOld.Owner)
                                    sqlDieSalden.Where.AddSimplePart("6D66C", sqlSaldenDerAlten, enClause_Operator.Clause_IN)
                                    Dim lstSalden = sqlDieSalden.GetRowDataList(oDataBlock)

                                    Dim lstAlreadyHaveNewGruppe As New List(Of Integer)
                                    Dim dicHaveOldGroup As New Dictionary(Of Integer, List(Of Integer))
                                    ' Maps each 6D66C value to the groups found for it. It also
                                    ' records which values already have a row with the new group,
                                    ' adding each value at most once.
                                    lstSalden.ForEach(Sub(row)
                                                          Dim iSaldoKontoID = row.FieldData("6D66C").ValueInteger
                                                          dicHaveOldGroup.TryAdd(iSaldoKontoID, New List(Of Integer))
                                                          Dim iBuchungsGruppeId = row.FieldData("6D66B").ValueInteger
                                                          dicHaveOldGroup(iSaldoKontoID).Add(iBuchungsGruppeId)
                                                          If iBuchungsGruppeId = iNewBuchungsGruppeId AndAlso Not lstAlreadyHaveNewGruppe.Contains(iSaldoKontoID) Then
                                                              lstAlreadyHaveNewGruppe.Add(iSaldoKontoID)
                                                          End If
                                                      End Sub)

                                    ' For example, if accounts 5 and 7 had the old group and 7
                                    ' already has the new one, then 1 < 2 and the question is
                                    ' asked; only account 5 gets a new row. When every account
                                    ' already has the new group, no question is shown.
                                    If lstAlreadyHaveNewGruppe.Count < dicHaveOldGroup.Keys.Count Then
                                        ' New rows are created only when ShowInfo returns 1000.
                                        If mdTools.ShowInfo(Nothing, _T("Aktualisierung der Salden"), _T("Sollen alle Salden mit dem neuen Buchungskonto aktualisiert werden, in denen die bisherige Buchungsgruppe zugewiesen war?"),,, {_T("Ja"), _T("Abbrechen")}) = 1000 Then
                                            'Wir erstellen für solche Konten die es bisher noch nicht gab die Salden
                                            Dim oBulk As New clRowObjectsBulk
                                            For Each keyValue In dicHaveOldGroup
                                                Dim iSaldoKontoID = keyValue.Key
                                                If lstAlreadyHaveNewGruppe.Contains(iSaldoKontoID) Then
                                                    Continue For
                                                End If
                                                ' Each new SG row gets the old row's owner, the new
                                                ' group and the account. Rows that still hold the
                                                ' old group are left unchanged.
                                                Dim oRow = clRowData.GetRowForAddNew(oDataBlock, xtbl.SG.Table, oRowOld.Owner)
                                                oRow.SetFieldData("6D66B", iNewBuchungsGruppeId)
                                                oRow.SetFieldData("6D66C", iSaldoKontoID)
                                                oRow.SaveBulk(oBulk)
                                            Next
                                            oBulk.Save(oDataBlock)
                                        End If
                                    End If
                                End If
                            End If
                    End Select
            End Select
        End If
        ' Every message collected in the before phase is raised in one exception. The message list
        ' starts on a new line after the prefix.
        If sError.Length > 0 Then
            Throw New clLocalizedException("Speichern fehlgeschlagen: {0}", vbCrLf & sError.ToString)
        End If
        ' Run returns Nothing on every path that does not throw.
        Return Nothing
    End Function
End Class
