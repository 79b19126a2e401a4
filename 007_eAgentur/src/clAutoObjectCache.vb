''' <summary> Baut den Wert zu einem fehlenden Schlüssel.
''' </summary>
Friend Delegate Function fnNewT(Of T)(ByVal strKey As String) As T

Friend Class clAutoObjectCache(Of T)

    ''' <summary>
    ''' Without a TTL, entries stay for the life of this object and are never evicted.
    ''' </summary>
    Dim cache As New Dictionary(Of String, T)
    Dim expireTime As New Dictionary(Of String, Date)
    Private fnNew As fnNewT(Of T)
    Dim maxTTL As TimeSpan? = Nothing

    Public Sub New(fnNew As fnNewT(Of T))
        Me.fnNew = fnNew
    End Sub

    Public Sub New(fnNew As fnNewT(Of T), maxTTL As TimeSpan)
        Me.fnNew = fnNew
        Me.maxTTL = maxTTL
    End Sub

    ''' <summary>
    ''' Returns the cached value and calls fnNew only when the key is absent, so each key is built
    ''' once per lifetime.
    ''' </summary>
    Public Function Item(key As String) As T
        ' Expiry is checked only when a TTL was given, and removing the entry forces a rebuild
        ' below.
        If maxTTL.HasValue AndAlso cache.ContainsKey(key) AndAlso expireTime.ContainsKey(key) AndAlso expireTime(key) < Date.Now Then
            cache.Remove(key)
        End If
        If Not cache.ContainsKey(key) Then
            Dim newItem = fnNew(key)
            cache.Add(key, newItem)
            If maxTTL.HasValue Then
                expireTime.Add(key, Now.Add(maxTTL.Value))
            End If
            Return newItem
        Else
            Return cache(key)
        End If
    End Function


End Class
