' Wraps one holding row of table "80", keyed by BetNr and owner, and answers questions that hang
' off it. Saldos and value sums go to shared helpers with the data block, Owner and BetNr.
' Contracts, third-party rights and holdings are read by building clSQLQueryNew filters and
' turning each reader row into an object on the same data block. ChangeBetNr runs several blocking
' checks before it renames or merges the row through clDataEngine. GetInternalHoldings instead
' builds raw SQL for a date period and returns a DataTable.
Imports System.Data.Common
Imports eAgentur.mdTools
Imports eAgentur.mdGlobals
Imports eAgentur.mdPublicEnums
Imports eAgentur.xtbl


''' <summary>
''' Content class for a holding
''' </summary>
Public Class clHolding
  Inherits clRowObjectsBase

  ''' <summary>
  ''' Bound to field 80000, the same field the "10" branch of GetThirdPartyRights matches against
  ''' the identifier key.
  ''' </summary>
  <FieldID("80000")> Public Property BetNr As String

  ''' <summary>
  ''' Table-ID
  ''' </summary>
  Public Overrides ReadOnly Property TableID As String
    Get
      ' Same table ID that CurrentHolding reads from the data block and that ChangeBetNr uses for
      ' the new identifier.
      Return "80"
    End Get
  End Property

  ''' <summary>
  ''' Create a new holding
  ''' </summary>
  Sub New()
    'Nothing
  End Sub

  ''' <summary>
  ''' Create a new holding
  ''' </summary>
  ''' <param name="oDataBlock"></param>
  Sub New(ByVal oDataBlock As clDataBlock)
    MyBase.New(oDataBlock)
  End Sub

  Sub New(ByVal oDataBlock As clDataBlock, ByVal strBetNr As String, strOwner As String)
    ' Builds the row identifier from holding number and owner for the BN table before the base
    ' class loads or prepares the row.
    MyBase.New(oDataBlock, New clRowIdentifier(strBetNr, strOwner, xtbl.BN.Table))
  End Sub

  ''' <summary>
  ''' Create a new holding
  ''' </summary>
  ''' <param name="oDataBlock">Datablock</param>
  ''' <param name="oRI">Row-Identifier</param>
  Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
    MyBase.New(oDataBlock, oRI)
  End Sub

  ''' <summary>
  ''' Create a new holding
  ''' </summary>
  ''' <param name="oDataBlock"></param>
  ''' <param name="oRow"></param>
  Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
    MyBase.New(oDataBlock, oRow)
  End Sub

  Public Overrides Sub SetDefaults()
    MyBase.SetDefaults()

    ' Runs after the base defaults, filling owner field 80710 with the default owner of the KU
    ' table.
    SetField("80710", xtbl.KU.Table.DefaultOwner())

  End Sub

  Sub CurrentHolding()
    ' Takes the data block's current "80" row instead of querying the database.
    FillObject(DataBlock.GetRow("80"))
  End Sub

  ''' <summary>
  ''' Filled once on the first GetCustomer call and then reused, even if BetNr changes afterwards.
  ''' </summary>
  Private moCustomer As clCustomer = Nothing

  Public Function GetCustomer() As clCustomer
    If moCustomer Is Nothing Then
      ' The customer is looked up by the holding number, not by a separate customer field.
      moCustomer = New clCustomer(DataBlock, BetNr)
    End If
    Return moCustomer
  End Function

  ''' <summary>
  ''' Gets the saldo of a kind
  ''' </summary>
  ''' <param name="lType">Kind of saldo</param>
  ''' <param name="UntilDate">Date which single transactions could be ignored</param>
  ''' <param name="FromDate">Date which single transactions could be ignored</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetSaldo(ByVal lType As clContract.enSaldoArt, Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing) As [Decimal]
    ' An omitted date arrives as Date's default value and is passed on unchanged; the helper
    ' decides how such a date is treated.
    Return GetSaldoBet(DataBlock, Owner, lType, UntilDate, FromDate, BetNr)
  End Function

  ''' <summary>
  ''' Gets the saldo of a kind
  ''' </summary>
  ''' <param name="nType">Kind of saldo. If type = -1 then the saldo of all transactions are returned</param>
  ''' <param name="UntilDate">Date which single transactions could be ignored</param>
  ''' <param name="FromDate">Date which single transactions could be ignored</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetSaldo(ByVal nType As Integer, Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing) As [Decimal]
    ' Same as the enum overload, but takes a raw integer type so callers can pass values outside
    ' the enum.
    Return GetSaldoBet(DataBlock, Owner, nType, UntilDate, FromDate, BetNr)
  End Function

  ''' <summary>
  ''' Lists of the saldos with the transaction-types
  ''' </summary>
  ''' <param name="UntilDate">Date which single transactions could be ignored</param>
  ''' <param name="FromDate">Date which single transactions could be ignored</param>
  ''' <returns>Saldo list</returns>
  ''' <remarks></remarks>
  Public Function GetSaldoList(Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing) As Dictionary(Of Integer, [Decimal])
    ' The dictionary is keyed by transaction type, each entry holding that type's saldo.
    Return GetSaldoListBet(DataBlock, Owner, UntilDate, FromDate, BetNr)
  End Function

  ''' <summary>
  ''' Returns one holding per row matched by any of the given identifiers, in reader order.
  ''' </summary>
  Friend Shared Function GetHoldings(DataBlock As clDataBlock, arrRI() As clRowIdentifier) As clHolding()
    Dim oSQL As New clSQLQueryNew
    oSQL.From.Table = BN.Table
    ' OR logic makes each identifier part an alternative, so a row matching any one of them is
    ' returned.
    oSQL.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
    For Each oRI In arrRI
      oSQL.Where.AddSimplePart(oRI)
    Next

    Dim col As New List(Of clHolding)
    Using drOrders As DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(oSQL)
      While drOrders.Read
        col.Add(New clHolding(DataBlock, New clRowData(drOrders)))
      End While
    End Using

    Return col.ToArray

  End Function

  Public Function GetValueSum(strValueType As String, Optional UntilDate As Date? = Nothing, Optional FromDate As Date? = Nothing, Optional strValueTypeExt As String = Nothing, Optional strEvent As String = Nothing) As Decimal
    ' The Nothing argument leaves that filter unset, so the sum is narrowed only by owner, BetNr
    ' and the optional filters.
    Return mdFondsTransactions.GetValueSum(DataBlock, Owner, strValueType, UntilDate, FromDate, Nothing, BetNr, strValueTypeExt, strEvent)
  End Function

  Public Function GetThirdPartyRights(Optional ByVal dDate As Date = Nothing) As List(Of clThirdPartyRight)
    Return GetThirdPartyRights(DataBlock, Identifier, dDate)
  End Function

  Public Shared Function GetThirdPartyRights(ByVal oDataBlock As clDataBlock, ByVal ri As clRowIdentifier, Optional ByVal dDate As Date = Nothing) As List(Of clThirdPartyRight)
    Dim col As New List(Of clThirdPartyRight)
    ' A missing identifier yields an empty list without touching the database.
    If (ri Is Nothing) Then Return col
    Dim oSQL As New clSQLQueryNew

    ' An omitted date means rights valid today.
    If dDate = Nothing Then dDate = Date.Today

    oSQL.From.Table = DR.Table
    oSQL.From.AddTable(VT.Table, JOIN_TYPE.LEFT_JOIN)
    oSQL.Fields.AddRange(DR.Table.Fields)
    oSQL.Sort.Add("2E000")
    oSQL.Sort.Add("2E800")
    ' The two conditions form a validity window. A right matches when its start 2E801 is on or
    ' before the date, or empty, and its end 2E802 is on or after the date, or empty, so
    ' open-ended rights always pass.
    oSQL.Where.AddSimplePart("2E801", dDate, enClause_Operator.Clause_EqualorLessorNull)
    oSQL.Where.AddSimplePart("2E802", dDate, enClause_Operator.Clause_EqualorGreaterorNull)

    Select Case ri.TableID
      Case "20"
        ' Alle Vertragsberechtigungen, die direkt angesprochen sind, oder die Beteiligungen des Vertrages betrifft
        Dim oOr As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
        ' A contract identifier first matches rights attached directly to that contract via 2E620.
        oOr.AddSimplePart("2E620", ri.Key)

        Dim oAnd As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND)
        Dim sql As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
        sql.Fields.Add(VT.BETNR)
        sql.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(ri))

        ' The second alternative takes rights on the contract's holding: 2E680 must be in the
        ' BETNR of the contract selected by the identifier.
        oAnd.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap.Item("2E680"), sql))

        Dim oHoldingRights As New clSQLQueryNew(DR.Table)
        oHoldingRights.Fields.Add(New clSQLQueryNew.clGroupFunctionField("2E000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        oHoldingRights.Where.AddSimplePart("2E999", ri.Owner)

        Dim sql1 As New clSQLQueryNew(VT.Table)
        sql1.Fields.Add("20000")
        sql1.Where.AddSimplePart(VT.OWNER, ri.Owner)
        sql1.Where.Parts.Add(New clSQLQueryNew.clConditionIn(VT.BETNR, sql))

        ' Counts rights of the same owner on any contract of that holding, with 2E620 in the
        ' contracts found by sql1.
        oHoldingRights.Where.Parts.Add(New clSQLQueryNew.clConditionIn("2E620", sql1))
        ' The count query is embedded as SQL text and compared with 0. Holding-level rights
        ' therefore appear only while no contract of the holding has its own rights.
        oAnd.Parts.Add(New clSQLQueryNew.clConditionComplex(
                   " ( " & oHoldingRights.GetSQL & " ) ",
                   "0", enClause_Operator.Clause_Equals))

        oOr.Parts.Add(oAnd)

        oSQL.Where.Parts.Add(oOr)
        oSQL.Where.AddSimplePart("2E999", ri.Owner)

      Case "80"
        ' Alle Vertragsberechtigungen, die direkt angesprochen sind, oder die Beteiligungen des Vertrages betrifft
        Dim oOr As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
        ' For a holding identifier, rights whose joined contract has this holding number match
        ' directly.
        oOr.AddSimplePart(VT.BETNR, ri.Key)

        Dim oAndHoldings As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND)
        oAndHoldings.AddSimplePart("2E680", ri.Key)

        Dim oHoldingRights As New clSQLQueryNew(DR.Table)
        oHoldingRights.Fields.Add(New clSQLQueryNew.clGroupFunctionField("2E000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        oHoldingRights.Where.AddSimplePart("2E999", ri.Owner)

        Dim sqlContracts As New clSQLQueryNew(VT.Table)
        sqlContracts.Fields.Add("20000")
        sqlContracts.Where.AddSimplePart(VT.OWNER, ri.Owner)
        sqlContracts.Where.AddSimplePart(VT.BETNR, ri.Key)

        ' As in the contract case, holding-level rights via 2E680 are added only when the count of
        ' rights on this holding's contracts is 0.
        oHoldingRights.Where.Parts.Add(New clSQLQueryNew.clConditionIn("2E620", sqlContracts))
        oAndHoldings.Parts.Add(New clSQLQueryNew.clConditionComplex(" ( " & oHoldingRights.GetSQL & " ) ",
                                                                    "0", enClause_Operator.Clause_Equals))

        oOr.Parts.Add(oAndHoldings)

        ' Alle Vertragsberechtigungen zu Verträgen der ausgewählten Beteiligung
        oSQL.Where.Parts.Add(oOr)
        oSQL.Where.AddSimplePart("2E999", ri.Owner)

      Case "10"
        Dim oOr As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
        ' Joining BN lets the filter test holding fields 80000 and 80710 next to the contract
        ' fields.
        oSQL.From.AddTable(BN.Table, JOIN_TYPE.LEFT_JOIN)

        Dim oAndHolding As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND)
        ' Customer identifiers match on the holding side or the contract side, each paired with
        ' the customer's owner field. No 2E999 owner filter is added in this branch.
        oAndHolding.AddSimplePart("80000", ri.Key)
        oAndHolding.AddSimplePart("80710", ri.Owner)
        oOr.Parts.Add(oAndHolding)

        Dim oAndContract As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND)
        oAndContract.AddSimplePart(VT.BETNR, ri.Key)
        oAndContract.AddSimplePart("20710", ri.Owner)
        oOr.Parts.Add(oAndContract)

        oSQL.Where.Parts.Add(oOr)

      ' The dummy table ends the call with the empty list. Any other table ID falls through and
      ' runs the query with only the validity window.
      Case DummyTable.TableID

        Return col

    End Select

    Using drRights As DbDataReader = oDataBlock.DataEngine.GetDataReaderFromQuery(oSQL)
      ' A reader that comes back as Nothing leaves the list empty instead of failing.
      If (drRights Is Nothing) = False Then
        While drRights.Read
          col.Add(New clThirdPartyRight(oDataBlock, New clRowData(drRights)))
        End While
      End If
    End Using

    Return col
  End Function


  Friend Function GetContracts(bCheckRight As Boolean) As List(Of clContract)
    Dim oSQL As New clSQLQueryNew
    oSQL.From.Table = VT.Table
    oSQL.Where.AddSimplePart(VT.BETNR, BetNr)
    oSQL.Where.AddSimplePart(VT.OWNER, Owner)
    ' The rights filter for table "20" is applied only when bCheckRight is set and the rights
    ' manager returns a condition. If the parsed expression is empty, it is skipped.
    Dim strCheck As String = RightsManager.GetFilterCondition("20")
    If (String.IsNullOrEmpty(strCheck) = False) Then
      If bCheckRight Then
        Dim oCondition As New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(DataBlock, strCheck))
        If String.IsNullOrEmpty(oCondition.Expression) = False Then oSQL.Where.Parts.Add(oCondition)
      End If
    End If
    Return oSQL.GetRows(Of clContract)(DataBlock, Function(db, rd) New clContract(db, rd))
  End Function

  Public Function ChangeBetNr(strNewID As String) As clRowIdentifier
    ' Re-assigning to the current number is refused with an info message.
    If strNewID = BetNr Then
      ShowInfo(_TF("Ein Umhängen der Beteiligung {0} von KundenNr. {1} auf KundenNr. {1} ist nicht zulässig, da es sich dabei um den ursprünglichen Vertragsinhaber / Kunden handelt!", Owner, BetNr))
      Return Nothing
    End If

    '1. Entscheidung: welche Tabellen sind in Frage?
    Dim lstDenied As TableMap.Entry() = {
      ZK.Table, DR.Table
    }
    For Each tbl In lstDenied
      Using oSQL As New clSQLQueryNew(tbl)

        ' Joins each blocking table to this row's identifier. Any matching ZK or DR row stops the
        ' move and reports the row count.
        oSQL.Where.AddJoinPart(Row.Identifier, oSQL.From.Table)

        Dim nRows As Integer = oSQL.GetRows(DataBlock).Count
        If nRows > 0 Then
          ShowError(_TF("Die Beteiligung {0} kann nicht umgehängt werden, da {2} {1} auf Beteiligungs-/Vertragsebene existieren.", BetNr, tbl.FriendlyName, nRows))
          Return Nothing
        End If
      End Using
    Next
    Using oSQL As New clSQLQueryNew(AD.Table)

      Dim oCustomer As clCustomer = GetCustomer()
      ' Any address row with the customer's AddressID and this owner also blocks the move.
      oSQL.Where.AddSimplePart(AD.ID, oCustomer.AddressID)
      oSQL.Where.AddSimplePart(AD.OWNER, Owner)

      Dim nRows As Integer = oSQL.GetRows(DataBlock).Count
      If nRows > 0 Then
        ShowError(_TF("Der Vertrag {0} kann nicht umgehängt werden, da {2} {1} auf Beteiligungs-/Vertragsebene existieren.", BetNr, _T("Adressen/Rollen"), nRows))
        Return Nothing
      End If
    End Using

    ' Passing False checks every contract of the holding, whatever the user's rights. A field
    ' absent from FieldMap is skipped, and any filled one blocks the move.
    For Each oContract In GetContracts(False)
      For Each fld In {"206B0", "206B2", "20813", "20814"}
        If FieldMap.ContainsKey(fld) = False Then Continue For
        If oContract.Row.FieldData(fld).Empty = False Then
          ShowError(_TF("Der Vertrag {0} kann nicht umgehängt werden, da im Vertragsfeld {1} eine Auswahl getroffen ist.", oContract.VertragsNr, FieldMap.Item(fld).FriendlyName))
          Return Nothing
        End If
      Next
    Next

    Try
      Dim oNewID As New clRowIdentifier(strNewID, Owner, "80")
      Dim eRes As clDataEngine.enDataChangeResult
      'Hier die neue Nummer
      If DataBlock.QueryRow(oNewID).Status = clRowData.enRowStatus.enPreparedForAdding Then
        eRes = clDataEngine.ChangeRecordID(DataBlock, Row, oNewID)
      Else
        eRes = clDataEngine.EliminateRecord(DataBlock, Row, oNewID)
      End If
      ' Only enDataChangeOK returns the new identifier. Every other result shows its message, or
      ' none, and falls through to Nothing.
      Select Case eRes
        Case clDataEngine.enDataChangeResult.enDataChangeOK
          Return oNewID
        Case clDataEngine.enDataChangeResult.enCannotChangeID
          ShowError(_T("Der Datensatz konnte nicht umbenannt werden!"))
        Case clDataEngine.enDataChangeResult.enIDAlreadyExists
          ShowError(_TF("Ein Datensatz mit der ID '{0}' ist bereits vorhanden.", strNewID))
        Case clDataEngine.enDataChangeResult.enTargetRecordDirtyInDeletedTable
          ShowError(_T("Der Datensatz konnte nicht umbenannt werden", Nothing) & vbNewLine & _T("Die Zielnummer existiert bereits als unsynchronisierte Lösung!" & vbNewLine & "Die Tabelle muss erst synchronisiert werden", Nothing))
      End Select
    Catch ex As Exception
      ' Rolls back any open transaction before reporting, so a half-done change is not left
      ' pending.
      DataBlock.ExecLayer.RollbackTransIfTransRunning
      ShowError(ex, _TF("Der Beteiligung {0} kann nicht umgehängt werden, es ist ein Fehler aufgetreten.", BetNr), True)
    End Try
    Return Nothing
  End Function

  Public Shared Function GetInternalHoldings(oDataBlock As clDataBlock, strAddressId As String, nFromYear As Integer, oTaxFromDate As Date?, oTaxToDate As Date?) As Data.DataTable
    ' Zeitraum definieren
    Dim nTaxYear = nFromYear
    ' Years below 1900 are raised to 1900. With nFromYear 0 and no explicit dates, the period is
    ' 1900-01-01 to 1900-12-31. Explicit dates override either bound.
    If nTaxYear < 1900 Then nTaxYear = 1900
    Dim dFromDate = If(oTaxFromDate.HasValue, oTaxFromDate.Value, New Date(nTaxYear, 1, 1))
    Dim dToDate = If(oTaxToDate.HasValue, oTaxToDate.Value, New Date(nTaxYear, 12, 31))

    ' A contract counts when it begins by the period end and its end date, read as far future when
    ' null, is on or after the period start. The address matches directly or as parent of an
    ' address linked to it. Rows are grouped per VT_MgNr and sorted by the earliest begin.
    Dim strSQL = String.Format("SELECT 
	VT_Owner, 
	" & DBLayer.DB_SCHEMA & ".unhtml(PR_NameLang) AS PR_NameLang, 
	MIN(VT_VertragsBeginn) AS VT_VertragsBeginn, 
	SUM(VT_VersSumme) AS VT_VersSumme, 
	MN_Currency, 
	[DOC-A] = CAST(0 AS BIT) 
FROM Agentur_AD_Adressen 
INNER JOIN Agentur_KU_Kunden ON KU_AddressID = AD_ID AND KU_Owner = AD_Owner 
INNER JOIN Agentur_VT_Vertraege ON VT_MgNr = KU_MgNr AND VT_t20t10owner = KU_Owner 
INNER JOIN Agentur_PR_Produkte ON PR_Owner = VT_Owner 
INNER JOIN Agentur_MN_Mandanten ON PR_Produktname = MN_ID AND PR_Owner = MN_ID 
WHERE 
	VT_VertragsBeginn <= " & DBLayer.SQLDateValue(dToDate) & "
	AND IsNull(VT_VertragsEnde, CONVERT(DATETIME,'2999-12-31',120)) >= " & DBLayer.SQLDateValue(dFromDate) & "
	AND (AD_ID = '{0}' OR AD_ID IN (SELECT AD_ParentID FROM Agentur_AD_Adressen WHERE AD_Link = '{0}')) 
GROUP BY VT_MgNr, VT_Owner, PR_NameLang, MN_Currency 
ORDER BY 3", If(strAddressId, String.Empty).Replace("'", "''"))
    ' Field and table IDs in the SQL text are replaced by the data engine before the query runs.
    Return oDataBlock.DataEngine.GetDataTableFromQuery(oDataBlock.DataEngine.ReplaceFieldAndTableIDs(strSQL))

  End Function

End Class
