''' <summary>
''' Models a configured balance type and computes balances from fund bookings. A balance type maps,
''' through group tables, to a set of booking keys (GetTransactionTypes), and GetSaldo scores one
''' transaction against that set. The shared GetSaldoConfiguration and GetSaldoSumItems build SQL
''' for a target row identified by its table ID. They return one item per configured balance or per
''' booking account, with opening, monthly, cumulated and closing figures. Each item can list its
''' transactions through the shared GetFondsTransactionQuery, wrapping every row in
''' clSaldoFondsTransaction with its signed amount.
''' </summary>
Public Class clSaldo
    Inherits clRowObjectsBase

    '6C
    <mdColumnStyle.NoColumn()> _
    Overrides ReadOnly Property TableID() As String
        Get
            ' Every FieldID attribute on this class's properties starts with this table ID, for
            ' example 6C000 for ID.
            Return "6C"
        End Get
    End Property

    ''' <summary>
    ''' Values are bit positions, not flags: GetSaldoConfiguration tests SA_ShowAt against Power(2,
    ''' value), so Produkt (2) checks bit value 4 and Abrechnungsfirma (7) checks 128. A stored mask
    ''' of 5 therefore shows the balance on Vertrag (1) and Produkt (4).
    ''' </summary>
    Enum enShowAt
        ''' <summary>auf Vertrag</summary>
        Vertrag = 0
        ''' <summary>auf Beteiligung</summary>
        Beteiligung = 1
        ''' <summary>auf Produkt</summary>
        Produkt = 2
        ''' <summary>auf Kunde</summary>
        Kunde = 3
        ''' <summary>auf Vermittler</summary>
        Vermittler = 4
        ''' <summary>auf Person</summary>
        Person = 5
        ''' <summary>auf Gesellschaft</summary>
        Gesellschaft = 6
        ''' <summary>auf Abrechnungsfirma</summary>
        Abrechnungsfirma = 7
    End Enum


    ''' <summary>Empty constructor (in memory object)</summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Constructor for creating places with an existing connection</summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    ''' <summary>Constructor for  places with an existing DR</summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Builds the row identifier from the numeric balance type as key, the owner, and the SA table,
    ''' so a balance type can be addressed by its number; clSaldoConfigurationItem.GetTransactions
    ''' uses this with the item's ID.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal nType As Integer, ByVal strOwner As String)
        MyBase.New(DataBlock, New clRowIdentifier(nType.ToString(), strOwner, xtbl.SA.Table))
    End Sub

    Private _ID As Integer
    <FieldID("6C000")>
    <mdColumnStyle.ColumnStyle("ID")>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _Name As String
    <FieldID("6C800")>
    <mdColumnStyle.ColumnStyle("Bezeichnung")>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _ReadOnly As Boolean
    <FieldID("6C906")>
    <mdColumnStyle.NoColumn()>
    Public Property [ReadOnly]() As Boolean
        Get
            Return _ReadOnly
        End Get
        Set(ByVal value As Boolean)
            _ReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' When True, GetSaldo flips the sign of the computed amount as its last step.
    ''' </summary>
    Private _Negieren As Boolean
    <FieldID("6C801")>
    <mdColumnStyle.ColumnStyle("Negieren")>
    Public Property Negieren() As Boolean
        Get
            Return _Negieren
        End Get
        Set(ByVal value As Boolean)
            _Negieren = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a plain Integer rather than enShowAt; the SQL in GetSaldoConfiguration treats
    ''' SA_ShowAt as a bitmask keyed by enShowAt positions.
    ''' </summary>
    Private _ShowAt As Integer
    <FieldID("6C802")>
    <mdColumnStyle.NoColumn()>
    Public Property ShowAt() As Integer
        Get
            Return _ShowAt
        End Get
        Set(ByVal value As Integer)
            _ShowAt = value
        End Set
    End Property


    ''' <summary>Buchungsart ermitteln</summary>
    ''' <returns>Liste der für dieses Saldo zugewiesenen Buchungstypen</returns>
    Public Function GetTransactionTypes() As List(Of Integer)
        ' A Static local in an instance method, so the list lives per clSaldo instance and is
        ' filled by the first call that finds rows. Later calls return the same List object, so
        ' changes a caller makes to it stay in the cache. If the query yields no rows, the count
        ' stays 0 and the database is asked again on every call.
        Static oType As List(Of Integer) = New List(Of Integer)()
        If (oType.Count = 0) Then
            ' Follows booking type to booking-type group to balance-type group, matching owners at
            ' each join, to collect the booking keys assigned to this balance type's ID within
            ' this Owner. The owner is escaped with SqlQuote; ID is an Integer and needs no
            ' quoting.
            Dim strQuery As String = "SELECT BT_Buchungsschluessel " _
                & "FROM Fonds_BT_Buchungstypen " _
                & "INNER JOIN Fonds_BG_BuchungsTypenGruppen ON BT_Gruppe = BG_ID AND BT_Owner = BG_Owner " _
                & "INNER JOIN Fonds_SG_SaldoArtenGruppen ON SG_Gruppe = BG_ID AND SG_Owner = BG_Owner " _
                & "WHERE SG_SaldoArt = " + ID.ToString() _
                & " AND SG_Owner = '" + SqlQuote(Owner) + "'"

            Dim dt As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(strQuery)
            For Each Row As DataRow In dt.Rows
                ' Keys keep the database's row order, as the query has no ORDER BY.
                oType.Add(MakeInt(Row.Item(0)))
            Next
        End If
        Return oType
    End Function

    ''' <summary>
    ''' Scores one transaction against this balance type's booking keys: the amount counts positive
    ''' when the booking type is in the set and negative when the contra account is, so a
    ''' transaction with both in the set nets to 0. Example: value 100 with only the contra account
    ''' in the set gives -100, or 100 if Negieren is set.
    ''' </summary>
    Public Function GetSaldo(ByVal oTransaction As clFondsTransaction) As Decimal
        Dim oType As List(Of Integer) = GetTransactionTypes()
        Dim n As Decimal = Nothing

        If (oType Is Nothing) Then
            Return n
        Else
            n = 0
            If (oType.Contains(oTransaction.TransactionType)) Then
                n = MakeDecimal(oTransaction.TransactionValue)
            End If
            If (oType.Contains(oTransaction.TransactionContraAccount)) Then
                n -= MakeDecimal(oTransaction.TransactionValue)
            End If
            If (Negieren) Then
                n = -n
            End If
            Return n
        End If
    End Function


    ''' <summary>
    ''' Same rule as the clFondsTransaction overload, but reads Account and ContraAccount from the
    ''' newer transaction type. Both must have a value, since .Value is read on each.
    ''' </summary>
    Public Function GetSaldo (oTransaction As clFondsTransaction_new) As Decimal
        Dim oType As List(Of Integer) = GetTransactionTypes()
        Dim n As Decimal = Nothing

        If (oType Is Nothing) Then
            Return n
        Else
            n = 0
            If (oType.Contains(oTransaction.Account.Value)) Then
                n = MakeDecimal(oTransaction.Value)
            End If
            If (oType.Contains(oTransaction.ContraAccount.Value)) Then
                n -= MakeDecimal(oTransaction.Value)
            End If
            If (Negieren) Then
                n = -n
            End If
            Return n
        End If
    End Function


    ''' <summary>Eine Datenstrucktur für eine Saldenkonfiguration</summary>
    Public Class clSaldoConfigurationItem
        ''' <summary>
        ''' Target row whose transactions GetTransactions lists; only the parameterized constructors
        ''' set it, and GetTransactions reads its Owner and passes it to the query builder.
        ''' </summary>
        Private mriTarget As clRowIdentifier 'R#2194

        Public Sub New()
            'Empty Constructor needed for Serialisation
        End Sub

        ''' <summary>
        ''' Chosen when the designation arrives as Object, as GetSaldoConfiguration passes
        ''' reader.GetValue(1): DBNull becomes the translated placeholder text, and anything else
        ''' goes through MakeText.
        ''' </summary>
        Public Sub New(riTarget As clRowIdentifier, nId As Integer, oDesignation As Object, nSaldo As Decimal)
            mriTarget = riTarget
            Me.ID = nId
            'R#4700
            Me.Designation = If(oDesignation Is DBNull.Value, _T ("<kein Name angegeben>"), MakeText(oDesignation))
            Me.Saldo = nSaldo
        End Sub

        ''' <summary>
        ''' The String overload stores the designation unchanged, including Nothing.
        ''' </summary>
        Public Sub New(riTarget As clRowIdentifier, nId As Integer, strDesignation As String, nSaldo As Decimal)
            mriTarget = riTarget
            Me.ID = nId
            Me.Designation = strDesignation
            Me.Saldo = nSaldo
        End Sub

        Private _nID As Integer
        <mdColumnStyle.ColumnStyle("Saldo-ID")>
        Public Property ID() As Integer
            Get
                Return _nID
            End Get
            Set(value As Integer)
                _nID = value
            End Set
        End Property

        Private _strDesignation As String
        <mdColumnStyle.ColumnStyle("Bezeichnung")>
        Public Property Designation() As String
            Get
                Return _strDesignation
            End Get
            Set(value As String)
                _strDesignation = value
            End Set
        End Property

        Private _nSaldo As Decimal
        <mdColumnStyle.ColumnStyle("Saldo")>
        Public Property Saldo() As Decimal
            Get
                Return _nSaldo
            End Get
            Set(value As Decimal)
                _nSaldo = value
            End Set
        End Property

        ''' <summary>
        ''' Lists the transactions behind this balance item up to dReferenceDate. The account filter
        ''' is the booking-key set of the balance type with this ID under the target's owner. Each
        ''' row is then rescored for this balance, and only non-zero scores are kept.
        ''' </summary>
        Public Function GetTransactions(oDatablock As clDataBlock, dReferenceDate As Date, strCurrency As String) As List(Of clSaldoFondsTransaction)
            Dim arrTransactions As New List(Of clSaldoFondsTransaction)

            'R#2521 - function to create query Function
            Dim qry As clSQLQueryNew = GetFondsTransactionQuery(mriTarget, dReferenceDate, _
                                                                New clSaldo(oDatablock, ID, mriTarget.Owner).GetTransactionTypes().ToArray)


            ' to allow sort direction specify boolean in construction - sqlflags are not used
            qry.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("60005", New Nullable(Of Boolean)(False)))
            qry.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("60800", New Nullable(Of Boolean)(False)))

            'currency                                                        
            Dim strAccountingCurrency As String = New clFonds(oDatablock, mriTarget.Owner).AccountingMandator.Currency
            Dim blAccountingCurrency As Boolean = strCurrency = strAccountingCurrency

            For Each transaction As clFondsTransaction_new In qry.GetRows(Of clFondsTransaction_new)(oDatablock, Function(db As clDataBlock, rd As clRowData) New clFondsTransaction_new(db, rd))

                ' Rows with no Value or a zero Value are skipped before any scoring.
                If transaction.Value.HasValue AndAlso transaction.Value.Value <> 0 Then

                    ' The same row is wrapped in the older clFondsTransaction to use its GetSaldo
                    ' overload that takes the balance ID; a score of 0 means the row does not
                    ' count for this balance and is dropped.
                    Dim valu As Decimal= (new clFondsTransaction(oDatablock, transaction.Row)).GetSaldo (ID) 'R#4550
                    If (valu <> 0) Then
                        arrTransactions.Add(New clSaldoFondsTransaction(transaction, valu))
                    End If
                End If

            Next

            Return arrTransactions
        End Function

    End Class

#Region "Listing"


   

    ''' <summary>DataStrucktur für eine Buchungszeile</summary><remarks></remarks>
    Public Class clSaldoSumItem

        ''' <summary>
        ''' Target row used by GetTransactions to restrict the query; only the full constructor sets
        ''' it.
        ''' </summary>
        Private mriTarget As clRowIdentifier

        ''' <summary>
        ''' Booking key of the ledger account this row summarises; GetTransactions queries only this
        ''' account.
        ''' </summary>
        Private _nLedgerAccountID As Integer
        Public Property LedgerAccountID() As Integer
            Get
                Return _nLedgerAccountID
            End Get
            Set(value As Integer)
                _nLedgerAccountID = value
            End Set
        End Property

        Private _strDesignation As String
        Public Property Designation() As String
            Get
                Return _strDesignation
            End Get
            Set(value As String)
                _strDesignation = value
            End Set
        End Property

        ''' <summary>
        ''' Balance brought forward: net bookings on the account minus net bookings where it is the
        ''' contra account, dated before the fiscal-year start computed in GetSaldoSumItems.
        ''' </summary>
        Private _nOpeningBalance As Decimal
        Public Property OpeningBalance() As Decimal
            Get
                Return _nOpeningBalance
            End Get
            Set(value As Decimal)
                _nOpeningBalance = value
            End Set
        End Property

        ''' <summary>
        ''' Debit turnover from the first of the reference month through the reference date; see the
        ''' Monat S column in GetSaldoSumItems.
        ''' </summary>
        Private _nMonthlySoll As Decimal
        Public Property MonthlySoll() As Decimal
            Get
                Return _nMonthlySoll
            End Get
            Set(value As Decimal)
                _nMonthlySoll = value
            End Set
        End Property

        ''' <summary>
        ''' Credit turnover over the same monthly range, taken from the Monat H column as a positive
        ''' figure.
        ''' </summary>
        Private _nMonthlyHaben As Decimal
        Public Property MonthlyHaben() As Decimal
            Get
                Return _nMonthlyHaben
            End Get
            Set(value As Decimal)
                _nMonthlyHaben = value
            End Set
        End Property

        ''' <summary>
        ''' Debit turnover from the fiscal-year start through the reference date (Kum. S).
        ''' </summary>
        Private _nCumulatedSoll As Decimal
        Public Property CumulatedSoll() As Decimal
            Get
                Return _nCumulatedSoll
            End Get
            Set(value As Decimal)
                _nCumulatedSoll = value
            End Set
        End Property

        ''' <summary>
        ''' Credit turnover from the fiscal-year start through the reference date (Kum. H).
        ''' </summary>
        Private _nCumulatedHaben As Decimal
        Public Property CumulatedHaben() As Decimal
            Get
                Return _nCumulatedHaben
            End Get
            Set(value As Decimal)
                _nCumulatedHaben = value
            End Set
        End Property

        ''' <summary>
        ''' Closing balance as the SQL computes it: OpeningBalance + CumulatedSoll - CumulatedHaben.
        ''' </summary>
        Private _nSaldo As Decimal
        Public Property Saldo() As Decimal
            Get
                Return _nSaldo
            End Get
            Set(value As Decimal)
                _nSaldo = value
            End Set
        End Property

        Public Sub New()
            'Empty Constructor needed for Serialisation
        End Sub

        ''' <summary>
        ''' Arguments follow the column order of the GetSaldoSumItems result, which passes them
        ''' positionally from the reader.
        ''' </summary>
        Public Sub New(riTarget As clRowIdentifier, nLedgerAccountID As Integer, strDesignation As String, nOpeningBalance As Decimal, nMonthlySoll As Decimal, nMonthlyHaben As Decimal, nCumulatedSoll As Decimal, nCumulatedHaben As Decimal, nSaldo As Decimal)
            mriTarget = riTarget
            Me.LedgerAccountID = nLedgerAccountID
            Me.Designation = strDesignation
            Me.OpeningBalance = nOpeningBalance
            Me.MonthlySoll = nMonthlySoll
            Me.MonthlyHaben = nMonthlyHaben
            Me.CumulatedSoll = nCumulatedSoll
            Me.CumulatedHaben = nCumulatedHaben
            Me.Saldo = nSaldo
        End Sub

        ''' <summary>
        ''' Lists each transaction on or before dReferenceDate that touches this ledger account,
        ''' signed from the account's point of view: as booked when on the account, negated when it
        ''' is the contra account. Example: 50 with ContraAccount equal to LedgerAccountID yields
        ''' -50.
        ''' </summary>
        Public Function GetTransactions(oDatablock As clDataBlock, dReferenceDate As Date, strCurrency As String) As List(Of clSaldoFondsTransaction)
            Dim arrTransactions As New List(Of clSaldoFondsTransaction)

            'R#2521 - function to create query Function, Anything above Month would need to look at every Year ==> 
            Dim qry As clSQLQueryNew = GetFondsTransactionQuery(mriTarget, dReferenceDate, New Integer() {Me.LedgerAccountID})

            'currency										
            Dim strAccountingCurrency As String = New clFonds(oDatablock, mriTarget.Owner).AccountingMandator.Currency
            ' Amounts come from ForeignValue whenever the requested currency differs from the
            ' product's accounting-mandator currency, otherwise from Value; GetSaldoSumItems makes
            ' the same decision by swapping column names.
            Dim blForeignCurrency As Boolean = strCurrency <> strAccountingCurrency

            'getting Foreign Currencies is expensive - we could run sql query over collection (but this sums always the value)
            For Each transaction As clFondsTransaction_new In qry.GetRows(Of clFondsTransaction_new)(oDatablock, Function(db As clDataBlock, rd As clRowData) New clFondsTransaction_new(db, rd))                                                                  'R#2257

                If blForeignCurrency Then
                    ' Missing and zero amounts are skipped, so the result holds only rows that
                    ' change the balance.
                    If transaction.ForeignValue.HasValue AndAlso transaction.ForeignValue.Value <> 0 Then
                        Dim nValue As Decimal = transaction.ForeignValue.Value * If(transaction.ContraAccount = LedgerAccountID, -1, 1)
                        If nValue <> 0 Then
                            arrTransactions.Add(New clSaldoFondsTransaction(transaction, nValue))
                        End If
                    End If
                Else
                    If transaction.Value.HasValue AndAlso transaction.Value.Value <> 0 Then
                        Dim nValue As Decimal = transaction.Value.Value * If(transaction.ContraAccount = LedgerAccountID, -1, 1)
                        If nValue <> 0 Then
                            arrTransactions.Add(New clSaldoFondsTransaction(transaction, nValue))
                        End If
                    End If
                End If
            Next

            Return arrTransactions
        End Function

    End Class

#End Region

    ''' <summary>Datenstrucktur für Fonds-Transaktion mit Saldo</summary><remarks></remarks>
    Public Class clSaldoFondsTransaction

        ''' <summary>
        ''' Wrapped transaction; every property except Saldo reads through to it.
        ''' </summary>
        Private moTransaction As clFondsTransaction_new
        ''' <summary>
        ''' Signed amount supplied by the caller, computed per balance type or per ledger account;
        ''' it can differ from Amount in sign, and in currency when ForeignValue was used.
        ''' </summary>
        Private mnSaldo As Decimal

        Public Sub New(ByVal oTransaction As clFondsTransaction_new, ByVal nSaldo As Decimal)
            moTransaction = oTransaction
            mnSaldo = nSaldo
        End Sub

        Public ReadOnly Property HoldingID() As String
            Get
                Return moTransaction.BeteiligungsNr
            End Get
        End Property

        Public ReadOnly Property ContractID() As String
            Get
                Return moTransaction.VertragsNr
            End Get
        End Property

        Public ReadOnly Property DocumentDate() As Date?
            Get
                Return moTransaction.DocumentDate
            End Get
        End Property

        Public ReadOnly Property ValutaDate() As Date?
            Get
                Return moTransaction.ValutaDate
            End Get
        End Property

        Public ReadOnly Property BuchungsText() As String
            Get
                Return moTransaction.Description
            End Get
        End Property

        Public ReadOnly Property Account() As Integer?
            Get
                Return moTransaction.Account
            End Get
        End Property

        Public ReadOnly Property ContraAccount() As Integer?
            Get
                Return moTransaction.ContraAccount
            End Get
        End Property

        ''' <summary>
        ''' Always the wrapped Value, even when Saldo was derived from ForeignValue.
        ''' </summary>
        Public ReadOnly Property Amount() As Decimal?
            Get
                Return moTransaction.Value
            End Get
        End Property

        Public ReadOnly Property Saldo() As Decimal
            Get
                Return mnSaldo
            End Get
        End Property

        <mdColumnStyle.NoColumn()> _
        Public ReadOnly Property TransactionIdentifier() As clRowIdentifier
            Get
                Return moTransaction.Identifier.Clone()
            End Get
        End Property
    End Class


