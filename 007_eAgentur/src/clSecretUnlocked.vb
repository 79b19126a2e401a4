' Pairs a stored secret with its symmetric key held in memory, so that its Encrypted field can be
' read and written with PGP string encryption. The factory methods create new key or password
' secrets with fresh X25519 key pairs. NewAccess builds the access record that carries this key
' over to another secret. SaveSecret walks the ACL and makes sure each user or group has a
' private-key secret. It then queues access from each of them to this secret, saves the secret and
' fulfils the queue at once, because this object already holds the key.
Imports mimevel.common

Public Class clSecretUnlocked
    Public Const RescueUserName As String = "rescue"

    Public Property Secret As clSecretItem
    Public Property SymmetricKey As String

    Public Sub New(secret As clSecretItem, symmetricKey As String)
        Me.Secret = secret
        Me.SymmetricKey = symmetricKey
    End Sub

    ''' <summary>
    ''' A fresh key pair is made for every access, and its public part is stored on the access row.
    ''' </summary>
    Friend Function NewAccess(source As clSecretItem) As clSecretAccess
        Dim newKeypair = EncryptionX25519.GetNewKeypair
        Dim oNewAccess As New clSecretAccess With {
                .PubKey = newKeypair.Item2,
                .TargetIdentifier = Secret.Identifier,
                .ConcernIdentifier = source.Identifier
                }

        ' The key derived with the target secret's public key wraps this secret's symmetric key
        ' into AccessBlob.
        Dim resultingKey = EncryptionX25519.CalcSharedSecret(newKeypair.Item1, Secret.PubKey, oNewAccess.PubKey)
        oNewAccess.AccessBlob = mimevel.crypto.clPGP.EncryptString(SymmetricKey, resultingKey)

        ' The key derived with the source's public key wraps the fresh private part into
        ' RightBlob.
        Dim resultingKeyConcerned = EncryptionX25519.CalcSharedSecret(newKeypair.Item1, source.PubKey, oNewAccess.PubKey)
        oNewAccess.RightBlob = mimevel.crypto.clPGP.EncryptString(newKeypair.Item1, resultingKeyConcerned)
        Return oNewAccess
    End Function

    Public Overridable Function GetData() As String
        Return mimevel.crypto.clPGP.DecryptString(Secret.Encrypted, SymmetricKey)
    End Function

    ''' <summary>
    ''' Replaces the whole encrypted payload, so SymmetricKey must already be set.
    ''' </summary>
    Private Sub SetData([data] As String)
        Secret.Encrypted = mimevel.crypto.clPGP.EncryptString([data], SymmetricKey)
    End Sub

    Public Shared Function FactorySecret(Datablock As clDataBlock, secretValue As String) As clSecretUnlocked
        ' Starts from a private-key secret. SetData then overwrites its stored private part with
        ' secretValue, and the type becomes Password while PubKey stays on the row.
        Dim gen = FactoryPrivateKey(Datablock)
        gen.SetData(secretValue)
        gen.Secret.Type = clSecretItem.enType.Password
        Return gen
    End Function

    Public Shared Function FactoryPrivateKey(Datablock As clDataBlock) As clSecretUnlocked
        ' The random value becomes the new secret's symmetric key. The fresh pair's public part
        ' goes on the row, and its private part is stored encrypted under that key. No target is
        ' set and nothing is saved here.
        Dim privkey As String = EncryptionX25519.CreateRandomPrivateKey()
        Dim newKeypair = EncryptionX25519.GetNewKeypair

        Dim secret As New clSecretItem(Datablock)
        secret.Type = clSecretItem.enType.PrivateKey
        secret.PubKey = newKeypair.Item2

        Dim res = New clSecretUnlocked(secret, privkey)
        res.SetData(newKeypair.Item1)

        Return res
    End Function

    Public Sub SaveSecret(actingUser As clSecretItem)
        ' Each user or group named in the ACL needs a private-key secret before this secret can be
        ' shared with it.
        Dim usedKeys As New clACL(Secret.Acl)
        For Each writeAccessTarget In usedKeys.GetContainedUsers
            ' prepare User and PrivateKey
            Dim targetRI As New clRowIdentifier(writeAccessTarget, xtbl.US.Table.GetDefaultOwner(), "98")
            Dim userAC As New clUser(SessionInfo.DataBlock, targetRI.Key, clUser.enUserType.enUnknown, True)
            ' An unknown name is accepted as a group only when acting as the rescue user or when
            ' the session user belongs to that name. Otherwise the save stops with an exception.
            If Not userAC.Existing Then
                If actingUser.TargetID = clSecretUnlocked.RescueUserName OrElse SessionInfo.User.IsInGroup(writeAccessTarget) Then
                    userAC = New clUser(SessionInfo.DataBlock, targetRI.Key, clUser.enUserType.enGroup, True)
                Else
                    Throw New ArgumentException($"unknown user/group {writeAccessTarget}")
                End If
            End If
            Dim accessPrivateKey = clSecretItem.GetSecretForUser(SessionInfo.DataBlock, writeAccessTarget)
            If accessPrivateKey Is Nothing Then
                ' is a group and does not have a privateKey so far
                If userAC.UserType = clUser.enUserType.enGroup Then
                    ' needs recursion as parent Group may lack
                    If actingUser Is Nothing OrElse (actingUser.TargetID <> RescueUserName AndAlso Not SessionInfo.User.IsInGroup(userAC.LogonUserID)) Then
                        Throw New ArgumentException($"can only create new secure groups if user has access to those groups")
                    End If

                    Dim newGroupSecret = AddSecretForGroup(SessionInfo.DataBlock, writeAccessTarget)
                    'Do not remove again without testing: else we will have a case where a group is only telling its members to leave...
                    clSecretPendingAccess.RequestAccess(actingUser, newGroupSecret)
                    accessPrivateKey = newGroupSecret.Secret
                Else
                    ' Without a key, an existing plain user counts as not activated, and any other
                    ' user type is reported as unknown.
                    If userAC.UserType = clUser.enUserType.enUser Then
                        Throw New ArgumentException($"user {writeAccessTarget} has not activated his account")
                    End If
                    Throw New ArgumentException($"unknown user {writeAccessTarget}")
                End If
            End If
            ' For example, take an ACL naming u1 (key K1) and a group g with no key yet. The pairs
            ' (this, K1) and (this, new g key) are queued, and after the save one access row is
            ' created for each.
            clSecretPendingAccess.RequestAccess(accessPrivateKey, Secret)
        Next
        Secret.Save(SessionInfo.DataBlock)
        ' Queued pairs are granted with this object's symmetric key right after the save.
        clSecretPendingAccess.FullfillPendingAccessByTarget(Me)
    End Sub

    Public Shared Function AddSecretForUser(dataBlock As clDataBlock, userName As String) As clSecretUnlocked
        Dim user As New clRowIdentifier(userName, xtbl.US.Table.GetDefaultOwner(), "98")
        ' A user has at most one private key: if one exists, Nothing is returned and nothing is
        ' created.
        If clSecretItem.GetSecretByTarget(dataBlock, user, clSecretItem.enType.PrivateKey) IsNot Nothing Then
            Return Nothing
        End If
        Dim privSecret = FactoryPrivateKey(dataBlock)
        privSecret.Secret.Target = user
        privSecret.Secret.Save(dataBlock)
        Return privSecret
    End Function

    Public Shared Function AddSecretForGroup(dataBlock As clDataBlock, groupName As String) As clSecretUnlocked
        Dim user As New clRowIdentifier(groupName, xtbl.US.Table.GetDefaultOwner(), "98")
        If clSecretItem.GetSecretByTarget(dataBlock, user, clSecretItem.enType.PrivateKey) IsNot Nothing Then
            Return Nothing
        End If
        Dim privKeysofMembers As New List(Of clSecretItem)
        Dim groupUser = New clUser(dataBlock, groupName, clUser.enUserType.enGroup, True)
        ' The rescue user is always appended to the member list, so its key, if present, also gets
        ' access to the group key.
        For Each groupMember In mdTools.Append(Of String)(groupUser.GetGroupUsers(True),
                New String() {clSecretUnlocked.RescueUserName})
            Dim member As New clRowIdentifier(groupMember, xtbl.US.Table.GetDefaultOwner(), xtbl.US.Table)
            Dim privKeyOfGroupMember = clSecretItem.GetSecretByTarget(SessionInfo.DataBlock, member, clSecretItem.enType.PrivateKey)
            If privKeyOfGroupMember IsNot Nothing Then
                privKeysofMembers.Add(privKeyOfGroupMember)
            End If
        Next
        ' For example, if only member m1 and the rescue user have keys, there are two entries.
        ' With no keys at all, the group is refused before any row is saved.
        If privKeysofMembers.Count = 0 Then
            Throw New ArgumentException($"group {groupName} has no groupMember with an existing Pubkey and can not be created")
        End If
        ' The group key is created like a user key, with the group name as target in table "98".
        ' RequestAccess then queues every collected member key and grants them immediately.
        Dim privKey = AddSecretForUser(dataBlock, groupName)
        clSecretPendingAccess.RequestAccess(privKeysofMembers, privKey)
        Return privKey
    End Function
End Class
