' Manages open items (table 6M) created from fund bookings and keeps their open amounts in line
' with the bookings linked to them. Factory turns one qualifying booking into a new item and
' writes the new item's key back onto the booking. GenerateOPs works out the owners for an
' accounting target and runs Factory for every unlinked booking of each open-item type. UpdateOPs
' streams the existing items with their bookings joined and recomputes each amount through
' UpdateOpenAmount, saving only the items that changed. The Ask functions collect a due date,
' account, usage type or currency choice, either through the progress callback's user-action
' handler or through modal dialogs.
Imports eAgentur.Extensions
Imports eAgentur.Tools.Extensions
Imports eAgentur.Net.BankTools

<TableID("6M")> _
Public Class clOpos
    Inherits clRowObjectsBase


    ''' <summary>
    ''' Does nothing beyond the base class default construction.
    ''' </summary>
    Public Sub New()


    End Sub


    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

    End Sub

    ''' <summary>
    ''' The identifier is built on xtbl.OP.Table, the same table whose counter Factory uses for new
    ''' keys.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strID As String, strOwner As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strID, strOwner, xtbl.OP.Table))
    End Sub


    ''' <summary>
    ''' UpdateOPs builds items this way from streamed rows, so the row can already carry its
    ''' bookings as table 60 sub rows, which UpdateOpenAmount reads instead of querying.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRD As clRowData)
        MyBase.New(oDataBlock, oRD)

    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a child booking (non-empty ParentID) and for a booking where neither
    ''' side matches the type key. A match on TransactionType keeps the sign and a match on the
    ''' contra account flips it, so a value of 250 on the contra side gives OpenAmount -250. The
    ''' booking is changed as well, so the caller must save both the item and the booking.
    ''' </summary>
    Public Shared Function Factory(oDataBlock As clDataBlock, oTrans As clFondsTransaction, oOposType As clFondsTransactionType) As clOpos
        'Gibt es diesen OP schon? (zu einer Zahlung über einen anderen FT?)
        Dim OP As New clOpos(oDataBlock)

        If IsNotEmpty(oTrans.ParentID) Then
            Return Nothing
        End If

        ' Both sides are compared as strings against the key. When both match, the first branch
        ' wins and the amount stays positive.
        If oTrans.TransactionType.ToString = oOposType.Key Then
            OP.OpenAmount = oTrans.TransactionValue
        ElseIf oTrans.TransactionContraAccount.ToString = oOposType.Key Then
            OP.OpenAmount = -1 * oTrans.TransactionValue
        Else
            Return Nothing
        End If
        ' The counter value is drawn only after the booking has qualified, so rejected bookings
        ' use no key.
        OP.Key = xtbl.OP.Table.GetCounterValue(oDataBlock)
        OP.SourceTransactionID = oTrans.Key
        OP.Owner = oTrans.Owner
        ' The due date comes from the booking date, converted through MakedateNullable with
        ' Nothing as the fallback.
        OP.DueDate = MakedateNullable(oTrans.TransactionDate, Nothing)
        ' Field 60724 of the booking is used when Coalesce finds it set; otherwise Settings.UID is
        ' used.
        OP.Vertrieb = Coalesce(oTrans.GetFieldData("60724", Nothing).ValueString, Settings.UID)
        ' Links the booking back to the new item; without a save of the booking, this link is
        ' lost.
        oTrans.OposID = OP.Key

        ' UsageType is taken from the payment plan's purpose only when a plan exists; otherwise it
        ' stays unset.
        Dim pp = oTrans.GetPaymentPlanValue(oDataBlock)
        If pp IsNot Nothing Then
            OP.UsageType = pp.Purpose
        End If

        Return OP

    End Function

    ''' <summary>
    ''' Works like the older overload but reads Account, ContraAccount and Value. It takes the due
    ''' date from ValutaDate and keeps the booking object in SourceTransaction.
    ''' </summary>
    Public Shared Function Factory(oDataBlock As clDataBlock, oTrans As clFondsTransaction_new, oOposType As clFondsTransactionType) As clOpos
        'Gibt es diesen OP schon? (zu einer Zahlung über einen anderen FT?)
        Dim OP As New clOpos(oDataBlock)

        If IsNotEmpty(oTrans.ParentID) Then
            Return Nothing
        End If

        If oTrans.Account.ToString = oOposType.Key Then
            OP.OpenAmount = oTrans.Value.Value
        ElseIf oTrans.ContraAccount.ToString = oOposType.Key Then
            OP.OpenAmount = -1 * oTrans.Value.Value
        Else
            Return Nothing
        End If
        OP.Key = xtbl.OP.Table.GetCounterValue(oDataBlock)
        OP.SourceTransactionID = oTrans.Key
        ' Caches the booking so GetSourceTrans can skip the database read while the key still
        ' matches.
        OP.SourceTransaction = oTrans
        OP.Owner = oTrans.Owner
        OP.DueDate = oTrans.ValutaDate
        OP.Vertrieb = Coalesce(oTrans.Vertrieb, Settings.UID)
        oTrans.OposID = OP.Key

        Dim pp = oTrans.GetPaymentPlanValue(oDataBlock)
        If pp IsNot Nothing Then
            OP.UsageType = pp.Purpose
        End If

        Return OP

    End Function

    ''' <summary>
    ''' Delegates to the row-identifier overload using the contract's identifier.
    ''' </summary>
    Public Shared Sub GenerateOPs(oDataBlock As clDataBlock, oVertrag As clContract)
        GenerateOPs(oDataBlock, oVertrag.Identifier)
    End Sub

    ''' <summary>
    ''' First collects the owners, then for each owner and each open-item type queries the matching
    ''' bookings and creates one item per booking.
    ''' </summary>
    Public Shared Sub GenerateOPs(oDataBlock As clDataBlock, riAccountingTarget As clRowIdentifier)
        Dim lstOwner = New List(Of String)

        ' Branch order matters. A product owner type gives the row's owner, tables 24, 2A and 23
        ' give the row's own key, a mandant gives the owner, a pool (6W) gives every distinct
        ' 60999 value of its bookings, and anything else is rerouted.
        If riAccountingTarget.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
            lstOwner.Add(riAccountingTarget.Owner)
        ElseIf riAccountingTarget.TableID.IsAnyOf("24", "2A", "23") Then
            lstOwner.Add(riAccountingTarget.Key)
        ElseIf riAccountingTarget.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
            lstOwner.Add(riAccountingTarget.Owner)
        ElseIf riAccountingTarget.TableID = "6W" Then
            'Pool
            Dim oQ As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
            oQ.Fields.Add("60999")
            oQ.Where.AddSimplePart("6066W", riAccountingTarget.Key)
            oQ.Where.AddSimplePart("6076W", riAccountingTarget.Owner)
            oQ.Distinct = True
            ' Distinct is set, so each owner value of the pool appears once in the list.
            Dim oList = oDataBlock.GetDataEngine.GetListFromQuery(oQ, False, False, Nothing, True, -1)
            If oList IsNot Nothing Then
                For Each o In oList
                    lstOwner.Add(MakeText(o))
                Next
            End If

        Else
            ' Restarts with the resolved accounting target's identifier; nothing below runs for
            ' the original row.
            GenerateOPs(oDataBlock, clAccountingTarget.GetAccountingTarget(oDataBlock, riAccountingTarget, Nothing).Identifier)
            Exit Sub
        End If

        If lstOwner.Count > 0 Then
            For Each strOwner As String In lstOwner
                ' Every type returned for this owner is passed to Factory as oOposType, so a
                ' booking qualifies under a type when one of its sides equals that type's key.
                Dim Types = GetAccountingMandator(oDataBlock, strOwner).GetTransactionTypes(True, CType(0, clFondsTransactionType.enAccountingType))
                For Each oOposType As clFondsTransactionType In Types.Values
                    ' A new filter is built for each type because the type parts below differ per
                    ' iteration.
                    Dim oOposFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                    'Objektkey holen
                    Select Case riAccountingTarget.TableID
                        ' Only tables 20, 80 and 6W narrow the query to the object; other targets
                        ' filter only by owner.
                        Case "20"
                            oOposFilter.AddSimplePart("60620", riAccountingTarget.Key)
                        Case "80"
                            oOposFilter.AddSimplePart("60680", riAccountingTarget.Key)
                        Case "6W"
                            oOposFilter.AddSimplePart("6066W", riAccountingTarget.Key)
                            oOposFilter.AddSimplePart("6076W", riAccountingTarget.Owner)
                    End Select
                    'Nacher alle die Offenen Posten, die noch keine OPS-ID haben
                    oOposFilter.AddSimplePart("60999", strOwner)
                    ' Bookings whose 6066M or 60810 is already filled are left out; empty and null
                    ' both count as unset.
                    oOposFilter.AddSimplePart("6066M", "", enClause_Operator.Clause_EqualOrNull)
                    oOposFilter.AddSimplePart("60810", "", enClause_Operator.Clause_EqualOrNull)
                    ' The filter is created as AND and switched to OR, so either 60661 or 60008
                    ' may equal the type ID. It is then nested inside the AND filter.
                    Dim TypeFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                    TypeFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
                    TypeFilter.AddSimplePart("60661", oOposType.ID)
                    TypeFilter.AddSimplePart("60008", oOposType.ID)
                    oOposFilter.Parts.Add(TypeFilter)

                    Dim oTrans = New clFondsTransactionCollection(oDataBlock, oOposFilter, Nothing)
                    For Each oTransRow In oTrans
                        ' Factory also set the booking's link, which is why the booking is saved
                        ' after the new item.
                        Dim oNewOP = Factory(oDataBlock, oTransRow, oOposType)
                        oNewOP.Save()
                        oTransRow.Save()
                    Next

                Next

            Next
        End If


    End Sub

    ''' <summary>
    ''' Delegates to the row-identifier overload using the contract's identifier.
    ''' </summary>
    Public Shared Sub UpdateOPs(oDataBlock As clDataBlock, oVertrag As clContract, Optional oProgress As clProgressCallback = Nothing)
        UpdateOPs(oDataBlock, oVertrag.Identifier, oProgress)
    End Sub

    ''' <summary>
    ''' BooksQuery lists the distinct item keys (6066M) found on this owner's bookings. OPQuery then
    ''' selects the items of that owner whose key is in that list, with the bookings left-joined on
    ''' key and owner. All transaction types of the owner are loaded once and reused for every item.
    ''' An item is saved only when its recomputed amount differs.
    ''' </summary>
    Public Shared Sub UpdateOPs(oDataBlock As clDataBlock, riAccountingTarget As clRowIdentifier, Optional oProgress As clProgressCallback = Nothing)
        Dim strOwner As String = String.Empty
        Dim OPQuery As New clSQLQueryNew(xtbl.OP.Table, enSqlFlags.None)
        Dim BooksQuery As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
        BooksQuery.Distinct = True
        BooksQuery.Fields.Add("6066M")
        ' Operator value 1048 is passed through as it stands.
        BooksQuery.Where.AddSimplePart("6066M", Nothing, CType(1048, enClause_Operator))

        ' Product and mandant targets use the owner, tables 24, 2A and 23 use their key, and every
        ' other table except 6W is resolved to its accounting target and restarted.
        If riAccountingTarget.Table.OwnerType.IsAnyOf(mdFieldmap.enOwnerType.enOwnerProdukt, mdFieldmap.enOwnerType.enOwnerMandant) Then
            strOwner = riAccountingTarget.Owner
        ElseIf riAccountingTarget.TableID.IsAnyOf("24", "2A", "23") Then
            strOwner = riAccountingTarget.Key
        ElseIf riAccountingTarget.TableID <> "6W" Then
            UpdateOPs(oDataBlock, clAccountingTarget.GetAccountingTarget(oDataBlock, riAccountingTarget, Nothing).Identifier, oProgress)
            Exit Sub
        End If

        ' The same owner filters both the bookings (60999) and the items (6M999).
        BooksQuery.Where.AddSimplePart("60999", strOwner)
        OPQuery.Where.AddSimplePart("6M999", strOwner)

        Dim lstOPTypes As List(Of clFondsTransactionType)

        'Objektkey holen
        Select Case riAccountingTarget.TableID
            Case "20"
                BooksQuery.Where.AddSimplePart("60620", riAccountingTarget.Key)
            Case "80"
                BooksQuery.Where.AddSimplePart("60680", riAccountingTarget.Key)
            Case "6W"
                BooksQuery.Where.AddSimplePart("6066W", riAccountingTarget.Key)
                BooksQuery.Where.AddSimplePart("6076W", riAccountingTarget.Owner)
        End Select

        ' Every target that reaches this point meets one of these alternatives, so the block runs
        ' whenever the method was not rerouted.
        If riAccountingTarget.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse riAccountingTarget.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant OrElse riAccountingTarget.TableID.IsAnyOf("24", "6W", "2A", "23") Then
            OPQuery.Where.AddSimpleInPart("6M000", BooksQuery)

            ' Joins bookings to items on 6M000 = 6066M and 6M999 = 60999, matching the second
            ' query level below.
            OPQuery.From.AddTable(xtbl.BD.Table, JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("6M", "60", "6M000", "6066M", "6M999", "60999", Nothing, True, False, False, False, False, False))
            OPQuery.Sort.Add("6M000", Nothing)

            ' Loads all BT rows of the owner so UpdateOpenAmount can match account types in memory
            ' instead of once per booking.
            Dim TypeQuery As New clSQLQueryNew(xtbl.BT.Table, enSqlFlags.None)
            TypeQuery.Where.AddSimplePart("61999", strOwner)

            lstOPTypes = TypeQuery.GetRows(Of clFondsTransactionType)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clFondsTransactionType(db, rd))

            ' Two levels make the stream return each item row with its joined bookings attached as
            ' sub rows.
            Dim qliLevels = {
                New clQuery.clQueryLevel() {New clQuery.clQueryLevel() With {.Fields = New clSQLQueryNew.clFieldList(xtbl.OP.Table.NormalFields), .Table = xtbl.OP.Table}},
                New clQuery.clQueryLevel() {New clQuery.clQueryLevel() With {.Fields = New clSQLQueryNew.clFieldList(xtbl.BD.Table.NormalFields), .Table = xtbl.BD.Table, .Join = New mdFieldmap.JoinMapEntry("6M", "60", "6M000", "6066M", "6M999", "60999", Nothing, True, False, False, False, False, False)}}
            }
            Dim oDS = New clDataEngine.clRowStream(oDataBlock.GetDataEngine, qliLevels, OPQuery.Where, OPQuery.Sort, -1, False, True, False, enSqlFlags.None)

            oDS.Start()
            Dim oRow As clRowData = Nothing

            ' The progress maximum is the distinct count of 6066M from a deep clone, so BooksQuery
            ' itself stays unchanged. The parent grows by a fifth of that count: with 42 items, 42
            ' \ 5 = 8 is added to the parent, and the sub-progress runs to 42.
            If oProgress IsNot Nothing Then
                Dim oCountQuery = BooksQuery.CloneDeep
                oCountQuery.Fields.Clear()
                oCountQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6066M", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                Dim iProgressMax As Integer = oDataBlock.GetDataEngine.GetIntFromQuery(oCountQuery, False, Nothing)

                Dim iProgressInc = iProgressMax \ 5
                oProgress.ProgressMax += iProgressInc

                Using oSort = oProgress.SubProgress(iProgressInc, _T("Update Offene Posten", Nothing))
                    oSort.ProgressMax = iProgressMax
                    oSort.Start()
                    Dim i As Integer = 1
                    While oDS.GetNewRow(oRow)

                        ' Every fifth row, for example rows 5 and 10, reports a labelled step such
                        ' as (10/42); all other rows use the quick increment.
                        If i Mod 5 = 0 Then
                            oSort.Increment(1, _TF("({0}/{1})", i, iProgressMax))
                        Else
                            oSort.IncrementQuick(1)
                        End If

                        Dim oOP As New clOpos(oDataBlock, oRow)
                        If oOP.UpdateOpenAmount(lstOPTypes) Then
                            oOP.Save()
                        End If
                        i += 1
                        ' Items saved before the user stops remain saved; the loop ends right
                        ' after the current item.
                        If oSort.UserTerminated Then
                            oSort.Done(False)
                            Exit While
                        End If

                    End While
                    oSort.Done(True)
                End Using
            Else
                ' Runs the same recomputation without any progress reporting.
                While oDS.GetNewRow(oRow)
                    Dim oOP As New clOpos(oDataBlock, oRow)
                    If oOP.UpdateOpenAmount(lstOPTypes) Then
                        oOP.Save()
                    End If
                End While
            End If

        End If

    End Sub

    ''' <summary>
    ''' Key of the booking the item was created from; GetSourceTrans reads it together with Owner.
    ''' </summary>
    <FieldID("6M660")> Public Property SourceTransactionID As String
    ''' <summary>
    ''' Not bound to a field; it only caches the source booking object.
    ''' </summary>
    Public Property SourceTransaction As clFondsTransaction_new

    ''' <summary>
    ''' Kept up to date by UpdateOpenAmount. Positive and negative values come from the booking side
    ''' in Factory.
    ''' </summary>
    <FieldID("6M800")> Public Property OpenAmount As Decimal
    <FieldID("6M803")> Public Property QuotePercentage As Decimal?
    <FieldID("6M724")> Public Property Vertrieb As String

    <FieldJoin("6M619", "6M724", "19")> _
    Public Property BankAccountUsageID As clRowIdentifier
    Private moBankAccountUsage As clBankAccountUsage
    ''' <summary>
    ''' When an ID is set and the cached object is missing or points to another row, the getter
    ''' returns a new clBankAccountUsage without storing it. Only a matching cached object is
    ''' returned as is.
    ''' </summary>
    Public Property BankAccountUsage As clBankAccountUsage
        Get
            If BankAccountUsageID IsNot Nothing Then
                If moBankAccountUsage Is Nothing OrElse moBankAccountUsage.Identifier <> BankAccountUsageID Then
                    Return New clBankAccountUsage(DataBlock, BankAccountUsageID)
                End If
            End If
            Return moBankAccountUsage
        End Get
        Set(value As clBankAccountUsage)
            If value Is Nothing Then
                BankAccountUsageID = Nothing
            Else
                BankAccountUsageID = value.Identifier
            End If
            moBankAccountUsage = value
        End Set
    End Property
    <FieldID("6M802")> Public Property UsageType As Integer?
    ''' <summary>
    ''' Gibt an, ob die Opswährung erhalten bleiben soll oder in Hauswährung umgerechnet wird
    ''' </summary>
    <FieldID("6M804")> Public Property CurrencySelector As enCurrencySelector?
    ''' <summary>
    ''' Implicit values continue from the last explicit one: 0, 1, 2, then 11, 12, then 21, 22.
    ''' GetCurrency switches on these numbers directly.
    ''' </summary>
    Public Enum enCurrencySelector
        <ComponentModel.Description("Oposwährung")> enOposCurrency
        <ComponentModel.Description("Fondswährung")> enFondsCurrency
        <ComponentModel.Description("Hauswährung")> enHomeCurrency
        <ComponentModel.Description("Kundenwunsch/Fonds")> enCustomerAndFonds = 11
        <ComponentModel.Description("Kundenwunsch/Haus")> enCustomerAndHome
        <ComponentModel.Description("Kundenwunsch/Fonds (fixiert)")> enCustomerAndFondsAndCalcExchangeRate = 21
        <ComponentModel.Description("Kundenwunsch/Haus (fixiert)")> enCustomerAndHomeAndCalcExchangeRate
    End Enum

    ''' <summary>
    ''' Account group (field 6166B) of the bank accounts; clDBPatches.4 gives the accounts of group
    ''' 140 the type Finanzkonto.
    ''' </summary>
    Public Enum enAccountType
        enBank = 140
    End Enum
    ''' <summary>
    ''' Plain stored fields; nothing in this class reads ParentID of an item.
    ''' </summary>
    <FieldID("6M66M")> Public Property ParentID As String
    <FieldID("6M801")> Public Property Locked As Boolean
    <FieldID("6M805")> Public Property LockReason As String

    ''' <summary>
    ''' Splits the comma list stored in LockReason and drops empty entries, so "A,,B" yields A and
    ''' B. LockReason goes through MakeText before splitting.
    ''' </summary>
    Public ReadOnly Property LockReasons As List(Of String)
        Get
            Dim lstReasons = New List(Of String)
            lstReasons.AddRange(MakeText(LockReason).Split({","}, StringSplitOptions.RemoveEmptyEntries))
            Return lstReasons
        End Get
    End Property
    ''' <summary>
    ''' Empty reasons are ignored and duplicates are not checked. For example, "X" followed by "Y"
    ''' gives "X,Y", and adding "X" again gives "X,Y,X".
    ''' </summary>
    Public Sub AddLockReason(strHIType As String)
        If Not String.IsNullOrEmpty(strHIType) Then
            If String.IsNullOrEmpty(LockReason) Then
                LockReason = strHIType
            Else
                LockReason &= "," & strHIType
            End If
        End If
    End Sub
    <FieldID("6M806")> Public Property Approved As Date?
    <FieldID("6M807")> Public Property ApprovedBy As String
    ''' <summary>
    ''' Locks the item, records the reason, clears any earlier approval and saves at once.
    ''' </summary>
    Public Sub RequestApproval(strHItype As String)
        Locked = True
        AddLockReason(strHItype)
        Approved = Nothing
        ApprovedBy = Nothing
        Save()
    End Sub
    ''' <summary>
    ''' Unlocks the item and stamps the current time and user, saving at once. LockReason is left
    ''' unchanged.
    ''' </summary>
    Public Sub Approve()
        Locked = False
        Approved = Date.Now
        ApprovedBy = User.UserID
        Save()
    End Sub
    <FieldID("6M808")> Public Property DueDate As Date?
    Public Property TempOpenFWAmount As Decimal?

    ''' <summary>
    ''' Synchronous wrappers block on the async version with no progress, so they always end in the
    ''' dialog branch.
    ''' </summary>
    Friend Shared Function AskDueDate() As Date?
        Return AskDueDate(Nothing)
    End Function

    Friend Shared Function AskDueDate(dSuggestionDate As Date?) As Date?
        Return AskDueDateAsync(Nothing, dSuggestionDate).Result
    End Function

    ''' <summary>
    ''' The message is picked before any default suggestion is filled in, so it reflects whether the
    ''' caller supplied a date.
    ''' </summary>
    Friend Shared Async Function AskDueDateAsync(oProgress As clProgressCallback, dSuggestionDate As Date?) As Task(Of Date?)
        Dim strTitle As String = _T("Fälligkeitstermin")

        Dim strMessage As String
        If dSuggestionDate IsNot Nothing Then
            strMessage = _T("Wählen Sie einen Fälligkeitstermin aus oder geben ein Datum ein.")
        Else
            strMessage = _T("Geben Sie einen Fälligkeitstermin ein")
        End If

        Dim result As Windows.Forms.DialogResult

        ' Without a suggestion, the next bank working day after today is proposed. It is passed
        ' through the enManipulatePaymentDueDate event so handlers can replace DueDate in the args
        ' object.
        If dSuggestionDate Is Nothing Then
            Dim oDueDateArgs As New mdBaseScripts.clManipulatePaymentDueDateArgs With {.DueDate = GetNextPossibleBankWorkDay(Date.Today.AddDays(1))}
            DataChangeEventMgr.eAgenturEvent(SessionInfo.DataBlock, clDataChangeEventMgr.enAction.enManipulatePaymentDueDate, {oDueDateArgs})
            dSuggestionDate = oDueDateArgs.DueDate
        End If


        ' The handler path shows a date input part and parses its result. The suggestion is not
        ' handed to that part.
        If oProgress IsNot Nothing AndAlso oProgress.HasUserActionHandler Then
            Dim oPart As New clUserInteraction.clPart("duedate") With {.Title = strTitle, .Message = strMessage, .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield, .FieldType = enFieldType.enDate}

            result = Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {oPart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
            If result = Windows.Forms.DialogResult.OK Then
                Return MakedateNullable(oPart.Result)
            Else
                Return Nothing
            End If
        Else
            ' On OK the date comes back through dSuggestionDate; any other result gives Nothing.
            result = DateInputBox(strTitle, strMessage, dSuggestionDate)
            If result = Windows.Forms.DialogResult.OK Then
                Return dSuggestionDate
            Else
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Hole Geldkonto
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function AskAccount(oDataBlock As clDataBlock, strOwner As String, strCurrency As String, Parent As clFormWrapper, Optional nDefault As Integer = 0) As Integer?
        ' Passes no progress callback, so the selection always goes through the combo dialog.
        Return AskAccountAsync(oDataBlock, Nothing, strOwner, strCurrency, Parent, nDefault).Result
    End Function

    Friend Shared Function AskUsageType(oDataBlock As clDataBlock, strOwner As String, Parent As clFormWrapper) As Integer?
        Return AskUsageTypeAsync(oDataBlock, Nothing, strOwner, Parent).Result
    End Function

    Friend Shared Function AskCurrencySelector(oDataBlock As clDataBlock, strOwner As String, Parent As clFormWrapper) As enCurrencySelector?
        Return AskCurrencySelectorAsync(oDataBlock, Nothing, strOwner, Parent).Result
    End Function
    ''' <summary>
    ''' Offers the owner's BT rows whose account group 6166B is the bank group. Through the handler,
    ''' a single account is returned without asking, and no accounts give Nothing.
    ''' </summary>
    Friend Shared Async Function AskAccountAsync(oDataBlock As clDataBlock, oProgress As clProgressCallback, strOwner As String, strCurrency As String, Parent As clFormWrapper, Optional nDefault As Integer = 0) As Task(Of Integer?)
        Dim oQuery As New clSQLQueryNew(xtbl.BT.Table, enSqlFlags.None)
        oQuery.Fields.AddRange(New String() {"61000", "61000", "61001", "61000"})
        oQuery.Where.AddSimplePart("61999", strOwner)
        oQuery.Where.AddSimplePart("6166B", enAccountType.enBank)

        ' The result is indexed as a two-dimensional array: column 0 is the option key, and
        ' columns 1 and 2 form the label.
        Dim oKonten = oDataBlock.GetDataEngine.GetListFromQuery(oQuery, False, False, Nothing, True, -1)
        Dim pt = _TF("Bankkonto für {0}", strOwner)
        Dim pt2 = _TF("Bankkonto {0}", strCurrency)

        If oProgress IsNot Nothing AndAlso oProgress.HasUserActionHandler Then
            Dim lstOptions = New List(Of KeyValuePair(Of String, String))

            For i = 0 To oKonten.GetUpperBound(0)
                lstOptions.Add(New KeyValuePair(Of String, String)(MakeText(oKonten(i, 0)), _TF("Konto {0} {1}", MakeText(oKonten(i, 1)), MakeText(oKonten(i, 2)))))
            Next

            If lstOptions.Count = 1 Then
                Dim oPair = lstOptions.First
                Return MakeIntNullable(oPair.Key)
            ElseIf lstOptions.Count = 0 Then
                Return Nothing
            End If

            Dim oPart As New clUserInteraction.clPart("account") With {.Title = pt2, .Message = pt, .PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption, .Options = lstOptions}

            ' Dialog results other than OK and Cancel fall through to the combo dialog below.
            Select Case Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {oPart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                Case Windows.Forms.DialogResult.OK
                    Return MakeInt(oPart.Result)
                Case Windows.Forms.DialogResult.Cancel
                    Return Nothing
            End Select
        End If

        Dim pw As String = ""
        ' nDefault is passed as the preselected key, and the chosen key comes back in pw.
        If frmComboBoxBox.AskFixedList(pt, pt2, oKonten, nDefault.ToString(), pw, Parent?.Form, frmComboBoxBox.enStyle.enCombo, True) Then
            Return MakeIntNullable(pw)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Uses the KontoZweck lookup list with "0" as the preselected value; an unparsable answer
    ''' turns into Nothing through MakeIntNullable.
    ''' </summary>
    Friend Shared Async Function AskUsageTypeAsync(oDataBlock As clDataBlock, oProgress As clProgressCallback, strOwner As String, Parent As clFormWrapper) As Task(Of Integer?)
        Dim pt = _T("Zweck", Nothing)
        Dim msg = _T("zweck_forabrechnung", Nothing)
        Dim listdef = "lookup,KontoZweck"
        Dim defOption = "0"

        If oProgress IsNot Nothing AndAlso oProgress.UserActionHandler IsNot Nothing Then
            Dim oPart As New clUserInteraction.clPart("usagetype") With {.Title = msg, .Message = pt, .PartType = clUserInteraction.clPart.enInteractionPartType.ListOption, .List = listdef, .Result = defOption}

            Select Case Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {oPart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                Case Windows.Forms.DialogResult.OK
                    Return MakeIntNullable(oPart.Result)
                Case Else
                    Return Nothing
            End Select
        Else
            ' When Parent is Nothing, the progress callback's Parent is used as the dialog owner,
            ' if there is one.
            Return MakeIntNullable(frmComboBoxBox.AskEx(oDataBlock, pt, msg, listdef, defOption, If(Parent, oProgress?.Parent), frmComboBoxBox.enStyle.enCombo, ""))
        End If


    End Function

    ''' <summary>
    ''' Lists the enCurrencySelector values and converts the chosen number back to the enum; an
    ''' empty answer stays Nothing.
    ''' </summary>
    Friend Shared Async Function AskCurrencySelectorAsync(oDataBlock As clDataBlock, oProgress As clProgressCallback, strOwner As String, Parent As clFormWrapper) As Task(Of enCurrencySelector?)
        Dim pt = _T("Währung", Nothing)
        Dim msg = _T("Währungsauswahl", Nothing)
        Dim listdef = "Enum,clOpos.enCurrencySelector"
        Dim defOption = "0"

        If oProgress IsNot Nothing AndAlso oProgress.UserActionHandler IsNot Nothing Then
            Dim oPart As New clUserInteraction.clPart("currencyselection") With {.Title = msg, .Message = pt, .PartType = clUserInteraction.clPart.enInteractionPartType.ListOption, .List = listdef, .Result = defOption}

            Select Case Await oProgress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {oPart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
                Case Windows.Forms.DialogResult.OK
                    Dim zweck = MakeIntNullable(oPart.Result)
                    Return If(zweck Is Nothing, Nothing, CType(zweck, enCurrencySelector?))
                Case Else
                    Return Nothing
            End Select
        Else
            Dim zweck = MakeIntNullable(frmComboBoxBox.AskEx(oDataBlock, pt, msg, listdef, defOption, If(Parent, oProgress?.Parent), frmComboBoxBox.enStyle.enCombo, ""))
            Return If(zweck Is Nothing, Nothing, CType(zweck, enCurrencySelector?))
        End If

    End Function

    ''' <summary>
    ''' Finds the bookings whose 6066M equals this item's key and whose 60999 equals its owner,
    ''' sorted by 60000.
    ''' </summary>
    Public Function GetAllOposTransactions() As clFondsTransactionCollection
        Dim filTrans = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        filTrans.AddSimplePart("6066M", Key)
        filTrans.AddSimplePart("60999", Owner)
        Dim sort As New clSQLQueryNew.clSortList
        sort.Add("60000", Nothing)
        Return New clFondsTransactionCollection(DataBlock, filTrans, sort)
    End Function

    ''' <summary>
    ''' Berechnet den OpenAmount neu
    ''' </summary>
    ''' <param name="lstFondstransactionTypes"></param>
    Public Function UpdateOpenAmount(Optional lstFondstransactionTypes As List(Of clFondsTransactionType) = Nothing) As Boolean

        ' Reuses the bookings joined by UpdateOPs when present; otherwise it queries them, which
        ' also happens when the row simply has no bookings.
        Dim decOpenAmount As Decimal = 0
        Dim oAllTrans As clFondsTransactionCollection
        If Row.SubRows.Any(Function(oSubRow) oSubRow.TableID = "60") Then
            oAllTrans = New clFondsTransactionCollection(DataBlock)
            For Each RowSubRow In Row.SubRows
                If RowSubRow.TableID = "60" Then
                    oAllTrans.Add(New clFondsTransaction_new(DataBlock, RowSubRow))
                End If
            Next
        Else
            oAllTrans = GetAllOposTransactions()
        End If

        ' Account types are matched by an identifier built from the account number, the booking
        ' owner and table 61.
        If lstFondstransactionTypes IsNot Nothing Then
            For Each oTrans In oAllTrans
                oTrans.AccountType = lstFondstransactionTypes.Find(Function(oType) oType.Identifier.Equals(New clRowIdentifier(oTrans.Account.ToString, oTrans.Owner, "61")))
                oTrans.ContraAccountType = lstFondstransactionTypes.Find(Function(oType) oType.Identifier.Equals(New clRowIdentifier(oTrans.ContraAccount.ToString, oTrans.Owner, "61")))
            Next
        End If


        ' A booking on an OPOS account adds to the amount, and one with an OPOS contra account
        ' subtracts. For example, a 1000 item with a 400 payment booked against the OPOS side
        ' leaves 600. Any other booking is checked against the source booking's OPOS contra
        ' account.
        For Each oTrans In oAllTrans
            If oTrans.AccountType.OPOS Then
                decOpenAmount += oTrans.Value.Value
            ElseIf oTrans.ContraAccountType.OPOS Then
                decOpenAmount -= oTrans.Value.Value
            Else
                ' GetSourceTrans caches the booking, so repeated calls in this loop read it only
                ' once.
                Dim oSourceTrans = GetSourceTrans(DataBlock)
                If lstFondstransactionTypes IsNot Nothing Then
                    oSourceTrans.AccountType = lstFondstransactionTypes.Find(Function(oType) oType.Identifier.Equals(New clRowIdentifier(oSourceTrans.Account.ToString, oSourceTrans.Owner, "61")))
                    oSourceTrans.ContraAccountType = lstFondstransactionTypes.Find(Function(oType) oType.Identifier.Equals(New clRowIdentifier(oSourceTrans.ContraAccount.ToString, oSourceTrans.Owner, "61")))
                End If
                ' Takes the source's OPOSContraAccount from its account side when that is OPOS,
                ' otherwise from its contra side. With 1200 found there, a booking on account 1200
                ' adds its value, one with contra account 1200 subtracts, and any other booking is
                ' ignored.
                Dim iOposContraAccount As Integer? = If(If(oSourceTrans.AccountType.OPOS, oSourceTrans.AccountType.OPOSContraAccount, Nothing), If(oSourceTrans.ContraAccountType.OPOS, oSourceTrans.ContraAccountType.OPOSContraAccount, Nothing))
                If iOposContraAccount.HasValue AndAlso iOposContraAccount.Value = oTrans.Account.Value Then
                    decOpenAmount += oTrans.Value.Value
                ElseIf iOposContraAccount.HasValue AndAlso iOposContraAccount.Value = oTrans.ContraAccount.Value Then
                    decOpenAmount -= oTrans.Value.Value
                End If
            End If

        Next

        ' OpenAmount is assigned only when it differs, and True tells the caller that a save is
        ' needed.
        If OpenAmount <> decOpenAmount Then
            OpenAmount = decOpenAmount
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Clears and saves the link on every booking before the item row is deleted. The unlinked
    ''' bookings are returned to the caller.
    ''' </summary>
    Public Function Delete() As clFondsTransactionCollection
        Dim oTrans = GetAllOposTransactions()
        For Each oTransRow In oTrans
            oTransRow.OposID = Nothing
            oTransRow.Save()
        Next
        MyBase.Delete()
        Return oTrans
    End Function

    ''' <summary>
    ''' Reloads from table BD by SourceTransactionID and Owner when nothing is cached or the cached
    ''' key differs.
    ''' </summary>
    Public Function GetSourceTrans(oDatablock As clDataBlock) As clFondsTransaction_new
        If SourceTransaction Is Nothing OrElse SourceTransaction.Key <> SourceTransactionID Then
            SourceTransaction = New clFondsTransaction_new(oDatablock, oDatablock.QueryRow(New clRowIdentifier(SourceTransactionID, Owner, xtbl.BD.Table), False))
        End If
        Return SourceTransaction
    End Function

    ''' <summary>
    ''' With 0 the source booking's foreign currency is used if it has one, otherwise its currency.
    ''' With 1 the fund currency is used, and with 2 the home currency. For 11, 12, 21 and 22 the
    ''' usage currency wins; if it is empty, 11 and 21 fall back to the fund currency and 12 and 22
    ''' to the home currency. An unset selector matches no numbered case and reaches Case Else.
    ''' </summary>
    Public Function GetCurrency(DataBlock As clDataBlock, oUsage As clBankAccountUsage) As String
        Select Case CurrencySelector
            Case 0
                Dim oSourceTrans = GetSourceTrans(DataBlock)
                If oSourceTrans.IsForeignValue Then
                    Return oSourceTrans.ForeignCurrency
                End If
                Return oSourceTrans.Currency

            Case 1
                Return GetFonds(DataBlock, Owner).AccountingMandator.Currency
            Case 2
                Return GetFonds(DataBlock, Owner).AccountingMandator.HomeCurrency
            Case 11, 12, 21, 22
                If oUsage Is Nothing Then
                    'Zahlung teilverbucht, Usage eher unbekannt
                    Return Nothing
                ElseIf IsNotEmpty(oUsage.Currency) Then
                    Return oUsage.Currency
                Else
                    If CurrencySelector = enCurrencySelector.enCustomerAndFonds OrElse CurrencySelector = enCurrencySelector.enCustomerAndFondsAndCalcExchangeRate Then
                        Return GetFonds(DataBlock, Owner).AccountingMandator.Currency
                    Else
                        Return GetFonds(DataBlock, Owner).AccountingMandator.HomeCurrency
                    End If

                End If
            Case Else
                Return GetSourceTrans(DataBlock).Currency
        End Select
    End Function

    ''' <summary>
    ''' Always clears 6M619 on the row. A missing 6M803 counts as 100. Only at 100 is the row added
    ''' to the bulk save and True returned; for example, a value of 50 returns False and leaves the
    ''' change unsaved.
    ''' </summary>
    Public Shared Function DeleteOPZK(oBulkSave As clRowObjectsBulk, oOP As clRowData) As Boolean
        oOP.SetFieldData("6M619", Nothing, False)
        If Coalesce(oOP.FieldData("6M803", Nothing).ValueDecimalNullable, 100D) = 100D Then
            oOP.SaveBulk(oBulkSave)
            Return True
        End If
        Return False
    End Function

End Class
