' Builds clOposTransaction objects from rows of the SQL functions dbo.OffenePostenWithTarget and
' dbo.OffenePostenStichtagWithTarget, or from a transaction or open-item identifier, and works out
' their foreign-currency amounts. Each static query builds a parameter dictionary, runs its SQL
' through the data block's ExecLayer, and wraps every result row with the row constructor. That
' constructor, like the identifier constructor, ends by calling PrepareFW. Obsolete overloads only
' forward to newer ones, passing Nothing for the accounting-target arguments. QueryOposUebersicht
' merges the creditor and debtor item sets into one table, either as a flat list or as totals
' grouped per holding and owner.
Imports eAgentur.clRowObjectsBase
Imports eAgentur.Fields.BD_Fields


Partial Public Class clOposTransaction

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Builds the object from a result row of the open-item SQL functions. The base takes the row
    ''' as table "60" data, and the OP_ columns plus AuszahlungIn and Zahlstatus are copied into the
    ''' open-item properties, so every row passed in must have all of those columns.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As DataRow)
        MyBase.New(oDataBlock, New clRowData("60", oRow))

        Me.OposID = MakeText(oRow("OP_ID"))
        Me.Art = MakeText(oRow("OP_Art"))
        Me.OposKonto = MakeInt(oRow("OP_Konto"))
        Me.AusgleichKonto = MakeInt(oRow("OP_AusglKonto"))
        Me.GegenKonto = MakeInt(oRow("OP_GegenKonto"))
        Me.SummeOffen = MakeDecimal(oRow("OP_Rest"), Nothing)
        Me.SummeGesamt = MakeDecimal(oRow("OP_Gesamt"), Nothing)
        Me.Gesperrt = MakeBool(oRow("OP_Gesperrt"))
        Me.Sperrgrund = MakeText(oRow("OP_Sperrgrund"))
        Me.Approved = MakedateNullable(oRow("OP_Approved"), Nothing)
        Me.ApprovedBy = MakeText(oRow("OP_ApprovedBy"))
        Me.DueDate = MakeDate(oRow("OP_DueDate"), Nothing)
        Me.AuszahlungIn = MakeText(oRow("AuszahlungIn"))
        Me.Zahlstatus = MakeText(oRow("Zahlstatus"))

        ' Runs last because it reads SummeOffen and SummeGesamt, which are set just above.
        Me.PrepareFW()
    End Sub

    ''' <summary>
    ''' Builds the object from an identifier that points either at a transaction (table "60") or at
    ''' an open item, then loads the other side of the pair from it. Throws
    ''' clFondsTransactionAccountsAreNoOposTypesException when the transaction's accounts give no
    ''' open-item type.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, riBDorOP As clRowIdentifier)
        MyBase.New(oDataBlock)

        ' Whichever side the identifier names is loaded first, and the other is reached through
        ' it, so Opos and FondsTransaction are both set on either path.
        If riBDorOP.TableID = "60" Then
            Me.FondsTransaction = New clFondsTransaction_new(Me.DataBlock, riBDorOP)
            Me.Opos = Me.FondsTransaction.GetOpos(Me.DataBlock)
        Else
            Me.Opos = New clOpos(Me.DataBlock, riBDorOP)
            Me.FondsTransaction = Me.Opos.GetSourceTrans(Me.DataBlock)
        End If
        ' The transaction's row becomes this object's row, so FillObject fills the field
        ' properties from the transaction and not from the open item.
        Me.Row = Me.FondsTransaction.Row

        Me.FillObject()
        Dim oBDTyp = Me.FondsTransaction.GetOposType(Me.DataBlock)
        If oBDTyp Is Nothing Then Throw New clFondsTransactionAccountsAreNoOposTypesException(Me.FondsTransaction.Identifier)

        ' bHaben is true when the transaction's account equals OposKonto. It decides below which
        ' account becomes GegenKonto and whether totals keep or flip their sign.
        Dim bHaben As Boolean = (MakeInt(Me.FondsTransaction.Account.Value) = Me.OposKonto)

        Me.OposID = Me.Opos.Key

        ' Any open amount that is not positive, zero included, is typed "K". For example, 120
        ' gives "D", while -30 or 0 gives "K".
        Me.Art = If(Me.Opos.OpenAmount > 0, "D", "K")
        Me.OposKonto = MakeInt(oBDTyp.Key)
        ' Falls back to the open-item type's own key when the type has no contra account.
        Me.AusgleichKonto = If(oBDTyp.OPOSContraAccount, MakeInt(oBDTyp.Key))
        ' Takes the account of the transaction that is not the open-item side: ContraAccount when
        ' bHaben is false, Account when it is true.
        Me.GegenKonto = If(Not bHaben, Me.FondsTransaction.ContraAccount.Value, Me.FondsTransaction.Account.Value)

        Me.SummeOffen = Me.Opos.OpenAmount
        ' The transaction value keeps its sign when bHaben is true and is negated otherwise. For
        ' example, a value of 200 becomes -200 on the other side.
        Me.SummeGesamt = MakeDecimal(If(bHaben, Me.FondsTransaction.Value, -Me.FondsTransaction.Value), Nothing)

        Me.Gesperrt = Me.Opos.Locked
        ' The foreign-currency booking sum gets the same sign flip as SummeGesamt, so PrepareFW
        ' sees both in one orientation.
        If Me.FWBuchungsSumme IsNot Nothing Then Me.FWBuchungsSumme = MakeDecimal(If(bHaben, Me.FWBuchungsSumme.Value, -Me.FWBuchungsSumme.Value), Nothing)

        PrepareFW()
	End Sub

	''' <summary>
	''' Fills SummeFWGesamt and SummeFWOffen only when a foreign currency is set and differs from
	''' Currency. Otherwise both keep their current values, which stay Nothing for a freshly built
	''' object. Needs FWCurrency, Currency, FWBuchungsSumme, FWKurs, SummeOffen and SummeGesamt to
	''' be filled first.
	''' </summary>
	Private Sub PrepareFW()
		If (IsNotEmpty(Me.FWCurrency) AndAlso Me.FWCurrency <> Me.Currency) Then

            ' The stored foreign booking sum wins over a computed one. The rate is used only when
            ' it is positive: a total of 100 at rate 1.5 gives 150.00, rounded to two places with
            ' RoundKfmDec. With neither value present, the foreign total stays unset.
            If Me.FWBuchungsSumme.HasValue Then
                Me.SummeFWGesamt = Me.FWBuchungsSumme
            ElseIf Me.FWKurs.HasValue AndAlso Me.FWKurs.Value > 0 Then
                Me.SummeFWGesamt = RoundKfmDec((Me.SummeGesamt * Me.FWKurs.Value), 2)
            End If

            ' A fully open item has the same foreign open amount as its foreign total, worked out
            ' the same way.
            If Me.SummeOffen = Me.SummeGesamt Then
                If Me.FWBuchungsSumme.HasValue Then
                    Me.SummeFWOffen = Me.FWBuchungsSumme
                ElseIf Me.FWKurs.HasValue AndAlso Me.FWKurs.Value > 0 Then
                    Me.SummeFWOffen = RoundKfmDec((Me.SummeOffen * Me.FWKurs.Value), 2)
                End If
            Else
                ' For a partly settled item the rate comes first. With FWBuchung set, the open
                ' amount is divided by the rate, otherwise it is multiplied: open 50 at rate 2
                ' gives 25.00 or 100.00.
                If Me.FWKurs.HasValue AndAlso Me.FWKurs.Value > 0 Then
                    If FWBuchung Then
                        Me.SummeFWOffen = RoundKfmDec((Me.SummeOffen / Me.FWKurs.Value), 2)
                    Else
                        Me.SummeFWOffen = RoundKfmDec((Me.SummeOffen * Me.FWKurs.Value), 2)
                    End If
                ElseIf Me.FWBuchungsSumme.HasValue Then
                    ' Without a usable rate, the foreign sum is scaled by the share still open.
                    ' For example, open 40 of total 100 with a foreign sum of 250 gives 100.00.
                    Me.SummeFWOffen = RoundKfmDec(((Me.SummeOffen / Me.SummeGesamt) * Me.FWBuchungsSumme.Value), 2)
                End If

                ' When the item is linked to a Soll booking, the computed foreign open amount can
                ' be aligned with that booking's value.
                If IsNotEmpty(Me.SollBuchungsID) AndAlso Me.SummeFWOffen.HasValue Then
                    ' The Soll booking is loaded only once and kept in SollBuchung for later
                    ' calls.
                    If Me.SollBuchung Is Nothing Then
                        Me.SollBuchung = New clSollTransaction(Me.DataBlock, Me.DataBlock.QueryRow(New clRowIdentifier(Me.SollBuchungsID, Me.Owner, xtbl.SB.Table), False))
                    End If

                    If Me.SollBuchung.TransactionCurrency = FWCurrency Then
                        ' A difference of up to 0.05 in the same currency counts as rounding
                        ' noise, so the booking's exact value replaces the computed one. For
                        ' example, 99.97 against 100.00 differs by 0.03 and becomes 100.00, while
                        ' 99.90 stays as it is.
                        If Between(Me.SollBuchung.TransactionValue - Me.SummeFWOffen.Value, 0.05D * -1, 0.05D) Then
                            Me.SummeFWOffen = Me.SollBuchung.TransactionValue
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#Region "SQL-Funktionen"
#Disable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Forwards to the overload below with no accounting-target number or owner.
    ''' </summary>
    <Obsolete("Use function with TargetID")> _
    Private Shared Function CreateOposQueryParams(ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal nFilterTransaction As Integer?, ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
        , ByVal riFilterSollTransaction As clRowIdentifier, ByVal riFilterSollTransactionSet As clRowIdentifier _
        , ByVal nFilterAccontNo As Integer?, ByVal nFilterType As Integer? _
        , ByVal strCurrency As String, ByVal bOnlyOpen As Boolean) As Dictionary(Of String, System.Data.Common.DbParameter)

        Return CreateOposQueryParams(mFilterOposWithoutSollTransaction, nFilterTransaction, riFilterCorporationProductHoldingContract, riFilterSollTransaction, riFilterSollTransactionSet, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, Nothing, Nothing)
    End Function
