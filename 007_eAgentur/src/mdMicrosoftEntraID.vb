' Signs a user in to Microsoft Entra ID through MSAL, reads their identity and group memberships
' from Microsoft Graph, and then reuses the same account to get an Azure SQL Database access
' token. A single cached public client application serves every token request, and it is rebuilt
' after SetEntraIdTenant clears it. AuthenticateThroughMsalAsync tries a silent sign-in first,
' then username and password, then an interactive sign-in. GetUserAndGroupsAsync stores the
' signed-in username and the Graph token in module fields, so it must run before GetGroupsOfUser
' and GetSqlAuthTokenAsync, which read those fields.
Imports Microsoft.Identity.Client
Imports System.Threading
Imports NBitcoin
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports mimevel.common.Exceptions

Module mdMicrosoftEntraID

    ''' <summary>
    ''' Set only by GetUserAndGroupsAsync. Read back as the silent-login name and as the expected
    ''' identity for the SQL token.
    ''' </summary>
    Dim username As String
    ''' <summary>
    ''' The Graph bearer token from the last GetUserAndGroupsAsync call. GetGroupsOfUser sends it as
    ''' is.
    ''' </summary>
    Dim graphAuthToken As String
    Dim sqlDbAuthToken As String

    ''' <summary>
    ''' The fallback tenant, used whenever AuthenticateThroughMsalAsync receives no tenant of its
    ''' own.
    ''' </summary>
    Dim mstrTenantId As String = Nothing

    ''' <summary>
    ''' Clearing the cached client forces the next token request to build a new application with
    ''' this tenant, because the builder reads the tenant only when no instance exists.
    ''' </summary>
    Friend Sub SetEntraIdTenant(strTenantId As String)
        mstrTenantId = strTenantId
        moPublicClientApplication = Nothing
    End Sub

    Dim moPublicClientApplication As IPublicClientApplication = Nothing

    ''' <summary>
    ''' Builds the client lazily and then returns the same instance. The strTenantId argument
    ''' matters only on the first build after a reset; later calls ignore it.
    ''' </summary>
    Private Function GetxpectoEntraIdClientApp(strTenantId As String) As IPublicClientApplication
        If moPublicClientApplication Is Nothing Then
            ' Build the PublicClientApplication object using MSAL.NET
            Dim builder As PublicClientApplicationBuilder = PublicClientApplicationBuilder _
                .Create("YOUR_ENTRA_CLIENT_ID") _
                .WithClientName("mimevel AG EntraID Integration") _
                    .WithClientVersion("1.0.0") _
                       .WithAuthority(AzureCloudInstance.AzurePublic, AadAuthorityAudience.AzureAdMultipleOrgs, True) _
                       .WithRedirectUri("http://localhost")

            ' Brauchen wir solange nicht für Admin Consent
            If IsNotEmpty(strTenantId) Then
                ' With a tenant, the multi-organisation authority is replaced by a tenant-specific
                ' one, so sign-in and consent happen against that directory.
                builder = builder.WithAuthority(AzureCloudInstance.AzurePublic, AadAuthorityAudience.None, True) _
                       .WithTenantId(strTenantId)
            End If

            moPublicClientApplication = builder.Build()
        End If

        Return moPublicClientApplication
    End Function

    ''' <summary>
    ''' The silent request uses the account name stored by GetUserAndGroupsAsync, so it can reuse
    ''' that session without prompting.
    ''' </summary>
    Public Async Function GetSqlAuthTokenAsync() As Task(Of String)
        ' can only has the scopes "user_impersonation", "Azure SQL Database /.default", or just not specified at all!
        Dim username1 As String
        Dim accessToken As String
        Dim scopes = New String() {"https://database.windows.net//.default"}

        Dim authResult As (String, String) = Await AuthenticateThroughMsalAsync(scopes, username, Nothing, mstrTenantId)
        username1 = authResult.Item1
        accessToken = authResult.Item2

        ' If username was never set, it is Nothing, which Visual Basic compares as an empty
        ' string. Any returned name then differs and this exception is thrown.
        If username <> username1 Then
            ' should not happen, because SqlAuthToken call uses the Graph token
            Throw New MimevelException("Username after SqlAuthToken is different!")
        End If
        sqlDbAuthToken = accessToken

        Return sqlDbAuthToken
    End Function

    ''' <summary>
    ''' Uses the module's Graph token, so GetUserAndGroupsAsync must already have succeeded. A
    ''' missing user gives an empty list rather than an error.
    ''' </summary>
    Friend Async Function GetGroupsOfUser(userID As String) As Task(Of List(Of String))
        Dim retVal As New List(Of String)

        Using client As HttpClient = CreateHttpClient(60)
            Try
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & graphAuthToken)

                Dim response As HttpResponseMessage = Await client.GetAsync($"https://graph.microsoft.com/v1.0/users/{userID}/memberOf")
                If response.StatusCode = System.Net.HttpStatusCode.NotFound Then
                    ' User not found
                    Return retVal
                End If

                Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                Dim jsonObject As JObject = JObject.Parse(jsonResponse)

                ' Keeps only entries whose @odata.type marks them as groups, so other directory
                ' objects returned by memberOf are skipped.
                For Each groupObject In jsonObject.SelectTokens("$.value[?(@['@odata.type']=='#microsoft.graph.group')]")
                    retVal.Add(groupObject.Value(Of String)("displayName"))
                Next

            Catch e As HttpRequestException
                ' A failed request is reported, and the list gathered so far (usually empty) is
                ' still returned.
                ShowError(e, "Fehler beim Abruf der Gruppen des Benutzters " & userID, True)
            End Try
        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the signed-in account name and the access token as a tuple. Exceptions other than
    ''' the handled MSAL UI-required cases propagate to the caller.
    ''' </summary>
    Private Async Function AuthenticateThroughMsalAsync(scopes As String(), Optional strUserName As String = Nothing, Optional strPwd As String = Nothing, Optional strTenantId As String = Nothing) As Task(Of (String, String))
        Dim user As IAccount
        Dim authToken As AuthenticationResult = Nothing

        ' Ohne TenantId kein Admin Consent möglich 
        If strTenantId Is Nothing Then strTenantId = mstrTenantId

        Dim requireInteractive As Boolean = False
        Try
            If Not String.IsNullOrEmpty(strUserName) Then
                ' A silent acquisition succeeds only if this app instance already holds a cached
                ' account for that name. Otherwise MSAL asks for interaction, which sets the flag
                ' below.
                authToken = Await GetxpectoEntraIdClientApp(strTenantId).AcquireTokenSilent(scopes, strUserName).ExecuteAsync()
            End If
        Catch ex As MsalUiRequiredException
            ' If the silent call failed due to us requiring interaction, try an interactive request
            requireInteractive = True
        End Try

        Do While authToken Is Nothing
            ' Example: a name with no password skips username/password sign-in and goes straight
            ' to the interactive branch. A name with a password tries username/password sign-in
            ' first.
            If strUserName IsNot Nothing AndAlso strPwd IsNot Nothing Then
                Try
                    ' Try username/password authentication
                    authToken = Await GetxpectoEntraIdClientApp(strTenantId).AcquireTokenByUsernamePassword(scopes, strUserName, strPwd).ExecuteAsync()
                    Exit Do
                Catch ex As MsalUiRequiredException
                    ' Only begin interactive flows if we know they will succeed (scenarios where the ROPC flow would fail)
                    '   https://learn.microsoft.com/en-us/azure/active-directory/develop/msal-authentication-flows#username-password
                    '   needs interaction because of :
                    '   'Acquiring a token by username and password failed. User interaction is required.'
                    If ex.ErrorCode = "invalid_grant" AndAlso ex.Classification = UiRequiredExceptionClassification.ConsentRequired Then
                        ' Only a consent-required invalid_grant falls through to the interactive
                        ' prompt; any other UI-required reason is rethrown.
                        requireInteractive = True
                    Else
                        Throw
                    End If
                End Try
            Else
                requireInteractive = True
            End If

            If requireInteractive Then
                Dim oAcquireTokenInteractive As AcquireTokenInteractiveParameterBuilder

                oAcquireTokenInteractive = GetxpectoEntraIdClientApp(strTenantId).AcquireTokenInteractive(scopes)

                ' Pre-fills the sign-in dialog with the known account, so the user is steered
                ' toward the same identity.
                If Not String.IsNullOrEmpty(strUserName) Then
                    oAcquireTokenInteractive = oAcquireTokenInteractive.WithLoginHint(strUserName)
                End If

                authToken = Await oAcquireTokenInteractive.ExecuteAsync()
            End If
        Loop

        If authToken Is Nothing Then
            Throw New MimevelException("authToken is nothing")
        End If

        ' The account name comes from MSAL's result, not from the hint, so it reflects whoever
        ' actually signed in.
        user = authToken.Account
        Return (user.Username, authToken.AccessToken)
    End Function

    Friend Async Function GetUserAndGroupsAsync(strHintUsername As String, strTenantIdHint As String, oCancelToken As CancellationToken) As Task(Of (String, String, String, List(Of String)))
        Dim userPrincipalName As String
        Dim displayName As String
        Dim eMail As String
        Dim result = New List(Of String)()

        ' Graph scopes for reading the profile and group memberships. The results are kept in
        ' module fields for later calls.
        Dim authResult As (String, String) = Await AuthenticateThroughMsalAsync({"User.Read", "GroupMember.Read.All"}, strHintUsername, Nothing, strTenantIdHint).WithCancellation(oCancelToken)
        username = authResult.Item1
        graphAuthToken = authResult.Item2

        Using client As HttpClient = CreateHttpClient(60)
            client.DefaultRequestHeaders.Add("Authorization", "Bearer " & graphAuthToken)

            ' Both Graph calls share one client and honour the cancellation token, so a cancelled
            ' sign-in stops before the groups are read.
            Dim identityJson As String = Await client.GetStringAsync("https://graph.microsoft.com/v1.0/me", oCancelToken)
            Dim identity As JObject = JObject.Parse(identityJson)

            Dim jsonResponse As String = Await client.GetStringAsync("https://graph.microsoft.com/v1.0/me/memberOf", oCancelToken)

            Dim jsonObject As JObject = JObject.Parse(jsonResponse)

            For Each groupObject In jsonObject.SelectTokens("$.value[?(@['@odata.type']=='#microsoft.graph.group')]")
                result.Add(groupObject.Value(Of String)("displayName"))
            Next

            ' Newtonsoft returns Nothing for absent properties, so any of these three values can
            ' be Nothing, for example a mail value on an account without one.
            userPrincipalName = identity.Value(Of String)("userPrincipalName")
            displayName = identity.Value(Of String)("displayName")
            eMail = identity.Value(Of String)("mail")
        End Using

        Return (userPrincipalName, displayName, eMail, result)
    End Function

End Module
