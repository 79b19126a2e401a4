''' <summary>
''' Keeps an access list that maps each user or group name to a string of one-letter right codes,
''' and reads and writes it as text made of comma-separated name:rights pairs. The constructor
''' parses the text through FieldValue. CheckRight grants a right when the user belongs to any entry
''' that holds the right's letter. GetAcl expands every entry holding a right into logon IDs, and
''' AddRight appends a letter only once.
''' </summary>
Public Class clACL
    Private Elements As New Dictionary(Of String, String)

    Public Property FieldValue As String
        Get
            ' Rebuilds the text in dictionary order, so an entry admins with rights "ar" gives
            ' "admins:ar".
            Return String.Join(",", Me.Elements.Select(Function(u, r) String.Format("{0}:{1}", u.Key, u.Value)))
        End Get
        Set(value As String)
            Me.Elements.Clear()
            Dim parts = mdTypes.MakeText(value).Split(",", StringSplitOptions.RemoveEmptyEntries)
            For Each ekv In parts.Select(Function(part)
                                             ' The limit of 2 keeps later colons in the rights
                                             ' part, so "g:r:u" gives key "g" and rights "r:u"; a
                                             ' part without any colon throws.
                                             Dim kv = part.Split(":", 2, StringSplitOptions.None)
                                             If kv.Length < 2 Then
                                                 Throw New mimevel.common.Exceptions.MimevelException($"could not parse acl ""{part}""")
                                             End If
                                             Return New KeyValuePair(Of String, String)(kv(0), kv(1))
                                         End Function)
                ' Add throws on a repeated name such as "a:r,a:u", and the entries parsed before
                ' it stay in place.
                Me.Elements.Add(ekv.Key, ekv.Value)
            Next
        End Set
    End Property
    Public Sub New(strACL As String)
        Me.FieldValue = strACL
    End Sub
    Public Overloads Function CheckRight(ByVal right As enAccess) As Boolean
        Return Me.CheckRight(SessionInfo.User, right)
    End Function


    Public Overloads Function CheckRight(ByVal oUser As clUser, ByVal right As enAccess) As Boolean
        Dim c = ToRightChar(right)
        For Each ekv In Me.Elements
            If oUser.IsInGroup(ekv.Key) AndAlso ekv.Value.Contains(c) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetAcl(ByVal right As enAccess) As List(Of String)
        Dim c = ToRightChar(right)
        Dim result As New List(Of String)
        For Each ekv In Me.Elements
            If ekv.Value.Contains(c) Then
                Dim usr As New clUser(SessionInfo.DataBlock, ekv.Key, clUser.enUserType.enUnknown, True)
                ' A name that is not found as a user is treated as a group and expanded to its
                ' members.
                If Not usr.Existing OrElse usr.UserType = clUser.enUserType.enGroup Then
                    result.AddRange(usr.GetGroupUsers(False))
                ElseIf usr.UserType = clUser.enUserType.enUser Then
                    result.Add(usr.LogonUserID)
                End If
            End If
        Next
        ' Removes users reached through several entries and drops any empty IDs.
        Return result.Distinct.Where(Function(u) Not String.IsNullOrEmpty(u)).ToList
    End Function

    Public Sub AddRight(strUserOrGroup As String, ByVal right As enAccess)
        If Not Me.Elements.ContainsKey(strUserOrGroup) Then
            Me.Elements(strUserOrGroup) = ToRightChar(right)
        Else
            If Not Me.Elements(strUserOrGroup).Contains(ToRightChar(right)) Then
                Me.Elements(strUserOrGroup) &= ToRightChar(right)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the first letter of the enum name: admin gives a, read gives r, update gives u, create
    ''' gives c and delete gives d.
    ''' </summary>
    Private Shared Function ToRightChar(ByVal right As enAccess) As Char
        'case-sensitive
        Return right.ToString()(0)
    End Function

    Public Function GetContainedUsers() As IEnumerable(Of String)
        Return Elements.Keys
    End Function


    Public Enum enAccess
        admin
        read
        update
        create
        delete
    End Enum
End Class