#Enable Warning BC40000 ' Typ oder Element ist veraltet.

    ''' <summary>
    ''' Creates one DbParameter for every placeholder of dbo.OffenePostenWithTarget, plus the target
    ''' pair, and fills only the filters that were supplied. Unused filters remain DBNull.
    ''' </summary>
    Private Shared Function CreateOposQueryParams(ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal nFilterTransaction As Integer?, ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
        , ByVal riFilterSollTransaction As clRowIdentifier, ByVal riFilterSollTransactionSet As clRowIdentifier _
        , ByVal nFilterAccontNo As Integer?, ByVal nFilterType As Integer? _
        , ByVal strCurrency As String, ByVal bOnlyOpen As Boolean, ByVal strTargetID As String, ByVal strTargetOwner As String) As Dictionary(Of String, System.Data.Common.DbParameter)

        Dim dicParams As New Dictionary(Of String, System.Data.Common.DbParameter)
        ' All 14 names are added with DBNull first, so every placeholder in the function call is
        ' bound even when its filter is not used. Names must match the SQL text exactly.
        For Each strParam As String In {"@Owner", "@HoldingNo", "@ContractNo", "@Currency", "@SollBuchungsID", "@SollBuchungsTrans", "@NoSollBuchung",
                                            "@Transaction", "@Corporation", "@AccountNo", "@DebitCreditType", "@OnlyOpen",
                                            "@AccountingTargetNo", "@AccountingTargetOwner"}
            dicParams.Add(strParam, DBLayer.NewParameter(strParam, DBNull.Value))
        Next

        ' The scope identifier is read by its table ID. "2A" fills @Corporation, "24" or "23" put
        ' the key into @Owner, and any other table puts its Owner into @Owner, with the key also
        ' going to @HoldingNo for "80" or to @ContractNo for "20".
        If riFilterCorporationProductHoldingContract IsNot Nothing Then
            If riFilterCorporationProductHoldingContract.TableID = "2A" Then
                dicParams("@Corporation").Value = riFilterCorporationProductHoldingContract.Key
            ElseIf riFilterCorporationProductHoldingContract.TableID.IsAnyOf("24", "23") Then
                dicParams("@Owner").Value = riFilterCorporationProductHoldingContract.Key
            Else
                dicParams("@Owner").Value = riFilterCorporationProductHoldingContract.Owner
                If riFilterCorporationProductHoldingContract.TableID = "80" Then dicParams("@HoldingNo").Value = riFilterCorporationProductHoldingContract.Key
                If riFilterCorporationProductHoldingContract.TableID = "20" Then dicParams("@ContractNo").Value = riFilterCorporationProductHoldingContract.Key
            End If
        End If
        ' @OnlyOpen is the one filter that is always given a value, so it is never DBNull.
        dicParams("@OnlyOpen").Value = bOnlyOpen
        ' An empty currency leaves @Currency as DBNull.
        If IsNotEmpty(strCurrency) Then dicParams("@Currency").Value = strCurrency

        If riFilterSollTransaction IsNot Nothing Then dicParams("@SollBuchungsID").Value = riFilterSollTransaction.Key
        If riFilterSollTransactionSet IsNot Nothing Then dicParams("@SollBuchungsTrans").Value = riFilterSollTransactionSet.Key
        ' The flag is only ever written as True. False leaves DBNull instead of sending a false
        ' value.
        If mFilterOposWithoutSollTransaction Then dicParams("@NoSollBuchung").Value = True

        If nFilterTransaction.HasValue Then dicParams("@Transaction").Value = nFilterTransaction
        If nFilterAccontNo.HasValue Then dicParams("@AccountNo").Value = nFilterAccontNo.Value
        If nFilterType.HasValue Then dicParams("@DebitCreditType").Value = nFilterType.Value
        If IsNotEmpty(strTargetID) Then dicParams("@AccountingTargetNo").Value = strTargetID
        If IsNotEmpty(strTargetOwner) Then dicParams("@AccountingTargetOwner").Value = strTargetOwner

        Return dicParams
    End Function

    Private Shared Function CreateOposQueryParams(ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
        , ByVal nFilterAccontNo As Integer?, ByVal nFilterType As Integer? _
        , ByVal strCurrency As String, ByVal bOnlyOpen As Boolean, ByVal dStichTag As Date, ByVal strTargetID As String, ByVal strTargetOwner As String) As Dictionary(Of String, System.Data.Common.DbParameter)

        Dim dicParams As Dictionary(Of String, System.Data.Common.DbParameter) = CreateOposQueryParams(False, Nothing, riFilterCorporationProductHoldingContract, Nothing, Nothing, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, strTargetID, strTargetOwner)
        ' Add throws if "@Stichtag" is already present, but the main builder never creates that
        ' name.
        dicParams.Add("@Stichtag", DBLayer.NewParameter("@Stichtag", dStichTag))

        Return dicParams
    End Function

