' Keeps a most-recent-first list of items that is saved as one text setting under a given name and
' reloaded from it. The constructor loads stored entries through the supplied deserializer, and
' Add, or Remove when it finds the item, writes the whole list back through the serializer. Each
' item's text is stored followed by a fixed delimiter, so serialized text must not contain that
' delimiter. Callers can bind to or enumerate the underlying BindingList directly.
Option Explicit On

Imports eAgentur
Namespace Global.garveLin
    Public Class clPersistentList(Of T As IComparable)
        Implements IEnumerable(Of T)


        Public List As New System.ComponentModel.BindingList(Of T)
        Private mstrName As String
        Private mlMaxEntries As Integer
        Private Const delimiter As String = "<queryentry>"
        Public DeSerializer As Func(Of String, T)
        Public Serializer As Func(Of T, String)
        Public Comparer As Func(Of T, T, Boolean)

        Public Sub New(ByVal strName As String, ByVal fSerializer As Func(Of T, String), ByVal fDeSerializer As Func(Of String, T), ByVal fComparer As Func(Of T, T, Boolean), Optional ByVal lListSize As Integer = 50)
            Me.mstrName = strName
            Me.DeSerializer = fDeSerializer
            Me.Serializer = fSerializer
            Me.Comparer = fComparer
            DeSerialize()
            Me.mlMaxEntries = lListSize
        End Sub

        ''' <summary>
        ''' Moves a duplicate (as judged by Comparer) to the front, or inserts a new item at index 0
        ''' after removing entries 0 through nCurrentPos; e.g. nCurrentPos 2 removes the first three
        ''' entries. When the list is at its limit the last entry is dropped first, even if the item
        ''' turns out to be a duplicate. Returns 0 in every case.
        ''' </summary>
        Public Function Add(ByVal item As T, ByVal nCurrentPos As Integer) As Integer

            If Me.List.Count >= mlMaxEntries Then
                Me.List.RemoveAt(Me.List.Count - 1)
            End If

            Dim existingItem = Me.List.FirstOrDefault(Function(j) Me.Comparer(item, j))
            If existingItem Is Nothing Then
                If nCurrentPos > 0 Then
                    For i = nCurrentPos To 0 Step -1
                        Me.List.RemoveAt(i)
                    Next
                End If
                Me.List.Insert(0, item)
                Serialize()
                Return 0
            Else
                Dim iIndex = List.IndexOf(existingItem)
                List.RemoveAt(iIndex)
                List.Insert(0, existingItem)
                Serialize()
                Return 0
            End If

        End Function

        Friend Sub Remove(ByVal item As T)
            If Me.Contains(item) Then
                List.Remove(item)
                Me.Serialize()
            End If
        End Sub

        ''' <summary>
        ''' Uses the list's default equality, not Comparer.
        ''' </summary>
        Friend Function Contains(ByVal item As T) As Boolean
            Return list.Contains(item)
        End Function

        Public Sub Serialize()
            Dim sbValue As New System.Text.StringBuilder
            For Each Item In List
                sbValue.Append(Me.Serializer(Item))
                sbValue.Append(delimiter)
            Next
            SetSetting(mstrName, sbValue.ToString, String.Empty)
        End Sub

        Public Sub DeSerialize()
            Dim strStream As String = mdRegistry.GetSetting(mstrName, String.Empty, String.Empty)
            Me.Clear()
            Try
                ' E.g. "a<queryentry>b<queryentry>" splits into "a" and "b"; empty pieces are
                ' skipped.
                Dim strQueryParts = strStream.Split(New String() {delimiter}, StringSplitOptions.RemoveEmptyEntries)
                For Each strQuery As String In strQueryParts
                    If Not String.IsNullOrEmpty(strQuery) Then
                        Me.List.Add(Me.DeSerializer(strQuery))
                    End If
                Next
                Exit Sub
            Catch ex As Exception
                Me.Clear()
            End Try
        End Sub

        Public Sub Clear()
            Me.List.Clear()
        End Sub

        Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Return List.GetEnumerator
        End Function

    End Class
End Namespace
