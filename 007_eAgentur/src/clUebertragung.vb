' Holds one transfer record that moves a source contract to a target contract, and produces the
' check texts shown before such a transfer. An instance stores the source and target contract
' numbers, the three transition dates, the target sum and the quote. GetTransferDate turns those
' dates and the closed-journal date into an effective booking date. The shared hint functions each
' test one condition on the source contract and return either a message or an empty string.
' GetTransferHints runs them in a fixed order, appends the hints supplied by event handlers, and
' drops the empty results. GetTransferHintAsString joins what is left with line breaks.
Imports System.Data.Common
Imports eAgentur.Interfaces
Imports eAgentur.Util
Imports eAgentur.clSQLQueryNew
Imports eAgentur.clSQLQuery

<TableID("6T")>
Partial Public Class clUebertragung
    Inherits clRowObjectsBase

    Public Const KENNZ_VE = "VE"
    Public Const KENNZ_KH = "KH"
    Public Const KENNZ_RV = "RV"
    Public Const KENNZ_RN = "RN"

    Public Const cnStatusUebertragen As String = "8.1"
    Public Const cnStatusReduziert As String = "8.4"

    ''' <summary>
    ''' These dictionaries and lists are Shared, so one copy lives for the whole process and every
    ''' instance and caller sees the same contents. Nothing in this class clears them.
    ''' </summary>
    Private Shared soTargetOposCache As New Dictionary(Of String, clOpos)
    Private Shared soTransactionRestCache As New Dictionary(Of String, Decimal)
    Private Shared soProvTransactionRestCache As New Dictionary(Of String, Decimal)
    Private Shared soProvRestCache As New Dictionary(Of String, Decimal)
    Private Shared soTransactionRestCacheInteger As New Dictionary(Of String, Integer)
    Private Shared soPaymentPlanRestCache As New Dictionary(Of String, Decimal)
    Private Shared soTransferedValues As New Dictionary(Of clRowIdentifier, List(Of clRowData))
    Private Shared soTransferedShareTransactions As New Dictionary(Of clRowIdentifier, List(Of clRowData))
    Private Shared soTransferTransactionTypes As New Dictionary(Of clRowIdentifier, clFondsTransactionType)
    Private Shared soMissingTransferTransactionTypes As New List(Of clRowIdentifier)
    Private Shared LogText As String = ""

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Builds a new row from a source contract. Owner and the sales owner come from the source
    ''' contract: its Owner and its KuOwner. Target contract fields are set only when
    ''' oTargetContract is passed. ZielSumme defaults to 0 and Quote defaults to 1.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oContract As clContract, strType As String, nTrans As Integer,
                   dUebergangVertrag As Date, dUebergangErgebnis As Date, dUebergangEntnahme As Date,
                    Optional oTargetContract As clContract = Nothing, Optional nZielSumme As Decimal = 0,
                    Optional nQuote As Double = 1)
        MyBase.New(oDataBlock)
        Me.Owner = oContract.Owner
        Me.QuellVertragsNr = oContract.VertragsNr
        Me.VertriebsOwner = oContract.KuOwner

        ' With no target contract, ZielVertragsNr and ZielMgNr stay unset, and GetTargetRI would
        ' then build an identifier from an empty key.
        If Not IsNothing(oTargetContract) Then
            Me.ZielVertragsNr = oTargetContract.VertragsNr
            Me.ZielMgNr = oTargetContract.KundenNr
        End If

        Me.Typ = strType
        Me.Transaction = nTrans
        Me.VertragsUebergang = dUebergangVertrag
        Me.ErgebnisUebergang = dUebergangErgebnis
        Me.EntnahmeUebergang = dUebergangEntnahme
        Me.ZielSumme = nZielSumme
        Me.Quote = nQuote
    End Sub

#End Region