#Disable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Forwards to the overload below with no accounting-target number or owner.
    ''' </summary>
    <Obsolete("Use function with TargetID")> _
    Public Shared Function QueryOpos(oDataBlock As clDataBlock, ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal nFilterTransaction As Integer?, ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
        , ByVal riFilterSollTransaction As clRowIdentifier, ByVal riFilterSollTransactionSet As clRowIdentifier _
        , ByVal nFilterAccontNo As Integer?, ByVal nFilterType As Integer? _
        , ByVal strCurrency As String, ByVal bOnlyOpen As Boolean) As List(Of clOposTransaction)
        Return QueryOpos(oDataBlock, mFilterOposWithoutSollTransaction, nFilterTransaction, riFilterCorporationProductHoldingContract, riFilterSollTransaction, riFilterSollTransactionSet, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, Nothing, Nothing)
    End Function
#Enable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Returns every open item matching the filters, sorted by transaction, contract number and
    ''' BD_ID. One object is built per row.
    ''' </summary>
    Public Shared Function QueryOpos(oDataBlock As clDataBlock, ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal nFilterTransaction As Integer?, ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
        , ByVal riFilterSollTransaction As clRowIdentifier, Optional ByVal riFilterSollTransactionSet As clRowIdentifier = Nothing _
        , Optional ByVal nFilterAccontNo As Integer? = Nothing, Optional ByVal nFilterType As Integer? = Nothing _
        , Optional ByVal strCurrency As String = Nothing, Optional ByVal bOnlyOpen As Boolean = False, Optional strTargetID As String = Nothing, Optional strTargetOwner As String = Nothing) As List(Of clOposTransaction)


        ' BD_Search is the SQL of field "60930", wrapped in dbo.UnHtml when database fields are
        ' XML-encoded on SQL Server. The identical expression appears in every query of this file.
        Dim strSQL As String = "SELECT BD_Search = " & If(Settings.DBProps.XmlEncodeDatabaseFields AndAlso DBLayer.SQLServer, "dbo.UnHtml(" & FieldMap("60930").GetSQL & ")", FieldMap("60930").GetSQL) + ", " _
                                & "* " _
                               & "FROM dbo.OffenePostenWithTarget(@Owner, @HoldingNo, @ContractNo, @Currency, @SollBuchungsID, @SollBuchungsTrans, @NoSollBuchung, @Transaction, @Corporation, @AccountNo, @DebitCreditType, @OnlyOpen, @AccountingTargetNo, @AccountingTargetOwner) " _
                               & "ORDER BY BD_Transaction, BD_VertragsNr, BD_ID OPTION (RECOMPILE)"

        Dim dicParams As Dictionary(Of String, System.Data.Common.DbParameter) = CreateOposQueryParams(mFilterOposWithoutSollTransaction, nFilterTransaction, riFilterCorporationProductHoldingContract, riFilterSollTransaction, riFilterSollTransactionSet, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, strTargetID, strTargetOwner)

        Dim oReturn As New List(Of clOposTransaction)
        For Each oRow As DataRow In oDataBlock.ExecLayer.ExecuteDataTable(strSQL, dicParams.Values).Rows

            ' Rows come back already checked when the query was narrowed to one transaction, and
            ' unchecked otherwise.
            oReturn.Add(New clOposTransaction(oDataBlock, oRow) With {.Checked = nFilterTransaction.HasValue})
        Next

        Return oReturn
    End Function

    ''' <summary>
    ''' Looks up the open item of one transaction row by its key. Returns it checked, or Nothing
    ''' when the function yields no row, for example when bOnlyOpen is set and the item is settled.
    ''' </summary>
    Public Shared Function QueryOpos(oDataBlock As clDataBlock, ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal riBD As clRowIdentifier, ByVal bOnlyOpen As Boolean) As clOposTransaction
        ' The scope filter is an identifier built from riBD's owner for the MN table, so the
        ' function is scoped to that owner before the WHERE narrows it to one BD_ID.
        Dim riBN As New clRowIdentifier(riBD.Owner, xtbl.MN.Table)

        Dim strSQL As String = "SELECT BD_Search = " & If(Settings.DBProps.XmlEncodeDatabaseFields AndAlso DBLayer.SQLServer, "dbo.UnHtml(" & FieldMap("60930").GetSQL & ")", FieldMap("60930").GetSQL) + ", " _
                                & "* " _
                               & "FROM dbo.OffenePostenWithTarget(@Owner, @HoldingNo, @ContractNo, @Currency, @SollBuchungsID, @SollBuchungsTrans, @NoSollBuchung, @Transaction, @Corporation, @AccountNo, @DebitCreditType, @OnlyOpen, @AccountingTargetNo, @AccountingTargetOwner) " _
                               & "WHERE BD_ID = @BD_ID OPTION (RECOMPILE)"

        Dim dicParams As Dictionary(Of String, System.Data.Common.DbParameter) = CreateOposQueryParams(mFilterOposWithoutSollTransaction, Nothing, riBN, Nothing, Nothing, Nothing, Nothing, Nothing, bOnlyOpen, Nothing, Nothing)
        ' A missing key is sent as an empty string rather than DBNull, so no row can match it.
        dicParams.Add("@BD_ID", DBLayer.NewParameter("@BD_ID", If(riBD.Key, String.Empty)))
        Dim rows As DataTable = oDataBlock.ExecLayer.ExecuteDataTable(strSQL, dicParams.Values)

        If rows.Rows.Count > 0 Then
            Return New clOposTransaction(oDataBlock, rows.Rows(0)) With {.Checked = True}
        End If
        Return Nothing
    End Function

#Disable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Forwards to the key-date overload. The Soll and transaction filter arguments are dropped
    ''' because dbo.OffenePostenStichtagWithTarget takes no such parameters.
    ''' </summary>
    <Obsolete("Use Function QueryOposView: Public Shared Function QueryOposView(oDataBlock As clDataBlock, riFilterCorporationProductHoldingContract As clRowIdentifier, nFilterAccontNo As Integer?, nFilterType As Integer?, strCurrency As String, bOnlyOpen As Boolean, dStichTag As Date) As Generic.List(Of clOposTransaction)")> _
    Public Shared Function QueryOposView(ByVal oDataBlock As clDataBlock, ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal nFilterTransaction As Integer? _
                                    , ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
                                    , ByVal riFilterSollTransaction As clRowIdentifier, ByVal riFilterSollTransactionSet As clRowIdentifier _
                                    , ByVal nFilterAccontNo As Integer? _
                                    , ByVal nFilterType As Integer? _
                                    , ByVal strCurrency As String _
                                    , ByVal bOnlyOpen As Boolean _
                                    , ByVal dStichTag As Date _
                                    , ByVal strTargetID As String, strTargetOwner As String _
                                    ) As List(Of clOposTransaction)

        Return QueryOposView(oDataBlock, riFilterCorporationProductHoldingContract, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, dStichTag, strTargetID, strTargetOwner)
    End Function
#Enable Warning BC40000 ' Typ oder Element ist veraltet.

#Disable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Same dropping of Soll and transaction filters, with no accounting target.
    ''' </summary>
    <Obsolete("Use function with TargetID")> _
    Public Shared Function QueryOposView(ByVal oDataBlock As clDataBlock, ByVal mFilterOposWithoutSollTransaction As Boolean, ByVal nFilterTransaction As Integer? _
                                    , ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
                                    , ByVal riFilterSollTransaction As clRowIdentifier, ByVal riFilterSollTransactionSet As clRowIdentifier _
                                    , ByVal nFilterAccontNo As Integer? _
                                    , ByVal nFilterType As Integer? _
                                    , ByVal strCurrency As String _
                                    , ByVal bOnlyOpen As Boolean _
                                    , ByVal dStichTag As Date _
                                    ) As List(Of clOposTransaction)

        Return QueryOposView(oDataBlock, riFilterCorporationProductHoldingContract, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, dStichTag, Nothing, Nothing)
    End Function
