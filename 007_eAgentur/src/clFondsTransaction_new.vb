' Represents one booking row of table 60, mapping each property to a field ID through attributes,
' while FondsID reads and writes the inherited Owner that scopes all lookups. Value is kept
' non-null and rounded to Precision, and Reason ignores empty input. JournalTransaction and
' ExportTransaction each stamp a date and user once and then save. CloneSpecial uses SetProperties
' to build reversal or new-booking copies that stay linked to the source. AccountType and
' ContraAccountType are cached per account number and feed GetExportAccount, which resolves
' literal, bracketed-field or formula export accounts through GetAdditionalField.
Imports mimevel.common

''' <summary>
''' Kassenbuh Tabelle 60 Transaktionen mit Buchungstypen
''' </summary>
Public Class clFondsTransaction_new
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Decimal places used by the Value setter; SetDefaults sets it to 2, and until then it holds
    ''' the Integer default 0, so a Value assigned earlier is rounded with 0 places.
    ''' </summary>
    Public Precision As Integer

#Region "Props"

    <FieldID("60930")> Public Property Bezeichner As String
    <FieldID("60620")> Public Property VertragsNr As String
    <FieldID("60680")> Public Property BeteiligungsNr As String

    ''' <summary>
    ''' Kontonr des Kontos, über das die Buchung läuft
    ''' </summary>
    <FieldID("60661")> Public Property Account As Integer?
    ''' <summary>
    ''' Gegenkonto, auf das die Buchung läuft
    ''' "60008"
    ''' </summary>
    <FieldID("60008")> Public Property ContraAccount As Integer?
    ''' <summary>
    ''' Erklärung der Buchung
    ''' "60003"
    ''' </summary>
    <FieldID("60003")> Public Property Description As String
    <FieldID("60005")> Public Property ValutaDate As Date?
    ''' <summary>
    ''' Ergebnis des Kontoblatts, welches die Buchung angelegt hat
    ''' </summary>
    <FieldID("60006")> Public Property Transaction As Integer?
    <FieldID("60664")> Public Property Currency As String

    ''' <summary>
    ''' eindeutige ID der Soll Buchung aus dem Kontoblatt
    ''' </summary>
    <FieldID("60668")> Public Property ImportbuchungsID As String

    ''' <summary>
    ''' Provisionssumme (i.d.R. aus Soll-Konto wg. 19%MwSt.)
    ''' </summary>
    <FieldID("60805")> Public Property Provision As Double?

    ''' <summary>
    ''' Buchungskommentar
    ''' </summary>
    <FieldID("60806")> Public Property Comment As String

    ''' <summary>
    ''' Steuer Buchungsfläche
    ''' </summary>
    <FieldID("60807")> Public Property VAT As Integer?

    <FieldID("60800")> Public Property DocumentDate As Date?
    <FieldID("60801")> Public Property JournalDate As Date?
    <FieldID("60802")> Public Property JournalUser As String
    <FieldID("60803")> Public Property ExportDate As Date?
    <FieldID("60804")> Public Property ExportUser As String

    ''' <summary>
    ''' Backing store for Value; being a plain Decimal it can never hold Nothing.
    ''' </summary>
    Dim mValue As Decimal

    ''' <summary>
    ''' The getter always returns a value, so Value.HasValue is always True for callers, including
    ''' the check in GetExchangeRate.
    ''' </summary>
    <FieldID("60004")>
    Public Property Value As Decimal?
        Get
            Return CType(mValue, Decimal?)
        End Get
        Set(Value As Decimal?)
            ' Assigning Nothing stores 0 instead of clearing the amount; any other value passes
            ' through RoundKfmDec with the current Precision, e.g. 12.345 with Precision 2 is
            ' passed as (12.345, 2).
            If Not Value.HasValue Then
                mValue = 0
            Else
                mValue = mdTools.RoundKfmDec(Value.Value, Precision)
            End If
        End Set
    End Property

    ''' <summary>
    ''' No separate field backs this: reading or writing FondsID reads or writes Owner, so assigning
    ''' it also changes the owner used by every lookup below.
    ''' </summary>
    <FieldIDSetOnly("60007")>
    Public Property FondsID As String
        Get
            Return Owner
        End Get
        Set(Value As String)
            Owner = Value
        End Set
    End Property

    <FieldID("60809")> Public Property Index As Integer?
    <FieldID("60808")> Public Property DocumentNo As String
    <FieldID("60903")> Public Property CreatedDate As Date?
    <FieldID("60904")> Public Property CreatedUser As String

    <FieldID("60810")> Public Property ParentID As String

    <FieldID("60660")> Public Property SourceID As String

    ''' <summary>
    ''' Nummer der Originalbuchung
    ''' </summary>
    Public Function GetParentNumber() As Integer
        ' Without a parent link there is no original booking, so 0 is returned instead of
        ' querying.
        If String.IsNullOrEmpty(ParentID) = True Then
            Return 0
        End If
        ' Reads field 60809 (the Index property) of the first row whose 60000 equals ParentID and
        ' whose 60999 equals this Owner, with 0 as the fallback; ParentID is filled from the
        ' source Key by the negative reversal clone.
        Return MakeInt(DataBlock.GetDom("60809", enDOMFunction.DOMFirst _
                               , clDataEngine.WhereCollectionFactory({New String() {"60000", ParentID}, New String() {"60999", Owner}}), 0))
    End Function

    ''' <summary>
    ''' eindeutige ID der Soll Buchung aus dem Kontoblatt
    ''' </summary>
    <FieldID("60665")> Public Property SollBuchungsID As String
    ''' <summary>
    ''' eindeutige ID der allgemeinen Wert Buchung
    ''' </summary>
    <FieldID("606G0")> Public Property WertID As String

    <FieldID("60815")> Public Property IsForeignValue As Boolean

    <FieldID("60364")> Public Property ForeignCurrency As String
    <FieldID("60811")> Public Property ForeignValue As Decimal?
    <FieldID("60812")> Public Property ForeignRate As Decimal?
    <FieldID("60813")> Public Property ForeignTrade As Date?
    <FieldID("60818")> Public Property ForeignSource As String

    <FieldID("6066M")> Public Property OposID As String
    <FieldID("60814")> Public Property TransferFlag As String
    <FieldID("606B0")> Public Property AddressID As String

    ''' <summary>
    ''' Bank, über die die Storno Zahlung laufen soll
    ''' </summary>
    <FieldID("60724")> Public Property Vertrieb As String

    ''' <summary>
    ''' ID des Verbuchungsziels
    ''' </summary>
    <FieldID("6066W")> Public Property TargetID As String

    ''' <summary>
    ''' Owner des Verbuchungsziels
    ''' </summary>
    <FieldID("6076W")> Public Property TargetOwner As String

    ''' <summary>Gegenbuchung (Spiegelbuchung) zu einer anderen Buchung; wird nicht gespeichert.</summary>
    Public Property Gespiegelt As Boolean

    Dim mReason As String
    ''' <summary>
    ''' Reason is only overwritten by non-empty text, so once set it cannot be cleared through this
    ''' property.
    ''' </summary>
    <FieldID("60816")> Public Property Reason As String
        Get
            Return mReason
        End Get
        Set(Value As String)
            ' Null or empty assignments are silently dropped rather than stored.
            If Not String.IsNullOrEmpty(Value) Then
                mReason = Value
            End If
        End Set
    End Property


#End Region

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "60"
        End Get
    End Property

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Defaults
    ''' </summary>
    Public Overrides Sub SetDefaults()
        ' Precision must be set here before any Value is assigned, otherwise rounding uses 0
        ' places.
        Precision = 2
        ' The standard reason is only applied when no reason exists yet; if that setting is empty
        ' too, the Reason setter keeps the current value.
        If String.IsNullOrEmpty(Reason) = True Then
            Reason = Settings.DBProps.StandardBookingReason
        End If
    End Sub

    Public Overrides Sub Delete()
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' A booking counts as read-only as soon as a JournalDate is present, which JournalTransaction
    ''' sets.
    ''' </summary>
    Public ReadOnly Property IsReadonly As Boolean
        Get
            If JournalDate.HasValue Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Chooses how much SetProperties copies: the two reversal modes copy amount, text and booking
    ''' details, while the normal mode copies only the shared account and contract fields.
    ''' </summary>
    Enum enFondsTransactionCloneMode
        enCloneForNormalAddNew
        enCloneForStornoNegative
        enCloneForStornoPositive
    End Enum

    ''' <summary>
    ''' Copies the fields shared by every mode first; FondsID and Owner are the same storage, so
    ''' both assignments set the owner to the fonds' ProductName.
    ''' </summary>
    Protected Sub SetProperties(oSource As clFondsTransaction_new, lCloneMode As clFondsTransaction_new.enFondsTransactionCloneMode, oFonds As clFonds)
        Me.ContraAccount = oSource.ContraAccount
        Me.Account = oSource.Account
        Me.DocumentDate = oSource.DocumentDate
        Me.VertragsNr = oSource.VertragsNr
        Me.BeteiligungsNr = oSource.BeteiligungsNr
        Me.FondsID = oFonds.ProductName
        Me.Owner = oFonds.ProductName
        Me.VAT = oSource.VAT
        Me.Currency = oSource.Currency

        Select Case lCloneMode
            Case enFondsTransactionCloneMode.enCloneForStornoNegative
                ' Negates the source amount, e.g. 150.00 becomes -150.00, and links the copy to
                ' its original through ParentID so GetParentNumber can find it.
                Me.Value = -oSource.Value
                Me.Description = "Storno " + oSource.Description
                Me.ParentID = oSource.Key
            Case enFondsTransactionCloneMode.enCloneForStornoPositive
                ' The positive copy keeps the original sign and gets no ParentID.
                Me.Value = oSource.Value
                Me.Description = "Neubuchung " + oSource.Description
            Case enFondsTransactionCloneMode.enCloneForNormalAddNew
                ' Exit Sub leaves before Transaction, ValutaDate, DocumentNo, ImportbuchungsID and
                ' Provision are copied, so a normal new booking also starts without Value and
                ' Description.
                Exit Sub
        End Select
        Me.Transaction = oSource.Transaction
        Me.ValutaDate = oSource.ValutaDate
        Me.DocumentNo = oSource.DocumentNo
        Me.ImportbuchungsID = oSource.ImportbuchungsID
        Me.Provision = oSource.Provision
    End Sub

    ''' <summary>
    ''' Factory Funktion, erzeugt ein OPOS sofern noch nicht bestehend
    ''' </summary>
    Public Function GetOpos(oDataBlock As clDataBlock) As clOpos
        ' With no OposID yet, a new open item is created through clOpos.Factory using the type
        ' from GetOposType; otherwise the existing one is loaded by OposID and Owner.
        If String.IsNullOrEmpty(OposID) = True Then
            Return clOpos.Factory(oDataBlock, Me, GetOposType(DataBlock))
        End If
        Return New clOpos(oDataBlock, OposID, Owner)
    End Function

    ''' <summary>
    ''' Zahlungsplanwert zu Buchung liefern
    ''' </summary>
    Public Function GetPaymentPlanValue(oDataBlock As clDataBlock) As clPaymentPlanValue
        ' Looks up the payment plan value whose 6R660 equals this booking's Key and 6R999 equals
        ' its Owner; only the first matching row is used, and Nothing is returned when none
        ' matches.
        Dim mQuery As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
        mQuery.Where.AddSimplePart("6R660", Key)
        mQuery.Where.AddSimplePart("6R999", Owner)
        Dim rowData As clRowData = mQuery.GetFirstRowData(oDataBlock)
        If Not rowData Is Nothing Then
            Return New clPaymentPlanValue(oDataBlock, rowData)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opos Buchungstyp
    ''' </summary>
    Friend Function GetOposType(oDataBlock As clDataBlock) As clFondsTransactionType
        ' Types are keyed by account number; Account is tried first and ContraAccount only if that
        ' fails, e.g. Account 1200 missing but ContraAccount 8400 present yields the type for
        ' 8400. A missing account becomes -1, and the result is Nothing when neither key matches.
        Dim mTypes As Dictionary(Of Integer, clFondsTransactionType) = GetAccountingMandator(oDataBlock, Owner).GetTransactionTypes(True, clFondsTransactionType.enAccountingType.None)
        Dim mTransType As clFondsTransactionType = Nothing
        If Not mTypes.TryGetValue(Account.GetValueOrDefault(-1), mTransType) Then
            mTypes.TryGetValue(ContraAccount.GetValueOrDefault(-1), mTransType)
        End If
        Return mTransType
    End Function

    Friend Function GetOposCompensationType(oDataBlock As clDataBlock) As clFondsTransactionType
        ' Same Account-then-ContraAccount lookup as GetOposType, but over the compensation
        ' transaction types.
        Dim mTypes As Dictionary(Of Integer, clFondsTransactionType) = GetAccountingMandator(oDataBlock, Owner).GetOposCompensationTransactionTypes(clFondsTransactionType.enAccountingType.None)
        Dim mTransType As clFondsTransactionType = Nothing
        If Not mTypes.TryGetValue(Account.GetValueOrDefault(-1), mTransType) Then
            mTypes.TryGetValue(ContraAccount.GetValueOrDefault(-1), mTransType)
        End If
        Return mTransType
    End Function

    Public Sub JournalTransaction(oDatablock As clDataBlock)
        ' Journals with today's date and the next index that clFondsTransactionSet hands out for
        ' this Owner.
        Me.JournalTransaction(Today, clFondsTransactionSet.GetNextTransactionIndex(oDatablock, {Owner}))
    End Sub

    Public Sub JournalTransaction(dDate As Date, iIndex As Integer)
        ' Either a journal date or a journal user marks the booking as already journaled, so a
        ' second call throws instead of overwriting Index, date and user.
        If JournalDate.HasValue OrElse Not String.IsNullOrEmpty(JournalUser) Then
            Throw New Exceptions.MimevelException("Die Buchung wurde schon festgeschrieben!")
        End If
        Me.Index = iIndex
        Me.JournalDate = dDate
        Me.JournalUser = User.UserID
        ' Save runs immediately, so journaling is persisted as part of this call.
        Me.Save()
    End Sub

    Public Sub ExportTransaction(dDate As Date)
        ' Same one-time guard as journaling: an existing export date or user causes an exception.
        If ExportDate.HasValue OrElse Not String.IsNullOrEmpty(ExportUser) Then
            Throw New Exceptions.MimevelException("Diese Buchung wurde schon exportiert!")
        End If
        Me.ExportDate = dDate
        Me.ExportUser = User.UserID
        Me.Save()
    End Sub

    ''' <summary>
    ''' Cached type objects for AccountType and ContraAccountType, reused until their ID no longer
    ''' matches the current account number.
    ''' </summary>
    Dim mAccountType As clFondsTransactionType
    Dim mContraAccountType As clFondsTransactionType

    ''' <summary>
    ''' Builds an unsaved copy in the same DataBlock; the fonds is loaded from FondsID, that is from
    ''' Owner, and the caller must save the clone.
    ''' </summary>
    Public Overridable Function CloneSpecial(lMode As clFondsTransaction_new.enFondsTransactionCloneMode) As clFondsTransaction_new
        Dim oClone As New clFondsTransaction_new(DataBlock)
        oClone.SetProperties(Me, lMode, New clFonds(DataBlock, FondsID))
        Return oClone
    End Function

    Public Function GetContract() As clContract
        Return New clContract(DataBlock, VertragsNr, Owner)
    End Function

    Public Property AccountType As clFondsTransactionType
        Get
            ' A cached type is dropped when its ID differs from Account; if Account is Nothing the
            ' nullable comparison yields no value and the cache is kept.
            If Not mAccountType Is Nothing AndAlso mAccountType.ID <> Account Then
                mAccountType = Nothing
            End If
            If mAccountType Is Nothing Then
                ' Loads the type from the BT table using the account number as key and the
                ' booking's Owner.
                mAccountType = New clFondsTransactionType(DataBlock, New clRowIdentifier(Account.ToString(), Owner, xtbl.BT.Table))
            End If
            Return mAccountType
        End Get
        Set(Value As clFondsTransactionType)
            ' A type set here survives the next read only if its ID matches the current Account.
            mAccountType = Value
        End Set
    End Property

    Public Property ContraAccountType As clFondsTransactionType
        Get
            ' Same cache check as AccountType, against ContraAccount.
            If Not mContraAccountType Is Nothing AndAlso mContraAccountType.ID <> ContraAccount Then
                mContraAccountType = Nothing
            End If
            If mContraAccountType Is Nothing Then
                mContraAccountType = New clFondsTransactionType(DataBlock, New clRowIdentifier(ContraAccount.ToString(), Owner, xtbl.BT.Table))
            End If
            Return mContraAccountType
        End Get
        Set(Value As clFondsTransactionType)
            mContraAccountType = Value
        End Set
    End Property

    Public ReadOnly Property ExportAccount As String
        Get
            Return GetExportAccount(Me.AccountType)
        End Get
    End Property

    Public ReadOnly Property ExportContraAccount As String
        Get
            Return GetExportAccount(Me.ContraAccountType)
        End Get
    End Property

    ''' <summary>
    ''' Resolves an export account in four ways: no type gives Nothing, an empty setting is returned
    ''' unchanged, "[name]" returns that field's value, "=..." is evaluated by the type with
    ''' GetAdditionalField as field resolver, and anything else is returned literally.
    ''' </summary>
    Private Function GetExportAccount(type As clFondsTransactionType) As String
        If type Is Nothing Then
            Return Nothing
        ElseIf String.IsNullOrEmpty(type.ExportAccount) Then
            Return type.ExportAccount
        ElseIf type.ExportAccount.StartsWith("["c) AndAlso type.ExportAccount.EndsWith("]"c) Then
            ' Strips the brackets, e.g. "[Konto]" (length 7) gives Substring(1, 5) = "Konto".
            Dim fieldname As String = type.ExportAccount.Substring(1, type.ExportAccount.Length - 2)
            Return GetAdditionalField(type, fieldname)
        ElseIf type.ExportAccount.StartsWith("="c) Then
            Return type.GetExportAccount(Function(f As String) GetAdditionalField(type, f))
        Else
            Return type.ExportAccount
        End If
    End Function

    Public Function GetAdditionalField(type As clFondsTransactionType, strField As String) As String
        ' The field map entry's table decides where the value comes from: the type row (61), the
        ' contract (20), the fonds (21), the contract's tariff (29) or this booking (60).
        Dim mFieldMapEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.FieldLookup(strField)
        Select Case mFieldMapEntry.Table.TableID
            Case "61"
                Dim typeRow As clRowData = type.Row
                Return typeRow.FieldData(mFieldMapEntry, Nothing).ValueString
            Case "20"   ' Vertrag
                Dim vertrag As clContract = GetContract()
                ' Exit Select falls through to the final Return Nothing.
                If vertrag Is Nothing Then Exit Select
                Return MakeText(vertrag.GetField(mFieldMapEntry.FieldID, Nothing))
            Case "21"   ' Fonds
                Dim fonds As clFonds = mdSollTransactions.GetFonds(DataBlock, Owner)
                If fonds Is Nothing Then Exit Select
                Return MakeText(fonds.GetField(mFieldMapEntry.FieldID, Nothing))
            Case "29"   ' Tarif
                Dim vertrag As clContract = GetContract()
                If vertrag Is Nothing Then
                    Return Nothing
                End If
                ' The tariff row is found by the contract's Tarif and the contract's Owner in
                ' table 29; no matching row yields Nothing.
                Dim rowTarif As clRowData = DataBlock.QueryRow(New clRowIdentifier(vertrag.Tarif, vertrag.Owner, "29"), False)
                If rowTarif Is Nothing Then Exit Select
                Return rowTarif.FieldData(mFieldMapEntry.FieldID, Nothing).ValueString
            Case "60"   ' transaction
                ' Only calculated fields receive the DataBlock; stored fields are read from the
                ' row alone.
                If mFieldMapEntry.IsCalculatedField Then
                    Return Row.FieldData(mFieldMapEntry, DataBlock).ValueString
                Else
                    Return Row.FieldData(mFieldMapEntry, Nothing).ValueString
                End If
        End Select
        ' Reached for any other table ID and whenever a needed object or row is missing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert die Transaktionswährung als clExchangeRate
    ''' </summary>
    ''' <returns>Null, wenn keine Waehrung angegeben oder Kurs unsinnig</returns>
    Friend Function GetExchangeRate() As clExchangeRate
        ' Any exception while building the rate is swallowed and leads to Nothing.
        Try
            Dim oExchangeRate As New clExchangeRate
            oExchangeRate.Owner = Me.Owner
            oExchangeRate.Currency = Me.Currency
            oExchangeRate.ForeignCurrency = Me.ForeignCurrency
            oExchangeRate.Source = Me.ForeignSource
            If Me.ForeignTrade.HasValue Then oExchangeRate.DateValid = CDate(Me.ForeignTrade)
            ' A stored ForeignRate wins; otherwise the rate is derived as ForeignValue / Value
            ' rounded to 6 places, e.g. 110 / 100 = 1.1, and a zero Value is skipped to avoid
            ' division by zero.
            If Me.ForeignRate.HasValue Then
                oExchangeRate.Rate = CDec(Me.ForeignRate)
            Else
                If Me.ForeignValue.HasValue AndAlso Me.Value.HasValue AndAlso CDec(Me.Value) <> 0D Then
                    oExchangeRate.Rate = mdTools.RoundKfmDec(CDec(Me.ForeignValue) / CDec(Me.Value), 6)
                End If
            End If
            ' The rate is only returned with a non-empty currency and a positive rate; otherwise
            ' Nothing is returned.
            If IsNotEmpty(oExchangeRate.Currency) AndAlso oExchangeRate.Rate > 0D Then
                Return oExchangeRate
            End If
        Catch e As Exception
            SilentlyIgnoreException(e)
        End Try
        Return Nothing
    End Function

    Public Function GetAccountingTarget() As clAccountingTarget
        ' Without a TargetID there is no target; the row is looked up in the BZ table by TargetID
        ' alone, without TargetOwner.
        If mdTools.IsNotEmpty(TargetID) Then
            Return New clAccountingTarget(DataBlock, DataBlock.GetRow(New clRowIdentifier(TargetID, xtbl.BZ.Table), False, False))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' eine Verbuchungstext auf Datenbanktext reduzieren ('cause of VARCHAR(250))
    ''' </summary>
    Friend Shared Function FixTransactionText(strPrefix As String, _
                                                 strTransactionText As String, _
                                                 Optional strSuffix As String = "") As String
        ' Null parts are treated as empty so the length sum and concatenation below cannot fail.
        If strPrefix Is Nothing Then strPrefix = String.Empty
        If strTransactionText Is Nothing Then strTransactionText = String.Empty
        If strSuffix Is Nothing Then strSuffix = String.Empty

        Dim iLength As Integer = strPrefix.Length + strTransactionText.Length + strSuffix.Length
        ' Only the middle text is shortened, by exactly the excess: prefix 10, text 245 and suffix
        ' 5 give 260, so the text is cut by 10 to 235 and the result is 250 characters.
        If iLength > 250 Then
            Dim i = iLength - 250
            ' If the text is shorter than the excess, prefix and suffix alone are too long, e.g.
            ' 200 + 5 + 60 = 265 needs 15 characters but only 5 exist, so an ArgumentException is
            ' thrown.
            If strTransactionText.Length < i Then
                Throw New ArgumentException(String.Format("transactiontext {0} cannot be fixed. prefix {1} or suffix {2} are to long.", _
                                                          strTransactionText, strPrefix, strSuffix))
            Else
                strTransactionText = strTransactionText.Substring(0, strTransactionText.Length - i)
            End If
        End If

        Return strPrefix + strTransactionText + strSuffix
    End Function

End Class
