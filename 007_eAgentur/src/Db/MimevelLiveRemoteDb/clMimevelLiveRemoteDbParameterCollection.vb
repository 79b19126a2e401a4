' Keeps command parameters in one List and implements the DbParameterCollection contract on top of
' it. Members that take a position go straight to the list. Members that take a name first find
' the position with IndexOf(String), which compares ParameterName using the VB = operator and
' returns the first match. Add returns the new item's index, Count is the list size, and SyncRoot
' is the collection itself.
Imports System.Data.Common

Namespace Db.MimevelLiveRemoteDb
    ''' <summary>
    ''' Ordered list that accepts only MimevelLiveRemoteDbParameter. Any other item type makes CType
    ''' throw InvalidCastException.
    ''' </summary>
    Friend Class clMimevelLiveRemoteDbParameterCollection
        Inherits DbParameterCollection

        Private moList As New List(Of MimevelLiveRemoteDbParameter)

        ''' <summary>
        ''' The result is the zero-based position, so with two items already present the new one
        ''' returns 2.
        ''' </summary>
        Public Overrides Function Add(value As Object) As Integer
            moList.Add(CType(value, MimevelLiveRemoteDbParameter))
            Return moList.Count - 1
        End Function

        ''' <summary>
        ''' For Each casts each element as it reaches it, so an element of another type throws after
        ''' the earlier elements have already been added.
        ''' </summary>
        Public Overrides Sub AddRange(values As Array)
            For Each oItem As MimevelLiveRemoteDbParameter In values
                Me.Add(oItem)
            Next
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return moList.Contains(CType(value, MimevelLiveRemoteDbParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return Me.IndexOf(value) >= 0
        End Function

        ''' <summary>
        ''' This copies every item into array starting at index, so the target needs at least index
        ''' + Count slots.
        ''' </summary>
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            System.Array.Copy(moList.ToArray, 0, array, index, moList.Count)
        End Sub

        Public Overrides Sub Clear()
            moList.Clear()
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return moList.GetEnumerator
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return moList(index)
        End Function

        ''' <summary>
        ''' A name that matches nothing gives -1, which the List indexer rejects with
        ''' ArgumentOutOfRangeException. RemoveAt and SetParameter by name behave the same way.
        ''' </summary>
        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return moList(Me.IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Throw New NotImplementedException
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            ' FindIndex returns the first match, so when names are duplicated only the earliest
            ' parameter can be reached by name.
            Return moList.FindIndex(Function(x As MimevelLiveRemoteDbParameter) x.ParameterName = parameterName)
        End Function

        ''' <summary>
        ''' Inserting shifts the later items up, so positions returned earlier by Add no longer
        ''' point at the same parameters.
        ''' </summary>
        Public Overrides Sub Insert(index As Integer, value As Object)
            moList.Insert(index, CType(value, MimevelLiveRemoteDbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            moList.RemoveAt(Me.IndexOf(CType(value, MimevelLiveRemoteDbParameter)))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            moList.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            moList.RemoveAt(Me.IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            moList(index) = CType(value, MimevelLiveRemoteDbParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            moList(Me.IndexOf(parameterName)) = CType(value, MimevelLiveRemoteDbParameter)
        End Sub

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return moList.Count
            End Get
        End Property

        ''' <summary>
        ''' Code that locks on SyncRoot shares a single lock for each collection.
        ''' </summary>
        Public Overrides ReadOnly Property SyncRoot() As Object
            Get
                Return Me
            End Get
        End Property
    End Class
End Namespace
