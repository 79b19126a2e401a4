' Maps one contract row of the VT table onto typed properties through FieldID attributes, with the
' loading and saving done by clRowObjectsBase. The methods query the tables that belong to a
' contract, each filtered by the contract number and the row Owner: fund transactions, share
' transactions, depreciations, commissions, payment plan values and bank account usages. Saldo,
' balance, share and value sums go to mdFondsTransactions with DataBlock, Owner and VertragsNr, so
' they only cover this contract. Customer, tariff and fund objects are built on demand from the
' same DataBlock; only the customer is cached, and ChangeKundenNr resets that cache.
Imports eAgentur.mdGlobals
Imports eAgentur.mdPublicEnums

''' <summary>
''' Content class for a contract (xTbl: VT)
''' </summary>
Public Class clContract
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Kind of saldo: the ID of a saldo type (Fonds_SA_SaldoArten) as the SQL functions take it
    ''' </summary>
    Public Enum enSaldoArt
        ''' <summary>
        ''' GetSaldo(enSaldoArt) passes this value on unchanged, so it has to stay equal to the ID
        ''' of the saldo type in the database.
        ''' </summary>
        enEinzahlungOhneAgio = 1
    End Enum

    ''' <summary>
    ''' Which transactions count in a balance: all, only positive or only negative values
    ''' </summary>
    Public Enum enBalanceModus
        enAlle = 0
        ''' <summary>
        ''' The two filtered modes compare strictly against 0 in GetShareTransactions and
        ''' GetTransactions, so rows with a value of exactly 0 only appear with enAlle.
        ''' </summary>
        enNurPositive = 1
        enNurNegative = 2
    End Enum

    ''' <summary>
    ''' Ties the base class to the VT table for loading and saving.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return xtbl.VT.TableID
        End Get
    End Property

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Builds the VT row identifier from the contract number and the owner.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strVertragsNr As String, ByVal strOwner As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strVertragsNr, strOwner, xtbl.VT.TableID))
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    ''' <summary>
    ''' Wraps a row that has already been read; GetContracts uses this constructor for each row of
    ''' its result.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub
#End Region

