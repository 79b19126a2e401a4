' Maps rows of tables "60" and "63" onto typed objects built on clRowObjectsBase, whose properties
' are bound to field IDs through attributes. clFondsCosts exposes cost fields and a bank-account
' view that is created on first use. clFondsTransaction holds booking fields and fills in a
' default reason. It also derives its text from a lookup when its type is set, rounds its value to
' Precision, and offers saldo, contract and payment-plan lookups. clFondsTransactionCollection
' loads every mapped field of table "60" through the data engine into a bindable list of
' clFondsTransaction_new items and sums their values.
Imports eAgentur.Fields
Imports eAgentur.mdCurrency
Imports mimevel.common
Imports mimevel.common.Exceptions

Public Class clFondsCosts
    Inherits clRowObjectsBase

    ''' <summary>
    ''' The table key must match the prefix of the field IDs below, since every attribute here
    ''' starts with "63".
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "63"
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)

    End Sub

    <FieldID("63001")>
    Public Property CostType As Integer
    <FieldID("63002")>
    Public Property CostText
    <FieldID("63003")>
    Public Property CostVAT As Boolean
    <FieldID("63004")>
    Public Property CostValue As Double
    <FieldID("63005")>
    Public Property CostUnit As String
    <FieldIDs("63999", "63621")>
    Public Property ProductName As String
    <FieldID("63690")>
    Public Property ReportID As String

    Private moBankAccount As clBankAccountLight
    Public ReadOnly Property BankAccount As clBankAccountLight
        Get
            ' The view is created on the first read, receives this row object and is reused on
            ' every later read.
            If moBankAccount Is Nothing Then moBankAccount = New clBankAccountLight(Me)
            Return moBankAccount
        End Get
    End Property

End Class

Public Class clFondsTransaction
    Inherits clRowObjectsBase

    Public Sub New()

    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "60"
        End Get
    End Property


    ''' <summary>
    ''' Precision is reset to 2 here, so a value assigned before defaults are applied may have used
    ''' a different precision. Reason is only filled when it is still empty.
    ''' </summary>
    Public Overrides Sub SetDefaults()
        Precision = 2
        If String.IsNullOrEmpty(Me.Reason) Then
            Me.Reason = Settings.DBProps.StandardBookingReason
        End If
    End Sub

    <FieldID("60000")>
    Public Property TransactionID As String
    <FieldID("60620")>
    Public Property VertragsNr As String
    <FieldID("60680")>
    Public Property BeteiligungsNr As String
    <FieldID("60008")>
    Public Property TransactionContraAccount As Integer
    <FieldID("60003")>
    Public Property TransactionText As String
    <FieldID("60005")>
    Public Property TransactionDate
    <FieldID("60800")>
    Public Property DocumentDate
    <FieldID("60006")>
    Public Property TransactionSet
    <FieldID("60664")>
    Public Property TransactionCurrency As String
    <FieldIDs("60999", "60007")>
    Public Property TransactionFonds As String
    <FieldID("60668")>
    Public Property TransactionSollBuchung As String
    <FieldID("60665")>
    Public Property SollBuchungsID As String
    <FieldID("60805")>
    Public Property TransactionProvision
    <FieldID("60806")>
    Public Property TransactionComment As String
    <FieldID("60808")>
    Public Property DocumentNo As String

    <FieldID("60807")>
    Public Property VAT
    <FieldID("606G0")>
    Public Property ValueID As String
    <FieldID("6066M")>
    Public Property OposID As String
    <FieldID("60814")>
    Public Property TransferFlag As String
    <FieldID("606B0")>
    Public Property AddressID As String
    <FieldID("60364")>
    Public Property ForeignCurrency As String
    <FieldID("60811")>
    Public Property ForeignValue As Decimal?
    <FieldID("60812")>
    Public Property ForeignRate As Decimal?
    <FieldID("60813")>
    Public Property ForeignTrade As Date?
    <FieldID("60815")>
    Public Property IsForeignValue As Boolean

    <FieldID("60818")>
    Public Property ForeignSource As String
    <FieldID("60810")>
    Public Property ParentID As String
    <FieldID("6066W")>
    Public Property TargetID As String
    <FieldID("6076W")>
    Public Property TargetOwner As String

    Private mReason As String

    <FieldID("60816")>
    Public Property Reason As String
        Get
            Return mReason
        End Get
        Set(ByVal value As String)
            ' Null or empty assignments are silently ignored, so Reason cannot be cleared through
            ' this setter. An empty StandardBookingReason in SetDefaults therefore leaves Reason
            ' unchanged.
            If Not String.IsNullOrEmpty(value) Then mReason = value
        End Set
    End Property


    ' Property Precision
    '
    '   precision is used to know how many numbers behind the . should be in Value
    ' --
    Private _Precision As Integer = 2


    ''' <summary>
    ''' Read by the TransactionValue setter at assignment time. Changing it later does not re-round
    ''' a value already stored, so set Precision before TransactionValue.
    ''' </summary>
    Public Property Precision As Integer
        Get
            Return _Precision
        End Get
        Set(ByVal value As Integer)
            _Precision = value
        End Set
    End Property

    ' Property TransactionType
    '
    ' --
    <FieldID("60661")>
    Public Property TransactionType As Integer
        Get
            Return m_TransactionType
        End Get
        Set(ByVal Value As Integer)
            ' Storing the type comes first; the text derivation below is only a side effect.
            Dim cList As New Collection
            m_TransactionType = Value
            ' The text is derived only if none exists yet and a fund is set. TransactionFonds must
            ' therefore be assigned before TransactionType for this to run, and an existing text
            ' is never overwritten.
            If String.IsNullOrEmpty(TransactionText) AndAlso mdTools.IsNotEmpty(TransactionFonds) Then
                cList.Add(New Object() {"61000", CStr(Value)})
                cList.Add(New Object() {"61999", MakeText(TransactionFonds)})
                ' Asks GetDom for field 61001 under the conditions 61000 = the new type and 61999
                ' = the fund, taking the first match. The fallback argument is an empty string.
                TransactionText = MakeText(DataBlock.GetDom("61001", enDOMFunction.DOMFirst, cList, ""))
            End If
        End Set
    End Property
    Private m_TransactionType As Integer
    <FieldID("60004")>
    Public Property TransactionValue As Decimal
        Get
            ' An unset value reads as 0, while the nullable backing field still tells "never set"
            ' apart from an explicit zero.
            If Not m_TransactionValue.HasValue Then Return 0
            Return m_TransactionValue.Value
        End Get
        Set(ByVal Value As Decimal)
            ' Rounded with mdTools.RoundKfm at the current Precision. For example, with Precision
            ' 2, an input of 12.3456 is stored with two decimals.
            m_TransactionValue = mdTools.RoundKfm(Value, Precision)
        End Set
    End Property
    Private m_TransactionValue As Decimal?


    ''' <summary>
    ''' Converts the enum to its integer value and delegates to the Integer overload.
    ''' </summary>
    Public Function GetSaldo(ByVal lType As clContract.enSaldoArt) As Decimal
        Return GetSaldo(CInt(lType))
    End Function

    Public Function GetSaldo(ByVal lType As Integer) As Decimal
        ' A new clSaldo is built on each call from this row's DataBlock and Owner, then evaluated
        ' against this transaction.
        With New clSaldo(DataBlock, lType, Me.Owner)
            Return .GetSaldo(Me)
        End With
    End Function

    <Obsolete("Bitte .Save(IEnumerable) oder .Save() benutzen")>
    Public Overloads Function Save(ByVal bAddNew As Boolean, Optional ByVal additional As IEnumerable = Nothing) As clRowIdentifier
        ' Guards the mode: bAddNew True requires a row still in enPreparedForAdding, otherwise an
        ' exception is thrown.
        If Me.Row.Status <> clRowData.enRowStatus.enPreparedForAdding AndAlso bAddNew Then
            'kann´s später auch nur noch updaten...
            Throw New MimevelException("clFondsTransaction.Save(bAddnew=true) auf einer schon gespeicherten Zeile")
        End If
        ' bAddNew False requires a row status of 0; any other status throws before anything is
        ' saved.
        If Me.Row.Status <> 0 AndAlso Not bAddNew Then
            'hier kann nicht updated werden...
            Throw New MimevelException("clFondsTransaction.Save(bAddnew=false) auf einer noch nicht existenten Zeile")
        End If

        ' After the checks pass, the actual work is delegated to the newer Save overload, and the
        ' row identifier is returned.
        Save(additional)

        Return Identifier
    End Function

    Public Function GetContract(ByVal DataBlock As clDataBlock) As clContract
        ' Uses the DataBlock passed in, not this row's own DataBlock, and keys the contract by
        ' VertragsNr and Owner.
        Return New clContract(DataBlock, VertragsNr, Owner)
    End Function

    Public Function GetPaymentPlanValue(ByVal oDataBlock As clDataBlock) As clPaymentPlanValue
        ' Looks for the first row whose 6R660 equals this row's Key and whose 6R999 equals its
        ' Owner. Returns Nothing when there is no match.
        With New clSQLQueryNew(xtbl.ZT.Table)
            .Where.AddSimplePart("6R660", Key)
            .Where.AddSimplePart("6R999", Owner)
            Dim oro = .GetFirstRowData(oDataBlock)
            If oro IsNot Nothing Then
                Return New clPaymentPlanValue(oDataBlock, oro)
            End If
            Return Nothing
        End With
    End Function

