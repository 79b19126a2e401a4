Imports eAgentur.mdPublicEnums
Imports eAgentur.mdPublicEnums.WHERE_CLAUSE_LOGIC
Imports eAgentur.mdPublicEnums.enClause_Operator

Module mdFondsTransactions
    ''' <summary>
    ''' These markers go into the first element of an account array for AddKtoWhereClause. They are
    ''' negative so they cannot be taken for the positive first element of a plain account list, and
    ''' -1 is not among them because a scalar -1 already means no filter.
    ''' </summary>
    Public Const KTO_IN = -2
    Public Const KTO_NOT_IN = -3
    Public Const KTO_BETWEEN = -4
    Public Const KTO_NOT_BETWEEN = -5

    Public Const SALDO_PR_CURRENCY As String = "PRC" 'Parameter for use at GetSaldo-Functions to fetch the ProRata-Saldo in final/homecurrency (e.g.: EUR)
    Public Const SALDO_PR_HOMECURRENCY As String = "PRH" 'Parameter for use at GetSaldo-Functions to fetch the ProRata-Saldo in forex (e.g.: USD)

    ''' <summary>
    ''' Fetches the next transactionset-number
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <returns>The next transactionset-number</returns>
    Public Function GetNextTransactionSet(ByVal oDataBlock As clDataBlock) As Integer

        'Aktuelle Transaktionsnummer ermitteln
        Return clFondsTransactionSet.GetNextTransactionSetNumber(oDataBlock)

    End Function

    ''' <summary>
    ''' Create new transaction-set to acquit (in pieces)
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="nTransNr">The number incl. all transactions should be acquitted</param>
    ''' <param name="nTransType">The transaction-type (see at: mdfondstypes.enFondsTransTitle)</param>
    ''' <param name="strOwner">If acquitting all transactions than the Owner-ID</param>
    ''' <param name="nTransCount">If nTransCount = -1 than all transactions will acquitted automatically, otherwise the transaction with the given number of strings</param>
    ''' <param name="nTransAmount">The amount in transaction-currency (foreign for example) to aquit (if nTransCount = -1 this will be overwritten with the given sum of the transaction)</param>
    ''' <param name="strProfileID">The profile-number to use for quittung</param>
    Public Sub StoreTransactionSet(ByVal oDataBlock As clDataBlock,
                               ByVal nTransNr As Integer, ByVal nTransType As Integer,
                               ByVal strOwner As String, ByVal nTransCount As Integer,
                               ByVal nTransAmount As Double,
                               Optional ByVal strProfileID As String = Nothing,
                               Optional ByVal strCalcTerm As String = Nothing,
                               Optional ByVal strTransName As String = Nothing,
                               Optional ByVal strTransDescription As String = Nothing)

        ' nTransCount = -1 means count and sum are read from table 60 for this owner and
        ' transaction number (fields 60999 and 60006). The nTransAmount that was passed in is then
        ' discarded.
        If nTransCount = -1 Then
            nTransCount = mdTypes.MakeInt(oDataBlock.GetDom("60000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory(New String()() {New String() {"60999", strOwner}, New String() {"60006", nTransNr.ToString()}}), 0))

            ' With no matching transactions the amount becomes 0 and the check below stores
            ' nothing. An explicit nTransCount of 0 or less also stores nothing.
            If nTransCount > 0 Then
                nTransAmount = mdTypes.MakeDouble(oDataBlock.GetDom("60004", enDOMFunction.DOMSum, clDataEngine.WhereCollectionFactory(New String()() {New String() {"60999", strOwner}, New String() {"60006", nTransNr.ToString()}})))
            Else
                nTransAmount = 0
            End If
        End If

        'ONLY Store if there are transactions found
        If nTransCount > 0 Then
            StoreTransactionSet_Internal(oDataBlock,
                               nTransNr, nTransType,
                               strOwner, nTransCount, nTransAmount,
                               strProfileID,
                               strCalcTerm,
                               strTransName, strTransDescription)
        End If

    End Sub

    ''' <summary>
    ''' Writes one row to table TR without checking nTransCount, so a direct call can store an empty
    ''' set; StoreTransactionSet is the path that skips it.
    ''' </summary>
    Public Sub StoreTransactionSet_Internal(ByVal oDataBlock As clDataBlock,
                               ByVal nTransNr As Integer, ByVal nTransType As Integer,
                               ByVal strOwner As String, ByVal nTransCount As Integer,
                               ByVal nTransAmount As Double,
                               Optional ByVal strProfileID As String = Nothing,
                               Optional ByVal strCalcTerm As String = Nothing,
                               Optional ByVal strTransName As String = Nothing,
                               Optional ByVal strTransDescription As String = Nothing)

        Dim oMap As mdFieldmap.TableMap.Entry = xtbl.TR.Table
        Dim oRow As New clRowData(oMap)

        'Store in 6A8
        oRow.SetFieldData("6A800", nTransNr)
        oRow.SetFieldData("6A801", nTransType)
        oRow.SetFieldData("6A803", nTransCount)
        ' The amount is stored rounded to two decimals with RoundKfm, while the count is stored as
        ' passed.
        oRow.SetFieldData("6A804", mdTools.RoundKfm(nTransAmount, 2))
        oRow.SetFieldData("6A66F", strProfileID)
        oRow.SetFieldData("6A807", strCalcTerm)
        oRow.SetFieldData("6A810", strTransName)
        oRow.SetFieldData("6A811", strTransDescription)

        'Set owner to allow selektions
        oRow.Owner = strOwner

        'Automatischen Zeilenschlüssel setzen
        oRow.SetAutoCounterKey(oMap, oDataBlock)

        'Sign for adding
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding

        'Store the row
        clDataEngine.AddNewData(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Sums the given calc value
    ''' </summary>
    ''' <param name="strOwner">The owner</param>
    ''' <param name="dateThrough">The date through, optional</param>
    ''' <returns>The sum</returns>
    Friend Function GetValueSum(ByVal DataBlock As clDataBlock, ByVal strOwner As String,
                ByVal strValueType As String,
                ByVal untilDate? As DateTime, Optional ByVal fromDate? As DateTime = Nothing,
                Optional ByVal strContract As String = Nothing, Optional ByVal strHolding As String = Nothing,
                Optional ByVal strValueTypeExt As String = Nothing, Optional ByVal strEvent As String = Nothing) As Decimal

        Dim sql_WE_Salume As New XElement("sql")
        ' BETWEEN includes both bounds, and rows with WE_Veraltet set are excluded. The optional
        ' AND clauses are appended after this text, so it must end inside the WHERE part.
        sql_WE_Salume.Add("SELECT WE_WertArt, SUM(WE_BuchungsSumme) " & vbLf & "						FROM Fonds_WE_Werte " & vbLf & "						WHERE WE_Owner = @Owner AND WE_BuchungsDatum BETWEEN @FromDate AND @UntilDate AND WE_Veraltet = 0 " & vbLf & "						")
        'Add optional WHERE-clauses
        sql_WE_Salume.Add(If(mdTools.IsNotEmpty(strHolding),
            New XElement("WHERE", vbLf & "						AND WE_BetNr = @HoldingNo" & vbLf & "					  "), Nothing))
        sql_WE_Salume.Add(If(mdTools.IsNotEmpty(strContract),
            New XElement("WHERE", vbLf & "						AND WE_VertragsNr = @ContractNo" & vbLf & "					  "), Nothing))
        sql_WE_Salume.Add(If(mdTools.IsNotEmpty(strValueTypeExt),
            New XElement("WHERE", vbLf & "						AND WE_WertArtZusatz = @ValueTypeExt" & vbLf & "					  "), Nothing))
        sql_WE_Salume.Add(If(mdTools.IsNotEmpty(strEvent),
            New XElement("WHERE", vbLf & "						AND WE_Anlass = @Event" & vbLf & "					  "), Nothing))

        'Add GROUP BY-clause
        sql_WE_Salume.Add(vbLf & "						GROUP BY WE_WertArt")

        'Now execute the Query incl. tableprefixes
        Dim strSQL As String = sql_WE_Salume.Value
        Dim params As New List(Of Data.Common.DbParameter)

        'Add requested parameters
        'Optional params
        If mdTools.IsNotEmpty(strHolding) Then params.Add(DBLayer.NewParameter("HoldingNo", strHolding))
        ' Each parameter is added under the same condition as its clause above. The two blocks
        ' must change together, or the query gets an unbound name or an unused parameter.
        If mdTools.IsNotEmpty(strContract) Then params.Add(DBLayer.NewParameter("ContractNo", strContract))
        If mdTools.IsNotEmpty(strValueTypeExt) Then params.Add(DBLayer.NewParameter("ValueTypeExt", strValueTypeExt))
        If mdTools.IsNotEmpty(strEvent) Then params.Add(DBLayer.NewParameter("Event", strEvent))
        'Default params
        params.Add(DBLayer.NewParameter("Owner", strOwner))
        ' A missing date is replaced by a far bound, so @FromDate and @UntilDate are always bound
        ' and BETWEEN never compares against NULL.
        params.Add(DBLayer.NewParameter("FromDate", mdTools.Coalesce(fromDate, New Date(1900, 1, 1))))
        params.Add(DBLayer.NewParameter("UntilDate", mdTools.Coalesce(untilDate, New Date(2300, 12, 31))))

        'Prepare the valuetypes
        Dim Values As Dictionary(Of String, Decimal) = ValueTypeParser(strValueType)

        'Now exec the query and iterate through the values
        Dim nSum As Decimal = 0
        Using dr As Data.Common.DbDataReader = DataBlock.DataEngine.GetDataReaderFromQuery(strSQL, params.ToArray(), True, True)
            While dr.Read()

                Dim nFlag As Decimal = 0
                ' Only rows whose value type appears in strValueType count, and each group sum is
                ' multiplied by its factor. Example: "A-B" with group sums A=100 and B=30 gives
                ' 70. Rows for other value types are read and skipped.
                If Values.TryGetValue(dr.GetString(0), nFlag) Then
                    nSum += nFlag * dr.GetDecimal(1)
                End If

            End While
        End Using

        'Return result
        Return nSum
    End Function

    ''' <summary>
    ''' Parse the given valuetype into a dictionary
    ''' </summary>
    ''' <param name="strValueType">The valueType-string to parse</param>
    ''' <returns>Dictionary: the valuetype and the correct flag (+/-)</returns>
    Public Function ValueTypeParser(ByVal strValueType As String) As Dictionary(Of String, Decimal)

        Dim dctValue As New Dictionary(Of String, Decimal)
        ' Inserting "|" before every "+" and "-" makes each sign start a new part, so "A-B,+C"
        ' splits into "A", "-B" and "+C" and yields A=1, B=-1, C=1. A "+" or "-" inside a value
        ' type name always splits that name. A Nothing string throws here, and an empty string
        ' gives an empty dictionary.
        Dim aParts() As String = strValueType.Replace("+", "|+").Replace("-", "|-").Split(New String() {"|", ",", ";", vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each strItem As String In aParts

            'Use cleaned value
            strItem = strItem.Trim()

            'Check the prefix
            Dim factor As Decimal = 1
            ' Whitespace between sign and name is trimmed, so "- A" and "-A" both give A=-1. Parts
            ' without a sign count as positive.
            If strItem.StartsWith("-"c) Then
                factor = -1
                strItem = strItem.Substring(1).Trim()
            ElseIf strItem.StartsWith("+"c) Then
                strItem = strItem.Substring(1).Trim()
            End If

            'Check if [] are given and remove (avoid dirty c/p)
            If strItem.StartsWith("["c) AndAlso strItem.EndsWith("]"c) Then
                ' Brackets are removed only when both are present, so "[A]" becomes "A" while "[A"
                ' stays unchanged. The sign is stripped first, so "-[A]" gives A=-1.
                strItem = strItem.Substring(1, strItem.Length - 2)
            End If

            'Add to collection
            dctValue(strItem) = factor
        Next

        'Return result
        Return dctValue

    End Function

    ''' <summary>
    ''' Adds the ktonrs to the try
    ''' </summary>
    ''' <param name="oSQL">The clSQLQuery oject to work with</param>
    ''' <param name="strFieldID">The fieldID to be used to add the kto-clausel</param>
    ''' <param name="lKonto">The konto variable to add</param>
    Private Sub AddKtoWhereClause(ByVal oSQL As clSQLQuery, ByVal strFieldID As String, ByVal lKonto As Object)

        ' lKonto comes in several forms. An array whose first element is positive is a list of
        ' accounts joined with OR. An array starting with KTO_IN, KTO_NOT_IN, KTO_BETWEEN or
        ' KTO_NOT_BETWEEN holds that marker followed by its values. A scalar -1 or Nothing adds no
        ' clause, and any other scalar is a single account. An array starting with 0, -1 or
        ' another negative value adds nothing.
        If IsArray(lKonto) Then

            ' Indexing starts at LBound, so arrays with a lower bound other than zero are read
            ' from their first element.
            If lKonto(LBound(lKonto)) > 0 Then

                'we got a list of explizit ktos here
                For I As Integer = LBound(lKonto) To UBound(lKonto)
                    oSQL.AddSimpleWhereClause(strFieldID, lKonto(I), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
                Next I
            Else

                ' KTO_IN gives the same clauses as a plain list. Only the marker is checked, so
                ' the values after it need not be positive.
                If lKonto(LBound(lKonto)) = KTO_IN Then

                    'we got a list to in
                    For I As Integer = LBound(lKonto) + 1 To UBound(lKonto)
                        oSQL.AddSimpleWhereClause(strFieldID, lKonto(I), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
                    Next I
                Else

                    If lKonto(LBound(lKonto)) = KTO_NOT_IN Then

                        'we got a list not in
                        For I As Integer = LBound(lKonto) + 1 To UBound(lKonto)
                            ' These clauses are added without LOGIC_SUB_OR, unlike the KTO_IN
                            ' branch.
                            oSQL.AddSimpleWhereClause(strFieldID, lKonto(I), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_NotEqual)
                        Next I
                    Else

                        ' Only the two elements after the marker are read. {KTO_BETWEEN, 1000,
                        ' 1999} restricts to 1000 through 1999 inclusive.
                        If lKonto(LBound(lKonto)) = KTO_BETWEEN Then

                            'between konto
                            oSQL.AddSimpleWhereClause(strFieldID, lKonto(LBound(lKonto) + 1), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_EqualorGreater)
                            oSQL.AddSimpleWhereClause(strFieldID, lKonto(LBound(lKonto) + 2), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_EqualorLess)
                        Else

                            ' {KTO_NOT_BETWEEN, 1000, 1999} matches below 1000 or above 1999, so
                            ' 1000 and 1999 themselves are excluded.
                            If lKonto(LBound(lKonto)) = KTO_NOT_BETWEEN Then

                                'not between konto
                                oSQL.AddSimpleWhereClause(strFieldID, lKonto(LBound(lKonto) + 1), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_LessThan, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
                                oSQL.AddSimpleWhereClause(strFieldID, lKonto(LBound(lKonto) + 2), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_GreaterThan, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
                            End If
                        End If
                    End If
                End If
            End If
        Else

            ' A scalar -1 means no account filter, matching the -1 checks in GetBalance.
            If lKonto <> -1 Then
                If IsNothing(lKonto) Then
                    'a to null is always to set NULL not to reset nothing
                Else
                    oSQL.AddSimpleWhereClause(strFieldID, lKonto, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Calculate the balance
    ''' </summary>
    ''' <param name="oDataBlock">clDataBlock for DB access</param>
    ''' <param name="strOwner">Owner of the transaction</param>
    ''' <param name="lKonto">AR account</param>
    ''' <param name="UntilDate">Until specified date</param>
    ''' <param name="lGegenkonto">Counter-account</param>
    ''' <param name="nVAT">VAT number</param>
    ''' <param name="nMode">Mode for calculation (either only positive or only negative transactions)</param>
    ''' <returns>Calculated balance</returns>
    Private Function GetBalanceHelper(ByVal oDataBlock As clDataBlock, ByVal strOwner As String,
                                      ByVal lKonto As Object, ByVal UntilDate As Date, ByVal FromDate As Date,
                                      ByVal lGegenkonto As Object, ByVal nVAT As Object, ByVal strVertragsNr As String,
                                      ByVal nMode As clContract.enBalanceModus, Optional ByVal strDateField As String = "60005") As Decimal


        'Transaktionen aus dem laufendem Quartal ermitteln
        Dim colTrans As New Collection
        ' Sums field 60004 of table 60 for one owner, optionally limited by account (60661),
        ' counter-account (60008), date, VAT number and contract. A date left at Nothing
        ' (Date.MinValue) and a VAT of -1 add no restriction.
        Dim oSQL As clSQLQuery = New clSQLQuery(oDataBlock)
        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        oSQL.AddTable("60")
        oSQL.AddField("60004", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum)

        'Konten-Where
        AddKtoWhereClause(oSQL, "60661", lKonto)

        'Date restriction
        If UntilDate <> Nothing Then
            ' The date field defaults to 60005 but can be switched by the caller. Both date bounds
            ' are inclusive.
            oSQL.AddSimpleWhereClause(strDateField, UntilDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_EqualorLess)
        End If
        If FromDate <> Nothing Then
            oSQL.AddSimpleWhereClause(strDateField, FromDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_EqualorGreater)
        End If

        'Add vat number restriction
        If nVAT <> -1 Then oSQL.AddSimpleWhereClause("60807", nVAT, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals)

        'Add owner restriction
        oSQL.AddSimpleWhereClause("60999", strOwner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals)

        'determine vertrag
        If strVertragsNr <> "" Then
            oSQL.AddSimpleWhereClause("60620", strVertragsNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals)
        End If

        'Konten-Where
        AddKtoWhereClause(oSQL, "60008", lGegenkonto)

        'Apply the mode
        If nMode <> clContract.enBalanceModus.enAlle Then
            ' The mode keeps only positive or only negative amounts, so zero amounts are dropped
            ' in both modes and kept only by enAlle.
            oSQL.AddSimpleWhereClause("60004", 0, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, IIf(nMode = clContract.enBalanceModus.enNurPositive, Clause_GreaterThan, Clause_LessThan), WHERE_CLAUSE_LOGIC.LOGIC_AND)
        End If

        'Auslesen der Werte
        Dim nResult As Decimal = oDataBlock.DataEngine.GetDecFromQuery(oSQL, False)

        'Return result
        Return nResult
    End Function

    ''' <summary>
    ''' Calculate the balance
    ''' </summary>
    ''' <param name="oDataBlock">clDataBlock for DB access</param>
    ''' <param name="strOwner">Owner of the transaction</param>
    ''' <param name="lKonto">AR account</param>
    ''' <param name="UntilDate">Until specified date</param>
    ''' <param name="lGegenkonto">Counter-account</param>
    ''' <param name="nVAT">VAT number</param>
    ''' <param name="nMode">Mode for calculation (either only positive or only negative transactions)</param>
    ''' <returns>Calculated balance</returns>
    Public Function GetBalance(ByVal oDataBlock As clDataBlock, ByVal strOwner As String, _
                               ByVal lKonto As Object, ByVal UntilDate As Date, ByVal FromDate As Date, _
                               ByVal lGegenkonto As Object, ByVal nVAT As Object, _
                               Optional ByVal strVertragsNr As String = "", _
                               Optional ByVal nMode As clContract.enBalanceModus = clContract.enBalanceModus.enAlle, _
                               Optional ByVal strDateField As String = "60005") As Decimal


        'Get balance of S-Seite
        Dim nBalance_S As Decimal = GetBalanceHelper(oDataBlock, strOwner, lKonto, UntilDate, FromDate, lGegenkonto, nVAT, strVertragsNr, nMode, strDateField)

        'Check if H-Seite is also relevant (we got an account list)
        If IsArray(lKonto) OrElse IsArray(lGegenkonto) OrElse lKonto <> -1 OrElse lGegenkonto <> -1 Then

            'Inverse the mode for opposite side
            Select Case nMode
                ' The second query swaps account and counter-account, so bookings where lKonto is
                ' on the counter-side are subtracted. The mode is inverted because subtracting a
                ' negative sum raises the result, so with enNurPositive both parts add to the
                ' balance. Example: rows with account A summing to 500 and rows with
                ' counter-account A summing to 200 give GetBalance(A, counter -1) = 500 - 200 =
                ' 300. With both accounts -1 and no arrays, only the first sum is returned.
                Case clContract.enBalanceModus.enNurPositive
                    nMode = clContract.enBalanceModus.enNurNegative
                Case clContract.enBalanceModus.enNurNegative
                    nMode = clContract.enBalanceModus.enNurPositive
                Case Else
                    'Do not reverse the mode
            End Select

            'Calculate opposite balance and return after
            nBalance_S -= GetBalanceHelper(oDataBlock, strOwner, lGegenkonto, UntilDate, FromDate, lKonto, nVAT, strVertragsNr, nMode, strDateField)
        End If

        'Return result
        Return nBalance_S

    End Function

    ''' <summary>
    ''' Get the saldo of the requested type
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="strOwner">The owner ID</param>
    ''' <param name="lType">What saldo to fetch</param>
    ''' <param name="UntilDate">The optional date to fetch the saldo for</param>
    ''' <param name="FromDate">The optional date-from</param>
    ''' <param name="strVertragsNr">The optional Vertragsnummer</param>
    ''' <param name="strCurrency">An optional Currency. If given, the fwSaldo is returned (value is converted into the homeCurrency)</param>
    ''' <returns>The saldo (0 on default)</returns>
    Public Function GetSaldo(ByVal oDataBlock As clDataBlock, ByVal strOwner As String,
                             ByVal lType As clContract.enSaldoArt,
                             Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing,
                             Optional ByVal strVertragsNr As String = "", Optional ByVal strCurrency As String = SALDO_PR_CURRENCY) As Decimal

        ' This overload only converts the enum to Integer, so both overloads run the same query.
        Return GetSaldo(oDataBlock, strOwner, CInt(lType), UntilDate, FromDate, strVertragsNr, strCurrency)

    End Function

    ''' <summary>
    ''' Get the saldo of the requested type
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="strOwner">The owner ID</param>
    ''' <param name="nType">What saldo to fetch</param>
    ''' <param name="UntilDate">The optional date to fetch the saldo for (if paid until)</param>
    ''' <param name="FromDate">The optional date to fetch the saldo from (if paid from)</param>
    ''' <param name="strVertragsNr">The optional Vertragsnummer</param>
    ''' <param name="strCurrency">An optional Currency. If given, the fwSaldo is returned (value is converted into the homeCurrency)</param>
    ''' <returns>The saldo (0 on default)</returns>
    Public Function GetSaldo(ByVal oDataBlock As clDataBlock, ByVal strOwner As String,
                             ByVal nType As Integer,
                             Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing,
                             Optional ByVal strVertragsNr As String = "", Optional ByVal strCurrency As String = SALDO_PR_CURRENCY) As Decimal
        Dim strSQL As String = ""
        Dim params As New List(Of System.Data.Common.DbParameter)

        'Use the correct modus
        If strCurrency = SALDO_PR_CURRENCY Then
            ' Only SALDO_PR_CURRENCY selects dbo.Saldo. Every other value, SALDO_PR_HOMECURRENCY
            ' included, is passed as @Currency to dbo.SaldoFW.
            strSQL = "SELECT dbo.Saldo(@VertragsNr, @Owner, @SaldoArt, @UntilDate, @FromDate)"
        Else
            strSQL = "SELECT dbo.SaldoFW(@Currency, @VertragsNr, @Owner, @SaldoArt, @UntilDate, @FromDate)"
            ' @Currency is added only in this branch, so the parameter list matches the
            ' placeholders of the chosen statement.
            params.Add(DBLayer.NewParameter("@Currency", strCurrency))
        End If
        params.Add(DBLayer.NewParameter("@SaldoArt", nType))
        params.Add(DBLayer.NewParameter("@Owner", strOwner))
        ' Empty contract numbers and dates left at Nothing are sent as NULL, so the SQL function
        ' never sees an empty string or Date.MinValue.
        If mdTools.IsNotEmpty(strVertragsNr) Then
            params.Add(DBLayer.NewParameter("@VertragsNr", strVertragsNr))
        Else
            params.Add(DBLayer.NewParameter("@VertragsNr", DBNull.Value))
        End If
        If UntilDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@UntilDate", UntilDate))
        Else
            params.Add(DBLayer.NewParameter("@UntilDate", DBNull.Value))
        End If
        If FromDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@FromDate", FromDate))
        Else
            params.Add(DBLayer.NewParameter("@FromDate", DBNull.Value))
        End If

        'Perform the read both complete or only for the requested currency
        Return mdTypes.MakeDecimal(oDataBlock.ExecLayer.ExecuteScalar(strSQL, params))

    End Function

    ''' <summary>
    ''' Fetch the list with saldo items
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="strOwner">The Owner for that the items should be fetched</param>
    ''' <returns>Dictionary (SaldoType -> Sum(Value))</returns>
    Public Function GetSaldoList(ByVal oDataBlock As clDataBlock, ByVal strOwner As String,
                                 Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing,
                                 Optional ByVal strVertragsNr As String = "", Optional ByVal bUseCache As Boolean = True,
                                 Optional ByVal strCurrency As String = SALDO_PR_CURRENCY) As Dictionary(Of Integer, Decimal)

        'Load a cached entry (if needed)
        Dim strCacheKey As String = ""
        ' The key combines owner, contract, both dates and currency, so each combination is cached
        ' separately. With bUseCache off, the cache is neither read nor written.
        If bUseCache Then
            'Build cache key
            strCacheKey = String.Format(
                    "{0}_{1}_{2}_{3}_{4}",
                        mdTypes.MakeText(strOwner), mdTypes.MakeText(strVertragsNr), mdTypes.MakeDate(UntilDate).ToString(), mdTypes.MakeDate(FromDate).ToString(), strCurrency)

            'Read from cache
            Dim dctCacheValue = DirectCast(oDataBlock.GetDataEngine.Cache.GetCacheEntry(strCacheKey), Dictionary(Of Integer, Decimal))

            'If we got a cache-value, return this
            If dctCacheValue IsNot Nothing Then Return dctCacheValue

        End If

        'Build the StoredFunction query and execute
        Dim strSQL As String = ""
        Dim params As New List(Of System.Data.Common.DbParameter)

        'Use the correct modus
        If strCurrency = SALDO_PR_CURRENCY Then
            ' OPTION (RECOMPILE) makes SQL Server build a new plan for the parameter values of
            ' each call.
            strSQL = "SELECT * FROM dbo.SaldoList(@VertragsNr, @Owner, @UntilDate, @FromDate) OPTION (RECOMPILE) "
        Else
            strSQL = "SELECT * FROM dbo.SaldoListFW(@Currency, @VertragsNr, @Owner, @UntilDate, @FromDate) OPTION (RECOMPILE) "
            params.Add(DBLayer.NewParameter("@Currency", strCurrency))
        End If

        params.Add(DBLayer.NewParameter("@Owner", strOwner))
        If mdTools.IsNotEmpty(strVertragsNr) Then
            params.Add(DBLayer.NewParameter("@VertragsNr", strVertragsNr))
        Else
            params.Add(DBLayer.NewParameter("@VertragsNr", DBNull.Value))
        End If
        If UntilDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@UntilDate", UntilDate))
        Else
            params.Add(DBLayer.NewParameter("@UntilDate", DBNull.Value))
        End If
        If FromDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@FromDate", FromDate))
        Else
            params.Add(DBLayer.NewParameter("@FromDate", DBNull.Value))
        End If

        'Execute the query
        Dim dctResult = New Dictionary(Of Integer, Decimal)
        For Each dr As DataRow In oDataBlock.ExecLayer.ExecuteDataTable(strSQL, params, Nothing, True).Rows
            ' Dictionary.Add throws on a repeated key, so the SQL function must return each saldo
            ' type at most once.
            dctResult.Add(mdTypes.MakeInt(dr(0)), mdTypes.MakeDecimal(dr(1))) 'Add the result to the dictionary
        Next

        'Cache the result
        If bUseCache Then
            ' Only results read from the database are stored here, under the key built above and
            ' tied to tables 60, 6D and 61.
            oDataBlock.GetDataEngine.Cache.AddCacheEntry(strCacheKey, {"60", "6D", "61"}, dctResult)
        End If

        'Return result
        Return dctResult

    End Function


    ''' <summary>
    ''' Get the saldo of the Betreuer-Konto to use at profiles, value: FM
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="strOwner">The owner ID</param>
    ''' <param name="lType">What saldo to fetch</param>
    ''' <param name="UntilDate">The optional date to fetch the saldo for</param>
    ''' <param name="FromDate">The optional date fetch the saldo from</param>
    ''' <param name="strBetNr">The optional Betreuer number</param>
    ''' <returns>The saldo</returns>
    Public Function GetSaldoBet(ByVal oDataBlock As clDataBlock, ByVal strOwner As String,
                       ByVal lType As clContract.enSaldoArt, _
                       Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, _
                       Optional ByVal strBetNr As String = "") As Decimal
        Return GetSaldoBet(oDataBlock, strOwner, CInt(lType), UntilDate, FromDate, strBetNr)
    End Function

    ''' <summary>
    ''' Get the saldo of the Betreuer-Konto to use at profiles, value: FM
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="strOwner">The owner ID</param>
    ''' <param name="nType">What saldo to fetch</param>
    ''' <param name="UntilDate">The optional date to fetch the saldo for (if payed until)</param>
    ''' <param name="FromDate">The optional date to fetch the saldo for (if payed from)</param>
    ''' <param name="strBetNr">The optional Betreuer number</param>
    ''' <returns>The saldo</returns>
    Public Function GetSaldoBet(ByVal oDataBlock As clDataBlock, ByVal strOwner As String,
                           ByVal nType As Integer, _
                           Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, _
                           Optional ByVal strBetNr As String = "") As Decimal
        ' Works like GetSaldo but filters by the Betreuer number instead of the contract and has
        ' no currency choice. An empty strBetNr and dates left at Nothing are sent as NULL.
        Dim strSQL As String = "SELECT dbo.SaldoBet(@BetNr, @Owner, @SaldoArt, @UntilDate, @FromDate)"
        Dim params As New List(Of System.Data.Common.DbParameter)

        params.Add(DBLayer.NewParameter("@SaldoArt", nType))
        params.Add(DBLayer.NewParameter("@Owner", strOwner))
        If mdTools.IsNotEmpty(strBetNr) Then
            params.Add(DBLayer.NewParameter("@BetNr", strBetNr))
        Else
            params.Add(DBLayer.NewParameter("@BetNr", DBNull.Value))
        End If
        If UntilDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@UntilDate", UntilDate))
        Else
            params.Add(DBLayer.NewParameter("@UntilDate", DBNull.Value))
        End If
        If FromDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@FromDate", FromDate))
        Else
            params.Add(DBLayer.NewParameter("@FromDate", DBNull.Value))
        End If

        'Exec and convert the result
        Return mdTypes.MakeDecimal(oDataBlock.ExecLayer.ExecuteScalar(strSQL, params))

    End Function

    ''' <summary>
    ''' Fetch the list with saldo items for the Betreuer-Konto to use at profiles, value: FM
    ''' </summary>
    ''' <param name="oDataBlock">The DataBlock to work with</param>
    ''' <param name="strOwner">The Owner for that the items should be fetched</param>
    ''' <returns>Dictionary (SaldoType -> Sum(Value))</returns>
    Public Function GetSaldoListBet(ByVal oDataBlock As clDataBlock, ByVal strOwner As String, _
                                    Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, _
                                    Optional ByVal strBetNr As String = "", Optional ByVal bUseCache As Boolean = True) As Dictionary(Of Integer, Decimal)
        'Load a cached entry (if needed)
        Dim strCacheKey As String = ""
        ' Same cache scheme as GetSaldoList but without a currency part, so these keys have four
        ' parts where GetSaldoList keys have five.
        If bUseCache Then
            'Build cache key
            strCacheKey = String.Format(
                    "{0}_{1}_{2}_{3}",
                        mdTypes.MakeText(strOwner), mdTypes.MakeText(strBetNr), mdTypes.MakeDate(UntilDate).ToString(), mdTypes.MakeDate(FromDate).ToString())

            'Read from cache
            Dim dctCacheValue = DirectCast(oDataBlock.GetDataEngine.Cache.GetCacheEntry(strCacheKey), Dictionary(Of Integer, Decimal))

            'If we got a cache-value, return this
            If dctCacheValue IsNot Nothing Then Return dctCacheValue

        End If

        'Build the StoredFunction query and execute
        Dim strSQL As String = "SELECT * FROM dbo.SaldoListBet(@BetNr, @Owner, @UntilDate, @FromDate)"
        Dim params As New List(Of System.Data.Common.DbParameter)

        params.Add(DBLayer.NewParameter("@Owner", strOwner))
        If mdTools.IsNotEmpty(strBetNr) Then
            params.Add(DBLayer.NewParameter("@BetNr", strBetNr))
        Else
            params.Add(DBLayer.NewParameter("@BetNr", DBNull.Value))
        End If
        If UntilDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@UntilDate", UntilDate))
        Else
            params.Add(DBLayer.NewParameter("@UntilDate", DBNull.Value))
        End If
        If FromDate <> Nothing Then
            params.Add(DBLayer.NewParameter("@FromDate", FromDate))
        Else
            params.Add(DBLayer.NewParameter("@FromDate", DBNull.Value))
        End If

        'Execute the query
        Dim dctResult = New Dictionary(Of Integer, Decimal)
        ' As in GetSaldoList, a saldo type returned twice makes Add throw.
        For Each dr As DataRow In oDataBlock.ExecLayer.ExecuteDataTable(strSQL, params, Nothing, True).Rows
            dctResult.Add(mdTypes.MakeInt(dr(0)), mdTypes.MakeDecimal(dr(1))) 'Add the result to the dictionary
        Next

        'Cache the result
        If bUseCache Then
            oDataBlock.GetDataEngine.Cache.AddCacheEntry(strCacheKey, {"60", "6D", "61"}, dctResult)
        End If

        'Return result
        Return dctResult

    End Function

    ''' <summary>
    ''' Calculate the balance of the requested value-type
    ''' </summary>
    ''' <param name="oDataBlock">clDataBlock for DB access</param>
    ''' <param name="strOwner">Owner of the transaction</param>
    ''' <param name="oType">Type of the shares</param>
    ''' <param name="UntilDate">Until specified date</param>
    ''' <param name="fromDate">From specified date</param>
    ''' <param name="strVertragsNr">Vertragsnummer (optional)</param>
    ''' <param name="nMode">Mode for calculation (either only positive or only negative transactions)</param>
    ''' <returns>Calculated balance</returns>
    Public Function GetShares(ByVal oDataBlock As clDataBlock, ByVal strOwner As String, _
                                ByVal oType As Object, ByVal UntilDate As Date, ByVal FromDate As Date, _
                                Optional ByVal strVertragsNr As String = "", _
                                Optional ByVal nMode As clContract.enBalanceModus = clContract.enBalanceModus.enAlle) As Decimal


        'Transaktionen aus dem laufendem Quartal ermitteln
        Dim colTrans As New Collection
        ' Sums field 8A802 of table 8A for one owner. An empty oType adds no type filter, so all
        ' types are summed, and an array of types is joined with OR. Dates left at Nothing add no
        ' date bound.
        Dim oSQL As clSQLQuery = New clSQLQuery(oDataBlock)
        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        oSQL.AddTable("8A")
        oSQL.AddField("8A802", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum)

        'Type-Where
        If IsArray(oType) Then
            For I As Integer = LBound(oType) To UBound(oType)
                oSQL.AddSimpleWhereClause("8A68C", oType(I), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
            Next I
        ElseIf mdTools.IsNotEmpty(oType) Then
            oSQL.AddSimpleWhereClause("8A68C", oType, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
        End If

        'Date restriction
        If UntilDate <> Nothing Then
            oSQL.AddSimpleWhereClause("8A800", UntilDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_EqualorLess)
        End If
        If FromDate <> Nothing Then
            oSQL.AddSimpleWhereClause("8A800", FromDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_EqualorGreater)
        End If

        'Add owner restriction
        oSQL.AddSimpleWhereClause("8A999", strOwner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals)

        'determine vertrag
        If strVertragsNr <> "" Then
            oSQL.AddSimpleWhereClause("8A620", strVertragsNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, Clause_Equals)
        End If

        'Apply the mode
        If nMode <> clContract.enBalanceModus.enAlle Then
            ' Zero amounts are dropped in both filtered modes and kept only by enAlle.
            oSQL.AddSimpleWhereClause("8A802", 0, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, IIf(nMode = clContract.enBalanceModus.enNurPositive, Clause_GreaterThan, Clause_LessThan), WHERE_CLAUSE_LOGIC.LOGIC_AND)
        End If

        'Auslesen der Werte
        Dim nResult As Decimal = oDataBlock.DataEngine.GetDecFromQuery(oSQL, False)

        'Return result
        Return nResult
    End Function

    ''' <summary>
    ''' Get the current price for the given share-type and owner at the given moment
    ''' </summary>
    ''' <param name="oDataBlock">The Datablock to work with</param>
    ''' <param name="strOwner">The owner of the share-type</param>
    ''' <param name="dStichtag">The valid-to moment (could be missed to use the most actual, optional)</param>
    ''' <param name="strType">The investmenttype</param>
    ''' <returns>The pricevalue (0 = error, price not found)</returns>
    Public Function GetSharePrice(ByVal oDataBlock As clDataBlock, ByVal strOwner As String, ByVal dStichtag As Date, _
                                  ByVal strType As String) As Double

        'Set default of dStichtag to CDate(today) to use the newest entry
        If dStichtag = Nothing Then dStichtag = CDate(System.DateTime.Today)

        'Query the value
        Return oDataBlock.DataEngine.GetDblFromQuery("SELECT TOP 1 AP_Preis FROM Fonds_AP_AnteilsPreise WHERE AP_Owner = '" & Replace(strOwner, "'", "''") & "' AND AP_Anteilsart = '" & Replace(strType, "'", "''") & "' AND AP_Datum <= '" & dStichtag & "' ORDER BY AP_Datum DESC, AP_ID DESC")

    End Function

End Module
