' Orders items by a list of sort descriptions and fills a binding list view with row objects
' created from row data; the data block given to the constructor or to AddRange is kept and passed
' into every new row object.
Imports System.ComponentModel

Public Class clGenericSortComparer(Of T)
    Implements IComparer(Of T)
    Dim oList As ListSortDescriptionCollection
    Public Sub New(ByVal oSortList As ListSortDescriptionCollection)
        oList = oSortList
    End Sub 'New

    Public Function Compare(ByVal x As T, ByVal y As T) As Integer _
    Implements IComparer(Of T).Compare
        Dim i As Integer
        For Each oSD As ListSortDescription In oList
            ' Descending keys flip the sign, so one comparison serves both directions.
            Dim iMult As Integer = IIf(oSD.SortDirection = ListSortDirection.Descending, -1, 1)
            Dim xValue As IComparable = TryCast(oSD.PropertyDescriptor.GetValue(x), IComparable)
            Dim yValue As IComparable = TryCast(oSD.PropertyDescriptor.GetValue(y), IComparable)
            ' If both values are missing or not comparable, this key is skipped; if only one is
            ' missing, it sorts first when ascending.
            If xValue IsNot Nothing OrElse yValue IsNot Nothing Then
                If xValue Is Nothing Then Return -iMult
                If yValue Is Nothing Then Return iMult
                ' The first key that differs decides the order. For example, ascending Name then
                ' descending Age gives Age 30 before Age 20 for equal names.
                i = iMult * xValue.CompareTo(yValue)
                If i <> 0 Then Return i
            End If
        Next oSD
        Return 0
    End Function 'IComparer(Of T).Compare

End Class

Public Class clBindingListViewForRowObjects(Of T As clRowObjectsBase)
    Inherits clBindingListView(Of T)


    Protected DataBlock As clDataBlock

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        DataBlock = oDataBlock
    End Sub


    Public Overloads Sub AddRange(oDatabBlock As clDataBlock, items As IEnumerable(Of clRowData))
        ' Replaces any data block set earlier, so rows already in the list keep their old block.
        DataBlock = oDatabBlock
        For Each item As clRowData In items
            ' Reflection calls T's constructor with the data block and the row, so T needs a
            ' constructor that takes those two arguments.
            Dim ro As T = GetType(T).InvokeMember("New", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, {DataBlock, item})
            Add(ro)
        Next
    End Sub

End Class
