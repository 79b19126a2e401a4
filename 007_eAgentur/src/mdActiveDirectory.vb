Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text.RegularExpressions

Public Module mdActiveDirectory

    ''' <summary>
    ''' Created when the module is first used. The constructor checks domain membership and queries
    ''' the display name once, so those values stay fixed for the life of the provider.
    ''' </summary>
    Private moUserDirectory As IUserDirectoryProvider = New clOnPremiseActiveDirectoryProvider()

    ''' <summary>
    ''' The first argument becomes the provider's logon name, which is later split at '@' into user
    ''' and domain. The second argument becomes the display name, the third the e-mail address and
    ''' the fourth the group list.
    ''' </summary>
    Friend Sub InitFromEntraIDUser(username As String, fullLoginName As String, eMail As String, groups As List(Of String))
        ' Replaces the provider for every later module call; earlier results are not refreshed.
        moUserDirectory = New clMicrosoftEntraIDUserDictionaryProvider(username, fullLoginName, eMail, groups)
    End Sub

    Public ReadOnly Property IsDomainMembershipEnabled() As Boolean
        Get
            Return moUserDirectory.IsDomainMembershipEnabled
        End Get
    End Property

    ''' <summary>
    ''' Liefert den vollständigen Benutzernamen des aktiv angemeldeten Nutzers 
    ''' </summary>
    ''' <returns>Vollständiger Benutzername des aktiv angemeldeten Nutzers</returns>
    ''' <remarks>Format: [domain]\[username]</remarks>
    Friend Function GetCurrentUserFullLoginName() As String
        Return moUserDirectory.GetNTDomainAndUser()
    End Function

    ''' <summary>
    ''' Liefert den Anzeigenamen des Benutzers
    ''' </summary>
    ''' <returns>Anzeigename des aktuellen Benutzers.</returns>
    Friend Function GetCurrentUserDisplayName() As String
        Return moUserDirectory.GetCurrentUserDisplayName()
    End Function

    Public Function GetUserName() As String
        Return moUserDirectory.GetUserName()
    End Function

    Public Function GetUserDomain() As String
        Return moUserDirectory.GetUserLogonDomain()
    End Function

    Public Function GetUserNameWithDomain() As String
        Return moUserDirectory.GetUserNameWithDomain()
    End Function

    <Obsolete("Use GetUserNameWithDomain instead")>
    Public Function GetNTDomainAndUser() As String
        Return moUserDirectory.GetUserNameWithDomain()
    End Function

    ''' <summary>
    ''' Liste der NT-Gruppen denen ein Benutzer angehört
    ''' </summary>
    Public Function GetNTUserGroupsOfUser(oUser As clUser) As List(Of String)
        Return moUserDirectory.GetNTUserGroupsOfUser(oUser)
    End Function

    ''' <summary>
    ''' Liefert die Gruppenzugehörigkeiten des aktuell angemeldeten Nutzers
    ''' </summary>
    ''' <returns>Liste der Gruppen beim Benutzer angemeldet ist (ohne Domain)</returns>
    Public Function GetNTUserGroupsOfCurrentUser() As List(Of String)
        Return moUserDirectory.GetNTUserGroupsOfCurrentUser()
    End Function

    Friend Function GetCurrentUserEMailAddress() As String
        Return moUserDirectory.GetCurrentUserEMailAddress()
    End Function

    ''' <summary>
    ''' Prüft, ob in einen AD-Benutzer oder eine Gruppe mit Domäne vorhanden ist und fügt sie ggf. hinzu
    ''' </summary>
    ''' <param name="strGroupOrUser">Benutzer oder Gruppe</param>
    ''' <returns>String im Format [Domain]\[Group or User]</returns>
    Friend Function MakeFullUserOrGroupNameWithDomain(strGroupOrUser As String) As String
        Return moUserDirectory.MakeFullUserOrGroupNameWithDomain(strGroupOrUser)
    End Function

    ''' <summary>
    ''' Liefert den Namen des verwendeten Verzeichnisdienstes
    ''' </summary>
    ''' <returns>Name des Verzeichnisdienstes</returns>
    Friend Function GetDirectoryName() As String
        Return moUserDirectory.GetDirectoryProviderName()
    End Function

    ''' <summary>
    ''' Contract shared by both providers. Naming format, letter case and error handling differ per
    ''' implementation, as noted on each.
    ''' </summary>
    Public Interface IUserDirectoryProvider
        ReadOnly Property IsDomainMembershipEnabled() As Boolean

        ''' <summary>
        ''' The callback is invoked once per search result; returning False stops the enumeration,
        ''' returning True continues it.
        ''' </summary>
        Sub SearchDirectoryForUser(strUser As String, arrProperties() As String, enumCallback As Func(Of SearchResult, Boolean))
        Function GetADUserGroupsOfUser(strUserName As String) As List(Of String)
        ''' <summary>
        ''' The optional ByRef parameters let a caller also receive domain, user and full name. Only
        ''' the on-premise implementation fills them.
        ''' </summary>
        Function GetNTDomainAndUser(Optional ByRef strDomain As String = "", Optional ByRef strUser As String = "", Optional ByRef strFullName As String = "") As String

        Function GetUserName() As String
        Function GetUserLogonDomain() As String
        Function GetUserNameWithDomain() As String

        Function GetNTUserGroupsOfUser(oUser As clUser) As List(Of String)
        Function GetNTUserGroupsOfCurrentUser() As List(Of String)
        Function GetCurrentUserEMailAddress() As String
        Function GetCurrentUserDisplayName() As String
        Function MakeFullUserOrGroupNameWithDomain(strGroup As String) As String
        Function GetDirectoryProviderName() As String
    End Interface

    ''' <summary>
    ''' Reads identity data from the Windows logon session and the joined Active Directory domain.
    ''' </summary>
    Public Class clOnPremiseActiveDirectoryProvider
        Implements IUserDirectoryProvider
        Private mbComputerIsDomainJoined As Boolean = False
        Private mstrUser As String
        Private mstrDomain As String
        Private mstrUserNameWithDomain As String
        Private mstrDisplayName As String
        ''' <summary>
        ''' Captures the first DN component after "CN=" up to the first unescaped comma. For example
        ''' "CN=Sales\, North,OU=Groups,DC=corp" yields "Sales\, North". A DN without any comma
        ''' after the CN value does not match.
        ''' </summary>
        Private ReadOnly gmRegExCN As New Regex("^CN=((?:\\,|[^,])+),")

        ''' <summary>
        ''' GetUserNameExW writes the name into the preallocated buffer and updates nSize with the
        ''' written length. A nonzero return signals success.
        ''' </summary>
        Private Declare Unicode Function GetUserNameEx Lib "secur32.dll" Alias "GetUserNameExW" (NameFormat As EXTENDED_NAME_FORMAT, lpNameBuffer As String, ByRef nSize As Long) As Long

        Private Enum EXTENDED_NAME_FORMAT
            NameDisplay = 3
        End Enum

        Public Sub New()
            Try
                ' Domain.GetCurrentDomain throws when the machine is not in a domain or no domain
                ' controller can be reached. Any exception therefore counts as not domain-joined.
                If String.IsNullOrEmpty(Domain.GetCurrentDomain().Name) = False Then
                    mbComputerIsDomainJoined = True
                End If
            Catch ex As Exception
                mbComputerIsDomainJoined = False
            End Try

            ' Names are lower-cased, so "CORP\JDoe" becomes "corp\jdoe". The display name starts
            ' as this combined value and stays so if the API call below fails.
            mstrDomain = Environment.UserDomainName.ToLower()
            mstrUser = Environment.UserName.ToLower()
            mstrUserNameWithDomain = mstrDomain & "\" & mstrUser
            mstrDisplayName = mstrUserNameWithDomain
            Try
                ' Reserves a 255-character buffer. On success nSize holds the written length, and
                ' only that many characters are kept, dropping the trailing padding spaces.
                Dim nSize As Long = 255
                Dim strBuffer As String = Space(CInt(nSize))
                If GetUserNameEx(EXTENDED_NAME_FORMAT.NameDisplay, strBuffer, nSize) > 0 Then
                    mstrDisplayName = strBuffer.Left(CInt(nSize))
                End If
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try
        End Sub

        Public ReadOnly Property IsDomainMembershipEnabled() As Boolean Implements IUserDirectoryProvider.IsDomainMembershipEnabled
            Get
                Return mbComputerIsDomainJoined
            End Get
        End Property

        Public Function GetNTDomainAndUser(Optional ByRef strDomain As String = "", Optional ByRef strUser As String = "", Optional ByRef strFullName As String = "") As String Implements IUserDirectoryProvider.GetNTDomainAndUser
            'Returns full user name as domain\user
            strDomain = mstrDomain
            strUser = mstrUser
            strFullName = mstrDisplayName

            Return mstrUserNameWithDomain
        End Function

        Friend Function GetUserName() As String Implements IUserDirectoryProvider.GetUserName
            Return mstrUser
        End Function

        Friend Function GetUserLogonDomain() As String Implements IUserDirectoryProvider.GetUserLogonDomain
            Return mstrDomain
        End Function

        Friend Function GetUserNameWithDomain() As String Implements IUserDirectoryProvider.GetUserNameWithDomain
            Return mstrUserNameWithDomain
        End Function

        Friend Function GetNTUserGroupsOfUser(oUser As clUser) As List(Of String) Implements IUserDirectoryProvider.GetNTUserGroupsOfUser
            Dim groups As List(Of String) = New List(Of String)

            Try
                ' When the requested user is the identity running this process, the cached token
                ' groups are used instead of directory queries. The comparison ignores case.
                If WindowsIdentity.GetCurrent().Name.EqualsCI(oUser.LogonUserID) Then
                    groups = Me.GetNTUserGroupsOfCurrentUser()
                    Return groups
                End If

                ' Both domain fields of the user must be filled; otherwise no lookup is made and
                ' an empty list is returned.
                If IsNotEmpty(oUser.UserNtDomain) AndAlso IsNotEmpty(oUser.UserDomain) = True Then
                    groups = Me.GetADUserGroupsOfUser(oUser.LogonUserID)
                    Return groups
                End If
            Catch ex As Exception
                ' Errors are shown to the user, and the list gathered so far (normally empty) is
                ' returned.
                ShowError(ex, Nothing, True)
            End Try
            Return groups
        End Function

        Friend Function GetNTUserGroupsOfCurrentUser() As List(Of String) Implements IUserDirectoryProvider.GetNTUserGroupsOfCurrentUser
            Dim groups As List(Of String) = New List(Of String)
            Try
                ' The Static list lives across calls on this instance and is filled once from the
                ' current Windows token. If that lookup yields no groups, Count stays 0 and the
                ' lookup repeats on the next call.
                Using mdTracer.TraceTimed("GetNTUserGroupsOfCurrentUser", "", "")
                    Static auGroups As List(Of String) = New List(Of String)
                    SyncLock auGroups
                        If auGroups.Count = 0 Then
                            auGroups = Me.GetNTUserGroupsOfIdentity(WindowsIdentity.GetCurrent)
                        End If
                    End SyncLock
                    ' Callers receive the cached list instance itself, not a copy.
                    Return auGroups
                End Using
            Catch ex As Exception
                mdLogger.LogException("GetNTUserGroupsOfCurrentUser", ex)
            End Try
            Return groups
        End Function

        ''' <summary>
        ''' Liefert eine Liste mit Gruppen, in denen der als Parameter angegebene Benutzer Mitglied ist (direkt oder indirekt)
        ''' </summary>
        ''' <param name="strUserName">Domäne\Benutzername im sAMAccountName-Format</param>
        Public Function GetADUserGroupsOfUser(strUserName As String) As List(Of String) Implements IUserDirectoryProvider.GetADUserGroupsOfUser
            Dim groups As List(Of String) = New List(Of String)
            Try

                ' The callback returns False, so only the first search result's memberOf values
                ' are read. Each DN is reduced to its CN, so "CN=Sales,OU=Groups,DC=corp" adds
                ' "Sales".
                SearchDirectoryForUser(strUserName, New String() {"memberOf"},
                         Function(oUser)
                             For Each objectDN As String In oUser.Properties("memberOf")
                                 groups.Add(GetCommonNameFromDN(objectDN))
                             Next
                             Return False
                         End Function)

            Catch ex As Exception
                ' A failed LDAP search is only logged, so the Windows identity lookup below still
                ' runs.
                mdLogger.LogException("mdActiveDirectory.GetADUserGroupsOfUser", ex)
            End Try

            Try
                Dim strUserNameWithoutDomain As String = strUserName
                ' Strips any domain prefix, for example "corp\jdoe" becomes "jdoe".
                If strUserNameWithoutDomain.Contains("\") Then strUserNameWithoutDomain = strUserNameWithoutDomain.Substring(strUserNameWithoutDomain.LastIndexOf("\"c) + 1)

                Dim oIdentity As New WindowsIdentity(strUserNameWithoutDomain)
                ' Adds token groups as DOMAIN\name. The result can therefore mix bare CNs from
                ' memberOf with domain-qualified names, and it can contain the same group twice.
                For Each g As IdentityReference In oIdentity.Groups
                    Try
                        ' A group SID that cannot be translated is logged and skipped without
                        ' stopping the loop.
                        groups.Add(g.Translate(GetType(NTAccount)).ToString())
                    Catch ex As Exception
                        mdLogger.LogException("mdActiveDirectory.GetADUserGroupsOfUser:WithWindowsIdentity", ex)
                    End Try
                Next
            Catch ex As Exception
                mdLogger.LogException("mdActiveDirectory.GetADUserGroupsOfUser:WithWindowsIdentity", ex)
            End Try

            Return groups
        End Function

        Public Function GetCommonNameFromDN(strDN As String) As String
            ' When the regex does not match, group 1 is empty, so an empty string is returned.
            ' Escaped commas are unescaped, so "Sales\, North" becomes "Sales, North".
            Return gmRegExCN.Match(strDN).Groups(1).Value.Trim.Replace("\,", ",")
        End Function

        Private Function GetNTUserGroupsOfIdentity(userIdentity As WindowsIdentity) As List(Of String)
            Using mdTracer.TraceTimed("GetNTUserGroupsOfCurrentUser", "", "")
                Dim auGroups As List(Of String) = New List(Of String)
                Try
                    ' Passing False lets untranslatable SIDs be left out instead of failing the
                    ' whole translation.
                    Dim identities As IdentityReferenceCollection = userIdentity.Groups.Translate(GetType(NTAccount), False)
                    Dim strDomain As String = GetUserLogonDomain()

                    If identities IsNot Nothing Then
                        For Each g As IdentityReference In identities
                            ' Keeps only groups prefixed by the logon domain, so entries such as
                            ' "BUILTIN\Users" are dropped. It then removes "domain\" and
                            ' lower-cases the rest: with domain "corp", "CORP\Sales" becomes
                            ' "sales".
                            If g.Value.StartsWith(strDomain, StringComparison.CurrentCultureIgnoreCase) Then
                                auGroups.Add(g.Value.Substring(Len(strDomain) + 1).ToLower)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure yields an empty list, which the caching caller treats as not yet
                    ' loaded.
                    Return New List(Of String)
                End Try

                Return auGroups
            End Using
        End Function

        Public Sub SearchDirectoryForUser(strUser As String, arrProperties() As String, enumCallback As Func(Of SearchResult, Boolean)) Implements IUserDirectoryProvider.SearchDirectoryForUser
            ' Binds to the root of the current domain. Outside a domain this throws, and the
            ' exception reaches the caller.
            Dim strLoginName As String = Domain.GetCurrentDomain.Name
            Using dirEntry As New DirectoryServices.DirectoryEntry($"LDAP://{strLoginName}")
                Using dirSearcher As New System.DirectoryServices.DirectorySearcher(dirEntry)
                    Dim strAccountName As String = strUser
                    ' LDAP is searched by sAMAccountName, which carries no domain part, so
                    ' "corp\jdoe" is searched as "jdoe".
                    If strAccountName IsNot Nothing AndAlso strAccountName.Contains("\") Then strAccountName = strAccountName.Substring(strAccountName.LastIndexOf("\"c) + 1)
                    dirSearcher.Filter = $"(sAMAccountName={EscapeLdapFilterValue(strAccountName)})"
                    dirSearcher.PropertiesToLoad.AddRange(arrProperties)

                    For Each oUser As SearchResult In dirSearcher.FindAll
                        If enumCallback(oUser) = False Then
                            Exit For
                        End If
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Replaces filter metacharacters with their backslash-hex forms, so "a*b" becomes "a\2ab"
        ''' and is matched literally rather than as a wildcard. A null value becomes empty, giving
        ''' "(sAMAccountName=)".
        ''' </summary>
        Private Shared Function EscapeLdapFilterValue(strValue As String) As String
            If strValue Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder()
            For Each c As Char In strValue
                Select Case c
                    Case "\"c
                        sb.Append("\5c")
                    Case "*"c
                        sb.Append("\2a")
                    Case "("c
                        sb.Append("\28")
                    Case ")"c
                        sb.Append("\29")
                    Case ChrW(0)
                        sb.Append("\00")
                    Case Else
                        sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function

        Friend Function GetCurrentUserEMailAddress() As String Implements IUserDirectoryProvider.GetCurrentUserEMailAddress
            Dim strMail As String = Nothing
            SearchDirectoryForUser(WindowsIdentity.GetCurrent.Name, New String() {"mail"},
                Function(oUser)
                    ' After a hit the callback returns True, so the search continues to later
                    ' results. A result without a mail value stops it. If no result has a mail
                    ' value, Nothing is returned.
                    If oUser.Properties("mail").Count > 0 Then
                        strMail = MakeText(oUser.Properties("mail")(0))
                        Return True
                    Else
                        Return False
                    End If
                End Function)

            Return strMail
        End Function

        ''' <summary>
        ''' Liefert den Anzeigenamen des Benutzers
        ''' </summary>
        ''' <returns>Anzeigename des aktuellen Benutzers.</returns>
        Public Function GetCurrentUserDisplayName() As String Implements IUserDirectoryProvider.GetCurrentUserDisplayName
            Dim strUser As String = Nothing
            ' Reads through the module's current provider, not this instance. On this provider the
            ' value is the display name fixed in the constructor.
            moUserDirectory.GetNTDomainAndUser(strFullName:=strUser)
            Return strUser
        End Function

        Public Function MakeFullUserOrGroupNameWithDomain(strUserOrGroupName As String) As String Implements IUserDirectoryProvider.MakeFullUserOrGroupNameWithDomain
            ' Prüft, ob ein Benutzername mit Domäne vorhanden ist und fügt die ggf. hinzu
            Dim strFullNameWithDomain As String
            ' Any backslash counts as an existing domain part, and the input is then returned
            ' unchanged.
            If strUserOrGroupName.Contains("\") Then
                strFullNameWithDomain = strUserOrGroupName
            Else
                strFullNameWithDomain = GetUserLogonDomain() & "\" & strUserOrGroupName
            End If
            Return strFullNameWithDomain
        End Function

        Public Function GetDirectoryProviderName() As String Implements IUserDirectoryProvider.GetDirectoryProviderName
            Return "Active Directory"
        End Function

    End Class
    ''' <summary>
    ''' Holds identity data supplied by an Entra ID sign-in. Only foreign-user group lookups make a
    ''' further call.
    ''' </summary>
    Public Class clMicrosoftEntraIDUserDictionaryProvider
        Implements IUserDirectoryProvider

        Private fullLogonUsername As String
        Private userdisplayname As String
        Private eMail As String
        Private groups As List(Of String)

        Public Sub New(fullUsername As String, userDisplayName As String, eMail As String, groups As List(Of String))
            Me.fullLogonUsername = fullUsername
            Me.userdisplayname = userDisplayName
            Me.eMail = eMail
            Me.groups = groups
        End Sub

        Public ReadOnly Property IsDomainMembershipEnabled As Boolean Implements IUserDirectoryProvider.IsDomainMembershipEnabled
            Get
                ' Always reports domain membership, whatever the local machine's state.
                Return True
            End Get
        End Property

        Public Sub SearchDirectoryForUser(strUser As String, arrProperties() As String, enumCallback As Func(Of SearchResult, Boolean)) Implements IUserDirectoryProvider.SearchDirectoryForUser
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Returns the sign-in group list whatever user name is passed.
        ''' </summary>
        Public Function GetADUserGroupsOfUser(strUserName As String) As List(Of String) Implements IUserDirectoryProvider.GetADUserGroupsOfUser
            Return groups
        End Function

        Public Function GetNTDomainAndUser(Optional ByRef strDomain As String = "", Optional ByRef strUser As String = "", Optional ByRef strFullName As String = "") As String Implements IUserDirectoryProvider.GetNTDomainAndUser
            ' Leaves the ByRef parameters untouched, so callers keep whatever values they passed
            ' in.
            Return fullLogonUsername
        End Function

        Public Function GetUserName() As String Implements IUserDirectoryProvider.GetUserName
            Return fullLogonUsername.Split("@").FirstOrDefault("UNKNOWNUSER").ToUpper()
        End Function

        Public Function GetUserLogonDomain() As String Implements IUserDirectoryProvider.GetUserLogonDomain
            Return fullLogonUsername.Split("@").LastOrDefault("").ToLower()
        End Function

        Public Function GetUserNameWithDomain() As String Implements IUserDirectoryProvider.GetUserNameWithDomain
            Return fullLogonUsername
        End Function

        Public Function GetNTUserGroupsOfCurrentUser() As List(Of String) Implements IUserDirectoryProvider.GetNTUserGroupsOfCurrentUser
            Return groups
        End Function

        Public Function GetCurrentUserEMailAddress() As String Implements IUserDirectoryProvider.GetCurrentUserEMailAddress
            Return eMail
        End Function

        Public Function GetCurrentUserDisplayName() As String Implements IUserDirectoryProvider.GetCurrentUserDisplayName
            Return userdisplayname
        End Function

        Public Function GetNTUserGroupsOfUser(oUser As clUser) As List(Of String) Implements IUserDirectoryProvider.GetNTUserGroupsOfUser
            ' The signed-in user is answered from the stored sign-in groups without a remote call.
            If oUser.LogonUserID = fullLogonUsername Then
                Return Me.GetNTUserGroupsOfCurrentUser()
            End If

            'Wir können leider keine passende Suche für Gruppen nach Benutzern über die GraphAPI finden.
            'Was wir aber können: alle Gruppen zum User abrufen...
            Dim loadGroupTask = mdMicrosoftEntraID.GetGroupsOfUser(oUser.LogonUserID)
            ' Blocks the caller until the asynchronous group lookup finishes, passing 30000 as the
            ' limit to WaitWithEventsAsTask. Reading Result rethrows a faulted task's error.
            Dim groupsOfUser = loadGroupTask.WaitWithEventsAsTask(30000).Result
            Return groupsOfUser

        End Function

        Public Function MakeFullUserOrGroupNameWithDomain(strUserOrGroupName As String) As String Implements IUserDirectoryProvider.MakeFullUserOrGroupNameWithDomain
            ' Prüft, ob ein Benutzername mit Domäne vorhanden ist und fügt die ggf. hinzu
            Dim strFullNameWithDomain As String
            ' Any '@' counts as an existing domain part, and the input is then returned unchanged.
            If strUserOrGroupName.Contains("@") Then
                strFullNameWithDomain = strUserOrGroupName
            Else
                strFullNameWithDomain = strUserOrGroupName & "@" & GetUserLogonDomain()
            End If
            Return strFullNameWithDomain

        End Function

        Public Function GetDirectoryProviderName() As String Implements IUserDirectoryProvider.GetDirectoryProviderName
            Return "Microsoft EntraID"
        End Function
    End Class

End Module