#Region "Fields"
    <FieldID(xtbl.VT.VertragsNr)> Public Property VertragsNr As String
    <FieldID(xtbl.VT.ProduktName)> Public Property ProduktName As String
    ''' <summary>
    ''' Together with KuOwner this identifies the customer row that GetCustomer loads from the KU
    ''' table.
    ''' </summary>
    <FieldID(xtbl.VT.MgNr)> Public Property KundenNr As String
    <FieldID(xtbl.VT.t20t10owner)> Public Property KuOwner As String
    ''' <summary>
    ''' BetreuerNr is paired with BeOwner in the same way that KundenNr is paired with KuOwner.
    ''' </summary>
    <FieldID(xtbl.VT.BeNr)> Public Property BetreuerNr As String
    <FieldID(xtbl.VT.t20t50owner)> Public Property BeOwner As String
    <FieldID(xtbl.VT.Tarif)> Public Property Tarif As String
    <FieldID(xtbl.VT.Status)> Public Property Status As String
    <FieldID(xtbl.VT.BetArt)> Public Property Beteiligungsart As String
    <FieldID(xtbl.VT.SSKonto)> Public Property SollStellungsKonto As Integer?
    <FieldID(xtbl.VT.Beitrag)> Public Property Beitrag As Decimal
    ''' <summary>
    ''' Keeps the null state of the field; Verssumme below is the non-null view of it.
    ''' </summary>
    <FieldID(xtbl.VT.VersSumme)> Public Property VerssummeNullable As Decimal?
    <FieldID(xtbl.VT.Sonderzahlung)> Public Property Sonderzahlung As Decimal
    <FieldID(xtbl.VT.Intervall)> Public Property Intervall As Integer
    <FieldID(xtbl.VT.ZahlungZum)> Public Property ZahlungZum As Integer
    <FieldID(xtbl.VT.Agio)> Public Property Agio As Decimal
    <FieldID(xtbl.VT.AgioProzent)> Public Property AgioProzent As Decimal
    <FieldID(xtbl.VT.AgioerlassVP)> Public Property AgioerlassVP As Decimal?
    <FieldID(xtbl.VT.AgioerlassGS)> Public Property AgioerlassGS As Decimal?
    <FieldID(xtbl.VT.ZinsSatz)> Public Property Zinssatz As Decimal?
    <FieldID(xtbl.VT.Stimmen)> Public Property FesteStimmen As Decimal?
    <FieldID(xtbl.VT.Haftung)> Public Property FesteHaftung As Decimal?
    <FieldID(xtbl.VT.Kaufpreis)> Public Property KaufpreisNullable As Decimal?
    <FieldID(xtbl.VT.Verkaufspreis)> Public Property VerkaufspreisNullable As Decimal?
    <FieldID(xtbl.VT.SalesPrice)> Public Property SalesPrice As Decimal?
    <FieldID(xtbl.VT.Herkunft)> Public Property Herkunft As String
    <FieldID(xtbl.VT.ErwerbsArt)> Public Property ErwerbsArt As clUebertragung.enAcquisitionType
    <FieldID(xtbl.VT.Entgeltlichkeit)> Public Property Entgeltlichkeit As clUebertragung.enTransferPayType
    <FieldID(xtbl.VT.HREintrag)> Public Property HREintrag As Boolean
    <FieldID(xtbl.VT.DateVertrag)> Public Property DateSigned As Date?
    <FieldID(xtbl.VT.DateAnnahme)> Public Property DateAccepted As Date?
    <FieldID(xtbl.VT.Beginn)> Public Property DateStart As Date?
    <FieldID(xtbl.VT.DateStorno)> Public Property DateStorno As Date?
    <FieldID(xtbl.VT.VertragsBeginn)> Public Property DateVertragsBeginn As Date?
    <FieldID(xtbl.VT.VertragsEnde)> Public Property DateVertragsEnde As Date?
    <FieldID(xtbl.VT.ErgebnisBeginn)> Public Property DateErgebnisBeginn As Date?
    <FieldID(xtbl.VT.EntnahmeBeginn)> Public Property DateEntnahmeBeginn As Date?
    <FieldID(xtbl.VT.ErgebnisEnde)> Public Property DateErgebnisEnde As Date?
    <FieldID(xtbl.VT.EntnahmeEnde)> Public Property DateEntnahmeEnde As Date?
    <FieldID(xtbl.VT.Einheiten)> Public Property Einheiten As Decimal?
    <FieldID(xtbl.VT.DateSEPAMandateSigned)> Public Property DateSEPAMandateSigned As Date?

    ''' <summary>
    ''' The subscribed sum; an empty field reads as 0
    ''' </summary>
    Public Property Verssumme As Decimal
        Get
            ' An empty field and a stored 0 both read as 0 here; use VerssummeNullable to tell
            ' them apart.
            Return VerssummeNullable.GetValueOrDefault()
        End Get
        Set(value As Decimal)
            ' The setter always stores a value, so the field can only be emptied by setting
            ' VerssummeNullable to Nothing.
            VerssummeNullable = value
        End Set
    End Property

    Public Property Kaufpreis As Decimal
        Get
            ' As with Verssumme, an empty purchase price reads as 0, and the setter never clears
            ' the field.
            Return KaufpreisNullable.GetValueOrDefault()
        End Get
        Set(value As Decimal)
            KaufpreisNullable = value
        End Set
    End Property

    Public Property Verkaufspreis As Decimal
        Get
            ' An empty sales price reads as 0; use VerkaufspreisNullable to tell empty from 0.
            Return VerkaufspreisNullable.GetValueOrDefault()
        End Get
        Set(value As Decimal)
            VerkaufspreisNullable = value
        End Set
    End Property

    ''' <summary>
    ''' Account for the payout (Auszahlung) of the contract
    ''' </summary>
    Public ReadOnly Property BankAccountPayOut As clBankAccountLight
        Get
            ' True selects the payout account. A new object is built on every access, so keep the
            ' returned instance if it is used more than once.
            Return New clBankAccountLight(DataBlock, Me, True)
        End Get
    End Property

    ''' <summary>
    ''' Account for the payments (Einzahlung / Lastschrift) of the contract
    ''' </summary>
    Public ReadOnly Property BankAccount As clBankAccountLight
        Get
            ' False selects the payment account; like BankAccountPayOut, a new object is built on
            ' each access.
            Return New clBankAccountLight(DataBlock, Me, False)
        End Get
    End Property
#End Region

#Region "Selecting"
    ''' <summary>
    ''' Fills the object with the contract the data block currently holds
    ''' </summary>
    Public Sub CurrentContract()
        ' Overwrites every bound property with the VT row that the data block holds at this
        ' moment.
        FillObject(DataBlock.GetRow(xtbl.VT.TableID))
    End Sub

    Public Shared Function GetContracts(ByVal oDataBlock As clDataBlock, ByVal arrRI() As clRowIdentifier) As clContract()
        Dim oSQL As New clSQLQueryNew
        oSQL.From.Table = xtbl.VT.Table
        ' With OR logic a row matches when it fits any one of the identifiers, so one query loads
        ' all the requested contracts.
        oSQL.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
        For Each oRI In arrRI
            oSQL.Where.AddSimplePart(oRI)
        Next
        ' The factory wraps each returned row in its own clContract on the same data block.
        Return oSQL.GetRows(Of clContract)(oDataBlock, Function(db, rd) New clContract(db, rd)).ToArray()
    End Function

    ''' <summary>
    ''' Cache for GetCustomer; only ChangeKundenNr resets it.
    ''' </summary>
    Private moCustomer As clCustomer = Nothing

    Public Function GetCustomer() As clCustomer
        If moCustomer Is Nothing Then
            ' The customer is loaded once from KundenNr and KuOwner as they stand at the first
            ' call.
            moCustomer = New clCustomer(DataBlock, New clRowIdentifier(KundenNr, KuOwner, xtbl.KU.Table))
        End If
        Return moCustomer
    End Function

    Public Function GetFonds() As clFonds
        ' The row Owner serves as the key of the fund; AddTransaction books under the same value.
        Return New clFonds(DataBlock, Owner)
    End Function

    Public Function GetTariff() As clTariff
        ' A new tariff object is built on each call; GetLiability, the interest rate and the
        ' payment plan methods all go through here.
        Return New clTariff(DataBlock, Tarif, Owner)
    End Function

    ''' <summary>
    ''' Moves the contract to another customer. Returns the identifier of the contract, or Nothing
    ''' when the customer does not exist.
    ''' </summary>
    Public Function ChangeKundenNr(ByVal riCustomer As clRowIdentifier) As clRowIdentifier
        Dim oCustomer As New clCustomer(DataBlock, riCustomer)
        ' A customer row still prepared for adding has no stored record, so the contract is left
        ' as it is and Nothing is returned.
        If oCustomer.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then Return Nothing
        ' Number and owner are taken from the loaded customer, not from riCustomer, so the
        ' contract stores the values the customer row really has.
        KundenNr = oCustomer.KundenNr
        KuOwner = oCustomer.Owner
        ' Drops the cached customer so that the next GetCustomer call loads the new one.
        moCustomer = Nothing
        ' The move is saved at once, before the identifier is returned.
        Save()
        Return Identifier
    End Function
#End Region

#Region "Saldo and transactions"
    ''' <summary>
    ''' An omitted date arrives as Date.MinValue, because Nothing for a Date parameter is its
    ''' default value; mdFondsTransactions receives it unchanged.
    ''' </summary>
    Public Function GetSaldo(ByVal lType As enSaldoArt, Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, Optional ByVal strCurrency As String = SALDO_PR_CURRENCY) As Decimal
        Return mdFondsTransactions.GetSaldo(DataBlock, Owner, lType, UntilDate, FromDate, VertragsNr, strCurrency)
    End Function

    ''' <summary>
    ''' The Integer overload takes saldo type IDs that are not in enSaldoArt, such as the one
    ''' GetLiability reads from the tariff.
    ''' </summary>
    Public Function GetSaldo(ByVal nType As Integer, Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, Optional ByVal strCurrency As String = SALDO_PR_CURRENCY) As Decimal
        Return mdFondsTransactions.GetSaldo(DataBlock, Owner, nType, UntilDate, FromDate, VertragsNr, strCurrency)
    End Function

    ''' <summary>
    ''' Returns the saldi of this contract as a dictionary with Integer keys, over the same date and
    ''' currency arguments as GetSaldo.
    ''' </summary>
    Public Function GetSaldoList(Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, Optional ByVal strCurrency As String = SALDO_PR_CURRENCY) As Dictionary(Of Integer, Decimal)
        Return mdFondsTransactions.GetSaldoList(DataBlock, Owner, UntilDate, FromDate, VertragsNr, True, strCurrency)
    End Function

    ''' <summary>
    ''' Account, counter account and VAT are passed on as they are, with -1 as the default for the
    ''' last two; the contract number goes after them.
    ''' </summary>
    Public Function GetBalance(ByVal lKonto As Object, ByVal UntilDate As Date, ByVal FromDate As Date, Optional ByVal lGegenkonto As Object = -1, Optional ByVal nVAT As Object = -1, Optional ByVal nMode As enBalanceModus = enBalanceModus.enAlle) As Decimal
        Return mdFondsTransactions.GetBalance(DataBlock, Owner, lKonto, UntilDate, FromDate, lGegenkonto, nVAT, VertragsNr, nMode)
    End Function

    Public Function GetShares(ByVal oType As Object, ByVal UntilDate As Date, ByVal FromDate As Date, Optional ByVal nMode As enBalanceModus = enBalanceModus.enAlle) As Decimal
        Return mdFondsTransactions.GetShares(DataBlock, Owner, oType, UntilDate, FromDate, VertragsNr, nMode)
    End Function

    ''' <summary>
    ''' The units (Einheiten) of the contract; an empty field reads as 0
    ''' </summary>
    Public Function GetUnits() As Decimal
        ' An empty Einheiten field gives 0 units.
        Return Einheiten.GetValueOrDefault()
    End Function

    Public Function GetValueSum(strValueType As String, Optional UntilDate As Date? = Nothing, Optional FromDate As Date? = Nothing, Optional strValueTypeExt As String = Nothing, Optional strEvent As String = Nothing) As Decimal
        ' Unlike GetSaldo, the dates are Date? here, so an open bound is Nothing rather than
        ' Date.MinValue; both are passed on unchanged.
        Return mdFondsTransactions.GetValueSum(DataBlock, Owner, strValueType, UntilDate, FromDate, VertragsNr, Nothing, strValueTypeExt, strEvent)
    End Function

    ''' <summary>
    ''' The share transactions (xTbl: 8A) of the contract of the share type oType (Nothing: all)
    ''' from FromDate up to UntilDate (Date.MinValue or Nothing: open), by date
    ''' </summary>
    Public Function GetShareTransactions(ByVal oType As Object, ByVal UntilDate As Date, ByVal lGegenkonto As Object, ByVal FromDate As Date, Optional ByVal nMode As enBalanceModus = enBalanceModus.enAlle) As List(Of clShareTransaction)
        ' The 8A table is taken from mdGlobals.TableMap, and its fields are named by their codes.
        Dim oSQL As New clSQLQueryNew(mdGlobals.TableMap("8A"), enSqlFlags.None)
        oSQL.Where.AddSimplePart("8A620", VertragsNr)
        oSQL.Where.AddSimplePart("8A999", Owner)
        ' If oType is empty, no share type filter is added; otherwise it goes into an IN condition
        ' on 8A68C.
        If mdTools.IsNotEmpty(oType) Then oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(mdGlobals.FieldMap.Item("8A68C"), oType))
        ' Both date bounds are inclusive on 8A800, and a bound left at Date.MinValue adds no
        ' condition, so a call with both dates omitted covers the whole history.
        If UntilDate > Date.MinValue Then oSQL.Where.AddSimplePart("8A800", UntilDate, enClause_Operator.Clause_EqualorLess)
        If FromDate > Date.MinValue Then oSQL.Where.AddSimplePart("8A800", FromDate, enClause_Operator.Clause_EqualorGreater)
        ' Filters on the sign of 8A802; enAlle adds no condition here.
        If nMode = enBalanceModus.enNurPositive Then oSQL.Where.AddSimplePart("8A802", 0, enClause_Operator.Clause_GreaterThan)
        If nMode = enBalanceModus.enNurNegative Then oSQL.Where.AddSimplePart("8A802", 0, enClause_Operator.Clause_LessThan)
        ' Sorts on 8A800, the same field that the date bounds use.
        oSQL.Sort.Add("8A800")
        Return oSQL.GetRows(Of clShareTransaction)(DataBlock, Function(db, rd) New clShareTransaction(db, rd))
    End Function

    ''' <summary>
    ''' The active depreciations of the contract of one value type; WertArtZusatz and Anlass only
    ''' limit them when given
    ''' </summary>
    Public Function GetDepreciations(oDataBlock As clDataBlock, strWertArt As String, strWertArtZusatz As String, strAnlass As String) As List(Of clDepreciation)
        ' Depreciations are in the AN table, whose fields are coded 6N.
        Dim oSQL As New clSQLQueryNew(xtbl.AN.Table, enSqlFlags.None)
        ' Matches on the row Key, not on VertragsNr.
        oSQL.Where.AddSimplePart("6N620", Key)
        oSQL.Where.AddSimplePart("6N999", Owner)
        oSQL.Where.AddSimplePart("6N811", False)
        oSQL.Where.AddSimplePart("6N6G1", strWertArt)
        ' Only Nothing skips the filter: an empty string still adds a condition and matches only
        ' rows whose 6N812 equals it.
        If strWertArtZusatz IsNot Nothing Then oSQL.Where.AddSimplePart("6N812", strWertArtZusatz)
        If strAnlass IsNot Nothing Then oSQL.Where.AddSimplePart("6N801", strAnlass)
        ' Rows are loaded through the oDataBlock parameter, not the contract's own DataBlock.
        Return oSQL.GetRows(Of clDepreciation)(oDataBlock, Function(db, rd) New clDepreciation(db, rd))
    End Function

    ''' <summary>
    ''' The fund transactions of the contract on the account lKonto (-1 or Nothing: all) against
    ''' lGegenkonto, booked from FromDate up to UntilDate (Date.MinValue or Nothing: open), sorted
    ''' by booking date.
    ''' </summary>
    Public Function GetTransactions(ByVal lKonto As Object, ByVal UntilDate As Date, ByVal lGegenkonto As Object, ByVal FromDate As Date, Optional ByVal nMode As enBalanceModus = enBalanceModus.enAlle, Optional ByVal bAscending As Boolean = True) As clMyCollectionScriptWrapper
        Dim oSQL As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
        oSQL.Where.AddSimplePart("60620", VertragsNr)
        oSQL.Where.AddSimplePart("60999", Owner)
        ' Nothing or -1 means all accounts. Because Equals compares boxed values by type, only an
        ' Integer -1 is seen as "all": a Long or Decimal -1 becomes an IN condition.
        If lKonto IsNot Nothing AndAlso Not Equals(lKonto, -1) Then oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(mdGlobals.FieldMap.Item("60661"), lKonto))
        ' The counter account follows the same rule as lKonto: Nothing or an Integer -1 adds no
        ' filter.
        If lGegenkonto IsNot Nothing AndAlso Not Equals(lGegenkonto, -1) Then oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(mdGlobals.FieldMap.Item("60008"), lGegenkonto))
        ' Inclusive bounds on the booking date 60005; Date.MinValue leaves that side open.
        If UntilDate > Date.MinValue Then oSQL.Where.AddSimplePart("60005", UntilDate, enClause_Operator.Clause_EqualorLess)
        If FromDate > Date.MinValue Then oSQL.Where.AddSimplePart("60005", FromDate, enClause_Operator.Clause_EqualorGreater)
        ' Filters on the sign of the amount 60004; zero amounts drop out in both filtered modes.
        If nMode = enBalanceModus.enNurPositive Then oSQL.Where.AddSimplePart("60004", 0, enClause_Operator.Clause_GreaterThan)
        If nMode = enBalanceModus.enNurNegative Then oSQL.Where.AddSimplePart("60004", 0, enClause_Operator.Clause_LessThan)
        ' bAscending sets the sort direction on the booking date, so False returns the newest
        ' bookings first.
        oSQL.Sort.Add("60005", bAscending)

        ' Copies the rows into a clMyCollection so that the result can be handed out in the script
        ' wrapper.
        Dim col As New clMyCollection(Of clFondsTransaction)(DataBlock)
        For Each oTrans In oSQL.GetRows(Of clFondsTransaction)(DataBlock, Function(db, rd) New clFondsTransaction(db, rd))
            col.Add(oTrans)
        Next
        Return New clMyCollectionScriptWrapper(col)
    End Function

    ''' <summary>
    ''' Books a fund transaction on the contract and saves it. nVAT and nProvision are only set
    ''' when not negative, dDocumentDate only when given.
    ''' </summary>
    Public Function AddTransaction(ByVal nAccount As Integer, ByVal nValue As Decimal, ByVal dValuta As Date, ByVal strCurrency As String, ByVal strText As String,
                                   ByVal nContraAccount As Integer, ByVal nVAT As Integer, ByVal nProvision As Integer, ByVal nTransactionSet As Integer,
                                   ByVal dDocumentDate As Date, ByVal strDocumentNo As String) As clFondsTransaction
        Dim oTrans As New clFondsTransaction(DataBlock)
        ' The fund of the transaction is the contract's Owner, matching the key GetFonds uses.
        oTrans.TransactionFonds = Owner
        oTrans.VertragsNr = VertragsNr
        oTrans.TransactionText = strText
        oTrans.TransactionType = nAccount
        oTrans.TransactionContraAccount = nContraAccount
        oTrans.TransactionValue = nValue
        oTrans.TransactionDate = dValuta
        oTrans.TransactionCurrency = strCurrency
        oTrans.TransactionSet = nTransactionSet
        ' A negative nVAT, for example -1, leaves VAT unset, while 0 is stored; nProvision follows
        ' the same rule.
        If nVAT >= 0 Then oTrans.VAT = nVAT
        If nProvision >= 0 Then oTrans.TransactionProvision = nProvision
        ' Date.MinValue means that no document date is given.
        If dDocumentDate > Date.MinValue Then oTrans.DocumentDate = dDocumentDate
        ' Unlike the date, the document number is always assigned, even when it is Nothing.
        oTrans.DocumentNo = strDocumentNo
        ' The transaction is saved before it is returned, so the caller gets a stored row.
        oTrans.Save()
        Return oTrans
    End Function

    ''' <summary>
    ''' The liability (Haftkapital): the fixed liability of the contract, else the saldo of the
    ''' tariff's liability saldo type until dDate.
    ''' </summary>
    Public Function GetLiability(ByVal dDate As Date?) As Decimal
        ' A fixed liability wins even when it is 0: FesteHaftung = 0 returns 0 without reading the
        ' tariff.
        If FesteHaftung.HasValue Then Return FesteHaftung.Value
        ' The tariff's HaftungSaldo field holds the saldo type ID that supplies the liability.
        Dim oSaldo As Object = GetTariff().GetField(xtbl.TF.HaftungSaldo, DataBlock)
        ' With no saldo type configured on the tariff, the liability is 0.
        If mdTools.IsEmpty(oSaldo) Then Return 0D
        ' The lower bound is Nothing, which for a Date is Date.MinValue, so the saldo runs from
        ' the start up to dDate.
        Return GetSaldo(mdTypes.MakeInt(oSaldo), mdTypes.MakeDate(dDate, Nothing), Nothing)
    End Function

    ''' <summary>
    ''' The interest rate of the tariff, Nothing when it has none
    ''' </summary>
    Public Function GetInterestRateNullable() As Decimal?
        ' Reads the tariff's ZinsSatz, not the contract's own Zinssatz property.
        Return GetTariff().GetFieldData(xtbl.TF.ZinsSatz, DataBlock).ValueDecimalNullable
    End Function

    Public Function GetInterestRate() As Decimal
        ' A tariff without an interest rate gives 0 here.
        Return GetInterestRateNullable().GetValueOrDefault()
    End Function