#Region "Queries"

    ''' <summary>Query for clSaldoFondsTransaction list. - R#2521</summary>
    ''' <param name="riTarget"></param>
    ''' <param name="dReferenceDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetFondsTransactionQuery(riTarget As clRowIdentifier, dReferenceDate As Date, arrAccounts As Integer()) As clSQLQueryNew
        ' Get (newest) Configuration - Accounts
        Dim qry As New clSQLQueryNew(enSqlFlags.None)

        ' The account filter below is its own OR group, so a booking matches when either of the
        ' two account fields is in arrAccounts.
        qry.From.Table = xtbl.BD.Table
        ' create query with all needed informations (everything, wich will be selected)
        If riTarget.TableID = "80" Then
            qry.Where.Parts.Add(New clSQLQueryNew.clCondition("60680", riTarget.Key))
        ElseIf riTarget.TableID = "20" Then
            qry.Where.Parts.Add(New clSQLQueryNew.clCondition("60620", riTarget.Key))
        End If
        qry.Where.Parts.Add (New clSQLQueryNew.clCondition("60999", riTarget.Owner))
        ' Includes bookings dated on the reference date itself (equal or less).
        qry.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("60005", dReferenceDate), mdPublicEnums.enClause_Operator.Clause_EqualorLess))

        Dim filter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        ' The filter is created with AND and then switched to OR, so a row qualifies when either
        ' field 60661 or field 60008 lies in arrAccounts.
        filter.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
        filter.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap("60661"), arrAccounts))
        filter.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap("60008"), arrAccounts))

        qry.Where.Parts.Add(filter)

        Return qry

    End Function

    ''' <summary>Escapes a value for use inside a SQL string literal</summary>
    Private Shared Function SqlQuote(ByVal strValue As String) As String
        ' Doubles each single quote so the value stays inside a '...' literal, for example ab'c
        ' becomes ab''c; Nothing yields an empty string.
        Return If(strValue, String.Empty).Replace("'", "''")
    End Function