#Region "Properties"

    <FieldID("6T620")> Public Property QuellVertragsNr As String
    <FieldID("6T320")> Public Property ZielVertragsNr As String
    <FieldID("6T610")> Public Property ZielMgNr As String

    Private _VertriebsOwner As String
    <FieldID("6T724")> Public Property VertriebsOwner As String
        Get
            Return _VertriebsOwner
        End Get
        Set(value As String)
            _VertriebsOwner = value
        End Set
    End Property

    <FieldID("6T66U")> Public Property Typ As String
    <FieldID("6T66S")> Public Property Vorgang As String
    <FieldID("6T66A")> Public Property Transaction As Integer
    <FieldID("6T69C")> Public Property LogID As String

    <FieldID("6T800")> Public Property VertragsUebergang As Date
    <FieldID("6T801")> Public Property ErgebnisUebergang As Date
    <FieldID("6T802")> Public Property EntnahmeUebergang As Date
    <FieldID("6T803")> Public Property ZielSumme As Decimal
    <FieldID("6T804")> Public Property TransferDate As Date?
    <FieldID("6T805")> Public Property Quote As Double?
    ''' <summary>
    ''' Reads field 24804 from the first row whose field 24000 matches Owner, and converts it with
    ''' MakeDate. GetTransferDate compares booking dates against this value.
    ''' </summary>
    Public ReadOnly Property JournalUntil As Date
        Get
            ' A Static local in an instance property is kept per instance. The lookup therefore
            ' runs only on the first read, and later reads on the same object return that cached
            ' date even if Owner changes.
            Static ldDate As Date = MakeDate(DataBlock.GetDom("24804", enDOMFunction.DOMFirst, "24000," + Owner))
            Return ldDate
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The target is looked up under this record's own Owner, so the target contract must belong to
    ''' the same owner as the source.
    ''' </summary>
    Public Function GetTargetRI() As clRowIdentifier
        Return New clRowIdentifier(ZielVertragsNr, Owner, xtbl.VT.Table)
    End Function

    Public Function GetTargetContract() As clContract
        Return New clContract(DataBlock, GetTargetRI())
    End Function

    ''' <summary>
    ''' Moves an original booking date forward so it never falls before the chosen transition point.
    ''' The result is the later of dOrigTrans and the boundary picked by nTransDat. With bFinalize
    ''' set, each transition date is first shifted by ShiftDate(…, 1). Any enum value not listed
    ''' leaves dOrigTrans unchanged. If bCheckJournalUntil is set, the result is also pushed past
    ''' the closed-journal date.
    ''' </summary>
    Public Function GetTransferDate(dOrigTrans As Date, nTransDat As enTransferDate, bFinalize As Boolean, bCheckJournalUntil As Boolean) As Date
        Dim dReturn As Date = dOrigTrans
        Select Case nTransDat
            Case enTransferDate.enContractTransition
                ' Example: dOrigTrans is the 3rd and VertragsUebergang is the 10th. Without
                ' bFinalize the result is the 10th. With bFinalize it is ShiftDate applied to the
                ' 10th. If dOrigTrans were the 20th, it would be kept as is.
                dReturn = Max(dOrigTrans, If(bFinalize, ShiftDate(VertragsUebergang, 1), VertragsUebergang))

            Case enTransferDate.enResultTransition
                dReturn = Max(dOrigTrans, If(bFinalize, ShiftDate(ErgebnisUebergang, 1), ErgebnisUebergang))

            Case enTransferDate.enReturnTransition
                dReturn = Max(dOrigTrans, If(bFinalize, ShiftDate(EntnahmeUebergang, 1), EntnahmeUebergang))

            Case enTransferDate.enEndOfMonth
                ' The boundary is the FirstDate of a monthly term series that starts at
                ' VertragsUebergang, not the transition date itself. The yearly case below works
                ' the same way with yearly terms.
                dReturn = Max(dOrigTrans, Use(New clCalcTerms(clCalcTerms.enCalcTermTypes.enMonthly, VertragsUebergang, 1)).FirstDate)

            Case enTransferDate.enEndOfYear
                dReturn = Max(dOrigTrans, Use(New clCalcTerms(clCalcTerms.enCalcTermTypes.enYearly, VertragsUebergang, 1)).FirstDate)
        End Select

        ' A date on or before JournalUntil would fall into a closed booking period, so it is
        ' replaced by ShiftDate(JournalUntil). This matches the earliest date that
        ' GetAccountingPeriodHint reports as possible.
        If bCheckJournalUntil AndAlso dReturn <= JournalUntil Then
            dReturn = ShiftDate(JournalUntil)
        End If

        Return dReturn
    End Function

    ''' <summary>
    ''' Convenience wrapper that returns the non-empty hints as a single text, one hint per line.
    ''' </summary>
    Public Shared Function GetTransferHintAsString(oDataBlock As clDataBlock, riVT As clRowIdentifier,
                                                   dUebergangVertrag As Date?, dUebergangErgebnis As Date?, dUebergangEntnahme As Date?, strTransferType As String) As String
        Return String.Join(vbCrLf, GetTransferHints(oDataBlock, riVT, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, strTransferType).ToArray)
    End Function

    ''' <summary>
    ''' Collects every pre-transfer hint for contract riVT. Each built-in check returns either a
    ''' message or an empty string. Custom hints from event handlers come after the built-in ones,
    ''' and empty entries are removed at the end. An empty list therefore means no check raised
    ''' anything.
    ''' </summary>
    Public Shared Function GetTransferHints(oDataBlock As clDataBlock, riVT As clRowIdentifier,
                                            dUebergangVertrag As Date?, dUebergangErgebnis As Date?, dUebergangEntnahme As Date?, strTransferType As String) As List(Of String)
        ' The distinct transition dates are gathered here for the third-party-right check, so a
        ' date shared by two transitions is queried only once.
        Dim oUbergangDates As New List(Of Date)
        If dUebergangVertrag.HasValue Then oUbergangDates.Add(dUebergangVertrag.Value)
        If dUebergangErgebnis.HasValue AndAlso Not oUbergangDates.Contains(dUebergangErgebnis.Value) Then
            oUbergangDates.Add(dUebergangErgebnis.Value)
        End If
        If dUebergangEntnahme.HasValue AndAlso Not oUbergangDates.Contains(dUebergangEntnahme.Value) Then
            oUbergangDates.Add(dUebergangEntnahme.Value)
        End If
        Dim oHints As New List(Of String) From {
            GetCommercialRegisterHint(oDataBlock, riVT), ' HR-Eintragung prüfen
            GetTransactionHint(oDataBlock, riVT), ' Valutadatum
            GetOposHint(oDataBlock, riVT),
            GetThirdPartyRightHints(oDataBlock, riVT, oUbergangDates.ToArray()), 'Drittrechte
            GetAccountingPeriodHint(oDataBlock, riVT, GetMinUebergang(dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme)), ' Buchungsperioden
            GetTagHints(oDataBlock, riVT, strTransferType), ' Tags prüfen,
            GetPredecessorHints(oDataBlock, riVT), ' Rechtsvorgängeralter
            GetShareHints(oDataBlock, riVT) ' Zeichnungssumme überprüfen
        }
        oHints.AddRange(GetCustomHints(oDataBlock, riVT, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, strTransferType))
        ' clean hints
        oHints.RemoveAll(Function(strHint) IsEmpty(strHint))
        Return oHints
    End Function

    ''' <summary>
    ''' The result has a value only when all three dates have values. Example: if Ergebnis is
    ''' missing, the first test assigns Nothing. In that case GetAccountingPeriodHint returns no
    ''' hint. With all three set, for example Vertrag on the 10th, Ergebnis on the 5th and Entnahme
    ''' on the 8th, the result is the 5th.
    ''' </summary>
    Private Shared Function GetMinUebergang(dUebergangVertrag As Date?, dUebergangErgebnis As Date?, dUebergangEntnahme As Date?) As Date?
        Dim dMin As Date? = dUebergangVertrag
        If dMin.HasValue AndAlso (Not dUebergangErgebnis.HasValue OrElse dUebergangErgebnis.Value < dMin.Value) Then
            dMin = dUebergangErgebnis
        End If
        If dMin.HasValue AndAlso (Not dUebergangEntnahme.HasValue OrElse dUebergangEntnahme.Value < dMin.Value) Then
            dMin = dUebergangEntnahme
        End If
        Return dMin
    End Function

    Public Shared Function GetCommercialRegisterHint(oDataBlock As clDataBlock, riVT As clRowIdentifier) As String
        ' check if there is a HR entry at the contract
        Dim strQuery As New clSQLQueryNew(xtbl.VT.Table)
        ' The left join keeps the contract row even when it has no HV row. The count then reflects
        ' whether any joined row meets the OR filter below.
        strQuery.From.AddTable(xtbl.HV.Table, JOIN_TYPE.LEFT_JOIN)
        strQuery.Fields.Add(New clGroupFunctionField("20000", GROUPFUNC.GROUPFUNC_DOMCount))
        strQuery.Where.Parts.Add(New clConditionRowIdentifier(riVT))
        ' Handelsregister oder Vertriebsaussendienst "keinen Folgevertrag anlegen"
        Dim oFilter As New clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        ' Matches rows where field 20830 is true or where field 82000 is not null. Either
        ' condition alone produces the hint.
        oFilter.AddSimplePart("20830", True)
        oFilter.AddSimplePart("82000", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        strQuery.Where.Parts.Add(oFilter)
        If oDataBlock.DataEngine.GetBoolFromQuery(strQuery) Then
            Return _TF("HR-Eintragung beim Vertrag {0}/{1} vorhanden; ", riVT.Key, riVT.Owner) & vbCrLf
        Else
            Return ""
        End If
    End Function

    Public Shared Function GetTransactionHint(oDataBlock As clDataBlock, riVT As clRowIdentifier) As String
        ' Anzahl der Buchungen mit Ohne Belegdatum
        Dim oQuery As New clSQLQueryNew(xtbl.BD.Table)
        oQuery.Fields.Add(New clGroupFunctionField("60000", GROUPFUNC.GROUPFUNC_DOMCount))
        ' Restricts the booking rows to this contract by matching fields 60620 and 60999 against
        ' the key and owner of riVT.
        oQuery.Where.Parts.Add(New clConditionRowIdentifier(riVT, "60620", "60999"))
        oQuery.Where.AddSimplePart("60800", Nothing, enClause_Operator.Clause_IS)
        Dim nTransCount As Integer = oDataBlock.GetDataEngine.GetIntFromQuery(oQuery)

        ' Anzahl der Buchungen mit Ohne valutadatum
        oQuery = New clSQLQueryNew(xtbl.BD.Table)
        oQuery.Fields.Add(New clGroupFunctionField("60000", GROUPFUNC.GROUPFUNC_DOMCount))
        oQuery.Where.Parts.Add(New clConditionRowIdentifier(riVT, "60620", "60999"))
        oQuery.Where.AddSimplePart("60005", Nothing, enClause_Operator.Clause_IS)
        Dim nValutaCount As Integer = oDataBlock.GetDataEngine.GetIntFromQuery(oQuery)

        Dim sReturn As String = String.Empty
        ' Each count adds its own line, so a contract with both kinds of bookings gets two
        ' messages.
        If nTransCount > 0 Then
            sReturn &= _TF("Buchungen ohne Belegdatum bei Vertrag {0}/{1}. Diese können nicht an den Rechtsnachfolger übertragen werden;", riVT.Key, riVT.Owner) & vbCrLf
        End If
        If nValutaCount > 0 Then
            sReturn &= _TF("Buchungen ohne Valutadatum bei Vertrag {0}/{1}. Diese können nicht an den Rechtsnachfolger übertragen werden;", riVT.Key, riVT.Owner) & vbCrLf
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' First asks the OffenePostenWithTarget function whether the contract has any open item at
    ''' all. Only if it does, the code counts how many of those items are tied to a payment run,
    ''' which adds a second message.
    ''' </summary>
    Public Shared Function GetOposHint(oDataBlock As clDataBlock, riVT As clRowIdentifier) As String
        ' check if the there are open MT Items
        Dim oParamDict As New Dictionary(Of String, DbParameter)
        Dim strQuery As String = "SELECT * 
FROM dbo.OffenePostenWithTarget(@Owner, @HoldingNo, @ContractNo, @Currency, @SollBuchungsID, @SollBuchungsTrans, @NoSollBuchung, @Transaction, @Corporation, @AccountNo, @DebitCreditType, @OnlyOpen, NULL, NULL)
WHERE BD_Owner = @FilterOwner AND BD_VertragsNr = @FilterContractNo "
        ' Every function parameter starts as DBNull, so only @OnlyOpen restricts the function call
        ' itself. Owner and contract are filtered afterwards by the WHERE clause on the result.
        For Each strParameter In {"@Owner", "@HoldingNo", "@ContractNo", "@Currency", "@SollBuchungsID", "@SollBuchungsTrans",
                                           "@NoSollBuchung", "@Transaction", "@Corporation", "@AccountNo", "@DebitCreditType", "@OnlyOpen"}
            oParamDict.Add(strParameter, DBLayer.NewParameter(strParameter, DBNull.Value))
        Next
        oParamDict("@OnlyOpen").Value = True
        ' A null owner or key becomes an empty string, which matches no row and so produces no
        ' hint.
        oParamDict.Add("@FilterOwner", DBLayer.NewParameter("@FilterOwner", If(riVT.Owner, String.Empty)))
        oParamDict.Add("@FilterContractNo", DBLayer.NewParameter("@FilterContractNo", If(riVT.Key, String.Empty)))

        Dim oDataTable As DataTable = oDataBlock.ExecLayer.ExecuteDataTable(strQuery, oParamDict.Values)
        If (oDataTable.Rows.Count > 0) Then
            Dim strReturn As String = _TF("Offene Posten beim Vertrag {0}/{1} vorhanden; ", riVT.Key, riVT.Owner) & vbCrLf
            Dim nTransCount As Integer = 0
            For Each oOpos As clOposTransaction In clOposTransaction.QueryOpos(oDataBlock, False, Nothing, riVT, Nothing)
                ' The 0.00001 tolerance treats practically settled amounts as closed, so rounding
                ' remainders do not count.
                If IsNotEmpty(oOpos.SollBuchungsID) AndAlso (Math.Abs(oOpos.SummeOffen) > 0.00001) Then
                    ' read the Soll Transaction
                    If oOpos.SollBuchung Is Nothing Then
                        oOpos.SollBuchung = New clSollTransaction(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(oOpos.SollBuchungsID, oOpos.Owner, xtbl.SB.Table)))
                    End If
                    If oOpos.SollBuchung.TransactionSet > 0 Then nTransCount += 1
                End If
            Next
            If nTransCount > 0 Then
                ' Only the wording changes between singular and plural. The message text does not
                ' include the count.
                If nTransCount = 1 Then
                    strReturn &= _TF("Offener Posten bei Vertrag {0}/{1} mit Verwendung in einem Zahlungsverkehr. Dieser kann nicht an den Rechtsnachfolger übertragen werden; ", riVT.Key, riVT.Owner) & vbCrLf
                Else
                    strReturn &= _TF("Offene Posten bei Vertrag {0}/{1} mit Verwendung in einem Zahlungsverkehr. Diese können nicht an den Rechtsnachfolger übertragen werden;", riVT.Key, riVT.Owner) & vbCrLf
                End If
            End If
            Return strReturn
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Third-party rights are read as of today and as of each transition date. A right valid on
    ''' several of these dates would appear several times, so FullID is used to keep one line per
    ''' distinct right. Each line names the kind of right through the Drittrechte lookup list.
    ''' </summary>
    Public Shared Function GetThirdPartyRightHints(oDataBlock As clDataBlock, riVT As clRowIdentifier, arrDates() As Date) As String
        Dim oStr As New Text.StringBuilder
        ' get 3rd party rights
        Dim oTPRs As New List(Of clThirdPartyRight)
        Dim oTPRIDs As New HashSet(Of String)
        oTPRs.AddRange(clHolding.GetThirdPartyRights(oDataBlock, riVT, Date.Today))
        For Each dDat As Date In arrDates
            oTPRs.AddRange(clHolding.GetThirdPartyRights(oDataBlock, riVT, dDat))
        Next
        For Each oTPR As clThirdPartyRight In oTPRs
            If Not oTPRIDs.Contains(oTPR.Identifier.FullID) Then
                oStr.Append(_TF("Vertrag {0}/{1} Drittrecht", riVT.Key, riVT.Owner)).Append(": ").AppendLine(LookupList.GetDescription("Drittrechte", oTPR.Art))
                oTPRIDs.Add(oTPR.Identifier.FullID)
            End If
        Next
        Return oStr.ToString
    End Function

    Public Shared Function GetAccountingPeriodHint(oDataBlock As clDataBlock, riVT As clRowIdentifier, dUebergang As Date?) As String
        Dim strReturn As String = ""
        If dUebergang.HasValue Then
            ' This is the same closed-journal lookup as JournalUntil, done here without an
            ' instance. A transition on or before that date is reported, and ShiftDate of it is
            ' given as the earliest possible rebooking date.
            Dim dJourDate As Date = MakeDate(clDataEngine.GetDom_int(oDataBlock, "24804", enDOMFunction.DOMFirst, Nothing, DomCond("24000", riVT.Owner)))
            If dUebergang.Value <= dJourDate Then
                strReturn &= _TF("Vertrag {0}/{1} Buchungsperioden geschlossenen bis {2:yyyy}/{2:MM}", riVT.Key, riVT.Owner, dJourDate) & vbCrLf &
                    " -> " & _TF("Umbuchung nur ab {0:dd.MM.yyyy} möglich", ShiftDate(dJourDate)) & vbCrLf
            End If
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Runs the tag checks in this order: the contract's no-transfer tag, the product's no-transfer
    ''' tag, then a type-specific tag. The first failing check returns its message and ends the
    ''' method. A failing tag that allows elevation gets a trailing line break after its message.
    ''' </summary>
    Public Shared Function GetTagHints(oDataBlock As clDataBlock, riVT As clRowIdentifier, strTransferType As String) As String
        Dim oTACheck As clTagAction.clTagActionCheckAccessResult
        oTACheck = riVT.CheckTagAccess(oDataBlock, clTagAction.enTagActionBitNo.enNoTransfer)
        If oTACheck.CheckFailed Then
            If Not oTACheck.Tag.ElevationAllowed Then
                Return _T(oTACheck.Message)
            Else
                Return _T(oTACheck.Message) & _T("") & vbCrLf & ""
            End If
        Else
            ' The product identifier uses the contract's Owner both as key and as owner.
            Dim oRiProduct As New clRowIdentifier(riVT.Owner, riVT.Owner, xtbl.PR.Table)
            oTACheck = oRiProduct.CheckTagAccess(oDataBlock, clTagAction.enTagActionBitNo.enNoTransfer)
            If oTACheck.CheckFailed Then
                If Not oTACheck.Tag.ElevationAllowed Then
                    Return _T(oTACheck.Message)
                Else
                    Return _T(oTACheck.Message) & _T("") & vbCrLf & ""
                End If
            End If
            Dim strReturn As String = ""
            ' Without a transfer type, only the two no-transfer checks apply.
            If IsEmpty(strTransferType) Then
                Return strReturn
            End If
            ' Get transfer type
            If strTransferType.StartsWithCI("V") Then
                oTACheck = riVT.CheckTagAccess(oDataBlock, clTagAction.enTagActionBitNo.enTransferNoBuy)
                If oTACheck.CheckFailed Then
                    If Not oTACheck.Tag.ElevationAllowed Then
                        Return _T(oTACheck.Message)
                    Else
                        Return _T(oTACheck.Message) & _T("") & vbCrLf & ""
                    End If
                End If
            ElseIf strTransferType.StartsWithCI("S") Then
                oTACheck = riVT.CheckTagAccess(oDataBlock, clTagAction.enTagActionBitNo.enTransferNoDonation)
                If oTACheck.CheckFailed Then
                    If Not oTACheck.Tag.ElevationAllowed Then
                        Return _T(oTACheck.Message)
                    Else
                        Return _T(oTACheck.Message) & _T("") & vbCrLf & ""
                    End If
                End If
            End If
        End If
        Return ""
    End Function

    Public Shared Function GetPredecessorHints(oDataBlock As clDataBlock, riVT As clRowIdentifier) As String
        Dim oContract As New clContract(oDataBlock, riVT)
        Dim oPredAddress As clAddress = oContract.GetCustomer.Address
        ' Age is taken from the birth date in the customer's address. Three outcomes are possible:
        ' 18 or older returns no hint, younger returns the not-of-age message, and a missing birth
        ' date returns its own message.
        If oPredAddress.GebDat.HasValue AndAlso GetAge(oPredAddress.GebDat.Value) >= 18 Then
            Return ""
        ElseIf oPredAddress.GebDat.HasValue Then
            Return _TF("Rechtsvorgänger {0} nicht volljährig", oPredAddress.Suchname)
        Else
            Return _TF("Das Geburtsdatum des Rechtsvorgängers {0} ist nicht erfasst.", oPredAddress.Suchname)
        End If
    End Function

    Public Shared Function GetShareHints(oDataBlock As clDataBlock, riVT As clRowIdentifier) As String
        Dim oContract As New clContract(oDataBlock, riVT)
        ' A null subscription sum is treated the same as 0.
        If Not oContract.VerssummeNullable.HasValue OrElse oContract.VerssummeNullable.Value = 0 Then
            Return _TF("Der Vertrag {0} vom Produkt hat eine Zeichnungs-Summe von 0", riVT.Key, riVT.Owner)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Raises the custom-transfer-hint event with an args object. Handlers may fill its Hints list.
    ''' If no handler sets it, an empty list is returned, so callers can always call AddRange on the
    ''' result.
    ''' </summary>
    Public Shared Function GetCustomHints(oDataBlock As clDataBlock, riVT As clRowIdentifier, dUebergangVertrag As Date?, dUebergangErgebnis As Date?, dUebergangEntnahme As Date?, strTransferType As String) As List(Of String)
        Dim oArgs As New clCustomTransferHintArgs(riVT, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, strTransferType)
        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enCustomTransferHint, New Object() {oArgs})
        If Not IsNothing(oArgs.Hints) Then
            Return oArgs.Hints
        Else
            Return New List(Of String)
        End If
    End Function

    ''' <summary>
    ''' Joins only the custom hints, one per line. Unlike GetTransferHints, empty entries are not
    ''' removed here.
    ''' </summary>
    Public Shared Function GetCustomHintsAsString(oDataBlock As clDataBlock, riVT As clRowIdentifier, dUebergangVertrag As Date?, dUebergangErgebnis As Date?, dUebergangEntnahme As Date?, strTransferType As String) As String
        Return String.Join(vbCrLf, GetCustomHints(oDataBlock, riVT, dUebergangVertrag, dUebergangErgebnis, dUebergangEntnahme, strTransferType).ToArray)
    End Function

End Class
