' Loads the pending provision bookings of the temporary PU table for review, lets the user's
' checkmarks be written back, and books the accepted rows into the PB table. The constructor runs
' three kinds of queries (contract, carer and customer rows), turns each result row into a
' clProvData and groups the rows per carer into clProvCalcSum nodes, totalling values per payout
' currency as it goes. SaveCheckedPU writes the Checked flags of SubData to field 32801, which
' GetCheckedValues and MoveProv then read, so it has to run before them for UI edits to count.
' MoveProv copies the flagged rows in one transaction, runs cost and payout calculations per
' company and, on success, clears the PU table through ResetProvCalculation.
Imports mimevel.common.Exceptions

Public Class clProvCalcRun

    ''' <summary>
    ''' One node per carer and query result set: its rows sit in Data, payout-currency values add up
    ''' in Value, and all other pay units add up per unit in the default indexer. Checked turns
    ''' false once any of its rows is unchecked or the carer is locked.
    ''' </summary>
    Public Class clProvCalcSum

        Implements mdColumnStyle.ICheckableRow


        Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
        Public Property Icon As Image
        Public Property Locked As Boolean
        Public Property CarerID As String
        Public Property CarerName As String
        Public Property Value As Decimal


        ''' <summary>
        ''' Rows of this carer in read order; the same clProvData objects also sit in the outer
        ''' SubData and ContractData lists, so a change made through one list is seen in all three.
        ''' </summary>
        Public Data As New clBindingListView(Of clProvData)


        ''' <summary>
        ''' Created on the first write only; stays Nothing for carers whose rows all use payout
        ''' currencies.
        ''' </summary>
        Private Property mProvAdditional As Dictionary(Of String, Decimal)

        ''' <summary>
        ''' Reading an unknown unit, or reading before any write, yields 0, so a compound assignment
        ''' such as ProvAdditional(u) += x starts from 0 and creates the entry. Example: += 20 and
        ''' then += 5 on "USD" leaves 25.
        ''' </summary>
        Default Public Property ProvAdditional(ByVal provBuPayUnit As String) As Decimal
            Get
                If mProvAdditional Is Nothing Then Return 0
                Dim value As Decimal
                mProvAdditional.TryGetValue(provBuPayUnit, value)
                Return value
            End Get
            Set(value As Decimal)
                If mProvAdditional Is Nothing Then mProvAdditional = New Dictionary(Of String, Decimal)
                mProvAdditional(provBuPayUnit) = value
            End Set
        End Property

        Public ReadOnly Property ProvAdditionalData As Dictionary(Of String, Decimal)
            Get
                ' Returns a new dictionary holding the same entries, so callers can't change the
                ' node's totals through it.
                Return New Dictionary(Of String, Decimal)(mProvAdditional)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One booking row as read from a query, plus UI state; Checked and Icon are set by the outer
    ''' constructor, not taken from the row.
    ''' </summary>
    Public Class clProvData

        Implements mdColumnStyle.ICheckableRow

        Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
        Public Property Icon As Image
        Public Property BetreuerNr As String
        Public Property BetreuerName As String
        Public Property BetreuerGesperrt As Boolean
        Public Property ProvBuID As String
        Public Property ProvBuSourceID As String
        Public Property ProvBuPayValue As Decimal
        Public Property ProvBuPayUnit As String
        Public Property ProvBuCompany As String
        Public Property ProvBuOK As Boolean
        Public Property ProvBuType As Integer
        Public Property ProvType As String
        Public Property ProvBuRating As Decimal
        Public Property ProvBuCalcRate As String
        Public Property ProvCompany As String
        Public Property SourceID As String
        Public Property SourceProduct As String
        Public Property SourceStatus As String
        Public Property SourceBeginn As Date?
        Public Property SourceName As String
        Public Property SourceIcon As String
        Public Property SourceGroup As String

        ''' <summary>
        ''' Reads the row by fixed position: indexes 0 to 11 and 14 to 21 are used and 12 and 13 are
        ''' skipped, so each query feeding it must deliver its columns in this order.
        ''' BetreuerGesperrt starts false and is overwritten after the access check.
        ''' </summary>
        Public Sub New(ByVal vData() As Object)
            BetreuerNr = MakeText(vData(0))
            BetreuerName = MakeText(vData(1))
            BetreuerGesperrt = False
            ProvBuID = MakeText(vData(2))
            ProvBuSourceID = MakeText(vData(3))
            ProvBuPayValue = MakeDecimal(vData(4), Nothing)
            ProvBuPayUnit = MakeText(vData(5))
            ' An empty or Nothing pay unit becomes "<empty>", so it still works as a key in the
            ' currency dictionary, in ProvAdditional and in AdditionalCurrencies.
            If String.IsNullOrEmpty(ProvBuPayUnit) Then ProvBuPayUnit = "<empty>"
            ProvBuCompany = MakeText(vData(6))
            ProvBuOK = MakeBool(vData(7))
            ProvBuType = MakeInt(vData(8))
            ProvType = MakeText(vData(9))
            ProvCompany = MakeText(vData(10))
            SourceID = MakeText(vData(11))
            SourceName = MakeText(vData(14))
            SourceProduct = MakeText(vData(15))
            SourceStatus = MakeText(vData(16))
            SourceBeginn = MakedateNullable(vData(17), Nothing)
            SourceIcon = MakeText(vData(18))
            SourceGroup = MakeText(vData(19))
            ProvBuRating = MakeDecimal(vData(20), Nothing)
            ProvBuCalcRate = MakeText(vData(21))
        End Sub

    End Class

    ''' <summary>
    ''' Outcome of MoveProv: whether the booking went through, the message for the user and the
    ''' exception that stopped it, if any.
    ''' </summary>
    Public Class Result
        Public ReadOnly Success As Boolean
        Public ReadOnly Message As String
        Public ReadOnly [Exception] As Exception

        Public Sub New(bSuccess As Boolean, strMessage As String, oException As Exception)
            Success = bSuccess
            Message = strMessage
            [Exception] = oException
        End Sub
    End Class

    ''' <summary>
    ''' Sum of ProvBuPayValue over the rows whose pay unit is a key of dictPayoutCurrencies;
    ''' RunningSumSelected counts only those rows that start checked. Within this class only the
    ''' constructor sets them.
    ''' </summary>
    Public RunningSum As Decimal = 0
    Public RunningSumSelected As Decimal = 0

    ''' <summary>
    ''' Carer nodes: unlocked carers in read order, followed by the locked ones appended at the end
    ''' of the constructor.
    ''' </summary>
    Public Data As New clBindingListView(Of clProvCalcSum)
    ''' <summary>
    ''' Every row of every query in one flat list; SaveCheckedPU reads its Checked flags.
    ''' </summary>
    Public SubData As New List(Of clProvData)

    Public ContractData As New clBindingListView(Of clProvData)

    ''' <summary>
    ''' Pay units that are not keys of dictPayoutCurrencies, each listed once, in order of first
    ''' appearance.
    ''' </summary>
    Public AdditionalCurrencies As New List(Of String)

    ''' <summary>
    ''' Set by MoveProv: the transaction set number under the new booking system, otherwise the
    ''' number CreateCarerTransactions returns.
    ''' </summary>
    Public TransaktionsID As Integer?

    ''' <summary>
    ''' Builds the review data; dictPayoutCurrencies is only tested for keys, its values are not
    ''' read.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal dictPayoutCurrencies As Dictionary(Of String, String))
        Dim arrQuery As New List(Of String)
        Dim arrRowIdentifier As List(Of clRowIdentifier)
        Dim vListe As Object(,)

        Dim lstSum As List(Of clProvCalcSum)

        ' Drops cached PU rows so the queries below see the current table.
        DataBlock.GetDataEngine.EmptyCache(eAgentur.xtbl.PU.Table)

        Dim Q As clSQLQuery

        Q = New clSQLQuery(DataBlock)
        Q.AddFields({"50000", "50930"})
        Q.AddFields({"32000", "32620", "32800", "32005", "32623"}) 'Vortrag + ID
        Q.AddFields({"32801", "32010"}) 'OK-Flag + Zahlfirma
        Q.AddFields({"30633", "30623"})
        Q.AddFields({"20000", "20610"})
        Q.AddFields({"10000", "10930", "20999", "20622", "20819"})

        ' This literal lands at position 18, which clProvData reads as SourceIcon, so these rows
        ' get the "contract" icon; the customer query does the same with "customer".
        Q.AddField("'contract'", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")
        Q.AddField(FieldMap.Item("20629"))
        Q.AddField(FieldMap.Item("32803"))
        Q.AddField(FieldMap.Item("32631"))


        Q.AddOrderClause("50000", False, "") 'auf Mandant sortieren
        Q.AddOrderClause("32010", False, "")
        Q.AddOrderClause("32620", False, "")


        Q.AddSimpleWhereClause("50000", "32650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True) 'Mandant

        Q.AddSimpleWhereClause("32630", "30000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
        Q.AddSimpleWhereClause("32620", "20000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True) 'niemals Endprovisionen!!!!!
        Q.AddSimpleWhereClause("32720", "20999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True) 'niemals Kuendigungsentschaedigung
        Q.AddSimpleWhereClause("20610", "10000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True) 'Kunden ausschliessen
        Q.AddSimpleWhereClause("32620", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False) 'BE!=''

        arrQuery.Add(Q.SQL)


        Q.AddSimpleWhereClause("32802", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False) 'Änderungsflag != ''



        ' The two carer queries differ only in the second column, the carer name: company, surname
        ' and first name joined with commas, or the address search name.
        If Settings.DBProps.UseNewAddresses.Value = False Then

            arrQuery.Add("SELECT Agentur_BE_Betreuer.BE_BeNr, (IsNull(Agentur_BE_Betreuer.BE_Firma, '') + ', ' + IsNull(Agentur_BE_Betreuer.BE_Name, '') + ', ' + IsNull(Agentur_BE_Betreuer.BE_Vorname, '')), Agentur_PU_ProvBuchungenTemp.PU_ID, Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr, Agentur_PU_ProvBuchungenTemp.PU_PayValue, Agentur_PU_ProvBuchungenTemp.PU_PayUnit, Agentur_PU_ProvBuchungenTemp.PU_Zahlfirma, Agentur_PU_ProvBuchungenTemp.PU_OK, Agentur_PU_ProvBuchungenTemp.PU_Type, Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr, Agentur_PU_ProvBuchungenTemp.PU_MgNr, x.BE_BeNr, x.BE_BeNr, x.BE_BeNr, /*BE_Search*/ (SELECT IsNull((Agentur_AD_Adressen.AD_Suchname), '') FROM Agentur_AD_Adressen WHERE x.BE_AddressID = AD_ID AND x.BE_Owner = AD_Owner), x.BE_Owner, x.BE_Status, 'carer', NULL, Agentur_PU_ProvBuchungenTemp.PU_Bewertung, Agentur_PU_ProvBuchungenTemp.PU_ProvBausteinID " & vbCrLf & "FROM Agentur_BE_Betreuer, " & vbCrLf & "Agentur_PU_ProvBuchungenTemp, " & vbCrLf & "Agentur_BE_Betreuer x" & vbCrLf & "WHERE (Agentur_BE_Betreuer.BE_BeNr = Agentur_PU_ProvBuchungenTemp.PU_BeNr) AND" & vbCrLf & " (x.BE_BeNr = Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr) AND" & vbCrLf & " (Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr <> N'' )" & vbCrLf & "ORDER BY Agentur_BE_Betreuer.BE_BeNr, Agentur_PU_ProvBuchungenTemp.PU_Type, Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr")
        Else

            arrQuery.Add("SELECT Agentur_BE_Betreuer.BE_BeNr, /*BE_Search*/ (SELECT IsNull((Agentur_AD_Adressen.AD_Suchname), '') FROM Agentur_AD_Adressen WHERE Agentur_BE_Betreuer.BE_AddressID = AD_ID AND Agentur_BE_Betreuer.BE_Owner = AD_Owner), Agentur_PU_ProvBuchungenTemp.PU_ID, Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr, Agentur_PU_ProvBuchungenTemp.PU_PayValue, Agentur_PU_ProvBuchungenTemp.PU_PayUnit, Agentur_PU_ProvBuchungenTemp.PU_Zahlfirma, Agentur_PU_ProvBuchungenTemp.PU_OK, Agentur_PU_ProvBuchungenTemp.PU_Type, Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr, Agentur_PU_ProvBuchungenTemp.PU_MgNr, x.BE_BeNr, x.BE_BeNr, x.BE_BeNr, /*BE_Search*/ (SELECT IsNull((Agentur_AD_Adressen.AD_Suchname), '') FROM Agentur_AD_Adressen WHERE x.BE_AddressID = AD_ID AND x.BE_Owner = AD_Owner), x.BE_Owner, x.BE_Status, 'carer', NULL, Agentur_PU_ProvBuchungenTemp.PU_Bewertung, Agentur_PU_ProvBuchungenTemp.PU_ProvBausteinID " & vbCrLf & "FROM Agentur_BE_Betreuer, " & vbCrLf & "Agentur_PU_ProvBuchungenTemp, " & vbCrLf & "Agentur_BE_Betreuer x" & vbCrLf & "WHERE (Agentur_BE_Betreuer.BE_BeNr = Agentur_PU_ProvBuchungenTemp.PU_BeNr) AND" & vbCrLf & " (x.BE_BeNr = Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr) AND" & vbCrLf & " (Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr <> N'' )" & vbCrLf & "ORDER BY Agentur_BE_Betreuer.BE_BeNr, Agentur_PU_ProvBuchungenTemp.PU_Type, Agentur_PU_ProvBuchungenTemp.PU_QuellBeNr")

        End If

        Q = New clSQLQuery(DataBlock)
        Q.AddFields({"50000", "50930"})
        Q.AddFields({"32000", "32610", "32800", "32005", "32623"}) 'Vortrag + ID
        Q.AddFields({"32801", "32010"}) 'OK-Flag + Zahlfirma

        Q.AddFields({"32802", "32610"})
        Q.AddFields({"10000", "10000"})
        Q.AddFields({"10000", "10930", "10999", "10618"})

        Q.AddField("NULL", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")
        Q.AddField("'customer'", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")
        Q.AddField("NULL", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")
        Q.AddField(FieldMap.Item("32803"))
        Q.AddField(FieldMap.Item("32631"))

        Q.AddOrderClause("50000", False, "") 'auf Mandant sortieren
        Q.AddOrderClause("32010", False, "")
        Q.AddOrderClause("32610", False, "") 'Sortierfeld!!!!


        Q.AddSimpleWhereClause("50000", "32650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True) 'Mandant
        Q.AddSimpleWhereClause("32610", "10000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
        Q.AddSimpleWhereClause("32610", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND, False) 'BE!=''
        arrQuery.Add(Q.SQL)

        ' Collects the distinct 32650 values of the PU table as BE row identifiers, so that access
        ' to all of them is prepared in one clTagResultBulk (T2) before any row is read.
        Dim VW As New clSQLQueryNew(xtbl.PU.Table, enSqlFlags.None)
        VW.Fields.Add("32650")
        VW.Distinct = True


        arrRowIdentifier = New List(Of clRowIdentifier)
        vListe = DataBlock.GetDataEngine.GetListFromQuery(VW, False, False, Nothing, True, -1)
        If vListe IsNot Nothing Then
            ' For Each over the two-dimensional result visits every element; with a single field
            ' that is one value per row.
            For Each obj In vListe
                arrRowIdentifier.Add(New clRowIdentifier(MakeText(obj), xtbl.BE.Table))
            Next
        End If



        lstSum = New List(Of clProvCalcSum)

        Dim T2 As New clTagResultBulk(DataBlock, arrRowIdentifier.ToArray, clTagAction.enTagAction.enProvCalc)


        ' Queries run in list order: contract rows, carer rows, customer rows.
        For Each tmpSQL In arrQuery

            Dim Reader As Common.DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(tmpSQL, False, Nothing, True, True, -1)
            Dim ColumnTypes(Reader.FieldCount - 1) As Object
            Dim CarerID As String = ""

            ' DictSum is new for each query, so a carer found by two queries gets two separate
            ' nodes in Data.
            Dim DictSum As New Dictionary(Of String, clProvCalcSum)
            Dim Sum As clProvCalcSum = Nothing

            Do While Reader.Read
                Reader.GetValues(ColumnTypes)

                Dim Data As New clProvData(ColumnTypes)

                Dim TR As clTagAction.clTagActionCheckAccessResult = T2.CheckAccess(New clTagAction.clTagActionEventArgs With {.Target = New clRowIdentifier(Data.BetreuerNr, xtbl.BE.Table), .Action = clTagAction.enTagActionBitNo.enProvCalc})

                ' A failed access check marks the row, and on first sight its carer node, as
                ' locked.
                Data.BetreuerGesperrt = TR.CheckFailed

                ' Each query orders by its first column, the carer number, so a node lookup is
                ' needed only when that number changes; CarerID starts empty for each query.
                If CarerID.Equals(Data.BetreuerNr) = False Then
                    CarerID = Data.BetreuerNr

                    Try

                        If DictSum.ContainsKey(Data.BetreuerNr) Then
                            Sum = DictSum(Data.BetreuerNr)
                        Else
                            Sum = New clProvCalcSum

                            Sum.CarerID = Data.BetreuerNr
                            Sum.CarerName = Data.BetreuerName
                            Sum.Locked = Data.BetreuerGesperrt
                            ' Locked carers are held back in lstSum and start unchecked; unlocked
                            ' ones go into Data at once and start checked.
                            If Data.BetreuerGesperrt Then
                                Sum.Icon = IconStore.GetImage("carergrey", 16, clIconStore.enIconState.NormalIcon)
                                Sum.Checked = False
                                lstSum.Add(Sum)
                            Else
                                Sum.Icon = IconStore.GetImage("carer", 16, clIconStore.enIconState.NormalIcon)
                                Sum.Checked = True
                                Me.Data.Add(Sum)
                            End If

                            ' The node is registered so it is reused if the same carer turns up
                            ' again later in this query's result.
                            DictSum.Add(Data.BetreuerNr, Sum)

                        End If


                    Catch ex As Exception
                        ' Any failure while finding or creating the node is replaced by a
                        ' MimevelException naming the carer number.
                        Throw New MimevelException("Der Knoten für Betreuer " & Data.BetreuerNr & " konnte weder angelegt noch gefunden werden!")
                    End Try

                End If

                Sum.Data.Add(Data)
                SubData.Add(Data)
                ContractData.Add(Data)

                ' A row starts checked only if its carer is not locked and its OK flag (column 7)
                ' is set.
                Data.Checked = Not Data.BetreuerGesperrt AndAlso Data.ProvBuOK
                Data.Icon = IconStore.GetImage(Data.SourceIcon, 16, clIconStore.enIconState.NormalIcon)


                ' One unchecked row is enough to uncheck the whole carer node; nothing here checks
                ' it again.
                If Data.Checked = False Then Sum.Checked = False


                ' Example with only "EUR" as a payout key: rows EUR 100 checked, EUR 50 unchecked
                ' and USD 20 give the node Value 150, RunningSum +150, RunningSumSelected +100,
                ' ProvAdditional("USD") = 20, and "USD" is added to AdditionalCurrencies.
                If dictPayoutCurrencies.ContainsKey(Data.ProvBuPayUnit) Then
                    Sum.Value += Data.ProvBuPayValue
                    RunningSum += Data.ProvBuPayValue
                    If MakeBool(Data.Checked) Then RunningSumSelected += Data.ProvBuPayValue
                Else

                    If Not AdditionalCurrencies.Contains(Data.ProvBuPayUnit) Then AdditionalCurrencies.Add(Data.ProvBuPayUnit)
                    Sum.ProvAdditional(Data.ProvBuPayUnit) += Data.ProvBuPayValue
                End If


            Loop

            ' Each reader is closed before the next query runs.
            Reader.Close()
            Reader = Nothing

        Next

        ' Locked carers from every query end up after all unlocked ones.
        Data.AddRange(lstSum)

    End Sub

    ''' <summary>
    ''' Sums field 32800 per value of 32005 over the rows whose OK flag 32801 is true as stored in
    ''' the database, not as shown in SubData; in the constructor's row layout these two fields are
    ''' read as ProvBuPayValue and ProvBuPayUnit.
    ''' </summary>
    Public Function GetCheckedValues(ByVal DataBlock As clDataBlock) As Dictionary(Of String, Decimal)
        Dim vListe As Object(,)

        Dim Result As New Dictionary(Of String, Decimal)

        Dim Q As clSQLQuery

        Q = New clSQLQuery(DataBlock)
        Q.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
        Q.AddField("32800", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, clSQLQuery.enExpressionType.NormalField, "")
        Q.AddField("32005", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
        Q.AddSimpleWhereClause("32801", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)


        vListe = DataBlock.GetDataEngine.GetListFromQuery(Q, False, False, Nothing, True, -1)

        If vListe IsNot Nothing Then
            For I As Integer = LBound(vListe) To UBound(vListe)
                ' Column 1 is the group key and column 0 the sum, in the order the fields were
                ' added; a repeated key keeps the last sum.
                Result(MakeText(vListe(I, 1))) = MakeDecimal(vListe(I, 0), Nothing)
            Next
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Books all OK-flagged PU rows into PB inside one transaction and reports the outcome as a
    ''' Result instead of throwing; dBookingDate is written into every copied row and passed to
    ''' CreateCarerTransactions.
    ''' </summary>
    Public Function MoveProv(ByVal DataBlock As clDataBlock, ByVal dBookingDate As Date, ByVal bForceRun As Boolean) As Result
        Dim Q As clSQLQuery
        Dim Q1 As clSQLQuery


        Try
            DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)

            Dim sBookingDate As String = clDataEngine.GetSQLPart("34003", dBookingDate, True, enClause_Operator.Clause_Equals, -1)
            Dim I As Integer = clFondsTransactionSet.GetNextTransactionSetNumber(DataBlock)

            Q = New clSQLQuery(DataBlock)
            Q1 = New clSQLQuery(DataBlock)

            ' Q is an INSERT whose target fields pair by position with the select fields of Q1;
            ' every Q.AddField below must follow its Q1.AddField partner, or values land in the
            ' wrong columns.
            Q.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT

            Q1.AddSimpleWhereClause("32801", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False) ' alle OK-markierten Buchungen!


            ' The booking date enters as a prepared SQL literal built by GetSQLPart for field
            ' 34003, not as a source field.
            Q1.AddField(sBookingDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")
            Q.AddField("34003", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q1.AddField("32010", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q.AddField("34009", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q1.AddField("32000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q.AddField("34000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q1.AddField("32999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q.AddField("34999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q1.AddField("32901", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q.AddField("34901", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q1.AddField("32900", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q.AddField("34900", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
            Q1.AddField(I.ToString, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")
            Q.AddField("3466A", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

            ' alle Felder der Komponente 32 in 34 übertragen
            For Each fld In DataBlock.TableMap("32").Fields
                ' Fields already paired above, plus 32801 and 32003, are left out; every other
                ' field keeps its last three characters under the prefix 34, so 32805 becomes
                ' 34805.
                If Not Q1.Fields.Exists(fld.FieldID) AndAlso Not fld.FieldID = "32801" AndAlso Not fld.FieldID = "32003" Then
                    Q1.AddField(fld.FieldID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
                    Q.AddField("34" & fld.FieldID.Substring(2, 3), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
                End If
            Next

            Q.AddValue(Q1, "", False)

            Q.Execute()

            DataBlock.GetDataEngine.DeleteTable(xtbl.PU.TableID)

            Dim pCount As Integer = 0


            If Settings.DBProps.UseNewProvBookingSystem.Value = True Then
                TransaktionsID = I
            Else
                TransaktionsID = CreateCarerTransactions(DataBlock, dBookingDate, CurrentCalcTerm.Term)

                If TransaktionsID Is Nothing Then Return New Result(False, _T("Es wurde keine Transaktionsnummer vergeben.", Nothing), Nothing)
            End If

            Dim arrCompanyList As New Dictionary(Of clCompany, clCarerSumList)

            ' Per company: compute costs, read the pay list again so it includes the new cost
            ' entries, and keep it for the payout pass below.
            For Each row In DataBlock.GetDataEngine.GetList(DataBlock, New String() {"23000"}, Nothing, "", 100000, True, False, Nothing, Nothing, Nothing, 0).Rows

                Dim Company As clCompany = New clCompany(DataBlock, row.Key)

                Dim CSL As clCarerSumList = clCarerSumList.GetPayList(DataBlock, Company, CurrentCalcTerm, Nothing, Nothing, Nothing)

                ' pCount adds up the returns of every CalcProvisionCosts call; anything other than
                ' 0 after both passes rolls back the whole booking.
                pCount += CalcProvisionCosts(DataBlock, "ProvCostCalculation", Company, CSL, CurrentCalcTerm, TransaktionsID.Value)
                CSL = clCarerSumList.GetPayList(DataBlock, Company, CurrentCalcTerm, Nothing, Nothing, Nothing) 'Neu einlesen wegen Kosten

                arrCompanyList.Add(Company, CSL)

                'Buchungen abschliessen


                For Each row1 In CSL

                    ' Only carer sums carrying this run's transaction number are closed, and only
                    ' under the old booking system: the carry-over is fixed first, then the payout
                    ' transfer when CheckOK is false.
                    If TransaktionsID Is Nothing OrElse row1.TransactionNrs.Contains(TransaktionsID.Value) Then


                        If Settings.DBProps.UseNewProvBookingSystem.Value = False Then
                            Call row1.FixVortrag(DataBlock)

                            If row1.CheckOK = False Then
                                Call row1.FixAuszahlungUebertrag(DataBlock, -1)

                            End If
                        End If

                    End If

                Next

            Next


            ' The payout pass starts only after every company has had its cost pass, and works on
            ' the pay lists re-read there.
            For Each pair In arrCompanyList
                pCount += CalcProvisionCosts(DataBlock, "ProvPayoutCalculation", pair.Key, pair.Value, CurrentCalcTerm, TransaktionsID.Value)
            Next
            If pCount = 0 Then


                ' The transaction sets below are written only after this commit.
                DataBlock.ExecLayer.CommitTrans()

                ' Finds each distinct 34623 value among this run's PB rows (3466A = I) and writes
                ' one clFondsTransactionSet per non-empty value, with the count of 34000 and the
                ' sum of 34800 for that value and run.
                Dim VW As New clSQLQueryNew(xtbl.PB.Table, enSqlFlags.None)
                VW.Fields.Add("34623")
                VW.Where.AddSimplePart("3466A", I)
                VW.Distinct = True

                Dim ovListe = DataBlock.GetDataEngine.GetListFromQuery(VW, False, False, Nothing, True, -1)

                If ovListe IsNot Nothing Then

                    Dim oVal As Object

                    For Each oVal In ovListe

                        If IsNotEmpty(MakeText(oVal)) Then


                            Dim FTS As New clFondsTransactionSet(DataBlock)
                            FTS.Owner = MakeText(oVal)
                            FTS.Number = I
                            FTS.CreatedDate = Date.Now
                            FTS.Type = 18
                            FTS.CalcTerm = CurrentCalcTerm.Term

                            FTS.ValueCount = MakeInt(DataBlock.GetDom("34000", enDOMFunction.DOMCount, clDataEngine.WhereCollectionFactory({"34623", MakeText(oVal)}, {"3466A", I.ToString}), 0))
                            FTS.ValueSum = MakeDecimal(DataBlock.GetDom("34800", enDOMFunction.DOMSum, clDataEngine.WhereCollectionFactory({"34623", MakeText(oVal)}, {"3466A", I.ToString}), 0), Nothing)

                            FTS.Save(DataBlock)

                        End If


                    Next


                End If

                If Not DebugMode(True) Then LicenseTrySilent()
                ' Clears the PU table, the PU and PB caches and the running flag, and only after a
                ' successful booking.
                ResetProvCalculation(DataBlock)

                Return New Result(True, _T("Die Provisionen wurden erfolgreich verbucht.", Nothing), Nothing)
            Else
                DataBlock.ExecLayer.RollbackTrans()

                Return New Result(False, _T("Die Verbuchung wurde abgebrochen. Die Berechnung der Provisionskosten ist fehlgeschlagen.", Nothing), Nothing)
            End If

        Catch ex As Exception
            ' Any exception is logged, rolled back and returned inside the Result rather than
            ' rethrown.
            LogException("clProvCalcRun:MoveProv", ex)
            DataBlock.ExecLayer.RollbackTrans()

            Return New Result(False, _T("Die Verbuchung wurde abgebrochen. Ein schwerer Fehler ist aufgetreten.", Nothing), ex)
        End Try

    End Function

    ''' <summary>
    ''' Ends a calculation run: removes the PU rows, empties the cached PU and PB rows and sets
    ''' ProvCalcRunning to 0.
    ''' </summary>
    Public Sub ResetProvCalculation(ByVal DataBlock As clDataBlock)
        DataBlock.GetDataEngine.DeleteTable(xtbl.PU.TableID)
        DataBlock.GetDataEngine.EmptyCache(xtbl.PU.Table)
        DataBlock.GetDataEngine.EmptyCache(xtbl.PB.Table)

        Settings.DBProps.ProvCalcRunning.Value = 0

    End Sub

    ''' <summary>
    ''' Writes the checkmarks of SubData to the OK flag 32801: first false for every PU row, then
    ''' true for the ProvBuIDs of checked rows, matched on 32000 (column 2, read into ProvBuID).
    ''' Returns the number of checked ids; with none checked, every row ends up false.
    ''' </summary>
    Public Function SaveCheckedPU(ByVal DataBlock As clDataBlock) As Integer

        ' OK stays true; Not OK is the false written to all rows first.
        Dim OK As Boolean = True

        Dim arrChecked() As String = (From d In SubData Where d.Checked = True Select d.ProvBuID).ToArray

        Dim Q As clSQLQuery

        Q = New clSQLQuery(DataBlock)

        Q.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
        ' This update has no where clause, so it reaches every row; it must come first, or rows
        ' unchecked in the UI would keep an old true.
        Q.AddFieldAndValue("32801", Not OK, clSQLQuery.enExpressionType.NormalField)

        Call Q.Execute()

        If arrChecked.Length > 0 Then


            ' Ids go out in batches of at most 1000 per IN list. Example: 2500 ids give ii = 2499
            ' \ 1000 = 2, so three batches at offsets 0, 1000 and 2000 with sizes 1000, 1000 and
            ' 500.
            Dim ii As Integer = (arrChecked.Length - 1) \ 1000

            Dim arrQueryVals() As String = Nothing

            For I As Integer = 0 To ii

                Dim Offset = I * 1000
                Dim Num = Min((arrChecked.Length - Offset), 1000)

                ReDim arrQueryVals(0 To Num - 1)

                Array.ConstrainedCopy(arrChecked, Offset, arrQueryVals, 0, Num)

                Q = New clSQLQuery(DataBlock)

                Q.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                Q.AddFieldAndValue("32801", OK, clSQLQuery.enExpressionType.NormalField)

                Q.AddSimpleWhereClause("32000", arrQueryVals, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

                Call Q.Execute()

            Next

        End If

        ' Drops cached PU rows so later reads see the new flags.
        DataBlock.GetDataEngine.EmptyCache(xtbl.PU.Table)

        Return arrChecked.Length


    End Function
End Class
