' Represents one product or fund record (table "21") as a row object. Most properties map to
' fields through FieldID attributes; the accounting-related ones instead read and write a lazily
' created clAccountingMandator and set mbSaveAccountingMandator. Related objects such as the
' address, transaction type set, bank account and corporation are built on first access and cached
' per instance. Other methods query balances, provisions, costs and token share transactions
' filtered by this product's name or Owner, build a new clMandator from the product, and export
' its configuration rows to XML. Every Save override writes the flagged accounting mandator first
' and then the product row.
Imports System.Collections.Generic
Imports Renci.SshNet.Security
Imports System.Data
Imports eAgentur.Net.Helpers.ObjectHelper
Imports eAgentur.Net.Helpers
Imports System.Linq
Imports eAgentur.Meldewesen
Imports mimevel.crypto

''' <summary>
''' Row object for the product table; each FieldID attribute below starts with the same "21" prefix
''' as TableID.
''' </summary>
Public Class clFonds
    Inherits clRowObjectsBase
    ''' <summary>
    ''' Reads every row of the xtbl.CU table with no filter and collects field 64000 in row order,
    ''' so duplicates stay and an empty table gives an empty list. It uses the DataBlock argument,
    ''' not the instance's own, so it works without a loaded product.
    ''' </summary>
    Friend Function GetCurrencies(DataBlock As clDataBlock) As List(Of String)
        ' Assigning to the function name creates the return value, and the loop then appends to
        ' it.
        GetCurrencies = New List(Of String)
        'alle Fremdwährungen
        Dim SQLCU As New clSQLQueryNew
        SQLCU.From.Table = xtbl.CU.Table

        For Each CU As clRowData In SQLCU.GetRowDataList(DataBlock)
            GetCurrencies.Add(CU.FieldData("64000").ValueString)
        Next
    End Function

    Public Overrides ReadOnly Property TableID() As String
        Get
            Return "21"
        End Get
    End Property

    'Feldzuweisungen (Header)
    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' strProduct fills both the key and the owner argument of the identifier, as the shared
    ''' GetCorporation below also does for the same table.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strProduct As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strProduct, strProduct, xtbl.PR.Table))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, rdRow As clRowData)
        MyBase.New(oDataBlock, rdRow)
    End Sub

    ''' <summary>
    ''' Bound to two field IDs; this value is the product filter in the balance, provision, cost and
    ''' tariff methods and the key of a mandator created from the product.
    ''' </summary>
    <FieldIDs(New String() {"21000", "21999"})> _
    Public Property ProductName As String
    <FieldID("21001")> _
    Public Property ProductNameLong As String
    <FieldID("21003"), Obsolete("Use field from address instead")> _
    Public Property AddressName As String
    <FieldID("21004"), Obsolete("Use field from address instead")> _
    Public Property FirmaStrasse As String
    <FieldID("21006"), Obsolete("Use field from address instead")> _
    Public Property FirmaPLZ As String
    <FieldID("21007"), Obsolete("Use field from address instead")> _
    Public Property FirmaWohnort As String
    <FieldID("21807"), Obsolete("Use field from address instead")> _
    Public Property SteuerNr As String
    <FieldID("21895"), Obsolete("Use field from address instead")> _
    Public Property GIIN As String
    <FieldID("21005"), Obsolete("Use field from address instead")> _
    Public Property AddressCountry As String
    ''' <summary>
    ''' The forwarding properties from here on store nothing in this row: they read and write
    ''' AccountingMandator and set mbSaveAccountingMandator so the next Save also persists the
    ''' mandator.
    ''' </summary>
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property ProcedureImport As String
        Get
            Return AccountingMandator.ImportProc
        End Get
        Set(value As String)
            AccountingMandator.ImportProc = value
            mbSaveAccountingMandator = True
        End Set
    End Property
    <FieldID("21016"), Obsolete("use paymentplan")> _
    Public Property TransTypeRZ As Integer?
    <FieldID("21017"), Obsolete("use paymentplan")> _
    Public Property TransTypeEZ As Integer?
    <FieldID("21018"), Obsolete("use paymentplan")> _
    Public Property TransTypeAG As Integer?
    <FieldID("21019"), Obsolete("use paymentplan")> _
    Public Property TransTextRZ As String
    <FieldID("21020"), Obsolete("use paymentplan")> _
    Public Property TransTextEZ As String
    <FieldID("21021"), Obsolete("use paymentplan")> _
    Public Property TransTextAG As String
    <FieldID("21022")> _
    Public Property AgioPercent
    <FieldID("21023"), Obsolete("use paymentplan")> _
    Public Property AgioAdditionalRZ As Boolean
    <FieldID("21024"), Obsolete("use paymentplan")> _
    Public Property AgioAdditionalEZ As Boolean
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property CurrencySymbol As String
        Get
            Return AccountingMandator.Currency
        End Get
        Set(value As String)
            AccountingMandator.Currency = value
            mbSaveAccountingMandator = True
        End Set
    End Property
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property HomeCurrencySymbol As String
        Get
            Return AccountingMandator.HomeCurrency
        End Get
        Set(value As String)
            AccountingMandator.HomeCurrency = value
            mbSaveAccountingMandator = True
        End Set
    End Property
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property ExchangeRateSource As String
        Get
            Return AccountingMandator.ExchangeRateSource
        End Get
        Set(value As String)
            AccountingMandator.ExchangeRateSource = value
            mbSaveAccountingMandator = True
        End Set
    End Property
    ''' <summary>
    ''' Untyped like AgioPercent; the setter converts any value with MakeText before storing it on
    ''' the mandator.
    ''' </summary>
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property RegExp
        Get
            Return AccountingMandator.Regexp
        End Get
        Set(value)
            AccountingMandator.Regexp = MakeText(value)
            mbSaveAccountingMandator = True
        End Set
    End Property
    <FieldID("21820"), Obsolete("Set SpecialFormname to name or empty instead")> _
    Public Property SpecialFormUse As Boolean
    <FieldID("21821")> _
    Public Property SpecialFormName As String
    ''' <summary>
    ''' When the mandator has no date, the getter returns Nothing, which for Date is Date.MinValue.
    ''' The setter always stores a value, so writing that MinValue back stores it instead of
    ''' clearing the date.
    ''' </summary>
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property JournalUntil As Date
        Get
            If AccountingMandator.JournalUntil.HasValue Then
                Return AccountingMandator.JournalUntil.Value
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date)
            AccountingMandator.JournalUntil = value
            mbSaveAccountingMandator = True
        End Set
    End Property

    ''' <summary>
    ''' An unset park account reads as 0, and writing 0 stores 0 rather than leaving the mandator
    ''' value empty; TransOposVerrechnung follows the same rule.
    ''' </summary>
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property TransTypePark As Integer
        Get
            If AccountingMandator.ParkAccount.HasValue Then
                Return AccountingMandator.ParkAccount.Value
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            AccountingMandator.ParkAccount = value
            mbSaveAccountingMandator = True
        End Set
    End Property

    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property TransOposVerrechnung As Integer
        Get
            If AccountingMandator.OposClearingAccount.HasValue Then
                Return AccountingMandator.OposClearingAccount.Value
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            AccountingMandator.OposClearingAccount = value
            mbSaveAccountingMandator = True
        End Set
    End Property

    ''' <summary>
    ''' Shares field 2162A with Gesellschaft, so both properties carry the same value; the instance
    ''' GetCorporation reads this one.
    ''' </summary>
    <FieldID("2162A")> _
    Public Property Company() As String
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property SEPACreditorID() As String
        Get
            Return AccountingMandator.SepaCreditorID
        End Get
        Set(value As String)
            AccountingMandator.SepaCreditorID = value
            mbSaveAccountingMandator = True
        End Set
    End Property
    <FieldID("21836"), Obsolete("obsolete since 2014 #28264")> _
    Public Property ZinsSatz As Decimal
    <FieldID("21844")> _
    Public Property Gesamtvolumen As Decimal
    <FieldID("21845")> _
    Public Property CounterPattern As String
    <FieldID("21403")> _
    Public Property WebCounterPattern As String
    <FieldID("21846"), Obsolete("obsolete since 2014 #28264")> _
    Public Property Ratierlich As Boolean
    <FieldID("21888")> _
    Public Property Produktkategorie As String
    <FieldID("21847")> _
    Public Property Produktklasse As Integer
    <FieldID("21858")> _
    Public Property BundesbankID As String
    <FieldID("21859")> _
    Public Property BaFinID As String
    <FieldID("21860"), Obsolete("Use field from address instead")> _
    Public Property LegalEntityID As String
    <FieldID("21897")> _
    Public Property BBkFirmenNr As String
    <FieldID("21866")> _
    Public Property BBkErtragsArt As String
    <FieldID("21864")> _
    Public Property BBkFondsTyp As String
    <FieldID("21865")> _
    Public Property BBkAnlageZiel As String
    <FieldID("21843")> _
    Public Property ISIN As String
    <FieldID("21893")> _
    Public Property KontingentSteuerung As Boolean
    <FieldID("21414")> _
    Public Property GesamtKontingent As Decimal
    <FieldID("21415")> _
    Public Property FestesKontingent As Boolean
    <FieldID("21876"), Obsolete("Use field from address instead")> _
    Public Property Rechtsform As String
    <FieldID("21608"), Obsolete("Use field from address instead")> _
    Public Property Rechtsgrundlage As String
    <FieldID("2162A")> _
    Public Property Gesellschaft As String
    <FieldID("21402")> _
    Public Property FilerCategory As String
    <FieldID("21401")> _
    Public Property SmartContractAddress As String
    <FieldID("21405")> _
    Public Property RegistrarProvider As String
    <FieldID("213B0"), Obsolete("Use Administrator Role")> _
    Public Property ManagerID As String
    <FieldID("216B0")> _
    Public Property AddressID As String
    <FieldID("21407")> _
    Public Property TradeLockUntil As Date?
    <Obsolete("Use AccountingMandatorProperty")> _
    Public Property BuHaMandant As String
        Get
            Return AccountingMandator.AccountingClient
        End Get
        Set(value As String)
            AccountingMandator.AccountingClient = value
            mbSaveAccountingMandator = True
        End Set
    End Property
    <FieldID("21867")> _
    Public Property MindestHalteDauer As Integer
    <FieldID("21868")> _
    Public Property Notierung As String
    <FieldID("21869")> _
    Public Property Wertgesichert As Boolean
    <FieldID("21409")> _
    Public Property SoftCap As Decimal?
    <FieldID("21411")> _
    Public Property WKN As Decimal?
    <FieldID("21412")> _
    Public Property RegisterType As enSecurityRegisterType
    ''' <summary>
    ''' Stored in field 21412 as 0 or 1; the Description attributes give the display texts.
    ''' </summary>
    Public Enum enSecurityRegisterType
        <System.ComponentModel.Description("Beteiligung")> _
        enHolding = 0
        <System.ComponentModel.Description("Wertpapier")> _
        enSecurities = 1
    End Enum

    ''' <summary>
    ''' Returns the same cached object as the Address property, so it is built from AddressID on the
    ''' first call.
    ''' </summary>
    Public Function GetAddress() As clAddress
        '08.02.2012 Aenderung auf Grund von #20930
        '20.01.2014 Bugfix Adresse anpassen nach AdressID #28946
        Return Address
    End Function

    Private moAddress As clAddress = Nothing
    ''' <summary>
    ''' Built from AddressID on first access and then cached. Changing AddressID afterwards does not
    ''' rebuild it on this instance.
    ''' </summary>
    Public ReadOnly Property Address As clAddress
        Get
            If moAddress Is Nothing Then
                'Anlegen wenn noch nicht vorhanden
                moAddress = New clAddress(DataBlock, AddressID)
            End If
            Return moAddress
        End Get
    End Property

    ''' <summary>
    ''' Set by each forwarding setter and checked by every Save override; no shown code resets it,
    ''' so each later save of this instance saves the mandator again.
    ''' </summary>
    Private mbSaveAccountingMandator As Boolean = False
    Private moAccountingMandator As clAccountingMandator = Nothing
    ''' <summary>
    ''' Created from this row's Key on first access. All forwarding properties share this one
    ''' instance, so their edits accumulate until Save.
    ''' </summary>
    Public ReadOnly Property AccountingMandator As clAccountingMandator
        Get
            If moAccountingMandator Is Nothing Then
                'Anlegen wenn noch nicht vorhanden
                moAccountingMandator = New clAccountingMandator(DataBlock, Key)
            End If
            Return moAccountingMandator
        End Get
    End Property

    Private moFondsTransactionTypeSet As clFondsTransactionTypeSet = Nothing
    ''' <summary>
    ''' The fund's account types (table 61), loaded on first access.
    ''' </summary>
    <mdColumnStyle.NoColumn()> Public ReadOnly Property FondsTransactionTypeSet As clFondsTransactionTypeSet
        Get
            ' Unlike AccountingMandator, which uses Key, the set is built from Owner.
            If moFondsTransactionTypeSet Is Nothing Then moFondsTransactionTypeSet = New clFondsTransactionTypeSet(DataBlock, Owner)
            Return moFondsTransactionTypeSet
        End Get
    End Property

    ''' <summary>
    ''' One administrator returns that address and none returns Nothing. More than one throws,
    ''' because a single return value cannot represent several.
    ''' </summary>
    <Obsolete("Use GetAdministrators Function instead")> _
    Public Function GetManager() As clAddress
        Dim aAdrs = GetAdministrators()
        If aAdrs.Count = 1 Then
            Return aAdrs(0)
        ElseIf aAdrs.Count = 0 Then
            Return Nothing
        Else
            Throw New mimevel.common.Exceptions.MimevelException("only one adminstrator is allowed for one product when the old method GetManager is called")
        End If
    End Function

    ''' <summary>
    ''' Looks up the main addresses holding the administrator role for this product's AddressID.
    ''' </summary>
    Public Function GetAdministrators() As List(Of clAddress)
        Return clAddress.GetMainAddressesForRole(DataBlock, AddressID, clAddress.enAddressType.enAdministrator)
    End Function

    ''' <summary>
    ''' No registrar yields a new empty clAddress rather than Nothing, so callers such as
    ''' GetRegistrarWallet always receive an object. Two or more registrars throw.
    ''' </summary>
    Public Function GetRegistrar() As clAddress
        Dim register = clAddress.GetMainAddressesForRole(DataBlock, AddressID, clAddress.enAddressType.enRegistrar)
        If register.Count = 0 Then
            GetRegistrar = New clAddress(DataBlock)
        ElseIf register.Count = 1 Then
            GetRegistrar = register(0)
        Else
            Throw New mimevel.common.Exceptions.MimevelException("Es darf nur ein gültiger Registerführer pro Produkt gesetzt sein.")
        End If
    End Function

    'Rückgabe listet alle Posten vom Konto lKonto bis zum Stichtag nUntil auf
    'Bei komplex = 1 werden die Posten gegeneinander getestet (Gut-Lastposten)
    Public Function GetBalanceBeleg(Optional lKonto As Long = -1, Optional UntilDate As Date = Nothing, Optional FromDate As Date = Nothing, Optional lGegenkonto As Long = -1, Optional nVAT As Integer = -1, Optional nMode As clContract.enBalanceModus = clContract.enBalanceModus.enAlle) As Double
        ' Differs from GetBalance only in the last argument, field "60800" instead of "60005". The
        ' eighth argument keeps its default, and the -1 and Nothing defaults pass through
        ' unchanged.
        GetBalanceBeleg = mdFondsTransactions.GetBalance(DataBlock, ProductName, lKonto, UntilDate, FromDate, lGegenkonto, nVAT, , nMode, "60800")
    End Function

    Public Function GetBalance(Optional lKonto As Long = -1, Optional UntilDate As Date = Nothing, Optional FromDate As Date = Nothing, Optional lGegenkonto As Long = -1, Optional nVAT As Integer = -1, Optional nMode As clContract.enBalanceModus = clContract.enBalanceModus.enAlle) As Double
        GetBalance = mdFondsTransactions.GetBalance(DataBlock, ProductName, lKonto, UntilDate, FromDate, lGegenkonto, nVAT,, nMode, "60005")
    End Function

    'Rückgabe listet saldierte Posten des Produktes auf.
    Public Function GetSaldo(ByVal lType As clContract.enSaldoArt, Optional UntilDate As Date = Nothing, Optional FromDate As Date = Nothing, Optional strCurrency As String = "PRC") As Decimal
        ' The totals come from mdFondsTransactions.GetSaldo, filtered by ProductName and the
        ' chosen enSaldoArt within the optional date range.
        GetSaldo = mdFondsTransactions.GetSaldo(DataBlock, ProductName, lType, UntilDate, FromDate, , "PRC")
    End Function

    'Funktion liefert anhand eines Tarifs dessen Produkt und Tarifnummer zurück, für den die Personenverknüpung gültig ist.
    Public Sub GetDefaultProvision(strTarifIn As String, ByRef strReturnProductOut As String, ByRef strReturnTarifOut As String)
        ' A non-empty tariff groups fields 29803/29804 over rows matching both the tariff (29000)
        ' and the product (29999). An empty tariff groups fields 21816/21817 of the product row
        ' (21000). Grouping merges duplicate pairs.
        Dim SQL As New clSQLQuery(DataBlock)
        If strTarifIn <> "" Then
            SQL.AddField("29803", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
            SQL.AddField("29804", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
            SQL.AddSimpleWhereClause("29000", strTarifIn, , , , , False)
            SQL.AddSimpleWhereClause("29999", ProductName, , , , , False)
        Else
            SQL.AddField("21816", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
            SQL.AddField("21817", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
            SQL.AddSimpleWhereClause("21000", ProductName, , , , , False)
        End If

        ' Only the first result row is read: column 0 is the first added field and column 1 the
        ' second. When the query returns Nothing, both ByRef outputs keep the caller's values.
        Dim arrData = DataBlock.GetDataEngine.GetListFromQuery(SQL)
        If arrData IsNot Nothing Then
            strReturnProductOut = MakeText(arrData(0, 0))
            strReturnTarifOut = MakeText(arrData(0, 1))
        End If
    End Sub

    'Funktion liefert alle Buchungsschlüssel für die Finanz-Tabelle welche im Produkt definiert sind.
    <Obsolete("Use Function in AccountingMandator")> _
    Public Function GetBuSchluesselList() As clDataEngine.clGetListData
        Return AccountingMandator.GetBuSchluesselList()
    End Function

    'Funktion liefert alle verfügbaren Umsatzsteuerschlüssel welche in der Produktlogik definiert sind.
    <Obsolete("Use Function in AccountingMandator")> _
    Public Function GetVATList() As List(Of KeyValuePair(Of String, String))
        Return AccountingMandator.GetVATList()
    End Function

    <Obsolete("Use AccountingMandator Function")> _
    Public Function GetNextJournalPeriod() As Date
        Return AccountingMandator.GetNextJournalPeriod()
    End Function

    <Obsolete("Use AccountingMandator Function")> _
    Public Sub CloseNextJournalPeriod()
        AccountingMandator.CloseNextJournalPeriod()
    End Sub

    <Obsolete("Use AccountingMandator Function")> _
    Public Sub ReOpenLastJournalPeriod()
        AccountingMandator.ReOpenLastJournalPeriod()
    End Sub

    <Obsolete("Use AccountingMandator Function")> _
    Public Function GetFirstTransactionDate() As Date
        Return AccountingMandator.GetFirstTransactionDate()
    End Function

    <Obsolete("Use AccountingMandator Function")> _
    Public Function GetLastTransactionDate() As Date
        Return AccountingMandator.GetLastTransactionDate()
    End Function

    ''' <summary>
    ''' Lists the 63000 values of rows whose field 63621 equals ProductName. Each value becomes the
    ''' key of a clFondsCosts whose owner is ProductName.
    ''' </summary>
    Public Function GetFondsCosts() As clMyCollection(Of clFondsCosts)
        Dim Result = New clMyCollection(Of clFondsCosts)(DataBlock)

        Dim numBuchungstext As New Collection
        ' Each Collection entry is a {field ID, value} pair used as a filter by GetList.
        numBuchungstext.Add(New String() {"63621", ProductName})
        For Each FK In DataBlock.GetDataEngine.GetList(DataBlock, New String() {"63000"}, , , , , , numBuchungstext).Rows
            Result.Add(New clFondsCosts(DataBlock, New clRowIdentifier(MakeText(FK.RawData(0)), ProductName, xtbl.FK.Table)))
        Next

        Return Result
    End Function

    'Diese Property liefert das Bank-Objekt für das Produkt
    Private moBankAccount As clBankAccountLight = Nothing
    ''' <summary>
    ''' Built from this product instance on first access and cached afterwards.
    ''' </summary>
    Public ReadOnly Property BankAccount As clBankAccountLight
        Get
            If moBankAccount Is Nothing Then
                moBankAccount = New clBankAccountLight(Me)
            End If
            Return moBankAccount
        End Get
    End Property

    Public Function GetTransactionTypes(Optional bOnlyOpos As Boolean = False, Optional nType As clFondsTransactionType.enAccountingType = Nothing) As Dictionary(Of Integer, clFondsTransactionType)
        Return AccountingMandator.GetTransactionTypes(bOnlyOpos, nType)
    End Function

    Friend Function GetOposCompensationTransactionTypes(Optional nType As clFondsTransactionType.enAccountingType = Nothing) As Dictionary(Of Integer, clFondsTransactionType)
        Return AccountingMandator.GetOposCompensationTransactionTypes(nType)
    End Function

    ''' <summary>
    ''' The rate source and home currency come from the accounting mandator; only the date and
    ''' target currency are chosen by the caller.
    ''' </summary>
    Public Function GetExchangeRate(dDate As Date, strCurrency As String) As clExchangeRate
        Return clExchangeRate.GetExchangeRate(DataBlock, dDate, AccountingMandator.ExchangeRateSource, AccountingMandator.HomeCurrency, strCurrency)
    End Function

    Private moCorporation As clCorporation = Nothing
    ''' <summary>
    ''' Cached per instance and built from Company on the first call; a later change to Company does
    ''' not replace it.
    ''' </summary>
    Public Function GetCorporation() As clCorporation
        If moCorporation Is Nothing Then
            moCorporation = New clCorporation(DataBlock, Company)
        End If
        Return moCorporation
    End Function

    ''' <summary>
    ''' Reads field 2162A directly from the product row, so no clFonds has to be loaded. An empty
    ''' value returns Nothing instead of a corporation.
    ''' </summary>
    Public Shared Function GetCorporation(oDataBlock As clDataBlock, strProduct As String) As clCorporation
        Dim strCompany = MakeText(oDataBlock.GetDom("2162A", enDOMFunction.DOMFirst, New clRowIdentifier(strProduct, strProduct, xtbl.PR.Table)))
        If IsNotEmpty(strCompany) Then
            Return New clCorporation(oDataBlock, strCompany)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a sales quota for this product with Gesamtvolumen as its value; the object is only
    ''' returned here, not saved.
    ''' </summary>
    Public Function GetSalesQuota() As clSalesQuota

        Dim obj = New clSalesQuota(DataBlock) With {
            .Product = Owner,
            .Owner = xtbl.BB.Table.DefaultOwner,
            .Value = Gesamtvolumen
        }

        Return obj

    End Function

    Public Function GetTariff(strTariff As String) As clTariff
        Return New clTariff(DataBlock, strTariff, ProductName)
    End Function

    ''' <summary>
    ''' Looks up the CMS file stored under strKey for this product's row.
    ''' </summary>
    Public Function GetCmsEntries(strKey As String) As clFile
        Return clCms.GetFileForKey(DataBlock, Row, strKey, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Collects the share transactions not yet flagged in field 8C807, for one contract or, when
    ''' oContract is Nothing, for every row whose field 8A999 equals Owner. Each transaction is
    ''' paired with the address of its contract number.
    ''' </summary>
    Public Function GetIssueOrRedeemTokensData(oContract As clContract) As clShareTransactionTaskList

        Dim shareTrans As New clSQLQueryNew

        shareTrans.From.Table = xtbl.AB.Table
        shareTrans.Fields.AddRange(xtbl.AB.Table.Fields)
        shareTrans.From.AddTable(xtbl.AA.Table, JOIN_TYPE.INNER_JOIN)

        If oContract IsNot Nothing Then
            ' The contract path filters only by the contract's identifier, which is why the loop
            ' below rechecks Owner.
            shareTrans.Where.AddJoinPart(oContract.Identifier, xtbl.AB.Table)
        Else
            shareTrans.Where.AddSimplePart("8A999", Owner)
        End If
        shareTrans.Where.AddSimplePart("8C807", False)

        Dim result = New clShareTransactionTaskList(DataBlock)

        Dim addrSQL = New clSQLQueryNew
        addrSQL.From.Table = xtbl.AD.Table
        addrSQL.Fields.AddRange(xtbl.AD.Table.Fields)
        addrSQL.Fields.Add("20000") 'VTNr
        addrSQL.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
        addrSQL.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
        addrSQL.Where.AddSimplePart("20999", Owner)

        ' The indexer assignment overwrites, so when several rows share a contract number (20000),
        ' the last row read supplies the address.
        Dim addressByVTNR As New Dictionary(Of String, clAddress)

        For Each ad In addrSQL.GetRows(DataBlock)
            addressByVTNR(ad.FieldData("20000").ValueString) = New clAddress(DataBlock, ad)
        Next

        For Each f As clShareTransaction In shareTrans.GetRows(Of clShareTransaction)(DataBlock, Function(db, row) New clShareTransaction(db, row))
            ' Skips rows of other products, which matters on the contract path where the query has
            ' no Owner filter.
            If f.Owner <> Owner Then
                Continue For
            End If
            Dim addr As clAddress = Nothing
            ' A contract number without an address leaves addr as Nothing, and the transaction is
            ' still added.
            addressByVTNR.TryGetValue(f.VertragsNr, addr)
            result.AddShareTrans(f, addr)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The order matters: load every open transaction of the product, sync that list with the smart
    ''' contract, then import transfers, so the import works on the synced state.
    ''' </summary>
    Public Function SyncAndImportTransfers(tokenSale As mimevel.crypto.ITokenSale) As clShareTransactionTaskList

        Dim result = GetIssueOrRedeemTokensData(Nothing)
        result.SyncWithSmartContract(tokenSale)
        result.ImportTransfers(Me)
        Return result

    End Function

    Public Function GetRegistrarWallet() As clBankAccountLight
        ' GetRegistrar supplies an empty address when no registrar exists and throws when there
        ' are several.
        Return clBankAccountLight.GetFirstCryptoAccount(DataBlock, GetRegistrar())
    End Function

    Public Function GetIssuerWallet() As clBankAccountLight
        Return clBankAccountLight.GetFirstCryptoAccount(DataBlock, GetAddress())
    End Function


    Public Function NewMandatorFromProduct(Optional bIgnoreDuplicate As Boolean = False) As clMandator
        ' If mandators already point at this product and bIgnoreDuplicate is False, the user is
        ' asked first. Any dialog result other than 1000 logs the skip and returns Nothing.
        If GetDependentMandators.Count > 0 AndAlso Not bIgnoreDuplicate Then
            If ShowInfo(GetRunningMainForm(), _T("Hinweis"), _T("Ein Mandant ist bereits mit dem Produkt verknüpft. Soll der Mandant trotzdem angelegt werden?"), , , {_T("Datensatz anlegen"), _T("Abbrechen")},, False) <> 1000 Then
                TraceInfo(_TF("Überführung von Produkt {0} in Mandanten übersprungen.", Key))
                Return Nothing
            End If
        End If

        'Aufgrund der fehlenden Feldzuordnung der Produkte und Fonds wird ein anderer Weg beschritten um den MandatorTyp nachzuschlagen
        Dim SQLLL As New clSQLQueryNew(xtbl.LL.Table)
        ' The mandator type comes from the first row of the "MandatorTypes" entries under the sort
        ' on field 73803. With no such row, Type stays an empty string.
        SQLLL.Where.AddSimplePart("73679", "MandatorTypes")
        SQLLL.Sort.Add("73803", True)
        Dim rowLL = SQLLL.GetFirstRowData(DataBlock)
        Dim strType As String = String.Empty
        If rowLL IsNot Nothing Then
            strType = rowLL.FieldData("73801").ValueString
        End If

        ' Copies product and accounting-mandator values into a new clMandator keyed by
        ' ProductName. The result is returned unsaved.
        Return New clMandator(DataBlock, ProductName) With {
            .AccountingClient = AccountingMandator.AccountingClient,
            .AddressID = AddressID,
            .BaFinID = BaFinID,
            .BBkCompanyNr = BBkFirmenNr,
            .Category = Produktkategorie,
            .BBkID = BundesbankID,
            .Product = ProductName,
            .BBkIncomeType = BBkErtragsArt,
            .BBkFundType = BBkFondsTyp,
            .MinHoldingPeriod = MindestHalteDauer,
            .BBkInvestmentObjective = BBkAnlageZiel,
            .Notation = Notierung,
            .Vertrieb = Settings.UID,
            .Designation = ProductNameLong,
            .ValueGuaranteed = Wertgesichert,
            .Currency = AccountingMandator.Currency,
           .Type = strType
        }
    End Function

    ''' <summary>
    ''' Returns the mandator rows whose field H0621 holds this product's Key; NewMandatorFromProduct
    ''' counts these to detect duplicates.
    ''' </summary>
    Public Function GetDependentMandators() As List(Of clRowData)
        Dim strSQL = New clSQLQueryNew(xtbl.MO.Table)
        strSQL.Where.AddSimplePart("H0621", Key)
        Return strSQL.GetRowDataList(DataBlock)
    End Function

    ''' <summary>
    ''' Finds the first crypto account for the given wallet address and resolves its wallet with no
    ''' auth manager.
    ''' </summary>
    Private Function GetRegistrarWallet(strWalletAddress As String, strChain As String) As clWallet
        Dim KV = clBankAccountLight.GetFirstCryptoAccount(DataBlock, strWalletAddress)
        Return GetWalletFromAccount(Nothing, KV, strChain)
    End Function

    ''' <summary>
    ''' Returns the wallet only when the account's crypto data yields one whose address matches the
    ''' account number under EqualsCI; otherwise it returns Nothing.
    ''' </summary>
    Public Function GetWalletFromAccount(oAuth As clWalletAuthManager, oKV As clBankAccountLight, strChain As String) As clWallet
        Dim wallet = oKV.CryptoData.GetWallet(oAuth, strChain)
        If wallet Is Nothing Then
            Return Nothing
        End If

        If Not wallet.Address.EqualsCI(oKV.KontoNr) Then
            Return Nothing
        End If

        Return wallet

    End Function

    ''' <summary>
    ''' Gathers the configuration rows of this product from every mapped table and writes them as
    ''' one XML document. Tables with TableID "24" are filtered by their key field, and tables owned
    ''' by a product or mandant by their owner field, each against Owner.
    ''' </summary>
    Public Sub ProductToConfigXML(strFileName As String)
        Dim arr As New List(Of clRowData)
        For Each mapEntry In TableMap.Values
            If mapEntry.TableID = "24" Then
                Dim strSQL = New clSQLQueryNew(mapEntry)
                strSQL.Where.AddSimplePart(mapEntry.KeyField, Owner)
                Dim conffields = strSQL.GetRowDataList(DataBlock)
                arr.AddRange(conffields)
            ElseIf mapEntry.OwnerType = enOwnerType.enOwnerProdukt OrElse mapEntry.OwnerType = enOwnerType.enOwnerMandant Then
                'simple entries
                Dim strSQL = New clSQLQueryNew(mapEntry)
                strSQL.Where.AddSimplePart(mapEntry.OwnerField, Owner)
                Dim rows = strSQL.GetRowDataList(DataBlock)
                arr.AddRange(rows)
                'Ausnahme einfügen.
                For Each row In rows
                    ' Rows of table 6I also pull in the form row they reference (fields
                    ' 6I66H/6I724) and that form's level row, so the export holds the rows these
                    ' entries point to.
                    If row.TableID = "6I" Then
                        ' 2022-04-21 [UI-4236] Projektebnen für Formular mit exportieren.
                        Dim rowFormular As clRowData = DataBlock.QueryRow(New clRowIdentifier(row.FieldData("6I66H").ValueString, row.FieldData("6I724").ValueString, xtbl.BL.Table))
                        arr.Add(rowFormular)
                        ' The level row is keyed by the form's field 6H66F and uses the form row's
                        ' own Owner.
                        Dim rowEbene As clRowData = DataBlock.QueryRow(New clRowIdentifier(rowFormular.FieldData("6H66F").ValueString, rowFormular.Owner, xtbl.BP.Table))
                        arr.Add(rowEbene)
                    End If
                Next

            End If
        Next
        ' WriteAllText creates the file or overwrites an existing one with the full XML.
        System.IO.File.WriteAllText(strFileName, clRowData.RowListToConfigXML(arr))
    End Sub

    ''' <summary>
    ''' The mandator is saved before the product row and only when a forwarding setter ran, using
    ''' the same user name and save session.
    ''' </summary>
    Public Overrides Function Save(Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        If mbSaveAccountingMandator Then
            AccountingMandator.Save(strUserName, oSaveSession)
        End If

        Return MyBase.Save(strUserName, oSaveSession)
    End Function

    ''' <summary>
    ''' The mandator is saved without oDataBlock, through its own data block, while the product row
    ''' uses the given one.
    ''' </summary>
    Friend Overrides Function Save(oDataBlock As clDataBlock, Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        If mbSaveAccountingMandator Then
            AccountingMandator.Save(strUserName, oSaveSession)
        End If

        Return MyBase.Save(oDataBlock, strUserName, oSaveSession)
    End Function

    ''' <summary>
    ''' Both the mandator and the product row are saved into the given data block.
    ''' </summary>
    Public Overrides Function Save(oDataBlock As clDataBlock) As String
        If mbSaveAccountingMandator Then
            AccountingMandator.Save(oDataBlock)
        End If

        Return MyBase.Save(oDataBlock)
    End Function

    ''' <summary>
    ''' The same additional fields are handed to the mandator's save and to the product row's save.
    ''' </summary>
    Public Overrides Function Save(arrAdditionalFields As System.Collections.IEnumerable) As String
        If mbSaveAccountingMandator Then
            AccountingMandator.Save(arrAdditionalFields)
        End If

        Return MyBase.Save(arrAdditionalFields)
    End Function

    ''' <summary>
    ''' The mandator is queued into the same bulk saver ahead of this row.
    ''' </summary>
    Public Overrides Sub SaveBulk(oBulkSaver As clRowObjectsBulk)
        If mbSaveAccountingMandator Then
            AccountingMandator.SaveBulk(oBulkSaver)
        End If

        MyBase.SaveBulk(oBulkSaver)
    End Sub

End Class
