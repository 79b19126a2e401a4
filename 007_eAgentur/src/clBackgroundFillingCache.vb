''' <typeparam name="T">Th type of the value cached</typeparam>
Friend Class clBackgroundFillingCache(Of T)

    Private moCache As New Dictionary(Of String, T)
    Sub New()

    End Sub

    Friend Sub Dispose()
    End Sub


    ''' <summary>
    ''' Returns the cached value for key; on a miss, fetchAction runs while the lock on moCache is
    ''' held and its result is stored, so later calls reuse it.
    ''' </summary>
    Friend Function GetEntry(key As String, fetchAction As Func(Of T), finishedAction As Action) As T
        SyncLock moCache
            Dim lastValue As T = Nothing
            If Not moCache.TryGetValue(key, lastValue) Then
                lastValue = fetchAction.Invoke()
                moCache.Add(key, lastValue)
            End If

            Return lastValue
        End SyncLock
    End Function
End Class