#Enable Warning BC40000 ' Typ oder Element ist veraltet.

    ''' <summary>
    ''' Forwards to the overload below with no accounting-target number or owner.
    ''' </summary>
    <Obsolete("Use function with TargetID")> _
    Public Shared Function QueryOposView(ByVal oDataBlock As clDataBlock, ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
                                        , ByVal nFilterAccontNo As Integer? _
                                        , ByVal nFilterType As Integer? _
                                        , ByVal strCurrency As String _
                                        , ByVal bOnlyOpen As Boolean _
                                        , ByVal dStichTag As Date _
                                        ) As List(Of clOposTransaction)

        Return QueryOposView(oDataBlock, riFilterCorporationProductHoldingContract, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, dStichTag, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Returns open items as they stood on dStichTag, sorted like QueryOpos. The items are left
    ''' unchecked.
    ''' </summary>
    Public Shared Function QueryOposView(ByVal oDataBlock As clDataBlock, ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
                                        , ByVal nFilterAccontNo As Integer? _
                                        , ByVal nFilterType As Integer? _
                                        , ByVal strCurrency As String _
                                        , ByVal bOnlyOpen As Boolean _
                                        , ByVal dStichTag As Date _
                                        , ByVal strTargetID As String, strTargetOwner As String) As List(Of clOposTransaction)

        ' The key-date function takes a shorter parameter list, so only those placeholders appear
        ' in the call. The extra DBNull entries in the dictionary are still passed to
        ' ExecuteDataTable.
        Dim strSQL As String = "SELECT BD_Search = " & If(Settings.DBProps.XmlEncodeDatabaseFields AndAlso DBLayer.SQLServer, "dbo.UnHtml(" & FieldMap("60930").GetSQL & ")", FieldMap("60930").GetSQL) + ", " _
                                & "* " _
                               & "FROM dbo.OffenePostenStichtagWithTarget(@Owner, @HoldingNo, @ContractNo, @Currency, @Corporation, @AccountNo, @DebitCreditType, @OnlyOpen, @Stichtag, @AccountingTargetNo, @AccountingTargetOwner) " _
                               & "ORDER BY BD_Transaction, BD_VertragsNr, BD_ID OPTION (RECOMPILE)"

        Dim dicParams As Dictionary(Of String, System.Data.Common.DbParameter) = CreateOposQueryParams(riFilterCorporationProductHoldingContract, nFilterAccontNo, nFilterType, strCurrency, bOnlyOpen, dStichTag, strTargetID, strTargetOwner)

        Dim oReturn As New List(Of clOposTransaction)
        For Each oRow As DataRow In oDataBlock.ExecLayer.ExecuteDataTable(strSQL, dicParams.Values).Rows

            oReturn.Add(New clOposTransaction(oDataBlock, oRow))
        Next
        Return oReturn
    End Function

    ''' <summary>
    ''' Wraps each row of QueryOposUebersicht in a clOposTransaction, using bRowsChecked as the
    ''' initial check state. The row constructor reads the OP_ columns, which are present in the
    ''' ungrouped list form.
    ''' </summary>
    Public Shared Function QueryOposView(oDataBlock As clDataBlock, strAggregateTable As String, riFilterCorporationProductHoldingContract As clRowIdentifier, strCurrency As String,
                                         mDFilterOposWithoutSollTransaction As Boolean, nDFilterTransaction As Integer?, riDFilterSollTransactionSet As clRowIdentifier,
                                         nDFilterAccontNo As Integer?, dDFilterFrom As Date?, dDFilterUntil As Date?, bDFilterOnlyOpen As Boolean,
                                         mKFilterOposWithoutSollTransaction As Boolean, nKFilterTransaction As Integer?, riKFilterSollTransactionSet As clRowIdentifier, nKFilterAccontNo As Integer?,
                                         dKFilterFrom As Date?, dKFilterUntil As Date?, bKFilterOnlyOpen As Boolean, strTargetID As String, strTargetOwner As String,
                                         bRowsChecked As Boolean) As List(Of clOposTransaction)

        Dim oData As DataTable = QueryOposUebersicht(oDataBlock, strAggregateTable, riFilterCorporationProductHoldingContract, strCurrency, mDFilterOposWithoutSollTransaction, nDFilterTransaction, riDFilterSollTransactionSet, nDFilterAccontNo, dDFilterFrom, dDFilterUntil, bDFilterOnlyOpen, mKFilterOposWithoutSollTransaction, nKFilterTransaction, riKFilterSollTransactionSet, nKFilterAccontNo, dKFilterFrom, dKFilterUntil, bKFilterOnlyOpen, strTargetID, strTargetOwner)

        Dim oList As New List(Of clOposTransaction)

        For Each oRow As DataRow In oData.Rows
            oList.Add(New clOposTransaction(oDataBlock, oRow) With {.Checked = bRowsChecked})
        Next

        Return oList
    End Function

