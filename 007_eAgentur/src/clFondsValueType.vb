' Turns fund values into booking transactions according to a list of booking rules that belong to
' one row of table G1. AfterFill loads the rules, so it must run before either booking method,
' because both loop over BookingRules. BookValue builds one transaction for each non-aggregated
' rule from a single value, and CalcAggregatedTransactions builds one for each aggregated rule
' from a total. Both multiply the amount by the rule's multiplier and round it to two decimals. In
' cumulative mode they subtract earlier bookings of the same calc profile and can suppress
' decreases. A transaction text is run as a single-line script whose field references are resolved
' against the calc item, calc run, value type, fund and related rows.
Imports eAgentur.mdScriptEngine
Imports eAgentur.mdTypes
Imports eAgentur.mdToolsPrivate
Imports mimevel.common.Exceptions

<TableID("G1")>
Public Class clFondsValueType
    Inherits clRowObjectsBase
    'diese Klasse enhält die Liste aller Buchungsregeln

    'Felder:
    'Prozedur
    'G1662
    Private _Prozedur As String
    'Währung
    'G1801
    Private _Waehrung As String
    'Bezeichnung
    'G1800
    Private _Bezeichnung As String

    <FieldID("G16G1")>
    Public Property ParentID As String

    ''' <summary>
    ''' Parameterless constructor; BookingRules stays Nothing until AfterFill assigns it.
    ''' </summary>
    Sub New()

    End Sub

    Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

    End Sub

    Sub New(ByVal oDataBlock As clDataBlock, ByVal strType As String, ByVal strOwner As String)
        ' The row identifier is built from the type and owner strings and is addressed to the
        ' table xtbl.WA.Table.
        MyBase.New(oDataBlock, New clRowIdentifier(strType, strOwner, xtbl.WA.Table))

    End Sub

    Sub New(ByVal oDataBlock As clDataBlock, ByVal ri As clRowIdentifier)
        MyBase.New(oDataBlock, ri)
    End Sub

    Sub New(ByVal oDataBlock As clDataBlock, ByVal rd As clRowData)
        MyBase.New(oDataBlock, rd)

    End Sub

    ''' <summary>
    ''' Replaces BookingRules on each call. It selects the VV rows whose G26G1 equals this row's Key
    ''' and whose G2999 equals its Owner, and drops rows where G266U has a value. The sort on G2000
    ''' sets the order of the rules, and so the order of the transactions both booking methods
    ''' return.
    ''' </summary>
    Public Overrides Sub AfterFill()
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)

        oSQL.From.Table = xtbl.VV.Table
        oSQL.Where.AddSimplePart("G26G1", Key)
        oSQL.Where.AddSimplePart("G2999", Owner)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("G266U"))
        oSQL.Sort.Add("G2000", Nothing)

        ' The factory lambda wraps each matching row in a clFondsTransactionRule bound to the same
        ' data block.
        BookingRules = clDataEngine.clRowStream.RowFactory(Of clFondsTransactionRule)(DataBlock, oSQL, Function(db As clDataBlock, rd As clRowData) New clFondsTransactionRule(db, rd))

    End Sub

    <FieldID("G1662")>
    Public Property Prozedur As String
        Get
            Return _Prozedur
        End Get

        Set(ByVal value As String)
            _Prozedur = value
        End Set
    End Property

    <FieldID("G1801")>
    Public Property Waehrung As String
        Get
            Return _Waehrung
        End Get

        Set(ByVal value As String)
            _Waehrung = value
        End Set
    End Property

    <FieldID("G1800")>
    Public Property Bezeichnung As String
        Get
            Return _Bezeichnung
        End Get
        Set(ByVal value As String)
            _Bezeichnung = value
        End Set
    End Property

    Public Property BookingRules As List(Of clFondsTransactionRule)

    ''' <summary>
    ''' Passes all three arguments to BookValue, so aggregated rules never add anything to this
    ''' result.
    ''' </summary>
    Public Function CalcTransactions(ByVal oValue As clFondsValue, ByVal oCalcItem As clFondsCalcItem, ByVal oCalcRun As clFondsCalcRun) As IEnumerable(Of clFondsTransaction)
        Dim oTransList As IEnumerable(Of clFondsTransaction) = BookValue(oValue, oCalcItem, oCalcRun)

        Return oTransList
    End Function

    ''' <summary>
    ''' Returns one transaction for each rule with Aggregated set, in rule order. This includes
    ''' transactions whose value was forced to zero by the growth-only mode. With no aggregated
    ''' rules the list is empty.
    ''' </summary>
    Public Function CalcAggregatedTransactions(ByVal nTotal As Decimal, ByVal oCalcItem As clFondsCalcItem, ByVal oCalcRun As clFondsCalcRun) As IEnumerable(Of clFondsTransaction)
        'Berechne die Buchungen einer aggregierten Position

        Dim aData As New List(Of clFondsTransaction)

        For Each oRule As clFondsTransactionRule In BookingRules
            'nur aggregierte Regeln verarbeiten
            If Not oRule.Aggregated Then
                Continue For
            End If

            ' Both dates come from the calc item's Buchungsdatum. The rule's Account becomes the
            ' transaction type and its ContraAccount the contra account.
            Dim oParentTrans As New clFondsTransaction(DataBlock)

            oParentTrans.DocumentDate = oCalcItem.Buchungsdatum
            oParentTrans.TransactionDate = oCalcItem.Buchungsdatum

            oParentTrans.TransactionContraAccount = oRule.ContraAccount
            oParentTrans.TransactionType = oRule.Account

            ' Example: multiplier 0.5 and total 200.10 give 100.05. The result is always rounded
            ' to two decimals by RoundKfmDec.
            Dim nTValue As Decimal = RoundKfmDec(oRule.Multiplikator * nTotal, 2)

            ' In cumulative mode only the difference to earlier bookings is booked. Example:
            ' target 500 and earlier bookings 300 book 200. With earlier bookings of 600 this
            ' books -100, or 0 with an explanatory note if only growth may be booked.
            If oCalcItem.KumulativBuchen OrElse oCalcItem.KumulativBuchenNurZuwaechse Then
                'Kumulativ buchen
                Dim nOldTrans As Decimal = GetAggregatedPreviousValue(oRule, oCalcItem, oCalcRun)
                ' The comment records the target and the earlier sum, each formatted with N2 in
                ' the current culture, so the booked difference can be traced later.
                oParentTrans.TransactionComment = nTValue.ToString("N2") & " - " & nOldTrans.ToString("N2") & " (aus früheren Berechnungen)"

                If oCalcItem.KumulativBuchenNurZuwaechse = True AndAlso nOldTrans > nTValue Then
                    'nur Zuwächse, es würde also ein Storno gebucht
                    'keine Buchung
                    oParentTrans.TransactionComment &= vbNewLine + "keine Buchung, nur Zuwächse werden gebucht"
                    oParentTrans.TransactionValue = 0
                Else
                    oParentTrans.TransactionValue = nTValue - nOldTrans
                End If
            Else
                'nicht kumulativ buchen
                oParentTrans.TransactionValue = nTValue
            End If

            ' Owner and fund both come from the calc item's owner. The currency is this value
            ' type's Waehrung, used as it is with no conversion, unlike BookValue.
            oParentTrans.Owner = oCalcItem.Owner
            oParentTrans.TransactionCurrency = Waehrung

            oParentTrans.TransactionFonds = oCalcItem.Owner
            oParentTrans.TransactionSet = oCalcItem.TransaktionsID

            oParentTrans.TransactionText = oRule.TransactionText
            oParentTrans.VAT = oRule.VAT
            'Anlass übertragen
            oParentTrans.Reason = oCalcItem.Anlass

            ' An empty text skips the script. Otherwise the text is first passed through
            ' ParseXText, and the script output, converted by MakeText and trimmed, replaces the
            ' text.
            If IsNotEmpty(oParentTrans.TransactionText) Then
                Dim oVBA As New clVBA(DataBlock, "clFondsValueType.CalcTransactions")
                Dim oScript As New clSingleLineScript(oVBA, ParseXText(oParentTrans.TransactionText), "", "eAgentur.mdBaseScripts.BaseScript")
                Dim oFonds As clFonds = Nothing
                Dim oAddress As clAddress = Nothing

                oParentTrans.TransactionText = Trim(MakeText(oScript.Execute(DataBlock,
                    Function(field As String) As Object
                        ' The field resolver maps a script field name to a field ID through the
                        ' global field map. The ID's table then picks the source object; a name
                        ' that is not found falls to the Case Else branch.
                        Dim oEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.FieldLookup(field)
                        If oEntry IsNot Nothing Then
                            field = oEntry.FieldID
                        End If

                        Select Case If(oEntry IsNot Nothing, oEntry.Table.TableID, "")
                            Case "6I"
                                Return oCalcItem.GetField(field, Nothing)
                            Case "6H"
                                Return oCalcRun.GetField(field, Nothing)
                            Case "G1"
                                Return Me.GetField(field, Nothing)
                            Case "21"
                                ' The fund is created on first use and then reused for later
                                ' fields of the same rule. It is loaded by the rule's Owner, not
                                ' the calc item's.
                                If oFonds Is Nothing Then
                                    oFonds = New clFonds(DataBlock, oRule.Owner)
                                End If
                                Return oFonds.GetField(field, Nothing)
                            Case "B0"
                                If oAddress Is Nothing Then
                                    oAddress = New clAddress(DataBlock, oCalcItem.AddressID)
                                End If
                                Return oAddress.GetField(field, Nothing)
                            Case Else
                                ' Unknown fields do not raise an error; the text "unbekanntes
                                ' Feld" followed by the field name appears in the transaction
                                ' text.
                                Return "unbekanntes Feld " & field
                        End Select
                    End Function)))
            End If

            aData.Add(oParentTrans)
        Next

        Return aData
    End Function

    ''' <summary>
    ''' Sums the earlier bookings for one rule's account pair. It counts rows in the given calc
    ''' profile for the value's owner and contract number whose transaction number is below the
    ''' value's transaction.
    ''' </summary>
    Public Function GetPreviousValue(ByVal oRule As clFondsTransactionRule, ByVal oValue As clFondsValue, ByVal oCalcItem As clFondsCalcItem, ByVal oCalcRun As clFondsCalcRun) As Decimal
        'Ermittle Vorbuchungen in diesem Calcprofil
        Dim strQuery As String = "SELECT SUM(BD_BuchungsSumme) FROM Fonds_BD_Buchungsdaten INNER JOIN Fonds_TR_Transactions ON TR_Transaction = BD_Transaction AND TR_Owner = BD_Owner WHERE TR_CalcProfile = '{0}' AND TR_Owner = '{1}' AND BD_VertragsNr = '{2}' AND BD_Transaction < {3} AND BD_Buchungsschluessel = {4} AND BD_Gegenkonto = {5}"


        ' A value without a transaction number falls back to Integer.MaxValue, so every earlier
        ' transaction of that profile, owner and contract is counted.
        Dim nTrans As Integer = Integer.MaxValue
        If oValue.Transaction.HasValue Then
            nTrans = oValue.Transaction
        End If

        ' String values are wrapped in quotes, with each single quote doubled so a value like a'b
        ' becomes a''b. The transaction number and both accounts are inserted without quotes.
        strQuery = String.Format(strQuery, Replace(oCalcRun.CalcProfile, "'", "''"), Replace(oValue.Owner, "'", "''"), Replace(oValue.VertragsNr, "'", "''"), nTrans, oRule.Account, oRule.ContraAccount)

        Return DataBlock.DataEngine.GetDecFromQuery(strQuery, False, Nothing)
    End Function

    ''' <summary>
    ''' Works like GetPreviousValue but with no contract filter, summing every earlier booking of
    ''' the owner. The calc item's owner and TransaktionsID set the limits.
    ''' </summary>
    Public Function GetAggregatedPreviousValue(ByVal oRule As clFondsTransactionRule, ByVal oCalcItem As clFondsCalcItem, ByVal oCalcRun As clFondsCalcRun) As Decimal
        'Ermittle (aggregierte) Vorbuchungen in diesem Calcprofil
        Dim strQuery As String = "SELECT SUM(BD_BuchungsSumme) FROM Fonds_BD_Buchungsdaten INNER JOIN Fonds_TR_Transactions ON TR_Transaction = BD_Transaction AND TR_Owner = BD_Owner WHERE TR_CalcProfile = '{0}' AND TR_Owner = '{1}' AND BD_Transaction < {2} AND BD_Buchungsschluessel = {3} AND BD_Gegenkonto = {4}"


        ' Without a TransaktionsID the limit is Integer.MaxValue, so all matching transactions are
        ' counted.
        Dim nTrans As Integer = Integer.MaxValue
        If oCalcItem.TransaktionsID.HasValue Then
            nTrans = oCalcItem.TransaktionsID
        End If

        strQuery = String.Format(strQuery, Replace(oCalcRun.CalcProfile, "'", "''"), Replace(oCalcItem.Owner, "'", "''"), nTrans, oRule.Account, oRule.ContraAccount)

        Return DataBlock.DataEngine.GetDecFromQuery(strQuery, False, Nothing)
    End Function


    ''' <summary>
    ''' Builds one transaction for each non-aggregated rule. Without a calc item the value's own
    ''' booking date is used, and the full rounded amount is booked with no cumulative logic. Each
    ''' transaction is also written into its row, with a user ID added if that field is empty.
    ''' </summary>
    Public Function BookValue(ByVal oValue As clFondsValue, Optional oCalcItem As clFondsCalcItem = Nothing, Optional ByVal oCalcRun As clFondsCalcRun = Nothing) As IEnumerable(Of clFondsTransaction)
        Dim aData As New List(Of clFondsTransaction)

        For Each oRule As clFondsTransactionRule In BookingRules
            With oRule
                If .Aggregated Then
                    'Aggregierte Regeln in Objekt clFondsVVAggregate
                    Continue For
                End If

                ' The fund is taken from the calc item when it returns one; otherwise it is loaded
                ' by the value's owner. It is resolved again for every rule.
                Dim oFonds As clFonds = Nothing
                If oCalcItem IsNot Nothing Then
                    oFonds = oCalcItem.GetFonds()
                End If

                If oFonds Is Nothing Then
                    oFonds = New clFonds(DataBlock, oValue.Owner)
                End If

                Dim oTrans As New clFondsTransaction(DataBlock)
                If Not oCalcItem Is Nothing Then
                    oTrans.DocumentDate = oCalcItem.Buchungsdatum
                    oTrans.TransactionDate = oCalcItem.Buchungsdatum
                Else
                    oTrans.DocumentDate = oValue.BuchungsDatum
                    oTrans.TransactionDate = oValue.BuchungsDatum
                End If

                oTrans.TransactionContraAccount = .ContraAccount
                oTrans.TransactionType = .Account

                ' The amount is the value's BuchungsSumme times the rule multiplier, rounded to
                ' two decimals. The same multiplier rule applies as in the aggregated path.
                Dim nTValue As Decimal = RoundKfmDec(.Multiplikator * oValue.BuchungsSumme, 2)

                Dim bForeignCurrency As Boolean
                ' A currency counts as foreign only when Waehrung is set and differs from the fund
                ' mandator's currency. An empty Waehrung means the amount is already in fund
                ' currency.
                bForeignCurrency = IsNotEmpty(Waehrung) AndAlso Waehrung <> oFonds.AccountingMandator.Currency

                Dim nOldTrans As Decimal = 0

                If Not oCalcItem Is Nothing Then
                    ' Cumulative mode is refused for foreign-currency value types, because earlier
                    ' bookings are summed in fund currency.
                    If oCalcItem.KumulativBuchen OrElse oCalcItem.KumulativBuchenNurZuwaechse Then
                        'Bei Fremdwährung kumulativ buchen ist nicht erlaubt
                        If bForeignCurrency Then
                            Throw New MimevelException(_TF("Die Einbuchung kann nicht durchgeführt werden. Der Modus ""kumulativ buchen"" ist nur in Fondswährung möglich. Fondswährung {0}, Buchungswährung {1}", oCalcItem.GetFonds.AccountingMandator.Currency, Waehrung))
                        End If

                        'Kumulativ buchen
                        'Value.PreviousValues enthält rekursiv aus dem letzten jeweils vorhergehenden calcProfile die jeweils letzten Buchungen.
                        'bei der Erstbuchung ist PreviousValues leer. Dann werden die Vorbuchungen aus der BD geholt
                        Dim nPrevValue As Decimal = 0

                        ' PreviousValues is keyed by value and then by rule identifier. If the
                        ' dictionary exists but has no entry for this value or rule, the earlier
                        ' sum stays 0 and the database is not queried. The database is used only
                        ' when PreviousValues is Nothing.
                        If oCalcItem.PreviousValues IsNot Nothing Then
                            'rekursiv aus dem letzten jeweils vorhergehenden calcProfile die jeweils letzten Buchungen.
                            If oCalcItem.PreviousValues.ContainsKey(oValue) Then
                                Dim oTransDic As Dictionary(Of clRowIdentifier, Decimal) = oCalcItem.PreviousValues(oValue)
                                If oTransDic.ContainsKey(oRule.Identifier) Then
                                    'Wert gefunden
                                    nPrevValue = oTransDic(oRule.Identifier)
                                End If
                            End If
                        Else
                            'Im Calculation Run gibt es keine Buchungen eines Valueobjektes
                            'aus früheren Ausführungen. Dann Vorbuchungen aus der Datenbank holen
                            nPrevValue = GetPreviousValue(oRule, oValue, oCalcItem, oCalcRun)
                        End If

                        oTrans.TransactionComment = nTValue.ToString("N2") & " - " & nPrevValue.ToString("N2") & " (aus früheren Berechnungen)"
                        ' From here on nOldTrans holds the amount to book. Example: target 500 and
                        ' earlier 300 give 200. With earlier 600 the amount is -100, or 0 plus a
                        ' note when only growth may be booked.
                        If oCalcItem.KumulativBuchenNurZuwaechse = True AndAlso nPrevValue > nTValue Then
                            'nur Zuwächse, es würde also ein Storno gebucht
                            'keine Buchung
                            oTrans.TransactionComment &= vbNewLine + "keine Buchung, nur Zuwächse werden gebucht"
                            nOldTrans = 0
                        Else
                            nOldTrans = nTValue - nPrevValue
                        End If
                    Else
                        'nicht kumulativ buchen
                        nOldTrans = nTValue

                    End If
                Else
                    'CalcItem existiert nicht
                    'Wert buchen
                    nOldTrans = nTValue
                End If


                ' Owner and currency come from the fund, so the booked value is always in the fund
                ' mandator's currency.
                oTrans.Owner = oFonds.Owner
                oTrans.TransactionCurrency = oFonds.AccountingMandator.Currency

                'existiert eine ExchangeRateManager im CalcItem so wird dieser verwendet
                Dim oMGR As clExchangeRateManager = Nothing
                ' The rate source defaults to the mandator's source, and a non-empty source on the
                ' calc item overrides it. The calc item's exchange rate manager is reused when
                ' present; otherwise a new manager is created.
                Dim strRateSource As String = oFonds.AccountingMandator.ExchangeRateSource
                If oCalcItem IsNot Nothing Then
                    oMGR = oCalcItem.ExchangeRateManager

                    If IsNotEmpty(oCalcItem.ExchangeRateSource) Then
                        strRateSource = oCalcItem.ExchangeRateSource
                    End If

                End If

                If oMGR Is Nothing Then
                    oMGR = New clExchangeRateManager(DataBlock, Nothing)
                End If

                ' For a foreign currency the amount is converted into fund currency at the rate
                ' for the value's booking date and rounded to two decimals. The unconverted
                ' amount, the rate, the date the rate is valid for and the source are kept in the
                ' foreign fields.
                If bForeignCurrency Then
                    'User hat Fremdwährung eingetragen
                    Dim oExchangeRate As clExchangeRate = oMGR.GetRate(oValue.BuchungsDatum, strRateSource, Waehrung, oFonds.AccountingMandator.Currency)
                    oTrans.TransactionValue = MakeDecimal(RoundKfm(oExchangeRate.Convert(nOldTrans, oFonds.AccountingMandator.Currency), 2), Nothing)
                    oTrans.ForeignCurrency = Waehrung
                    oTrans.ForeignTrade = oExchangeRate.DateValid

                    oTrans.ForeignRate = oExchangeRate.Rate
                    oTrans.ForeignValue = nOldTrans
                    oTrans.IsForeignValue = True
                    oTrans.ForeignSource = strRateSource
                Else
                    oTrans.TransactionValue = nOldTrans
                    ' Without a foreign currency the amount is booked as it is. If the rule asks
                    ' for it, the home-currency equivalent is added to the foreign fields. The
                    ' home currency is set even when no rate is found; in that case the value,
                    ' rate and source stay unset.
                    If oRule.FCFill Then
                        'Foreigncurrency abfüllen

                        oTrans.ForeignCurrency = oFonds.AccountingMandator.HomeCurrency

                        If IsNotEmpty(oTrans.ForeignCurrency) Then
                            Dim oExchangeRate As clExchangeRate = Nothing

                            oExchangeRate = oMGR.GetRate(oValue.BuchungsDatum, strRateSource, oFonds.AccountingMandator.Currency, oTrans.ForeignCurrency)
                            If oExchangeRate IsNot Nothing Then
                                oTrans.ForeignValue = MakeDecimal(RoundKfm(oExchangeRate.Convert(nOldTrans, oTrans.ForeignCurrency), 2), Nothing)
                                oTrans.ForeignTrade = oExchangeRate.DateValid
                                oTrans.ForeignRate = oExchangeRate.Rate
                                oTrans.ForeignSource = strRateSource
                            End If
                        End If

                    End If

                End If


                ' The transaction's fund is the calc item's owner when a calc item exists,
                ' otherwise the owner of the fund resolved above.
                If oCalcItem IsNot Nothing Then
                    oTrans.TransactionFonds = oCalcItem.Owner
                Else
                    oTrans.TransactionFonds = oFonds.Owner
                End If

                ' Contract, holding, address and value ID tie the transaction back to the value.
                ' AddressID is Nothing when the value has no address.
                oTrans.TransactionSet = oValue.Transaction

                oTrans.TransactionText = .TransactionText
                oTrans.VAT = .VAT
                oTrans.VertragsNr = oValue.VertragsNr
                oTrans.BeteiligungsNr = oValue.BeteiligungsNr

                oTrans.AddressID = oValue.Address?.Key

                oTrans.ValueID = oValue.Key
                'Anlass übertragen
                oTrans.Reason = oValue.Anlass

                If IsNotEmpty(oTrans.TransactionText) Then
                    ' The script is taken from the raw text without ParseXText, unlike the
                    ' aggregated path. A field from the calc item or calc run yields an empty
                    ' string when that object is missing. Contract, holding, customer and address
                    ' are loaded once and shared across fields. The customer is reached through
                    ' the contract, and the address through the customer.
                    Dim oScript As clSingleLineScript = clSingleLineScript.GetScript(DataBlock, oTrans.TransactionText, "clFondsValueType.CalcTransactions")
                    Dim oContract As clContract = Nothing
                    Dim oHolding As clHolding = Nothing
                    Dim oCustomer As clCustomer = Nothing
                    Dim oAddress As clAddress = Nothing

                    oTrans.TransactionText = Trim(MakeText(oScript.Execute(DataBlock,
                        Function(field As String) As Object
                            Dim oEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.FieldLookup(field)
                            If oEntry IsNot Nothing Then
                                field = oEntry.FieldID
                            End If

                            Select Case If(oEntry IsNot Nothing, oEntry.Table.TableID, "")
                                Case "6I"
                                    If oCalcItem Is Nothing Then
                                        Return ""
                                    End If
                                    Return oCalcItem.GetField(field, Nothing)
                                Case "6H"
                                    If oCalcRun Is Nothing Then
                                        Return ""
                                    End If
                                    Return oCalcRun.GetField(field, Nothing)
                                Case "G0"
                                    Return oValue.GetField(field, Nothing)
                                Case "G1"
                                    Return Me.GetField(field, Nothing)
                                Case "21"
                                    If oFonds Is Nothing Then
                                        oFonds = New clFonds(DataBlock, oRule.Owner)
                                    End If
                                    Return oFonds.GetField(field, Nothing)
                                Case "20"
                                    If oContract Is Nothing Then
                                        oContract = New clContract(DataBlock, oValue.VertragsNr, oValue.Owner)
                                    End If
                                    Return oContract.GetField(field, Nothing)
                                Case "80"
                                    If oHolding Is Nothing Then
                                        oHolding = New clHolding(DataBlock, oValue.BeteiligungsNr, oValue.Owner)
                                    End If
                                    Return oHolding.GetField(field, Nothing)
                                Case "10"
                                    If oContract Is Nothing Then
                                        oContract = New clContract(DataBlock, oValue.VertragsNr, oValue.Owner)
                                    End If
                                    If oCustomer Is Nothing Then
                                        oCustomer = New clCustomer(DataBlock, oContract.KundenNr)
                                    End If
                                    Return oCustomer.GetField(field, Nothing)
                                Case "B0"
                                    If oContract Is Nothing Then
                                        oContract = New clContract(DataBlock, oValue.VertragsNr, oValue.Owner)
                                    End If
                                    If oCustomer Is Nothing Then
                                        oCustomer = New clCustomer(DataBlock, oContract.KundenNr)
                                    End If
                                    If oAddress Is Nothing Then
                                        oAddress = New clAddress(DataBlock, oCustomer)
                                    End If
                                    Return oAddress.GetField(field, Nothing)
                                Case Else
                                    Return "unbekanntes Feld " & field
                            End Select
                        End Function)))
                End If

                ' The property values are written into the row first, so the check below looks at
                ' the filled row data.
                oTrans.FillRowFromProperties()

                '50624 BenutzerID(60724) ist leer
                If oTrans.FieldIsEmpty("60724", Nothing) Then
                    ' Only an empty user ID field gets the current user from Settings.UID; an
                    ' existing value is kept.
                    oTrans.SetField(New clRowData.clFieldData("60724", Settings.UID))
                End If

                aData.Add(oTrans)
            End With

        Next


        Return aData
    End Function


End Class
