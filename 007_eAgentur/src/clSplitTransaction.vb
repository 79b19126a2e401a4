''' <summary>
''' Represents one checkable row of a split payment, with grid columns set by ColumnStyle and data
''' fields tagged by FieldID. A row is built either from an open item (clOposTransaction) or from a
''' target transaction (clSollTransaction); Factory turns one target transaction into a main row and
''' an optional agio row and lowers a running balance. The Summe, FremdSumme and FremdKurs setters
''' keep the two currency amounts in step through the rate. Bezeichner finds a DataBlock through the
''' first open frmImportAssign and uses it to build a caption for the linked record.
''' </summary>
<mdColumnStyle.OptIn()>
Public Class clSplitTransaction
    Implements mdColumnStyle.ICheckableRow
    Private _Aktiv As Boolean
    <mdColumnStyle.ColumnStyle("Aktiv", , 40)>
    Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked
        Get
            Return _Aktiv
        End Get
        Set(ByVal value As Boolean)
            _Aktiv = value
        End Set
    End Property
    <mdColumnStyle.ColumnStyle("OP", , 40)>
    Public ReadOnly Property IsOpos As String
        Get
            ' Only rows built from an open item show "O"; the other rows return Nothing, which
            ' leaves the cell blank.
            If Not OPOSTrans Is Nothing Then
                Return "O"
            Else
                Return Nothing
            End If

        End Get
    End Property

    <mdColumnStyle.ColumnStyle(, , -1), FieldID("60808")>
    Public Property BelegNr As String


    Private mForderung As Date?
    <mdColumnStyle.ColumnStyle("Forderung", , -1)>
    Public ReadOnly Property Forderung As Date?
        Get
            Return mForderung
        End Get
    End Property

    Public Function GetSumme(ByVal strWaehrung As String) As Decimal?
        ' Waehrung is tested first, so when both currencies are the same, Summe wins; an unknown
        ' currency gives Nothing.
        If strWaehrung = Waehrung Then
            Return Summe
        ElseIf strWaehrung = FremdWaehrung Then
            Return FremdSumme
        Else
            Return Nothing
        End If
    End Function

    <mdColumnStyle.ColumnStyle(, , 187, "list,61"), FieldID("60661")>
    Public Property Konto As Integer?

    <mdColumnStyle.ColumnStyle(, , 80), FieldID("60008")>
    Public Property GegenKonto As Integer?

    <mdColumnStyle.ColumnStyle(, , 250), FieldID("60003")>
    Public Property Text As String

    Private mSumme As Decimal

    <mdColumnStyle.ColumnStyle(, "N2", 80), FieldID("60004")>
    Public Property Summe As Decimal
        Get
            Return mSumme
        End Get
        Set(ByVal value As Decimal)
            mSumme = value
            ' Summe is the base amount: with a rate of 1.1, setting Summe to 100 makes FremdSumme
            ' 110. Without a rate, FremdSumme is left as it was.
            If Not mFremdKurs Is Nothing Then
                mFremdSumme = mSumme * mFremdKurs
            End If
        End Set
    End Property

    <mdColumnStyle.ColumnStyle(, , 80), FieldID("60664")>
    Public Property Waehrung As String

    <FieldID("60364")>
    Public Property FremdWaehrung As String

    Private mFremdSumme As Decimal?
    <FieldID("60811")>
    Public Property FremdSumme As Decimal?
        Get
            Return mFremdSumme
        End Get
        Set(ByVal value As Decimal?)
            mFremdSumme = value
            ' The back-conversion runs only for a positive rate, which avoids dividing by zero:
            ' with 110 and 1.1, Summe becomes 100. Setting Nothing leaves Summe unchanged.
            If Not mFremdKurs Is Nothing AndAlso mFremdKurs > 0 AndAlso Not mFremdSumme Is Nothing Then
                mSumme = mFremdSumme / mFremdKurs
            End If
        End Set
    End Property

    Private mFremdKurs As Decimal?
    <FieldID("60812")>
    Public Property FremdKurs As Decimal?
        Get
            Return mFremdKurs
        End Get
        Set(ByVal value As Decimal?)
            mFremdKurs = value

            ' Setting a rate always recomputes FremdSumme from the current Summe, never the other
            ' way round. The backing fields are written directly, so the setters do not call each
            ' other.
            If Not mFremdKurs Is Nothing Then
                mFremdSumme = mSumme * mFremdKurs
            End If
        End Set
    End Property

    <FieldID("60813")>
    Public Property FremdUmrechnung As Date?
    <FieldID("60818")>
    Public Property FremdKursQuelle As String


    <mdColumnStyle.ColumnStyle(, , 150)>
    Public Property Nummer As String

    <mdColumnStyle.ColumnStyle(, , 150), FieldID("6066W")>
    Public Property TargetID As String

    <mdColumnStyle.ColumnStyle(, , 150), FieldID("6076W")>
    Public Property TargetOwner As String

    <mdColumnStyle.ColumnStyle(, , 150), FieldID("60620")>
    Public Property VertragsNr As String

    <mdColumnStyle.ColumnStyle(, , 150), FieldID("60680")>
    Public Property BeteiligungsNr As String

    <mdColumnStyle.ColumnStyle(, , 150)>
    Public ReadOnly Property Bezeichner As String
        Get
            ' A Static local in an instance property is kept per row. It is cached only after a
            ' DataBlock is found; until then, each read returns "" and tries the lookup again.
            Static DataBlock As clDataBlock

            If DataBlock Is Nothing Then
                Dim ImportAssigns = FindForms(Of frmImportAssign)()

                If ImportAssigns.Count = 0 Then Return ""

                DataBlock = ImportAssigns(0).DataBlock

                If DataBlock Is Nothing Then Return ""
            End If

            ' The lookup order is VertragsNr, then BeteiligungsNr, then the TargetID and
            ' TargetOwner pair. The first two use the row's Owner.
            If IsNotEmpty(VertragsNr) Then
                Return DataBlock.GetRecordCaption(New clRowIdentifier(VertragsNr, Owner, xtbl.VT.Table))
            ElseIf IsNotEmpty(BeteiligungsNr) Then
                Return DataBlock.GetRecordCaption(New clRowIdentifier(BeteiligungsNr, Owner, xtbl.BN.Table))
            ElseIf IsNotEmpty(TargetID) AndAlso IsNotEmpty(TargetOwner) Then
                Dim oAccTarget = New clAccountingTarget(DataBlock, DataBlock.GetRow(New clRowIdentifier(TargetID, TargetOwner, xtbl.BZ.Table)))

                ' Reading Bezeichner also writes Nummer, so the Nummer column fills only after
                ' this caption has been read.
                Nummer = oAccTarget.TargetID

                ' A target without a table ID yields an empty caption.
                If IsNotEmpty(oAccTarget.TableID) Then
                    Dim oX3Table = TableMap(oAccTarget.TableID)

                    Return DataBlock.GetRecordCaption(New clRowIdentifier(oAccTarget.TargetID, oAccTarget.TargetOwner, oAccTarget.TargetTable))
                End If
            End If

            Return ""
        End Get
    End Property

    <mdColumnStyle.ColumnStyle(, , 40), FieldID("60999")>
    Public Property Owner As String

    <mdColumnStyle.ColumnStyle(, , 80, "lookup,USt"), FieldID("60807")>
    Public Property USt As Integer?


    <mdColumnStyle.NoColumn()>
    Public Property Valutadatum = Nothing
    <mdColumnStyle.NoColumn()>
    Public Property Belegdatum = Nothing

    <mdColumnStyle.NoColumn()>
    Public Property OPOSTrans As clOposTransaction = Nothing

    <mdColumnStyle.NoColumn()>
    Public Property SollTrans As clSollTransaction = Nothing

    <mdColumnStyle.NoColumn()>
    Public Property Retoure As Boolean = False

    <mdColumnStyle.NoColumn()>
    Public Property Dummy As Boolean

    Public Sub New()
        Checked = True
    End Sub
    Public Sub New(ByVal Datablock As clDataBlock, ByVal oOPOSTrans As clOposTransaction, ByVal nBank As Integer, ByVal strBalanceCurrency As String, ByVal bRetoure As Boolean)
        Checked = True
        BelegNr = oOPOSTrans.BelegNr
        mForderung = oOPOSTrans.BuchungsDatum
        Text = oOPOSTrans.BuchungsText
        Konto = oOPOSTrans.AusgleichKonto


        ' For a return, nSign is -1, which flips the sign of both amounts.
        Dim nSign As Decimal = If(bRetoure, -1, 1)

        ' When the balance currency is the item's foreign currency, the two currencies swap roles
        ' and the rate is inverted: an FWKurs of 2 becomes 0.5. A zero or missing rate leaves
        ' mFremdKurs as Nothing. The backing fields are set directly, so the setters recompute
        ' nothing here.
        If strBalanceCurrency = oOPOSTrans.FWCurrency Then
            mSumme = MakeDecimal(oOPOSTrans.SummeFWOffen) * nSign
            Waehrung = oOPOSTrans.FWCurrency
            mFremdSumme = oOPOSTrans.SummeOffen * nSign
            FremdWaehrung = oOPOSTrans.Currency

            If Not oOPOSTrans.FWKurs Is Nothing Then
                If oOPOSTrans.FWKurs <> 0 Then
                    mFremdKurs = 1 / oOPOSTrans.FWKurs
                End If
            End If

            FremdUmrechnung = oOPOSTrans.FWUmrechnung
        Else
            mSumme = oOPOSTrans.SummeOffen * nSign
            Waehrung = oOPOSTrans.Currency
            mFremdSumme = oOPOSTrans.SummeFWOffen * nSign
            FremdWaehrung = oOPOSTrans.FWCurrency
            ' In this branch the rate and amounts are copied unchanged, and no recalculation
            ' happens.
            mFremdKurs = oOPOSTrans.FWKurs
            FremdUmrechnung = oOPOSTrans.FWUmrechnung
        End If


        VertragsNr = oOPOSTrans.VertragsNr
        BeteiligungsNr = oOPOSTrans.BeteiligungsNr
        TargetID = oOPOSTrans.TargetID
        TargetOwner = oOPOSTrans.TargetOwner

        Owner = oOPOSTrans.Owner
        GegenKonto = nBank
        OPOSTrans = oOPOSTrans
    End Sub
    Public Sub New(ByVal st As clSollTransaction, ByVal strAppendText As String, ByVal nSumme As Decimal, ByVal nBank As Integer, ByVal nKonto As Integer, ByVal strCurrency As String)
        Checked = True
        mForderung = st.TransactionDueDate
        VertragsNr = st.VertragsNr
        BeteiligungsNr = st.BeteiligungsNr
        Owner = st.Owner
        GegenKonto = nBank
        SollTrans = st
        ' Waehrung is set before Summe. At this point no rate exists, so the Summe setter leaves
        ' FremdSumme as Nothing.
        Waehrung = strCurrency
        Text = st.TransactionDescription & If(IsNotEmpty(strAppendText), " " & strAppendText, "")
        Summe = nSumme
        Konto = nKonto
    End Sub
    ''' <summary>
    ''' TransactionType 0, 1 and 2 choose the fund's RZ, EZ and AG account. Any other type, or no
    ''' fund, gives account 0. nRemainingBalance drops by the full value, while the rows split it: a
    ''' value of 1000 with an agio of 50 gives rows of 950 and 50 and lowers the balance by 1000.
    ''' </summary>
    Public Shared Function Factory(ByVal oSollTrans As clSollTransaction, ByVal oFonds As clFonds, ByRef nBank As Integer, ByRef nRemainingBalance As Decimal) As IEnumerable(Of clSplitTransaction)
        Dim nAccount As Integer?
        oSollTrans.TransactionType.ToString()
        If oFonds IsNot Nothing Then
            Select Case oSollTrans.TransactionType
                Case 0
                    nAccount = oFonds.TransTypeRZ
                Case 1
                    nAccount = oFonds.TransTypeEZ
                Case 2
                    nAccount = oFonds.TransTypeAG
            End Select
        End If

        nRemainingBalance -= oSollTrans.TransactionValue
        Dim oSoll1 = New clSplitTransaction(oSollTrans, "", oSollTrans.TransactionValue - oSollTrans.TransactionAgio, nBank, If(nAccount, 0), oSollTrans.TransactionCurrency)

        ' The agio row is built only for a non-zero agio and is booked to the fund's AG account,
        ' or to 0 without a fund.
        If oSollTrans.TransactionAgio <> 0 Then
            Dim oSoll2 = New clSplitTransaction(oSollTrans, "Agio", oSollTrans.TransactionAgio, nBank, If(oFonds?.TransTypeAG, 0), oSollTrans.TransactionCurrency)
            Return {oSoll1, oSoll2}
        End If

        Return {oSoll1}
    End Function
End Class