End Class

Public Class clFondsTransactionCollection
    Inherits clBindingListView(Of clFondsTransaction_new)

    ''' <summary>
    ''' Kept for later Fill calls and for constructing each item. The one-argument constructor
    ''' leaves the list empty until Fill is called.
    ''' </summary>
    Dim Datablock As clDataBlock

    Public Sub New(ByVal oDatablock As clDataBlock, ByVal oFilter As clSQLQueryNew.clFilter, ByVal oSort As clSQLQueryNew.clSortList)
        Datablock = oDatablock
        Fill(oFilter, oSort)
    End Sub

    Public Sub New(ByVal oDatablock As clDataBlock)
        Datablock = oDatablock
    End Sub


    ''' <summary>
    ''' lMaxRecords defaults to -1 and is passed unchanged to the data engine.
    ''' </summary>
    Public Sub Fill(ByVal oFilter As clSQLQueryNew.clFilter, ByVal oSort As clSQLQueryNew.clSortList, Optional ByVal lMaxRecords As Integer = -1)
        Dim oListData As clDataEngine.clGetListData = GetListData(oFilter, oSort, lMaxRecords)


        ' Change notifications are suppressed while the list is cleared and refilled row by row,
        ' then switched back on afterwards.
        RaiseListChangedEvents = False
        Clear()
        For Each oRow As clRowData In oListData.Rows
            Add(New clFondsTransaction_new(Datablock, oRow))
        Next
        RaiseListChangedEvents = True
    End Sub

    Private Function GetListData(ByVal oFilter As clSQLQueryNew.clFilter, ByVal oSort As clSQLQueryNew.clSortList, ByVal lMaxRecords As Integer) As clDataEngine.clGetListData
        ' Requests every field mapped for table "60"; the record count returned through lCount is
        ' discarded.
        Dim tmFT As mdFieldmap.TableMap.Entry = Datablock.TableMap("60")
        Dim lFields As New clSQLQueryNew.clFieldList()
        lFields.AddRange(tmFT.Fields)
        Dim lCount As Integer
        Dim oList As clDataEngine.clGetListData = Datablock.GetDataEngine().GetListNew(tmFT, Nothing, lFields, Nothing, oFilter, oSort, lMaxRecords, lCount, False)
        Return oList
    End Function


    Public ReadOnly Property TotalValue As Decimal
        Get
            Dim sum As Decimal = 0
            ' Items without a Value are skipped. For example, values 10, Nothing and 2.5 give a
            ' total of 12.5.
            For Each ft In Me
                If (ft.Value.HasValue) Then sum += MakeDecimal(ft.Value.Value, Nothing)
            Next
            Return sum
        End Get
    End Property

End Class
