''' <summary>
''' Caches values by string key for a fixed lifetime set at construction, with each entry storing
''' its own expiry time. Reading through the default Item property drops an expired entry. When a
''' Factory is set, Item then builds and stores a fresh value; without one, misses and expired keys
''' yield Nothing, the default of T.
''' </summary>
Friend Class clObjectCache(Of T)

    Public Class Entry
        Public Value As T
        Public expireTime As Date
    End Class

    Private cache As New Dictionary(Of String, Entry)
    Private expireTime As New Dictionary(Of String, Date)
    Private maxTTL As TimeSpan
    Public Factory As Func(Of String, T)

    Public Sub New(maxTTL As TimeSpan, Optional oFactory As Func(Of String, T) = Nothing)
        Me.maxTTL = maxTTL
        Me.Factory = oFactory
    End Sub

    Default Public ReadOnly Property Item(key As String) As T
        Get
            Dim entry As Entry = Nothing
            ' An entry expires once its stored time is earlier than Now, and it is removed before
            ' the lookup result is used.
            If cache.TryGetValue(key, entry) AndAlso entry.expireTime < Now Then
                cache.Remove(key)
                entry = Nothing
            End If
            If entry IsNot Nothing Then
                Return entry.Value
            ElseIf Factory IsNot Nothing Then
                Dim newItem = Factory(key)
                Add(key, newItem)
                Return newItem
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Add throws if the key is still present, including an unexpired entry; Item calls it only
    ''' after a miss or a removal.
    ''' </summary>
    Public Sub Add(key As String, oValue As T)
        Dim e = New Entry With {.Value = oValue, .expireTime = Date.Now.Add(maxTTL)}
        cache.Add(key, e)
    End Sub

End Class
