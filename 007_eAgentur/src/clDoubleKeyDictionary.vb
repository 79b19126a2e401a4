' Dictionary keyed by a pair of values: each overload wraps both keys in a Tuple and delegates to
' the base Dictionary. Lookups therefore rely on Tuple's component-wise equality and hashing, and
' a missing pair throws just as the base indexer does.
Option Explicit On
Option Strict On

Public Class clDoubleKeyDictionary(Of K1, K2, T)
    Inherits Dictionary(Of Tuple(Of K1, K2), T)

    Public Overloads Sub Add(Key1 As K1, Key2 As K2, Value As T)
        MyBase.Add(New Tuple(Of K1, K2)(Key1, Key2), Value)
    End Sub

    Public Overloads Function Item(Key1 As K1, Key2 As K2) As T
        Return MyBase.Item(New Tuple(Of K1, K2)(Key1, Key2))
    End Function

    Public Overloads Function ContainsKey(Key1 As K1, Key2 As K2) As Boolean
        Return MyBase.ContainsKey(New Tuple(Of K1, K2)(Key1, Key2))
    End Function
End Class