#End Region

#Region "Commission"
    ''' <summary>
    ''' The commissions (table 30) of the contract, limited to the paying companies and commission
    ''' types given (Nothing or empty: no limit).
    ''' </summary>
    Public Function GetProv(ByVal arrZahlfirmen() As String, ByVal arrProvTypes() As String) As clMyProvCollection
        Dim oSQL As New clSQLQueryNew(xtbl.PV.Table, enSqlFlags.None)
        ' Selects all PV fields explicitly, so every property of clProvision can be filled.
        oSQL.Fields.AddRange(xtbl.PV.Table.Fields)
        oSQL.Where.AddSimplePart(xtbl.PV.VertragsNr, VertragsNr)
        oSQL.Where.AddSimplePart(xtbl.PV.t30t20owner, Owner)
        ' Nothing and an empty array both mean no limit, so passing an empty array never filters
        ' everything out.
        If arrZahlfirmen IsNot Nothing AndAlso arrZahlfirmen.Length > 0 Then oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(mdGlobals.FieldMap.Item(xtbl.PV.Zahlfirma), arrZahlfirmen))
        If arrProvTypes IsNot Nothing AndAlso arrProvTypes.Length > 0 Then oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(mdGlobals.FieldMap.Item(xtbl.PV.ProvType), arrProvTypes))
        ' The commissions come back in the order of the Reihenfolge field.
        oSQL.Sort.Add(xtbl.PV.Reihenfolge)

        Dim oCol As New clMyProvCollection(DataBlock)
        For Each oRow In oSQL.GetRows(DataBlock)
            oCol.Add(New clProvision(DataBlock, oRow))
        Next
        Return oCol
    End Function
