''' <summary>
''' Builds and runs one SQL query that lists the KV bank accounts of the address behind an owner
''' record. That address is found through a table ID. Each row holds KV_Owner plus the default list
''' fields for "B2". An account matches when it belongs to the address itself or to one of its
''' linked child addresses. When the SB row names an address, the list is narrowed to that address
''' or to one account ID. Every text value put into the SQL is escaped by doubling single quotes.
''' </summary>
Public Class clDebitTransactionTools
  ''' <summary>
  ''' Liefert die Bankverbindungen, die als Kontoinhaber den übergebenen Adress-Link-Datensatz haben
  ''' </summary>
  ''' <param name="oOwnerTable">die Adresse, die als Kontoinhaber verwendet wird</param>
  Public Shared Function GetBankAccountsForLedgerAccountOwner(oDataBlock As clDataBlock, oOwnerTable As mdFieldmap.TableMap.Entry) As Object(,)
    Dim oOwnerRow As clRowData
    Dim strFieldList As New System.Text.StringBuilder("KV_Owner")
    Dim strAddressWhere As String = Nothing
    Dim strSQL As System.Text.StringBuilder
    Dim strDefaultListFields() As String

    ' Returns Nothing when the block holds no row for the owner table, so callers must handle a
    ' missing list.
    If Not oDataBlock.Rows.ContainsKey(oOwnerTable) Then
      Return Nothing
    End If

    ' The narrowing values come from the SB row, not from the owner row.
    oOwnerRow = oDataBlock.Rows(xtbl.SB.Table)

    strDefaultListFields = mdGlobals.Settings.DBProps.DefaultListFields("B2", True)
    For Each strField As String In strDefaultListFields
      strFieldList.Append(", ").Append((oDataBlock.FieldMap(strField).GetSQL()))
    Next
    ' The account ID in 656B2 is only used together with 656B0. For example, 656B0 = A1 and 656B2
    ' = K7 give "(KV_AddressID = 'A1' OR KV_ID = 'K7')".
    If IsNotEmpty(oOwnerRow.FieldData("656B0", Nothing).ValueString) Then
      strAddressWhere = "KV_AddressID = '" & EscapeSqlText(oOwnerRow.FieldData("656B0", Nothing).ValueString) & "'"
      If IsNotEmpty(oOwnerRow.FieldData("656B2", Nothing).ValueString) Then strAddressWhere = "(" & strAddressWhere & " OR KV_ID = '" & EscapeSqlText(oOwnerRow.FieldData("656B2", Nothing).ValueString) & "')"
    End If
    strSQL = New System.Text.StringBuilder
    strSQL.Append(String.Format("SELECT DISTINCT {0}", strFieldList.ToString).ToString & vbNewLine)
    strSQL.Append("FROM Agentur_AD_Adressen ad" & vbNewLine)
    strSQL.Append("LEFT OUTER JOIN Agentur_AD_Adressen link ON link.AD_ParentID = ad.AD_ID AND link.AD_Owner = ad.AD_Owner" & vbNewLine)
    ' The left join keeps addresses that have no children, which still match through ad.AD_ID.
    ' DISTINCT removes duplicate accounts when several link rows match.
    strSQL.Append("INNER JOIN Agentur_KV_Kontoverbindungen ON KV_AddressID IN (ad.AD_ID, link.AD_Link) AND KV_Owner = ad.AD_Owner" & vbNewLine)
    ' "20" filters by the address key and owner directly. "21" goes through booking types by
    ' BT_Owner, "2A" through companies by their short code, and "23" through billing firms by firm
    ' ID.
    Select Case oOwnerTable.TableID
      Case "20"
        strSQL.Append(String.Format("WHERE ad.AD_ID = '{0}' AND ad.AD_Owner = '{1}'", EscapeSqlText(oDataBlock.Rows(oOwnerTable).Key), EscapeSqlText(oDataBlock.Rows(oOwnerTable).Owner)) & vbNewLine)
      Case "21"
        strSQL.Append("INNER JOIN Fonds_BT_Buchungstypen ON BT_AddressID = ad.AD_ID AND BT_Vertrieb = ad.AD_Owner" & vbNewLine)
        strSQL.Append(String.Format("WHERE BT_Owner = '{0}'", EscapeSqlText(oDataBlock.Rows(oOwnerTable).Key)) & vbNewLine)
      Case "2A"
        strSQL.Append("INNER JOIN Agentur_GS_Gesellschaften ON ad.AD_ID = GS_AddressID AND ad.AD_Owner = GS_Owner" & vbNewLine)
        strSQL.Append(String.Format("WHERE GS_Kuerzel = '{0}'", EscapeSqlText(oDataBlock.Rows(oOwnerTable).Key)) & vbNewLine)
      Case "23"
        strSQL.Append("INNER JOIN Agentur_AF_Abrechnungsfirmen On ad.AD_ID = AF_AddressID And ad.AD_Owner = AF_Owner" & vbNewLine)
        strSQL.Append(String.Format("WHERE AF_FirmaID = '{0}'", EscapeSqlText(oDataBlock.Rows(oOwnerTable).Key)) & vbNewLine)
    End Select

    ' Nur Bankverbindungen für den Kunden zulassen.
    If IsNotEmpty(strAddressWhere) Then
      ' Appended after the WHERE clause of the chosen case.
      strSQL.Append("AND " & strAddressWhere)
    End If
    Return oDataBlock.DataEngine.GetListFromQuery(strSQL.ToString(), False, False, Nothing, True, -1)
  End Function

  Private Shared Function EscapeSqlText(oValue As Object) As String
    ' Convert.ToString turns Nothing into an empty string. For example, O'Neil becomes O''Neil.
    Return Convert.ToString(oValue).Replace("'", "''")
  End Function

End Class