#End Region


    ''' <summary>Returns a List of the configured SaldoSums - R#2521</summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="riTarget"></param>
    ''' <param name="dReferenceDate"></param>
    ''' <param name="strCurrency"></param>
    ''' <returns></returns>
    ''' <remarks>O#55</remarks>
    Public Shared Function GetSaldoConfiguration(ByVal oDataBlock As clDataBlock, _
                                          ByVal riTarget As clRowIdentifier, _
                                          ByVal dReferenceDate As Date, _
                                          ByVal strCurrency As String) As List(Of clSaldoConfigurationItem)

        Dim arrRes As New List(Of clSaldoConfigurationItem)

        'Kunden,Personen, Gesellschaften, Vermittler, Abrechnungsfirmen und Produkte
        Dim strVertragsNr As String
        Dim strQuery As String
        ' strVertragsNr is the owner that SA_Owner must match: the target's Owner by default,
        ' switched to the target's Key for 2A and 23.
        strVertragsNr = riTarget.Owner
        ' Picks the table-valued function and its arguments per target table; an unsupported table
        ' ID throws ArgumentException before any query runs.
        Select Case riTarget.TableID
            Case "80"
                ' Table 80 passes the key to SaldoListFWBet; table 20 below passes it to
                ' SaldoListFW in the same position.
                strQuery = "dbo.SaldoListFWBet('" + SqlQuote(strCurrency) _
                        & "', '" & SqlQuote(riTarget.Key) _
                        & "', '" & SqlQuote(riTarget.Owner) _
                        & "' , " & DBLayer.SQLDateParameterObject(dReferenceDate) _
                        & ", NULL)"            '#4504: May 9, 2022 5:46:45 PM
            Case "20"
                strQuery = "dbo.SaldoListFW('" + SqlQuote(strCurrency) _
                        & "', '" & SqlQuote(riTarget.Key) _
                        & "', '" & SqlQuote(riTarget.Owner) _
                        & "' , " & DBLayer.SQLDateParameterObject(dReferenceDate) _
                        & ", NULL)"            '#4504: May 9, 2022 5:46:45 PM
            ' Table 21 passes NULL in the key position, so only currency, owner and date restrict
            ' the function.
            Case "21"
                strQuery = "dbo.SaldoListFW('" + SqlQuote(strCurrency) _
                        & "', NULL, '" & SqlQuote(riTarget.Owner) _
                        & "' , " & DBLayer.SQLDateParameterObject(dReferenceDate) _
                        & ", NULL)"            '#4504: May 9, 2022 5:46:45 PM
            ' Tables 2A and 23 use the WithTarget function, passing NULL as the second argument
            ' and the key as the fourth, and they switch the balance-type owner to the key.
            Case "2A"
                strQuery = "dbo.SaldoListFWWithTarget('" + SqlQuote(strCurrency) _
                        & "', NULL, '" & SqlQuote(riTarget.Owner) _
                        & "', '" & SqlQuote(riTarget.Key) _
                        & "' , " & DBLayer.SQLDateParameterObject(dReferenceDate) _
                        & ", NULL)"            '#4504: May 9, 2022 5:46:45 PM
                strVertragsNr = riTarget.Key
            Case "23"
                strQuery = "dbo.SaldoListFWWithTarget('" + SqlQuote(strCurrency) _
                        & "', NULL, '" & SqlQuote(riTarget.Owner) _
                        & "', '" & SqlQuote(riTarget.Key) _
                        & "' , " & DBLayer.SQLDateParameterObject(dReferenceDate) _
                        & ", NULL)"            '#4504: May 9, 2022 5:46:45 PM
                strVertragsNr = riTarget.Key
            Case Else
                Throw New ArgumentException(String.Format("wrong table id {0} for GetSaldoConfiguration function", riTarget.TableID))
        End Select

        'product have no trust
        strQuery = vbCrLf + "SELECT " + vbCrLf _
            + vbTab + "[Saldo-ID] = SA_ID " + vbCrLf _
            + vbTab + ", [Bezeichnung] = SA_Name " + vbCrLf _
            + vbTab + ", [Saldo] = Summe " + vbCrLf _
            + "FROM " & strQuery & " " + vbCrLf _
            + "INNER JOIN Fonds_SA_SaldoArten ON Saldo = SA_ID " + vbCrLf _
            + "WHERE SA_Owner = '" + SqlQuote(strVertragsNr) + "' " + vbCrLf _
            + If(riTarget.TableID = "20", String.Format("AND SA_ShowAt & Power(2, {0}) != 0 ", CInt(enShowAt.Vertrag)), "") + vbCrLf _
            + If(riTarget.TableID = "80", String.Format("AND SA_ShowAt & Power(2, {0}) != 0 ", CInt(enShowAt.Beteiligung)), "") + vbCrLf _
            + If(riTarget.TableID = "21", String.Format("AND SA_ShowAt & Power(2, {0}) != 0 ", CInt(enShowAt.Produkt)), "") + vbCrLf _
            + If(riTarget.TableID = "2A", String.Format("AND SA_ShowAt & Power(2, {0}) != 0 ", CInt(enShowAt.Gesellschaft)), "") + vbCrLf _
            + If(riTarget.TableID = "23", String.Format("AND SA_ShowAt & Power(2, {0}) != 0 ", CInt(enShowAt.Abrechnungsfirma)), "") + vbCrLf _
            + "ORDER BY SA_ID "

        ' The statement selects SA_ID, SA_Name and Summe from the chosen function, joined to the
        ' balance types on Saldo = SA_ID. It filters on SA_Owner and on one SA_ShowAt bit for the
        ' target (20 gives 1, 80 gives 2, 21 gives 4, 2A gives 64, 23 gives 128) and orders by
        ' SA_ID. At most one bit condition applies, since the table IDs differ.
        Using reader As Data.Common.DbDataReader = oDataBlock.GetDataEngine.GetDataReaderFromQuery(strQuery)
            While reader.Read()
                ' GetValue(1) returns Object, which selects the constructor that maps a DBNull
                ' name to the placeholder; the ID and sum columns are read with typed getters.
                arrRes.Add(New clSaldoConfigurationItem(riTarget, _
                                                        reader.GetInt32(0), _
                                                        reader.GetValue(1), _
                                                        reader.GetDecimal(2)))
            End While
            reader.Close()
        End Using


        Return arrRes
    End Function


    ''' <summary>Returns a List of clSaldoSumItem for all LedgerAccountIDs used in tonsData - R#2521</summary>
    ''' <param name="oDataBlock"></param>
    ''' <param name="riTarget">Product or BetNR or Contract as Base Row Identifier</param>
    ''' <param name="dReferenceDate"></param>
    ''' <param name="strCurrency"></param>
    ''' <returns></returns>
    ''' <remarks>Replace clLedgerAccount.ReadLedgerAccount() !!! 
    ''' dReferenceDate &lt;= Buchungs-Valuta Beware
    ''' </remarks>
    Public Shared Function GetSaldoSumItems(oDataBlock As clDataBlock, _
                                          riTarget As clRowIdentifier, _
                                          dReferenceDate As Date, _
                                          strCurrency As String) As List(Of clSaldoSumItem)

        Dim arrRes As New List(Of clSaldoSumItem)

        '1. Grundeinstellungen
        Dim strQuery As String = _
            vbCrLf + "DECLARE @Produkt VARCHAR(MAX) = '" & SqlQuote(riTarget.Owner) & "' " + vbCrLf _
            + "DECLARE @Currency VARCHAR(MAX) = '" & SqlQuote(strCurrency) & "' " + vbCrLf

        ' @VonDatum is the first of the reference month: DateAdd by 1-Day(@BisDatum) days, so day
        ' 17 moves back 16 days. @WJBeginn is day 01 of the product's fiscal start month, in the
        ' reference year when that month is not after the reference month, else the year before.
        ' Example: start month 7 with reference month 3 gives month 07 of the previous year.
        strQuery += vbCrLf + "-- Zeitraum (Monat und Wirtschaftsjahr) " + vbCrLf _
            + "DECLARE @BisDatum DATETIME = CAST(" & DBLayer.SQLDateParameterObject(dReferenceDate) & " AS DATETIME) " + vbCrLf _
            + "DECLARE @VonDatum DATETIME = DateAdd(dd, 1-Day(@BisDatum), @BisDatum) -- Erster des Monats " + vbCrLf _
            + "DECLARE @WJMonat INTEGER = (SELECT PR_WJBeginn FROM Agentur_PR_Produkte WHERE PR_Owner = @Produkt) " + vbCrLf _
            + "DECLARE @WJBeginn DATETIME = Cast(CASE WHEN @WJMonat <= Month(@VonDatum) THEN Year(@VonDatum) ELSE Year(@VonDatum)-1 END AS VARCHAR(4)) + RIGHT('0' + Cast(@WJMonat AS VARCHAR(2)),2) + '01' " + vbCrLf

        ' Each column combines the account's own bookings with its contra bookings, negating the
        ' latter. Soll takes positive amounts on the account and negated negatives on the contra
        ' side, Haben the reverse, and Saldo = opening + Kum. S - Kum. H. Example: +100 and -30 on
        ' the account, +20 and -10 as contra, opening 0 give Kum. S 110, Kum. H 50, Saldo 60.
        strQuery += vbCrLf _
                    + "SELECT * FROM ( " + vbCrLf _
                    + "SELECT Konto = BT_BuchungsSchluessel, Bezeichnung = IsNull(BT_BuText, '!!Bezeichnung des Buchungskontos fehlt!!'), " + vbCrLf _
                    + vbTab + "'Eröffnungsbilanz' =   IsNull( AnfangssaldoKonto, 0)" + vbTab + "  + IsNull(-AnfangssaldoGGKto, 0), " + vbCrLf _
                    + vbTab + "'Monat S' =" + vbTab + vbTab + vbTab + "IsNull( SaldoMonatKontoS, 0)" + vbTab + "   + IsNull(-SaldoMonatGGKtoS, 0), " + vbCrLf _
                    + vbTab + "'Monat H' =" + vbTab + vbTab + vbTab + "IsNull(-SaldoMonatKontoH, 0)" + vbTab + "   + IsNull( SaldoMonatGGKtoH, 0), " + vbCrLf _
                    + vbTab + "'Kum. S' =" + vbTab + vbTab + vbTab + " IsNull( SaldoKumuliertKontoS, 0)   + IsNull(-SaldoKumuliertGGKtoS, 0), " + vbCrLf _
                    + vbTab + "'Kum. H' =" + vbTab + vbTab + vbTab + " IsNull(-SaldoKumuliertKontoH, 0)   + IsNull( SaldoKumuliertGGKtoH, 0), " + vbCrLf _
                    + vbTab + "'Saldo' =" + vbTab + vbTab + vbTab + "  IsNull( AnfangssaldoKonto, 0)" + vbTab + "  + IsNull(-AnfangssaldoGGKto, 0)" + vbTab + vbTab + "--" + vbTab + "Anfangssaldo " + vbCrLf _
                    + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + " + IsNull( SaldoKumuliertKontoS, 0)   + IsNull(-SaldoKumuliertGGKtoS, 0)" + vbTab + "--  + SaldoKumuliertSoll " + vbCrLf _
                    + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + " - IsNull(-SaldoKumuliertKontoH, 0)   - IsNull( SaldoKumuliertGGKtoH, 0)" + vbTab + "--  - SaldoKumuliertHaben " + vbCrLf


        ' Six grouped derived tables feed those columns. bd1 and bd2 sum bookings before
        ' @WJBeginn, bd3 and bd4 split them by sign between @VonDatum and @BisDatum, and bd5 and
        ' bd6 between @WJBeginn and @BisDatum, with BETWEEN inclusive. LEFT OUTER JOINs on owner,
        ' booking key and @Currency leave NULLs for accounts without bookings, which IsNull turns
        ' into 0.
        strQuery += vbCrLf _
            + "FROM Fonds_BT_Buchungstypen " + vbCrLf _
            + "INNER JOIN Agentur_PR_Produkte ON BT_Owner = PR_Owner " + vbCrLf _
            + "LEFT OUTER JOIN ( " + vbCrLf _
            + vbTab + "SELECT BD_Owner, BD_Currency, AnfangssaldoGGKto = SUM(BD_BuchungsSumme), BS = BD_Gegenkonto " + vbCrLf _
            + vbTab + "FROM Fonds_BD_Buchungsdaten " + vbCrLf _
            + vbTab + "WHERE BD_Owner = @Produkt AND BD_BelegDatum < @WJBeginn " + vbCrLf _
            + vbTab + "GROUP BY BD_Owner, BD_Currency, BD_Gegenkonto" + vbCrLf _
            + vbTab + ") bd1 ON bd1.BD_Owner = PR_Owner AND bd1.BS = BT_BuchungsSchluessel AND bd1.BD_Currency = @Currency " + vbCrLf _
            + "LEFT OUTER JOIN ( " + vbCrLf _
            + vbTab + "SELECT BD_Owner, BD_Currency, AnfangssaldoKonto = SUM(BD_BuchungsSumme), BS = BD_BuchungsSchluessel " + vbCrLf _
            + vbTab + "FROM Fonds_BD_Buchungsdaten " + vbCrLf _
            + vbTab + "WHERE BD_Owner = @Produkt AND BD_BelegDatum < @WJBeginn " + vbCrLf _
            + vbTab + "GROUP BY BD_Owner, BD_Currency, BD_BuchungsSchluessel " + vbCrLf _
            + vbTab + ") bd2 ON bd2.BD_Owner = PR_Owner AND bd2.BS = BT_BuchungsSchluessel AND bd2.BD_Currency = @Currency " + vbCrLf _
            + "LEFT OUTER JOIN ( " + vbCrLf _
            + vbTab + "SELECT BD_Owner, BD_Currency, BS = BD_Gegenkonto, " + vbCrLf _
            + vbTab + vbTab + "SaldoMonatGGKtoH = SUM(CASE WHEN BD_BuchungsSumme > 0 THEN BD_BuchungsSumme ELSE 0 END), " + vbCrLf _
            + vbTab + vbTab + "SaldoMonatGGKtoS = SUM(CASE WHEN BD_BuchungsSumme < 0 THEN BD_BuchungsSumme ELSE 0 END) " + vbCrLf _
            + vbTab + "FROM Fonds_BD_Buchungsdaten " + vbCrLf _
            + vbTab + "WHERE BD_Owner = @Produkt AND BD_BelegDatum BETWEEN @VonDatum AND @BisDatum " + vbCrLf _
            + vbTab + "GROUP BY BD_Owner, BD_Currency, BD_Gegenkonto " + vbCrLf _
            + vbTab + ") bd3 ON bd3.BD_Owner = PR_Owner AND bd3.BS = BT_BuchungsSchluessel AND bd3.BD_Currency = @Currency " + vbCrLf _
            + "LEFT OUTER JOIN ( " + vbCrLf _
            + vbTab + "SELECT BD_Owner, BD_Currency, BS = BD_BuchungsSchluessel, " + vbCrLf _
            + vbTab + vbTab + "SaldoMonatKontoS = SUM(CASE WHEN BD_BuchungsSumme > 0 THEN BD_BuchungsSumme ELSE 0 END), " + vbCrLf _
            + vbTab + vbTab + "SaldoMonatKontoH = SUM(CASE WHEN BD_BuchungsSumme < 0 THEN BD_BuchungsSumme ELSE 0 END) " + vbCrLf _
            + vbTab + "FROM Fonds_BD_Buchungsdaten " + vbCrLf _
            + vbTab + "WHERE BD_Owner = @Produkt AND BD_BelegDatum BETWEEN @VonDatum AND @BisDatum " + vbCrLf _
            + vbTab + "GROUP BY BD_Owner, BD_Currency, BD_BuchungsSchluessel " + vbCrLf _
            + vbTab + ") bd4 ON bd4.BD_Owner = PR_Owner AND bd4.BS = BT_BuchungsSchluessel AND bd4.BD_Currency = @Currency " + vbCrLf _
            + "LEFT OUTER JOIN ( " + vbCrLf _
            + vbTab + "SELECT BD_Owner, BD_Currency, BS = BD_Gegenkonto, " + vbCrLf _
            + vbTab + vbTab + "SaldoKumuliertGGKtoH = SUM(CASE WHEN BD_BuchungsSumme > 0 THEN BD_BuchungsSumme ELSE 0 END), " + vbCrLf _
            + vbTab + vbTab + "SaldoKumuliertGGKtoS = SUM(CASE WHEN BD_BuchungsSumme < 0 THEN BD_BuchungsSumme ELSE 0 END) " + vbCrLf _
            + vbTab + "FROM Fonds_BD_Buchungsdaten " + vbCrLf _
            + vbTab + "WHERE BD_Owner = @Produkt AND BD_BelegDatum BETWEEN @WJBeginn AND @BisDatum " + vbCrLf _
            + vbTab + "GROUP BY BD_Owner, BD_Currency, BD_Gegenkonto " + vbCrLf _
            + vbTab + ") bd5 ON bd5.BD_Owner = PR_Owner AND bd5.BS = BT_BuchungsSchluessel AND bd5.BD_Currency = @Currency " + vbCrLf _
            + "LEFT OUTER JOIN ( " + vbCrLf _
            + vbTab + "SELECT BD_Owner, BD_Currency, BS = BD_BuchungsSchluessel, " + vbCrLf _
            + vbTab + vbTab + "SaldoKumuliertKontoS = SUM(CASE WHEN BD_BuchungsSumme > 0 THEN BD_BuchungsSumme ELSE 0 END), " + vbCrLf _
            + vbTab + vbTab + "SaldoKumuliertKontoH = SUM(CASE WHEN BD_BuchungsSumme < 0 THEN BD_BuchungsSumme ELSE 0 END) " + vbCrLf _
            + vbTab + "FROM Fonds_BD_Buchungsdaten " + vbCrLf _
            + vbTab + "WHERE BD_Owner = @Produkt AND BD_BelegDatum BETWEEN @WJBeginn AND @BisDatum " + vbCrLf _
            + vbTab + "GROUP BY BD_Owner, BD_Currency, BD_BuchungsSchluessel " + vbCrLf _
            + vbTab + ") bd6 ON bd6.BD_Owner = PR_Owner AND bd6.BS = BT_BuchungsSchluessel AND bd6.BD_Currency = @Currency " + vbCrLf

        ' For targets other than 21, booking types with the lowest bit of BT_Type set are
        ' excluded, and a NULL type counts as 0. The outer filter drops accounts whose six figures
        ' are all zero, and rows come back ordered by booking key.
        strQuery += vbCrLf _
                    + "WHERE PR_Owner = @Produkt " + vbCrLf _
                    + If(riTarget.TableID <> "21", vbTab + "AND" + vbTab + "IsNull(BT_Type, 0) & Power(2, 0) <> 1", "") _
            + vbCrLf + ") susa " + vbCrLf _
    + "WHERE [Eröffnungsbilanz] != 0 OR [Monat S] != 0 OR [Monat H] != 0 OR [Kum. S] != 0 OR [Kum. H] != 0 OR [Saldo] != 0" + vbCrLf _
            + "ORDER BY Konto"
        'required to have only entries where there is something

        ' adapt procedure to Trust Object
        If riTarget.TableID = "80" Then
            ' Narrowing works by text substitution: each exact 'BD_Owner = @Produkt', found only
            ' in the six derived tables' WHERE clauses, gains a BetNr (80) or VertragsNr (20)
            ' condition. Rewording or respacing that phrase in the query would silently drop the
            ' narrowing.
            strQuery = "DECLARE @BetNr VARCHAR(MAX) = '" & SqlQuote(riTarget.Key) & "' " + strQuery
            strQuery = strQuery.Replace("BD_Owner = @Produkt", "BD_BetNr = @BetNr AND BD_Owner = @Produkt")
        ElseIf riTarget.TableID = "20" Then
            strQuery = "DECLARE @VertragsNr VARCHAR(MAX) = '" & SqlQuote(riTarget.Key) & "' " + strQuery
            strQuery = strQuery.Replace("BD_Owner = @Produkt", "BD_VertragsNr = @VertragsNr AND BD_Owner = @Produkt")
        End If

        ' Loaded to compare strCurrency with the accounting mandator's currency.
        Dim oProdukt As New clFonds(oDataBlock, riTarget.Owner)	'to have Accounting Mandator and Currency

        ' A global Replace swaps the column names everywhere, including select lists and the
        ' bdN.BD_Currency join conditions, so the sums and the currency matching both switch to
        ' the foreign-currency columns together.
        If strCurrency <> oProdukt.AccountingMandator.Currency Then     'replace all BD names 
            strQuery = strQuery.Replace("BD_Currency", "BD_FWCurrency")
            strQuery = strQuery.Replace("BD_BuchungsSumme", "BD_FWBuchungsSumme")				'R#4847
        End If


        Using reader As Data.Common.DbDataReader = oDataBlock.GetDataEngine.GetDataReaderFromQuery(strQuery)
            While reader.Read()
                ' Column order is Konto, Bezeichnung, then the six figures; IsNull in the SQL
                ' keeps NULLs away from GetString and GetDecimal.
                arrRes.Add(New clSaldoSumItem(riTarget, reader.GetInt32(0), reader.GetString(1), reader.GetDecimal(2), reader.GetDecimal(3), reader.GetDecimal(4), reader.GetDecimal(5), reader.GetDecimal(6), reader.GetDecimal(7)))
            End While
            reader.Close()
        End Using

        Return arrRes
    End Function


End Class
