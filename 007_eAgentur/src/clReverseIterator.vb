''' <summary>
''' Snapshots a non-generic sequence into a list in reverse, casting each element to T, so both
''' enumerators yield the source items last to first.
''' </summary>
Class clReverseIterator(Of T)
    Implements IEnumerable(Of T)
    Private items As List(Of T)

    Public Sub New(collection As IEnumerable)
        items = New List(Of T)()

        For Each item As Object In collection
            items.Insert(0, CType(item, T))
        Next item
    End Sub

    Public Function GetEnumerator2() As IEnumerator Implements IEnumerable.GetEnumerator
        Return items.GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return items.GetEnumerator()
    End Function
End Class
