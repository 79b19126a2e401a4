''' <summary>
''' Holds one fund calculation run, identified by calculation profile and period under the table's
''' default owner, together with its list of items. Loading a run from a row reads its items from
''' the BR table by this run's Key and Owner. FindRun returns the stored run for a profile and
''' period, or creates and saves one. AddItem appends items dated from a term. Save first looks for
''' an already stored run with the same profile and period; when one exists, it saves every item
''' under that run instead and returns that run's key.
''' </summary>
<TableID("6H")>
Public Class clFondsCalcRun
    INHERITS clRowObjectsBase

    <FieldID("6H62B")>
    Public Property Period As String


    <FieldID("6H66F")>
    Public Property CalcProfile As String

    Public Property Items As New clBindingListView(Of clFondsCalcItem)

    Public TestMode As Boolean = False

    Sub New()
    End Sub
    Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub
    Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub
    Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)

        Using oQRY = New clSQLQueryNew()
            With oQRY.From
                .Table = xtbl.BR.Table
            End With

            With oQRY.Where
                .AddSimplePart("6I66H", Key)
                .AddSimplePart("6I724", Owner)
            End With

            With oQRY.Sort
                .Add("6I999")
                .Add("6I000")
            End With

            For Each oBR As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(oQRY).Rows
                Dim Item = New clFondsCalcItem(DataBlock, New clRowData(oQRY.From.Table.TableID, oBR))
                ' Items that already carry a transaction ID start unchecked, so CheckedItems
                ' returns only items without one until Checked is changed.
                Item.Checked = Not Item.TransaktionsID.HasValue
                Item.Run = Me
                Items.Add(Item)
            Next
        End Using

    End Sub

    Public Function AddItem(strProduct As String, Term As String) As clFondsCalcItem

        ' A run without a valid identifier gets a key from the 6H counter before the new item is
        ' linked to it.
        If Not IsValidIdentifier(Row) Then
            Row.Key = DataBlock.GetDataEngine.CounterValue(DataBlock, "6H")
        End If
        Dim FCI As New clFondsCalcItem
        FCI.Owner = strProduct
        FCI.Key = FCI.Table.GetCounterValue(DataBlock)
        FCI.Run = Me
        Dim calcterms As New clCalcTerms(Term, 0)

        ' Dates come from clCalcTerms for the term: the item spans the term's first to last date
        ' and is booked on the last date.
        FCI.Startdatum = calcterms.FirstDate
        FCI.Enddatum = calcterms.LastDate
        FCI.Buchungsdatum = calcterms.LastDate
        FCI.RundungStelle = 2

        FCI.FillRowFromProperties()
        Items.Add(FCI)
        Return FCI
    End Function
    Public Function AddItem(oRow As clRowData, term As String) As clFondsCalcItem
        If Not IsValidIdentifier(Row) Then
            Row.Key = DataBlock.GetDataEngine.CounterValue(DataBlock, "6I")
        End If
        Dim calcterms As New clCalcTerms(term, 0)
        Dim FCI As New clFondsCalcItem(DataBlock, oRow)


        ' FirstDay carries over the source row's booking pattern. If its start and booking dates
        ' fell on the same day, the new booking date is the term's first date, otherwise its last
        ' date. A row without a start date never counts as FirstDay.
        Dim FirstDay = FCI.Startdatum.HasValue AndAlso MakeDate(FCI.Startdatum) = MakeDate(FCI.Buchungsdatum)

        FCI.Run = Me
        FCI.Startdatum = calcterms.FirstDate
        FCI.Enddatum = calcterms.LastDate
        If FirstDay Then
            FCI.Buchungsdatum = calcterms.FirstDate
        Else
            FCI.Buchungsdatum = calcterms.LastDate
        End If
        FCI.TransaktionsID = Nothing

        FCI.FillRowFromProperties()

        Items.Add(FCI)
        Return FCI
    End Function
    Public Function GetItem(strFonds As String) As clFondsCalcItem
        For Each oItem In Items
            If oItem.Owner = strFonds Then
                Return oItem
            End If
        Next
        Return Nothing
    End Function
    Public Shared Function FindRun(DataBlock As clDataBlock, strProfileID As String, strPeriod As String) As clFondsCalcRun
        Dim selectQuery = New clSQLQueryNew()
        selectQuery.From.Table = xtbl.BL.Table
        selectQuery.Where.AddSimplePart("6H66F", strProfileID)
        selectQuery.Where.AddSimplePart("6H999", xtbl.BL.Table.DefaultOwner)
        selectQuery.Where.AddSimplePart("6H62B", strPeriod)
        Dim oRow = selectQuery.GetFirstRowData(DataBlock)
        ' When no run matches, a new row with an autocounter key is created, given the profile and
        ' period, and saved before it is returned.
        If oRow Is Nothing Then
            Dim Run = New clFondsCalcRun(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.BL.Table))
            Run.CalcProfile = strProfileID
            Run.Period = strPeriod
            Run.Save(DataBlock)
            Return Run
        Else
            Return New clFondsCalcRun(DataBlock, oRow)
        End If
    End Function
    Public Overrides Function Save(Optional strUserName As String = Nothing) As String
        Dim FoundRun As clFondsCalcRun = Nothing
        If IsNotEmpty(Period) AndAlso IsNotEmpty(CalcProfile) Then
            Dim query As New clSQLQueryNew()

            With query.From
                .Table = xtbl.BL.Table
            End With

            With query.Where
                .AddSimplePart("6H66F", CalcProfile)
                .AddSimplePart("6H999", xtbl.BL.Table.DefaultOwner)
                .AddSimplePart("6H62B", Period)
            End With

            Dim oRowData = query.GetFirstRowData(DataBlock)
            If oRowData IsNot Nothing Then
                FoundRun = New clFondsCalcRun(DataBlock, oRowData)

            End If
        End If
        ' The run row itself is written only when it has a valid identifier and no other stored
        ' run has the same profile and period; a found run keeps its own row unchanged.
        If IsValidIdentifier(Row) AndAlso FoundRun Is Nothing Then
            MyBase.Save(strUserName)
        End If
        If FoundRun Is Nothing Then
            FoundRun = Me
        End If
        ' Items are re-pointed to the found run before saving, so a second run object for the same
        ' profile and period merges its items into the stored one.
        For Each oItem In Items
            oItem.Run = FoundRun
            oItem.Save(DataBlock)
        Next
        For Each deleted In Items.Deleted
            deleted.Delete(DataBlock)
        Next

        Return FoundRun.Key
    End Function

    Public Function CheckedItems() As List(Of clFondsCalcItem)
        Dim Result As New List(Of clFondsCalcItem)
        For Each FCI In Items
            If FCI.Checked Then
                Result.Add(FCI)
            End If
        Next
        Return Result
    End Function
End Class
