''' <summary>
''' Keeps a process-wide queue of access grants that cannot be made yet. Each entry pairs the web
''' identifier of a target secret with that of a source secret waiting for access to it.
''' RequestAccess adds each pair once under a lock, and the overloads that take an unlocked target
''' then fulfil at once. FullfillPendingAccessByTarget is called with an unlocked target. It creates
''' and saves a clSecretAccess for every queued source of that target, then drops the pair from the
''' queue.
''' </summary>
Public Class clSecretPendingAccess
    ''' <summary>
    ''' The list is shared across all sessions in the process, so every read and write goes through
    ''' SyncLock on this list.
    ''' </summary>
    Private Shared PendingAccess As New List(Of (String, String))
    '(target (of access), source (thats yet pending))

    Public Shared Sub RequestAccess(source As IEnumerable(Of clSecretItem), target As clSecretUnlocked)
        ' Every source is queued first, and then a single fulfilment pass grants them all.
        For Each s In source
            RequestAccess(s, target.Secret)
        Next
        FullfillPendingAccessByTarget(target)
    End Sub

    Public Shared Sub RequestAccess(source As clSecretItem, target As clSecretUnlocked)
        RequestAccess(source, target.Secret)
        FullfillPendingAccessByTarget(target)
    End Sub

    Public Shared Sub RequestAccess(source As clSecretItem, target As clSecretItem)
        If source Is Nothing OrElse target Is Nothing Then
            Return
        End If
        SyncLock PendingAccess
            ' Duplicate pairs are skipped, so repeated requests for the same source and target
            ' queue one grant.
            If Not PendingAccess.Contains((target.Identifier.WebFullID, source.Identifier.WebFullID)) Then
                PendingAccess.Add((target.Identifier.WebFullID, source.Identifier.WebFullID))
                mdTracer.TraceInfo($"SecretPendingAccess: user {SessionInfo.User.LogonUserID} requested pending-access from {source.Identifier.WebFullID} to secret {target.Identifier.WebFullID} ({PendingAccess.Count:N0} waiting)")
            End If
        End SyncLock
    End Sub

    Public Shared Sub FullfillPendingAccessByTarget(ByVal target As clSecretUnlocked)
        SyncLock PendingAccess
            ' ToList takes a snapshot, because the loop removes entries from PendingAccess and
            ' enumerating the live list while changing it would fail.
            Dim targetedAccessesPending = PendingAccess.Where(
                Function(t) t.Item1 = target.Secret.Identifier.WebFullID).ToList
            For Each _targetedAccessPending In targetedAccessesPending
                Dim targetWebFullID = _targetedAccessPending.Item1
                Dim sourceWebFullID = _targetedAccessPending.Item2
                Dim addTarget = clSecretItem.GetSecretByIdentifier(SessionInfo.DataBlock, sourceWebFullID)
                ' The unlocked target builds an access for the source secret, and that access is
                ' saved before the pair leaves the queue.
                target.NewAccess(addTarget).Save(SessionInfo.DataBlock)
                PendingAccess.Remove((targetWebFullID, sourceWebFullID))
                mdTracer.TraceInfo($"SecretPendingAccess: user {SessionInfo.User.LogonUserID} granted pending-access from {addTarget.Target.WebFullID} to secret {If(addTarget.Target?.WebFullID, target.Secret.Identifier.WebFullID)} ({PendingAccess.Count:N0} waiting)")
            Next
        End SyncLock
    End Sub

End Class
