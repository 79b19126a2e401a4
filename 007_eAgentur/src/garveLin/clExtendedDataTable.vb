' Extends DataTable with at most one summary row, whose cells hold sums or averages of the other
' rows, and supplies a read-only, sortable, filterable list over the table for data binding.
' NewSummaryRow sets a flag so that NewRowFromBuilder builds a clSummaryDataRow. Adding that row
' to Rows records it as SummaryRow and fills its cells from the table's DefaultBindingSource.
' AddSum and AddAverage register per-column summary functions on the row, and UpdateValues writes
' each function's result into its column. The binding source wraps a clBindingListView of the
' table's DefaultView, keeps summary rows visible through any filter and last in any sort,
' recomputes the summary row whenever Filter is set, and rebuilds its sort index on every list
' change.
Imports eAgentur
Imports System.ComponentModel

Namespace Global.garveLin
Public Class clExtendedDataTable
    Inherits DataTable

    ''' <summary>
    ''' True only while NewSummaryRow is inside NewRow, so that NewRowFromBuilder knows which row
    ''' type to build; every other NewRow call yields an ordinary DataRow.
    ''' </summary>
    Private mbInsideCreateSummaryRow As Boolean = False
    ''' <summary>
    ''' Set in OnRowChanging when a clSummaryDataRow is added, not when it is merely created, so a
    ''' row from NewSummaryRow that is never added leaves HasSummaryRow False.
    ''' </summary>
    Private moSummaryRow As clSummaryDataRow

    Public ReadOnly Property HasSummaryRow() As Boolean
        Get
            Return (moSummaryRow IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property SummaryRow() As clSummaryDataRow
        Get
            Return moSummaryRow
        End Get
    End Property

    ''' <summary>
    ''' The summary row is built through the normal NewRow path so that DataTable supplies the
    ''' DataRowBuilder; the caller must still add the returned row to Rows before it becomes
    ''' SummaryRow.
    ''' </summary>
    Public Function NewSummaryRow() As clSummaryDataRow
        mbInsideCreateSummaryRow = True
        ' DataTable.NewRow calls NewRowFromBuilder, which sees the flag set just above, so this
        ' cast succeeds.
        Dim oCreatedRow = CType(Me.NewRow(), clExtendedDataTable.clSummaryDataRow)
        mbInsideCreateSummaryRow = False
        Return oCreatedRow
    End Function

    ''' <summary>
    ''' Chooses the row class per call: a summary row while the flag is set, otherwise the base
    ''' DataRow.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
        Dim oNewRow As DataRow
        If mbInsideCreateSummaryRow Then
            oNewRow = New clSummaryDataRow(builder, Me)
        Else
            oNewRow = MyBase.NewRowFromBuilder(builder)
        End If
        Return oNewRow
    End Function

    ''' <summary>
    ''' Enforces the single-summary-row rule while a row is added; the exception propagates out of
    ''' Rows.Add, so a second summary row is refused.
    ''' </summary>
    Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add Then
            If TypeOf e.Row Is clSummaryDataRow Then
                ' A second Add of any clSummaryDataRow, including the same instance again, fails
                ' here because the reference is already set.
                If moSummaryRow IsNot Nothing Then
                    Throw New ArgumentException("Es wurde bereits eine clSummaryDataRow hinzugefügt")
                End If
                ' Recorded before the base raises RowChanging, so handlers of that event already
                ' see HasSummaryRow as True.
                moSummaryRow = DirectCast(e.Row, clSummaryDataRow)
            End If
        End If
        MyBase.OnRowChanging(e)
    End Sub

    ''' <summary>
    ''' Fills the summary row once it is in the table, so the binding list can already contain it
    ''' when the values are computed.
    ''' </summary>
    Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add Then
            If TypeOf e.Row Is clSummaryDataRow Then

                ' apply filter if not already

                If String.IsNullOrEmpty(DefaultBindingSource.Filter) Then

                    ' With no filter, RefreshList reloads every DataView row, so the list includes
                    ' rows added after the binding source was built, the new summary row among
                    ' them, before UpdateValues reads it.
                    DefaultBindingSource.ApplyFilter()

                End If

                ' Writes each registered summary into its column; a row added before any AddSum or
                ' AddAverage has no definitions yet, so nothing is written.
                DirectCast(e.Row, clSummaryDataRow).UpdateValues(DefaultBindingSource)
            End If
        End If

        MyBase.OnRowChanged(e)
    End Sub

    ''' <summary>
    ''' Created together with the table and shared by the summary row (AddSum, AddAverage,
    ''' OnRowChanged) as the source of the rows to summarise.
    ''' </summary>
    Friend ReadOnly Property DefaultBindingSource() As clExtendedDataTableBindingSource
        Get
            Return _DefaultBindingSource
        End Get
    End Property

    ''' <summary>
    ''' Passing Me from a field initializer hands the binding source this table while construction
    ''' is still running; the binding source reads only its DefaultView at that point.
    ''' </summary>
    Private _DefaultBindingSource As New clExtendedDataTableBindingSource(Me, "")

    ''' <summary>
    ''' Holds the summary definitions for one table; each definition owns one column, and
    ''' UpdateValues overwrites that column's cell with the computed value.
    ''' </summary>
    Public Class clSummaryDataRow
        Inherits DataRow

        Protected dt As clExtendedDataTable
        ''' <summary>
        ''' Evaluated in insertion order by UpdateValues; two definitions on the same column both
        ''' run, and the later one's value is the one left in the cell.
        ''' </summary>
        Private moSummaryRowDefinitions As New List(Of SummaryFunction)

        ''' <summary>
        ''' Base for one computed cell: it fixes a column index at construction, and subclasses
        ''' compute a value from a binding source's list.
        ''' </summary>
        Public MustInherit Class SummaryFunction
            Public DisplayName As String

            Protected moDataTable As clExtendedDataTable
            Protected moColumnIndex As Integer

            Public ReadOnly Property ColumnIndex() As Integer
                Get
                    Return moColumnIndex
                End Get
            End Property

            ''' <summary>
            ''' Receives the list to summarise rather than reading the table directly, so the result
            ''' follows the current filter of that source.
            ''' </summary>
            Friend MustOverride Function CalculateValue(ByVal bindingSource As clExtendedDataTableBindingSource) As Object

            ''' <summary>
            ''' The index is resolved by the caller, for example with Columns.IndexOf, so an unknown
            ''' column name arrives here as -1.
            ''' </summary>
            Public Sub New(ByVal dt As clExtendedDataTable, ByVal ColumnIndex As Integer, ByVal DisplayName As String)
                Me.moDataTable = dt
                ' Rejects the -1 that Columns.IndexOf returns for an unknown name, so a bad column
                ' fails when the definition is created instead of later in UpdateValues.
                If ColumnIndex = -1 Then
                    Throw New System.IndexOutOfRangeException("Die Spalte " & DisplayName & " wurde konnte nicht gefunden werden")
                End If
                moColumnIndex = ColumnIndex
            End Sub
        End Class

        Public Sub New(ByVal builder As System.Data.DataRowBuilder, ByVal dt As clExtendedDataTable)
            MyBase.New(builder)
            Me.dt = dt
        End Sub

        ''' <summary>
        ''' Totals one column over every list entry except the last.
        ''' </summary>
        Public Class Sum
            Inherits SummaryFunction

            Public Sub New(ByVal dt As clExtendedDataTable, ByVal ColumnName As String, ByVal DisplayName As String)
                MyBase.New(dt, dt.Columns.IndexOf(ColumnName), DisplayName)
            End Sub

            ''' <summary>
            ''' Reads rows from bindingSource.List, the filtered but unsorted view, so the sorted
            ''' order seen through Item has no effect on the result.
            ''' </summary>
            Friend Overrides Function CalculateValue(ByVal bindingSource As clExtendedDataTableBindingSource) As Object
                Dim dResult As Double = 0

                ' Stops one short of the end, leaving out the last list entry as the summary row.
                ' With Count 4, entries 0 to 2 are added; with Count 1 or 0 the loop does not run
                ' and the result is 0.
                For i As Integer = 0 To bindingSource.Count - 2
                    Dim dValue As Double = mdTypes.MakeDouble(DirectCast(bindingSource.List.Item(i), DataRowView).Row(Me.ColumnIndex), Nothing)
                    dResult += dValue
                Next

                Return dResult
            End Function
        End Class

        ''' <summary>
        ''' Averages one column over every list entry except the last, counting only non-null cells.
        ''' </summary>
        Public Class Avg
            Inherits SummaryFunction

            Public Sub New(ByVal dt As clExtendedDataTable, ByVal ColumnName As String, ByVal DisplayName As String)
                MyBase.New(dt, dt.Columns.IndexOf(ColumnName), DisplayName)
            End Sub

            Friend Overrides Function CalculateValue(ByVal bindingSource As clExtendedDataTableBindingSource) As Object
                Dim dResult As Double = 0
                Dim iValueCount As Integer = 0

                ' Same range as Sum: the last list entry is left out as the summary row.
                For i As Integer = 0 To bindingSource.Count - 2
                    Dim rowValue = DirectCast(bindingSource.List.Item(i), DataRowView).Row(Me.ColumnIndex)
                    ' DBNull cells are skipped and not counted, so they do not pull the mean
                    ' towards zero; values 2, DBNull and 4 give (2 + 4) / 2 = 3.
                    If rowValue IsNot DBNull.Value Then
                        Dim dValue As Double = mdTypes.MakeDouble(rowValue, Nothing)
                        dResult += dValue
                        iValueCount += 1
                    End If
                Next

                ' With no non-null values, 0.0 is returned instead of dividing by zero.
                Return If(iValueCount > 0, dResult / iValueCount, 0.0)
            End Function
        End Class

        ''' <summary>
        ''' Called after the summary row is added and on every Filter change, so the cells always
        ''' reflect the list that was passed in.
        ''' </summary>
        Friend Sub UpdateValues(ByVal bindingSource As clExtendedDataTableBindingSource)

            For Each oSummaryDefinition In moSummaryRowDefinitions
                Me(oSummaryDefinition.ColumnIndex) = oSummaryDefinition.CalculateValue(bindingSource)
            Next

        End Sub

        ''' <summary>
        ''' The definition is appended to the list that UpdateValues reads; the cell receives its
        ''' value at the next UpdateValues, for example on the next Filter change.
        ''' </summary>
        Public Sub AddSum(ByVal ColumnName As String, ByVal DisplayName As String)
            Dim oSummary As New Sum(dt, ColumnName, DisplayName)
            moSummaryRowDefinitions.Add(oSummary)
            oSummary.CalculateValue(dt.DefaultBindingSource)
        End Sub

        ''' <summary>
        ''' Works like AddSum, but registers an Avg definition for the column.
        ''' </summary>
        Public Sub AddAverage(ByVal ColumnName As String, ByVal DisplayName As String)
            Dim oSummary As New Avg(dt, ColumnName, DisplayName)
            moSummaryRowDefinitions.Add(oSummary)
            oSummary.CalculateValue(dt.DefaultBindingSource)
        End Sub

    End Class

End Class

''' <summary>
''' A read-only view over a DataTable for binding: every edit member either refuses or throws. Reads
''' go through an internal clBindingListView, and an optional index array maps positions to sorted
''' ones.
''' </summary>
Friend Class clExtendedDataTableBindingSource
    Implements IList, IBindingListView, IBindingListViewEx

    Private moDataTable As DataTable

    Private WithEvents moDataView As clBindingListView(Of DataRowView)

    Private moListSortDescriptionCollection As New List(Of ComponentModel.ListSortDescription)
    Private mnSortDirection As ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Ascending
    Private moSortProperty As PropertyDescriptor

    ''' <summary>
    ''' Pairs of original view position and row, in display order; Nothing until UpdateSorting first
    ''' runs, in which case Item indexes the view directly.
    ''' </summary>
    Private mArrSort As KeyValuePair(Of Integer, DataRowView)()

    ''' <summary>
    ''' Only the table and its DefaultView are used; dataMember is not read.
    ''' </summary>
    Public Sub New(ByVal dataSource As DataTable, ByVal dataMember As String)
        Me.moDataTable = dataSource
        moDataView = New clExtendedDataTableBindingListView(dataSource.DefaultView)
    End Sub

    Public ReadOnly Property AllowEdit() As Boolean Implements IBindingList.AllowEdit
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowNew() As Boolean Implements IBindingList.AllowNew
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowRemove() As Boolean Implements IBindingList.AllowRemove
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return moDataView.Count
        End Get
    End Property

    Public Event FilterChanged()

    ''' <summary>
    ''' Reading and writing both go to the wrapped view; setting the filter then recomputes the
    ''' summary row from the newly filtered list.
    ''' </summary>
    Public Overloads Property Filter() As String Implements IBindingListView.Filter
        Get
            Return moDataView.Filter
        End Get
        Set(ByVal Value As String)
            moDataView.Filter = Value
            ' Requires the table to be a clExtendedDataTable that already has a summary row;
            ' otherwise the cast or the call on SummaryRow throws.
            DirectCast(moDataTable, clExtendedDataTable).SummaryRow.UpdateValues(Me)
            RaiseEvent FilterChanged()
        End Set
    End Property

    Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsSorted() As Boolean Implements IBindingList.IsSorted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Maps a display position to a view position through mArrSort when one exists. With mArrSort =
    ''' [(2, r2), (0, r0), (1, r1)], Item(0) returns view item 2. The setter ignores the value.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Integer) As Object Implements IList.Item
        Get

            ' No sort index has been built yet, so display order equals the view's order.
            If mArrSort Is Nothing Then
                ' default-functionality deactivated
                If moDataView.Count <= index Then Return Nothing
                Return moDataView.Item(index)
            Else
                ' default-functionality activated

                Dim iIndex As Integer
                ' A position past the end of the sort array yields Nothing rather than an
                ' exception.
                If index < mArrSort.Length Then
                    iIndex = mArrSort(index).Key
                Else
                    Return Nothing
                End If

                ' The view can shrink after the sort array was built; such stale positions yield
                ' Nothing.
                If moDataView.Count <= iIndex Then Return Nothing
                Return moDataView.Item(iIndex)
            End If
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Public ReadOnly Property SortDescriptions() As ListSortDescriptionCollection Implements IBindingListView.SortDescriptions
        Get
            Return New ListSortDescriptionCollection(moListSortDescriptionCollection.ToArray)
        End Get
    End Property

    Public ReadOnly Property SortDirection() As ListSortDirection Implements IBindingList.SortDirection
        Get
            Return mnSortDirection
        End Get
    End Property

    Public ReadOnly Property SortProperty() As PropertyDescriptor Implements IBindingList.SortProperty
        Get
            Return moSortProperty
        End Get
    End Property

    ''' <summary>
    ''' Clears the sort property, so the next UpdateSorting keeps view order, but mArrSort stays as
    ''' it is until that call.
    ''' </summary>
    Public Sub RemoveSort() Implements IBindingList.RemoveSort
        moSortProperty = Nothing

        moListSortDescriptionCollection.Clear()

    End Sub

    ''' <summary>
    ''' Sorts on one property. Each call appends another description, so SortDescriptions grows
    ''' until RemoveSort clears it, while only the latest property and direction drive the order.
    ''' </summary>
    Private Sub IBindingList_ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort
        moSortProperty = [property]
        mnSortDirection = direction

        moListSortDescriptionCollection.Add(New ComponentModel.ListSortDescription(moSortProperty, direction))

        UpdateSorting()

        ' A Reset with index -1 tells bound controls that every position may have moved.
        Dim oChangedEvent As New ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1)
        OnListChanged(oChangedEvent)
    End Sub

    ''' <summary>
    ''' Rebuilds mArrSort from the current view: first in view order, then sorted on moSortProperty
    ''' if one is set.
    ''' </summary>
    Public Sub UpdateSorting()
        ' For an empty view this declares an array from 0 to -1, which is an empty array, so
        ' mArrSort becomes empty rather than Nothing.
        Dim arrTemp(0 To moDataView.Count - 1) As KeyValuePair(Of Integer, DataRowView)
        For i As Integer = 0 To arrTemp.Length - 1
            Dim oRow As DataRowView = moDataView.Item(i)
            arrTemp(i) = New KeyValuePair(Of Integer, DataRowView)(i, oRow)
        Next

        If moSortProperty IsNot Nothing Then

            ' The comparison puts summary rows last in both directions and places DBNull first
            ' when ascending and last when descending; other values use Comparer.Default.
            Array.Sort(arrTemp, New Comparison(Of KeyValuePair(Of Integer, DataRowView))(Function(x1 As KeyValuePair(Of Integer, DataRowView), x2 As KeyValuePair(Of Integer, DataRowView)) As Integer
                                                                                             Dim iSortMultiplicator = If(mnSortDirection = ComponentModel.ListSortDirection.Ascending, 1, -1)

                                                                                             ' Checked before the direction multiplier is
                                                                                             ' applied, so the summary row stays at the bottom
                                                                                             ' even in a descending sort.
                                                                                             If TypeOf x1.Value.Row Is clExtendedDataTable.clSummaryDataRow Then
                                                                                                 Return 1
                                                                                             ElseIf TypeOf x2.Value.Row Is clExtendedDataTable.clSummaryDataRow Then
                                                                                                 Return -1
                                                                                             End If

                                                                                             Dim objX1 = moSortProperty.GetValue(x1.Value)
                                                                                             Dim objX2 = moSortProperty.GetValue(x2.Value)
                                                                                             ' Reference equality, so two DBNull.Value cells, two
                                                                                             ' Nothing values or the same boxed object compare as
                                                                                             ' equal before any DBNull handling.
                                                                                             If objX1 Is objX2 Then
                                                                                                 Return 0
                                                                                             ElseIf objX1 Is DBNull.Value Then
                                                                                                 Return -1 * iSortMultiplicator
                                                                                             ElseIf objX2 Is DBNull.Value Then
                                                                                                 Return iSortMultiplicator
                                                                                             Else

                                                                                                 ' A comparer result of exactly 1 keeps its sign when
                                                                                                 ' ascending and is flipped when descending; any
                                                                                                 ' other nonzero result is treated as less than.
                                                                                                 Dim iCompareResult = Collections.Comparer.Default.Compare(objX1, objX2)
                                                                                                 If iCompareResult = 0 Then
                                                                                                     Return 0
                                                                                                 ElseIf iCompareResult = 1 Then
                                                                                                     Return iSortMultiplicator
                                                                                                 Else
                                                                                                     Return -1 * iSortMultiplicator
                                                                                                 End If
                                                                                             End If
                                                                                         End Function))
        End If

        ' Replaced only after the sort is complete, so Item never reads a half-sorted array.
        mArrSort = arrTemp
    End Sub

    Private Sub IBindingListView_ApplySort(ByVal sorts As System.ComponentModel.ListSortDescriptionCollection) Implements System.ComponentModel.IBindingListView.ApplySort
        Throw New NotImplementedException()
    End Sub

    Protected Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
        RaiseEvent ListChanged(Me, e)
    End Sub

    Public ReadOnly Property SupportsAdvancedSorting() As Boolean Implements IBindingListView.SupportsAdvancedSorting
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsChangeNotification() As Boolean Implements IBindingList.SupportsChangeNotification
        Get
            Return DirectCast(moDataView, IBindingList).SupportsChangeNotification
        End Get
    End Property

    Public ReadOnly Property SupportsFiltering() As Boolean Implements IBindingListView.SupportsFiltering
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsSearching() As Boolean Implements IBindingList.SupportsSearching
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsSorting() As Boolean Implements IBindingList.SupportsSorting
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return moDataView
        End Get
    End Property

    Public Event ListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs) Implements IBindingList.ListChanged

    Public Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex
        DirectCast(moDataView, IBindingList).AddIndex([property])
    End Sub

    Public Sub Clear() Implements System.Collections.IList.Clear
        Throw New NotImplementedException
    End Sub

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Throw New NotImplementedException
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        Throw New NotImplementedException
    End Sub

    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Throw New NotImplementedException
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        Throw New NotImplementedException
    End Sub

    Public Sub RemoveFilter() Implements System.ComponentModel.IBindingListView.RemoveFilter
        DirectCast(moDataView, IBindingListView).RemoveFilter()
    End Sub

    Public Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex
        DirectCast(moDataView, IBindingList).RemoveIndex([property])
    End Sub

    Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Throw New NotImplementedException
    End Function

    Public Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Throw New NotImplementedException
    End Function

    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return DirectCast(moDataView, IList).Contains(value)
    End Function

    Public Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find
        Return DirectCast(moDataView, IBindingList).Find([property], key)
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return DirectCast(moDataView, IEnumerable).GetEnumerator
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return DirectCast(moDataView, IList).IndexOf(value)
    End Function

    ''' <summary>
    ''' The wrapped list changed, so the sort index is rebuilt first and positions handed to
    ''' listeners match what Item returns.
    ''' </summary>
    Private Sub moDataView_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles moDataView.ListChanged
        ' Runs even when RaiseListChangedEvents is False, so the sort stays current while
        ' notifications are suppressed.
        UpdateSorting()

        ' Lets a caller batch changes without bound controls redrawing each time; nothing here
        ' sends a Reset when the flag is turned back on.
        If Me.RaiseListChangedEvents() Then
            OnListChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the wrapped list: with no filter, every row of the table's DefaultView is reloaded;
    ''' otherwise the base class filtering runs.
    ''' </summary>
    Friend Sub ApplyFilter()
        CType(moDataView, clExtendedDataTableBindingListView).InternalRefreshList()
    End Sub

    Friend ReadOnly Property List() As System.Collections.IList
        Get
            Return moDataView
        End Get
    End Property

    ''' <summary>
    ''' Counts every row of the table, the summary row included, no matter what filter is set.
    ''' </summary>
    Public ReadOnly Property UnfilteredCount() As Integer Implements IBindingListViewEx.UnfilteredCount
        Get
            If moDataTable Is Nothing Then Return 0
            Return moDataTable.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Read only in moDataView_ListChanged, where it gates forwarding of ListChanged.
    ''' </summary>
    Public Property RaiseListChangedEvents As Boolean = True

    ''' <summary>
    ''' Adapts the table's DataView to clBindingListView, taking a snapshot of its rows at
    ''' construction and reloading them in RefreshList.
    ''' </summary>
    Public Class clExtendedDataTableBindingListView
        Inherits clBindingListView(Of DataRowView)

        Private moDataView As DataView

        Public Sub New(ByVal oDataView As DataView)
            moDataView = oDataView
            LoadWithArray(moDataView.Cast(Of DataRowView)())
        End Sub

        ''' <summary>
        ''' Summary rows are always reported visible, so any filter keeps them; for other rows it
        ''' returns Nothing, so no decision is forced here.
        ''' </summary>
        Protected Overrides Function OnBeforeFilterItem(ByVal oItem As DataRowView) As Boolean?
            If TypeOf oItem.Row Is clExtendedDataTable.clSummaryDataRow Then
                Return True
            Else
                Return Nothing
            End If
        End Function

        Protected Overrides Function OnAfterFilterItem(ByVal oItem As System.Data.DataRowView, ByVal bVisible As Boolean) As Boolean
            Return bVisible
        End Function

        ''' <summary>
        ''' With no filter, the list is rebuilt straight from the DataView, so rows added since the
        ''' last load appear; with a filter, the base class rebuilds it.
        ''' </summary>
        Protected Overrides Sub RefreshList()
            If String.IsNullOrEmpty(Filter) Then
                ' The lock is on this list, the same object the binding source exposes as
                ' SyncRoot, so the clear and reload happen as one step for callers that lock
                ' SyncRoot.
                SyncLock Me
                    Me.Clear()
                    Me.AddRange(moDataView.Cast(Of DataRowView)())
                End SyncLock
            Else
                MyBase.RefreshList()
            End If
        End Sub

        ''' <summary>
        ''' Gives the binding source access to the protected RefreshList.
        ''' </summary>
        Friend Sub InternalRefreshList()
            RefreshList()
        End Sub
    End Class
End Class
End Namespace
