' Stores one encrypted secret row (table "Y3"), which holds a key pair entry, password, data or
' seed together with the row it belongs to (its target) and an ACL string. Shared lookups load
' rows by target and type, by key or by web identifier. TryDecrypt checks read rights and then
' either unlocks the secret through a matching clSecretAccess row or queues a request in
' clSecretPendingAccess. Decrypt also grants any queued requests for this secret. Delete removes
' the access rows that target the secret before removing the row itself.
Imports mimevel.common

<TableID("Y3")>
Public Class clSecretItem
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Stored through the Type property in field Y3801 and used as a filter by GetSecretByTarget.
    ''' PublicKey and PrivateKey also select the group-membership branch of CheckRight.
    ''' </summary>
    Public Enum enType
        PublicKey = 1
        PrivateKey = 2
        Password = 3
        Data = 4
        OTPSeed = 5
    End Enum

    <FieldID("Y3802")> Public Property Title As String
    <FieldID("Y3803")> Public Property Description As String
    <FieldID("Y3918")> Public Property Acl As String

    ''' <summary>
    ''' the Encrypted SensitiveData, only available under SymmetricKey
    ''' </summary>
    <FieldID("Y3804")> Public Property Encrypted As String

    ''' <summary>
    ''' The publicKey of each Target of Associated secret-points to the ConcernedSecret
    ''' </summary>
    <FieldID("Y3805")> Public Property PubKey As String

    <FieldID("Y3801")> Public Property Type As enType
    <FieldID("Y3807"), mdColumnStyle.NoColumn> Public Property TargetID As String
    <FieldID("Y3806"), mdColumnStyle.NoColumn> Public Property TargetTable As String
    <FieldID("Y3808"), mdColumnStyle.NoColumn> Public Property TargetOwner As String
    <FieldID("Y3904")> Public Property CreatedBy As String

    <mdColumnStyle.NoColumn> Public Property Target() As clRowIdentifier
        Get
            ' An empty TargetTable yields a fresh empty identifier rather than Nothing, so
            ' CheckRight can read Target.TableID on a secret that has no target.
            If IsEmpty(TargetTable) Then
                Return New clRowIdentifier
            End If
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(ByVal value As clRowIdentifier)
            ' Assigning Nothing clears all three target fields together, so no partial target is
            ' left behind.
            If value IsNot Nothing Then
                TargetID = value.Key
                TargetTable = value.TableID
                TargetOwner = value.Owner
            Else
                TargetID = Nothing
                TargetTable = Nothing
                TargetOwner = Nothing
            End If
        End Set
    End Property

    <FieldID("Y3912")> Public Property ExtID As String

    Public Sub New(oDataBlock As clDataBlock)
        ' For a new row, the key comes from the counter of xtbl.YG, the owner is its default owner
        ' and the table ID is fixed to "Y3". Nothing is read from storage here.
        MyBase.New(oDataBlock, New clRowIdentifier(xtbl.YG.Table.GetCounterValue(oDataBlock), xtbl.YG.Table.GetDefaultOwner(), "Y3"))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        Me.FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock)
        Me.FillObject(oRow)
    End Sub

    Public Function Decrypt(sourceSecret As clSecretUnlocked, access As clSecretAccess) As clSecretUnlocked
        ' The access row performs the key derivation, and its result is this secret's symmetric
        ' key.
        Dim resultingKey = access.CalcDHSymmetricKey(sourceSecret, Me)
        ' Before returning, requests queued for this secret are granted with the freshly unlocked
        ' key, so a reader who unlocks it also serves any waiting sources.
        clSecretPendingAccess.FullfillPendingAccessByTarget(New clSecretUnlocked(Me, resultingKey))
        Return New clSecretUnlocked(Me, resultingKey)
    End Function

    Public Overrides Function Save(ByVal dataBlock As clDataBlock) As String
        ' The trace sits in Finally, so it is written whether the base save returns or throws.
        Try
            Return MyBase.Save(dataBlock)
        Finally
            mdTracer.TraceInfo($"new secret created by {SessionInfo.User.LogonUserID} with {Identifier.WebFullID} of type {Type}")
        End Try
    End Function

    Public Shared Function GetSecretForUser(dataBlock As clDataBlock, userName As String) As clSecretItem
        ' A user's private key is the row of type PrivateKey whose target is the user's row in
        ' table "98" under the xtbl.US default owner.
        Dim user As New clRowIdentifier(userName, xtbl.US.Table.GetDefaultOwner(), "98")
        Return GetSecretByTarget(dataBlock, user, enType.PrivateKey)
    End Function

    Public Shared Function GetSecretByTarget(dataBlock As clDataBlock, ri As clRowIdentifier, type As enType) As clSecretItem
        Dim oSql As New clSQLQueryNew(xtbl.YG.Table, enSqlFlags.None)
        ' All three target fields and the type must match. Only the first returned row is used,
        ' and no match gives Nothing.
        oSql.Where.AddSimplePart("Y3807", ri.Key)
        oSql.Where.AddSimplePart("Y3806", ri.TableID)
        oSql.Where.AddSimplePart("Y3808", ri.Owner)
        oSql.Where.AddSimplePart("Y3801", type)
        Dim firstRowData = oSql.GetFirstRowData(dataBlock)
        If firstRowData IsNot Nothing Then
            Return New clSecretItem(dataBlock, firstRowData)
        End If
        Return Nothing
    End Function

    Public Shared Function GetSecretByKey(dataBlock As clDataBlock, key As String) As clSecretItem
        Dim oSql As New clSQLQueryNew(xtbl.YG.Table, enSqlFlags.None)
        oSql.Where.AddSimplePart("Y3000", key)
        Dim firstRowData = oSql.GetFirstRowData(dataBlock)
        If firstRowData IsNot Nothing Then
            Return New clSecretItem(dataBlock, firstRowData)
        End If
        Return Nothing
    End Function

    Public Shared Function GetSecretByIdentifier(dataBlock As clDataBlock, webfullid As String) As clSecretItem
        ' The web identifier is parsed into key, owner and table before the row is read. A missing
        ' row returns Nothing.
        Dim ri = clRowIdentifier.DeSerializeWebFullID(webfullid)
        Dim existingData = dataBlock.QueryRow(ri, False)
        If existingData IsNot Nothing Then
            Return New clSecretItem(dataBlock, existingData)
        End If
        Return Nothing
    End Function

    Public Function GetTargetingAccess(dataBlock As clDataBlock, Optional limitToSource As clSecretItem = Nothing) As List(Of clSecretAccess)
        Return clSecretAccess.GetTargetingAccess(dataBlock, Me, limitToSource)
    End Function

    ''' <summary>
    ''' checks if the sourceTarget has the required right on this secret
    ''' </summary>
    Public Function CheckRight(sourceTarget As clRowIdentifier, right As clACL.enAccess) As Boolean
        ' Only sources in table "98" or "7M" can pass. Any other table ID returns False.
        Select Case sourceTarget.TableID
            Case "98"
                Return Me.CheckRight(sourceTarget.Key, right)

            Case "7M"

                ' For a "7M" source the requested right is not consulted. Access is granted only
                ' when this secret targets a "98" row whose key equals the logged-on user.
                If Target?.TableID = "98" Then
                    Return Target.Key = SessionInfo.User.LogonUserID
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' checks if the asking user has the required right from the perspective of this secret
    ''' </summary>
    Public Function CheckRight(strUser As String, right As clACL.enAccess) As Boolean
        Dim userAC As New clUser(SessionInfo.DataBlock, strUser, clUser.enUserType.enUnknown, True)

        'user access levels will change - thats why we ask for the ACL content
        If Me.Type <> enType.PublicKey And Me.Type <> enType.PrivateKey Then
            Return userAC.CheckAcl(Me.Acl, right)
        Else
            ' else pubkeys and privatekeys access must be granted by the right asker as access needs to be set according to the content
            If Target?.TableID = "98" Then
                ' A key pair entry is allowed only if it targets a "98" row and the user is in the
                ' group named by that row's key. Otherwise the result is False.
                Return userAC.IsInGroup(Target.Key)
            End If
            Return False
        End If
    End Function

    Public Function TryDecrypt(sourceSecret As clSecretUnlocked) As clSecretUnlocked
        If sourceSecret Is Nothing Then
            Return Nothing
        End If
        ' The first access row linking this secret to the source secret is used, and it is fetched
        ' before the rights check.
        Dim access = GetTargetingAccess(SessionInfo.DataBlock, sourceSecret.Secret).FirstOrDefault
        ' Rights are judged for the source secret's target. For example, a user's private key
        ' targets that user's row, so that user's rights on this secret count.
        If CheckRight(sourceSecret.Secret.Target, clACL.enAccess.read) Then
            If access IsNot Nothing Then
                Return Decrypt(sourceSecret, access)
            Else
                ' With the right but no access row yet, a pending request is queued so that
                ' whoever next unlocks this secret creates the access. The call still returns
                ' Nothing.
                clSecretPendingAccess.RequestAccess(sourceSecret.Secret, Me)
            End If
        End If
        Return Nothing
    End Function

    Public Overrides Sub Delete(ByVal dataBlock As clDataBlock)
        ' Access rows pointing at this secret are deleted first, so none are left referring to a
        ' removed secret. The secret's row is then reloaded and deleted.
        Dim accesses = GetTargetingAccess(dataBlock, Nothing)
        For Each access In accesses
            access.Delete(dataBlock)
        Next
        dataBlock.QueryRow(Me.Identifier, False).Delete(dataBlock)
    End Sub
End Class
