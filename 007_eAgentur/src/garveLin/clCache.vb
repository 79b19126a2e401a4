' Keeps keyed cache entries per instance, each tagged with table IDs so that a whole table can be
' invalidated at once. Each instance holds two maps: key to entry, and table ID to key to entry.
' All instances share one queue of weak entry references, and adds, lookups and removals lock on
' that queue. Adding an entry first trims the shared queue once it exceeds 5000 items. Reads
' expire overdue entries lazily, and table invalidation raises CacheChanged and forwards the table
' to MimevelLiveClient on another thread.
Imports eAgentur
Imports System.Collections.Concurrent

Namespace Global.garveLin
Public Class clCache
    Implements IDisposable

    Public Const CachPathSeparator As String = "/"


    ''' <summary>
    ''' Raised by RemoveCacheEntries after a table's entries are removed; oRI is Nothing for
    ''' whole-table clears and the given row for the row overloads of EmptyCache.
    ''' </summary>
    Public Delegate Sub CacheChangedEventHandler(strTableID As String, oRI As clRowIdentifier)
    Public Event CacheChanged As CacheChangedEventHandler


    ''' <summary>
    ''' Holds cached data with its tables and times; mCache points weakly back to the owning cache
    ''' so the shared ExpireEntries can remove it there.
    ''' </summary>
    Public Class clCacheEntry
        Public Data As Object
        Public Tables As IEnumerable(Of String)
        Public Key As String
        Public Timestamp As Integer = Nothing
        ''' <summary>
        ''' Stays 0 until GetCacheEntryRaw first returns the entry.
        ''' </summary>
        Public LastAccess As Integer = Nothing
        Public Duration As Integer = Nothing

        Public mCache As WeakReference

        Public Sub New()
            ' Kept unless AddCacheEntry receives nDuration >= 0.
            Duration = 600000
        End Sub

        ''' <summary>
        ''' Blanking Key makes ExpireEntries discard any queued reference to this entry.
        ''' </summary>
        Public Sub Clear()
            Data = Nothing
            Key = ""
            Timestamp = -1
            Tables = Nothing
            LastAccess = Nothing
            Duration = Nothing
        End Sub

        Friend Function GetCache() As clCache
            ' Returns Nothing once the owning cache has been collected.
            If mCache Is Nothing OrElse mCache.IsAlive = False Then Return Nothing
            Return TryCast(mCache.Target, clCache)
        End Function
    End Class


    ''' <summary>
    ''' dies ist eine Ringliste, wird zeitabhängig überschrieben
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared moCentralCacheRing As New Queue(Of WeakReference(Of clCacheEntry))
    ''' <summary>
    ''' ExpireEntries does nothing until the queue holds more than this; each pass dequeues about a
    ''' twentieth of it.
    ''' </summary>
    Private Const nCapacity As Int16 = 5000

    ''' <summary>
    ''' While the queue has this many items or more, ExpireEntries removes entries instead of
    ''' requeueing them.
    ''' </summary>
    Private Const nMaxEntries As Int16 = 15000

    ''' <summary>
    ''' AddCacheEntry refuses any entry that lists one of these table IDs.
    ''' </summary>
    Private moNoCacheTable As New List(Of String)

    ''' <summary>
    ''' Shared by this cache's entries and by moAllCaches, so neither keeps the cache alive.
    ''' </summary>
    Private moWeakReference As WeakReference

    Public Sub New()

        moWeakReference = New WeakReference(Me)


        moNoCacheTable.Add("78")
        moNoCacheTable.Add("98")
        moNoCacheTable.Add("9A")
        moNoCacheTable.Add("9C")

        moNoCacheTable.Add("A0")
        moNoCacheTable.Add("A1")
        moNoCacheTable.Add("A2")
        moAllCaches.Add(moWeakReference)
    End Sub

    ''' <summary>
    ''' On a hit lReturnTimeStamp gets the stored timestamp; on expiry or when Disabled it gets the
    ''' current time; on a plain miss it is 0.
    ''' </summary>
    Public Function GetCacheEntry(strKey As String, Optional ByRef lReturnTimeStamp As Integer = Nothing) As Object
        Dim oEntry As clCacheEntry
        oEntry = GetCacheEntryRaw(strKey, lReturnTimeStamp)
        If oEntry Is Nothing Then Return Nothing
        Return oEntry.Data
    End Function

    Public Function GetCacheEntry(Of T)(strKey As String) As T
        Dim oEntry As clCacheEntry
        oEntry = GetCacheEntryRaw(strKey)
        ' A miss yields the default of T, e.g. 0 for Integer.
        If oEntry Is Nothing Then Return Nothing
        Return CType(oEntry.Data, T)
    End Function
    Public Function GetCacheEntryOrCreate(Of T)(strKey As String, vTables As IEnumerable(Of String), FactoryDelegate As FactoryDelegate(Of T)) As T
        ' -1 keeps the entry's default duration.
        Return GetCacheEntryOrCreate(Of T)(strKey, vTables, -1, FactoryDelegate)

    End Function

    ''' <summary>
    ''' Lookup and add are separate locked steps, so two callers may both run the factory; bTry =
    ''' True makes the later add return 0 and keep the first entry. A factory result of Nothing is
    ''' returned but not stored.
    ''' </summary>
    Public Function GetCacheEntryOrCreate(Of T)(strKey As String, vTables As IEnumerable(Of String), nDuration As Integer, FactoryDelegate As FactoryDelegate(Of T)) As T

        Dim vData As Object = GetCacheEntry(strKey)
        If vData IsNot Nothing Then
            Return CType(vData, T)
        End If

        Dim oData As T = FactoryDelegate()
        AddCacheEntry(strKey, vTables, oData, True, nDuration)
        Return oData
    End Function

    ''' <summary>
    ''' Returns the current time if vData is Nothing or caching is Disabled, 0 if bTry finds the
    ''' key, -1 if a table is uncacheable, otherwise the new entry's timestamp.
    ''' </summary>
    Public Function AddCacheEntry(strKey As String, vTables As IEnumerable(Of String), vData As Object, Optional bTry As Boolean = False, Optional nDuration As Integer = -1) As Integer
        If vData Is Nothing Then Return RightNow()
        If Me.Disabled Then Return RightNow()

        Dim nResult As Integer

        Try
            ' The lock is shared by every instance because ExpireEntries may remove entries from
            ' other caches.
            Threading.Monitor.Enter(moCentralCacheRing)
            ' Returning here still runs Finally, so the lock is released.
            If bTry AndAlso moLookupHash.ContainsKey(strKey) Then Return 0


            Dim oEntry As New clCacheEntry

            oEntry.Timestamp = RightNow()
            oEntry.Data = vData
            oEntry.Tables = vTables
            oEntry.Key = strKey
            oEntry.mCache = moWeakReference
            If nDuration >= 0 Then
                oEntry.Duration = nDuration
            End If
            nResult = AddCacheEntry(oEntry)
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
        Return nResult
    End Function


    ''' <summary>
    ''' Each EmptyCache overload locks and then calls RemoveCacheEntries; the table forms pass
    ''' Nothing as the row.
    ''' </summary>
    Public Sub EmptyCache(strTable As String)
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            RemoveCacheEntries(strTable, Nothing)
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub

    Public Sub EmptyCache(oTable As TableMap.Entry)
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            RemoveCacheEntries(oTable.TableID, Nothing)
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub

    Public Sub EmptyCache(vTables As IEnumerable(Of TableMap.Entry))
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            For Each oTable In vTables
                RemoveCacheEntries(oTable.TableID, Nothing)
            Next
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub
    Public Sub EmptyCache(vTables As IEnumerable(Of String))
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            For Each strTable In vTables
                RemoveCacheEntries(strTable, Nothing)
            Next
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub

    Public Sub EmptyCache(oRI As clRowIdentifier)
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            ' Removes every entry of the row's table; the row itself is only passed on to
            ' CacheChanged.
            RemoveCacheEntries(oRI.TableID, oRI)
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub

    Public Sub EmptyCache(arrRI As IEnumerable(Of clRowIdentifier))
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            For Each oRI In arrRI
                RemoveCacheEntries(oRI.TableID, oRI)
            Next
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub

    ''' <summary>
    ''' Drops one key without raising CacheChanged or notifying MimevelLiveClient.
    ''' </summary>
    Public Sub Remove(strKey As String)
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            RemoveCacheEntry(strKey)
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try
    End Sub
    ''' <summary>
    ''' Empties only this instance's maps; references in the shared queue stay until ExpireEntries
    ''' dequeues them.
    ''' </summary>
    Public Sub Clear()
        Try
            Threading.Monitor.Enter(moCentralCacheRing)
            moLookupHash.Clear()
            moLookupTableID.Clear()
        Finally
            Threading.Monitor.Exit(moCentralCacheRing)
        End Try

    End Sub

    Public Function Count() As Long
        Try
            ' Read without the lock; any exception gives -1.
            Return moLookupHash.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Function Status() As String
        Try
            ' Prunes collected caches before counting.
            moAllCaches.RemoveAll(Function(kvp) kvp Is Nothing OrElse kvp.IsAlive = False)
            Dim nCaches As Integer = 0
            Dim nEntries As Long = 0

            For Each oWeakRef As WeakReference In moAllCaches
                Dim oCache As clCache = TryCast(oWeakRef.Target, clCache)
                nCaches += 1
                nEntries += oCache.Count
            Next

            ' For example, "2 Caches with 40 Entries, central ring: 120".
            Return $"{nCaches} Caches with {nEntries} Entries, central ring: {moCentralCacheRing.Count}"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            moLookupHash.Clear()
            moLookupTableID.Clear()
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        ' Clears the maps but leaves the weak reference in moAllCaches until Status prunes it
        ' after collection.
        GC.SuppressFinalize(Me)
    End Sub

    Private Function AddCacheEntry(oEntry As clCacheEntry) As Integer

        ' For example, Tables {"A1","X"} is rejected because "A1" is listed.
        If oEntry.Tables.Any(Function(strTable As String) moNoCacheTable.Contains(strTable)) Then
            Return -1 ''NICHT
        End If

        ' Trims the shared queue before the new entry is queued.
        ExpireEntries()

        ' Removing an existing key first unlinks it from its old tables, so a replacement with
        ' different tables leaves no stale links.
        RemoveCacheEntry(oEntry.Key)
        For Each strTable In oEntry.Tables
            Me.LookupTableID(strTable)(oEntry.Key) = oEntry
        Next

        moLookupHash(oEntry.Key) = oEntry
        ' A replaced entry's old queue reference remains, but Clear emptied its Key, so
        ' ExpireEntries drops it.
        clCache.moCentralCacheRing.Enqueue(New WeakReference(Of clCacheEntry)(oEntry))

        Return oEntry.Timestamp
    End Function

    Private Function GetCacheEntryRaw(strKey As String, Optional ByRef lReturnTimeStamp As Integer = Nothing) As clCacheEntry
        ' Reset so that a plain miss reports 0.
        lReturnTimeStamp = Nothing

        If Me.Disabled Then
            lReturnTimeStamp = RightNow()
            Return Nothing
        End If

        Try
            Threading.Monitor.Enter(clCache.moCentralCacheRing)

            Dim oEntry As clCacheEntry = Nothing
            If moLookupHash.TryGetValue(strKey, oEntry) Then
                ' Example: Timestamp 1000, Duration 600000, now 601001 gives 600001 > 600000, so
                ' the entry is removed and Nothing is returned.
                If RightNow() - oEntry.Timestamp > oEntry.Duration Then
                    lReturnTimeStamp = RightNow()
                    RemoveCacheEntry(oEntry.Key)
                    Return Nothing
                End If

                ' ExpireEntries uses this to keep entries read recently.
                oEntry.LastAccess = RightNow()
                lReturnTimeStamp = oEntry.Timestamp
            End If

            Return oEntry
        Catch
            Return Nothing
        Finally
            Threading.Monitor.Exit(clCache.moCentralCacheRing)
        End Try
    End Function

    ''' <summary>
    ''' A plain Dictionary, so it is touched under the queue lock.
    ''' </summary>
    Private moLookupHash As New Dictionary(Of String, clCacheEntry)
    ''' <summary>
    ''' Every entry is also stored here once under each of its tables.
    ''' </summary>
    Private moLookupTableID As New ConcurrentDictionary(Of String, Dictionary(Of String, clCacheEntry))

    Private Sub RemoveCacheEntry(strKey As String)

        Dim oEntry As clCacheEntry = Nothing
        ' An unknown key is a no-op.
        If moLookupHash.TryGetValue(strKey, oEntry) = False Then Return

        Try
            For Each strTable In oEntry.Tables
                ' Uncacheable tables were never registered; skipping them avoids LookupTableID
                ' creating empty maps.
                If moNoCacheTable.Contains(strTable) Then Continue For
                Me.LookupTableID(strTable).Remove(strKey)
            Next

            oEntry.Clear()
            moLookupHash.Remove(strKey)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

    End Sub

    Private Sub RemoveCacheEntries(strTable As String, oOnlyOneRI As clRowIdentifier)
        ' Snapshot taken because RemoveCacheEntry changes the dictionary being read.
        Dim aEntries As clCacheEntry() = LookupTableID(strTable).Values.ToArray
        For Each oEntry As clCacheEntry In aEntries
            RemoveCacheEntry(oEntry.Key)
        Next


        ' Raised even when the table had no entries.
        RaiseEvent CacheChanged(strTable, oOnlyOneRI)

        Try
            If Software <> enSoftware.enMimevelLive AndAlso MimevelLiveClient IsNot Nothing Then
                ' Sent on another thread so the caller does not wait; not sent when Software is
                ' enMimevelLive.
                StartInThread(Sub() MimevelLiveClient.ClearCache(strTable))
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try


    End Sub

    Private ReadOnly Property LookupTableID(strTable As String) As Dictionary(Of String, clCacheEntry)
        Get
            ' Creates an empty map for a table on first use.
            Return moLookupTableID.GetOrAdd(strTable, Function() New Dictionary(Of String, clCacheEntry))
        End Get
    End Property

    ''' <summary>
    ''' Runs under the caller's lock and works across all instances through each entry's
    ''' back-reference.
    ''' </summary>
    Private Shared Sub ExpireEntries()
        If moCentralCacheRing.Count <= nCapacity Then Return

        Dim nRightNow As Integer = RightNow()
        Dim nLoop As Double = 0

        Do
            Dim oWeakEntryRef As WeakReference(Of clCacheEntry) = moCentralCacheRing.Dequeue
            'wenn kein weakreference mehr besteht, ist die cache entfernt worden, also raus
            Dim oEntry As clCacheEntry = Nothing
            ' Collected or cleared entries are simply dropped from the queue.
            If oWeakEntryRef.TryGetTarget(oEntry) AndAlso Not String.IsNullOrEmpty(oEntry.Key) Then

                ' Requeued only if within Duration, read within the last 180000 units and the
                ' queue is below nMaxEntries; otherwise removed from its owning cache.
                If nRightNow - oEntry.Timestamp < oEntry.Duration AndAlso
                        nRightNow - oEntry.LastAccess < 180000 AndAlso
                        moCentralCacheRing.Count < nMaxEntries Then 'NoReorg
                    moCentralCacheRing.Enqueue(oWeakEntryRef)
                Else
                    Dim oCache As clCache = oEntry.GetCache
                    If oCache IsNot Nothing Then
                        oCache.RemoveCacheEntry(oEntry.Key)
                    End If
                End If
            End If
            ' The loop runs while nLoop <= 5000 / 20 = 250, giving 251 dequeues per pass.
            nLoop += 1
        Loop While nLoop <= nCapacity / 20
    End Sub

    Public Class clCacheKeys
        ''' <summary>
        ''' Key fragments for BuildCachePath.
        ''' </summary>
        Public Const RelatedFile As String = "related_file"
        Public Const FileData As String = "file_data"
        Public Const AppCatalogData As String = "apps_catalog_data"
        Public Const WikiSpace As String = "wiki-space"
    End Class

    Public Class clCacheDurations
        ''' <summary>
        ''' Durations in milliseconds, e.g. 60 minutes gives 3600000.
        ''' </summary>
        Public Shared ReadOnly Property RelatedFile As Integer = CInt(TimeSpan.FromMinutes(60).TotalMilliseconds)
        Public Shared ReadOnly Property FileData As Integer = CInt(TimeSpan.FromMinutes(5).TotalMilliseconds)
        Public Shared ReadOnly Property AppsCatalog As Integer = CInt(TimeSpan.FromMinutes(15).TotalMilliseconds)
        Public Shared ReadOnly Property WikiSpace As Integer = CInt(TimeSpan.FromMinutes(15).TotalMilliseconds)
    End Class


    ''' <summary>
    ''' Called by GetCacheEntryOrCreate on a miss.
    ''' </summary>
    Public Delegate Function FactoryDelegate(Of T)() As T


    ''' <summary>
    ''' Weak references, so caches listed here can still be collected.
    ''' </summary>
    Private Shared moAllCaches As New List(Of WeakReference)


    ''' <summary>
    ''' When True, adds are skipped and lookups miss, both returning the current time.
    ''' </summary>
    Public Disabled As Boolean = False

    ''' <summary>
    ''' For example, ("file_data", "42") gives "file_data/42".
    ''' </summary>
    Public Shared Function BuildCachePath(ParamArray args() As String) As String
        Return String.Join(CachPathSeparator, args)
    End Function
End Class
End Namespace