#Disable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Forwards to the overload below with no accounting-target number or owner.
    ''' </summary>
    <Obsolete("Use function with TargetID")> _
    Public Shared Function QueryOposUebersicht(oDataBlock As clDataBlock, ByVal strAggregateTable As String _
                                               , ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
                                               , ByVal strCurrency As String _
                                               , ByVal mDFilterOposWithoutSollTransaction As Boolean, ByVal nDFilterTransaction As Integer?, ByVal riDFilterSollTransactionSet As clRowIdentifier _
                                               , ByVal nDFilterAccontNo As Integer?, ByVal dDFilterFrom As Date?, ByVal dDFilterUntil As Date?, ByVal bDFilterOnlyOpen As Boolean _
                                               , ByVal mKFilterOposWithoutSollTransaction As Boolean, ByVal nKFilterTransaction As Integer?, ByVal riKFilterSollTransactionSet As clRowIdentifier, ByVal nKFilterAccontNo As Integer? _
                                               , ByVal dKFilterFrom As Date?, ByVal dKFilterUntil As Date?, ByVal bKFilterOnlyOpen As Boolean
                                               ) As DataTable


        Return QueryOposUebersicht(oDataBlock, strAggregateTable, riFilterCorporationProductHoldingContract, strCurrency, mDFilterOposWithoutSollTransaction, nDFilterTransaction, riDFilterSollTransactionSet, nDFilterAccontNo, dDFilterFrom, dDFilterUntil, bDFilterOnlyOpen, mKFilterOposWithoutSollTransaction, nKFilterTransaction, riKFilterSollTransactionSet, nKFilterAccontNo, dKFilterFrom, dKFilterUntil, bKFilterOnlyOpen, Nothing, Nothing)
    End Function

#Enable Warning BC40000 ' Typ oder Element ist veraltet.
    ''' <summary>
    ''' Builds the two filter sets for the combined overview: D parameters for the debtor half and K
    ''' parameters for the creditor half. Both halves share the scope, currency and target values.
    ''' It then runs the SQL overload below with no extra fields.
    ''' </summary>
    Public Shared Function QueryOposUebersicht(oDataBlock As clDataBlock, ByVal strAggregateTable As String _
                                               , ByVal riFilterCorporationProductHoldingContract As clRowIdentifier _
                                               , ByVal strCurrency As String _
                                               , ByVal mDFilterOposWithoutSollTransaction As Boolean, ByVal nDFilterTransaction As Integer?, ByVal riDFilterSollTransactionSet As clRowIdentifier _
                                               , ByVal nDFilterAccontNo As Integer?, ByVal dDFilterFrom As Date?, ByVal dDFilterUntil As Date?, ByVal bDFilterOnlyOpen As Boolean _
                                               , ByVal mKFilterOposWithoutSollTransaction As Boolean, ByVal nKFilterTransaction As Integer?, ByVal riKFilterSollTransactionSet As clRowIdentifier, ByVal nKFilterAccontNo As Integer? _
                                               , ByVal dKFilterFrom As Date?, ByVal dKFilterUntil As Date?, ByVal bKFilterOnlyOpen As Boolean, strTargetID As String, strTargetOwner As String
                                               ) As DataTable


        Dim dicParams As New Dictionary(Of String, System.Data.Common.DbParameter)
        ' All 21 names start as DBNull, because the SQL below refers to each of them whether or
        ' not a filter is given.
        For Each strParam As String In {"@ContractNo", "@Corporation", "@HoldingNo", "@Owner", "@Currency", "@AccountingTargetNo", "@AccountingTargetOwner",
                                            "@DAccountNo", "@DNoSollBuchung", "@DSollBuchungsTrans", "@DTransaction", "@DVon", "@DBis", "@DOnlyOpen",
                                            "@KAccountNo", "@KNoSollBuchung", "@KSollBuchungsTrans", "@KTransaction", "@KVon", "@KBis", "@KOnlyOpen"
                                        }
            dicParams.Add(strParam, DBLayer.NewParameter(strParam, DBNull.Value))
        Next

        ' Same table-ID mapping as in CreateOposQueryParams: "2A" goes to @Corporation, "24" or
        ' "23" to @Owner, and otherwise the owner plus the holding or contract key.
        If riFilterCorporationProductHoldingContract IsNot Nothing Then
            If riFilterCorporationProductHoldingContract.TableID = "2A" Then
                dicParams("@Corporation").Value = riFilterCorporationProductHoldingContract.Key
            ElseIf riFilterCorporationProductHoldingContract.TableID.IsAnyOf("24", "23") Then
                dicParams("@Owner").Value = riFilterCorporationProductHoldingContract.Key
            Else
                dicParams("@Owner").Value = riFilterCorporationProductHoldingContract.Owner
                If riFilterCorporationProductHoldingContract.TableID = "80" Then dicParams("@HoldingNo").Value = riFilterCorporationProductHoldingContract.Key
                If riFilterCorporationProductHoldingContract.TableID = "20" Then dicParams("@ContractNo").Value = riFilterCorporationProductHoldingContract.Key
            End If
        End If
        If IsNotEmpty(strCurrency) Then dicParams("@Currency").Value = strCurrency

        'Soll
        If riDFilterSollTransactionSet IsNot Nothing Then dicParams("@DSollBuchungsTrans").Value = riDFilterSollTransactionSet.Key
        If mDFilterOposWithoutSollTransaction Then dicParams("@DNoSollBuchung").Value = True
        If nDFilterTransaction.HasValue Then dicParams("@DTransaction").Value = nDFilterTransaction
        If nDFilterAccontNo.HasValue Then dicParams("@DAccountNo").Value = nDFilterAccontNo.Value

        If dDFilterFrom.HasValue Then dicParams("@DVon").Value = dDFilterFrom.Value
        If dDFilterUntil.HasValue Then dicParams("@DBis").Value = dDFilterUntil.Value
        dicParams("@DOnlyOpen").Value = bDFilterOnlyOpen

        'Haben
        If riKFilterSollTransactionSet IsNot Nothing Then dicParams("@KSollBuchungsTrans").Value = riKFilterSollTransactionSet.Key
        If mKFilterOposWithoutSollTransaction Then dicParams("@KNoSollBuchung").Value = True
        If nKFilterTransaction.HasValue Then dicParams("@KTransaction").Value = nKFilterTransaction
        If nKFilterAccontNo.HasValue Then dicParams("@KAccountNo").Value = nKFilterAccontNo.Value

        If dKFilterFrom.HasValue Then dicParams("@KVon").Value = dKFilterFrom.Value
        If dKFilterUntil.HasValue Then dicParams("@KBis").Value = dKFilterUntil.Value
        If IsNotEmpty(strTargetID) Then dicParams("@AccountingTargetNo").Value = strTargetID
        If IsNotEmpty(strTargetOwner) Then dicParams("@AccountingTargetOwner").Value = strTargetOwner
        dicParams("@KOnlyOpen").Value = bKFilterOnlyOpen

        ' Passes Nothing for the extra fields, so only the base columns are selected.
        Return QueryOposUebersicht(oDataBlock, strAggregateTable, dicParams.Values, Nothing)
    End Function


    ''' <summary>
    ''' Runs the combined overview. The caller must supply every parameter named in the SQL below.
    ''' With strAggregateTable empty the result is one row per open item, otherwise one total row
    ''' per group. arrAdditionalBNorVTFields adds contract or holding columns, nPreferredAmount
    ''' moves matching amounts to the top, and strSubClause is placed after the derived table.
    ''' </summary>
    Public Shared Function QueryOposUebersicht(oDataBlock As clDataBlock, ByVal strAggregateTable As String _
                                               , Params As IEnumerable(Of System.Data.Common.DbParameter) _
                                               , ByVal arrAdditionalBNorVTFields As List(Of mdFieldmap.FieldMap.Entry) _
                                               , Optional ByVal nPreferredAmount As Decimal = 0D _
                                               , Optional ByVal strSubClause As String = Nothing
                                               ) As DataTable

        ' Derived table "data" joins two calls with UNION ALL. The first passes type 1 with the K
        ' parameters (creditors), the second type 2 with the D parameters (debtors). Both pass
        ' NULL as the Soll booking ID, cast to text outside SQL Server. A missing from or until
        ' date falls back to a wide fixed bound, so the BETWEEN never has a NULL end.
        Dim strDatacode As String = "FROM (" & vbNewLine _
                                        & "    SELECT *, BD_Search = " + If(Settings.DBProps.XmlEncodeDatabaseFields AndAlso DBLayer.SQLServer, "dbo.UnHtml(" & FieldMap("60930").GetSQL & ")", FieldMap("60930").GetSQL) + " " + vbNewLine _
                                    & "    FROM dbo.OffenePostenWithTarget(@Owner, @HoldingNo, @ContractNo, @Currency, NULL" + If(DBLayer.SQLServer, "", "::text") + " , @KSollBuchungsTrans, @KNoSollBuchung, @KTransaction, @Corporation, @KAccountNo, 1, @KOnlyOpen, @AccountingTargetNo, @AccountingTargetOwner) --Kreditoren " & vbNewLine _
                                    & "    WHERE BD_BuchungsDatum BETWEEN IsNull(@KVon, '19000101') And IsNull(@KBis, '21001231') " & vbNewLine _
                                & "UNION ALL " & vbNewLine _
                                & "    SELECT *, BD_Search = " + If(Settings.DBProps.XmlEncodeDatabaseFields AndAlso DBLayer.SQLServer, "dbo.UnHtml(" & FieldMap("60930").GetSQL & ")", FieldMap("60930").GetSQL) + " " + vbNewLine _
                                    & "    FROM dbo.OffenePostenWithTarget(@Owner, @HoldingNo, @ContractNo, @Currency, NULL" + If(DBLayer.SQLServer, "", "::text") + ", @DSollBuchungsTrans, @DNoSollBuchung, @DTransaction, @Corporation, @DAccountNo, 2, @DOnlyOpen, @AccountingTargetNo, @AccountingTargetOwner) --Debitoren " & vbNewLine _
                                    & "    WHERE BD_BuchungsDatum BETWEEN IsNull(@DVon, '19000101') And IsNull(@DBis, '21001231') " & vbNewLine _
                                & ") data"
        ' The sub-clause is pasted after "data" with a space on each side, so it has to be valid
        ' SQL at that spot, such as a WHERE clause.
        If IsNotEmpty(strSubClause) Then strDatacode &= " "c + strSubClause + " "c

        ' Flat list template: {3} holds the extra columns and {0} the FROM part. Rows sort by
        ' holding number, owner and then BD_ID. When nPreferredAmount is not zero, a CASE key
        ' sorts rows within 0.01 of it first, written in invariant culture so the decimal point is
        ' always "." (125.5 sorts remainders from 125.49 to 125.51 first).
        Dim strFelderListe As String = "SELECT * " & vbNewLine _
                                     & "{3} " & vbNewLine _
                                     & "{0} " & vbNewLine _
                                     & "" + String.Format("ORDER BY IsNull(BD_BetNr, ''), BD_Owner, {0}BD_ID", If(nPreferredAmount = 0D, "", String.Format(Globalization.CultureInfo.InvariantCulture, "CASE WHEN OP_Rest BETWEEN {0} - .01 AND {0} + .01 THEN 0 ELSE 1 END, ", nPreferredAmount)))

        ' Grouped template, one row per holding number (NULL counted as ''), owner, currency and
        ' BD_Search, with the contract number added for table "20". It totals K and D remainders
        ' separately and together and counts the rows. Gesperrte counts locked rows and is NULL
        ' when no row in the group is locked.
        Dim strAggregatSQL As String = "SELECT BD_Owner, BD_BetNr = IsNull(BD_BetNr, ''), {1}{2}BD_Search " & vbNewLine & "" _
                                     & "    , Kreditor = SUM(CASE WHEN OP_Art = 'K' THEN OP_Rest ELSE 0 END) " & vbNewLine & "" _
                                     & "    , Debitor  = SUM(CASE WHEN OP_Art = 'D' THEN OP_Rest ELSE 0 END) " & vbNewLine & "" _
                                     & "    , Summe = SUM(OP_Rest) " & vbNewLine & "" _
                                     & "    , BD_Currency " & vbNewLine & "" _
                                     & "    , Anzahl = COUNT(*) " & vbNewLine & "" _
                                     & "    , Gesperrte = SUM(CASE WHEN OP_Gesperrt != 0 THEN 1 ELSE NULL END) " & vbNewLine & "" _
                                     & "{3} " & vbNewLine & "" _
                                     & "{0} " & vbNewLine & "" _
                                     & "GROUP BY IsNull(BD_BetNr, ''), {2}BD_Owner, BD_Currency, BD_Search" & vbNewLine & "" _
                                     & "OPTION (RECOMPILE)"

        ' A missing list is treated as empty, so no extra columns are added.
        If (arrAdditionalBNorVTFields Is Nothing) Then arrAdditionalBNorVTFields = New List(Of mdFieldmap.FieldMap.Entry)

        ' Only fields of tables "20" and "80" are kept. In grouped mode a "20" field is kept only
        ' when grouping by "20", while "80" fields always pass. Each kept field becomes a subquery
        ' into the contract or holding table, matched by number and owner.
        Dim strAdditionalFields As String = String.Join(vbNewLine,
                                                        From oField As mdFieldmap.FieldMap.Entry In arrAdditionalBNorVTFields Where oField.TableID.IsAnyOf("20", "80") And (String.IsNullOrEmpty(strAggregateTable) OrElse oField.TableID.IsAnyOf(strAggregateTable, "80"))
                                                        Select If(oField.TableID = "20", "    , " + oField.RealFieldName + " = (SELECT " + oField.GetSQL + " FROM Agentur_VT_Vertraege   WHERE VT_Vertragsnr = IsNull(BD_Vertragsnr, '') AND VT_Owner = BD_Owner)",
                                                                                       "    , " + oField.RealFieldName + " = (SELECT " + oField.GetSQL + " FROM Fonds_BN_Beteiligungen WHERE BN_BetNr      = IsNull(BD_BetNr, '')      AND BN_Owner = BD_Owner)"))


        Dim strSQL As String = String.Format(If(IsNotEmpty(strAggregateTable), strAggregatSQL, strFelderListe),
                                             strDatacode,
                                             If(strAggregateTable = "20", "BD_VertragsNr = ", ""),
                                             If(strAggregateTable = "20", "IsNull(BD_VertragsNr, ''), /*PSQL*/ BD_VertragsNr, /*PSQL*/ ", ""),
                                             strAdditionalFields)

        Return oDataBlock.ExecLayer.ExecuteDataTable(strSQL, Params)
    End Function

    ''' <summary>
    ''' Returns open items whose due date, or booking date when no due date is set, lies between
    ''' dFrom and dTo inclusive. A missing bound leaves that side open. The database is queried when
    ''' this method runs, but the date filter only runs when the result is enumerated, and again on
    ''' each enumeration.
    ''' </summary>
    Public Shared Function GetOposTransactions(DataBlock As clDataBlock, bRiBNorVT As clRowIdentifier, bOnlyOpen As Boolean,
                                               dFrom As Date?, dTo As Date?,
                                               Optional dKeyDate As Date? = Nothing,
                                               Optional bSB As Boolean = False, Optional strTargetID As String = Nothing, Optional strTargetOwner As String = Nothing) As IEnumerable(Of clOposTransaction)

        Dim oReturn As IEnumerable(Of clOposTransaction)
        ' With a key date the state as of that date is read, and bSB is ignored. Without one, bSB
        ' limits the query to items that have no Soll booking.
        If dKeyDate.HasValue Then
            oReturn = From oOposTrans As clOposTransaction In QueryOposView(DataBlock, bRiBNorVT, Nothing, Nothing, Nothing, bOnlyOpen, dKeyDate.Value, strTargetID, strTargetOwner)
                      Where If(oOposTrans.DueDate, oOposTrans.BuchungsDatum) >= Coalesce(dFrom, Date.MinValue).Value AndAlso If(oOposTrans.DueDate, oOposTrans.BuchungsDatum) <= Coalesce(dTo, Date.MaxValue).Value
        Else
            oReturn = From oOposTrans As clOposTransaction In QueryOpos(DataBlock, bSB, Nothing, bRiBNorVT, Nothing, Nothing, Nothing, Nothing, Nothing, bOnlyOpen, strTargetID, strTargetOwner)
                      Where If(oOposTrans.DueDate, oOposTrans.BuchungsDatum) >= Coalesce(dFrom, Date.MinValue).Value AndAlso If(oOposTrans.DueDate, oOposTrans.BuchungsDatum) <= Coalesce(dTo, Date.MaxValue).Value
        End If

        Return oReturn
    End Function

    ''' <summary>
    ''' Adds up OP_Rest over the open items of one transaction and owner. The fixed literals fill
    ''' the other placeholders of the function.
    ''' </summary>
    Public Shared Function QueryOposOpenSum(oDataBlock As clDataBlock, ByVal nTransaction As Integer, ByVal strOwner As String) As Decimal
        Dim oSQL As String = <sql>SELECT Offen = SUM(OP_Rest) 
						From dbo.OffenePostenWithTarget(@Owner, NULL, NULL, NULL, NULL, NULL, 0, @Transaction, NULL, NULL, 0, -1, NULL, NULL) 
						OPTION (RECOMPILE)
						</sql>.Value

        Return MakeDecimal(oDataBlock.ExecLayer.ExecuteScalar(oSQL, New Data.Common.DbParameter() _
                                                              {DBLayer.NewParameter("Transaction", nTransaction),
                                                              DBLayer.NewParameter("Owner", strOwner)
                                                              }, -1, True), Nothing)

    End Function

    ''' <summary>
    ''' Adds up the values of the Soll bookings linked to the open items of one transaction and
    ''' owner. Only items with a matching Soll booking in the inner join count.
    ''' </summary>
    Public Shared Function QueryOposPayment(oDataBlock As clDataBlock, ByVal nTransaction As Integer, ByVal strOwner As String) As Decimal
        Dim oSQL As String = <sql>SELECT Offen = SUM(SB_Value) 
						From dbo.OffenePostenWithTarget(@Owner, NULL, NULL, NULL, NULL, NULL, 0, @Transaction, NULL, NULL, 0, 0, NULL, NULL)
						INNER JOIN Fonds_SB_Sollbuchungen ON SB_ID = BD_SollBuchungsID AND SB_Owner = BD_Owner
						OPTION (RECOMPILE)
						</sql>.Value

        Return MakeDecimal(oDataBlock.ExecLayer.ExecuteScalar(oSQL, New Data.Common.DbParameter() _
                                                              {DBLayer.NewParameter("Transaction", nTransaction),
                                                              DBLayer.NewParameter("Owner", strOwner)
                                                              }, -1, True), Nothing)

    End Function

    ''' <summary>
    ''' Tab-separated line: holding, contract, search name, booking date (short date), open sum with
    ''' two decimals and currency, text, key and owner. The date and number formats follow the
    ''' current culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return MakeText(Me.BeteiligungsNr) + vbTab + MakeText(Me.VertragsNr) + vbTab + MakeText(Me.Suchname) + vbTab + Me.BuchungsDatum.ToString("d") + vbTab + Me.SummeOffen.ToString("N2") + " " + MakeText(Me.Currency) + vbTab + MakeText(Me.BuchungsText) + vbTab + Me.Key + vbTab + Me.Owner
    End Function

#End Region

End Class
