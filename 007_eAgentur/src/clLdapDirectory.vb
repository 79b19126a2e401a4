' Reads users and groups from an LDAP or Active Directory server through System.DirectoryServices.
' The shared Configuration must be assigned before FetchUser or FetchGroupMembers are called, and
' DirectoryAvailable reports whether that has happened. FetchUser and FetchGroupMembers bind with
' the configured service account, search with escaped filter values and turn each found entry into
' a clLdapUser. clLdapUser can then verify a password by binding with the user's UPN and can copy
' its mail and name into a clUserWeb. ADComplianceDump instead uses the credentials passed to it
' and returns a sorted, tab-separated text report covering every user object.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Text
Imports mimevel.common.mdTypes

Public Class clLdapDirectory
  Public Class clLdapUser

    <Flags>
    Public Enum enUserAccountControl As Integer
      UNKOWN = 0
      ACCOUNTDISABLE = 2
      NORMAL_ACCOUNT = 512
      LOCKOUT = 16
      MACHINE = 4096
      SERVER = 8192
    End Enum

    Friend userCN As String
    Friend userDN As String
    Friend userName As String
    Friend userMail As String
    Friend upn As String
    Public groups As IEnumerable(Of String)
    Friend userLockedState As enUserAccountControl = enUserAccountControl.UNKOWN
    Friend isGroup As Boolean = False

    Public Sub New(userEntry As DirectoryEntry, bQueryGroups As Boolean)
      userCN = MakeText(userEntry.Properties("cn").Value)
      userDN = MakeText(userEntry.Properties("distinguishedName").Value)
      userName = MakeText(userEntry.Properties("sAMAccountName")(0))
      upn = MakeText(userEntry.Properties("userPrincipalName")(0))

      If userEntry.Properties("userAccountControl").Count > 0 Then
        ' The raw integer is cast without masking. For example, 514 keeps both NORMAL_ACCOUNT and
        ' ACCOUNTDISABLE set.
        userLockedState = CType(MakeInt(userEntry.Properties("userAccountControl")?(0)), enUserAccountControl)
      End If
      ' When objectClass is multi-valued, Value returns an object array, and the entry counts as a
      ' group if any of its classes is "group".
      isGroup = CType(userEntry.Properties("objectClass").Value, Object()).Any(Function(v) MakeText(v) = "group")

      If userEntry.Properties("mail").Count > 0 Then
        userMail = MakeText(userEntry.Properties("mail")(0))
      End If

      If bQueryGroups Then

        Dim strGroups As New StringBuilder
        For nGroupIndex As Integer = 0 To userEntry.Properties("memberOf").Count - 1
          Dim dnString As String = MakeText(userEntry.Properties("memberOf")(nGroupIndex))
          ' The first RDN value is cut out of each memberOf DN: for "CN=Admins,OU=Groups,DC=x",
          ' '=' is at 2 and ',' at 9, so Substring(3, 6) yields "Admins". Both searches start at
          ' index 1.
          Dim equalsIndex As Integer = dnString.IndexOf("="c, 1)
          Dim commaIndex As Integer = dnString.IndexOf(","c, 1)
          If equalsIndex = -1 Then Exit For
          strGroups.Append((dnString.Substring((equalsIndex + 1), (commaIndex - equalsIndex) - 1)))
          strGroups.Append("|"c)
        Next

        ' Every name is followed by '|', so the split result ends with an empty string, for
        ' example "Admins|Users|" gives {"Admins", "Users", ""}. With no memberOf values it is a
        ' single empty string.
        groups = strGroups.ToString.Split("|"c)
      End If

      If Not userName.Contains("\"c) Then userName = Configuration.Domain & "\" & userName

    End Sub


    ''' <summary>
    ''' Fills e-mail and full name only when they are empty, then replaces a logon ID equal to the
    ''' e-mail with the domain-qualified account name. That comparison uses the e-mail as it stands
    ''' after the first step, which may already be the directory mail.
    ''' </summary>
    Public Function UpdateUser(user As clUserWeb) As Boolean
      Dim bChanged As Boolean = False
      If String.IsNullOrEmpty(user.EMail) Then
        user.EMail = userMail
        bChanged = Not String.IsNullOrEmpty(user.EMail)

      End If
      If String.IsNullOrEmpty(user.FullName) Then
        user.FullName = userCN
        bChanged = Not String.IsNullOrEmpty(user.FullName)

      End If
      If user.EMail = user.LogonUserID Then
        user.LogonUserID = userName
        bChanged = True

      End If

      Return bChanged
    End Function


    Public Function ValidateCredentials(pass As String) As Boolean
      Try
        Dim path = Configuration.DirectoryPath
        If String.IsNullOrEmpty(path) Then
          ' Without a configured path, the bind goes to a domain controller of the current
          ' machine's domain.
          path = $"LDAP://{Domain.GetCurrentDomain.FindDomainController}"
        ElseIf Not path.StartsWithCI("ldap://") AndAlso Not path.StartsWithCI("ldaps://") Then
          Throw New mimevel.common.Exceptions.MimevelException("Invalid DirectoryPath Specification. Must start with ldaps:// or ldap:// and specify the ldap server or ActiveDirectory-FQDN")
        End If

        Using userEntry As New DirectoryEntry($"{path}", upn, pass)
          ' Reading NativeObject forces the bind, so wrong credentials raise
          ' DirectoryServicesCOMException here. Other exceptions, including the invalid-path one
          ' above, are not caught and reach the caller.
          Dim obj = userEntry.NativeObject
          mdTracer.TraceInfo("LDAP: password okay for " & userDN)
        End Using
        Return True
      Catch e As DirectoryServicesCOMException
        mdTracer.TraceInfo("LDAP: wrong password for " & userDN)
        Return False
      End Try
    End Function

    Friend Function IsLocked() As Boolean
      Return IsFlagSet(userLockedState, enUserAccountControl.LOCKOUT)
    End Function

  End Class

  Public Class clLdapConfiguration
    Public Property DirectoryPath As String
    Public Property UserName As String
    Public Property Password As String
    Public Property Domain As String
    Public Property UPN As String

  End Class


  Public Shared Configuration As clLdapConfiguration = Nothing

  Public Shared Function DirectoryAvailable() As Boolean
    Return Configuration IsNot Nothing
  End Function


  Public Shared Function FetchUser(userid As String) As clLdapUser


    ' A "DOMAIN\name" input is reduced to the part after the first backslash before searching.
    If userid.Contains("\"c) Then userid = userid.Split("\"c)(1)

    Dim ldapUser As clLdapUser

    Try

      Dim entry = New DirectoryEntry(Configuration.DirectoryPath, Configuration.UserName, Configuration.Password)

      Dim strIdenifier = "sAMAccountName"
      ' A value containing '@' is matched against mail, everything else against sAMAccountName.
      If userid.Contains("@") Then strIdenifier = "mail"

      Using searcher = New DirectorySearcher(entry, $"({strIdenifier}={EscapeLdapFilterValue(userid)})")
        mdTracer.TraceInfo($"LDAP: connecting with LDAP-User {Configuration.UserName}")

        searcher.PropertiesToLoad.Add("memberOf")
        searcher.PropertiesToLoad.Add("userAccountControl")

        Dim result = searcher.FindOne()

        If result IsNot Nothing Then
          Using srEntry = result.GetDirectoryEntry
            ' RefreshCache loads the entry's attributes from the server, so cn, mail and the other
            ' properties read by the constructor are available and not only the two listed in
            ' PropertiesToLoad.
            srEntry.RefreshCache()
            ldapUser = New clLdapUser(srEntry, True)
            mdTracer.TraceInfo($"LDAP: found user={ldapUser.userName} userDN={ldapUser.userDN}")

            Return ldapUser

          End Using
        End If
        mdTracer.TraceInfo($"LDAP: User with userName '{userid}' not found in AD")
      End Using


    Catch e As Exception
      mdLogger.LogException("Ldap.FetchUser failed", e)
    End Try

    ' Nothing is returned both when no entry matches and when any exception was logged.
    Return Nothing
  End Function

  Public Shared Function FetchGroupMembers(groupName As String, bHideGroups As Boolean) As List(Of clLdapUser)
    If groupName.Contains("\"c) Then groupName = groupName.Split("\"c)(1)

    Dim result As New List(Of clLdapUser)

    Try

      Dim entry = New DirectoryEntry(Configuration.DirectoryPath, Configuration.UserName, Configuration.Password)

      Using searcher = New DirectorySearcher(entry)

        searcher.Filter = $"(&(objectClass=group)(cn={EscapeLdapFilterValue(groupName)}))"
        searcher.PropertiesToLoad.Add("member")

        mdTracer.TraceInfo($"LDAP: Searching for group '{groupName}'")

        Dim grpResult = searcher.FindOne()
        If grpResult IsNot Nothing Then
          Using srEntry = grpResult.GetDirectoryEntry
            srEntry.RefreshCache()
            If srEntry.Properties("member") IsNot Nothing Then

              For Each member In srEntry.Properties("member")
                ' Each member DN is bound separately with the service account; nested groups are
                ' not expanded, and bHideGroups only drops them from the list.
                Using memberEntry = New DirectoryEntry("LDAP://" & member.ToString(), Configuration.UserName, Configuration.Password)
                  memberEntry.RefreshCache()
                  Dim user As clLdapUser = New clLdapUser(memberEntry, False)
                  ' Continue For leaves the Using block, so memberEntry is still disposed for
                  ' skipped groups.
                  If bHideGroups AndAlso user.isGroup Then Continue For
                  result.Add(user)
                End Using

              Next
            End If

            Return result
          End Using
        End If

        mdTracer.TraceInfo($"LDAP: Group with name '{groupName}' not found in AD")
      End Using

    Catch e As Exception
      mdLogger.LogException("Ldap.FetchGroupMembers failed", e)
    End Try

    ' After a failure the list is returned with whatever members were added before the exception,
    ' and it is empty if the group was not found.
    Return result
  End Function


  Public Shared Function ADComplianceDump(strDirectoryPath As String, strUsername As String, strPassword As String) As List(Of String)
    Dim entry = New DirectoryEntry(strDirectoryPath, strUsername, strPassword)

    Dim lstResult As New List(Of String)
    lstResult.Add("LDAP EXPORT " & Now.ToString("yyyy-MM-dd") & " " & strDirectoryPath)
    Using searcher = New DirectorySearcher(entry, "(objectClass=user)")
      searcher.PropertiesToLoad.Add("memberOf")
      searcher.PropertiesToLoad.Add("userAccountControl")

      For Each user As SearchResult In searcher.FindAll
        Using entry2 = user.GetDirectoryEntry
          entry2.RefreshCache()
          Dim name = GetProperty(entry2, "sAMAccountName")
          Dim dn = GetProperty(entry2, "distinguishedName")
          Dim nAccnt = MakeInt(GetProperty(entry2, "userAccountControl"))
          ' The category is chosen by precedence: 0 gives SPECIAL, then SERVER, MACHINE, disabled
          ' (UOLD), otherwise USER. For example, 514 matches none of the first three but has bit 2
          ' set, so it is reported as UOLD.
          If nAccnt = 0 Then
            name = "SPECIAL" & vbTab & name
          ElseIf IsFlagSet(nAccnt, 8192) Then
            name = "SERVER" & vbTab & name
          ElseIf IsFlagSet(nAccnt, 4096) Then
            name = "MACHINE" & vbTab & name
          ElseIf IsFlagSet(nAccnt, 2) Then
            name = "UOLD" & vbTab & name

          Else
            name = "USER" & vbTab & name
          End If
          ' Every line starts with category and account name, so the final Sort groups each
          ' account's lines together, and the header line sorts in among them.
          lstResult.Add(name & vbTab & "DN " & dn)
          Dim userMail As String = GetProperty(entry2, "mail")
          lstResult.Add(name & vbTab & "MAIL " & userMail)
          lstResult.Add(name & vbTab & "STATE " & nAccnt)
          If IsFlagSet(nAccnt, 16) Then lstResult.Add(name & vbTab & "STATE Lockout")
          If Not IsFlagSet(nAccnt, 512) Then lstResult.Add(name & vbTab & "STATE SpecialAccount")
          If IsFlagSet(nAccnt, 2) Then lstResult.Add(name & vbTab & "STATE Disabled")

          For i As Integer = 0 To entry2.Properties("memberOf").Count - 1
            Dim dnString As String = MakeText(entry2.Properties("memberOf")(i))
            Dim equalsIndex As Integer = dnString.IndexOf("="c, 1)
            Dim commaIndex As Integer = dnString.IndexOf(","c, 1)
            If equalsIndex = -1 Then Exit For
            lstResult.Add(name & vbTab & "GROUP " & dnString.Substring((equalsIndex + 1), (commaIndex - equalsIndex) - 1))
          Next
        End Using
      Next
      lstResult.Sort()

      Return lstResult

    End Using

  End Function

  ''' <summary>
  ''' Returns the first value as text, or an empty string when the attribute is missing or has no
  ''' values.
  ''' </summary>
  Private Shared Function GetProperty(user As DirectoryEntry, prop As String) As String
    If user.Properties.Contains(prop) Then
      If user.Properties(prop).Count > 0 Then
        Return user.Properties(prop)(0).ToString()
      Else
        Return ""
      End If
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Escapes LDAP filter metacharacters as a backslash plus two hex digits, for example "a*b"
  ''' becomes "a\2ab", so user input cannot change the search filter.
  ''' </summary>
  Private Shared Function EscapeLdapFilterValue(strValue As String) As String
    Dim sb As New StringBuilder
    For Each ch As Char In strValue
      Select Case ch
        Case "\"c, "*"c, "("c, ")"c, ChrW(0)
          sb.Append("\" & AscW(ch).ToString("x2"))
        Case Else
          sb.Append(ch)
      End Select
    Next
    Return sb.ToString()
  End Function


End Class