#End Region

#Region "Payment plan"
    ''' <summary>
    ''' The payment plan of the contract's tariff, Nothing when the tariff has none
    ''' </summary>
    Public Function GetTariffPaymentPlan() As clPaymentPlan
        ' With an empty Tarif field the tariff is not loaded at all.
        If mdTools.IsEmpty(Tarif) Then Return Nothing
        Return GetTariff().GetPaymentPlan()
    End Function

    ''' <summary>
    ''' The payment plan items of this contract
    ''' </summary>
    Public Function GetPaymentPlan() As List(Of clPaymentPlanItem)
        Dim oPlan = GetTariffPaymentPlan()
        ' Returns an empty list rather than Nothing, so callers can iterate without a check.
        If oPlan Is Nothing Then Return New List(Of clPaymentPlanItem)
        ' GetItems(Me) returns the items for this contract, as opposed to the template items that
        ' ActivatePaymentPlan copies through GetItems().
        Return oPlan.GetItems(Me)
    End Function

    ''' <summary>
    ''' Creates the contract's own payment plan items from the items of the tariff's plan
    ''' </summary>
    Public Sub ActivatePaymentPlan()
        Dim oPlan = GetTariffPaymentPlan()
        If oPlan Is Nothing Then Return
        ' Nothing here checks for items that already exist, so each call adds another full set of
        ' copies.
        For Each oTemplate In oPlan.GetItems()
            ' Each copy gets a new key from the ZI counter, so the template row itself stays
            ' unchanged.
            Dim oRow = oTemplate.Row.CloneForAddNew(xtbl.ZI.Table.GetCounterValue(DataBlock))
            ' Links the copy to this contract through its Key.
            oRow.SetFieldData("6Q620", Key, False)
            ' Keeps the key of the template item that the copy was made from.
            oRow.SetFieldData("6Q36Q", oTemplate.Key, False)
            ' Each copied item is saved on its own as soon as it is built.
            Call New clPaymentPlanItem(DataBlock, oRow).Save()
        Next
    End Sub

    ''' <summary>
    ''' The payment plan values (rates) of the contract, in their order
    ''' </summary>
    Public Function GetPaymentPlanOverview() As List(Of clPaymentPlanValue)
        Dim oQuery As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
        ' Matches the contract's identifier on 6R620 for the key and 6R999 for the owner.
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "6R620", "6R999"))
        ' Sorts first on 6R806 and then on 6R801, with empty values last in both cases.
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("6R806", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("6R801", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enNullsLast))
        Return oQuery.GetRows(Of clPaymentPlanValue)(DataBlock, Function(db, rd) New clPaymentPlanValue(db, rd))
    End Function
#End Region

#Region "Bank accounts and files"
    ''' <summary>
    ''' The bank accounts (xTbl: KV) that the usages of the contract name for the purpose bit
    ''' </summary>
    Public Function GetBankAccountIdentifiers(ByVal nBitNo As clBankAccountUsage.enUsageTypeBitNo) As List(Of clRowIdentifier)
        Dim oSQL As New clSQLQueryNew(xtbl.ZK.Table, enSqlFlags.None)
        ' Usages are found through VertragsNr and Owner in fields 19620 and 19720.
        oSQL.Where.AddSimplePart("19620", VertragsNr)
        oSQL.Where.AddSimplePart("19720", Owner)
        ' The usage type value is used directly as a bit mask on Zweck, after all usages have been
        ' loaded. For example, Zweck 5 with mask 4 gives 4 and is kept, while mask 2 gives 0 and
        ' is dropped. Usages without an account are skipped, and an account named by two usages
        ' appears twice.
        Return oSQL.GetRows(Of clBankAccountUsage)(DataBlock, Function(db, rd) New clBankAccountUsage(db, rd)).
            Where(Function(u) (u.Zweck And CInt(nBitNo)) <> 0 AndAlso mdTools.IsNotEmpty(u.KontoVerbindung)).
            Select(Function(u) New clRowIdentifier(u.KontoVerbindung, xtbl.KV.Table)).ToList()
    End Function

    ''' <summary>
    ''' The files of the contract of one DMS type, oldest first
    ''' </summary>
    Public Function GetFiles(ByVal strDMSType As String) As List(Of clFile)
        ' Filters the related files in memory and keeps the order in which GetRelatedFiles returns
        ' them.
        Return clFile.GetRelatedFiles(DataBlock, Identifier).Where(Function(f) f.DMSType = strDMSType).ToList()
    End Function
#End Region

End Class
